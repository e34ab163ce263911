/*
 * Models a workflow drawing (shapes, connecting lines and canvas settings) and converts it to and
 * from XML text. ToXmlString writes a graphic root holding a shapes and a lines element, one child
 * per shape or line. FromXmlString reads the same attribute names back into a new WFGraphic. Most
 * numbers pass through the same DftFormat provider in both directions. The defaults line up on
 * both sides: an object starts with zoom 10 and scale 1, and missing zf, scale or offset
 * attributes read back as 10, 1 and 0.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;
using ESCore;
using System.Xml.Serialization;


namespace EsWeb.Models
{
    /// <summary>
    /// One shape as read from or written to a shape element; each field maps to the attribute of
    /// the same name, and lines stays the raw attribute string.
    /// </summary>
    public class WFShape
    {
        public string key;
        public int style;
        public int selected;
        public string text;
        public float x;
        public float y;
        public float w;
        public float h;
        public string lines;
    }

    //流程折线 PT
    public class WFLine
    {
        public string key;
        public bool selected;
        public string startKey;
        public string endKey;
        public int startPId;
        public int endPId;
        public float[] movePoint;
        public string desc;
        public string lColor;
        /// <summary>
        /// Starts at 1 for a line built in code; FromXmlString overwrites it with whatever the
        /// lWidth attribute converts to.
        /// </summary>
        public int lWidth = 1;
        public int lineCap;
    }

    public class WFGraphic
    {
        public int w;
        public int h;
        /// <summary>
        /// Zoom defaults to 10. ToXmlString writes 10 when zf is 0, and FromXmlString reads 10 when
        /// the attribute is empty, so a zero never survives a round trip.
        /// </summary>
        public decimal zf = 10;
        public List<WFShape> shapes = new List<WFShape>();
        public List<WFLine> lines = new List<WFLine>();
        public double scale = 1;
        public double offsetX;
        public double offsetY;

        public static WFGraphic FromXmlString(string _xml)
        {
            // Null or empty input yields null rather than an empty graphic, so callers must check
            // the result before use.
            if (string.IsNullOrEmpty(_xml)) { return null; }
            DftFormat m_Format = new DftFormat();

            WFGraphic oWFg = new WFGraphic();
            // 加载 
            XmlDocument o_xmlDoc = new XmlDocument();
            // With no resolver, LoadXml fetches no external DTD or entity that the text refers to.
            o_xmlDoc.XmlResolver = null;
            o_xmlDoc.LoadXml(_xml);

            // The leading // searches the whole document, so the graphic element is found wherever
            // it sits.
            XmlElement element = (XmlElement)o_xmlDoc.SelectSingleNode("//graphic");
            if (element != null)
            {
                // w and h must be present and numeric, since int.Parse throws otherwise; they are
                // parsed with the current culture, not m_Format.
                oWFg.w = int.Parse(element.GetAttribute("w"));
                oWFg.h = int.Parse(element.GetAttribute("h"));
                oWFg.zf = element.GetAttribute("zf") == "" ? 10 : decimal.Parse(element.GetAttribute("zf"), m_Format);
                oWFg.scale = element.GetAttribute("scale") == "" ? 1 : double.Parse(element.GetAttribute("scale"), m_Format); ;
                oWFg.offsetX = element.GetAttribute("offsetX") == "" ? 0 : double.Parse(element.GetAttribute("offsetX"), m_Format);
                oWFg.offsetY = element.GetAttribute("offsetY") == "" ? 0 : double.Parse(element.GetAttribute("offsetY"), m_Format);
            }

            //shapes
            XmlElement node = (XmlElement)element.SelectSingleNode("//shapes");
            if (node != null)
            {
                // Every child is cast to XmlElement, so the shapes element may hold only elements.
                // Each child becomes a shape whatever its element name.
                foreach (XmlElement element3 in node.ChildNodes)
                {
                    oWFg.shapes.Add(new WFShape
                    {
                        key = element3.GetAttribute("key"),
                        style = ConvertHelper.ToInt32(element3.GetAttribute("style")),
                        selected = ConvertHelper.ToInt32(element3.GetAttribute("selected")),
                        text = element3.GetAttribute("text"),
                        x = float.Parse(element3.GetAttribute("x"), m_Format),
                        y = float.Parse(element3.GetAttribute("y"), m_Format),
                        w = float.Parse(element3.GetAttribute("w"), m_Format),
                        h = float.Parse(element3.GetAttribute("h"), m_Format),
                        lines = element3.GetAttribute("lines")
                    });
                }
            }

            //lines
            XmlElement lineelements = (XmlElement)element.SelectSingleNode("//lines");
            if (lineelements != null)
            {
                foreach (XmlElement line in lineelements.ChildNodes)
                {
                    // key is read through Attributes, so a line without a key attribute throws.
                    // Any other missing attribute arrives as an empty string for its converter.
                    oWFg.lines.Add(new WFLine
                    {
                        key = line.Attributes["key"].Value,
                        selected = ConvertHelper.ToBoolean(line.GetAttribute("selected")),
                        startKey = line.GetAttribute("startKey"),
                        endKey = line.GetAttribute("endKey"),
                        startPId = ConvertHelper.ToInt32(line.GetAttribute("startPId")),
                        endPId = ConvertHelper.ToInt32(line.GetAttribute("endPId")),
                        movePoint = Util.SplitNum4Xml(line.GetAttribute("movePoint"), m_Format),
                        desc = line.GetAttribute("desc"),
                        lColor = line.GetAttribute("lColor"),
                        lWidth = ConvertHelper.ToInt32(line.GetAttribute("lWidth")),
                        lineCap = ConvertHelper.ToInt32(line.GetAttribute("lineCap"))
                    });
                }
            }
            return oWFg;
        }

        /// <summary>
        /// 转换为XMLString,存储于XML字段
        /// </summary>
        /// <returns>XML字符串</returns>
        public string ToXmlString()
        {
            // 创建XML文档
            XmlDocument document = new XmlDocument();
            DftFormat m = new DftFormat();
            // 开始创建
            XmlElement node = document.CreateElement("graphic");
            node.SetAttribute("w", this.w.ToString(m));
            node.SetAttribute("h", this.h.ToString(m));
            // A zero zoom is written as 10, matching the default applied when reading.
            node.SetAttribute("zf", (this.zf == 0 ? 10 : this.zf).ToString());
            node.SetAttribute("scale", this.scale.ToString(m));
            node.SetAttribute("offsetX", this.offsetX.ToString(m));
            node.SetAttribute("offsetY", this.offsetY.ToString(m));
            // 追加至文档
            document.AppendChild(node);


            //shapes
            XmlElement element = document.CreateElement("shapes");
            foreach (WFShape item in this.shapes)
            {
                XmlElement element2 = document.CreateElement("shape");
                element2.SetAttribute("key", item.key);
                element2.SetAttribute("style", item.style.ToString(m));
                element2.SetAttribute("selected", item.selected.ToString(m));
                element2.SetAttribute("text", item.text);
                element2.SetAttribute("x", item.x.ToString(m));
                element2.SetAttribute("y", item.y.ToString(m));
                element2.SetAttribute("w", item.w.ToString(m));
                element2.SetAttribute("h", item.h.ToString(m));
                element2.SetAttribute("lines", item.lines);
                element.AppendChild(element2);
            }
            node.AppendChild(element);

            //lines
            XmlElement element5 = document.CreateElement("lines");
            foreach (WFLine line in this.lines)
            {
                XmlElement wxml = document.CreateElement("line");
                wxml.SetAttribute("key", line.key);
                // Written in lower case as true or false, which is the text FromXmlString later
                // hands to ConvertHelper.ToBoolean.
                wxml.SetAttribute("selected", line.selected.ToString().ToLower());
                wxml.SetAttribute("startKey", line.startKey);
                wxml.SetAttribute("endKey", line.endKey);
                wxml.SetAttribute("startPId", line.startPId.ToString(m));
                wxml.SetAttribute("endPId", line.endPId.ToString(m));
                // Util.JoinNum4Xml is the writer paired with the SplitNum4Xml call that reads
                // movePoint back.
                wxml.SetAttribute("movePoint", Util.JoinNum4Xml(line.movePoint, m));
                wxml.SetAttribute("desc", line.desc);
                wxml.SetAttribute("lColor", line.lColor);
                wxml.SetAttribute("lWidth", line.lWidth.ToString(m));
                wxml.SetAttribute("lineCap", line.lineCap.ToString(m));
                element5.AppendChild(wxml);
            }
            node.AppendChild(element5);

            // Returns only the markup of the graphic root; no XML declaration appears, because
            // none was created.
            return document.OuterXml;
        }

    }
}
