''' <summary>Asks for one text (PubSelectFunc.InputText, frmDgn_View's new table name): the caller's prompt and title, the
''' text it proposes; a text among the comma-separated existing ones is refused, a password is masked, and noCancel
''' leaves OK the only way out.</summary>
Public Class FrmPubInput
    Inherits BaseDialogForm

    Friend ReadOnly txtInput As New TextBox With {.Name = "txtInput", .Dock = DockStyle.Top}
    Private ReadOnly lblPrompt As New Label With {.Name = "lblPrompt", .Dock = DockStyle.Top, .AutoSize = False, .Height = 36}
    Private WithEvents cmdOk As New Button With {.Name = "cmdOk", .Text = "OK"}
    Private ReadOnly cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
    Private m_sExists As String = ""

    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({cmdCancel, cmdOk})
        Controls.AddRange({txtInput, lblPrompt, buttons})
        AcceptButton = cmdOk
        CancelButton = cmdCancel
        Size = New Size(380, 150)
        StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>content is the entered text, trimmed, on OK only.</summary>
    Public Overloads Function ShowAndReturn(ByVal prompt As String, ByVal title As String, ByRef content As String, Optional ByVal exists As String = "",
                                            Optional ByVal isPwd As Boolean = False, Optional ByVal noCancel As Boolean = False) As DialogResult
        lblPrompt.Text = prompt
        Text = title
        txtInput.Text = content
        txtInput.UseSystemPasswordChar = isPwd
        cmdCancel.Visible = Not noCancel
        ControlBox = Not noCancel
        m_sExists = exists
        If ShowDialog() = DialogResult.OK Then content = txtInput.Text.Trim()
        Return DialogResult
    End Function

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        If m_sExists.Split(","c).Contains(txtInput.Text.Trim(), StringComparer.OrdinalIgnoreCase) Then
            EchoError(-1, txtInput.Text.Trim(), Text, True, 0)
            Exit Sub
        End If
        DialogResult = DialogResult.OK
    End Sub
End Class
