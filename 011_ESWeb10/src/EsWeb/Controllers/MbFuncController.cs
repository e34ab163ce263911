/*
 * Handles mobile designer requests that save app-wide mobile settings and supply designer screens
 * with function lists and chart definitions. The two save actions follow the same steps. Each
 * loads the MbSetting through MbSettingRepository and overwrites fields from request form values.
 * It then merges the submitted style JSON into the stored Style string and saves, reporting
 * failures through EchoError. GetFuncs joins designer-visible business objects with saved
 * MbFuncInfo rows, groups them under zone classes and puts recently opened entries first. The KPI
 * actions read MbKpi records, with LoadKpi turning each one into axis and measure descriptions;
 * GetKpi and ReloadKpi share the WebCache key "MbKpi-{db}-{id}".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using EsWeb.Models;
using System.Web.UI.DataVisualization.Charting;
using System.Drawing;
using System.Security.Cryptography;
using System.Data;
using System.Data.SqlClient;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    [MobileDgn(Roles ="Admin,Designer")]
    public partial class MbFuncController : MbFormBaseController
    {
        /// <summary>
        /// The type argument selects which group of settings is written; a value matching none of
        /// the three branches saves the setting with none of these fields changed.
        /// </summary>
        public ApiResult SaveGlobalStyle(int type, string style, string loginTitle, bool scan = false, bool visitor = false, bool doingInTodo = false)
        {
            var repo = new MbSettingRepository();
            repo.Connect(st);
            var setting = repo.GetMbSetting();

            // loginTitle is used only here, when no setting row exists yet and a new one is
            // created.
            if (setting == null)
            {
                setting = new MbSetting
                {
                    LoginTitle = loginTitle
                };
            }

            if (type == (int)EnumMbSysType.GlobalStyle)
            {
                setting.ThemeColor = Request["themeColor"];
                setting.BgColor = Request["bgColor"];
                JObject jOrg = null;
                try
                {
                    // A Style that is empty or fails to parse is replaced by an empty JObject, so
                    // unparsable earlier content is dropped instead of raising an error.
                    jOrg = string.IsNullOrEmpty(setting.Style) ? null : setting.Style.ToJsonObj<JObject>();
                }
                catch { }
                if (jOrg == null)
                {
                    jOrg = new JObject();
                }
                // FuncOrg is written into the JSON before the merge below, so the merge starts
                // from a Style that already carries it.
                jOrg["FuncOrg"] = Request["FuncOrg"].ToInt32();
                setting.Style = jOrg.ToJson();

                // Util.MergeJson receives the stored and submitted JSON together with the section
                // names header, footer, func, desk and app, and its result becomes the new Style.
                setting.Style = Util.MergeJson(setting.Style, style, "header", "footer", "func", "desk", "app");
            }
            else if (type == (int)EnumMbSysType.ScenarioStyle)
            {
                // A C# enum cast does not validate, so an integer that matches no
                // Enum_ScenarioLayout member is still stored as that number.
                setting.ScenarioLayout = (Enum_ScenarioLayout)Request["scenarioLayout"].ToInt32();
                setting.LabelSpan = Request["labelSpan"].ToInt32();
                setting.RequireColor = Request["requireColor"];

                // This branch passes only the form-related sections to the merge, given as dotted
                // paths such as form.fld.title.
                setting.Style = Util.MergeJson(setting.Style, style, "form.fld", "form.fld.title", "form.part.title", "form.fld.nonEditable");
            }
            else if (type == (int)EnumMbSysType.ControlStyle)
            {
                setting.BarcodeSearchForm = Request["barcodeSearchForm"].ToBoolean();
                setting.WorkItemPrompt = Request["workItemPrompt"];
                JObject jCtl = null;
                try
                {
                    jCtl = string.IsNullOrEmpty(setting.Style) ? null : setting.Style.ToJsonObj<JObject>();
                }
                catch { }
                if (jCtl == null)
                {
                    jCtl = new JObject();
                }
                // scan and doingInTodo come from action parameters, not from Request, and are
                // false when not supplied.
                jCtl["scan"] = scan;
                jCtl["doingInTodo"] = doingInTodo;
                setting.Style = jCtl.ToJson();
                setting.Visitor = visitor;
                // The visitor cache is cleared whenever this branch runs, before the repository
                // save.
                ClrVisitorCache();
            }

            // A failed save is passed to EchoError with the repository's error state.
            if (!repo.Save(setting)) EchoError(repo);

            return Api();
        }

        public ApiResult SaveLoginConfig(string style)
        {
            var repo = new MbSettingRepository();
            repo.Connect(st);
            var setting = repo.GetMbSetting();

            if (setting == null)
            {
                setting = new MbSetting();
            }

            setting.LoginTitle = Request["loginTitle"];
            setting.LoginHeightRatio = Request["loginHeightRatio"].ToInt32();
            setting.LoginBgColor = Request["loginBgColor"];
            setting.LoginFontColor = Request["loginFontColor"];
            // Empty clears the image. A value starting with "http" has the host URL prefix
            // removed, so the host URL followed by "/chart/a.png" is stored as "chart/a.png". A
            // value starting with "chart/" is kept as is, and any other value leaves the stored
            // image unchanged.
            var img = Request["loginBgImg"];
            if (string.IsNullOrEmpty(img))
            {
                setting.LoginBgImg = "";
            }
            else if (img.StartsWith("http"))
            {
                setting.LoginBgImg = img;
                // TrimEnd('/') + "/" gives exactly one slash whether or not GetHostUrl ends with
                // one.
                setting.LoginBgImg = setting.LoginBgImg.Replace(GetHostUrl().TrimEnd('/') + "/", "");
            }
            else if (img.StartsWith("chart/"))
            {
                setting.LoginBgImg = img;
            }
            setting.LoginFont = Request["loginFont"];
            setting.LoginFontSize = Request["loginFontSize"].ToInt32();
            
            // Only the "title" section of the submitted style is merged here.
            setting.Style = Util.MergeJson(setting.Style, style, "title");

            if (!repo.Save(setting)) EchoError(repo);

            return Api();
        }

        private static Dictionary<EsWeb.Utility.ESWebCore.XlChartType, string> ChartTypeDic;

        public ApiResult GetFuncs()
        {
            var ar = new CESEnum_objType[]{
                CESEnum_objType.objRt ,
                CESEnum_objType.objQry  };
            // Produces a comma-separated list of the numeric codes of the two object types, which
            // the designer filter takes as ObjTypes.
            var arType = string.Join(",", ar.Select(n => ((int)n).ToString()));
            var userId = st.loginInfo.userId;
            // Users listed in the comma-separated AclRule.DesignAllUserIds get userId 0, both in
            // the designer filter and in the LinkUserId match further down.
            if (Pubfunc.f_itemExists(userId.ToString(), AclRule.DesignAllUserIds, ","))
            {
                userId = 0;
            }
            var repo = new cBORepo();
            repo.Connect(st);
            var filter = new CESType_FilterObj
            {
                OpType = -1,
                ObjTypes = arType,
                UserId = userId,
                rtClassId = 0
            };
            var boCol = repo.GetAllForDesigner(filter);
            if (boCol == null)
            {
                EchoError(repo);
            }
            FillQryId2RtId(boCol);

            var tRepo = new ESTmpClassRepo();
            tRepo.Connect(st);
            var t = tRepo.GetAll(0);
            if (tRepo.ErrNumber != 0) { EchoError(tRepo); }
            // zoneArr is a lazy query over the template classes flagged IsMbZone; each zone later
            // becomes a display group.
            var zoneArr = t.Where(n => n.IsMbZone == true);

            //所有栏目
            var fiRepo = new MbFuncInfoRepository();
            fiRepo.Connect(st);
            var moFuncInfoArr = fiRepo.GetList();
            if (fiRepo.ErrNumber != 0) { EchoError(fiRepo); }

            //功能列表
            var funcInfoArr = new List<MbFuncInfo>();

            var tmpRepo = new cTmpRepo();
            tmpRepo.Connect(st);
            // A business object passes the filter below if it is not a query; a query passes only
            // if its RtId is in this collection.
            var ifMakeWebDic = tmpRepo.GetIfMakeWeb();

            //表单
            foreach (var bo in boCol.Where(b => b.ObjType != CESEnum_objType.objQry || (b.ObjType == CESEnum_objType.objQry && ifMakeWebDic.Contains(b.RtId))).ToList())
            {
                // A saved entry matches when its LinkId equals the object's RtId and its LinkType
                // is not 3, and it must be shared (LinkUserId 0) or belong to the current user;
                // the first match wins.
                var funcInfo = moFuncInfoArr.FirstOrDefault(f => f.LinkType != 3
                && f.LinkId == bo.RtId
                && (f.LinkUserId == 0 || f.LinkUserId == userId));

                // Objects with no saved entry get a default entry built from the object, disabled,
                // with LinkType 1 for queries and 0 otherwise.
                if (funcInfo == null)
                {
                    var iconProp = ConvertHelper.ToJson(new IconColorProp { useThemeColor = true });
                    // A query without a logo gets the FileSearchTwo icon inside IconProp; every
                    // other default gets only the theme-color flag.
                    if (string.IsNullOrWhiteSpace(bo.LogoPath) && bo.ObjType == CESEnum_objType.objQry)
                    {
                        var iColorProp = new IconProp
                        {
                            icon = "FileSearchTwo",
                            iconProp = new IconColorProp { useThemeColor = true }
                        };
                        iconProp = ConvertHelper.ToJson(iColorProp);
                    }
                    funcInfo = new MbFuncInfo
                    {
                        DirectFill = true,
                        IsOuterLink = false,
                        LinkUserId = 0,
                        LinkId = bo.RtId,
                        FuncName = bo.Name,
                        FuncNo = bo.Name,
                        ClassId = bo.ClassId,
                        ClassName = bo.ClassName,
                        Path = bo.ClassPath,
                        Enable = false,
                        LinkType = bo.ObjType == CESEnum_objType.objQry ? 1 : 0,
                        Icon = bo.LogoPath,
                        IconProp = iconProp,
                        LinkName = bo.Name
                    };
                    // For an icon path with no extension, the bare file is renamed on disk to add
                    // ".png" if only the bare file exists, and IOException from the move is
                    // ignored. The ".png" path is then used if it exists, so "dir\logo" becomes
                    // "dir\logo.png".
                    if (!string.IsNullOrWhiteSpace(funcInfo.Icon) && string.IsNullOrEmpty(System.IO.Path.GetExtension(funcInfo.Icon)))
                    {
                        if (!System.IO.File.Exists(funcInfo.Icon + ".png") && System.IO.File.Exists(funcInfo.Icon))
                        {
                            try
                            {
                                System.IO.File.Move(funcInfo.Icon, funcInfo.Icon + ".png");
                            }
                            catch (System.IO.IOException) { }
                        }
                        if (System.IO.File.Exists(funcInfo.Icon + ".png"))
                        {
                            funcInfo.Icon = funcInfo.Icon + ".png";
                        }
                    }
                }
                else
                {
                    // A saved entry keeps its own settings, but its class placement is refreshed
                    // from the business object.
                    funcInfo.Path = bo.ClassPath;
                    funcInfo.ClassId = bo.ClassId;
                    funcInfo.ClassName = bo.ClassName;

                    // Stored IconProp JSON holds both the icon name and its colour settings. Icon
                    // is taken from it and IconProp becomes just the inner colour part; with no
                    // stored value, Icon is kept and the colour defaults to the theme colour.
                    var iconProp = !string.IsNullOrWhiteSpace(funcInfo.IconProp) ? funcInfo.IconProp.ToJsonObj<IconProp>() : null;
                    
                    funcInfo.Icon = iconProp != null ? iconProp.icon : funcInfo.Icon;
                    funcInfo.IconProp = ConvertHelper.ToJson(iconProp != null ? iconProp.iconProp : new IconColorProp { useThemeColor = true });
                }
                funcInfoArr.Add(funcInfo);
            }

            //功能分组
            var resFuncArr = new List<MbFuncInfo>();
            // The first segment of Path after trimming dots is the top-level class id, so
            // ".12.34." gives "12". Entries whose top class is neither a zone nor "0" are not
            // added to the result.
            foreach (var zone in zoneArr)
            {
                foreach (var func in funcInfoArr.Where(f => f.Path.Trim('.').Split('.')[0] == zone.ClassId.ToString()))
                {
                    func.Grp = zone.ClassName;

                    // Icons whose path contains a "chart" directory segment are converted by
                    // Util.MakeRelative.
                    if (!string.IsNullOrWhiteSpace(func.Icon) && func.Icon.Contains(System.IO.Path.DirectorySeparatorChar + "chart" + System.IO.Path.DirectorySeparatorChar))
                    {
                        func.Icon = Util.MakeRelative(func.Icon);
                    }

                    // An IconProp that is still blank gets a serialized IconProp that wraps the
                    // current Icon with the theme colour.
                    func.IconProp = !string.IsNullOrWhiteSpace(func.IconProp) ? func.IconProp : new IconProp { icon = func.Icon, iconProp = new IconColorProp { useThemeColor = true } }.ToJson();

                    resFuncArr.Add(func);
                }
            }

            //无分类功能
            foreach (var func in funcInfoArr.Where(f => f.Path.Trim('.').Split('.')[0] == "0"))
            {
                // A top segment of "0" marks an unclassified function; its class and group are
                // cleared so it forms the ungrouped list.
                func.ClassId = 0;
                func.ClassName = "";
                func.Grp = "";

                if (!string.IsNullOrWhiteSpace(func.Icon) && func.Icon.Contains(System.IO.Path.DirectorySeparatorChar + "chart" + System.IO.Path.DirectorySeparatorChar))
                {
                    func.Icon = Util.MakeRelative(func.Icon);
                }

                func.IconProp = !string.IsNullOrWhiteSpace(func.IconProp) ? func.IconProp : new IconProp { icon = func.Icon, iconProp = new IconColorProp { useThemeColor = true } }.ToJson();

                resFuncArr.Add(func);
            }

            //最近使用
            var esm = new cESM();
            // The recent-use lookup connects with thisConn.m_stateForEsCore3, not st.
            esm.Connect(this.thisConn.m_stateForEsCore3);
            var useRecent = esm.GetURecent(thisConn.m_stateForEsCore3.loginInfo.userId, Enum_URecType.eRecTmpOpen);
            if (!string.IsNullOrEmpty(useRecent))
            {
                // index keeps recent entries in recent-list order at the front. For "7,3" with
                // both found, the clones go to positions 0 and 1; ids not found are skipped
                // without moving index.
                var index = 0;
                var rtIds = useRecent.Split(',');
                foreach (var rtId in rtIds)
                {
                    var func = funcInfoArr.FirstOrDefault(o => o.LinkId == rtId);
                    if (func != null)
                    {
                        // A clone is used so the grouped entry keeps its class. The copy goes into
                        // the pseudo-group with ClassId -1 and Path ".-1.".
                        var newFunc = func.Clone<MbFuncInfo>();
                        newFunc.ClassId = -1;
                        newFunc.ClassName = "";
                        newFunc.Grp = "";
                        newFunc.Path = ".-1.";
                        resFuncArr.Insert(index, newFunc);
                        index = index + 1;
                    }
                }
            }

            return Api(resFuncArr);
        }

        /// <summary>
        /// 加载统计图配置
        /// </summary>
        /// <param name="kpi"></param>
        /// <returns></returns>
        private object LoadKpi(MbKpi kpi)
        {
            if (kpi.IsStdQry)
            {
                var qryRepo = new ESQryRepo();
                qryRepo.Connect(st);
                var qry = qryRepo.GetOne(int.Parse(kpi.RtId));
            }
            // Grouping items become x-axis entries and the other items become measures; the axis
            // and measure entries feed the chart configuration returned to the designer.
            List<object> xAxisList = new List<object>();
            var gItems = kpi.Items.Where(n => n.IsGrp == true).ToArray();
            foreach (var item in gItems)
            {
                if (string.IsNullOrEmpty(item.FullName)) continue;
                // FullName has the form "table.field": the first part becomes LinkDtName and the
                // second FldName.
                var arr = item.FullName.Split('.');
                // GrpType maps through GrpDicStr to "y", "m", "d" or "". Year groups by year(x),
                // month folds year Y and month M into Y*100+M, and day uses convert style 23
                // (yyyy-mm-dd). Any other type leaves SqlGrpName empty.
                var type = MbKpiRepository.GrpDicStr.ContainsKey(item.GrpType) ? MbKpiRepository.GrpDicStr[item.GrpType] : "";
                var gp = "";
                if (type == "y")
                {
                    gp = "year(" + item.FullName + ")";
                }
                else if (type == "m")
                {
                    gp = "year(" + item.FullName + ")*100+month(" + item.FullName + ")";
                }
                else if (type == "d")
                {
                    gp = "convert(varchar(100), " + item.FullName + ",23)";
                }
                xAxisList.Add(new
                {
                    Name = (MbKpiRepository.GrpDicStrCh.ContainsKey(item.GrpType) ? (MbKpiRepository.GrpDicStrCh[item.GrpType] + " - ") : "") + item.FullName,
                    LinkDtName = arr[0],
                    FldName = arr[1], 
                    FullName = item.FullName, 
                    SqlGrpName = gp,
                    QryFldId = item.DtId + "." + item.FldId,
                    GrpType = (type == "" ? "" : type),
                    GrpType1 = item.GrpType,
                    OrdType=item.OrdType,
                    BaseType=item.BaseType
                });
            }

            var opItems = new List<dynamic>();
            // Measures keep ItemId order, so Yaxis lists them in the order they were defined.
            var stsItems = kpi.Items.Where(n => n.IsGrp == false).OrderBy(n => n.ItemId);
            foreach (var item in stsItems)
            {
                var dotIdx = item.FullName.Split('.');
                // op_name is the SQL aggregate name and op_nameCh the display label; a StaticType
                // missing from either dictionary yields an empty string.
                var op_name = MbKpiRepository.OpDicStr.ContainsKey(item.StaticType) ? MbKpiRepository.OpDicStr[item.StaticType] : "";
                var op_nameCh = MbKpiRepository.OpDicStrCh.ContainsKey(item.StaticType) ? MbKpiRepository.OpDicStrCh[item.StaticType] : "";
                // The record count (opCount) keeps its bare label with no field name in parentheses.
                if (item.StaticType != CESEnum_StaticType.opCount)
                {
                    op_nameCh = (op_nameCh) + "(" + item.FullName + ")";
                }
                // opCount uses "*" for the field, so an op name S gives SqlRawName "S(*)", while
                // field T.Qty gives "S(T.Qty)". An unmapped StaticType gives an empty SqlRawName.
                opItems.Add(new
                {
                    Name = op_nameCh,
                    LinkDtName = dotIdx[0],
                    FldName = dotIdx.Length > 1 ? dotIdx[1] : "",
                    FullName = item.StaticType != CESEnum_StaticType.opCount ? item.FullName : "*",
                    SqlOpName = (MbKpiRepository.OpDicStr.ContainsKey(item.StaticType) ? MbKpiRepository.OpDicStr[item.StaticType] : ""),
                    SqlRawName = (op_name != "" ? (op_name + "(" + (item.StaticType != CESEnum_StaticType.opCount ? item.FullName : "*") + ")") : ""),
                    QryFldId = item.DtId + "." + item.FldId,
                    OrdType = item.OrdType,
                    BaseType = item.BaseType
                });
            }

            // The chart icon JSON supplies both Icon and IconProp; without it both are empty
            // strings.
            var chartIcon = !string.IsNullOrWhiteSpace(kpi.IconProp) ? kpi.IconProp.ToJsonObj<IconProp>() : null;

            // JoinCond is stored as XML and is parsed into link condition objects by
            // LinkCondParam.FromXml.
            return new
            {
                ChartType = kpi.ChartType,
                Icon = chartIcon != null ? chartIcon.icon : "",
                IconProp = chartIcon != null ? chartIcon.iconProp.ToJson() : "",
                KPId = kpi.KPId,
                Title = kpi.Title,
                RtId = kpi.RtId,
                RtName = kpi.RtName,
                xAxis = xAxisList,
                Yaxis = opItems,
                DataScope = kpi.DataScope,
                FilterDesc = kpi.FilterDesc,
                FilterSpec = kpi.FilterSpec,
                Dts = kpi.Dts,
                JoinCond =EsWeb.Models.LinkCondParam.FromXml(kpi.JoinCond)
            };
        }

        public ApiResult GetAllKpi()
        {
            // The rtId form value selects the KPIs; each one passes through LoadKpi in the order
            // the repository returns them.
            var rtid = Request["rtId"];
            var repo = new MbKpiRepository(st);
            var kpis = repo.GetAll(rtid);

            List<object> list = new List<object>();
            foreach (var kpi in kpis)
            {
                list.Add(LoadKpi(kpi));
            }
            return Api(list);
        }

        public ApiResult ReloadKpi()
        {
            var kpId = Request["kPId"].ToInt32();
            // Removing the cached entry means the next GetKpi call with dgn set finds nothing
            // under this key and reads the record from the repository.
            WebCache.Remove<MbKpi>("MbKpi-" + st.db + "-" + kpId);

            var repo = new MbKpiRepository(st);
            var kpi = repo.GetOne(kpId);
            return Api(LoadKpi(kpi));
        }

        public ApiResult GetKpi(int kPId)
        {
            // A dgn of 0 forces a repository read; otherwise the cached MbKpi is used when
            // present.
            var dgn = Request["dgn"].ToInt32();
            var repo = new MbKpiRepository(st);
            var kpi = WebCache.Get<MbKpi>("MbKpi-" + st.db + "-" + kPId);
            if (dgn == 0 || kpi == null)
            {
                kpi = repo.GetOne(kPId);
            }
            // Data is queried only when the KPI has a non-blank Spec; otherwise InitEChartData
            // receives a null table.
            var dt = !string.IsNullOrWhiteSpace(kpi.Spec) ? repo.GetData(kpi).ToDataTable() : null;
            var ms = repo.InitEChartData(kpi, dt);
            // Data and Series are JSON strings parsed back into objects, so the response carries
            // them as JSON structures rather than quoted strings.
            return Api(new
            {
                Data = ms.Data.ToJsonObj<object>(),
                Series = ms.Series.ToJsonObj<object>(),
                AsixName = ms.AsixName
            });
        }
    }
}
