Imports System.IO
Imports System.Net.Http
Imports CLDBCommon
Imports ES_Pub_Functions
Imports Lorsario.Zenvaro.Core
Imports Xunit

''' <summary>
''' An application database made by the core's database tools (a schema of ESMasterDB, filled with the scripts
''' ESApp.ini lists) and registered in ESSystem's ES_Application, and the site started on it.
''' </summary>
Public Class AppSite
    Inherits Site
    Public Const AppDb As String = "esweb10_app"
    Public Const AppId As Integer = 903
    Private ReadOnly m_sys As CESTypeConnState

    Public Sub New()
        Dim ini As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.ini")
        Dim sys As CESTypeConnState = DBHelper.GetConnBeforeLogin("127.0.0.1", 7777, "ESSystem", ini)
        If Dba(sys, "postgres").ExecQuery("select 1 from pg_database where datname = 'esmasterdb'").rowCount = 0 Then Exec(Dba(sys, "postgres"), "create database ESMasterDB")
        Dim idbm As IDBM20 = IDBMFactory.CreateIDBM(DBMSTypes.dmOpenGauss, sys)
        If Dba(sys, "ESMasterDB").ExecQuery("select 1 from information_schema.tables where table_schema = 'essystem' and table_name = 'es_application'").rowCount = 0 Then Create(idbm, sys, "ESSystem", "ESSystem.ini")
        Create(idbm, sys, AppDb, "ESApp.ini")
        Exec(Dba(sys, "ESSystem"), "delete from ES_Application where AppId = " & AppId)
        Exec(Dba(sys, "ESSystem"), String.Format("insert into ES_Application (Db, AppId, AppName, CreTime) values ('{0}', {1}, '{0}', localtimestamp)", AppDb, AppId))
        m_sys = sys
    End Sub

    ''' <summary>Runs SQL in the application database.</summary>
    Public Sub AppSql(sql As String)
        Exec(Dba(m_sys, AppDb), sql)
    End Sub

    ''' <summary>Runs SQL in ESSystem.</summary>
    Public Sub SysSql(sql As String)
        Exec(Dba(m_sys, "ESSystem"), sql)
    End Sub

    ''' <summary>The number of rows a query of the application database gives.</summary>
    Public Function AppRows(sql As String) As Integer
        Return Dba(m_sys, AppDb).ExecQuery(sql).rowCount
    End Function

    ''' <summary>The number of rows a query of ESSystem gives.</summary>
    Public Function SysRows(sql As String) As Integer
        Return Dba(m_sys, "ESSystem").ExecQuery(sql).rowCount
    End Function

    ''' <summary>The first value a query of the application database gives.</summary>
    Public Function AppValue(sql As String) As String
        Return CStr(Dba(m_sys, AppDb).ExecQuery(sql).fields(0))
    End Function

    ''' <summary>A template with one created data table of one text field Item, as the designer makes them.</summary>
    Public Function NewTemplate(name As String, ByRef table As ESRtTable) As cTmp
        Dim st As CESTypeConnState = m_sys
        st.db = AppDb
        st.loginInfo.userId = 1
        st.loginInfo.userName = "Admin"
        Dim tr As New cTmpRepo()
        tr.Connect(st, "", "")
        Dim t As New cTmp With {.Name = name, .No = name}
        Assert.True(tr.Add(t, ""), tr.ErrDescription)
        Dim rr As New ESRtTableRepo()
        rr.Connect(st, "", "")
        table = New ESRtTable With {.Name = "esweb10_" & name.ToLower(), .RtId = t.RtId}
        table.Fields.Add(New ESRtField With {.Name = "Item", .BaseType = CESEnum_BaseType.esBaseTypeString, .L = 50, .RtId = t.RtId})
        Assert.True(rr.Add(table, True), rr.ErrDescription)
        Return t
    End Function

    Private Shared Sub Create(idbm As IDBM20, sys As CESTypeConnState, db As String, iniFile As String)
        Exec(Dba(sys, "ESMasterDB"), "drop schema if exists " & db & " cascade")
        Assert.True(idbm.CreateDB(db, ""), idbm.ErrDescription)
        Dim dir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DBScripts")
        For Each name As String In File.ReadAllLines(Path.Combine(dir, iniFile))
            If name.Trim() <> "" Then idbm.ExecScriptFile(db, Path.Combine(dir, "openGauss", name.Trim() & ".sql"), sys.uid, sys.pwd)
        Next
    End Sub

    Private Shared Function Dba(st As CESTypeConnState, db As String) As IDBAccessor
        st.db = db
        Return DBHelper.CreateDba(st)
    End Function

    Private Shared Sub Exec(dba As IDBAccessor, sql As String)
        Assert.True(dba.ExecSql(sql), dba.errDescription)
        dba.CommitTrans()
    End Sub
End Class

''' <summary>Logging in on the login page (ESWebIndex.aspx), as a browser posts its form.</summary>
<Collection("site")>
Public Class LoginTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    ''' <summary>The login reaches the ES server's licence check, which the stand-in refuses: the page says so and opens no session.</summary>
    <Fact>
    Public Sub TheLoginIsRefusedByTheLicenceCheck()
        Using c = m_site.Client()
            Dim page As String = c.GetStringAsync("index.aspx").Result
            Dim form As Dictionary(Of String, String) = Site.FormFields(page)
            form("txtServerName") = "127.0.0.1"
            form("txtDB") = AppSite.AppDb
            form("txtUid") = "admin"
            form("txtPwd") = "x"
            form("btnSubmit") = "OK"
            Dim answer As String = c.PostAsync("index.aspx", New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
            Assert.Matches("id=""lblStatus""[^>]*>[^<]*no licence is registered", answer)
        End Using
    End Sub

    ''' <summary>The login that other pages post to RequestUrl_customLogin.aspx (as their XHR does, with an xh-id header) reaches the same licence check and answers its refusal as JSON.</summary>
    <Fact>
    Public Sub ThePostedLoginIsRefusedByTheLicenceCheck()
        Using c = m_site.Client()
            Dim form As New Dictionary(Of String, String) From {{"uLogin", "admin"}, {"uPwd", "x"}, {"uDB", AppSite.AppDb}, {"uOp", "login"}}
            c.DefaultRequestHeaders.Add("xh-id", "7")
            Dim answer As String = c.PostAsync("RequestUrl/customLogin.aspx", New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
            Assert.Matches("""isOk"":false.*no licence is registered", answer)
        End Using
    End Sub
End Class

''' <summary>The pages a browser opens before a login: notices, the verification code, the error window, another program's link, the request for an account.</summary>
<Collection("site")>
Public Class PagesBeforeLoginTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    ''' <summary>The pages that use the site's ESVbPub (the notices, another program's link for a new case, the lists behind the
    ''' login: work items, queries and their export, the main page's menu) stop at its hidden column names: its type
    ''' initializer reads res.S00091, whose key is a hidden string.</summary>
    <Fact>
    Public Sub ThePagesOnESVbPubStopAtItsHiddenColumnNames()
        Using c = m_site.Client()
            Dim answer = c.GetAsync("Appfunc/noticeList.aspx?svr=127.0.0.1&app=" & AppSite.AppDb).Result
            Assert.Equal(500, CInt(answer.StatusCode))
            Assert.Contains("hidden string 1626 of StringProtection.StringDecoder.Decode", answer.Content.ReadAsStringAsync().Result)
        End Using
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Assert.Contains("hidden string 1626 of StringProtection.StringDecoder.Decode", m_site.Pages.Open("Appfunc/Doing.aspx"))
    End Sub

    ''' <summary>getImgCode.aspx draws the login's verification code as a picture that the browser then loads.</summary>
    <Fact>
    Public Sub TheVerificationCodeIsDrawnAsAPicture()
        Using c = m_site.Client()
            Dim answer As String = c.GetStringAsync("RequestUrl/getImgCode.aspx?sType=0").Result
            Dim img = Text.RegularExpressions.Regex.Match(answer, """isOk"":true,""oImg"":""([^""]+)""")
            Assert.True(img.Success, answer)
            Dim picture As Byte() = c.GetByteArrayAsync(img.Groups(1).Value).Result
            Assert.Equal("GIF", Text.Encoding.ASCII.GetString(picture, 0, 3))
        End Using
    End Sub

    ''' <summary>Two requests' verification codes (each request's own ESImgCode, as getImgCode.aspx makes it) stay apart: the
    ''' first reads its own code and picture after the second has drawn a longer one.</summary>
    <Fact>
    Public Sub TwoRequestsKeepTheirOwnVerificationCodes()
        Dim first As New Global.ESWeb10.ESWeb10.ESImgCode, other As New Global.ESWeb10.ESWeb10.ESImgCode
        first.CharNum = 4
        other.CharNum = 6
        Assert.True(first.CreateImg() And other.CreateImg())
        Assert.Equal("4 48", first.Code.Length & " " & first.Img.Width)
    End Sub

    ''' <summary>A check of the verification code without a code, or a call without an operation type, answers its error number and message.</summary>
    <Fact>
    Public Sub AMissingCodeOrTypeAnswersItsError()
        Using c = m_site.Client()
            Assert.Matches("""isOk"":false.*""errNum"":479.*""errMsg"":""没有发送验证码""", c.GetStringAsync("RequestUrl/getImgCode.aspx?sType=1").Result)
            Assert.Matches("""errNum"":484.*""errMsg"":""没有指定操作类型", c.GetStringAsync("RequestUrl/getImgCode.aspx").Result)
        End Using
    End Sub

    ''' <summary>A check of the verification code uses the code up: a wrong answer is refused, and checking it again is told
    ''' that there is no code (the browser fetches a new picture); an operation type that is no number answers an error.</summary>
    <Fact>
    Public Sub ACheckUsesTheVerificationCodeUp()
        Using c = m_site.Client()
            c.GetStringAsync("RequestUrl/getImgCode.aspx?sType=0").Wait()
            Assert.Matches("""isOk"":false.*""errNum"":481", c.GetStringAsync("RequestUrl/getImgCode.aspx?sType=1&sSendVfCode=x").Result)
            Assert.Matches("""isOk"":false.*""errNum"":480", c.GetStringAsync("RequestUrl/getImgCode.aspx?sType=1&sSendVfCode=x").Result)
            Assert.Matches("""isOk"":false.*""errNum"":-2", c.GetStringAsync("RequestUrl/getImgCode.aspx?sType=verify").Result)
        End Using
    End Sub

    ''' <summary>The error window that a page's errWindow.errDebug opens shows the error's number and message, the message as text.</summary>
    <Fact>
    Public Sub TheErrorWindowShowsTheErrorAsText()
        Using c = m_site.Client()
            Dim page As String = c.GetStringAsync("Main/showError.aspx?errNumber=3859&errMessage=" & Uri.EscapeDataString("Disk ""D"" & tape full")).Result
            Assert.Contains(">3859<", page)
            Assert.Contains("Disk &quot;D&quot; &amp; tape full", page)
        End Using
    End Sub

    ''' <summary>The error window opens without a message too, showing the number.</summary>
    <Fact>
    Public Sub TheErrorWindowOpensWithoutAMessage()
        Using c = m_site.Client()
            Assert.Contains(">3859<", c.GetStringAsync("Main/showError.aspx?errNumber=3859").Result)
        End Using
    End Sub


    ''' <summary>main_userreqN.aspx registers the account that a visitor asks for, waiting for an administrator's audit; a login that is taken is refused.</summary>
    <Fact>
    Public Sub AnAccountRequestWaitsForAuditAndATakenLoginIsRefused()
        Dim login As String = "jroe" & DateTime.Now.ToString("HHmmss")
        For i As Integer = 1 To 2
            Using c = m_site.Client()
                Dim form As Dictionary(Of String, String) = Site.FormFields(c.GetStringAsync("Main/userreqN.aspx?svr=127.0.0.1&db=" & AppSite.AppDb).Result)
                form("txtName") = "Jane Roe"
                form("txtLogin") = login
                form("txtPwd") = "s3cret"
                form("btnSubmit") = "OK"
                form.Remove("btnReset")
                form.Remove("btnBack")
                Dim resp = c.PostAsync("Main/userreqN.aspx?svr=127.0.0.1&db=" & AppSite.AppDb, New FormUrlEncodedContent(form)).Result
                Dim body As String = resp.Content.ReadAsStringAsync().Result
                Assert.True(resp.IsSuccessStatusCode, body)
                Assert.True(m_site.AppRows("select 1 from ES_User where UserLogin = '" & login & "' and AccState = " & CInt(CESEnum_AccState.waitAudit)) = 1, body)
            End Using
        Next
    End Sub

    ''' <summary>frmPubResetPwd.aspx resets a forgotten password: its send button gives the login a code and queues the SMS
    ''' that carries it (ES_SmQSend, which the SMS device's stand-in can't send here); a wrong code is refused, the right one
    ''' sets the new password.</summary>
    <Fact>
    Public Sub AForgottenPasswordIsResetByASentCode()
        m_site.SysSql("insert into ES_SysInfo (Id) select 1 where not exists (select 1 from ES_SysInfo where Id = 1)")
        m_site.SysSql("update ES_SysInfo set UseSMS = 1 where Id = 1")
        m_site.AppSql("delete from ES_User where UserId = 78")
        m_site.AppSql("insert into ES_User (UserId, UType, BuiltIn, UserName, UserLogin, UserPwd, AccState, MobilePhone) values (78, 0, 0, 'Mia Chen', 'mchen', 'old', 0, '13800000078')")
        Dim url As String = "frmPubResetPwd.aspx?server=127.0.0.1&app=" & AppSite.AppDb & "&userLogin=mchen"
        Using c = m_site.Client()
            Dim post As Func(Of Dictionary(Of String, String), String) = Function(f) c.PostAsync(url, New FormUrlEncodedContent(f)).Result.Content.ReadAsStringAsync().Result
            Dim form As Dictionary(Of String, String) = Site.FormFields(c.GetStringAsync(url).Result)
            form.Remove("btnChangePwd")
            Dim sent As String = post(form)
            Assert.True(m_site.AppRows("select 1 from ES_User where UserId = 78 and SmsVCode is not null") = 1, sent)
            form = Site.FormFields(sent)
            Assert.True(m_site.SysRows("select 1 from ES_SmQSend where UserId = 78 and MobilePhone = '13800000078'") >= 1)
            form.Remove("btnSendVerCode")
            form("txtVerCode") = "x"
            form("txtNewPwd") = "n3w"
            form("txtConfirmPwd") = "n3w"
            post(form)
            Assert.Equal(1, m_site.AppRows("select 1 from ES_User where UserId = 78 and UserPwd = 'old'"))
            form("txtVerCode") = m_site.AppValue("select SmsVCode from ES_User where UserId = 78")
            Dim answer As String = post(form)
            Assert.Equal(0, m_site.AppRows("select 1 from ES_User where UserId = 78 and UserPwd = 'old'"))
        End Using
    End Sub

    ''' <summary>The department tree (sys/selectDeptEx.aspx) opens before a login (noConn=1) on the server that the site is
    ''' set to (web.config's Server); naming another server, it asks for the login.</summary>
    <Fact>
    Public Sub TheDepartmentTreeOpensBeforeALoginOnTheSitesServerOnly()
        m_site.AppSql("insert into ES_Dept (DeptId, DeptName, Path, SuperId) select 74, 'Logistics', '0074', 0 where not exists (select 1 from ES_Dept where DeptId = 74)")
        Using c = m_site.Client()
            Assert.Contains("Logistics", c.GetStringAsync("sys/selectDeptEx.aspx?noConn=1&svr=127.0.0.1&db=" & AppSite.AppDb).Result)
            Dim other As String = c.GetStringAsync("sys/selectDeptEx.aspx?noConn=1&svr=es2.test&db=" & AppSite.AppDb).Result
            Assert.DoesNotContain("Logistics", other)
            Assert.Contains("errNumber=3859", other)
        End Using
    End Sub

    ''' <summary>The account request (Main/userreqN.aspx) and the password reset (frmPubResetPwd.aspx) open, before a login,
    ''' only the server that the site is set to, as the department tree does: naming another server, neither registers an
    ''' account nor sets a code.</summary>
    <Fact>
    Public Sub TheAccountRequestAndThePasswordResetOpenTheSitesServerOnly()
        m_site.SysSql("insert into ES_SysInfo (Id) select 1 where not exists (select 1 from ES_SysInfo where Id = 1)")
        m_site.SysSql("update ES_SysInfo set UseSMS = 1 where Id = 1")
        m_site.AppSql("delete from ES_User where UserId = 77 or UserLogin = 'kroe'")
        m_site.AppSql("insert into ES_User (UserId, UType, BuiltIn, UserName, UserLogin, UserPwd, AccState, MobilePhone) values (77, 0, 0, 'Lea Noor', 'lnoor', 'old', 0, '13800000077')")
        Using c = m_site.Client()
            Dim url As String = "Main/userreqN.aspx?svr=es2.test&db=" & AppSite.AppDb
            Dim form As Dictionary(Of String, String) = Site.FormFields(c.GetStringAsync(url).Result)
            form("txtName") = "Kim Roe" : form("txtLogin") = "kroe" : form("btnSubmit") = "OK"
            form.Remove("btnReset") : form.Remove("btnBack")
            c.PostAsync(url, New FormUrlEncodedContent(form)).Wait()
            url = "frmPubResetPwd.aspx?server=es2.test&app=" & AppSite.AppDb & "&userLogin=lnoor"
            form = Site.FormFields(c.GetStringAsync(url).Result)
            form.Remove("btnChangePwd")
            c.PostAsync(url, New FormUrlEncodedContent(form)).Wait()
        End Using
        Assert.Equal("0 0", m_site.AppRows("select 1 from ES_User where UserLogin = 'kroe'") & " " & m_site.AppRows("select 1 from ES_User where UserId = 77 and SmsVCode is not null"))
    End Sub
End Class
