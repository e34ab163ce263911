using CLDBCommon;

namespace EsWeb.Models
{
    /// <summary>
    /// The session's connection: the ES core's connection state, the user's options and the session's local database.
    /// </summary>
    public class ConnInfo
    {
        public CESTypeConnState m_stateForEsCore3;
        public CESType_UserOption m_oUserOption;
        public string localDBKey;
        public IDBAccessor localDba;
        /// <summary>The ES session's id (the connection state's).</summary>
        public string SesId { get { return m_stateForEsCore3.loginInfo.sesId; } }
        public string DftRtId;
        public string UserLoginName;
        public string loginAppName;
        public string clnVersion;
        public int feature;
        public int un;
        public int licType;
        public int replacerId;
        public bool workByReplacer;
        public int connCount;
        public bool addLogOnLogout;
        public bool HasWorkFlow;
        public int AcctDay;
    }

    /// <summary>The edition information the licence wrapper gives for a database.</summary>
    public class aaInfo
    {
        public int feature;
        public int un;
        public int licType;
    }
}
