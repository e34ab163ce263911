/*
 * Signs a web client into a database-backed session over HTTP POST and reports each outcome as a
 * RetInfo response message. Login rejects cross-site posts and then hands off to ClientLogin.
 * ClientLogin reads the form fields and checks them, tests the configured connection and asks
 * ESUserConnRepo to open a session. It then connects a cESDBWrapperRegClass to read the feature
 * level and, when that level is high enough, stores the session state for later requests. GetIp
 * supplies the caller address, and AddLog writes the audit entry through the same connection
 * state.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;

namespace MiviBex.Web.Controllers.Api
{
    /// <summary>
    /// 用户登录/注销
    /// </summary>
    [Area("api")]
    public class AccountController : _ApiController
    {
        /// <summary>
        /// 登录
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage Login()
        {
            // Only this entry point checks for a cross-site post; a direct call to ClientLogin
            // skips the check.
            if (HttpHelper.IsCrossSitePost())
            {
                return new RetInfo(ErrCode.TokenInvalid).ToResMsg();
            }
            return ClientLogin();
        }

        /// <summary>
        ///  专门用户客户端登录
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public HttpResponseMessage ClientLogin()
        {
            // Form values come from the raw request, and ConvertHelper turns missing fields into
            // strings or booleans.
            HttpRequest r = GetRequest();
            string srv = ConfigHelper.GetValue("Server");
            string db = ConvertHelper.ToString(r["db"]);
            string loginName = ConvertHelper.ToString(r["loginName"]);
            string pwd = ConvertHelper.ToString(r["pwd"]);
            bool ldap = ConvertHelper.ToBoolean(r["ldap"]);
            string verCode = ConvertHelper.ToString(r["verCode"]);
            string strDbproduct = ConfigHelper.GetValue("DBProduct");
            // A missing DBProduct setting falls back to "0"; a non-numeric value would make the
            // int.Parse below throw.
            if (string.IsNullOrEmpty(strDbproduct))
            {
                strDbproduct = "0";
            }
            // Server, database and login name are checked in that order and the first blank one is
            // reported; an empty password is allowed through.
            if (string.IsNullOrWhiteSpace(srv))
            {
                return new RetInfo(ErrCode.LoginProblem, LangHelper.GetString("R65136")+ LangHelper.GetString("R65523")).ToResMsg();
            }

            if (string.IsNullOrWhiteSpace(db))
            {
                return new RetInfo(ErrCode.LoginProblem, LangHelper.GetString("R65139") + LangHelper.GetString("R65153") ).ToResMsg();
            }

            if (string.IsNullOrWhiteSpace(loginName))
            {
                return new RetInfo(ErrCode.LoginProblem, LangHelper.GetString("R65143") + LangHelper.GetString("R65153") ).ToResMsg();
            }

            // The test runs with only the DBMS type and empty connection arguments; any non-empty
            // error text is returned as-is with code -1.
            string errTest = ES_SesLogBLL.TestConnect((CLDBCommon.DBMSTypes)int.Parse(strDbproduct), "", 0, "", "", "");
            if (!string.IsNullOrWhiteSpace(errTest))
            {
                return new RetInfo(-1, errTest).ToResMsg();
            }

            ESUserConnRepo st = new ESUserConnRepo();
            CESTypeConnApplyInfo a = new CESTypeConnApplyInfo();
            CESTypeConnRet rt = new CESTypeConnRet();
            a.AppNo = CESEnum_AppNo.netBI;
            a.changePwd = false;
            a.db = db;
            a.errTimes = 0;
            a.hostname = r.UserHostName;
            // GetIp may overwrite a.hostname through the ref argument, so hostname is set first
            // and then possibly replaced.
            a.ipAddr = GetIp(ref a.hostname);
            a.loginAddtional = "";
            a.loginName = loginName;
            a.loginType = CESEnum_LoginType.net;
            a.mustUpgrade = false;
            a.newPwd = "";
            a.noAuthFromCmd = false;
            a.openId = "";
            a.port = ConfigHelper.GetInt32Value("Port");
            a.pwd = pwd;
            a.server = srv;
            a.uidMatchedByFp = 0;
            // The ldap flag picks the verify level: true gives 0 and false gives 1.
            a.userVerifyLevel = ldap ? 0 : 1;
            a.verCode = verCode;

            CESTypeConnState s = new CESTypeConnState();

            // GetInitConn fills both rt (the login result) and s (the connection state) that
            // everything below relies on.
            bool ret = st.GetInitConn(a, ref rt, ref s);

            string err = st.ErrDescription;
            s.isWeb = true;
            if (!ret)
            {
                var rer = rt.loginErrResult;
                // These login results are returned by their numeric enum value, for example "5" if
                // the value is 5, not as text.
                if (rer == CESEnum_LoginErrResult.exceedLimit || rer == CESEnum_LoginErrResult.notBindPhone || rer == CESEnum_LoginErrResult.notInAllowTime)
                {
                    return new RetInfo(ErrCode.RecordPowerLimit, ((int)rer).ToString()).ToResMsg();
                }
                if (rer == CESEnum_LoginErrResult.errPhoneMacthed || rer == CESEnum_LoginErrResult.notSetEmail || rer == CESEnum_LoginErrResult.verCodeNotEqual)
                {
                    return new RetInfo(ErrCode.RecordPowerLimit, ((int)rer).ToString()).ToResMsg();
                }
                if (rer == CESEnum_LoginErrResult.errorIpAddr)
                {
                    return new RetInfo(ErrCode.RecordPowerLimit, ((int)rer).ToString()).ToResMsg();
                }
                // The err text and ErrNumber are checked only after no loginErrResult case above
                // has matched.
                if (err == "error17(-1)")
                {
                    return new RetInfo(ErrCode.RecordPowerLimit, LangHelper.GetString("R24608").Replace("（24608）","")).ToResMsg();
                }
                else
                {
                    if(st.ErrNumber == 24607)
                    {
                        return new RetInfo(ErrCode.RecordPowerLimit, st.ErrDescription).ToResMsg();
                    }
                }

                // An expired password wins over the exceedLimitWithPwdErr check that follows.
                if (rt.pwdExpired)
                {
                    return new RetInfo(ErrCode.RecordPowerLimit, LangHelper.GetString("R65560")).ToResMsg();
                }
                else if (rt.loginErrResult == CESEnum_LoginErrResult.exceedLimitWithPwdErr)
                {
                    // A failed connect here returns the wrapper's own error text, while a
                    // successful one falls through to the generic error below.
                    var cf = new CoESDBWrapperLib_x64.cESDBWrapperRegClass();
                    if (!cf.Connect(s.server, s.port, s.getProxyInfo(), s.db, s.token, (int)s.dbmsType, (int)s.dbDriverType, s.isLocal, 1, System.Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower()))
                    {
                        return new RetInfo(ErrCode.RecordPowerLimit, cf.errDescription).ToResMsg();
                    }
                }
                // Any error text containing "18456" is returned with code -1, and all other text
                // with RecordPowerLimit.
                return new RetInfo(err.Contains("18456") ? -1 : (int)ErrCode.RecordPowerLimit, err).ToResMsg();
            }
            int feature = 0; 
            int edition = 0;
            int mainJlh = 0;
            var reg = new CoESDBWrapperLib_x64.cESDBWrapperRegClass();
            // Of the three out values, only feature is read after this call.
            if (!reg.Connect(s.server, s.port, s.db, s.token, (int)s.dbmsType, (int)s.dbDriverType, s.isLocal, 1, s.loginInfo.sesId, s.clientInfo.version, out feature, out edition, out mainJlh))
            {
                return new RetInfo(ErrCode.ConnectServerFail, EnumExtensions.GetDescription(ErrCode.ConnectServerFail)).ToResMsg();
            }
            // A feature level below 6 ends with VersionError; at 6 or above the session is stored
            // and logged.
            if (feature >= 6)
            {
                    string errInfo = "";
                    s.loginInfo.feature = feature;
                    s.loginInfo.loginType = CESEnum_LoginType.net;
                    s.loginInfo.appNo = 6;
                    // The session record is looked up only after the feature, login type and app
                    // number have been stamped onto s.loginInfo.
                    ES_SesLogModel ssssss = ES_SesLogBLL.GetBySesId(s, ref errInfo);
                    if (ssssss == null)
                    {
                        return new RetInfo(ErrCode.WebSessionErr, !string.IsNullOrWhiteSpace(errInfo) ? errInfo : EnumExtensions.GetDescription(ErrCode.WebSessionErr)).ToResMsg();

                    }
                    HttpContext context = GetHttpContext();
                    #region  保存当前用户信息
                    string tempPath = context.ServerMapPath("~/UpFiles/Temp/");
                    if (!System.IO.Directory.Exists(tempPath))
                    {
                        FileHelper.CreateDirectory(tempPath);
                    }
                    // The user record is saved as encrypted JSON in a per-session file named
                    // "user_" plus the web session id, and the directory is created on first use.
                    FileHelper.UpdateFile(tempPath + "user_" + context.Session.GetSessionID(), EncryptHelper.EncryptMessage(ssssss.ToJson()));
                    #endregion
                    #region 获取超时时间
                    ESSysSettingRepo sysRp = new ESSysSettingRepo();
                    sysRp.Connect(s, "", "");
                    sysRp.GetTimeOut();
                    // The connection state is cached under "BIConnState_" plus the session id, so
                    // later lookups must build the same key.
                    PelleLio.Set("BIConnState_" + s.loginInfo.sesId, s);
                    #endregion
                // The audit entry reuses s, so it goes through the connection that was just
                // opened.
                AddLog(s, LangHelper.GetString("55525") + "-" + LangHelper.GetString("R65134"), LangHelper.GetString("R65134") + ", " + s.loginInfo.sesId);
                return true.ToResMsg();
            }
            return new RetInfo(ErrCode.VersionError, EnumExtensions.GetDescription(ErrCode.VersionError)).ToResMsg();
        }

        /// <summary>
        /// 获取客户端Ip
        /// </summary>
        public string GetIp(ref string hostName)
        {
            // Only the IPv4 and IPv6 loopback addresses are replaced; any other address is
            // returned unchanged.
            string ip = GetRequest().UserHostAddress;
            if (ip == "127.0.0.1" || ip == "::1")
            {
                hostName = Environment.MachineName;
                ip = string.Join("|", Dns.GetHostEntry(Environment.MachineName)
                  .AddressList.Where(t => !t.IsIPv6LinkLocal)
                  .Select(t => t.ToString())
                  .ToArray());
            }
            return ip;
        }

        public void AddLog(CESTypeConnState st, string funcName, string desc)
        {
            // Each entry is recorded as an insertRecord log for the netBI app, and the repository
            // connects with the caller's state before adding it.
            ESLogItem log = new ESLogItem(funcName, desc, CESEnum_AppNo.netBI, CESEnum_LogType.insertRecord);
            ESLogRepo rp = new ESLogRepo();
            rp.Connect(st, "", "");
            rp.Add(log);
        }
    }
}
