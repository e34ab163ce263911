Imports System.IO

''' <summary>
''' The local side: the subfolders and files of CurrentWorkPath ("..": one level up; double-click
''' or Enter in the path box opens a folder). "上传" and dragging items out hand the selected
''' items to the server side (CheckedUpLoadOperation); downloads that the server side starts land
''' in this folder, which is shown again as each one ends.
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Class LocalExplorer
    Inherits UserControl

    Public Event CheckedUpLoadOperation(ByVal sender As Object, ByVal e As DragEventArgs)
    Public Event GiveThisTaskState(ByVal index As Integer, ByRef state As ClESNfs.ClCLSS)
    Public Event WorkPathChange(ByVal CurrentWorkPath As String)
    Public Event SearchStatusChange(ByVal state As CheckState)

    Public RemoteCurrentWorkPath As String = ""
    Public SystemAtSearchState As Boolean
    Friend WithEvents PathBox As New TextBox With {.Dock = DockStyle.Top}
    Friend WithEvents FileList As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
    Friend WithEvents UploadMenu As New ToolStripMenuItem("上传")
    Private WithEvents TaskTimer As New Timer With {.Interval = 500}
    Private m_tasks As New Dictionary(Of Integer, Boolean)
    Private m_path As String = ""
    Private m_searchStatus As CheckState
    Private m_stopSearch As Boolean
    Private m_OperationRecordFrm As OperationRecord

    Public Sub New()
        FileList.Columns.Add("名称", 200)
        FileList.Columns.Add("大小", 80)
        FileList.Columns.Add("修改时间", 130)
        FileList.ContextMenuStrip = New ContextMenuStrip()
        FileList.ContextMenuStrip.Items.Add(UploadMenu)
        Controls.Add(FileList)
        Controls.Add(PathBox)
        CurrentWorkPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    End Sub

    Public Property CurrentWorkPath() As String
        Get
            Return m_path
        End Get
        Set(ByVal value As String)
            If Not Directory.Exists(value) Then Exit Property
            m_path = Path.GetFullPath(value)
            PathBox.Text = m_path
            FileList.Items.Clear()
            If Directory.GetParent(m_path) IsNot Nothing Then FileList.Items.Add(New ListViewItem("..") With {.Tag = Directory.GetParent(m_path).FullName})
            For Each d As DirectoryInfo In New DirectoryInfo(m_path).GetDirectories().OrderBy(Function(x) x.Name)
                AddItem(d)
            Next
            For Each f As FileInfo In New DirectoryInfo(m_path).GetFiles().OrderBy(Function(x) x.Name)
                AddItem(f)
            Next
            RaiseEvent WorkPathChange(m_path)
        End Set
    End Property

    Private Sub AddItem(ByVal info As FileSystemInfo)
        Dim item As ListViewItem = FileList.Items.Add(info.Name)
        item.SubItems.Add(If(TypeOf info Is FileInfo, GetFormatFileSize(CType(info, FileInfo).Length), ""))
        item.SubItems.Add(info.LastWriteTime.ToString())
        item.Tag = info.FullName
    End Sub

    Public WriteOnly Property SetOperationRecordFrm() As OperationRecord
        Set(ByVal value As OperationRecord)
            m_OperationRecordFrm = value
        End Set
    End Property

    Public Property SearchStatus() As CheckState
        Get
            Return m_searchStatus
        End Get
        Set(ByVal value As CheckState)
            If value = m_searchStatus Then Exit Property
            m_searchStatus = value
            RaiseEvent SearchStatusChange(value)
        End Set
    End Property

    Private Sub PathBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles PathBox.KeyDown
        If e.KeyCode = Keys.Enter Then CurrentWorkPath = PathBox.Text
    End Sub

    Private Sub FileList_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles FileList.DoubleClick
        If FileList.SelectedItems.Count > 0 Then CurrentWorkPath = CStr(FileList.SelectedItems(0).Tag)
    End Sub

    Private Function SelectedData() As DataObject
        Dim paths As String() = (From item As ListViewItem In FileList.SelectedItems Where item.Text <> ".." Select CStr(item.Tag)).ToArray()
        Return New DataObject(DataFormats.FileDrop, paths)
    End Function

    Private Sub UploadMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UploadMenu.Click
        RaiseEvent CheckedUpLoadOperation(Me, New DragEventArgs(SelectedData(), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    Private Sub FileList_ItemDrag(ByVal sender As Object, ByVal e As ItemDragEventArgs) Handles FileList.ItemDrag
        DoDragDrop(SelectedData(), DragDropEffects.Copy)
    End Sub

    ''' <summary>Whether the server side must not download name here (True): there is no folder, or the user keeps an existing file.</summary>
    Public Function FindNewDownLoadTask(ByVal path As String, ByVal name As String, ByVal type As Integer, ByVal length As Long) As Boolean
        If m_path = "" Then Return True
        If File.Exists(IO.Path.Combine(m_path, name)) Then
            Return MsgBox(name & " 已存在，是否覆盖？", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes
        End If
        Return False
    End Function

    ''' <summary>Watches the download at index; when it ends the folder is shown again, and the file opened if asked.</summary>
    Public Sub HasAnNewDownLoadTask(ByVal index As Integer, ByVal Task_OpenFile As Boolean)
        m_tasks(index) = Task_OpenFile
        TaskTimer.Start()
    End Sub

    Private Sub TaskTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TaskTimer.Tick
        For Each index As Integer In m_tasks.Keys.ToArray()
            Dim state As ClESNfs.ClCLSS = Nothing
            RaiseEvent GiveThisTaskState(index, state)
            If state Is Nothing OrElse state.ErrNumber <> 0 OrElse state.percent >= 100 Then
                If state IsNot Nothing AndAlso m_tasks(index) AndAlso state.ErrNumber = 0 Then Process.Start(state.local_path)
                m_tasks.Remove(index)
                CurrentWorkPath = m_path
            End If
        Next
        If m_tasks.Count = 0 Then TaskTimer.Stop()
    End Sub

    ''' <summary>Lists the files and folders under range (this folder when range is no folder) whose name holds match.</summary>
    Public Sub StartSearch(ByVal range As String, ByVal match As String, ByVal mode As Integer, ByVal subFolders As Boolean, ByVal caseSensitive As Boolean)
        Dim root As String = If(Directory.Exists(range), range, m_path)
        m_stopSearch = False
        FileList.Items.Clear()
        For Each entry As String In Directory.EnumerateFileSystemEntries(root, "*", If(subFolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
            If m_stopSearch Then Exit For
            If Path.GetFileName(entry).IndexOf(match, If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) >= 0 Then
                AddItem(If(Directory.Exists(entry), CType(New DirectoryInfo(entry), FileSystemInfo), New FileInfo(entry)))
                Application.DoEvents()
            End If
        Next
    End Sub

    Public Sub StopSearch()
        m_stopSearch = True
    End Sub

End Class
