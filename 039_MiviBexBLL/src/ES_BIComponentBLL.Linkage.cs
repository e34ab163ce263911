/*
 * Keeps, per user and target component, a list of linkage selections pushed from source components
 * in a keyed store, and turns that list into filters on the target. GetLinkageFilter reads the
 * calling session's list and replaces any entry from the same source with the newly supplied one.
 * It writes the list back, then for each source finds the target field each selected value maps to
 * and builds SQL conditions plus readable descriptions. The grouped results go into
 * component.LinkageFilter, and when any exist component.SQLTxt is regenerated. The Remove
 * overloads drop either one source's entry or the whole list.
 */
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;

namespace MiviBex.BLL
{
	public partial class ES_BIComponentBLL
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static List<ES_BIAnalyseUserLinkageDataModel> GetCacheLinkageData(int userId, int cId)
		{
			// The key joins the user and component ids, so userId 5 and cId 12 give
			// "BIAnalyseLinkage.Data.5.12". A missing entry, or one of another type, yields null
			// through the as cast.
			return PelleLio.Get("BIAnalyseLinkage.Data." + userId + "." + cId) as List<ES_BIAnalyseUserLinkageDataModel>;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void SetCacheLinkageData(int userId, int cId, List<ES_BIAnalyseUserLinkageDataModel> data)
		{
			PelleLio.Set("BIAnalyseLinkage.Data." + userId + "." + cId, data);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void RemoveCacheLinkageData(int userId, int cId, int srcCId)
		{
			// Only the first entry whose SrcCId matches is removed. When no list is stored,
			// nothing is written back.
			List<ES_BIAnalyseUserLinkageDataModel> cacheLinkageData = GetCacheLinkageData(userId, cId);
			if (cacheLinkageData != null)
			{
				ES_BIAnalyseUserLinkageDataModel srcLinkage = cacheLinkageData.FirstOrDefault((ES_BIAnalyseUserLinkageDataModel d) => d.SrcCId == srcCId);
				if (srcLinkage != null)
				{
					cacheLinkageData.Remove(srcLinkage);
				}
				// The list is written back even if no entry matched.
				SetCacheLinkageData(userId, cId, cacheLinkageData);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void RemoveCacheLinkageData(int userId, int cId)
		{
			// Drops the whole list for this user and component, unlike the overload that removes a
			// single source.
			PelleLio.Remove("BIAnalyseLinkage.Data." + userId + "." + cId);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void GetLinkageFilter(ES_BIComponentModel component, string linkageWhere = "")
		{
			// The user comes from the current session, so the cached list read and written here
			// belongs to the caller.
			ES_SesLogModel session = ES_SesLogBLL.GetBySesId();
			List<ES_BIAnalyseUserLinkageDataModel> cacheLinkageData = GetCacheLinkageData(session.UserId, component.CId);
			// linkageWhere is JSON for one source selection, and null is turned into an empty
			// string. When it parses to null, the stored list is used unchanged.
			ES_BIAnalyseUserLinkageDataModel lkWhere = ConvertHelper.ToJsonObj<ES_BIAnalyseUserLinkageDataModel>(linkageWhere ?? "");
			if (cacheLinkageData == null)
			{
				cacheLinkageData = new List<ES_BIAnalyseUserLinkageDataModel>();
			}
			if (lkWhere != null)
			{
				// A source keeps one entry: a new selection from the same SrcCId replaces the old
				// one instead of stacking, so two clicks in source 3 leave only the latest.
				ES_BIAnalyseUserLinkageDataModel srcLinkage = cacheLinkageData.FirstOrDefault((ES_BIAnalyseUserLinkageDataModel d) => d.SrcCId == lkWhere.SrcCId);
				if (srcLinkage != null)
				{
					cacheLinkageData.Remove(srcLinkage);
				}
				cacheLinkageData.Add(lkWhere);
			}
			// The list is saved before any filter is built, even when it is empty or unchanged.
			SetCacheLinkageData(session.UserId, component.CId, cacheLinkageData);
			if (cacheLinkageData != null && cacheLinkageData.Count > 0)
			{
				// LinkageFilter is reset only when at least one entry exists; with an empty list
				// it keeps its previous contents.
				component.LinkageFilter = new List<ES_BIAnalyseFilterModel>();
				List<LinkageFilterModel> list = new List<LinkageFilterModel>();
				foreach (ES_BIAnalyseUserLinkageDataModel item in cacheLinkageData)
				{
					List<string> specWhere = new List<string>();
					List<string> condWhere = new List<string>();
					ES_BILinkageModel linkeageR = ES_BILinkageBLL.Get(new ES_BILinkageModel
					{
						CId = item.SrcCId,
						DesCId = component.CId
					}, true);
					// A source that no longer loads is skipped, so its cached entry adds no
					// filter.
					ES_BIComponentModel srcComponent = Get(new ES_BIComponentModel
					{
						CId = item.SrcCId
					});
					if (srcComponent == null)
					{
						continue;
					}
					foreach (ES_BIAnalyseUserLinkageValueModel linkageParam in item.LinkageParams)
					{
						// By default the target field is the one whose TableFldId equals the
						// parameter's TFid, meaning both components share the field id.
						ES_BITableFieldModel fld = component.Table.FieldList.FirstOrDefault((ES_BITableFieldModel f) => f.TableFldId == linkageParam.TFid);
						// For a manual link with mappings, the default match is discarded. The
						// field must come from a mapping whose source field equals TFid and whose
						// two ends both exist. The break only leaves the inner loop, so a match in
						// a later manual entry overrides an earlier one.
						if (linkeageR != null && !linkeageR.Auto && linkeageR.ManualList.Count > 0)
						{
							fld = null;
							foreach (ES_BILinkAgeManualModel manual in linkeageR.ManualList)
							{
								foreach (ES_BILinkAgeManualFldModel tfld in manual.FldList)
								{
									ES_BITableFieldModel srcFld = srcComponent.Table.FieldList.FirstOrDefault((ES_BITableFieldModel f) => f.TableFldId == tfld.TableFldId);
									ES_BITableFieldModel desFld = component.Table.FieldList.FirstOrDefault((ES_BITableFieldModel f) => f.TableFldId == tfld.DesTableFldId);
									if (srcFld != null && desFld != null && srcFld.TableFldId == linkageParam.TFid)
									{
										fld = desFld;
										break;
									}
								}
							}
						}
						// Parameters that map to no target field are ignored.
						if (fld == null)
						{
							continue;
						}
						string text = "";
						ES_BITableFieldModel tableFld = component.Table.FieldList.FirstOrDefault((ES_BITableFieldModel d) => d.TableFldId == fld.TableFldId);
						if (tableFld != null)
						{
							// A bracketed tag in the parameter name starts a range-style
							// comparison on the column; names without a tag start an equality.
							if (linkageParam.TFName.Contains("[" + LangHelper.GetString("年") + "]"))
							{
								text = "(" + tableFld.DataField.FldName + " >= '";
							}
							else if (linkageParam.TFName.Contains("[" + LangHelper.GetString("季度]")))
							{
								text = "(" + tableFld.DataField.FldName + " >= '";
							}
							else if (linkageParam.TFName.Contains("[" + LangHelper.GetString("年月") + "]"))
							{
								text = "(" + tableFld.DataField.FldName + " >= '" + tableFld.DataField.FldName + "01" + "'";
							}
							else if (linkageParam.TFName.Contains("[" + LangHelper.GetString("年月日") + "]"))
							{
								text = "(" + tableFld.DataField.FldName + " >= '";
							}
							else if (linkageParam.TFName.Contains("[" + LangHelper.GetString("时间[分:秒]") + "]"))
							{
								text = "(" + tableFld.DataField.FldName + " >= '";
							}
							else if (linkageParam.TFName.Contains("[" + LangHelper.GetString("分:秒]") + "]"))
							{
								text = "(" + tableFld.DataField.FldName + " >= '";
							}
							else
							{
								text = "(" + tableFld.DataField.FldName + " = '";
							}
						}
						else if (!linkageParam.TFName.Contains("[" + LangHelper.GetString("年") + "]") && !linkageParam.TFName.Contains("[" + LangHelper.GetString("季度]")) && !linkageParam.TFName.Contains("[" + LangHelper.GetString("年月") + "]") && !linkageParam.TFName.Contains("[" + LangHelper.GetString("年月日") + "]") && !linkageParam.TFName.Contains("[" + LangHelper.GetString("时间[分:秒]") + "]") && !linkageParam.TFName.Contains("[" + LangHelper.GetString("分:秒]") + "]") && !linkageParam.TFName.Contains("[" + LangHelper.GetString("时间") + "]") && string.IsNullOrWhiteSpace(text) && fld.DataField != null)
						{
							// When the field is missing from the table list and the name carries
							// none of the tags, the bare column name of the mapped field becomes
							// the left-hand side.
							text = fld.DataField.FldName;
						}
						// An empty left-hand side means no usable column, so the value is dropped.
						if (string.IsNullOrWhiteSpace(text) || srcComponent == null)
						{
							continue;
						}
						// For source chart type 8, TFValue is a comma list. Each non-blank item is
						// quoted and or-joined, and the whole group is wrapped in parentheses.
						if (srcComponent.ChartType == 8)
						{
							string multiWhere = "";
							foreach (string choice in from v in (linkageParam.TFValue ?? "").Split(',')
								where !string.IsNullOrWhiteSpace(v)
								select v)
							{
								// Single quotes are doubled before the value is embedded in an SQL
								// literal.
								string sqlItem = choice.Replace("'", "''");
								multiWhere = ((!string.IsNullOrWhiteSpace(multiWhere)) ? (multiWhere + " or " + text + " = '" + sqlItem + "'") : ("(" + text + " = '" + sqlItem + "'"));
							}
							// The Contains checks keep out duplicates when several parameters
							// produce the same text.
							if (!specWhere.Contains("(" + multiWhere + ")"))
							{
								specWhere.Add("(" + multiWhere + ")");
							}
							if (!condWhere.Contains(linkageParam.TFName + ":" + LangHelper.GetString("指定筛选为") + ":" + linkageParam.TFValue + "[" + LangHelper.GetString("多选") + "]"))
							{
								condWhere.Add(linkageParam.TFName + ":" + LangHelper.GetString("指定筛选为") + ":" + linkageParam.TFValue + "[" + LangHelper.GetString("多选") + "]");
							}
							continue;
						}
						// A null value becomes an empty literal after the same quote doubling.
						string sqlValue = (linkageParam.TFValue ?? "").Replace("'", "''");
						if (!specWhere.Contains(text + " = '" + sqlValue + "'"))
						{
							specWhere.Add(text + " = '" + sqlValue + "'");
						}
						if (!condWhere.Contains(linkageParam.TFName + ":" + linkageParam.TFValue))
						{
							condWhere.Add(linkageParam.TFName + ":" + linkageParam.TFValue);
						}
					}
					list.Add(new LinkageFilterModel
					{
						SrcCId = srcComponent.CId,
						SrcCTitle = srcComponent.Title,
						SpecWhere = specWhere,
						CondWhere = condWhere
					});
				}
				// A source whose parameters were all skipped has no descriptions and so produces
				// no filter.
				foreach (LinkageFilterModel filter in list.Where((LinkageFilterModel d) => d.CondWhere.Count > 0))
				{
					// Conditions from one source are and-joined, so A and B give "A and B".
					// Descriptions are joined with "; ".
					string ruleSpec = ((filter.SpecWhere.Count <= 0) ? "" : filter.SpecWhere.Aggregate((string w, string nxt) => w + " and " + nxt));
					string filterCond = filter.CondWhere.Aggregate((string d, string nxt) => d + "; " + nxt);
					component.LinkageFilter.Add(new ES_BIAnalyseFilterModel
					{
						CId = filter.SrcCId,
						Title = filter.SrcCTitle,
						FilterCond = filterCond,
						RuleSpec = ruleSpec
					});
				}
				// SQL is regenerated only when at least one filter was produced.
				if (component.LinkageFilter.Count > 0)
				{
					component.SQLTxt = GenSQLTxt(component);
				}
			}
		}
	}
}
