/*
 * Keeps process-wide state for the web app in one static class: a server connection, the WeChat,
 * DingTalk and Feishu app lists loaded through it, WeChat official-account records, and a map from
 * web API app keys to database names. The static constructor runs _Init, which builds the
 * connection first because every later load connects through it, and then clears the temp work
 * folder. Per-platform helper objects are built on first request and cached in dictionaries keyed
 * by an app id joined with its secret, all guarded by one lock. Form state is kept in the session,
 * and the form methods here only read and write the session's dictionary. A user-agent parser
 * sorts clients into login types.
 */
using System;
using System.IO;
using System.Web;
using System.Collections.Generic;
using System.Linq;
using System.Web.SessionState;
using CLDBCommon;
using ESCore;
using EsWeb.Models;
using EsWeb.Utility;

namespace EsWeb.Models
{
    /// <summary>
    /// 定义静态类, 诸如服务器地址, 端口, 数据连接... 
    /// </summary>
    static class StateManager
    {
        /// <summary>
        /// Connection shared by every loader in this class and replaced by GetStaticConn;
        /// GetStaticConn treats an assigned value of zero as nothing to close.
        /// </summary>
        static private CESTypeConnState m_oStaticConn = default(CESTypeConnState);

        static private Dictionary<string, CESTypeConnState> m_hConns = new Dictionary<string, CESTypeConnState>();
        static private Dictionary<string, MbForm> m_hForms = new Dictionary<string, MbForm>();

        static private ESServerInfo m_oServerInfo = new ESServerInfo();

        public static ESServerInfo ServerInfo
        {
            get { return StateManager.m_oServerInfo; }
            set { StateManager.m_oServerInfo = value; }
        }

        public static CESTypeConnState StaticConn
        {
            get { return StateManager.m_oStaticConn; }
        }

        /// <summary>
        /// Shared logger; every error caught in this class ends up here through _writeErrLog or a
        /// direct call, and none is rethrown.
        /// </summary>
        public static Log log = new Log();                 //日志
         
        /// <summary>
        /// WeChat enterprise helpers keyed by corp id plus secret, so agents that share a corp and
        /// secret share one helper.
        /// </summary>
        static private Dictionary<string,IWxHelper> m_hWxHelpers = new Dictionary<string,IWxHelper>();
        /// <summary>
        /// One lock guards all five helper caches; the check and the Add happen inside it, so two
        /// concurrent first requests cannot both Add the same key, which would throw on the
        /// duplicate.
        /// </summary>
        static private readonly object m_oHelperLock = new object();
        /// <summary>
        /// This instance is never reassigned, so references returned by AllWxApps or WxAppsInApp(0)
        /// stay the live list across reloads.
        /// </summary>
        static private WxApps m_oWxApps = new WxApps();

        //微信应用列表
        public static WxApps AllWxApps
        {
            get { return m_oWxApps; }
        }

        //启动时微信应用列表和钉钉应用列表是否加载完成
        public static bool AppsReady = false;

        /// <summary>
        /// DingTalk helpers, keyed by corp id plus secret like the WeChat cache.
        /// </summary>
        static private Dictionary<string, IDingHelper> m_hDingHelpers = new Dictionary<string, IDingHelper>();
        static private DingApps m_oDingApps = new DingApps();

        //钉钉应用列表
        public static DingApps AllDingApps
        {
            get { return m_oDingApps; }
        }


        /// <summary>
        /// Feishu helpers, keyed by Feishu app id plus app secret.
        /// </summary>
        static private Dictionary<string, IFsHelper> m_hFsHelpers = new Dictionary<string, IFsHelper>();
        static private FsApps m_oFsApps = new FsApps();

        //飞书应用列表
        public static FsApps AllFsApps
        {
            get { return m_oFsApps; }
        }
        /// //////////////////////////////////////////////////////////////////////////////////////////////////

        /// 微信公众号
        static private Dictionary<string, WxApiCaller> m_hWxMpCallers = new Dictionary<string, WxApiCaller>();
        static private Dictionary<string, WxHelper> m_hWxMpHelpers = new Dictionary<string, WxHelper>();
        /// <summary>
        /// Official-account records keyed by WxAccount; LoadWxMps adds or overwrites entries but
        /// never removes any.
        /// </summary>
        static private Dictionary<string, WxMp> m_hWxMps = new Dictionary<string, WxMp>();

        /// //////////////////////////////////////////////////////////////////////////////////////////////////

        public static Dictionary<string, string> m_hWebApiAppKeys= new Dictionary<string, string>();

        /// //////////////////////////////////////////////////////////////////////////////////////////////////

        static private string m_sWxAppRoot = "";
        /// <summary>
        /// Lets callers test for a configured root before reading WxAppRoot, whose getter throws
        /// when it is empty.
        /// </summary>
        public static bool WxAppRootSet
        {
            get
            {
                return !string.IsNullOrEmpty(m_sWxAppRoot);
            }
        }
        public static string WxAppRoot
        {
            get
            {
                if (string.IsNullOrEmpty(m_sWxAppRoot))
                {
                    throw new Exception("缺少初始化设置,请管理员先在设置页面设置 '本网站的域名或者外网IP地址'. ");
                }
                return m_sWxAppRoot;
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    return;
                }
                m_sWxAppRoot = value;
                if (!m_sWxAppRoot.EndsWith("/"))
                {
                    m_sWxAppRoot = m_sWxAppRoot + "/";
                }
                if (!m_sWxAppRoot.ToLower().StartsWith("http"))
                {
                    m_sWxAppRoot = "http://" + m_sWxAppRoot;
                }
            }
        }


        #region 手机端一体化客户端

        /// <summary>
        /// Replaced by _Init with the result of AuthConfig.GetAll, so AuthList hands out whichever
        /// list the latest load produced.
        /// </summary>
        static List<AuthInfo> m_listAuth = new List<AuthInfo>();

        public static List<AuthInfo> AuthList
        {
            get { return m_listAuth; }
        }
        #endregion 手机端一体化客户端
        /// <summary>
        /// The catch keeps an exception from escaping the type initializer; otherwise every later
        /// use of StateManager would throw TypeInitializationException. _Init runs first because
        /// _clearTempFile reads the work directory from the connection that _Init sets up.
        /// </summary>
        static StateManager()
        {
            try
            {
                _Init();
                _clearTempFile();
            }
            catch (Exception Ex)
            {
                _writeErrLog(Ex.Message);
            }

        }

        /// <summary>
        /// Folder that _clearTempFile keeps when it empties the work directory and recreates if it
        /// is missing.
        /// </summary>
        internal static string GetStaticFolder()
        {
            return Util.GetChartPath("static");
        }

        /// <summary>
        /// Empties the connection's work directory but keeps subfolders ending in "\static" and
        /// files ending in "web.config", then makes sure the static folder exists. Any exception
        /// stops the remaining steps and is only logged.
        /// </summary>
        static void _clearTempFile()
        {
            //删除临时demo文件夹中文件
            try
            {
                string tempFolder = m_oStaticConn.loginInfo.workDir;
                if (Directory.Exists(tempFolder))
                {
                    StateManager.log.log("clear chart folder " + tempFolder);
                    string dir;
                    var dirs = Directory.GetDirectories(tempFolder);
                    foreach (var item in dirs)
                    {
                        dir = item;
                        // Ordinal and backslash-based, so a folder named "Static" or a path using
                        // forward slashes does not match and is deleted.
                        if (!dir.EndsWith(@"\static", StringComparison.Ordinal))
                        {
                            Directory.Delete(dir, true);
                        }
                    }
                    var files = Directory.GetFiles(tempFolder);
                    string file;
                    foreach (var item in files)
                    {
                        file = item;
                        if (!file.EndsWith("web.config", StringComparison.Ordinal))
                        {
                            File.Delete(file);
                        }
                    }
                }

                //createFolder  static
                tempFolder = GetStaticFolder();

                if (!Directory.Exists(tempFolder))
                {
                    Directory.CreateDirectory(tempFolder);
                }
            }
            catch (Exception e)
            {
                _writeErrLog(e.Message);
            }
        }

        static void _writeErrLog(string ErrMsg)
        {
            log.log(ErrMsg);
        }

        /// <summary>
        /// 初始化Static连接
        /// </summary>
        static void _Init()
        {
            // Order matters: the connection comes first because each list connects through it, and
            // AppsReady is set only after the WeChat, auth, DingTalk and Feishu loads succeed. An
            // exception at any step skips every later step, including AppsReady, and is only
            // logged. Reload calls this again, which replaces the connection and refills the same
            // list objects.
            try
            {
                //初始化StaticConn
                StateManager.GetStaticConn();

                //初始化
                m_oWxApps.Connect(m_oStaticConn);
                m_oWxApps.GetAll(0);


                AuthConfig oConfig = new AuthConfig();
                m_listAuth = oConfig.GetAll();

                m_oDingApps.Connect(m_oStaticConn);
                m_oDingApps.GetAll(0);

                m_oFsApps.Connect(m_oStaticConn);
                m_oFsApps.GetAll(0);

                AppsReady = true;

                LoadWxMps();
                LoadWebApiAppKeys();
            }
            catch (Exception Ex)
            {
                _writeErrLog(Ex.Message);
                return;
            }
        }

        /// <summary>
        /// 从ESSystem加载WebApiSetting
        /// </summary>
        public static void LoadWebApiAppKeys()
        {
            try
            {
                // A new dictionary is filled and then replaces the old one instead of clearing it. A caller that
                // already holds the old instance keeps seeing the old keys.
                var hAppKeys = new Dictionary<string, string>();

                // The same connection info is pointed first at "ESSystem" to list the applications
                // and then at each application's own database in turn.
                var oApps = new ESApplicationRepo();
                var info = m_oStaticConn;
                info.db = "ESSystem";
                oApps.Connect(info);

                var apps = oApps.GetAll();
                // On a failed listing the old key map stays in place and only the error is logged.
                if (apps == null)
                {
                    _writeErrLog("Error in LoadWebApiAppKeys Get Apps:" + oApps.ErrDescription);
                    return;
                }

                var oSettings = new ESWebApiSettingRepo();
                ESWebApiSettings settings;
                string appKey = "";
                foreach (var app in apps)
                {
                    // A failure in one application's database is logged and skipped, so keys from
                    // the other applications still load.
                    try
                    {
                        info.db = app.Db;
                        oSettings.Connect(info);
                        settings = oSettings.GetList(true);
                        foreach (var oSetting in settings)
                        {
                            appKey = oSetting.AppKey;
                            // The first application that declares a key wins: if databases A and B
                            // both list key "k", in that order, "k" maps to A.
                            if (!string.IsNullOrEmpty(appKey) && !hAppKeys.ContainsKey(appKey))
                            {
                                hAppKeys.Add(appKey, app.Db);
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        _writeErrLog("Error in LoadWebApiAppKeys Get AppKey:" + e.Message);
                        continue;
                    }

                }
                // The swap is a single reference assignment, so readers see either the whole old
                // map or the whole new one.
                m_hWebApiAppKeys = hAppKeys;

            }
            catch (Exception Ex)
            {
                _writeErrLog(Ex.Message);
                return;
            }
        }


        /// <summary>
        /// Returns "" for an empty key or an unknown one. An unknown key first triggers a full
        /// LoadWebApiAppKeys, which queries every application's database, so each lookup of a key
        /// that stays unknown repeats that whole scan.
        /// </summary>
        public static string GetWebApiDB(string appKey)
        {
            if(string.IsNullOrEmpty(appKey))
            {
                return "";
            }
            if(!m_hWebApiAppKeys.ContainsKey(appKey))
            {
                //重新加载
                LoadWebApiAppKeys();
            }
            string db;
            if(!m_hWebApiAppKeys.TryGetValue(appKey, out db))
            {
                return "";
            }
            return db;
            
        }



        ///////////////////////////////////////////
        /// 微信公众号

        public static void LoadWxMps()
        {
            // Has no catch of its own, so a repository failure propagates to the caller; in _Init
            // that catch also skips LoadWebApiAppKeys.
            var oRepo = new WxMpRepository(m_oStaticConn);
            var wxMps = oRepo.GetAll(-1);
            foreach (var item in wxMps)
            {
                if (!m_hWxMps.ContainsKey(item.WxAccount))
                {
                    m_hWxMps.Add(item.WxAccount, item);
                }
                else
                {
                    m_hWxMps[item.WxAccount] = item;
                }
            }
        }

        /// <summary>
        /// Returns null for an unknown account; a null account makes the dictionary lookup throw
        /// ArgumentNullException.
        /// </summary>
        public static WxMp GetWxMp(string wxAccount)
        {
            if (!m_hWxMps.ContainsKey(wxAccount))
            {
                return null;
            }
            return m_hWxMps[wxAccount];
        }

        /// <summary>
        /// Linear scan over the loaded records; returns the first whose WxAppId matches, or null.
        /// </summary>
        public static WxMp GetWxMpById(string wxAppId)
        {
            return  m_hWxMps.Values.Where(t=>t.WxAppId==wxAppId).FirstOrDefault();
        }

        /// <summary>
        /// The cache key is app id plus secret, so after a secret change and reload a new helper is
        /// built under the new key while the old one remains cached.
        /// </summary>
        public static WxHelper GetWxMpHelper(string wxAccount)
        {
            if (!m_hWxMps.ContainsKey(wxAccount))
            {
                string sMsg = string.Format("Error in GetWxHelper:  不存在微信应用{0}", wxAccount);
                log.log(sMsg);
                return null;
            }

            var oWxMp = m_hWxMps[wxAccount];

            string corpId = oWxMp.WxAppId;
            string secret = oWxMp.WxAppSecret;

            string key = oWxMp.WxAppId + oWxMp.WxAppSecret;

            lock (m_oHelperLock)
            {
                if (m_hWxMpHelpers.ContainsKey(key))
                {
                    return m_hWxMpHelpers[key];
                }
                var oHelper = new WxHelper();
                oHelper.InitMp(corpId, secret);

                m_hWxMpHelpers.Add(key, oHelper);

                return oHelper;
            }
        }
        /// <summary>
        /// Uses its own cache, separate from GetWxMpHelper's, though both use the same key form;
        /// the caller is built with the token and AES key as well as the id and secret.
        /// </summary>
        public static WxApiCaller GetWxMpCaller(string wxAccount)
        {
            if (!m_hWxMps.ContainsKey(wxAccount))
            {
                string sMsg = string.Format("Error in GetWxHelper: 不存在微信应用{0}", wxAccount);
                log.log(sMsg);
                return null;
            }

            var oWxMp = m_hWxMps[wxAccount];

            string corpId = oWxMp.WxAppId;
            string secret = oWxMp.WxAppSecret;

            string key = oWxMp.WxAppId + oWxMp.WxAppSecret;

            lock (m_oHelperLock)
            {
                if (m_hWxMpCallers.ContainsKey(key))
                {
                    return m_hWxMpCallers[key];
                }
                var oHelper = new WxApiCaller(oWxMp.WxAppId, oWxMp.WxAppSecret, oWxMp.Token, oWxMp.EncodingAESKey);
                m_hWxMpCallers.Add(key, oHelper);
                return oHelper;
            }
        }



        /// //////////////////////////////////////////////////////////////////////////////////////////////////


        public static void GetWxDingApp()
        {
            // Refreshes only the DingTalk and WeChat lists through the current connection; the
            // connection and the cached helpers are left as they are.
            m_oDingApps.Connect(m_oStaticConn);
            m_oDingApps.GetAll(0);

            m_oWxApps.Connect(m_oStaticConn);
            m_oWxApps.GetAll(0);
        }

        public static void GetFsApp()
        {
            // Refreshes the Feishu list through the current connection without touching cached
            // Feishu helpers.
            m_oFsApps.Connect(m_oStaticConn);
            m_oFsApps.GetAll(0);
        }

        /// <summary>
        /// 重新加载
        /// </summary>
        public static void Reload()
        {
            _Init();
        }

        /// <summary>
        /// Closes and unregisters the previous connection when one is assigned, then opens a new
        /// one from the host, port and database of a freshly built ESServerInfo. The fixed session
        /// id, app number, login type and web flag are set on it afterwards.
        /// </summary>
        public static void GetStaticConn()
        {
            //登录esserver
            var info = new ESServerInfo();
            if (m_oStaticConn.assigned != 0)
            {
                DBHelper.CloseConnBeforeLogin(m_oStaticConn);
                DBHelper.RemoveDba(m_oStaticConn);
            }
            m_oStaticConn = DBHelper.GetConnBeforeLogin(info.Host, info.Port, info.Db);

            m_oStaticConn.loginInfo.sesId = "a00000";
            m_oStaticConn.loginInfo.appNo = 2;
            m_oStaticConn.loginInfo.loginType = CESEnum_LoginType.logESWeb;
            m_oStaticConn.isWeb = true;
        }

        /// <summary>
        /// 返回应用到自定义应用菜单列表wxApiSetting,比如放入子菜单中
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="isMiniPro"></param>
        /// <returns></returns>
        public static WxApps WxAppsInApp(int appId = 0, bool isMiniPro = false)
        {

            // appId 0 returns the shared list itself, so changes made by the caller reach the
            // global state. Any other id yields a new WxApps filtered to that app and keyed by
            // AgentId; outside mini-program mode, agents 9999999 and 9999998 are left out.
            if (appId == 0)
            {
                return m_oWxApps;
            }
            IEnumerable<WxApp> apps;
            if (isMiniPro)
            {
                apps = from x in m_oWxApps.Values where (x.AppId == appId) select x;
            }
            else
            {
                apps = from x in m_oWxApps.Values where (x.AppId == appId && x.AgentId != 9999999 && x.AgentId != 9999998) select x;
            }
            WxApps state = new WxApps();
            foreach (var x in apps)
            {
                state.Add(x.AgentId, x);
            }
            return state;
        }

        /// <summary>
        /// Returns "" when no apps are loaded; an unknown agent id falls back to the corp id of the
        /// list's first item instead of failing.
        /// </summary>
        internal static string GetCorpIdFromAgentId(int agentId)
        {
            if (m_oWxApps.Count == 0)
            {
                return "";
            }
            if (!m_oWxApps.ContainsKey(agentId))
            {
                return m_oWxApps.FirstItem().CorpId;
            }
            var oApp = m_oWxApps[agentId];
            return oApp.CorpId;
        }

        /// <summary>
        /// Resolves the database to an agent id through the app list, then delegates to the
        /// agent-id overload.
        /// </summary>
        public static IWxHelper GetWxHelper(string db, ref string errMsg)
        {
            var agentId = m_oWxApps.GetAgentId(db);
            return GetWxHelper(agentId, ref errMsg);
        }

        /// <summary>
        /// errMsg is set only when the agent is not in the list. The helper is built with the agent
        /// id of whoever asks first, so a later agent with the same corp and secret gets that same
        /// helper. Both Init calls run before the helper is cached: one with the regular and admin
        /// secrets, the other with the token and AES key.
        /// </summary>
        public static IWxHelper GetWxHelper(int agentId, ref string errMsg)
        {
            if (!m_oWxApps.ContainsKey(agentId))
            {
                errMsg = string.Format("Error in GetWxHelper: 不存在微信应用{0}", agentId);
                log.log(errMsg);
                return null;
            }

            var oApp = m_oWxApps[agentId];

            string corpId = oApp.CorpId;
            string secret = oApp.Secret;
            string adminSecret = oApp.AdminSecret;

            string[] secrets = new string[] { secret, adminSecret };

            string key = corpId + secret;

            lock (m_oHelperLock)
            {
                if (m_hWxHelpers.ContainsKey(key))
                {
                    return m_hWxHelpers[key];
                }
                var oHelper = new WxHelper();
                oHelper.Init(corpId, secrets, agentId);
                oHelper.Init(oApp.Token, oApp.EncodingAESKey, corpId);

                m_hWxHelpers.Add(key, oHelper);

                return oHelper;
            }
        }

        /// <summary>
        /// 返回应用到自定义应用菜单列表dingApiSetting,比如放入子菜单中
        /// </summary>
        /// <param name="appId"></param>
        /// <returns></returns>
        public static DingApps DingAppsInApp(int appId = 0)
        {

            // Same pattern as WxAppsInApp: 0 returns the shared list, otherwise a new DingApps
            // filtered by AppId and keyed by AgentId.
            if (appId == 0)
            {
                return m_oDingApps;
            }
            var apps = from x in m_oDingApps.Values where (x.AppId == appId) select x;
            DingApps state = new DingApps();
            foreach (var x in apps)
            {
                state.Add(x.AgentId, x);
            }
            return state;
        }

        public static IDingHelper GetDingHelper(string db, ref string errMsg)
        {
            long agentId = m_oDingApps.GetAgentId(db);
            return GetDingHelper(agentId, ref errMsg);
        }

        /// <summary>
        /// Cached by corp id plus secret; the agent id and app key passed to Init come from the
        /// first request for that key.
        /// </summary>
        public static IDingHelper GetDingHelper(long agentId, ref string errMsg)
        {
            if (!m_oDingApps.ContainsKey(agentId))
            {
                errMsg = string.Format("Error in GetDingHelper: 不存在钉钉应用{0}", agentId);
                log.log(errMsg);
                return null;
            }

            var oApp = m_oDingApps[agentId];

            string corpId = oApp.CorpId;
            string secret = oApp.Secret;
            string agentKey = oApp.AppKey;

            string key = corpId + secret;

            lock (m_oHelperLock)
            {
                if (m_hDingHelpers.ContainsKey(key))
                {
                    return m_hDingHelpers[key];
                }
                var oHelper = new DingHelper();
                oHelper.Init(corpId, secret, agentId, agentKey);

                m_hDingHelpers.Add(key, oHelper);

                return oHelper;
            }
        }


        /// <summary>
        /// 返回应用到自定义应用菜单列表,比如放入子菜单中
        /// </summary>
        /// <param name="appId"></param>
        /// <returns></returns>
        public static FsApps FsAppsInApp(int appId = 0)
        {

            // Same pattern again, keyed by FsAppId in the filtered copy.
            if (appId == 0)
            {
                return m_oFsApps;
            }
            var apps = from x in m_oFsApps.Values where (x.AppId == appId) select x;
            FsApps state = new FsApps();
            foreach (var x in apps)
            {
                state.Add(x.FsAppId, x);
            }
            return state;
        }

        public static IFsHelper GetFsHelper(string db, ref string errMsg)
        {
            string fsAppId = m_oFsApps.GetFsAppId(db);
            return GetFsHelperByAppId(fsAppId, ref errMsg);
        }

        /// <summary>
        /// errMsg is set only when the app id is not in the list; otherwise a cached or newly built
        /// helper is returned.
        /// </summary>
        public static IFsHelper GetFsHelperByAppId(string fsAppId, ref string errMsg)
        {
            if (!m_oFsApps.ContainsKey(fsAppId))
            {
                errMsg = string.Format("Error in GetFsHelper: 不存在飞书应用{0}", fsAppId);
                log.log(errMsg);
                return null;
            }

            var oApp = m_oFsApps[fsAppId];

            string appSecret = oApp.FsAppSecret;

            string key = fsAppId + appSecret;

            lock (m_oHelperLock)
            {
                if (m_hFsHelpers.ContainsKey(key))
                {
                    return m_hFsHelpers[key];
                }
                var oHelper = new FsHelper();
                oHelper.Init(fsAppId, appSecret);

                m_hFsHelpers.Add(key, oHelper);

                return oHelper;
            }
        }

        /// <summary>
        /// Stores the form's session data under its kk in the session's form dictionary,
        /// overwriting any earlier entry. Errors are only logged, so the caller cannot tell that
        /// the store failed.
        /// </summary>
        public static void AddForm(MbForm fm, HttpSessionStateBase ses)
        {
            try
            {
                var hForms = ses.GetMbForms();
                if (hForms.ContainsKey(fm.MbFormProp.kk))
                {
                    hForms[fm.MbFormProp.kk] = fm.sesData;
                }
                else
                {
                    hForms.Add(fm.MbFormProp.kk, fm.sesData);
                }
            }
            catch (Exception e)
            {
                _writeErrLog("AddForm()" + e.Message);
            }


        }
        /// <summary>
        /// Errors are logged and swallowed.
        /// </summary>
        public static void RemoveForm(string kk, HttpSessionStateBase ses)
        {
            try
            {
                var hForms = ses.GetMbForms();
                hForms.Remove(kk);
            }
            catch (Exception e)
            {
                _writeErrLog("RemoveForm() " + e.Message);
            }


        }
        /// <summary>
        /// Rebuilds an MbForm from the stored session data together with the case book held in the
        /// session for the same kk. Returns null when the dictionary is missing, the key is absent
        /// or any step throws.
        /// </summary>
        public static MbForm Forms(string kk, HttpSessionStateBase ses)
        {
            try
            {
                var hForms = ses.GetMbForms();
                if (hForms == null)
                {
                    return null;
                }
                if (hForms.ContainsKey(kk))
                {
                    var oBook = ses.GetCaseBook(kk);
                    return MbForm.LoadSesData(hForms[kk], oBook) ;
                }
                return null;
            }
            catch (Exception e)
            {
                _writeErrLog("Forms() " + e.Message);
                return null;
            }
        }

        /// <summary>
        /// Clears the session's form dictionary in place when one exists; errors are logged and
        /// swallowed.
        /// </summary>
        public static void RemoveAllForms(HttpSessionStateBase ses)
        {
            try
            {
                var hForms = ses.GetMbForms();
                if (hForms != null)
                {
                    hForms.Clear();
                }

            }
            catch (Exception e)
            {
                _writeErrLog("RemoveAllForms() " + e.Message);
            }


        }

        /// <summary>
        /// Result of CheckLoginType: the chosen login type plus each raw client flag, so callers
        /// can act on the flags even when the type does not reflect them.
        /// </summary>
        internal struct TLoginFrom
        {
            public CESEnum_LoginType iLoginType;
            public bool bFromAndroid;
            public bool bFromIOS;
            public bool bFromPc;
            public bool bFromWX;
            public bool bFromWXmini;
            public bool bFromDing;

            public bool bFromFs;
        }
        /// <summary>
        /// Matching is case-sensitive substring search. WeChat or DingTalk is checked first, then
        /// Android, iOS and Feishu. A WeChat mini-program agent containing both "MicroMessenger"
        /// and "miniProgram" gives logWx, while plain WeChat on an iPhone gives logESWeb because
        /// the WeChat branch wins. DingTalk on Windows does not count as DingTalk, so it falls
        /// through and usually ends as logESWeb.
        /// </summary>
        internal static TLoginFrom CheckLoginType(string pUserAgent)
        {
            //请求标识判断是否 android、ios、微信，并根据请求标头设置权限，如session等
            // UserAgent
            //Mozilla/5.0 (Windows NT 5.1) AppleWebKit/535.19 (KHTML, like Gecko) Chrome/18.0.1025.142 Safari/535.19
            //Mozilla/5.0 (Linux; U; Android 2.3.4; zh-cn; HTC_WildfireS_A510e Build/GRJ22) AppleWebKit/530.17 (KHTML, like Gecko) Version/4.0 Mobile Safari/530.17
            //Mozilla/5.0 (iPad; CPU OS 6_1 like Mac OS X) AppleWebKit/536.26 (KHTML, like Gecko) Version/6.0 Mobile/10B142 Safari/8536.25

            CESEnum_LoginType iType = CESEnum_LoginType.logESWeb;
            // A null or empty agent leaves every flag false, which gives logESWeb.
            string sUserAgent = "";
            if (!string.IsNullOrEmpty(pUserAgent))
            {
                sUserAgent = pUserAgent;
            }

            bool bFromPc = sUserAgent.Contains("Windows");
            bool bFromAndroid = sUserAgent.Contains("ESAppAndroid");
            bool bFromIOS = sUserAgent.Contains("iPhone") || sUserAgent.Contains("iPad");
            bool bFromWx = sUserAgent.Contains("MicroMessenger");

            bool bFromWXmini = bFromWx && sUserAgent.Contains("miniProgram");
            bool bFromDing = !bFromPc && sUserAgent.Contains("DingTalk");

            bool bFromFs = sUserAgent.Contains("Feishu") || sUserAgent.Contains("Lark");

            if (bFromWx || bFromDing)
            {
                iType = CESEnum_LoginType.logESWeb;
                if (bFromWXmini)
                {
                    iType = CESEnum_LoginType.logWx;
                }
            }
            else if (bFromAndroid)
            {
                iType = CESEnum_LoginType.logAndroid;
            }
            else if (bFromIOS)
            {
                iType = CESEnum_LoginType.logIOS;
            }
            else if (bFromFs)
            {
                iType = CESEnum_LoginType.logFs;
            }
            else
            {
                iType = CESEnum_LoginType.logESWeb;
            }

            return new TLoginFrom
                   {
                       iLoginType = iType,
                       bFromAndroid = bFromAndroid,
                       bFromIOS = bFromIOS,
                       bFromPc = bFromPc,
                       bFromWX = bFromWx,
                       bFromWXmini = bFromWXmini,
                       bFromDing = bFromDing,
                       bFromFs = bFromFs
                   };
        }




    }



    /// <summary>
    /// Plain data holder for identity-card fields, all as strings with no parsing or validation;
    /// WarnInfos and Error carry messages alongside the data.
    /// </summary>
    public class IdCardInfo
    {
        public string Name { get; set; }
        public string Sex { get; set; }
        public string Nation { get; set; }
        public string Address { get; set; }
        public string Authority { get; set; }
        public string Birth { get; set; }
        public string PhotoPath { get; set; }
        public string PhotoUrl { get; set; }
        public string PhotoNo { get; set; }

        public string IdNum { get; set; }
        public string ValidDate { get; set; }

        public string WarnInfos { get; set; }

        public string Error { get; set; }
    }

}
