/*
 * Extends WebBookRepo with the server side of the WPS spreadsheet front end: recalculating after a
 * cell edit, running rules, checking a book before save, decoding barcodes, and building the
 * template XML used for display and print preview. ExecCal takes a focused cell and an auto bit
 * mask and runs its steps in a fixed order: formula calculation, key generation, cell rules, chart
 * export, conditional-format refresh, then data validation, writing cell changes into the shared
 * mhResult map. The WPS rule entry points each create or reuse a WpsRules helper, run it, and
 * return the object built by MakeResult. WpsMakeTpRoot joins a style element and a generated table
 * element under one tp element and grows tables whose record count changed; WpsMakeRcXmlForPreview
 * reads such a tree for one sheet.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Linq.Expressions;
using System.Text;
using System.Web;
using System.Xml;
using System.Xml.XPath;
using CLDBCommon;
using ESCore;
using EsBarcode;
using ESBasic;
using EsWeb.Models;
using NPOI.Util;
using EsWeb.Utility.ESWebCore;

namespace EsWeb.Utility.ESWebCore {
    #region ESWebCase

    public partial class WebBookRepo : ESBaseObj {
        #region funcs for WebDoc() /////////////////////

        /// <summary>
        /// Built lazily on first read and cached in _JsCaseBook, so a later replacement of
        /// thisBook, Tabs, localDba or the login is not seen by the cached object. Both tab fields
        /// share Tabs, and both database fields share localDba.
        /// </summary>
        internal JsCaseBook JsCaseBook {
            get {
                if (_JsCaseBook == null) {
                    _JsCaseBook = new JsCaseBook {
                        thisBook = this.thisBook,
                        m_oXlTabs = this.Tabs,
                        m_oTabs = this.Tabs,
                        m_oDba = this.localDba,
                        m_oDbaLocal = this.localDba,
                        m_oLogin = this.m_conn.loginInfo
                    };
                }
                return _JsCaseBook;
            }
        }
        #endregion

        #region log Repo

        /// <summary>
        /// Runs the post-edit pipeline for the cell ps.t/ps.r/ps.c, given zero-based. Rule
        /// application sets bHasOps and expanded, adds returned ids to openIds, and sets creWord
        /// when a rule asks for a Word document; startRules collects start-condition rules. r2 and
        /// c2 are forwarded as trigger type and order. When rules is given, matched cell rules are
        /// merged into it; with ruleBatch they are only collected there, not run.
        /// </summary>
        internal void ExecCal(CalParamModel ps, string sUseBy, ArrayList arrCharts, ref bool bHasOps, ref bool expanded,
            ref string openIds, ref bool creWord,ref string startRules, int r2 = -1, int c2 = -1, List<string> rules = null, bool ruleBatch = false) {

            #region 参数解析
            bool bSendMessage = true;
            bool autoCal = false;
            bool creChart = false;
            bool creInfo = false;
            bool creFormulas = false;
            bool creValid = false;
            bool creEncodeById = false;
            bool creDecodeById = false;
            bool creEncodeByWpsPwd = false;
            int auto = ps.auto;

            // In "second" mode the auto mask is ignored: only cell rules run, without messages,
            // and expanded is forced true afterwards.
            if (sUseBy == "second") {
                bSendMessage = false;
                autoCal = false;
                creInfo = true;
            } else {
                // Each bit of auto switches one step; for example auto = 13 (1+4+8) turns on
                // formula calculation, chart export and conditional-format refresh for the focused
                // cell.
                autoCal = (auto & 1) == 1;//1
                creInfo = (auto & 2) == 2;//2
                creChart = (auto & 4) == 4;//4
                creFormulas = (auto & 8) == 8;//8
                creValid = (auto & 16) == 16;//16
                creEncodeById = (auto & 32) == 32;
                creDecodeById = (auto & 64) == 64;
                creEncodeByWpsPwd = (auto & 128) == 128;
            }

            // Converts to one-based positions: ps.t = 0, ps.r = 4, ps.c = 2 gives sheet 1, row 5,
            // column 3, the form used in the XPath filters below.
            int sh = ps.t + 1;
            int cellR1 = ps.r + 1;
            int cellC1 = ps.c + 1;
            #endregion

            #region 0.先计算公式

            if (autoCal) {
                // Fills m_hFormulaCells with the cells that depend on the focused cell;
                // CalFormulas runs only when NeedCalFormulas then reports work.
                moCalculator.getNeedCalCellsByParam(sh, cellR1, cellC1, this.m_hAllFormula, ref this.m_hFormulaCells); //默认需要计算的单元计算公式
                if (NeedCalFormulas)
                    CalFormulas();
            }

            #endregion

            #region 1. 生成wps主键、加解密

            // Bit 32 calls MakeAutoIdByPosition, bit 64 EncodeByPosition and bit 128
            // DecodeByPosition, each on the focused cell.
            if (creEncodeById) {
                MakeAutoIdByPosition(sh, cellR1, cellC1);
            }

            if (creDecodeById) {
                EncodeByPosition(sh, cellR1, cellC1);
            }

            if (creEncodeByWpsPwd) {
                DecodeByPosition(sh, cellR1, cellC1);
            }

            #endregion

            #region 2.应用规则rule1rs

            if (creInfo) {
                string rule1rs = "";
                XmlElement tn = GetTsNode();
                #region 2.1取start规则
                // Finds the f range element whose sheet matches and whose r1..r2 and c1..c2 span
                // the focused cell; its rules attribute is a comma list of rule ids.
                XmlElement tpf = (XmlElement)tn.SelectSingleNode("t/f[@sh='" + sh + "' and @r1<="
                    + cellR1 + " and @r2>=" + cellR1 + " and @c1<=" + cellC1 + " and @c2>=" + cellC1 + "]");
                if (tpf != null && tpf.Attributes.GetNamedItem("rules") != null) {
                    rule1rs = tpf.GetAttribute("rules");
                }

                if (rule1rs != "") {
                    string[] rule1rArr = rule1rs.Split(',');
                    foreach (var ruleId in rule1rArr) {
                        Predicate<CaseBookRule> predicate = null;
                        var myq = thisBook.RulesAll;
                        if (predicate == null) {
                            predicate = new Predicate<CaseBookRule>(delegate (CaseBookRule b) {
                                return b.Id == ruleId;
                            });
                        }
                        var zz = myq.Find(predicate);
                        // Only query-type rules are filtered; ids not found in RulesAll, or of
                        // another type, stay in rule1rs unchanged.
                        if (zz != null && (zz.Type== Enum_RuleType.eRuleQry || zz.Type == Enum_RuleType.eRuleQry || zz.Type == Enum_RuleType.eRuleQry)) {
                            // Op is a comma list of numbers; startOp.ToString() gives "8", and a
                            // rule carrying it whose start condition holds is added to startRules.
                            int startOp = 0x08;
                            if (Pubfunc.f_itemExists(startOp.ToString(), zz.Op, ","))
                                if (ExecStartCond(ruleId)) {
                                    Pubfunc.f_appItemToList(ruleId, ref startRules, ",");
                                }
                            int preOp = 0x01;
                            // A query rule whose Op holds neither "1" nor "5" is dropped from the
                            // list applied below, though it may already have been added to
                            // startRules.
                            if (!Pubfunc.f_itemExists(preOp.ToString(), zz.Op, ",")) {
                                int autoOp = 0x05;
                                if (!Pubfunc.f_itemExists(autoOp.ToString(), zz.Op, ","))
                                    Pubfunc.f_removeItemFromList(ruleId, ref rule1rs, ",");
                            }
                        }
                    
                    }
                }
                #endregion
                if (rules != null) {
                    // Appends the cell's rules to the caller's list without duplicates, so across
                    // repeated calls the list accumulates every rule seen.
                    string[] arr = rule1rs.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (var item in arr) {
                        if (!rules.Contains(item))
                            rules.Add(item);
                    }
                    // In batch mode nothing runs here and the caller applies the accumulated list
                    // later; otherwise the whole accumulated list, not only this cell's rules, is
                    // applied.
                    if (ruleBatch) {
                        rule1rs = "";
                    } else {
                        rule1rs = string.Join(",", rules);
                    }
                }
                if (rule1rs != "") {
                    int triggerType = -1;
                    int triggerOrder = -1;

                    triggerType = r2;
                    triggerOrder = c2;
                    #region 1.调用规则
                    Rules rules1h = new Rules(this, m_conn);
                    string openKkDes = "";
                    string creWordDoc = "";
                    // Runs the rules against the focused cell; openKkDes receives ids to open,
                    // which are appended to openIds, and a non-empty creWordDoc sets creWord.
                    rules1h.Rule_Apply(sUseBy, rule1rs.Split(',').ToList(), null, ref bHasOps, ref expanded, ref openKkDes, ref creWordDoc, bSendMessage, sh, cellR1, cellC1, triggerType, triggerOrder, true);
                    if (!string.IsNullOrEmpty(creWordDoc)) {
                        creWord = true;
                    }
                    Pubfunc.f_appItemToList(openKkDes, ref openIds, ",");
                    if (sUseBy == "second")
                        expanded = true;
                    #endregion

                }
            }
            #endregion
            
            #region 3.刷新图
            // chartKk records chart numbers already exported in this call, so each chart image is
            // produced at most once. Since it starts empty, the first branch runs only when there
            // are charts and mhResult holds changed cells.
            XmlNode chartsNode = GetTpRoot().GetElementsByTagName("charts").Item(0);
            Dictionary<string, string> chartKk = new Dictionary<string, string>();
            int iChartCount = chartsNode == null ? 0 : chartsNode.ChildNodes.Count;
            string no = "";
            if (mhResult != null && mhResult.Count > 0 && chartKk.Count < iChartCount) {//3.1优先使用参数
                foreach (var item in mhResult.Values) {
                    // mhResult entries carry a zero-based sheet in "t", but r and c are used as
                    // stored; each chart with a type-0 item whose range covers that cell is
                    // exported.
                    var sheET = Convert.ToInt32(item["t"]) + 1;
                    var rwW = Convert.ToInt32(item["r"]);
                    var coL = Convert.ToInt32(item["c"]);
                    XmlNodeList charts_node = chartsNode.SelectNodes("chart[descendant::item[@type=0 and @sheet=" + sheET + " and @r1<=" + rwW + " and @r2>=" + rwW + " and @c1<=" + coL + " and @c2>=" + coL + "]]");
                    foreach (XmlElement chartNode in charts_node) {
                        no = chartNode.GetAttribute("no");
                        if (!chartKk.ContainsKey(no)) {
                            chartKk.Add(no, no);
                            ESFormat oFmt = new ESFormat(GetTpRoot().SelectSingleNode("WebContent").SelectSingleNode("sts") as XmlElement);
                            EsMsChart.ExportOneChartImage(chartNode, m_oXlBookData.cells, oFmt, GetTpRoot());
                            // Image ids take the form chartImg plus sheet, underscore and number;
                            // for example, sheet 2 chart 3 gives chartImg2_3.
                            arrCharts.Add("chartImg" + chartNode.GetAttribute("sheet") + "_" + chartNode.GetAttribute("no"));
                            // Stops early once every chart has been exported, since no further
                            // cell can add one.
                            if (chartKk.Count >= iChartCount)
                                break;
                        }
                    }
                    if (chartKk.Count >= iChartCount)
                        break;
                }
            }

            // With bit 4 set, charts covering the focused cell are also exported, skipping any
            // already exported from mhResult.
            if (creChart && chartKk.Count < iChartCount) {//3.2参数没有，使用焦点
                XmlNodeList charts_node = chartsNode.SelectNodes("chart[descendant::item[@type=0 and @sheet=" + sh + " and @r1<=" + cellR1 + " and @r2>=" + cellR1 + " and @c1<=" + cellC1 + " and @c2>=" + cellC1 + "]]");
                foreach (XmlElement chartNode in charts_node) {
                    no = chartNode.GetAttribute("no");
                    if (!chartKk.ContainsKey(no)) {
                        chartKk.Add(no, no);
                        ESFormat oFmt = new ESFormat(GetTpRoot().SelectSingleNode("WebContent").SelectSingleNode("sts") as XmlElement);
                        EsMsChart.ExportOneChartImage(chartNode, m_oXlBookData.cells, oFmt, GetTpRoot());
                        arrCharts.Add("chartImg" + chartNode.GetAttribute("sheet") + "_" + chartNode.GetAttribute("no"));
                    }
                }
            }
            #endregion

            #region 4.刷新fcs
            // Conditional formats are re-evaluated for target cells written as sheet-row-column,
            // e.g. "1-5-3". Targets come from the changed cells in mhResult, plus the focused cell
            // when bit 8 is set, and the results are merged back into mhResult.
            Dictionary<string, ESWebFmtCond> hFcs = m_oWebContentHelper.GetAllFcs(thisBook.kk, 0, 0, 0, true);
            if (hFcs != null && hFcs.Count > 0) {
                List<string> ts = new List<string>();
                if (mhResult != null && mhResult.Count > 0) {
                    ts = mhResult.Values.Select(t => string.Format("{0}-{1}-{2}", (Convert.ToInt32(t["t"]) + 1), t["r"], t["c"])).ToList();
                }
                if (creFormulas) {
                    ts.Add(string.Format("{0}-{1}-{2}", sh, cellR1, cellC1));
                }
                var fcs = m_oWebContentHelper.getFmtConditionByParam(hFcs, ts);
                if (fcs.Count > 0) {
                    moCalculator.appFmtCondition(fcs, ref this.mhResult);
                }
            }
            #endregion

            #region 5.检查数据有效性
            // Bit 16 runs data validation for the focused cell, writing its outcome into mhResult.
            if (creValid) {
                CalDataValidation(ref this.mhResult, sh, cellR1, cellC1);
            }
            #endregion
        }
        #endregion

        #region wps
        /// <summary>
        /// Appends rules to the helper's trigger list and runs them; passing an existing ruleHelper
        /// lets a caller run several batches and collect one combined result.
        /// </summary>
        internal object ApplyRules_Wps(string userBy, List<string> rules, List<RuleInputParam> inputs, int sh = -1, int r1 = -1, int c1 = -1,int r2 = -1, int c2 = -1, WpsRules ruleHelper = null)
        {
            if (ruleHelper == null)
            {
                ruleHelper = new WpsRules(this, m_conn);
            }
            ruleHelper.TriggerList.Rules.AddRange(rules);
            ruleHelper.ExecAll(userBy, inputs, sh, r1, c1, r2, c2);

            object result = ruleHelper.MakeResult();

            return result;
        }

        /// <summary>
        /// Marks the changed field ids on the helper, then runs every triggered rule in "Fill" mode
        /// and returns the helper's result.
        /// </summary>
        internal object FldChange_Wps(List<int> flds, List<RuleInputParam> inputs, int sh = -1, int r1=-1, int c1=-1, int r2=-1, int c2=-1, WpsRules ruleHelper = null)
        {
            if (ruleHelper == null) {
                ruleHelper = new WpsRules(this, m_conn);
            }
            ruleHelper.CalFldChanged(flds);
            ruleHelper.ExecAll("Fill", inputs, sh, r1, c1, r2, c2);

            object result = ruleHelper.MakeResult();

            return result;
        }

        /// <summary>
        /// Prepares a save in this order: refresh fill properties, create auto ids, build the
        /// result, copy the sheet to the local database, check required fields, then gather files
        /// for mail rules. The result object is built right after auto-id creation, before the copy
        /// to local storage.
        /// </summary>
        internal object WpsPreSave(List<RuleInputParam> inputs = null, WpsRules ruleHelper = null, bool tmpSave = false)
        {
            if (ruleHelper == null)
            {
                ruleHelper = new WpsRules(this, m_conn);
            }
            Case_FillPropFromLocal1();

            if (!string.IsNullOrWhiteSpace(this.m_oFillProp.fldIdsHasAutoIdBeforeSave))
            {
                // fldIdsHasAutoIdBeforeSave is a comma list of field ids; for example, "3,7"
                // becomes [3, 7]. Empty entries are skipped, and a non-numeric entry makes
                // Convert.ToInt32 throw.
                var list = this.m_oFillProp.fldIdsHasAutoIdBeforeSave.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(t => Convert.ToInt32(t)).ToList();
                ruleHelper.CreAutoIdBeforeSave(list);
            }

            object result = ruleHelper.MakeResult();

            if (!this.JsCaseBook.xl_2_localDb(null, "", false)) {
                EchoErr(this.JsCaseBook);
            }
            //必输项检查
            bool err = false;
            int idx = 0;
            ArrayList markNotNull = new ArrayList();
            if (!ValidNotNull(ref err, ref idx, ref markNotNull))
            {
                EchoErr(moBaseBook);
            }
            // When err is still false after ValidNotNull, the result gets a notNull member holding
            // idx and the marked fields, and the method returns before any attachment files are
            // gathered.
            if (!err)
            {
                result = Util.Mixin(result, new { notNull = new { err = idx, fields = markNotNull } });
                return result;
            }

            //规则需要多附件保存时，从local准备文件
            if (this.thisBook.MailRulesOnSave != null && this.thisBook.MailRulesOnSave.Count > 0) {
                // Rules that mail on save may need record files; their list is added to the result
                // only when it is non-empty.
                var rids = this.thisBook.MailRulesOnSave.Select(t => t.Id).ToList();
                var files = ruleHelper.GetRuleNeedRcFile(rids);
                if (files.Count > 0) {
                    result = Util.Mixin(result, new { files = files });
                }
            }
            

            return result;
        }
  
        internal CESType_FillProp GetFillProp()
        {
            // Read-only books have no fill properties, so callers get null.
            if (thisBook.IsReadOnly)
                return null;
            
            Case_FillPropFromLocal1();

            return m_oFillProp;
        }

        internal Dictionary<int,string> WpsDecodeBarCode(XlField fld, string path = "", string txt = "")
        {
            // Field values come from txt when it is given; otherwise the barcode image at path is
            // decoded and trailing NUL characters are trimmed.
            Dictionary<int, string> result = new Dictionary<int, string>();
            string decodequery = txt;
            if (string.IsNullOrEmpty(txt))
            {
                try
                {
                    BarcodeHelper helper = new BarcodeHelper();
                    decodequery = helper.DecodeFile(path).TrimEnd('\0');
                }
                catch (Exception exp)
                {
                    throw exp;
                }
            }

            ESRtField field = m_oESTabs.FindFld(fld.fldId);

            // Empty decoded text returns an empty map without loading the barcode standard.
            if (!string.IsNullOrEmpty(decodequery))
            {
                ESStd2dBarCodeRepo repo = new ESStd2dBarCodeRepo();
                repo.Connect(this.m_conn, "", "");
                ESStd2dBarCode std = repo.GetOne(fld.StdId);
                
                if (std == null)
                {
                    EchoErr(repo);
                }
                // Splits the decoded text by the standard's separator and assigns the parts to the
                // field's bindings in order. For example, "A|B" split by "|" with three bindings
                // gives A, B and an empty string. Parts beyond the binding count are ignored, and
                // a repeated BindRtfId makes Dictionary.Add throw.
                string[] tmp = decodequery.Split(new string[] { std.SplitChars }, StringSplitOptions.RemoveEmptyEntries);
                var nBinds = field.FldIdBinds.Count;

                if ((nBinds == 0))
                    return result;

                int nqValues = tmp.Length;
                for(int j=0; j <nBinds; j++)
                {
                    string valStr;
                    if (j < nqValues)
                    {
                        valStr = tmp[j];
                    }
                    else
                    {
                        valStr = "";
                    }
                    result.Add(field.FldIdBinds[j].BindRtfId, valStr);  
                }

            }

            return result;
        }


        /// <summary>
        /// Builds a tp element with the template's style XML first and the generated table layout
        /// ts second, then grows tables whose record count changed. prtXml is passed through to the
        /// table expansion and may be updated there.
        /// </summary>
        internal XmlElement WpsMakeTpRoot(ref string prtXml)
        {
            cTmp style = new cTmp();

            cTmpRepo oTmp = new cTmpRepo();
            oTmp.Connect(m_conn, "", "");

            string vTmp = oTmp.GetCss(thisBook.RtId);
            if (string.IsNullOrEmpty(vTmp))
            {
                m_err.SetError(-1, this.mRm.GetString("R84216"), "",
                    CESEnum_ErrType.Normal);
            }
            if (vTmp == "a")
            {
                m_err.SetError(-1, this.mRm.GetString("R84217"), "", CESEnum_ErrType.Normal);
            }

            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(vTmp);
            }
            catch (Exception exp)
            {
                m_err.SetError(-1, this.mRm.GetString("R84218") + exp.Message, "",
                    CESEnum_ErrType.Normal);
            }

            XmlElement stElement = doc.DocumentElement;
            XmlElement tpElement = doc.CreateElement("tp");
            tpElement.AppendChild(stElement);

            string frmFldsRight = "";
            // Fill properties supply the format string and frmFldsRight, the field rights passed
            // into table XML generation.
            string stsFmt = case_FillPropFromLocal_(thisBook.RtId, thisBook.wftId, ref frmFldsRight);

            ESRtTableRepo oTableRepo = new ESRtTableRepo();
            oTableRepo.ConnectLocal(Util.localDbKey(m_conn), "");

            vTmp = oTableRepo.GenerateXML(m_oESTabs, true, thisBook.wftId, stsFmt, thisBook.RtId, frmFldsRight);

            doc.LoadXml(vTmp);
            XmlElement tsElement = doc.DocumentElement;
            tpElement.AppendChild(tsElement);

            // Expansion works on the serialized string sa. Each expanded table updates sa and the
            // tree is reparsed, so later tables see earlier growth.
            string sa = tpElement.OuterXml;
            foreach (var item in xlTables.Tables)
            {
                XlTable tab = item;
                int recDiff = 0;
                if (tab.Style == CESEnum_TabStyle.byRow || tab.Style == CESEnum_TabStyle.byCol)
                {
                    // recDiff is the current record count minus the template count; for example, 5
                    // - 3 = 2 records to add. Tables with no change, or of other styles, are left
                    // as they are.
                    recDiff = tab.RecNum - tab.RecNum0;
                    if (recDiff != 0) //需要进行增删行列处理
                    {
                        XmlElement tsRoot = (XmlElement)tpElement.SelectSingleNode("./ts");
                        XmlNode tabNode = tsRoot.SelectSingleNode("t[@i='" + tab.TabId + "']");
                        int shIndex = Util.GetAttributeInt(tabNode, "sh", 0);
                        int tabID = Util.GetAttributeInt(tabNode, "i", 0);
                        bool recIsRow = false;
                        // pre selects row attributes for row tables and column attributes for
                        // column tables.
                        string pre = (tab.Style == CESEnum_TabStyle.byRow) ? "r" : "c";
                        string tabFs = Util.GetAttribute(tabNode, "s");
                        int recNumAtXY;
                        if (tabFs == "1" || tabFs == "1") //格式区没有汇总合并, 取开始行列，扩展行是记录开始列，否则是行
                        {
                            // With s = "1" the anchor is the table's own r2 or c2; otherwise it is
                            // taken from the first f child with hm = 0.
                            recNumAtXY = Util.GetAttributeInt(tabNode, pre + "2", 0);
                        }
                        else
                        { //格式区有汇总合并, 取-1的第一行中的单元，扩展行是记录开始列，否则是行
                            XmlNode node = tabNode.SelectSingleNode("f[@hm=0]");
                            recNumAtXY = Util.GetAttributeInt(node, pre + "2", 0);
                        }
                        //插入行列
                        int recNumBeginAtXY = recNumAtXY - 1;
                        // index ends equal to recNumAtXY: for an anchor of 7, recNumBeginAtXY is 6
                        // and index is raised back to 7.
                        int index = recNumBeginAtXY;
                        if (index < recNumAtXY) index = index + 1;
                        string bodyPara = "";
                        m_oWebContentHelper.ExpandTableForWeb(thisBook.kk, ref sa, tabID, ref bodyPara, ref prtXml, recDiff, pre, ref index, index, recIsRow, "");

                        XmlDocument doc2 = new XmlDocument();
                        doc2.LoadXml(sa);
                        tpElement = doc2.DocumentElement;
                    }
                }
            }

            return tpElement;
        }

        /// <summary>
        /// Acts only when canPrintCase is already true. With a work item, the task named by wftId
        /// decides the flag, using its read permission for read-only books. Without one, the
        /// record's last completed task decides, and the flag stays unchanged when there is none.
        /// </summary>
        void WpsInitPrtAcl()
        {
            if (thisBook.canPrintCase)
            {
                cWorkflowRepo oWfRepo = new cWorkflowRepo();
                oWfRepo.Connect(m_conn, "", "");
                cWfTask oWfTask;
                if (!string.IsNullOrWhiteSpace(thisBook.WiId)) {
                    oWfTask = oWfRepo.GetOneTask(thisBook.wftId);
                    if (oWfRepo.ErrNumber != 0) {
                        this.EchoErr(oWfRepo);
                    }
                    if (thisBook.IsReadOnly) {
                        thisBook.canPrintCase = oWfTask.PrtReadEnabled;
                    } else {
                        thisBook.canPrintCase = oWfTask.PrtEnabled;
                    }
                } else {
                    oWfRepo.Connect(m_conn, "", "");
                    cWfTask oLastCompTask = oWfRepo.GetLastCompleteTask(thisBook.RcId);
                    if (oWfRepo.ErrNumber != 0) {
                        this.EchoErr(oWfRepo);
                    }
                    if (oLastCompTask != null)
                        thisBook.canPrintCase = oLastCompTask.PrtReadEnabled;
                }
            }
        }

        internal void WpsInitPrintProp()
        {
            // Loads the template's sheet properties only when no print properties are set and
            // printing is allowed; an empty property string leaves PrintProp empty.
            if (string.IsNullOrEmpty(thisBook.PrintProp) && thisBook.canPrintCase)
            {
                ESSheetPropRepo oSpRepo = new ESSheetPropRepo();
                oSpRepo.Connect(m_conn, "", "");
                oSpRepo.Init(thisBook.RtId, 0);
                oSpRepo.Load(false);
                if (!string.IsNullOrEmpty(oSpRepo.Prop()))
                {
                    thisBook.PrintProp = oSpRepo.Prop();
                }
            }
        }

        /// <summary>
        /// Builds the rc XML for one sheet's preview from tpRoot, or from moTpRoot when none is
        /// given. sh defaults to -1, which matches only ts tables whose sh attribute is -1.
        /// </summary>
        internal string WpsMakeRcXmlForPreview(XmlElement tpRoot = null, bool topTagIsRc = true, int sh = -1)
        {
            if (tpRoot == null)
            {
                tpRoot = moTpRoot;
            }
            XmlDocument doc = new System.Xml.XmlDocument();
            XmlNodeList tsTabs = tpRoot.SelectNodes("ts/t[@sh=" + sh + "]");
            XmlElement rcElement = doc.CreateElement("d");

            foreach (XmlNode tsTab in tsTabs)
            {
                int shIndex = Util.GetAttributeInt(tsTab, "sh", 0);
                string tabID = Util.GetAttribute(tsTab, "i");

                // One t element per distinct table id is added under d; a repeated id in ts reuses
                // the existing element.
                var rcTab = rcElement.SelectSingleNode("t[@i='" + tabID + "']");
                if (rcTab == null)
                {
                    rcTab = doc.CreateElement("t");
                    rcElement.AppendChild(rcTab);
                    Util.SetAttribute(rcTab, "i", tabID);
                }

            }

            // Both trees are passed by reference, so cs is read from whatever tpRoot holds after
            // the call.
            print_cutSheet(ref tpRoot, ref rcElement, sh);

            XmlElement cs = (XmlElement)tpRoot.FirstChild.SelectSingleNode("cs");

            makeRcXml_getCellNotInFld(cs, sh);

            // topTagIsRc wraps the d element in an rc element; otherwise d is returned alone.
            if (topTagIsRc)
            {
                XmlElement topRc = doc.CreateElement("rc");
                topRc.AppendChild(rcElement);
                return topRc.OuterXml;
            }
            else {
                return rcElement.OuterXml;
            }
        }
        #endregion
    }

    #endregion
}
