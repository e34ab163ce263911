' A dialog applies one set of changes to several stored rules, whose ids arrive as a
' comma-separated string. ShowAndReturn stores the ids, the workflow flag and the task list before
' showing the form modally, so Load and the OK handler can read them. Each of three check boxes
' shows or hides its own tab page, and that choice decides which group of settings gets written.
' On OK, each rule is loaded, gets only the checked groups, and is saved in turn; the first
' failure stops the batch, and rules saved before it stay saved.
Option Compare Text
Option Explicit On

Public Class frmDgn_RuleNewWordBatch
    Inherits BaseDialogForm

    Private m_sRuleIds As String
    Private m_bHasWf As String
    Private m_oWfTasks As cWfTasks


    ''' <summary>
    ''' The fields must be set before ShowDialog, because Load reads them as soon as the form opens.
    ''' </summary>
    Public Function ShowAndReturn(ByVal ruleIds As String, ByVal hasWf As Boolean, ByVal wfTasks As cWfTasks) As DialogResult
        m_sRuleIds = ruleIds
        m_bHasWf = hasWf
        m_oWfTasks = wfTasks
        Return Me.ShowDialog()
    End Function


    Private Sub frmDgn_RuleCaseBatch_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Detaching all three pages leaves the tab control empty; the check box handlers attach
        ' them again.
        TabPage1.Parent = Nothing
        TabPage2.Parent = Nothing
        TabPage3.Parent = Nothing

        ' With a workflow, option 0 is hidden and relabelled option 1 takes its place, so a
        ' selection on the hidden option moves to option 1.
        If m_bHasWf Then
            Call SetForm_RuleTasks("", m_oWfTasks, grd)
            _optOp_0.Visible = False
            _optOp_1.Text = LoadResString("40031", "自动执行")
            If _optOp_0.Checked Then
                _optOp_1.Checked = True
            End If
        Else
            chkWorkFlowTask.Enabled = False
        End If

        ' Calling the handler directly makes the two app check boxes match the starting state of
        ' option 3.
        _optOp_3_CheckedChanged(Nothing, Nothing)
        btnOk.Enabled = False
    End Sub


    Private Sub _optOp_3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_3.CheckedChanged
        ' The app hide and menu choices only apply under option 3; clearing them when it is off
        ' keeps stale ticks out of the save.
        chkAppHide.Enabled = _optOp_3.Checked
        chkAppMenu.Enabled = _optOp_3.Checked
        If _optOp_3.Checked = False Then
            chkAppHide.Checked = False
            chkAppMenu.Checked = False
        End If
    End Sub

    Private Sub _optOp_0_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_0.CheckedChanged
        ' Options 0 and 1 clear each other, while option 3 is independent of both.
        If _optOp_0.Checked Then
            _optOp_1.Checked = False
        End If
    End Sub

    Private Sub _optOp_1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_1.CheckedChanged
        If _optOp_1.Checked Then
            _optOp_0.Checked = False
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The op list gets one code for each checked option, so it stays an empty string when none are
    ''' checked.
    ''' </summary>
    Private Sub SetRuleOp(ByRef rule As cRuleNewWord)
        Dim sOp As String
        sOp = ""

        If _optOp_0.Checked Then
            Call AppItemToList(EM_NEWCASE_Op.ncoNewWord, sOp, LoadResString(40071), False)
        End If
        If _optOp_1.Checked Then
            Call AppItemToList(EM_NEWCASE_Op.ncoAutoExecute, sOp, LoadResString(40075), False)
        End If
        If _optOp_3.Checked Then
            Call AppItemToList(EM_NEWCASE_Op.ncoWordOnProc, sOp, LoadResString(40079), False)
        End If

        rule.Op = sOp

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try

            Dim rule As cRuleNewWord
            rule = New cRuleNewWord

            Dim rpt As cRuleNewWordRepo
            rpt = New cRuleNewWordRepo
            rpt.Connect(g_newConnState)

            Dim ids() As String
            ' Ids are not trimmed, and an empty string gives one empty id.
            ids = m_sRuleIds.Split(",")

            Dim i As Integer
            For i = 0 To ids.Length - 1
                rule = rpt.GetOne(ids(i))

                ' An error ends the batch here; rules updated in earlier passes are not rolled
                ' back.
                If (rpt.ErrNumber <> 0) Then
                    Call EchoError(rpt.ErrNumber, rpt.ErrDescription)
                    Exit Sub
                End If

                If chkTriggers.Checked = True Then
                    Call SetRuleOp(rule)

                    ' The check depends only on the form's options, so if it fails it fails on the
                    ' first rule, before anything is saved.
                    If String.IsNullOrEmpty(rule.Op) Then
                        Call EchoMsg(LoadResString("40229", "请选择一个处理时机，规则才能生效。"))
                        tabs.SelectTab(TabPage1)
                        Exit Sub
                    End If

                    ' The description is built after Op is assigned and before AppHide and AppMenu
                    ' are set.
                    Call rule.MakeDesc()
                    If _optOp_3.Checked Then
                        rule.AppHide = chkAppHide.Checked
                        rule.AppMenu = chkAppMenu.Checked
                    Else
                        rule.AppHide = False
                        rule.AppMenu = False
                    End If
                End If

                If chkWorkFlowTask.Checked = True Then
                    Dim sReturnTNames As String
                    Dim sReturnTIds As String
                    Dim sMsg As String
                    sReturnTNames = ""
                    sReturnTIds = ""
                    sMsg = ""
                    If m_bHasWf Then
                        ' The same grid is read on every pass, so every rule gets the same task
                        ' ids and names.
                        sReturnTIds = GetRuleProp_Tids(grd, sReturnTNames, sMsg)
                        If Len(sMsg) > 0 AndAlso i = 0 Then
                            ' This question comes up once, on the first rule. Answering No stops
                            ' the batch before any rule is saved.
                            If MsgBox(sMsg, MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, LoadResString("10019", "")) = MsgBoxResult.No Then
                                Exit Sub
                            End If
                        End If
                    Else
                        ' Without a workflow, checking this section clears the rule's task ids and
                        ' names.
                        sReturnTIds = ""
                        sReturnTNames = ""
                    End If

                    rule.WftIds = sReturnTIds
                    rule.WftNames = sReturnTNames

                End If

                If chkAdvanced.Checked Then
                    ' Unchecked sections leave these values as they were loaded.
                    rule.UseIsNull = chkUseIsNull.Checked
                    rule.DistinctFromSelf = chkDistinctFromSelf.Checked
                End If

                ' Each rule is saved on its own pass, so a failure on rule three of five leaves
                ' rules one and two changed.
                rpt.Update(rule)

                If (rpt.ErrNumber <> 0) Then
                    Call EchoError(rpt.ErrNumber, rpt.ErrDescription)
                    Exit Sub
                End If

            Next
            ' This is reached only when every id loaded and saved without an error.
            Me.DialogResult = DialogResult.OK
            Me.Close()

        Catch ex As Exception
            ' The dialog stays open after an exception, and updates already made are kept.
            Call EchoError(-1, ex.Message)
        End Try
    End Sub

    Private Sub chkTriggers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTriggers.Click
        If chkTriggers.Checked Then
            TabPage1.Parent = tabs
            tabs.SelectedTab = TabPage1
        Else
            TabPage1.Parent = Nothing
            tabs.SelectedIndex = 0
        End If

        ' OK is enabled only while at least one page is attached; for example, with triggers and
        ' advanced checked the count is 2, and after unchecking both it is 0.
        btnOk.Enabled = tabs.TabCount > 0
    End Sub

    Private Sub chkWorkFlowTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkWorkFlowTask.Click
        If chkWorkFlowTask.Checked Then
            TabPage2.Parent = tabs
            tabs.SelectedTab = TabPage2
        Else
            TabPage2.Parent = Nothing
            tabs.SelectedIndex = 0
        End If

        btnOk.Enabled = tabs.TabCount > 0
    End Sub

    Private Sub chkAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAdvanced.Click
        If chkAdvanced.Checked Then
            TabPage3.Parent = tabs
            tabs.SelectedTab = TabPage3
        Else
            TabPage3.Parent = Nothing
            tabs.SelectedIndex = 0
        End If

        btnOk.Enabled = tabs.TabCount > 0
    End Sub

End Class
