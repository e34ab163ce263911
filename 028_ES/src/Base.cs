/*
 * Gathers shared error handling, local-machine network helpers and plain connection and operator
 * data. CESError is a mutable error record: callers Reset it, fill it through one of the SetError
 * overloads and test it with IsOk or HasError, where an error number of zero means success.
 * CheckExecIsOk copies a failure from another record into this one and tells the caller whether
 * the step succeeded. Each of the four ApplicationException subclasses can build its message from
 * an error code through ResourceExternal.ErrMsg. ComputerHelper decides whether a server name
 * refers to this machine, lists local IP and MAC addresses, and matches an IPv4 address against a
 * '|'-separated pattern list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Diagnostics;
using System.DirectoryServices.Protocols;
using System.Data;
using System.Xml.Serialization;
using System.Security.Cryptography;
using ESCore3.Public;

/// <summary>
/// Success and failure are judged only by errNumber: IsOk and HasError compare it with zero, so a
/// record with a description but code 0 still counts as success.
/// </summary>
public class CESError
{
    private String errDescription = "";
    private int errNumber = 0;
    private string errSource = "";
    private CESEnum_ErrType errType = CESEnum_ErrType.Customed;
    private string errLocation = "";
    private string errMethodName = "";
    /// <summary>
    /// Neither Reset nor any SetError overload touches this flag, so it keeps its value until the
    /// NeedRelogin setter changes it.
    /// </summary>
    private bool isNeedRelogin = false;

    public bool NeedRelogin
    {
        get { return isNeedRelogin; }
        set { isNeedRelogin = value; }
    }

    // 错误号
    public int ErrNumber
    {
        get
        {
            return errNumber;
        }
    }

    // 错误描述
    public string ErrDescription
    {
        get
        {
            return errDescription;
        }
    }

    // 发生错误的地方（如果有的话）
    public string ErrSource
    {
        get
        {
            return errSource;
        }
    }

    // 错误的来源
    public CESEnum_ErrType ErrType
    {
        get
        {
            return errType;
        }
    }

    // 首次发生异常的位置
    public string ErrLocation
    {
        get
        {
            return errLocation;
        }
    }

    // 首次发生异常处调用的函数
    public string ErrMethodName
    {
        get
        {
            return errMethodName;
        }
    }

    /// <summary>
    /// Example: source "DB", description "timeout" and number -1 give "Error from
    /// [DB]:timeout(-1)"; with an empty source the text is "Error :timeout(-1)".
    /// </summary>
    public override string ToString()
    {
        StringBuilder sb = new StringBuilder();
        sb.Append("Error ");
        if (errSource != "")
        {
            sb.Append("from [");
            sb.Append(errSource);
            sb.Append("]");
        }
        sb.Append(":");
        sb.Append(errDescription);
        sb.Append("(");
        sb.Append(errNumber.ToString());
        sb.Append(")");
        return sb.ToString();
    }

    public bool IsOk()
    {
        return (errNumber == 0);
    }
    public bool HasError()
    {
        return (errNumber != 0);
    }

    public void Reset()
    {
        this.errDescription = "";
        this.errNumber = 0;
        this.errSource = "";
        this.errType = CESEnum_ErrType.Customed;
        this.errLocation = "";
        this.errMethodName = "";
    }
    /// <summary>
    /// The source is replaced only when a non-empty one is passed, so an earlier source survives;
    /// location and method name are left as they were, so call Reset first if stale values from an
    /// earlier exception must not remain.
    /// </summary>
    public void SetError(int errCode, string errMsg, string source = "", CESEnum_ErrType errType = CESEnum_ErrType.Customed)
    {
        this.errNumber = errCode;
        this.errDescription = errMsg;
        if (!string.IsNullOrEmpty(source))
        {
            this.errSource = source;
        }
        this.errType = errType;
    }
    /// <summary>
    /// Uses the fixed code -1 so HasError becomes true; source, location and method name keep
    /// whatever they held before.
    /// </summary>
    public void SetError(string errMsg, CESEnum_ErrType errType = CESEnum_ErrType.Customed)
    {
        this.errNumber = -1;
        this.errDescription = errMsg;
        this.errType = errType;
    }
    /// <summary>
    /// Takes message, source, stack trace and failing method name from the exception, and errType
    /// defaults to Undefined here rather than Customed. Passing errCode 0 records the details while
    /// IsOk still reports success.
    /// </summary>
    public void SetError(Exception ex, int errCode = -1, CESEnum_ErrType errType = CESEnum_ErrType.Undefined)
    {
        this.errDescription = ex.Message;
        this.errSource = ex.Source;
        this.errLocation = ex.StackTrace;
        this.errMethodName = ex.TargetSite == null ? "": ex.TargetSite.Name;
        this.errNumber = errCode;
        this.errType = errType;
    }

    /// <summary>
    /// Copies all six error fields, including an empty source, unlike the code-based overload; err
    /// must not be null.
    /// </summary>
    public void SetError(CESError err)
    {
        this.errDescription = err.ErrDescription;
        this.errNumber = err.ErrNumber;
        this.errSource = err.ErrSource;
        this.errType = err.ErrType;
        this.errLocation = err.ErrLocation;
        this.errMethodName = err.ErrMethodName;
    }

    // 用参数实例化errMsg中的@字符。
    public string GetErrMsg(string errMsg, params string[] pars)
    {
        string s = errMsg;
        for (int i = 0; i < pars.Length; i++)
        {
            int pos = s.IndexOf('@');
            if (pos <= 0)
                break;
            s = s.Substring(0, pos) + pars[i] + s.Substring(pos + 1);
        }
        return s;
    }
    /// <summary>
    /// Concatenates with no separator and leaves errNumber untouched, so it does not turn a success
    /// state into an error.
    /// </summary>
    public void AppendErrMsg(string errMsg)
    {
        this.errDescription += errMsg;
    }
    /// <summary>Takes on the error an operation left; false when there was one.</summary>
    public bool CheckExecIsOk(BribeNex.ESBaseObj obj, string location = "") { return CheckExecIsOk(obj.ErrInfo, location); }
    /// <summary>
    /// A null record counts as success; otherwise its number and description go through the
    /// overload below.
    /// </summary>
    public bool CheckExecIsOk(CESError err, string location = "") { return err == null || CheckExecIsOk(err.ErrNumber, err.ErrDescription, location); }
    /// <summary>
    /// On a nonzero number, the callee's code and message are recorded with location as the source,
    /// and an empty location keeps the previous source. Example: (5, "no rows", "Load") returns
    /// false and leaves ErrNumber 5 with source "Load".
    /// </summary>
    public bool CheckExecIsOk(int errNumber, string errDescription, string location = "")
    {
        if (errNumber == 0) return true;
        SetError(errNumber, errDescription, location);
        return false;
    }
}
/// <summary>
/// 程序内部错误异常，提供多个构造函数。
/// 请使用unchecked语句发起，然后assert捕获此异常
/// </summary>
[global::System.Serializable]
public class ESProgException : ApplicationException
{
    public ESProgException() { }
    public ESProgException(string message) : base(message) { }
    /// <summary>
    /// The message comes from ResourceExternal.ErrMsg with the code and parameters; the code itself
    /// is not stored on this exception.
    /// </summary>
    public ESProgException(int errCode, params string[] pars) : base(ResourceExternal.ErrMsg(errCode, pars)) { }
    public ESProgException(string message, Exception inner) : base(message, inner) { }
    /// <summary>
    /// Needed so the [Serializable] exception can be rebuilt by runtime serialization.
    /// </summary>
    protected ESProgException(
        global::System.Runtime.Serialization.SerializationInfo info,
        global::System.Runtime.Serialization.StreamingContext context)
        : base(info, context) { }
}
/// <summary>
/// 用户输入错误产生的异常，提供多个构造函数
/// 请使用check语句产生此异常，并配以适当的try-catch程序段
/// </summary>
[global::System.Serializable]
public class ESUserInputException : ApplicationException
{
    public ESUserInputException() { }
    public ESUserInputException(string message) : base(message) { }
    public ESUserInputException(int errCode, params string[] pars) : base(ResourceExternal.ErrMsg(errCode, pars)) { }
    public ESUserInputException(string message, Exception inner) : base(message, inner) { }
    protected ESUserInputException(
        global::System.Runtime.Serialization.SerializationInfo info,
        global::System.Runtime.Serialization.StreamingContext context)
        : base(info, context) { }
}
/// <summary>
/// 客户化错误产生的异常，提供多个构造函数
/// 请使用check语句产生此异常，并配以适当的try-catch程序段
/// </summary>
[global::System.Serializable]
public class ESCustomedException : ApplicationException
{
    public int errNumber;
    public ESCustomedException() { }
    public ESCustomedException(string message) : base(message) { }
    /// <summary>
    /// Unlike the other code-based constructors in this document, this one also stores the code in
    /// errNumber; the parameterless, message-only and inner-exception constructors leave it 0.
    /// </summary>
    public ESCustomedException(int errCode, params string[] pars) : base(ResourceExternal.ErrMsg(errCode, pars)) { errNumber = errCode; }
    public ESCustomedException(string message, Exception inner) : base(message, inner) { }
    protected ESCustomedException(
        global::System.Runtime.Serialization.SerializationInfo info,
        global::System.Runtime.Serialization.StreamingContext context)
        : base(info, context) { }
    /// <summary>
    /// Keeps the caller's message as is, without the ResourceExternal lookup, while still recording
    /// a number.
    /// </summary>
    public ESCustomedException(string message, int errNum) : base(message) { this.errNumber = errNum; }
}
[global::System.Serializable]
public class ESDBException : ApplicationException
{
    /// <summary>
    /// No constructor here assigns ErrNumber, including the code-based one, so it stays 0 unless it
    /// is set after construction.
    /// </summary>
    public int ErrNumber;
    public ESDBException() { }
    public ESDBException(string message) : base(message) { }
    public ESDBException(int errCode, params string[] pars) : base(ResourceExternal.ErrMsg(errCode, pars)) { }
    public ESDBException(string message, Exception inner) : base(message, inner) { }
    protected ESDBException(
        global::System.Runtime.Serialization.SerializationInfo info,
        global::System.Runtime.Serialization.StreamingContext context)
        : base(info, context) { }
}


public static class ComputerHelper
{
    //获取本机所有IP（包含IPv6）
    public static List<string> GetLocalIp()
    {
        // The fixed local aliases come first; Union then appends every unicast address of every
        // interface, IPv4 and IPv6, without duplicates, so a server name can be looked up in the
        // list.
        string[] result = { "127.0.0.1", "localhost", "." };
        var rst = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().SelectMany(x => x.GetIPProperties().UnicastAddresses)
                                                                                           .Select(x => x.Address.ToString());
        return result.Union(rst).Distinct().ToList();
    }
    /// <summary>
    /// 检查指定的Server是否在当前服务器
    /// </summary>
    /// <param name="server">目标服务器，如".","127.0.0.1","server-pc","192.168.1.44"</param>
    /// <returns></returns>
    public static bool IsLocalHost(string server)
    {
        // Null or empty names are never local; the overload below would throw on server.ToLower()
        // for null.
        if (string.IsNullOrEmpty(server))
        { 
            return false;
        }
        string computerName = "", ips = "";
        return IsLocalHost(server, ref computerName, ref ips);
    }
    /// <summary>
    /// 检查指定的Server是否在当前服务器
    /// </summary>
    /// <param name="server">目标服务器，如".","127.0.0.1","server-pc","192.168.1.44"</param>
    /// <returns></returns>
    /// <param name="computerName">计算机名称</param>
    /// <param name="ips">IP列表</param>
    public static bool IsLocalHost(string server,ref string computerName, ref string ips)
    {
        // The outputs are cleared first, so an early false return still leaves them empty.
        computerName = "";
        ips = "";

        string hostName = System.Net.Dns.GetHostName();
        System.Net.IPAddress[] addrs = System.Net.Dns.GetHostAddresses(hostName);
        // Gives up only when both the host name and its address list are empty.
        if (string.IsNullOrEmpty(hostName) && addrs.Length == 0)
        {
            return false;
        }

        computerName = hostName;
        StringBuilder sb = new StringBuilder();
        string[] localAddrsField = new string[addrs.Length];
        // Builds the comma-separated list returned through ips, for example "a,b" for two
        // addresses, and keeps the strings for the exact comparison below.
        for (int i = 0; i < addrs.Length; i++)
        {
            localAddrsField[i] = addrs[i].ToString();
            if (i > 0)
            {
                sb.Append(",");
            }
            sb.Append(localAddrsField[i]);
        }
        ips = sb.ToString();
        
        //1.上面是获取当前机器的名称、IP
 
        //查看服务器是否为127.0.0.1，或者localhost，默认情况下认为server是本地服务器
        if (server == "." || server == "127.0.0.1" || server.ToLower() == "localhost")
        {
            return true;
        }
        string localServerName = server;
        // A name written as host\instance is reduced to its host part, so "PC1\inst" is compared
        // as "PC1".
        int offset = server.IndexOf("\\");
        if (offset >= 0)
        {
            localServerName = server.Substring(0, offset);
        }

        // Host names are compared without regard to case; the "." test also catches ".\instance"
        // after the instance part has been removed.
        if (localServerName.ToLower() == hostName.ToLower() || localServerName.ToLower() == ".") 
        {
            return true;
        }

        // Addresses are compared as exact strings against IPAddress.ToString output, with no
        // normalization.
        for (int i = 0; i < localAddrsField.Length; i++)
        {
            if (localServerName == localAddrsField[i])
            {
                return true;
            }
        }

        return false;
    }
    /// <summary>
    /// 获取当前计算机名
    /// </summary>
    /// <returns></returns>
    public static string GetComputerName()
    {
       return System.Net.Dns.GetHostName();
    }


    /// <summary>
    /// 获取当前计算机所有的IP地址。
    /// </summary>
    /// <returns></returns>
    public static string GetIps()
    {
        string localhost_name = ComputerHelper.GetComputerName();

        System.Net.IPAddress[] localIPs = System.Net.Dns.GetHostAddresses(localhost_name);

        List<string> IpList = new List<string>();
        
        for (int i = 0; i < localIPs.Length; i++)
        {
            // IPv6 link-local addresses are skipped, while other IPv6 and all IPv4 addresses are
            // kept and joined with '|', unlike the comma list built by IsLocalHost.
            if (localIPs[i].IsIPv6LinkLocal) continue;
            IpList.Add(localIPs[i].ToString());
        }

        return string.Join("|", IpList.ToArray());
    }
    /// <summary>
    /// 获取当前计算机的MAC地址，如果是多个网卡，用|分隔,不支持IPv6 
    /// </summary>
    /// <returns></returns>
    public static string GetMacAddr()
    {
        List<string> macList = new List<string>();

        foreach (System.Net.NetworkInformation.NetworkInterface nic in System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces())
        {
            // Only Ethernet interfaces that are up contribute; wireless, loopback and down
            // adapters are skipped, so the result can be an empty string.
            if (nic.NetworkInterfaceType != System.Net.NetworkInformation.NetworkInterfaceType.Ethernet
                || nic.OperationalStatus != System.Net.NetworkInformation.OperationalStatus.Up)
            {
                continue;
            }
            // Each address becomes colon-separated two-digit uppercase hex bytes; for example,
            // bytes 0, 26 and 43 give "00:1A:2B".
            macList.Add(string.Join(":", nic.GetPhysicalAddress().GetAddressBytes().Select(x => x.ToString("X2"))));
        }
 
        return string.Join("|", macList);
    }


    /// <summary>
    /// 确定Ip是否属于指定的范围(支持IPv4的格式)
    /// </summary>
    /// <param name="ip">需要检查的IP地址</param>
    /// <param name="patternList">192.168.1.1 | ~192.168.2.1-12 | ~192.168.3.* | #1.2.3.4-23</param>
    /// <returns>true表示属于范围，false表示不属于范围</returns>
    public static bool CheckIpValid(string ip, string patternList)
    {
        string pattern = patternList;
        // Entries are not trimmed here because CheckOneIpPattern removes spaces itself. The loop
        // stops at the first matching entry. An empty list yields one empty entry, which matches
        // only an empty ip.
        string[] patterns = pattern.Split('|');

        int cnt = patterns.Length;
        bool result = false;
        for (int index = 0; index < cnt; index++)
        {
            string item = patterns[index];
            if (CheckOneIpPattern(ip, item))
            {
                result = true;
                break;
            }
        }
        return result;
    }

    /// <summary>
    /// 确定Ip是否符合一条特定规则
    /// true:ip属于指定的地址范围。例如checkIp("192.168.1.2",{192.168.0.0-192.168.1.255}) 就返回true
    /// false:ip不属于指定的地址范围
    /// </summary>
    /// <param name="ip"></param>
    /// <param name="srcPattern"></param>
    /// <returns>bool</returns>
    private static bool CheckOneIpPattern(string ip, string srcPattern)
    {
        bool returnValue;
        string pattern = ip.Replace(" ", "");/* 如果ip地址中有空格就替换成空*/
        string patternSrc = srcPattern.Replace(" ", "");

        // An exact match succeeds once spaces are removed from both sides.
        if (pattern == patternSrc)
        {  /*如果ip地址和比较范围做全等比较*/
            return true;
        }

        returnValue = false;
        // Both strings are split at their last dot into a prefix and a final part, and the
        // prefixes must be identical, so a range or wildcard covers only the last octet.
        int pos = pattern.LastIndexOf(".");
        if (pos < 0)
        {
            return false;
        }
        string pattern1 = pattern.Substring(0, pos); /* 获得ip地址的前部分*/
        string tail = pattern.Substring(pos + 1); /* 获得ip地址的后半部分*/
        pos = patternSrc.LastIndexOf(".");	/*  从比较pattern中获得后半部分 */
        if (pos < 0)
        {
            return false;
        }
        string patternSrc1 = patternSrc.Substring(0, pos);
        string tailSrc = patternSrc.Substring(pos + 1);
        /*比较前面的ip地址部分*/
        if (pattern1 != patternSrc1)
        {
            return false;
        }
        if (tailSrc == "*")
        {  /*后半部分是否是*/
            returnValue = true;
        }
        else
        {   /*比较ip尾数部分范围*/
            // A final part that is neither '*' nor contains '-' can match only through the exact
            // comparison above.
            pos = tailSrc.IndexOf('-');
            if (pos < 0)
            {
                return false;
            }
            String tailSrc2 = tailSrc.Substring(0, pos);
            String tailSrc3 = tailSrc.Substring(pos + 1);
            // Both bounds are inclusive and are converted through Pubfunc.ToInt before comparison.
            if (Pubfunc.ToInt(tail) >= Pubfunc.ToInt(tailSrc2) &&
                Pubfunc.ToInt(tail) <= Pubfunc.ToInt(tailSrc3))
            {
                returnValue = true;
            }
        }
        return returnValue;
    }
} 

public static class StringUtils
{
    /// <summary>
    /// Lets the caller pick a comparison such as StringComparison.OrdinalIgnoreCase; an empty
    /// toCheck gives true because IndexOf returns 0 for an empty string, and a null source throws.
    /// </summary>
    public static bool Contains(this string source, string toCheck, StringComparison comp)
    {
        return source.IndexOf(toCheck, comp) >= 0;
    }
}

/// <summary>
/// A value type, so a change made to a copy, such as one read out of a list, does not reach the
/// original.
/// </summary>
[System.Serializable]
public struct CESTypeConnState
{
    public String db;
    public int isLocal;

    public String server;//服务器IP 
    public int port;        //服务器端口号
    public String dtcHost;

    public String dbServer;     //数据库所在服务器IP (使用内部代理，用这个，对内用这个）
    public int dbPort;          //数据库所在IP端口号（使用内部代理，用这个，对内用这个）

    public String uid;//数据库用户名
    public String pwd;//数据库密码（当pwdPlain==1时，因为是加密的，所以先要解码后才能访问数据库。如果pwdPlain==0，或者不存在本字段，则直接用。）
    public Int16 pwdPlain;//本字段表示，是否需要用特定算法对pwd进行解码后才用来访问数据库。0表示不用解码，1表示需要解码。
    //*****对于allinone版本来说，这两个字段没有用，需要使用CESConfig.LOGON_INFO中的数据进行解码密码后方可访问CA数据库。

    public CLDBCommon.DBMSTypes dbmsType;       //=DB_MSSQL
    public CLDBCommon.EnumDriverType dbDriverType;//默认取WebLoack的配置

    public string token;           //认证后的Token值，优先以这个链接SSDB应用服务。
    public Int16 assigned;        //该sessionid已经被认证过，如果已被认证过，则client端不需要再提交认证。
    public bool isWeb;              //标识连接串用于web访问。SSDB客户端应用会赋值TRUE，默认为FALSE

    public CESTypeConnState_LoginInfo loginInfo;

    public CESTypeConnState_ClientInfo clientInfo;

    public int dbMajorVersion;
    public string webLocalDBKey;
    public CLDBCommon.ProxyInfo proxy;

    //内部函数。将proxy的值返回成字符串
    public string getProxyInfo()
    {
        // Because this is a struct method, the default proxy is stored on the instance the call is
        // made on. The result is the proxy type as an integer, then server, port, user name and
        // password, joined by "||~~||", and a null field gives an empty segment.
        if (proxy == null)
            proxy = new CLDBCommon.ProxyInfo();

        return (int)proxy.type + "||~~||" + proxy.server + "||~~||" + proxy.port + "||~~||" + proxy.userName + "||~~||" + proxy.userPwd;
    }
}

/// <summary>
/// Ids default to 0 and text fields to empty strings rather than null.
/// </summary>
public class CESType_Operator
{ 
    public int UserId = 0;
    public string UserLogin = "";
    public string UserName = "";
    public int DeptId = 0;
    public string DeptName = "";
    public int AgentId = 0;
    public string AgentName = "";
    public string OpenId = "";
}
