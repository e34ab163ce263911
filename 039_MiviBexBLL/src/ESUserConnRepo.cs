using System;
using System.IO;
using CLDBCommon;
using CommonLib;
using ES_Pub_Functions;
using Newtonsoft.Json;

namespace MiviBex.BLL
{
    /// <summary>
    /// The client side of the ES login for the BI site: the connection to the application database
    /// named in the login form, and the login on the ES server (ESUserConnSvr1Repo.LoginOnServer,
    /// which also checks the licence), whose session comes back in the connection state.
    /// </summary>
    public class ESUserConnRepo : ESUserConnSvr1Repo
    {
        public bool GetInitConn(CESTypeConnApplyInfo a, ref CESTypeConnRet rt, ref CESTypeConnState s)
        {
            // server.ini stands beside the assemblies: in a web site's bin.
            string bin = AppDomain.CurrentDomain.RelativeSearchPath ?? AppDomain.CurrentDomain.BaseDirectory;
            s = DBHelper.GetConnBeforeLogin(a.server, a.port, a.db, Path.Combine(bin, "server.ini"));
            string serverIniInfo = string.Join("||~||", s.dbServer, s.dbPort, (int)s.dbmsType, s.uid, s.pwd, "ESSystem", s.dbServer, (int)s.dbDriverType);
            string sesId, sesInfo, delSessions;
            bool ok = LoginOnServer(JsonConvert.SerializeObject(a), a.ipAddr, a.hostname, serverIniInfo, out sesId, out sesInfo, out delSessions);
            if (string.IsNullOrEmpty(sesInfo)) return ok;
            var info = JsonConvert.DeserializeObject<CESTypeSessionInfo>(sesInfo);
            rt.pwdExpired = info.pwdExpired;
            rt.useOTPAuth = info.useOTPAuth;
            rt.otpTokenId = info.otpTokenId;
            rt.loginErrResult = info.loginErrResult;
            rt.pwdErrTimes = info.pwdErrTimes;
            if (ok)
            {
                s.loginInfo.sesId = sesId;
                s.loginInfo.userId = info.userId;
                s.loginInfo.userLogin = info.userLogin;
                s.loginInfo.userName = info.userName;
            }
            return ok;
        }
    }
}
