/*
 * Declares enums and plain value-type structs that carry login request data and the resulting
 * session state. They hold no logic, so any ordering or validation belongs to the code that fills
 * them. Because they are structs, they are copied on assignment, and changing a field on a copy
 * leaves the source unchanged.
 */
using System;
using System.Net.Sockets;

using System.Security.Cryptography;
using CLDBCommon;
using System.Security.Authentication;


/// <summary>
/// Only all is given a value. none and timescope take 1 and 2 implicitly, and a zero or default
/// value reads as all.
/// </summary>
public enum CESEnum_ShowDoneWi
{
    all = 0,
    none,	 //不显示已办工作;
    timescope,//用时间段进行控制;
};


/// <summary>
/// Numbering starts at 1, so a default or zero value of this type matches none of the named
/// members.
/// </summary>
public enum CESEnum_SysOpInterval
{
    eSysOpDelSession=1,
    eSysOpSetLock=2,
    eSysOpAutoSubmit=3,
    eSysOpSendSms=4,
    eSysOpSendMail=5,
    eSysOpMakeNotice=6,
}

/// <summary>
/// none is 0, so an unset field of this type reads as none.
/// </summary>
public enum CESEnum_UserRegState
{
    none = 0,
    waiting = 1,
    passed = 2,
    rejected = 3,
}

/// <summary>
/// In a default instance the strings are null, the ints 0 and the bools false, so mustUpgrade and
/// changePwd stay false unless set.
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
    public string hostname;
    public int errTimes;
	public bool changePwd;
	public string newPwd;
    public bool noAuthFromCmd; /*设置为true时，禁止通过命令引擎进行身份验证。*/
    public int uidMatchedByFp;

    /*token 机制相关*/
    public string verCode;
    public string loginAddtional; // tansfer addtional info
    public CESEnum_LoginType loginType;	// 登陆类型，如微信登陆
    public string openId; // 微信登陆验证用openid
    /*end token 机制相关*/

    /*强制客户端更新 */
    public bool mustUpgrade;
}

/// <summary>
/// In a default instance the ints are 0, the bools false, the strings null, and authTokenExpire is
/// DateTime.MinValue.
/// </summary>
public struct CESTypeSessionInfo
{
    public int e;
    public int rd;
    public int regState;
    public int pwdErrTimes;

    public bool pwdExpired;// 从服务器上让其响应，使得客户端可以及时响应密码过期问题

    public bool useOTPAuth;//服务器是否强制启用OTP服务进行身份验证
    public string otpTokenId;//当强制启用OTP服务后，由该用户的DefinedOTP产生的OTP权证；


    public string sesId;
    public int userId;//在其他表中做FK引用的UserId;
    public CESEnum_UserType uType;
    /// <summary>
    /// userLogin在AAA_Role中受UK约束,所以是全局唯一的;
    /// </summary>
    public string userLogin;//AAA_Role.userLogin
    public string userName;
    public int un;


    /// <summary>
    /// 为实现历史数据连接及实体版本兼容性处理而引进;
    /// </summary>
    public string version;
    public int appId;

    ///<summary>
    ///如果为true,则对服务器任何对象的创建与删除都作相应的记录;
    ///</summary>
    public bool htdp;

    /// <summary>
    /// 如果为false，则禁用审计
    /// </summary>
    public bool hcw;

    /// <summary>
    /// 数据库名
    /// </summary>
    public string db;

    public string licUserName;

    public string cax;


    public CESEnum_LoginErrResult loginErrResult;

    public string fpTemplates;
    public string fpUserIds;

    /// <summary>
    /// 登陆方式
    /// </summary>
    public CESEnum_LoginType loginType; // 登录类型

    /// <summary>
    /// 连接的数据库服务器
    /// </summary>
    public string dbServer;
    public int dbmsType;

    /// <summary>
    /// 标识下一次回话id
    /// </summary>
    public int bit;


    #region Token认证方式
    /// <summary>
    /// 用于向客户端反馈token值
    /// </summary>
    public string authToken;

    /// <summary>
    /// 服务端在生成token的同时也生成相应的过期时间
    /// </summary>
    public DateTime authTokenExpire;
    #endregion
}
