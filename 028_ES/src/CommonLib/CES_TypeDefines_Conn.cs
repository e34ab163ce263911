/*
 * Three structs that hold only fields and no methods: one gathers the inputs of a connection and
 * login (server, credentials, client machine details, a password change and a proxy), one holds
 * what a login returns, and one keeps a session's user, permission, licence and database details.
 * The result and session structs repeat the password-expiry, one-time-password, fingerprint,
 * login-error, error-count and bit fields under the same names and types.
 */
using System;
using CommonLib;
using CLDBCommon;

namespace CommonLib
{
    public struct CESTypeConnApplyInfo
    {
        public string server;
        public int port;
        public string db;
        public string loginName;
        public string pwd;
        public CESEnum_AppNo AppNo;
        public string clnVersion;
        public int userVerifyLevel;
        public string ipAddr;
        public string macAddr;
        public string hostname;
        public int errTimes;
        public bool changePwd;
        public string newPwd;
        public bool noAuthFromCmd;
        public int uidMatchedByFp;
        public string verCode;
        public string loginAddtional; // #号异均转为-，为了输入框检查方便
        public CESEnum_LoginType loginType;
        public string openId;
        public bool mustUpgrade;
        public ProxyInfo proxy; // 向server端传输的数据库服务器用的代理ip地址
    }

    public struct CESTypeConnRet
    {
        public bool pwdExpired;
        public bool useOTPAuth;
        public string otpTokenId; // 二次认证的token
        public CESEnum_LoginErrResult loginErrResult;
        public string fpTemplates;
        public string fpUserIds;
        public int bit;
        public int pwdErrTimes;
    }

    /// <summary>
    /// Being a struct, it is copied on every assignment or pass by value, so a field set on a copy
    /// leaves the original session value unchanged.
    /// </summary>
    public struct CESTypeSessionInfo
    {
        public int e;  // 版本
        public int rd;
        public int regState; // 注册状态
        public int pwdErrTimes; // 密码错误次数
        public bool pwdExpired;
        public bool useOTPAuth;
        public string otpTokenId; // 二次认证的token

        public string sesId;
        public int userId;
        public CESEnum_UserType uType;
        public string userLogin;  // as longin ID
        public string userName;   // as previous dispName
        public int un;
        public string version;
        public int appId;
        public bool htdp;   // has template define permissions
        public bool hcw;      // has caseWrite permission
        public string db;
        public string licUserName; // 接收方名称;
        public string cax;    // 图纸授权，可以访问哪些图纸，是个空格分隔的字符串列表

        public CESEnum_LoginErrResult loginErrResult;
        public string fpTemplates; public string fpUserIds;
        public CESEnum_LoginType loginType;

        public string dbServer;
        public DBMSTypes dbmsType;
        public EnumDriverType dbDriverType;
        public int bit;
        public string authToken;
        /// <summary>
        /// An unset expiry holds DateTime.MinValue, the struct default, rather than null.
        /// </summary>
        public DateTime authTokenExpire;
    }


}
