/*
 * Defines the plain value carriers for a connection and its session. CESTypeConnState holds the
 * data source, server and database endpoints, credentials and token, and embeds a LoginInfo struct
 * for user login details and a ClientInfo struct for the calling machine. CESType_SysVar carries
 * the current date and time plus dept, org and user identity strings. ESType_DbCol pairs a column
 * name with a value, its type, an operator and a null flag. The remaining enums name filter date
 * ranges, export file types, column prefix styles and the kinds of object and place a data
 * reference can have.
 */
using CLDBCommon;
using Newtonsoft.Json;

namespace ESS.Framework.Common
{
    // 连接状态.
    public struct CESTypeConnState
    {
        public string db;     // 库（数据源）.
        public int isLocal;    // isLocal。
        public string server;  // 远端一方，连哪个server.
        public int port;
        public string dtcHost;
        // 服务器作为client时，访问其他server。
        public string dbServer;
        public int dbPort;
        public string uid;
        public string pwd;
        public short pwdPlain;
        public int dbmsType;
        public string token;
        public short assigned; // 是否已分配过空间。
        public bool isWeb;
        /// <summary>
        /// loginInfo and clientInfo are nested structs, so assigning a CESTypeConnState copies them
        /// too, and changing them through a copy leaves the original unchanged.
        /// </summary>
        public CESTypeConnState_LoginInfo loginInfo;
        public CESTypeConnState_ClientInfo clientInfo;
          /// <summary>
        /// 数据库主版本,确认表存不存在时需要
        /// </summary>
        public int dbMajorVersion;

    }

    // 客户端附加信息
    public struct CESTypeConnState_ClientInfo
    {
        /// <summary>
        /// A fresh ClientInfo has every int at 0 and every string null, so wxAgentId reads 0, not
        /// the -1 marker, until it is set explicitly.
        /// </summary>
        public string computerName;
        public string ip;
        public string caxAvailable;
        public int edition;
        public string version;
        public int regState;
        public int rd;

        // -1 表示不是运行的微信中
        public int wxAgentId;
        public int dingAgentId;

        public bool loginFromApp;
        public string appServer;
    }

    public struct CESTypeConnState_LoginInfo
    {
        public int appId; // AppId根据需要可以只在Server端使用.
        public int appNo; // Org
        public string sesId; // WactiveSessionId
        public int userId;
        public string userName;
        public string userLogin;
        public bool isAdmin;
        public bool isDeptAdmin;
        public bool isProcessAdmin;
        public bool isAuthAdmin;
        public bool isDesigner;

        public string chargeDeptId;
        public string workDir; // 工作目录,必须登录后才能确定.
        public int agentId;
        public string agentLogin;
        public string agentName;
        public bool workAsAgent;
        public bool loginOk;
        // for wxApp
        public string appName;
        public string openId;
        public int loginType;
        public int feature;

        // for api2
        public string authToken;
        /// <summary>
        /// In a default LoginInfo this is DateTime.MinValue, the DateTime default.
        /// </summary>
        public System.DateTime authTokenExpire;
    };

    public struct CESType_SysVar
    {
        public System.DateTime CurrentDate;
        public System.DateTime CurrentTime;

        public string DeptNo;
        public string DeptName;
        public string DeptDispName;
        public string DeptFullName;

        public string OrgNo;
        public string OrgName;
        public string OrgDispName;
        public string OrgFullName;

        public int UserId;
        public string UserLogin;
        public string UserName;
        public string UserDispName;
    }

    public enum CesEnum_FilterDateType 
    {
        /// <summary>
        /// CesUserDefined is 0, the default; the rest follow in order, so CesYesterday is 2 and
        /// CesTomorrow is 7, placed after CesYear (6).
        /// </summary>
        CesUserDefined,
        CesToday,
        CesYesterday ,
        CesWeek ,
        CesMonth ,
        CesQuarter ,
        CesYear ,
        CesTomorrow 
    }
    
    public enum ENUM_EXPORT_FILETYPE
    {
        /// <summary>
        /// Values are explicit; kXlsx is 2, after kTxt, so the numbering does not group the two
        /// spreadsheet formats.
        /// </summary>
        kXls = 0,
        kTxt = 1,
        kXlsx = 2
    }
    

    public struct ESType_DbCol
    {
        public string Name;
        /// <summary>
        /// Value is typed object, so numbers, dates and other value types are boxed when stored
        /// here; NullValue is kept as a flag beside it.
        /// </summary>
        public object Value;
        public ESDataTypes type;
        public bool PlainText;
        public string Op;
        public bool NullValue;
    };

    public enum EnumFldPrefix : int
    {
        /// <summary>
        /// none is 0, which is also the value of an unset EnumFldPrefix.
        /// </summary>
        none = 0,
        tableName = 1,
        viewName = 2,
        tableAlias = 3
    };

    public enum Enum_DataRef_ObjType
    {
        /// <summary>
        /// Numbering starts at 1, so a default Enum_DataRef_ObjType is 0 and matches none of the
        /// named members.
        /// </summary>
        eObjIsDT = 1, // 内部-逻辑表
        eObjIsDF = 2, // 外部-指的是视图.
        eObjIsRT = 3, // 记录表
        eObjIsRF = 4, // 查询视图
    }

    public enum Enum_DataRef_RefType
    {
        /// <summary>
        /// Every value is set explicitly and they run from 0 to 24 without gaps.
        /// </summary>
        eRefInNode = 0,
        eRefInLockExp = 1,
        eRefInStdFilter = 2,
        eRefInWfLinkExp = 3,
        eRefInNoticeExp = 4,
        eRefInFillStd = 5, // 查询模块/规则模块
        eRefInView = 6,
        eRefInQry = 7,
        eRefInMultiFill = 8, // 多行填写，不含子表检查.
        eRefInRuleExp = 9,   // 规则模块用到的表.
        eRefInCmdQry = 10,    // 发送指令查询用到的表.
        eRefInCustomQry = 11, // 自定义查询用到的表.
        eRefInDelTask = 12, // 超时处理用到的表.
        eRefInOpCond = 13,
        eRefInOpCondRtLink = 14,
        eRefInMap = 15,
        eRefInLockDeleteExp = 16, // 删除锁
        eRefInSummary = 17, // 小节.
        eRefInToDoEmailNotify = 18,
        eRefInDeadLineEmailNotify = 19,
        eRefInDoneEmailNotify = 20,
        eRefInToDoSmsNotify = 21,
        eRefInToDoNewsNotify = 22,
        eRefInToDoWxAndDingNotify = 23,
        eRefInRtLink = 24
    };
}
