''' <summary>
''' Picks the standard a field takes (CMControl.SelectStds, frmDgn_FldStds): the standards of the core
''' (SimpleQry.GetFillStds), only the two-dimensional barcodes or only the signatures where the field is one; OK gives the
''' picked standard's id, name, type and table.
''' </summary>
Public Class frmDgn_SelectStd
    Inherits BaseDialogForm

    Friend ReadOnly lstStds As New ListBox With {.Name = "lstStds", .Dock = DockStyle.Fill}
    Private WithEvents cmdOk As New Button With {.Name = "cmdOk", .Text = "OK"}
    Private ReadOnly cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
    Private ReadOnly m_oStds As New List(Of StdBase)

    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({cmdCancel, cmdOk})
        Controls.AddRange({lstStds, buttons})
        AcceptButton = cmdOk
        CancelButton = cmdCancel
        Size = New Size(360, 420)
    End Sub

    ''' <summary>The outputs change on OK only; stdTypes is the picked type as text.</summary>
    Public Overloads Function ShowAndReturn(ByVal find2dBarcode As Boolean, ByVal findSign As Boolean, ByRef stdIds As String, ByRef stdNames As String,
                                            ByRef stdType As Integer, ByRef stdTypes As String, ByRef stdDtName As String) As DialogResult
        Dim only As CESEnum_StdType = If(find2dBarcode, CESEnum_StdType.std2dBarcode, If(findSign, CESEnum_StdType.stdSignature, CESEnum_StdType.unknown))
        For Each std As StdBase In SimpleQry.GetFillStds(only)
            m_oStds.Add(std)
            lstStds.Items.Add(std.Name)
            If CStr(std.Id) = stdIds Then lstStds.SelectedIndex = lstStds.Items.Count - 1
        Next
        If ShowDialog() <> DialogResult.OK Then Return DialogResult
        Dim picked As StdBase = m_oStds(lstStds.SelectedIndex)
        stdIds = CStr(picked.Id)
        stdNames = picked.Name
        stdType = picked.StdType
        stdTypes = CStr(CInt(picked.StdType))
        stdDtName = picked.DtName
        Return DialogResult
    End Function

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        If lstStds.SelectedIndex >= 0 Then DialogResult = DialogResult.OK
    End Sub
End Class
