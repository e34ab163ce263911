/*
 * Holds WxApp wrappers keyed by AgentId, loaded through a WxAppRepository that Connect binds; each
 * wrapper is built with the same connection state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ESBasic;
using CLDBCommon;

namespace EsWeb.Models
{
    public class WxApps : Dictionary<int, WxApp>, IEnumerable<WxApp>
    {
        private CESTypeConnState m_oConnState ;

        #region 基本属性

        public CESError err
        {
            get { return this.m_oRepository.ErrInfo; }
        }
       
        #endregion

        WxAppRepository m_oRepository = new WxAppRepository();

        #region 构造函数

        public WxApps()
        {
        }

        public WxApps(CESTypeConnState st)
        {
            this.Connect(st); 
        }

        public void Connect(CESTypeConnState st)
        {
            this.m_oConnState = st;
            this.m_oRepository = new WxAppRepository(st);
        }

        #endregion

        public void GetAll(int appId=0)
        {
            // Clears first, then loads all apps when appId is 0 or only that app's rows otherwise.
            // Two rows with the same AgentId make Dictionary.Add throw.
            this.Clear();
            List<WxApp_> l = null;

            if (appId == 0)
            {
                l = this.m_oRepository.GetAll();
            }
            else
            {
                l = this.m_oRepository.GetAll(appId);
            }

            for (int i = 0; i < l.Count; i++)
            {
                this.Add(l[i].AgentId, new WxApp( this.m_oConnState , l[i]));
            }
        }

        /// <returns></returns>
        public WxApp FirstItem()
        {
            // Throws InvalidOperationException when the collection is empty.
            return this.Values.First();
        }

        /// <summary>
        /// Hides the dictionary's enumerator, so foreach over a WxApps variable yields WxApp values
        /// instead of key-value pairs.
        /// </summary>
        public new  IEnumerator<WxApp> GetEnumerator()
        {
            foreach (WxApp item in this.Values)
            {
                yield return item;
            }

        }

        public int GetAgentId(string db)
        {
            int  ret=-1;
            foreach (WxApp item in this.Values)
            {
                // The Db match ignores case, and agents 9999999 and 9999998 are skipped; -1 comes
                // back when nothing matches.
                if (item.Db.ToLower()  == db.ToLower() && item.AgentId != 9999999 && item.AgentId != 9999998)
                {
                    ret = item.AgentId;
                    break;
                }

            }

            return ret;
        }


       
    }
}
