' Opens a case workbook and maintains two per-book timers: scheduled rule queries and timed
' auto-save. Show runs a fixed sequence with Excel events suspended, and screen refresh too before
' Excel 2013. The sequence is: cell formats and validation, query rules for the current mode, case
' data, pictures and links, trigger objects, protection, and finally the two timers. Scheduled
' queries live in m_oTimeRulesBySort, ordered by due time. ExecTimeQry consumes the due entries
' from its front and reschedules the rules that ran. OnTime and OnTimingSave report the next due
' time to the main object so the task pane can update its buttons.
Imports ESBasic
Imports ESBasic.Logical
Imports ESBasic.ObjectManagement
Imports ESBasic.Helper
Imports ESBasic.ADO
Imports ESBasic.Security
Imports DBCenter.AccessCase
Imports DBCenter.DbEntity
Imports DBCenter.Relation
Imports ESFramework10.Repository
Imports ESFramework10.BO
Imports ESMobile10
Imports ESMobile10.BO
Imports ESMobile10.Repository
Imports ESMobile10.Repository.SqliteDb

Imports Microsoft.Office.Interop
Imports ObtaTor
Imports ESEXCEL
Imports ESBasic.Logical.Text
Imports ESFramework10
Imports ESFramework10.ServerComm

Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "属性字段"

#End Region


    ''' <param name="withFile">表示是否已经有文件</param>
    ''' <param name="fromRcId">指示是否根据表单调入(例如创建个案时采用表单信息启动)</param>
    ''' <param name="linkFile">表示是否要包含连接文件，因为工作记录编辑模式下是需要的，一般模式下需要删除</param>
    Friend Function Show(ByVal lockFlds As String, ByVal hideFlds As String, _
                         ByVal changedFlds As String, Optional ByRef withFile As Boolean = False, _
                         Optional ByVal fromRcId As Boolean = False, _
                         Optional ByVal linkFile As Boolean = False, _
                         Optional ByVal workSectionPromptStyle As String = "", Optional ByVal removePic As Boolean = False) As Boolean
        ' Each flag records whether this call actually suspended events or refresh, so Finally
        ' re-enables only what was disabled here.
        Dim eventDisabled As Boolean = False
        Dim refreshDisabled As Boolean = False
        Try

            '==================================================================
            '在showdata之前取得Rule规则，否则隐藏表的列字段如果不是第一个列字段时，取规则不对，导致按钮不可用，更新不到位
            Dim trgRng As New Dictionary(Of String, String)
            Dim bcFlds As New Dictionary(Of String, String)
            Dim strTrg As String = ""
            Dim strBC As String = ""
            ' Barcode fields are copied before any data is shown, so trigger and barcode
            ' collection starts from the book's stored settings.
            If Not String.IsNullOrEmpty(m_sBarcodeTabs) Then
                strBC = m_sBarcodeTabs
                bcFlds = m_hBarcodeTabs
            End If
            '==================================================================

            If Not m_oOperator.IsEqualOrGreaterExcel2013 Then
                ' The refresh-disable step is skipped on Excel 2013 and later.
                refreshDisabled = Me.DisableRefresh()
            End If
            eventDisabled = Me.DisableEvent()
            '初始化。在showdata前先初始化m_sHiddenFlds，因为在非工作记录编辑模式下，showdata就用该变量了
            m_sHiddenFlds = ""

            '先把附加文件信息write到本地表中，用于show控件时使用，例如单选，复选等
            If withFile Then
                Me.RefreshFieldWithFile(True, True)
            End If
            'workSectionPromptStyle读取样式，后面写数据时才能看见样式
            If Not m_bReadOnly And Not m_bWiIsReadOnly Then
                ' The prompt style is cached before any data is written, so the style shows once
                ' values land; read-only modes skip this.
                m_oOperator.CacheStyleOfWorkSectionPrompt()
            End If

            'show前初始值域范围内先清内容（包括隐藏表），否则前值遗留会导致规则判断错误。主要用于电话模板在非激活状态下不动
            Me.SetValid_()
            ' Switch takes the first true pair, so a new case wins over read-only. For example, an
            ' existing, editable, temp-saved case passes the value of CaseEdit, a comma, and the
            ' value of CaseTempSave.
            Me.GetQryRules(CStr(Switch( _
                m_bIsNew, Enum_esRuleOp.CaseNewClose, _
                m_bReadOnly, Enum_esRuleOp.CasePrintClose, _
                True, Enum_esRuleOp.CaseEdit & IIf(m_bWiIsTempSaved, "," & CStr(Enum_esRuleOp.CaseTempSave), ""))))
            '上面函数进去的时候m_colAllQrysByRuleId有值，则出来的时候m_oRuleAgent,m_oRuleQrys,m_oOpGrps才有值
            '从规则集合中提取属于触发(建新模式，编辑模式)的规则，并从规则中获取需要记录的‘触发区域’（记录在变量trgRng，Val()函数是用来排序的）及给需要记录的触发区域重新赋值，同时也改变需要记录的‘Follower’区域
            '触发条件成立后，就在数据表的触发区域赋一个新值

            '在执行事件触发前需要先运行一段代码
            If Len(changedFlds) > 0 Then
                ' Trigger and barcode ranges are collected only when changed fields were passed. A
                ' new case not started from a form also gets those fields displayed immediately.
                Me.GetTriggerRulesOnFlds(changedFlds, trgRng, strTrg, bcFlds, strBC)
                '为了解决事件反复问题，所以在属性设置中增加根据实时事件控制。举例：定位到某个单元格然后操作菜单，在操作菜单时机上又在文档中定位回触发者，产生事件，导致重复操作
                If m_bIsNew And Not fromRcId Then
                    ShowDataOnFlds(changedFlds, True, False, False)
                End If
            End If
            '设置控件属性
            '针对添加文件和编辑文件分开过后，添加文件时也不就和编辑文件一样设置锁定的域范围的控件状态，不能编辑，无临时键.
            If Not m_bReadOnly And Not m_bWiIsReadOnly Then
                ' Editable mode locks the given fields and protects formulas if sheets are listed.
                ' Read-only mode only records "*" (all sheets) or nothing, according to
                ' ProtectOnOpen.
                Me.SetLock_(lockFlds, 1)
                '不读现象下保护工作表
                If m_oTmpProp.LockFormula AndAlso IfNeedProtect() Then LockFormula_()
            Else
                m_sProtectSheetIds = IIf(m_oTmpProp.ProtectOnOpen, "*", "")
            End If
            If Len(hideFlds) > 0 Then Me.SetHidden_(hideFlds)
            '弹出下拉列表，现弹出，因为下面设置空visible后，下拉就弹不出来
            If Not m_bReadOnly And Not m_bWiIsReadOnly Then ShowData_dd_(True)
            ' Data is loaded only for an existing case or one started from a form; other new cases
            ' get their defaults later.
            If Not m_bIsNew Or fromRcId Then
                '新建时的默认值在下面设置，放到任务列表也列表，打开和新建都调用本函数，不知道所以放后面。电话模板改为在下面设置默认值
                If Not withFile Then
                    ' Without an attached file, formulas are not live, so formula cells are cached
                    ' before and after the data is written.
                    Me.m_oOperator.CacheFormulaCell_init()
                    '设置数据/多媒体数据
                    Me.ShowDataOnOpenCase_()
                    '没有文件的话，公式不会生效，所以手工调用cache 
                    Me.m_oOperator.CacheFormulaCell_show()
                Else
                    Me.ShowSysVarDataOnOpenCase_()
                    '如果有附加文件，则标题变量会刷新sheet名，所以要重新计算公式
                    '附加文件表格式，修改个案后保存报错，图片链接丢失
                    Dim lnkPicFlds As String = Me.XlTables.PicLinkFlds()
                    ' With an attached file, only system variables and picture-link fields are
                    ' refreshed.
                    If lnkPicFlds.Length > 0 Then Me.ShowDataOnFlds(lnkPicFlds, True, False, False)
                End If
            End If

            SimpleQry.DumpSqlite("Open后show_pic前")
            If m_bHasPicFld Then
                Me.Show_Pic_(True, removePic, True, False, True)
            End If
            ' Files in m_oClearFiles are deleted only after pictures have been shown with
            ' removePic set.
            If removePic Then
                For Each clearFile As String In m_oClearFiles
                    IO.File.Delete(clearFile)
                Next
            End If
            Show_Link_(True, linkFile)
            '设置序时表格式
            If m_bHasSpecialFld Then Me.Show_Format_(True)

            ' Trigger objects are created from the ranges gathered before the data was displayed.
            Me.CreTriggerObjs(trgRng, strTrg, bcFlds, strBC, False, Nothing, True)
            '设置指向关系 ; setLinkTo也是锁定域
            SetLinkTo_()

            '设置提示文本
            Me.SetFillPrompt(lockFlds)

            '初始化表单控件
            Me.Show_FormControl()

            '保护工作簿
            Me.ProtectBook(0)

            '设置定时间运行查询
            Me.InitExecQry()
            '初始化定时自动保存
            Me.InitTimingSave()
            ' The timers are initialised last, after all content and protection steps.
            Me.m_oOperator.CachedActiveCellReselect()

            Return True
        Catch ex As System.Exception
            ' On error the function falls through to return False.
            m_err.SetError(ex, -1)
        Finally
            If refreshDisabled Then Me.EnableRefresh()
            If eventDisabled Then Me.EnableEvent()
        End Try
    End Function


#Region "定时执行查询"

    ''' <summary>
    ''' Only the count is checked; a scheduled rule counts until ExecTimeQry removes its entry.
    ''' </summary>
    Friend ReadOnly Property HasExecTime() As Boolean
        Get
            Return m_oTimeRulesBySort.Count > 0
        End Get
    End Property
    Friend ReadOnly Property ExecTime() As DateTime
        Get
            If m_oTimeRulesBySort.Count = 0 Then
                Return Nothing
            Else
                ' Keys are kept in ascending time order, so index 0 is the next due time. An empty
                ' list returns Nothing, which is DateTime.MinValue.
                Return CDate(m_oTimeRulesBySort.GetKey(0))
            End If
        End Get
    End Property
    ''' <summary>
    ''' Runs every rule due at or before execTime, drops those entries, and reschedules the rules
    ''' that actually ran.
    ''' </summary>
    Friend Sub ExecTimeQry(ByVal execTime As DateTime)
        '执行到时的查询
        If m_oTimeRulesBySort.Count = 0 Then Exit Sub
        Try
            Dim ab As New Logical.Text.StringList(Of String)
            ab.QuoteSymbol = ""
            Dim sCom As String = ""
            Dim match As Boolean = True
            Dim k As Integer = 0
            ' Keys are walked in time order, and the loop stops at the first future key. k counts
            ' the entries consumed. For example, with keys 10:00:05 and 10:00:20 and execTime
            ' 10:00:10, only the first matches, so k = 1.
            For Each key In m_oTimeRulesBySort.Keys
                match = DateDiff(DateInterval.Second, CDate(key), execTime) >= 0
                If match Then
                    ab.Value = m_oTimeRulesBySort(key)
                    ' Each entry holds a comma-separated list of rule names.
                    Dim ids As String() = Split(ab.Value, ",")
                    Dim qry As cRuleQry
                    Dim q As New Logical.Text.StringList(Of String)
                    For Each id In ids
                        q.Value = id
                        qry = m_oRuleQrys.Find(AddressOf q.AreEqual)
                        ' A rule whose stop condition already holds at Start is left out of sCom.
                        ' It is never rescheduled, so it leaves the timer.
                        If Not Me.ExecStopCond(qry, CESEnum_RuleQryStopCondJudgeAt.Start) Then PubFunc.MergeSet(sCom, q.Value, ",")
                    Next
                    k = k + 1
                Else
                    Exit For
                End If
            Next


            If Len(sCom) > 0 Then
                ' All due rules are applied together in one call.
                Me.Rule_Apply(sCom, True, False, False, Nothing, Nothing, "", Nothing, "", True)
                For j As Integer = 0 To k - 1
                    ' Removing the first k items works because the consumed entries were the
                    ' leading ones in sorted order.
                    m_oTimeRulesBySort.RemoveAt(0)
                Next
                Dim arr As String() = Split(sCom, ",")
                For m As Integer = 0 To UBound(arr)
                    ab.Value = arr(m)
                    Dim qry As cRuleQry
                    qry = m_oRuleQrys.Find(AddressOf ab.AreEqual)
                    ' After running, a rule is rescheduled unless its stop condition now holds.
                    If Not Me.ExecStopCond(qry, CESEnum_RuleQryStopCondJudgeAt.Execed) Then '执行过，暂停执行
                        Me.CalExecQry(qry, False)
                    End If
                Next

            Else
                ' When every due rule was stopped, their entries are still removed, so they do not
                ' fire again.
                For j As Integer = 0 To k - 1
                    m_oTimeRulesBySort.RemoveAt(0)
                Next
            End If
            ' The next due time is reported after the list has changed.
            Me.OnTime()
        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, "xlCaseBook.ExecTimeQry", AppInstance.ExcelAppHwnd)
        End Try
    End Sub
    Private Sub InitExecQry()
        '个案打开时，处理定时运行查询
        '处理频率为执行频率和到期时间（所以不受外部时间影响，且克服离线的影响）不论离线多长时间，只要结束条件不成立都能执行，因为每次下载工作任务列表时都运行该函数
        Dim i As Integer
        Dim rule As cRuleQry
        For i = 0 To m_oRuleQrys.Count - 1
            rule = m_oRuleQrys(i)
            ' Op is a comma list; only rules containing the CaseTiming value are scheduled. The
            ' schedule is relative to Now, so the count resets each time the case opens.
            If PubFunc.ItemExists(CStr(Enum_esRuleOp.CaseTiming), rule.Op, ",") Then
                Me.CalExecQry(rule)
            End If
        Next
        Me.OnTime()
    End Sub

    Private Sub CalExecQry(ByRef qry As cRuleQry)
        Dim dtSortV As Date
        ' Minute intervals add minutes; every other unit is treated as seconds.
        dtSortV = DateAdd(IIf(qry.IntervalUnit = CESEnum_TimeUnit.eut_Minute, DateInterval.Minute, DateInterval.Second), qry.HInterval, Now)
        ' Rebuilding the time from midnight plus whole seconds drops fractional seconds. For
        ' example, 09:15:30.7 plus 2 minutes becomes 09:17:30.
        dtSortV = DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, Today, dtSortV), Today)
        ' The due time becomes the sort key and the rule name the value in m_oTimeRulesBySort.
        SortAppendObjs(dtSortV, qry.RuleName, m_oTimeRulesBySort)
    End Sub

    Private Sub OnTime()
        '通知TaskPane控制按钮状态
        If m_oTimeRulesBySort.Count > 0 Then
            ' The reported time is the earliest key.
            g_oXlMain.RaiseOnTime(CDate(m_oTimeRulesBySort.GetKey(0)), m_sFullName)
        End If
    End Sub


#End Region

#Region "定时自动保存"
    Friend ReadOnly Property ExecTimeTimingSave() As DateTime
        Get
            Return m_dTimingSaveDate
        End Get
    End Property
    Friend ReadOnly Property HasExecTimingSave() As Boolean
        Get
            ' A value of Nothing (MinValue) means no auto-save is scheduled.
            Return Not (m_dTimingSaveDate = Nothing)
        End Get
    End Property
    ''' <summary>
    ''' 定时自动保存
    ''' </summary>
    Friend Sub ExecTimingSave(ByVal execTime As DateTime)
        If m_dTimingSaveDate = Nothing Then Exit Sub
        Try
            ' A read-only book returns before rescheduling, so the stored date keeps its past
            ' value.
            If m_bReadOnly Then Exit Sub
            Dim bIsWfi As Boolean = False
            ' A non-empty work-item id marks a workflow save. The final SaveCase argument is the
            ' inverse of that flag.
            If Not String.IsNullOrEmpty(m_sWiId) Then
                bIsWfi = True
            End If
            Dim strMsg As String = ""
            g_oXlMain.SaveCase(False, True, False, bIsWfi, strMsg, Not bIsWfi)
            If Not String.IsNullOrEmpty(strMsg) Then
                ErrorControl.EchoMsg(strMsg)
            End If
            ' The next save is scheduled from the current time, not from the missed due time.
            Me.CalExecTimingSave()
            Me.OnTimingSave()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Friend Sub InitTimingSave()
        ' Only the template setting is checked, not whether the case is unsaved.
        If Not m_oTmpProp.TimingSave Then Exit Sub
        '只表示是否有这样的设置，不考虑当前是否已保存
        Me.CalExecTimingSave()
        Me.OnTimingSave()
    End Sub
    Private Sub CalExecTimingSave()
        ' Same rounding as CalExecQry: the interval is added to Now, then fractional seconds are
        ' dropped.
        Dim dTime As Date = DateAdd(IIf(m_oTmpProp.TimingSaveIntervalUnit = CESEnum_TimeUnit.Minutes, DateInterval.Minute, DateInterval.Second), m_oTmpProp.TimingSaveInterval, Now)
        dTime = DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, Today, dTime), Today)
        m_dTimingSaveDate = dTime
    End Sub
    Private Sub OnTimingSave()
        '通知TaskPane控制按钮状态
        g_oXlMain.RaiseOnTimingSave(m_dTimingSaveDate, m_sFullName)
    End Sub
#End Region

    '---------------------------------------------------
    '功能：把选定的表格保护
    '---------------------------------------------------
    Private Sub LockFormula_()
        Dim i, j As Integer
        Dim xlTab As XlTable
        For i = 1 To m_oXlTabs.Count()
            xlTab = m_oXlTabs.Item(i)
            ' "*" protects every table; otherwise the table's sheet id must appear in the comma
            ' list.
            If m_sProtectSheetIds = "*" OrElse PubFunc.ItemExists(CStr(xlTab.SheetId), m_sProtectSheetIds, ",") Then
                For j = 1 To xlTab.FieldNum
                    With xlTab.Item(j)
                        If Not .isLock Then
                            ' Unlocked fields get formula protection over their range. The flag
                            ' passed tells LockFormula whether the table is row-and-column style.
                            If m_oOperator.LockFormula(.sheetId, .Rng.r1, .Rng.c1, .Rng.r2, _
                                .Rng.c2, xlTab.Style = CESEnum_TabStyle.esFormTabRC) Then
                                ' The field is marked done only when locking succeeded.
                                .lockeFormulaDone = True
                            End If
                        End If
                    End With
                Next j
            End If

        Next
    End Sub

    Private Function IfNeedProtect() As Boolean
        Return Not String.IsNullOrEmpty(m_sProtectSheetIds)
    End Function

    Private Sub SetLinkTo_()
        ' Nothing happens unless some field has a link.
        If Not m_bHasLinkTo Then Exit Sub

        '下面定义的变量是仅仅让disable/enable成对，其余时候有载入个案模式来确定
        Dim oHasLinkedSheets As New Dictionary(Of String, Integer)
        Dim i As Integer
        Dim r As Integer
        Dim num As Integer
        Dim fldNum As Integer
        Dim xlFld As XlField
        Dim xlTab As XlTable
        Dim cSheetId As Integer
        For Each xlTab In m_oXlTabs
            fldNum = xlTab.FieldNum
            For i = 1 To fldNum
                cSheetId = xlTab.SheetId
                xlFld = xlTab.Item(i)
                If xlFld.LinkType <> Enum_LinkType.LINK_TYPE_NULL Then
                    ' In read-only mode, each sheet with links gets one SetRngLocked call. The
                    ' dictionary serves only as a seen-set.
                    If m_bReadOnly AndAlso Not oHasLinkedSheets.ContainsKey(CStr(cSheetId)) Then
                        m_oOperator.SetRngLocked(cSheetId, 1, 1, 1, 1, False, True, -1)
                        oHasLinkedSheets.Add(CStr(cSheetId), 0)  '加key的目的是为了判断
                    End If
                    If xlTab.Style = CESEnum_TabStyle.esFormTabRC Then
                        num = 1
                    ElseIf xlTab.Style = CESEnum_TabStyle.esFormTabR OrElse _
                        (xlTab.Style = CESEnum_TabStyle.esFormTabRC_R AndAlso xlFld.headMark = 1) Then
                        ' Row-wise fields link their row span. For example, rows 5 to 9 give r = 5
                        ' and num = 5.
                        r = xlFld.Rng.r1
                        num = xlFld.Rng.r2 - r + 1
                    ElseIf xlTab.Style = CESEnum_TabStyle.esFormTabC OrElse _
                        (xlTab.Style = CESEnum_TabStyle.esFormTabRC_R AndAlso xlFld.headMark = 2) Then
                        ' Column-wise fields use their first column and column count in the same
                        ' variables.
                        r = xlFld.Rng.c1
                        num = xlFld.Rng.c2 - r + 1
                    End If
                    Me.AddLink_byFld(xlFld, xlTab.Style, r, num)
                End If
            Next
        Next
    End Sub




    Private Sub SetValid_()
        ' Any error jumps to the handler, which reports it and then resumes at the cleanup label,
        ' so remaining fields are skipped.
        On Error GoTo exception0
        Dim reset As Boolean
        Dim xlTab As XlTable
        Dim c, i As Integer
        For Each xlTab In m_oXlTabs
            c = xlTab.FieldNum
            For i = 1 To c
                With xlTab.Item(i)
                    ' A field whose sheet id is 0 has lost its sheet, so processing stops with an
                    ' error.
                    If .sheetId = 0 Then
                        Err.Raise(-1, , "数据表 [" & xlTab.TabName & "] 对应 Sheet 丢失，请模板设计者在管理数据表中重新设置所在工作表。")
                    End If
                    If .BaseType = CESEnum_BaseType.Date_ Then
                        ' SetRngFormat takes rows first and then columns, while SetRngPattern
                        ' takes corner pairs; the argument orders differ.
                        m_oOperator.SetRngFormat(.sheetId, .Rng.r1, .Rng.r2, .Rng.c1, .Rng.c2, .TimeFmt)
                    End If

                    '处理格式刷数据类型
                    If .BaseType = CESEnum_BaseType.FormatPainter Then
                        m_oOperator.SetRngPattern(.sheetId, .Rng.r1, .Rng.c1, .Rng.r2, .Rng.c2)
                    End If

                    If Not m_bReadOnly Then
                        ' Validation is skipped for read-only books. The reset flag is passed in
                        ' and checked once after all fields.
                        m_oOperator.SetRngValid(.sheetId, .Rng.r1, .Rng.r2, .Rng.c1, .Rng.c2, .BaseType, .L, reset)
                    End If
                End With

            Next i
        Next
exception:

        ' The reference style is restored whether the loops finished or failed, provided reset
        ' became True.
        If reset Then m_oOperator.ResetReferenceStyle()
        Exit Sub
exception0:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "SetValid", True, False)
        Resume exception
    End Sub

End Class
