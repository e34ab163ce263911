Imports Xunit

''' <summary>The main page behind the login: its menu of banners (head.aspx), a banner's menu tree (left_begin1.aspx) and the to-do list (todolist.aspx).</summary>
<Collection("site")>
Public Class MainPageTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    ''' <summary>A banner granted to the user is on the menu and becomes the session's banner; its tree leads to the to-do list,
    ''' which shows the user's work items waiting on the banner's templates.</summary>
    <Fact>
    Public Sub TheMenuLeadsToTheToDoList()
        Dim table As Lorsario.Zenvaro.Core.ESRtTable = Nothing
        Dim t As CLDBCommon.cTmp = m_site.NewTemplate("Travel claims", table)
        m_site.AppSql("delete from ES_Banner where BannerId = 801")
        m_site.AppSql("insert into ES_BO (ObjId, ObjName, ObjType) select 801, 'Daily work', 0 where not exists (select 1 from ES_BO where ObjId = 801)")
        m_site.AppSql("insert into ES_Banner (BannerId, BannerName, BuiltIn, BuiltInId, OrdNo, ShowLeftTree) values (801, 'Daily work', 0, 0, 1, 1)")
        m_site.AppSql("insert into ES_BannerItem (BannerId, ObjId, No, ObjName) values (801, " & t.ObjId & ", 1, 'Travel claims')")
        m_site.AppSql("insert into ES_Acl (AuthId, ObjId, UserId, RoleId, R) select 801, 801, 1, 0, 1 where not exists (select 1 from ES_Acl where AuthId = 801)")
        m_site.AppSql("insert into ES_WfTask (TId, RtId, TName) values (801, '" & t.RtId & "', 'Approve')")
        m_site.AppSql("insert into ES_WorkItem (WiId, State, TId, CreBy, CreByName, CreDate, WiDesc) values ('WT801', 0, 801, 1, 'Admin', localtimestamp, 'Approve the travel claim')")
        m_site.AppSql("insert into ES_WiTodo (WiId, UserId, HaveRead) values ('WT801', 1, 0)")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim menu As String = m_site.Pages.Open("ESWeb10/ESWeb10/head.aspx")
        Assert.True(menu.Contains("Daily work") AndAlso menu.Contains("left_begin1.aspx?bannerId=801"), menu)
        Assert.Equal("801", m_site.Pages.SessionValue("bannerId"))
        Dim tree As String = m_site.Pages.Open("ESWeb10/ESWeb10/left_begin1.aspx?bannerId=801")
        Assert.True(tree.Contains("todolist.aspx"), tree)
        Dim todo As String = m_site.Pages.Open("ESWeb10/ESWeb10/todolist.aspx")
        Assert.True(todo.Contains("Approve the travel claim"), todo)
    End Sub
End Class
