/*
 * Two configuration holders for an AI service. AiUrl pairs a server string with a url string,
 * while ESAiSetting holds an on/off flag, a URL string and two port numbers. No member checks or
 * combines its values.
 */
using ESBasic.Helpers;
using System.Data.Common;
using ESBasic;

namespace ESSmn3 {
    /// <summary>
    /// The properties server and url are lower-case and simply wrap serverValue and urlValue.
    /// </summary>
    public class AiUrl
    {
        private string serverValue;
        private string urlValue;

        public string server
        {
            get { return serverValue; }
            set { serverValue = value; }
        }
        public string url
        {
            get { return urlValue; }
            set { urlValue = value; }
        }
   
    }
    /// <summary>
    /// AI配置
    /// </summary>
    public class ESAiSetting
    {
        private bool useAi;
        /// <summary>
        /// 是否使用AI分析
        /// </summary>
        public bool UseAi
        {
            get { return useAi; }
            set { useAi = value; }
        }
        /// <summary>
        /// Inside ESAiSetting, AiUrl names this string property, not the AiUrl class. It holds
        /// plain text, not a server and url pair.
        /// </summary>
        private string aiUrl;
        /// <summary>
        /// AI服务的URL
        /// </summary>
        public string AiUrl
        {
            get { return aiUrl; }
            set { aiUrl = value; }
        }
        /// <summary>
        /// Both ports are 0 until assigned, and this class does not choose which one applies.
        /// </summary>
        private int aimPort;
        /// <summary>
        /// AI模型的端口号
        /// </summary>
        public int AimPort
        {
            get { return aimPort; }
            set { aimPort = value; }
        }
        private int aimPortSSL;
        /// <summary>
        /// SSL的端口号
        /// </summary>
        public int AimPortSSL
        {
            get { return aimPortSSL; }
            set { aimPortSSL = value; }
        }
    }

}
