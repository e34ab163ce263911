using System.Linq;
using System.Web;

namespace EsWeb.Models
{
    // 飞书的消息结构
    public class FsMessage
    {
        /// <summary>
        /// from user name
        /// </summary>
        public string FromUserName { get; set; }
        /// <summary>
        /// to 应用标识
        /// </summary>
        public string ToUserName { get; set; }
        /// <summary>
        /// Unix时间戳
        /// </summary>
        public int CreateTime { get; set; }
        /// <summary>
        /// 消息类型
        /// </summary>
        public string MsgType { get; set; }
        /// <summary>
        /// 企业internalCorpId
        /// </summary>       
        public int AppID { get; set; }
        /// <summary>
        /// Content   消息内容
        /// </summary>
        public string Content { get; set; }
        /// <summary>
        /// MsgId  64位整数
        /// </summary>
        public string MsgId { get; set; }
        /// <summary>
        /// 事件类型
        /// </summary>
        public string Event { get; set; }
        /// <summary>
        /// 事件KEY值
        /// </summary>
        public string EventKey { get; set; }

        /// <summary>
        /// Key and Url have no stated meaning here, the same as in the DingTalk message structure.
        /// </summary>
        public string Key { get; set; }

        public string Url { get; set; }
    }
}
