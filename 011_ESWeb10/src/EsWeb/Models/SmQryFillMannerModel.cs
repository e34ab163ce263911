/*
 * A string-to-string dictionary of named variables that converts to and from a vars XML element.
 * There is one var child per entry, with the key in its name attribute and the value as its inner
 * text.
 */
using System.Collections.Generic;
using System.Web;
using System.Xml;

namespace EsWeb.Models
{
    /// <summary>
    /// 智能查询填充方式自定义信息
    /// </summary>
    public class SmQryFillMannerModel: Dictionary<string,string>
    {
        /// <summary>
        /// Null or empty text gives null, not an empty dictionary. Every child node of the root is
        /// read, and a name repeated in the XML makes Add throw.
        /// </summary>
        public static SmQryFillMannerModel FromXml(string xml)
        {
            if (string.IsNullOrEmpty(xml))
            {
                return null;
            }
            var ret = new SmQryFillMannerModel();
            var doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(xml);
            foreach (XmlNode x in doc.DocumentElement.ChildNodes)
            {
                ret.Add(Util.GetAttribute(x, "name"), x.InnerText);
            }
            return ret;
        }

        public string ToXml()
        {
            var doc = new XmlDocument();
            var root = doc.CreateElement("vars");
            foreach (var key in this.Keys)
            {
                var node = doc.CreateElement("var");
                node.SetAttribute("name", key);
                node.InnerText = this[key];
                root.AppendChild(node);
            }
            // Returns only the vars element markup, with entries in the dictionary's enumeration
            // order.
            return root.OuterXml;
        }
    }
}
