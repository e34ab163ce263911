' Lets the task dialog set up and edit a workflow task's rules, data-transfer rows, deadline and
' reminder settings, and field choices. Option Compare Text makes string comparisons in the file,
' such as `=` and `<>`, follow text order rather than binary order. ShowAndReturn stores the task,
' its RtId and other settings in form fields, shows the dialog modally and returns the task only
' on OK. InitOp reads m_sRtId and m_oWfTask from those fields. grdFlds is edited through a
' floating txtData box: CellEnter shows it, TextChanged writes each change back into the grid,
' Validating checks it by base type, and KeyDown moves between cells. The option and check box
' handlers enable each group of inputs only while its option is chosen.
Option Compare Text

Imports ES
Imports ESCore.DataBase
Imports ESCore.DateUtils


Partial Friend Class frmDgn_wfTask
    Inherits BaseDialogForm

    ''' <summary>
    ''' Fills two rule grids from every rule of m_sRtId, then ticks the rows whose rule id also
    ''' appears in m_oWfTask.Rules. If the repository returns Nothing, its error is shown and the
    ''' grids stay empty.
    ''' </summary>
    Private Sub InitOp()
        Dim i, j As Integer
        Dim oRule As CESType_wftRule
        Dim oRules As cWftRules
        With grdRuleRead
            .ClearCols()
            .AddCol(LoadResString("prompt42989"), 250)
            ' The header is the raw key and the width is zero, so this column stays hidden. The
            ' rule id that SetRow writes here is what the later FindRow lookups compare with the
            ' task's rule ids.
            .AddCol("prompt42990", 0)
            .AddCol(LoadResString("prompt42991"), 150)
            .RowCount = 0
            .ChkMultiSelect = True
        End With

        With grdRuleWrite
            .ClearCols()
            .AddCol(LoadResString("prompt42992"), 250)
            .AddCol("prompt42993", 0)
            .AddCol(LoadResString("prompt42994"), 150)
            .RowCount = 0
            .ChkMultiSelect = True
        End With

        ' The new collection is replaced at once by the repository result. A Nothing result is the
        ' only failure signal checked.
        oRules = New cWftRules
        oRules = m_oRepo.GetAllRules(m_sRtId)
        If oRules Is Nothing Then
            ErrorControl.EchoError(m_oRepo.ErrNumber, m_oRepo.ErrDescription)
            Exit Sub
        End If
        For i = 0 To oRules.Count - 1
            oRule = oRules.Item(i)
            ' Read and Createable rules share the read grid, and any other type goes to the write
            ' grid. Their operation names are looked up with offsets 0 and 8, so the two grids use
            ' different resource ranges for the same code.
            If oRule.RuleType = Enum_RuleType.enmRtRead Or oRule.RuleType = Enum_RuleType.enmRtCreateable Then
                grdRuleRead.RowCount = grdRuleRead.RowCount + 1
                With grdRuleRead
                    .SetRow(.RowCount - 1, False, oRule.RuleName, oRule.RuleId, GetOpDisp(oRule.RuleOp, 0))
                End With
            Else
                grdRuleWrite.RowCount = grdRuleWrite.RowCount + 1
                With grdRuleWrite
                    .SetRow(.RowCount - 1, False, oRule.RuleName, oRule.RuleId, GetOpDisp(oRule.RuleOp, 8))
                End With
            End If
        Next

        grdRuleRead.AutoResizeColumns()
        grdRuleWrite.AutoResizeColumns()

        ' Each task rule ticks the first match, searching the read grid before the write grid. A
        ' rule id found in neither grid is skipped.
        oRules = m_oWfTask.Rules
        For i = 0 To oRules.Count - 1
            oRule = oRules.Item(i)
            j = grdRuleRead.FindRow(2, oRule.RuleId)
            If j > -1 Then
                grdRuleRead.Checked(j) = True
            Else
                j = grdRuleWrite.FindRow(2, oRule.RuleId)
                If j > -1 Then
                    grdRuleWrite.Checked(j) = True
                End If
            End If
        Next
        oRules = Nothing
    End Sub

    ''' <summary>
    ''' Turns a "+"-separated list of numeric codes into resource texts joined by "+". Each code n
    ''' maps to the key "prompt" &amp; (36303 + start + n), and an empty code counts as 0. For
    ''' example, op "1+3" with start 8 gives the texts of prompt36312 and prompt36314.
    ''' </summary>
    Private Function GetOpDisp(ByRef op As String, Optional ByVal start As Integer = 0) As String

        Dim s() As String
        Dim i As Integer
        Dim ss As String

        ' An empty op still splits into one empty element, so it yields a single name, code 0.
        s = Split(op, "+")
        ss = ""
        For i = 0 To UBound(s)
            ss = ss & "+" & LoadResString("prompt" & (36303 + start + CDbl(IIf(s(i) = "", 0, s(i)))))
        Next
        ' Every name is prefixed with "+", so dropping the first character removes only the
        ' leading separator.
        If Len(ss) > 0 Then
            ss = Mid(ss, 2)
        End If
        GetOpDisp = ss
    End Function

    ''' <summary>
    ''' Sets the row count first, then writes one row per data-transfer definition of rtId. Each row
    ''' gets the same fixed label, then the definition name, the target name and the target id.
    ''' </summary>
    Private Sub InitDTFlds(ByRef rtId As String)
        Dim i As Integer
        Dim oFlds As cWftDataTrans
        Dim oFld As CESType_wftDataTran
        oFlds = New cWftDataTrans
        oFlds = m_oRepo.GetDtFlds(rtId)
        grdTrans.RowCount = oFlds.Count

        If oFlds.Count > 0 Then
            With grdTrans
                For i = 0 To oFlds.Count - 1
                    oFld = oFlds.Item(i)
                    .SetRow(i, 0, "关联文件:", oFld.DtName, oFld.RtfNameTo, oFld.RtfIdTo)
                Next
            End With
        End If
        oFlds = Nothing
    End Sub

    ''' <summary>
    ''' Fills the deadline and reminder combos. Each item value is its resource key minus 35061, so
    ''' the same value means the same unit in every unit combo.
    ''' </summary>
    Private Sub InitDeadLine()
        Dim i As Integer

        For i = 35061 To 35065
            _cboDlUnit_0.AddItem(i - 35061, LoadResString("prompt" & i))
            _cboRemind_0.AddItem(i - 35061, LoadResString("prompt" & i))
            _cboRemind_1.AddItem(i - 35061, LoadResString("prompt" & i))
        Next
        _cboDlUnit_0.ItemData = 0

        ' This combo offers only the last three units, keys 35063 to 35065, with values 2 to 4.
        ' Setting ItemData to 2 matches its first entry, just as 0 matches the first entry of
        ' _cboDlUnit_0.
        For i = 35063 To 35065
            _cboDlUnit_1.AddItem(i - 35061, LoadResString("prompt" & i))
        Next
        _cboDlUnit_1.ItemData = 2

        ' The value -1 comes first, ahead of the seven weekday entries that take values 0 to 6.
        cboDlWk.AddItem(-1, LoadResString("prompt36034"))

        For i = 35066 To 35072
            ' 此为按周处理
            cboDlWk.AddItem(i - 35066, LoadResString("prompt" & i))
        Next

        ' Days 1 to 3 have their own texts. Days 4 to 31 use the number followed by the suffix
        ' from prompt36038, and the item value equals the day number.
        cboDlDay.AddItem(1, LoadResString("prompt36035"))
        cboDlDay.AddItem(2, LoadResString("prompt36036"))
        cboDlDay.AddItem(3, LoadResString("prompt36037"))
        For i = 4 To 31
            cboDlDay.AddItem(i, CStr(i) & LoadResString("prompt36038"))
        Next
        dtDlDay.Value = Now
    End Sub

    ''' <summary>
    ''' Hides the edit box first, so it only reappears when every check passes. The checks are: a
    ''' non-empty grid, auto-commit on, a row other than 0, and a true CanEdit column. The box is
    ''' shown only for the 8-column layout, loaded with the AutoCommit column and placed at the
    ''' grid's top-left corner. txtData_KeyDown also calls this directly after moving the current
    ''' cell.
    ''' </summary>
    Private Sub grdFlds_CellEnter(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdFlds.CellEnter
        On Error GoTo ErrH

        txtData.Visible = False
        If grdFlds.RowCount = 0 Then Exit Sub
        If Not m_bAutoCommit Then Exit Sub

        Dim l, t As Integer
        Dim x, y As Integer
        x = grdFlds.CurrentRowIndex
        y = grdFlds.CurrentCell.ColumnIndex

        If x = 0 Then Exit Sub
        If Not CBool(grdFlds.Text(x, CESEnum_GrdCol.CanEdit)) Then Exit Sub
        t = grdFlds.Top
        l = grdFlds.Left

        If grdFlds.ColumnCount = 8 Then
            txtData.Text = grdFlds.Text(x, CESEnum_GrdCol.AutoCommit)
            txtData.Top = grdFlds.Top
            txtData.Left = grdFlds.Left
            txtData.Visible = True
        End If

        Exit Sub
ErrH:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
    End Sub

    ''' <summary>
    ''' Shared handler for the deadline options. It returns at once for the button being unchecked,
    ''' so each switch is handled for the newly checked button only. Auto-submit needs the P3 tab
    ''' page and any option except 0. Option 1 enables the relative count and unit, option 2 the
    ''' date and time, and option 3 the periodic count, unit, weekday, day and time.
    ''' </summary>
    Private Sub optDlType_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDlType.CheckedChanged
        If Not eventSender.Checked Then Exit Sub
        chkAutoSubmit.Enabled = SSTab1.TabPages.Contains(Me.P3) And (_optDlType_0.Checked = False)

        _txtDlNum_0.Enabled = _optDlType_1.Checked
        _cboDlUnit_0.Enabled = _optDlType_1.Checked
        dtDlDay.Enabled = _optDlType_2.Checked
        dtDlTime.Enabled = _optDlType_2.Checked
        _txtDlNum_1.Enabled = _optDlType_3.Checked
        _cboDlUnit_1.Enabled = _optDlType_3.Checked
        cboDlWk.Enabled = _optDlType_3.Checked
        cboDlDay.Enabled = _optDlType_3.Checked
        dtDlTime1.Enabled = _optDlType_3.Checked
        ' Not False is True (-1) in VB, so negating gives 1 (Checked) for options 1 to 4 and 0
        ' (Unchecked) for option 0.
        chkAutoSubmit.CheckState = -(Not (_optDlType_0.Checked))


    End Sub

    Private Sub optFlag_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optFlag.CheckedChanged

    End Sub

    Private Sub optRemind_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optRemind.CheckedChanged
        If eventSender.Checked Then ChangeRemind()
    End Sub

    ''' <summary>
    ''' The second reminder combo needs _optRemind_1 both checked and enabled, so it stays off while
    ''' chkRemind has disabled the options. The text box follows the combo.
    ''' </summary>
    Private Sub ChangeRemind()
        _cboRemind_1.Enabled = _optRemind_1.Checked And _optRemind_1.Enabled
        _txtRemind_1.Enabled = _cboRemind_1.Enabled

    End Sub

    ''' <summary>
    ''' The task is copied back to the caller's ByRef argument only on OK. m_oWfTask is cleared
    ''' afterwards either way, so the form keeps no reference to the task between calls.
    ''' </summary>
    Public Function ShowAndReturn(ByRef task As cWfTask, ByVal bNew As Boolean, ByVal tasksExists As String) As DialogResult
        m_oWfTask = task
        m_sRtId = task.RtId
        m_iTaskType = task.TType
        m_sTasksExists = tasksExists
        m_bNew = bNew

        ShowAndReturn = ShowDialog()
        If ShowAndReturn = Windows.Forms.DialogResult.OK Then
            task = m_oWfTask
        End If
        m_oWfTask = Nothing
    End Function

    ''' <summary>
    ''' Every keystroke goes straight into the AutoCommit column of the current row, before
    ''' Validating runs.
    ''' </summary>
    Private Sub txtData_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtData.TextChanged
        grdFlds.Text(grdFlds.CurrentRowIndex, CESEnum_GrdCol.AutoCommit) = txtData.Text

    End Sub

    ''' <summary>
    ''' Left, Up and Down first run the same validation as leaving the box, and stay put if it
    ''' cancels. The move is clamped at the first column and at the first and last rows. Calling
    ''' CellEnter directly then re-checks the new cell and reloads or hides the box. At column 0,
    ''' Left still re-enters the same cell.
    ''' </summary>
    Private Sub txtData_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtData.KeyDown
        Dim Cancel As Boolean
        Dim cancelArgs As New System.ComponentModel.CancelEventArgs(Cancel)
        Select Case e.KeyCode
            Case Keys.Left
                txtData_Validating(txtData, cancelArgs)
                If cancelArgs.Cancel Then Exit Sub
                grdFlds.Focus()
                If grdFlds.CurrentCell.ColumnIndex > 0 Then grdFlds.CurrentCell = grdFlds.Rows(grdFlds.CurrentRowIndex).Cells(grdFlds.CurrentCell.ColumnIndex - 1)
                Call grdFlds_CellEnter(grdFlds, New System.Windows.Forms.DataGridViewCellEventArgs(grdFlds.CurrentCell.ColumnIndex, grdFlds.CurrentRowIndex))
            Case Keys.Up
                txtData_Validating(txtData, cancelArgs)
                If cancelArgs.Cancel Then Exit Sub
                grdFlds.Focus()
                If grdFlds.CurrentRowIndex > 0 Then
                    grdFlds.CurrentCell = grdFlds.Rows(grdFlds.CurrentRowIndex - 1).Cells(grdFlds.CurrentCell.ColumnIndex)
                    Call grdFlds_CellEnter(grdFlds, New System.Windows.Forms.DataGridViewCellEventArgs(grdFlds.CurrentCell.ColumnIndex, grdFlds.CurrentRowIndex))
                End If
            Case Keys.Down
                txtData_Validating(txtData, cancelArgs)
                If cancelArgs.Cancel Then Exit Sub
                grdFlds.Focus()
                If grdFlds.CurrentRowIndex < grdFlds.RowCount - 1 Then
                    grdFlds.CurrentCell = grdFlds.Rows(grdFlds.CurrentRowIndex + 1).Cells(grdFlds.CurrentCell.ColumnIndex)
                    Call grdFlds_CellEnter(grdFlds, New System.Windows.Forms.DataGridViewCellEventArgs(grdFlds.CurrentCell.ColumnIndex, grdFlds.CurrentRowIndex))
                End If
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Empty text is always accepted. The row's BaseType decides the check: 1 must be numeric and 3
    ''' must be a date, while 2 and any other value accept any text. Any runtime error is shown and
    ''' cancels the validation, so focus stays in the box.
    ''' </summary>
    Private Sub txtData_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles txtData.Validating
        Dim Cancel As Boolean = eventArgs.Cancel
        On Error GoTo ErrHandler

        If txtData.Text = "" Then Exit Sub

        Dim dataType As Integer
        Dim txt As String

        txt = grdFlds.Text(grdFlds.CurrentRowIndex, CESEnum_GrdCol.FldName)
        dataType = CInt(grdFlds.Text(grdFlds.CurrentRowIndex, CESEnum_GrdCol.BaseType))
        Select Case dataType
            Case 1
                If Not IsNumeric(txtData.Text) Then
                    ErrorControl.EchoMsg(ErrorControl.GetErrMsg(LoadResString("prompt36039"), txt, LoadResString("prompt36040"), True, LoadResString("prompt36041")))
                    Cancel = True
                End If
            Case 3
                If Not IsDate(txtData.Text) Then
                    ErrorControl.EchoMsg(ErrorControl.GetErrMsg(LoadResString("prompt36039"), txt, LoadResString("prompt36042"), True, LoadResString("prompt36043")))
                    Cancel = True
                End If
            Case 2

        End Select

        eventArgs.Cancel = Cancel
        Exit Sub
ErrHandler:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
        eventArgs.Cancel = True
        Exit Sub
    End Sub

    ''' <summary>
    ''' Choosing option 0 also unchecks and disables chkRemind. Through chkRemind_CheckedChanged,
    ''' that disables every reminder input and clears chkIfMsg2.
    ''' </summary>
    Private Sub _optDlType_0_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _optDlType_0.CheckedChanged
        chkAutoSubmit.Enabled = Not (_optDlType_0.Checked)
        If _optDlType_0.Checked Then
            chkRemind.Checked = False
            chkRemind.Enabled = False
        Else
            chkRemind.Enabled = True
        End If
    End Sub

    Private Sub _optDlType_1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _optDlType_1.CheckedChanged
        _txtDlNum_0.Enabled = _optDlType_1.Checked
        _cboDlUnit_0.Enabled = _optDlType_1.Checked
        chkAutoSubmit.Enabled = _optDlType_1.Checked

    End Sub

    Private Sub _optDlType_2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _optDlType_2.CheckedChanged
        dtDlDay.Enabled = _optDlType_2.Checked
        dtDlTime.Enabled = _optDlType_2.Checked
        chkAutoSubmit.Enabled = _optDlType_2.Checked
    End Sub

    Private Sub _optDlType_3_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _optDlType_3.CheckedChanged
        _txtDlNum_1.Enabled = _optDlType_3.Checked
        _cboDlUnit_1.Enabled = _optDlType_3.Checked
        cboDlWk.Enabled = _optDlType_3.Checked
        cboDlDay.Enabled = _optDlType_3.Checked
        dtDlTime1.Enabled = _optDlType_3.Checked
        chkAutoSubmit.Enabled = _optDlType_3.Checked

    End Sub

    ''' <summary>
    ''' The second reminder pair needs chkRemind and _optRemind_1 both checked. Unchecking chkRemind
    ''' also clears chkIfMsg2, so no second message is left selected while its panel is disabled.
    ''' </summary>
    Private Sub chkRemind_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkRemind.CheckedChanged
        _txtRemind_0.Enabled = chkRemind.Checked
        _cboRemind_0.Enabled = chkRemind.Checked
        _optRemind_0.Enabled = chkRemind.Checked
        _optRemind_1.Enabled = chkRemind.Checked
        _txtRemind_1.Enabled = chkRemind.Checked And _optRemind_1.Checked
        _cboRemind_1.Enabled = chkRemind.Checked And _optRemind_1.Checked

        panelMessage2.Enabled = chkRemind.Checked
        If Not chkRemind.Checked Then chkIfMsg2.Checked = False
    End Sub

    ''' <summary>
    ''' Enables the second reminder pair from _optRemind_1 alone, without the chkRemind test that
    ''' ChangeRemind and chkRemind_CheckedChanged apply.
    ''' </summary>
    Private Sub _optRemind_1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _optRemind_1.CheckedChanged
        _txtRemind_1.Enabled = _optRemind_1.Checked
        _cboRemind_1.Enabled = _optRemind_1.Checked
    End Sub

    ''' <summary>
    ''' Each authorisation check box gates its own inputs. The test uses Checked And Enabled, so a
    ''' checked but disabled box still keeps its inputs off.
    ''' </summary>
    Private Sub _chkAuthType_0_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chkAuthType_0.CheckedChanged
        cmdSelectJob.Enabled = _chkAuthType_0.Checked And _chkAuthType_0.Enabled
        txtRoleNames.Enabled = cmdSelectJob.Enabled
    End Sub

    Private Sub _chkAuthType_1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chkAuthType_1.CheckedChanged
        cboActorType.Enabled = _chkAuthType_1.Checked And _chkAuthType_1.Enabled
        _chkRelation_0.Enabled = cboActorType.Enabled
        _chkRelation_1.Enabled = cboActorType.Enabled
        _chkRelation_2.Enabled = cboActorType.Enabled
        _chkRelation_3.Enabled = cboActorType.Enabled
    End Sub

    Private Sub _chkAuthType_2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chkAuthType_2.CheckedChanged
        CboMean.Enabled = _chkAuthType_2.Checked And _chkAuthType_2.Enabled
        cboFlds.Enabled = CboMean.Enabled
        txtFlds.Enabled = CboMean.Enabled
        cmdFlds.Enabled = CboMean.Enabled
    End Sub

    Private Sub chkSavePrompt_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSavePrompt.CheckedChanged
        cmdSelPrompt.Enabled = chkSavePrompt.Checked
        txtSavePrompt.Enabled = cmdSelPrompt.Enabled
    End Sub

    Private Sub _optDlType_4_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _optDlType_4.CheckedChanged
        If _optDlType_4.Checked Then
            cboDlFld.Enabled = True
            chkAutoSubmit.Enabled = True
        Else
            cboDlFld.Enabled = False
            chkAutoSubmit.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Passes the current selection as comma-separated ids: from the text box through
    ''' RtfNamesToRtfIds when several fields are shown, otherwise from the combo's ItemData. After
    ''' OK, the result decides the display. Several ids, such as "a,b", fill txtFlds with
    ''' comma-joined "DtName-RtfName" texts. One id selects it in the combo. An empty result resets
    ''' the combo to 0.
    ''' </summary>
    Private Sub cmdFlds_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFlds.Click
        Dim oWnd As frmDgn_SelectFields
        Dim ss() As String
        Dim i As Integer
        oWnd = New frmDgn_SelectFields
        Dim defV As String = ""
        Dim ss2 As String = ""
        If txtFlds.Visible Then
            ss2 = RtfNamesToRtfIds()
        ElseIf cboFlds.Visible Then
            ss2 = cboFlds.ItemData
        End If
        If oWnd.ShowAndReturn(m_oWftFlds, ss2) = DialogResult.OK Then
            If ss2 <> "" Then
                ss = Split(ss2, ",")
                If UBound(ss) <> 0 Then
                    cboFlds.Visible = False
                    txtFlds.Visible = True
                    For i = 0 To UBound(ss)
                        PubFunc.AppItemToList(m_oWftFlds.ItemById(ss(i)).DtName & "-" & m_oWftFlds.ItemById(ss(i)).RtfName, defV, ",", False)
                    Next i
                    txtFlds.Text = defV
                Else
                    txtFlds.Visible = False
                    txtFlds.Text = ""
                    cboFlds.Visible = True
                    cboFlds.ItemData = ss2
                End If
            Else
                txtFlds.Text = ""
                txtFlds.Visible = False
                cboFlds.Visible = True
                cboFlds.ItemData = 0
            End If
        End If
    End Sub
End Class
