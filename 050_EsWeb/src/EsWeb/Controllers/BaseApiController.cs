using System.Web.Mvc;

namespace EsWeb.Controllers
{
    public partial class BaseApiController
    {
        /// <summary>The agent ids that stand for the WeChat official account and mini program (as WxHelper and ObmeNix's base name them).</summary>
        protected const int cstMpAgentId = 9999999, cstMiniAgentId = 9999998;

        /// <summary>
        /// The mobile sites' login (MbLogin, M, the form links and the WeChat/DingTalk/Feishu links): the web login
        /// (_ESWebLogin) at verifyLevel (2: the link has already identified the user), then the session is marked
        /// with the login type and the agent or app it came from. user and jwtToken: the session's user and its
        /// token; bExpired and loginErr: why the login was refused.
        /// </summary>
        protected bool LoginFromMobile(ref string jwtToken, ref ESUser user, string server, int port, string db, string uid, string pwd,
            ref bool bExpired, ref CESEnum_LoginErrResult loginErr, CESEnum_LoginType loginType, short verifyLevel = 0,
            int wxAgentId = 0, string appServer = "", string verCode = "", long dingAgentId = 0, string openId = "",
            string wxMpAppId = "", string fsAppId = "")
        {
            ApiResult ret = _ESWebLogin(uid, pwd, db, verifyLevel, verCode);
            if (ret.ret != 0)
            {
                int err;
                bExpired = ret.ret == -3;
                loginErr = bExpired ? CESEnum_LoginErrResult.kLoginPwdExpired
                    : int.TryParse(ret.msg, out err) ? (CESEnum_LoginErrResult)err : CESEnum_LoginErrResult.kLoginError;
                if (m_err.ErrNumber == 0) m_err.SetError(ret.ret, ret.msg, "", CESEnum_ErrType.Customed);
                return false;
            }
            thisConn.m_stateForEsCore3.loginInfo.loginType = loginType;
            thisConn.m_stateForEsCore3.loginInfo.openId = openId;
            thisConn.m_stateForEsCore3.clientInfo.wxAgentId = wxAgentId;
            thisConn.m_stateForEsCore3.clientInfo.dingAgentId = dingAgentId;
            thisConn.m_stateForEsCore3.clientInfo.appServer = appServer;
            thisConn.m_stateForEsCore3.clientInfo.wxMpAppId = wxMpAppId;
            thisConn.m_stateForEsCore3.clientInfo.fsAppId = fsAppId;
            thisConn.m_stateForEsCore3.clientInfo.loginFromApp = wxAgentId == 0 && dingAgentId == 0;
            SaveConn2Session();
            var repo = new ESUserRepo();
            repo.Connect(st);
            user = repo.GetOne(st.loginInfo.userId);
            jwtToken = MakeJWT();
            return true;
        }

        /// <summary>The Feishu link's check: the session is still logged in, from the app fsAppId; jwt gets its token.</summary>
        protected bool _CheckSessionVallid(ref string jwt, string fsAppId)
        {
            if (!IsLogin || st.clientInfo.fsAppId != fsAppId) return false;
            jwt = MakeJWT();
            return true;
        }
    
        /// <summary>
        /// Remembers in the browser's cookies the application server the mobile site was opened from (the current one
        /// marked 2, the others 0; none when the request names none) and puts db first in the list of databases logged into.
        /// </summary>
        protected void SaveAppServerToCookie(string appServer, string db = "")
        {
            if (!string.IsNullOrEmpty(appServer))
            {
                if (!appServer.EndsWith("/")) appServer += "/";
                var servers = (WebUtility.GetAppServerCookie(this) ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
                    .Select(x => x.Split('|')[0]).Where(x => !x.Equals(appServer, StringComparison.OrdinalIgnoreCase)).Select(x => x + "|0").ToList();
                servers.Add(appServer + (servers.Count == 0 ? "|0" : "|2"));
                WebUtility.SetAppServerCookie(this, string.Join(",", servers));
            }
            if (string.IsNullOrEmpty(db)) return;
            var dbs = (WebUtility.GetDbCookie(this) ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
                .Where(x => !x.Equals(db, StringComparison.OrdinalIgnoreCase));
            WebUtility.SetDbCookie(this, string.Join(",", new[] { db }.Concat(dbs)));
        }
    
        /// <summary>A picture of the settings (a file on the server) served from the site's chart/static folder as name; its URL.</summary>
        protected string CopyToStaticFolder(string file, string name)
        {
            if (!System.IO.File.Exists(file)) return file;
            var target = Util.GetChartPath(Path.Combine("static", name));
            if (!System.IO.File.Exists(target) || System.IO.File.GetLastWriteTime(target) < System.IO.File.GetLastWriteTime(file))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                System.IO.File.Copy(file, target, true);
            }
            return Util.MakeRelative(target);
        }
    }
}
