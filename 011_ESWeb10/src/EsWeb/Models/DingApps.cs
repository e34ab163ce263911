/*
 * Holds the configured DingTalk apps keyed by agent id, loaded from DingAppRepository and wrapped
 * as DingApp objects that share the connection state. Connect, or the state constructor, must run
 * before GetAll so that the repository uses that state; err exposes the repository's last error.
 * Lookups by database name scan the loaded values and fall back to -1 or an empty string.
 */
namespace EsWeb.Models
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Web;

    public class DingApps : Dictionary<Int64, DingApp>, IEnumerable<DingApp>
    {
        public CESError err { get { return m_oRepository.ErrInfo; } }

        private CESTypeConnState m_oConnState;

        public DingApps()
        {
        }

        public DingApps(CESTypeConnState st)
        {
            Connect(st);
        }

        public void Connect(CESTypeConnState st)
        {
            m_oConnState = st;
            m_oRepository = new DingAppRepository(st);
        }

        /// <summary>
        /// appId 0 loads every app, and any other value is passed to the repository as a filter.
        /// The collection is cleared first, and Dictionary.Add throws if two rows share an AgentId.
        /// </summary>
        public void GetAll(int appId = 0)
        {
            Clear();
            List<DingApp_> apps = null;
            if (appId == 0)
            {
                apps = m_oRepository.GetAll();
            }
            else
            {
                apps = m_oRepository.GetAll(appId);
            }

            for (int i = 0; i < apps.Count; i++)
            {
                Add(apps[i].AgentId, new DingApp(m_oConnState, apps[i]));
            }
        }

        public DingApp FirstItem()
        {
            // Throws InvalidOperationException when nothing is loaded.
            return Values.First();
        }

        /// <summary>
        /// Hides the dictionary's pair enumerator, so foreach over a DingApps yields the DingApp
        /// values.
        /// </summary>
        public new IEnumerator<DingApp> GetEnumerator()
        {
            foreach (DingApp app in Values)
            {
                yield return app;
            }
        }

        public long GetAgentId(string db)
        {
            long agentId = -1;
            foreach (DingApp app in Values)
            {
                // The match ignores case, and the first hit in dictionary order wins.
                if (app.Db.ToLower() == db.ToLower())
                {
                    agentId = app.AgentId;
                    break;
                }
            }
            return agentId;
        }

        public string GetCorpId(string db)
        {
            string corpId = "";
            foreach (DingApp app in Values)
            {
                if (app.Db.ToLower() == db.ToLower())
                {
                    corpId = app.CorpId;
                    break;
                }
            }
            return corpId;
        }

        private DingAppRepository m_oRepository = new DingAppRepository();
    }
}
