' Copies a template file into the chart folder under a random name and returns an absolute URL to
' it, built from the scheme, server name, a port and this page's path. Before copying, it deletes
' the chart subfolder named after the current login's session id. The port comes from the
' browser-side URL posted as urlInBw when that URL carries one, and from the server variables
' otherwise.
Imports System.IO
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10

    Public Class getExportUrl
        Inherits ESBasePage
        Private mhBookDatas As Hashtable


        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

            Dim oJsRtn As New Hashtable()
            Dim sRtn As String = "{isOk:false,errNum:-2,errMsg:'error'}"
            ' The session error reply is written and Response.End stops the request here.
            If Session("conn") Is Nothing Then
                oJsRtn.Add("isOk", False)
                oJsRtn.Add("errNum", -2)
                oJsRtn.Add("errMsg", mRm.GetString("S00272"))
                sRtn = JsonTools.toJson(oJsRtn, False)

                Response.AppendHeader("xh-id", getXHID(Request.Headers))
                Response.Write(sRtn)
                Response.Flush()
                Response.End()
                Response.Close()

            End If

            Dim iFid As String = Request("sTid").Trim()

            ' A blank sTid returns without writing any reply.
            If iFid = "" Then
                Exit Sub
            End If
            Dim sUrlAddress As String = Request.Form("urlInBw")
            ' A missing urlInBw becomes "", so the IndexOf calls below work on a string and simply
            ' find nothing.
            If String.IsNullOrEmpty(sUrlAddress) Then
                sUrlAddress = ""
            End If

            Dim sRtTmpUrl As String
            Dim sTmpFname As String
            Dim sportNumber As String
            Dim surl As String
            Dim i As Int32
            Dim sExp As String = String.Empty
            Dim pkDir As String
            Dim sCurPath As String

            '前面没有强制绑定，所以可以改名 
            Randomize()
            ' The name is Timer (seconds since midnight) followed by a random fraction; no part of
            ' it comes from the request.
            sTmpFname = Microsoft.VisualBasic.Timer & CStr(Rnd())

            pkDir = Server.MapPath("../chart") & "\"

            pkDir = pkDir & sTmpFname
            ' The chart subfolder for this login's session id is removed with all of its contents
            ' whenever it exists.
            sCurPath = Server.MapPath("../chart") + "\" + thisConn.m_stateForEsCore3.loginInfo.sesId + "\"
            If Directory.Exists(sCurPath) Then '删除不再占用的将被占用的目录
                Directory.Delete(sCurPath, True)
            End If

            surl = ""
            sportNumber = ""
            i = sUrlAddress.IndexOf("://")
            If i < 0 Then
                i = sUrlAddress.IndexOf(":\\")
            End If

            If i > 0 Then
                '分析第一个冒号之后的，到下一个 / ，之间的字符串，如果有，则取最后一个冒号之后的数字部分作为端口，如果没有，默认80端口。 
                sUrlAddress = sUrlAddress.Substring(i + ":\\".Length)
                i = sUrlAddress.IndexOf("/")
                If i < 0 Then
                    i = sUrlAddress.IndexOf("\")
                End If

                If i > 0 Then
                    sUrlAddress = sUrlAddress.Substring(0, i)

                    ' At least two characters must come before the colon, and a non-numeric part
                    ' after it is dropped; if no slash or backslash follows the host, the port is
                    ' not read at all.
                    If sUrlAddress.IndexOf(":") > 1 Then
                        sportNumber = sUrlAddress.Split(":")(1)
                        If Not IsNumeric(sportNumber) Then
                            sportNumber = ""
                        End If
                    End If
                End If
            End If

            ' With no usable port from the browser URL, the port this request arrived on is used.
            If String.IsNullOrEmpty(sportNumber) Then
                sportNumber = Request.ServerVariables("SERVER_PORT")

            End If
            Dim sHeader As String = "HTTP://"
            ' Only the request URL's scheme decides HTTPS; the port is left out only when it
            ' equals "80", so any other port, 443 included, is written into the URL.
            If Request.Url.ToString().ToUpper().StartsWith("HTTPS") Then
                sHeader = "HTTPS://"
            End If
            If sportNumber = "80" Then
                surl = sHeader & Request.ServerVariables("SERVER_NAME") & Request.ServerVariables("URL")
            Else
                surl = sHeader & Request.ServerVariables("SERVER_NAME") & ":" & sportNumber & Request.ServerVariables("URL")

            End If

            '建立模板仓库管理对象，并链接配置文件
            Dim oDfRepo As New cTmpRepo

            oDfRepo.Connect(thisConn.m_stateForEsCore3, "", "")

            Dim oDfBase As cTmp = oDfRepo.GetOne(iFid, CESEnum_KeyName.KN_Id, False)

            If oDfRepo.ErrNumber <> 0 Then
                Dim oP As System.Web.UI.Page = Me
                errWindow.errDebug(oP, CStr(oDfRepo.ErrNumber - vbObjectError), oDfRepo.ErrDescription, True)
                Exit Sub
            End If


            If Not oDfRepo.GetTmpFile(iFid, pkDir, sExp, oDfBase.FileFormat, True) Then
                Dim oP As System.Web.UI.Page = Me
                errWindow.errDebug(oP, CStr(oDfRepo.ErrNumber - vbObjectError), oDfRepo.ErrDescription, True)
                Exit Sub
            End If



            '建立目标文件名
            sTmpFname = sTmpFname & "." & sExp

            sRtTmpUrl = surl.ToLower().Replace("requesturl/getexporturl.aspx", "chart/" & sTmpFname.ToLower())


            oJsRtn.Add("isOk", True)
            oJsRtn.Add("sRturl", sRtTmpUrl)
            ' sFileName is the bare generated name with its extension and no folder.
            oJsRtn.Add("sFileName", sTmpFname)

            sRtn = JsonTools.toJson(oJsRtn, False)

            Response.AppendHeader("xh-id", getXHID(Request.Headers))
            Response.Write(sRtn)
            Response.Flush()
            Response.End()
            Response.Close()

        End Sub
    End Class
End Namespace
