Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Turns a cell value into display text using a spreadsheet-style custom format of up to four
''' ';'-separated sections: positive, negative, zero and text values, or conditions such as [>100]
''' that replace the first two. The style table receives per-section keys ("format0",
''' "expression0", "culture0", "color0", "num0") and "used", the section applied.
''' </summary>
Public Class CellCustomStyle

    ''' <summary>
    ''' The style table is replaced on every call. A format that can't be parsed throws.
    ''' </summary>
    Public Function TransForm(value As String, formatValue As String, ByRef style As Hashtable, ByRef msg As String) As String
        style = New Hashtable()
        AnalysisFormat(formatValue, style, msg)
        If Not String.IsNullOrEmpty(msg) Then Return ""
        Dim d As Double, dt As Date
        If Double.TryParse(value, d) Then
            ' Sections 0 and 1 carry an expression; section 2 is the fallback, so with the
            ' defaults [>0] and [<0] zero ends up in section 2.
            For i As Integer = 0 To 1
                If AnalysisExpression(value, style("expression" & i).ToString) Then
                    style.Add("used", i)
                    Dim content As String = TransFormDouble(value, style("format" & i).ToString)
                    If style.ContainsKey("num2") Then Return TransFormChinese(content, style("num2").ToString)
                    If style.ContainsKey("num1") Then Return TransFormChinese(content, style("num1").ToString)
                    Return content
                End If
            Next
            style.Add("used", 2)
            Return TransFormDouble(value, style("format2").ToString)
        ElseIf Date.TryParse(value, dt) Then
            ' Dates are compared as spreadsheet day serials, 1900-01-01 being day 1.
            Dim days As String = (dt - New Date(1900, 1, 1).AddDays(-1)).TotalDays.ToString
            For i As Integer = 0 To 1
                If AnalysisExpression(days, style("expression" & i).ToString) Then
                    style.Add("used", i)
                    Return TransFormDate(value, style("format" & i).ToString, style("culture" & i).ToString)
                End If
            Next
            style.Add("used", 2)
            Return TransFormDate(value, style("format2").ToString, style("culture2").ToString)
        End If
        ' Values that are neither numbers nor dates use the fourth (text) section.
        style.Add("used", 3)
        Return TransFormText(value, style("format3").ToString)
    End Function

    ''' <summary>
    ''' 解析格式字符串
    ''' </summary>
    Public Sub AnalysisFormat(formatValue As String, ByRef style As Hashtable, ByRef msg As String)
        ' Nested or doubled brackets and more than one elapsed-time token such as [h] are errors.
        If Regex.IsMatch(formatValue, "\[\w*\[") OrElse Regex.IsMatch(formatValue, "\]\w*\]") OrElse
                Regex.Matches(formatValue, "(\[[hms]\])").Count > 1 Then
            Throw New Exception("1")
        End If
        Dim format() As String = formatValue.Split(";"c)
        Select Case format.Length
            Case 1
                ' A single section is applied to all four slots.
                For i As Integer = 0 To 3
                    AnalysisFormatValue(i, format(0), style)
                Next
            Case 2
                ' Section 0 always holds an expression (given or the default [>0]), so the second
                ' section also serves as the fallback.
                AnalysisFormatValue(0, format(0), style)
                AnalysisFormatValue(1, format(1), style)
                AnalysisFormatValue(2, style("format1").ToString, style)
                AnalysisFormatValue(3, "", style)
            Case 3
                For i As Integer = 0 To 2
                    AnalysisFormatValue(i, format(i), style)
                Next
                AnalysisFormatValue(3, "", style)
            Case 4
                For i As Integer = 0 To 3
                    AnalysisFormatValue(i, format(i), style)
                Next
            Case Else
                Throw New Exception("1")
        End Select
    End Sub

    Private Sub AnalysisFormatValue(i As Integer, formatValue As String, style As Hashtable)
        If Regex.Matches(formatValue, "%").Count > 1 Then Throw New Exception("1")
        ' Spreadsheet markers become .NET custom-format syntax; "aaaa" goes before "aaa".
        formatValue = formatValue.Replace("G/通用格式", "G").Replace("!", "\").Replace("_)", "").Replace("_%", "")
        formatValue = formatValue.Replace("aaaa", "dddd").Replace("aaa", "ddd").Replace("K", "\K")
        If formatValue.IndexOf("AM/PM") > -1 Then
            style.Add("culture" & i, "en_US")
            formatValue = formatValue.Replace("AM/PM", "tt")
        ElseIf formatValue.IndexOf("a/p") > -1 Then
            style.Add("culture" & i, "en_US")
            formatValue = formatValue.Replace("a/p", "t")
        Else
            style.Add("culture" & i, "")
        End If
        formatValue = formatValue.Replace("上午/下午", "tt")

        Dim mc As MatchCollection = Regex.Matches(formatValue, "\[(<=[0-9]+|>=[0-9]+|>[0-9]+|<[0-9]+|=[0-9]+)\]")
        If mc.Count > 1 OrElse (mc.Count = 1 AndAlso i = 2) Then Throw New Exception("1")
        If mc.Count = 1 Then
            style.Add("expression" & i, mc(0).Value)
            formatValue = formatValue.Replace(mc(0).Value, "")
        ElseIf i = 0 Then
            style.Add("expression" & i, "[>0]")
        ElseIf i = 1 Then
            style.Add("expression" & i, "[<0]")
        End If
        ' One colour per section, named in Chinese or English or numbered [颜色1] to [颜色56].
        For Each c As String In {"[黑色]", "[白色]", "[红色]", "[青色]", "[蓝色]", "[黄色]", "[洋红]", "[绿色]",
                                 "[black]", "[white]", "[red]", "[cyan]", "[blue]", "[yellow]", "[fuchsia]", "[green]"}
            If formatValue.IndexOf(c) > -1 Then
                If style.ContainsKey("color" & i) Then Throw New Exception("1")
                style.Add("color" & i, c)
                formatValue = formatValue.Replace(c, "")
            End If
        Next
        mc = Regex.Matches(formatValue, "(\[颜色[0-9]{1,2}\])")
        If mc.Count > 1 Then Throw New Exception("1")
        If mc.Count = 1 Then
            Dim n As Integer = CInt(mc(0).Value.Substring(3, mc(0).Value.Length - 4))
            If style.ContainsKey("color" & i) OrElse n < 1 OrElse n > 56 Then Throw New Exception("1")
            style.Add("color" & i, mc(0).Value)
            formatValue = formatValue.Replace(mc(0).Value, "")
        End If
        mc = Regex.Matches(formatValue, "(\[DBnum[12]\])")
        If mc.Count > 1 Then Throw New Exception("1")
        If mc.Count = 1 Then
            style.Add("num" & i, mc(0).Value)
            formatValue = formatValue.Replace(mc(0).Value, "")
        End If
        ' Without an AM/PM designator hours print on the 24-hour clock.
        If formatValue.IndexOf("tt") = -1 Then formatValue = formatValue.Replace("h", "H")
        style.Add("format" & i, formatValue)
    End Sub

    Private Function AnalysisExpression(value As String, expression As String) As Boolean
        Dim v As Double = Double.Parse(value)
        Dim n As Double = Double.Parse(Regex.Match(expression, "[0-9]+").Value)
        Select Case Regex.Match(expression, "(<=|>=|>|<|=)").Value
            Case ">" : Return v > n
            Case "<" : Return v < n
            Case "=" : Return v = n
            Case ">=" : Return v >= n
            Case "<=" : Return v <= n
        End Select
        Return False
    End Function

    ''' <summary>
    ''' 按给定格式，转换数值型. A comma after the decimal point divides by 1000. The absolute value
    ''' is printed, each section supplying its own sign text.
    ''' </summary>
    Private Function TransFormDouble(value As String, formatValue As String) As String
        Dim d As Double = Double.Parse(value)
        Dim result As String = ""
        ' The first '.' not escaped with a backslash is the decimal point.
        Dim p As Integer = formatValue.IndexOf(".")
        While p > 0 AndAlso formatValue(p - 1) = "\"c
            p = formatValue.IndexOf(".", p + 1)
        End While
        Dim i As Integer = 0
        While i < formatValue.Length
            Dim ch As Char = formatValue(i)
            If ch = ","c AndAlso p > -1 AndAlso p < i Then
                d /= 1000
                i += 1
                Continue While
            ElseIf ch = "."c AndAlso p = -1 Then
                result &= ch
                i += 1
                Continue While
            ElseIf ch = "."c AndAlso i > p Then
                result &= """"""
                result &= result.Substring(i)
                result &= """"""
                Exit While
            ElseIf ch = "!"c Then
                result &= "\"
            ElseIf ch = """"c Then
                Dim e As Integer = formatValue.IndexOf(""""c, i + 1)
                result &= formatValue.Substring(i, e - i + 1)
                i = e + 1
                Continue While
            End If
            result &= ch
            i += 1
        End While
        If result = "" Then Return ""
        Return String.Format("{0:" & result & "}", Math.Abs(d))
    End Function

    Private Function TransFormDate(value As String, formatValue As String, culture As String) As String
        Dim dt As Date = Date.Parse(value)
        If culture = "en_US" Then Return dt.ToString(formatValue, CultureInfo.InvariantCulture)
        Return dt.ToString(formatValue)
    End Function

    Private Function TransFormText(value As String, formatValue As String) As String
        If String.IsNullOrEmpty(formatValue) Then Return ""
        Return String.Format("{0:" & formatValue & "}", value)
    End Function

    ''' <summary>
    ''' [DBnum1] gives ordinary Chinese numerals and [DBnum2] financial ones; a leading '-' becomes
    ''' the prefix 负.
    ''' </summary>
    Private Function TransFormChinese(value As String, formatValue As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Dim result As String
        If formatValue = "[DBnum1]" Then
            result = TransFormChinese(value, "Ｏ一二三四五六七八九", "十百千万十百千亿十百")
        Else
            result = TransFormChinese(value, "零壹贰叁肆伍陆柒捌玖", "拾佰仟万拾佰仟亿拾佰")
        End If
        If value.StartsWith("-") Then result = "负" & result
        Return result
    End Function

    ''' <summary>
    ''' Places units from the right over up to 11 integer digits, then collapses zero runs and drops
    ''' a trailing zero: 1005 becomes 一千Ｏ五. Fraction digits follow the point without units.
    ''' </summary>
    Private Function TransFormChinese(value As String, digits As String, units As String) As String
        For n As Integer = 0 To 9
            value = value.Replace(CStr(n), digits(n))
        Next
        Dim parts() As String = value.Split("."c)
        Dim intPart As String = parts(0)
        Dim result As String = ""
        For k As Integer = 1 To Math.Min(intPart.Length, 11)
            result = intPart(intPart.Length - k) & If(k = 1, "", units(k - 2).ToString) & result
        Next
        Dim z As Char = digits(0)
        For Each u As String In {units(0), units(1), z & z & z, z & z, units(2), units(3), z & z & z, z & z}
            result = result.Replace(If(u.Length = 1, z & u, u), z)
        Next
        If result.EndsWith(z) Then result = result.Substring(0, result.Length - 1)
        If parts.Length > 1 Then result &= "." & parts(1)
        Return result
    End Function
End Class
