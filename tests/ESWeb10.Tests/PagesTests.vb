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
End Class
