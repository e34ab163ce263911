' Edits one rule of type cRuleInsDT in a modal dialog, either new or loaded by id, and saves it
' through cRuleInsDTRepo. ShowAndReturn stores the caller's arguments in fields and opens the
' dialog. The Load handler builds or fetches m_oRule, and the button handlers then change it in
' place, often through child dialogs. ShowDesc rebuilds the rule description after each change. OK
' validates the rule and saves it with Add or Update. Save As clones it under a new name. The
' caller gets the id, the save-as flag and the rule object back only when the dialog closes with
' OK.
Option Compare Text
Option Strict Off
Option Explicit On

Friend Class frmDgn_RuleInsSysDT
    Inherits BaseDialogForm
    ''' <summary>
    ''' An empty id on entry means a new rule. After a successful OK it holds the id the repository
    ''' assigned.
    ''' </summary>
    Private m_sRuleId As String '当前编辑的规则
    Private m_sRtId As String
    ''' <summary>
    ''' When False, the workflow-task tab is removed and no task ids are saved.
    ''' </summary>
    Private m_bHasWF As Boolean
    Private m_oWfTasks As cWfTasks
    Private m_iRuleType As Enum_RuleType
    Private m_bIsSaveAs As Boolean
    Private m_bIsNew As Boolean
    ''' <summary>
    ''' Created or loaded in the Load handler, so every handler below assumes it is not Nothing.
    ''' </summary>
    Private m_oRule As cRuleInsDT

    Private m_oRepo As New cRuleInsDTRepo

    ''' <summary>
    ''' Destination table, looked up by name once and then cached by GetDtDest.
    ''' </summary>
    Private m_oDTDest As ESDBTable = Nothing
    ''' <summary>
    ''' True only during the Load handler, so that checkbox changes made while filling the form do
    ''' not trigger ShowDesc.
    ''' </summary>
    Private m_bFormLoading As Boolean
    ''' <summary>
    ''' The ByRef arguments are written back only when the result is OK. On Cancel the caller's
    ''' sRuleId, bIsSaveAs and oRule keep the values they had before the call.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByRef sRuleId As String, _
                                  ByVal sRtId As String, _
                                  ByVal bHasWF As Boolean, _
                                  ByVal oEfTasks As cWfTasks, _
                                  ByVal eRuleType As Enum_RuleType, _
                                  ByRef bIsSaveAs As Boolean, _
                        Optional ByRef oRule As cRuleBase = Nothing) As System.Windows.Forms.DialogResult
        m_sRuleId = sRuleId
        m_sRtId = sRtId
        m_bHasWF = bHasWF
        m_oWfTasks = oEfTasks
        m_iRuleType = eRuleType

        ShowAndReturn = Me.ShowDialog
        If ShowAndReturn = System.Windows.Forms.DialogResult.OK Then
            sRuleId = m_sRuleId
            bIsSaveAs = m_bIsSaveAs
            oRule = m_oRule
        End If
    End Function

    Private Sub chkSelectAll_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSelectAll.CheckStateChanged
        ' The select-all box is hidden in the Load handler, so this only runs if something else
        ' makes it visible again. It sets the check state of column 0 in every grid row.
        grd.CheckedAllCol(0, chkSelectAll.Checked, True)
    End Sub
    Private Sub CmdCancle_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancle.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' Turns the checked operation options into codes. Option 0 gives "0", option 1 gives "1" and
    ''' option 2 gives "4". SetFormOp later looks these codes up as comma-separated items, so a rule
    ''' with options 0 and 2 carries both code 0 and code 4.
    ''' </summary>
    Private Sub SetRuleOp()
        Dim sOpCode As String = ""
        If _optOp_0.Checked Then PubFunc.AppItemToList(0, sOpCode, "0", False)
        If _optOp_1.Checked Then PubFunc.AppItemToList(1, sOpCode, "1", False)
        If _optOp_2.Checked Then PubFunc.AppItemToList(4, sOpCode, "4", False)
        m_oRule.Op = sOpCode
    End Sub
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        ' Checks run in a fixed order (name, then fill settings, then operation, then workflow
        ' tasks), and each failure moves focus to the control that needs fixing. Errors raised
        ' below, including the rule's own error, end up at EventErr.
        On Error GoTo EventErr
        If Trim(txtRuleName.Text) = "" Then
            EchoMsg(LoadResString("25995", "规则名称不能为空"))

            txtRuleName.Focus()
            Exit Sub
        ElseIf m_oRule.SetManner.Count = 0 Then
            EchoMsg(LoadResString("25996", "操作内容未定义"))
            cmdSetManner.Focus()
            Exit Sub
        End If

        ' Op must be rebuilt from the current options before the emptiness check, because an
        ' unchecked option leaves no code.
        Call SetRuleOp()
        If String.IsNullOrEmpty(m_oRule.Op) Then
            EchoMsg(LoadResString("25994", "操作方式未定义"))
            tabs.SelectTab(Me.TabPage1)
            Exit Sub
        End If

        Dim sWftIds As String = ""
        Dim sWftNames As String = ""
        Dim sMsg As String = ""
        If m_bHasWF Then
            ' Returns the task ids, fills the task names and may return a warning. The default
            ' button is No, so declining by default returns the user to the task tab with nothing
            ' saved.
            sWftIds = ModUiExpFunc.GetRuleProp_Tids(grd, sWftNames, sMsg)

            If Len(sMsg) > 0 Then
                If MsgBox(sMsg, MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo, LoadResString("25992")) = MsgBoxResult.No Then
                    tabs.SelectedIndex = 1
                    Exit Sub
                End If
            End If
        Else
            sWftIds = ""
            sWftNames = ""
        End If
        With m_oRule
            .RuleId = m_sRuleId
            .RuleName = PubFunc.ClearSpecChar(Me.txtRuleName.Text)

            .WftIds = sWftIds
            .WftNames = sWftNames
            .UseIsNull = chkUseIsNull.Checked
            .AppHide = chkAppHide.Checked
            .AppMenu = chkAppMenu.Checked
            ' MakeDesc runs after all the fields are copied, so the stored description matches
            ' what is about to be saved.
            .MakeDesc()
        End With
        Dim sNameExists As String = ""
        ' On a name clash the repository supplies the message text, and the dialog stays open with
        ' focus on the name.
        If Not m_oRepo.CheckUnique(m_oRule, sNameExists) Then
            EchoMsg(sNameExists)
            Me.txtRuleName.Focus()
            Exit Sub
        End If
        Dim bSaved As Boolean
        ' m_bIsNew was fixed at load from an empty id, so Add is used for new rules and Update for
        ' existing ones.
        If m_bIsNew Then
            bSaved = m_oRepo.Add(m_oRule, Nothing)
        Else
            bSaved = m_oRepo.Update(m_oRule, Nothing, "", "")
        End If
        If Not bSaved Then
            EchoError(m_oRepo.ErrNumber, m_oRepo.ErrDescription, Me.Text, True, 0)
            Exit Sub
        End If
        If m_oRule.ErrNumber = 0 Then
            ' The id is read back after saving so that a newly added rule returns its assigned id
            ' to the caller.
            m_sRuleId = m_oRule.RuleId
        Else
            Err.Raise(m_oRule.ErrNumber, , m_oRule.ErrDescription)
            Exit Sub
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub
EventErr:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)

    End Sub
    Private Sub cmdSaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSaveAs.Click
        _SaveAs()
        ' DialogResult is OK only if _SaveAs reached its Add and closed the form. Any early exit
        ' leaves the flag False.
        m_bIsSaveAs = Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub
    Private Sub _SaveAs()
        Dim sTitle As String = LoadResString("富机关", "另存为")
        Dim sHint As String = LoadResString("25778")

        Dim sText As String = m_oRule.RuleName & "24972"
        Dim sOldName As String
        Dim sInput As String = InputText(sTitle, sHint, sText, "", False, False, False)
        ' An empty input and an unchanged name both cancel quietly, with no record written.
        If Len(sInput) = 0 Then Exit Sub
        If sInput = m_oRule.RuleName Then Exit Sub

        ' Clearing the id makes the following Add create a separate record instead of changing the
        ' loaded one.
        m_oRule.RuleId = ""
        sOldName = m_oRule.RuleName
        m_oRule.RuleName = sInput

        Dim sNameExists As String = ""
        If Not m_oRepo.CheckUnique(m_oRule, sNameExists) Then
            EchoMsg(sNameExists)
            ' Only the name is put back on a clash, so the user can retry with the form still
            ' open.
            m_oRule.RuleName = sOldName
            Exit Sub
        End If


        If Not m_oRepo.Add(m_oRule, Nothing) Then
            EchoError(m_oRepo.ErrNumber, m_oRepo.ErrDescription, Me.Text, True, 0)

            Exit Sub
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub frmDgn_RuleInsSysDT_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo EventErr
        m_bFormLoading = True
        Me.chkSelectAll.Visible = False
        ' The grid width and caption are set before the rule is built. The caption depends only on
        ' the rule type passed in.
        Me.grd.Width = 530
        Select Case m_iRuleType
            Case Enum_RuleType.para_Down
                Me.Text = LoadResString("30595", "报表数据项给数据项")
            Case Enum_RuleType.para_Up
                Me.Text = LoadResString("30596", "数据项给报表数据项")
            Case Enum_RuleType.Table_Ru
                Me.Text = LoadResString("30597", "数据库表记录给数据表")
        End Select
        m_bIsNew = Len(m_sRuleId) = 0
        ' InitForm runs before m_oRule exists, so it may touch only controls.
        InitForm()

        m_oRule = New cRuleInsDT
        m_oRepo.Connect(g_newConnState, "", "")
        ' A new rule gets its report, its type and a destination table name chosen by type.
        ' GetDtDest then resolves that name to a table id right away. Existing rules load all of
        ' this from the repository instead.
        If m_bIsNew Then
            With m_oRule
                .RtId = m_sRtId
                .RuleType = m_iRuleType
                Select Case m_iRuleType
                    Case Enum_RuleType.para_Down
                        .DtNameDest = LoadResString("30600", "报表数据")
                    Case Enum_RuleType.para_Up
                        .DtNameDest = LoadResString("24858", "数据项")
                    Case Enum_RuleType.Table_Ru
                        .DtNameDest = LoadResString("30087", "数据表")
                End Select
            End With
            GetDtDest()
        Else
            m_oRule = m_oRepo.GetOne(m_sRuleId, False)
            ' A failed load raises the repository's error, which EventErr shows, and the form
            ' still opens.
            If m_oRule Is Nothing Then Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
        End If
        If Not m_bIsNew Then SetForm()

        If m_bHasWF Then
            ModUiExpFunc.SetForm_RuleTasks(m_oRule.WftNames, m_oWfTasks, grd)
        End If
        ' Save As needs a stored rule to copy, so it is disabled for new rules.
        cmdSaveAs.Enabled = Not m_bIsNew
        m_bFormLoading = False
        Exit Sub
EventErr:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub
    Private Sub SetForm()
        ' Guards against a loaded rule that came back without an id before its values are shown.
        If m_oRule.RuleId = "" Then
            Err.Raise(-1, , LoadResString("22892"))
        End If
        With m_oRule
            txtRuleName.Text = .RuleName
            ShowRuleDescription(rtxRule, m_oRule.RuleDesc)
            chkUseIsNull.Checked = .UseIsNull
        End With
        SetFormOp()
    End Sub
    ''' <summary>
    ''' The options are only ever set here, never cleared, because they start unchecked on a freshly
    ''' loaded form. AppHide and AppMenu are restored only when code 4 is present, which matches the
    ''' option that enables them.
    ''' </summary>
    Private Sub SetFormOp()
        If PubFunc.ItemExists(0, m_oRule.Op, ",") Then _optOp_0.Checked = True
        If PubFunc.ItemExists(1, m_oRule.Op, ",") Then _optOp_1.Checked = True
        If PubFunc.ItemExists(4, m_oRule.Op, ",") Then
            _optOp_2.Checked = True
            chkAppHide.Checked = m_oRule.AppHide
            chkAppMenu.Checked = m_oRule.AppMenu
        End If
    End Sub
    Private Sub InitForm()
        InitForm_tabs()

        If Not m_bHasWF Then
            ' Index 1 is the workflow-task tab. cmdOk_Click switches to that same index when it
            ' reports task warnings.
            tabs.TabPages.RemoveAt(1)
        End If
    End Sub
    Private Sub InitForm_tabs()
    End Sub
    Private Sub optOp_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optOp.CheckedChanged
        ' The sender is late-bound here, and only the option that became checked refreshes the
        ' description.
        If eventSender.Checked Then
            On Error GoTo EventErr
            ShowDesc()
            Exit Sub
EventErr:
            EchoError(Err.Number, Err.Description, Me.Text, True, 0)

        End If
    End Sub
    Private Sub _optOp_2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_2.CheckedChanged
        ' The two app checkboxes apply only to option 2, and clearing them when it is unchecked
        ' stops stale flags from being saved.
        chkAppHide.Enabled = _optOp_2.Checked
        chkAppMenu.Enabled = _optOp_2.Checked
        If Not _optOp_2.Checked Then
            chkAppMenu.Checked = False
            chkAppHide.Checked = False
        End If
        ShowDesc()
    End Sub
    Private Sub _optOp_0_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_0.CheckedChanged
        ' Options 0 and 1 exclude each other: checking one clears the other. Option 2 can be
        ' combined with either.
        If _optOp_0.Checked Then
            _optOp_1.Checked = False
        End If
        ShowDesc()
    End Sub
    Private Sub _optOp_1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_1.CheckedChanged
        If _optOp_1.Checked Then
            _optOp_0.Checked = False
        End If
        ShowDesc()
    End Sub
    Private Sub cmdSelTab_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelTab.Click
        Dim frmDgn_TRule_Table_Renamed As New frmDgn_TRule_Table
        Dim iRtc As Integer
        ' sOld starts as a copy of the current table list, and the picker dialog may replace it
        ' through ByRef. m_oRule.Dts keeps the previous list until the end, so the two lists can
        ' be compared.
        Dim sOld As String = m_oRule.Dts
        Dim sDiff As String
        Dim sExp As String
        Dim oExpW As New cExpressionWrapper
        On Error GoTo EventErr

        If frmDgn_TRule_Table_Renamed.ShowAndReturn(sOld, m_oRule.JoinCond, "") = System.Windows.Forms.DialogResult.OK Then
            ' Cleanup runs only when a previous list existed and the user changed it.
            ' PubFunc.SetMinus is given the previous list first and the new list second, and its
            ' result drives the cleanup.
            If m_oRule.Dts <> "" And sOld <> m_oRule.Dts Then
                sDiff = PubFunc.SetMinus(m_oRule.Dts, sOld, ",")
                If sDiff <> "" Then
                    If m_oRule.FilterCond <> "" Then
                        With oExpW
                            .Conn(g_newConnState)
                            .setRt(m_sRtId)
                            ' Removes references to the tables in sDiff from the filter
                            ' expression, using the wrapper that was connected just above.
                            .removeDt(sDiff, m_oRule.FilterCond, 4)
                        End With
                    End If
                    If m_oRule.SetManner.Count > 0 Then
                        ' The loop runs from the last fill setting down to the first, so removing
                        ' item iRtc does not move the 1-based indexes still to be visited.
                        For iRtc = m_oRule.SetManner.Count To 1 Step -1
                            sExp = m_oRule.SetManner.Item(iRtc).Expr
                            If oExpW.checkDtInsExp(sDiff, sExp) Then
                                m_oRule.SetManner.Remove(iRtc)
                            End If
                        Next
                        ' The fill settings' own description is rebuilt after removals, before
                        ' ShowDesc rebuilds the rule description.
                        m_oRule.SetManner.MakeDesc()
                    End If
                End If
            End If
            m_oRule.Dts = sOld
            ShowDesc()
        End If
EventExit:
        frmDgn_TRule_Table_Renamed = Nothing

        Exit Sub
EventErr:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume EventExit
    End Sub

    Private Sub cmdWhere_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdWhere.Click
        Dim OExp As New frmDgn_Exp
        Dim bAllowInsExp As Boolean

        On Error GoTo EventErr

        ' FilterCond is handed to the expression editor together with the current table list,
        ' which limits what the filter can refer to. Only an OK result refreshes the description.
        If OExp.ShowAndReturn(m_oRule.FilterCond, bAllowInsExp, Enum_ExpDataType.ExpDt_NoIns _
                                            , Enum_esExpUseFor.ExpIsFilter _
                                            , Enum_ExpDataType.ExpDt_NoIns _
                                            , m_oRule.Dts, m_sRtId, LoadResString("25793"), False, 0, "", "", "", "") = System.Windows.Forms.DialogResult.OK _
                                            Then
            ShowDesc()
        End If

EventExit:
        OExp = Nothing
        Exit Sub
EventErr:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume EventExit
    End Sub


    Private Sub cmdSetManner_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSetManner.Click
        Dim OSet As New frmDgn_RuleU_Fill
        Dim bIsAttAddNew As Boolean

        On Error GoTo EventErr
        ' Makes sure the destination table is loaded before the fill dialog needs it. For an
        ' existing rule this is the first lookup.
        Call GetDtDest()
        bIsAttAddNew = m_oRule.AttForm
        ' The attachment settings are copied into locals, and they are written back only on OK, so
        ' cancelling the fill dialog leaves them untouched.
        Dim sAttRtfIds As String = m_oRule.AttRtfIds
        Dim sAttNames As String = m_oRule.AttNames
        Dim sAttShowRtfIds As String = m_oRule.AttShowRtfIds
        Dim sAttShowRtfNames As String = m_oRule.AttShowRtfNames
        If OSet.ShowAndReturn(m_oRule.SetManner, m_sRtId, m_oDTDest, m_oRule.Dts, m_iRuleType, bIsAttAddNew, _
                        sAttRtfIds, sAttNames, sAttShowRtfIds, sAttShowRtfNames) = System.Windows.Forms.DialogResult.OK Then
            m_oRule.AttForm = bIsAttAddNew
            m_oRule.AttRtfIds = sAttRtfIds
            m_oRule.AttNames = sAttNames
            m_oRule.AttShowRtfIds = sAttShowRtfIds
            m_oRule.AttShowRtfNames = sAttShowRtfNames
            ShowDesc()
        End If
EventExit:
        OSet = Nothing
        Exit Sub
EventErr:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume EventExit
    End Sub

    Private Sub GetDtDest()
        Dim oDTRepo As ESDBTableRepo
        ' Returns at once once cached, so the lookup by m_oRule.DtNameDest happens at most once
        ' for each form instance.
        If Not m_oDTDest Is Nothing Then Exit Sub
        oDTRepo = New ESDBTableRepo
        oDTRepo.Connect(g_newConnState, "", "")
        m_oDTDest = oDTRepo.GetOne(m_oRule.DtNameDest, True, False, False)
        ' A failed lookup raises the table repository's error, and the caller's error handler
        ' reports it.
        If m_oDTDest Is Nothing Then Err.Raise(oDTRepo.ErrNumber, , oDTRepo.ErrDescription)
        m_oRule.DtIdDest = m_oDTDest.Id
    End Sub

    Private Sub ShowDesc()
        ' Skipped during load so that SetFormOp's option changes do not rebuild Op and the
        ' description from a half-filled form.
        If m_bFormLoading Then Exit Sub
        ' Op is rebuilt first because MakeDesc uses the rule's current fields, and the options may
        ' just have changed.
        Call SetRuleOp()
        m_oRule.MakeDesc()
        ShowRuleDescription(Me.rtxRule, m_oRule.RuleDesc)
    End Sub
End Class
