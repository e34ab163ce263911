/*
 * A static helper that appends a CDATA section holding the given value to an XML node, creating
 * the section from the supplied document.
 */
using System.Xml;

namespace ObmeNix.Models
{
    public class WxMsgHelper
    {
        //这个方法用于生成带CDATA节点的node
        public static void NewSubCDataNode(XmlNode node, XmlDocument doc, string value)
        {
            XmlCDataSection nodeData = doc.CreateCDataSection(value);
            node.AppendChild(nodeData);
        }
    }
}
