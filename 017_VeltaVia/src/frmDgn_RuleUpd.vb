' A modal dialog that creates or edits an update rule for a destination table, or saves a copy of
' an existing rule under a new name. ShowAndReturn stores the caller's arguments and shows the
' form. Load treats an empty rule id as a new rule, otherwise it fetches the rule through m_oRepo
' and fills the controls. The table, filter, condition and assignment buttons open sub-dialogs
' that edit the shared m_oRule in place, and ShowDesc then redraws its description. OK validates
' the rule, checks that it is unique and adds or updates it. Save As clears the id and adds a
' copy.
Option Compare Text
Friend Class frmDgn_RuleUpd
    Inherits BaseDialogForm
	''' <summary>
	''' An empty value marks a new rule; Load derives m_bIsNew from it.
	''' </summary>
	Private m_sRuleId As String
    Private m_sRtId As String
    ''' <summary>
    ''' When False, Load removes the second tab and cmdOk stores empty task ids and names.
    ''' </summary>
    Private m_bHasWF As Boolean
    Private m_oWfTasks As cWfTasks
	''' <summary>
	''' Set only by cmdSaveAs_Click, and returned to the caller so it can tell a copy from an
	''' in-place save.
	''' </summary>
	Private m_bIsSaveAs As Boolean
	Private m_bIsNew As Boolean
	''' <summary>
	''' Load replaces this instance with a fresh or fetched rule; all sub-dialogs and saves work on
	''' that one object.
	''' </summary>
	Private m_oRule As New cRuleUpd
    Private m_oRepo As New cRuleUpdRepo
    ''' <summary>
    ''' Names of the destination table and its related tables, filled by GetDTsInfo and passed to
    ''' the expression and assignment editors.
    ''' </summary>
    Private m_sDTs As String 'DT:关联表
    ''' <summary>
    ''' Cached destination table; setting it to Nothing makes the next GetDTsInfo call reload it and
    ''' rebuild m_sDTs.
    ''' </summary>
    Private m_oDTDest As ESDBTable
    ''' <summary>
    ''' True while Load runs, so checkbox and option events fired by SetForm do not rebuild the
    ''' description before the rule is complete.
    ''' </summary>
    Private m_bFormLoading As Boolean
    ''' <summary>
    ''' The ByRef outputs are written only when the dialog ends with OK; on Cancel the caller's
    ''' variables keep their values.
    ''' </summary>
    Public Function ShowAndReturn(ByRef sRuleId As String, ByVal sRtId As String, ByVal bHasWF As Boolean, ByVal oWfTasks As cWfTasks, _
        Optional ByRef bIsSaveAs As Boolean = False, Optional ByRef oRule As cRuleUpd = Nothing) As System.Windows.Forms.DialogResult

        m_sRuleId = sRuleId
        m_sRtId = sRtId
        m_bHasWF = bHasWF
        m_oWfTasks = oWfTasks

        Dim rst As System.Windows.Forms.DialogResult
        rst = Me.ShowDialog()
        If rst = Windows.Forms.DialogResult.OK Then
            sRuleId = m_oRule.RuleId
            bIsSaveAs = m_bIsSaveAs
            oRule = m_oRule
        End If
        Return rst
    End Function
	Private Sub CmdCancle_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancle.Click
		Me.DialogResult = Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub
	''' <summary>
	''' Rebuilds m_oRule.Op from the option buttons, using the same numbers and texts that SetFormOp
	''' checks with PubFunc.ItemExists. Option 2 with chkOpUpd checked adds items 2 and 3. If no
	''' option is checked, Op ends up empty, and cmdOk rejects that.
	''' </summary>
	Private Sub SetRuleOp()
		Dim sOp As String

		If Me._optOp_1.Checked Then
			PubFunc.AppItemToList(1, sOp, ResourceControl.LoadResString(gnLangOfOptOp, ResLangId.LI_UPD_OPS_5), False)
		End If

		If Me._optOp_2.Checked Then
			PubFunc.AppItemToList(2, sOp, ResourceControl.LoadResString(gnLangOfOptOp, ResLangId.LI_UPD_OPS_6), False)

			'对于“更新/新建”操作，还可加上“新建”内容
			If Me.chkOpUpd.CheckState = CheckState.Checked Then
				PubFunc.AppItemToList(3, sOp, ResourceControl.LoadResString(gnLangOfOptOp, ResLangId.LI_UPD_OPS_7), False)
			End If

		End If

		If Me._optOp_3.Checked Then
			PubFunc.AppItemToList(4, sOp, ResourceControl.LoadResString(gnLangOfOptOp, ResLangId.LI_UPD_OPS_8), False)
		End If
		' Op is overwritten on every call, so each ShowDesc or OK call keeps it in step with the
		' controls.
		m_oRule.Op = sOp

	End Sub

	''' <summary>
	''' Checks are made in order: name, assignment manner, operation, then workflow tasks. Each
	''' failure focuses the control concerned and leaves the dialog open.
	''' </summary>
	Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click

		On Error GoTo ErrHand

		Dim b As Boolean

        If Trim(txtRuleName.Text) = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(gnLangOfEditor, ResLangId.LI_RULE_NAME_CANNOTEMPTY))
            txtRuleName.Focus()
            Exit Sub
        End If

        If m_oRule.SetManner.Count = 0 Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(gnLangOfEditor, ResLangId.LI_ASSIGN_MODE_NOT_DEFINE))
            cmdSetManner.Focus()
            Exit Sub
        End If

		' Must run before the emptiness test, because Op is only filled from the option buttons
		' here or in ShowDesc.
		Me.SetRuleOp()
		If String.IsNullOrEmpty(m_oRule.Op) Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(gnLangOfEditor, ResLangId.LI_ACTION_NOT_YET_DEFINED))
            Me.tabs.SelectTab(Me.TabPage1)
            Exit Sub
        End If

        Dim sTids As String = ""
        Dim sTNames As String = ""
        Dim sErrMessage As String = ""
		' A task error is only a warning. The Yes/No box defaults to No, which returns the user to
		' the task tab (index 1) without saving.
		If m_bHasWF Then
            sTids = ModUiExpFunc.GetRuleProp_Tids(grd, sTNames, sErrMessage)
            If Len(sErrMessage) > 0 Then
                If MsgBox(sErrMessage, MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, ResourceControl.LoadResString(ResLangId.TOP_TIP)) = MsgBoxResult.No Then
                    Me.tabs.SelectedIndex = 1
                    Exit Sub
                End If
            End If
		Else
			sTids = ""
			sTNames = ""
		End If

		With m_oRule
            ' For a new rule m_sRuleId is empty, so the rule reaches Add with an empty id.
            .RuleId = m_sRuleId
			.RuleName = PubFunc.ClearSpecChar(txtRuleName.Text)
			.WftIds = sTids
			.WftNames = sTNames
            .UseIsNull = (Me.chkUseIsNull.CheckState = CheckState.Checked)
			.AppHide = Me.chkAppHide.Checked
			.AppMenu = Me.chkAppMenu.Checked
            .MakeDesc()
            .UpdTmpCase = (Me.chkUpdTmpCase.CheckState = CheckState.Checked)
            .UpdWfHisData = (Me.chkUpdWfHisData.CheckState = CheckState.Checked)
            .NotTriggerWi = (Me.ChkNotTriggerWi.Checked)
		End With

		Dim sMsg As String
        sMsg = ""
        ' Uniqueness is checked after every field is copied into the rule, so the check sees the
        ' name the user typed.
        If Not m_oRepo.CheckUnique(m_oRule, sMsg) Then
            ErrorControl.EchoMsg(sMsg)
            txtRuleName.Focus()
            Exit Sub
        End If

        b = False
        If m_bIsNew Then
            b = m_oRepo.Add(m_oRule, Nothing)
        Else
            b = m_oRepo.Update(m_oRule, Nothing, "", "")
        End If

        ' Repository failures are raised into ErrHand, which reports them and keeps the dialog
        ' open.
        If Not b Then
            Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

        Exit Sub
ErrHand:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
	End Sub

	''' <summary>
	''' m_bIsSaveAs becomes True only when _SaveAs closed the form with OK; a cancelled or failed
	''' copy leaves it False.
	''' </summary>
	Private Sub cmdSaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSaveAs.Click
		Call _SaveAs()
        m_bIsSaveAs = (Me.DialogResult = Windows.Forms.DialogResult.OK)
    End Sub
	''' <summary>
	''' Copies m_oRule as it stands. Sub-dialog edits and the Op rebuilt by ShowDesc are included,
	''' but the name box and option checkboxes are copied into the rule only by cmdOk.
	''' </summary>
	Private Sub _SaveAs()
		Dim newName As String
		Dim sPrompt As String
		Dim sTitle As String
		Dim sDefault As String
		Dim bCancel As Boolean
		Dim bIsUrl As Boolean
        Dim bIsMulti As Boolean

        sPrompt = ResourceControl.LoadResString(gnLangOfGPSrvVU, ResLangId.LI_SAVE_AS_NEW_NAME)
        sTitle = ResourceControl.LoadResString(ResLangId.LI_NEW_RULE_NAME)


        ' The suggested name is the current rule name followed by the localized copy suffix.
        sDefault = m_oRule.RuleName & ResourceControl.LoadResString(gnLangOfCESCorePub, ResLangId.LI_COPY)
        bCancel = False
        bIsUrl = False
        bIsMulti = False
        newName = PubSelectFunc.InputText(sPrompt, sTitle, sDefault, "", bIsUrl, bIsMulti, bCancel)
        ' An empty answer, or an unchanged name, ends the copy without touching the repository.
        If Len(newName) = 0 Then Exit Sub

        If newName = m_oRule.RuleName Then Exit Sub

        Dim sMsg As String
        Dim ssRuleName As String
        ' Clearing the id makes CheckUnique and Add treat the rule as a new record rather than the
        ' one it was loaded from.
        m_oRule.RuleId = ""
        ssRuleName = m_oRule.RuleName
        m_oRule.RuleName = newName
        sMsg = ""
        If Not m_oRepo.CheckUnique(m_oRule, sMsg) Then
            ErrorControl.EchoMsg(sMsg)
            ' Only the name is restored after a uniqueness failure; the id stays cleared.
            m_oRule.RuleName = ssRuleName
            Exit Sub
        End If

        If Not m_oRepo.Add(m_oRule, Nothing) Then
            ErrorControl.EchoError(m_oRepo.ErrNumber, m_oRepo.ErrDescription, Me.Text, True, 0)
        Else
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub
	''' <summary>
	''' Every path, including errors, goes through ExitSub, so m_bFormLoading is always reset.
	''' </summary>
	Private Sub frmDgn_RuleUpd_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		On Error GoTo ErrHand

        m_bFormLoading = True

        m_bIsNew = (Len(m_sRuleId) = 0)
		' InitForm depends only on m_bHasWF, so it can run before the rule is loaded.
		Call InitForm()

        m_oRule = New cRuleUpd
        m_oRepo.Connect(g_newConnState, "", "")

        If m_bIsNew Then
            ' A new rule gets only its m_sRtId here; everything else stays at cRuleUpd defaults
            ' until the user fills it in.
            m_oRule.RtId = m_sRtId
        Else
            m_oRule = m_oRepo.GetOne(m_sRuleId)
            If m_oRule Is Nothing Then
                Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
            End If
        End If

        ' Only existing rules have controls to fill and a destination table to load; a new rule
        ' loads its table when one is picked.
        If Not m_bIsNew Then
            Call SetForm()
            Call GetDTsInfo()
        End If

		If m_bHasWF Then
            Call SetForm_RuleTasks(m_oRule.WftNames, m_oWfTasks, grd)
		End If
		cmdSaveAs.Enabled = Not m_bIsNew

        If Not m_bIsNew Then
            ' Without access to the destination table, OK and Save As are disabled and error 25422
            ' is shown. The form stays open with those buttons disabled.
            If Not Me.IsLoginUserHaveDestTableAuth() Then
                cmdOk.Enabled = False
                cmdSaveAs.Enabled = False
                Err.Raise(25422, , ResourceControl.LoadResString(ResLangId.LI_USER_NOT_HAVE_TABLE_AUTH))
            End If
        End If
ExitSub:
        m_bFormLoading = False
		Exit Sub
ErrHand:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitSub
    End Sub
    ''' <summary>
    ''' An existing rule with an empty id is treated as invalid and raised to the caller's handler.
    ''' </summary>
    Private Sub SetForm()

        If m_oRule.RuleId = "" Then
            Err.Raise(-1, , ResourceControl.LoadResString(ResLangId.LI_INVALID_RULE_NAME_ID))
        End If

        With m_oRule
            txtRuleName.Text = .RuleName
            Call ShowRuleDescription(rtxRule, m_oRule.RuleDesc)

            Me.chkUseIsNull.Checked = .UseIsNull
            Me.chkUpdTmpCase.Checked = .UpdTmpCase
            Me.chkUpdWfHisData.Checked = .UpdWfHisData
            Me.ChkNotTriggerWi.Checked = .NotTriggerWi

        End With

        Call SetFormOp()

    End Sub
    ''' <summary>
    ''' chkOpUpd starts disabled and is enabled only when item 2 is present, matching what
    ''' optOp_CheckedChanged enforces later.
    ''' </summary>
    Private Sub SetFormOp()
        chkOpUpd.Enabled = False
        If PubFunc.ItemExists(1, m_oRule.Op, ResourceControl.LoadResString(gnLangOfOptOp, ResLangId.LI_UPD_OPS_5)) Then
            _optOp_1.Checked = True
        End If
        If PubFunc.ItemExists(2, m_oRule.Op, ResourceControl.LoadResString(gnLangOfOptOp, ResLangId.LI_UPD_OPS_6)) Then
            _optOp_2.Checked = True
            chkOpUpd.Enabled = True
            chkOpUpd.Checked = PubFunc.ItemExists(3, m_oRule.Op, ResourceControl.LoadResString(gnLangOfOptOp, ResLangId.LI_UPD_OPS_7))
        End If
        If PubFunc.ItemExists(4, m_oRule.Op, ResourceControl.LoadResString(gnLangOfOptOp, ResLangId.LI_UPD_OPS_8)) Then
            _optOp_3.Checked = True
            ' These are assigned after option 3 is checked, because the change handler clears both
            ' boxes whenever option 3 is not checked.
            chkAppHide.Checked = m_oRule.AppHide
            chkAppMenu.Checked = m_oRule.AppMenu
        End If
    End Sub


    ''' <summary>
    ''' Removing index 1 drops the task tab, which cmdOk selects when workflow tasks are in error.
    ''' </summary>
    Private Sub InitForm()

        Call InitForm_Tabs()
        If Not Me.m_bHasWF Then
            Me.tabs.TabPages.RemoveAt(1)
        End If

    End Sub
    Private Sub InitForm_Tabs()
        Dim oTab As TabPage
        Dim i As Short

        ' Each page is made borderless and sized to the tab control's bounds.
        For i = 0 To Me.tabs.TabPages.Count - 1
            oTab = tabs.TabPages.Item(i)
            oTab.BorderStyle = BorderStyle.None
            oTab.SetBounds(tabs.Left, tabs.Top, tabs.Width, tabs.Height)
        Next i

    End Sub

	''' <summary>
	''' Enables the sub-options belonging to the chosen operation. AppHide and AppMenu are also
	''' cleared when option 3 is left; chkOpUpd keeps its value, but SetRuleOp ignores it unless
	''' option 2 is checked.
	''' </summary>
	Private Sub optOp_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _optOp_1.CheckedChanged, _optOp_2.CheckedChanged, _optOp_3.CheckedChanged
        On Error GoTo ErrHand

        chkOpUpd.Enabled = _optOp_2.Checked
        chkAppHide.Enabled = _optOp_3.Checked
        chkAppMenu.Enabled = _optOp_3.Checked
        If Not _optOp_3.Checked Then
            chkAppHide.Checked = False
            chkAppMenu.Checked = False
        End If
        Me.ShowDesc()
        Exit Sub

ErrHand:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    ''' <summary>
    ''' Lets the user pick the destination table. Nothing changes unless the returned name differs
    ''' from the current one.
    ''' </summary>
    Private Sub cmdSelTab_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelTab.Click

        Dim frmT As New frmDgn_RuleUpd_Table
        Dim rstT As System.Windows.Forms.DialogResult

        Dim nNum As Integer = 0
        Dim sTabInExp As String = ""
        Dim sDTsOld As String = ""
        Dim sSQLWhere As String
        Dim oRF As cExpressionWrapper
        Dim sM As String
        Dim sExp As String = ""

        On Error GoTo ErrHand

        sTabInExp = m_oRule.DtNameDest
        rstT = frmT.ShowAndReturn(nNum, sTabInExp, sExp)
        If rstT = Windows.Forms.DialogResult.OK Then
            sDTsOld = m_sDTs

            oRF = New cExpressionWrapper

            If Me.m_oRule.DtNameDest <> sTabInExp Then
                m_oRule.DtNameDest = sTabInExp
                ' Dropping the cache forces GetDTsInfo to load the newly chosen table and its
                ' related tables.
                m_oDTDest = Nothing
                If sTabInExp <> "" Then
                    ' Existing assignments belong to the old table, so they are cleared and their
                    ' description rebuilt.
                    If m_oRule.SetManner.Count > 0 Then
                        m_oRule.SetManner.Clear()
                        m_oRule.SetManner.MakeDesc()
                    End If
                End If

                m_sDTs = sTabInExp
                Call GetDTsInfo()


                ' When tables drop out of the related list, PubFunc.SetMinus of the old and new
                ' lists is passed to removeDt to strip them from the filter condition. The result
                ' is written back to FilterCond.
                If sDTsOld <> "" And sDTsOld <> m_sDTs Then
                    sM = PubFunc.SetMinus(sDTsOld, m_sDTs, "")
                    If sM <> "" Then
                        If Not m_oRule.FilterCond = "" Then
                            sSQLWhere = m_oRule.FilterCond
                            oRF.Conn(g_newConnState)
                            oRF.setRt(m_sRtId)
                            oRF.removeDt(sM, sSQLWhere, 4)
                            m_oRule.FilterCond = sSQLWhere
                        End If
                    End If

                End If


                Call ShowDesc()
            End If
        End If

ExitSub:
        frmT = Nothing 'unload

        Exit Sub
ErrHand:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitSub
    End Sub

    ''' <summary>
    ''' A destination table is required, because the filter editor needs m_sDTs, which GetDTsInfo
    ''' builds from it.
    ''' </summary>
    Private Sub cmdWhere_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdWhere.Click

        If m_oRule.DtNameDest = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(ResLangId.LI_NO_TARGET_TABLE))
            cmdSelTab.Focus()
            Exit Sub
        End If

        Dim frmExp As New frmDgn_Exp
        Dim rstD As System.Windows.Forms.DialogResult

        On Error GoTo ErrHand

        Call GetDTsInfo()
        rstD = frmExp.ShowAndReturn(m_oRule.FilterCond, _
                                    False, _
                                    Enum_ExpDataType.esExpDtSys_Cls_Str_Num, _
                                    Enum_esExpUseFor.esExpUseFor_Filter, _
                                    Enum_ExpDataType.esExpDtSys_Cls_Str_Num, _
                                    m_sDTs, m_sRtId, _
                                    ResourceControl.LoadResString(ResLangId.LI_DEFINE_CONDITION) & ResourceControl.LoadResString(gnLangOfEditor, ResLangId.LI_PLEASE_BUILD_EXPRESSION) & ResourceControl.LoadResString(ResLangId.LI_EXP_EDITOR), _
                                    False, 0, "", "", "", "")
        ' Any result other than None, Cancel included, redraws the description.
        If rstD <> Windows.Forms.DialogResult.None Then
            Call ShowDesc()
        End If

ExitSub:
        frmExp = Nothing 'unload
        Exit Sub

ErrHand:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitSub
    End Sub

    ''' <summary>
    ''' Passes the rule's SetManner collection and the cached destination table to the assignment
    ''' editor. cmdOk requires at least one entry in that collection.
    ''' </summary>
    Private Sub cmdSetManner_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSetManner.Click

        If m_oRule.DtNameDest = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(ResLangId.LI_NO_DEST_REL_TABS))
            cmdSelTab.Focus()
            Exit Sub
        End If

        Dim fra As New frmDgn_RuleU_Fill
        Dim rst As System.Windows.Forms.DialogResult

        On Error GoTo ErrHand

        Call GetDTsInfo()
        rst = fra.ShowAndReturn(m_oRule.SetManner, m_sRtId, m_oDTDest, m_sDTs, _
                                Enum_RuleType.esRuleUpdate, False, "", "", "", "")

        If rst <> Windows.Forms.DialogResult.None Then
            Call ShowDesc()
        End If


ExitSub:
        fra = Nothing 'unload
        Exit Sub
ErrHand:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitSub
    End Sub

    ''' <summary>
    ''' Loads the destination table only if none is cached, and records its id on the rule. m_sDTs
    ''' falls back to the destination name alone when GetRelaDtNames returns nothing.
    ''' </summary>
    Private Sub GetDTsInfo()
		Dim oDTDestRepo As ESDBTableRepo

        If m_oDTDest Is Nothing Then
			oDTDestRepo = New ESDBTableRepo
            oDTDestRepo.Connect(g_newConnState, "", "")
            m_oDTDest = oDTDestRepo.GetOne(m_oRule.DtNameDest, True, False, False)
			If m_oDTDest Is Nothing Then
                Err.Raise(oDTDestRepo.ErrNumber, , oDTDestRepo.ErrDescription)
			End If

			m_oRule.DtIdDest = m_oDTDest.Id

			m_sDTs = oDTDestRepo.GetRelaDtNames("", m_oDTDest.Name)
            If m_sDTs = "" Then
                m_sDTs = m_oDTDest.Name
            End If

            ' An error recorded on the table object is raised even though a table was returned.
            If m_oDTDest.ErrNumber <> 0 Then
                Err.Raise(m_oDTDest.ErrNumber, , m_oDTDest.ErrDescription)
            End If

		End If

	End Sub

    ''' <summary>
    ''' Skipped during Load. Otherwise Op is rebuilt first, so the description reflects the current
    ''' option buttons.
    ''' </summary>
    Private Sub ShowDesc()

        If m_bFormLoading Then Exit Sub

        Call SetRuleOp()
        m_oRule.MakeDesc()

        Call ShowRuleDescription(rtxRule, m_oRule.RuleDesc)

    End Sub

    ''' <summary>
    ''' Returns True when no destination table is set. Otherwise it returns False if the table's
    ''' name is missing from the designer tables listed for the logged-in user.
    ''' </summary>
    Private Function IsLoginUserHaveDestTableAuth() As Boolean
        Dim oTables As ESDBTables

        IsLoginUserHaveDestTableAuth = True
        If Len(m_oRule.DtNameDest) <> 0 Then
            oTables = New ESDBTables
            oTables = SimpleQry.GetTablesForDesigner(g_newConnState.loginInfo.userId, _
                                                      False, True, _
                                                      False)
            If oTables.Item(m_oRule.DtNameDest) Is Nothing Then
                IsLoginUserHaveDestTableAuth = False
            End If
        End If

    End Function

    ''' <summary>
    ''' Edits the rule's execution condition. Unlike cmdWhere, it passes an empty table list to the
    ''' editor, but it still requires a destination table first.
    ''' </summary>
    Private Sub cmdCond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCond.Click
        Try
            If m_oRule.DtNameDest = "" Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(ResLangId.LI_NO_TGT_REL_TABLE))
                cmdSelTab.Focus()
                Exit Sub
            End If
            Dim frmExp As New frmDgn_Exp

            Dim rstT As System.Windows.Forms.DialogResult

            Dim sTitle As String

            sTitle = ResourceControl.LoadResString(ResLangId.LI_EXP_DEFINE_CONDITION) _
                & ResourceControl.LoadResString(gnLangOfEditor, ResLangId.LI_PLEASE_BUILD_EXPRESSION) _
                & ResourceControl.LoadResString(ResLangId.LI_EXP_EDITOR)

            rstT = frmExp.ShowAndReturn(m_oRule.ExecCond, _
                                        False, _
                                        Enum_ExpDataType.esExpDtSys_Cls_Str_Num, _
                                        Enum_esExpUseFor.esExpUseFor_Filter, _
                                        Enum_ExpDataType.esExpDtSys_Cls_Str_Num, _
                                        "", _
                                        m_sRtId, _
                                        sTitle, _
                                        False, 0, "", "", "", "")
            ' As with the filter editor, any result except None triggers a redraw of the
            ' description.
            If rstT <> Windows.Forms.DialogResult.None Then
                ShowDesc()
            End If
        Catch ex As Exception
            ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        End Try
    End Sub
End Class
