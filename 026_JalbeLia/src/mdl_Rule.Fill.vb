' Applies fill rules to the spreadsheet tables of a case by clearing fields, deleting or inserting
' record lines, writing rule results, and saving values listed in a fill-prompt XML. ApplyRule
' reads each rule through GetRuleInfo. It then picks a clearing path or a filling path from
' bEmptyOrInsertRows and the fill op, and hands table filling to FillWithMatch or
' FillWithoutMatch. FillFields does the range-limited clearing that all of these paths share.
' dictClearDB is passed along ByRef: ApplyRule adds a rule's ids to it after handling the rule,
' and FillFields skips any field id already in it. LoadFillXml works separately: it walks the
' fill-prompt XML, gathers the usable fields per table and saves them through SaveTableRows.
Imports System.Xml

Partial Friend Class AttachmentManager
    Inherits BookBase

    ''' <summary>
    ''' Case key bound to the kk parameter in DeleteMarkedRows, so that delete only touches this
    ''' case's records.
    ''' </summary>
    Private _caseKey As String
    ''' <summary>
    ''' When True, ApplyRule passes False as the second argument of ProcessWaitingDropDowns after a
    ''' clear or append, whatever the rule's FillFirstOp says.
    ''' </summary>
    Private ViewOnly As Boolean

    ''' <summary>
    ''' Runs one rule in one of two phases. With bEmptyOrInsertRows False it only clears fields,
    ''' deletes records or trims surplus lines. With True it fills the table. MaxRecLine is the
    ''' 1-based line from which lines up to t.RecNum count as leftovers.
    ''' </summary>
    Private Sub ApplyRule(ByRef Rule As cRuleQry, _
                          ByVal bEmptyOrInsertRows As Boolean, _
                          ByVal bCrossRule As Boolean, _
                          ByVal insertTagRef As String, _
                          ByRef dictClearDB As Dictionary(Of String, Integer), _
                          ByVal bFirstInsertRecord As Boolean, _
                          ByRef firstInsertRange As CellRange, _
                          ByRef MaxRecLine As Integer, _
                          Optional ByRef InsertTabId2UpdateVal_InsertedRow As Dictionary(Of String, String) = Nothing, Optional ByRef InsertTabId2UpdateVal_InsertedRow_Sort As String = "", _
                          Optional ByRef InsertTabId2UpdateVal_PreInsertedRow As Dictionary(Of String, String) = Nothing, Optional ByRef InsertTabId2UpdateVal_PreInsertedRow_Sort As String = "", _
                          Optional ByVal bFillCrossTab As Boolean = False)
        Dim arrTmp() As String
        Dim ExistWareCondition, bExistInsertTab As Boolean
        Dim inAppendedTabLine, insertHeaderSaveTabLine As Boolean
        Dim r, deleteRow1 As Integer
        Dim opParam As Enum_RuleFillOp
        Dim tabRecNum As Integer
        Dim t As XlTable
        Dim sTabIds0 As String = ""
        Dim fldList, headerSaveMaxLine, headerSaveTabLineDestTabid As String
        Dim sInsertTabIds As String = ""

        fldList = ""
        headerSaveTabLineDestTabid = ""
        ' True for a cross-tab fill, or in barcode mode when the rule has a current-user
        ' parameter; the fill routines below receive it.
        ExistWareCondition = bFillCrossTab OrElse (_barcodeMode AndAlso Rule.HasCurUserParam)
        headerSaveMaxLine = ""
        ' GetRuleInfo sets the ByRef outputs. sTabIds0 and sInsertTabIds are comma lists of field
        ' ids, and the set difference of the two is used wherever only the non-insert fields may
        ' be touched.
        GetRuleInfo(Rule, sTabIds0, opParam, sInsertTabIds, fldList, insertHeaderSaveTabLine, inAppendedTabLine, headerSaveTabLineDestTabid, headerSaveMaxLine)
        ' Plain string equality, so this is True only when both lists match exactly, in the same
        ' order.
        bExistInsertTab = (sTabIds0 = sInsertTabIds)
        t = _tables.Item(Rule.DestTabLocalName)

        If Not bEmptyOrInsertRows Then
            If (opParam = Enum_RuleFillOp.opClear Or opParam = Enum_RuleFillOp.opAppend) Then
                If Not dictClearDB.ContainsKey(sTabIds0) Then
                    If (Rule.FillManner.IfClearDataFld) Then
                        FillFields(dictClearDB, t, sTabIds0, opParam, bFirstInsertRecord, firstInsertRange, 1, CESEnum_TabStyle.enumTabStyle_Row, True, fldList, Rule.FillManner.UnFilterBeforeClear)
                        DeleteCaseRecords(t, sTabIds0, bFirstInsertRecord, firstInsertRange)
                    End If
                End If

            ElseIf ((t.Style = CESEnum_TabStyle.enumTabStyle_Row Or t.Style = CESEnum_TabStyle.enumTabStyle_Col) And (Not Rule.FillManner.HasMatchOp) And Rule.FillManner.IfDelRow) Then
                ' Reached for row or column tables whose rule has no match op and allows row
                ' deletion; it removes lines MaxRecLine through RecNum.
                tabRecNum = t.RecNum

                If MaxRecLine <= tabRecNum Then
                    ' Turns the line number into a sheet row or column. For example, MaxRecLine 3
                    ' with the first field starting at row 10 gives row 12; with RecNum 5, 3 lines
                    ' (rows 12 to 14) are deleted.
                    deleteRow1 = MaxRecLine + IIf((t.Style = CESEnum_TabStyle.enumTabStyle_Row), t(1).Rng.r1, t(1).Rng.c1) - 1
                    ' DeleteRange reports failure by returning False, and its stored error is
                    ' re-raised so the rule stops here.
                    If Not DeleteRange(t.Style, deleteRow1, tabRecNum - MaxRecLine + 1, t, 0, False, False) Then
                        Err.Raise(ErrorReporter.ErrNumber, , ErrorReporter.ErrDescription)
                    End If
                End If

            ElseIf (Rule.FillManner.IfClearDataFld) Then
                ' Otherwise only non-insert fields are cleared. FillFields starts at MaxRecLine
                ' when the op is neither clear nor append, and then ApplyFieldValues re-applies
                ' those fields using the inserted and pre-inserted row maps.
                FillFields(dictClearDB, t, PubFunc.SetMinus(sTabIds0, sInsertTabIds, ","), opParam, bFirstInsertRecord, firstInsertRange, MaxRecLine, CESEnum_TabStyle.enumTabStyle_Row, False, fldList, Rule.FillManner.UnFilterBeforeClear)
                ApplyFieldValues(PubFunc.SetMinus(sTabIds0, sInsertTabIds, ","), t, InsertTabId2UpdateVal_InsertedRow, _
                                 InsertTabId2UpdateVal_InsertedRow_Sort, InsertTabId2UpdateVal_PreInsertedRow, InsertTabId2UpdateVal_PreInsertedRow_Sort)
            End If
        Else
            If opParam = Enum_RuleFillOp.opClear Or opParam = Enum_RuleFillOp.opAppend Then
                If Not dictClearDB.ContainsKey(sTabIds0) Then
                    If (Rule.FillManner.IfClearDataFld) Then
                        FillFields(dictClearDB, t, PubFunc.SetMinus(sTabIds0, sInsertTabIds, ","), opParam, bFirstInsertRecord, firstInsertRange, 1, CESEnum_TabStyle.enumTabStyle_Row, False, fldList, Rule.FillManner.UnFilterBeforeClear)
                    End If
                End If
                ProcessWaitingDropDowns(False, Rule.FillManner.FillFirstOp AndAlso Not ViewOnly AndAlso Not PreviewMode)
            Else
                ' Attribute tables have no record lines, so they are filled directly. Other styles
                ' take the match path or the non-match path depending on the rule's match op.
                If t.Style = CESEnum_TabStyle.enumTabStyle_Attribute Then
                    PopulateFieldValues(t, False, sTabIds0, sInsertTabIds, fldList, bExistInsertTab, Rule.IsNullLock, Rule.IsUnLock, ExistWareCondition)
                Else
                    If Rule.FillManner.HasMatchOp Then
                        FillWithMatch(Rule, _
                                      dictClearDB, bFirstInsertRecord, firstInsertRange, _
                                      MaxRecLine, insertTagRef, bCrossRule, _
                                      ExistWareCondition)
                    Else
                        FillWithoutMatch(Rule, dictClearDB, MaxRecLine, ExistWareCondition)
                    End If
                End If
                ' Pictures are synced only when GetRuleInfo reported a header-save table line.
                ' Links are synced on every fill, and the non-insert fields are re-applied after
                ' that.
                If insertHeaderSaveTabLine Then
                    SyncCasePictures(False, False, False, False, False)
                End If
                SyncCaseLinks(False, False)
                ApplyFieldValues(PubFunc.SetMinus(sTabIds0, sInsertTabIds, ","), t, InsertTabId2UpdateVal_InsertedRow, _
                                 InsertTabId2UpdateVal_InsertedRow_Sort, InsertTabId2UpdateVal_PreInsertedRow, InsertTabId2UpdateVal_PreInsertedRow_Sort)
            End If
        End If

        ' Each id in sTabIds0 goes into dictClearDB with value 0. Later FillFields calls given the
        ' same dictionary skip those fields and do not clear them again.
        If Len(sTabIds0) > 0 Then
            arrTmp = Split(sTabIds0, ",")
            For r = 0 To UBound(arrTmp)
                If Not dictClearDB.ContainsKey(arrTmp(r)) Then
                    dictClearDB.Add(arrTmp(r), 0)
                End If
            Next
        End If

        ' Runs after every branch, including ones that changed nothing.
        ApplyFormControlValues()
        UpdateFieldBindings(sTabIds0)
    End Sub

    ''' <summary>
    ''' Calls ApplyFieldValue once for each comma-separated field id, passing the table's local name
    ''' and the field object, and forwards the four maps unchanged.
    ''' </summary>
    Private Sub ApplyFieldValues(ByVal sFldIds As String, _
                                 ByRef t As XlTable, _
                                 Optional ByRef InsertTabId2UpdateVal_InsertedRow As Dictionary(Of String, String) = Nothing, Optional ByRef InsertTabId2UpdateVal_InsertedRow_Sort As String = "", _
                                 Optional ByRef InsertTabId2UpdateVal_PreInsertedRow As Dictionary(Of String, String) = Nothing, Optional ByRef InsertTabId2UpdateVal_PreInsertedRow_Sort As String = "")
        Dim arrFlds() As String
        Dim i As Integer

        ' Split on an empty string returns one empty element, which would then be looked up as a
        ' field; this guard prevents that.
        If Len(sFldIds) = 0 Then Exit Sub

        arrFlds = Split(sFldIds, ",")
        For i = 0 To UBound(arrFlds)
            ApplyFieldValue(t.LocalName, t(arrFlds(i)), InsertTabId2UpdateVal_InsertedRow, InsertTabId2UpdateVal_InsertedRow_Sort, _
                            InsertTabId2UpdateVal_PreInsertedRow, InsertTabId2UpdateVal_PreInsertedRow_Sort, "")
        Next
    End Sub

    Private Sub FillWithMatch(ByRef Rule As cRuleQry, _
                              ByRef dictClearDB As Dictionary(Of String, Integer), _
                              ByVal bFirstInsertRecord As Boolean, _
                              ByRef firstInsertRange As CellRange, _
                              ByRef MaxRecLine As Integer, _
                              ByVal insertTagRef As String, _
                              ByVal bCrossRule As Boolean, _
                              Optional ByVal bExistWareCondition As Boolean = False)
        Dim inAppendedTabLine, insertHeaderSaveTabLine As Boolean
        Dim opParam As Enum_RuleFillOp
        Dim insertedCount As Integer
        Dim t As XlTable = _tables.Item(Rule.DestTabLocalName)
        Dim sTabIds0 As String = ""
        Dim fldList, headerSaveMaxLine, headerSaveTabLineDestTabid As String
        Dim sInsertTabIds As String = ""

        headerSaveTabLineDestTabid = ""
        fldList = ""
        headerSaveMaxLine = ""
        insertHeaderSaveTabLine = False
        inAppendedTabLine = False

        ' The rule info is read again here, so the op and field lists match the ones ApplyRule
        ' used.
        GetRuleInfo(Rule, sTabIds0, opParam, sInsertTabIds, fldList, insertHeaderSaveTabLine, inAppendedTabLine, headerSaveTabLineDestTabid, headerSaveMaxLine)

        If Rule.FillManner.IfClearDataFld Then
            FillFields(dictClearDB, t, PubFunc.SetMinus(sTabIds0, sInsertTabIds, ","), opParam, bFirstInsertRecord, firstInsertRange, 1, CESEnum_TabStyle.enumTabStyle_Row, False, fldList, Rule.FillManner.UnFilterBeforeClear)
        End If

        ' Lines are inserted before filling. In first-insert mode the range grows by the inserted
        ' count, so that later clearing can be limited to it.
        If Len(insertTagRef) > 0 Then
            insertedCount = 0
            InsertRows(t, insertTagRef, insertedCount)
            If bFirstInsertRecord And insertedCount > 0 Then
                ShiftRange(firstInsertRange, t.Style, insertedCount)
            End If
        End If

        FillTableValues(t, False, sTabIds0, True, sInsertTabIds, fldList, Rule.FillManner.IfClearDataFld, Rule.IsNullLock, Rule.IsUnLock, bExistWareCondition)

        ' Deletes marked database records, restarts MaxRecLine just past the highest line in use
        ' (MaxRn 7 gives 8), and writes the rows again with the header-save max line id added to
        ' the id list.
        If Not bFirstInsertRecord And bCrossRule Then
            DeleteMarkedRows(t)
            MaxRecLine = t.MaxRn + 1
            WriteRows(t, False, sTabIds0 & "," & headerSaveMaxLine, sInsertTabIds, MaxRecLine, fldList, 0, "", False, False, Rule.IsNullLock, Rule.IsUnLock, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Extends only the far edge (r2 for row style, c2 for column style); other styles leave the
    ''' range unchanged. For example, r2 20 with count 3 becomes 23.
    ''' </summary>
    Private Sub ShiftRange(ByRef rng As CellRange, ByVal style As CESEnum_TabStyle, ByVal count As Integer)
        With rng
            If style = CESEnum_TabStyle.enumTabStyle_Row Then
                .r2 = .r2 + count
            ElseIf style = CESEnum_TabStyle.enumTabStyle_Col Then
                .c2 = .c2 + count
            End If
        End With
    End Sub

    ''' <summary>
    ''' sInsertTags is a comma list of "start:count" pairs, where start is a 1-based line within the
    ''' table. A tag with no colon or a non-numeric part throws on conversion.
    ''' </summary>
    Private Sub InsertRows(ByRef t As XlTable, ByVal sInsertTags As String, Optional ByRef insertedCount As Integer = 0)
        Dim arrTags() As String = Split(sInsertTags, ",")
        Dim bCalcDisabled, bUnmerged As Boolean
        Dim i, totalCount, insertAt, rowCount, startPos As Integer
        Dim lastIdx As Integer = UBound(arrTags)

        bUnmerged = False
        bCalcDisabled = False
        Try
            Try
                ' Merges are split and calculation is switched off before inserting. The Finally
                ' block undoes each change only if these calls reported making it.
                bUnmerged = UnmergeTableFields(t)
                bCalcDisabled = CalcEngine.EnableCalculation(False)
                totalCount = 0
                For i = 0 To lastIdx
                    startPos = CInt(Split(arrTags(i), ":")(0))
                    rowCount = CInt(Split(arrTags(i), ":")(1))
                    ' For example, a row table starting at sheet row 5 with tag "3:2" inserts 2
                    ' rows at row 7.
                    insertAt = IIf(t.Style = CESEnum_TabStyle.enumTabStyle_Row, t.Rng.r1, t.Rng.c1) + startPos - 1
                    ' A False result raises the stored error, or a generic -1 error when none was
                    ' recorded.
                    If Not InsertRows(t.Style, t.SheetId, insertAt, rowCount, t, insertAt, False, True, False, False, True) Then
                        If ErrorReporter.ErrNumber <> 0 Then
                            Err.Raise(ErrorReporter.ErrNumber, , ErrorReporter.ErrDescription)
                        Else
                            Err.Raise(-1, , "insert row error.")
                        End If
                    End If
                    totalCount = totalCount + rowCount
                Next
                ' insertedCount is set only after every tag succeeds; if an exception occurs it
                ' keeps the caller's value.
                insertedCount = totalCount
                ' Field ranges and form controls are shifted by the total only when there are two
                ' or more tags; with a single tag these calls are skipped.
                If lastIdx > 0 Then
                    ShiftFieldRanges(t.Style, t.SheetId, CInt(IIf(t.Style = CESEnum_TabStyle.enumTabStyle_Row, t.Rng.r1, t.Rng.c1)), totalCount)
                    RefreshFormControls(t.Style, t.SheetId, CInt(IIf(t.Style = CESEnum_TabStyle.enumTabStyle_Row, t.Rng.r1, t.Rng.c1)), totalCount)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        Finally
            If bCalcDisabled Then
                CalcEngine.EnableCalculation(True)
            End If
            ' Errors while restoring merges are swallowed, so AfterInsertRow still runs and any
            ' exception already in flight is not replaced.
            Try
                If bUnmerged Then
                    RestoreMergedFields(t)
                End If
            Catch ex As Exception
            End Try
            CalcEngine.AfterInsertRow()
        End Try

        ' Reached only when nothing was thrown. MaxRn grows by the number of lines inserted.
        If totalCount = 0 Then Exit Sub

        t.MaxRn = t.MaxRn + totalCount
    End Sub

    ''' <summary>
    ''' Deletes this case's records with mark=1 from the database table named by the table's local
    ''' name. The case key is passed as a parameter.
    ''' </summary>
    Private Sub DeleteMarkedRows(ByRef t As XlTable)
        Dim params As New CLDBCommon.cESParams
        params.SetText(0, "kk", _caseKey, False, False, Nothing)
        Dim sql As String = "delete from " & t.LocalName & " where kk=? and mark=1 "
        CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)
    End Sub

    ''' <summary>
    ''' Fills a row, column or cross table without matching. It first clears the companion cross
    ''' table and the header-save fields when the rule clears data, then writes rows, and finally
    ''' clears any lines left past MaxRecLine.
    ''' </summary>
    Private Sub FillWithoutMatch(ByRef Rule As cRuleQry, _
                                 ByRef dictClearDB As Dictionary(Of String, Integer), _
                                 ByRef MaxRecLine As Integer, _
                                 Optional ByVal bExistWareCondition As Boolean = False)
        Dim inAppendedTabLine, insertHeaderSaveTabLine As Boolean
        Dim opParam As Enum_RuleFillOp
        Dim tabRecNum As Integer
        Dim crossTab, t As XlTable
        Dim sTabIds0 As String = ""
        Dim fldList, headerSaveMaxLine, headerSaveTabLineDestTabid As String
        Dim sInsertTabIds As String = ""

        fldList = ""
        headerSaveTabLineDestTabid = ""
        headerSaveMaxLine = ""
        insertHeaderSaveTabLine = False
        inAppendedTabLine = False

        GetRuleInfo(Rule, sTabIds0, opParam, sInsertTabIds, fldList, insertHeaderSaveTabLine, inAppendedTabLine, headerSaveTabLineDestTabid, headerSaveMaxLine)
        t = _tables.Item(Rule.DestTabLocalName)

        If t.IsCross And Rule.FillManner.IfClearDataFld Then
            ' For a cross table the companion table named T<TabId>_0 is cleared over its whole
            ' field list. t.Style decides whether FillFields applies the MaxRecLine offset to rows
            ' or to columns.
            crossTab = _tables.Item("T" & CStr(t.TabId) & "_0")
            FillFields(dictClearDB, crossTab, crossTab.FldsList, opParam, False, Nothing, MaxRecLine, t.Style, False, fldList, Rule.FillManner.UnFilterBeforeClear)
        End If

        ' Header-save destination fields are cleared as row-style fields before the rows are
        ' written.
        If Len(headerSaveTabLineDestTabid) > 0 And Rule.FillManner.IfClearDataFld Then
            FillFields(dictClearDB, t, headerSaveTabLineDestTabid, opParam, False, Nothing, MaxRecLine, CESEnum_TabStyle.enumTabStyle_Row, False, fldList, Rule.FillManner.UnFilterBeforeClear)
        End If

        ' Writing starts at MaxRecLine, and the rule's IfDelRow flag goes to WriteRows.
        WriteRows(t, False, sTabIds0, sInsertTabIds, MaxRecLine, fldList, 0, "", Rule.FillManner.IfDelRow, False, Rule.IsNullLock, Rule.IsUnLock, False, False, bExistWareCondition)

        tabRecNum = t.RecNum
        If MaxRecLine <= tabRecNum AndAlso (Not Rule.FillManner.IfDelRow And Rule.FillManner.IfClearDataFld) Then
            FillFields(dictClearDB, t, PubFunc.SetMinus(sTabIds0, sInsertTabIds, ","), opParam, False, Nothing, MaxRecLine, CESEnum_TabStyle.enumTabStyle_Row, False, fldList, Rule.FillManner.UnFilterBeforeClear)
        End If
    End Sub

    ''' <summary>
    ''' Saves the values listed in a fill-prompt XML. Each child of the root names tables and
    ''' fields, only fields that exist with Status True are kept, and each table's list goes to
    ''' SaveTableRows.
    ''' </summary>
    Friend Sub LoadFillXml(ByVal sXml As String, _
                           Optional ByVal tabId As Integer = 0, _
                           Optional ByVal bFirstInsertRecord As Boolean = False, _
                           Optional ByRef firstInsertRange As CellRange = Nothing, _
                           Optional ByVal bExistWareCondition As Boolean = False)
        Dim fldParts(), fieldNames(), childs() As String
        Dim bExistField As Boolean
        Dim dict As Hashtable
        Dim i, tabIdVal, j, fldCount As Integer
        Dim tempField As XlField
        Dim tSet As XmlElement
        Dim tab As XlTable
        Dim cellSet As XmlElement
        Dim sFldName, sFlds, sFldsFound, sTabId, sFieldName, tabName As String

        ' An empty string returns before any cell style is touched.
        If Len(sXml) = 0 Then Exit Sub

        ' Prompt-cell styles are cleared first and set again at the end; an error raised in
        ' between skips the restore.
        CalcEngine.ClearStyleOfFillPromptCell_All()
        _fillPromptXml.LoadXml(sXml)

        For Each cellSet In _fillPromptXml.DocumentElement.ChildNodes
            ' A leaf element lists table ids in "id" and "tabId|fieldName" pairs in "fid". A
            ' repeated table id in "id" makes Hashtable.Add throw.
            If Not cellSet.HasChildNodes Then
                childs = Split(cellSet.GetAttribute("id"), ",")
                fieldNames = Split(cellSet.GetAttribute("fid"), ",")
                dict = New Hashtable
                For Each sTabId In childs
                    dict.Add(sTabId, "")
                Next
                For Each sFieldName In fieldNames
                    ' A fid entry with no "|" throws on fldParts(1).
                    fldParts = Split(sFieldName, "|")
                    sTabId = fldParts(0)
                    sFldName = fldParts(1)
                    tabName = "T" & sTabId
                    tab = _tables.Item(tabName)
                    If tab IsNot Nothing Then
                        tempField = tab(sFldName)
                        If tempField IsNot Nothing AndAlso tempField.Status Then
                            dict(sTabId) = PubFunc.AppItemToList(sFldName, dict(sTabId), ",", False)
                        End If
                    End If
                Next
                ' Every listed id must name an existing table. The error message uses the i-th
                ' space-separated word of the "name" attribute, so that word lines up with the
                ' i-th id.
                For i = 0 To UBound(childs)
                    tabName = "T" & childs(i)
                    If Not _tables.Exists(tabName) Then
                        Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceText.GetText("R28606"), Split(cellSet.GetAttribute("name"), " ")(i)))
                    End If
                    tab = _tables.Item(tabName)
                    sFlds = CStr(dict(childs(i)))
                    SaveTableRows(tab, sFlds, False)
                Next
            Else
                ' An element with children names one table by its integer id, plus an optional
                ' "_headMark" suffix; each child element's id becomes field "F<id>".
                tabIdVal = CInt(cellSet.GetAttribute("id"))
                tabName = "T" & CStr(tabIdVal)
                sFlds = ""
                If cellSet.Attributes.GetNamedItem("headMark") IsNot Nothing Then
                    tabName = tabName & "_" & cellSet.GetAttribute("headMark")
                End If

                If _tables.Exists(tabName) Then
                    tab = _tables.Item(tabName)
                    For Each tSet In cellSet.ChildNodes
                        ' The string attribute is compared with 0 by late-bound conversion;
                        ' children with id 0 or less are ignored.
                        If tSet.GetAttribute("id") > 0 Then
                            tempField = tab("F" & tSet.GetAttribute("id"))
                            bExistField = (tempField IsNot Nothing)
                            If bExistField Then bExistField = tempField.Status
                            If bExistField Then
                                PubFunc.AppItemToList("F" & tSet.GetAttribute("id"), sFlds, ",", False)
                            End If
                        End If
                    Next

                    ' First-insert mode applies only to the table whose TabId equals tabId.
                    If Not SaveTableRows(tab, sFlds, bFirstInsertRecord And tab.TabId = tabId, firstInsertRange, bExistWareCondition, False) Then
                        Err.Raise(ErrorReporter.ErrNumber, , ErrorReporter.ErrDescription)
                    End If
                Else
                    ' When the named table does not exist, the fields are spread over sub-tables
                    ' T<id>_0, T<id>_1 and T<id>_2.
                    For Each tSet In cellSet.ChildNodes
                        If tSet.GetAttribute("id") > 0 Then
                            PubFunc.AppItemToList("F" & tSet.GetAttribute("id"), sFlds, ",", False)
                        End If
                    Next
                    i = 0
                    ' Always makes three passes, and each sub-table must exist. A field found in
                    ' one pass is removed from sFlds, so it is saved only to the first sub-table
                    ' that has it. For example, "F1,F2" with F1 only in _0 saves F1 there and
                    ' leaves F2 for _1 and _2. SaveTableRows runs even when nothing was found.
                    Do
                        tabName = "T" & CStr(tabIdVal) & "_" & CStr(i)
                        If Not _tables.Exists(tabName) Then
                            Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceText.GetText("R28607"), cellSet.GetAttribute("name")))
                        End If
                        tab = _tables.Item(tabName)
                        sFldsFound = ""
                        If Len(sFlds) > 0 Then
                            childs = Split(sFlds, ",")
                            fldCount = UBound(childs)
                            For j = 0 To fldCount
                                sFldName = childs(j)
                                tempField = tab(sFldName)
                                bExistField = (tempField IsNot Nothing)
                                If bExistField Then bExistField = tempField.Status
                                If bExistField Then
                                    PubFunc.AppItemToList(sFldName, sFldsFound, ",", False)
                                End If
                            Next
                        End If
                        If Len(sFldsFound) > 0 Then
                            sFlds = PubFunc.SetMinus(sFlds, sFldsFound, ",")
                        End If
                        If Not SaveTableRows(tab, sFldsFound, bFirstInsertRecord And tab.TabId = tabId, firstInsertRange, bExistWareCondition, False) Then
                            Err.Raise(ErrorReporter.ErrNumber, , ErrorReporter.ErrDescription)
                        End If
                        i = i + 1
                    Loop While i <= 2
                End If
            End If
        Next

        ' Reached only after every element was saved without an error.
        CalcEngine.SetStyleOfFillPromptCell_All()
    End Sub

    ''' <summary>
    ''' Clears the cells of each listed field through ClearRuleFillValues, limiting each field's
    ''' range by the first-insert range or by MaxRecLine, and queues the field's trigger rule when
    ''' the clear reports a trigger.
    ''' </summary>
    Private Sub FillFields(ByRef dictClearDB As Dictionary(Of String, Integer), _
                           ByRef t As XlTable, _
                           ByVal sFldIds As String, _
                           Optional ByVal opParam As Enum_RuleFillOp = Enum_RuleFillOp.opUpdate, _
                           Optional ByVal bFirstInsertRecord As Boolean = False, _
                           Optional ByRef firstInsertRange As CellRange = Nothing, _
                           Optional ByVal MaxRecLine As Integer = 1, _
                           Optional ByVal style As CESEnum_TabStyle = CESEnum_TabStyle.enumTabStyle_Row, _
                           Optional ByVal bClearAll As Boolean = False, _
                           Optional ByVal fldList As String = "", _
                           Optional ByVal bUnFilter As Boolean = False)
        Dim arrFlds() As String
        Dim bTriggered As Boolean

        If Len(sFldIds) = 0 Then Exit Sub

        ' An error ends the loop and is passed to the caller, so the fields after the failing
        ' one stay uncleared.
        Try
            Dim i As Integer
            Dim fld As XlField
            Dim rng As CellRange
            Dim sFldId As String

            If bUnFilter Then
                CalcEngine.SuspendAutoFilter(t.SheetId)
            End If
            arrFlds = Split(sFldIds, ",")
            For i = 0 To UBound(arrFlds)
                sFldId = arrFlds(i)
                ' Fields whose id is already in dictClearDB are skipped.
                If Not dictClearDB.ContainsKey(sFldId) Then
                    fld = t(sFldId)
                    ' The range is cloned so that narrowing it below does not change the field's
                    ' own range.
                    rng = fld.Rng.Clone()
                    If t.Style <> CESEnum_TabStyle.enumTabStyle_Attribute Then
                        ' In first-insert mode the field range is intersected with the inserted
                        ' range. For example, field rows 10 to 30 and inserted rows 15 to 17 give
                        ' 15 to 17.
                        If bFirstInsertRecord Then
                            If t.Style = CESEnum_TabStyle.enumTabStyle_Row Then
                                rng.r1 = ArrayHelper.Max(rng.r1, firstInsertRange.r1)
                                rng.r2 = ArrayHelper.Min(rng.r2, firstInsertRange.r2)
                            ElseIf t.Style = CESEnum_TabStyle.enumTabStyle_Col Then
                                rng.c1 = ArrayHelper.Max(rng.c1, firstInsertRange.c1)
                                rng.c2 = ArrayHelper.Min(rng.c2, firstInsertRange.c2)
                            ElseIf t.Style = CESEnum_TabStyle.enumTabStyle_Cross Then
                                rng.r1 = ArrayHelper.Max(rng.r1, firstInsertRange.r1)
                                rng.r2 = ArrayHelper.Min(rng.r2, firstInsertRange.r2)
                                rng.c1 = ArrayHelper.Max(rng.c1, firstInsertRange.c1)
                                rng.c2 = ArrayHelper.Min(rng.c2, firstInsertRange.c2)
                            End If
                        ElseIf MaxRecLine > 1 AndAlso (Not opParam = Enum_RuleFillOp.opClear And Not opParam = Enum_RuleFillOp.opAppend) Then
                            ' And binds tighter than Or, so this holds for row tables or for cross
                            ' tables cleared in row direction. Lines before MaxRecLine are kept:
                            ' r1 10 with MaxRecLine 4 becomes 13.
                            If t.Style = CESEnum_TabStyle.enumTabStyle_Row Or t.Style = CESEnum_TabStyle.enumTabStyle_Cross And style = CESEnum_TabStyle.enumTabStyle_Row Then
                                rng.r1 = rng.r1 + MaxRecLine - 1
                            ElseIf t.Style = CESEnum_TabStyle.enumTabStyle_Col Or t.Style = CESEnum_TabStyle.enumTabStyle_Cross And style = CESEnum_TabStyle.enumTabStyle_Col Then
                                rng.c1 = rng.c1 + MaxRecLine - 1
                            End If
                        End If
                    End If
                    ' The second argument is True when the field is neither locked nor hidden, or
                    ' when it has a link.
                    ClearRuleFillValues(opParam, rng, _
                                        Not fld.isLock And Not fld.isHidden Or Not fld.LinkType = Enum_LinkType.linkNone, _
                                        t.Style = CESEnum_TabStyle.enumTabStyle_Attribute, _
                                        fld.BaseType = CESEnum_BaseType.enumBaseType_Image, _
                                        Not fld.LinkType = Enum_LinkType.linkNone, _
                                        bClearAll, bTriggered)
                    ' Trigger rules are queued only for an update, or for a clear with bClearAll.
                    If bTriggered And Len(fld.triggerRule) > 0 And (opParam = Enum_RuleFillOp.opUpdate Or opParam = Enum_RuleFillOp.opClear And bClearAll) Then
                        AppendRulesById(fld.fldId, fld.triggerRule)
                    End If
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
            ' The filter is resumed only when the app setting asks for it, even if it was
            ' suspended above.
            If AppSettings.RestoreAutoFilter Then
                If bUnFilter Then
                    CalcEngine.ResumeAutoFilter(t.SheetId)
                End If
            End If
        End Try
    End Sub

End Class
