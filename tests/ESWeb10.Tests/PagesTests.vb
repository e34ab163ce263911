Imports System.IO
Imports Xunit

''' <summary>The site's pages behind the login, opened in-process (PageHost) as the administrator.</summary>
<Collection("site")>
Public Class PagesTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    ''' <summary>Every page's markup compiles against its class and the page answers.</summary>
    <Fact>
    Public Sub EveryPageOpens()
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim failed As New List(Of String)
        For Each f As String In Directory.GetFiles(Path.Combine(m_site.Root, "ESWeb10", "ESWeb10"), "*.aspx", SearchOption.AllDirectories)
            Dim page As String = m_site.Pages.Open(f.Substring(m_site.Root.Length + 1).Replace("\", "/"))
            If page.Contains("ParseException") OrElse page.Contains("CompilationException") OrElse page.Contains("HttpCompileException") Then failed.Add(f & ": " & page.Substring(0, Math.Min(600, page.Length)))
        Next
        Assert.True(failed.Count = 0, String.Join(vbLf & vbLf, failed))
    End Sub

    ''' <summary>The main page's menu: its head (head.aspx) shows the banners granted to the user, each opening its menu tree
    ''' (left_begin1.aspx), which begins with the user's work items to do, done and being done.</summary>
    <Fact>
    Public Sub TheMainPagesMenuShowsTheGrantedBannersAndTheWorkItems()
        m_site.AppSql("delete from ES_Acl where ObjId in (91, 92); delete from ES_Banner where BannerId in (91, 92); delete from ES_BO where ObjId in (91, 92)")
        m_site.AppSql("insert into ES_BO (ObjId, ObjName, ObjType) values (91, 'Sales', 4), (92, 'Audit', 4)")
        m_site.AppSql("insert into ES_Banner (BannerId, BannerName, BuiltIn, BuiltInId, OrdNo, ShowLeftTree) values (91, 'Sales', 0, 0, 1, 1), (92, 'Audit', 0, 0, 2, 1)")
        m_site.AppSql("insert into ES_Acl (AuthId, ObjId, UserId, RoleId, R) values (9191, 91, 1, 0, 1)")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim head As String = m_site.Pages.Open("Main/head.aspx")
        Assert.Matches("href=""left_begin1.aspx\?bannerId=91""[^<]*<img[^>]*/>Sales", head)
        Assert.DoesNotContain("Audit", head)
        Dim menu As String = m_site.Pages.Open("Main/left_begin1.aspx?bannerId=91")
        Assert.Matches("href=""../main/todolist.aspx""[^>]*>待办工作</a>[\s\S]*href=""../Appfunc/havedone.aspx""[^>]*>已办工作</a>[\s\S]*href=""../Appfunc/doing.aspx""[^>]*>在办工作</a>", menu)
    End Sub
End Class
