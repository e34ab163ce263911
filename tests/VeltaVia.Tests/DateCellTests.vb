''' <summary>
''' A date cell's serial number as the add-in shows it (ModPubFunc.F_NumToDate, read by the date pick-list): the
''' spreadsheet's day count with its 1900-02-29, and the field's time format.
''' </summary>
Public Class DateCellTests
    <Fact>
    Public Sub SerialBecomesDateAndTimeAsTheFieldsTimeFormatAsks()
        Assert.Equal("1900-03-01 12:0:0", F_NumToDate(61.5))
        Assert.Equal("1900-03-01 0:0:0", F_NumToDate(61.5, 0, CESEnum_TimeFmt.PureDate))
        Assert.Equal("1899-12-30 12:0:0", F_NumToDate(61.5, 0, CESEnum_TimeFmt.PureTime))
    End Sub

    <Fact>
    Public Sub SpreadsheetsLeapDayAndNonNumbers()
        ' Serial 60 is the spreadsheet's 1900-02-29, which the calendar lacks; a fraction just below a day ends at midnight.
        Assert.Equal("1900-02-28 0:0:0", F_NumToDate(60))
        Assert.Equal("1900-03-02 0:0:0", F_NumToDate(61.9999999999))
        Assert.Equal("", F_NumToDate("abc"))
        Assert.Equal("", F_NumToDate(-1))
    End Sub

    <Fact>
    Public Sub SerialBecomesItsDateInFormatOptionOne()
        Assert.Equal("2023-02-14 12:0:0", F_NumToDate(44971.5, 1))
    End Sub
End Class
