Imports ES_Tests
Imports JalbeLia
Imports Microsoft.Office.Core
Imports Newtonsoft.Json
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The add-in as its host starts it: registered under Software\Microsoft\Office\Excel\Addins\JalbeLia.Connect, loaded by
''' a new Excel (the stand-in), its ribbon built by its own code; the login refused by the licence through the desktop
''' client ES2012; behind the check, the session that outerLogin builds from what a signed-in client hands over.
''' </summary>
<Collection("ES database")>
Public Class AddinTests
    Implements IDisposable
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>Each test's registry keys go with it, so no other program's host loads the add-in.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\Excel\Addins\JalbeLia.Connect", False)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\16.0\Excel\Add-in Manager", False)
    End Sub

    ''' <summary>A new host with the add-in registered to load at start (LoadBehavior 3).</summary>
    Public Shared Function StartHost(ByRef addIn As COMAddIn) As Excel.Application
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\Excel\Addins\JalbeLia.Connect")
            k.SetValue("LoadBehavior", 3)
        End Using
        Dim xl As Excel.Application = CType(CreateObject("Excel.Application"), Excel.Application)
        addIn = xl.COMAddIns.Item("JalbeLia.Connect")
        Return xl
    End Function

    ''' <summary>The desktop client after a sign-in past the check: the session it hands to outerLogin (InitParams) and the
    ''' events object the facade calls back.</summary>
    Public Class SignedInClient
        Public ReadOnly Calls As New List(Of String)
        Public ExcelOpt As Object
        Public Property InitParams As String

        Public Sub New(conn As CESTypeConnState)
            InitParams = JsonConvert.SerializeObject(New With {.conn = conn, .appPath = AppDomain.CurrentDomain.BaseDirectory,
                                                              .cmdxml = "", .scax = "", .xlformat = 0, .xlhost = 1})
        End Sub

        Public Sub SetExcelOpt(opt As Object)
            ExcelOpt = opt
        End Sub

        Public Sub ShowRules(rtId As String, rtName As String)
            Calls.Add("ShowRules " & rtId)
        End Sub

        Public Sub m_SelectionChange(n As Integer)
            Calls.Add("SelectionChange")
        End Sub

        Public Sub Active(hwnd As Integer)
            Calls.Add("Active")
        End Sub

        Public Sub AppInstance_Active(hwnd As Integer)
            Calls.Add("AppInstance_Active")
        End Sub

        Public Sub AppInstance_ExcelAppHwndAtOpening(hwnd As Integer)
            Calls.Add("AppInstance_ExcelAppHwndAtOpening")
        End Sub

        Public Sub UpdateGlobalVariable()
            Calls.Add("UpdateGlobalVariable")
        End Sub
    End Class

    Private Shared Function Visible(connect As Connect, id As String) As Boolean
        Return connect.getVisible(New RibbonControl(id, "", Nothing))
    End Function

    Friend Function SignIn(connect As Connect, ByRef st As CESTypeConnState) As SignedInClient
        Dim u = db.NewUser("pw1")
        st = db.As(u)
        Dim client As Object = New SignedInClient(st)
        Assert.True(connect.outerLogin(client))
        Return CType(client, SignedInClient)
    End Function

    <Fact>
    Public Sub TheHostLoadsTheAddinAndItsRibbonShowsOnlyTheLogin()
        Dim addIn As COMAddIn = Nothing
        Dim xl = StartHost(addIn)
        Assert.Empty(xl.StartupErrors)
        Dim connect = Assert.IsType(Of Connect)(addIn.Instance)
        Assert.Same(connect, addIn.Object)
        Assert.Contains("Menu_10", addIn.CustomUI)
        Assert.True(Visible(connect, "Menu_1"))
        Assert.False(Visible(connect, "Menu_10"))
    End Sub

    ''' <summary>The login starts the desktop client with the sign-in, whose licence check refuses: it calls nothing back,
    ''' so the add-in stays signed out.</summary>
    <Fact>
    Public Sub TheLoginIsRefusedByTheLicence()
        Dim addIn As COMAddIn = Nothing
        Dim xl = StartHost(addIn)
        Dim connect = CType(addIn.Instance, Connect)
        Dim u = db.NewUser("pw1")
        Dim before = Clients()
        Assert.True(connect.Login("127.0.0.1", 7777, EsDatabase.AppDb, u.Login, "pw1"))
        Dim started = Clients().Except(before).ToList()
        Assert.NotEmpty(started)
        For Each p In started
            Assert.True(p.WaitForExit(120000))
        Next
        Assert.False(connect.checkUserLogin("127.0.0.1", 7777, EsDatabase.AppDb, u.Login))
        Assert.True(Visible(connect, "Menu_1"))
    End Sub

    ''' <summary>The running desktop clients (ES2012.exe, under Mono), those whose command line holds args if given.</summary>
    Private Shared Function Clients(Optional args As String = "") As List(Of Process)
        Dim found As New List(Of Process)
        For Each procDir As String In IO.Directory.GetDirectories("/proc")
            Dim cmd As String
            Try
                cmd = IO.File.ReadAllText(IO.Path.Combine(procDir, "cmdline"))
            Catch
                Continue For
            End Try
            If cmd.Contains("ES2012.exe") AndAlso cmd.Contains(args) Then
                Try
                    found.Add(Process.GetProcessById(CInt(IO.Path.GetFileName(procDir))))
                Catch
                End Try
            End If
        Next
        Return found
    End Function

    ''' <summary>Behind the check: outerLogin builds the session (the facade, its operator), the ribbon shows the case
    ''' commands, and a command pressed on the ribbon reaches the add-in's operator (which leaves the host's edit mode).</summary>
    <Fact>
    Public Sub AfterTheSignInTheRibbonsCommandsReachTheOperator()
        Dim addIn As COMAddIn = Nothing
        Dim xl = StartHost(addIn)
        Dim connect = CType(addIn.Instance, Connect)
        Dim st As CESTypeConnState
        Dim client = SignIn(connect, st)

        Assert.True(connect.checkUserLogin("127.0.0.1", st.port, st.db, st.loginInfo.userLogin))
        Assert.IsType(Of JalbeLiaOperator)(client.ExcelOpt)
        Assert.False(Visible(connect, "Menu_1"))
        Assert.True(Visible(connect, "Menu_10"))

        xl.Interactive = False
        addIn.Press("Menu_13")
        Assert.True(xl.Interactive)
    End Sub

    ''' <summary>The client follows a cell's link through the add-in's operator while the add-in has no book open: there
    ''' is no case to follow it in, and the call returns.</summary>
    <Fact>
    Public Sub ALinkFollowedWithNoCaseOpenIsLeft()
        Dim addIn As COMAddIn = Nothing
        StartHost(addIn)
        Dim st As CESTypeConnState
        Dim opr = CType(SignIn(CType(addIn.Instance, Connect), st).ExcelOpt, JalbeLiaOperator)
        opr.SheetFollowHyperlink(1, 1, 1, True)
        Assert.Equal(0, opr.EsBookCount())
    End Sub

    ''' <summary>055's launcher opens a work item: it starts the host, which loads the add-in, has the add-in log in
    ''' (its client, refused by the licence, calls nothing back; once the add-in's login has started it, the test signs in
    ''' behind the check as the client would), waits for the session and hands the work item to the add-in, whose facade
    ''' opens its case through the core. The case is unknown here (a case is made by cESM's hidden case tables), so the
    ''' core's case read answers 53111 and the facade shows that error.</summary>
    <Fact>
    Public Sub TheLauncherOpensAWorkItemInTheLoggedInAddin()
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\Excel\Addins\JalbeLia.Connect")
            k.SetValue("LoadBehavior", 3)
        End Using
        Dim u = db.NewUser("pw1")
        Dim st = db.As(u)
        Dim hostField = GetType(ESClientAuto.Connect).Assembly.GetType("ESClientAuto.AppInstance").GetField("m_oApp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim client As Object = New SignedInClient(st)
        Dim signIn As New Threading.Thread(
            Sub()
                While Clients(u.Login).Count = 0
                    Threading.Thread.Sleep(50)
                End While
                Dim xl = CType(hostField.GetValue(Nothing), Excel.Application)
                CType(xl.COMAddIns.Item("JalbeLia.Connect").Object, Connect).outerLogin(client)
            End Sub)
        signIn.Start()
        Dim launcher As ESClientAuto.IConnect = New ESClientAuto.Connect()
        Dim shown = ErrorsShown(Sub() launcher.DealWi("127.0.0.1", st.port, st.db, u.Login, "pw1", "RC" & db.Unique("c"), "1"))
        Assert.True(signIn.Join(1000))
        Assert.Contains(shown, Function(s) s.Contains("53111"))
    End Sub

    ''' <summary>The errors the facade shows (frmPub_EchoError) while act runs, each closed as it comes up.</summary>
    Private Shared Function ErrorsShown(act As Action) As List(Of String)
        Dim shown As New List(Of String)
        Dim t As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler t.Tick,
            Sub()
                For Each f In Windows.Forms.Application.OpenForms.OfType(Of VeltaVia.frmPub_EchoError)().ToArray()
                    shown.Add(String.Join(" ", f.Controls.Cast(Of Windows.Forms.Control).Select(Function(c) c.Text)))
                    f.Close()
                Next
            End Sub
        t.Start()
        act()
        t.Dispose()
        Return shown
    End Function

    ''' <summary>The client starts a new case through the add-in's operator, of a template whose workbook the designer
    ''' saved and whose properties let the user create cases (as the designer grants them). The facade passes the
    ''' template's right, and cESM.CaseNew copies the template's workbook as the case's file, which the add-in's operator
    ''' names in the host's caption; CaseNew then stops at cESM's hidden case tables (their names are empty here), and the
    ''' facade shows that error.</summary>
    <Fact>
    Public Sub ANewCaseRunsThroughTheAddinToCesmsHiddenCaseTables()
        Dim addIn As COMAddIn = Nothing
        Dim xl = StartHost(addIn)
        Dim connect = CType(addIn.Instance, Connect)
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("tmp") & ".xls")
        Dim book = xl.Workbooks.Add()
        book.Worksheets(1).Range("A1").Value = "Item"
        book.SaveAs(file)
        book.Close()
        Dim st As CESTypeConnState
        Dim client = SignIn(connect, st)
        Dim table As Lorsario.Zenvaro.Core.ESRtTable = Nothing
        Dim tmp = db.NewTemplate(st, table)
        Dim repo As New cTmpRepo()
        repo.Connect(st, "", "")
        Assert.True(repo.SaveFile(tmp.RtId, file, ""), repo.ErrDescription)
        Dim tp = repo.GetOne(tmp.RtId)
        tp.Acl.Add(New cBOAci With {.AuthBy = 1, .UserId = st.loginInfo.userId, .R = True, .C = True})
        Assert.True(repo.UpdateProp(tp, True, False, True, False), repo.ErrDescription)

        Dim shown = ErrorsShown(Sub() CType(client.ExcelOpt, JalbeLiaOperator).NewCase(tmp.RtId, tmp.Name, False, "", False, False, "", Nothing, 0))
        Assert.Contains("Error in cESM.CaseNew: Field 'rtid' not defined in table ''", Assert.Single(shown))
        Assert.True(xl.ScreenUpdating)
        Dim kk = IO.Path.GetFileNameWithoutExtension(xl.Caption)
        Dim caseFile = IO.Path.Combine(ES_Pub_Functions.DBHelper.GetKKWkDir(st, kk), xl.Caption)
        Assert.Equal(IO.File.ReadAllBytes(file), IO.File.ReadAllBytes(caseFile))
    End Sub

    ''' <summary>The client signs the user out through the add-in's operator: the session ends (another user's or a closed
    ''' session's check fails) and the ribbon shows the login again.</summary>
    <Fact>
    Public Sub TheClientsLogoutEndsTheSession()
        Dim addIn As COMAddIn = Nothing
        Dim xl = StartHost(addIn)
        Dim connect = CType(addIn.Instance, Connect)
        Dim st As CESTypeConnState
        Dim client = SignIn(connect, st)
        Assert.False(connect.checkUserLogin("127.0.0.1", st.port, st.db, "someone else"))

        Assert.True(CType(client.ExcelOpt, JalbeLiaOperator).logout())
        Assert.False(connect.checkUserLogin("127.0.0.1", st.port, st.db, st.loginInfo.userLogin))
        Assert.True(Visible(connect, "Menu_1"))
        Assert.False(Visible(connect, "Menu_10"))
    End Sub

    ''' <summary>At its start the add-in takes its function library's entries, under any folder, out of the host's add-in
    ''' manager, and leaves the others.</summary>
    <Fact>
    Public Sub TheStartRemovesTheFunctionLibrarysOldEntries()
        Const manager As String = "Software\Microsoft\Office\16.0\Excel\Add-in Manager"
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(manager)
            k.SetValue("C:\Old\ESFunc10.xla", "")
            k.SetValue("EsXlFunc.MyFunctions", "")
            k.SetValue("C:\Other\Tool.xla", "")
        End Using
        Dim addIn As COMAddIn = Nothing
        StartHost(addIn)
        Using k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(manager)
            Assert.Equal({"C:\Other\Tool.xla"}, k.GetValueNames())
        End Using
    End Sub
    ''' <summary>The template's web XML (modGetWebContent) of a template saved and opened again in the host that loaded
    ''' the add-in: the sheets listed, their cells' values and formula marks, the fields' formulas with their calculation order.</summary>
    <Fact>
    Public Sub ASavedTemplateGivesItsWebXml()
        Dim addIn As COMAddIn = Nothing
        Dim xl = StartHost(addIn)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
        Dim wb = xl.Workbooks.Add()
        Dim sh = CType(wb.Worksheets(1), Excel.Worksheet)
        sh.Range("A1").Value = "Amount"
        sh.Range("B1").Value = 12
        sh.Range("B2").Formula = "=B1*2"
        sh.Range("B3").Formula = "=B2+1"
        wb.SaveAs(path)
        wb.Close()
        xl.Workbooks.Open(path)
        Dim xml As String = "", errMsg As String = ""
        Dim ok = tmp_createWebContent(xml, "<bk><sh n=""" & sh.Name & """/></bk>",
                                      "<tabs><t sh=""1"" s=""1""><f r1=""2"" c1=""2"" i=""1""/><f r1=""3"" c1=""2"" i=""2""/></t></tabs>", "", errMsg)
        IO.File.Delete(path)
        Assert.True(ok, errMsg)
        Dim web As New Xml.XmlDocument()
        web.LoadXml(xml)
        Assert.NotNull(web.SelectSingleNode("/WebContent/bk/sh[@n='" & sh.Name & "']/att/standard"))
        Assert.Equal("Amount", web.SelectSingleNode("//cssh[@i='1']/c[@r1='1'][@c1='1']/val/@v").Value)
        Dim formula = CType(web.SelectSingleNode("//cssh[@i='1']/c[@r1='2'][@c1='2']"), Xml.XmlElement)
        Assert.Equal("1", formula.GetAttribute("fs"))
        Assert.Equal("24", formula.SelectSingleNode("val/@v").Value)
        ' The fields' formulas in the order they are calculated: B3 reads B2, which reads a plain value.
        Assert.Equal("1", web.SelectSingleNode("/WebContent/fs/fm/rcs/rc[@r1='2'][@c1='2']/@deep").Value)
        Assert.Equal("2", web.SelectSingleNode("/WebContent/fs/fm/rcs/rc[@r1='3'][@c1='2']/@deep").Value)
    End Sub

    ''' <summary>A sheet whose name holds an apostrophe, as names often do, gets its attributes in the web XML, and so does
    ''' the sheet after it.</summary>
    <Fact>
    Public Sub ASheetNamedWithAnApostropheGetsItsAttributes()
        Dim addIn As COMAddIn = Nothing
        Dim xl = StartHost(addIn)
        Dim wb = xl.Workbooks.Add()
        Dim sh = CType(wb.Worksheets(1), Excel.Worksheet)
        sh.Name = "Bob's"
        CType(wb.Worksheets.Add(After:=sh), Excel.Worksheet).Name = "Other"
        Dim xml As String = "", errMsg As String = ""
        Assert.True(tmp_createWebContent(xml, "<bk><sh n=""Bob's""/><sh n=""Other""/></bk>", "", "", errMsg), errMsg)
        Dim web As New Xml.XmlDocument()
        web.LoadXml(xml)
        Assert.NotNull(web.SelectSingleNode("/WebContent/bk/sh[@n=""Bob's""]/att/standard"))
        Assert.NotNull(web.SelectSingleNode("/WebContent/bk/sh[@n='Other']/att/standard"))
    End Sub

    ''' <summary>A conditional format's A1 reference to a column whose letters begin with R is read as that cell.</summary>
    <Fact>
    Public Sub AConditionalFormatReadsAColumnBeginningWithR()
        Dim addIn As COMAddIn = Nothing
        Dim xl = StartHost(addIn)
        Dim sh = CType(xl.Workbooks.Add().Worksheets(1), Excel.Worksheet)
        sh.Range("B2").Value = 1
        sh.Range("B2").FormatConditions.Add(CESFormatConditionType.CESExpression, Formula1:="=R1>0")
        Dim xml As String = "", errMsg As String = ""
        Assert.True(tmp_createWebContent(xml, "<bk><sh n=""" & sh.Name & """/></bk>", "", "", errMsg), errMsg)
        Dim web As New Xml.XmlDocument()
        web.LoadXml(xml)
        ' The reference is marked in the formula and its cell listed.
        Dim fm = CType(web.SelectSingleNode("//fcsall/fcs/fc/fm"), Xml.XmlElement)
        Assert.Equal("{R1}>0", fm.GetAttribute("txt1"))
        Assert.NotNull(fm.SelectSingleNode("pc"))
    End Sub

    ''' <summary>A field whose formula cell is merged across its columns gives its formula once.</summary>
    <Fact>
    Public Sub AFieldMergedAcrossColumnsGivesItsFormulaOnce()
        Dim addIn As COMAddIn = Nothing
        Dim xl = StartHost(addIn)
        Dim sh = CType(xl.Workbooks.Add().Worksheets(1), Excel.Worksheet)
        sh.Range("B1").Value = 12
        sh.Range("B2:D2").Merge()
        sh.Range("B2").Formula = "=B1*2"
        Dim xml As String = "", errMsg As String = ""
        Assert.True(tmp_createWebContent(xml, "<bk><sh n=""" & sh.Name & """/></bk>",
                                         "<tabs><t sh=""1"" s=""3""><f r1=""2"" c1=""2"" r2=""2"" c2=""4"" hm=""0"" i=""1""/></t></tabs>", "", errMsg), errMsg)
        Dim web As New Xml.XmlDocument()
        web.LoadXml(xml)
        Assert.Equal(1, web.SelectNodes("/WebContent/fs/fm[txt='=R[-1]C*2']").Count)
    End Sub
End Class
