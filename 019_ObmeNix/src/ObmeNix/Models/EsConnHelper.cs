/*
 * Logs a web session into the ES server and ties the resulting server session to the ASP.NET
 * session. Login builds a connection request from the HTTP request and gets the connection state.
 * It rejects clients whose feature level is below 4, ends any earlier server session stored under
 * the "sp" session key, stores the new one there and passes the state to EsWebCore.AfterLogin.
 * LoginWithWxUser is a fixed-credential entry into Login, and failures are recorded in the static
 * m_err rather than thrown.
 */
using ObmeNix;
using BriroDor.Public;
using System;
using System.Net;
using System.Web;
using System.Web.SessionState;
using ESWeb10;
using ObmeNix.Resource; 

namespace ObmeNix.Models
{
    internal static class EsConnHelper
    {
        /// <summary>
        /// One instance is shared by every caller in the process and each failing call overwrites
        /// it, so read it right after a false return.
        /// </summary>
        public static CESError m_err = new CESError();

        /// <summary>
        /// Takes server and port from StateManager.ServerInfo and the password from
        /// EsDbHelper.GetWxUser for the given database. It logs in with a fixed login name, verify
        /// level 1 and NORMAL_WEB, which makes loginFromApp false.
        /// </summary>
        public static Boolean LoginWithWxUser(HttpContext httpContext, String db, String openId)
        {
            ESServerInfo srvInfo = StateManager.ServerInfo;
            var dbUser = BriroDor.Public.EsDbHelper.GetWxUser(db);
            Boolean expired = false;
            CESEnum_LoginErrResult loginErrResult = default(CESEnum_LoginErrResult);
            CESEnum_LoginType loginType = CESEnum_LoginType.NORMAL_WEB;

            return EsConnHelper.Login( httpContext, srvInfo.Server, srvInfo.Port, db, "wxTest", dbUser, ref expired, ref loginErrResult, loginType, openId, 1, 0, "", "", 0);
        }

        /// <summary>
        /// Returns true only after AfterLogin has run; on false, m_err holds the reason, and an
        /// exception inside the body is caught, logged and turned into false.
        /// </summary>
        public static Boolean Login(HttpContext httpContext, String server, int port, String db, String uid, String pwd,
                 ref Boolean bExpired, ref CESEnum_LoginErrResult loginErrResult, CESEnum_LoginType loginType, String openId,
                 Int16 verifyLevel = 0, int wxagentId = 0, String appServer = "", String verCode = "", int dingagentId = 0)
        {
            try
            {
                ESUserConnRepo userCon = new ESUserConnRepo();
                CESTypeConnApplyInfo connApplyInfo = new CESTypeConnApplyInfo();
                connApplyInfo.AppNo = CESEnum_AppNo.ESWEB_GUOMI;          // 产品编码,这个必须设置，需要登陆审批
                connApplyInfo.changePwd = false;            // 修改密码
                connApplyInfo.db = db;           // 账套号：必须指定
                connApplyInfo.errTimes = 0;                 // 密码错误次数
                connApplyInfo.hostname = httpContext.Request.UserHostName; // 主机名:必须指定
                // GetIp may replace a loopback address with this machine's addresses and then also
                // overwrites the hostname set on the line above, so this order matters.
                connApplyInfo.ipAddr = GetIp(httpContext.Request.UserHostAddress, ref connApplyInfo.hostname);    // IP地址:主机名或IP必须指定其一
                connApplyInfo.loginAddtional = "";
                connApplyInfo.loginName = uid; //	登陆用户:必须指定  
                connApplyInfo.loginType = loginType; // 登陆方式:必须指定                  
                connApplyInfo.mustUpgrade = false;          // 强制升级
                connApplyInfo.newPwd = "";                  // 新密码
                connApplyInfo.noAuthFromCmd = false;
                connApplyInfo.openId = openId;                 // openid 
                connApplyInfo.port = port;              // 端口号
                connApplyInfo.pwd = pwd;   //  密码
                connApplyInfo.server = server;               // 主机号：必须指定
                connApplyInfo.uidMatchedByFp = 0;           // 指纹匹配到的用户编号
                connApplyInfo.userVerifyLevel = verifyLevel;     // 验证级别
                connApplyInfo.verCode = verCode;               // 验证码
                CESTypeConnRet connRet = new CESTypeConnRet();
                CESTypeConnState connState = new CESTypeConnState();
                Boolean bSts = userCon.GetInitConn(connApplyInfo, ref connRet, ref connState);
                if (!bSts)
                {
                    m_err.SetError(userCon.ErrNumber, userCon.ErrDescription,"");
                    return false;
                }

                connState.isWeb = true;
                    
                // getLoginOtherInfo sets LoginInfo.feature from the client version; the same value
                // is later copied into connstruct.feature.
                LoginInfo.getLoginOtherInfo(ref connState, connState.clientInfo.version, ref LoginInfo.feature);
                if (LoginInfo.feature < 4)
                {
                    //不支持这么低的版本
                    EsConnHelper.Logout(httpContext.Session);
                    m_err.SetError(-1, ResourceControl.LoadResString(ResID.TipException_NotSupportedFunc, "100005"));
                    return false;
                }

                String sesId = "";
                // If this ASP.NET session already holds a server session id, that session is
                // terminated before the new id is stored; a failed termination is only logged and
                // login continues.
                if (httpContext.Session["sp"] != null)
                {
                    sesId = httpContext.Session["sp"].ToString();
                    //释放原来的会话
                    ESSessionRepo rpSession = new ESSessionRepo();
                    rpSession.Connect( connState );
                    if(!rpSession.Terminate(sesId, ""))
                    {
                        //日志记录
                        StateManager.log.log(String.Format(( "释放原会话报错：{0}"),rpSession.ErrDescription));
                    }
                }
                //写进session
                httpContext.Session["sp"] = connState.loginInfo.sesId;
                connState.clientInfo.dingAgentId = dingagentId;
                connState.clientInfo.wxAgentId = wxagentId;
                // Example: both agent ids 0 with a login type other than NORMAL_WEB gives true; a
                // nonzero wxagentId or dingagentId, or NORMAL_WEB, gives false.
                connState.clientInfo.loginFromApp = (wxagentId == 0 && dingagentId == 0 && loginType != CESEnum_LoginType.NORMAL_WEB);
                connState.clientInfo.appServer = appServer;
                connState.loginInfo.loginType = loginType;
                connState.loginInfo.openId = openId;

                ESWeb10.ESWeb10.connInfo connstruct = new ESWeb10.ESWeb10.connInfo();
                connstruct.loginType = loginType;
                connstruct.m_stateForEsCore3 = connState;
                connstruct.clnVersion = connState.clientInfo.version;
                connstruct.feature = LoginInfo.feature; 
                // AfterLogin receives the ASP.NET session and the application's physical root path
                // from MapPath("~").
                ESWeb10.ESWeb10.EsWebCore.AfterLogin(ref connstruct,true,httpContext.Session, httpContext.Server.MapPath("~"));

                return true;
            }
            catch (Exception ex)
            {
                m_err.SetError(ex, -1, CESEnum_ErrType.CESBrain); 
                StateManager.log.log("用户登录中出现非预期的错误：" + m_err.ErrDescription );
                return false;
            }
        }

        /// <summary>
        /// Delegates to EsWebCore.logout for the session and always returns true.
        /// </summary>
        public static Boolean Logout(HttpSessionState session)
        {
            ESWeb10.ESWeb10.EsWebCore.logout(session);
            return true;
        }

        private static String GetIp(String sIps, ref String hostName)
        {
            if (sIps == "127.0.0.1" || sIps == "::1")
            {
                sIps = "";
                System.Net.IPHostEntry IpEntry = System.Net.Dns.GetHostEntry(Environment.MachineName);

                hostName = Environment.MachineName;
                for (int i = 0; i <= IpEntry.AddressList.Length - 1; i++)
                {
                    if (IpEntry.AddressList[i].IsIPv6LinkLocal == false)
                    {
                        sIps = sIps + "," + IpEntry.AddressList[i].ToString();
                    }
                }
                // Drops the leading comma added before the first address.
                sIps = sIps.Substring(1);
            }
            return sIps;
        }
    }
}
