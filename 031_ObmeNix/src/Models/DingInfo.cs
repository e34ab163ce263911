/*
 * Holds the DingTalk settings for one application as plain get/set properties and derives the
 * callback address from Host.
 */
using ESBasic;

namespace ObmeNix.Models
{
    public class DingInfo
    {
      /// <summary>
      /// Backing fields; string settings are null until assigned.
      /// </summary>
      private string corpId;
private string token;
private string encodingAESKey;
private string appKey;
private string secret;
private int dingAppId;
private string host;
        /// <summary>
        /// 钉钉企业corpId
        /// </summary>
        public string CorpId
        {
            get { return this.corpId; }
            set { this.corpId = value; }
        }


        /// <summary>
        /// 用于进行签名计算的token，确保请求来自钉钉
        /// </summary>
        public string Token
        {
            get { return this.token; }
            set { this.token = value; }
        }

        /// <summary>
        /// 用于数据加密的Key
        /// </summary>
        public string EncodingAESKey
        {
            get { return this.encodingAESKey; }
            set { this.encodingAESKey = value; }
        }

        /// <summary>
        /// 钉钉微应用的AppKey
        /// </summary>
        public string AppKey
        {
            get { return this.appKey; }
            set { this.appKey = value; }
        }

        /// <summary>
        /// 钉钉微应用的Secret
        /// </summary>
        public string Secret
        {
            get { return this.secret; }
            set { this.secret = value; }
        }

        /// <summary>
        /// 钉钉微应用的AgentId
        /// </summary>
        public int DingAppId
        {
            get { return this.dingAppId; }
            set { this.dingAppId = value; }
        }

        /// <summary>
        /// 回调使用的域名，需要HTTPS
        /// </summary>
        public string Host
        {
            get { return this.host; }
            set { this.host = value; }
        }

        public string Url
        {
            // Appends the fixed callback path to Host as is: a Host ending in a slash gives a
            // doubled slash, and a null Host gives the path alone.
            get { return this.Host + "/WebUI/DingCallback/"; }
        }

        /// <summary>
        /// The body is empty, so calling it leaves every property unchanged.
        /// </summary>
        public void GetDefault()
        {
        }
    }
}
