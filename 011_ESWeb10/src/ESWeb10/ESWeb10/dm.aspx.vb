' Serves one document-management page. The "action" query value chooses an operation (streaming a
' file, JSON lists, check-out/check-in/cancel, rename, delete, move, upload or a folder
' operation); otherwise a paged grid of documents is shown. Each operation loads DmDoc/DmFolder
' objects, fetches the user's folder rights (w, m) through DmFolder.GetUseAuth, caches them per
' folder id, and turns them into per-document rights with GetDocAuth. Files are kept under a
' working directory per application and user inside App_Data. The grid's sort string lives in
' ViewState "sortdbGrid1", is changed by dataGridSort and is read by LoadData and InitGrid.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports ESDm
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Imports System.IO
Namespace ESWeb10.ESWeb10


''' <summary>
''' Page_Load runs a single action; on the first non-postback request it then binds the grid.
''' Sorting and pager events call LoadData again.
''' </summary>
Public Class dm
    Inherits ESDmBasePage

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents dbGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents uoPager As Uo_Pagination
    ''' <summary>
    ''' Grid style taken from Session in Page_Load before LoadData runs; LoadData reads pageSize
    ''' from it, and InitGrid reads pageSize and the colours.
    ''' </summary>
    Dim thisstyle As inc.styleInfo             '设置此画面的style信息
    ''' <summary>
    ''' Display texts indexed by doc.caxDocType in GetDocForBind. Page_Load builds four entries, so
    ''' only type values 0 to 3 can be shown.
    ''' </summary>
    Protected m_cstCaxDocType As String()

    Private ReadOnly Property WorkDir() As String
        Get
            ' For example, user 7 of application "X" gets ...\App_Data\X\7. Downloads, check-outs
            ' and uploads all use this folder, and CheckOut reads its first character as the drive
            ' letter.
            Return Server.MapPath("~/App_Data") & "\" & thisConn.loginAppName & "\" & thisConn.m_stateForEsCore3.loginInfo.userId
        End Get
    End Property

    '设置排序
    Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) _
    Handles dbGrid1.SortCommand

        ' Page_Load sets this to an empty string on the first load, so it is never Nothing when a
        ' header is clicked.
        Dim sortstring As String = ViewState("sortdbGrid1")                 '得到此画面的排序状态
        Dim sortfield As String                                             '定位此画面中正在排序的列                    
        Dim sortsc As String                                              '排序的状态 asc  || desc
        ' True when the stored string holds " asc" or " desc". An empty string skips to the else
        ' branch, so the first click always sorts ascending.
        If Not (sortstring.ToLower.IndexOf(" desc") = -1 And sortstring.ToLower.IndexOf(" asc") = -1) Then
            ' The column name is the text before the first space, e.g. "docName" from "docName
            ' asc".
            sortfield = sortstring.Substring(0, sortstring.IndexOf(" "))
            If sortfield = e.SortExpression Then
                ' Clicking the same column toggles the order: "docName asc" becomes "docName desc"
                ' and back again. Clicking a different column starts again at " asc".
                If sortstring.ToLower.IndexOf(" asc") = -1 Then
                    sortsc = " asc"
                Else
                    sortsc = " desc"
                End If
            Else
                sortsc = " asc"
            End If
        Else
            sortsc = " asc"
        End If
        ' The new sort string must be stored before LoadData, because LoadData and InitGrid both
        ' read it from ViewState.
        ViewState("sortdbGrid1") = e.SortExpression & sortsc
        LoadData()
    End Sub

    ''' <summary>
    ''' False when the document has no local path recorded or the file is not on disk. Open uses
    ''' this to decide whether to download again.
    ''' </summary>
    Private Function FileExists(dmDoc As DmDoc) As Boolean
        '检查本地计算磁盘上文件是否存在
        If string.IsNullOrEmpty(dmDoc.localPath) Then Return false
        If Not IO.File.Exists(dmDoc.localPath) Then Return false
        Return true
    End Function

    ''' <summary>
    ''' With no ver, serves the current revision and downloads it only when there is no local copy
    ''' or its revision differs. With ver, downloads that version into WorkDir. Either way the file
    ''' is then streamed as an attachment and the response ends.
    ''' </summary>
    Private Sub Open(docId As String, Optional ver As String = "")
        ' Only digit strings get past this point. A digit string longer than Integer range still
        ' makes CInt below throw.
        If Not System.Text.RegularExpressions.Regex.IsMatch(docId, "^[\d]+$") Then Response.End()
        Dim docIdAsI As integer = CInt(docId)
        Dim doc As DmDoc = New DmDoc(thisConn.m_stateForEsCore3, "")
        If Not doc.GetOne(docIdAsI, True) Then
            errWindow.errDebug(Me, doc.ErrNumber, doc.ErrDescription, True)
            Exit Sub
        End If
        Dim downLoadFilePath As String = ""
        If string.IsNullOrEmpty(ver) Then
            '检查文件已下载并版本是最新，否则下载
            If Not FileExists(doc) Or Not (doc.revision = doc.LocalRevision) Then
                If Not doc.DownLoad(WorkDir,False,False) Then
                    errWindow.errDebug(Me, doc.ErrNumber, doc.ErrDescription, True)
                    Exit Sub
                End If
            End If
            downLoadFilePath =doc.localPath
        Else
            If Not System.Text.RegularExpressions.Regex.IsMatch(docId, "^[\d]+$") Then Response.End()
            If Not doc.DownloadFile(docIdAsI, ver, WorkDir) Then
                errWindow.errDebug(Me, doc.ErrNumber, doc.ErrDescription, True)
                Exit Sub
            End If
            ' The versioned file is expected directly in WorkDir under the document's user file
            ' name, not in its folder path.
            downLoadFilePath = WorkDir & "\" & doc.filenameUser
        End If

        Response.Clear()
        ' UrlEncode turns spaces into "+", so they are switched to "%20" so the saved name keeps
        ' its spaces: "my plan.dwg" becomes "my%20plan.dwg".
        Response.AddHeader("Content-Disposition", "attachement;filename=" & _
            Web.HttpUtility.UrlEncode(Path.GetFileName(downLoadFilePath), System.Text.Encoding.UTF8).Replace("+", "%20"))
        Response.ContentType = "application/octet-stream"
        Response.WriteFile(downLoadFilePath)
        Response.End()
    End Sub

    '输出docId符合对应的Doc对象列表的Json内容
    Private Sub ListDocByIds(docId As String)
        ' Accepts comma-separated ids. Empty entries are dropped by the split, so "3,,5" gives ids
        ' 3 and 5, and "," gives an empty list.
        If Not System.Text.RegularExpressions.Regex.IsMatch(docId, "^[\d,]+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim s As String = docId
        Dim ids As String() = s.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

        Dim docId2 As Integer
        Dim auth As DmFolderUseAuth
        ' Folder rights cached by folder id, so GetUseAuth runs once per distinct folder even when
        ' many documents share one.
        Dim folderAuths As New Dictionary(Of Integer, DmFolderUseAuth)
        Dim docs As New List(Of Object)

        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        Dim doc As DmDoc
        For Each idText In ids
            docId2 = CInt(idText)
            doc = New DmDoc(thisConn.m_stateForEsCore3, "")
            If Not doc.GetOne(docId2, True) Then JsonError(doc.ErrNumber, doc.ErrDescription)
            If Not folderAuths.ContainsKey(doc.folderId) Then
                ' Created with both flags set; GetUseAuth then fills in the user's real rights for
                ' this folder.
                auth = New DmFolderUseAuth(True, True)
                folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, doc.folderId)
                folderAuths.Add(doc.folderId, auth)
            End If
            auth = folderAuths(doc.folderId)
            docs.Add(GetDocForBind(doc, auth.w, auth.m))
        Next
        Dim obj = New With {.result = True, .list = docs}
        Json(obj)
    End Sub

    '根据fileName获取文件名称(无扩展名)和扩展名
    Sub GetFileNameAndExt(ByVal fileName As String, ByRef fileNameWithOutNumExtension As String, _
                    Optional ByRef ext As String = "",
                   Optional removeNumExtension As Boolean = False)
        fileNameWithOutNumExtension = fileName
        Dim fn As String = fileName
        ext = Path.GetExtension(fn)
        ' A name with no extension, e.g. "README", leaves the name as given and ext empty.
        If String.IsNullOrEmpty(ext) Then Exit Sub
        If removeNumExtension Then
            If IsNumeric(ext) Then
                fn = Path.GetFileNameWithoutExtension(fileName)
                ' The numeric suffix is only dropped when what remains still has a dot after its
                ' first character. "a.3" keeps its name and gives ext "3".
                If fn.IndexOf(".") > 0 Then
                    fileNameWithOutNumExtension = fn
                    ext = Path.GetExtension(fn)
                End If
            End If
        End If
        ' Path.GetExtension includes the leading dot, so it is removed here.
        ext = ext.Substring(1)
    End Sub

    ''' <summary>
    ''' Renames the document's display name and user file name after checking the id, the rename
    ''' right and the uniqueness of the file name.
    ''' </summary>
    Private Sub RenameDoc(docId As String, docName As String, fileName As String)
        If Not Regex.IsMatch(docId, "^\d+$") OrElse String.IsNullOrEmpty(docName) OrElse String.IsNullOrEmpty(fileName) Then
            JsonError(-1, mRm.GetString("S04001"))
        End If
        Dim docIdAsInt As Integer = CInt(docId)
        Dim folder As DmFolder = New DmFolder(thisConn.m_stateForEsCore3, "")
        Dim doc As DmDoc = New DmDoc(thisConn.m_stateForEsCore3, "")
        If Not doc.GetOne(docIdAsInt, True) Then
            JsonError(doc.ErrNumber, doc.ErrDescription)
            Exit Sub
        End If
        Dim auth As DmFolderUseAuth = New DmFolderUseAuth(True, True)
        folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, doc.folderId)
        ' Rename needs write rights on the folder and a document whose state is 0.
        Dim docAuthInfo As DocAuth = GetDocAuth(doc, auth.w, auth.m)
        If Not docAuthInfo.CanRename Then JsonError(-1, mRm.GetString("S04030"))
        ' When nothing changes, answers with count 0 and does no database work.
        If docName = doc.docName And fileName = doc.filenameUser Then
            Json(New With {.result = True, .count = 0})
            Exit Sub
        End If
        If Not doc.CheckFileUserNameIsUnique(fileName) Then
            JsonError(doc.ErrNumber, doc.ErrDescription)
            Exit Sub
        End If
        Dim fn As String = fileName
        ' Recomputes doc.ext from the new file name before Rename. For caxDocType 2, a trailing
        ' numeric extension is skipped, as in Add.
        GetFileNameAndExt(fileName, fn, doc.ext, doc.caxDocType = 2)
        If Not doc.Rename(docName, fileName) Then JsonError(doc.ErrNumber, doc.ErrDescription)
        Json(New With {.result = True, .count = 1})
    End Sub

    ''' <summary>
    ''' Checks out every listed document the user may check out. Others are skipped silently, and
    ''' count reports how many were taken.
    ''' </summary>
    Private Sub CheckOut(docId As String)
        If Not Regex.IsMatch(docId, "^[\d,]+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim s As String = docId
        Dim ids As String() = s.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

        Dim docId2 As Integer
        Dim auth As DmFolderUseAuth
        Dim folderAuths As New Dictionary(Of Integer, DmFolderUseAuth)

        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        Dim docList As New List(Of DmDoc)
        Dim doc As DmDoc
        Dim docAuthInfo As DocAuth
        For Each idText In ids
            docId2 = CInt(idText)
            doc = New DmDoc(thisConn.m_stateForEsCore3, "")
            If Not doc.GetOne(docId2, True) Then JsonError(doc.ErrNumber, doc.ErrDescription)
            If Not folderAuths.ContainsKey(doc.folderId) Then
                auth = New DmFolderUseAuth(True, True)
                folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, doc.folderId)
                folderAuths.Add(doc.folderId, auth)
            End If
            auth = folderAuths(doc.folderId)
            docAuthInfo = GetDocAuth(doc, auth.w, auth.m)
            If docAuthInfo.CanCheckOut Then docList.Add(doc)
        Next
        ' Document sizes are kept as separate G, M and KB parts. They are summed per part here and
        ' turned into kilobytes below.
        Dim fromIspFullSizeG As Integer = 0
        Dim fromIspFullSizeM As Integer = 0
        Dim fromIspFullSizeKB As Integer = 0
        ' DriveInfo takes the drive letter of the working directory, so the space check applies to
        ' the disk the files will be written to.
        Dim ispDriveInfo As New System.IO.DriveInfo(WorkDir.Substring(0, 1))
        For Each d In docList
            '累加主版本大小
            fromIspFullSizeG = fromIspFullSizeG + d.sizeG
            fromIspFullSizeM = fromIspFullSizeM + d.sizeM
            fromIspFullSizeKB = fromIspFullSizeKB + d.sizeKB
        Next
        ' Total KB = G*1048576 + M*1024 + KB. For example 1 G, 2 M and 3 KB give 1050627 KB,
        ' compared against the free bytes divided by 1024.
        If fromIspFullSizeG * 1024 * 1024 + fromIspFullSizeM * 1024 + fromIspFullSizeKB > ispDriveInfo.TotalFreeSpace / 1024 Then
            JsonError(-1, mRm.GetString("S04130"))
        End If

        ' Check-outs start only after the space check covers the whole selection.
        For Each d In docList
            If Not d.CheckOut(WorkDir) Then
                JsonError(d.ErrNumber, d.ErrDescription)
            End If
        Next
        Dim obj = New With {.result = True, .count = docList.Count}
        Json(obj)
    End Sub

    ''' <summary>
    ''' Registers a file already placed under WorkDir\folder path as a new document in folder fid,
    ''' and can check it out at once. Every reply carries fn, so the client can match answers to
    ''' files.
    ''' </summary>
    Private Sub Add(fid As String, fn As String, [type] As String, name As String, Optional chkout As Boolean = False)
        If Not Regex.IsMatch(fid, "^\d+$") OrElse Not Regex.IsMatch([type], "^\d+$") Then
            Json(New With {.result = False, .fn = fn, .message = mRm.GetString("S04001")})
        End If
        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        If Not folder.GetOne(CInt(fid)) Then Json(New With {.result = False, .fn = fn, .message = folder.ErrDescription})
        Dim auth As New DmFolderUseAuth(True, True)
        folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, CInt(fid))
        If Not auth.w AndAlso Not auth.m Then Json(New With {.result = False, .fn = fn, .message = mRm.GetString("S04030")})
        ' The folder directory gets a trailing separator so that "...\a\" cannot be matched by a
        ' sibling such as "...\ab\".
        Dim folderDir = Path.GetFullPath(WorkDir & "\" & folder.pathName).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fn2 = WorkDir & "\" & folder.pathName & "\" & fn
        ' A name such as "..\x.dwg" resolves outside the folder directory and is refused.
        If Not Path.GetFullPath(fn2).StartsWith(folderDir, StringComparison.OrdinalIgnoreCase) Then
            Json(New With {.result = False, .fn = fn, .message = mRm.GetString("S04001")})
        End If
        Dim fi = New FileInfo(fn2)
        If Not fi.Exists Then Json(New With {.result = False, .fn = fn, .message = (New CesError()).GetErrMsg(mRm.GetString("S04115"), fn)})
        Dim doc As New DmDoc(thisConn.m_stateForEsCore3, "")
        With doc
            .repositoryId = folder.repositoryId
            .folderId = folder.folderId
            .docName = Trim(name)
            .filenameUser = fn
            .caxDocType = CInt([type])
            .crc = "crc"
            ' filenameUser is both input and output. For caxDocType 2 a trailing numeric extension
            ' is dropped from the stored name, and the extension before it becomes ext.
            Me.GetFileNameAndExt(.filenameUser, .filenameUser, .ext, .caxDocType = 2)
            .pathId = folder.pathId
            .pathName = folder.pathName
            ' Splits the byte length into G, M and KB parts. 3000000 bytes gives G 0, M 2 (3000000
            ' \ 1048576) and KB 882 (ceiling of 2929.7 is 2930, mod 1024), which sums back to 2930
            ' KB.
            .sizeG = fi.Length \ 1073741824
            .sizeM = fi.Length \ 1048576 Mod 1024
            .sizeKB = CLng(Math.Ceiling(fi.Length / 1024) Mod 1024)
        End With
        If Not doc.CheckFileUserNameIsUnique("") Then Json(New With {.result = False, .fn = fn, .message = doc.ErrDescription})
        If Not doc.Add(fn2, False, "", "", "", "") Then Json(New With {.result = False, .fn = fn, .message = doc.ErrDescription})
        If chkout Then
            ' By this point the document has already been added, so a failed check-out still
            ' replies with result True and carries only the message.
            If Not doc.CheckOut(WorkDir) Then
                Json(New With {.result = True, .fn = fn, .message = doc.ErrDescription})
            End If
        End If
        Json(New With {.result = True, .fn = fn})
    End Sub

    ''' <summary>
    ''' Saves the first posted file into WorkDir under the folder's path and replies with its name
    ''' and size. The DmDoc is built only to check that the file name is unique in the folder.
    ''' </summary>
    Private Sub UploadNew(fid As String)
        If Not System.Text.RegularExpressions.Regex.IsMatch(fid, "^\d+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        If Not folder.GetOne(CInt(fid)) Then JsonError(folder.ErrNumber, folder.ErrDescription)
        Dim auth As New DmFolderUseAuth(True, True)
        folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, CInt(fid))
        ' A folder with neither write nor manage rights refuses uploads.
        If Not auth.w AndAlso Not auth.m Then JsonError(-1, mRm.GetString("S04030"))
        If Request.Files.Count = 0 Then Json(New With {.result = False, .message = ""})

        Dim doc As New DmDoc(thisConn.m_stateForEsCore3, "")
        With doc
            .repositoryId = folder.repositoryId
            .folderId = folder.folderId
            ' Path.GetFileName keeps only the last segment when a client sends a full local path
            ' as the file name.
            .docName = System.IO.Path.GetFileNameWithoutExtension(Request.Files(0).FileName)
            .filenameUser = System.IO.Path.GetFileName(Request.Files(0).FileName)
            .crc = "crc"
            .pathId = folder.pathId
            .pathName = folder.pathName
        End With
        If Not doc.CheckFileUserNameIsUnique("") Then JsonError(doc.ErrNumber, doc.ErrDescription)
        Dim postedFile = Request.Files(0)
        Dim p = WorkDir & "\" & folder.pathName & "\" & doc.filenameUser
        If Not Directory.Exists(System.IO.Path.GetDirectoryName(p)) Then
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(p))
        End If
        ' A read-only file cannot be deleted, so the flag is cleared first. Cancel marks local
        ' copies read-only.
        If File.Exists(p) Then
            Dim info = New FileInfo(p)
            info.IsReadOnly = False
            info.Delete()
        End If
        postedFile.SaveAs(p)
        Json(New With {.result = True, .name = doc.filenameUser, .size = postedFile.ContentLength})
    End Sub

    ''' <summary>
    ''' Overwrites the local working copy of a document with the posted file, so a following
    ''' check-in uses the new content.
    ''' </summary>
    Private Sub Upload(docId As String)
        If Not System.Text.RegularExpressions.Regex.IsMatch(docId, "^\d+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")

        Dim docId2 As Integer = CInt(docId)
        Dim doc As New DmDoc(thisConn.m_stateForEsCore3, "")
        If Not doc.GetOne(docId2, True) Then
            JsonError(doc.ErrNumber, doc.ErrDescription)
            Exit Sub
        End If
        Dim auth As New DmFolderUseAuth(True, True)
        folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, doc.folderId)
        Dim docAuthInfo = GetDocAuth(doc, auth.w, auth.m)
        If Not docAuthInfo.CanCheckIn Then JsonError(-1, mRm.GetString("S04030"))
        ' With no posted file, no reply is written.
        If Request.Files.Count = 0 Then Exit Sub
        Dim postedFile = Request.Files(0)
        If Not Directory.Exists(System.IO.Path.GetDirectoryName(doc.localPath)) Then
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(doc.localPath))
        End If
        postedFile.SaveAs(doc.localPath)
        Json(New With {.result = True, .name = doc.filenameUser, .size = postedFile.ContentLength})
    End Sub

    ''' <summary>
    ''' Checks in each listed document from its local path. The "mark" query value is passed as the
    ''' check-in text, and kc comes from the "kc" query value.
    ''' </summary>
    Private Sub CheckIn(docId As String)
        If Not Regex.IsMatch(docId, "^[\d,]+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim mark As String = Request.QueryString("mark")
        ' Compared case-insensitively, so "True" and "TRUE" also count.
        Dim kc As Boolean = Request.QueryString("kc").ToLower() = "true"
        Dim s As String = docId
        Dim ids As String() = s.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

        Dim docId2 As Integer
        Dim auth As DmFolderUseAuth
        Dim folderAuths As New Dictionary(Of Integer, DmFolderUseAuth)

        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        Dim doc As DmDoc
        Dim docAuthInfo As DocAuth
        For Each idText In ids
            docId2 = CInt(idText)
            doc = New DmDoc(thisConn.m_stateForEsCore3, "")
            If Not doc.GetOne(docId2, True) Then JsonError(doc.ErrNumber, doc.ErrDescription)
            If Not folderAuths.ContainsKey(doc.folderId) Then
                auth = New DmFolderUseAuth(True, True)
                folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, doc.folderId)
                folderAuths.Add(doc.folderId, auth)
            End If
            auth = folderAuths(doc.folderId)
            docAuthInfo = GetDocAuth(doc, auth.w, auth.m)
            ' Unlike CheckOut, a document lacking the right stops the batch with an error instead
            ' of being skipped.
            If Not docAuthInfo.CanCheckIn Then JsonError(-1, mRm.GetString("S04030"))
            If Not doc.CheckIn(doc.localPath, kc, mark, "", "") Then JsonError(doc.ErrNumber, doc.ErrDescription)
        Next

        Dim obj = New With {.result = True}
        Json(obj)
    End Sub

    ''' <summary>
    ''' Cancels check-out for every listed document the user may cancel, then marks the local copy
    ''' read-only.
    ''' </summary>
    Private Sub Cancel(docId As String)
        If Not Regex.IsMatch(docId, "^[\d,]+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim s As String = docId
        Dim ids As String() = s.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

        Dim docId2 As Integer
        Dim auth As DmFolderUseAuth
        Dim folderAuths As New Dictionary(Of Integer, DmFolderUseAuth)

        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        Dim docList As New List(Of DmDoc)
        Dim doc As DmDoc
        Dim docAuthInfo As DocAuth
        For Each idText In ids
            docId2 = CInt(idText)
            doc = New DmDoc(thisConn.m_stateForEsCore3, "")
            If Not doc.GetOne(docId2, True) Then JsonError(doc.ErrNumber, doc.ErrDescription)
            If Not folderAuths.ContainsKey(doc.folderId) Then
                auth = New DmFolderUseAuth(True, True)
                folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, doc.folderId)
                folderAuths.Add(doc.folderId, auth)
            End If
            auth = folderAuths(doc.folderId)
            docAuthInfo = GetDocAuth(doc, auth.w, auth.m)
            If docAuthInfo.CanCancelCheckOut Then docList.Add(doc)
        Next
        For Each d In docList
            If Not d.CancelCheckOut Then JsonError(d.ErrNumber, d.ErrDescription)
            ' Errors while setting the read-only flag are swallowed, so a missing or locked local
            ' file does not fail the request.
            Try
                Dim fi = New FileInfo(d.localPath)
                If fi.Exists Then fi.IsReadOnly = True
            Catch ex As Exception
            End Try
        Next

        Dim obj = New With {.result = True, .count = docList.Count}
        Json(obj)
    End Sub

    Private Sub Delete(docId As String)
        If Not Regex.IsMatch(docId, "^[\d,]+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim s As String = docId
        Dim ids As String() = s.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

        Dim docId2 As Integer
        Dim auth As DmFolderUseAuth
        Dim folderAuths As New Dictionary(Of Integer, DmFolderUseAuth)

        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        Dim docList As New List(Of DmDoc)
        Dim doc As DmDoc
        Dim docAuthInfo As DocAuth
        For Each idText In ids
            docId2 = CInt(idText)
            doc = New DmDoc(thisConn.m_stateForEsCore3, "")
            If Not doc.GetOne(docId2, True) Then JsonError(doc.ErrNumber, doc.ErrDescription)
            If Not folderAuths.ContainsKey(doc.folderId) Then
                auth = New DmFolderUseAuth(True, True)
                folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, doc.folderId)
                folderAuths.Add(doc.folderId, auth)
            End If
            auth = folderAuths(doc.folderId)
            docAuthInfo = GetDocAuth(doc, auth.w, auth.m)
            If docAuthInfo.CanDelete Then docList.Add(doc)
        Next
        For Each d In docList
            ' A failed Delete is reported only when ErrNumber is 10061 or 10035. Any other failure
            ' falls through, and the document still counts in count.
            If Not d.Delete AndAlso (d.ErrNumber = 10061 Or d.ErrNumber = 10035) Then JsonError(d.ErrNumber, d.ErrDescription)
        Next

        Dim obj = New With {.result = True, .count = docList.Count}
        Json(obj)
    End Sub

    ''' <summary>
    ''' Lists id and name of each repository the user can manage, for the search form.
    ''' </summary>
    Private Sub GetSearchRepositorys()
        Dim reps = New DmRepositorys(thisConn.m_stateForEsCore3, "")
        If Not reps.GetAllCanManage(thisConn.m_stateForEsCore3.loginInfo.userId) Then JsonError(reps.ErrNumber, reps.ErrDescription)
        Dim data = New List(Of Object)
        For Each r In reps.List
            data.Add(New With {.id = r.repositoryId, .name = r.name})
        Next
        Dim obj = New With {.result = True, .list = data}
        Json(obj)
    End Sub

    Private Sub GetFolder(fid As String)
        If Not System.Text.RegularExpressions.Regex.IsMatch(fid, "^[\d,]+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        If Not folder.GetOne(CInt(fid)) Then JsonError(folder.ErrNumber, folder.ErrDescription)
        ' w is true when the user may write or manage the folder. hasCheckout comes from
        ' checkHasCheckOut.
        Json(New With {.result = True, .id = folder.folderId, .repId = folder.repositoryId, .name = folder.folderName, .hasCheckout = folder.checkHasCheckOut(), .path = folder.pathName, .w = (folder.useAuth.w OrElse folder.useAuth.m)})
    End Sub

    ''' <summary>
    ''' Lists documents in the folder and its subfolders. A filter of "cancheckin" or "cancheckout"
    ''' keeps only documents with that right; any other value, including none, keeps all.
    ''' </summary>
    Private Sub ListDocByFolderId(fid As String, filter As String)
        If Not System.Text.RegularExpressions.Regex.IsMatch(fid, "^[\d]+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim filterDoc = New DmDocs(thisConn.m_stateForEsCore3, "", False)
        Dim docs As New List(Of Object)
        Dim auth As DmFolderUseAuth
        Dim folderAuths As New Dictionary(Of Integer, DmFolderUseAuth)

        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        Dim docAuthInfo As DocAuth
        If Not filterDoc.GetAllInFolderIncludeSubDir(CInt(fid), True) Then JsonError(filterDoc.ErrNumber, filterDoc.ErrDescription)
        For Each d In filterDoc.List
            If Not folderAuths.ContainsKey(d.folderId) Then
                auth = New DmFolderUseAuth(True, True)
                folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, d.folderId)
                folderAuths.Add(d.folderId, auth)
            End If
            auth = folderAuths(d.folderId)
            docAuthInfo = GetDocAuth(d, auth.w, auth.m)

            ' Continue For skips the document. Only the final Else adds it.
            If filter = "cancheckin" AndAlso Not docAuthInfo.CanCheckIn Then
                Continue For
            ElseIf filter = "cancheckout" AndAlso Not docAuthInfo.CanCheckOut Then
                Continue For
            Else
                docs.Add(GetDocForBind(d, auth.w, auth.m))
            End If
        Next
        Dim obj = New With {.result = True, .list = docs}
        Json(obj)
    End Sub

    ''' <summary>
    ''' Creates a subfolder under fid. The reply carries the parent's id and the parent's own parent
    ''' id.
    ''' </summary>
    Private Sub CreateFolder(fid As String, folderName As String)
        If Not System.Text.RegularExpressions.Regex.IsMatch(fid, "^[\d,]+$") OrElse String.IsNullOrEmpty(folderName) Then
            JsonError(-1, mRm.GetString("S04001"))
        End If
        ' Refuses names containing any of \ / * ? < > | ' or a double quote.
        If System.Text.RegularExpressions.Regex.IsMatch(folderName, "[\\/\*\?<>\|'""]+") Then
            JsonError(-1, mRm.GetString("S04060"))
        End If
        Dim parentFolder As New DmFolder(thisConn.m_stateForEsCore3, "")
        If Not parentFolder.GetOne(CInt(fid)) Then JsonError(parentFolder.ErrNumber, parentFolder.ErrDescription)
        ' Creating a subfolder needs write or manage rights on the parent.
        If Not parentFolder.useAuth.w AndAlso Not parentFolder.useAuth.m Then
            JsonError(-1, mRm.GetString("S04030"))
        End If
        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        folder.repositoryId = parentFolder.repositoryId
        folder.parentPathId = parentFolder.pathId
        folder.parentPathName = parentFolder.pathName
        folder.parentFolderId = parentFolder.folderId
        folder.folderName = folderName
        If Not folder.CheckNameIsUnique() Then JsonError(folder.ErrNumber, folder.ErrDescription)
        If Not folder.Save Then JsonError(folder.ErrNumber, folder.ErrDescription)
        Dim obj = New With {.result = True, .id = parentFolder.folderId, .parentId = parentFolder.parentFolderId}

        Json(obj)
    End Sub

    ''' <summary>
    ''' Renames a folder; the new name comes from the "foldername" query value.
    ''' </summary>
    Private Sub RenameFolder(fid As String)
        Dim folderName = Request.QueryString("foldername")
        If Not System.Text.RegularExpressions.Regex.IsMatch(fid, "^[\d,]+$") OrElse String.IsNullOrEmpty(folderName) Then
            JsonError(-1, mRm.GetString("S04001"))
        End If
        If System.Text.RegularExpressions.Regex.IsMatch(folderName, "[\\/\*\?<>\|'""]+") Then
            JsonError(-1, mRm.GetString("S04060"))
        End If
        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        If Not folder.GetOne(CInt(fid)) Then JsonError(folder.ErrNumber, folder.ErrDescription)
        If Not folder.useAuth.w AndAlso Not folder.useAuth.m Then
            JsonError(-1, mRm.GetString("S04030"))
        End If
        ' A folder that holds checked-out documents cannot be renamed.
        If folder.checkHasCheckOut() Then
            JsonError(-1, mRm.GetString("S04059"))
        End If
        folder.folderName = folderName
        If Not folder.CheckNameIsUnique() Then JsonError(folder.ErrNumber, folder.ErrDescription)
        If Not folder.Save Then JsonError(folder.ErrNumber, folder.ErrDescription)
        Dim obj = New With {.result = True, .id = folder.folderId, .parentId = folder.parentFolderId}
        Json(obj)
    End Sub

    ''' <summary>
    ''' Deletes a folder when the user may write or manage it. Replies with its id and parent id.
    ''' </summary>
    Private Sub DeleteFolder(fid As String)
        If Not System.Text.RegularExpressions.Regex.IsMatch(fid, "^[\d,]+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        If Not folder.GetOne(CInt(fid)) Then JsonError(folder.ErrNumber, folder.ErrDescription)
        If Not folder.useAuth.w AndAlso Not folder.useAuth.m Then
            JsonError(-1, mRm.GetString("S04030"))
        End If
        If Not folder.Delete() Then JsonError(folder.ErrNumber, folder.ErrDescription)
        Dim obj = New With {.result = True, .id = folder.folderId, .parentId = folder.parentFolderId}

        Json(obj)
    End Sub

    ''' <summary>
    ''' Cancels every check-out the user may cancel in the folder and its subfolders. count includes
    ''' only those cancelled.
    ''' </summary>
    Private Sub CancelFolder(fid As String)
        If Not System.Text.RegularExpressions.Regex.IsMatch(fid, "^[\d]+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim filterDoc = New DmDocs(thisConn.m_stateForEsCore3, "", False)
        Dim docs As New List(Of Object)
        Dim auth As DmFolderUseAuth
        Dim folderAuths As New Dictionary(Of Integer, DmFolderUseAuth)

        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        Dim docAuthInfo As DocAuth
        Dim cancelCount = 0
        If Not filterDoc.GetAllInFolderIncludeSubDir(CInt(fid), True) Then JsonError(filterDoc.ErrNumber, filterDoc.ErrDescription)
        For Each d In filterDoc.List
            If Not folderAuths.ContainsKey(d.folderId) Then
                auth = New DmFolderUseAuth(True, True)
                folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, d.folderId)
                folderAuths.Add(d.folderId, auth)
            End If
            auth = folderAuths(d.folderId)
            docAuthInfo = GetDocAuth(d, auth.w, auth.m)
            If docAuthInfo.CanCancelCheckOut Then
                If Not d.CancelCheckOut() Then JsonError(d.ErrNumber, d.ErrDescription)
                cancelCount = cancelCount + 1
            End If
        Next
        Dim obj = New With {.result = True, .count = cancelCount}
        Json(obj)
    End Sub

    ''' <summary>
    ''' Builds the folder tree keyed by "n" plus the parent id. Folders whose parent is not among
    ''' those returned become roots under "n0".
    ''' </summary>
    Private Sub FolderTree(Optional canWrite = False)
        Dim UserAuthTypes As New DmFolders(thisConn.m_stateForEsCore3, "")
        If Not UserAuthTypes.GetAllWithAuth(thisConn.m_stateForEsCore3.loginInfo.userId, canWrite, True, "") Then JsonError(UserAuthTypes.ErrNumber, UserAuthTypes.ErrDescription)
        Dim dic As New Dictionary(Of Integer, List(Of Object))
        Dim parents As New List(Of Integer)
        Dim idHashTable As New Hashtable
        ' Groups the folders by parent. idHashTable records every returned id, to tell which
        ' parents are visible.
        For Each ft In UserAuthTypes.List
            If Not dic.ContainsKey(ft.parentFolderId) Then dic.Add(ft.parentFolderId, New List(Of Object))
            dic(ft.parentFolderId).Add(New With {.id = ft.folderId, .name = ft.folderName})
            idHashTable.Add(ft.folderId, Nothing)
        Next
        Dim l = New List(Of Object)
        ' Folders 1 (parent 0), 2 and 3 (parent 1) give {0:[1], 1:[2,3]}. Since 0 is not a
        ' returned id, the result is n0=[1] and n1=[2,3]. A folder whose hidden parent is 4 joins
        ' n0 as well.
        For Each k In dic.Keys
            If Not idHashTable.ContainsKey(k) Then
                l.AddRange(dic(k))
                parents.Add(k)
            End If
        Next
        ' Parent ids are removed after the loop, because a dictionary cannot be changed while its
        ' keys are enumerated.
        For Each p In parents
            dic.Remove(p)
        Next
        Dim obj = New Dictionary(Of String, Object)
        obj.Add("n0", l)
        For Each i In dic.Keys
            obj.Add("n" & i, dic(i))
        Next

        Json(New With {.result = True, .list = obj})
    End Sub

    Private Sub Move(docId As String)
        Dim fid As Integer
        ' The target folder comes from the "fid" query value and must parse as an Integer.
        If Not Integer.TryParse(Request.QueryString("fid"), fid) OrElse Not Regex.IsMatch(docId, "^[\d,]+$") Then JsonError(-1, mRm.GetString("S04001"))
        Dim s As String = docId
        Dim ids As String() = s.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

        Dim docId2 As Integer
        Dim auth As DmFolderUseAuth
        Dim folderAuths As New Dictionary(Of Integer, DmFolderUseAuth)

        Dim folder As New DmFolder(thisConn.m_stateForEsCore3, "")
        Dim docList As New List(Of DmDoc)
        Dim doc As DmDoc
        Dim docAuthInfo As DocAuth
        auth = New DmFolderUseAuth(True, True)
        folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, fid)
        ' The target folder needs write or manage rights before any document is examined.
        If Not auth.w And Not auth.m Then JsonError(-1, mRm.GetString("S04030")) : Exit Sub

        For Each idText In ids
            docId2 = CInt(idText)
            doc = New DmDoc(thisConn.m_stateForEsCore3, "")
            If Not doc.GetOne(docId2, True) Then JsonError(doc.ErrNumber, doc.ErrDescription)
            ' Documents already in the target folder are skipped. Each other document needs
            ' CanMove, judged by rights in its current folder.
            If doc.folderId <> fid Then
                If Not folderAuths.ContainsKey(doc.folderId) Then
                    auth = New DmFolderUseAuth(True, True)
                    folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, doc.folderId)
                    folderAuths.Add(doc.folderId, auth)
                End If
                auth = folderAuths(doc.folderId)
                docAuthInfo = GetDocAuth(doc, auth.w, auth.m)
                If docAuthInfo.CanMove Then docList.Add(doc)
            End If
        Next
        For Each d In docList
            If Not d.ChangeFolder(fid) Then JsonError(d.ErrNumber, d.ErrDescription)
        Next
        Dim obj = New With {.result = True, .count = docList.Count}
        Json(obj)
    End Sub

    ''' <summary>
    ''' The pager passes a 0-based page index.
    ''' </summary>
    Protected Sub uoPager_OnPageIndexChange(sender As Object, index As Integer) Handles uoPager.PageIndexChange
        LoadData(index)
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '判断数据库连接的合法性
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, Global.ESWeb10.Resources.res.S00272, True)
            If Not mRm Is Nothing Then DataBind()
            Exit Sub
        End If
        ' Must be filled before any action, because GetDocForBind indexes it.
        m_cstCaxDocType = New String() {mRm.GetString("S04027"), mRm.GetString("S04026"), mRm.GetString("S04025"), mRm.GetString("S04024")}

        ' An empty or unknown action runs nothing here, and only the grid is prepared.
        Dim act As String = Request.QueryString("action")
        If act = "open" Then
            Open(Request.QueryString("docid"), "")
        ElseIf act = "view" Then
            Open(Request.QueryString("docid"), Request.QueryString("ver"))
        ElseIf act = "list" Then
            ListDocByIds(Request.QueryString("docid"))
        ElseIf act = "checkout" Then
            CheckOut(Request.QueryString("docid"))
        ElseIf act = "rename" Then
            RenameDoc(Request.QueryString("docid"), Request.QueryString("docname"), Request.QueryString("filename"))
        ElseIf act = "delete" Then
            Delete(Request.QueryString("docid"))
        ElseIf act = "cancel" Then
            Cancel(Request.QueryString("docid"))
        ElseIf act = "foldertree" Then
            FolderTree(True)
        ElseIf act = "getfolderdocs" Then
            ListDocByFolderId(Request.QueryString("fid"), Request.QueryString("filter"))
        ElseIf act = "getreps" Then
            GetSearchRepositorys()
        ElseIf act = "getfolder" Then
            GetFolder(Request.QueryString("fid"))
        ElseIf act = "createfolder" Then
            CreateFolder(Request.QueryString("fid"), Request.QueryString("foldername"))
        ElseIf act = "renamefolder" Then
            RenameFolder(Request.QueryString("fid"))
        ElseIf act = "deletefolder" Then
            DeleteFolder(Request.QueryString("fid"))
        ElseIf act = "cancelfolder" Then
            CancelFolder(Request.QueryString("fid"))
        ElseIf act = "move" Then
            Move(Request.QueryString("docid"))
        ElseIf act = "upload" Then
            Upload(Request.QueryString("docid"))
        ElseIf act = "uploadnew" Then
            UploadNew(Request.QueryString("fid"))
        ElseIf act = "add" Then
            Add(Request.QueryString("fid"), Request.QueryString("fn"), Request.QueryString("type"), Request.QueryString("name"), Request.QueryString("chkout") = "true")
        ElseIf act = "checkin" Then
            CheckIn(Request.QueryString("docid"))
        End If
        thisstyle = CType(Session("GridStyleStructure"), inc.styleInfo)
        If Not IsPostBack Then
            If Not mRm Is Nothing Then DataBind()
            ViewState("sortdbGrid1") = ""
            ViewState("CurrentPageIndex") = 0
            Dim pageText As String = Request.QueryString("page")
            ' The "page" query value is 1-based and is turned into a 0-based index for LoadData.
            If String.IsNullOrEmpty(pageText) OrElse Not Regex.IsMatch(pageText, "\d+") Then pageText = "1"
            LoadData(CInt(pageText) - 1)
        End If
    End Sub

    ''' <summary>
    ''' Per-document rights computed by GetDocAuth and sent to the client in compact letter form.
    ''' </summary>
    Private Class DocAuth

        Property CanCheckOut As Boolean
        Property CanCheckIn As Boolean
        Property CanCancelCheckOut As Boolean
        Property CanMove As Boolean
        Property CanDelete As Boolean
        Property CanRename As Boolean
        ''' <summary>
        ''' One letter per granted right, in fixed order. A free document with write rights gives
        ''' "omdr" (check-out, move, delete, rename).
        ''' </summary>
        Public Function ToAuthString()
            Return IIf(CanCheckOut, "o", "") _
            & IIf(CanCheckIn, "i", "") _
            & IIf(CanCancelCheckOut, "c", "") _
            & IIf(CanMove, "m", "") _
            & IIf(CanDelete, "d", "") _
            & IIf(CanRename, "r", "")
        End Function

    End Class

    ''' <summary>
    ''' Builds the anonymous row object used in both JSON lists and grid binding.
    ''' </summary>
    Private Function GetDocForBind(ByRef doc As DmDoc, Optional w As Boolean = False, Optional m As Boolean = False)
        Dim auth = GetDocAuth(doc, w, m)
        ' ico is empty when state is 0 or no user holds the check-out. It is "checkout" when the
        ' current user holds it with matching kk values, and "lock" otherwise.
        Return New With {.docId = doc.docId _
                        , .authString = auth.ToAuthString, .ico = IIf(doc.state = 0 Or doc.checkoutById = 0, "", IIf(doc.checkoutById = thisConn.m_stateForEsCore3.loginInfo.userId And doc.CheckOut_kk = doc.LocalCheckOut_kk, "checkout", "lock")) _
                        , .docName = doc.docName, .pathName = doc.pathName _
                        , .filenameUser = doc.filenameUser, .docTypeText = m_cstCaxDocType(doc.caxDocType) _
                        , .docStateText = IIf(auth.CanCheckIn, mRm.GetString("S04009"), IIf(Not doc.state = 0, mRm.GetString("S04008"), "")) _
                        , .version = doc.version, .lastOperateTime = doc.lastOperateTime.ToString(), .docLocalPath = String.Empty _
                        , .checkoutByName = doc.checkoutByName, .path = doc.pathName & "\" & doc.filenameUser}
    End Function

    ''' <summary>
    ''' Derives rights from the folder flags w and m and the document's check-out fields. A Boolean
    ''' True converts to -1, so "w &lt;&gt; 0" is just w.
    ''' </summary>
    Private Function GetDocAuth(ByRef doc As DmDoc, Optional w As Boolean = False, Optional m As Boolean = False) As DocAuth
        Dim docAuthInfo = New DocAuth()
        ' Check-out, delete, rename and move are granted only with write rights and state 0.
        docAuthInfo.CanCheckOut = w <> 0 AndAlso doc.state = 0
        ' Check-in needs write rights, non-zero state, and a check-out by this user with the same
        ' kk value as locally. It must also come from this computer name and an IP contained in
        ' CheckOutComputerIp.
        docAuthInfo.CanCheckIn = w <> 0 AndAlso doc.state <> 0 _
                AndAlso doc.checkoutById = thisConn.m_stateForEsCore3.loginInfo.userId _
                AndAlso doc.CheckOut_kk = doc.LocalCheckOut_kk _
                AndAlso doc.CheckOutComputerName = thisConn.m_stateForEsCore3.clientInfo.computerName _
                AndAlso doc.CheckOutComputerIp.Contains(thisConn.m_stateForEsCore3.clientInfo.ip)
        docAuthInfo.CanDelete = w <> 0 AndAlso doc.state = 0
        ' The user holding the check-out may cancel with write rights. A manager may cancel any
        ' document with non-zero state.
        docAuthInfo.CanCancelCheckOut = (w <> 0 AndAlso doc.state <> 0 AndAlso doc.checkoutById = thisConn.m_stateForEsCore3.loginInfo.userId) _
                OrElse (m <> 0 AndAlso doc.state <> 0)
        docAuthInfo.CanRename = w <> 0 AndAlso doc.state = 0
        docAuthInfo.CanMove = w <> 0 AndAlso doc.state = 0
        docAuthInfo.CanDelete = w <> 0 AndAlso doc.state = 0
        Return docAuthInfo
    End Function

    ''' <summary>
    ''' With query=true, runs a search from query values; otherwise lists the folder given by fid,
    ''' or 0 when missing. Then computes rights per row and binds the grid and pager.
    ''' </summary>
    Protected Sub LoadData(Optional pageIndex As Integer = 0)
        Dim redirectFolderid = Request.QueryString("fid")
        If String.IsNullOrEmpty(redirectFolderid) Then redirectFolderid = "0"


        Dim fc As FindCond = Nothing
        If Request.QueryString("query") = "true" Then
            fc = New FindCond
            fc.UserId = thisConn.m_stateForEsCore3.loginInfo.userId

            '分类的处理
            Integer.TryParse(Request.QueryString("rep"), fc.DMId)
            fc.Folder = Request.QueryString("dir")
            fc.DocName = Request.QueryString("dn")
            fc.FileName = Request.QueryString("fn")

            '默认开始时间与结束时间的设置
            fc.BeginTime = "1900-1-1 00:00:00"
            fc.EndTime = "9999-12-31 23:59:59"

            Dim tmp As DateTime
            If DateTime.TryParse(Request.QueryString("tf"), tmp) Then fc.BeginTime = tmp
            ' The end date is moved to the last second of its day, so documents from that whole
            ' day are included.
            If DateTime.TryParse(Request.QueryString("tt"), tmp) Then fc.EndTime = tmp.Date.Add(CDate("23:59:59").TimeOfDay)

            fc.CheckInName = Request.QueryString("lu")
            fc.CheckInMes = Request.QueryString("mark")
        End If

        Dim fid As Integer = CInt(redirectFolderid)
        Dim pageSize As Integer = thisstyle.pageSize '每页显示的记录数目
        Dim totalPageCount As Integer = 0   '存储总的页数
        Dim totalcount As Integer = 0   '存储的总的记录数
        Dim orderstr As String = String.Empty '排序的sql语句
        Dim strFieldName As String '用于排序的字段		 
        Dim sortType As System.Windows.Forms.SortOrder '排序的方式	

        ' 设置好排序语句
        publicCls.getOrderInfo(ViewState("sortdbGrid1"), orderstr, sortType)
        Dim pager = New DmDocs(thisConn.m_stateForEsCore3, "", False)
        Dim folder = New DmFolder(thisConn.m_stateForEsCore3, "")
        If Not fc Is Nothing Then
            pager.findCond = fc
            ' The queries take a 1-based page number, so pageIndex + 1.
            If Not pager.FindAll(pageSize, pageIndex + 1, orderstr, sortType, totalcount, True) Then
                errWindow.errDebug(Me, pager.ErrNumber, pager.ErrDescription, True)
                Exit Sub
            End If
        Else
            ' Whether subfolder documents are included follows the user's ShowSubDirFile option.
            If Not pager.GetAllInFolderIncludeSubDir(fid, thisConn.m_stateForEsCore3.loginInfo.userId, "", pageSize, pageIndex + 1, _
                                                     orderstr, sortType, totalcount, True, thisConn.m_oUserOption.ShowSubDirFile) Then
                errWindow.errDebug(Me, pager.ErrNumber, pager.ErrDescription, True)
                Exit Sub
            End If

        End If
      
        ' A page past the end is clamped by loading again. With 45 rows at 20 per page there are 3
        ' pages, so index 5 reloads as index 2. This recurses only once.
        If totalcount > 0 AndAlso pageIndex >= Math.Ceiling(totalcount / pageSize) Then
            LoadData(Math.Ceiling(totalcount / pageSize) - 1)
            Exit Sub
        End If
        Dim docs = New List(Of Object)
        If pager.List.Count > 0 Then
            Dim auth As DmFolderUseAuth
            Dim folderAuths As Dictionary(Of Integer, DmFolderUseAuth)
            Dim docAuthInfo As DocAuth
            folderAuths = New Dictionary(Of Integer, DmFolderUseAuth)
            auth = New ESDm.DmFolderUseAuth(True, True)
            ' Rights on the requested folder are fetched first. When they include write, they
            ' apply to every row, including rows from subfolders.
            folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, redirectFolderid)
            folderAuths.Add(redirectFolderid, auth)

            If auth.w Then
                For Each d In pager.List
                    docs.Add(GetDocForBind(d, auth.w, auth.m))
                Next
            Else

                For Each d In pager.List
                    ' Without write on the requested folder, each row uses the rights of its own
                    ' folder, cached per folder id.
                    If Not folderAuths.ContainsKey(d.folderId) Then
                        auth = New DmFolderUseAuth(True, True)
                        folder.GetUseAuth(auth, thisConn.m_stateForEsCore3.loginInfo.userId, d.folderId)
                        folderAuths.Add(d.folderId, auth)
                    End If
                    auth = folderAuths(d.folderId)
                    docs.Add(GetDocForBind(d, auth.w, auth.m))
                Next
            End If
        End If
        ' Column settings and styles are applied before the data is bound.
        InitGrid()
        dbGrid1.AutoGenerateColumns = False
        dbGrid1.DataSource = docs
        dbGrid1.DataBind()
        ' With no rows the page count is 0, so pageIndex becomes -1. SetPage still receives at
        ' least 1 page.
        If (pageIndex >= Math.Ceiling(totalcount / pageSize)) Then pageIndex = Math.Ceiling(totalcount / pageSize) - 1
        uoPager.SetPage(Math.Max(1, Math.Ceiling(totalcount / pageSize)), pageIndex, totalcount)
    End Sub

    ''' <summary>
    ''' Applies the user's column settings (visibility, header and sort key) and the session style
    ''' to the grid.
    ''' </summary>
    Private Sub InitGrid()
        '初始化DataGrid标题等样式
        Dim m_cln As Object = New DmColSettings(thisConn.m_stateForEsCore3)

        If Not m_cln.GetAll(thisConn.m_stateForEsCore3.loginInfo.userId) Then
            errWindow.errDebug(Me, m_cln.ErrNumber, m_cln.ErrDescription, True)
            Exit Sub
        End If
        ' j is raised before use, so the settings start at column index 2. The first two grid
        ' columns are never changed by them.
        Dim j = 1
        Dim sfc As ESDm.DmColSetting
        For Each sfc In m_cln.List
            j = j + 1
            dbGrid1.Columns(j).Visible = (sfc.ShowCol = 1)
            dbGrid1.Columns(j).HeaderText = sfc.ColName
            ' The LOCAL_PATH column is shown or hidden and titled, but gets no sort expression.
            If sfc.ColKey = "LOCAL_PATH" Then
                Continue For
            End If
            dbGrid1.Columns(j).SortExpression = sfc.ColKey
        Next
        With dbGrid1
            publicCls.DataStyleSet(dbGrid1, thisstyle)
            .PageSize = thisstyle.pageSize
            .ItemStyle.BackColor = Drawing.Color.FromName(thisstyle.turnColor1)
            .AlternatingItemStyle.BackColor = Drawing.Color.FromName(thisstyle.turnColor2)
            ' When sorting is enabled, header texts are updated to reflect the stored sort string.
            If .AllowSorting Then publicCls.setGridHeaderText(dbGrid1, ViewState("sortdbGrid1"))
        End With
    End Sub


End Class
End Namespace
