/*
 * Loads Feishu app settings for one connection into a dictionary keyed by FsAppId, with each
 * record wrapped in an FsApp that shares this collection's connection state. Connect, called
 * directly or through the constructor, replaces the repository and should come before GetAll.
 * Iterating the collection itself yields FsApp values.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web;

namespace EsWeb.Models
{
    public class FsApps : Dictionary<string, FsApp>, IEnumerable<FsApp>
    {
        public CESError err { get { return m_oRepository.ErrInfo; } }
        private CESTypeConnState m_oConnState;
        private FsAppRepository m_oRepository = new FsAppRepository();

        public FsApps() { }

        public FsApps(CESTypeConnState st)
        {
            Connect(st);
        }

        public void Connect(CESTypeConnState st)
        {
            m_oConnState = st;
            m_oRepository = new FsAppRepository(st);
        }

        public void GetAll(int appId = 0)
        {
            this.Clear();
            List<FsApp_> _tmp = null;
            // An appId of 0 loads every record; any other value is passed to the filtered
            // repository query.
            if (appId == 0)
                _tmp = m_oRepository.GetAll();
            else
                _tmp = m_oRepository.GetAll(appId);
            for (int i = 0; i < _tmp.Count; i++)
            {
                // Add throws ArgumentException on a repeated FsAppId.
                this.Add(_tmp[i].FsAppId, new FsApp(m_oConnState, _tmp[i]));
            }
            return;
        }

        public FsApp FirstItem()
        {
            // First throws InvalidOperationException when the collection is empty.
            return ((IEnumerable<FsApp>)this.Values).First();
        }
        
        /// <summary>
        /// Hides the dictionary enumerator, so a foreach over an FsApps variable yields FsApp
        /// values rather than key/value pairs.
        /// </summary>
        public new IEnumerator<FsApp> GetEnumerator()
        {
            foreach (FsApp e in this.Values)
            {
                yield return e;
            }
        }

        public string GetFsAppId(string db)
        {
            string r = "";
            foreach(FsApp e in this.Values)
            {
                // Matching ignores case, so "Sales" matches "sales". The first match wins, and ""
                // is returned when nothing matches.
                if (e.Db.ToLower() == db.ToLower())
                {
                    r = e.FsAppId;
                    break;
                }
            }
            return r;
        }
    }
}
