using System;
using CLDBCommon;
using ES_Pub_Functions;
using ESBasic.BO;
using Galriro;
using Xunit;

namespace ES_Tests
{
    /// <summary>Logging in on the server (ESSvrInterface.LoginOnServer → ESUserConnSvr1Repo.LoginOnServer) and its sessions.</summary>
    [Collection("ES database")]
    public class LoginTests
    {
        private readonly EsDatabase db;

        public LoginTests(EsDatabase db)
        {
            this.db = db;
        }

        private bool Login(string login, string pwd, out string sesId, out ESUserConnSvr1Repo repo)
        {
            string sesInfo, delSessions;
            repo = new ESUserConnSvr1Repo();
            return repo.LoginOnServer(db.LoginInfo(login, pwd), "127.0.0.1", "tests", db.ServerIniInfo, out sesId, out sesInfo, out delSessions);
        }

        private int LoginLogRows(string login, CESEnum_LoginLogState state)
        {
            cESParams where = new cESParams();
            where.SetText(0, "UserLogin", login);
            where.SetInt(1, "State", (int)state);
            return db.Dba().SelectTable("ES_LoginLog", "LogId", where).rowCount;
        }

        [Fact]
        public void LoginOpensASessionAndLogsTheLogin()
        {
            ESUser u = db.NewUser("Pw-12345");
            string sesId;
            ESUserConnSvr1Repo repo;
            Assert.True(Login(u.Login, "Pw-12345", out sesId, out repo), repo.ErrDescription);
            Assert.False(string.IsNullOrEmpty(sesId));

            ESSessionRepo sessions = new ESSessionRepo();
            sessions.Connect(db.As(u));
            CESType_Session ses = sessions.GetOne(sesId);
            Assert.NotNull(ses);
            Assert.Equal(u.Id, ses.UserId);
            Assert.Equal(1, LoginLogRows(u.Login, CESEnum_LoginLogState.sSucc));
        }

        [Fact]
        public void WrongPasswordIsRefusedAndLogged()
        {
            ESUser u = db.NewUser("Pw-12345");
            string sesId;
            ESUserConnSvr1Repo repo;
            Assert.False(Login(u.Login, "Pw-54321", out sesId, out repo));
            Assert.Equal((int)CESEnum_ErrUserDefine.ErrLoginPwdErr, repo.ErrNumber);
            Assert.Equal("", sesId);
            Assert.Equal(1, LoginLogRows(u.Login, CESEnum_LoginLogState.sError));
        }

        [Fact]
        public void LockedUserIsRefusedAndUnknownUserToo()
        {
            ESUser u = db.NewUser("Pw-12345", (int)CESEnum_UserAccState.sLocked);
            string sesId;
            ESUserConnSvr1Repo repo;
            Assert.False(Login(u.Login, "Pw-12345", out sesId, out repo));
            Assert.Equal((int)CESEnum_ErrUserDefine.ErrLoginAcctLocked, repo.ErrNumber);
            Assert.False(Login(db.Unique("nobody"), "Pw-12345", out sesId, out repo));
        }

        [Fact]
        public void SessionOpenedForAnApplicationUserIsRefusedWithAnotherToken()
        {
            ESUser u = db.NewUser("Pw-12345");
            CESType_Session s = new CESType_Session();
            s.Computer = "tests";
            s.Ip = "127.0.0.1";
            s.Db = EsDatabase.AppDb;
            s.UserId = u.Id;
            s.LoginType = CESEnum_LoginType.logESWeb;
            s.OpenId = "";
            s.AuthToken = Guid.NewGuid().ToString();
            s.AuthTokenExpire = DateTime.Now.AddHours(4);
            s.ServerName = "";
            ESSessionRepo sessions = new ESSessionRepo();
            sessions.Connect(db.As(u), "ESSystem");
            string sesId = sessions.BeginOne(s);
            Assert.False(string.IsNullOrEmpty(sesId), sessions.ErrDescription);

            sessions = new ESSessionRepo();
            sessions.Connect(db.As(u));
            CESType_Session read = sessions.GetOne(sesId);
            Assert.Equal(u.Id, read.UserId);
            Assert.Equal(EsDatabase.AppId, read.AppId);
            Assert.Equal(u.Login, read.UserLogin);
            Assert.False(sessions.VerifySes("s:" + sesId + ":" + DBHelper.SM3_Str("other")).loginOk);
        }
    }
}
