using System.Text;
using ES_Tests;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>A signed-in user's files (FileController, api/File/…): uploaded into the session's work folder and downloaded.</summary>
    [Collection("site")]
    public class FileTests
    {
        readonly Site m_site;

        public FileTests(Site site)
        {
            m_site = site;
        }

        [Fact]
        public void AnUploadedFileIsDownloadedAsItCame()
        {
            var web = new LoggedIn(m_site, m_site.NewUser("Pw-12345"));
            byte[] data = Encoding.UTF8.GetBytes("order list");
            JToken up = LoggedIn.Ok(web.Post("api/File/UploadMultiFile", new { key = "" }, new LoggedIn.Upload { Name = "orders.txt", Data = data }));
            Assert.Equal(data.Length, (int)up["size"]);
            var down = web.Send("GET", "api/File/DownloadMultiFile?key=" + (string)up["key"] + "&name=orders.txt");
            Assert.Equal(data, down.Body);
        }

        [Fact]
        public void AForbiddenFileTypeIsRefused()
        {
            var web = new LoggedIn(m_site, m_site.NewUser("Pw-12345"));
            var r = web.Send("POST", "api/File/UploadMultiFile", new { key = "" }, null, new LoggedIn.Upload { Name = "run.exe", Data = new byte[] { 1 } });
            Assert.Equal(403, r.Status);
        }
    }
}
