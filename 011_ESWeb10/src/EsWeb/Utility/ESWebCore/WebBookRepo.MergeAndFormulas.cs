/*
 * Turns stored table data into the per-cell state of a web worksheet. It also keeps merged cells,
 * formulas and barcode sizes in step with that data. showData_match is the main path: it reads a
 * recordset, unmerges each field's range and writes every value through ProcOneCell_. It then
 * re-forms merges over runs of equal values with xl_setMerge and sends the collected formula cells
 * to InsertFormula in one batch. The methods share mhResult (the returned cell changes),
 * m_oXlBookData.cells, m_hAllFormula and m_hFormulaCells. InsertFormula fills m_hFormulaCells, and
 * CalFormulas later computes that queue and clears it. On opening a case, barcode actions from
 * Rules are gathered and passed to EncodeOnFldChged, which sizes each field with GetFldSize before
 * calling cESM.CreBarcode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Drawing;
using EsWeb.Models;
namespace EsWeb.Utility.ESWebCore
{
    //下面字段用：后写  剩余编辑宽度/剩余编辑高度/ 名称tip
    //用于分字段，展示文件的shell图标，并控制对应div宽和高
    //D234G12:326|46\960|46\F72_10\F72_11\F_72_12:226|6\960|46,D235F12:426|46\960|46\F52_10\F52_11\F_52_12:226|6\960|46,F993E215:
    //626|46\1020|46\F52_10\F52_11\F_52_12:226|6\1020|46,
    //F996E212:326|46\960|46\F72_10\F72_11\F_72_12:226|6\960|46,F997F215:326|46\960|46\F52_10\F52_11\F_52_12:226|6\960|46,

    public partial class WebBookRepo : ESBaseObj
    {
        /// <summary>
        /// 添加合并单元格到返回结构
        /// </summary>
        /// <param name="h"></param>
        /// <param name="sh"></param>
        /// <param name="r"></param>
        /// <param name="c"></param>
        /// <param name="v"></param>
        /// <param name="txt"></param>
        /// <param name="s"></param>
        /// <param name="colSpan"></param>
        /// <param name="rowSpan"></param>
        /// <returns></returns>
        /// 
        public void PushMerge(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, string v, string txt, string s = "", int rowSpan = -1, int colSpan = -1, string css = "", string mergedR = "", string mergedC = "")
        {
            // The entry that PushIn returns for this sheet, row and column gets the properties
            // below.
            Dictionary<string, object> one = PushIn(ref h, sh, r, c);
            // A span of 1 is stored as 0, while the default -1 leaves the key out entirely. For
            // example, rowSpan 1 writes "rowSpan":0, and rowSpan -1 writes nothing.
            if (rowSpan == 1)
            {
                rowSpan = 0;
            }
            if (colSpan == 1)
            {
                colSpan = 0;
            }

            Util.AppendProp(one, "v", v);
            Util.AppendProp(one, "txt", txt);

            // Style and css are added only when non-empty; css goes under the key "xl".
            if (s.Length > 0)
            {
                Util.AppendProp(one, "s", s);
            }
            if (rowSpan >= 0)
            {
                Util.AppendProp(one, "rowSpan", rowSpan);
            }
            if (colSpan >= 0)
            {
                Util.AppendProp(one, "colSpan", colSpan);
            }
            if (css.Length > 0)
            {
                Util.AppendProp(one, "xl", css);
            }
            // Merge markers are written only when they are neither null nor empty.
            if (!string.IsNullOrEmpty(mergedR))
            {
                Util.AppendProp(one, "mergedR", mergedR);
            }
            if (!string.IsNullOrEmpty(mergedC))
            {
                Util.AppendProp(one, "mergedC", mergedC);
            }
        }
        /// <summary>
        /// Splits the merged block anchored at oCellTopLeft along one direction. byCol undoes the
        /// vertical span and byRow undoes the horizontal span; the other span is carried into the
        /// cells that become new anchors. Each change is also recorded in mhResult when that
        /// dictionary exists.
        /// </summary>
        private void xl_UnMerge_Cell(ref EsWeb.Models.cell oCellTopLeft, CESEnum_TabStyle flag, int sh, int r1, int c1, ref List<List<EsWeb.Models.cell>> arrTab)
        {
            EsWeb.Models.cell oCell;
            int i, j;

            // Spans are read before being cleared; IntVal is given 1 as the fallback, so the loops
            // below cover the whole block.
            int nOldRowSpan = Util.IntVal(oCellTopLeft.rowSpan, 1);
            int nOldColSpan = Util.IntVal(oCellTopLeft.colSpan, 1);

            // Only the span in the split direction is cleared on the anchor, so clones made from
            // it below keep the other span.
            if (flag == CESEnum_TabStyle.byCol)
            {
                oCellTopLeft.rowSpan = "";
            }
            else
            {
                oCellTopLeft.colSpan = "";
            }
            string eleVal = oCellTopLeft.v;
            string txt = oCellTopLeft.txt;
            string s = oCellTopLeft.s;
            string thecss = oCellTopLeft.css;

            if (mhResult != null)
            {
                // The anchor is re-sent with rowSpan 0 for byCol or colSpan 0 for byRow, and the
                // other span key is left out.
                PushMerge(ref mhResult, sh, r1, c1, eleVal, txt, "", flag == CESEnum_TabStyle.byCol ? 0 : -1, flag == CESEnum_TabStyle.byRow ? 0 : -1);
            }
            // byCol starts at i=1 and byRow starts at j=1, so the anchor's own row or column is
            // skipped. Example: byCol, rowSpan 3, colSpan 2 at (5,2) visits (6,2), (6,3), (7,2)
            // and (7,3).
            for (i = flag == CESEnum_TabStyle.byCol ? 1 : 0; i < nOldRowSpan; i++)
            {
                for (j = flag == CESEnum_TabStyle.byRow ? 1 : 0; j < nOldColSpan; j++)
                {
                    oCell = Util.GetCell(arrTab, r1 + i, c1 + j);
                    if (i != 0 || j != 0)
                    {
                        // Only the first cell of each new row (byCol) or each new column (byRow)
                        // becomes a fresh anchor. In the example, (6,2) and (7,2) get copies of
                        // the anchor, and (6,3) and (7,3) only have their markers cleared.
                        if ((j == 0 && flag == CESEnum_TabStyle.byCol) || (i == 0 && flag == CESEnum_TabStyle.byRow))
                        {
                            EsWeb.Models.cell newCell = (EsWeb.Models.cell)CloneObject(oCellTopLeft, 1);
                            Util.SetCell(arrTab, r1 + i, c1 + j, newCell);
                            if (mhResult != null)
                            {
                                // The copy is pushed with the span kept in the other direction:
                                // colSpan nOldColSpan for byCol, rowSpan nOldRowSpan for byRow.
                                // The css of the old anchor goes with it.
                                PushMerge(ref mhResult, sh, r1 + i, c1 + j, eleVal, txt, s, flag == CESEnum_TabStyle.byRow ? nOldRowSpan : -1, flag == CESEnum_TabStyle.byCol ? nOldColSpan : -1, thecss);
                            }
                        }
                    }
                    // The span and merge marker of the direction being split are cleared on the
                    // cell fetched before any replacement, including the first row or column of
                    // the block.
                    if (flag == CESEnum_TabStyle.byCol)
                    {
                        oCell.rowSpan = "";
                        oCell.mergedR = "";
                    }
                    else
                    {
                        oCell.colSpan = "";
                        oCell.mergedC = "";
                    }
                }
            }
        }

        /// <summary>
        /// Merges runs of adjacent cells with equal values along the first column (byCol) or first
        /// row (byRow) of xlRng. With a dependency range, a run continues only while the dependent
        /// field's value is also unchanged, so these merges never cross the dependent field's run
        /// boundaries.
        /// </summary>
        public void xl_setMerge(XlRng xlRng, CESEnum_TabStyle flag, bool hasMergeDepend = false, XlRng xlRngMerge = null)
        {
            // Merging is skipped entirely for unknown, PC and ESWeb login types.
            if (m_conn.loginInfo.loginType == CESEnum_LoginType.logUnknow || m_conn.loginInfo.loginType == CESEnum_LoginType.logUnknow || m_conn.loginInfo.loginType == CESEnum_LoginType.logPC || m_conn.loginInfo.loginType == CESEnum_LoginType.logPC || m_conn.loginInfo.loginType == CESEnum_LoginType.logESWeb || m_conn.loginInfo.loginType == CESEnum_LoginType.logUnknow || m_conn.loginInfo.loginType == CESEnum_LoginType.logUnknow)
            {
                return;
            }
            string oldVal = "", eleVal = "";
            int iOldIndex, i, lComp, lCompMergeDepend;
            int r1 = 0, c1 = 0, r2 = 0, c2 = 0, shIndex;
            int r1m = 0, c1m = 0, r2m = 0, c2m = 0;
            // The sheet data is picked with sheetIdx - 1. shIndex is then passed by ref to
            // GetRngInfo, so setMergeCell receives whatever value that call leaves.
            shIndex = xlRng.sheetIdx - 1;
            List<List<EsWeb.Models.cell>> arrTab = m_oXlBookData.cells[shIndex];
            xlRng.GetRngInfo(ref r1, ref c1, ref r2, ref c2, ref shIndex);

            string oldValMergeIn = "", eleValMergeIn = "";
            int lCompMergeIn;
            if (xlRngMerge != null)
            {
                // Only r1m and c1m of the dependency range are used below: the column (byCol) or
                // row (byRow) to compare against. This call also writes shIndex.
                xlRngMerge.GetRngInfo(ref r1m, ref c1m, ref r2m, ref c2m, ref shIndex);
            }

            if (flag == CESEnum_TabStyle.byCol)
            {
                oldVal = "";
                oldValMergeIn = "";
                iOldIndex = r1;
                // r1 is reused as the start of the current run. Example with rows 3..7 holding A,
                // A, A, B and empty: rows 3..5 are merged when B is reached, and no other merge
                // happens.
                for (i = r1; i <= r2; i++)
                {
                    // Rows past the end of the sheet data stop the scan.
                    if (i >= arrTab.Count) break;
                    EsWeb.Models.cell oCell = Util.GetCell(arrTab, i, c1);
                    // A cell whose mergedR parses to zero or more keeps the previous eleVal, so
                    // cells already covered by a merge count as equal to the value above them.
                    lComp = string.IsNullOrEmpty(oCell.mergedR) ? -1 : Convert.ToInt32(oCell.mergedR);
                    if (lComp < 0)
                    {
                        eleVal = oCell.v;
                    }
                    if (hasMergeDepend)
                    {
                        EsWeb.Models.cell oCell2 = Util.GetCell(arrTab, i, c1m);
                        lCompMergeIn = string.IsNullOrEmpty(oCell2.mergedR) ? -1 : Convert.ToInt32(oCell2.mergedR);
                        if (lCompMergeIn < 0)
                        {
                            eleValMergeIn = oCell2.v;
                        }
                    }
                    // An equal value, plus an equal dependency value when one is used, extends the
                    // run and moves iOldIndex to this row.
                    if (eleVal == oldVal)
                    {
                        if (!hasMergeDepend || (hasMergeDepend && eleValMergeIn == oldValMergeIn))
                        {
                            iOldIndex = i;
                            continue;
                        }
                    }
                    // A run is merged only if it spans more than one row and its value is
                    // non-empty. Leading empty cells match the initial "" and so never form a
                    // merge.
                    if (iOldIndex > r1 && (oldVal != null && oldVal.Length > 0))
                    {
                        // The merge covers rows r1..iOldIndex across all columns c1..c2 of the
                        // range.
                        setMergeCell(shIndex, r1, c1, iOldIndex, c2);
                    }
                    oldVal = eleVal;
                    oldValMergeIn = eleValMergeIn;
                    iOldIndex = i;
                    r1 = i;
                }
                // The last run is closed after the loop; eleVal still holds that run's value here.
                if (iOldIndex > r1 && !string.IsNullOrEmpty(eleVal))
                {
                    setMergeCell(shIndex, r1, c1, iOldIndex, c2);
                }
            }
            else if (flag == CESEnum_TabStyle.byRow)
            {
                oldVal = "";
                oldValMergeIn = "";
                iOldIndex = c1;
                for (i = c1; i <= c2; i++)
                {
                    // The scan stops at the end of the first row's cell list.
                    if (i >= arrTab[r1].Count) break;
                    EsWeb.Models.cell oCell = Util.GetCell(arrTab, r1, i);
                    // As in the byCol branch, a cell with a non-negative mergedC inherits the
                    // previous eleVal.
                    lComp = string.IsNullOrEmpty(oCell.mergedC) ? -1 : Convert.ToInt32(oCell.mergedC);

                    if (lComp < 0)
                    {
                        eleVal = oCell.v;
                    }
                    if (hasMergeDepend)
                    {
                        EsWeb.Models.cell oCell2 = Util.GetCell(arrTab, r1m, i);
                        lCompMergeDepend = string.IsNullOrEmpty(oCell2.mergedC) ? -1 : Convert.ToInt32(oCell2.mergedC);

                        if (lCompMergeDepend < 0)
                        {
                            eleValMergeIn = oCell2.v;
                        }
                    }
                    // string.Compare returning 0 counts as equal here, which replaces the == used
                    // in the byCol branch.
                    if (string.Compare(eleVal, oldVal) == 0)
                    {
                        if (!hasMergeDepend || (hasMergeDepend && string.Compare(eleValMergeIn, oldValMergeIn) == 0))
                        {
                            iOldIndex = i;
                            continue;
                        }
                    }
                    if (iOldIndex > c1 && (oldVal != null && oldVal.Length > 0))
                    {
                        // The merge covers columns c1..iOldIndex across all rows r1..r2 of the
                        // range.
                        setMergeCell(shIndex, r1, c1, r2, iOldIndex);
                    }
                    oldVal = eleVal;
                    oldValMergeIn = eleValMergeIn;
                    iOldIndex = i;
                    c1 = i;
                }
                if (iOldIndex > c1 && !string.IsNullOrEmpty(eleVal))
                {
                    setMergeCell(shIndex, r1, c1, r2, iOldIndex);
                }
            }
        }

        /// <summary>
        /// Loads one table's recordset into the sheet cells and re-forms merges for merged fields
        /// and the fields that depend on them. Formula fields are collected and registered in one
        /// batch at the end.
        /// </summary>
        public void showData_match(XlTable t, bool CallOnOpenCase = false, string flds = "", bool withmark = false, string formulaFlds = "", string lockFlds = "", bool isCleared = false, bool isNullLock = false, bool isUnLock = false, bool appendUpdStack = false)
        {
            int colStart = 0, colCount = 0;

            int rowOpt;
            string fNameDisp = "";
            bool IsCalcuField, IsLockField, IsUnlockForCommitDataEx;
            // showData_getRs returns colStart and colCount through ref. The recordset is disposed
            // when the block ends.
            using (CLDBCommon.IESRecordset Rs = showData_getRs(ref t, flds, withmark, true, ref colStart, ref colCount, ""))
            {
                if (Rs.eof) return;
                //返回数据中按竖排模式
                if (t.Style != CESEnum_TabStyle.simple)
                {
                    rowOpt = 1;//第一行换行
                }
                else
                {
                    rowOpt = 2; // **增加 *** 2行数据
                }
                // GetRows gives a 2-D array indexed [field, record], as the GetValue(field, j) and
                // GetLength(1) calls below rely on.
                Array arrData = Rs.GetRows(0, 0, false) as Array;
                int startR, startRng;
                CESEnum_TabStyle flag = t.Style;
                int rowsCount, rngCount, startRngCol = 0, rngColCount;
                rowsCount = Rs.rowCount;//该表中实有行数
                // A record number of 0 is treated as 1.
                startRng = Convert.ToInt32(arrData.GetValue(0, 0));//该次满足条件的首行
                if (startRng == 0)
                {
                    startRng = 1;
                }
                // rngCount spans from the first to the last record number. Example: records
                // numbered 4..9 give 6.
                rngCount = Convert.ToInt32(arrData.GetValue(0, rowsCount - 1)) - Convert.ToInt32(arrData.GetValue(0, 0)) + 1;

                if (flag == CESEnum_TabStyle.simple)
                {
                    startRngCol = colStart;
                    // For simple tables the column range is inclusive. Example: colStart 3 and
                    // colCount 7 give 5 columns.
                    rngColCount = colCount - colStart + 1;
                }
                else
                {
                    rngColCount = 1;
                }
                int r1, c1;

                int shIdx = t.SheetId - 1;
                List<List<EsWeb.Models.cell>> arrSheet = m_oXlBookData.cells[shIdx];
                EsWeb.Models.cell oCell;

                int AthFldRowCount = arrData.GetLength(1);
                bool itHasCellPros = false;
                //批量处理，将收集到的公式 写入公式表
                Dictionary<string, string> insertFormulas = new Dictionary<string, string>();

                // Each remaining field is matched to a table field by its system name; unmatched
                // fields are skipped.
                for (startR = rowOpt; startR < Rs.fieldCount; startR++)
                {
                    fNameDisp = SqlHelper.GetSysFldNameIgnoreCase(Rs.get_fieldName(startR));
                    XlField f = t.Fld(fNameDisp);
                    if (f == null)
                    {
                        continue;
                    }
                    int bType = (int)f.BaseType;
                    IsCalcuField = Pubfunc.f_itemExists(fNameDisp, formulaFlds, ",");
                    if (lockFlds.Length > 0)
                    {
                        IsLockField = Pubfunc.f_itemExists(fNameDisp, lockFlds, ",");
                    }
                    else
                    {
                        IsLockField = false;
                    }

                    // A field is unlocked for commit only when unlocking is asked for and the
                    // field is not in lockFlds.
                    IsUnlockForCommitDataEx = isUnLock && !IsLockField;
                    XlRng oRng;
                    oRng = GetXlRngOnFld_(ref f, flag, rngCount, startRng, rngColCount, startRngCol);
                    // The field's range is unmerged before writing, so each record's value lands
                    // in its own cell; it is merged again after the loop.
                    if (f.IsMerge && thisBook.Visible)
                    {
                        xl_UnMerge(oRng, flag);//接收的输入型主题列
                    }

                    for (int j = 0; j < AthFldRowCount; j++)
                    {
                        object oEle = arrData.GetValue(startR, j);
                        string eleVal = oEle == null ? string.Empty : oEle.ToString();
                        int recRn = Convert.ToInt32(arrData.GetValue(0, j));
                        if (recRn == 0)
                            recRn = 1;
                        // The record number is turned into a cell position. Example for byCol:
                        // f.Rng.r1 = 5 and recRn = 3 give row 7, column f.Rng.c1. byRow moves
                        // along columns instead, and simple uses the column number from field 1.
                        if (flag == CESEnum_TabStyle.byCol)
                        {
                            r1 = recRn + f.Rng.r1 - 1;
                            c1 = f.Rng.c1;
                        }
                        else if (flag == CESEnum_TabStyle.byRow)
                        {
                            r1 = f.Rng.r1;
                            c1 = recRn + f.Rng.c1 - 1;
                        }
                        else
                        {
                            r1 = recRn + f.Rng.r1 - 1;
                            c1 = Convert.ToInt32(arrData.GetValue(1, j)) + f.Rng.c1 - 1;
                        }


                        oCell = Util.GetCell(arrSheet, r1, c1);

                        // A non-empty value of a formula field is kept under the key
                        // "sheet-row-col", e.g. "2-7-4". The first value seen for a cell wins.
                        if (IsCalcuField && !string.IsNullOrEmpty(eleVal))
                        {
                            if (!insertFormulas.ContainsKey(t.SheetId + "-" + r1 + "-" + c1))
                            {
                                insertFormulas.Add(t.SheetId + "-" + r1 + "-" + c1, eleVal);
                            }
                        }

                        ProcOneCell_(ref itHasCellPros, oCell, eleVal, f, CallOnOpenCase, shIdx, r1, c1, IsLockField, false, "", 0, false, false, false, true, IsUnlockForCommitDataEx, appendUpdStack);//非导出 
                    }

                    #region 处理关联列合并单元格

                    if (f.IsMerge && thisBook.Visible)
                    {
                        bool hasMergeDepend = false;
                        XlRng xlRngMerge = null;

                        XlField fMergeDepend = null;

                        // A MergeDependFld of 0 means no dependency; otherwise the field is looked
                        // up by the name "F" + id.
                        int iMergeDependFld = f.MergeDependFld;
                        //最后求得MergedDependFld所指的最顶上合并单元格
                        if (iMergeDependFld != 0)
                        {
                            fMergeDepend = t.Fld("F" + iMergeDependFld);//关联字段列对象
                        }
                        if (fMergeDepend != null)
                        {
                            hasMergeDepend = true;
                            // Only the dependency field's first cell is needed, since xl_setMerge
                            // reads just its first row and column.
                            xlRngMerge = GetXlRngOnFld_(ref fMergeDepend, t.Style, 0, 1, 0, 1);//取出第一格就行
                        }

                        xl_setMerge(oRng, flag, hasMergeDepend, xlRngMerge);


                        // Visible fields whose merges depend on this field are unmerged and merged
                        // again against this field's range, so their runs follow the refreshed
                        // values.
                        foreach (XlField f2 in t.Flds)
                        {
                            if (f2.isHidden) continue; //隐藏列是否参与合并
                            //如果当前列是合并列，且合并依赖字段是本列
                            if (f.IsMerge && f2.MergeDependFld == f.fldId)
                            {
                                XlRng RngMerged = f2.Rng;
                                xl_UnMerge(RngMerged, flag);
                                xl_setMerge(f2.Rng, flag, true, f.Rng);//本列的顶部行列是否也合并
                            }
                        }
                    }

                    #endregion


                }

                // Formulas are registered first, then automatic changes are recomputed and formula
                // depth is updated from m_hAllFormula.
                if (insertFormulas.Count > 0)
                {
                    InsertFormula(insertFormulas);
                    getAutoChgByFormulors(true);


                    m_oWebContentHelper.UpdFsDeepth(thisBook.kk, m_hAllFormula);
                }
            }


        }



        /// <summary>
        /// Turns each "sheet-row-col" key and formula text into a calculator formula, stores the
        /// results, and records them in both formula maps. It then queues every cell that needs
        /// recomputing.
        /// </summary>
        private void InsertFormula(Dictionary<string, string> insertFormulas)
        {
            List<ESWebFormula> formulasX = new List<ESWebFormula>();
            ESWebFormula formulaX;
            foreach (string r in insertFormulas.Keys)
            {
                string[] rarr = r.Split('-');
                // The key parts are parsed back to sheet, row and column; a null result from the
                // calculator is skipped.
                formulaX = moCalculator.InsertFormula(insertFormulas[r], int.Parse(rarr[0]), int.Parse(rarr[1]), int.Parse(rarr[2]));
                if (formulaX != null)
                {
                    formulasX.Add(formulaX);
                }
            }

            if (formulasX.Count > 0)
            {
                m_oWebContentHelper.InsertFormula(thisBook.kk, formulasX);

                foreach (ESWebFormula fomulaAdd in formulasX)
                {
                    // Both maps are upserted by formula id, so a cell that already had a formula
                    // is replaced and not duplicated.
                    if (m_hAllFormula.ContainsKey(fomulaAdd.id))
                    {
                        m_hAllFormula[fomulaAdd.id] = fomulaAdd;
                    }
                    else
                    {
                        m_hAllFormula.Add(fomulaAdd.id, fomulaAdd);
                    }
                    if (m_hFormulaCells.ContainsKey(fomulaAdd.id))
                    {
                        m_hFormulaCells[fomulaAdd.id] = fomulaAdd;
                    }
                    else
                    {
                        m_hFormulaCells.Add(fomulaAdd.id, fomulaAdd);
                    }
                }

                // 需要重新计算的单元格列表，会自动得到需要以新公式方式更新的单元格列表与公式
                foreach (ESWebFormula formulaRef in formulasX)
                {
                    moCalculator.getNeedCalCellsByParam(formulaRef.sh, formulaRef.r, formulaRef.c, this.m_hAllFormula, ref m_hFormulaCells);
                }
                this.moBaseBook.thisBook.TpXml = this.TpXml;
            }
        }

        /// <summary>
        /// 取一个矩形范围的大小，传入区域的起始终止单元格坐标
        /// </summary>
        /// <param name="nshidx"></param>
        /// <param name="r1"></param>
        /// <param name="c1"></param>
        /// <param name="r2"></param>
        /// <param name="c2"></param>
        /// <returns></returns>
        private Size GetCellSize(int sh, int r1, int c1, int r2 = 0, int c2 = 0)
        {
            if (r2 == 0)
            {
                r2 = r1;
            }
            if (c2 == 0)
            {
                c2 = c1;
            }
            var sheet = m_oXlBookData.sheets[sh - 1];

            double w = 0;
            double h = 0;
            for (int i = r1; i <= r2; i++)
            {
                // The first custom-height range that covers the row is used, falling back to the
                // sheet default. Example: rows 2..4, with a range at row 3 of height 30 and a
                // default of 20, give 70.
                var rh = sheet.rowsHeight.Where(u => u.r1 <= i && u.r2 >= i).FirstOrDefault();
                if (rh == null)
                {
                    h += sheet.rowHeight;
                }
                else
                {
                    h += rh.height;
                }
            }

            for (int i = c1; i <= c2; i++)
            {
                var cw = sheet.colsWidth.Where(u => u.c1 <= i && u.c2 >= i).FirstOrDefault();
                if (cw == null)
                {
                    w += sheet.colWidth;
                }
                else
                {
                    w += cw.width;
                }
            }
            // Fractional totals are cut off when converted to int.
            return new Size((int)w, (int)h);
        }

        /// <summary>
        /// 格式：F1：x,y|cx,cy;F2:x,y|cx,cy,....
        /// 参数flds  逗号分隔后，是一个字段数组 
        /// 将传入的Flds字段列表中，每一各字段所占的行列大小，拼合后，写回输出
        /// </summary>
        /// <param name="flds"></param>
        /// <returns></returns>
        private string _GetFldSize(string fld, int w, int h)
        {
            Size s = new Size(w, h);
            int fldId = 0;
            // TrimStart drops every leading 'F', so "F12" gives 12. An id that does not parse, or
            // a field that is not found, keeps the given w and h.
            if (int.TryParse(fld.TrimStart('F'), out fldId))
            {
                XlField f = xlTables.GetFld(fldId);
                if (f != null)
                {
                    s = new Size(w, h);
                    // Simple fields measure their whole range. byCol fields measure one row across
                    // their columns, byRow fields measure one column down their rows, and other
                    // styles measure one cell.
                    if (f.Parent.Style == CESEnum_TabStyle.simple)
                    {
                        s = GetCellSize(f.sheetId, f.Rng.r1, f.Rng.c1, f.Rng.r2, f.Rng.c2);
                    }
                    else if (f.Parent.Style == CESEnum_TabStyle.byCol)
                    {
                        s = GetCellSize(f.sheetId, f.Rng.r1, f.Rng.c1, f.Rng.r1, f.Rng.c2);
                    }
                    else if (f.Parent.Style == CESEnum_TabStyle.byRow)
                    {
                        s = GetCellSize(f.sheetId, f.Rng.r1, f.Rng.c1, f.Rng.r2, f.Rng.c1);
                    }
                    else
                    {
                        s = GetCellSize(f.sheetId, f.Rng.r1, f.Rng.c1, f.Rng.r1, f.Rng.c1);
                    }
                }
            }
            // Both sides lose 2. Example: the 300x300 fallback gives "F12|298\298".
            return fld + "|" + (s.Width - 2) + "\\" + (s.Height - 2);
        }

        /// <summary>
        /// Replaces each field in "sheet:F1,F2;sheet2:F3" with "field|width\height" and keeps the
        /// sheet grouping. Unknown fields are sized with the 300x300 fallback.
        /// </summary>
        private string GetFldSize(string flds)
        {
            var trueW = 300;
            var trueH = 300;

            //区分出sheet
            string[] arrFlds = flds.Split(';');
            string r;
            string[] arrFld;
            int i, j, k;
            string sheetIdx;
            Dictionary<string, string> h = new Dictionary<string, string>();
            string nowFlds;

            for (i = 0, j = arrFlds.Length; i < j; i++)
            {
                // Every ';' item must contain ':', or reading index 1 fails. A repeated sheet key
                // makes the Add below throw.
                sheetIdx = arrFlds[i].Split(':')[0];
                nowFlds = arrFlds[i].Split(':')[1];
                arrFld = nowFlds.Split(',');
                nowFlds = String.Empty;

                for (k = 0; k < arrFld.Length; k++)
                {
                    r = _GetFldSize(arrFld[k], trueW, trueH);
                    Pubfunc.f_appItemToList(r, ref nowFlds, ",");
                }
                h.Add(sheetIdx, nowFlds);
            }
            if (h.Count > 0)
            {
                // The sheet groups are rejoined as "key:value" items separated by ';', which
                // rebuilds the input layout.
                flds = joinHash(ref h, ";", ":", true);
            }
            else
            {
                flds = "";
            }
            return flds;
        }

        /// <summary>
        /// 参数hash 参数1：施行 参数2：施行结果用，   spe
        /// </summary>
        /// <param name="objHash"></param>
        /// <param name="keyIsFirst"></param>
        /// <param name="spe"></param>
        /// <returns></returns>
        public string joinHash(ref Dictionary<string, string> objHash, string itemSpe = "", string keyValSpe = "", bool keyIsFirst = false)
        {
            string result = "";
            int nIndex = 0;
            string subRst = "";
            foreach (var k in objHash.Keys)
            {
                string v = objHash[k];
                // The key is used alone when the value is empty, no pair separator is given, or
                // the value equals the key. Example: {"1":"F2|98\38"} with ";", ":" and true gives
                // "1:F2|98\38".
                if (v.Length > 0 && keyValSpe.Length > 0 && k != v)
                {
                    if (!keyIsFirst)
                    {
                        subRst = v + keyValSpe + k;
                    }
                    else
                    {
                        subRst = k + keyValSpe + v;
                    }
                }
                else
                {
                    subRst = k;
                }
                if (nIndex > 0)
                {
                    result += itemSpe;
                }
                result += subRst;
                nIndex++;
            }

            return result;
        }

        /// <summary>
        /// 指定字段的编码(包括生成条码) 
        /// 将弃用PutFsToBarcodeTab 方法，依据array重新生成。 
        /// oArr(fld1-fld2,fld1-fld3,fld2-fld3) 例如编 A、B、C 三个字段，则传入入的AC,AB 两个依赖项配置
        /// hvalue(fld1:fld2,fld3...; fld4:....  其中只有第一个逗号项依赖于",N:",后面生成不依赖)
        /// </summary>
        /// <param name="fldsHasEncode"></param> F2.P_Fld,_CASE_F10.F6,
        /// <param name="bindTabs"></param>
        /// <param name="rngLimit"></param>
        /// < 通过调用showdataonflds></showdataonflds>
        public void EncodeOnFldChged(string fldsHasEncode, string bindTabs, XlRng rngLimit = null, bool hasMatchRng = false)
        {

            string hvalue = "", fldsDep = "";
            Dictionary<string, string> hash = new Dictionary<string, string>();
            //初始化或更新
            moBaseBook.xl_2_localDb(rngLimit, bindTabs, hasMatchRng);

            //解析出
            string[] arrEnc = fldsHasEncode.Split(',');
            // Entries are grouped by table. Example: "T1.F2,T1.F3,T2.F5" becomes T1 → "F2,F3" and
            // T2 → "F5", then "T1:F2,F3;T2:F5".
            for (int i = 0; i < arrEnc.Length; i++)
            {
                string[] arrVl = arrEnc[i].Split('.');
                if (hash.ContainsKey(arrVl[0]))
                {
                    hash[arrVl[0]] += "," + arrVl[1];
                }
                else
                {
                    hash.Add(arrVl[0], arrVl[1]);
                }
            }

            foreach (string key in hash.Keys)
            {
                Pubfunc.f_appItemToList(key + ":" + hash[key], ref hvalue, ";");
            }
            // The unsized list is kept for the refresh below, because hvalue is rewritten with
            // sizes next.
            fldsDep = hvalue; //表与字段 为拼成的格式
            //条码位置需要保持不变，
            hvalue = GetFldSize(hvalue);//为条码字段算大小
            cESM t = new cESM();
            t.Connect(this.m_conn, "", Util.localDbKey(this.m_conn));
            // A failed barcode creation is raised as an exception carrying cESM's error
            // description.
            if (!t.CreBarcode(thisBook.kk, thisBook.RtId, thisBook.wftId, thisBook.RcId, hvalue))
                throw new Exception(t.ErrDescription);

            if (!string.IsNullOrEmpty(fldsDep))
            {
                showDataOnFlds(fldsDep, false, true, false, true, false);//只能刷新限定表的 手机编码触发时不用
            }
        }




        #region 表展现

        /// <summary>
        /// 打开案件激活 执行一次 showData和分条码解密 
        /// 当返回 20171204 1:111:22,F123:23342 时 每段是一个隐藏字段的动作集合
        /// 
        /// </summary>
        public void showDataOnOpenCase_(bool CallOnOpenCase = false, bool callForShowAutoId = false, bool callForEncode = false, bool callForDecode = false)
        {
            // InsRCOnOpenCase_ runs before any table is shown.
            InsRCOnOpenCase_();
            string bs = "", encBarcodes = "", tabEncDepend = "";
            XlTable t;
            for (int i = 0; i < m_oTabs.Count; i++)
            {
                t = m_oTabs.Item(i);
                // bs stays empty for tables with no "T" + TabId entry.
                if (m_hBarcodeTabs.ContainsKey("T" + t.TabId))
                {
                    bs = m_hBarcodeTabs["T" + t.TabId];
                }
                // Simple tables load through showData_1_; every other style loads through
                // showData_n_ with 1 passed as its fifth argument.
                if (t.Style == CESEnum_TabStyle.simple)
                {
                    showData_1_(t, CallOnOpenCase, "", "", "", false, false, false, false);
                }
                else if (t.Style != CESEnum_TabStyle.simple)
                {
                    showData_n_(t, CallOnOpenCase, "", "", 1, "", "", false, false, false, false);
                }
                else
                {
                    showData_match(t, CallOnOpenCase, "", false, "", "", false, false, false, false);
                }
                //注意 解码条码规则最好最后执行

                if (!string.IsNullOrEmpty(bs))
                {
                    Rules oRule = new Rules(this, this.m_conn);
                    oRule.Rule_TriggerRule(bs, t);
                    // bs is declared outside the loop, so it is reset here; otherwise a later
                    // table with no entry would run this table's rules again.
                    bs = "";
                    //收集所有返回的条码动作 从解码动作行集合提取 标记项，EID 条码编码
                    if (oRule.TriggerList.Brcodes.Count > 0)
                    {
                        // Barcode entries are appended as a comma list. The table prefixes before
                        // '.' are de-duplicated within each table's list, but not across tables.
                        encBarcodes += (string.IsNullOrEmpty(encBarcodes) ? "" : ",") + string.Join(",", oRule.TriggerList.Brcodes);
                        tabEncDepend += (string.IsNullOrEmpty(tabEncDepend) ? "" : ",") + string.Join(",", oRule.TriggerList.Brcodes.Select(t => t.Split('.')[0]).Distinct());
                    }
                }

            }
            if (!string.IsNullOrEmpty(encBarcodes))
            {
                XlRng oRng = new XlRng();//置空 只是为了指定编码范围  表范围
                // The empty XlRng is passed as the range limit for the single encoding call over
                // all collected barcodes.
                EncodeOnFldChged(encBarcodes, tabEncDepend, oRng, false);
            }
        }

        #endregion

        /// <summary>
        /// Computes every queued formula cell into mhResult and then clears the queue, so the next
        /// call sees only newly queued cells.
        /// </summary>
        public void CalFormulas()
        {
            if (m_hFormulaCells.Count == 0)
            {
                return;
            }
            moCalculator.doCalculate(m_hFormulaCells, ref mhResult);
            this.m_hFormulaCells.Clear();
        }

        public bool NeedCalFormulas
        {
            get
            {
                return m_hFormulaCells.Count > 0;
            }
        }

        /// <summary>
        /// Gathers all formula cells for the page first, then computes them only if any were
        /// queued.
        /// </summary>
        private void calFomulasOnPageLoad(bool expandedForm = false)
        {
            //一次性获取所有需要计算的单元格
            getFomulaCellsOnPageLoad();
            if (NeedCalFormulas)
            {
                CalFormulas();
            }
        }

        /// <summary>
        /// Copies data-validation settings from the content store onto the sheet cells; each
        /// record's id has the form "sheet-row-col".
        /// </summary>
        private void ProcCellDataValidation()
        {

            using (var dr = m_oWebContentHelper.GetAllDvsRs(thisBook.kk))
            {
                while (!dr.eof)
                {
                    var p = dr.get_fieldsText("id", null);

                    var arr = p.Split('-');
                    var sh = int.Parse(arr[0]);
                    var r = int.Parse(arr[1]);
                    var c = int.Parse(arr[2]);
                    var t = dr.get_fieldsInt("t", 0);
                    EsWeb.Models.cell oCell = Util.GetCell(m_oXlBookData.cells, sh, r, c);
                    // Validation settings are applied only when the type is greater than 0. The
                    // fields it and im are copied only when si is exactly "True".
                    if (t > 0)
                    {
                        oCell.dvt = t.ToString();
                        var si = dr.get_fieldsText("si", "");
                        if (si == "True")
                        {
                            var it = dr.get_fieldsText("it", "");
                            var im = dr.get_fieldsText("im", "");
                            oCell.dvsi = si;
                            oCell.dvit = it;
                            oCell.dvim = im;
                        }

                        oCell.ime = dr.get_fieldsText("ime", "");

                    }
                    dr.MoveNext();
                }
            }
        }

        /// <summary>
        /// Decides whether all formulas are computed: always for a new case, and for a case whose
        /// WiId is non-empty and whose isFirst is non-zero it follows IsNewWi. Every other case
        /// gets false.
        /// </summary>
        private bool calAllFormulas_()
        {

            //如果是新案件，应该进行填充公式
            if (thisBook.IsNew)
            {
                return true;
            }
            if (thisBook.WiId != "")
            {
                if (thisBook.isFirst != 0)
                {
                    return thisBook.IsNewWi;
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// 获取Case图片的URL
        /// </summary>
        /// <param name="oCell"></param>
        private void ProcOneCell_pic_(ref EsWeb.Models.cell oCell, string v, int r, int c)
        {
            // The case picture is looked up by the case key and the cell value, used as the
            // picture name.
            CLDBCommon.cESParams oParams = new CLDBCommon.cESParams();
            oParams.SetText(0, "kk", this.thisBook.kk);
            oParams.SetText(1, "name", v);
            //取案件img路径,由于case_pic 可能有两条，难以确定，暂时返回路径和文件名
            using (CLDBCommon.IESRecordset thers = this.m_oLocalDba.SelectTable("case_pic", "path", oParams))
            {
                // With no matching picture the cell's src is cleared and no row or column is
                // saved.
                if (thers.eof)
                {
                    oCell.src = "";
                    return;
                }
                else
                {
                    string path = thers.get_fields("path", "").ToString();
                    oCell.src = Util.MakeRelative(path);
                }
            }
            CLDBCommon.cESParams oParamUpd = new CLDBCommon.cESParams();
            oParamUpd.SetInt(0, "r", r);
            oParamUpd.SetInt(1, "c", c);
            // The cell's row and column are written back to the case_pic rows that match the key
            // and name.
            this.m_oLocalDba.UpdateTable("case_pic", oParamUpd, oParams);
        }

        /// <summary>
        /// 获取Case链接及链接图片的URL
        /// </summary>
        /// <param name="oCell"></param>
        private void ProcOneCell_link_(ref EsWeb.Models.cell oCell, string v, int r, int c)
        {
            // Looks up the case link named by the cell value and fills in the cell's src and text.
            // It also records the cell's row and column on the matching case_link rows; with no
            // match the cell is left unchanged.
            CLDBCommon.cESParams oParams = new CLDBCommon.cESParams();
            oParams.SetText(0, "kk", this.thisBook.kk);
            oParams.SetText(1, "name", v);
            string src = "";
            string txt = "";
            using (CLDBCommon.IESRecordset thers = this.m_oLocalDba.SelectTable("case_link", "path,type,display", oParams))
            {
                if (thers.eof)
                {
                    return;
                }
                src = thers.get_fields("path", "").ToString();
                // The path is made relative unless it contains "http:" in any case, the type is
                // "@URL", or the path is empty.
                if (!src.ToLower().Contains("http:") && thers.get_fields("type", "").ToString() != "@URL" && !string.IsNullOrEmpty(src)) src = Util.MakeRelative(src);
                txt = thers.get_fields("display", "").ToString();
                // A link with no path gets a tk derived from the MD5 of the value plus the session
                // id.
                if (string.IsNullOrEmpty(src)) oCell.tk = Util.Md5(v + m_conn.loginInfo.sesId);
            }
            // An empty display text falls back to the path.
            txt = txt == "" ? src : txt;
            oCell.src = src;
            oCell.txt = txt;

            CLDBCommon.cESParams oParamUpd = new CLDBCommon.cESParams();
            oParamUpd.SetInt(0, "r", r);
            oParamUpd.SetInt(1, "c", c);
            this.m_oLocalDba.UpdateTable("case_link", oParamUpd, oParams);
        }
    }
}
