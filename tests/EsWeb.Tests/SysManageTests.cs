using System.Linq;
using ES_Tests;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>The administration of users, roles and departments and its log (SysManageController, api/SysManage/…).</summary>
    [Collection("site")]
    public class SysManageTests
    {
        readonly Site m_site;

        public SysManageTests(Site site)
        {
            m_site = site;
        }

        [Fact]
        public void AnAdministratorSavesADepartmentAUserInItAndARoleAndFindsThemLogged()
        {
            ESUser admin = m_site.NewUserInRole("Pw-12345", "Administrators");
            var web = new LoggedIn(m_site, admin);
            string dept = m_site.Unique("Sales");
            int deptId = (int)LoggedIn.Ok(web.Post("api/SysManage/SaveDept", new { Name = dept, No = dept, SuperId = 1, IsOuter = false, IsOrg = false }))["Id"];
            JToken depts = LoggedIn.Ok(web.Get("api/SysManage/GetDepts?pId=1"))["depts"];
            Assert.True(depts.Any(d => (int)d["id"] == deptId && (string)d["name"] == dept), depts.ToString());

            string login = m_site.Unique("clerk");
            LoggedIn.Ok(web.Post("api/SysManage/SaveUser", new { id = 0, deptId, login, name = "Clerk " + login, pwdSet = true, pwd = "Pw-12345",
                accState = 0, rolesJson = "[]", addPropStr = "[]", signaturesStr = "[]", userMgrJson = "{}" }));
            Assert.Equal(deptId, System.Convert.ToInt32(m_site.Scalar("select DeptId from ES_User where UserLogin = '" + login + "'")));

            string role = m_site.Unique("Buyers");
            LoggedIn.Ok(web.Post("api/SysManage/SaveRole", new { id = 0, name = role, description = "buys", PostBoAci = "{}", usersJson = "[]" }));
            Assert.NotNull(m_site.Scalar("select RoleId from ES_Role where RoleName = '" + role + "'"));

            JToken log = LoggedIn.Ok(web.Get("api/SysManage/GetLogList?pageId=1&pageSize=100&search=&dateType=today&sort=&order=0&logType=0"));
            Assert.Contains(log["list"], l => (string)l["UserName"] == admin.Name);
        }

        /// <summary>Imported roles (ImportRoles): a role whose superior is imported in the same list gets that role's new id as its superior.</summary>
        [Fact]
        public void AnImportedRoleGetsItsImportedSuperiorRole()
        {
            var web = new LoggedIn(m_site, m_site.NewUserInRole("Pw-12345", "Administrators"));
            string boss = m_site.Unique("Heads"), staff = m_site.Unique("Staff");
            LoggedIn.Ok(web.Post("api/SysManage/ImportRoles", new { postJson = Newtonsoft.Json.JsonConvert.SerializeObject(new[] {
                new { Name = boss, Description = "", SuperRoleName = "" }, new { Name = staff, Description = "", SuperRoleName = boss } }) }));
            Assert.Equal(System.Convert.ToInt32(m_site.Scalar("select RoleId from ES_Role where RoleName = '" + boss + "'")),
                System.Convert.ToInt32(m_site.Scalar("select SuperRoleId from ES_Role where RoleName = '" + staff + "'")));
        }

        /// <summary>A user who is no administrator is refused the administration (AuthAttribute's roles).</summary>
        [Fact]
        public void AUserWhoIsNoAdministratorIsRefused()
        {
            var web = new LoggedIn(m_site, m_site.NewUser("Pw-12345"));
            var r = web.Send("POST", "api/SysManage/SaveDept", new { Name = "x", No = m_site.Unique("x"), SuperId = 1 });
            Assert.Equal(403, r.Status);
        }
    }
}
