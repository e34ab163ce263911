' Moves a case's stored values between the case database and the workbook's cells, with every
' query scoped by the case key _caseKey. ShowData first calls ReconcileRecordCounts, which inserts
' sheet rows or columns where the database holds more records than a row or column table shows. It
' then sends each table to a writer chosen by its style: cell tables to PopulateFieldValues,
' row-down and column-right tables to WriteRows or FillTableRange, and cross tables to
' FillTableValues. ShowDataOnFields does the same dispatch for a "table:field;..." list and wraps
' the work in disabling and restoring screen refresh, events and protection. PopulateFieldValues
' passes image, barcode and url fields to SaveCellPath, which keeps their case_pic or case_link
' rows at the cell positions; RemapLinkRows moves those rows to new record positions.
' SaveFieldCells writes a field's non-empty sheet values back into xlCell.
Imports CLDBCommon

Partial Class AttachmentManager
    Inherits BookBase
#Region "DataRow"

    ''' <summary>
    ''' 保存字段单元格的值到xlCell
    ''' </summary>
    ''' <remarks></remarks>

    Private Sub SaveFieldCells(ByRef field As XlField, ByVal db As IDBAccessor,
                    Optional ByVal useRange As Boolean = False, Optional ByRef newRange As CellRange = Nothing,
                    Optional style As CESEnum_TabStyle = CESEnum_TabStyle.cet_UnDefined)
        Dim insertParams As cESParams
        Dim values(,) As Object
        'clear content first
        Dim deleteParams As cESParams
        Dim i As Integer
        Dim firstCol As Integer
        Dim lastCol As Integer
        Dim firstRow As Integer
        Dim lastRow As Integer
        Dim j As Integer
        Dim rowCount As Integer
        Dim colCount As Integer
        Dim targetRange As CellRange
        Dim sql As String
        ' The field's old xlCell rows for this case are deleted first, so a cell emptied since the
        ' last save leaves no stale row behind.
        sql = "delete from xlCell where kk=? and fldId=?"
        deleteParams = New cESParams
        deleteParams.SetText(0, "kk", Me._caseKey, False, False, Nothing)
        deleteParams.SetText(1, "fldId", field.fldId, False, False, Nothing)
        db.ExecSql(sql, deleteParams, Nothing, False, Nothing)
        '读取字段的值,在RangeCell中读取
        firstRow = field.Rng.r1
        firstCol = field.Rng.c1
        lastRow = field.Rng.r2
        lastCol = field.Rng.c2
        If useRange Then
            If style = CESEnum_TabStyle.cet_RCDown Then
                firstRow = newRange.r1
                lastRow = newRange.r2
            ElseIf style = CESEnum_TabStyle.cet_CCRight Then
                firstCol = newRange.c1
                lastCol = newRange.c2
            ElseIf style = CESEnum_TabStyle.cet_RCCross Then
                firstRow = newRange.r1
                lastRow = newRange.r2
                firstCol = newRange.c1
                lastCol = newRange.c2
            End If
            ' SetRng works on the clone, so field.Rng itself stays unchanged.
            targetRange = field.Rng.Clone
            targetRange.SetRng(firstRow, firstCol, lastRow, lastCol, -1)
        Else
            targetRange = field.Rng
        End If
        ' The loops below read the returned array as 1-based in both dimensions.
        values = Me.GetRangeValue(targetRange, False, True, "")
        sql = "insert into xlCell(kk,sheetId,fldId,r,c,vx)"
        sql = sql + " values (?,?,?,?,?,?)"
        ' A single parameter object serves every insert; each SetText or SetInt call overwrites
        ' its slot 0 to 5 before ExecSql.
        insertParams = New cESParams
        rowCount = UBound(values, 1)
        colCount = UBound(values, 2)

        For i = 1 To rowCount
            For j = 1 To colCount
                ' Empty cells get no row, so a missing xlCell row stands for an empty cell.
                If values(i, j) <> "" Then
                    insertParams.SetText(0, "kk", Me._caseKey, False, False, Nothing)
                    insertParams.SetInt(1, "sheetId", field.sheetId, False, Nothing)
                    insertParams.SetInt(2, "fldId", field.fldId, False, Nothing)
                    ' Turns array indexes back into sheet coordinates. With firstRow 5, array row
                    ' 1 is stored as r=5 and array row 3 as r=7; columns work the same way through
                    ' firstCol.
                    insertParams.SetInt(3, "r", i + firstRow - 1, False, Nothing)
                    insertParams.SetInt(4, "c", j + firstCol - 1, False, Nothing)
                    insertParams.SetText(5, "vx", values(i, j), False, False, Nothing)
                    db.ExecSql(sql, insertParams, Nothing, False, Nothing)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' hands out barcode triggers to the listed fields.
    ''' </summary>
    ''' <param name="triggerList">tableName:field1,field2,...;...</param>
    ''' <remarks></remarks>
    Private Sub GetTriggerBarcodeOnFields(ByVal triggerList As String, ByRef rules As Dictionary(Of String, String), ByRef ruleText As String)

        Dim fieldNames() As String
        Dim items() As String
        Dim localRules As Dictionary(Of String, String)
        Dim i As Integer
        Dim j As Integer
        Dim table As XlTable
        Dim rtTable As ESRtTable
        Dim localText As String
        Try
            ' Fresh local collections take the first pair of GetTriggerObjs outputs and are
            ' dropped on return. The caller's rules and ruleText sit in the slots where
            ' GetTriggerRulesOnFields passes its barcode outputs.
            localRules = New Dictionary(Of String, String)
            localText = ""
            ' For a list such as "orders:qty,price;items:code" the items are "orders:qty,price"
            ' and "items:code". The part before ':' names the table and the part after is a
            ' comma-separated field list.
            items = Split(triggerList, ";")
            For i = 0 To UBound(items)
                ' Names are resolved through bln to get runtime Ids. The table is then looked up
                ' in _tables under "T" & Id, and each field under "F" & its runtime field Id.
                rtTable = bln.Item(Split(items(i), ":")(0))
                table = Me._tables.Item("T" & rtTable.Id)

                fieldNames = Split(Split(items(i), ":")(1), ",")
                For j = 0 To UBound(fieldNames)
                    Me.GetTriggerObjs(table.LocalName, table.Item("F" & rtTable.Fields.Item(fieldNames(j)).Id), localRules, localText, rules, ruleText, "")  'for localrecord filling. 
                Next j

            Next i
        Catch exp As Exception
            ' Any failure, such as an item without ':' or an unknown name, ends the whole loop. It
            ' is reported through ErrorControl, and items handled before it keep their effects.
            ErrorControl.AssignErr(ErrorReporter, Err.Number, Err.Description, "GetTriggerBarcodeOnFlds")
        End Try
    End Sub
    ''' <summary>
    ''' handout trigger rules to the listed fields. 
    ''' </summary>
    ''' <param name="triggerList">tableName:field1,field2,...;...</param>
    ''' <remarks></remarks>
    Private Sub GetTriggerRulesOnFields(ByVal triggerList As String, ByRef rules As Dictionary(Of String, String), ByRef ruleText As String,
                    ByRef barcodeRules As Dictionary(Of String, String), ByRef barcodeText As String)

        Dim fieldNames() As String
        Dim items() As String
        Dim i As Integer
        Dim j As Integer
        Dim table As XlTable
        ' An error jumps to L1, which reports it and resumes at L0 to leave the sub, so the items
        ' after the failing one are skipped.
        On Error GoTo L1

        items = Split(triggerList, ";")
        For i = 0 To UBound(items)
            ' Unlike the barcode variant, this list uses the _tables keys and field names
            ' directly, with no runtime Id mapping.
            table = Me._tables.Item(Split(items(i), ":")(0))

            fieldNames = Split(Split(items(i), ":")(1), ",")
            For j = 0 To UBound(fieldNames)
                Me.GetTriggerObjs(table.LocalName, table(fieldNames(j)), rules, ruleText, barcodeRules, barcodeText, "")
            Next j

        Next i
L0:
        Exit Sub
L1:
        ErrorControl.AssignErr(ErrorReporter, Err.Number, Err.Description, "GetTriggerRulesOnFlds")
        Resume L0
    End Sub


    ''' <summary>
    ''' Refreshes only the listed fields. fieldList holds "table:field" pairs separated by ";", and
    ''' each pair is routed to a writer by the table's style.
    ''' </summary>
    Friend Sub ShowDataOnFields(ByVal fieldList As String, Optional ByVal isFilling As Boolean = True,
                   Optional ByRef refreshAll As Boolean = False,
                   Optional ByVal collect As Boolean = False)
        On Error GoTo L1
        Dim items() As String
        Dim wasProtected As Boolean = False
        'prepare refresh interface

        Dim screenDisabled As Boolean = Me.DisableScreenRefresh()
        ' Both helpers return whether they changed the state. The cleanup at L0 therefore restores
        ' only what this call disabled and leaves an outer caller's settings as they were.
        Dim eventsDisabled As Boolean = Me.DisableEvents()
        ' The workbook is unprotected only when not filling. wasProtected records whether
        ' protection must be put back at the end.
        If Not isFilling Then
            wasProtected = Me.UnprotectWorkbook(False)
        End If
        'refresh
        items = Split(fieldList, ";")
        Dim table As XlTable = Nothing
        Dim fieldName As String
        Dim i As Integer
        For i = 0 To UBound(items)
            table = Me._tables.Item(Split(items(i), ":")(0))
            fieldName = Split(items(i), ":")(1)
            ' When the name is not a key by itself, the table is looked for as parts suffixed _0,
            ' _1 and _2. The first of _0 and _1 whose FldsList contains the field is used,
            ' otherwise _2 without a check. For example, "sales:qty" with qty only in sales_1
            ' resolves to sales_1.
            If table Is Nothing Then
                table = Me._tables.Item(Split(items(i), ":")(0) & "_" & "0")
                If Not PubFunc.ItemExists(fieldName, table.FldsList, ",") Then
                    table = Me._tables.Item(Split(items(i), ":")(0) & "_" & "1")
                    If Not PubFunc.ItemExists(fieldName, table.FldsList, ",") Then
                        table = Me._tables.Item(Split(items(i), ":")(0) & "_" & "2")
                    End If
                End If
            End If
            ' Cell tables always go to PopulateFieldValues, even when refreshAll is set.
            ' refreshAll only reroutes the other styles through FillTableValues with its fourth
            ' argument True.
            If table.Style = CESEnum_TabStyle.cet_Cell Then
                Me.PopulateFieldValues(table, isFilling, fieldName,,,,,, collect)

            ElseIf refreshAll Then
                'refresh all cell ,not only field and it's formula . the locked statis is very important .
                Me.FillTableValues(table, isFilling, fieldName, True, "", "", False, False, False, False)
            ElseIf table.Style = CESEnum_TabStyle.cet_RCDown OrElse
                table.Style = CESEnum_TabStyle.cet_CCRight Then

                ' Row-down and column-right tables are rewritten by WriteRows starting at position
                ' 1 for the one field.
                Me.WriteRows(table, isFilling, fieldName, "", 1, "", 0, "", False, False, False, False, False, False, collect)
            Else
                Me.FillTableValues(table, isFilling, fieldName, False, "", "", False, False, False, collect)
            End If
        Next i
L0:
        ' Resume Next during cleanup lets a failure in restoring one setting still allow the
        ' others to be restored.
        On Error Resume Next
        If Not isFilling Then
            If wasProtected Then
                Me.ProtectWorkbook(0)
            End If
        End If
        If eventsDisabled Then
            Me.EnableEvents()
        End If
        If screenDisabled Then
            Me.EnableScreenRefresh()
        End If
        Exit Sub
L1:
        ' After reporting, control resumes at L0 so protection, events and screen refresh are
        ' restored even on error.
        ErrorControl.AssignErr(ErrorReporter, Err.Number, Err.Description, "showDataOnFlds")
        Resume L0
    End Sub
    ''' <summary>
    ''' showData
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ShowData()
        Dim screenDisabled As Boolean = False
        Try
            ' Screen refresh is switched off only when CalcEngine.IsEqualOrGreaterExcel2013 is
            ' false; the Finally block re-enables it only in that case.
            If Not CalcEngine.IsEqualOrGreaterExcel2013 Then
                screenDisabled = Me.DisableScreenRefresh()

            End If
            ' Runs before any writing, so row and column tables already have sheet space for
            ' records beyond table.RecNum when their data is filled in.
            Me.ReconcileRecordCounts(False)
            Dim i As Integer
            Dim count As Integer
            Dim key As String
            count = Me._tables.Count()
            ' _tables is indexed from 1 here.
            For i = 1 To count
                Dim table As XlTable
                table = Me._tables.Item(i)
                If table.Style = CESEnum_TabStyle.cet_Cell Then
                    'fills means,normal filling/application filling
                    Me.PopulateFieldValues(table, True)
                ElseIf Not table.Style = CESEnum_TabStyle.cet_RCCross Then
                    ' When HostName is set and PendingTableValues has entries, a table is filled
                    ' only from the pending entry keyed by its LocalName. A table without an entry
                    ' is then left unwritten. With no host name or no pending values, WriteRows
                    ' fills the table.
                    If Not String.IsNullOrEmpty(AppState.HostName) Then

                        If Not Me.PendingTableValues Is Nothing AndAlso Me.PendingTableValues.Count > 0 Then
                            For Each key In Me.PendingTableValues.Keys
                                If key = table.LocalName Then
                                    Me.FillTableRange(key, Me.PendingTableValues(key))
                                End If
                            Next
                        Else
                            'rows,columns's field value need to be fill,when field is not editable .
                            Me.WriteRows(table, True, "", "", 1, "", 0, "", False, False, False, False, False, False, False)
                        End If
                    Else
                        'rows,columns's field value need to be fill,when field is not editable .
                        Me.WriteRows(table, True, "", "", 1, "", 0, "", False, False, False, False, False, False, False)
                    End If
                Else
                    ' This branch takes only cross tables, which are written by FillTableValues.
                    Me.FillTableValues(table, True, "", False, "", "", False, False, False, False)
                End If
            Next i


        Catch ex As Exception
            ' The first exception is shown to the user and the remaining tables are skipped;
            ' Finally still restores screen refresh.
            ErrorControl.EchoError(ex, Err.Number, "ShowData", AppInstance.ExcelAppHwnd)

        Finally
            If screenDisabled Then
                Me.EnableScreenRefresh()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites only the system link fields of cell tables, under the same screen-refresh handling
    ''' as ShowData.
    ''' </summary>
    Friend Sub ShowSysData()
        Dim screenDisabled As Boolean = False
        Try
            If Not CalcEngine.IsEqualOrGreaterExcel2013 Then
                screenDisabled = Me.DisableScreenRefresh()
            End If


            Dim i As Integer
            Dim count As Integer
            Dim table As XlTable
            count = Me._tables.Count()
            For i = 1 To count
                table = Me._tables.Item(i)
                If table.Style = CESEnum_TabStyle.cet_Cell Then
                    Me.PopulateSystemFields(table)
                End If
            Next i
        Catch ex As Exception
            ErrorControl.EchoError(ex, Err.Number, "ShowSysData", AppInstance.ExcelAppHwnd)

        Finally
            If screenDisabled Then
                Me.EnableScreenRefresh()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' insert rows where the database holds more records than the sheet shows.
    ''' </summary>
    ''' <param name="shiftOnly">only shift the tables on the sheet</param>
    ''' <remarks></remarks>
    Private Sub ReconcileRecordCounts(Optional ByVal shiftOnly As Boolean = False)
        Dim i As Integer
        Dim diff As Integer
        Dim lastPos As Integer
        Dim tableCount As Integer
        Dim recordCount As Integer
        Dim params As cESParams
        Dim sql As String
        Dim rs As IESRecordset = Nothing
        tableCount = Me._tables.Count()
        params = New cESParams
        ' One parameter object holding the case key serves every count query in the loop.
        params.SetText(0, "kk", Me._caseKey, False, False, Nothing)
        For i = 1 To tableCount
            Dim table As XlTable
            table = Me._tables.Item(i)
            If table.Style = CESEnum_TabStyle.cet_CCRight Or
               table.Style = CESEnum_TabStyle.cet_RCDown Then

                sql = "select count(*) as num from " & table.LocalName & " where kk=? "
                rs = CaseDatabase.ExecQuery(sql, params, Nothing)
                Using rs
                    recordCount = rs.fields(0)
                End Using
                ' diff is how many more records the database holds than the sheet shows. For
                ' example, 12 stored records with RecNum 10 give diff 2, added after lastPos. A
                ' zero or negative diff leaves the table unchanged, so the sheet is never shrunk
                ' here.
                diff = recordCount - table.RecNum

                If diff > 0 Then
                    ' lastPos is the table's last row for row-down tables and its last column for
                    ' column-right tables.
                    lastPos = IIf(table.Style = CESEnum_TabStyle.cet_RCDown, table.Rng.r2, table.Rng.c2)
                    ' With shiftOnly, ShiftTablesOnSheet gets the same style, sheet, position and
                    ' count instead of InsertRows.
                    If shiftOnly Then
                        Me.ShiftTablesOnSheet(table.Style, table.SheetId, lastPos, diff, True)
                    Else
                        ' When InsertRows returns False, the tables after this one are not
                        ' reconciled.
                        If Not Me.InsertRows(table.Style, table.SheetId, lastPos, diff, table, 0, True, False, False, False, True) Then
                            Exit For
                        End If
                    End If
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' use 'view' sql to refresh user-defined fields
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PopulateFieldValues(ByRef table As XlTable,
                    Optional ByVal isFilling As Boolean = False, Optional ByVal fieldList As String = "",
                    Optional ByVal filterFields As String = "", Optional ByVal markFields As String = "",
                    Optional ByVal onlyFiltered As Boolean = False, Optional ByVal keepFormat As Boolean = False,
                    Optional ByVal flagUnmarked As Boolean = False,
                    Optional ByVal collect As Boolean = False)
        Dim params As cESParams
        Dim i As Integer
        Dim rs As IESRecordset
        Dim formulaFlag As Boolean
        Dim isActive As Boolean
        Dim isMarked As Boolean
        Dim isFiltered As Boolean
        Dim field As XlField
        Dim value As Object
        Dim fieldName As String

        Dim unmarkedFlag As Boolean

        params = New cESParams
        params.SetText(0, "kk", Me._caseKey, False, False, Nothing)

        ' Reads the case's row from "T" & TabId, limited to fieldList when one is given and
        ' otherwise covering all of FldsList. Only the first record is used, since there is no
        ' MoveNext.
        rs = CaseDatabase.SelectTable("T" & table.TabId,
                                           IIf(Len(fieldList) > 0, fieldList, table.FldsList),
                                           params, Nothing, Nothing, Nothing, Nothing)
        Using rs
            ' With no stored record for the case, no cell is written.
            If rs.eof = True Then
                GoTo L2
            End If
            For i = 0 To rs.fieldCount - 1
                fieldName = rs.fieldName(i)
                field = table(fieldName)
                ' Columns without a matching field, or whose field Status is off, are skipped.
                isActive = Not field Is Nothing
                If isActive Then
                    isActive = field.Status
                End If
                If isActive Then
                    ' isFiltered is later passed to setRngVal_1. With onlyFiltered, fields not
                    ' named in filterFields are skipped entirely.
                    isFiltered = Me.ContainsDelimitedItem(fieldName, filterFields, ",")
                    If Not isFiltered Then
                        If onlyFiltered Then
                            Continue For
                        End If
                    End If
                    isMarked = False
                    If Len(markFields) > 0 Then
                        isMarked = Me.ContainsDelimitedItem(fieldName, markFields, ",")
                    End If
                    value = rs.fields(i, "")

                    ' A non-empty value of a field for which IsFieldMarked is true is shown as the
                    ' literal text "Base64Code" instead of the stored content.
                    If Me.IsFieldMarked(field.fldId) AndAlso value <> "" Then '从本地或者加载本地数据时
                        value = "Base64Code"
                    End If


                    ' Plain fields jump to L1. Image, barcode and url fields first align their
                    ' stored path rows through SaveCellPath, and images also have rule-filled
                    ' content in their range cleared.
                    If field.BaseType <> CESEnum_BaseType.cbt_Image AndAlso field.BaseType <> CESEnum_BaseType.cbt_Barcode AndAlso Not field.isUrl Then
                        GoTo L1
                    End If

                    If field.BaseType = CESEnum_BaseType.cbt_Image Then
                        Me.ClearRuleFillValues(Nothing, field.Rng, False, True, True, False, False, False)
                    End If
                    ' CStr(value) is an expression, so any change SaveCellPath makes to its
                    ' linkName argument does not reach value.
                    Me.SaveCellPath(table, field, CStr(value))
L1:
                    If field.FldSpecial Then

                        Me.SaveFieldPosition(table, field, 0, 0)
                    End If
                    ' When filling, a Nothing value leaves the cell untouched; when not filling,
                    ' it is still written.
                    If IsNothing(value) AndAlso isFilling Then
                        'pass
                    Else
                        If isFilling Then
                            ' Formulas are kept unless LockFormula is on and the matching setting
                            ' is set: CalculationFormula when IsReadOnly, otherwise
                            ' CalculationFormulaUpd.
                            formulaFlag = Not (Me._tempProperties.LockFormula AndAlso
                                     IIf(IsReadOnly, Me._tempProperties.CalculationFormula,
                                             Me._tempProperties.CalculationFormulaUpd))
                        Else
                            formulaFlag = False
                        End If

                        ' Computed from the markFields result before isMarked is overwritten
                        ' below.
                        unmarkedFlag = flagUnmarked AndAlso Not isMarked

                        ' And binds tighter than Or, so this is ((isFilling Or linkEdit) And
                        ' isMarked) Or locType <> LocBase, and every non-LocBase field is marked.
                        ' For example, a LocBase field not in markFields gives False, and the same
                        ' field in markFields while filling gives True.
                        isMarked = (isFilling Or field.LinkType = Enum_LinkType.linkEdit) And isMarked Or Not field.locType = CESEnum_LocType.LocBase
                        ' Only the top-left cell of the field's range is written.
                        CalcEngine.setRngVal_1(value, table.SheetId, field.Rng.r1, field.Rng.c1,
                                     field.BaseType, formulaFlag, isFiltered, isMarked, keepFormat, unmarkedFlag)


                        ' With collect, that single cell is also handed to CollectFieldValues.
                        If collect Then
                            Me.CollectFieldValues(field.Rng.r1, field.Rng.c1, field.Rng.r1, field.Rng.c1,
                                   field, table, Nothing)
                        End If

                    End If
                End If
            Next i
L2:
        End Using

    End Sub
    ''' <summary>
    ''' excell's view.reffress sysfieldval
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PopulateSystemFields(ByRef table As XlTable)
        Dim i As Integer
        Dim params As cESParams
        Dim rs As IESRecordset
        Dim isActive As Boolean
        Dim field As XlField
        Dim value As Object
        Dim fieldName As String

        params = New cESParams
        params.SetText(0, "kk", Me._caseKey, False, False, Nothing)

        ' Reads all of FldsList for the case, but only active fields of type stfSysLinkFld are
        ' written. They are written with formula flag False and marked True.
        rs = CaseDatabase.SelectTable("T" & table.TabId, table.FldsList, params, Nothing, Nothing, Nothing, Nothing)
        Using rs
            If rs.eof Then
                GoTo L1
            End If
            For i = 0 To rs.fieldCount - 1

                fieldName = rs.fieldName(i)
                field = table.Item(fieldName)
                If field Is Nothing Then
                    Continue For
                End If
                isActive = field.Status
                If isActive Then
                    If field.StdType = CESEnum_StdType.stfSysLinkFld Then
                        value = rs.fields(i, "")

                        ' A Nothing value leaves the cell unchanged.
                        If Not IsNothing(value) Then
                            CalcEngine.setRngVal_1(value, table.SheetId, field.Rng.r1, field.Rng.c1,
                                         field.BaseType, False, False, True, False, False)

                        End If

                    End If
                End If
            Next i
L1:
        End Using

    End Sub

    ''' <summary>
    ''' moves the link or picture rows of a field to the new positions of its records.
    ''' </summary>
    ''' <param name="table">excelcell table</param>
    ''' <param name="field">the field whose rows are moved</param>
    ''' <param name="sequences">row 0 holds each record's former sequence</param>
    ''' <remarks></remarks>
    Private Sub RemapLinkRows(ByVal table As XlTable, ByVal field As XlField, ByVal sequences(,) As Object, ByVal recordCount As Integer)
        Dim newCol As Integer
        Dim newRow As Integer
        Dim i As Integer
        Dim positions As Dictionary(Of String, String)
        Dim rs As IESRecordset
        Dim tableName As String
        Dim key As String
        Dim params As cESParams

        Dim sql As String
        Dim sequence As Integer
        ' Image rows are kept in case_pic and every other type in case_link.
        tableName = IIf(field.BaseType = CESEnum_BaseType.cbt_Image, "case_pic", "case_link")
        params = New cESParams
        params.SetText(0, "kk", Me._caseKey, False, False, Nothing)
        sql = "select  _ROWID_ as rowId,r,c,path from  " _
                 + tableName + " where kk = ?" +
                 " and rtfId = " + CStr(field.fldId) + " "
        rs = CaseDatabase.ExecQuery(sql, params, Nothing)
        positions = New Dictionary(Of String, String)
        Try
        ' Maps "r_c" to the row id, in the same key format as the lookup below. A duplicate
        ' position would make Add throw, and Finally still closes the recordset.
        Do Until rs.eof
            positions.Add(
                CStr(rs.fields("r") &
                "_" & rs.fields("c")), CStr(rs.fields("rowId")))

            rs.MoveNext()
        Loop

        Finally
        rs.Close()
        End Try
        ' sequences(0, i) is the former 1-based sequence of the record now at 0-based position i.
        ' For a row-down field at r1=4, the record at i=2 that had sequence 1 is found under key
        ' "4_c" and moved to row 6.
        For i = 0 To UBound(sequences, 2)
            newRow = field.Rng.r1
            newCol = field.Rng.c1
            sequence = sequences(0, i)
            key = ""
            ' For other styles the key stays "", which never matches because every stored key
            ' contains "_", so nothing is updated.
            If table.Style = CESEnum_TabStyle.cet_RCDown Then
                newRow = newRow + i
                key = (field.Rng.r1 + sequence - 1).ToString & "_" & newCol
            ElseIf table.Style = CESEnum_TabStyle.cet_CCRight Then
                newCol = newCol + i
                key = newRow & "_" & (field.Rng.c1 + sequence - 1).ToString
            End If

            If positions.ContainsKey(key) Then
                ' The moved row is also set back to state 1.
                sql = "update " & tableName & " set r=" & newRow & " ,c=" & newCol & ", state=1 where kk=?" &
                    " and rtfId=" & CStr(field.fldId) & " and rowId = " & positions(key)
                CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)

            End If

        Next i
    End Sub

    ''' <summary>
    ''' moves the stored link or picture row of a field cell to its position, or stores a new url link.
    ''' </summary>
    ''' <param name="table">clsxlTable(ByRef,reference)</param>
    ''' <param name="field">clsxlField(ByRef,reference)</param>
    ''' <param name="linkName">the cell's link name; cleared for images without a stored row</param>
    ''' <param name="seq">default 0</param>
    ''' <param name="colSeq">default 0</param>
    ''' <param name="path">the stored path</param>
    ''' <remarks></remarks>
    Private Sub SaveCellPath(ByRef table As XlTable, ByRef field As XlField, ByRef linkName As String,
                    Optional ByVal seq As Integer = 0, Optional ByVal colSeq As Integer = 0,
                    Optional ByRef path As String = "")
        Dim row As Integer
        Dim col As Integer
        ' Cell tables keep r1,c1. Row-down tables offset the row and column-right tables offset
        ' the column by the 1-based seq; other styles offset both. For example, row-down with r1=3
        ' and seq=4 gives row 6.
        row = field.Rng.r1
        col = field.Rng.c1
        If table.Style = CESEnum_TabStyle.cet_Cell Then
        ElseIf table.Style = CESEnum_TabStyle.cet_RCDown Then
            row = field.Rng.r1 + seq - 1
        ElseIf table.Style = CESEnum_TabStyle.cet_CCRight Then
            col = field.Rng.c1 + seq - 1
        Else

            row = field.Rng.r1 + seq - 1
            col = field.Rng.c1 + colSeq - 1
        End If
        Dim rs As IESRecordset
        Dim tableName As String
        Dim sql As String
        Dim keyParams As cESParams
        Dim nameParams As cESParams
        Dim insertParams As cESParams
        tableName = IIf(field.BaseType = CESEnum_BaseType.cbt_Image, "case_pic", "case_link")
        keyParams = New cESParams
        keyParams.SetText(0, "kk", Me._caseKey, False, False, Nothing)
        nameParams = New cESParams
        nameParams.SetText(0, "kk", Me._caseKey, False, False, Nothing)
        ' If(linkName, "") turns a Nothing name into an empty string for the query.
        nameParams.SetText(1, "name", If(linkName, ""), False, False, Nothing)
        ' Looks for a row of this field stored at r = 0 with the same name and state 1.
        sql = "select  _ROWID_ as rowId,path from  " _
                 + tableName + " where kk = ?" +
                 " and rtfId = " + CStr(field.fldId) + " and r = 0"
        sql = sql + " and name = ? and state = 1"

        rs = CaseDatabase.ExecQuery(sql, nameParams, Nothing)
        Using rs
            ' For images and barcodes, any row already at the target cell is deleted first, so the
            ' moved or new row does not share that position.
            If field.BaseType = CESEnum_BaseType.cbt_Image Or field.BaseType = CESEnum_BaseType.cbt_Barcode Then
                sql = "delete from " & tableName _
                    & " where kk = ?" + " and rtfId = " _
                    + CStr(field.fldId) + " and r = @r and c = @c"
                sql = Replace(sql, "@r", row)
                sql = Replace(sql, "@c", col)
                CaseDatabase.ExecSql(sql, keyParams, Nothing, False, Nothing)
            End If

            ' A found row returns its path through the ByRef path and is moved to (row, col).
            ' Without one, images clear linkName, and other types with a non-empty name get a new
            ' 'url' row at the target. That row uses linkName as name, display and fileName.
            If Not rs.eof Then
                path = rs.fieldsText("path", Nothing)
                sql = "update " & tableName + " set r=@r,c=@c where kk=?" +
                    " and rtfId=" & CStr(field.fldId) + " and rowId = " + CStr(rs.fields(0))
                sql = sql + " and name = ? and state = 1"
                sql = Replace(sql, "@r", CStr(row))
                sql = Replace(sql, "@c", CStr(col))
                CaseDatabase.ExecSql(sql, nameParams, Nothing, False, Nothing)
            Else

                If field.BaseType = CESEnum_BaseType.cbt_Image Then
                    linkName = ""
                ElseIf linkName <> "" Then

                    sql = "insert into " & tableName + "(kk,no,state,name,type,path,RtfId,sh,r,c,display,fileName)"

                    sql = sql & " values (?,'',1,?,'url','',"
                    sql = sql & CStr(field.fldId) & "," & CStr(field.sheetId) & "," & CStr(row) & ","
                    sql = sql & CStr(col) & ",?,?)"
                    insertParams = New cESParams
                    insertParams.SetText(0, "kk", Me._caseKey, False, False, Nothing)
                    insertParams.SetText(1, "name", linkName, False, False, Nothing)
                    insertParams.SetText(2, "display", linkName, False, False, Nothing)
                    insertParams.SetText(3, "fileName", linkName, False, False, Nothing)
                    CaseDatabase.ExecSql(sql, insertParams, Nothing, False, Nothing)

                End If

            End If
        End Using
    End Sub
#End Region

End Class
