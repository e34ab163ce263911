Imports ESCal3
Imports Xunit

''' <summary>
''' The worksheet functions, called with the argument list that Calculator.EvaluateFunction hands
''' them: the formula's arguments, then one empty entry.
''' </summary>
Public Class FSetTests
    Private ReadOnly f As New FSet

    <Fact>
    Public Sub SumCountIfAndAverageIf_TotalWhatMatches()
        Assert.Equal(6.5, f.SUM("1", "2", "3.5", ""))
        Assert.Equal("-5", f.SUM("1", "-6", ""))
        Assert.Equal(2.0, f.COUNTIF("12", "30", "3", ">=10", ""))
        Assert.Equal(2.0, f.COUNTIF("apple", "apricot", "banana", "ap*", ""))
        Assert.Equal(4.0, f.AVERAGEIF("a", "b", "a", "a", "2", "4", "6", ""))
        Assert.Equal(-1.0, f.MAX("-3", "-1", "-7", ""))
    End Sub

    <Fact>
    Public Sub RoundFunctions_RoundHalvesAwayFromZeroAndTruncateNegativeDigits()
        Assert.Equal(2.35, f.ROUND1("2.345", "2", ""))
        Assert.Equal(-2.35, f.ROUND1("-2.345", "2", ""))
        Assert.Equal(1200.0, f.ROUND1("1275", "-2", ""))
        Assert.Equal(1300.0, f.ROUNDUP("1234", "-2", ""))
        Assert.Equal(2.56, f.ROUNDDOWN("2.567", "2", ""))
        Assert.Equal(1.57, f.Trunc("1.5782", "2", ""))
        Assert.Equal("2", f.MOD1("-7", "3", ""))
    End Sub

    <Fact>
    Public Sub DateFunctions_CountMonthsWorkdaysAndShiftMonths()
        Assert.Equal(14L, f.DateDIF("2020-01-15", "2021-03-10", "m", ""))
        Assert.Equal(420, f.DateDIF("2020-01-15", "2021-03-10", "d", ""))
        Assert.Equal(6, f.NETWORKDAYS("2024-01-01", "2024-01-08", ""))
        Assert.Equal(5, f.NETWORKDAYS("2024-01-01", "2024-01-08", "2024-01-03", "2024-01-06", ""))
        Assert.Equal(-6, f.NETWORKDAYS("2024-01-08", "2024-01-01", ""))
        Assert.Equal(#2/28/2023#, f.EDATE("2023-01-31", "1", ""))
        Assert.Equal(#1/31/2023#, f.EDATE("2023-03-31", "-2", ""))
        Assert.Equal(#2/29/2024#, f.EOMONTH("2024-01-15", "1", ""))
        Assert.Equal(76, f.DAYS360("2011-01-15", "2011-03-31", "0", ""))
        ' A holiday whose text lies inside an earlier one's (the 3rd inside the 31st) still counts.
        Assert.Equal(21, f.NETWORKDAYS("2024-01-01", "2024-01-31", "2024-1-31", "2024-1-3", ""))
        Assert.Equal(#2/28/2023#, f.EDATE("2023-01-30", "1", ""))
        Assert.Equal(46, f.DAYS360("2011-02-15", "2011-03-31", "0", ""))
        Assert.Equal(0.5, f.YEARFRAC("2020-01-01", "2020-07-01", ""))
        Assert.Equal(1, f.WEEKNUM("2024-01-06", ""))
        Assert.Equal(2, f.WEEKNUM("2024-01-07", ""))
        Assert.Equal(40972.0, f.DATEVALUE1("2012.03.04", ""))
    End Sub

    <Fact>
    Public Sub DEC2BIN_WritesNegativesAsTenBitTwosComplement()
        Assert.Equal("101", f.DEC2BIN("5", ""))
        Assert.Equal("1111111111", f.DEC2BIN("-1", ""))
        Assert.Equal("1000000000", f.DEC2BIN("-512", ""))
    End Sub

    <Fact>
    Public Sub Text_FormatsNumbersCapitalsAndDates()
        Assert.Equal("1,234.50", f.TEXT("1234.5", "#,##0.00", ""))
        Assert.Equal("壹仟贰佰叁拾肆", f.TEXT("1234", "[dbnum2]", ""))
        Assert.Equal("2024-03-05", f.TEXT("2024-03-05", "yyyy-mm-dd", ""))
    End Sub

    <Fact>
    Public Sub ConditionsAndLookups_PickTheMatchingValue()
        Assert.Equal("a", f.IF1("true", "a", "b", ""))
        Assert.Equal("b", f.IF1("0", "a", "b", ""))
        Assert.Equal("b", f.IFS("false", "a", "true", "b", ""))
        Assert.Equal("x", f.IFERROR("#DIV/0!", "x", ""))
        Assert.Equal("5", f.IFERROR("5", "x", ""))
        Assert.Equal("3", f.VLOOKUP("b", "{a,1,2},{b,3,4}", "2", "false", ""))
        Assert.Equal("a-b", f.TEXTJOIN("-", "true", "a", "", "b", ""))
    End Sub

    <Fact>
    Public Sub MoneyToCapitals_WritesYuanJiaoFen()
        Assert.Equal("壹佰贰拾叁元肆角伍分", f.ESF_mnyToCap("123.45", ""))
        Assert.Equal("壹佰元整", f.ESF_mnyToCap("100", ""))
        Assert.Equal("壹万零伍元壹角整", f.ESF_mnyToCap("10005.1", ""))
    End Sub

    <Fact>
    Public Sub TextHelpers_JoinAndTakeInitials()
        Assert.Equal("a-b", f.ESF_Combine("a", "", "b", "-", ""))
        Assert.Equal("ZG", f.ESF_pinyin("中国人", "2", ""))
        Assert.Equal("aXef", f.Replace1("abcdef", "2", "3", "X", ""))
    End Sub

    <Fact>
    Public Sub BadArguments_GiveEmptyOrErrorValues()
        Assert.Equal("", f.ROUND1("2.345", ""))
        Assert.Equal("", f.MOD1("7", "0", ""))
        Assert.Equal("", f.DateDIF("x", "2021-03-10", "d", ""))
        Assert.Equal("", f.ESF_mnyToCap("abc", ""))
        Assert.Equal("#N/A", f.VLOOKUP("z", "{a,1,2},{b,3,4}", "2", "false", ""))
    End Sub
End Class
