/*
 * Validation, pre-save auto-IDs, signatures, mail-template attachments, check-in and file-property
 * binding for the open workbook, all working against local database rows keyed by the book's kk
 * and the cell data in m_oXlBookData. CalFormulasOnAutoIdsBeforeSave needs Case_FillPropFromLocal1
 * to fill m_oFillProp first, then pushes sheet data to the local tables before asking cESM for
 * IDs. FldPropBind reads a file-bearing cell, writes derived values into bound cells through
 * ProcOneCell_ or ClearRngVal, and may call UpdateFile for downloaded pictures before firing
 * rules. FldPropBind and UpdateFile take zero-based sheet, row and column and add one before
 * touching cells. CheckInBook is static, so it can release a book and delete its local rows
 * without a repository instance.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using CLDBCommon;
using ESBasic;
using System.IO;
using ESCore3;
using Newtonsoft.Json.Linq;
using System.Net.Http;
using System.Web;
using System.Drawing.Imaging;
using EsWeb.Controllers;
using EsWeb.Utility.ESWebCore;
using System.Web.Script.Serialization;
using Microsoft.VisualBasic;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
        /// <summary>
        /// Returns true when the field passes the not-null check. Otherwise it sets pp to the
        /// field's prompt, appends one error entry to errSpec and returns false.
        /// </summary>
        private bool ValidNotNull_1(ref XlTable t, ref XlField fld, ref string pp, ref ArrayList errSpec)
        {
            cESParams oPars = new cESParams();
            // The count covers every row of this book in the field's local table whose value is
            // null, empty or a single tab character.
            string cmdStr = "select count(*) from " + t.LocalName + " where kk='" + thisBook.kk + "' and ";
            cmdStr += " (@fld is null or @fld='' or @fld='" + char.ConvertFromUtf32(9) + "') ";
            // The field's local column name is put into the text directly, so oPars stays empty.
            cmdStr = cmdStr.Replace("@fld", fld.LocalName);
            bool bNull = false;
            using (var rsC = m_oLocalDba.ExecQuery(cmdStr, oPars, null))
            {
                // The name is inverted: bNull is true when no empty rows were found, which means
                // the field passes.
                bNull = rsC.get_fieldsInt(0, 0) == 0;
            }
            if (bNull)
            {
                // A link or picture field keeps its content in case_link or case_pic rather than
                // in the column, so an empty column still passes if attachment rows exist.
                if (fld.BaseType == CESEnum_BaseType.esBaseTypeLink || fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                {
                    string friTab = (fld.BaseType == CESEnum_BaseType.esBaseTypeLink ? "case_link" : "case_pic");
                    cmdStr = "select count(*) from " + friTab + " where kk='" + thisBook.kk + "' and rtfId=" + fld.fldId;
                    if (fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        // A picture counts only if it has a path or fromNo. A link may also count
                        // through a non-empty no.
                        cmdStr += " and (path<>'' or fromNo<>'') ";
                    }
                    else
                    {
                        cmdStr += " and (path<>'' or fromNo<>'' or no<>'') ";
                    }
                    using (var rsC = m_oLocalDba.ExecQuery(cmdStr, oPars, null))
                    {
                        // Any one matching attachment row for this field passes the whole check,
                        // whichever table row was empty.
                        bNull = rsC.get_fieldsInt(0, 0) > 0;
                    }
                }

            }
            if (bNull)
            {
                return true;
            }
            pp = fld.notNullPrompt;
            Dictionary<string, object> hErr = new Dictionary<string, object>();
            // The sheet index is sent zero-based. Row and column are the top-left of the field's
            // range.
            hErr.Add("t", t.SheetId - 1);
            hErr.Add("tId", t.TabId);
            hErr.Add("fId", fld.fldId);
            hErr.Add("r", fld.Rng.r1);
            hErr.Add("c", fld.Rng.c1);
            hErr.Add("err", "*");
            // The error carries either the custom prompt under "pp" or, when the prompt is empty,
            // the field name under "f", never both.
            if (pp != "")
            {
                hErr.Add("pp", pp);
            }
            else
            {
                hErr.Add("f", fld.FldName);
            }
            errSpec.Add(hErr);
            return false;
        }
        #region 第1步 从本地数据库获得属性并定义参数 Init()
        /// <summary>
        /// Loads the Rt_FillProp row for this template and workflow into a new m_oFillProp. When no
        /// row matches, m_oFillProp keeps whatever it held before.
        /// </summary>
        private void Case_FillPropFromLocal1()
        {
            cESParams oPars = new cESParams();
            oPars.SetText(0, "rtId", thisBook.RtId);
            oPars.SetInt(1, "TId", thisBook.wftId);
            using (var rs = m_oLocalDba.SelectTable("Rt_FillProp", "*", oPars))
            {
                if (!rs.eof)
                {
                    m_oFillProp = new CESType_FillProp();
                    // The first five columns are read by position, so they must keep this order in
                    // Rt_FillProp. TId is read by name.
                    m_oFillProp.rtId = rs.get_fieldsText(0, "");
                    m_oFillProp.fldsHasAuth = rs.get_fieldsText(1, "");
                    m_oFillProp.fldsHasAutoIdBefsave = rs.get_fieldsText(2, "");
                    m_oFillProp.IndexSpec = rs.get_fieldsText(3, "");
                    m_oFillProp.fldIdsHasAutoIdBeforeSave = rs.get_fieldsText(4, "");
                    m_oFillProp.tId = rs.get_fieldsInt("TId", 0);
                }
            }
        }
        #endregion
        /// <summary>
        /// Fills fields whose auto-IDs must exist before saving, then recalculates and appends each
        /// changed result to resArrV. Read-only books and templates with no such fields return
        /// without any change.
        /// </summary>
        public void CalFormulasOnAutoIdsBeforeSave(ArrayList resArrV)
        {
            if (thisBook.IsReadOnly)
            {
                return;
            }
            Case_FillPropFromLocal1();
            if (string.IsNullOrWhiteSpace(m_oFillProp.fldIdsHasAutoIdBeforeSave))
            {
                return;
            }
            // Marks the formula cells that depend on the auto-ID fields in m_hFormulaCells so that
            // CalFormulas can recompute them later.
            moCalculator.getNeedCalCellsByFlds(m_oFillProp.fldIdsHasAutoIdBeforeSave, m_hAllFormula, ref m_hFormulaCells);

            String useds = "";
            String[] fldids = m_oFillProp.fldIdsHasAutoIdBeforeSave.Split(',');
            // Collects the local table names of the non-simple tables holding these fields, so
            // that their current sheet data is written to the local database before IDs are
            // generated.
            foreach (var fldid in fldids)
            {
                XlField fld = m_oTabs.GetFld(fldid);
                if (fld != null)
                {
                    XlTable tt = fld.Parent;
                    if (tt.Style != CESEnum_TabStyle.simple)
                    {
                        Pubfunc.f_appItemToList(tt.LocalName, ref useds, ",", false);
                    }
                }
            }
            XlRng rng = null;
            moBaseBook.xl_2_localDb(rng, useds, false);

            String addList_Out = "";
            var oM = new cESM();
            oM.Connect(m_conn, "", Util.localDbKey(m_conn));
            // On failure the cESM error is echoed and nothing is shown or recalculated. An empty
            // addList_Out means no IDs were produced.
            if (!oM.CreAutoIdBeforeSave(thisBook.kk, thisBook.RtId, thisBook.wftId, thisBook.RcId, thisBook.WiId, ref addList_Out, "", 0))
            {
                this.EchoErr(oM);
                return;
            }
            if (string.IsNullOrEmpty(addList_Out))
            {
                return;
            }
            showDataOnFlds(addList_Out);
            if (this.NeedCalFormulas)
            {
                this.CalFormulas();
            }
            if (mhResult.Values.Count > 0)
            {
                resArrV.AddRange(mhResult.Values);
            }
        }

        /// <summary>
        /// Runs every data validation of the book and leaves in arrResult only the entries that
        /// failed.
        /// </summary>
        public void AppDataValidation(ref Dictionary<string, Dictionary<string, Object>> arrResult)
        {
            Dictionary<string, ESWebDv> mhDvs = m_oWebContentHelper.GetAllDvs(thisBook.kk, 0, 0, 0, true);
            foreach (var fstr in mhDvs.Keys)
            {
                ESWebDv f = mhDvs[fstr];
                this.moCalculator.calDataValidation(f, ref arrResult);
                // The indexer needs calDataValidation to have added an entry under the zero-based
                // sheet key. A result whose "re" is true is a pass and is removed.
                var re = arrResult[ESCalculator.joinId(f.sh - 1, f.r, f.c)];
                if (re != null && Convert.ToBoolean(re["re"]))
                {
                    arrResult.Remove(ESCalculator.joinId(f.sh - 1, f.r, f.c));
                }
            }
        }

        /// <summary>
        /// Validates one cell, optionally against newVal instead of its stored value. Unlike
        /// AppDataValidation, the result stays in arrResult whether it passed or failed.
        /// </summary>
        public void CalDataValidation(ref Dictionary<string, Dictionary<string, object>> arrResult, int sh, int r, int c, string newVal = null)
        {
            ESWebDv dv = m_oWebContentHelper.GetOneDvs(thisBook.kk, sh, r, c);
            if (dv == null)
            {
                return;
            }
            this.moCalculator.calDataValidation(dv, ref arrResult, newVal);
        }

        /// <summary>
        /// Merges the signatures posted with the book into the cached sign records and saves every
        /// changed record with a snapshot of the field values it protects. Returns false on the
        /// first failed save. Records saved before that keep changed = false, and later ones stay
        /// changed.
        /// </summary>
        public bool SaveSign()
        {
            // m_oSignRcs is loaded from the store once per repository and reused on later calls.
            if (m_oSignRcs == null)
            {
                ESSignRcRepo ssr = new ESSignRcRepo();
                ssr.Connect(m_conn);
                m_oSignRcs = ssr.GetListByRcId(this.thisBook.RcId);
            }
            if (m_oXlBookData.signs != null && m_oXlBookData.signs.Count > 0)
            {
                foreach (var sign in m_oXlBookData.signs)
                {
                    if (m_oSignRcs == null)
                    {
                        m_oSignRcs = new ESSignRcInfos();
                    }
                    ESSignRcInfo sr = new ESSignRcInfo();
                    sr.RtfId = sign.rtfId;
                    sr.RtId = sign.rtId;
                    sr.RttId = sign.rttId;
                    sr.SignId = sign.signId;
                    sr.changed = true;
                    // Records are keyed "F" + field id, so a posted signature replaces any earlier
                    // record for the same field.
                    if (m_oSignRcs.ContainsKey("F" + sr.RtfId))
                    {
                        m_oSignRcs.Remove("F" + sr.RtfId);
                    }
                    m_oSignRcs.Add("F" + sr.RtfId, sr);

                }
            }
            if (m_oSignRcs != null && m_oSignRcs.Count > 0)
            {
                cESM cesm = new cESM();
                var sr_ = new ESSignRcRepo();
                sr_.Connect(this.m_conn);
                foreach (var sr in m_oSignRcs)
                {
                    sr.RcId = this.thisBook.RcId;
                    if (sr.changed)
                    {
                        ESRtField fldS = m_oESTabs.Item("T" + sr.RttId).Fields.Item("F" + sr.RtfId);
                        // The bound field list comes from the first standard entry of the sign
                        // field's definition. GetSignFldsValues then reads those fields' current
                        // values for this book.
                        string bindRtfIds = fldS.FldStdList[0].FldSign.BindRtfIds;
                        cesm.Connect(m_conn, "", Util.localDbKey(m_conn));
                        sr.ProtectContent = cesm.GetSignFldsValues(thisBook.kk, thisBook.RtId, bindRtfIds);
                        sr.BindRtfIds = bindRtfIds;
                        if (!sr_.Save(sr))
                        {
                            return false;
                        }
                        else
                        {
                            sr.changed = false;
                        }
                    }
                }
            }
            return true;
        }

        #region 模板邮件
        /// <summary>
        /// Returns the mail rules matching the filter, or null after echoing the repository error.
        /// </summary>
        public cRuleInsDTs GetRulesMail(CESType_FilterRule filter)
        {

            cRuleInsDTRepo repo = new cRuleInsDTRepo();
            repo.Connect(m_conn);
            cRuleInsDTs rules = repo.GetList(filter);
            if (rules == null)
            {
                EchoErr(repo);
            }
            return rules;

        }

        /// <summary>
        /// Builds the attachment file(s) for template-mail rules and returns the file name, or ""
        /// when the template does not save files or any step fails.
        /// </summary>
        public string CreateRcFile(System.Xml.XmlElement moTpRootOld, string rootPath, bool saveCase, ref string err, string ruleIds = "", cTmp cTmp = null, bool returnWi = false)
        {
            cTmpRepo repofile = new cTmpRepo();
            repofile.Connect(m_conn);
            if (cTmp == null)
            {
                // When no template is passed in, it is read from the local database together with
                // its properties.
                cTmp = repofile.GetOne_Local(thisBook.RtId, Util.localDbKey(m_conn));
                repofile.GetProp_Local(Util.localDbKey(m_conn), ref cTmp);

            }
            if (!(cTmp.Prop.SaveFile))
            {
                return "";
            }
            string fileFormat = "";
            System.Random ro = new Random();
            float rnd = (float)ro.NextDouble();
            // The temporary name is the seconds elapsed today plus a random fraction. For example,
            // 3600.5 s and 0.25 give "3600.75" under rootPath.
            string ftmpSaveName = rootPath + Path.DirectorySeparatorChar + ((DateTime.Now.TimeOfDay.TotalSeconds) + rnd).ToString();
            if (!repofile.GetTmpFile(thisBook.RtId, ref ftmpSaveName, ref fileFormat, (CESEnum_fileFormat)cTmp.FileFormat, true))
            {
                return "";
            }
            string afileName = "";
            string tmpFileName = "";
            CESType_FilterRule filter = new CESType_FilterRule();
            filter.rtIds = thisBook.RtId;
            filter.Ids = ruleIds;
            filter.RuleType = ((int)Enum_RuleType.eRuleMail).ToString();//只查询模板邮件
            // A manual update matches only manual-update rules. A case save matches both
            // first-save and save rules, joined by a comma. returnWi overrides both with the
            // return-work-item operation.
            filter.Op = saveCase == false ? ((int)Enum_esRuleOp.eUpd_Manual).ToString() : ((int)Enum_esRuleOp.eSave_FstSave).ToString() + "," + ((int)Enum_esRuleOp.eSave).ToString();
            if (returnWi)
            {
                filter.Op = ((int)Enum_esRuleOp.eReturnWi).ToString();
            }
            if (thisBook.wftId > 0)
            {
                filter.wftId = thisBook.wftId;
            }
            cRuleInsDTs rules = this.GetRulesMail(filter);
            if (rules == null)
            {
                return "";
            }

            ESCasePic casePic = new ESCasePic();
            casePic.Connect(m_conn);
            System.Collections.Generic.IEnumerator<cRuleInsDT> itR = rules.GetEnumerator();
            while (itR.MoveNext())
            {
                cRuleInsDT rule = itR.Current;
                // Only rules that attach the form produce a file. An empty AttShowRtfIds means the
                // whole form, and that file becomes afileName.
                if (rule.AttForm)
                {
                    tmpFileName = rule.RuleName;
                    tmpFileName = _CreateRepCase(moTpRootOld, rootPath, ftmpSaveName, rule.AttShowRtfIds, tmpFileName);
                    // One failed report build aborts the whole call with "".
                    if (String.IsNullOrWhiteSpace(tmpFileName))
                    {
                        return "";
                    }
                    if (string.IsNullOrEmpty(rule.AttShowRtfIds))
                    {
                        afileName = tmpFileName;
                        if (!saveCase)
                        {
                            // Outside a case save, the whole-form file is recorded against the
                            // case through SaveRcFile_.
                            casePic.SaveRcFile_(thisBook.RtId, thisBook.RcId, afileName);
                        }
                    }
                }
            }
            if (!saveCase)
            {
                // Outside a case save, the name of the last rule's file is returned. It is "" when
                // no rule attached a form.
                return tmpFileName;
            }
            // During a case save with no whole-form rule file, a full report named after the
            // template is built instead.
            if (string.IsNullOrEmpty(afileName))
            {
                afileName = cTmp.Name;
                afileName = _CreateRepCase(moTpRootOld, rootPath, ftmpSaveName, "", afileName);
                if (String.IsNullOrWhiteSpace(afileName))
                {
                    return "";
                }
            }
            return afileName;
        }

        /// <summary>
        /// Removes rootPath with all its contents. A missing folder is ignored.
        /// </summary>
        public void DeleteRcFile(string rootPath)
        {
            if (Directory.Exists(rootPath))
            {
                Directory.Delete(rootPath, true);
            }
        }
        #endregion

        /// <summary>
        /// Forwards the connection's state and its local database accessor to the main overload.
        /// </summary>
        public static void CheckInBook(EsWeb.Models.ConnInfo thisConn, CaseBookInfo thisBook, bool removeBookFromSession = true)
        {
            CheckInBook(thisConn.m_stateForEsCore3, thisBook, removeBookFromSession, thisConn.localDba);
        }

        /// <summary>
        /// Checks a writable book back in and frees its ordered auto-IDs, then by default deletes
        /// all of the book's local rows in one transaction.
        /// </summary>
        public static void CheckInBook(CESTypeConnState st, CaseBookInfo thisBook, bool removeBookFromSession = true, IDBAccessor localDba = null)
        {
            try
            {
                string wiId = "";
                string rcId = "";
                // A read-only book keeps both ids empty, so the check-in block is skipped.
                if (!thisBook.IsReadOnly)
                {
                    wiId = thisBook.WiId;
                    rcId = thisBook.RcId;
                    if (string.IsNullOrWhiteSpace(wiId))
                    {
                        wiId = "";
                    }
                    if (string.IsNullOrWhiteSpace(rcId))
                    {
                        rcId = "";
                    }
                }
                if (wiId.Length > 0 || rcId.Length > 0)
                {
                    cESM oM = new cESM();
                    oM.Connect(st, "", Util.localDbKey(st));
                    // A failed check-in throws into the empty catch below. That also skips
                    // FreeOrdered, while the local cleanup still runs.
                    if (!oM.CheckIn(rcId, wiId, false, true))
                    {
                        throw new Exception(oM.ErrDescription);
                    }
                    ESStdAutoIdRepo autoIdRepo = new ESStdAutoIdRepo();
                    autoIdRepo.Connect(st);
                    autoIdRepo.FreeOrdered(rcId, wiId, st.loginInfo.sesId, null);
                }
            }
            catch (Exception)
            {
            }
            if (!removeBookFromSession)
            {
                return;
            }
            // rolledBack stops the finally block from committing after a rollback. Any exception
            // during the deletes undoes every delete.
            bool rolledBack = false;
            try
            {
                if (localDba == null)
                {
                    localDba = DBHelper.CreateDba2Local(Util.localDbKey(st), "");
                }
                localDba.BeginTrans();
                string tabNames = "case_dd,case_dd_rf,case_dd_v,case_pic,case_link";
                ESRtTableRepo tabRepo = new ESRtTableRepo();
                ESRtTables tabs = tabRepo.GetAll_Local(thisBook.RtId, localDba, default(CESEnum_TabStyle), false, false, false);
                for (int i = 0; i < tabs.Count; i++)
                {
                    // A cross table is stored in three local tables. For example, table id 5 adds
                    // T5_0, T5_1 and T5_2, while other styles add just T5.
                    if (tabs.Item(i).Style == CESEnum_TabStyle.cross)
                    {
                        tabNames = tabNames + ",T" + tabs.Item(i).Id + "_0";
                        tabNames = tabNames + ",T" + tabs.Item(i).Id + "_1";
                        tabNames = tabNames + ",T" + tabs.Item(i).Id + "_2";
                    }
                    else
                    {
                        tabNames = tabNames + ",T" + tabs.Item(i).Id;
                    }
                }
                f_delLocalTabBykk(tabNames, thisBook.kk, localDba);
            }
            catch (Exception)
            {
                localDba.RollbackTrans();
                rolledBack = true;
            }
            finally
            {
                if (!rolledBack)
                {
                    localDba.CommitTrans();
                }
            }
        }

        /// <summary>
        /// Deletes every row whose kk matches from each comma-separated table. An empty list does
        /// nothing.
        /// </summary>
        private static void f_delLocalTabBykk(string tabNames, string kk, IDBAccessor conn)
        {
            if (tabNames.Length == 0)
            {
                return;
            }
            foreach (string tabName in tabNames.Split(','))
            {
                cESParams p = new cESParams();
                p.SetText(0, "kk", kk);
                conn.DeleteTable(tabName, p);
            }
        }

        #region 事件绑定动作
        /// <summary>
        /// FldPropBind
        /// </summary>
        /// <param name="rulesOniObmenix">ESWEB2执行</param>
        internal object FldPropBind(int sh, int r, int c, List<String> rulesOniObmenix = null, double latitude = 0, double longitude = 0, bool clearWhenNull = true)
        {
            // The incoming sheet, row and column are zero-based and are made one-based to match
            // the cell store. ApplyRules below also receives these one-based values.
            sh = sh + 1;
            r = r + 1;
            c = c + 1;
            var cell = Util.GetCell(m_oXlBookData.cells, sh, r, c);
            // Only cells flagged fpb == "1" have property bindings. Any other cell returns null.
            if (cell.fpb != "1")
            {
                return null;
            }
            int fid = int.Parse(cell.fid);
            XlField fld = xlTables.GetFld(fid);
            bool isClear = string.IsNullOrEmpty(cell.v);
            string localInFilePath = Util.MapPath("~/" + cell.src);
            // A non-empty cell must point to a file inside the application root, or an exception
            // is thrown before anything is written.
            if (!isClear && !IsPathInFolder(localInFilePath, Util.MapPath("~/")))
            {
                throw new Exception("文件路径无效: " + cell.src);
            }
            // The display text is used only when bt is "7". It can then override the stored file
            // name in the FileName case.
            string txt = cell.bt == "7" ? cell.txt : "";
            List<String> fldIds = new List<string>();

            List<ESRtFldPropBind> fldPropBinds = fld.PropBinds;
            foreach (var fb in fldPropBinds)
            {
                XlField fldTo = xlTables.GetFld(fb.BindRtfId);
                if (fldTo == null)
                {
                    continue;
                }
                string inVal = "";
                int sh_ = fldTo.sheetId - 1;
                // In a byCol table the target takes the source cell's row, and in a byRow table
                // the source cell's column. Otherwise the target field's own top-left coordinate
                // is used.
                int to_r = fldTo.Parent.Style == CESEnum_TabStyle.byCol ? r : fldTo.Rng.r1;
                int to_c = fldTo.Parent.Style == CESEnum_TabStyle.byRow ? c : fldTo.Rng.c1;
                bool isChged = false;
                EsWeb.Models.cell toCell = Util.GetCell(m_oXlBookData.cells, sh_ + 1, to_r, to_c);
                if (!isClear)
                {
                    if (fb.Type == FldPropType.FileExt)
                    {
                        inVal = Path.GetExtension(localInFilePath);
                    }
                    else if (fb.Type == FldPropType.FileName)
                    {
                        inVal = Path.GetFileName(localInFilePath);
                        // Strips a leading numeric prefix with an optional L, unless that prefix
                        // is the whole stem. For example, "L12_report.pdf" becomes "report.pdf",
                        // then "report", while "45_.pdf" keeps "45_".
                        if (!Regex.IsMatch(Path.GetFileNameWithoutExtension(inVal), @"^(L)?\d+_$"))
                        {
                            inVal = System.Text.RegularExpressions.Regex.Replace(inVal, @"^(L)?\d+_", "");
                        }
                        inVal = (!string.IsNullOrEmpty(txt) && txt != inVal) ? Path.GetFileNameWithoutExtension(txt) : Path.GetFileNameWithoutExtension(inVal);
                    }
                    else if (fb.Type == FldPropType.FileLength)
                    {
                        long length = new System.IO.FileInfo(localInFilePath).Length;
                        inVal = length.ToString();
                    }
                    else if (fb.Type == FldPropType.UpdateTime)
                    {
                        DateTime lastWriteTime = new System.IO.FileInfo(localInFilePath).LastWriteTime;
                        inVal = lastWriteTime.ToString();
                    }
                    else if (fb.Type == FldPropType.MD5)
                    {
                        // The flag passed to ComputeMd5 is whether the source field's
                        // SpecialBaseType equals 71.
                        inVal = Util.ComputeMd5(localInFilePath, fld.SpecialBaseType == 71);
                    }
                    else if (fb.Type == FldPropType.Base64)
                    {
                        inVal = Pubfunc.File2Base64(localInFilePath);
                    }
                    else if (fb.Type == FldPropType.Latitude)
                    {
                        inVal = latitude.ToString();
                    }
                    else if (fb.Type == FldPropType.Longitude)
                    {
                        inVal = longitude.ToString();
                    }
                    else if (fb.Type == FldPropType.FileFromUrl)
                    {
                        // The download runs only when the target cell is still empty. The source
                        // cell's value is used as the download address, and the file is saved with
                        // a .png extension in the user's work directory.
                        if (!string.IsNullOrEmpty(toCell.v))
                        {
                            continue;
                        }
                        try
                        {
                            inVal = ESHttpHelper.DownloadFile(cell.v, m_conn.loginInfo.workDir + Path.DirectorySeparatorChar, ".png");
                        }
                        catch (Exception ex)
                        {
                            throw new Exception(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R84743", @"从下载地址 @ 下载文件失败。"), cell.v) + ex.Message);
                        }
                        // UpdateFile adds one to each coordinate, so the target row and column are
                        // passed back as zero-based.
                        UpdateFile("pic", sh_, to_r - 1, to_c - 1, Path.GetFileName(inVal), inVal);
                        inVal = Path.GetFileName(inVal);
                    }
                    // Binding types not handled above leave inVal empty and still write it. Only
                    // targets that actually changed are collected for rule triggering.
                    ProcOneCell_(ref isChged, toCell, inVal, fldTo, false, sh_, to_r, to_c);
                    if (isChged)
                    {
                        fldIds.Add("F" + toCell.fid);
                    }
                }
                else if (clearWhenNull)//清除
                {
                    XlField fld_ = fldTo;
                    XlRng rng = new XlRng();
                    rng.sheetIdx = sh_ + 1;
                    rng.r1 = to_r;
                    rng.c1 = to_c;
                    rng.r2 = to_r;
                    rng.c2 = to_c;
                    isChged = ClearRngVal(fld_, rng, false, true);
                    if (isChged)
                    {
                        fldIds.Add("F" + toCell.fid);
                    }
                }
            }
            if (fldIds.Count > 0)
            {
                // For list tables the range is the field's own rows across the table's columns
                // (byCol) or the table's rows across the field's columns (byRow). Simple tables
                // use null.
                XlRng rFld = (fld.Parent.Style != CESEnum_TabStyle.simple) ? new XlRng() : null;
                if (rFld != null)
                {
                    if (fld.Parent.Style == CESEnum_TabStyle.byCol)
                    {
                        rFld.SetRng(fld.Rng.r1, fld.Parent.Rng.c1, fld.Rng.r2, fld.Parent.Rng.c2, fld.Parent.SheetId);
                    }
                    if (fld.Parent.Style == CESEnum_TabStyle.byRow)
                    {
                        rFld.SetRng(fld.Parent.Rng.r1, fld.Rng.c1, fld.Parent.Rng.r2, fld.Rng.c2, fld.Parent.SheetId);
                    }
                }
                Rules rules = new Rules(this, m_conn);
                rules.Rule_TriggerRule(string.Join(",", fldIds), fld.Parent);
                var trigger = rules.TriggerList;
                if (trigger.AutoIds.Count > 0)
                {
                    var fldStr = string.Join(",", trigger.AutoIds);
                    // Each trigger entry is split on '_' and its second part kept, without
                    // duplicates. For example, "a_b" and "c_b" give the single item "b".
                    var ruleFldsStr = string.Join(",", trigger.AutoIds.Select(t =>
                    {
                        var idss = t.Split(new char[] { '_' });
                        return idss[1];
                    }).Distinct());

                    MakeAutoIdOnFldChged(fldStr, ruleFldsStr, !fld.Parent.Style.Equals(CESEnum_TabStyle.simple), rFld);
                }
                if (trigger.Brcodes.Count > 0)
                {
                    var fldStr = string.Join(",", trigger.Brcodes);
                    var ruleFldsStr = string.Join(",", trigger.Brcodes.Select(t =>
                    {
                        var idss = t.Split(new char[] { '_' });
                        return idss[1];
                    }).Distinct());


                    EncodeOnFldChged(fldStr, ruleFldsStr, rFld, !fld.Parent.Style.Equals(CESEnum_TabStyle.simple));
                }
                // When the caller supplies a list, the triggered rules are handed over for the
                // caller to apply and null is returned. Otherwise they are applied here and their
                // result returned.
                if (rulesOniObmenix != null)
                {
                    rulesOniObmenix.AddRange(trigger.Rules);
                    return null;
                }
                var jRule1 = ApplyRules("", trigger.Rules, null, sh, r, c);
                return jRule1;
            }
            return null;
        }
        /// <summary>
        /// Both paths are made absolute and stripped of trailing separators, then compared
        /// case-insensitively. For example, with base "C:\site", "C:\site\a" is inside but
        /// "C:\siteX\a" is not, because the prefix must end with a separator.
        /// </summary>
        private static bool IsPathInFolder(string path, string baseDir)
        {
            string sep = Path.DirectorySeparatorChar.ToString();
            string fullBase = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            string full = Path.GetFullPath(path).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            return string.Equals(full, fullBase, StringComparison.OrdinalIgnoreCase)
                || full.StartsWith(fullBase + sep, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Replaces the picture or link record of one cell. Coordinates are zero-based on entry. An
        /// empty path only deletes the existing record.
        /// </summary>
        internal void UpdateFile(string type, int sh, int r, int c, string filename, string path, string disp = "")
        {
            sh += 1;
            r += 1;
            c += 1;
            string tablename = type == "pic" ? "case_pic" : "case_link";
            var cell = Util.GetCell(m_oXlBookData.cells, sh, r, c);

            int fid = int.Parse(cell.fid);
            cESParams p = new cESParams();
            p.SetText(0, "kk", this.thisBook.kk);
            p.SetInt(1, "sh", sh);
            p.SetInt(2, "r", r);
            p.SetInt(3, "c", c);
            p.SetInt(4, "rtfId", fid);
            // Any record for the same book, cell and field is removed first, so each cell holds at
            // most one file row.
            m_oLocalDba.DeleteTable(tablename, p);

            if (string.IsNullOrEmpty(path))
            {
                return;
            }
            // The cell keeps a relative source path, and its text is replaced only when a display
            // string is given.
            cell.src = Util.MakeRelative(path);
            if (!string.IsNullOrEmpty(disp))
            {
                cell.txt = disp;
            }
            p.Clear();
            p.SetText(0, "kk", this.thisBook.kk);
            p.SetText(1, "no", "");
            p.SetInt(2, "state", 1);
            p.SetText(3, "name", filename);
            p.SetText(4, "type", Path.GetExtension(path));
            p.SetText(5, "path", path);
            p.SetInt(6, "rtfId", fid);
            p.SetInt(7, "sh", sh);
            p.SetInt(8, "r", r);
            p.SetInt(9, "c", c);
            // Only the link table takes the display and fileName columns.
            if (type != "pic")
            {
                p.SetText(10, "display", disp);
                p.SetText(11, "fileName", filename);
            }
            m_oLocalDba.InsertTable(tablename, p);
        }
        #endregion

        /// <summary>
        /// Evaluates the field's link-option condition for one cell and returns the matching link
        /// option, or null when the query yields no row.
        /// </summary>
        internal ESRtFldLink GetFldLinkOptionRt(ESRtTable tab, ESRtField fld, int r, int c)
        {
            string optCondStr = fld.OpCondSpecLinkRt;
            XlRng rngCal = null;
            // List tables evaluate the condition at the given single cell. Simple tables pass a
            // null range.
            if (tab.Style != CESEnum_TabStyle.simple)
            {
                rngCal = new XlRng();
                rngCal.SetRng(r, c, r, c, tab.SheetId);
            }
            cRuleAgent agent = new cRuleAgent();
            agent.Connect(m_conn, "", Util.localDbKey(m_conn));
            agent.InitForApp(thisBook.RtId, m_conn.loginInfo.userId, thisBook.RcId, thisBook.kk, thisBook.wftName, this.rtTables, null, true);
            // WPS books take the raw condition keyed by DtId. Other books first get the agent's
            // variable substitution and are keyed by RttId.
            if (this.thisBook.isWps)
            {
                var oRule = new WpsRules(this, m_conn);
                oRule.Rule_GetRepVar(optCondStr, fld.DtId, tab.Style != CESEnum_TabStyle.simple, rngCal, true);
            }
            else
            {
                var oRule = new Rules(this, m_conn);
                var optCondStrRep = agent.getRepVar(optCondStr) as string;
                oRule.Rule_GetRepVar(optCondStrRep, fld.RttId, tab.Style != CESEnum_TabStyle.simple, rngCal, true);

            }

            // An agent error is echoed but does not stop the method. The first column of the first
            // row is used as the key into FldLinks.
            var rs = agent.ApplySimple(optCondStr, 0, 1);
            if (agent.ErrNumber != 0)
            {
                EchoErr(agent);
            }
            if (rs == null || rs.eof)
            {
                return null;
            }
            string optIdStr = rs.get_fieldsText(0, "");
            return fld.FldLinks.Item(optIdStr);
        }

        /// <summary>
        /// Appends each parameter's field text and value, with no separator, after the link
        /// address. For example, base "u", ("a=", "1") and ("&amp;b=", "2") give "ua=1&amp;b=2".
        /// </summary>
        internal string GetFldLinkNetDisk(ESRtFldLink rtLink, int r, int c)
        {
            List<LinkPara> paras = GetFldLinkParam(rtLink, r, c);
            string pStr = string.Join(string.Empty, paras.Select(t => { return t.fld + t.val; }));
            return rtLink.LinkToUrl + pStr;
        }
    }
}
