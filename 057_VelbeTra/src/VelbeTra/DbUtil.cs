using System;
using System.Collections.Generic;
using System.Data;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Web;
using System.Web.Caching;
using System.Web.SessionState;
using System.Net.NetworkInformation;
using System.Data.OracleClient;
using System.Globalization;
using Newtonsoft.Json;
using CLDBCommon;


namespace VelbeTra
{
    /// <summary>
    /// Values are fixed numbers, and -1 marks an unknown source. Keep existing numbers unchanged
    /// when adding a member, because the numeric value is what gets stored and compared.
    /// </summary>
    public enum CESEnum_LoginType
    {
        logUnknow = -1,
        logPC = 0,
        logESWeb = 1,
        logIESWeb = 2,
        logWx = 3,
        logIOS = 4,
        logAndroid = 5,
        logWxMp = 6,
        logDing = 7, 
        logWxMini = 8,
        logESBI = 9, 
        logWpsJsCln = 10,
        logFs = 11
    }

    /// <summary>
    /// This is a struct, so assigning or passing it copies every field, including pwd and newPwd. A
    /// change made to a copy does not reach the caller's value.
    /// </summary>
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

        /// <summary>
        /// newPwd is only meaningful when changePwd is true.
        /// </summary>
        public bool changePwd;
        public string newPwd;

        public bool noAuthFromCmd;

        public int uidMatchedByFp;
        public string verCode;

        /// <summary>
        /// 这是OA登陆密码为MD5+SM4+SM3时,客户端动态产生的校验串(基于权鉴)
        /// </summary>
        public string loginAddtional;

        /// <summary>
        /// 0:pc 1:WEB门户    2:IES门户          3:微信门户  
        ///   4:苹果手机移动办公客户端       5:安卓手机移动办公客户端
        /// </summary>
        public CESEnum_LoginType loginType;

        /// <summary>
        ///                 字段openId
        /// </summary>
        public string openId;
        /// <summary>
        ///           是否必须升级
        /// </summary>
        public bool mustUpgrade;

        /// <summary>
        /// 代理服务器
        /// </summary>
        public ProxyInfo proxy;

    }

    /// <summary>
    /// 当前连接状态
    /// </summary>
    [Serializable]
    public struct CESTypeConnState
    {

        /// <summary>
        /// 数据库全名
        /// </summary>
        public string db;

        /// <summary>
        /// native connect To native Db(means no DataSet plat)
        /// </summary>
        public int isLocal;

        /// <summary>
        /// 数据库服务器名字CESConn)
        /// </summary>
        public string server;    // server DB's name

        /// <summary>
        /// 数据库服务器端口 
        /// </summary>
        public int port;        // the Conn Com's Port

        /// <summary>
        /// 目标 下属主机 的名字 (dtcHost)
        /// </summary>
        public string dtcHost;

        /// <summary>
        /// 本次连接实际的数据库服务器名(DBConn)
        /// </summary>
        public string dbServer; // server DB's name

        /// <summary>
        /// 本次连接实际的 端口 dbPort
        /// </summary>
        public int dbPort;      // the Conn Com's Port

        public string uid;       //the User ID
        public string pwd;// the password

        /// <summary>
        /// 密码明文存储,该属性用于兼容旧版数据库
        /// </summary>
        public short pwdPlain;

        /// <summary>
        /// 数据库类型（oracle,mssql,db2）
        /// </summary>
        public CLDBCommon.DBMSTypes dbmsType;

        /// <summary>
        /// 数据库驱动类型
        /// </summary>
        public CLDBCommon.EnumDriverType dbDriverType;

        /// <summary>
        /// 当前连接的Token
        /// </summary>
        public string token;

        /// <summary>
        /// 当前连接绑定的Token值,当连接被绑定后,(开始,结束,回滚)连接操作,均自动ref到新连接上.
        /// </summary>
        public short assigned;




        /// <summary>
        /// 是否为WEB端登录
        /// </summary>
        public bool isWeb;


        public CESTypeConnState_LoginInfo loginInfo;

        public CESTypeConnState_ClientInfo clientInfo;


        public int dbMajorVersion;// for check login eshr|esdev
        /// <summary>
        /// web端缓存web.config中数据库连接的key
        /// </summary>
        public string webLocalDBKey;// for local Db			

        /// <summary>
        ///                 代理服务器
        /// </summary>
        public ProxyInfo proxy;

    }

    /// <summary>
    /// Nested inside CESTypeConnState, so copying the connection state also copies this login block
    /// by value.
    /// </summary>
    [Serializable]
    public struct CESTypeConnState_LoginInfo
    {

        /// <summary>
        /// 应用编号-trDef, trdim,....
        /// </summary>
        public int appId;

        public int appNo;

        /// <summary>
        /// sesId
        /// </summary>
        public string sesId;


        /// <summary>
        /// 用户ID
        /// </summary>
        public int userId;


        /// <summary>
        /// 用户显示姓名
        /// </summary>
        public string userName;


        /// <summary>
        /// 用户登录名
        /// </summary>
        public string userLogin;


        /// <summary>
        /// 是否为系统管理员
        /// </summary>
        public bool isAdmin;

        /// <summary>
        /// 是否为部门管理员
        /// </summary>
        public bool isDeptAdmin;

        /// <summary>
        /// 是否为流程管理员
        /// </summary>
        public bool isProcessAdmin;

        /// <summary>
        /// 是否为权限管理员
        /// </summary>
        public bool isAuthAdmin;

        /// <summary>
        /// 是否为设计者(数据名词、窗口、报表等,不包括流程设计,因为流程设计要在数据库选项设置界面大调整,暂不列入)
        /// </summary>
        public bool isDesigner;

        /// <summary>
        /// 是否为公告管理员
        /// </summary>
        public bool isNoticeAdmin;

        /// <summary>
        /// 是否为日志管理员
        /// </summary>
        public bool isLogAdmin;

        /// <summary>
        /// 是否网络磁盘管理员
        /// </summary>
        public bool isNfsAdmin;

        /// <summary>
        /// 是否部门网络磁盘管理员
        /// </summary>
        public bool isDeptNfsAdmin;

        /// <summary>
        /// 是否为AI相关用户
        /// </summary>
        public bool isAIUser;

        /// <summary>
        /// 主部门字段Fld_ChargeDept,逻辑主键
        /// </summary>
        public string chargeDeptId;

        /// <summary>
        /// 工作文件夹
        /// </summary>
        public string workDir;

        public int agentId;
        public string agentLogin;
        public string agentName;
        public bool workAsAgent;


        /// <summary>
        /// 是否登录成功
        /// </summary>
        public bool loginOk;


        /// <summary>
        /// 应用名称
        /// </summary>
        public string appName;

        /// <summary>
        ///                          OpenId
        /// </summary>
        public string openId;
        /// <summary>
        ///               登录类型
        /// </summary>
        public CESEnum_LoginType loginType;


        /// <summary>
        /// 功能全集,详细枚举见Enum_OperationFeature
        /// </summary>
        public int feature;

        /// <summary>
        /// 功能中文名
        /// </summary>
        public string featureName;

        /// <summary>
        /// 认证类型
        /// </summary>
        public int RegState;

        /// <summary>
        /// 认证Token
        /// </summary>
        public string authToken;

        /// <summary>
        /// 认证Token有效期
        /// </summary>
        public DateTime authTokenExpire;
        /// <summary>
        /// 用户关联表ID
        /// </summary>
        public int userLinkId;





    }


    /// <summary>
    /// Nested inside CESTypeConnState and copied with it.
    /// </summary>
    [Serializable]
    public struct CESTypeConnState_ClientInfo
    {
        /// <summary>
        /// 连接的计算机名
        /// </summary>
        public string computerName;

        /// <summary> 
        /// 连接的计算机IP
        /// </summary>
        public string ip;

        /// <summary>
        /// db.ini中配置的caxAvailable
        /// </summary>
        public string caxAvailable;

        /// <summary>
        /// edition = 数据库版本类型 0为标准、1为全球化多语言、2为政务司法版 3为脚本版
        /// </summary>
        public int edition;

        public string version;

        public int regState;

        public int rd;

        public int wxAgentId;
        public long dingAgentId;

        public bool loginFromApp;

        /// <summary>
        /// web mp pd 应用地址
        /// </summary>
        public string appServer;


        /// <summary>
        /// WX MP 应用APPId
        /// </summary>
        public string wxMpAppId;
        /// <summary>
        /// FS 应用的序列号
        /// </summary>

        public string fsAppId;


    }


    #region session
    /// <summary>
    /// 会话的缓存信息
    /// </summary>
    public struct CESTypeSessionInfo
    {
        public int e;

        public int rd;

        public int regState;

        public int pwdErrTimes;

        public bool pwdExpired;

        public bool useOTPAuth;

        public string otpTokenId;

        public string sesId;

        //会话连接OA的用户标识
        public int userId;

        //会话连接OA的用户类型
        public CESEnum_UserType uType;

        //会话连接OA的用户登录名
        public string userLogin;


        //会话连接OA的用户姓名
        public string userName;

        public int un;

        //会话OA的系统版本
        public string version;


        //当前使用的应用标识
        public int appId;

        public bool htdp;

        public bool hcw;

        //当前登录的数据库全称
        public string db;

        //授权用户名称
        public string licUserName;

        public string cax;

        public CESEnum_LoginErrResult loginErrResult;  //登陆的错误原因

        //系统当前配置是否启用告警短信
        //非数据库中存储
        public Int16 warnMsg;

        //自动维护使用的交易类型标识
        //非数据库中存储
        public Int16 atMsgTranType;

        /// <summary>
        /// 登陆时缓存的指纹特征
        /// </summary>
        public string fpTemplates;  //登陆时缓存的指纹特征
        /// <summary>
        /// 登陆时缓存的指纹特征对应的用户标识
        /// </summary>
        public string fpUserIds;    //登陆时缓存的指纹特征对应的用户标识


        /// <summary>
        /// 连接类型
        /// </summary>
        public CESEnum_LoginType loginType;


        public string dbServer;       // sql server's name 数据库服务器IP

        public DBMSTypes dbmsType;		//数据库类型（oracle,mssql,db2）

        public EnumDriverType dbDriverType; //数据库驱动类型


        /// <summary>
        /// Only 0 (32-bit) and 1 (64-bit) are expected here.
        /// </summary>
        public int bit;//0：32位系统、1：64位系统


        /// <summary>
        /// 认证Token
        /// </summary>
        public string authToken;

        /// <summary>
        /// 认证Token有效期
        /// </summary>
        public DateTime authTokenExpire;

    }
    #endregion

    /// <summary>
    /// 计算机信息辅助类
    /// </summary>
    public static class ComputerHelper
    {
    }

    /// <summary>
    /// 数据库辅助类
    /// </summary>
    public static class DBHelper
    {
        public const string CSTPATH_EXTMP = "extmp";
        /// <summary>
        /// Shared constant key. Changing it means values produced with the old key can no longer be
        /// matched with the new one.
        /// </summary>
        public const string cstEncryptKey = "<ENCRYPT_KEY>";
        /// <summary>
        /// Text prefix used to tell encrypted strings apart from plain ones. Changing it breaks
        /// recognition of values already stored with the old prefix.
        /// </summary>
        public const string cstEncrypted = "ESEncrypted:";
        /// <summary>
        /// Fixed mask text that is shown in place of an encrypted value.
        /// </summary>
        public const string cstEnctyptedShowAs = "******";
        public const string cstDownloadUrlNeedSM3 = "(DownloadUrlNeedSM3)";
        public const string cstDownloadUrlToBeGenerated = "(DownloadUrlToBeGenerated)";

        private static Dictionary<string, string> stringMap;
        private static Dictionary<string, int> stringIndexMap;
        private static Dictionary<ESDataTypes, object> defaultValueMap;
        private static Dictionary<ESDataTypes, CESEnum_BaseType> dataTypeToBaseType;
        private static Dictionary<CESEnum_BaseType, ESDataTypes> baseTypeToDataType;
        private static Dictionary<ESDataTypes, string> dataTypeNameMap;

        /// <summary>
        /// No CharSet is set, so the string arguments are marshaled with the default ANSI
        /// conversion. The returned BSTR is converted to a managed string and freed by the
        /// marshaler.
        /// </summary>
        [DllImport("ESCApi.dll", EntryPoint = "Encrypt3")]
        [return: MarshalAs(UnmanagedType.BStr)]
        public static extern string Encrypt3(string message, string cipher);

        [DllImport("ESCApi.dll", EntryPoint = "Decrypt3")]
        [return: MarshalAs(UnmanagedType.BStr)]
        public static extern string Decrypt3(string message, string cipher);

        /// <summary>
        /// Same ANSI argument marshaling as Decrypt3. Only the entry point differs.
        /// </summary>
        [DllImport("ESCApi.dll", EntryPoint = "Decrypt3_utf8")]
        [return: MarshalAs(UnmanagedType.BStr)]
        public static extern string Decrypt3_utf8(string message, string cipher);

        /// <summary>
        /// The SM4 and SM3 entry points pass strings as Unicode, unlike the Encrypt3 and Decrypt3
        /// family. Keep CharSet matched to the native signature, or the arguments will be garbled.
        /// </summary>
        [DllImport("ESCApi.dll", EntryPoint = "EncryptSM4", CharSet = CharSet.Unicode)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public static extern string EncryptSM4(string message, string cipher);

        [DllImport("ESCApi.dll", EntryPoint = "DecryptSM4", CharSet = CharSet.Unicode)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public static extern string DecryptSM4(string message, string cipher);

        [DllImport("ESCApi.dll", EntryPoint = "EncryptSM4_2", CharSet = CharSet.Unicode)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public static extern string EncryptSM4_2(string message, string cipher);

        [DllImport("ESCApi.dll", EntryPoint = "DecryptSM4_2", CharSet = CharSet.Unicode)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public static extern string DecryptSM4_2(string message, string cipher);

        /// <summary>
        /// Takes a single argument and returns the hash as a BSTR string.
        /// </summary>
        [DllImport("ESCApi.dll", EntryPoint = "SM3", CharSet = CharSet.Unicode)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public static extern string SM3(string message);
    }

    /// <summary>
    /// 默认格式
    /// </summary>
    public partial class DftFormat : IFormatProvider
    {
        public static CultureInfo DftCulture;
    }

    [Serializable]
    public class ESCustomedException : ApplicationException
    {
        public int errNumber;
    }

    [Serializable]
    public class ESDBException : ApplicationException
    {
        public int ErrNumber;
    }
}
