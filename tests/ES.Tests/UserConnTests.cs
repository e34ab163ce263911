using CoESDBWrapperLib_x64;
using CLDBCommon;
using CommonLib;
using Lorsario.Zenvaro.Core;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// The web sites' login, ESUserConnRepo.GetInitConn: it hands the request to the server's LoginOnServer, whose
    /// licence check refuses it here; the refusal reaches the caller as the web sites read it.
    /// </summary>
    [Collection("ES database")]
    public class UserConnTests
    {
        private readonly EsDatabase db;

        public UserConnTests(EsDatabase db)
        {
            this.db = db;
        }

        [Fact]
        public void GetInitConnIsRefusedByTheLicenceCheck()
        {
            ESUser u = db.NewUser("Pw-12345");
            CESTypeConnApplyInfo a = new CESTypeConnApplyInfo();
            a.server = "127.0.0.1";
            a.port = 7777;
            a.db = EsDatabase.AppDb;
            a.loginName = u.Login;
            a.pwd = "Pw-12345";
            a.AppNo = CESEnum_AppNo.Service;
            a.loginType = CESEnum_LoginType.logESWeb;
            a.hostname = "tests";
            a.ipAddr = "127.0.0.1";
            CESTypeConnRet ret = new CESTypeConnRet();
            CESTypeConnState state = new CESTypeConnState();
            ESUserConnRepo repo = new ESUserConnRepo();

            Assert.False(repo.GetInitConn(a, ref ret, ref state));
            string serverVersion;
            cESDBWrapperRegClass check = new cESDBWrapperRegClass();
            check.RegVerLogin(db.ServerIniInfo, EsDatabase.AppDb, "", out serverVersion);
            Assert.True(repo.ErrDescription.Contains(check.errDescription), repo.ErrDescription);
            Assert.Equal(CESEnum_LoginErrResult.kLoginError, ret.loginErrResult);
            Assert.True(string.IsNullOrEmpty(state.loginInfo.sesId));
        }

        /// <summary>A login to a database that doesn't exist is refused with the core's message for it (its string
        /// table's text), which names the database.</summary>
        [Fact]
        public void GetInitConnToAMissingDatabaseNamesIt()
        {
            CESTypeConnApplyInfo a = new CESTypeConnApplyInfo();
            a.server = "127.0.0.1";
            a.port = 7777;
            a.db = "nodb";
            a.loginName = "admin";
            a.pwd = "x";
            a.AppNo = CESEnum_AppNo.Service;
            a.loginType = CESEnum_LoginType.logESWeb;
            a.hostname = "tests";
            a.ipAddr = "127.0.0.1";
            CESTypeConnRet ret = new CESTypeConnRet();
            CESTypeConnState state = new CESTypeConnState();
            ESUserConnRepo repo = new ESUserConnRepo();

            Assert.False(repo.GetInitConn(a, ref ret, ref state));
            Assert.Equal("数据库 [nodb] 不存在", repo.ErrDescription);
        }
    }
}
