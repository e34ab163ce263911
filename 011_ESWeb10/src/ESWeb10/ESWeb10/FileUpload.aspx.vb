' Handles upload operations posted from a sheet editor: inserting an uploaded file or image,
' inserting a URL link, or deleting one of these, each tied to a cell (sheet, row, column) and a
' field id. Page_Load reads the "OpType" form value and the pipe-and-dash encoded ExtraParas value
' into page fields, then dispatches to insertFile, insertLink or deleteFile. Those methods save or
' remove files in a "chart" folder resolved through chartFilePath, clear the earlier row for the
' same cell through removePicFromXMl, and write a row to case_pic or case_link. Insert results
' reach the browser as a startup script calling feedback, while deletions answer with a JSON body
' and end the response.
Imports ESWeb10.ESWeb10.inc
Imports System.Web.UI
Imports CLDBCommon
Imports ESBasePage
Imports System.Configuration
Imports Newtonsoft.Json
Imports System.Web
Imports System.IO
Imports System.Drawing
Imports ESCoreNet
Imports ESCoreNet.Reporting

Namespace ESWeb10.ESWeb10
Partial Public Class FileUpload
    Inherits ESBasePage
    ''' <summary>
    ''' Link target posted as hidUrl; set only for InsertLink.
    ''' </summary>
    Dim msUrl As String
    Dim msOpType As String
    Dim m_oDba As IDBAccessor
    ''' <summary>
    ''' Text before "|" in ExtraParas; it prefixes stored file names and is saved as the row's
    ''' "name".
    ''' </summary>
    Dim sRandomFileName As String
    ''' <summary>
    ''' sArray holds the dash-separated pieces after "|"; sSheetNo is the first piece plus one, so a
    ''' client sheet index of 0 becomes "1".
    ''' </summary>
    Dim sArray() As String, sSheetNo As String
    Dim lR As Integer, lC As Integer
    Dim sFldId As String
    ''' <summary>
    ''' First posted form value; deleteFile treats it as a file name inside the chart folder.
    ''' </summary>
    Dim fileName As String
    ''' <summary>
    ''' Optional fourth ExtraParas piece, 0 when absent; values 6, 7, 22 and 23 change how inserts
    ''' are checked and what feedback they send.
    ''' </summary>
    Dim lBt As Integer = 0
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (Not IsPostBack) AndAlso Not mRm Is Nothing Then
            Page.DataBind()
        End If
        'Put user code to initialize the page here
        If Session("conn") Is Nothing Then
            Call errWindow.innerScript(Me, "feedback(""" & mRm.GetString("S00272") & """);cancelUpload();", "JavaScript", "showMsgClientScript", True, 0)
            Exit Sub
        End If
        m_oDba = thisConn.localDba
        If Not (IsPostBack) Then
            ' The book key is read from the query only on first load and kept in ViewState; every
            ' insert and delete uses it as "kk".
            ViewState("thisBookKey") = _
                Request.QueryString("k")
        End If
        msOpType = Request.Form("OpType")
        ' A request without OpType, such as the plain page display, stops here.
        If msOpType Is Nothing Then
            Exit Sub
        End If
        fileName = Request.Form(0)
        ' For deletes the posted ExtraParas is copied into the hidden control so the parsing below
        ' reads it.
        If msOpType = "DeleteFile" Or msOpType = "DeleteImage" Or msOpType = "DeleteLink" Then
            If Request.Form("ExtraParas") IsNot Nothing Then
                ExtraParas.Value = Request.Form("ExtraParas")
            End If
        End If
        ' ExtraParas must contain "|" and at least three dash pieces, e.g. "abc|0-3-5-6" gives
        ' name "abc", sheet "1", row 3, column 5, lBt 6.
        sRandomFileName = ExtraParas.Value.Split("|"c)(0)
        sArray = (ExtraParas.Value.Split("|"c)(1)).Split("-"c)
        sSheetNo = CStr(CDbl(sArray(0)) + 1)
        lR = CInt(sArray(1))
        lC = CInt(sArray(2))
        If sArray.Length > 3 Then
            lBt = CInt(sArray(3))
        End If
        ' Field id from a hidden input; used for the size limit lookup and as rtfId in every row.
        sFldId = hidFldId.Value
        ' Inserts check the size limit before any file is saved; a failure shows the message and
        ' stops.
        If msOpType = "InsertFile" Or msOpType = "InsertImage" Then
            Dim msg As String = ""
            If (Not CheckFileLimit(msg)) Then
                Call errWindow.innerScript(Me, "feedback(""" & msg & """);", "JavaScript", "showMsgClientScript", True, 0)
                Exit Sub
            End If

            Call insertFile()
        ElseIf (msOpType = "DeleteFile" Or msOpType = "DeleteImage" Or msOpType = "DeleteLink") Then
            Call deleteFile()

        ElseIf (msOpType = "InsertLink") Then
            msUrl = Request.Form("hidUrl")
            Call insertLink()
        End If

    End Sub

    ''' <summary>
    ''' Looks up the field by sFldId; an unknown field, or no home record, means no limit. Otherwise
    ''' the home record's CheckFileLimit gets the posted length, the category "Link" for InsertFile
    ''' with lBt 7 or "pic" for everything else, and the field's own limit; on refusal its
    ''' ErrDescription is returned through msg.
    ''' </summary>
    Private Function CheckFileLimit(ByRef msg As String) As Boolean
        Dim oRt = New ESRtFieldRepo
        oRt.Connect(thisConn.m_stateForEsCore3, "", "")
        ' sFldId must be numeric here, since CInt converts it.
        Dim fld = oRt.GetOne(CInt(sFldId))
        If fld Is Nothing Then Return True
        Dim oRepo = New ESHomeRepo
        oRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim oHme = oRepo.GetOne(True)
        If oHme IsNot Nothing Then
            With oHme
                If Not .CheckFileLimit(File1.PostedFile.ContentLength, IIf(msOpType = "InsertFile" AndAlso lBt = 7, "Link", "pic"), fld.FileSizeLimit) Then
                    msg = CType(oHme, ESBaseObj).ErrDescription
                    Return False
                End If
            End With
        End If
        Return True
    End Function

    Private Function insertLink() As Boolean
        Dim bRet As Boolean
        Dim oParams As cESParams
        Dim str, strTemp, strName As String
        str = "<script type='text/javascript' language=""javascript"">"
        strName = ""
        strTemp = msUrl
        ' The name and URL are escaped so quotes in them cannot close the JavaScript string
        ' literals.
        str += "feedback("""", """ & HttpUtility.JavaScriptStringEncode(sRandomFileName) & """, """ & msOpType & """, """ & HttpUtility.JavaScriptStringEncode(strTemp) & """);"
        str += "</script>"

        ClientScript.RegisterStartupScript(Me.GetType(), "upload_notifier", str)
        oParams = New cESParams
        oParams.SetText(0, "kk", CStr(ViewState("thisBookKey")), False, False, Nothing)
        oParams.SetText(1, "no", "", False, False, Nothing)
        oParams.SetInt(2, "state", 1, False, Nothing)
        oParams.SetText(3, "name", sRandomFileName, False, False, Nothing)
        oParams.SetText(4, "type", "@URL", False, False, Nothing)
        oParams.SetText(5, "path", strName, False, False, Nothing)
        oParams.SetText(6, "rtfId", sFldId, False, False, Nothing)
        oParams.SetText(7, "sh", sSheetNo, False, False, Nothing)
        oParams.SetInt(8, "r", lR, False, Nothing)
        oParams.SetInt(9, "c", lC, False, Nothing)
        oParams.SetText(10, "display", strTemp, False, False, Nothing)
        oParams.SetText(11, "fileName", strTemp, False, False, Nothing)
        m_oDba.InsertTable("case_link", oParams, Nothing, Nothing, Nothing)
        Return bRet
    End Function

    ''' <summary>
    ''' Deletes the cell's database row first, then tries to delete the named file; file errors are
    ''' swallowed, so the reply is always {isOk:true}.
    ''' </summary>
    Private Function deleteFile() As Boolean
        Dim bRet As Boolean
        Dim sResult As String
        Dim op As Object
        Dim Result As Hashtable
        sResult = "{isOk:false,errNum:-29,errMsg:'error'}"
        Call removePicFromXMl(sSheetNo, lR, lC, sFldId)
        Try
            ' chartFilePath gives Nothing for names resolving outside the chart folder, and then
            ' no file is touched.
            op = chartFilePath(fileName)
            If op IsNot Nothing Then
                File.Delete(CStr(op))
            End If
        Catch ex As Exception
        End Try
        Result = New Hashtable
        Result.Add("isOk", True)
        sResult = JsonTools.toJson(Result, False)

        ' Adds an xh-id header built by mainfunc.getXHID from the request headers.
        Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
        Response.Write(sResult)


        Response.Flush()
        ' Response.End ends the request here, so the page renders no further output.
        Response.End()
        Response.Close()
        Return bRet
    End Function
    ''' <summary>
    ''' Saves the posted file under the chart folder, gathers image size or barcode data when lBt
    ''' asks for it, registers a feedback script, and only on success replaces the cell's row in
    ''' case_pic (images) or case_link (files).
    ''' </summary>
    Private Function insertFile() As Boolean
        Dim bError As Boolean = False
        Dim strFileName As String
        Dim sInfo As String = "<script type='text/javascript' language=""javascript"">"
        Dim sTempFilePath As String = String.Empty
        Dim sTempFileType As String = String.Empty
        Dim sTempFileName As String = String.Empty
        Dim pic_h, pic_w As Integer
        If Not File1.PostedFile Is Nothing AndAlso File1.PostedFile.ContentLength > 0 Then
            Try
                ' Taking the last backslash segment copes with clients that post a full Windows
                ' path as the file name.
                Dim arrTempFilePath() As String = Split(File1.PostedFile.FileName, "\")
                sTempFileName = arrTempFilePath(arrTempFilePath.Length - 1)
                '獲取文件后綴
                sTempFileType = Mid(sTempFileName, InStrRev(sTempFileName, ".") + 1)
                ' E.g. random name "abc" and upload "C:\x\photo.png" give stored name
                ' "abc_photo.png" and type "png".
                strFileName = sRandomFileName & "_" & sTempFileName
                sTempFilePath = chartFilePath(strFileName)
                ' Paths escaping the chart folder or with a server-executable extension become
                ' Nothing, so nothing is saved and the error feedback is sent.
                If sTempFilePath IsNot Nothing AndAlso isServerExecutable(sTempFilePath) Then sTempFilePath = Nothing
                If sTempFilePath IsNot Nothing Then
                    File1.PostedFile.SaveAs(sTempFilePath)
                End If
                If sTempFilePath IsNot Nothing AndAlso System.IO.File.Exists(sTempFilePath) Then
                    ' Only InsertImage with lBt 6 measures the image; otherwise width and height
                    ' stay 0 and are sent as "0".
                    If msOpType = "InsertImage" AndAlso lBt = 6 Then
                        Dim img = New Bitmap(sTempFilePath)
                        pic_w = img.Width
                        pic_h = img.Height
                        img.Dispose()
                        img = Nothing
                    End If
                    Dim arrDecodeRes As ArrayList = Nothing
                    ' lBt 22 or 23 decodes a barcode; the resulting cell bindings are handed to
                    ' the page as a JSON string in arrDecodeRes before feedback runs.
                    If lBt = 22 Or lBt = 23 Then
                        arrDecodeRes = decodeBarcode(sTempFilePath)
                    End If

                    If Not arrDecodeRes Is Nothing AndAlso arrDecodeRes.Count > 0 Then
                        sInfo &= "arrDecodeRes='" & JsonTools.toJson(arrDecodeRes, True) & "';"
                    End If

                    ' When LinkURLEncode is absent or "1" the stored name is URL-path-encoded
                    ' before being sent; any other value sends it raw.
                    If ConfigurationManager.AppSettings("LinkURLEncode") Is Nothing OrElse ConfigurationManager.AppSettings("LinkURLEncode") = "1" Then
                        sInfo += "feedback("""", """ + HttpUtility.JavaScriptStringEncode(Server.UrlPathEncode(strFileName)) + """, """ & msOpType & """,""" & HttpUtility.JavaScriptStringEncode(sTempFileName) & """,""" & CStr(pic_w) & """,""" & CStr(pic_h) & """);"
                    Else
                        sInfo += "feedback("""", """ + HttpUtility.JavaScriptStringEncode(strFileName) + """, """ & msOpType & """,""" & HttpUtility.JavaScriptStringEncode(sTempFileName) & """,""" & CStr(pic_w) & """,""" & CStr(pic_h) & """);"
                    End If

                Else
                    sInfo += "feedback(""" & mRm.GetString("S00270") & """);"
                    bError = True
                End If
            Catch ex As Exception
                sInfo += "feedback(""" & mRm.GetString("S00270") & ": " & HttpUtility.JavaScriptStringEncode(ex.Message) & """);"
                bError = True
            End Try
        Else
            sInfo += "feedback(""" & mRm.GetString("S00270") & """);"
            bError = True
        End If
        sInfo += "</script>"
        ClientScript.RegisterStartupScript(Me.GetType(), "upload_notifier", sInfo)
        ' On error no database change is made; the error feedback script is already registered.
        If bError Then
            insertFile = False
            Exit Function
        Else
            ' Removes the existing row for this book, sheet, row, column and field before the new
            ' one is inserted.
            removePicFromXMl(sSheetNo, lR, lC, sFldId)
            Dim oParams As cESParams
            ' Images go to case_pic; files go to case_link with the original name as display and
            ' fileName. Both store the full server path.
            If msOpType = "InsertImage" Then
                oParams = New cESParams
                oParams.SetText(0, "kk", CStr(ViewState("thisBookKey")), False, False, Nothing)
                oParams.SetText(1, "no", "", False, False, Nothing)
                oParams.SetInt(2, "state", 1, False, Nothing)
                oParams.SetText(3, "name", sRandomFileName, False, False, Nothing)
                oParams.SetText(4, "type", "." & sTempFileType, False, False, Nothing)
                oParams.SetText(5, "path", sTempFilePath, False, False, Nothing)
                oParams.SetText(6, "rtfId", sFldId, False, False, Nothing)
                oParams.SetInt(7, "sh", CInt(sSheetNo), False, Nothing)
                oParams.SetInt(8, "r", lR, False, Nothing)
                oParams.SetInt(9, "c", lC, False, Nothing)
                m_oDba.InsertTable("case_pic", oParams, Nothing, Nothing, Nothing)
            ElseIf msOpType = "InsertFile" Then
                oParams = New cESParams
                oParams.SetText(0, "kk", CStr(ViewState("thisBookKey")), False, False, Nothing)
                oParams.SetText(1, "no", "", False, False, Nothing)
                oParams.SetInt(2, "state", 1, False, Nothing)
                oParams.SetText(3, "name", sRandomFileName, False, False, Nothing)
                oParams.SetText(4, "type", "." & sTempFileType, False, False, Nothing)
                oParams.SetText(5, "path", sTempFilePath, False, False, Nothing)
                oParams.SetText(6, "rtfId", sFldId, False, False, Nothing)
                oParams.SetInt(7, "sh", CInt(sSheetNo), False, Nothing)
                oParams.SetInt(8, "r", lR, False, Nothing)
                oParams.SetInt(9, "c", lC, False, Nothing)
                oParams.SetText(10, "display", sTempFileName, False, False, Nothing)
                oParams.SetText(11, "fileName", sTempFileName, False, False, Nothing)
                m_oDba.InsertTable("case_link", oParams, Nothing, Nothing, Nothing)
            End If
            Return True
        End If

    End Function


    ''' <summary>
    ''' Trailing dots and spaces are trimmed first, so "x.aspx. " still yields ".aspx"; the check is
    ''' case-insensitive through ToLowerInvariant.
    ''' </summary>
    Private Function isServerExecutable(ByVal path As String) As Boolean
        Dim sExt As String = System.IO.Path.GetExtension(path.TrimEnd("."c, " "c)).ToLowerInvariant()
        Dim arrExt() As String = {".asp", ".aspx", ".asa", ".asax", ".ascx", ".ashx", ".asmx", ".axd", ".cdx", ".idc", _
            ".cshtml", ".vbhtml", ".svc", ".soap", ".rem", ".shtml", ".shtm", ".stm", ".master", ".php", ".xamlx", ".xoml"}
        Return Array.IndexOf(arrExt, sExt) >= 0
    End Function

    ''' <summary>
    ''' Resolves name inside the "chart" folder under the parent of the page's folder. GetFullPath
    ''' collapses ".." segments, so "..\web.config" lands outside the base and gives Nothing; an
    ''' empty name resolves to the base itself and also gives Nothing.
    ''' </summary>
    Private Function chartFilePath(ByVal name As String) As String
        Dim sBase As String = System.IO.Path.GetFullPath(Server.MapPath("..") & "\chart\")
        Dim sFull As String = System.IO.Path.GetFullPath(Server.MapPath("..") & "\chart\" & name)
        ' The trailing separator stops a sibling folder such as "chart2" from passing the prefix
        ' test.
        If Not sBase.EndsWith(System.IO.Path.DirectorySeparatorChar) Then sBase &= System.IO.Path.DirectorySeparatorChar
        If Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) OrElse sFull.Length = sBase.Length Then
            Return Nothing
        End If
        Return sFull
    End Function

    ''' <summary>
    ''' Deletes the rows matching book key, sheet, row, column and field id. Image operations use
    ''' case_pic; files and links use case_link. sheetNo must be numeric.
    ''' </summary>
    Private Sub removePicFromXMl(ByVal sheetNo As String, ByVal r As Integer, ByVal c As Integer, ByVal fldId As String)
        Dim iOpType As Integer = IIf(msOpType = "InsertImage" OrElse msOpType = "DeleteImage", 1, 0)
        ' IIf treats iOpType 1 as True and 0 as False.
        Dim sql As String = IIf(iOpType, "case_pic", "case_link")
        Dim oParms As cESParams
        oParms = New cESParams()
        oParms.SetText(0, "kk", CStr(ViewState("thisBookKey")), False, False, Nothing)
        oParms.SetInt(1, "sh", CInt(sheetNo), False, Nothing)
        oParms.SetInt(2, "r", r, False, Nothing)
        oParms.SetInt(3, "c", c, False, Nothing)
        oParms.SetText(4, "rtfId", fldId, False, False, Nothing)
        m_oDba.DeleteTable(sql, oParms, Nothing, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Decodes a barcode image and maps its parts onto the cells bound to the current field. The
    ''' book comes from the session "bookDatas" table keyed by the query value "k". A decode failure
    ''' gives Nothing; an empty value or a field with no bindings gives an empty list.
    ''' </summary>
    Private Function decodeBarcode(ByVal path As String) As ArrayList
        Dim one2dbar As New ESStd2dBarCode
        Dim spl() As String, ec As EsBarcode.BarcodeHelper
        Dim sValue As String
        Dim tbRepo = New ESRtTableRepo
        Dim arr As ArrayList = New ArrayList
        Dim tbs As ESRtTables
        Dim oTb As ESRtTable
        Dim oFld As ESRtField
        Dim bindHash As Hashtable
        Dim hxid As Hashtable = Session("bookDatas")
        Dim oBook As BookData = CType(hxid(Request.QueryString("k")), BookData)
        With oBook.thisBook
            Try
                ec = New EsBarcode.BarcodeHelper()
                sValue = ec.DecodeFile(path)
                ' A trailing NUL character is dropped; an empty decoded value makes Substring
                ' throw here, and the catch returns Nothing.
                If Asc(sValue.Substring(sValue.Length - 1, 1)) = 0 Then sValue = sValue.Substring(0, sValue.Length - 1)
            Catch ex As Exception
                Return Nothing
            End Try
            If Len(sValue) = 0 Then Return arr
            tbs = New ESRtTables()
            tbRepo.ConnectLocal(thisConn.localDBKey, "")
            tbs = tbRepo.GetAll(.RtId, True, False, False)
            ' Searches every table of the book's RtId for the field whose Id equals sFldId; the
            ' inner Exit For keeps the match and the outer check stops the search.
            For Each oTb In tbs
                For Each oFld In oTb.Fields
                    If oFld.Id = sFldId Then Exit For
                Next
                If oFld IsNot Nothing AndAlso oFld.Id = sFldId Then Exit For
            Next
            Dim bRepo = New ESStd2dBarCodeRepo
            bRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            ' The field's StdId selects the barcode definition that supplies the split characters.
            one2dbar = bRepo.GetOne(oFld.StdId)
            If CType(bRepo, ESBaseObj).ErrNumber <> 0 Then Return Nothing
            spl = Split(sValue, one2dbar.SplitChars)
            Dim cnt As Long = oFld.FldIdBinds.Count, i As Long
            Dim tmpCellValue As Integer = UBound(spl) + 1
            If cnt = 0 Then Return arr
            Dim oResultFld As ESRtField
            For i = 0 To cnt - 1
                oResultFld = Nothing
                For Each oTb In tbs
                    ' Bound fields are looked up by the key "F" plus BindRtfId; the first table
                    ' holding it wins.
                    oResultFld = oTb.Fields.Item("F" & oFld.FldIdBinds.Item(CInt(i)).BindRtfId)
                    If Not oResultFld Is Nothing Then
                        bindHash = New Hashtable()
                        ' "t" is the field's SheetId minus one, giving the client's zero-based
                        ' sheet index.
                        bindHash.Add("t", oResultFld.SheetId - 1)
                        bindHash.Add("r", oResultFld.Rf)
                        bindHash.Add("c", oResultFld.Cf)
                        ' E.g. "A;B" split on ";" gives 2 parts, so with three bindings the third
                        ' gets an empty value.
                        If i >= tmpCellValue Then
                            bindHash.Add("v", "")
                        Else
                            bindHash.Add("v", spl(i))
                        End If
                        arr.Add(bindHash)
                        Exit For
                    End If
                Next
            Next
            Return arr
        End With
    End Function

End Class
End Namespace
