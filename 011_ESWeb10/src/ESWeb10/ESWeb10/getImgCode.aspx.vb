' Issues and checks image verification codes for login, selected by the query value sType. For
' sType 0 it builds a code image with ESImgCode and saves it as a GIF under chart. The code goes
' into Session("ImgCode") and the file path into Session("ImgPath"), and the client gets the
' relative path. For sType 1 it compares the posted sSendVfCode with the stored code. The
' appSetting verifyCodeAtLogin, when present, overrides the default character count, character
' mode and verify mode. Every reply is JSON, and subExitPage ends the response, so code after its
' calls is not reached.
Namespace ESWeb10.ESWeb10
Public Class getImgCode
    Inherits ESBasePage
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Enum SendOprType
        GetImg = 0
        GetVerity = 1
    End Enum
    Enum vfWebCfig
        vfShow = 1
        vfCodeNum = 4
        vfCodeMode = 1
        vfMode = 0
    End Enum
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '程序安装目录\BrariTor\web\ESWebUsr\wizards\chart 下有GIF临时文件
        DeleteOldFileInDir(Server.MapPath("../chart"))
        Dim h As New Hashtable
        Dim jsonString As String = "{isOk:false,errNum:-2,errMsg:'error'}"
        ' A missing or empty sType ends the request with error 484.
        If Request.QueryString.Item("sType") = Nothing OrElse Request.QueryString.Item("sType") = "" Then
            Me.subExitPage(False, 484, mRm.GetString("S00484"))
        End If
        '校验操作类型
        If IsNumeric(Request.QueryString.Item("sType")) AndAlso Request.QueryString.Item("sType") = SendOprType.GetVerity Then
            '检验Verify发送的值
            If Request.QueryString.Item("sSendVfCode") = Nothing OrElse Request.QueryString.Item("sSendVfCode") = "" Then
                Me.subExitPage(False, 479, mRm.GetString("S00479"))
            End If
        End If

        Dim vfShow As Integer = 1 '是否显示参数
        Dim vfCharNum As Integer = 4
        Dim vfCharMode As Integer = 1
        Dim vfMode As Integer = 0
        Dim sType As Integer   '操作类型
        Try
            sType = Request.QueryString.Item("sType")
            Dim img_config As String = System.Configuration.ConfigurationManager.AppSettings("verifyCodeAtLogin")
            If Not img_config = Nothing Then
                ' The setting is a comma list read as show, character count, character mode,
                ' verify mode, for example "1,4,1,0"; fewer than four parts gives error 486, and
                ' an empty part keeps its default.
                Dim config As [String]() = img_config.Split(New [Char]() {","c})
                If config.Length < 4 Then
                    Me.subExitPage(False, 486, mRm.GetString("S00486"))
                Else

                    If (Not (config(0) = Nothing)) And (Not (config(0) = "")) Then
                        vfShow = config(0)
                    End If
                    If (Not (config(1) = Nothing)) And (Not (config(1) = "")) Then
                        vfCharNum = config(1)
                    End If
                    If (Not (config(2) = Nothing)) And (Not (config(2) = "")) Then
                        vfCharMode = config(2)
                    End If
                    If (Not (config(3) = Nothing)) And (Not (config(3) = "")) Then
                        vfMode = config(3)
                    End If

                End If
            End If
        Catch ex As Exception
            Me.subExitPage(False, -2, ex.Message)
        End Try
        Dim oImgCode As New ESImgCode
        Dim sImgCode As [String] '生成的验证码
        Dim sImgFileName As [String] '图片生成的文件名
        Dim dtNow As Date
        If sType = SendOprType.GetImg Then
            '------------------------------------ 登陆时生成验证码
            If Session("ImgPath") <> Nothing Then
                ' The previous image for this session is deleted before a new one replaces it in
                ' Session("ImgPath").
                Call Me.subDelImgFile(Session("ImgPath"))
            End If
            Try
                '设置属性
                oImgCode.CharNum = vfCharNum
                oImgCode.CharMode = vfCharMode
                '验证码宽度、高度
                If Request.QueryString.Item("sWidth") <> Nothing And Request.QueryString.Item("sWidth") <> 0 Then
                    oImgCode.ImgWidth = Request.QueryString.Item("sWidth").Trim()
                Else
                    oImgCode.ImgWidth = 0  '默认两端各4个像素点
                End If
                If Request.QueryString.Item("sHeight") <> Nothing And Request.QueryString.Item("sHeight") <> 0 Then
                    oImgCode.ImgHeight = Request.QueryString.Item("sHeight").Trim()
                Else
                    oImgCode.ImgHeight = 0 '默认两端各4个像素点
                End If
                If oImgCode.CreateImg() = True Then
                    dtNow = DateTime.Now
                    '获得文件名
                    sImgFileName = dtNow.ToString("yyMMddTHHmmss") & "_" & Guid.NewGuid().ToString("N")
                    sImgCode = oImgCode.Code
                    ' The code stays on the server for the later sType 1 request.
                    Session("ImgCode") = oImgCode.Code

                    '添加到HTML页上
                    Dim bmp As System.Drawing.Image = oImgCode.Img

                    ' The full server path is kept for deletion, while the client receives the
                    ' relative "chart/...gif" path.
                    Session("ImgPath") = Server.MapPath("../chart/" & sImgFileName & ".gif")
                    '保存到服务器上
                    bmp.Save(Session("ImgPath"), System.Drawing.Imaging.ImageFormat.Gif)

                    bmp.Dispose()
                    bmp = Nothing
                    oImgCode = Nothing
                    '成功
                    h.Add("isOk", True)
                    h.Add("oImg", "chart/" & sImgFileName & ".gif")

                    jsonString = JsonTools.toJson(h, False)

                    Response.Write(jsonString)
                Else
                    Dim sErr As String
                    ' The component's own error text is used when it set an error number;
                    ' otherwise the generic S00478 message is sent.
                    If oImgCode.ErrNumber <> 0 Then
                        sErr = oImgCode.ErrDescription
                    Else
                        sErr = mRm.GetString("S00478")
                    End If

                    oImgCode = Nothing
                    Me.subExitPage(False, -2, sErr)
                    Return
                End If

            Catch ex As Exception
                oImgCode = Nothing
                Me.subExitPage(False, -2, ex.Message)
                Return
            Finally
                ' Every outcome of the image branch ends the response here, including the success
                ' reply written above.
                Response.Flush()
                Response.End()
                Response.Close()
            End Try
        ElseIf sType = SendOprType.GetVerity Then
            ' No stored code, because none was issued or it was already checked, gives error 480.
            If Session("ImgCode") = Nothing Then
                oImgCode = Nothing
                Me.subExitPage(False, 480, mRm.GetString("S00480"))
            Else
                oImgCode.VerityMode = vfMode
                ' The stored code is removed on success and on failure alike, so each code can be
                ' checked once and a wrong entry needs a new image.
                If oImgCode.GetVerity(Session("ImgCode"), Request.QueryString.Item("sSendVfCode").Trim()) = True Then
                    oImgCode = Nothing
                    Session.Remove("ImgCode")
                    If Session("ImgPath") <> Nothing Then
                        ' Only a successful check deletes the image; after a failure the path
                        ' stays in the session until the next sType 0 request deletes it.
                        Call Me.subDelImgFile(Session("ImgPath"))
                    End If

                    Me.subExitPage(True, 0, "")
                Else
                    oImgCode = Nothing
                    Session.Remove("ImgCode")
                    Me.subExitPage(False, 481, mRm.GetString("S00481"))
                End If
            End If
        Else
            ' Any other numeric sType, such as 2, gives error 485.
            Me.subExitPage(False, 485, mRm.GetString("S00485"))
        End If

    End Sub
    ''' <summary>
    ''' Builds the isOk, errNum and errMsg reply, writes it and ends the response, so a caller's
    ''' statements after the call are not reached.
    ''' </summary>
    Private Sub subExitPage(ByVal isOK As Boolean, ByVal errNum As Integer, ByVal errMsg As String)
        Dim h As New Hashtable
        Dim jsonString As String
        jsonString = "{isOk:false,errNum:-2,errMsg:'error'}"
        h.Add("isOk", isOK)
        h.Add("errNum", errNum)
        h.Add("errMsg", errMsg)

        jsonString = JsonTools.toJson(h, False)


        Response.Write(jsonString)
        Response.Flush()
        Response.End()
        Response.Close()
    End Sub
    ''' <summary>
    ''' Errors while deleting, such as a locked or missing file, are ignored so cleanup never
    ''' interrupts the reply.
    ''' </summary>
    Private Sub subDelImgFile(ByVal GIFpath As String)
        Try
            Dim oFile As New System.IO.FileInfo(GIFpath)
            If oFile.Exists Then
                oFile.Delete()
            End If
        Catch ex As Exception
        End Try

    End Sub


End Class
End Namespace
