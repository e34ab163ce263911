/*
 * Holds the settings for one database connection, either direct or through a DTC host with a
 * token, plus login, client and proxy data for the web case; a separate class carries an
 * operator's user, department and agent identifiers.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.ServiceProcess;
using System.Security.Cryptography;
using System.Web;
using System.Windows.Forms;
using CLDBCommon;

[System.Serializable]
public struct CESTypeConnState
{
    public string db; //数据库名
    public int isLocal; // 是否为本机 1=是本机 2=不是本机
    public string server; // 服务器
    public int port;
    public string dtcHost;
    public string dbServer;
    public int dbPort;
    public string uid; // 数据库登录用户名
    public string pwd; // 数据库登录密码
    public short pwdPlain; // 是否为明文的密码
    public DBMSTypes dbmsType; // 数据库主类型
    public EnumDriverType dbDriverType; // 数据库具体类型（使用DTC的情况分别指dtc连接数据库类型和连接dtc类型 MySQLRemote OleDBRemote）
    public string token; // 连接DTC用的token
    public short assigned; // 分配码
    public bool isWeb; // 是否为web版
    public CESTypeConnState_LoginInfo loginInfo; // 登陆信息 web版专用
    public CESTypeConnState_ClientInfo clientInfo; // 客户端信息 web版专用
    public int dbMajorVersion; // 数据库主版本号 网站用到了，客户端如果要用也自己读取
    public string webLocalDBKey; // web 内置数据库 key
    public ProxyInfo proxy;

    public string getProxyInfo()
    {
        // Because this is a struct, the default ProxyInfo set here stays only on the instance
        // called, not on earlier copies.
        if (proxy == null)
        {
            proxy = new ProxyInfo();
        }
        // Joins five fields with "||~~||", e.g. type 1, server "h", port 8080, user "u", password
        // "p" gives "1||~~||h||~~||8080||~~||u||~~||p"; a null string field becomes empty.
        return ((int)proxy.type) + "||~~||" + proxy.server + "||~~||" + proxy.port + "||~~||" + proxy.userName + "||~~||" + proxy.userPwd;
    }
}

/// <summary>
/// Strings start empty and ids at zero, so no field is null before assignment.
/// </summary>
public class CESType_Operator
{
    public string UserLogin = "";
    public string UserName = "";
    public string OpenId = "";
    public int UserId = 0;
    public string DeptName = "";
    public int DeptId = 0;
    public string AgentName = "";
    public int AgentId = 0;
}
