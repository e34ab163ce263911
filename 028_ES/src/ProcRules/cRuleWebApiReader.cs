/*
 * Compiles a rule that calls a web API and writes the response into a runtime table. The compile
 * step resolves the destination table and can rename table and field references. It then builds an
 * XML spec holding up to two SQL queries. The request query (specReq) selects the expressions sent
 * as API parameters. The response query selects API response columns under F<id> keys, plus row
 * and column numbers when fill items match existing rows. Each query is collected into
 * dictionaries and lists and then joined into text, and each build starts with ClearAllExpr_ and
 * _getRelaDts. MakeDesc renders a coloured description of the rule, and GetSpec_Save writes its
 * settings out as XML.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

using Newtonsoft.Json;

using CLDBCommon;
using ClESRule;
using SpireHelper;

namespace ProcRules
{
    #pragma warning disable CS0108, CS0114
    /// <summary>
    /// One web-API reader rule: its public fields are the saved settings, and the compile methods
    /// turn them into spec XML and SQL.
    /// </summary>
    public class cRuleWebApiReader : cRuleBase
    {
        public int WebApiIdDest;
        /// <summary>
        /// Supplies the response tables and parent relations used while building the response
        /// query; the compile path reads it without a null check, so it must be set before GenSpec_
        /// runs.
        /// </summary>
        public ESWebApi WebApiDest;
        public bool IsDistinct;
        public bool IsDistinctFromSelf;
        /// <summary>
        /// Saved as hInterval together with IntervalUnit; it is not read elsewhere in this class.
        /// </summary>
        public int HInterval;
        public CESEnum_RuleQryStopCondJudgeAt StopCondJudgeAt;
        /// <summary>
        /// Zero or less adds no row limit; SQLite gets a trailing limit clause, every other DBMS a
        /// top clause right after select.
        /// </summary>
        public int TopN; // 接口响应是集合时，对集合中的数据进行过滤，提取前N行
        /// <summary>
        /// Request-side mapping: each item maps an expression to a web API request field id and
        /// feeds the specReq query.
        /// </summary>
        public ESRuleApi_FillManner FillMannerReq => m_fillMannerReq;
        /// <summary>
        /// Response-side fill set: it names the destination table and holds one item per
        /// destination field, each with an operation, expression and sort order.
        /// </summary>
        public ESRuleQry_FillSet FillManner => m_fillManner;

        /// <summary>
        /// Both fill sets are created once and never reassigned, so the read-only properties always
        /// return these same instances.
        /// </summary>
        private ESRuleApi_FillManner m_fillMannerReq = new ESRuleApi_FillManner();
        private ESRuleQry_FillSet m_fillManner = new ESRuleQry_FillSet();
        /// <summary>
        /// Dts is rewritten when names are replaced and shown in the description, while Dts_Resp is
        /// what _PreCompile hands to Init.
        /// </summary>
        public string Dts = "";
        public string Dts_Resp = "";
        /// <summary>
        /// XML whose root holds child elements with left and right attributes; both sides are
        /// rewritten on rename, and the whole text is parsed for the description.
        /// </summary>
        public string JoinCond = "";
        public string InputVars = ""; // 是DTs中引用的外部字段的表达式

        public string WebApiNameDest = "";
        public CESEnum_TimeUnit IntervalUnit = CESEnum_TimeUnit.tuMinute;
        public string StartCondText = ""; // 如果输入IntvStartCondText,则根据起始时限内起始条件成立来决定
        public string StopCondText = ""; // 如果输入IntvStopCondText,则在动作没有完成且封口了或到达IntvStopCondText成立时，強制终止。表达式可以含NOW()
        /// <summary>
        /// The three spec properties have internal setters and are not assigned in this class.
        /// </summary>
        public string StartCondSpec { get; internal set; }
        public string StopCondSpec { get; internal set; }
        /// <summary>
        /// Both lock flags are written to XML as "1" or "0".
        /// </summary>
        public bool IsNullLock { get; set; } = false;
        public bool IsUnLock { get; set; } = false;
        public string ExecCondition = "";
        public string ExecConSpec { get; internal set; }

        public cRuleWebApiReader()
        {
            // The rule type is fixed here, and GetSpec_Save writes it out as an integer.
            RuleType = Enum_RuleType.eRuleWebApiReader;
        }

        /// <summary>
        /// Local name of the destination table, built from the id _PreCompile stored: id 12 gives
        /// "T12", and a cross table whose first head mark index is 1 gives "T12_1".
        /// </summary>
        public string DestTabLocalName
        {
            get
            {
                string aby = "T" + FillManner.RttIdDest.ToString();
                if (FillManner.DestTabStyle == CESEnum_TabStyle.cross)
                {
                    aby += "_" + FillManner.GetFirstHeadMarkIndex().ToString();
                }
                return aby;
            }
        }

        public Enum_RuleFillOp FillOp // 返回第一个填入操作的种类。如果一个都没有则返回Enum_RuleFillOp.eRuleQryFillOp_setVal
        {
            get
            {
                // Match-with items are skipped and set-formula counts as set-value; for items
                // [MatchWith, SetFormula, SetOption] the result is esFillOpSetVal, and with no
                // non-match item the default stays.
                Enum_RuleFillOp result = Enum_RuleFillOp.esFillOpSetVal;
                foreach (ESRuleQry_FillItem oItem in FillManner)
                {
                    if (oItem.Op != Enum_RuleFillOp.esFillOpMatchWith)
                    {
                        result = oItem.Op == Enum_RuleFillOp.esFillOpSetFormula ? Enum_RuleFillOp.esFillOpSetVal : oItem.Op;
                        break;
                    }
                }
                return result;
            }
        }


        #region 【1、编译】

        /// <summary>
        /// Calls Init on the response table list, then resolves the destination table by name and
        /// copies its style and id into FillManner. DestTabLocalName, _downOnlyFix and
        /// _makeJsonEarlyResolutionNode read these values afterwards.
        /// </summary>
        protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
        {
            Init(st, Dts_Resp, "", replaceDtName, replaceFldNames);
            if (!string.IsNullOrEmpty(FillManner.DtNameDest))
            {
                var oT = RtTables.Item(FillManner.DtNameDest);
                if (oT == null)
                {
                    // A named destination table that is not among the runtime tables stops
                    // compilation with a user-input error.
                    throw new ESUserInputException(string.Format("The filling-into table [{0}] does not exist.", FillManner.DtNameDest));
                }
                FillManner.DestTabStyle = oT.Style;
                FillManner.RttIdDest = oT.Id;
            }

            // Renaming runs only when at least one replacement list is given, which
            // _ReplaceNameInContent checks again.
            if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
            {
                _ReplaceNameInContent(replaceDtName, replaceFldNames);
            }
        }

        protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
        {
            // With neither replacement given, nothing is touched, including the description.
            if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
            {
                return;
            }
            base._ReplaceNameInContent(replaceDtName, replaceFldNames);

            // Both fill sets rewrite their own expressions before the rule-level conditions below
            // are rewritten.
            FillManner.ReplaceNameInExpr(replaceDtName, replaceFldNames);
            FillMannerReq.m_replaceName(replaceDtName, replaceFldNames);

            if (!string.IsNullOrEmpty(ExecCondition))
            {
                ExecCondition = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, ExecCondition);
            }
            if (!string.IsNullOrEmpty(StartCondText))
            {
                StartCondText = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, StartCondText);
            }
            if (!string.IsNullOrEmpty(StopCondText))
            {
                StopCondText = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, StopCondText);
            }

            if (!string.IsNullOrEmpty(JoinCond))
            {
                // Loading the join XML into the shared m_xmllUtil document replaces whatever that
                // document held.
                m_xmllUtil.LoadXml(JoinCond);
                var oRoot = m_xmllUtil.DocumentElement;
                string s1 = "";
                string s2 = "";
                // Each join element gets its left and right expressions rewritten, and an
                // attribute is set only when the text actually changed; the root's outer XML then
                // replaces JoinCond.
                foreach (XmlElement oNode in oRoot.ChildNodes)
                {
                    s1 = oNode.GetAttribute("left");
                    s2 = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, s1);
                    if (s2 != s1) oNode.SetAttribute("left", s2);
                    s1 = oNode.GetAttribute("right");
                    s2 = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, s1);
                    if (s2 != s1) oNode.SetAttribute("right", s2);
                } 
                JoinCond = oRoot.OuterXml;
            }

            {
                // Dts is renamed first so that MakeDesc builds the description from the updated
                // names.
                ChangDtNameWithNewOne_(ref Dts, replaceDtName, false);
                MakeDesc();
            }
        }

        internal string GenSpec_(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
        {
            // Returns "<specs>" XML, or an empty string after SetErr when any step throws, so
            // callers see failure as an empty result.
            try
            {
                _PreCompile(st, replaceDtName, replaceFldNames);
                var oRoot = m_xmllUtil.CreateElement("specs");
                {
                    string s = "";
                    XmlElement oApi = null;
                    // The request spec is emitted only when request fields exist; it is marked
                    // usedb="0", and its sql attribute is set only when the built query is
                    // non-empty.
                    if (FillMannerReq.Count > 0)
                    {
                        oApi = m_xmllUtil.CreateElement("specReq");
                        oRoot.AppendChild(oApi);
                        oApi.SetAttribute("usedb", "0");
                        _getSql_upAndDown_(ref s);
                        if (!string.IsNullOrEmpty(s))
                        {
                            oApi.SetAttribute("sql", s);
                        }
                        getSpec_(ref oApi, false);
                    }
                    {
                        // s is cleared because it still holds the request query; the response spec
                        // is built from the response-side SQL.
                        s = "";
                        _getSql_downOnly_(ref s, st.dbmsType);
                        oApi = getSpec_(s);
                        // With match operations, the spec lists the destination table with rn, cn
                        // and the matched fields, and each matched destination field id is added
                        // to Rela.RelaRtfs.
                        if (FillManner.HasMatchOp)
                        {
                            _makeJsonEarlyResolutionNode(ref oApi);
                            foreach (ESRuleQry_FillItem oItem in FillManner)
                            {
                                if (oItem.Op == Enum_RuleFillOp.esFillOpMatchWith)
                                {
                                    Pubfunc.f_appItemToList(oItem.RtfIdDest.ToString(), ref Rela.RelaRtfs);
                                }
                            }
                        }

                        // A copy is passed so that the sql attribute is overwritten only when
                        // early resolution actually changed the query text.
                        string s2 = s;
                        _makeJsonEarlyResolutionSql(ref oApi, ref s2);
                        if (s2 != s)
                        {
                            oApi.SetAttribute("sql", s2);
                        }

                        oRoot.AppendChild(oApi);
                    }

                    return oRoot.OuterXml;
                }
            }
            catch (Exception ex)
            {
                SetErr("Error in cRuleQry.GetSpec_: " + ex.Message, CESEnum_ErrType.Customed, "");
                return "";
            }
        }

        // 事实：（1）HDB已经将跨表的RDB查询，转外交给匹配任务去完成了。所以，sql中的rn和cn不需要保留了，避免在跨表任务意义下的正确性下，产生别扭。
        // （2）rn和cn本身也会让目标程序扩展的时候，字段描述文件中易于产生混乱
        private void _makeJsonEarlyResolutionSql(ref XmlElement oRoot, ref string s)
        {
            // Walks the cross-style runtime tables that appear under rtts in the spec and checks
            // which head-mark groups their listed fields belong to. It then rewrites the
            // temp-table alias in the SQL and the rtts entries so that row-head fields and
            // column-head fields are read through separate _rn and _cn aliases.
            int topRttId = 0;
            XmlElement oT = null;
            int fId = 0;
            string fName = "";
            foreach (ESRtTable oTab in RtTables)
            {
                if (oTab.Style == CESEnum_TabStyle.cross)
                {
                    topRttId = oTab.Id;
                    oT = Pubfunc.getNode(oRoot, string.Format("rtts/t[@id='{0}']", topRttId));
                    if (oT != null)
                    {
                        bool cur = false;
                        bool r1 = false;
                        bool c1 = false;
                        // By argument position, c1 receives the head-mark-0 flag, cur the
                        // head-mark-1 flag and r1 the head-mark-2 flag.
                        _getPubFldExsitence(oRoot, topRttId, ref c1, ref cur, ref r1);
                        // Nothing is rewritten for a table none of whose listed fields carry any
                        // head mark.
                        if (c1 || cur || r1)
                        {
                            if (!c1)
                            {
                                string tTempAlias = RulePubFunc.GetTabAlias_(enum_fromTableType.tbTempTable, RtId, topRttId);
                                string sAlias = "";
                                // When only the head-mark-1 group is present, every occurrence of
                                // the alias, say A, becomes A_rn and the table node is tagged
                                // headMark 1; the next block does the same with _cn and headMark
                                // 2.
                                if (cur && !r1)
                                {
                                    sAlias = tTempAlias + "_rn";
                                    s = s.Replace(tTempAlias, sAlias);
                                    oT = Pubfunc.getNode(oRoot, string.Format("rtts/t[@id='{0}']", topRttId));
                                    if (oT != null) oT.SetAttribute("headMark", "1");
                                }
                                if (r1 && !cur)
                                {
                                    sAlias = tTempAlias + "_cn";
                                    s = s.Replace(tTempAlias, sAlias);
                                    oT = Pubfunc.getNode(oRoot, string.Format("rtts/t[@id='{0}']", topRttId));
                                    if (oT != null) oT.SetAttribute("headMark", "2");
                                }
                                if (cur)
                                {
                                    // When both groups are present, the single table node is
                                    // replaced by two nodes with the same id and name: one tagged
                                    // headMark 1 with cn="1", the other headMark 2 with rn="1".
                                    if (r1)
                                    {
                                        var oParent = Pubfunc.getNode(oRoot, "rtts");
                                        oParent.RemoveChild(oT);
                                        XmlElement oNew1 = m_xmllUtil.CreateElement("t");
                                        oNew1.SetAttribute("id", topRttId.ToString());
                                        oNew1.SetAttribute("name", oTab.Name);
                                        oNew1.SetAttribute("headMark", "1");
                                        oNew1.SetAttribute("cn", "1");
                                        oParent.AppendChild(oNew1);
                                        XmlElement oNew2 = m_xmllUtil.CreateElement("t");
                                        oNew2.SetAttribute("id", topRttId.ToString());
                                        oNew2.SetAttribute("name", oTab.Name);
                                        oNew2.SetAttribute("headMark", "2");
                                        oNew2.SetAttribute("rn", "1");
                                        oParent.AppendChild(oNew2);

                                        // A temporary name such as "#t7" holds rewritten
                                        // references so that the later alias replacement does not
                                        // touch them. A.F15 with head mark 1 becomes #t7_rn.F15, A
                                        // becomes A_rn,A_cn, and #t7 then turns back into A,
                                        // giving A_rn.F15.
                                        string atopTempName = "#t" + topRttId.ToString();
                                        XmlElement oF = null;
                                        // The loop runs backwards because AppendChild moves each
                                        // node out of oT's live child list; a forward loop would
                                        // skip the node after each one moved.
                                        for (int i = oT.ChildNodes.Count - 1; i >= 0; i--)
                                        {
                                            oF = (XmlElement)(oT.ChildNodes[i]);
                                            fId = Pubfunc.getNodeAttr(oF, "id", 0);
                                            fName = Pubfunc.getNodeAttr(oF, "name");
                                            // The synthetic rn field moves to the headMark-1 node,
                                            // and cn moves to the headMark-2 node and is renamed
                                            // rn there.
                                            if (fId == 0 && fName == "rn")
                                            {
                                                oNew1.AppendChild(oF);
                                                s = s.Replace(tTempAlias + ".rn", atopTempName + "_rn.rn");
                                            }
                                            if (fId == 0 && fName == "cn")
                                            {
                                                oNew2.AppendChild(oF);
                                                oF.SetAttribute("name", "rn");
                                                s = s.Replace(tTempAlias + ".cn", atopTempName + "_cn.rn");
                                            }
                                            // Fields with head mark 0 are not moved and stay on
                                            // the detached original node.
                                            if (oTab.Fields.ContainsId(fId))
                                            {
                                                if (oTab.Fields.ItemById(fId).HeadMark == 1)
                                                {
                                                    oNew1.AppendChild(oF);
                                                    // The lookahead (?!\d) keeps A.F1 from matching
                                                    // inside A.F12 when field 1 is rewritten.
                                                    s = Regex.Replace(s, Regex.Escape(tTempAlias + ".F" + fId.ToString()) + @"(?!\d)", atopTempName + "_rn.F" + fId.ToString());
                                                }
                                                if (oTab.Fields.ItemById(fId).HeadMark == 2)
                                                {
                                                    oNew2.AppendChild(oF);
                                                    s = Regex.Replace(s, Regex.Escape(tTempAlias + ".F" + fId.ToString()) + @"(?!\d)", atopTempName + "_cn.F" + fId.ToString());
                                                }
                                            }
                                        }
                                        s = s.Replace(tTempAlias, tTempAlias + "_rn," + tTempAlias + "_cn");
                                        s = s.Replace(atopTempName, tTempAlias);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        // bCurTab用于区分是否有字段不是行头的一部分
        private void _getPubFldExsitence(XmlElement oRoot, int topRttId, ref bool bCurTab, ref bool c1, ref bool r1)
        {
            // The flags are reset and then set by the first listed field with head mark 0, 1 or 2
            // respectively; once true they stay true. A missing table node or runtime table leaves
            // all three false.
            bCurTab = false;
            c1 = false;
            r1 = false;
            XmlElement oT = null;
            oT = Pubfunc.getNode(oRoot, string.Format("rtts/t[@id='{0}']", topRttId));
            if (oT == null) return;
            var oRtTable = RtTables.ItemById(topRttId);
            if (oRtTable == null) return;
            int fId = 0;
            ESRtField oFld = null;
            foreach (XmlElement oF in oT.ChildNodes)
            {
                fId = Pubfunc.getNodeAttr(oF, "id", 0);
                // Id 0 marks the synthetic rn and cn fields, which have no runtime field to look
                // up.
                if (fId == 0) continue;
                oFld = oRtTable.Fields.ItemById(fId);
                c1 |= (!c1 && oFld.Id != 0 && oFld.HeadMark == 1);
                r1 |= (!r1 && oFld.Id != 0 && oFld.HeadMark == 2);
                bCurTab |= (!bCurTab && oFld.Id != 0 && oFld.HeadMark == 0);
            }
        }

        private string _makeJoinConditionWithMatched()
        {
            // Builds the equality between b and a for every match-with item, e.g. fields 5 and 9
            // give " b.F5= a.F5 and  b.F9= a.F9"; i only marks whether an item has been written.
            string sJoinCont = "";
            long i = 0;
            foreach (ESRuleQry_FillItem oItem in FillManner)
            {
                if (oItem.Op == Enum_RuleFillOp.esFillOpMatchWith)
                {
                    string sRtfIdDest = oItem.RtfIdDest.ToString();
                    if (i != 0)
                    {
                        sJoinCont += " and ";
                    } sJoinCont += " b.F" + sRtfIdDest + "= a.F" + sRtfIdDest;
                    i = 1;
                }
            }

            return sJoinCont;
        }

        // 它在GetSql的过程中被调用，工作量较小
        // FillManner.RttIdDest内存放要填入的目标rtTable的ID
        private void _makeJsonEarlyResolutionNode(ref XmlElement oRoot)
        {
            // Ensures rtts holds a node for the destination table, adds the synthetic rn field to
            // it, and for a cross table whose first head mark index is 0 also adds cn. Then each
            // matched destination field is added once, found by its id.
            XmlElement oRtts = (XmlElement)(oRoot.SelectSingleNode("rtts"));
            if (oRtts == null)
            {
                oRtts = m_xmllUtil.CreateElement("rtts");
                oRoot.AppendChild(oRtts);
            }
            int nID = FillManner.RttIdDest;
            XmlElement oRtt = Pubfunc.getNode(oRtts, string.Format("t[@id='{0}']", nID));
            if (oRtt == null)
            {
                oRtt = m_xmllUtil.CreateElement("t");
                oRtt.SetAttribute("id", nID.ToString());
                oRtt.SetAttribute("name", FillManner.DtNameDest);
                oRtts.AppendChild(oRtt);
            }
            XmlElement oFld = null;
            oFld = m_xmllUtil.CreateElement("f");
            oFld.SetAttribute("id", "0");
            oFld.SetAttribute("name", "rn");
            oRtt.AppendChild(oFld);
            if (FillManner.DestTabStyle == CESEnum_TabStyle.cross)
            {
                if (FillManner.GetFirstHeadMarkIndex() == 0)
                {
                    oFld = m_xmllUtil.CreateElement("f");
                    oFld.SetAttribute("id", "0");
                    oFld.SetAttribute("name", "cn");
                    oRtt.AppendChild(oFld);
                }
            }
            int nRtfIdDest = 0;

            foreach (ESRuleQry_FillItem oItem in FillManner)
            {
                if (oItem.Op == Enum_RuleFillOp.esFillOpMatchWith)
                {
                    nRtfIdDest = oItem.RtfIdDest;
                    oFld = Pubfunc.getNode(oRtt, string.Format("f[@id='{0}']", nRtfIdDest));
                    if (oFld == null)
                    {
                        oFld = m_xmllUtil.CreateElement("f");
                        oFld.SetAttribute("id", nRtfIdDest.ToString());
                        oFld.SetAttribute("name", oItem.FldName);
                        oRtt.AppendChild(oFld);
                    }
                }
            }
        }

        private void _getSql_downOnly_(ref string s, DBMSTypes _dbType)
        {
            // Builds the response-side SELECT. The select keys, from tables, where, having,
            // group-by and order-by collections are filled by the calls below in a fixed order,
            // because the join and parent-relation helpers check the from dictionary filled just
            // before them.
            var oKeys0 = new Dictionary<string, string>();
            var oRela0 = new Dictionary<string, string>();
            var oColWheres = new List<string>();
            var oColHavings = new List<string>();
            var oColGroupBys = new List<string>();
            var oColOrderBys = new List<string>();
            ClearAllExpr_();
            _getRelaDts();
            _getSql_downOnly_setClause(ref oKeys0, ref oColOrderBys);
            getSql_getFrom(ref oRela0, true);
            _downOnlyParentReal(ref oColWheres, ref oColHavings, oRela0, _dbType);
            getSql_procSysVar_case(ref oRela0, ref oColWheres);
            getSql_getJoinApiTabRcId(ref oColWheres, oRela0, WebApiDest);

            bool isVague = false; // OracleSqlCompiler.ParseQuery中，被其间接调用的OracleSqlCompiler._CastToAggregate方法中有注释：判断当前句子是否存在模糊性，目前直接返回true
            getSql_getGroupBy(ref isVague, ref oColGroupBys);

            // Match conditions are pushed into where or having only for dbOda when unmatched rows
            // are not filled; the fill-if-not-match case is handled by _downOnlyFillback instead.
            if (FillManner.HasMatchOp && !FillManner.FillIfNotMatch && DbType == DBMSTypes.dbOda)
            {
                _downOnlyFix(ref oKeys0, ref oRela0, ref oColWheres, ref oColHavings, ref oColGroupBys);
            }

            string vJoinCondSQL = _getSql_JoinCondSql(oRela0, oColWheres);

            #region 【组装成一条SELECT语句】

            // Example for a non-SQLite DBMS with IsDistinct and TopN 10: "select distinct top 10
            // <keys> from <tables> where ... group by ... having ... order by ..."; on SQLite the
            // top part is omitted and " limit 10" is appended at the end.
            string vSql0 = "select";

            if (IsDistinct) vSql0 += " distinct";
            if (TopN > 0 && _dbType != DBMSTypes.dbSqlite) vSql0 += " top " + TopN;

            vSql0 += " " + Set2String_(oKeys0, ",", true, " as ", false);

            // From entries are joined with " as " between source and alias for dbOda and with a
            // space otherwise; the join-condition SQL follows after a comma, or after from when
            // there are no tables.
            if (oRela0.Count > 0) vSql0 += " from " + Set2String_(oRela0, ",", true, DbType == DBMSTypes.dbOda ? " as " : " ", false);
            if (!string.IsNullOrEmpty(vJoinCondSQL)) vSql0 += (oRela0.Count == 0 ? " from " : ", ") + vJoinCondSQL;

            if (oColWheres.Count > 0) vSql0 += " where " + Set2String_(oColWheres, " and ");
            if (oColGroupBys.Count > 0) vSql0 += " group by " + Set2String_(oColGroupBys, ",");
            if (oColHavings.Count > 0) vSql0 += " having " + Set2String_(oColHavings, " and ");

            // The fillback wrap happens before order by is appended, so the ordering applies to
            // the outer query.
            _downOnlyFillback(ref vSql0, ref oColOrderBys);

            if (oColOrderBys.Count > 0)
            {
                vSql0 += " order by " + Set2String_(oColOrderBys, ",");
            }

            if (TopN > 0 && _dbType == DBMSTypes.dbSqlite) vSql0 += " limit " + TopN;

            s = vSql0;

            #endregion
        }

        private void _downOnlyFix(ref Dictionary<string, string> oKeys0, ref Dictionary<string, string> oRela0, ref List<string> oColWheres, ref List<string> oColHavings, ref List<string> oColGroupBys)
        {
            #region 【处理匹配型操作】

            // 将“匹配并填入操作”的要求在select-clause中表现出来
            if (!FillManner.HasMatchOp) return;
            if (FillManner.FillIfNotMatch) return;

            string tableAlias = getTabAlias_(enum_fromTableType.tbTempTable, FillManner.RttIdDest, "");

            // Column numbers are needed only for a cross destination whose first head mark index
            // is 0, the same case in which _getSql_downOnly_setClause leaves matched fields out of
            // the select.
            bool isCross = FillManner.DestTabStyle == CESEnum_TabStyle.cross && FillManner.GetFirstHeadMarkIndex() == 0;

            string sRN = tableAlias + ".rn";
            // Dictionary.Add throws if a key "rn" or "cn" is already present among the selected
            // keys.
            oKeys0.Add("rn", sRN);         // 目标行号
            // When the query aggregates or has having clauses, rn and cn must also be grouped so
            // they stay valid select columns.
            if (FillManner.HasAggregate || oColHavings.Count > 0) oColGroupBys.Add(sRN);
            string sCN = "";
            if (isCross)
            {
                sCN = tableAlias + ".cn";    // 目标列号
                oKeys0.Add("cn", sCN);
                if (FillManner.HasAggregate || oColHavings.Count > 0) oColGroupBys.Add(sCN);
            }

            // The destination temp table is added to from once, keyed and aliased by the same
            // name.
            if (!oRela0.ContainsKey(tableAlias))
            {
                oRela0.Add(tableAlias, tableAlias);
            }

            string scritL = "";
            string scritE = "";
            foreach (ESRuleQry_FillItem oItem in FillManner)
            {
                if (oItem.Op == Enum_RuleFillOp.esFillOpMatchWith)
                {
                    // Each match item becomes "<item SQL>=<alias>.F<id>", with the column wrapped
                    // in a null check when UseIsNull is set.
                    scritL = tableAlias + ".F" + oItem.RtfIdDest.ToString();
                    if (UseIsNull) _AddIsNull(oItem.BaseType, DBMSType2, ref scritL);
                    scritE = oItem.ExprInSql + "=" + scritL;
                    // Locked items are compared in having and grouped by the destination column,
                    // others go to where; Contains keeps each condition from being added twice.
                    if (oItem.Locked)
                    {
                        if (!oColHavings.Contains(scritE)) oColHavings.Add(scritE);
                        if (!oColGroupBys.Contains(scritL)) oColGroupBys.Add(scritL);
                    }
                    else
                    {
                        if (!oColWheres.Contains(scritE)) oColWheres.Add(scritE);
                    }
                }
            }
            #endregion
        }

        private void _downOnlyFillback(ref string s, ref List<string> aCol0)
        {
            // Runs only for dbOda when match operations exist and unmatched rows are still to be
            // filled.
            if (!FillManner.HasMatchOp) return;
            if (!FillManner.FillIfNotMatch) return;
            if (DbType != DBMSTypes.dbOda) return;

            string sSrcSideQry = "";
            foreach (ESRuleQry_FillItem oItem in FillManner)
            {
                if (oItem.Op == Enum_RuleFillOp.esFillOpMatchWith)
                {
                    if (!string.IsNullOrEmpty(sSrcSideQry)) sSrcSideQry += " and ";
                    sSrcSideQry += string.Format("a.F{0}=b.F{1}", oItem.RtfIdDest.ToString(), oItem.RtfIdDest.ToString());
                }
            }

            // The built query becomes a subquery a, left-joined to the destination temp table b on
            // every matched field, e.g. "a.F5=b.F5 and a.F9=b.F9"; rows with no match get rn 0
            // through the DBMS null function.
            s = string.Format("select a.*,{3}(b.rn,0) as rn from ({0}) a left outer join {1} b on {2}", s, getTabAlias_(enum_fromTableType.tbTempTable, FillManner.RttIdDest, ""), sSrcSideQry, SqlHelper.IsNullFunc(DBMSType2));
            for (int i = 0; i < aCol0.Count; i++)
            {
                // Order-by expressions are prefixed with "a." so they refer to the columns of the
                // wrapped subquery.
                aCol0[i] = "a." + aCol0[i];
            }
        }

        private void _getSql_downOnly_setClause(ref Dictionary<string, string> oKeys0, ref List<string> oColOrderBys)
        {
            string scritSucc = "";
            string expr = "";
            string sBaseType = "";
            string aspecs = "";

            var fieldType = ESRuleDataType.eDataType_Null;

            // For each fill item, the expression is verified against the item's base type, or
            // against string for set-formula items, and then translated to SQL. The translated
            // text is stored in ExprInSql and selected under the key F<id>.
            foreach (ESRuleQry_FillItem oItem in FillManner)
            {
                fieldType = (ClESRule.ESRuleDataType)(oItem.Op != Enum_RuleFillOp.esFillOpSetFormula ? oItem.BaseType : CESEnum_BaseType.esBaseTypeString);
                // Verification or translation failure stops compilation with the expression
                // engine's error text.
                if (!m_oExp.Verify(fieldType, oItem.Expr, ref scritSucc)) throw new ESUserInputException(m_oExp.ErrDescription);
                if (!m_oExp.GetSpec(scritSucc, (int)DbType, ref expr, ref sBaseType, ref aspecs, false)) throw new ESUserInputException(m_oExp.ErrDescription);

                oItem.ExprInSql = sBaseType;
                string sExpEscaped = _getOneKeyWithQuotaProc(oItem);

                // Matched items of a cross destination whose first head mark index is 0 are kept
                // out of the select list; every other item is selected, and two items with the
                // same destination id make Add throw.
                if (FillManner.DestTabStyle != CESEnum_TabStyle.cross || FillManner.GetFirstHeadMarkIndex() != 0 || oItem.Op != Enum_RuleFillOp.esFillOpMatchWith)
                {
                    oKeys0.Add(sExpEscaped, sBaseType);
                }

                XmlElement ofld = m_xmllUtil.CreateElement("fld");
                ofld.SetAttribute("finalSql", sBaseType);
                // The expression XML is loaded into the shared document and attached under a fld
                // node that records the final SQL, so grouping analysis can inspect it.
                m_xmllUtil.LoadXml(expr);
                ofld.AppendChild(m_xmllUtil.DocumentElement);
                Add2AllExpr_(ofld, "select");
                // Aggregate detection is sticky: once any item contains a group-by item,
                // HasAggregate stays true for the rest of the items.
                if (!FillManner.HasAggregate)
                {
                    FillManner.HasAggregate = HasGroupByItem_(ofld);
                }
                // Per-item sorting is used only when no dropdown ordering expression is set, with
                // " desc " for descending items.
                if (string.IsNullOrEmpty(FillManner.DropdownOrdBy) && oItem.Ord != CESEnum_OrdType.eOrderByNone)
                {
                    oColOrderBys.Add(sExpEscaped + (oItem.Ord == CESEnum_OrdType.eOrderByDesc ? " desc " : ""));
                }
            }

            // For option fill operations, a dropdown ordering expression is selected under its own
            // SQL text as both key and alias and becomes the only order-by column.
            if (FillOp == Enum_RuleFillOp.esFillOpSetOption || FillOp == Enum_RuleFillOp.esFillOpEditOption)
            {
                if (!string.IsNullOrEmpty(FillManner.DropdownOrdBy))
                {
                    fieldType = (ClESRule.ESRuleDataType)(_getFldBaseType(FillManner.DropdownOrdBy));
                    if (!m_oExp.Verify(fieldType, FillManner.DropdownOrdBy, ref scritSucc)) throw new ESUserInputException(m_oExp.ErrDescription);
                    if (!m_oExp.GetSpec(scritSucc, (int)DbType, ref expr, ref sBaseType, ref aspecs, false)) throw new ESUserInputException(m_oExp.ErrDescription);

                    string sExpEscaped = sBaseType;
                    oKeys0.Add(sExpEscaped, sExpEscaped);
                    oColOrderBys.Add(sExpEscaped + (FillManner.DropdownOrd == CESEnum_OrdType.eOrderByDesc ? " desc" : ""));
                }
            }
        }

        // 生成取键名sKey的方法：Fn，其中n是列ID
        private string _getOneKeyWithQuotaProc(ESRuleQry_FillItem oItem)
        {
            // For destination field 15 the key is "F15", quoted as SqlHelper.AddSquareBrackets
            // decides for DBMSType2.
            string skey = "";
            skey = "F" + oItem.RtfIdDest.ToString();
            skey = SqlHelper.AddSquareBrackets(skey, DBMSType2);
            return skey;
        }

        private void _downOnlyGetFilterJoinCond(ref List<string> aColN0, ref List<string> aColN1)
        {
            // Filter and join conditions are combined into one logical expression over database
            // values only. Its translation yields where and having parts, which go to the two
            // given lists, and the full expression is recorded under "where".
            if (string.IsNullOrEmpty(FilterCond) && string.IsNullOrEmpty(JoinCond)) return;
            m_oExp.FormDataIn = (int)VarInDBType.cstOnlyDB;
            string expr = _CombineFilterAndJoin(FilterCond, JoinCond);
            string sBaseType = "";
            if (!m_oExp.Verify(ESRuleDataType.eDataType_Logical, expr, ref sBaseType))
            {
                throw new ESUserInputException(m_oExp.ErrDescription);
            }
            string s0 = "";
            string s1 = "";
            string s2 = "";
            if (!m_oExp.GetSpec(sBaseType, (int)DbType, ref s0, ref s1, ref s2, true))
            {
                throw new ESProgException("Error in getSql_parseWhere_");
            }
            if (!string.IsNullOrEmpty(s1)) aColN0.Add(s1);
            if (!string.IsNullOrEmpty(s2)) aColN1.Add(s2);
            Add2AllExpr_(s0, "where");
        }

        // 2019-03-08本方法用于增添父子数据表之间的实际关系数据，解决悬挂问题
        private void _downOnlyParentReal(ref List<string> aColN0, ref List<string> aColN1, Dictionary<string, string> oRela0, DBMSTypes _dbType)
        {
            // Only response tables that already appear in the from dictionary are considered,
            // compared after bracket quoting; with none, or with no parent relation between them,
            // nothing is added.
            ESWebApiTabs myTabs = new ESWebApiTabs();
            foreach (ESWebApiTab oTab in WebApiDest.ResponseTabs) if (oRela0.ContainsKey(SqlHelper.AddSquareBrackets(oTab.TabName, _dbType))) myTabs.Add(oTab);
            if (myTabs.Count == 0) return;
            string joinCond0 = WebApiDest.GetParentRela(myTabs);  // 如果这里使用了无关的表，那Where中引用它就可能出现了错误：重复的定义

            if (string.IsNullOrEmpty(joinCond0)) return;
            // The parent relation is parsed, verified as a logical expression over database
            // values, and split into where and having parts the same way as the filter condition.
            m_oExp.FormDataIn = (int)VarInDBType.cstOnlyDB;
            var joinCond = getSql_ParseJoin_(joinCond0);
            string joinCond1 = "";
            if (!m_oExp.Verify(ESRuleDataType.eDataType_Logical, joinCond, ref joinCond1))
            {
                throw new ESUserInputException(m_oExp.ErrDescription);
            }
            string s0 = "";
            string s1 = "";
            string s2 = "";
            if (!m_oExp.GetSpec(joinCond1, (int)DbType, ref s0, ref s1, ref s2, true))
            {
                throw new ESProgException("Error in _getSql_parseParentReal");
            }
            if (!string.IsNullOrEmpty(s1)) aColN0.Add(s1);
            if (!string.IsNullOrEmpty(s2)) aColN1.Add(s2);
            Add2AllExpr_(s0, "where");
        }

        #endregion

        #region 【2、运行时取sql】

        internal string GenExecConSpec_(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
        {
            // Each condition spec is empty when its text is empty; a copy is passed by reference
            // so the stored condition text is not changed by the call.
            if (string.IsNullOrEmpty(ExecCondition)) return "";
            string s = ExecCondition;
            return GetConditonSpec_(st, RtId, ref s, Dts, replaceDtName, replaceFldNames, true);
        }

        internal string GenStartCondSpec_(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
        {
            if (string.IsNullOrEmpty(StartCondText)) return "";
            string s = StartCondText;
            return GetConditonSpec_(st, RtId, ref s, Dts, replaceDtName, replaceFldNames, true);
        }

        internal string GenStopCondSpec_(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
        {
            if (string.IsNullOrEmpty(StopCondText)) return "";
            string s = StopCondText;
            return GetConditonSpec_(st, RtId, ref s, Dts, replaceDtName, replaceFldNames, true);
        }

        #endregion

        private void _getSql_upAndDown_(ref string s, bool formDataIn = false)
        {
            // Builds the request-side SELECT that yields one column per API request field. It has
            // no distinct, row limit or ordering. formDataIn widens the allowed variables beyond
            // database values and adds the form-variable tables and conditions.
            var oUpSideKeys = new Dictionary<string, string>();
            var oUpRelaTabs = new Dictionary<string, string>();
            var oUpWheres = new List<string>();
            var oUpHavings = new List<string>();
            var oUpGroupBys = new List<string>();
            m_oExp.FormDataIn = (formDataIn ? (int)VarInDBType.cstAll : (int)VarInDBType.cstOnlyDB);
            ClearAllExpr_();
            _getRelaDts();
            _getSql_upOnlyFillspecGetOneApiExpDescending(ref oUpSideKeys);
            _downOnlyGetFilterJoinCond(ref oUpWheres, ref oUpHavings);
            getSql_procSysVar_case(ref oUpRelaTabs, ref oUpWheres);
            getSql_getFrom(ref oUpRelaTabs, true);
            getSql_getJoinRcId(ref oUpWheres, oUpRelaTabs);
            if (formDataIn)
            {
                getSql_formVarInDB(ref oUpRelaTabs, ref oUpWheres);
            }
            bool isVague = false; // OracleSqlCompiler.ParseQuery中，被其间接调用的OracleSqlCompiler._CastToAggregate方法中有注释：判断当前句子是否存在模糊性，目前直接返回true
            getSql_getGroupBy(ref isVague, ref oUpGroupBys);
            // Example: request fields 3 and 4 give "select <expr3> as F3,<expr4> as F4 from ...
            // where ...".
            string s1 = "select ";
            s1 += Set2String_(oUpSideKeys, ",", true, " as ", false);
            if (oUpRelaTabs.Count > 0) s1 += " from " + Set2String_(oUpRelaTabs, ",", true, " as ", false);
            if (oUpWheres.Count > 0) s1 += " where " + Set2String_(oUpWheres, " and ");
            if (oUpGroupBys.Count > 0) s1 += " group by " + Set2String_(oUpGroupBys, ",");
            if (oUpHavings.Count > 0) s1 += " having " + Set2String_(oUpHavings, " and ");
            s = s1;
        }

        private void _getSql_upOnlyFillspecGetOneApiExpDescending(ref Dictionary<string, string> oUpSideKeys)
        {
            // Each request item is parsed with its base type, recorded as a fld node carrying its
            // expression, destination id, name and final SQL, and selected under F<destination
            // id>; a repeated destination id makes Add throw.
            int nCnt = FillMannerReq.Count;
            XmlElement oFld = null;
            string sBaseType = "";
            bool bIsNullSQL = false;
            XmlElement oExp_1 = null;
            CESType_RuleFillApi_Req oItem;
            string sApiKey = "";
            for (int i = 0; i < nCnt; i++)
            {
                oItem = FillMannerReq.Item(i);
                sApiKey = "F" + oItem.WebApiApiFIdDest.ToString();
                _ParseExpression(ref m_oAllExpr, oItem.Expr, (ClESRule.ESRuleDataType)oItem.BaseType, ref sBaseType, ref bIsNullSQL, ref oExp_1, "");
                oFld = m_xmllUtil.CreateElement("fld");
                oFld.SetAttribute("baseType", ((int)oItem.BaseType).ToString());
                oFld.SetAttribute("expr", oItem.Expr);
                oFld.SetAttribute("fldIdDest", oItem.WebApiApiFIdDest.ToString());
                oFld.SetAttribute("fldName", oItem.WebApiFldName);
                oFld.SetAttribute("finalSql", sBaseType);
                oFld.AppendChild(oExp_1);
                Add2AllExpr_(oFld, "select");
                oUpSideKeys.Add(sApiKey, sBaseType);
            }
        }

        public void MakeDesc()
        {
            // Builds a readable text of the rule from resource strings: sources, conditions, the
            // API call, request parameters, destination fill, then the execution, start and stop
            // conditions. It stores this text on a desc node as txt.
            string srctFmt = Dts;
            srctFmt = "<" + srctFmt + ">";
            string joinCond = "";
            if (!string.IsNullOrEmpty(JoinCond))
            {
                // The join condition is shown in parsed form, shortened by _makeDesc_autoCut,
                // while the filter condition is shown as entered.
                joinCond = "<" + GetErrMsg(35607) + _makeDesc_autoCut(getSql_ParseJoin_(JoinCond)) + ">";
            }
            string filterCond = "";
            if (!string.IsNullOrEmpty(FilterCond))
            {
                filterCond = "<" + GetErrMsg(35608) + FilterCond + ">";
            }

            string cond = "";
            cond = GetErrMsg(35609) + srctFmt + GetErrMsg(35610);
            // One of two resource strings is chosen depending on whether any join or filter
            // condition exists.
            if (string.IsNullOrEmpty(joinCond) && string.IsNullOrEmpty(filterCond))
            {
                cond += GetErrMsg(35612);
            }
            else
            {
                cond += GetErrMsg(35611);
            }
            string cstReturn = Environment.NewLine;
            if (!string.IsNullOrEmpty(joinCond)) { cond += cstReturn + cstSpace + joinCond; }
            if (!string.IsNullOrEmpty(filterCond)) { cond += cstReturn + cstSpace + filterCond; }
            string destWebApi = "<" + WebApiNameDest + ">";
            cond += cstRtn + ResourceExternal.LoadResString("85900", "按以下方式调用WebApi：") + destWebApi + ": ";
            string paramDest = ResourceExternal.LoadResString("85914", "请求参数：") + cstRtn + FillMannerReq.Desc;
            cond += cstRtn + paramDest;
            cond += cstRtn;
            string destTables = "";
            string destTableDesc = "";
            if (!string.IsNullOrEmpty(FillManner.DtNameDest))
            {
                destTables = "<" + FillManner.DtNameDest + "> ";
                destTableDesc = FillManner.Desc;
                cond += cstReturn + ResourceExternal.LoadResString("85913", "返回数据按以下方式填入") + destTables + ": ";
                cond += cstReturn + destTableDesc;
            }

            string cond1 = "";
            if (!string.IsNullOrEmpty(ExecCondition)) { cond1 = ExecCondition; cond += cstReturn + GetErrMsg(35614) + cstReturn + cstSpace + cond1; }

            string cond2 = "";
            if (!string.IsNullOrEmpty(StartCondText)) { cond2 = StartCondText; cond += cstReturn + GetErrMsg(35636) + cstReturn + cstSpace + cond2; }

            string cond3 = "";
            if (!string.IsNullOrEmpty(StopCondText)) { cond3 = StopCondText; cond += cstReturn + GetErrMsg(35634) + cstReturn + cstSpace + cond3; }
            {
                // Each highlighted segment gets a colour node: red for the sources, brown for the
                // join, green for the filter and the three conditions, blue for the API,
                // parameters and destination. The sources segment is never empty because it is
                // always wrapped in angle brackets.
                var oNew = m_xmllUtil.CreateElement("desc");
                oNew.SetAttribute("txt", cond);
                if (!string.IsNullOrEmpty(srctFmt)) _makeDesc_newRGBNode(ref oNew, srctFmt, 255, 0, 0);
                if (!string.IsNullOrEmpty(joinCond)) _makeDesc_newRGBNode(ref oNew, joinCond, 192, 86, 0);
                if (!string.IsNullOrEmpty(filterCond)) _makeDesc_newRGBNode(ref oNew, filterCond, 0, 128, 0);
                if (!string.IsNullOrEmpty(destWebApi)) _makeDesc_newRGBNode(ref oNew, destWebApi, 0, 0, 255);
                if (!string.IsNullOrEmpty(paramDest)) _makeDesc_newRGBNode(ref oNew, paramDest, 0, 0, 255);
                if (!string.IsNullOrEmpty(destTables)) _makeDesc_newRGBNode(ref oNew, destTables, 0, 0, 255);
                if (!string.IsNullOrEmpty(destTableDesc)) _makeDesc_newRGBNode(ref oNew, destTableDesc, 0, 0, 255);
                if (!string.IsNullOrEmpty(cond1)) _makeDesc_newRGBNode(ref oNew, cond1, 0, 128, 0);

                if (!string.IsNullOrEmpty(cond2)) _makeDesc_newRGBNode(ref oNew, cond2, 0, 128, 0);
                if (!string.IsNullOrEmpty(cond3)) _makeDesc_newRGBNode(ref oNew, cond3, 0, 128, 0);

                RuleDesc = oNew.OuterXml;
            }
        }

        // 必须要编译过的结果才能获取有价值的xml
        internal XmlElement GetSpec_Save(XmlDocument anu)
        {
            // The element is created in the caller's document, with booleans written as "1" or "0"
            // and enums as integers, and the two fill sets are appended as child nodes after the
            // attributes.
            var r = anu.CreateElement("Rule");
            r.SetAttribute("RuleName", RuleName);
            r.SetAttribute("RuleType", ((int)RuleType).ToString());
            r.SetAttribute("FilterCond", FilterCond);
            r.SetAttribute("Op", Op);
            r.SetAttribute("AppOrder", AppOrder.ToString());
            r.SetAttribute("DBType", ((int)DbType).ToString());
            r.SetAttribute("JoinCond", JoinCond);
            r.SetAttribute("DTs", Dts);
            r.SetAttribute("InputVars", InputVars);
            r.SetAttribute("IsDistinct", IsDistinct ? "1" : "0");
            r.SetAttribute("TopN", TopN.ToString());
            r.SetAttribute("AppHide", AppHide ? "1" : "0");
            r.SetAttribute("AppMenu", AppMenu ? "1" : "0");
            r.SetAttribute("AppVBA", AppVBA ? "1" : "0");
            r.SetAttribute("ExecCondition", ExecCondition);
            r.SetAttribute("UseIsNull", UseIsNull ? "1" : "0");
            r.SetAttribute("IsDistinctFromSelf", IsDistinctFromSelf ? "1" : "0");
            r.SetAttribute("hInterval", HInterval.ToString());
            r.SetAttribute("IntervalUnit", ((int)IntervalUnit).ToString());
            r.SetAttribute("StartCondText", StartCondText);
            r.SetAttribute("StopCondText", StopCondText);
            r.SetAttribute("StopCondJudgeAt", ((int)StopCondJudgeAt).ToString());
            r.SetAttribute("IsNullLock", IsNullLock ? "1" : "0");
            r.SetAttribute("IsUnLock", IsUnLock ? "1" : "0");

            r.SetAttribute("RuleRemark", RuleRemark);

            r.SetAttribute("WebApiNameDest", WebApiNameDest);

            r.AppendChild(FillManner.SaveManner(anu));
            r.AppendChild(FillMannerReq.m_SaveXml(anu));
            return r;
        }
    }
    #pragma warning restore CS0108, CS0114
}
