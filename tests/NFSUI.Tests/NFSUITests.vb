Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports NFS_UI
Imports Xunit

''' <summary>
''' The control in a host window, logged in to the file-server stand-in, whose files live in a
''' fresh folder (ESNFS_ROOT): the shared folder "share" is D:\share on the server.
''' </summary>
Public Class NFSUITests

    Private Shared Function Names(ByVal list As ListView) As String()
        Return (From item As ListViewItem In list.Items Select item.Text).ToArray()
    End Function

    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(20)
        While Not done() AndAlso Now < until
            Application.DoEvents()
            Thread.Sleep(50)
        End While
        Assert.True(done())
    End Sub

    ''' <summary>The control in a shown host window, with the shared folder listed on both sides.</summary>
    Private Shared Function Open(ByVal host As Form, ByRef root As String) As NFS_UI.NFSUI
        root = Path.Combine(Path.GetTempPath(), "nfs_" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("ESNFS_ROOT", Path.Combine(root, "server"))
        Directory.CreateDirectory(Path.Combine(root, "server", "D", "share", "docs"))
        File.WriteAllText(Path.Combine(root, "server", "D", "share", "hello.txt"), "from the server")
        Directory.CreateDirectory(Path.Combine(root, "local"))
        File.WriteAllText(Path.Combine(root, "local", "upload.txt"), "from this machine")
        Dim ui As New NFS_UI.NFSUI()
        host.Controls.Add(ui)
        host.Show()
        ui.LogIn("localhost", 9100, "", "", "system", "", "system")
        ui.ServerListXML = "<folders><folder name=""share"" server=""localhost"" port=""9100"" winUser="""" winUserPwd="""" path=""D:\share""/></folders>"
        ui.LocalExplorer1.CurrentWorkPath = Path.Combine(root, "local")
        ui.RemoteExplorer1.CurrentWorkPath = "share|"
        Return ui
    End Function

    <Fact>
    Public Sub ListsBothSidesAndUploadsAndDownloadsAFile()
        Dim root As String = Nothing
        Using host As New Form()
            Dim ui As NFS_UI.NFSUI = Open(host, root)
            Assert.Equal({"..", "upload.txt"}, Names(ui.LocalExplorer1.FileList))
            Assert.Equal({"..", "docs", "hello.txt"}, Names(ui.RemoteExplorer1.FileList))

            ui.LocalExplorer1.FileList.Items(1).Selected = True
            ui.LocalExplorer1.UploadMenu.PerformClick()
            WaitFor(Function() Names(ui.RemoteExplorer1.FileList).Contains("upload.txt") AndAlso ui.OperationRecordXML.Contains("上传文件"))
            Assert.Equal("from this machine", File.ReadAllText(Path.Combine(root, "server", "D", "share", "upload.txt")))

            ui.RemoteExplorer1.FileList.Items(2).Selected = True
            ui.RemoteExplorer1.DownloadMenu.PerformClick()
            WaitFor(Function() Names(ui.LocalExplorer1.FileList).Contains("hello.txt") AndAlso ui.OperationRecordXML.Contains("下载文件"))
            Assert.Equal("from the server", File.ReadAllText(Path.Combine(root, "local", "hello.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub FailedUploadIsLoggedAndGoesOnFromItsPanel()
        Dim root As String = Nothing
        Using host As New Form()
            Dim ui As NFS_UI.NFSUI = Open(host, root)
            Dim target As String = Path.Combine(root, "server", "D", "share", "upload.txt")
            Directory.CreateDirectory(target)
            ui.LocalExplorer1.FileList.Items(1).Selected = True
            ui.LocalExplorer1.UploadMenu.PerformClick()
            ui.ToolStripMenuItem1.PerformClick()
            Dim history As NFS_UI.OperationRecord = CType(Application.OpenForms.Cast(Of Form)().Last(Function(f) TypeOf f Is NFS_UI.OperationRecord), NFS_UI.OperationRecord)
            Dim panel As NFS_UI.FileLoadPromptFrm = CType(history.UploadList.Controls(0), NFS_UI.FileLoadPromptFrm)
            WaitFor(Function() panel.Pause.Enabled)
            Assert.Equal(Color.Red, history.LogList.Items(0).ForeColor)

            Directory.Delete(target)
            panel.Pause.PerformClick()
            WaitFor(Function() File.Exists(target) AndAlso history.LogList.Items.Count = 2 AndAlso history.LogList.Items(0).SubItems(3).Text = "完成")
            Assert.Equal("from this machine", File.ReadAllText(target))
            history.Hide()
        End Using
    End Sub

    <Fact>
    Public Sub ListMenusBringTheShownLogWindowForward()
        Dim root As String = Nothing
        Using host As New Form()
            Dim ui As NFS_UI.NFSUI = Open(host, root)
            ui.查看日志ToolStripMenuItem.PerformClick()
            Dim history As NFS_UI.OperationRecord = Application.OpenForms.OfType(Of NFS_UI.OperationRecord)().Last()
            ui.上传列表ToolStripMenuItem.PerformClick()
            ui.下载列表ToolStripMenuItem.PerformClick()
            ui.日志ToolStripMenuItem.PerformClick()
            Assert.True(history.Visible)
            history.Hide()
        End Using
    End Sub

End Class
