' Serves a per-user network-disk page. A plain request only publishes the starting path to client
' script, while a request with an "action" query value runs search, upload, create, rename,
' delete, list or open against an NfsWrapper and answers with JSON or a file download. The wrapper
' is built once from the user's folder and cached in both a field and Session("nfswrapper"), so
' every handler in the session shares it. Page_Load first resolves the path into "server|rest"
' form, and every handler receives that string. Handler failures go through JsonError, which
' reports the wrapper's last error.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace ESWeb10.ESWeb10
Partial Class netdisk
    Inherits ESBasePage
    Private m_sAepUrl As String
    Protected m_sPath As String

    Private m_oNfs As NfsWrapper
    ''' <summary>
    ''' Resolves the wrapper lazily, checking the field first, then the session, then building a new
    ''' one and storing it in the session. A Nothing result reads as absent on the next call, so the
    ''' build is tried again.
    ''' </summary>
    Protected ReadOnly Property Nfs() As NfsWrapper
        Get
            If m_oNfs IsNot Nothing Then
                Return m_oNfs
            End If
            If Session("nfswrapper") IsNot Nothing Then
                m_oNfs = TryCast(Session("nfswrapper"), NfsWrapper)
                Return m_oNfs
            End If
            m_oNfs = InitNfsFolders()
            Session("nfswrapper") = m_oNfs
            Return m_oNfs
        End Get
    End Property
    ''' <summary>
    ''' Reports an error and returns Nothing when the repository reports an error or the user has no
    ''' folder. Otherwise it seeds the wrapper's server list from that folder.
    ''' </summary>
    Private Function InitNfsFolders() As NfsWrapper
        Dim oFolderRepo As New NFSFolderRepo
        oFolderRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim sUserFolder = oFolderRepo.GetUserFolder(thisConn.m_stateForEsCore3.loginInfo.userId)
        If oFolderRepo.ErrNumber <> 0 Then
            errWindow.errDebug(Me, oFolderRepo.ErrNumber, oFolderRepo.ErrDescription, True)
            Return Nothing
        End If
        If sUserFolder = "" Then
            errWindow.errDebug(Me, -1, mRm.GetString("S03001"), True)
            Return Nothing
        End If
        Dim oRet = New NfsWrapper(thisConn.m_stateForEsCore3)
        oRet.InitServerList(sUserFolder)
        Return oRet
    End Function

    Private Function ToJson(obj As Object) As String
        Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim sRet = jss.Serialize(obj)
        Return sRet
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_sAepUrl = "../Appfunc/netdisk.aspx"
        ' Without a session connection, action requests other than "open" get a JSON failure.
        ' Plain and "open" requests get the error page instead.
        If Session("conn") Is Nothing Then
            If Not String.IsNullOrEmpty(Request.QueryString("action")) Then
                If Request.QueryString("action") <> "open" Then
                    Json(New With {.result = False, .message = mRm.GetString("S00272")})
                    Return
                End If
            End If
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            If mRm IsNot Nothing Then
                Page.DataBind()
            End If
            Return
        End If
        If Not IsPostBack AndAlso mRm IsNot Nothing Then
            Page.DataBind()
        End If
        m_sPath = Request.QueryString("name")
        If Request.QueryString("type") = "link" Then
            Dim bErr As Boolean = False
            If Not String.IsNullOrEmpty(m_sPath) Then
                ' Normalizes a link path, so "/docs/sub/a.txt/" becomes "docs\sub\a.txt".
                m_sPath = m_sPath.Replace("/", "\").Trim("\"c)
                For Each oServer In Nfs.ServerList
                    ' Matches a server name only at a segment boundary. With server "docs", both
                    ' "docs\a.txt" and "docs" match, but "docsx\a" does not.
                    If m_sPath.StartsWith(oServer("name")) AndAlso
                       (m_sPath.Length = oServer("name").Length OrElse m_sPath(oServer("name").Length) = "\") Then
                        ' For example, "docs\sub\a.txt" becomes "docs|\sub\a.txt".
                        m_sPath = oServer("name") & "|" & m_sPath.Substring(oServer("name").Length)
                        ' A bare server name leaves "docs|" with no backslash. bErr True
                        ' suppresses the alert below, so the server root is accepted as it is.
                        If Not m_sPath.Contains("\") Then
                            bErr = True
                            Exit For
                        End If
                        ' Splits the path into parent and leaf, so "docs|\sub\a.txt" gives
                        ' "docs|\sub" and "a.txt". bErr becomes True only when the leaf is found
                        ' in the parent's listing.
                        Dim sPath = m_sPath.Substring(0, m_sPath.LastIndexOf("\"))
                        Dim sName = m_sPath.Substring(m_sPath.LastIndexOf("\") + 1)
                        Dim oList = Nfs.List(sPath)
                        If oList IsNot Nothing Then
                            Dim res = oList.Find(Function(m As XmlDict) m("name") = sName)
                            If res IsNot Nothing Then
                                ' For an entry of type "1", the page opens at the parent folder
                                ' instead of at the entry itself.
                                If res("type") = "1" Then
                                    m_sPath = sPath
                                End If
                                bErr = True
                            End If
                        End If
                        Exit For
                    End If
                Next
            End If
            ' Reached when no server matched or the entry was not found. The page alerts with the
            ' requested name and closes the window.
            If Not bErr Then
                errWindow.innerScript(Me, "alert('" & System.Web.HttpUtility.JavaScriptStringEncode(PubWeb.rmFunc(mRm.GetString("S04115"), Request.QueryString("name"))) & "');window.close();", "JavaScript", "showMsgClientScript", True, 0)
                Return
            End If
        End If
        If String.IsNullOrEmpty(m_sPath) Then
            ' With no name given, the path defaults to the first server's root, for example
            ' "docs|".
            If Nfs.ServerList.Count > 0 Then
                m_sPath = Nfs.ServerList(0)("name") & "|"
            Else
                m_sPath = String.Empty
            End If
        End If
        If String.IsNullOrEmpty(Request.QueryString("action")) Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "path", "var path='" & System.Web.HttpUtility.JavaScriptStringEncode(m_sPath) & "';", True)
            Return
        End If
        Select Case Request.QueryString("action")
            Case "search"
                Search(m_sPath)
            Case "upload"
                Upload(m_sPath)
            Case "create"
                Create(m_sPath)
            Case "rename"
                Rename(m_sPath)
            Case "delete"
                Delete(m_sPath)
            Case "list"
                List(m_sPath)
            Case "open"
                Open(m_sPath)
        End Select
    End Sub
    Private Sub JsonError()
        Dim sMsg As String = String.Empty
        Dim ret As Integer = Nfs.GetLastError(sMsg)
        If ret = 0 Then
            Json(New With {.result = False, .message = mRm.GetString("S03001")})
        Else
            Json(New With {.result = False, .message = ret & ", " & sMsg})
        End If
    End Sub
    Private Sub Search(path As String)
        ' Each flag is True only for "true" in any letter case. A missing parameter counts as
        ' False.
        Dim bSubFlg As Boolean = If(Request.QueryString("sub") Is Nothing, "", Request.QueryString("sub")).ToLower = "true"
        Dim bCap As Boolean = If(Request.QueryString("cap") Is Nothing, "", Request.QueryString("cap")).ToLower = "true"
        Dim sKeyword = Request.QueryString("keyword")
        ' An empty keyword writes no JSON, so the request falls through to normal page rendering.
        If String.IsNullOrEmpty(sKeyword) Then
            Return
        End If
        Dim oList = Nfs.Search(path, sKeyword, bSubFlg, bCap)
        If oList Is Nothing Then
            JsonError()
            Return
        End If
        Dim res = New With {.path = path, .keyword = sKeyword, .[sub] = bSubFlg, .cap = bCap, .filelist = oList}
        Json(res)
    End Sub
    Private Sub Upload(path As String)
        If Request.Files.Count = 0 Then
            Return
        End If
        Dim oFile = Request.Files(0)
        ' Only the first posted file is used. It is staged in a temp file that is deleted whether
        ' or not the upload succeeds, and delete errors are ignored. The target is the client file
        ' name's last part appended under path.
        Dim path2 = System.IO.Path.GetTempFileName()
        oFile.SaveAs(path2)
        Dim bUploaded = Nfs.Upload(path2, path & "\" & System.IO.Path.GetFileName(oFile.FileName))
        Try
            File.Delete(path2)
        Catch
        End Try
        If Not bUploaded Then
            JsonError()
            Return
        End If
        Dim obj = New With {.result = True, .name = oFile.FileName, .size = oFile.ContentLength, .type = oFile.ContentType}
        Json(obj)
    End Sub
    Private Sub Create(path As String)
        If Not Nfs.CreateFolder(path) Then
            JsonError()
            Return
        End If
        Dim obj = New With {.result = True}
        Json(obj)
    End Sub
    Private Sub Rename(path As String)
        Dim sName = Request.QueryString("rename")
        ' A trailing ":0" or ":1" marker is stripped before the call, and ":0" passes True. For
        ' example, "docs|\a:0" gives "docs|\a" with True.
        If Not Nfs.Rename(Regex.Replace(path, ":(0|1)$", ""), sName, path.EndsWith(":0")) Then
            JsonError()
            Return
        End If
        Dim obj = New With {.result = True}
        Json(obj)
    End Sub
    Private Sub Open(path As String)
        ' Download yields a local temp file path. The file is streamed, flushed and deleted before
        ' the response ends.
        Dim path2 = Nfs.Download(path)
        If path2 IsNot Nothing Then
            Response.Clear()
            ' The download name is the last segment once "|" becomes a backslash, so
            ' "docs|\sub\a.txt" gives "a.txt".
            Response.AddHeader("Content-Disposition", "attachement;filename=" & System.IO.Path.GetFileName(path.Replace("|", "\")))
            Response.ContentType = "application/octet-stream"
            Response.WriteFile(path2)
            Response.Flush()
            Try
                File.Delete(path2)
            Catch
            End Try
            Response.[End]()
        Else
            Dim sMsg As String = String.Empty
            Dim ret As Integer = Nfs.GetLastError(sMsg)
            If ret = 0 Then
                sMsg = mRm.GetString("S03001")
            End If
            Dim s = "<script>alert('" & ret & "," & System.Web.HttpUtility.JavaScriptStringEncode(sMsg) & "');window.close();</script>"
            Response.Write(s)
            Response.[End]()
        End If
    End Sub
    Private Sub Delete(path As String)
        ' Several targets arrive joined by "*", and each carries its own ":0"/":1" marker. The
        ' loop stops at the first failure, so earlier deletions stay done.
        Dim paths = path.Split(New String() {"*"}, StringSplitOptions.RemoveEmptyEntries)
        If paths.Length = 0 Then
            Return
        End If
        For Each spath In paths
            If Not Nfs.Delete(Regex.Replace(spath, ":(0|1)$", ""), spath.EndsWith(":0")) Then
                JsonError()
                Return
            End If
        Next
        Dim obj = New With {.result = True}
        Json(obj)
    End Sub
    Private Sub List(path As String)
        Dim oList = Nfs.List(path)
        If oList Is Nothing Then
            JsonError()
            Return
        End If
        Dim res = New With {.path = path, .filelist = oList}
        Json(res)
    End Sub
    ''' <summary>
    ''' Response.End stops the request, so nothing after a Json call runs and the page markup is
    ''' never rendered.
    ''' </summary>
    Private Sub Json(obj As Object)
        Response.Clear()
        Response.Write(ToJson(obj))
        Response.Flush()
        Response.[End]()
        Response.Close()
    End Sub
End Class

End Namespace
