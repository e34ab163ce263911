/*
 * Grows and shrinks the dynamic row/column areas of a web book and keeps everything tied to them
 * consistent. ExpandForm inserts and DelRC deletes. Both first undo logical merges, then resize
 * the template XML through m_oWebContentHelper.ExpandTableForWeb and reload it with LoadTpRoot.
 * They then edit the per-sheet 2D cell array in m_oXlBookData.cells, re-merge, and recalculate
 * formulas. In that array, merge heads carry rowSpan/colSpan and covered cells carry
 * mergedR/mergedC, their distance to the head; every insert or delete keeps those offsets in step.
 * Smaller helpers read field and table ranges, clear cells and their local picture/link rows,
 * hit-test fields, and run batch insertions.
 */
using CLDBCommon;
using ESCore;
using EsWeb.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// 对应Framework单书对象的简易版
    /// </summary>
    public partial class WebBookRepo : ESBaseObj
    {
        /// <summary>
        /// 插入多行或多列数据后,重新计算局部范围公式和条件格式
        /// </summary>
        public void ExpandForm(
           string insertFlag,
           int insertRowNum,
           int CopyFromRc,
           XmlNode tNode,
           bool insertBlankRow = true, bool CallOnOpenCase = false
           , bool atFstRowBottom = true
           )
        {

            // The sh attribute counts sheets from 1; subtracting 1 gives the zero-based index used
            // for m_oXlBookData.sheets and cells.
            var sheetId = Util.GetAttributeInt(tNode, "sh", 0) - 1;
            var tId = Util.GetAttributeInt(tNode, "i", 0);

            var blankNactPat = false;
            int bottomRC;
            // Tables whose s attribute is "1" keep their end bound (r2 or c2, picked by
            // insertFlag) on the table node; other tables read it from their child field marked
            // hm=0.
            if (Util.GetAttribute(tNode,"s") == "1" || Util.GetAttribute(tNode, "s") == "1")
            {
                bottomRC = Util.GetAttributeInt(tNode, insertFlag + "2", 0);
            }
            else
            {
                bottomRC =Util.GetAttributeInt( tNode.SelectSingleNode("f[@hm=0]"), insertFlag + "2", 0);
            }
            // 如果 扩展的新行/列（CopyFromRc）在 当前数据区的尾部： 则表示是报送数据正常追加在表的末尾行/列，不用另外填写，全部用空白，即使模板上新行（紧跟着第几行后一行） 有公式，也不应按那个
            // 肯定在CopyFromRc 是**报送数据明细**【尾部】新增
            if (CopyFromRc == 0) CopyFromRc = bottomRC - 1;

            // A CopyFromRc of 0 has just been replaced by bottomRC - 1. Copying from the last
            // row/column itself means appending after the data, so ExpandTableForWeb is told to
            // use a blank pattern instead of the template's next row.
            if (CopyFromRc == bottomRC) blankNactPat = true;
            // 新复制一行来扩展时，从模板的哪个基准行开始拷贝（是在第几行的哪个行前后，这时候还没插入新行呢，所有取值是  比真实的多1）
            var offset = CopyFromRc;
            // The template has not grown yet, so a base inside the area is advanced by one: with
            // bottomRC 10, CopyFromRc 5 gives offset 6, while 10 stays 10. offset then goes by ref
            // into ExpandTableForWeb.
            if (offset < bottomRC) offset = offset + 1;
            // 【二维动态行列，报文上传里特殊性】
            //   由于wen.ts是动态生成的，不用在报文上传ADO里特别处理，
            //   只在模板只有一个固定的行，但数据区是由多行动态生成，
            //   因为固定的行由多个“逻辑列” 做了 合并 cell组成，而动态的不用，
            //   在  动态生成行时， 会比较合并状态 来决定动态行是否合并或去合并
            var mfStr = m_oTabs.GetIsMergeFldsOnRC(insertFlag, offset);
            var Umfed = false;
            if (!string.IsNullOrEmpty(mfStr))
            {
                Umfed = UnmergeOrMergeFlds(mfStr, true); //先反合并掉
            }

            ESWebAllFormula xwAllFormula = new ESWebAllFormula();

            var newTpId = tId;
            var newTabTk = "";
            // The template is resized as a string: ExpandTableForWeb rewrites tmpXml (and may fill
            // newTabTk), and LoadTpRoot below reloads the template from it.
            var tmpXml = moTpRoot.OuterXml;

            m_oWebContentHelper.ExpandTableForWeb(thisBook.kk, ref tmpXml,
                newTpId, ref newTabTk,
                ref thisBook.PrintProp, insertRowNum,
                insertFlag, ref offset, 
                CopyFromRc, blankNactPat, "");

            // Sheet dimensions are sampled before the reload so the growth it causes can be
            // measured afterwards.
            var row = m_oXlBookData.sheets[sheetId].rows;
            var cols = m_oXlBookData.sheets[sheetId].cols;
            //取数
            LoadTpRoot( tmpXml);

            m_oWebContentHelper.UpdFsDeepth(thisBook.kk, xwAllFormula);
            var rowAfterInc = m_oXlBookData.sheets[sheetId].rows;
            // incRow/incCol give how far the sheet grew through the template, which can be more
            // than insertRowNum.
            var incRow = rowAfterInc - row;

            var colAfterInc = m_oXlBookData.sheets[sheetId].cols;
            var incCol = colAfterInc - cols;
            // 合并逻辑列中含有的多物理列，
            // 取消物理合并的重置操作：按形式对原cell的style重置＝ 添加逻辑列物理合并属性，反序列化时调用merge去合并.如上。
            // 软件端由于模板只加载了一次，所以这样取消多物理列合并，后面直接调用是没问题的。以后考虑softsheet模板可重加载
            // XWeb 因为每次都要加载模板，所以必须在倒序2D数组 时重置cell属性值，模板加载时再重新加载逻辑合并列

            if (insertFlag == "r")
            {
                //要插入的行 比 扩展行要多，
                expandArrV0_R(m_oXlBookData.cells[sheetId], CopyFromRc, insertRowNum, insertBlankRow);
                // Growth beyond the request is filled with blank rows after the old end plus the
                // requested rows: with 20 rows, 2 requested and 3 grown, one blank row is added at
                // 22.
                if (incRow > insertRowNum)
                {
                    //copy row so add new row, default is blank
                    this.expandArrV0_R(m_oXlBookData.cells[sheetId], row + insertRowNum, incRow - insertRowNum, true);
                }
            }
            else
            {
                //要插入的行 比 扩展行要多，
                expandArrV0_C(m_oXlBookData.cells[sheetId], CopyFromRc, insertRowNum, insertBlankRow);
                // Same surplus handling for columns, counted from the old column total.
                if (incCol > insertRowNum)
                {
                    //copy row so add new row, default is blank
                    this.expandArrV0_C(m_oXlBookData.cells[sheetId], cols + insertRowNum, incCol - insertRowNum, true);
                }
            }
            // Only merges actually undone above are restored.
            if (Umfed) //再合并回来
                this.UnmergeOrMergeFlds(mfStr, false);

            if (!CallOnOpenCase)
            {
                // Recalculation is skipped when called while opening. At or past the bottom it
                // starts at CopyFromRc and covers one extra row/column; otherwise it starts after
                // the base. With bottomRC 10 and 2 inserted, CopyFromRc 10 gives index 10 and
                // count 3, CopyFromRc 5 gives index 6 and count 2.
                this.calFormulasOnExpened(isInsert: true, 
                    insertFlag: insertFlag,
                        insertIdx: (CopyFromRc >= bottomRC) ? CopyFromRc : CopyFromRc + 1, 
                        lNum: (CopyFromRc >= bottomRC) ? insertRowNum + 1 : insertRowNum, 
                        iSheetNo: sheetId + 1);
                this.calFormatConditions_All();
            }
            //扩展行中 有公式引用 扩展前的数据， 在bottomRC  小于 CopyFromRC 时（公式在数据区最后一行的下面，而不是数据区内），应填写到 扩展新行 上
            if (!atFstRowBottom)
                this.MoveArrV0_R(m_oXlBookData.cells[sheetId], CopyFromRc, CopyFromRc + insertRowNum);
        }

        /// <summary>
        /// Builds one template row from the row at baseRC, blanks it on request, and inserts
        /// insertNum copies right after baseRC. The comma list merged holds the columns that
        /// expandArrV0_setMergeR records, and those columns get a growing mergedR in each copy.
        /// </summary>
        private void expandArrV0_R(List<List<cell>> arrTab,  int baseRC, int insertNum, bool insertBlankRow = true)
        {
            List<cell> baseRow = arrTab.GetRow(baseRC);
            List<cell> newrow = baseRow.Clone();

            string merged = "";
            for (int col = 1; col <= newrow.Count; col++)
            {
                cell cellObj = newrow.GetCell(col);
                // A column already listed in merged is not handed to expandArrV0_setMergeR again,
                // so a merge spanning several columns is set up once.
                if (!Pubfunc.f_itemExists(col.ToString(), merged, ","))
                {
                    if (!string.IsNullOrEmpty(cellObj.rowSpan) || !string.IsNullOrEmpty(cellObj.mergedR))
                    {
                        //mergedR相关的初始化
                        expandArrV0_setMergeR(cellObj, arrTab, baseRow, newrow, ref merged, baseRC, col, insertNum);

                    }
                }
                //当需要插入空白行的时候， 如 转储表编辑保存时，动态转储行都隐藏，再添加信息
                if (insertBlankRow)
                {
                    // Blank insertion clears value, text and source, restores the saved style sOld
                    // when the cell is locked as cantEdit, and drops the formula.
                    if (!string.IsNullOrEmpty(cellObj.v)) cellObj.v = "";
                    if (!string.IsNullOrEmpty(cellObj.txt)) cellObj.txt = "";
                    cellObj.src = null;
                    if (!string.IsNullOrEmpty(cellObj.sOld) && cellObj.s == Util.Val(editStyle.cantEdit))
                        cellObj.s = cellObj.sOld;
                    cellObj.fp = ""; //插入新行把公式删掉,插入行没有公式，复制行如果没有把公式一起复制可以不用重设。
                }
            }

            int bottomRC = baseRC + 1;

            // Copies go in at the same index in descending i, so each pushes the earlier ones down
            // and the final order from the top is i = 1, 2, ... insertNum. A merged column whose
            // mergedR is 2 therefore reads 3, 4, 5 for insertNum 3.
            for (int i = insertNum;
                i > 0; i--)
            {
                var row = newrow.Clone();
                foreach (var cobj in merged.Split(new[] { "," }, StringSplitOptions.RemoveEmptyEntries)
                    .Select(o => row.GetCell(Util.IntVal(o))))
                {
                    // mergedR in the recorded columns has to be numeric here, since int.Parse
                    // throws otherwise.
                    cobj.mergedR = (int.Parse(cobj.mergedR) + i).ToString();
                }
                arrTab.InsertRow(bottomRC, row);
            }
        }
        /// <summary>
        /// Column counterpart of expandArrV0_R, done row by row: the cell at baseRC is cloned,
        /// optionally blanked, and insertNum copies are inserted at baseRC + 1. For each row,
        /// expandArrV0_setMergeC returns through insertFlag whether the copies continue a
        /// horizontal merge and need their mergedC raised.
        /// </summary>
        private void expandArrV0_C(List<List<cell>> arrTab, 
            int baseRC, int insertNum, bool insertBlankRow = true)
        {
            int baseCol = baseRC + 1;
            string merged = "";
            int row = 0;
            bool insertFlag = false;
            foreach (List<cell> lcell in arrTab)
            {
                insertFlag = false;
                cell cobj = Util.Clone(lcell.GetCell(baseRC));

                if (!string.IsNullOrEmpty(cobj.colSpan) || !string.IsNullOrEmpty(cobj.mergedC)|| !string.IsNullOrEmpty(cobj.mergedR))
                {
                    //mgerged的相关处理
                    insertFlag = this.expandArrV0_setMergeC(cobj, arrTab, lcell, ref merged, row, baseRC, insertNum);
                }

                //当需要插入空白行的时候， 如 转储表编辑保存时，动态转储行都隐藏，再添加信息
                if (insertBlankRow)
                {
                    cobj.v = "";
                    cobj.txt = "";
                    cobj.src = null;
                    if (cobj.sOld != null && cobj.s == Util.Val(editStyle.cantEdit)) cobj.s = cobj.sOld;
                    cobj.fp = ""; //插入新行把公式删掉,插入行没有公式，复制行如果没有把公式一起复制可以不用重设。
                }

                // Inserting at a fixed index in descending order leaves offset +1 next to the base
                // and +insertNum farthest out: with mergedC 1 and insertNum 2 the new cells read
                // 2, then 3.
                for (int i = insertNum; i >= 1; i--)
                {
                    cell cloneCell = Util.Clone(cobj);
                    if (insertFlag)
                        cloneCell.mergedC = (Util.IntVal(cloneCell.mergedC) + i).ToString();
                    lcell.InsertCell(baseCol, cloneCell);
                }
                // row tracks lcell's position so expandArrV0_setMergeC can locate cells in other
                // rows.
                row++;
            }
        }
        /// <summary>
        /// Moves a row down by copying it: the copy is inserted at to + 1 first, and the original
        /// is then removed at zero-based index from - 1. ExpandForm calls it with to = from +
        /// insertRowNum, so the insertion lies below the original and the removal index still
        /// points at it.
        /// </summary>
        private void MoveArrV0_R(List<List<cell>> arrTab, int from, int to)
        {
            var fromrow = arrTab.GetRow(from);
            var move = Util.Clone(fromrow);

            arrTab.InsertRow(to + 1, move);
            arrTab.RemoveAt(from - 1);
        }
        /// <summary>
        /// Deletes delNum rows (insertFlag "r") or columns from a dynamic table, found either by
        /// field id or by the zero-based cell sh/r/c. The template shrinks first, then the cell
        /// array; vacated slots are blanked, merges restored and formulas recalculated. The table
        /// always keeps two rows/columns, and anything a request would remove beyond that is
        /// cleared instead.
        /// </summary>
        public void DelRC(
           string insertFlag,
           int delNum, int baseRc = 0,
          int fldId = 0,
          int sh = 0,
          int r = 0,
          int c = 0,
          bool unMergeDone = false
           )
        {
            XmlElement t;
            if (fldId == 0)
            {
                // r, c and sh are zero-based while the XML attributes are one-based, hence the +1;
                // the field whose range contains the cell is chosen.
                string searchpIndex = string.Format("t/f[@sh='{0}' and @r1<={1} and {1}<=@r2 and @c1<={2} and {2}<=@c2 ]", sh + 1, r + 1, c + 1);
                XmlNode tf = moTsNode.SelectSingleNode(searchpIndex);
                t = (XmlElement)tf.ParentNode;
                fldId = Util.GetAttributeInt(tf, "i", 0);
            }
            else
            {
                XmlNode tf = moTsNode.SelectSingleNode("t/f[@i=" + fldId + "]");
                t = (XmlElement)tf.ParentNode;
                // Given a field id, sh is taken from the table node and made zero-based for the
                // array calls below.
                sh = Util.GetAttributeInt(t, "sh", 0) - 1;
            }
            XlField f = m_oTabs.GetFld(fldId);
            XlTable tabobj = f.Parent;
            int r1 = Util.GetAttributeInt(t, insertFlag + "1", 0);
            int r2 = Util.GetAttributeInt(t, insertFlag + "2", 0);
            XmlNode t0 = null;

            // byCol tables take their bounds from the hm=0 field instead of the table node, as
            // ExpandForm does.
            if (t.GetAttribute("s") == Util.Val(CESEnum_TabStyle.byCol))
            {
                t0 = t.SelectSingleNode("f[@hm=0]");
                r1 = Util.GetAttributeInt(t0, insertFlag + "1", 0);
                r2 = Util.GetAttributeInt(t0, insertFlag + "2", 0);
            }

            // The request is clamped to the area: start no earlier than r1 and no reach past r2.
            // With r1 5, r2 9, baseRc 8 and delNum 4, delNum becomes 2.
            if (baseRc < r1) baseRc = r1;
            if ((r2 - baseRc + 1) < delNum) delNum = r2 - baseRc + 1;

            var mfed = false;
            // An area already two long skips the template change; only the clearing below applies.
            if ((r2 - r1 + 1) != 2) //不是全部删完
            {
                //unmerge后，删除范围很可能会变化，先更新后 再重新反合并
                int baseRcT = baseRc; int delNumT = delNum;
                // baseRcT/delNumT describe the template-side deletion, which never takes the first
                // row and keeps one of the last two when the delete reaches r2. With r1 5, r2 9,
                // baseRc 5 and delNum 5 the start moves to 6, the count clamps to 4 and then drops
                // to 3, leaving 5 and 9. With baseRc 7 and delNum 3 the start moves back to 6
                // instead.
                if (baseRcT == r1)
                {
                    baseRcT = baseRcT + 1;
                    if ((r2 - baseRcT + 1) < delNumT) delNumT = r2 - baseRcT + 1;
                }
                if ((r2 - baseRcT + 1) == delNumT)
                {
                    if (baseRcT == r1 + 1) delNumT = delNumT - 1;
                    else baseRcT = baseRcT - 1;
                }
                if (!unMergeDone)
                {
                    // For a cross table the partner is the table named T<i>_1 when deleting rows
                    // or T<i>_2 otherwise; a missing table throws.
                    if (tabobj.IsCross) //当前操作是一个冲向动态行列，又不是固定行记录，则要找他的合并伙伴,且伙伴数据表一样
                    {
                        tabobj = m_oTabs.GetByName("T" + t.GetAttribute("i") + "_" + (insertFlag == "r" ? "1" : "2"));
                    }

                    if (tabobj == null) throw new Exception("数据表T" + t.GetAttribute("i") + "不存在");
                    // Every merged field is unmerged before the resize; mfed records this so they
                    // are re-merged after the array edit.
                    foreach (XlField fd in tabobj.Flds.Where((cfld) => cfld.IsMerge))
                    {
                        //先反合并，否则动态行/列操作时格子错位，导致录音操作出错
                        this.xl_UnMerge(fd.Rng, tabobj.Style);
                        //这种过程状态需要保留到 所指定的最近的父附上
                        mfed = true;
                    }
                }
                string tableTkn = "";
                string tn = this.TpXml;
                // The template is resized with the negated count -delNumT and the adjusted start
                // baseRcT, then reloaded and its formula depths refreshed with m_hAllFormula.
                m_oWebContentHelper.ExpandTableForWeb(thisBook.kk, ref tn,
                    tabobj.TabId, ref tableTkn,
                    ref thisBook.PrintProp, -delNumT,
                    insertFlag,
                    ref baseRcT,
                    baseRc, false, "");
                LoadTpRoot(tn);
                this.m_oWebContentHelper.UpdFsDeepth(thisBook.kk, m_hAllFormula);

            }

            // The array loses at most span - 2 entries. clearRowNo/clearColNo are surviving
            // positions to blank, both counted in the insertFlag direction. With r1 5, r2 9,
            // baseRc 5 and delNum 5: doDelNum 3, rows 5-7 go, old rows 8 and 9 slide to 5 and 6,
            // and both are cleared. With r1 5, r2 6 and delNum 2 nothing is removed and 5 and 6
            // are cleared.
            int oldBaseRC = baseRc, doDelNum = Math.Min(delNum, r2 - r1 + 1 - 2);
            int clearRowNo = 0, clearColNo = 0;
            if (oldBaseRC == r1 && doDelNum < delNum) clearRowNo = r1;  //从删除的到底删除了几个
            if ((baseRc + delNum - 1) >= r2 && oldBaseRC <= r1 + 1) clearColNo = r2 - doDelNum;
            try
            {
                if (insertFlag == "r")
                    delRowInArrV(sh, baseRc, doDelNum);
                else
                    delColInArrV(sh, baseRc, doDelNum);

                if (clearRowNo > 0 || clearColNo > 0)
                {
                    var rowLst = new List<int>();
                    if (clearRowNo > 0)
                    { rowLst.Add(clearRowNo); }
                    if (clearColNo > 0)
                    { rowLst.Add(clearColNo); }
                    clearRow(tabobj, rowLst);
                }
                //之所以要重新merge是确保不形成新的叉口 一般可以全部Merge见文档
                if (mfed)
                {
                    foreach (XlField fd in tabobj.Flds)
                    {
                        if (fd.IsMerge)
                        {
                            this.xl_setMergeByMergeDepend(fd);
                        }
                    }
                    mfed = false;
                }
                var aat = Util.GetAttributeInt(t, "sh", 0);
                // Recalculation starts at the original base with the count actually removed from
                // the array; aat is the one-based sheet number.
                this.calFormulasOnExpened(false, insertFlag, oldBaseRC, doDelNum, aat);
            }
            catch (Exception re)
            {
                throw re;
            }
        }
        /// <summary>
        /// Reads a field's r1/c1/r2/c2; sheetIdx comes from the parent table node and so is
        /// one-based, as ClearRngVal expects.
        /// </summary>
        public XlRng GetFldRng(int fldId)
        {
            var tf = this.moTsNode.SelectSingleNode("t/f[@i=" + fldId + "]");
            XlRng tfRng = new XlRng
            {
                r1 = Util.GetAttributeInt(tf, "r1", 0),
                c1 = Util.GetAttributeInt(tf, "c1", 0),
                r2 = Util.GetAttributeInt(tf, "r2", 0),
                c2 = Util.GetAttributeInt(tf, "c2", 0),
                sheetIdx = Util.GetAttributeInt(tf.ParentNode, "sh", 0)
            };
            return tfRng;
        }
        public XlRng GetTabRng(int tabId)
        {
            // Same for a whole table, found by its i attribute under ts/t of the template root.
            var t = moTpRoot.SelectSingleNode("ts/t[@i=" + tabId + "]");
            XlRng tfRng = new XlRng()
            {
                r1 = Util.GetAttributeInt(t, "r1", 0),
                c1 = Util.GetAttributeInt(t, "c1", 0),
                r2 = Util.GetAttributeInt(t, "r2", 0),
                c2 = Util.GetAttributeInt(t, "c2", 0),
                sheetIdx = Util.GetAttributeInt(t, "sh", 0)
            };
            return tfRng;
        }
        /// <summary>
        /// For every field of tab, clears one row (byRow tables) or one column (other styles) per
        /// listed index, within the field's own span in the other direction. One cloned range per
        /// field is reused, which is fine because both ends are overwritten on each pass.
        /// </summary>
        void clearRow(XlTable tab, List<int> rowLst)
        {
            foreach (XlField fd in tab.Flds)
            {
                var xlrng = fd.Rng.Clone();
                foreach (int i in rowLst)
                {
                    //固定行page每个fld的range直接clear
                    if (tab.Style == CESEnum_TabStyle.byRow)
                    {
                        xlrng.r1 = i;
                        xlrng.r2 = i;
                    }
                    else
                    {
                        xlrng.c1 = i;
                        xlrng.c2 = i;
                    }
                    ClearRngVal(
                          fd,
                          xlrng,
                          false,
                          true,
                          false);
                }
            }
        }

        /// <summary>
        /// Walks the one-based range cell by cell and passes each cell to ProcOneCell_, emptying
        /// its value first when clearVal is set. Returns whether anything changed, and ProcOneCell_
        /// can also set workDone through ref. Picture and link fields also lose their rows in
        /// case_pic or case_link, matched by book key kk, old value and cell position.
        /// </summary>
        public bool ClearRngVal(XlField f,
            XlRng xlRng,
            bool unlockRng = false,
            bool clearVal = true,
            bool clearDD = false
           )
        {
            bool workDone = false;
            var baseType = f.BaseType;
            var delPicList = new List<Tuple<string, int, int>>();
            int removeSheetIdx = xlRng.sheetIdx - 1;
            var sheetarr = m_oXlBookData.cells[removeSheetIdx];
            for (int r = xlRng.r1; r <= xlRng.r2; r++)
                for (var c = xlRng.c1; c <= xlRng.c2; c++)
                {
                    // Cells covered by a merge (mergedR or mergedC set) are skipped, so only heads
                    // and plain cells are processed.
                    cell cObj = sheetarr[r - 1][c - 1];
                    if (string.IsNullOrEmpty(cObj.mergedR) && string.IsNullOrEmpty(cObj.mergedC))
                    {
                        string v = cObj.v;
                        // A cell is processed when it has a value to clear, or when unlockRng or
                        // clearDD is set; in the latter case v reaches ProcOneCell_ unchanged.
                        if ((clearVal && !string.IsNullOrEmpty(v)) || (unlockRng || clearDD))
                        {
                            if (clearVal && !string.IsNullOrEmpty(v))
                            {
                                workDone = true;
                                // For picture/link fields the old value is the stored name, kept
                                // with r and c so its local record can be deleted after the loop.
                                if (baseType == CESEnum_BaseType.esBaseTypePic || baseType == CESEnum_BaseType.esBaseTypeLink)
                                {
                                    //保存文件名，以便删掉记录
                                    delPicList.Add(new Tuple<string, int, int>(v, r, c));
                                }
                                v = "";
                                if (!string.IsNullOrEmpty(cObj.src))
                                    cObj.src = null;
                            }
                            ProcOneCell_(ref workDone,
                                cObj, v,
                                f, false, removeSheetIdx, r, c, false, false, "", 0,
                                unlockRng, clearDD, false, false, false, false, false);
                        }

                    }
                }
            //删除特殊附属数据，二进制文件  图片 和link
            if (baseType == CESEnum_BaseType.esBaseTypePic || baseType == CESEnum_BaseType.esBaseTypeLink)
            {
                if (delPicList.Count > 0)
                {
                    string table_name = baseType ==
                        CESEnum_BaseType.esBaseTypePic ? "case_pic" : "case_link";
                    cESParams param = new cESParams();
                    foreach (var filename in delPicList)
                    {
                        param.SetText(0, "kk", this.thisBook.kk);
                        param.SetText(1, "name", filename.Item1);
                        param.SetInt(2, "r", filename.Item2);
                        param.SetInt(3, "c", filename.Item3);
                        m_oLocalDba.DeleteTable(table_name, param);
                        // param is cleared after each delete so the same four slots are refilled
                        // for the next entry.
                        param.Clear();
                    }
                }
            }
            return workDone;
        }

        /// <summary>
        /// 删除多行多列中的一行，内部实现
        /// </summary>
        private void delRowInArrV(int sh, int baseRC, int delNum)
        {
            // Removes delNum entries starting at zero-based index baseRC - 1 from one sheet's
            // rows, first repairing vertical merges that cross the cut. Only columns
            // rngMergedRowMinC1 to rngMergedRowMaxC2 are scanned, and none are scanned when that
            // minimum is 0.
            List<List<cell>> arrTab = m_oXlBookData.cells[sh];
            int mergedRowMinC1 = m_oXlBookData.sheets[sh].rngMergedRowMinC1;
            int mergedRowMaxC2 = m_oXlBookData.sheets[sh].rngMergedRowMaxC2;

            cell upcell;
            var prerow = new List<int>();
            var nextrow = new List<int>();
            //A、向上找合并格子，修改跨度
            //插入行和删除行都是传的插入行中位置，删除行是传第一行的位置
            if (baseRC - 1 >= 0 && mergedRowMinC1 > 0)
            {
                // Part A looks at the row at index baseRC - 1 for merges reaching into the cut and
                // shrinks their head's rowSpan.
                var upRow = arrTab[baseRC - 1];
                for (int i = mergedRowMinC1; i <= mergedRowMaxC2; i++)
                {
                    // prerow holds columns already handled as part of a wider merge, so each merge
                    // is adjusted once.
                    if (prerow.Contains(i)) continue;
                    cell c = upRow[i];
                    if (!string.IsNullOrEmpty(c.rowSpan) || !string.IsNullOrEmpty(c.mergedR))
                    {
                        if (c.rowSpan != null)
                        {
                            upcell = c;
                        }
                        else
                        {
                            // For a covered cell the head lies mergedR rows up; merges ending
                            // before index baseRC are skipped.
                            upcell = arrTab[baseRC - 1 - int.Parse(c.mergedR)][i];
                            if ((baseRC - 1 - int.Parse(c.mergedR)) + int.Parse(!string.IsNullOrEmpty(upcell.rowSpan) ? upcell.rowSpan : "1") - 1 < baseRC)
                                continue;
                        }
                        int uc = upcell.colSpan != null ? int.Parse(upcell.colSpan) : 1;
                        int cs = uc - 1;
                        for (int j = 0; j <= cs; j++)
                        {
                            prerow.Add(i + j);
                        }
                        int rs = Util.IntVal(upcell.rowSpan);
                        // mergedTail counts merge rows lying beyond the deleted block. With head
                        // rowSpan 6, cell mergedR 2 and delNum 2 the tail is 1: the span drops to
                        // 4 and that one tail row's mergedR drops by 2. A negative tail means the
                        // merge ends inside the cut, so the shrink is reduced by it.
                        int mergedTail = rs - Util.IntVal(c.mergedR) - delNum - 1;

                        // The span shrinks by the deleted rows it covers; a span of one or less is
                        // stored as null, so the cell stops being a merge head.
                        upcell.rowSpan = (rs -= delNum + Math.Min(mergedTail, 0)) <= 1 ? null : rs.ToString();
                        // Tail columns are put in nextrow so part B leaves the same merge alone.
                        if (mergedTail > 0)
                        {
                            for (int j = 0; j <= cs; j++)
                            {
                                nextrow.Add(i + j);
                            }
                            for (int j = 0; j <= mergedTail - 1; j++)
                            {
                                for (int k = 0; k <= cs; k++)
                                {
                                    arrTab[baseRC + delNum + j][i + k].mergedR = (Util.IntVal(arrTab[baseRC + delNum + j][i + k].mergedR) - delNum).ToString();
                                }
                            }
                        }
                    }
                }
            }
            //B、向下找合并格子，修改被合并格子，数数，需要复制，属性须格式复制+设空
            if (baseRC + delNum <= arrTab.Count - 1 && mergedRowMinC1 > 0)
            {
                // Part B handles merges that continue at index baseRC + delNum: the head keeps
                // mergedR rows, and the cell there is replaced by a blank copy of the head that
                // starts the remainder.
                var downRow = arrTab[baseRC + delNum];
                for (int i = mergedRowMinC1; i <= (mergedRowMaxC2); i++)
                {
                    if (nextrow.Contains(i)) continue;
                    cell c = downRow[i];
                    if (!string.IsNullOrEmpty(c.mergedR))
                    {
                        upcell = arrTab[baseRC + delNum - Util.IntVal(c.mergedR)][i];
                        int cs = Util.IntVal(upcell.colSpan, 1) - 1;
                        for (int j = 0; j <= cs; j++)
                        {
                            nextrow.Add(i + j);
                        }
                        int rs = Util.IntVal(upcell.rowSpan);
                        // cover is the number of merge rows from this row down. With head rowSpan
                        // 5 and mergedR 2, cover is 3, the head keeps span 2, and the three rows
                        // get mergedR null, 1, 2.
                        int cover = rs - Util.IntVal(c.mergedR);
                        upcell.rowSpan = (rs -= Util.IntVal(c.mergedR)) <= 1 ? null : rs.ToString();
                        downRow.Remove(c);
                        c = upcell.Clone();
                        c.v = "";
                        c.txt = "";
                        c.src = null;
                        downRow.Insert(i, c);
                        for (int j = 0; j <= cover - 1; j++)
                        {
                            var row = arrTab[baseRC + delNum + j];
                            for (int k = 0; k <= cs; k++)
                            {
                                row[i + k].mergedR = j != 0 ? j.ToString() : null;
                            }
                        }
                    }
                }
            }

            // Removal comes last so every index used above still refers to the uncut array.
            arrTab.RemoveRange(baseRC - 1, delNum);
        }
        private void delColInArrV(int sh, int baseRC, int delNum)
        {
            // Column mirror of delRowInArrV: scans rows rngMergedColMinR1 to rngMergedColMaxR2,
            // shrinks colSpan of heads whose merge crosses the cut, splits merges continuing past
            // it, then removes delNum cells at index baseRC - 1 from every row.
            List<List<cell>> arrTab = m_oXlBookData.cells[sh];
            int mergedColMinR1 = m_oXlBookData.sheets[sh].rngMergedColMinR1;
            int mergedColMaxR2 = m_oXlBookData.sheets[sh].rngMergedColMaxR2;
            cell c, upCe;
            var preCol = new List<int>();
            var nextCom = new List<int>();

            //A、向上找合并格子，修改跨度
            //插入行和删除行都是传的插入行中位置，删除行是传第一行的位置
            if (baseRC - 1 >= 0 && mergedColMinR1 > 0)
            {
                for (int row = mergedColMinR1; row <= mergedColMaxR2; row++)
                {
                    // preCol and nextCom hold rows already covered through a head's rowSpan, so
                    // each merge block is adjusted once across all its rows.
                    if (preCol.Contains(row)) continue;
                    var curRow = arrTab[row];
                    c = curRow[baseRC - 1];
                    if (!string.IsNullOrEmpty(c.colSpan) || !string.IsNullOrEmpty(c.mergedC))
                    {
                        if (!string.IsNullOrEmpty(c.colSpan))
                        {
                            upCe = c;
                        }
                        else
                        {
                            upCe = arrTab[row][baseRC - 1 - Util.IntVal(c.mergedC)];
                            if ((baseRC - 1 - Util.IntVal(c.mergedC)) + Util.IntVal(upCe.colSpan) - 1
                                < baseRC)
                                continue;
                        }

                        int rs = Util.IntVal(upCe.rowSpan, 1) - 1;
                        for (int j = 0; j <= rs; j++)
                        {
                            preCol.Add(row + j);
                        }
                        int cs = Util.IntVal(upCe.colSpan);
                        // As in the row case, columns after the deletion are counted as
                        // cs - mergedC - delNum - 1.
                        int mergedTail = cs - Util.IntVal(c.mergedC) - delNum - 1;
                        upCe.colSpan = (cs -= delNum + Math.Min(mergedTail, 0)) <= 1 ? null : cs.ToString();
                        if (mergedTail > 0)
                        {
                            for (int j = 0; j <= rs; j++)
                            {
                                nextCom.Add(row + j);
                            }
                            // Every row the head spans has its tail cells' mergedC lowered by
                            // delNum.
                            for (int j = 0; j <= rs; j++)
                            {
                                for (int k = 0; k < mergedTail; k++)
                                {
                                    c = arrTab[row + j][baseRC + delNum + k];
                                    c.mergedC = (Util.IntVal(c.mergedC) - delNum).ToString();
                                }
                            }
                        }
                    }
                }
            }

            //B、向下找合并格子，修改被合并格子，数数，需要复制，属性须格式复制+设空
            if (baseRC + delNum <= arrTab[mergedColMinR1].Count - 1 && mergedColMinR1 > 0)
            {
                // The width check uses row mergedColMinR1 to stand for all rows.
                for (int row = mergedColMinR1; row <= (mergedColMaxR2); row++)
                {
                    if (nextCom.Contains(row)) continue;
                    List<cell> lcell = arrTab[row];
                    cell c0 = arrTab[row][baseRC + delNum];
                    if (!string.IsNullOrEmpty(c0.mergedC))
                    {
                        upCe = lcell[baseRC + delNum - Util.IntVal(c0.mergedC)];
                        int rs = Util.IntVal(upCe.rowSpan, 1) - 1;
                        for (int j = 0; j <= rs; j++)
                        {
                            nextCom.Add(row + j);
                        }
                        int cs = Util.IntVal(upCe.colSpan);
                        // The cover columns from baseRC + delNum onward are renumbered from 0, the
                        // first becoming a blank copy of the head.
                        int cover = cs - Util.IntVal(c0.mergedC);
                        upCe.colSpan = (cs -= Util.IntVal(c0.mergedC)) <= 1 ? null : cs.ToString();
                        lcell.Remove(c0);
                        c0 = upCe.Clone();
                        c0.v = "";
                        c0.txt = "";
                        c0.src = null;
                        lcell.Insert(baseRC + delNum, c0);
                        //需要copy 格式，复制 一个母格， delNum 0 是本身不用设
                        for (int j = 0; j <= rs; j++)
                        {
                            var trow = arrTab[row + j];
                            for (int k = 0; k < cover; k++)
                            {
                                c0 = trow[baseRC + delNum + k];
                                c0.mergedC = k != 0 ? k.ToString() : null;
                            }
                        }
                    }
                }
            }

            // Every row loses the same cells, so rows keep equal length.
            int arrTabHang = arrTab.Count;
            for (int r = 0; r < arrTabHang; r++)
            {
                arrTab[r].RemoveRange(baseRC - 1, delNum);
            }
        }

        /// <summary>
        /// Deletes this book's rows flagged mark=1 from the table's local store, with kk bound to
        /// the ? placeholder.
        /// </summary>
        internal void Rule_delMarkedInLocalDB(XlTable t)
        {
            cESParams param = new cESParams();
            param.SetText(0, "kk", this.thisBook.kk, false, false, null);
            String sqlStr = "delete from " + t.LocalName + " where kk=? and mark=1 ";
            m_oLocalDba.ExecSql(ref sqlStr, param, null, false, null);
        }

        /// <summary>
        /// Turns an object's error text into a thrown exception.
        /// </summary>
        void EchoErr(ESBaseObj obj)
        {
            throw new Exception(obj.ErrDescription);
        }
            /// <summary>
            /// Finds the first field on sheetId whose range overlaps r1,c1-r2,c2, limited to table
            /// t when t is given. On a hit it sets f, t and style and returns true, with singleFld
            /// telling whether the rectangle lies entirely inside that field. On a miss f, t and
            /// style keep their values, the result is false, and singleFld is true.
            /// </summary>
            internal bool CheckCellInFld(int sheetId, int r1, int c1,
    int r2, int c2, ref XlField f, ref CESEnum_TabStyle style, ref XlTable t,ref bool singleFld)
        {
            var inWenRngPrev = false;
            singleFld = true;
            foreach (XlTable wenFd in xlTables)
            {
                if (wenFd.SheetId != sheetId) continue;
                if (t != null && t.TabId != wenFd.TabId) continue;

                foreach (XlField wf in wenFd.Flds)
                {
                    var fRng = wf.Rng;
                    // Two rectangles overlap when each starts before the other ends. A field at
                    // rows 3-5, cols 2-4 and a query at row 4, cols 1-2 overlap, but singleFld
                    // comes out false because column 1 is outside.
                    if (r1 <= fRng.r2 && c1 <= fRng.c2 && r2 >= fRng.r1 && c2 >= fRng.c1)
                    {
                         inWenRngPrev = true;
                        // In byCol tables a field with headMark 1 reports byRow and every other
                        // field reports byCol.
                        if (wenFd.Style == CESEnum_TabStyle.byCol)
                            style = wf.headMark == 1 ? CESEnum_TabStyle.byRow :
                                    (wf.headMark == 2 ? CESEnum_TabStyle.byCol :
                                    CESEnum_TabStyle.byCol);
                        else
                            style = wenFd.Style;
                        f = wf;
                        t = wenFd;
                        singleFld = ((r1 >= fRng.r1 && c1 >= fRng.c1
                            && r2 <= fRng.r2 &&  c2 <= fRng.c2));
                        return inWenRngPrev;
                    }
                }
            }

            return inWenRngPrev;
        }
        /// <summary>
        /// Applies a batch of insertions split on ',' and ':' into pairs: the key is a one-based
        /// logical row/column and the value a count, both parsed with int.Parse. Each pair becomes
        /// an ExpandForm call without blanking, and MaxRn grows by the total. With r1 4, the pair
        /// 3:2 expands 2 rows copied from row 6.
        /// </summary>
        internal int Rule_insBatch(XlTable t, string insBatch)
        {
            List<KeyValuePair<string, string>> insertrow = Util.ToKeyValuePair(insBatch, ",", ":");

            var oldtab = moTsNode.SelectSingleNode("t[@i='" + t.TabId + "']");
            var count = 0;
            //批量增加
            foreach (KeyValuePair<string, string> kvp in insertrow)
            {
                int logicRow = int.Parse(kvp.Key);
                int rc = int.Parse(kvp.Value);
                int baseNum = (t.Style != CESEnum_TabStyle.byRow ?
                    t.Rng.c1 : t.Rng.r1) + logicRow - 1;
                ExpandForm(t.Style != CESEnum_TabStyle.byRow ? "c" : "r", 
                    rc, baseNum, oldtab,false);
                count += rc;
            }
            if (count == 0) return count;
            t.MaxRn = t.MaxRn + count;
            return count;
        }

        /// <summary>
        /// Adds recordNum to r2 for byRow or to c2 for byCol; any other style leaves rng unchanged.
        /// </summary>
        internal void ExpandRng(XlRng rng, CESEnum_TabStyle style, int recordNum)
        {
            if (style == CESEnum_TabStyle.byRow)//行 增加 row
            {
                rng.r2 = rng.r2 + recordNum;
            }
            else if (style == CESEnum_TabStyle.byCol)
            {
                rng.c2 = rng.c2 + recordNum;
            }
        }
    }
}
