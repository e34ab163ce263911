' Fills a case's worksheet table areas from its database rows, all keyed by _caseKey.
' SelectTableRecords builds the query: the field list, optional rn/cn position columns and the
' ordering, and for object-style tables it also reports the lowest and highest cn. FillTableValues
' and WriteRows load the whole result into a (column, record) array with GetRows, may hand that
' array to CalcEngine as a table values cache, and write each enabled field into a range from
' ComputeFieldRange. Picture, file, special and URL fields first get per-record bookkeeping, and
' merged fields are unmerged before the write and restored after it. ShiftPictureLinks keeps
' case_pic and case_link positions in step when rows or columns are removed, and FillRange applies
' field rules over a span.
Option Strict Off
Option Explicit On

Imports CLDBCommon

Partial Class AttachmentManager
    Inherits BookBase

    '案件编码

    '属性临时变量

    Private Sub FillRange(ByVal table As XlTable, ByVal tabStyle As CESEnum_TabStyle, ByVal beginPos As Integer, ByVal endPos As Integer)
        ' Non-positive positions mean there is no span to process, so nothing is collected or
        ' applied.
        If table Is Nothing Then Return
        If beginPos <= 0 OrElse endPos <= 0 Then Return

        Dim refMap As Generic.Dictionary(Of String, String), linkMap As Generic.Dictionary(Of String, String)
        Dim fillRng As CellRange
        Dim refList As String, linkList As String
        Dim i As Integer

        Try
            fillRng = New CellRange
            linkList = ""

            ' Horizontal tables take rows beginPos..endPos across the table's own columns; for
            ' example beginPos 5, endPos 7 and table columns 2..9 give rows 5-7, columns 2-9.
            ' Object-style tables follow the tabStyle argument instead, and any other combination
            ' returns without filling.
            If table.Style = CESEnum_TabStyle.Enum_TabStyle_Horz OrElse (table.Style = CESEnum_TabStyle.Enum_TabStyle_Bject AndAlso tabStyle = CESEnum_TabStyle.Enum_TabStyle_Horz) Then
                fillRng.SetRng(beginPos, table.Rng.c1, endPos, table.Rng.c2, table.SheetId)
            ElseIf table.Style = CESEnum_TabStyle.Enum_TabStyle_Vert OrElse (table.Style = CESEnum_TabStyle.Enum_TabStyle_Bject AndAlso tabStyle = CESEnum_TabStyle.Enum_TabStyle_Vert) Then
                fillRng.SetRng(table.Rng.r1, beginPos, table.Rng.r2, endPos, table.SheetId)
            Else
                Return
            End If

            linkMap = New Generic.Dictionary(Of String, String)
            refMap = New Generic.Dictionary(Of String, String)
            refList = ""

            ' Fields are indexed from 1. Each field's rules are gathered into the two maps and the
            ' two lists, and then one ApplyFieldRules call runs over the whole fillRng.
            For i = 1 To table.FieldNum
                Dim fld As XlField = table(i)
                CollectFieldRules(table.LocalName, fld, linkMap, linkList, refMap, refList, table.LocalName)
            Next

            ApplyFieldRules(linkMap, linkList, refMap, refList, True, fillRng, True)
        Catch ex As Exception
            ' Failures are reported with code -3905 through ErrorControl and are not rethrown to
            ' the caller.
            ErrorControl.EchoError(ex, -3905, "", AppInstance.ExcelAppHwnd)
        End Try
    End Sub

    ''' <summary>
    ''' 删除与案件相关的图片和超链接
    ''' </summary>
    ''' <param name="delRecCount">删除的行（列）的个数</param>
    Private Sub ShiftPictureLinks(ByVal tabStyle As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal beginPos As Integer, _
                    ByVal endPos As Integer, ByVal delRecCount As Integer, ByVal overfilledNum As Integer)
        ' Positions in case_pic and case_link are stored in column r for horizontal tables and in
        ' column c otherwise, so beginPos and endPos are row or column numbers to match.
        Dim tabBlkRngMark As String = IIf(tabStyle = CESEnum_TabStyle.Enum_TabStyle_Horz, "r", "c")

        Dim params As New cESParams
        ' Only the case key is bound as a parameter; the sheet id and positions are integers
        ' concatenated into the text.
        params.SetText(0, "kk", _caseKey, False, False, Nothing)

        '删除图片
        Dim sql As String = "delete from case_pic" & _
            " where kk = ?" & _
            " and sh = " & sheetId & _
            " and " & tabBlkRngMark & " >= " & beginPos & _
            " and " & tabBlkRngMark & " <= " & endPos
        CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)

        '删除个linkNo临时表记录 2008-08-12
        sql = Replace(sql, " case_pic ", " case_link ")
        CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)

        Dim fillHeight As Integer
        ' When no records were deleted and the span ends before overfilledNum, only the entries
        ' between the span and overfilledNum move up by the span height. For example beginPos 4,
        ' endPos 6 and overfilledNum 10 give fillHeight 3, so positions 7..10 become 4..7.
        If delRecCount <= 0 AndAlso endPos < overfilledNum Then    '减少记录，且未删除实际已填充区域,且整表加超长减少
            fillHeight = endPos - beginPos + 1

            ' The update text also contains " case_pic ", so the Replace further down retargets it
            ' to case_link in the same way as the delete.
            sql = "update case_pic set " & tabBlkRngMark & " = " & tabBlkRngMark & " - " & fillHeight

            sql = sql & " where kk = ?" & _
                        " and sh = " & sheetId & _
                        " and " & tabBlkRngMark & " > " & endPos & _
                        " and " & tabBlkRngMark & " <= " & overfilledNum

            CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)    '后面的记录需要向上移

            sql = Replace(sql, " case_pic ", " case_link ")
            CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)
        Else
            '确定行列范围
            sql = "update case_pic set " & tabBlkRngMark & " = " & tabBlkRngMark & " - " & delRecCount
            sql = sql & " where kk = ?" & _
                        " and sh = " & sheetId & _
                        " and " & tabBlkRngMark & " > " & endPos
            CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)    '后面的记录需要向上移

            sql = Replace(sql, " case_pic ", " case_link ")
            CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)
        End If
    End Sub


    ''' <summary>
    ''' 将本案件的数据库记录逐字段写入表区
    ''' </summary>
    Private Sub WriteRows( _
        ByRef table As XlTable, _
        Optional ByVal updateLinks As Boolean = False, _
        Optional ByVal fieldList As String = "", _
        Optional ByVal replaceOpFields As String = "", _
        Optional ByRef startPos As Integer = 1, _
        Optional ByVal condFields As String = "", _
        Optional ByRef recCount As Integer = 0, _
        Optional ByVal orderFields As String = "", _
        Optional ByVal deleteSurplus As Boolean = False, _
        Optional ByVal clearRules As Boolean = False, _
        Optional ByVal applyFormat As Boolean = False, _
        Optional ByVal lockUncond As Boolean = False, _
        Optional ByVal rowsAdapted As Boolean = False, _
        Optional ByVal handleAfterFormula As Boolean = False, _
        Optional ByVal collectValues As Boolean = False _
        )

        Dim fieldHasConfirm As Boolean
        Dim fieldFld As XlField
        Dim rngFldFill As CellRange
        Dim fldName As String

        Dim rs As IESRecordset = Nothing
        Dim rsFormat As IESRecordset

        Dim z As Integer

        Dim sql As String
        Dim rowValue As Object

        Dim hasData As Boolean

        Dim feld As Integer, fldIdx As Integer

        Dim needReplaceOp As Boolean
        Dim needHandleFormula As Boolean
        Dim baseType As CESEnum_BaseType

        Dim tabStyle As CESEnum_TabStyle, cellRowCount As Integer

        Dim fillHeight As Integer, fillWidth As Integer

        Dim calcDependRng As Boolean, valChanged As Boolean

        Dim needClearTabValsCache As Boolean
        Dim needSetType As Boolean

        Dim key As String
        ' Tracks whether this method opened the current transaction, so that the Catch block
        ' commits only a transaction it owns.
        Dim ownTrans As Boolean

        Try
            ' With an explicit ordering, records no longer arrive in table order, so link rows are
            ' remapped after the per-record loop instead of saving a cell path per record.
            Dim descHasSpec As Boolean = Not String.IsNullOrEmpty(orderFields)

            ' withRowNo is False, so the result columns are exactly the fields; fillHeight and
            ' fillWidth are only set for object tables queried with row numbers, so here they keep
            ' their defaults.
            rs = SelectTableRecords(table, fieldList, False, descHasSpec, fillHeight, fillWidth, orderFields)

            ' The return value is kept so that the Finally block re-enables refresh only when this
            ' call disabled it.
            needClearTabValsCache = DisableScreenRefresh()

            ' Returning here still runs the Finally block, which clears the cache and restarts
            ' auto-calc.
            If rs.eof Then
                Return
            End If

            ' recCount is ByRef, so the caller learns how many records were written.
            recCount = rs.rowCount

            ' cellRowCount holds the number of result columns, one per field, not a record count.
            cellRowCount = rs.fieldCount

            tabStyle = table.Style


            Dim overrecNum As Integer
            Dim overfilledNum As Integer

            '将多余的行(列)删除
            overrecNum = startPos + recCount - 1 - table.RecNum

            If overrecNum > 0 Then  '行数不够，将需要的行插入
                ' Insertion happens at the table's last row (horizontal) or last column
                ' (otherwise).
                overfilledNum = IIf(tabStyle = CESEnum_TabStyle.Enum_TabStyle_Horz, table.Rng.r2, table.Rng.c2)

                ' When the table already holds data beyond startPos, has more than 2 records and
                ' rows were not adapted yet, the insertion point moves back one so that the last
                ' row stays last.
                If startPos < table.RecNum And table.RecNum > 2 AndAlso rowsAdapted = False Then '没有做过行数自适应，并有数据，并且最后1个元素不是Table标记
                    overfilledNum = overfilledNum - 1   '将超长标记行往上挪1行
                End If

                ' If insertion fails, nothing is written.
                If Not InsertRows(tabStyle, table.SheetId, overfilledNum, overrecNum, table, 0, updateLinks, False, False, False, True) Then Return
            ElseIf deleteSurplus And overrecNum < 0 AndAlso Not DeleteRange(table.Style, IIf(table.Style = CESEnum_TabStyle.Enum_TabStyle_Horz, table.Rng.r2, table.Rng.c2) + overrecNum + 1, overrecNum * -1, table, 0, False, False) Then    '整表加框，且减少记录
                Return
            End If


            EnableScreenRefresh()


            DisableScreenRefresh()


            ' Auto-calc is stopped unless the table needs it; the Finally block calls AutoCalStart
            ' in every case.
            If Not NeedsAutoCalc(table) Then CalcEngine.AutoCalStop()


            ' First pass: each enabled merged field is unmerged before values are written, and
            ' needSetType makes the third pass restore it. Fields are looked up by result column
            ' name, and a missing field or a False Status skips the column.
            For feld = 0 To cellRowCount - 1
                fldName = rs.fieldName(feld)  '字段名 2008-06-16
                fieldFld = table(fldName)
                fieldHasConfirm = Not (fieldFld Is Nothing)

                If fieldHasConfirm Then
                    fieldHasConfirm = fieldFld.Status
                End If

                If fieldHasConfirm AndAlso fieldFld.isMerge Then
                    rngFldFill = fieldFld.Rng
                    UnmergeField(tabStyle, fieldFld)
                    needSetType = True
                End If
            Next

            '2011-05-21引入动态数组
            Dim rsvals As Object(,)
            ' The array is indexed (column, record), so rsvals(fldIdx, z - 1) is field fldIdx of
            ' record z.
            rsvals = rs.GetRows(0, 0, False)
            ' The cache is set only for more than one record, matching the SetRngVal_n_ branch
            ' below; the Finally block clears it.
            If recCount > 1 Then CalcEngine.SetTableValsCache(rsvals)

            hasData = False

            ' Auto-filter stays suspended for the whole fill and is resumed in the Finally block
            ' only when AppSettings.RestoreAutoFilter is set.
            CalcEngine.SuspendAutoFilter(table.SheetId)

            For fldIdx = 0 To cellRowCount - 1 'fill values
                fldName = rs.fieldName(fldIdx)  '字段名 2008-06-16
                fieldFld = table(fldName)
                fieldHasConfirm = Not (fieldFld Is Nothing)

                If fieldHasConfirm Then
                    fieldHasConfirm = fieldFld.Status
                End If

                If Not fieldHasConfirm Then GoTo lb_Con

                baseType = fieldFld.BaseType

                ' Both lists are comma-separated field names; conditional fields set valChanged,
                ' and calcDependRng applies only to fields that are not conditional.
                needReplaceOp = ContainsDelimitedItem(fldName, replaceOpFields, ",")

                If Len(condFields) > 0 Then
                    valChanged = ContainsDelimitedItem(fldName, condFields, ",")
                Else
                    valChanged = False
                End If
                calcDependRng = lockUncond AndAlso Not valChanged

                '必须是数据库读出的
                If baseType = CESEnum_BaseType.Enum_Base_Pic Or baseType = CESEnum_BaseType.Enum_Base_File Or fieldFld.FldSpecial Or fieldFld.isUrl Then

                    '为避免重复删除原有图片、文件和其他3.x定义的，需要重新插入的图片和文件
                    hasData = True
                    ' A special field that is not a picture, file or URL has stored data only if
                    ' case_format holds a row with r = 0 for its field id; otherwise the
                    ' bookkeeping below is skipped.
                    If fieldFld.FldSpecial AndAlso baseType <> CESEnum_BaseType.Enum_Base_Pic AndAlso baseType <> CESEnum_BaseType.Enum_Base_File AndAlso Not fieldFld.isUrl Then
                        Dim keyParams As New cESParams
                        keyParams.SetText(0, "kk", _caseKey, False, False, Nothing)

                        sql = "select  _ROWID_ as rowId from  case_format where kk = ?" _
                                & " and rtfId = " & fieldFld.fldId & " and r = 0"
                        rsFormat = CaseDatabase.ExecQuery(sql, keyParams, Nothing)

                        Using rsFormat
                            If rsFormat.eof Then '未从数据库读取数据
                                hasData = False
                            End If
                        End Using
                    End If


                    ' A transaction is opened only when none is active and there is data, and it
                    ' is committed after this field's records are processed.
                    Dim bInTrans As Boolean = CaseDatabase.inTrans

                    If Not bInTrans Then    '在动态数组中，不具有在事务中删除的条件
                        If hasData Then
                            CaseDatabase.BeginTrans()
                            ownTrans = True
                        End If
                    End If

                    If baseType = CESEnum_BaseType.Enum_Base_Pic Or baseType = CESEnum_BaseType.Enum_Base_File Then
                        ' Counts how often each non-empty value occurs. A value used n > 1 times
                        ' gets n - 1 extra stored copies, so three records sharing one picture add
                        ' two copies.
                        Dim valUsedCount As New Generic.Dictionary(Of String, Integer)
                        For z = 1 To recCount
                            rowValue = rsvals(fldIdx, z - 1)

                            If String.IsNullOrEmpty(CType(rowValue, String)) Then
                                Continue For
                            End If

                            If valUsedCount.ContainsKey(rowValue) Then
                                valUsedCount(rowValue) += 1
                            Else
                                valUsedCount.Add(rowValue, 1)
                            End If
                        Next

                        For Each key In valUsedCount.Keys
                            If valUsedCount(key) > 1 Then   '有值，并重复用了
                                RemoveDuplicateLinks(fieldFld, key, valUsedCount(key) - 1)
                            End If
                        Next
                    End If

                    ' Record z maps to table position z + startPos - 1.
                    For z = 1 To recCount    '删除已绑定的该字段值
                        rowValue = rsvals(fldIdx, z - 1)

                        ' With clearRules, rule fills are cleared for that record's single cell
                        ' range before the new value is bound.
                        If clearRules Then
                            rngFldFill = ComputeFieldRange(fieldFld, tabStyle, 1, z + startPos - 1, 1, 0)
                            Call ClearRuleFillValues(Enum_RuleFillOp.Enum_Op_RemBlkLinkManuChg, rngFldFill, False, True, True, False, False, False)
                        End If

                        If hasData Then
                            If Not descHasSpec Then
                                SaveCellPath(table, fieldFld, CType(rowValue, String), z + startPos - 1, 0, "")
                            End If

                            If fieldFld.FldSpecial Then
                                SaveFieldPosition(table, fieldFld, z + startPos - 1, 0)
                            End If

                        End If

                        rsvals(fldIdx, z - 1) = rowValue
                    Next
                    If descHasSpec Then
                        RemapLinkRows(table, fieldFld, rsvals, startPos)
                    End If


                    If Not bInTrans Then If hasData Then CaseDatabase.CommitTrans()
                    ownTrans = False
                End If

                ' Covers recCount records from startPos; the last two arguments only affect
                ' object-style tables.
                rngFldFill = ComputeFieldRange(fieldFld, tabStyle, recCount, startPos, 0, 1) '0为脚标

                ' Formulas are handled only when links are updated, unless LockFormula is set
                ' together with the calculation-formula flag that IsReadOnly selects.
                needHandleFormula = updateLinks And Not (_tempProperties.LockFormula AndAlso IIf(IsReadOnly, _tempProperties.CalculationFormula, _tempProperties.CalculationFormulaUpd))

                ' One record is written as a single cell value. For more records, SetRngVal_n_ is
                ' passed the column index fldIdx rather than values, which matches the cache set
                ' earlier for recCount > 1.
                If recCount = 1 Then
                    CalcEngine.setRngVal_1(rsvals(fldIdx, 0), rngFldFill.sheetIdx, rngFldFill.r1, rngFldFill.c1, baseType, needHandleFormula, _
                                    needReplaceOp, (updateLinks Or fieldFld.LinkType = Enum_LinkType.Enum_Link_Manual) And valChanged Or fieldFld.locType <> 0, applyFormat, calcDependRng)

                    If collectValues Then
                        Call CollectFieldValues(rngFldFill.r1, rngFldFill.c1, rngFldFill.r1, rngFldFill.c1, fieldFld, table, Nothing)
                    End If
                Else
                    CalcEngine.SetRngVal_n_(rngFldFill.sheetIdx, rngFldFill.r1, rngFldFill.c1, rngFldFill.r2, rngFldFill.c2, fldIdx, tabStyle, baseType, False, fieldFld.Level, needHandleFormula, _
                                    needReplaceOp, _
                                    (updateLinks Or fieldFld.LinkType = Enum_LinkType.Enum_Link_Manual) And valChanged Or fieldFld.locType <> 0, 1, 1, _
                                    True, applyFormat, calcDependRng, handleAfterFormula)

                    If collectValues Then
                        Call CollectFieldValues(rngFldFill.r1, rngFldFill.c1, rngFldFill.r2, rngFldFill.c2, fieldFld, table, Nothing)
                    End If
                End If

lb_Con:
            Next

            ' Third pass: merges undone in the first pass are restored after all values are
            ' written.
            If needSetType Then
                For feld = 0 To cellRowCount - 1
                    fldName = rs.fieldName(feld)  '字段名 2008-06-16
                    fieldFld = table(fldName)
                    fieldHasConfirm = Not (fieldFld Is Nothing)

                    If fieldHasConfirm Then
                        fieldHasConfirm = fieldFld.Status
                    End If

                    If fieldHasConfirm AndAlso fieldFld.isMerge Then
                        RestoreMergedField(fieldFld)
                    End If
                Next
            End If

            ' startPos is ByRef and advances past the written records, so a following call
            ' continues after them.
            startPos = startPos + recCount
        Catch ex As Exception
            ' A transaction this method opened is committed even on error, so it is not left open.
            If ownTrans Then CaseDatabase.CommitTrans()
            ErrorControl.EchoError(ex, -3905, "", AppInstance.ExcelAppHwnd)  '2008-03-16
        Finally
            ' The empty Using block disposes the recordset.
            Using rs
            End Using
            If needClearTabValsCache Then EnableScreenRefresh()

            CalcEngine.ClearTableValsCache()

            CalcEngine.AutoCalStart()

            If AppSettings.RestoreAutoFilter Then
                CalcEngine.ResumeAutoFilter(table.SheetId)
            End If

        End Try
    End Sub

    ''' <summary>
    ''' 删除确定数量的多媒体
    ''' </summary>
    Private Sub RemoveDuplicateLinks(ByVal fld As XlField, ByVal val As String, ByVal count As Integer)
        Dim sql As String, rs As IESRecordset
        ' Single quotes are doubled because the value is embedded in quoted SQL literals.
        val = val.Replace("'", "''")

        Dim tabName As String = IIf(fld.BaseType = CESEnum_BaseType.Enum_Base_Pic, "case_pic", "case_link")

        Dim params As New cESParams
        params.SetText(0, "kk", _caseKey, False, False, Nothing)

        ' Counts the stored entries for this value at position r = 0, c = 0 with state 1.
        sql = "select count(1) from  " & tabName & " where kk = ?" _
                        & " and rtfId = " & fld.fldId & " and r = 0 and c = 0 and no = '" & val & "' and state = 1"
        rs = CaseDatabase.ExecQuery(sql, params, Nothing)

        Using rs
            ' Only when exactly one such entry exists, it is copied count times. Each insert
            ' copies one row because of limit 1, so count 2 leaves three rows.
            If rs.fieldsInt(0, 0) = 1 Then   '只处理已被插入的图像
                sql = "insert into " & tabName & " select * from " & tabName & " where kk = ?" _
                                        & " and rtfId = " & fld.fldId & " and r = 0 and c = 0 and no = '" & val & "' and state = 1  limit 1"
                While count > 0
                    CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)
                    count -= 1
                End While
            End If
        End Using
    End Sub

    ''' <summary>
    ''' 默认定义第1行为标准行
    ''' </summary>
    ''' <param name="pos">第1行的位置-1：填充快、表区、表单对行的位置</param>
    Private Function ComputeFieldRange(ByRef fld As XlField, ByVal tabStyle As CESEnum_TabStyle, _
    Optional ByVal cellRowCount As Integer = 0, _
    Optional ByVal pos As Integer = 1, _
    Optional ByVal fillWidth As Integer = 0, _
    Optional ByVal updRecCount As Integer = 1) As CellRange

        Dim r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer

        Dim outRng As CellRange

        outRng = New CellRange

        ' Horizontal: rows start at fld.Rng.r1 + pos - 1 and span cellRowCount, over the field's
        ' own columns; r1 3, pos 2 and count 4 give rows 4..7. With the default count 0, r2 ends
        ' one before r1.
        If tabStyle = CESEnum_TabStyle.Enum_TabStyle_Horz Then
            r1 = fld.Rng.r1 + pos - 1
            r2 = r1 + cellRowCount - 1

            c1 = fld.Rng.c1 '2008-07-09标签标记和合并直接操作。
            c2 = fld.Rng.c2
        ElseIf tabStyle = CESEnum_TabStyle.Enum_TabStyle_Vert Then
            c1 = fld.Rng.c1 + pos - 1
            c2 = c1 + cellRowCount - 1

            r1 = fld.Rng.r1
            r2 = fld.Rng.r2 '2008-07-09标签标记和合并直接操作。
        Else
            r1 = fld.Rng.r1 + pos - 1
            r2 = r1 + cellRowCount - 1

            c1 = fld.Rng.c1 + updRecCount - 1
            c2 = c1 + fillWidth - 1
        End If

        outRng.SetRng(r1, c1, r2, c2, fld.sheetId)

        Return outRng
    End Function

    ''' <summary>
    ''' 将本案件的表记录填充到表区
    ''' </summary>
    Private Sub FillTableValues(ByRef table As XlTable, Optional ByVal updateLinks As Boolean = False, _
            Optional ByVal fieldList As String = "", _
            Optional ByVal onlyMarked As Boolean = False, _
            Optional ByVal replaceOpFields As String = "", _
            Optional ByVal condFields As String = "", _
            Optional ByVal keepPics As Boolean = False, _
            Optional ByVal applyFormat As Boolean = False, _
            Optional ByVal lockUncond As Boolean = False, _
            Optional ByVal collectValues As Boolean = False)
        Dim firstColPosInSheet As Integer = 1
        Dim firstRowPosInTable As Integer
        Dim firstColPosInTable As Integer
        Dim minColNo As Integer, maxColNo As Integer
        Dim colNo As Integer
        Dim rowNo As Integer

        Try
            Dim i As Integer
            Dim fillRowCount As Integer

            Dim rs As IESRecordset

            ' withRowNo is True, so column 0 is rn, and for object tables column 1 is cn; minColNo
            ' and maxColNo come back only for object tables with data.
            rs = SelectTableRecords(table, fieldList, onlyMarked, True, minColNo, maxColNo, "")

            Using rs
                If rs.eof Then Return
                ' Field columns start after the position columns: index 1 after rn, or index 2
                ' after rn and cn.
                firstColPosInSheet = IIf(table.Style = CESEnum_TabStyle.Enum_TabStyle_Bject, 2, 1)   '案件的序号从第2列开始
                Dim fieldCount As Integer = rs.fieldCount  '表格Recordset列数
                '2008-07-05优化 一次加载所有结果到内存
                Dim row_col_Val(,) As Object = rs.GetRows(0, 0, False)
                Dim tabStyle As CESEnum_TabStyle
                tabStyle = table.Style

                Dim recCount As Integer = rs.rowCount
                ' A zero rn, used for new records, is mapped to position 1.
                firstRowPosInTable = CType(row_col_Val(0, 0), Integer)
                If firstRowPosInTable = 0 Then firstRowPosInTable = 1 '新增记录的行号从1开始
                ' Spans from the first to the last rn, which relies on the rn ordering; rn values
                ' 3 and 7 give 5 rows.
                fillRowCount = CInt(row_col_Val(0, recCount - 1) - row_col_Val(0, 0) + 1)
                Dim recTotalCount As Integer  '总记录数
                ' Object tables span the columns from minColNo to maxColNo; other styles use one
                ' column.
                If tabStyle = CESEnum_TabStyle.Enum_TabStyle_Bject Then
                    firstColPosInTable = minColNo
                    recTotalCount = maxColNo - minColNo + 1
                Else
                    recTotalCount = 1
                End If
                Dim slowway As Boolean
                ' With one record or a one-cell area, setRngVal_1 writes only the first record's
                ' value and no cache is set.
                If recCount = 1 OrElse fillRowCount * recTotalCount = 1 Then
                    slowway = True
                End If

                If slowway = False Then
                    CalcEngine.SetTableValsCache(row_col_Val)  '打开缓存，记录大于1
                End If

                Dim needHandleFormula As Boolean
                needHandleFormula = updateLinks And Not (_tempProperties.LockFormula AndAlso IIf(IsReadOnly, _tempProperties.CalculationFormula, _tempProperties.CalculationFormulaUpd))

                ' Auto-filter is suspended only for more than one record, but the Finally block
                ' resumes it whenever the setting is on.
                If recCount > 1 Then
                    CalcEngine.SuspendAutoFilter(table.SheetId)
                End If

                '循环处理字段赋值
                For fieldPos As Integer = firstColPosInSheet To fieldCount - 1
                    Dim fldName As String = rs.fieldName(fieldPos)
                    Dim fld As XlField = table(fldName)

                    Dim fieldHasConfirm As Boolean = (Not fld Is Nothing)
                    If fieldHasConfirm Then
                        fieldHasConfirm = fld.Status
                    End If

                    If fieldHasConfirm = False Then
                        Continue For
                    End If
                    Dim needReplaceOp As Boolean
                    Dim vType As CESEnum_BaseType = fld.BaseType
                    needReplaceOp = ContainsDelimitedItem(fldName, replaceOpFields, ",")


                    Dim conValued As Boolean '用于判断该字段的取值是否需要按条件
                    If Len(condFields) > 0 Then
                        conValued = ContainsDelimitedItem(fldName, condFields, ",") '用于判断该字段的取值是否需要按条件
                    Else
                        conValued = False
                    End If
                    Dim calcDependRng As Boolean = lockUncond AndAlso Not conValued

                    Dim valType As CESEnum_BaseType = vType

                    '同一条件字段需要多次处理，每一次值不同
                    Dim rngFld As CellRange
                    If vType = CESEnum_BaseType.Enum_Base_Pic Or vType = CESEnum_BaseType.Enum_Base_File Or fld.FldSpecial Or fld.isUrl Then '如果是图片或文件，删除所有已插入的

                        '先清空图片和文件字段的值
                        For i = 0 To recCount - 1
                            rowNo = CInt(row_col_Val(0, i))
                            If tabStyle = CESEnum_TabStyle.Enum_TabStyle_Bject Then
                                colNo = CInt(row_col_Val(1, i))
                            End If

                            '需要清空先于赋值，是因为行高的标签记录+空格进入了array
                            If vType = CESEnum_BaseType.Enum_Base_Pic AndAlso Not keepPics Then
                                rngFld = ComputeFieldRange(fld, tabStyle, 1, rowNo, 1, colNo) '2008-06-01增加 '2008-07-11调整
                                Call ClearRuleFillValues(Enum_RuleFillOp.Enum_Op_RemBlkLinkManuChg, rngFld, False, True, True, False, False, False)
                            End If

                            Dim fldVal As Object = row_col_Val(fieldPos, i)

                            '处理插入的图片或文件标记，末尾空格'''
                            Dim valStr As String = ""
                            '如果需要记录图片，标记已使用的图片删除
                            SaveCellPath(table, fld, CStr(fldVal), rowNo, colNo, valStr)
                            If fld.FldSpecial Then SaveFieldPosition(table, fld, rowNo, colNo)

                            ' Picture values in the array are replaced by
                            ' CalcEngine.GetFileHashCode of valStr after SaveCellPath, so the cell
                            ' write uses that result rather than the stored value.
                            If vType = CESEnum_BaseType.Enum_Base_Pic Then
                                row_col_Val(fieldPos, i) = CalcEngine.GetFileHashCode(valStr)
                            Else
                                row_col_Val(fieldPos, i) = fldVal
                            End If

                        Next
                    End If

                    ' The whole field area runs from the first record row across recTotalCount
                    ' columns starting at firstColPosInTable.
                    rngFld = ComputeFieldRange(fld, tabStyle, fillRowCount, firstRowPosInTable, recTotalCount, firstColPosInTable)

                    '可以合并，或需要等行头被置标记后方可进行，否则会形成行(或列)的平均拆分
                    If fld.isMerge Then
                        UnmergeField(tabStyle, fld)
                    End If

                    Dim needHandleAfterFormula As Boolean = Not updateLinks AndAlso Not _tempProperties.LockFormula

                    If slowway Then  '设置cache，才换快速写入 2012-01-08为区域选择设置正确
                        ' applyFormat is a ByVal parameter, and slowway does not change inside the
                        ' loop, so it stays True for every field of this call.
                        applyFormat = True
                        CalcEngine.setRngVal_1(row_col_Val(fieldPos, 0), rngFld.sheetIdx, rngFld.r1, rngFld.c1, valType, needHandleFormula, _
                                        needReplaceOp, _
                                         (updateLinks Or fld.LinkType = Enum_LinkType.Enum_Link_Manual) And conValued, applyFormat, calcDependRng)
                        If collectValues Then
                            Call CollectFieldValues(rngFld.r1, rngFld.c1, rngFld.r1, rngFld.c1, fld, table, Nothing)
                        End If
                    Else
                        '2012-05-08注 先插入(排序) 重要 再合并单元格 否则超长表异常无法填充
                        '2012-05-02  复制与粘贴与插入不同，后者不会循环目标区域，也就不存在目标区域 小于 标准源区域，即不用循环判断粘贴
                        CalcEngine.SetRngVal_n_(rngFld.sheetIdx, rngFld.r1, rngFld.c1, rngFld.r2, rngFld.c2, fieldPos, tabStyle, valType, True, fld.Level, needHandleFormula, _
                                      needReplaceOp, _
                                      (updateLinks Or fld.LinkType = Enum_LinkType.Enum_Link_Manual) And conValued, firstRowPosInTable, firstColPosInTable, _
                                           Not fld.isLock, applyFormat, calcDependRng, needHandleAfterFormula)

                        If collectValues Then
                            Call CollectFieldValues(rngFld.r1, rngFld.c1, rngFld.r2, rngFld.c2, fld, table, Nothing)
                        End If
                    End If

                    If fld.isMerge Then
                        RestoreMergedField(fld)  '小于行(列)高处理因该放在序号连续处理之后？不行，行标题和合并对excel8.0，会失败。
                    End If
                Next
                ' The cache is cleared inside the Using block, on the normal path only.
                CalcEngine.ClearTableValsCache()
            End Using
        Catch ex As Exception
            Throw ex
        Finally

            If AppSettings.RestoreAutoFilter Then
                CalcEngine.ResumeAutoFilter(table.SheetId)
            End If

        End Try
    End Sub

    ''' <summary>
    ''' 选择数据库中本案件的表头、表尾、表格Table
    ''' </summary>
    Private Function SelectTableRecords(ByRef table As XlTable, Optional ByVal fieldList As String = "", Optional ByVal onlyMarked As Boolean = False, Optional ByVal withRowNo As Boolean = False, Optional ByRef minColNo As Integer = 0, Optional ByRef maxColNo As Integer = 0, Optional ByVal orderFields As String = "") As IESRecordset
        Dim sql_1 As String, rs_1 As IESRecordset

        Dim params_1 As cESParams
        params_1 = New cESParams
        ' The case key is parameter 0; mark = 1 is added as parameter 1 only when onlyMarked is
        ' set.
        params_1.SetText(0, "kk", _caseKey, False, False, Nothing)
        If onlyMarked Then params_1.SetInt(1, "mark", 1, False, Nothing)

        Dim fieldCount As Integer
        Dim fldList As String

        fieldCount = table.FieldNum

        If Len(fieldList) = 0 Then
            ' An empty fieldList falls back to every field of the table.
            fldList = table.FldsList
        Else
            fldList = fieldList
        End If

        'processing Obj Encrypt fields
        Dim arrTmp() As String, bHas As Boolean
        bHas = False
        ' The text after each entry's first character is parsed as a field number. Entries that
        ' IsFieldMarked accepts are replaced by a fixed string literal under the same alias, so
        ' their stored values are not selected.
        arrTmp = fldList.Split(","c)
        Dim tpp As Integer
        For tpp = 0 To arrTmp.Length - 1
            If IsFieldMarked(CInt(arrTmp(tpp).Substring(1))) Then
                arrTmp(tpp) = String.Format("'{0}' as {1}", "Base64Code", arrTmp(tpp))
                bHas = True
            End If
        Next
        If bHas Then fldList = String.Join(",", arrTmp)
        'processing Obj Encrypt fields

        Dim orderFlds As String
        ' Records are ordered by rn, or by rn and cn for object tables, and with withRowNo these
        ' position columns come first.
        If table.Style <> CESEnum_TabStyle.Enum_TabStyle_Bject Then
            If withRowNo Then
                fldList = "rn," & fldList
            End If
            orderFlds = "rn"
        Else
            If withRowNo Then
                fldList = "rn,cn," & fldList
            End If
            orderFlds = "rn,cn"
        End If

        ' A caller-supplied ordering overrides the default one.
        If Len(orderFields) > 0 Then orderFlds = orderFields
        rs_1 = CaseDatabase.SelectTable(table.LocalName, fldList, params_1, orderFlds, Nothing, Nothing, Nothing)

        '2008-04-16排除没有记录时重新查找cn值的情况 2008-04-28 做遍历前移出条件判断,将cn的值附给输出值和带输出的b
        If (withRowNo And table.Style = CESEnum_TabStyle.Enum_TabStyle_Bject And Not rs_1.eof) Then
            sql_1 = "select min(cn) as c1,max(cn) as c2 from " _
                        & table.LocalName & " where kk=? "
            If onlyMarked Then
                sql_1 = sql_1 & " and mark=? "
            End If

            Dim rsTmp As IESRecordset = CaseDatabase.ExecQuery(sql_1, params_1, Nothing)

            Using rsTmp
                ' Without an aggregate row, minColNo and maxColNo keep their incoming values.
                If rsTmp.eof Then Return rs_1

                minColNo = CInt(rsTmp.fields(0, 0))
                maxColNo = CInt(rsTmp.fields(1, 0))
            End Using
        End If

        Return rs_1
    End Function

End Class
