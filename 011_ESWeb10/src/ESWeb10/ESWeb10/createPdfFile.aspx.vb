' Converts an existing exported Excel file, in a folder under chart, into PDF and answers with
' JSON giving the paths used. The folder comes from userPath and must resolve inside chart. The
' name is cleaned by pureString and combined with num to pick the Excel and PDF file names.
' Requests with an Excel file type skip conversion. Sessions whose connection feature is 3 or less
' leave before any reply is written.
Imports Spire.Xls
Imports ESWeb10.ESWeb10.inc



Namespace ESWeb10.ESWeb10

Class createPdfFile
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ajaxResult As New Hashtable
        Dim sResponse As String = "{isOk:false,errNum:-2,errMsg:'error'}"
        If Session("conn") Is Nothing Then
            ajaxResult.Add("isOk", False)
            ajaxResult.Add("errNum", -2)
            ajaxResult.Add("errMsg", mRm.GetString("S00272"))
            sResponse = JsonTools.toJson(ajaxResult, False)
            Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
            Response.Write(sResponse)
            Response.Flush()
            Response.End()
            Response.Close()
        End If
        If thisConn.feature <= 3 Then
            Exit Sub
        End If
        Dim pdfsave As String
        Randomize()

        Dim pTemp As String = Request("userPath").Trim

        Dim sFileName As String = Request("name").Trim
        Dim iNum As Integer = CInt(Request("num").Trim)
        Dim iFileType As CESEnum_ExportFileType = CInt(Request("fileType").Trim)

        Dim lot As String
        If iFileType <> CESEnum_ExportFileType.Excel Then
            sFileName = pureString(sFileName, "\/:*?""<>|[]")
            If Len(sFileName) > 210 Then sFileName = Left(sFileName, 210)
            ' A trailing backslash is added so the file name joins the folder correctly.
            If Mid(pTemp, Len(pTemp)) <> "\" Then
                pTemp = pTemp + "\"
            End If
            If Not System.IO.Path.GetFullPath(pTemp).StartsWith(System.IO.Path.GetFullPath(Server.MapPath("~/chart")).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                ajaxResult.Add("errNum", -1)
                ajaxResult.Add("errMsg", "userPath")
                GoTo retResp
            End If
            ' With name 'Sales' and num 2, Sales(2).xls is used if present, else Sales.xls; its
            ' PDF is Sales.pdf unless that file exists, in which case it is Sales(2).pdf.
            lot = pTemp & sFileName & "(" & iNum & ")" & ".xls"
            If Not FileIO.FileSystem.FileExists(lot) Then
                lot = pTemp & sFileName + ".xls"
            End If
            pdfsave = lot.Replace(".xls", ".pdf")
            If FileIO.FileSystem.FileExists(pdfsave) Then
                pdfsave = pTemp & sFileName & "(" & iNum & ")" & ".pdf"
            End If
            sFileName = lot
            Dim sExcelPath As String = sFileName


            Try

                ' excelExist is sent as the string 'true' or 'false'; a missing Excel file ends
                ' without errNum, so isOk stays true.
                ajaxResult.Add("excelExist", IIf(FileIO.FileSystem.FileExists(sFileName) = True, "true", "false"))

                If Not FileIO.FileSystem.FileExists(sFileName) Then
                    GoTo retResp
                End If

                Dim book As New Workbook()
                book.LoadFromFile(sExcelPath)
                book.ConverterSetting.SheetFitToPage = False
                book.SaveToFile(pdfsave, FileFormat.PDF)

                book.Dispose()
                ' For the PDF type only, the source Excel file is removed after conversion.
                If iFileType = CESEnum_ExportFileType.PDF Then
                    If FileIO.FileSystem.FileExists(sFileName) Then FileIO.FileSystem.DeleteFile(sFileName)
                End If
            Catch ex As Exception
                ajaxResult.Add("errNum", -1)
                ajaxResult.Add("errMsg", ex.Message)
            End Try
        End If

retResp:
        ' isOk depends only on whether errNum was recorded; pdfPath stays unset when the folder
        ' check failed or the type is Excel.
        ajaxResult.Add("isOk", Not ajaxResult.ContainsKey("errNum"))
        ajaxResult.Add("excelPath", sFileName)
        ajaxResult.Add("pdfPath", pdfsave)
        sResponse = JsonTools.toJson(ajaxResult, False)
        Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
        Response.Write(sResponse)
        Response.Flush()
        Response.End()
        Response.Close()
    End Sub

    ''' <summary>
    ''' Keeps each character that is neither in invalidChars nor a plain space, scanning with
    ''' 1-based Mid and InStr, so 'a/b c' with the caller's list gives 'abc'. An empty list selects
    ''' the built-in one, and an empty input returns Nothing.
    ''' </summary>
    Private Function pureString(ByVal oldString As String, Optional ByVal invalidChars As String = "") As String
        If invalidChars = "" Then invalidChars = "~!@#$%^&*()+|\=-`:'<>?;[]/.,{}：！，。（）？""《》"" 　"
        Dim j As Integer
        Dim realChar, taRes As String
        j = Len(oldString)
        Dim i As Integer
        For i = 1 To j
            realChar = Mid(oldString, i, 1)
            If InStr(1, invalidChars, realChar) = 0 And realChar <> " " Then taRes = taRes & realChar
        Next i
        pureString = taRes
    End Function


End Class

End Namespace
