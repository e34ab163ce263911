/*
 * Turns a change-form-state rule into an SQL UPDATE on the case table and wraps it in an XML spec.
 * _MakeRowForRuleSpec runs the steps in a fixed order: pre-compile, clear the expressions, build
 * the SQL in _getSql, record whether the parsed expressions use the current-time variable, then
 * fill the spec through getSpec_. _getSql combines FilterCond with the JoinCond XML into one WHERE
 * clause, gathers the FROM tables and join conditions, and limits every update to the case whose
 * RcId is the @rcId parameter. Usage chooses the pair of state and in-server flags to set. A
 * rename request rewrites table and field names in the filter, in JoinCond and in Dts.
 */
using System;
using System.Collections.Generic;
using ClESRule;
using System.Xml;
using ESTypeDesign;

namespace ESTypeDesign
{
    public class cRuleChgFormState : cRuleBase
    {
        /// <summary>
        /// Only _MakeRowForRuleSpec sets this flag, so it stays false until a spec has been built.
        /// </summary>
        private bool m_bTimeRelated = false;
        /// <summary>
        /// 是否包含表 Repcase, PHRecord, SubPHRecord ,WfLog 之一，如有，则该规则违法的参考时间。
        /// </summary>
        public bool TimeRelated
        {
            get
            {
                return this.m_bTimeRelated;
            }
        }

        //
        // 注意：以下的参考表名称之间，必须不能出现逗号, 现用空格作为间隔
        //
        public string Dts = "";

        public string JoinCond = "";
        /// <summary>
        /// Picks the SET clause in _getSql; any value other than the four handled there makes
        /// _getSql throw.
        /// </summary>
        public Enum_esExpUseFor Usage;

        public cRuleChgFormState()
        {
            // New rules of this kind default to the IS NULL handling.
            this.UseIsNull = true;
        }


        /// <summary>
        /// 预编译：初始化表达式环境，并按需替换表名和字段名
        /// </summary>
        /// <param name="st"></param>
        /// <param name="replaceDtName"></param>
        /// <param name="replaceFldNames"></param>
        protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
        {
            // Dts is the space-separated list of reference tables used to set up the expression
            // environment.
            this.Init(st, this.Dts, "", replaceDtName, replaceFldNames);

            if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
                this._ReplaceNameInContent(replaceDtName, replaceFldNames);
        }
        protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
        {
            // With nothing to rename, neither the base content, JoinCond nor Dts is touched.
            if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
                return ;

            base._ReplaceNameInContent(replaceDtName, replaceFldNames);

            if (!string.IsNullOrEmpty(this.JoinCond))
            {
                this.m_xmllUtil.LoadXml(this.JoinCond);
                XmlElement root = this.m_xmllUtil.DocumentElement;
                string left = "";
                string right = "";
                string expStr = "";
                // Each child element of the JoinCond root holds one join pair, and both sides go
                // through the same rename. An attribute is written back only when the rename
                // changed it.
                foreach (XmlElement ex in root.ChildNodes)
                {
                    left = ex.GetAttribute("left");
                    expStr = this.m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, left);
                    if (expStr != left)
                        ex.SetAttribute("left", expStr);

                    right = ex.GetAttribute("right");
                    expStr = this.m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, right);
                    if (expStr != right)
                        ex.SetAttribute("right", expStr);
                }
                // Serialises the edited document back, so JoinCond holds the renamed XML from now
                // on.
                this.JoinCond = root.OuterXml;
            }

            // Dts holds table names too, so it is renamed after the expressions.
            this.ChangDtNameWithNewOne_(ref this.Dts, replaceDtName);
        }

        /// <summary>
        /// 用于检查规则是否完整合法
        /// </summary>
        /// <param name="st"></param>
        /// <returns></returns>
        internal string _MakeRowForRuleSpec(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
        {
            try
            {
                this._PreCompile(st, replaceDtName, replaceFldNames);
                // Clears the expression set so _getSql can refill m_oAllExpr with only this
                // build's expressions, which the time-variable check then reads.
                this.ClearAllExpr_();

                //
                // 生成ADO SQL
                //
                string strSql = "";
                _getSql(ref strSql);

                //
                // 检查规则中是否包含时间变量
                //
                m_bTimeRelated = m_oUseSysVarNow(m_oAllExpr);

                //
                // 生成规则的Spec 
                //
                XmlElement oSpec = null;
                // The spec always records usedb=1 and carries the generated UPDATE in its sql
                // attribute.
                oSpec = this.m_xmllUtil.CreateElement("spec");
                oSpec.SetAttribute("usedb", "1");
                oSpec.SetAttribute("sql", strSql);

                this.getSpec_(ref oSpec, true, null, this.Usage);

                return oSpec.OuterXml;
            }
            catch (System.Exception ex)
            {
                // Any failure, including the input and usage exceptions thrown in _getSql, ends up
                // as a customised error and an empty spec.
                this.SetErr("Error in cRuleFormState.GetSpec_: " + ex.Message, CESEnum_ErrType.Customed);
                return "";
            }
        }

        private void _getSql(ref string strSql)
        {
            System.Collections.Generic.Dictionary<string, string> oTables = new System.Collections.Generic.Dictionary<string, string>();
            List<string> oCond_S = new List<string>();

            // Expressions here may read only the form's data.
            this.m_oExp.FormDataIn = 1; //这类规则只能用Form中的数据

            string filter = this._CombineFilterAndJoin(this.FilterCond, this.JoinCond);
            string MyWhere = "";
            bool bWithStat = false;

            // Parses the combined filter and join as one logic expression. Its SQL text comes back
            // in MyWhere, and bWithStat reports any statistic function.
            this._ParseExpression(ref this.m_oAllExpr, filter, ClESRule.ESRuleDataType.Logic_, ref MyWhere, ref bWithStat, "where");

            if (bWithStat == true)
                throw new ESUserInputException("Error in cRuleChgFormState._getSql: " + ResourceExternal.LoadResString(43603, "条件中不能使用统计函数"));

            // Wrapped in parentheses so that OR clauses inside it survive the later joining with "
            // and ".
            if (!string.IsNullOrEmpty(MyWhere))
                oCond_S.Add("(" + MyWhere + ")");

            //
            // 获取From表
            //
            this.getSql_getFrom(ref oTables, true);

            //
            // 获取AAABBBCCC=BBBAAACCC类型的条件
            //
            this.getSql_getJoinRcId(ref oCond_S, oTables);

            //
            // 要处理的表单变量
            //
            this.getSql_formVarInDB(ref oTables, ref oCond_S);


            // Built before the case table's alias is added to oTables.
            string sCondSqlForJoin = this._getSql_JoinCondSql(oTables, oCond_S);

            //
            // 最终主表
            //
            string ssAlias = this.getTabAlias_(enum_fromTableType.tbRepCase, 0, "");

            //将主表加入进去
            oTables.Add(ssAlias, cRuleBase.cst_SysTab_Repcases);


            //
            // 组合合成SQL语句
            //
            if (oCond_S.Count > 0)
            {
                // Example with alias a and one condition "(x>1)": the result is "where (x>1) and
                // a.RcId=@rcId". Every RcId system variable in the conditions is first turned into
                // a.RcId.
                MyWhere = "where " + this.Set2String_(oCond_S, " and ");
                MyWhere = MyWhere.Replace(cRuleBase.cst_SysVar_RcId, string.Format("{0}.RcId", ssAlias));
                MyWhere = MyWhere + string.Format(" and {0}.RcId=@rcId", ssAlias);
            }
            else
                MyWhere = string.Format("where {0}.RcId=@rcId", ssAlias);

            string sSet = "";
            // Each usage sets its own state flag to 1 and clears the matching in-server flag.
            switch (this.Usage)
            {
                case Enum_esExpUseFor.esLockExp:
                    sSet = "LockState=1,LockInServer=0";
                    break;
                case Enum_esExpUseFor.eslockDeleteExp:
                    sSet = "LockDeleteState=1,LockDeleteInServer=0";
                    break;
                case Enum_esExpUseFor.esHidExp:
                    sSet = "HidState=1,HidInServer=0";
                    break;
                case Enum_esExpUseFor.esNoticeWhere:
                    sSet = "NoticeState=1,SetNStateInServer=0";
                    break;
                default:
                    break;
            }

            if (string.IsNullOrEmpty(sSet))
                throw new ESProgException("Error in cRuleChgFormState: invalid usage (" + this.Usage.ToString() + ")");

            //
            // 产生联接表达式
            //
            // Repcase表同时在联接表达式中和设置属性中，所以要从From表中删除
            //
            if (this.DBMSType2 != CLDBCommon.DBMSTypes.Access)
            {
                // Outside Access the case table is already named as the UPDATE target, so it is
                // dropped from the FROM list to avoid listing it twice.
                if (oTables.ContainsKey(ssAlias))
                    oTables.Remove(ssAlias);
            }

            string cSQLString1 = this.Set2String_(oTables, ",", true, " as ", false);
            if (!string.IsNullOrEmpty(sCondSqlForJoin))
                cSQLString1 = cSQLString1 + (oTables.Count == 0 ? " " : ", ") + sCondSqlForJoin;

            if (this.DBMSType2 != CLDBCommon.DBMSTypes.Access)
            {
                // An empty table list leaves out the FROM clause entirely. In the Access form the
                // case table stays in the FROM list under its alias, and that alias is the UPDATE
                // target.
                strSql = string.Format("update {0} as {1} set {2} {3} {4}", cRuleBase.cst_SysTab_Repcases, ssAlias, sSet, cSQLString1 == "" ? "" : "from " + cSQLString1, MyWhere);
            }
            else
                strSql = string.Format("update {0} set {1} from {2} {3}", ssAlias, sSet, cSQLString1, MyWhere);
        }
    }
}
