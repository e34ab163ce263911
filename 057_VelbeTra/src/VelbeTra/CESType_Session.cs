using System;
using CLDBCommon;

namespace VelbeTra
{
    /// <summary>
    /// session对象
    /// </summary>
    public class CESType_Session : BOItem
    {
        public string Id;

        public string Computer;

        public string Ip;

        public DateTime BeginTime;

        public int AppId;

        public string AppAlias;

        public string AppName;

        public int UserId;

        public string UserLogin;

        public string UserName;

        public int AgentId;

        public string AgentName;

        public string ModuName;

        /// <summary>
        /// LastActTime is tracked separately from BeginTime, the moment the session was created.
        /// </summary>
        public DateTime LastActTime;

        /// <summary>
        /// 所连接的数据
        /// </summary>
        public string Db;

        /// <summary>
        /// 连接类型
        /// </summary>
        public CESEnum_LoginType LoginType;

        /// <summary>
        /// 连接类型 描述
        /// </summary>
        public string LoginTypeDesc;

        /// <summary>
        /// 用户登录的OpenId
        /// </summary>
        public string OpenId;

        /// <summary>
        /// 部门全称
        /// </summary>
        public string DeptFullName;

        /// <summary>
        /// 角色名称
        /// </summary>
        public string RoleNames;

        /// <summary>
        /// 认证Token
        /// </summary>
        public String AuthToken;

        /// <summary>
        /// 认证Token有效期
        /// </summary>
        public DateTime AuthTokenExpire;

        /// <summary>
        /// 会话所在的服务器名字
        /// </summary>
        public String ServerName;
    }
}
