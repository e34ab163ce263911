/*
 * Builds and describes a rule that fills a destination table with new rows, and turns it into XML
 * specs that carry generated SQL. `_specFactory` first runs `_PreCompile`, which initialises from
 * the destination table and optionally renames tables or fields. It then calls
 * `_create_select_sql` twice, once with form data read from the database and once without. Each
 * pass collects the fill-manner expressions as select columns, turns `FilterCond` into
 * where/having parts, and may join `ES_User` to resolve a filler name into a user id. `MakeDesc`
 * builds the coloured description, and `_ExportInXmlStruct` writes the rule's settings back out as
 * XML.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Xml;
using ClESRule;

public class cRuleNewCase : cRuleBase
{
    /// <summary>
    /// Parameter name placed in each spec when the filler comes from a preset value, so the caller
    /// can supply the current user's id.
    /// </summary>
    private const string cstUserId = "{userid}";
    /// <summary>
    /// Column alias for the filler-name expression, and the FldName stored in the filler field
    /// definition.
    /// </summary>
    private const string cstDestFldName = "_fillername";
    /// <summary>
    /// Column alias for the `ES_User.UserId` column that `_add_fillername_field_sql` adds alongside
    /// the filler name.
    /// </summary>
    private const string cstDestFldNameIfRtf = "_fillerid";
    public int FillerType = (int)Enum_FillerType.es_FillByPreValue;
    public int FillerRtfId = 0;
    /// <summary>
    /// Cached on first use by `_initFillerRtfDef` and not rebuilt afterwards, even if `FillerRtfId`
    /// later changes.
    /// </summary>
    private CESType_URuleFillRt m_fillerRtfDef = null;
    public bool IfQuickOpen;
    public bool AutoCommit;

    public ESRuleNewC_FillManner FillManner
    {
        get { return m_fillManner; }
    }
    /// <summary>
    /// Created in the initialiser and exposed without a setter, so `FillManner` callers always get
    /// the same instance.
    /// </summary>
    private ESRuleNewC_FillManner m_fillManner = new ESRuleNewC_FillManner();
    public string RtNameDest = "";

    public bool IsDistinct = false;
    internal string m_DTName = "";
    internal string m_rtfName = "";
    public cRuleNewCase()
    {
        RuleType = Enum_RuleType.eRuleNewCase;
    }
    protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        // Initialisation must come before the filler definition lookup, which scans `RtTables` for
        // the field matching `FillerRtfId`.
        Init(st, "", RtIdDest, replaceDtName, replaceFldNames);
        _initFillerRtfDef();
        if (!String.IsNullOrEmpty(replaceDtName) || !String.IsNullOrEmpty(replaceFldNames))
        {
            _ReplaceNameInContent(replaceDtName, replaceFldNames);
        }

    }
    protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
    {
        // With neither a table name nor field names to replace, nothing is rewritten and the
        // description is not rebuilt.
        if (String.IsNullOrEmpty(replaceDtName) && String.IsNullOrEmpty(replaceFldNames))
        {
            return;
        }
        base._ReplaceNameInContent(replaceDtName, replaceFldNames);
        FillManner._replaceNameInfo(replaceDtName, replaceFldNames);

        if (FillerRtfId != 0)
        {
            // Ensures the filler definition exists before its expression is renamed; because it is
            // cached, repeated calls keep rewriting the same definition.
            _initFillerRtfDef();
            if (m_fillerRtfDef != null)
            {
                m_fillerRtfDef.Expr = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, m_fillerRtfDef.Expr);
            }
        }
        MakeDesc();
    }
    /// <summary>
    /// Returns a `specs` element holding two `spec` children, usedb="0" then usedb="1", plus an
    /// optional `cond` element. On any exception it records the error through `SetErr` and returns
    /// an empty string, including when two fill manners share a destination id and the alias
    /// dictionary rejects the duplicate key.
    /// </summary>
    internal string _specFactory(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        try
        {
            _PreCompile(st, replaceDtName, replaceFldNames);
            XmlElement specs_e = m_xmllUtil.CreateElement("specs");

            string sql = "";
            XmlElement spec_e_;
            spec_e_ = m_xmllUtil.CreateElement("spec");
            specs_e.AppendChild(spec_e_);
            spec_e_.SetAttribute("usedb", "0");
            // The first spec builds its SQL with `formDataIn` false, and the second spec repeats
            // the same steps with true, which also adds the `getSql_formVarInDB` conditions.
            _create_select_sql(ref sql, false);
            if (!String.IsNullOrEmpty(sql))
            {
                spec_e_.SetAttribute("sql", sql);
            }
            getSpec_(ref spec_e_, false);
            // Only preset-value fillers need the user-id parameter; a `params` node is created if
            // `getSpec_` did not already add one.
            if (FillerType == (int)Enum_FillerType.es_FillByPreValue)
            {
                XmlElement params_e = (XmlElement)spec_e_.SelectSingleNode("params");
                if (params_e == null)
                {
                    params_e = m_xmllUtil.CreateElement("params");
                    spec_e_.AppendChild(params_e);
                }
                _getSpec_newParam(ref params_e, Enum_ParamType.esParamUserId, Enum_ExpDataType.esDTypeNum, cstUserId);
            }
            spec_e_ = m_xmllUtil.CreateElement("spec");
            specs_e.AppendChild(spec_e_);
            spec_e_.SetAttribute("usedb", "1");
            _create_select_sql(ref sql, true);
            if (!String.IsNullOrEmpty(sql))
            {
                spec_e_.SetAttribute("sql", sql);
            }
            getSpec_(ref spec_e_, true);
            if (FillerType == (int)Enum_FillerType.es_FillByPreValue)
            {
                XmlElement params_e = (XmlElement)spec_e_.SelectSingleNode("params");
                if (params_e == null)
                {
                    params_e = m_xmllUtil.CreateElement("params");
                    spec_e_.AppendChild(params_e);
                }
                _getSpec_newParam(ref params_e, Enum_ParamType.esParamUserId, Enum_ExpDataType.esDTypeNum, cstUserId);
            }
            if (!String.IsNullOrEmpty(ExecCond))
            {
                XmlNode cond_e = specs_e.AppendChild(m_xmllUtil.CreateElement("cond"));
                cond_e.InnerXml = GetExecCondSpec_(st, replaceDtName, replaceFldNames);
            }
            return specs_e.OuterXml;
        }
        catch (Exception e)
        {
            SetErr("Error in cRuleNewCase.GetSpec_: " + e.Message, CESEnum_ErrType.Customed, "");
            return "";
        }
    }
    /// <summary>
    /// Assembles "select [distinct] cols from tables where c1 and c2 group by g having h". For
    /// example, fill manners for destination fields 12 and 15 with an RTF filler give the columns
    /// F12, F15, _fillername and _fillerid, with `ES_User` in the from list and
    /// ES_User.UserName=&lt;filler sql&gt; among the where conditions. Clauses whose lists are
    /// empty are left out entirely.
    /// </summary>
    private void _create_select_sql(ref string sql_, bool formDataIn = false)
    {
        Dictionary<string, string> fldmap1fact_ = new Dictionary<string, string>();
        Dictionary<string, string> tablemap = new Dictionary<string, string>();
       List<string> cond_ = new List<string>();
        List<string> having_ = new List<string>();
        List<string> groupby_ = new List<string>();

        // The expression parser reads this flag, so it is set before any expression in this pass
        // is parsed.
        m_oExp.FormDataIn = formDataIn ? 1 : 0;
        // Clears the expression XML collected in the previous pass, so each spec only carries its
        // own `fld` items.
        ClearAllExpr_();
        _collect_fields_to_sql(ref fldmap1fact_);
        _collect_filters_to_cond_having(ref cond_, ref having_);
        getSql_procSysVar_case(ref tablemap, ref cond_, null);
        getSql_getFrom(ref tablemap, true, null);
        getSql_getJoinRcId(ref cond_, tablemap);
        if (formDataIn)
        {
            getSql_formVarInDB(ref tablemap, ref cond_, null);
        }
        bool bAggregate = false;
        getSql_getGroupBy(ref bAggregate, ref groupby_);
        // The group-by list is passed in the slot named `having_`, so when aggregates are present
        // the user id column is added to group by.
        _add_fillername_field_sql(ref fldmap1fact_, ref tablemap, ref cond_, bAggregate, ref groupby_);

        string sql = "select ";
        if (IsDistinct) { sql += "distinct "; }
        sql += Set2String_(fldmap1fact_, ",", true, " as ", false);

        if (tablemap.Count > 0)
        {
            sql += " from " + Set2String_(tablemap, ",", true, " as ", false);
        }
        if (cond_.Count > 0)
        {
            sql += " where " + Set2String_(cond_, " and ");
        }
        if (groupby_.Count > 0)
        {
            sql += " group by " + Set2String_(groupby_, ",");
        }
        if (having_.Count > 0)
        {
            sql += " having " + Set2String_(having_, ",");
        }
        sql_ = sql;
    }

    /// <summary>
    /// Finds the filler field by id across every `RtTables` field and stores a definition whose
    /// expression names that table and field. It throws `ESUserInputException` when no field
    /// carries the id, which `_specFactory` turns into a recorded error.
    /// </summary>
    private void _initFillerRtfDef()
    {
        if (FillerRtfId == 0)
        {
            return;
        }
        if (m_fillerRtfDef != null)
        {
            return;
        }

        CESType_URuleFillRt fillerRtf = null;
        bool bOk = false;
        foreach (ESRtTable rt in RtTables)
        {
            foreach (ESRtField rtf in rt.Fields)
            {
                if (rtf.Id == FillerRtfId)
                {
                    fillerRtf = new CESType_URuleFillRt();
                    fillerRtf.RtfIdDest = rtf.Id;
                    fillerRtf.BaseType = rtf.BaseType;
                    fillerRtf.FldName = cstDestFldName;
                    fillerRtf.Expr = string.Format("{0}.{1}.{2}", GetErrMsg(6319), rt.Name, rtf.Name);
                    bOk = true;
                    // The inner break ends the field loop, and the flag check below ends the table
                    // loop, so the first match wins.
                    break;
                }
            }
            if (bOk) { break; }
        }
        if (!bOk)
        {
            throw new ESUserInputException(string.Format("Can not find definition of field [{0}] which stands for the name of filler.", FillerRtfId));
        }
        m_fillerRtfDef = fillerRtf;

    }
    /// <summary>
    /// Emits one column per fill manner, aliased "F" plus its destination field id. When the filler
    /// is an RTF field, one extra iteration appends the filler definition under the `_fillername`
    /// alias. Each column is also recorded as a `fld` XML item under "select" with its parsed SQL.
    /// </summary>
    private void _collect_fields_to_sql(ref Dictionary<string, string> fldmap1fact_)
    {
        int fldcount_ = FillManner.Count;
        // `m_fillerRtfDef` is only read in this case; a missing definition would already have
        // thrown during `_PreCompile`.
        bool bAddFillerName = FillerType == (int)Enum_FillerType.es_FillByRtf && FillerRtfId != 0;
        if (bAddFillerName)
        {
            fldcount_++;
        }
        
        XmlElement item_e_ = null;
        string isql_ = "";
        bool bAggregate = false;
        XmlElement fldmap_param_e_ = null;
        CESType_URuleFillRt fillmanner_ = null;
        string fldalias_ = ""; // F1,F2,F3... _fillername
        for (int i = 0; i < fldcount_; i++)
        {
            if (bAddFillerName && i == fldcount_ - 1)
            {
                fillmanner_ = m_fillerRtfDef;
                fldalias_ = cstDestFldName;
            }
            else
            {
                fillmanner_ = FillManner.Item(i);
                fldalias_ = "F" + fillmanner_.RtfIdDest.ToString();
            }

            _ParseExpression(ref m_oAllExpr, fillmanner_.Expr, (ClESRule.ESRuleDataType)fillmanner_.BaseType, ref isql_, ref bAggregate, ref fldmap_param_e_);
            item_e_ = m_xmllUtil.CreateElement("fld");
            item_e_.SetAttribute("baseType", ((int)fillmanner_.BaseType).ToString());
            item_e_.SetAttribute("expr", fillmanner_.Expr);
            item_e_.SetAttribute("fldIdDest", fillmanner_.RtfIdDest.ToString());
            item_e_.SetAttribute("fldName", fillmanner_.FldName);
            item_e_.SetAttribute("finalSql", isql_);
            item_e_.AppendChild(fldmap_param_e_);
            Add2AllExpr_(item_e_, "select");
            fldmap1fact_.Add(fldalias_, isql_);
        }
    }
    private void _collect_filters_to_cond_having(ref List<string> cond_, ref List<string> having_)
    {
        string exp_ = FilterCond;
        if (String.IsNullOrEmpty(exp_))
        {
            return;
        }
        string isql_ = "";
        string ihaving_ = "";
        // The parser splits the boolean filter into a where part and a having part, and either
        // part may be empty.
        _ParseExpression(ref m_oAllExpr, exp_, (ClESRule.ESRuleDataType)Enum_ExpDataType.esDTypeBoolean, ref isql_, ref ihaving_, "where");
        if (!String.IsNullOrEmpty(isql_))
        {
            cond_.Add(isql_);
        }

        if (!String.IsNullOrEmpty(ihaving_))
        {
            having_.Add(ihaving_);
        }
    }
    /// <summary>
    /// Acts only when the `_fillername` column exists. It joins `ES_User` by matching `UserName` to
    /// the filler expression's SQL and selects the matching `UserId`. Because `Dictionary.Add` is
    /// used, this must run at most once per fresh map.
    /// </summary>
    private void _add_fillername_field_sql(ref Dictionary<string, string> fldmap1fact_, ref Dictionary<string, string> tablemap_, ref List<string> cond_, bool bHaveAggregate_, ref List<string> having_)
    {
        if (!fldmap1fact_.ContainsKey(cstDestFldName))
        {
            return;
        }
        tablemap_.Add("ES_User", "ES_User");
        fldmap1fact_.Add(cstDestFldNameIfRtf, "ES_User.UserId");
        cond_.Add(string.Format("ES_User.UserName={0}", fldmap1fact_[cstDestFldName]));
        if (bHaveAggregate_)
        {
            having_.Add("ES_User.UserId");
        }
    }
    /// <summary>
    /// Builds the description text, then adds coloured segments: the destination table name in red,
    /// the where part and exec condition in green, and the fill manner in blue. Empty where and
    /// exec-condition parts are skipped.
    /// </summary>
    public void MakeDesc()
    {
        string sDesc, sWhere, sFillmanner, sExecCon;
        sDesc = _makeDesc_uruleTrigger();
        sWhere = _makeDesc_where();
        _makeDesc_getDataFromWhere(ref sDesc, sWhere);
        string sRt = "<" + RtNameDest + ">";
        sDesc += cRuleBase.cstRtn + GetErrMsg(35817) + sRt + ": ";
        sFillmanner = _makeDesc_fillManner(FillManner.Desc, ref sDesc);
        sExecCon = _makeDesc_ExecCond(ExecCond, ref sDesc);

        XmlElement desc_e = m_xmllUtil.CreateElement("desc");
        desc_e.SetAttribute("txt", sDesc);
        _makeDesc_newRGBNode(ref desc_e, sRt, 255, 0, 0);
        if (!String.IsNullOrEmpty(sWhere))
        {
            _makeDesc_newRGBNode(ref desc_e, sWhere, 0, 128, 0);
        }
        _makeDesc_newRGBNode(ref desc_e, sFillmanner, 0, 0, 255);
        if (!String.IsNullOrEmpty(sExecCon))
        {
            _makeDesc_newRGBNode(ref desc_e, sExecCon, 0, 128, 0);
        }

        RuleDesc = desc_e.OuterXml;

    }

    /// <summary>
    /// Booleans are written as "1" or "0", enums as their integer values, and the fill manners are
    /// nested as a child element.
    /// </summary>
    internal XmlElement _ExportInXmlStruct(XmlDocument doc)
    {
        XmlElement specs_e = doc.CreateElement("Rule");
        specs_e.SetAttribute("RuleName", RuleName);
        specs_e.SetAttribute("RuleType", ((int)RuleType).ToString());
        specs_e.SetAttribute("FilterCond", FilterCond);
        specs_e.SetAttribute("Op", Op);
        specs_e.SetAttribute("AppOrder", AppOrder.ToString());
        specs_e.SetAttribute("DBType", ((int)DbType).ToString());
        specs_e.SetAttribute("RtNameDest", RtNameDest);
        specs_e.SetAttribute("FillerType", FillerType.ToString());
        specs_e.SetAttribute("IfQuickOpen", IfQuickOpen ? "1" : "0");
        specs_e.SetAttribute("AutoCommit", AutoCommit ? "1" : "0");
        specs_e.SetAttribute("rtfName", m_rtfName);
        specs_e.SetAttribute("DTName", m_DTName);
        specs_e.SetAttribute("UseIsNull", UseIsNull ? "1" : "0");
        specs_e.SetAttribute("DistinctFromSelf", DistinctFromSelf ? "1" : "0");
        specs_e.SetAttribute("IsDistinct", IsDistinct ? "1" : "0");
        specs_e.SetAttribute("AppHide", AppHide ? "1" : "0");
        specs_e.SetAttribute("AppMenu", AppMenu ? "1" : "0");
        specs_e.SetAttribute("AppVBA", AppVBA ? "1" : "0");
        specs_e.SetAttribute("RuleRemark", RuleRemark);
        specs_e.SetAttribute("ReSave", ReSave ? "1" : "0");
        specs_e.SetAttribute("ExecCond", ExecCond);
        specs_e.AppendChild(FillManner._exportInXmlStruct(doc));
        return specs_e;
    }
}


    /// <summary>
    /// Typed list of new-case rules, with no behaviour beyond `BOList`.
    /// </summary>
    public class cRuleNewCases : BOList<cRuleNewCase>
    {
    public cRuleNewCases()  {    }
}
