' Builds an export file for the current session and answers with JSON. Requested files are moved
' into the session folder under chart, the folder the download page later zips and removes.
' ESWebCln.ExcelOption then fills the template named by tmpFileName into a workbook there. For
' file types other than Excel, the workbook is also saved as PDF with Spire.Xls, and for PDF alone
' the Excel copy is deleted. Paths taken from the request are checked with IsInFolder before use,
' and any exception becomes error -1.
Imports Spire.Xls
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10

Class createExcelFile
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
        Try
            Randomize()
            Dim spcPath As String = Server.MapPath("../chart") & "\"
            '#如果文件所在目录不存在，则建立
            Dim expPath As String = spcPath + thisConn.m_stateForEsCore3.loginInfo.sesId + "\"
            ' Created on demand, because the moves and ExcelOption below write into this folder.
            If Not System.IO.Directory.Exists(expPath) Then
                System.IO.Directory.CreateDirectory(expPath)
            End If
            Dim sRcSpec As String = Server.UrlDecode(Request("rcSpec").Trim())
            Dim sTpSpec As String = Server.UrlDecode(Request("tpSpec").Trim())
            Dim sTmpFileName As String = Request("tmpFileName").Trim
            Dim sTmpFilePath As String = spcPath + sTmpFileName
            ' The template must resolve inside chart; a name such as '..\x.xls' is rejected and
            ' ends as error -1.
            If Not IsInFolder(spcPath, sTmpFilePath) Then Throw New ArgumentException("tmpFileName")
            Dim sFileName As String = Request("name").Trim
            ' Slashes become '-' and the name is cut to 210 characters before it is used as a file
            ' name in the export folder.
            sFileName = sFileName.Replace("/", "-").Replace("\", "-")
            Dim iNum As Integer = CInt(Request("num").Trim)
            Dim iFileType As CESEnum_ExportFileType = CInt(CInt(Request("fileType").Trim))
            Dim pTemp As String = spcPath
            Dim sPicFiles As String = Request("picFiles").Trim
            Dim sLinkFiles As String = Request("linkFiles").Trim
            If Len(sFileName) > 210 Then sFileName = Left(sFileName, 210)
            Dim tempArr() As String
            Dim j As Integer
            Dim sExcelFilePath As String '怕返回的时候覆盖了原来的文件取不到参数了 所以又申请了个变量
            If Not String.IsNullOrEmpty(sPicFiles) Then
                ' Picture names are '|'-separated and relative to chart; each one that exists and
                ' stays inside both folders replaces any file of the same name in the export
                ' folder.
                tempArr = sPicFiles.Split("|")
                For j = 0 To tempArr.Length - 1
                    sExcelFilePath = pTemp + tempArr(j)
                    If IsInFolder(pTemp, sExcelFilePath) AndAlso IsInFolder(expPath, expPath & tempArr(j)) AndAlso System.IO.File.Exists(sExcelFilePath) Then
                        If System.IO.File.Exists(expPath & tempArr(j)) Then
                            System.IO.File.Delete(expPath & tempArr(j))
                        End If
                        System.IO.File.Move(sExcelFilePath, expPath & tempArr(j))
                    End If
                Next
            End If
            If Not String.IsNullOrEmpty(sLinkFiles) Then
                ' Link files are full paths; each one that lies inside chart and exists is moved
                ' to the export folder under its bare file name, replacing an older copy.
                tempArr = sLinkFiles.Split("|")
                Dim linkFName As String = ""
                For j = 0 To tempArr.Length - 1
                    sExcelFilePath = tempArr(j)
                    If IsInFolder(pTemp, sExcelFilePath) AndAlso System.IO.File.Exists(sExcelFilePath) Then
                        linkFName = Pubfunc.GetPureFileName(sExcelFilePath, "")
                        If System.IO.File.Exists(expPath & linkFName) Then
                            System.IO.File.Delete(expPath & linkFName)
                        End If
                        System.IO.File.Move(sExcelFilePath, expPath & linkFName)
                    End If
                Next
            End If
            Dim oEsWebCln As New ESCalCln10.ESWebCln
            oEsWebCln.ExcelOption(sTmpFilePath, expPath, sFileName, sTpSpec, sRcSpec)

            ' A nonzero ErrNumber from ExcelOption is returned with its description, and the PDF
            ' step is skipped.
            If oEsWebCln.ErrNumber <> 0 Then
                ajaxResult.Add("errNum", oEsWebCln.ErrNumber)
                ajaxResult.Add("errMsg", oEsWebCln.ErrDesc)
                ajaxResult.Add("isOk", False)
                GoTo retResp
            End If

            If iFileType <> CESEnum_ExportFileType.Excel Then
                ' The Excel file carries the template's extension: name 'Report' with template
                ' 't1.xls' gives Report.xls, which is converted to Report.pdf in the same folder.
                Dim sExcelPath As String = expPath + sFileName & GetExt(sTmpFileName)
                Dim sTgtPath As String = expPath + sFileName & ".pdf"
                If System.IO.File.Exists(sTgtPath) Then
                    System.IO.File.Delete(sTgtPath)
                End If
                Dim book As New Workbook()
                Call book.LoadFromFile(sExcelPath)
                ' SheetFitToPage set to False stops sheets from being scaled to one page in the
                ' PDF.
                book.ConverterSetting.SheetFitToPage = False
                Call book.SaveToFile(sTgtPath, FileFormat.PDF)

                Call book.Dispose()
                ' Only the PDF type removes the Excel copy; other non-Excel types keep both files.
                If iFileType = CESEnum_ExportFileType.PDF Then
                    If Microsoft.VisualBasic.FileIO.FileSystem.FileExists(sExcelPath) Then Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(sExcelPath)
                End If

            End If

        Catch ex As Exception
            ajaxResult.Add("errNum", -1)
            ajaxResult.Add("errMsg", ex.Message)
            ajaxResult.Add("isOk", False)
            GoTo retResp
        End Try
        ' Reached only on success; error paths jump past it to retResp, so isOk is added once.
        ajaxResult.Add("isOk", True)
retResp:
        '-------------------------------------------------------
        sResponse = JsonTools.toJson(ajaxResult, False)
        Response.AppendHeader("xh-id", mainfunc.getXHID(Request.Headers))
        Response.Write(sResponse)
        Response.Flush()
        Response.End()
        Response.Close()
    End Sub

    Private Function GetExt(fileName As String) As String
        ' Returns the part from the last dot on, so 'a.b.xlsx' gives '.xlsx'; null or empty input
        ' gives an empty string.
        If String.IsNullOrEmpty(fileName) Then Return ""
        Dim index As Integer = -1
        index = fileName.LastIndexOf(".")
        Return fileName.Substring(index)
    End Function

    Private Function IsInFolder(ByVal sFolder As String, ByVal sPath As String) As Boolean
        Try
            ' The base gets exactly one trailing separator, so a sibling folder such as chart2
            ' does not match chart, and chart\..\web.config resolves outside and returns False. A
            ' GetFullPath error also returns False.
            Dim sBase As String = System.IO.Path.GetFullPath(sFolder).TrimEnd("\"c, System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar
            Dim sFull As String = System.IO.Path.GetFullPath(sPath)
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class

End Namespace
