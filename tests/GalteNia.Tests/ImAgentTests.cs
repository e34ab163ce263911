using System;
using System.Net.Sockets;
using System.Text;
using CLDBCommon;
using Xunit;

namespace GalteNia_Tests
{
    public class ImAgentTests : IClassFixture<GalteNiaService>
    {
        private readonly GalteNiaService m_svc;

        public ImAgentTests(GalteNiaService svc)
        {
            m_svc = svc;
        }

        /// <summary>
        /// An IM client logs in on the IM server's port, as the ES server writes the message, and is recorded
        /// online in the embedded database; an IM message queued for its user is delivered on that connection
        /// and moved to tbl_imq_bak.
        /// </summary>
        [Fact]
        public void ClientIsRecordedOnlineAndGetsItsQueuedMessage()
        {
            TcpClient client = new TcpClient();
            GalteNiaService.WaitFor(() => { try { client.Connect("127.0.0.1", m_svc.ImPort); return true; } catch (SocketException) { return false; } }, "IM port");
            cMsgInfoNew login = new cMsgInfoNew();
            login.UserInfo.SessionId = "S7";
            login.UserInfo.Uid = "7";
            login.UserInfo.Db = GalteNiaService.AppDb;
            login.UserInfo.UserLogin = "u7";
            login.UserInfo.IsIm = true;
            login.MsgInfo.ESop = CESEnum_IMesop.esopLogin;
            byte[] b = Encoding.UTF8.GetBytes(login.ToXml());
            client.GetStream().Write(b, 0, b.Length);

            IDBAccessor local = new cDBAccessorCreator().CreateAccessor_Local("GalteNia", System.IO.Path.Combine(m_svc.Dir, "GalteNia.db"));
            string port = ((System.Net.IPEndPoint)client.Client.LocalEndPoint).Port.ToString();
            GalteNiaService.WaitFor(() => { using (IESRecordset rs = local.ExecQuery("select * from tbl_onlineuser where LOGIN_PORT = " + port)) return !rs.eof && rs.get_fieldsText("Uid", "") == "7" && rs.get_fieldsText("appdb", "") == GalteNiaService.AppDb; }, "user online");

            GalteNiaService.Exec(m_svc.Im(), "insert into tbl_imq (UserId, ImBody, SourceType, FTarget) values (7, 'hello u7', 8, 0)");
            client.ReceiveTimeout = 60000;
            byte[] buf = new byte[65536];
            string got = "";
            while (!got.Contains("</Message>")) got += Encoding.UTF8.GetString(buf, 0, client.GetStream().Read(buf, 0, buf.Length));
            Assert.Contains("<Body>hello u7</Body>", got);
            GalteNiaService.WaitFor(() => { using (IESRecordset rs = m_svc.Im().ExecQuery("select 1 from tbl_imq_bak where ImBody = 'hello u7'")) return !rs.eof; }, "message moved to tbl_imq_bak");
            client.Close();
        }

        /// <summary>A login whose Chinese user name comes split across two reads is recorded with that name.</summary>
        [Fact]
        public void LoginSplitInsideACharacterKeepsTheUserName()
        {
            TcpClient client = new TcpClient() { NoDelay = true };
            GalteNiaService.WaitFor(() => { try { client.Connect("127.0.0.1", m_svc.ImPort); return true; } catch (SocketException) { return false; } }, "IM port");
            cMsgInfoNew login = new cMsgInfoNew();
            login.UserInfo.SessionId = "S6";
            login.UserInfo.Uid = "6";
            login.UserInfo.Db = GalteNiaService.AppDb;
            login.UserInfo.UserName = "张三";
            login.UserInfo.IsIm = true;
            login.MsgInfo.ESop = CESEnum_IMesop.esopLogin;
            string xml = login.ToXml();
            byte[] b = Encoding.UTF8.GetBytes(xml);
            int cut = Encoding.UTF8.GetByteCount(xml.Substring(0, xml.IndexOf("张三"))) + 1;
            client.GetStream().Write(b, 0, cut);
            System.Threading.Thread.Sleep(1000);
            client.GetStream().Write(b, cut, b.Length - cut);

            IDBAccessor local = new cDBAccessorCreator().CreateAccessor_Local("GalteNia", System.IO.Path.Combine(m_svc.Dir, "GalteNia.db"));
            string port = ((System.Net.IPEndPoint)client.Client.LocalEndPoint).Port.ToString();
            GalteNiaService.WaitFor(() => { using (IESRecordset rs = local.ExecQuery("select * from tbl_onlineuser where LOGIN_PORT = " + port)) return !rs.eof; }, "user online");
            using (IESRecordset rs = local.ExecQuery("select * from tbl_onlineuser where LOGIN_PORT = " + port))
                Assert.Equal("张三", rs.get_fieldsText("username", ""));
            client.Close();
        }

        /// <summary>The work item waiting in FW goes to the to-do system as its recipient's to-do, and FW moves it to FWBAK.</summary>
        [Fact]
        public void WaitingWorkItemIsForwardedToTheToDoSystem()
        {
            GalteNiaService.WaitFor(() => m_svc.Received("/fw/api/v1/Terminal/CommitBacklog", "\"id\": \"wi100\""), "to-do pushed");
            Assert.True(m_svc.Received("/fw/api/v1/Terminal/CommitBacklog", "\"user\": \"u7\""));
            Assert.True(m_svc.Received("/fw/api/v1/Terminal/CommitBacklog", "\"sender\": \"u8\""));
            GalteNiaService.WaitFor(() => { using (IESRecordset rs = m_svc.Im().ExecQuery("select FSENDSTATE from FWBAK where FNOTIFYID = 100")) return !rs.eof && rs.get_fieldsInt("FSENDSTATE", 0) == 1; }, "FW row moved to FWBAK");
        }

        /// <summary>A work item that the to-do system refuses stays in FW, failed, with the reason.</summary>
        [Fact]
        public void WorkItemThatCannotBePushedStaysWaitingWithItsError()
        {
            GalteNiaService.WaitFor(() => { using (IESRecordset rs = m_svc.Im().ExecQuery("select FSENDSTATE, FSENDRESULT from FW where FNOTIFYID = 101")) return !rs.eof && rs.get_fieldsInt("FSENDSTATE", 0) == 2 && rs.get_fieldsText("FSENDRESULT", "").StartsWith("FW提交待办失败"); }, "FW row 101 failed");
            using (IESRecordset rs = m_svc.Im().ExecQuery("select 1 from FWBAK where FNOTIFYID = 101"))
                Assert.True(rs.eof);
        }

        /// <summary>A message for a user with no client online stays queued for that user.</summary>
        [Fact]
        public void MessageForAnOfflineUserStaysQueued()
        {
            GalteNiaService.Exec(m_svc.Im(), "insert into tbl_imq (UserId, ImBody, SourceType, FTarget) values (99, 'later', 8, 0)");
            System.Threading.Thread.Sleep(3000);
            using (IESRecordset rs = m_svc.Im().ExecQuery("select 1 from tbl_imq where ImBody = 'later'"))
                Assert.False(rs.eof);
            using (IESRecordset rs = m_svc.Im().ExecQuery("select 1 from tbl_imq_bak where ImBody = 'later'"))
                Assert.True(rs.eof);
        }

        /// <summary>A reminder queued for an application that takes WeChat/DingTalk notices goes to the mobile open interface.</summary>
        [Fact]
        public void ReminderForAnAppGoesToTheMobileOpenInterface()
        {
            GalteNiaService.Exec(m_svc.Im(), "insert into tbl_imq (UserId, AppId, ImBody, SourceType, SourceId, FTarget) values (9, 5, 'due today', 0, 'R1', 1)");
            GalteNiaService.WaitFor(() => m_svc.Received("/allow/api/mbopeninterface/SendReminder", "\"ImBody\":\"due today\""), "reminder sent");
        }
    }
}
