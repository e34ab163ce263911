' Wraps a file-service command object so web code can browse and change folders published under
' short names. XmlDict turns each selected XML element into a dictionary of its attributes.
' NfsWrapper logs in on construction and loads the published folders in InitServerList. Every
' operation resolves a "name|relative" path through GetServer, requires that folder's permission
' flag to equal "1", and calls the command object with the folder's server, port, account and full
' path. List and Search rewrite result paths into the same "name|relative" form, so those paths
' can be passed back in.
Imports System
Imports System.Collections.Generic
Imports System.Collections
Imports System.Linq
Imports System.Xml
Imports System.IO


Imports ClESNfs
Imports ESBasePrint
Imports System.Data.SqlClient

Namespace ESWeb10.ESWeb10
Public Class XmlDict
    Inherits Dictionary(Of String, String)

    ''' <summary>
    ''' Adds each attribute as a key and value; Dictionary.Add throws on a name that is already
    ''' present.
    ''' </summary>
    Private Sub LoadNode(ByVal node As XmlNode)
        Dim a As XmlAttribute
        For Each a In node.Attributes
            Me.Add(a.Name, a.Value)
        Next
    End Sub

    ''' <summary>
    ''' Returns one dictionary per node selected by xpath. A null or empty string gives an empty
    ''' list, and malformed XML throws from LoadXml. The resolver is cleared so loading fetches no
    ''' external resources.
    ''' </summary>
    Public Shared Function ToListNode(ByVal xml As String, ByVal xpath As String) As List(Of XmlDict)

        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        Dim res As New List(Of XmlDict)
        If String.IsNullOrEmpty(xml) Then
            Return res
        End If
        doc.LoadXml(xml)
        Dim xn As XmlNode
        For Each xn In doc.SelectNodes(xpath)
            Dim dict As New XmlDict
            dict.LoadNode(xn)
            res.Add(dict)
        Next
        Return res
    End Function
End Class
Public Class NfsWrapper
    Private m_oCmd As ClESNfs.NFS_Cmd
    ''' <summary>
    ''' Logs in with the server, port and session id from the connection state and passes empty
    ''' strings for the last two arguments.
    ''' </summary>
    Private Sub Init(ByVal state As CESTypeConnState)
        m_oCmd = New ClESNfs.NFS_Cmd
        m_oCmd.LogIn(state.server, state.port, state.loginInfo.sesId, "", "")
    End Sub
    Sub New(ByVal oState As CESTypeConnState)
        Init(oState)
    End Sub

    ''' <summary>
    ''' This must run before any file operation. Until then the list is Nothing, GetServer finds no
    ''' folder, and every operation fails. Each folders/folder element becomes one entry, later read
    ''' through attributes such as name, path, server, port and the permission flags.
    ''' </summary>
    Sub InitServerList(ByVal xml As String)
        m_arrServerList = New List(Of XmlDict)
        Dim dict As XmlDict
        For Each dict In XmlDict.ToListNode(xml, "folders/folder")
            m_arrServerList.Add(dict)
        Next
    End Sub
    Private m_arrServerList As List(Of XmlDict)

    ReadOnly Property ServerList As List(Of XmlDict)
        Get
            Return m_arrServerList
        End Get

    End Property
    ''' <summary>
    ''' Splits "name|relative" and rewrites path to the relative part, so callers pass a copy. For
    ''' example, "docs|\sub\a.txt" gives folder "docs" and path "\sub\a.txt". With no "|", or "|"
    ''' first, the whole string is the name and path becomes empty. The relative part is appended to
    ''' the folder's path, with a separator put before it where neither has one, so it stays in that folder.
    ''' </summary>
    Private Function GetServer(ByRef path As String) As XmlDict
        If m_arrServerList Is Nothing Then
            Return Nothing
        End If
        Dim name As String = path
        Dim rightPart As String = ""
        If path.IndexOf("|") > 0 Then
            name = path.Substring(0, path.IndexOf("|"))
            rightPart = path.Substring(path.IndexOf("|") + 1)
        End If

        ' The check runs before path is rewritten, so a rejected call leaves the caller's string
        ' unchanged.
        If HasParentSegment(rightPart) Then
            Return Nothing
        End If

        path = rightPart

        ' Takes the first entry whose name matches exactly; an entry without a name attribute
        ' throws KeyNotFoundException here.
        Dim res = m_arrServerList.Find(Function(m) m("name") = name)
        If res Is Nothing Then
            Return Nothing
        End If
        If rightPart <> "" AndAlso Not (res("path").EndsWith("\") OrElse res("path").EndsWith("/") OrElse rightPart.StartsWith("\") OrElse rightPart.StartsWith("/")) Then
            path = "\" & rightPart
        End If
        Return res
    End Function

    ''' <summary>
    ''' True when any segment between slashes or backslashes contains two dots and consists only of
    ''' dots and spaces. "..", "..." and ".. " count, while "a..b" and "." do not.
    ''' </summary>
    Private Shared Function HasParentSegment(ByVal value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If
        Return value.Split(New Char() {"\"c, "/"c}).Any(Function(s) s.Contains("..") AndAlso s.TrimEnd(" "c, "."c).Length = 0)
    End Function

    ''' <summary>
    ''' desc is written only when the error number is non-zero, so on 0 the caller's string is left
    ''' as it was.
    ''' </summary>
    Public Function GetLastError(ByRef desc As String) As Integer
        If m_oCmd.ErrNumber = 0 Then
            Return m_oCmd.ErrNumber
        End If
        desc = m_oCmd.ErrDesc
        Return m_oCmd.ErrNumber
    End Function

    ''' <summary>
    ''' Walks the tree from the given folder and returns entries whose name contains kw,
    ''' case-sensitively when isCap is True; an empty kw matches every entry. The folder needs
    ''' listSub, and a Nothing listing at any level makes the whole search return Nothing.
    ''' </summary>
    Public Function Search(ByVal path As String, ByVal kw As String, ByVal isSub As Boolean, ByVal isCap As Boolean) As List(Of XmlDict)
        Dim tmppath As String = path
        Dim server As XmlDict = GetServer(tmppath)
        If server Is Nothing Then
            Return Nothing
        End If
        If server("listSub") <> "1" Then
            Return Nothing
        End If

        ' A stack of full paths makes the walk depth-first without recursion. With isSub, each
        ' subfolder is pushed using its own path attribute; without it, only the starting folder
        ' is read.
        Dim paths = New Stack(Of String)

        Dim final = New List(Of XmlDict)
        paths.Push(server("path") + tmppath)
        While paths.Count > 0
            tmppath = paths.Pop()
            Dim folders = m_oCmd.Dir(server("server"), server("port"), server("winUser"), server("winUserPwd"), tmppath)
            If folders Is Nothing Then
                Return Nothing
            End If
            Dim files = m_oCmd.ListFile(server("server"), server("port"), server("winUser"), server("winUserPwd"), tmppath)
            If files Is Nothing Then
                Return Nothing
            End If
            Dim arr = XmlDict.ToListNode(folders, "directory_list/folder")
            arr.AddRange(XmlDict.ToListNode(files, "directory_list/file"))
            For Each dict As XmlDict In arr
                If isSub AndAlso dict("type") = "0" Then
                    paths.Push(dict("path"))
                End If
                If Not isCap Then
                    If dict("name").ToLower.Contains(kw.ToLower) Then
                        final.Add(dict)
                    End If
                Else
                    If dict("name").Contains(kw) Then
                        final.Add(dict)
                    End If
                End If
            Next
        End While
        ' Ordinal comparison of type and name joined together orders by type first. So type "0"
        ' named "zeta" sorts before type "1" named "alpha", and uppercase sorts before lowercase.
        final.Sort(Function(m1, m2) String.CompareOrdinal(m1("type") + m1("name"), m2("type") + m2("name")))

        ConvertTimeAndPath(final, server("path"), server("name"))

        Return final
    End Function
    ''' <summary>
    ''' Replaces the folder's root path with "name|" wherever it occurs. For root D:\share and name
    ''' docs, D:\share\sub\a.txt becomes docs|\sub\a.txt. Non-empty ctime, mtime and atime values
    ''' are parsed as OLE Automation dates with the invariant culture and reformatted in the current
    ''' culture. Every entry must carry all three attributes, or the indexer throws.
    ''' </summary>
    Private Sub ConvertTimeAndPath(ByVal list As List(Of XmlDict), ByVal path As String, ByVal name As String)
        For Each dict In list
            dict("path") = dict("path").Replace(path, name + "|")
            If Not String.IsNullOrEmpty(dict("ctime")) Then
                dict("ctime") = DateTime.FromOADate(Double.Parse(dict("ctime"), System.Globalization.CultureInfo.InvariantCulture)).ToString()
            End If
            If Not String.IsNullOrEmpty(dict("mtime")) Then
                dict("mtime") = DateTime.FromOADate(Double.Parse(dict("mtime"), System.Globalization.CultureInfo.InvariantCulture)).ToString()
            End If
            If Not String.IsNullOrEmpty(dict("atime")) Then
                dict("atime") = DateTime.FromOADate(Double.Parse(dict("atime"), System.Globalization.CultureInfo.InvariantCulture)).ToString()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads a single folder level, subfolders first and then files, with no sorting or filtering.
    ''' Unlike Search, an empty listing string also counts as failure and gives Nothing.
    ''' </summary>
    Public Function List(ByVal path As String) As List(Of XmlDict)
        Dim tmppath As String = path
        Dim server = GetServer(tmppath)
        If server Is Nothing Then
            Return Nothing
        End If
        If server("listSub") <> "1" Then
            Return Nothing
        End If
        Dim folders = m_oCmd.Dir(server("server"), server("port"), server("winUser"), server("winUserPwd"), server("path") + tmppath)
        If String.IsNullOrEmpty(folders) Then
            Return Nothing
        End If
        Dim files = m_oCmd.ListFile(server("server"), server("port"), server("winUser"), server("winUserPwd"), server("path") + tmppath)
        If String.IsNullOrEmpty(files) Then
            Return Nothing
        End If
        Dim arr = XmlDict.ToListNode(folders, "directory_list/folder")
        arr.AddRange(XmlDict.ToListNode(files, "directory_list/file"))
        ConvertTimeAndPath(arr, server("path"), server("name"))
        Return arr
    End Function
    ''' <summary>
    ''' No return type is declared, so it returns an Object. That is Nothing when GetServer rejects
    ''' the path, False when creDir is not "1" or Mk fails, and True otherwise.
    ''' </summary>
    Public Function CreateFolder(ByVal path As String)
        Dim tmppath As String = path
        Dim server = GetServer(tmppath)
        If server Is Nothing Then
            Return Nothing
        End If
        If server("creDir") <> "1" Then
            Return False
        End If
        If m_oCmd.Mk(server("server"), server("port"), server("winUser"), server("winUserPwd"), server("path") + tmppath, False) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Sends localPath to the folder's root joined with the relative part. It gives the same
    ''' Nothing, False or True results as CreateFolder but is gated by updFile. The integer passed
    ''' last is not read afterwards.
    ''' </summary>
    Public Function Upload(ByVal localPath As String, ByVal remotePath As String)
        Dim tmppath As String = remotePath
        Dim server = GetServer(tmppath)
        If server Is Nothing Then
            Return Nothing
        End If
        If server("updFile") <> "1" Then
            Return False
        End If
        Dim temp As Integer
        If m_oCmd.Upload(server("server"), server("port"), server("winUser"), server("winUserPwd"), localPath, server("path") + tmppath, False, temp) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The new full path is the old path's directory plus newName. For root D:\share and relative
    ''' \sub\a.txt, newName b.txt gives D:\share\sub\b.txt. An empty relative part, which would name
    ''' the root itself, and a newName with a parent segment are refused. Folders need renameDir and
    ''' files need updFile.
    ''' </summary>
    Public Function Rename(ByVal path As String, ByVal newName As String, Optional ByVal isFolder As Boolean = False) As Boolean
        Dim tmppath As String = path
        Dim server = GetServer(tmppath)
        If server Is Nothing Then
            Return False
        End If
        If HasParentSegment(newName) OrElse String.IsNullOrEmpty(tmppath) Then
            Return False
        End If
        If isFolder Then
            If server("renameDir") <> "1" Then
                Return False
            End If
            If m_oCmd.RenameFolder(server("server"), server("port"), server("winUser"), server("winUserPwd"), server("path") + tmppath, IO.Path.GetDirectoryName(server("path") + tmppath) + "\" + newName) Then
                Return True
            End If
        Else
            If server("updFile") <> "1" Then
                Return False
            End If
            If m_oCmd.RenameFile(server("server"), server("port"), server("winUser"), server("winUserPwd"), server("path") + tmppath, IO.Path.GetDirectoryName(server("path") + tmppath) + "\" + newName) Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Folders need delDir and files need deleteFile. An unknown folder name or a refused flag
    ''' returns False.
    ''' </summary>
    Public Function Delete(ByVal path As String, Optional ByVal isFolder As Boolean = False) As Boolean
        Dim tmppath As String = path
        Dim server = GetServer(tmppath)
        If server Is Nothing Then
            Return False
        End If

        If isFolder Then
            If server("delDir") <> "1" Then
                Return False
            End If
            If m_oCmd.Rm(server("server"), server("port"), server("winUser"), server("winUserPwd"), server("path") + tmppath) Then
                Return True
            End If
        Else
            If server("deleteFile") <> "1" Then
                Return False
            End If
            If m_oCmd.DelFile(server("server"), server("port"), server("winUser"), server("winUserPwd"), server("path") + tmppath) Then
                Return True
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Downloads into the empty file just created by GetTempFileName, passing its directory and
    ''' name separately, and returns that path on success. The file is not removed here. Without
    ''' downloadFile, or on failure, it returns Nothing.
    ''' </summary>
    Public Function Download(ByVal path As String) As String
        Dim tmppath As String = path
        Dim server = GetServer(tmppath)
        If server Is Nothing Then
            Return Nothing
        End If
        If server("downloadFile") <> "1" Then
            Return Nothing
        End If
        Dim dst = IO.Path.GetTempFileName()
        Dim temp As Integer
        If m_oCmd.Download(server("server"), server("port"), server("winUser"), server("winUserPwd"), server("path") + tmppath, IO.Path.GetDirectoryName(dst), IO.Path.GetFileName(dst), False, temp) Then
            Return dst
        End If
        Return Nothing
    End Function
End Class
End Namespace
