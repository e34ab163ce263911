' Keeps the cell ranges of a workbook's tables and fields in step with a source file, puts cell
' links over field ranges, runs a fixed sequence of steps after a case is opened, and drives two
' timers: one for timed rule queries and one for timed saves. createCaseAfterOpen calls
' ScheduleTimedRules and StartTimingSave last, so both timers start only after data, links, locks
' and protection are in place. Timed rules live in ExecTimes, and its first key is read as the
' next due time. ScheduleRule adds entries, ExecTimeQry consumes the due ones and reschedules
' them, and RaiseNextExecTime hands the earliest time to the host. Timed saves use the single
' value TimingSaveTime, where Date.MinValue means no save is scheduled.
Imports ObtaTor

Partial Friend Class AttachmentManager
    Inherits BookBase

    ''' <summary>
    ''' Returns True as soon as an active merged field with a MergeDependFld is found whose
    ''' dependency field has a formula in its top-left cell. Any exception is swallowed and reported
    ''' as False.
    ''' </summary>
    Private Function HasMergeDependFormula(ByVal xlTab As XlTable) As Boolean
        Dim hasFormula As Boolean
        Dim fld, depFld As XlField
        Dim i, j As Integer
        Try
            fld = Nothing
            depFld = Nothing
            hasFormula = False
            For i = 1 To xlTab.FieldNum
                fld = xlTab(i)
                With fld
                    If .Status AndAlso .isMerge AndAlso .MergeDependFld > 0 Then
                        For j = 1 To xlTab.FieldNum
                            depFld = xlTab(j)
                            ' Dependency fields are located by comparing fldId with the merged
                            ' field's MergeDependFld number.
                            If depFld.fldId = .MergeDependFld Then
                                ' Only the dependency field's top-left cell (r1, c1) is tested,
                                ' not the rest of its range.
                                hasFormula = m_xlOperator.CellHasFormula(depFld.sheetId, depFld.Rng.r1, depFld.Rng.c1)
                                If hasFormula Then
                                    Return True
                                End If
                                ' The search stops at the first field with the matching id even
                                ' when it has no formula, so a later field with the same id is
                                ' never checked.
                                Exit For
                            End If
                        Next
                    End If
                End With
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' For every active table on the given sheet that is not fixed-style, links are re-added on
    ''' each active linked field. The caller's style, start and count are passed on unchanged, and
    ''' AddFieldLinks drops any field whose range does not cover that window.
    ''' </summary>
    Private Sub RefreshLinksOnSheet(ByVal style As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal start As Integer, ByVal count As Integer)
        Dim curFld As XlField
        Dim curTab As XlTable
        Dim fldNum, i As Integer
        For Each curTab In _tables
            If curTab.Status AndAlso curTab.Style <> CESEnum_TabStyle.esTabFixed AndAlso curTab.SheetId = sheetId Then
                fldNum = curTab.FieldNum
                For i = 1 To fldNum
                    curFld = curTab(i)
                    If curFld.Status AndAlso curFld.LinkType <> Enum_LinkType.esLinkNone Then
                        AddFieldLinks(curFld, style, start, count)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns a row or column window into a rectangle inside the field and adds links over it. A
    ''' window that does not fit wholly inside the field's span is ignored.
    ''' </summary>
    Private Sub AddFieldLinks(ByVal fld As XlField, ByVal style As CESEnum_TabStyle, ByVal start As Integer, ByVal count As Integer)
        Dim c1, c2, r1, r2 As Integer
        Dim inRange As Boolean = False
        If style = CESEnum_TabStyle.esTabRows Then
            r1 = start
            r2 = start + count - 1
            ' Taken together, the four tests require the window to lie inside the field's rows.
            ' For example, with a field on rows 5–20, start 8 and count 3 give rows 8–10, which
            ' pass. Start 19 gives r2 = 21, which fails, so nothing is linked.
            inRange = fld.Rng.r1 <= r1 And fld.Rng.r2 >= r1 And fld.Rng.r1 <= r2 And fld.Rng.r2 >= r2
            If Not inRange Then Exit Sub
            ' Rows are limited to the window, while the columns are the field's full width.
            c1 = fld.Rng.c1
            c2 = fld.Rng.c2
        ElseIf style = CESEnum_TabStyle.esTabCols Then
            c1 = start
            c2 = start + count - 1
            inRange = fld.Rng.c1 <= c1 And fld.Rng.c2 >= c1 And fld.Rng.c1 <= c2 And fld.Rng.c2 >= c2
            If Not inRange Then Exit Sub
            ' Columns are limited to the window, while the rows are the field's full height.
            r1 = fld.Rng.r1
            r2 = fld.Rng.r2
        ElseIf style = CESEnum_TabStyle.esTabFixed Then
            r1 = fld.Rng.r1
            r2 = fld.Rng.r2
            c1 = fld.Rng.c1
            c2 = fld.Rng.c2
        End If
        ' For any other style, such as a cross table, all four bounds are still 0. The overload
        ' below then replaces each 0 with the field's own bound, so the whole field is linked.
        AddFieldLinks(fld, r1, c1, r2, c2)
    End Sub

    ''' <summary>
    ''' A bound of 0 means "use the field's own bound", so row or column 0 can never be requested
    ''' explicitly.
    ''' </summary>
    Private Sub AddFieldLinks(ByVal fld As XlField, Optional ByVal r1 As Integer = 0, Optional ByVal c1 As Integer = 0, Optional ByVal r2 As Integer = 0, Optional ByVal c2 As Integer = 0)
        If r1 = 0 Then r1 = fld.Rng.r1
        If r2 = 0 Then r2 = fld.Rng.r2
        If c1 = 0 Then c1 = fld.Rng.c1
        If c2 = 0 Then c2 = fld.Rng.c2
        ' This is called on the top-left cell before any link is added. It pairs with
        ' SetStyleOfLinkCellOnFld over the whole rectangle once the links exist.
        m_xlOperator.GetStyleOfLinkCellOnFld(fld.sheetId, r1, c1)
        ' One AddLink spans the whole rectangle only when the host value is not 3, the field is
        ' not merged and MergeLink is set. Otherwise a separate link is added for each cell.
        If AppInstance.Host <> 3 AndAlso Not fld.isMerge AndAlso TempProps.MergeLink Then
            ' The prompt style is none in view-only or preview mode or for a locked field, and
            ' normal otherwise.
            m_xlOperator.AddLink(fld.sheetId, r1, c1, "", "", False, True, r2, c2, _
                IIf(ViewOnly OrElse PreviewMode OrElse fld.isLock, CESEnum_SetPromptStyleType.esPromptNone, CESEnum_SetPromptStyleType.esPromptNormal))
        Else
            Dim i, j As Integer
            ' One link per cell: a field covering 2 rows by 3 columns gets 6 AddLink calls, each
            ' with zero extent.
            For i = r1 To r2
                For j = c1 To c2
                    m_xlOperator.AddLink(fld.sheetId, i, j, "", "", False, True, 0, 0, _
                        IIf(ViewOnly OrElse PreviewMode OrElse fld.isLock, CESEnum_SetPromptStyleType.esPromptNone, CESEnum_SetPromptStyleType.esPromptNormal))
                Next
            Next
        End If
        m_xlOperator.SetStyleOfLinkCellOnFld(fld.sheetId, r1, c1, r2, c2)
    End Sub

    '从USE文件中的fld与field相匹配，把field的地址从USE中更新出来
    Friend Sub setAllXlTableFlds(Optional ByVal setStatus As Boolean = True, Optional ByVal matchByFile As Boolean = True)
        Dim rngMoved As Boolean
        Dim isSame As Boolean = False
        Dim i As Integer, j As Integer, k As Integer
        Dim c1, c2, r1, r2 As Integer
        Dim minRow, minCol, maxRow, maxCol As Integer
        Dim fldCount As Integer
        Dim curFld As XlField
        Dim curTab As XlTable
        Dim fldsList As String
        Dim sheetId As Integer
        ' Each table is matched field by field, and its bounding range and field list are rebuilt
        ' from the fields that match.
        For i = 1 To _tables.Count()
            curTab = _tables.Item(i)
            ' This local keeps the table's RecNum from before matching, despite its name. It is
            ' compared again at the end of the pass to see whether RecNum changed.
            sheetId = curTab.RecNum
            fldCount = 0
            fldsList = ""
            ' Zero marks "not yet set" for the minimum row and column. The maximums need no marker
            ' because any real bound is larger than 0.
            minRow = 0
            minCol = 0
            maxRow = 0
            maxCol = 0
            rngMoved = False
            For j = 1 To curTab.FieldNum
                curFld = curTab(j)
                r1 = curFld.Rng.r1
                c1 = curFld.Rng.c1
                r2 = curFld.Rng.r2
                c2 = curFld.Rng.c2
                ' The field's current bounds are passed in, and whatever r1..c2 hold after the
                ' call becomes the field's range at InitRng. The return value marks whether the
                ' field matched.
                isSame = m_xlOperator.setFldRCByXlsFile(curTab.SheetId, curFld.fldId, r1, c1, r2, c2, curTab.Style, matchByFile, rngMoved)
                If setStatus Then
                    ' With setStatus, a field that did not match is deactivated, so from here on
                    ' the active fields are exactly the matched ones.
                    curFld.Status = isSame
                End If
                If isSame Then
                    fldCount += 1
                    With curFld
                        .InitRng(r1, c1, r2, c2)
                        ' The first matched field sets the minimum through the zero test. For
                        ' example, fields on rows 3–10 and 5–12 give minRow 3 and maxRow 12.
                        If minRow = 0 Or .Rng.r1 < minRow Then
                            minRow = .Rng.r1
                        End If
                        If minCol = 0 Or .Rng.c1 < minCol Then
                            minCol = .Rng.c1
                        End If
                        If .Rng.r2 > maxRow Then
                            maxRow = .Rng.r2
                        End If
                        If .Rng.c2 > maxCol Then
                            maxCol = .Rng.c2
                        End If
                        PubFunc.AppItemToList(.LocalName, fldsList, ",", False)
                        If setStatus Then
                            ' Each matched field's range is locked with normal prompt style. The
                            ' flag passed after True tells the call whether the table is
                            ' fixed-style.
                            m_xlOperator.SetRngLocked(.sheetId, .Rng.r1, .Rng.r2, .Rng.c1, .Rng.c2, True, curTab.Style = CESEnum_TabStyle.esTabFixed, CESEnum_SetPromptStyleType.esPromptNormal)
                        End If
                    End With
                End If
            Next
            If setStatus Then
                ' Every active field of a row table is stretched to the common first and last row of
                ' the matched fields, and of a column table to the common first and last column.
                If curTab.Style = CESEnum_TabStyle.esTabRows OrElse curTab.Style = CESEnum_TabStyle.esTabCols Then
                    For j = 1 To curTab.FieldNum
                        curFld = curTab(j)
                        If curFld.Status Then
                            If curTab.Style = CESEnum_TabStyle.esTabRows Then
                                ' With minRow 3 and maxRow 12, an active field in column 2 becomes
                                ' rows 3–12 in column 2. If nothing matched, no field is active
                                ' and nothing changes.
                                curFld.InitRng(minRow, curFld.Rng.c1, maxRow, curFld.Rng.c2)
                            Else
                                curFld.InitRng(curFld.Rng.r1, minCol, curFld.Rng.r2, maxCol)
                            End If
                        End If
                    Next
                End If
            End If
            If setStatus Then
                ' The table's count and comma-joined list of local names come only from matched
                ' fields.
                curTab.FieldCount = fldCount
                curTab.FldsList = fldsList
                If fldCount = 0 Then
                    ' A table with no matched field is deactivated, and its range is left as it
                    ' was.
                    curTab.Status = False
                Else
                    curTab.InitRng(minRow, minCol, maxRow, maxCol)
                End If
            ElseIf fldCount = curTab.FieldNum Then
                ' Without setStatus, the table's range is rebuilt only when every field matched.
                ' Fields are then stretched to the table's last row or column only, and each keeps
                ' its own first row or column.
                curTab.InitRng(minRow, minCol, maxRow, maxCol)
                If curTab.Style = CESEnum_TabStyle.esTabRows Then
                    For j = 1 To curTab.FieldNum
                        curFld = curTab(j)
                        With curFld
                            .InitRng(.Rng.r1, .Rng.c1, curTab.Rng.r2, .Rng.c2)
                        End With
                    Next
                ElseIf curTab.Style = CESEnum_TabStyle.esTabCols Then
                    For j = 1 To curTab.FieldNum
                        curFld = curTab(j)
                        With curFld
                            .InitRng(.Rng.r1, .Rng.c1, .Rng.r2, curTab.Rng.c2)
                        End With
                    Next
                End If
            End If
            ' If RecNum changed and the match reported a moved range, fields of other tables on
            ' the same sheet that start after this table's first row (row tables) or first column
            ' (column tables) are shifted by the change. For example, if RecNum goes from 5 to 8,
            ' a field on rows 15–20 moves to 18–23.
            If sheetId <> curTab.RecNum Then
                If rngMoved Then
                    For k = 1 To _tables.Count()
                        Dim otherTab As XlTable = _tables.Item(k)
                        ' The table itself is skipped by TabId so that its own fields are not
                        ' shifted twice.
                        If otherTab.TabId = curTab.TabId Then
                            Continue For
                        End If
                        If otherTab.SheetId <> curTab.SheetId Then
                            Continue For
                        End If
                        For j = 1 To otherTab.FieldNum
                            curFld = otherTab(j)
                            With curFld
                                If .Rng.r1 > curTab.Rng.r1 AndAlso curTab.Style = CESEnum_TabStyle.esTabRows Then
                                    .InitRng(.Rng.r1 + curTab.RecNum - sheetId, .Rng.c1, .Rng.r2 + curTab.RecNum - sheetId, .Rng.c2)
                                ElseIf .Rng.c1 > curTab.Rng.c1 AndAlso curTab.Style = CESEnum_TabStyle.esTabCols Then
                                    .InitRng(.Rng.r1, .Rng.c1 + curTab.RecNum - sheetId, .Rng.r2, .Rng.c2 + curTab.RecNum - sheetId)
                                End If
                            End With
                        Next
                    Next
                End If
            End If
        Next
    End Sub

    Friend Function createCaseAfterOpen(ByVal lockFlds As String, _
        ByVal hideFlds As String, _
        ByVal triggerFlds As String, _
        Optional ByRef initFlds As Boolean = False, _
        Optional ByVal showAllData As Boolean = False, _
        Optional ByVal refreshLinks As Boolean = False, _
        Optional ByVal useFileNum As String = "", _
        Optional ByVal deleteTempFiles As Boolean = False _
        ) As Boolean
        ' These flags record whether this call itself turned off screen refresh and events, so the
        ' Finally block restores only what was turned off here.
        Dim screenOff As Boolean = False
        Dim eventsOff As Boolean
        eventsOff = False
        Try
            Dim triggerRules, sheetMap As Dictionary(Of String, String)
            Dim triggerRuleNames, mapName, picFlds As String
            triggerRules = New Dictionary(Of String, String)
            sheetMap = New Dictionary(Of String, String)
            triggerRuleNames = ""
            mapName = ""
            ' The sheet map is used only when a map name is set. Otherwise an empty dictionary and
            ' an empty name go to the trigger-rule calls.
            If Not String.IsNullOrEmpty(SheetMapName) Then
                mapName = SheetMapName
                sheetMap = SheetNameMap
            End If
            ' Screen refresh is turned off only when the operator reports an Excel version older
            ' than 2013.
            If Not m_xlOperator.IsEqualOrGreaterExcel2013 Then
                screenOff = DisableScreenRefresh()
            End If
            eventsOff = DisableEvents()
            LastMessage = ""
            If initFlds Then
                ' Re-initialising re-matches every field against the file and rewrites the field
                ' and table status before anything else reads them.
                setAllXlTableFlds(True, True)
            End If
            If Not ViewOnly And Not PreviewMode Then
                m_xlOperator.ApplyPromptStyle(GetWorkSectionPromptStyle())
            End If
            ApplyFieldValidation()
            ' Switch takes the first true case: a new case gives the New op, then view-only gives
            ' View, and otherwise Open is used. When AppendCommaFlag is set, a comma and the
            ' Append op are joined to the Open value.
            AppendQueryRules(CStr(Switch(IsNewCase, Enum_esRuleOp.esOpNew, _
                ViewOnly, Enum_esRuleOp.esOpView, _
                True, Enum_esRuleOp.esOpOpen & IIf(AppendCommaFlag, "," & CStr(Enum_esRuleOp.esOpAppend), ""))))
            ' Trigger rules are only collected here. They run at ExecTriggerRules, once data,
            ' pictures and links are in place.
            If Len(triggerFlds) > 0 Then
                GetTriggerRulesOnFields(triggerFlds, triggerRules, triggerRuleNames, sheetMap, mapName)
                ' For a new case without showAllData, only the trigger fields get their data
                ' shown.
                If IsNewCase And Not showAllData Then
                    ShowDataOnFields(triggerFlds, True, False, False)
                End If
            End If
            If Not ViewOnly And Not PreviewMode Then
                ' In edit mode, the listed fields are locked. Formula cells are locked only when
                ' LockFormula is set and LockSheetIds is not empty.
                ApplyFieldLocks(lockFlds, CESEnum_SetPromptStyleType.esPromptLocked)
                If _tempProperties.LockFormula AndAlso HasLockSheets() Then
                    LockFormulaCells()
                End If
            Else
                ' In view or preview mode, no field locks are applied. LockSheetIds becomes "*",
                ' which LockFormulaCells treats as every sheet, when ProtectOnOpen is set, and is
                ' empty otherwise.
                LockSheetIds = CStr(IIf(_tempProperties.ProtectOnOpen, "*", ""))
            End If
            If Len(hideFlds) > 0 Then
                HideFields(hideFlds)
            End If
            If Not ViewOnly And Not PreviewMode Then
                ProcessWaitingDropDowns(True, False)
            End If
            ' Data is shown for an existing case or when showAllData is set. After
            ' re-initialising, only system data and the picture-link fields are shown.
            If Not IsNewCase Or showAllData Then
                If Not initFlds Then
                    ' The formula-cell cache is opened before ShowData and shown after it, so the
                    ' data load runs inside that bracket.
                    m_xlOperator.CacheFormulaCell_init()
                    ShowData()
                    m_xlOperator.CacheFormulaCell_show()
                Else
                    ShowSysData()
                    picFlds = Tables.PicLinkFlds()
                    If picFlds.Length > 0 Then
                        ShowDataOnFields(picFlds, True, False, False)
                    End If
                End If
            End If
            ESLogic.ShowTookTime("Open后show_pic前")
            CreateFormControls()
            If PendingRefresh Then
                ' Pictures are synchronised only when a refresh is pending. The temp-file flag
                ' goes with them before the files are deleted below.
                SyncCasePictures(True, deleteTempFiles, True, False, True)
            End If
            If deleteTempFiles Then
                ' A failed delete throws into the Catch block, which skips every later step and
                ' makes the function return False.
                For Each tmpFile As String In TempFiles
                    IO.File.Delete(tmpFile)
                Next
            End If
            SyncCaseLinks(True, refreshLinks)
            If AutoSaveFlag Then
                ApplyCellFormats(True)
            End If
            ' The collected trigger rules run now, after data, pictures and links are in place.
            ExecTriggerRules(triggerRules, triggerRuleNames, sheetMap, mapName, False, Nothing, True)
            ApplyLinkStyles()
            ApplyFillPromptStyles(lockFlds)
            ' Protection and open settings come after all cell writes, and the timers start last.
            ProtectWorkbook(0)
            ApplyOpenSettings()
            ScheduleTimedRules()
            StartTimingSave()
            m_xlOperator.CachedActiveCellReselect()
            ' True is returned only when every step completed. After an exception, the error is
            ' recorded and the default False is returned.
            createCaseAfterOpen = True
        Catch ex As Exception
            ErrorReporter.SetError(ex, -1)
        Finally
            If screenOff Then
                EnableScreenRefresh()
            End If
            If eventsOff Then
                EnableEvents()
            End If
        End Try
    End Function

    Friend ReadOnly Property HasExecTimes As Boolean
        Get
            Return ExecTimes.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Returns Date.MinValue when nothing is scheduled, and otherwise the first key, which is read
    ''' as the earliest time.
    ''' </summary>
    Friend ReadOnly Property NextExecTime As Date
        Get
            If ExecTimes.Count = 0 Then
                Return Date.MinValue
            Else
                Return CDate(ExecTimes.GetKey(0))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Runs every ExecTimes entry whose time is at or before curTime, to the second. Rules whose
    ''' before-exec stop condition holds are left out, and the rest run in one ExecRuleQueries call.
    ''' The due entries are then removed, and each rule that ran is rescheduled unless its
    ''' after-exec stop condition holds. For example, with entries at 10:00:00 for "A,B" and at
    ''' 10:00:30 for "C", and curTime 10:00:10, only the first entry is due. If B's stop condition
    ''' holds, only A runs and is rescheduled.
    ''' </summary>
    Friend Sub ExecTimeQry(ByVal curTime As Date)
        Dim ruleNames As String
        Dim isDue As Boolean
        Dim dueCount As Integer
        Dim rule As cRuleQry
        Dim execNames As String
        Dim key As Object
        Dim names() As String
        Dim execList() As String
        Dim i, j, k As Integer
        If ExecTimes.Count = 0 Then Exit Sub
        Try
            ruleNames = ""
            execNames = ""
            isDue = True
            dueCount = 0
            For Each key In ExecTimes.Keys
                ' A key counts as due when it is not later than curTime, measured in whole
                ' seconds.
                isDue = DateDiff(DateInterval.Second, CDate(key), curTime) >= 0
                If isDue Then
                    ruleNames = CStr(ExecTimes(key))
                    ' Each entry's value is read as a comma-separated list of rule names.
                    names = Split(ruleNames, ",")
                    For Each ruleName As String In names
                        rule = Queries.Find(Function(q) q.RuleName = ruleName)
                        If Not CheckStopCond(rule, CESEnum_RuleQryStopCondJudgeAt.esBeforeExec) Then
                            PubFunc.MergeSet(execNames, ruleName, ",")
                        End If
                    Next
                    dueCount += 1
                Else
                    ' The walk stops at the first key that is not due, which relies on the keys
                    ' being in time order.
                    Exit For
                End If
            Next
            If Len(execNames) > 0 Then
                ExecRuleQueries(execNames, True, False, False, Nothing, Nothing, "", Nothing, "", True)
                For i = 0 To dueCount - 1
                    ' Exactly the due entries are dropped from the front of the list.
                    ExecTimes.RemoveAt(0)
                Next
                execList = Split(execNames, ",")
                For j = 0 To UBound(execList)
                    ruleNames = execList(j)
                    rule = Queries.Find(Function(q) q.RuleName = ruleNames)
                    If Not CheckStopCond(rule, CESEnum_RuleQryStopCondJudgeAt.esAfterExec) Then
                        ' Rescheduling skips the start condition and counts the next interval from
                        ' now.
                        ScheduleRule(rule, False)
                    End If
                Next
            Else
                For k = 0 To dueCount - 1
                    ' Due entries are dropped even when every rule in them was stopped, so those
                    ' rules stop repeating.
                    ExecTimes.RemoveAt(0)
                Next
            End If
            ' The host is given the new earliest time, if any entry is left.
            RaiseNextExecTime()
        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, "xlCaseBook.ExecTimeQry", AppInstance.ExcelAppHwnd)
        End Try
    End Sub

    ''' <summary>
    ''' Every rule whose comma-separated Op list contains the timing op is scheduled, with its start
    ''' condition checked, and the host then gets the earliest time.
    ''' </summary>
    Private Sub ScheduleTimedRules()
        Dim rule As cRuleQry
        Dim i As Integer
        For i = 0 To Queries.Count - 1
            rule = Queries.Item(i)
            If PubFunc.ItemExists(CStr(Enum_esRuleOp.esOpTiming), rule.Op, ",") Then
                ScheduleRule(rule, True)
            End If
        Next
        RaiseNextExecTime()
    End Sub

    Private Sub ScheduleRule(ByRef rule As cRuleQry, Optional ByVal checkStart As Boolean = True)
        Dim execTime As Date
        If checkStart AndAlso Not CheckStartCond(rule) Then Exit Sub
        ' A rule that already has a pending entry is not added a second time.
        If ArrayHelper.ValueExists(rule.RuleName, ExecTimes) Then Exit Sub
        ' The interval runs from now in minutes or seconds, depending on the rule's IntervalUnit.
        execTime = DateAdd(IIf(rule.IntervalUnit = CESEnum_TimeUnit.esMinute, DateInterval.Minute, DateInterval.Second), rule.HInterval, Now)
        ' The time is rebuilt as today plus a whole number of seconds. For example, now 09:15:20
        ' plus 2 minutes gives 09:17:20, which is 33440 seconds after midnight.
        execTime = DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, Today, execTime), Today)
        ArrayHelper.AddSortedItem(execTime, rule.RuleName, ExecTimes)
    End Sub

    Private Sub RaiseNextExecTime()
        If ExecTimes.Count > 0 Then
            ' The host gets the earliest pending time together with the book name.
            AppState.XlMain.RaiseOnTime(CDate(ExecTimes.GetKey(0)), BookName)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the rule's judgement point equals judgeAt, its stop spec is not
    ''' empty, and the rule agent answers true. Errors are echoed and count as False.
    ''' </summary>
    Private Function CheckStopCond(ByVal rule As cRuleQry, ByVal judgeAt As CESEnum_RuleQryStopCondJudgeAt) As Object
        If rule.StopCondJudgeAt <> judgeAt Then
            Return False
        ElseIf String.IsNullOrEmpty(rule.StopCondSpec) Then
            Return False
        Else
            Dim destTab As XlTable
            Dim condSpec As String
            Try
                ' The destination table is found by local name, and fill XML for that table is
                ' loaded before the condition is judged.
                destTab = _tables.Item(rule.DestTabLocalName)
                condSpec = _ruleAgent.getRepVar(rule.StopCondSpec)
                LoadFillXml(condSpec, destTab.TabId, False, Nothing, True)
                If _ruleAgent.AnswerIsTrue(rule.StopCondSpec, SysCode, CondParamOne, _caseKey, CondParamTwo) Then
                    Return True
                End If
                ' The agent's error number is checked only after a false answer. A non-zero number
                ' is turned into an exception and echoed by the Catch below.
                If _ruleAgent.ErrNumber <> 0 Then
                    Throw New ESCustomedException(_ruleAgent.ErrDescription, _ruleAgent.ErrNumber)
                End If
            Catch ex As Exception
                ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, ex.Message, "ExecStopCond", True, False)
            End Try
            Return False
        End If
    End Function

    ''' <summary>
    ''' An empty start spec passes at once. Otherwise fill XML is loaded with table id 0, and True
    ''' is returned when the rule agent answers true.
    ''' </summary>
    Private Function CheckStartCond(ByVal rule As cRuleQry) As Object
        If String.IsNullOrEmpty(rule.StartCondSpec) Then
            CheckStartCond = True
        Else
            Dim condSpec As String
            Try
                condSpec = _ruleAgent.getRepVar(rule.StartCondSpec)
                LoadFillXml(condSpec, 0, False, Nothing, True)
                If _ruleAgent.AnswerIsTrue(rule.StartCondSpec, SysCode, CondParamOne, _caseKey, CondParamTwo) Then
                    Return True
                End If
                If _ruleAgent.ErrNumber <> 0 Then
                    Throw New ESCustomedException(_ruleAgent.ErrDescription, _ruleAgent.ErrNumber)
                End If
            Catch ex As Exception
                ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, ex.Message, "ExecStartCond", True, False)
            End Try
        End If
    End Function

    Friend ReadOnly Property LastTimingSave As Date
        Get
            Return TimingSaveTime
        End Get
    End Property

    Friend ReadOnly Property HasTimingSave As Boolean
        Get
            ' Date.MinValue means no timed save is scheduled.
            Return TimingSaveTime <> Date.MinValue
        End Get
    End Property

    ''' <summary>
    ''' Saves the case at its scheduled time and then schedules the next save. In view-only mode it
    ''' returns before rescheduling, so the chain of timed saves ends.
    ''' </summary>
    Friend Sub ExecTimingSave(ByVal curTime As Date)
        If TimingSaveTime = Date.MinValue Then Exit Sub
        Try
            If ViewOnly Then
                Exit Sub
            End If
            Dim msg As String
            Dim hasSavePath As Boolean = False
            ' Whether a save path exists decides two of SaveCase's flags, one set to the value and
            ' one to its opposite.
            If Not String.IsNullOrEmpty(SavePath) Then
                hasSavePath = True
            End If
            msg = ""
            AppState.XlMain.SaveCase(False, True, False, hasSavePath, msg, Not hasSavePath)
            If Not String.IsNullOrEmpty(msg) Then
                ErrorControl.EchoMsg(msg)
            End If
            ' The next save is counted from after this save has finished.
            SetNextTimingSave()
            RaiseTimingSave()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Friend Sub StartTimingSave()
        ' Nothing is scheduled unless timed saving is enabled in the temp properties.
        If Not _tempProperties.TimingSave Then Exit Sub
        SetNextTimingSave()
        RaiseTimingSave()
    End Sub

    Private Sub SetNextTimingSave()
        Dim nextTime As Date
        nextTime = DateAdd(IIf(_tempProperties.TimingSaveIntervalUnit = CESEnum_TimeUnit.esMinute, DateInterval.Minute, DateInterval.Second), _tempProperties.TimingSaveInterval, Now)
        ' As in ScheduleRule, the time is reduced to today plus whole seconds.
        nextTime = DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, Today, nextTime), Today)
        TimingSaveTime = nextTime
    End Sub

    Private Sub RaiseTimingSave()
        AppState.XlMain.RaiseOnTimingSave(TimingSaveTime, BookName)
    End Sub

    ''' <summary>
    ''' For tables on the sheets in LockSheetIds, or on every sheet when it is "*", formulas are
    ''' locked over each unlocked field's range. Fields where LockFormula returns True are marked
    ''' done.
    ''' </summary>
    Private Sub LockFormulaCells()
        Dim i, j As Integer
        Dim curTab As XlTable
        For i = 1 To _tables.Count()
            curTab = _tables.Item(i)
            If LockSheetIds = "*" OrElse PubFunc.ItemExists(CStr(curTab.SheetId), LockSheetIds, ",") Then
                For j = 1 To curTab.FieldNum
                    With curTab(j)
                        If Not .isLock AndAlso m_xlOperator.LockFormula(.sheetId, .Rng.r1, .Rng.c1, .Rng.r2, .Rng.c2, curTab.Style = CESEnum_TabStyle.esTabFixed) Then
                            .lockeFormulaDone = True
                        End If
                    End With
                Next
            End If
        Next
    End Sub

    Private Function HasLockSheets() As Boolean
        Return Not String.IsNullOrEmpty(LockSheetIds)
    End Function

    ''' <summary>
    ''' Does nothing unless lock tracking is enabled. Otherwise links are re-added for every linked
    ''' field of every table, active or not.
    ''' </summary>
    Private Sub ApplyLinkStyles()
        Dim lockedSheets As Dictionary(Of String, Integer)
        Dim i, start, count, sheetId, fldNum As Integer
        Dim curFld As XlField
        Dim curTab As XlTable
        If Not LockTrackingEnabled Then Exit Sub
        lockedSheets = New Dictionary(Of String, Integer)
        For Each curTab In _tables
            fldNum = curTab.FieldNum
            For i = 1 To fldNum
                sheetId = curTab.SheetId
                curFld = curTab(i)
                If curFld.LinkType <> Enum_LinkType.esLinkNone Then
                    ' In view-only mode, each sheet gets a single SetRngLocked call on cell (1,
                    ' 1), the first time one of its linked fields is seen.
                    If ViewOnly AndAlso Not lockedSheets.ContainsKey(CStr(sheetId)) Then
                        m_xlOperator.SetRngLocked(sheetId, 1, 1, 1, 1, False, True, CESEnum_SetPromptStyleType.esPromptNone)
                        lockedSheets.Add(CStr(sheetId), 0)
                    End If
                    If curTab.Style = CESEnum_TabStyle.esTabFixed Then
                        ' For fixed tables only count is set. AddFieldLinks ignores the window for
                        ' this style and links the whole field.
                        count = 1
                    ElseIf curTab.Style = CESEnum_TabStyle.esTabRows OrElse curTab.Style = CESEnum_TabStyle.esTabCross AndAlso curFld.headMark = 1 Then
                        start = curFld.Rng.r1
                        count = curFld.Rng.r2 - start + 1
                    ElseIf curTab.Style = CESEnum_TabStyle.esTabCols OrElse curTab.Style = CESEnum_TabStyle.esTabCross AndAlso curFld.headMark = 2 Then
                        ' The window is the field's own columns, so it always fits inside the
                        ' field and the whole field is linked.
                        start = curFld.Rng.c1
                        count = curFld.Rng.c2 - start + 1
                    End If
                    ' Cross tables pass their own style, so AddFieldLinks falls back to the
                    ' field's full range whatever start and count hold.
                    AddFieldLinks(curFld, curTab.Style, start, count)
                End If
            Next
        Next
    End Sub

End Class
