Imports System.IO
Imports System.Linq

Public Class FolderDialogTests
    ''' <summary>
    ''' The shell's COM picker can't be created here, so the dialog's own fallback, the folder
    ''' browser, opens; a timer walks its tree down to a sub-folder of the temp folder, selects it
    ''' and presses OK.
    ''' </summary>
    <Fact>
    Public Sub ChoosesFolder()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ocx11_folder", "picked")
        Directory.CreateDirectory(dir)
        Dim dlg As New ESFolderBrowserDialog()
        dlg.DirectoryPath = Path.GetTempPath()
        AnswerModal(Sub(f)
                        Dim tree As TreeView = f.Controls.OfType(Of TreeView)().Single()
                        Dim segs() As String = dir.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
                        ' Desktop > My Computer > the drive holding the first folder of the path.
                        tree.Nodes(0).Expand()
                        Dim drives As TreeNode = tree.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "My Computer")
                        drives.Expand()
                        Dim node As TreeNode = drives.Nodes.Cast(Of TreeNode)().First(Function(d) Child(d, segs(0)) IsNot Nothing)
                        For Each seg As String In segs
                            node = Child(node, seg)
                        Next
                        tree.SelectedNode = node
                        f.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                    End Sub)
        Assert.Equal(DialogResult.OK, dlg.ShowDialog(Nothing))
        Assert.Equal(dir, dlg.DirectoryPath.TrimEnd("/"c))
    End Sub

    Private Shared Function Child(node As TreeNode, text As String) As TreeNode
        node.Expand()
        Return node.Nodes.Cast(Of TreeNode)().FirstOrDefault(Function(n) n.Text = text)
    End Function
End Class
