using System;
using CommonLib;

namespace CommonLib
{
#if DUPLICATE_COPY // CLDBCommon's copy (from 030) is built
    /// <summary>
    /// Marked Serializable so the struct can be copied across process or session boundaries;
    /// renaming or removing fields changes its serialized form.
    /// </summary>
    [Serializable]
    public struct CESTypeConnState_ClientInfo
    {
        public string computerName;
        public string ip;
        public string caxAvailable;
        public int edition;
        public string version;
        public int regState;
        public int rd;

        public int wxAgentId; // vue问兮的agentId
        public long dingAgentId; // vue问兮的agentId
        public bool loginFromApp;
        public string appServer;
        
        public string wxMpAppId;
        public string fsAppId;

    }
#endif
    
#if DUPLICATE_COPY // CLDBCommon's copy (from 030) is built
    /// <summary>
    /// Serializable for the same reason as the client info struct; field names form part of what is
    /// stored or sent.
    /// </summary>
    [Serializable]
    public struct CESTypeConnState_LoginInfo
    {
      public int appId;
      public int appNo;
      public string sesId;
      public int userId;
      public string userName;
      public string userLogin;
      public bool isAdmin;
      public bool isDeptAdmin;
      public bool isProcessAdmin;
      public bool isAuthAdmin;
      public bool isDesigner;
      public bool isNoticeAdmin;
      public bool isLogAdmin;
      public bool isNfsAdmin;
      public bool isDeptNfsAdmin;
      public bool isAIUser;
      public string chargeDeptId;
      public string workDir;      // 为了显示业务用户所在的目录等，原来是没有显示的
      public int agentId;
      public string agentLogin;
      public string agentName;
      public bool workAsAgent;
      public bool loginOk;
      public string appName;
      /// <summary>
      /// Set for temporary users; for other logins it may be left null.
      /// </summary>
      public string openId; // 临时用户
      public CESEnum_LoginType loginType;
      public int feature;
      public string featureName;
        public int RegState;
      public string authToken;
      public DateTime authTokenExpire;
      public int userLinkId;
    };
#endif
}
