' Edits one query rule in a modal dialog. A caller uses ShowAndReturn, which stores its arguments
' in fields before ShowDialog, because the Load handler reads them. Load either starts a new rule
' or fetches an existing one from the rule repository, then fills the controls. While the form is
' open, the table, filter, field and execution-condition buttons each open a sub-dialog that
' changes the shared m_oRule, and ShowDesc redraws its description afterwards. On OK the controls
' are validated and copied into m_oRule, the rule is checked for uniqueness, and it is added or
' updated through the same repository before the form closes with OK.
Option Compare Text
Option Explicit On

Imports ESCore.USP20
Imports ESMbCore
Imports VB = Microsoft.VisualBasic
Imports CLDBCommon
Imports ChTW.My.Resources
Partial Friend Class frmDgn_RuleQry
    Inherits BaseDialogForm
    ''' <summary>
    ''' Empty means a new rule; after a successful save it takes the id of the saved rule.
    ''' </summary>
    Private m_sRuleId As String ''规则ID，
    ''' <summary>
    ''' Becomes RtId of a new rule and is passed to every sub-dialog and expression helper.
    ''' </summary>
    Private m_sRtId As String ''表分组ID
    ''' <summary>
    ''' When false, the second tab page is removed and no workflow task ids are collected on OK.
    ''' </summary>
    Private m_bHasWF As Boolean ''是否有工作流
    Private m_oWfTasks As cWfTasks ''工作流节点集

    ''2, 在规则定义过程中，
    ''外键关系规则应该可以被另存为； 其它的规则都可以另存为。
    Private m_bIsSaveAs As Boolean
    Private m_sSupportsIds As String '' 需要征求意见的用户，以逗号分隔
    ''' <summary>
    ''' EES_MultiModify removes the first tab, forces option 5 on and hides the execution-condition
    ''' button.
    ''' </summary>
    Private m_iObjType As CESEnum_objType '' 系统对象类型
    ''' <summary>
    ''' Only forwarded to the expression and field dialogs.
    ''' </summary>
    Private m_sWordParams As String
    Private m_bIsCax As Boolean

    ''是否是新增的规则
    Private m_bIsNew As Boolean

    ''本对象中所Edit的规则
    Private m_oRule As New cRuleQry

    ''规则集合，
    ''用于检查规则的唯一性
    Private m_oRuleRepo As New cRuleQryRepo

    ''' <summary>
    ''' Mirrors the visibility of the optimization controls; cmdOk only honours those controls while
    ''' this is True.
    ''' </summary>
    Private m_bIsOptimized As Boolean = False
    ''' <summary>
    ''' Table metadata for the rule's Dts, refreshed by SetForm and cmdSelTab, and rechecked for
    ''' openquery use on OK.
    ''' </summary>
    Private m_oDbTabs As ESDBTables
    ''' <summary>
    ''' Set at the end of Load so that handlers fired while SetForm fills controls show no warnings.
    ''' </summary>
    Private m_bFrmLoaded As Boolean = False

    ''' <summary>
    ''' Fields must be assigned before ShowDialog because Load runs inside it; the ByRef isSaveAs
    ''' and rule arguments are written only on OK, so on Cancel they keep the caller's values.
    ''' </summary>
    Public Function ShowAndReturn(Optional ByVal ruleId As String = "",
                                Optional ByVal rtId As String = "",
                                Optional ByVal rtName As String = "",
                                Optional ByVal hasWF As Boolean = False,
                                Optional ByRef wfTasks As cWfTasks = Nothing,
                                Optional ByVal supportsIds As String = "",
                                Optional ByVal isCax As Boolean = False,
                                Optional ByRef isSaveAs As Boolean = False,
                                Optional ByRef rule As cRuleBase = Nothing,
                                Optional ByVal objType As CESEnum_objType = CESEnum_objType.EES_DataTable,
                                Optional ByVal wordParams As String = "") As DialogResult
        m_bIsCax = isCax
        m_bHasWF = hasWF
        m_sRtId = rtId
        m_sRuleId = ruleId
        m_sSupportsIds = supportsIds
        m_oWfTasks = wfTasks
        m_iObjType = objType
        m_sWordParams = wordParams

        Dim iRes As DialogResult = Me.ShowDialog
        If iRes = DialogResult.OK Then
            isSaveAs = m_bIsSaveAs
            rule = m_oRule
        End If
        Return iRes

    End Function

    'UPGRADE_WARNING: Event chkop.CheckedChanged may fire when form is initialized. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="88B12AE1-6DE0-48A0-86F1-60C0686C026A"'
    Private Sub _chkop_0_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chkop_0.CheckedChanged
        '根据第0项“普通”是否被选中，来决定第1项、2项可用与否
        chkAppHide.Enabled = _chkop_0.Checked
        ' With option 0 off, both dependent boxes are also unchecked so that no hidden value is
        ' saved.
        chkAppMenu.Enabled = _chkop_0.Checked
        If Not _chkop_0.Checked Then
            chkAppMenu.Checked = False
            chkAppHide.Checked = False
        End If
    End Sub
    Private Sub CmdCancle_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancle.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' Checks run in a fixed order (name, fields, options, interval, workflow) and each failure
    ''' focuses a control and exits without saving; runtime errors from the repository go to
    ''' EventErr, and the form stays open.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click

        Dim sOps As String = ""
        Dim sRes As String
        On Error GoTo EventErr
        If VB.Trim(txtRuleName.Text) = "" Then
            ErrorControl.EchoMsg(LoadResString(38128))
            txtRuleName.Focus()
            Exit Sub
        End If
        '检查过滤条件。

        If m_oRule.FillManner.Count = 0 Then
            ' At least one field entry is required; focus goes to the field selection button.
            ErrorControl.EchoMsg(LoadResString(62786))
            cmdSelFld.Focus()
            Exit Sub
        End If
        '构造类型字符串
        sOps = sOps & IIf(_chkop_0.Checked, ChTW.My.appResources.appResources.GetString("appResources.string92") & CStr(0), "")
        ' Each checked box adds a resource prefix followed by its index; if the prefix were one
        ' character s, checking boxes 0 and 5 gives "s0s5".
        sOps = sOps & IIf(_chkop_1.Checked, ChTW.My.appResources.appResources.GetString("appResources.string93") & CStr(1), "")
        sOps = sOps & IIf(_chkop_2.Checked, ChTW.My.appResources.appResources.GetString("appResources.string94") & CStr(2), "")
        sOps = sOps & IIf(_chkop_3.Checked, ChTW.My.appResources.appResources.GetString("appResources.string95") & CStr(3), "")
        sOps = sOps & IIf(_chkop_4.Checked, ChTW.My.appResources.appResources.GetString("appResources.string96") & CStr(4), "")
        sOps = sOps & IIf(_chkop_5.Checked, ChTW.My.appResources.appResources.GetString("appResources.string97") & CStr(5), "")
        sOps = sOps & IIf(_chkop_6.Checked, ChTW.My.appResources.appResources.GetString("appResources.string98") & CStr(6), "")
        sOps = sOps & IIf(_chkop_7.Checked, ChTW.My.appResources.appResources.GetString("appResources.string99") & CStr(7), "")
        sOps = sOps & IIf(_chkop_8.Checked, ChTW.My.appResources.appResources.GetString("appResources.string100") & CStr(8), "")
        ' No option checked means nothing to save.
        If sOps = "" Then
            ErrorControl.EchoMsg(LoadResString(54855))
            Exit Sub
        End If
        ' Drops the first character, so the example above becomes "0s5"; SetOp splits this back by
        ' a resource separator.
        sOps = VB.Right(sOps, Len(sOps) - 1)

        ' The interval only matters for option 8, so only then must it be numeric; tab 0 holds
        ' that box.
        If _chkop_8.Checked AndAlso Not IsNumeric(txtInterval.Text) Then
            ErrorControl.EchoMsg(LoadResStringEx(55355, 56143))
            tabs.SelectedIndex = 0
            txtInterval.Focus()
            Exit Sub
        End If
        Dim sIds, sNames, sInfo As String
        sIds = "" : sNames = "" : sInfo = ""
        If m_bHasWF Then
            ' Returns the task ids and fills sNames and sInfo by reference; non-empty sInfo is a
            ' warning the user must accept.
            sIds = ModUiExpFunc.GetRuleProp_Tids(grd, sNames, sInfo)
            If Len(sInfo) > 0 Then
                If MsgBox(sInfo, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, LoadResString(56144)) = MsgBoxResult.No Then
                    ' No is the default button; the workflow tab is index 0 for multi-modify
                    ' because tab 0 was removed there, otherwise index 1.
                    tabs.SelectedIndex = If(m_iObjType = CESEnum_objType.EES_MultiModify, 0, 1)
                    Exit Sub
                End If
            End If
        Else
            sIds = ""
            sNames = ""
        End If
        With m_oRule
            ' For a new rule this is empty and the repository supplies the id on Add.
            .RuleId = m_sRuleId
            .RuleName = PubFunc.ClearSpecChar(txtRuleName.Text)

            .Op = sOps
            .IsDistinct = chkDistinct.Checked
            ' With option 8 off, the previous interval values on the rule are left unchanged.
            If _chkop_8.Checked Then
                .HInterval = Convert.ToInt32(txtInterval.Value)
                .IntervalUnit = CType(cboInterval.ItemData, CESEnum_TimeUnit)
            End If
            .WftIds = sIds
            .WftNames = sNames

            .AppHide = chkAppHide.Checked
            .AppMenu = chkAppMenu.Checked

            ' Non-numeric or empty text, as left by choosing all rows, gives TopN 0.
            .TopN = IIf(IsNumeric(txtTop.Text), txtTop.Text, 0)
            .UseIsNull = chkUseIsNull.Checked
            .IsDistinctFromSelf = ChkDistinctFromSelf.Checked
            .NotAddRcIdRel = chkNotAddRcIdRel.Checked
            .IsNullLock = chkNullLock.Checked
            .IsUnLock = chkUnLock.Checked
            .MakeDesc()
            ' Zero unless paging is checked and the size is numeric.
            .PageSize = IIf(IsNumeric(txtPageSize.Text) AndAlso chkUsePaging.Checked, txtPageSize.Text, 0)
        End With
        '检查唯一性
        sRes = ""
        ' Runs after the fields are copied so that the edited name is what gets checked; the
        ' reason is returned in sRes.
        If Not m_oRuleRepo.CheckUnique(m_oRule, sRes) Then
            ErrorControl.EchoMsg(sRes)
            txtRuleName.Focus()
            Exit Sub
        End If
        If m_bIsOptimized Then
            ' Openquery use depends on the tables currently chosen.
            Dim iUseOpenquery As Boolean = SimpleQry.CheckCanUseOpenquery(m_oDbTabs)
            If iUseOpenquery Then
                ' Auto (ItemData 0) or manual with optimized picked selects Oracle; manual with
                ' normal picked selects SqlServer.
                If CboOptimizedManualSelection.ItemData = 0 OrElse
                    (CboOptimizedManualSelection.ItemData = 1 AndAlso optOptimized.Checked) Then
                    m_oRule.DbType = CESEnum_DBType.EES_Oracle
                Else
                    m_oRule.DbType = CESEnum_DBType.EES_SqlServer
                End If
            Else
                m_oRule.DbType = CESEnum_DBType.EES_SqlServer
            End If
            ' Manual optimized with tables that cannot use openquery is refused, and tab 3 holds
            ' those controls; DbType was already set above, but nothing is saved.
            If Not iUseOpenquery AndAlso CboOptimizedManualSelection.ItemData = 1 AndAlso optOptimized.Checked Then
                ErrorControl.EchoMsg(LoadResString(62361))
                tabs.SelectedIndex = 3
                Exit Sub
            End If

            m_oRule.OptimizedManualSelection = CInt(CboOptimizedManualSelection.ItemData)
            ' In auto mode Optimized follows openquery availability; in manual mode it follows the
            ' radio button.
            m_oRule.Optimized = CBool(IIf(m_oRule.OptimizedManualSelection = 0, iUseOpenquery, optOptimized.Checked))
        Else
            ' Controls hidden, so all optimization settings are reset.
            m_oRule.DbType = CESEnum_DBType.EES_SqlServer
            m_oRule.OptimizedManualSelection = 0
            m_oRule.Optimized = False
        End If
        If m_bIsNew Then
            m_oRuleRepo.Add(m_oRule)
        Else

            m_oRuleRepo.Update(m_oRule)
        End If
        ' The repository reports failure through ErrNumber rather than an exception, so it is
        ' raised here and shown by EventErr.
        If m_oRuleRepo.ErrNumber = 0 Then
            m_sRuleId = m_oRule.RuleId
        Else
            Err.Raise(m_oRuleRepo.ErrNumber, Description:=m_oRuleRepo.ErrDescription)
            Exit Sub
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub

EventErr:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
    End Sub
    ''' <summary>
    ''' The helper works on the current rule and name; the form counts as saved-as only if it left
    ''' DialogResult as OK, which ShowAndReturn then returns.
    ''' </summary>
    Private Sub cmdSaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSaveAs.Click
        ModUiExpFunc.ClickBtn_RuleSaveAs(Me, m_oRule, txtRuleName.Text)
        m_bIsSaveAs = (Me.DialogResult = Windows.Forms.DialogResult.OK)
    End Sub
    Private Sub frmDgn_RuleQry_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo EventErr
        ' A rule is new exactly when no id was passed in.
        m_bIsNew = (VB.Len(m_sRuleId) = 0)
        Call InitForm()

        ' Connected before GetOne here and CheckUnique, Add and Update on OK.
        m_oRuleRepo.Connect(g_newConnState)
        '表单数据初始化
        If m_bIsNew Then
            m_oRule.RtId = m_sRtId
            ' A new rule starts in auto mode, normal, with the controls hidden, so m_bIsOptimized
            ' stays False until tables are chosen.
            CboOptimizedManualSelection.ItemData = 0
            optNormal.Checked = True
            SetOracleControlsVisible(False)
        Else
            m_oRule = m_oRuleRepo.GetOne(m_sRuleId)
            If m_oRule Is Nothing Then
                ' The repository error is raised, and EventErr shows it and skips the rest of
                ' Load.
                Err.Raise(m_oRuleRepo.ErrNumber, Description:=m_oRuleRepo.ErrDescription)

            End If
        End If

        '表单控件初始化, 显示界面上的数据
        If Not m_bIsNew Then SetForm()
        ' Fills the task grid from the saved task names.
        If m_bHasWF Then Call SetForm_RuleTasks(m_oRule.WftNames, m_oWfTasks, grd)
        ' Save-as needs a rule that already exists.
        cmdSaveAs.Enabled = Not m_bIsNew
        m_bFrmLoaded = True
        Exit Sub

EventErr:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
    End Sub
    ''' <summary>
    ''' Copies m_oRule into the controls; it raises when the rule has no id, and that error reaches
    ''' Load's handler.
    ''' </summary>
    Private Sub SetForm()
        With m_oRule
            If .RuleId = "" Then
                Err.Raise(-1, Description:=LoadResString(57232))

            End If
            txtRuleName.Text = .RuleName
            ShowRuleDescription(rtxRule, .RuleDesc)

            ' A TopN of zero or less is shown as the all-rows option.
            If .TopN <= 0 Then
                _optTop_0.Checked = True
            Else
                _optTop_1.Checked = True
                txtTop.Text = CStr(.TopN)
            End If
            txtTop.Enabled = _optTop_1.Checked
            chkAppHide.Checked = .AppHide
            chkAppMenu.Checked = .AppMenu

            chkDistinct.Checked = .IsDistinct
            chkUseIsNull.Checked = .UseIsNull
            ChkDistinctFromSelf.Checked = .IsDistinctFromSelf
            chkNotAddRcIdRel.Checked = .NotAddRcIdRel

            chkNullLock.Checked = .IsNullLock
            chkUnLock.Checked = .IsUnLock
            txtInterval.Text = CStr(.HInterval)
            cboInterval.ItemData = .IntervalUnit
            ' Tables are loaded first because SetOracleControlsVisible depends on them and also
            ' sets m_bIsOptimized.
            m_oDbTabs = GetDBTabs()
            SetOracleControlsVisible(SimpleQry.CheckCanUseOpenquery(m_oDbTabs))

            CboOptimizedManualSelection.ItemData = .OptimizedManualSelection
            optOptimized.Checked = .Optimized
            optNormal.Checked = Not .Optimized
            ' Paging is only checked when a positive size was saved.
            If .PageSize > 0 Then
                txtPageSize.Text = CStr(.PageSize)
                chkUsePaging.Checked = True
            End If
            txtPageSize.Enabled = chkUsePaging.Checked
        End With
        ' Option boxes are restored last from the Op string.
        SetOp()
    End Sub
    ''' <summary>
    ''' Reverses the string built in cmdOk: splits Op by a resource separator and converts each
    ''' piece with CInt; for example "0", "5" checks boxes 0 and 5; boxes are only checked here,
    ''' never cleared.
    ''' </summary>
    Private Sub SetOp()
        Dim sOps() As String
        Dim i As Integer
        sOps = Split(m_oRule.Op, ChTW.My.appResources.appResources.GetString("appResources.string101"))
        If Not IsArray(sOps) Then Exit Sub
        For i = 0 To UBound(sOps)
            Select Case CInt(sOps(i))
                Case 0
                    _chkop_0.Checked = True
                Case 1
                    _chkop_1.Checked = True
                Case 2
                    _chkop_2.Checked = True
                Case 3
                    _chkop_3.Checked = True
                Case 4
                    _chkop_4.Checked = True
                Case 5
                    _chkop_5.Checked = True
                Case 6
                    _chkop_6.Checked = True
                Case 7
                    _chkop_7.Checked = True
                Case 8
                    _chkop_8.Checked = True
            End Select

        Next
    End Sub
    Private Sub InitForm_Cbo()
        ' Two time units are offered and unit 2 is the default.
        cboInterval.AddItem(CType(1, CESEnum_TimeUnit), LoadResString(55379), True)
        cboInterval.AddItem(CType(2, CESEnum_TimeUnit), LoadResString(55395), True)
        cboInterval.ItemData = CType(2, CESEnum_TimeUnit)
    End Sub
    ''' <summary>
    ''' Tab 1 is removed before tab 0 so that both indexes refer to the original page order;
    ''' removing tab 0 first would make index 1 point at the third page.
    ''' </summary>
    Private Sub InitForm()
        '初始化页面选项卡
        InitForm_Tabs()
        InitForm_Cbo()

        If Not m_bHasWF Then
            tabs.TabPages.RemoveAt(1)
        End If
        If m_iObjType = CESEnum_objType.EES_MultiModify Then
            ' Multi-modify rules always carry option 5 and cannot use the self-distinct setting.
            _chkop_5.Checked = True
            ChkDistinctFromSelf.Enabled = False
            ChkDistinctFromSelf.Checked = False
            cmdExecCon.Visible = False
            tabs.TabPages.RemoveAt(0)
        End If
        ' ItemData 0 and 1 of this combo drive the auto and manual branches in cmdOk.
        CboOptimizedManualSelection.AddRange(GetCboArr(False, LoadResString(62383), LoadResString(62379)))

    End Sub
    ''' <summary>
    ''' Runs before any page is removed, so every page is sized to the tab control.
    ''' </summary>
    Private Sub InitForm_Tabs()
        Dim i As Short
        For i = 0 To tabs.TabCount - 1
            With tabs.TabPages.Item(i)
                .BorderStyle = System.Windows.Forms.BorderStyle.None
                .SetBounds(tabs.Left, tabs.Top, tabs.Width, tabs.Height)
            End With
        Next
    End Sub
    ''' <summary>
    ''' Both radio buttons share this handler; only the newly checked one acts, and choosing all
    ''' rows clears txtTop so TopN becomes 0.
    ''' </summary>
    Private Sub optTop_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _optTop_0.CheckedChanged, _optTop_1.CheckedChanged
        If eventSender.Checked Then
            txtTop.Enabled = _optTop_1.Checked
            If Not txtTop.Enabled Then txtTop.Text = ""
        End If
    End Sub
    ''' <summary>
    ''' Lets the user pick tables and the join condition, then removes references to any tables that
    ''' were dropped from the filter and from the field entries.
    ''' </summary>
    Private Sub cmdSelTab_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelTab.Click
        Dim DTs As String
        Dim lOldIdx As Integer
        Dim sOldDts As String, sJoinCond As String
        Dim sId_del As String
        Dim oDlg As New frmDgn_TRule_Table
        Dim oExp As New cExpressionWrapper
        On Error GoTo EventErr
        sId_del = ""
        DTs = m_oRule.Dts
        sJoinCond = m_oRule.JoinCond
        sOldDts = DTs
        If oDlg.ShowAndReturn(DTs, sJoinCond) = System.Windows.Forms.DialogResult.OK Then
            m_oRule.Dts = DTs
            m_oRule.JoinCond = sJoinCond

        End If
        ' Refreshed even on Cancel, so visibility and m_bIsOptimized follow the rule's current
        ' tables.
        m_oDbTabs = GetDBTabs()
        SetOracleControlsVisible(SimpleQry.CheckCanUseOpenquery(m_oDbTabs))

        ' Only when tables existed before and the list changed; SetMinus keeps the old form-feed
        ' separated names that are not in the new list.
        If sOldDts <> "" And sOldDts <> DTs Then
            sId_del = SetMinus(sOldDts, DTs, VB.vbFormFeed)
            If sId_del <> "" Then
                If m_oRule.FilterCond <> "" Then
                    oExp.Conn(g_newConnState)
                    oExp.setRt(m_sRtId)
                    oExp.removeDt(sId_del, m_oRule.FilterCond, Enum_ExpDataType.esDTypeLogic)
                End If
                If m_oRule.FillManner.Count > 0 Then
                    ' Walks backwards so RemoveAt does not shift entries not yet visited; with
                    ' entries 0 to 3 where 1 and 2 use a dropped table, 2 goes first, then 1, and
                    ' none is skipped.
                    For lOldIdx = m_oRule.FillManner.Count - 1 To 0 Step -1
                        With m_oRule.FillManner.Item(lOldIdx)
                            If oExp.checkDtInsExp(sId_del, .Expr) Then
                                m_oRule.FillManner.RemoveAt(lOldIdx)
                            End If
                        End With
                    Next
                    ' The field list description is rebuilt after removals.
                    m_oRule.FillManner.MakeDesc()
                End If
            End If
        End If

        ShowDesc()
EventExit:
        oDlg = Nothing
        Exit Sub
EventErr:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume EventExit
    End Sub
    ''' <summary>
    ''' Edits the rule's filter as a boolean expression over the rule's tables; the description is
    ''' redrawn only on OK.
    ''' </summary>
    Private Sub cmdFilter_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFilter.Click
        Dim oExp As New frmDgn_Exp
        On Error GoTo EventErr
        Dim iFlag As Integer

        oExp.WordParams = m_sWordParams
        oExp.ObjType = m_iObjType

        iFlag = oExp.ShowAndReturn(m_oRule.FilterCond, False, Enum_ExpDataType.EES_Boolean, Enum_esExpUseFor.ESELT_ExpFilter, Enum_ExpDataType.EES_Boolean, m_oRule.Dts, m_sRtId, LoadResString(58359))
        If iFlag = System.Windows.Forms.DialogResult.OK Then
            ShowDesc()
        End If

EventExit:
        oExp = Nothing
        Exit Sub
EventErr:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume EventExit
    End Sub
    ''' <summary>
    ''' The dialog changes m_oRule's fields directly; cmdOk later requires at least one.
    ''' </summary>
    Private Sub cmdSelFld_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelFld.Click
        Dim oDlg As New frmDgn_RuleQry_Fld
        On Error GoTo EventErr
        If oDlg.ShowAndReturn(m_sRtId, m_oRule, m_iObjType, m_sWordParams) = System.Windows.Forms.DialogResult.OK Then
            ShowDesc()
        End If
EventExit:
        oDlg = Nothing
        Exit Sub
EventErr:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume EventExit
    End Sub
    ''' <summary>
    ''' Edits the execution condition as a boolean expression; this button is hidden for
    ''' multi-modify rules.
    ''' </summary>
    Private Sub cmdExecCon_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExecCon.Click
        Dim oExp As New frmDgn_Exp
        On Error GoTo EventErr
        If oExp.ShowAndReturn(m_oRule.ExecCondition, False, Enum_ExpDataType.EES_Boolean, Enum_esExpUseFor.ESELT_ExecCondExp, Enum_ExpDataType.EES_Boolean, , m_sRtId, LoadResStringEx(62208)) = System.Windows.Forms.DialogResult.OK Then ShowDesc()
EventExit:
        oExp = Nothing
        Exit Sub
EventErr:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        Resume EventExit
    End Sub
    ''' <summary>
    ''' Regenerates the rule description and shows it; called after every sub-dialog that can change
    ''' the rule.
    ''' </summary>
    Private Sub ShowDesc()
        m_oRule.MakeDesc()
        ShowRuleDescription(rtxRule, m_oRule.RuleDesc)
    End Sub
    Private Sub txtTop_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTop.KeyPress
        ' Any key other than a digit or Backspace is replaced by character 0, which drops it, so
        ' "-" and "." cannot be typed.
        If Not IsNumeric(e.KeyChar) And e.KeyChar <> Convert.ToChar(Keys.Back) Then e.KeyChar = Convert.ToChar(0)
    End Sub

    ''' <summary>
    ''' Interval controls are only usable while option 8 is checked.
    ''' </summary>
    Private Sub _chkop_8_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _chkop_8.CheckedChanged
        txtInterval.Enabled = _chkop_8.Checked
        cboInterval.Enabled = _chkop_8.Checked
    End Sub

    Private Sub CboOptimizedManualSelection_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CboOptimizedManualSelection.SelectedIndexChanged
        ' The radio buttons only apply to the manual choice, ItemData 1.
        optOptimized.Enabled = CboOptimizedManualSelection.ItemData = 1
        optNormal.Enabled = CboOptimizedManualSelection.ItemData = 1
    End Sub

    ''' <summary>
    ''' Also sets m_bIsOptimized, so what cmdOk saves follows what the user can see.
    ''' </summary>
    Private Sub SetOracleControlsVisible(ByVal v As Boolean)
        LblOptimized.Visible = v
        CboOptimizedManualSelection.Visible = v
        optNormal.Visible = v
        optOptimized.Visible = v
        m_bIsOptimized = v
    End Sub
    ''' <summary>
    ''' Loads metadata for dtNames, or for the rule's Dts when none is given; with no names it
    ''' returns an empty collection, and a failed load raises the repository error.
    ''' </summary>
    Private Function GetDBTabs(Optional ByVal dtNames As String = "") As ESDBTables
        Dim dbTabs As New ESDBTables
        ' A new repository is connected on every call.
        Dim m_oDBTableRepo As New ESDBTableRepo
        m_oDBTableRepo.Connect(g_newConnState, "", "")
        Dim names As String = IIf(Len(dtNames) > 0, dtNames, m_oRule.Dts)
        If Len(names) > 0 Then
            Dim dbTabFilter As New CESType_FilterTable
            dbTabFilter.dtNames = names
            dbTabs = m_oDBTableRepo.GetAll(dbTabFilter, False, False)
            If dbTabs Is Nothing Then
                Err.Raise(m_oDBTableRepo.ErrNumber, Description:=m_oDBTableRepo.ErrDescription)
            End If
        End If
        Return dbTabs
    End Function
    Private Sub chkNotAddRcIdRel_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNotAddRcIdRel.CheckedChanged
        ' Warns only on user changes, not while Load restores a saved value.
        If chkNotAddRcIdRel.Checked AndAlso m_bFrmLoaded Then
            ErrorControl.EchoMsg(LoadResString(62408))
        End If
    End Sub

    ''' <summary>
    ''' Clearing the text when paging is turned off makes PageSize save as 0.
    ''' </summary>
    Private Sub chkUsePaging_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUsePaging.CheckedChanged
        txtPageSize.Enabled = chkUsePaging.Checked
        If Not txtPageSize.Enabled Then txtPageSize.Text = ""
    End Sub

    Private Sub txtPageSize_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPageSize.KeyPress
        ' Same digit-or-Backspace filter as txtTop.
        If Not IsNumeric(e.KeyChar) And e.KeyChar <> Convert.ToChar(Keys.Back) Then e.KeyChar = Convert.ToChar(0)
    End Sub
End Class
