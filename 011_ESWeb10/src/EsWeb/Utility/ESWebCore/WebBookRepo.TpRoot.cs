/*
 * Builds the XML template tree ("tp") that a web workbook is drawn from, and copies the template's
 * design data, rules, permissions and sheet protection onto thisBook and onto shared fields.
 * GetTmpDesignInfo reads the template, its tables and its query and upload rule lists from the
 * local store, then copies template properties and the user's ACL flags onto thisBook. MakeTpRoot_
 * builds a new tp tree from the stored web content plus table XML generated from m_oESTabs, which
 * GetTmpDesignInfo fills. LoadTpRoot points the same mo* fields into an already serialized tp
 * string. Both then create the formats and the ESCalculator, and the remaining helpers turn parts
 * of the web content into style, font, border, picture, auto-filter and floating-signature data
 * for the client.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Resources;
using CLDBCommon;
using Newtonsoft.Json;
using EsWeb.Models;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
        /// <summary>
        /// Replaces the ref argument with a new allInputVars element that belongs to a fresh
        /// XmlDocument but is not attached to its tree. The element gets one InputVars child per
        /// rule in m_oRuleQrys whose spec yields input variables; rules that yield none are
        /// skipped.
        /// </summary>
        private void GetInputParaInRules(ref XmlElement inputsRoot)
        {
            XmlDocument inputsRootDoc = new XmlDocument();
            inputsRoot = inputsRootDoc.CreateElement("allInputVars");
            cRuleAgent oRuleAgent = new cRuleAgent();
            for (int i = 0; i < m_oRuleQrys.Count; i++)
            {
                cRuleQry oRule = m_oRuleQrys.Item(i);
                // The result is a comma-separated list of "name:bt" items, so "a:1,b:2" gives two
                // InputVar nodes: name=a with bt=1, and name=b with bt=2.
                string varStr = oRuleAgent.getInputVar(oRule.RuleSpec, null);
                if (!String.IsNullOrWhiteSpace(varStr))
                {
                    XmlElement ruleRoot = inputsRootDoc.CreateElement("InputVars");
                    inputsRoot.AppendChild(ruleRoot);
                    ruleRoot.SetAttribute("id", oRule.RuleId);
                    ruleRoot.SetAttribute("rulename", oRule.RuleName);
                    String str = varStr;
                    String[] vars = str.Split(',');
                    for (int b = 0; b < vars.Length; b++)
                    {
                        XmlElement node = inputsRootDoc.CreateElement("InputVar");
                        // Each item must contain a colon. The name is the text before the first
                        // colon and bt is everything after it, so "x:y:z" gives name x and bt
                        // "y:z".
                        int index = vars[b].IndexOf(":");
                        string variableName = vars[b].Substring(0, index);
                        string variableBT = vars[b].Substring(index + 1);

                        node.SetAttribute("name", variableName);
                        node.SetAttribute("bt", variableBT);
                        ruleRoot.AppendChild(node);
                    }
                }
            }
        }

        /// <summary>
        /// 填单，设置字段区属性
        /// </summary>
        /// <param name="tsNode"></param>
        /// <param name="sLockFlds"></param>
        /// <param name="sHiddenFlds"></param>
        /// <param name="isReadOnly"></param>
        /// <param name="wiReadOnly">工况是否只读</param>
        private void case_setArea(ref XmlElement tsNode, String sLockFlds, String sHiddenFlds, Boolean isReadOnly, Boolean wiReadOnly = false)
        {
            // Starts with a comma so that the hidden-field list built below is wrapped in commas
            // for the contains() test.
            string s = ",";
            // A read-only work item marks every field under t/f with s=-1, the same value the lock
            // list sets below.
            if (wiReadOnly)
            {
                foreach (XmlElement f in tsNode.SelectNodes("t/f"))
                { f.SetAttribute("s", (-1).ToString()); }
            }

            // The lock list is applied only when the case is not read-only.
            if (!isReadOnly)
            {
                if (!String.IsNullOrWhiteSpace(sLockFlds) && sLockFlds.Length > 0)
                {
                    // Wrapping both the list and each id in commas makes the test match whole ids
                    // only. For example, sLockFlds "3,7" becomes ",3,7,", so a field with i=7
                    // matches ",7," while i=17 does not, because ",17," is not a substring.
                    XmlNodeList flds = tsNode.SelectNodes("t/f[contains('," + sLockFlds + ",',concat(',',@i,','))]");
                    foreach (XmlElement f in flds)
                    { f.SetAttribute("s", (-1).ToString()); }
                }
            }
            if (null != sHiddenFlds && sHiddenFlds.Length > 0)
            {
                // Entries are separated by semicolons, and each keeps only the text after its
                // first colon. An entry with no colon gives IndexOf -1, so Substring(0) keeps the
                // whole entry. For example, "a:5;b:9" turns s into ",5,9,". Empty entries, such as
                // one left by a trailing ';', are skipped.
                string[] fldsTmp = sHiddenFlds.Split(';');
                if (fldsTmp.Length > 0)
                {
                    for (int i = 0; i < fldsTmp.Length; i++)
                    {
                        if (fldsTmp[i].Length > 0)
                        {
                            s = s + fldsTmp[i].Substring(fldsTmp[i].IndexOf(":") + 1) + ",";
                        }
                    }
                }
                // This runs after the read-only and lock steps, so a field that is both locked and
                // hidden ends with s=-3.
                XmlNodeList hidFlds = tsNode.SelectNodes("t/f[contains('" + s + "',concat(',',@i,','))]");
                foreach (XmlElement f in hidFlds)
                { f.SetAttribute("s", (-3).ToString()); }
            }
        }

        /// <summary>
        /// Works out which sheets to protect and the password, and stores both on thisBook.
        /// protectAll gives "*", noProtect gives an empty list, and any other type gives the ids of
        /// this template's sheets flagged ifProtect=1 in es_tmpsheet.
        /// </summary>
        private void GetProtectSheetInfo(String rtId, cTmpProp prop)
        {
            string protectTs = "";
            switch (prop.ProtectType)
            {
                case CESEnum_ProtectType.protectAll:
                    protectTs = "*";
                    break;
                case CESEnum_ProtectType.noProtect:
                    protectTs = "";
                    break;
                default:
                    {
                        protectTs = "";
                        cESParams oPars = new cESParams();
                        oPars.SetText(0, "RtId", rtId);
                        oPars.SetInt(1, "ifProtect", 1);
                        // Reads the sheetId column filtered on RtId and ifProtect=1. Each id is
                        // appended to protectTs through Pubfunc.f_appItemToList with a comma
                        // separator.
                        var rst = m_oLocalDba.SelectTable("es_tmpsheet", "sheetId", oPars);
                        using (rst)
                        {
                            while (!rst.eof)
                            {
                                var ts = rst.get_fieldsInt(0);
                                Pubfunc.f_appItemToList(ts.ToString(), ref protectTs, ",");
                                rst.MoveNext();
                            }
                        }
                    }
                    break;
            }
            // GetTmpDesignInfo copies LockFormula from the template before calling this method, so
            // this override is the value that remains on thisBook.
            if (prop.ProtectType == CESEnum_ProtectType.noProtect && prop.LockFormula == true)
            {
                thisBook.LockFormula = false;
            }
            string passwd = "";
            // A password is set only when some sheet is protected. The template's own password is
            // used first; if it is empty, one is fetched from ESTmpSafeRepo for the session. That
            // repo connects to "ESSystem" when userLinkId > 0, and a failed lookup throws with the
            // repo's error text.
            if (!String.IsNullOrEmpty(protectTs))
            {
                passwd = prop.ProtectPwd;
                if (String.IsNullOrEmpty(passwd))
                {
                    var repopwd = "";
                    var repoSafe = new ESTmpSafeRepo();
                    if (m_conn.loginInfo.userLinkId > 0)
                        repoSafe.Connect(m_conn, "ESSystem");
                    else
                        repoSafe.Connect(m_conn, "");
                    if (repoSafe.GetPwd(m_conn.loginInfo.sesId, ref repopwd) == false)
                    {
                        throw new Exception(repoSafe.ErrDescription);
                    }
                    passwd = repopwd;
                }
                thisBook.ProtectPwd = passwd;
            }
            // This is set in every branch and is empty when nothing is protected; in that case
            // ProtectPwd is left as it was.
            thisBook.ProtectSheetIds = protectTs;
        }

        /// <summary>
        /// 获取表样定义信息，包括表信息，字段信息，报告编码和规则信息
        /// </summary>
        /// <param name="onCaseNew"></param>
        /// <returns></returns>
        private Boolean GetTmpDesignInfo(bool onCaseNew, cUserTmpAcl userTmpAcl = null)
        {
            m_oTmp = new cTmp();
            cTmpRepo oRepo = new cTmpRepo();
            oRepo.Connect(m_conn, "", Util.localDbKey(m_conn));
            m_oTmp = oRepo.GetOne_Local(thisBook.RtId, Util.localDbKey(m_conn));
            // GetOne_Local reports failure through ErrNumber, while GetProp_Local reports it
            // through its bool result, so each is checked in its own way.
            if (oRepo.ErrNumber != 0)
            {
                m_err = oRepo.ErrInfo;
                return false;
            }

            if (!oRepo.GetProp_Local(Util.localDbKey(m_conn), ref m_oTmp))
            {
                m_err = oRepo.ErrInfo;
                return false;
            }

            m_oESTabs = new ESRtTables();
            ESRtTableRepo esRepo = new ESRtTableRepo();
            esRepo.Connect(m_conn, "", Util.localDbKey(m_conn));
            m_oESTabs = esRepo.GetAll_Local(thisBook.RtId, DBHelper.CreateDba2Local(Util.localDbKey(m_conn)), default(CESEnum_TabStyle), false, true, false);

            thisBook.QryOnly = m_oTmp.QryOnly;
            // LockFormula is copied before GetProtectSheetInfo runs, so that method can clear it
            // for unprotected templates.
            thisBook.LockFormula = m_oTmp.Prop.LockFormula;
            // Sheet protection ids and the password are worked out only for books where isWps is
            // set.
            if (thisBook.isWps)
            {
                GetProtectSheetInfo(thisBook.RtId, m_oTmp.Prop);
            }

            AppendAttchFldRule(m_oESTabs);

            cRuleQryRepo oRuleQryRepo = new cRuleQryRepo();
            oRuleQryRepo.Connect(m_oLocalDba);
            CESType_FilterRule frPara = new CESType_FilterRule();
            //执行查询规则和同步规则
            frPara.rtIds = thisBook.RtId;
            // RuleType is built as the comma list "0,13,16". Both rule filters in this method add
            // wftId only when it is positive.
            frPara.RuleType = 0.ToString();
            frPara.RuleType += "," + 13;
            frPara.RuleType += "," + 16;   //下拉规则
            if (thisBook.wftId > 0)
            {
                frPara.wftId = thisBook.wftId;
            }
            m_oRuleQrys = oRuleQryRepo.GetAll(frPara);
            if (oRuleQryRepo.ErrNumber != 0)
            {
                m_err = oRuleQryRepo.ErrInfo;
                return false;
            }
            m_oRuleUpds = new cRules();
            cRuleUpdRepo opUpdRuleRepo = new cRuleUpdRepo();
            opUpdRuleRepo.Connect(m_oLocalDba);
            // A new filter object is used so that the query-rule RuleType and other settings do
            // not carry over into the upload-rule query.
            frPara = new CESType_FilterRule();
            frPara.rtIds = thisBook.RtId;
            frPara.RuleType = "";
            frPara.SuperRuleType = 2;
            if (thisBook.wftId > 0)
            {
                frPara.wftId = thisBook.wftId;
            }
            m_oRuleUpds = opUpdRuleRepo.GetAll(frPara);   //上传规则列表
            if (opUpdRuleRepo.ErrNumber != 0)
            {
                m_err = opUpdRuleRepo.ErrInfo;
                return false;
            }

            cTmp oTmp = m_oTmp;
            // The ACL is fetched for the current user and template only when the caller passes
            // none.
            if (userTmpAcl == null)
            {
                cACMgr oACMgr = new cACMgr();
                oACMgr.Connect(m_conn);
                if (!oACMgr.UserTmpAcl(m_conn.loginInfo.userId, thisBook.RtId, ref userTmpAcl))
                {
                    EchoErr(oACMgr);
                }
            }

            //填单的基本信息（权限，属性）-BEGIN
            thisBook.canPrintCase = userTmpAcl.print;

            thisBook.CanDeleteDetails = userTmpAcl.deleteDetail;
            thisBook.PopWinOnSave = oTmp.Prop.PopWinOnSave;
            thisBook.NoSaveNoPrint = oTmp.Prop.NoSaveNoPrint;
            // PromptPrint is true only when the user may print and the template's prompt setting
            // is not noneAutoPrint. For example, print rights combined with noneAutoPrint give
            // false.
            thisBook.PromptPrint = thisBook.canPrintCase && (oTmp.Prop.PromptPrint != CESEnum_PromptPrint.noneAutoPrint) ? true : false;
            thisBook.PromptNext = oTmp.Prop.PromptNext;
            thisBook.PromptNextSilent = oTmp.Prop.PromptNextSilent;
            thisBook.CheckValid = oTmp.Prop.CheckValid;
            thisBook.CheckDataType = oTmp.Prop.CheckDataType;
            thisBook.CloseAfterSave = oTmp.Prop.CloseAfterSave;
            thisBook.NoPromptAfterSave = oTmp.Prop.NoPromptAfterSave;
            thisBook.TimingSave = oTmp.Prop.TimingSave;
            thisBook.TimingSaveInterval = oTmp.Prop.TimingSaveInterval;
            thisBook.TimingSaveIntervalUnit = (int)oTmp.Prop.TimingSaveIntervalUnit;
            thisBook.SelLockedCell = oTmp.Prop.SelLockedCell;
            thisBook.SetFormat = oTmp.Prop.SetFormat;
            thisBook.SaveFile = oTmp.Prop.SaveFile;
            thisBook.LocalUnprotect = oTmp.Prop.LocalUnprotect;
            thisBook.NoPaste = oTmp.Prop.NoPaste;
            thisBook.PasteVOnly = oTmp.Prop.PasteVOnly;
            thisBook.CalculationFormula = oTmp.Prop.CalculationFormula;
            thisBook.CalculationFormulaUpd = oTmp.Prop.CalculationFormulaUpd;
            thisBook.ProtectType = oTmp.Prop.ProtectType;
            thisBook.ForbiddenCopyNew = oTmp.Prop.ForbiddenCopyNew;
            thisBook.ForbiddenSearch = oTmp.Prop.ForbiddenSearch;
            thisBook.AutoSaveFillRtfIds = oTmp.Prop.AutoSaveFillRtfIds;
            thisBook.EnableShareDoc = oTmp.Prop.EnableShareDoc;
            thisBook.LockSyncData = oTmp.Prop.LockSyncData;
            thisBook.ExportFileType = oTmp.Prop.ExportFileType;
            thisBook.NoSaveNoExport = oTmp.Prop.NoSaveNoExport;
            thisBook.WebFormCenter = oTmp.Prop.WebFormCenter;
            thisBook.WorkSectionPromptUseType = oTmp.Prop.WorkSectionPromptUseType;
            thisBook.WorkSectionPromptStyle = oTmp.Prop.WorkSectionPromptStyle;

            // For query-only templates, export protection follows whether the template is
            // protected at all, unless LocalUnprotect is set. Export is switched off and SaveLocal
            // comes from QrySaveLocal. In the fillable branch the ACL decides instead, and
            // WebFillable needs both the template flag and ACL create.
            if (oTmp.QryOnly)
            {
                thisBook.ProtectOnExport = oTmp.Prop.ProtectType != CESEnum_ProtectType.noProtect;
                if (oTmp.Prop.LocalUnprotect)
                {
                    thisBook.ProtectOnExport = false;
                }
                thisBook.ProtectOnExportChg = false;
                thisBook.SaveLocal = oTmp.QryOnly ? oTmp.Prop.QrySaveLocal : false;
                thisBook.Export = false;
            }
            else
            {
                thisBook.ProtectOnExport = oTmp.Prop.ProtectOnExport;
                thisBook.ProtectOnExportChg = oTmp.Prop.ProtectOnExportChg;
                thisBook.SaveLocal = userTmpAcl.saveLocal;
                thisBook.Export = userTmpAcl.export;
                thisBook.WebFillable = m_oTmp.Prop.WebFillable ? userTmpAcl.create : false;
            }
            // CanUnLock is taken from the ACL only when an existing read-only case is opened, not
            // when a new case is created.
            if (!onCaseNew && thisBook.IsReadOnly)
            {
                thisBook.CanUnLock = userTmpAcl.canUnLock;
            }
            //保护与不保护的权限
            if (oTmp.Prop.ProtectType != CESEnum_ProtectType.noProtect)
            {
                // CanUnprotect is considered only for admins and designers of a protected
                // template, and only when the safety settings allow unprotecting. It is then true
                // when the user id appears in the template's comma-separated DesignerIds. A
                // missing settings record throws.
                if (m_conn.loginInfo.isAdmin || m_conn.loginInfo.isDesigner)
                {
                    var tmpSafeRepo = new ESTmpSafeRepo();
                    if (m_conn.loginInfo.userLinkId > 0)
                        tmpSafeRepo.Connect(m_conn, "ESSystem");
                    else
                        tmpSafeRepo.Connect(m_conn, "");
                    var tmpSafe = tmpSafeRepo.GetOne();
                    if (tmpSafe == null)
                    {
                        throw new Exception(tmpSafeRepo.ErrDescription);
                    }
                    bool x = tmpSafe.AllowUnprotect;
                    if (x)
                    {
                        oRepo.GetDesigners(ref oTmp, oTmp.Name);
                        thisBook.CanUnprotect = Pubfunc.ItemExists(m_conn.loginInfo.userId.ToString(), oTmp.DesignerIds, ",");
                    }
                }
            }
            //填单的基本信息（权限，属性）-END
            return true;
        }

        /// <summary>
        ///300、1300、1200这些规则的信息是界面活动事件规则的字段，需要在此处生成一个临时规则，供上传时查询元数据，需要括选数据源
        /// </summary>
        /// <param name="tabs"></param>
        private void AppendAttchFldRule(ESRtTables tabs)
        {
            // Uses the local database key and passes the current wftId and DBMSType2 through to
            // the conversion.
            cRuleQryRepo oRuleQryRepo = new cRuleQryRepo();
            oRuleQryRepo.ConnectLocal(Util.localDbKey(m_conn));
            oRuleQryRepo.ConvertAttchFldToRule(tabs, thisBook.wftId, true, DBMSType2);
        }

        /// <summary>
        /// Returns null when there is no WebContent/pics node, and otherwise a list that may be
        /// empty. Only children with utype "1" are included. It reads moTpRoot, which LoadTpRoot
        /// sets.
        /// </summary>
        public List<Object> getTmpPics()
        {
            var picsNode = moTpRoot.SelectSingleNode("WebContent/pics");
            if (picsNode == null)
                return null;
            var picsp = new List<object>();
            foreach (var item in picsNode.ChildNodes)
            {
                // The cast requires every child of pics to be an element.
                var picp = (XmlElement)item;
                if (picp.GetAttribute("utype")!="1")
                {
                    continue;
                }
                // sh becomes zero-based, so sh="1" gives 0 and a missing sh gives -1.
                var sh = Util.GetAttributeInt(picp, "sh",0)-1;
                var picStr = picp.GetAttribute("path");
                // Position and size attributes are converted from points to pixels by Pt2Px, and
                // missing or unparseable values count as 0.0.
                var l = Pt2Px(Util.ParseDftDouble(picp.GetAttribute("l"),0.0));
                var t = Pt2Px(Util.ParseDftDouble(picp.GetAttribute("t"), 0.0));
                var h = Pt2Px(Util.ParseDftDouble(picp.GetAttribute("h"), 0.0));
                var w = Pt2Px(Util.ParseDftDouble(picp.GetAttribute("w"), 0.0));
                var refTxt = picp.GetAttribute("r");
                var chg = picp.GetAttribute("c");
                // The client path is prefixed with "chart/" and the session id, so each session
                // reads its own copy.
                picsp.Add(new { sh = sh, p = "chart/" + m_conn.loginInfo.sesId + "/" + picStr,l=l,t=t,h=h,w=w,r=refTxt,c=chg });
            }
            return picsp;
        }

        // 获取浮动签章配置
        public List<Object> getFloatSigns()
        {
            // Collects only fields in byRow tables that are signatures, have at least one FldStd
            // entry, and whose first entry's FldSign is marked Float. The result is an empty list
            // when none match.
            var list = new List<object>();
            foreach (var tbl in rtTables)
            {
                if (tbl.Style != CESEnum_TabStyle.byRow)
                {
                    continue;
                }
                foreach (var fld in tbl.Fields)
                {
                    if (fld.IsSignature && fld.FldStdList.Count != 0 && fld.FldStdList[0].FldSign.Float)
                    {
                        list.Add(new { fldId = fld.Id, style = fld.FldStdList[0].FldSign.Style });
                    }
                }
            }
            return list;
        }

        //创建tp结构
        public Boolean MakeTpRoot_(ref XmlElement TpRoot, Dictionary<int, string> hFldsCss)
        {
            // Returns false with a customized m_err when the stored content is empty, is the "a"
            // marker, or is not valid XML.
            cTmp oTmp = new cTmp();
            cTmpRepo oRepo = new cTmpRepo();
            oRepo.Connect(m_conn, "", "");
            string strCss = oRepo.GetCss(thisBook.RtId);
            if (string.IsNullOrEmpty(strCss))
            {
                m_err.SetError(-1, mRm.GetString("R84216"), "", CESEnum_ErrType.Customed);
                return false;
            }
            if (strCss == "a") //如果为无中心样式
            {
                m_err.SetError(-1, mRm.GetString("R84217"), "", CESEnum_ErrType.Customed);
                return false;
            }
            //如果为有中心样式
            XmlDocument xde = new XmlDocument();
            try
            {
                xde.LoadXml(strCss);
            }
            catch (Exception e)
            {
                m_err.SetError(-1, mRm.GetString("R84218")+ e.Message, "", CESEnum_ErrType.Customed);
                return false;
            }
            XmlElement teRoot = xde.DocumentElement;

            // The web content element is moved under a new tp element created by the same document
            // xde. After this, xde has no document element of its own.
            TpRoot = xde.CreateElement("tp");
            TpRoot.AppendChild(teRoot);
            // SelectSingleNode returns null for any missing section, which is why MakeCssInfo and
            // MakeAutoFilterInfo check their roots for null.
            moWebContentRoot = teRoot;
            moCsRoot = (XmlElement)teRoot.SelectSingleNode("cs");
            moBkRoot = (XmlElement)teRoot.SelectSingleNode("bk");
            moCssRoot = (XmlElement)teRoot.SelectSingleNode("css");
            moOptions = (XmlElement)teRoot.SelectSingleNode("options");
            moAutoFilter = (XmlElement)teRoot.SelectSingleNode("autofilter");
            moChartsRoot = (XmlElement)teRoot.SelectSingleNode("charts");
            moStsRoot = (XmlElement)teRoot.SelectSingleNode("sts");
            moFormat = new ESFormat(moStsRoot);

            string fldIdsHasAutoIdBeforeSave = "";
            // The rule text and the auto-id field list come from this template's Rt_FillProp row
            // and feed GenerateXML together with m_oESTabs.
            string strRules = case_FillPropFromLocal_(thisBook.RtId, thisBook.wftId,
                    ref fldIdsHasAutoIdBeforeSave);
            ESRtTableRepo tableRepo = new ESRtTableRepo();
            tableRepo.ConnectLocal(Util.localDbKey(m_conn));
            string tss = tableRepo.GenerateXML(m_oESTabs, true, thisBook.wftId, strRules, thisBook.RtId, fldIdsHasAutoIdBeforeSave);
            // Reloading the same xde keeps TpRoot, which is not attached to the document, intact.
            // It also lets tssRoot share TpRoot's owner document, so AppendChild can move it
            // without ImportNode.
            xde.LoadXml(tss);
            XmlElement tssRoot = xde.DocumentElement;
            TpRoot.AppendChild(tssRoot);
            moTsNode = tssRoot;
            bool bSaveDb = false;
            // The helper may set bSaveDb. When it does, the WebContent outer XML is written back
            // through SaveCss, and a failed save returns false.
            m_oWebContentHelper.LoadWebContent2DB(ref TpRoot, thisBook.kk, ref bSaveDb);
            if (bSaveDb)
            {
                var contentXml = TpRoot.SelectSingleNode("WebContent").OuterXml;
                if (!oRepo.SaveCss(thisBook.RtId, contentXml))
                {
                    m_err.SetError(oRepo.ErrNumber, oRepo.ErrDescription);
                    return false;
                }
            }
            m_hAllFormula = m_oWebContentHelper.GetAllFormula(thisBook.kk);
            var ifsts = m_oWebContentHelper.GetIfsts(thisBook.kk);
            // ifsts is disposed as soon as the ESFormat built from it exists.
            using (ifsts)
            {
                moIfFormat = new ESFormat(ifsts);
            }
           
            // MakeSheetInfo runs before the calculator is created, and the calculator receives
            // m_oXlBookData.cells and sheets.
            MakeSheetInfo();
            // The last argument is true for the logESWeb and logWx login types.
            moCalculator = new ESCalculator(ref TpRoot, ref m_oXlBookData.cells, ref moFormat, ref moIfFormat, m_oXlBookData.sheets, m_oPushResult, m_hAllFormula,
                m_conn.loginInfo.loginType == CESEnum_LoginType.logESWeb || m_conn.loginInfo.loginType == CESEnum_LoginType.logESWeb
                || m_conn.loginInfo.loginType == CESEnum_LoginType.logWx);
            // MakeCssInfo adds field-to-style entries to the caller's hFldsCss dictionary.
            MakeCssInfo(hFldsCss);
            MakeAutoFilterInfo();
            return true;
        }

        /// <summary>
        /// The list is always replaced, so it is empty when there is no autofilter section. Each
        /// child supplies r, c and the sheet from its "i" attribute. Convert.ToInt32 throws
        /// FormatException on non-numeric text.
        /// </summary>
        private void MakeAutoFilterInfo()
        {
            m_oXlBookData.autoFilterInfo = new List<AutoFilterInfo>();
            if (moAutoFilter == null)
            {
                return;
            }
            foreach (XmlNode cn in moAutoFilter.ChildNodes)
            {
                var r = Convert.ToInt32(Util.GetAttribute(cn, "r"));
                var c = Convert.ToInt32(Util.GetAttribute(cn, "c"));
                var sh = Convert.ToInt32(Util.GetAttribute(cn, "i"));
                m_oXlBookData.autoFilterInfo.Add(new AutoFilterInfo { sh = sh, r = r, c = c });
            }
        }

        /// <summary>
        /// Parses a serialized tp tree and points the mo* fields into it. WebContent and ts are
        /// expected as direct children of the root, the same layout MakeTpRoot_ builds.
        /// </summary>
        private void LoadTpRoot(string tpRootXml)
        {
            var xd = new XmlDocument();
            xd.LoadXml(tpRootXml);
            moTpRoot = xd.DocumentElement;
            moWebContentRoot = (XmlElement)moTpRoot.SelectSingleNode("./WebContent");
            moCsRoot = (XmlElement)moWebContentRoot.SelectSingleNode("cs");
            moBkRoot = (XmlElement)moWebContentRoot.SelectSingleNode("bk");
            moCssRoot = (XmlElement)moWebContentRoot.SelectSingleNode("css");
            moOptions = (XmlElement)moWebContentRoot.SelectSingleNode("options");
            moChartsRoot = (XmlElement)moWebContentRoot.SelectSingleNode("charts");
            moStsRoot = (XmlElement)moWebContentRoot.SelectSingleNode("sts");
            moTsNode = (XmlElement)moTpRoot.SelectSingleNode("./ts");
            // Sheet info and the styles JSON are rebuilt only when the XML differs from
            // thisBook.TpXml. SerializeXmlNode writes attributes as "@name", and Replace strips
            // the "@", so {"@id":"1"} becomes {"id":"1"}.
            if (thisBook.TpXml != tpRootXml)
            {
                MakeSheetInfo();
                thisBook.TpXml = TpXml;
                thisBook.StsXmlToJson = Newtonsoft.Json.JsonConvert.SerializeXmlNode(moStsRoot).Replace("\"@", "\"");
            }
            // Formats, formulas and the calculator are rebuilt on every call, whatever the result
            // of the check above, and GetTables runs last.
            moFormat = new ESFormat(moStsRoot);
            var ifsts = m_oWebContentHelper.GetIfsts(thisBook.kk);
            using (ifsts)
            {
                moIfFormat = new ESFormat(ifsts);
            }
            m_hAllFormula = m_oWebContentHelper.GetAllFormula(thisBook.kk);
            moCalculator = new ESCalculator(ref moTpRoot, ref m_oXlBookData.cells, ref moFormat, ref moIfFormat, m_oXlBookData.sheets, m_oPushResult, m_hAllFormula,
                m_conn.loginInfo.loginType == CESEnum_LoginType.logESWeb || m_conn.loginInfo.loginType == CESEnum_LoginType.logESWeb
                || m_conn.loginInfo.loginType == CESEnum_LoginType.logWx);
            GetTables();
        }

        /// <summary>
        /// Handles three kinds of content under css: "xl" styles keyed by id in cssLst, and the
        /// children of the fonts and borders sections. Dictionary.Add throws on an id that is
        /// already present.
        /// </summary>
        private void MakeCssInfo(Dictionary<int, string> hFldsCss)
        {
            if (moCssRoot == null)
            {
                return;
            }
            cssXl cssxl;
            string id;
            int fldKey;
            string[] arrFlds;
            // The cast requires each child to be an element. The fonts and borders nodes pass
            // through this loop but are skipped by the name check.
            foreach (XmlElement xe in moCssRoot.ChildNodes)
            {

                if (xe.Name == "xl")
                {
                    cssxl = new cssXl();
                    // wrapText defaults to 0, and later the aw attribute sets it to 1 only for the
                    // exact value "1".
                    cssxl.wrapText = 0;
                    if (xe.HasAttribute("border"))
                        cssxl.border = xe.GetAttribute("border");
                    if (xe.HasAttribute("fontid"))
                        cssxl.fontid = xe.GetAttribute("fontid");
                    if (xe.HasAttribute("aw"))
                        cssxl.wrapText = xe.GetAttribute("aw") == "1" ? 1 : 0;
                    if (xe.HasAttribute("align"))
                        cssxl.align = xe.GetAttribute("align");
                    if (xe.HasAttribute("color"))
                        cssxl.color = xe.GetAttribute("color");
                    if (xe.HasAttribute("color_RGB"))
                        cssxl.color_RGB = xe.GetAttribute("color_RGB");
                    if (xe.HasAttribute("shrinkToFit"))
                        cssxl.shrinkToFit = xe.GetAttribute("shrinkToFit") == "1" ? 1 : 0;

                    
                    
                    id = xe.GetAttribute("id");
                    m_oXlBookData.cssLst.Add(id, cssxl);
                    if (xe.HasAttribute("flds"))
                    {
                        arrFlds = xe.GetAttribute("flds").Split(',');
                        foreach (string f in arrFlds)
                        {
                            // TryParse leaves fldKey at 0 for non-numeric text, and Add throws on
                            // a key already present, so each field id can be listed under only one
                            // style.
                            int.TryParse(f, out fldKey);
                            hFldsCss.Add(fldKey, id);
                        }
                    }
                }
            }
            //字体
            var cssfontsNode = (XmlElement)moCssRoot.SelectSingleNode("fonts");
            if (cssfontsNode != null)
            {
                cssfont csfont;
                foreach (XmlElement xe in cssfontsNode.ChildNodes)
                {
                    csfont = new cssfont();
                    if (xe.HasAttribute("name"))
                        csfont.name = xe.GetAttribute("name");
                    if (xe.HasAttribute("size"))
                        csfont.size = GetFontSize(xe.GetAttribute("size"));
                    if (xe.HasAttribute("color"))
                        csfont.color = xe.GetAttribute("color");
                    if (xe.HasAttribute("color_RGB"))
                        csfont.color_RGB = xe.GetAttribute("color_RGB");
                    if (xe.HasAttribute("style"))
                        csfont.style = xe.GetAttribute("style");
                    
                    
                    m_oXlBookData.cssFonts.Add(xe.GetAttribute("id"), csfont);
                }
            }
            //边框
            var cssbordersNode = (XmlElement)moCssRoot.SelectSingleNode("borders");
            if (cssbordersNode != null)
            {
                cssborder csbord;
                foreach (XmlElement xe in cssbordersNode.ChildNodes)
                {
                    csbord = new cssborder();
                    // TryParse writes straight into the struct or class field and leaves 0 when
                    // the text is not a number.
                    if (xe.HasAttribute("style"))
                        int.TryParse(xe.GetAttribute("style"), out csbord.style);
                    if (xe.HasAttribute("weight"))
                        int.TryParse(xe.GetAttribute("weight"), out csbord.weight);
                    if (xe.HasAttribute("color"))
                        csbord.color = xe.GetAttribute("color");
                    if (xe.HasAttribute("color_RGB"))
                        csbord.color_RGB = xe.GetAttribute("color_RGB");
                 
                    
                    m_oXlBookData.cssBorders.Add(xe.GetAttribute("id"), csbord);
                }
            }
        }

        /// <summary>
        /// Only values ending in "pt" are converted. For example, "12pt" parses 12, passes it
        /// through Pt2Px, rounds the result and appends "px". Unparseable numbers count as 0, and
        /// Math.Round rounds midpoints to even.
        /// </summary>
        private string GetFontSize(string fontSize)
        {
            if (!fontSize.EndsWith("pt"))
                return fontSize;
            var pixStr = fontSize.Substring(0, fontSize.Length - 2);
            double pix = 0;
            double.TryParse(pixStr, out pix);
            return Math.Round(Pt2Px(pix))+"px";
        }

        /// <summary>
        /// Reads the first Rt_FillProp row matching RtId and TId. Column 1 holds the rule text and
        /// column 4 the auto-id field list, counted in "*" select order. When no row matches, it
        /// returns "" and leaves the ref argument unchanged.
        /// </summary>
        private string case_FillPropFromLocal_(string rtId, int tId, ref string fldIdsHasAutoIdBeforeSave)
        {
            string strRules = "";
            cESParams oPars = new cESParams();
            oPars.SetText(0, "RtId", rtId);
            oPars.SetInt(1, "TId", tId);
            var rst = m_oLocalDba.SelectTable("Rt_FillProp", "*", oPars);
            using (rst)
            {
                if (!rst.eof)
                {
                    strRules = rst.get_fieldsText(1, null);
                    fldIdsHasAutoIdBeforeSave = rst.get_fieldsText(4, null);
                }
            }
            return strRules;
        }
    }
}
