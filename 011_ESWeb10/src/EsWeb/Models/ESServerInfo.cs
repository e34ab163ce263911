/*
 * Holds the web address, database, host and port, proxy and map-key settings, read from stored
 * settings when an instance is created. The constructor calls GetSettings, which reads each value
 * through Util.GetSetting with a fallback and parses the two port values to integers;
 * RecordSettings writes a set of these values back through Util.WriteSetting as one key/value
 * dictionary.
 */
namespace EsWeb.Models
{
    using System.Collections.Generic;

    public class ESServerInfo
    {
        public string WebUrl { get; set; }
        public int Port { get; set; }

        public string Db { get; set; }

        public string Host { get; set; }

        public string MDMExceptDBs { get; set; }

        public string ProxyServer { get; set; }

        public int ProxyPort { get; set; }

        public string ProxyPwd { get; set; }

        public string ProxyUser { get; set; }

        public string ProxyDomain { get; set; }

        public string TxMapKey { get; set; }
        
        public string TxMapAppName { get; set; }

        /// <summary>
        /// Error holder created together with the instance and exposed read-only through err.
        /// </summary>
        CESError m_err = new CESError();
        public CESError err
        {
            get
            {
                return this.m_err;
            }
        }

        /// <summary>
        /// Settings are loaded during construction, so each new instance reflects the values stored
        /// at that moment and needs no separate load call.
        /// </summary>
        public ESServerInfo()
        {
            this.GetSettings();
        }

        void GetSettings()
        {
            this.WebUrl = Util.GetSetting("WebUrl", "");
            this.Db = Util.GetSetting("Db", "ESSystem");

            this.Host = Util.GetSetting("Host", "127.0.0.1");
            string port = Util.GetSetting("Port", "7777");

            this.ProxyServer = Util.GetSetting("ProxyServer", "");
            string proxyPort = Util.GetSetting("ProxyPort", "");
            int iProxyPort = 80;
            int.TryParse(proxyPort, out iProxyPort);
            this.ProxyPort = iProxyPort;
            this.ProxyUser = Util.GetSetting("ProxyUser", "");
            this.ProxyPwd = Util.GetSetting("ProxyPwd", "");
            this.ProxyDomain = Util.GetSetting("ProxyDomain", "");
            this.TxMapKey = Util.GetSetting("TxMapKey", "");
            this.TxMapAppName = Util.GetSetting("TxMapAppName", "");
 
            // Port is read as text earlier and parsed here; a stored value of "8080" yields 8080,
            // and with no stored value the fallback "7777" yields 7777.
            int iPortVal = 7777;
            int.TryParse(port, out iPortVal);
            this.Port = iPortVal; 

            this.MDMExceptDBs = Util.GetSetting("MDMExceptDBs", "");
        }

        /// <summary>
        /// 测试连接
        /// </summary>
        /// <returns>连接结果：布尔值</returns>
        public bool TestConnect()
        {
            return true;
        }

        /// <summary>
        /// 记录设置
        /// </summary>
        public void RecordSettings()
        {
            // Dictionary.Add throws on a repeated key, so each setting name may appear only once;
            // the integer ports are written as their text, e.g. 7777 becomes "7777".
            Dictionary<string, string> dict = new Dictionary<string, string>();

            dict.Add("WebUrl", this.WebUrl);
            dict.Add("Port", this.Port.ToString());
            dict.Add("DB", this.Db);
            dict.Add("Host", this.Host);

            dict.Add("ProxyServer", this.ProxyServer);
            dict.Add("ProxyPort", this.ProxyPort.ToString());
            dict.Add("ProxyUser", this.ProxyUser);
            dict.Add("ProxyPwd", this.ProxyPwd);
            dict.Add("ProxyDomain", this.ProxyDomain);
            dict.Add("TxMapKey", this.TxMapKey);
            dict.Add("TxMapAppName", this.TxMapAppName);

            Util.WriteSetting(dict);
        }
    }
}
