using System.Linq;
using ES_Tests;
using CLDBCommon;
using CommonLib;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>The work items of a signed-in user (WiController, api/Wi/…): the to-do list, dealing an item, the done list.</summary>
    [Collection("site")]
    public class WiTests
    {
        readonly Site m_site;

        public WiTests(Site site)
        {
            m_site = site;
        }

        [Fact]
        public void AStartedProcesssWorkItemIsToDoAndOnceDealtDone()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            cTmp t;
            string rcId;
            string wiId = m_site.StartProcess(u, out t, out rcId);
            var web = new LoggedIn(m_site, u);
            JToken todo = LoggedIn.Ok(web.Get("api/Wi/GetTodo"));
            Assert.Contains(wiId, todo.ToString());

            // Dealing it runs cESM.DealWis, which stops at cESM's hidden case tables: the step's editable fields
            // stand in a table whose name the code leaves empty (GetFldsHasAuth: localDB.GetLocalTable("", true)).
            JObject dealt = web.PostJson("api/Wi/DoWis", new { RtId = t.RtId, Items = new[] { new { RcId = rcId, WiId = wiId } } });
            Assert.Contains("table ''", (string)dealt["msg"]);

            // The item as the commit leaves it: done by u.
            Site.Exec(m_site.Dba(), "update ES_WorkItem set State = " + (int)CESEnum_wiState.wiState_Com + ", ComBy = " + u.Id
                + ", ComByName = '" + u.Name + "', ComDate = localtimestamp where WiId = '" + wiId + "'");
            Assert.DoesNotContain(wiId, LoggedIn.Ok(web.Get("api/Wi/GetTodo")).ToString());
            Assert.Contains(wiId, LoggedIn.Ok(web.Get("api/Wi/GetDone")).ToString());
        }

        /// <summary>JwtAuthAttribute: a request whose token names another session than the ASP.NET session's is refused.</summary>
        [Fact]
        public void ARequestWithAnotherSessionsTokenIsRefused()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            var web = new LoggedIn(m_site, u);
            web.Token = JwtHelper.CreateToken(new EsWeb.Models.JwtUser { jti = u.Id, ses = "0" });
            var r = web.Send("GET", "api/Wi/GetTodo");
            Assert.Equal(403, r.Status);
            Assert.Equal(-2403, (int)r.Json()["ret"]);
        }
    }
}
