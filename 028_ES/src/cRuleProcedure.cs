/*
 * Builds the XML execution spec for a rule that runs a database stored procedure or function and
 * optionally fills its output into a runtime table. GetSpec_ first calls _PreCompile, which
 * resolves the destination table and applies any renaming. It then builds up to four SQL sections
 * in this order: a parameter-value select, a temp-table creation, an exec statement and the main
 * select. Each section becomes a child element and is followed by ClearAllExpr_. The helpers share
 * the m_xmllUtil document, the m_oExp expression engine and a from-dictionary keyed by
 * SqlObjectInfo.Alias. MakeDesc, GetInfo, _GetRuleXml and _getProcedureParamValues use the same
 * fill and parameter sets for the rule's description, UI field lists, persistence and runtime
 * parameter literals.
 */
using System;
using System.Data;
using System.Xml;
using System.Collections.Generic;
using ESBasic;
using ClESNfs;
using CLDBCommon;
using ClESRule;
using System.Web;

/// <summary>
/// Rule that calls a SQL object (procedure, scalar function or table function) described by
/// SqlObjectInfo, with parameters from ParamSet and output mapping from FillManner. RuleType
/// decides the shape: eRuleProcedureExec only produces the call, and every other type produces a
/// select whose rows fill DtNameDest.
/// </summary>
public class cRuleProcedure : cRuleBase {

    /// <summary>
    /// Repeat interval count, written as the hInterval attribute and read together with
    /// IntervalUnit.
    /// </summary>
    public int HInterval = 0;
    /// <summary>
    /// Written to the rule XML as its integer enum value.
    /// </summary>
    public CESEnum_RuleQryStopCondJudgeAt StopCondJudgeAt;
    /// <summary>
    /// Id of the destination runtime table; _PreCompile takes it from DtNameDest. It feeds
    /// DestTabLocalName and the temp-table alias used for match-with joins.
    /// </summary>
    public int RttIdDest = 0;
    /// <summary>
    /// Read only for PostgreSQL: with MySql compatibility the staging table is created with a plain
    /// "create table" instead of a temporary table.
    /// </summary>
    public CesEnum_DBCompatibilityMode DBCompatibilityMode;

    /// <summary>
    /// Start and stop condition specs are stored only through the internal setters of StartCondSpec
    /// and StopCondSpec.
    /// </summary>
    private string m_sStartCondSpec;
    private string m_sStopCondSpec;

    /// <summary>
    /// Holds the object's Name, Type (P, FN, IF, TF), Alias and RecordsetCols. Alias is the key
    /// under which the object's source appears in every from-dictionary built here.
    /// </summary>
    public SqlObjectInfo SqlObjectInfo = new SqlObjectInfo();
    /// <summary>
    /// Parameter definitions; when non-empty, GetSpec_ emits a specParam section and the generated
    /// SQL passes cst_SysVar_Pro_Func_Params as arguments.
    /// </summary>
    public ESRuleProcedure_ParamSet ParamSet = new ESRuleProcedure_ParamSet();

    /// <summary>
    /// Source table list passed to Init and rewritten by ChangDtNameWithNewOne_ during renaming.
    /// </summary>
    public string Dts = "";
    /// <summary>
    /// XML whose child elements carry left and right expression attributes; renaming rewrites both
    /// sides.
    /// </summary>
    public string JoinCond = "";
    /// <summary>
    /// Fill items map procedure output columns (Expr) to destination fields (RtfIdDest). MatchWith
    /// items act as join keys instead of values.
    /// </summary>
    private ESRuleQry_FillSet m_oFillManner = new ESRuleQry_FillSet();
    public CESEnum_TimeUnit IntervalUnit = CESEnum_TimeUnit.tuMinute;
    public string StartCondText = "";
    public string StopCondText = "";
    public string DtNameDest = "";
    /// <summary>
    /// Overwritten in _PreCompile from the destination table, so the value set here matters only
    /// when DtNameDest is empty.
    /// </summary>
    public CESEnum_TabStyle DestTabStyle = CESEnum_TabStyle.simple;
    /// <summary>
    /// The parameterless constructor defaults to the query form of the rule.
    /// </summary>
    public cRuleProcedure() {
        RuleType = Enum_RuleType.eRuleProcedureQry;
    }
    /// <summary>
    /// Lets callers pick eRuleProcedureExec, which turns _getProcedureSelectAndExecSql into a plain
    /// call.
    /// </summary>
    public cRuleProcedure(Enum_RuleType ruleType) {
        RuleType = ruleType;
    }

    public ESRuleQry_FillSet FillManner {
        get {
            return m_oFillManner;
        }
    }

    public string StartCondSpec {
        get {
            return m_sStartCondSpec;
        }
        internal set {
            m_sStartCondSpec = value;
        }
    }
    public string StopCondSpec {
        get {
            return m_sStopCondSpec;
        }
        internal set {
            m_sStopCondSpec = value;
        }
    }

    /// <summary>
    /// Local name of the destination table: "T" plus RttIdDest, with the first head-mark index
    /// added for cross tables. Example: id 5, cross style, index 2 gives "T5_2"; simple style gives
    /// "T5".
    /// </summary>
    public string DestTabLocalName {
        get {
            string s = "T" + RttIdDest.ToString();
            if (DestTabStyle == CESEnum_TabStyle.cross) {
                s += "_" + m_oFillManner.GetFirstHeadMarkIndex().ToString();
            }
            return s;
        }
    }

    /// <summary>
    /// The fill operation comes from the first item that is not MatchWith, and SetFormula is
    /// reported as SetVal. With items [MatchWith, SetFormula, Add] the result is SetVal. With no
    /// items, or only MatchWith items, the default SetVal is returned.
    /// </summary>
    public Enum_RuleFillOp FillOp {
        get {
            Enum_RuleFillOp op = Enum_RuleFillOp.esFillOpSetVal;
            foreach (ESRuleQry_FillItem item in m_oFillManner) {
                if (item.Op != Enum_RuleFillOp.esFillOpMatchWith) {
                    op = item.Op == Enum_RuleFillOp.esFillOpSetFormula ? Enum_RuleFillOp.esFillOpSetVal : item.Op;
                    break;
                }
            }
            return op;
        }
    }

    /// <summary>
    /// Init must run first so that RtTables is loaded before the destination lookup. A non-empty
    /// DtNameDest that is not found raises ESUserInputException. An empty name leaves RttIdDest and
    /// DestTabStyle as they were.
    /// </summary>
    protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "") {
        Init(st, Dts, "", replaceDtName, replaceFldNames);

        if (!string.IsNullOrEmpty(DtNameDest)) {
            ESRtTable oTab = RtTables.Item(DtNameDest);
            if (oTab == null) {
                throw new ESUserInputException(string.Format("The filling-into table [{0}] does not exist.", DtNameDest));
            }
            DestTabStyle = oTab.Style;
            RttIdDest = oTab.Id;
        }

        // Renaming runs only when a replacement name is supplied, after the destination id has
        // been read under the current names.
        if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames)) {
            _ReplaceNameInContent(replaceDtName, replaceFldNames);
        }
    }

    /// <summary>
    /// Rewrites table and field names everywhere the rule stores expressions: fill items, parameter
    /// input expressions, start and stop conditions, both sides of each join condition, and Dts.
    /// MakeDesc runs last so the description shows the new names.
    /// </summary>
    protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "") {
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames)) {
            return;
        }
        base._ReplaceNameInContent(replaceDtName, replaceFldNames);

        FillManner.ReplaceNameInExpr(replaceDtName, replaceFldNames);
        ParamSet.ModifyInputExprForParaRef(replaceDtName, replaceFldNames);

        if (!string.IsNullOrEmpty(StartCondText)) {
            StartCondText = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, StartCondText);
        }

        if (!string.IsNullOrEmpty(StopCondText)) {
            StopCondText = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, StopCondText);
        }

        if (!string.IsNullOrEmpty(JoinCond)) {
            // LoadXml replaces the shared document's content; the rewritten join is read back from
            // rootElement.OuterXml.
            m_xmllUtil.LoadXml(JoinCond);
            XmlElement rootElement = m_xmllUtil.DocumentElement;
            string exp = "";
            string newExp = "";
            foreach (XmlElement cond in rootElement.ChildNodes) {
                exp = cond.GetAttribute("left");
                newExp = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, exp);
                // An attribute is rewritten only when renaming changed its text.
                if (newExp != exp) {
                    cond.SetAttribute("left", newExp);
                }

                exp = cond.GetAttribute("right");
                newExp = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, exp);
                if (newExp != exp) {
                    cond.SetAttribute("right", newExp);
                }
            }
            JoinCond = rootElement.OuterXml;
        }

        ChangDtNameWithNewOne_(ref Dts, replaceDtName, false);

        MakeDesc();
    }

    /// <summary>
    /// Returns a &lt;specs&gt; element in this child order: specParam (if there are parameters),
    /// specTmpTabSql, specExecSql, the main select spec, then cond. Any exception is caught,
    /// recorded via SetErr, and "" is returned, so callers must treat an empty string as failure.
    /// </summary>
    public string GetSpec_(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "", bool onlyIncludeUsedDBTab = false) {
        try {
            // Created lazily as a "root" element; Add2AllExpr_ collects parsed expressions under
            // it while each section's SQL is built.
            if (m_oAllExpr == null) {
                m_oAllExpr = m_xmllUtil.CreateElement("root");
            }

            // Runs before any SQL is built so that names, RttIdDest and DestTabStyle are final.
            _PreCompile(st, replaceDtName, replaceFldNames);

            XmlElement root = m_xmllUtil.CreateElement("specs");

            string paramSql = "";
            XmlElement specParamNode = null;
            if (ParamSet.Count > 0) {
                specParamNode = m_xmllUtil.CreateElement("specParam");
                root.AppendChild(specParamNode);

                // Must run before getSpec_ on this node, because _getProcedureParamSql_select
                // registers each parameter expression through Add2AllExpr_.
                _getProcedureParamSql(ref paramSql);
                if (!string.IsNullOrEmpty(paramSql)) {
                    specParamNode.SetAttribute("sql", paramSql);
                }

                getSpec_(ref specParamNode, false, null, Enum_esExpUseFor.esExpUseForUnknow, false);

                // Clearing after each section keeps the expressions gathered for one section out
                // of the next.
                ClearAllExpr_();
            }

            string selectSql = "";
            string tmpDbTabSql = "";
            string execSql = "";
            // tmpDbTabSql is set only for procedures on non-SQL Server systems. execSql is set
            // only for procedures that have fill items.
            _getProcedureSelectAndExecSql(ref selectSql, ref tmpDbTabSql, ref execSql);
            if (!string.IsNullOrEmpty(tmpDbTabSql)) {
                specParamNode = m_xmllUtil.CreateElement("specTmpTabSql");
                root.AppendChild(specParamNode);
                specParamNode.SetAttribute("sql", tmpDbTabSql);
                getSpec_(ref specParamNode, false, null, Enum_esExpUseFor.esExpUseForUnknow, false);
                ClearAllExpr_();
            }
            if (!string.IsNullOrEmpty(execSql)) {
                specParamNode = m_xmllUtil.CreateElement("specExecSql");
                root.AppendChild(specParamNode);
                specParamNode.SetAttribute("sql", execSql);
                // Only the exec section and the main select pass the has-parameters flag to
                // getSpec_.
                getSpec_(ref specParamNode, false, null, Enum_esExpUseFor.esExpUseForUnknow, ParamSet.Count > 0);
                ClearAllExpr_();
            }

            XmlElement specNode = getSpec_(selectSql, false, 0, null, ParamSet.Count > 0);

            // With match-with fills, the destination table's rn, optional cn and key fields are
            // added to the spec. Each key field id is appended to Rela.RelaRtfs.
            if (FillManner.HasMatchOp) {
                _getProcedureTmpDbTabSqlSpecNode(ref specNode);
                foreach (ESRuleQry_FillItem item in FillManner) {
                    if (item.Op == Enum_RuleFillOp.esFillOpMatchWith) {
                        Pubfunc.f_appItemToList(item.RtfIdDest.ToString(), ref Rela.RelaRtfs, ",", false);
                    }
                }
            }

            string sql = selectSql;
            // Cross-style tables may have their aliases split or renamed. The sql attribute is
            // replaced only if that changed the text.
            _preProcessCrossStyleTable_(ref specNode, ref sql);
            if (sql != selectSql) {
                specNode.SetAttribute("sql", sql);
            }

            root.AppendChild(specNode);

            // The execution condition spec is injected as raw inner XML of a cond element.
            if (!string.IsNullOrEmpty(ExecCond)) {
                XmlNode execNode = root.AppendChild(m_xmllUtil.CreateElement("cond"));
                execNode.InnerXml = GetExecCondSpec_(st, replaceDtName, replaceFldNames);
            }

            return root.OuterXml;
        }
        catch (Exception e) {
            SetErr("Error in cRuleProcedure.GetSpec_: " + e.Message, CESEnum_ErrType.Customed, "");
            return "";
        }
    }

    /// <summary>
    /// Handles each cross-style runtime table present under rtts, based on the head marks of the
    /// fields it references. Any field with head mark 0 leaves the table untouched. Only
    /// head-mark-1 fields rename the alias to alias_rn and tag headMark="1"; only head-mark-2
    /// fields use alias_cn and headMark="2". Both kinds split the node into two t elements and
    /// redirect each column reference.
    /// </summary>
    private void _preProcessCrossStyleTable_(ref XmlElement specNode, ref string sql) {
        int RttId = 0;
        XmlElement rttNode = null;
        int fldId = 0;
        string fldName = "";
        bool bHasHeadMark10 = false;
        bool bHasHeadMark1 = false;
        bool bHasHeadMark2 = false;
        string tableAlias = "";
        string alias2 = "";
        XmlElement rttHeadNode1, rttHeadNode2;
        XmlElement fldNode;
        string headTabAlias;
        int i;

        foreach (ESRtTable item in RtTables) {
            if (item.Style == CESEnum_TabStyle.cross) {
                RttId = item.Id;
                rttNode = Pubfunc.getNode(specNode, string.Format("rtts/t[@id='{0}']", RttId));
                if (rttNode == null) {
                    continue;
                }
                _analyzeDbTabHeadMark(specNode, RttId, out bHasHeadMark10, out bHasHeadMark1, out bHasHeadMark2);
                if (!bHasHeadMark10 && (bHasHeadMark1 || bHasHeadMark2)) {
                    // The alias is computed with SQL Server rules whatever the target DBMS, so it
                    // matches the text produced earlier in selectSql.
                    tableAlias = RulePubFunc.GetTabAlias_(enum_fromTableType.tbTempTable, RtId, RttId, "", DBMSTypes.SqlServer);
                    alias2 = "";
                    if (bHasHeadMark1) {
                        if (!bHasHeadMark2) {
                            alias2 = tableAlias + "_rn";
                            // String Replace changes every occurrence of the alias text in the
                            // SQL, not only the FROM entry.
                            sql = sql.Replace(tableAlias, alias2);
                            rttNode = Pubfunc.getNode(specNode, string.Format("rtts/t[@id='{0}']", RttId));
                            if (rttNode != null) {
                                rttNode.SetAttribute("headMark", "1");
                            }
                        }
                    }
                    if (bHasHeadMark2) {
                        if (!bHasHeadMark1) {
                            alias2 = tableAlias + "_cn";
                            sql = sql.Replace(tableAlias, alias2);
                            rttNode = Pubfunc.getNode(specNode, string.Format("rtts/t[@id='{0}']", RttId));
                            if (rttNode != null) {
                                rttNode.SetAttribute("headMark", "2");
                            }
                        }
                    }
                    if (bHasHeadMark1) {
                        if (bHasHeadMark2) {
                            XmlElement rttNodes = Pubfunc.getNode(specNode, "rtts");
                            // The original node is detached here, but its field children are still
                            // read below and moved into the two new nodes.
                            rttNodes.RemoveChild(rttNode);

                            rttHeadNode1 = m_xmllUtil.CreateElement("t");
                            rttHeadNode1.SetAttribute("id", RttId.ToString());
                            rttHeadNode1.SetAttribute("name", item.Name);
                            rttHeadNode1.SetAttribute("headMark", "1");
                            // The row-head node is marked cn="1" and the column-head node rn="1",
                            // as seen below where each receives the other's index field.
                            rttHeadNode1.SetAttribute("cn", "1");

                            rttNodes.AppendChild(rttHeadNode1);

                            rttHeadNode2 = m_xmllUtil.CreateElement("t");
                            rttHeadNode2.SetAttribute("id", RttId.ToString());
                            rttHeadNode2.SetAttribute("name", item.Name);
                            rttHeadNode2.SetAttribute("headMark", "2");
                            rttHeadNode2.SetAttribute("rn", "1");

                            rttNodes.AppendChild(rttHeadNode2);

                            // Moved references are first written under this "#t" marker so that
                            // the replace on tableAlias further down does not touch them. The
                            // marker is then turned back into tableAlias.
                            headTabAlias = "#t" + RttId.ToString();

                            // Iterates backwards because AppendChild moves a node out of its
                            // current parent, which shrinks rttNode.ChildNodes while looping.
                            for (i = rttNode.ChildNodes.Count - 1; i >= 0; i--) {
                                fldNode = (XmlElement)rttNode.ChildNodes[i];

                                fldId = Pubfunc.getNodeAttr(fldNode, "id", 0);
                                fldName = Pubfunc.getNodeAttr(fldNode, "name", "");
                                // The id-0 "rn" node goes to the row-head table. The id-0 "cn"
                                // node goes to the column-head table, renamed to rn, and alias.cn
                                // becomes alias_cn.rn in the SQL.
                                if (fldId == 0 && fldName == "rn") {
                                    rttHeadNode1.AppendChild(fldNode);
                                    sql = sql.Replace(tableAlias + ".rn", headTabAlias + "_rn.rn");
                                }
                                if (fldId == 0 && fldName == "cn") {
                                    rttHeadNode2.AppendChild(fldNode);
                                    fldNode.SetAttribute("name", "rn");

                                    sql = sql.Replace(tableAlias + ".cn", headTabAlias + "_cn.rn");
                                }

                                // For table id 5 and field F7 with head mark 1, "A.F7" first
                                // becomes "#t5_rn.F7". After the two replaces below it ends as
                                // "A_rn.F7", while remaining bare "A" references become
                                // "A_rn,A_cn".
                                if (item.Fields.ContainsId(fldId)) {
                                    if (item.Fields.ItemById(fldId).HeadMark == 1) {
                                        rttHeadNode1.AppendChild(fldNode);
                                        sql = sql.Replace(tableAlias + ".F" + fldId.ToString(), headTabAlias + "_rn.F" + fldId.ToString());
                                    }
                                    if (item.Fields.ItemById(fldId).HeadMark == 2) {
                                        rttHeadNode2.AppendChild(fldNode);
                                        sql = sql.Replace(tableAlias + ".F" + fldId.ToString(), headTabAlias + "_cn.F" + fldId.ToString());
                                    }
                                }

                            }
                            sql = sql.Replace(tableAlias, tableAlias + "_rn," + tableAlias + "_cn");
                            sql = sql.Replace(headTabAlias, tableAlias);
                        }
                    }
                }

            }
        }
    }

    /// <summary>
    /// Sets three flags telling whether the table's referenced fields include head marks 1, 2 or 0.
    /// Field nodes with id 0 (the rn/cn index columns) are skipped. All flags stay false if the
    /// table is absent from the spec or from RtTables.
    /// </summary>
    private void _analyzeDbTabHeadMark(XmlElement specNode, int RttId, out bool HasHeadMark10, out bool HasHeadMark1, out bool HasHeadMark2) {
        HasHeadMark10 = false;
        HasHeadMark1 = false;
        HasHeadMark2 = false;
        XmlElement rttNode = null;
        rttNode = Pubfunc.getNode(specNode, string.Format("rtts/t[@id='{0}']", RttId));
        if (rttNode == null) {
            return;
        }

        ESRtTable dbTab = RtTables.ItemById(RttId);
        if (dbTab == null) {
            return;
        }
        int fldId = 0;
        ESRtField field = null;
        foreach (XmlElement fldNode in rttNode.ChildNodes) {
            fldId = Pubfunc.getNodeAttr(fldNode, "id", 0);
            if (fldId == 0) {
                continue;
            }
            field = dbTab.Fields.ItemById(fldId);
            HasHeadMark1 = HasHeadMark1 || field.Id != 0 && field.HeadMark == 1;
            HasHeadMark2 = HasHeadMark2 || field.Id != 0 && field.HeadMark == 2;
            HasHeadMark10 = HasHeadMark10 || field.Id != 0 && field.HeadMark == 0;
        }
    }

    /// <summary>
    /// sql中用于判断的逻辑表达式
    /// </summary>
    private string _getSql_MatchWithCond() {
        // Builds one equality per MatchWith item between aliases b and a, joined by "and".
        // Destination fields 3 and 8 give " b.F3= a.F3 and  b.F8= a.F8"; with no MatchWith items
        // the result is "".
        string cond = "";
        long iComma = 0;
        string fldName;
        foreach (ESRuleQry_FillItem item in FillManner) {
            if (item.Op == Enum_RuleFillOp.esFillOpMatchWith) {
                fldName = item.RtfIdDest.ToString();

                if (iComma != 0) {
                    cond += " and ";
                }

                cond += " b.F" + fldName + "= a.F" + fldName;

                iComma = 1;
            }
        }
        return cond;
    }

    /// <summary>
    /// Makes sure the spec lists the destination table with the columns the match-with SQL reads.
    /// It adds the table node under rtts if missing, an id-0 rn field, an id-0 cn field for cross
    /// tables whose first head-mark index is 0, and each key field not already present.
    /// </summary>
    private void _getProcedureTmpDbTabSqlSpecNode(ref XmlElement specNode) {
        XmlElement rttsNode = (XmlElement)specNode.SelectSingleNode("rtts");
        if (rttsNode == null) {
            rttsNode = m_xmllUtil.CreateElement("rtts");
            specNode.AppendChild(rttsNode);
        }

        int RttId = RttIdDest;
        XmlElement specRttNode = Pubfunc.getNode(rttsNode, string.Format("t[@id='{0}']", RttId));
        if (specRttNode == null) {
            specRttNode = m_xmllUtil.CreateElement("t");
            specRttNode.SetAttribute("id", RttId.ToString());
            specRttNode.SetAttribute("name", DtNameDest);
            rttsNode.AppendChild(specRttNode);
        }

        XmlElement specFldNode = null;
        specFldNode = m_xmllUtil.CreateElement("f");
        specFldNode.SetAttribute("id", "0");
        specFldNode.SetAttribute("name", "rn");
        specRttNode.AppendChild(specFldNode);
        // Same condition as usesCn in _getProcedureSelectAndExecSql_matchWith, so the spec
        // declares cn exactly when that SQL selects it.
        if (DestTabStyle == CESEnum_TabStyle.cross && FillManner.GetFirstHeadMarkIndex() == 0) {
            specFldNode = m_xmllUtil.CreateElement("f");
            specFldNode.SetAttribute("id", "0");
            specFldNode.SetAttribute("name", "cn");
            specRttNode.AppendChild(specFldNode);
        }

        int fldIdDest = 0;
        foreach (ESRuleQry_FillItem item in FillManner) {
            if (item.Op == Enum_RuleFillOp.esFillOpMatchWith) {
                fldIdDest = item.RtfIdDest;
                specFldNode = Pubfunc.getNode(specRttNode, string.Format("f[@id='{0}']", fldIdDest));
                if (specFldNode == null) {
                    specFldNode = m_xmllUtil.CreateElement("f");
                    specFldNode.SetAttribute("id", fldIdDest.ToString());
                    specFldNode.SetAttribute("name", item.FldName);
                    specRttNode.AppendChild(specFldNode);
                }
            }
        }

    }

    /// <summary>
    /// Returns the data-source name of the first DB table, or "" when there are none.
    /// </summary>
    private string _getFromTable() {
        if (DBTables.Count == 0) {
            return "";
        }
        return DBTables.Item(0).DsName(false);
    }

    /// <summary>
    /// Builds the select that computes each parameter's value from the rule's source tables. Join
    /// conditions go to WHERE, and the filter goes to HAVING after GROUP BY. The shape is "select
    /// expr as [param] from ... where joins group by ... having filter".
    /// </summary>
    private void _getProcedureParamSql(ref string sql) {
        Dictionary<string, string> select = new Dictionary<string, string>();
        Dictionary<string, string> from = new Dictionary<string, string>();
        List<string> joinCond = new List<string>();
        List<string> where = new List<string>();
        List<string> groupBy = new List<string>();
        _getRelaDts();
        _getProcedureParamSql_select(ref select, ref from);

        if (select.Count == 0) {
            // A column keyed "1" is added so the select list is never empty when no parameter has
            // an input expression.
            select.Add("1", "1");
        }

        _getProcedureParamSql_getJoinAndWhere(ref joinCond, ref where, ref from);
        getSql_getFrom(ref from, false, null);
        getSql_procSysVar_case(ref from, ref joinCond, null);
        getSql_getJoinRcId(ref joinCond, from);
        bool bDummyHasAgeFld = false;
        getSql_getGroupBy(ref bDummyHasAgeFld, ref groupBy, null, false, "");

        string sFromSql = _getSql_JoinCondSql(from, joinCond);

        string newSql = "select";
        newSql += " " + Set2String_(select, ",", true, " as ", false);
        if (from.Count > 0) {
            // Table aliases use " as " only on SQL Server; other systems get a plain space.
            newSql += " from " + Set2String_(from, ",", true, DbType == DBMSTypes.SqlServer ? " as " : " ", false);
        }
        if (!string.IsNullOrEmpty(sFromSql)) {
            // Join SQL is either the FROM clause itself or appended after the listed tables with a
            // comma.
            newSql += (from.Count == 0 ? " from " : ", ") + sFromSql;
        }
        if (joinCond.Count > 0) {
            newSql += " where " + Set2String_(joinCond, " and ");
        }
        if (groupBy.Count > 0) {
            newSql += " group by " + Set2String_(groupBy, ",");
        }

        if (where.Count > 0) {
            newSql += " having " + Set2String_(where, " and ");
        }
        sql = newSql;
    }
    /// <summary>
    /// For each parameter with an input expression, the expression is checked against the
    /// parameter's base type and translated to SQL. The result is stored in InputExpr1 and selected
    /// under the bracketed parameter name. Verify or GetSpec failure raises ESUserInputException
    /// with the engine's message. Two parameters with the same alias make Dictionary.Add throw,
    /// which GetSpec_ catches.
    /// </summary>
    private void _getProcedureParamSql_select(ref Dictionary<string, string> select, ref Dictionary<string, string> from) {
        string cleanExp = "";
        string sExpInSql = "";
        string sDummyFormula = "";
        string fldAlias = "";

        XmlElement specFldNode;
        string SqlType;
        string sTbSql = "";
        ESRuleDataType exp_DataType = ESRuleDataType.esRTString;
        foreach (ESRuleProcedure_Param param in ParamSet) {
            if (string.IsNullOrEmpty(param.InputExpr)) {
                continue;
            }
            exp_DataType = (ESRuleDataType)DBHelper.DataType2BaseType(param.DataTypeEn);
            if (!m_oExp.Verify(exp_DataType, param.InputExpr, ref cleanExp)) {
                throw new ESUserInputException(m_oExp.ErrDescription);
            }

            if (!m_oExp.GetSpec(cleanExp, (int)DbType, ref sExpInSql, ref sDummyFormula, ref sTbSql, false)) {
                throw new ESUserInputException(m_oExp.ErrDescription);
            }
            param.InputExpr1 = sDummyFormula;
            fldAlias = _getProcedureParamSql_FldAlias(param);
            select.Add(fldAlias, sDummyFormula);

            specFldNode = m_xmllUtil.CreateElement("fld");
            specFldNode.SetAttribute("finalSql", sDummyFormula);

            // The parsed expression XML is loaded into the shared document and its root moved
            // under the fld element.
            m_xmllUtil.LoadXml(sExpInSql);
            specFldNode.AppendChild(m_xmllUtil.DocumentElement);

            //sql 短变量范围
            SqlType = "select";
            Add2AllExpr_(specFldNode, SqlType);
            // ReqCalcFill only ever goes from false to true: once one parameter expression has a
            // group-by item, later ones do not reset it.
            if (!ParamSet.ReqCalcFill) {
                ParamSet.ReqCalcFill = HasGroupByItem_(specFldNode);
            }
        }
    }
    /// <summary>
    /// Produces the main SQL. For eRuleProcedureExec it is just the call, or the function's
    /// from-expression. Otherwise it is a select over the object's output. For procedures, output
    /// is first staged in a table: on SQL Server the staging SQL is prefixed to the select, and
    /// elsewhere the select is embedded in wrapSql.
    /// </summary>
    private void _getProcedureSelectAndExecSql(ref string selectSql, ref string tmpTabSql, ref string execSql) {
        Dictionary<string, string> select = new Dictionary<string, string>();
        Dictionary<string, string> from = new Dictionary<string, string>();
        List<string> where = new List<string>();
        List<string> having = new List<string>();
        List<string> groupBy = new List<string>();
        List<string> orderBy = new List<string>();

        _getProcedureSelectAndExecSql_select(ref select, ref orderBy, ref from);
        _getProcedureSelectAndExecSql_from(ref from);
        // Joining on the destination table's match keys is only done for SQL Server and only when
        // unmatched rows are not to be filled; the fill-if-not-match case is handled after the
        // select is built.
        if (FillManner.HasMatchOp && !FillManner.FillIfNotMatch && DbType == DBMSTypes.SqlServer) {
            _getProcedureSelectAndExecSql_matchWith(ref select, ref from, ref where, ref having, ref groupBy);
        }

        string sql = "";
        if (RuleType == Enum_RuleType.eRuleProcedureExec) {
            if (SqlObjectInfo.Type == Enum_SqlObjectType.P) {
                bool hasParams = ParamSet.Count > 0;
                if (DBMSType2 == DBMSTypes.PostgreSQL) {
                    // PostgreSQL uses the ODBC call escape; the braces are doubled for
                    // string.Format. With parameters this gives "{call name (X)}", where X is
                    // cst_SysVar_Pro_Func_Params.
                    sql = string.Format("{{call {0} ({1})}}", SqlObjectInfo.Name, hasParams ? cRuleBase.cst_SysVar_Pro_Func_Params : "");
                }
                else if (DBMSType2 == DBMSTypes.MySql) {
                    sql = string.Format("call {0} ({1})", SqlObjectInfo.Name, hasParams ? cRuleBase.cst_SysVar_Pro_Func_Params : "");
                }
                else {
                    sql = string.Format("exec {0} {1}", SqlObjectInfo.Name, hasParams ? cRuleBase.cst_SysVar_Pro_Func_Params : "");
                }
            }
            else {
                // For FN, IF and TF objects the alias key was added by
                // _getProcedureSelectAndExecSql_from, so the call SQL is the subselect stored
                // there.
                sql = from[SqlObjectInfo.Alias];
            }
        }
        else {
            bool setNocountOff = false;
            string wrapSql = "";
            bool useWrapSql = false;
            // SQL Server turns nocount back off after the select. Other systems insert the select
            // into a begin/end block through the <<selectSql>> token.
            if (SqlObjectInfo.Type == Enum_SqlObjectType.P) {
                setNocountOff = DBMSType2 == DBMSTypes.SqlServer;
                useWrapSql = !(DBMSType2 == DBMSTypes.SqlServer);
                string tmpFldSql = "";
                // With fill items the procedure's result set is staged in a table whose columns
                // are the names in RecordsetCols.
                if (FillManner.Count > 0) {
                    if (DBMSType2 != DBMSTypes.SqlServer) {
                        if (DBMSType2 == DBMSTypes.PostgreSQL && DBCompatibilityMode == CesEnum_DBCompatibilityMode.MySql) {
                            // PostgreSQL in MySql compatibility mode creates an ordinary table;
                            // other non-SQL Server systems create a temporary table that keeps
                            // rows across commits.
                            tmpTabSql = "begin";
                            tmpTabSql += " execute immediate '";
                            tmpTabSql += " create table {0} (";
                            tmpTabSql += " {1}";
                            tmpTabSql += " )';";
                            tmpTabSql += "end;";
                        }
                        else {
                            tmpTabSql = "begin";
                            tmpTabSql += " execute immediate '";
                            tmpTabSql += " create temporary table {0} (";
                            tmpTabSql += " {1}";
                            tmpTabSql += " ) on commit preserve rows;';";
                            tmpTabSql += "end;";
                        }
                        // Every result column is typed nvarchar(4000) null; "a,b" gives "a
                        // nvarchar(4000) null,b nvarchar(4000) null".
                        string[] cols = SqlObjectInfo.RecordsetCols.Split(',');
                        for (int i = 0; i < cols.Length; i++) {
                            Pubfunc.f_appItemToList(string.Format("{0} {1} null", cols[i], "nvarchar(4000)"), ref tmpFldSql, ",", false);
                        }
                        // {0} is the staging table name stored under the alias,
                        // cst_Tmp_ProcRecordsetTab_NotMS on these systems.
                        tmpTabSql = string.Format(tmpTabSql, from[SqlObjectInfo.Alias], tmpFldSql);

                        execSql = "exec {0} {1};";
                        if (DBMSType2 == DBMSTypes.PostgreSQL) {
                            execSql = "{{call {0} ({1})}};";
                        }
                        else if (DBMSType2 == DBMSTypes.MySql) {
                            execSql = "call {0} ({1});";
                        }
                        execSql = string.Format(execSql, SqlObjectInfo.Name, ParamSet.Count > 0 ? cRuleBase.cst_SysVar_Pro_Func_Params : "");

                        // PostgreSQL and MySQL run the select and drop as two statements; other
                        // systems put them in a begin/end block.
                        if (DBMSType2 == DBMSTypes.PostgreSQL || DBMSType2 == DBMSTypes.MySql) {
                            wrapSql = " <<selectSql>>;";
                            wrapSql += " <<dropSql>>;";
                        }
                        else {
                            wrapSql = "begin";
                            wrapSql += " <<selectSql>>;";
                            wrapSql += " <<dropSql>>";
                            wrapSql += "end;";
                        }
                    }
                    else {
                        // On SQL Server a real table is created and filled with INSERT INTO ...
                        // exec, and the nocount switch is not used.
                        setNocountOff = false;
                        execSql = "create TABLE {0} ({1});";
                        execSql += "INSERT INTO {0} exec {2} {3};";
                        string[] cols = SqlObjectInfo.RecordsetCols.Split(',');
                        ESRuleQry_FillItem fillItem;
                        for (int i = 0; i < cols.Length; i++) {
                            fillItem = null;
                            foreach (ESRuleQry_FillItem fillItem2 in FillManner) {
                                // A column keeps nvarchar(4000) unless a fill item's Expr names it
                                // and that item's destination field is a date. In that case the
                                // column gets the SQL Server type derived from the fill item's
                                // base type.
                                if (fillItem2.Expr == cols[i]) {
                                    fillItem = fillItem2;
                                    break;
                                }
                            }
                            string fldType = "nvarchar(4000)";
                            if (fillItem != null) {
                                ESRtField fld = RtTables.FindFld(fillItem.RtfIdDest);
                                if (fld.BaseType == CESEnum_BaseType.esBaseTypeDate) {
                                    fldType = DBHelper.InnerType(DBMSTypes.SqlServer, DBHelper.BaseType2DataType(fillItem.BaseType, 0, 0), 0, 0, false);
                                }
                            }
                            Pubfunc.f_appItemToList(cols[i] + " " + fldType + " null", ref tmpFldSql, ",", false);
                        }
                        // Slots: {0} staging table, {1} column list, {2} procedure name, {3}
                        // argument text (used only if there are parameters).
                        execSql = string.Format(execSql, cRuleBase.cst_Tmp_ProcRecordsetTab, tmpFldSql, SqlObjectInfo.Name,
                            ParamSet.Count > 0 ? cRuleBase.cst_SysVar_Pro_Func_Params : "");
                    }
                }
                else {
                    // Without fill items only output parameters are captured. Every parameter
                    // becomes a declared variable, the procedure is called with them, and the
                    // output variables are inserted as one row into a staging table.
                    string tmpVarList = "";
                    string tmpVarNameList = "";
                    string tmpOutVarNameList = "";
                    if (DBMSType2 != DBMSTypes.SqlServer) {
                        tmpTabSql = "begin";
                        tmpTabSql += " execute immediate '";
                        tmpTabSql += " create temporary table {0} (";
                        tmpTabSql += " {1}";
                        // Here the temporary table clears its rows on commit, unlike the fill-item
                        // path above.
                        tmpTabSql += " ) on commit delete rows;';";
                        tmpTabSql += "end;";

                        wrapSql = "declare";
                        wrapSql += " {0}";
                        wrapSql += "begin";
                        wrapSql += " {1}";
                        // cst_SysVar_Pro_Func_Params fills slot {1}, a statement position before
                        // the call. This matches _getProcedureParamValues, which then emits
                        // assignment statements instead of a comma list.
                        wrapSql += DBMSType2 == DBMSTypes.PostgreSQL || DBMSType2 == DBMSTypes.MySql ? " call {2} ({3});" : " exec {2} {3};";
                        wrapSql += " insert into {4} select {5};";
                        wrapSql += " <<selectSql>>;";
                        if (DBMSType2 == DBMSTypes.PostgreSQL || DBMSType2 == DBMSTypes.MySql) {
                            wrapSql += " <<dropSql>>;";
                        }
                        else {
                            wrapSql += " <<dropSql>>";
                        }
                        wrapSql += "end;";

                        foreach (ESRuleProcedure_Param param in ParamSet) {
                            if (param.IsOutput) {
                                Pubfunc.f_appItemToList(string.Format("{0} {1} null", param.Name, param.DataType), ref tmpFldSql, ",", false);
                                Pubfunc.f_appItemToList(param.Name, ref tmpOutVarNameList, ",", false);
                            }
                            // Each parameter is declared with its own DataType; only output
                            // parameters become staging-table columns.
                            tmpVarList += param.Name + " " + param.DataType + ";";
                            Pubfunc.f_appItemToList(param.Name, ref tmpVarNameList, ",", false);
                        }
                        tmpTabSql = string.Format(tmpTabSql, from[SqlObjectInfo.Alias], tmpFldSql);
                        wrapSql = string.Format(wrapSql, tmpVarList, cRuleBase.cst_SysVar_Pro_Func_Params, SqlObjectInfo.Name,
                            tmpVarNameList, from[SqlObjectInfo.Alias], tmpOutVarNameList);
                    }
                    else {
                        wrapSql = "set nocount on;";
                        wrapSql += "DECLARE {0} TABLE ({1});";
                        wrapSql += "declare {2};";
                        wrapSql += "{3}";
                        wrapSql += "exec {4} {5};";
                        wrapSql += "INSERT INTO {0} select {6};";
                        foreach (ESRuleProcedure_Param param in ParamSet) {
                            if (param.IsOutput) {
                                Pubfunc.f_appItemToList(param.Name.TrimStart('@') + " nvarchar(4000) null", ref tmpFldSql, ",", false);
                                Pubfunc.f_appItemToList(param.Name, ref tmpOutVarNameList, ",", false);
                            }
                            Pubfunc.f_appItemToList(param.Name + " nvarchar(4000)", ref tmpVarList, ",", false);
                            // For @a (input) and @b (output) this yields variables "@a
                            // nvarchar(4000),@b nvarchar(4000)", call arguments "@a=@a,@b=@b
                            // output", table column "b nvarchar(4000) null" and inserted values
                            // "@b".
                            Pubfunc.f_appItemToList(param.Name + "=" + param.Name + (param.IsOutput ? " output" : ""), ref tmpVarNameList, ",", false);
                        }
                        // Slot {0} appears twice, naming both the declared table variable and the
                        // INSERT target. The block is prefixed to the select below because
                        // useWrapSql is false on SQL Server.
                        wrapSql = string.Format(wrapSql, cRuleBase.cst_Tmp_ProcRecordsetTab, tmpFldSql, tmpVarList,
                            cRuleBase.cst_SysVar_Pro_Func_Params, SqlObjectInfo.Name, tmpVarNameList, tmpOutVarNameList);
                    }
                }
            }

            sql += "select";
            sql += " " + Set2String_(select, ",", true, " as ", false);
            if (from.Count > 0) {
                sql += " from " + Set2String_(from, ",", true, DbType == DBMSTypes.SqlServer ? " as " : " ", false);
            }
            if (where.Count > 0) {
                sql += " where " + Set2String_(where, " and ");
            }
            if (groupBy.Count > 0) {
                sql += " group by " + Set2String_(groupBy, ",");
            }
            if (having.Count > 0) {
                sql += " having " + Set2String_(having, " and ");
            }
            // May wrap the finished select in a left join against the destination table when
            // unmatched rows are to be filled.
            _getProcedureSelectSql_fillIfNotMatch(ref sql, ref orderBy);
            if (setNocountOff) {
                sql += ";set nocount off;";
            }
            if (useWrapSql) {
                // The tokens are replaced with the finished select and a drop of the staging
                // table. Systems other than PostgreSQL and MySQL get the drop through
                // SqlHelper.AddExecuteImmediate.
                wrapSql = wrapSql.Replace("<<selectSql>>", sql);
                if (DBMSType2 == DBMSTypes.PostgreSQL || DBMSType2 == DBMSTypes.MySql) {
                    wrapSql = wrapSql.Replace("<<dropSql>>", "drop table if exists " + from[SqlObjectInfo.Alias]);
                }
                else {
                    wrapSql = wrapSql.Replace("<<dropSql>>", SqlHelper.AddExecuteImmediate("drop table if exists " + from[SqlObjectInfo.Alias]));
                }
                sql = wrapSql;
            }
            else {
                // For non-procedure objects wrapSql is still "", so the select is returned as
                // built.
                sql = wrapSql + sql;
            }
        }
        selectSql = sql;
    }
    /// <summary>
    /// SQL Server only, and only with match keys and fill-if-not-match. It wraps the select so
    /// every result row gets the destination row number or 0: "select a.*,F(b.rn,0) as rn from
    /// (sql) a left outer join T b on a.F3=b.F3", where F is SqlHelper.IsNullFunc's function name.
    /// </summary>
    private void _getProcedureSelectSql_fillIfNotMatch(ref string sql, ref List<string> orderBy) {
        if (!FillManner.HasMatchOp) {
            return;
        }
        if (!FillManner.FillIfNotMatch) {
            return;
        }
        if (DbType != DBMSTypes.SqlServer) {
            return;
        }
        string matchCond = "";
        foreach (ESRuleQry_FillItem item in FillManner) {
            if (item.Op == Enum_RuleFillOp.esFillOpMatchWith) {
                if (!string.IsNullOrEmpty(matchCond)) {
                    matchCond += " and ";
                }
                matchCond += string.Format("a.F{0}=b.F{1}", item.RtfIdDest.ToString(), item.RtfIdDest.ToString());
            }
        }
        sql = string.Format("select a.*,{3}(b.rn,0) as rn from ({0}) a left outer join {1} b on {2}",
            sql, getTabAlias_(enum_fromTableType.tbTempTable, RttIdDest, ""), matchCond, SqlHelper.IsNullFunc(DBMSType2));
        // Order-by entries are prefixed with "a." so they refer to the wrapped subquery's columns.
        for (int i = 0; i < orderBy.Count; i++) {
            orderBy[i] = "a." + orderBy[i];
        }
    }
    /// <summary>
    /// Fill items select Alias.Expr under the alias "F&lt;destination id&gt;". MatchWith items are
    /// left out for cross tables whose first head-mark index is 0, because matchWith selects rn and
    /// cn there. Without fill items, output parameters with a destination field are selected from
    /// the parameter name without "@".
    /// </summary>
    private void _getProcedureSelectAndExecSql_select(ref Dictionary<string, string> select, ref List<string> orderBy, ref Dictionary<string, string> from) {
        string fldAlias = "";
        if (FillManner.Count > 0) {
            foreach (ESRuleQry_FillItem item in FillManner) {
                item.ExprInSql = SqlObjectInfo.Alias + "." + item.Expr;
                fldAlias = _getFillItemFldAlias(item);
                if (DestTabStyle != CESEnum_TabStyle.cross || FillManner.GetFirstHeadMarkIndex() != 0 || item.Op != Enum_RuleFillOp.esFillOpMatchWith) {
                    select.Add(fldAlias, item.ExprInSql);
                }
            }
        }
        else {
            foreach (ESRuleProcedure_Param param in ParamSet) {
                if (param.IsOutput && param.FillItem.RtfIdDest != 0) {
                    param.InputExpr1 = SqlObjectInfo.Alias + "." + param.Name.TrimStart('@');
                    fldAlias = _getFillItemFldAlias(param.FillItem);
                    select.Add(fldAlias, param.InputExpr1);
                }
            }
        }
    }
    /// <summary>
    /// Alias for destination field id 12 is "F12", passed through SqlHelper.AddSquareBrackets for
    /// DBMSType2.
    /// </summary>
    private string _getFillItemFldAlias(ESRuleQry_FillItem item) {
        string fldName = "";
        fldName = "F" + item.RtfIdDest.ToString();
        fldName = SqlHelper.AddSquareBrackets(fldName, DBMSType2);
        return fldName;
    }
    private string _getProcedureParamSql_FldAlias(ESRuleProcedure_Param param) {
        string paramName = "";
        paramName = param.Name;
        paramName = SqlHelper.AddSquareBrackets(paramName, DBMSType2);
        return paramName;
    }
    /// <summary>
    /// Does nothing when both the filter and the join are empty. Otherwise the two are combined and
    /// verified as a boolean, then split by GetSpec. The join part goes to joinCond (WHERE), the
    /// remainder to where (used as HAVING by the caller), and the parsed XML is registered as a
    /// "where" expression.
    /// </summary>
    private void _getProcedureParamSql_getJoinAndWhere(ref List<string> joinCond, ref List<string> where, ref Dictionary<string, string> from) {
        if (string.IsNullOrEmpty(FilterCond) && string.IsNullOrEmpty(JoinCond)) {
            return;
        }

        m_oExp.FormDataIn = 0;
        string exp = _CombineFilterAndJoin(FilterCond, JoinCond);
        string cleanExp = "";
        if (!m_oExp.Verify(ESRuleDataType.esRTBool, exp, ref cleanExp)) {
            throw new ESUserInputException(m_oExp.ErrDescription);
        }

        string expOut = "";
        string joinCondOut = "";
        string dummyExp = "";

        if (!m_oExp.GetSpec(cleanExp, (int)DbType, ref expOut, ref joinCondOut, ref dummyExp, true)) {
            // GetSpec failure here raises ESProgException rather than a user-input error, because
            // the expression already passed Verify.
            throw new ESProgException("Error in getSql_parseWhere_");
        }

        if (!string.IsNullOrEmpty(joinCondOut)) {
            joinCond.Add(joinCondOut);
        }

        if (!string.IsNullOrEmpty(dummyExp)) {
            where.Add(dummyExp);
        }

        Add2AllExpr_(expOut, "where");
    }
    /// <summary>
    /// Registers the SQL object's row source under SqlObjectInfo.Alias. Scalar functions become a
    /// one-column subselect named col, with "dbo." only on SQL Server. Table functions become
    /// "select *" from the call, through table(...) except on SQL Server and PostgreSQL. Procedures
    /// become the staging table name. Any other type adds nothing.
    /// </summary>
    private void _getProcedureSelectAndExecSql_from(ref Dictionary<string, string> from) {
        bool hasParams = ParamSet.Count > 0;
        string sql = "";
        if (SqlObjectInfo.Type == Enum_SqlObjectType.FN) {
            if (DBMSType2 != DBMSTypes.SqlServer) {
                sql = "(select {0}({1}) as col)";
            }
            else {
                sql = "(select dbo.{0}({1}) as col)";
            }
            from.Add(SqlObjectInfo.Alias,
                string.Format(sql, SqlObjectInfo.Name, hasParams ? cRuleBase.cst_SysVar_Pro_Func_Params : ""));
            return;
        }
        if (SqlObjectInfo.Type == Enum_SqlObjectType.IF || SqlObjectInfo.Type == Enum_SqlObjectType.TF) {
            if (DBMSType2 != DBMSTypes.SqlServer && DBMSType2 != DBMSTypes.PostgreSQL) {
                sql = "(select * from table({0}({1})))";
            }
            else {
                sql = "(select * from {0}({1}))";
            }
            from.Add(SqlObjectInfo.Alias,
                string.Format(sql, SqlObjectInfo.Name, hasParams ? cRuleBase.cst_SysVar_Pro_Func_Params : ""));
            return;
        }
        if (SqlObjectInfo.Type == Enum_SqlObjectType.P) {
            from.Add(SqlObjectInfo.Alias,
                DBMSType2 == DBMSTypes.SqlServer ? cRuleBase.cst_Tmp_ProcRecordsetTab : cRuleBase.cst_Tmp_ProcRecordsetTab_NotMS);
        }
    }
    /// <summary>
    /// Joins the procedure output to the destination temp table on each MatchWith key and selects
    /// the matched rn (and cn for cross tables with first head-mark index 0). Unlocked keys go to
    /// WHERE; locked keys go to HAVING and GROUP BY. rn and cn are grouped when the fill aggregates
    /// or the HAVING list is non-empty on entry.
    /// </summary>
    private void _getProcedureSelectAndExecSql_matchWith(ref Dictionary<string, string> select, ref Dictionary<string, string> from, ref List<string> where, ref List<string> having, ref List<string> groupBy) {
        if (!FillManner.HasMatchOp || FillManner.FillIfNotMatch) {
            return;
        }

        string alias = getTabAlias_(enum_fromTableType.tbTempTable, RttIdDest, "");
        bool usesCn = false;
        usesCn = DestTabStyle == CESEnum_TabStyle.cross && FillManner.GetFirstHeadMarkIndex() == 0;

        string rnFld = alias + ".rn";
        select.Add("rn", rnFld);
        if (FillManner.HasAggregate || having.Count > 0) {
            groupBy.Add(rnFld);
        }

        string cnFld;
        if (usesCn) {
            cnFld = alias + ".cn";
            select.Add("cn", cnFld);
            if (FillManner.HasAggregate || having.Count > 0) {
                groupBy.Add(cnFld);
            }
        }

        if (!from.ContainsKey(alias)) {
            from.Add(alias, alias);
        }

        string fld = "";
        string cond = "";
        foreach (ESRuleQry_FillItem item in FillManner) {
            if (item.Op == Enum_RuleFillOp.esFillOpMatchWith) {
                fld = alias + ".F" + item.RtfIdDest.ToString();
                // With UseIsNull the destination column is wrapped by _AddIsNull for its base type
                // before the comparison is built.
                if (UseIsNull) {
                    _AddIsNull(item.BaseType, DBMSType2, ref fld);
                }
                cond = item.ExprInSql + "=" + fld;
                if (item.Locked) {
                    // The Contains checks keep a repeated key from adding a duplicate condition or
                    // group-by column.
                    if (!having.Contains(cond)) {
                        having.Add(cond);
                    }
                    if (!groupBy.Contains(fld)) {
                        groupBy.Add(fld);
                    }
                }
                else if (!where.Contains(cond)) {
                    where.Add(cond);
                }
            }
        }
    }

    /// <summary>
    /// Returns "" when there is no start condition. A local copy is passed by ref, so StartCondText
    /// itself is not changed by GetConditonSpec_.
    /// </summary>
    internal string _TransStartCond2Spec(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "") {
        if (string.IsNullOrEmpty(StartCondText)) {
            return "";
        }
        string cond = StartCondText;
        return GetConditonSpec_(st, RtId, ref cond, Dts, replaceDtName, replaceFldNames, true);
    }

    /// <summary>
    /// Same as the start condition, for StopCondText.
    /// </summary>
    internal string _TransStopCond2Spec(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "") {
        if (string.IsNullOrEmpty(StopCondText)) {
            return "";
        }
        string cond = StopCondText;
        return GetConditonSpec_(st, RtId, ref cond, Dts, replaceDtName, replaceFldNames, true);
    }

    /// <summary>
    /// Builds the rule's human-readable description from localized fragments and stores it in
    /// RuleDesc as a desc element. Its txt attribute holds the text, and child nodes from
    /// _makeDesc_newRGBNode give colours: Dts red, join 192/86/0, filter and conditions green,
    /// destination and fill blue.
    /// </summary>
    public void MakeDesc() {
        string dtsDesc = Dts;
        dtsDesc = "<" + dtsDesc + ">";
        string joinDesc = "";
        if (!string.IsNullOrEmpty(JoinCond)) {
            // The join XML is turned into text by getSql_ParseJoin_ and shortened by
            // _makeDesc_autoCut.
            joinDesc = "<" + GetErrMsg(35607, new string[0]) + _makeDesc_autoCut(getSql_ParseJoin_(JoinCond)) + ">";
        }
        string filterDesc = "";
        if (!string.IsNullOrEmpty(FilterCond)) {
            filterDesc = "<" + GetErrMsg(35608, new string[0]) + FilterCond + ">";
        }
        string desc = "";
        desc = GetErrMsg(35609, new string[0]) + dtsDesc + GetErrMsg(35610, new string[0]);
        if (string.IsNullOrEmpty(joinDesc) && string.IsNullOrEmpty(filterDesc)) {
            desc += GetErrMsg(35612, new string[0]);
        }
        else {
            desc += GetErrMsg(35611, new string[0]);
        }
        string space = cstSpace;
        string newLine = Environment.NewLine;
        if (!string.IsNullOrEmpty(joinDesc)) {
            desc = desc + newLine + space + joinDesc;
        }
        if (!string.IsNullOrEmpty(filterDesc)) {
            desc = desc + newLine + space + filterDesc;
        }

        if (ParamSet.Count > 0) {
            string paramText = ResourceExternal.LoadResString("R87014", "按以下方式对存储过程/函数 @ 的参数赋值并执行：");
            desc = desc + newLine + ResourceExternal.ErrMsg(paramText, new string[] { SqlObjectInfo.Name });
            desc = desc + newLine + ParamSet.Desc;
        }
        else {
            desc = desc + newLine + ResourceExternal.LoadResString("R87015", "执行存储过程/函数：") + SqlObjectInfo.Name;
        }

        string destDesc = "";
        string fillDesc = "";
        // The fill section appears only when there are fill items and a destination table name.
        if (FillManner.Count > 0 && !string.IsNullOrEmpty(DtNameDest)) {
            destDesc = "<" + DtNameDest + "> ";
            fillDesc = FillManner.Desc;
            desc = desc + newLine + GetErrMsg(35613, new string[0]) + destDesc + ":";
            desc = desc + newLine + fillDesc;
        }

        // _makeDesc_ExecCond extends desc through the ref argument and returns the segment that is
        // coloured below.
        string execCondDesc = _makeDesc_ExecCond(ExecCond, ref desc);

        string startCondDesc = "";
        if (!string.IsNullOrEmpty(StartCondText)) {
            startCondDesc = StartCondText;
            desc = desc + newLine + GetErrMsg(35636, new string[0]) + newLine + space + startCondDesc;
        }
        string stopCondDesc = "";
        if (!string.IsNullOrEmpty(StopCondText)) {
            stopCondDesc = StopCondText;
            desc = desc + newLine + GetErrMsg(35634, new string[0]) + newLine + space + stopCondDesc;
        }

        XmlElement descNode = m_xmllUtil.CreateElement("desc");
        descNode.SetAttribute("txt", desc);
        // dtsDesc is always wrapped in angle brackets, so this node is added even when Dts is
        // empty.
        if (!string.IsNullOrEmpty(dtsDesc)) {
            _makeDesc_newRGBNode(ref descNode, dtsDesc, 255, 0, 0);
        }
        if (!string.IsNullOrEmpty(joinDesc)) {
            _makeDesc_newRGBNode(ref descNode, joinDesc, 192, 86, 0);
        }
        if (!string.IsNullOrEmpty(filterDesc)) {
            _makeDesc_newRGBNode(ref descNode, filterDesc, 0, 128, 0);
        }
        if (!string.IsNullOrEmpty(destDesc)) {
            _makeDesc_newRGBNode(ref descNode, destDesc, 0, 0, 255);
        }
        if (!string.IsNullOrEmpty(fillDesc)) {
            _makeDesc_newRGBNode(ref descNode, fillDesc, 0, 0, 255);
        }
        if (!string.IsNullOrEmpty(startCondDesc)) {
            _makeDesc_newRGBNode(ref descNode, startCondDesc, 0, 128, 0);
        }
        if (!string.IsNullOrEmpty(stopCondDesc)) {
            _makeDesc_newRGBNode(ref descNode, stopCondDesc, 0, 128, 0);
        }
        if (!string.IsNullOrEmpty(execCondDesc)) {
            _makeDesc_newRGBNode(ref descNode, execCondDesc, 0, 128, 0);
        }
        RuleDesc = descNode.OuterXml;
    }

    /// <summary>
    /// Reports the destination fields as comma lists of "F&lt;id&gt;": matched keys, filled fields,
    /// and among filled fields the locked, formula and picture ones. showPic and showLink are only
    /// ever set true, so the caller's initial values are kept otherwise. Without fill items only
    /// the output parameters' destination fields are listed.
    /// </summary>
    public void GetInfo(ref string fillFlds, ref Enum_RuleFillOp fillOp, ref string setFormulaFlds, ref string lockFlds, ref bool showPic, ref bool showLink, ref string picFlds, ref string matchFlds) {
        fillFlds = "";
        lockFlds = "";
        setFormulaFlds = "";
        fillOp = FillOp;
        picFlds = "";
        matchFlds = "";
        ESRuleQry_FillItem item = null;
        string fldName = "";
        if (FillManner.Count > 0) {
            for (int i = 0; i < FillManner.Count; i++) {
                item = FillManner[i];
                fldName = "F" + item.RtfIdDest.ToString();
                if (item.Op == Enum_RuleFillOp.esFillOpMatchWith) {
                    Pubfunc.f_appItemToList(fldName, ref matchFlds, ",", false);
                }
                else {
                    Pubfunc.f_appItemToList(fldName, ref fillFlds, ",", false);
                    if (item.Locked) {
                        Pubfunc.f_appItemToList(fldName, ref lockFlds, ",", false);
                    }
                    if (item.Op == Enum_RuleFillOp.esFillOpSetFormula) {
                        Pubfunc.f_appItemToList(fldName, ref setFormulaFlds, ",", false);
                    }
                    if (item.BaseType == CESEnum_BaseType.esBaseTypePic) {
                        showPic = true;
                        Pubfunc.f_appItemToList(fldName, ref picFlds, ",", false);
                    }
                    else if (item.BaseType == CESEnum_BaseType.esBaseTypeLink) {
                        showLink = true;
                    }
                }
            }
            // Returning here means parameter fill items are ignored whenever FillManner has items.
            return;
        }
        for (int i = 0; i < ParamSet.Count; i++) {
            item = ParamSet[i].FillItem;
            if (item.RtfIdDest != 0) {
                fldName = "F" + item.RtfIdDest.ToString();
                Pubfunc.f_appItemToList(fldName, ref fillFlds, ",", false);
            }
        }
    }

    /// <summary>
    /// Serializes the rule as a Rule element: booleans as "1"/"0", enums as their integer values.
    /// Fill manner and parameters are child elements added only when non-empty.
    /// </summary>
    internal XmlElement _GetRuleXml(XmlDocument doc) {
        XmlElement ruleNode = doc.CreateElement("Rule");
        ruleNode.SetAttribute("RuleName", RuleName);
        ruleNode.SetAttribute("RuleType", ((int)RuleType).ToString());
        ruleNode.SetAttribute("FilterCond", FilterCond);
        ruleNode.SetAttribute("Op", Op);
        ruleNode.SetAttribute("AppOrder", AppOrder.ToString());
        ruleNode.SetAttribute("JoinCond", JoinCond);
        ruleNode.SetAttribute("DTs", Dts);
        ruleNode.SetAttribute("AppHide", AppHide ? "1" : "0");
        ruleNode.SetAttribute("AppMenu", AppMenu ? "1" : "0");
        ruleNode.SetAttribute("AppVBA", AppVBA ? "1" : "0");
        ruleNode.SetAttribute("UseIsNull", UseIsNull ? "1" : "0");
        ruleNode.SetAttribute("DistinctFromSelf", DistinctFromSelf ? "1" : "0");
        ruleNode.SetAttribute("hInterval", HInterval.ToString());
        ruleNode.SetAttribute("IntervalUnit", ((int)IntervalUnit).ToString());
        ruleNode.SetAttribute("StartCondText", StartCondText);
        ruleNode.SetAttribute("StopCondText", StopCondText);
        ruleNode.SetAttribute("StopCondJudgeAt", ((int)StopCondJudgeAt).ToString());
        ruleNode.SetAttribute("RuleRemark", RuleRemark);
        ruleNode.SetAttribute("ProcedureName", SqlObjectInfo.Name);
        ruleNode.SetAttribute("SqlObjectType", ((int)SqlObjectInfo.Type).ToString());
        ruleNode.SetAttribute("RecordsetCols", SqlObjectInfo.RecordsetCols);
        ruleNode.SetAttribute("DtNameDest", DtNameDest);
        ruleNode.SetAttribute("ExecCond", ExecCond);
        if (FillManner.Count > 0) {
            ruleNode.AppendChild(FillManner.SaveManner(doc));
        }
        if (ParamSet.Count > 0) {
            ruleNode.AppendChild(ParamSet.Serialize(doc));
        }
        return ruleNode;
    }

    /// <summary>
    /// Turns the current row of rs into the parameter text for the call: a comma list of literals,
    /// or assignment statements for procedures that only capture outputs. Returns "" at end of
    /// recordset or with no parameters. Parameters are matched to columns by name.
    /// </summary>
    internal string _getProcedureParamValues(IESRecordset rs) {
        if (rs.eof) {
            return "";
        }
        if (ParamSet.Count == 0) {
            return "";
        }
        // True when there are no fill items but an output parameter exists, the case in which the
        // call SQL expects statements before the call.
        bool tempIfAlreadyOpen = FillManner.Count == 0 && ParamSet.WhetherExistsOutput();
        string tmpFldSql = "";
        object paramValue;
        int fldIndex;
        foreach (ESRuleProcedure_Param param in ParamSet) {
            fldIndex = rs.TryGetFieldIndex(param.Name);
            if (fldIndex < 0) {
                // A parameter without a column is an error on non-SQL Server systems for
                // functions, uses the keyword default on SQL Server, and for procedures takes
                // ParamSet.GetPamaType's result.
                if (SqlObjectInfo.Type != Enum_SqlObjectType.P) {
                    if (DBMSType2 != DBMSTypes.SqlServer) {
                        string msg = ResourceExternal.LoadResString("87018", "未对参数 @ 指定填充方式");
                        ThrowError(ResourceExternal.ErrMsg(msg, new string[] { param.Name }));
                    }
                    paramValue = "default";
                }
                else {
                    paramValue = ParamSet.GetPamaType(param.Name);
                }
            }
            else if (rs.get_fieldType(fldIndex) == ESDataTypes.esMemo || rs.get_fieldType(fldIndex) == ESDataTypes.esString) {
                string text = rs.get_fieldsText(fldIndex, "");
                if (text != null) {
                    // Single quotes are doubled, so it's becomes 'it''s'. SQL Server literals get
                    // the N prefix.
                    text = text.Replace("'", "''");
                }
                if (DBMSType2 == DBMSTypes.SqlServer) {
                    paramValue = "N'" + text + "'";
                }
                else {
                    paramValue = "'" + text + "'";
                }
            }
            else if (rs.get_fieldType(fldIndex) == ESDataTypes.esDate) {
                DateTime dateValue = rs.get_fieldsDate(fldIndex, default(DateTime));
                // The default DateTime becomes an empty quoted string. Other dates use
                // DateTime.ToString(), which follows the current culture.
                if (dateValue == default(DateTime)) {
                    paramValue = "";
                }
                else {
                    paramValue = dateValue.ToString();
                }
                if (DBMSType2 == DBMSTypes.SqlServer) {
                    paramValue = "N'" + paramValue + "'";
                }
                else {
                    paramValue = "'" + paramValue + "'";
                }
            }
            else if (rs.get_fieldType(fldIndex) == ESDataTypes.esInteger) {
                paramValue = rs.get_fieldsInt(fldIndex, 0);
            }
            else if (rs.get_fieldType(fldIndex) == ESDataTypes.esDouble) {
                paramValue = rs.get_fieldsDouble(fldIndex, 0d);
            }
            else {
                // Unhandled column types fall back to default for functions and to an empty value
                // for procedures.
                paramValue = SqlObjectInfo.Type != Enum_SqlObjectType.P ? "default" : "";
            }
            if (SqlObjectInfo.Type == Enum_SqlObjectType.P && tempIfAlreadyOpen) {
                // Example: @a with value 3 gives "set @a=3;" on SQL Server and "@a=3;" on
                // PostgreSQL or MySQL. These statements are concatenated with no separator.
                paramValue = string.Format((DBMSType2 == DBMSTypes.PostgreSQL || DBMSType2 == DBMSTypes.MySql ? "" : "set ") + "{0}={1};", param.Name, paramValue.ToString());
            }
            Pubfunc.f_appItemToList(paramValue.ToString(),
                ref tmpFldSql,
                (SqlObjectInfo.Type == Enum_SqlObjectType.P && tempIfAlreadyOpen) ? "" : ",",
                true);
        }
        return tmpFldSql;
    }
}
