using System.Xml;

namespace EsWeb.Models
{
    /// <summary>
    /// A user's output options (CESType_UserOption.DataOption) as the core reads them (cESM, cGetData):
    /// &lt;root&gt;&lt;rtt id="table id" hidden="field ids" fldsord="field ids"&gt;&lt;rtf id="field id" ordType="1|2"/&gt;…&lt;/rtt&gt;&lt;/root&gt;.
    /// </summary>
    public class XmlDataOption
    {
        readonly XmlDocument doc = new XmlDocument();

        public XmlDataOption(string xml)
        {
            doc.XmlResolver = null;
            if (!string.IsNullOrEmpty(xml)) doc.LoadXml(xml);
            if (doc.DocumentElement == null) doc.AppendChild(doc.CreateElement("root"));
        }

        /// <summary>The options of table id; null when it has none.</summary>
        public XmlDataOptionItem this[string id]
        {
            get
            {
                var node = (XmlElement)doc.DocumentElement.SelectSingleNode(string.Format("rtt[@id='{0}']", id));
                return node == null ? null : new XmlDataOptionItem(node);
            }
        }

        public XmlDataOptionItem Add(string id)
        {
            var node = doc.CreateElement("rtt");
            node.SetAttribute("id", id);
            doc.DocumentElement.AppendChild(node);
            return new XmlDataOptionItem(node);
        }

        public string Xml
        {
            get { return doc.OuterXml; }
        }
    }

    /// <summary>The options of one table: hidden fields and field order (comma lists of field ids), sort ("id:ordType,…").</summary>
    public class XmlDataOptionItem
    {
        readonly XmlElement node;

        public XmlDataOptionItem(XmlElement node)
        {
            this.node = node;
        }

        public string HiddenFlds
        {
            get { return node.GetAttribute("hidden"); }
            set { node.SetAttribute("hidden", value ?? ""); }
        }

        public string FldsOrd
        {
            get { return node.GetAttribute("fldsord"); }
            set { node.SetAttribute("fldsord", value ?? ""); }
        }

        public string Ords
        {
            get
            {
                var s = "";
                foreach (XmlElement rtf in node.SelectNodes("rtf"))
                    Pubfunc.f_appItemToList(rtf.GetAttribute("id") + ":" + rtf.GetAttribute("ordType"), ref s);
                return s;
            }
            set
            {
                foreach (XmlNode rtf in node.SelectNodes("rtf")) node.RemoveChild(rtf);
                foreach (var ord in (value ?? "").Split(new[] { ',' }, System.StringSplitOptions.RemoveEmptyEntries))
                {
                    var parts = ord.Split(':');
                    var rtf = node.OwnerDocument.CreateElement("rtf");
                    rtf.SetAttribute("id", parts[0]);
                    rtf.SetAttribute("ordType", parts.Length > 1 ? parts[1] : "1");
                    node.AppendChild(rtf);
                }
            }
        }

        /// <summary>Whether field fldId is shown or hidden.</summary>
        public DataOptionDefine this[int fldId]
        {
            get { return Pubfunc.f_itemExists(fldId.ToString(), HiddenFlds, ",") ? DataOptionDefine.Hidden : DataOptionDefine.Visible; }
        }
    }
}
