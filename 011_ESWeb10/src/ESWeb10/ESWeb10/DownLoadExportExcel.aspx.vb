' Sends the current session's exported files to the browser as one download, then removes them
' from the server. The files sit in a folder under chart named by the login session id, which is
' the folder the export pages fill. With more than one file they are first packed into a zip named
' after the session id beside that folder. With one file, that file is sent as it is. After the
' bytes are flushed, both the zip and the whole session folder are deleted, so a second call finds
' nothing left.
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Checksums
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10
Partial Public Class DownLoadExportExcel
    Inherits ESBasePage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim ajaxResult As New Hashtable
        Dim sResponse As String = "{isOk:false,errNum:-2,errMsg:'error'}"
        ' Without a session connection the page sends a JSON error, and Response.End stops the
        ' request here, so the code below never runs without a login.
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

        Randomize()

        Dim spcPath As String = Server.MapPath("../chart") & "\"
        Dim zipPath As String = spcPath + thisConn.m_stateForEsCore3.loginInfo.sesId
        Dim pathFileCount As Integer = IO.Directory.GetFiles(zipPath).Length
        Dim zipFileName As String
        Dim strZipPath As String
        ' Two or more files are zipped; for example three exported sheets become one zip with
        ' three entries, while a single file is sent directly.
        If pathFileCount > 1 Then
            zipFileName = thisConn.m_stateForEsCore3.loginInfo.sesId + ".zip"

            strZipPath = spcPath + zipFileName

            Dim s As ZipOutputStream = New ZipOutputStream(System.IO.File.Create(strZipPath))
            Dim crc As New Crc32()
            ' Level 0 stores entries without compression; each file is read whole into memory so
            ' its size and CRC can be set on the entry before the bytes are written.
            s.SetLevel(0)
            Try

                For Each fil In IO.Directory.GetFiles(zipPath)
                    Dim Fs As System.IO.FileStream = System.IO.File.OpenRead(fil)
                    Dim buff(Fs.Length - 1) As Byte
                    '读取文件内容到buff
                    Fs.Read(buff, 0, buff.Length)
                    '建立该文件的压缩'句柄'
                    Dim Ent As New ZipEntry(fil.Substring(fil.LastIndexOf("\") + 1))
                    Ent.DateTime = DateTime.Now
                    Ent.Size = Fs.Length
                    '关闭当前文件的读取
                    Fs.Close()
                    '将文件流的二进制转换为crc32进行校验
                    crc.Reset()
                    crc.Update(buff)
                    Ent.Crc = crc.Value
                    '将该文件写入ZIP文件
                    s.PutNextEntry(Ent)
                    '将buff写入该文件
                    s.Write(buff, 0, buff.Length)

                Next
            Catch ex As Exception
                ' The Finally block still finishes and closes the zip stream, which releases the
                ' file before the exception propagates.
                Throw

            Finally
                s.Finish()
                s.Close()
            End Try

        Else
            strZipPath = IO.Directory.GetFiles(zipPath)(0)
            zipFileName = Pubfunc.GetPureFileName(strZipPath, "")
        End If

        Response.AddHeader("Content-Type", "application/octet-stream;")
        ' UrlEncode turns spaces into '+', which is replaced by %20 so the saved name keeps its
        ' spaces; 'a b.zip' becomes 'a%20b.zip'.
        Response.AddHeader("Content-Disposition", "attachment;filename=" + Server.UrlEncode(zipFileName).Replace("+", "%20"))
        Response.ContentEncoding = System.Text.Encoding.Default
        Response.WriteFile(strZipPath)
        Response.Flush()
        ' Deletion comes after Flush so the contents have already been sent; the recursive folder
        ' delete also removes the single file sent in the one-file case.
        If System.IO.File.Exists(strZipPath) Then
            System.IO.File.Delete(strZipPath)
        End If
        If System.IO.Directory.Exists(zipPath) Then
            System.IO.Directory.Delete(zipPath, True)
        End If
        Response.End()
        Response.Close()

    End Sub

End Class
End Namespace
