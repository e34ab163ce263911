/*
 * Builds a query rule: from its table list, join and filter conditions, sort fields and a set of
 * fill items, it produces a SQL select wrapped in an XML execution spec. It also renders a
 * readable description and an XML save form of the rule. GetSpec_ drives the main path:
 * _PreCompile resolves the destination table, then getSql assembles the select, from, where, group
 * by, having and order by pieces from the parse helpers, and finally the match-fill and
 * cross-table head steps patch both the spec and the SQL. The helpers share state through
 * m_oFillManner, whose ExprInSql, HasAggregate, RttIdDest and DestTabStyle are written early and
 * read later, so getSql_parseSelect must run before getSql_addMatchCond. The XmlDocument
 * m_xmllUtil is reused as scratch by several methods, and each LoadXml replaces its content, so
 * elements taken from it must be used or moved before the next load.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CLDBCommon;
using ClESNfs;
using ClESRule;

public class cRuleQry : cRuleBase
{
    /// <summary>
    /// Raw DBMSTypes values compared with DbType and DBMSType2; the dialect choices below branch on
    /// them: top versus limit, bracketing, table() wrapping and the match and fill paths.
    /// </summary>
    private const CLDBCommon.DBMSTypes cstDBMS_SqlServer = (CLDBCommon.DBMSTypes)0;
    private const CLDBCommon.DBMSTypes cstDBMS_PlainFuncTable = (CLDBCommon.DBMSTypes)14;
    private const CLDBCommon.DBMSTypes cstDBMS_PostgreSql = (CLDBCommon.DBMSTypes)15;

    /// <summary>
    /// Besides adding "distinct" to the select, this makes getSql copy each sort expression into
    /// the select list under an "ord_" alias.
    /// </summary>
    public bool IsDistinct = false;
    /// <summary>
    /// Values above zero become "top N" after select, or "limit N" at the end when DBMSType2 is the
    /// PostgreSql value; zero or less adds no limit.
    /// </summary>
    public int TopN = 0;
    public bool IsDistinctFromSelf = false;
    public int HInterval = 0;
    public CESEnum_RuleQryStopCondJudgeAt StopCondJudgeAt;

    public string Dts = "";
    /// <summary>
    /// XML whose root children carry "left" and "right" expression attributes; it is combined with
    /// FilterCond into the where clause and rewritten on name replacement.
    /// </summary>
    public string JoinCond = "";
    /// <summary>
    /// XML of "sort" nodes whose "fld" holds "Table.Field" and whose "desc" is "1" for descending
    /// order.
    /// </summary>
    public string SortFlds = "";
    public string InputVars = "";
    public string ExecCondition = "";

    /// <summary>
    /// Holds the fill items and destination info; _PreCompile and getSql_parseSelect write into it
    /// and the later SQL steps read it back.
    /// </summary>
    private ESRuleQry_FillSet m_oFillManner = new ESRuleQry_FillSet();
    private string m_ExecConSpec = "";
    private string m_StartCondSpec;
    private string m_StopCondSpec;
    private bool m_IsNullLock;
    private bool m_IsUnLock;

    public ESRuleQry_FillSet FillManner
    {
        get
        {
            return m_oFillManner;
        }
    }

    /// <summary>
    /// The first item whose op is not a match decides the result, and SetFormula is reported as
    /// SetVal. SetVal is also returned when the set is empty or every item is a match. Example:
    /// items [MatchWith, SetFormula, SetOption] give SetVal, because the loop stops at SetFormula;
    /// items [MatchWith, SetOption] give SetOption.
    /// </summary>
    public Enum_RuleFillOp FillOp
    {
        get
        {
            Enum_RuleFillOp eFillOp = Enum_RuleFillOp.esFillOpSetVal;
            foreach (ESRuleQry_FillItem oFillItem in m_oFillManner)
            {
                if (oFillItem.Op != Enum_RuleFillOp.esFillOpMatchWith)
                {
                    eFillOp = oFillItem.Op == Enum_RuleFillOp.esFillOpSetFormula ? Enum_RuleFillOp.esFillOpSetVal : oFillItem.Op;
                    break;
                }
            }
            return eFillOp;
        }
    }

    public int OptimizedManualSelection = 0;
    public bool Optimized = false;

    /// <summary>
    /// For procedure query rules the getter returns the base class's ExecCondSpec and ignores the
    /// value stored through the internal setter; other rule types return the stored value.
    /// </summary>
    public string ExecConSpec
    {
        get
        {
            if ((int)RuleType == (int)Enum_RuleType.eRuleProcedureQry)
            {
                return this.ExecCondSpec;
            }
            else
            {
                return m_ExecConSpec;
            }
        }
        internal set
        {
            m_ExecConSpec = value;
        }
    }
    
    
    public string StartCondSpec
    {
        get { return m_StartCondSpec; }

        internal set
        {
            m_StartCondSpec = value;
        }
    }
    public string StopCondSpec
    {
        get { return m_StopCondSpec; }
        internal set { m_StopCondSpec = value; }
    }

    public CESEnum_TimeUnit IntervalUnit = CESEnum_TimeUnit.tuMinute;
    
    public bool IsNullLock
    {
        get { return m_IsNullLock; }
        set { m_IsNullLock = value; }
    }
    public bool IsUnLock
    {
        get { return m_IsUnLock; }
        set { m_IsUnLock = value; }
    }
    public string StartCondText = "";
    public string StopCondText = "";
    

    /// <summary>
    /// Evaluated on each read by passing RuleSpec to ESQryRepo.hasPara.
    /// </summary>
    public bool HasCurUserParam
    {
        get
        {
            return ESQryRepo.hasPara(this.RuleSpec);
        }
    }

    public int CaxDocType = 0;
    public string CaxDtNames = "";
    public string CaxDts = "";
    /// <summary>
    /// Built from the destination table id, with a head-mark suffix for cross tables. Example:
    /// RttIdDest 12 on a plain table gives "T12"; on a cross table whose first head mark index is 0
    /// it gives "T12_0". The result is meaningful only after _PreCompile has set RttIdDest and
    /// DestTabStyle.
    /// </summary>
    public string DestTabLocalName
    {
        get
        {
            string szTabName = "T" + m_oFillManner.RttIdDest.ToString();
            if (m_oFillManner.DestTabStyle == CESEnum_TabStyle.cross)
            {
                szTabName = szTabName + "_" + m_oFillManner.GetFirstHeadMarkIndex().ToString();
            }
            return szTabName;
        }
    }

    public int PageSize = 0;

    /// <summary>
    /// getFinalAlias and ExecConSpec branch on RuleType, so changing it after construction alters
    /// column aliasing and condition lookup.
    /// </summary>
    public cRuleQry()
        : base()
    {
        this.RuleType = Enum_RuleType.eRuleQry;
    }

    /// <summary>
    /// Init loads the tables named in Dts. When a destination table is named, its style and id are
    /// copied into the fill set so that alias building and cross-table checks can use them later. A
    /// destination name missing from RtTables raises ESUserInputException. Name replacement runs
    /// last, once the tables are known.
    /// </summary>
    protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        Init(st, this.Dts, "", replaceDtName, replaceFldNames);
        if (!string.IsNullOrEmpty(m_oFillManner.DtNameDest))
        {
            // set task RtId
            ESRtTable oRtTable = this.RtTables.Item(m_oFillManner.DtNameDest);
            if (oRtTable == null)
            {
                throw new ESUserInputException(string.Format("The filling-into table [{0}] does not exist.", m_oFillManner.DtNameDest));
            }
            m_oFillManner.DestTabStyle = oRtTable.Style;
            m_oFillManner.RttIdDest = oRtTable.Id;
        }
        if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
        {
            _ReplaceNameInContent(replaceDtName, replaceFldNames);
        }
    }

    /// <summary>
    /// Rewrites table and field names in every stored expression. It does nothing when both
    /// replacement strings are empty. XML attributes are written back only when the rewrite changed
    /// them, and MakeDesc runs at the end so the stored description shows the new names.
    /// </summary>
    protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
    {
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
        {
            return;
        }
        base._ReplaceNameInContent(replaceDtName, replaceFldNames);
        m_oFillManner.ReplaceNameInExpr(replaceDtName, replaceFldNames);

        // ExecCondition
        if (!string.IsNullOrEmpty(this.ExecCondition))
        {
            this.ExecCondition = this.m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, this.ExecCondition);
        }

        // StartCondText
        if (!string.IsNullOrEmpty(this.StartCondText))
        {
            this.StartCondText = this.m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, this.StartCondText);
        }
        // StopCondText
        if (!string.IsNullOrEmpty(this.StopCondText))
        {
            this.StopCondText = this.m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, this.StopCondText);
        }
        // JoinCond
        if (!string.IsNullOrEmpty(this.JoinCond))
        {
            // LoadXml replaces the shared scratch document, so the join root is serialized back
            // into JoinCond before SortFlds is loaded into the same document.
            this.m_xmllUtil.LoadXml(this.JoinCond);
            XmlElement xmlJoinCond = this.m_xmllUtil.DocumentElement;
            string szExecExpr = "";
            string szRet = "";
            // The foreach casts each child to XmlElement, so a text or comment node directly under
            // the root throws InvalidCastException.
            foreach (XmlElement xmlJoin in xmlJoinCond.ChildNodes)
            {
                szExecExpr = xmlJoin.GetAttribute("left");
                szRet = this.m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, szExecExpr);
                if (szRet != szExecExpr)
                {
                    xmlJoin.SetAttribute("left", szRet);
                }
                szExecExpr = xmlJoin.GetAttribute("right");
                szRet = this.m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, szExecExpr);
                if (szRet != szExecExpr)
                {
                    xmlJoin.SetAttribute("right", szRet);
                }
            }
            this.JoinCond = xmlJoinCond.OuterXml;
        }

        // SortFlds
        if (!string.IsNullOrEmpty(this.SortFlds))
        {
            this.m_xmllUtil.LoadXml(this.SortFlds);
            XmlElement xmlSort = this.m_xmllUtil.DocumentElement;
            string szExecExpr = "";
            string szRet = "";
            foreach (XmlElement xmlNode in xmlSort.ChildNodes)
            {
                szExecExpr = xmlNode.GetAttribute("fld");
                szRet = this.m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, szExecExpr);
                if (szRet != szExecExpr)
                {
                    xmlNode.SetAttribute("fld", szRet);
                }
            }
            this.SortFlds = xmlSort.OuterXml;
        }
        // Dts is passed by ref, so the table list itself receives the new table name.
        ChangDtNameWithNewOne_(ref this.Dts, replaceDtName, false);
        MakeDesc();
    }

    /// <summary>
    /// Returns the execution spec XML as text. Any exception in the chain is caught and stored
    /// through SetErr with a prefix, and the method then returns an empty string, so callers must
    /// test for "" rather than catch. The steps run in a fixed order: precompile, optional CAX
    /// dictionary, SQL build, spec build, datasource and match attributes, and cross-head patching.
    /// </summary>
    public string GetSpec_(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "", bool onlyIncludeUsedDBTab = false)
    {
        string sRet = "";
        try
        {
            this._PreCompile(st, replaceDtName, replaceFldNames);

            // A CAX doc type above zero loads its data dictionary into the expression engine
            // before any expression is compiled.
            if (CaxDocType > 0)
            {
                this.m_oExp.SetCAXDD(CaxDocType, CaxFunc.GetCaxDD(CaxDocType));
            }

            string szSql = "";
            getSql(ref szSql, onlyIncludeUsedDBTab);
            XmlElement xmlRet = this.getSpec_(szSql, false, this.CaxDocType);

            // A non-zero DbType adds datasource details. For match fills it also names the temp
            // table and gives the " b.Fn= a.Fn" pairing text, so the match can be carried out from
            // the spec alone.
            if (this.DbType != 0)
            {
                xmlRet.SetAttribute("DBType", ((int)DbType).ToString());
                xmlRet.SetAttribute("dsName", getDsName());
                if (m_oFillManner.HasMatchOp)
                {
                    xmlRet.SetAttribute("hasMatchOp", "1");
                    xmlRet.SetAttribute("tempTabName", getTabAlias_(enum_fromTableType.tbTempTable, m_oFillManner.RttIdDest, ""));
                    xmlRet.SetAttribute("matchRtfIds", getMatchRtfIds());
                }
            }

            // For match fills, rn, cn and match field nodes are added to the spec, and each match
            // destination field id is appended to the comma list Rela.RelaRtfs.
            if (m_oFillManner.HasMatchOp)
            {
                addMatchFldNodes(ref xmlRet);
                foreach (ESRuleQry_FillItem oFillItem in m_oFillManner)
                {
                    if (oFillItem.Op == Enum_RuleFillOp.esFillOpMatchWith)
                    {
                        Pubfunc.f_appItemToList(oFillItem.RtfIdDest.ToString(), ref Rela.RelaRtfs, ",");
                    }
                }
            }

            // Cross-table head splitting may rewrite the SQL; the spec's "sql" attribute is set
            // only when the text actually changed.
            string szFromSql = szSql;
            procCrossHeadTabs(ref xmlRet, ref szFromSql);
            if (szFromSql != szSql)
            {
                xmlRet.SetAttribute("sql", szFromSql);
            }

            sRet = xmlRet.OuterXml;
        }
        catch (Exception ex)
        {
            this.SetErr("Error in cRuleQry.GetSpec_: " + ex.Message);
        }

        return sRet;
    }

    // 处理交叉表格的头部表格
    private void procCrossHeadTabs(ref XmlElement xmlExecSpec, ref string szSql)
    {
        int iTabId = 0;
        XmlElement xmlTabMap = null;
        int iFldId = 0;
        string szFldName = "";
        bool bHasCommHead = false;
        bool bHasRowHead = false;
        bool bHasColHead = false;
        string szHeadTabAlias = "";
        string szHeadTabAlias2 = "";

        // 检查每个交叉表格
        foreach (ESRtTable oTemp in this.RtTables)
        {
            if (oTemp.Style == CESEnum_TabStyle.cross)
            {
                iTabId = oTemp.Id;
                // Tables without a node under rtts are skipped.
                xmlTabMap = Pubfunc.getNode(xmlExecSpec, string.Format("rtts/t[@id='{0}']", iTabId));
                if (xmlTabMap == null)
                {
                    continue;
                }
                bHasCommHead = false;
                bHasRowHead = false;
                bHasColHead = false;
                getCrossHeadTypes(xmlExecSpec, iTabId, ref bHasCommHead, ref bHasRowHead, ref bHasColHead);
                if (bHasCommHead || bHasRowHead || bHasColHead)
                {
                    if (!bHasCommHead)
                    {
                        // 取表名
                        szHeadTabAlias = RulePubFunc.GetTabAlias_(enum_fromTableType.tbTempTable, this.RtId, iTabId, "", cstDBMS_SqlServer);
                        szHeadTabAlias2 = "";
                        // 替换掉只有行头的情况
                        if (bHasRowHead && !bHasColHead)
                        {
                            // Example: with alias X, every "X" in the SQL becomes "X_rn", field
                            // references included, so "X.F5" turns into "X_rn.F5".
                            szHeadTabAlias2 = szHeadTabAlias + "_rn";
                            szSql = szSql.Replace(szHeadTabAlias, szHeadTabAlias2);
                            xmlTabMap = Pubfunc.getNode(xmlExecSpec, string.Format("rtts/t[@id='{0}']", iTabId));
                            if (xmlTabMap != null)
                            {
                                xmlTabMap.SetAttribute("headMark", "1");
                            }
                        }
                        // 替换掉只有列头的情况
                        if (bHasColHead && !bHasRowHead)
                        {
                            szHeadTabAlias2 = szHeadTabAlias + "_cn";
                            szSql = szSql.Replace(szHeadTabAlias, szHeadTabAlias2);
                            xmlTabMap = Pubfunc.getNode(xmlExecSpec, string.Format("rtts/t[@id='{0}']", iTabId));
                            if (xmlTabMap != null)
                            {
                                xmlTabMap.SetAttribute("headMark", "2");
                            }
                        }
                        // 2节点拆成2个，增加节点
                        if (bHasRowHead)
                        {
                            if (bHasColHead)
                            {
                                // 替换节点
                                XmlElement xmlTemp_Root = Pubfunc.getNode(xmlExecSpec, "rtts");
                                xmlTemp_Root.RemoveChild(xmlTabMap);

                                // 节点1
                                XmlElement xmlTemp1 = m_xmllUtil.CreateElement("t");
                                xmlTemp1.SetAttribute("id", iTabId.ToString());
                                xmlTemp1.SetAttribute("name", oTemp.Name);
                                xmlTemp1.SetAttribute("headMark", "1");
                                xmlTemp1.SetAttribute("cn", "1");
                                xmlTemp_Root.AppendChild(xmlTemp1);
                                // 节点2
                                XmlElement xmlTemp2 = m_xmllUtil.CreateElement("t");
                                xmlTemp2.SetAttribute("id", iTabId.ToString());
                                xmlTemp2.SetAttribute("name", oTemp.Name);
                                xmlTemp2.SetAttribute("headMark", "2");
                                xmlTemp2.SetAttribute("rn", "1");
                                xmlTemp_Root.AppendChild(xmlTemp2);
                                // "#t"+id is a temporary prefix. Field references are first
                                // rewritten to "#tN_rn..." or "#tN_cn...", so the blanket
                                // replacement of the alias at the end does not touch them; the
                                // last Replace then turns the prefix back into the real alias.
                                // Example, alias A and id 4: a row-head "A.F7" becomes
                                // "#t4_rn.F7", the remaining "A" becomes "A_rn,A_cn", and "#t4"
                                // becomes "A", leaving "A_rn.F7".
                                szHeadTabAlias2 = "#t" + iTabId.ToString();
                                XmlElement xmlFldNodeHead = null;
                                // Walks backwards because AppendChild moves each node out of
                                // xmlTabMap, which would shift the indexes of a forward loop.
                                for (int iIdxFldNode = xmlTabMap.ChildNodes.Count - 1; iIdxFldNode >= 0; iIdxFldNode--)
                                {
                                    xmlFldNodeHead = (XmlElement)xmlTabMap.ChildNodes[iIdxFldNode];
                                    iFldId = Pubfunc.getNodeAttr(xmlFldNodeHead, "id", 0);
                                    szFldName = Pubfunc.getNodeAttr(xmlFldNodeHead, "name", "");
                                    // The id-0 "rn" marker goes to the row node. The id-0 "cn"
                                    // marker goes to the column node and is renamed "rn", with its
                                    // SQL references changed from .cn to .rn, so each split table
                                    // exposes its key as rn.
                                    if (iFldId == 0 && szFldName == "rn")
                                    {
                                        xmlTemp1.AppendChild(xmlFldNodeHead);
                                        szSql = szSql.Replace(szHeadTabAlias + ".rn", szHeadTabAlias2 + "_rn" + ".rn");
                                    }
                                    if (iFldId == 0 && szFldName == "cn")
                                    {
                                        xmlTemp2.AppendChild(xmlFldNodeHead);
                                        // 改字段名
                                        xmlFldNodeHead.SetAttribute("name", "rn");
                                        szSql = szSql.Replace(szHeadTabAlias + ".cn", szHeadTabAlias2 + "_cn" + ".rn");
                                    }
                                    // Real fields are sorted by HeadMark: 1 goes to the row node
                                    // and 2 to the column node. Fields with any other mark are not
                                    // moved and leave with the removed map node.
                                    if (oTemp.Fields.ContainsId(iFldId))
                                    {
                                        if (oTemp.Fields.ItemById(iFldId).HeadMark == 1)
                                        {
                                            xmlTemp1.AppendChild(xmlFldNodeHead);
                                            szSql = szSql.Replace(szHeadTabAlias + ".F" + iFldId.ToString(), szHeadTabAlias2 + "_rn" + ".F" + iFldId.ToString());
                                        }
                                        if (oTemp.Fields.ItemById(iFldId).HeadMark == 2)
                                        {
                                            xmlTemp2.AppendChild(xmlFldNodeHead);
                                            szSql = szSql.Replace(szHeadTabAlias + ".F" + iFldId.ToString(), szHeadTabAlias2 + "_cn" + ".F" + iFldId.ToString());
                                        }
                                    }
                                }
                                // Every remaining bare alias, such as the one in the from list,
                                // becomes the pair "alias_rn,alias_cn", so both head tables are
                                // selected from.
                                szSql = szSql.Replace(szHeadTabAlias, szHeadTabAlias + "_rn" + "," + szHeadTabAlias + "_cn");
                                szSql = szSql.Replace(szHeadTabAlias2, szHeadTabAlias);
                            }
                        }                        
                    }
                }
            }
        }
    }

    /// <summary>
    /// Sets the three flags by OR-ing over the field nodes under the table's map node. Id-0 nodes,
    /// the rn and cn markers, are skipped; HeadMark 1 marks a row head, 2 a column head and 0 a
    /// common head. All three flags stay false when the map node or the table is missing.
    /// </summary>
    private void getCrossHeadTypes(XmlElement xmlRuleXml, int iTabId, ref bool bHasCommHead, ref bool bHasRowHead, ref bool bHasColHead)
    {
        bHasCommHead = false;
        bHasRowHead = false;
        bHasColHead = false;
        XmlElement xmlTabMap = null;
        xmlTabMap = Pubfunc.getNode(xmlRuleXml, string.Format("rtts/t[@id='{0}']", iTabId));
        if (xmlTabMap == null)
        {
            return;
        }

        ESRtTable oRtTableSHead = this.RtTables.ItemById(iTabId);
        if (oRtTableSHead == null)
        {
            return;
        }

        // 交叉表格头子节点

        int iFldId = 0;
        ESRtField oRtField = null;
        foreach (XmlElement xmlFldNodeHead in xmlTabMap.ChildNodes)
        {
            iFldId = Pubfunc.getNodeAttr(xmlFldNodeHead, "id", 0);
            if (iFldId == 0)
            {
                // 是行列标识
                continue;
            }
            oRtField = oRtTableSHead.Fields.ItemById(iFldId);
            // 判断类型，rn列和cn列应该分离开
            bHasRowHead = bHasRowHead || (oRtField.Id == 0 ? false : oRtField.HeadMark == 1);
            bHasColHead = bHasColHead || (oRtField.Id == 0 ? false : oRtField.HeadMark == 2);
            bHasCommHead = bHasCommHead || (oRtField.Id == 0 ? false : oRtField.HeadMark == 0);
        }
    }

    /// <summary>
    /// Joins one pairing per match item. Example: match destination ids 3 and 7 give " b.F3= a.F3
    /// and  b.F7= a.F7", and no match items give "".
    /// </summary>
    private string getMatchRtfIds()
    {
        string szMatchRtfIds = "";
        long iCount = 0;
        foreach (ESRuleQry_FillItem oFillItem in m_oFillManner)
        {
            if (oFillItem.Op == Enum_RuleFillOp.esFillOpMatchWith)
            {
                string szRtfId = oFillItem.RtfIdDest.ToString();
                if (iCount != 0)
                {
                    szMatchRtfIds += " and ";
                }
                szMatchRtfIds += " b.F" + szRtfId + "= a.F" + szRtfId;
                iCount = 1;
            }
        }
        return szMatchRtfIds;
    }

    /// <summary>
    /// Ensures the rtts node and the destination t node exist, then appends an rn field node, plus
    /// a cn node when the destination is a pivot (a cross table whose first head mark index is 0).
    /// It then adds one f node per match item whose id is not yet present. The rn and cn nodes are
    /// appended without checking for existing ones. Elements come from m_xmllUtil, so xmlSql must
    /// belong to that same XmlDocument for AppendChild to accept them.
    /// </summary>
    private void addMatchFldNodes(ref XmlElement xmlSql)
    {
        XmlElement xmlRtts = (XmlElement)xmlSql.SelectSingleNode("rtts");
        if (xmlRtts == null)
        {
            xmlRtts = m_xmllUtil.CreateElement("rtts");
            xmlSql.AppendChild(xmlRtts);
        }

        int iTabId = m_oFillManner.RttIdDest;
        XmlElement xmlRtt = Pubfunc.getNode(xmlRtts, string.Format("t[@id='{0}']", iTabId));
        if (xmlRtt == null)
        {
            xmlRtt = m_xmllUtil.CreateElement("t");
            xmlRtt.SetAttribute("id", iTabId.ToString());
            xmlRtt.SetAttribute("name", m_oFillManner.DtNameDest);
            xmlRtts.AppendChild(xmlRtt);
        }

        XmlElement xmlRtf = null;

        xmlRtf = m_xmllUtil.CreateElement("f");
        xmlRtf.SetAttribute("id", "0");
        xmlRtf.SetAttribute("name", "rn");
        xmlRtt.AppendChild(xmlRtf);

        if (m_oFillManner.DestTabStyle == CESEnum_TabStyle.cross && m_oFillManner.GetFirstHeadMarkIndex() == 0)
        {
            xmlRtf = m_xmllUtil.CreateElement("f");
            xmlRtf.SetAttribute("id", "0");
            xmlRtf.SetAttribute("name", "cn");
            xmlRtt.AppendChild(xmlRtf);
        }

        int iFldId = 0;
        foreach (ESRuleQry_FillItem oFillItem in m_oFillManner)
        {
            if (oFillItem.Op == Enum_RuleFillOp.esFillOpMatchWith)
            {
                iFldId = oFillItem.RtfIdDest;
                xmlRtf = Pubfunc.getNode(xmlRtt, string.Format("f[@id='{0}']", iFldId));
                if (xmlRtf == null)
                {
                    xmlRtf = m_xmllUtil.CreateElement("f");
                    xmlRtf.SetAttribute("id", iFldId.ToString());
                    xmlRtf.SetAttribute("name", oFillItem.FldName);
                    xmlRtt.AppendChild(xmlRtf);
                }
            }
        }
    }

    /// <summary>
    /// Uses the data source of the first DB table; with no DB tables it returns "".
    /// </summary>
    private string getDsName()
    {
        if (this.DBTables.Count == 0)
        {
            return "";
        }
        return this.DBTables.Item(0).DsName(false);
    }

    /// <summary>
    /// The list names do not match the clauses they end up in: listIn_From is emitted after
    /// "where", listIn_Having after "group by" and listIn_Where after "having". dicIn_Sel maps
    /// alias to expression and dicFunc maps from-alias to table text. The parse steps run in this
    /// order because later ones read what earlier ones leave in the fill set and in these
    /// collections.
    /// </summary>
    private void getSql(ref string szSql, bool bOnlyUsedDBTab = false)
    {
        Dictionary<string, string> dicIn_Sel = new Dictionary<string, string>();
        Dictionary<string, string> dicFunc = new Dictionary<string, string>();
        List<string> listIn_From = new List<string>();
        List<string> listIn_Where = new List<string>();
        List<string> listIn_Having = new List<string>();
        List<string> listIn_Order = new List<string>();
        List<string> listIn_ReOrder = new List<string>();

        // 获取 父表
        this._getRelaDts();

        // 获取 select 字段
        getSql_parseSelect(ref dicIn_Sel, ref listIn_ReOrder, ref dicFunc);

        // 获取 order by
        getSql_parseOrder(listIn_Order);

        // 获取 from, where, having
        getSql_parseWhere(ref listIn_From, ref listIn_Where, ref dicFunc);
        getSql_getFrom(ref dicFunc, bOnlyUsedDBTab);
        getSql_procSysVar_case(ref dicFunc, ref listIn_From);
        getSql_getJoinRcId(ref listIn_From, dicFunc);

        // getSql_getGroupBy
        bool bDisU_GpBy = false;
        // Fills the group-by list and reports through bDisU_GpBy whether distinct, union or
        // grouping applies.
        getSql_getGroupBy(ref bDisU_GpBy, ref listIn_Having);

        // dis, union or groupby
        if (bDisU_GpBy && listIn_Order.Count > 0)
        {
            foreach (string szOrderSp in listIn_Order)
            {
                if (!listIn_Having.Contains(szOrderSp))
                {
                    listIn_Having.Add(szOrderSp.Replace(" desc", ""));
                }
            }
        }
        foreach (string szOrderSp in listIn_Order)
        {
            if (!listIn_ReOrder.Contains(szOrderSp))
            {
                listIn_ReOrder.Add(szOrderSp);
            }
            // With distinct, each sort expression is also selected. Example: "[T1].[Name] desc"
            // adds the key "ord_T1Name" with the value "[T1].[Name]". Two sort entries that reduce
            // to the same key make Dictionary.Add throw, and GetSpec_ reports that through SetErr.
            if (this.IsDistinct)
            {
                dicIn_Sel.Add("ord_" + szOrderSp.Replace(" desc", "").Replace(".", "").Replace("[", "").Replace("\"", "").Replace("]", ""), szOrderSp.Replace(" desc", ""));
            }
        }

        // 匹配回填条件
        if (m_oFillManner.HasMatchOp && !m_oFillManner.FillIfNotMatch)
        {
            if (this.DbType == cstDBMS_SqlServer)
            {
                getSql_addMatchCond(ref dicIn_Sel, ref dicFunc, ref listIn_From, ref listIn_Where, ref listIn_Having);
            }
        }

        // join Cond
        string szJoinSql = _getSql_JoinCondSql(dicFunc, listIn_From);

        // 拼 sql
        szSql = "select";

        // distinct
        if (this.IsDistinct)
        {
            szSql += " distinct";
        }

        // top N
        if (this.TopN > 0 && this.DBMSType2 != cstDBMS_PostgreSql)
        {
            szSql += " top " + this.TopN.ToString();
        }

        // field list
        szSql = szSql + " " + Set2String_(dicIn_Sel, ",", true, " as ", false);

        // table list
        if (dicFunc.Count > 0)
        {
            szSql += (" from " + Set2String_(dicFunc, ",", true, ((int)DbType == 0 ? " as " : " "), false));
        }
        if (!string.IsNullOrEmpty(szJoinSql))
        {
            szSql += ((dicFunc.Count == 0 ? " from " : ", ") + szJoinSql);
        }

        // where cond
        if (listIn_From.Count > 0)
        {
            szSql += " where " + Set2String_(listIn_From, " and ");
        }

        // group by
        if (listIn_Having.Count > 0)
        {
            szSql += " group by " + Set2String_(listIn_Having, ",");
        }

        // having
        if (listIn_Where.Count > 0)
        {
            szSql += " having " + Set2String_(listIn_Where, " and ");
        }

        // order by
        getSql_fillIfNotMatch(ref szSql, ref listIn_ReOrder);
        if (listIn_ReOrder.Count > 0)
        {
            szSql += " order by " + Set2String_(listIn_ReOrder, ",");
        }

        // limit N
        if (this.TopN > 0 && this.DBMSType2 == cstDBMS_PostgreSql)
        {
            szSql += " limit " + this.TopN.ToString();
        }
    }

    // 回填补空值条件处理
    private void getSql_fillIfNotMatch(ref string szFinalSql, ref List<string> listIn_ReOrder)
    {
        if (!m_oFillManner.HasMatchOp)
        {
            return;
        }
        if (!m_oFillManner.FillIfNotMatch)
        {
            return;
        }
        if (this.DbType != cstDBMS_SqlServer)
        {
            return;
        }

        string szOnCond = "";
        foreach (ESRuleQry_FillItem oFillItem in m_oFillManner)
        {
            if (oFillItem.Op == Enum_RuleFillOp.esFillOpMatchWith)
            {
                if (!string.IsNullOrEmpty(szOnCond))
                {
                    szOnCond += " and ";
                }
                szOnCond += string.Format("a.F{0}=b.F{1}", oFillItem.RtfIdDest.ToString(), oFillItem.RtfIdDest.ToString());
            }
        }

        szFinalSql = string.Format("select a.*,{3}(b.rn,0) as rn from ({0}) a left outer join {1} b on {2}",
            szFinalSql,
            getTabAlias_(enum_fromTableType.tbTempTable, m_oFillManner.RttIdDest, "")
            , szOnCond
            , SqlHelper.IsNullFunc(this.DBMSType2));
        for (int i = 0; i < listIn_ReOrder.Count; i++)
        {
            listIn_ReOrder[i] = "a." + listIn_ReOrder[i];
        }
    }

    /// <summary>
    /// Finds each call to the split function in the SQL text and registers the whole call as a from
    /// item under a unique alias. It then replaces the call in the text with alias.Item. The search
    /// name has the "dbo." prefix only when DBMSType2 is the SqlServer value.
    /// </summary>
    private void getSql_procFuncTable(ref string szFinalSql, ref Dictionary<string, string> dicFunc)
    {
        string[] aFuncs = new string[] { "dbo.fStringSplit" };
        if (this.DBMSType2 != cstDBMS_SqlServer)
        {
            aFuncs = new string[] { "fStringSplit" };
        }
        foreach (string szFuncName in aFuncs)
        {
            string szFindStr = szFuncName + "(";
            // The loop ends because each pass replaces one call with text that no longer contains
            // the search string.
            while (szFinalSql.IndexOf(szFindStr) > -1)
            {
                // 找表别名
                string funcTbl = "funcTbl";
                int iStart = 0;
                if (dicFunc.ContainsKey(funcTbl))
                {
                    iStart = 0;
                    funcTbl = "funcTbl" + iStart.ToString();
                    while (dicFunc.ContainsKey(funcTbl))
                    {
                        iStart++;
                        funcTbl = "funcTbl" + iStart.ToString();
                    }
                }
                int indexLeft = szFinalSql.IndexOf(szFindStr);
                // 找最后 右括号
                int num2 = szFinalSql.Length - 1;
                bool flag = false;
                int num3 = 0;
                for (int i = indexLeft + szFindStr.Length; i < szFinalSql.Length; i++)
                {
                    // Single quotes toggle a flag so that parentheses inside string literals are
                    // not counted; a doubled '' toggles twice and leaves the state unchanged. The
                    // depth reaches -1 at the call's own closing parenthesis.
                    if (szFinalSql[i] == '\'')
                    {
                        flag = !flag;
                    }
                    if (!flag)
                    {
                        if (szFinalSql[i] == '(')
                        {
                            num3++;
                        }
                        if (szFinalSql[i] == ')')
                        {
                            num3--;
                        }
                        if (num3 == -1)
                        {
                            num2 = i;
                            break;
                        }
                    }
                }
                // 替换
                if (DBMSType2 != cstDBMS_SqlServer && DBMSType2 != cstDBMS_PlainFuncTable)
                {
                    dicFunc.Add(funcTbl, "table(" + szFinalSql.Substring(indexLeft, num2 + 1 - indexLeft) + ")");
                }
                else
                {
                    dicFunc.Add(funcTbl, szFinalSql.Substring(indexLeft, num2 + 1 - indexLeft));
                }
                szFinalSql = szFinalSql.Substring(0, indexLeft) + funcTbl + ".Item" + szFinalSql.Substring(num2 + 1);
            }
        }
    }

    // 获取 select 信息
    private void getSql_parseSelect(ref Dictionary<string, string> dicIn_Sel, ref List<string> listIn_ReOrder, ref Dictionary<string, string> dicFunc)
    {
        string szExpSpec = "";
        string szExpTxt = "";
        string szFinalAlias = "";
        ClESRule.ESRuleDataType oBaseType;
        ESRuleQry_FillItem oFillItem = null;
        XmlElement xmlFldSpec;
        string szCaxDDS = "";
        // 字段
        foreach (ESRuleQry_FillItem oFillItem_in in m_oFillManner)
        {
            oFillItem = oFillItem_in;
            // SetFormula expressions are verified as strings, whatever the item's base type.
            oBaseType = (ClESRule.ESRuleDataType)(oFillItem.Op == Enum_RuleFillOp.esFillOpSetFormula ? CESEnum_BaseType.esBaseTypeString : oFillItem.BaseType);
            if (!m_oExp.Verify(oBaseType, oFillItem.Expr, ref szExpSpec))
            {
                throw new ESUserInputException(m_oExp.ErrDescription);
            }
            // GetSpec overwrites szExpSpec with its spec form and puts the SQL text for DbType
            // into szExpTxt.
            if (!m_oExp.GetSpec(szExpSpec, (int)DbType, ref szExpSpec, ref szExpTxt, ref szCaxDDS, false))
            {
                throw new ESUserInputException(m_oExp.ErrDescription);
            }

            // 处理函数表格
            getSql_procFuncTable(ref szExpTxt, ref dicFunc);

            // getSql_addMatchCond later reads ExprInSql to build the match conditions, so this
            // must be set first.
            oFillItem.ExprInSql = szExpTxt;

            // 设置字段别名
            szFinalAlias = getFinalAlias(oFillItem);

            // For a pivot destination (a cross table whose first head mark index is 0), match
            // items are not selected as columns, because the match goes through rn and cn instead.
            if (m_oFillManner.DestTabStyle != CESEnum_TabStyle.cross || m_oFillManner.GetFirstHeadMarkIndex() != 0 || oFillItem.Op != Enum_RuleFillOp.esFillOpMatchWith)
            {
                dicIn_Sel.Add(szFinalAlias, szExpTxt);
            }

            //字段的余下部分
            xmlFldSpec = m_xmllUtil.CreateElement("fld");
            xmlFldSpec.SetAttribute("finalSql", szExpTxt);
            // The spec XML is loaded into the shared document and its root is moved under the new
            // fld element before Add2AllExpr_ records it.
            m_xmllUtil.LoadXml(szExpSpec);
            xmlFldSpec.AppendChild(m_xmllUtil.DocumentElement);

            Add2AllExpr_(xmlFldSpec, "select");

            // HasAggregate is sticky: once any expression contains a group-by item it stays true,
            // and getSql_addMatchCond uses it to decide whether rn and cn join the group by.
            if (!m_oFillManner.HasAggregate)
            {
                m_oFillManner.HasAggregate = HasGroupByItem_(xmlFldSpec);
            }
            // Per-item sorting applies only while no dropdown sort expression is set; when one is
            // set, it alone orders the result.
            if (string.IsNullOrEmpty(m_oFillManner.DropdownOrdBy) && oFillItem.Ord != CESEnum_OrdType.eOrderByNone)
            {
                listIn_ReOrder.Add(szFinalAlias + (oFillItem.Ord == CESEnum_OrdType.eOrderByDesc ? " desc " : ""));
            }
        }
        // option 特殊情况
        if (FillOp == Enum_RuleFillOp.esFillOpSetOption || FillOp == Enum_RuleFillOp.esFillOpEditOption)
        {
            if (!string.IsNullOrEmpty(m_oFillManner.DropdownOrdBy))
            {
                oBaseType = (ClESRule.ESRuleDataType)(_getFldBaseType(m_oFillManner.DropdownOrdBy));
                if (!m_oExp.Verify(oBaseType, m_oFillManner.DropdownOrdBy, ref szExpSpec))
                {
                    throw new ESUserInputException(m_oExp.ErrDescription);
                }
                if (!m_oExp.GetSpec(szExpSpec, (int)DbType, ref szExpSpec, ref szExpTxt, ref szCaxDDS, false))
                {
                    throw new ESUserInputException(m_oExp.ErrDescription);
                }
                xmlFldSpec = m_xmllUtil.CreateElement("fld");
                xmlFldSpec.SetAttribute("finalSql", szExpTxt);
                m_xmllUtil.LoadXml(szExpSpec);
                xmlFldSpec.AppendChild(m_xmllUtil.DocumentElement);
                Add2AllExpr_(xmlFldSpec, "select");
                if (!m_oFillManner.HasAggregate)
                {
                    m_oFillManner.HasAggregate = HasGroupByItem_(xmlFldSpec);
                }
                szFinalAlias = szExpTxt;
                dicIn_Sel.Add(szFinalAlias, szFinalAlias);
                listIn_ReOrder.Add(szFinalAlias + (m_oFillManner.DropdownOrd == CESEnum_OrdType.eOrderByDesc ? " desc" : ""));
            }
        }
    }

    // 构造 select xx as YYY 中的 YYY
    private string getFinalAlias(ESRuleQry_FillItem oFillItem)
    {
        string szFinalAlias = "";
        if (RuleType == Enum_RuleType.eRuleQry || RuleType == Enum_RuleType.eRuleCaxQry)
        {
            szFinalAlias = "F" + oFillItem.RtfIdDest.ToString();
        }
        else
        {
            szFinalAlias = oFillItem.FldName;
        }
        if (this.DbType != cstDBMS_SqlServer)
        {
            return szFinalAlias;
        }
        szFinalAlias = SqlHelper.AddSquareBrackets(szFinalAlias, this.DBMSType2);
        return szFinalAlias;
    }

    /// <summary>
    /// Turns each sort node into a table-qualified SQL name with an optional " desc". MakeDesc
    /// reuses it, so the description shows the same names the SQL uses.
    /// </summary>
    private void getSql_parseOrder(List<string> listIn_Order)
    {
        if (!string.IsNullOrEmpty(this.SortFlds))
        {
            m_xmllUtil.LoadXml(this.SortFlds);
            string szSortFldName = "";
            string szTabName = "";
            string szFldName = "";

            foreach (XmlElement xmlSortNode in m_xmllUtil.DocumentElement.SelectNodes("//sort"))
            {
                szSortFldName = xmlSortNode.GetAttribute("fld");
                // The fld value must contain a dot; without one, Split('.')[1] throws
                // IndexOutOfRangeException.
                szTabName = szSortFldName.Split('.')[0];
                szFldName = szSortFldName.Split('.')[1];
                // When the table and field are both known in DBTables, the field's RealName is
                // used, with brackets removed for non-SqlServer DbType. Otherwise both parts are
                // bracketed as written.
                if (this.DBTables != null && this.DBTables.ContainsKey(szTabName))
                {
                    if (this.DBTables.Item(szTabName).Fields.ContainsKey(szFldName))
                    {
                        szFldName = this.DBTables.Item(szTabName).Fields.Item(szFldName).RealName;
                        if (DbType != cstDBMS_SqlServer)
                        {
                            szFldName = SqlHelper.RemoveBrackets(szFldName, this.DBMSType2);
                        }
                        szSortFldName = _AddSquareBrackets(szTabName) + "." + szFldName;
                    }
                    else
                    {
                        szSortFldName = _AddSquareBrackets(szSortFldName.Split('.')[0]) + "." + _AddSquareBrackets(szSortFldName.Split('.')[1]);
                    }
                }
                else
                {
                    szSortFldName = _AddSquareBrackets(szSortFldName.Split('.')[0]) + "." + _AddSquareBrackets(szSortFldName.Split('.')[1]);
                }
                listIn_Order.Add(szSortFldName + (xmlSortNode.GetAttribute("desc") == "1" ? " desc" : ""));
            }
        }
    }

    /// <summary>
    /// Combines FilterCond and JoinCond, verifies the result as a logical expression and translates
    /// it to SQL text. That text goes to listIn_From, which getSql emits after "where". When both
    /// are empty nothing is added.
    /// </summary>
    private void getSql_parseWhere(ref List<string> listIn_From, ref List<string> listIn_Where, ref Dictionary<string, string> dicFunc)
    {
        if (string.IsNullOrEmpty(this.FilterCond) && string.IsNullOrEmpty(this.JoinCond))
        {
            return;
        }
        m_oExp.FormDataIn = 0;
        string szAllCond = _CombineFilterAndJoin(this.FilterCond, this.JoinCond);
        string szExpSpec = "";
        if (!m_oExp.Verify(ESRuleDataType.kDataTypeLogic, szAllCond, ref szExpSpec))
        {
            throw new ESUserInputException(m_oExp.ErrDescription);
        }
        string szExpUseAlias = "";
        string szExpTxt = "";
        string szCaxDDS = "";
        if (!m_oExp.GetSpec(szExpSpec, (int)DbType, ref szExpUseAlias, ref szExpTxt, ref szCaxDDS, true))
        {
            throw new ESProgException("Error in getSql_parseWhere_");
        }
        getSql_procFuncTable(ref szExpTxt, ref dicFunc);

        if (!string.IsNullOrEmpty(szExpTxt))
        {
            listIn_From.Add(szExpTxt);
        }
        // CAX dictionary condition text goes to listIn_Where, which getSql emits after "having".
        if (!string.IsNullOrEmpty(szCaxDDS))
        {
            listIn_Where.Add(szCaxDDS);
        }

        // The alias form of the spec, not the SQL text, is what gets recorded under "where".
        Add2AllExpr_(szExpUseAlias, "where");
    }

    // 匹配回填条件处理
    private void getSql_addMatchCond(ref Dictionary<string, string> dicIn_Sel, ref Dictionary<string, string> dicFunc, ref List<string> listIn_From, ref List<string> listIn_Where, ref List<string> listIn_Having)
    {
        if (!m_oFillManner.HasMatchOp || m_oFillManner.FillIfNotMatch)
        {
            return;
        }
        string szTmpTabAlias = getTabAlias_(enum_fromTableType.tbTempTable, m_oFillManner.RttIdDest, "");
        bool bIsPivot = false;
        bIsPivot = m_oFillManner.DestTabStyle == CESEnum_TabStyle.cross && m_oFillManner.GetFirstHeadMarkIndex() == 0;

        // 构造select
        string szKeyAlias = szTmpTabAlias + ".rn";
        // rn from the temp table is selected under the key "rn". It joins the group by when
        // aggregates or having conditions exist, since a grouped query can only select grouped
        // columns.
        dicIn_Sel.Add("rn", szKeyAlias);
        if (m_oFillManner.HasAggregate || listIn_Where.Count > 0)
        {
            listIn_Having.Add(szKeyAlias);
        }

        string szKeyAlias2;
        if (bIsPivot)
        {
            szKeyAlias2 = szTmpTabAlias + ".cn";
            dicIn_Sel.Add("cn", szKeyAlias2);
            if (m_oFillManner.HasAggregate || listIn_Where.Count > 0)
            {
                listIn_Having.Add(szKeyAlias2);
            }
        }

        // 构造 from
        if (!dicFunc.ContainsKey(szTmpTabAlias))
        {
            dicFunc.Add(szTmpTabAlias, szTmpTabAlias);
        }

        // 构造 where
        string szSwcRtfFormal = "";
        string szWhereFormal = "";
        foreach (ESRuleQry_FillItem oFillItem in m_oFillManner)
        {
            // Example: an item with destination field 5 and ExprInSql "T1.Code" gives
            // "T1.Code=<tmp>.F5", where the right side is wrapped by _AddIsNull when UseIsNull is
            // set. Locked items put the condition in having and the temp column in the group by;
            // other items put it in where. Entries already present are skipped.
            if (oFillItem.Op == Enum_RuleFillOp.esFillOpMatchWith)
            {
                szSwcRtfFormal = szTmpTabAlias + ".F" + oFillItem.RtfIdDest.ToString();
                if (UseIsNull)
                {
                    _AddIsNull(oFillItem.BaseType, this.DBMSType2, ref szSwcRtfFormal);
                }
                szWhereFormal = oFillItem.ExprInSql + "=" + szSwcRtfFormal;
                if (oFillItem.Locked)
                {
                    if (!listIn_Where.Contains(szWhereFormal))
                    {
                        listIn_Where.Add(szWhereFormal);
                    }
                    if (!listIn_Having.Contains(szSwcRtfFormal))
                    {
                        listIn_Having.Add(szSwcRtfFormal);
                    }
                }
                else if (!listIn_From.Contains(szWhereFormal))
                {
                    listIn_From.Add(szWhereFormal);
                }
            }
        }
    }

    /// <summary>
    /// Compiles the execution condition against this rule's tables. The text is copied into a local
    /// so that the ref call cannot change ExecCondition. An empty condition returns "" without
    /// compiling; the start and stop variants below follow the same pattern.
    /// </summary>
    internal string GetExecConSpec(CESTypeConnState conState, string replaceDtName = "", string replaceFldNames = "")
    {
        if (string.IsNullOrEmpty(this.ExecCondition))
        {
            return "";
        }
        string szSpec = this.ExecCondition;
        return this.GetConditonSpec_(conState, this.RtId, ref szSpec, this.Dts, replaceDtName, replaceFldNames, true);
    }

    internal string GetStartCondSpec(CESTypeConnState conState, string replaceDtName = "", string replaceFldNames = "")
    {
        if (string.IsNullOrEmpty(this.StartCondText))
        {
            return "";
        }
        string szSpec = this.StartCondText;
        return this.GetConditonSpec_(conState, this.RtId, ref szSpec, this.Dts, replaceDtName, replaceFldNames, true);
    }

    internal string GetStopCondSpec(CESTypeConnState conState, string replaceDtName = "", string replaceFldNames = "")
    {
        if (string.IsNullOrEmpty(this.StopCondText))
        {
            return "";
        }
        string szSpec = this.StopCondText;
        return this.GetConditonSpec_(conState, this.RtId, ref szSpec, this.Dts, replaceDtName, replaceFldNames, true);
    }

    /// <summary>
    /// Rebuilds RuleDesc from the current settings. All fixed wording comes from GetErrMsg codes,
    /// and the parts appear in a set order: tables, join, filter, sort, destination and fill
    /// settings, execution condition, start and stop conditions. CaxDtNames are appended to the
    /// table list.
    /// </summary>
    public void MakeDesc()
    {
        string szTabNames = this.Dts;
        Pubfunc.f_appItemToList(this.CaxDtNames, ref szTabNames, ",");
        szTabNames = "<" + szTabNames + ">";
        // Join
        string szJoinCond = "";
        if (!string.IsNullOrEmpty(this.JoinCond))
        {
            // The join text comes from getSql_ParseJoin_ and is shortened by _makeDesc_autoCut.
            szJoinCond = "<" + this.GetErrMsg(0x8B17) + this._makeDesc_autoCut(this.getSql_ParseJoin_(this.JoinCond)) + ">";
        }
        // Filter
        string szFilter = "";
        if (!string.IsNullOrEmpty(this.FilterCond))
        {
            szFilter = "<" + this.GetErrMsg(0x8B18) + this.FilterCond + ">";
        }
        // sort
        string szSort = "";
        if (!string.IsNullOrEmpty(this.SortFlds))
        {
            List<string> refItems = new List<string>();
            this.getSql_parseOrder(refItems);
            // Entries ending in " desc" drop those five characters and get one message suffix; the
            // others get another.
            szSort = "<" + this.GetErrMsg(0x8B30) + string.Join(", ", (
                from szFldTemp in refItems
                select (!szFldTemp.EndsWith(" desc") ? (szFldTemp + " " + this.GetErrMsg(0x8B15)) : (szFldTemp.Substring(0, szFldTemp.Length - 5) + " " + this.GetErrMsg(0x8B16)))).ToArray<string>()) + ">";
        }

        // Out
        string szDtOut = "";
        szDtOut = this.GetErrMsg(0x8B19) + szTabNames + this.GetErrMsg(0x8B1A);
        // The wording after the table list depends on whether any join or filter exists.
        if (string.IsNullOrEmpty(szJoinCond) && string.IsNullOrEmpty(szFilter))
        {
            szDtOut = szDtOut + this.GetErrMsg(0x8B1C);
        }
        else
        {
            szDtOut = szDtOut + this.GetErrMsg(0x8B1B);
        }
        string szReturn2 = cstSpace;
        string szReturn = System.Environment.NewLine;
        if (!string.IsNullOrEmpty(szJoinCond))
        {
            szDtOut = szDtOut + szReturn + szReturn2 + szJoinCond;
        }
        if (!string.IsNullOrEmpty(szFilter))
        {
            szDtOut = szDtOut + szReturn + szReturn2 + szFilter;
        }
        if (!string.IsNullOrEmpty(szSort))
        {
            szDtOut = szDtOut + szReturn + szReturn2 + szSort;
        }

        // in
        string szDtIn = "";
        string strExecCon = "";
        // The destination part appears only when a destination table is named; the fill set's Desc
        // supplies the fill settings text.
        if (!string.IsNullOrEmpty(this.FillManner.DtNameDest))
        {
            szDtIn = "<" + this.FillManner.DtNameDest + "> ";
            strExecCon = this.FillManner.Desc;
            szDtOut = szDtOut + szReturn + this.GetErrMsg(0x8B1D) + szDtIn + ":";
            szDtOut = szDtOut + szReturn + strExecCon;
        }

        // execCond
        string szExecCond = "";
        if (!string.IsNullOrEmpty(this.ExecCondition))
        {
            szExecCond = this.ExecCondition;
            szDtOut = szDtOut + szReturn + this.GetErrMsg(0x8B1E) + szReturn + szReturn2 + szExecCond;
        }

        // startTimeCond
        string szStartCond = "";
        if (!string.IsNullOrEmpty(this.StartCondText))
        {
            szStartCond = this.StartCondText;
            szDtOut = szDtOut + szReturn + this.GetErrMsg(0x8B34) + szReturn + szReturn2 + szStartCond;
        }

        // stopTimeCond
        string szStopCond = "";
        if (!string.IsNullOrEmpty(this.StopCondText))
        {
            szStopCond = this.StopCondText;
            szDtOut = szDtOut + szReturn + this.GetErrMsg(0x8B32) + szReturn + szReturn2 + szStopCond;
        }

        // xml
        XmlElement xmlDesc = m_xmllUtil.CreateElement("desc");
        xmlDesc.SetAttribute("txt", szDtOut);
        if (!string.IsNullOrEmpty(szTabNames))
        {
            _makeDesc_newRGBNode(ref xmlDesc, szTabNames, 255, 0, 0);
        }
        if (!string.IsNullOrEmpty(szJoinCond))
        {
            _makeDesc_newRGBNode(ref xmlDesc, szJoinCond, 192, 86, 0);
        }
        if (!string.IsNullOrEmpty(szFilter))
        {
            _makeDesc_newRGBNode(ref xmlDesc, szFilter, 0, 128, 0);
        }
        if (!string.IsNullOrEmpty(szSort))
        {
            _makeDesc_newRGBNode(ref xmlDesc, szSort, 192, 0, 86);
        }
        if (!string.IsNullOrEmpty(szDtIn))
        {
            _makeDesc_newRGBNode(ref xmlDesc, szDtIn, 0, 0, 255);
        }
        if (!string.IsNullOrEmpty(strExecCon))
        {
            _makeDesc_newRGBNode(ref xmlDesc, strExecCon, 0, 0, 255);
        }
        if (!string.IsNullOrEmpty(szExecCond))
        {
            _makeDesc_newRGBNode(ref xmlDesc, szExecCond, 0, 128, 0);
        }
        if (!string.IsNullOrEmpty(szStartCond))
        {
            _makeDesc_newRGBNode(ref xmlDesc, szStartCond, 0, 128, 0);
        }
        if (!string.IsNullOrEmpty(szStopCond))
        {
            _makeDesc_newRGBNode(ref xmlDesc, szStopCond, 0, 128, 0);
        }
        this.RuleDesc = xmlDesc.OuterXml;
    }

    /// <summary>
    /// Describes only the join and filter parts. When both exist, the join text is followed by a
    /// GetErrMsg connector, a newline and the filter in parentheses. It overwrites RuleDesc just as
    /// MakeDesc does.
    /// </summary>
    public void MakeDescLockExp()
    {
        string lockExp = "";
        if (!string.IsNullOrEmpty(this.JoinCond))
        {
            lockExp = this._makeDesc_autoCut(this.getSql_ParseJoin_(this.JoinCond));
        }

        string szFilter = "";
        if (!string.IsNullOrEmpty(this.FilterCond))
        {
            szFilter = this.FilterCond;
        }

        string szDtOut = "";
        string szReturn = System.Environment.NewLine;
        if (!string.IsNullOrEmpty(lockExp))
        {
            szDtOut = szDtOut + lockExp;
        }
        if (!string.IsNullOrEmpty(szFilter))
        {
            if (!string.IsNullOrEmpty(lockExp))
            {
                szDtOut = szDtOut + " " + this.GetErrMsg(0x18A2) + szReturn;
                szDtOut = szDtOut + "(" + szFilter;
                szDtOut = szDtOut + ")";
            }
            else
            {
                szDtOut = szDtOut + szFilter;
            }
        }

        XmlElement xmlDesc = m_xmllUtil.CreateElement("desc");
        xmlDesc.SetAttribute("txt", szDtOut);
        if (!string.IsNullOrEmpty(szDtOut))
        {
            _makeDesc_newRGBNode(ref xmlDesc, szDtOut, 0, 128, 0);
        }

        this.RuleDesc = xmlDesc.OuterXml;
    }
    /// <summary>
    /// Lists the sort order by destination column alias, in fill-item order, and returns "" unless
    /// IfReOrder is set. Example: items with field 3 ascending, field 5 unsorted and field 7
    /// descending give "F3,F7 desc".
    /// </summary>
    public string GetReOrder()
    {
        if (!m_oFillManner.IfReOrder)
        {
            return "";
        }
        ESRuleQry_FillItem oFillItem = null;
        string szOrder = "";

        for (int i = 0; i < m_oFillManner.Count; i++)
        {
            oFillItem = m_oFillManner[i];
            if (oFillItem.Ord != CESEnum_OrdType.eOrderByNone)
            {
                if (!string.IsNullOrEmpty(szOrder))
                {
                    szOrder += ',';
                }
                szOrder += ("F" + oFillItem.RtfIdDest.ToString());
                if (oFillItem.Ord == CESEnum_OrdType.eOrderByDesc)
                {
                    szOrder += " desc";
                }
            }
        }

        return szOrder;
    }

    /// <summary>
    /// Match items go only to matchFlds; all other items go to fillFlds, and also to lockFlds and
    /// setFormulaFlds where they apply. The string outputs are reset first, but showPic and
    /// showLink are only ever set to true, so the caller's incoming values remain when there is no
    /// picture or link field.
    /// </summary>
    public void GetInfo(ref string fillFlds, ref Enum_RuleFillOp fillOp, ref string setFormulaFlds, ref string lockFlds
        , ref bool showPic, ref bool showLink, ref string picFlds, ref string matchFlds)
    {
        fillFlds = "";
        lockFlds = "";
        setFormulaFlds = "";
        fillOp = FillOp;
        picFlds = "";
        matchFlds = "";
        ESRuleQry_FillItem oFillItem = null;
        string rtfId = "";
        for (int i = 0; i < m_oFillManner.Count; i++)
        {
            oFillItem = m_oFillManner[i];
            rtfId = "F" + oFillItem.RtfIdDest.ToString();
            if (oFillItem.Op == Enum_RuleFillOp.esFillOpMatchWith)
            {
                Pubfunc.f_appItemToList(rtfId, ref matchFlds, ",");
            }
            else
            {
                Pubfunc.f_appItemToList(rtfId, ref fillFlds, ",");

                if (oFillItem.Locked)
                {
                    Pubfunc.f_appItemToList(rtfId, ref lockFlds, ",");
                }

                if (oFillItem.Op == Enum_RuleFillOp.esFillOpSetFormula)
                {
                    Pubfunc.f_appItemToList(rtfId, ref setFormulaFlds, ",");
                }

                switch (oFillItem.BaseType)
                {
                    case CESEnum_BaseType.esBaseTypePic:
                        showPic = true;
                        Pubfunc.f_appItemToList(rtfId, ref picFlds, ",");
                        break;
                    case CESEnum_BaseType.esBaseTypeLink:
                        showLink = true;
                        break;
                    default:
                        break;
                }
            }
        }
    }

    /// <summary>
    /// Writes the rule's source settings as attributes, with booleans as "1" or "0" and enums as
    /// their integer values, and appends the fill set through SaveManner. The compiled specs such
    /// as ExecConSpec, StartCondSpec and StopCondSpec are not written.
    /// </summary>
    internal XmlElement ToXmlElement(XmlDocument xmlDoc)
    {
        XmlElement xmlRule = xmlDoc.CreateElement("Rule");
        xmlRule.SetAttribute("RuleName", this.RuleName);
        xmlRule.SetAttribute("RuleType", ((int)this.RuleType).ToString());
        xmlRule.SetAttribute("FilterCond", this.FilterCond);
        xmlRule.SetAttribute("Op", this.Op);
        xmlRule.SetAttribute("AppOrder", this.AppOrder.ToString());
        xmlRule.SetAttribute("DBType", ((int)this.DbType).ToString());
        xmlRule.SetAttribute("JoinCond", this.JoinCond);
        xmlRule.SetAttribute("SortFlds", this.SortFlds);
        xmlRule.SetAttribute("DTs", this.Dts);
        xmlRule.SetAttribute("InputVars", this.InputVars);
        xmlRule.SetAttribute("IsDistinct", this.IsDistinct ? "1" : "0");
        xmlRule.SetAttribute("TopN", this.TopN.ToString());
        xmlRule.SetAttribute("AppHide", this.AppHide ? "1" : "0");
        xmlRule.SetAttribute("AppMenu", this.AppMenu ? "1" : "0");
        xmlRule.SetAttribute("AppVBA", this.AppVBA ? "1" : "0");
        xmlRule.SetAttribute("ExecCondition", this.ExecCondition);

        xmlRule.SetAttribute("UseIsNull", this.UseIsNull ? "1" : "0");

        xmlRule.SetAttribute("CaxDocType", this.CaxDocType.ToString());
        xmlRule.SetAttribute("CaxDts", this.CaxDts);
        xmlRule.SetAttribute("CaxDtNames", this.CaxDtNames);

        xmlRule.SetAttribute("IsDistinctFromSelf", this.IsDistinctFromSelf ? "1" : "0");
        xmlRule.SetAttribute("hInterval", this.HInterval.ToString());
        xmlRule.SetAttribute("IntervalUnit", ((int)this.IntervalUnit).ToString());
        xmlRule.SetAttribute("StartCondText", this.StartCondText);
        xmlRule.SetAttribute("StopCondText", this.StopCondText);
        xmlRule.SetAttribute("StopCondJudgeAt", ((int)this.StopCondJudgeAt).ToString());
        xmlRule.SetAttribute("OptimizedManualSelection", this.OptimizedManualSelection.ToString());
        xmlRule.SetAttribute("Optimized", this.Optimized ? "1" : "0");
        xmlRule.SetAttribute("NotAddRcIdRel", this.NotAddRcIdRel ? "1" : "0");

        xmlRule.SetAttribute("PageSize", this.PageSize.ToString());

        xmlRule.SetAttribute("IsNullLock", this.IsNullLock ? "1" : "0");
        xmlRule.SetAttribute("IsUnLock", this.IsUnLock ? "1" : "0");

        xmlRule.SetAttribute("RuleRemark", this.RuleRemark);
        xmlRule.AppendChild(this.m_oFillManner.SaveManner(xmlDoc));

        return xmlRule;
    }
}
