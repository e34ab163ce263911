using System.Globalization;
using System.Text.RegularExpressions;
using System.Xml;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// The web book's calculator: finds the formula cells that depend on a changed cell, evaluates them (ESCal3's
    /// Calculator) into the book's cells, and evaluates conditional formats and data validation. Formulas are the
    /// book's ESWebAllFormula, one per cell keyed joinId(sh, r, c); sheets, rows and columns count from 1.
    /// </summary>
    public class ESCalculator
    {
        private List<List<List<cell>>> moCells;
        private ESFormat moFormat;
        private ESFormat moIfFormat;
        private List<sheet> m_oSheets;
        private ESWebAllFormula m_hAllFormula;
        private XlTables m_oTabs;
        private ESCal3.Calculator moCal;
        /// <summary>Conditional formats are not applied for these logins (the last constructor argument).</summary>
        private bool m_bNoFmtConditions;
        public IPushResult m_oPushResult;
        /// <summary>The workbook hides zeros (options view/window DisplayZeros is "False"): a computed 0 shows as "".</summary>
        public bool DontDisplayZeros;

        public ESCalculator(ref XmlElement tpRoot, ref List<List<List<cell>>> cells, ref ESFormat Format, ref ESFormat IfFormat,
            List<sheet> Sheets, IPushResult pr, ESWebAllFormula hAllFormula, bool 是否事件录入员)
        {
            moCells = cells;
            moFormat = Format;
            moIfFormat = IfFormat;
            m_oSheets = Sheets;
            m_oPushResult = pr;
            m_hAllFormula = hAllFormula;
            m_bNoFmtConditions = 是否事件录入员;
            var window = tpRoot == null ? null : tpRoot.SelectSingleNode("WebContent/options/view/window") as XmlElement;
            DontDisplayZeros = window != null && window.GetAttribute("DisplayZeros") == "False";
        }

        public static string joinId(int sh, int r, int c)
        {
            return string.Format("{0}-{1}-{2}", sh, r, c);
        }

        public void SetXlTables(XlTables tabs)
        {
            m_oTabs = tabs;
        }

        public bool cellHasFormula(int sh, int r, int c)
        {
            return m_hAllFormula.ContainsKey(joinId(sh, r, c));
        }

        /// <summary>Adds, transitively, every formula that reads cell (sh, r, c); a formula already added stops the walk, so cycles end.</summary>
        public void getNeedCalCellsByParam(int sh, int r, int c, ESWebAllFormula hAllFormula, ref Dictionary<string, ESWebFormula> hFormulaCells)
        {
            foreach (var f in hAllFormula.GetFsByParam(sh, r, c))
            {
                var key = joinId(f.sh, f.r, f.c);
                if (hFormulaCells.ContainsKey(key)) continue;
                hFormulaCells.Add(key, f);
                getNeedCalCellsByParam(f.sh, f.r, f.c, hAllFormula, ref hFormulaCells);
            }
        }

        /// <summary>The formulas that depend on the cells of the fields fldIds (comma-joined field ids).</summary>
        public void getNeedCalCellsByFlds(string fldIds, ESWebAllFormula hAllFormula, ref Dictionary<string, ESWebFormula> hFormulaCells)
        {
            if (m_oTabs == null || string.IsNullOrEmpty(fldIds)) return;
            foreach (var id in fldIds.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var fld = m_oTabs.GetFld(Util.IntVal(id));
                if (fld == null || fld.Rng == null) continue;
                for (var r = fld.Rng.r1; r <= fld.Rng.r2; r++)
                    for (var c = fld.Rng.c1; c <= fld.Rng.c2; c++)
                        getNeedCalCellsByParam(fld.Parent.SheetId, r, c, hAllFormula, ref hFormulaCells);
            }
        }

        /// <summary>
        /// Evaluates the formulas in order of depth (precedents first), stores each value in its cell and pushes the
        /// changed ones of visible sheets into arrResult.
        /// </summary>
        public void doCalculate(Dictionary<string, ESWebFormula> hCells, ref Dictionary<string, Dictionary<string, object>> arrResult)
        {
            foreach (var f in hCells.Values.OrderBy(f => f.deep).ToList())
            {
                string v, txt;
                int fId;
                if (!Calculate(f, out v, out txt, out fId)) continue;
                var sheet = f.sh >= 1 && f.sh <= m_oSheets.Count ? m_oSheets[f.sh - 1] : null;
                if (arrResult != null && m_oPushResult != null && (sheet == null || !sheet.isHide))
                    m_oPushResult.PushV(ref arrResult, f.sh - 1, f.r, f.c, v, txt, fId);
            }
        }

        /// <summary>Evaluates formula f into its cell; false when the cell's value and text stay as they were.</summary>
        private bool Calculate(ESWebFormula f, out string v, out string txt, out int fId)
        {
            var cur = Util.GetCell(moCells, f.sh, f.r, f.c);
            fId = cur == null ? 0 : Util.IntVal(cur.fid);
            v = EvalFormula(f, cur == null ? 0 : Util.IntVal(cur.bt));
            txt = v;
            string style = "";
            if (moFormat != null && cur != null) moFormat.getValByStyle(cur.fid ?? "", ref v, ref txt, ref style);
            if (DontDisplayZeros && Util.IsNumeric(v) && Util.ParseDftDouble(v) == 0) txt = "";
            if (cur == null || (cur.v == v && cur.txt == txt)) return false;
            cur.v = v;
            cur.txt = txt;
            return true;
        }

        /// <summary>
        /// The value of formula f: each parameter token of txt1 replaced by the values of its range (numbers as
        /// they are, negatives in brackets, dates as #date#, texts quoted), ROW()/COLUMN() by the cell's row and
        /// column, % by /100, then ESCal3's Calculator, whose text result loses its quotes.
        /// </summary>
        public string EvalFormula(ESWebFormula f, int bt)
        {
            string txt1 = f.txt1 ?? "";
            foreach (var pa in f.pas.OrderByDescending(p => (p.txt ?? "").Length))
            {
                if (pa.sh == 0 || string.IsNullOrEmpty(pa.txt)) continue;
                var vals = new List<string>();
                for (var r = pa.r1_pc; r <= Math.Max(pa.r1_pc, pa.r2_pc); r++)
                    for (var c = pa.c1_pc; c <= Math.Max(pa.c1_pc, pa.c2_pc); c++)
                    {
                        var x = Util.GetCell(moCells, pa.sh, r, c);
                        vals.Add(ParamValue(x == null ? "" : x.v ?? "", x == null ? 0 : Util.IntVal(x.bt)));
                    }
                txt1 = Regex.Replace(txt1, @"(?i)(ROW|COLUMN)\(" + Regex.Escape(pa.txt) + @"\)",
                    m => "\"" + (m.Groups[1].Value.ToUpper() == "ROW" ? pa.r1_pc : pa.c1_pc) + "\"");
                txt1 = txt1.Replace(pa.txt, string.Join(",", vals));
            }
            txt1 = Regex.Replace(txt1, @"(?i)ROW\(\)", "\"" + f.r + "\"");
            txt1 = Regex.Replace(txt1, @"(?i)COLUMN\(\)", "\"" + f.c + "\"");
            txt1 = txt1.Replace("%", "/100");
            if (moCal == null) moCal = new ESCal3.Calculator();
            string result = Convert.ToString(moCal.Calculate(txt1, bt, false), CultureInfo.InvariantCulture).Trim();
            if (result.Length >= 2 && result.StartsWith("\"") && result.EndsWith("\""))
                result = result.Substring(1, result.Length - 2).Replace("\"\"", "\"");
            if (result.StartsWith(".") && Util.IsNumeric(result)) result = "0" + result;
            return result;
        }

        private static string ParamValue(string v, int bt)
        {
            if (v.Length > 2 && v.StartsWith("(") && v.EndsWith(")")) v = v.Substring(1, v.Length - 2);
            if (Util.IsNumeric(v))
            {
                var d = Util.ParseDftDouble(v);
                return d < 0 ? "(" + d.ToString(CultureInfo.InvariantCulture) + ")" : d.ToString(CultureInfo.InvariantCulture);
            }
            if (v == "") return bt == (int)CESEnum_BaseType.esBaseTypeNum ? "0" : "";
            if (Util.IsDate(v) && v.Length >= 8) return "#" + v + "#";
            return "\"" + v.Replace("\"", "\"\"") + "\"";
        }

        /// <summary>
        /// The formula that a rule writes into cell (sh, r, c) as text ("=A1+SUM(B2:C3)"): each cell or range
        /// reference of the sheet ($ marks an absolute bound) becomes a parameter of the formula, read where it stands.
        /// </summary>
        public ESWebFormula InsertFormula(string formula, int sh, int r, int c)
        {
            if (string.IsNullOrEmpty(formula) || !formula.StartsWith("=")) return null;
            var f = new ESWebFormula { id = joinId(sh, r, c), txt = formula, sh = sh, r = r, c = c };
            var refs = new Regex(@"(?<![A-Za-z0-9_""!])(\$?)([A-Z]{1,3})(\$?)(\d+)(?::(\$?)([A-Z]{1,3})(\$?)(\d+))?(?![A-Za-z0-9_(])");
            f.txt1 = refs.Replace(formula.Substring(1), m =>
            {
                var pa = new ESWebFormulaPa { sh = sh, i = f.pas.Count + 1, id = f.id, txt = "__P" + (f.pas.Count + 1) + "__" };
                pa.c1_pa = m.Groups[1].Value + m.Groups[2].Value;
                pa.r1_pa = m.Groups[3].Value + m.Groups[4].Value;
                pa.c2_pa = m.Groups[6].Success ? m.Groups[5].Value + m.Groups[6].Value : pa.c1_pa;
                pa.r2_pa = m.Groups[8].Success ? m.Groups[7].Value + m.Groups[8].Value : pa.r1_pa;
                pa.c1_pc = ColumnNo(pa.c1_pa);
                pa.c2_pc = ColumnNo(pa.c2_pa);
                pa.r1_pc = int.Parse(pa.r1_pa.TrimStart('$'));
                pa.r2_pc = int.Parse(pa.r2_pa.TrimStart('$'));
                f.pas.Add(pa);
                return pa.txt;
            });
            // Evaluated after the formulas it reads (doCalculate orders by depth).
            foreach (var pa in f.pas)
                for (var pr = pa.r1_pc; pr <= pa.r2_pc; pr++)
                    for (var pc = pa.c1_pc; pc <= pa.c2_pc; pc++)
                    {
                        ESWebFormula read;
                        if (m_hAllFormula.TryGetValue(joinId(sh, pr, pc), out read)) f.deep = Math.Max(f.deep, read.deep + 1);
                    }
            return f;
        }

        private static int ColumnNo(string letters)
        {
            int n = 0;
            foreach (var ch in letters.TrimStart('$')) n = n * 26 + (ch - 'A' + 1);
            return n;
        }

        /// <summary>Applies the conditional formats of each cell of hCellAppFmtCondition (calFormatConditions).</summary>
        public void appFmtCondition(Dictionary<string, ESWebFmtCond> hCellAppFmtCondition, ref Dictionary<string, Dictionary<string, object>> arrResult)
        {
            foreach (var fc in hCellAppFmtCondition.Values)
                calFormatConditions(fc, ref arrResult);
        }

        /// <summary>
        /// The first condition of fc that its cell meets (type 1: the cell's value against fm1 [and fm2] by op, as
        /// the data validation compares; else fm1 true) gives the cell that condition's style (the conditional
        /// format of its id); none met, the cell's own style. The result is pushed for the cell.
        /// </summary>
        public void calFormatConditions(ESWebFmtCond fc, ref Dictionary<string, Dictionary<string, object>> arrResult)
        {
            if (m_bNoFmtConditions) return;
            var cur = Util.GetCell(moCells, fc.sh, fc.r, fc.c);
            if (cur == null) return;
            string css = cur.css ?? "";
            foreach (var item in fc.fcs)
            {
                bool met = item.type == 1
                    ? Compare(cur.v ?? "", item.op, Eval(item.fm1), Eval(item.fm2), 0)
                    : IsTrue(Eval(item.fm1));
                if (!met) continue;
                css = item.id;
                break;
            }
            string v = cur.v ?? "", txt = cur.txt ?? "", style = "";
            if (moIfFormat != null && css != (cur.css ?? "")) moIfFormat.getValByStyle(css, ref v, ref txt, ref style);
            if (arrResult != null && m_oPushResult != null)
                m_oPushResult.PushFmtCond(ref arrResult, fc.sh - 1, fc.r, fc.c, cur.v, txt, cur.src, style == "" ? css : style, Util.IntVal(cur.fid));
        }

        /// <summary>
        /// Checks the cell of dv (its value, or newVal when given) against the validation: type (t) 1 whole number,
        /// 2 decimal, 4 date, 5 time, 6 text length compared by op with fm1/fm2, 7 custom (fm1 true); blank passes
        /// when ib says so. arrResult[joinId(sh - 1, r, c)] gets re (passed), the alert style and the error texts.
        /// </summary>
        public void calDataValidation(ESWebDv dv, ref Dictionary<string, Dictionary<string, object>> arrResult, string newVal = null)
        {
            var cur = Util.GetCell(moCells, dv.sh, dv.r, dv.c);
            string v = newVal ?? (cur == null ? "" : cur.v ?? "");
            bool ok = true;
            if (!(v == "" && IsTrue(dv.ib)))
            {
                switch (dv.t)
                {
                    case 1: ok = long.TryParse(v, out _) && Compare(v, dv.op, Eval(dv.fm1), Eval(dv.fm2), 1); break;
                    case 2: ok = Util.IsNumeric(v) && Compare(v, dv.op, Eval(dv.fm1), Eval(dv.fm2), 1); break;
                    case 4:
                    case 5: ok = Util.IsDate(v) && Compare(v, dv.op, Eval(dv.fm1), Eval(dv.fm2), 3); break;
                    case 6: ok = Compare(v.Length.ToString(), dv.op, Eval(dv.fm1), Eval(dv.fm2), 1); break;
                    case 7: ok = IsTrue(Eval(dv.fm1)); break;
                }
            }
            if (arrResult == null) arrResult = new Dictionary<string, Dictionary<string, object>>();
            arrResult[joinId(dv.sh - 1, dv.r, dv.c)] = new Dictionary<string, object>
            {
                { "re", ok }, { "as", dv.as_ }, { "et", dv.et }, { "em", dv.em }, { "it", dv.it }, { "im", dv.im },
            };
        }

        private string Eval(ESWebFormula fm)
        {
            return fm == null ? "" : EvalFormula(fm, 0);
        }

        private static bool IsTrue(string s)
        {
            return s == "1" || string.Equals(s, "true", StringComparison.OrdinalIgnoreCase) || (Util.IsNumeric(s) && Util.ParseDftDouble(s) != 0);
        }

        /// <summary>
        /// left against right (and right2) by the spreadsheet's operator: 1 between, 2 not between, 3 equal,
        /// 4 not equal, 5 greater, 6 less, 7 greater or equal, 8 less or equal; compared as numbers (kind 1), dates
        /// (kind 3), or as numbers when both are numeric and else as texts (kind 0).
        /// </summary>
        private static bool Compare(string left, int op, string right, string right2, int kind)
        {
            Func<string, string, int> cmp = (a, b) =>
            {
                if (kind == 3 && Util.IsDate(a) && Util.IsDate(b)) return DateTime.Parse(a).CompareTo(DateTime.Parse(b));
                if (kind == 1 || (Util.IsNumeric(a) && Util.IsNumeric(b))) return Util.ParseDftDouble(a).CompareTo(Util.ParseDftDouble(b));
                return string.Compare(a, b, StringComparison.Ordinal);
            };
            switch (op)
            {
                case 1: return cmp(left, right) >= 0 && cmp(left, right2) <= 0;
                case 2: return cmp(left, right) < 0 || cmp(left, right2) > 0;
                case 3: return cmp(left, right) == 0;
                case 4: return cmp(left, right) != 0;
                case 5: return cmp(left, right) > 0;
                case 6: return cmp(left, right) < 0;
                case 7: return cmp(left, right) >= 0;
                case 8: return cmp(left, right) <= 0;
                default: return true;
            }
        }
    }
}
