' Keeps a second grid of chosen rows in step with the checkbox column of the main grid, and also
' toggles expansion of the tree's node "1" and saves column widths. ClickGrid builds one text key
' from a row's cells and uses m_oDic as a per-key counter. Because of that counter, the same key
' can be added several times, and each uncheck removes only one matching row. m_bExpandAll is
' shared by the toolbar button and the collapse handler so the button label follows the tree
' state. Option Compare Text makes the string tests here case-insensitive.
Option Compare Text

Partial Friend Class frmRun_PopList
    Inherits VeltaVia.BaseDialogForm

    ''' <summary>
    ''' Goes on only when changedRows is non-empty and PubFunc.ItemExists finds index in it under
    ''' "Index"; otherwise one of the two guards exits early.
    ''' </summary>
    Private Sub ClickGrid(ByVal index As Integer, ByVal changedRows As String)
        If changedRows <> "" Then
            If PubFunc.ItemExists(index, changedRows, "Index") = False Then
                Exit Sub
            End If
        End If

        If changedRows = "" Then
            Exit Sub
        End If

        Dim oListSelected() As String
        Dim isMult As Integer
        Dim m As Integer
        ' When the first field of m_oRs is named Multi, both loops start one column later, so
        ' column 1 is skipped.
        If m_oRs.fieldName(0) = "Multi" Then
            isMult = 1
        End If
        If CBool(grd.EditedFormattedValue(index, 0)) Then
            ' Slot 0 stays empty, the cells go to slots 1 onward and the key goes in the slot
            ' after the last cell. Example: ColumnCount 4 and isMult 0 read columns 1 and 2 into
            ' slots 1 and 2 and put the key in slot 3; cells A and B give " and displayedName A
            ' and displayedName B".
            ReDim oListSelected(grd.ColumnCount - isMult)
            Dim strTemp As String = ""

            m = 1
            For j As Integer = 1 + isMult To grd.ColumnCount - 2
                oListSelected(m) = grd.Text(index, j)
                strTemp = strTemp & " and displayedName " & grd.Text(index, j)
                m = m + 1
            Next
            oListSelected(m) = strTemp
            ' Counts how many rows with this key sit in grdSelect, so repeated checks stay
            ' balanced with later unchecks.
            If Not m_oDic.ContainsKey(strTemp) Then
                m_oDic.Add(strTemp, 1)
            Else
                m_oDic(strTemp) += 1
            End If
            grdSelect.RowCount = grdSelect.RowCount + 1
            grdSelect.SetRow(grdSelect.RowCount - 1, oListSelected)
            grdSelect.ImageValue(grdSelect.RowCount - 1, 1) = ImageList1.Images(0)
        Else
            Dim strKey As String = ""
            Dim strDisplayedName As String = ""
            ' Rebuilds the same key the checked branch stored, so the row can be found by
            ' searching the last column of grdSelect for it.
            For j As Integer = 1 + isMult To grd.ColumnCount - 2
                strKey = strKey & " and displayedName " & grd.Text(index, j)
            Next
            ' An uncheck for a row that was never added is ignored.
            If Not m_oDic.ContainsKey(strKey) Then
                Return
            End If
            Dim nIndex = grdSelect.FindRow(grdSelect.ColumnCount - 1, strKey, 0)
            grdSelect.Rows.RemoveAt(nIndex)
            m_oDic(strKey) -= 1
            ' Dropping the entry at zero keeps ContainsKey meaning that at least one such row is
            ' still listed.
            If m_oDic(strKey) <= 0 Then
                m_oDic.Remove(strKey)
            End If
        End If
    End Sub

    Private Sub tbExpandAllOrCollapseAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbExpandAllOrCollapseAll.Click
        ' m_bExpandAll records the last action, so successive clicks alternate between expanding
        ' every descendant of node "1" and collapsing it.
        If m_bExpandAll = False Then
            tv.GetNode("1").ExpandAll()
            tbExpandAllOrCollapseAll.Text = ResourceControl.LoadResString("175822", "tbExpandAllOrCollapseAll")
            tbExpandAllOrCollapseAll.Image = ImageList1.Images(1)
            m_bExpandAll = True
        Else
            tv.GetNode("1").Collapse(False)
            tbExpandAllOrCollapseAll.Text = ResourceControl.LoadResString("175796", "tbExpandAllOrCollapseAll")
            tbExpandAllOrCollapseAll.Image = ImageList1.Images(2)
            m_bExpandAll = False
        End If
    End Sub


    Private Sub tv_AfterCollapse(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterCollapse
        '因为collapse不触发CHANGED，所以需要在此处处理收缩后展开全部链接的图标
        If e.Node.Name = "1" Then
            tbExpandAllOrCollapseAll.Text = ResourceControl.LoadResString("175744", "tbExpandAllOrCollapseAll")
            tbExpandAllOrCollapseAll.Image = ImageList1.Images(2)
            m_bExpandAll = False
        End If
    End Sub

    Private Sub grd_ColumnWidthChanged(ByVal columnIndex As Integer, ByVal Name As String, ByVal headerText As String, ByVal width As Integer) Handles grd.ColumnWidthChanged
        '保存列宽信息
        For i As Integer = 0 To m_oList.CountListFld - 1
            ' The width is stored under the list Id and the field Id of the first field whose name
            ' matches the column name.
            If m_oList.ListFld(i).FldName = Name Then
                SettingXmlHelper.SavePopListGridWidth(m_oList.Id.ToString(), m_oList.ListFld(i).FldId, width)
                Exit For
            End If
        Next
    End Sub
End Class
