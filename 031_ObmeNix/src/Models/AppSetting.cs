/*
 * Keeps one MbSetting per database name in a dictionary on the shared Current instance, loading
 * each entry on first request. Setting picks the entry for the database of the current request.
 * Save writes that entry back through the session's connection state. ReLoad empties the cache so
 * that the next lookup reads from the database again.
 */
using System.Collections.Generic;
using System.Web;

namespace ObmeNix.Models
{
    public class AppSetting
    {
        private Dictionary<string, MbSetting> AppSettings;

        /// <summary>
        /// The constructor is private, so this static instance is the only one, and its cache is
        /// shared across all requests.
        /// </summary>
        public static AppSetting Current = new AppSetting();

        public MbSetting Setting                                                    // 현재 회사 MbSetting
        {
            get
            {
                string db = WebUtility.GetDbName();
                return this[db];
            }
        }

        public MbSetting this[string db]                                            // db에 해당하는 회사의 MbSetting
        {
            get
            {
                // The dictionary is shared by every request through Current, so access to it is
                // locked.
                lock (AppSettings)
                {
                    if (!AppSettings.ContainsKey(db)) AppSettings.Add(db, GetAppSetting(db));       // 없으면 AppSettings에 추가
                    return AppSettings[db];
                }
            }
        }


        private CESTypeConnState GetCurrentConnState()
        {
            // If the session has no "connInfo" entry, the default state is returned, and Save
            // hands it to the repository unchanged.
            if (HttpContext.Current.Session["connInfo"] == null) return default(CESTypeConnState);
            ESWeb10.ESWeb10.connInfo connInfo = (ESWeb10.ESWeb10.connInfo)HttpContext.Current.Session["connInfo"];
            return connInfo.m_stateForEsCore3;
        }

        private AppSetting()
        {
            this.AppSettings = new Dictionary<string, MbSetting>();
        }

        private MbSetting GetAppSetting(string db)
        {
            // The connection is built from the server info and the given database name, with no
            // session login.
            var connInfo = DBHelper.GetConnBeforeLogin(StateManager.ServerInfo.Server, StateManager.ServerInfo.Port, db, "");
            var repository = new MbSettingRepository(connInfo);
            var result = repository.GetMbSetting();
            // A database with no stored setting gets a new MbSetting, which is cached like a
            // loaded one until ReLoad.
            if (result == null) result = new MbSetting();
            return result;
        }

        public void Save()
        {
            var repository = new MbSettingRepository(GetCurrentConnState());
            // This goes through the indexer, so an entry that is not yet cached is loaded before
            // it is saved.
            repository.Save(this.Setting);
        }

        public void ReLoad()
        {
            lock (this.AppSettings)
            {
                // Clearing takes the same lock as the indexer, so a lookup cannot add an entry
                // while the cache is being cleared.
                this.AppSettings.Clear();
            }
        }
    }
}
