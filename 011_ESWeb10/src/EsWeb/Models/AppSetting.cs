/*
 * Caches one settings object per database name in a single shared instance. Each entry is loaded
 * on first request, and ReLoad drops all entries.
 */
using System.Collections.Generic;
using System.Web.Mvc;
using ESWeb10;

namespace EsWeb.Models
{
    /// <summary>
    /// 全局配置查询对象
    /// </summary>
    public class AppSetting
    {
        /// <summary>
        /// Shared single instance; access to the Dictionary behind it is locked.
        /// </summary>
        public static AppSetting Current = new AppSetting();
        /// <summary>
        ///各库的系统配置缓存
        /// </summary>
        private Dictionary<string, MbSetting> AppSettings = new Dictionary<string, MbSetting>();
        /// <summary>
        /// 全局配置
        /// </summary>
        private AppSetting()
        {

        }
        /// <summary>
        /// Points StateManager.StaticConn at db and reads through MbSettingRepository. A null
        /// result becomes a new MbSetting, so a database without stored settings is cached with
        /// defaults.
        /// </summary>
        private MbSetting GetAppSetting(string db)
        {
            var conn = StateManager.StaticConn;
            conn.db = db;
            var repCase = new MbSettingRepository(conn);
            var mbs = repCase.GetMbSetting();
            if (mbs == null)
                mbs = new MbSetting();
            return mbs;
        }
        /// <summary>
        /// 重载获取系统配置，修改后清空记录在内存的信息
        /// </summary>
        public void ReLoad()
        {
            lock (AppSettings)
            {
                AppSettings.Clear();
            }
        }

        public MbSetting this[string db]
        {
            get
            {
                lock (AppSettings)
                {
                    // Loading happens inside the lock, so a second caller for the same db waits
                    // and then gets the cached object instead of loading it again.
                    if (!AppSettings.ContainsKey(db))
                    {
                        AppSettings.Add(db, GetAppSetting(db));
                    }
                    return AppSettings[db];
                }
            }
        }

    }
}
