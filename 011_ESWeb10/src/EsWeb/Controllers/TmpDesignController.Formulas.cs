/*
 * Saves formula-rule definitions posted from the form designer, and provides helpers that turn
 * rule inputs into typed values. SaveWBFormula reads the rule type, rule id, join conditions and
 * related tables from the request, then picks a rule class and repository by type. Each saving
 * branch loads the existing rule when an id is given or starts a fresh one, copies the posted
 * fields onto it, calls MakeDesc, and then updates or adds through that same repository. All
 * repositories connect with the controller's thisConn.m_stateForEsCore3 state. GetInputFlds walks
 * an XML field description and appends colon-separated entries to a comma-separated list, _GetV
 * decides whether a typed user value counts as empty, and DbType_ maps a base type to a storage
 * data type.
 */
using System;
using System.Data;
using System.Linq;
using System.Web;
using System.Collections.Generic;
using System.Web.Security;
using System.Xml;
using System.Web.Mvc;
using Newtonsoft.Json;
using CLDBCommon;
using ESBasic;
using EsWeb.Models;
using EsWeb.Utility;
using EsWeb.Utility.ESWebCore;
using System.Transactions;
using System.Data.Odbc;
using System.Text;


namespace EsWeb.Controllers
{
    /// <summary>
    /// 表单公式设计
    /// </summary>
    public partial class TmpDesignController : BaseApiController
    {
        /// <summary>
        /// 存储表单公式
        /// </summary> 
        /// <returns></returns>
        public ApiResult SaveWBFormula()
        {
            // The rule type arrives as a number in the request field ruleType and selects the
            // branch below. A type with no matching case saves nothing and still falls through to
            // the normal response at the end.
            Enum_RuleType ruleType = (Enum_RuleType)ConvertHelper.ToInt16(Request["ruleType"]);
            // rtId becomes the RtId of whichever rule is saved, whatever its kind.
            string rtId = Request["rtId"];
            // ruleId chooses between edit and create: blank or whitespace means a new rule is
            // added, and any other value means that rule is loaded and then updated.
            string ruleId = Request["ruleId"];
            // Join conditions posted as JSON. Only the mail, message and query branch uses them,
            // serializing them to XML for JoinCond.
            List<LinkCondParam> conds = ConvertHelper.ToJsonObj<List<LinkCondParam>>(Request["conds"]);
            // Related data tables posted as JSON. Their DgnObjId values become the comma-joined
            // RelaDataTables of several rule kinds; for example, two tables with ids 12 and 15
            // give "12,15".
            List<RulesDsModel> tabs = ConvertHelper.ToJsonObj<List<RulesDsModel>>(Request["tabs"]);
            switch (ruleType)
            {
                case Enum_RuleType.eRuleUpd:
                    {
                        #region 公式方式：修改本表, 保存设定的公式设计方式(Enum_RuleType.eRuleUpd)
                                // Unlike conds and tabs, the rule body is URL-decoded before JSON
                                // deserialization, so it is expected to arrive URL-encoded.
                                cRuleUpd upd = ConvertHelper.ToJsonObj<cRuleUpd>(HttpUtility.UrlDecode(Request["rule"]));
                                cRuleUpdRepo updRepo = new cRuleUpdRepo();
                                // Each branch connects its own repository to the controller's
                                // shared core connection state before any read or write.
                                updRepo.Connect(thisConn.m_stateForEsCore3);
                                cRuleUpd rule = new cRuleUpd();
                                // An existing rule is loaded first, so properties not copied below
                                // keep their stored values; a new rule starts from a default
                                // instance.
                                if (!string.IsNullOrWhiteSpace(ruleId))
                                {
                                    rule = updRepo.GetOne(ruleId);
                                    if (rule == null)
                                    {
                                        // A rule that cannot be loaded is reported from the
                                        // repository's error state.
                                        EchoError(updRepo);
                                    }
                                }
                                // For a new rule this writes the blank ruleId onto the object
                                // before Add.
                                rule.RuleId = ruleId;
                                rule.RtId = rtId;
                                // Posted fields are copied one by one, so any property of the
                                // posted object that is not listed here is not saved, even if the
                                // client sent it.
                                rule.RuleName = upd.RuleName;
                                rule.UseIsNull = upd.UseIsNull;
                                rule.AppHide = upd.AppHide;
                                rule.AppMenu = upd.AppMenu;
                                rule.Op = upd.Op;
                                rule.WftIds = upd.WftIds;

                                rule.UpdTmpCase = upd.UpdTmpCase;
                                rule.UpdWfHisData = upd.UpdWfHisData;
                                rule.NotTriggerWi = upd.NotTriggerWi;
                                rule.RtIdDest = upd.RtIdDest;
                                // The stored type is parsed again from the same request field,
                                // this time as Int32, rather than taken from the switch variable.
                                rule.RuleType = (Enum_RuleType)ConvertHelper.ToInt32(Request["ruleType"]);
                                // Clearing before AddRange replaces the loaded set-manner list
                                // with the posted one instead of appending to it. An empty posted
                                // list leaves the rule with no entries.
                                rule.SetManner.Clear();
                                rule.SetManner.AddRange(upd.SetManner);
                                rule.DtIdDest = upd.DtIdDest;
                                rule.DtNameDest = upd.DtNameDest;
                                rule.FilterCond = upd.FilterCond;
                                rule.ExecCond = upd.ExecCond;
                                rule.RuleRemark = upd.RuleRemark;
                                // Related tables are rebuilt from tabs on every save, not taken
                                // from the posted rule body.
                                rule.Rela.RelaDataTables = string.Join(",", tabs.Select(p => p.DgnObjId));
                                rule.AppVBA = upd.AppVBA;
                                rule.ReSave = upd.ReSave;
                                // MakeDesc runs only after every field is assigned, so whatever it
                                // derives sees the final values.
                                rule.MakeDesc();
                                bool success;
                                // This is the same blank test used for the load above, so a loaded
                                // rule is updated and a fresh one is added.
                                if (!string.IsNullOrWhiteSpace(ruleId))
                                {
                                    // Passing rule by ref lets the repository replace the caller's
                                    // instance.
                                    success = updRepo.Update(ref rule); ; ;
                                }
                                else
                                {
                                    success = updRepo.Add(ref rule);
                                }
                                // A false result from Add or Update is reported with the
                                // repository's error.
                                if (!success)
                                {
                                    EchoError(updRepo);
                                }
                        #endregion
                        break;
                    }
                case Enum_RuleType.eRuleNewCase:
                    {
                        #region  公式方式：建新表单,  保存设定的公式设计方式(Enum_RuleType.eRuleNewCase)
                        // Create-form rules: the posted header, flags, destination form and fill
                        // manner are copied onto a cRuleNewCase.
                        cRuleNewCase newcase = ConvertHelper.ToJsonObj<cRuleNewCase>(HttpUtility.UrlDecode(Request["rule"]));
                        
                        cRuleNewCaseRepo ncRepo = new cRuleNewCaseRepo();
                        ncRepo.Connect(thisConn.m_stateForEsCore3);
                        cRuleNewCase rule = new cRuleNewCase();

                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            // Unlike the update and detail branches, this lookup passes false as a
                            // second argument to GetOne.
                            rule = ncRepo.GetOne(ruleId, false);
                            if (rule == null)
                            {
                                EchoError(ncRepo);
                            }
                        }

                        rule.RuleId = ruleId;
                        rule.RtId = rtId;
                        rule.RuleName = newcase.RuleName;
                        rule.UseIsNull = newcase.UseIsNull;
                        rule.AppHide = newcase.AppHide;
                        rule.AppMenu = newcase.AppMenu;
                        rule.Op = newcase.Op;
                        rule.WftIds = newcase.WftIds;

                        rule.UpdTmpCase = newcase.UpdTmpCase;
                        rule.UpdWfHisData = newcase.UpdWfHisData;
                        rule.NotTriggerWi = newcase.NotTriggerWi;
                        // Beyond the common fields, this kind also carries distinct, quick-open,
                        // re-save, filler and auto-commit settings.
                        rule.DistinctFromSelf = newcase.DistinctFromSelf;
                        rule.IsDistinct = newcase.IsDistinct;
                        rule.IfQuickOpen = newcase.IfQuickOpen;
                        rule.ReSave = newcase.ReSave;
                        rule.FillerType = newcase.FillerType;
                        rule.FillerRtfId = newcase.FillerRtfId;
                        rule.AutoCommit = newcase.AutoCommit;

                        rule.RtIdDest = newcase.RtIdDest;
                        rule.RtNameDest = newcase.RtNameDest;
                        rule.RuleType = (Enum_RuleType)ConvertHelper.ToInt32(Request["ruleType"]);
                        // The fill manner is replaced wholesale from the posted body, in the same
                        // way set manner is replaced in the other branches.
                        rule.FillManner.Clear();
                        rule.FillManner.AddRange(newcase.FillManner);
                        rule.DtIdDest = newcase.DtIdDest;
                        rule.FilterCond = newcase.FilterCond;

                        rule.RuleRemark = newcase.RuleRemark;
                        rule.AppVBA = newcase.AppVBA;
                        rule.ExecCond = newcase.ExecCond;
                        // The description is built last here too, after the destination and
                        // conditions are set.
                        rule.MakeDesc();
                        bool success;
                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            success = ncRepo.Update(ref rule);
                        }
                        else
                        {
                            success = ncRepo.Add(ref rule);
                        }
                        if (!success)
                        {
                            EchoError(ncRepo);
                        }
                        #endregion
                        break;
                    }
                case Enum_RuleType.eRuleInsDetail:
                    {
                        #region  公式方式：插入明细表, 保存设定的公式设计方式(Enum_RuleType.eRuleInsDetail)
                        // Insert-detail rules: besides the set manner, Matcher and DtNameDest are
                        // taken from the posted body.
                        cRuleInsDetail insdetail = ConvertHelper.ToJsonObj<cRuleInsDetail>(HttpUtility.UrlDecode(Request["rule"]));
                        cRuleInsDetailRepo idRepo = new cRuleInsDetailRepo();
                        idRepo.Connect(thisConn.m_stateForEsCore3);
                        cRuleInsDetail rule = new cRuleInsDetail();

                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            rule = idRepo.GetOne(ruleId);
                            if (rule == null)
                            {
                                EchoError(idRepo);
                            }
                        }

                        rule.RuleId = ruleId;
                        rule.RtId = rtId;
                        rule.RuleName = insdetail.RuleName;
                        rule.UseIsNull = insdetail.UseIsNull;
                        rule.AppHide = insdetail.AppHide;
                        rule.AppMenu = insdetail.AppMenu;
                        rule.Op = insdetail.Op;
                        rule.WftIds = insdetail.WftIds;
                        rule.UpdTmpCase = insdetail.UpdTmpCase;
                        rule.UpdWfHisData = insdetail.UpdWfHisData;

                        rule.RtIdDest = insdetail.RtIdDest;
                        rule.RuleType = (Enum_RuleType)ConvertHelper.ToInt32(Request["ruleType"]);
                        rule.SetManner.Clear();
                        // The posted set manner replaces the loaded list entirely.
                        rule.SetManner.AddRange(insdetail.SetManner);
                        rule.DtIdDest = insdetail.DtIdDest;
                        rule.Matcher = insdetail.Matcher;
                        rule.DtNameDest = insdetail.DtNameDest;
                        rule.FilterCond = insdetail.FilterCond;
                        rule.RuleRemark = insdetail.RuleRemark;
                        // As in the update branch, related tables come from tabs rather than from
                        // the rule body.
                        rule.Rela.RelaDataTables = string.Join(",", tabs.Select(p => p.DgnObjId));
                        rule.AppVBA = insdetail.AppVBA;
                        rule.DistinctFromSelf = insdetail.DistinctFromSelf;
                        rule.NotTriggerWi = insdetail.NotTriggerWi;
                        rule.ReSave = insdetail.ReSave;
                        rule.ExecCond = insdetail.ExecCond;
                        rule.MakeDesc();
                        bool success;
                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            success = idRepo.Update(ref rule);
                        }
                        else
                        {
                            success = idRepo.Add(ref rule);
                        }
                        if (!success)
                        {
                            EchoError(idRepo);
                        }
                        #endregion
                        break;
                    }
                case Enum_RuleType.eRuleDelDetail:
                    {
                        #region  公式方式：删除明细表, 保存设定的公式设计方式(Enum_RuleType.eRuleDelDetail)
                        // Delete-detail rules carry no set manner; only the destination, filter
                        // and execution condition are copied beyond the common header fields.
                        cRuleDelDetail deldetail = ConvertHelper.ToJsonObj<cRuleDelDetail>(HttpUtility.UrlDecode(Request["rule"]));
                        
                        cRuleDelDetailRepo ddRepo = new cRuleDelDetailRepo();
                        ddRepo.Connect(thisConn.m_stateForEsCore3);
                        cRuleDelDetail rule = new cRuleDelDetail();
                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            rule = ddRepo.GetOne(ruleId);
                            if (rule == null)
                            {
                                EchoError(ddRepo);
                            }
                        }

                        rule.RuleId = ruleId;
                        rule.RtId = rtId;
                        rule.RuleName = deldetail.RuleName;
                        rule.UseIsNull = deldetail.UseIsNull;
                        rule.AppHide = deldetail.AppHide;
                        rule.AppMenu = deldetail.AppMenu;
                        rule.Op = deldetail.Op;
                        rule.WftIds = deldetail.WftIds;
                        rule.UpdTmpCase = deldetail.UpdTmpCase;
                        rule.UpdWfHisData = deldetail.UpdWfHisData;

                        rule.RtIdDest = deldetail.RtIdDest;
                        rule.RuleType = (Enum_RuleType)ConvertHelper.ToInt32(Request["ruleType"]);
                        rule.DtIdDest = deldetail.DtIdDest;
                        rule.DtNameDest = deldetail.DtNameDest;
                        rule.FilterCond = deldetail.FilterCond;
                        rule.RuleRemark = deldetail.RuleRemark;
                        // Related tables are refreshed from tabs on each save.
                        rule.Rela.RelaDataTables = string.Join(",", tabs.Select(p => p.DgnObjId));
                        rule.AppVBA = deldetail.AppVBA;
                        rule.ReSave = deldetail.ReSave;
                        rule.ExecCond = deldetail.ExecCond;
                        rule.MakeDesc();
                        bool success;
                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            success = ddRepo.Update(ref rule);
                        }
                        else
                        {
                            success = ddRepo.Add(ref rule);
                        }
                        if (!success)
                        {
                            EchoError(ddRepo);
                        }
                        #endregion
                        break;
                    }
                case Enum_RuleType.eRuleMail:
                case Enum_RuleType.eRuleMessage:
                case Enum_RuleType.eRuleQry:
                    {
                        #region 公式方式：系统操作, 保存设定的公式设计方式(Enum_RuleType.eRuleMail/RuleSendMsg/RuleFormPrint/XyPrint)
                        // Mail, message and query rules share cRuleInsDT and its repository.
                        // Within this branch they differ only in the destination table name,
                        // UpdWhenExists and AttPdf.
                        cRuleInsDT instdata = ConvertHelper.ToJsonObj<cRuleInsDT>(HttpUtility.UrlDecode(Request["rule"]));
                        cRuleInsDTRepo insRepo = new cRuleInsDTRepo();
                        insRepo.Connect(thisConn.m_stateForEsCore3);
                        cRuleInsDT rule = new cRuleInsDT();
                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            // This load passes false as the second argument, as the create-form
                            // branch does.
                            rule = insRepo.GetOne(ruleId, false);
                            if (rule == null)
                            {
                                EchoError(insRepo);
                            }
                        }
                        rule.RuleId = ruleId;
                        rule.RtId = rtId;
                        rule.RuleName = instdata.RuleName;
                        rule.UseIsNull = instdata.UseIsNull;
                        // DistinctFromSelf is copied here before the destination settings.
                        rule.DistinctFromSelf = instdata.DistinctFromSelf;
                        rule.AppHide = instdata.AppHide;
                        rule.AppMenu = instdata.AppMenu;
                        rule.Op = instdata.Op;
                        rule.WftIds = instdata.WftIds;
                        rule.UpdTmpCase = instdata.UpdTmpCase;
                        rule.UpdWfHisData = instdata.UpdWfHisData;
                        rule.RtIdDest = instdata.RtIdDest;
                        rule.RuleType = (Enum_RuleType)ConvertHelper.ToInt32(Request["ruleType"]);
                        rule.SetManner.Clear();
                        rule.SetManner.AddRange(instdata.SetManner);
                        // Attachment lists and the message target are copied as posted.
                        rule.AttForm = instdata.AttForm;
                        rule.AttNames = instdata.AttNames;
                        rule.AttRtfIds = instdata.AttRtfIds;
                        rule.AttShowRtfIds = instdata.AttShowRtfIds;
                        rule.AttShowRtfNames = instdata.AttShowRtfNames;
                        rule.MsgTarget = instdata.MsgTarget;
                        // For query and message rules, the destination table name is set from
                        // resource strings keyed R84101 and R84103. A mail rule keeps whatever
                        // DtNameDest it already has and takes UpdWhenExists from the posted body
                        // instead.
                        if (ruleType == Enum_RuleType.eRuleQry)
                        {
                            rule.DtNameDest = mRm.GetString("R84101");
                        }
                        else if (ruleType == Enum_RuleType.eRuleQry)
                        {
                            rule.DtNameDest = mRm.GetString("R84102");
                        }
                        else if (ruleType == Enum_RuleType.eRuleMessage)
                        {
                            rule.DtNameDest = mRm.GetString("R84103");
                        }
                        else
                        {
                            // Among the three types of this branch, only a mail rule reaches this
                            // else.
                            rule.UpdWhenExists = instdata.UpdWhenExists;
                        }
                        // For query and message rules, the named table is looked up so its Id can
                        // be stored as DtIdDest; mail rules skip the lookup and keep their current
                        // DtIdDest.
                        if (ruleType != Enum_RuleType.eRuleMail)
                        {
                            ESDBTableRepo trepo = new ESDBTableRepo();
                            trepo.Connect(thisConn.m_stateForEsCore3);
                            // The lookup is by the name assigned just above.
                            ESDBTable tb = trepo.GetOne(rule.DtNameDest, true, false, false);
                            if (tb == null)
                            {
                                // A table that cannot be found is reported from the table
                                // repository's error state.
                                EchoError(trepo);
                            }
                            rule.DtIdDest = tb.Id;
                        }
                        rule.FilterCond = instdata.FilterCond;
                        // Join conditions are stored as the XML produced by LinkCondParam.ToXml.
                        rule.JoinCond = LinkCondParam.ToXml(conds);
                        rule.Rela.RelaDataTables = string.Join(",", tabs.Select(p => p.DgnObjId));
                        // Dts holds each related table's Xml, joined with commas, in the same
                        // order as the ids in RelaDataTables.
                        rule.Dts = string.Join(",", tabs.Select(p => p.Xml));
                        rule.FilterCond = instdata.FilterCond;
                        rule.RuleRemark = instdata.RuleRemark;
                        rule.AppVBA = instdata.AppVBA;
                        rule.ExecCond = instdata.ExecCond;
                        if (ruleType == Enum_RuleType.eRuleQry)
                        {
                            // AttPdf is copied only for query rules; mail and message rules keep
                            // the value already on the object.
                            rule.AttPdf = instdata.AttPdf;
                        }
                        rule.MakeDesc();
                        bool success;
                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            success = insRepo.Update(ref rule);
                        }
                        else
                        {
                            success = insRepo.Add(ref rule);
                        }
                        if (!success)
                        {
                            EchoError(insRepo);
                        }
                        #endregion
                        break;
                    }
                case Enum_RuleType.eRuleDelCase:
                    {
                    #region  公式方式：删除表单, 保存设定的公式设计方式(Enum_RuleType.eRuleDelCase)
                        // Delete-form rules carry the destination form id and name, but unlike the
                        // other kinds they copy no UpdTmpCase or UpdWfHisData flags.
                        cRuleDelCase deldata = ConvertHelper.ToJsonObj<cRuleDelCase>(HttpUtility.UrlDecode(Request["rule"]));

                        cRuleDelCaseRepo dcRepo = new cRuleDelCaseRepo();
                        dcRepo.Connect(thisConn.m_stateForEsCore3);
                        cRuleDelCase rule = new cRuleDelCase();
                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            // This branch loads with GetOne and a single argument.
                            rule = dcRepo.GetOne(ruleId);
                            if (rule == null)
                            {
                                EchoError(dcRepo);
                            }
                        }
                        rule.RuleId = ruleId;
                        rule.RtId = rtId;
                        rule.RuleName = deldata.RuleName;
                        rule.UseIsNull = deldata.UseIsNull;
                        rule.AppHide = deldata.AppHide;
                        rule.AppMenu = deldata.AppMenu;
                        rule.Op = deldata.Op;
                        rule.WftIds = deldata.WftIds;
                        rule.RtIdDest = deldata.RtIdDest;
                        rule.RtNameDest = deldata.RtNameDest;
                        rule.RuleType = (Enum_RuleType)ConvertHelper.ToInt32(Request["ruleType"]);
                        rule.DtIdDest = deldata.DtIdDest;
                        rule.FilterCond = deldata.FilterCond;
                        rule.RuleRemark = deldata.RuleRemark;
                        rule.AppVBA = deldata.AppVBA;
                        rule.ExecCond = deldata.ExecCond;
                        rule.MakeDesc();
                        bool success;
                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            // The update-or-add choice again follows the blank test on ruleId.
                            success = dcRepo.Update(ref rule);
                        }
                        else
                        {
                            success = dcRepo.Add(ref rule);
                        }
                        if (!success)
                        {
                            EchoError(dcRepo);
                        }
                        #endregion
                        break;
                    }
                case Enum_RuleType.eRuleNewWord:
                    {

                        break;
                    }
                    {

                        break;
                    }
                    {

                        break;
                    }
                    {
                        #region 公式方式：添加信纸, 保存设定的公式设计方式(Enum_RuleType.eRuleNewWord)
                        cRuleNewWord instword = ConvertHelper.ToJsonObj<cRuleNewWord>(HttpUtility.UrlDecode(Request["rule"]));
                        cRuleNewWordRepo nwRepo = new cRuleNewWordRepo();
                        nwRepo.Connect(thisConn.m_stateForEsCore3);
                        cRuleNewWord rule = new cRuleNewWord();
                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            rule = nwRepo.GetOne(ruleId, false);
                            if (rule == null)
                            {
                                EchoError(nwRepo);
                            }
                        }
                        rule.RuleId = ruleId;
                        rule.RtId = rtId;
                        rule.RuleName = instword.RuleName;
                        rule.UseIsNull = instword.UseIsNull;
                        rule.AppHide = instword.AppHide;
                        rule.AppMenu = instword.AppMenu;
                        rule.Op = instword.Op;
                        rule.WftIds = instword.WftIds;
                        rule.UpdTmpCase = instword.UpdTmpCase;
                        rule.UpdWfHisData = instword.UpdWfHisData;
                        rule.NotTriggerWi = instword.NotTriggerWi;
                        rule.DistinctFromSelf = instword.DistinctFromSelf;
                        rule.RtIdDest = instword.RtIdDest;
                        rule.RtNameDest = instword.RtNameDest;
                        rule.RuleType = (Enum_RuleType)ConvertHelper.ToInt32(Request["ruleType"]);
                        rule.FillManner.Clear();
                        rule.FillManner.AddRange(instword.FillManner);
                        rule.DtIdDest = instword.DtIdDest;
                        rule.FilterCond = instword.FilterCond;
                        rule.ExecCond = instword.ExecCond;
                        rule.IfQuickOpen = instword.IfQuickOpen;
                        rule.RuleRemark = instword.RuleRemark;
                        rule.AppVBA = instword.AppVBA;
                        rule.MakeDesc();
                        bool success;
                        if (!string.IsNullOrWhiteSpace(ruleId))
                        {
                            success = nwRepo.Update(ref rule);
                        }
                        else
                        {
                            success = nwRepo.Add(ref rule);
                        }
                        if (!success)
                        {
                            EchoError(nwRepo);
                        }
                        #endregion
                        break;
                    }
                    {
                        break;
                    }
                    {

                        break;
                    }

            }
            // Branches that complete, and rule types with no case, all reach this single response
            // built by Api().
            return Api();
        }



        /// <summary>
        /// Appends one entry per input field described by xml to sInputs, resolving each field
        /// against rtts. Each entry has the form name:BaseType:StdId:StdType:Id. The name joins the
        /// resource prefix R84132, a table name and a field name with dots, and StdType is written
        /// as its integer value. sInputs is passed by ref so Pubfunc.f_appItemToList can extend the
        /// caller's string using a comma separator.
        /// </summary>
        private void GetInputFlds(string xml, ESRtTables rtts, ref string sInputs)
        {
            // Only an empty string returns early; any other text must be well-formed XML, or
            // LoadXml throws.
            if (xml.Length == 0)
            {
                return;
            }
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);

            // This same prefix starts every entry name produced below.
            string sDynamicMessage = mRm.GetString("R84132");
            String sSrc = "";

            //输入的表单域信息,含义同CESType_URuleSet{String、Enum_BaseType、RtFldId(表单域)、Enum_RtFldType(表单域类型）、DsFldId（明细表域）}
            foreach (XmlNode dsnode in doc.DocumentElement.ChildNodes)
            {
                // A child node with no children of its own stands for form fields, which are
                // listed in its fid attribute.
                if (!dsnode.HasChildNodes)
                {
                    // fid holds comma-separated table|field pairs. For example, "3|x12,3|x14"
                    // names fields 12 and 14 of table 3, because the field part loses its first
                    // character before it is parsed.
                    String[] arrFid = Util.GetAttribute(dsnode, "fid").Split(',');
                    foreach (String fld in arrFid)
                    {
                        String[] arrpair = fld.Split('|');
                        String tabid = arrpair[0];//表单域有dbid=表单id(跟上次不同、这次是表单ID)
                        String fieldid = arrpair[1];
                        // The table and field are resolved by id, and the entry name uses their
                        // Name properties.
                        ESRtTable tb = rtts.ItemById(ConvertHelper.ToInt32(tabid));
                        ESRtField fld1 = tb.Fields.ItemById(ConvertHelper.ToInt32(fieldid.Substring(1)));
                        sSrc = sDynamicMessage + "." + tb.Name + "." + fld1.Name;

                        CESEnum_BaseType iBaseType = fld1.BaseType;

                        // The field's base type is written by its enum name, while StdType is cast
                        // to int.
                        Pubfunc.f_appItemToList(sSrc + ":" + iBaseType.ToString() + ":" + fld1.StdId //表单域 
                        + ":" + (int)fld1.StdType + ":" + fld1.Id, ref sInputs, ",", false);
                    }
                }
                else //明细表
                {
                    // A child node with children is a detail table: each of its children is one
                    // detail field, and a field whose id attribute is not a positive number is
                    // skipped.
                    foreach (XmlNode fld in dsnode.ChildNodes)
                    {

                        if (ConvertHelper.ToInt32(Util.GetAttribute(fld, "id")) > 0)
                        {
                            // Here the name is built from the XML name attributes of the table
                            // node and the field node. Base type, StdId, StdType and Id come from
                            // the field found by id anywhere in rtts.
                            sSrc = sDynamicMessage + "." + Util.GetAttribute(dsnode, "name") + "." + Util.GetAttribute(fld, "name");
                            ESRtField f1 = rtts.FindFld(ConvertHelper.ToInt32(Util.GetAttribute(fld, "id")));
                            CESEnum_BaseType iBaseType = f1.BaseType;
                            Pubfunc.f_appItemToList(sSrc + ":" + iBaseType.ToString() + ":" + f1.StdId //明细表域
                            + ":" + (int)f1.StdType + ":" + f1.Id, ref sInputs, ",", false);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// 从用户输入获取一个值。
        /// </summary>
        private void _GetV(ref string v, CESEnum_BaseType bt, ref bool bIsNull, Boolean zeroIsNull = true, CESEnum_TimeFmt timeFmt = CESEnum_TimeFmt.DateOrTime)//为空时，建议将v设置为“”。
        {
            // A lone non-breaking space (code point 160) counts as empty input.
            if (v == char.ConvertFromUtf32(160))
            {
                v = "";
            }
            Boolean isExcelDateFlag = false;
            // Only when bIsNull is true on entry and v has text can anything below change. If
            // bIsNull is false on entry, only the non-breaking-space step applies.
            if (bIsNull && !String.IsNullOrEmpty(v))
            {
                // For numbers, non-numeric text stays null, a nonzero value clears bIsNull, and
                // zero clears it only when zeroIsNull is false. With the default, "5" becomes
                // non-null and "0" stays null.
                if (bt == CESEnum_BaseType.esBaseTypeNum)
                {
                    if (!Util.IsNumeric(v))
                    {
                        //啥都不做，bIsNull继续为true
                    }
                    else if (ConvertHelper.ToInt32(v) != 0)
                    {
                        bIsNull = false;
                    }
                    else if (!zeroIsNull)
                    {
                        bIsNull = false;
                    }
                }
                else if (bt == CESEnum_BaseType.esBaseTypeDate)
                {
                    //滤掉前几列输入的“0”
                    isExcelDateFlag = true;
                    // Blank text or a literal "0" leaves a date null.
                    if (String.IsNullOrWhiteSpace(v) || v == "0")
                    {
                        isExcelDateFlag = false;
                    }
                    else if (Util.IsDate(v))
                    {
                        DateTime dt = ConvertHelper.ToDateTime(v);
                        // A date string counts only if its OLE Automation value is positive:
                        // "1899-12-30" gives 0 and is rejected, while "2000-01-01" gives a
                        // positive value and is kept.
                        if (dt.ToOADate() <= 0)//1899/12/31日//1899-12-31="0"  1899-12-30="-1"  1900-01-01="2"
                        {
                            isExcelDateFlag = false;//最大的有效日期在09961231
                        }
                        else
                        {
                            isExcelDateFlag = true;
                        }
                    }
                    else if (Util.IsNumeric(v))
                    {
                        // A plain number is converted by XlCaseBook.F_NumToDate using the
                        // requested timeFmt, and v is replaced by the result. It counts only if
                        // that result is non-empty and parses as a date.
                        v = XlCaseBook.F_NumToDate(ConvertHelper.ToDouble(v), 0, timeFmt);  //在此若为0则日期 为“1899-12-31”了，再根据Length>0判断	
                        if (v != null && v.Length > 0 && Util.IsDate(v))
                        {
                            isExcelDateFlag = true;
                        }
                        else
                        {
                            isExcelDateFlag = false;
                        }
                    }
                    else
                    {
                        isExcelDateFlag = false;
                    }

                    // A rejected date sets v to null rather than to the empty string and marks the
                    // value as null; an accepted one clears bIsNull.
                    if (isExcelDateFlag)
                    {
                        bIsNull = false;
                    }
                    else
                    {
                        v = null;
                        bIsNull = true;
                    }
                }
                else
                {
                    // For any other type, text is non-null unless it is exactly "0" and zeroIsNull
                    // holds. So "abc" clears bIsNull, while "0" keeps it with the default.
                    if (v.ToString().Length > 0)
                    {
                        bIsNull = zeroIsNull && (v == "0") ? true : false;
                    }
                }
            }
        }

        /// <summary>
        /// 获取数据库的对应的类型
        /// </summary>
        private ESDataTypes DbType_(CESEnum_BaseType bt)
        {
            // Numbers map to es_Int, dates to es_DateTime, and every other base type to
            // es_Varchar.
            if (bt == CESEnum_BaseType.esBaseTypeNum)
            {
                return ESDataTypes.es_Int;
            }
            if (bt == CESEnum_BaseType.esBaseTypeDate)
            {
                return ESDataTypes.es_DateTime;
            }
            return ESDataTypes.es_Varchar;
        }
    }

}
