/*
 * Serves and stores the layout and properties of a function backed by a query. GetQryLayout loads
 * the function record, its query, its scenarios and its list settings, and returns a response with
 * one layout per scenario, a field tree for the main table and each sub-table, and a list spec. It
 * also caches the list and records a recent-open entry. SaveQryLayout writes the first posted
 * layout into the readonly scenario inside one transaction. SaveQryProp updates icon, name and
 * flags, and validates watermark settings through BindWaterMark. GetDtIdByFldId looks up a field's
 * table id and name in the main table and then in the sub-tables.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web.Mvc;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;

using ES.Data;

using CLDBCommon;
using EsWeb.Utility;

using EsWeb.Models;

namespace EsWeb.Controllers {
	public partial class MbFuncController : MbFormBaseController {
		public ApiResult GetQryLayout() {
			int cloudId = ConvertHelper.ToInt32(Request["id"]);
			string qryId = Request["qryId"];
			var rep = new MbFuncInfoRepository();
			rep.Connect(st);
			// A non-blank qryId takes precedence, and the record is looked up by link id;
			// otherwise the numeric "id" request value is used.
			MbFuncInfo func = string.IsNullOrWhiteSpace(qryId) ? rep.GetOne(cloudId) : rep.GetFuncInfoByLinkId(qryId);
			// A FuncId of 0 means no function is linked yet, so InitFormOrQryFunc creates one and
			// the record is reread by link id.
			if (func.FuncId == 0) {
				InitFormOrQryFunc(qryId, true);
				func = rep.GetFuncInfoByLinkId(qryId);
				if (func == null) { EchoError(rep); }
			}
			var qryRep = new ESQryRepo();
			qryRep.Connect(st);
			// LinkId is parsed with int.Parse, which throws on a non-numeric value.
			cESQry qry = qryRep.GetOne(int.Parse(func.LinkId));
			if (qry == null) { EchoError(qryRep); }

			var scenarioRep = new MbScenarioRepository(st);
			List<MbScenario> senarios = scenarioRep.GetAll(func.FuncId);
			if (senarios == null) { EchoError(scenarioRep); }
			List<object> layouts = new List<object>();
			// When no scenario exists, a placeholder with ScenarioId 0 is added so the loop still
			// emits one layout, built from the query's own fields.
			if (senarios.Count == 0) {
				senarios.Add(new MbScenario { ScenarioId = 0 });
			}
			int scenarioShowType = 0;
			foreach (var senario in senarios) {
				if (senario.ScenarioId == 0) {
					senario.ShowType = Enum_ScenarioShowType.normal;
				}
				// The placeholder scenario contributes no ranges, so its parts come from the
				// fallback below.
				List<MbRange> ranges = senario.ScenarioId != 0 ? senario.RangeList : new List<MbRange>();
				var parts = new List<Layout.Part>();
				foreach (var range in ranges) {
					var items = new List<PartItem>();
					// Ranges without items produce no part and do not advance the part numbering.
					if (range.Items != null && range.Items.Count > 0) {
						string listTitleFld = "";
						foreach (var item in range.Items) {
							// The list-title field is the item whose RtfId equals ListTitleFldId;
							// if several match, the last one wins, and if none match it stays
							// empty.
							if (range.ListTitleFldId > 0 && item.RtfId == range.ListTitleFldId) {
								listTitleFld = item.fldAliasOrName;
							}
							items.Add(MbRangItem2PartItem(item, null, null, null, range.TabId, null, "_fill"));
						}
						string title = string.IsNullOrWhiteSpace(range.RangeTitle) ? qry.Name : range.RangeTitle;
						// parts.Count + 1 gives a 1-based sequence number, so the third range that
						// has items becomes part 3.
						parts.Add(MbRange2LayoutPart(items, range.TabId, title, listTitleFld, parts.Count + 1, range, null, qry));
					}
				}
				// Fallback when no range produced a part: one type-1 part for the main fields,
				// then one type-2 part for each sub-table.
				if (parts.Count == 0) {
					var items = new List<PartItem>();
					foreach (var item in qry.Flds) {
						items.Add(new PartItem(item));
					}
					// The main part's table id comes from the first field, or is 0 when the query
					// has no fields.
					int dtId = qry.Flds.Count > 0 ? qry.Flds[0].DtId : 0;
					parts.Add(NewLayoutPart(items, 1, dtId, qry.Name, "", dtId, parts.Count + 1));
					if (qry.SubTabs.Count > 0) {
						foreach (var subTab in qry.SubTabs) {
							items = new List<PartItem>();
							foreach (var subTabFld in subTab.Flds) {
								items.Add(new PartItem(subTabFld));
							}
							parts.Add(NewLayoutPart(items, 2, subTab.DtId, qry.Name, "", subTab.DtId, parts.Count + 1));
						}
					}
				}
				layouts.Add(new {
					gridBorderSty = "solid",
					gridBorderPos = "top",
					tabs = new List<object>(),
					useTab = false,
					parts,
					ds = senario.ScenarioType != Enum_ScenarioType.Readonly ? senario.TId.ToString() : "_prt",
					type = (int)senario.ShowType
				});
				// After the loop this holds the show type of the last scenario, which the response
				// reports as its type.
				scenarioShowType = (int)senario.ShowType;
			}

			// Builds propFlds as a tree: the main node has type 1 and each sub-table node has type
			// 2. Each leaf label is "DtId.FldId", so table 5, field 12 gives "5.12".
			var flds = new List<object>();
			var descFlds = new List<object>();
			foreach (var fld in qry.Flds) {
				descFlds.Add(new {
					baseType = fld.BaseType,
					fldName = fld.FldName,
					hidden = 0,
					id = fld.FldId,
					label = $"{fld.DtId}.{fld.FldId}",
					name = fld.FldName,
					sort = 0,
					sub = new List<object>(),
					sysProp = fld.StdId,
					useType = 0,
					linkId = 1,
					linkTid = fld.DtId,
					linkTName = qry.Ds.DtName
				});
			}
			flds.Add(new { id = qry.Flds.Count > 0 ? qry.Flds[0].DtId : 0, label = qry.Name, type = 1, sub = descFlds });
			foreach (var subTab in qry.SubTabs) {
				descFlds = new List<object>();
				foreach (var fld in subTab.Flds) {
					descFlds.Add(new {
						baseType = fld.BaseType,
						fldName = fld.FldName,
						hidden = 0,
						id = fld.FldId,
						label = $"{fld.DtId}.{fld.FldId}",
						name = fld.FldName,
						sort = 0,
						sub = new List<object>(),
						sysProp = fld.StdId,
						useType = 0,
						linkId = 2,
						linkTid = fld.DtId,
						linkTName = subTab.DtName
					});
				}
				flds.Add(new { id = subTab.DtId, label = subTab.DtName, type = 2, sub = descFlds });
			}

			// The list is found by func.FormList; when it is missing, an empty MbInventoryList
			// supplies the defaults.
			MbInventoryListRepository listRep = new MbInventoryListRepository(st, true);
			var list = listRep.GetOne(func.FormList);
			if (list == null) { list = new MbInventoryList(); }

			// Icon, location and title field ids of 0 are sent as empty strings.
			var listSpec = new ListSpec {
				coln = list.ColNumEachRow,
				hideLabel = false,
				iconFld = list.IconFldId != 0 ? list.IconFldId.ToString() : "",
				locFld = list.LocFldId != 0 ? list.LocFldId.ToString() : "",
				id = "",
				name = "",
				partLayout = list.FldTitlePos.GetPartLayout(),
				titleFld = list.TitleFldId != 0 ? list.TitleFldId.ToString() : "",
				typ = ((int)list.ShowType).ToString(),
				multiFldArrange = (int)list.MultiFldArrange,
				containTitle = list.ContainTitle
			};

			// ListFilter items become filter fields, Total items go to totalFlds, and every other
			// item goes to descFlds.
			foreach (var item in list.Items) {
				if (item.UseType == Enum_MbFldUseType.ListFilter) {
					listSpec.filterFlds.Add(new FilterFld { FldId = item.FldId.ToString() });
				} else if (item.UseType == Enum_MbFldUseType.ListFilter) {
					listSpec.filterFlds.Add(new FilterFld { FldId = item.FldId.ToString(), UseText = true });
				} else if (item.UseType == Enum_MbFldUseType.Total) {
					listSpec.totalFlds.Add(item.FldId.ToString());
				} else {
					listSpec.descFlds.Add(item.FldId.ToString());
				}
			}
			if (list.ItemAdvs != null) {
				foreach (var item in list.ItemAdvs) {
					// A title containing a dot keeps only its second segment, so "3.Amount"
					// becomes "Amount". The id is "TabId.FldId".
					listSpec.items.Add(new PartItem {
						colSpan = item.ColSpan,
						label = item.Title.Contains(".") ? item.Title.Split(new char[] { '.' })[1] : item.Title,
						fldAliasOrName = item.FldName,
						id = item.TabId + "." + item.FldId,
						hideLabel = item.HideLabel == 1,
						typ = item.ShowType,
						sysVar = item.SysVar,
						sty = "listDgnText",
						style = item.Style
					});
				}
			}

			// The list is cached under a key built from the database and qryId, with 5 passed as
			// the third argument.
			WebCache.Set($"MbQryList-{st.db}-{qryId}", list, 5);

			// Desc2Spec_ is called with false here, while BindWaterMark calls it with true when
			// properties are saved.
			func.ESWaterMarking.WaterMarking.Word = Desc2Spec_(func.LinkType, func.LinkId, func.ESWaterMarking.WaterMarking.Word, false);
			MakeWaterMarkingWrapper(func);
			IconProp ipop = string.IsNullOrWhiteSpace(func.IconProp) ? null : func.IconProp.ToJsonObj<IconProp>();
			// Only icon paths containing "chart" are kept, made relative; others are cleared. When
			// IconProp is set, the response icon comes from it instead.
			func.Icon = func.Icon.Contains("chart") ? Util.MakeRelative(func.Icon) : "";
			var esm = new cESM();
			esm.Connect(this.thisConn.m_stateForEsCore3);
			// Opening the query records a recent entry for the logged-in user.
			esm.SaveURecent(this.thisConn.m_stateForEsCore3.loginInfo.userId, Enum_URecType.eRecQryOpen, qryId);
			// sysId is 1 for direct-fill functions and 2 otherwise.
			return Api(new {
				flds = new List<string>(),
				descs = new List<string>(),
				sysId = func.DirectFill ? 1 : 2,
				spec = "",
				icon = ipop != null ? ipop.icon : func.Icon,
				propIcon = ipop != null ? ipop.iconProp : new IconColorProp { useThemeColor = true },
				id = func.LinkId,
				title = func.FuncName,
				type = scenarioShowType,
				layouts,
				list = listSpec,
				qryName=func.LinkName,
				actionBar = new List<object>(),
				propFlds = flds,
				chartFlds = new List<object>(),
				layoutObj = new List<object>(),
				scriptStr = "",
				isOuterLink = func.IsOuterLink,
				linkUserId = func.LinkUserId,
				linkUserName = func.LinkUserName,
				miscShowDimensionStr = false,
				func_can_edit = false,
				fldsState = new List<object>(),
				ds = st.db,
				enable = func.Enable,
				waterMarking = func.ESWaterMarking,
				waterMarkingUseRange = func.WaterMarkingUseRange,
				waterMarkingUseType = func.WaterMarkingUseType
			});
		}

		/// <summary>
		/// PostStr carries an MbFormLayout, and only layouts[0] is stored. The scenario save, the
		/// range clear and the range saves all run in the transaction begun on rep.
		/// </summary>
		public ApiResult SaveQryLayout() {
			var layoutData = Request["PostStr"].ToJsonObj<MbFormLayout>();
			int funcId = ConvertHelper.ToInt32(Request["id"]);
			string qryId = Request["qryId"];

			var rep = new MbFuncInfoRepository();
			rep.Connect(st);

			bool isInTrans = false;
			rep.BeginTrans(ref isInTrans);

			MbFuncInfo func = string.IsNullOrWhiteSpace(qryId) ? rep.GetOne(funcId) : rep.GetFuncInfoByLinkId(qryId);
			if (func == null) { EchoError(rep); }
			var scenarioRep = new MbScenarioRepository(st);
			// JoinTrans puts the scenario and range writes into rep's transaction, so the single
			// commit at the end covers all of them.
			scenarioRep.JoinTrans(rep);
			var rangeRep = new MbRangeRepository(st);
			rangeRep.JoinTrans(rep);
			List<MbScenario> scenarios = scenarioRep.GetAll(func.FuncId);
			if (scenarios == null) { EchoError(scenarioRep); }
			var layout = layoutData.layouts[0];
			// An existing readonly scenario is reused; otherwise a new one is created with TId 0
			// and an empty range list.
			var scenario = scenarios.FirstOrDefault(n => n.ScenarioType == Enum_ScenarioType.Readonly) ?? new MbScenario { ScenarioType = Enum_ScenarioType.Readonly, TId = 0, RangeList = new List<MbRange>() };
			scenario.FuncId = func.FuncId;
			scenario.ShowType = (Enum_ScenarioShowType)layout.ShowType;
			scenario.State = 1;
			scenario.ActionBar = "";
			if (!scenarioRep.Save(scenario)) { EchoError(scenarioRep); }
			// The scenario's existing ranges are deleted before the posted parts are saved, so a
			// save replaces the ranges instead of merging them.
			if (!rangeRep.Clear(scenario.ScenarioId)) { EchoError(rangeRep); }
			int rangeOrder = 1;
			// GetSysId receives the part count, and belongLocId starts at the returned value and
			// rises by one per part. For example, three parts starting at 100 get range ids 100,
			// 101 and 102, shared by each range's items.
			int belongLocId = DBHelper.GetSysId(thisConn.m_stateForEsCore3, CESEnum_SysId.SysIdMbRangeId, layoutData.layouts[0].parts.Count);
			foreach (var item in layout.parts) {
				var range = new MbRange();
				int order = 1;
				var items = new List<MbRangeItem>();
				int tabId = 0;
				foreach (var itm in item.items) {
					// Text-tile ids have the form "tabId.fldId", so "7.42" gives tab 7 and RtfId
					// 42. The last text tile in a part sets its tab, and other item types get
					// RtfId 0.
					if (itm.typ == Enum_MbInventoryItemAdvShowType.isTextTile) {
						tabId = ConvertHelper.ToInt32(itm.id.Split(new char[] { '.' })[0]);
					}
					items.Add(new MbRangeItem {
						RangeId = belongLocId,
						RtfId = itm.typ == Enum_MbInventoryItemAdvShowType.isTextTile ? ConvertHelper.ToInt32(itm.id.Split(new char[] { '.' })[1]) : 0,
						ColSpan = itm.colSpan,
						DynamicLayout = "",
						FldOrder = order,
						Hidden = itm.hidden ? 1 : 0,
						HideLabel = itm.hideLabel ? 1 : 0,
						ShowType = itm.typ,
						Title = itm.label,
						InputStyle = itm.sty,
						ChartId = itm.typ == Enum_MbInventoryItemAdvShowType.isChart ? itm.chart.ChartId : 0,
						Style = itm.style
					});
					// FldOrder numbers the items from 1 within each part.
					++order;
				}
				range.AutoExpend = 1;
				range.ColNumEachNum = item.coln;
				range.DftState = item.dftState;
				// Grid and list field choices are stored as JSON of comma-joined values, or as an
				// empty string when nothing is chosen.
				range.FldsInGrid = item.fldsInGrid == null || item.fldsInGrid.Count() == 0
					? "" : new FldIdNames {
						FldIds = string.Join(",", item.fldsInGrid),
						FldNames = string.Join(",", item.fldNamesInGrid),
						Totals = string.Join(",", item.totalFlds),
						Widths = string.Join(",", item.colWidthsInGrid)
					}.ToJson();
				range.FldsInList = item.fldsInList == null || item.fldsInList.Count() == 0
					? "" : new FldIdNames {
						FldIds = string.Join(",", item.fldsInList),
						FldNames = string.Join(",", item.fldNamesInList)
					}.ToJson();
				range.FldTitlePos = item.partLayout.SetPartLayout();
				range.FstRowLabel = item.fstRowLabel ? 1 : 0;
				range.HideLabel = item.hideLabel ? 1 : 0;
				range.LeftFixColNum = item.leftFixColNum;
				range.Items = items;
				range.RecLayout = item.recLayout;
				range.ScenarioId = scenario.ScenarioId;
				range.RangeOrder = rangeOrder;
				range.TabId = item.tabId;
				// A range whose text-tile tab equals the function's link id shows fields; any
				// other range shows a list. tabId stays 0 when the part has no text tile.
				range.ShowType = func.LinkId == tabId.ToString() ? Enum_RangeShowType.DetailTabShowFlds : Enum_RangeShowType.DetailTabShowList;
				range.ListTitleFldId = ConvertHelper.ToInt32(item.listTitleFld);
				range.RangeId = belongLocId;
				range.ListId = 0;
				range.RangeTitle = item.name;
				range.RangeShowTitle = item.title ? 1 : 0;
				// This overwrites the TabId taken from item.tabId above, so the stored tab comes
				// from the text-tile ids.
				range.TabId = tabId;
				range.CrossMark = item.mark;
				range.Style = item.style;
				if (!rangeRep.Save(range)) { EchoError(rangeRep); }
				++rangeOrder;
				++belongLocId;
			}
			if (!rep.CommitTrans(ref isInTrans)) { EchoError(rep); }
			return Api();
		}

		/// <summary>
		/// Both paths are resolved to full paths and compared by case-insensitive prefix. The
		/// separator appended to baseDir keeps a sibling folder such as "chart2" from matching.
		/// </summary>
		private static bool IsInChartFolder(string path) {
			string baseDir = Path.GetFullPath(Util.MapPath("chart/")).TrimEnd('\\', '/') + Path.DirectorySeparatorChar;
			return Path.GetFullPath(path).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// Validates the posted watermark settings, reporting problems through EchoError, then
		/// copies the range, the use type and the watermark onto func.
		/// </summary>
		private void BindWaterMark(TmpProp tmpProp, MbFuncInfo func) {
			// Use type 0 carries no range, so any range sent is cleared; every other use type
			// requires one.
			if (tmpProp.waterMarkingUseType == 0 && !string.IsNullOrEmpty(tmpProp.waterMarkingUseRange)) { tmpProp.waterMarkingUseRange = ""; }
			if (tmpProp.waterMarkingUseType != 0 && string.IsNullOrEmpty(tmpProp.waterMarkingUseRange)) { EchoError(-1, Util.GetString(mRm, "R84592", "请选择水印的应用范围")); }
			// Only use type 1 gets content checks and image path handling.
			if (tmpProp.waterMarkingUseType == 1) {
				if (tmpProp.waterMarking.WaterMarking.Type == 0) {
					if (string.IsNullOrEmpty(tmpProp.waterMarking.WaterMarking.Word)) { EchoError(-1, Util.GetString(mRm, "R84593", "水印内容不能为空")); }
					tmpProp.waterMarking.WaterMarking.Word = Desc2Spec_(func.LinkType, func.LinkId, tmpProp.waterMarking.WaterMarking.Word, true);
					string tmpColorString = tmpProp.waterMarking.WaterMarking.FontColor.Name;
					// An 8-character colour name starting with "ff" is an opaque ARGB hex value.
					// For example, "ff336699" becomes "#336699", which gives RGB 51, 102, 153.
					if (tmpColorString.Length == 8 && tmpColorString.StartsWith("ff")) {
						tmpColorString = "#" + tmpColorString.Substring(2);
						int tmpRed = Convert.ToInt32("0x" + tmpColorString.Substring(1, 2), 16);
						int tmpGreen = Convert.ToInt32("0x" + tmpColorString.Substring(3, 2), 16);
						int tmpBlue = Convert.ToInt32("0x" + tmpColorString.Substring(5, 2), 16);
						tmpProp.waterMarking.WaterMarking.FontColor = Color.FromArgb(tmpRed, tmpGreen, tmpBlue);
                    }
				} else {
					if(string.IsNullOrEmpty(tmpProp.waterMarking.WaterMarking.ImagePath)) { EchoError(-1, Util.GetString(mRm, "R84594", "请选择水印图片")); }
				}
				string imgServerPath = tmpProp.waterMarking.WaterMarking.ImagePath;
				if(!string.IsNullOrWhiteSpace(imgServerPath))
				{
					// Anything before "chart/" is dropped and the rest is mapped to a server path.
					// Paths without "chart/" get backslashes instead, and the result must lie
					// inside the chart folder.
					int chartPos = imgServerPath.IndexOf("chart/");
					if (chartPos >= 0) imgServerPath = imgServerPath.Substring(chartPos);
					if (imgServerPath.StartsWith("chart/")) imgServerPath = Util.MapPath(imgServerPath);
					else imgServerPath = imgServerPath.Replace("/", "\\");
					if (!IsInChartFolder(imgServerPath)) { EchoError(-1, Util.GetString(mRm, "R84594", "请选择水印图片")); }
					// The image is loaded only to record its pixel height and width.
					using (var stream = ExportUtil.GetMemoryStream(imgServerPath)) {
						Bitmap tmpBitmap = new Bitmap(stream);
						tmpProp.waterMarking.WaterMarking.ImgHeight = tmpBitmap.Height;
						tmpProp.waterMarking.WaterMarking.ImgWidth = tmpBitmap.Width;
					}
				}
				// The stored path is the resolved server path, or the original value when it was
				// blank.
				tmpProp.waterMarking.WaterMarking.ImagePath = imgServerPath;
				tmpProp.waterMarking.RtId = func.LinkId;
				tmpProp.waterMarking.UseFor = CESEnum_WaterMarkingUseFor.App;
			}
			func.WaterMarkingUseRange = tmpProp.waterMarkingUseRange;
			func.WaterMarkingUseType = (CESEnum_WaterMarkingUseType)tmpProp.waterMarkingUseType;
			func.ESWaterMarking = tmpProp.waterMarking;
		}

		public ApiResult SaveQryProp() {
			var tmpProp = Request["PostStr"].ToJsonObj<TmpProp>();
			var rep = new MbFuncInfoRepository();
			rep.Connect(st);
			MbFuncInfo func = rep.GetFuncInfoByLinkId(tmpProp.id);
			if (func == null) { EchoError(rep); }

			// Icons under "chart/" are stored as a mapped server path with IconProp cleared; any
			// other icon is kept as JSON in IconProp with Icon cleared.
			if (tmpProp.icon.Contains("chart/")) {
				tmpProp.icon = tmpProp.icon.Substring(tmpProp.icon.IndexOf("chart/"));
				func.Icon = Util.MapPath(tmpProp.icon); func.IconProp = "";
			} else {
				func.Icon = ""; func.IconProp = new { icon = tmpProp.icon, iconProp = tmpProp.iconProp }.ToJson();
			}
			// FuncName and FuncNo both take the posted title.
			func.LinkId = tmpProp.id; func.FuncName = tmpProp.title; func.FuncNo = tmpProp.title;
			func.Enable = tmpProp.enable; func.Visitor = tmpProp.visitor; func.LinkType = 1;
			BindWaterMark(tmpProp, func);
			// A function without a list gets a new empty list saved first, so its ListId can be
			// linked before the function is saved.
			if (func.FormList == 0) {
				var listRep = new MbInventoryListRepository(st, true);
				var list = new MbInventoryList();
				listRep.Save(list);
				func.FormList = list.ListId;
			}

			if (!rep.Save(ref func,true)) { EchoError(rep); }
			// The visitor cache is cleared after the save.
			ClrVisitorCache();
			return Api();
		}

		/// <summary>
		/// Searches the main fields first, then each sub-table in order, and the first match wins.
		/// When no field matches, dtId and fldName keep the values the caller passed in.
		/// </summary>
		private void GetDtIdByFldId(cESQry qry, int fldId, ref int dtId, ref string fldName) {
			var fld = qry.Flds.FirstOrDefault(f => f.FldId == fldId);
			if (fld != null) {
				dtId = fld.DtId;
				fldName = fld.FldName;
				return;
			}
			foreach (var subTab in qry.SubTabs) {
				fld = subTab.Flds.FirstOrDefault(f => f.FldId == fldId);
				if (fld != null) {
					dtId = fld.DtId;
					fldName = fld.FldName;
					return;
				}
			}
		}
	}
}
