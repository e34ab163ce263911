Imports Lorsario.Zenvaro.Core
Imports Xunit

''' <summary>A form behind the login (Main1.aspx): WebBook.NewBook on the template, whose book (BaseBook) is filled and saved.</summary>
<Collection("site")>
Public Class FormTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    ''' <summary>A new form on a template (a file stored for it) stops where the core's case creation is blocked (README):
    ''' cESM's table of the template's locked and hidden fields is hidden (an empty name); the page opens its error window with the core's error.</summary>
    <Fact>
    Public Sub ANewFormStopsAtTheCoresCaseCreation()
        Dim table As ESRtTable = Nothing
        Dim t As CLDBCommon.cTmp = m_site.NewTemplate("Orders", table)
        m_site.AppSql("update ES_TmpAdd set TmpFile = decode('504b0304', 'hex') where RtId = '" & t.RtId & "'")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim page As String = m_site.Pages.Open("Appfunc/main.aspx?repref=" & t.RtId)
        Assert.Contains("ES.ActiveBook.pageLoadError = true", page)
        Assert.Contains("showError.aspx?errMessage=Error in cESM.CaseNew: Field 'rtid' not defined in table ''", System.Web.HttpUtility.UrlDecode(page))
    End Sub

    ''' <summary>A new case from a workbook (Appfunc/newCaseByXl.aspx) with no book open before it (no k) answers in JSON
    ''' with the error where the core's case creation is blocked (README).</summary>
    <Fact>
    Public Sub ANewCaseFromAWorkbookWithNoBookOpenAnswersWithTheCoresError()
        Dim table As ESRtTable = Nothing
        Dim t As CLDBCommon.cTmp = m_site.NewTemplate("Receipts", table)
        m_site.AppSql("update ES_TmpAdd set TmpFile = decode('504b0304', 'hex') where RtId = '" & t.RtId & "'")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim answer As String = m_site.Pages.Open("Appfunc/newCaseByXl.aspx", "TmpID=" & t.RtId & "&FileName=Receipts.xlsx", True)
        Assert.Matches("""isOk"":false.*Error in cESM.CaseNew", answer.Replace("\""", """"))
    End Sub

    ''' <summary>A form's cells show their values in the template's formats (ESFormat over the template's sts): a date in
    ''' Chinese numerals (style d1) without a zero after the tens, and a negative number in the format's negative section.</summary>
    <Fact>
    Public Sub TheFormsCellsShowDatesInNumeralsAndNegativeNumbersInTheirSection()
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml("<sts><st flds='1' t='3' s='d1' nfl='yyyy-m-d'/><st flds='2' t='1' nfl='0.00;(0.00)'/></sts>")
        Dim format As New Global.ESWeb10.ESWeb10.ESFormat(doc.DocumentElement)
        Dim shown = Function(fld As String, v As String) As String
                        Dim txt As String = ""
                        Assert.True(format.getValByStyle(fld, v, txt))
                        Return txt
                    End Function
        Assert.Equal("二〇二四年十月二十日", shown("1", "2024-10-20"))
        Assert.Equal("(5.00)", shown("2", "-5"))
    End Sub

    ''' <summary>Importing a workbook into a form begins with its upload (UpLoadImportExcel.aspx), which keeps an Excel file
    ''' for the import and refuses a binary workbook (.xlsb) or a file that is no workbook, with the reason (its answer
    ''' is escaped JSON, as JsonTools.toJson gives it by default).</summary>
    <Fact>
    Public Sub AWorkbookIsUploadedForImportAndOtherFilesRefused()
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Assert.Matches("""isOk"":true.*""fileName"":""Orders.xlsx""", m_site.Pages.Upload("RequestUrl/UpLoadImportExcel.aspx", "Orders.xlsx", "PK").Replace("\""", """"))
        Assert.Single(IO.Directory.GetFiles(m_site.Root, "Orders.xlsx", IO.SearchOption.AllDirectories))
        Assert.Matches("""isOk"":false.*""errMsg"":""不支持 .xlsb 文件""", m_site.Pages.Upload("RequestUrl/UpLoadImportExcel.aspx", "Orders.xlsb", "PK").Replace("\""", """"))
        Assert.Matches("""isOk"":false.*""errMsg"":""只能上传 Excel 文件", m_site.Pages.Upload("RequestUrl/UpLoadImportExcel.aspx", "Orders.txt", "Item").Replace("\""", """"))
    End Sub

    ''' <summary>A form's fill data comes as JSON (JsonTools.JSONto, as RequestUrl/GetPicFile.aspx reads its data): a list after a
    ''' key's colon and a space is read as a list, not as text.</summary>
    <Fact>
    Public Sub FillDataWithASpaceBeforeANestedListIsReadAsAList()
        Dim data As Hashtable = CType(Global.ESWeb10.ESWeb10.JsonTools.JSONto("{""rows"": [1,2]}"), Hashtable)
        Assert.Equal(2, Assert.IsType(Of ArrayList)(data("rows")).Count)
    End Sub

    ''' <summary>A date cell's serial number becomes its date and time (EsPubFunc.F_NumToDate), in the format option 1 too.</summary>
    <Fact>
    Public Sub ASerialBecomesItsDateInFormatOptionOne()
        Assert.Equal("2023-02-14 12:0:0", Global.ESWeb10.ESWeb10.EsPubFunc.F_NumToDate(44971.5, 1))
    End Sub

    ''' <summary>A form's charts (chartCLs.setChartsObj, as Main1 places them) move below a shown sheet header by their own
    ''' page's sheet settings alone: a page that hands none after a page whose header is shown keeps them where the
    ''' template puts them.</summary>
    <Fact>
    Public Sub AFormsChartsMoveOnlyByItsOwnSheetHeader()
        Dim styles() As String = m_site.Pages.Run(AddressOf FormPages.PlaceCharts).Split("|"c)
        Assert.DoesNotContain("top:20pt", styles(0))
        Assert.Contains("left:10pt;top:20pt;", styles(1))
    End Sub

    ''' <summary>The web core's error (IESWebCore.err) stays with the request that met it: a query look-up that fails on one
    ''' request's thread is not reported to a request on another thread.</summary>
    <Fact>
    Public Sub ACoreErrorOfOneRequestIsNotSeenByAnother()
        Dim firstError As Integer = 0, otherError As Integer = -1
        Dim first As New Threading.Thread(Sub()
                                              Global.ESWeb10.ESWeb10.IESWebCore.GetInstance().GetQryIndexDesc(Nothing, 1)
                                              firstError = Global.ESWeb10.ESWeb10.IESWebCore.GetInstance().err.ErrNumber
                                          End Sub)
        first.Start() : first.Join()
        Dim other As New Threading.Thread(Sub() otherError = Global.ESWeb10.ESWeb10.IESWebCore.GetInstance().err.ErrNumber)
        other.Start() : other.Join()
        Assert.NotEqual(0, firstError)
        Assert.Equal(0, otherError)
    End Sub
End Class

''' <summary>What FormTests runs in the site's domain (PageHost.Run), where the pages run.</summary>
Public Class FormPages
    ''' <summary>The style of a chart's box on a page whose sheet shows its header, then on a page that hands no sheet
    ''' settings (in the site's domain, as pages are).</summary>
    Public Shared Function PlaceCharts() As String
        Dim charts As New Xml.XmlDocument()
        charts.LoadXml("<charts><chart sheet='0' left='10' top='20'/></charts>")
        Dim place = Function(sheetInfo As ArrayList) As String
                        Web.HttpContext.Current = New Web.HttpContext(New Web.HttpRequest("main.aspx", "http://localhost/Appfunc/main.aspx", ""), New Web.HttpResponse(IO.TextWriter.Null))
                        Dim page As New Web.UI.Page()
                        Dim panels() As Web.UI.WebControls.Panel = {New Web.UI.WebControls.Panel With {.ID = "PanelTotal"}, New Web.UI.WebControls.Panel With {.ID = "Panel0"}, New Web.UI.WebControls.Panel With {.ID = "PanelMain0"}}
                        page.Controls.Add(panels(0)) : panels(0).Controls.Add(panels(1)) : panels(1).Controls.Add(panels(2))
                        Global.ESWeb10.ESWeb10.chartCLs.setChartsObj(page, charts.DocumentElement, Nothing, Nothing, sheetInfo)
                        Web.HttpContext.Current = Nothing
                        Return CType(panels(2).Controls(0), Web.UI.WebControls.Panel).Attributes("style")
                    End Function
        Return place(New ArrayList From {New Hashtable From {{"DisplayHeader", True}}}) & "|" & place(Nothing)
    End Function
End Class
