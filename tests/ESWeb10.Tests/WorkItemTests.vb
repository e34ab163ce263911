Imports Xunit

''' <summary>The work item pages behind the login: the list of work items being done (Doing.aspx).</summary>
<Collection("site")>
Public Class WorkItemTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    <Fact>
    Public Sub TheWorkItemsBeingDoneAreListed()
        m_site.AppSql("insert into ES_WorkItem (WiId, State, CreBy, CreByName, CreDate, WiDesc) values ('WD1', 0, 1, 'Admin', localtimestamp, 'Count the pallets')")
        m_site.AppSql("insert into ES_WiTodo (WiId, UserId, HaveRead) values ('WD1', 1, 1)")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim page As String = m_site.Pages.Open("ESWeb10/ESWeb10/Doing.aspx")
        Assert.True(page.Contains("Count the pallets"), page)
    End Sub
End Class
