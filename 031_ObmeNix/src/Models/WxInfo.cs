/*
 * Holds one application's settings as plain get/set properties with no validation. Url is derived
 * by appending the configured TaskWxWeb path from App.ConfigInfo to Host. String fields read as
 * null and WxAppId as 0 until they are assigned.
 */
namespace ObmeNix.Models
{
    /// <summary>
    /// 微信应用的配置信息
    /// </summary>
    public class WxInfo
    {
        string m_sCorpId;

        /// <summary>
        /// 微信的企业Id
        /// </summary>
        public string CorpId
        {
            get { return m_sCorpId; }
            set { m_sCorpId = value; }
        }
        
        string m_sToken;
        
        /// <summary>
        /// 应用的Token
        /// </summary>
        public string Token
        {
            get { return m_sToken; }
            set { m_sToken = value; }
        }

        string m_sEncodingAESKey;

        /// <summary>
        /// 加密的扩展秘钥
        /// </summary>
        public string EncodingAESKey
        {
            get { return m_sEncodingAESKey; }
            set { m_sEncodingAESKey = value; }
        }

        string m_sSecret;

        /// <summary>
        /// 应用的Secret
        /// </summary>
        public string Secret
        {
            get { return m_sSecret; }
            set { m_sSecret = value; }
        }

        int m_iWxAppId;

        /// <summary>
        /// 应用Id
        /// </summary>
        public int WxAppId
        {
            get { return m_iWxAppId; }
            set { m_iWxAppId = value; }
        }

        string m_sHost;

        /// <summary>
        /// 本系统网址
        /// </summary>
        public string Host
        {
            get { return m_sHost; }
            set { m_sHost = value; }
        }

        /// <summary>
        /// 获取配置信息中的web网页Url
        /// </summary>
        public string Url
        {
            // Built again on every read, so a later change to Host shows up at once. Example: Host
            // "srv/" with path "task" gives "srv/task"; a null Host gives just the configured
            // path.
            get { return Host + App.ConfigInfo.TaskWxWeb; }
        }

        /// <summary>
        /// 设置默认的微信企业号配置信息
        /// </summary>
        public void GetDefault()
        {
            
        }
    }
}
