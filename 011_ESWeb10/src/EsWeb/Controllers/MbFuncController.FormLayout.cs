/*
 * Builds the layout description a client needs to render one form and returns it as a single Api
 * result. GetFormLayout finds the function record from the "rtId" link id or the numeric "id". It
 * then loads the record's tables, scenarios, workflow tasks, list settings and template. Each
 * scenario becomes a Layout through NewSenialLayout and AppendPage, and generated scenarios with
 * ScenarioId 0 share the first part list built for them. BindTasks then gives every workflow task
 * without a matching scenario layout its own copy of the read-only layout. Option values for
 * standard fields are loaded once per StdId and reused by both the layout parts and the returned
 * field list.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web.Mvc;
using System.Web.Http;
using System.Data;
using System.Web;
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;
using EsWeb;
using EsWeb.Models;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
  public partial class MbFuncController : MbFormBaseController
  {
      /// <summary>
      /// Wraps a part list in a Layout with fixed action bar settings: solid style, icons on top,
      /// no buttons and no custom bar. wftid carries the scenario suffix or task id that BindTasks
      /// later matches against.
      /// </summary>
      Layout NewSenialLayout(List<Layout.Part> oLyParts, string wftid, int showType, bool isDefault)
      {
          Layout ly = new Layout()
          {
              abBtnStyle = "solid",
              abIconPosition = "top",
              btns = new List<object>(),
              customActionBar = false,
              parts = oLyParts,
              wftid = wftid,
              ShowType = showType,
              isDefault = isDefault
          };
          return ly;
      }
      public ApiResult GetFormLayout()
      {
          // Two request keys are read: "id" as a number and "rtId" as the link id. When the link
          // id is present it takes precedence in the lookup below.
          var rtId = ConvertHelper.ToInt32(Request["id"]);
          string cusTId = Request["rtId"];
          // With neither key the request fails with code -1 before any repository is opened.
          if (rtId == 0 && string.IsNullOrWhiteSpace(cusTId))
          {
              return Api(-1, Util.GetString(mRm, "R84054","参数错误"));
          }
          var osharedParas = new Dictionary<string, long>();
          
          var repo = new MbFuncInfoRepository();
          repo.Connect(st, "", "");

          MbFuncInfo funcInfo = null;
          //ok
          if (!string.IsNullOrWhiteSpace(cusTId))
          {
              funcInfo = repo.GetFuncInfoByLinkId(cusTId, true);
          }
          else
          {
              funcInfo = repo.GetOne(rtId, true);
          }
          // A FuncId of 0 means the link has no menu entry yet. InitFormOrQryFunc creates one, and
          // the record is then read again by the link id.
          if (funcInfo.FuncId == 0)
          {//not exists in menu, new one to show.
              InitFormOrQryFunc(cusTId, false, false);
              funcInfo = repo.GetFuncInfoByLinkId(cusTId, true);
              if (funcInfo == null)
              {
                  EchoError(repo);
              }


          }
          var rttRepo = new ESRtTableRepo();
          rttRepo.Connect(st, "", "");
          // These tables feed three things: the default ranges, the option caches and the tabs
          // list, whose fields and attachment fields are sent to the client.
          var rtts = rttRepo.GetAll(funcInfo.LinkId, true, false, false, true);
          if (rtts == null)
          {
              EchoError(rttRepo);
          }

          var scenarioRepo = new MbScenarioRepository(st);
          var scenarios = scenarioRepo.GetAll(funcInfo.FuncId);
          if (scenarios == null)
          {
              EchoError(scenarioRepo);
          }
          // Makes sure one Default, one FillRc and one PrintStyle scenario exist. Any that are
          // added get ScenarioId 0, which the loop below treats as generated and builds from
          // default ranges.
          if (scenarios.Where(i => i.ScenarioType == Enum_ScenarioType.Default).FirstOrDefault() == null)
          {
              scenarios.Add(new MbScenario() { ScenarioId = 0, TId = 0, ScenarioType = Enum_ScenarioType.Default, ShowType = Enum_ScenarioShowType.normal });
          }
          if (scenarios.Where(i => i.ScenarioType == Enum_ScenarioType.FillRc).FirstOrDefault() == null)
          {
              scenarios.Add(new MbScenario() { ScenarioId = 0, TId = 0, ScenarioType = Enum_ScenarioType.FillRc, ShowType = Enum_ScenarioShowType.normal });
          }
          if (scenarios.Where(i => i.ScenarioType == Enum_ScenarioType.PrintStyle).FirstOrDefault() == null)
          {
              scenarios.Add(new MbScenario() { ScenarioId = 0, TId = 0, ScenarioType = Enum_ScenarioType.PrintStyle, ShowType = Enum_ScenarioShowType.normal });
          }
          // A Readonly scenario is appended on every call, as the last entry. Its layout is kept
          // apart as filling instead of being added to layouts.
          scenarios.Add(new MbScenario() { ScenarioId = 0, TId = 0, ScenarioType = Enum_ScenarioType.Readonly, ShowType = Enum_ScenarioShowType.normal });
          // optionStdValCache maps a StdId to its option strings and is filled once per StdId.
          // xyCache maps a field id to whether that field's standard control is a checkbox.
          var optionStdValCache = new Dictionary<int, ArrayList>();
          var xyCache = new Dictionary<int, bool>();
          ESStdFormControls stdControls = new ESStdFormControls();
          ESStdFormControlRepo stdControlRepo = new ESStdFormControlRepo();
          stdControlRepo.Connect(st, "", "");
          foreach (var rtt in rtts)
          {
              
              foreach (var rtFld in rtt.Fields.Where(i=>i.StdId > 0))
              {
                  if (!optionStdValCache.ContainsKey(rtFld.StdId))
                  {

                      // Dropdowns read their values through GetDropdown. Other standard types load
                      // the control into stdControls at most once and copy its ValSet as strings.
                      if (rtFld.StdType == CESEnum_StdType.stdDropdown)
                      {//处理下拉菜单的情况
                          optionStdValCache.Add(rtFld.StdId, EsWeb.Models.EsWebCore.GetDropdown(thisConn, rtFld.StdId));
                      }
                      else 
                      {
                          ESStdFormControl stdControl;
                          if (!stdControls.ContainsId(rtFld.StdId))
                          {
                              stdControl = stdControlRepo.GetOne(rtFld.StdId);
                              stdControls.Add(stdControl.Id.ToString(), stdControl, stdControl.Id);
                          }
                          stdControl = stdControls.ItemById(rtFld.StdId);
                          optionStdValCache.Add(rtFld.StdId, new ArrayList(stdControl.ValSet.Select(i => i.ToString()).ToArray<string>()));
                      }
                  }
                  // Only fields of unknown standard type get an xyCache entry. Dictionary.Add
                  // throws if the same field id is met twice.
                  if (rtFld.StdType == CESEnum_StdType.unknown)
                  {
                      xyCache.Add(rtFld.Id,stdControls.ItemById(rtFld.StdId).ControlType == CESEnum_StdFormControlType.Checkbox);
                  }
              }
          }
          var actions = new List<object>();
          var MbCharts = new MbChartRepository(st);
          Layout filling = null;
          var layouts = new List<Layout>();
          var triggers = new List<Trigger>();
          List<Layout.Part> headerPart = null;
          List<Layout.Part> parts = null;
          foreach (var scena in scenarios)
          {
              parts = null;
              var isDefault = false;
              var id = scena.TId;
              string idF = id.ToString();
              // idF tags part ids and becomes the layout's wftid. It is "_prt" for print, "_fill"
              // for fill, "_read" for default and empty for read-only. Any other type uses the TId
              // number, so a scenario with TId 12 gives wftid "12", which BindTasks matches to
              // task 12.
              if (scena.ScenarioType == Enum_ScenarioType.PrintStyle)
              {
                  idF = "_prt";
              }
              else if (scena.ScenarioType == Enum_ScenarioType.FillRc)
              {
                  idF = "_fill";
              }
              else if (scena.ScenarioType == Enum_ScenarioType.Default)
              {
                  idF = "_read";
              }
              else if (scena.ScenarioType == Enum_ScenarioType.Readonly)
              {
                  idF = "";
              }
              //actionbar
              if (!string.IsNullOrEmpty(scena.ActionBar))
              {
                  // Action bars from all scenarios are parsed and collected, in scenario order,
                  // into one shared list.
                  actions.Add(ConvertHelper.ToJsonObj<ActionBar>(scena.ActionBar));
              }
              List<MbRange> ranges = null;
              // For a ScenarioId of 0, the first such scenario builds ranges from the tables.
              // Later ones reuse that same part list object, so their part ids keep the first
              // scenario's idF. For example, the Readonly layout carries "_read" part ids when a
              // generated Default came before it.
              if (scena.ScenarioId == 0)
              {
                  isDefault = true;
                  if (headerPart != null)
                  {
                      parts = headerPart;
                  }
                  else
                  {
                      ranges = EsWeb.Models.EsFuncBook.MakeDefaultMbRanges(rtts);
                  }
                  
              }
              else
              {
                  // Stored scenarios use their own saved ranges.
                  ranges = scena.RangeList;
              }
              if (parts == null)
              {
                  // Parts are built from the ranges, the option and checkbox caches and the idF
                  // suffix. The triggers list is shared by all scenarios and returned as one list.
                  parts = MbRanges2LayoutParts(ranges, rtts, optionStdValCache, xyCache, triggers, idF);
              }

              var ly = NewSenialLayout(parts, idF, (int)scena.ShowType, isDefault);

              //pages
              AppendPage(ly, scena);
              // headerPart is set once, from the first generated scenario, and stays fixed
              // afterwards.
              if (isDefault && headerPart == null)
              {
                  headerPart = parts;//作为剩下的接续。
              }
              // The read-only layout serves two roles: it is returned as fillStyleUrl and it is
              // the template BindTasks copies for tasks.
              if (scena.ScenarioType != Enum_ScenarioType.Readonly)
              {
                  layouts.Add(ly);
              }
              else
              {
                  filling = ly;
              }

          }
          // When no scenario has an action bar, one default top link bar with an empty body is
          // supplied instead.
          if (actions.Count == 0)
          {
              actions.Add(new
              {
                  type = "link",
                  body = new List<object>(),
                  defAct = true,
                  pos = "top",
                  txt = ""
              });
          }
          //bind list fld
          var jsonFlds = new List<object>();
          
          // Builds the tabs list: one entry per table, holding its fields and attachment fields.
          foreach (var rtt in rtts)
          {
              var fld = new List<object>();
              foreach (var rt in rtt.Fields)
              {
                  var baseType = (int)rt.BaseType;
                  var textTag = "";
                  var size = 0;
                  var dataType = "";
                  // The ref parameters let GetFldBaseTypeAndStyle adjust baseType and fill
                  // textTag, dataType and size. Only baseType and textTag are used below.
                  GetFldBaseTypeAndStyle(ref baseType, ref textTag, ref dataType, ref size,"",rt,"");
                  // fullName falls back to "table.field". A field whose StdId has no cached
                  // options, or an empty list, gets two placeholder options: the localized option
                  // label followed by 1 and then 2.
                  fld.Add(new 
                      {
                          bas = baseType,
                          fullName = string.IsNullOrWhiteSpace(rt.FullName)?rtt.Name + "." + rt.Name:rt.FullName,
                          hmk = rt.HeadMark,
                          id = rt.Id,
                          idF = rtt.Id + "." + rt.Id,
                          nm = rt.Name,
                          nmA = rt.Alias,
                          nn = rt.NotNull,
                          options = (rt.StdId > 0 && optionStdValCache != null && optionStdValCache.ContainsKey(rt.StdId) && optionStdValCache[rt.StdId].Count > 0) ? optionStdValCache[rt.StdId] : new ArrayList { Util.GetString(mRm,"R35012","选项") + 1, Util.GetString(mRm,"R35012","选项") + 2 },
                          stdId = rt.StdId,
                          std = (int)rt.StdType,
                          stdNm = rt.StdName,
                          sty = rtt.Style,
                          tId = rtt.Id,
                          typ = rt.DataType,
                          typT = textTag,
                          isVirtual = rt.IsVirtual,
                      });
              }
              // Image attachments get an empty typT, and other attachments get "file". When
              // AttachmentType prints as empty, typ falls back to "jpg" for images and "bin"
              // otherwise.
              var attachFlds = rtt.AttchFields.Select(i => new {
                  nm=i.Name,
                  bas=i.BaseType,
                  rttId=rtt.Id,
                  typT=i.isImage?"":"file",
                  typ = i.AttachmentType.ToString()==""?(i.isImage?"jpg":"bin"):i.AttachmentType.ToString()})
                  .ToList();
              jsonFlds.Add(new
              {
                  id=rtt.Id,
                  name=rtt.Name,
                  style=(int)rtt.Style,
                  fields=fld,
                  attachFields=attachFlds
              });
          }
          var tasks = new List<object>();
          var repoTasks = new WfTaskRepository(st);
          var retTasks = repoTasks.GetAll(funcInfo.LinkId);
          if (retTasks == null)
          {
              EchoError(repoTasks);
          }
          var repoWf = new cWorkflowRepo();
          repoWf.Connect(st, "", "");
          //优先绑定有样式定义的工作流
          BindTasks(retTasks.Where(i => i.IsDefSen).ToList(), layouts, tasks, repoWf, filling);
          BindTasks(retTasks.Where(i => !i.IsDefSen).ToList(), layouts, tasks, repoWf, filling);
          var oList = new MbInventoryList();
          // A FormList of 0 or less keeps the empty list object. Otherwise the stored list is
          // loaded against the tables and, when found, synchronised with them.
          if (funcInfo.FormList > 0)
          {
              var oListRepo = new MbInventoryListRepository(st, false);//List 
              oList = oListRepo.GetOne(funcInfo.FormList, rtts);
          }
          if (oList != null)
          {
              this.SyncCustomContentTable(oList,rtts);
          }
          // GetOne's result may be null. The coalesce ensures the list spec below always reads
          // from an object.
          oList = oList ?? new MbInventoryList();

          // Icon and location field ids of 0 or less are sent as empty strings. The title field
          // falls back to the list's SysVar in the same case.
          var listSpec = new ListSpec()
          {
              coln = oList.ColNumEachRow,
              hideLabel = false,
              iconFld = oList.IconFldId<=0?"":oList.IconFldId.ToString(),
              locFld =oList.LocFldId<=0?"":oList.LocFldId.ToString(),
              id = "",
              name = "",
              partLayout = EsWeb.Models.FromLayoutUtils.GetPartLayout(oList.FldTitlePos),
              titleFld = oList.TitleFldId <= 0?oList.SysVar:oList.TitleFldId.ToString(),
              typ = ((int)oList.ShowType).ToString(),
              multiFldArrange = (int)oList.MultiFldArrange,
              containTitle = oList.ContainTitle,
          };
          foreach (var inventoryItem in oList.Items)
          {
              // Items are sorted by use type. Default items go to descFlds, as either a "sysVar."
              // name or a field id. Filter items go to filterFlds, and the text variant also sets
              // UseText. Total items go to totalFlds. Any other use type is dropped.
              if (inventoryItem.UseType == Enum_MbFldUseType.Default)
              {
                  if (!string.IsNullOrEmpty(inventoryItem.SysVar) && inventoryItem.SysVar.StartsWith("sysVar."))
                  {
                      listSpec.descFlds.Add(inventoryItem.SysVar);
                  }
                  else
                  {
                      listSpec.descFlds.Add((inventoryItem.FldId).ToString());
                  }
              }
              else if (inventoryItem.UseType == Enum_MbFldUseType.ListFilter)
              {
                  listSpec.filterFlds.Add(new FilterFld()
                  {
                      FldId = inventoryItem.FldId + ""
                  });
              }
              else if (inventoryItem.UseType == Enum_MbFldUseType.ListFilterText)
              {
                  listSpec.filterFlds.Add(new FilterFld()
                  {
                      FldId = inventoryItem.FldId + "",
                      UseText = true
                  });
              }
              else if (inventoryItem.UseType == Enum_MbFldUseType.Total)
              {
                  listSpec.totalFlds.Add(inventoryItem.FldId+"");
              }
          }
          foreach (var inventoryAdvItem in oList.ItemAdvs)
          {
              var id = "";
              // Field items get the id "table.field". Split lines and system variables get
              // "typ-{showType}.{OrdNum}", for example "typ-3.5" for show type 3 at position 5.
              // Any other show type keeps an empty id.
              if (inventoryAdvItem.ShowType == Enum_MbInventoryItemAdvShowType.isField)
              {
                  id = inventoryAdvItem.TabId + "." + inventoryAdvItem.FldId;
              }
              else if (inventoryAdvItem.ShowType == Enum_MbInventoryItemAdvShowType.isSplitLine || inventoryAdvItem.ShowType == Enum_MbInventoryItemAdvShowType.isSysVar || inventoryAdvItem.ShowType == Enum_MbInventoryItemAdvShowType.isSysVar)
              {
                  id = "typ-" + (int)inventoryAdvItem.ShowType + "." + inventoryAdvItem.OrdNum;
              }
              // A dotted title is shown by its second segment, so "Orders.Amount" becomes the
              // label "Amount".
              listSpec.items.Add(new PartItem()
              {
                  colSpan = inventoryAdvItem.ColSpan,
                  label = inventoryAdvItem.Title.Contains(".")?inventoryAdvItem.Title.Split('.')[1]:inventoryAdvItem.Title,
                  fldAliasOrName = inventoryAdvItem.FldName,
                  id = id,
                  hideLabel = inventoryAdvItem.HideLabel == 1 ? true : false,
                  typ = inventoryAdvItem.ShowType,
                  sysVar=inventoryAdvItem.SysVar,
                  sty = "listDgnText",
                  style=inventoryAdvItem.Style,
              });
          }
          // The list is cached per database and link id, so a request that only gave a numeric
          // "id" shares the key ending in an empty link id.
          WebCache.Set<MbInventoryList>("MbInventoryList-" + st.db + "-" + cusTId, oList, 5d);

          var repoTmp = new cTmpRepo();
          repoTmp.Connect(st, "", "");
          // The template supplies the auto-fill, prompt-next, read-only and auto-active settings
          // used in the result.
          var oTmp = repoTmp.GetOne(funcInfo.LinkId, CESEnum_KeyName.esByRt, false, false);
          if (oTmp == null)
          {
              EchoError(repoTmp);
          }
          IconProp oIconPropParsed;
          // When IconProp JSON is stored, it supplies both the icon and its colour settings.
          // Otherwise the icon comes from the record and uses the theme colour.
          if (!string.IsNullOrWhiteSpace(funcInfo.IconProp))
          {
              oIconPropParsed = ConvertHelper.ToJsonObj<IconProp>(funcInfo.IconProp);
          }
          else
          {
              oIconPropParsed = null;
          }


          MakeWaterMarkingWrapper(funcInfo);

          // The watermark wrapper is prepared first, and then its text is converted through
          // Desc2Spec_ for this link.
          funcInfo.ESWaterMarking.WaterMarking.Word = Desc2Spec_(funcInfo.LinkType, funcInfo.LinkId,
              funcInfo.ESWaterMarking.WaterMarking.Word, false);
          
          
          // Only icons whose path contains "chart" are kept, made relative. Every other icon
          // becomes an empty string.
          funcInfo.Icon = funcInfo.Icon.Contains("chart")?Util.MakeRelative(funcInfo.Icon):"";
          var repoM = new cESM();
          repoM.Connect(thisConn.m_stateForEsCore3, "", "");
          // Records the opening in the current user's recent list under the template-open type,
          // passing 10 as the last argument.
          repoM.SaveURecent(thisConn.m_stateForEsCore3.loginInfo.userId, Enum_URecType.eRecTmpOpen, cusTId, 10);

          // mode is Designer when DirectFill is set and Runtime otherwise. autoFillOnLoad reduces
          // to whether AutoSaveFillRtfIds is non-blank, because Split always returns at least one
          // element.
          return Api(new
          {
              actions = actions,
              autoSaveFillRtfIds = !string.IsNullOrWhiteSpace(oTmp.Prop.AutoSaveFillRtfIds)?oTmp.Prop.AutoSaveFillRtfIds.Split(',') :new string[]{},
              mode = funcInfo.DirectFill?((int)FormMode.Designer):((int)FormMode.Runtime),
              iconUrl = "",
              icon = oIconPropParsed != null ? oIconPropParsed.icon : funcInfo.Icon,
              iconProp = oIconPropParsed != null ? oIconPropParsed.iconProp : new IconColorProp { useThemeColor = true },
              linkId = funcInfo.LinkId,
              linkName = funcInfo.FuncName,
              layout = layouts,
              listSpec = listSpec,
              menuName = funcInfo.LinkName,
              filters = new List<object>(),
              tabs = jsonFlds,
              tasks = tasks,
              triggers = triggers,
              autoActiveFld = GetAutoActiveFld(oTmp.Prop,rtts),
              isOuterLink = funcInfo.IsOuterLink,
              linkUserId = funcInfo.LinkUserId,
              linkUserName = funcInfo.LinkUserName,
              visitor = funcInfo.Visitor,
              autoFillOnLoad = !string.IsNullOrWhiteSpace(oTmp.Prop.AutoSaveFillRtfIds) && oTmp.Prop.AutoSaveFillRtfIds.Split(',').Length > 0,//自动填充的throttle
              promptNext = oTmp.Prop.PromptNext,
              charts = GetChartList(funcInfo.LinkId,rtts),
              db=st.db,
              enable = funcInfo.Enable,
              waterMarking = funcInfo.ESWaterMarking,
              waterMarkingUseRange = funcInfo.WaterMarkingUseRange,
              waterMarkingUseType = funcInfo.WaterMarkingUseType,
              readonlyForm = oTmp.QryOnly,
              printCfg = funcInfo.PrtCfg,
              fillStyleUrl = filling,
              applyConditionFormat = funcInfo.ApplyConditionFormat,
              promptNextSilent = oTmp.Prop.PromptNextSilent
          });
      }

      /// <summary>
      /// Gives a layout its pages, deciding whether parts are grouped onto pages or shown one per
      /// page.
      /// </summary>
      void AppendPage(Layout ly, MbScenario scena)
      {
          //pages
          if (scena.PageList == null || scena.PageList.Count == 0)
          {
              ly.pages = new List<Layout.Page>();
              if (scena.ShowType == Enum_ScenarioShowType.normal)
              {
                  ly.pages.Add(new Layout.Page()
                  {
                      title = "",
                      parts = ly.parts.Select(i => i.id).ToList()
                  });
              }
              else
              {
                  ly.pages.AddRange(ly.parts.Select(i => new Layout.Page()
                  {
                      title = i.name,
                      parts = new List<string> { i.id }
                  }));
              }
          }
          else
          {
              // Stored pages each collect the parts whose pageId matches theirs. A part whose
              // pageId matches no page appears on none.
              ly.pages = scena.PageList.Select(i => new Layout.Page()
              {
                  title = i.PageTitle,
                  parts = ly.parts.Where(p => p.pageId == i.PageId).Select(p => p.id).ToList()
              }).ToList();
          }
          //end
      }

      /// <summary>
      /// For each workflow task, gathers its field permissions into the tasks list and makes sure a
      /// layout exists whose wftid equals the task id.
      /// </summary>
      private void BindTasks(
          List<WfTask> taskList,
          List<Layout> layouts,
          List<object> tasks,
          cWorkflowRepo oWfRepo,
          Layout dftLayout)
      {
          foreach (var t in taskList)
          {
              var wftFlds = new List<object>();
              var sysWftFld = new cWftFlds();
              // InitWftFlds fills sysWftFld through a ref parameter with the task's per-table
              // field settings, including whether each field is editable.
              oWfRepo.InitWftFlds(t.RtId, t.TaskId, ref sysWftFld);
              foreach (var wftFld in sysWftFld)
              {
                  wftFlds.Add(new
                      {
                          tId = wftFld.RttId,
                          tName = wftFld.DtName,
                          rtfId = wftFld.RtfId,
                          rtfName = wftFld.RtfName,
                          editable = wftFld.Editable
                      });
              }
              // A scenario whose TId equals the task id, or a clone made for an earlier task,
              // already supplies this layout, so no copy is made.
              if (layouts.FirstOrDefault(i => i.wftid == t.TaskId + "") == null)
              {
                  // The copy starts from the read-only layout passed in. It is then retagged with
                  // the task id.
                  var oLayout = Util.Clone<Layout>(dftLayout);
                  oLayout.wftid = t.TaskId + "";
                  for (var j = 0; j < oLayout.parts.Count; ++j)
                  {
                      var part = oLayout.parts[j];
                      // Parts are renamed by task and position, so task 7 gets part ids
                      // "p_-1_7_0", "p_-1_7_1" and so on.
                      part.id = "p_-1_" + t.TaskId + "_" + j;
                  }
                  layouts.Add(oLayout);
              }
              tasks.Add(new
              {
                  wftFlds = wftFlds,
                  id = t.TaskId,
                  name = t.TaskName
              });
          }
      }
  }
}
