/*
 * Describes a subscription scope. A scope links a sub-server and a sync id to one relation table
 * or view, with a filter expression, its description and a download/upload direction. The
 * constructor sets ids to 0, texts to "" and the direction to All. RefreshByDB_ only marks the
 * item as loaded. ESSubscribeScopes collects scopes and can join their table names into one
 * string.
 */
namespace ES.Business
{
    /// <summary>
    /// 订阅范围
    /// </summary>
    public class ESSubscribeScope : BOItem
    {
        internal int m_completeFinished;
        /// <summary>The id as loaded, the key a save updates.</summary>
        internal int SsId_0;
        int m_ssId;
        /// <summary>
        /// 订阅范围id
        /// </summary>
        public int SsId { get { return m_ssId; } set { m_ssId = value; } }

        int m_subServerId;
        /// <summary>
        /// 从服务器id
        /// </summary>
        public int SubServerId { get { return m_subServerId; } set { m_subServerId = value; } }

        int m_syncId;
        /// <summary>
        /// 同步id
        /// </summary>
        public int SyncId { get { return m_syncId; } set { m_syncId = value; } }

        string m_rtId;
        /// <summary>
        /// 关系表或者视图ID
        /// </summary>
        public string RtId { get { return m_rtId; } set { m_rtId = value; } }

        string m_filterSpec;
        /// <summary>
        /// 过滤条件，比如ID >=10
        /// </summary>
        public string FilterSpec { get { return m_filterSpec; } set { m_filterSpec = value; } }

        string m_filterDesc;
        /// <summary>
        /// 过滤条件描述
        /// </summary>
        public string FilterDesc { get { return m_filterDesc; } set { m_filterDesc = value; } }

        CESEnum_SyncDirection m_direction;
        /// <summary>
        /// 下载/上传方向
        /// </summary>
        public CESEnum_SyncDirection Direction { get { return m_direction; } set { m_direction = value; } }

        string m_rtName;
        /// <summary>
        /// 关系表名
        /// </summary>
        public string RtName { get { return m_rtName; } set { m_rtName = value; } }

        public ESSubscribeScope()
        {
            SsId = 0;
            SubServerId = 0;
            SyncId = 0;

            // RtName is not set here, so it stays null until a caller or a load assigns it.
            RtId = "";
            FilterSpec = "";
            FilterDesc = "";
            Direction = CESEnum_SyncDirection.All;
        }

        /// <summary>
        /// Unlike the id snapshot in ESDistServer, this neither copies SsId into SsId_0 nor sets
        /// m_completeFinished. It only marks the row as stored.
        /// </summary>
        internal override void RefreshByDB_()
        {
            ExistsInDB = true;
        }

    }

    public class ESSubscribeScopes : BOList<ESSubscribeScope>
    {

        /// <summary>
        /// 关系表名列表
        /// </summary>
        /// <returns></returns>
        public string RtNames()
        {
            // Starts from an empty string and passes it by ref to Pubfunc.f_appItemToList for each
            // scope in list order. That helper decides the separator and how empty or repeated
            // names are handled. With no scopes the result is "".
            string names = "";
            foreach(ESSubscribeScope tScope in this)
            {
                Pubfunc.f_appItemToList(tScope.RtName, ref names);
            }
            return names;
        }
    }
}
