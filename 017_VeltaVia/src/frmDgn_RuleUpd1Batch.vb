' A dialog that applies one set of chosen settings to several rules at once. The caller passes a
' comma-separated id list, a workflow flag and a task collection to ShowAndReturn, which stores
' them before Load runs. Three check boxes attach or detach tab pages, and OK is enabled only
' while at least one page is attached. On OK, each rule is loaded, changed by SetProperty only in
' the checked sections, and saved. The first failure stops the loop, and rules saved before it are
' not rolled back here.
Option Compare Text
Option Explicit On

Imports System.Windows.Forms
Imports CLDBCommon
Public Class frmDgn_RuleUpd1Batch
    Inherits BaseDialogForm

    Dim m_sRuleIds As String = ""
    Dim m_bHasWf As Boolean = False
    Dim m_oWfTasks As cWfTasks
    ''' <summary>
    ''' Reset at the start of each OK click, so the workflow warning is asked at most once per batch
    ''' rather than once per rule.
    ''' </summary>
    Dim m_bWfAsked As Boolean = False

    ''' <summary>
    ''' The fields are set before ShowDialog so the Load handler can read them. The result is OK
    ''' only after every rule has been updated.
    ''' </summary>
    Public Function ShowAndReturn(ByVal ruleIds As String, ByVal hasWf As Boolean, ByVal wfTasks As cWfTasks) As System.Windows.Forms.DialogResult

        m_sRuleIds = ruleIds
        m_bHasWf = hasWf
        m_oWfTasks = wfTasks

        Return Me.ShowDialog()

    End Function

    Private Sub frmDgn_RuleUpd1Batch_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' All pages are detached so the tab control starts empty. Each check box then reattaches
        ' its own page.
        Me.TabPage1.Parent = Nothing
        Me.TabPage2.Parent = Nothing
        Me.TabPage3.Parent = Nothing

        If m_bHasWf Then
            Me.chkWorkFlowTask.Enabled = True
            ' The task grid is filled only when workflow exists. Otherwise the box stays disabled,
            ' so page 2 can never be shown.
            Call SetForm_RuleTasks("", m_oWfTasks, Me.grd)
        Else
            Me.chkWorkFlowTask.Enabled = False
        End If

        ' Calling the handler directly syncs which dependent boxes are enabled with the radio
        ' buttons' initial state.
        Me._optOp_3_Click(Nothing, Nothing)
        ' OK starts disabled because no page is attached yet.
        Me.btnOk.Enabled = False

    End Sub

    Private Sub chkTriggers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTriggers.Click

        If Me.chkTriggers.Checked Then
            Me.TabPage1.Parent = Me.tabs
            Me.tabs.SelectedTab = Me.TabPage1
        Else
            Me.TabPage1.Parent = Nothing
            Me.tabs.SelectedIndex = 0
        End If

        ' For example, unchecking the only checked box leaves 0 pages, which disables OK.
        Me.btnOk.Enabled = (Me.tabs.TabPages.Count > 0)

    End Sub

    Private Sub chkWorkFlowTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkWorkFlowTask.Click
        If Me.chkWorkFlowTask.Checked Then
            Me.TabPage2.Parent = Me.tabs
            Me.tabs.SelectedTab = Me.TabPage2
        Else
            Me.TabPage2.Parent = Nothing
            Me.tabs.SelectedIndex = 0
        End If
        Me.btnOk.Enabled = (Me.tabs.TabPages.Count > 0)
    End Sub

    Private Sub chkAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAdvanced.Click
        If Me.chkAdvanced.Checked Then
            Me.TabPage3.Parent = Me.tabs
            Me.tabs.SelectedTab = Me.TabPage3
        Else
            Me.TabPage3.Parent = Nothing
            Me.tabs.SelectedIndex = 0
        End If
        Me.btnOk.Enabled = (Me.tabs.TabPages.Count > 0)
    End Sub

    ''' <summary>
    ''' Boxes that become disabled are also cleared, so a choice the user can no longer see is never
    ''' applied.
    ''' </summary>
    Private Sub _optOp_3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_3.CheckedChanged, _optOp_2.CheckedChanged
        Me.chkAppHide.Enabled = Me._optOp_3.Checked
        Me.chkAppMenu.Enabled = Me._optOp_3.Checked
        Me.chkOpUpd.Enabled = Me._optOp_2.Checked

        If Me._optOp_3.Checked = False Then
            Me.chkAppHide.Checked = False
            Me.chkAppMenu.Checked = False
        End If
        If Me._optOp_2.Checked = False Then
            Me.chkOpUpd.Checked = False
        End If
    End Sub


    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            Dim rule As New cRuleUpd
            Dim ruleRepo As New cRuleUpdRepo
            Call ruleRepo.Connect(g_newConnState, "", "")
            Dim ruleIds() As String = Split(m_sRuleIds, ",")
            Dim i As Integer
            m_bWfAsked = False

            For i = 0 To ruleIds.Length - 1
                rule = ruleRepo.GetOne(ruleIds(i))
                If ruleRepo.ErrNumber <> 0 Then
                    Call ErrorControl.EchoError(ruleRepo.ErrNumber, ruleRepo.ErrDescription, Me.Text, True, 0)
                    Exit Sub
                End If
                ' A False result means validation failed or the user declined the prompt.
                ' SetProperty already gave feedback, so no error is echoed here.
                If SetProperty(rule) = False Then
                    Exit Sub
                End If
                If ruleRepo.Update(rule, Nothing, "", "") = False Then
                    Call ErrorControl.EchoError(ruleRepo.ErrNumber, ruleRepo.ErrDescription, Me.Text, True, 0)
                    Exit Sub
                End If
            Next

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ' The exception is reported and the dialog stays open.
            Call ErrorControl.EchoError(ex, -1, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Item 3 is added only together with item 2, when chkOpUpd is checked. For example, option 2
    ''' with chkOpUpd checked yields items 2 and 3.
    ''' </summary>
    Private Function SetProperty(ByRef rule As cRuleUpd) As Boolean
        Dim op As String = ""

        If Me.chkTriggers.Checked Then
            If Me._optOp_1.Checked Then Call AppItemToList(1, op)
            If Me._optOp_2.Checked Then
                Call AppItemToList(2, op)
                If Me.chkOpUpd.CheckState = CheckState.Checked Then Call AppItemToList(3, op)
            End If
            If Me._optOp_3.Checked Then Call AppItemToList(4, op)
            ' Empty only when none of the three options is selected.
            If String.IsNullOrEmpty(op) Then
                Call ErrorControl.EchoMsg(ResourceControl.LoadResString("17064", "至少选择一种计算方式"))
                Call Me.tabs.SelectTab(Me.TabPage1)
                Return False
            End If

            rule.Op = op
            ' Called after Op is assigned, so the description reflects the new value.
            rule.MakeDesc()

            rule.AppHide = Me.chkAppHide.Checked
            rule.AppMenu = Me.chkAppMenu.Checked
        End If

        Dim tNames As String = ""
        Dim tIds As String = ""
        Dim checking As String = ""

        If Me.chkWorkFlowTask.Checked Then
            tIds = GetRuleProp_Tids(Me.grd, tNames, checking)
            ' Answering No returns False, which aborts the whole batch. Answering Yes sets the
            ' flag, so later rules skip the prompt.
            If String.IsNullOrEmpty(checking) = False AndAlso Not m_bWfAsked Then
                If MsgBox(checking, vbYesNo + vbDefaultButton2, ResourceControl.LoadResString("928")) = vbNo Then
                    Me.tabs.SelectedTab = Me.TabPage2
                    Return False
                End If
                m_bWfAsked = True
            End If
            rule.WftIds = tIds
            rule.WftNames = tNames
        End If

        ' Unchecked sections leave the loaded rule values untouched.
        If Me.chkAdvanced.Checked Then
            rule.UseIsNull = Me.chkUseIsNull.Checked
            rule.UpdTmpCase = Me.chkUpdTmpCase.Checked
            rule.UpdWfHisData = Me.chkUpdWfHisData.Checked
            rule.NotTriggerWi = Me.ChkNotTriggerWi.Checked
        End If
        Return True
    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
