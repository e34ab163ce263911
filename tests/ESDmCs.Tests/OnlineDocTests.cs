using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using CLDBCommon;
using ES_Tests;
using Newtonsoft.Json;
using Xunit;

namespace ESDmCs.Tests
{
    /// <summary>A document opened online (ESDmOnlineRepo.CallOnlineDoc): the signed request goes to the ESWeb site that
    /// ES_HomeInfo names (here a listener on this machine that answers as the site's OnlineDoc/OnlineRead does), and the
    /// opening is logged.</summary>
    [Collection("ES database")]
    public class OnlineDocTests
    {
        private readonly EsDatabase db;
        private readonly RepositoryTests repos;

        public OnlineDocTests(EsDatabase db)
        {
            this.db = db;
            repos = new RepositoryTests(db);
        }

        [Fact]
        public void DocumentIsOpenedOnlineThroughTheSiteWithASignedRequest()
        {
            CESTypeConnState st = repos.SignedIn(repos.User());
            ESDm repo = repos.NewRepository(st);
            ESDmDocRepo docs = new ESDmDocRepo(st);
            ESDmDoc doc = DocumentTests.NewDoc(docs, repo, repo.FolderId, DocumentTests.Work(db, "ESDmCs.Tests.online"), "c.txt", "c");

            ESDmOnlineRepo online = new ESDmOnlineRepo(st);
            ESOnlineDocResp resp = null;
            Assert.False(online.CallOnlineDoc(doc.DocId, CesEnum_OnlineDocOp.Read, ref resp), "no site and no platform yet");

            TcpListener free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            int port = ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            HttpListener site = new HttpListener();
            site.Prefixes.Add("http://127.0.0.1:" + port + "/");
            site.Start();
            ESOnlineDocReq seen = null;
            Task serve = Task.Run(() =>
            {
                HttpListenerContext c = site.GetContext();
                ESOnlineDocResp answer = new ESOnlineDocResp("not the site's request");
                try
                {
                    seen = c.Request.Url.AbsolutePath == "/OnlineDoc/OnlineRead" ? new ESOnlineDocReq(c.Request.Headers["Sign"]) : null;
                    if (seen != null) answer = new ESOnlineDocResp(0, "", "http://docs.example/" + seen.DocId);
                }
                catch (System.Exception e) { answer = new ESOnlineDocResp(e.Message); }
                byte[] body = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(answer));
                c.Response.OutputStream.Write(body, 0, body.Length);
                c.Response.Close();
            });
            try
            {
                EsDatabase.Exec(db.Dba(), "update ES_HomeInfo set ESWebUrl = 'http://127.0.0.1:" + port + "' where Id = 1");
                EsDatabase.Exec(db.Dba(), "delete from ES_DMOnline");
                EsDatabase.Exec(db.Dba(), "insert into ES_DMOnline (PlatformId, Url, AppKey, AppSecret, Account, Enable) values (1, 'docs.example', 'k', 's', 'a', 1)");
                Assert.True(online.CallOnlineDoc(doc.DocId, CesEnum_OnlineDocOp.Read, ref resp), online.ErrDescription);
                Assert.True(serve.Wait(10000));
                Assert.Equal("http://docs.example/" + doc.DocId, resp.OnlineReadUrl);
                Assert.Equal(doc.DocId, seen.DocId);
                Assert.Equal(EsDatabase.AppDb, seen.Db);
                Assert.Equal("k", seen.Setting.AppKey);
            }
            finally
            {
                site.Close();
            }
            int rowCount = 0;
            IESRecordset rs = new ESDmLogRepo(st).GetAll(doc.DocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, ref rowCount, 0, 1, "OP_TIME", 0);
            Assert.Equal((int)CESENUM_DMLOG_OPTYPE.kDmLogOpOnlineOpen, rs.get_fieldsInt("OP_TYPE", 0));
        }
    }
}
