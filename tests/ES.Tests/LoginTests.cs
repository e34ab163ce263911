using System;
using CLDBCommon;
using CoESDBWrapperLib_x64;
using ES_Pub_Functions;
using ESBasic.BO;
using Galriro;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// Logging in on the server (ESSvrInterface.LoginOnServer → ESUserConnSvr1Repo.LoginOnServer): the licence check
    /// refuses it, as the program runs here; the steps that follow the check run through the core's own classes.
    /// </summary>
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
        public void LoginOnServerIsRefusedByTheLicenceCheck()
        {
            ESUser u = db.NewUser("Pw-12345");
            string sesId;
            ESUserConnSvr1Repo repo;
            Assert.False(Login(u.Login, "Pw-12345", out sesId, out repo));
            string serverVersion;
            cESDBWrapperRegClass check = new cESDBWrapperRegClass();
            check.RegVerLogin(db.ServerIniInfo, EsDatabase.AppDb, "", out serverVersion);
            Assert.Contains(check.errDescription, repo.ErrDescription);
            Assert.Equal("", sesId);
            Assert.Equal(1, LoginLogRows(u.Login, CESEnum_LoginLogState.sError));
        }

        /// <summary>The password check that follows the licence check (ValidateUser: ESUser1Repo.GetOne, ESUser1.VerifyPwd) on a user saved by ESUserRepo.</summary>
        [Fact]
        public void PasswordSavedWithTheUserIsTheOneTheLoginChecks()
        {
            ESUser u = db.NewUser("Pw-12345");
            ESUser1Repo users = new ESUser1Repo();
            users.Connect(db.App, "", "");
            ESUser1 read = users.GetOne(u.Login, CESEnum_KeyName.esByNo);
            Assert.NotNull(read);
            Assert.True(read.VerifyPwd("Pw-12345"));
            Assert.False(read.VerifyPwd("Pw-54321"));
        }

        [Fact]
        public void SessionOpenedForAUserIsVerifiedByItsOwnTokenOnly()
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

            // Verified as the web API does (McpController.LoginBySes): on the application's connection, no user logged in.
            sessions = new ESSessionRepo();
            sessions.Connect(db.App);
            CESType_Session read = sessions.GetOne(sesId);
            Assert.Equal(u.Id, read.UserId);
            Assert.Equal(EsDatabase.AppId, read.AppId);
            Assert.Equal(u.Login, read.UserLogin);
            Assert.False(sessions.VerifySes("s:" + sesId + ":" + DBHelper.SM3_Str("other")).loginOk);
            var verified = sessions.VerifySes("s:" + sesId + ":" + DBHelper.SM3(s.AuthToken));
            Assert.True(verified.loginOk, sessions.ErrDescription);
            Assert.Equal(u.Id, verified.userId);
        }
    }
}
