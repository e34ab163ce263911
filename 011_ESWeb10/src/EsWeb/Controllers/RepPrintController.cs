/*
 * Renders report cases into page images for on-screen preview and printing, and keeps per-sheet
 * print settings. Most actions load a WebBookRepo into the oWebBook field and build four XML
 * strings: template, record, print properties and shapes. They pass these to an ESCasePrint
 * instance and return its bitmaps as Base64 preview images. Per-sheet settings go into the
 * m_t_Prop table first, through SaveConfig or SetSheetPrtProp, and _Print then merges those rows
 * into the property XML, so that table must be created and filled before _Print runs. Watermark
 * text is completed from user info and cell text before rendering, and the m_oXml document is
 * shared by the shape builders.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Web;
using System.Web.Http;
using System.Web.Mvc;
using System.Drawing;
using System.Drawing.Printing;
using System.Data;
using System.Xml;
using System.Collections.Generic;
using System.Text;
using System.Drawing.Imaging;
using ESBasePrint;
using CLDBCommon;
using NPOI.HSSF.Util;

using EsWeb.Utility; // extensions
using EsWeb.Utility.ESWebCore;
using EsWeb.Models;
using Newtonsoft.Json;

namespace EsWeb.Controllers
{
    /// <summary>
    /// Holds per-request state in fields: the loaded case book, the shared shape document and the
    /// in-memory property table, all of which the private helpers read instead of taking them as
    /// arguments.
    /// </summary>
    [Auth]
    public class RepPrintController : BaseApiController
    {
        bool mbHasError = false;
        /// <summary>
        /// Case book the current action works on. RepPrint, CheckPrintTimes, WpsRepPrint and
        /// MbRepPrint assign it, and _Print, GetPicOnTmp, AddSheetProp and the watermark
        /// substitution read it.
        /// </summary>
        WebBookRepo oWebBook;
		/// <summary>
		/// Shared document. MakeShapeXML creates the ShapeAttribute root from it, and EsShape2Xml
		/// creates every shape element from it, so the root and its children share one owner
		/// document and can be appended to each other.
		/// </summary>
		XmlDocument m_oXml = new XmlDocument();   //这个是比较常用的

        /// <summary>
        /// Builds the shape XML handed to the renderer. It adds user pictures from WebContent/pics
        /// first, then one shape for each image cell in rcXML, then one for each chart image under
        /// WebContent/charts, all as children of one ShapeAttribute element.
        /// </summary>
        private string MakeShapeXML(XmlElement tpRoot, string rcXML)
        {
            // Created before the LoadXml call below. Loading rcXML replaces the document's content
            // but leaves this detached element usable, because it still belongs to m_oXml.
            var rcXml = m_oXml.CreateElement("ShapeAttribute");
            var picsRoot = (XmlElement)tpRoot.SelectSingleNode("WebContent/pics");
            // Pictures are only read when the pics node exists and has children; an empty or
            // missing pics node adds no shapes.
            if (picsRoot != null && picsRoot.HasChildNodes) {
                GetPicOnTmp(rcXml, picsRoot);
            }
            // From here on m_oXml holds the record XML, and its root is used only to find image
            // cells.
            m_oXml.LoadXml(rcXML);
            var rootElement = m_oXml.DocumentElement;
            // Both caches are keyed by the sheet index string, so the XPath lookups into the
            // template run once per sheet rather than once per image cell.
            var standards = new Dictionary<string, XmlElement>(); // sheetIndex - standardAtt
            var attributes = new Dictionary<string, XmlElement>(); // sheetIndex - att
            // The template's first child is expected to hold bk, whose sh children carry each
            // sheet's att settings with standard, rows and cols.
            var sheetBg = tpRoot.FirstChild.SelectSingleNode("bk");

            // 取单元格的__src
            foreach (XmlElement fld in rootElement.SelectNodes("t/r/f[@bt='6' and @src!='']"))
            {
                // Each matched f node is an image cell: bt is '6' and src is non-empty. sh gives
                // the sheet, and r1..r2 with c1..c2 give the inclusive merged cell range the
                // picture must fit into.
                var sheetIndex = fld.GetAttribute("sh");
                var topLeftCellRow = ConvertHelper.ToInt32(fld.GetAttribute("r1"));
                var bottomRightCellRow = ConvertHelper.ToInt32(fld.GetAttribute("r2"));
                var topLeftCellCol = ConvertHelper.ToInt32(fld.GetAttribute("c1"));
                var bottomRightCellCol = ConvertHelper.ToInt32(fld.GetAttribute("c2"));
                XmlElement standard, attribute;
                // The first image on a sheet fills both caches. Later images on the same sheet
                // reuse them, including a null entry when the sheet has no att or standard node.
                if (!standards.ContainsKey(sheetIndex))
                {
                    // 取 tp中，对应sheet节点下的，standard节点
                    standard = (XmlElement)sheetBg.SelectSingleNode(
                        "sh/att/standard[../../@i=" + sheetIndex + "]"); // sh[@i=" + sheetIndex + "]/att/standard
                    // 取 tp中，对应sheet节点下的，att节点
                    attribute = (XmlElement)sheetBg.SelectSingleNode("sh/att[../@i=" + sheetIndex + "]");
                    standards.Add(sheetIndex, standard);
                    attributes.Add(sheetIndex, attribute);
                }
                else
                {
                    standard = standards[sheetIndex];
                    attribute = attributes[sheetIndex];
                }
                // The standard height and width apply to every row or column that no rowheight or
                // colwidth range covers.
                var standardHeight = standard.Attributes["height"].Value;
                var standardWidth = standard.Attributes["width"].Value;
                // 利用att的数据，求出这个fld的高宽，记为int高和int宽
                int height = 0;
                // Sums the rows of the range, for example rows 3..4 where row 3 lies in a
                // rowheight range of height 20 and row 4 in none, with standard height 15, giving
                // 35.
                for (int i = topLeftCellRow; i <= bottomRightCellRow; i++)
                {
                    // Matches the row element whose inclusive r1..r2 range contains i; the height
                    // lives on its parent rowheight element, not on the row itself.
                    var row = attribute.SelectSingleNode("rows/rowheight/row[" + i + ">= @r1 and " + i + " <= @r2]");
                    height += ConvertHelper.ToInt32(row == null ? standardHeight : row.ParentNode.Attributes["height"].Value);
                }
                int width = 0;
                // Columns are summed the same way, taking colwidth ranges or the standard width.
                for (int i = topLeftCellCol; i <= bottomRightCellCol; i++)
                {
                    var col = attribute.SelectSingleNode("cols/colwidth/col[" + i + ">= @c1 and " + i + " <= @c2]");
                    width += ConvertHelper.ToInt32(col == null ? standardWidth : col.ParentNode.Attributes["width"].Value);
                }
                // 图片路径
                var imageBase64Str = "";
                // src is taken relative to the site root and mapped to a physical file path, and
                // Image.FromFile throws when that file does not exist.
                var imagePath = Util.MapPath("~/" + fld.GetAttribute("src")); // xml中fld的src属性，含有文件名

                // ---------------------------------------------     缩放并居中算法    ------------------------------------------
                var imgRatio = 0.0f;
                var imgWidth = 0.0f;
                var imgHeight = 0.0f;
                using (var image = Image.FromFile(imagePath))
                {
                    using (var stream = new MemoryStream())
                    {
                        // Every source format is re-encoded as PNG before Base64 encoding, so the
                        // renderer always gets PNG data.
                        image.Save(stream, ImageFormat.Png);
                        imageBase64Str = Convert.ToBase64String(stream.ToArray());
                        imgRatio = image.Width / (float) image.Height;
                        imgWidth = image.Width; // result1,保证缩放
                        imgHeight = image.Height;
                        // A picture larger than the cell in either direction is shrunk with its
                        // aspect ratio kept. When the cell is relatively wider than the picture,
                        // height limits; otherwise width limits. Example: cell 200x100 (ratio 2),
                        // picture 300x300 (ratio 1): 2 > 1, so height 100 and width 100.
                        if (imgWidth > width || imgHeight > height)
                        {
                            if (width * 1.0f / height > imgRatio)
                            {
                                imgHeight = height;
                                imgWidth = imgHeight*imgRatio;
                            }
                            else
                            {
                                imgWidth = width;
                                imgHeight = width / imgRatio;
                            }
                        }
                        else if (width * 1.0f / height > imgRatio)
                        {
                            imgHeight = height;
                            imgWidth = imgHeight * imgRatio; // result2,保证居中
                        }
                        else
                        {
                            // Here the cell is relatively taller than the picture, so width fills
                            // the cell. Example: cell 100x200, picture 50x50: 0.5 is not above 1,
                            // so width 100 and height 100.
                            imgHeight = width / imgRatio;
                            imgWidth = width; // result2,保证居中
                        }
                    }
                }

                // Top and Left centre the picture in the cell, then shift it by 1 and shrink it by
                // 2 to leave a margin. Example: cell 200x100 with a 100x100 result gives Left 51,
                // Top 1, Width 98, Height 98.
                var shape = new EsShape
                {
                    Sheet = sheetIndex,
                    TopLeftCellRow = topLeftCellRow,
                    TopLeftCellCol = topLeftCellCol,
                    BottomRightCellRow = bottomRightCellRow,
                    // 左右间距相同的算法,左右各空2px
                    Top = ((height - imgHeight)/2)+1,
                    Left = ((width - imgWidth)/2)+1,
                    Width = imgWidth-2,
                    Height = imgHeight-2,
                    src = imageBase64Str
                };
                EsShape2Xml(shape, rcXml);
            }

            // Chart images are optional; without a charts node only pictures and image cells are
            // written.
            var chartsRoot = tpRoot.SelectSingleNode("WebContent/charts");
            if (chartsRoot != null)
            {
                foreach (XmlNode chartNode in chartsRoot.ChildNodes)
                {
                    // The chart's sheet attribute is zero-based and becomes the one-based
                    // numbering used by the other shapes, so sheet 0 becomes '1'. int.Parse throws
                    // on a non-numeric value.
                    var sheetid = int.Parse(Util.GetAttribute(chartNode, "sheet")) + 1;
                    // This default position applies when the chart node has no left attribute.
                    var left = 100.0;
                    var top = 350.0;
                    var width = Util.ParseDftDouble(Util.GetAttribute(chartNode, "width"), 0);
                    var height = Util.ParseDftDouble(Util.GetAttribute(chartNode, "height"), 0);
                    var fileName = Util.GetAttribute(chartNode, "fileName");
                    // fileName is used as given, without MapPath, and a chart whose file is
                    // missing adds no shape.
                    if (System.IO.File.Exists(fileName))
                    {
                        var imgStr = "";
                        using (var image = Image.FromFile(fileName))
                        {
                            using (var stream = new MemoryStream())
                            {
                                image.Save(stream, ImageFormat.Png);
                                imgStr = Convert.ToBase64String(stream.ToArray());
                            }

                        }
                        // Only the presence of left is checked. top is read together with it and
                        // falls back to 0 if absent.
                        if (chartNode.Attributes["left"] != null)
                        {
                            left = Util.ParseDftDouble(Util.GetAttribute(chartNode, "left"), 0); // 如果left和attr不为空,优先用这个
                            top = Util.ParseDftDouble(Util.GetAttribute(chartNode, "top"), 0);
                        }
                        // Charts are anchored at cell row 1 and column 1, and their placement
                        // comes entirely from Top and Left.
                        var shape = new EsShape
                        {
                            Sheet = sheetid.ToString(),
                            TopLeftCellRow = 1,
                            TopLeftCellCol = 1,
                            BottomRightCellRow = 1,
                            Top = top,
                            Left = left,
                            Width = width,
                            Height = height,
                            src = imgStr
                        };
                        EsShape2Xml(shape, rcXml);
                    }
                }
            }
            // Pictures, image cells and charts come out in that order as children of
            // ShapeAttribute.
            return rcXml.OuterXml;
        }
        /// <summary>
        /// 获取tmp目录下的图片，写入rcXml文件中
        /// </summary>
        public void GetPicOnTmp(XmlElement shapesRoot, XmlElement picsRoot) {
            // Makes the fetch through cTmpRepo run at most once per call. After that, any picture
            // file still missing is skipped instead of fetched again.
            var getFromYes = false;
            // Only pics entries with utype '1' are handled; every other utype is skipped.
            foreach (XmlElement pic in picsRoot.ChildNodes) {
				// utype 1:from sever tmp
				// utype 2:from local yes
				if (pic.GetAttribute("utype") != "1") {continue;}
				
				// The picture path is relative to the logged-in user's work directory.
				string picPath = st.loginInfo.workDir + Path.DirectorySeparatorChar + pic.GetAttribute("path");
				if (!System.IO.File.Exists(picPath)) {
					// No fetch is attempted when the login type is unknown, and none after the
					// first fetch; the picture is simply skipped.
					if (st.loginInfo.loginType == CESEnum_LoginType.logUnknow || getFromYes) {
						continue;
					}
					// GetCss is called with the case's RtId, and the file's existence is checked
					// again afterwards, because only a file present after this call can be drawn.
					var repo = new cTmpRepo();
					repo.Connect(st);
					repo.GetCss(oWebBook.thisBook.RtId, true);
                    getFromYes = true;
					if (!System.IO.File.Exists(picPath)) {  // 远程用户从yes只能取一次css
                        continue;
                    }
                }
                string imageBase64Str = "";
                using (var image = Image.FromFile(picPath))
                {
                    using (var stream = new MemoryStream())
                    {
                        image.Save(stream, ImageFormat.Png);
                        imageBase64Str = Convert.ToBase64String(stream.ToArray());
                    }
                }
                // Position prefers l_rela and t_rela over l and t when those attributes exist.
                // BottomRightCellRow falls back to r when r2 is absent, and empty sizes or
                // positions parse to the default 0.
                var shape = new EsShape
                {
                    Sheet = pic.GetAttribute("sh"),
                    Left = Util.ParseDftDouble(pic.GetAttribute(!pic.HasAttribute("l_rela") ? "l" : "l_rela"), 0),
                    Top = Util.ParseDftDouble(pic.GetAttribute(!pic.HasAttribute("t_rela") ? "t" : "t_rela"), 0),
                    Height = Util.ParseDftDouble(pic.GetAttribute("h"), 0),
                    Width = Util.ParseDftDouble(pic.GetAttribute("w"), 0),
                    TopLeftCellRow = ConvertHelper.ToInt32(pic.GetAttribute("r")),
                    TopLeftCellCol = ConvertHelper.ToInt32(pic.GetAttribute("c")),
                    BottomRightCellRow = ConvertHelper.ToInt32(pic.GetAttribute(!pic.HasAttribute("r2") ? "r" : "r2")),
                    src = imageBase64Str
                };
                EsShape2Xml(shape, shapesRoot);
            }
        }
        /// <summary>
        /// Appends one shape element to shapeRoot. Numbers are written through
        /// Util.DftDoubleString, and Zorder, HANDLE and type always get the fixed values shown,
        /// whatever the shape.
        /// </summary>
        private void EsShape2Xml(EsShape shape, XmlElement shapeRoot)
        {
            var shapele = m_oXml.CreateElement("shape");
            // The element is attached first and its attributes set afterwards; both are allowed
            // because m_oXml owns shapeRoot as well.
            shapeRoot.AppendChild(shapele);
            shapele.SetAttribute("Sheet", shape.Sheet);
            shapele.SetAttribute("TopLeftCellRow", shape.TopLeftCellRow.ToString());
            shapele.SetAttribute("TopLeftCellCol", shape.TopLeftCellCol.ToString());
            shapele.SetAttribute("BottomRightCellRow", shape.BottomRightCellRow.ToString());
            shapele.SetAttribute("Top", Util.DftDoubleString(shape.Top));
            shapele.SetAttribute("Left", Util.DftDoubleString(shape.Left));
            shapele.SetAttribute("Width", Util.DftDoubleString(shape.Width));
            shapele.SetAttribute("Height", Util.DftDoubleString(shape.Height));
            shapele.SetAttribute("Zorder", "1");
            shapele.SetAttribute("HANDLE", "-1");
            shapele.SetAttribute("src", shape.src);
            shapele.SetAttribute("type", "0");
        }

        /// <summary>
        /// 网络版使用打印
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        private ApiResult Print(string data)
        {
            // 打印完获得图片集合
            var dpi = 600;
            // Pages are rendered at 600 dpi, but the reported size is scaled to 96 dpi so the
            // client shows them at screen size while keeping the dense pixels. Example: 4960
            // pixels wide gives 4960*96/600 = 793 after integer division.
            var images = _Print(data, dpi: dpi);
            var previewImages = new List<PreviewImage>();
            for (int i = 0; i < images.Count; i++)
            {
                using (var stream = new System.IO.MemoryStream())
                {
                    var previewImage = new PreviewImage();
                    // 原始是dpi=600的图片，但是预览显示是96dpi，所以需按比例缩小图片像素
                    previewImage.Height = images[i].Height * 96 / dpi;
                    previewImage.Width = images[i].Width * 96 / dpi;
                    images[i].Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                    // Each bitmap is disposed right after encoding, so the list from _Print cannot
                    // be used again after this loop.
                    images[i].Dispose();
                    previewImage.src = Convert.ToBase64String(stream.ToArray());
                    previewImages.Add(previewImage);
                }
            }
            return Api(previewImages);
        }
        /// <summary>
        /// 打印后获得图片集合，网络版和客户端均用这个
        /// </summary>
        /// <param name="data"></param>
        /// <param name="activeSheet"></param>
        /// <param name="dpi"></param>
        /// <returns></returns>
        private List<Bitmap> _Print(string data, int activeSheet = -1, int dpi = 96)
        {
            // options takes the form 'a,b,c', optionally followed by '|...'. Only the part before
            // the first '|' is kept, and a value that starts with '|' is not split, because
            // IndexOf must be above 0.
            var option = ConvertHelper.ToString(Request["options"]);
            if (option.IndexOf('|') > 0) { // at post
                option = option.Split('|')[0];
            }
            // A missing options value becomes '1,0,1'. The option needs at least three comma
            // fields, because the third is indexed below.
            if (string.IsNullOrEmpty(option)) { // at www/wps
                option = "1,0,1";
            }
            var activesheet = -1;
            var clearform = true;
            // A third field of '1' prints only the requested activesheet from the request. Any
            // other value keeps -1, which makeRcXml receives as the sheet argument.
            if (option.Split(',')[2] == "1") // 打印当前页
            {
                activesheet = ConvertHelper.ToInt32(Request["activesheet"]);
            }
            // 此时activesheet==0
            if (activesheet == 0) {
                // A sheet number of 0 is replaced by the activeSheet argument when a caller passed
                // one, as MbRepPrint does, and otherwise by sheet 1.
                activesheet = (activeSheet != -1) ? activeSheet : 1;
            } 
            // Keyed by one-based sheet id, and filled only for sheets that have a RefreshHeight
            // Prop.
            Dictionary<int, bool> hasRefreshHeights = new Dictionary<int, bool>(); // 是否刷新表格高度
            // 处理单元格数据
            oWebBook.m_oXlBookData.cells = Util.JoinClnArrvToSession(data, oWebBook, false, false);

            // 打印tp，取自缓存的，并未对tp中css表格数据进行修改，如显示形态.形态是动态的，如果保存了这个css，以后想修改就不行
            XmlElement tpRoot = (XmlElement)oWebBook.moTpRoot.Clone();
            
            // 输出对应显示形态的数据。返回rcDate数据
            string rcXML = oWebBook.makeRcXml(tpRoot, false, clearform, activesheet); // may be use clone nodes
            // Serialized after makeRcXml, so the string reflects the cloned template as makeRcXml
            // left it, while the cached moTpRoot stays unchanged.
            var tpString = tpRoot.OuterXml;

            // 从tp的\pic中找到tmp 1 中对应用户图片，vml img输出，返回css
            var shapeXML = MakeShapeXML(oWebBook.moTpRoot, rcXML);

            // 修改rtProp数据，以页为单位输出
            string xmlString = oWebBook.thisBook.PrintProp;
            // The case print properties are passed through PrintHelper before parsing, and all
            // later edits apply to that result.
            xmlString = PrintHelper.Print_getCasePrintProp(xmlString);
            var xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(xmlString);
            // Counts the Sheet nodes of the current RtId. The loop then looks each one up by sh
            // from 1 to that count, so sh values are expected to run from 1 without gaps.
            var sheetCount = xmlDoc.DocumentElement.SelectNodes(string.Format("RT[@RtId='{0}']/Sheet", oWebBook.thisBook.RtId)).Count; // 当前流程的Sheet数量
            for (var sheetid = 1; sheetid <= sheetCount; sheetid++) {
                var sheetNode = xmlDoc.DocumentElement.SelectSingleNode(
                    string.Format("RT[@RtId='{0}']/Sheet[@sh='{1}']", oWebBook.thisBook.RtId, sheetid.ToString()));
                // Merges m_t_Prop rows for this sheet: a matching Prop gets its PropValue1
                // replaced, otherwise a new Prop with PropType 0 is appended. Only the ten names
                // tested below are looked up, so any other name is always appended as a new Prop.
                for (var i = 0; i < m_t_Prop.RecordNum; i++)
                {
                    var propName = m_t_Prop.GetFldValue<string>("PropName", i);
                    if (m_t_Prop.GetFldValue<int>("SheetId", i) != sheetid) continue;
                        XmlNode propNode = null;
                        if (propName.Equals("Orientation")) {
                            propNode = sheetNode.SelectSingleNode("Prop[@PropName='Orientation']");
                        } else if(propName.Equals("Margin")) {
                            propNode = sheetNode.SelectSingleNode("Prop[@PropName='Margin']");
                        } else if (propName.Equals("IgnoreColor")) {
                            propNode = sheetNode.SelectSingleNode("Prop[@PropName='IgnoreColor']");
                        } else if (propName.Equals("PaperName")) {
                            propNode = sheetNode.SelectSingleNode("Prop[@PropName='PaperName']");
                        } else if (propName.Equals("PaperHeight")) {
                            propNode = sheetNode.SelectSingleNode("Prop[@PropName='PaperHeight']");
                        } else if (propName.Equals("PaperWidth")) {
                            propNode = sheetNode.SelectSingleNode("Prop[@PropName='PaperWidth']");
                        } else if (propName.Equals("Zoom")) {
                            propNode = sheetNode.SelectSingleNode("Prop[@PropName='Zoom']");
                        } else if (propName.Equals("FitToPagesWide")) {
                            propNode = sheetNode.SelectSingleNode("Prop[@PropName='FitToPagesWide']");
                        } else if (propName.Equals("FitToPagesTall")) {
                            propNode = sheetNode.SelectSingleNode("Prop[@PropName='FitToPagesTall']");
                        } else if (propName.Equals("PaperSize")) {
                            propNode = sheetNode.SelectSingleNode("Prop[@PropName='PaperSize']");
                        }
                        if (propNode != null) {
                            // Overwrites only PropValue1; PropValue2 and DisplayValue of an
                            // existing Prop keep their stored values.
                            propNode.Attributes.GetNamedItem("PropValue1").InnerText = m_t_Prop.GetFldValue<string>("PropValue1", i);
                        } else {
                            var propEle = sheetNode.OwnerDocument.CreateElement("Prop");
                            propEle.SetAttribute("PropType", "0");
                            propEle.SetAttribute("PropName", propName);
                            propEle.SetAttribute("PropValue1", m_t_Prop.GetFldValue<string>("PropValue1", i));
                            propEle.SetAttribute("PropValue2", "");
                            propEle.SetAttribute("DisplayValue", "");
                            sheetNode.AppendChild(propEle);
                        }
                }
                // 是否刷新表格高度
                var refreshHeightNode = sheetNode.SelectSingleNode("Prop[@PropName='RefreshHeight']");
                if (refreshHeightNode != null) {
                    // Only PropValue1 equal to 1 turns refreshing on; a missing or non-numeric
                    // value reads as 0, which means off.
                    var refreshHeight = Util.GetAttributeInt(refreshHeightNode, "PropValue1", 0) == 1;
                    hasRefreshHeights.Add(sheetid, refreshHeight);
                }
            }
            // xmlString now holds the merged print properties, and the watermark step below parses
            // it again.
            xmlString = xmlDoc.DocumentElement.OuterXml;

            // 接受新的高度、宽度
            var strSheetsSizeJsonStr = Request["sheetsSizeJsonStr"];
            // Without sheetsSizeJsonStr the list is empty, so no template rows or columns are
            // rewritten.
            if (string.IsNullOrEmpty(strSheetsSizeJsonStr)) {
                strSheetsSizeJsonStr = "[]";
            }
            // Element i of this list describes sheet i+1, matching the one-based keys of
            // hasRefreshHeights.
            var sheetsSize = ConvertHelper.ToJsonObj<List<SheetSize>>(strSheetsSizeJsonStr);
            //修改tp、rc文件
            xmlDoc.LoadXml(tpString);

            
            // Groups row and column indexes by their converted size. Each list keeps indexes in
            // the order received, which the range merge below relies on.
            var rowHeights = new Dictionary<double, List<SheetRow>>();
            var colWidths = new Dictionary<double, List<SheetCol>>();
            // 循环Sheet集合，判断对应Sheet页行高，列宽，是否刷新高度、宽度
            // 如果刷新，则得到新XML，再transpoint
            // 更改tp中的数据：rows、cols
            for (var i = 0; i < sheetsSize.Count; i++)
            {
                // Cleared per sheet so one sheet's sizes never leak into the next.
                rowHeights.Clear();
                colWidths.Clear();
                // 如果是刷新
                if (hasRefreshHeights.ContainsKey(i+1) && hasRefreshHeights[i + 1])
                {
                    // A sheet without a standard node is left unchanged even when refreshing is
                    // on.
                    var standardNode = xmlDoc.DocumentElement.SelectSingleNode("./WebContent/bk/sh[@i=" + (i + 1) + "]/att/standard");
                    if (standardNode != null)
                    {
                        var standardHeight = Util.ParseDftDouble(Util.GetAttribute(standardNode, "height"), 0d);
                        var standardWidth = Util.ParseDftDouble(Util.GetAttribute(standardNode, "width"), 0d);
                        //根据新的高度，说明此行需要修改，需要修改att/rows/rowheight
                        var sheetSize = sheetsSize[i];
                        // 遍历比较
                        for (var n = 1; n < sheetSize.Rows.Count; n++) {   
                            // Client pixels become stored units by multiplying by 0.75 and
                            // rounding to two decimals, for example 26 becomes 19.50. Rows equal
                            // to the standard height are left out so they fall back to the
                            // standard, and index 0 is skipped as with columns.
                            var rowHeight = ConvertHelper.ToDouble((sheetSize.Rows[n].rowHeight * 0.75).ToString("0.00")); // 文件中保存的是两位小数.75是像素点和高度单位之间的转换.存放时oldAtt.AddRow(rowHeight * 0.75);
                            if (rowHeight == standardHeight) continue;
                            if (!rowHeights.ContainsKey(rowHeight))
                                rowHeights.Add(rowHeight, new List<SheetRow>());
                            rowHeights[rowHeight].Add(sheetSize.Rows[n]);
                        }
                        // 从index=1开始.第index=0个column其实没默认分配.是原att.columns[0]为空
                        for (var n = 1; n < sheetSize.Columns.Count; n++) {
                            // Columns use the same conversion, for example 100 becomes 75.00, and
                            // are grouped by the converted width.
                            var colWidth = ConvertHelper.ToDouble((sheetSize.Columns[n].colHeight * 0.75).ToString("0.00"));
                            if (sheetSize.Columns[n].colHeight == standardWidth) continue;
                            if (!colWidths.ContainsKey(colWidth))
                                colWidths.Add(colWidth, new List<SheetCol>());
                            colWidths[colWidth].Add(sheetSize.Columns[n]);
                        }


                        var rowsNode = xmlDoc.DocumentElement.SelectSingleNode("./WebContent/bk/sh[@i=" + (i + 1) + "]/att/rows");
                        // Every existing range is dropped. RemoveAll also clears the attributes of
                        // the rows element, so the rewritten rows hold only the ranges built here.
                        rowsNode.RemoveAll();
                        // 需要更改的行集合
                        foreach (var rowHeight in rowHeights)
                        {
                            var rowheightEle = xmlDoc.CreateElement("rowheight");
                            rowheightEle.SetAttribute("height", Util.DftDoubleString(rowHeight.Key));
                            
                            var rowEle = xmlDoc.CreateElement("row");
                            rowEle.SetAttribute("r1", rowHeight.Value[0].rowIndex.ToString());
                            rowEle.SetAttribute("r2", rowHeight.Value[0].rowIndex.ToString());
                            rowheightEle.AppendChild(rowEle);
                            // Consecutive indexes extend the current range, and a gap starts a new
                            // row element. Example: indexes 3, 4, 5, 8 at height 19.5 give r1=3
                            // r2=5 and r1=8 r2=8 under one rowheight.
                            for (var n = 1; n < rowHeight.Value.Count; n++) { // 从index=1开始
                                if (rowHeight.Value[n - 1].rowIndex + 1 == rowHeight.Value[n].rowIndex) {
                                    // 如果行索引连续.紧挨着,修改当前行元素中的r2属性
                                    rowEle.SetAttribute("r2", rowHeight.Value[n].rowIndex.ToString());
                                }
                                else {
                                    // 如果不连续.新建行元素,其中r1 r2同样索引,插入高度元素下
                                    rowEle = xmlDoc.CreateElement("row");
                                    rowEle.SetAttribute("r1", rowHeight.Value[n].rowIndex.ToString());
                                    rowEle.SetAttribute("r2", rowHeight.Value[n].rowIndex.ToString());
                                    rowheightEle.AppendChild(rowEle);
                                }
                            }
                            rowsNode.AppendChild(rowheightEle);
                        }
                        var colsNode = xmlDoc.DocumentElement.SelectSingleNode("./WebContent/bk/sh[@i=" + (i + 1) + "]/att/cols");
                        // Columns are rebuilt the same way, and RemoveAll again clears the cols
                        // element's attributes.
                        colsNode.RemoveAll();
                        foreach (var colWidth in colWidths)
                        {
                            var colwidthEle = xmlDoc.CreateElement("colwidth");
                            colwidthEle.SetAttribute("width", Util.DftDoubleString(colWidth.Key));
                            var colEle = xmlDoc.CreateElement("col");
                            colEle.SetAttribute("c1", colWidth.Value[0].colIndex.ToString());
                            colEle.SetAttribute("c2", colWidth.Value[0].colIndex.ToString());
                            colwidthEle.AppendChild(colEle);
                            // Same merge for columns: indexes 2, 3 and 6 give c1=2 c2=3 and c1=6
                            // c2=6.
                            for (var n = 1; n < colWidth.Value.Count; n++) { // 从index=1开始
                                if (colWidth.Value[n - 1].colIndex + 1 == colWidth.Value[n].colIndex)
                                {
                                    colEle.SetAttribute("c2", colWidth.Value[n].colIndex.ToString());
                                }
                                else
                                {
                                    colEle = xmlDoc.CreateElement("col");
                                    colEle.SetAttribute("c1", colWidth.Value[n].colIndex.ToString());
                                    colEle.SetAttribute("c2", colWidth.Value[n].colIndex.ToString());
                                    colwidthEle.AppendChild(colEle);
                                }
                            }
                            colsNode.AppendChild(colwidthEle);
                        }
                    }
                }
            }
            // tpString now carries the rebuilt row heights and column widths to the renderer.
            tpString = xmlDoc.DocumentElement.OuterXml;
            
            //处理水印
            var rcDoc = new XmlDocument();
            // rcDoc holds the merged print-property XML from xmlString, and its Sheet nodes get
            // the watermark edits.
            rcDoc.LoadXml(xmlString);
            var rcTempDoc = new XmlDocument();
            // The stored watermark is fetched once and reused for every sheet that needs one.
            var obj = GetWaterMarking("", 0); // 取的已有的水印
            var sheetNodes = rcDoc.DocumentElement.SelectNodes("RT/Sheet");
            for (var i = 0; i < sheetNodes.Count; i++)
            {
                var node = sheetNodes.Item(i);
                // PropValue1 '0' removes the sheet's WaterMarking node. '2' adds the fetched
                // watermark only when the sheet has none and one was fetched. Other values keep
                // whatever is there, and a sheet without this Prop loses its WaterMarking node.
                var watermarkingNode = node.SelectSingleNode("Prop[@PropName='watermarkingenabled']");
                if (watermarkingNode != null)
                {
                    var wmNode = node.SelectSingleNode("WaterMarking");
                    switch (watermarkingNode.Attributes.GetNamedItem("PropValue1").InnerText) {
                        case "0": // 不启用就删掉
                            if (wmNode != null) {
                                node.RemoveChild(wmNode);
                            }
                            break;
                        case "2": // 启用就优先用已有的
                            if (wmNode == null && obj!=null) {  // 如果本身tp中有这个node，用本身的
                                rcTempDoc.LoadXml(obj.ToXml());
                                // ImportNode copies the element from the temporary document,
                                // because a node can only be appended to the document that owns
                                // it.
                                node.AppendChild(node.OwnerDocument.ImportNode(rcTempDoc.DocumentElement, true));
                            }
                            break;
                        default: // 其他情况
                            break;
                    }
                }
                else
                {// rtprop不存在，删除这个node
                    var wmNode = node.SelectSingleNode("WaterMarking");
                    if (wmNode != null)
                    {
                        node.RemoveChild(wmNode);
                    }
                }
            }
            //水印替换数值
            var propDict = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            // User info fills propDict. Keys are compared case-insensitively in the dictionary,
            // but the Replace calls below match placeholder text exactly.
            var m_oUsr = new cESM();
            m_oUsr.Connect(st);
            m_oUsr.getUserInfo(ref propDict, st.loginInfo.userId, true);
            var xmlRcDoc = new XmlDocument();
            // The record XML is parsed once to look up the text that cells show.
            xmlRcDoc.LoadXml(rcXML);
            sheetNodes = rcDoc.DocumentElement.SelectNodes("RT/Sheet");
            for (var i = 0; i < sheetNodes.Count; i++)
            {
                var node = sheetNodes.Item(i);
                var wmNode = node.SelectSingleNode("WaterMarking");
                if (wmNode != null)
                {
                    string val = Pubfunc.getNodeAttr(wmNode, "word"); //水印内容
                    if (!string.IsNullOrEmpty(val)) {
                        foreach (var propName in propDict.Keys) {
                            // Each key becomes a placeholder in angle brackets. Example: a key
                            // userName turns '<userName>' in the watermark into that user's value.
                            val = val.Replace("<" + propName + ">", propDict[propName].ToString());
                        }
                        // 数值用WebBook的映射关系替换
                        if (oWebBook != null) {
                            for (int Y = 0; Y < oWebBook.Tabs.Count; Y++) {
                                //循环块
                                var xlTable = oWebBook.Tabs.Item(Y);
                                // Only tables whose Style is unknown take part. A placeholder such
                                // as '<T2.F5>' is replaced by the txt attribute of table 2's field
                                // 5 in the record XML.
                                if (xlTable.Style == CESEnum_TabStyle.unknown) {
                                    for (var x = 0; x < xlTable.Flds.Count; x++) {
                                        //循环单元格
                                        XlField xlField = xlTable.Flds[x];
                                        var fldFullId = "T" + xlTable.TabId + ".F" + xlField.fldId;
                                        var fldFullIdWithLink = "<" + fldFullId + ">";
                                        var xmlEle = (XmlElement)xmlRcDoc.DocumentElement.SelectSingleNode("t[@i='" + xlTable.TabId + "']/r/f[@i='" + xlField.fldId + "']");
                                        // Fields with no matching f node keep their placeholder
                                        // text unchanged.
                                        if (xmlEle != null) { // 铺满块中的单元格跳过
                                            val = val.Replace(fldFullIdWithLink, Pubfunc.getNodeAttr(xmlEle, "txt"));
                                        }
                                    }
                                }
                            }
                        }
                        // The completed text is written back to the WaterMarking node, which then
                        // goes to the renderer inside xmlString.
                        Util.SetAttribute(wmNode, "word", val); // 更改tp中的值
                    }
                }
            }
            xmlString = rcDoc.DocumentElement.OuterXml;

            // Swaps the decimal format for rendering and returns the previous one, which is
            // restored after PrintPage so that later conversions in the request use it again.
            var dftNumberFormats = Util.ChgDftNumberFormats(null); // 更改小数点样式,用于转换时与数据库一致
            var espage = new ESBasePrint.ESCasePrint();
            // The local connection name is built from the session id in the same way as the
            // DBHelper connection opened by RepPrint and MbRepPrint.
            espage.ConnectLocal("ESPrint_" + thisConn.m_stateForEsCore3.loginInfo.sesId);
            espage.App = 2;
            espage.Dpi = dpi;
            espage.TpXml = tpString;
            espage.RcXml = rcXML;
            espage.PropXml = xmlString;
            // '|1' is appended to the option part kept above, so the renderer always receives a
            // second '|' field of 1.
            espage.Options = option+"|1";
            espage.ShapeXml = shapeXML; // 图片信息
            // KickOff is called after all XML inputs are set and before PrintPage, which returns
            // one bitmap per page.
            espage.KickOff();
            var bmps = espage.PrintPage();
            Util.ChgDftNumberFormats(dftNumberFormats); // 改回小数点样式
            return bmps;
        }

        /// <summary>
        /// 获得水印节点
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="sheetId"></param>
        /// <returns></returns>
        private ESWaterMarking GetWaterMarking(string rtId, int sheetId)
        {
            var repo = new ESSheetPropRepo();
            repo.Connect(st);
            // The repository's result is returned even when it reports an error; the error is only
            // passed on through EchoError.
            var obj = repo.GetWaterMarking(rtId, sheetId);
            if (!string.IsNullOrEmpty(repo.ErrDescription))
            {
                EchoError(repo);
            }
            return obj;
        }

        /// <summary>
        /// 获取打印机信息（网页打印使用）
        /// </summary>
        /// <returns></returns>
        private ApiResult GetPrinterProp(WebBookRepo oWebBook)
        {
            // Reads the settings from the case's stored print properties.
            return GetPrinterProp(oWebBook.thisBook.PrintProp);
        }

        /// <summary>
        /// Flattens each sheet's print properties into keys of the form name_sh, such as 'zoom_1',
        /// then appends a paper list: the server printer's paper sizes, with any sheet paper
        /// missing from that list added in front.
        /// </summary>
        private ApiResult GetPrinterProp(string prtXml)
        {
            var xmlDoc = new XmlDocument();
            // A null XmlResolver stops external entities and DTDs from being fetched while the
            // caller-supplied XML loads.
            xmlDoc.XmlResolver = null;
            var result = new Dictionary<string, string>();
            var paperSizes = new List<PaperSize>();
            xmlDoc.LoadXml(prtXml);
            var sheetNodes = xmlDoc.DocumentElement.SelectNodes("RT/Sheet");
            for (var i = 0; i < sheetNodes.Count; i++)
            {
                var sheetNode = sheetNodes.Item(i);
                var sh = sheetNode.Attributes.GetNamedItem("sh").InnerText;
                XmlNode propNode = null;
                propNode = sheetNode.SelectSingleNode("./Prop[@PropName='Orientation']");
                if (propNode != null) {
                    // Dictionary.Add throws when two Sheet nodes share an sh value, because the
                    // keys would repeat.
                    result.Add("orientation_" + sh, propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                } 
                propNode = sheetNode.SelectSingleNode("./Prop[@PropName='Margin']");
                if (propNode != null) {
                    result.Add("margin_" + sh, propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                } 
                propNode = sheetNode.SelectSingleNode("./Prop[@PropName='IgnoreColor']");
                if (propNode != null) {
                    result.Add("ignoreColor_" + sh, propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                } 
                propNode = sheetNode.SelectSingleNode("./Prop[@PropName='PaperName']");
                // Paper height, width and number are read only when a PaperName Prop exists.
                // Int32.Parse throws when the height or width is not an integer.
                if (propNode != null) {
                    var current = new PaperSize();
                    result.Add("paperName_" + sh, propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                    current.PaperName = propNode.Attributes.GetNamedItem("PropValue1").InnerText;
                    propNode = sheetNode.SelectSingleNode("./Prop[@PropName='PaperHeight']");
                    if (propNode != null) {
                        result.Add("paperHeight_" + sh, propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                        current.Height = Int32.Parse(propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                    }
                    propNode = sheetNode.SelectSingleNode("./Prop[@PropName='PaperWidth']");
                    if (propNode != null) {
                        result.Add("paperWidth_" + sh, propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                        current.Width = Int32.Parse(propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                    }
                    propNode = sheetNode.SelectSingleNode("./Prop[@PropName='PaperSize']");
                    if (propNode != null) {
                        result.Add("paperNo_" + sh, propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                    }
                    // Sheets using the same paper name add it only once.
                    if (!paperSizes.Exists(t => t.PaperName == current.PaperName))
                    {
                        paperSizes.Add(current);
                    }
                } 
                propNode = sheetNode.SelectSingleNode("./Prop[@PropName='Zoom']");
                if (propNode != null) {
                    result.Add("zoom_" + sh, propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                } 
                propNode = sheetNode.SelectSingleNode("./Prop[@PropName='FitToPagesWide']");
                if (propNode != null) {
                    result.Add("fitToPagesWide_" + sh, propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                } 
                propNode = sheetNode.SelectSingleNode("./Prop[@PropName='FitToPagesTall']");
                if (propNode != null) {
                    result.Add("fitToPagesTall_" + sh, propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                } 
            }
            result.Add("sheetCount", sheetNodes.Count.ToString());

            
            // 默认的纸张
            var doc = new PrintDocument();
            // The default printer settings of the server running this code supply the base paper
            // list.
            var defaultPaperSizes = new PaperSize[doc.PrinterSettings.PaperSizes.Count];
            doc.PrinterSettings.PaperSizes.CopyTo(defaultPaperSizes, 0);
            var currentPaperSizes = new List<PaperSize>(defaultPaperSizes);
            if (paperSizes.Count > 0)
            {
                foreach (var it in paperSizes)
                {
                    if (!currentPaperSizes.Exists(t => t.PaperName == it.PaperName))
                    {
                        // Inserting at index 0 puts sheet papers first, in reverse order of
                        // discovery. Example: custom papers X then Y give Y, X, then the printer's
                        // sizes.
                        currentPaperSizes.Insert(0, it);
                    }
                }
            }
            for (var i = 0; i < currentPaperSizes.Count; i++)
            {
                // Papers are flattened by position as papers_0_name, papers_0_no and so on, with
                // paperCount giving how many exist.
                result.Add("papers_" + i + "_name", currentPaperSizes[i].PaperName);
                result.Add("papers_" + i + "_no", currentPaperSizes[i].RawKind.ToString());
                result.Add("papers_" + i + "_width", currentPaperSizes[i].Width.ToString());
                result.Add("papers_" + i + "_height", currentPaperSizes[i].Height.ToString());
            }
            result.Add("paperCount", currentPaperSizes.Count.ToString());
            return Api(result);
        }

        /// <summary>
        /// Per-sheet print-property rows. RepPrint and MbRepPrint create it, SaveConfig and
        /// SetSheetPrtProp fill it, and _Print reads its SheetId, PropName and PropValue1 columns.
        /// </summary>
        private BOTable m_t_Prop;
        /// <summary>
        /// Builds an empty in-memory table named _prop with eight fields whose names match the Prop
        /// attributes used in the print-property XML.
        /// </summary>
        private BOTable GetPropTable() // propName保存属性类别
        {
            var t_Prop = new BOTable();
            t_Prop.SetTableName("_prop", "", "", "", "");
            t_Prop.AddField("AppName", ESDataTypes.CHAR, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true,
                            "", 0, "", "", false, false, true, true, "", false, false, false);
            t_Prop.AddField("RtId", ESDataTypes.CHAR, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            t_Prop.AddField("SheetId", ESDataTypes.INT, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            t_Prop.AddField("PropType", ESDataTypes.INT, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            t_Prop.AddField("PropName", ESDataTypes.CHAR, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            t_Prop.AddField("PropValue1", ESDataTypes.CHAR, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            t_Prop.AddField("PropValue2", ESDataTypes.CHAR, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            t_Prop.AddField("DisplayValue", ESDataTypes.CHAR, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            return t_Prop;
        }
        /// <summary>
        /// Writes one property at rowIndex. Callers advance rowIndex after each call so every
        /// property gets its own row, and PropType, PropValue2 and DisplayValue are left unset.
        /// </summary>
        private void AddSheetProp(int sheetId, string propName, string propValue, int rowIndex)
        {
            m_t_Prop.SetFldValue("AppName", thisConn.m_stateForEsCore3.db, rowIndex, false);
            m_t_Prop.SetFldValue("RtId", oWebBook.thisBook.RtId, rowIndex, false);
            m_t_Prop.SetFldValue("SheetId", sheetId, rowIndex, false);
            m_t_Prop.SetFldValue("PropName", propName, rowIndex, false);
            m_t_Prop.SetFldValue("PropValue1", propValue, rowIndex, false);
        }
        /// <summary>
        /// Copies the print dialog's form fields into m_t_Prop: ten properties per sheet, with the
        /// defaults shown for blank fields. rowIndex keeps counting across sheets, so sheet 2's
        /// first property lands in row 10.
        /// </summary>
        private void SaveConfig()
        {
            int rowIndex = 0;
            int sheetCount = ConvertHelper.ToInt32(Request["sheetCount"]);
            // A missing or zero sheetCount stores nothing, and _Print then prints with the stored
            // properties unchanged.
            if (sheetCount == 0) return;
            // Any exception stops the filling and is swallowed, leaving only the rows already
            // written for _Print to merge.
            try
            {
                for (var sheetId = 1; sheetId <= sheetCount; sheetId++)
                {
                    var orientation = ConvertHelper.ToString(Request["orientation_" + sheetId]);
                    if (string.IsNullOrWhiteSpace(orientation))
                    {
                        orientation = "1";
                    }
                    AddSheetProp(sheetId, "Orientation", orientation, rowIndex);
                    rowIndex++;
                    var margin = ConvertHelper.ToString(Request["margin_" + sheetId]);
                    if (string.IsNullOrWhiteSpace(margin))
                    {
                        margin = "0|0|0|0";
                    }
                    AddSheetProp(sheetId, "Margin", margin, rowIndex);
                    rowIndex++;
                    var ignoreColor = ConvertHelper.ToString(Request["ignoreColor_" + sheetId]);
                    if (string.IsNullOrWhiteSpace(ignoreColor))
                    {
                        ignoreColor = "0";
                    }
                    AddSheetProp(sheetId, "IgnoreColor", ignoreColor, rowIndex);
                    rowIndex++;
                    var paperName = ConvertHelper.ToString(Request["paperName_" + sheetId]);
                    if (string.IsNullOrWhiteSpace(paperName))
                    {
                        paperName = "A4";
                    }
                    AddSheetProp(sheetId, "PaperName", paperName, rowIndex);
                    rowIndex++;
                    var paperWidth = ConvertHelper.ToString(Request["paperWidth_" + sheetId]);
                    if (string.IsNullOrWhiteSpace(paperWidth))
                    {
                        paperWidth = "2100";
                    }
                    AddSheetProp(sheetId, "PaperWidth", paperWidth, rowIndex);
                    rowIndex++;
                    var paperHeight = ConvertHelper.ToString(Request["paperHeight_" + sheetId]);
                    if (string.IsNullOrWhiteSpace(paperHeight))
                    {
                        paperHeight = "2970";
                    }
                    AddSheetProp(sheetId, "PaperHeight", paperHeight, rowIndex);
                    rowIndex++;
                    var zoom = ConvertHelper.ToString(Request["zoom_" + sheetId]);
                    if (string.IsNullOrWhiteSpace(zoom))
                    {
                        zoom = "100";
                    }
                    AddSheetProp(sheetId, "Zoom", zoom, rowIndex);
                    rowIndex++;
                    var fitToPagesWide = ConvertHelper.ToString(Request["fitToPagesWide_" + sheetId]);
                    if (string.IsNullOrWhiteSpace(fitToPagesWide))
                    {
                        fitToPagesWide = "0";
                    }
                    AddSheetProp(sheetId, "FitToPagesWide", fitToPagesWide, rowIndex);
                    rowIndex++;
                    var fitToPagesTall = ConvertHelper.ToString(Request["fitToPagesTall_" + sheetId]);
                    if (string.IsNullOrWhiteSpace(fitToPagesTall))
                    {
                        fitToPagesTall = "0";
                    }
                    AddSheetProp(sheetId, "FitToPagesTall", fitToPagesTall, rowIndex);
                    rowIndex++;
                    var paperNo = ConvertHelper.ToString(Request["paperNo_" + sheetId]);
                    if (string.IsNullOrWhiteSpace(paperNo))
                    {
                        paperNo = "9";
                    }
                    AddSheetProp(sheetId, "PaperSize", paperNo, rowIndex);
                    rowIndex++;
                }
            }
            catch (Exception e)
            {
            }
        }
        public ApiResult PrtLog(string rcId, int tId, string wiId)
        {
            var repo = new cRepCaseRepo();
            repo.Connect(st);
            // Records the print time for the record, task and work item, and reports a failure
            // through EchoError before returning.
            if (!repo.setPrintTime(rcId, tId, wiId))
            {
                EchoError(repo);
            }
            return Api();
        }
        public ApiResult CheckPrintTimes(string kk)
        {
            // Loads the case by its key and asks the repository with its RtId, RcId and wftId; the
            // result is returned as is.
            oWebBook = LoadCase(kk, true);
            var repo = new cRepCaseRepo();
            repo.Connect(st);
            var setted = repo.CheckPrintTimes(oWebBook.thisBook.RtId, oWebBook.thisBook.RcId, oWebBook.thisBook.wftId);
            return Api(setted);
        }

        /// <summary>
        /// 网络版右键打印
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        [ValidateInput(false)]
        public ApiResult RepPrint(string data)
        {
            // Handles the right-click print actions. Without a connection it returns an error at
            // once.
            if (thisConn == null)
            {
                return Api(-1, mRm.GetString("R84032"));
            }
            // design=1 builds a preview book from rtId. Otherwise the case must already be in the
            // session's ESRepcases dictionary under kk, or an error is returned.
            var design = ConvertHelper.ToString(Request["design"]) == "1";
            if (design)
            {
                oWebBook = new WebBookRepo(st);
                var rtId = ConvertHelper.ToString(Request["rtId"]);
                if (!oWebBook.NewBookForPreview(rtId))
                {
                    return Api(oWebBook.ErrNumber, oWebBook.ErrDescription);
                }
            }
            else
            {
                 var kk = ConvertHelper.ToString(Request["kk"]);
                SessionCaseBook sessCase = null;
                Session.Get<Dictionary<string, SessionCaseBook>>("ESRepcases").TryGetValue(kk, out sessCase);
                if (sessCase == null)
                {
                    return Api(-1, mRm.GetString("R84032"));
                }
                oWebBook = new WebBookRepo(st, sessCase, true);
            }
            // Opened before any option runs and closed in finally on every path.
            var dba = DBHelper.CreateDba2Local("ESPrint_" + thisConn.m_stateForEsCore3.loginInfo.sesId);
            // Created here because SaveConfig, AddSheetProp and _Print all rely on this field.
            m_t_Prop = GetPropTable();
            try
            {
                // Only 'printerprop', 'print' and 'log' do work; any other value falls through to
                // the empty result.
                var option = ConvertHelper.ToString(Request["option"]).ToLower(); ;
                if (option == "printerprop") {
                    // Returns the printer settings merged with the book's sheet list.
                    return Api(Util.Mixin(GetPrinterProp(oWebBook).data, new { sheets = oWebBook.m_oXlBookData.sheets }));
                } else if (option == "print") {
                    // SaveConfig must run before Print so that _Print merges the dialog's values.
                    SaveConfig();
                    return Print(data);
                }
                else if (option == "log")
                {
                    // For real cases, rules whose comma-separated Op list contains the item '7'
                    // are applied manually before the print is logged.
                    if (!design)
                    {
                        // 处理规则3规则
                        if (oWebBook.thisBook.RulesAll != null && oWebBook.thisBook.RulesAll.Count > 0)
                        {
                            var p = ",";
                            var typeFlag = 7;
                            var rules = oWebBook.thisBook.RulesAll.FindAll(o => Pubfunc.f_itemExists(typeFlag.ToString(), o.Op, p));
                            var ruleIds = string.Join(p, rules.Select(o => o.Id));
                            if (!string.IsNullOrEmpty(ruleIds))
                            {
                                var rule = new Rules(oWebBook, st);
                                string sMsg = "";
                                var bBreak = false;
                                // The same bBreak and sMsg variables serve both ref pairs, and
                                // their results are not read afterwards.
                                rule.Rule_Apply("manualApply", Util.ToList<string>(ruleIds, ','), null, ref bBreak, ref bBreak, ref sMsg, ref sMsg);
                            }
                        }
                    }
                    // The current work item id is used, or the opened one when WiId is empty.
                    return PrtLog(oWebBook.thisBook.RcId, oWebBook.thisBook.wftId, string.IsNullOrEmpty(oWebBook.thisBook.WiId) ? oWebBook.thisBook.OpenWiId : oWebBook.thisBook.WiId);
                }
            }
            catch (ThreadAbortException e)
            {

            }
            catch (Exception ex)
            {
                return Api(-1, ex.ToString());
            }
            finally
            {
                dba.CloseConn();
            }
            // Reached when the option matches none of the branches or after a ThreadAbortException
            // is caught.
            return Api();
        }
        //>>>打印全部
        //@时间 2015/11/16
        ApiResult WpsPrint(WebBookRepo oWebBook, int activesheet, string sOptions)
        {
            // Parses options the same way as _Print: keep the text before the first '|', default
            // to '1,0,1', then read the third comma field.
            if (sOptions.IndexOf('|') > 0) {
                sOptions = sOptions.Split('|')[0];
            }
            if (string.IsNullOrEmpty(sOptions)) { // at www/wps
                sOptions = "1,0,1";
            }

            var clearform = true;
            // A third field of '1' keeps the posted activesheet. Anything else prints every sheet,
            // using -1.
            if (sOptions.Split(',')[2] == "1") // 当前页或当前块
            {
                activesheet = activesheet; // activesheet 是web post，传值
            }
            else { 
                activesheet = -1; //打印全部
            }
            var printProp = oWebBook.thisBook.PrintProp;
            // WpsMakeTpRoot takes printProp by reference, so the properties used below are those
            // it leaves there.
            var tpRoot = oWebBook.WpsMakeTpRoot(ref printProp);//tp的根节点以及值
            var rcXML = oWebBook.makeRcXml(tpRoot, false, clearform, activesheet);
            return WpsPrint(tpRoot, printProp, rcXML, sOptions);
        }
        /// <summary>
        /// Renders with properties from the posted form. Unlike _Print, it sets no Dpi, leaves the
        /// number format alone and returns BMP pages at their rendered pixel size.
        /// </summary>
        ApiResult WpsPrint(XmlElement tpRoot,string sProp,string sRc,string sOptions)
        {
            var shapeXML = MakeShapeXML(tpRoot, sRc);
            sProp = PrintHelper.Print_getCasePrintProp(sProp);
            var sheetNodes = new XmlDocument();
            sheetNodes.XmlResolver = null;
            sheetNodes.LoadXml(sProp);
            // Counts every RT/Sheet without filtering by RtId, then looks each one up by sh from 1
            // upward.
            var sheetCount = sheetNodes.DocumentElement.SelectNodes("RT/Sheet").Count;
            for (int sheetId = 1; sheetId <= sheetCount; sheetId++)
            {
                var sheetNode = sheetNodes.DocumentElement.SelectSingleNode(
                    string.Format("RT/Sheet[@sh='{0}']", sheetId.ToString()));
                // Every property comes from Request.Form, and SetAtt applies the given default
                // whenever the field is empty.
                SetAtt(sheetNode, "Orientation", Request.Form["orientation_" + sheetId], "1");
                SetAtt(sheetNode, "Margin", Request.Form["margin_" + sheetId], "0|0|0|0");
                SetAtt(sheetNode, "IgnoreColor", Request.Form["ignoreColor_" + sheetId], "0");
                SetAtt(sheetNode, "PaperName", Request.Form["paperName_" + sheetId], "A4");
                SetAtt(sheetNode, "PaperWidth", Request.Form["paperWidth_" + sheetId], "2100");
                SetAtt(sheetNode, "PaperHeight", Request.Form["paperHeight_" + sheetId], "2970");
                SetAtt(sheetNode, "Zoom", Request.Form["zoom_" + sheetId], "100");
                SetAtt(sheetNode, "FitToPagesWide", Request.Form["fitToPagesWide_" + sheetId], "0");
                SetAtt(sheetNode, "FitToPagesTall", Request.Form["fitToPagesTall_" + sheetId], "0");
                SetAtt(sheetNode, "PaperSize", Request.Form["paperNo_" + sheetId], "9");
            }
            // 处理水印
            sProp = sheetNodes.DocumentElement.OuterXml;
            var xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(sProp);
            var rcDoc = new XmlDocument();
            // The watermark handling follows _Print: '0' removes, '2' adds the stored watermark if
            // the sheet has none, and a missing Prop removes.
            var obj = GetWaterMarking("", 0); // 取的已有的水印
            var nodes = xmlDoc.DocumentElement.SelectNodes("RT/Sheet");
            XmlNode sheetNode2;
            for (var i = 0; i < nodes.Count; i++)
            {
                sheetNode2 = nodes.Item(i);
                var watermarkingNode = sheetNode2.SelectSingleNode("Prop[@PropName='watermarkingenabled']");
                if (watermarkingNode != null)
                {
                    var wmNode = sheetNode2.SelectSingleNode("WaterMarking");
                    switch (watermarkingNode.Attributes.GetNamedItem("PropValue1").InnerText) {
                        case "0": // 不启用就删掉
                            if (wmNode != null) {
                                sheetNode2.RemoveChild(wmNode);
                            }
                            break;
                        case "2": // 启用就优先用已有的
                            if (wmNode == null && obj!=null) {  // 如果本身tp中有这个node，用本身的
                                rcDoc.LoadXml(obj.ToXml());
                                sheetNode2.AppendChild(sheetNode2.OwnerDocument.ImportNode(rcDoc.DocumentElement, true));
                            }
                            break;
                        default: // 其他情况
                            break;
                    }
                }
                else
                {// rtprop不存在，删除这个node
                    var wmNode = sheetNode2.SelectSingleNode("WaterMarking");
                    if (wmNode != null)
                    {
                        sheetNode2.RemoveChild(wmNode);
                    }
                }
            }
            //水印替换数值
            var propDict = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            var m_oUsr = new cESM();
            m_oUsr.Connect(st);
            m_oUsr.getUserInfo(ref propDict, st.loginInfo.userId, true);
            var xmlRcDoc = new XmlDocument();
            xmlRcDoc.LoadXml(sRc);
            nodes = xmlDoc.DocumentElement.SelectNodes("RT/Sheet");
            for (var i = 0; i < nodes.Count; i++)
            {
                sheetNode2 = nodes.Item(i);
                var wmNode = sheetNode2.SelectSingleNode("WaterMarking");
                if (wmNode != null)
                {
                    string val = Pubfunc.getNodeAttr(wmNode, "word"); //水印内容
                    if (!string.IsNullOrEmpty(val)) {
                        foreach (var propName in propDict.Keys) {
                            val = val.Replace("<" + propName + ">", propDict[propName].ToString());
                        }
                        // 数值用WebBook的映射关系替换
                        if (oWebBook != null) {
                            for (var j = 0; j < oWebBook.Tabs.Count; j++) {
                                //循环块
                                var xlTable = oWebBook.Tabs.Item(j);
                                if (xlTable.Style == CESEnum_TabStyle.unknown) {
                                    for (var k = 0; k < xlTable.Flds.Count; k++) {
                                        //循环单元格
                                        XlField xlField = xlTable.Flds[k];
                                        var fldFullId = "T" + xlTable.TabId + ".F" + xlField.fldId;
                                        var fldFullIdWithLink = "<" + fldFullId + ">";
                                        var xmlEle = (XmlElement)xmlRcDoc.DocumentElement.SelectSingleNode("t[@i='" + xlTable.TabId + "']/r/f[@i='" + xlField.fldId + "']");
                                        if (xmlEle != null) { // 铺满块中的单元格跳过
                                            val = val.Replace(fldFullIdWithLink, Pubfunc.getNodeAttr(xmlEle, "txt"));
                                        }
                                    }
                                }
                            }
                        }
                        Util.SetAttribute(wmNode, "word", val); // 更改tp中的值
                    }
                }
            }
            sProp = xmlDoc.DocumentElement.OuterXml;
            var espage = new ESBasePrint.ESCasePrint();
            espage.ConnectLocal("ESPrint_" + thisConn.m_stateForEsCore3.loginInfo.sesId);
            espage.App = 2;
            espage.TpXml = tpRoot.OuterXml;
            espage.RcXml = sRc;
            espage.PropXml = sProp;
            espage.Options = sOptions + "|1";
            espage.ShapeXml = shapeXML;
            espage.KickOff();
            var bmps = espage.PrintPage();
            var previews = new List<PreviewImage>();
            for (var i = 0; i < bmps.Count; i++)
            {
                using (var stream = new System.IO.MemoryStream())
                {
                    var previewImage = new PreviewImage();
                    // Pixel sizes are reported unscaled, because this path uses the renderer's
                    // default dpi.
                    previewImage.Height = bmps[i].Height;
                    previewImage.Width = bmps[i].Width;
                    bmps[i].Save(stream, System.Drawing.Imaging.ImageFormat.Bmp);
                    bmps[i].Dispose();
                    previewImage.src = Convert.ToBase64String(stream.ToArray());
                    previews.Add(previewImage);
                }
            }
            return Api(previews);
        }
        /// <summary>
        /// 设置Sheet节点下的打印属性，值为空时用默认值
        /// </summary>
        private static void SetAtt(XmlNode sh, string prop, string val, string _default)
        {
            // Empty or null values fall back to _default.
            if (string.IsNullOrEmpty(val)) {
                val = _default;
            }
            // An existing Prop has its PropValue1 overwritten. Otherwise a new Prop is appended
            // with PropType 0 and empty PropValue2 and DisplayValue, the same shape _Print uses.
            var propNode = sh.SelectSingleNode("Prop[@PropName='" + prop + "']");
            if (propNode != null) {
                propNode.Attributes.GetNamedItem("PropValue1").InnerText = val;
                return;
            }
            var propEle = sh.OwnerDocument.CreateElement("Prop");
            propEle.SetAttribute("PropType", "0");
            propEle.SetAttribute("PropName", prop);
            propEle.SetAttribute("PropValue1", val);
            propEle.SetAttribute("PropValue2", "");
            propEle.SetAttribute("DisplayValue", "");
            sh.AppendChild(propEle);
        }
        /// <summary>
        /// Previews an unsaved design. The posted css root is moved under a new tp element, the rt
        /// table XML is appended beside it, record XML is built for preview, and the posted print
        /// properties are used.
        /// </summary>
        [ValidateInput(false)]
        public ApiResult WpsPreView(string rtId,string css,string prt,string options="")
        {
            var doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(css);
            XmlElement root = doc.DocumentElement;
            // tpRoot stays outside doc's tree but is owned by doc, so the later LoadXml on doc
            // does not affect it and appended nodes need no import.
            XmlElement tpRoot = doc.CreateElement("tp");
            tpRoot.AppendChild(root);
            var repo = new ESRtTableRepo();
            repo.Connect(st);
            var data = repo.GetAll(rtId,true,false,false,false).GenerateXML(false);
            // doc is reused for the table XML; its new root is then moved under tpRoot.
            doc.LoadXml(data);
            tpRoot.AppendChild(doc.DocumentElement);
            var rcXml = new WebBookRepo(st).WpsMakeRcXmlForPreview(tpRoot, true, -1);
            var printProp = prt;
            return WpsPrint(tpRoot, printProp, rcXml, options);
        }
        [ValidateInput(false)]
        public ApiResult WpsPreViewPrtProp(string prt)
        {
            // Reads settings straight from the posted print-property XML.
            return GetPrinterProp(prt);
        }
        /// <summary>
        /// 点击打印按钮，获取新的打印机信息（wps/www打印使用）
        /// </summary>
        /// <returns></returns>
        public ApiResult WpsGetPrinterProp(string kk) {
            WebBookRepo oWebBook = LoadCase(kk, true);
            return GetPrinterProp(oWebBook);
        }

        public ApiResult WpsInitPrt(string kk) {
            var oWebBook = LoadCase(kk, true);
            // Initializes the print properties before reading PrintProp.
            oWebBook.WpsInitPrintProp();
            var rtProp = oWebBook.thisBook.PrintProp;
            var xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(rtProp);
            var root = xmlDoc.DocumentElement;
            var transpose = false;
            var ret = root.SelectNodes("RT/Sheet/Prop[@PropName='Overprint']");
            // transpose is true only when at least one Overprint Prop exists and none has
            // PropValue1 '0'. Example: values 1 and 1 give true, values 1 and 0 give false, and no
            // Overprint Prop gives false.
            if (ret.Count > 0) {
                transpose = true;
                foreach (XmlElement e in ret) {
                    if (e.GetAttribute("PropValue1") == "0") {
                        transpose = false;
                        break;
                    }
                }
            }
            return Api(new {transpose = transpose});
        }

        /// <summary>
        /// 打印后记日志
        /// </summary>
        /// <param name="kk"></param>
        /// <returns></returns>
        public ApiResult WpsPrtLog(string kk)
        {
            var oWebBook = LoadCase(kk, true);
            var printProp = oWebBook.thisBook;
            // Logs with the same work-item fallback as RepPrint's log option.
            return PrtLog(printProp.RcId, printProp.wftId, string.IsNullOrEmpty(printProp.WiId) ? printProp.OpenWiId : printProp.WiId);
        }
        
        /// <summary>
        /// wps/www打印办件
        /// </summary>
        /// <param name="activesheet"></param>
        /// <param name="options"></param>
        /// <param name="data"></param>
        /// <returns></returns>
        public ApiResult WpsRepPrint(string kk, int activesheet = 0, string options="", string data="", string vals="")
        {
            oWebBook = LoadCase(kk, true);
            // Posted field values and print values are applied to the case book before rendering,
            // so the pages show them.
            if (!string.IsNullOrEmpty(data)){
                List<FldVal> fldVals = JsonConvert.DeserializeObject<List<FldVal>>(data);
                oWebBook.JsCaseBook.SetVals(fldVals);
            }
            if (!string.IsNullOrEmpty(vals)) {
                List<CellValue> prtVals = JsonConvert.DeserializeObject<List<CellValue>>(vals);
                oWebBook.JsCaseBook.SetPrtVals(prtVals);
            }
            try
            {
                // A ThreadAbortException ends with the empty result, and any other exception
                // returns its text.
                return WpsPrint(oWebBook, activesheet, options);
            }catch (ThreadAbortException e)
            {
            }
            catch (Exception ex)
            {
                return Api(-1, ex.ToString());
            }
            return Api();
        }

        public ApiResult MbPrintSheets(string rtId) {
            var doc = new XmlDocument();
            var repoTmp = new cTmpRepo();
            var tmp = new cTmp();
            repoTmp.Connect(st);
            var cssXml = repoTmp.GetCss(rtId);
            // An empty result and the literal 'a' are reported as two different errors; otherwise
            // the css must parse as XML.
            if (string.IsNullOrEmpty(cssXml)) {
                return Api(-1, mRm.GetString("R84216"));
            }
            else if (cssXml == "a") {
                return Api(-1, mRm.GetString("R84217"));
            }
            try {
                doc.LoadXml(cssXml);
            } catch(Exception e) {
                return Api(-1, mRm.GetString("R84218") + e.Message);
            }

            // Each child of the first bk node is a sheet. Hidden ones (hide='1') are skipped, and
            // sheets are keyed by their n attribute, so Add throws when two visible sheets repeat
            // a name.
            var root = (XmlElement)doc.SelectSingleNode("//bk");
            var sheets = new Dictionary<string, string>();
            foreach (XmlElement child in root.ChildNodes) {
                if (child.HasAttribute("hide") && child.GetAttribute("hide") == "1") continue;
                var n = child.GetAttribute("n");
                var i = child.GetAttribute("i");
                sheets.Add(n, i);
            }

            // 加载属性
            var repo = new ESSheetPropRepo();
            repo.Connect(st);
            repo.Init(rtId);
            repo.Load(false);
            // Properties are loaded without the mobile overrides and keyed by each Sheet's sh
            // value.
            var props = LoadPrinterProp(repo.Prop(), false);

            var result = new {
                sheets = new Dictionary<string, Dictionary<string, string>>()
            };
            foreach (var i in props.Keys) {
                var sheet = new Dictionary<string, string>();
                string name = props[i].ContainsKey("PaperName") ? props[i]["PaperName"] : "";
                sheet.Add("name", name);
                if (!string.IsNullOrEmpty(name)) { // 已设置
                    // Stored sizes are divided by 100 with integer division. Example: PaperWidth
                    // 2100 and PaperHeight 2970 give '21cm*29cm'.
                    var size = string.Format("{0}cm*{1}cm", int.Parse(props[i]["PaperWidth"]) / 100, int.Parse(props[i]["PaperHeight"]) / 100);
                    sheet.Add("size", size);
                }
                result.sheets.Add(i, sheet);
            }
            // sht_i carries the sheet's n attribute and sht_n its i attribute. sheetObj is matched
            // through i against the sh keys, and is null for sheets without properties.
            return Api(sheets.Select(t => new {
                sht_i = t.Key,
                sht_n = t.Value,
                sheetObj = result.sheets.ContainsKey(t.Value) ? result.sheets[t.Value] : null
            }));
        }
        /// <summary>
        /// Mobile print. It loads the current form's book, applies mobile paper overrides from w
        /// and h, renders one sheet at the requested dpi and returns PNG pages together with that
        /// sheet's margin and orientation.
        /// </summary>
        public ApiResult MbRepPrint(string kk, int sheetId = -1, int dpi = 96, int w=0, int h=0) {
            var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session, true);
            oWebBook = fm.WebBook;
            var dba = DBHelper.CreateDba2Local("ESPrint_" + thisConn.m_stateForEsCore3.loginInfo.sesId);
            m_t_Prop = GetPropTable();
            try {
                //两个作用:1来自客户端，前端记住上次活动 2mb div，直接获得打印属性，而不重新获取了
                var props = LoadPrinterProp(oWebBook.thisBook.PrintProp, true, w, h); 
                // An unknown or omitted sheetId falls back to the first sheet found. With no Sheet
                // nodes, FirstOrDefault yields null and int.Parse throws, which the catch turns
                // into an error result.
                if (sheetId == -1 || !props.ContainsKey(sheetId.ToString())) {
                    sheetId = int.Parse(props.Keys.FirstOrDefault());
                }
                // Must run before _Print so the chosen sheet's properties are merged into the
                // property XML.
                SetSheetPrtProp(sheetId, props[sheetId.ToString()]);

                // The sheet id is passed as _Print's activeSheet, which it uses when the request's
                // activesheet resolves to 0.
                var bmps = _Print("", sheetId, dpi: dpi);
                // Select is deferred, so the PNG encoding runs only when the result is enumerated.
                var previews = bmps.Select(t => new PreviewImage() {
                    Height = t.Height,
                    Width = t.Width,
                    Margin = props[sheetId.ToString()].ContainsKey("Margin")?props[sheetId.ToString()]["Margin"]:"0|0|0|0",
                    Orientation = props[sheetId.ToString()].ContainsKey("Orientation")?props[sheetId.ToString()]["Orientation"]:"1",
                    src = new Func<Bitmap, string>(bitmap => {
                        using (var stream = new System.IO.MemoryStream())
                        {
                            bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                            var bytes = stream.ToArray();
                            var str = Convert.ToBase64String(bytes);
                            stream.Close();
                            return str;
                        }
                    })(t)
                });
                return Api(new { images = previews });
            } catch (ThreadAbortException) {
                
            } catch (Exception ex) {
                return Api(-1, ex.ToString());
            } finally {
                dba.CloseConn();
            }
			return Api();
        }
        
        /// <summary>
        /// 获得打印机属性
        /// </summary>
        /// <param name="printPropXml"></param>
        /// <param name="forTp"></param>
        /// <param name="w"></param>
        /// <param name="h"></param>
        /// <returns></returns>
        private Dictionary<string, Dictionary<string, string>> LoadPrinterProp(string printPropXml, bool forTp=false, int w=0, int h=0)
        {
            // Reads ten named print properties per sheet into a dictionary keyed by sh. Properties
            // a sheet lacks are simply absent from its inner dictionary.
            var xmldoc = new XmlDocument();
            var result = new Dictionary<string, Dictionary<string, string>>();
            xmldoc.LoadXml(printPropXml);
            var sheets = xmldoc.DocumentElement.SelectNodes("RT/Sheet");
            for (int i = 0; i < sheets.Count; i++)
            {
                var propNames = new[] { "Orientation", "Margin", "IgnoreColor", "PaperName", "PaperHeight", "PaperWidth", "PaperSize", "Zoom", "FitToPagesWide", "FitToPagesTall" };
                var props = new Dictionary<string, string>();

                var sheet = sheets.Item(i);
                string sh = sheet.Attributes.GetNamedItem("sh").InnerText;
                foreach (var propName in propNames)
                {
                    XmlNode propNode = sheet.SelectSingleNode(string.Format("./Prop[@PropName='{0}']", propName));
                    if (propNode != null)
                    {
                        props.Add(propName, propNode.Attributes.GetNamedItem("PropValue1").InnerText);
                    }
                }
                // 手机端打印改成按纸张宽度,高度未知
                if (forTp) {
                    // IgnoreColor，固定为1
                    if (props.ContainsKey("IgnoreColor")) {
                        props["IgnoreColor"] = "1";
                    } else {
                        props.Add("IgnoreColor", "1");
                    }
                    // PaperName写成纸张尺寸
                    if (props.ContainsKey("PaperName")) {
                        props["PaperName"] = string.Format("{0}mm*{1}mm", w, (h != 0) ? h.ToString() : "-");
                    } else {
                        props.Add("PaperName", string.Format("{0}mm*{1}mm", w, (h != 0) ? h.ToString() : "-"));
                    }
                    if (props.ContainsKey("PaperWidth")) {
                        props["PaperWidth"] = (w*10).ToString();
                    } else {
                        props.Add("PaperWidth", (w*10).ToString());
                    }
                    if (h != 0) {
                        if (props.ContainsKey("PaperHeight")) {
                            props["PaperHeight"] = (h*10).ToString();
                        } else {
                            props.Add("PaperHeight", (h*10).ToString());
                        }
                    }
                }

                // Add throws when two Sheet nodes share an sh value.
                result.Add(sh, props);
            }
            return result;
        }
        /// <summary>
        /// Writes one row per property starting at row 0, so m_t_Prop holds only this sheet's
        /// properties, in the dictionary's order.
        /// </summary>
        private void SetSheetPrtProp(int sheetId, Dictionary<string,string> prop) {
            try {
                var rowIndex = 0;
                foreach (var propName in prop.Keys) {
                    AddSheetProp(sheetId, propName, prop[propName], rowIndex);
                    rowIndex++;
                }
            } catch(Exception e) { // 预热时，没有白转通conn，会出Exception，此时直接返回
            }
        }
    }
}
