/*
 * Converts a list of join conditions to and from a joins XML string. Each condition is a left
 * operand, an operator and a right operand, stored as the left, op and right attributes of one
 * child element.
 */
using System.Collections.Generic;
using System.Web;
using System.Xml;

namespace EsWeb.Models
{
    public class LinkCondParam
    {
        public string Left { get; set; }
        public string Right { get; set; }
        public string Op { get; set; }

        /// <summary>
        /// Null or empty XML gives an empty list, not null. Every child of the root is read
        /// whatever its name, and each child must have left, right and op attributes. Without them
        /// the attribute lookup gives null and reading .Value throws.
        /// </summary>
        public static List<LinkCondParam> FromXml(string xml)
        {
            var ret = new List<LinkCondParam>();
            if (!string.IsNullOrEmpty(xml))
            {
                var doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(xml);
                foreach (XmlNode x in doc.DocumentElement)
                {
                    ret.Add(new LinkCondParam() { Left = x.Attributes["left"].Value, Right = x.Attributes["right"].Value, Op = x.Attributes["op"].Value });
                }
            }
            return ret;
        }

        /// <summary>
        /// A null or empty list gives an empty string rather than an empty joins element. The
        /// document's InnerXml is the joins markup with no declaration.
        /// </summary>
        public static string ToXml(List<LinkCondParam> list)
        {
            var ret = "";
            if (list!=null&&list.Count>0)
            {
                var doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement("joins"));
                foreach (var item in list)
                {
                    var node = doc.CreateElement("join");
                    node.SetAttribute("left", item.Left);
                    node.SetAttribute("op", item.Op);
                    node.SetAttribute("right", item.Right);
                    doc.DocumentElement.AppendChild(node);
                }
                ret = doc.InnerXml;
            }
            return ret;
        }
    }
}
