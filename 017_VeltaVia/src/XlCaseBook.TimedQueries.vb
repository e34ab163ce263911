' Handles timed work for a case workbook and the setup it relies on: loading its tables and rule
' sets, then locking, validation and link settings on its sheets. Timed rule queries wait in
' m_oTimeRulesBySort, a list sorted by due time with rule names as values. CalExecQry adds
' entries, OnTime reports the earliest one through CesControl, and ExecTimeQry runs and
' reschedules the entries that are due. Timed saving uses a single due time in m_dTimingSaveDate,
' with Date.MinValue meaning no save is scheduled. InitTables_ sets the link flags that SetLinkTo_
' reads, and InitForRule fills m_oRuleQrys, which InitExecQry and ExecTimeQry search.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESCommonClass
Imports EsBarcode
Imports ESSignPad
Imports PribeVo

Imports ClESRule.CESEnum_RulePredefinedFmls

Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Runs when the raised due time arrives, and can also run late. Every entry due at or before
    ''' execTime is applied in one Rule_Apply call, then each of those rules is rescheduled and the
    ''' next earliest time is raised.
    ''' </summary>
    Friend Sub ExecTimeQry(ByVal execTime As Date)
        If m_oTimeRulesBySort.Count = 0 Then
            Exit Sub
        End If
        Dim i As Integer
        Dim bh As String
        Dim bhs() As String
        Dim bHas As Boolean
        Dim qry As cRuleQry

        Try

            bh = ""
            Dim bhsAll As String = ""
            bHas = True
            ' The list is sorted, so the loop stops at the first entry not yet due; entries are
            ' taken from index 0 and removed, so none runs twice.
            Do While bHas AndAlso m_oTimeRulesBySort.Count > 0
                ' A key equal to execTime counts as due, because the difference is 0 or more
                ' seconds.
                bHas = DateDiff(DateInterval.Second, CDate(m_oTimeRulesBySort.GetKey(0)), execTime) >= 0
                If bHas Then
                    bh = m_oTimeRulesBySort.GetByIndex(0)
                    ' Joins rule names into one cstrDot-separated string, so that Split can break
                    ' it back up below.
                    MergeSet(bhsAll, bh, cstrDot)
                    m_oTimeRulesBySort.RemoveAt(0)
                End If
            Loop
            If Len(bhsAll) = 0 Then Exit Sub

            Rule_Apply(bhsAll, True, False, False, Nothing, Nothing, "", Nothing, "")

            bhs = Split(bhsAll, cstrDot)
            For i = 0 To UBound(bhs)
                bh = bhs(i)
                qry = m_oRuleQrys.Find(Function(x) x.RuleName = bh)
                ' Rescheduling goes through CalExecQry, so a rule whose start condition now fails
                ' is not queued again.
                CalExecQry(qry)
            Next i
            OnTime()
        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, cProcExecTimeQry, AppInstance.ExcelAppHwnd)
        End Try

    End Sub

    ''' <summary>
    ''' Schedules every rule query whose Op list, split on cstrDot, contains item 8, then raises the
    ''' earliest due time.
    ''' </summary>
    Private Sub InitExecQry()
        Dim qry As cRuleQry
        Dim i As Integer
        For i = 0 To m_oRuleQrys.Count - 1
            qry = m_oRuleQrys.Item(i)
            If ItemExists(CStr(8), qry.Op, cstrDot) Then
                CalExecQry(qry)
            End If
        Next i
        OnTime()
    End Sub

    ''' <summary>
    ''' Queues one rule query to run HInterval minutes or seconds from now. A rule already in the
    ''' list is skipped, so each name is queued at most once.
    ''' </summary>
    Private Sub CalExecQry(ByRef qry As cRuleQry, Optional ByVal checkStartCond As Boolean = True)
        If checkStartCond AndAlso Not Me.ExecStartCond(qry) Then Exit Sub
        If ModESClient.SortExistsObj(qry.RuleName, m_oTimeRulesBySort) Then Exit Sub
        ' Any IntervalUnit other than Minutes counts as seconds.
        Dim d As Date = DateAdd(IIf(qry.IntervalUnit = CESEnum_TimeUnit.Minutes, DateInterval.Minute, DateInterval.Second), qry.HInterval, Now)
        ' Rebuilds d as midnight plus a whole number of seconds. For example, Now 10:00:00 with 5
        ' minutes gives 10:05:00, which is 36300 seconds after midnight. Intervals that pass
        ' midnight still work, because the count can exceed 86400.
        d = DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, Today, d), Today)
        ModESClient.SortAppendObjs(d, qry.RuleName, m_oTimeRulesBySort)
    End Sub

    ''' <summary>
    ''' Raises only the earliest pending time; an empty list raises nothing.
    ''' </summary>
    Private Sub OnTime()
        If m_oTimeRulesBySort.Count > 0 Then
            CesControl.RaiseOnTime(CDate(m_oTimeRulesBySort.GetKey(0)), m_sFullName)
        End If
    End Sub

    Friend ReadOnly Property ExecTimeTimingSave() As Date
        Get
            Return m_dTimingSaveDate
        End Get
    End Property

    Friend ReadOnly Property HasExecTimingSave() As Boolean
        Get
            Return m_dTimingSaveDate <> Date.MinValue
        End Get
    End Property

    ''' <summary>
    ''' Saves the case at its timed point and then sets the next point. A read-only book returns
    ''' before rescheduling, so its timer stops.
    ''' </summary>
    Friend Sub ExecTimingSave(ByVal execTime As Date)
        If m_dTimingSaveDate = Date.MinValue Then Exit Sub
        Try
            If m_bReadOnly Then Exit Sub

            Dim bNewVer As Boolean = False
            ' A non-empty m_sWiId requests a new version on save.
            If Not String.IsNullOrEmpty(m_sWiId) Then
                bNewVer = True
            End If

            Dim sErr As String
            sErr = ""
            CesControl.CaseSave(bNewVer, sErr)

            ' A save error is only shown; the next timed save is still scheduled.
            If Not String.IsNullOrEmpty(sErr) Then
                ErrorControl.EchoMsg(sErr)
            End If

            CalExecTimingSave()
            OnTimingSave()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Starts timed saving only when the template property enables it; otherwise m_dTimingSaveDate
    ''' stays at Date.MinValue.
    ''' </summary>
    Friend Sub InitTimingSave()
        If Not m_oTmpProp.TimingSave Then Exit Sub
        CalExecTimingSave()
        OnTimingSave()
    End Sub

    ''' <summary>
    ''' Uses the same due-time method as CalExecQry: now plus the interval, kept as whole seconds
    ''' after midnight. Any unit other than eut_Minute counts as seconds.
    ''' </summary>
    Private Sub CalExecTimingSave()
        Dim dtSortV As Date
        dtSortV = DateAdd(IIf(m_oTmpProp.TimingSaveIntervalUnit = CESEnum_TimeUnit.eut_Minute, DateInterval.Minute, DateInterval.Second), m_oTmpProp.TimingSaveInterval, Now)
        dtSortV = DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, Today, dtSortV), Today)
        m_dTimingSaveDate = dtSortV
    End Sub

    Private Sub OnTimingSave()
        CesControl.RaiseOnTimingSave(m_dTimingSaveDate, m_sFullName)
    End Sub

    ''' <summary>
    ''' Locks formula cells in every field of the protected sheets, or of all sheets when the list
    ''' is cstrAll. lockeFormulaDone is set only when the operator reports success; fields with
    ''' isLock set are left alone.
    ''' </summary>
    Private Sub LockFormula_()
        Dim oTab As XlTable
        Dim isField As XlField
        Dim j As Integer
        Dim i As Integer
        For i = 1 To m_oXlTabs.Count
            oTab = m_oXlTabs.Item(i)
            If m_sProtectSheetIds = cstrAll OrElse ItemExists(oTab.SheetId, m_sProtectSheetIds, cstrDot) Then
                For j = 1 To oTab.FieldNum
                    isField = oTab.Item(j)
                    With isField
                        If Not .isLock Then
                            If m_oOperator.LockFormula(.sheetId, .Rng.r1, .Rng.c1, .Rng.r2, .Rng.c2, oTab.Style = CESEnum_TabStyle.simple) Then
                                .lockeFormulaDone = True
                            End If
                        End If
                    End With
                    isField = Nothing
                Next j
            End If
        Next i
    End Sub

    Private Function IfNeedProtect() As Boolean
        IfNeedProtect = Not String.IsNullOrEmpty(m_sProtectSheetIds)
    End Function

    ''' <summary>
    ''' Adds links for every field whose LinkType is not NoLink. In a read-only book each sheet is
    ''' unprotected once, tracked in alreadySheetIds, before links are added.
    ''' </summary>
    Private Sub SetLinkTo_()
        If Not m_bHasLinkTo Then Exit Sub
        Dim alreadySheetIds As New Dictionary(Of String, Integer)
        Dim iCol As Integer
        Dim beginCol As Integer
        Dim c1 As Integer
        Dim intColNum As Integer
        Dim sheetId As Integer
        Dim oXlFld As XlField
        Dim oxlTab As XlTable

        For Each oxlTab In m_oXlTabs
            intColNum = oxlTab.FieldNum
            For iCol = 1 To intColNum
                sheetId = oxlTab.SheetId
                oXlFld = oxlTab(iCol)
                With oXlFld
                    If .LinkType <> Enum_LinkType.NoLink Then
                        If m_bReadOnly AndAlso Not alreadySheetIds.ContainsKey(sheetId) Then
                            m_oOperator.Macro_unProtectSheet(sheetId, 1, 1, 1, 1, False, True)
                            alreadySheetIds.Add(sheetId, 0)
                        End If
                        If oxlTab.Style = CESEnum_TabStyle.simple Then
                            beginCol = 1
                        ElseIf oxlTab.Style = CESEnum_TabStyle.byRow OrElse oxlTab.Style = CESEnum_TabStyle.cross AndAlso .headMark = 1 Then
                            c1 = .Rng.r1
                            beginCol = .Rng.r2 - c1 + 1
                        ElseIf oxlTab.Style = CESEnum_TabStyle.byCol OrElse oxlTab.Style = CESEnum_TabStyle.cross AndAlso .headMark = 2 Then
                            c1 = .Rng.c1
                            beginCol = .Rng.c2 - c1 + 1
                        End If
                        AddLink_byFld(oXlFld, oxlTab.Style, c1, beginCol)
                    End If
                End With
            Next iCol
        Next
    End Sub

    ''' <summary>
    ''' Sets date validation, formula validation and, for editable books, lock functions field by
    ''' field. The sheet is protected once at the end, and only if a SetLockFunc call set
    ''' hasSetProtect.
    ''' </summary>
    Private Sub SetValid_()
        Dim iCol As Integer
        Dim hasSetProtect As Boolean
        Dim oxlTab As XlTable
        Dim oXlFld As XlField
        On Error GoTo L1
        For Each oxlTab In m_oXlTabs
            With oxlTab
                For iCol = 1 To .FieldNum
                    oXlFld = .Item(iCol)
                    With oXlFld
                        If .BaseType = CESEnum_BaseType.eTMDbFieldDate Then
                            ' The two validation calls take the range in different orders: r1, r2,
                            ' c1, c2 here and r1, c1, r2, c2 below.
                            m_oOperator.SetValidOfArea(.sheetId, .Rng.r1, .Rng.r2, .Rng.c1, .Rng.c2, .TimeFmt)
                        End If
                        If .BaseType = CESEnum_BaseType.eTMInsDT Then
                            m_oOperator.SetValidOfArea_formula(.sheetId, .Rng.r1, .Rng.c1, .Rng.r2, .Rng.c2)
                        End If
                        If Not m_bReadOnly Then
                            m_oOperator.SetLockFunc(.sheetId, .Rng.r1, .Rng.r2, .Rng.c1, .Rng.c2, CInt(.BaseType), .l, hasSetProtect)
                        End If
                    End With
                    oXlFld = Nothing
                Next iCol
            End With
        Next

L0:
        If hasSetProtect Then
            m_oOperator.Macro_sheetProtect()
        End If

        Exit Sub

' Any error is reported and skips the remaining fields, but control still passes to L0, so
' protection already requested is applied.
L1:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, cModName, True)
        Resume L0
    End Sub

    ''' <summary>
    ''' Loads the rule sets for this template and workflow, then builds the rule agent and field
    ''' trigger rules. m_oRuleQrys must be filled first, because Rule_initAgent_ copies it.
    ''' </summary>
    Friend Sub InitForRule()
        Dim buff As New CESType_FilterRule

        buff.rtIds = m_sRtId
        buff.RuleType = CStr(0)
        If m_iWftId > 0 Then buff.wftId = m_iWftId
        m_oRuleQrys = SimpleQry.GetRuleQrys(buff, True)

        m_oRuleMail = New cRuleInsDTs
        buff.RuleType = CStr(6)
        m_oRuleMail = SimpleQry.GetRulesMail(buff)

        m_oRuleUpdsManualExec = New cRules
        ' The filter is reused: the previous RuleType is cleared here, while rtIds and wftId carry
        ' over.
        buff.RuleType = ""
        buff.SuperRuleType = 2
        buff.Op = CStr(4)
        Dim oRuleBaseRepo As New cRuleBaseRepo
        oRuleBaseRepo.Connect(g_newConnState, "", "")
        m_oRuleUpdsManualExec = oRuleBaseRepo.GetAll(buff)
        ' A failed load is reported, and setup goes on with an empty m_oRuleUpdsManualExec.
        If m_oRuleUpdsManualExec Is Nothing Then
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, oRuleBaseRepo.ErrNumber, oRuleBaseRepo.ErrDescription, cModName, True)
            m_oRuleUpdsManualExec = New cRules
        End If

        ' A new filter keeps SuperRuleType and Op from the manual-update query out of the
        ' insert-detail query.
        buff = New CESType_FilterRule
        buff.rtIds = m_sRtId
        buff.RuleType = CStr(3)
        buff.Op = CStr(5)
        If m_iWftId > 0 Then buff.wftId = m_iWftId
        m_oRuleInsDetails = SimpleQry.GetRuleInsDetails(buff)

        Rule_initAgent_()
        Rule_setFldPropTriggerRule()
    End Sub

    Private Sub Rule_initAgent_()
        m_oRuleAgent = New cRuleAgent
        ' The agent gets its own cRules list holding the rule queries, not m_oRuleQrys itself.
        Dim rules As New cRules
        rules.AddRange(m_oRuleQrys)
        With m_oRuleAgent
            .Connect(g_newConnState, "", m_conn)
            .InitForApp(m_sRtId, g_newConnState.loginInfo.userId, m_sRcId, m_sKk, m_sWftName, Nothing, rules)
        End With
    End Sub

    Private Sub CreateAttchFldRule(tabs As ESRtTables)
        Dim rule As New cRuleQryRepo
        Call rule.ConnectLocal(g_newConnState.db, "")
        Call rule.ConvertAttchFldToRule(tabs, m_iWftId, True, g_newConnState.dbmsType)
    End Sub

    ''' <summary>
    ''' Reads the fill properties for this template and workflow from the local Rt_FillProp table.
    ''' When no row matches, m_oFillProp keeps its current values; the Using block closes the
    ''' recordset on that early exit too.
    ''' </summary>
    Private Sub Case_FillPropFromLocal_()
        Dim sqlC As New CLDBCommon.cESParams
        sqlC.SetText(0, "rtId", m_sRtId, False, False, Nothing)
        sqlC.SetInt(1, "TId", m_iWftId, False, Nothing)

        Dim rs As CLDBCommon.IESRecordset
        rs = m_oDbaLocal.SelectTable("Rt_FillProp", "*", sqlC, Nothing, Nothing, Nothing, Nothing)
        Using rs
            With rs
                If .eof Then Exit Sub
                ' The first six columns are read by position and the last two by name, so the
                ' table's column order matters.
                m_oFillProp.rtId = .fields(0)
                m_oFillProp.fldsHasAuth = .fields(1)
                m_oFillProp.fldsHasAutoIdBefsave = .fields(2)
                m_oFillProp.IndexSpec = .fields(3)
                m_oFillProp.fldIdsHasAutoIdBeforeSave = .fields(4)
                m_oFillProp.fldsHasBarcodeBefSave = .fields(5)
                m_oFillProp.tId = .fields("TId")
                m_oFillProp.fldsBase64 = .fields("FldsBase64")
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Builds m_oXlTabs from the locally stored table definitions and sets the workbook's
    ''' special-field flags. Returns False and records the error in m_err on failure; tables added
    ''' before the error remain.
    ''' </summary>
    Friend Function InitTables_() As Boolean
        On Error GoTo OnError

        ' Loaded first because the trigger setup at the end reads m_oFillProp.fldsHasAuth.
        Case_FillPropFromLocal_()

        Dim tab As ESRtTable

        Dim lTabCount As Integer
        Dim lTabNo As Integer
        Dim lTabColNo As Integer

        Dim s() As String


        Dim xlTab As XlTable

        m_oTabs = SimpleQry.GetRttsFromLocalDB(m_sRtId)

        With m_oTabs
            lTabCount = .Count
            For lTabNo = 0 To lTabCount - 1
                tab = .Item(lTabNo)
                If tab.Style <> CESEnum_TabStyle.EST_Combine Then
                    xlTab = New XlTable
                    Call InitTables_1Tab_(xlTab, tab, -1)
                    m_oXlTabs.Add(xlTab)
                    ''''先定义所有的单个附属表
                Else
                    '''如果是组合表，三个表都初始化
                    s = Split("1,2,0", ",")
                    ' A combined table becomes three XlTables, created in the order 1, 2, 0; the
                    ' string item is converted by the callee's parameter type.
                    For lTabColNo = 0 To UBound(s)
                        xlTab = New XlTable
                        Call InitTables_1Tab_(xlTab, tab, s(lTabColNo))
                        m_oXlTabs.Add(xlTab)
                    Next
                End If
            Next

            ' Sets m_bHasLinkTo and the related flags that SetLinkTo_ and other setup read.
            .HasSpecialFld(m_bHasPicFld, m_bHasLinkFld, m_bHasLinkTo, m_sFldsHasLinkTo, m_bHasSpecialFld, _
            m_sSpecialFlds, m_bHasFillPromptFld) '为工作簿的补写 如果有linkto字段 则cloudcell为补录状态 


            Call Rule_setFldPropTriggerAutoId(m_oFillProp.fldsHasAuth)
            Call Rule_setFldPropTriggerBarcode(m_oFillProp.fldsHasAuth)

            InitTables_ = True
        End With
ExitHere:
        Exit Function
OnError:
        InitTables_ = False
        Call ErrorControl.AssignErr(m_err, CStr(Err.Number), Err.Description, _
       "initTables")
        Resume ExitHere
    End Function
End Class
