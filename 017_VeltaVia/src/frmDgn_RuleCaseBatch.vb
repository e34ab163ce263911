' Lets the user apply one set of chosen settings to a batch of rules of a single type, new-case or
' delete-case, whose ids arrive as a comma-separated string. ShowAndReturn stores the ids, the
' workflow flag, the task list and the rule type in fields before showing the dialog, and the Load
' handler reads them to set the caption and the visible options. Three section check boxes each
' attach or detach a tab page, and OK stays enabled only while at least one page is attached. On
' OK each rule is loaded, the ticked sections are written onto it, and it is saved; an error stops
' the loop, leaving rules already saved as they are.
Option Compare Text
Public Class frmDgn_RuleCaseBatch

    Private m_sRuleIds As String
    Private m_bHasWf As String
    Private m_oWfTasks As cWfTasks
    Private m_iRuleType As Enum_RuleType
    ''' <summary>
    ''' The fields must be set before ShowDialog because the Load handler reads them; the form only
    ''' closes with OK from btnOk_Click, after every rule was saved.
    ''' </summary>
    Public Function ShowAndReturn(ByVal ruleIds As String, ByVal hasWf As Boolean, ByVal wfTasks As cWfTasks, ByVal ruleType As Enum_RuleType) As System.Windows.Forms.DialogResult
        m_sRuleIds = ruleIds
        m_bHasWf = hasWf
        m_oWfTasks = wfTasks
        m_iRuleType = ruleType
        Return Me.ShowDialog
    End Function

    Private Sub frmDgn_RuleCaseBatch_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' All three pages start detached; the section check box handlers attach them, so the page
        ' of an unticked section never shows.
        Me.TabPage1.Parent = Nothing
        Me.TabPage2.Parent = Nothing
        Me.TabPage3.Parent = Nothing

        If m_iRuleType = Enum_RuleType.T_RULE_DELCASE Then
            Me.Text = ResourceControl.LoadResString("1000462", "")
            Me.chkDistinctFromSelf.Visible = False
        ElseIf m_iRuleType = Enum_RuleType.T_RULE_NEWCASE Then
            Me.Text = ResourceControl.LoadResString("1000463", "")
            Me.chkDistinctFromSelf.Visible = True
            Me.chkDistinctFromSelf.Checked = True
        End If
        ' The third operation option is offered only for delete-case rules.
        Me._optOp_2.Visible = (m_iRuleType = Enum_RuleType.T_RULE_DELCASE)

        If m_bHasWf Then
            '初始化工作流任务
            ModUiExpFunc.SetForm_RuleTasks("", m_oWfTasks, grd)
            Me._optOp_0.Visible = False
            Me._optOp_1.Text = ResourceControl.LoadResString("1000464", "")
            Me._optOp_2.Text = ResourceControl.LoadResString("1000465", "")
            ' _optOp_0 is hidden when there is a workflow, so a checked state on it is moved to
            ' _optOp_1 to keep the choice visible.
            If Me._optOp_0.Checked Then
                Me._optOp_1.Checked = True
            End If
        Else
            Me.chkWorkFlowTask.Enabled = False
        End If

        ' Called directly with Nothing arguments to match the two dependent check boxes to the
        ' starting state of _optOp_3.
        Me._optOp_3_CheckedChanged(Nothing, Nothing)
        ' Stays disabled until a section check box attaches a tab page.
        btnOk.Enabled = False
    End Sub

    Private Sub _optOp_3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_3.CheckedChanged
        ' AppHide and AppMenu only apply with _optOp_3; clearing them when it is off keeps old
        ' ticks out of the rule, and btnOk_Click also forces both to False then.
        Me.chkAppHide.Enabled = _optOp_3.Checked
        Me.chkAppMenu.Enabled = _optOp_3.Checked
        If Not _optOp_3.Checked Then
            Me.chkAppHide.Checked = False
            Me.chkAppMenu.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' _optOp_0 and _optOp_1 are kept exclusive by hand here and in the next handler: ticking one
    ''' clears the other.
    ''' </summary>
    Private Sub _optOp_0_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_0.CheckedChanged
        If Me._optOp_0.Checked Then
            Me._optOp_1.Checked = False
        End If
    End Sub

    Private Sub _optOp_1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_1.CheckedChanged
        If Me._optOp_1.Checked Then
            Me._optOp_0.Checked = False
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each checked option adds one code to strValue through PubFunc.AppItemToList, in the fixed
    ''' order 0, 1, 4, 2; _optOp_3 maps to code 4, not 3. If nothing is checked the value stays
    ''' empty, which btnOk_Click rejects.
    ''' </summary>
    Private Sub SetRuleOp(ByRef rule As cRuleBase)
        Dim strValue As String = ""
        If _optOp_0.Checked Then
            PubFunc.AppItemToList(0, strValue, ",", 0)
        End If
        If _optOp_1.Checked Then
            PubFunc.AppItemToList(1, strValue, ",", 0)
        End If
        If _optOp_3.Checked Then
            PubFunc.AppItemToList(4, strValue, ",", 0)
        End If

        If _optOp_2.Checked Then
            PubFunc.AppItemToList(2, strValue, ",", 0)
        End If

        rule.Op = strValue
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            Dim aryIds() As String
            Dim ruleBase As New cRuleBase
            Dim baseRepo As New cRuleBaseRepo
            Dim ruleId As Integer

            ' An id string of "5,9" gives two passes; an empty string still gives one pass with an
            ' empty id.
            aryIds = m_sRuleIds.Split(","c)
            For ruleId = 0 To aryIds.Length - 1
                If m_iRuleType = Enum_RuleType.T_RULE_NEWCASE Then
                    ' A fresh repository is made and connected for each rule, its type chosen by
                    ' m_iRuleType; the casts below rely on GetOne returning the matching rule
                    ' subclass.
                    baseRepo = New cRuleNewCaseRepo
                    baseRepo.Connect(gModule.g_newConnState, "", "")
                    ruleBase = CType(baseRepo, cRuleNewCaseRepo).GetOne(aryIds(ruleId), False)
                ElseIf m_iRuleType = Enum_RuleType.T_RULE_DELCASE Then
                    baseRepo = New cRuleDelCaseRepo
                    baseRepo.Connect(gModule.g_newConnState, "", "")
                    ruleBase = CType(baseRepo, cRuleDelCaseRepo).GetOne(aryIds(ruleId))
                End If
                ' A nonzero ErrNumber counts as failure; leaving here keeps the dialog open and
                ' earlier rules already saved.
                If baseRepo.ErrNumber Then
                    ErrorControl.EchoError(baseRepo.ErrNumber, baseRepo.ErrDescription, "", True, 0)
                    Exit Sub
                End If

                '触发条件
                If Me.chkTriggers.Checked Then
                    ' The options do not change inside the loop, so an empty Op is caught on the
                    ' first rule before anything is saved, and the user is sent back to the
                    ' trigger page.
                    SetRuleOp(ruleBase)
                    If String.IsNullOrEmpty(ruleBase.Op) Then
                        ErrorControl.EchoMsg(ResourceControl.LoadResString("1000466", "1000467"))
                        tabs.SelectTab(Me.TabPage1)
                        Exit Sub
                    End If
                    '运行描述
                    If m_iRuleType = Enum_RuleType.T_RULE_NEWCASE Then
                        CType(ruleBase, cRuleNewCase).MakeDesc()
                    ElseIf m_iRuleType = Enum_RuleType.T_RULE_DELCASE Then
                        CType(ruleBase, cRuleDelCase).MakeDesc()
                    End If
                    ' Writing False when _optOp_3 is off overwrites any stored AppHide and AppMenu
                    ' on the rule.
                    If _optOp_3.Checked Then
                        ruleBase.AppHide = Me.chkAppHide.Checked
                        ruleBase.AppMenu = Me.chkAppMenu.Checked
                    Else
                        ruleBase.AppHide = False
                        ruleBase.AppMenu = False
                    End If
                End If

                If Me.chkWorkFlowTask.Checked Then
                    '工作流任务
                    Dim names As String = ""
                    Dim ids As String = ""
                    Dim sMsg As String = ""
                    If m_bHasWf Then
                        ' The selected task ids and names are read from the grid for every rule,
                        ' so all rules in the batch get the same tasks.
                        ids = ModUiExpFunc.GetRuleProp_Tids(grd, names, sMsg)
                        If Len(sMsg) > 0 AndAlso ruleId = 0 Then
                            ' Asked once, on the first rule: answering No cancels the batch before
                            ' any rule is saved.
                            If MsgBox(sMsg, vbYesNo + vbDefaultButton2, ResourceControl.LoadResString(1010017)) = vbNo Then
                                Exit Sub
                            End If
                        End If
                    Else
                        ' Without a workflow both values are written as empty strings, replacing
                        ' whatever the rule held.
                        ids = ""
                        names = ""
                    End If
                    ruleBase.WftIds = ids
                    ruleBase.WftNames = names
                End If

                If Me.chkAdvanced.Checked Then
                    ruleBase.UseIsNull = Me.chkUseIsNull.Checked
                    If m_iRuleType = Enum_RuleType.T_RULE_NEWCASE Then
                        ' DistinctFromSelf exists only on new-case rules, so delete-case rules
                        ' take just UseIsNull.
                        CType(ruleBase, cRuleNewCase).DistinctFromSelf = Me.chkDistinctFromSelf.Checked
                    End If
                End If

                If m_iRuleType = Enum_RuleType.T_RULE_NEWCASE Then
                    ' Saved through the same repository instance that loaded the rule.
                    CType(baseRepo, cRuleNewCaseRepo).Update(ruleBase, Nothing, "", "")
                ElseIf m_iRuleType = Enum_RuleType.T_RULE_DELCASE Then
                    CType(baseRepo, cRuleDelCaseRepo).Update(ruleBase, Nothing, "", "")
                End If
                If baseRepo.ErrNumber Then
                    ErrorControl.EchoError(baseRepo.ErrNumber, baseRepo.ErrDescription, "", True, 0)
                    Exit Sub
                End If
            Next

            ' Reached only when every id was loaded and saved without an error.
            Me.DialogResult = DialogResult.OK
            Me.Close()

        Catch ex As Exception
            ' Any exception is shown with code -1 and the dialog stays open; rules saved before it
            ' are kept.
            ErrorControl.EchoError(-1, ex.Message, "", True, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Each section handler attaches or detaches its page and falls back to the first remaining
    ''' page; OK is enabled while at least one page is attached.
    ''' </summary>
    Private Sub chkTriggers_Click(sender As Object, e As System.EventArgs) Handles chkTriggers.Click
        If chkTriggers.Checked Then
            Me.TabPage1.Parent = Me.tabs
            Me.tabs.SelectedTab = Me.TabPage1
        Else
            Me.TabPage1.Parent = Nothing
            Me.tabs.SelectedIndex = 0
        End If
        btnOk.Enabled = Me.tabs.TabCount > 0
    End Sub

    Private Sub chkWorkFlowTask_Click(sender As Object, e As System.EventArgs) Handles chkWorkFlowTask.Click
        If Me.chkWorkFlowTask.Checked Then
            Me.TabPage2.Parent = Me.tabs
            Me.tabs.SelectedTab = Me.TabPage2
        Else
            Me.TabPage2.Parent = Nothing
            Me.tabs.SelectedIndex = 0
        End If
        btnOk.Enabled = Me.tabs.TabCount > 0
    End Sub

    Private Sub chkAdvanced_Click(sender As Object, e As System.EventArgs) Handles chkAdvanced.Click
        If Me.chkAdvanced.Checked Then
            Me.TabPage3.Parent = Me.tabs
            Me.tabs.SelectedTab = Me.TabPage3
        Else
            Me.TabPage3.Parent = Nothing
            Me.tabs.SelectedIndex = 0
        End If
        ' TabCount counts only attached pages, so unticking all three sections disables OK again.
        btnOk.Enabled = Me.tabs.TabCount > 0
    End Sub
End Class
