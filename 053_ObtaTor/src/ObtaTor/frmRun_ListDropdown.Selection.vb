Namespace ObtaTor
Partial Class frmRun_ListDropdown
    ''' <summary>
    ''' Hands the chosen rows back and closes with OK: the checked rows (multi-select) or the current one. The list fill
    ''' ("list field id-&gt;target, …") picks the list fields handed back, in its order, else every list field is;
    ''' mSelectedItems is (field, row), or one row of each field's values joined by separatorChar when mergeFill. More
    ''' rows than limitSelectRecords (above 0) are refused with a message and the list stays open.
    ''' </summary>
    Private Sub GetCurrSelectRecords()
        Dim rows As New List(Of DataRow)
        If mMultiSelect Then
            rows.AddRange(_curSelectedDataTables)
        ElseIf grd.CurrentRow IsNot Nothing Then
            rows.Add(dViewData(grd.CurrentRow.Index).Row)
        End If
        If rows.Count = 0 Then Exit Sub
        If limitSelectRecords > 0 AndAlso rows.Count > limitSelectRecords Then
            ErrorControl.EchoMsg(String.Format("最多只能选择{0}条记录。", limitSelectRecords))
            Exit Sub
        End If

        ' List field k is column k of the rows, after the check column "_rowNum" when there is one.
        Dim chkCount As Integer = If(dViewData.Table.Columns(0).ColumnName = "_rowNum", 1, 0)
        Dim cols As New List(Of Integer)
        For Each pair As String In Split(mListFill, ",")
            If pair = "" Then Continue For
            Dim fld As CESType_ListFld = mList.ListFld(Split(pair, "->")(0))
            For k As Integer = 0 To mList.CountListFld - 1
                If mList.ListFld(k) Is fld Then cols.Add(k + chkCount)
            Next
        Next
        If cols.Count = 0 Then
            For k As Integer = 0 To mList.CountListFld - 1
                cols.Add(k + chkCount)
            Next
        End If

        ReDim mSelectedItems(cols.Count - 1, If(mergeFill, 0, rows.Count - 1))
        For j As Integer = 0 To cols.Count - 1
            For i As Integer = 0 To rows.Count - 1
                Dim v As String = If(IsDBNull(rows(i)(cols(j))), "", CStr(rows(i)(cols(j))))
                If Not mergeFill Then
                    mSelectedItems(j, i) = v
                ElseIf i = 0 Then
                    mSelectedItems(j, 0) = v
                Else
                    mSelectedItems(j, 0) &= separatorChar & v
                End If
            Next
        Next
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
End Namespace
