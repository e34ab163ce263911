Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports CLDBCommon
Imports Lorsario.Zenvaro.Core
Imports Xunit

''' <summary>The site as its users run it: 011_ESWeb10/start-esweb10.sh (fastcgi-mono-server4 behind nginx) on port 8093,
''' from a copy of 011_ESWeb10/src, whose WebServiceConfig.xml a test may set.</summary>
Public Class Site
    Implements IDisposable
    Public Const Url As String = "http://127.0.0.1:8093/"
    ''' <summary>The page of another program that the site's RequestMainURL setting lets link into it.</summary>
    Public Const Referrer As String = "http://portal.test/start.aspx"
    Public ReadOnly Root As String
    Private ReadOnly m_script As String, m_run As String

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(root, "Backend.sln"))
            root = Path.GetDirectoryName(root)
        End While
        m_script = Path.Combine(root, "011_ESWeb10", "start-esweb10.sh")
        m_run = Path.Combine(Path.GetTempPath(), "esweb10-test-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Me.Root = Path.Combine(m_run, "site")
        Directory.CreateDirectory(m_run)
        Using p = Process.Start("cp", "-a """ & Path.Combine(root, "011_ESWeb10", "src") & """ """ & Me.Root & """")
            p.WaitForExit()
        End Using
        ' The in-process pages (Pages) run in an application domain of the copy, whose bin holds this assembly; its shadow
        ' copies find the kernel32 stand-in beside ES.dll through a dllmap, as the start script's LD_LIBRARY_PATH does.
        File.Copy(GetType(Site).Assembly.Location, Path.Combine(Me.Root, "bin", Path.GetFileName(GetType(Site).Assembly.Location)))
        File.WriteAllText(Path.Combine(Me.Root, "bin", "ES.dll.config"), "<configuration><dllmap dll=""kernel32"" target=""" & Path.Combine(Me.Root, "bin", "libkernel32.so") & """ /></configuration>")
        Dim config As String = Path.Combine(Me.Root, "web.config")
        File.WriteAllText(config, File.ReadAllText(config).Replace("<appSettings>", "<appSettings><add key=""RequestMainURL"" value=""" & Referrer & """ />"))
        Run("")
    End Sub

    Private Sub Run(arg As String)
        Dim psi As New ProcessStartInfo("/bin/sh", m_script & " " & arg) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("ESWEB10_PORT") = "8093"
        psi.EnvironmentVariables("ESWEB10_RUN") = m_run
        psi.EnvironmentVariables("ESWEB10_ROOT") = Me.Root
        Using p = Process.Start(psi)
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>The named inputs of a page's form with their values (unchecked boxes left out), as a browser posts them back.</summary>
    Public Shared Function FormFields(page As String) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(page, "<input[^>]*>")
            Dim name = Text.RegularExpressions.Regex.Match(m.Value, "name=""([^""]*)""")
            Dim value = Text.RegularExpressions.Regex.Match(m.Value, "value=""([^""]*)""")
            If name.Success AndAlso Not m.Value.Contains("type=""checkbox""") Then form(name.Groups(1).Value) = If(value.Success, Net.WebUtility.HtmlDecode(value.Groups(1).Value), "")
        Next
        Return form
    End Function

    Private m_pages As PageHost

    ''' <summary>The site's pages in-process, behind the login (see PageHost), started on first use.</summary>
    Public ReadOnly Property Pages As PageHost
        Get
            If m_pages Is Nothing Then m_pages = PageHost.Start(Root)
            Return m_pages
        End Get
    End Property

    Public Function Client() As HttpClient
        Return New HttpClient() With {.BaseAddress = New Uri(Url), .Timeout = TimeSpan.FromMinutes(3)}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("stop")
        Directory.Delete(m_run, True)
    End Sub
End Class

''' <summary>One started site for all the tests.</summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of AppSite)
End Class

''' <summary>DataQuery.asmx, the site's web service for other programs (to-do lists, reports, templates).</summary>
<Collection("site")>
Public Class DataQueryTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    <Fact>
    Public Sub TheServiceDescribesItsWebMethods()
        Using c = m_site.Client()
            Dim wsdl As String = c.GetStringAsync("DataQuery.asmx?wsdl").Result
            Assert.Contains("GetToDoListByLoginName", wsdl)
            Assert.Contains("GetReportsByName", wsdl)
        End Using
    End Sub

    ''' <summary>A caller whose SOAP header names no user of WebServiceConfig.xml gets a fault, not data.</summary>
    <Fact>
    Public Sub ACallerNotInTheServiceConfigurationIsRefused()
        Dim soap As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">" &
            "<soap:Header><MySoapHeader xmlns=""http://www.dormero.com/""><User>nobody</User><Password>x</Password></MySoapHeader></soap:Header>" &
            "<soap:Body><GetToDoList xmlns=""http://www.dormero.com/""><db>" & AppSite.AppDb & "</db><queryParams></queryParams><outerFields></outerFields><orderBy></orderBy></GetToDoList></soap:Body></soap:Envelope>"
        Using c = m_site.Client()
            Dim req As New HttpRequestMessage(HttpMethod.Post, "DataQuery.asmx")
            req.Content = New StringContent(soap, Encoding.UTF8, "text/xml")
            req.Headers.Add("SOAPAction", """http://www.dormero.com/GetToDoList""")
            Dim resp = c.SendAsync(req).Result
            Dim body As String = resp.Content.ReadAsStringAsync().Result
            Assert.Equal(Net.HttpStatusCode.InternalServerError, resp.StatusCode)
            Assert.Contains("soap:Fault", body)
        End Using
    End Sub

    ''' <summary>Calls a web method as a caller that WebServiceConfig.xml lists; returns the answer, which must be no fault.</summary>
    Private Function AskAsListedCaller(method As String, args As String) As String
        Return Ask(method, args, Net.HttpStatusCode.OK)
    End Function

    Private Function Ask(method As String, args As String, status As Net.HttpStatusCode, Optional users As String = "<User name=""crm"" password=""s3"" />") As String
        File.WriteAllText(Path.Combine(m_site.Root, "WebServiceConfig.xml"),
            "<WebServiceConfig enableWebService=""true""><Security enableUserAuthentication=""true""><Users>" & users & "</Users></Security></WebServiceConfig>")
        Dim soap As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">" &
            "<soap:Header><MySoapHeader xmlns=""http://www.dormero.com/""><User>crm</User><Password>s3</Password></MySoapHeader></soap:Header>" &
            "<soap:Body><" & method & " xmlns=""http://www.dormero.com/""><db>" & AppSite.AppDb & "</db>" & args & "</" & method & "></soap:Body></soap:Envelope>"
        Using c = m_site.Client()
            Dim req As New HttpRequestMessage(HttpMethod.Post, "DataQuery.asmx")
            req.Content = New StringContent(soap, Encoding.UTF8, "text/xml")
            req.Headers.Add("SOAPAction", """http://www.dormero.com/" & method & """")
            Dim resp = c.SendAsync(req).Result
            Dim body As String = resp.Content.ReadAsStringAsync().Result
            Assert.True(resp.StatusCode = status, body)
            Return body
        End Using
    End Function

    ''' <summary>A caller named in WebServiceConfig.xml gets a user's to-do list (ES_v_WiTodoS) from the application database, through WsCore and cESDbQueryRepo.</summary>
    <Fact>
    Public Sub ACallerOfTheServiceConfigurationGetsAUsersToDoList()
        m_site.AppSql("insert into ES_WorkItem (WiId, State, CreBy, CreByName, CreDate, WiDesc) values ('WT1', 0, 1, 'Admin', localtimestamp, 'Check the delivery note')")
        m_site.AppSql("insert into ES_WiTodo (WiId, UserId, HaveRead) values ('WT1', 1, 0)")
        Dim body As String = AskAsListedCaller("GetToDoListByLoginName", "<loginName>Admin</loginName><outerFields></outerFields><orderBy></orderBy>")
        Assert.True(body.Contains("Check the delivery note"), body)
    End Sub

    ''' <summary>A comment among the users of WebServiceConfig.xml is passed over: the caller listed after it is served.</summary>
    <Fact>
    Public Sub ACommentAmongTheServicesUsersIsPassedOver()
        Dim body As String = Ask("GetToDoListByLoginName", "<loginName>Admin</loginName><outerFields></outerFields><orderBy></orderBy>", Net.HttpStatusCode.OK,
            "<!-- the CRM --><User name=""crm"" password=""s3"" />")
        Assert.DoesNotContain("soap:Fault", body)
    End Sub

    ''' <summary>A template's reports (ES_v_Reports) come a page at a time, newest first.</summary>
    <Fact>
    Public Sub ReportsByTemplateNameComeAPageAtATime()
        m_site.AppSql("insert into ES_Tmp (RtId, RtName) values ('RT1', 'Orders')")
        m_site.AppSql("insert into ES_RepCase (RcId, RtId, RcDesc, FillDate, fillUser) values ('RC1', 'RT1', 'Order of May', timestamp '2026-05-02', 1), ('RC2', 'RT1', 'Order of June', timestamp '2026-06-02', 1)")
        Dim body As String = AskAsListedCaller("GetReportsByName", "<reportName>Orders</reportName><queryParams></queryParams><outerFields></outerFields><orderBy></orderBy><perPage>1</perPage><page>2</page>")
        Assert.True(body.Contains("Order of May") AndAlso Not body.Contains("Order of June"), body)
    End Sub

    ''' <summary>GetToDoList takes its filter as query parameters: here the open work items whose description is like a pattern;
    ''' dates come as yyyy-MM-dd HH:mm:ss, as the client parses them.</summary>
    <Fact>
    Public Sub TheToDoListIsFilteredByQueryParameters()
        m_site.AppSql("insert into ES_WorkItem (WiId, State, CreBy, CreByName, CreDate, WiDesc) values ('WT2', 0, 1, 'Admin', timestamp '2026-05-02 08:30', 'Pay the invoice'), ('WT3', 0, 1, 'Admin', localtimestamp, 'Ship the parcel')")
        m_site.AppSql("insert into ES_WiTodo (WiId, UserId, HaveRead) values ('WT2', 1, 0), ('WT3', 1, 0)")
        Dim body As String = AskAsListedCaller("GetToDoList", "<queryParams>&lt;Params&gt;&lt;Param name='WiDesc' op='like' value='Pay%' /&gt;&lt;/Params&gt;</queryParams><outerFields>WiId,WiDesc,CreDate</outerFields><orderBy>WiId</orderBy>")
        Assert.True(body.Contains("Pay the invoice") AndAlso Not body.Contains("Ship the parcel"), body)
        Assert.True(body.Contains(">2026-05-02 08:30:00<"), body)
    End Sub

    ''' <summary>GetReportData gives a case's rows of each data table of its template, the table named by the table.</summary>
    <Fact>
    Public Sub ACasesDataComesByItsId()
        Dim table As ESRtTable = Nothing
        Dim t As cTmp = m_site.NewTemplate("Deliveries", table)
        m_site.AppSql(String.Format("insert into ES_RepCase (RcId, RtId, RcDesc, FillDate, fillUser) values ('RC3', '{0}', 'Delivery 3', localtimestamp, 1), ('RC4', '{0}', 'Delivery 4', localtimestamp, 1)", t.RtId))
        m_site.AppSql(String.Format("insert into {0} ({1}, {2}, Item) values ('RC3', 1, 'Bolts'), ('RC4', 1, 'Nuts')", table.Name,
            DBPub.GetSysFldName(CESEnum_SysFld.sysRcId), DBPub.GetSysFldName(CESEnum_SysFld.sysRn)))
        Dim body As String = AskAsListedCaller("GetReportData", "<rcId>RC3</rcId>")
        Assert.True(body.Contains("<" & table.Name) AndAlso body.Contains("Bolts") AndAlso Not body.Contains("Nuts"), body)
    End Sub

    ''' <summary>The templates a login may create a case from are those where a right of the user grants C.</summary>
    <Fact>
    Public Sub TheTemplatesALoginMayCreateCasesFromAreListed()
        Dim table As ESRtTable = Nothing
        Dim fill As cTmp = m_site.NewTemplate("Invoices", table)
        Dim readOnly_ As cTmp = m_site.NewTemplate("Budgets", table)
        m_site.AppSql(String.Format("insert into ES_Acl (AuthId, ObjId, UserId, RoleId, R, C) values ({0}, {0}, 1, 0, 1, 1), ({1}, {1}, 1, 0, 1, 0)", fill.ObjId, readOnly_.ObjId))
        Dim body As String = AskAsListedCaller("GetCanNewCaseTmpListByLoginName", "<loginName>Admin</loginName>")
        Assert.True(body.Contains("<RtName>Invoices</RtName>") AndAlso Not body.Contains("Budgets"), body)
    End Sub

    ''' <summary>What the service can't answer comes back as a fault: an unknown case, an unknown login, a filter on a field outside the list.</summary>
    <Fact>
    Public Sub UnknownCasesLoginsAndFieldsAreRefused()
        Assert.Contains("soap:Fault", Ask("GetReportData", "<rcId>RCX</rcId>", Net.HttpStatusCode.InternalServerError))
        Assert.Contains("soap:Fault", Ask("GetCanNewCaseTmpListByLoginName", "<loginName>nobody</loginName>", Net.HttpStatusCode.InternalServerError))
        Assert.Contains("soap:Fault", Ask("GetToDoList", "<queryParams>&lt;Params&gt;&lt;Param name='Secret' value='1' /&gt;&lt;/Params&gt;</queryParams><outerFields></outerFields><orderBy></orderBy>", Net.HttpStatusCode.InternalServerError))
    End Sub
End Class
