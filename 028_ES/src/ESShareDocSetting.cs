/*
 * Holds collaborative-document server switches and ports, plain and SSL. Each port has a default
 * and an optional '|'-separated ip:port override list, and the class builds an address:port string
 * for a connection state's server.
 */
using System;

// 协同
public class ESShareDocSetting
{
    public bool UseShareDoc = false;
    public bool ShareDocUseSSL = false;
    public int ShareDocSvrListenPort = 5225;
    public string ShareDocSvrIpPort = "";
    public int ShareDocSvrSSLPort = 5226;
    public string ShareDocSvrSSLIpPort = "";
    public string ShareDocSvrSSLCertFile = "";
    public string ShareDocSvrSSLKeyFile = "";



    /// <summary>
    /// The port is looked up by st.server as given, not by the cIMA.GetIp result, so override
    /// entries must match the original server text. This method uses only the plain port, never the
    /// SSL one.
    /// </summary>
    public string GetShareDocServerUrl(CESTypeConnState st)
    {
        string server = st.server;
        string ip = cIMA.GetIp(server);
        var port = GetConnPort(server);
        return ip + ":" + port.ToString();
    }

    /// <summary>
    /// Returns the port of the first entry whose text before ':' equals ip, ignoring case. A
    /// matching entry without ':' or with a bad number throws, and the method then returns
    /// ShareDocSvrListenPort.
    /// </summary>
    public int GetConnPort(string ip)
    {
        try
        {
            if (ip == null || ip == "") return ShareDocSvrListenPort;
            if (ShareDocSvrIpPort == null || ShareDocSvrIpPort == "") return ShareDocSvrListenPort;
            var arr = ShareDocSvrIpPort.Split('|');
            foreach (var ipPort in arr)
            {
                var tmp = ipPort.Split(':');
                if (tmp[0].ToLower() == ip.ToLower()) return Int32.Parse(tmp[1]);
            }
            return ShareDocSvrListenPort;
        }
        catch (Exception)
        {
            return ShareDocSvrListenPort;
        }
    }

    /// <summary>
    /// Uses the same matching rules against the SSL list, falling back to ShareDocSvrSSLPort.
    /// </summary>
    public int GetConnPortSSL(string ip)
    {
        try
        {
            if (ip == null || ip == "") return ShareDocSvrSSLPort;
            if (ShareDocSvrSSLIpPort == null || ShareDocSvrSSLIpPort == "") return ShareDocSvrSSLPort;
            var arr = ShareDocSvrSSLIpPort.Split('|');
            foreach (var ipPort in arr)
            {
                var tmp = ipPort.Split(':');
                if (tmp[0].ToLower() == ip.ToLower()) return Int32.Parse(tmp[1]);
            }
            return ShareDocSvrSSLPort;
        }
        catch (Exception)
        {
            return ShareDocSvrSSLPort;
        }
    }
}
