/*
 * Creates a new case for a template and builds the workbook model the web client renders. CaseNew
 * has the ESM service create the case and return its key (kk). It then loads the template design,
 * workflow task data, carried-over or passed-in values, the view tree, tables, rules, signatures,
 * bound property values and combo data, in that order. ProcTransData_ writes values into local
 * database tables keyed by kk, either by copying NoClear fields from an earlier case (noClear) or
 * by storing values from an interface caller (TransData). Both report the fields they touched as a
 * "T<table>:F<field>,..." list joined by ";". The steps share state through fields such as
 * thisBook, m_oXlBookData, moTpRoot, Tabs and m_oLocalDba.
 */
using CLDBCommon;
using ESCal3;
using ESCore3;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Dynamic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Script.Serialization;
using System.Xml;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo:ESBaseObj
    {
        /// <summary>
        /// Returns false when a step fails; m_err is set here only when the ESM call fails. The
        /// recentUseNum and userTmpAcl arguments are optional, and a passed-in esm is reused
        /// instead of opening a new one.
        /// </summary>
        public bool CaseNew(string rtId, string lastKK = "", Dictionary<string, ArrayList> TransPara = null, bool isLink = false, int userId = 0, int recentUseNum = 0, bool isWps = false, cESM esm = null, cUserTmpAcl userTmpAcl = null, int wftId = 0)
        {
            cESM oESM = null;
            // A caller's ESM instance is used as given; otherwise a new one is connected through
            // m_conn with the local database key derived from it.
            if (esm != null)
            {
                oESM = esm;
            }
            else
            {
                oESM = new cESM();
                oESM.Connect(m_conn, "", Util.localDbKey(m_conn));
            }
            // thisBook is replaced on every call. Visible is false only for IESWeb logins and
            // isWps is true only for the WPS JS client. These two flags later choose whether the
            // view is processed, which rule event fires and whether the XML tree is built at all.
            thisBook = new CaseBookInfo
            {
                RtId = rtId,
                IsLink = isLink,
                Visible = m_conn.loginInfo.loginType != CESEnum_LoginType.logIESWeb,
                isWps = m_conn.loginInfo.loginType == CESEnum_LoginType.logWpsJsCln,
                wftId = wftId
            };

            // hasTransData is what lets ProcTransData_ take the interface path for a non-link
            // case.
            if (TransPara != null)
            {
                thisBook.hasTransData = true;
            }
            // last_rc is filled by the ESM call and then passed on as the changed-field list, so
            // after ProcTransData_ it may hold entries such as "T3:F5,F6".
            string rcId = "";
            string docId = "";
            string last_rc = "";
            // Fills the workbook path, record, work item, process, task, kk and logout flag on
            // thisBook by reference; rcId and docId are handed to ProcView_ later.
            if (!oESM.CaseNew(rtId, ref thisBook.XlsFilePath, ref thisBook.RcId, ref thisBook.WiId,
                    ref thisBook.piId, ref thisBook.wftId, ref thisBook.wftName, ref thisBook.kk, ref rcId,
                    ref docId, ref last_rc, ref thisBook.bLogoutAfterCommit, userId))
            {
                m_err = oESM.ErrInfo;
                return false;
            }

            // Must run before the book data is created, because the caption and template name
            // below read m_oTmp.
            if (!GetTmpDesignInfo(true, userTmpAcl))
            {
                return false;
            }

            // Starts with empty collections. FillSignature and SetBindFldVal later index
            // cells[sheet][row][col], so the steps in between must fill these lists down to every
            // field range.
            m_oXlBookData = new EsWeb.Models.XlBookData()
            {
                kk = thisBook.kk,
                tmpName = m_oTmp.RtName,
                caption = GetCaption_(m_oTmp.RtName),
                cells = new List<List<List<Models.cell>>>(),
                sheets = new List<Models.sheet>(),
                cssLst = new Dictionary<string, Models.cssXl>(),
                cssFonts = new Dictionary<string, Models.cssfont>(),
                cssBorders = new Dictionary<string, Models.cssborder>()
            };
            // Runs before ProcTransData_, whose copy branch reads flags on thisBook.
            if (!GetWiTaskInfo_(ref thisBook))
            {
                return false;
            }

            // rtId is passed as lastRepref, so the copy check compares rtId with thisBook.RtId.
            // For a non-link new case with rtId "R1" and lastKK "K0", the copy branch runs.
            bool bNoClearDetail = false;
            ProcTransData_(ref last_rc, rtId, lastKK, ref bNoClearDetail, TransPara);

            // Filled by MakeTpRoot_ and read again by MakeArrv further down.
            Dictionary<int, string> ui_visibilities = new Dictionary<int, string>();
            if (!thisBook.isWps)
            {
                if (!MakeTpRoot_(ref moTpRoot, ui_visibilities))
                {
                    return false;
                }

                // This copies the reference, so moTpRoot_old and moTpRoot point at the same
                // XmlElement and later edits to the tree show through both.
                moTpRoot_old = moTpRoot;

                XmlElement inputsRoot = null;
                // Hidden (IESWeb) books skip view processing, including the print permission and
                // link-field setup done there.
                if (thisBook.Visible)
                {
                    ProcView_(ref inputsRoot, bNoClearDetail, rcId, docId);
                }
                thisBook.TpXml = this.TpXml;
                thisBook.TpXml_old = this.TpXml_old;
                // Json.NET writes XML attributes with an "@" prefix; the Replace strips it, so
                // {"@id":"3"} becomes {"id":"3"}.
                thisBook.StsXmlToJson = Newtonsoft.Json.JsonConvert.SerializeXmlNode(moStsRoot).Replace("\"@", "\"");
            }

            // Runs for both client kinds, between the tree-building branch and the rule branch.
            GetTables();

            if (!thisBook.isWps)
            {
                MakeArrv(ui_visibilities, last_rc);
                // Rules marked to run on open return their field ids as a comma list in qFldIds.
                // For example, "12,15" becomes ["12","15"], and those rules are applied with the
                // event "PageLoad" when the book is visible or "autofilling" when it is not.
                XmlElement tabsNode = moTpRoot.SelectSingleNode("ts") as XmlElement;
                string qFldIds = "";
                Rules.GetOpenDoRule_(ref m_oRuleQrys, thisBook, tabsNode, ref qFldIds, last_rc);
                if (qFldIds.Length > 0)
                {
                    ApplyRules(thisBook.Visible ? "PageLoad" : "autofilling", new List<string>(qFldIds.Split(',')), null);
                }
            }
            else
            {
                // The WPS client gets its data through ShowData with the changed-field list, then
                // its print permissions, instead of the tree and rule steps.
                JsCaseBook.ShowData("", "", last_rc);
                WpsInitPrtAcl();
            }
            // Signatures are filled first. SetBindFldVal is then called with no filter, so it
            // processes every field's Base64 bindings.
            FillSignature();
            //获取选定字段的值用于数据的保存
            SetBindFldVal();

            // Debug.WriteLine is compiled only in DEBUG builds, so these timing lines cost nothing
            // in release builds.
            Debug.WriteLine("InitRules_前" + DateTime.Now.ToString("HH:mm:ss:fff"));
            InitRules_();
            Debug.WriteLine("InitRules_后" + DateTime.Now.ToString("HH:mm:ss:fff"));

            // Combo box data is read from the local database rows for this case's kk.
            m_oXlBookData.cboDatas = localDB.GetCboDatas(m_oLocalDba, thisBook.kk);

            // Form control data is loaded only at feature level 7 or higher.
            if (m_conn.loginInfo.feature >= 7)
            {
                //获取控件数据
                m_oXlBookData.formControlDatas = localDB.GetFormControlDatas(m_oLocalDba, thisBook.kk);
            }
            Debug.WriteLine("the end" + DateTime.Now.ToString("HH:mm:ss:fff"));
            //记录个人数据最近使用
            if (recentUseNum > 0)
            {
                // Records the opened template in the user's recent list, only when recentUseNum is
                // positive.
                oESM.SaveURecent(m_conn.loginInfo.userId, Enum_URecType.eRecTmpOpen, rtId, recentUseNum);
                Debug.WriteLine("end Save" + DateTime.Now.ToString("HH:mm:ss:fff"));
            }
            return true;
        }

        /// <summary>
        /// 用户签名自动填充到表格中
        /// </summary>
        private void FillSignature()
        {
            // Exits early below feature level 5 and for read-only, work-item-read-only or
            // query-only books. Any exception is swallowed, so opening the case continues either
            // way.
            try
            {
                if (m_conn.loginInfo.feature < 5)
                {
                    return;
                }

                if (this.thisBook.IsReadOnly || this.thisBook.bWiIsReadOnly || this.thisBook.QryOnly)
                {
                    return;
                }
                ESSignatureRepo signatureDal = new ESSignatureRepo();
                signatureDal.Connect(this.m_conn);
                ESSignatures signatures = signatureDal.GetUserSign(this.m_conn.loginInfo.userId);
                // Uses the first signature with a non-empty file path; its path is made relative
                // and stored back on that signature object.
                if (signatures.Count == 0)
                {
                    return;
                }
                ESSignature signature = null;
                foreach (var m in signatures)
                {
                    if (m.SignatureFilePath != "")
                    {
                        signature = m;
                        signature.SignatureFilePath =  Util.MakeRelative(signature.SignatureFilePath);
                        break;
                    }
                }
                if (signature == null)
                {
                    return;
                }
                // The relative path is mapped under the application root; the bare file name
                // becomes the cell value and the relative path becomes its src.
                string path = Util.MapPath("~/" + signature.SignatureFilePath);
                string filename = Path.GetFileName(path);
                foreach (XlTable xTab in Tabs)
                {
                    foreach (XlField xFld in xTab.Flds)
                    {
                        // Only fields flagged as signatures whose control type is also the
                        // signature control are filled, and only in simple tables.
                        if (xFld.IsSignature && xFld.CtlType == CESxlEnum_ctlType.eXlSignature)
                        {
                            // Sheet ids and ranges are 1-based while the cells lists are 0-based;
                            // r1=3, c1=2 on sheet 1 reads cells[0][2][1].
                            int sheetId = xFld.sheetId - 1;
                            if (xTab.Style == CESEnum_TabStyle.simple)
                            {
                                int row = xFld.Rng.r1 - 1;
                                int col = xFld.Rng.c1 - 1;
                                var cell = this.m_oXlBookData.cells[sheetId][row][col];
                                // Only an empty cell with style "7" is filled, so a signature that
                                // is already there is never overwritten.
                                if (string.IsNullOrEmpty(cell.v) && cell.s == "7")
                                {
                                    // The picture is recorded first, then the cell is updated, and
                                    // SetSignContent ties the field to the chosen signature id.
                                    UpdateFile("pic", sheetId, row, col, filename,path);
                                    cell.v = filename;
                                    cell.src = signature.SignatureFilePath;
                                    SetSignContent(xFld.fldId,signature.SignId);
                                }
                            }
                        }
                    }
                }

            }
            catch
            {
            }
        }

        /// <summary>
        /// With an empty fillFlds, all fields are processed; otherwise only fields named in the
        /// list are processed, and clearWhenNull is then true. Read-only books are skipped, and
        /// exceptions are rethrown.
        /// </summary>
        public void SetBindFldVal(string fillFlds="")
        {
            try
            {
                if (thisBook.IsReadOnly)
                    return;
                // FldPropBind gets a new list for these login types and null for all others.
                bool isOpenCase = m_conn.loginInfo.loginType == CESEnum_LoginType.logPC || m_conn.loginInfo.loginType == CESEnum_LoginType.logUnknow
                    || m_conn.loginInfo.loginType == CESEnum_LoginType.logPC || m_conn.loginInfo.loginType == CESEnum_LoginType.logIESWeb
                    || m_conn.loginInfo.loginType == CESEnum_LoginType.logPC || m_conn.loginInfo.loginType == CESEnum_LoginType.logUnknow
                    || m_conn.loginInfo.loginType == CESEnum_LoginType.logWpsJsCln;
                foreach (XlTable table in Tabs)
                {
                    foreach (var field in table.Flds)
                    {
                        // A field is kept when no filter is given or when its LocalName is in the
                        // fillFlds list.
                        if (!(string.IsNullOrEmpty(fillFlds) || Pubfunc.ItemExists(field.LocalName, fillFlds)))
                            continue;//判断选定字段是否包含 用于保存

                        // FldPropBind is called once per Base64 binding and works on the cell
                        // position, not on the binding itself.
                        if (field.PropBinds != null && field.PropBinds.Count > 0)
                        {
                            int sheetId = field.sheetId - 1;
                            int row = field.Rng.r1 - 1;
                            int col = field.Rng.c1 - 1;
                            foreach (var propBind in field.PropBinds)
                            {
                                if (propBind.Type == FldPropType.Base64)
                                {
                                    // A simple table binds its single top-left cell. A byRow table
                                    // binds every row of column c1; r1=4, r2=6 covers zero-based
                                    // rows 3, 4 and 5.
                                    if (table.Style == CESEnum_TabStyle.simple)
                                    {
                                        var cell = this.m_oXlBookData.cells[sheetId][row][col];
                                        string v = cell.v;
                                        FldPropBind(sheetId, row, col, isOpenCase ? new List<string>() : null, clearWhenNull: !string.IsNullOrEmpty(fillFlds));
                                    }
                                    else if (table.Style == CESEnum_TabStyle.byRow)
                                    {
                                        for (int r = field.Rng.r1; r <= field.Rng.r2; r++)
                                        {
                                            var cell = this.m_oXlBookData.cells[sheetId][r - 1][col];
                                            string v = cell.v;
                                            FldPropBind(sheetId, r - 1, col, isOpenCase ? new List<string>() : null, clearWhenNull: !string.IsNullOrEmpty(fillFlds));
                                        }
                                    }
                                    else if (table.Style == CESEnum_TabStyle.simple && field.Rng.c1 == field.Rng.c2)//列表中的属性绑定
                                    {
                                        for (int c = field.Rng.c1; c <= field.Rng.c2; c++)
                                        {
                                            var cell = this.m_oXlBookData.cells[sheetId][row][c - 1];
                                            string v = cell.v;
                                            FldPropBind(sheetId, row, c - 1, isOpenCase ? new List<string>() : null, clearWhenNull: !string.IsNullOrEmpty(fillFlds));
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// The copy step runs first and the interface step second. Both read and rewrite the same
        /// sChangedFlds list, so the second merges into what the first produced.
        /// </summary>
        private void ProcTransData_(ref string sChangedFlds, string lastRepref, string lastKK, ref bool bNoClearDetail, Dictionary<string, ArrayList> TransPara)
        {
            // Copying needs a non-link new case, a non-blank template id equal to the book's own
            // and a non-blank previous key.
            if (!thisBook.IsLink && thisBook.IsNew && !string.IsNullOrWhiteSpace(lastRepref) && !string.IsNullOrWhiteSpace(lastKK)
                && lastRepref == thisBook.RtId && lastKK.Length > 0)
            {//复制
                noClear(lastKK, thisBook.kk, ref bNoClearDetail, ref sChangedFlds);
            }
            // Interface data is written only for link or trans-data books, and only when TransPara
            // is not null.
            if (thisBook.hasTransData || thisBook.IsLink)
            {//接口访问的情形
                if (TransPara != null)
                {
                    TransData(TransPara, ref sChangedFlds, thisBook.kk);
                }
            }
        }

        /// <summary>
        /// Copies NoClear field values from the case sLastKK into case kk. Returns false after a
        /// rollback if any statement fails, leaving changedFlds unchanged; on success changedFlds
        /// is rewritten with the merged list.
        /// </summary>
        private bool noClear(string sLastKK, string kk, ref bool bNoClearDetail, ref string changedFlds)
        {
            Dictionary<string, string> ChangedTabsFlds = new Dictionary<string, string>();

            cESParams PP = new cESParams();
            // Each ";" entry must hold a ":" and table names must not repeat, or Split or Add
            // throws here, outside the try.
            if (changedFlds.Length > 0)
            {
                string[] sa = changedFlds.Split(';');
                for (int i = 0; i < sa.Length; i++)
                {
                    string s = sa[i];
                    ChangedTabsFlds.Add(s.Split(':')[0], s.Split(':')[1]);
                }
            }

            try
            {
                // All copies run in one transaction on the local database, so a failure part way
                // leaves neither case changed.
                m_oLocalDba.BeginTrans();

                //根据要留空的字段，分表处理
                string ff = ",,";
                // ",," splits into three empty strings, one column list per HeadMark value 0, 1
                // and 2. fld.HeadMark is used as the index, so it must lie in 0..2.
                string[] ffs = ff.Split(',');

                foreach (ESRtTable tab in m_oESTabs)
                {
                    string ss = "";//明细表或主表
                    string ss2 = "";//所有
                    // Tables and columns are named from ids: table 5, field 12 is column F12 of
                    // T5.
                    string tTabL = "T" + tab.Id;
                    for (int j = 0; j < tab.Fields.Count; j++)
                    {
                        var fld = tab.Fields[j];
                        if (fld.NoClear)
                        {
                            //带回数据，将要留空的字段赋成原始值，替换要保存的值
                            string calFldL = "F" + fld.Id;
                            if (tab.Style == CESEnum_TabStyle.simple)
                            {
                                // The old value is copied only when the previous case's value is
                                // not empty. The UPDATE copies it with a subquery from the kk0 row
                                // into the kk1 row of the same table.
                                string sql = "select " + calFldL + " from " + tTabL + " where kk='" + sLastKK.Replace("'", "''") + "'";
                                using (IESRecordset rs = m_oLocalDba.ExecQuery(sql, PP))
                                {
                                    if (rs.get_fields(0, "") != "")
                                    {
                                        sql = "update @t set @f=(select @f from @t where kk='@kk0') where kk='@kk1' ";
                                        sql = sql.Replace("@t", tTabL);
                                        sql = sql.Replace("@f", calFldL);
                                        sql = sql.Replace("@kk0", sLastKK.Replace("'", "''"));
                                        sql = sql.Replace("@kk1", kk);
                                        m_oLocalDba.ExecSql(ref sql, PP);
                                    }
                                }
                            }

                            // ss collects the table's NoClear columns for the row insert below,
                            // and ss2 collects the same columns for the changed-field list.
                            Pubfunc.f_appItemToList(calFldL, ref ss, ",", false);
                            Pubfunc.f_appItemToList(calFldL, ref ss2, ",", false);
                            if (tab.Style == CESEnum_TabStyle.simple)
                            {
                                Pubfunc.f_appItemToList(calFldL, ref ffs[fld.HeadMark], ",", false);
                            }
                        }
                    }

                    //插入明细数据
                    if (tab.Style != CESEnum_TabStyle.simple && ss.Length > 0)
                    {
                        bNoClearDetail = true;
                        int iL = 0;
                        if (tab.Style == CESEnum_TabStyle.simple)
                        {
                            iL = 2;
                        }
                        for (int i = 0; i <= iL; i++)
                        {
                            if (tab.Style == CESEnum_TabStyle.simple)
                            {
                                ss = ffs[i];
                                tTabL = "T" + tab.Id + "_" + i;
                            }
                            if (!string.IsNullOrEmpty(ss))
                            {
                                // "rn," is added so row numbers are kept. With ss "F3,F4" the
                                // statement becomes "insert into T7 (kk,rn,F3,F4) select
                                // 'NEW',rn,F3,F4 from T7 where kk='OLD'". It runs only when the
                                // keys differ, so a case never gets its own rows a second time.
                                ss = "rn," + ss;
                                if (tab.Style == CESEnum_TabStyle.simple && i == 0)
                                {
                                    ss = "cn," + ss;
                                }
                                string sqlIns;
                                if (kk != sLastKK)
                                {
                                    sqlIns = "insert into @t (kk,@f) select '@kk1',@f from @t where kk='@kk0' ";
                                    sqlIns = sqlIns.Replace("@t", tTabL);
                                    sqlIns = sqlIns.Replace("@f", ss);
                                    sqlIns = sqlIns.Replace("@kk0", sLastKK.Replace("'", "''"));
                                    sqlIns = sqlIns.Replace("@kk1", kk);
                                    m_oLocalDba.ExecSql(ref sqlIns, PP);
                                }
                            }

                        }
                    }
                    // The table's copied columns are merged into any entry already listed for it,
                    // or added as a new entry.
                    if (ss2.Length > 0)
                    {
                        if (ChangedTabsFlds.ContainsKey(tTabL))
                        {
                            string ChangedFldsKk = ChangedTabsFlds[tTabL];
                            Pubfunc.f_mergeSet(ChangedFldsKk, ref ss2);
                            ChangedTabsFlds[tTabL] = ss2;
                        }
                        else
                            ChangedTabsFlds.Add(tTabL, ss2);
                    }
                }
                m_oLocalDba.CommitTrans();
            }
            catch (Exception e)
            {
                m_oLocalDba.RollbackTrans();
                return false;
            }


            // The dictionary is joined back with the same ";" and ":" separators the parser above
            // used.
            if (ChangedTabsFlds.Count > 0)
            {
                changedFlds = joinHash(ref ChangedTabsFlds, ";", ":", true);
            }
            return true;
        }

        /// <summary>
        /// Accepts "table.field" or a bare field. With a dot after the first character, only the
        /// second dot-separated part is used. A numeric name matches Field.Id and any other name
        /// matches Field.Name; the first match across tables in order wins. For example, "T1.12"
        /// finds the field with Id 12. When nothing matches, it returns null and leaves tab
        /// unchanged.
        /// </summary>
        public ESRtField GetFldObj(string FldName, ESRtTables tabs, ref ESRtTable tab)
        {
            string cFldName = "";
            if (FldName.IndexOf(".") > 0)
            {
                cFldName = FldName.Split('.')[1];
            }
            else
            {
                cFldName = FldName;
            }
            ESRtTable oTabProp = null;
            ESRtField oFldProp = null;

            for (int j = 0; j < tabs.Count; j++)
            {
                for (int i = 0; i < tabs[j].Fields.Count; i++)
                {
                    if (Pubfunc.IsNumeric(cFldName))
                    {
                        if (tabs[j].Fields[i].Id.ToString() != cFldName)
                            continue;
                        oTabProp = tabs[j];
                        oFldProp = tabs[j].Fields[i];
                        break;
                    }
                    else
                    {
                        if (tabs[j].Fields[i].Name != cFldName)
                            continue;
                        oTabProp = tabs[j];
                        oFldProp = tabs[j].Fields[i];
                        break;
                    }
                }
                if (oTabProp != null)
                    break;
            }

            if (oFldProp == null)
            {
                return null;
            }
            tab = oTabProp;

            return oFldProp;
        }

        /// <summary>
        /// 数据绑定
        /// </summary>
        /// <param name="TransPara"></param>
        /// <param name="changedFlds"></param>
        /// <param name="kk"></param>
        private void TransData(Dictionary<string, ArrayList> TransPara, ref string changedFlds, string kk)
        {
            string oldFldL;
            string fLL;
            string calFldL;
            string sql;
            string tTabL;
            ESRtField fldProp;

            ESRtTable tabProp = new ESRtTable();
            Dictionary<string, string> ChangedTabsFlds = new Dictionary<string, string>();
            Dictionary<string, string> Tabs4TransData = new Dictionary<string, string>();

            // Parses the incoming changed list "T1:F2,F3;T4:F5" into a table-to-columns map; every
            // entry needs a ":" and a unique table name.
            if (changedFlds.Length > 0)
            {
                string[] sa = changedFlds.Split(';');
                for (int i = 0; i < sa.Length; i++)
                {
                    string s = sa[i];
                    ChangedTabsFlds.Add(s.Split(':')[0], s.Split(':')[1]);
                }
            }

            int orgRowCnt = TransPara.Count;
            bool bFlag = false;
            try
            {
                // Commit and rollback happen only when BeginTrans reported that it started a
                // transaction; any exception is rethrown after the rollback.
                bFlag = m_oLocalDba.BeginTrans();
                cESParams PP = new cESParams();
                foreach (string key in TransPara.Keys)
                {
                    if (key == "")
                    {
                        continue;
                    }
                    fldProp = null;
                    // Each TransPara value is an ArrayList. For simple tables only its first item
                    // is written, as a single field value.
                    fldProp = GetFldObj(key, m_oESTabs, ref tabProp);

                    object v = TransPara[key][0];
                    tTabL = "T" + tabProp.Id;
                    calFldL = "F" + fldProp.Id;
                    if (tabProp.Style == CESEnum_TabStyle.simple)
                    {
                        // Simple-table data lives in per-head tables "T<id>_<HeadMark>"; table 3
                        // with HeadMark 1 uses T3_1.
                        tTabL = tTabL + "_" + fldProp.HeadMark;
                    }

                    if (tabProp.Style == CESEnum_TabStyle.simple)
                    {
                        // Null or empty values are skipped, so blank inputs never overwrite the
                        // case's row.
                        if (v != null && v.ToString() != "")//表单类型保存到表格数据区
                        {
                            sql = "update " + tTabL + " set " + calFldL + "='" + v.ToString().Replace("'", "''") + "' where kk='" + kk + "' ";
                            m_oLocalDba.ExecSql(ref sql, PP);
                        }
                    }
                    else//保存到待处理类型，后续插入
                    {
                        // Keys for other table styles are grouped per table as a comma list and
                        // inserted as new rows after this loop.
                        if (Tabs4TransData.ContainsKey(tTabL))
                        {
                            Tabs4TransData[tTabL] = Tabs4TransData[tTabL] + "," + key;
                        }
                        else
                        {
                            Tabs4TransData.Add(tTabL, key);
                        }
                    }

                    fLL = tTabL;
                    //为了合并changedFlds 经过同样数据的不同字段的话合并，所以使用这个方式。
                    if (ChangedTabsFlds.ContainsKey(fLL))
                    {
                        oldFldL = ChangedTabsFlds[fLL];
                        Pubfunc.f_appItemToList(calFldL, ref oldFldL, ",", false);
                        ChangedTabsFlds[fLL] = oldFldL;
                    }
                    else
                        ChangedTabsFlds.Add(fLL, calFldL);
                }

                if (ChangedTabsFlds.Count > 0)
                {
                    changedFlds = joinHash(ref ChangedTabsFlds, ";", ":", true);
                }

                // When no rows need inserting, the transaction is committed here and nothing more
                // runs.
                if (Tabs4TransData.Count == 0)
                {
                    if (bFlag) m_oLocalDba.CommitTrans();
                    return;
                }

                foreach (string tL in Tabs4TransData.Keys)
                {
                    //插入明细数据
                    string fs = "";
                    string vs = "";
                    tTabL = tL;
                    tabProp = m_oESTabs.Item(tTabL);

                    //判断赋值属性结果集行数
                    string[] names = Tabs4TransData[tL].Split(',');
                    // The row count comes from the first key's list. Every other key in the group
                    // must have at least that many items, or the read at TransPara[name][i - 1]
                    // throws.
                    int iLast = TransPara[names[0]].Count;//不能用ch.TransPara[name].Length方法，值为0

                    for (int j = 0; j < names.Length; j++)
                    {
                        //插入表格字段
                        fldProp = null;
                        string name = names[j];
                        fldProp = GetFldObj(name, m_oESTabs, ref tabProp);
                        // The column list is built once per table: "kk,rn", plus ",cn" for a
                        // simple table with HeadMark 0, then "F<id>" for each key. Fields 8 and 9
                        // give "kk,rn,F8,F9".
                        if (j == 0)
                        {
                            fs = "kk,rn";
                            if (tabProp.Style == CESEnum_TabStyle.simple)
                            {
                                if (fldProp.HeadMark == 0)
                                    fs = fs + ",cn";
                            }
                        }
                        fs = fs + ",F" + fldProp.Id;
                    }

                    int orgRowCntLast = 0;
                    // For a table name ending in "_0", the row width is taken from the item count
                    // of the first key grouped under the matching "_2" name.
                    if (tTabL.EndsWith("_0"))
                    {
                        orgRowCntLast = TransPara[Tabs4TransData[tTabL.Substring(0, tTabL.Length - 2) + "_2"].Split(',')[0]].Count;
                    }

                    //插入
                    for (int i = 1; i <= iLast; i++)
                    {
                        for (int j = 0; j < names.Length; j++)
                        {
                            string name = names[j];
                            fldProp = GetFldObj(name, m_oESTabs, ref tabProp);
                            int posRow = i, posCol = 1;
                            // For head part 0 of a simple table, the item index is split into row
                            // and column: with a width of 3, i=5 gives row 2, column 2. Other
                            // tables use i as the row.
                            if (tabProp.Style == CESEnum_TabStyle.simple && fldProp.HeadMark == 0)
                            {
                                posRow = (i - 1) / orgRowCntLast + 1;
                                posCol = (i - 1) % orgRowCntLast + 1;
                            }

                            if (j == 0)
                            {
                                // Values begin with the quoted kk and the row, plus the column
                                // where it is used. Each value is quoted with single quotes
                                // doubled: kk "K1", row 2 and values "a" and "b'c" give "'K1', 2,
                                // 'a', 'b''c'".
                                vs = "'" + kk + "', " + posRow;
                                if (tabProp.Style == CESEnum_TabStyle.simple && fldProp.HeadMark == 0)
                                {
                                    vs = vs + ", " + posCol;
                                }
                            }
                            object v = TransPara[name][i - 1];
                            vs = vs + ", '" + Convert.ToString(v).Replace("'", "''") + "'";
                        }
                        // One INSERT is run per row index from 1 to iLast.
                        sql = "insert into @t1(@f1) values( @f0 )";
                        sql = sql.Replace("@t1", tTabL);
                        sql = sql.Replace("@f1", fs);
                        sql = sql.Replace("@f0", vs);
                        m_oLocalDba.ExecSql(ref sql, PP);
                    }
                }

                if (bFlag)
                    m_oLocalDba.CommitTrans();
            }
            catch (Exception e)
            {
                if (bFlag)
                    m_oLocalDba.RollbackTrans();
                throw;
            }

        }


        /// <summary>
        /// 获取案卷窗口
        /// </summary>
        /// <param name="inputsRoot"></param>
        /// <param name="bNoClearDetail"></param>
        /// <param name="sLockFlds"></param>
        /// <param name="sHideFlds"></param>
        public void ProcView_(ref XmlElement inputsRoot, bool bNoClearDetail, string sLockFlds, string sHideFlds)
        {
            // When printing is allowed, the setting is narrowed from the workflow. A book with a
            // work item uses its task's PrtEnabled, or PrtReadEnabled if the book is read-only. A
            // book without one uses PrtReadEnabled of the record's last completed task, if there
            // is one. Any exception is rethrown with only its message.
            try
            {
                if (thisBook.canPrintCase)
                {
                    cWorkflowRepo wfDal = new cWorkflowRepo();
                    // The repository first uses the local database; the branch without a work item
                    // reconnects it to m_conn before reading the last completed task.
                    wfDal.Connect(this.m_oLocalDba);
                    if (!string.IsNullOrWhiteSpace(thisBook.WiId))
                    {
                        var task = wfDal.GetOneTask(this.thisBook.wftId, false);
                        // Workflow errors are echoed but do not stop the view from being built.
                        if (wfDal.ErrNumber != 0)
                            EchoErr(wfDal);
                        if (thisBook.IsReadOnly)
                        {
                            thisBook.canPrintCase = task.PrtReadEnabled;
                        }
                        else
                            thisBook.canPrintCase = task.PrtEnabled;
                    }
                    else
                    {
                        wfDal.Connect(this.m_conn);
                        var task = wfDal.GetLastCompleteTask(thisBook.RcId);
                        if (wfDal.ErrNumber != 0)
                            EchoErr(wfDal);
                        if (task != null)
                            thisBook.canPrintCase = task.PrtReadEnabled;
                    }
                }
                if (thisBook.canPrintCase)
                {
                    // The template's print properties are stored only when printing is allowed and
                    // the property text is not empty.
                    ESSheetPropRepo propDal = new ESSheetPropRepo();
                    propDal.Connect(this.m_conn);
                    propDal.Init(this.thisBook.RtId);
                    propDal.Load();
                    if (!string.IsNullOrEmpty(propDal.Prop()))
                    {
                        thisBook.PrintProp = propDal.Prop();
                    }
                }
                // CaseNew passes rcId and docId as sLockFlds and sHideFlds; case_setArea receives
                // them with the read-only flags.
                XmlElement tsNode = moTpRoot.SelectSingleNode("ts") as XmlElement;
                case_setArea(ref tsNode, sLockFlds, sHideFlds, thisBook.IsReadOnly, thisBook.bWiIsReadOnly);
                // The css and format sections are optional; both helpers return without changes
                // when their node is missing.
                XmlElement cssNode = moTpRoot.SelectSingleNode("WebContent/css") as XmlElement;
                if (cssNode != null)
                {
                    setFldCss(ref tsNode, ref cssNode);
                }
                XmlElement chartsNode = moTpRoot.SelectSingleNode("WebContent/charts") as XmlElement;
                XmlElement wbBkNode = moTpRoot.SelectSingleNode("WebContent/bk") as XmlElement;
                XmlElement stsNode = moTpRoot.SelectSingleNode("WebContent/sts") as XmlElement;
                setFldFormat(ref stsNode, ref tsNode);

                //获取规则中需要用户录录入的值
                GetInputParaInRules(ref inputsRoot);

                // LinkFlds ends up as a comma list of field ids, for example "4,9".
                thisBook.LinkFlds = GetLinkFlds();
            }
            catch (Exception e)
            {
                throw new Exception(e.Message);
            }
        }

        private string GetLinkFlds()
        {
            string linkFlds = "";
            for (int i = 0; i < m_oESTabs.Count; i++)
            {
                ESRtTable tab = m_oESTabs[i];
                for (int j = 0; j < tab.Fields.Count; j++)
                {
                    ESRtField fld = tab.Fields[j];
                    // Only fields with a link type other than enolink are listed.
                    if (fld.LinkType != Enum_LinkType.enolink)
                    {
                        int fldId = fld.Id;
                        Pubfunc.f_appItemToList(fldId.ToString(), ref linkFlds, ",", false);
                    }
                }
            }
            return linkFlds;
        }

        private void setFldCss(ref XmlElement tsNode, ref XmlElement cssNode)
        {
            if (cssNode == null)
                return;
            // The XPath test selects only xl elements whose flds attribute is present and not
            // empty.
            XmlNodeList cssLst = cssNode.SelectNodes("xl[@flds!='']");

            foreach (XmlElement cssEle in cssLst)
            {
                // For css element id "c2" with flds "4,9", field nodes t/f with i="4" and i="9"
                // receive xl="c2"; ids with no matching field node are skipped.
                string eleId = cssEle.Attributes["id"].Value;
                string flds = cssEle.GetAttribute("flds");
                string[] fldId = flds.Split(',');
                for (int i = 0; i < fldId.Length; i++)
                {
                    XmlNode fldNode = tsNode.SelectSingleNode("t/f[@i='" + fldId[i] + "']");
                    if (fldNode != null)
                    {
                        Util.SetAttribute(fldNode, "xl", eleId);
                    }
                }
            }

        }

        private void setFldFormat(ref XmlElement stsRoot, ref XmlElement tsNode)
        {
            if (stsRoot == null)
                return;
            // Works like setFldCss for st elements, setting the "st" attribute on each listed
            // field node.
            XmlNodeList stsLst = stsRoot.SelectNodes("st[@flds!='']");
            foreach (XmlElement stsEle in stsLst)
            {
                string eleId = stsEle.Attributes["id"].Value;
                string flds = stsEle.GetAttribute("flds");
                string[] fldId = flds.Split(',');
                for (int i = 0; i < fldId.Length; i++)
                {
                    XmlNode fldNode = tsNode.SelectSingleNode("t/f[@i='" + fldId[i] + "']");
                    Util.SetAttribute(fldNode, "st", eleId);
                }
            }

        }
    }
        
}
