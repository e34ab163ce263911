' Keeps the in-memory table and field layout of a workbook in step with sheet edits, resolves cell
' rectangles to fields, and handles field locking, hiding, workbook protection and case cleanup.
' Row or column shifts go from ShiftTablesOnSheet into ShiftTableFields, which moves field ranges
' and can also move stored link and picture rows in the case database, filtered by _caseKey.
' FindField maps a rectangle to its first overlapping field and table, and CollectFieldValues
' reads that field's cells into a CellUpdate queued on _pendingUpdates. ProtectWorkbook and
' UnprotectWorkbook share LockSheetIds, _exemptIds and _bookProtected; which of the last two
' matters depends on whether CalcEngine reports 2013 or later. ResetKkWorkbook drops the case
' tables inside a transaction and then deletes the case working directory.
#If rtClient Then
Imports ESBarcode
Imports JalbeLia.PubFunc
Imports ESCore3
Imports CLDBCommon
Imports ESFpCore
Imports ObtaTor
Imports JalbeLia.ToolForm

Friend Partial Class AttachmentManager
    Inherits BookBase

    ''' <summary>
    ''' Case key used as the kk filter for link and picture updates and for table deletes; within
    ''' this code it is only assigned in ResetKkWorkbook.
    ''' </summary>
    Private _caseKey As String
    ''' <summary>
    ''' When empty, both ProtectWorkbook and UnprotectWorkbook return at once without touching the
    ''' workbook.
    ''' </summary>
    Private LockSheetIds As String
    Private _tables As XlTables
    Private _tempProperties As cTmpProp
    ''' <summary>
    ''' Protection flag used only on the pre-2013 path; ProtectWorkbook sets it after a successful
    ''' ProtectBook and UnprotectWorkbook clears it.
    ''' </summary>
    Private _bookProtected As Boolean
    ''' <summary>
    ''' Comma list used only on the 2013-or-later path: a sheet id in it makes ProtectWorkbook skip,
    ''' and UnprotectWorkbook empties it before unprotecting.
    ''' </summary>
    Private _exemptIds As String
    ''' <summary>
    ''' Set by ShiftTablesOnSheet as soon as a shift is requested, even when no table is on that
    ''' sheet; nothing here resets it.
    ''' </summary>
    Private _tablesShifted As Boolean
    ''' <summary>
    ''' HideFields appends the ids of hidden picture fields here as a comma list.
    ''' </summary>
    Private LastMessage As String
    ''' <summary>
    ''' Queue of value updates filled by CollectFieldValues, one entry per field that is processed.
    ''' </summary>
    Private _pendingUpdates As List(Of CellUpdate)
    ''' <summary>
    ''' When True, every update queued by CollectFieldValues is marked locked, whatever the cell's
    ''' own lock state.
    ''' </summary>
    Public IgnoreCellLock As Boolean

#Region "文件预处理"

    ''' <summary>
    ''' Wraps both the list and the item in the delimiter so only whole items match, and lowercases
    ''' both so case is ignored. Example: item "ab" in "x,AB" searches ",x,ab," for ",ab," and
    ''' returns True, while item "a" finds no match. An empty item or list returns False.
    ''' </summary>
    Private Function ContainsDelimitedItem(ByVal item As String, ByVal list As String, Optional ByRef delimiter As String = ",") As Boolean
        If item = "" Or list = "" Then Return False
        Dim position As Integer, padded As String
        padded = delimiter + list + delimiter
        position = InStr(1, padded.ToLower, delimiter + item.ToLower + delimiter, CompareMethod.Binary)
        Return (position > 0)
    End Function

    ''' <summary>
    ''' recordIndex is 1-based and counts along the direction. Example: vertical, r1 = 5, record 3
    ''' gives row 7 and the field's first column. For any other direction row and col are left as
    ''' passed in.
    ''' </summary>
    Private Sub GetFieldStart(ByRef field As XlField, ByVal direction As CESEnum_TabStyle, ByVal recordIndex As Integer, ByRef row As Integer, ByRef col As Integer)
        If direction = CESEnum_TabStyle.vertical Then
            row = field.Rng.r1 + recordIndex - 1
            col = field.Rng.c1
        ElseIf direction = CESEnum_TabStyle.Horizontal Then
            row = field.Rng.r1
            col = field.Rng.c1 + recordIndex - 1
        End If
    End Sub

    ''' <summary>
    ''' Only tables whose SheetId matches are shifted; tables on other sheets keep their ranges.
    ''' </summary>
    Private Sub ShiftTablesOnSheet(ByVal direction As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal position As Integer, ByVal offset As Integer, ByVal skipLinkUpdate As Boolean)
        Dim index As Integer, table As XlTable, tableCount As Integer
        _tablesShifted = True
        tableCount = _tables.Count()
        For index = 1 To tableCount
            table = _tables.Item(index)
            If table.SheetId = sheetId Then
                ShiftTableFields(table, direction, position, offset, skipLinkUpdate)
            End If
        Next
    End Sub

    ''' <summary>
    ''' position is the row or column at the edit point and offset is the signed count of rows or
    ''' columns. Database rows move only when offset is positive and skipLinkUpdate is False, so a
    ''' negative offset changes only the in-memory ranges.
    ''' </summary>
    Private Sub ShiftTableFields(ByRef table As XlTable, ByVal direction As CESEnum_TabStyle, ByVal position As Integer, ByVal offset As Integer, ByVal skipLinkUpdate As Boolean)
        Dim fieldCount As Integer, index As Integer, field As XlField, setClause As String, sqlText As String, whereClause As String, updateLinks As Boolean, atLastLine As Boolean
        fieldCount = table.FieldNum
        setClause = ""
        sqlText = ""
        whereClause = ""
        updateLinks = False
        If skipLinkUpdate = False Then
            If offset > 0 Then
                updateLinks = True
            End If
        End If
        If direction = CESEnum_TabStyle.vertical Then
            ' When the edit point is the table's last row (or column), only stored links strictly
            ' beyond it move; otherwise links at the edit point move as well.
            atLastLine = (table.Rng.r2 = position)
        Else
            atLastLine = (table.Rng.c2 = position)
        End If
        For index = 1 To fieldCount
            field = table(index)
            If direction = CESEnum_TabStyle.vertical Then
                ' The start moves only when strictly after position, the end when at or after it,
                ' so a field spanning the edit point grows. Example: r1 = 3, r2 = 8, position 5,
                ' offset 2 gives r1 = 3, r2 = 10; a field starting at 5 keeps r1 = 5 and its end
                ' grows.
                If field.Rng.r1 > position Then field.Rng.r1 += offset
                If field.Rng.r2 >= position Then field.Rng.r2 += offset
                If updateLinks Then
                    If field.BaseType = CESEnum_BaseType.cellLink OrElse field.BaseType = CESEnum_BaseType.cellPict Then
                        setClause = "r = r + " & offset
                        whereClause = "rtfId = " & field.fldId
                        ' Example: field 12, offset 2, position 5 gives "r = r + 2" with "rtfId =
                        ' 12 and r >= 5", or "r > 5" when atLastLine is True.
                        whereClause = whereClause & " and r >" & IIf(atLastLine, " ", "= ") & position
                    End If
                End If
            ElseIf direction = CESEnum_TabStyle.Horizontal Then
                If field.Rng.c1 > position Then field.Rng.c1 += offset
                If field.Rng.c2 >= position Then field.Rng.c2 += offset
                ' This clause is built whether or not updateLinks is set, but it is only executed
                ' in the updateLinks block below.
                If field.BaseType = CESEnum_BaseType.cellLink Or field.BaseType = CESEnum_BaseType.cellPict Then
                    setClause = "c = c + " & offset
                    whereClause = "rtfId = " & field.fldId
                    whereClause = whereClause & " and c >" & IIf(atLastLine, " ", "= ") & position
                End If
            End If
            If updateLinks Then
                If field.BaseType = CESEnum_BaseType.cellLink OrElse field.BaseType = CESEnum_BaseType.cellPict Then
                    sqlText = ""
                    If field.BaseType = CESEnum_BaseType.cellPict Then
                        sqlText = "update case_pic"
                    ElseIf field.BaseType = CESEnum_BaseType.cellLink Then
                        sqlText = "update case_link"
                    End If
                    ' Apostrophes in the case key are doubled so the key stays one SQL string
                    ' literal; offset and field id are concatenated as numbers.
                    sqlText = sqlText & " set " & setClause & " where kk = '" & Replace(_caseKey, "'", "''") & "' and " & whereClause
                    CaseDatabase.ExecSql(sqlText, Nothing, Nothing, False, Nothing)
                End If
            End If
        Next index

        ' The table's span in the shifted direction is copied from its first field, so the table
        ' range follows field 1 rather than the widest field.
        If direction = CESEnum_TabStyle.vertical And (table.Style = CESEnum_TabStyle.vertical Or table.Style = CESEnum_TabStyle.cross_v_h) Then
            table.Rng.r1 = table(1).Rng.r1
            table.Rng.r2 = table(1).Rng.r2
        ElseIf direction = CESEnum_TabStyle.Horizontal And (table.Style = CESEnum_TabStyle.Horizontal Or table.Style = CESEnum_TabStyle.cross_v_h) Then
            table.Rng.c1 = table(1).Rng.c1
            table.Rng.c2 = table(1).Rng.c2
        End If

        ' Record count is recomputed from the span, e.g. r1 = 4, r2 = 9 gives 6 records; tables of
        ' other styles keep their RecNum.
        If table.Style = CESEnum_TabStyle.vertical Then
            table.RecNum = table.Rng.r2 - table.Rng.r1 + 1
        ElseIf table.Style = CESEnum_TabStyle.Horizontal Then
            table.RecNum = table.Rng.c2 - table.Rng.c1 + 1
        End If
    End Sub

    ''' <summary>
    ''' Returns True when any field on the sheet overlaps the rectangle; the first overlapping field
    ''' sets field, table and style. A table passed in limits the search to tables with the same
    ''' LocalName. fullyInside starts True and is recomputed only for the first hit, so it stays
    ''' True when nothing is found.
    ''' </summary>
    Public Function FindField(ByVal sheetId As Integer, ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer, ByRef field As XlField, Optional ByRef style As CESEnum_TabStyle = 0, Optional ByRef table As XlTable = Nothing, Optional ByRef fullyInside As Boolean = False, Optional ByRef hasMerge As Boolean = False, Optional ByRef mergedFields As List(Of XlField) = Nothing) As Boolean
        Dim found As Boolean, fieldIndex As Integer, tableIndex As Integer, fieldCount As Integer, tableCount As Integer, current As XlTable, candidate As XlField
        found = False
        fullyInside = True
        tableCount = _tables.Count
        For tableIndex = 1 To tableCount
            current = _tables.Item(tableIndex)
            If table IsNot Nothing Then
                If current.LocalName <> table.LocalName Then
                    Continue For
                End If
            End If
            If (current.SheetId = sheetId) Then
                fieldCount = current.FieldNum
                For fieldIndex = 1 To fieldCount
                    candidate = current.Item(fieldIndex)
                    ' Rectangle intersection: the two overlap unless one lies wholly above, below,
                    ' left or right of the other.
                    If (row1 <= candidate.Rng.r2 And col1 <= candidate.Rng.c2 And row2 >= candidate.Rng.r1 And col2 >= candidate.Rng.c1) Then
                        If found = False Then
                            found = True
                            ' In a cross table the field's headMark picks the orientation reported
                            ' to the caller: 1 vertical, 2 horizontal, anything else the cross
                            ' style.
                            If current.Style = CESEnum_TabStyle.cross_v_h Then
                                If candidate.headMark = 1 Then      '1-纵向，2-横向
                                    style = CESEnum_TabStyle.vertical
                                ElseIf candidate.headMark = 2 Then
                                    style = CESEnum_TabStyle.Horizontal
                                Else
                                    style = CESEnum_TabStyle.cross_v_h
                                End If
                            Else
                                style = current.Style
                            End If
                            field = current(fieldIndex)
                            table = current
                            fullyInside = row1 >= candidate.Rng.r1 And col1 >= candidate.Rng.c1 And row2 <= candidate.Rng.r2 And col2 <= candidate.Rng.c2
                        Else
                            ' Exit For leaves only the field loop of the current table; later
                            ' tables are still scanned and each leaves at its first overlap in the
                            ' same way, so results come only from the first matching table.
                            If table.Equals(current) = False Then
                                Exit For    '不在同一个表中的最后退出搜寻过程
                            End If
                        End If
                        ' With a mergedFields list, every overlapping merged field of the matched
                        ' table is added, the first hit included; without a list the search
                        ' returns at the first merged field.
                        If candidate.isMerge Then
                            hasMerge = True
                            If mergedFields IsNot Nothing Then
                                mergedFields.Add(current(fieldIndex))
                            Else
                                Return found
                            End If
                        End If
                    End If
                Next fieldIndex
            End If
        Next tableIndex
        Return found
    End Function

    ''' <summary>
    ''' fieldId and fieldName keep their incoming values when no field overlaps.
    ''' </summary>
    Public Function FindField(ByVal sheetId As Integer, ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer, ByRef fieldId As Integer, ByRef fieldName As String) As Boolean     '公式解析过程，多符合条件返回第一单元定义的单元信息
        Dim found As Boolean, field As XlField
        field = Nothing
        found = FindField(sheetId, row1, col1, row2, col2, field)
        If field IsNot Nothing Then
            fieldId = field.fldId
            fieldName = field.FldName
        End If
        Return found
    End Function

    ''' <summary>
    ''' Reads CaseKey into _caseKey before anything else, so DropTables and the directory path use
    ''' the current case. A transaction is opened and committed here only when none was already
    ''' active, leaving an outer transaction to its owner.
    ''' </summary>
    Friend Sub ResetKkWorkbook()
        Dim inTransaction As Boolean, tableCount As Integer, tableNames As String, index As Integer
        Try
            _caseKey = CaseKey
            inTransaction = CaseDatabase.inTrans
            If inTransaction = False Then
                CaseDatabase.BeginTrans()
            End If
            ' Fixed case table names come first and each attached table's LocalName is appended,
            ' giving one comma list that DropTables splits.
            tableNames = "case_dd,case_dd_rf,case_dd_v,case_pic,case_link,case_Format"
            tableCount = _tables.Count()
            For index = 1 To tableCount
                tableNames = tableNames + "," + _tables.Item(index).LocalName
            Next index
            DropTables(tableNames)
            If inTransaction = False Then
                If CaseDatabase.inTrans Then
                    CaseDatabase.CommitTrans()
                End If
            End If
        Catch ex As Exception
            ' A failure while dropping is passed on to a caller that holds the transaction.
            ' Otherwise the transaction opened here is rolled back and the working directory is
            ' still deleted below.
            If inTransaction Then Throw
            CaseDatabase.RollbackTrans()
        End Try
        ' Runs after both success and a handled failure; any error while deleting the directory is
        ' ignored.
        If My.Computer.FileSystem.DirectoryExists(DBHelper.GetKKWkDir(AppState.ConnState, _caseKey)) Then
            Try
                My.Computer.FileSystem.DeleteDirectory(DBHelper.GetKKWkDir(AppState.ConnState, _caseKey), FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Calls DeleteTable once per name, each with a single parameter kk set to _caseKey; an empty
    ''' list returns before any parameter is built.
    ''' </summary>
    Private Sub DropTables(ByVal tableList As String)
        Dim tableNames() As String, parameters As cESParams, index As Integer
        If Len(tableList) = 0 Then Return
        parameters = New cESParams()
        parameters.SetText(0, "kk", _caseKey, False, False, Nothing)
        tableNames = Split(tableList, ",")
        For index = 0 To UBound(tableNames)
            CaseDatabase.DeleteTable(tableNames(index), parameters, Nothing, Nothing, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Public entry point that applies locks with the default prompt style.
    ''' </summary>
    Public Sub LockFieldList(ByVal fieldIds As String)
        ApplyFieldLocks(fieldIds)
    End Sub

    ''' <summary>
    ''' Recomputes the lock of every field in every table: listed ids are locked and all others
    ''' unlocked, so each call replaces earlier locks, and an empty list unlocks everything. Locked
    ''' fields not already hidden get CtlType -1, so hidden fields keep ctHide.
    ''' </summary>
    Private Sub ApplyFieldLocks(ByVal fieldIds As String, Optional ByVal promptStyle As CESEnum_SetPromptStyleType = 0)
        Dim locked As Boolean, tableIndex As Integer, fieldIndex As Integer, table As XlTable, tableCount As Integer
        If Len(fieldIds) > 0 Then
            ' Commas on both ends let the InStr test below match whole ids only, so "1" does not
            ' match "12".
            fieldIds = "," + fieldIds + ","
        End If
        tableCount = _tables.Count()
        For tableIndex = 1 To tableCount
            table = _tables.Item(tableIndex)
            For fieldIndex = 1 To table.FieldNum
                locked = False
                With table.Item(fieldIndex)
                    locked = InStr(fieldIds, "," + CStr(.fldId) + ",") > 0
                    .isLock = locked
                    CalcEngine.SetRngLocked(.sheetId, .Rng.r1, .Rng.r2, .Rng.c1, .Rng.c2, locked, table.Style = CESEnum_TabStyle.v_or_h, promptStyle)
                    If locked Then
                        If .CtlType <> CESxlEnum_ctlType.ctHide Then .CtlType = -1
                    End If
                End With
            Next fieldIndex
        Next tableIndex
    End Sub

    ''' <summary>
    ''' hideList is split as "tableId:fieldId,fieldId;tableId:..."; each field is marked hidden, its
    ''' range hidden, and its CtlType set to ctHide.
    ''' </summary>
    Private Sub HideFields(ByVal hideList As String)
        Dim groups() As String, parts() As String, fieldIds() As String, groupIndex As Integer, fieldIndex As Integer, mainTable As XlTable, table As XlTable, fieldKey As String, tableKey As String
        groups = Split(hideList, ";")
        For groupIndex = 0 To UBound(groups)
            parts = Split(groups(groupIndex), ":")
            tableKey = "T" + parts(0)
            mainTable = _tables.Item(tableKey)
            table = Nothing : fieldKey = ""
            fieldIds = Split(parts(1), ",")
            For fieldIndex = 0 To UBound(fieldIds)
                fieldKey = "F" + fieldIds(fieldIndex)
                ' When no table has key "T" + id, the field is looked up in the "_0" then "_1"
                ' part by FldsList, and "_2" is used when neither lists it.
                If mainTable Is Nothing Then
                    table = _tables.Item(tableKey + "_0")
                    If ItemExists(fieldKey, table.FldsList, ",") = False Then
                        table = _tables.Item(tableKey + "_1")
                        If ItemExists(fieldKey, table.FldsList, ",") = False Then
                            table = _tables.Item(tableKey + "_2")
                        End If
                    End If
                Else
                    table = mainTable
                End If
                With table.Item(fieldKey)
                    .isHidden = True
                    CalcEngine.SetRngHidden(.sheetId, .Rng.r1, .Rng.r2, .Rng.c1, .Rng.c2, table.Style = CESEnum_TabStyle.v_or_h, False)
                    .CtlType = CESxlEnum_ctlType.ctHide
                    If .BaseType = CESEnum_BaseType.cellPict Then
                        AppItemToList(fieldIds(fieldIndex), LastMessage, ",", False)
                    End If
                End With
            Next fieldIndex
        Next groupIndex
    End Sub

    ''' <summary>
    ''' Clears the cell values of every field whose id is not in the comma list keepIds; with an
    ''' empty list every field is cleared.
    ''' </summary>
    Private Sub ClearUnlistedFieldValues(ByVal keepIds As String)
        Dim table As XlTable, tableIndex As Integer, fieldIndex As Integer, fieldId As String
        fieldId = ""
        For tableIndex = 1 To _tables.Count()
            table = _tables.Item(tableIndex)
            For fieldIndex = 1 To table.FieldCount
                fieldId = table.Item(fieldIndex).fldId
                If ("," + keepIds + ",").Contains("," & fieldId & ",") = False Then
                    With table("F" + fieldId)
                        CalcEngine.ClearRngVal(.Rng.sheetIdx, .Rng.r1, .Rng.r2, .Rng.c1, .Rng.c2, False, False, True, "", False, False, True)
                    End With
                End If
            Next fieldIndex
        Next tableIndex
    End Sub

    ''' <summary>
    ''' Does nothing without lock sheets. On 2013 or later it skips a given sheet listed in
    ''' _exemptIds; on older versions it skips when the book is already flagged protected.
    ''' </summary>
    Friend Sub ProtectWorkbook(Optional ByVal sheetId As Integer = 0)
        Dim eventsDisabled As Boolean
        If Len(LockSheetIds) = 0 Then Exit Sub
        If CalcEngine.IsEqualOrGreaterExcel2013 Then       '由于2013版时工作簿状态全部锁定或全部不锁定，所以只需要在sheet没有锁定是才需要去锁定
            If sheetId > 0 Then
                If ItemExists(sheetId, _exemptIds, ",") Then
                    Exit Sub
                End If
            End If
        Else
            If _bookProtected Then
                Exit Sub
            End If
        End If
        eventsDisabled = False
        Try
            ' Events are re-enabled in Finally only when DisableEvents returned True, and a failed
            ' ProtectBook is swallowed, leaving _bookProtected False.
            eventsDisabled = DisableEvents()

            CalcEngine.ProtectBook(LockSheetIds, _tempProperties.ProtectPwd, _tempProperties.SelLockedCell, _tempProperties.SetFormat, Me.CurrentBook, _exemptIds)
            If CalcEngine.IsEqualOrGreaterExcel2013 = False Then
                _bookProtected = True
            End If
        Catch ex As Exception

        Finally
            If eventsDisabled Then
                EnableEvents()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without unprotecting when there are no lock sheets. On 2013 or later with an
    ''' empty exemption list it only unprotects the structure when asked; otherwise it clears
    ''' _exemptIds and calls UnProtectBook.
    ''' </summary>
    Friend Function UnprotectWorkbook(Optional ByVal includeStructure As Boolean = False) As Boolean
        If Len(LockSheetIds) = 0 Then Return False
        If CalcEngine.IsEqualOrGreaterExcel2013 Then
            If String.IsNullOrEmpty(_exemptIds) Then
                If includeStructure Then
                    CalcEngine.UnProtectBookStructure(Me._tempProperties.ProtectPwd, Me.CurrentBook)
                End If
                Return False
            End If
            _exemptIds = ""
        Else
            ' On older versions the flag is cleared before UnProtectBook runs, whatever that call
            ' returns.
            If _bookProtected = False Then Return False
            _bookProtected = False    '标识工作簿未锁定
        End If
        Return CalcEngine.UnProtectBook(LockSheetIds, _tempProperties.ProtectPwd, Me.CurrentBook, includeStructure)
    End Function

    ''' <summary>
    ''' These four wrappers return CalcEngine's result; ProtectWorkbook uses the DisableEvents
    ''' result to decide whether to re-enable events.
    ''' </summary>
    Friend Function EnableEvents() As Boolean
        Dim result As Boolean
        result = CalcEngine.EnableEvent(True)
        Return result
    End Function

    Friend Function DisableEvents() As Boolean
        Dim result As Boolean
        result = CalcEngine.EnableEvent(False)
        Return result
    End Function

    Friend Function EnableScreenRefresh() As Boolean
        Dim result As Boolean
        result = CalcEngine.screenRefresh(True)
        Return result
    End Function

    Friend Function DisableScreenRefresh() As Boolean
        Dim result As Boolean
        result = CalcEngine.screenRefresh(False)
        Return result
    End Function

    ''' <summary>
    ''' fieldList holds items "tableKey.fieldId" split by commas; the first id for a key creates its
    ''' entry and later ids for that key go through AppItemToList on the existing list.
    ''' </summary>
    Private Sub BuildTableFieldMap(ByRef map As Dictionary(Of String, String), ByVal fieldList As String)
        Dim items() As String, parts() As String, index As Integer, fieldId As String, existing As String, tableKey As String
        items = Split(fieldList, ",")
        For index = 0 To UBound(items)
            parts = Split(items(index), ".")
            tableKey = parts(0)
            fieldId = parts(1)
            If map.ContainsKey(tableKey) Then
                existing = map.Item(tableKey)
                AppItemToList(fieldId, existing, ",", False)
                map.Item(tableKey) = existing
            Else
                map.Add(tableKey, fieldId)
            End If
        Next index
    End Sub

    ''' <summary>
    ''' Reads the requested cells of one field into a CellUpdate; a field id already in processedIds
    ''' is skipped, and a Nothing set turns this check off.
    ''' </summary>
    Private Sub CollectFieldValues(ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer, ByVal field As XlField, ByVal table As XlTable, ByRef processedIds As HashSet(Of Integer))
        Dim cellRange As CellRange, values As Object, singleValue As Object(,), index As Integer, columnValues As Object, columnArray As Object(,), rowCount As Integer, rowValues As Object,
            crossValues As Object, rowArray As Object(,), colCount As Integer, crossRows As Integer, crossCols As Integer, crossArray As Object(,), colIndex As Integer, rowIndex As Integer,
            cellCount As Integer, position As Object
        If processedIds IsNot Nothing Then
            If processedIds.Contains(field.fldId) Then Return  '相同的单元只处理一次就可以了，多次处理会导致不必要的空间占用
        End If

        If processedIds IsNot Nothing Then
            processedIds.Add(field.fldId)       '记录已经处理过的字段，防止重复处理
        End If

        cellRange = New CellRange
        ' A single cell, or any range in a v_or_h table, gives a 1x1 array holding only the value
        ' of the top-left cell.
        If table.Style = CESEnum_TabStyle.v_or_h OrElse (row1 = row2 AndAlso col1 = col2) Then
            cellRange.SetRng(row1, col1, row2, col2, table.SheetId)
            singleValue = New Object(0, 0) {}      '单元内容
            singleValue(0, 0) = CalcEngine.getValue2(cellRange.sheetIdx, cellRange.r1, cellRange.c1)
            values = singleValue
        ElseIf table.Style = CESEnum_TabStyle.vertical OrElse (table.Style = CESEnum_TabStyle.cross_v_h AndAlso field.headMark = 1) Then  '纵股
            ' Vertical: the requested rows across the field's own columns; the result row 0 holds
            ' 1-based record numbers and row 1 the first-column values. Example: r1 = 10, row1 =
            ' 12, two rows gives record numbers 3 and 4.
            cellRange.SetRng(row1, field.Rng.c1, row2, field.Rng.c2, table.SheetId)
            columnValues = CalcEngine.getValue2(cellRange.sheetIdx, cellRange.r1, cellRange.c1, cellRange.r2, cellRange.c2)
            rowCount = columnValues.GetLength(0)
            columnArray = New Object(1, rowCount - 1) {}
            For index = 0 To rowCount - 1
                columnArray(0, index) = row1 - field.Rng.r1 + index + 1
                columnArray(1, index) = columnValues(index + 1, 1)
            Next index
            values = columnArray
        ElseIf table.Style = CESEnum_TabStyle.Horizontal OrElse (table.Style = CESEnum_TabStyle.cross_v_h AndAlso field.headMark = 2) Then  '横股
            ' Horizontal mirrors the vertical case: record numbers come from columns and values
            ' from the field's first row.
            cellRange.SetRng(field.Rng.r1, col1, field.Rng.r2, col2, table.SheetId)
            rowValues = CalcEngine.getValue2(cellRange.sheetIdx, cellRange.r1, cellRange.c1, cellRange.r2, cellRange.c2)
            colCount = rowValues.GetLength(1)
            rowArray = New Object(1, colCount - 1) {}
            For colIndex = 0 To colCount - 1
                rowArray(0, colIndex) = col1 - field.Rng.c1 + colIndex + 1
                rowArray(1, colIndex) = rowValues(1, colIndex + 1)
            Next colIndex
            values = rowArray
        ElseIf table.Style = CESEnum_TabStyle.cross_v_h Then    '纵横断点情况
            cellRange.SetRng(row1, col1, row2, col2, table.SheetId)
            crossValues = CalcEngine.getValue2(cellRange.sheetIdx, cellRange.r1, cellRange.c1, cellRange.r2, cellRange.c2)
            crossRows = crossValues.GetLength(0)
            crossCols = crossValues.GetLength(1)
            cellCount = crossRows * crossCols
            crossArray = New Object(2, cellCount - 1) {}
            position = 0
            For rowIndex = 0 To crossRows - 1
                For colIndex = 0 To crossCols - 1
                    crossArray(0, position) = row1 - field.Rng.r1 + rowIndex + 1
                    crossArray(1, position) = col1 - field.Rng.c1 + colIndex + 1
                    crossArray(2, position) = crossValues(rowIndex + 1, colIndex + 1)
                    position += 1
                Next colIndex
            Next rowIndex
            values = crossArray
        End If

        Dim update As New CellUpdate()
        update.Operation = UpdateOperation.UpdVal
        update.Range = cellRange
        update.Val = CType(values, Object(,))
        update.BaseKind = field.BaseType
        update.TableStyle = table.Style
        update.FieldId = field.fldId
        ' The lock flag comes from IgnoreCellLock or the lock state of the top-left cell of the
        ' range.
        update.Lock = IgnoreCellLock OrElse CalcEngine.GetCellLock(cellRange.sheetIdx, cellRange.r1, cellRange.c1)
        _pendingUpdates.Add(update)
    End Sub

#End Region


End Class
#End If
