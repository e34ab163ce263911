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

        /// <summary>The first sheet's print properties (ESSheetPropRepo's names) that the page setup shows, by PrintPageModel field.</summary>
        static readonly string[,] PageProps =
        {
            { "PageHeader", "Header" }, { "PageFooter", "Footer" }, { "Orientation", "Orientation" }, { "Zoom", "Zoom" },
            { "WebPageHeader", "WebHeader" }, { "WebPageFooter", "WebFooter" }, { "IgnoreColor", "IgnoreColor" },
            { "MarginL", "MarginL" }, { "MarginT", "MarginT" }, { "MarginR", "MarginR" }, { "MarginB", "MarginB" },
            { "PaperSize", "PaperNo" }, { "PaperWidth", "PaperWidth" }, { "PaperHeight", "PaperHeight" },
            { "PaperSizeUnit", "PaperSizeUnit" }, { "Overprint", "Overprint" }, { "PrintFlds", "PrintFlds" },
            { "NotPrint_rngType", "NotPrintArea" }, { "FldsNotPrint", "FldsNotPrint" }, { "PaperName", "PaperName" },
            { "FooterFixed", "FooterFixed" }, { "RptFooterFixed", "RptFooterFixed" }, { "RefreshHeight", "RefreshHeight" },
            { "FitToPagesWide", "FitToPagesWide" }, { "FitToPagesTall", "FitToPagesTall" }
        };

        /// <summary>
        /// 模板打印页面属性: the template's page setup (its first sheet's print properties and print watermark), with addr
        /// as the page header (which 0) or footer (any other which) when given; the template file is written to tmpPath,
        /// where SaveExcelPageSetup sets the page up before it is stored again.
        /// </summary>
        public static PrintPageModel Print_ShowPropSetup(CESTypeConnState st, string rtId, string tmpPath, string addr, int which)
        {
            var repo = new ESSheetPropRepo();
            repo.Connect(st);
            repo.Init(rtId, 1);
            if (!repo.Load())
            {
                throw new Exception(repo.ErrDescription);
            }
            var model = new PrintPageModel();
            for (int i = 0; i < PageProps.GetLength(0); i++)
            {
                ESSheetProp sp;
                if (!repo.Map().TryGetValue("1/" + PageProps[i, 0], out sp)) continue;
                var f = typeof(PrintPageModel).GetField(PageProps[i, 1]);
                if (f.FieldType == typeof(bool)) f.SetValue(model, sp.PropValue1 == "1" || string.Equals(sp.PropValue1, "True", StringComparison.OrdinalIgnoreCase));
                else if (f.FieldType == typeof(int)) { int n; int.TryParse(sp.PropValue1, out n); f.SetValue(model, n); }
                else f.SetValue(model, sp.PropValue1);
            }
            if (addr != "")
            {
                if (which == 0) model.Header = addr; else model.Footer = addr;
            }
            var wm = repo.GetWaterMarking(rtId, 1);
            if (wm != null)
            {
                var w = wm.WaterMarking;
                model.optWaterMarking = 1;
                model.WaterMark = new PostWaterMark
                {
                    Type = w.Type, Word = w.Word, WordDesc = w.WordDesc, FontName = w.FontName, FontSize = w.FontSize,
                    FontColor = "#" + w.FontColor.R.ToString("X2") + w.FontColor.G.ToString("X2") + w.FontColor.B.ToString("X2"),
                    Opacity = w.Opacity, Angle = w.Angle, Position = w.Position, ImgWidth = w.ImgWidth, ImgHeight = w.ImgHeight
                };
            }

            var tmpRepo = new cTmpRepo();
            tmpRepo.Connect(st, "", "");
            string file = "", ext = "xlsx";
            if (!tmpRepo.GetTmpFile(rtId, ref file, ref ext, CESEnum_fileFormat.xlsx))
            {
                throw new Exception(tmpRepo.ErrDescription);
            }
            Directory.CreateDirectory(Path.GetDirectoryName(tmpPath));
            File.Copy(file, tmpPath, true);
            return model;
        }

        /// <summary>
        /// 保存页面设置: stores the page setup as the template's first sheet's print properties and print watermark, and
        /// sets the first sheet of the workbook at tmpPath up the same way (orientation, paper, zoom, fit to pages).
        /// </summary>
        public static void SaveExcelPageSetup(CESTypeConnState st, string rtId, PrintPageModel pageSetup, string tmpPath)
        {
            var repo = new ESSheetPropRepo();
            repo.Connect(st);
            repo.Init(rtId, 0);
            if (!repo.Load())
            {
                throw new Exception(repo.ErrDescription);
            }
            var doc = new XmlDocument { XmlResolver = null };
            doc.LoadXml(repo.Prop());
            var rt = doc.DocumentElement.SelectSingleNode("RT") as XmlElement;
            if (rt == null)
            {
                rt = doc.CreateElement("RT");
                rt.SetAttribute("RtId", rtId);
                doc.DocumentElement.AppendChild(rt);
            }
            var sheet = rt.SelectSingleNode("Sheet[@sh='1']") as XmlElement;
            if (sheet == null)
            {
                sheet = doc.CreateElement("Sheet");
                sheet.SetAttribute("sh", "1");
                rt.AppendChild(sheet);
            }
            for (int i = 0; i < PageProps.GetLength(0); i++)
            {
                object v = typeof(PrintPageModel).GetField(PageProps[i, 1]).GetValue(pageSetup);
                var prop = sheet.SelectSingleNode("Prop[@PropName='" + PageProps[i, 0] + "']") as XmlElement;
                if (prop == null)
                {
                    prop = doc.CreateElement("Prop");
                    prop.SetAttribute("PropType", "1");
                    prop.SetAttribute("PropName", PageProps[i, 0]);
                    sheet.AppendChild(prop);
                }
                prop.SetAttribute("PropValue1", v is bool ? ((bool)v ? "1" : "0") : Convert.ToString(v));
            }
            var old = sheet.SelectSingleNode("WaterMarking");
            if (old != null) sheet.RemoveChild(old);
            if (pageSetup.optWaterMarking != 0 && pageSetup.WaterMark != null)
            {
                var w = pageSetup.WaterMark;
                var wm = new ESWaterMarking { RtId = rtId, SheetId = 1, UseFor = CESEnum_WaterMarkingUseFor.customPrint };
                var d = wm.WaterMarking;
                d.Type = w.Type; d.Word = w.Word; d.WordDesc = w.WordDesc; d.FontName = w.FontName; d.FontSize = w.FontSize;
                d.Opacity = w.Opacity; d.Angle = w.Angle; d.Position = w.Position; d.ImgWidth = w.ImgWidth; d.ImgHeight = w.ImgHeight;
                if (!string.IsNullOrEmpty(w.FontColor)) d.FontColor = ColorTranslator.FromHtml(w.FontColor);
                if (w.Type != 0 && !string.IsNullOrEmpty(w.Image)) { d.Image = Base64ToImage(w.Image); d.ImageFormat = w.ImageFormat; }
                var wdoc = new XmlDocument();
                wdoc.LoadXml(wm.ToXml());
                sheet.AppendChild(doc.ImportNode(wdoc.DocumentElement, true));
            }
            if (!repo.Save(doc.OuterXml, false))
            {
                throw new Exception(repo.ErrDescription);
            }

            NPOI.SS.UserModel.IWorkbook book;
            using (var fs = File.OpenRead(tmpPath))
            {
                book = NPOI.SS.UserModel.WorkbookFactory.Create(fs);
            }
            var sh = book.GetSheetAt(0);
            var ps = sh.PrintSetup;
            ps.Landscape = pageSetup.Orientation == 2;
            if (pageSetup.PaperNo > 0) ps.PaperSize = (short)pageSetup.PaperNo;
            short n;
            if (short.TryParse(pageSetup.Zoom, out n) && n > 0) ps.Scale = n;
            if (short.TryParse(pageSetup.FitToPagesWide, out n)) { sh.FitToPage = true; ps.FitWidth = n; }
            if (short.TryParse(pageSetup.FitToPagesTall, out n)) { sh.FitToPage = true; ps.FitHeight = n; }
            using (var fs = File.Create(tmpPath))
            {
                book.Write(fs);
            }
        }
    }
}
