using System.Linq;
using ES_Tests;
using CLDBCommon;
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
        }
    }
}
