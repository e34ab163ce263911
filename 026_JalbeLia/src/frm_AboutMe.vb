''' <summary>
''' The add-in's About box (ConnectBase.ShowAbout): its name and version, or the version the caller hands in.
''' </summary>
Friend Class frm_AboutMe
    Inherits Form

    Private ReadOnly lblVersion As New Label With {.AutoSize = True, .Location = New Point(16, 16)}
    Private ReadOnly btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(16, 48)}

    Public Sub New()
        Text = My.Application.Info.Title
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        AcceptButton = btnOk
        Controls.Add(lblVersion)
        Controls.Add(btnOk)
    End Sub

    Friend Sub ShowAndReturn(ByRef strVersion As String, ByRef iVersionNum As Integer, ByRef getLatestVer As Boolean, ByRef onlySpecWiResult As Integer)
        lblVersion.Text = My.Application.Info.Title & " " & If(String.IsNullOrEmpty(strVersion), My.Application.Info.Version.ToString(), strVersion)
        ShowDialog()
    End Sub
End Class
