/*
 * Property bag for a Wx message: sender and receiver names, an integer CreateTime, type, id,
 * content, agent id, and the event fields.
 */
using System.Xml.Serialization;

namespace EsWeb.Models
{
    public class WxMessage
    {
        public string FromUserName { get; set; }
        public string ToUserName { get; set; }
        public int CreateTime { get; set; }
        public string MsgType { get; set; }
        public int AgentID { get; set; }
        public string Content { get; set; }
        public string MsgId { get; set; }

        public string Event { get; set; }
        public string EventKey { get; set; }
        public string Key { get; set; }
        public string Url { get; set; }
    }
}
