/*
 * Keeps a set of WxApp objects loaded from WxAppRepository and keyed by each app's AgentId.
 * Connect, or the constructor that takes a connection state, sets both the repository and the
 * connection state that GetAll passes on to every WxApp it builds. Enumerating a WxApps variable
 * yields WxApp values instead of key-value pairs. FirstItem and GetAgentId search the values that
 * GetAll loaded.
 */
#region

using System.Collections.Generic;
using System.Linq;

#endregion

namespace ObmeNix.Models
{
    /// <summary>
    ///     WxApp列表。
    /// </summary>
    public class WxApps : Dictionary<int, WxApp>, IEnumerable<WxApp>
    {
        /// <summary>
        /// Stored so that each WxApp made in GetAll shares the same connection.
        /// </summary>
        private CESTypeConnState m_oConnState;
        private WxAppRepository m_oRepository;

        /// <summary>
        ///     获取错误信息。
        /// </summary>
        public CESError LastError
        {
            get { return m_oRepository.ErrInfo; }
        }

        /// <summary>
        ///     WxApps类默认构造函数。
        /// </summary>
        public WxApps()
        {
            m_oRepository = new WxAppRepository();
        }

        /// <summary>
        ///     WxApps类带参数的构造函数。
        /// </summary>
        /// <param name="st">连接对象。</param>
        public WxApps(CESTypeConnState st)
        {
            m_oRepository = new WxAppRepository();
            Connect(st);
        }

        /// <summary>
        ///     连接数据库。
        /// </summary>
        /// <param name="st">连接对象。</param>
        public void Connect(CESTypeConnState st)
        {
            m_oConnState = st;
            m_oRepository = new WxAppRepository(st);
        }

        /// <summary>
        ///     获取当前连接数据库下的所有数据。
        /// </summary>
        public void GetAll(int appId = 0)
        {
            Clear();

            List<WxApp_> objs = null;

            // An appId of 0 means every app. Any other value asks the repository for that app's
            // entries only.
            if (appId == 0) objs = m_oRepository.GetAll();
            else objs = m_oRepository.GetAll(appId);
            for (var i = 0; i < objs.Count; i++)
            {
                // Dictionary.Add throws ArgumentException when two records share an AgentId, which
                // stops the load partway through.
                Add(objs[i].AgentId, new WxApp(m_oConnState, objs[i]));
            }
        }

        /// <summary>
        ///     列表中的第一个对象。
        /// </summary>
        /// <returns>返回第一个对象。</returns>
        public WxApp FirstItem()
        {
            WxApp[] appArray = Values.ToArray();
            // First throws InvalidOperationException when the collection is empty, for example
            // before GetAll has run.
            return appArray.First();
        }

        /// <summary>
        ///     枚举列表中的对象。
        /// </summary>
        /// <returns>返回枚举器。</returns>
        public new IEnumerator<WxApp> GetEnumerator()
        {
            // The new keyword hides Dictionary's pair enumerator, so foreach over a WxApps typed
            // variable gets WxApp objects.
            foreach (WxApp oWxApp in Values)
            {
                yield return oWxApp;
            }
        }

        /// <summary>
        /// 根据企业Id来获取应用Id
        /// </summary>
        /// <param name="db">企业Id</param>
        /// <returns>
        /// 返回应用Id，未找到时返回-1
        /// </returns>
        public int GetAgentId(string db)
        {
            int agentId = -1;
            foreach (WxApp item in this.Values)
            {
                // The comparison ignores case, so "Sales" matches "sales". The first match in
                // value order wins, and -1 comes back when nothing matches.
                if (item.Db.ToLower() == db.ToLower())
                {
                    agentId = item.AgentId;
                    break;
                }
            }
            return agentId;
        }
    }
}
