''' <summary>The print dialog a case shows before printing or previewing (frmRun_PrePrint), driven under Xvfb.</summary>
Public Class PrintDialogTests

    ''' <summary>Shows the dialog; once it is up, act fills it in and presses its buttons.</summary>
    Friend Shared Function Run(act As Action(Of Form), ByRef options As String) As DialogResult
        Dim frm As New frmRun_PrePrint()
        AddHandler frm.Shown, Sub() act(frm)
        Return frm.ShowAndReturn(options)
    End Function

    Friend Shared Function Ctl(Of T As Control)(frm As Form, name As String) As T
        Return CType(frm.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub PreviewGivesCopiesRangeAndSheets()
        Dim options As String = "unchanged"
        Dim result As DialogResult = Run(Sub(frm)
                                             Ctl(Of NumericUpDown)(frm, "TextCopies").Text = "2"
                                             Ctl(Of RadioButton)(frm, "OptionRange_Page").Checked = True
                                             Ctl(Of NumericUpDown)(frm, "TextRangeStart").Text = "3"
                                             Ctl(Of NumericUpDown)(frm, "TextRangeEnd").Text = "7"
                                             Ctl(Of RadioButton)(frm, "OptionTarget_Sel").Checked = True
                                             Ctl(Of Button)(frm, "cmdPreview").PerformClick()
                                         End Sub, options)
        Assert.Equal(DialogResult.OK, result)
        Assert.Equal("2/3TO7/SELVIEW/0", options)
    End Sub

    <Fact>
    Public Sub PrintRefusesARangeThatEndsBeforeItStarts()
        Dim options As String = "unchanged"
        Dim stayedOpen As Boolean, startAfter As String = ""
        Dim result As DialogResult = Run(Sub(frm)
                                             Ctl(Of RadioButton)(frm, "OptionRange_Page").Checked = True
                                             Ctl(Of NumericUpDown)(frm, "TextRangeStart").Text = "9"
                                             Ctl(Of NumericUpDown)(frm, "TextRangeEnd").Text = "4"
                                             Ctl(Of Button)(frm, "cmdPrint").PerformClick()
                                             stayedOpen = frm.Visible
                                             startAfter = Ctl(Of NumericUpDown)(frm, "TextRangeStart").Text
                                             Ctl(Of Button)(frm, "btnCnl").PerformClick()
                                         End Sub, options)
        Assert.True(stayedOpen)
        Assert.Equal("0", startAfter)
        Assert.Equal(DialogResult.Cancel, result)
        Assert.Equal("unchanged", options)
    End Sub

    <Fact>
    Public Sub PreviewRefusesARangeThatEndsBeforeItStarts()
        Dim options As String = "unchanged"
        Dim stayedOpen As Boolean
        Dim result As DialogResult = Run(Sub(frm)
                                             Ctl(Of RadioButton)(frm, "OptionRange_Page").Checked = True
                                             Ctl(Of NumericUpDown)(frm, "TextRangeStart").Text = "9"
                                             Ctl(Of NumericUpDown)(frm, "TextRangeEnd").Text = "4"
                                             Ctl(Of Button)(frm, "cmdPreview").PerformClick()
                                             stayedOpen = frm.Visible
                                             Ctl(Of Button)(frm, "btnCnl").PerformClick()
                                         End Sub, options)
        Assert.True(stayedOpen)
        Assert.Equal(DialogResult.Cancel, result)
        Assert.Equal("unchanged", options)
    End Sub

    <Fact>
    Public Sub PrintPropertiesOfATemplateGoUnderOnePrintDefinition()
        Dim doc As New System.Xml.XmlDocument()
        doc.LoadXml("<PRINT/>")
        Dim root As System.Xml.XmlElement = doc.DocumentElement
        ModESClient.PopulateRTPrintProp(root, New ESSheetProp With {.RtId = "7", .Sh = 1, .PropName = "Zoom", .PropValue1 = "80"})
        ModESClient.PopulateRTPrintProp(root, New ESSheetProp With {.RtId = "7", .Sh = 1, .PropName = "Orientation", .PropValue1 = "2"})
        Assert.Equal(1, root.SelectNodes("//RPT_NORMAL").Count)
        Assert.Equal(2, ModPrint.Print_getSheetNode(root, "1").SelectNodes("PROPERTY").Count)
    End Sub

    <Fact>
    Public Sub PrintTitleRowOfASingleCellIsItsRow()
        Dim cell As String = "", row As String = ""
        ModPrint.Print_getAddress("Sheet1!$B$5", cell, row)
        Assert.Equal("5", row)
    End Sub
End Class
