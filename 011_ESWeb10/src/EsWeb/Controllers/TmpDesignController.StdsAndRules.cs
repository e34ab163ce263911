/*
 * Serves the design-time endpoints of a table template. They edit one field's settings: data
 * format, standards list, not-null condition and auto-id, 2D-barcode and info-collection parts.
 * They also edit attachment-field formats and links, list, reorder, delete, load and save the
 * query rules of a table, and describe web APIs as a class tree with flattened tabs and fields.
 * Most write endpoints run the same sequence: read ids from the request, load the table with
 * ESRtTableRepo, pick the field by id, connect ESRtFieldRepo to the same state, change and save,
 * pass any repository failure to EchoError, and finally clear the template cache for the table.
 */
using CLDBCommon;
using ESBasic;
using ESCal3;
using ESCalCln10;
using EsWeb.Models;
using EsWeb.Utility;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;

namespace EsWeb.Controllers
{
    public partial class TmpDesignController : BaseApiController {

        #region interface

        // design/SetDataFormat: PostParam: postJson  
        public ApiResult SetDataFormat() {
            // A blank or whitespace postJson means the format is removed; anything else is parsed
            // as DataFmtParam.
            string json = Request["postJson"];
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(thisConn.m_stateForEsCore3, "", "");

            ESRtTable rt = rtRepo.GetOne(rttId);
            int rtfId = ConvertHelper.ToInt32(Request["RtfId"]);
            // The field is chosen from the loaded table's field collection by RtfId, so RttId and
            // RtfId must belong together.
            ESRtField rtf = rt.Fields.FirstOrDefault(x => x.Id == rtfId);

            ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
            rtfRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (string.IsNullOrWhiteSpace(json)) {
                // 去掉格式化
                if (!rtfRepo.RemoveDataFormat(ref rtf)) {
                    EchoError(rtfRepo);
                }
            } else {
                DataFmtParam p = ConvertHelper.ToJsonObj<DataFmtParam>(json);
                // The format is kept as the XML text from ToXmlString, not as the posted JSON.
                rtf.DataFormat = p.ToXmlString();
                // The dfApplyToStdList flag is only written on the save path; removing the format
                // leaves it unchanged.
                rtf.DFApplyToStdList = ConvertHelper.ToBoolean(Request["dfApplyToStdList"]);

                if (!rtfRepo.SaveDataFormat(rtf)) {
                    EchoError(rtfRepo);
                }
            }

            // 清除计算字段
            CacheHelper.ClearTmpCache(rtf.RtId, st, Cache, rttId, true);
            return Api();
        }
        // 附件字段设置格式化，dataFormat为null时表示去除
        public ApiResult SetDataFormatAttchFld(int fldId, string dataFormat) {
            // An unknown fldId returns an empty result without saving or clearing the cache.
            var repo = new ESAttchFieldRepo();
            repo.Connect(st, "", "");
            var attchFld = repo.GetOne(fldId);
            if (attchFld == null)
                return Api();
            // Only a null or empty dataFormat is passed through unchanged to SaveDataFormat; any
            // other text, whitespace included, goes through the JSON parser and becomes XML.
            if (!string.IsNullOrEmpty(dataFormat)) {
                dataFormat = Newtonsoft.Json.JsonConvert.DeserializeObject<DataFmtParam>(dataFormat).ToXmlString();
            }
            if (!repo.SaveDataFormat(fldId, dataFormat)) {
                EchoError(repo);
            }
            // 清除计算字段
            CacheHelper.ClearTmpCache(attchFld.RtId, st, Cache, 0, true);
            return Api();
        }
        // 附件字段设置关联表格
        public ApiResult SetRtfLinkAttchFld(int fldId, Enum_LinkType linkType, List<LinkItemModel> links) {
            var repo = new ESAttchFieldRepo();
            repo.Connect(st, "", "");
            var attchFld = repo.GetOne(fldId);
            if(attchFld == null)
                return Api();
            attchFld.LinkType = linkType;
            // Links are replaced as a whole rather than merged: the list is emptied first and
            // refilled from the posted items.
            attchFld.FldLinks.Clear();
            // With enolink the list stays empty and any posted links are ignored.
            if (attchFld.LinkType != Enum_LinkType.enolink) {
                attchFld.FldLinks.AddRange(links.Select(p1 => p1.ToESRtFldLink()));
            }
            if (!repo.SaveLink(attchFld)) {
                EchoError(repo);
            }
            // 清除计算字段
            CacheHelper.ClearTmpCache(attchFld.RtId, st, Cache, 0, true);
            return Api();
        }

        // design/GetStdFlds?stdId=...
        public ApiResult GetStdFlds() {
            // Returns the standard list's fields with its DtName so the client can bind them.
            int stdId = ConvertHelper.ToInt32(Request["stdId"]);
            var repo = new ESStdListRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            var std = repo.GetOne(stdId);

            return Api(new {
                Fields = std.GetStdFlds(),
                DtName = std.DtName
            });
        }

        // design/DelStds?rttId=...&rtfId=...&No=...
        public ApiResult DelStds() {
            // A No of -1 removes every standard of the field; any other value is a position passed
            // to RemoveAt.
            int no = ConvertHelper.ToInt32(Request["No"]);
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);

            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            ESRtTable rt = rtRepo.GetOne(rttId);
            int rtfId = ConvertHelper.ToInt32(Request["RtfId"]);
            ESRtField rtf = rt.Fields.FirstOrDefault(x => x.Id == rtfId);

            ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
            rtfRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (no == -1) {
                if (!rtfRepo.RemoveStds(ref rtf)) {
                    EchoError(rtfRepo);
                }
            } else {
                // Here No is a list index, while SaveStd matches No against each item's No
                // property. The two agree only while No values equal positions. An index outside
                // the list makes RemoveAt throw ArgumentOutOfRangeException.
                rtf.FldStdList.RemoveAt(no);
                if (!rtfRepo.SaveStds(ref rtf)) {
                    EchoError(rtfRepo);
                }
            }

            // 清除计算字段
            CacheHelper.ClearTmpCache(rt.RtId, st, Cache, rttId, true);
            return Api();
        }

        // design/DelNotNullCond?rttId=...&rtfId=...
        public ApiResult DelNotNullCond() {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);

            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            ESRtTable rt = rtRepo.GetOne(rttId);
            int rtfId = ConvertHelper.ToInt32(Request["RtfId"]);
            ESRtField rtf = rt.Fields.FirstOrDefault(x => x.Id == rtfId);

            ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
            rtfRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // RemoveNotNullCond receives the field by ref, so the repository may replace the
            // instance held here.
            if (!rtfRepo.RemoveNotNullCond(ref rtf)) {
                EchoError(rtfRepo);
            }

            // 清除计算字段
            CacheHelper.ClearTmpCache(rt.RtId, st, Cache, rttId, true);
            return Api();
        }

        // design/SetNotNullCond?rttId=...&rtfId=...&exp=...
        public ApiResult SetNotNullCond() {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);

            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            ESRtTable rt = rtRepo.GetOne(rttId);

            int rtfId = ConvertHelper.ToInt32(Request["RtfId"]);
            ESRtField rtf = rt.Fields.FirstOrDefault(x => x.Id == rtfId);

            // Cond and Distinct are overwritten on the field's existing NotNullCond object. A
            // missing exp parameter leaves Cond null, and a missing distinct parameter gives
            // whatever ToBoolean returns for null.
            string exp = Request["exp"];
            rtf.NotNullCond.Cond = exp;

            bool distinct = ConvertHelper.ToBoolean(Request["distinct"]);
            rtf.NotNullCond.Distinct = distinct;

            ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
            rtfRepo.Connect(thisConn.m_stateForEsCore3, "", "");

            if (!rtfRepo.SaveNotNullCond(ref rtf)) {
                EchoError(rtfRepo);
            }

            // 清除计算字段
            CacheHelper.ClearTmpCache(rt.RtId, st, Cache, rttId, true);
            return Api();
        }

        // design/SaveStd?rttId=...&rtfId=...
        // Form data: postJson
        public ApiResult SaveStd() {
            // A no of -1 replaces the whole list with the posted item renumbered to 0. Otherwise
            // the item whose No equals no is replaced. If nothing matches, the list is saved
            // unchanged.
            int no = ConvertHelper.ToInt32(Request["no"]);
            // postJson is URL-decoded before parsing, because the client encodes it.
            ESRtFldStd item = ConvertHelper.ToJsonObj<ESRtFldStd>(
                HttpUtility.UrlDecode(Request["postJson"]));

            int rttId = ConvertHelper.ToInt32(Request["RttId"]);

            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            ESRtTable rt = rtRepo.GetOne(rttId);
            int rtfId = ConvertHelper.ToInt32(Request["RtfId"]);
            ESRtField rtf = rt.Fields.FirstOrDefault(x => x.Id == rtfId);

            ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
            rtfRepo.Connect(thisConn.m_stateForEsCore3, "", "");

            if (no == -1) {
                rtf.FldStdList.Clear();
                item.No = 0;
                rtf.FldStdList.Add(item);
            } else {
                for (int i = 0; i < rtf.FldStdList.Count; i++) {
                    if (rtf.FldStdList[i].No == no) {
                        // The replacement keeps the No it was posted with; it is not reset to no.
                        // For example, with Nos {0,1,2} and no=1, a posted item with No=5 ends up
                        // at index 1 carrying No 5.
                        rtf.FldStdList[i] = item;
                        break;
                    }
                }
            }

            if (!rtfRepo.SaveStds(ref rtf)) {
                EchoError(rtfRepo);
            }

            // 清除计算字段
            CacheHelper.ClearTmpCache(rt.RtId, st, Cache, rttId, true);
            return Api();
        }

        // design/SaveStds?rttId=...&rtfId=...
        // Form data: postJson
        public ApiResult SaveStds() {
            // The posted array replaces the entire standards list in the given order, with No
            // values as posted. An empty array clears all standards.
            List<ESRtFldStd> items = ConvertHelper.ToJsonObj<List<ESRtFldStd>>(
                HttpUtility.UrlDecode(Request["postJson"]));
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            int rtfId = ConvertHelper.ToInt32(Request["RtfId"]);

            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            ESRtTable rt = rtRepo.GetOne(rttId);
            ESRtField rtf = rt.Fields.FirstOrDefault(x => x.Id == rtfId);

            ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
            rtfRepo.Connect(thisConn.m_stateForEsCore3, "", "");

            rtf.FldStdList.Clear();
            foreach (var p in items) {
                rtf.FldStdList.Add(p);
            }

            if (!rtfRepo.SaveStds(ref rtf)) {
                EchoError(rtfRepo);
            }

            // 清除计算字段
            CacheHelper.ClearTmpCache(rt.RtId, st, Cache, rttId, true);
            return Api();
        }
        #region 自动编号
        public ApiResult GetAutoIdPart() {
            int stdId = ConvertHelper.ToInt32(Request["StdId"]);
            // A new empty ESRtField serves only as a holder. GetIdPart fills its FldIdBinds for
            // the given standard, and only those binds are returned.
            ESRtField rtf = new ESRtField();
            ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
            rtfRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (!rtfRepo.GetIdPart(ref rtf, stdId)) {
                EchoError(rtfRepo);
            }

            return Api(rtf.FldIdBinds);
        }
        #endregion
        #region 二维码
        public ApiResult Get2dBarcodePart() {
            int stdId = ConvertHelper.ToInt32(Request["StdId"]);
            // Same pattern as GetAutoIdPart, but the repository fills the binds for the 2D-barcode
            // part.
            ESRtField rtf = new ESRtField();
            ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
            rtfRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (!rtfRepo.Get2dBarcodePart(ref rtf, stdId)) {
                EchoError(rtfRepo);
            }

            return Api(rtf.FldIdBinds);
        }
        #endregion

        #region 数据采集
        public ApiResult GetInfoCollectonPart() {
            int stdId = ConvertHelper.ToInt32(Request["StdId"]);
            // Same pattern again; the binds come from GetInfoCollectionPart for the given
            // standard.
            ESRtField rtf = new ESRtField();
            ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
            rtfRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (!rtfRepo.GetInfoCollectionPart(ref rtf, stdId)) {
                EchoError(rtfRepo);
            }

            return Api(rtf.FldIdBinds);
        }
        #endregion

        #endregion

        #region interface

        // design/GetRuleList?rtId=...
        public ApiResult GetRuleList() {
            ESHomeRepo hmRepo = new ESHomeRepo();
            hmRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // The home record is loaded with both flags false and returned unchanged as TableHome.
            ESHome home = hmRepo.GetOne(false, false);

            string rtIds = Request["rtid"];
            CESType_FilterRule filter = new CESType_FilterRule();
            filter.rtIds = rtIds;
            // ContainDisabled makes the designer list disabled rules too, so they can still be
            // edited or reordered.
            filter.ContainDisabled = true;

            cRuleBaseRepo ruleRepo = new cRuleBaseRepo();
            ruleRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            var allRules = ruleRepo.GetAll(filter).ToList();

            // CurRtfIsUsed is always returned as false.
            bool CurRtfIsUsed = false;

            return Api(new {
                AllRules = allRules,
                TableHome = home,
                CurRtfIsUsed = CurRtfIsUsed
            });
        }

        // design/MoveUpDownRule?rtId=...&ords=...
        public ApiResult MoveUpDownRule(string rtId, List<string> ords) {
            // 先获取当前的规则ID序列。
            CESType_FilterRule filter = new CESType_FilterRule();
            // Disabled rules are included so the id sequence covers every rule of the table, and
            // the saved order leaves none of them out.
            filter.rtIds = rtId;
            filter.ContainDisabled = true;

            cRuleBaseRepo ruleRepo = new cRuleBaseRepo();
            ruleRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            cRules allRules = ruleRepo.GetAll(filter);
            if (allRules == null) {
                EchoError(ruleRepo);
            }

            // oAll holds the current order of all rule ids; ords holds the new order of only the
            // rules being moved.
            var oAll = allRules.Select(p1 => p1.RuleId).ToList();

            // The moved rules keep the set of slots they already held, and ords is written into
            // those slots in ascending order. For example, oAll [A,B,C,D] with ords [C,B] gives
            // indices [2,1], sorted to [1,2], so slot 1 gets C and slot 2 gets B: [A,C,B,D]. An id
            // in ords that is not in oAll gives IndexOf -1, and assigning to oAll[-1] throws.
            var oall = ords.Select(x => oAll.IndexOf(x)).ToList();
            var oorderIdx = oall.OrderBy(x => x).ToList();
            int j = 0;
            foreach (int i in oorderIdx) {
                oAll[i] = ords[j];
                j++;
            }

            //更新数据库
            string order = string.Join(",", oAll);
            // The whole comma-joined sequence is sent, including rules that did not move.
            if (!ruleRepo.SetRuleOrder(order)) {
                EchoError(ruleRepo);
            }


            // 清除计算字段
            CacheHelper.ClearTmpCache(rtId, st, Cache, 0, true);
            return Api();
        }

        // design/DelRules?rtId=...&ruleIds=...
        public ApiResult DelRules() {
            string rtId = Request["rtid"];
            // Trailing commas are trimmed so that Split does not yield an empty last id.
            string ruleIds = Request["ruleIds"].TrimEnd(',');

            CESType_FilterRule filter = new CESType_FilterRule();
            filter.rtIds = rtId;
            filter.ContainDisabled = true;
            cRuleBaseRepo ruleRepo = new cRuleBaseRepo();
            ruleRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            cRules allRules = ruleRepo.GetAll(filter);
            if (allRules == null) {
                EchoError(ruleRepo);
            }

            // Each id is looked up among the table's rules and deleted one at a time, so deletions
            // before a failure stay in effect.
            foreach (var ruleId in ruleIds.Split(',')) {
                var rule = allRules.FirstOrDefault(x => x.RuleId == ruleId);
                if (!ruleRepo.Delete(rule)) {
                    EchoError(ruleRepo);
                }
            }

            // 清除计算字段
            CacheHelper.ClearTmpCache(rtId, st, Cache, 0, true);
            return Api();
        }

        // design/GetQry?rtId=...&ruleId=...&ruleType=
        public ApiResult GetQry() {
            string ruleId = Request["ruleId"];
            string rtId = Request["rtId"];
            int ruleType = ConvertHelper.ToInt32(Request["ruleType"]);

            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // Loads the tables of rtId for the response; the first of them is the default fill
            // target for a new rule.
            ESRtTables rts = rtRepo.GetAll(rtId, true, false, false, false);

            cRuleQryRepo repo = new cRuleQryRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            cRuleQry curRule = new cRuleQry();

            // A non-blank ruleId loads the stored rule. A blank one starts a new rule whose fill
            // destination is the first table's id, or 0 when rts is empty.
            if (!string.IsNullOrWhiteSpace(ruleId)) {
                curRule = repo.GetOne(ruleId);
                if (curRule == null) {
                    EchoError(repo);
                }
            } else {
                // 当前表格只能自己填自己
                var tbl = rts.FirstOrDefault();
                
                curRule.FillManner.RttIdDest = tbl?.Id ?? 0;
            }

            cWorkflowRepo wfRepo = new cWorkflowRepo();
            wfRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // The workflow tasks the current user can operate on this table are returned as
            // CurWfts for the editor.
            cWfTasks curWfts = wfRepo.GetWftsUserCanOperator(rtId);
            List<LinkCondParam> condParams = new List<LinkCondParam>();
            // JoinCond and SortFlds are stored as XML. They are turned into parameter lists only
            // when non-blank; otherwise the lists stay empty.
            if (!string.IsNullOrWhiteSpace(curRule.JoinCond)) {
                condParams.AddRange(LinkCondParam.FromXml(curRule.JoinCond));
            }

            List<SortFldParam> sorts = new List<SortFldParam>();
            if (!string.IsNullOrWhiteSpace(curRule.SortFlds)) {
                sorts.AddRange(SortFldParam.FromXml(curRule.SortFlds));
            }
            cTmpRepo cTmpRepo = new cTmpRepo();
            cTmpRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // The template is fetched by table id using the esByRt key kind.
            cTmp QryTmp = cTmpRepo.GetOne(rtId, CESEnum_KeyName.esByRt, false, false);

            //表格
            ESDBTables dts = new ESDBTables();
            ESDBTableRepo dtRepo = new ESDBTableRepo();
            dtRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // Dts is a comma-separated list of table names. Each name that resolves is appended to
            // curRule.DBTables, and names with no match are skipped.
            foreach (var dtName in curRule.Dts.Split(',')) {
                var dt = dtRepo.GetOne(dtName, true, true, false);
                if (dt != null)
                    curRule.DBTables.Add(dt);
            }

            return Api(new {
                CurRule = curRule,
                condParams = condParams,
                sorts = sorts,
                QryTmp = QryTmp,
                Tables = rts,
                CurWfts = curWfts,
                FillMannerInfo = new FillMannerInfo(curRule.FillManner),
            });
        }

        // form data: conds, tabs, rule, fillMannerInfo
        // design/SaveQry?rtId=...&ruleId=...
        public ApiResult SaveQry(List<SortFldParam> sorts = null) {
            // sorts comes from MVC model binding. The other parts come from form fields as JSON,
            // and rule and fillMannerInfo are URL-decoded first.
            string rtId = Request["rtId"];
            string ruleId = Request["ruleId"];
            Enum_RuleType ruleType = (Enum_RuleType)ConvertHelper.ToInt32(Request["ruleType"]);
            List<LinkCondParam> conds = ConvertHelper.ToJsonObj<List<LinkCondParam>>(Request["conds"]);
            List<RulesDsModel> tabs = ConvertHelper.ToJsonObj<List<RulesDsModel>>(Request["tabs"]);
            cRuleQry ruleFrWeb = ConvertHelper.ToJsonObj<cRuleQry>(HttpUtility.UrlDecode(Request["rule"]));
            FillMannerInfo filllMannerInfo = ConvertHelper.ToJsonObj<FillMannerInfo>(HttpUtility.UrlDecode(Request["fillMannerInfo"]));

            cRuleQryRepo ryRepo = new cRuleQryRepo();
            ryRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            cRuleQry curRule = new cRuleQry();
            // Editing loads the stored rule, so properties not copied below keep their saved
            // values; a new rule starts from defaults.
            if (!string.IsNullOrWhiteSpace(ruleId)) {
                curRule = ryRepo.GetOne(ruleId);
                if (curRule == null) {
                    EchoError(ryRepo);
                }
            }

            curRule.RuleId = ruleId;
            curRule.RtId = rtId;
            curRule.RuleName = ruleFrWeb.RuleName;

            curRule.IsDistinct = ruleFrWeb.IsDistinct;
            curRule.TopN = ruleFrWeb.TopN;
            // Conditions and sorts are serialized back to XML, which is the same form GetQry
            // parses with FromXml.
            curRule.JoinCond = LinkCondParam.ToXml(conds);
            curRule.SortFlds = SortFldParam.ToXml(sorts);

            curRule.UseIsNull = ruleFrWeb.UseIsNull;
            curRule.IsNullLock = ruleFrWeb.IsNullLock;
            curRule.IsUnLock = ruleFrWeb.IsUnLock;
            curRule.AppHide = ruleFrWeb.AppHide;
            curRule.AppMenu = ruleFrWeb.AppMenu;
            curRule.AppVBA = ruleFrWeb.AppVBA;

            curRule.Op = ruleFrWeb.Op;
            curRule.HInterval = ruleFrWeb.HInterval;
            curRule.IntervalUnit = ruleFrWeb.IntervalUnit;
            curRule.StopCondText = ruleFrWeb.StopCondText;
            curRule.StopCondJudgeAt = ruleFrWeb.StopCondJudgeAt;
            curRule.StartCondText = ruleFrWeb.StartCondText;
            curRule.WftIds = ruleFrWeb.WftIds;
            curRule.RuleRemark = ruleFrWeb.RuleRemark;

            curRule.IsDistinctFromSelf = ruleFrWeb.IsDistinctFromSelf;

            curRule.NotAddRcIdRel = ruleFrWeb.NotAddRcIdRel;
            curRule.PageSize = ruleFrWeb.PageSize;

            // RuleType is only set when creating; an existing rule keeps the type it was saved
            // with.
            if (string.IsNullOrWhiteSpace(ruleId)) {
                curRule.RuleType = ruleType;
            }

            // The CAX document type and table list are written only for eRuleCaxQry rules.
            if (curRule.RuleType == Enum_RuleType.eRuleCaxQry) {
                curRule.CaxDocType = ruleFrWeb.CaxDocType;
                curRule.CaxDts = string.Join(",", tabs.Select(x => x.DtNameOrId));
            }

            // FillManner is cleared before anything is bound, so entries from the stored rule
            // cannot survive. The fillMannerInfo settings are applied first, then the posted
            // entries are appended, and MakeDesc(true) regenerates the descriptions from the final
            // contents.
            curRule.FillManner.Clear();
            filllMannerInfo.Bind(curRule.FillManner);

            curRule.FillManner.AddRange(ruleFrWeb.FillManner);
            curRule.FillManner.MakeDesc(true);

            //表格
            curRule.Dts = string.Join(",", tabs.Select(x => x.DtNameOrId));

            curRule.FilterCond = ruleFrWeb.FilterCond;

            curRule.ExecCondition = ruleFrWeb.ExecCondition;

            // Related tables are recorded by DtId, while Dts above uses DtNameOrId; both come from
            // the same tabs list in the same order.
            curRule.Rela.RelaDataTables = string.Join(",", tabs.Select(x => x.DtId));

            // MakeDesc runs after every property is assigned, so the description matches what gets
            // saved.
            curRule.MakeDesc();

            bool ok;
            // A blank ruleId means the rule is added; any other value updates the stored rule.
            if (!string.IsNullOrWhiteSpace(ruleId)) {
                ok = ryRepo.Update(ref curRule, null, "", "");
            } else {
                ok = ryRepo.Add(ref curRule, null, "", "");
            }
            if (!ok) {
                EchoError(ryRepo);
            }

            // 清除计算字段
            CacheHelper.ClearTmpCache(rtId, st, Cache, 0, true);
            return Api(); 
        }
        #endregion

        public ApiResult GetWebApis() {
            var webApiRepo = new ESWebApiRepo();
            webApiRepo.Connect(st, "", "");
            // Only web APIs whose DesignerId is "0" are listed. Errors are detected through
            // ErrNumber instead of a null result.
            var webApis = webApiRepo.GetAll(new CESType_FilterWebApi { DesignerId = "0" }, false);
            if (webApiRepo.ErrNumber != 0)
                EchoError(webApiRepo);
            var webApiClassRepo = new ESWebApiClassRepo();
            webApiClassRepo.Connect(st, "", "");
            var allWebApiClasses = webApiClassRepo.GetAll();
            if (webApiClassRepo.ErrNumber != 0)
                EchoError(webApiClassRepo);
            // Class paths are dotted keys turned into a tree under an unnamed root. For example,
            // "a.b" and "a.c" give root→a→{b,c}.
            MenuItem root = new MenuItem();
            foreach (var item in allWebApiClasses) {
                MenuItem curMenu = root;
                // RemoveEmptyEntries makes "a..b" and "a.b." produce the same nodes as "a.b".
                var paths = item.Path.Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (var key in paths) {
                    var menu = curMenu.Children.Where(x => x.Id == key).FirstOrDefault();
                    if (menu == null) {
                        menu = new MenuItem { Id = key };
                        curMenu.Children.Add(menu);
                    }
                    curMenu = menu;
                }
                // Name and Data go to the last node of the path. A node created only as an
                // ancestor has just its Id until some class has exactly that path. A repeated path
                // overwrites the earlier Name.
                curMenu.Name = item.Name;
                curMenu.Data = item.Path;
            }
            // Each API is flattened to the fields the client uses, with Path exposed as FullPath
            // and RequestData as Try_Data.
            var webapis = webApis.Select(x => new {
                x.Id,
                x.Name,
                FullPath = x.Path,
                Try_Data = x.RequestData
            });
            return Api(new {
                webapis,
                tree = root.Children
            });
        }

        /// <summary>
        /// Tabs are collected in a fixed order: request tabs, headers, query parameters, path
        /// parameters, then response tabs. An unknown id yields an empty list.
        /// </summary>
        private object _GetWebApiTabs(int id) {
            List<ESWebApiTab> tabs = new List<ESWebApiTab>();
            var webApiRepo = new ESWebApiRepo();
            webApiRepo.Connect(st, "", "");
            var webApi = webApiRepo.GetOne(id, true);
            if (webApi != null) {
                if (webApi.RequestTabs != null && webApi.RequestTabs.Count>0) {
                    tabs.AddRange(webApi.RequestTabs);
                }
                if (webApi.RequestHeaders != null) {
                    tabs.Add(webApi.RequestHeaders);
                }
                if (webApi.RequestQueryParams != null) {
                    tabs.Add(webApi.RequestQueryParams);
                }
                if (webApi.PathParams != null) {
                    tabs.Add(webApi.PathParams);
                }
                if (webApi.ResponseTabs != null && webApi.ResponseTabs.Count>0) {
                    tabs.AddRange(webApi.ResponseTabs);
                }
            }
            // Any tab type other than Simple counts as an array, and its TabPath is then also its
            // ArrayPath. CalDefined is true when a field has a non-empty default value.
            return tabs.Select(x => new {
                ResId = x.ApiTId,
                IsArray = x.TabType != CESEnum_WebApiTabType.Simple,
                SelectPath = x.TabPath,
                ArrayPath = x.TabType != CESEnum_WebApiTabType.Simple ? x.TabPath : "",
                Type = x.TabType,
                Fields = x.Flds.Select(y => new {
                    FKResId = y.ApiTId,
                    ResId = y.ApiFId,
                    RawXPath = y.FldPath,
                    CalDefined = !string.IsNullOrEmpty(y.DefaultVal),
                    Type = y.DataType
                })
            });
        }

        /// <summary>
        /// Wraps the tab list under "tabs" in the API result.
        /// </summary>
        public ApiResult GetWebApiTabs(int id) {
            return Api(new {
                tabs = _GetWebApiTabs(id)
            });
        }
    }
}
