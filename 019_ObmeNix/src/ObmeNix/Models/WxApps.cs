/*
 * Holds WxApp objects keyed by agent id, loaded through a WxAppRepository. Connect stores the
 * connection state and builds a fresh repository from it. GetAll then empties the dictionary and
 * refills it, wrapping each repository record in a WxApp that shares the same connection state.
 * Enumerating yields WxApp values rather than key/value pairs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace ObmeNix.Models
{
    public class WxApps : Dictionary<int, WxApp>, IEnumerable<WxApp>
    {
        #region public : error ident -----------------------------------------------------------------------------------
        /// <summary>
        /// Reads ErrInfo from whichever repository Connect last created.
        /// </summary>
        public CESError err
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return m_oRepository.ErrInfo; }
        }
        #endregion
        #region private : Fields' Define-------------------------------------------------------------------------------
        private CESTypeConnState m_oConnState;
        private WxAppRepository m_oRepository;
        #endregion

        #region public : constructure of the class --------------------------------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public WxApps()
        {
            // The connection state stays unset here, so WxApp objects built by a later GetAll
            // receive the default state unless Connect runs first.
            m_oRepository = new WxAppRepository();
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public WxApps(CESTypeConnState st)
        {
            m_oRepository = new WxAppRepository();
            Connect(st);
        }
        #endregion

        #region public : basic functions servers for controller ---------------------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Connect(CESTypeConnState st)
        {
            m_oConnState = st;
            m_oRepository = new WxAppRepository(st);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void GetAll(int appId = 0)
        {
            Clear();
            List<WxApp_> lstTmp = null;
            // Zero selects every record; any other value is handed to the repository's filtered
            // overload.
            if (appId == 0)
            {
                lstTmp = m_oRepository.GetAll();
            }
            else
            {
                lstTmp = m_oRepository.GetAll(appId);
            }
            for (int i = 0; i < lstTmp.Count; i++)
            {
                // Add throws if two records share an AgentId, leaving the dictionary partly
                // filled.
                this.Add(lstTmp[i].AgentId, new WxApp(m_oConnState, lstTmp[i]));
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public WxApp FirstItem()
        {
            // First throws InvalidOperationException when no items are loaded.
            return this.Values.First();
        }
        #endregion

        #region IEnumerable<WxApp> Members
        [MethodImpl(MethodImplOptions.NoInlining)]
        public new IEnumerator<WxApp> GetEnumerator()
        {
            foreach (WxApp oI in this.Values)
            {
                yield return oI;
            }
        }
        #endregion

        [MethodImpl(MethodImplOptions.NoInlining)]
        public int GetAgentId(string db)
        {
            // Stays -1 when no Db matches; both sides are lower-cased, so "Main" matches "main",
            // and the first match wins.
            int nId = -1;
            foreach (WxApp obj in this.Values)
            {
                if (obj.Db.ToLower() == db.ToLower())
                {
                    nId = obj.AgentId;
                    break;
                }
            }

            return nId;
        }
    }


}
