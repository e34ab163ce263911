/*
 * Handles case deletion, work-item processing and undo through a connected cESM, and renders sheet
 * previews and copies data between books. Each of Delete, DealWis and Undo opens its own cESM on
 * m_conn and reports failure by returning false after passing the error to SetErr.
 * NewBookForPreview loads a template and its tables into the repository's shared state:
 * m_oXlBookData, the XML roots, m_oTabs and moCalculator. GetSheetImage calls it first and then
 * paints one sheet of m_oXlBookData into a cropped bitmap. CopyFrom moves cell values from another
 * loaded book into this one, registers copied pictures and attachments in the local database, then
 * reruns calculation on the cells that changed.
 */
using CLDBCommon;
using ESCal3;
using ESCalCln10;
using EsWeb.Models;
using EsWeb.Utility;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;
using NPOI.HSSF.Util;
using NPOI.HSSF.UserModel;
using NPOI.XSSF.Util;
using NPOI.XSSF.UserModel;
using Spire.Xls;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Resources;
using System.Runtime.InteropServices;
using System.Text;
using System.Web;
using System.Web.Script.Serialization;
using System.Xml;
using System.Xml.Serialization;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
        /// <summary>
        /// Deletes each case in rcIds in list order, opening it with MarkOpen before calling
        /// CaseDelete. The first failure of either call stops the loop and returns false, and any
        /// case earlier in the list has already been passed to CaseDelete. An empty list returns
        /// true without any call to cESM.
        /// </summary>
        public bool Delete(List<string> rcIds, string rtId)
        {
            cESM oEsm = new cESM();
            oEsm.Connect(this.m_conn, "", "");
            bool bTp = false;
            cSaveResult oSaveResult = new cSaveResult();
            // One cSaveResult is passed by ref to every CaseDelete call in the loop.
            foreach (var rcId in rcIds)
            {
                if (!oEsm.MarkOpen(rcId, "", false, ref bTp))
                {
                    base.SetErr(oEsm.ErrInfo);
                    return false;
                }
                if (!oEsm.CaseDelete(rcId, rtId, ref oSaveResult, false, "", false,true))
                {
                    base.SetErr(oEsm.ErrInfo);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// isBack picks between sending the work items back (BatchBackWorkItem) and dealing them
        /// forward (DealWis). Both receive the same rtId, wiIds, xml and rcIds strings.
        /// </summary>
        public bool DealWis(string rtId, string rcIds, string wiIds, string xml, bool isBack = false)
        {
            cESM oEsm = new cESM();
            oEsm.Connect(this.m_conn, "", "");
            if (isBack)
            {
                string outMsg = "";
                cSaveResult oSaveResult = new cSaveResult();
                // outMsg and oSaveResult are filled by the call but are not read afterwards; only
                // the bool result decides the return value.
                if (oEsm.BatchBackWorkItem(rtId, wiIds, xml, rcIds, ref outMsg, ref oSaveResult))
                {
                    return true;
                }
                else
                {
                    base.SetErr(oEsm.ErrInfo);
                    return false;
                }
            }
            else
            {
                if (!oEsm.DealWis(rtId, wiIds, xml, rcIds))
                {
                    base.SetErr(oEsm.ErrInfo);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Undoes work item wiId. The rcId argument is not used by the body.
        /// </summary>
        public bool Undo(string rcId, string wiId)
        {
            cESM oEsm = new cESM();
            oEsm.Connect(this.m_conn, "", "");

            // Only process admins and admins get bCanUndo from NextStepsHasCom; for every other
            // user it stays false when passed to oEsm.Undo.
            bool bCanUndo = false;
            if (m_conn.loginInfo.isProcessAdmin || m_conn.loginInfo.isAdmin)
            {
                bCanUndo = oEsm.NextStepsHasCom(wiId);
            }
            string outMsg = "";
            string sNtfWiId = "";
            cSaveResult oSaveResult = new cSaveResult();
            if (!oEsm.Undo(wiId, ref outMsg, ref sNtfWiId, ref oSaveResult, bCanUndo))
            {
                // cESM can fail without setting an error number, so in that case the resource
                // message R84281 is reported instead of its empty error info.
                if (oEsm.ErrNumber != 0)
                    base.SetErr(oEsm.ErrInfo);
                else
                    base.SetErr(-1, VBFuncs.GetString(mRm, "R84281"));
                return false;
            }
            // A non-blank message returned by the undo is pushed to users as an IM message through
            // Util.SendESMsg.
            if (!string.IsNullOrWhiteSpace(outMsg))
                Util.SendESMsg(m_conn, CESEnum_IMesop.esopImMsg, outMsg);
            return true;
        }

        /// <summary>
        /// Renders one sheet of the template rtId as a bitmap: it trims trailing empty rows and
        /// columns, paints fills, borders and text cell by cell, then crops to the painted area
        /// plus a margin. Returns null when NewBookForPreview fails, and its error is then already
        /// set.
        /// </summary>
        public Image GetSheetImage(string rtId, int sheet = -1)
        {
            if (!NewBookForPreview(rtId))
            {
                return null;
            }
            // The default sheet comes from the bk root's 1-based activeSh attribute, defaulting to
            // 1, so it becomes index 0.
            if (sheet == -1)
                sheet = Pubfunc.getNodeAttr(BkRoot, "activeSh", 1) - 1;
            // Any index outside the loaded sheets, including one below -1 passed by the caller,
            // falls back to the first sheet.
            if (sheet < 0 || sheet >= m_oXlBookData.sheets.Count)
                sheet = 0;
            var shInfo = m_oXlBookData.sheets[sheet >= m_oXlBookData.sheets.Count ? 0 : sheet];

            var cells = m_oXlBookData.cells[sheet];
            int
                rows = shInfo.rows, cols = shInfo.cols;


            //从下往上，查找最后一处有数据的行，调整"行数"
            bool hasTxt = false;
            // Row 0 is never tested, so the scan stops at r = 1. If no row has text or a style,
            // rows ends at 2 when the sheet has at least two rows. With only one row the loop does
            // not run and rows stays 1.
            for (int r = shInfo.rows - 1; r > 0; r--)
            {
                rows = r + 1;
                //某一"行"没有数据，判断 "上一行有没有文字"
                for (int c = 0; c < cols; c++)
                {
                    var cell = cells[r][c];
                    if (!string.IsNullOrEmpty(cell.txt) || !string.IsNullOrEmpty(cell.css))
                    { hasTxt = true; break; }
                }
                // Example: shInfo.rows = 10 and the last non-empty row has index 4, so rows = 5.
                // One blank row is then added, giving 6. If the last row itself has data, rows
                // stays 10 and nothing is added.
                if (hasTxt)
                {
                    //判断结束行已经只到底部，就不必再加空行了
                    if (rows >= shInfo.rows)
                    {
                        break;
                    }

                    rows += 1;
                    break;
                }
            }

            //从右往左，查找最后一处有数据的列，调整"列数"
            hasTxt = false;
            // Same trimming as for rows, but each column is only tested within the rows kept
            // above, and column 0 is never tested.
            for (int c = shInfo.cols - 1; c > 0; c--)
            {
                cols = c + 1;
                for (int r = 0; r < rows; r++)
                {
                    var cell = cells[r][c];
                    if (!string.IsNullOrEmpty(cell.txt) || !string.IsNullOrEmpty(cell.css))
                    { hasTxt = true; break; }
                }
                if (hasTxt)
                {
                    if (cols >= shInfo.cols)
                    {
                        break;
                    }

                    cols += 1;
                    break;
                }
            }

            //制作行高 列宽列表
            var rowHeights = new Dictionary<int, int>();
            var colWidths = new Dictionary<int, int>();

            for (int i = 0; i < rows; i++)
            {
                // The first range whose r1..r2 covers the 0-based index i sets the height. Rows
                // not in any range use the sheet's default height. Heights are rounded up to whole
                // pixels, and so are the widths below.
                var rsH = shInfo.rowsHeight.Find(x => x.r1 <= i && x.r2 >= i);
                rowHeights.Add(i, rsH != null ? (int)Math.Ceiling(rsH.height) : (int)Math.Ceiling(shInfo.rowHeight));
            }
            for (int i = 0; i < cols; i++)
            {
                var rsC = shInfo.colsWidth.Find(x => x.c1 <= i && x.c2 >= i);
                colWidths.Add(i, rsC != null ? (int)Math.Ceiling(rsC.width) : (int)Math.Ceiling(shInfo.colWidth));
            }

            //根据 "行数"*"列数" 获取图片尺寸
            int width = colWidths.Values.Sum(), height = rowHeights.Values.Sum();
            // The canvas is the sum of all kept row heights by the sum of all kept column widths;
            // it is cropped after drawing.
            var img = new Bitmap(width, height);

            // left/top start at the far edge and right/bottom at 0, so the first drawn item sets
            // the real bounds. If nothing is drawn, the crop below keeps the whole image.
            int left = width, right = 0;
            int top = height, bottom = 0;
            //正式分配内存，长这么大点地方够了吧
            Graphics g = Graphics.FromImage(img);
            g.FillRectangle(Brushes.White, 0, 0, width, height);

            // Grows the bounding box of everything painted so far to cover the rectangle x, y, w,
            // h. The crop at the end uses this box.
            Action<int, int, int, int> updSize = (x, y, w, h) =>
            {
                if (x < left)
                    left = x;
                if (x + w - 1 > right)
                    right = x + w - 1;
                if (y < top)
                    top = y;
                if (y + h - 1 > bottom)
                    bottom = y + h - 1;
            };



            // font is the id of one of the book's fonts (cssFonts); a cell without one takes the
            // default family. Text is always drawn at 9pt, bold when the font's style says so.
            // align, shrink and wrap are passed in but not applied; text is only centred vertically.
            Action<string, int, int, int, int, string, string, bool, bool> drawStr = (txt, x, y, w, h, align, font, shrink, wrap) =>
            {
                cssfont f;
                // A null font id is looked up as an empty key; a missing key leaves f null, so the
                // default family and regular weight apply.
                m_oXlBookData.cssFonts.TryGetValue(font ?? "", out f);
                var family = f != null && !string.IsNullOrEmpty(f.name) ? f.name : "微软雅黑";
                var bold = f != null && f.style != null && f.style.Contains("bold") ? FontStyle.Bold : FontStyle.Regular;
                updSize(x, y, w, h);
                // The text rectangle is the cell area given by the caller, so text longer than the
                // cell is clipped by the rectangle rather than shrunk.
                g.DrawString(txt, new Font(family, 9, bold), Brushes.Black, new RectangleF(x, y, w, h), new StringFormat() { LineAlignment = StringAlignment.Center });
            };

            // c is a colour string with a leading character followed by two hex digits each for
            // red, green and blue, read at offsets 1, 3 and 5.
            Action<string, int, int, int, int> drawBackground = (c, x, y, w, h) =>
            {
                updSize(x, y, w, h);
                g.FillRectangle(new SolidBrush(Color.FromArgb(int.Parse(c.Substring(1, 2), System.Globalization.NumberStyles.HexNumber), int.Parse(c.Substring(3, 2), System.Globalization.NumberStyles.HexNumber), int.Parse(c.Substring(5, 2), System.Globalization.NumberStyles.HexNumber))),
                    x, y, w, h);
            };

            // p holds "colour,width,kind" and the line runs from (x1,y1) to (x2,y2). Kinds other
            // than solid, dash and dot are drawn solid.
            Action<string, int, int, int, int> drawBorder = (p, x1, y1, x2, y2) =>
            {
                var params_ = p.Split(',');
                var color = params_[0];
                var penWidth = int.Parse(params_[1]);
                var kind = params_[2];
                var style = kind == "solid" ? DashStyle.Solid : (kind == "dash" ? DashStyle.Dash : (kind == "dot" ? DashStyle.Dot : DashStyle.Solid));
                // Lines with x2 > x1 take this branch, which covers the top and bottom edges and
                // both diagonals. Only a strip one pixel high at the smaller y is added to the
                // bounds. The else branch covers the left and right edges.
                if (x2 > x1)
                {
                    var y = Math.Min(y1, y2);
                    updSize(x1, y, x2 - x1, 1);
                    g.DrawLine(new Pen(new SolidBrush(Color.FromArgb(int.Parse(color.Substring(1, 2), System.Globalization.NumberStyles.HexNumber), int.Parse(color.Substring(3, 2), System.Globalization.NumberStyles.HexNumber), int.Parse(color.Substring(5, 2), System.Globalization.NumberStyles.HexNumber))), penWidth) { DashStyle = style },
                        x1, y1, x2, y2);
                }
                else
                {
                    var x = Math.Min(x1, x2);
                    updSize(x, y1, 1, y2 - y1);
                    g.DrawLine(new Pen(new SolidBrush(Color.FromArgb(int.Parse(color.Substring(1, 2), System.Globalization.NumberStyles.HexNumber), int.Parse(color.Substring(3, 2), System.Globalization.NumberStyles.HexNumber), int.Parse(color.Substring(5, 2), System.Globalization.NumberStyles.HexNumber))), penWidth) { DashStyle = style },
                        x1, y1, x2, y2);
                }
            };

            // Returns the pixel size of the cell at row r and column C, including any span.
            // colSpan and rowSpan count extra columns and rows beyond the cell's own. Example:
            // colSpan "2" at column 3 gives colWidths[3] + colWidths[4] + colWidths[5]. A missing
            // or empty span adds nothing.
            Func<cell, int, int, Size> getSize = (c, r, C) =>
            {
                int w = colWidths[C], h = rowHeights[r];
                int colSpan = 0, rowSpan = 0;
                if (!string.IsNullOrEmpty(c.colSpan))
                {
                    colSpan = int.Parse(c.colSpan);
                }
                if (!string.IsNullOrEmpty(c.rowSpan))
                {
                    rowSpan = int.Parse(c.rowSpan);
                }

                if (colSpan > 0)
                {
                    for (int j = colSpan; j > 0; j--)
                    {
                        w += colWidths[C + j];
                    }
                }
                if (rowSpan > 0)
                {
                    for (int j = rowSpan; j > 0; j--)
                    {
                        h += rowHeights[r + j];
                    }
                }
                return new Size(w, h);
            };

            // posX and posY are the top-left pixel of the current cell. Each is advanced by the
            // previous column's width or row's height before the cell is tested, so skipped cells
            // still move the position on.
            int posX = 0, posY = 0;
            for (var r = 0; r < rows; r++)
            {
                if (r != 0)
                    posY += rowHeights[r - 1];
                posX = 0;
                for (var c = 0; c < cols; c++)
                {
                    if (c != 0)
                        posX += colWidths[c - 1];
                    var cell = cells[r][c];
                    // Cells whose s is "-5" are not painted at all.
                    if (cell.s == "-5")
                    {
                        continue;
                    }
                    var cellSize = getSize(cell, r, c);
                    // A cell with zero width or height after spans are added is skipped.
                    if (cellSize.Height == 0 || cellSize.Width == 0)
                    {
                        continue;
                    }
                    var s = cell.txt;
                    var css = cell.css;
                    var css_align = "";
                    var css_fontid = "";
                    var shrink = false;
                    var wrap = false;
                    // A style id that is not in cssLst is ignored, and any text is then drawn with
                    // default settings.
                    if (!string.IsNullOrEmpty(css) && m_oXlBookData.cssLst.ContainsKey(css))
                    {
                        var cc = m_oXlBookData.cssLst[css];
                        var xcolor = cc.color;
                        if (!string.IsNullOrEmpty(xcolor))
                        {
                            // The background is painted before the borders and the text, so it
                            // never covers them.
                            drawBackground(xcolor, posX, posY, cellSize.Width, cellSize.Height);
                        }
                        var xborder = cc.border;
                        if (!string.IsNullOrEmpty(xborder))
                        {
                            //顺序：上 下 左 右 斜左 斜右
                            var bds = xborder.Split(' ');
                            //边框
                            if (bds.Length == 4 || bds.Length == 6)
                            {
                                // The border list holds four or six entries. The first four are
                                // drawn as the top, bottom, left and right edges; the optional
                                // last two are the diagonals from top-left to bottom-right and
                                // from bottom-left to top-right.
                                drawBorder(bds[0], posX, posY, posX + cellSize.Width, posY);
                                drawBorder(bds[1], posX, posY + cellSize.Height, posX + cellSize.Width, posY + cellSize.Height);

                                drawBorder(bds[2], posX, posY, posX, posY + cellSize.Height);
                                drawBorder(bds[3], posX + cellSize.Width, posY, posX + cellSize.Width, posY + cellSize.Height);
                                if (bds.Length == 6)
                                {
                                    drawBorder(bds[4], posX, posY, posX + cellSize.Width, posY + cellSize.Height);
                                    drawBorder(bds[5], posX, posY + cellSize.Height, posX + cellSize.Width, posY);
                                }
                            }
                        }

                        // Alignment, font, shrink and wrap settings are only read when the cell
                        // has text, since drawStr is the only user of them.
                        if (!string.IsNullOrEmpty(s))
                        {
                            css_align = cc.align;
                            css_fontid = cc.fontid;
                            shrink = cc.shrinkToFit == 1;
                            wrap = cc.wrapText == 1;
                        }
                    }

                    if (!string.IsNullOrEmpty(s))
                    {
                        // The text box is inset by 3 pixels on the left and right of the cell.
                        drawStr(s, posX + 3, posY, cellSize.Width - 6, cellSize.Height, css_align, css_fontid, shrink, wrap);
                    }
                }
            }
            g.Flush();
            g.Dispose();

            // An inverted box means updSize never ran, so the whole canvas is kept.
            if (right < left || bottom < top)
            {
                left = 0; right = width - 1; top = 0; bottom = height - 1;
            }
            width = right - left + 1;
            height = bottom - top + 1;
            // The result adds a 20-pixel white margin on every side. Example: painted bounds left
            // 5 to right 104 give width 100, so the result is 140 pixels wide and the crop is
            // drawn starting at x = 20.
            var result = new Bitmap(width + 40, height + 40);
            g = Graphics.FromImage(result);
            g.FillRectangle(Brushes.White, 0, 0, result.Width, result.Height);
            g.DrawImage(img, new Rectangle(20, 20, width, height), left, top, width, height, GraphicsUnit.Pixel);
            g.Flush();
            g.Dispose();
            img.Dispose();

            return result;
        }

        /// <summary>
        /// Builds a read-only book for rtId under a fresh random kk. It loads the template XML and
        /// the table definitions, stores the web content in the local database under kk, and sets
        /// up formats, formulas, sheets, styles, the calculator and the XlTables. Returns false
        /// with m_err set when the template is missing, equals "a" or is not valid XML.
        /// </summary>
        public bool NewBookForPreview(string rtId)
        {
            string tmpKK = Pubfunc.GetRndName();
            thisBook = new CaseBookInfo();
            thisBook.RtId = rtId;
            thisBook.IsReadOnly = true;
            thisBook.kk = tmpKK;

            // m_oESTabs supplies both the table XML merged into the template below and the table
            // list used to build m_oTabs.
            ESRtTableRepo repo = new ESRtTableRepo();
            repo.Connect(m_conn, "", "");
            m_oESTabs = repo.GetAll(rtId);

            // Starts from empty cells, sheets and style dictionaries, so nothing from a book
            // loaded earlier stays in m_oXlBookData.
            m_oXlBookData = new XlBookData() { kk = tmpKK, cells = new List<List<List<cell>>>(), sheets = new List<sheet>(), cssLst = new Dictionary<string, cssXl>(), cssFonts = new Dictionary<string, cssfont>(), cssBorders = new Dictionary<string, cssborder>() }; ;

            var oldCss_ = new Dictionary<int, string>();
            cTmp ctmp = new cTmp();
            cTmpRepo tmp_repo = new cTmpRepo();
            tmp_repo.Connect(m_conn, "", "");

            string css = tmp_repo.GetCss(thisBook.RtId, false);
            // An empty template and the value "a" are reported with separate messages, R84216 and
            // R84217.
            if (string.IsNullOrEmpty(css))
            {
                m_err.SetError(-1, mRm.GetString("R84216"));
                return false;
            }

            if (css == "a")
            {
                m_err.SetError(-1, mRm.GetString("R84217"));
                return false;
            }
            var doc = new XmlDocument();
            try
            {
                doc.LoadXml(css);
            }
            catch (Exception ex)
            {
                m_err.SetError(-1, mRm.GetString("R84218") + ex.Message);
                return false;
            }
            XmlElement tpNode = doc.DocumentElement;
            // The template root is moved under a new "tp" element that is not attached to doc.
            // Reloading doc with the table XML below therefore leaves the template in place, and
            // tabNode has the same owner document so it can be appended to moTpRoot.
            moTpRoot = doc.CreateElement("tp");
            moTpRoot.AppendChild(tpNode);

            moWebContentRoot = tpNode;

            // Each section pointer is null when the template has no child of that name. moFormat
            // is built from the sts section.
            moCsRoot = (XmlElement)tpNode.SelectSingleNode("cs");
            moBkRoot = (XmlElement)tpNode.SelectSingleNode("bk");
            moCssRoot = (XmlElement)tpNode.SelectSingleNode("css");
            moOptions = (XmlElement)tpNode.SelectSingleNode("options");
            moChartsRoot = (XmlElement)tpNode.SelectSingleNode("charts");
            moStsRoot = (XmlElement)tpNode.SelectSingleNode("sts");
            moFormat = new ESFormat(moStsRoot);

            var sTabXml = m_oESTabs.GenerateXML(true, "", "", new Dictionary<string, string>());
            doc.LoadXml(sTabXml);
            var tabNode = doc.DocumentElement;
            moTpRoot.AppendChild(tabNode);
            moTsNode = tabNode;

            bool Template = false;
            // The web content under moTpRoot is written to the local database keyed by
            // thisBook.kk. GetIfsts and GetAllFormula read it back using the same key.
            m_oWebContentHelper.LoadWebContent2DB(ref moTpRoot, thisBook.kk, ref Template);

            // The recordset is disposed in the finally block even when the ESFormat constructor
            // throws.
            IESRecordset dba = m_oWebContentHelper.GetIfsts(this.thisBook.kk);
            try
            {
                this.moIfFormat = new ESFormat(dba);
            }
            finally
            {
                if (dba != null)
                    dba.Dispose();
            }
            m_hAllFormula = m_oWebContentHelper.GetAllFormula(thisBook.kk);
            MakeSheetInfo();
            // The calculator works on the same cells list and sheets that were just filled, passed
            // by reference. Its last argument is true only when the login type is logUnknow.
            this.moCalculator = new ESCalculator(ref moTpRoot, ref m_oXlBookData.cells, ref moFormat, ref moIfFormat, m_oXlBookData.sheets, m_oPushResult, m_hAllFormula, this.m_conn.loginInfo.loginType == CESEnum_LoginType.logUnknow || this.m_conn.loginInfo.loginType == CESEnum_LoginType.logUnknow || this.m_conn.loginInfo.loginType == CESEnum_LoginType.logUnknow);

            MakeCssInfo(oldCss_);

            m_oRuleQrys = new cRuleQrys();

            XmlElement frontDesk = null;
            ProcView_(ref frontDesk, false, "", "");
            // moTpRoot_old refers to the same element as moTpRoot, not to a copy.
            moTpRoot_old = moTpRoot;

            thisBook.TpXml = TpXml;
            thisBook.TpXml_old = TpXml_old;


            // Json.NET writes XML attributes as keys starting with "@"; the Replace strips that
            // prefix so attribute names become plain keys.
            thisBook.StsXmlToJson = JsonConvert.SerializeXmlNode(moStsRoot).Replace("\"@", "\"");


            m_oTabs = new XlTables();
            for (int i = 0; i < m_oESTabs.Count; i++)
            {
                var tab = m_oESTabs[i];
                // A cross table produces three XlTables, built with pivot ids 1, 2 and 0 in that
                // order. Every other style produces one.
                if (tab.Style != CESEnum_TabStyle.cross)
                {
                    XlTable T = new XlTable();
                    initTables_1Tab_(ref T, ref tab);
                    m_oTabs.Add(T);
                }
                else
                {
                    var pivots = "1,2,0";
                    foreach (var id in pivots.Split(','))
                    {
                        XlTable T = new XlTable();
                        initTables_1Tab_(ref T, ref tab, "", Convert.ToInt32(id));
                        m_oTabs.Add(T);
                    }
                }
            }
            // Data ranges are adjusted before the tables are handed to the calculator, and
            // MakeArrv runs only after the calculator has them.
            AdjustXlDtRngFromXml();

            moCalculator.SetXlTables(m_oTabs);

            MakeArrv(oldCss_);



            return true;
        }

        /// <summary>
        /// Applies cell merging for every visible field flagged IsMerge in every table.
        /// </summary>
        internal void mergeAll()
        {
            foreach (var t in Tabs.Tables)
            {
                foreach (var fld in t.Flds)
                {
                    if (!fld.isHidden && fld.IsMerge)
                    {
                        XlRng rng = null;
                        XlField dfld = null;
                        bool needSet = false;
                        if (fld != null && fld.IsMerge)
                        {
                            // A non-zero MergeDependFld names the field "F" followed by that
                            // number. When that field exists, its range is passed to xl_setMerge
                            // with needSet true; otherwise the field is merged with needSet false
                            // and a null range.
                            var fkey = fld.MergeDependFld;
                            if (fkey != 0)
                            {
                                dfld = t.Fld("F" + fkey);
                            }

                            if (dfld != null)
                            {
                                needSet = true;
                                rng = GetXlRngOnFld_(ref dfld, t.Style, 0, 1, 0, 1);
                            }
                            var myRng = fld.Rng;
                            xl_setMerge(myRng, t.Style, needSet, rng);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Copies data from another loaded book into this one, matching tables by LocalName and
        /// fields by LocalName. The first pass grows tables so they can hold the source's records.
        /// The second pass copies values and text, duplicating picture and attachment files.
        /// Afterwards merges and rules are refreshed, and calculation reruns for every changed cell
        /// that has an auto setting.
        /// </summary>
        internal void CopyFrom(WebBookRepo src)
        {
            foreach (XlTable tSrc in src.Tabs)
            {
                var t = Tabs.GetByName(tSrc.LocalName);
                if (t.Style != CESEnum_TabStyle.simple)
                    if (t.Flds.Exists((x => !(x.canEdit == CESEnum_CanEditType.notEdit || x.canEdit == CESEnum_CanEditType.edit || x.canEdit == CESEnum_CanEditType.hidden)))
                        && tSrc.RecNum > t.RecNum)
                    {
                        // Grows this table by the record difference. Example: source RecNum 5 and
                        // target RecNum 3 add 2. A byCol source adds rows, and any other style
                        // adds columns. Sheet id and the range's first row and column are passed
                        // 0-based.
                        ExpandRowCol(tSrc.Style != CESEnum_TabStyle.byCol ? "addcol" : "addrow", tSrc.RecNum - t.RecNum, t.SheetId - 1, t.Rng.r1 - 1, t.Rng.c1 - 1, true);
                    }
            }

            var changedCellParams = new List<CalParamModel>();
            foreach (XlTable tSrc in src.Tabs)
            {
                XlTable t = Tabs.GetByName(tSrc.LocalName);
                // Only tables with at least one field that is not notEdit, hidden or hideAndNtsend
                // receive data, and MaxRn is taken from the source.
                if (t.Flds.Exists(x => x.canEdit != CESEnum_CanEditType.notEdit && x.canEdit != CESEnum_CanEditType.hidden && x.canEdit != CESEnum_CanEditType.hideAndNtsend))
                {
                    t.MaxRn = tSrc.MaxRn;
                    foreach (var fld in t.Flds)
                    {
                        // Auto-id fields, fields of unknown standard type, fields with a negative
                        // EditStyle and fields whose first cell has a formula are not copied.
                        if (fld.StdType != CESEnum_StdType.stdAutoId && fld.StdType != CESEnum_StdType.unknown && !moCalculator.cellHasFormula(t.SheetId, fld.Rng.r1, fld.Rng.c1) && fld.EditStyle >= 0)
                        {
                            XlField fSrc = tSrc.Fld(fld.LocalName);
                            // rStep and cStep are how many extra rows or columns the source field
                            // spans. Example: in a byRow table a source field from c1 = 2 to c2 =
                            // 6 gives cStep 4 and rStep 0, so five cells along one row are copied.
                            int rStep = t.Style == CESEnum_TabStyle.byCol || t.Style == CESEnum_TabStyle.cross ? fSrc.Rng.r2 - fSrc.Rng.r1 : 0, cStep = t.Style == CESEnum_TabStyle.byRow || t.Style == CESEnum_TabStyle.cross ? fSrc.Rng.c2 - fSrc.Rng.c1 : 0;
                            for (var r = 0; r <= rStep; r++)
                            {
                                for (var c = 0; c <= cStep; c++)
                                {
                                    var cell = Util.GetCell(m_oXlBookData.cells, fld.sheetId, fld.Rng.r1 + r, fld.Rng.c1 + c);
                                    var cellSrc = Util.GetCell(src.m_oXlBookData.cells, fSrc.sheetId, fSrc.Rng.r1 + r, fSrc.Rng.c1 + c);
                                    // For a merged field the value is taken from the source
                                    // merge's top-left cell, which GetMergeCell finds.
                                    if (fld.IsMerge)
                                    {
                                        cellSrc = GetMergeCell(cellSrc, src.m_oXlBookData.cells[fSrc.sheetId - 1], fSrc.Rng.r1 + r, fSrc.Rng.c1 + c);
                                    }
                                    // changed is worked out before the value is overwritten, and
                                    // it decides whether this cell is recalculated at the end.
                                    var changed = cell.v != cellSrc.v;
                                    cell.v = cellSrc.v;
                                    cell.txt = cellSrc.txt;
                                    //图片 附件
                                    if (!string.IsNullOrEmpty(cell.v))
                                    {
                                        // The picture branch runs only when the target cell
                                        // already has a src. The cell then gets a new value from
                                        // the current tick count, and its file is registered only
                                        // if the decoded path resolves inside the application
                                        // root.
                                        if (fSrc.BaseType == CESEnum_BaseType.esBaseTypePic && !string.IsNullOrEmpty(cell.src))
                                        {
                                            //复制图片
                                            cell.v = DateTime.Now.Ticks + "";
                                            cell.src = cellSrc.src;
                                            var picPath = Util.MapPath("~/" + HttpUtility.UrlDecode(cell.src));
                                            if (IsUnderAppRoot(picPath))
                                                CopyFile(CESEnum_PicOrLink.ePic, picPath, thisBook.kk, cell.v, fld.fldId, fld.sheetId, fld.Rng.r1 + r, fld.Rng.c1 + c);
                                        }
                                        // An attachment with a source path is copied into the
                                        // user's work directory as "<ticks>_<name>", where name is
                                        // the file name after its first underscore. Example:
                                        // "123_report.pdf" becomes "<ticks>_report.pdf". With no
                                        // source path but a value, the file is fetched by value
                                        // through GetPicOrLinkFile instead.
                                        if (fSrc.BaseType == CESEnum_BaseType.esBaseTypeLink)
                                        {
                                            //复制附件
                                            cell.v = DateTime.Now.Ticks + "";
                                            cell.src = cellSrc.src;
                                            if (!string.IsNullOrEmpty(cellSrc.src))
                                            {
                                                var path = Util.MapPath("~/" + HttpUtility.UrlDecode(cell.src));
                                                if (IsUnderAppRoot(path))
                                                {
                                                    var file = Path.GetFileName(path);
                                                    file = file.Substring(file.IndexOf("_") + 1);
                                                    var newPath = m_conn.loginInfo.workDir + Path.DirectorySeparatorChar + cell.v + "_" + file;
                                                    System.IO.File.Copy(path, newPath);
                                                    CopyFile(CESEnum_PicOrLink.eLink, newPath, thisBook.kk, cell.v, fld.fldId, fld.sheetId, fld.Rng.r1 + r, fld.Rng.c1 + c, cell.txt);
                                                }
                                            }
                                            else if (!string.IsNullOrEmpty(cellSrc.v) && string.IsNullOrEmpty(cellSrc.src))
                                            {
                                                var path = GetPicOrLinkFile(cellSrc.v, CESEnum_PicOrLink.eLink);
                                                CopyFile(CESEnum_PicOrLink.eLink, path, thisBook.kk, cell.v, fld.fldId, fld.sheetId, fld.Rng.r1 + r, fld.Rng.c1 + c, cell.txt);
                                                // The fetched temporary file's path is stored back
                                                // on the cell in relative form.
                                                cell.src = Util.MakeRelative(path);
                                            }
                                        }

                                    }

                                    if (changed)
                                    {
                                        // Ranges are 1-based, and the calculator parameters are
                                        // converted to 0-based sheet, row and column.
                                        if (!string.IsNullOrEmpty(cell.auto))
                                        {
                                            CalParamModel p = new CalParamModel
                                            {
                                                t = fld.sheetId - 1,
                                                r = fld.Rng.r1 + r - 1,
                                                c = fld.Rng.c1 + c - 1,
                                                auto = int.Parse(cell.auto),
                                            };
                                            changedCellParams.Add(p);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Merges are reapplied and rules rebuilt before the collected cells are recalculated,
            // so the calculations see the copied layout.
            mergeAll();

            // The book's rule lists again (its interval rules with their start conditions on the copied data).
            InitRules_();

            var out_ = "";
            // Each changed cell is calculated separately, with fresh message flags and fill list;
            // only out_ is shared across the calls.
            foreach (var cellS in changedCellParams)
            {
                var isPutDataOk = false;
                var isShowMsg = false;
                var strMsg = "";
                bool bAlert = false;
                System.Collections.ArrayList geBukFills = new System.Collections.ArrayList();
                ExecCal(cellS, "", geBukFills, ref isShowMsg, ref isPutDataOk, ref strMsg, ref bAlert, ref out_);
            }

            SetBindFldVal("");
        }
        /// <summary>
        /// Checks that path resolves inside the application root. Empty or null returns false. Full
        /// paths are compared so that ".." segments are resolved first. The trailing separator
        /// stops a sibling folder whose name begins with the root's name from matching. The
        /// comparison ignores case.
        /// </summary>
        private static bool IsUnderAppRoot(string path)
        {
            if (string.IsNullOrEmpty(path))
                return false;
            var root = Path.GetFullPath(Util.MapPath("~/"));
            if (!root.EndsWith(Path.DirectorySeparatorChar.ToString()))
                root += Path.DirectorySeparatorChar;
            var full = Path.GetFullPath(path);
            return full.StartsWith(root, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Returns the top-left cell of the merge that contains the cell at 1-based r, c. mergedR
        /// and mergedC are how far that cell is below and to the right of the top-left. Example:
        /// mergedR "2", mergedC "0", r = 5, c = 3 returns tab[2][2], which is row 3, column 3.
        /// </summary>
        private cell GetMergeCell(cell cell,List<List<cell>> tab,int r,int c)
        {
            var rstep = string.IsNullOrEmpty(cell.mergedR) ? 0 : int.Parse(cell.mergedR);
            var cstep = string.IsNullOrEmpty(cell.mergedC) ? 0 : int.Parse(cell.mergedC);
            return tab[r - 1 - rstep][c - 1 - cstep];
        }
        /// <summary>
        /// Finds a file for no and returns the path of a fresh copy in the work directory, or ""
        /// when none can be found.
        /// </summary>
        private string GetPicOrLinkFile(string no, CESEnum_PicOrLink type)
        {
            // The match is a substring test on the full path of each file in the work directory,
            // and the first hit is used.
            var file = Directory.GetFiles(m_conn.loginInfo.workDir).Where(x => x.Contains(no)).FirstOrDefault();
            if (string.IsNullOrEmpty(file))
            {
                // When nothing matches locally, cESM's picToLocal is asked for the file, with the
                // type passed as its integer value.
                var repo = new cESM();
                repo.Connect(m_conn, "", "");
                file = repo.picToLocal(no, (int)type);
                if (string.IsNullOrEmpty(file))
                    return "";
            }
            var name = Path.GetFileName(file);
            // Link file names drop everything up to the first underscore. A name without one is
            // kept whole, since IndexOf returns -1 and Substring(0) is the whole string.
            if (type == CESEnum_PicOrLink.eLink)
            {
                name = name.Substring(name.IndexOf("_") + 1);
            }
            // The copy is named with the current tick count, so repeated fetches of the same file
            // get different names.
            var tempFile = m_conn.loginInfo.workDir + Path.DirectorySeparatorChar + DateTime.Now.Ticks + "_" + name;
            System.IO.File.Copy(file, tempFile);
            return tempFile;
        }
        private void CopyFile(CESEnum_PicOrLink type, string path, string kk, string name, int fldId, int sh, int r, int c, string disp = "")
        {
            // Builds one row describing a copied file at sheet sh, row r and column c of field
            // fldId in book kk, with state 1 and an empty "no". type is the extension including
            // its dot, taken from path.
            cESParams parms = new cESParams();
            parms.SetText(0, "kk", kk, false, false, null);
            parms.SetText(1, "no", "", false, false, null);
            parms.SetInt(2, "state", 1, false);
            parms.SetText(3, "name", name, false, false, null);
            parms.SetText(4, "type", Path.GetExtension(path), false, false, null);
            parms.SetText(5, "path", path, false, false, null);
            parms.SetInt(6, "rtfId", fldId, false);
            parms.SetInt(7, "sh", sh, false);
            parms.SetInt(8, "r", r, false);
            parms.SetInt(9, "c", c, false);
            // Pictures go to case_pic. Attachments go to case_link with two extra columns: the
            // display text and the bare file name.
            if (type == CESEnum_PicOrLink.ePic)
                m_oLocalDba.InsertTable("case_pic", parms,null, null, null);
            else
            {
                parms.SetText(10, "display", disp, false, false, null);
                parms.SetText(11, "fileName", Path.GetFileName(path), false, false, null);
                m_oLocalDba.InsertTable("case_link",parms,null, null, null);
            }
        }
    }
}
