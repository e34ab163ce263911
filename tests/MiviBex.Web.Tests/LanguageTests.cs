using System.Collections.Generic;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using Xunit;

namespace MiviBex.Web.Tests
{
    /// <summary>The site's answers read their texts from its language file (they read "Undefined Resource R…" without it).</summary>
    [Collection("BI site")]
    public class LanguageTests
    {
        readonly BISite site;

        public LanguageTests(BISite site)
        {
            this.site = site;
        }

        [Fact]
        public void LoginWithoutALoginNameSaysSo()
        {
            using (var c = site.Client())
            {
                var form = new FormUrlEncodedContent(new Dictionary<string, string> { { "db", BISite.AppDb }, { "loginName", "" }, { "pwd", "x" } });
                var ret = JObject.Parse(c.PostAsync("api/Account/Login", form).Result.Content.ReadAsStringAsync().Result);
                Assert.Equal("登录名不能为空", (string)ret["msg"]);
            }
        }
    }
}
