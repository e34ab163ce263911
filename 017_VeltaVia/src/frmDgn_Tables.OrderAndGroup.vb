' Fills the table-design dialog's field grid, its three sort-order combo pairs and its grouping
' grid from a table's field definitions, and selects grid rows by id. SetForm_TabFld1Row writes
' one field's row and also records that field's sort slot in m_arrOrdNo and m_arrOrdType.
' SetForm_InitTabOrd and SetForm_TabOrdBy then read those arrays to set the combos, so field rows
' must be loaded first. SetForm_initTabGrp builds the grouping grid's columns and lists, then
' calls SetForm_TabGrp to place each grouped field. Option Compare Text makes the string
' comparisons here case-insensitive.
Option Compare Text

Imports ESDm
Imports Ocx11

Partial Friend Class frmDgn_Tables
	Inherits BaseDialogForm

#Region "Model Variable"
#End Region

#Region "Set..."
	Private Sub SetForm_TabFld1Row(ByVal r As Integer, ByRef rf As ESRtField)
		'--------------------------------------------------
		'	º¯Êý: Ë¢ÐÂ×Ö¶ÎÒ»ÐÐMyGrid
		'--------------------------------------------------
		Dim i As Integer
		' Link text depends on the link type. Outer links show the first link's URL, and web links
		' fall back to a resource default when it is empty. A table link shows the first link's
		' table name, and multi links join all names, e.g. "A;B;C".
		Dim strLink As String = ""
		With rf
			Select Case .LinkType
				Case Enum_LinkType.NoLink
					strLink = ""
				Case Enum_LinkType.OuterLink
					strLink = .FldLinks.Item(0).LinkToUrl
				Case Enum_LinkType.OuterWebLink
					strLink = IIf(String.IsNullOrEmpty(.FldLinks.Item(0).LinkToUrl), ResourceControl.LoadResString(ResID_DefNum_Http, ""), .FldLinks.Item(0).LinkToUrl)
				Case Enum_LinkType.RtLink
					strLink = .FldLinks.Item(0).LinkRtName			'Ö»È¡ÆäÖÐÒ»ÌõÁ¬½Ó
				Case Enum_LinkType.MultyLink
					For i = 0 To .FldLinks.Count - 1
						strLink = strLink & IIf(strLink = "", .FldLinks(i).LinkRtName, ";" & .FldLinks(i).LinkRtName)
					Next
			End Select
			'^_^ ´ýÓÀÐÂ½¨µÄ±íÑ¡ÖÐÐÐµÄ¹Ì¶¨É«£¬ÒòÎªÒªÖØ¸´µ÷ÓÃSETROw£¬á¨Ê¹ÓÃMyGridµÄSetRowµÄÕâ¸öÊôÐÔ
			If chkMultiSelect.Checked Then
				' Multi-select is switched off only around SetRow and switched back on after it,
				' so a checked box survives the row refresh.
				Call KeepMultiSelect(False)
				grdFld.ChkMultiSelect = False
			End If

			' EXT: ¶ÔÓÚÕûÊý¡¢ÕæÐÎ¡¢¾«¶ÈÐÍ£¬ÊäÈë·¨Å·ÖÞ¸ü¸Ä
			'       ²»ÔÊÐíÊÖ¹¤ÊäÈë
			grdFld.SetRow(r, .IsPk, .Name, .DataRng, CStr(IIf(Trim(.DataType) = "", ResID_FldEmptyDataType, Trim(.DataType))), _
								.InnerType, .NotNull, .Locked, .Hidden, .IsFindFld, .StdName, .NoClear, .IsMerge, CStr(.MergeDependFld), _
								.FldSpecial, .IsVirtual, strLink, .Id, .BaseType, .Name, .StdId, .Alias, .Prompt, .InputFingerPrint, GetDataFormatName(.DataFormat))
			If chkMultiSelect.Checked Then
				grdFld.ChkMultiSelect = True
				Call KeepMultiSelect(True)
			End If
			' v becomes the read-only state of the merge cell. Ordinary base types always lock it.
			' Ocx, picture, sound, video and formatted text lock it only on an FrmTab-style table
			' whose field has no head mark.
			Dim v As Boolean
			If .BaseType = CESEnum_BaseType.Ocx OrElse .BaseType = CESEnum_BaseType.Picture OrElse .BaseType = CESEnum_BaseType.Sound OrElse .BaseType = CESEnum_BaseType.Video OrElse .BaseType = CESEnum_BaseType.FormatText Then
				v = False
			Else
				v = True
			End If
			If Not v Then v = m_oTab.Style = CESEnum_TabStyle.FrmTab AndAlso .HeadMark = ESEnum_HeadMark.NoHead
			grdFld.CellReadonly(r, CESEnum_Fld.IsMerge) = v
			' Reads back the IsMerge value just written, so the dependency cell is editable only
			' while merging is checked.
			grdFld.CellReadonly(r, CESEnum_Fld.MergeDependFld) = Not CBool(grdFld.EditedFormattedValue(r, CESEnum_Fld.IsMerge))      '±£Ö¤ ÒþÌå ºÍ ±£Ö¤·Ç¿Õ µÄ»¥³â
			If rf.IsIdentity Then
				'×Ô¶¯Ôö³¤ÊôÐÔ²»ÒªÓÃ»§±à¼­
				grdFld.CellReadonly(r, CESEnum_Fld.DataType) = True
			End If
			'£¸£´ ½¨Òé±äÎªÖ»¶Á
			If .BaseType = CESEnum_BaseType.Ocx Or .InputFingerPrint = True Then
				' Ocx and fingerprint-input fields lock their edit, clear and special cells, and
				' Ocx fields also lock Hidden. Other fields reopen these cells, with Special
				' following v.
				grdFld.CellReadonly(r, CESEnum_Fld.NoEdit) = True
				grdFld.CellReadonly(r, CESEnum_Fld.NoClear) = True
				'Í¼Æ¬ÓÐÒ»¸ö ±£Ö¤ÔÚÎÄ¼þÏµÍ³ÖÐÓÐÒ»¸ö¹Ì¶¨µÄ¸ñÊ½£¬ ËùÒÔ¿Õ¼ä·ÖÅä ²»ÄÜ¸ÄÒ²²»ÄÜÓÃ»§À´ÊäÈëÄ£¿é»òÇå³ýÄ£¿é
				'½¨ÒÉ ¹¦ÄÜ²»ÒªÊ¹ÓÃ ´æÔÚ µ½µÚ9ÁÐ ÆÁ±Î³öÏÖ ÒÀ´ÎÏÂÀ­ÑéÖ¤¹¦ÄÜ ¹¦ÄÜÁÐ ²»¸ø³öÏÖ ÔÚTAB¶Ë
				grdFld.CellReadonly(r, CESEnum_Fld.Special) = True
				If .BaseType = CESEnum_BaseType.Ocx Then grdFld.CellReadonly(r, CESEnum_Fld.Hidden) = True
			Else
				'¼ÓÕâ¸öÈ¥³ý´æ»úÀÛ²»ÄÜ²å¸Ä±äÁÐ
				grdFld.CellReadonly(r, CESEnum_Fld.Hidden) = False  '´æ»úÀÛ ÓÉÓÚ ÒÀ´ÎÏÂÀ­ÑéÖ¤¹¦ÄÜ¿¿µ½¶þ¼¶¼¯³ÉÀï
				grdFld.CellReadonly(r, CESEnum_Fld.NoEdit) = False
				grdFld.CellReadonly(r, CESEnum_Fld.NoClear) = False
				grdFld.CellReadonly(r, CESEnum_Fld.Special) = v

			End If	   	'ÓÐTABÒ³ »¹ÄÜÓÐ´æ»ú ÔÊÐí Óë ²»Ó¦ÓÃÔÚTAB Ê±TABÒ³µÄ±ØÒªÐÔ
			' OrdNo is a 1-based sort slot, and OrdType is shifted to a 0-based combo index. For
			' example, OrdNo 2 with OrdType 2 stores the id at index 1 with type 1, the second
			' direction item.
			If .OrdNo > 0 Then
				m_arrOrdNo(.OrdNo - 1) = .Id
				m_arrOrdType(.OrdNo - 1) = .OrdType - 1
			End If

			' Primary-key fields always keep the not-null cell locked.
			If rf.IsPk Then grdFld.CellReadonly(r, CESEnum_Fld.NotNull) = True
		End With
	End Sub


	''' <summary>
	''' Each sort-field combo keeps only its "no field" entry with value 0. The two direction items
	''' are added only when the combo is still empty, so repeated calls do not duplicate them.
	''' </summary>
	Private Sub InitCbo_Ord()
		Dim cboNo() As MyCbo = {_cboOrdNo_1, _cboOrdNo_2, _cboOrdNo_3}
		Dim cboTyp() As MyCbo = {_cboOrdType_1, _cboOrdType_2, _cboOrdType_3}
		Dim iCtl As Integer
		For iCtl = 0 To UBound(cboNo)
			cboNo(iCtl).Clear()
			cboNo(iCtl).Items.Add(New CboItem(ResID_NoOrdFld, 0))
			cboNo(iCtl).SelectedIndex = 0
			If cboTyp(iCtl).Items.Count = 0 Then
				cboTyp(iCtl).AddItem(ResourceControl.LoadResString(RID_ASC), "", True)
				cboTyp(iCtl).AddItem(ResourceControl.LoadResString(RID_DESC), "", True)
			End If
			cboTyp(iCtl).SelectedIndex = 0
		Next

	End Sub

	''' <summary>
	''' Each pair is reset to the first entry, then the field is chosen by stored id. A stored type
	''' above 0 selects the second direction item.
	''' </summary>
	Private Sub SetForm_TabOrdBy()

		Dim cboNo() As MyCbo = {_cboOrdNo_1, _cboOrdNo_2, _cboOrdNo_3}
		Dim cboTyp() As MyCbo = {_cboOrdType_1, _cboOrdType_2, _cboOrdType_3}

		Dim iCtl As Integer
		For iCtl = 0 To UBound(cboNo)
			cboNo(iCtl).SelectedIndex = 0
			cboTyp(iCtl).SelectedIndex = 0
			If m_arrOrdNo(iCtl) > 0 Then
				cboNo(iCtl).ItemData = m_arrOrdNo(iCtl)
				If m_arrOrdType(iCtl) > 0 Then
					cboTyp(iCtl).SelectedIndex = 1
				End If

			End If
		Next
	End Sub
	''' <summary>
	''' Row count grows to the highest group number, and each field goes to row GrpNo-1. Fields with
	''' group numbers 1 and 3 give three rows.
	''' </summary>
	Private Sub SetForm_TabGrp(ByRef t As ESRtTable)
		Dim i As Integer
		grdGrp.RowCount = 0
		For i = 0 To t.Fields.Count - 1
			With t.Fields(i)
				If .GrpNo > 0 Then
					If grdGrp.RowCount < .GrpNo Then
						grdGrp.RowCount = .GrpNo
					End If
					grdGrp.SetRow(.GrpNo - 1, .Id, CInt(.GrpOrdType))
				End If
			End With
		Next

		' Both statements run only when no field is grouped, leaving one row with the blank field
		' (id 0) and order value 1.
		If grdGrp.RowCount = 0 Then grdGrp.RowCount = 1 : grdGrp.SetRow(0, 0, 1)
		AdjustBtnState()
	End Sub

	Private Sub SetForm_InitTabOrd(ByRef t As ESRtTable)
		Dim cboNo() As MyCbo = {_cboOrdNo_1, _cboOrdNo_2, _cboOrdNo_3}
		Dim cboTyp() As MyCbo = {_cboOrdType_1, _cboOrdType_2, _cboOrdType_3}
		'
		InitCbo_Ord()

		Dim iCtl As Integer
		For iCtl = 0 To UBound(cboNo)
			With cboNo(iCtl)
				.Items.Clear()
				.Items.Add(New CboItem(ResID_NoOrdFld, 0))
				Dim i As Integer
				' Virtual fields are skipped. The matching field and its stored direction are
				' selected while the list is built.
				For i = 1 To t.Fields.Count
					Dim f As ESRtField
					f = t.Fields(i - 1)
					If f.IsVirtual Then GoTo NextFld
					.Items.Add(New CboItem(f.Name, f.Id))
					If m_arrOrdNo(iCtl) = f.Id Then
						.SelectedIndex = .Items.Count - 1
						cboTyp(iCtl).SelectedIndex = m_arrOrdType(iCtl)
					End If
NextFld:
				Next
			End With
		Next
	End Sub
	Private Sub SetForm_initTabGrp(ByRef t As ESRtTable)

		' ·Ö×éÖ¸¶¨
		Dim cboFldId As New ArrayList
		' The blank entry with id 0 lets a group row hold no field.
		cboFldId.Add(New CboItem("", 0))
		Dim i As Integer
		For i = 0 To t.Fields.Count - 1
			With t.Fields(i)
				If .IsVirtual Then GoTo NextFld
				cboFldId.Add(New CboItem(.Name, .Id))
			End With
NextFld:
		Next

		Dim cboOrderId As New ArrayList
		' Values 1 and 2 are the same GrpOrdType values that SetForm_TabGrp writes into the order
		' column.
		cboOrderId.Add(New CboItem(ResourceControl.LoadResString(RID_ASC, ""), 1))
		cboOrderId.Add(New CboItem(ResourceControl.LoadResString(RID_DESC, ""), 2))
		With grdGrp
			.ClearCols()
			.AddCol(ResourceControl.LoadResString(ResID_GrpFld, ""), 100, MyGrid.CESEnum_GridColEditStyle.EditDropList, MyGrid.CESEnum_GridColDataType.Long, DataGridViewContentAlignment.MiddleCenter, -1)
			.AddCol(ResourceControl.LoadResString(ResID_GrpOrder, ""), 100, MyGrid.CESEnum_GridColEditStyle.EditDropList, MyGrid.CESEnum_GridColDataType.Long, DataGridViewContentAlignment.MiddleCenter, -1)
			.SetDropDown(1, cboFldId)
			.SetDropDown(2, cboOrderId)
		End With

		SetForm_TabGrp(t)
	End Sub


	Private Sub SetRow_GrdTabById(ByVal id As Integer)
		Dim r, i As Integer
		r = grdTable.CurrentRowIndex
		' Returns early when the current row already holds the id. Otherwise the first row with
		' matching id text is selected, and no match leaves the selection unchanged.
		If grdTable.Text(r, CESEnum_Table.TableId) = CStr(id) Then Exit Sub

		With grdTable
			For i = 0 To .RowCount - 1
				If grdTable.Text(i, CESEnum_Table.TableId) = CStr(id) Then
					grdTable.SelectedRow(i)
					Exit For
				End If
			Next

		End With
	End Sub

	Private Sub SetRow_GrdFldById(ByVal id As Integer)
		Dim r, i As Integer
		r = grdFld.CurrentRowIndex
		' Uses the same early return and first-match search as the table grid, keyed on the
		' field-id column.
		If grdFld.Text(r, CESEnum_Fld.FldId) = CStr(id) Then Exit Sub

		With grdFld
			For i = 0 To .RowCount - 1
				If grdFld.Text(i, CESEnum_Fld.FldId) = CStr(id) Then
					grdFld.SelectedRow(i)
					Exit For
				End If
			Next

		End With
	End Sub
#End Region


End Class
