/*
 * Builds the query specification and description for a rule of type eRuleDelCase, which selects
 * the RcId and WiId of records of a target record type; cRuleDelCases is its list type. GenSpec_
 * drives the work: _PreCompile sets up the expression state and applies any name replacement, then
 * GetSql_ runs twice, once per value of useDB. Each pass builds a query plus a backup query over
 * _wi tables, and each result is written into a spec element. MakeDesc produces the coloured
 * description stored in RuleDesc, and GetXmlRuleNode writes the rule's settings as attributes of a
 * Rule element.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace com.alvorio.elasticsearch.core
{
    public class cRuleDelCase : cRuleBase
    {
        ///<summary>
        ///目标的记录对象类的名称
        ///</summary>
        public string RtNameDest = "";
        /// <summary>
        /// Fixes RuleType so the base class and GetXmlRuleNode report this rule as eRuleDelCase.
        /// </summary>
        public cRuleDelCase()
        {
            RuleType = Enum_RuleType.eRuleDelCase;
        }        
        /// <summary>
        /// Initialises the expression context for RtIdDest with the replacement names. Only when a
        /// replacement is requested are names in the content rewritten and the description rebuilt,
        /// so RuleDesc matches the renamed content.
        /// </summary>
        protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
        {
            Init(st, "", RtIdDest, replaceDtName, replaceFldNames);//先进行表达式的名称替换，再先表达式
            if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
            {
                _ReplaceNameInContent(replaceDtName, replaceFldNames);
                MakeDesc();
            }
        }
        /// <summary>
        /// Returns the spec XML: a specs element holding a usedb=0 spec, a usedb=1 spec and, when
        /// ExecCond is set, a cond element with the linked condition's spec. Any exception sets an
        /// error and yields an empty string.
        /// </summary>
        internal string GenSpec_(CESTypeConnState connState, string replaceDtName = "", string replaceFldNames = "")
        {
            try
            {
                _PreCompile(connState, replaceDtName, replaceFldNames); //先进行表达式的名称替换，再先表达式

                System.Xml.XmlElement eSpecs = m_xmllUtil.CreateElement("specs");
                string sql = "";
                string sqlForPic = "";
                string sqlForLink = "";
                string baksql = "";
                System.Xml.XmlElement eSpec = null;

                //usedb=0
                eSpec = m_xmllUtil.CreateElement("spec");
                eSpecs.AppendChild(eSpec);
                eSpec.SetAttribute("usedb", "0");
                // GetSql_ assigns both sql and baksql on each call, so the second pass below
                // replaces the values from this one.
                this.GetSql_(ref sql, ref baksql,false);
                if (!string.IsNullOrEmpty(sql)) eSpec.SetAttribute("sql", sql);
                if (!string.IsNullOrEmpty(sqlForPic)) eSpec.SetAttribute("sqlForPic", sqlForPic);
                if (!string.IsNullOrEmpty(sqlForLink)) eSpec.SetAttribute("sqlForLink", sqlForLink);
                if (!string.IsNullOrEmpty(baksql)) eSpec.SetAttribute("baksql", baksql);

                // getSpec_ adds its own content to the same element after the SQL attributes are
                // set.
                this.getSpec_(ref eSpec, false);

                ////usedb=1
                eSpec = m_xmllUtil.CreateElement("spec");
                eSpecs.AppendChild(eSpec);
                eSpec.SetAttribute("usedb", "1");
                this.GetSql_(ref sql, ref baksql, true);
                if (!string.IsNullOrEmpty(sql)) eSpec.SetAttribute("sql", sql);
                if (!string.IsNullOrEmpty(sqlForPic)) eSpec.SetAttribute("sqlForPic", sqlForPic);
                if (!string.IsNullOrEmpty(sqlForLink)) eSpec.SetAttribute("sqlForLink", sqlForLink);
                if (!string.IsNullOrEmpty(baksql)) eSpec.SetAttribute("baksql", baksql);
                this.getSpec_(ref eSpec, true);


                ////处理关联规则 cond
                if (!string.IsNullOrEmpty(ExecCond))
                {
                    System.Xml.XmlNode eRule = eSpecs.AppendChild(m_xmllUtil.CreateElement("cond"));
                    // InnerXml parses the returned string as markup, so it must be well-formed
                    // XML.
                    eRule.InnerXml = GetExecCondSpec_(connState, replaceDtName, replaceFldNames);
                }

                return eSpecs.OuterXml;
            }
            catch (System.Exception ex)
            {
                SetErr("Error in cRuleInsDetail.GetSpec_: " + ex.Message, CESEnum_ErrType.Customed);
                return "";
            }
        }

        /// <summary>
        /// Builds two queries from shared table, join and filter collections: sql over the record
        /// tables, and baksql over the same tables with each of the rule's DBTables switched to its
        /// _wi form. The tables dictionary maps each key to a table name and is turned into the
        /// from list by Set2String_.
        /// </summary>
        private void GetSql_(ref string sql, ref string baksql, bool useDB = false)
        {
            Dictionary<string, string> tables = new Dictionary<string, string>();
            List<string> joins = new List<string>();
            List<string> filters = new List<string>();
            // Sets whether expressions read form data from the database before anything is parsed,
            // then clears expressions left from the previous pass.
            m_oExp.FormDataIn = useDB ? 1 : 0;
            ClearAllExpr_();

            GetSql_getCondition(ref joins, ref filters);
            getSql_procSysVar_case(ref tables, ref joins);
            bool hasRep = (tables.Count > 0); //若有rep表说明查询时无关联case表，else说明查询时关联了case表，要用别的办法取得wiid/rcid            
            string MainTableName = ""; //记录对象的表名
            // Takes the first key the dictionary yields, before getSql_getFrom can add more
            // tables.
            foreach (string sMainTable in tables.Keys) { MainTableName = sMainTable; break; }
            getSql_getFrom(ref tables, true); //只对主记录对象增加“as _ES_main”这样的别名
            getSql_getJoinRcId(ref joins, tables);
            //自定义变量t_xxx
            if(useDB) getSql_formVarInDB(ref tables, ref joins);
            {
                // This braced block runs in both passes; only the getSql_formVarInDB call above it
                // depends on useDB.
                string sMainTable =MainTableName;
                if (!hasRep)  //使用该规则的情况下，查询一定不包含Rep表
                {
                    // With no record table from the system variables, the repcases table is added
                    // under the key _Rep and becomes the source of RcId and WiId. If other tables
                    // were added meanwhile, it is joined to the first one through ExcelServerRCID;
                    // otherwise it is limited to the target record type, for example
                    // _Rep.RtId='R1' when RtIdDest is R1.
                    sMainTable = "_Rep";
                    if (tables.Count > 0)
                    {
                        string sFirst = "";
                        foreach (string s in tables.Keys) { sFirst = s; break; }
                        joins.Add(string.Format("{0}.RcId={1}.ExcelServerRCID", sMainTable, sFirst));
                    }
                    else
                    {
                        joins.Add(string.Format("{0}.RtId='{1}'", sMainTable, RtIdDest));
                    }
                    tables.Add(sMainTable,cRuleBase.cst_SysTab_Repcases);
                }
                // Both queries select RcId and WiId from the chosen main table, for example
                // _Rep.RcId,_Rep.WiId. Filters are appended to the joins with and, or start the
                // where clause when there are no joins.
                string s1 = string.Format("{0}.RcId,{0}.WiId", sMainTable);
                {
                    string sql_ = "select " + s1;
                    if (tables.Count > 0) sql_ += " from " + Set2String_(tables, ",", true);
                    if (joins.Count > 0) sql_ += " where " + Set2String_(joins, " and ");
                    if (filters.Count > 0) sql_ += (joins.Count > 0 ? " and " : " where ") + Set2String_(filters, " and ");
                    sql = sql_;

                    string sMainTable1 = ""; //记录对象的表名 rh
                    // Runs only after sql is built, because it rewrites the dictionary in place.
                    // Keys and joins stay the same; only the mapped table name of each matching
                    // entry changes to its _wi form.
                    foreach (ESDBTable t in DBTables)
                    {
                        sMainTable1 = _AddSquareBrackets(t.Name);
                        if (tables.ContainsKey(sMainTable1))
                        {
                            tables[sMainTable1] = _AddSquareBrackets(t.Name + "_wi");
                        }
                    }

                    string sql1 = "select " + s1;
                    if (tables.Count > 0) sql1 += " from " + Set2String_(tables, ",", true);
                    if (joins.Count > 0) sql1 += " where " + Set2String_(joins, " and ");
                    if (filters.Count > 0) sql1 += (joins.Count > 0 ? " and " : " where ") + Set2String_(filters, " and ");
                    baksql = sql1;
                }
            }
        }
        /// <summary>
        /// Parses FilterCond as a logic expression in where context. The node part goes to joins
        /// and the condition to filters, each only when non-empty, and an empty FilterCond adds
        /// nothing.
        /// </summary>
        private void GetSql_getCondition(ref List<string> joins, ref List<string> filters)
        {
            string sFltNoWhere = FilterCond;
            if (string.IsNullOrEmpty(sFltNoWhere)) return;
            string sRbNodeId = "";
            string sCond = "";
            _ParseExpression(ref m_oAllExpr, sFltNoWhere, ClESRule.ESRuleDataType.Logic, ref sRbNodeId, ref sCond, "where");
            if (!string.IsNullOrEmpty(sRbNodeId)) joins.Add(sRbNodeId);
            if (!string.IsNullOrEmpty(sCond)) filters.Add(sCond);
        }

        /// <summary>
        /// Assembles RuleDesc as a desc element whose txt attribute holds the full sentence:
        /// trigger text, message 35816, the target name in angle brackets, a line break and the
        /// where text. _makeDesc_ExecCond may extend sdesc through its ref argument and returns the
        /// part to colour, so it must run before txt is set. The where and condition colour nodes
        /// are added only when their text is non-empty; the target name node is always added.
        /// </summary>
        public void MakeDesc()
        {
            string sdesc = _makeDesc_uruleTrigger();
            string swhere = _makeDesc_where();
            string sRtName_Dest = "<" + RtNameDest + ">";

            sdesc += GetErrMsg(35816) + sRtName_Dest + ": ";
            sdesc += cRuleBase.cstRtn + swhere; //换行，再添加where内容

            string sExecCond = _makeDesc_ExecCond(ExecCond, ref sdesc);            

            System.Xml.XmlElement xmlDesc = m_xmllUtil.CreateElement("desc");
            xmlDesc.SetAttribute("txt", sdesc);
            _makeDesc_newRGBNode(ref xmlDesc, sRtName_Dest, 255, 0, 0);//红色  目标记录对象名称
            if (!string.IsNullOrEmpty(swhere))
            {
                _makeDesc_newRGBNode(ref xmlDesc, swhere, 0, 128, 0);//绿色
            }           
            if (!string.IsNullOrEmpty(sExecCond))
            {
                _makeDesc_newRGBNode(ref xmlDesc, sExecCond, 0, 128, 0);//绿色
            }
            RuleDesc = xmlDesc.OuterXml;
        }

        /// <summary>
        /// Writes the rule's settings as attributes of a new Rule element of the given document
        /// without appending it. Enums are written as their integer values and booleans as 1 or 0.
        /// </summary>
        internal System.Xml.XmlElement GetXmlRuleNode(System.Xml.XmlDocument x)
        {
            System.Xml.XmlElement ruleNode = x.CreateElement("Rule");
            ruleNode.SetAttribute("RuleName", RuleName);
            ruleNode.SetAttribute("RuleType", ((int)RuleType).ToString());            
            ruleNode.SetAttribute("FilterCond", FilterCond);
            ruleNode.SetAttribute("Op", Op);
            ruleNode.SetAttribute("AppOrder", AppOrder.ToString());
            ruleNode.SetAttribute("DBType", ((int)DbType).ToString());
            ruleNode.SetAttribute("RtNameDest", RtNameDest);
            ruleNode.SetAttribute("UseIsNull", UseIsNull ? "1" : "0");//以下增加于20160629，一次性增加7个字段的读取
            ruleNode.SetAttribute("AppHide", AppHide ? "1" : "0");
            ruleNode.SetAttribute("AppMenu", AppMenu ? "1" : "0");
            ruleNode.SetAttribute("AppVBA", AppVBA ? "1" : "0");
            ruleNode.SetAttribute("RuleRemark", RuleRemark);
            ruleNode.SetAttribute("ExecCond", ExecCond);            
            return ruleNode;
        }
    }

    /// <summary>
    /// Typed list of delete-case rules; it adds no members to BOList.
    /// </summary>
    public class cRuleDelCases : BOList<cRuleDelCase>
    {
        public cRuleDelCases()
        {
            
        }
    }
}
