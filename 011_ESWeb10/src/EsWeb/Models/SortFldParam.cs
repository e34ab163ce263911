/*
 * Converts a list of sort fields, each a field name and asc or desc, to and from a sorts XML
 * string. Each sort element has a fld attribute, plus desc="1" when the sort is descending.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;

namespace EsWeb.Models
{
    public class SortFldParam
    {
        public string Fld { get; set; }
        public string Type { get; set; }

        /// <summary>
        /// Null or empty XML gives an empty list. A desc attribute of exactly 1 means desc, and
        /// anything else, including a missing attribute, means asc.
        /// </summary>
        public static List<SortFldParam> FromXml(string xml)
        {
            var ret = new List<SortFldParam>();
            if (!string.IsNullOrEmpty(xml))
            {
                var doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(xml);
                foreach (XmlNode x in doc.DocumentElement)
                {
                    ret.Add(new SortFldParam() { Fld = EsWeb.Models.Util.GetAttribute(x, "fld"), Type = EsWeb.Models.Util.GetAttribute(x, "desc") == "1" ? "desc" : "asc" });
                }
            }
            return ret;
        }

        /// <summary>
        /// Entries with an empty Fld are dropped. If none are left, the result is an empty string
        /// rather than an empty sorts element, so a list of two entries with empty Fld gives "".
        /// </summary>
        public static string ToXml(List<SortFldParam> list)
        {
            var ret = "";
            if (list != null && list.Count > 0)
            {
                var doc = new XmlDocument();
                doc.AppendChild(doc.CreateElement("sorts"));
                foreach (var item in list)
                {
                    if (!string.IsNullOrEmpty(item.Fld))
                    {
                        var node = doc.CreateElement("sort");
                        node.SetAttribute("fld", item.Fld);
                        // The comparison is case-sensitive, so a Type of DESC is written without
                        // the desc attribute and reads back as asc.
                        if (item.Type == "desc")
                        {
                            node.SetAttribute("desc", "1");
                        }
                        doc.DocumentElement.AppendChild(node);
                    }
                }
                if (doc.DocumentElement.ChildNodes.Count==0)
                {
                    return "";
                }
                ret = doc.InnerXml;
            }
            return ret;
        }
    }
}
