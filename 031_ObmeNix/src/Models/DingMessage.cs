/*
 * Holds one incoming message or event as plain settable properties, with no parsing or checks, so
 * each value keeps its default until something assigns it.
 */
namespace ObmeNix.Models
{
    public class DingMessage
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
