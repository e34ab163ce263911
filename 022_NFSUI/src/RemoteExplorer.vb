Imports System.IO
Imports System.Xml
Imports ClESNfs.ClEsData

''' <summary>
''' The server side: the shared folders of the server list (ServerListXML), and in each the
''' subfolders and files of CurrentWorkPath, written "name|\sub\folder" ("..": one level up).
''' Files handed in (AcceptorUpLoadOperation, or dropped here) are uploaded into this folder;
''' "下载" and double-click download the selected items into the local side's folder. Each
''' transfer runs in the background and is reported by AfterUpLoadTask/AfterDownLoadTask.
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Class RemoteExplorer
    Inherits UserControl

    Public Event AfterUpLoadTask(ByVal index As Integer)
    Public Event AfterDownLoadTask(ByVal index As Integer, ByVal Task_OpenFile As Boolean)
    Public Event BeforeDownLoadTask(ByVal path As String, ByVal name As String, ByVal type As Integer, ByVal length As Long, ByRef cancel As Boolean)
    Public Event LoadStateTick()
    Public Event WorkPathChange(ByVal CurrentWorkPath As String)
    Public Event SearchStatusChange(ByVal value As CheckState)

    Public m_NFS_Manager As New ClESNfs.NFS_Cmd
    Public LocalCurrentWorkPath As String = ""
    Public SystemAtSearchState As Boolean
    Public WithEvents SearchPath As New TextBox With {.Dock = DockStyle.Top}
    Friend WithEvents FileList As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .AllowDrop = True}
    Friend WithEvents DownloadMenu As New ToolStripMenuItem("下载")
    Private WithEvents TaskTimer As New Timer With {.Interval = 500}
    Private WithEvents m_EventSource As EventSrc
    Private m_servers As New List(Of ServerObjectInfo)
    Private m_server As ServerObjectInfo
    Private m_rel As String = ""
    Private m_tasks As New List(Of Integer)
    Private m_searchStatus As CheckState
    Private m_stopSearch As Boolean
    Private m_OperationRecordFrm As OperationRecord

    Public Sub New()
        FileList.Columns.Add("名称", 200)
        FileList.Columns.Add("大小", 80)
        FileList.Columns.Add("修改时间", 130)
        FileList.ContextMenuStrip = New ContextMenuStrip()
        FileList.ContextMenuStrip.Items.Add(DownloadMenu)
        Controls.Add(FileList)
        Controls.Add(SearchPath)
    End Sub

    Public Sub LogIn(ByVal LoginServer As String, ByVal port As Short, ByVal proxyInfo As String, ByVal sessionId As String, ByVal user As String, ByVal pwd As String, ByVal userName As String)
        If Not m_NFS_Manager.LogIn(LoginServer, port, proxyInfo, sessionId, user, pwd) Then MsgBox(m_NFS_Manager.ErrDesc)
    End Sub

    ''' <summary>The shared folders: &lt;folders&gt;&lt;folder name server port winUser winUserPwd path/&gt;&lt;/folders&gt;.</summary>
    Public WriteOnly Property ServerListXML() As String
        Set(ByVal srvList As String)
            Dim doc As New XmlDocument()
            doc.LoadXml(srvList)
            m_servers.Clear()
            For Each e As XmlElement In doc.SelectNodes("folders/folder")
                m_servers.Add(New ServerObjectInfo With {.name = e.GetAttribute("name"), .server = e.GetAttribute("server"), .port = Val(e.GetAttribute("port")),
                              .winUser = e.GetAttribute("winUser"), .winUserPwd = e.GetAttribute("winUserPwd"), .path = e.GetAttribute("path")})
            Next
            CurrentWorkPath = ""
        End Set
    End Property

    Public Function GetServerList() As List(Of ServerObjectInfo)
        Return m_servers
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As ClESNfs.ClCLSS
        Get
            Return m_NFS_Manager.GetLoadState(index)
        End Get
    End Property

    ''' <summary>"name|\sub" of the folder shown; "" shows the shared folders.</summary>
    Public Property CurrentWorkPath() As String
        Get
            Return If(m_server Is Nothing, "", m_server.name & "|" & m_rel)
        End Get
        Set(ByVal value As String)
            Dim bar As Integer = value.IndexOf("|")
            Dim server As ServerObjectInfo = m_servers.Find(Function(s) s.name = If(bar < 0, value, value.Substring(0, bar)))
            Dim rel As String = If(bar < 0, "", value.Substring(bar + 1))
            Dim list As New List(Of XmlElement)
            If server IsNot Nothing Then
                For Each xml As String In {ListEntries(server, rel, True), ListEntries(server, rel, False)}
                    If xml = "" Then MsgBox(m_NFS_Manager.ErrDesc) : Exit Property
                    Dim doc As New XmlDocument()
                    doc.LoadXml(xml)
                    list.AddRange(doc.DocumentElement.ChildNodes.Cast(Of XmlElement)())
                Next
            End If
            m_server = server
            m_rel = rel
            SearchPath.Text = CurrentWorkPath
            FileList.Items.Clear()
            If server Is Nothing Then
                For Each s As ServerObjectInfo In m_servers
                    FileList.Items.Add(New ListViewItem(s.name) With {.Tag = s.name})
                Next
            Else
                Dim up As Integer = rel.TrimEnd("\"c, "/"c).LastIndexOfAny({"\"c, "/"c})
                FileList.Items.Add(New ListViewItem("..") With {.Tag = If(rel = "", "", server.name & "|" & If(up < 0, "", rel.Substring(0, up)))})
                For Each e As XmlElement In list
                    AddItem(e)
                Next
            End If
            RaiseEvent WorkPathChange(CurrentWorkPath)
        End Set
    End Property

    Private Function ListEntries(ByVal s As ServerObjectInfo, ByVal rel As String, ByVal folders As Boolean) As String
        If folders Then Return m_NFS_Manager.Dir(s.server, s.port, s.winUser, s.winUserPwd, s.path & rel)
        Return m_NFS_Manager.ListFile(s.server, s.port, s.winUser, s.winUserPwd, s.path & rel)
    End Function

    ''' <summary>One listed entry; its Tag is the entry's element (name, path, type 0 folder / 1 file, size, mtime).</summary>
    Private Sub AddItem(ByVal e As XmlElement)
        Dim item As ListViewItem = FileList.Items.Add(e.GetAttribute("name"))
        item.SubItems.Add(If(e.GetAttribute("type") = "0", "", GetFormatFileSize(Val(e.GetAttribute("size")))))
        item.SubItems.Add(Date.FromOADate(Val(e.GetAttribute("mtime"))).ToString())
        item.Tag = e
    End Sub

    Public WriteOnly Property SetOperationRecordFrm() As OperationRecord
        Set(ByVal value As OperationRecord)
            m_OperationRecordFrm = value
        End Set
    End Property

    Public Sub SetEventSource(ByVal EventSource As EventSrc)
        m_EventSource = EventSource
    End Sub

    ''' <summary>The operation log as &lt;records&gt;&lt;record time operation detail result/&gt;&lt;/records&gt;.</summary>
    Public Function OperationRecordXML() As String
        Dim doc As New XmlDocument()
        doc.AppendChild(doc.CreateElement("records"))
        If m_OperationRecordFrm IsNot Nothing Then
            For Each item As ListViewItem In m_OperationRecordFrm.LogList.Items
                Dim e As XmlElement = doc.CreateElement("record")
                e.SetAttribute("time", item.SubItems(0).Text)
                e.SetAttribute("operation", item.SubItems(1).Text)
                e.SetAttribute("detail", item.SubItems(2).Text)
                e.SetAttribute("result", item.SubItems(3).Text)
                doc.DocumentElement.AppendChild(e)
            Next
        End If
        Return doc.OuterXml
    End Function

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

    Private Sub SearchPath_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles SearchPath.KeyDown
        If e.KeyCode = Keys.Enter Then CurrentWorkPath = SearchPath.Text
    End Sub

    Private Sub FileList_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles FileList.DoubleClick
        If FileList.SelectedItems.Count = 0 Then Exit Sub
        Dim entry As XmlElement = TryCast(FileList.SelectedItems(0).Tag, XmlElement)
        If entry Is Nothing Then
            CurrentWorkPath = CStr(FileList.SelectedItems(0).Tag)
        ElseIf entry.GetAttribute("type") = "0" Then
            CurrentWorkPath = m_server.name & "|" & entry.GetAttribute("path").Substring(m_server.path.Length)
        Else
            DownloadSelected(True)
        End If
    End Sub

    Private Sub DownloadMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DownloadMenu.Click
        DownloadSelected(False)
    End Sub

    ''' <summary>Downloads the selected entries into LocalCurrentWorkPath, unless the local side refuses one.</summary>
    Private Sub DownloadSelected(ByVal openFile As Boolean)
        For Each item As ListViewItem In FileList.SelectedItems
            Dim entry As XmlElement = TryCast(item.Tag, XmlElement)
            If entry Is Nothing Then Continue For
            Dim cancel As Boolean = False
            Dim type As Integer = CInt(entry.GetAttribute("type"))
            RaiseEvent BeforeDownLoadTask(entry.GetAttribute("path"), item.Text, type, CLng(Val(entry.GetAttribute("size"))), cancel)
            If cancel Then Continue For
            Dim index As Integer
            Dim s As ServerObjectInfo = m_server
            Dim ok As Boolean
            If type = 0 Then
                ok = m_NFS_Manager.DownloadFolder(s.server, s.port, s.winUser, s.winUserPwd, entry.GetAttribute("path"), LocalCurrentWorkPath, True, 0, index)
            Else
                ok = m_NFS_Manager.Download(s.server, s.port, s.winUser, s.winUserPwd, entry.GetAttribute("path"), LocalCurrentWorkPath, item.Text, True, index)
            End If
            If Not ok Then MsgBox(m_NFS_Manager.ErrDesc) : Continue For
            RaiseEvent AfterDownLoadTask(index, openFile)
        Next
    End Sub

    ''' <summary>Uploads the files and folders in e (file-drop data) into the folder shown.</summary>
    Public Sub AcceptorUpLoadOperation(ByVal sender As Object, ByVal e As DragEventArgs)
        If m_server Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Exit Sub
        For Each local As String In CType(e.Data.GetData(DataFormats.FileDrop), String())
            Dim remoteDir As String = m_server.path & m_rel
            If Directory.Exists(local) Then
                Upload(local, remoteDir, 0, True)
            Else
                Upload(local, PubFunc.PathCombine(remoteDir, Path.GetFileName(local)), 0, False)
            End If
        Next
    End Sub

    Private Sub Upload(ByVal local As String, ByVal remote As String, ByVal finishedFile As Integer, ByVal folder As Boolean)
        Dim s As ServerObjectInfo = If(m_servers.Find(Function(x) remote.StartsWith(x.path)), m_server)
        Dim index As Integer
        Dim ok As Boolean
        If folder Then
            ok = m_NFS_Manager.UploadFolder(s.server, s.port, s.winUser, s.winUserPwd, local, remote, True, finishedFile, index)
        Else
            ok = m_NFS_Manager.Upload(s.server, s.port, s.winUser, s.winUserPwd, local, remote, True, index)
        End If
        If Not ok Then MsgBox(m_NFS_Manager.ErrDesc) : Exit Sub
        m_tasks.Add(index)
        TaskTimer.Start()
        RaiseEvent AfterUpLoadTask(index)
    End Sub

    Private Sub Download(ByVal remote As String, ByVal localDir As String, ByVal localFile As String, ByVal finishedFile As Integer, ByVal folder As Boolean)
        Dim s As ServerObjectInfo = If(m_servers.Find(Function(x) remote.StartsWith(x.path)), m_server)
        Dim index As Integer
        Dim ok As Boolean
        If folder Then
            ok = m_NFS_Manager.DownloadFolder(s.server, s.port, s.winUser, s.winUserPwd, remote, localDir, True, finishedFile, index)
        Else
            ok = m_NFS_Manager.Download(s.server, s.port, s.winUser, s.winUserPwd, remote, localDir, localFile, True, index)
        End If
        If Not ok Then MsgBox(m_NFS_Manager.ErrDesc) : Exit Sub
        RaiseEvent AfterDownLoadTask(index, False)
    End Sub

    Private Sub FileList_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles FileList.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub FileList_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles FileList.DragDrop
        AcceptorUpLoadOperation(sender, e)
    End Sub

    ' A failed transfer's panel asks to go on: the file again, or the folder past its finished files.
    Private Sub m_EventSource_DoUpLoadPausedFileTask(ByVal sourcePath As String, ByVal targetPath As String, ByVal loadTask As FileLoadPromptFrm) Handles m_EventSource.DoUpLoadPausedFileTask
        Upload(sourcePath, targetPath, 0, False)
    End Sub

    Private Sub m_EventSource_DoUpLoadPausedFolderTask(ByVal sourcePath As String, ByVal targetPath As String, ByVal finishedFile As Integer) Handles m_EventSource.DoUpLoadPausedFolderTask
        Upload(sourcePath, targetPath, finishedFile, True)
    End Sub

    Private Sub m_EventSource_DoDownLoadPausedFileTask(ByVal sourcePath As String, ByVal targetPath As String, ByVal loadTask As FileLoadPromptFrm) Handles m_EventSource.DoDownLoadPausedFileTask
        Download(sourcePath, Path.GetDirectoryName(targetPath), Path.GetFileName(targetPath), 0, False)
    End Sub

    ' The panel passes the local folder first and the server folder second.
    Private Sub m_EventSource_DoDownloadPausedFolderTask(ByVal sourcePath As String, ByVal targetPath As String, ByVal finishedFile As Integer) Handles m_EventSource.DoDownloadPausedFolderTask
        Download(targetPath, sourcePath, "", finishedFile, True)
    End Sub

    Private Sub TaskTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TaskTimer.Tick
        RaiseEvent LoadStateTick()
        For Each index As Integer In m_tasks.ToArray()
            Dim state As ClESNfs.ClCLSS = Me(index)
            If state Is Nothing OrElse state.ErrNumber <> 0 OrElse state.percent >= 100 Then
                m_tasks.Remove(index)
                CurrentWorkPath = CurrentWorkPath
            End If
        Next
        If m_tasks.Count = 0 Then TaskTimer.Stop()
    End Sub

    ''' <summary>Lists the entries of the shared folder server (a ServerObjectInfo) whose name holds match.</summary>
    Public Sub StartSearch(ByVal server As Object, ByVal match As String, ByVal subFolders As Boolean)
        Dim s As ServerObjectInfo = CType(server, ServerObjectInfo)
        Dim folders As New Stack(Of String)
        folders.Push("")
        m_stopSearch = False
        m_server = s
        FileList.Items.Clear()
        While folders.Count > 0 AndAlso Not m_stopSearch
            Dim rel As String = folders.Pop()
            For Each xml As String In {ListEntries(s, rel, True), ListEntries(s, rel, False)}
                If xml = "" Then Continue For
                Dim doc As New XmlDocument()
                doc.LoadXml(xml)
                For Each e As XmlElement In doc.DocumentElement.ChildNodes
                    If subFolders AndAlso e.GetAttribute("type") = "0" Then folders.Push(e.GetAttribute("path").Substring(s.path.Length))
                    If e.GetAttribute("name").IndexOf(match, StringComparison.OrdinalIgnoreCase) >= 0 Then AddItem(e)
                Next
            Next
            Application.DoEvents()
        End While
    End Sub

    Public Sub StopSearch()
        m_stopSearch = True
    End Sub

End Class
