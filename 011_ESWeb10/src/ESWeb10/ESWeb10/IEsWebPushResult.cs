/*
 * Collects per-cell updates into a dictionary keyed by sheet, row and column. Each Push method
 * goes through PushIn, which creates a cell entry once with its table id, field id and position,
 * and then adds values with Util.AppendProp. Init must be called first, because PushIn and
 * GetXlTable read both stored table sets.
 */
using System.Collections.Generic;
using EsWeb.Utility.ESWebCore;
using EsWeb;
using System.Linq.Expressions;
namespace ESWeb10.ESWeb10
{
    public class IEsWebPushResult : IPushResult
    {
        private ESMbTables20 m_oMbTables20;
        private XlTables m_oXlTables;

        public void Init(ESMbTables20 mbTables20, XlTables xlTables)
        {
            m_oMbTables20 = mbTables20;
            m_oXlTables = xlTables;
        }

        /// <summary>
        /// 指定资料单元格
        /// </summary>
        /// <param name="h"></param>
        /// <param name="fId"></param>
        private Dictionary<string, object> PushIn(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, int fId)
        {
            // The key joins sheet, row and column with dashes: sheet 3, row 12, column 4 gives
            // "3-12-4". An existing entry is returned as it is, so later pushes to the same cell
            // add to the first entry, whatever fId they pass.
            var key = joinId(sh, r, c);
            if (h.ContainsKey(key))
                return h[key];

            int rttId = 0;
            // When the field is unknown, no entry is created and null is returned. Each caller
            // checks for null and then does nothing.
            if (!m_oMbTables20.ExistsFld(fId, ref rttId))
                return null;

            var cellInfo = new Dictionary<string, object>();
            h.Add(key, cellInfo);

            cellInfo.Add("t", rttId);
            cellInfo.Add("f", fId);

            // 取出该行列表的元数据
            var page = GetXlTable(rttId, fId);
            int pos = 0;
            // pos is the offset inside the table: for a vertical table, row 12 with Rng.r1 10
            // gives 2. Other styles, and a table with no sheet, stay at 0.
            if (page?.Style == CESEnum_TabStyle.byCol)
                pos = r - page.Rng.r1;
            else if (page?.Style == CESEnum_TabStyle.byRow)
                pos = c - page.Rng.c1;
            cellInfo.Add("pos", pos);

            return cellInfo;
        }
        private string joinId(int sh, long r, long c)
        {
            return sh + "-" + r + "-" + c;
        }
        /// <summary>
        /// Adds css, v and txt for the cell, and src only when it is not empty.
        /// </summary>
        public void PushFmtCond(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, string v, string txt, string src, string xlcss, int fId)
        {
            var cellInfo = PushIn(ref h, sh, r, c, fId);
            if (cellInfo == null)
                return;

            Util.AppendProp(cellInfo, "css", xlcss);
            Util.AppendProp(cellInfo, "v", v);
            Util.AppendProp(cellInfo, "txt", txt);

            if (!string.IsNullOrEmpty(src))
                Util.AppendProp(cellInfo, "src", src);
        }

        /// <summary>
        /// Adds only v and txt; nothing happens when PushIn returns null.
        /// </summary>
        public void PushV(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, string v, string txt, int fId, int trigger = 0)
        {
            Dictionary<string, object> cellInfo = PushIn(ref h, sh, r, c, fId);
            if (cellInfo != null)
            {
                Util.AppendProp(cellInfo, "v", v);
                Util.AppendProp(cellInfo, "txt", txt);
            }
        }

        /// <summary>
        /// v always goes in, and auto only when it is not empty. The remaining keys depend on
        /// createdropdown.
        /// </summary>
        public void PushCell(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, int bt, int fId, string v, string txt, bool createdropdown, string s, string sn, int mia, string src, string auto = "", bool appendUpdStack = false)
        {
            var cellInfo = PushIn(ref h, sh, r, c, fId);
            if (cellInfo == null)
                return;

            Util.AppendProp(cellInfo, "v", v);
            if (!string.IsNullOrEmpty(auto))
            {
                Util.AppendProp(cellInfo, "auto", auto);
            }

            // For a dropdown, txt, s, sn and mia are all added. Otherwise s is added only when its
            // length is above 0, sn and mia are not added, and src is added only when not empty.
            if (createdropdown)
            {
                Util.AppendProp(cellInfo, "txt", txt);
                Util.AppendProp(cellInfo, "s", s);
                Util.AppendProp(cellInfo, "sn", sn);
                Util.AppendProp(cellInfo, "mia", mia);
            }
            else
            {
                if (s.Length > 0)
                    Util.AppendProp(cellInfo, "s", s);
                Util.AppendProp(cellInfo, "txt", txt);

                if (!string.IsNullOrEmpty(src))
                    Util.AppendProp(cellInfo, "src", src);
            }
        }

        /// <summary>
        /// First tries the plain local name of rttId. Failing that, and only for a table whose
        /// stored style is cross, it takes the style of the first table containing fId. It then
        /// looks up the name with suffix _1 for byCol, _2 for byRow or _0 for cross. With no
        /// matching field the suffix stays empty. A missing or non-cross table returns null.
        /// </summary>
        XlTable GetXlTable(int rttId, int fId)
        {
            XlTable page = null;
            if ((page = m_oXlTables.GetByName(XlTable.MakeLocalName(rttId))) != null)
                return page;

            var suffix = "";
            var style = CESEnum_TabStyle.unknown;
            var tab = m_oMbTables20.FindByKey(rttId);
            if (tab != null)
            {
                if (tab.Style == (int)CESEnum_TabStyle.cross)
                {
                    XlTable pvt = m_oXlTables.Tables.Find(t => t.Flds.Exists(f => f.fldId == fId));
                    if (pvt != null)
                        style = pvt.Style;
                    switch (style)
                    {
                        case CESEnum_TabStyle.byCol:
                            suffix = "_1"; break;
                        case CESEnum_TabStyle.byRow:
                            suffix = "_2"; break;
                        case CESEnum_TabStyle.cross:
                            suffix = "_0"; break;
                    }
                    page = m_oXlTables.GetByName(XlTable.MakeLocalName(rttId) + suffix);
                }
            }
            return page;
        }
    }
}
