' Edits the settings of one stored repository record in a modal dialog. ShowAndReturn loads the
' record by id into m_oDmRepository before the form opens, and the Load handler copies its fields
' into the controls. Any edit re-enables OK. The OK handler reloads the record, validates the
' input, writes changed values back, saves and closes with OK, after which ShowAndReturn passes
' the saved name back through dmName. Option Compare Text makes every string comparison in this
' form case-insensitive.
Option Compare Text

Imports ESCore
Imports ESDm

Public Class frmDm_DMRepositoryProp
    Inherits VeltaVia.BaseDialogForm

    ''' <summary>
    ''' Set only in ShowAndReturn; the Load and OK handlers read it, so the form must be opened
    ''' through that method.
    ''' </summary>
    Private m_oDmRepository As DmRepository

    ''' <summary>
    ''' dmName is overwritten only when the dialog closes with OK; otherwise it keeps the caller's
    ''' value.
    ''' </summary>
    Public Function ShowAndReturn(ByVal dmId As Integer, ByRef dmName As String) As DialogResult
        Dim sdr As DialogResult
        Try
            m_oDmRepository = New DmRepository(gModule.g_newConnState, "")
            If Not m_oDmRepository.GetOne(dmId) Then
                ErrorControl.EchoError(m_oDmRepository)
                ' DialogResult is an enum, so Nothing here comes back as DialogResult.None (0),
                ' which lets callers tell a failed load from Cancel.
                Return Nothing
            End If
            sdr = ShowDialog()
            If sdr = Windows.Forms.DialogResult.OK Then
                ' Read after the OK handler's Save, so this is the name as saved.
                dmName = m_oDmRepository.name
            End If
            Return sdr
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        Return sdr
    End Function

    ''' <summary>
    ''' The password box is filled with the decrypted value, which the OK handler later compares
    ''' against to decide whether to re-encrypt.
    ''' </summary>
    Private Sub frmDm_DMProp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            With m_oDmRepository
                txtDMName.Text = .name
                txtDMDesc.Text = .desc
                txtDMServer.Text = .server
                txtDMPort.Text = CStr(.port)
                txtWinUser.Text = .WinUser
                txtWinUserPwd.Text = .WinUserPwdDecrypted
                txtDMDir.Text = .phyPath

                ' A historyPart of 0 means all history is kept, so the record-count box stays
                ' disabled and empty.
                If .historyPart = 0 Then
                    rdoDMHistoryAll.Checked = True
                    txtDMHistoryRecords.Enabled = False
                Else
                    rdoDMHistoryPart.Checked = True
                    txtDMHistoryRecords.Text = CStr(.historyRecords)
                End If

                chkDMClearTempFile.Checked = .clearTempFile
                ' A failure to read file info is reported, but loading goes on and the space and
                ' count boxes stay blank.
                If .GetFilesInfo(0) Then
                    txtSpace.Text = .fileSize
                    txtFileNum.Text = CStr(.fileNum)
                Else
                    ErrorControl.EchoError(m_oDmRepository)
                End If
            End With
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

        '不能让用户修改
        txtDMDir.Enabled = False
        txtSpace.Enabled = False
        txtFileNum.Enabled = False
        ' Filling the text boxes above fired their TextChanged handlers, which enabled OK;
        ' disabling it last keeps OK off until the user really edits something.
        btnOK.Enabled = False
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            ' Reloads the record from storage so that fields the user did not change keep their
            ' stored values.
            m_oDmRepository.GetOne(m_oDmRepository.repositoryId)
            If Not ValidInput() Then
                Exit Sub
            End If

            ' Because comparison is case-insensitive, a change of case only (for example "Repo" to
            ' "REPO") is not seen as a rename and is not saved.
            If m_oDmRepository.name <> txtDMName.Text Then
                Dim oldName As String = m_oDmRepository.name
                m_oDmRepository.name = txtDMName.Text
                If Not m_oDmRepository.CheckNameIsUnique() Then
                    ' With ErrNumber 0, a False result means the name is already taken; a nonzero
                    ' ErrNumber means the check itself failed.
                    If m_oDmRepository.ErrNumber <> 0 Then
                        ErrorControl.EchoError(m_oDmRepository)
                        If m_oDmRepository.ErrNumber = 10003 Then
                            ' Only for error number 10003 is the old name put back on the object;
                            ' the dialog stays open either way.
                            m_oDmRepository.name = oldName
                        End If
                        Exit Sub
                    Else
                        ErrorControl.EchoMsg(ResourceControl.LoadResString("4018", "4007"))
                        txtDMName.Focus()
                        Exit Sub
                    End If
                End If
            End If

            If m_oDmRepository.desc <> txtDMDesc.Text Then
                m_oDmRepository.desc = txtDMDesc.Text
            End If
            If m_oDmRepository.server <> txtDMServer.Text Then
                m_oDmRepository.server = txtDMServer.Text
            End If
            ' ValidInput_Port has already ensured a number from 1 to 32767, so CInt cannot fail
            ' here.
            If CStr(m_oDmRepository.port) <> txtDMPort.Text Then
                m_oDmRepository.port = CInt(txtDMPort.Text)
            End If

            m_oDmRepository.WinUser = txtWinUser.Text
            ' The password is re-encrypted only when the box differs from the stored decrypted
            ' value, so leaving it untouched keeps the stored ciphertext.
            If txtWinUserPwd.Text <> m_oDmRepository.WinUserPwdDecrypted Then
                m_oDmRepository.WinUserPwd = GetEncrpytWinUserPwd()
            End If

            ' IIf returns Object, hence CInt; 0 means keep all history and 1 means keep part of
            ' it.
            Dim historyPart As Integer = CInt(IIf(rdoDMHistoryAll.Checked, 0, 1))
            m_oDmRepository.historyPart = historyPart
            If historyPart <> 0 Then
                ' The count is written only in partial mode; the key filter allows at most 5
                ' digits (99999), which fits an Integer.
                m_oDmRepository.historyRecords = Integer.Parse(txtDMHistoryRecords.Text)
            End If

            m_oDmRepository.clearTempFile = chkDMClearTempFile.Checked
            ' On a failed save the dialog stays open with the user's input intact.
            If Not m_oDmRepository.Save() Then
                ErrorControl.EchoError(m_oDmRepository)
                Exit Sub
            End If
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Nothing is saved, and ShowAndReturn leaves dmName unchanged.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order; the first failure shows its message, focuses that field and
    ''' returns False.
    ''' </summary>
    Private Function ValidInput() As Boolean
        If txtDMName.Text = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString("4019", "4007"))
            txtDMName.Focus()
            Return False
        End If
        If Not modDM.IsValidFolder(txtDMName.Text) Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString("4020", "4007"))
            txtDMName.Focus()
            Return False
        End If
        If Trim(txtDMName.Text).Length > 255 Then
            ErrorControl.EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString("4021", "4007"), 255))
            txtDMName.Focus()
            Return False
        End If
        If Trim(txtDMDesc.Text).Length > 499 Then
            ErrorControl.EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString("4022", "4008"), 500 - 1))
            txtDMDesc.Focus()
            Return False
        End If
        If txtDMServer.Text = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString("4023", "4013"))
            txtDMServer.Focus()
            Return False
        End If
        If rdoDMHistoryPart.Checked AndAlso txtDMHistoryRecords.Text = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString("4025", "4012"))
            txtDMHistoryRecords.Focus()
            Return False
        End If

        If Not ValidInput_Port() Then
            Return False
        End If
        Return True
    End Function

    Private Function ValidInput_Port() As Boolean
        If txtDMPort.Text = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString("4026", "4014"))
            txtDMPort.Focus()
            Return False
        End If
        If Not IsNumeric(txtDMPort.Text) Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString("4027", "4014"))
            txtDMPort.Focus()
            Return False
        End If
        ' And does not short-circuit, so both conversions run; "65535", for example, fails because
        ' only 1 to 32767 is accepted.
        If Not (0 < CLng(txtDMPort.Text) And CLng(txtDMPort.Text) < 32768) Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString("4028", "4014"))
            txtDMPort.Focus()
            Return False
        End If
        Return True
    End Function

    Private Sub txtDMName_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtDMName.KeyPress
        ' Any key but backspace is turned into a null character once the text is longer than 255;
        ' the trimmed length is checked again in ValidInput.
        If txtDMName.Text.Length > 255 And e.KeyChar <> Chr(8) Then
            e.KeyChar = Convert.ToChar(0)
        End If
    End Sub

    Private Sub txtDMName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDMName.TextChanged
        ' This handler and the other TextChanged and CheckedChanged handlers mark the form as
        ' edited by enabling OK.
        btnOK.Enabled = True
    End Sub

    Private Sub txtDMDesc_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtDMDesc.KeyPress
        If txtDMDesc.Text.Length > 499 And e.KeyChar <> Chr(8) Then
            e.KeyChar = Convert.ToChar(0)
        End If
    End Sub

    Private Sub txtDMDesc_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDMDesc.TextChanged
        btnOK.Enabled = True
    End Sub

    Private Sub txtDMPort_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtDMPort.KeyPress
        ' A char passes IsNumeric only if it is a digit; typing stops after 6 characters, and the
        ' range check catches values that are too large.
        If (Not IsNumeric(e.KeyChar) Or txtDMPort.Text.Length > 5) And e.KeyChar <> Chr(8) Then
            e.KeyChar = Convert.ToChar(0)
            Exit Sub
        End If
    End Sub

    Private Sub txtDMServer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDMServer.TextChanged
        btnOK.Enabled = True
    End Sub

    Private Sub txtDMPort_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDMPort.TextChanged
        btnOK.Enabled = True
    End Sub

    Private Sub txtWinUser_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtWinUser.TextChanged
        btnOK.Enabled = True
    End Sub

    Private Sub txtWinUserPwd_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtWinUserPwd.TextChanged
        btnOK.Enabled = True
    End Sub

    Private Function GetEncrpytWinUserPwd() As String
        ' The password is trimmed before encryption, so leading and trailing spaces are not
        ' stored.
        Return DmRepository.EncrpytWinUserPwd(Trim(txtWinUserPwd.Text))
    End Function

    ''' <summary>
    ''' Both radio buttons share this handler and clear each other by hand; choosing partial history
    ''' focuses the count box when it is empty.
    ''' </summary>
    Private Sub rdoDMHistory_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoDMHistoryPart.Click, rdoDMHistoryAll.Click
        If sender Is rdoDMHistoryPart Then
            rdoDMHistoryAll.Checked = False
            txtDMHistoryRecords.Enabled = True
            If String.IsNullOrEmpty(txtDMHistoryRecords.Text) Then
                txtDMHistoryRecords.Focus()
            End If
        Else
            rdoDMHistoryPart.Checked = False
            txtDMHistoryRecords.Enabled = False
        End If
        btnOK.Enabled = True
    End Sub

    Private Sub txtDMHistoryRecords_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDMHistoryRecords.TextChanged
        btnOK.Enabled = True
    End Sub

    Private Sub txtDMHistoryRecords_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtDMHistoryRecords.KeyPress
        ' Same filter as the port box, but with a limit of 5 characters.
        If (Not IsNumeric(e.KeyChar) Or txtDMHistoryRecords.Text.Length > 4) And e.KeyChar <> Chr(8) Then
            e.KeyChar = Convert.ToChar(0)
            Exit Sub
        End If
    End Sub

    Private Sub chkDMClearTempFile_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDMClearTempFile.CheckedChanged
        btnOK.Enabled = True
    End Sub

End Class
