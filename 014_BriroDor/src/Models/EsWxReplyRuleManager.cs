/*
 * Manages WeChat reply rules stored in WxReplyRule, each with child fill rows in WxReplyFill.
 * Loading a rule also attaches its fill rows, ordered by OrdNo. Saving stamps the audit fields,
 * re-links the fill rows to the rule, and regenerates Spec through cRuleQry before inserting or
 * updating. Execute turns Spec and the message parameters into SQL through cRuleAgent, runs it,
 * and fills the reply template once per result row. Failures are reported through the shared Err
 * object, which callers check after each step.
 */
#region

using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data.Common;
using System.Linq;
using System.Text;
using BriroDor.Public;
using BriroDor.ValueObject;

#endregion

namespace BriroDor.Models
{
    /// <summary>
    ///     微信回复内容业务类
    /// </summary>
    public class EsWxReplyRuleManager : EsBOManager<EsWxReplyRule>
    {
        public EsWxReplyRuleManager(string db)
            : base(db, false)
        {
            TableName = "WxReplyRule";
            ViewName = "ViewWxReplyRule";
 
            // Only these columns are written on insert or update, so a rule property left out of
            // this list is never persisted.
            InsOrUpdFieldNames = "Name,Note,MpId,Spec,Filter,Dts,EndStrTemplate"
                                 + ",EndStrMatchRule,EndStrFrom,EndStrOrder,InputWxAttri,InputParams,TopN,SingleExpr,SingleRelaFilter"
                                 + ",AtLogin,Enabled,CreUId,CreUName,CreTime,UpdUId,UpdUName,UpdTime";

            FkTableName = "WxReplyFill";
            FkFldName = "RuleId";
            MainFldNameForUpdateId = "Name";
            FkFldNameForUpdateId = "RuleName";
            FkFldNames = "RuleId,RuleName,Name,Expr,OrdType,OrdNo,ColNo,DataType,AllowHtmlCode";

            // Child fill rows are removed and re-inserted on update, so the FillList passed to
            // Update replaces the stored set rather than merging into it.
            DeleteSubBeforeUpdate = true; //插入之前先删除子表记录
        }

        public IEnumerable<EsWxReplyRule> GetAll(int mpId)
        {
            return GetAll("MpId=@mpId", new { mpId = mpId }, "");
        }

        public override EsWxReplyRule GetOne(int id)
        {
            // Either step can set Err; in that case null is returned rather than a partly loaded
            // rule.
            EsWxReplyRule rule = base.GetOne(id);
            if (Err.ErrNumber != 0)
                return null;
            rule.FillList = getFillList(id);
            if (Err.ErrNumber != 0)
                return null;
            return rule;
        }

        /// <summary>
        ///     通过规则编号取得记录
        /// </summary>
        /// <param name="no"></param>
        /// <returns></returns>
        public EsWxReplyRule GetOneByNo(string no)
        {
            EsWxReplyRule rule = GetOneBy1Fld("No", no);
            if (Err.ErrNumber != 0)
                return null;
            rule.FillList = getFillList(rule.Id);
            if (Err.ErrNumber != 0)
                return null;
            return rule;
        }

        /// <summary>
        ///     取得一个没有输入属性的规则记录
        /// </summary>
        public EsWxReplyRule GetOneWithoutInputNo()
        {
            using (
                var conn =
                    new SqlConnection(GetConnString())
                )
            {
                conn.Open();
                // The first matching row is taken, and only when InputWxAttri is the empty string;
                // rules whose InputWxAttri is NULL do not match.
                string spec = "select id from " + TableName;
                spec += " where InputWxAttri='' ";
                var cmd = new SqlCommand(spec, conn);
                int id = 0;
                try
                {
                    // If no row matches, ExecuteScalar yields null and the int cast throws, so the
                    // catch returns null.
                    id = (int) cmd.ExecuteScalar();
                }
                catch
                {
                    return null;
                }
                finally
                {
                    // The connection is closed before GetOne runs the full load of that id.
                    conn.Close();
                }
                return GetOne(id);
            }
        }

        /// <summary>
        ///     更新或插入头表信息
        /// </summary>
        public bool Save(EsWxReplyRule replyRule, CESTypeConnState st)
        {
            replyRule.UpdUId = st.loginInfo.userId;
            replyRule.UpdUName = st.loginInfo.userName;
            replyRule.UpdTime = DateTime.Now;
            //重新确认子表中的rule id和rulename
            foreach (EsWxReplyFill d1 in replyRule.FillList)
            {
                d1.RuleId = replyRule.Id;
                d1.RuleName = replyRule.Name;
            }
            //保存前先进行特殊处理
            if (!beforeSave(replyRule, st)) return false;
            if (replyRule.Id == 0)
            {
                replyRule.CreUId = st.loginInfo.userId;
                replyRule.CreUName = st.loginInfo.userName;
                replyRule.CreTime = DateTime.Now;
                return Insert(replyRule, replyRule.Name, replyRule.FillList);
            }
            return Update(replyRule, replyRule.Id, replyRule.FillList);
        }

        /// <summary>
        ///     执行回复规则,根据消息取得一个组合字串
        /// </summary>
        /// <param name="replyRule"></param>
        /// <param name="paramMessage">提取的消息，参数与输入属性一一对应</param>
        /// <returns></returns>
        public string Execute(EsWxReplyRule replyRule, string paramMessage)
        {
            var ruleAgent = new cRuleAgent();
            //替换规则中的输入变量
            if (!string.IsNullOrEmpty(replyRule.InputParams))
                ruleAgent.InputVar = CopyInputVar(replyRule.InputParams, paramMessage);
            //执行该规则，并返回匹配的结果
            string sql = ruleAgent.getFinalSql_(replyRule.Spec, "", 0, "");
            string re = "";
            using (
                var conn =
                    DbProviderFactories.GetFactory(EsDbHelper.connProviderName).CreateConnection()) 
            {
                conn.ConnectionString = GetConnString();
                conn.Open();
                var cmd = conn.CreateCommand();
                cmd.CommandText = sql;
                DbDataReader dr = cmd.ExecuteReader();
                var replies = new StringBuilder();
                // When the query returns no rows, the result is the empty string.
                if (!dr.HasRows)
                {
                    re = "";
                }
                else
                {
                    while (dr.Read())
                    {
                        string reply = replyRule.ReplyContent;
                        foreach (EsWxReplyFill fd in replyRule.FillList)
                        {
                            if (string.IsNullOrEmpty(fd.Expr)) continue;
                            // Fill rows with an empty Expr are skipped here, just as genSpec
                            // leaves them out of the generated query; the columns it does produce
                            // are named after each fill row. Example: the template "Hi 【City】"
                            // with a row whose City is Paris gives "Hi Paris".
                            reply = reply.Replace("【" + fd.Name + "】", dr[fd.Name].ToString());
                        }
                        // Every reply, including the last, is followed by "@_@". Two rows give "Hi
                        // Paris@_@Hi Rome@_@".
                        replies.Append(reply + "@_@");
                    }
                    re = replies.ToString();
                }
                dr.Close();
                conn.Close();
            }
            return re;
        }

        private string CopyInputVar(string spec, string inp)
        {
            if (inp == null)
                inp = "";
            // Both strings split on single spaces and are paired by position. For spec "city day"
            // and input "Paris", the pairs are city=Paris and day=, so a missing word becomes an
            // empty value and extra input words are ignored.
            string[] specArr = spec.Split(' ');
            string[] inpArr = inp.Split(' ');
            string wxAttri, tmpVar;
            string re = "";
            for (int i = 0; i < specArr.Count(); i++)
            {
                wxAttri = specArr[i];
                tmpVar = "";
                if (i < inpArr.Count())
                    tmpVar = inpArr[i];
                // Each pair is added to the list through PubSet.AppItemToList with "@_@" as the
                // separator.
                re = PubSet.AppItemToList(wxAttri + "=" + tmpVar, re, "@_@", false);
            }
            return re;
        }

        private bool beforeSave(EsWxReplyRule replyRule, CESTypeConnState st)
        {
            var relaData = new EsRelaData();
            //生成对应的数据规则串
            replyRule.Spec = genSpec(replyRule, st, ref relaData);
            if (Err.HasError())
                return false;
            return true;
        }

        private string genSpec(EsWxReplyRule replyRule, CESTypeConnState st,
                               ref EsRelaData relaData)
        {
            string re = "";
            try
            {
                var rls = new cRuleQry();
                // The rule name is used as both the rule id and the rule name of the query
                // definition.
                rls.RuleId = replyRule.Name;
                rls.RuleName = replyRule.Name;
                rls.RuleType = Enum_RuleType.eRuleMessage;
                rls.FilterCond = replyRule.Filter;
                rls.Dts = replyRule.Dts;
                rls.IsDistinct = false;
                // A TopN of zero or less falls back to 5.
                rls.TopN = replyRule.TopN > 0 ? replyRule.TopN : 5;
                ESRuleQry_FillSet fill = rls.FillManner;
                // The fill set is cleared before it is rebuilt from FillList.
                fill.Clear();
                int ordNo = 0;
                foreach (EsWxReplyFill row in replyRule.FillList)
                {
                  if (string.IsNullOrEmpty(row.Expr)) continue;
                  // Numbering counts only fill rows that have an Expr. For fills A, B (empty Expr)
                  // and C, A gets 1 and C gets 2, and each also takes its number as its column
                  // position.
                  ordNo++;
                  fill.Add(ordNo, row.Name, row.Expr, Enum_RuleFillOp.esFillOpSetVal,
                             CESEnum_OrdType.eOrderByNone,
                             (short)ordNo, false, CESEnum_BaseType.esBaseTypeNText, 0);
                }
                re = rls.GetSpec_(st);
                // Errors from GetSpec_ are copied into Err, which beforeSave checks. A thrown
                // exception also lands in Err, and the method then returns "".
                if (rls.ErrNumber != 0)
                    Err.SetError(rls.ErrNumber, rls.ErrDescription);
            }
            catch (Exception ex)
            {
                Err.SetError(ex);
            }
            return re;
        }

        private IEnumerable<EsWxReplyFill> getFillList(int ruleId)
        {
            return getFillList("RuleId", ruleId);
        }

        private IEnumerable<EsWxReplyFill> getFillList(string fkFldName, Object masterId)
        {
            // The fill rows are read from FkTableName and sorted by OrdNo, which keeps template
            // columns in a stable order.
            return GetAll<EsWxReplyFill>(
                FkTableName,
                fkFldName + "=@masterId", new { masterId }, "OrdNo");
        }
    }
}
