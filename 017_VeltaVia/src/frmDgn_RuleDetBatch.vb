' A modal dialog applies one set of property choices to several delete-detail or insert-detail
' rules at once. ShowAndReturn stores the comma-separated rule ids, the workflow flag, the task
' collection and the rule type in fields, then shows the form. Load hides the three tab pages and
' adapts the option buttons to the rule type and the workflow flag. Each section check box then
' attaches or detaches one tab, and OK is enabled only while a tab is attached. On OK each id is
' loaded through the matching repository, only the ticked sections are overwritten, and the rule
' is saved back.
Option Compare Text
Option Strict Off
Option Explicit On

Imports CLDBCommon
Imports ESCore3

Public Class frmDgn_RuleDetBatch

    ''' <summary>
    ''' Comma-separated ids; btnOk_Click splits them and passes each piece to GetOne unchanged.
    ''' </summary>
    Private m_sRuleIds As String
    Private m_bHasWf As Boolean
    Private m_oWfTasks As cWfTasks
    ''' <summary>
    ''' Only ueSql_Del and ueSql_Ins get a caption, a typed repository and saves; with any other
    ''' value the loop loads and saves nothing.
    ''' </summary>
    Private m_iRuleType As Enum_RuleType

    ''' <summary>
    ''' The fields must be set before ShowDialog, because the Load handler reads them.
    ''' </summary>
    Public Function ShowAndReturn(ByVal ruleIds As String, ByVal hasWf As Boolean, ByVal wfTasks As cWfTasks, ByVal iRuleType As Enum_RuleType) As DialogResult
        m_sRuleIds = ruleIds
        m_bHasWf = hasWf
        m_oWfTasks = wfTasks
        m_iRuleType = iRuleType
        Return Me.ShowDialog()
    End Function

    Private Sub frmDgn_RuleDetBatch_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Detaching the pages empties tabs so TabCount starts at zero; the three section check
        ' boxes reattach them.
        Me.TabPage1.Parent = Nothing
        Me.TabPage2.Parent = Nothing
        Me.TabPage3.Parent = Nothing

        If m_iRuleType = Enum_RuleType.ueSql_Del Then
            Me.Text = ResourceControl.LoadResString(1000042024, "鎵归噺璁剧疆鍒犻櫎瑙勫垯灞炴€")
        ElseIf m_iRuleType = Enum_RuleType.ueSql_Ins Then
            Me.Text = ResourceControl.LoadResString(1000042025, "鎵归噺璁剧疆鏂板瀹氫箟灞炴€")
        End If

        ' chkOpUpd is shown only for delete rules and _optOp_4 only for insert rules.
        Me.chkOpUpd.Visible = m_iRuleType = Enum_RuleType.ueSql_Del
        Me._optOp_4.Visible = m_iRuleType = Enum_RuleType.ueSql_Ins

        If Me._optOp_4.Visible AndAlso m_bHasWf Then
            ' The button is moved only when workflow tasks exist, the case in which _optOp_0 is
            ' hidden.
            Me._optOp_4.Location = New Point(209, 39)
        End If

        If m_bHasWf Then

            Me.chkWorkFlowTask.Enabled = True
            ' The grid filled here is read back by GetRuleProp_Tids when OK is pressed.
            ModUiExpFunc.SetForm_RuleTasks("", m_oWfTasks, grd)

            '淇敼椤圭洰缁勮竟妫绗竴涓€夐」锛氫笉鎻愮ず骞舵墽琛屽拰鎻愮ず鏄惁鎵ц
            Me._optOp_0.Visible = False
            Me._optOp_1.Text = ResourceControl.LoadResString(1000042020, "鎵ц鍓嶆彁绀")
            Me._optOp_2.Text = ResourceControl.LoadResString(1000042021, "淇敼涓撮敊鏍囪")
            ' _optOp_0 is now hidden, so a checked state on it moves to _optOp_1 and the selection
            ' stays visible.
            If Me._optOp_0.Checked Then Me._optOp_1.Checked = True
            ' Overrides the delete-rule visibility set above whenever workflow tasks exist.
            Me.chkOpUpd.Visible = False
        Else
            Me.chkWorkFlowTask.Enabled = False
        End If

        ' Stays disabled until a section check box attaches a tab.
        btnOk.Enabled = False
    End Sub

    ''' <summary>
    ''' Shared by _optOp_2 and _optOp_3. The two App check boxes are usable only with _optOp_3 and
    ''' are cleared when it is unchecked. chkOpUpd is usable only while _optOp_2 is checked.
    ''' </summary>
    Private Sub _optOp_3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_2.CheckedChanged, _optOp_3.CheckedChanged
        chkAppHide.Enabled = _optOp_3.Checked
        chkAppMenu.Enabled = _optOp_3.Checked
        If Not _optOp_3.Checked Then
            chkAppHide.Checked = False
            chkAppMenu.Checked = False
        End If
        Me.chkOpUpd.Enabled = Me._optOp_2.Checked
    End Sub

    ''' <summary>
    ''' _optOp_0 and _optOp_1 are kept exclusive by hand: checking either one clears the other.
    ''' </summary>
    Private Sub _optOp_0_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_0.CheckedChanged
        If (Me._optOp_0.Checked) Then
            Me._optOp_1.Checked = False
        End If
    End Sub

    Private Sub _optOp_1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _optOp_1.CheckedChanged
        If (Me._optOp_1.Checked) Then
            Me._optOp_0.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' All three section handlers follow this pattern. Unticking falls back to the first remaining
    ''' tab, and OK is enabled only while at least one tab is attached.
    ''' </summary>
    Private Sub chkTriggers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTriggers.Click
        If chkTriggers.Checked Then
            Me.TabPage1.Parent = tabs
            tabs.SelectedTab = Me.TabPage1
        Else
            Me.TabPage1.Parent = Nothing
            tabs.SelectedIndex = 0
        End If
        btnOk.Enabled = tabs.TabCount > 0
    End Sub

    Private Sub chkWorkFlowTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkWorkFlowTask.Click
        If chkWorkFlowTask.Checked Then
            Me.TabPage2.Parent = tabs
            tabs.SelectedTab = Me.TabPage2
        Else
            Me.TabPage2.Parent = Nothing
            tabs.SelectedIndex = 0
        End If
        btnOk.Enabled = tabs.TabCount > 0
    End Sub

    Private Sub chkAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAdvanced.Click
        If Me.chkAdvanced.Checked Then
            Me.TabPage3.Parent = tabs
            tabs.SelectedTab = Me.TabPage3
        Else
            Me.TabPage3.Parent = Nothing
            tabs.SelectedIndex = 0
        End If
        btnOk.Enabled = tabs.TabCount > 0
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click

        '妫€鏌ュ苟璁剧疆瑙勫垯灞炴€
        Dim rule As New cRuleBase
        ' These base defaults are replaced by the typed rule and repository for the delete and
        ' insert types.
        Dim ruleRepo As cRuleBaseRepo = New cRuleBaseRepo

        If m_iRuleType = Enum_RuleType.ueSql_Del Then
            rule = New cRuleDelDetail
            ruleRepo = CType(New cRuleDelDetailRepo, cRuleBaseRepo)
        ElseIf m_iRuleType = Enum_RuleType.ueSql_Ins Then
            rule = New cRuleInsDetail
            ruleRepo = CType(New cRuleInsDetailRepo, cRuleBaseRepo)
        End If

        ruleRepo.Connect(g_newConnState, "", "")

        Dim ruleId() As String
        Dim sMsg As String, sWfTaskIds As String
        Dim sWfTaskNames As String = ""
        sMsg = ""

        ruleId = Split(m_sRuleIds, ",")
        Dim i As Integer
        ' Each rule is saved inside the loop, so an early exit in a later pass would leave earlier
        ' rules already updated.
        For i = 0 To ruleId.Length - 1

            If m_iRuleType = Enum_RuleType.ueSql_Del Then
                rule = CType(ruleRepo, cRuleDelDetailRepo).GetOne(ruleId(i))
            ElseIf m_iRuleType = Enum_RuleType.ueSql_Ins Then
                rule = CType(ruleRepo, cRuleInsDetailRepo).GetOne(ruleId(i))
            End If

            If chkTriggers.Checked Then

                SetRuleOp(rule)
                ' Op depends only on the form state, so an empty list is caught in the first pass,
                ' before any save.
                If String.IsNullOrEmpty(rule.Op) Then
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(1000042022, "骞朵笉鎻愮ず浠ュ強鏄惁鎵ц涓ゅ寘鍚笉鑳戒笉閫€闃匯"))
                    tabs.SelectTab(TabPage1)
                    Exit Sub
                End If

                '鏇存柊op鍚庨噸鏂伴噸鏂扮敓鎴愯鍒欎俊鎭€
                If m_iRuleType = Enum_RuleType.ueSql_Del Then
                    ' The description is regenerated because Op has just changed.
                    CType(rule, cRuleDelDetail).MakeDesc()
                ElseIf m_iRuleType = Enum_RuleType.ueSql_Ins Then
                    CType(rule, cRuleInsDetail).MakeDesc()
                End If

                ' AppHide and AppMenu keep their values only with _optOp_3, which SetRuleOp maps
                ' to Pop; otherwise both are reset.
                If _optOp_3.Checked Then
                    rule.AppHide = chkAppHide.Checked
                    rule.AppMenu = chkAppMenu.Checked
                Else
                    rule.AppHide = False
                    rule.AppMenu = False
                End If

            End If

            If chkWorkFlowTask.Checked Then
                If m_bHasWf Then
                    sWfTaskIds = ModUiExpFunc.GetRuleProp_Tids(grd, sWfTaskNames, sMsg)

                    ' The prompt appears only in the first pass, so answering No leaves every rule
                    ' unsaved.
                    If Len(sMsg) > 0 AndAlso i = 0 Then
                        ' DefaultButton2 makes No the default answer; Yes continues with the
                        ' grid's task ids.
                        If MsgBox(sMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, ResourceControl.LoadResString("MsgTitle")) = MsgBoxResult.No Then
                            tabs.SelectedTab = Me.TabPage2
                            ' The prompt is shown once, before any rule in this loop is updated.
                            Exit Sub
                        End If
                    End If
                Else
                    ' Without workflow tasks, a ticked section clears the stored task ids and
                    ' names.
                    sWfTaskIds = ""
                    sWfTaskNames = ""
                End If

                rule.WftIds = sWfTaskIds
                rule.WftNames = sWfTaskNames
            End If

            ' The three advanced flags are copied only when that section is ticked.
            If chkAdvanced.Checked Then
                rule.UseIsNull = chkUseIsNull.Checked
                rule.UpdTmpCase = Me.chkUpdTmpCase.Checked
                rule.UpdWfHisData = Me.chkUpdWfHisData.Checked
            End If

            If m_iRuleType = Enum_RuleType.ueSql_Del Then
                CType(ruleRepo, cRuleDelDetailRepo).Update(rule, Nothing, "", "")
            ElseIf m_iRuleType = Enum_RuleType.ueSql_Ins Then
                CType(ruleRepo, cRuleInsDetailRepo).Update(rule, Nothing, "", "")
            End If

        Next

        ' OK is returned only after every id has been loaded and saved.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    ''' <summary>
    ''' Builds a comma list of op values in a fixed order: None, Ask, Pop, UpdWfTaskHis, Link, Upd.
    ''' For example, _optOp_2 with chkOpUpd checked gives Link followed by Upd. Upd is added only
    ''' together with Link.
    ''' </summary>
    Private Sub SetRuleOp(ByRef rule As cRuleBase)
        Dim sOp As String
        sOp = ""
        If _optOp_0.Checked Then PubFunc.AppItemToList(EnumExeRuleOp.None, sOp, ",", False)
        If _optOp_1.Checked Then PubFunc.AppItemToList(EnumExeRuleOp.Ask, sOp, ",", False)
        If _optOp_3.Checked Then PubFunc.AppItemToList(EnumExeRuleOp.Pop, sOp, ",", False)
        If _optOp_4.Checked Then PubFunc.AppItemToList(EnumExeRuleOp.UpdWfTaskHis, sOp, ",", False)
        If _optOp_2.Checked Then
            PubFunc.AppItemToList(EnumExeRuleOp.Link, sOp, ",", False)
            If Me.chkOpUpd.CheckState = CheckState.Checked Then
                PubFunc.AppItemToList(EnumExeRuleOp.Upd, sOp, ",", False)
            End If
        End If
        rule.Op = sOp
    End Sub

    ''' <summary>
    ''' Closing a modal form without setting DialogResult makes ShowDialog return Cancel, so no rule
    ''' is saved.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
