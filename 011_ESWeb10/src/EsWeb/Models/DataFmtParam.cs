/*
 * Converts a cell display format between an XML string and a flat object that a web form can bind.
 * FromXmlString looks up the numeral, align, font, fill and cond elements anywhere in the document
 * and fills the matching fields, optionally turning stored integer colors into #RRGGBB text.
 * ToXmlString writes the fields back under a root element and turns color text into integers with
 * FromRgbString. ConditionFmt holds one conditional rule from the cond list. The two color helpers
 * convert between the integer form used in the XML and the hex form used in the object.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;

namespace EsWeb.Models
{
    public class DataFmtParam
    {
        public int Type { get; set; }
        public int Digits { get; set; }
        public bool Thousand { get; set; }
        public int Negative { get; set; }
        public int Date { get; set; }
        public int Time { get; set; }
        public string Custom { get; set; }
        public int Align { get; set; }
        public int Font { get; set; }
        public string Color { get; set; }
        public string Bgcolor { get; set; }
        public List<ConditionFmt> Conds { get; set; }

        public CESEnum_DataFormat_UseRange AlignUseRange { get; set; }
        public CESEnum_DataFormat_UseRange FontUseRange { get; set; }
        public CESEnum_DataFormat_UseRange FillUseRange { get; set; }

        /// <summary>
        /// Returns null for null or empty input. Each section is optional, and a missing element
        /// leaves its fields at their defaults. A numeral, align or font element that is present
        /// must carry its numeric attributes, because GetAttribute gives an empty string for a
        /// missing one and int.Parse throws on it. With rgbColor true, colors come back as #RRGGBB;
        /// otherwise the stored integer text is kept.
        /// </summary>
        public static DataFmtParam FromXmlString(string _xml,bool rgbColor=false)
        {
            if (string.IsNullOrEmpty(_xml))
            {
                return null;
            }
            var ret = new DataFmtParam();
            var doc = new XmlDocument();
            // With no resolver, references in the XML to outside resources are not fetched while
            // loading.
            doc.XmlResolver = null;
            doc.LoadXml(_xml);
            // The // path matches the first numeral element at any depth, not only a direct child
            // of the root.
            var node = (XmlElement)doc.SelectSingleNode("//numeral");
            if (node!=null)
            {
                ret.Type = int.Parse(node.GetAttribute("class"));
                ret.Digits = int.Parse(node.GetAttribute("digits"));
                ret.Thousand = node.GetAttribute("thousand")=="1";
                ret.Negative = int.Parse(node.GetAttribute("negative"));
                ret.Date = int.Parse(node.GetAttribute("dataType"));
                ret.Time = int.Parse(node.GetAttribute("timeType"));
                ret.Custom = node.GetAttribute("customType");
            }
            node = (XmlElement)doc.SelectSingleNode("//align");
            if (node != null)
            {
                ret.Align = int.Parse(node.GetAttribute("level"));
                // 0 is passed as the default for useRange before the cast to the enum.
                ret.AlignUseRange = (CESEnum_DataFormat_UseRange)Pubfunc.getNodeAttr(node, "useRange", 0);
            }
            node = (XmlElement)doc.SelectSingleNode("//font");
            if (node != null)
            {
                ret.Font = int.Parse(node.GetAttribute("font"));
                ret.Color = node.GetAttribute("color");
                // A stored 0 means no color and is cleared before any hex conversion, so
                // ToRgbString then sees an empty string and returns an empty string.
                if (ret.Color=="0")
                {
                    ret.Color = "";
                }
                if (rgbColor)
                {
                    ret.Color = DataFmtParam.ToRgbString(ret.Color);
                }
                ret.FontUseRange = (CESEnum_DataFormat_UseRange)Pubfunc.getNodeAttr(node, "useRange", 0);
            }
            node = (XmlElement)doc.SelectSingleNode("//fill");
            if (node != null)
            {
                ret.Bgcolor = node.GetAttribute("bgcolor");
                if (ret.Bgcolor == "0")
                {
                    ret.Bgcolor = "";
                }
                if (rgbColor)
                {
                    ret.Bgcolor = DataFmtParam.ToRgbString(ret.Bgcolor);
                }
                ret.FillUseRange = (CESEnum_DataFormat_UseRange)Pubfunc.getNodeAttr(node, "useRange", 0);
            }
            node = (XmlElement)doc.SelectSingleNode("//cond");
            if (node != null)
            {
                ret.Conds = new List<ConditionFmt>();
                // Each child node of cond becomes one rule. The row attribute is compared in upper
                // case, so true, True and TRUE all set FullRow.
                foreach (XmlNode x in node.ChildNodes)
                {
                    var item = new ConditionFmt() { Op = Util.GetAttribute(x, "op"), Val = Util.GetAttribute(x, "val"), Color = rgbColor ? ToRgbString(Util.GetAttribute(x, "color")) : Util.GetAttribute(x, "color"), Bgcolor = rgbColor ? ToRgbString(Util.GetAttribute(x, "bgcolor")) : Util.GetAttribute(x, "bgcolor"), FullRow = (Util.GetAttribute(x, "row")).ToUpper() == "TRUE" };
                    ret.Conds.Add(item);
                }
            }
            return ret;
        }

        /// <summary>
        /// Always writes numeral, align, font and fill, even when their fields hold defaults; cond
        /// is written only when Conds has at least one item. Colors go out as ARGB integers.
        /// </summary>
        public string ToXmlString()
        {
            var doc = new XmlDocument();
            doc.AppendChild(doc.CreateElement("root"));
            var node = doc.CreateElement("numeral");
            node.SetAttribute("class", Type.ToString());
            node.SetAttribute("digits", Digits.ToString());
            node.SetAttribute("thousand", Thousand ? "1" : "0");
            node.SetAttribute("negative", Negative.ToString());
            node.SetAttribute("dataType", Date.ToString());
            node.SetAttribute("timeType", Time.ToString());
            node.SetAttribute("customType", Custom);
            doc.DocumentElement.AppendChild(node);

            node = doc.CreateElement("align");
            node.SetAttribute("level", Align.ToString());
            node.SetAttribute("useRange", ((int)AlignUseRange).ToString());
            doc.DocumentElement.AppendChild(node);

            node = doc.CreateElement("font");
            node.SetAttribute("font", Font.ToString());
            // Color goes through FromRgbString even when empty, so an empty color is written as 0,
            // which FromXmlString turns back into an empty string.
            node.SetAttribute("color", FromRgbString(Color).ToString());
            node.SetAttribute("useRange", ((int)FontUseRange).ToString());
            doc.DocumentElement.AppendChild(node);

            node = doc.CreateElement("fill");
            node.SetAttribute("bgcolor", DataFmtParam.FromRgbString(Bgcolor).ToString());
            node.SetAttribute("useRange", ((int)FillUseRange).ToString());
            doc.DocumentElement.AppendChild(node);

            // A null or empty Conds list leaves out the cond element entirely.
            if (Conds!=null&&Conds.Count>0)
            {
                node = doc.CreateElement("cond");
                foreach (var cond in Conds)
                {
                    var item = doc.CreateElement("item");
                    item.SetAttribute("op", cond.Op);
                    item.SetAttribute("val", cond.Val);
                    // Unlike font and fill, an empty condition color is written as an empty
                    // attribute rather than 0.
                    item.SetAttribute("color", !string.IsNullOrEmpty(cond.Color)?DataFmtParam.FromRgbString(cond.Color).ToString():"");
                    item.SetAttribute("bgcolor", !string.IsNullOrEmpty(cond.Bgcolor) ? DataFmtParam.FromRgbString(cond.Bgcolor).ToString() : "");
                    // bool.ToString gives True or False, so lower-casing writes true or false,
                    // which the reader's upper-case comparison accepts.
                    item.SetAttribute("row", cond.FullRow.ToString().ToLower());
                    node.AppendChild(item);
                }
                doc.DocumentElement.AppendChild(node);
            }
            return doc.OuterXml;
        }

        /// <summary>
        /// Turns #RRGGBB or rgba(r,g,b,a) text into a System.Drawing ARGB integer; empty or any
        /// other text gives 0. In the hex form only the six digits after # are read and alpha is
        /// fixed at 255, so #FF0000 gives -65536. In the rgba form a is a fraction from 0 to 1,
        /// scaled by 255 and truncated, so rgba(0,0,255,0.5) gives alpha 127.
        /// </summary>
        public static int FromRgbString(string val)
        {
            if (string.IsNullOrEmpty(val))
            {
                return 0;
            }
            if (val.StartsWith("#"))
            {
                var color = System.Drawing.Color.FromArgb(int.Parse(val.Substring(1, 2),System.Globalization.NumberStyles.HexNumber), 
                    int.Parse(val.Substring(3, 2), System.Globalization.NumberStyles.HexNumber),
                    int.Parse(val.Substring(5, 2), System.Globalization.NumberStyles.HexNumber)
                    );
                return color.ToArgb();
            }
            if (val.StartsWith("rgba("))
            {
                val = val.Trim().Substring(5);
                // Drops the closing parenthesis so the split leaves exactly r, g, b and a.
                var x = val.Substring(0, val.Length - 1);
                var temp = x.Split(',');
                var color = System.Drawing.Color.FromArgb((int)(float.Parse(temp[3]) * 255), int.Parse(temp[0]), int.Parse(temp[1]), int.Parse(temp[2]));
                return color.ToArgb();
            }
            return 0;
        }

        /// <summary>
        /// Parses a decimal ARGB integer and writes it as #RRGGBB, discarding alpha. For example,
        /// -65536 gives #FF0000. Empty or non-numeric text gives an empty string instead of
        /// throwing.
        /// </summary>
        public static string ToRgbString(string val)
        {
            if (string.IsNullOrEmpty(val))
            {
                return "";
            }
            int eColor = 0;
            if (!int.TryParse(val, out eColor))
            {
                return "";
            }
            var color = System.Drawing.Color.FromArgb(eColor);
            return "#" + color.R.ToString("X2") + color.G.ToString("X2") + color.B.ToString("X2");
        }
    }

    /// <summary>
    /// One conditional rule: Op and Val are kept as text exactly as read from the op and val
    /// attributes, plus the two colors and the FullRow flag.
    /// </summary>
    public class ConditionFmt
    {
        public string Op { get; set; }
        public string Val { get; set; }
        public string Color { get; set; }
        public string Bgcolor { get; set; }
        public bool FullRow { get; set; }
    }
}
