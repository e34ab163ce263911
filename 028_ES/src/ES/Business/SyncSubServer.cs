/*
 * Describes a sync sub-server: its id, name, code, a second code field and its database name.
 * ESSyncSubServers is the list type. The constructor sets every field to 0 or "", and RefreshByDB_
 * only marks the item as loaded.
 */
namespace ES.Business
{
    /// <summary>
    /// 同步从服务器
    /// </summary>
    public class ESSyncSubServer : BOItem
    {
        int m_subServerId;
        /// <summary>
        /// 从服务器id
        /// </summary>
        public int SubServerId { get { return m_subServerId; } set { m_subServerId = value; } }

        string m_subServerName;
        /// <summary>
        /// 从服务器名字
        /// </summary>
        public string SubServerName { get { return m_subServerName; } set { m_subServerName = value; } }

        string m_subServerNo;
        /// <summary>
        /// 从服务器代号
        /// </summary>
        public string SubServerNo { get { return m_subServerNo; } set { m_subServerNo = value; } }

        /// <summary>
        /// It has the same description as SubServerNo, but it is a separate field. Nothing here
        /// copies one into the other, so each keeps whatever value is assigned to it.
        /// </summary>
        string m_subServerNo_0;
        /// <summary>
        /// 从服务器代号
        /// </summary>
        public string SubServerNo_0 { get { return m_subServerNo_0; } set { m_subServerNo_0 = value; } }

        string m_db;
        /// <summary>
        /// 从服务器数据库名
        /// </summary>
        public string DB { get { return m_db; } set { m_db = value; } }

        public ESSyncSubServer()
        {
            SubServerId = 0;
            SubServerName = "";
            SubServerNo = "";
            SubServerNo_0 = "";
            DB = "";
        }

        internal override void RefreshByDB_()
        {
            ExistsInDB = true;
        }
    }

    public class ESSyncSubServers : BOList<ESSyncSubServer>
    {
    }
}
