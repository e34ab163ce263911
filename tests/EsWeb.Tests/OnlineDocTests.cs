using System;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>
    /// The online-document entry (OnlineDocController.OnlineRead, OnlineDoc/{action}) that ESDmOnlineRepo.CallOnlineDoc
    /// calls with a signed request: no session, only a fresh signature opens it; the document pages (DMController)
    /// only behind a login.
    /// </summary>
    [Collection("site")]
    public class OnlineDocTests
    {
        readonly Site m_site;

        public OnlineDocTests(Site site)
        {
            m_site = site;
        }

        JObject OnlineRead(ESOnlineDocReq req)
        {
            using (var c = m_site.Client())
            {
                var msg = new HttpRequestMessage(HttpMethod.Post, "OnlineDoc/OnlineRead");
                msg.Headers.Add("Sign", req.ToSM4().Replace("\r", "").Replace("\n", ""));
                return JObject.Parse(c.SendAsync(msg).Result.Content.ReadAsStringAsync().Result);
            }
        }

        [Fact]
        public void DocumentPagesAskForALogin()
        {
            using (var c = m_site.Client())
            {
                string body = c.GetAsync("api/DM/GetFolders").Result.Content.ReadAsStringAsync().Result;
                Assert.Equal(-2403, (int)JObject.Parse(body)["ret"]);
            }
        }

        [Fact]
        public void OnlineReadRefusesAStaleRequestAndAnUnknownPlatform()
        {
            var platform = new ESDmOnline { PlatformId = 2, Url = "127.0.0.1", Enable = true };
            var stale = new ESOnlineDocReq(Site.AppDb, 1, CesEnum_OnlineDocOp.Read, platform);
            stale.Timestamp = (DateTimeOffset.UtcNow.ToUnixTimeSeconds() - 3600).ToString();
            Assert.Equal(100, (int)OnlineRead(stale)["Errcode"]);

            JObject r = OnlineRead(new ESOnlineDocReq(Site.AppDb, 1, CesEnum_OnlineDocOp.Read, platform));
            Assert.Equal(999, (int)r["Errcode"]);
            Assert.Equal("Invalid PlatformId.", (string)r["Errmsg"]);
        }
    }
}
