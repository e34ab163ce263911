' Edits a comma-separated batch of rules in one dialog, changing trigger timing, workflow task
' scope and a null-handling flag. The caller must open it through ShowAndReturn, because Load
' reads the fields set there. Load starts with all three tab pages detached. Each section checkbox
' attaches or detaches its own page, and OK is enabled only while at least one page is shown. On
' OK each rule is loaded, only the checked sections are applied to it, and it is saved; the first
' failure stops the loop.
Option Compare Text

Public Class frmDgn_RuleInsSysDTBatch
    ''' <summary>
    ''' Split on commas with no trimming, so any spaces stay part of each id passed to GetOne.
    ''' </summary>
    Private m_sRuleIds As String
    ''' <summary>
    ''' When False, the task grid is never filled and the workflow checkbox is disabled, so that
    ''' page cannot be opened.
    ''' </summary>
    Private m_bHasWf As Boolean
    Private m_oWfTasks As cWfTasks
    Private m_iRuleType As Enum_RuleType

    ''' <summary>
    ''' Fields are assigned before ShowDialog so that Load can already see the rule type and
    ''' workflow data. The result is OK only after every rule has been updated.
    ''' </summary>
    Public Function ShowAndReturn(ByVal ruleIds As String, ByVal hasWf As Boolean, ByVal wfTasks As cWfTasks, ByVal ruleType As Enum_RuleType) As DialogResult
        m_sRuleIds = ruleIds
        m_bHasWf = hasWf
        m_oWfTasks = wfTasks
        m_iRuleType = ruleType

        Return Me.ShowDialog()
    End Function

    Private Sub frmDgn_RuleInsSysDTBatch_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Any other rule type keeps the designer title.
            Select Case m_iRuleType
                Case Enum_RuleType.Enum_RuleType_BaseFillIn
                    Me.Text = ResourceControl.LoadResString("3320162", "设置预赋值时的触发条件、作用范围的流程节点属性")
                Case Enum_RuleType.Enum_RuleType_BaseValid
                    Me.Text = ResourceControl.LoadResString("3320163", "设置判断校验时的触发条件、作用范围的流程节点属性")
                Case Enum_RuleType.Enum_RuleType_BaseListFilter
                    Me.Text = ResourceControl.LoadResString("5150028", "删除列表行记录后处理触发条件、作用范围的流程节点属性")
            End Select
            ' Detaching the pages leaves TabCount at 0; they come back only through the section
            ' checkboxes.
            Me.TabPage1.Parent = Nothing
            Me.TabPage2.Parent = Nothing
            Me.TabPage3.Parent = Nothing
            If m_bHasWf Then
                ModUiExpFunc.SetForm_RuleTasks("", m_oWfTasks, grd)
            Else
                Me.chkWorkFlowTask.Enabled = False
            End If
            ' Called directly so that the AppHide/AppMenu enabled state matches _optOp_2 from the
            ' start.
            Me._optOp_2_Click(Nothing, Nothing)
            Me.btnOk.Enabled = False

        Catch ex As System.Exception
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try
    End Sub

    Private Sub chkTriggers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTriggers.Click

        ' Setting Parent appends the page at the end, so the tab order follows the order in which
        ' boxes were checked.
        If Me.chkTriggers.Checked Then
            Me.TabPage1.Parent = Me.tabs
            Me.tabs.SelectedTab = Me.TabPage1
        Else
            Me.TabPage1.Parent = Nothing
            Me.tabs.SelectedIndex = 0
        End If
        ' OK is usable only while at least one section is selected for the batch.
        Me.btnOk.Enabled = Me.tabs.TabCount > 0
    End Sub

    Private Sub chkWorkFlowTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkWorkFlowTask.Click
        If Me.chkWorkFlowTask.Checked Then
            Me.TabPage2.Parent = Me.tabs
            Me.tabs.SelectedTab = Me.TabPage2
        Else
            Me.TabPage2.Parent = Nothing
            Me.tabs.SelectedIndex = 0
        End If
        Me.btnOk.Enabled = Me.tabs.TabCount > 0
    End Sub

    Private Sub chkAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAdvanced.Click
        If Me.chkAdvanced.Checked Then
            Me.TabPage3.Parent = Me.tabs
            Me.tabs.SelectedTab = Me.TabPage3
        Else
            Me.TabPage3.Parent = Nothing
            Me.tabs.SelectedIndex = 0
        End If
        Me.btnOk.Enabled = Me.tabs.TabCount > 0
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Handles all three options. AppHide and AppMenu only apply with _optOp_2 and are cleared
    ''' otherwise, so a hidden stale check cannot be saved.
    ''' </summary>
    Private Sub _optOp_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_2.CheckedChanged, _optOp_1.CheckedChanged, _optOp_0.CheckedChanged
        Me.chkAppHide.Enabled = Me._optOp_2.Checked
        Me.chkAppMenu.Enabled = Me._optOp_2.Checked
        If Me._optOp_2.Checked = False Then
            Me.chkAppHide.Checked = False
            Me.chkAppMenu.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' This handler and the next keep _optOp_0 and _optOp_1 exclusive; neither touches _optOp_2, so
    ''' it can be combined with either.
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

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            Dim ruleHandle As New cRuleInsDT
            Dim ruleHods As New cRuleInsDTRepo
            ruleHods.Connect(gModule.g_newConnState, "", "")
            ' Each rule is reloaded and receives only the checked sections; unchecked sections
            ' keep their stored values.
            Dim ruleIds As String() = m_sRuleIds.Split(","c)
            For n As Integer = 0 To ruleIds.Length - 1
                ruleHandle = ruleHods.GetOne(ruleIds(n), False)
                If Me.chkTriggers.Checked Then
                    SetRuleOp(ruleHandle)
                    ' Op depends only on the form, so this fails on the first rule, before any
                    ' update, and never leaves a partial batch.
                    If String.IsNullOrEmpty(ruleHandle.Op) Then
                        ErrorControl.EchoMsg(ResourceControl.LoadResString("3320160", "请选择触发时机"))
                        Me.tabs.SelectTab(Me.TabPage1)
                        Exit Sub
                    Else
                        ' Runs only after a non-empty Op has been assigned.
                        ruleHandle.MakeDesc()
                        If Me._optOp_2.Checked Then
                            ruleHandle.AppHide = Me.chkAppHide.Checked
                            ruleHandle.AppMenu = Me.chkAppMenu.Checked
                        Else
                            ruleHandle.AppHide = False
                            ruleHandle.AppMenu = False
                        End If
                    End If
                End If
                If Me.chkWorkFlowTask.Checked Then
                    Dim strTaskNames As String = ""
                    Dim strTaskIds As String = ""
                    Dim strErr As String = ""
                    If m_bHasWf Then
                        ' The grid is read again for every rule, giving the same ids each time;
                        ' the error prompt below is limited to the first rule.
                        strTaskIds = ModUiExpFunc.GetRuleProp_Tids(grd, strTaskNames, strErr)
                        If Len(strErr) > 0 AndAlso n = 0 Then
                            ' Asked once, on the first rule: No stops before any rule is saved. Yes
                            ' keeps whatever task ids were returned.
                            If MsgBox(strErr, MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, ResourceControl.LoadResString("3310158")) = MsgBoxResult.No Then
                                Me.tabs.SelectedTab = Me.TabPage2
                                Exit Sub
                            End If
                        End If
                    Else
                        ' Only reachable if the disabled checkbox was checked anyway; it clears
                        ' the task scope.
                        strTaskIds = ""
                        strTaskNames = ""
                    End If
                    ruleHandle.WftIds = strTaskIds
                    ruleHandle.WftNames = strTaskNames
                End If
                If Me.chkAdvanced.Checked = True Then
                    ruleHandle.UseIsNull = Me.chkUseIsNull.Checked
                End If
                ' On failure the rules already updated stay saved, the dialog stays open and
                ' DialogResult is not set to OK.
                If Not ruleHods.Update(ruleHandle, Nothing, "", "") Then
                    ErrorControl.EchoError(ruleHods.ErrNumber, ruleHods.ErrDescription, Me.Text, True, 0)
                    Exit Sub
                End If
            Next
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As System.Exception
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' op starts empty, and a code/label pair is appended for each checked option (0, 1, 4). With
    ''' nothing checked Op stays empty, which btnOk_Click rejects.
    ''' </summary>
    Private Sub SetRuleOp(ByRef rule As cRuleInsDT)
        Dim op As String = ""
        If Me._optOp_0.Checked Then
            AppItemToList(0, op, "打开业务单据或文件时", False)
        End If
        If Me._optOp_1.Checked Then
            AppItemToList(1, op, "准备关闭业务单据或文件时", False)
        End If
        If Me._optOp_2.Checked Then
            AppItemToList(4, op, "关闭时机", False)
        End If

        rule.Op = op
    End Sub

End Class
