using System;
using System.Diagnostics;
using System.IO;
using CoESDBWrapperLib_x64;
using CoESOakLib;
using ES_Tests;
using VelbeTra;
using Xunit;

namespace ESSvr3_Tests
{
    [Collection("ES database")]
    public class ServerInterfaceTests
    {
        private readonly EsDatabase m_db;

        public ServerInterfaceTests(EsDatabase db)
        {
            m_db = db;
        }

        /// <summary>The example host starts the server as the native host does: the licence check refuses, and it stops with the reason.</summary>
        [Fact]
        public void HostStopsWhereTheLicenceCheckRefusesTheStart()
        {
            Process host = Process.Start(new ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ESServerHost.exe"))
            {
                UseShellExecute = false,
                RedirectStandardError = true
            });
            string err = host.StandardError.ReadToEnd();
            host.WaitForExit();
            Assert.Equal(1, host.ExitCode);
            cESOakReg reg = new cESOakReg();
            reg.s1();
            Assert.Contains(reg.errDescription, err);
        }

        /// <summary>A client's login on the server, tried behind the start, goes through to the version and licence check, which refuses it.</summary>
        [Fact]
        public void LoginOnServerIsRefusedByTheLicenceCheck()
        {
            ESUser u = m_db.NewUser("Pw-12345");
            ESSvrInterface svr = new ESSvrInterface();
            string sesId, sesInfo, delSessions;
            Assert.False(svr.LoginOnServer(m_db.LoginInfo(u.Login, "Pw-12345"), "127.0.0.1", out sesId, out sesInfo, out delSessions));
            string serverVersion;
            cESDBWrapperRegClass check = new cESDBWrapperRegClass();
            check.RegVerLogin("", "", "", out serverVersion);
            Assert.Contains(check.errDescription, svr.ErrDescription);
        }

        /// <summary>042: server.ini's server and database settings go into the connection state, as one read before login.</summary>
        [Fact]
        public void ServerIniIsReadIntoTheConnectionState()
        {
            string ini = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.ini");
            CESTypeConnState st = new CESTypeConnState();
            st.loginInfo.sesId = "old";
            Assert.True(modIniFile.ReadIni_(ref st, ini));
            Assert.Equal("127.0.0.1", st.server);
            Assert.Equal(7777, st.port);
            Assert.Equal(5432, st.dbPort);
            Assert.Equal(CLDBCommon.DBMSTypes.PostgreSQL, st.dbmsType);
            Assert.Equal("postgres", st.uid);
            Assert.Equal("", st.loginInfo.sesId);
            Assert.Equal(1, st.assigned);
            Assert.False(modIniFile.ReadIni_(ref st, ini + ".missing"));
        }

        /// <summary>server.ini read and saved again keeps the database it names.</summary>
        [Fact]
        public void ServerIniSavedAgainKeepsItsDatabase()
        {
            string ini = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".ini");
            File.WriteAllText(ini, "[server]\nserver=127.0.0.1\n[database]\ndatabase=ESSystem\n");
            ServerIni si = new ServerIni();
            si.Read(ini);
            si.Write(ini);
            Assert.Contains("database=ESSystem", File.ReadAllText(ini));
            File.Delete(ini);
        }
    }
}
