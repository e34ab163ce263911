' Edits one workflow task in a dialog and writes the settings back onto m_oWfTask. The change
' handlers keep dependent controls in step: toggling read-only adds or removes tab pages P3, P4
' and P6 and then runs the send-back handler, which settles the save-returned-data box and the
' return-target radios. CmdOk_Click validates the input, copies the scalar settings and clears the
' transfer and joint-condition lists. It then calls the Add helpers chosen by task type:
' pay-process tasks get data transfers, all other types get deadline, fields, rules and notices,
' and every type except personal-variable gets authorisation scopes. GetSavePrompt converts
' save-prompt text between its stored tokens and the bracketed names in m_arrSysVar.
Option Compare Text
Option Strict Off
Option Explicit On


Partial Friend Class frmDgn_wfTask
    Inherits BaseDialogForm
    ''' <summary>
    ''' Re-derives which options read-only mode allows, so it must run again whenever chkReadOnly or
    ''' its Enabled state changes.
    ''' </summary>
    Private Sub chkReadOnly_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkReadOnly.CheckedChanged
        ' Send-back is allowed only when m_iTaskType is not 2 and read-only is not in effect; a
        ' read-only box that is checked but disabled does not count.
        chkSendBack.Enabled = (Not m_iTaskType = 2) And (Not (chkReadOnly.Enabled And chkReadOnly.Checked))
        chkBackData.Enabled = chkSendBack.Enabled And chkReadOnly.Enabled
        ' Read-only mode forces the first co-operation option, which CmdOk_Click stores as
        ' enuCommitCo.
        If chkReadOnly.Checked = True Then _optFlag_0.Checked = True
        If chkSendBack.Enabled Then
            ' Puts P3 back right after the last of P2, P1 or P0 that is present, so the tab order
            ' is kept whichever earlier pages were removed.
            If Not SSTab1.TabPages.Contains(P3) Then
                If SSTab1.TabPages.Contains(P2) Then
                    SSTab1.TabPages.Insert(SSTab1.TabPages.IndexOf(P2) + 1, P3)
                ElseIf SSTab1.TabPages.Contains(P1) Then
                    SSTab1.TabPages.Insert(SSTab1.TabPages.IndexOf(P1) + 1, P3)
                Else
                    SSTab1.TabPages.Insert(SSTab1.TabPages.IndexOf(P0) + 1, P3)
                End If
            End If
            ' P4 always follows P3, and P3 was added just above, so the IndexOf here finds it.
            If Not SSTab1.TabPages.Contains(P4) Then
                SSTab1.TabPages.Insert(SSTab1.TabPages.IndexOf(P3) + 1, P4)
            End If
            If Not SSTab1.TabPages.Contains(P6) Then
                ' P6 goes after P5 when P5 is shown, otherwise straight after P4.
                If SSTab1.TabPages.Contains(P5) Then
                    SSTab1.TabPages.Insert(SSTab1.TabPages.IndexOf(P5) + 1, P6)
                Else
                    SSTab1.TabPages.Insert(SSTab1.TabPages.IndexOf(P4) + 1, P6)
                End If
            End If
        Else
            ' Without send-back the pages P3, P4 and P6 are taken off, which also turns off
            ' auto-submit on the next line.
            SSTab1.TabPages.Remove(P3)
            SSTab1.TabPages.Remove(P4)
            SSTab1.TabPages.Remove(P6)
        End If
        ' Auto-submit needs page P3 and a deadline option other than the first; AddDeadLine saves
        ' AutoCommit only while this box is enabled.
        chkAutoSubmit.Enabled = SSTab1.TabPages.Contains(P3) And Not _optDlType_0.Checked
        chkCommitByData.Enabled = chkSendBack.Enabled
        chkNoTempSave.Enabled = Not chkReadOnly.Checked And Not m_iTaskType = 2
        ' Called directly so that the send-back dependants follow the Enabled state just computed,
        ' even when the Checked state did not change.
        Call chkSendBack_CheckedChanged(chkSendBack, New System.EventArgs())
    End Sub
    ''' <summary>
    ''' The remind count box and both remind unit lists switch on and off together with chkRemind,
    ''' and then ChangeRemind runs.
    ''' </summary>
    Private Sub chkRemind_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkRemind.CheckStateChanged
        _txtRemind_0.Enabled = chkRemind.Checked
        _cboRemind_0.Enabled = _txtRemind_0.Enabled
        _cboRemind_0.Enabled = _txtRemind_0.Enabled
        _cboRemind_1.Enabled = _txtRemind_0.Enabled
        Call ChangeRemind()
    End Sub
    Private Sub chkSaveCaption_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSaveCaption.CheckStateChanged
        txtSaveCaption.Enabled = chkSaveCaption.Checked
    End Sub
    Private Sub chkSavePrompt_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSavePrompt.CheckStateChanged
        cmdSelPrompt.Enabled = chkSavePrompt.Checked
        txtSavePrompt.Enabled = chkSavePrompt.Checked
    End Sub
    Private Sub chkSendBack_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSendBack.CheckedChanged
        ' Saving returned data needs send-back to be both enabled and checked, and is not offered
        ' when the task type item is 1.
        chkSaveRetData.Enabled = chkSendBack.Enabled And chkSendBack.Checked And cboTaskType.ItemData <> 1
        ' Unchecking send-back also clears the save-returned-data choice, so a hidden choice is
        ' never carried over.
        If Not chkSendBack.Checked Then chkSaveRetData.Checked = False
        rdoSender.Enabled = chkSendBack.Enabled AndAlso chkSendBack.Checked
        rdoStarter.Enabled = chkSendBack.Enabled AndAlso chkSendBack.Checked AndAlso cboTaskType.ItemData <> 1
        ' For task type item 1 only the sender can receive the return, so the sender radio is
        ' forced whenever it is usable.
        If cboTaskType.ItemData = 1 AndAlso rdoSender.Enabled Then rdoSender.Checked = True
        If chkSendBack.Checked = True Then
            ' A task with no stored return target defaults to the sender once send-back is
            ' switched on.
            If m_oWfTask.ReturnType = CESEnum_wfTaskReturnType.enuReturn_NA Then
                rdoSender.Checked = True
            End If
        End If
    End Sub
    Private Sub cmdMultiFill_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMultiFill.Click

    End Sub
    Private Sub cmdSelectJob_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelectJob.Click
        Dim roles As cWftRoles
        Dim roleDesp As String = ""
        roles = m_oWfTask.Auth.Roles
        ' The role list and its description are written back only when EditTaskAuths returns True;
        ' otherwise the task's roles stay as they were.
        If EditTaskAuths(roles, roleDesp) Then
            m_oWfTask.Auth.Roles = roles
            txtRoleNames.Text = roleDesp
        End If
        roles = Nothing
    End Sub
    ''' <summary>
    ''' Converts a save prompt between its stored form (disp False) and its display form (disp
    ''' True), where each token appears as the matching m_arrSysVar name in square brackets.
    ''' </summary>
    Private Function GetSavePrompt(ByVal savePrompt As String, Optional ByVal disp As Boolean = False) As String
        Dim ret As String = ""
        Dim arr() As String
        ' An empty prompt gives an empty result in both directions.
        If savePrompt = "" Then Return ret
        If disp = True Then
            ' Each CRLF-separated line is passed through AppItemToList with a CRLF separator
            ' before the tokens are expanded.
            arr = Split(savePrompt, vbCrLf)

            For i As Integer = 0 To UBound(arr)
                AppItemToList(arr(i), ret, vbCrLf, True)
            Next

            ' The tokens DOC_NUM, DOC_TITLE, WI_NAME and WI_ID map to m_arrSysVar entries 0 to 3,
            ' in that order. The stored-form branch below uses the same mapping in reverse.
            ret = Replace(ret, DOC_NUM, "[" & m_arrSysVar(0) & "]")
            ret = Replace(ret, DOC_TITLE, "[" & m_arrSysVar(1) & "]")
            ret = Replace(ret, WI_NAME, "[" & m_arrSysVar(2) & "]")
            ret = Replace(ret, WI_ID, "[" & m_arrSysVar(3) & "]")
        Else
            ' Storing reverses the display form, so a prompt the user typed with "[name]" text for
            ' one of the four names is saved as the bare token.
            ret = savePrompt
            ret = Replace(ret, "[" & m_arrSysVar(0) & "]", DOC_NUM)
            ret = Replace(ret, "[" & m_arrSysVar(1) & "]", DOC_TITLE)
            ret = Replace(ret, "[" & m_arrSysVar(2) & "]", WI_NAME)
            ret = Replace(ret, "[" & m_arrSysVar(3) & "]", WI_ID)
        End If

        Return ret
    End Function

    Private Sub CmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdOk.Click
        ' Any runtime error jumps to L1, which reports it and leaves the dialog open.
        On Error GoTo L1

        With m_oWfTask
            ' Failed validation returns before anything is written, so the task is unchanged and
            ' the dialog stays open.
            If Not ValidInput() Then Exit Sub

            .TName = ClearSpecChar(txtTaskName.Text)
            .TType = cboTaskType.ItemData
            .RtId = m_sRtId
            ' If send-back is on but neither radio is checked, ReturnType keeps its earlier value.
            If chkSendBack.Enabled AndAlso chkSendBack.Checked Then
                If rdoSender.Checked Then
                    .ReturnType = CESEnum_wfTaskReturnType.enuReturn_Sender
                ElseIf rdoStarter.Checked Then
                    .ReturnType = CESEnum_wfTaskReturnType.enuReturn_Starter
                End If
            Else
                .ReturnType = CESEnum_wfTaskReturnType.enuReturn_NA
            End If
            ' A checked but disabled read-only box is saved as not read-only.
            .IfReadOnly = chkReadOnly.Enabled And chkReadOnly.Checked
            .SaveCaption = IIf(.IfReadOnly, "", IIf(chkSaveCaption.Checked, txtSaveCaption.Text, ""))

            ' The prompt is saved in token form through GetSavePrompt with disp left False, and is
            ' cleared for read-only tasks or when its box is unchecked.
            .SavePrompt = IIf(.IfReadOnly, "", IIf(chkSavePrompt.Checked, GetSavePrompt(txtSavePrompt.Text), ""))
            .CommitByData = chkCommitByData.Enabled And chkCommitByData.Checked
            .LogoutAfterCommit = Not .IfReadOnly And chkLogout.Checked
            .SaveRetData = .CanReturn And chkSaveRetData.Checked
            .BackData = chkBackData.Enabled And chkBackData.Checked
            .NoTempSave = chkNoTempSave.Checked
            .PrtEnabled = chkPrint.Checked
            .PrtReadEnabled = chkPrintRead.Checked
            .CanBatchDealWi = chkBatchDealWi.Checked


            ' When no co-operation option is checked, Flag keeps its earlier value.
            If _optFlag_0.Checked Then
                .Flag = CESEnum_wftaskCoManner.enuCommitCo
            ElseIf _optFlag_1.Checked Then
                .Flag = CESEnum_wftaskCoManner.enuCommitAnyCo
            ElseIf _optFlag_2.Checked Then
                .Flag = CESEnum_wftaskCoManner.enuSerialCo
            End If
            .TDesc = ""
            ' The transfer and joint-condition lists are emptied on every save, so only
            ' AddDataTrans can refill DataTrans.
            .DataTrans.Clear()
            .JointConds.Clear()
            ' Personal-variable tasks keep their authorisation settings as they were; every other
            ' type has them rebuilt from the controls.
            If .TType <> CESEnum_wfTaskType.enuTaskType_PersonalVariable Then
                AddAuths()
            End If

            If .TType = CESEnum_wfTaskType.enuTaskPayProc Then
                AddDataTrans()
                ' The target process id is read from the Tag of txtTransProc, not from its
                ' displayed text.
                .PIdNew = txtTransProc.Tag
                .TIdNew = cboTransTask.ItemData
                .QuickOpen = chkQuickOpen.Checked
            Else
                AddDeadLine()
                AddFlds()
                AddOp()
                AddNotices()
            End If
        End With
        ' DialogResult is set only after every step has succeeded. Because the task's properties
        ' are written step by step, an error part way through leaves the earlier ones already
        ' changed.
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
L0:
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description, "", True, 0)
        Resume L0
    End Sub
    ''' <summary>
    ''' 保存期限设置和催告设置: the deadline and reminder inputs back into the task, as EditDeadLine shows them.
    ''' </summary>
    Private Sub AddDeadLine()
        With m_oWfTask.DLType
            ' Only the fields that belong to the chosen deadline kind are written; the others keep
            ' their earlier values.
            If _optDlType_1.Checked Then
                .IfDeadLine = CESEnum_wfdlType.TimeUnit
                .TdUnit = _cboDlUnit_0.ItemData
                ' Val reads the leading number of the text, so an empty box gives 0 and "12abc"
                ' gives 12.
                .TdNum = Val(_txtDlNum_0.Text)
            ElseIf _optDlType_2.Checked Then
                .IfDeadLine = CESEnum_wfdlType.EndByXxTime
                ' The date comes from dtDlDay and the clock time from dtDlTime, joined into one
                ' value.
                .DlTime = dtDlDay.Value.Date + dtDlTime.Value.TimeOfDay
            ElseIf _optDlType_3.Checked Then
                .IfDeadLine = CESEnum_wfdlType.EndByXxDay
                .TdUnit = _cboDlUnit_1.ItemData
                .TdNum = Val(_txtDlNum_1.Text)
                .DlTime = dtDlTime1.Value
                ' A day of the month is kept only for monthly units, and a weekday only for weekly
                ' units.
                If .TdUnit = CESEnum_wftimeUnit.Month Then .DlDay = cboDlDay.ItemData
                If .TdUnit = CESEnum_wftimeUnit.Week Then .DlWk = cboDlWk.ItemData
            ElseIf _optDlType_4.Checked Then
                .IfDeadLine = CESEnum_wfdlType.EndByFld
                .DlRtfId = cboDlFld.ItemData
            Else
                .IfDeadLine = CESEnum_wfdlType.NoneLimit
            End If
            ' An unchecked reminder box wins over the option buttons. With the box checked, the
            ' second option means repeated reminders and anything else means a single one.
            If Not chkRemind.Checked Then
                .IfRemind = CESEnum_wfrmdManner.noRemind
            ElseIf _optRemind_1.Checked Then
                .IfRemind = CESEnum_wfrmdManner.IfRemindMoreThanOnce
            Else
                .IfRemind = CESEnum_wfrmdManner.IfRemindOnce
            End If
            ' The remind and repeat units and counts are copied whatever the reminder kind is.
            .RmdUnit = _cboRemind_0.ItemData
            .RmdNum = Val(_txtRemind_0.Text)
            .ReUnit = _cboRemind_1.ItemData
            .ReNum = Val(_txtRemind_1.Text)
            ' AutoCommit depends on the Enabled state set by the read-only handler, not just on
            ' the tick.
            .AutoCommit = chkAutoSubmit.Enabled And chkAutoSubmit.Checked
        End With
    End Sub

    ''' <summary>
    ''' Rebuilds the notice list with one entry for each ticked message box, in the order create,
    ''' terminate, commit, reminder, penalty, remind.
    ''' </summary>
    Private Sub AddNotices()
        Dim nt As CESType_wftNotice
        m_oWfTask.Notices.Clear()
        If chkIfMsg1.Checked Then
            nt = New CESType_wftNotice
            With nt
                .NoticeType = CESEnum_wftNoticeType.enuMsg_Create
                ' Body and title are trimmed and then converted by NoticeDesc2Spec before being
                ' stored.
                .NoticeSpec = NoticeDesc2Spec(Trim(txtMessage1.Text), True)
                .NoticeTitle = NoticeDesc2Spec(Trim(txtTitle1.Text), True)
                m_oWfTask.Notices.Add(nt)
            End With
        End If
        If chkIfMsg2.Checked Then
            nt = New CESType_wftNotice
            With nt
                .NoticeType = CESEnum_wftNoticeType.enuMsg_Terminate
                .NoticeSpec = NoticeDesc2Spec(Trim(txtMessage2.Text), True)
                .NoticeTitle = NoticeDesc2Spec(Trim(txtTitle2.Text), True)

                m_oWfTask.Notices.Add(nt)
            End With
        End If
        If chkIfMsg3.Checked Then
            nt = New CESType_wftNotice
            With nt
                .NoticeType = CESEnum_wftNoticeType.enuMsg_Commit
                .NoticeSpec = NoticeDesc2Spec(Trim(txtMessage3.Text), True)
                .NoticeTitle = NoticeDesc2Spec(Trim(txtTitle3.Text), True)

                m_oWfTask.Notices.Add(nt)
            End With
        End If
        If chkIfMsg4.Checked Then
            nt = New CESType_wftNotice
            With nt
                ' The last three notice kinds have no title input, so their title is saved as
                ' empty.
                .NoticeType = CESEnum_wftNoticeType.enuMsg_Reminder
                .NoticeSpec = NoticeDesc2Spec(Trim(txtMessage4.Text), True)
                .NoticeTitle = ""

                m_oWfTask.Notices.Add(nt)
            End With
        End If
        If chkIfMsg5.Checked Then
            nt = New CESType_wftNotice
            With nt
                .NoticeType = CESEnum_wftNoticeType.enuMsg_Penalty
                .NoticeSpec = NoticeDesc2Spec(Trim(txtMessage5.Text), True)
                .NoticeTitle = ""

                m_oWfTask.Notices.Add(nt)
            End With
        End If
        If chkIfMsg6.Checked Then
            nt = New CESType_wftNotice
            With nt
                .NoticeType = CESEnum_wftNoticeType.enuMsg_Remind
                .NoticeSpec = NoticeDesc2Spec(Trim(txtMessage6.Text), True)
                .NoticeTitle = ""

                m_oWfTask.Notices.Add(nt)
            End With
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the rule list from the ticked rows of the read grid and then the write grid, taking
    ''' each rule id from column 2.
    ''' </summary>
    Private Sub AddOp()
        Dim rl As CESType_wftRule
        Dim i As Integer
        With m_oWfTask
            .Rules.Clear()
            rl = Nothing
            ' A read-only task is saved with no rules at all.
            If Not m_oWfTask.IfReadOnly Then
                If grdRuleRead.RowCount > 0 Then
                    For i = 0 To grdRuleRead.RowCount - 1
                        If grdRuleRead.Checked(i) Then
                            rl = New CESType_wftRule
                            rl.RuleId = grdRuleRead.Text(i, 2)
                            m_oWfTask.Rules.Add(rl)
                        End If
                    Next
                End If
                If grdRuleWrite.RowCount > 0 Then
                    For i = 0 To grdRuleWrite.RowCount - 1
                        If grdRuleWrite.Checked(i) Then
                            rl = New CESType_wftRule
                            rl.RuleId = grdRuleWrite.Text(i, 2)
                            m_oWfTask.Rules.Add(rl)
                        End If
                    Next
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Saves one data transfer for each grid row whose source column is not "&lt;无&gt;". If the
    ''' grid has no rows, DataTrans stays as CmdOk_Click cleared it.
    ''' </summary>
    Private Sub AddDataTrans()
        Dim i As Integer
        Dim dtRole As CESType_wftDataTran
        Dim dts As New cWftDataTrans

        If grdTrans.RowCount > 0 Then
            dts = m_oWfTask.DataTrans
            dts.Clear()
            For i = 0 To grdTrans.RowCount - 1
                If grdTrans.Text(i, 1) <> "<无>" Then
                    dtRole = New CESType_wftDataTran
                    With dtRole
                        .RtfNameFrom = grdTrans.Text(i, 1)
                        ' The source field id comes from the value of cell 0, while the target id
                        ' comes from the text of column 5.
                        .RtfIdFrom = grdTrans.Rows(i).Cells(0).Value
                        .DtName = grdTrans.Text(i, 3)
                        .RtfNameTo = grdTrans.Text(i, 4)
                        .RtfIdTo = grdTrans.Text(i, 5)
                        ' IfIndex becomes 1 when the value of the cell in column 6 is true, and 0
                        ' otherwise.
                        .IfIndex = IIf(grdTrans.Rows(i).Cells(grdTrans.ColumnIndex(6)).Value, 1, 0)
                    End With
                    dts.Add(dtRole)
                End If
            Next
        End If
        dts = Nothing
    End Sub
    ''' <summary>
    ''' Updates or adds one field entry for each grid row, keyed by field id. Entries already on the
    ''' task but missing from the grid are left in place, and a read-only task keeps its fields
    ''' untouched.
    ''' </summary>
    Private Sub AddFlds(Optional ByRef detailFld As Boolean = False)
        Dim i As Integer
        Dim rtfId As Integer
        Dim rt As CESType_wftFld
        Dim rts As cWftFlds
        Dim bDtlFld As Boolean
        If Not m_oWfTask.IfReadOnly AndAlso grdFlds.RowCount > 0 Then
            rtfId = 0
            For i = 0 To grdFlds.RowCount - 1
                rtfId = grdFlds.Text(i, CESEnum_GrdCol.FldId)
                ' An existing entry with the same id is reused, so its other settings survive and
                ' the same id is never added twice.
                If m_oWfTask.Flds.ContainsId(rtfId) Then
                    rt = m_oWfTask.Flds.ItemById(rtfId)
                Else
                    rt = New CESType_wftFld
                    rt.RtfId = rtfId
                    m_oWfTask.Flds.Add(rt)
                End If
                With m_oWfTask.Flds.ItemById(grdFlds.Text(i, CESEnum_GrdCol.FldId))
                    ' Each flag column becomes 0 when the cell is empty or "否" and 1 for any other
                    ' text, and Option Compare Text makes these comparisons text comparisons.
                    .Editable = IIf(grdFlds.Text(i, CESEnum_GrdCol.CanEdit) = "" Or grdFlds.Text(i, CESEnum_GrdCol.CanEdit) = "否", 0, 1)
                    .Hidden = IIf(grdFlds.Text(i, CESEnum_GrdCol.Hidden) = "" Or grdFlds.Text(i, CESEnum_GrdCol.Hidden) = "否", 0, 1)
                    .DelData = IIf(grdFlds.Text(i, CESEnum_GrdCol.DelData) = "" Or grdFlds.Text(i, CESEnum_GrdCol.DelData) = "否", 0, 1)
                    .ClearAtBack = IIf(grdFlds.Text(i, CESEnum_GrdCol.ClearAtBack) = "" Or grdFlds.Text(i, CESEnum_GrdCol.ClearAtBack) = "否", 0, 1)
                    .AutoCommitData = grdFlds.Text(i, CESEnum_GrdCol.AutoCommit)
                    ' Only runs when the caller passes True: it looks for at least one editable
                    ' field whose style is not enuFld_Tab.
                    If detailFld = True AndAlso Not .Style = Global.CESEnum_TabStyle.enuFld_Tab AndAlso .Editable Then
                        bDtlFld = True
                    End If
                End With
            Next
        End If
        ' A caller that passes True gets back whether such a field was found; the default False is
        ' never changed.
        If detailFld = True Then detailFld = bDtlFld
        rts = Nothing
    End Sub
    ''' <summary>
    ''' Writes the authorisation type and its scopes back into the task's Auth object, with one
    ''' scope for each ticked scope box when the type is not manual.
    ''' </summary>
    Private Sub AddAuths()
        Dim i As Integer
        Dim a As Boolean
        Dim i1 As Integer
        Dim b As Boolean
        Dim sRelation As String
        Dim authTypeScope As CESType_wftAuthScope = Nothing
        Dim rls As New cWftRoles
        Dim au As New cWftAuth
        Dim asps As New cWftAuthScopes
        au = m_oWfTask.Auth
        With au
            .AuthType = cboAuthType.ItemData
            .ExceptCom = chkExceptCom.CheckState
        End With
        ' The scopes are cleared first, so a manual type ends up with no scopes.
        asps = au.Scopes
        asps.Clear()
        Dim a1 As Boolean = False
        If au.AuthType <> CESEnum_wfAuthType.enuAuth_Manual Then
            ' The loop index becomes ScopeType, so box n yields scope type n, and the Select below
            ' relies on the enum values matching these indexes.
            For i = 0 To 3
                sRelation = ""
                Select Case i
                    Case 0
                        a = _chkAuthType_0.Checked
                    Case 1
                        a = _chkAuthType_1.Checked
                    Case 2
                        a = _chkAuthType_2.Checked
                    Case 3
                        a = _chkAuthType_3.Checked
                End Select
                If a Then
                    authTypeScope = New CESType_wftAuthScope
                    With authTypeScope
                        .ScopeType = i
                        Select Case .ScopeType
                            Case CESEnum_wfScopeType.enuScope_Role
                                ' Marks that a role scope exists, so the roles chosen through
                                ' cmdSelectJob are kept.
                                .RoleDisp = txtRoleNames.Text
                                a1 = True
                            Case CESEnum_wfScopeType.enuScope_Actor
                                .ActorType = cboActorType.ItemData
                                ' Relation lists the indexes of the ticked relation boxes,
                                ' separated by commas; ticking boxes 0 and 2 gives "0,2".
                                For i1 = 0 To 3
                                    Select Case i1
                                        Case 0
                                            b = _chkRelation_0.Checked
                                        Case 1
                                            b = _chkRelation_1.Checked
                                        Case 2
                                            b = _chkRelation_2.Checked
                                        Case 3
                                            b = _chkRelation_3.Checked
                                    End Select
                                    If b Then
                                        sRelation = sRelation & IIf(sRelation = "", "", ",") & CStr(i1)
                                    End If
                                Next
                                .RoleDisp = ""
                            Case CESEnum_wfScopeType.enuScope_Field
                                ' When txtFlds is empty the field id comes from the single combo
                                ' choice; otherwise it comes from RtfNamesToRtfIds.
                                If txtFlds.Text = "" Then
                                    .RtfIds = cboFlds.ItemData
                                Else
                                    .RtfIds = RtfNamesToRtfIds()
                                End If
                                .RtfMeaning = CboMean.ItemData
                                .RoleDisp = ""
                                .ActorType = 0
                            Case CESEnum_wfScopeType.enuScope_User
                                ' The user list is set only when m_sUserIds has text, so an empty
                                ' selection keeps what the new scope already holds.
                                If Not String.IsNullOrEmpty(m_sUserIds) Then .UserIds = m_sUserIds
                        End Select
                        ' sRelation is reset on every pass, so only an actor scope gets a
                        ' non-empty relation.
                        .Relation = sRelation
                    End With
                    asps.Add(authTypeScope)
                End If
            Next
        End If
        ' Without a role scope, including every manual type, the task's role list is cleared.
        If Not a1 Then
            au.Roles.Clear()
        End If
        au = Nothing
    End Sub
End Class
