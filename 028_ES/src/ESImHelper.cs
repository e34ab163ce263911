/*
 * Builds instant-message and sync messages as XML and delivers them over TCP. cIMA sends a
 * cMsgInfo synchronously through a DBAgent. Its static methods serialize a cMsgInfoNew, work out
 * the target address and port on the calling thread, and pass "ip|port|xml" to a background thread
 * that writes the UTF-8 bytes to a socket, either directly or through an HTTP proxy. The first
 * connection state seen with a non-none proxy is stored in static fields and used by later static
 * sends. cMsgInfo, cMsgInfoNew and SyncMsg each convert themselves to and from their own XML
 * layout; UserInfo, MsgInfo and DistServer only carry data.
 */
using System;
using System.Linq;
using System.Text;
using CLDBCommon;
using System.Net;
using System.Threading;
using System.Net.Sockets;
using PELLEVIA;

public class cIMA : ESBaseObj
{
    /// <summary>
    /// Set to true once a static send sees a state with a real proxy, and never reset in this
    /// class, so later sends keep routing through that captured proxy.
    /// </summary>
    static private bool _isProxy = false;
    /// <summary>
    /// Starts as a none-type proxy, so SendMsgToServer connects directly until a proxy has been
    /// captured.
    /// </summary>
    static private ProxyInfo _proxy = new ProxyInfo(ProxyType.proxyNone, "", 0, "", "");
    private CLDBCommon.DBMSTypes _dbms;
    public override CLDBCommon.DBMSTypes DBMSType2 { get => _dbms; set => _dbms = value; }
    /// <summary>The message sent without a proxy.</summary>
    public bool SendMsg(string server, int port, cMsgInfo msg) { return SendMsg(server, port, null, msg); }

    /// <summary>
    /// Synchronous send. It uses the caller's DBAgent or a new one, points it at "server:port"
    /// through the given proxy (null from the short overload), and sends msg.ToXml(). It returns
    /// true on success. Any failure, including the agent returning false, is recorded with SetErr
    /// and returns false.
    /// </summary>
    public bool SendMsg(string server, int port, ProxyInfo proxy, cMsgInfo msg, DBAgent dbAgent = null)
    {
        DBAgent dac = null;
        if (dbAgent == null)
            dac = new DBAgent();
        else
            dac = dbAgent;
        try
        {
            // For example, server "hostA" and port 8080 give the address "hostA:8080".
            dac.Init(string.Concat(server, ":", port), proxy);
            if (!dac.SendMsg(msg.ToXml()))
                throw new ESCustomedException(dac.ErrDesc, dac.ErrNum);
            return true;
        }
        catch (Exception err)
        {
            // The message XML is appended to the error detail, so the payload that failed is kept
            // along with the cause.
            int num = 39300;//发送即时消息时出现错误！[{0}]
            SetErr(num, err.Message + ", " + msg.ToXml());
            return false;
        }
        finally
        {
            // The agent is disposed in every case, including an agent the caller passed in.
            if (dac != null)
                dac.Dispose();
        }
    }
    /// <summary>
    /// Fire-and-forget request that asks the IM server to end the sessions in sesIds. It returns as
    /// soon as the background thread starts, so the caller learns nothing about delivery.
    /// </summary>
    static public void SendTerminateSessionMsg2GalteNia(CESTypeConnState st, string sesIds)
    {
        // Only the first state that carries a non-none proxy is captured. Once _isProxy is true,
        // proxies in later states are ignored.
        if (st.proxy != null && st.proxy.type != ProxyType.proxyNone && !_isProxy)
        {
            lock (_proxy)
            {
                _proxy = st.proxy;
                _isProxy = true;
            }
        }
        cMsgInfoNew m = new cMsgInfoNew();
        m.MsgInfo.StopSesIds = sesIds.ToString();
        m.MsgInfo.ESop = CESEnum_IMesop.esopSesTerminate;
        // The thread gets a single string "ip|port|xml", which SendMsgToImServer splits back into
        // its parts.
        Thread t = new Thread(new ParameterizedThreadStart(SendMsgToImServer));
        t.IsBackground = true;
        // GetIp and GetImServePort run here on the calling thread. Any DNS lookup, settings query,
        // or exception they raise therefore happens before the thread starts.
        t.Start(GetIp(st.server) + "|" + GetImServePort(st) + "|" + m.ToXml());
    }
    /// <summary>
    /// Sends a notification that sets only the operation code; all other message fields keep their
    /// defaults.
    /// </summary>
    public static void SendMsgNotify(CESTypeConnState st, CESEnum_IMesop msgType)
    {
        if (st.proxy != null && st.proxy.type != ProxyType.proxyNone && !_isProxy)
        {
            lock (_proxy)
            {
                _proxy = st.proxy;
                _isProxy = true;
            }
        }
        cMsgInfoNew m = new cMsgInfoNew();
        m.MsgInfo.ESop = msgType; 
        Thread t = new Thread(new ParameterizedThreadStart(SendMsgToImServer));
        t.IsBackground = true;
        t.Start(GetIp(st.server) + "|" + GetImServePort(st) + "|" + m.ToXml());
    }
    /// <summary>
    /// Overload for a message the caller has already built; proxy capture and background sending
    /// work the same way as in the other overload.
    /// </summary>
    public static void SendMsgNotify(CESTypeConnState st, cMsgInfoNew m)
    {
        if (st.proxy != null && st.proxy.type != ProxyType.proxyNone && !_isProxy)
        {
            lock (_proxy)
            {
                _proxy = st.proxy;
                _isProxy = true;
            }
        }
        Thread t = new Thread(new ParameterizedThreadStart(SendMsgToImServer));
        t.IsBackground = true;
        t.Start(GetIp(st.server) + "|" + GetImServePort(st) + "|" + m.ToXml());
    }
    /// <summary>
    /// Finds the address to send to. A local-host server maps to loopback. An IP literal is
    /// returned unchanged. Any other name is resolved by GetIpFromDomain.
    /// </summary>
    public static string GetIp(string server)
    {
        //如果是连接机则向服务器发，否则向本机发
        if (ComputerHelper.IsLocalHost(server))
            return "127.0.0.1";
        IPAddress ip;
        if (!IPAddress.TryParse(server, out ip))
            return GetIpFromDomain(server);
        else
            return server;

    }
    /// <summary>
    /// Opens a settings repository on the connection state, reads the IM configuration, and asks it
    /// for the port that belongs to st.server. A null configuration raises the repository's error
    /// instead.
    /// </summary>
    static int GetImServePort(CESTypeConnState st)//获取求助服务端口
    {
        var esDb = new ESSysSettingRepo();
        esDb.Connect(st, "","");
        var im = esDb.GetIm();
        if (im == null)
            ESBaseObj.ThrowError1(esDb.ErrInfo);
        return im.GetConnPort(st.server);
    }
    static void SendMsgToImServer(object paramObj)
    {
        string[] paraStrs = paramObj.ToString().Split(new char[] { '|' }, 3);
        SendMsgToServer(paraStrs[0], int.Parse(paraStrs[1]), paraStrs[2]);
    }
    /// <summary>
    /// Returns the first IPv4 address in the DNS result. If the result holds no IPv4 address, the
    /// domain text is returned unchanged.
    /// </summary>
    static string GetIpFromDomain(string domain)
    {
        IPHostEntry hosts = Dns.GetHostEntry(domain);
        foreach (var host in hosts.AddressList)
        {
            if (host.AddressFamily == AddressFamily.InterNetwork)
                return host.ToString();
        }
        return domain;
    }
    /// <summary>
    /// Opens a new TCP connection, writes s as UTF-8, then shuts the socket down in both
    /// directions. Every exception is caught and dropped, so the background thread ends quietly and
    /// the caller gets no signal.
    /// </summary>
    private static void SendMsgToServer(string ip, int port, string s)
    {
        try
        {
            Socket socketClient;
            // Uses the static proxy captured by the public send methods, so every send after the
            // capture goes through it.
            if (_proxy.type != ProxyType.proxyNone)
            {
                socketClient = HttpSocket.connectViaHTTPProxy(ip, port, _proxy.server, _proxy.port, _proxy.userName, _proxy.userPwd);
            }
            else
            {
                // Parse needs an address literal; GetIp supplies one for local, literal and
                // IPv4-resolved hosts.
                var addr = System.Net.IPAddress.Parse(ip);
                var point = new System.Net.IPEndPoint(addr, port);
                socketClient = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                //连接服务器，可以用Connect也可以用BeginConnect，共有三个参数，其中第二个参数IPEndPoint是包括ip和端口号的。           
                socketClient.Connect(point);
            }
            //发送数据，发送数据不需要异步线程。
            byte[] buffer = System.Text.Encoding.UTF8.GetBytes(s);
            socketClient.Send(buffer);
            socketClient.Shutdown(System.Net.Sockets.SocketShutdown.Both);
        }
        catch (Exception)
        {
        }
    }
}
/// <summary>
/// Message whose XML root is named by Tag, with esop, subject and body children; enum values travel
/// as their integer codes.
/// </summary>
public class cMsgInfo : ESBaseObj
{
    private CLDBCommon.DBMSTypes _dbms;
    public override CLDBCommon.DBMSTypes DBMSType2 { get => _dbms; set => _dbms = value; }
    public string Tag = "";
    //Msg Property
    public CESEnum_IMmsgType MsgType;
    public string FromJid = "";
    public string FromDisp = "";
    public string ToJid = "";
    //ESMsgInfo Property
    public CESEnum_IMesop ESop;
    public string Subject = "";
    public string Body = "";
    public string ESRcId = "";
    public string ESWiId = "";
    public string BackWi = "";
    public string StopSesIds = "";//停止的会话csvId
    //op Property
    public CESEnum_IMmsgOp Op;
    public string Id = "";
    /// <summary>
    /// For ToXml this document only creates nodes; FromXml reloads it with the incoming text.
    /// </summary>
    System.Xml.XmlDocument _xDoc = new System.Xml.XmlDocument();
    public cMsgInfo()
    {
        Tag = "message";
    }
    /// <summary>
    /// Puts type, from, fromDisp and to on the root element. The esop child holds the numeric op
    /// code as its text, with rcId, wiId, backWi and stopSesIds as attributes. Subject and body
    /// follow as text children. On failure it calls SetErr and returns "". Op and Id are not
    /// written.
    /// </summary>
    public string ToXml()
    {
        try
        {
            System.Xml.XmlElement xEMsg, xEP;
            xEMsg = _xDoc.CreateElement(Tag);
            xEMsg.SetAttribute("type", ((int)MsgType).ToString());
            xEMsg.SetAttribute("from", FromJid);
            xEMsg.SetAttribute("fromDisp", FromDisp);
            xEMsg.SetAttribute("to", ToJid);
            xEP = _xDoc.CreateElement("esop");
            xEP.SetAttribute("rcId", ESRcId);
            xEP.SetAttribute("wiId", ESWiId);
            xEP.InnerText = ((int)ESop).ToString();
            xEP.SetAttribute("backWi", BackWi);
            xEP.SetAttribute("stopSesIds", StopSesIds);
            xEMsg.AppendChild(xEP);
            xEP = _xDoc.CreateElement("subject");
            xEP.InnerText = Subject;
            xEMsg.AppendChild(xEP);
            xEP = _xDoc.CreateElement("body");
            xEP.InnerText = Body;
            xEMsg.AppendChild(xEP);
            return xEMsg.OuterXml;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return "";
        }
    }
    /// <summary>
    /// Returns false with the error set when the input is empty or not well-formed XML. Optional
    /// attributes overwrite a field only when they are non-empty, so values already in the object
    /// survive when an attribute is missing.
    /// </summary>
    public bool FromXml(string s)
    {
        try
        {
            if (string.IsNullOrEmpty(s)) return false;
            try
            {
                _xDoc.LoadXml(s);
            }
            catch (Exception ex)
            {
                SetErr(ex);
                return false;
            }
            System.Xml.XmlElement xEMsg = _xDoc.DocumentElement;
            Tag = xEMsg.Name;
            // A missing or non-numeric type attribute makes int.Parse throw, and the outer catch
            // then returns false.
            MsgType = (CESEnum_IMmsgType)int.Parse(xEMsg.GetAttribute("type"));
            if (!string.IsNullOrEmpty(xEMsg.GetAttribute("from"))) FromJid = xEMsg.GetAttribute("from");
            if (!string.IsNullOrEmpty(xEMsg.GetAttribute("fromDisp"))) FromDisp = xEMsg.GetAttribute("fromDisp");
            if (!string.IsNullOrEmpty(xEMsg.GetAttribute("to"))) ToJid = xEMsg.GetAttribute("to");
            if (xEMsg.SelectSingleNode("esop") != null)
            {
                System.Xml.XmlElement xE = (System.Xml.XmlElement)xEMsg.SelectSingleNode("esop");
                // When an esop element is present, its text must be an integer, or the outer catch
                // returns false.
                ESop = (CESEnum_IMesop)int.Parse(xE.InnerText);
                if (!string.IsNullOrEmpty(xE.GetAttribute("rcId"))) ESRcId = xE.GetAttribute("rcId");
                if (!string.IsNullOrEmpty(xE.GetAttribute("wiId"))) ESWiId = xE.GetAttribute("wiId");
                if (!string.IsNullOrEmpty(xE.GetAttribute("backWi"))) BackWi = xE.GetAttribute("backWi");
                if (!string.IsNullOrEmpty(xE.GetAttribute("stopSesIds"))) StopSesIds = xE.GetAttribute("stopSesIds");
            }
            System.Xml.XmlNode xEle = xEMsg.SelectSingleNode("subject");
            if (xEle != null)
                Subject = xEle.InnerText;
            xEle = xEMsg.SelectSingleNode("body");
            if (xEle != null)
                Body = xEle.InnerText;
            if (xEMsg.SelectSingleNode("op") != null)
            {
                System.Xml.XmlElement xE = (System.Xml.XmlElement)xEMsg.SelectSingleNode("op");
                // Op and Id come only from an optional op child, which ToXml never writes.
                if (!string.IsNullOrEmpty(xE.InnerText)) Op = (CESEnum_IMmsgOp)int.Parse(xE.InnerText);
                if (!string.IsNullOrEmpty(xE.GetAttribute("id"))) Id = xE.GetAttribute("id");
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }
}
/// <summary>
/// Identity of one connected client; its string helpers build keys and addresses from these fields.
/// </summary>
public class UserInfo
{
    public string SessionId;
    public string Uid;
    public string Server;
    public string Db;
    public string ClientIp;
    public int ClientPort;
    public string UserLogin;
    public string UserName;
    public bool IsIm;
    public string ToJid;
    public string Addr()
    {
        return ClientIp + ":" + ClientPort;
    }
    public string Jid()
    {
        // Joins six fields with "|". For example, uid "u", server "s", db "d", session "x", ip "i"
        // and port 80 give "u|s|d|x|i|80".
        return Uid + "|" + Server + "|" + Db + "|" + SessionId + "|" + ClientIp + "|" + ClientPort;
    }
    public string UserKey()
    {
        // Lowercased, so "Admin:DB1" and "admin:db1" give the same key.
        return (Uid + ":" + Db).ToLower();
    }
    public UserInfo() { }
    public UserInfo(string sId, string uid, string srv, string db, string ip, int pt, string uL, string uN, bool isIm)
    {
        SessionId = sId;
        Uid = uid;
        Server = srv;
        Db = db;
        ClientIp = ip;
        ClientPort = pt;
        UserLogin = uL;
        UserName = uN;
        IsIm = isIm;
    }
}
public class MsgInfo
{
    public string Body;
    public CESEnum_IMesop ESop;
    public string StopSesIds;
    public CESEnum_ImQSourceType SourceType;
    public string SourceId;
    public string FromDisp;
}
/// <summary>
/// Newer message layout: a Message root with a UserInfo element and a MsgInfo element, the MsgInfo
/// element holding the Body.
/// </summary>
public class cMsgInfoNew
{
    public UserInfo UserInfo = new UserInfo();
    public MsgInfo MsgInfo = new MsgInfo();
    System.Xml.XmlDocument _xDoc = new System.Xml.XmlDocument();
    /// <summary>
    /// Writes the user attributes (not ClientIp or ClientPort) and the MsgInfo attributes, with
    /// ESop and SourceType as integers. Body goes in a child of MsgInfo. Exceptions are rethrown.
    /// </summary>
    public string ToXml()
    {
        try
        {
            System.Xml.XmlElement xEMsg, xEUser, xEMsgInfo, xEBody;
            xEMsg = _xDoc.CreateElement("Message");
            //处理UserInfo
            xEUser = _xDoc.CreateElement("UserInfo");
            xEUser.SetAttribute("SessionId", UserInfo.SessionId);
            xEUser.SetAttribute("Uid", UserInfo.Uid);
            xEUser.SetAttribute("Server", UserInfo.Server);
            xEUser.SetAttribute("Db", UserInfo.Db);
            xEUser.SetAttribute("UserLogin", UserInfo.UserLogin);
            xEUser.SetAttribute("UserName", UserInfo.UserName);
            // Written as "1" or "0"; FromXml treats only "1" as true.
            xEUser.SetAttribute("IsIm", UserInfo.IsIm ? "1" : "0");
            xEUser.SetAttribute("ToJid", UserInfo.ToJid);
            xEMsg.AppendChild(xEUser);
            //处理MsgInfo
            xEMsgInfo = _xDoc.CreateElement("MsgInfo");
            xEMsgInfo.SetAttribute("ESop", ((int)MsgInfo.ESop).ToString());
            xEMsgInfo.SetAttribute("StopSesIds", MsgInfo.StopSesIds);
            xEMsgInfo.SetAttribute("SourceType", ((int)MsgInfo.SourceType).ToString());
            xEMsgInfo.SetAttribute("SourceId", MsgInfo.SourceId);
            xEMsgInfo.SetAttribute("FromDisp", MsgInfo.FromDisp);
            xEMsg.AppendChild(xEMsgInfo);
            xEBody = _xDoc.CreateElement("Body");
            xEBody.InnerText = MsgInfo.Body;
            xEMsgInfo.AppendChild(xEBody);
            return xEMsg.OuterXml;
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }
    /// <summary>
    /// Replaces UserInfo and MsgInfo with fresh objects first, so any attribute missing from the
    /// XML leaves that field at its default instead of keeping the old value. Empty input returns
    /// false. Parse errors propagate to the caller.
    /// </summary>
    public bool FromXml(string s)
    {
        try
        {
            if (string.IsNullOrEmpty(s)) return false;
            try
            {
                _xDoc.LoadXml(s);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            System.Xml.XmlElement xEMsg = _xDoc.DocumentElement;
            UserInfo = new UserInfo();
            MsgInfo = new MsgInfo();
            System.Xml.XmlElement xEUser = (System.Xml.XmlElement)xEMsg.SelectSingleNode("UserInfo");
            System.Xml.XmlElement xEMsgInfo = (System.Xml.XmlElement)xEMsg.SelectSingleNode("MsgInfo");
            //处理UserInfo
            if (xEUser.HasAttribute("SessionId")) UserInfo.SessionId = xEUser.GetAttribute("SessionId");
            if (xEUser.HasAttribute("Uid")) UserInfo.Uid = xEUser.GetAttribute("Uid");
            if (xEUser.HasAttribute("Server")) UserInfo.Server = xEUser.GetAttribute("Server");
            if (xEUser.HasAttribute("Db")) UserInfo.Db = xEUser.GetAttribute("Db");
            if (xEUser.HasAttribute("ClientIp")) UserInfo.ClientIp = xEUser.GetAttribute("ClientIp");
            // Read when present, although ToXml does not write ClientIp or ClientPort.
            if (xEUser.HasAttribute("ClientPort")) UserInfo.ClientPort = int.Parse(xEUser.GetAttribute("ClientPort"));
            if (xEUser.HasAttribute("UserLogin")) UserInfo.UserLogin = xEUser.GetAttribute("UserLogin");
            if (xEUser.HasAttribute("UserName")) UserInfo.UserName = xEUser.GetAttribute("UserName");
            if (xEUser.HasAttribute("IsIm")) UserInfo.IsIm = xEUser.GetAttribute("IsIm") == "1";
            if (xEUser.HasAttribute("ToJid")) UserInfo.ToJid = xEUser.GetAttribute("ToJid");
            //处理MsgInfo
            if (xEMsgInfo.HasAttribute("ESop")) MsgInfo.ESop = (CESEnum_IMesop)int.Parse(xEMsgInfo.GetAttribute("ESop"));
            if (xEMsgInfo.HasAttribute("StopSesIds")) MsgInfo.StopSesIds = xEMsgInfo.GetAttribute("StopSesIds");
            if (xEMsgInfo.HasAttribute("SourceType")) MsgInfo.SourceType = (CESEnum_ImQSourceType)int.Parse(xEMsgInfo.GetAttribute("SourceType"));
            if (xEMsgInfo.HasAttribute("SourceId")) MsgInfo.SourceId = xEMsgInfo.GetAttribute("SourceId");
            if (xEMsgInfo.HasAttribute("FromDisp")) MsgInfo.FromDisp = xEMsgInfo.GetAttribute("FromDisp");
            // Body is looked up inside MsgInfo, which matches where ToXml nests it.
            System.Xml.XmlNode xEle = xEMsgInfo.SelectSingleNode("Body");
            if (xEle != null)
                MsgInfo.Body = xEle.InnerText;
            return true;
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }
}
/// <summary>
/// Settings for one distribution server, carried inside SyncMsg.
/// </summary>
public class DistServer
{
    private string _DistServerName;
    private string _DistServerIp;
    private int _DistServerPort;
    private string _WinLogin;
    private string _WinPwd;
    private string _RootPath;
    /// <summary>
    /// 分布服务器名称
    /// </summary>
    public string DistServerName { get => _DistServerName; set => _DistServerName = value; }
    /// <summary>
    /// 分布服务器Ip
    /// </summary>
    public string DistServerIp { get => _DistServerIp; set => _DistServerIp = value; }
    /// <summary>
    /// 分布服务器端口
    /// </summary>
    public int DistServerPort { get => _DistServerPort; set => _DistServerPort = value; }
    /// <summary>
    /// 管理员账户
    /// </summary>
    public string WinLogin { get => _WinLogin; set => _WinLogin = value; }
    /// <summary>
    /// 管理员密码
    /// </summary>
    public string WinPwd { get => _WinPwd; set => _WinPwd = value; }
    /// <summary>
    /// 工作目录(e.g ESData)
    /// </summary>
    public string RootPath { get => _RootPath; set => _RootPath = value; }
}
/// <summary>
/// Sync-operation message. ClientIp and ClientPort feed only Addr and are not part of the XML.
/// </summary>
public class SyncMsg
{
    public string Db;
    public string ClientIp;
    public int ClientPort;
    public CESEnum_Syncop Op;
    public string SubServerName;
    public string SubServerNo;
    public string Err;
    /// <summary>
    /// 分布服务器
    /// </summary>
    public DistServer DistServer = new DistServer();
    public string Addr()
    {
        return ClientIp + ":" + ClientPort;
    }
    System.Xml.XmlDocument _xDoc = new System.Xml.XmlDocument();
    /// <summary>
    /// Writes Op as its integer code plus Db, SubServerName, SubServerNo and Err on the Message
    /// root. The DistServer fields go in one child element, with the port as text.
    /// </summary>
    public string ToXml()
    {
        try
        {
            System.Xml.XmlElement xEMsg, xEMsgInfo;
            xEMsg = _xDoc.CreateElement("Message");//消息报文
            xEMsg.SetAttribute("Op", ((int)Op).ToString());
            xEMsg.SetAttribute("Db", Db);
            xEMsg.SetAttribute("SubServerName", SubServerName);
            xEMsg.SetAttribute("SubServerNo", SubServerNo);
            xEMsg.SetAttribute("Err", Err);
            //DistServer
            xEMsgInfo = _xDoc.CreateElement("DistServer");
            xEMsgInfo.SetAttribute("DistServerName", DistServer.DistServerName);
            xEMsgInfo.SetAttribute("DistServerIp", DistServer.DistServerIp);
            xEMsgInfo.SetAttribute("DistServerPort", DistServer.DistServerPort.ToString());
            xEMsgInfo.SetAttribute("WinLogin", DistServer.WinLogin);
            xEMsgInfo.SetAttribute("WinPwd", DistServer.WinPwd);
            xEMsgInfo.SetAttribute("RootPath", DistServer.RootPath);
            xEMsg.AppendChild(xEMsgInfo);
            return xEMsg.OuterXml;
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }
    /// <summary>
    /// Reads each attribute through Pubfunc.getNodeAttr, passing 0 or "" as the fallback. Empty
    /// input returns false. Other errors are rethrown.
    /// </summary>
    public bool FromXml(string s)
    {
        try
        {
            if (string.IsNullOrEmpty(s)) return false;
            try
            {
                _xDoc.LoadXml(s);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            System.Xml.XmlElement xEMsg = _xDoc.DocumentElement;
            // A fresh DistServer is created before it is filled, so values from an earlier parse
            // do not carry over.
            DistServer = new DistServer();
            System.Xml.XmlElement xEUser = (System.Xml.XmlElement)xEMsg.SelectSingleNode("DistServer");
            Op = (CESEnum_Syncop)Pubfunc.getNodeAttr(xEMsg, "Op", 0);
            Db = Pubfunc.getNodeAttr(xEMsg, "Db", "");
            SubServerName = Pubfunc.getNodeAttr(xEMsg, "SubServerName", "");
            SubServerNo = Pubfunc.getNodeAttr(xEMsg, "SubServerNo", "");
            Err = Pubfunc.getNodeAttr(xEMsg, "Err", "");
            //处理DistServer
            DistServer.DistServerName = Pubfunc.getNodeAttr(xEUser, "DistServerName", "");
            DistServer.DistServerIp = Pubfunc.getNodeAttr(xEUser, "DistServerIp", "");
            DistServer.DistServerPort = Pubfunc.getNodeAttr(xEUser, "DistServerPort", 0);
            DistServer.WinLogin = Pubfunc.getNodeAttr(xEUser, "WinLogin", "");
            DistServer.WinPwd = Pubfunc.getNodeAttr(xEUser, "WinPwd", "");
            DistServer.RootPath = Pubfunc.getNodeAttr(xEUser, "RootPath", "");
           
            return true;
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }
}
