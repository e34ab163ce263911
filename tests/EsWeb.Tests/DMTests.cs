using System;
using System.IO;
using System.Text;
using CLDBCommon;
using ES_Tests;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>
    /// The documents of a signed-in user (DMController, api/DM/…) in a repository he manages on the file server (the
    /// ClESNfs stand-in): a folder, a document uploaded into it, downloaded, checked out, a new version checked in.
    /// </summary>
    [Collection("site")]
    public class DMTests
    {
        readonly Site m_site;

        public DMTests(Site site)
        {
            m_site = site;
            Environment.SetEnvironmentVariable("ESNFS_ROOT", Path.Combine(Path.GetTempPath(), "EsWeb.Tests.nfs"));
        }

        [Fact]
        public void ADocumentIsUploadedDownloadedCheckedOutAndCheckedIn()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            Directory.CreateDirectory(ClESNfs.NFS_Cmd.LocalPath(@"D:\dm"));
            var repo = new ESDm { Name = m_site.Unique("Repo"), Server = "127.0.0.1", Port = 7777, WinUser = "nfs", WinUserPwd = "",
                Phypath = @"D:\dm\" + m_site.Unique("repo") };
            var repos = new ESDmRepository(m_site.As(u));
            Assert.True(repos.Save(repo), repos.ErrDescription);
            var web = new LoggedIn(m_site, u);

            int fid = (int)LoggedIn.Ok(web.Post("api/DM/CreateFolder", new { fid = repo.FolderId, folderName = "Offers" }))["folderId"];
            byte[] v1 = Encoding.UTF8.GetBytes("offer 1");
            JToken up = LoggedIn.Ok(web.Post("api/DM/UploadNew", new { fid }, new LoggedIn.Upload { Name = "offer.txt", Data = v1 }));
            int docId = (int)LoggedIn.Ok(web.Post("api/DM/AddFile", new { fid, fn = (string)up["url"], type = 0, name = "Offer", chkout = false }))["docid"];
            Assert.Equal(v1, web.Send("GET", "api/DM/Open?docId=" + docId).Body);

            Assert.Equal(1, (int)LoggedIn.Ok(web.Post("api/DM/CheckOut", new { docId = docId.ToString() }))["total"]);
            byte[] v2 = Encoding.UTF8.GetBytes("offer 2, revised");
            LoggedIn.Ok(web.Post("api/DM/Upload", new { docId }, new LoggedIn.Upload { Name = "offer.txt", Data = v2 }));
            LoggedIn.Ok(web.Post("api/DM/CheckIn", new { docId = docId.ToString(), mark = "revised", kc = false }));
            Assert.Equal(v2, web.Send("GET", "api/DM/Open?docId=" + docId).Body);
            Assert.Equal(v1, web.Send("GET", "api/DM/Open?docId=" + docId + "&ver=1").Body);
        }
    }
}
