using System;
using System.Collections.Generic;

namespace ES.Business
{
    /// <summary>
    /// One entry of the JSON list stored in ESAiSetting.AiUrl. An empty server marks the default
    /// entry.
    /// </summary>
    public class AiUrl
    {
        string m_server;
        public string server { get { return m_server; } set { m_server = value; } }

        string m_url;
        public string url { get { return m_url; } set { m_url = value; } }
    }

    public class ESAiSetting
    {
        bool m_useAi;
        public bool UseAi { get { return m_useAi; } set { m_useAi = value; } }

        string m_aiUrl;
        /// <summary>
        /// This holds a JSON array of AiUrl entries, not a single URL.
        /// </summary>
        public string AiUrl { get { return m_aiUrl; } set { m_aiUrl = value; } }

        int m_aimPort;
        public int AimPort { get { return m_aimPort; } set { m_aimPort = value; } }

        int m_aimPortSSL;
        public int AimPortSSL { get { return m_aimPortSSL; } set { m_aimPortSSL = value; } }
        
        string m_mcpSvrUrl;
        public string McpSvrUrl { get { return m_mcpSvrUrl; } set { m_mcpSvrUrl = value; } }

        public string GetAiWs(string server, bool ssl = false, bool forWeb = false)
        {
            // For web use, only the port is returned, as text, and server is ignored.
            if (forWeb)
            {
                return ssl ? AimPortSSL.ToString() : AimPort.ToString();
            }

            return $"{(ssl ? "wss" : "ws")}://{server}:{(ssl ? AimPortSSL : AimPort)}/aim/socket.io/?EIO=4&transport=websocket";
        }

        public string GetAiUrl(string server)
        {
            var objs = Newtonsoft.Json.JsonConvert.DeserializeObject<List<AiUrl>>(AiUrl);
            var url = "";
            // An entry that matches the server stops the search. Otherwise the last entry with an
            // empty server is used.
            foreach(var obj in objs)
            {
                if (string.IsNullOrEmpty(obj.server))
                {
                    url = obj.url;
                    continue;
                }
                if (server == obj.server)
                {
                    url = obj.url;
                    break;
                }
            }
            if (!url.StartsWith("http://", StringComparison.CurrentCultureIgnoreCase) &&
                !url.StartsWith("https://", StringComparison.CurrentCultureIgnoreCase))
            {
                url = "http://" + url;
            }
            return url;
        }
    }
}
