using System;
using CLDBCommon;

namespace ESS
{
    /// <summary>
    /// 登录会话。
    /// </summary>
    public class CESType_Session : BOItem
    {
        /// <summary>
        /// 登录会话ID。
        /// </summary>
        public string Id;

        /// <summary>
        /// 登录计算机名。
        /// </summary>
        public string Computer;

        /// <summary>
        /// 登录计算机IP。
        /// </summary>
        public string Ip;

        /// <summary>
        /// 登录时间。
        /// </summary>
        public DateTime BeginTime;

        /// <summary>
        /// 登录用户所使用的应用程序的ID。
        /// </summary>
        public int AppId;

        /// <summary>
        /// 登录用户所使用的应用程序的别名。
        /// </summary>
        public string AppAlias;

        /// <summary>
        /// 登录用户所使用的应用程序的名字。
        /// </summary>
        public string AppName;

        /// <summary>
        /// 登录用户ID。
        /// </summary>
        public int UserId;

        /// <summary>
        /// 登录用户帐号。
        /// </summary>
        public string UserLogin;

        /// <summary>
        /// 登录用户姓名。
        /// </summary>
        public string UserName;

        /// <summary>
        /// 登录代理计算机ID。
        /// </summary>
        public int AgentId;

        /// <summary>
        /// 登录代理计算机名。
        /// </summary>
        public string AgentName;

        /// <summary>
        /// 登录用户所拥有的权限所属的功能菜单。
        /// </summary>
        public string ModuName;

        /// <summary>
        /// 当前会话活动的最新时间，可用于判断用户是否活动。
        /// </summary>
        public DateTime LastActTime;

        /// <summary>
        /// 用户登录到哪一个数据库 MySql SqlServer
        /// </summary>
        public string Db;

        /// <summary>
        /// 用户登录类型
        /// </summary>
        public CESEnum_LoginType LoginType;

        /// <summary>
        /// 登录用户的OpenId
        /// </summary>
        public string OpenId;

        /// <summary>
        /// tokenString给WebClient传出
        /// </summary>
        public string AuthToken;
        /// <summary>
        /// Expiry time of AuthToken.
        /// </summary>
        public DateTime AuthTokenExpire;

        /// <summary>
        /// Nothing to initialise; the constructor sets the defaults.
        /// </summary>
        internal override void Init_()
        {
        }

        /// <summary>
        /// Text fields start as empty strings rather than null; OpenId and AuthToken are not set
        /// and stay null.
        /// </summary>
        public CESType_Session(){
            Id = "";
            Computer = "";
            Ip = "";
            AppAlias = "";
            AppName = "";

            UserLogin = "";
            UserName = "";

            AgentName = "";
            ModuName = "";
            Db = "";
        }

    }

    /// <summary>
    /// 登录会话列表。管理系统的当前登录会话。
    /// </summary>
    public class ESSessions : BOList<CESType_Session>
    {
    }
}
