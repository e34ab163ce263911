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

        [Fact]
        public void GetTokenGivesATokenStoredForTheKey()
        {
            JObject r = m_site.GetToken();
            Assert.Equal(0, (int)r["errcode"]);
            Assert.Equal((string)r["access_token"], m_site.Scalar("select Token from ES_WebApiSetting where AppKey = 'esweb-tests'"));
        }
    }
}
