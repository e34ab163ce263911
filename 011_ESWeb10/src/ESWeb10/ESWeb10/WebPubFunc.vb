' Shared helpers for ASP.NET pages. They read appSettings and query-string values with fallbacks,
' read or write one key inside a named multi-value cookie, and add stylesheet and script tags to
' the page header. A Shared version string is appended as "?v=" to resource URLs; it lives in a
' Shared field, so one SetSrcVer call changes what every later GetSrcVer returns for the whole
' application.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ESWeb10.ESWeb10
    Partial Public Class WebPubFunc
        ''' <summary>
        ''' Stays "1.0.0" until SetSrcVer is called with a different, non-empty value.
        ''' </summary>
        Public Shared m_sVer As String = "1.0.0"

        ''' <summary>
        ''' 获取配置文件属性值，如果为空返回""
        ''' </summary>
        ''' <param name="name"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetSettings(ByVal name As String, Optional defaultV As Object = Nothing) As Object
            Dim val As Object = System.Configuration.ConfigurationManager.AppSettings.Item(name)
            ' Only a missing setting falls through to defaultV, and to "" when there is no
            ' default. A setting that is present but empty is returned as "".
            If val IsNot Nothing Then Return val
            If defaultV IsNot Nothing Then Return defaultV

            Return ""
        End Function

        Public Shared Function GetRequest(request As HttpRequest, name As String, Optional defaultV As Object = Nothing) As Object

            ' Reads only the query string, not form fields. An empty value counts as missing and
            ' returns defaultV, which may be Nothing.
            Dim val = request.QueryString(name)

            If String.IsNullOrEmpty(val) Then Return defaultV

            Return val
        End Function


        ''' <summary>
        ''' 保存cookie 
        ''' </summary>
        ''' <param name="request"></param>
        ''' <param name="response"></param>
        ''' <param name="name"></param>
        ''' <param name="key"></param>
        ''' <param name="val"></param>
        ''' <remarks></remarks>
        Public Shared Sub SaveCookie(request As HttpRequest, response As HttpResponse, name As String, key As String, val As String, Optional path As String = "")
            ' Nothing is written when the incoming request already carries the same value, so an
            ' unchanged cookie is not sent back.
            If request.Cookies.Item(name) IsNot Nothing AndAlso String.IsNullOrEmpty(request.Cookies(name).Item(key)) = False AndAlso request.Cookies(name).Item(key).Equals(val) = True Then
                Exit Sub
            End If

            ' Indexing Response.Cookies by name creates the cookie when it is absent. Each write
            ' pushes the expiry one year past the current time.
            response.Cookies.Item(name).Item(key) = val
            If Not String.IsNullOrEmpty(path) Then response.Cookies.Item(name).Path = path
            response.Cookies.Item(name).Expires = Now.AddYears(1)

        End Sub

        ''' <summary>
        ''' 获取保存的cookie的值，如果为nothing，返回默认值
        ''' </summary>
        ''' <param name="request"></param>
        ''' <param name="name"></param>
        ''' <param name="key"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetCookie(request As HttpRequest, name As String, key As String, Optional defaultV As String = "") As String
            Dim res As String = defaultV
            ' An empty stored value also returns defaultV.
            If request.Cookies.Item(name) IsNot Nothing AndAlso String.IsNullOrEmpty(request.Cookies.Item(name).Item(key)) = False Then
                res = request.Cookies.Item(name).Item(key)
            End If

            Return res
        End Function

        Public Shared Sub LinkStyle(page As Page, styleLink As String)
            Dim linkObj As HtmlLink
            linkObj = New HtmlLink()

            linkObj.Attributes.Add("rel", "stylesheet")
            linkObj.Attributes.Add("type", "text/css")
            ' styleLink is used as given, while LinkJs passes its URL through ResolveClientUrl, so
            ' only script URLs may use the "~/" application-relative form.
            linkObj.Attributes.Add("href", styleLink)

            page.Header.Controls.Add(linkObj)
        End Sub

        Public Shared Sub LinkJs(page As Page, jsUrl As String)
            Dim jsObj As HtmlGenericControl
            jsObj = New HtmlGenericControl
            jsObj.TagName = "script"
            jsObj.Attributes.Add("type", "text/javascript")
            jsObj.Attributes.Add("src", page.ResolveClientUrl(jsUrl))
            page.Header.Controls.Add(jsObj)
        End Sub

        ''' <summary>
        ''' 获取一个加载js的版本号，我们需要页面上加载相同版本号的js与css
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetSrcVer() As String

            ' With the default version this returns "?v=1.0.0".
            Return "?v=" & m_sVer

        End Function

        Public Shared Sub SetSrcVer(v As String)

            ' Nothing or an empty string keeps the current version.
            If String.IsNullOrEmpty(v) Then Exit Sub
            If String.Compare(v, m_sVer) <> 0 Then
                m_sVer = v
            End If

        End Sub

    End Class
End Namespace
