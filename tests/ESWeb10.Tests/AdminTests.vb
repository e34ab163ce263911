Imports Xunit

''' <summary>The administration pages behind the login, opened in-process (PageHost) as the administrator.</summary>
<Collection("site")>
Public Class AdminTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    ''' <summary>An auto-fill plan saved by SetESAFPlan.aspx is kept in ESSystem for the application, and a second of its name
    ''' refused (autoTasks.aspx, which lists them, stops at ESVbPub's hidden column names).</summary>
    <Fact>
    Public Sub AnAutoFillPlanIsSavedOnce()
        Dim name As String = "Stock " & DateTime.Now.Ticks
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim answer As String = m_site.Pages.Open("ESWeb10/ESWeb10/SetESAFPlan.aspx?op=save", "name=" & name & "&sch=0|1|1111111|1|1|08:30|1|0&rtIds=", True)
        Assert.Matches("isOk\W+true", answer)
        Assert.Matches("errNum\W+54709", m_site.Pages.Open("ESWeb10/ESWeb10/SetESAFPlan.aspx?op=save", "name=" & name & "&sch=0|1|1111111|1|1|08:30|1|0&rtIds=", True))
    End Sub
End Class
