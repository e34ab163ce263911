Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports CLDBCommon
Imports Lorsario.Zenvaro.Core
Imports Xunit

''' <summary>A template's cases queried behind the login, as its menu entry opens them (rcFrame.aspx, then dataQuery.aspx): a page
''' at a time, and exported to a workbook.</summary>
<Collection("site")>
Public Class QueryTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    ''' <summary>A template granted to the administrator with 23 cases of one row each, opened from the menu.</summary>
    Private Sub OpenCases(name As String)
        Dim table As ESRtTable = Nothing
        Dim t As cTmp = m_site.NewTemplate(name, table)
        m_site.AppSql(String.Format("insert into ES_Acl (AuthId, ObjId, UserId, RoleId, R, C, U, D, Prt, Export, ExportList, Lock, Unlock, CanWatchWfProc, ReadScope, SelfUpd) values ({0}, {0}, 1, 0, 1, 1, 1, 1, 1, 1, 1, 0, 0, 1, 0, 0)", t.ObjId))
        For i As Integer = 1 To 23
            m_site.AppSql(String.Format("insert into ES_RepCase (RcId, RtId, RcDesc, FillDate, fillUser, LstFiller, HidState, State, LockState, LockDeleteState) values ('{1}{0}', '{1}', 'Case {0}', localtimestamp, 1, 1, 0, 1, 0, 0)", i, t.RtId))
            m_site.AppSql(String.Format("insert into {0} ({1}, {2}, Item) values ('{3}{4}', 1, 'Bolt {4}')", table.Name, DBPub.GetSysFldName(CESEnum_SysFld.sysRcId), DBPub.GetSysFldName(CESEnum_SysFld.sysRn), t.RtId, i))
        Next
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        m_site.Pages.Open("ESWeb10/ESWeb10/rcFrame.aspx?repref=" & t.RtId & "&flag=TR")
    End Sub

    ''' <summary>The list shows the first 20 of the 23 cases and the page count; going to page 2 shows the other 3.</summary>
    <Fact>
    Public Sub TheCasesComeAPageAtATime()
        OpenCases("Stock")
        Dim page As String = m_site.Pages.Open("ESWeb10/ESWeb10/dataQuery.aspx")
        Assert.True(Regex.Matches(page, ">Bolt \d+<").Count = 20 AndAlso page.Contains("id=""lblRecordNum"">23<") AndAlso page.Contains("id=""lblPageNum"">2<"), page)
        Dim form As Dictionary(Of String, String) = Site.FormFields(page)
        form("txtCurPage") = "2"
        form("btnGo") = "Go"
        Dim nextPage As String = m_site.Pages.Open("ESWeb10/ESWeb10/dataQuery.aspx", String.Join("&", form.Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value))))
        Assert.True(Regex.Matches(nextPage, ">Bolt \d+<").Count = 3 AndAlso nextPage.Contains("id=""lblCurPage"">2<"), nextPage)
    End Sub

    ''' <summary>Exporting all the cases gives a workbook (.xlsx) with a row of each.</summary>
    <Fact>
    Public Sub TheCasesAreExportedToAWorkbook()
        OpenCases("Tools")
        m_site.Pages.Open("ESWeb10/ESWeb10/dataQuery.aspx")
        Dim book() As Byte = m_site.Pages.Download("ESWeb10/ESWeb10/getExportViewUrl.aspx?fileType=2&fileRealName=tools&exportAll=1")
        Using zip As New ZipArchive(New MemoryStream(book))
            Dim strings As String = New StreamReader(zip.GetEntry("xl/sharedStrings.xml").Open()).ReadToEnd()
            Assert.Equal(23, Regex.Matches(strings, "Bolt \d+").Count)
        End Using
    End Sub
End Class
