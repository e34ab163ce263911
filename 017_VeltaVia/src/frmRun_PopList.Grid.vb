' Fills and drives the grid of a popup list dialog. ShowGrd loads m_oRs into grd, hides columns,
' applies saved widths, makes picture and link columns editable and re-checks rows recorded in
' m_oDic. Editable cells get a pop button that opens the value through a local file cached in
' m_hPics. ClickOk and GetReturnText fill m_arrReturnVal from grd, or from grdSelect when chkMulti
' is checked. Paging labels change m_iPageNo and FilterData changes m_sDataFilter, and both then
' call RefreshGrid. Option Compare Text makes the = and InStr string tests case-insensitive, so
' field-name matches ignore case.
Option Compare Text

Imports System.IO
Imports Ocx11.BtnPopupEventArgs
Imports ESCore.ModReturn
Imports ESCore.ModuleCore
Imports ESCore.MainDll
Imports ESCommonControl
Imports ESCommonControl.ModPubFun
Imports ESBase.Const.PubConst
Imports ESBase.Const.ConstValue
Imports ESBase.Const.ModErrNum
Imports ESBase.Const.ModErrMsg
Imports ESBase.Const.ModUserAction
Imports ESBase.Const.CESErrClass
Imports ESBase.Const.ModFlag
Imports ESBase.Const.ModMessage
Imports ESBase.Const.FileNameExt
Imports ESBase.Const.TypeConstDef_EUR
Imports ESBase.Define.TypeDef

Partial Friend Class frmRun_PopList
	Inherits VeltaVia.BaseDialogForm

	Private Sub ShowGrd(Optional ByVal sortName As String = "", Optional ByVal sortType As System.Windows.Forms.SortOrder = System.Windows.Forms.SortOrder.None)
		Dim i As Short
		Dim iWidth As Integer, iOffset As Integer, j As Integer, k As Integer
		Dim hChecked As Dictionary(Of String, Integer)
		Dim sHiddenCols As String = ""
		Dim sPicFlds As String = ""

		' An empty first field name means the first column of the data is hidden and every later
		' column position shifts by one.
		If m_oRs.fieldName(0) = "" Then
			iOffset = 1
			sHiddenCols = CStr(1)
		End If

		Dim sRowKey As String
		Dim oFld As CESType_ListFld
		For i = 1 To m_oList.CountListFld
			oFld = m_oList.ListFld(i - 1)
			If oFld.Hidden Then
				' Passes the grid position, i + iOffset, to AppItemToList with sHiddenCols, so
				' with iOffset 1 a hidden first list field gives position 2.
				PubFunc.AppItemToList(CStr(i + iOffset), sHiddenCols, "", False)
			End If
			If oFld.BaseType = CESEnum_BaseType.esBaseTypePic Then
				sPicFlds = sPicFlds & oFld.FldName & ""
			End If
			If oFld.BaseType = CESEnum_BaseType.esBaseTypeLink Then
				sPicFlds = sPicFlds & oFld.FldName & ""
			End If
			oFld = Nothing
		Next

		' The hidden columns and sort are handed to the grid with the data, so all later column
		' indexes refer to the grid as built here.
		grd.SetDataSource(TransData.TransRs(m_oRs, "", Nothing, 0, 0), sHiddenCols, sortName, sortType, Nothing)
		' In multi-select the grid has a leading check column, and freezing it keeps the check
		' boxes in view while scrolling.
		If grd.ChkMultiSelect Then
			grd.Columns(0).Frozen = True
		End If

		For i = 0 To grd.ColumnCount - 1
			For k = 0 To m_oList.CountListFld - 1
				If m_oList.ListFld(k).FldName = grd.Columns(i).Name Then
					' A saved width of -1 leaves the column at its default width.
					iWidth = SettingXmlHelper.GetPopListGridWidth(CStr(m_oList.Id), CStr(m_oList.ListFld(k).FldId))
					If iWidth = -1 Then
						Exit For
					End If
					grd.Columns(i).Width = iWidth
					Exit For
				End If
			Next
		Next

		' Picture and link columns become editable at width 100 so that EditingControlShowing can
		' host the pop button in them. Field j maps to grid column j + 1 when the leading check
		' column is present.
		For j = 0 To m_oRs.fieldCount - 1
			If InStr(1, sPicFlds, "" & m_oRs.fieldName(j) & "") > 0 Then
				If m_bMultiSelect Then
					grd.Columns(j + 1).ReadOnly = False
					grd.Columns(j + 1).Width = 100
				Else
					grd.Columns(j).ReadOnly = False
					grd.Columns(j).Width = 100
				End If
			End If
		Next

		' Restores checks by content. Each row key joins the cell texts from column 1 + iOffset
		' through the second-to-last column. m_oDic holds how many rows with that key may be
		' checked, and hChecked counts the matches so far. For example, with m_oDic("AB") = 2 and
		' three rows keyed AB, the first two are checked and the third is not.
		hChecked = New Dictionary(Of String, Integer)
		sRowKey = ""
		For i = 0 To grd.RowCount - 1
			sRowKey = ""
			For j = 1 + iOffset To grd.ColumnCount - 2
				sRowKey = sRowKey & "" & grd.Text(i, j)
			Next
			If m_oDic.ContainsKey(sRowKey) Then
				If hChecked.ContainsKey(sRowKey) Then
					hChecked(sRowKey) = hChecked(sRowKey) + 1
				Else
					hChecked.Add(sRowKey, 1)
				End If
				If hChecked(sRowKey) <= m_oDic(sRowKey) Then
					grd.Checked(i) = True
				End If
			End If
		Next
		' Commits pending check edits before the page information is redrawn.
		grd.EndEdit()
		ShowPageInfo()
	End Sub

	Private Sub grd_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs) Handles grd.EditingControlShowing
		Try
			Dim CellTextBox As TextBox

			' Read-only cells keep the standard editor, so only the columns opened in ShowGrd get
			' the custom controls.
			If grd.CurrentCell.ReadOnly Then
				Exit Sub
			End If
			CellTextBox = CType(e.Control, TextBox)
			Dim CellPanel As Panel = CellTextBox.Parent
			CellPanel.Controls.Clear()

			' Unhooks the previous button so that a discarded button cannot still raise grd_popup.
			If m_oPopButton IsNot Nothing Then
				RemoveHandler m_oPopButton.Popup, AddressOf grd_popup
				m_oPopButton = Nothing
			End If

			' The pop button is added only when the cell has text, so empty cells show just the
			' read-only text box.
			If Not String.IsNullOrEmpty(grd.Text) Then
				m_oPopButton = New Ocx11.DataGridViewPopButtonEditingControl(True, True)
				m_oPopButton.EditingControlDataGridView = grd
				AddHandler m_oPopButton.Popup, AddressOf grd_popup
				CellPanel.Controls.Add(m_oPopButton)
				m_oPopButton.EditingControlFormattedValue = CellTextBox.Text
				m_oPopButton.Dock = DockStyle.Fill
				m_oPopButton.BringToFront()
			End If
			' The value can be viewed but not typed over, and the pop button stays the only
			' action.
			CellTextBox.ReadOnly = True
			CellPanel.Controls.Add(CellTextBox)
			CellTextBox.BorderStyle = BorderStyle.Fixed3D
			CellTextBox.Dock = DockStyle.Fill
		Catch ex As Exception
			ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
		End Try
	End Sub

	Private Sub grd_popup(ByVal sender As Object, ByVal e As Ocx11.BtnPopupEventArgs) Handles grd.popup
		Dim file As String = ""
		' RealColumnIndex maps the event's column to the grid column that holds the text.
		Dim Uri As String = grd.Text(e.RowIndex, grd.RealColumnIndex(e.ColumnIndex))
		If String.IsNullOrEmpty(Uri) Then Exit Sub
		On Error GoTo L0
		' m_hPics maps each URI to its local file, so a URI is fetched only once per dialog. A URI
		' starting with "/" is passed with mode 1 and any other with mode 2.
		If m_hPics.ContainsKey(Uri) Then
			file = m_hPics.Item(Uri)
		Else
			If Uri(0) = "/" Then
				file = g_oEMnew.picToLocal(Uri, 1)
			Else
				file = g_oEMnew.picToLocal(Uri, 2)
			End If
			' An empty result is not cached, so the next click tries again. An error is shown only
			' when g_oEMnew reports a nonzero number.
			If file <> "" Then
				m_hPics.Add(Uri, file)
			Else
				If g_oEMnew.ErrNumber Then ErrorControl.EchoError(g_oEMnew.ErrNumber, g_oEMnew.ErrDescription, Text, True, 0)
			End If
		End If

		If file <> "" Then
			ModPubFunc.OpenFileWithDefaultApp(file)
		End If

		Exit Sub
' Any runtime error is reported with g_oEMnew's error details rather than Err.
L0:
		ErrorControl.EchoError(g_oEMnew.ErrNumber, g_oEMnew.ErrDescription, Text, True, 0)
	End Sub

	Private Sub FilterData()
		Try
			Dim sDataFilter As String

			sDataFilter = m_sDataFilter
			' m_sDataFilter is assigned only when DataFilter returns True, so a cancelled filter
			' leaves the grid and the filter as they were.
			If PubSelectFunc.DataFilter(m_sRtId, sDataFilter, CESEnum_DataTvType.FilterFolder, m_oList) = False Then Exit Sub
			m_sDataFilter = sDataFilter

			RefreshGrid(False)
		Catch ex As Exception
			ErrorControl.EchoError(-1, ex.Message, Text, True, 0)
		End Try
	End Sub

	Private Sub ClickOk()
		' An empty grid closes with OK without filling m_arrReturnVal.
		If grd.RowCount = 0 Then
			Me.DialogResult = Windows.Forms.DialogResult.OK
			Me.Close()
			Exit Sub
		End If
		' With no fill list, a single text value is returned instead.
		If Len(m_sListFill) = 0 Then
			GetReturnText()
			Me.DialogResult = Windows.Forms.DialogResult.OK
			Me.Close()
			Exit Sub
		End If

		Dim arrListFill() As Integer
		Dim arrOut() As String = Split(m_sListFill, gc_sSubFldSplitFlag, -1, CompareMethod.Text)

		' UBound makes lFldCount the last index, so three fill entries give lFldCount 2 and three
		' rows of m_arrReturnVal.
		Dim lFldCount As Integer = UBound(arrOut)
		ReDim arrListFill(lFldCount)

		Dim oFld As CESType_ListFld
		If chkMulti.Checked Then
			' Multi-select with nothing chosen shows a message and leaves the dialog open.
			If grdSelect.RowCount = 0 Then
				ErrorControl.EchoMsg(ResourceControl.LoadResString("35215"))
				Exit Sub
			End If

			ReDim m_arrReturnVal(lFldCount, grdSelect.RowCount - 1)

			Dim objHash As New Hashtable
			' Header texts map to column indexes, skipping column 0 and empty headers.
			For i As Integer = 1 To grdSelect.ColumnCount - 1
				If grdSelect.HeaderText(i) <> "" Then
					objHash.Add(grdSelect.HeaderText(i), i)
				End If
			Next

			Dim sFldCode As String
			For j As Integer = 0 To lFldCount
				sFldCode = Split(arrOut(j), gc_sIDSplitFlag, -1, CompareMethod.Text)(0)
				oFld = m_oList.ListFld(sFldCode)
				' A code with no list field leaves arrListFill(j) at 0, so that value is read from
				' column 0.
				If Not oFld Is Nothing Then
					arrListFill(j) = objHash(oFld.DispName)
				End If
			Next

			For i As Integer = 0 To grdSelect.RowCount - 1
				For ii As Integer = 0 To lFldCount
					' m_arrReturnVal is indexed as (fill entry, selected row).
					m_arrReturnVal(ii, i) = grdSelect.Text(i, arrListFill(ii))
				Next
			Next
		Else
			ReDim m_arrReturnVal(lFldCount, 0)

			Dim objHash As New Hashtable
			For i As Integer = 1 To grd.ColumnCount - 1
				' Hashtable.Add throws on a duplicate header text, and the exception is not caught
				' in this method.
				objHash.Add(grd.HeaderText(i), i)
			Next

			Dim sFldCode As String
			For j As Integer = 0 To lFldCount
				' Single-select splits each entry on gc_sFldSplitFlag, while multi-select splits
				' on gc_sIDSplitFlag, and both keep the first part as the field code.
				sFldCode = Split(arrOut(j), gc_sFldSplitFlag, -1, CompareMethod.Text)(0)
				oFld = m_oList.ListFld(sFldCode)
				If Not oFld Is Nothing Then
					arrListFill(j) = objHash(oFld.DispName)
				End If
			Next

			For ii As Integer = 0 To lFldCount
				m_arrReturnVal(ii, 0) = grd.Text(grd.CurrentRowIndex, arrListFill(ii))
			Next
		End If

		Me.DialogResult = DialogResult.OK
		Me.Close()
	End Sub

	''' <summary>
	''' Returns one value. The first list field marked IsReturnText is used, or list field 0 when
	''' none is marked. In multi-select the value comes from the first row of grdSelect and stays at
	''' its ReDim default when grdSelect is empty.
	''' </summary>
	Private Sub GetReturnText()
		ReDim m_arrReturnVal(0, 0)

		Dim iFldCount As Integer, i As Integer, j As Integer
		iFldCount = m_oList.CountListFld

		Dim oFld As CESType_ListFld
		Dim objHash As New Hashtable
		For j = 1 To grd.ColumnCount - 1
			objHash.Add(grd.HeaderText(j), j)
		Next

		For i = 0 To iFldCount - 1
			oFld = m_oList.ListFld(i)
			If oFld.IsReturnText Then
				If chkMulti.Checked Then
					If grdSelect.RowCount > 0 Then
						m_arrReturnVal(0, 0) = grdSelect.Text(0, objHash(oFld.DispName))
					End If
				Else
					m_arrReturnVal(0, 0) = grd.Text(grd.CurrentRowIndex, objHash(oFld.DispName))
				End If
				Exit Sub
			End If
		Next i

		If chkMulti.Checked Then
			If grdSelect.RowCount > 0 Then
				m_arrReturnVal(0, 0) = grdSelect.Text(0, objHash(m_oList.ListFld(0).DispName))
			End If
		Else
			m_arrReturnVal(0, 0) = grd.Text(grd.CurrentRowIndex, objHash(m_oList.ListFld(0).DispName))
		End If
	End Sub

	Private Sub tv_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterExpand
		' Above 1000 nodes the tree loads lazily. A first child with text "." marks an unloaded
		' branch, and it is removed before ShowTree_part loads the children for the node name
		' without its first character.
		If m_iNodeCount > 1000 Then
			Dim o As System.Windows.Forms.TreeNode

			o = e.Node.Nodes(0)
			If o Is Nothing Then
				Exit Sub
			End If
			If o.Text <> "." Then
				Exit Sub
			End If
			o.Remove()

			ShowTree_part(IIf(e.Node.Name = "", "", Mid(e.Node.Name, 2, Len(e.Node.Name))), True)
		End If
		' Any expansion switches the toolbar button to Collapse All.
		tbExpandAllOrCollapseAll.Text = ResourceControl.LoadResString("C0004739", "Collapse All")
		tbExpandAllOrCollapseAll.Image = Me.ImageList1.Images(1)
	End Sub

	''' <summary>
	''' Passes the tree panel width to SizeControls when the tree is visible and 0 when it is
	''' hidden. The splitter handler below does the same.
	''' </summary>
	Private Sub frmRun_PopList_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		If tv.Visible = False Then
			SizeControls(0)
		Else
			SizeControls(SplitContainer1.Panel1.Width)
		End If
	End Sub

	Private Sub SplitContainer1_SplitterMoved(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles SplitContainer1.SplitterMoved
		If tv.Visible = False Then
			SizeControls(0)
		Else
			SizeControls(SplitContainer1.Panel1.Width)
		End If
	End Sub

	Private Sub SizeControls(ByVal x As Single)
		' On Error Resume Next lets the remaining sizing steps run even if one assignment fails.
		On Error Resume Next

		framePage.Width = picRight.Width - 10

		' The status bar is shown only in multi-select mode.
		stBar.Visible = chkMulti.Checked

		grd.Width = picRight.Width - 10
	End Sub

	Private Sub grd_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellDoubleClick
		' In multi-select mode a double-click first checks the row and adds it to the selection,
		' then confirms. A double-click on a header does neither.
		If e.RowIndex < 0 Then Exit Sub
		If chkMulti.Checked AndAlso Not grd.CheckedCell(grd.CurrentRowIndex, 0) Then
			grd.CheckedCell(grd.CurrentRowIndex, 0) = True
			ClickGrid(e.RowIndex, e.RowIndex)
			TotalSelect()
		End If

		If grd.RowCount = 0 Then
			Exit Sub
		End If

		' Stops when no row is current, so ClickOk always has a row to read in single-select.
		If grd.CurrentRowIndex < 0 Then Exit Sub
		ClickOk()
	End Sub

	Private Sub grd_CellEndEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellEndEdit
		Try
			' Pairs with EditingControlShowing so that the pop button is released when the edit
			' ends.
			If m_oPopButton IsNot Nothing Then
				RemoveHandler m_oPopButton.Popup, AddressOf grd_popup
				m_oPopButton = Nothing
			End If
		Catch ex As Exception
			ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
		End Try
	End Sub

	Private Sub LoadLine()
		Dim sFont As Font
		Dim sSubFont As Font

		sFont = Control.DefaultFont.Clone
		sSubFont = sFont
		sSubFont = Nothing

		Dim i As Short

		For i = 0 To 3
		Next
	End Sub

	Private Sub grd_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellContentClick
		' Column 0 is the check column in multi-select. ClickGrid syncs the selection for the
		' clicked row and TotalSelect updates the totals.
		If chkMulti.Checked AndAlso e.ColumnIndex = 0 Then
			ClickGrid(e.RowIndex, e.RowIndex)
			TotalSelect()
		End If
	End Sub

	Private Sub grd_CellContentDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellContentDoubleClick
		' Repeats the click handling so that a quick second click on a check box is also applied.
		If chkMulti.Checked AndAlso e.ColumnIndex = 0 Then
			ClickGrid(e.RowIndex, e.RowIndex)
			TotalSelect()
		End If
	End Sub

	Private Sub lblPage_MouseMove(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lblPage.MouseMove
	End Sub

	Private Sub lblPage_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lblPage.MouseDown
	End Sub

	Private Sub lblPage_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lblPage.MouseUp
	End Sub

	Private Sub lblPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _lblPage_0.Click, _lblPage_1.Click, _lblPage_2.Click, _lblPage_3.Click
		' The index is the last character of the label's name, so _lblPage_2 gives 2, which moves
		' to the next page.
		Dim Index As Integer = CShort(eventSender.Name.ToString.Substring(eventSender.Name.ToString.Length - 1))
		On Error GoTo L1
		Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

		Select Case Index
			Case 0
				m_iPageNo = 1
			Case 1
				m_iPageNo = m_iPageNo - 1
			Case 2
				m_iPageNo = m_iPageNo + 1
			Case 3
				m_iPageNo = m_iPageCount
		End Select

		' RefreshGrid reloads the grid for the new m_iPageNo.
		RefreshGrid(False)
L0:
		Me.Cursor = System.Windows.Forms.Cursors.Arrow
		Exit Sub
L1:
		ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		' After an error is reported, execution resumes at L0 so that the arrow cursor is always
		' restored.
		Resume L0
	End Sub

End Class
