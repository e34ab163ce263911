/*
 * Builds and parses the flat XML documents used for text and news replies. WxMsg and WxNewsMsg
 * each write their fields into an unattached <xml> element and return its markup. Text values go
 * through WxMsgHelper.NewSubCDataNode, while CreateTime and ArticleCount are set as plain inner
 * text. WxMsg.FromXml goes the other way: it requires a MsgType element, then copies ToUserName,
 * FromUserName and Content when present. It logs a parse error instead of rethrowing.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;

namespace ObmeNix.Models
{
    /// <summary>
    /// 微信消息
    /// </summary>
    public class WxMsg
    {
        /// <summary>
        /// 接收方微信号
        /// </summary>
        public String ToUserName = "";
        /// <summary>
        /// 发送方微信号，若为系统消息，则为“system”
        /// </summary>
        public String FromUserName = "";
        /// <summary>
        /// 消息创建时间
        /// </summary>
        public String CreateTime = (DateTime.Now.Ticks - DateTime.Parse("1/1/1970 08:00:00").Ticks) / 10000 + "";
        /// <summary>
        /// 消息类型
        /// </summary>
        public String MsgType = "text";
        /// <summary>
        /// 消息内容
        /// </summary>
        public String Content = "";
        /// <summary>
        /// 将信息转换为XML消息, 对消息进行编码。
        /// </summary>
        /// <returns></returns>
        public string ToXml()
        {
            XmlDocument doc = new XmlDocument();
            // The root is never appended to doc; the method returns only root's OuterXml, so the
            // result has no XML declaration.
            XmlElement root = doc.CreateElement("xml");
            XmlNode node = doc.CreateNode(XmlNodeType.Element, "ToUserName", "");
            root.AppendChild(node);
            WxMsgHelper.NewSubCDataNode(node, doc, ToUserName);
            node = doc.CreateNode(XmlNodeType.Element, "FromUserName", "");
            root.AppendChild(node);
            WxMsgHelper.NewSubCDataNode(node, doc, FromUserName);
            node = doc.CreateNode(XmlNodeType.Element, "CreateTime", "");
            // InnerText escapes any markup characters, unlike the text fields passed to the
            // helper.
            node.InnerText = CreateTime;
            root.AppendChild(node);
            node = doc.CreateNode(XmlNodeType.Element, "MsgType", "");
            root.AppendChild(node);
            WxMsgHelper.NewSubCDataNode(node, doc, MsgType);
            node = doc.CreateNode(XmlNodeType.Element, "Content", "");
            root.AppendChild(node);
            WxMsgHelper.NewSubCDataNode(node, doc, Content);
            return root.OuterXml;
        }
        /// <summary>
        /// 从XML内容生成负载对象。
        /// </summary>
        /// <param name="xml">消息的XML内容</param>
        /// <returns></returns>
        public static WxMsg FromXml(string xml)
        {
            WxMsg msg = null;
            XmlDocument xmlDoc = new XmlDocument();
            // With no resolver, LoadXml does not fetch external DTDs or entities that the input
            // names.
            xmlDoc.XmlResolver = null;
            try
            {
                xmlDoc.LoadXml(xml);
                XmlNode root = xmlDoc.DocumentElement;
                XmlNode firstNode = root.SelectSingleNode("MsgType");
                // Without a MsgType element the method returns null, even if other elements exist.
                if (firstNode == null) return msg;

                // From here msg is non-null. An exception below, such as an element with no child
                // where FirstChild is null, leaves the fields read so far set and returns that
                // partly filled object.
                msg = new WxMsg();
                // FirstChild.Value reads the first child's text, whether a CDATA section or a
                // plain text node.
                msg.MsgType = firstNode.FirstChild.Value;
                firstNode = root.SelectSingleNode("ToUserName");
                if (firstNode != null) msg.ToUserName = firstNode.FirstChild.Value;
                firstNode = root.SelectSingleNode("FromUserName");
                if (firstNode != null) msg.FromUserName = firstNode.FirstChild.Value;
                firstNode = root.SelectSingleNode("Content");
                if (firstNode != null) msg.Content = firstNode.FirstChild.Value;
            }
            catch (Exception ex)
            {
                // Errors are only logged; a LoadXml failure returns null because msg is still
                // unassigned.
                Log.Instance().log("构建微信消息时出现错误:" + ex.ToString());
            }
            return msg;
        }
    }
    /// <summary>
    /// 微信消息(回复图文消息)
    /// </summary>
    public class WxNewsMsg
    {
        /// <summary>
        /// 接收方微信号
        /// </summary>
        public String ToUserName = "";
        /// <summary>
        /// 发送方微信号，若为系统消息，则为“system”
        /// </summary>
        public String FromUserName = "";
        /// <summary>
        /// 消息创建时间
        /// </summary>
        public String CreateTime = "";
        /// <summary>
        /// 消息类型
        /// </summary>
        public String MsgType = "news";
        /// <summary>
        /// 图文消息个数，限制为8条以内
        /// </summary>
        public int ArticleCount = 1;
        /// <summary>
        /// 图文信息明细。
        /// </summary>
        public List<MsgItem> Articles = new List<MsgItem>();

        /// <summary>
        /// 将信息转换为XML消息, 对消息进行编码。
        /// </summary>
        /// <returns></returns>
        public string ToXml()
        {
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("xml");
            XmlNode node = doc.CreateNode(XmlNodeType.Element, "ToUserName", "");
            root.AppendChild(node);
            WxMsgHelper.NewSubCDataNode(node, doc, ToUserName);
            node = doc.CreateNode(XmlNodeType.Element, "FromUserName", "");
            root.AppendChild(node);
            WxMsgHelper.NewSubCDataNode(node, doc, FromUserName);
            node = doc.CreateNode(XmlNodeType.Element, "CreateTime", "");
            node.InnerText = CreateTime;
            root.AppendChild(node);
            node = doc.CreateNode(XmlNodeType.Element, "MsgType", "");
            root.AppendChild(node);
            WxMsgHelper.NewSubCDataNode(node, doc, MsgType);
            node = doc.CreateNode(XmlNodeType.Element, "ArticleCount", "");
            // Written as a plain number; with the default and one added item this gives
            // <ArticleCount>1</ArticleCount>.
            node.InnerText = ArticleCount.ToString();
            root.AppendChild(node);
            node = doc.CreateNode(XmlNodeType.Element, "Articles", "");
            root.AppendChild(node);
            // pNode tracks the element that the next children go under; it starts at <Articles>.
            XmlNode pNode = node;
            foreach (var msgItem in Articles)
            {
                node = doc.CreateNode(XmlNodeType.Element, "item", "");
                pNode.AppendChild(node);
                // Descend into the new <item> so Title, Description, PicUrl and Url become its
                // children.
                pNode = node;
                node = doc.CreateNode(XmlNodeType.Element, "Title", "");
                pNode.AppendChild(node);
                WxMsgHelper.NewSubCDataNode(node, doc, msgItem.Title);
                node = doc.CreateNode(XmlNodeType.Element, "Description", "");
                pNode.AppendChild(node);
                WxMsgHelper.NewSubCDataNode(node, doc, msgItem.Description);
                node = doc.CreateNode(XmlNodeType.Element, "PicUrl", "");
                pNode.AppendChild(node);
                WxMsgHelper.NewSubCDataNode(node, doc, msgItem.PicUrl);
                node = doc.CreateNode(XmlNodeType.Element, "Url", "");
                pNode.AppendChild(node);
                WxMsgHelper.NewSubCDataNode(node, doc, msgItem.Url);

                // Step back up to <Articles> so the next item is a sibling; two entries give
                // <Articles><item>…</item><item>…</item></Articles>. An empty list leaves
                // <Articles/>.
                pNode = pNode.ParentNode;
            }
            return root.OuterXml;
        }

        /// <summary>
        /// 图文信息条目明细
        /// </summary>
        public class MsgItem
        {
            /// <summary>
            /// 图文条目标题
            /// </summary>
            public String Title = "";
            /// <summary>
            /// 图文条目简介
            /// </summary>
            public String Description = "";
            /// <summary>
            /// 图片全路径
            /// </summary>
            public String PicUrl = "";
            /// <summary>
            /// 点击图文条目可访问的Url
            /// </summary>
            public String Url = "";
        }
    }
}
