/*
 * Turns a rule posted as URL-encoded JSON into a coloured HTML description, answers two workflow
 * questions about templates and tables, and loads what a rule editor needs for one rule.
 * MakeRuleDesc reads the request fields and passes them to GetRuleDesc, which deserializes the
 * rule by type, fills in tables and join conditions, and returns the rule's XML description.
 * MakeRuleDesc then parses that XML, colours each marked fragment and splits the text into step
 * divs. GetWBFormula loads the workflow tasks, template and template tables once, then the rule
 * and destination table for the requested type. Each repository created here is connected to
 * thisConn.m_stateForEsCore3 before it is queried.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Http;
using System.Web.Mvc;
using System.Xml;
using System.Drawing;
using System.Text;
using EsWeb.Models;


namespace EsWeb.Controllers
{
    public partial class TmpDesignController : BaseApiController
    {
        /// <summary>
        /// The rule itself always comes from Request["rule"] (URL-decoded JSON), not from the
        /// parameters, which only supply the fill manner, join conditions and tables. In each case
        /// the parts' MakeDesc (FillManner, SetManner, ParamSet) runs before the rule's own
        /// MakeDesc, and the rule's RuleDesc is returned. eRuleProcedureQry and any type not listed
        /// return the empty string.
        /// </summary>
        public string GetRuleDesc(Enum_RuleType ruleType, FillMannerInfo fillMannerInfo, List<LinkCondParam> cond, List<RulesDsModel> tabs)
        {
            string ret = "";
            switch (ruleType)
            {
                case Enum_RuleType.eRuleQry:
                    var rule = ConvertHelper.ToJsonObj<cRuleQry>(HttpUtility.UrlDecode(Request["rule"]));
                    // Names and ids are joined in the same order, so positions line up: tabs A
                    // (DtId 1) and B (DtId 2) give Dts "A,B" and RelaDataTables "1,2". A null tabs
                    // list makes Select throw ArgumentNullException.
                    rule.Dts = string.Join(",", tabs.Select(t => t.Name));
                    rule.Rela.RelaDataTables = string.Join(",", tabs.Select(t => t.DtId));
                    rule.JoinCond = LinkCondParam.ToXml(cond);
                    // fillMannerInfo is dereferenced here, so query rules need the request to
                    // carry fillMannerInfo; MakeRuleDesc passes null when it is absent.
                    fillMannerInfo.Bind(rule.FillManner);
                    rule.FillManner.MakeDesc(true);

                    rule.MakeDesc();
                    return rule.RuleDesc;
                case Enum_RuleType.eRuleUpd:
                    var ruleUpd = ConvertHelper.ToJsonObj<cRuleUpd>(HttpUtility.UrlDecode(Request["rule"]));
                    ruleUpd.SetManner.MakeDesc();

                    ruleUpd.MakeDesc();
                    return ruleUpd.RuleDesc;
                case Enum_RuleType.eRuleNewCase:
                    var ruleNewCase = ConvertHelper.ToJsonObj<cRuleNewCase>(HttpUtility.UrlDecode(Request["rule"]));
                    ruleNewCase.FillManner.MakeDesc();

                    ruleNewCase.MakeDesc();
                    return ruleNewCase.RuleDesc;
                case Enum_RuleType.eRuleInsDetail:
                    var ruleInsDetail = ConvertHelper.ToJsonObj<cRuleInsDetail>(HttpUtility.UrlDecode(Request["rule"]));
                    ruleInsDetail.SetManner.MakeDesc();


                    ruleInsDetail.MakeDesc();
                    return ruleInsDetail.RuleDesc;
                case Enum_RuleType.eRuleDelDetail:
                    var ruleDelDetail = ConvertHelper.ToJsonObj<cRuleDelDetail>(HttpUtility.UrlDecode(Request["rule"]));


                    ruleDelDetail.MakeDesc();
                    return ruleDelDetail.RuleDesc;
                case Enum_RuleType.eRuleUser:
                    var ruleInsDt = ConvertHelper.ToJsonObj<cRuleInsDT>(HttpUtility.UrlDecode(Request["rule"]));
                    ruleInsDt.SetManner.MakeDesc();

                    ruleInsDt.MakeDesc();
                    return ruleInsDt.RuleDesc;
                case Enum_RuleType.eRuleDelCase:
                    var ruleDelCase = ConvertHelper.ToJsonObj<cRuleDelCase>(HttpUtility.UrlDecode(Request["rule"]));
                    ruleDelCase.MakeDesc();


                    return ruleDelCase.RuleDesc;
                    break;
                case Enum_RuleType.eRuleNewWord:
                    var ruleNewWord = ConvertHelper.ToJsonObj<cRuleNewWord>(HttpUtility.UrlDecode(Request["rule"]));
                    ruleNewWord.FillManner.MakeDesc();

                    ruleNewWord.MakeDesc();
                    return ruleNewWord.RuleDesc;
                case Enum_RuleType.eRuleWebApiReader:
                    var ruleWebApiReader = ConvertHelper.ToJsonObj<cRuleWebApiReader>(HttpUtility.UrlDecode(Request["rule"]));
                    ruleWebApiReader.Dts = string.Join(",", tabs.Select(t => t.Name));
                    ruleWebApiReader.Rela.RelaDataTables = string.Join(",", tabs.Select(t => t.DtId));
                    ruleWebApiReader.JoinCond = LinkCondParam.ToXml(cond);
                    fillMannerInfo.Bind(ruleWebApiReader.FillManner);
                    // The Web API reader describes both its request-side FillMannerReq and its
                    // result FillManner.
                    ruleWebApiReader.FillMannerReq.MakeDesc();
                    ruleWebApiReader.FillManner.MakeDesc(true);

                    ruleWebApiReader.MakeDesc();
                    return ruleWebApiReader.RuleDesc;
                case Enum_RuleType.eRuleWebApiWriter:
                    var ruleWebApiWriter = ConvertHelper.ToJsonObj<cRuleWebApiWriter>(HttpUtility.UrlDecode(Request["rule"]));
                    ruleWebApiWriter.Dts = string.Join(",", tabs.Select(t => t.Name));
                    ruleWebApiWriter.Rela.RelaDataTables = string.Join(",", tabs.Select(t => t.DtId));
                    ruleWebApiWriter.JoinCond = LinkCondParam.ToXml(cond);
                    ruleWebApiWriter.FillManner.MakeDesc();

                    ruleWebApiWriter.MakeDesc();
                    return ruleWebApiWriter.RuleDesc;
                // No description is built for this type, so the method returns "" and MakeRuleDesc
                // answers with an empty result.
                case Enum_RuleType.eRuleProcedureQry:
                    break;
                // Message rules and procedure-exec rules share the cRuleProcedure shape and are
                // described the same way.
                case Enum_RuleType.eRuleMessage:
                case Enum_RuleType.eRuleProcedureExec:
                    var ruleProcedure = ConvertHelper.ToJsonObj<cRuleProcedure>(HttpUtility.UrlDecode(Request["rule"]));
                    ruleProcedure.Dts = string.Join(",", tabs.Select(t => t.Name));
                    ruleProcedure.Rela.RelaDataTables = string.Join(",", tabs.Select(t => t.DtId));
                    ruleProcedure.JoinCond = LinkCondParam.ToXml(cond);
                    ruleProcedure.ParamSet.MakeDesc();
                    ruleProcedure.FillManner.MakeDesc(false);


                    ruleProcedure.MakeDesc();
                    return ruleProcedure.RuleDesc;
            }
            return ret;
        }

        /// <summary>
        /// Expects ruleType as a 16-bit integer, optional URL-encoded fillMannerInfo JSON, and
        /// conds and tabs as JSON that is not URL-decoded. A blank description yields Api(""); any
        /// failure while parsing or colouring yields Api(-1, message).
        /// </summary>
        public ApiResult MakeRuleDesc()
        {
            var ruleType = (Enum_RuleType)ConvertHelper.ToInt16(Request["ruleType"]);
            var fillMannerInfo = Request["fillMannerInfo"] == null ? null : ConvertHelper.ToJsonObj<FillMannerInfo>(HttpUtility.UrlDecode(Request["fillMannerInfo"]));
            var cond = ConvertHelper.ToJsonObj<List<LinkCondParam>>(Request["conds"]);
            var tabs = ConvertHelper.ToJsonObj<List<RulesDsModel>>(Request["tabs"]);
            var desc = GetRuleDesc(ruleType, fillMannerInfo, cond, tabs);
            string ret = "";
            if (!String.IsNullOrWhiteSpace(desc))
            {
                // The description is XML whose root txt attribute holds the whole text and whose
                // child nodes each name a fragment (txt) and its colour (r, g, b).
                XmlDocument x = new XmlDocument();
                try
                {
                    x.LoadXml(desc);
                    var root = x.DocumentElement;
                    // A root with no child nodes leaves ret empty, even when the root's txt has
                    // text.
                    if (root.ChildNodes.Count > 0)
                    {
                        // The whole text and each fragment are HTML-encoded the same way, so the
                        // fragment search below matches encoded against encoded text.
                        var txt = ConvertHelper.ToHtmlEncode(root.GetAttribute("txt"));
                        foreach (XmlNode node in root.ChildNodes)
                        {
                            var replaceTxt = ConvertHelper.ToHtmlEncode(node.Attributes["txt"].Value);
                            // Color.FromArgb(r, g, b) sets alpha to 255, so ToArgb is always
                            // negative and its hex form always has eight digits.
                            var html = Color.FromArgb(ConvertHelper.ToInt32(node.Attributes["r"].Value), ConvertHelper.ToInt32(node.Attributes["g"].Value), ConvertHelper.ToInt32(node.Attributes["b"].Value));
                            // Dropping the first two hex digits removes the alpha byte: r=255,
                            // g=0, b=0 gives ToArgb -65536, hex "ffff0000", then "#ff0000".
                            var htmlColor = string.Format("#{0}", Convert.ToString(Convert.ToInt32(html.ToArgb().ToString()), 16).Substring(2));
                            // Every occurrence of the fragment in the text is wrapped, not just
                            // the first.
                            txt = txt.Replace(replaceTxt, "<font color='" + htmlColor + "'>" + replaceTxt + "</font>");
                        }

                        // Both the encoded form of the literal "&#xD;&#xA;" sequence and real line
                        // breaks are turned into "\n" so the text is split on a single separator.
                        txt = txt.Replace(ConvertHelper.ToHtmlEncode("&#xD;&#xA;"), "\n");
                        txt = txt.Replace(Environment.NewLine, "\n");
                        var step = txt.RegSplit("\n");
                        for (int i = 0; i < step.Length; i++)
                        {
                            var s = step[i];
                            // A piece ending in a colon after trimming, such as "Step 1:", becomes
                            // a step title; every other piece becomes an indented body div.
                            if (s.Trim().EndsWith(":"))
                                ret += "<div class='step-title'>" + s + "</div>";
                            else
                                ret += "<div style='margin:20px 0 20px 60px;'>" + s + "</div>";
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Catches malformed XML as well as a child missing its txt, r, g or b
                    // attribute, which fails when .Value is read on a null attribute.
                    return Api(-1, ex.Message);
                }
            }
            return Api(ret);
        }

        /// <summary>
        /// 目的表是否保存到了有业务流程的临时表里
        /// </summary>
        public ApiResult DestTmpHasWorkFlow()
        {
            // The workflow repository's answer for the template id is returned unchanged.
            var rtId = Request["rtId"];
            var wfRepo = new cWorkflowRepo();
            wfRepo.Connect(thisConn.m_stateForEsCore3);
            var ret = wfRepo.HasWorkflow(rtId);
            return Api(ret);
        }

        /// <summary>
        /// 是否有临时表包含流程字段
        /// </summary>
        public ApiResult AllTmpsNotHasWf()
        {
            var dtName = Request["dtName"];
            var dtRepo = new ESDBTableRepo();
            dtRepo.Connect(thisConn.m_stateForEsCore3);
            // The repository answer is negated before it is returned, so the response is true
            // exactly when AllTmpsNotHasWf returned false.
            var ret = dtRepo.AllTmpsNotHasWf(dtName);
            return Api(!ret);
        }

        /// <summary>
        /// The workflow tasks, the template looked up with esbyname, and the template's tables are
        /// loaded once and sent back by every rule type that returns data. A blank ruleId means a
        /// new, empty rule object is sent instead of a stored one.
        /// </summary>
        public ApiResult GetWBFormula()
        {
            var ruleId = Request["ruleId"];
            var rtId = Request["rtId"];
            var ruleType = (Enum_RuleType)ConvertHelper.ToInt16(Request["ruleType"]);
            var wfRepo = new cWorkflowRepo();
            wfRepo.Connect(thisConn.m_stateForEsCore3);
            var wftask = wfRepo.GetWftsUserCanOperator(rtId);
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(thisConn.m_stateForEsCore3);
            var tmp = tmpRepo.GetOne(rtId, CESEnum_KeyName.esbyname, false, false);

            var rtTableRepo = new ESRtTableRepo();
            rtTableRepo.Connect(thisConn.m_stateForEsCore3);
            var rts = rtTableRepo.GetAll(rtId, true, false, false, false);

            switch (ruleType)
            {
                case Enum_RuleType.eRuleUpd:
                    var ruleUpdRepo = new cRuleUpdRepo();
                    ruleUpdRepo.Connect(thisConn.m_stateForEsCore3);
                    var ruleUpd = new cRuleUpd();
                    if (!String.IsNullOrWhiteSpace(ruleId))
                    {
                        ruleUpd = ruleUpdRepo.GetOne(ruleId);
                        if (ruleUpd == null)
                            EchoError(ruleUpdRepo);
                    }
                    var tableRepo = new ESDBTableRepo();
                    tableRepo.Connect(thisConn.m_stateForEsCore3);
                    // When the destination table is found, DBTables is cleared first so it holds
                    // exactly that one table.
                    var dataTable = tableRepo.GetOne(ruleUpd.DtIdDest);
                    if (dataTable != null)
                    {
                        ruleUpd.DBTables.Clear();
                        ruleUpd.DBTables.Add(dataTable);
                    }
                    // NoWf uses the same negation as the AllTmpsNotHasWf endpoint and is false
                    // whenever the destination table is not found.
                    return Api(new { RuleUpd = ruleUpd, RuleList = new List<object>(), tmp = tmp, dtRuleNow = rts, Tasks = wftask, SetManner = new FillMannerInfo(ruleUpd.SetManner), NoWf = dataTable != null && !tableRepo.AllTmpsNotHasWf(dataTable.Name) });
                case Enum_RuleType.eRuleNewCase:
                    var ruleNewCaseRepo = new cRuleNewCaseRepo();
                    ruleNewCaseRepo.Connect(thisConn.m_stateForEsCore3);
                    var ruleNewCase = new cRuleNewCase();
                    if (!String.IsNullOrWhiteSpace(ruleId))
                    {
                        ruleNewCase = ruleNewCaseRepo.GetOne(ruleId);
                        if (ruleNewCase == null)
                            EchoError(ruleNewCaseRepo);
                    }
                    // The destination template's tables supply RttIdDest from the first entry;
                    // when the lookup returns null, a blank ESRtTable supplies the Id and an empty
                    // ESRtTables is sent as dtRuleOld.
                    var destRts = rtTableRepo.GetAll(ruleNewCase.RtIdDest, true, false, false, false);
                    var destTmp = destRts == null ? new ESRtTable() : destRts.FirstOrDefault();
                    var fm = new FillMannerInfo(ruleNewCase.FillManner);
                    fm.RttIdDest = destTmp.Id;
                    return Api(new
                    {
                        RuleNewCase = ruleNewCase,
                        RuleList = new List<object>(),
                        tmp = tmp,
                        dtRuleNow = rts,
                        dtRuleOld = destRts ?? new ESRtTables(),
                        IsWorkflow = ruleNewCase.RtIdDest != "" && wfRepo.HasWorkflow(ruleNewCase.RtIdDest),
                        Tasks = wftask,
                        FillManner = fm
                    });
                case Enum_RuleType.eRuleInsDetail:
                    var ruleInsDetailRepo = new cRuleInsDetailRepo();
                    ruleInsDetailRepo.Connect(thisConn.m_stateForEsCore3);
                    var ruleInsDetail = new cRuleInsDetail();
                    if (!String.IsNullOrWhiteSpace(ruleId))
                    {
                        ruleInsDetail = ruleInsDetailRepo.GetOne(ruleId);
                        if (ruleInsDetail == null)
                            EchoError(ruleInsDetailRepo);
                    }
                    var tableRepo1 = new ESDBTableRepo();
                    tableRepo1.Connect(thisConn.m_stateForEsCore3);
                    var dataTab = tableRepo1.GetOne(ruleInsDetail.DtIdDest);
                    if (dataTab != null)
                    {
                        // The rule's destination template ids and names are copied onto the table
                        // so the response shows which templates map to it.
                        dataTab.MapByRtIds = ruleInsDetail.RtIdDest;
                        dataTab.MapByRtNames = ruleInsDetail.RtNameDest;

                        ruleInsDetail.DBTables.Clear();
                        ruleInsDetail.DBTables.Add(dataTab);
                    }
                    return Api(new { RuleUpd = ruleInsDetail, RuleList = new List<object>(), tmp = tmp, dtRuleNow = rts, Tasks = wftask, SetManner = new FillMannerInfo(ruleInsDetail.SetManner), NoWf = dataTab != null && !tableRepo1.AllTmpsNotHasWf(dataTab.Name) });
                case Enum_RuleType.eRuleDelDetail:
                    var ruleDelDetailRepo = new cRuleDelDetailRepo();
                    ruleDelDetailRepo.Connect(thisConn.m_stateForEsCore3);
                    var ruleDelDetail = new cRuleDelDetail();
                    if (!String.IsNullOrWhiteSpace(ruleId))
                    {
                        ruleDelDetail = ruleDelDetailRepo.GetOne(ruleId);
                        if (ruleDelDetail == null)
                            EchoError(ruleDelDetailRepo);
                    }
                    var tableRepoDel = new ESDBTableRepo();
                    tableRepoDel.Connect(thisConn.m_stateForEsCore3);
                    var dataTabDel = tableRepoDel.GetOne(ruleDelDetail.DtIdDest);
                    if (dataTabDel != null)
                    {
                        dataTabDel.MapByRtIds = ruleDelDetail.RtIdDest;
                        dataTabDel.MapByRtNames = ruleDelDetail.RtNameDest;

                        ruleDelDetail.DBTables.Clear();
                        ruleDelDetail.DBTables.Add(dataTabDel);
                    }
                    // Unlike the update and insert cases, a plain empty object is sent as
                    // SetManner, not a FillMannerInfo.
                    return Api(new { RuleUpd = ruleDelDetail, RuleList = new List<object>(), tmp = tmp, dtRuleNow = rts, Tasks = wftask, SetManner = new object(), NoWf = dataTabDel != null && !tableRepoDel.AllTmpsNotHasWf(dataTabDel.Name) });
                case Enum_RuleType.eRuleQry:
                case Enum_RuleType.eRuleUser:
                case Enum_RuleType.eRuleProcedureQry:
                    var ruleInsDtRepo = new cRuleInsDTRepo();
                    ruleInsDtRepo.Connect(thisConn.m_stateForEsCore3);
                    var ruleInsDt = new cRuleInsDT();
                    // DistinctFromSelf is set only on the new rule; a loaded rule replaces this
                    // object and keeps its stored value.
                    ruleInsDt.DistinctFromSelf = true;
                    if (!String.IsNullOrWhiteSpace(ruleId))
                    {
                        ruleInsDt = ruleInsDtRepo.GetOne(ruleId);
                        if (ruleInsDt == null)
                            EchoError(ruleInsDtRepo);
                    }
                    var list = new List<LinkCondParam>();
                    // Conds stays an empty list when the rule has no join-condition XML.
                    if (!String.IsNullOrWhiteSpace(ruleInsDt.JoinCond))
                        list.AddRange(LinkCondParam.FromXml(ruleInsDt.JoinCond));

                    var tableRepo2 = new ESDBTableRepo();
                    tableRepo2.Connect(thisConn.m_stateForEsCore3);
                    // Dts is split on commas and each name is looked up; names with no table are
                    // skipped, so DBTables may hold fewer entries than Dts.
                    foreach (var dt in ruleInsDt.Dts.Split(','))
                    {
                        var t = tableRepo2.GetOne(dt);
                        if (t != null)
                            ruleInsDt.DBTables.Add(t);
                    }

                    // Query and user rules take their destination name from the resource strings
                    // R84101 and R84102. eRuleProcedureQry sets no name here, because its
                    // destination table is built by the rule itself below instead of looked up.
                    switch (ruleType)
                    {
                        case Enum_RuleType.eRuleQry:
                            ruleInsDt.DtNameDest = mRm.GetString("R84101");
                            break;
                        case Enum_RuleType.eRuleUser:
                            ruleInsDt.DtNameDest = mRm.GetString("R84102");
                            break;
                        case Enum_RuleType.eRuleUpd:
                            ruleInsDt.DtNameDest = mRm.GetString("R84103");
                            break;

                    }
                    ESDBTable desTable = null;
                    if (ruleType == Enum_RuleType.eRuleProcedureQry)
                    {
                        desTable = ruleInsDt.MakeRuleUserTable();
                    }
                    else
                    {
                        desTable = tableRepo2.GetOne(ruleInsDt.DtNameDest);
                    }
                    if (desTable == null)
                        EchoError(tableRepo2);

                    // DtIdDest is overwritten with the id of the table just found or built, so a
                    // stored value does not survive into the response.
                    ruleInsDt.DtIdDest = desTable.Id;

                    return Api(new
                    {
                        RuleUpd = ruleInsDt,
                        Conds = list,
                        tmp = tmp,
                        dtRuleNow = rts,
                        Tasks = wftask,
                        Table = desTable,
                        SetManner = new FillMannerInfo(ruleInsDt.SetManner)
                    });
                case Enum_RuleType.eRuleDelCase:
                    var ruleDelCaseRepo = new cRuleDelCaseRepo();
                    ruleDelCaseRepo.Connect(thisConn.m_stateForEsCore3);
                    var ruleDelCase = new cRuleDelCase();
                    if (!String.IsNullOrWhiteSpace(ruleId))
                    {
                        ruleDelCase = ruleDelCaseRepo.GetOne(ruleId);
                        if (ruleDelCase == null)
                            EchoError(ruleDelCaseRepo);
                    }
                    // Delete-case rules are sent without a destination table or join conditions.
                    return Api(new { RuleUpd = ruleDelCase, RuleList = new List<object>(), tmp = tmp, dtRuleNow = rts, Tasks = wftask, SetManner = new object() });
                    break;
                case Enum_RuleType.eRuleNewWord:
                    var ruleNewWordRepo = new cRuleNewWordRepo();
                    ruleNewWordRepo.Connect(thisConn.m_stateForEsCore3);
                    var ruleNewWord = new cRuleNewWord();
                    if (!String.IsNullOrWhiteSpace(ruleId))
                    {
                        ruleNewWord = ruleNewWordRepo.GetOne(ruleId);
                        if (ruleNewWord == null)
                            EchoError(ruleNewWordRepo);
                    }
                    // Mirrors the new-case branch, including the blank-ESRtTable fallback, but
                    // reports no IsWorkflow flag.
                    var destRts1 = rtTableRepo.GetAll(ruleNewWord.RtIdDest, true, false, false, false);
                    var destTmp1 = destRts1 == null ? new ESRtTable() : destRts1.FirstOrDefault();
                    var fm1 = new FillMannerInfo(ruleNewWord.FillManner);
                    fm1.RttIdDest = destTmp1.Id;
                    return Api(new
                    {
                        RuleNewWord = ruleNewWord,
                        RuleList = new List<object>(),
                        tmp = tmp,
                        dtRuleNow = rts,
                        dtRuleOld = destRts1 ?? new ESRtTables(),
                        Tasks = wftask,
                        FillManner = fm1
                    });
                // Web API rules, and any type not listed above, get an empty Api() result with no
                // editor data.
                case Enum_RuleType.eRuleWebApiReader:
                case Enum_RuleType.eRuleWebApiWriter:
                    break;
            }
            return Api();
        }
    }
}
