' Reacts to an edited cell region by finding the field under its top-left cell, guarding generated
' or linked values against manual edits, and collecting the auto-ID and barcode triggers of the
' fields in the region. CheckCellValue and RecalcFieldTriggers fill two maps plus comma lists of
' table names through CollectFieldTriggers, then hand them to CreateAutoIdsAndBarcodes. That
' method creates auto IDs first through CreateAutoIds, then barcodes through CreateBarcodes,
' unprotecting the workbook at most once. Both creators save the affected tables before calling
' the session manager, because it reads saved rows. _lastValue carries the previous anchor cell
' value from one CheckCellValue call to the next.
Imports System.IO
Imports ESCore3
Imports ESCom
Imports ESBarcode
Imports ESFpCore

Partial Class AttachmentManager
    Inherits BookBase

    ''' <summary>
    ''' 触发检查单元格数据(如填充后置)
    ''' </summary>
    ''' <param name="sheetIdx">单元格所在的sheet编号</param>
    ''' <param name="row1">单元格所在区域的起始行</param>
    ''' <param name="col1">单元格所在区域的起始列</param>
    ''' <param name="row2">单元格所在区域的结束行</param>
    ''' <param name="col2">单元格所在区域的结束列</param>
    ''' <param name="singleCell">是否只检查单个单元格</param>
    ''' <remarks></remarks>
    Friend Sub CheckCellValue(sheetIdx As Integer, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer, singleCell As Boolean)
        Dim colFrom, colTo, rowFrom, rowTo As Integer
        Dim isValid As Boolean
        Dim barcodeMap As Dictionary(Of String, String)
        Dim valueSet As HashSet(Of Integer)
        Dim autoIdMap As Dictionary(Of String, String)
        Dim curCol, curRow As Integer
        Dim tabStyle As CESEnum_TabStyle
        Dim fld As XlField
        Dim table As XlTable = Nothing
        fld = Nothing
        tabStyle = CESEnum_TabStyle.fld
        With Me

            '查找单元格对应的模型和版式表格
            Dim fillRange As CellRange
            Dim barcodeTables, autoIdTables, cellValue As String
            Dim eventsDisabled As Boolean
            Dim formValue As String
            Dim isTableField As Boolean = False
            Dim isRangeField As Boolean = False
            Dim fields As List(Of XlField) = Nothing
            ' Only the top-left cell (row1, col1) is looked up here. When the call returns False,
            ' nothing is processed for the region.
            If Not .bxi(sheetIdx, row1, col1, row1, col1, fld, tabStyle, table, isTableField, isRangeField, fields) Then Exit Sub
            ' A missing field or one whose Status is False ends processing, so inactive fields
            ' never trigger generation.
            isValid = fld IsNot Nothing
            If isValid Then
                isValid = fld.Status
            End If
            If Not isValid Then Exit Sub

            autoIdMap = New Dictionary(Of String, String)
            barcodeMap = New Dictionary(Of String, String)

            barcodeTables = ""

            ' These field kinds hold generated, linked or control-driven contents, so their cell
            ' value is compared with _lastValue before anything is regenerated.
            If fld.StdType = CESEnum_StdType.ItemIdx _
            OrElse fld.StdType = CESEnum_StdType.ItemLot _
            OrElse fld.StdType = CESEnum_StdType.SrcAutoId _
            OrElse fld.StdType = CESEnum_StdType.FpLst _
            OrElse (fld.StdType = ESEnum.CESEnum_StdType.YSFY AndAlso fld.StdMia) _
            OrElse fld.LinkType <> Enum_LinkType.ltFld _
            OrElse fld.CtlType = ESEnum.FormControlType.CheckBox _
            OrElse fld.triggerAutoId <> "" _
            OrElse (AppState.Home.UseFingerPrint AndAlso fld.InputFingerPrint) _
            OrElse fld.BaseType = CESEnum_BaseType.Bool _
            OrElse fld.BaseType = CESEnum_BaseType.FpList _
            OrElse (fld.BaseType = CESEnum_BaseType.FpFld AndAlso fld.m_oFldStdList.Count > 0 AndAlso
            fld.m_oFldStdList.Item(0).BarcodeMia = True) _
            OrElse fld.locType = CESEnum_LocType.ltFormControl Then

                '取出当前值,若与旧值一样,不需要重新生成自动标识
                cellValue = CStr(CalcEngine.getValue2(sheetIdx, row1, col1))
                ' A non-empty value equal to the last one needs no work. A field with
                ' triggerAutoId set skips this exit, so it regenerates even when its value is
                ' unchanged.
                If Len(cellValue) > 0 And cellValue = CStr(_lastValue) And fld.triggerAutoId = "" Then Exit Sub
                If cellValue <> CStr(_lastValue) Then
                    If Len(cellValue) > 0 Then
                        If fld.StdType = CESEnum_StdType.ItemIdx _
                        OrElse fld.StdType = CESEnum_StdType.ItemLot _
                        OrElse fld.StdType = CESEnum_StdType.SrcAutoId _
                        OrElse (fld.StdType = ESEnum.CESEnum_StdType.YSFY AndAlso fld.StdMia) _
                        OrElse fld.StdType = CESEnum_StdType.YlRegInf _
                        OrElse fld.StdType = CESEnum_StdType.YlRegInfCase _
                        OrElse fld.StdType = CESEnum_StdType.FpFldText _
                        OrElse fld.LinkType <> Enum_LinkType.ltFld _
                        OrElse fld.CtlType = ESEnum.FormControlType.CheckBox _
                        OrElse fld.BaseType = CESEnum_BaseType.Bool _
                        OrElse fld.triggerAutoId <> "" _
                        OrElse (AppState.Home.UseFingerPrint AndAlso fld.InputFingerPrint) _
                        OrElse fld.BaseType = CESEnum_BaseType.FpList Then

                            ' Outside list filling, a changed non-empty value in a generated field
                            ' counts as a manual edit. It is reverted to _lastValue and the method
                            ' exits without regenerating.
                            If Not _isFillingList Then
                                ' For YSFY fields with DisableExlEventWhenStdListFill set, the
                                ' revert is skipped and control goes to L0, which clears the cell
                                ' instead.
                                If fld.StdType = CESEnum_StdType.YSFY AndAlso _tempProperties.DisableExlEventWhenStdListFill Then
                                    GoTo L0
                                End If
                                On Error Resume Next
                                '手工修改过,重新生成时要把原来的先清理掉
                                eventsDisabled = DisableEvents()
                                CalcEngine.setValue2(sheetIdx, row1, col1, _lastValue)
                                ' When the cell is empty, the link of an FpFld field or a
                                ' non-field link is reset to an empty link as well.
                                If Len(cellValue) = 0 And (fld.BaseType = CESEnum_BaseType.FpFld Or fld.LinkType <> Enum_LinkType.ltFld) Then
                                    CalcEngine.AddLink(sheetIdx, row1, col1, "", "", False, False, 0, 0, ObtaTor.CESEnum_SetPromptStyleType.None)
                                End If
                                If eventsDisabled Then EnableEvents()
                                Exit Sub
                            End If
                        End If
                    End If
' Reached only when the value changed. An emptied cell gets its link cleared. A new non-empty
' value is blanked, except on form controls, so generation can refill it.
L0:
                    If Len(cellValue) > 0 And cellValue = CStr(_lastValue) And fld.triggerAutoId = "" Then
                        Exit Sub
                    ElseIf Len(cellValue) = 0 Then
                        If fld.BaseType = CESEnum_BaseType.FpFld Or fld.LinkType <> Enum_LinkType.ltFld Then
                            CalcEngine.AddLink(sheetIdx, row1, col1, "", "", False, False, 0, 0, ObtaTor.CESEnum_SetPromptStyleType.None)
                        End If
                    Else
                        If fld.locType <> CESEnum_LocType.ltFormControl Then CalcEngine.setValue2(sheetIdx, row1, col1, "")
                    End If
                End If
            End If

            ' fillRange limits where the generated values are written. It is set below according
            ' to the table style.
            fillRange = New CellRange

            autoIdTables = ""

            '处理条码
            If fld.StdType = CESEnum_StdType.ProCode AndAlso fld.m_oFldStdList.Count > 0 AndAlso fld.m_oFldStdList.Item(0).BarcodeMia Then
                ' 请使用单元格里的值,因为可能有手工改变过
                cellValue = CStr(CalcEngine.getValue2(sheetIdx, row1, col1))

                ' Barcode identifiers are built only from a non-empty value re-read from the cell,
                ' since the user may have edited it by hand.
                If Len(cellValue) > 0 Then
                    Dim barcodes As Dictionary(Of String, ESStd2dBarCode) = Nothing
                    .bzt("", row1, col1, fld, barcodes, autoIdMap, autoIdTables, barcodeMap, barcodeTables, cellValue)
                End If
            End If

            '兼容fld属性绑定
            If fld.PropBinds IsNot Nothing AndAlso fld.PropBinds.Count > 0 Then
                ' The cell value is read again because the steps above may have cleared or
                ' restored it.
                cellValue = CStr(CalcEngine.getValue2(sheetIdx, row1, col1))
                ApplyFieldBinding(fld, sheetIdx, row1, col1, cellValue, "", True)
            End If

            ' For UseIdx fields, the configured ignore characters are stripped from every cell of
            ' the region before triggers are collected.
            If fld.StdType = CESEnum_StdType.UseIdx Then
                ApplyIgnoreChars(sheetIdx, row1, col1, row2, col2, singleCell)
            End If

            ' The anchor field's rules, auto IDs and barcodes go into the maps first. The scan
            ' below adds the triggers of further cells.
            CollectFieldTriggers(table.LocalName, fld, autoIdMap, autoIdTables, barcodeMap, barcodeTables, "")

            valueSet = New HashSet(Of Integer)

            ' A single cell uses the whole given rectangle as fillRange and does not scan other
            ' cells.
            If singleCell Then

                fillRange.SetRng(row1, col1, row2, col2,
                table.SheetId)
                ' Field values are gathered into valueSet only in barcode mode.
                If _barcodeMode Then CollectFieldValues(row1, col1, row2, col2, fld, table, valueSet)

            Else
                ' In a field-style table, every cell of the selection is scanned for its own
                ' field.
                If tabStyle = CESEnum_TabStyle.fld Then
                    fillRange.SetRng(row1, col1, row2, col2,
                    table.SheetId)
                    rowFrom = row1
                    rowTo = row2
                    colFrom = col1
                    colTo = col2
                ElseIf tabStyle = CESEnum_TabStyle.v Then
                    fillRange.SetRng(row1, fld.Rng.c1, row2, fld.Rng.c2,
                    table.SheetId)
                    rowFrom = row1
                    rowTo = row1
                    colFrom = fld.Rng.c2 + 1
                    colTo = col2
                ElseIf tabStyle = CESEnum_TabStyle.h Then
                    fillRange.SetRng(fld.Rng.r1, col1, fld.Rng.r2, col2,
                    table.SheetId)
                    rowFrom = fld.Rng.r2 + 1
                    rowTo = row2
                    colFrom = col1
                    colTo = col1
                Else
                    ' For any other style, fillRange is the overlap of the field range and the
                    ' selection. Example: field rows 3–10 and selection rows 5–12 give rows 5–10.
                    fillRange.SetRng(CInt(ArrayHelper.Max(fld.Rng.r1, row1)), CInt(ArrayHelper.Max(fld.Rng.c1, col1)),
                        CInt(ArrayHelper.Min(fld.Rng.r2, row2)), CInt(ArrayHelper.Min(fld.Rng.c2, col2)),
                        table.SheetId)
                End If
                If _barcodeMode Then CollectFieldValues(row1, col1, row2, col2, fld, table, valueSet)
                ' The hv style gets no per-cell scan, so only the anchor field's triggers are
                ' used.
                If tabStyle <> CESEnum_TabStyle.hv Then
                    For curRow = rowFrom To rowTo
                        For curCol = colFrom To colTo
                            isRangeField = False
                            isTableField = False
                            fields = Nothing
                            ' Each scanned cell that resolves to a field adds that field's
                            ' triggers to the same maps, so one batch covers the whole region.
                            If .bxi(sheetIdx, curRow, curCol, curRow, curCol, fld, tabStyle, table, isRangeField, isTableField, fields) Then
                                CollectFieldTriggers(table.LocalName, fld, autoIdMap, autoIdTables, barcodeMap, barcodeTables, "")
                                If _barcodeMode Then CollectFieldValues(row1, col1, row2, col2, fld, table, valueSet)
                            End If
                        Next
                    Next
                End If
            End If

            ' Every trigger collected above is processed in one call, restricted to fillRange.
            CreateAutoIdsAndBarcodes(autoIdMap, autoIdTables, barcodeMap, barcodeTables, True, fillRange, True)

            '处理窗体控件
            If fld.StdType = CESEnum_StdType.SrcCB AndAlso AppState.ConnState.loginInfo.feature >= 7 AndAlso
                Not Object.Equals(CalcEngine.getValue2(sheetIdx, row1, col1), _lastValue) Then
                ' For SrcCB fields whose value changed, the stored form-control value for this
                ' field id is pushed to the cell's control, provided the login feature level is at
                ' least 7.
                formValue = _formControlValues(fld.fldId)
                CalcEngine.SetFormControlValue(sheetIdx, row1, col1, formValue)
            End If

            ' Removes the fill-prompt styling from the whole region now that values have been
            ' produced.
            CalcEngine.SetStyleOfFillPromptCell(sheetIdx, row1, col1, row2, col2, False)

            ' Stored last, after all writes, so the next call compares against the value as
            ' generation left it.
            _lastValue = CalcEngine.getValue2(sheetIdx, row1, col1)
        End With
    End Sub

    ''' <summary>
    ''' 处理单元是表格的情况
    ''' </summary>
    ''' <param name="sheetIdx"></param>
    ''' <param name="row1"></param>
    ''' <param name="col1"></param>
    ''' <param name="row2"></param>
    ''' <param name="col2"></param>
    ''' <param name="singleCell"></param>
    ''' <remarks></remarks>
    Private Sub ApplyIgnoreChars(sheetIdx As Integer, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer, singleCell As Boolean)
        Try
            Dim isValid As Boolean
            Dim tabStyle As CESEnum_TabStyle
            Dim fld As XlField
            Dim table As XlTable = Nothing
            fld = Nothing
            tabStyle = CESEnum_TabStyle.fld
            With Me
                Dim curRow, curCol As Integer

                '查找单元格对应的模型和版式表格
                Dim isTableField As Boolean = False
                Dim isRangeField As Boolean = False
                Dim fields As List(Of XlField) = Nothing
                ' Same lookup as in CheckCellValue. It fails for the whole region when the
                ' top-left cell does not resolve.
                If Not .bxi(sheetIdx, row1, col1, row1, col1, fld, tabStyle, table, isTableField, isRangeField, fields) Then
                    Exit Sub
                End If
                isValid = fld IsNot Nothing
                If isValid Then
                    isValid = fld.Status
                End If
                If Not isValid Then Exit Sub
                ' In single mode only the anchor cell is cleaned. Otherwise each cell is resolved
                ' and cleaned on its own, and inactive fields are skipped.
                If singleCell Then
                    RemoveIgnoreChars(fld, sheetIdx, row1, col1)
                Else
                    For curRow = row1 To row2
                        For curCol = col1 To col2
                            isRangeField = False
                            isTableField = False
                            fields = Nothing
                            If .bxi(sheetIdx, curRow, curCol, curRow, curCol, fld, tabStyle, table, isRangeField, isTableField, fields) Then
                                isValid = fld IsNot Nothing
                                If isValid Then
                                    isValid = fld.Status
                                End If
                                If Not isValid Then Continue For
                                RemoveIgnoreChars(fld, sheetIdx, curRow, curCol)
                            End If
                        Next
                    Next
                End If
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes every comma-separated IgnoreChar token from the cell value. Example: IgnoreChar
    ''' "CHAR(32),-" turns "A- B" into "A-B" and then "AB". Null values and fields without
    ''' IgnoreChar are left alone.
    ''' </summary>
    Private Sub RemoveIgnoreChars(fld As XlField, sheetIdx As Integer, row As Integer, col As Integer)
        If String.IsNullOrEmpty(fld.IgnoreChar) Then Exit Sub
        Dim ignoreItems() As String = fld.IgnoreChar.Split(","c)
        Dim value = CalcEngine.getValue2(sheetIdx, row, col)
        If value Is Nothing Then Exit Sub
        Dim oldValue = value
        Dim ignoreItem As String
        For Each ignoreItem In ignoreItems
            ' Empty tokens, for example from a trailing comma, are skipped so that nothing is
            ' replaced with an empty pattern.
            If String.IsNullOrEmpty(ignoreItem) Then Continue For
            ' The tokens CHAR(10) and CHAR(32) are matched without regard to case and stand for
            ' line feed and space. Any other token is removed literally.
            If ignoreItem.ToUpper() = "CHAR(10)" Then
                value = value.ToString().Replace(vbLf, "")
            ElseIf ignoreItem.ToUpper() = "CHAR(32)" Then
                value = value.ToString().Replace(" ", "")
            Else
                value = value.ToString().Replace(ignoreItem, "")
            End If
        Next
        ' The cell is written only when something was removed, which avoids a needless cell
        ' change.
        If oldValue <> value Then
            CalcEngine.setValue2(sheetIdx, row, col, value)
        End If
    End Sub

    ''' <summary>
    ''' 生成触发的自动标识与条码
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateAutoIdsAndBarcodes(ByRef autoIdMap As Dictionary(Of String, String), autoIdTables As String, ByRef barcodeMap As Dictionary(Of String, String), barcodeTables As String,
        Optional ByVal inRange As Boolean = False,
        Optional ByVal fillRange As CellRange = Nothing, Optional runAgent As Boolean = True)

        ' Records whether this call unprotected the workbook, so it is unprotected once at most
        ' and reprotected in Finally only if this call changed it.
        Dim unprotected As Boolean = False

        With Me

            Try

                ' The rule agent runs first, and only when it is not empty and runAgent is True.
                ' It receives both maps and the range.
                If Not ._ruleAgent.IsEmpty Then
                    '创建触发自动标识
                    If runAgent Then
                        If Not unprotected Then unprotected = .UnprotectWorkbook(False)
                        .byj("", False, False, inRange, fillRange, autoIdMap, autoIdTables, barcodeMap, barcodeTables, True)
                    End If
                End If

                ' Auto IDs are created before barcodes, so barcodes built from those IDs see the
                ' new values.
                If autoIdMap.Count > 0 Then
                    Dim autoIdList As String = ArrayHelper.JoinHash(autoIdMap, ";", ":", True)
                    If Not String.IsNullOrEmpty(autoIdList) Then
                        If Not unprotected Then unprotected = .UnprotectWorkbook(False)
                        .CreateAutoIds(autoIdList, autoIdTables, inRange, fillRange)
                        '创建触发条件自动标识
                        .GetTriggerRulesOnFields(autoIdList, autoIdMap, autoIdTables, barcodeMap, barcodeTables)
                    End If

                End If
                ' The barcode list is joined only after the auto-ID step, so entries added to
                ' barcodeMap up to that point are included.
                If barcodeMap.Count > 0 Then
                    Dim barcodeList As String = ArrayHelper.JoinHash(barcodeMap, ";", ":", True)
                    If Not String.IsNullOrEmpty(barcodeList) Then
                        If Not unprotected Then unprotected = .UnprotectWorkbook(False)
                        '根据标识id，计算生成新的标识条码
                        .CreateBarcodes(barcodeList, barcodeTables, inRange, fillRange)
                    End If
                End If

            Catch ex As Exception
                ' Any failure is rethrown as ESCustomedException with code -988 and the original
                ' message.
                Throw New ESCustomedException(ex.Message, -988)
            Finally
                ' Runs on success and on failure alike, so the workbook is not left unprotected.
                If unprotected Then .ProtectWorkbook(0)
            End Try
        End With

    End Sub

    ''' <summary>
    ''' 行删除立即重新计算关联
    ''' </summary>
    ''' <param name="fieldList"></param>
    ''' <remarks></remarks>
    Sub RecalcFieldTriggers(fieldList As List(Of XlField))
        ' Both maps start empty, so only the listed fields contribute. Each field's table name
        ' comes from its parent table.
        Dim autoIdMap As New Dictionary(Of String, String)
        Dim barcodeMap As New Dictionary(Of String, String)
        Dim autoIdTables As String = ""
        Dim barcodeTables As String = ""
        For Each fld As XlField In fieldList
            CollectFieldTriggers(CType(fld.Parent, XlTable).LocalName, fld, autoIdMap, autoIdTables, barcodeMap, barcodeTables, "")
        Next
        ' No range is passed, so generation is not restricted to a region.
        CreateAutoIdsAndBarcodes(autoIdMap, autoIdTables, barcodeMap, barcodeTables, False, Nothing, True)
    End Sub

    ''' <summary>
    ''' 收集字段触发的规则、自动标识和条码
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <remarks></remarks>
    Private Sub CollectFieldTriggers(tableName As String, ByRef fld As XlField, ByRef autoIdMap As Dictionary(Of String, String),
    ByRef autoIdTables As String, ByRef barcodeMap As Dictionary(Of String, String), ByRef barcodeTables As String, Optional excludeTable As String = "")

        '找当前单元格所在的区域是在哪个表格后置规则中被引用到
        With fld
            ' With excludeTable set, only rules present in _rules are kept, and query rules whose
            ' destination table is excludeTable are dropped. Example: "R1,R2" where R2 is a
            ' cRuleQry targeting excludeTable leaves "R1". Without excludeTable, the whole
            ' triggerRule list is appended unfiltered.
            If Not String.IsNullOrEmpty(.triggerRule) Then
                If Not String.IsNullOrEmpty(excludeTable) Then
                    Dim rule = ""
                    Dim ruleNames() As String = .triggerRule.Split(","c)
                    Dim ruleName As String
                    For Each ruleName In ruleNames
                        If _rules.ContainsKey(ruleName) Then
                            If TypeOf _rules.Item(ruleName) Is cRuleQry Then
                                If (CType(_rules.Item(ruleName), cRuleQry)).DestTabLocalName = excludeTable Then
                                    Continue For
                                End If
                            End If
                            PubFunc.AppItemToList(ruleName, rule, ",", False)
                        End If
                    Next
                    If Not String.IsNullOrEmpty(rule) Then
                        AppendRulesById(.fldId, rule)
                    End If
                Else
                    AppendRulesById(.fldId, .triggerRule)
                End If
            End If

            ' The table name is added to the auto-ID and barcode table lists. These lists later
            ' decide which tables are saved before generation.
            If Not String.IsNullOrEmpty(.triggerAutoId) Then
                BuildTableFieldMap(autoIdMap, .triggerAutoId)
                PubFunc.AppItemToList(tableName, autoIdTables, ",", False)
            End If
            If Not String.IsNullOrEmpty(.triggerBarcode) Then
                BuildTableFieldMap(barcodeMap, .triggerBarcode)
                PubFunc.AppItemToList(tableName, barcodeTables, ",", False)
            End If
        End With
    End Sub


    ''' <summary>
    ''' 保存相关表格,创建条码
    ''' </summary>
    ''' <param name="barcodeList"></param>
    ''' <param name="tableNames"></param>
    ''' <param name="inRange"></param>
    ''' <remarks></remarks>
    Private Sub CreateBarcodes(barcodeList As String, tableNames As String, Optional inRange As Boolean = False, Optional ByRef targetRange As CellRange = Nothing)

        Dim i As Integer
        Dim isInRange As Boolean
        Dim table As XlTable
        ' Every field-style table is saved unconditionally. Other tables are saved only when their
        ' local name occurs within tableNames. A failed save raises the error reported by
        ' ErrorReporter.
        For i = 1 To _tables.Count
            table = _tables.Item(i)
            If table.Style = ESEnum.CESEnum_TabStyle.fld Then
                SaveTableRows(table, "", False)
            ElseIf InStr(1, tableNames, table.LocalName) > 0 Then
                isInRange = False
                ' The save is limited to targetRange only when a range was requested and
                ' HasFormulaAtCell is True for this table.
                If inRange Then isInRange = HasFormulaAtCell(targetRange, table)
                If Not SaveTableRows(table, "", isInRange, targetRange, False, False) Then
                    Err.Raise(ErrorReporter.ErrNumber, , ErrorReporter.ErrDescription)
                End If
            End If
        Next

        '创建或更新条码
        AppendBarcodeSizes(barcodeList)

        ' AppendBarcodeSizes has already rewritten barcodeList in place, so the session manager
        ' receives each field id with its cell size. A False result raises the session manager's
        ' error.
        If Not AppState.SessionManager.CreBarcode(_caseKey, bla, WorkflowId, CondParamOne, barcodeList) Then
            Err.Raise(AppState.SessionManager.ErrNumber,
                    , AppState.SessionManager.ErrDescription)
        End If

        '填条码
        ClearFieldValues(barcodeList, inRange, targetRange)
        ' The barcode fields are cleared first, then the recalculation runs.
        RecalcAfterFill()
    End Sub

    ''' <summary>
    ''' Clears the cells of each listed field, limited to the overlap with targetRange when a range
    ''' applies. Events stay disabled during the clearing and are restored in Finally.
    ''' </summary>
    Private Sub ClearFieldValues(barcodeList As String, Optional inRange As Boolean = False, Optional ByRef targetRange As CellRange = Nothing)
        Dim eventsDisabled = False

        '将字典内容拆开，内容格式：表格本地名:控件id
        Dim tableItems() As String = Split(barcodeList, ";")

        Dim fld As XlField
        Dim lastField As Integer
        Dim lastItem As Integer
        lastItem = UBound(tableItems)

        Try

            Dim table As XlTable
            Dim fieldList As String
            Dim tableName As String
            Dim i As Integer  '用于字典对应数组的循环
            Dim isInRange As Boolean

            '先清空原值
            Dim j As Integer
            Dim fieldRange As CellRange

            eventsDisabled = DisableEvents()
            For i = 0 To lastItem
                ' Each ";"-separated item is parsed as "tableLocalName:fieldId,fieldId…". Tables
                ' that are not found are skipped.
                tableName = Split(tableItems(i), ":")(0)
                fieldList = Split(tableItems(i), ":")(1)
                table = _tables.Item(tableName)
                If Not table Is Nothing Then
                    '分割控件数组
                    Dim fieldIds() As String = Split(fieldList, ",")
                    lastField = UBound(fieldIds)
                    fieldList = ""
                    fieldRange = Nothing
                    isInRange = False
                    If inRange Then isInRange = HasFormulaAtCell(targetRange, table)

                    For j = 0 To lastField
                        ' Strips the "|width\height" suffix that AppendBarcodeSizes added.
                        ' Example: "F1|80\80" becomes "F1".
                        If fieldIds(j).Contains("|") Then fieldIds(j) = Split(fieldIds(j), "|")(0)
                        fld = table.Item(fieldIds(j))

                        If fld Is Nothing Then Continue For

                        fieldRange = fld.Rng.Clone
                        ' Clamping applies only in range mode and on the same sheet. Otherwise,
                        ' and whenever the target does not overlap, the field's whole range is
                        ' cleared.
                        If isInRange AndAlso fieldRange.sheetIdx = targetRange.sheetIdx Then

                            ' Vertical fields, and hv fields with headMark 1, are clamped by rows
                            ' only. Example: target rows 5–8 and field rows 3–10 clear rows 5–8.
                            If table.Style = CESEnum_TabStyle.v OrElse (table.Style = CESEnum_TabStyle.hv AndAlso fld.headMark = 1) Then
                                If targetRange.r2 >= fieldRange.r1 AndAlso targetRange.r1 <= fieldRange.r2 Then
                                    fieldRange.r1 = CInt(ArrayHelper.Max(targetRange.r1, fieldRange.r1))
                                    fieldRange.r2 = CInt(ArrayHelper.Min(targetRange.r2, fieldRange.r2))
                                End If

                            ElseIf table.Style = CESEnum_TabStyle.h OrElse (table.Style = CESEnum_TabStyle.hv AndAlso fld.headMark = 2) Then
                                ' Horizontal fields, and hv fields with headMark 2, are clamped by
                                ' columns only.
                                If targetRange.c2 >= fieldRange.c1 AndAlso targetRange.c1 <= fieldRange.c2 Then
                                    fieldRange.c1 = CInt(ArrayHelper.Max(targetRange.c1, fieldRange.c1))
                                    fieldRange.c2 = CInt(ArrayHelper.Min(targetRange.c2, fieldRange.c2))
                                End If
                            ElseIf table.Style = CESEnum_TabStyle.hv AndAlso fld.headMark = 0 AndAlso targetRange.r2 >= fieldRange.r1 AndAlso
                                targetRange.r1 <= fieldRange.r2 AndAlso targetRange.c2 >= fieldRange.c1 AndAlso targetRange.c1 <= fieldRange.c2 Then
                                ' An hv field with headMark 0 is clamped in both directions, but
                                ' only when the target overlaps it in rows and columns.
                                fieldRange.r1 = CInt(ArrayHelper.Max(targetRange.r1, fieldRange.r1))
                                fieldRange.r2 = CInt(ArrayHelper.Min(targetRange.r2, fieldRange.r2))
                                fieldRange.c1 = CInt(ArrayHelper.Max(targetRange.c1, fieldRange.c1))
                                fieldRange.c2 = CInt(ArrayHelper.Min(targetRange.c2, fieldRange.c2))
                            End If


                        End If

                        '清掉范围内控件的值
                        CalcEngine.ClearRngVal(fieldRange.sheetIdx, fieldRange.r1, fieldRange.r2, fieldRange.c1, fieldRange.c2, False, False, True, "", False, False, True)

                    Next
                End If

            Next

        Catch ex As Exception
        Finally
            ' Events are restored even if clearing failed partway.
            If eventsDisabled Then EnableEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Each of screen refresh, events and protection is restored only if this call changed it, in
    ''' the reverse order of change.
    ''' </summary>
    Private Sub RecalcAfterFill()
        '触发规则重新计算
        Dim refreshDisabled = DisableScreenRefresh()
        Dim eventsDisabled = DisableEvents()
        Dim unprotected = UnprotectWorkbook(False)

        SyncCasePictures(False, False, False, True, True)

        If unprotected Then ProtectWorkbook(0)
        If eventsDisabled Then EnableEvents()
        If refreshDisabled Then EnableScreenRefresh()


    End Sub

    ''' <summary>
    ''' 将传入的字典内容拆开，筛选值为空的控件返回，内容格式：表格本地名:控件id
    ''' </summary>
    ''' <param name="tableFieldList"></param>
    ''' <remarks></remarks>
    Private Sub FilterEmptyFields(ByRef tableFieldList As String)
        '将字典内容拆开，内容格式：表格本地名:控件id
        Dim tableItems() As String = Split(tableFieldList, ";")
        Dim fieldIds() As String
        Dim fld As XlField

        Dim lastItem As Integer
        lastItem = UBound(tableItems)
        Dim result As Dictionary(Of String, String)
        result = New Dictionary(Of String, String)
        Dim lastField As Integer
        With Me
            Dim table As XlTable
            Dim tableName As String
            Dim fieldList As String
            Dim fieldId As String
            Dim i As Integer  '用于字典对应数组的循环
            Dim j As Integer
            ' Keeps only the field ids whose first cell (r1, c1) is empty. Tables left with no ids
            ' are dropped, and an empty result sets the list to "".
            For i = 0 To lastItem
                tableName = Split(tableItems(i), ":")(0)
                fieldList = Split(tableItems(i), ":")(1)
                table = _tables.Item(tableName)
                If Not table Is Nothing Then
                    '分割控件数组
                    fieldIds = Split(fieldList, ",")
                    lastField = UBound(fieldIds)
                    fieldList = ""
                    For j = 0 To lastField
                        fld = table.Item(fieldIds(j))
                        If Not fld Is Nothing Then
                            Dim value = CalcEngine.getValue2(fld.sheetId, fld.Rng.r1, fld.Rng.c1)
                            '控件的值为空才保留
                            If value = Nothing Then
                                fieldId = fieldIds(j)
                                PubFunc.AppItemToList(fieldId, fieldList, ",", False)
                            End If
                        End If
                    Next
                    '把值加入返回字典
                    If Not String.IsNullOrEmpty(fieldList) Then result.Add(tableName, fieldList)
                End If

            Next
        End With
        If result.Count > 0 Then
            tableFieldList = ArrayHelper.JoinHash(result, ";", ":", True)
        Else
            tableFieldList = ""
        End If
    End Sub

    ''' <summary>
    ''' 获取条码控件的宽高，内容格式：控件id|宽\高
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AppendBarcodeSizes(ByRef tableFieldList As String)

        ' Rewrites each field id as "id|width\height" from its first cell's size. Example: a
        ' 120×80 cell for a 2D barcode of type 1 or 3 becomes "F1|80\80".
        Dim tableItems() As String = Split(tableFieldList, ";")
        Dim fieldIds() As String
        Dim fld As XlField
        Dim height As Integer, width As Integer

        Dim lastItem As Integer
        lastItem = UBound(tableItems)
        Dim result As Dictionary(Of String, String)
        result = New Dictionary(Of String, String)
        Dim lastField As Integer
        With Me
            Dim table As XlTable
            Dim tableName As String
            Dim fieldList As String
            Dim item As String
            Dim i As Integer  '用于字典对应数组的循环
            Dim j As Integer
            For i = 0 To lastItem
                tableName = Split(tableItems(i), ":")(0)
                fieldList = Split(tableItems(i), ":")(1)
                table = _tables.Item(tableName)
                If Not table Is Nothing Then
                    '分割控件数组
                    fieldIds = Split(fieldList, ",")
                    lastField = UBound(fieldIds)
                    fieldList = ""
                    For j = 0 To lastField
                        fld = table.Item(fieldIds(j))
                        If Not fld Is Nothing Then
                            ' width and height are reused for every field, taking the values
                            ' GetCellSizeForBarCode leaves in them for this cell.
                            CalcEngine.GetCellSizeForBarCode(fld.sheetId, fld.Rng.r1, fld.Rng.c1, width, height)
                            If fld.is2dBarcode Then
                                ' Types 1 and 3 need a square, so the larger side is reduced to
                                ' the smaller one.
                                If fld.fld2dBarcodeType = 1 OrElse fld.fld2dBarcodeType = 3 Then   '二维DataMatrix码或QR码的宽度和高度应一致
                                    If width > height Then
                                        width = height
                                    Else
                                        height = width
                                    End If
                                End If
                            End If
                            ' A backslash separates width and height, because ";", ":", "," and
                            ' "|" already delimit other parts of the list.
                            item = fieldIds(j) & "|" & width & "\" & height     '把宽高加入内容
                            PubFunc.AppItemToList(item, fieldList, ",", False)
                        End If
                    Next
                    '把值加入返回字典
                    result.Add(tableName, fieldList)
                End If

            Next
        End With
        If result.Count > 0 Then
            tableFieldList = ArrayHelper.JoinHash(result, ";", ":", True)
        Else
            tableFieldList = ""
        End If
    End Sub

    ''' <summary>
    ''' 生成自动标识并显示到控件
    ''' </summary>
    ''' <param name="autoIdList"></param>
    ''' <param name="tableNames"></param>
    Private Sub CreateAutoIds(autoIdList As String, tableNames As String, Optional inRange As Boolean = False, Optional ByRef targetRange As CellRange = Nothing)
        '先保存相关表格的数据
        Dim i As Integer
        Dim isInRange As Boolean
        Dim table As XlTable
        ' Uses the same table-saving rules as CreateBarcodes, so the session manager works from
        ' saved rows.
        For i = 1 To _tables.Count
            table = _tables.Item(i)
            If table.Style = ESEnum.CESEnum_TabStyle.fld Then
                SaveTableRows(table, "", False)
            ElseIf InStr(1, tableNames, table.LocalName) > 0 Then
                isInRange = False
                If inRange Then isInRange = HasFormulaAtCell(targetRange, table)

                If Not SaveTableRows(table, "", isInRange, targetRange, False, False) Then
                    '报错
                    Err.Raise(ErrorReporter.ErrNumber, , ErrorReporter.ErrDescription)
                End If
            End If
        Next

        Dim autoIdResult As String = ""
        ' autoIdResult receives the generated values. A False result raises the session manager's
        ' error.
        If Not AppState.SessionManager.CreAutoIdBeforeSave(_caseKey, bla, _applyState.Index, CondParamOne, SavePath, autoIdResult, autoIdList, 0) Then
            Err.Raise(AppState.SessionManager.ErrNumber,
            , AppState.SessionManager.ErrDescription)
        End If
        ' The generated IDs are written to their fields, passing along the current barcode mode.
        ShowDataOnFields(autoIdResult, False, True, _barcodeMode)
    End Sub

    ''' <summary>
    ''' 执行插入数据规则
    ''' </summary>
    ''' <param name="onlyOp8"></param>
    ''' <returns></returns>
    Public Function RunInsertDataRules(onlyOp8 As Boolean) As String

        ' The temporary file is shared by every rule run in this call and is deleted after the
        ' loop.
        Dim tempFile As String = cba()

        Dim result As String = ""

        Dim i As Integer
        Dim rule As cRuleInsDT
        For i = 0 To _insertDataRules.Count - 1
            rule = _insertDataRules.Item(i)
            ' With onlyOp8 set, rules whose comma-separated Op list lacks "8" are skipped.
            If onlyOp8 = True AndAlso Not PubFunc.ItemExists(CStr(8), rule.Op, ",") Then Continue For
            ' Each run overwrites result, so the return value comes from the last rule run, or is
            ' "" when no rule runs.
            result = bym(rule, tempFile)
        Next

        File.Delete(tempFile)

        Return result
    End Function
End Class
