' Sends errors and scripts from a web form to the browser in three ways: registering a custom
' script block, registering a script that opens an error page in a popup or shows an alert, and
' writing a JSON error body. Each is a shared method that works on the Page passed in. The first
' two only register markup, which the page emits when it renders. ResponseErr instead writes the
' response itself and ends it.
Imports System.Text
Imports System.Web.UI

Namespace ESWeb10.ESWeb10
Public Class errWindow
    ''' <summary>
    ''' 在客户端输出一段script脚本
    ''' </summary>
    ''' <param name="scriptContent">脚本内容</param>
    ''' <param name="scriptName">脚本放置节点,如放置在script节点，填写Javascript</param>
    ''' <param name="ScriptId">脚本ID</param>
    ''' <param name="isDefer">是否延迟加载</param>
    Public Shared Sub innerScript(ByRef page As Page, ByVal scriptContent As String, Optional ByVal scriptName As String = "JavaScript", Optional ByVal ScriptId As String = "showMsgClientScript", Optional ByVal isDefer As Boolean = True, Optional ByVal scriptType As Integer = 0)
        Dim sb As New StringBuilder
        ' scriptName fills both the type and language attributes, so the default "JavaScript"
        ' gives type=text/JavaScript. isDefer adds the defer attribute.
        If isDefer Then
            sb.Append("<script type=text/" & scriptName & " language=" & scriptName & " defer>" & vbCrLf)
        Else
            sb.Append("<script type=text/" & scriptName & " language=" & scriptName & ">" & vbCrLf)
        End If
        sb.Append(scriptContent & vbCrLf & "<" & "/script>" & vbCrLf)
        Dim showMsg As String = sb.ToString
        sb = Nothing
        ' A scriptType of 0 registers a client script block, and any other value registers a
        ' startup script. ScriptId and the page type form the key.
        If scriptType = 0 Then
            page.ClientScript.RegisterClientScriptBlock(page.GetType(), ScriptId, showMsg)
        Else
            page.ClientScript.RegisterStartupScript(page.GetType(), ScriptId, showMsg)
        End If
    End Sub

    Public Shared Sub errDebug(ByRef page As Page, ByVal errNumber As String, ByVal errmessage As String, Optional ByVal showType As Boolean = True)
        Dim rm As System.Resources.ResourceManager = page.Application.Item("RM")
        Dim sb As New StringBuilder, errMessagePageUrl As String
        sb.Append("<script type='text/javascript' language='javascript'>" & vbCrLf)
        errmessage = PubWeb.instead(errmessage, 2)
        With sb
            If showType Then
                errMessagePageUrl = page.TemplateSourceDirectory
                ' If the directory is longer than one character and its first character is not
                ' "/", a trailing slash is added. For example, "~/Main" becomes "~/Main/".
                If errMessagePageUrl.Length > 1 AndAlso Left(errMessagePageUrl, 1) <> "/" Then errMessagePageUrl &= "/"
                .Append("window.open(""")
                ' These are substring tests, so "/sa" also matches "/sample". A match makes the
                ' URL go up a level, so "/app/Main" yields "../Main/showError.aspx".
                If InStr(errMessagePageUrl.ToLower, "/appfunc") > 0 Or InStr(errMessagePageUrl.ToLower, "/main") > 0 Or _
                InStr(errMessagePageUrl.ToLower, "/sa") > 0 Or InStr(errMessagePageUrl.ToLower, "/temp") > 0 Or _
                InStr(errMessagePageUrl.ToLower, "/requesturl") > 0 Or InStr(errMessagePageUrl.ToLower, "/sys") > 0 Or _
                InStr(errMessagePageUrl.ToLower, "/externallink") > 0 Or InStr(errMessagePageUrl.ToLower, "/agent") > 0 Then
                    .Append("../Main/showError.aspx?errMessage=")
                Else
                    .Append("Main/showError.aspx?errMessage=")
                End If
                .Append(page.Server.UrlEncode(errmessage))
                .Append("&errNumber=")
                .Append(errNumber)
                ' Closes the window.open call with the window name "errorPage". The trailing "<"
                ' starts the closing tag that the append after the If finishes.
                .Append("""" & ",""errorPage"",""width=400,height=300,resizable=yes"");" & vbCrLf & "<")
            Else
                .Append("alert(""")
                .Append(Resources.res.S00066)
                .Append(errNumber)
                .Append("\n")
                .Append(Resources.res.S00067)
                ' Line breaks become \n escapes so the message stays inside one JavaScript string
                ' literal.
                .Append(Replace(errmessage, vbCrLf, "\n"))
                .Append("\n"")" & vbCrLf & "<")
            End If
            .Append("/script>" & vbCrLf)
        End With
        Dim showMsgScript As String = sb.ToString
        sb = Nothing
        If Not page.ClientScript.IsClientScriptBlockRegistered("errClientScript") Then
            page.ClientScript.RegisterStartupScript(page.GetType(), "errClientScript", showMsgScript)
        End If
    End Sub

    Public Shared Sub ResponseErr(ByRef page As Page, errNum As Long, errDesc As String)
        ' Builds the JSON object isOk=false, errNum, errMsg.
        Dim h As New Hashtable
        h.Add("isOk", False)
        h.Add("errNum", errNum)
        h.Add("errMsg", errDesc)
        Dim sJson As String = ESWeb10.JsonTools.toJson(h, False)
        page.Response.AppendHeader("xh-id", inc.mainfunc.getXHID(page.Request.Headers))
        page.Response.Write(sJson)
        page.Response.Flush()
        ' End stops page processing after the flushed body, so code following the call site does
        ' not run.
        page.Response.End()
        page.Response.Close()
    End Sub
End Class
End Namespace
