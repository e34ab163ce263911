/*
 * Converts Excel workbook data read through Spire.Xls into values for web pages: it turns Excel
 * colour integers into HTML hex strings, finds which defined field covers a cell, and gathers cell
 * formats for ranges listed in an XML description. GetCellFormat loads that XML into the shared
 * moXML document and walks each sheet element's children. For each child it passes the end-corner
 * cell and the field id to f_getCellFormat, together with an "sts" element taken by ref. XmlDict
 * turns the attributes of matched XML nodes into string dictionaries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Spire.Xls;
using Spire.Xls.Core.Spreadsheet.Collections;
using System.Drawing;
using Spire.Xls.Core.Spreadsheet.Shapes;
using NPOI.SS.Formula.Functions;
using Spire.Xls.Core;
using Spire.Xls.Core.Spreadsheet;
using System.Web;
using System.Data;
using ESBasic;
using ESBasic.ObjectManagement;

namespace EsWeb.Utility
{
    /// <summary>
    /// 说明：用于获取服务器页面 
    /// </summary>
    public partial class ModGetWebContent
    {
        public string vbCrLf = "\r\n";
        /// <summary>
        /// 样式XML
        /// </summary>
        private XmlDocument moXML = new XmlDocument();
        public class PublicConst
        {
            public const string ESFunc10 = "ESFunc10.xla";
            public const string m_sFormat = "General,G/通用格式";

        }
        /// <summary>
        /// Several names share a value: CESContinuous and CESHairline are both 1, and CESDashDot
        /// and CESThick are both 4. Turning 1 or 4 back into a name can therefore give either one.
        /// </summary>
        public enum CESLineStyle
        {
            CESLineStyleNone = -4142,
            CESDouble = -4119,
            CESDot = -4118,
            CESDash = -4115,
            CESContinuous = 1,
            CESDashDot = 4,
            CESDashDotDot = 5,
            CESSlantDashDot = 13,
            CESMedium = -4138,
            CESHairline = 1,
            CESThin = 2,
            CESThick = 4
        }

        private struct tArea
        {
            public int r, c;
            public string rtext, ctext;
        }

        /// <summary>
        /// 判断该单元格是否属于某个定义的字段
        /// </summary>
        /// <param name="sheetId"></param>
        /// <param name="r1"></param>
        /// <param name="c1"></param>
        /// <param name="fldId"></param>
        /// <param name="tStyle"></param>
        /// <param name="oTs"></param>
        /// <param name="errNum"></param>
        /// <param name="errMsg"></param>
        /// <returns></returns>
        private bool CellInFld(int sheetId, int r1, int c1, ref int fldId, ref int tStyle, ref XmlElement oTs, ref int errNum, ref string errMsg)
        {
            // fldId is cleared first, so callers get 0 when oTs is null or no field matches.
            // tStyle is left unchanged in those cases.
            fldId = 0;
            try
            {
                if (oTs == null)
                {
                    return true;
                }
                // Matches the first f under any t whose sh equals sheetId and whose r1..r2 and
                // c1..c2 bounds include the cell, with both ends inclusive. For example, cell
                // (5,3) matches an f with r1=2, r2=10, c1=1 and c2=4.
                XmlElement oFld = (oTs.SelectSingleNode(@"t/f[./@sh=" + sheetId + " and ./@r1<=" + r1 + " and ./@r2>=" + r1 + " and ./@c1<=" + c1 + " and ./@c2>=" + c1 + "]")) as XmlElement;//起始单元格
                if (oFld == null)
                {
                    return true;
                }

                fldId = Util.GetAttributeInt(oFld, "i", 0);
                // The style is read from the s attribute of the enclosing t element. If that
                // attribute is missing, the call throws and control passes to the catch, which
                // returns false.
                tStyle = System.Convert.ToInt32(oFld.ParentNode.Attributes.GetNamedItem("s").Value);
                return true;
            }
            catch (Exception ex)
            {
                errNum = Microsoft.VisualBasic.Information.Err().Number;
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// XlConst project-level constants
        /// </summary>


        public class XlConst
        {
            public const int AppType = 1;
            public const string m_sGeneral = "G/通用格式";
            public const string m_sDateFormat = "m/d/yyyy";
            public const string OfficeKey = "Software\\Microsoft\\Office\\";
            public const string AddinManager = "\\Excel\\Add-in Manager";
            public const string Options = "\\Excel\\Options";
            public const string sDateFormat = "";
        }
        #region 图表的属性设置

        #region Enums
        private enum Enum_ChartGroupType : int
        {
            AreaGroups = 1,
            BarGroups = 2,
            ColumnGroups = 3,
            DoughnutGroups = 4,
            LineGroups = 5,
            PieGroups = 6
        }
        #endregion

        #endregion
        /// <summary>
        /// 将Excel的色值连接成HTML的色值
        /// </summary>
        /// <param name="lngColor"></param>
        /// <returns></returns>
        public string getHTMLColor(int lngColor)
        {
            // The integer holds blue in its high byte, so the first and last hex pairs are
            // swapped. For example, 255 gives "FF", which is padded to "0000FF" and reordered to
            // "#FF0000".
            string htmlColor = Microsoft.VisualBasic.Conversion.Hex(lngColor);
            if (htmlColor.Length < 6)
            {
                htmlColor = new string('0', 6 - htmlColor.Length) + htmlColor;
            }

            htmlColor = "#" + Microsoft.VisualBasic.Strings.Right(htmlColor, 2) + Microsoft.VisualBasic.Strings.Mid(htmlColor, 3, 2) + Microsoft.VisualBasic.Strings.Left(htmlColor, 2);

            return htmlColor;
        }

        public string getHTMLColor(System.Drawing.Color color)
        {
            Color myColor = System.Drawing.Color.FromArgb(ConvertHelper.ToInt32(color.R), ConvertHelper.ToInt32(color.G), ConvertHelper.ToInt32(color.B));
            // FromArgb(r,g,b) sets alpha to 255, so ToArgb is negative and its base-16 text has
            // eight digits, such as "ff123456". Substring(2,6) drops the alpha pair and gives
            // "#123456" in lowercase.
            return string.Format("#{0}", (Convert.ToString(Convert.ToInt32(myColor.ToArgb().ToString()), 16)).Substring(2, 6));
        }
        /// <summary>
        /// 将颜色转换为RGB整数值
        /// </summary>
        /// <param name="color"></param>
        public int ParseRGB(System.Drawing.Color color)
        {
            // Red is packed into the high byte, which is the reverse of the order
            // getHTMLColor(int) reads. For example, R=1, G=2, B=3 gives 65536+512+3=66051.
            return color.R * 256 * 256 + color.G * 256 + color.B;
        }

        public XmlElement GetCellFormat(string tabs, Workbook oXl)
        {
            //根据xml取出多个sheet的单元格格式

            Workbook oWb = oXl;
            Worksheet oSheet = null;

            XmlElement oCellFormats;
            int currentSheetIndex = oWb.ActiveSheetIndex;
            ((Spire.Xls.Core.Spreadsheet.XlsWorksheetBase)oWb.ActiveSheet).Select();

            Spire.Xls.CellRange pRange = oWb.ActiveSheet.Range["A1"];

            int r = pRange.Row, c = pRange.Column;
            // The "sts" root is made before any XML is loaded. It is returned empty when tabs is
            // null or empty.
            oCellFormats = this.moXML.CreateElement("sts");

            if (!string.IsNullOrEmpty(tabs))
            {
                // LoadXml replaces whatever the shared moXML document held before, so each call
                // starts from the new description.
                this.moXML.LoadXml(tabs);
                XmlElement node = this.moXML.DocumentElement;
                foreach (XmlElement subnode in node.ChildNodes)
                {
                    int sheetId = Util.GetAttributeInt(subnode, "sh", 0);
                    // The sh attribute is 1-based, so sh=1 selects Worksheets[0].
                    oSheet = oWb.Worksheets[sheetId - 1] as Worksheet;//得到返回的spire的sheet

                    int styleIndex = Util.GetAttributeInt(subnode, "s", 0);//需保持excel和ts一致,excel是从1开始.
                    foreach (XmlElement node2 in subnode.ChildNodes)
                    {
                        // Only the r2/c2 end corner of each child entry is used as the cell whose
                        // format is read. Spire row and column indexes start at 1.
                        int rr = Util.GetAttributeInt(node2, "r2", 0);//ts中的r1,c1是保护区域
                        int cc = Util.GetAttributeInt(node2, "c2", 0);
                        Spire.Xls.CellRange pRange2 = oSheet.Range[rr, cc];
                        int fldId = Util.GetAttributeInt(node2, "i", 0);
                        f_getCellFormat(pRange2, ref oCellFormats, fldId, null);
                    }
                }
            }

            return oCellFormats;
        }

        /// <summary>
        /// 记录行数和列数字典
        /// </summary>
        private Dictionary<string, int> rowColCnt = new Dictionary<string, int>();
    }
    public class XmlDict : Dictionary<string, string>
    {

        /// <summary>
        /// 加载节点
        /// </summary>
        private void LoadNode(XmlNode node)
        {

            // Each attribute name becomes a key. Add throws on a repeated key, but names within a
            // single element are unique. Selected nodes must be elements, because other node types
            // have no attribute collection to iterate.
            foreach (XmlAttribute attr in node.Attributes)
            {
                Add(attr.Name, attr.Value);
            }

        }

        /// <summary>
        /// 将Xml加载为节点的集合
        /// </summary>
        /// <param name="xml"></param>
        /// <returns></returns>
        public static List<XmlDict> ToListNode(string xml,String xpath)
        {
            XmlDocument doc = new XmlDocument();
            List<XmlDict> dicList = new List<XmlDict>();
            // Blank or whitespace input returns an empty list without parsing. Malformed XML makes
            // LoadXml throw.
            if (string.IsNullOrWhiteSpace(xml))
            {
                return dicList;
            }
            doc.LoadXml(xml);
            // One dictionary is built per node matched by xpath, in document order.
            foreach (XmlNode node in doc.SelectNodes(xpath))
            {
                XmlDict dic = new XmlDict();
                dic.LoadNode(node);
                dicList.Add(dic);
            }
            return dicList;
        }


    }
}
