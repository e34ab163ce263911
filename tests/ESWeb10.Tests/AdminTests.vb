Imports CLDBCommon
Imports Lorsario.Zenvaro.Core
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
        Dim answer As String = m_site.Pages.Open("SetESAFPlan.aspx?op=save", "name=" & name & "&sch=0|1|1111111|1|1|08:30|1|0&rtIds=", True)
        Assert.Matches("isOk\W+true", answer)
        Assert.Matches("errNum\W+54709", m_site.Pages.Open("SetESAFPlan.aspx?op=save", "name=" & name & "&sch=0|1|1111111|1|1|08:30|1|0&rtIds=", True))
    End Sub

    ''' <summary>The user page (sysUser.aspx) saves a new user of a department, as the administrator fills it; a user without a name is refused.</summary>
    <Fact>
    Public Sub TheAdministratorSavesAUser()
        Dim login As String = "kfisher" & DateTime.Now.ToString("HHmmssfff")
        m_site.AppSql("insert into ES_Dept (DeptId, DeptName, Path, SuperId) select 74, 'Logistics', '0074', 0 where not exists (select 1 from ES_Dept where DeptId = 74)")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim url As String = "sys/sysUser.aspx?deptId=74&deptName=Logistics"
        Dim form As Dictionary(Of String, String) = Site.FormFields(m_site.Pages.Open(url))
        For Each radio As String In form.Keys.Where(Function(k) k.StartsWith("rdo")).ToList()
            form.Remove(radio)
        Next
        ' The page opened for a department fills in that department.
        Assert.Equal("Logistics", form("txtDept"))
        Assert.Equal("74", form("hidDeptId"))
        form("txtLogin") = login
        form("hidName") = "Kim Fisher"
        form("txtDept") = "Logistics"
        form("hidDeptId") = "74"
        form("selState") = "0"
        form("btnOk") = "OK"
        Dim post As Func(Of Dictionary(Of String, String), String) = Function(f) m_site.Pages.Open(url, String.Join("&", f.Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value))))
        Dim answer As String = post(form)
        Assert.True(m_site.AppRows("select 1 from ES_User where UserLogin = '" & login & "' and UserName = 'Kim Fisher' and DeptId = 74") = 1, answer)
        form("txtLogin") = login & "b"
        form("hidName") = ""
        post(form)
        Assert.Equal(0, m_site.AppRows("select 1 from ES_User where UserLogin = '" & login & "b'"))
    End Sub

    ''' <summary>The role pages list the built-in roles (sysRolesSet.aspx) and a role's members (sysRole.aspx): the administrator in Administrators.</summary>
    <Fact>
    Public Sub TheRolesAndTheirMembersAreListed()
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Assert.Contains(">Administrators<", m_site.Pages.Open("sys/sysRolesSet.aspx"))
        Dim members As String = m_site.Pages.Open("sys/sysRole.aspx?roleId=2&roleName=Administrators")
        Assert.True(members.Contains(">Admin<"), members)
    End Sub

    ''' <summary>Deleting a role on the role list (sysRolesSet.aspx) asks to confirm with its name, also one with an apostrophe.</summary>
    <Fact>
    Public Sub DeletingARoleAsksWithItsName()
        m_site.AppSql("insert into ES_Role (RoleId, RoleName, BuiltIn) select 91, 'Ops'' Desk', 0 where not exists (select 1 from ES_Role where RoleId = 91)")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim form As Dictionary(Of String, String) = Site.FormFields(m_site.Pages.Open("sys/sysRolesSet.aspx"))
        For Each button As String In form.Keys.Where(Function(k) k.StartsWith("btn")).ToList()
            form.Remove(button)
        Next
        form("hidSelIds") = "91|Ops' Desk"
        form("btnDelete") = "Delete"
        Dim answer As String = m_site.Pages.Open("sys/sysRolesSet.aspx", String.Join("&", form.Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value))))
        Assert.True(answer.Contains("setDel('91','Ops\u0027 Desk','')"), answer)
    End Sub

    ''' <summary>The role picker's user list (SelGrid.aspx) lists the users of every role asked for, also after a role without users.</summary>
    <Fact>
    Public Sub TheUsersOfEachRoleAreListedAfterARoleWithoutUsers()
        m_site.AppSql("insert into ES_Role (RoleId, RoleName, BuiltIn, BuiltInId) select 77, 'Auditors', 0, 0 where not exists (select 1 from ES_Role where RoleId = 77)")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim page As String = m_site.Pages.Open("SelGrid.aspx?p=Role&u=77,2")
        Assert.True(page.Contains(">Admin<"), page)
    End Sub

    ''' <summary>An account request (a user waiting for audit, as main_userreqN records it) is passed on sysRegUser.aspx into a
    ''' department, or rejected with the reason.</summary>
    <Fact>
    Public Sub AnAccountRequestIsPassedOrRejected()
        m_site.AppSql("delete from ES_User where UserId in (75, 76)")
        m_site.AppSql("delete from ES_UserRegInfo where UserId in (75, 76)")
        m_site.AppSql("insert into ES_User (UserId, UType, BuiltIn, UserName, UserLogin, UserPwd, AccState, RegState) values (75, 0, 0, 'Ann Lee', 'alee', '', 3, 1), (76, 0, 0, 'Bob Ray', 'bray', '', 3, 1)")
        m_site.AppSql("insert into ES_UserRegInfo (UserId, RegTime, UserName, UserLogin, RegState) values (75, localtimestamp, 'Ann Lee', 'alee', 1), (76, localtimestamp, 'Bob Ray', 'bray', 1)")
        m_site.AppSql("insert into ES_Dept (DeptId, DeptName, Path, SuperId) select 74, 'Logistics', '0074', 0 where not exists (select 1 from ES_Dept where DeptId = 74)")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        For Each audit As String() In {New String() {"75", "rdoPass", ""}, New String() {"76", "rdoNotPass", "Unknown to the staff office"}}
            Dim url As String = "sys/sysRegUser.aspx?userId=" & audit(0) & "&deptId=74&deptName=Logistics"
            Dim form As Dictionary(Of String, String) = Site.FormFields(m_site.Pages.Open(url))
            form("audit") = audit(1)
            form("txtReason") = audit(2)
            form("btnOk") = "OK"
            Dim answer As String = m_site.Pages.Open(url, String.Join("&", form.Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value))))
            Assert.True(answer.Contains("ReturnUsersSet(true)"), answer)
        Next
        Assert.Equal(1, m_site.AppRows("select 1 from ES_User where UserId = 75 and RegState = 2 and DeptId = 74"))
        Assert.Equal(1, m_site.AppRows("select 1 from ES_UserRegInfo where UserId = 76 and RegState = 3 and NoPassReason = 'Unknown to the staff office'"))
    End Sub

    ''' <summary>The department page (sysDept.aspx) saves a new department under another; a second one of the same number is refused.</summary>
    <Fact>
    Public Sub TheAdministratorSavesADepartment()
        Dim no As String = "D" & DateTime.Now.ToString("HHmmssfff")
        m_site.AppSql("insert into ES_Dept (DeptId, DeptName, Path, SuperId) select 74, 'Logistics', '0074', 0 where not exists (select 1 from ES_Dept where DeptId = 74)")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim url As String = "sys/sysDept.aspx?superDeptId=74&superDeptName=Logistics"
        For Each name As String In {"Inbound", "Outbound"}
            Dim form As Dictionary(Of String, String) = Site.FormFields(m_site.Pages.Open(url))
            form("txtNo") = no
            form("txtName") = name
            form("btnOk") = "OK"
            form.Remove("btnCancel")
            m_site.Pages.Open(url, String.Join("&", form.Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value))))
        Next
        Assert.Equal(1, m_site.AppRows("select 1 from ES_Dept where DeptNo = '" & no & "' and DeptName = 'Inbound' and SuperId = 74"))
        Assert.Equal(0, m_site.AppRows("select 1 from ES_Dept where DeptName = 'Outbound'"))
    End Sub

    ''' <summary>The departments page (sysDeptsSet.aspx) shows a department listed after its own sub-department under its
    ''' parent, with its name.</summary>
    <Fact>
    Public Sub ADepartmentListedAfterItsSubDepartmentIsInTheTree()
        m_site.AppSql("insert into ES_Dept (DeptId, DeptName, Path, SuperId) select 74, 'Logistics', '0074', 0 where not exists (select 1 from ES_Dept where DeptId = 74)")
        m_site.AppSql("insert into ES_Dept (DeptId, DeptNo, DeptName, Path, SuperId) select * from (values (82, 'R82', 'Receiving Dock', '.74.83.82.', 83), (83, 'R83', 'Receiving', '.74.83.', 74)) d where not exists (select 1 from ES_Dept where DeptId in (82, 83))")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim page As String = m_site.Pages.Open("sys/sysDeptsSet.aspx")
        Assert.Matches(">Logistics<[\s\S]*>Receiving<[\s\S]*>Receiving Dock<", page)
    End Sub

    ''' <summary>A grant given on the rights page (sysTmpAuth.aspx, its save) to a user on a template is listed there with its rights.</summary>
    <Fact>
    Public Sub AGrantOnATemplateIsListed()
        Dim table As ESRtTable = Nothing
        Dim t As cTmp = m_site.NewTemplate("Leases", table)
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim url As String = "sys/sysTmpAuth.aspx?rtId=" & t.RtId & "&rtName=Leases"
        Dim form As Dictionary(Of String, String) = Site.FormFields(m_site.Pages.Open(url))
        For Each button As String In form.Keys.Where(Function(k) k.StartsWith("btn")).ToList()
            form.Remove(button)
        Next
        form("__EVENTTARGET") = "linkSave"
        ' A row of the grid as its script sends it: the user Admin (1), who may read and print.
        form("hidData") = "User|Admin|0|||false|false|false|false|true|true|false|false|0|false|false|false|||0|1|false||||1"
        Dim answer As String = m_site.Pages.Open(url, String.Join("&", form.Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value))))
        Assert.True(answer.Contains("closeTmpAuth(true)"), answer)
        Dim page As String = m_site.Pages.Open(url)
        Assert.True(page.Contains(">Admin<"), page)
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(page, "id='chk' checked").Count)
        ' Saved again with every grant removed, the template has none left.
        form = Site.FormFields(page)
        For Each button As String In form.Keys.Where(Function(k) k.StartsWith("btn")).ToList()
            form.Remove(button)
        Next
        form("__EVENTTARGET") = "linkSave"
        form("hidData") = ""
        answer = m_site.Pages.Open(url, String.Join("&", form.Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value))))
        Assert.True(answer.Contains("closeTmpAuth(true)"), answer)
        Assert.DoesNotContain(">Admin<", m_site.Pages.Open(url))
    End Sub

    ''' <summary>The log page (log.aspx) pages a user's entries of a day: 25 entries make a first page of 20 and a last of 5.</summary>
    <Fact>
    Public Sub TheLogIsPagedPastTwentyEntries()
        m_site.AppSql("delete from ES_Log where UserId = 1 and OpTime < '2024-03-06'")
        m_site.AppSql("insert into ES_Log (LogId, LogType, OpTime, UserId, UserName, OpDesc) select 'L' || i, 1, timestamp '2024-03-05 08:00' + i * interval '1 minute', 1, 'Logger', 'Entry ' || i from generate_series(1, 25) i")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim url As String = "Appfunc/log.aspx?type=5&startdate=2024-03-05&enddate=2024-03-05"
        Dim first As String = m_site.Pages.Open(url)
        Assert.True(Text.RegularExpressions.Regex.Matches(first, ">Logger<").Count = 20, first)
        Dim form As Dictionary(Of String, String) = Site.FormFields(first)
        form.Remove("btnGo")
        form("__EVENTTARGET") = "btnNext"
        Dim last As String = m_site.Pages.Open(url, String.Join("&", form.Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value))))
        Assert.True(Text.RegularExpressions.Regex.Matches(last, ">Logger<").Count = 5, last)
    End Sub

    ''' <summary>The page of a site link (sys/DefinedUrl.aspx) opens without the query that the link list adds to it.</summary>
    <Fact>
    Public Sub TheLinkPageOpensWithoutItsQuery()
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim page As String = m_site.Pages.Open("sys/DefinedUrl.aspx")
        Assert.True(page.StartsWith("200"), page)
    End Sub

    ''' <summary>A repository's log page (dmLog.aspx) shows the repository's name as text.</summary>
    <Fact>
    Public Sub TheLogPageShowsARepositorysNameAsText()
        m_site.AppSql("delete from ES_DMREPOSITORY where REPOSITORY_ID = 91")
        m_site.AppSql("insert into ES_DMREPOSITORY (REPOSITORY_ID, FOLDER_ID, NAME) values (91, 0, 'Specs & Drawings')")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim page As String = m_site.Pages.Open("dmLog.aspx?repid=91")
        Assert.True(page.Contains(">Specs &amp; Drawings<"), page)
    End Sub

    ''' <summary>A login that must change its password (index.aspx opens sa/chgPwd.aspx?exp=2 for it) changes it on the
    ''' server and database of its session, also where the link names none.</summary>
    <Fact>
    Public Sub AMustChangeLoginChangesItsPasswordOnItsSessionsDatabase()
        m_site.AppSql("delete from ES_User where UserId = 79")
        m_site.AppSql("insert into ES_User (UserId, UType, BuiltIn, UserName, UserLogin, AccState) values (79, 0, 0, 'Lee Wong', 'lwong', 0)")
        m_site.Pages.LogIn(AppSite.AppDb, 79)
        Dim url As String = "sa/chgPwd.aspx?exp=2&login=lwong"
        Dim form As Dictionary(Of String, String) = Site.FormFields(m_site.Pages.Open(url))
        form("txtNewPwd") = "n3w-Pass"
        form("txtNewPwd1") = "n3w-Pass"
        form("__EVENTTARGET") = "btnOk"
        Dim answer As String = m_site.Pages.Open(url, String.Join("&", form.Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value))))
        Assert.True(m_site.AppRows("select 1 from ES_User where UserId = 79 and UserPwd is not null") = 1, answer)
    End Sub
End Class
