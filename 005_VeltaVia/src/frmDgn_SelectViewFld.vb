''' <summary>
''' Picks fields of a view's base tables (frmDgn_ViewFld's batch setting): one row a field, its expression "table.field" in
''' column 3; AfterGridLoad lets the caller tick the rows it holds already. OK gives the ticked fields as
''' "table.field@basetype" items, comma separated.
''' </summary>
Public Class frmDgn_SelectViewFld
    Inherits BaseDialogForm

    Public Event AfterGridLoad(ByVal grid As Ocx11.MyGrid)

    Friend ReadOnly grd As New Ocx11.MyGrid With {.Name = "grd", .Dock = DockStyle.Fill}
    Private WithEvents cmdOk As New Button With {.Name = "cmdOk", .Text = "OK"}
    Private ReadOnly cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({cmdCancel, cmdOk})
        Controls.AddRange({grd, buttons})
        AcceptButton = cmdOk
        CancelButton = cmdCancel
        Size = New Size(480, 420)
    End Sub

    ''' <summary>baseTables: the view's tables, comma separated; selectedCols changes on OK only.</summary>
    Public Overloads Function ShowAndReturn(ByVal baseTables As String, ByVal expType As Enum_ExpDataType, ByRef selectedCols As String) As DialogResult
        grd.ClearCols()
        grd.AddCol(ResourceControl.LoadResString(24858, "数据项"), 120)
        grd.AddCol("", 120)
        grd.AddCol("", 160)
        grd.AddCol("", 0)
        grd.ChkMultiSelect = True
        If baseTables <> "" Then
            For Each t As ESDBTable In SimpleQry.GetDBTables(New CESType_FilterTable With {.dtNames = baseTables})
                For Each f As ESDBField In t.Fields
                    grd.RowCount += 1
                    grd.SetRow(grd.RowCount - 1, False, t.Name, f.Name, t.Name & "." & f.Name, CInt(f.BaseType))
                Next
            Next
        End If
        RaiseEvent AfterGridLoad(grd)
        If ShowDialog() <> DialogResult.OK Then Return DialogResult
        Dim cols As String = ""
        For i As Integer = 0 To grd.RowCount - 1
            If grd.Checked(i) Then AppItemToList(grd.Text(i, 3) & "@" & grd.Text(i, 4), cols)
        Next
        selectedCols = cols
        Return DialogResult
    End Function

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        DialogResult = DialogResult.OK
    End Sub
End Class
