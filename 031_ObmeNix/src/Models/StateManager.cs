/*
 * Keeps process-wide state for a web application. The static constructor loads a system-database
 * connection, the WeChat enterprise apps, the DingTalk corporations and the authorization settings
 * once. WeChat helpers, DingTalk helpers and WeChat official-account API callers are built lazily
 * and cached. Helper lookups go through the loaded app collections, so an app must be present
 * there before a helper can be requested. Entry forms are not kept in these fields but in each
 * user's session under the "Forms" key. The three lazy caches share one lock, while the loaded
 * collections are read without it.
 */
using System;
using System.Web;
using System.Data;
using System.Linq;
using System.Collections.Generic;
using BriroDor.Models;
using BriroDor.ValueObject;

namespace ObmeNix.Models
{
    /// <summary>
    /// 程序状态管理
    /// </summary>
    internal static class StateManager
    {
        /// <summary>
        /// Connection to the "ESSystem" database, replaced on each GetStaticConn call; the WeChat
        /// and DingTalk app collections are connected through it during start-up.
        /// </summary>
        private static CESTypeConnState m_oStaticConn;              //静态连接
        private static Dictionary<string, CESTypeConnState> m_hConns;

        private static Dictionary<string, MbForm> m_hForms;        //各个录入界面表单对象
        private static ESServerInfo m_oServerInfo;          //数据服务器配置
        public static Log log;                                              //日志对象
        /// <summary>
        /// One cached helper per corp ID plus secret, filled by GetWxHelper; the DingTalk
        /// dictionary below works the same way through GetDingHelper.
        /// </summary>
        private static Dictionary<string, IWxHelper> m_hWxHelpers;       // 微信助手 客户端密钥与企业号 索引
        private static Dictionary<string, IDingHelper> m_hDingHelpers;            // 钉钉助手 客户端密钥与企业号 索引
        private static WxApps m_oWxApps = new WxApps();             // 数据库中维护的企业号
        private static DingApps m_oDingApps = new DingApps();       // 数据库中维护的钉钉企业
        private static List<AuthInfo> m_listAuth;                   // 授权配置列表
        private static string m_sAppRoot;                           // 应用程序根路径
        // 微信公众号 (019's official-account cache and API callers)
        public static WxApiCaller wxApiCaller = new WxApiCaller();
        /// <summary>
        /// One API caller per official-account app ID, created on first request by GetWxApiCaller
        /// and reused afterwards.
        /// </summary>
        private static Dictionary<string, WxApiCaller> m_hWxApiCallers = new Dictionary<string, WxApiCaller>();
        /// <summary>
        /// Guards the check-then-add on the API-caller cache and both helper caches, so two
        /// concurrent requests do not both add the same key, which Dictionary.Add would reject with
        /// an exception.
        /// </summary>
        private static readonly object m_oCacheLock = new object();
        /// <summary>
        /// WxAppId----EsWxMp
        /// </summary>
        public static Dictionary<string, EsWxMp> m_hWxMps = new Dictionary<string, EsWxMp>();

        public static ESServerInfo ServerInfo { get { return m_oServerInfo; } set { m_oServerInfo = value; } }
        public static CESTypeConnState StaticConn { get { return m_oStaticConn; } }
        /// <summary>
        /// 企业号应用列表（从数据库读取，应用程序启动后，需要在外部添加）
        /// </summary>
        public static WxApps AllWxApps { get { return m_oWxApps; } }
        public static DingApps AllDingApps { get { return m_oDingApps; } }
        public static string AppRoot { get { return m_sAppRoot; } set { m_sAppRoot = value; } }
        public static List<AuthInfo> AuthList { get { return m_listAuth; } }
        /// <summary>
        /// Creates the containers and the log first and only then calls _Init, which fills them
        /// from the databases; an exception thrown here makes the whole type unusable for the rest
        /// of the process.
        /// </summary>
        static StateManager()
        {
            m_oStaticConn = new CESTypeConnState();
            m_hConns = new Dictionary<string, CESTypeConnState>();
            m_hForms = new Dictionary<string, MbForm>();
            m_oServerInfo = new ESServerInfo();
            // The path joins the application base directory, "iESLog" and the start-up day
            // formatted as yyyyMMdd, so all entries of one process go to the file named for the
            // day it started.
            log = new Log(AppDomain.CurrentDomain.BaseDirectory + @"iESLog" + System.DateTime.Now.ToString("yyyyMMdd") + ".txt");
            m_hWxHelpers = new Dictionary<string, IWxHelper>();
            m_hDingHelpers = new Dictionary<string, IDingHelper>();
            m_listAuth = new List<AuthInfo>();

            _Init();
        }
        private static void _writeErrLog(string ErrMsg)
        {
            log.log(DateTime.Now.ToString() + " " + ErrMsg);
        }
        /// <summary>
        /// Order matters: the system connection must exist before the WeChat and DingTalk app
        /// collections connect through it, and the official-account cache is loaded last, only when
        /// a host is configured.
        /// </summary>
        private static void _Init()
        {
            //微信企业号管理应用
            GetStaticConn();        // 连接 系统数据库 （获取企业应用配置信息用）
            m_oWxApps.Connect(m_oStaticConn);
            m_oWxApps.GetAll();     //取

            //授权配置
            AuthConfig authConfig = new AuthConfig();
            m_listAuth = authConfig.GetAll();

            //钉钉企业管理
            m_oDingApps.Connect(m_oStaticConn);     //** 用 系统数据库 连接取
            m_oDingApps.GetAll();

            //微信公众号 (the official accounts, when a host is set)
            if (string.IsNullOrEmpty(m_oServerInfo.Host)) return;
            // The shared database helper's connection string is set only when an encrypted
            // password is present, before GetAllWxMp reads the accounts.
            if (!string.IsNullOrEmpty(m_oServerInfo.DBUserPwdEncryped))
                BriroDor.Public.EsDbHelper.InitConnStr(m_oServerInfo.DBServer, m_oServerInfo.DBUser, m_oServerInfo.DBUserPwdEncryped);
            GetAllWxMp();
        }
        /// <summary>
        /// 从数据库加载EsWxMp对象的缓存
        /// </summary>
        private static void GetAllWxMp()
        {
            EsWxMpManager mgr = new EsWxMpManager();
            var oWxMps = mgr.GetAll();
            // A null result loads nothing and leaves the official-account cache as it was.
            if (oWxMps != null)
            {
                foreach (EsWxMp oMp in oWxMps)
                {
                    AddWxMp(oMp);
                }
            }
        }

        /// <summary>
        /// Removing first lets a repeated WxAppId replace the earlier account instead of making
        /// Dictionary.Add throw; a caller already built by GetWxApiCaller from the old entry stays
        /// cached and is still handed out.
        /// </summary>
        public static void AddWxMp(EsWxMp wxMp)
        {
            if (m_hWxMps.ContainsKey(wxMp.WxAppId))
            {
                m_hWxMps.Remove(wxMp.WxAppId);
            }
            m_hWxMps.Add(wxMp.WxAppId, wxMp);
        }

        /// <summary>
        /// Stores the selected caller in the shared static wxApiCaller field instead of returning
        /// it, so code must read wxApiCaller right after this call; an unknown app ID throws
        /// KeyNotFoundException from the lookup below, before the lock is taken.
        /// </summary>
        public static void GetWxApiCaller(string WxAppId)
        {
            EsWxMp oMp = m_hWxMps[WxAppId];
            lock (m_oCacheLock)
            {
                if (m_hWxApiCallers.ContainsKey(WxAppId))
                {
                    wxApiCaller = m_hWxApiCallers[WxAppId];
                    return;
                }
                // The new caller is built from the account's secret, token and AES key and then
                // cached, so later changes to the account do not reach it.
                WxApiCaller apiCaller = new WxApiCaller(WxAppId, oMp.WxAppSecret, oMp.Token, oMp.EncodingAESKey);
                m_hWxApiCallers.Add(WxAppId, apiCaller);
                wxApiCaller = apiCaller;
            }
        }
        /// <summary>
        /// 获取静态连接 
        /// </summary>
        public static void GetStaticConn()
        {
            // Server and port come from a freshly constructed ESServerInfo rather than from the
            // ServerInfo property, and the database name is the literal "ESSystem".
            ESServerInfo oServerInfo = new ESServerInfo();
            m_oStaticConn = DBHelper.GetConnBeforeLogin(oServerInfo.Server, oServerInfo.Port, "ESSystem", "");
        }

        #region 微信企业号 
        /// <summary>
        /// 应用在企业号中的AgentId
        /// </summary>
        /// <param name="appId"></param>
        /// <returns></returns>
        public static WxApps WxAppsInApp(int appId = 0)
        {
            // Zero means no filter and returns m_oWxApps unfiltered; any other value builds a new
            // collection of the apps with that AppId, keyed by AgentId.
            if (appId == 0) return m_oWxApps;
            IEnumerable<WxApp> apps = m_oWxApps.Where<WxApp>(x => x.AppId == appId);
            WxApps wxapps = new WxApps();
            foreach (WxApp app in apps)
            {
                wxapps.Add(app.AgentId, app);
            }
            return wxapps;
        }
        /// <summary>
        /// 获取微信助手
        /// </summary>
        /// <param name="db"></param>
        /// <returns></returns>
        public static IWxHelper GetWxHelper(string db, ref string errMsg)
        {
            // Maps a database name to an agent ID through the app collection, then defers to the
            // agent-ID overload, which reports an unconfigured agent through errMsg.
            int agentId = m_oWxApps.GetAgentId(db);
            return GetWxHelper(agentId, ref errMsg);
        }
        /// <summary>
        /// 获取微信助手
        /// </summary>
        /// <param name="agentId"></param>
        /// <returns></returns>
        public static IWxHelper GetWxHelper(int agentId, ref string errMsg)
        {
            // Missing configuration is reported by setting errMsg and returning null rather than
            // by throwing.
            if (!m_oWxApps.ContainsKey(agentId))
            {
                errMsg = string.Format("微信应用未配置：AgentId={0}", agentId);
                return null;
            }

            WxApp app = m_oWxApps[agentId];
            string corpId = app.CorpId;
            string secret = app.Secret, adminSecret = app.AdminSecret;

            string[] secrets = new string[] { secret, adminSecret };
            // The key is the corp ID followed by the secret, so agents sharing both share one
            // helper, initialised with the agent ID of whichever request came first.
            string helperKey = corpId + secret;
            lock (m_oCacheLock)
            {
                if (m_hWxHelpers.ContainsKey(helperKey)) return m_hWxHelpers[helperKey];

                WxHelper wxhelper = new WxHelper();
                // The helper gets two Init calls: one with the corp ID, both secrets and the agent
                // ID, and one with the token, AES key and corp ID.
                wxhelper.Init(corpId, secrets, agentId);
                wxhelper.Init(app.Token, app.EncodingAESKey, corpId);
                m_hWxHelpers.Add(helperKey, wxhelper);

                return wxhelper;
            }
        }
        #endregion

        #region 钉钉

        /// <summary>
        /// 应用在钉钉集团中的AgentId
        /// </summary>
        /// <param name="appId"></param>
        /// <returns></returns>
        public static DingApps DingAppsInApp(int appId = 0)
        {
            // Same filtering as WxAppsInApp, applied to the DingTalk corporations.
            if (appId == 0) return m_oDingApps;
            IEnumerable<DingApp> apps = m_oDingApps.Where<DingApp>(x => x.AppId == appId);
            DingApps wxapps = new DingApps();
            foreach (DingApp app in apps)
            {
                wxapps.Add(app.AgentId, app);
            }
            return wxapps;
        }
        /// <summary>
        /// 获取钉钉助手
        /// </summary>
        /// <param name="db"></param>
        /// <returns></returns>
        public static IDingHelper GetDingHelper(string db, ref string errMsg)
        {
            int agentId = m_oDingApps.GetAgentId(db);
            return GetDingHelper(agentId, ref errMsg);
        }
        /// <summary>
        /// 获取钉钉助手
        /// </summary>
        /// <param name="agentId"></param>
        /// <returns></returns>
        public static IDingHelper GetDingHelper(int agentId, ref string errMsg)
        {
            // As in GetWxHelper, an unconfigured agent yields null with errMsg set; otherwise one
            // helper per corp ID plus secret is built with the app key and cached.
            if (!m_oDingApps.ContainsKey(agentId))
            {
                errMsg = string.Format("钉钉应用未配置：AgentId={0}", agentId);
                return null;
            }

            DingApp app = m_oDingApps[agentId];
            string corpId = app.CorpId;
            string secret = app.Secret, appKey = app.AppKey;

            string helperKey = corpId + secret;
            lock (m_oCacheLock)
            {
                if (m_hDingHelpers.ContainsKey(helperKey)) return m_hDingHelpers[helperKey];

                DingHelper dingHelper = new DingHelper();
                dingHelper.Init(corpId, secret, agentId, appKey);
                m_hDingHelpers.Add(helperKey, dingHelper);

                return dingHelper;
            }
        }

        #endregion

        #region 表单 Session管理
        /// <summary>
        /// 添加录入表单------------如果使用redis或其他独立存储session 这里直接保存会话用
        /// </summary>
        /// <param name="fm"></param>
        /// <param name="ses"></param>
        public static void AddForm(MbForm fm, System.Web.SessionState.HttpSessionState ses)
        {
            try
            {
                // The session entry "Forms" holds this user's open forms keyed by kk; it is
                // created on first use, and its creation is logged with the session ID.
                Dictionary<string,MbForm> dicForms = (Dictionary<string, MbForm>)ses["Forms"];
                if (dicForms == null)
                {
                    ses["Forms"] = new Dictionary<string, MbForm>();
                    dicForms = (Dictionary<string, MbForm>)ses["Forms"];
                    _writeErrLog("StateManager 刷新一次 Session SessionID=" + ses.SessionID);
                }
                //3.0 直接设置为KK
                if (dicForms.ContainsKey(fm.MbFormProp.kk))
                {
                    // A form with the same kk replaces the earlier one, so each kk keeps only its
                    // latest form.
                    dicForms[fm.MbFormProp.kk] = fm;
                }
                else
                {
                    dicForms.Add(fm.MbFormProp.kk, fm);
                }
            }
            catch (Exception exx)
            {
                // Failures, such as an InvalidCastException when the session value has another
                // type, are only logged; the caller is not told that the form was not stored.
                _writeErrLog("StateManager.AddForm:" + exx.Message);
            }
        }
        /// <summary>
        /// 删除录入表单
        /// </summary>
        /// <param name="kk"></param>
        /// <param name="ses"></param>
        public static void RemoveForm(string kk, System.Web.SessionState.HttpSessionState ses)
        {
            try
            {
                Dictionary<string, MbForm> dicForms = (Dictionary<string, MbForm>)ses["Forms"];
                // With no "Forms" entry the dictionary is null and Remove throws; the catch below
                // logs it, so removal from a session without forms only writes a log line.
                dicForms.Remove(kk);
            }
            catch (Exception ex)
            {
                _writeErrLog("StateManager.RemoveForm:"+ex.Message);
            }
        }
        public static MbForm Forms(string kk, System.Web.SessionState.HttpSessionState ses)
        {
            try
            {
                Dictionary<string, MbForm> dicForms = (Dictionary<string, MbForm>)ses["Forms"];
                // Returns null for an unknown kk, and also, through the catch, when the session
                // has no forms dictionary.
                if (dicForms.ContainsKey(kk)) return dicForms[kk];
                else return null;
            }
            catch (Exception ex)
            {
                _writeErrLog("StateManager.Forms:"+ex.Message);
                return null;
            }
        }
        /// <summary>
        /// 删除Session中的表单（在退出登录时候执行。）
        /// </summary>
        /// <param name="ses"></param>
        public static void RemoveAllForms(System.Web.SessionState.HttpSessionState ses)
        {
            // The new dictionary is replaced by the session's own before use; clearing that one
            // empties the forms in place and keeps the entry in the session, so a later AddForm
            // reuses it.
            Dictionary<string, MbForm> dicForms = new Dictionary<string, MbForm>();
            try
            {
                dicForms = (Dictionary<string, MbForm>)ses["Forms"];
                dicForms.Clear();
            }
            catch (Exception ex)
            {
                _writeErrLog("StateManager.RemoveAllForms:" + ex.Message);
            }
        }
        #endregion
    }

    /// <summary>The WeChat user a test page asks about (019's copy of StateManager holds it).</summary>
    public class UserInfo
    {
        private string openId;

        [System.ComponentModel.DataAnnotations.Required(ErrorMessage = "Please enter the OpenId")]
        public string OpenId
        {
            get { return openId; }
            set { openId = value; }
        }
    }
}
