''' <summary>
''' The fields an update, detail or insert rule writes (frmDgn_RuleUpd, frmDgn_RuleDet, frmDgn_RuleInsSysDT): one row per
''' field of the destination table with the expression it takes and whether it keys the rows (unique); OK rewrites the
''' rule's set manner with the rows that have an expression.
''' </summary>
Public Class frmDgn_RuleU_Fill
    Inherits BaseDialogForm

    Friend ReadOnly grd As New DataGridView With {.Name = "grd", .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private WithEvents cmdOk As New Button With {.Name = "cmdOk", .Text = "OK"}
    Private ReadOnly cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
    Private m_oSetManner As cURule_SetManner
    Private m_oDtDest As ESDBTable

    Public Sub New()
        grd.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colFld", .HeaderText = "Field", .ReadOnly = True, .Width = 140})
        grd.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colExpr", .HeaderText = "Expression", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        grd.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "colUnique", .HeaderText = "Unique", .Width = 60})
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({cmdCancel, cmdOk})
        Controls.AddRange({grd, buttons})
        CancelButton = cmdCancel
        Size = New Size(520, 400)
    End Sub

    ''' <summary>The tables of the source (dts) and the rule's kind name what the expressions may read; the dialog itself
    ''' takes them as text.</summary>
    Public Overloads Function ShowAndReturn(ByRef setManner As cURule_SetManner, ByVal rtId As String, ByVal dtDest As ESDBTable, ByVal dts As String,
                                            ByVal ruleType As Enum_RuleType, Optional ByVal attForm As Boolean = False, Optional ByVal attRtfIds As String = "",
                                            Optional ByVal attNames As String = "", Optional ByVal caxXml As String = "", Optional ByVal wordParams As String = "") As DialogResult
        m_oSetManner = setManner
        m_oDtDest = dtDest
        For Each fld As ESDBField In dtDest.Fields
            Dim fill As CESType_URuleFill = Nothing
            For i As Integer = 0 To setManner.Count - 1
                If setManner.Item(i).FldIdDest = fld.Id Then fill = setManner.Item(i)
            Next
            grd.Rows.Add(fld.Name, If(fill Is Nothing, "", fill.Expr), fill IsNot Nothing AndAlso fill.IsUnique)
        Next
        Return ShowDialog()
    End Function

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        grd.EndEdit()
        m_oSetManner.Clear()
        For r As Integer = 0 To grd.RowCount - 1
            Dim expr As String = CStr(grd.Rows(r).Cells(1).Value)
            If String.IsNullOrEmpty(expr) Then Continue For
            Dim fld As ESDBField = m_oDtDest.Fields.Item(r)
            m_oSetManner.Add(fld.Id, fld.Name, expr, fld.BaseType, CBool(If(grd.Rows(r).Cells(2).Value, False)))
        Next
        m_oSetManner.MakeDesc()
        DialogResult = DialogResult.OK
    End Sub
End Class
