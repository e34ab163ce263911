using System;
using CLDBCommon;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>The external REST API (WebApiController, api/{action}): a token for the configured key, then the jobs.</summary>
    [Collection("site")]
    public class WebApiTests
    {
        readonly Site m_site;

        public WebApiTests(Site site)
        {
            m_site = site;
        }

        void AssertOk(JObject r)
        {
            Assert.True((int?)r["errcode"] == 0, r.ToString());
        }

        string AddUser()
        {
            string login = m_site.Unique("api");
            AssertOk(m_site.Call("AddUser", new { userLogin = login, userName = "Name " + login, mobilePhone = "13800000000", email = login + "@example.com" }));
            return login;
        }

        [Fact]
        public void GetTokenGivesATokenStoredForTheKey()
        {
            JObject r = m_site.GetToken();
            Assert.Equal(0, (int)r["errcode"]);
            Assert.Equal((string)r["access_token"], m_site.Scalar("select Token from ES_WebApiSetting where AppKey = 'esweb-tests'"));
        }

        [Fact]
        public void AddUserSavesTheUser()
        {
            string login = AddUser();
            Assert.Equal(login + "@example.com", m_site.Scalar("select Email from ES_User where UserLogin = '" + login + "'"));
        }

        [Fact]
        public void UpdateUserChangesItsData()
        {
            string login = AddUser();
            AssertOk(m_site.Call("UpdateUser", new { userLogin = login, userName = "Renamed " + login, email = "new@example.com" }));
            Assert.Equal("new@example.com", m_site.Scalar("select Email from ES_User where UserLogin = '" + login + "'"));
        }

        [Fact]
        public void DisableAndEnableUserSetItsState()
        {
            string login = AddUser();
            AssertOk(m_site.Call("DisableUser", new { userLogin = login }));
            Assert.NotEqual(0, Convert.ToInt32(m_site.Scalar("select AccState from ES_User where UserLogin = '" + login + "'")));
            AssertOk(m_site.Call("EnableUser", new { userLogin = login }));
            Assert.Equal(0, Convert.ToInt32(m_site.Scalar("select AccState from ES_User where UserLogin = '" + login + "'")));
        }

        [Fact]
        public void DeleteUserRemovesTheUser()
        {
            string login = AddUser();
            AssertOk(m_site.Call("DeleteUser", new { userLogin = login }));
            Assert.Null(m_site.Scalar("select UserId from ES_User where UserLogin = '" + login + "'"));
        }

        /// <summary>The to-do list of a user (condition UserLoginName) holds the work item waiting for that user.</summary>
        [Fact]
        public void GetToDoListListsTheUsersWorkItems()
        {
            string wiId = m_site.Unique("WT"), desc = m_site.Unique("Check ");
            Site.Exec(m_site.Dba(), "insert into ES_WorkItem (WiId, State, CreBy, CreByName, CreDate, WiDesc) values ('" + wiId + "', 0, 1, 'Admin', localtimestamp, '" + desc + "')");
            Site.Exec(m_site.Dba(), "insert into ES_WiTodo (WiId, UserId, HaveRead) values ('" + wiId + "', 1, 0)");
            string login = (string)m_site.Scalar("select UserLogin from ES_User where UserId = 1");
            JObject r = m_site.Call("GetToDoList", new { cond = new[] { new { name = "UserLoginName", value = login } } });
            AssertOk(r);
            Assert.Contains(desc, r["data"].ToString());
        }

        /// <summary>The report data of a template: its case (ES_RepCase, state 1) with the row of its data table.</summary>
        [Fact]
        public void GetReportDataGivesTheTemplatesRecords()
        {
            string name = m_site.Unique("rep"), rcId = m_site.Unique("RC");
            cTmp t = m_site.NewTemplate(name);
            Site.Exec(m_site.Dba(), "insert into ES_RepCase (RcId, RtId, State) values ('" + rcId + "', '" + t.RtId + "', 1)");
            Site.Exec(m_site.Dba(), "insert into " + name + "_t (" + ESCreateDB.SqlHelper.SysFldName(CESEnum_SysFld.sysRcId) + ", Item) values ('" + rcId + "', 'Bolts')");
            JObject r = m_site.Call("GetReportData", new { rtName = name, pageSize = 10, pageNo = 1 });
            AssertOk(r);
            Assert.Equal(1, (int)r["total"]);
            Assert.Equal(rcId, (string)r["records"][0]["rcId"]);
            Assert.Contains("Bolts", r["records"].ToString());
        }

        /// <summary>
        /// Creating a case goes through the web book's NewCase to cESM's CaseNew, which the core can't run yet
        /// (the template's local tables stand behind hidden names): the API answers the record's error from CaseNew.
        /// </summary>
        [Fact]
        public void NewCaseAnswersTheCoresError()
        {
            string name = m_site.Unique("new");
            m_site.NewTemplate(name);
            ESUser filler = m_site.NewUser("Pw-12345");
            JObject r = m_site.Call("NewCase", new { rtName = name, filler = filler.Name, records = new[] { new { dts = new[] { new { dtName = name + "_t", datas = new[] { new { flds = new[] { new { fldName = "Item", value = "x" } } } } } } } } });
            Assert.NotEqual(0, (int)r["errcode"]);
            Assert.Contains("CaseNew", (string)r["errmsg"]);
        }

        /// <summary>AccountVerify checks a user's password: the right one gives the user's id, a wrong one an error.</summary>
        [Fact]
        public void AccountVerifyChecksThePassword()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            JObject ok = m_site.Call("AccountVerify", new { loginName = u.Login, pw = "Pw-12345" });
            AssertOk(ok);
            Assert.Equal(u.Id, (int)ok["userId"]);
            Assert.NotEqual(0, (int)m_site.Call("AccountVerify", new { loginName = u.Login, pw = "wrong" })["errcode"]);
        }

        /// <summary>DeleteCase looks the template's cases up by the condition; none matches, so nothing is deleted.</summary>
        [Fact]
        public void DeleteCaseFindsNoCaseForACondition()
        {
            string name = m_site.Unique("del");
            m_site.NewTemplate(name);
            JObject r = m_site.Call("DeleteCase", new { rtName = name, cond = new[] { new { dtName = name + "_t", fldName = "Item", value = "none", op = "=" } } });
            Assert.Equal(110, (int)r["errcode"]);
        }

        /// <summary>A query that the key's AllowObjIds doesn't list is refused.</summary>
        [Fact]
        public void GetQryDataRefusesAQueryTheKeyMayNotCall()
        {
            JObject r = m_site.Call("GetQryData", new { qryName = "no such query" });
            Assert.Equal(112, (int)r["errcode"]);
        }

        /// <summary>The rules a call must pass: a known key, a fresh timestamp, the right signature, a live token, an action the key allows.</summary>
        [Fact]
        public void CallsFailingTheKeyTimestampSignatureOrTokenAreRefused()
        {
            Assert.Equal(101, (int)m_site.GetToken(appKey: "unknown")["errcode"]);
            Assert.Equal(100, (int)m_site.GetToken(timestamp: DateTimeOffset.UtcNow.AddMinutes(-30).ToUnixTimeSeconds().ToString())["errcode"]);
            Assert.Equal(103, (int)m_site.GetToken(secret: "wrong")["errcode"]);
            Assert.Equal(105, (int)m_site.Call("GetToDoList", new { loginName = "admin" }, token: "not-a-token")["errcode"]);
            Assert.Equal(102, (int)m_site.Call("NewCaseByXl", new { rtName = "x" })["errcode"]);
        }
    }
}
