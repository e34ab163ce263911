Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions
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
            Dim page As String = c.GetStringAsync("ESWeb10/ESWeb10/ESWebIndex.aspx").Result
            Dim form As New Dictionary(Of String, String)
            For Each m As Match In Regex.Matches(page, "<input[^>]*name=""(__\w+)""[^>]*value=""([^""]*)""")
                form(m.Groups(1).Value) = Net.WebUtility.HtmlDecode(m.Groups(2).Value)
            Next
            form("txtServerName") = "127.0.0.1"
            form("txtDB") = AppSite.AppDb
            form("txtUid") = "admin"
            form("txtPwd") = "x"
            form("btnSubmit") = "OK"
            Dim answer As String = c.PostAsync("ESWeb10/ESWeb10/ESWebIndex.aspx", New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
            Assert.Matches("id=""lblStatus""[^>]*>[^<]*no licence is registered", answer)
        End Using
    End Sub
End Class
