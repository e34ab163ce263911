' Shows, unpacks, receives and bundles the attachments of one cell link, all inside a per-session
' folder under ../chart. A first GET unpacks the linked file into ../chart/<session>/<k>_<ps> and
' fills FileList for the page markup. The action query value instead sends the request to Upload,
' which stores one posted file in that folder, or to Save, which zips the chosen files and records
' the zip in case_link. Upload and Save write a JSON object and end the response. Every path is
' checked with IsInsideFolder before use.
Imports ESCal3
Imports ESWeb10.ESWeb10
Imports CLDBCommon
Imports System.IO
Imports System.Web
Imports System.Text.RegularExpressions
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Web.Script.Serialization

Namespace ESWeb10.ESWeb10
Partial Public Class FilesView
    Inherits ESBasePage
    ''' <summary>
    ''' Key is the virtual path of one unpacked entry, value its size text from ToFileSizeString;
    ''' filled by Init and empty when nothing could be unpacked.
    ''' </summary>
    Protected Property FileList As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Protected Property Editable As Boolean = False

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            If Not mRm Is Nothing Then
                Page.DataBind()
            End If
        End If

        If (Session("conn") Is Nothing) Then
            ' A missing connection ends the request here, before the upload and save actions, so
            ' neither runs without a session.
            errWindow.innerScript(Me, "feedback(""" + mRm.GetString("S00272") + """);cancelUpload();", "JavaScript", "showMsgClientScript", True, 0)
            Return
        End If

        Dim action As String = Request.QueryString("action")
        If (action = "upload") Then
            Upload()
            Return
        ElseIf (action = "save") Then
            Save()
            Return
        End If

        If (Not IsPostBack) Then
            Dim kk As String = Request.QueryString("k")
            Dim ps As String = Request.QueryString("ps")
            Dim fid As String = Request.QueryString("fid")
            Dim path As String = Request.QueryString("p")
            Dim linkNo As String
            hidKK.Value = kk
            hidExtraParas.Value = ps
            hidFid.Value = fid
            ' Only the exact text "false" makes the list editable; a missing readonly value leaves
            ' it read-only.
            Editable = (Request.QueryString("readonly") = "false")

            Dim isSucc, dir As String

            If (String.IsNullOrEmpty(path)) Then
                linkNo = Request.QueryString("linkno")
                If Not String.IsNullOrEmpty(linkNo) Then
                    isSucc = ""
                    ' With no direct path, the linked file is fetched by link number; if that
                    ' yields nothing, the page shows an empty list.
                    path = ExcelView.GetPicFileToLocal(linkNo, thisConn, isSucc, 2)
                End If
            End If
            If (String.IsNullOrEmpty(path)) Then Return

            dir = "../chart/" & thisConn.m_stateForEsCore3.loginInfo.sesId & "/" & kk & "_" & ps
            Init(path, dir)
        End If
    End Sub

    Private Sub Init(ByVal path As String, ByVal dir As String)
        Dim objFile = Server.MapPath(path)
        Dim objDir = Server.MapPath(dir)
        Dim zipObj As ZipFile
        ' The source must lie under ../chart and the target folder under this session's own
        ' folder, or nothing is unpacked.
        If Not IsInsideFolder(Server.MapPath("../chart"), objFile) OrElse Not IsInsideFolder(Server.MapPath("../chart/" & thisConn.m_stateForEsCore3.loginInfo.sesId), objDir) Then Return

        If (File.Exists(objFile)) Then
            If (Not Directory.Exists(objDir)) Then
                Directory.CreateDirectory(objDir)
            End If

            Dim zipfastObj As New FastZip
            Try
                ' Only names ending "(n)" or "(n).zip", or a plain "\<digits>.zip", are treated as
                ' archives; any other file is made to fail so the catch wraps it.
                If ((Not Regex.IsMatch(objFile, "\(\d+\)(\.zip)?$")) AndAlso (Not Regex.IsMatch(objFile, "\\\d+\.zip$"))) Then Throw New Exception("")

                zipfastObj.ExtractZip(objFile, objDir, "/*")
            Catch ex As Exception
                ' Also reached when a matching name fails to extract. The file is wrapped in a new
                ' zip beside it, with a leading "L<digits>_" stripped from the entry name, so
                ' "L12_photo.jpg" becomes "photo.jpg" inside "L12_photo.jpg.zip".
                Dim zipTmp As ZipFile = ZipFile.Create(objFile + ".zip")
                zipTmp.BeginUpdate()
                zipTmp.Add(objFile, Regex.Replace(System.IO.Path.GetFileName(objFile), "^L(\d+_)", ""))
                zipTmp.CommitUpdate()
                zipTmp.Close()
                zipfastObj.ExtractZip(objFile + ".zip", objDir, "/*")
                objFile = objFile + ".zip"
            End Try
        End If

        ' The archive is read again to list its entries; a missing source file leaves FileList
        ' empty.
        If (Not File.Exists(objFile)) Then Return
        zipObj = New ZipFile(objFile)
        Dim i = 0
        For i = 0 To zipObj.Count - 1
            Dim zEntry = zipObj.EntryByIndex(i)
            If (zEntry.IsFile) Then
                ' Two file entries with the same name would make Dictionary.Add throw.
                FileList.Add(dir + "/" + zEntry.Name, ToFileSizeString(zEntry.Size))
                zEntry = Nothing
            End If
        Next
        zipObj.Close()
    End Sub

    ''' <summary>
    ''' Divides by 1024 up to three times and never returns bytes, so 500 bytes gives "0.49KB" and
    ''' 3,145,728 bytes gives 3072 KB, then "3.00MB".
    ''' </summary>
    Private Function ToFileSizeString(ByVal size As Long) As String
        Dim sz As String = "KB"
        Dim sizeDouble As Double = size / 1024
        If (sizeDouble > 1024) Then
            sizeDouble = sizeDouble / 1024
            sz = "MB"
        End If
        If (sizeDouble > 1024) Then
            sizeDouble = sizeDouble / 1024
            sz = "GB"
        End If
        Return sizeDouble.ToString("0.00") & sz
    End Function


    Private Sub Save()
        Dim kk As String = Request.QueryString("k")
        Dim ps As String = Request.QueryString("ps")
        Dim fid As String = Request.QueryString("fid")
        ' jlist is a JSON array of file names relative to the session folder for this cell.
        Dim files As String = Request.Form("jlist")

        Dim js As JavaScriptSerializer
        js = New JavaScriptSerializer
        Dim jsonobj As String() = js.Deserialize(Of String())(files)

        Dim path As String = "../chart/" & thisConn.m_stateForEsCore3.loginInfo.sesId & "/" & kk & "_" & ps

        Dim tmpFile As ZipFile
        Dim strryIn As String()
        Dim folderPath As Object
        Dim sheet, row, column As Integer
        Dim idbAcs As IDBAccessor
        Dim cESPs As cESParams
        Dim fileInfo As FileInfo

        Dim strUnzipFolder As String
        Dim number As Integer
        Dim fileLimitMsg As String

        Dim fileName, fileSrc, pictureFile As String
        fileName = DateTime.Now.Ticks.ToString & thisConn.m_stateForEsCore3.loginInfo.userId.ToString

        pictureFile = String.Join(",", jsonobj)
        strUnzipFolder = String.Format(" ({0}).zip", jsonobj.Length)
        ' The display text is kept to 100 characters including the suffix. With 3 files the suffix
        ' " (3).zip" is 8 long, so the names are cut to 89 characters, followed by "..." and the
        ' suffix.
        If pictureFile.Length > 100 Then pictureFile = pictureFile.Substring(0, 100 - strUnzipFolder.Length - 3) + "..."

        folderPath = Server.MapPath(path) + "\"
        If Not IsInsideFolder(Server.MapPath("../chart/" & thisConn.m_stateForEsCore3.loginInfo.sesId), CStr(folderPath)) Then
            Response.Clear()
            Response.Write(New JavaScriptSerializer().Serialize(New With {.result = False, .msg = ""}))
            Response.Flush()
            Response.End()
            Return
        End If
        fileSrc = "../chart/" + fileName + ".zip"
        fileSrc = Server.MapPath(fileSrc)
        tmpFile = ZipFile.Create(fileSrc)
        tmpFile.BeginUpdate()
        For number = 0 To jsonobj.Length - 1
            Dim entryPath As String = CStr(folderPath) + jsonobj(number)
            ' Names that resolve outside the folder, or that no longer exist, are skipped, so the
            ' zip may hold fewer files than the count in its display name.
            If IsInsideFolder(CStr(folderPath), entryPath) AndAlso File.Exists(entryPath) Then
                tmpFile.Add(entryPath, jsonobj(number))
            End If
        Next
        tmpFile.CommitUpdate()
        tmpFile.Close()

        fileInfo = New FileInfo(fileSrc)
        fileLimitMsg = ""
        ' The size limit is checked on the finished zip, so an oversized bundle is left on disk
        ' and the client gets the limit message.
        If CheckFileLimit(CInt(fid), CInt(fileInfo.Length), fileLimitMsg) = False Then
            Dim jss As Web.Script.Serialization.JavaScriptSerializer = New Web.Script.Serialization.JavaScriptSerializer
            files = jss.Serialize(New With {.result = False, .msg = fileLimitMsg})
            Response.Clear()
            Response.Write(files)
            Response.Flush()
            Response.End()
            Return
        End If

        ' ps must be three dash-separated integers; they supply the sheet, row and column keys.
        strryIn = ps.Split(CChar("-"))
        sheet = CInt(strryIn(0) + 1)
        row = CInt(strryIn(1))
        column = CInt(strryIn(2))

        idbAcs = thisConn.localDba
        cESPs = New cESParams
        cESPs.SetText(0, "kk", kk, False, False, Nothing) ' kk
        cESPs.SetInt(1, "sh", sheet, False, Nothing)
        cESPs.SetInt(2, "r", row, False, Nothing) ' r
        cESPs.SetInt(3, "c", column, False, Nothing) ' c
        cESPs.SetText(4, "rtfId", fid, False, False, Nothing)
        ' Deleting by k, sheet, row, column and field id first keeps one case_link row per cell
        ' and field; the insert below reuses these five parameters as its key columns.
        idbAcs.DeleteTable("case_link", cESPs, Nothing, Nothing, Nothing)

        cESPs.SetText(5, "no", "", False, False, Nothing)
        cESPs.SetInt(6, "state", 1, False, Nothing)
        cESPs.SetText(7, "name", fileName, False, False, Nothing)
        cESPs.SetText(8, "type", ".zip", False, False, Nothing)
        cESPs.SetText(9, "path", fileSrc, False, False, Nothing)
        cESPs.SetText(10, "display", pictureFile + strUnzipFolder, False, False, Nothing)
        cESPs.SetText(11, "fileName", fileName + ".zip", False, False, Nothing)
        idbAcs.InsertTable("case_link", cESPs, Nothing, Nothing, Nothing)
        Dim jss1 As JavaScriptSerializer
        jss1 = New JavaScriptSerializer
        files = jss1.Serialize(New With {.result = True, .filename = System.IO.Path.GetFileName(fileSrc), .name = pictureFile + strUnzipFolder})

        Response.Clear()
        Response.Write(files)
        Response.Flush()
        Response.End()
    End Sub

    ''' <summary>
    ''' Appending a separator before comparing stops a sibling such as "...\abcd" from passing as
    ''' inside "...\abc". The comparison ignores case, and any path error counts as outside.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Try
            Dim basePath As String = System.IO.Path.GetFullPath(baseFolder)
            If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then basePath &= System.IO.Path.DirectorySeparatorChar
            Return System.IO.Path.GetFullPath(candidate).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the field or the home record is missing, so a limit applies only when both
    ''' exist; on failure msg carries the home record's error text.
    ''' </summary>
    Private Function CheckFileLimit(rtfid As Integer, size As Integer, ByRef msg As String) As Boolean
        Dim fr As New ESRtFieldRepo
        fr.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim rtf As ESRtField = fr.GetOne(rtfid)
        If rtf Is Nothing Then Return True
        Dim hr As New ESHomeRepo
        hr.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim home As ESHome = hr.GetOne(True)
        If home IsNot Nothing AndAlso Not home.CheckFileLimit(size, "Link", rtf.FileSizeLimit) Then msg = home.ErrDescription : Return False
        Return True
    End Function

    Private Sub Upload()
        Dim kk As String = Request.QueryString("k")
        Dim ps As String = Request.QueryString("ps")
        Dim path As String = "../chart/" & thisConn.m_stateForEsCore3.loginInfo.sesId & "/" & kk & "_" & ps
        Dim filePost As HttpPostedFile = Request.Files(0)
        Dim objDir = Server.MapPath(path)
        ' Trailing dots and spaces are trimmed before the extension is read, so "x.aspx." is still
        ' caught by the blocked list.
        Dim fileExt As String = System.IO.Path.GetExtension(System.IO.Path.GetFileName(filePost.FileName).TrimEnd("."c, " "c)).ToLowerInvariant()
        If Not IsInsideFolder(Server.MapPath("../chart/" & thisConn.m_stateForEsCore3.loginInfo.sesId), objDir) OrElse Array.IndexOf(New String() {".aspx", ".asp", ".asmx", ".ashx", ".ascx", ".asax", ".axd", ".svc", ".config", ".cshtml", ".vbhtml", ".master", ".rem", ".soap"}, fileExt) >= 0 Then
            Response.Clear()
            Response.Write(New JavaScriptSerializer().Serialize(New With {.result = False}))
            Response.Flush()
            Response.End()
            Return
        End If

        If (Not Directory.Exists(objDir)) Then
            Directory.CreateDirectory(objDir)
        End If
        ' The file is stored under its own base name only, which drops any client folder path.
        filePost.SaveAs(objDir & "\" & System.IO.Path.GetFileName(filePost.FileName))

        Dim js As New JavaScriptSerializer
        ' path is the virtual path under ../chart, in the same form Init uses as a FileList key,
        ' and size uses the same KB/MB/GB text.
        Dim jsonret As Object = js.Serialize(New With {.result = True, .name = System.IO.Path.GetFileName(filePost.FileName), .path = path & "/" & System.IO.Path.GetFileName(filePost.FileName), .size = ToFileSizeString(filePost.ContentLength)})
        Response.Clear()
        Response.Write(jsonret)
        Response.Flush()
        Response.End()
    End Sub

End Class
End Namespace
