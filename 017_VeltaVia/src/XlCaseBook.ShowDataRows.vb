' Fills a table's cell range with records from a recordset, growing or shrinking the table to fit,
' and keeps a cell range helper and a picture-row copier alongside. ShowData_n_ first turns screen
' refresh off and sheet protection off. It then resizes the rows or columns, unmerges merged
' fields, writes each field's values, and re-merges. Picture, link and special fields also get
' per-record refreshes, and DumpPic first copies picture rows for repeated values. GetXlRngOnFld_
' turns a field plus a record offset into the target cells.
Imports CLDBCommon


Partial Friend Class XlCaseBook
	Inherits XlBook

#Region "成员变量"

#End Region


#Region "显示案件文件"

	''' <summary>
	''' startRn and recordNum are ByRef, so callers can chain calls: startRn comes back advanced
	''' past the records written. The Finally block always re-enables calculation and re-protects
	''' the sheet, even when the recordset is empty.
	''' </summary>
	Private Sub ShowData_n_(ByRef t As XlTable, Optional ByVal callOnOpenCase As Boolean = False, Optional ByVal flds As String = "", Optional ByVal formulaFlds As String = "", Optional ByRef startRn As Integer = 1, Optional ByVal lockFlds As String = "", Optional ByRef recordNum As Integer = 0, Optional ByVal orderBy As String = "", Optional ByVal delBlankRows As Boolean = False, Optional ByVal clearFlds As Boolean = False, Optional ByVal isNullLock As Boolean = False, Optional ByVal isUnLock As Boolean = False)

		Dim rs As IESRecordset = Nothing
		Dim isPrevEnabled As Boolean = False
		Try
			rs = ShowData_getRs(t, flds, False, False, 0, 0, orderBy)
			isPrevEnabled = DisableRefresh()

			If Not MergeDependHasFormula(t) Then m_oOperator.SetSheetProtect(False)

			If rs.eof Then Exit Sub

			recordNum = rs.rowCount '表单记录数

			Dim fieldNum As Integer = rs.fieldCount '字段数

			Dim tabStyle As CESEnum_TabStyle = t.Style

			'********************根据记录数与表单原记录数比较，增加记录或删除记录 *****************
			'可能有以下变化：从1个记录（可能是一个空记录，此时t.recNum=1/0均可能）增加到n个记录
			'从n个记录删除到只有1个空记录，此时t.recNum=1
			Dim cnGap As Integer = startRn + recordNum - 1 - t.RecNum
			' cnGap is the number of record rows or columns missing. With startRn=1, recordNum=5
			' and t.RecNum=2, cnGap=2, so two are inserted at the table's last row (byRow) or last
			' column.
			If cnGap > 0 Then         '需要增加行
				Dim leftTopCn As Integer = IIf(tabStyle = CESEnum_TabStyle.byRow, t.Rng.r2, t.Rng.c2)
				' When writing starts inside a table of more than two records, the insertion point
				' moves one back from the last row or column.
				If startRn < t.RecNum And t.RecNum > 2 Then leftTopCn = leftTopCn - 1
				If Not InsertRow(tabStyle, t.SheetId, leftTopCn, cnGap, t, 0, callOnOpenCase, False, False) Then Exit Sub
			ElseIf delBlankRows Then
				If cnGap < 0 Then    '需要删除行
					' The deletion ends at the table's last row or column. With r2=20 and
					' cnGap=-3, it starts at 18 and removes 3 (rows 18 to 20).
					If Not DeleteRC(t.Style, IIf(t.Style = CESEnum_TabStyle.byRow, t.Rng.r2, t.Rng.c2) + cnGap + 1, cnGap * (-1), t, 0, False) Then Exit Sub
				End If
			End If
			'********************根据记录数与表单原记录数比较，增加记录或删除记录 *****************
			EnableRefresh()
			' Refresh is switched on and straight off again, so the sheet repaints once after the
			' resize.
			DisableRefresh()

			'**设置字段格式
			Dim bFldType As String
			Dim ff As XlField
			Dim [as] As XlRng
			Dim exist As Boolean

			Dim hasMergeField As Boolean = False  '是否有合并字段
			' Fields missing from t or with Status false are skipped here and in the later loops.
			For i As Integer = 0 To fieldNum - 1
				bFldType = rs.fieldName(i)
				ff = t.fields(bFldType)
				exist = ff IsNot Nothing
				If exist Then
					exist = ff.Status
				End If
				If exist Then '是本表字段
					'2008-09-15有的表单会包含加宽字段，而plsql也有加宽字段，所以只照字段id复制
					If ff.isMerge Then    '合并字段
						[as] = ff.Rng
						'合并字段设置值，需要先对表单加宽字段合并单元格取消！
						'取消合并（[as]：用于再合并）
						UnMerge(tabStyle, ff)
						'设置合并标志，以用于后面的再合并
						hasMergeField = True
					End If
				End If
			Next

			'填入数据
			Dim newVals(,) As Object = rs.GetRows(0, 0, False)
			' newVals is indexed (field, record), as the reads newVals(i, j-1) below show.
			If (recordNum > 1) Then
				m_oOperator.ReverseValueMatrix(newVals) '对Matrix的行进行反序,以移除多余的记录
			End If
			'对于有嵌入文件的字段，需要一个一个插入
			Dim hasPicField As Boolean = False  '是否有图片或者连接字段
			For i As Integer = 0 To fieldNum - 1
				bFldType = rs.fieldName(i)
				ff = t.fields(bFldType)
				exist = ff IsNot Nothing
				If exist Then exist = ff.Status
				If Not exist Then Continue For   'NEXT（跳出本次循环）

				Dim baseType As CESEnum_BaseType = ff.BaseType

				Dim isFormulaField As Boolean = InList_(bFldType, formulaFlds)

				Dim needLock As Boolean
				If Len(lockFlds) > 0 Then       '有锁定变量，且不为空才判断mc
					needLock = InList_(bFldType, lockFlds)
				Else
					needLock = False
				End If

				'要求解锁且不是锁定字段时才解锁
				Dim needLockInt As Integer = If(isUnLock AndAlso Not needLock, 1, 0) '锁定字段优先

				' The lock list wins: unlocking is requested only for fields that are not in
				' lockFlds.
				Dim isUnLock1 As Boolean = needLockInt <> 0

				'hasPicField && (baseType = cePic or baseType = cePic2)
				If baseType = CESEnum_BaseType.cePic Or baseType = CESEnum_BaseType.cePic2 Or ff.FldSpecial Or ff.isUrl Then
					hasPicField = True
					Dim isNeedInsert As Boolean = True
					' A special field that is neither a picture nor a URL gets a refresh only if
					' the link suite has a row for this table and field.
					If ff.FldSpecial AndAlso baseType <> CESEnum_BaseType.cePic AndAlso baseType <> CESEnum_BaseType.cePic2 AndAlso Not ff.isUrl Then '是特殊字段
						Dim sql1 As String = "select linkTabid from " + m_oTmpProp.DataDicLocalFieldLinkSuite + " where " + "tabId = " + m_sKk + "and linkFldId = " + CStr(ff.fldId)
						Using rs0 As IESRecordset = m_oDbaLocal.ExecQuery(sql1)
							If rs0.eof Then
								isNeedInsert = False
							End If
						End Using
					End If
					' A transaction is opened only when none is already active, and the Finally
					' block commits under the same condition, so an outer transaction stays the
					' caller's.
					Dim wasInTrans As Boolean = m_oDbaLocal.inTrans
					If Not wasInTrans Then
						If isNeedInsert Then m_oDbaLocal.BeginTrans()
					End If
					Try
					Dim dict As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
					'新插入确实有原来插入的部分,再插入一份
					For j As Integer = 1 To recordNum
						Dim value As Object = newVals(i, j - 1)
						If String.IsNullOrEmpty(CStr(value)) Then
							Continue For
						End If
						If dict.ContainsKey(CStr(value)) Then
							dict(CStr(value)) += 1
						Else
							dict.Add(CStr(value), 1)
						End If
					Next

					For Each k As String In dict.Keys
						If dict(k) > 1 Then
							DumpPic(ff, k, dict(k) - 1)
						End If
					Next
					For j As Integer = 1 To recordNum

						Dim value As Object = newVals(i, j - 1)
						'*********************清空字段
						If clearFlds Then
							' Clears one record's cells for this field before its picture or link
							' is refreshed.
							[as] = GetXlRngOnFld_(ff, tabStyle, 1, j + startRn - 1, 1, 0)
							Rule_clearRng(0, [as], False, True, True, False, False, False)
						End If

						'*********************刷新应用系统字段连接/载入图片
						If isNeedInsert Then
							'此处需要査app对应表的字段字典定义,[照片]/[链接]/[电子白板]均不在此例
							Rule_refreshPicOrLink(t, ff, CStr(value), j + startRn - 1, 0, "")
						End If
						newVals(i, j - 1) = value
					Next
					Finally
					If Not wasInTrans Then
						If isNeedInsert Then
							m_oDbaLocal.CommitTrans()
						End If
					End If
					End Try

				End If

				[as] = GetXlRngOnFld_(ff, tabStyle, recordNum, startRn)
				' Formulas are calculated when opening a case and either formulas are unlocked or
				' the calculation flag is off. IsReadonly picks which calculation flag is read.
				Dim hasRecords As Boolean = callOnOpenCase And (Not m_oTmpProp.LockFormula Or Not CBool(IIf(IsReadonly = True, m_oTmpProp.CalculationFormula, m_oTmpProp.CalculationFormulaUpd)))  '如果设置的是不锁定公式，则一定需要计算公式

				If recordNum = 1 Then '只有一个记录

					' And binds tighter than Or, so the lock argument is ((callOnOpenCase Or
					' cell_frm link) And needLock) Or a non-default locType.
					Call m_oOperator.SetValuesOnFld(newVals(i, 0), [as].sheetIdx, [as].r1, [as].c1, baseType, hasRecords, isFormulaField, (callOnOpenCase Or ff.LinkType = Enum_LinkType.cell_frm) And needLock = True Or ff.locType <> CESEnum_LocType.eslocDefault, isNullLock, isUnLock1)

				Else
					' For several records, the whole matrix is passed with field index i, so the
					' operator reads column i across the target range.
					Call m_oOperator.SetValuesOnFld(newVals, [as].sheetIdx, [as].r1, [as].c1, [as].r2, [as].c2, i, tabStyle, baseType, False, ff.l, hasRecords, isFormulaField, (callOnOpenCase Or ff.LinkType = Enum_LinkType.cell_frm) And needLock = True Or ff.locType <> CESEnum_LocType.eslocDefault, isNullLock, , isUnLock1) '此处有记录可计算
				End If
			Next

			If hasMergeField Then       '有合并字段需再合并
				For i As Integer = 0 To fieldNum - 1
					bFldType = rs.fieldName(i)
					ff = t.fields(bFldType)
					exist = ff IsNot Nothing
					If exist Then
						exist = ff.Status
					End If
					' Merged fields unmerged before writing are merged again here, after their
					' values are in place.
					If exist AndAlso ff.isMerge Then SetMerge(ff)
				Next

			End If
			' Advances the caller's start position. For example, startRn=1 with 5 records returns
			' 6.
			startRn = startRn + recordNum   '更新开始记录位置  


		Catch ex As Exception
			ErrorControl.EchoError(ex, -3905, "显示案件文件失败：", AppInstance.ExcelAppHwnd)
		Finally
			If rs IsNot Nothing Then rs.Dispose()
			If isPrevEnabled Then
				EnableRefresh()
			End If
			m_oOperator.EnableCalculation(True)
			m_oOperator.SetSheetProtect(True)
		End Try
	End Sub

	'外键字段的时候可能会有多个外键值.dump若干份
	Private Sub DumpPic(ByVal f As XlField, ByVal no As String, ByVal num As Integer)
		' Picture fields use the table ending in 2; every other type uses the one ending in 3.
		Dim camSql As String = If(f.BaseType = CESEnum_BaseType.cePic, "2", "3")
		' Doubling single quotes keeps the value inside the SQL string literal.
		Dim safeNo As String = Replace(no, "'", "''")
		Dim sql As String = "select count(*) from " + m_sCamName + camSql + $" where Ch{m_sKk}_c{f.fldId}no='{safeNo}'"
		Using cam As IESRecordset = m_oDbaLocal.ExecQuery(sql)
			' Copies are made only when exactly one row exists. With zero rows or rows already
			' duplicated, nothing is inserted, so repeated display does not multiply copies.
			If cam.fieldsInt(0) = 1 Then
				Dim sel As String = $"Select Ch{m_sKk}_c{f.fldId}img,Ch{m_sKk}_c{f.fldId}no From {m_sCamName}{camSql} Where Ch{m_sKk}_c{f.fldId}no='{safeNo}'"
				sql = ""
				' One insert copies that one row num times, so num=2 leaves 3 rows.
				While num > 0
					' Each copy is one more SELECT joined with Union All. When num is zero or
					' less, sql stays empty and no insert runs.
					sql += If(sql = "", "", " Union All ") + sel
					num -= 1
				End While
				If sql <> "" Then m_oDbaLocal.ExecSql($"insert into {m_sCamName}{camSql}(Ch{m_sKk}_c{f.fldId}img,Ch{m_sKk}_c{f.fldId}no)" + sql)
			End If
		End Using
	End Sub


	''' <summary>
	''' 取得字段在指定记录位置的单元格区域
	''' </summary>
	Private Function GetXlRngOnFld_(ByRef f As XlField, ByVal style As CESEnum_TabStyle, Optional ByVal rnNum As Integer = 0, Optional ByVal startRn As Integer = 1, Optional ByVal cnNum As Integer = 0, Optional ByVal startCn As Integer = 1) As XlRng
		Dim r1 As Integer
		Dim c1 As Integer
		Dim r2 As Integer
		Dim c2 As Integer
		Dim [as] As XlRng = New XlRng

		' In byRow, records run down the rows, so the offset moves the rows. For example,
		' f.Rng.r1=5, startRn=3 and rnNum=4 give rows 7 to 10 across the field's own columns.
		If style = CESEnum_TabStyle.byRow Then  '横向
			r1 = f.Rng.r1 + startRn - 1
			r2 = r1 + rnNum - 1

			c1 = f.Rng.c1
			c2 = f.Rng.c2
		ElseIf style = CESEnum_TabStyle.byCol Then    '纵向
			' In byCol, records run across columns, so the offset moves the columns instead.
			c1 = f.Rng.c1 + startRn - 1
			c2 = c1 + rnNum - 1

			r1 = f.Rng.r1
			r2 = f.Rng.r2
		Else '没有开始记录手动指定
			' Any other style offsets rows and columns separately, using startRn and rnNum for
			' rows and startCn and cnNum for columns.
			r1 = f.Rng.r1 + startRn - 1
			r2 = r1 + rnNum - 1

			c1 = f.Rng.c1 + startCn - 1
			c2 = c1 + cnNum - 1
		End If
		[as].SetRng(r1, c1, r2, c2, f.sheetId)
		Return [as]
	End Function

#End Region
End Class
