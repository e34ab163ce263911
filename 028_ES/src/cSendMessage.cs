/*
 * Sends ES operation messages through one shared static client, using the server, port, schema and
 * proxy stored by Init. Init must run first; otherwise messages go to an empty server on port 0.
 * SendESMsg fills a cMsgInfo, builds the sender id with ConJid, and turns a failed send into an
 * ESCustomedException carrying the client's error.
 */
using CLDBCommon;

public static class  cSendMessage
{
    static ProxyInfo m_oProxy;
    static cIMA m_oClient = new cIMA();
    static string m_oServer = "";
    static int m_oPort = 0;
    static string m_oSchema = "";

    public static void Init(string server, int port, ProxyInfo proxy, string db = "")
    {
        m_oServer = server;
        m_oPort = port;
        m_oSchema = db;
        m_oProxy = proxy;
    }

    public static void SendESMsg(CESEnum_IMesop esop,
        string subject = "", string body = "",
        string rcId = "", string wiId = "",string backWis="",string stopSesIds="",
        int uid = 0, string sesId = "", DBAgent dbAgent = null)
    {
        cMsgInfo x = new cMsgInfo();
        x.MsgType = CESEnum_IMmsgType.msgEsop;

        x.FromJid = ConJid(uid, m_oServer, m_oSchema, sesId);
        x.ESop = esop;
        x.ESRcId = rcId;
        x.ESWiId = wiId;
        x.Subject = subject;
        x.Body = body;
        x.BackWi = backWis;
        x.StopSesIds = stopSesIds;

        if (!m_oClient.SendMsg(m_oServer, m_oPort, m_oProxy, x, dbAgent))
        {
            throw new ESCustomedException(m_oClient.ErrDescription, m_oClient.ErrNumber);
        }
    }

    /// <summary>
    /// Builds the sender id from optional parts: uid 5, server "s", db "d" and sesId "x" give
    /// "5@s|d/x". The server appears only when db is non-empty, and ip with localPort is appended
    /// only after a session id, as in "5@s|d/x:h:7".
    /// </summary>
    public static string ConJid(int uid, 
        string server, string db, string sesId = "",string ip="",int localPort=0)
    {
        string jid = "";

        if (uid != 0)
        {
            jid = uid + "@";
        }
        if (db != "")
        {
            jid += (server + "|" + db);
        }
        if (sesId != "")
        {
            jid += "/" + sesId;
            if (ip != "")
            {
                jid += ":" + ip + ":" + localPort;
            }
        }
        return jid;
    }
}
