Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports CLDBCommon
Imports ES_Pub_Functions
Imports ESWeb10.ESWeb10

''' <summary>
''' The site's pages in-process, behind the login, which the licence check refuses here: an ASP.NET application domain of
''' the site's copy (ApplicationHost), whose session holds what a login past the check leaves. The test makes the user's
''' connection state (as the core's GetInitConn hands it, with the user's flags and the licence's answer: feature 6,
''' unlimited users) and runs the site's own EsWebCore.AfterLogin on it for the rest (as a child login does: without the
''' login's log line, whose text res.S00290 is a hidden string). The grid style that ESVbPub.AfterLoginOnUI then leaves
''' (publicCls.ReturnStr, which reads its default font name from the hidden res.S00572) is written as it leaves it for a
''' saved grid style that names its font and keeps the other defaults; then opens a page in that session.
''' </summary>
Public Class PageHost
    Inherits MarshalByRefObject
    Private m_session As HttpSessionStateContainer

    ''' <summary>Starts the application domain of the site at root (its bin holds this assembly, see Site).</summary>
    Public Shared Function Start(root As String) As PageHost
        Return CType(ApplicationHost.CreateApplicationHost(GetType(PageHost), "/", root), PageHost)
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>A new session, logged in as user userId of the application database db.</summary>
    Public Sub LogIn(db As String, userId As Integer)
        m_session = New HttpSessionStateContainer(Guid.NewGuid().ToString("N").Substring(0, 24), New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        Dim ctx As HttpContext = Context(New Request("Appfunc/main.aspx", "", Nothing, False))
        Dim thisConn As New connInfo
        Dim st As CESTypeConnState = DBHelper.GetConnBeforeLogin("127.0.0.1", 7777, db, Path.Combine(HttpRuntime.BinDirectory, "server.ini"))
        st.isWeb = True
        Dim users As New ESUserRepo
        users.Connect(st, "", "")
        Dim u As ESUser = users.GetOne(userId, Nothing, True, False, True, False, Nothing)
        If u Is Nothing Then Throw New InvalidOperationException(users.ErrDescription)
        Dim sys As CESTypeConnState = st
        sys.db = "ESSystem"
        Dim ps As New cESParams()
        ps.SetText(0, "Db", db)
        Dim app As IESRecordset = DBHelper.CreateDba(sys).ExecQuery("select AppId from ES_Application where Db = ?", ps)
        st.loginInfo.appId = app.get_fieldsInt(0, 0)
        st.loginInfo.userId = u.Id
        st.loginInfo.userLogin = u.Login
        st.loginInfo.userName = u.Name
        st.loginInfo.isAdmin = u.IsAdministrator
        st.loginInfo.isDeptAdmin = u.IsDeptAdmin
        st.loginInfo.isProcessAdmin = u.IsProcAdmin
        st.loginInfo.isAuthAdmin = u.IsAuthAdmin
        st.loginInfo.isDesigner = u.IsDesigner
        st.loginInfo.chargeDeptId = u.ChargeDeptIds
        st.loginInfo.feature = 6
        thisConn.loginAppName = db
        thisConn.loginType = CESEnum_LoginType.LT_LocalAcct
        thisConn.m_stateForEsCore3 = st
        thisConn.clnVersion = ""
        thisConn.feature = 6
        thisConn.un = -1
        EsWebCore.AfterLogin(thisConn, False, ctx.Session, HttpRuntime.AppDomainAppPath & "chart\", False)
        ctx.Session("GridStyleStructure") = New inc.styleInfo With {.thBgColor = "#c9d7e4", .thbgFontColor = "#000000", .thbgFontName = "SimSun", .HbgFontName = "SimSun",
            .thbgFontSize = 12, .theight = 24, .HbgColor = "#ffffff", .HbgFontColor = "#000000", .HbgFontSize = 12, .Htheight = 24,
            .thselBgColor = "#c9d7e4", .thoverColor = "#E1E8EF", .thoutColor = "#FFF5D7", .turnColor1 = "white",
            .turnColor2 = "#E1E8EF", .pageSize = 20}
    End Sub

    ''' <summary>Opens a page (path and query from the web root) in the session, posting form (url-encoded) if given;
    ''' returns the status code, a new line and the page, or the exception that the page raised. An xhr call carries the
    ''' xh-id header that the pages' scripts send and their answers echo.</summary>
    Public Function Open(url As String, Optional form As String = Nothing, Optional xhr As Boolean = False) As String
        Dim body As Byte() = Nothing
        Dim status As String = Send(url, form, xhr, body)
        Return status & vbLf & Encoding.UTF8.GetString(body)
    End Function

    ''' <summary>Posts a file (fileName with text content) as a browser's upload form does (multipart); returns as Open.</summary>
    Public Function Upload(url As String, fileName As String, content As String) As String
        Dim body As Byte() = Nothing
        Dim form As String = "--b0" & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""" & fileName & """" & vbCrLf &
            "Content-Type: application/octet-stream" & vbCrLf & vbCrLf & content & vbCrLf & "--b0--" & vbCrLf
        Dim status As String = Send(url, form, False, body, "multipart/form-data; boundary=b0")
        Return status & vbLf & Encoding.UTF8.GetString(body)
    End Function

    ''' <summary>The file that a page hands out (an export), as the browser saves it.</summary>
    Public Function Download(url As String) As Byte()
        Dim body As Byte() = Nothing
        Send(url, Nothing, False, body)
        Return body
    End Function

    Private Function Send(url As String, form As String, xhr As Boolean, ByRef body As Byte(), Optional contentType As String = "application/x-www-form-urlencoded") As String
        Dim parts() As String = url.Split({"?"c}, 2)
        Dim wr As New Request(parts(0), If(parts.Length > 1, parts(1), ""), form, xhr, contentType)
        Dim ctx As HttpContext = Context(wr)
        Try
            Dim page As IHttpHandler = UI.PageParser.GetCompiledPageInstance("~/" & parts(0), HttpRuntime.AppDomainAppPath & parts(0), ctx)
            ctx.Handler = page
            page.ProcessRequest(ctx)
            ctx.Response.Flush()
            body = wr.Body.ToArray()
            Return ctx.Response.StatusCode & vbLf & If(ctx.Response.RedirectLocation, "")
        Catch ex As Exception
            body = Encoding.UTF8.GetBytes(ex.ToString())
            Return "500"
        Finally
            HttpContext.Current = Nothing
        End Try
    End Function

    ''' <summary>Runs f (a shared function of the tests) in the site's domain and returns its answer.</summary>
    Public Function Run(f As Func(Of String)) As String
        Return f()
    End Function

    ''' <summary>What the session holds under key (as text).</summary>
    Public Function SessionValue(key As String) As String
        Return If(DirectCast(m_session, IHttpSessionState)(key), "").ToString()
    End Function

    Private Function Context(wr As Request) As HttpContext
        Dim ctx As New HttpContext(wr)
        SessionStateUtility.AddHttpSessionStateToContext(ctx, m_session)
        HttpContext.Current = ctx
        Return ctx
    End Function

    ''' <summary>A browser's GET, or its POST of a form (with the browser's User-Agent, which pages read).</summary>
    Private Class Request
        Inherits SimpleWorkerRequest
        Private ReadOnly m_form As Byte()
        Private ReadOnly m_xhr As Boolean
        Private ReadOnly m_contentType As String
        Private ReadOnly m_page As String, m_query As String

        ''' <summary>What the page sent, text and files alike.</summary>
        Public ReadOnly Body As New MemoryStream()

        Public Sub New(page As String, query As String, form As String, xhr As Boolean, Optional contentType As String = "application/x-www-form-urlencoded")
            MyBase.New(page, query, TextWriter.Null)
            If form IsNot Nothing Then m_form = Encoding.UTF8.GetBytes(form)
            m_contentType = contentType
            m_xhr = xhr
            m_page = page
            m_query = query
        End Sub

        ' The page's whole path is its path (SimpleWorkerRequest takes what follows the first folder as path info), so the
        ' pages' relative paths (Server.MapPath("../chart")) resolve as in the site.
        Public Overrides Function GetUriPath() As String
            Return "/" & m_page
        End Function

        Public Overrides Function GetFilePath() As String
            Return "/" & m_page
        End Function

        Public Overrides Function GetPathInfo() As String
            Return ""
        End Function

        Public Overrides Function GetFilePathTranslated() As String
            Return Path.Combine(HttpRuntime.AppDomainAppPath, m_page)
        End Function

        Public Overrides Function GetRawUrl() As String
            Return "/" & m_page & If(m_query = "", "", "?" & m_query)
        End Function

        Public Overrides Sub SendResponseFromMemory(data() As Byte, length As Integer)
            Body.Write(data, 0, length)
        End Sub

        Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
            Dim bytes() As Byte = File.ReadAllBytes(filename)
            Body.Write(bytes, CInt(offset), CInt(If(length < 0, bytes.Length - offset, length)))
        End Sub

        Public Overrides Function GetUnknownRequestHeaders() As String()()
            Return If(m_xhr, {New String() {"xh-id", "1"}}, Nothing)
        End Function

        Public Overrides Function GetUnknownRequestHeader(name As String) As String
            Return If(m_xhr AndAlso name = "xh-id", "1", Nothing)
        End Function

        Public Overrides Function GetHttpVerbName() As String
            Return If(m_form Is Nothing, "GET", "POST")
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return m_form
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return m_form IsNot Nothing
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            If m_form IsNot Nothing AndAlso index = HeaderContentType Then Return m_contentType
            If m_form IsNot Nothing AndAlso index = HeaderContentLength Then Return m_form.Length.ToString()
            If index = HeaderUserAgent Then Return "Mozilla/5.0 (X11; Linux x86_64) Firefox/128.0"
            Return MyBase.GetKnownRequestHeader(index)
        End Function
    End Class
End Class
