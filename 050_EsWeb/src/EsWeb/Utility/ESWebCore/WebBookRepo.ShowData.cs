using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;
using System.Drawing;
using System.Linq;
using CLDBCommon;
using EsWeb.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Util = EsWeb.Models.Util;
namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo:ESBaseObj
    {
        #region Events

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 原来在open case时执行的回调函数，把这个回调放到客户端调用。
        /// </summary>
        private void InsRCOnOpenCase_()
        {
            cESParams ps = new cESParams();
            ps.SetText(0, "kk", thisBook.kk);
            int num;
            for (int i = 0; i < m_oTabs.Count; i++)
            {
                XlTable t = m_oTabs.Item(i);
                if (t.Style == CESEnum_TabStyle.vsRow || t.Style == CESEnum_TabStyle.vsCol)
                {
                    string s = "select count(*) as num from " + t.LocalName + " where kk=? ";
                    using (var rs0 = m_oLocalDba.ExecQuery(s, ps))
                    {
                        num = Convert.ToInt32(rs0.get_fields(0));
                    }
                    // Only a surplus of saved records grows the form; e.g. 5 records in a table
                    // laid out for 3 adds 2. Fewer records leave the form unchanged.
                    int e = num - t.RecNum;
                    if (e > 0)// 添加行或列
                    {
                        int r_c = t.Style == CESEnum_TabStyle.vsRow ? t.Rng.r2 : t.Rng.c2;
                        // Only when the table already holds more than two records is the anchor
                        // moved back one from the last row or column.
                        if (1 < t.RecNum && t.RecNum > 2)
                        {
                            r_c--;
                        }
                        var xt = moTsNode.SelectSingleNode("t[@i='" + t.TabId + "']") as XmlElement;
                        ExpandForm(t.Style == CESEnum_TabStyle.vsRow ? "r" : "c", e, r_c, xt, true);
                    }
                }
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 返回从数据库取出数据的接口
        /// </summary>
        /// <param name="flds">要取出的字段，逗号分隔，要带rn,cn字段。默认是全部字段</param>
        /// <param name="minCn">针对vs3，要取出的列的范围最小值</param>
        /// <param name="maxCn">针对vs3，要取出的列的范围最大值</param>
        /// <param name="orderBy">数据排序，默认是按行号或者列号升序</param>
        internal IESRecordset showData_getRs(ref XlTable t, string flds, bool withmark, bool getRn, ref int minCn, ref int maxCn, string orderBy)
        {
            cESParams ps = new cESParams();
            ps.SetText(0, "kk", thisBook.kk);
            if (withmark)
            {
                ps.SetInt(1, "mark", 1);
            }
            int fldNum = t.FieldNum;
            string fldsList = "";
            if (flds.Length == 0)
            {
                fldsList = t.FldsList;
            }
            else
            {
                fldsList = flds;
            }
            string thirdParam = "";
            // When getRn is set, rn (and cn for vsCol3) are put first so callers can read
            // positions from columns 0 and 1.
            if (t.Style != CESEnum_TabStyle.vsCol3)
            {
                if (getRn)
                {
                    fldsList = "rn," + fldsList;
                }
                thirdParam = "rn";
            }
            else
            {
                if (getRn)
                {
                    fldsList = "rn,cn," + fldsList;
                }
                thirdParam = "rn,cn";
            }
            // A caller-supplied order replaces the default sort by rn, or by rn and cn.
            if (orderBy.Length > 0)
            {
                thirdParam = orderBy;
            }
            var rs = m_oLocalDba.SelectTable(t.LocalName, fldsList, ps, thirdParam);

            // Column bounds are fetched only for vsCol3 with record numbers requested and at least
            // one record, using the same mark filter as the main query.
            if (getRn && t.Style == CESEnum_TabStyle.vsCol3 && !rs.eof)
            {
                string s = "select min(cn) as c1,max(cn) as c2 from " + t.LocalName + " where kk=? ";
                if (withmark)
                {
                    s += " and mark=? ";
                }

                using (var rs0 = m_oLocalDba.ExecQuery(s, ps))
                {
                    if (rs0.eof)
                    {
                        // With no bounds row, null is returned instead of the recordset.
                        return null;
                    }
                    minCn = Convert.ToInt32(rs0.get_fields(0, 0));
                    maxCn = Convert.ToInt32(rs0.get_fields(1, 0));
                }
            }

            return rs;
        }
#endif


#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 以某个字段作为起点，返回一个区域
        /// </summary>
        private XlRng GetXlRngOnFld_(ref XlField f, CESEnum_TabStyle style, int RnNum = 0, int startRn = 1, int CnNum = 0, int startCn = 1)
        {
            XlRng res = new XlRng();
            int r1, r2, c1, c2;
            if (style == CESEnum_TabStyle.vsRow)
            {
                // vsRow shifts rows by startRn and spans RnNum rows; vsCol uses the same two
                // arguments for columns; other styles shift both. A count of 0 gives an end one
                // before the start.
                r1 = f.Rng.r1 + startRn - 1; r2 = r1 + RnNum - 1;
                c1 = f.Rng.c1; c2 = f.Rng.c2;
            }
            else if (style == CESEnum_TabStyle.vsCol)
            {
                c1 = f.Rng.c1 + startRn - 1; c2 = c1 + RnNum - 1;
                r1 = f.Rng.r1; r2 = f.Rng.r2;
            }
            else
            {
                r1 = f.Rng.r1 + startRn - 1; r2 = r1 + RnNum - 1;
                c1 = f.Rng.c1 + startCn - 1; c2 = c1 + CnNum - 1;
            }

            res.SetRng(r1, c1, r2, c2, f.sheetId);
            return res;

        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 把取出的数据依次填入表格，返回数据行数
        /// </summary>
        /// <param name="delBlankRows">   是否要删除空白行。由于vs2的表格，一般会自动创建3行，但实际数据如果不够3行的话，默认的空白行会被删掉。
        ///                          而3行的时候，如果实际数据只有1行，则刷新时要自动再创建两行才行 </param> 
        /// <param name="appendUpdStack">//是否自动将改变加入到操作栈，false是加载初始数据，true是行的更改所引起的变化</param> 
        public int showData_n_(XlTable t, bool CallOnOpenCase = false, string flds = "", string formulaFlds = "", int startRn = 1,
                        string lockFlds = "", string orderBy = "", bool delBlankRows = false, bool isNullLock = false, bool isUnLock = false,
                        bool appendUpdStack = false)
        {
            int i = 0, fieldnum = 0;
            XlField f;
            string fnm = "";

            int fy;
            XlRng rng, rng1;
            CESEnum_TabStyle style;
            //先取回来数据
            int minCn = 0, maxCn = 0, sheetIdx = 0;
            int rowNum;
            using (var rs = showData_getRs(ref t, flds, false, false, ref minCn, ref maxCn, orderBy))
            {
                if (rs.eof)
                {
                    return 0;
                }
                rowNum = rs.rowCount;
                fieldnum = rs.fieldCount;
                style = t.Style;

                // MaxRn only grows here. For example, startRn 3 with 4 records raises it to at
                // least 6.
                if (t.MaxRn < (startRn + rowNum - 1))
                {
                    t.MaxRn = startRn + rowNum - 1;
                }

                // Merged cells are split before filling so each record's cell can take its own
                // value; they are merged again after filling, from the new values.
                if (thisBook.Visible)
                {
                    for (i = 0; i < fieldnum; i++)
                    {
                        fnm = rs.get_fieldName(i);
                        f = t.Fld(fnm);
                        if (f != null)
                        {
                            if (f.IsMerge)
                            {
                                rng = f.Rng;
                                xl_UnMerge(rng, style);
                            }
                        }
                    }
                }

                int xld;
                // Example: startRn 1, rowNum 5, RecNum 3 gives 2 rows to add. startRn 1, rowNum 1,
                // RecNum 3 gives -2.
                int NumDelta = startRn + rowNum - 1 - t.RecNum; // 说明要增加或者减少{NumDelta}行，如果是负数表示减少{NumDelta}行
                // Extra slots are added whenever data overflows. Surplus slots are removed only
                // when delBlankRows is set. Deletion starts at the first field's last row or
                // column plus NumDelta plus 1, so an end of 10 with NumDelta -2 removes 9 and 10.
                if (NumDelta > 0)
                {
                    xld = 0;
                    xld = style == CESEnum_TabStyle.vsRow ? t.Rng.r2 : t.Rng.c2;

                    // The insertion anchor moves back one from the table's end only when filling
                    // starts inside a table that already holds more than two records.
                    if (startRn < t.RecNum && t.RecNum > 2)
                    {
                        xld--;
                    }
                    var xt = moTsNode.SelectSingleNode("t[@i='" + t.TabId + "']") as XmlElement;
                    ExpandForm(style == CESEnum_TabStyle.vsRow ? "r" : "c", NumDelta, xld, xt, true, false, true);
                }
                else if (delBlankRows && NumDelta < 0)
                {
                    //减少行，先把超出的行删掉
                    DelRC(style == CESEnum_TabStyle.vsRow ? "r" : "c", NumDelta * -1, (t.Style == CESEnum_TabStyle.vsRow ? t.Fld(0).Rng.r2 : t.Fld(0).Rng.c2) + NumDelta + 1, t.Fld(0).fldId);
                }

                // The array is indexed field first, then record: GetValue(i, fy) is field i of
                // record fy.
                var oDs = rs.GetRows(0) as Array;

                bool hasFm, bLocked;
                bool noNeedHilight, hasContentCell = false;
                string cVal = "";
                string sCellType;
                int r1 = 0, c1 = 0, r2 = 0, c2 = 0;
                sheetIdx = t.SheetId - 1;
                var oSheet = m_oXlBookData.cells[sheetIdx];

                Dictionary<string, string> hInsertFlds = new Dictionary<string, string>();
                for (i = 0; i < fieldnum; i++)
                {
                    // The fill loop matches the system field name case-insensitively, while the
                    // unmerge and remerge loops look fields up by the raw column name.
                    fnm = SqlHelper.GetSysFldNameIgnoreCase(rs.get_fieldName(i));
                    f = t.Fld(fnm); 
                    if (f != null)
                    {
                        hasFm = Util.ItemExists(formulaFlds, (fnm), ",");

                        sCellType = f.BaseType;
                        if (lockFlds.Length > 0)
                        {
                            bLocked = Pubfunc.f_itemExists((fnm), lockFlds, ",");
                        }
                        else
                        {
                            bLocked = false;
                        }
                        // A field left out of lockFlds during an unlock needs no highlight. This
                        // is decided before the Submit override below, so that override does not
                        // affect it.
                        noNeedHilight = (isUnLock && !bLocked); //本来是锁定的行，取消锁定了，就不用了
                        // In a Submit login, every field whose LocType is not lcBoth is locked,
                        // whatever lockFlds says.
                        if (f.LocType != qdbAdo.LocTypeEnum.lcBoth && m_conn.loginInfo.loginType == CESEnum_LoginType.Submit)
                        {
                            bLocked = true;
                        }

                        // Example: a vsRow field at row 5, startRn 2 and 3 records gives rows 6 to
                        // 8 in the field's own columns.
                        rng = GetXlRngOnFld_(ref f, style, rowNum, startRn, 0, 1);

                        fy = -1;
                        rng.GetRngInfo(ref r1, ref c1, ref r2, ref c2, ref sheetIdx);

                        if (t.Style == CESEnum_TabStyle.vsRow)
                        {
                            for (int x = r1, y = c1; x <= r2; x++)
                            {
                                fy++;
                                if (rs.get_fieldType(i) == ESDataTypes.adDate)
                                {
                                    var val = oDs.GetValue(i, fy);
                                    // Dates always reach the grid as yyyy/MM/dd HH:mm:ss, so
                                    // values not already DateTime are parsed from text first, then
                                    // read again through Util.getVal.
                                    if (val != null && val.GetType() != typeof (DateTime))
                                    {
                                        if (DateTime.TryParse(val.ToString(), out var _time))
                                            val = _time;
                                        else
                                            val = Util.getVal(rs, fy, i);
                                    }
                                    cVal = val == null ? "" : ((DateTime) val).ToString("yyyy/MM/dd HH:mm:ss");
                                }
                                else
                                    cVal = ConvertHelper.ToString(oDs.GetValue(i, fy));

                                var cell = Util.GetCell(oSheet, x, y);
                                if (hasFm && !string.IsNullOrEmpty(cVal))
                                {
                                    // Key is "sheet-row-column" with the 1-based sheet id;
                                    // InsertFormula splits it on '-'. The first value seen for a
                                    // cell wins.
                                    if (!hInsertFlds.ContainsKey($"{t.SheetId}-{x}-{y}"))
                                        hInsertFlds.Add($"{t.SheetId}-{x}-{y}", cVal);
                                }

                                // Only cells not covered by a merge get a value and lock; covered
                                // cells are left as they are.
                                if (string.IsNullOrWhiteSpace(cell.mergedR) && string.IsNullOrWhiteSpace(cell.mergedC)) // 不能因为合并而锁定隐藏
                                {
                                    ProcOneCell_(ref hasContentCell, cell, cVal, f, CallOnOpenCase, sheetIdx, x, y, bLocked,
                                        false, "", 0,
                                        false, false, false, true, noNeedHilight, appendUpdStack, false);
                                }
                            }
                        }
                        else
                        {
                            for (int x = r1, y = c1; y <= c2; y++)
                            {
                                fy++;
                                if (rs.get_fieldType(i) == ESDataTypes.adDate)
                                {
                                    var val = oDs.GetValue(i, fy);
                                    if (val != null && val.GetType() != typeof (DateTime))
                                    {
                                        if (DateTime.TryParse(val.ToString(), out var _time))
                                            val = _time;
                                        else
                                            val = Util.getVal(rs, fy, i);
                                    }
                                    cVal = val == null ? "" : ((DateTime) val).ToString("yyyy/MM/dd HH:mm:ss");
                                }
                                else
                                    cVal = ConvertHelper.ToString(oDs.GetValue(i, fy));

                                var cell = Util.GetCell(oSheet, x, y);
                                if (hasFm && !string.IsNullOrEmpty(cVal))
                                {
                                    if (!hInsertFlds.ContainsKey($"{t.SheetId}-{x}-{y}"))
                                        hInsertFlds.Add($"{t.SheetId}-{x}-{y}", cVal);
                                }

                                if (string.IsNullOrWhiteSpace(cell.mergedR) && string.IsNullOrWhiteSpace(cell.mergedC)) // 不能因为合并而锁定隐藏
                                {
                                    ProcOneCell_(ref hasContentCell, cell, cVal, f, CallOnOpenCase, sheetIdx, x, y, bLocked,
                                        false, "", 0,
                                        false, false, false, true, noNeedHilight, appendUpdStack, false);
                                }
                            }
                        }
                    }
                }
                // Formulas are registered only after every value is placed, then dependent cells
                // and formula depth are recomputed once for the whole batch.
                if (hInsertFlds.Count > 0)
                {
                    InsertFormula(hInsertFlds);//获取任务栏需要插入的公式
                    getAutoChgByFormulors(true);
                    m_oWebContentHelper.UpdFsDeepth(thisBook.kk, m_hAllFormula);
                }

                string[] fldsA = t.FldsList.Split(',');
                if (thisBook.Visible)
                {
                    int ei;
                    for (i = 0; i < fieldnum; i++)
                    {
                        rng = null;
                        XlField fMergeDepend = null;
                        bool hasMergeDepend = false;
                        XlField f1 = null;
                        fnm = rs.get_fieldName(i);
                        f = t.Fld(fnm);
                        if (f != null)
                        {
                            if (f.IsMerge)
                            {
                                // 0 means no dependency; other fields are found by the name "F"
                                // plus the number.
                                ei = f.MergeDependFld;
                                if (ei != 0)
                                    fMergeDepend = t.Fld("F" + ei);
                                if (fMergeDepend != null)
                                {
                                    hasMergeDepend = true;
                                    rng = GetXlRngOnFld_(ref fMergeDepend, t.Style, rowNum, startRn, 0, 1);
                                }
                                rng1 = f.Rng;
                                xl_setMerge(rng1, style, hasMergeDepend, rng);
                            }

                            // Any field that depends on this one for merging is split and merged
                            // again, against this field's range.
                            foreach (var fields in fldsA)
                            {
                                f1 = t.Fld(fields);
                                if (f1.MergeDependFld == f.fldId)
                                {
                                    rng = f1.Rng;
                                    xl_UnMerge(rng, style);
                                    xl_setMerge(f1.Rng, style, true, f.Rng);
                                }
                            }
                        }
                    }
                }
            }

            return rowNum;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void xl_UnMerge(XlRng xlRng, CESEnum_TabStyle flag)
        {
            //数据追加、修改、删除的保留行的合并是保留的
            if (m_conn.loginInfo.loginType == CESEnum_LoginType.Insert || m_conn.loginInfo.loginType == CESEnum_LoginType.Approve ||
                m_conn.loginInfo.loginType == CESEnum_LoginType.BasiceScore || m_conn.loginInfo.loginType == CESEnum_LoginType.SaveAs ||
                m_conn.loginInfo.loginType == CESEnum_LoginType.ViewFile ||
                m_conn.loginInfo.loginType == CESEnum_LoginType.View2 || m_conn.loginInfo.loginType == CESEnum_LoginType.ReadOnly)
            {
                return;
            }
            int jt;
            cell chgCell;
            int oRow, oCol;
            // XlRng sheet ids are 1-based; the cell array is 0-based.
            int xdd1 = xlRng.sheetIdx - 1;
            var oSheet = m_oXlBookData.cells[xdd1];

            int r1 = 0, c1 = 0, r2 = 0, c2 = 0, sheetIdx = xdd1;
            xlRng.GetRngInfo(ref r1, ref c1, ref r2, ref c2, ref sheetIdx);
            if (flag == CESEnum_TabStyle.vsRow)
            {
                jt = r1;
                // Only the range's first column is checked. A cell with a span is split and the
                // walk jumps past it: at row 5 with rowSpan 3, the next row checked is 8.
                for (oRow = r1; oRow <= r2;)
                {
                    // The walk stops at the end of the grid even if the range goes further.
                    if (oRow >= oSheet.Count)
                    {
                        break;
                    }
                    chgCell = Util.GetCell(oSheet, oRow, c1);
                    if (!string.IsNullOrEmpty(chgCell.rowSpan))
                    {
                        jt = oRow + Convert.ToInt32(chgCell.rowSpan) - 1;
                        xl_UnMerge_Cell(ref chgCell, flag, sheetIdx, oRow, c1, ref oSheet);
                        //考虑合并单元格
                        oRow = jt + 1; //可能有其他合并单元格
                    }
                    else
                        oRow = oRow + 1;
                }
                // A merge that ran past the range widens the range's end, so later code sees every
                // split row.
                if (jt > r2)
                {
                    xlRng.r2 = jt;
                }
            }
            else if (flag == CESEnum_TabStyle.vsCol)
            {
                jt = c1;
                for (oCol = c1; oCol <= c2;)
                {
                    if (oCol >= oSheet[r1].Count)
                    {
                        break;
                    }
                    chgCell = Util.GetCell(oSheet, r1, oCol);
                    if (!string.IsNullOrEmpty(chgCell.colSpan))
                    {
                        jt = oCol + Convert.ToInt32(chgCell.colSpan) - 1;
                        xl_UnMerge_Cell(ref chgCell, flag, sheetIdx, r1, oCol, ref oSheet);
                        //考虑合并单元格
                        oCol = jt + 1; //可能有其他合并单元格
                    }
                    else
                        oCol = oCol + 1;
                }
                if (jt > c2)
                {
                    xlRng.c2 = jt;
                }
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Returns the entry for the cell, creating it with sheet, row and column on first use, so
        /// repeated calls for one cell fill the same dictionary.
        /// </summary>
        public static Dictionary<string, object> PushIn(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c)
        {
            var s = ESCalculator.joinId(sh, r, c);
            Dictionary<string, object> item = null;

            if (h.ContainsKey(s))
            {
                item = h[s];
            }
            else
            {
                item = new Dictionary<string, object>();
                item.Add("t", sh);
                item.Add("r", r);
                item.Add("c", c);
                h.Add(s, item);
            }

            return item;
        }
#endif


#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Deep copy by a Json.NET round trip. Only members Json.NET serializes are copied, and the
        /// copy shares no references with the source. Null gives null.
        /// </summary>
        public object CloneObject(object obj, int copynum = 1)
        {
            if (obj == null)
            {
                return null;
            }
            string json = JsonConvert.SerializeObject(obj);
            object clone = JsonConvert.DeserializeObject(json, obj.GetType());
            return clone;
        }
#endif


#if false // copy: the built one stands in 011_ESWeb10
        public void PushMerge(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, string v,
            string txt, string s = "", int rowSpan = -1, int colSpan = -1, string css = "", string mergedR = "", string mergedC = "")
        {
            var dic = PushIn(ref h, sh, r, c);
            // A span of one cell is recorded as 0, and a negative span leaves the key out. For
            // example, rowSpan 1 writes 0 and rowSpan -1 writes nothing.
            if (rowSpan == 1)
            {
                rowSpan = 0;
            }
            if (colSpan == 1)
            {
                colSpan = 0;
            }
            Util.AppendProp(dic, "v", v);
            Util.AppendProp(dic, "txt", txt);
            if (s.Length > 0)
            {
                Util.AppendProp(dic, "s", s);
            }
            if (rowSpan >= 0)
            {
                Util.AppendProp(dic, "rowSpan", rowSpan);
            }
            if (colSpan >= 0)
            {
                Util.AppendProp(dic, "colSpan", colSpan);
            }
            if (css.Length > 0)
            {
                Util.AppendProp(dic, "xl", css);
            }
            if (!string.IsNullOrEmpty(mergedR))
            {
                Util.AppendProp(dic, "mergedR", mergedR);
            }
            if (!string.IsNullOrEmpty(mergedC))
            {
                Util.AppendProp(dic, "mergedC", mergedC);
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 针对vs1表取消合并单元格,需返回合并前表，即拆分前的表，sheetIdx
        /// </summary>
        private void xl_UnMerge_Cell(ref cell oCellTopLeft, CESEnum_TabStyle flag, int sh, int r1, int c1, ref List<List<cell>> arrTab)
        {
            int it, jt;
            cell bigCell;
            int rowSpan = Util.IntVal(oCellTopLeft.rowSpan, 1);
            int colSpan = Util.IntVal(oCellTopLeft.colSpan, 1);
            // The span is cleared on the top-left cell before it is cloned below, so the copies
            // placed into the split cells do not inherit the old span.
            if (flag == CESEnum_TabStyle.vsRow)
            {
                oCellTopLeft.rowSpan = "";
            }
            else
            {
                oCellTopLeft.colSpan = "";
            }
            var tmpV = oCellTopLeft.v;
            var tmpTxt = oCellTopLeft.txt;
            var tmpStyle = oCellTopLeft.s;
            var css = oCellTopLeft.css;

            // The top-left cell is recorded with span 0 in the split direction. When mhResult is
            // null the split changes only the grid and nothing is recorded.
            if (mhResult != null)
            {
                PushMerge(ref mhResult, sh, r1, c1, tmpV, tmpTxt, "",
                    flag == CESEnum_TabStyle.vsRow ? 0 : -1,
                    flag == CESEnum_TabStyle.vsCol ? 0 : -1);
            }

            // For vsRow the first row is skipped and every covered row is visited; for vsCol the
            // first column is skipped. Only cells in the leading column (vsRow) or leading row
            // (vsCol) receive a copy of the top-left cell; the others only lose their span
            // markers.
            for (it = flag == CESEnum_TabStyle.vsRow ? 1 : 0; it < rowSpan; it++)
            {
                for (jt = flag == CESEnum_TabStyle.vsCol ? 1 : 0; jt < colSpan; jt++)
                {
                    bigCell = Util.GetCell(arrTab, r1 + it, c1 + jt);
                    if (it == 0 && jt == 0)
                    {
                        //默认第一个，不作操作，避免改变左上角第一个cell的样式
                    }
                    else if ((jt == 0 && flag == CESEnum_TabStyle.vsRow) || (it == 0 && flag == CESEnum_TabStyle.vsCol))
                    {
                        cell newObj = (cell) CloneObject(oCellTopLeft);
                        Util.SetCell(arrTab, r1 + it, c1 + jt, newObj);
                        // The copy keeps the span in the other direction. For example, a merge
                        // three rows high and two columns wide, split by rows, leaves three cells
                        // that are each still recorded as two columns wide.
                        if (mhResult != null)
                            PushMerge(ref mhResult, sh, r1 + it, c1 + jt, tmpV, tmpTxt, tmpStyle,
                                flag == CESEnum_TabStyle.vsCol ? rowSpan : -1,
                                flag == CESEnum_TabStyle.vsRow ? colSpan : -1,
                                css
                            );
                    }

                    if (flag == CESEnum_TabStyle.vsRow)
                    {
                        bigCell.rowSpan = "";
                        bigCell.mergedR = ""; 
                    }
                    else
                    {
                        bigCell.colSpan = "";
                        bigCell.mergedC = "";
                    }
                }
            }
        }
#endif


#if false // copy: the built one stands in 011_ESWeb10
        public void xl_setMerge(XlRng xlRng, CESEnum_TabStyle flag, bool hasMergeDepend = false, XlRng xlRngMerge = null)
        {
            if (m_conn.loginInfo.loginType == CESEnum_LoginType.Insert || m_conn.loginInfo.loginType == CESEnum_LoginType.Approve ||
                m_conn.loginInfo.loginType == CESEnum_LoginType.BasiceScore || m_conn.loginInfo.loginType == CESEnum_LoginType.SaveAs ||
                m_conn.loginInfo.loginType == CESEnum_LoginType.ViewFile ||
                m_conn.loginInfo.loginType == CESEnum_LoginType.View2 || m_conn.loginInfo.loginType == CESEnum_LoginType.ReadOnly)
            {
                return;
            }
            string oldVal = "", val = "";
            int xdd1 = xlRng.sheetIdx - 1;
            var oSheet = m_oXlBookData.cells[xdd1];
            int r1 = 0, c1 = 0, r2 = 0, c2 = 0, sheetIdx = xdd1;
            xlRng.GetRngInfo(ref r1, ref c1, ref r2, ref c2, ref sheetIdx);
            int chgCellRow;
            int startMergedR = 0, endMergedR;
            int startMergedC = 0, endMergedC;

            string oldVal2 = "", val2 = "";
            int fr1, fl1;
            int fr2 = 0, fl2 = 0, fd1 = 0, fd2 = 0, fu2 = 0;
            if (xlRngMerge != null)
                xlRngMerge.GetRngInfo(ref fu2, ref fr2, ref fd2, ref fl2, ref sheetIdx);

            if (flag == CESEnum_TabStyle.vsRow)
            {
                oldVal = "";
                oldVal2 = "";
                startMergedR = r1;
                endMergedR = r1;
                for (chgCellRow = r1; chgCellRow <= r2; chgCellRow++)
                {
                    if (chgCellRow >= oSheet.Count)
                    {
                        break;
                    }

                    var chgCell = Util.GetCell(oSheet, chgCellRow, c1);

                    // A cell already covered by a merge (mergedR set) keeps the previous val, so
                    // it counts as part of the run above it.
                    fl1 = string.IsNullOrEmpty(chgCell.mergedR) ? -1 : Convert.ToInt32(chgCell.mergedR);
                    if (fl1 < 0)
                    {
                        val = chgCell.v;
                    }

                    if (hasMergeDepend)
                    {
                        var chgCell2 = Util.GetCell(oSheet, chgCellRow, fr2);
                        fd2 = string.IsNullOrEmpty(chgCell2.mergedR) ? -1 : Convert.ToInt32(chgCell2.mergedR);
                        if (fd2 < 0)
                        {
                            val2 = chgCell2.v;
                        }
                    }

                    // Consecutive equal values extend the current run. With a merge dependency,
                    // the dependency column must also repeat, so a run never crosses a change in
                    // the field it depends on. For example, values A,A,B with dependency X,Y,Y
                    // give no merge at all.
                    if (val == oldVal)
                    {
                        if (!hasMergeDepend || (hasMergeDepend && val2 == oldVal2))
                        {
                            endMergedR = chgCellRow;
                            continue;
                        }
                    }

                    // The previous run is merged only when it spans more than one row and its
                    // value is non-empty. oldVal starts as "", so leading blank cells are never
                    // merged.
                    if (endMergedR > startMergedR && oldVal != null && oldVal.Length > 0)
                    {
                        //合并这些Cell
                        setMergeCell(sheetIdx, startMergedR, c1, endMergedR, c2);
                    }

                    oldVal = val;
                    oldVal2 = val2;
                    startMergedR = chgCellRow;
                    endMergedR = chgCellRow;
                }

                // The loop merges only when the value changes, so the run still open at the end is
                // closed here.
                if (endMergedR > startMergedR && !string.IsNullOrEmpty(val))
                {
                    setMergeCell(sheetIdx, startMergedR, c1, endMergedR, c2);
                }
            }
            else if (flag == CESEnum_TabStyle.vsCol)
            {
                oldVal = "";
                oldVal2 = "";
                int cloumn;
                startMergedC = c1;
                endMergedC = c1;
                for (cloumn = c1; cloumn <= c2; cloumn++)
                {
                    //防止数据临界区溢出异常
                    if (cloumn>=oSheet[r1].Count)
                    {
                        break;
                    }
                    var chgCell = Util.GetCell(oSheet, r1, cloumn);

                    fr1 = string.IsNullOrEmpty(chgCell.mergedC) ? -1 : Convert.ToInt32(chgCell.mergedC);
                    if (fr1 < 0)
                    {
                        val = chgCell.v;
                    }

                    if (hasMergeDepend)
                    {
                        var chgCell2 = Util.GetCell(oSheet, fu2, cloumn);
                        fd1 = string.IsNullOrEmpty(chgCell2.mergedC) ? -1 : Convert.ToInt32(chgCell2.mergedC);
                        if (fd1 < 0)
                        {
                            val2 = chgCell2.v;
                        }
                    }

                    if (string.Compare(val, oldVal) == 0)
                    {
                        if (!hasMergeDepend || (hasMergeDepend && string.Compare(val2, oldVal2) == 0))
                        {
                            //如果此列的种类合并的单元格值与上一列的相同，则两列的合并区进行合并
                            endMergedC = cloumn;
                            continue;
                        }
                    }

                    //当该单元格右边的列值与该列不一样时，如果相邻的几列相同时就要合并单元格
                    if (endMergedC > startMergedC && oldVal != null && oldVal.Length > 0)
                    {
                        setMergeCell(sheetIdx, r1, startMergedC, r2, endMergedC);
                    }

                    oldVal = val;
                    oldVal2 = val2;
                    startMergedC = cloumn;
                    endMergedC = cloumn;
                }
                //到最右端时，进行对最后相同等列进行合并
                if (endMergedC > startMergedC && !string.IsNullOrEmpty(val))
                {
                    setMergeCell(sheetIdx, r1, startMergedC, r2, endMergedC);
                }
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 按数据中的行号（及列号）定位单元格显示数据，并插入公式
        /// </summary>
        public void showData_match(XlTable t, bool CallOnOpenCase = false, string flds = "", bool withmark = false,
            string formulaFlds = "", string lockFlds = "", bool isCleared = false, bool isNullLock = false,
            bool isUnLock = false, bool appendUpdStack = false)
        {
            int minCn = 0, maxCn = 0;
            int sn, xsr;
            string cVal = "";
            string fnm;
            using (var rs = showData_getRs(ref t, flds, withmark, true, ref minCn, ref maxCn, ""))//先取数
            {
                if (rs.eof)
                {
                    return;
                }

                // Record columns begin with rn, plus cn for vsCol3; value fields start after them.
                int dr = t.Style == CESEnum_TabStyle.vsCol3 ? 2 : 1;
                Array oDs = rs.GetRows(0) as Array;
                XlRng rng;
                CESEnum_TabStyle style = t.Style;

                int i;

                int oldRn, rRn, IRn, oldCn = 0, ICn, nulLen, rNum;

                rNum = rs.rowCount;
                oldRn = Convert.ToInt32(oDs.GetValue(0, 0));
                // A record number of 0 is placed as if it were 1.
                if (oldRn == 0)
                    oldRn = 1;

                rRn = Convert.ToInt32(oDs.GetValue(0, rNum - 1));

                // Example: record numbers 1 to 3 give 3. Records must be ordered by rn for this
                // span to hold.
                IRn = rRn - Convert.ToInt32(oDs.GetValue(0, 0)) + 1;//比如：从1-3等于3行
                if (style == CESEnum_TabStyle.vsCol3)
                {
                    oldCn = minCn;
                    ICn = maxCn - minCn + 1;
                }
                else
                {
                    ICn = 1;
                }
                int sheetId = t.SheetId - 1;
                var oSheet = m_oXlBookData.cells[sheetId];
                nulLen = oDs.GetLength(1);
                bool bool_lock;
                bool hasContentCell = false;
                Dictionary<string, string> hInsertFlds = new Dictionary<string, string>();
                for (i = dr; i < rs.fieldCount; i++)
                {
                    fnm = SqlHelper.GetSysFldNameIgnoreCase(rs.get_fieldName(i));
                    var f = t.Fld(fnm); 
                    if (f != null)
                    {
                        sn = 0; xsr = 0;

                        var sCellType = f.BaseType;
                        // Unlike showData_n_, a Submit login does not force locks here.
                        bool hasFm = Pubfunc.f_itemExists(fnm, formulaFlds, ",");
                        if (lockFlds.Length > 0)
                        {
                            bool_lock = Pubfunc.f_itemExists(fnm, lockFlds, ",");
                        }
                        else
                        {
                            bool_lock = false;
                        }
                        bool noNeedHilight = isUnLock && !bool_lock; //本来是锁定的行，取消锁定了，就不用了

                        rng = GetXlRngOnFld_(ref f, style, IRn, oldRn, ICn, oldCn);
                        if (f.IsMerge && thisBook.Visible)
                        {
                            xl_UnMerge(rng, style);
                        }

                        for (int hb = 0; hb < nulLen; hb++)
                        {
                            cVal = oDs.GetValue(i, hb) == null ? string.Empty : oDs.GetValue(i, hb).ToString();
                            int recRn = Convert.ToInt32(oDs.GetValue(0, hb));
                            if (recRn == 0)
                                recRn = 1;
                            if (style == CESEnum_TabStyle.vsRow)
                            {
                                // Placement follows the saved record number, not the record's
                                // position: a vsRow field starting at row 4 puts rn 2 on row 5.
                                sn = recRn + f.Rng.r1-1;
                                xsr = f.Rng.c1;
                            }
                            else if (style == CESEnum_TabStyle.vsCol)
                            {
                                xsr = recRn + f.Rng.c1 - 1;
                                sn = f.Rng.r1;
                            }
                            else
                            {
                                sn = recRn + f.Rng.r1 - 1;
                                xsr = Convert.ToInt32(oDs.GetValue(1, hb)) + f.Rng.c1 - 1;
                            }
                            var cell = Util.GetCell(oSheet, sn, xsr);
                            if (hasFm && !string.IsNullOrEmpty(cVal))
                            {
                                if (!hInsertFlds.ContainsKey($"{t.SheetId}-{sn}-{xsr}"))
                                    hInsertFlds.Add($"{t.SheetId}-{sn}-{xsr}", cVal);
                            }

                            ProcOneCell_(ref hasContentCell, cell, cVal, f, CallOnOpenCase, sheetId, sn, xsr, bool_lock,
                                false, "", 0,
                                false, false, false, true, noNeedHilight, appendUpdStack, false);
                        }
                        if (f.IsMerge && thisBook.Visible)
                        {
                            bool hasMergeDepend = false;
                            XlRng xlRngMerge = null;
                            XlField fMergeDepend = null;
                            int ii = f.MergeDependFld;
                            if (ii != 0)
                                fMergeDepend = t.Fld("F" + ii);
                            if (fMergeDepend != null)
                            {
                                hasMergeDepend = true;
                                // Counts of 0 give a range whose top-left is the dependency
                                // field's own origin. xl_setMerge reads only that corner, taking
                                // the column for vsRow and the row for vsCol.
                                xlRngMerge = GetXlRngOnFld_(ref fMergeDepend, t.Style, 0, 1, 0, 1);
                            }

                            xl_setMerge(rng, style, hasMergeDepend, xlRngMerge);

                            XlRng rng1;
                            foreach (XlField f1 in t.Flds)
                            {
                                if (!f1.isHidden && f.IsMerge && f1.MergeDependFld == f.fldId)
                                {
                                    rng1 = f1.Rng;
                                    xl_UnMerge(rng1, style);
                                    xl_setMerge(f1.Rng, style, true, f.Rng);
                                }
                            }
                        }
                    }
                }
                if (hInsertFlds.Count > 0)
                {
                    InsertFormula(hInsertFlds);//获取任务栏需要插入的公式
                    getAutoChgByFormulors(true);
                    m_oWebContentHelper.UpdFsDeepth(thisBook.kk, m_hAllFormula);
                }
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 增加公式到数据库与审单系统
        /// </summary>
        /// <param name="insertFormulas"></param>
        private void InsertFormula(Dictionary<string,string> insertFormulas)
        {
            var formulaList = new List<ESWebFormula>();
            ESWebFormula formula;
            foreach (var key in insertFormulas.Keys)
            {
                var scr = key.Split('-');
                formula = moCalculator.InsertFormula(insertFormulas[key], Int32.Parse(scr[0]), Int32.Parse(scr[1]), Int32.Parse(scr[2]));
                // Values that InsertFormula does not accept return null and are skipped.
                if (formula != null)
                    formulaList.Add(formula);
            }

            if (formulaList.Count > 0)
            {
                m_oWebContentHelper.InsertFormula(thisBook.kk, formulaList);

                foreach (var fla in formulaList)
                {
                    // A formula with an existing id replaces the old one instead of adding a
                    // duplicate.
                    if (m_hAllFormula.ContainsKey(fla.id))
                        m_hAllFormula[fla.id] = fla;
                    else
                        m_hAllFormula.Add(fla.id, fla);
                    if (m_hFormulaCells.ContainsKey(fla.id))
                        m_hFormulaCells[fla.id] = fla;
                    else
                        m_hFormulaCells.Add(fla.id, fla);
                }
                // Needed cells are computed only after all new formulas are in both maps, so each
                // walk sees every formula of the batch.
                foreach (var fla in formulaList)
                {
                    moCalculator.getNeedCalCellsByParam(fla.sh, fla.r, fla.c, m_hAllFormula, ref m_hFormulaCells);
                }
                moBaseBook.thisBook.TpXml = TpXml;
            }
        }
#endif
        #endregion
        #region Useful Functions

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// xlRng取Cell的左上角单元格大小
        /// </summary>
        private Size GetCellSize(int sh, int r1, int c1, int r2 = 0, int c2 = 0)
        {
            // An end of 0 means the single cell at r1, c1.
            if (r2 == 0)
                r2 = r1;
            if (c2 == 0)
                c2 = c1;
            var sheet = m_oXlBookData.sheets[sh-1];
            double rn = 0, cn = 0;
            // Rows without their own height use the sheet default. For example, default 20 and one
            // row at 30 over two rows give 50. cn sums heights and rn sums widths.
            for (int i = r1; i <= r2; i++)
            {
                var rs = sheet.rowsHeight.Where(hs => hs.row.Equals(i)).FirstOrDefault();

                if (rs == null)
                {
                    cn += sheet.rowHeight;
                }
                else
                {
                    cn += rs.height;
                }
            }
            for (int i = c1; i <= c2; i++)
            {
                var rs = sheet.colsWidth.Where(ht => ht.column.Equals(i)).FirstOrDefault();

                if (rs == null)
                {
                    rn += sheet.colWidth;
                }
                else
                {
                    rn += rs.width;
                }
            }
            // Width comes first in Size; fractions are dropped.
            return new Size((int)rn, (int)cn);
        }
#endif
        #endregion

    }
}
