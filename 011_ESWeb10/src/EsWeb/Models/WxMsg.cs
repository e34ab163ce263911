/*
 * Converts plain WeChat text messages between XML and a WxMsg object. ToXml writes an xml root
 * holding ToUserName, FromUserName, MsgType and Content as CDATA, through
 * WxMsgHelper.NewSubCDataNode, with CreateTime as plain text. FromXml reads the same elements
 * back.
 */
using System;
using System.Web;
using System.Xml;

namespace EsWeb.Models
{
    public class WxMsgHelper
    {
        /// <summary>
        /// 加了一个CDATA区段的节点
        /// </summary>
        /// <param name="node">父节点</param>
        /// <param name="doc"></param>
        /// <param name="value"></param>
        public static void NewSubCDataNode(XmlNode node, XmlDocument doc, string value)
        {
            // CDATA keeps characters such as < and & in the value as they are, instead of escaping
            // them.
            XmlCDataSection cdata = doc.CreateCDataSection(value);
            node.AppendChild(cdata);
        }
    }

    /// <summary>
    /// 微信公众号相关
    /// </summary>
    public class WxMsg
    {
        public string ToUserName;
        public string FromUserName;
        public string CreateTime;
        public string MsgType;
        public string Content;

        public string ToXml()
        {
            XmlDocument doc = new XmlDocument();
            // The root element is never appended to doc; only its OuterXml is returned, so the
            // output carries no XML declaration.
            XmlElement projectConfigNode = doc.CreateElement("xml");

            XmlNode node = doc.CreateNode(XmlNodeType.Element, "ToUserName", "");
            projectConfigNode.AppendChild(node);
            WxMsgHelper.NewSubCDataNode(node, doc, this.ToUserName);

            node = doc.CreateNode(XmlNodeType.Element, "FromUserName", "");
            projectConfigNode.AppendChild(node);
            WxMsgHelper.NewSubCDataNode(node, doc, this.FromUserName);

            node = doc.CreateNode(XmlNodeType.Element, "CreateTime", "");
            // CreateTime is set through InnerText, which escapes it as ordinary text instead of
            // wrapping it in CDATA.
            node.InnerText = this.CreateTime;
            projectConfigNode.AppendChild(node);

            node = doc.CreateNode(XmlNodeType.Element, "MsgType", "");
            projectConfigNode.AppendChild(node);
            WxMsgHelper.NewSubCDataNode(node, doc, this.MsgType);

            node = doc.CreateNode(XmlNodeType.Element, "Content", "");
            projectConfigNode.AppendChild(node);
            WxMsgHelper.NewSubCDataNode(node, doc, this.Content);

            return projectConfigNode.OuterXml;
        }

        #region 获取
        /// <summary>
        /// 将指定的Xml转化为 WxMsg 对象
        /// </summary>
        /// <param name="xml"></param>
        /// <returns></returns>
        public static WxMsg FromXml(string xml)
        {
            WxMsg wxMsg = null;
            XmlDocument xmlDoc = new XmlDocument();
            // A null resolver keeps LoadXml from fetching external DTDs or entities named in the
            // input.
            xmlDoc.XmlResolver = null;

            try
            {
                xmlDoc.LoadXml(xml);
                XmlNode xmlNode = xmlDoc.DocumentElement;
                XmlNode node = xmlNode.SelectSingleNode("MsgType");
                // Without a MsgType element the result is null. An exception after this point is
                // logged, and the partly filled object is returned.
                if (node == null)
                    return wxMsg;

                wxMsg = new WxMsg();
                // FirstChild.Value reads the text or CDATA content. An empty element has no child,
                // so it throws and is caught below.
                wxMsg.MsgType = node.FirstChild.Value;

                node = xmlNode.SelectSingleNode("ToUserName");
                if (node != null)
                {
                    wxMsg.ToUserName = node.FirstChild.Value;
                }

                node = xmlNode.SelectSingleNode("FromUserName");
                if (node != null)
                {
                    wxMsg.FromUserName = node.FirstChild.Value;
                }

                node = xmlNode.SelectSingleNode("Content");
                if (node != null)
                {
                    wxMsg.Content = node.FirstChild.Value;
                }
            }
            catch (Exception ex)
            {
                Log.Instance().log("error: " + ex.ToString());
            }
            return wxMsg;
        }


        #endregion

        public WxMsg()
        {
            this.ToUserName = "";
            this.FromUserName = "";
            // The default CreateTime is the local time in the current culture's date format, not a
            // numeric timestamp.
            this.CreateTime = System.DateTime.Now.ToString();
            this.MsgType = "text";
            this.Content = "";
        }
    }
}
