' Produces a download of the current view or report export and removes the temporary files
' afterwards. The chosen file type is remembered in a cookie and a random temporary name is built.
' Either the saved view query (when Session("isView") is true) or the report tables then write a
' file into the chart directory. Excel output is copied to the requested file name and, for views
' with attachments in chart\file, zipped together with them. The result is written as an
' attachment, then the temporary file, the named copy and the attachment folder are deleted.
Imports System.Text
Namespace ESWeb10.ESWeb10
Public Class getExportViewUrl
    Inherits ESBasePage


    ''' <summary>
    ''' Passed on as numbers and cast to publicCls.ENUM_EXPORT_FILETYPE, so these values must match
    ''' that enum.
    ''' </summary>
    Private Enum ENUM_EXPORT_FILETYPE
        kXls = 0 '传值时作为下标，所以从0开始
        kTxt = 1
        kXlsx = 2
    End Enum

    '导出当前报表视图
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim hResultJson As New Hashtable
        Dim sResultJson As String = "{isOk:false,errNum:-2,errMsg:'error'}"
        If Session("conn") Is Nothing Then '会话已失效
            hResultJson.Add("isOk", False)
            hResultJson.Add("errNum", -2)
            hResultJson.Add("errMsg", mRm.GetString("S00272"))

            sResultJson = JsonTools.toJson(hResultJson, False)

            Response.AppendHeader("xh-id", inc.mainfunc.getXHID(Request.Headers))
            Response.Write(sResultJson)
            Response.Flush()
            Response.End()
            Response.Close()

            Return

        End If


        Dim fileType As ENUM_EXPORT_FILETYPE = WebPubFunc.GetRequest(Request, "fileType", ENUM_EXPORT_FILETYPE.kXls)
        WebPubFunc.SaveCookie(Request, Response, "ExportFileType", "ExportFileType", fileType, "")
        Dim sDefaultFileName As String
        Dim sFileNamePostfix As String
        Dim fileName As String
        Dim fileDirectory As String
        Dim fileRealName As String

        Dim bExportAll As Boolean
        sDefaultFileName = ""

        Randomize()
        ' Timer gives seconds since midnight and Rnd a fraction below 1, so the temporary name is
        ' two numbers run together: "45296.5" and "0.7055475" give "45296.50.7055475", with no
        ' extension.
        sDefaultFileName = DateAndTime.Timer & Rnd()
        fileDirectory = Server.MapPath("../chart") & "\"
        ' GetFileName keeps only the last path segment, so "..\x\report" becomes "report" and
        ' output stays in the chart directory; the query value must be present, since ToString is
        ' called on it.
        fileRealName = System.IO.Path.GetFileName(Request.QueryString("fileRealName").ToString)

        Select Case fileType
            Case ENUM_EXPORT_FILETYPE.kTxt
                sFileNamePostfix = ".txt"
            Case ENUM_EXPORT_FILETYPE.kXls
                sFileNamePostfix = ".xls"
            Case ENUM_EXPORT_FILETYPE.kXlsx
                sFileNamePostfix = ".xlsx"
        End Select

        fileName = fileRealName & sFileNamePostfix

        ' exportAll must be present and convertible to Boolean, such as "True" or "False".
        bExportAll = Request.QueryString.Item("exportAll").ToString

        If CBool(Session.Item("isView")) = True Then '视图
            Dim sRcIds As String = ""
            Dim oESQryRepo As ESQryRepo
            Dim oCurrentRs As CLDBCommon.IESRecordset
            oESQryRepo = New ESQryRepo
            oESQryRepo.Connect(thisConn.m_stateForEsCore3, "", "")

            If Not oESQryRepo.GetTxtFile(Session.Item("exportPara").ToString, fileDirectory, bExportAll, CType(fileType, publicCls.ENUM_EXPORT_FILETYPE), sDefaultFileName, oCurrentRs, sRcIds) Then
                ' Subtracting &H80040000 turns an HRESULT-style number into a small offset, so
                ' &H80040005 becomes 5.
                errWindow.errDebug(Me, oESQryRepo.ErrNumber - &H80040000, oESQryRepo.ErrDescription, True)
                Return
            End If

            Pubfunc.f_appItemToList("_rcId", sRcIds, ",", False)

            '导出EXCEL
            If fileType = ENUM_EXPORT_FILETYPE.kXls OrElse fileType = ENUM_EXPORT_FILETYPE.kXlsx Then

                publicCls.CreateExcelByRs(oCurrentRs, sRcIds, sDefaultFileName, fileDirectory, fileType)

                ' The temporary file keeps its random name for cleanup, while the copy carries the
                ' name the user sees; an existing copy is overwritten.
                System.IO.File.Copy(fileDirectory & sDefaultFileName, fileDirectory & fileName, True)

                Dim FilesCollection() As String = System.IO.Directory.GetFiles(fileDirectory & "file") '取附件文件
                If FilesCollection.Length > 0 Then
                    Dim filezipname As String = fileDirectory & fileRealName & ".zip"
                    Dim oZipFile As ICSharpCode.SharpZipLib.Zip.ZipFile
                    oZipFile = ICSharpCode.SharpZipLib.Zip.ZipFile.Create(filezipname)
                    ' Close runs in Finally, so the archive is released even if adding a file
                    ' fails.
                    Try
                        oZipFile.BeginUpdate()
                        oZipFile.Add(fileDirectory & fileName, fileName) '加入report文件
                        Dim spath As String
                        For Each spath In FilesCollection '加入附件目录下所有
                            oZipFile.Add(spath, Pubfunc.GetPureFileName(spath, ""))
                        Next
                        oZipFile.CommitUpdate()
                    Finally
                        oZipFile.Close()
                    End Try

                    ' Once the report is inside the archive, its loose copy is removed and
                    ' fileName switches to the .zip, so the download below sends the archive.
                    If System.IO.File.Exists(fileDirectory & fileName) Then
                        System.IO.File.Delete(fileDirectory & fileName)
                    End If

                    fileName = fileRealName & ".zip"

                End If
            End If

            '下载
        Else
            Dim ptabs As ESRtTables
            ' When the report tables cannot be loaded, the method returns without writing a file.
            If Not GetTabs_new_(Me, ptabs, thisConn, Session("repref"), 0) Then
                Return
            End If
            Dim ssql As String

            '导出EXCEL
            If fileType = ENUM_EXPORT_FILETYPE.kXls OrElse fileType = ENUM_EXPORT_FILETYPE.kXlsx Then

                ssql = ""
                ' rcIds from the query string, if given, is passed on to CreateExcelByTab;
                ' otherwise an empty string is sent.
                If Not Request.QueryString.Item("rcIds") Is Nothing Then
                    ssql = Request.QueryString.Item("rcIds")
                End If

                '通用的创建excel
                publicCls.CreateExcelByTab(ptabs, bExportAll, thisConn.m_stateForEsCore3.loginInfo.userId, sDefaultFileName, fileDirectory, Session("exportDataListPara"), CType(fileType, publicCls.ENUM_EXPORT_FILETYPE), ssql, thisConn.m_stateForEsCore3)

                System.IO.File.Copy(fileDirectory & sDefaultFileName, fileDirectory & fileName, True)

            End If

        End If


        Response.AddHeader("Content-Type", "application/octet-stream;")
        ' UrlEncode turns spaces into "+", which would show literally in the saved name, so they
        ' become %20: "my report.xls" is sent as "my%20report.xls".
        Response.AddHeader("Content-Disposition", "attachment;filename=" & Server.UrlEncode(fileName).Replace("+", "%20"))
        Response.ContentEncoding = Encoding.Default

        Response.WriteFile(fileDirectory & fileName)
        Response.Flush()

        ' Cleanup runs after the file has been flushed to the client; deleting chart\file
        ' recursively clears the attachments gathered for the zip.
        If System.IO.File.Exists(fileDirectory & sDefaultFileName) Then
            System.IO.File.Delete(fileDirectory & sDefaultFileName)
        End If

        If System.IO.File.Exists(fileDirectory & fileName) Then
            System.IO.File.Delete(fileDirectory & fileName)
        End If

        If System.IO.Directory.Exists(fileDirectory & "file") Then
            System.IO.Directory.Delete(fileDirectory & "file", True)
        End If
        If System.IO.File.Exists(fileDirectory & sDefaultFileName) Then
            System.IO.File.Delete(fileDirectory & sDefaultFileName)
        End If
        '下载后删除Excel文件。

        Response.End()
        Response.Close()

    End Sub

End Class
End Namespace
