/*
 * Keeps one process-wide cache of MbSetting objects keyed by database name, loading each one
 * through a pre-login connection on first access and keeping it until ReLoad clears the cache.
 * Setting picks the entry for the current request's database, and Save writes that entry back. The
 * dictionary is shared across requests and guarded by a lock on itself.
 */
using ESBasic;
using ESCore;
using ESWeb10;
using System.Collections.Generic;
using System.Web;

namespace ObmeNix.Models
{
    /// <summary>
    /// 小程序端的参数设置。这些参数由运维人员配置。
    /// </summary>
    public class AppSetting
    {
        Dictionary<string, MbSetting> AppSettings;
        public static AppSetting Current;
        public MbSetting Setting
        {
            get
            {
                string db = WebUtility.GetDbName();
                return this[db];
            }
        }

        public MbSetting this[string db]
        {
            get
            { 
                // The lock makes check-then-add atomic, so two requests for a new database cannot
                // both call Add, which throws on a duplicate key. Other lookups wait while the
                // database load runs.
                lock (AppSettings)
                {
                    if (!AppSettings.ContainsKey(db))
                        AppSettings.Add(db, GetAppSetting(db));
                    return AppSettings[db];
                }
            }
        }

        private CESTypeConnState GetCurrentConnState()
        {
            // Returns an unassigned state when the session holds no connection info.
            if (HttpContext.Current.Session[ESWeb10.ESWeb10.EsWebCore.m_csInfo_es3State] == null)
                return default(CESTypeConnState);
            ESWeb10.ESWeb10.connInfo conn = (ESWeb10.ESWeb10.connInfo)HttpContext.Current.Session[ESWeb10.ESWeb10.EsWebCore.m_csInfo_es3State];

            return conn.m_stateForEsCore3;
        }

        private AppSetting()
        {
            AppSettings = new Dictionary<string, MbSetting>();
        }

        private MbSetting GetAppSetting(string db)
        {
            CESTypeConnState stateBeforeLogin = DBHelper.GetConnBeforeLogin(StateManager.ServerInfo.Server, StateManager.ServerInfo.Port, db, "");
            MbSettingRepository repository = new MbSettingRepository(stateBeforeLogin);
            MbSetting _appSetting = repository.GetMbSetting();

            // A default MbSetting is cached when no stored record exists, so later reads skip the
            // query until ReLoad.
            if (_appSetting == null)
                _appSetting = new MbSetting();       
            return _appSetting;
        }

        public void Save()
        {
            // Saving uses the session's logged-in connection rather than the pre-login one used
            // for loading.
            MbSettingRepository repository = new MbSettingRepository(this.GetCurrentConnState());
            repository.Save(this.Setting);
        }

        public void ReLoad()
        {
            lock (AppSettings)
            {
                this.AppSettings.Clear();
            }
        }

        static AppSetting()
        {
            Current = new AppSetting();
        }
    }
}
