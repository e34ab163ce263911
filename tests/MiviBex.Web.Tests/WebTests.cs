using System.Collections.Generic;
using System.Drawing;
using System.Net;
using System.Net.Http;
using Xunit;

namespace MiviBex.Web.Tests
{
    [Collection("BI site")]
    public class WebTests
    {
        readonly BISite site;

        public WebTests(BISite site)
        {
            this.site = site;
        }

        static FormUrlEncodedContent Form(params string[] kv)
        {
            var d = new List<KeyValuePair<string, string>>();
            for (int i = 0; i < kv.Length; i += 2) d.Add(new KeyValuePair<string, string>(kv[i], kv[i + 1]));
            return new FormUrlEncodedContent(d);
        }

        [Fact]
        public void CaptchaIsAnImage()
        {
            using (var c = site.Client())
            {
                var r = c.GetAsync("api/VCode/GetVCode").Result;
                Assert.Equal("image/jpeg", r.Content.Headers.ContentType.MediaType);
                using (var img = Image.FromStream(r.Content.ReadAsStreamAsync().Result))
                    Assert.True(img.Width > 0);
            }
        }
    }
}
