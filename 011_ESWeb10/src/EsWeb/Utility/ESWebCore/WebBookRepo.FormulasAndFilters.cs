/*
 * Adds small helpers, predicate classes and data types for the web workbook repository, covering
 * rules, formulas, cell lookups and image rendering. The filter classes each hold the value to
 * compare in a public field, which is set before their method is passed as a predicate.
 * BookImageDrawer draws text, fills and borders onto a shared Graphics and reports every drawn
 * area through its updSize callback. ESWebAllFormula stores formulas by key and keeps a second map
 * from "sheet-row-column" positions to the keys of formulas whose parameter ranges cover that
 * cell. The remaining classes carry formula, data-validation and conditional-format settings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EsWeb.Models;
using System.IO;
using System.Dynamic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Drawing;
using System.Web.UI;
using ICSharpCode.SharpZipLib.Zip;
using System.Web;
using CLDBCommon;
using EsWeb.Utility.ESWebCore;
using System.Web.Hosting;
using EsWeb.Utility;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
        /// <summary>
        /// Copies a query rule's id and name and derives its timing flags; a rule is startable when
        /// it has no start condition, and ExecStartCond is only called when start condition text is
        /// present.
        /// </summary>
        CaseBookRuleInterval ToRuleInterval(cRuleQry r)
        {
            CaseBookRuleInterval interval = new CaseBookRuleInterval();
            interval.Id = r.RuleId;
            interval.Name = r.RuleName;
            // Hour units are multiplied by 60 and any other unit passes HInterval through
            // unchanged, so HInterval 2 in hours gives 120 and 2 in another unit gives 2.
            interval.Sec = r.IntervalUnit == CESEnum_TimeUnit.tuHour ?
                r.HInterval * 60:
                r.HInterval;
            interval.HasStopCond = !String.IsNullOrEmpty(r.StopCondText);
            interval.CanStart = String.IsNullOrEmpty(r.StartCondText) || ExecStartCond(r.RuleId);
            return interval;
        }


        /// <summary>
        /// Builds "t-r-c" with the first part raised by one, so t=0, r=3, c=4 gives "1-3-4"; a
        /// missing "t", "r" or "c" key throws, and a non-numeric "t" fails in Convert.ToInt32.
        /// </summary>
        static String FormatCellKey(Dictionary<String, Object> t)
        {
            return String.Format("{0}-{1}-{2}", Convert.ToInt32(t["t"]) + 1, t["r"], t["c"]);
        }
        /// <summary>
        /// Throws on null or non-numeric text instead of returning a default.
        /// </summary>
        static int ParseInt(String t)
        {
            return Int32.Parse(t);
        }
        static String GetRuleId(CaseBookRule it)
        {
            return it.Id;
        }
        /// <summary>
        /// Per-table fill settings, with field lists kept as strings.
        /// </summary>
        internal class CESType_FillProp
        {
            public int tId;
            public String rtId = "";
            //含已有身份信息的字段列表                          
            public String fldsHasAuth = "";

            // 含已有保存前自动赋值的字段列表                                 
            public String fldsHasAutoIdBefsave = "";

            //内控编号规则的字段位置列表
            public String IndexSpec = "";

            // 含保存前自动编号的字段列表 
            public String fldIdsHasAutoIdBeforeSave = "";

            // 含已有保存前生成条码的字段列表 
            public String fldsHasBarcodeBefSave = "";



        }



        private sealed class CellLookup
        {
            public List<cell> arrTrNew;

            /// <summary>
            /// Parses the index text and delegates to Util.GetCell over arrTrNew, so arrTrNew must
            /// be set before use and the text must be an integer.
            /// </summary>
            public cell GetCellByIndex(String it)
            {
                return Util.GetCell(arrTrNew, Int32.Parse(it));
            }
        }

        private sealed class RuleOpFilter
        {
            public String op;

            public bool MatchesOp(cRuleQry r)
            {
                // Compares the rule's Op text with op through Util.HasIntersection, splitting on
                // commas.
                return Util.HasIntersection(r.Op, op, ",");

            }
        }

        private sealed class QryRuleOpFilter
        {
            public WebBookRepo.RuleOpFilter opFilter; public String op2;

            public bool IsQryRuleWithOp(cRuleBase r)
            {
                // Both conditions must hold: the Op comparison against op2 succeeds and the rule
                // is of type eRuleQrySimple.
                return Util.HasIntersection(r.Op, op2, ",") ? r.RuleType == Enum_RuleType.eRuleQrySimple : false;

            }
        }

        private sealed class ProtectedSheetFilter
        {
            public ESWebFormula f;

            public bool IsProtectedFormulaSheet(sheet t)
            {
                // Sheet index is compared with f.sh - 1, so f.sh counts from 1: f.sh 2 matches a
                // protected sheet whose index is 1; unprotected sheets never match.
                return t.protect ? t.index == f.sh - 1 : false;
            }
        }

        private sealed class RowHeightFilter
        {
            public int i;

            public bool ContainsRow(RowHeight it)
            {
                // The stored range is compared against i - 1 and both ends are inclusive; i = 5
                // matches a range with r1 = 3 and r2 = 4.
                return it.r1 <= i - 1 && it.r2 >= i - 1;

            }
        }

        private sealed class ColWidthFilter
        {
            public int i;

            public bool ContainsCol(ColWidth it)
            {
                // Same inclusive test as rows, shifted by one: i = 1 matches a range that starts
                // at c1 = 0.
                return it.c1 <= i - 1 && it.c2 >= i - 1;

            }
        }

        private sealed class CellValueFilter
        {
            public int iShIdx, lr1, lc1;

            public bool IsAtCell(CellValue t)
            {
                // Matches only when sheet, row and column are all equal.
                return t.sh == iShIdx && t.r == lr1 && t.c == lc1;

            }
        }

        private sealed class XlFieldFilter
        {
            public int iRtfId;

            public bool MatchesField(XlField o)
            {
                return o.fldId == iRtfId;

            }
        }

        private sealed class XlFieldFilter2
        {
            public int iRtfId;

            public bool MatchesField(XlField o)
            {
                return o.fldId == iRtfId;

            }
        }

        private sealed class RtTableFieldFilter
        {
            public int fid;

            public bool HasField(ESRtTable t)
            {
                // True when any field in the table has the Id held in fid.
                return t.Fields.Exists(IsFieldInTable);
            }

            public bool IsField(ESRtField f)
            {
                return f.Id == fid;

            }

            public bool IsFieldInTable(ESRtField f)
            {
                return f.Id == fid;

            }
        }

        private sealed class RtTableFieldFilter2
        {
            public int lRtfid;

            public bool HasField(ESRtTable t)
            {
                return t.Fields.Exists(IsFieldInTable);
            }

            public bool IsField(ESRtField f)
            {
                return f.Id == lRtfid;

            }

            public bool IsFieldInTable(ESRtField f)
            {
                return f.Id == lRtfid;

            }
        }

        private sealed class XlTableFilter
        {
            public XlTable oTargetTab;

            public bool IsTargetTab(XlTable o)
            {
                return o.TabId == oTargetTab.TabId;

            }
        }

        private sealed class SignInfoFilter
        {
            public int fId;

            public bool MatchesField(ESSignRcInfo o)
            {
                return o.RtfId == fId;

            }
        }

        /// <summary>
        /// Renders workbook cells onto g, using the repository's CSS font and border tables, and
        /// tracks the bounding box of what was drawn.
        /// </summary>
        private sealed class BookImageDrawer
        {
            public Dictionary<int, int> rowHeights;
            public Dictionary<int, int> colWidths;
            public int left, right, top, bottom;
            public Graphics g; public Action<int, int, int, int> updSize;
            public WebBookRepo repo;

            /// <summary>
            /// left and top only shrink and right and bottom only grow, so they must start at
            /// values the first call replaces.
            /// </summary>
            public void UpdateBounds(int x, int y, int w, int h)
            {
                left = Math.Min(left, x);
                top = Math.Min(top, y);
                right = Math.Max(right, x + w);
                bottom = Math.Max(bottom, y + h);
            }

            /// <summary>
            /// align is "horizontal,vertical,flag"; when it is not empty it must have at least
            /// three comma parts, e.g. "right,top,1" gives far alignment, top alignment and
            /// vertical text.
            /// </summary>
            public void DrawText(String txt, int x, int y, int w, int h,
                String align, String fontid, Boolean shrinkToFit, Boolean wrapText)
            {
                // Bounds are reported before drawing, so the area counts even when the text is
                // empty.
                updSize(x, y, w, h);

                Color color = Color.Black;
                Font font = SystemFonts.DefaultFont;
                if (!String.IsNullOrEmpty(fontid))
                {
                    // A non-empty fontid must exist in cssFonts, otherwise the lookup throws.
                    var cssf = repo.m_oXlBookData.cssFonts[fontid];
                    if (!String.IsNullOrEmpty(cssf.color))
                        color = ColorTranslator.FromHtml(cssf.color);
                    // Size text such as "12px" becomes 12; empty size or "0px" keeps the default
                    // font size, and an empty name keeps the default face.
                    font = new Font(
                        !String.IsNullOrEmpty(cssf.name) ? cssf.name : font.Name,
                        (!String.IsNullOrEmpty(cssf.size) && cssf.size != "0px") ?
                        Int32.Parse(cssf.size.Replace("px", "")) : font.Size);
                }
                SolidBrush foreBrush = new SolidBrush(color);
                StringFormat sf = new StringFormat();
                sf.Alignment = StringAlignment.Near;
                sf.LineAlignment = StringAlignment.Center;

                if (!String.IsNullOrEmpty(align))
                {
                    var p = align.Split(',');
                    if (p[0] == "center") sf.Alignment = StringAlignment.Center;
                    if (p[0] == "left") sf.Alignment = StringAlignment.Near;
                    if (p[0] == "right") sf.Alignment = StringAlignment.Far;

                    if (p[1] == "center") sf.LineAlignment = StringAlignment.Center;
                    if (p[1] == "top") sf.LineAlignment = StringAlignment.Near;
                    if (p[1] == "bottom") sf.LineAlignment = StringAlignment.Far;
                    if (p[2] == "1") sf.FormatFlags |= StringFormatFlags.DirectionVertical;
                }

                // Wrapped text is never shrunk; shrinkToFit only applies to single-line text.
                if (wrapText)
                {
                    sf.FormatFlags |= StringFormatFlags.FitBlackBox;
                }
                else
                {
                    sf.FormatFlags |= StringFormatFlags.NoWrap;
                    if (shrinkToFit)
                    {
                        var sz = g.MeasureString(txt, font);
                        if (sz.Width > w)
                        {
                            // The font is scaled by the ratio of cell width to measured width:
                            // text 200 wide at size 10 in a cell 100 wide is redrawn at size 5.
                            font = new Font(font.Name, font.Size * w / sz.Width);
                        }
                    }
                }

                g.DrawString(txt, font, foreBrush, new Rectangle(x, y, w, h), sf);
            }
            public void FillCell(String c, int x, int y, int w, int h)
            {
                updSize(x, y, w, h);
                // c must be a color string that ColorTranslator.FromHtml accepts, such as
                // "#FF0000".
                Brush brush = new SolidBrush(ColorTranslator.FromHtml(c));
                g.FillRectangle(brush, x, y, w, h);
            }

            public void DrawBorder(String b, int x, int y, int x2, int y2)
            {
                // "0" means no border and returns before updSize, so it does not enlarge the
                // bounds.
                if (b == "0") return;
                updSize(x, y, x2 - x, y2 - y);
                var cssb = repo.m_oXlBookData.cssBorders[b];
                // Line width defaults to 1, becomes 2 for weight -4138 and 3 for weight 4.
                var lw = 1;
                if (cssb.weight == -4138) lw = 2; //thick
                else if (cssb.weight == 4) lw = 3;

                Color bordercolor = Color.Black;
                if (!String.IsNullOrEmpty(cssb.color))
                    bordercolor = ColorTranslator.FromHtml(cssb.color);

                Pen pen = new Pen(new SolidBrush(bordercolor), lw);

                // Styles -4118 and 1 with weight 1 give dotted lines, styles -4115, 4, 5 and 13
                // give dashed lines, and every other style keeps a solid pen.
                switch (cssb.style)
                {
                    case -4118:
                        pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot;
                        break;
                    case -4115:
                    case 4:
                    case 5:
                    case 13:
                        pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;
                        break;
                    case 1:
                        if (cssb.weight == 1)
                            pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot;
                        break;
                    default:
                        break;
                }
                g.DrawLine(pen, x, y, x2, y2);
            }

            /// <summary>
            /// Sums widths and heights across the span starting at c and r: colSpan "3" at c = 2
            /// adds colWidths[2], [3] and [4]; every spanned index must be present or the lookup
            /// throws.
            /// </summary>
            public Size GetCellSize(cell cell, int r, int c)
            {

                var w = colWidths[c];
                var h = rowHeights[r];
                if (!String.IsNullOrEmpty(cell.colSpan))
                    for (var i = 1; i < Int32.Parse(cell.colSpan); i++)
                        w += colWidths[c + i];
                if (!String.IsNullOrEmpty(cell.rowSpan))
                    for (var i = 1; i < Int32.Parse(cell.rowSpan); i++)
                        h += rowHeights[r + i];
                return new Size(w, h);
            }
        }

        private sealed class DrawerRowHeightFilter
        {
            public WebBookRepo.BookImageDrawer drawer;
            public int i;

            public bool ContainsRow(EsWeb.Models.RowHeight t)
            {
                // Unlike RowHeightFilter, i is compared without shifting, so it must already use
                // the same base as r1 and r2.
                return t.r1 <= i && t.r2 >= i;

            }
        }

        private sealed class DrawerColWidthFilter
        {
            public WebBookRepo.BookImageDrawer drawer;
            public int i;

            public bool ContainsCol(EsWeb.Models.ColWidth t)
            {
                return t.c1 <= i && t.c2 >= i;

            }
        }

        private sealed class FileNamePrefixFilter
        {
            public string no;

            public bool StartsWithNo(string t)
            {
                // Only the file name part is compared, so the directory in t never affects the
                // match.
                return Path.GetFileName(t).StartsWith(no);
            }
        }

        private sealed class RuleIdFilter
        {
            public String ruleId;

            public bool MatchesRule(CaseBookRule o)
            {
                return o.Id == ruleId;
            }
        }
    }

    // 公式
    public class ESWebAllFormula : Dictionary<string, ESWebFormula>
    {
        Dictionary<string, List<string>> maps = new Dictionary<string, List<string>>();
        public ESWebAllFormula()
        {

        }
        /// <summary>
        /// Add hides the base method rather than overriding it, so entries added through a plain
        /// Dictionary reference or the indexer are not entered in the position map.
        /// </summary>
        public new void Add(string key, ESWebFormula value)
        {
            base.Add(key, value);
            AddMapItem(key, value);
        }
        /// <summary>
        /// Formulas without parameters are skipped; otherwise every cell inside each parameter's
        /// inclusive range r1_pc..r2_pc by c1_pc..c2_pc is linked to the key, e.g. a range from
        /// rows 2 to 3 in column 5 on sheet 1 links "1-2-5" and "1-3-5".
        /// </summary>
        void AddMapItem(string key, ESWebFormula it)
        {
            if (!it.HasPa) return;
            foreach (var pa in it.pas)
            {
                for (var r = pa.r1_pc; r <= pa.r2_pc; r++)
                {
                    for (var c = pa.c1_pc; c <= pa.c2_pc; c++)
                    {
                        var pos = String.Format("{0}-{1}-{2}", pa.sh, r, c);
                        if (!maps.ContainsKey(pos)) maps.Add(pos, new List<string> { key });
                        else
                            if (!maps[pos].Contains(key)) maps[pos].Add(key);
                    }
                }

            }
        }
        public ESWebAllFormula(Dictionary<String, ESWebFormula> dic)
        {
            foreach (var key in dic.Keys)
            {
                var it = dic[key];
                // Add already maps the parameters; the loop below repeats that mapping, and
                // because of the Contains check the lists end up the same.
                Add(key, it);
                if (!it.HasPa) continue;
                foreach (var pa in it.pas)
                {
                    for (var r = pa.r1_pc; r <= pa.r2_pc; r++)
                    {
                        for (var c = pa.c1_pc; c <= pa.c2_pc; c++)
                        {
                            var pos = String.Format("{0}-{1}-{2}", pa.sh, r, c);
                            if (!maps.ContainsKey(pos)) maps.Add(pos, new List<string> { key });
                            else
                               if (!maps[pos].Contains(key)) maps[pos].Add(key);
                        }
                    }

                }
            }
        }

        /// <summary>
        /// Returns the formulas whose parameter ranges cover the given cell, or an empty list when
        /// none do.
        /// </summary>
        internal List<ESWebFormula> GetFsByParam(int sh, int r, int c)
        {
            var ret = new List<ESWebFormula>();
            if (Count == 0) return ret;
            var pos = String.Format("{0}-{1}-{2}", sh, r, c);
            if (maps.ContainsKey(pos))
                foreach (var no in maps[pos])
                    ret.Add(this[no]);
            return ret;
        }

        /// <summary>
        /// Checks the dictionary's own keys rather than the position map, so it returns the keys of
        /// formulas stored under a "sheet-row-column" key inside the inclusive rectangle.
        /// </summary>
        internal List<string> GetFsByRng(int sh, int r1, int c1, int r2, int c2)
        {
            var fa = new List<string>();
            if (Count == 0) return fa;
            for (var r = r1; r <= r2; r++)
                for (int c = c1; c <= c2; c++)
                {
                    var k = String.Format("{0}-{1}-{2}", sh, r, c);
                    if (ContainsKey(k)) fa.Add(k);
                }
            return fa;
        }
    }

    public class ESWebFormula
    {
        public String id = "";
        public String txt = "";
        public String txt1 = "";
        public List<ESWebFormulaPa> pas = new List<ESWebFormulaPa>();
        /// <summary>
        /// True only when at least one parameter exists; AddMapItem uses it to skip formulas with
        /// none.
        /// </summary>
        public Boolean HasPa { get { return pas.Count > 0; } }
        public int t, i, sh, r, c, deep;
    }
    public class ESWebFormulaPa
    {
        /// <summary>
        /// The r1_pc..r2_pc and c1_pc..c2_pc bounds are inclusive when ESWebAllFormula maps cells
        /// to formulas.
        /// </summary>
        public int t, sh, r1_pc, c1_pc, r2_pc, c2_pc, i;
        public String id = "";
        public String r1_pa = "";
        public String c1_pa = "";
        public String r2_pa = "";
        public String c2_pa = "";
        public String txt = ""; //解析中处理的变量
    }

    public class ESWebDv
    {
        public String id = "";
        public String it = ""; //输入信息
        public String im = ""; //输入信息
        public String et = ""; //错误提示
        public String em = ""; //错误信息
        public String ib = ""; //忽略空白
        public String si = ""; //单元格内
        public String se = ""; //单元格外
        public String ime = ""; //输入法模式
        public int sh, r, c, t, op, as_;
        public ESWebFormula fm1;
        public ESWebFormula fm2;
    }
    public class ESWebFmtCond
    {
        public String id = "";
        public String xl = ""; //单元格引用
        public List<ESWebFmtCondItem> fcs = new List<ESWebFmtCondItem>();
        public int sh, r, c;
    }
    public class ESWebFmtCondItem
    {
        public String id = "";
        public String xl = ""; //单元格引用
        public String t = ""; //类型
        public String top = ""; //操作符
        public int i, type, op, stopIfTrue;
        public ESWebFormula fm1;
        public ESWebFormula fm2;
    }
}
