/*
 * Describes a distributed ledger server as a business item: its IP, port, name, and the account,
 * password and root path of its shared folder. ESDistServers is the list type for these items. The
 * constructor sets every field to 0 or "". RefreshByDB_ marks the item as stored and keeps a copy
 * of its id. Clone and CheckSame let callers duplicate a server's settings or compare two servers
 * by where their shared folder lives.
 */
namespace ES.Business
{
    /// <summary>
    /// 分布式台账处理服务器
    /// </summary>
    public class ESDistServer : BOItem
    {
        /// <summary>
        /// Set only in RefreshByDB_, so it keeps the id from the last load even if DistServerId is
        /// changed afterwards.
        /// </summary>
        internal int m_distServerIdNow;
        int m_distServerId;
        /// <summary>
        /// 分布式台账服务器ID
        /// </summary>
        public int DistServerId { get { return m_distServerId; } set { m_distServerId = value; } }

        string m_distServerName;
        /// <summary>
        /// 分布式台账服务器名称
        /// </summary>
        public string DistServerName { get { return m_distServerName; } set { m_distServerName = value; } }

        string m_distServerIp;
        /// <summary>
        /// 分布式台账服务器IP
        /// </summary>
        public string DistServerIp { get { return m_distServerIp; } set { m_distServerIp = value; } }

        int m_distServerPort;
        /// <summary>
        /// 分布式台账服务器端口号
        /// </summary>
        public int DistServerPort { get { return m_distServerPort; } set { m_distServerPort = value; } }

        string m_winLogin;
        /// <summary>
        /// 分布式台账文件夹共享账户
        /// </summary>
        public string WinLogin { get { return m_winLogin; } set { m_winLogin = value; } }

        string m_winPwd;
        /// <summary>
        /// 分布式台账文件夹共享密码
        /// </summary>
        public string WinPwd { get { return m_winPwd; } set { m_winPwd = value; } }

        string m_rootPath;
        /// <summary>
        /// 分布式台账文件夹共享根目录
        /// </summary>
        public string RootPath { get { return m_rootPath; } set { m_rootPath = value; } }

        public ESDistServer()
        {
            DistServerId = 0;
            DistServerName = "";
            DistServerIp = "";
            DistServerPort = 0;
            WinLogin = "";
            WinPwd = "";
            RootPath = "";
        }

        internal override void RefreshByDB_()
        {
            m_distServerIdNow = DistServerId;
            ExistsInDB = true;
        }

        /// <summary>
        /// The copy is made through the constructor, so only the seven settings are carried over.
        /// m_distServerIdNow keeps its default of 0, and ExistsInDB keeps its default, on the new
        /// item.
        /// </summary>
        public ESDistServer Clone()
        {
            ESDistServer newDs = new ESDistServer();
            newDs.DistServerId = DistServerId;
            newDs.DistServerName = DistServerName;
            newDs.DistServerIp = DistServerIp;
            newDs.DistServerPort = DistServerPort;
            newDs.WinLogin = WinLogin;
            newDs.WinPwd = WinPwd;
            newDs.RootPath = RootPath;

            return newDs;
        }

        /// <summary>
        /// Only IP, login and root path are compared. Two servers that differ only in name, port,
        /// id or password count as the same, because their shared folder is reached the same way.
        /// </summary>
        public bool CheckSame(ESDistServer d)
        {
            return d.DistServerIp == DistServerIp && d.WinLogin == WinLogin && d.RootPath == RootPath;
        }
    }

    public class ESDistServers:BOList<ESDistServer>
    {
    }
}
