/*
 * Caches the active style lists of each application database in one shared instance, keyed by the
 * lower-cased database name. Reading the indexer returns the cached list or loads it through a
 * connection opened before login, and caches it only when the load reports no error. ReLoad takes
 * the database from the current session's connection, reloads its list and overwrites its entry.
 */
using System;
using System.Web;
using System.Collections.Generic;

namespace ObmeNix.Models
{
    public class StyleSetting
    {
        /// <summary>
        /// The constructor is private, so this is the only instance.
        /// </summary>
        public static StyleSetting Current = new StyleSetting();

        /// <summary>
        /// 工作示风格列表
        /// </summary>
        public Dictionary<string, List<MbStyle>> StyleList { get; set; }

        private StyleSetting()
        {
            StyleList = new Dictionary<string, List<MbStyle>>();
        }

        /// <summary>
        /// 根据当前工作示作用域获取对应的风格
        /// </summary>
        /// <param name="appName"></param>
        /// <returns></returns>
        public List<MbStyle> this[string appName]
        {
            get
            {
                // Only the lookup runs under the lock; the database load after it runs outside, so
                // two readers missing the same name may both load it, and only the first
                // successful result is stored.
                lock(StyleList)
                {
                    // Lower-casing makes "Sales" and "sales" one entry; a null appName throws
                    // here.
                    if (StyleList.ContainsKey(appName.ToLower()))
                    {
                        return StyleList[appName.ToLower()];
                    }
                }
                return GetStyleSetting(appName);
            }

            set {
                // The dictionary is not thread-safe, so every check and write runs under the lock.
                lock(StyleList)
                {
                    if (!StyleList.ContainsKey(appName.ToLower()))
                    {
                        StyleList.Add(appName.ToLower(), value);
                    }
                    else
                    {
                        // An existing entry is overwritten.
                        StyleList[appName.ToLower()] = value;
                    }
                }
            }
        }

        private List<MbStyle> GetStyleSetting(string appName)
        {
            CESTypeConnState conn = DBHelper.GetConnBeforeLogin(
                StateManager.ServerInfo.Server,
                StateManager.ServerInfo.Port,
                appName,
                "");
            MbStyleRepository repo = new MbStyleRepository(conn);
            List<MbStyle> ansList = repo.GetActiveStyles();
            lock(StyleList)
            {
                // A failed load is still returned but not cached, so the next read queries the
                // database again; an entry added meanwhile by another thread is kept.
                if(repo.ErrInfo.ErrNumber == 0 && !StyleList.ContainsKey(appName.ToLower()))
                {
                    StyleList.Add(appName.ToLower(), ansList);
                }
            }
            return ansList;
        }

        private CESTypeConnState GetCurrentConnState()
        {
            // Reads HttpContext.Current, so it needs a request with a session; without the
            // connection entry it returns the type's default value.
            if (HttpContext.Current.Session[ESWeb10.ESWeb10.EsWebCore.m_csInfo_es3State] == null)
            {
                return default(CESTypeConnState);
            }
            else
            {
                var conn = (ESWeb10.ESWeb10.connInfo)HttpContext.Current.Session[ESWeb10.ESWeb10.EsWebCore.m_csInfo_es3State];
                return conn.m_stateForEsCore3;
            }
        }

        /// <summary>
        /// 重新加载 工作示风格配置
        /// </summary>
        public void ReLoad()
        {
            CESTypeConnState conn = GetCurrentConnState();
            // Without a database name there is no key to store under, so reloading stops.
            if (conn.db == null)
            {
                return;
            }
            MbStyleRepository repo = new MbStyleRepository(conn);

            List<MbStyle> ansList = repo.GetActiveStyles();
            if (repo.ErrInfo.ErrNumber == 0)
            {
                // Goes through the indexer setter, which replaces an existing entry, unlike the
                // getter's load path, which never overwrites.
                this[conn.db] = ansList;
            }
        }
    }
}
