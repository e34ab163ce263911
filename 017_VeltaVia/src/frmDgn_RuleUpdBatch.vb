' Provides a modal dialog that applies the same property changes to a batch of rules given as a
' comma-separated id list. The caller passes the ids and the workflow-task data to ShowAndReturn,
' and the load handler hides all four option pages. Each category checkbox then shows or hides its
' page, and OK is enabled only while at least one page is visible. On OK, each rule is loaded,
' changed by SetProperty from the checked categories only, and saved. The workflow prompt flag is
' shared across that loop.
Option Compare Text
Option Strict Off
Option Explicit On

Public Class frmDgn_RuleUpdBatch
    ''' <summary>
    ''' Comma-separated rule ids, split in btnOK_Click; "12,15" gives two rules.
    ''' </summary>
    Private m_sRuleIds As String

    Private m_bHasWf As Boolean
    Private m_oWfTasks As cWfTasks
    ''' <summary>
    ''' Set after the user answers Yes to the workflow warning, so later rules in the same batch
    ''' skip the prompt; btnOK_Click resets it on every press.
    ''' </summary>
    Private m_bWfAsked As Boolean

    ''' <summary>
    ''' Blocks until the dialog closes and returns True only when btnOK_Click finished every rule
    ''' and set DialogResult to OK; Cancel, a failed update or an exception all return False.
    ''' </summary>
    Function ShowAndReturn(ByVal ruleIds As String, ByVal hasWf As Boolean, _
            ByVal wfTasks As cWfTasks) As Boolean
        m_sRuleIds = ruleIds
        m_bHasWf = hasWf
        m_oWfTasks = wfTasks
        Me.ShowDialog()

        ShowAndReturn = Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Function

    Private Sub frmDgn_RuleUpdBatch_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' All pages start hidden, so a category is applied only after the user ticks its checkbox,
        ' and an untouched rule property keeps its stored value.
        Me.tabs.TabPages.Remove(Me.TabPage1)
        Me.tabs.TabPages.Remove(Me.TabPage2)
        Me.tabs.TabPages.Remove(Me.TabPage3)
        Me.tabs.TabPages.Remove(Me.TabPage4)
        ' Without workflow data the workflow checkbox stays disabled, so TabPage4 can never be
        ' shown and SetProperty never touches the task fields.
        If m_bHasWf Then
            Me.chkWorkFlowTask.Enabled = True
            If m_bHasWf Then SetForm_RuleTasks("", m_oWfTasks, Me.grd)
        Else
            Me.chkWorkFlowTask.Enabled = False
        End If

        InitForm_Cbo()

        ' Starts disabled because no page is visible yet; the four checkbox handlers recompute it
        ' from the visible page count.
        Me.btnOK.Enabled = False
    End Sub
    Private Sub chkTriggers_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTriggers.CheckStateChanged
        If Me.chkTriggers.Checked Then
            ' A page re-added here goes to the end of the tab strip, so page order follows the
            ' order in which categories were ticked.
            Me.tabs.Controls.Add(Me.TabPage1)
            Me.tabs.SelectedTab = Me.TabPage1
        Else
            Me.tabs.TabPages.Remove(Me.TabPage1)
            Me.tabs.SelectedIndex = 0
        End If
        Me.btnOK.Enabled = (Me.tabs.TabPages.Count <> 0)
    End Sub
    Private Sub chkWorkFlowTask_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkWorkFlowTask.CheckStateChanged
        If Me.chkWorkFlowTask.Checked Then
            Me.tabs.Controls.Add(Me.TabPage4)
            Me.tabs.SelectedTab = Me.TabPage4
        Else
            Me.tabs.TabPages.Remove(Me.TabPage4)
            Me.tabs.SelectedIndex = 0
        End If
        Me.btnOK.Enabled = (Me.tabs.TabPages.Count <> 0)
    End Sub
    Private Sub chkSelectOptions_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSelectOptions.CheckStateChanged
        If Me.chkSelectOptions.Checked Then
            Me.tabs.Controls.Add(Me.TabPage2)
            Me.tabs.SelectedTab = Me.TabPage2
        Else
            Me.tabs.TabPages.Remove(Me.TabPage2)
            Me.tabs.SelectedIndex = 0
        End If
        Me.btnOK.Enabled = (Me.tabs.TabPages.Count <> 0)
    End Sub
    Private Sub chkAdvanced_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAdvanced.CheckStateChanged
        If Me.chkAdvanced.Checked Then
            Me.tabs.Controls.Add(Me.TabPage3)
            Me.tabs.SelectedTab = Me.TabPage3
        Else
            Me.tabs.TabPages.Remove(Me.TabPage3)
            Me.tabs.SelectedIndex = 0
        End If
        Me.btnOK.Enabled = (Me.tabs.TabPages.Count <> 0)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim bKeepOpen As Boolean
        m_bWfAsked = False
        Try
            Dim rule As New cRuleQry
            Dim rules As New cRuleQryRepo
            rules.Connect(g_newConnState, "", "")
            Dim ids As Array
            Dim i As Integer

            ' Each piece is passed to GetOne as it stands, so the pieces are not trimmed; "12,15"
            ' yields ids(0)="12" and ids(1)="15", and UBound 1 gives two passes.
            ids = Split(Me.m_sRuleIds, ",")
            For i = 0 To UBound(ids)
                rule = rules.GetOne(ids(i))
                ' The thrown exception lands in the Catch, which reports it and leaves
                ' DialogResult unset, so ShowAndReturn returns False.
                If rule Is Nothing Then Throw New Exception(rules.ErrDescription)
                ' A False result stops the batch here. It can only occur on the first rule, before
                ' any is saved, and the dialog stays open so the input can be corrected.
                If Not SetProperty(rule) Then
                    bKeepOpen = True
                    Exit Sub
                End If
                ' On a failed save the loop stops. Rules before this one have already been passed
                ' to Update, and the message names the rule that failed.
                If Not rules.Update(rule) Then
                    EchoMsg(rule.RuleName & ", " & rules.ErrDescription)
                    Exit Sub
                End If
                rule = Nothing
            Next
            EchoMsg(LoadResString(60205, RmTxp))

            ' Reached only after every id was saved, and it is the only place that makes
            ' ShowAndReturn return True.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            EchoError(ex)
        Finally
            ' Finally runs on every path, including the Exit Sub exits above, so the dialog closes
            ' after OK is pressed unless SetProperty rejected the input.
            If Not bKeepOpen Then Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns False, the function's default, on any validation stop. The form controls do not
    ''' change between rules, so each rule in the batch receives identical values.
    ''' </summary>
    Private Function SetProperty(ByRef rule As cRuleQry) As Boolean
        Dim sText As String

        Dim sTask_Ids As String, sTask_Names As String

        If Me.chkTriggers.Checked Then
            sText = ""
            ' Each ticked operation appends ":n"; ticking 0, 3 and 8 builds ":0:3:8", which
            ' Substring(1) turns into "0:3:8".
            sText = sText & IIf(Me._chkop_0.Checked, ":" & CStr(0), "")
            sText = sText & IIf(Me._chkop_1.Checked, ":" & CStr(1), "")
            sText = sText & IIf(Me._chkop_2.Checked, ":" & CStr(2), "")
            sText = sText & IIf(Me._chkop_3.Checked, ":" & CStr(3), "")
            sText = sText & IIf(Me._chkop_4.Checked, ":" & CStr(4), "")
            sText = sText & IIf(Me._chkop_5.Checked, ":" & CStr(5), "")
            sText = sText & IIf(Me._chkop_6.Checked, ":" & CStr(6), "")
            sText = sText & IIf(Me._chkop_7.Checked, ":" & CStr(7), "")
            sText = sText & IIf(Me._chkop_8.Checked, ":" & CStr(8), "")
            If sText = "" Then
                EchoMsg(LoadResString(60610))
                Exit Function
            End If
            sText = sText.Substring(1)

            ' The interval is checked only when operation 8 is ticked, because only then are
            ' HInterval and IntervalUnit written.
            If Me._chkop_8.Checked AndAlso Not IsNumeric(Me.txtInterval.Text) Then
                EchoMsg(LoadResString(60102, RmTxp))
                Me.tabs.SelectedTab = Me.TabPage1
                Me.txtInterval.Focus()
                Exit Function
            End If

            With rule
                .Op = sText
                .AppHide = Me.chkAppHide.Checked
                .AppMenu = Me.chkAppMenu.Checked
                If Me._chkop_8.Checked Then
                    .HInterval = Me.txtInterval.Value
                    .IntervalUnit = Me.cboInterval.ItemData
                End If
            End With
        End If
        If Me.chkWorkFlowTask.Checked Then
            sTask_Names = ""
            sTask_Ids = ""
            sText = ""
            ' The names and message are read back from the variables passed in, so both are reset
            ' to "" before each call.
            sTask_Ids = GetRuleProp_Tids(Me.grd, sTask_Names, sText)
            ' A non-empty message from the grid read is shown as a Yes/No prompt defaulting to No.
            ' Answering No stops the batch. The prompt is shown once per batch.
            If Len(sText) > 0 And Not m_bWfAsked Then
                If MsgBox(sText, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, LoadResString(60114)) = MsgBoxResult.No Then
                    Me.tabs.SelectedTab = Me.TabPage4
                    Exit Function
                End If
                m_bWfAsked = True
            End If

            With rule
                .WftIds = sTask_Ids
                .WftNames = sTask_Names
            End With
        End If

        If Me.chkSelectOptions.Checked Then
            With rule
                ' The text box also takes pasted text, so any non-numeric text, and the empty box
                ' left by _optTop_0, stores 0.
                .TopN = IIf(IsNumeric(Me.txtTop.Text), Me.txtTop.Text, 0)
                .IsDistinct = Me.chkDistinct.Checked
            End With
        End If

        If Me.chkAdvanced.Checked Then
            With rule
                .UseIsNull = Me.chkUseIsNull.Checked
                .IsDistinctFromSelf = Me.ChkDistinctFromSelf.Checked
                .NotAddRcIdRel = Me.chkNotAddRcIdRel.Checked
            End With
        End If

        SetProperty = True
    End Function
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub _chkop_0_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chkop_0.CheckedChanged
        ' The application options are meaningful only with operation 0. Clearing them on uncheck
        ' makes SetProperty write False for both rather than a hidden stale tick.
        Me.chkAppHide.Enabled = Me._chkop_0.Checked
        Me.chkAppMenu.Enabled = Me._chkop_0.Checked
        If Not Me._chkop_0.Checked Then
            Me.chkAppMenu.Checked = False
            Me.chkAppHide.Checked = False
        End If
    End Sub

    Private Sub _chkop_8_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chkop_8.CheckedChanged
        Me.txtInterval.Enabled = Me._chkop_8.Checked
        Me.cboInterval.Enabled = Me._chkop_8.Checked
    End Sub
    ''' <summary>
    ''' Offers hours and minutes and preselects minutes, which is the unit saved if the user never
    ''' changes the combo.
    ''' </summary>
    Private Sub InitForm_Cbo()
        Me.cboInterval.AddItem(CESEnum_TimeUnit.TimeUnit_Hour, LoadResString(60108), True)
        Me.cboInterval.AddItem(CESEnum_TimeUnit.TimeUnit_Min, LoadResString(60109), True)
        Me.cboInterval.ItemData = CESEnum_TimeUnit.TimeUnit_Min
    End Sub
    Private Sub txtTop_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTop.KeyPress
        ' Only digits and backspace (Chr(8)) pass; any other key is replaced by Chr(0), which the
        ' text box drops.
        If Not IsNumeric(e.KeyChar) And Not e.KeyChar = Chr(8) Then e.KeyChar = Chr(0)
    End Sub
    Private Sub optTop_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _optTop_0.CheckedChanged, _optTop_1.CheckedChanged
        ' Both radio buttons raise this event on every switch, once for the one leaving and once
        ' for the one arriving, so only the newly checked one is handled.
        If eventSender.Checked Then
            Me.txtTop.Enabled = Me._optTop_1.Checked
            If Not Me.txtTop.Enabled Then
                ' Clearing the text means SetProperty stores TopN as 0 while the first option is
                ' selected.
                Me.txtTop.Text = ""
            End If
        End If
    End Sub
    Private Sub chkNotAddRcIdRel_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNotAddRcIdRel.CheckedChanged
        If Me.chkNotAddRcIdRel.Checked Then
            ' The notice appears only when the box is ticked, not when it is cleared.
            EchoMsg(LoadResString(60325))
        End If
    End Sub

End Class
