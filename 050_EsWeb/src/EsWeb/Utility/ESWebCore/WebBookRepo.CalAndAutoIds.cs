using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Text;
using System.Web;
using System.Xml;
using System.Linq;
using System.Resources;
using System.Drawing;

using CLDBCommon;
using ICSharpCode.SharpZipLib.Zip;

using EsWeb.Models;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
#if false // copy: the built one stands in 011_ESWeb10
        private string _GetFldSize(string fld, int w, int h)
        {
            Size size = new Size(w, h);
            int iFldId = 0;
            // fld is expected as "F" plus a field id, for example "F12". If it does not parse, the
            // requested w and h are kept.
            if (int.TryParse(fld.TrimStart('F'), out iFldId))
            {
                XlField oFld = xlTables.GetFld(iFldId);
                if (oFld != null)
                {
                    size = new Size(w, h);
                    // Card fields use their whole range. Array_r fields use only the first row
                    // across their columns, and Array_c fields only the first column down their
                    // rows.
                    if (oFld.Parent.Style == CESEnum_TabStyle.Card)
                        size = GetCellSize(oFld.sheetId, oFld.Rng.r1, oFld.Rng.c1, oFld.Rng.r2, oFld.Rng.c2);
                    else if (oFld.Parent.Style == CESEnum_TabStyle.Array_r)
                        size = GetCellSize(oFld.sheetId, oFld.Rng.r1, oFld.Rng.c1, oFld.Rng.r1, oFld.Rng.c2);
                    else if (oFld.Parent.Style == CESEnum_TabStyle.Array_c)
                        size = GetCellSize(oFld.sheetId, oFld.Rng.r1, oFld.Rng.c1, oFld.Rng.r2, oFld.Rng.c1);
                    else
                        size = GetCellSize(oFld.sheetId, oFld.Rng.r1, oFld.Rng.c1, oFld.Rng.r1, oFld.Rng.c1);
                }
            }
            // Two is taken off each side. Example: the 300 by 300 default gives "F5|298\298".
            return fld + "|" + (size.Width - 2) + @"\" + (size.Height - 2);
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 通过表达式获取表单字段值中的图片区域大小
        /// </summary>
        /// <param name="flds">表达式，如 "T1:F1,F2,F3;T2:F4,F5,F6;"</param>
        /// <returns>有图片控件大小的字符串，如 "T1:F1|120\30,F2|20\30;T2:F4|40\45,F5|120\30,F6|40\45;"</returns>
        private string GetFldSize(string flds)
        {
            int imgWidth = 300;
            int imgHeight = 300;
            string[] arrTab = flds.Split(';');
            int iTableNum = arrTab.Length;
            string t, ffText;
            Dictionary<string, string> oHash = new Dictionary<string, string>();
            string[] arrItem;
            int iItemNum;
            string ff;
            for (int i = 0; i < iTableNum; i++)
            {
                t = arrTab[i].Split(':')[0];
                ffText = arrTab[i].Split(':')[1];
                arrItem = ffText.Split(',');
                iItemNum = arrItem.Length;
                ffText = "";
                for (int j = 0; j < iItemNum; j++)
                {
                    ff = _GetFldSize(arrItem[j], imgWidth, imgHeight);
                    Pubfunc.f_appItemToList(ff, ref ffText, ",");
                }
                // Add throws if a table prefix appears twice in flds.
                oHash.Add(t, ffText);
            }
            if (oHash.Count > 0)
                flds = joinHash(ref oHash, ";", ":", true);
            else
                flds = "";
            return flds;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        public string joinHash(ref Dictionary<string, string> objHash, string itemSpe="", string keyValSpe="", bool keyIsFirst=false)
        {
            string res = "";
            int iRow = 0;
            string sC = "";
            foreach (string akey  in objHash.Keys)
            {
                string sVal = objHash[akey];
                // The key is written alone when the value is empty, no key-value separator is
                // given, or the value equals the key. Example: {"T1":"F1|298\298"} with ";", ":",
                // true gives "T1:F1|298\298".
                if (sVal.Length > 0 && keyValSpe.Length > 0 && akey != sVal)
                {
                    if (keyIsFirst == false)
                        sC = sVal + keyValSpe + akey;
                    else
                        sC = akey + keyValSpe + sVal;
                }
                else
                    sC = akey;
                if (iRow > 0)
                    res += itemSpe;
                res += sC;
                iRow += 1;
            }
            return res;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        ///  字段值变化时,进行流水号的处理
        /// </summary>
        /// <param name="fldsHasEncode">变化值的字段(,分隔)</param>
        /// <param name="bindTabs">所有表</param>
        public void EncodeOnFldChged(string fldsHasEncode, string bindTabs, XlRng rngLimit = null,bool hasMatchRng = false)
        {
            string flds = ""; Dictionary<string, string> hashFlds = new Dictionary<string, string>();
            // Runs before CreBarcode, so the local database holds the sheet values first.
            moBaseBook.xl_2_localDb(rngLimit, bindTabs, hasMatchRng);
            // Input items are "table.field", for example "T1.F1,T1.F2,T2.F4". They are grouped
            // into "T1:F1,F2;T2:F4". An item without "." throws on arrItem[1].
            string[] arrFlds = fldsHasEncode.Split(',');
            string[] arrItem;
            foreach (string fld in arrFlds)
            {
                arrItem = fld.Split('.');
                if (hashFlds.ContainsKey(arrItem[0]))
                    hashFlds[arrItem[0]] = hashFlds[arrItem[0]] + "," + arrItem[1];
                else
                    hashFlds.Add(arrItem[0], arrItem[1]);
            }
            foreach (string aK in hashFlds.Keys)
                Pubfunc.f_appItemToList(aK + ":" + hashFlds[aK], ref flds, ";");
            // From here on the grouped "T:F,F" form is used, including the form passed to
            // showDataOnFlds.
            fldsHasEncode = flds;
            string picFldSize = GetFldSize(flds);
            cESM oEm = new cESM();
            oEm.Connect(m_conn,"",Util.localDbKey(m_conn));
            // A failure in barcode creation aborts with the engine's own error text.
            if (oEm.CreBarcode(thisBook.kk,thisBook.RtId,thisBook.wftId,thisBook.RcId,picFldSize) != true)
                throw new Exception(oEm.ErrDescription);

            if (!string.IsNullOrEmpty(fldsHasEncode))
                showDataOnFlds(fldsHasEncode, false, true, false, true, false); //表单显示流水号

        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 此函数是页面加载时调用的
        /// </summary>
        /// <param name="CallOnOpenCase"></param>
        public void showDataOnOpenCase_(bool CallOnOpenCase = false, bool callForShowAutoId = false, bool callForEncode = false, bool callForDecode = false)
        {
            // Insert rules for opening a case run before any table is filled.
            InsRCOnOpenCase_(); //调用开案重规则
            string triggerBrcodes = ""; string triggerTabs = ""; string triggerLeaderTabs="";
            for (int iTab = 0; iTab < m_oTabs.Count; iTab++)
            {
                XlTable oTab = m_oTabs.Item(iTab);
                if (m_hBarcodeTabs.ContainsKey("T" + oTab.TabId))
                    triggerBrcodes = m_hBarcodeTabs["T" + oTab.TabId];
                if (oTab.Style == CESEnum_TabStyle.Card)
                {
                    showData_1_(oTab, CallOnOpenCase);
                }
                else if (oTab.Style != CESEnum_TabStyle.Matrix)
                {
                    showData_n_(oTab, CallOnOpenCase);
                }
                else
                {
                    showData_match(oTab, CallOnOpenCase);
                }

                if (!string.IsNullOrEmpty(triggerBrcodes))
                {
                    Rules oRule = new Rules(this,m_conn);
                    oRule.Rule_TriggerRule(triggerBrcodes, oTab);
                    // Reset so that one table's trigger codes are never applied to a later table.
                    triggerBrcodes = "";
                    if (oRule.TriggerList.Brcodes.Count > 0)
                    {
                        // Trigger codes are collected across all tables. The leader list keeps
                        // each table prefix once per table.
                        triggerTabs = triggerTabs + (!string.IsNullOrEmpty(triggerTabs) ? "," : "") + string.Join(",", oRule.TriggerList.Brcodes);
                        triggerLeaderTabs =  triggerLeaderTabs + (!string.IsNullOrEmpty(triggerLeaderTabs) ? "," : "") +
                            string.Join(",", oRule.TriggerList.Brcodes.Select(it => it.Split(new char[]{'.'})[0]).Distinct());
                    }
                }
            }
            // Numbering for every triggered field runs once, after all tables are filled, with an
            // empty limit range.
            if (!String.IsNullOrEmpty(triggerTabs))
            {
                XlRng oRng = new XlRng();
                EncodeOnFldChged(triggerTabs, triggerLeaderTabs,oRng);
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        public void CalFormulas()
        {
            if (this.m_hFormulaCells.Count == 0)
                return;

            this.moCalculator.doCalculate(m_hFormulaCells, ref mhResult);

            // The pending set is emptied, so NeedCalFormulas is false until new cells are queued.
            this.m_hFormulaCells.Clear();
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public bool NeedCalFormulas
        {
            get
            {
                return m_hFormulaCells.Count > 0;
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void calFomulasOnPageLoad(bool expandedForm = false)
        {
            this.getFomulaCellsOnPageLoad();
            if (this.NeedCalFormulas == true)
                this.CalFormulas();
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void ProcCellDataValidation()
        {
            using (IESRecordset rs = this.m_oWebContentHelper.GetAllDvsRs(this.thisBook.kk))
            {
                while (!rs.eof)
                {
                    String sId = rs.get_fieldsText("id");
                    // Ids are "sheet-row-col". A part that is not numeric makes Int32.Parse throw.
                    String[] sArr = sId.Split('-');
                    int sh = Int32.Parse(sArr[0]);
                    int r = Int32.Parse(sArr[1]);
                    int c = Int32.Parse(sArr[2]);
                    int t = rs.get_fieldsInt("t", 0);
                    cell oCell = Util.GetCell(m_oXlBookData.cells, sh, r, c);
                    // Only rules with type above zero change the cell.
                    if (t > 0)
                    {
                        oCell.dvt = t.ToString();
                        String si = rs.get_fieldsText("si");
                        // The si flag arrives as text, so it is compared with the boolean's string
                        // form.
                        if (si == "True")
                        {
                            String it = rs.get_fieldsText("it");
                            String im = rs.get_fieldsText("im");
                            oCell.dvsi = si;
                            oCell.dvit = it;
                            oCell.dvim = im;
                        }
                        oCell.ime = rs.get_fieldsText("ime");
                    }
                    rs.MoveNext();
                }
            }
        }
#endif

        //开案 后者 完成前审批退回后填写（award不退回）
#if false // copy: the built one stands in 011_ESWeb10
        private bool calAllFormulas_()
        {
            // True for a new book, or for a new work item that has a WiId and a nonzero isFirst.
            return thisBook.IsNew || (thisBook.WiId != "" && thisBook.isFirst != 0 && thisBook.IsNewWi);
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void ProcOneCell_pic_(ref cell oCell, string v, int r, int c)
        {
            cESParams oPa = new cESParams();
            oPa.SetText(0, "kk", thisBook.kk);
            oPa.SetText(1, "name", v);
            IESRecordset rs = m_oLocalDba.SelectTable("case_pic", "path", oPa);
            try
            {
                // With no stored picture the source is cleared, and the row and column are not
                // recorded.
                if (rs.eof)
                {
                    oCell.src = "";
                    return;
                }
                string path = rs.fields["path"] == DBNull.Value ? "" : (String)rs.fields["path"];
                oCell.src = Util.MakeRelative(path);

            }
            finally
            {
                if (rs != null)
                    rs.Dispose();
            }

            cESParams oPa1 = new cESParams();
            oPa1.SetInt(0, "r", r);
            oPa1.SetInt(1, "c", c);

            // Writes the cell position into the case_pic row matched by kk and name.
            m_oLocalDba.UpdateTable("case_pic", oPa1, oPa);
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void ProcOneCell_link_(ref cell oCell, string v, int r, int c)
        {
            cESParams oPa = new cESParams();
            oPa.SetText(0, "kk", thisBook.kk);
            oPa.SetText(1, "name", v);
            String path = "", type = "", display="";
            IESRecordset rs = m_oLocalDba.SelectTable("case_link", "path,type,display", oPa);
            try
            {
                // With no stored link the cell is left untouched.
                if (rs.eof)
                    return;
                path = rs.fields["path"] == DBNull.Value ? "" : (String)rs.fields["path"];
                // The path is made relative unless it contains "http:" in any case, the type is
                // "@URL", or it is empty.
                if (!path.ToLower().Contains("http:") && (rs.fields["type"] as string) != "@URL" && !String.IsNullOrEmpty(path))
                    path = Util.MakeRelative(path);

                display = rs.fields["display"] == DBNull.Value ? "" : (String)rs.fields["display"];
                // An empty path gets a token built from the value and the session id.
                if (String.IsNullOrEmpty(path))
                    oCell.tk = Util.Md5(v + m_conn.loginInfo.sesId);
            }
            finally
            {
                if (rs != null)
                    rs.Dispose();
            }
            // The display text is preferred over the path as the shown text.
            string val = (display == "" ? path : display);
            oCell.src = path;
            oCell.txt = val;

            cESParams oPa1 = new cESParams();
            oPa1.SetInt(0, "r", r);
            oPa1.SetInt(1, "c", c);
            m_oLocalDba.UpdateTable("case_link", oPa1, oPa);
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private bool validSign(XlField f)
        {
            // The sign records are loaded once and reused for later fields.
            if (this.m_oSignRcs == null)
            {
                ESSignRcRepo oRcRepo = new ESSignRcRepo();
                oRcRepo.Connect(m_conn, "", "");

                m_oSignRcs = oRcRepo.GetListByRcId(thisBook.RcId);
            }
            ESSignRcInfo oRc = m_oSignRcs.Item(f.LocalName);
            if (oRc == null)
                return false;
            else
            {
                cESM em = new cESM();
                em.Connect(m_conn, "", Util.localDbKey(m_conn));
                string cont = "";
                // Bound field ids take precedence. Otherwise the protected content is checked
                // against the first standard's sign bindings.
                if (oRc.BindRtfIds != "")
                    cont = em.GetSignFldsValues(thisBook.kk, thisBook.RtId, oRc.BindRtfIds);
                else if (oRc.ProtectContent != "")
                {
                    XlTable oTab = f.Parent;
                    ESRtField oRtf = m_oESTabs.Item("T" + oTab.TabId).Fields.Item(f.LocalName);
                    cont = em.GetSignFldsValues(thisBook.kk, thisBook.RtId, oRtf.FldStdList[0].FldSign.BindRtfIds);
                }
                return cont.Equals(oRc.ProtectContent);
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void expandArrV0_setMergeR(cell oCell, List<List<cell>> arrTab, List<cell> arrTrOld, List<cell> arrTrBase, ref string sC, int r, int c, int insNum)
        {
            // sC lists columns already widened in this pass. Each merge is therefore stretched
            // once, even when several of its cells are visited.
            if (Pubfunc.f_itemExists(c.ToString(), sC, ","))
                return;

            cell oCell0;

            // This cell heads a vertical merge in the old row. The span moves to the same column
            // of arrTrOld, and the cell is marked with s = -5.
            if (!String.IsNullOrWhiteSpace(oCell.rowSpan))
            {
                oCell0 = arrTrOld[c];
                oCell.rowSpan = "";
                oCell.s = (-5).ToString();
            }
            else
            {
                // Otherwise mergedR is this cell's offset below its merge head, so the head is
                // found mergedR rows up.
                oCell0 = Util.GetCell(arrTab, r - Convert.ToInt32(oCell.mergedR), c);
            }

            // The head grows by the inserted rows. Example: rowSpan 3 with insNum 2 becomes 5.
            oCell0.rowSpan = (Convert.ToInt32(oCell0.rowSpan) + insNum).ToString();

            int i, n, k;
            int iC = (String.IsNullOrWhiteSpace(oCell0.colSpan) ? 1 : Convert.ToInt32(oCell0.colSpan)) - 1;

            for (k = 0; k <= iC; k++)
            {
                if (String.IsNullOrEmpty(Util.GetCell(arrTrBase, c + k).mergedR))
                {
                    Util.GetCell(arrTrBase, c + k).mergedR = "0";
                }
            }

            if (sC.Length > 0)
                sC += ",";
            sC += c;
            for (k = 1; k <= iC; k++)
            {
                sC += "," + (c + k);
            }

            // n is how many rows of the merge lay below this cell before the insert. Example:
            // rowSpan 4 becomes 6 with insNum 2, and mergedR is 1, so n = 6 - 1 - 1 - 2 = 2. Only
            // those rows get their mergedR offset raised by insNum.
            for (n = Convert.ToInt32(oCell0.rowSpan) - Convert.ToInt32(oCell.mergedR) - 1 - insNum, i = 1; i <= n; i++)
            {
                for (k = 0; k <= iC; k++)
                {
                    if (arrTab.Count >= r + i)
                    {
                        cell oCell1 = Util.GetCell(arrTab, r + i, c + k);
                        if (!String.IsNullOrEmpty(oCell1.mergedR))
                            oCell1.mergedR = (Convert.ToInt32(oCell1.mergedR) + insNum).ToString();
                    }
                }
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private bool expandArrV0_setMergeC(cell oCell, List<List<cell>> arrTab, List<cell> arrTrOld, ref string sR, int r, int c, int insNum)
        {
            cell oCell0, oCell1; int row = r;

            if (!String.IsNullOrWhiteSpace(oCell.colSpan))
            {
                oCell0 = Util.GetCell(arrTrOld, c);
                oCell.colSpan = "";
                oCell.s = (-5).ToString();
            }
            else
            {
                row = r - ConvertHelper.ToInt32(oCell.mergedR);
                oCell0 = arrTab[row][c - ConvertHelper.ToInt32(oCell.mergedC)];
                if (String.IsNullOrWhiteSpace(oCell0.colSpan))
                    return false;
            }

            // sR lists rows whose head was already widened. This keeps the colSpan from growing
            // twice for one insert.
            if (!Pubfunc.f_itemExists(row.ToString(), sR, ","))
            {
                oCell0.colSpan = (ConvertHelper.ToInt32(oCell0.colSpan) + insNum).ToString();
                if (sR.Length > 0)
                    sR += ",";
                sR += row;
            }

            int i, n;
            if (String.IsNullOrWhiteSpace(oCell.mergedC))
                oCell.mergedC = "0";
            // Raises the mergedC offset of the cells to the right that were already part of this
            // merge before the insert.
            for (n = Convert.ToInt32(oCell0.colSpan) - Convert.ToInt32(oCell.mergedC) - 1 - insNum, i = 1; i <= n; i++)
            {
                oCell1 = Util.GetCell(arrTrOld, c + i);
                oCell1.mergedC = (Convert.ToInt32(oCell1.mergedC) + insNum).ToString();
            }
            return true;

        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void GetNeedCalOnRng(string flag, int iSheetNo, int rng1, int rng2)
        {
            if (m_hAllFormula.Count == 0)
                return;
            foreach (string aK in this.m_hAllFormula.Keys)
            {

                ESWebFormula oF = this.m_hAllFormula[aK];
                // A flag of "r" filters by row. Any other value filters by column. Both bounds are
                // inclusive.
                if (flag == "r")
                {
                    if (oF.r < rng1)
                        continue;
                    if (oF.r > rng2)
                        continue;
                }
                else
                {
                    if (oF.c < rng1 || oF.c > rng2)
                        continue;
                }
                string Id = ESCalculator.joinId(oF.sh, oF.r, oF.c);
                // A formula already pending is skipped, so its dependents are not traversed again.
                if (!m_hFormulaCells.ContainsKey(Id))
                {
                    m_hFormulaCells.Add(Id, oF);
                    moCalculator.getNeedCalCellsByParam(oF.sh, oF.r, oF.c, m_hAllFormula, ref m_hFormulaCells);
                }
            }

        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void GetNeedCalParamOnRng(int iSheetNo, int r1, int c1, int r2, int c2)
        {
            for (int i = r1; i <= r2; i++)
            {
                for (int j = c1; j <= c2; j++)
                {
                    string Id = ESCalculator.joinId(iSheetNo, i, j);
                    if (!m_hFormulaCells.ContainsKey(Id))
                        moCalculator.getNeedCalCellsByParam(iSheetNo, i, j, m_hAllFormula, ref m_hFormulaCells);
                }
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void calFormulasOnExpened(bool isInsert, string insertFlag, int insertIdx, int lNum, int iSheetNo)
        {
            if (m_hAllFormula.Count == 0)
                return;

            // Covers insertIdx through insertIdx + lNum - 1. Example: insertIdx 5 with lNum 3
            // takes 5 to 7.
            GetNeedCalOnRng(insertFlag, iSheetNo, insertIdx, insertIdx + lNum - 1);
            int r1, r2, c1, c2;
            if (!isInsert)
            {
                if (insertFlag == "r")
                {
                    r1 = insertIdx; r2 = insertIdx + lNum - 1;
                    c1 = (int)this.m_oXlBookData.sheets[iSheetNo - 1].rngPramsC1; c2 = (int)this.m_oXlBookData.sheets[iSheetNo - 1].rngPramsC2;
                }
                else
                {
                    r1 = (int)this.m_oXlBookData.sheets[iSheetNo - 1].rngPramsR1; r2 = (int)this.m_oXlBookData.sheets[iSheetNo - 1].rngPramsR2;
                    c1 = insertIdx; c2 = insertIdx + lNum - 1;
                }
                if (r1 > 0 && r2 > 0 && c1 > 0 && c2 > 0)
                {
                    // Without an insert, the parameter rectangle starts one row or column before
                    // insertIdx. The step is skipped when any sheet bound is zero or below.
                    GetNeedCalParamOnRng(iSheetNo, insertFlag == "r" ? r1 - 1 : r1, insertFlag != "r" ? c1 - 1 : c1, r2, c2);
                }
            }

            // Formulas that call ROW() or COLUMN() depend on position, so all of them are
            // recalculated after the layout shifts.
            string likeStr = insertFlag == "r" ? "ROW()" : "COLUMN()";
            Dictionary<string, ESWebFormula> hCell = this.m_oWebContentHelper.GetFsByFunc(thisBook.kk, likeStr);
            foreach (String sId in hCell.Keys)
            {
                ESWebFormula oF = hCell[sId];
                this.GetNeedCalOnRCNode(oF.sh, oF.r, oF.c);
            }
            if (NeedCalFormulas)
                CalFormulas();
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private bool UnmergeOrMergeFlds(string fldLocalNames, bool unmerge)
        {
            bool mergedChanged = false;
            // Nothing changes when the book is hidden or the list is empty. Fields that are not
            // merged are skipped.
            if (!thisBook.Visible)
                return mergedChanged;
            if (String.IsNullOrEmpty(fldLocalNames))
                return mergedChanged;
            String[] arrLocalNames = fldLocalNames.Split(',');
            foreach (String localName in arrLocalNames)
            {
                XlField oFld = m_oTabs.GetFld(localName);
                if (oFld != null && oFld.IsMerge)
                {
                    if (unmerge)
                    {
                        XlRng rng = oFld.Rng;
                        xl_UnMerge(rng, oFld.Parent.Style);
                        oFld.Rng = rng;
                    }
                    else
                    {
                        xl_setMergeByMergeDepend(oFld);
                    }
                    mergedChanged = true;
                }
            }
            // True when at least one merged field was handled.
            return mergedChanged;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void xl_setMergeByMergeDepend(XlField fld)
        {
            XlRng rngMergeDepend = null;
            bool bHasDepend = false;
            XmlNode xNode = moTsNode.SelectSingleNode("t/f[@i='" + fld.fldId + "']");
            if (xNode != null)
            {
                int mergeDependFldId = Convert.ToInt32(Util.GetAttribute(xNode, "mergeDependFld"));
                // A mergeDependFld of 0 means the field merges on its own range. A dependent range
                // is placed on the field's own sheet.
                if (mergeDependFldId != 0)
                {
                    XmlNode xNodeDepend = moTsNode.SelectSingleNode("t/f[@i='" + mergeDependFldId + "']");
                    int r1 = Convert.ToInt32(Util.GetAttribute(xNodeDepend, "r1"));
                    int c1 = Convert.ToInt32(Util.GetAttribute(xNodeDepend, "c1"));
                    int r2 = Convert.ToInt32(Util.GetAttribute(xNodeDepend, "r2"));
                    int c2 = Convert.ToInt32(Util.GetAttribute(xNodeDepend, "c2"));
                    rngMergeDepend = new XlRng();
                    rngMergeDepend.SetRng(r1, c1, r2, c2, fld.Rng.sheetIdx);
                    bHasDepend = true;
                }
            }
            xl_setMerge(fld.Rng, fld.Parent.Style, bHasDepend, rngMergeDepend);
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private CLDBCommon.ESDataTypes dbType_(CESEnum_BaseType bt)
        {
            if (bt == CESEnum_BaseType.esBaseTypeDate)
                return ESDataTypes.DTDate;
            else if (bt == CESEnum_BaseType.esBaseTypeNum)
                return ESDataTypes.DTNumeric;
            else
                return ESDataTypes.DTText;
        }
#endif

        #region 获取表名，字段名
#if false // copy: the built one stands in 011_ESWeb10
        public XlField GetFldWithPosition(int sh, int r, int c)
        {
            XlField oFld = null;
            // This takes the first field whose rectangle on sheet sh holds the cell.
            var node = moTsNode.SelectSingleNode("t/f[@sh='" + sh + "' and @r1<=" + r + " and @r2>=" + r + " and @c1<=" + c + " and @c2>=" + c + "]");
            if (node != null)
            {
                int id = Convert.ToInt32(Util.GetAttribute(node, "i"));
                oFld = m_oTabs.GetFld(id);
            }
            // Throws instead of returning null when no field covers the cell.
            if (oFld == null)
                throw new Exception(Util.RmFunc(mRm.GetString("R84052"), sh.ToString(), r.ToString(), c.ToString()));


            return oFld;
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        ///  用法同EncodeOnFldChged
        /// </summary>
        /// <param name="fldsHasAutoId"></param>
        /// <param name="bindTabs"></param>
        /// <param name="rngLimit">范围可能和实际appxl对应的范围有出路, 所以只是用来参口号过滤. 会保存到服务端的</param>
        public void MakeAutoIdOnFldChged(string fldsHasAutoId, string bindTabs, bool hasMatchRng = false, XlRng rngLimit = null)
        {
            moBaseBook.xl_2_localDb(rngLimit, bindTabs, hasMatchRng);
            string flds = "";
            Dictionary<string, string> hashFlds = new Dictionary<string, string>();
            string[] arrFlds = fldsHasAutoId.Split(',');
            string[] arrItem;
            foreach (string fld in arrFlds)
            {
                arrItem = fld.Split('.');
                if (hashFlds.ContainsKey(arrItem[0]))
                    hashFlds[arrItem[0]] = hashFlds[arrItem[0]] + "," + arrItem[1];
                else
                    hashFlds.Add(arrItem[0], arrItem[1]);
            }
            foreach (string aK in hashFlds.Keys)
                Pubfunc.f_appItemToList(aK + ":" + hashFlds[aK], ref flds, ";");
            cESM oEm = new cESM(); string autoIdFlds = "";
            oEm.Connect(m_conn,"",Util.localDbKey(m_conn));
            if (!oEm.CreAutoIdBeforeSave(thisBook.kk, thisBook.RtId, thisBook.wftId, thisBook.RcId, thisBook.WiId, ref autoIdFlds, flds, 0))
                throw new Exception(oEm.ErrDescription);
            // Only the fields that CreAutoIdBeforeSave reports through autoIdFlds are shown again.
            if (!string.IsNullOrEmpty(autoIdFlds))
                showDataOnFlds(autoIdFlds, false, true, true, false, false);
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 固定表列,请变化的值,如果是分割的,那么渐渐分割后的字段.保存前调用
        /// </summary>
        /// <param name="sheetId">sh</param>
        /// <param name="r1"></param>
        /// <param name="c1"></param>
        public void MakeAutoIdByPosition(int sheetId, int r1, int c1)
        {
            XlField oFld = GetFldWithPosition(sheetId, r1, c1);
            if (oFld == null)
                return;
            XlRng xlRng = new XlRng();
            xlRng.SetRng(r1, c1, -1, -1, sheetId);
            MakeAutoIdOnFldChged(oFld.TriggerAutoId, oFld.Parent.LocalName, true, xlRng);
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        public void EncodeByPosition(int sheetId, int r1, int c1)
        {
            XlField oFld = GetFldWithPosition(sheetId, r1, c1);
            if (oFld == null)
                return;
            XlRng xlRng = new XlRng();
            xlRng.SetRng(r1, c1, -1, -1, sheetId);
            EncodeOnFldChged(oFld.TriggerEncode, oFld.Parent.LocalName, xlRng, true);
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public void DecodeByPosition(int sheetId, int r1, int c1)
        {
            XlField oFld = GetFldWithPosition(sheetId, r1, c1);
            if (oFld == null)
                return;
            // Field sheet ids and ranges are 1-based, and the cell arrays are 0-based.
            List<List<cell>> arrSh = m_oXlBookData.cells[sheetId - 1];
            cell oCell = arrSh[oFld.Rng.r1 - 1][oFld.Rng.c1 - 1];
            // Only fields whose first standard has BarcodeMia set are split. Empty text leaves the
            // bound fields unchanged.
            if (!oFld.m_oFldStdList[0].BarcodeMia) return;

            string txt = oCell.v; if (txt.Length == 0) return;
            ESStd2dBarCodeRepo oSdRepo = new ESStd2dBarCodeRepo();
            oSdRepo.Connect(m_conn, "", "");
            ESStd2dBarCode oSd = oSdRepo.GetOne(oFld.StdId);
            if (oSdRepo.ErrNumber != 0)
                throw new Exception(oSdRepo.ErrDescription);
            // RemoveEmptyEntries drops empty parts between repeated separators. Example: "A||B"
            // split on "|" gives A and B, so B goes to the second bound field, not the third.
            string[] arrF = txt.Split(new string[] { oSd.SplitChars }, StringSplitOptions.RemoveEmptyEntries);
            int iT = oFld.m_oFldIdBinds.Count;
            int iF = arrF.Length;
            if (iT != 0)
            {
                for (int i = 0; i < iT; i++)
                {
                    XlField oFld0 = m_oTabs.GetFld(oFld.m_oFldIdBinds[i].BindRtfId);
                    if (oFld0 != null)
                    {
                        cell oCell0 = this.m_oXlBookData.cells[oFld0.sheetId - 1][oFld0.Rng.r1 - 1][oFld0.Rng.c1 - 1];
                        // Bound fields beyond the scanned parts are cleared, and extra parts are
                        // ignored. A bound field that is not found still uses up its index.
                        if (i >= iF)
                        {
                            oCell0.v = ""; oCell0.txt = ""; oCell0.dyns = "";
                        }
                        else
                        {
                            oCell0.v = arrF[i];
                            moFormat.getValByStyle(oCell0.fid, ref oCell0.v, ref oCell0.txt, ref oCell0.dyns);
                        }
                        m_oPushResult.PushV(ref mhResult, oFld0.sheetId - 1, oFld0.Rng.r1, oFld0.Rng.c1, oCell0.v, oCell0.txt, oFld0.fldId);
                    }
                }
            }
        }
#endif
        #endregion

#if false // copy: the built one stands in 011_ESWeb10
        private string getValForXml(int sheetNo, int r, int c, ref string txt)
        {
            // Unlike the other cell lookups here, all three indices are already 0-based.
            cell oCell = this.m_oXlBookData.cells[sheetNo][r][c];
            txt = oCell.txt; return oCell.v;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void print_cutSheet(ref XmlElement tpRoot, ref XmlElement DNode, int sh)
        {
            XmlNodeList nList;
            string sheetIdPrint = ""; string cond = "";
            // A sheet index above -1 keeps only that sheet. All other sheets are marked for
            // removal.
            if (sh > -1)
            {
                nList = tpRoot.SelectNodes("WebContent/bk/sh[@i!=" + sh + "]");
                if (nList.Count > 0)
                {
                    foreach (XmlElement oSh in nList)
                    {
                        Pubfunc.f_appItemToList(oSh.GetAttribute("i"), ref sheetIdPrint, ",");
                    }
                }
            }

            // Hidden sheets are always removed from the print.
            nList = tpRoot.SelectNodes("WebContent/bk/sh[@hide=1]");
            if (nList.Count > 0)
            {
                foreach (XmlElement oSh in nList)
                {
                    Pubfunc.f_appItemToList(oSh.GetAttribute("i"), ref sheetIdPrint, ",");
                }
            }

            XmlNode nTB;
            if (sheetIdPrint != "")
            {
                // The ids are wrapped in commas on both sides, so ",1,12," matches ",12," but not
                // ",2,". This keeps sheet 1 from also matching sheets 12 or 21.
                cond = "[contains('," + sheetIdPrint + ",',concat(',',@sh,','))]";
                nList = tpRoot.SelectNodes("ts/t" + cond);
                foreach (XmlElement oT in nList)
                {
                    // Tables on removed sheets are dropped from the template and from DNode.
                    oT.ParentNode.RemoveChild(oT);
                    nTB = DNode.SelectSingleNode("t[@i=" + oT.GetAttribute("i") + "]");
                    if (nTB != null)
                        nTB.ParentNode.RemoveChild(nTB);

                }
                cond = "[contains('," + sheetIdPrint + ",',concat(',',@i,','))]";
                nList = tpRoot.SelectNodes("WebContent/bk/sh" + cond);
                foreach (XmlElement oSh in nList)
                {
                    oSh.ParentNode.RemoveChild(oSh);
                }
                nList = tpRoot.SelectNodes("WebContent/cs/cssh" + cond);
                foreach (XmlElement oSh in nList)
                {
                    oSh.ParentNode.RemoveChild(oSh);
                }
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private void makeRcXml_getCellNotInFld(XmlElement csRoot, int sh)
        {
            // Takes cells that are outside any field (inf missing or 0) and have fs=1, and copies
            // in their current value and text.
            XmlNodeList cells = csRoot.SelectNodes("cssh/c[(not(@inf) or @inf=0) and @fs=1 ]");
            int sheetNo; int r; int c; string v; string txt;

            foreach (XmlElement cNode in cells)
            {
                sheetNo = Convert.ToInt32(cNode.ParentNode.Attributes.GetNamedItem("i").InnerText) - 1;//cssh数据node保存sh从1开始的
                r = Convert.ToInt32(cNode.GetAttribute("r1"));
                c = Convert.ToInt32(cNode.GetAttribute("c1"));
                v = m_oXlBookData.cells[sheetNo][r - 1][c - 1].v;
                txt = m_oXlBookData.cells[sheetNo][r - 1][c - 1].txt;
                cNode.SetAttribute("v", v);
                cNode.SetAttribute("txt", txt);
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private void SetShapeInfoForPrint(XmlNode vNode, int sh, int r, int c)
        {
            cell oCell = m_oXlBookData.cells[sh][r - 1][c - 1];
            // Cells with s below -1 get no shape attributes. This includes the -5 given to cells
            // whose span moved during row or column expansion.
            if (Convert.ToInt16(oCell.s) < -1)
            {
                return;
            }

            Util.SetAttribute(vNode, "src", oCell.src);
            // Sheet numbers are 0-based in the cell array but are written 1-based here. Rows and
            // columns stay 1-based.
            Util.SetAttribute(vNode, "sh", sh + 1);
            Util.SetAttribute(vNode, "r1", r);
            Util.SetAttribute(vNode, "c1", c);
            // r2 and c2 are the last cell the span covers. Example: r 3 with rowSpan 2 gives r2 4.
            // An empty span means a single cell.
            if (String.IsNullOrWhiteSpace(oCell.rowSpan))
                Util.SetAttribute(vNode, "r2", r);
            else
                Util.SetAttribute(vNode, "r2", (r + Convert.ToInt32(oCell.rowSpan) - 1));
            if (String.IsNullOrWhiteSpace(oCell.colSpan))
                Util.SetAttribute(vNode, "c2", c);
            else
                Util.SetAttribute(vNode, "c2", (c + Convert.ToInt32(oCell.colSpan) - 1));
        }
#endif
    }
}
