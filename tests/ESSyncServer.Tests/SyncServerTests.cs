using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using CLDBCommon;
using ES_Sync_Server;
using ES_Tests;
using Xunit;

namespace ESSyncServer_Tests
{
    /// <summary>
    /// ESSystem holds the publisher's sync setting of the application database (its listen port), the
    /// application database its distribution server, and the sync server is started as its host starts it (cSyncAgent.Start).
    /// </summary>
    public class SyncServerTests : IClassFixture<EsDatabase>, IDisposable
    {
        private readonly EsDatabase m_db;
        private readonly int m_port = FreePort();
        private readonly cSyncAgent m_agent = new cSyncAgent();

        public SyncServerTests(EsDatabase db)
        {
            m_db = db;
            IDBAccessor sys = db.Dba("ESSystem");
            EsDatabase.Exec(sys, "delete from ES_SyncSetting; delete from ES_SyncSche");
            EsDatabase.Exec(db.Dba(), "delete from ES_DistServer; delete from ES_SyncSubServer");
            EsDatabase.Exec(sys, string.Format("insert into ES_SyncSetting (SyncId, DB, SyncRole, UseSync, ListenPort, DistServerId, Cycle, CycleNum, Tod, StartTime)"
                + " values (1, '{0}', 0, 1, {1}, 1, 4, 1, 1, '2020-01-01 02:00')", EsDatabase.AppDb, m_port));
            EsDatabase.Exec(db.Dba(), "insert into ES_DistServer (DistServerId, DistServerName, DistServerIp, DistServerPort, RootPath) values (1, 'dist1', '127.0.0.1', 0, 'sync')");
            m_agent.Start();
        }

        public void Dispose()
        {
            m_agent.Dispose();
        }

        private static int FreePort()
        {
            TcpListener l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        /// <summary>A sub-server registers on the listen port: it is recorded and told its distribution server.</summary>
        [Fact]
        public void SubServerRegistrationIsAnswered()
        {
            TcpClient client = new TcpClient("127.0.0.1", m_port);
            SyncMsg m = new SyncMsg();
            m.Op = CESEnum_Syncop.esopRegist;
            m.SubServerName = m_db.Unique("sub");
            m.Db = EsDatabase.AppDb;
            byte[] b = Encoding.UTF8.GetBytes(m.ToXml());
            client.GetStream().Write(b, 0, b.Length);

            client.ReceiveTimeout = 30000;
            byte[] buf = new byte[65536];
            string got = "";
            while (!got.Contains("</Message>")) got += Encoding.UTF8.GetString(buf, 0, client.GetStream().Read(buf, 0, buf.Length));
            SyncMsg reply = new SyncMsg();
            reply.FromXml(got);
            Assert.True(reply.Err == "", reply.Err);
            Assert.Equal("dist1", reply.DistServer.DistServerName);
            using (IESRecordset rs = m_db.Dba().ExecQuery("select DB from ES_SyncSubServer where SubServerName = '" + m.SubServerName + "'"))
                Assert.Equal(EsDatabase.AppDb.ToLower(), rs.get_fieldsText("DB", "").ToLower());
            client.Close();
        }

        /// <summary>A due schedule of the publisher runs (nothing changed to export), is closed as done, and the next one is planned.</summary>
        [Fact]
        public void DueSyncScheduleRunsAndTheNextIsPlanned()
        {
            EsDatabase.Exec(m_db.Dba("ESSystem"), "insert into ES_SyncSche (SyncId, SchNo, PTime, ETime, State, Msg) values (1, 900, localtimestamp - interval '1 minute', localtimestamp, 0, '')");
            ESSync.ESSync sync = new ESSync.ESSync();
            Assert.True(sync.ExecSche(), sync.ErrDesc);
            IDBAccessor sys = m_db.Dba("ESSystem");
            using (IESRecordset rs = sys.ExecQuery("select State from ES_SyncSche where SchNo = 900"))
                Assert.Equal((int)CESEnum_SyncScheState.Succ, rs.get_fieldsInt("State", 0));
            using (IESRecordset rs = sys.ExecQuery("select PTime from ES_SyncSche where State = 0"))
                Assert.True(rs.get_fieldsDate("PTime", DateTime.MinValue) > DateTime.Now);
        }
    }
}
