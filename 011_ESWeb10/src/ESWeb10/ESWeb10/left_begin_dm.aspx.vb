' Serves the document-management folder tree for the left pane in two ways. A first request builds
' the folder list the current user may see and stores it as JSON in FolderRoots. A request with
' action=menu answers with the folders under the given fid through JsonMenu. Both paths load
' folders with DmFolders.GetAllWithAuth for the logged-in user and share ToListForJson to turn
' each folder into a flat record for the client.
Option Explicit On

Imports ClESNfs
Imports System.Collections.Generic
Imports System.Xml.XPath
Imports ESDm


Namespace ESWeb10.ESWeb10
Partial Public Class left_begin_dm
    Inherits ESDmBasePage

    Protected Property FolderRoots As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session flagged as beyond the license gets an empty response before any folder is
        ' loaded.
        If Session.Item("BeyondLicense") = 1 Then
            Response.End()
        End If
        If Session.Item("conn") Is Nothing Then
            Exit Sub
        End If
        If IsPostBack Then
        Else
            If Request.QueryString("action") = "menu" Then
                Dim fid As String = Request.QueryString("fid")
                ' An absent fid becomes an empty path, the same path the root list below is loaded
                ' with.
                If fid Is Nothing Then fid = ""
                JsonMenu(fid)
            End If

            Page.DataBind()
            Dim isLocal As Boolean = thisConn.m_stateForEsCore3.isLocal
            Dim folders As New DmFolders(thisConn.m_stateForEsCore3, "")
            If folders.GetAllWithAuth(thisConn.m_stateForEsCore3.loginInfo.userId, False, True, "") = False Then
                errWindow.errDebug(Me, folders.ErrNumber, folders.ErrDescription, True)
            Else
                FolderRoots = ToJson(New With {.result = True, .pathId = "", .list = ToListForJson(folders.List)})
            End If
        End If
    End Sub

    Private Function ToListForJson(folders As List(Of DmFolder)) As List(Of Object)
        Dim jsonItems As New List(Of Object)()
        For Each folder In folders
            ' The icon is chosen in order: root folders get "root", others with w or m rights get
            ' "folder", and the rest get "readonly"; w repeats that rights test so the client can
            ' tell editable folders apart.
            jsonItems.Add(New With {.id = folder.folderId, .pathId = folder.pathId, .isroot = folder.isRoot, .ico = CObj(IIf(folder.isRoot, "root", IIf(folder.useAuth.w OrElse folder.useAuth.m, "folder", "readonly"))), .name = folder.folderName,
                                    .w = folder.useAuth.w OrElse folder.useAuth.m, .parent = folder.parentFolderId})
        Next
        Return jsonItems
    End Function
    Private Sub JsonMenu(pathId As String)
        Dim folders As New DmFolders(thisConn.m_stateForEsCore3, "")
        If folders.GetAllWithAuth(thisConn.m_stateForEsCore3.loginInfo.userId, False, True, pathId) = False Then
            JsonError(folders.ErrNumber, folders.ErrDescription)
        End If
        Json(New With {.result = True, .pathId = pathId, .list = ToListForJson((folders.List))})
    End Sub
End Class
End Namespace
