' Clears cell values in worksheet ranges and writes the parts of scanned two-dimensional barcode
' text into the book's bound tables. ClearFlds splits a comma list of field names, narrows each
' field's range by table style, and hands it to ClearRngValues. ClearRngValues walks the in-memory
' sheet array, blanks values through SetCellValue and, for table-typed fields, deletes matching
' rows from the tab_ or rslt_ table. DeleteFldRows flags a field's stored rows as deleted.
' BindRptDta splits barcode text per its definition, writes each bound part, then refreshes
' dynamic data, formulas and rules.
Option Strict Off
Option Explicit On

Imports ESDj.ESDjTool
Imports ESCal
Imports ESCal.ESCalTool
Imports ESFramework
Imports CLDBCommon
Imports ES2Common

Imports ESBk.ESBkTool
Imports System
Imports System.Data.SqlClient
Imports System.Xml
Imports ESEnum


Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook

	'存放最后一次报错信息:
	Private m_oLastErr As ErrInfo
	Private m_oConnInfo As connInfo
	''' <summary>
	''' Table collection used by BindRptDta to resolve field ids into fields and their parent
	''' tables.
	''' </summary>
	Private m_oXlTables As xlTables
	''' <summary>
	''' Accessor behind every select, insert, update, delete and raw SQL statement in these members.
	''' </summary>
	Private m_oDBAccessor As CLDBCommon.IDBAccessor

	''' <summary>
	''' Selects from the table's local table filtered by catid. If no row comes back, or the first
	''' field is 0, it appends to addList a description of a rid 1 row at the position of the
	''' table's first field and returns False. True means the row already exists.
	''' </summary>
	Private Function CheckTabCatRow(ByVal xlTab As xlTable, ByVal catId As String, ByRef addList As ArrayList) As Boolean
		Dim params As New cESParams
		params.SetText(0, "catid", catId, False, False, Nothing)
		Dim fields As String = "sheetid, tabid, rid, getoraddtype, r1, c1, tablename"
		Using rs As IESRecordset = m_oDBAccessor.SelectTable(xlTab.LocalName, fields, params, Nothing, Nothing, Nothing)
			If rs.eof OrElse rs.fields(0) = 0 Then
				Dim rowInfo As New Hashtable
				' SheetId is one-based; the stored sheetid is zero-based.
				rowInfo.Add("sheetid", xlTab.SheetId - 1)
				rowInfo.Add("tabid", xlTab.tabId)
				rowInfo.Add("rid", 1)
				rowInfo.Add("getoraddtype", xlTab.rng.GetAddType(False))
				rowInfo.Add("r1", xlTab(1).rng.r1)
				rowInfo.Add("c1", xlTab(1).rng.c1)
				rowInfo.Add("tablename", "catid")
				addList.Add(rowInfo)
				Return False
			End If
		End Using
		Return True
	End Function

	''' <summary>
	''' Number maps to double and date to date; every other base type, Table included, is written as
	''' text, which decides the parameter setter BindRptDta uses.
	''' </summary>
	Private Function GetDataType(ByVal baseType As CESEnum_BaseType) As ESDataTypes
		Select Case baseType
			Case CESEnum_BaseType.Number
				Return ESDataTypes.desDouble
			Case CESEnum_BaseType.DateBaseType
				Return ESDataTypes.desDate
			Case Else
				Return ESDataTypes.desText
		End Select
	End Function

	'清空一个单元格区域中所有单元格值,并影响到标准表
	Friend Sub ClearRngValues(ByRef xlFld As xlField, _
			ByRef rng As xlRng, _
			Optional ByVal bForce As Boolean = False, _
			Optional ByRef bChanged As Boolean = False, _
			Optional ByVal bClearValue As Boolean = True, Optional ByVal bClearEmpty As Boolean = False)
		' Cells carrying a conjtype or reftoRptObjId key are never touched. All other cells in
		' r1..r2 by c1..c2 are considered.
		Dim sheetRows As ArrayList
		Dim rowCells As ArrayList
		Dim baseType As CESEnum_BaseType = xlFld.BaseType
		Dim row As Integer
		Dim sheetIdx As Integer
		Dim col As Integer
		Dim cell As Hashtable
		Dim cellValue As String
		Dim delList As String = ""
		bChanged = False
		' rng.sheetIdx is one-based while moArrV is indexed from zero.
		sheetIdx = rng.sheetIdx - 1
		sheetRows = moArrV(sheetIdx)
		For row = rng.r1 To rng.r2
			rowCells = sheetRows(row)
			For col = rng.c1 To rng.c2
				cell = rowCells(col)
				If Not cell.ContainsKey("conjtype") AndAlso Not cell.ContainsKey("reftoRptObjId") Then
					cellValue = cell("datacontent")
					' A cell goes on only if it has a non-empty value to clear, or bForce or
					' bClearEmpty is set; otherwise it is skipped.
					If (bClearValue AndAlso cellValue.ToString <> "") Then

					ElseIf bForce Then
					ElseIf bClearEmpty Then
					Else
						Continue For
					End If
					' Only non-empty values are blanked and set bChanged. With bClearValue False,
					' SetCellValue receives the cell's current value unchanged.
					If bClearValue AndAlso cellValue.ToString <> "" Then
						bChanged = True
						If baseType = CESEnum_BaseType.Table OrElse baseType = CESEnum_BaseType.ResultTable Then
							' Each entry is value, row and column, tab-separated, one per line.
							' For example, value 12 at row 5, column 3 later becomes a delete
							' where rid=12, r=5 and c=3.
							f_appItemToList(cellValue & vbTab & row & vbTab & col, delList, vbCrLf, True)
						End If
						cellValue = ""
						If Not cell("comment") Is Nothing Then
							' A comment is reset only when the cell already has that key.
							cell("comment") = ""
						End If
					End If
					SetCellValue(cell, cellValue, xlFld, False, sheetIdx, row, col, False, False, "", 0, bForce, bClearEmpty, False, False, False, False)
				End If
			Next col
		Next row
		If baseType = CESEnum_BaseType.Table OrElse baseType = CESEnum_BaseType.ResultTable Then
			If Len(delList) > 0 Then
				Dim tabPrefix As String
				' Table fields map to tab_ tables and result-table fields to rslt_ tables.
				tabPrefix = IIf(baseType = CESEnum_BaseType.Table, "tab_", "rslt_")
				Dim items() As String = Split(delList, vbCrLf)
				Dim lastIdx As Integer = UBound(items)
				Dim params As New cESParams
				Dim itemParts() As String
				Dim itemRid As Long
				Dim itemRow As Long
				Dim itemCol As Long
				' Reuses row as the entry index.
				For row = 0 To lastIdx
					itemParts = Split(items(row), vbTab)
					' Entries whose three parts do not all parse as Long are skipped, so a
					' non-numeric cell value deletes nothing.
					If Long.TryParse(itemParts(0), itemRid) AndAlso Long.TryParse(itemParts(1), itemRow) AndAlso Long.TryParse(itemParts(2), itemCol) Then
						m_oDBAccessor.ExecSql("delete " & tabPrefix & m_oBookProp.kk & " where rid=" & itemRid.ToString(Globalization.CultureInfo.InvariantCulture) & " and r=" & itemRow.ToString(Globalization.CultureInfo.InvariantCulture) & " and c=" & itemCol.ToString(Globalization.CultureInfo.InvariantCulture), params, Nothing, False, Nothing)
					End If
				Next row
			End If
		End If
	End Sub

	Friend Sub ClearFlds(ByRef skipFlds As Dictionary(Of String, Integer), _
			ByRef xlTab As xlTable, _
			ByVal fldNames As String, _
			Optional ByVal fillOp As Enum_RuleFillOp = Enum_RuleFillOp.None, _
			Optional ByVal bInRng As Boolean = False, _
			Optional ByRef inRng As xlRng = Nothing, _
			Optional ByVal startIdx As Integer = 1, _
			Optional ByVal tabStyle As CESEnum_TabStyle = CESEnum_TabStyle.stROW, _
			Optional ByVal bClearEmpty As Boolean = False, _
			Optional ByVal ruleName As String = "")
		Dim names As Object
		Dim clearFlag As Integer
		Dim bClearValue As Boolean
		' An empty name list does nothing.
		If Len(fldNames) = 0 Then
			Return
		End If
		names = Split(fldNames, ",")
		' Values are cleared when fillOp is None, or when it is AddRows with bClearEmpty. Any
		' other fill op gives clearFlag 0, so cells are only reprocessed. For example, CopyFld
		' gives 0; AddRows with bClearEmpty gives 1.
		If fillOp <> Enum_RuleFillOp.None AndAlso (fillOp <> Enum_RuleFillOp.AddRows OrElse Not bClearEmpty) Then
			clearFlag = 0
		Else
			clearFlag = 1
		End If
		Dim bChanged As Boolean
		Dim i As Integer
		Dim fldName As String
		bClearValue = clearFlag <> 0
		For i = 0 To UBound(names)
			fldName = names(i)
			' Fields listed in skipFlds are left as they are.
			If Not skipFlds.ContainsKey(fldName) Then
				Dim xlFld As xlField = xlTab(fldName)
				' Works on a clone so the narrowing below never changes the field's own range.
				Dim rng As xlRng = xlFld.rng.Clone()
				If xlTab.Style <> CESEnum_TabStyle.stNone Then
					' Intersects with inRng along the table's direction. For example, a row field
					' spanning 3..20 with inRng 5..8 is cleared only on rows 5..8.
					If bInRng Then
						If xlTab.Style = CESEnum_TabStyle.stROW Then
							rng.r1 = Math.Max(rng.r1, inRng.r1)
							rng.r2 = Math.Min(rng.r2, inRng.r2)
						ElseIf xlTab.Style = CESEnum_TabStyle.stCOL Then
							rng.c1 = Math.Max(rng.c1, inRng.c1)
							rng.c2 = Math.Min(rng.c2, inRng.c2)
						ElseIf xlTab.Style = CESEnum_TabStyle.stCoReck Then
							rng.r1 = Math.Max(rng.r1, inRng.r1)
							rng.r2 = Math.Min(rng.r2, inRng.r2)
							rng.c1 = Math.Max(rng.c1, inRng.c1)
							rng.c2 = Math.Min(rng.c2, inRng.c2)
						End If
					Else
						' Without inRng, a startIdx above 1 skips the first startIdx-1 rows or
						' columns, except for AddRows and CopyFld. For example, r1=3 and
						' startIdx=4 give r1=6.
						If startIdx > 1 AndAlso Not fillOp = Enum_RuleFillOp.AddRows And Not fillOp = Enum_RuleFillOp.CopyFld Then
							If xlTab.Style = CESEnum_TabStyle.stROW Or (xlTab.Style = CESEnum_TabStyle.stCoReck And tabStyle = CESEnum_TabStyle.stROW) Then
								rng.r1 = rng.r1 + startIdx - 1
							ElseIf xlTab.Style = CESEnum_TabStyle.stCOL Or (xlTab.Style = CESEnum_TabStyle.stCoReck And tabStyle = CESEnum_TabStyle.stCOL) Then
								rng.c1 = rng.c1 + startIdx - 1
							ElseIf xlTab.Style = CESEnum_TabStyle.stCoReck Then
							End If
						End If
					End If
				End If
				' bForce is passed as True, so every eligible cell in the range goes through
				' SetCellValue even when empty.
				ClearRngValues(xlFld, rng, True, bChanged, bClearValue, bClearEmpty)

				' Trigger rules are queued only when a value was actually blanked.
				If bChanged AndAlso Len(xlFld.triggerRule) > 0 Then
					If bClearValue Then
						m_oRuleAgent.AppendRules(xlFld.triggerRule, False, False, 0)
					End If
				End If
			End If
		Next i
		If IsArray(names) Then
			names = Nothing
		End If
	End Sub

	Friend Sub DeleteFldRows(ByRef xlTab As xlTable, ByVal fldName As String, Optional ByVal bInRng As Boolean = False, Optional ByRef inRng As xlRng = Nothing)
		Dim params As New cESParams
		Dim colFrom As Integer
		Dim colTo As Integer
		Dim rowFrom As Integer
		Dim rowTo As Integer
		Dim xlFld As xlField
		Dim sql As String
		xlFld = xlTab(fldName)
		' Converts the intersection with inRng into one-based offsets inside the field. For
		' example, a field on rows 10..30 with inRng 12..15 gives r between 3 and 6.
		If xlTab.Style <> CESEnum_TabStyle.stNone And bInRng Then
			If xlTab.Style = CESEnum_TabStyle.stROW Then
				rowFrom = Math.Max(xlFld.rng.r1, inRng.r1) - xlFld.rng.r1 + 1
				rowTo = Math.Min(xlFld.rng.r2, inRng.r2) - xlFld.rng.r1 + 1
			ElseIf xlTab.Style = CESEnum_TabStyle.stCOL Then
				colFrom = Math.Max(xlFld.rng.c1, inRng.c1) - xlFld.rng.c1 + 1
				colTo = Math.Min(xlFld.rng.c2, inRng.c2) - xlFld.rng.c1 + 1
			ElseIf xlTab.Style = CESEnum_TabStyle.stCoReck Then
				rowFrom = Math.Max(xlFld.rng.r1, inRng.r1) - xlFld.rng.r1 + 1
				rowTo = Math.Min(xlFld.rng.r2, inRng.r2) - xlFld.rng.r1 + 1
				colFrom = Math.Max(xlFld.rng.c1, inRng.c1) - xlFld.rng.c1 + 1
				colTo = Math.Min(xlFld.rng.c2, inRng.c2) - xlFld.rng.c1 + 1
			End If
		End If
		sql = "select * from " & m_oBookProp.kk & " where fldid=" & xlFld.fldId
		' Offsets stay 0 when no range applies, so every stored row of the field matches.
		If rowFrom > 0 Then
			sql = sql & " and r>=" & rowFrom & " and r<=" & rowTo
		End If
		If colFrom > 0 Then
			sql = sql & " and c>=" & colFrom & " and c<=" & colTo
		End If
		' The select runs first only to learn through affectedRows whether any row matches.
		m_oDBAccessor.ExecSql(sql, params, Nothing, False, Nothing)
		If m_oDBAccessor.affectedRows > 0 Then
			' The same where clause is reused by swapping the select prefix, flagging matching
			' rows with delid=1 and fldid=-1.
			sql = Replace(sql, "select * from " & m_oBookProp.kk, "update " & m_oBookProp.kk & " set delid=1,fldid=-1")
			m_oDBAccessor.ExecSql(sql, params, Nothing, False, Nothing)
			If m_oDBAccessor.affectedRows > 0 Then
				sql = "update " & m_oBookProp.kk & " set delid=1 where primntid="
				m_oDBAccessor.ExecSql(sql, params, Nothing, False, Nothing)
			End If
		End If
	End Sub

	Friend Function BindRptDta(ByVal fldId As Integer, ByVal row As Integer, ByVal col As Integer, ByVal codeText As String, ByRef bRefresh As Boolean, ByRef bRecal As Boolean) As Boolean
		Dim valParams As New cESParams
		Dim codeParts() As String
		Dim rowParams As New cESParams
		Dim cellParams As New cESParams
		Dim whereParams As New cESParams
		Dim tabFlds As Hashtable
		Dim xlTab As xlTable
		Dim bindRtfId As Integer
		Dim i As Integer
		Dim bindTo As ESRtFldStd_BindTo
		Dim xlFld As xlField
		Dim bindTab As xlTable
		Dim barCode As ESStd2dBarCode
		Dim barCodeRepo As ESStd2dBarCodeRepo
		Dim enumerator As IEnumerator
		' Resolves the scanned field, then loads the barcode definition registered under its
		' stdName.
		xlFld = m_oXlTables.GetFld(fldId)
		xlTab = xlFld.Parent
		barCode = New ESStd2dBarCode
		barCodeRepo = New ESStd2dBarCodeRepo
		barCodeRepo.Connect(m_oConnInfo.m_stateForEsCore3, "", "")
		barCode = barCodeRepo.GetOne(xlFld.stdName)
		' No definition means the field is not a barcode field; the repository error is recorded
		' and False returned.
		If barCode Is Nothing Then
			'表示该款式不是配二维码款式
			SetErrInfo(m_oLastErr, CStr(barCodeRepo.ErrNumber), barCodeRepo.ErrDescription, "BookBase.BindRptDta")
			Return False
		End If
		' Splits the scanned text by the definition's separator characters.
		codeParts = Split(codeText, barCode.SplitChars)
		' Every table write below is limited to rows whose primntid equals kk.
		whereParams.SetText(0, "primntid", m_oBookProp.kk, False, False, Nothing)
		tabFlds = New Hashtable
		For i = 0 To xlFld.m_oFldIdBinds.Count - 1
			bindTo = xlFld.m_oFldIdBinds.Item(i)
			bindRtfId = bindTo.BindRtfId
			' Bindings with BindRtfId 0 are ignored.
			If bindRtfId <> 0 Then
				Dim bindFld As xlField = m_oXlTables.GetFld(bindRtfId)
				bindTab = bindFld.Parent
				Dim tabName As String
				Dim partIdx As Integer
				Dim partValue As Object
				' Part numbers are one-based. An index outside the split parts falls back to the
				' first part; for example, No 5 with three parts gives index 4, which becomes 0.
				partIdx = barCode.GetPartById(bindTo.PartId).No - 1
				If UBound(codeParts) < 0 Then
					partValue = ""
				Else
					If partIdx < 0 OrElse partIdx > UBound(codeParts) Then
						partIdx = 0
					End If
					partValue = codeParts(partIdx)
				End If
				ConvertCellValue(partValue, bindFld.BaseType, False, True, CESEnum_TimeFmt.None)
				tabName = bindTab.LocalName
				' Builds a comma list of bound fields per table. The first time a table with a
				' style is seen, its existing rows are deleted and one rid 1 row is inserted at
				' the scanned cell's offset. For example, row 7 in a table starting at row 5
				' stores r1=3.
				If tabFlds.ContainsKey(tabName) Then
					tabFlds(tabName) = tabFlds(tabName) & "," & bindFld.LocalName
				Else
					tabFlds.Add(tabName, bindFld.LocalName)
					If bindTab.Style <> CESEnum_TabStyle.stNone Then
						m_oDBAccessor.DeleteTable(tabName, whereParams, Nothing, Nothing, Nothing)
						rowParams.SetText(0, "primntid", m_oBookProp.kk, False, False, Nothing)
						rowParams.SetInt(1, "rid", 1, False, Nothing)
						cellParams.SetText(0, "primntid", m_oBookProp.kk, False, False, Nothing)
						cellParams.SetInt(1, "rid", 1, False, Nothing)
						If bindTab.Style = CESEnum_TabStyle.stROW Then
							rowParams.SetInt(2, "r1", row - bindTab.rng.r1 + 1, False, Nothing)
							m_oDBAccessor.InsertTable(tabName, rowParams, Nothing, Nothing, Nothing)
						ElseIf bindTab.Style = CESEnum_TabStyle.stCOL Then
							rowParams.SetInt(2, "c1", col - bindTab.rng.c1 + 1, False, Nothing)
							m_oDBAccessor.InsertTable(tabName, rowParams, Nothing, Nothing, Nothing)
						Else
							cellParams.SetInt(2, "r1", row - bindTab.rng.r1 + 1, False, Nothing)
							cellParams.SetInt(3, "c1", col - bindTab.rng.c1 + 1, False, Nothing)
							m_oDBAccessor.InsertTable(tabName, cellParams, Nothing, Nothing, Nothing)
						End If
					End If
				End If
				valParams.Clear()
				' The setter follows the bound field's type, so the part must convert with CDate
				' or CDbl for date and number fields.
				Select Case GetDataType(bindFld.BaseType)
					Case ESDataTypes.desDate
						valParams.SetDate(0, bindFld.LocalName, CDate(partValue), False, Nothing)
					Case ESDataTypes.desDouble
						valParams.SetDouble(0, bindFld.LocalName, CDbl(partValue), False, Nothing)
					Case ESDataTypes.desText
						valParams.SetText(0, bindFld.LocalName, CStr(partValue), False, False, Nothing)
				End Select
				m_oDBAccessor.UpdateTable(tabName, valParams, whereParams, Nothing, Nothing, Nothing)
			End If
		Next i
		' Produces "table:field1,field2" entries joined by commas. SetDynDta and the rule lookup
		' both use this list.
		enumerator = tabFlds.GetEnumerator
		Dim dynTabs As String
		dynTabs = ""
		While enumerator.MoveNext
			With enumerator.Current
				f_appItemToList((.Key) & ":" & (.Value), dynTabs, ",", True)
			End With
		End While
		SetDynDta(dynTabs, False, True, False, False, True)
		If NeedCalFormulas Then
			CalFormulas()
		End If
		Dim rulesNode As XmlElement
		Dim ruleNames As String = ""
		Dim oRules As Rules
		rulesNode = moTpRoot.SelectSingleNode("rules")
		' Fills ruleNames from the template's rules node for the tables just written.
		Rules.GetRules(ruleNames, dynTabs, rulesNode)
		If Not String.IsNullOrEmpty(ruleNames) Then
			oRules = New Rules
			' A failing rule run records its error and makes BindRptDta return False.
			If Not oRules.Rule_Apply(Rules.C_BaseBookBindRptDtaRuleCls, ruleNames, Nothing, m_oConnInfo, Nothing, Me, bRefresh, bRecal, False, xlFld.sheetId, row, col, -1, -1) Then
				SetErrInfo(m_oLastErr, CStr(oRules.errNumber), oRules.errDescription, "BookBase.BindRptDta")
				Return False
			End If
		End If
		Return True
	End Function
End Class
End Namespace
