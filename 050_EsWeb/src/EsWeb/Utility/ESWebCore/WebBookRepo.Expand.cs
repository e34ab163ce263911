using CLDBCommon;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

using System.Web;

using System.Xml;
using System.Data;
using System.Net.NetworkInformation;
using EsWeb;
using EsWeb.Models;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo: ESBaseObj
    {
        #region web函数

#if false // copy: the built one stands in 011_ESWeb10
        private void expandArrV0_R(List<List<cell>> arrTab, int baseRC, int insertNum, bool insertBlankRow = true)
        {
            List<cell> row = Util.GetRow(arrTab, baseRC);
            List<cell> newRow = Util.Clone(row);
            string arrMerged = "";  //利用逗号分隔的字符串来存储已经处理过的数据
            for (int c = 1; c <= newRow.Count; c++)
            {
                var rr = Util.GetCell(newRow, c);
                // arrMerged holds the columns already handled, so a merge spanning several columns
                // is processed once.
                if (!Pubfunc.f_itemExists(c.ToString(), arrMerged, ","))
                {
                    if (!string.IsNullOrEmpty(rr.rowSpan) || !string.IsNullOrEmpty(rr.mergedR))
                    {
                        expandArrV0_setMergeR(rr, arrTab, row, newRow, ref arrMerged, baseRC, c, insertNum);
                    }
                }
                if (insertBlankRow)
                {
                    if (!string.IsNullOrEmpty(rr.v)) rr.v = "";
                    if (!string.IsNullOrEmpty(rr.txt)) rr.txt = "";
                    rr.src = null;
                    if (!string.IsNullOrEmpty(rr.sOld))
                        if (rr.s == Util.Val(editStyle.cantEdit)) rr.s = rr.sOld;
                    rr.fp = "";
                }
            }
            int Start = baseRC;
            Start += 1;
            // Inserting at the same Start from the highest i down leaves copy i at Start + i - 1.
            // Its mergedR offset therefore grows by i. Example: mergedR 2 and insertNum 3 give 3,
            // 4 and 5.
            for (int i = insertNum; i > 0; i--)
            {
                List<cell> arrTrNew = Util.Clone(newRow);
                foreach (var item in arrMerged.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries).Select(it => Util.GetCell(arrTrNew, int.Parse(it))))
                {
                    item.mergedR = (int.Parse(item.mergedR) + i).ToString();
                }
                Util.InsertRow(arrTab, Start, arrTrNew);
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void expandArrV0_C(List<List<cell>> arrTab, int baseRC, int insertNum, bool insertBlankRow = true)
        {
            int Start = baseRC;
            Start += 1;
            string arrMerged = "";
            int rIndex = 0;
            bool isMerged = false;
            foreach (List<cell> item in arrTab)
            {
                isMerged = false;
                cell c = Util.Clone(Util.GetCell(item, baseRC));
                if (!string.IsNullOrEmpty(c.colSpan) || !string.IsNullOrEmpty(c.mergedC) || !string.IsNullOrEmpty(c.mergedR))
                {
                    isMerged = expandArrV0_setMergeC(c, arrTab, item, ref arrMerged, rIndex, baseRC, insertNum);
                }
                if (insertBlankRow)
                {
                    c.v = "";
                    c.txt = "";
                    c.src = null;
                    if (c.sOld != null)
                        if (c.s == Util.Val(editStyle.cantEdit)) c.s = c.sOld;
                    c.fp = "";
                }
                for (int i = insertNum; i >= 1; i--)
                {
                    var c1 = Util.Clone(c);
                    if (isMerged) c1.mergedC = c1.mergedC + i;
                    Util.InsertCell(item, Start, c1);
                }
                rIndex += 1;
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void MoveArrV0_R(List<List<cell>> arrTab, int from, int to)
        {
            List<cell> row = Util.GetRow(arrTab, from);
            List<cell> newRow = Util.Clone(row);
            // The copy is inserted before the original is removed. When to is at or after from,
            // the original is still at from - 1.
            Util.InsertRow(arrTab, to + 1, newRow);
            arrTab.RemoveAt(from - 1);
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public void DelRC(string insertFlag/*r|c*/,int delNum, int baseRc = 0, int fldId = 0, int sh = 0, int r = 0, int c = 0 ,bool unMergeDone = false)
        {
            XmlElement moTbNode; 
            if (fldId == 0)
            {
                // sh, r and c are 0-based here. Template attributes are 1-based.
                string path = string.Format("t/f[@sh='{0}' and @r1<={1} and {1}<=@r2 and @c1<={2} and {2}<=@c2 ]", sh + 1, r + 1, c + 1);
                XmlNode fNode = moTsNode.SelectSingleNode(path);
                moTbNode = (XmlElement)fNode.ParentNode;
                // An fldId passed in takes priority. Otherwise the field covering sh, r and c is
                // used.
                fldId = Util.GetAttributeInt(fNode, "i");  //如果不传入fldId，则r,c需要传入，根据r,,c的位置确定fldId。优先使用fldId。
            }
            else
            {
                XmlNode fNode = moTsNode.SelectSingleNode("t/f[@i=" + fldId + "]");
                moTbNode = (XmlElement)fNode.ParentNode;
                sh = Util.GetAttributeInt(moTbNode, "sh") - 1;
            }
            XlField fCurr = m_oTabs.GetFld(fldId); XlTable tCurr = fCurr.Parent;
            int start = Util.GetAttributeInt(moTbNode, insertFlag + "1");
            int end = Util.GetAttributeInt(moTbNode, insertFlag + "2");
            if (moTbNode.GetAttribute("s") == Util.Val(CESEnum_TabStyle.Cross))
            {
                // A cross table's record range comes from its hm=0 field, not from the table.
                XmlNode tNode = moTbNode.SelectSingleNode("f[@hm=0]");
                start = Util.GetAttributeInt(tNode, insertFlag + "1");
                end = Util.GetAttributeInt(tNode, insertFlag + "2");
            }
            // Clamps into the record range. Example: start 5, end 10, baseRc 3 and delNum 8 become
            // baseRc 5 and delNum 6.
            if (baseRc < start) baseRc = start;
            if ((end - baseRc + 1) < delNum) delNum = end - baseRc + 1;
            bool isMerged = false;
            // The template step runs only when the record count is not exactly 2. The grid step
            // below runs in every case.
            if (end - start + 1 != 2)//最多留一条记录space
            {
                int tmpRc = baseRc; int tmpIns = delNum;
                if (tmpRc == start)
                {
                    tmpRc += 1;
                    if (end - tmpRc + 1 < tmpIns) tmpIns = end - tmpRc + 1;
                }
                // Keeps the template from losing its edge records: a deletion that would reach the
                // last record shifts back one, or shrinks by one when it starts on the second
                // record. Example: start 5, end 10, baseRc 5, delNum 6 gives tmpRc 6 and tmpIns 4,
                // so only 6..9 go and 5 and 10 stay.
                if (end - tmpRc + 1 == tmpIns) { if (tmpRc == start + 1) tmpIns -= 1; else tmpRc -= 1; }
                //只留1行
                if (!unMergeDone)
                {
                    // A cross table is deleted through its row sub-table "_1" or column sub-table
                    // "_2".
                    if (tCurr.IsCross) tCurr = this.m_oTabs.GetByName("T" + moTbNode.GetAttribute("i") + "_" + (insertFlag == "r" ? "1" : "2"));
                    if (tCurr == null) throw new Exception("数据表T" + moTbNode.GetAttribute("i") + "不存在");
                    // Merges are undone before the template is rewritten and rebuilt after it.
                    // With unMergeDone set, isMerged stays false and no rebuild happens here.
                    foreach (var f in tCurr.Flds.Where(it => it.IsMerge))
                    {
                        xl_UnMerge(f.Rng, tCurr.Tab.Style); isMerged = true;
                    }
                }
                string newKk = "";
                string insertRC = TpXml;
                // A negative count makes the expansion delete tmpIns records.
                m_oWebContentHelper.ExpandTableForWeb(this.thisBook.kk, ref insertRC, tCurr.TabId, ref newKk, ref thisBook.PrintProp, - tmpIns, insertFlag, ref tmpRc, baseRc);
                //该函数会维护printProp
                this.LoadTpRoot(insertRC);
                this.m_oWebContentHelper.UpdFsDeepth(thisBook.kk, m_hAllFormula);
            }
            {
                int start4Mv_A = (baseRc);
                // Caps the cell-grid deletion so two records always remain. Example: start 5, end
                // 10, delNum 6 gives Math.Min(6, 4) = 4.
                int end4Mv_A = Math.Min(delNum, end - start + 1 - 2);
                int separateSpace = 0;
                int mergeSpace = 0;
                // When the deletion starts on the first record and was capped, that record is
                // cleared by clearRow instead of removed.
                if (start4Mv_A == start && end4Mv_A < delNum) separateSpace = start;
                // When the deletion reaches the last record from the first or second record, the
                // record left at end - end4Mv_A is cleared instead of removed.
                if (baseRc + delNum - 1 >= end && start4Mv_A <= start + 1) mergeSpace = end - end4Mv_A;
                try
                {
                    if (insertFlag == "r") this.delRowInArrV(sh, start4Mv_A, end4Mv_A);
                    else this.delColInArrV(sh, start4Mv_A, end4Mv_A); //上行下列右列不变
                    if (separateSpace > 0 || mergeSpace > 0)
                    {
                        List<int> rcLst = new List<int>();
                        if (separateSpace > 0) rcLst.Add(separateSpace);
                        if (mergeSpace > 0) rcLst.Add(mergeSpace);
                        this.clearRow(tCurr, rcLst);
                    }
                    if (isMerged)
                    {
                        foreach (var f in tCurr.Flds)
                        {
                            if (f.IsMerge) xl_setMergeByMergeDepend(f);
                        }
                        isMerged = false;
                    }
                    // The sheet attribute is 1-based, unlike sh.
                    int shIdx = Util.GetAttributeInt(moTbNode, "sh");
                    calFormulasOnExpened(false, insertFlag, start4Mv_A, end4Mv_A, shIdx);
                }
                catch (Exception e)
                {
                    throw e;
                }
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public XlRng GetFldRng(int fldId)
        {
            XmlNode f = moTsNode.SelectSingleNode("t/f[@i=" + fldId + "]");
            return new XlRng()
            {
                r1 = Util.GetAttributeInt(f, "r1"),
                c1 = Util.GetAttributeInt(f, "c1"),
                r2 = Util.GetAttributeInt(f, "r2"),
                c2 = Util.GetAttributeInt(f, "c2"),
                sheetIdx = Util.GetAttributeInt(f.ParentNode, "sh")
            };

        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public XlRng GetTabRng(int tabId)
        {
            XmlNode f = moTpRoot.SelectSingleNode("ts/t[@i=" + tabId + "]");
            return new XlRng()
            {
                r1 = Util.GetAttributeInt(f, "r1"),
                c1 = Util.GetAttributeInt(f, "c1"),
                r2 = Util.GetAttributeInt(f, "r2"),
                c2 = Util.GetAttributeInt(f, "c2"),
                sheetIdx = Util.GetAttributeInt(f, "sh")
            };
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void clearRow(XlTable tab, List<int> rowLst)
        {
            foreach (XlField f in tab.Flds)
            {
                var rng = f.Rng.Clone();
                foreach (int r in rowLst)
                {
                    // For Lr tables each entry is a row; otherwise it is a column. Every field in
                    // the table is cleared on that line.
                    if (tab.Style == CESEnum_TabStyle.Lr)
                    {
                        rng.r1 = r;
                        rng.r2 = r;
                    }
                    else
                    {
                        rng.c1 = r;
                        rng.c2 = r;
                    }
                    ClearRngVal(f, rng);
                }
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public bool ClearRngVal(XlField f, XlRng xlRng, bool unlockRng = false, bool clearVal = true, bool clearDD = false)
        {
            var ret = false;
            var t = f.BaseType;
            List<Tuple<string, int, int>> mediaLst = new List<Tuple<string, int, int>>();
            int iSheet = xlRng.sheetIdx - 1; List<List<cell>> tab = m_oXlBookData.cells[iSheet];
            for (int rr = xlRng.r1; rr <= xlRng.r2; rr++)
            {
                for (int cc = xlRng.c1; cc <= xlRng.c2; cc++)
                {
                    cell xlCell = tab[rr - 1][cc - 1];
                    // Only unmerged cells and merge masters are touched. Covered cells never hold
                    // their own value.
                    if (string.IsNullOrEmpty(xlCell.mergedR) && string.IsNullOrEmpty(xlCell.mergedC))
                    {
                        string oldVal = xlCell.v;
                        // && binds tighter than ||, so a cell is processed when it has a value to
                        // clear, or when unlockRng or clearDD is set.
                        if (clearVal && !string.IsNullOrEmpty(oldVal) || unlockRng || clearDD)
                        {
                            // A picture or file value is recorded before oldVal is blanked, so its
                            // stored row can be deleted below.
                            if (clearVal && !string.IsNullOrEmpty(oldVal)) { ret = true; if (t == CESEnum_BaseType.esBaseTypePic || t == CESEnum_BaseType.FilePath) mediaLst.Add(new Tuple<string, int, int>(oldVal, rr, cc)); oldVal = ""; if (!string.IsNullOrEmpty(xlCell.src)) xlCell.src = null; }
                            ProcOneCell_(ref ret, xlCell, oldVal, f, false, iSheet, rr, cc, false, false, "", 0, unlockRng, clearDD);
                        }
                    }
                }
            }
            //多媒体要删除清空的值
            if (t == CESEnum_BaseType.esBaseTypePic || t == CESEnum_BaseType.FilePath)
            {
                if (mediaLst.Count > 0)
                {
                    // Stored media rows are matched on book kk, the old value, and the row and
                    // column of the cell.
                    string tabName = t == CESEnum_BaseType.esBaseTypePic ? "case_pic" : "case_link";
                    cESParams ap = new cESParams();
                    foreach (Tuple<string, int, int> tuple in mediaLst)
                    {
                        ap.SetText(0, "kk", thisBook.kk); ap.SetText(1, "name", tuple.Item1); ap.SetInt(2, "r", tuple.Item2); ap.SetInt(3, "c", tuple.Item3);
                        m_oLocalDba.DeleteTable(tabName, ap);
                        // The same parameter slots are refilled on each pass, so they are cleared
                        // after each delete.
                        ap.Clear();
                    }
                    
                }
            }
            return ret;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void delRowInArrV(int sh, int baseRC, int delNum)
        {
            List<List<cell>> tabCells = m_oXlBookData.cells[sh];
            int mergeRowMinC1 = m_oXlBookData.sheets[sh].rngMergedRowMinC1;
            int mergeRowMaxC2 = m_oXlBookData.sheets[sh].rngMergedRowMaxC2;
            cell rr;
            List<int> merged = new List<int>(); List<int> remerged = new List<int>();
            //下方
            if (baseRC - 1 >= 0 && mergeRowMinC1 > 0)
            {
                List<cell> baseRow = tabCells[baseRC - 1];
                for (int c = mergeRowMinC1; c <= mergeRowMaxC2; c++)
                {
                    if (merged.Contains(c)) continue;
                    var rrCell = baseRow[c];
                    if (string.IsNullOrEmpty(rrCell.rowSpan) && string.IsNullOrEmpty(rrCell.mergedR)) continue;
                    if (rrCell.rowSpan != null) rr = rrCell;
                    else
                    {
                        rr = tabCells[baseRC - 1 - int.Parse(rrCell.mergedR)][c];
                        //合并行可以分属两个区域。先解决下方区域的合并单元格取消合并，然后再解决上方区域的合并单元格取消合并
                        //分割线在合并行的中间，不处理
                        if (baseRC - 1 - int.Parse(rrCell.mergedR) + int.Parse(string.IsNullOrEmpty(rr.rowSpan) ? "1" : rr.rowSpan) - 1 < baseRC) continue;
                    }
                    int mergeCols = (rr.colSpan == null ? 1 : int.Parse(rr.colSpan)) - 1;
                    for (int i = 0; i <= mergeCols; i++)
                    {
                        merged.Add(c + i);
                    }
                    int mergeRows = Util.IntVal(rr.rowSpan, 0); int upBoardInSpan = mergeRows - Util.IntVal(rrCell.mergedR, 0) - delNum - 1;
                    // The master shrinks by delNum. A span of 1 or less is stored as null, meaning
                    // unmerged.
                    mergeRows -= delNum; rr.rowSpan = mergeRows > 1 ? mergeRows.ToString() : null;
                    // If the merge still reaches below the deleted block, the covered cells there
                    // get their offset reduced by delNum.
                    if (upBoardInSpan > 0)
                    {
                        for (int i = 0; i <= mergeCols; i++)
                        {
                            remerged.Add(c + i);
                        }
                        //需要另做一个合并单元格
                        for (int r = 0; r <= upBoardInSpan - 1; r++)
                        {
                            for (int cIdx = 0; cIdx <= mergeCols; cIdx++)
                            {
                                tabCells[baseRC + delNum + r][c + cIdx].mergedR = (Util.IntVal(rrCell.mergedR, 0) - delNum).ToString();
                            }
                        }
                    }
                }
            }
            //上方 
            if (baseRC + delNum <= tabCells.Count - 1 && mergeRowMinC1 > 0)
            {
                List<cell> baseRow = tabCells[baseRC + delNum];
                for (int c = mergeRowMinC1; c <= mergeRowMaxC2; c++)
                {
                    // Columns re-indexed by the first pass are skipped here.
                    if (remerged.Contains(c)) continue;
                    rr = baseRow[c];
                    if (!string.IsNullOrEmpty(rr.mergedR))
                    {
                        //取得主要位置
                        var rMaster = tabCells[baseRC + delNum - Util.IntVal(rr.mergedR, 0)][c];
                        int mergeCols = Util.IntVal(rMaster.colSpan, 1) - 1;
                        for (int i = 0; i <= mergeCols; i++) remerged.Add(c + i);
                        int mergeRows = Util.IntVal(rMaster.rowSpan, 0); int deltaRows = mergeRows - Util.IntVal(rr.mergedR, 0);
                        // The old master keeps mergedR rows. deltaRows counts the rows handed to
                        // the new master, e.g. rowSpan 5 and mergedR 3 give 2.
                        mergeRows -= Util.IntVal(rr.mergedR, 0); rMaster.rowSpan = mergeRows > 1 ? mergeRows.ToString() : null;
                        // The merge is split at the first surviving row. That cell becomes a new
                        // master and is blanked so it does not repeat the old master's content.
                        baseRow.Remove(rr);
                        rr = Util.Clone(rMaster); rr.v = ""; rr.txt = ""; rr.src = null;
                        baseRow.Insert(c, rr);
                        //重新导引合并单元格
                        for (int i = 0; i <= deltaRows - 1; i++)
                        {
                            for (int col = 0; col <= mergeCols; col++)
                            {
                                tabCells[baseRC + delNum + i][c + col].mergedR = i == 0 ? null : i.ToString();
                            }
                        }
                    }
                }
            }
            // Rows are removed only after both passes, so every index above still refers to the
            // layout before deletion.
            tabCells.RemoveRange(baseRC - 1, delNum);
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void delColInArrV(int sh, int baseRC, int delNum)
        {
            List<List<cell>> tabCells = m_oXlBookData.cells[sh];
            int mergeColMinR1 = m_oXlBookData.sheets[sh].rngMergedColMinR1;
            int mergeColMaxR2 = m_oXlBookData.sheets[sh].rngMergedColMaxR2;
            //取得可能参与上方左右跨越合并单元格以及解除跨越问题的合并单元格
            List<int> merged = new List<int>(); List<int> remerged = new List<int>();
            cell rr;
            //合并列的上方是否有合并单元格
            if (baseRC - 1 >= 0 && mergeColMinR1 > 0)
            {
                for (int r = mergeColMinR1; r <= mergeColMaxR2; r++)
                {
                    if (merged.Contains(r)) continue;
                    List<cell> tabRow = tabCells[r];
                    cell rrCell = tabRow[baseRC - 1];
                    if (string.IsNullOrEmpty(rrCell.colSpan) && string.IsNullOrEmpty(rrCell.mergedC)) continue;
                    if (!string.IsNullOrEmpty(rrCell.colSpan)) { rr = rrCell; }
                    else
                    {
                        rr = tabCells[r][baseRC - 1 - Util.IntVal(rrCell.mergedC, 0)];
                        if (baseRC - 1 - Util.IntVal(rrCell.mergedC, 0) + Util.IntVal(rr.colSpan, 0) - 1 < baseRC) continue;
                    }

                    //从这一行开始算起，到哪几行，最大合并列
                    int mergeRows = Util.IntVal(rr.rowSpan, 1) - 1;
                    for (int i = 0; i <= mergeRows; i++) merged.Add(r + i);
                    //右侧未分割开多少格，保存合并
                    int mergeCols = Util.IntVal(rr.colSpan, 0); int leftBoardInSpan = mergeCols - Util.IntVal(rrCell.mergedC, 0) - delNum;
                    // The master narrows by delNum. A span of 1 or less is stored as null.
                    mergeCols -= delNum; rr.colSpan = mergeCols > 1 ? mergeCols.ToString() : null;
                    // Covered cells right of the deleted block get their offset reduced by delNum.
                    if (leftBoardInSpan > 0)
                    {
                        for (int i = 0; i <= mergeRows; i++) remerged.Add(r + i);
                        for (int i = 0; i <= mergeRows; i++)
                        {
                            for (int c = 0; c < leftBoardInSpan; c++)
                            {
                                rrCell = tabCells[r + i][baseRC + delNum + c];
                                rrCell.mergedC = (Util.IntVal(rrCell.mergedC, 0) - delNum).ToString();
                            }
                        }
                    }
                }
            }
            //合并列的下方是否有合并单元格
            if (baseRC + delNum <= tabCells[mergeColMinR1].Count - 1 && mergeColMinR1 > 0)
            {
                for (int r = mergeColMinR1; r <= mergeColMaxR2; r++)
                {
                    if (remerged.Contains(r)) continue;
                    List<cell> tabRow = tabCells[r];
                    rr = tabCells[r][baseRC + delNum];
                    if (!string.IsNullOrEmpty(rr.mergedC))
                    {
                        //取得主要位置
                        var rMaster = tabRow[baseRC + delNum - Util.IntVal(rr.mergedC, 0)];
                        int mergeRows = Util.IntVal(rMaster.rowSpan, 1) - 1;
                        for (int i = 0; i <= mergeRows; i++) remerged.Add(r + i);
                        int mergeCols = Util.IntVal(rMaster.colSpan, 0); int deltRows = mergeCols - Util.IntVal(rr.mergedC, 0);
                        // The old master keeps mergedC columns. The clone at the first surviving
                        // column takes over the rest, with its covered cells renumbered from 1.
                        mergeCols -= Util.IntVal(rr.mergedC, 0); rMaster.colSpan = mergeCols > 1 ? mergeCols.ToString() : null;
                        tabRow.Remove(rr);
                        rr = Util.Clone(rMaster); rr.v = ""; rr.txt = ""; rr.src = null;
                        tabRow.Insert(baseRC + delNum, rr);
                        //重新导引合并单元格
                        for (int i = 0; i <= mergeRows; i++)
                        {
                            List<cell> tabRow1 = tabCells[r + i];
                            for (int j = 0; j <= deltRows - 1; j++)
                            {
                                rr = tabRow1[baseRC + delNum + j];
                                rr.mergedC = j == 0 ? null : j.ToString();
                            }
                        }
                    }
                }
            }
            int rowNum = tabCells.Count; 
            for(int j= 0; j< rowNum;j++)
            {
                // Columns are removed from every row, and only after the merge passes have read
                // the old layout.
                tabCells[j].RemoveRange(baseRC - 1, delNum);
            }
            
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal void Rule_delMarkedInLocalDB(XlTable t)
        {
            cESParams p = new cESParams();
            p.SetText(0, "kk", thisBook.kk);
            // Removes every row marked 1 for this book from the table's local copy.
            string sql = "delete from " + t.LocalName + " where kk=? and mark=1 ";
            m_oLocalDba.ExecSql(ref sql, p);
        }
#endif
        #endregion
        #region 内部公共函数
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Turns the object's error description into an exception.
        /// </summary>
        private void EchoErr(ESBaseObj obj)
        {
            throw new Exception(obj.ErrDescription);
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 公用函数
        /// </summary>
        /// <param name="sheetId"></param>
        /// <param name="r1"></param>
        /// <param name="c1"></param>
        /// <param name="r2"></param>
        /// <param name="c2"></param>
        /// <param name="f"></param>
        /// <param name="style"></param>
        /// <param name="t"></param>
        /// <param name="singleFld"></param>
        /// <returns></returns>
        internal bool  CheckCellInFld(int sheetId, int r1, int c1, int r2, int c2, ref XlField f, ref CESEnum_TabStyle style, ref XlTable t, ref bool singleFld)
        {
            // The first overlapping field wins, so the order of xlTables and Flds decides. If
            // nothing overlaps, f, t and style are left unchanged and singleFld stays true.
            bool ret = false;
            singleFld = true;
            foreach (XlTable t1 in this.xlTables)
            {
                if (t1.SheetId == sheetId)
                {
                    // A non-null t limits the search to that table.
                    if ((t == null) || (t1.TabId == t.TabId))
                    {
                        foreach (XlField f1 in t1.Flds)
                        {
                            var rr = f1.Rng;
                            if ((r1 <= rr.r2 && c1 <= rr.c2 && r2 >= rr.r1 && c2 >= rr.c1))
                            {
                                ret = true;
                                if (t1.Style == CESEnum_TabStyle.Cross)
                                {
                                    // Within a cross table, headMark 1 behaves as Lr, 2 as Lc, and
                                    // anything else as the cross body.
                                    if (f1.headMark == 1) style = CESEnum_TabStyle.Lr;
                                    else if (f1.headMark == 2) style = CESEnum_TabStyle.Lc;
                                    else style = CESEnum_TabStyle.Cross;
                                }
                                else style = t1.Style;
                                f = f1; t = t1; 
                                // True only when the queried range lies wholly inside the field.
                                singleFld = r1 >= rr.r1 && c1 >= rr.c1 && r2 <= rr.r2 && c2 <= rr.c2;
                                return ret;
                            }
                        }
                    }
                }
            }
            return ret;
        }
#endif
        #endregion
        #region 内部规则函数
#if false // copy: the built one stands in 011_ESWeb10
        internal int Rule_insBatch(XlTable t, string insBatch)
        {
            // insBatch holds "position:count" pairs. Example: "2:3" on an Lr table with r1 10
            // inserts 3 records at row 11.
            List<KeyValuePair<string, string>> recordPos = Util.ToKeyValuePair(insBatch, ",", ":");
            XmlNode moTbNode = moTsNode.SelectSingleNode("t[@i='" + t.TabId + "']");
            int insertSum = 0;
            foreach (KeyValuePair<string, string> kvPair in recordPos)
            {
                int sepPos = int.Parse(kvPair.Key); int insertNum = int.Parse(kvPair.Value);
                int baseRC = (t.Style == CESEnum_TabStyle.Lr ? t.Rng.r1 : t.Rng.c1) + sepPos - 1; //本函数处理都有r1有定义
                ExpandForm((t.Style == CESEnum_TabStyle.Lr ? "r" : "c"), insertNum, baseRC, moTbNode, false, false);
                insertSum += insertNum;
            }
            // An empty batch returns 0 without touching MaxRn.
            if (insertSum == 0) return insertSum;
            t.MaxRn = t.MaxRn + insertSum;
            return insertSum;
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal void ExpandRng(XlRng rng, CESEnum_TabStyle style, int recordNum)
        {
            // Only Lr and Lc ranges grow. Other styles are returned unchanged.
            if (style == CESEnum_TabStyle.Lr) { rng.r2 = rng.r2 + recordNum; return; }
            if (style == CESEnum_TabStyle.Lc) { rng.c2 = rng.c2 + recordNum; return; }
        }
#endif
        /// <summary>
        /// 规则中包含的字段
        /// </summary>
        /// <param name="spec"></param>
        /// <returns></returns>
        private List<int> GetSpecPara(string spec)
        {
            //Params/Param[ESParamName,ESParamVal]/@paramsymbol,paramsign,paramval
            List<int> fldLstFromSpec = new List<int>();
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(spec);
            var nodes = doc.SelectNodes("//params/param[@paramsymbol=7]");
            foreach (XmlNode f in nodes)
            {
                // Takes the first run of digits in paramname. A name without digits adds 0.
                fldLstFromSpec.Add(Util.IntVal(System.Text.RegularExpressions.Regex.Match(Util.GetAttribute(f, "paramname"), @"\d+").Value, 0));
            }
            // Ids from both sources are appended, so one field can appear twice.
            List<XmlNode> flds = doc.SelectNodes("//rtts/t/f").Cast<XmlNode>().ToList();
            foreach (var f in flds)
            {
                fldLstFromSpec.Add(Util.GetAttributeInt(f, "id"));
            }
            return fldLstFromSpec;
        }
        internal List<int> GetTriggerFlds(string op, string ruleSpec)
        {
            // Returns null rather than an empty list when op lacks AfterInput, so callers must
            // check for null.
            if (!Util.HasIntersection(op, ((int)Enum_esRuleOp.eFill_Auto).ToString(), ",")) return null;
            var fLstRtn = GetSpecPara(ruleSpec);
            return fLstRtn;
        }

        /// <summary>
        /// 获取书本规则初始化Rule
        /// </summary>
        private void InitRules_()
        {
            thisBook.RulesParam =  Rules.GetInputParaInRules(this.m_oRuleQrys);
            var ruleQrys = this.m_oRuleQrys.Select(r => new CaseBookRule()
            {
                Id = r.RuleId,
                Name = r.RuleName,
                Type = r.RuleType,
                Op = r.Op,
                FillFlds = r.FillManner.Select(f => f.RtfIdDest).ToList()
            });
            var ruleUpds = this.m_oRuleUpds.Select(r => new CaseBookRule()
            {
                Id = r.RuleId,
                Name = r.RuleName,
                Type = r.RuleType,
                Op = r.Op
            });
            var ruleAll = ruleQrys.Union(ruleUpds);
            thisBook.RulesAll = new List<CaseBookRule>(ruleAll);

            // Manual rules are query rules with Menulike that are not AppVBA, plus update rules
            // with Manul, all ordered by AppOrder.
            var ruleManuls = this.m_oRuleQrys.Where(r => Util.HasIntersection(r.Op, ((int)Enum_esRuleOp.eFill_Manual).ToString(), ",") && !r.AppVBA).Cast<cRuleBase>().
                Union(this.m_oRuleUpds.Where(r => Util.HasIntersection(r.Op, ((int)Enum_esRuleOp.eUpd_Manual).ToString(), ","))).OrderBy(r => r.AppOrder).Select(r => new CaseBookRuleManul()
                {
                    Id = r.RuleId,
                    Name = r.RuleName,
                    Hide = r.AppHide,
                    Menu = r.AppMenu,
                    Type = r.RuleType,
                    Desc = r.AppHide ? "" : Util.ToJsonNode(r.RuleDesc)
                });
            thisBook.RulesManul = new List<CaseBookRuleManul>(ruleManuls);
            var rulesIntervals = this.m_oRuleQrys.Where(r => Util.HasIntersection(r.Op, ((int)Enum_esRuleOp.eFill_Interval).ToString(), ",")).Select(r => new CaseBookRuleInterval()
            {
                Id = r.RuleId,
                Name = r.RuleName,
                Sec = r.IntervalUnit == CESEnum_TimeUnit.tuMinute ? r.HInterval * 60 : r.HInterval,
                HasStopCond = string.IsNullOrEmpty(r.StopCondText) ? false : true,
                CanStart = string.IsNullOrEmpty(r.StartCondText) || ExecStartCond(r.RuleId)
            });
            thisBook.RulesInterval = new List<CaseBookRuleInterval>(rulesIntervals);
            var rulesPreSave = this.m_oRuleQrys.Where(r => Util.HasIntersection(r.Op, ((int)(thisBook.IsNew ? Enum_esRuleOp.eFill_PreSave_new : Enum_esRuleOp.eFill_PreSave_upd)).ToString(), ",")).Select(r => new CaseBookRule()
            {
                Id = r.RuleId,
                Name = r.RuleName
            });
            thisBook.RulesPreSave = new List<CaseBookRule>(rulesPreSave);
            if (thisBook.isWps)
            {
                // The open-time op is that of a book that is not new; the temp-saved book's op is added
                // when the book was temp-saved.
                string op = ((int)Enum_esRuleOp.nonNewBook).ToString() + (thisBook.WiIsTempSaved ? "," + ((int)Enum_esRuleOp.tmpSaveBook).ToString() : "");
                if (thisBook.IsNew) op = ((int)Enum_esRuleOp.NewBook).ToString();
                // Read-only overrides the new-book op because it is applied last.
                if(thisBook.IsReadOnly) op = ((int)Enum_esRuleOp.ReadOnlyBook).ToString();
                var rulesOnOpen = this.m_oRuleQrys.Where(r => Util.HasIntersection(r.Op, op, ",")).Select(r => new CaseBookRule()
                {
                    Id = r.RuleId,
                    Name = r.RuleName,
                    Type = r.RuleType
                });

                thisBook.RulesOnOpen = new List<CaseBookRule>(rulesOnOpen);
                // Save-time update rules are listed only for writable books.
                if (!thisBook.IsReadOnly)
                {
                    string opBit2 = ((int)Enum_esRuleOp.eSave).ToString();
                    if (thisBook.IsNew) opBit2 += ","+((int)Enum_esRuleOp.eSave_FstSave).ToString();
                    // Derived-op rules always qualify. Others qualify only with a non-negative
                    // RuleId and a match on the open-time op.
                    var updRules = this.m_oRuleUpds.Where(r => Util.HasIntersection(r.Op, opBit2, ",") ||( Util.IntVal(r.RuleId) >= 0 && Util.HasIntersection(r.Op, op, ","))).Select(r => new CaseBookRule()
                    {
                        Id = r.RuleId,
                        Name = r.RuleName,
                        Type = r.RuleType
                    });
                    thisBook.MailRulesOnSave = new List<CaseBookRule>(updRules);
                }

            }


        }
        #endregion
    }
}
