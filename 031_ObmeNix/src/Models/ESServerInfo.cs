/*
 * Holds the server address, port, default application system and external host for the site. The
 * required attributes supply the validation messages. The constructor loads the values from stored
 * settings, and RecordSettings writes them back under the same keys.
 */
using System.ComponentModel.DataAnnotations;
using ObmeNix;

namespace ObmeNix.Models
{
    public class ESServerInfo
    {
        [Required(ErrorMessage="必须指定服务器 ip 地址或域名")]
        public string Server{get;set;}

        [Required(ErrorMessage="必须指定端口号")]
        public int Port { get; set; }

        [Required(ErrorMessage="必须指定默认的应用系统")]
        public string Db { get; set; }

        [Required(ErrorMessage="必须输入此网站的外网 ip 地址，这是配置微信企业号时所必须的")]
        public string Host {get;set;}

        private ESCore.CESError m_err;
        public ESCore.CESError err
        {
            get
            {
                return m_err;
            }
        }

        public bool TestConnect()
        {
            return true;
        }

        public void RecordSettings()
        {
            // Each property is stored under its own fixed key, and the port is stored as text.
            WebUtility.WriteSetting("t8Hut7YFiO", Server);
            WebUtility.WriteSetting("0aViMvwdDV", Port.ToString());
            WebUtility.WriteSetting("B12ayEqoJa", Db);
            WebUtility.WriteSetting("6VQpSFgMqy", Host);
        }

        public ESServerInfo()
        {
            // The error object is created before settings are read, so err is never null.
            m_err = new ESCore.CESError();
            GetSettings();
        }

        private void GetSettings()
        {
            Server = WebUtility.ReadSetting("t8Hut7YFiO","");
            Db = WebUtility.ReadSetting("B12ayEqoJa", "");
            Host = WebUtility.ReadSetting("6VQpSFgMqy", "");
            // An unset port defaults to 7777. Stored text that does not parse makes TryParse set
            // port to 0, overriding the 7777 it was given.
            string portString = WebUtility.ReadSetting("0aViMvwdDV", "7777");
            int port = 7777;
            int.TryParse(portString, out port);
            Port = port;
        }
    }
}
