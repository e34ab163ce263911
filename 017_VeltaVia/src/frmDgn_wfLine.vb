' Dialog for editing one workflow link: its optional condition expression, its join (concurrent)
' settings, a free-text description and a display colour. The caller passes the link and context
' to ShowAndReturn, which shows the form modally. Load copies the link's values into the controls.
' OK runs Valid and then writes the controls back into the held link. Route and colour reach the
' caller only when the dialog ends with OK. m_iType picks which set of resource captions is used,
' and m_bMultiFill decides whether the join tab is shown.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Windows.Forms
Imports ESCore

Friend Class frmDgn_wfLine
	Inherits BaseDialogForm

    Private m_sRtId As String '跃迁所属流程
    Private m_bMultiFill As Boolean '目标环节为并发任务
    ''' <summary>
    ''' When 2, Load takes the 349xx caption ids from the 34917–34920 set; any other value uses
    ''' 34903–34910.
    ''' </summary>
    Private m_iType As Integer
    ''' <summary>
    ''' Link being edited; set by ShowAndReturn, filled in by cmdOk_Click and cleared once the
    ''' dialog closes.
    ''' </summary>
    Private m_oWfRoute As cWfLink
    ''' <summary>
    ''' Starts as the caller's colour and is replaced only when the colour picker is confirmed.
    ''' </summary>
    Private m_oColor As Color

    ''' <summary>
    ''' route and color are passed ByRef but written back only on OK, so a cancelled dialog leaves
    ''' the caller's colour untouched.
    ''' </summary>
    Public Function ShowAndReturn(ByRef route As cWfLink, ByVal rtId As String, ByVal multiFill As Boolean, ByVal type As Integer, ByRef color As Color) As DialogResult
        m_oWfRoute = route
        m_sRtId = rtId
        m_bMultiFill = multiFill
        m_iType = type
        m_oColor = color

        ShowAndReturn = ShowDialog()
        If ShowAndReturn = DialogResult.OK Then
            route = m_oWfRoute
            color = m_oColor
        End If

        m_oWfRoute = Nothing
    End Function

    Private Sub cmdExp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExp.Click
        ' The editor is asked for an integer-returning expression for workflow use, scoped to
        ' m_sRtId. Its result code is not checked: txtExp takes whatever sExp holds afterwards.
        Dim dlg As New frmDgn_Exp
        On Error GoTo L0

        With dlg
            Dim sExp As String = txtExp.Text
            .ShowAndReturn(sExp, False, Enum_ExpDataType.ExpReturnInteger, Enum_esExpUseFor.ue_wfRntDef, Enum_ExpDataType.ExpReturnInteger, "", m_sRtId, "", False, 0, "", "", "", "")
            txtExp.Text = sExp
        End With
        dlg.Dispose()
        dlg = Nothing

        Exit Sub
L0:
        ' On error the editor dialog is still disposed, because the normal path's Dispose was
        ' skipped.
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        If dlg IsNot Nothing Then dlg.Dispose()
    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        On Error GoTo L1
        If Not Valid() Then Exit Sub

        With m_oWfRoute
            .ExpDesc = Trim(txtExp.Text)
            ' A condition counts only if the conditional option is chosen and the text is
            ' non-empty once special characters are stripped; ExpDesc is stored either way.
            .HasExp = _optCond_1.Checked And (Trim(PubFunc.ClearSpecChar(txtExp.Text)) <> "")
            .JointType = CType(IIf(_optMf_1.Checked, CESEnum_wfJointType.wfMf, CESEnum_wfJointType.wfSplt), CESEnum_wfJointType)
            If .JointType = CESEnum_wfJointType.wfMf Then
                ' Valid has already rejected an empty count on this path, so 0 is only a fallback.
                .JointNum = CShort(IIf(txtJointNum.Text = "", 0, txtJointNum.Text))
                ' ItemData is the selected item's data, 0 or 1 as added in Load.
                .JointNumType = CType(cboJointType.ItemData, CESEnum_wfJointNumType)
            Else
                .JointNum = 0
                .JointNumType = CESEnum_wfJointNumType.wfEq '0
            End If

            If String.IsNullOrEmpty(txtLinkDesc.Text) Then
                .LinkDesc = ""
            Else
                ' Line breaks are stored as an eight-@ marker so the description stays on one
                ' line. CrLf is replaced first so that a pair becomes one marker, not a marker
                ' plus a stray Lf.
                .LinkDesc = txtLinkDesc.Text.Replace(ControlChars.CrLf, "@@@@@@@@").Replace(ControlChars.Cr, "@@@@@@@@")
            End If
        End With

        DialogResult = DialogResult.OK
        Me.Close()

' Reached both normally and after an error; on error DialogResult is never set, so the form stays
' open.
L0:
        Exit Sub
L1:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume L0
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub frmDgn_wfLine_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo L1
        '34917,34918,34919,34920,34903,34905,34909,34910
        chkMf.Text = ResourceControl.LoadResString("701" & CStr(IIf(m_iType = 2, 34917, 34903)))
        SSTab1.TabPages(1).Text = ResourceControl.LoadResString("701" & CStr(IIf(m_iType = 2, 34918, 34905)))
        Label5.Text = ResourceControl.LoadResString("701" & CStr(IIf(m_iType = 2, 34920, 34909)))
        Frame1.Text = ResourceControl.LoadResString("701" & CStr(IIf(m_iType = 2, 34919, 34910)))
        btnColor.BackColor = m_oColor

        Dim i As Integer
        cboJointType.Clear()
        ' Adds items 0 and 1 with captions 34914 and 34915; these are the ItemData values Valid
        ' compares.
        For i = 0 To 1
            cboJointType.AddItem(i, ResourceControl.LoadResString("701" & CStr(34914 + i)), True)
        Next i

        With m_oWfRoute
            txtFromTask.Text = .FromTaskName
            txtToTask.Text = .ToTaskName
            chkMf.Checked = m_bMultiFill

            If .HasExp Then
                _optCond_0.Checked = False
                _optCond_1.Checked = True
                cmdExp.Enabled = True
                txtExp.Text = .ExpDesc
            Else
                _optCond_0.Checked = True
                _optCond_1.Checked = False
                cmdExp.Enabled = False
                txtExp.Text = ""
            End If
            ' Called directly because CheckedChanged fires only on a change, and the button may
            ' already hold this state.
            optCond_CheckedChanged(IIf(.HasExp, _optCond_1, _optCond_0), New System.EventArgs())

            ' The Enabled values set in both branches are overridden by the optMf_CheckedChanged
            ' call below.
            If .JointType = CESEnum_wfJointType.wfMf Then
                _optMf_1.Checked = True
                _optMf_0.Checked = False
                txtJointNum.Enabled = False
                cboJointType.Enabled = False
                txtJointNum.Text = CStr(.JointNum)
                cboJointType.ItemData = .JointNumType
            Else
                _optMf_1.Checked = False
                _optMf_0.Checked = True
                txtJointNum.Enabled = True
                cboJointType.Enabled = True
                txtJointNum.Text = CStr(.JointNum)
                cboJointType.ItemData = .JointNumType
            End If

            If String.IsNullOrEmpty(.LinkDesc) Then
                txtLinkDesc.Text = ""
            Else
                ' The first Replace consumes every marker, so all of them come back as CrLf.
                txtLinkDesc.Text = .LinkDesc.Replace("@@@@@@@@", ControlChars.CrLf).Replace("@@@@@@@@", ControlChars.Cr)
            End If
            optMf_CheckedChanged(IIf(.JointType = CESEnum_wfJointType.wfMf, _optMf_1, _optMf_0), New System.EventArgs())
        End With

        ' Tab 1 holds the join settings and is only relevant when the target is a concurrent task.
        If Not m_bMultiFill Then
            SSTab1.TabPages.RemoveAt(1)
        End If

L0:
        Exit Sub
L1:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume L0
    End Sub

    Private Sub optCond_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _optCond_0.CheckedChanged, _optCond_1.CheckedChanged
        ' eventSender is late-bound under Option Strict Off. Only the newly checked button acts,
        ' since unchecking also raises the event.
        If eventSender.Checked Then
            cmdExp.Enabled = _optCond_1.Checked
            If _optCond_0.Checked Then
                txtExp.Text = ""
            End If
        End If
    End Sub

    Private Sub optMf_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _optMf_1.CheckedChanged, _optMf_0.CheckedChanged
        ' Choosing the non-join option clears the count, so a stale number is not kept.
        If eventSender.Checked Then
            txtJointNum.Enabled = _optMf_1.Checked
            cboJointType.Enabled = _optMf_1.Checked
            If _optMf_0.Checked Then
                txtJointNum.Text = ""
            End If
        End If
    End Sub

    Private Sub txtJointNum_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtJointNum.KeyPress
        ' Blocks non-digit keys and a fifth character but always allows Backspace; Valid still
        ' rechecks the text.
        If (Not IsNumeric(e.KeyChar) Or txtJointNum.Text.Length >= 4) And e.KeyChar <> ControlChars.Back Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Each failure switches to tab 1, focuses the count and raises an error whose message is
    ''' Label5's text. The handler shows it and the function returns its default, False.
    ''' </summary>
    Private Function Valid() As Boolean
        On Error GoTo L0
        If _optMf_1.Checked Then
            '并发类型为计数时，计数不能为空,不能为0,也不能大于100
            If Len(txtJointNum.Text) = 0 Then
                SSTab1.SelectedIndex = 1
                txtJointNum.Focus()
                Err.Raise(-1, , Label5.Text)
            End If
            If Not IsNumeric(txtJointNum.Text) Then
                SSTab1.SelectedIndex = 1
                txtJointNum.Focus()
                Err.Raise(-1, , Label5.Text)
            End If
            If CInt(txtJointNum.Text) < 1 Then
                SSTab1.SelectedIndex = 1
                txtJointNum.Focus()
                Err.Raise(-1, , Label5.Text)
            End If
            ' The 100 ceiling applies only to item 1. For example, 150 fails with item 1 but
            ' passes with item 0.
            If cboJointType.ItemData = 1 AndAlso CInt(txtJointNum.Text) > 100 Then
                SSTab1.SelectedIndex = 1
                txtJointNum.Focus()
                Err.Raise(-1, , Label5.Text)
            End If
        End If

        Valid = True
        Exit Function
L0:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Function

    Private Sub btnColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColor.Click
        Dim dlg As New ColorDialog
        ' The pick is kept in m_oColor but reaches the caller only if the dialog later closes with
        ' OK.
        If dlg.ShowDialog = DialogResult.OK Then
            m_oColor = dlg.Color
            btnColor.BackColor = dlg.Color
        End If
    End Sub
End Class
