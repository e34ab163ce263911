/*
 * Converts a replacement-tag definition between XML and an object made of a name and a dictionary
 * that maps option names to type code strings. FromXml takes the angle brackets off the root's
 * name attribute and turns each child's trailing syntax letter into a code. ToXml builds a type
 * element with the bracketed name, a key pattern and flag 3, then adds one option element for each
 * dictionary entry.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml;

namespace EsWeb.Models
{
    /// <summary>
    /// 替换标识结构解析
    /// </summary>
    public class ExpParamModel
    {
        /// <summary>
        /// Items starts empty so FromXml and callers can add to it straight away.
        /// </summary>
        public ExpParamModel()
        {
            this.Items = new Dictionary<string, string>();
        }
        public string Name { get; set; }

        public Dictionary<string, string> Items { get; set; }

        public static ExpParamModel FromXml(string xml)
        {
            if (string.IsNullOrEmpty(xml))
            {
                return null;
            }
            var ret = new ExpParamModel();
            var doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(xml);
            // The name must be wrapped in angle brackets. For example, <Customer> becomes
            // Customer, since the anchored group takes everything between the leading < and the
            // final >.
            ret.Name = Regex.Match(doc.DocumentElement.GetAttribute("name"), @"^\<(?<t>.*?)\>$").Result("${t}");

            foreach (XmlNode x in doc.DocumentElement.ChildNodes)
            {
                // S gives 1, D gives 2 and N gives 3; any other single letter in the brackets
                // keeps the default 1. For example, syntax Customer.Age[N] stores Age with code 3.
                var tag = "1";
                switch (Regex.Match(Util.GetAttribute(x, "syntax"), @"\[(?<t>\w)\]$").Result("${t}"))
                {
                    case "S":
                        tag = "1";
                        break;
                    case "N":
                        tag = "3";
                        break;
                    case "D":
                        tag = "2";
                        break;
                    default:
                        break;
                }
                // Dictionary.Add throws on a repeated option name, so each name in the XML must be
                // unique.
                ret.Items.Add(Util.GetAttribute(x, "name"), tag);
            }
            return ret;
        }

        public string ToXml()
        {
            var doc = new XmlDocument();
            var root = doc.CreateElement("type");
            // The name gets its angle brackets back and key wraps it as /<Name>/; flag is always
            // 3.
            root.SetAttribute("name", "<"+this.Name+">");
            root.SetAttribute("key", "/<" + this.Name + ">/");
            root.SetAttribute("flag", "3");
            foreach (var key in this.Items.Keys)
            {
                var node = doc.CreateElement("option");
                node.SetAttribute("name", key);

                var syntax = this.Items[key];
                // Maps 1 to S, 2 to N and 3 to D, and writes any other value unchanged inside the
                // brackets. For example, Name Customer with item Age set to 2 gives syntax
                // Customer.Age[N].
                switch (this.Items[key])
                {
                    case "1":
                        syntax = "S";
                        break;
                    case "2":
                        syntax = "N";
                        break;
                    case "3":
                        syntax = "D";
                        break;
                    default:
                        break;
                }

                node.SetAttribute("syntax", this.Name + "." + key + "[" + syntax + "]");
                root.AppendChild(node);
            }
            // Returns only the type element's markup, with no XML declaration.
            return root.OuterXml;
        }
    }
}
