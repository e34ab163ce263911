Imports System.Windows.Forms
Imports System.Xml
Imports Xunit

' The dialogs are shown modally, as the add-in shows them; once a dialog is on screen the test fills it in and
' presses its buttons, the way the user does.
Public Class DialogTests

    Private Shared Function Find(Of T As Control)(f As Form, name As String) As T
        Return DirectCast(f.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Runs act on the dialog once it is on screen; the dialog is closed afterwards if act left it open.</summary>
    Private Shared Sub WhenShown(f As Form, act As Action)
        Dim t As New Timer() With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               If Not (f.Modal AndAlso f.Visible) Then Return
                               t.Stop()
                               t.Dispose()
                               Try
                                   act()
                               Finally
                                   If f.Visible Then f.Close()
                               End Try
                           End Sub
        t.Start()
    End Sub

    <Fact>
    Public Sub InsertRowsGivesTheNumberAndDirectionOnOk()
        Dim f As New ObtaTor.frmRun_InsertRow()
        WhenShown(f, Sub()
                         Find(Of TextBox)(f, "txtNum").Text = "3"
                         Find(Of RadioButton)(f, "rdoDown").Checked = True
                         Find(Of Button)(f, "cmdOk").PerformClick()
                     End Sub)
        Dim num As Integer = 0, atDown As Boolean = False
        Assert.Equal(DialogResult.OK, f.ShowAndReturn("insert rows", True, num, atDown))
        Assert.Equal(3, num)
        Assert.True(atDown)
    End Sub

    <Fact>
    Public Sub InsertRowsKeepsTheCallersValuesOnCancel()
        Dim f As New ObtaTor.frmRun_InsertRow()
        WhenShown(f, Sub()
                         Find(Of TextBox)(f, "txtNum").Text = "5"
                         Find(Of Button)(f, "cmdCancel").PerformClick()
                     End Sub)
        Dim num As Integer = 1, atDown As Boolean = False
        Assert.Equal(DialogResult.Cancel, f.ShowAndReturn("insert rows", False, num, atDown))
        Assert.Equal(1, num)
        Assert.False(atDown)
    End Sub

    <Fact>
    Public Sub InsertRowsRefusesANumberBelowOneAndStaysOpen()
        Dim f As New ObtaTor.frmRun_InsertRow()
        Dim messages As Integer = 0
        Dim shown As String = ""
        Dim stayedOpen As Boolean
        WhenShown(f, Sub()
                         ' The message box the dialog shows is closed as the user would close it.
                         Dim closer As New Timer() With {.Interval = 100}
                         AddHandler closer.Tick, Sub()
                                                     For Each m As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot f).ToArray()
                                                         messages += 1
                                                         ' The message box's text (Mono keeps it in a field of its form).
                                                         For Each fi In m.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                                                             If fi.FieldType Is GetType(String) Then shown &= CStr(fi.GetValue(m))
                                                         Next
                                                         m.Close()
                                                     Next
                                                 End Sub
                         closer.Start()
                         Find(Of TextBox)(f, "txtNum").Text = "0"
                         Find(Of Button)(f, "cmdOk").PerformClick()
                         closer.Dispose()
                         stayedOpen = f.Visible
                         Find(Of TextBox)(f, "txtNum").Text = "2"
                         Find(Of Button)(f, "cmdOk").PerformClick()
                     End Sub)
        Dim num As Integer = 0, atDown As Boolean = False
        Assert.Equal(DialogResult.OK, f.ShowAndReturn("insert rows", False, num, atDown))
        Assert.True(stayedOpen)
        Assert.Equal(1, messages)
        ' The message is read from the string table.
        Assert.Contains("插入的行数不能小于 1。", shown)
        Assert.Equal(2, num)
    End Sub

    <Fact>
    Public Sub CellFormatWritesTheBorderAndFontOfTheTargetCell()
        Dim f As New ExcelUi.frmAdm_CaseFldCellFormat()
        WhenShown(f, Sub()
                         Find(Of Button)(f, "btnBorderTop").PerformClick()
                         Find(Of ComboBox)(f, "cboTxtFont").SelectedIndex = 2
                         Find(Of Button)(f, "btnOk").PerformClick()
                     End Sub)
        Dim xml As String = ""
        Assert.Equal(DialogResult.OK, f.ShowAndReturn("B2", xml))
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)
        Dim cell = DirectCast(doc.SelectSingleNode("cellstyles/cellstyle[@target='B2']"), XmlElement)
        Assert.NotNull(cell)
        Assert.NotNull(cell.SelectSingleNode("borders/border[@position='Top']"))
        Assert.Equal("2", DirectCast(cell.SelectSingleNode("font"), XmlElement).GetAttribute("font"))
    End Sub

    <Fact>
    Public Sub CellFormatReadsTheSavedStyleBack()
        Dim saved As String = "<cellstyles><cellstyle target='B2'><borders><border position='Left' color='-65536' linestyle='1' weight='2' /></borders><font font='1' /></cellstyle></cellstyles>"
        Dim f As New ExcelUi.frmAdm_CaseFldCellFormat()
        Dim font As Integer = -1
        WhenShown(f, Sub()
                         font = Find(Of ComboBox)(f, "cboTxtFont").SelectedIndex
                         Find(Of Button)(f, "btnOk").PerformClick()
                     End Sub)
        Dim xml As String = saved
        Assert.Equal(DialogResult.OK, f.ShowAndReturn("B2", xml))
        Assert.Equal(1, font)
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)
        Assert.NotNull(doc.SelectSingleNode("cellstyles/cellstyle[@target='B2']/borders/border[@position='Left']"))
    End Sub

    <Fact>
    Public Sub CellFormatGivesANewTargetTheDefaultBorderBesideOtherCellsStyles()
        Dim f As New ExcelUi.frmAdm_CaseFldCellFormat()
        WhenShown(f, Sub() Find(Of Button)(f, "btnOk").PerformClick())
        Dim xml As String = "<cellstyles><cellstyle target='A1'><font font='1' /></cellstyle></cellstyles>"
        Assert.Equal(DialogResult.OK, f.ShowAndReturn("B2", xml))
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)
        Assert.NotNull(doc.SelectSingleNode("cellstyles/cellstyle[@target='A1']/font"))
        Assert.Equal(4, doc.SelectNodes("cellstyles/cellstyle[@target='B2']/borders/border").Count)
    End Sub
End Class
