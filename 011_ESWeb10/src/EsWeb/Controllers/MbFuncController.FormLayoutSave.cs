/*
 * Saves a function's form layouts as scenarios, pages and ranges, and can reset one scenario.
 * SaveFormLayout reads the posted layout JSON and finds the function by link id or numeric id. It
 * maps each layout's wftid to a read-only, fill, print or workflow scenario, then rewrites that
 * scenario's pages and ranges, turning each part into a range through Part2MbRange. Every
 * repository joins the transaction opened on the function repository, so all writes commit
 * together at the end. ResetFormLayout deletes the scenario that matches a link id and wftid.
 */
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Security.AccessControl;
using System.Web.Mvc;
using EsWeb.Models;
using System;
using System.Text;

using System.Web.Http;
using Fleck;
using Newtonsoft.Json.Linq;
using NPOI.HPSF;
using Util = EsWeb.Models.Util;
using System.Data;
using System.DirectoryServices;
using System.Net.Http;
using System.Net.Http.Headers;
using Formatting = Newtonsoft.Json.Formatting;
using System.Xml;
using ICSharpCode.SharpZipLib.Zip;
using NPOI.SS.Formula;
using ClESRule;
using Newtonsoft.Json;
using NPOI.SS.Formula.Functions;
using NPOI.SS.Formula.Eval;
using System.Web;
using ESBasic;
using System.IO.Compression;
using NPOI.HSSF.Record.Crypto;
using System.ServiceProcess;
using Microsoft.VisualBasic;
using NPOI.SS.Formula.PTG;
using NPOI.HSSF.UserModel;
using NPOI.XSSF.UserModel;
using NPOI.OpenXmlFormats.Dml;
using NPOI.OpenXmlFormats.Dml.Spreadsheet;
using NPOI.OpenXmlFormats.Dml.Chart;
using System.Data.Common;
using Layout = EsWeb.Models.Layout;
using StackExchange.Redis;
namespace EsWeb.Controllers
{
    public partial class MbFuncController : MbFormBaseController
    {
        //添加或者编辑
        private MbRange Part2MbRange(int rangeId, int rangeOrder, MbFormLayout formLayout, MbScenario scena, Layout.Part part,MbChartRepository chartRepo,string mbFuncLinkId,string wftidOfScenarioLayout)
        {
            // Builds one range from a client part. Each part item becomes a range item with
            // FldOrder 1, 2, 3… in item order, and the range-level settings are copied from the
            // part. Charts are written through chartRepo as a side effect.
            MbRange range = new MbRange();
            range.RangeId = rangeId;
            int fldOrder = 1;
            List<MbRangeItem> items = new List<MbRangeItem>();
            // Declared outside the loop, so after the loop it holds the value from the last item
            // only. That value drives TabId and ShowType below.
            int tabId = 0;
            string strSwitchJson = "";
            string textAreaJson = "";
            foreach (var p in part.items)
            {
                // Reset for every item so one item's trigger list or switch or text-area JSON does
                // not carry over to the next item.
                List<EsWeb.Models.Trigger> triggers = new List<EsWeb.Models.Trigger>();
                strSwitchJson = "";
                textAreaJson = "";
                tabId = 0;
                // Print-style scenarios get no triggers. Workflow scenarios take triggers whose
                // scenarioType is blank or 0, and other scenarios take those with scenarioType 1.
                // The filter runs on the whole form's trigger list, so every item of a range gets
                // the same list.
                if (scena.ScenarioType != Enum_ScenarioType.PrintStyle)
                {
                    if (scena.ScenarioType == Enum_ScenarioType.WorkFlow)
                        triggers = formLayout.triggers.Where(e =>string.IsNullOrWhiteSpace(e.scenarioType) || ConvertHelper.ToInt32(e.scenarioType) == 0).ToList();
                    else
                        triggers = formLayout.triggers.Where(e =>!string.IsNullOrWhiteSpace(e.scenarioType) && ConvertHelper.ToInt32(e.scenarioType) == 1).ToList();

                    foreach (var v in triggers)
                    {
                        // Trims in place, which changes the trigger objects held by formLayout for
                        // later calls too.
                        v.v = v.v.Trim();
                    }
                }
           

                // An existing chart is deleted and saved again with ChartId 0. The ChartId read
                // after Save is the one stored on the range item.
                if (p.typ == Enum_MbInventoryItemAdvShowType.isChart)
                {
                    if (p.chart.ChartId > 0)
                    {
                        chartRepo.Delete(p.chart);
                    }
                    p.chart.ChartId = 0;
                    chartRepo.Save(p.chart);
                }
                else if (p.typ == Enum_MbInventoryItemAdvShowType.isField)
                {
                    // Field ids have the form "tab.field". For example, "12.34" gives tab 12 here
                    // and RtfId 34 on the range item.
                    tabId = ConvertHelper.ToInt32(p.id.Split('.')[0]);
                    if (p.sty == "switch")
                    {
                        // Only switches of stdType 3 with options are serialized. Empty open or
                        // close values default to "true" and "false" before the JSON is built.
                        if (p.stdType == 3 &&
                            p.switchOpt != null)
                        {       
                            if (string.IsNullOrEmpty(p.switchOpt.openV))
                                p.switchOpt.openV = "true";
                            if (string.IsNullOrEmpty(p.switchOpt.closeV))
                                p.switchOpt.closeV = "false";

                            strSwitchJson = ConvertHelper.ToJson(p.switchOpt);
                        }

                    }

                    if (p.sty == "textArea" && p.taOpt != null)
                    {
                        textAreaJson = ConvertHelper.ToJson(p.taOpt);
                    }

                }


                MbInventoryList list = null;
                // A stdType 5 item with a list spec gets its own inventory list. A titleFld that
                // does not parse stays 0.
                if (p.stdType == 5 && p.listSpec!=null)
                {
                    list = new MbInventoryList();
                    int fldId = 0;
                    int.TryParse(p.listSpec.titleFld, out fldId);
                    list.TitleFldId = fldId;
                    list.MultiFldArrange = (Enum_MbInventoryMultiFldArrange)p.listSpec.multiFldArrange;
                    list.ContainTitle = p.listSpec.containTitle;
                    foreach (string fldName in p.listSpec.descFlds)
                    {
                        // A non-positive result from GetInventoryFld is stored as FldId 0.
                        int descFldId = GetInventoryFld(fldName);
                        list.Items.Add(new MbInventoryItem()
                        {
                            UseType = Enum_MbFldUseType.Default,
                            ListId = list.ListId,
                            FldId = descFldId > 0 ? descFldId : 0
                        });
                    }
                    foreach (var filterFld in p.listSpec.filterFlds)
                    {
                        int filterFldId = GetInventoryFld(filterFld.FldId);
                        list.Items.Add(new MbInventoryItem()
                        {
                            UseType = filterFld.UseText == false ? Enum_MbFldUseType.Default : Enum_MbFldUseType.ListFilterText,
                            ListId = list.ListId,
                            FldId = filterFldId > 0 ? filterFldId : 0 
                        });
                    }
                }

                items.Add(new MbRangeItem()
                {
                    RangeId =rangeId,
                    RtfId = p.typ==Enum_MbInventoryItemAdvShowType.isField?ConvertHelper.ToInt32(p.id.Split('.')[1]):0,
                    ColSpan = p.colSpan,
                    DynamicLayout = triggers.Count==0?"":ConvertHelper.ToJson(triggers),
                    FldOrder = fldOrder++,
                    Hidden = p.hidden?1:0,
                    HideLabel = p.hideLabel?1:0,
                    ShowType = p.typ,
                    Title =p.typ==Enum_MbInventoryItemAdvShowType.isField && (string.IsNullOrEmpty(p.fldAliasOrName) || p.label==p.fldAliasOrName)?"":p.label,
                    InputStyle = p.sty,
                    ChartId = p.typ == Enum_MbInventoryItemAdvShowType.isChart ? p.chart.ChartId : 0,
                    Style = p.style,
                    Attrs = p.attrs,
                    SwitchOpt = strSwitchJson,
                    TAOpt = textAreaJson,
                    StyleFactor = ConvertHelper.ToJson(new StyleFactor(p.bt,p.stdType)),
                    OnlyCamera = p.onlyCamera,
                    StdList = list

                });
            }


            range.AutoExpend = 1;
            range.ColNumEachNum =part.coln;
            range.DftState =part.dftState;
            // The grid's field ids, names, totals and widths are joined into parallel comma lists,
            // so position n of each list refers to the same column. A null or empty fldsInGrid
            // stores "".
            range.FldsInGrid = (part.fldsInGrid!=null &&part.fldsInGrid.Count()>0)? ConvertHelper.ToJson(new FldIdNames()
            {
                FldIds = string.Join(",", part.fldsInGrid),
                FldNames = string.Join(",",part.fldNamesInGrid),
                Totals = string.Join(",", part.totalFlds),
                Widths = string.Join(",", part.colWidthsInGrid)
            }) : "";
            // The list fields are stored the same way, with ids and names only.
            range.FldsInList =(part.fldsInList!=null && part.fldsInList.Count() >0)? ConvertHelper.ToJson(new FldIdNames()
            {
                FldIds= string.Join(",", part.fldsInList),
                FldNames = string.Join(",", part.fldNamesInList)
                
            }):"";
            range.FldTitlePos = FromLayoutUtils.SetPartLayout(part.partLayout);
            range.FstRowLabel = part.fstRowLabel ? 1 : 0;
            range.HideLabel = part.hideLabel ? 1 : 0;
            range.LeftFixColNum = part.leftFixColNum;

            range.Items = items;

            range.RecLayout = part.recLayout;
            range.ScenarioId =scena.ScenarioId;
            range.RangeOrder = rangeOrder;
            // Uses the tab of the last field item. If the last item is not a field, tabId is 0 and
            // the part's own tabId is used.
            range.TabId = tabId > 0 ? tabId : part.tabId;
            // The range is expanded when the function's link id equals that tab id as a string.
            // For example, link id "12" with tabId 12 gives MainTabFldExpanded, and anything else
            // gives MainTabFlds.
            range.ShowType = mbFuncLinkId == tabId.ToString() ? Enum_RangeShowType.MainTabFldExpanded : Enum_RangeShowType.MainTabFlds;
            // A listTitleFld that is not an integer stores 0.
            range.ListTitleFldId = Pubfunc.IsInt(part.listTitleFld) ? ConvertHelper.ToInt32(part.listTitleFld):0;
            range.ListId = 0;
            range.RangeTitle = part.name;
            range.RangeShowTitle = part.title ? 1 : 0;
            range.CrossMark = part.mark;
            range.Style = part.style;
            range.MultiFldArrange = (Enum_MbInventoryMultiFldArrange)part.multiFldArrange;
            range.ContainTitle = part.containTitle;
            range.PageId = part.pageId;


            return range;
        }

        public ApiResult SaveFormLayout()
        {
            // PostStr holds the whole layout as JSON: layouts, triggers, action bars and print
            // config.
            var strJson = Request["PostStr"];
            MbFormLayout formLayout = ConvertHelper.ToJsonObj<MbFormLayout>(strJson);
            string rtId = Request["rtId"];

            int idFunc = ConvertHelper.ToInt32(Request["id"]);

            // A numeric id or an rtId is required. When both are given, rtId wins at the lookup
            // below.
            if (idFunc == 0 && string.IsNullOrWhiteSpace(rtId))
            {
                return Api(-1, Util.GetString(mRm, "R84054", "参数错误"));
            }
            var funcInfoRepo = new MbFuncInfoRepository();
            funcInfoRepo.Connect(st);

            // Opens the transaction here. The scenario, range, page, link and chart repositories
            // join it, so the commit below writes everything or nothing.
            bool blTrans = false;
            funcInfoRepo.BeginTrans(ref blTrans);

            MbFuncInfo oFunc = string.IsNullOrWhiteSpace(rtId) ? funcInfoRepo.GetOne(idFunc) : funcInfoRepo.GetFuncInfoByLinkId(rtId);

            

            if (oFunc == null)
                EchoError(funcInfoRepo);

            MbScenarioRepository scenarioRepo =new MbScenarioRepository(st);
            scenarioRepo.JoinTrans(funcInfoRepo);
            MbRangeRepository rangeRepo = new MbRangeRepository(st);
            rangeRepo.JoinTrans(funcInfoRepo);
            MbPageRepository pageRepository = new MbPageRepository(st);
            pageRepository.JoinTrans(funcInfoRepo);
            List<MbScenario> oldScenarios = scenarioRepo.GetAll(oFunc.FuncId);

            MbScenarioLinkRepository scenarioLinkRepo=new MbScenarioLinkRepository(st);
            scenarioLinkRepo.JoinTrans(funcInfoRepo);

            List < Layout > layouts = new List<Layout>();
            // When no existing scenario carries the function's LinkId, layouts are filtered by
            // MbScenario.IsShowType. Otherwise this keeps layouts with ShowType 0, a blank wftid,
            // or one of "_read", "_fill" or "_prt". Blank wftids are then skipped by the mapping
            // below.
            if (oldScenarios.FirstOrDefault(e => e.LinkId == oFunc.LinkId) == null)
            {
                layouts = formLayout.layouts.Where(e => MbScenario.IsShowType(e.ShowType, e.wftid)).ToList();
            }
            else
            {
                layouts = formLayout.layouts.Where(e => e.ShowType==0 ||  string.IsNullOrWhiteSpace(e.wftid) || e.wftid == "_read" || e.wftid == "_fill" || e.wftid=="_prt").ToList();
            }

            foreach (var layout in layouts)
            {
                MbScenario scenaToDel = null;
                Enum_ScenarioType scenaType = 0;
                int tid = 0;
                // Maps wftid to a scenario type. "_read", "_fill" and "_prt" pick the single
                // existing scenario of that type. A positive integer is a workflow id matched on
                // TId. Any other value is skipped.
                if (layout.wftid == "_read")
                {
                    scenaToDel = oldScenarios.FirstOrDefault(e => e.ScenarioType == Enum_ScenarioType.Readonly);
                    scenaType = Enum_ScenarioType.Readonly;
                }
                else if (layout.wftid == "_fill")
                {
                    scenaToDel = oldScenarios.FirstOrDefault(e => e.ScenarioType == Enum_ScenarioType.FillRc);
                    scenaType = Enum_ScenarioType.FillRc;
                }
                else if (layout.wftid == "_prt")
                {
                    scenaToDel = oldScenarios.FirstOrDefault(e => e.ScenarioType == Enum_ScenarioType.PrintStyle);
                    scenaType = Enum_ScenarioType.PrintStyle;
                }
                else if (Pubfunc.IsInt(layout.wftid) && ConvertHelper.ToInt32(layout.wftid) > 0)
                {
                    tid = ConvertHelper.ToInt32(layout.wftid);
                    scenaToDel = oldScenarios.FirstOrDefault(e => e.TId == tid);
                    scenaType = Enum_ScenarioType.WorkFlow;
                }
                else
                {
                    continue;
                }
                
                // Looks up the action bar with the same wftid. Print scenarios always store an
                // empty ActionBar.
                var action = formLayout.actionBars.FirstOrDefault(a => a.wftid == layout.wftid);


                bool bFirstWfLink = false;

                // When no scenario matches, a new one is created. bFirstWfLink marks a new
                // workflow scenario, so its link to the workflow is written only when the scenario
                // is first created.
                if (scenaToDel == null)
                {
                    MbScenario sceNa = new MbScenario();
                    scenaToDel = sceNa;
                    scenaToDel.ScenarioType = scenaType;
                    scenaToDel.TId = tid;
                    if((scenaToDel.TId > 0))
                        bFirstWfLink = true;
                }
                // Existing and new scenarios both get the current function, the layout's show type
                // and State 1 before saving.
                scenaToDel.FuncId = oFunc.FuncId;
                scenaToDel.ShowType = (Enum_ScenarioShowType)layout.ShowType; ;
                scenaToDel.State = 1;
                scenaToDel.ActionBar = action == null||layout.wftid == "_prt" ? "" : ConvertHelper.ToJson(action);
                if (!scenarioRepo.Save(scenaToDel))
                {
                    EchoError(scenarioRepo);
                }

                if ((scenaToDel.TId > 0) && bFirstWfLink)
                {
                    // Links the saved scenario to its workflow id, passed as a string.
                    if (!scenarioLinkRepo.SetLinks(scenaToDel.ScenarioId, "" + scenaToDel.TId))
                    {
                        EchoError(scenarioLinkRepo);
                    }

                }


                // Removes the scenario's old pages before rebuilding them. Ranges are removed
                // separately below.
                if (!pageRepository.Clear(scenaToDel.ScenarioId))
                {
                    EchoError(rangeRepo);
                }

                // Layouts with ShowType 2 save no pages, and their parts keep the page ids sent by
                // the client.
                if (layout.ShowType != 2)
                {
             
                    // Groups the parts by client page id, ordered by part order, before any pageId
                    // is rewritten.
                    var partsOfPages = layout.pages.ToDictionary(pg => pg, pg => layout.parts.Where(p => p.pageId == pg.id).OrderBy(e => e.order).ToList());
                    foreach (var page in layout.pages)
                    {
                        MbPage mbPage = new MbPage()
                        {
                            PageTitle = page.title,
                            ScenarioId = scenaToDel.ScenarioId
                        };
                        if (!pageRepository.Save(mbPage))
                        {
                            EchoError(pageRepository);
                        }
                        // Taken before the loop, so a later page whose client id equals this new
                        // PageId does not pick them up again; moving each part to the end leaves
                        // parts grouped page by page in order.
                        List<Layout.Part> tt1 = partsOfPages[page];
                        foreach (var part in tt1)
                        {
                            // Points each part at the database id of its saved page.
                            part.pageId = mbPage.PageId;
                            layout.parts.Remove(part);
                            layout.parts.Add(part);
                        }
                         
                    }
                }

                // Clears every old range of the scenario, so the loop below recreates them all.
                if (!rangeRepo.Clear(scenaToDel.ScenarioId))
                {
                    EchoError(rangeRepo);
                }

               
                int index = 1;
                // Reserves one system id per part. For example, with 3 parts and a returned 100,
                // the ranges get ids 100, 101 and 102 with RangeOrder 1, 2 and 3.
                int partId = DBHelper.GetSysId(thisConn.m_stateForEsCore3, CESEnum_SysId.SysIdMbRangeId, layout.parts.Count);
                MbChartRepository chartRepo = new MbChartRepository(st);
                chartRepo.JoinTrans(funcInfoRepo);
                // Parts are visited in the order left by the page loop, so RangeOrder follows page
                // order when pages were saved.
                foreach (var part in layout.parts)
                {


                    var range = Part2MbRange(partId, index, formLayout, scenaToDel, part, chartRepo,oFunc.LinkId,layout.wftid);

                    if (!rangeRepo.Save(range))
                    {
                        EchoError(rangeRepo);
                    }

                    partId++;
                    index++;
                }
 
            }

            // Print configuration is written only when the client sent a non-empty value.
            if (!string.IsNullOrEmpty(formLayout.prtCfg))
            {
                oFunc.PrtCfg = formLayout.prtCfg;
                if (!funcInfoRepo.Save(ref oFunc))
                {
                    EchoError(funcInfoRepo);
                }
            }

      
            // Commits every write made by the joined repositories.
            if (!funcInfoRepo.CommitTrans(ref blTrans))
            {
                EchoError(funcInfoRepo);
            }





                return Api();
        }

        /// <summary>
        /// Deletes one scenario of a function so that its layout is reset.
        /// </summary>
        public ApiResult ResetFormLayout()
        {
            string rtId = Request["rtId"];
            string wftId = Request["wftId"];

            // Both rtId and wftId are required.
            if (string.IsNullOrWhiteSpace(wftId) || string.IsNullOrWhiteSpace(rtId))
                return Api(-1, Util.GetString(mRm, "R84054", "参数错误"));

            Enum_ScenarioType type;
            int tid = 0;
            MbScenarioRepository scenarioRepo = new MbScenarioRepository(st);
            scenarioRepo.Connect(st);
            // Maps the special ids to their scenario types. Any other value is read as a workflow
            // id; when it is not numeric, the conversion's result is used as tid.
            switch (wftId)
            {
                case "_fill":
                    type = Enum_ScenarioType.FillRc;
                    break;
                case "_read":
                    type = Enum_ScenarioType.Readonly;
                    break;
                case "_prt":
                    type = Enum_ScenarioType.PrintStyle;
                    break;
                default:
                    tid = ConvertHelper.ToInt32(wftId);
                    type = Enum_ScenarioType.WorkFlow;
                    break;
            }

            MbScenario scenaToDel = scenarioRepo.GetOne(rtId, type, tid);
            // A missing scenario is not an error; the call still returns success.
            if (scenaToDel != null &&scenaToDel.ScenarioId > 0)
            {
                if (!scenarioRepo.Delete(scenaToDel))
                {
                    EchoError(scenarioRepo);
                }
            }
            return Api();
        }
    }
}
