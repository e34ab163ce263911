using System;
using System.Collections.Generic;
using System.Xml;
using ClESRule;
using CLDBCommon;

/// <summary>
/// Insert-detail rule: adds rows to the detail table DtNameDest of the template RtIdDest, one for
/// each source row that meets FilterCond and Matcher, with the fields set by SetManner.
/// </summary>
public class cRuleInsDetail : cRuleBase
{
    public string RtNameDest = "";     //目标表类型名称
    public string Matcher = "";        //源数据与目标数据的匹配条件

    private cURule_SetManner m_oSetManner = new cURule_SetManner();
    public cURule_SetManner SetManner
    {
        get { return m_oSetManner; }
    }

    public cRuleInsDetail() : base()
    {
        RuleType = Enum_RuleType.eRuleInsDetail;
    }

    private ESDBTable _DtDest()
    {
        if (DBTables.Count == 0)
            throw new ESProgException(
                string.Format("cRuleInsDetail.DtDest: no object for destinate table [{0}]", DtNameDest));
        return DBTables.ItemById(DtIdDest);
    }

    protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
    {
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
            return;

        base._ReplaceNameInContent(replaceDtName, replaceFldNames);
        SetManner.updateExpr(replaceDtName, replaceFldNames);
        if (!string.IsNullOrEmpty(Matcher))
            Matcher = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, Matcher);
        ChangDtNameWithNewOne_(ref DtNameDest, replaceDtName, false);

        MakeDesc();
    }

    protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        ESDBTableRepo oRepoDt = new ESDBTableRepo();
        oRepoDt.Connect(st, "", "");
        // The destination table and the tables related to it, so that the fills, FilterCond and
        // Matcher can name their fields.
        string arr = oRepoDt.GetRelaDtNames(RtIdDest, DtNameDest);
        Init(st, arr, "", replaceDtName, replaceFldNames);
        if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
            _ReplaceNameInContent(replaceDtName, replaceFldNames);
    }

    internal string GenSpec(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        try
        {
            _PreCompile(st, replaceDtName, replaceFldNames);
            XmlElement root = m_xmllUtil.CreateElement("specs");
            for (int useDb = 0; useDb <= 1; useDb++)
            {
                string sql, sqlResave;
                XmlElement nodeSpec = m_xmllUtil.CreateElement("spec");
                root.AppendChild(nodeSpec);
                nodeSpec.SetAttribute("usedb", useDb.ToString());
                _GenOneSpec(out sql, out sqlResave, useDb == 1);
                if (!string.IsNullOrEmpty(sql))
                    nodeSpec.SetAttribute("sql", sql);
                if (!string.IsNullOrEmpty(sqlResave))
                    nodeSpec.SetAttribute("sqlResave", sqlResave);
                getSpec_(ref nodeSpec, useDb == 1);
            }

            if (!string.IsNullOrEmpty(ExecCond))
            {
                XmlNode nodeCond = root.AppendChild(m_xmllUtil.CreateElement("cond"));
                nodeCond.InnerXml = GetExecCondSpec_(st, replaceDtName, replaceFldNames);
            }
            return root.OuterXml;
        }
        catch (Exception e)
        {
            SetErr("Error in cRuleInsDetail.GetSpec_: " + e.Message, CESEnum_ErrType.Customed, "");
            return "";
        }
    }

    private void _GenOneSpec(out string sql, out string sqlResave, bool bFormDataMode)
    {
        Dictionary<string, string> hashDest = new Dictionary<string, string>();
        Dictionary<string, string> hFrom = new Dictionary<string, string>();
        List<string> condList = new List<string>();
        List<string> condInHaving = new List<string>();
        List<string> grpList = new List<string>();
        sqlResave = "";

        // Cleared per pass, because GenSpec builds the usedb 0 and usedb 1 statements in turn.
        ClearAllExpr_();
        m_oExp.FormDataIn = bFormDataMode ? 1 : 0;

        ESDBTable dtDest = _DtDest();
        string dtDestId = _AddSquareBrackets(dtDest.Name);
        string oneVal = "";
        foreach (CESType_URuleFill setM in SetManner)
        {
            _ParseExpression(ref m_oAllExpr, setM.Expr, (ESRuleDataType)setM.BaseType, ref oneVal, "select");
            setM.FinalSql = oneVal;
            setM.RealFldName = dtDest.Fields.Item(setM.FldName).RealName;
            hashDest.Add(setM.RealFldName, oneVal);
        }
        _AddCond(FilterCond, condList, condInHaving);

        // The new rows belong to the case of RtIdDest that Matcher picks through its table; without
        // a Matcher, to the case of the source rows.
        string caseTab = "";
        if (!string.IsNullOrEmpty(Matcher))
        {
            caseTab = _AddCond(Matcher, condList, condInHaving);
            if (string.IsNullOrEmpty(caseTab))
                throw new ESUserInputException(string.Format("The matching condition of rule {0} names no table of the destination.", RuleName));
            condList.Add(string.Format("{0}.{1}='{2}'", caseTab, _sysFldName(CESEnum_SysFld.sysRtId), RtIdDest));
        }

        getSql_procSysVar_case(ref hFrom, ref condList);
        getSql_getFrom(ref hFrom, true);
        // The destination table is written, not read.
        if (hFrom.ContainsKey(dtDestId))
            hFrom.Remove(dtDestId);
        getSql_getJoinRcId(ref condList, hFrom);
        bool bHasGrp = false;
        getSql_getGroupBy(ref bHasGrp, ref grpList, null, bFormDataMode);
        if (bFormDataMode)
            getSql_formVarInDB(ref hFrom, ref condList);
        if (caseTab == "")
        {
            foreach (string key in hFrom.Keys)
            {
                caseTab = key;
                break;
            }
            if (caseTab == "")
                throw new ESUserInputException(string.Format("Rule {0} reads no table to take the case of the new rows from.", RuleName));
        }
        string caseRcId = caseTab + "." + _sysFldName(CESEnum_SysFld.sysRcId);
        hashDest.Add(_sysFldName(CESEnum_SysFld.sysRtId), "'" + RtIdDest + "'");
        hashDest.Add(_sysFldName(CESEnum_SysFld.sysRcId), caseRcId);
        if (bHasGrp && !grpList.Contains(caseRcId))
            grpList.Add(caseRcId);

        sql = "select " + Set2String_(hashDest, ",", true, " as ", false);
        if (hFrom.Count > 0)
            sql += " from " + Set2String_(hFrom, ",", true, " as ", false);
        if (condList.Count > 0)
            sql += " where " + Set2String_(condList, " and ");
        if (bHasGrp)
        {
            if (grpList.Count > 0)
                sql += " group by " + Set2String_(grpList, ",");
            if (condInHaving.Count > 0)
                sql += " having " + Set2String_(condInHaving, " and ");
        }
        if (ReSave)
            sqlResave = string.Format("select distinct {0} from {1}", _sysFldName(CESEnum_SysFld.sysRcId), "(" + sql + ") a");
        sql = string.Format("insert into {0}({1}) {2}", dtDest.RefName(true), HashKey2String(hashDest, ","), sql);
    }

    /// <summary>
    /// Adds the condition cond to condList (its group-function part to condInHaving) and returns
    /// the first table it names, bracketed as in the SQL.
    /// </summary>
    private string _AddCond(string cond, List<string> condList, List<string> condInHaving)
    {
        if (string.IsNullOrEmpty(cond))
            return "";
        string rule = "";
        string having = "";
        bool hasGroupFunc = false;
        XmlElement node = null;
        _ParseExpression(ref m_oAllExpr, cond, ESRuleDataType.esBoolExpr, ref rule, ref having, ref hasGroupFunc, ref node, "where");
        if (!string.IsNullOrEmpty(rule))
            condList.Add("(" + rule + ")");
        if (!string.IsNullOrEmpty(having))
            condInHaving.Add("(" + having + ")");
        XmlElement fld = node == null ? null : (XmlElement)node.SelectSingleNode("descendant-or-self::*[@primary]");
        if (fld == null)
            return "";
        string primary = fld.GetAttribute("primary");
        return _AddSquareBrackets(primary.Substring(0, primary.LastIndexOf('.')));
    }

    public void MakeDesc()
    {
        string sCRLF = Environment.NewLine;
        string desc = _makeDesc_uruleTrigger();
        desc = desc + RtNameDest + "." + DtNameDest;
        string sDesc2 = _makeDesc_where();
        if (!string.IsNullOrEmpty(sDesc2))
            desc = desc + sCRLF + sDesc2;
        desc = desc + sCRLF + GetErrMsg(35806) + sCRLF + SetManner.Desc;
        string sDesc3 = _makeDesc_ExecCond(ExecCond, ref desc);

        XmlElement nodeRuleDesc = m_xmllUtil.CreateElement("desc");
        nodeRuleDesc.SetAttribute("txt", desc);
        if (!string.IsNullOrEmpty(RtNameDest))
            _makeDesc_newRGBNode(ref nodeRuleDesc, RtNameDest, 255, 0, 0);
        if (!string.IsNullOrEmpty(DtNameDest))
            _makeDesc_newRGBNode(ref nodeRuleDesc, DtNameDest, 255, 0, 0);
        if (!string.IsNullOrEmpty(sDesc2))
            _makeDesc_newRGBNode(ref nodeRuleDesc, sDesc2, 0, 128, 0);
        if (!string.IsNullOrEmpty(sDesc3))
            _makeDesc_newRGBNode(ref nodeRuleDesc, sDesc3, 0, 128, 0);
        RuleDesc = nodeRuleDesc.OuterXml;
    }

    internal XmlElement toXmlNode(XmlDocument doc)
    {
        XmlElement node = doc.CreateElement("Rule");
        node.SetAttribute("RuleName", RuleName);
        node.SetAttribute("RuleType", ((int)RuleType).ToString());
        node.SetAttribute("FilterCond", FilterCond);
        node.SetAttribute("ExecCond", ExecCond);
        node.SetAttribute("Op", Op);
        node.SetAttribute("AppOrder", AppOrder.ToString());
        node.SetAttribute("DBType", ((int)DbType).ToString());
        node.SetAttribute("AppHide", AppHide ? "1" : "0");
        node.SetAttribute("AppMenu", AppMenu ? "1" : "0");
        node.SetAttribute("AppVBA", AppVBA ? "1" : "0");
        node.SetAttribute("UseIsNull", UseIsNull ? "1" : "0");
        node.SetAttribute("UpdTmpCase", UpdTmpCase ? "1" : "0");
        node.SetAttribute("UpdWfHisData", UpdWfHisData ? "1" : "0");
        node.SetAttribute("RuleRemark", RuleRemark);
        node.SetAttribute("DistinctFromSelf", DistinctFromSelf ? "1" : "0");
        node.SetAttribute("NotTriggerWi", NotTriggerWi ? "1" : "0");
        node.SetAttribute("ReSave", ReSave ? "1" : "0");
        node.SetAttribute("RtNameDest", RtNameDest);
        node.SetAttribute("DtNameDest", DtNameDest);
        node.SetAttribute("Matcher", Matcher);
        node.AppendChild(SetManner.SaveAsConfigNode(doc));
        return node;
    }
}

public class cRuleInsDetails : BOList<cRuleInsDetail>
{
    public cRuleInsDetails() : base() { }
}
