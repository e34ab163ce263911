' Reconciles a book's form layout with its stored book.xml state and with the number of detail
' records the document holds. Ranges for fields and tabs are read back from moTsNode, and table
' record counts are queried through moDB using the document id from mBookProp. Any table with
' fewer record slots than stored records is grown through expandForm. The two append routines
' clone a record or column template and insert copies after an index, first using the dorForExbyd
' helpers to adjust existByDoc spans (gs_EXBYD) and redefinition indexes (gs_REDEF_IDX) so that
' later records still point at their base.
Imports CLDBCommon

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook


#Region "Private Member Variables"


	''' <summary>
	''' Source of kk, which is bound as the document id parameter of the record-count query in
	''' expandFormDetails.
	''' </summary>
	Private mBookProp As BookProp
    ''' <summary>
    ''' Runs the per-table record-count query; each recordset it returns is disposed right after its
    ''' first field is read.
    ''' </summary>
    Private moDB As CLDBCommon.IDBAccessor

#End Region


#Region "Private  Methods"

	''' <summary>
	''' Looks up the field's saved node by fldId. That node's data-row attribute names a second node
	''' whose four corner attributes give the range found for the field in a previous session.
	''' SetStyleRng is then called with the field's range and its parent table's style.
	''' </summary>
	Private Sub SetFormFldRng(ByRef c As xlField)

		'get attributes stored in bookXml from previous session.
		'book.xml stores analysee rng info that was not in the form but was found
		Dim row1, col1, row2, col2 As Long
		Dim dataRow As Integer
		Dim setRng As Boolean = False
		Dim FldNodeElt, dataNodeElt As System.Xml.XmlElement
		Dim lastAnalyseeRng As xlRng = Nothing
		lastAnalyseeRng = Nothing
		setRng = False
		'get book.xml node for field
		FldNodeElt = moTsNode.SelectSingleNode(gs_NODENAME_ROWCOL & c.fldId & "']")
		If Not FldNodeElt Is Nothing Then 'if book.xml node has row,col info for fld
			dataRow = CInt(FldNodeElt.GetAttribute(gs_ATT_FC_DATA_ROW))
			' Zero means no range was saved, so setRng stays False and SetStyleRng receives
			' Nothing as the range.
			If dataRow <> 0 Then 'if data row is not 0, set rng
				dataNodeElt = moTsNode.SelectSingleNode(gs_NODENAME_ROWCOL & dataRow & "']")
				row1 = CLng(dataNodeElt.GetAttribute(gs_ATT_FC_ROW1))
				col1 = CLng(dataNodeElt.GetAttribute(gs_ATT_FC_COL1))
				row2 = CLng(dataNodeElt.GetAttribute(gs_ATT_FC_ROW2))
				col2 = CLng(dataNodeElt.GetAttribute(gs_ATT_FC_COL2))
				lastAnalyseeRng = New xlRng
				' Corners are stored as Long and narrowed to Integer; the sheet index comes from
				' the field's current range, not from the node.
				lastAnalyseeRng.Set(CInt(row1), CInt(col1), CInt(row2), CInt(col2), c.rng.sheetIdx)
				setRng = True
			End If
		End If
		SetStyleRng(c.rng, CType(c.Parent, xlTable).Style, setRng, lastAnalyseeRng)
		Exit Sub
	End Sub

	'StudyCase: kUHT-144   BRFSS2009.  on open, details are expanded in form but not shown in table.
	Private Sub expandExpandedDocFldTabs()

		' Restores tab fields' ranges and edit styles from their saved tab nodes, then sizes each
		' table from the first of its fields met in node order; with no tables it returns at once.
		If moTables.Count = 0 Then
			Exit Sub
		End If
		Dim tab As xlTable
		Dim fld As xlField
		Dim tabNdeList As System.Xml.XmlNodeList = moTsNode.GetElementsByTagName(gs_ELE_TAB)
		Dim tabNde As System.Xml.XmlElement
		Dim itemList As String = ""

		For Each tabNde In tabNdeList
			'get nde's big4
			fld = moTables.GetFld(tabNde.GetAttribute(gs_ATT_ID))
			' Sheet index is passed as -1 here, unlike SetFormFldRng, which keeps the field's own
			' sheet.
			fld.rng.Set(CInt(tabNde.GetAttribute(gs_ATT_FC_ROW1)), CInt(tabNde.GetAttribute(gs_ATT_FC_COL1)), CInt(tabNde.GetAttribute(gs_ATT_FC_ROW2)), CInt(tabNde.GetAttribute(gs_ATT_FC_COL2)), -1)
			fld.EditStyle = CType(CInt(tabNde.GetAttribute(gs_ATT_ED_STYL)), editStyle)
			tab = CType(fld.Parent, xlTable)
			' itemList collects table LocalNames, so later fields of an already-sized table change
			' only their own range and edit style.
			If PubWeb.f_itemExists(tab.LocalName, itemList, gs_SEPARATOR_DEFAULT) Then 'same tab id already done
			Else
				PubWeb.f_appItemToList(tab.LocalName, itemList, gs_SEPARATOR_DEFAULT, True)
				' Horizontal tables take the field's row span and vertical tables its column span;
				' RecNum is the span length, e.g. rows 5 to 9 give 5. Other styles are recorded
				' but left unchanged.
				If tab.Style = CESEnum_TabStyle.kCESTab_Horizontal Then
					tab.rng.r1 = fld.rng.r1
					tab.rng.r2 = fld.rng.r2
					tab.RecNum = tab.rng.r2 - tab.rng.r1 + 1
				ElseIf tab.Style = CESEnum_TabStyle.kCESTab_Vertical Then
					tab.rng.c1 = fld.rng.c1
					tab.rng.c2 = fld.rng.c2
					tab.RecNum = tab.rng.c2 - tab.rng.c1 + 1
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' Grows each horizontal or vertical table whose stored record count exceeds its RecNum, by
	''' calling expandForm with the shortfall. RecNum and rng must already match the form, since
	''' both the shortfall and the insert point come from them.
	''' </summary>
	Private Sub expandFormDetails()

		Dim tabCount As Integer = moTables.Count
		Dim rDb As IESRecordset
		Dim s_Q As String
		Dim recCount, diff As Integer
		Dim oParam As New cESParams
		Dim tab As xlTable
		Dim afterIdx As Integer
		Dim tabNde As System.Xml.XmlElement

		' The document id is bound once at position 0 and reused for every table's query.
		oParam.SetText(0, PARAM_DOCID, Me.mBookProp.kk, False, False, Nothing)

		For tabIdx As Integer = 1 To tabCount
			tab = moTables.item(tabIdx)
			If tab.Style = CESEnum_TabStyle.kCESTab_Horizontal Or tab.Style = CESEnum_TabStyle.kCESTab_Vertical Then
				' Query text is built from the table's LocalName, and the filter uses the bound
				' document id.
				s_Q = S_SQL_TAB_RECCOUNT & tab.LocalName & PARAM_FILTERX
				rDb = Me.moDB.ExecQuery(s_Q, oParam, Nothing)
				Using (rDb)
					recCount = CInt(rDb.fields(0))
				End Using

				' A diff of zero or less means the form already has enough slots, so nothing is
				' expanded.
				diff = recCount - tab.RecNum
				If diff > 0 Then
					' Insertion point is the last row of a horizontal table or the last column of
					' a vertical one.
					afterIdx = CInt(IIf(tab.Style = CESEnum_TabStyle.kCESTab_Horizontal, tab.rng.r2, tab.rng.c2))

					'study v8 = C:\work\actdbweb\studies\act_v8_il2t2.1_Web.book
					'bug: phin+rel was not expanded after tab.close, then tab.open)
					If 1 < tab.RecNum And tab.RecNum > 2 Then
						' The condition holds only when RecNum is 3 or more; e.g. RecNum 3, r2 12
						' and 7 stored records give diff 4 and afterIdx 11.
						afterIdx = afterIdx - 1
					End If

					tabNde = moTsNode.SelectSingleNode(S_XPATH_TABNDE_REC & tab.tabId & "']")
					expandForm(CStr(IIf(tab.Style = CESEnum_TabStyle.kCESTab_Horizontal, gs_FILL_BY_FILL_FORM_ROW, gs_FILL_BY_FILL_FORM_COL)), diff, afterIdx, tabNde, True, True)
				End If
			End If
		Next
	End Sub


	''' <summary>
	''' origCopyNdelist is a list of records, each an ArrayList of field Hashtables. The record at
	''' afterIdx is the template: a deep copy of it is adjusted and then cloned numToInsert times
	''' into the slots directly after afterIdx, so every later record shifts down by numToInsert.
	''' </summary>
	Private Sub appendRecsExpanded(ByRef origCopyNdelist As ArrayList, ByVal afterIdx As Integer, ByVal numToInsert As Integer, Optional ByVal changeEditStylePermanent As Boolean = True)
		Dim copyNdeList() As String = Nothing
		Dim copiedNdeList, newNdelist, toInsertNdeList As ArrayList
		Dim itemIdx, insertIdx, newFldIdx, numOfCopyNde As Integer
		Dim offset2copy As Integer = numToInsert
		insertIdx = afterIdx
		insertIdx = insertIdx + 1

		Dim fld As Hashtable
		Dim itemList As String = ""
		copiedNdeList = CType(origCopyNdelist.Item(afterIdx), ArrayList)
		Dim valueObj As Object = CType(copiedNdeList, Object)

		Dim cpyList As ArrayList = CType(PubWeb.CloneObject(valueObj, 1), ArrayList) 'need copy because will delete existByDocDetailsTab key later.
		copiedNdeList = CType(valueObj, ArrayList)
		toInsertNdeList = CType(cpyList, ArrayList)

		'make existByDoc rng only in first saverecord so & preserve the existbydoc rng, and then delete it
		For itemIdx = 1 To toInsertNdeList.Count - 1
			fld = CType(toInsertNdeList.Item(itemIdx), Hashtable)
			If PubWeb.f_itemExists(CStr(itemIdx), itemList, gs_SEPARATOR_DEFAULT) Then
			Else
				If fld.ContainsKey(gs_EXBYD) OrElse fld.ContainsKey(gs_EXBYD2) Then
					dorForExbyd(fld, origCopyNdelist, copiedNdeList, toInsertNdeList, itemList, afterIdx, itemIdx, offset2copy)
				End If
			End If
			' Making the edit style permanent clears the temporary style and old default, and a
			' field left at cantEdit gets its last edit style back.
			If changeEditStylePermanent Then
				fld.Item(gs_TMP_ED_STYL) = ""
				PubWeb.appendProp(fld, gs_EDIT_STYLE_Ex, "") 'as in removeMEMProp (no props = cant edit)
				PubWeb.removeProp(fld, gs_OLD_DEF_VAL)
				If fld.ContainsKey(gs_LAST_EDIT_STYLE) Then
					If fld.Item(str_EDITSTYLE) = editStyle.cantEdit Then
						PubWeb.appendProp(fld, str_EDITSTYLE, fld.Item(gs_LAST_EDIT_STYLE))
					End If
				End If
			End If
		Next


		'get list of copyNdes which are horizontal tabfields that had existbydoc rng in first sub.saveRecords
		If itemList.Length > 0 Then
			' Splits on commas, giving the field indexes whose REDEF_IDX must grow with each
			' copy's distance from the template.
			copyNdeList = itemList.Split(","c)
			numOfCopyNde = copyNdeList.Length()
		End If

		'insert copyNde stuff into new fields
		For itemIdx = offset2copy To 1 Step -1
			valueObj = CType(toInsertNdeList, Object)
			newNdelist = CType(PubWeb.CloneObject(valueObj, 1), ArrayList)
			toInsertNdeList = CType(valueObj, ArrayList)
			If numOfCopyNde > 0 Then
				For newFldIdx = 0 To numOfCopyNde - 1
					fld = CType(newNdelist.Item(CInt(copyNdeList(newFldIdx))), Hashtable)
					fld.Item(gs_REDEF_IDX) = fld.Item(gs_REDEF_IDX) + itemIdx
				Next
			End If
			origCopyNdelist.Insert(insertIdx, newNdelist)
		Next
	End Sub

	''' <summary>
	''' Column counterpart of appendRecsExpanded: ondeList is a list of lines, and in every line the
	''' field at afterIdx is cloned numToInsert times after itself. recIdx is the line's position,
	''' used to locate the base line of an existByDoc group.
	''' </summary>
	Private Sub appendRedefRecs(ByRef ondeList As ArrayList, ByVal afterIdx As Integer, ByVal numToInsert As Integer, Optional ByVal changeEditStylePermanent As Boolean = True)
		Dim clineList As ArrayList
		Dim copyFrmRecIdx_With_Redef As Boolean
		Dim insertIdx As Integer
		Dim insertPos As Integer = afterIdx
		insertPos = insertPos + 1
		Dim cfld, fld As Hashtable
		Dim recIdx As Integer
		Dim itemList As String = ""

		recIdx = -1
		For Each clineList In ondeList
			recIdx = recIdx + 1
			copyFrmRecIdx_With_Redef = False

			' Each line's template is a deep copy, so removing gs_EXBYD from it leaves the
			' original field intact.
			cfld = CType(PubWeb.CloneObject(clineList.Item(afterIdx), 1), Hashtable)

			'make existByDoc rng only in first saverecord so & preserve the existbydoc rng, and then delete it
			If cfld.ContainsKey(gs_EXBYD) OrElse cfld.ContainsKey(gs_EXBYD2) OrElse cfld.ContainsKey(gs_REDEF_IDX) Then
				' True only when the group's base field carries gs_EXBYD; only then do the copies
				' get rising REDEF_IDX values.
				copyFrmRecIdx_With_Redef = dorForExbyd_Redef(cfld, ondeList, clineList, itemList, recIdx, afterIdx, numToInsert)
			End If
			If changeEditStylePermanent Then
				cfld.Item(gs_TMP_ED_STYL) = ""
				PubWeb.appendProp(cfld, gs_EDIT_STYLE_Ex, "") 'as in removeMEMProp (no props = cant edit)
				PubWeb.removeProp(cfld, gs_OLD_DEF_VAL)
				If cfld.ContainsKey(gs_LAST_EDIT_STYLE) Then
					If cfld.Item(str_EDITSTYLE) = editStyle.cantEdit Then
						PubWeb.appendProp(cfld, str_EDITSTYLE, cfld.Item(gs_LAST_EDIT_STYLE))
					End If
				End If
			End If

			' Same countdown as in appendRecsExpanded, giving offsets +1 to +numToInsert from left
			' to right after afterIdx.
			For insertIdx = numToInsert To 1 Step -1
				fld = CType(PubWeb.CloneObject(cfld, 1), Hashtable)
				If copyFrmRecIdx_With_Redef Then
					fld.Item(gs_REDEF_IDX) = fld.Item(gs_REDEF_IDX) + insertIdx
				End If
				clineList.Insert(insertPos, fld)
			Next
		Next
	End Sub


	''' <summary>
	''' Widens the existByDoc group that starts at field aryIdx by offset2Cop records. With
	''' gs_EXBYD, the base is the template's original field, and the copy loses the key and is
	''' marked gs_COPY_TO_NDE -5. With only gs_EXBYD2, the base is the same field in the record
	''' REDEF_IDX positions before afterIdx.
	''' </summary>
	Private Sub dorForExbyd(ByRef cfld As Hashtable, ByRef origCopyNdelist As ArrayList, ByRef ndelit As ArrayList, ByRef ndelit2 As ArrayList, ByRef itemList As String, ByVal afterIdx As Integer, ByVal aryIdx As Integer, ByVal offset2Cop As Integer)
		'study phin.6\Civil.Union.Civil.Registry.LINK.book
		If PubWeb.f_itemExists(CStr(aryIdx), itemList, gs_SEPARATOR_DEFAULT) Then
			Exit Sub
		End If

		Dim recIdx, fldIdx, lastFldIdx, numRecs As Integer
		Dim recFld, infld As Hashtable

		'make existByDoc rng only in first saverecord so to preserve the (base)existbydoc rng &
		'save the exbyd rng in ArrayList newndelit
		If cfld.ContainsKey(gs_EXBYD) Then
			infld = CType(ndelit.Item(aryIdx), Hashtable)
			cfld.Remove(gs_EXBYD)
			PubWeb.appendProp(cfld, gs_COPY_TO_NDE, -5)
		Else
			'study phin.6/Civil Union/Civil Registry/prCvRgLK.case
			infld = CType(origCopyNdelist.Item(afterIdx - cfld.Item(gs_REDEF_IDX))(aryIdx), Hashtable)
		End If

		infld.Item(gs_EXBYD) = infld.Item(gs_EXBYD) + offset2Cop
		' Last field offset of the group: the gs_EXBYD value read by getProp at index 1, minus
		' one.
		lastFldIdx = CInt(PubWeb.getProp(infld, gs_EXBYD, 1) - 1)

		' When called from appendRecsExpanded, cfld is the copy's own item at aryIdx, so this also
		' gives cfld the REDEF_IDX 0 used in the count below.
		If Not cfld.ContainsKey(gs_REDEF_IDX) Then
			For fldIdx = 0 To lastFldIdx
				PubWeb.appendProp(ndelit2.Item(aryIdx + fldIdx), gs_REDEF_IDX, 0)
			Next
		End If

		' Recording every field index of the group stops appendRecsExpanded from handling the
		' group again and tells it which fields to renumber.
		If itemList.Length > 0 Then
			itemList = itemList & gs_SEPARATOR_DEFAULT
		End If
		itemList = itemList & aryIdx
		For fldIdx = 1 To lastFldIdx
			itemList = itemList & gs_SEPARATOR_DEFAULT & (aryIdx + fldIdx)
		Next

		' Counts the records after the template that are still in the group, before copies are
		' inserted; e.g. gs_EXBYD 4 raised to 6 by 2 copies, with REDEF_IDX 1, gives 6 - 1 - 1 - 2
		' = 2. Their REDEF_IDX rises by offset2Cop because the copies will sit ahead of them.
		numRecs = CInt(infld.Item(gs_EXBYD) - cfld.Item(gs_REDEF_IDX) - 1 - offset2Cop)
		For recIdx = 1 To numRecs
			For fldIdx = 0 To lastFldIdx
				recFld = CType(origCopyNdelist.Item(afterIdx + recIdx)(aryIdx + fldIdx), Hashtable)
				recFld.Item(gs_REDEF_IDX) = recFld.Item(gs_REDEF_IDX) + offset2Cop
			Next
		Next
	End Sub

	''' <summary>
	''' Per-line helper for appendRedefRecs. The base field is either this line's field at afterIdx
	''' or the field REDEF_IDX lines and positions back; it returns False when that base lacks
	''' gs_EXBYD. itemList holds base line indexes, so each base's gs_EXBYD grows by numToInsert
	''' only once per call.
	''' </summary>
	Private Function dorForExbyd_Redef(ByRef cfld As Hashtable, ByRef ondeList As ArrayList, ByRef clineList As ArrayList, ByRef itemList As String, ByVal recIdx As Integer, ByVal afterIdx As Integer, ByVal numToInsert As Integer) As Boolean
		Dim irecIdx, numRecs As Integer
		Dim recFld, infld As Hashtable
		Dim baseRecIdx As Integer = recIdx

		'grab base
		If cfld.ContainsKey(gs_EXBYD) Then
			infld = CType(clineList.Item(afterIdx), Hashtable)
			cfld.Remove(gs_EXBYD)
			PubWeb.appendProp(cfld, gs_COPY_TO_NDE, -5)
		Else
			'study phin.6/Civil Union/Civil Registry/prCvRgLK.case
			baseRecIdx = CInt(recIdx - PubWeb.getProp(cfld, gs_REDEF_IDX, 0))
			infld = CType(ondeList.Item(baseRecIdx)(afterIdx - PubWeb.getProp(cfld, gs_REDEF_IDX, 0)), Hashtable)
			If Not infld.ContainsKey(gs_EXBYD) Then
				Return False
			End If
		End If

		If Not PubWeb.f_itemExists(CStr(baseRecIdx), itemList, gs_SEPARATOR_DEFAULT) Then
			infld.Item(gs_EXBYD) = infld.Item(gs_EXBYD) + numToInsert
			If itemList.Length > 0 Then
				itemList = itemList & gs_SEPARATOR_DEFAULT
			End If
			itemList = itemList & baseRecIdx
		End If

		If Not cfld.ContainsKey(gs_REDEF_IDX) Then
			PubWeb.appendProp(cfld, gs_REDEF_IDX, 0)
		End If

		' Fields after afterIdx in this line that are still in the group get REDEF_IDX raised by
		' numToInsert, because the copies go in ahead of them; the count is formed as in
		' dorForExbyd.
		numRecs = CInt(infld.Item(gs_EXBYD) - cfld.Item(gs_REDEF_IDX) - 1 - numToInsert)
		For irecIdx = 1 To numRecs
			recFld = CType(clineList.Item(afterIdx + irecIdx), Hashtable)
			recFld.Item(gs_REDEF_IDX) = recFld.Item(gs_REDEF_IDX) + numToInsert
		Next

		Return True
	End Function
#End Region

End Class
End Namespace
