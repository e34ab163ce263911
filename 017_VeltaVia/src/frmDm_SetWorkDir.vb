' Shows a dialog where the user views and changes a working directory. The caller passes the
' current path to ShowAndReturn, and the Load handler copies it into the text box. The browse
' button can replace that text with a folder picked in a folder browser. OK closes the dialog only
' when the text is non-empty, names an existing directory and g_oDmsetting.SetWorkDir accepts it.
Option Compare Text

Imports Ocx11

Public Class frmDm_SetWorkDir

  Private m_sWorkDir As String = ""
  Private m_sLocPath As String = ""

  ' 功能:显示,设置工作目录 
  Public Function ShowAndReturn(ByRef workDir As String) As DialogResult
    Try
      ' This must be set before ShowDialog because the Load handler reads it into the text box.
      m_sWorkDir = workDir
      ShowAndReturn = Me.ShowDialog()
      If ShowAndReturn = DialogResult.OK Then
        ' On Cancel, or if the dialog is closed another way, workDir keeps the caller's value.
        workDir = Me.txtWorkDir.Text
      End If
    Catch ex As Exception
      EchoError(-1, ex.Message, ex.Source, True, 0)
    End Try
  End Function

  Private Sub frmDm_SetWorkDir_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Me.txtWorkDir.Text = m_sWorkDir
  End Sub

  Private Sub btnSelWorkDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelWorkDir.Click
    Try
      m_sLocPath = Me.txtWorkDir.Text
      SelPath()
      Me.txtWorkDir.Text = m_sLocPath
    Catch ex As Exception
      EchoError(-1, ex.Message, ex.Source, True, 0)
    End Try
  End Sub

  Private Sub SelPath()
    Dim pFolderBrowser As New ESFolderBrowserDialog
    ' An empty box opens the browser with no start folder. If the picker is cancelled, m_sLocPath
    ' keeps the typed text, so the box is left unchanged.
    If m_sLocPath = "" Then
      pFolderBrowser.DirectoryPath = ""
    Else
      pFolderBrowser.DirectoryPath = Me.txtWorkDir.Text
    End If

    ' 测试是否成功拾取
    If pFolderBrowser.ShowDialog(Me) = DialogResult.OK Then
      m_sLocPath = pFolderBrowser.DirectoryPath
    End If

    pFolderBrowser = Nothing
  End Sub

  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
    Try
      If Not ValidInput() Then Exit Sub

      ' This runs after ValidInput, so an empty path shows the need-work-dir message rather than
      ' this one.
      If Not System.IO.Directory.Exists(txtWorkDir.Text) Then
        EchoMsg(ResourceControl.LoadResString(StringTable.IDS_SelectedInvalidFile))
        txtWorkDir.Focus()
        Exit Sub
      End If

      ' If the setting is rejected, the dialog stays open so the user can pick another path.
      If Not g_oDmsetting.SetWorkDir(Me.txtWorkDir.Text) Then
        EchoError(g_oDmsetting)
        Exit Sub
      End If

      m_sWorkDir = Me.txtWorkDir.Text
      DialogResult = DialogResult.OK
      Close()

    Catch ex As Exception
      EchoError(-1, ex.Message, ex.Source, True, 0)
    End Try
  End Sub

  Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
    DialogResult = Windows.Forms.DialogResult.Cancel
    Me.Close()
  End Sub

  Private Function ValidInput() As Boolean
    If txtWorkDir.Text = "" Then
      EchoMsg(ResourceControl.LoadResString(StringTable.IDS_NeedWorkDir))
      txtWorkDir.Focus()
      Return False
    End If
    Return True
  End Function

End Class
