/*
 * Keeps a sheet's cell grid, formulas, merges and print XML consistent when the grid changes or a
 * cell triggers an action. When rows or columns are inserted, the two expand helpers widen the
 * anchor cell of each merge and shift the merge offsets of the covered cells. calFormulasOnExpened
 * then gathers the affected formulas into m_hFormulaCells, starting from m_hAllFormula, before a
 * recalculation. Position-based entry points resolve a field through GetFldWithPosition, then run
 * auto-id, encode or barcode-decode on it. The print helpers prune sheets from the template XML
 * and copy cell values or shape extents into it, reading either m_oXlBookData or the WPS book
 * data.
 */
using System;
using System.Data;
using System.Linq;
using System.Xml;
using System.Web;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Resources;

using ESBasic;
using CLDBCommon;
using ESCalCln10;
using EsWeb.Controllers;
using EsWeb.Models;
using Newtonsoft.Json;
using Spire.Xls;
using Spire.Xls.Core.Spreadsheet;
using System.Security.Cryptography;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
        /// <summary>
        /// Extends a vertical merge by insNum inserted rows at row r, column c. The anchor cell
        /// gets insNum added to its rowSpan, and the covered cells below r get insNum added to
        /// their mergedR offsets. sC holds the columns already handled for this row, so a merged
        /// block that is several columns wide is widened only once.
        /// </summary>
        private void expandArrV0_setMergeR(cell oCell, List<List<cell>> arrTab, List<cell> arrTrOld, List<cell> arrTrBase, ref string sC, int r, int c, int insNum)
        {
            // The column already belongs to a merge processed earlier in this pass, so its anchor
            // must not be widened a second time.
            if (Pubfunc.f_itemExists(c.ToString(), sC, ","))
            {
                return;
            }
            cell oSrcCell;
            // A cell with its own rowSpan is the anchor. Its span moves to the matching cell in
            // arrTrOld, and the cell itself is cleared and marked with s = -5, which
            // SetShapeInfoForPrint later skips.
            if (!string.IsNullOrWhiteSpace(oCell.rowSpan))
            {
                oSrcCell = Util.GetCell(arrTrOld, c);
                oCell.rowSpan = "";
                oCell.s = (-5).ToString();
            }
            else
            {
                // A covered cell stores in mergedR how far down it sits from its anchor, so the
                // anchor is found that many rows up.
                oSrcCell = Util.GetCell(arrTab, r - System.Convert.ToInt32(oCell.mergedR), c);
            }
            oSrcCell.rowSpan = (System.Convert.ToInt32(oSrcCell.rowSpan) + insNum).ToString();
            int iC2;
            if (!string.IsNullOrWhiteSpace(oSrcCell.colSpan))
            {
                iC2 = System.Convert.ToInt32(oSrcCell.colSpan);
            }
            else
            {
                iC2 = 1;
            }
            // fc is the number of extra columns the merge covers. A merge without a colSpan counts
            // as one column, so fc is 0.
            int fc = iC2 - 1;
            int j = 0, i;
            for (j = 0; j <= fc; j++)
            {
                // Each column of the base row under the merge gets a mergedR offset, defaulting to
                // "0", so later passes treat it as part of the merge.
                if (string.IsNullOrEmpty(Util.GetCell(arrTrBase, c + j).mergedR))
                {
                    Util.GetCell(arrTrBase, c + j).mergedR = "0";
                }
            }
            if (sC.Length > 0)
            {
                sC += ",";
            }
            // Every column of the block, c through c+fc, is recorded in sC. For example, c=4 with
            // colSpan 3 appends "4,5,6".
            sC += c;
            for (j = 1; j <= fc; j++)
            {
                sC += "," + (c + j);
            }
            // fr counts the covered rows below r that still hold the old offsets. Example: the
            // anchor's rowSpan was 3 and is now 5, oCell.mergedR is 1 and insNum is 2, so fr =
            // 5-1-1-2 = 1. A single row below is shifted, and its mergedR of 2 becomes 4.
            int fr = System.Convert.ToInt32(oSrcCell.rowSpan) - System.Convert.ToInt32(oCell.mergedR) - 1 - insNum;
            for (i = 1; i <= fr; i++)
            {
                for (j = 0; j <= fc; j++)
                {
                    // Rows beyond arrTab.Count are skipped, so a merge that reaches past the
                    // table's end does not index out of range.
                    if (arrTab.Count >= (r + i))
                    {
                        cell oCell2 = Util.GetCell(arrTab, r + i, c + j);
                        if (!string.IsNullOrEmpty(oCell2.mergedR))
                        {
                            oCell2.mergedR = (System.Convert.ToInt32(oCell2.mergedR) + insNum).ToString();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Checks whether the signature recorded for field f still matches the current values of
        /// the fields it binds. It returns false when the field has no sign record.
        /// </summary>
        private bool validSign(XlField f)
        {
            // The sign records for the book's RcId are loaded once and cached in m_oSignRcs for
            // later calls.
            if (this.m_oSignRcs == null)
            {
                ESSignRcRepo oRepo = new ESSignRcRepo();
                oRepo.Connect(this.m_conn, "", "");
                this.m_oSignRcs = oRepo.GetListByRcId(this.thisBook.RcId);
            }
            ESSignRcInfo m_oSignRcInfo = this.m_oSignRcs.Item(f.LocalName);
            if (m_oSignRcInfo == null)
            {
                return false;
            }
            cESM oEsm = new cESM();
            oEsm.Connect(this.m_conn, "", Util.localDbKey(this.m_conn));
            string sNewVal = "";
            if (m_oSignRcInfo.BindRtfIds != "")
            {
                // The record's own bound field ids are preferred. The field definition's first
                // standard is used only when the record has no bound ids.
                sNewVal = oEsm.GetSignFldsValues(thisBook.kk, thisBook.RtId, m_oSignRcInfo.BindRtfIds);
            }
            else if (m_oSignRcInfo.ProtectContent != "")
            {
                XlTable tab = f.Parent;
                ESRtField esF = m_oESTabs.Item("T" + tab.TabId).Fields.Item(f.LocalName);
                sNewVal = oEsm.GetSignFldsValues(thisBook.kk, thisBook.RtId, esF.FldStdList[0].FldSign.BindRtfIds);
            }
            // The signature holds only when the recomputed values equal the stored ProtectContent
            // exactly.
            return sNewVal.Equals(m_oSignRcInfo.ProtectContent);
        }

        /// <summary>
        /// The horizontal counterpart of expandArrV0_setMergeR, for insNum inserted columns at
        /// column c. It widens the anchor's colSpan and shifts the mergedC offsets of the covered
        /// cells to the right. It returns false when the covered cell's anchor has no colSpan,
        /// meaning there is no horizontal merge to extend.
        /// </summary>
        private bool expandArrV0_setMergeC(cell oCell, List<List<cell>> arrTab, List<cell> arrTrOld, ref string sR, int r, int c, int insNum)
        {
            cell oSrcCell;
            int iR = r;
            if (!string.IsNullOrWhiteSpace(oCell.colSpan))
            {
                oSrcCell = Util.GetCell(arrTrOld, c);
                oCell.colSpan = "";
                oCell.s = (-5).ToString();
            }
            else
            {
                // A covered cell finds its anchor mergedR rows up and mergedC columns left.
                iR = r - ConvertHelper.ToInt32(oCell.mergedR);
                oSrcCell = Util.GetCell(arrTab[iR], c - ConvertHelper.ToInt32(oCell.mergedC));
                if (string.IsNullOrWhiteSpace(oSrcCell.colSpan))
                {
                    return false;
                }
            }

            // sR lists the anchor rows already widened, so each anchor row's colSpan grows by
            // insNum only once, even when several covered cells lead to the same anchor row.
            if (!Pubfunc.f_itemExists(iR.ToString(), sR, ","))
            {
                oSrcCell.colSpan = (ConvertHelper.ToInt32(oSrcCell.colSpan) + insNum).ToString();
                if (sR.Length > 0)
                {
                    sR += ",";
                }
                sR += iR;
            }
            if (string.IsNullOrWhiteSpace(oCell.mergedC))
            {
                oCell.mergedC = "0";
            }
            // fc counts the covered cells to the right of c that need new offsets. Example:
            // colSpan was 3 and is now 4, mergedC is 1 and insNum is 1, so fc = 4-1-1-1 = 1 and
            // one cell gets insNum added to its mergedC.
            int fc = System.Convert.ToInt32(oSrcCell.colSpan) - System.Convert.ToInt32(oCell.mergedC) - 1 - insNum;
            int j;
            for (j = 1; j <= fc; j++)
            {
                cell oCell2 = Util.GetCell(arrTrOld, c + j);
                oCell2.mergedC = (System.Convert.ToInt32(oCell2.mergedC) + insNum).ToString();
            }
            return true;
        }

        /// <summary>
        /// Adds to m_hFormulaCells every formula whose row (flag "r") or column (any other flag)
        /// lies within rng1..rng2, inclusive. The formulas that depend on each of them are added as
        /// well.
        /// </summary>
        private void GetNeedCalOnRng(string flag, int iSheetNo, int rng1, int rng2)
        {
            if (m_hAllFormula.Count == 0)
            {
                return;
            }
            foreach (var str in m_hAllFormula.Keys)
            {
                ESWebFormula oEsWebFormula = m_hAllFormula[str];
                if (flag == "r")
                {
                    if (oEsWebFormula.r < rng1 || oEsWebFormula.r > rng2)
                    {
                        continue;
                    }
                }
                else
                {
                    if (oEsWebFormula.c < rng1 || oEsWebFormula.c > rng2)
                    {
                        continue;
                    }
                }
                var key = ESCalculator.joinId(oEsWebFormula.sh, oEsWebFormula.r, oEsWebFormula.c);
                // A formula already present is not expanded again, so shared dependents are not
                // collected twice.
                if (!m_hFormulaCells.ContainsKey(key))
                {
                    m_hFormulaCells.Add(key, oEsWebFormula);
                    moCalculator.getNeedCalCellsByParam(oEsWebFormula.sh, oEsWebFormula.r, oEsWebFormula.c, m_hAllFormula, ref m_hFormulaCells);
                }
            }
        }

        /// <summary>
        /// For each cell in the inclusive rectangle r1..r2 by c1..c2, collects the formulas that
        /// take that cell as a parameter. Cells already keyed in m_hFormulaCells are skipped.
        /// </summary>
        private void GetNeedCalParamOnRng(int iSheetNo, int r1, int c1, int r2, int c2)
        {
            for (int r = r1; r <= r2; r++)
            {
                for (int c = c1; c <= c2; c++)
                {
                    var key = ESCalculator.joinId(iSheetNo, r, c);
                    if (!m_hFormulaCells.ContainsKey(key))
                    {
                        moCalculator.getNeedCalCellsByParam(iSheetNo, r, c, m_hAllFormula, ref m_hFormulaCells);
                    }
                }
            }
        }

        /// <summary>
        /// Recalculates after lNum rows or columns were added or removed at insertIdx. iSheetNo is
        /// 1-based. Example: flag "r", insertIdx 5 and lNum 3 scan formulas in rows 5 to 7.
        /// </summary>
        private void calFormulasOnExpened(bool isInsert, string insertFlag, int insertIdx, int lNum, int iSheetNo)
        {
            if (m_hAllFormula.Count == 0)
            {
                return;
            }
            GetNeedCalOnRng(insertFlag, iSheetNo, insertIdx, insertIdx + lNum - 1);

            // When rows or columns are not inserted, formulas that take the changed band as a
            // parameter must also be found. The band is crossed with the sheet's parameter range
            // on the other axis.
            if (!isInsert)
            {
                //参数变化单元格
                int r1, r2, c1, c2;
                if (insertFlag == "r")
                {
                    r1 = insertIdx;
                    r2 = insertIdx + lNum - 1;
                    c1 = m_oXlBookData.sheets[iSheetNo - 1].rngPramsC1;
                    c2 = m_oXlBookData.sheets[iSheetNo - 1].rngPramsC2;
                }
                else
                {
                    r1 = m_oXlBookData.sheets[iSheetNo - 1].rngPramsR1;
                    r2 = m_oXlBookData.sheets[iSheetNo - 1].rngPramsR2;
                    c1 = insertIdx;
                    c2 = insertIdx + lNum - 1;
                }

                // A bound of 0 or less means the sheet has no parameter range, so the parameter
                // scan is skipped.
                if (r1 > 0 && r2 > 0 && c1 > 0 && c2 > 0)
                {
                    // The scan starts one row, or one column, before the band. Example: rows 5 to
                    // 7 scan rows 4 to 7.
                    GetNeedCalParamOnRng(iSheetNo, insertFlag == "r" ? r1 - 1 : r1, insertFlag == "r" ? c1 : c1 - 1, r2, c2);
                }
            }

            //同列计算的单元格
            var func = insertFlag == "r" ? "ROW()" : "COLUMN()";
            //包含ROW()的单元格
            var hasFunc = m_oWebContentHelper.GetFsByFunc(thisBook.kk, func);
            // Formulas that use ROW() or COLUMN() depend on position, so each one is queued on its
            // own node even if its inputs did not change.
            if (hasFunc != null)
            {
                foreach (var key in hasFunc.Keys)
                {
                    ESWebFormula oEsWebFormula = hasFunc[key];
                    //同一行需要计算的单元格
                    GetNeedCalOnRCNode(oEsWebFormula.sh, oEsWebFormula.r, oEsWebFormula.c, false);
                }
            }

            if (NeedCalFormulas)
            {
                CalFormulas();
            }
        }


        /// <summary>
        /// Unmerges, or re-merges, the comma-separated fields that are merged. It returns true when
        /// at least one such field was processed. A hidden book or an empty list does nothing and
        /// returns false, and names that do not resolve are skipped.
        /// </summary>
        private bool UnmergeOrMergeFlds(string fldLocalNames, bool unmerge)
        {
            bool unmerged = false;
            if (!thisBook.Visible)
            {
                return unmerged;
            }
            if (string.IsNullOrEmpty(fldLocalNames))
            {
                return unmerged;
            }
            string[] saName = fldLocalNames.Split(',');
            foreach (string sName in saName)
            {
                XlField f = m_oTabs.GetFld(sName);
                if (f != null && f.IsMerge)
                {
                    if (unmerge)
                    {
                        XlRng fR = f.Rng;
                        xl_UnMerge(fR, f.Parent.Style);
                        f.Rng = fR;
                    }
                    else
                    {
                        xl_setMergeByMergeDepend(f);
                    }
                    unmerged = true;
                }
            }
            return unmerged;
        }

        /// <summary>
        /// Merges fld's range. When the field's node has a nonzero mergeDependFld, the range of the
        /// field with that id, on fld's sheet, is passed as the dependency range.
        /// </summary>
        private void xl_setMergeByMergeDepend(XlField fld)
        {
            XlRng xlr1 = null;
            bool hasCr = false;
            XmlNode nDepend = moTsNode.SelectSingleNode("t/f[@i='" + fld.fldId + "']");
            if (nDepend != null)
            {
                int iR = System.Convert.ToInt32(Util.GetAttribute(nDepend, "mergeDependFld"));
                if (iR != 0)
                {
                    XmlNode nr = moTsNode.SelectSingleNode("t/f[@i='" + iR + "']");
                    int r1 = System.Convert.ToInt32(Util.GetAttribute(nr, "r1"));
                    int c1 = System.Convert.ToInt32(Util.GetAttribute(nr, "c1"));
                    int r2 = System.Convert.ToInt32(Util.GetAttribute(nr, "r2"));
                    int c2 = System.Convert.ToInt32(Util.GetAttribute(nr, "c2"));
                    xlr1 = new XlRng();
                    xlr1.SetRng(r1, c1, r2, c2, fld.Rng.sheetIdx);
                    hasCr = true;
                }
            }
            xl_setMerge(fld.Rng, fld.Parent.Style, hasCr, xlr1);
        }

        /// <summary>
        /// Maps numeric types to Double and date types to Date. Every other base type is stored as
        /// String.
        /// </summary>
        private CLDBCommon.ESDataTypes dbType_(CESEnum_BaseType bt)
        {
            if (bt == CESEnum_BaseType.esBaseTypeNum)
            {
                return CLDBCommon.ESDataTypes.Double;
            }
            if (bt == CESEnum_BaseType.esBaseTypeDate)
            {
                return CLDBCommon.ESDataTypes.Date;
            }
            return CLDBCommon.ESDataTypes.String;
        }

        /// <summary>
        /// Finds the field whose range in ts/t/f covers cell (r, c) on sheet sh, with both bounds
        /// inclusive, and takes the first match. It returns a non-null field or throws the resource
        /// message R84052, formatted with sh, r and c.
        /// </summary>
        public XlField GetFldWithPosition(int sh, int r, int c)
        {
            XlField fld = null;
            XmlNode xNode = moTsNode.SelectSingleNode("t/f[@sh='" + sh + "' and @r1<=" + r + " and @r2>=" + r + " and @c1<=" + c + " and @c2>=" + c + "]");
            if (xNode != null)
            {
                int iOrderNum = System.Convert.ToInt32(Util.GetAttribute(xNode, "i"));
                fld = m_oTabs.GetFld(iOrderNum);
            }
            if (fld == null)
            {
                string str = mRm.GetString("R84052");
                throw new Exception(Util.RmFunc(str, sh.ToString(), r.ToString(), c.ToString()));
            }
            return fld;
        }

        /// <summary>
        /// Creates auto-ids for the fields in fldsHasAutoId and shows the generated values. The
        /// sheet's data is first written to the local database, limited to rngLimit and bindTabs,
        /// so the generator works on current values.
        /// </summary>
        public void MakeAutoIdOnFldChged(string fldsHasAutoId, string bindTabs, bool hasMatchRng = false, XlRng rngLimit = null)
        {
            this.moBaseBook.xl_2_localDb(rngLimit, bindTabs, hasMatchRng);
            string sTrgAutoIDOps = "";
            Dictionary<string, string> hFldNames = new Dictionary<string, string>();
            // Each item must be "table.field", and an item without a dot throws
            // IndexOutOfRangeException. Items are grouped per table, so "T1.A,T1.B,T2.C" becomes
            // "T1:A,B;T2:C".
            string[] saFlds = fldsHasAutoId.Split(',');
            foreach (string sFld in saFlds)
            {
                string[] saTri = sFld.Split('.');
                if (hFldNames.ContainsKey(saTri[0]))
                {
                    hFldNames[saTri[0]] = hFldNames[saTri[0]] + "," + saTri[1];
                }
                else
                {
                    hFldNames.Add(saTri[0], saTri[1]);
                }
            }
            foreach (string sTabLocalName in hFldNames.Keys)
            {
                Pubfunc.f_appItemToList(sTabLocalName + ":" + hFldNames[sTabLocalName], ref sTrgAutoIDOps, ";");
            }
            cESM oEsm = new cESM();
            oEsm.Connect(this.m_conn, "", Util.localDbKey(this.m_conn));
            string sVals = "";
            // A failed generation throws with the cESM error text, so no partial values are shown.
            if (!oEsm.CreAutoIdBeforeSave(thisBook.kk, thisBook.RtId, thisBook.wftId, this.thisBook.RcId, this.thisBook.WiId, ref sVals, sTrgAutoIDOps, 0))
            {
                throw new Exception(oEsm.ErrDescription);
            }
            if (!string.IsNullOrEmpty(sVals))
            {
                this.showDataOnFlds(sVals, false, true, true);
            }
        }

        public void MakeAutoIdByPosition(int sheetId, int r1, int c1)
        {
            XlField oFld = this.GetFldWithPosition(sheetId, r1, c1);
            if (oFld == null)
            {
                return;
            }
            // An r2 and c2 of -1 leave the limit open-ended from the triggering cell. The field's
            // own table is passed as the only bound table.
            XlRng rngLimit = new XlRng();
            rngLimit.SetRng(r1, c1, -1, -1, sheetId);
            this.MakeAutoIdOnFldChged(oFld.TriggerAutoId, oFld.Parent.LocalName, true, rngLimit);
        }

        public void EncodeByPosition(int sheetId, int r1, int c1)
        {
            XlField oFld = this.GetFldWithPosition(sheetId, r1, c1);
            if (oFld == null)
            {
                return;
            }
            XlRng rngLimit = new XlRng();
            rngLimit.SetRng(r1, c1, -1, -1, sheetId);
            this.EncodeOnFldChged(oFld.TriggerEncode, oFld.Parent.LocalName, rngLimit, true);
        }

        /// <summary>
        /// Splits a barcode value held in the field at (r1, c1) into the field's bound fields, in
        /// order. This happens only when the field's first standard has BarcodeMia set and the
        /// value is not empty.
        /// </summary>
        public void DecodeByPosition(int sheetId, int r1, int c1)
        {
            XlField oFld = this.GetFldWithPosition(sheetId, r1, c1);
            if (oFld == null)
            {
                return;
            }
            List<List<EsWeb.Models.cell>> arrShVal = this.m_oXlBookData.cells[sheetId - 1];
            cell oSrcCell = arrShVal[oFld.Rng.r1 - 1][oFld.Rng.c1 - 1];
            if (!oFld.m_oFldStdList[0].BarcodeMia)
            {
                return;
            }
            string v = oSrcCell.v;
            if (v.Length == 0)
            {
                return;
            }
            ESStd2dBarCodeRepo oRepo = new ESStd2dBarCodeRepo();
            oRepo.Connect(m_conn, "", "");
            ESStd2dBarCode item = oRepo.GetOne(oFld.StdId);
            if (oRepo.ErrNumber != 0)
            {
                throw new Exception(oRepo.ErrDescription);
            }
            // Empty pieces are dropped. With "|" as the separator, "A||B" gives two pieces, and B
            // goes to the second bound field, not the third.
            string[] sa = v.Split(new string[] { item.SplitChars }, System.StringSplitOptions.RemoveEmptyEntries);
            int fldsNum = oFld.m_oFldIdBinds.Count; int valsNum = sa.Length;
            if (fldsNum == 0)
            {
                return;
            }

            for (int i = 0; i < fldsNum; i++)
            {
                XlField oFldBind = m_oTabs.GetFld(oFld.m_oFldIdBinds[i].BindRtfId);
                if (oFldBind == null)
                {
                    continue;
                }
                cell oCell = m_oXlBookData.cells[oFldBind.sheetId - 1][oFldBind.Rng.r1 - 1][oFldBind.Rng.c1 - 1];
                // Bound fields beyond the number of pieces are cleared. Example: two pieces and
                // three bound fields leave the third field empty.
                if (i >= valsNum)
                {
                    oCell.v = "";
                    oCell.txt = "";
                    oCell.dyns = "";
                }
                else
                {
                    oCell.v = sa[i];
                    moFormat.getValByStyle(oCell.fid, ref oCell.v, ref oCell.txt, ref oCell.dyns);
                }
                // Every bound field's new value is also recorded in mhResult, so the change is
                // pushed back along with the other results.
                this.m_oPushResult.PushV(ref mhResult, oFldBind.sheetId - 1, oFldBind.Rng.r1, oFldBind.Rng.c1, oCell.v, oCell.txt, oFldBind.fldId);
            }
        }

        /// <summary>
        /// Returns the value of 0-based cell (sheetNo, r, c) and passes its display text back
        /// through txt.
        /// </summary>
        private string getValForXml(int sheetNo, int r, int c, ref string txt)
        {
            if (thisBook.isWps)
            {
                // The WPS data is addressed by field, so the position is made 1-based and turned
                // into a record offset inside the field that covers it. A position outside any
                // field yields "".
                sheetNo++;
                r++;
                c++;
                var oldFld = xlTables.FindFldByPos(sheetNo, r, c);
                if (oldFld == null) return "";
                var rStep = 0;
                var cStep = 0;
                // A simple table offsets both ways and a byRow table offsets by row. A byCol table
                // puts its column offset into rStep because its records run across columns. Any
                // other style reads the field's first record.
                if (oldFld.Parent.Style == CESEnum_TabStyle.simple)
                {
                    rStep = r - oldFld.Rng.r1;
                    cStep = c - oldFld.Rng.c1;
                }
                else if (oldFld.Parent.Style != CESEnum_TabStyle.byCol)
                {
                    if (oldFld.Parent.Style == CESEnum_TabStyle.byRow)
                    {
                        rStep = r - oldFld.Rng.r1;
                    }
                }
                else
                {
                    rStep = c - oldFld.Rng.c1;
                }
                var v = JsCaseBook.JsBookData.GetFld(oldFld, rStep, cStep);
                txt = v.txt;
                return v.v;
            }
            cell cell = this.m_oXlBookData.cells[sheetNo][r][c];
            txt = cell.txt;
            return cell.v;
        }

        /// <summary>
        /// Removes from the print template the sheets that must not print, together with their
        /// tables (also from DNode), sheet nodes and style nodes. With sh &gt; -1, every sheet
        /// except sh is removed. Hidden sheets are always removed.
        /// </summary>
        private void print_cutSheet(ref System.Xml.XmlElement tpRoot, ref System.Xml.XmlElement DNode, int sh)
        {
            XmlNodeList nr;
            string sIDs = "";
            if (sh > -1)
            {
                nr = tpRoot.SelectNodes("WebContent/bk/sh[@i!=" + sh + "]");
                if (nr.Count > 0)
                {
                    foreach (XmlElement tn in nr)
                    {
                        Pubfunc.f_appItemToList(tn.GetAttribute("i"), ref sIDs, ",");
                    }
                }
            }
            nr = tpRoot.SelectNodes("WebContent/bk/sh[@hide=1]");
            if (nr.Count > 0)
            {
                foreach (XmlElement tn in nr)
                {
                    Pubfunc.f_appItemToList(tn.GetAttribute("i"), ref sIDs, ",");
                }
            }
            if (sIDs != "")
            {
                // Padding both the list and @sh with commas matches whole ids only. Example: sIDs
                // "1,3" becomes ",1,3,", which contains ",3," but not ",13,".
                string Condi = "[contains('," + sIDs + ",',concat(',',@sh,','))]";
                nr = tpRoot.SelectNodes("ts/t" + Condi);
                foreach (XmlElement tn in nr)
                {
                    tn.ParentNode.RemoveChild(tn);
                    XmlNode tn1 = DNode.SelectSingleNode("t[@i=" + tn.GetAttribute("i") + "]");
                    if (tn1 != null)
                    {
                        tn1.ParentNode.RemoveChild(tn1);
                    }
                }
                Condi = "[contains('," + sIDs + ",',concat(',',@i,','))]";
                nr = tpRoot.SelectNodes("WebContent/bk/sh" + Condi);
                foreach (XmlElement tn in nr)
                {
                    tn.ParentNode.RemoveChild(tn);
                }
                nr = tpRoot.SelectNodes("WebContent/cs/cssh" + Condi);
                foreach (XmlElement tn in nr)
                {
                    tn.ParentNode.RemoveChild(tn);
                }
            }
        }

        /// <summary>
        /// Fills v and txt on flagged cells (fs=1) that lie outside any field (inf missing or 0),
        /// across every cssh sheet. The sheet index comes from the parent node's 1-based i, and r1
        /// and c1 are 1-based.
        /// </summary>
        private void makeRcXml_getCellNotInFld(System.Xml.XmlElement csRoot, int sh)
        {
            System.Xml.XmlNodeList oRows = csRoot.SelectNodes("cssh/c[(not(@inf) or @inf=0) and @fs=1 ]");
            foreach (XmlElement f in oRows)
            {
                var iShIdx = System.Convert.ToInt32(f.ParentNode.Attributes.GetNamedItem("i").InnerText) - 1;
                var lr1 = System.Convert.ToInt32(f.GetAttribute("r1"));
                var lc1 = System.Convert.ToInt32(f.GetAttribute("c1"));
                if (thisBook.isWps)
                {
                    // In WPS mode values come from prtVals, matched on 0-based indices. A cell
                    // without a match keeps its template attributes.
                    var v = this.JsCaseBook.JsBookData.prtVals.FirstOrDefault(x => x.sh == iShIdx && x.r == lr1 - 1 && x.c == lc1 - 1);
                    if (v != null)
                    {
                        f.SetAttribute("v", v.v);
                        f.SetAttribute("txt", v.txt);
                    }
                    continue;
                }
                string sCv = m_oXlBookData.cells[iShIdx][lr1 - 1][lc1 - 1].v;
                string sCt = m_oXlBookData.cells[iShIdx][lr1 - 1][lc1 - 1].txt;
                f.SetAttribute("v", sCv);
                f.SetAttribute("txt", sCt);
            }
        }

        /// <summary>
        /// Writes the source and extent of cell (r, c) onto vNode. Here sh is 0-based, while r and
        /// c are 1-based. Example: a rowSpan of 3 at r = 4 gives r2 = 6, and a cell with no span
        /// has r2 = r.
        /// </summary>
        private void SetShapeInfoForPrint(System.Xml.XmlNode vNode, int sh, int r, int c)
        {
            cell oCell = m_oXlBookData.cells[sh][r - 1][c - 1]; //需减1
            // Cells whose s is below -1, such as the -5 set on old merge anchors by the expand
            // helpers, are skipped.
            if (System.Convert.ToInt16(oCell.s) < -1)
            {
                return;
            }
            Util.SetAttribute(vNode, "src", oCell.src);
            Util.SetAttribute(vNode, "sh", sh + 1);
            Util.SetAttribute(vNode, "r1", r);
            Util.SetAttribute(vNode, "c1", c);
            if (string.IsNullOrWhiteSpace(oCell.rowSpan))
            {
                Util.SetAttribute(vNode, "r2", r);
            }
            else
            {
                Util.SetAttribute(vNode, "r2", r + System.Convert.ToInt32(oCell.rowSpan) - 1);
            }
            if (string.IsNullOrWhiteSpace(oCell.colSpan))
            {
                Util.SetAttribute(vNode, "c2", c);
            }
            else
            {
                Util.SetAttribute(vNode, "c2", c + System.Convert.ToInt32(oCell.colSpan) - 1);
            }
        }
    }
}
