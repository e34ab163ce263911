/*
 * Serves the template designer's edit dialogs for three kinds of rules (web API reader rules, web
 * API writer rules and stored-procedure rules), plus a helper that trims expressions when data
 * sets are removed. Each Get method loads the stored rule by id, or a fresh one when no id is
 * given. It then gathers the template, its data-set tables, the workflow steps the user can
 * operate, the parsed join conditions and the referenced database tables, and returns them
 * together through Api. Each Save method parses JSON from the request, copies the editable fields
 * onto the stored or fresh rule, and serializes the data-set ids and join conditions. It then adds
 * or updates the rule depending on whether a rule id was passed, and ends by clearing the template
 * cache for rtId. Every method opens its own repositories per call, so no state is shared between
 * requests.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;

using Newtonsoft.Json;
using System.Data;
using EsWeb.Utility;
using EsWeb.Models;
using ESBasic;
using ESCal3;
using ESCalCln10;

namespace EsWeb.Controllers
{
    [TmpDgn(Roles = "Admin,Designer")]
    [ValidateInput(false)]
    public partial class TmpDesignController : BaseApiController
    {
        #region  Web Api Ref

        /// <summary>
        /// 获取WEB API拉取对象
        /// </summary>
        /// <param name="ruleId">规则ID</param>
        /// <param name="rtId">数据模型ID</param>
        /// <returns></returns>
        public ApiResult GetWebApiReader(string ruleId, string rtId)
        {
            ESRtTableRepo eSRtTableRepo;
            eSRtTableRepo = new ESRtTableRepo();
            eSRtTableRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");
            // Loads every data-set table definition of the model rtId; the editor shows these as
            // the tables its formulas can choose from.
            ESRtTables eRts = eSRtTableRepo.GetAll(rtId, true, false, false, false);

            var ruleRepo = new cRuleWebApiReaderRepo();
            ruleRepo.Connect(st, "", "");
            // An empty ruleId means the dialog is creating a rule, so a blank reader rule is
            // returned instead of a database lookup.
            var rule = !string.IsNullOrEmpty(ruleId) ? ruleRepo.GetOne(ruleId) : new cRuleWebApiReader();
            if (rule == null)
                EchoError(ruleRepo);

            var wfRepo = new cWorkflowRepo();
            wfRepo.Connect(st, "", "");
            // Only the workflow steps the current user may operate on are offered for the rule's
            // WftIds selection.
            var wfs = wfRepo.GetWftsUserCanOperator(rtId); //工作流步骤


            var linkConds = new List<LinkCondParam>();
            // JoinCond is stored as XML; it is expanded into LinkCondParam objects so the client
            // receives structured conditions rather than raw XML.
            if (!string.IsNullOrWhiteSpace(rule.JoinCond))
                linkConds.AddRange(LinkCondParam.FromXml(rule.JoinCond));


            var tmpRepo = new cTmpRepo();
            tmpRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");
            var template = tmpRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);
            var dbTables = new ESDBTables();
            var dbTableRepo = new ESDBTableRepo();
            dbTableRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");

            // Dts holds comma-separated data-set ids, e.g. "12,15" becomes ["12","15"] and each id
            // is looked up in turn. An empty Dts splits into one empty entry.
            var dts = rule.Dts.Split(',');

            foreach (var dt in dts)
            {
                var table = dbTableRepo.GetOne(dt, true, true, false);
                // Ids whose lookup returns null are skipped, so a deleted table does not stop the
                // dialog from loading; the rule simply lists fewer DBTables.
                if (table != null)
                    rule.DBTables.Add(table);
            }

            // Fetches the web API model list through the helper, keyed by the rule's WebApiIdDest,
            // so the client can show the currently chosen destination API.
            var webApis = _GetWebApiTabs(rule.WebApiIdDest);

            return Api(new
            {
                webApis = webApis,                //webApi模型列表
                Rule = rule,
                Conds = linkConds,
                Tmp = template,
                Tabs = eRts,
                cWfTasks = wfs,
                FillMannerInfo = new FillMannerInfo(rule.FillManner)

            });
        }



        /// <summary>
        /// 保存WEB API规则
        /// </summary>
        /// <param name="ruleId">规则ID</param>
        /// <param name="rtId">数据模型ID</param>
        /// <returns></returns>
        public ApiResult SaveWebApiReader(string ruleId, string rtId)
        {
            // conds and tabs are parsed straight from the request, while rule and fillMannerInfo
            // are URL-decoded first; the client must encode only those two fields.
            var conds = this.Request["conds"].ToJsonObj<List<LinkCondParam>>();
            var tabs = this.Request["tabs"].ToJsonObj<List<RulesDsModel>>();
            var rule = HttpUtility.UrlDecode(this.Request["rule"]).ToJsonObj<cRuleWebApiReader>();
            var fillMannerInfo = HttpUtility.UrlDecode(this.Request["fillMannerInfo"]).ToJsonObj<FillMannerInfo>();


            var ruleRepo = new cRuleWebApiReaderRepo();
            ruleRepo.Connect(st, "", "");
            // Editing starts from the stored rule so that fields not copied below keep their
            // database values; a new rule starts from defaults.
            var eRule = !string.IsNullOrEmpty(ruleId) ? ruleRepo.GetOne(ruleId) : new cRuleWebApiReader();
            if (eRule == null)
                EchoError(ruleRepo);


            // A freshly created rule has no id yet, so its identity fields are set here; an
            // existing rule keeps its stored RuleType and RtId.
            if (string.IsNullOrWhiteSpace(eRule.RuleId))
            {
                eRule.RuleId = ruleId;
                eRule.RuleType = Enum_RuleType.eRuleWebApiReader;//为了和数据库兼容 所以使用 13
                eRule.RtId = rtId;
            }


            // Only this whitelist of fields is taken from the submitted rule; any other property
            // sent by the client is ignored.
            eRule.RuleName = rule.RuleName;
            eRule.WebApiIdDest = rule.WebApiIdDest;
            eRule.Op = rule.Op;
            eRule.IsDistinct = rule.IsDistinct;
            eRule.AppHide = rule.AppHide;
            eRule.AppMenu = rule.AppMenu;
            eRule.AppVBA = rule.AppVBA;
            eRule.TopN = rule.TopN;
            eRule.UseIsNull = rule.UseIsNull;
            eRule.IsNullLock = rule.IsNullLock;
            eRule.IsUnLock = rule.IsUnLock;
            eRule.WftIds = rule.WftIds;
            eRule.HInterval = rule.HInterval;
            eRule.IntervalUnit = rule.IntervalUnit;
            eRule.StopCondText = rule.StopCondText;
            eRule.StopCondJudgeAt = rule.StopCondJudgeAt;
            eRule.StartCondText = rule.StartCondText;
            eRule.IsDistinctFromSelf = rule.IsDistinctFromSelf;
            eRule.NotAddRcIdRel = rule.NotAddRcIdRel;
            eRule.RuleRemark = rule.RuleRemark;

            // ReSharper disable once PossibleNullReferenceException  
            eRule.FillMannerReq.Clear();
            // The task-selection fill list is replaced wholesale, cleared first, so entries from
            // the stored rule are not kept alongside the submitted ones. MakeDesc then rebuilds
            // its description from the new entries.
            eRule.FillMannerReq.AddRange(rule.FillMannerReq);//任务选择结果填充
            eRule.FillMannerReq.MakeDesc();

            // ReSharper disable once PossibleNullReferenceException  
            eRule.FillManner.Clear();
            // Order matters here: the direct-fill list is cleared, fillMannerInfo is bound to it,
            // and only then are the submitted fill entries appended, before MakeDesc(true) builds
            // the description.
            fillMannerInfo.Bind(eRule.FillManner);
            eRule.FillManner.AddRange(rule.FillManner);//直接填充
            eRule.FillManner.MakeDesc(true);

            // The selected data sets are stored back as comma-separated ids, e.g. tabs with Id 12
            // and 15 give "12,15". This is the same format the Get method splits apart.
            eRule.Dts = string.Join(",", tabs.Select(t => t.Id));
            // Join conditions go back to the XML form that GetWebApiReader parses with FromXml.
            eRule.JoinCond = LinkCondParam.ToXml(conds);
            eRule.FilterCond = rule.FilterCond;//过滤条件
            eRule.ExecCondition = rule.ExecCondition;//执行条件 XX

            // The rule's description is rebuilt after all fields are set, so it reflects the saved
            // values.
            eRule.MakeDesc();

            // The presence of the incoming ruleId, not the loaded rule, decides insert versus
            // update; the repository receives eRule by reference.
            var succ = string.IsNullOrWhiteSpace(ruleId)
                ? ruleRepo.Add(ref eRule)
                : ruleRepo.Update(ref eRule);
            if (!succ)
                EchoError(ruleRepo);

            // Clears cached template data for rtId so readers of the template pick up the changed
            // rule.
            CacheHelper.ClearTmpCache(rtId, st, Cache);

            return Api();
        }



        /// <summary>
        /// 获取WEB API推送对象
        /// </summary> 
        public ApiResult GetWebApiWriter(string ruleId, string rtId)
        {
            //工作流步骤
            var wfRepo = new cWorkflowRepo();
            // The writer dialog gathers the same supporting data as the reader dialog; only the
            // rule type and the absence of FillMannerInfo differ.
            wfRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            var wfs = wfRepo.GetWftsUserCanOperator(rtId);

            //表结构信息
            var tmpRepo = new cTmpRepo();
            tmpRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            var template = tmpRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);

            //模型表结构数据集规则信息
            var datatableRepo = new ESRtTableRepo();
            datatableRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            var eRts = datatableRepo.GetAll(rtId, true, false, false, false);

            //规则信息
            var ruleRepo = new cRuleWebApiWriterRepo();
            ruleRepo.Connect(st, "", "");
            // As in the reader, an empty ruleId yields a blank writer rule for a new entry.
            var rule = !string.IsNullOrEmpty(ruleId) ? ruleRepo.GetOne(ruleId) : new cRuleWebApiWriter();
            if (rule == null)
                EchoError(ruleRepo);


            //引用数据集表结构信息
            var dbTableRepo = new ESDBTableRepo();
            dbTableRepo.Connect(st, "", "");
            // Same comma-separated id format as the reader rule; ids with no matching table are
            // skipped.
            var dts = rule.Dts.Split(',');
            foreach (var dt in dts)
            {
                var table = dbTableRepo.GetOne(dt, true, true, false);
                if (table != null)
                    rule.DBTables.Add(table);
            }

            //联接条件引用的表结构信息
            var linkConds = new List<LinkCondParam>();
            if (!string.IsNullOrWhiteSpace(rule.JoinCond))
                linkConds.AddRange(LinkCondParam.FromXml(rule.JoinCond));

            //获取webApi模型
            var webApis = _GetWebApiTabs(rule.WebApiIdDest);

            // Unlike the reader response, no FillMannerInfo is returned; the writer's fill
            // settings travel only inside Rule.
            return Api(new
            {
                webApis = webApis,                //webApi模型列表
                Rule = rule,				//规则
                Conds = linkConds,               //联接条件
                Tmp = template,                //模板
                Tabs = eRts,  //公式选择的数据集
                cWfTasks = wfs                //工作流步骤
            });
        }


        /// <summary>
        /// 保存WEB API规则
        /// </summary> 
        public ApiResult SaveWebApiWriter(string ruleId, string rtId)
        {
            //联接条件
            var conds = this.Request["conds"].ToJsonObj<List<LinkCondParam>>();
            //入库数据集信息
            var tabs = this.Request["tabs"].ToJsonObj<List<RulesDsModel>>();
            //规则信息
            var rule = HttpUtility.UrlDecode(this.Request["rule"]).ToJsonObj<cRuleWebApiWriter>();

            //规则dao
            var ruleRepo = new cRuleWebApiWriterRepo();
            ruleRepo.Connect(st, "", "");
            // Loads the stored writer rule so unlisted fields survive the update; a blank ruleId
            // creates a new one.
            cRuleWebApiWriter eRule = !string.IsNullOrEmpty(ruleId) ? ruleRepo.GetOne(ruleId) : new cRuleWebApiWriter();
            if (eRule == null)
                EchoError(ruleRepo);


            // Identity fields are filled only for a rule that has no id yet.
            if (string.IsNullOrWhiteSpace(eRule.RuleId))
            {
                eRule.RuleId = ruleId;
                eRule.RuleType = Enum_RuleType.eRuleWebApiWriter;//为了和数据库兼容 14
                eRule.RtId = rtId;
            }

            // Writer rules copy a smaller field set than reader rules; there is no TopN, distinct
            // or interval scheduling here.
            eRule.RuleName = rule.RuleName;
            eRule.WebApiIdDest = rule.WebApiIdDest;
            eRule.Op = rule.Op;
            eRule.AppHide = rule.AppHide;
            eRule.AppMenu = rule.AppMenu;
            eRule.AppVBA = rule.AppVBA;
            eRule.UseIsNull = rule.UseIsNull;
            eRule.WftIds = rule.WftIds;
            eRule.NotAddRcIdRel = rule.NotAddRcIdRel;
            eRule.RuleRemark = rule.RuleRemark;



            // Data-set ids are joined back into the comma-separated string, e.g. ids 3 and 8 give
            // "3,8".
            eRule.Dts = string.Join(",", tabs.Select(t => t.Id));
            eRule.JoinCond = LinkCondParam.ToXml(conds);
            eRule.FilterCond = rule.FilterCond;//过滤条件
            eRule.ExecCond = rule.ExecCond;//执行条件
            // The writer's fill list is replaced outright from the submitted rule, with no
            // FillMannerInfo binding.
            eRule.FillManner.Clear();
            eRule.FillManner.AddRange(rule.FillManner);//填充方式
            eRule.FillManner.MakeDesc();

            eRule.MakeDesc();
            // A blank ruleId inserts, otherwise the existing row is updated.
            var res = string.IsNullOrWhiteSpace(ruleId)
                ? ruleRepo.Add(ref eRule)
                : ruleRepo.Update(ref eRule);
            if (!res)
                EchoError(ruleRepo);

            // Drops the cached template for rtId after the save.
            CacheHelper.ClearTmpCache(rtId, st, Cache);

            return Api();
        }

        #endregion


        #region 存储过程

        /// <summary>
        /// When data sets listed in delDts are being removed, this strips them from the filter
        /// expression. It returns only those fill expressions that the wrapper reports as
        /// referencing the removed data sets.
        /// </summary>
        public ApiResult UpdQryExpr(string rtId, string delDts, string filter, List<string> fills)
        {
            var wrapper = new cExpressionWrapper();
            wrapper.Conn(this.st);
            // The wrapper must be connected and bound to the model before any expression checks
            // run.
            wrapper.setRt(rtId);


            #region 过滤公式
            if (!string.IsNullOrEmpty(filter))
            {
                var res = filter;
                // removeDt edits the expression in place through the ref argument; the result is
                // written back into filter for the response.
                wrapper.removeDt(delDts, ref res, 4);
                filter = res;
            }
            #endregion

            var effect = new List<string>();
            foreach (var fill in fills)
            {
                // Only fills for which checkDtInsExp returns true are returned, so the client
                // learns which fill formulas the removal affects.
                if (wrapper.checkDtInsExp(delDts, fill))
                    effect.Add(fill);
            }

            return Api(new
            {
                Fills = effect,
                Filter = filter

            });
        }




        /// <summary>
        /// 获取存储过程
        /// </summary> 
        public ApiResult GetRuleProcedure()
        {
            var ruleId = this.Request["ruleId"];
            var rtId = this.Request["rtId"];
            // The rule type arrives as a number and is used only when a new procedure rule is
            // being created.
            var ruleType = ConvertHelper.ToInt32(this.Request["ruleType"]);

            //表结构数据集定义信息
            var rtDao = new ESRtTableRepo();
            rtDao.Connect(this.thisConn.m_stateForEsCore3, "", "");
            ESRtTables eRts = rtDao.GetAll(rtId, true, false, false, false);

            //规则
            var repo = new cRuleProceduresRepo();
            repo.Connect(this.thisConn.m_stateForEsCore3, "", "");

            var rule = new cRuleProcedure();
            if (!string.IsNullOrWhiteSpace(ruleId))
            {
                rule = repo.GetOne(ruleId);
                if (rule == null)
                {
                    // A ruleId that no longer resolves is reported through EchoError with the
                    // repository's error.
                    EchoError(repo);
                }
            }
            else
            {
                var et = eRts.FirstOrDefault();
                // A new rule targets the first data-set table of the model by default; when the
                // model has no tables the target id is 0.
                rule.RttIdDest = et == null ? 0 : et.Id;
                rule.RuleType = (Enum_RuleType)ruleType;
            }

            //工作流步骤
            var wfRepo = new cWorkflowRepo();
            wfRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");
            var wfs = wfRepo.GetWftsUserCanOperator(rtId);

            //联接条件
            var linkConds = new List<LinkCondParam>();
            if (!string.IsNullOrWhiteSpace(rule.JoinCond))
                linkConds.AddRange(LinkCondParam.FromXml(rule.JoinCond));

            var tmpRepo = new cTmpRepo();
            tmpRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");
            var template = tmpRepo.GetOne(rtId, CESEnum_KeyName.esById, false, false);

            var dbTables = new ESDBTables();
            var dbTableRepo = new ESDBTableRepo();
            dbTableRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");

            // Dts is split on commas and each id resolved to a table; unresolved ids are skipped.
            var dts = rule.Dts.Split(',');

            foreach (var dt in dts)
            {
                var table = dbTableRepo.GetOne(dt, true, true, false);
                if (table != null)
                    rule.DBTables.Add(table);
            }

            // The response shape matches the reader dialog minus webApis, so the client can reuse
            // the same fill and condition editors.
            return Api(new
            {
                Rule = rule,
                Conds = linkConds,
                Tmp = template,
                Tabs = eRts,
                cWfTasks = wfs,
                FillMannerInfo = new FillMannerInfo(rule.FillManner)
            });
        }


        /// <summary>
        /// 保存存储过程规则
        /// </summary> 
        public ApiResult SaveRuleProcedure()
        {
            var rtId = this.Request["rtId"];
            var ruleId = this.Request["ruleId"];
            // The numeric ruleType from the request is cast to Enum_RuleType; it is applied only
            // when a new rule is saved.
            var ruleType = (Enum_RuleType)ConvertHelper.ToInt32(this.Request["ruleType"]);

            var conds = this.Request["conds"].ToJsonObj<List<LinkCondParam>>();
            var tabs = this.Request["tabs"].ToJsonObj<List<RulesDsModel>>();
            var rule = HttpUtility.UrlDecode(this.Request["rule"]).ToJsonObj<cRuleProcedure>();
            var fillMannerInfo = HttpUtility.UrlDecode(this.Request["fillMannerInfo"]).ToJsonObj<FillMannerInfo>();

            var repo = new cRuleProceduresRepo();
            repo.Connect(this.thisConn.m_stateForEsCore3, "", "");

            var eRule = new cRuleProcedure();
            if (!string.IsNullOrWhiteSpace(ruleId))
            {
                // Existing procedure rules are loaded so fields outside the copied list keep their
                // stored values.
                eRule = repo.GetOne(ruleId);
                if (eRule == null)
                {
                    EchoError(repo);
                }
            }

            // Unlike the web API save methods, RuleId and RtId are always overwritten from the
            // request, even for an existing rule.
            eRule.RuleId = ruleId;
            eRule.RtId = rtId;
            eRule.RuleName = rule.RuleName;
            eRule.JoinCond = LinkCondParam.ToXml(conds);
            eRule.UseIsNull = rule.UseIsNull;
            eRule.DistinctFromSelf = rule.DistinctFromSelf;
            eRule.AppHide = rule.AppHide;
            eRule.AppMenu = rule.AppMenu;
            eRule.AppVBA = rule.AppVBA;
            eRule.Op = rule.Op;
            eRule.HInterval = rule.HInterval;
            eRule.IntervalUnit = rule.IntervalUnit;
            eRule.StopCondText = rule.StopCondText;
            eRule.StopCondJudgeAt = rule.StopCondJudgeAt;
            eRule.StartCondText = rule.StartCondText;
            eRule.WftIds = rule.WftIds;
            eRule.RuleRemark = rule.RuleRemark;
            // RuleType is set only on creation, so an existing rule keeps its stored type.
            if (string.IsNullOrWhiteSpace(ruleId))
                eRule.RuleType = ruleType;

            // ReSharper disable once PossibleNullReferenceException
            eRule.SqlObjectInfo = rule.SqlObjectInfo;
            // Procedure parameters are replaced as a whole and their description is rebuilt after
            // the new set is in place.
            eRule.ParamSet.Clear();
            eRule.ParamSet.AddRange(rule.ParamSet);
            eRule.ParamSet.MakeDesc();

            eRule.FillManner.Clear();
            // As with reader rules, the fill list is cleared, bound to fillMannerInfo, then
            // extended with the submitted entries. MakeDesc(false) is used here where reader rules
            // pass true.
            fillMannerInfo.Bind(eRule.FillManner);
            eRule.FillManner.AddRange(rule.FillManner);
            eRule.FillManner.MakeDesc(false);

            eRule.Dts = string.Join(",", tabs.Select(t => t.Id));
            eRule.FilterCond = rule.FilterCond;//过滤条件
            // The related data-table list receives the same comma-separated ids as Dts, e.g.
            // "12,15" in both.
            eRule.Rela.RelaDataTables = string.Join(",", tabs.Select(t => t.Id));
            eRule.RttIdDest = rule.RttIdDest;
            eRule.ExecCond = rule.ExecCond;//执行条件

            eRule.MakeDesc();

            //入库
            var succ = string.IsNullOrWhiteSpace(ruleId)
                ? repo.Add(ref eRule)
                : repo.Update(ref eRule);
            if (!succ)
                EchoError(repo);

            // Clears the template cache for rtId so the saved procedure rule is seen by later
            // reads.
            CacheHelper.ClearTmpCache(rtId, st, Cache);

            return Api();
        }


        /// <summary>
        /// 获取存过参数等信息
        /// </summary>
        /// <returns></returns>
        public ApiResult GetSqlObjectInfo()
        {
            var ruleId = this.Request["ruleId"];
            var ruleType = ConvertHelper.ToInt32(this.Request["ruleType"]);

            var procName = this.Request["procName"];

            var repo = new cRuleProceduresRepo();
            repo.Connect(this.thisConn.m_stateForEsCore3, "", "");
            var rule = new cRuleProcedure();
            if (!string.IsNullOrWhiteSpace(ruleId))
            {
                rule = repo.GetOne(ruleId);
                if (rule == null)
                {
                    EchoError(repo);
                }
            }
            else
            {
                rule.RuleType = (Enum_RuleType)ruleType;
            }

            // The repository looks up procName and fills the SQL object details into rule through
            // the ref argument. A false result is reported through EchoError.
            if (!repo.GetSqlObjectInfo(procName, ref rule))
                EchoError(repo);

            // The whole rule object is returned under SqlObjectInfo, not just its SqlObjectInfo
            // property.
            return Api(new { SqlObjectInfo = rule });
        }
        #endregion


    }
}
