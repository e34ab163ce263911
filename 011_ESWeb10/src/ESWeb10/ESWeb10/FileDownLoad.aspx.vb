' Sends the file named by the fileName query parameter as an attachment, but only when that file
' sits directly in the site's chart folder. With no database session it answers with a JSON error
' object instead, and Response.End stops the request before the download code. The folder check
' compares the resolved file's directory with the full path of ~/chart, ignoring case and trailing
' separators.
Namespace ESWeb10.ESWeb10
Public Class FileDownLoad
    Inherits ESBasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim msg As New Hashtable
        Dim fileFullName As String
        REM 2014-5-6 数据库关闭后，报表可以正常显示，但选择必要字段项后，点击检索按钮，则出错（错误代码：-20000），该错误由LoktModOpen函数抛出，该函数的具体错误为-20000。
        Dim jsonMsg As String = "{isOk:false,errNum:-2,errMsg:'error'}"

        If Session("conn") Is Nothing Then
            msg.Add("isOk", False)
            msg.Add("errNum", -2)
            msg.Add("errMsg", mRm.GetString("S00272"))
            jsonMsg = JsonTools.toJson(msg, False)

            ' An xh-id header, built from the request headers by inc.mainfunc.getXHID, is returned
            ' with the error.
            Response.AppendHeader("xh-id", inc.mainfunc.getXHID(Request.Headers))
            Response.Write(jsonMsg)
            Response.Flush()
            Response.End()
            Response.Close()
        End If

        Dim strFiles As String
        strFiles = Request.QueryString("fileName")
        ' MapPath turns the virtual path into a physical one, so the check below looks at the
        ' folder the file actually resolves to.
        fileFullName = Request.MapPath(strFiles)
        REM 下载文件限定在chart目录下的文件，不能让客户任意下载webserver上的文件，否则会有安全漏洞e.g. FileDownload.aspx?fileName=config.xml,用户可以下载config.xml
        Dim fi As New System.IO.FileInfo(fileFullName)
        Dim chartDir As String = System.IO.Path.GetFullPath(Server.MapPath("~/chart")).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
        Dim fileDir As String = fi.DirectoryName.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
        ' A name pointing directly into the chart folder passes; a file in a subfolder of chart or
        ' anywhere else gets an empty response.
        If Not String.Equals(fileDir, chartDir, StringComparison.OrdinalIgnoreCase) Then
            Response.Write("")
            Response.End()
            Exit Sub
        End If
        REM 需考虑IE下只能导出中文名文件的特殊性
        REM a.xls是可以开的，给客户感觉文件是坏的，其实是用东方通浏览器（IE内核）用文字或浮点格式开时会因为扩展名不一致而弹出窗口提醒
        REM I/0 operation aborted错误因为禁止IE将IE的安全选中改为默认即可解决


        Response.AddHeader("Content-Type", "application/octet-stream;")
        REM 不包括路径名的文件名
        REM bug 0008256: [F0010074](系统管理)非系统管理员用户可以通过构造url下载任意文件
        Response.AddHeader("Content-Disposition", "attachment;filename=" & Server.UrlEncode(strFiles.Substring(strFiles.LastIndexOf("/") + 1)).Replace("+", "%20"))
        REM 设置编码格式
        Response.ContentEncoding = System.Text.Encoding.Default

        ' The download name set above is the text after the last slash of fileName, URL-encoded
        ' with "+" turned into "%20"; for example "chart/my file.xls" becomes "my%20file.xls".
        Response.WriteFile(fileFullName)
        Response.Flush()
        Response.End()
        Response.Close()

    End Sub
End Class
End Namespace
