''' <summary>Asks for one text (frmDgn_View's new table name): the caller's title and prompt, the text it proposes.</summary>
Public Class FrmPubInput
    Inherits BaseDialogForm

    Friend ReadOnly txtInput As New TextBox With {.Name = "txtInput", .Dock = DockStyle.Top}
    Private ReadOnly lblPrompt As New Label With {.Name = "lblPrompt", .Dock = DockStyle.Top, .AutoSize = False, .Height = 36}
    Private ReadOnly cmdOk As New Button With {.Name = "cmdOk", .Text = "OK", .DialogResult = DialogResult.OK}
    Private ReadOnly cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({cmdCancel, cmdOk})
        Controls.AddRange({txtInput, lblPrompt, buttons})
        AcceptButton = cmdOk
        CancelButton = cmdCancel
        Size = New Size(380, 150)
        StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>value is the entered text, trimmed, on OK only.</summary>
    Public Overloads Function ShowAndReturn(ByVal title As String, ByVal prompt As String, ByRef value As String) As DialogResult
        Text = title
        lblPrompt.Text = prompt
        txtInput.Text = value
        If ShowDialog() = DialogResult.OK Then value = txtInput.Text.Trim()
        Return DialogResult
    End Function
End Class
