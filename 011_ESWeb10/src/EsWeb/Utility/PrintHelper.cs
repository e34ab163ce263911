using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Xml;

namespace EsWeb.Utility
{
    /// <summary>The case printing's helpers for the site (those of the VB site's publicCls that the controllers call).</summary>
    public static class PrintHelper
    {
        /// <summary>
        /// The print settings of a case with each print area's bounds: a single area gets r1, c1, r2, c2; several
        /// (comma-separated) get the first one's bounds and PropValue2 = "r1,c1,r2,c2;…" of all of them. An empty
        /// print area is dropped.
        /// </summary>
        public static string Print_getCasePrintProp(string printRoot)
        {
            if (string.IsNullOrEmpty(printRoot)) return "";
            var doc = new XmlDocument { XmlResolver = null };
            doc.LoadXml(printRoot);
            var removeList = new List<XmlElement>();
            foreach (XmlElement elm in doc.SelectNodes("//Prop[@PropName='PrintArea']"))
            {
                string propV = elm.GetAttribute("PropValue1");
                if (propV == "")
                {
                    removeList.Add(elm);
                    continue;
                }
                string[] arr = propV.Split(',');
                int r1 = 0, c1 = 0, r2 = 0, c2 = 0;
                if (arr.Length == 1)
                {
                    if (!elm.HasAttribute("r1") && xlFunc.rngBound(propV, ref r1, ref c1, ref r2, ref c2)) SetBounds(elm, r1, c1, r2, c2);
                    continue;
                }
                if (!elm.HasAttribute("r1"))
                {
                    xlFunc.rngBound(arr[0], ref r1, ref c1, ref r2, ref c2);
                    SetBounds(elm, r1, c1, r2, c2);
                }
                else
                {
                    r1 = int.Parse(elm.GetAttribute("r1"));
                    c1 = int.Parse(elm.GetAttribute("c1"));
                    r2 = int.Parse(elm.GetAttribute("r2"));
                    c2 = int.Parse(elm.GetAttribute("c2"));
                }
                string tar = "";
                Pubfunc.f_appItemToList(r1 + "," + c1 + "," + r2 + "," + c2, ref tar, ";", false);
                for (int i = 1; i < arr.Length; i++)
                {
                    xlFunc.rngBound(arr[i], ref r1, ref c1, ref r2, ref c2);
                    Pubfunc.f_appItemToList(r1 + "," + c1 + "," + r2 + "," + c2, ref tar, ";", false);
                }
                elm.SetAttribute("PropValue2", tar);
            }
            foreach (var elm in removeList) elm.ParentNode.RemoveChild(elm);
            return doc.OuterXml;
        }

        static void SetBounds(XmlElement elm, int r1, int c1, int r2, int c2)
        {
            elm.SetAttribute("r1", r1.ToString());
            elm.SetAttribute("c1", c1.ToString());
            elm.SetAttribute("r2", r2.ToString());
            elm.SetAttribute("c2", c2.ToString());
        }

        /// <summary>The picture of a base64 text (a data URL's "data:…;base64," head is skipped).</summary>
        public static Bitmap Base64ToImage(string base64)
        {
            int comma = base64.IndexOf(',');
            var bytes = Convert.FromBase64String(comma >= 0 ? base64.Substring(comma + 1) : base64);
            return new Bitmap(new MemoryStream(bytes));
        }
    }
}
