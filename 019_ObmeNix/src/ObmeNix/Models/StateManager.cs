/*
 * Holds process-wide caches of WeChat access objects, plus helpers for forms stored in the
 * session. The static constructor may set up the database connection from ServerInfo, then loads
 * the WxAppId-to-EsWxMp map. GetWxApiCaller and both GetWxHelper overloads build an object on
 * first request and reuse it afterwards. The caller and helper caches are guarded by one shared
 * lock. The form methods all use a Dictionary<string, MbForm> kept under the session key "Forms",
 * and that dictionary must already be in the session.
 */
using ESBasic;
using ObmeNix.Common;
using BriroDor;
using BriroDor.Models;
using BriroDor.ValueObject;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Web;
using System.Web.SessionState;

namespace ObmeNix.Models
{
    static class StateManager
    {
        /// <summary>
        /// The date in the file name is taken once, when the class is first initialized, so the
        /// process keeps writing to that one file.
        /// </summary>
        public static Log log = new Log(AppDomain.CurrentDomain.BaseDirectory + "log" + DateTime.Now.ToString("yyyy-MM-dd") + ".txt");

        public static string AppRoot { get; set; }
        /// <summary>
        /// GetWxApiCaller reassigns this field instead of returning a value, so callers read it
        /// here. Because it is static, every caller sees whichever caller was set last.
        /// </summary>
        public static WxApiCaller wxApiCaller = new WxApiCaller();
        private static Dictionary<string, WxApiCaller> m_hWxApiCallers = new Dictionary<string, WxApiCaller>();
        private static readonly object m_oCacheLock = new object();

        private static ESServerInfo m_oServerInfo = new ESServerInfo();
        public static ESServerInfo ServerInfo
        {
            get { return m_oServerInfo; }
            set { m_oServerInfo = value; }
        }

        private static Dictionary<string, IWxHelper> m_hWxHelpers = new Dictionary<string, IWxHelper>();

        private static WxApps m_oWxApps = new WxApps();
        public static WxApps AllWxApps
        {
            get
            {
                return m_oWxApps;
            }
        }

        /// <summary>
        /// WxAppId----EsWxMp
        /// </summary>
        public static Dictionary<string, EsWxMp> m_hWxMps = new Dictionary<string, EsWxMp>();

        /// <summary>
        /// Field initializers run before this body, so ServerInfo and m_hWxMps already exist here.
        /// An empty Host skips both the database setup and the map load.
        /// </summary>
        static StateManager()
        {
            var oServerInfo = StateManager.ServerInfo;
            if (string.IsNullOrEmpty(oServerInfo.Host))
            {
                return;
            }

            var dbpwd = oServerInfo.DBUserPwdEncryped;
            // The connection string is set up only when an encrypted password is present, while
            // GetAllWxMp still runs either way.
            if (!string.IsNullOrEmpty(dbpwd))
            {
                BriroDor.Public.EsDbHelper.InitConnStr(oServerInfo.DBServer, oServerInfo.DBUser, dbpwd);
            }

            GetAllWxMp();
        }

        /// <summary>
        /// 从数据库加载EsWxMp对象的缓存
        /// </summary>
        private static void GetAllWxMp()
        {
            EsWxMpManager mgr = new EsWxMpManager();
            var oWxMps = mgr.GetAll();
            if (oWxMps != null)
            {
                foreach (EsWxMp oMp in oWxMps)
                {
                    AddWxMp(oMp);
                }
            }
        }

        public static void AddWxMp(EsWxMp wxMp)
        {
            // Remove followed by Add makes this an overwrite: adding two records with the same
            // WxAppId keeps the later one.
            if (m_hWxMps.ContainsKey(wxMp.WxAppId))
            {
                m_hWxMps.Remove(wxMp.WxAppId);
            }
            m_hWxMps.Add(wxMp.WxAppId, wxMp);
        }

        public static void GetWxApiCaller(string WxAppId)
        {
            // This indexer throws KeyNotFoundException if the id was never added through AddWxMp.
            // The lookup runs before the lock is taken.
            EsWxMp oMp = (EsWxMp)m_hWxMps[WxAppId];
            lock (m_oCacheLock)
            {
                // One caller is created per WxAppId and reused on later calls.
                if (m_hWxApiCallers.ContainsKey(WxAppId))
                {
                    wxApiCaller = m_hWxApiCallers[WxAppId];
                    return;
                }
                WxApiCaller apiCaller = new WxApiCaller(WxAppId, oMp.WxAppSecret, oMp.Token, oMp.EncodingAESKey);
                m_hWxApiCallers.Add(WxAppId, apiCaller);
                wxApiCaller = apiCaller;
            }
        }

        /// <summary>
        /// 企业号时返回WxHelper
        /// </summary>
        /// <param name="agentId"></param>
        /// <param name="errMsg"></param>
        /// <returns></returns>
        public static IWxHelper GetWxHelper(int agentId, ref string errMsg)
        {
            if (!m_oWxApps.ContainsKey(agentId))
            {
                // errMsg is written only on this path. When the app is found, a helper is returned
                // and errMsg is left unchanged.
                errMsg = string.Format("系统中没有进行企业号注册时取得的AgentId为{0}的WxApp对象，无法获得WxHelper对象",agentId);
                return null;
            }

            var oMp = m_oWxApps[agentId];
            var corpId = oMp.CorpId;
            var secret = oMp.Secret;
            var adminSecet = oMp.AdminSecret;
            // Init receives the application secret first and the admin secret second.
            string[] secrets = new string[] { secret, adminSecet };

            // The key is a plain concatenation, so apps with the same CorpId and Secret share one
            // helper even when their AgentIds differ.
            var tmpKey = corpId + secret;
            lock (m_oCacheLock)
            {
                if (m_hWxHelpers.ContainsKey(tmpKey))
                {
                    return m_hWxHelpers[tmpKey];
                }

                WxHelper wxHelper = new WxHelper();
                // Both Init overloads run before the helper is cached, so any cached helper
                // already holds its secrets, agent and message-encryption settings.
                wxHelper.Init(corpId, secrets, agentId);
                wxHelper.Init( oMp.Token, oMp.EncodingAESKey, corpId);

                m_hWxHelpers.Add(tmpKey, wxHelper);

                return wxHelper;
            }
        }

        /// <summary>
        /// 通过WxAppId、WxAppSecret得到WxHelper
        /// </summary>
        /// <param name="wxMp"></param>
        /// <param name="errMsg"></param>
        /// <returns></returns>
        public static IWxHelper GetWxHelper(EsWxMp wxMp, ref string errMsg)
        {
            var wxAppId = wxMp.WxAppId;
            var wxAppSecret = wxMp.WxAppSecret ;

                // This key is built from app id plus app secret and shares m_hWxHelpers with the
                // enterprise overload. errMsg is never set in this method.
                var tmpKey = wxAppId + wxAppSecret;
            lock (m_oCacheLock)
            {
                if (m_hWxHelpers.ContainsKey(tmpKey))
                {
                    return m_hWxHelpers[tmpKey];
                }

                WxHelper wxHelper = new WxHelper();
                wxHelper.InitMp(wxAppId, wxAppSecret);
                m_hWxHelpers.Add(tmpKey, wxHelper);

                return wxHelper;
            }
        }

        public static MbForm Forms(String kk, HttpSessionState ses)
        {

            // An unknown key returns null rather than throwing.
            var es = (Dictionary<String, MbForm>)ses["Forms"];
            if (es.ContainsKey(kk))
            {
                var mbform = es[kk];
                return mbform;
            }
            else
            {
                return null;
            }

        }

        public static void RemoveForm(String kk, HttpSessionState ses)
        {
            var es = (Dictionary<String, MbForm>)ses["Forms"];
            // Removing a key that is not present does nothing.
            es.Remove(kk);
        }

        public static void AddForm(MbForm fm, HttpSessionState ses)
        {
            var es = (Dictionary<String, MbForm>)ses["Forms"];
            // Forms are keyed by MbFormProp.kk, and an existing entry with the same key is
            // replaced.
            if (es.ContainsKey(fm.MbFormProp.kk))
            {
                es[fm.MbFormProp.kk] = fm;
            }
            else
            {
                es.Add(fm.MbFormProp.kk, fm);
            }

        }

        public static void RemoveAllForms(HttpSessionState ses)
        {
            var es = (Dictionary<String, MbForm>)ses["Forms"];
            es.Clear();
        }
    }

    public class UserInfo
    {
        private string openId;

        /// <summary>
        /// Validation reports this message when OpenId is null, empty or whitespace only.
        /// </summary>
        [Required(ErrorMessage = "Please enter the OpenId")]
        public string OpenId
        {
            get { return openId; }
            set { openId = value; }
        }

    }

}
