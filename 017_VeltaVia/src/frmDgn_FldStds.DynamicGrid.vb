' Sets up the column layouts of the dialog's five grids and runs the dialog against one field's
' standard list, putting the list back if the user cancels. It also swaps a popup-button editor
' into grdDynamic's cell editor for rows whose hidden column 7 holds text. InitGrd reads m_oRt,
' which ShowAndReturn assigns before showing the dialog. ShowPop creates m_oButSel when an editor
' appears, and ShowPopEnd writes its value back and removes it when the edit ends. Option Compare
' Text makes the string comparisons here case-insensitive.
Option Compare Text

Partial Class frmDgn_FldStds
    Inherits BaseDialogForm


    '部分控件

    Private Sub InitGrd()
        Dim i, nCount As Integer

        With Me.grdList
            .ClearCols()
            .AddCol(LoadResString(5000), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesList)
            .AddCol("", 60, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol(LoadResString(5002), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol(LoadResString(5003), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesCheck)
            ' Setting RowCount to zero before setting it to nCount empties any earlier rows, so
            ' the grid holds exactly one row per field of m_oRt.
            .RowCount = 0
            nCount = m_oRt.Fields.Count
            .RowCount = nCount
            For i = 0 To nCount - 1
                ' Passes four values for five columns: a blank list cell, fixed text, the field
                ' name and the field Id in the zero-width column 3. The check column 4 is left
                ' unset.
                .SetRow(i, "", "行政字段", m_oRt.Fields.Item(i).Name, m_oRt.Fields.Item(i).Id)
            Next
        End With

        With Me.grdDynamic
            .ClearCols()
            .AddCol(LoadResString(5004), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol(LoadResString(10393), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol(LoadResString(5005), 150, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesPopup)
            .AddCol(LoadResString(5006), 150, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesPopup)
            ' From here on, every column is zero-width, giving hidden columns 4 through 18 that
            ' carry row data. Column 7 decides whether the popup editor is used, and popClear
            ' clears columns 8, 9 and 13.
            .AddCol("", 0)
            .AddCol("", 0)
            .AddCol("", 0)
            .AddCol("", 0)

            .AddCol("", 0)
            .AddCol("", 0)

            .AddCol("", 0)
            .AddCol("", 0)

            .AddCol("", 0)
            .AddCol("", 0)
            .AddCol("", 0)
            .AddCol("", 0)

            .AddCol("", 0)
            .AddCol("", 0)
            .AddCol("", 0)
            .RowCount = 0
        End With


        With Me.grdAutoId
            .ClearCols()
            .AddCol(LoadResString(5031), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol(LoadResString(5032), 200, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol(LoadResString(5006), 200, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesPopup)
            .AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
        End With

        With Me.grd2dBarcodeBind
            .ClearCols()
            .AddCol(LoadResString(10366), 200, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol(LoadResString(5142), 300, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesList)
            .AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .SetDropDown(2, GetList2(CESEnum_StdType.t2dBarcode))
        End With

        With Me.grdInfoCollection
            .ClearCols()
            '初始化列头 
            .AddCol(LoadResString(10742), 180, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol(LoadResString(23691), 280, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesList)
            .AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .AddCol(LoadResString(30595), 90, Ocx11.MyGrid.CESEnum_GridColEditStyle.gesNone)
            .SetDropDown(2, GetList2(CESEnum_StdType.tInfoCollectionItem))
        End With

    End Sub

    Public Function ShowAndReturn(ByVal rt As ESRtTable, ByVal tabs As ESRtTables, ByRef rf As ESRtField) As DialogResult
        ' Copies the current entries into a separate list so that a cancelled dialog can put them
        ' back.
        Dim oRFlds As New List(Of ESRtFldStd)
        For Each oFld As ESRtFldStd In rf.FldStdList
            oRFlds.Add(oFld)
        Next
        Me.m_oRf = rf
        Me.m_oRt = rt
        Me.m_oTabs = tabs
        Dim ret As DialogResult = MyBase.ShowDialog
        If ret = DialogResult.OK Then
            rf = Me.m_oRf
        Else
            ' On any result other than OK, the list is cleared and refilled in its original order.
            ' Only which entries the list holds, and their order, is restored.
            Me.m_oRf.FldStdList.Clear()
            For Each oFld As ESRtFldStd In oRFlds
                Me.m_oRf.FldStdList.Add(oFld)
            Next
        End If
        Return ret

    End Function 


    Private Sub grdDynamic_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdDynamic.CellEndEdit
        ' Ends the popup editor only for rows flagged in hidden column 7. ShowPopEnd also does
        ' nothing when no popup control exists.
        If Me.grdDynamic.Text(Me.grdDynamic.CurrentRowIndex, 7) <> "" Then
            Me.ShowPopEnd()
        End If
    End Sub

    Private Sub grdDynamic_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles grdDynamic.EditingControlShowing
        If Me.grdDynamic.Text(Me.grdDynamic.CurrentRowIndex, 7) <> "" Then
            Me.ShowPop(sender, e)
        End If
    End Sub

    Private Sub ShowPop(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs)
        ' Read-only cells keep the grid's default editor.
        If Me.grdDynamic.CurrentCell.ReadOnly Then Exit Sub
        Dim pn As Panel
        Dim txt As TextBox
        '使用自绘编辑列
        txt = e.Control
        pn = txt.Parent
        ' Empties the panel that hosts the editing text box, then adds the popup control first and
        ' the text box after it. Both fill the panel, and BringToFront keeps the popup control on
        ' top.
        pn.Controls.Clear()
        pn.Dock = DockStyle.Fill

        Me.m_oButSel = New Ocx11.DataGridViewPopButtonEditingControl
        Me.m_oButSel.EditingControlFormattedValue = txt.Text

        pn.Controls.Add(Me.m_oButSel)

        Me.m_oButSel.EditingControlDataGridView = sender
        ' These handlers are removed in ShowPopEnd. A new control is created on every ShowPop, so
        ' the teardown must run before the next edit.
        AddHandler Me.m_oButSel.Popup, AddressOf Me.grdDynamic_popup
        AddHandler Me.m_oButSel.popClear, AddressOf Me.grdDynamic_popClear
        Me.m_oButSel.Dock = DockStyle.Fill
        Me.m_oButSel.BringToFront()
        pn.Controls.Add(txt)
        txt.BorderStyle = BorderStyle.Fixed3D
        txt.Dock = DockStyle.Fill

    End Sub
    Private Sub ShowPopEnd()
        If Not (Me.m_oButSel Is Nothing) Then

            ' Maps the displayed column index to the grid's real column before writing the popup
            ' value back into the cell.
            Dim nRealIdex As Integer = Me.grdDynamic.RealColumnIndex(Me.grdDynamic.CurrentCell.ColumnIndex)
            Me.grdDynamic.Text(Me.grdDynamic.CurrentRowIndex, nRealIdex) = CStr(Me.m_oButSel.EditingControlFormattedValue)

            Dim pn As Panel
            pn = Me.m_oButSel.Parent
            ' Detaches, unhooks and disposes the control, then sets it to Nothing, so a second
            ' call does not tear it down again.
            pn.Controls.Remove(Me.m_oButSel)
            RemoveHandler Me.m_oButSel.Popup, AddressOf Me.grdDynamic_popup
            RemoveHandler Me.m_oButSel.popClear, AddressOf Me.grdDynamic_popClear
            Me.m_oButSel.Dispose()
            Me.m_oButSel = Nothing
            ' Also releases m_oFld along with the popup control.
            Me.m_oFld = Nothing
        End If
    End Sub

    Private Sub grdDynamic_popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles grdDynamic.popClear
        Me.grdDynamic.Text(rowIndex, Me.grdDynamic.RealColumnIndex(columnIndex)) = ""
        ' Clearing real column 3 also blanks hidden columns 8 and 9 and calls SetChkNoMatch.
        ' Clearing column 4 blanks column 13. For example, clearing column 3 in row 2 empties
        ' cells (2,3), (2,8) and (2,9).
        If grdDynamic.RealColumnIndex(columnIndex) = 3 Then
            Me.grdDynamic.Text(rowIndex, 8) = ""
            Me.grdDynamic.Text(rowIndex, 9) = ""
            SetChkNoMatch()

        ElseIf grdDynamic.RealColumnIndex(columnIndex) = 4 Then
            Me.grdDynamic.Text(rowIndex, 13) = ""
        End If
    End Sub

End Class
