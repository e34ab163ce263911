' Saves the table-design dialog's settings: the sort order, the grouping, the grid of all tables
' and the single selected table. Each routine reads the controls, validates them, builds a
' comma-joined list or updates table objects, and then hands the result to m_oRepo or a newly
' connected cESM. Any failure is raised with Err.Raise, so the caller handles every problem
' through one error path. Option Compare Text makes every string comparison here case-insensitive,
' so a rename that changes only letter case is not treated as a rename.
Option Compare Text
Partial Friend Class frmDgn_Tables
	Inherits BaseDialogForm
	
	'Tab型录排序配置
	
	Private Sub SaveTab_Ord()
		Dim arrCbo() As Ocx11.MyCbo
		Dim arrType() As Ocx11.MyCbo
		Dim nColIndex As Integer
		Dim sOrdList As String
		Dim nField As Integer
		
		' Order
		arrCbo = New Ocx11.MyCbo(2){} '3个元素，0 to 2
		arrCbo(0) = _cboOrdNo_1
		arrCbo(1) = _cboOrdNo_2
		arrCbo(2) = _cboOrdNo_3
		arrType = New Ocx11.MyCbo(2){}
		arrType(0) = _cboOrdType_1
		arrType(1) = _cboOrdType_2
		arrType(2) = _cboOrdType_3
		sOrdList = ""
		' The m_arrOrdNo and m_arrOrdType arrays record all three slots, but only slots with a
		' selection past index 0 enter the list. For example, field 12 with type 0 and field 7
		' with type 2 build ",12,7:2".
		For nColIndex = 0 To UBound(arrCbo)
			m_arrOrdNo(nColIndex) = arrCbo(nColIndex).ItemData
			m_arrOrdType(nColIndex) = arrType(nColIndex).SelectedIndex
			If arrCbo(nColIndex).SelectedIndex > 0 Then
				nField = arrCbo(nColIndex).ItemData
				' Raises when ItemExists finds the field already in the list built so far, checked
				' in both its plain form and its "field-1" form.
				If ItemExists(CStr(nField), sOrdList, "Field-ORD") Or ItemExists(CStr(nField) & "-" & CStr(1), sOrdList, "Field-Group") Then
					Err.Raise(-1, , ErrMsg(35999, arrCbo(nColIndex).Text))
				End If
				sOrdList = sOrdList & "," & nField
				If arrType(nColIndex).SelectedIndex > 0 Then
					sOrdList = sOrdList & ":" & arrType(nColIndex).SelectedIndex
				End If
			End If
		Next 
		If Len(sOrdList) > 0 Then
			' Mid drops the leading comma, so ",12,7:2" becomes "12,7:2". An empty list stays ""
			' and is still passed to UpdateOrd.
			sOrdList = Mid(sOrdList, 2)
		End If
		If Not m_oRepo.UpdateOrd(m_oTab, sOrdList) Then
			Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
		End If
	End Sub
	
	'Group by
	Private Sub SaveTab_Grp()
		Dim nCount As Integer
		Dim nField As Integer
		Dim sGroupList As String
		
		'Group By
		sGroupList = ""
		' Commits any cell still being edited so that Text returns the typed value.
		grdGrp.EndEdit()
		For nCount = 0 To grdGrp.RowCount - 1
			' Skips rows that are blank or that hold the text of resource 35977.
			If grdGrp.Text(nCount, 1) <> "" And grdGrp.Text(nCount, 1) <> ResourceControl.LoadResString(35977) Then
				nField = grdGrp.Text(nCount, 1)
				If ItemExists(CStr(nField), sGroupList, "Field-ORD") Or ItemExists(CStr(nField) & "-" & CStr(2), sGroupList, "Field-Group") Then
					Err.Raise(-1, , ErrMsg(35999, grdGrp.FormattedValue(nCount, 1)))
				End If
				sGroupList = sGroupList & "," & nField
				' A column-2 value is appended only when it is above 1. Field 5 with 3 gives
				' "5-3"; field 5 with 1 gives "5".
				If grdGrp.Text(nCount, 2) > 1 Then
					sGroupList = sGroupList & "-" & grdGrp.Text(nCount, 2)
				End If
			End If
		Next 
		If Len(sGroupList) > 0 Then
			sGroupList = Mid(sGroupList, 2)
		End If
		If Not m_oRepo.UpdateGrp(m_oTab, sGroupList) Then
			Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
		End If
	End Sub
	
	
	Private Sub SaveTabsInfo()
		Dim bTableRenamed As Boolean
		Dim bSaveTree As Boolean
		Dim nLoop As Integer
		Dim nPass As Integer
		Dim oTab As ESRtTable
		Dim oTabs As ESRtTables
		Dim oESM As cESM
		Dim sAlias As String
		Dim sDtId As String
		Dim sId As String
		Dim sMsg As String
		Dim sNewTabName As String
		Dim sOldTabName As String
		Dim sTabList As String
		
		oTabs = New ESRtTables
		grdTable.EndEdit()
		' Pass 0 only validates every row, and pass 1 writes into the table objects. A bad row
		' late in the grid therefore raises before any table object has changed.
		For nPass = 0 To 1
		' The lists are reset on each pass so that pass 1's duplicate check does not see the names
		' collected in pass 0.
		sId = ""
		sDtId = ""
		sTabList = ""
		For nLoop = 0 To grdTable.RowCount - 1
			'排序有变化，只需要用拖动的方式进行，系统会自动保存，所以TAB信息表保存时不再独立保存排序数组
			' Need Validation
			sNewTabName = PureString(grdTable.Text(nLoop, CESEnum_Table.TableName), "")
			grdTable.Text(nLoop, CESEnum_Table.TableName) = sNewTabName
			sOldTabName = grdTable.Text(nLoop, CESEnum_Table.OldTabName)
			If sNewTabName = "" Then
				Err.Raise(-1, , ResourceControl.LoadResString(35983))
			End If
			' The table object is found by the grid's OldTabName column, because the new name is
			' not stored yet.
			oTab = m_oTabs.Item(sOldTabName)
			If ItemExists(sNewTabName, sTabList, "Add") Then
				grdTable.CurrentCell = grdTable.Rows(nLoop).Cells(1)
				grdTable.Focus()
				Err.Raise(-1, , ErrMsg(35724, sNewTabName))
			End If
			If sNewTabName <> sOldTabName Then
				sMsg = ""
				If Not Valid_TableName(sNewTabName, sMsg) Then
					grdTable.CurrentCell = grdTable.Rows(nLoop).Cells(1)
					grdTable.Focus()
					Err.Raise(-1, , sMsg)
				End If
				If CheckDtExists(sNewTabName) Then
					grdTable.CurrentCell = grdTable.Rows(nLoop).Cells(1)
					grdTable.Focus()
					Err.Raise(-1, , GetErrMsg(ResourceControl.LoadResString(35854), nLoop, sNewTabName))
				End If
				AppItemToList(CStr(oTab.Id), sId, ",", False)
				AppItemToList(CStr(oTab.DtId), sDtId, ",", False)
				bTableRenamed = True
			End If
			
			' sTabList collects every row's new name so that a later row repeating it raises at
			' the ItemExists check above.
			AppItemToList(sNewTabName, sTabList, "，", False)
			sAlias = ClearSpecChar(grdTable.Text(nLoop, CESEnum_Table.AliasName))
			grdTable.Text(nLoop, CESEnum_Table.AliasName) = sAlias
			If sAlias <> "" And sAlias <> oTab.Alias Then
				sMsg = ""
				If Not Valid_ObjName(sAlias, sMsg) Then
					Err.Raise(-1, , sMsg)
				End If
			End If
			If nPass = 0 Then Continue For
			oTab.Name = sNewTabName
			If Not oTab.InLinkServer Then
				oTab.RealName = sNewTabName
			End If
			oTab.Alias = sAlias
			oTab.Hidden = grdTable.CheckedCell(nLoop, 7)
			oTab.ExtDownward = grdTable.CheckedCell(nLoop, 5)
			oTab.ExtRightward = grdTable.CheckedCell(nLoop, 6)
			oTab.Hidden = grdTable.CheckedCell(nLoop, 7)
			oTab.Required = grdTable.CheckedCell(nLoop, 9)
			' Num follows the grid's row order. Any change sets bSaveTree so the tree is rebuilt
			' after saving.
			If oTab.Num <> nLoop Then
				oTab.Num = nLoop
				bSaveTree = True
			End If
			oTabs.Add(oTab)
		Next 
		Next
		' m_oTabs is replaced by a collection in grid row order.
		m_oTabs = oTabs
		oESM = New cESM
		oESM.Connect(g_newConnState, "", "")
		
		If Not oESM.SaveTabsInfo(m_oTabs) Then
			Err.Raise(oESM.ErrNumber, , oESM.ErrDescription)
		End If
		
		m_bChangedOnTab = False
		
		If Not m_oTab Is Nothing Then
			SetForm_TableInfo(m_oTab, False)
		End If
		If bSaveTree Then
			ShowTree()
			tv.SelectedNode = tv.Nodes(0)
		End If
		If bTableRenamed Then
			For nLoop = 0 To grdTable.RowCount - 1
				' OldTabName is synced after a successful save, so the next save treats these rows
				' as unchanged.
				If grdTable.Text(nLoop, CESEnum_Table.OldTabName) <> grdTable.Text(nLoop, CESEnum_Table.TableName) Then
					grdTable.Text(nLoop, CESEnum_Table.OldTabName) = grdTable.Text(nLoop, CESEnum_Table.TableName)
					' A rebuilt tree already shows the new names, so nodes are renamed
					' individually only when no rebuild happened.
					If Not bSaveTree Then
						tv.Nodes(NodeKey(CESEnum_tvType.Table, grdTable.Text(nLoop, CESEnum_Table.TableId))).Text = grdTable.Text(nLoop, CESEnum_Table.TableName)
					End If
				End If
			Next 
			
			m_bTabRngChanged = True
		End If
		oTab = Nothing
		oTabs = Nothing
		oESM = Nothing
	End Sub
	
	Private Sub SaveTab_Info()
		Dim bTabRenamed As Boolean
		Dim oESM As cESM
		Dim sAlias As String
		Dim sMsg As String
		Dim sNewTabName As String
		Dim sOldTabName As String
		sAlias = ""
		sMsg = ""
		' Before each raise, focus moves to the offending control.
		If Trim(cboSheetName.Text) = "" Then cboSheetName.Focus() : Err.Raise(-1, , ErrMsg(21301)) '页名不能空
		'-----
		sNewTabName = PureString(txtTableName.Text, "")
		txtTableName.Text = sNewTabName
		If sNewTabName = "" Then txtTableName.Focus() : Err.Raise(-1, , ErrMsg(35725)) ' "数据表的名称不能为空。"
		sOldTabName = m_oTab.Name
		'-----
		If sNewTabName <> sOldTabName Then
			If Not Valid_TableName(sNewTabName, sMsg) Then txtTableName.Focus() : Err.Raise(-1, , sMsg)
			If CheckDtExists(sNewTabName) Then txtTableName.Focus() : Err.Raise(-1, , ErrMsg(35726, sNewTabName)) '存在同名数据表。
			bTabRenamed = True
		End If
		
		' The alias is read and stored only when optVisible is checked; otherwise the table keeps
		' its current alias.
		If optVisible.Checked Then
			sAlias = ClearObjName(txtAlias.Text)
			If sAlias <> "" And m_oTab.Alias <> sAlias Then
				If Not Valid_ObjName(sAlias, sMsg) Then txtAlias.Focus() : Err.Raise(-1, , sMsg)
			End If
			m_oTab.Alias = sAlias
		End If
		
		If bTabRenamed Then
			m_oTab.Name = sNewTabName
			If Not m_oTab.InLinkServer Then '非连接服务器中的归档表
				m_oTab.RealName = sNewTabName
			End If
			' The table is removed under its old name before being re-added under the new one.
			m_oTabs.Remove((sOldTabName)) '需要先删除原有TAB节点
			m_oTabs.Add(m_oTab)
		End If
		
		' Sheet ID 信息
		If m_oTab.SheetId <> cboSheetName.ItemData Then m_bTabRngChanged = True
		m_oTab.SheetId = cboSheetName.ItemData
		m_oTab.SheetName = cboSheetName.Text
		' 隐藏
		m_oTab.Hidden = optHidden.Checked
		'扩展
		If chkExtDown.Enabled Then
			m_oTab.ExtDownward = chkExtDown.Checked
		End If
		If chkExtRight.Enabled Then
			m_oTab.ExtRightward = chkExtRight.Checked
		End If
		' Required is cleared whenever the frame is hidden, whatever the checkbox shows.
		If frmRequired.Visible And chkRequired.Checked Then
			m_oTab.Required = True
		Else
			m_oTab.Required = False
		End If
		
		
		
		oESM = New cESM
		oESM.Connect(g_newConnState, "", "")
		If Not oESM.SaveTabInfo(m_oTab) Then
			Err.Raise(oESM.ErrNumber, , oESM.ErrDescription)
		End If
		m_bChangedOnTab = False
		If bTabRenamed Then
			tv.CurrentNode().Text = sNewTabName
			m_oState.ItemText = sNewTabName
			lblTabName.Text = GetCaptionOflblTabName_(sNewTabName)
			' m_bTabRngChanged is set here, and also when the sheet id changed, to flag further
			' saving.
			m_bTabRngChanged = True '修改名称后需要保存其Module
		End If
		SetForm_GrdTable()
		oESM = Nothing
	End Sub
	
	
	Private Function GetCaptionOflblTabName_(ByVal sTabName As String) As String '字符串 
		Dim nShortenLen As Integer
		Const DefLen As Integer = 20
		nShortenLen = DefLen
		' If resource 35615 parses to 8, the limit doubles from 20 to 40 characters.
		If CDbl(ResourceControl.LoadResString(35615)) = 8 Then nShortenLen = nShortenLen * 2
		' With the default limit, a 25-character name becomes its first 20 characters followed by
		' "...".
		If Len(sTabName) > nShortenLen Then sTabName = Strings.Left(sTabName, nShortenLen) & "..."
		Return GetErrMsg(ResourceControl.LoadResString(35580, "Name"), sTabName)
	End Function
End Class
