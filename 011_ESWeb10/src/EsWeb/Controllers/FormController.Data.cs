/*
 * Serves the dynamic form's data requests: rows of template tables, grouping trees, rows of
 * analysis queries, the user's saved data filters, and condition-filter definitions with their
 * table and field schemas. Most actions follow the same path. They connect a repository or
 * cGetData through st and fetch a dataset. They turn it into a DataTable, add links or formatting,
 * and return it through Util.MakeDataPage with extra metadata merged in by Mixin. Text filters
 * pass through GetFilter, and global filters are resolved by GetGlobalFilter and merged with
 * AppendFilterConds. GetUserDataFilter and GetCondFilter both turn filter XML into the same
 * condition dictionaries, and GetCondFilter also returns GetTabDefs so the client can match each
 * tid and fid to a table and field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Web;
using System.Web.Mvc;
using System.Data;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using CLDBCommon;
using ESBasic;
using System.Data.SqlClient;
using System.Xml;
using NPOI.XWPF.UserModel;
using NPOI.OpenXmlFormats.Dml.WordProcessing;
using NPOI.OpenXmlFormats.Dml;
using StackExchange.Redis;
using NPOI.XSSF.UserModel;
using NPOI.HSSF.UserModel;
using EsWeb.Models;

namespace EsWeb.Controllers
{
    /// <summary>
    /// 动态表单
    /// </summary>
    public partial class FormController : BaseApiController
    {
        #region Http请求

        /// <summary>
        /// 读取表数据
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="tabId"></param>
        /// <param name="page"></param>
        /// <param name="size"></param>
        /// <param name="sort"></param>
        /// <param name="order"></param>
        /// <param name="grp"></param>
        /// <param name="filter"></param>
        /// <param name="kw"></param>
        /// <param name="likeFlds">模糊匹配字段</param>
        /// <param name="globalFilter"></param>
        /// <returns></returns>
        public ApiResult GetData(string rtId, bool isWord = false, int tabId = 0, int page = 1, int size = 0, 
            string sort = "", int order = 0, string grp = "", string filter = "", string kw = "", string likeFlds = "", string globalFilter = "")
        {
            // Word templates use GetWordTmpTables and other templates use GetTmpTables with 0. The
            // first table of this list later supplies the style, grouping and statistics settings
            // for the whole response.
            ESRtTables tabs = (!isWord ? GetTmpTables(rtId, 0) : GetWordTmpTables(rtId));
            // Design permission is only used below to decide WbFillable.
            var isAdmin = HasAuth(rtId, Enum_TmpAcl.eAciDgn);
            // These four flags stay false for Word templates, because only the non-Word branch
            // reads template properties. They are later passed to GetData and AppendLinks.
            bool thumbShowInGrid = false;
            bool mouseEnterShowPic = false;
            bool showRelDocMark = false;
            bool customOrder = false;

            // The result starts empty and grows through Mixin at each stage, so the early returns
            // further down still carry the metadata gathered so far.
            object result = new { };

            if (tabs.Count > 0)
            {
                // HasSpecialFld fills seven ref arguments. Only the picture and file flags are
                // kept. The other slots share ignored and ignoredStr as throwaway receivers, so
                // their values after the call mean nothing.
                bool hasPicFld = false, hasFileFld = false, ignored = false;
                string ignoredStr = "";
                tabs.HasSpecialFld(ref hasPicFld, ref hasFileFld, ref ignored, ref ignoredStr, ref ignored, ref ignoredStr, ref ignored);

                // StdLists gives one entry per table: the table id, its trimmed standard-list name
                // and its table name. HasGrp and the statistics settings come from the first table
                // only.
                result = result.Mixin(new
                {
                    tabs.First().HasGrp,
                    StdLists = tabs.Select(o => new { id = o.Id, name = o.StdListName.Trim(), tabName = o.Name }),
                    HasSpecialFld = hasPicFld || hasFileFld,
                    StatisticPos = (int)tabs.First().StatisticPos,
                    StatisticType = (int)tabs.First().StatisticType
                });
            }

            // For Word templates only the design-admin flag, the name and the custom sub-template
            // flag are reported; print and export flags are not added.
            if (isWord)
            {
                var tmp = GetWordTmp(rtId, false, false);
                result = result.Mixin(new
                {
                    hasAuth = tmp.DesignAcl.Exists(i => i.fullAdmin),
                    tmp.Name,
                    useCustom = tmp.CustomSubTmp
                });
            }
            else
            {
                // The non-Word path loads the template record from the local database, keyed by
                // thisConn.localDBKey.
                var repo = new cTmpRepo();
                repo.Connect(st, "", "");

                var tmp = repo.GetOne_Local(rtId, thisConn.localDBKey);
                if (repo.ErrNumber != 0) EchoError(repo);

                // The properties are loaded into tmp by reference, and the designers are loaded
                // before hasAuth below reads DesignAcl.
                if (!repo.GetProp_Local(thisConn.localDBKey, ref tmp)) EchoError(repo);
                repo.GetDesigners(ref tmp, tmp.RtName);

                cTtProperties ttProperties = tmp.Prop;

                thumbShowInGrid = ttProperties.ThumbShowInGrid;
                mouseEnterShowPic = ttProperties.MouseEnterShowPic;
                showRelDocMark = ttProperties.ShowRelDocMark;
                // Custom ordering needs both the CustomOrd property and a first table laid out by
                // row.
                customOrder = (ttProperties.CustomOrd && tabs.First().Style == CESEnum_TabStyle.byRow);

                // WbFillable is true only when the template is web-fillable and the caller holds
                // design permission.
                result = result.Mixin(new
                {
                    hasAuth = tmp.DesignAcl.Exists(i => i.fullAdmin),
                    tmp.Name,
                    tabs.bPrint,
                    tabs.bExport,
                    tabs.bExportList,
                    tabs.bInitData,
                    ttProperties.ProtectOnExport,
                    ttProperties.ProtectOnExportChg,
                    ttProperties.ExportFileType,
                    WbFillable = ttProperties.WebFillable && isAdmin,
                    ttProperties.ForbiddenCopyNew,
                    ttProperties.ForbiddenSearch,
                    HasWf = HasWf(rtId),
                    ttProperties.ExportSysCol,
                    ThumbShowInGrid = thumbShowInGrid,
                    MouseEnterShowPic = mouseEnterShowPic,
                    BatchUpd = tabs.bBatchUpd,
                    ShowRelDocMark=showRelDocMark,
                    customOrder
                });
            }


            // Read permission is checked only after the metadata is built. A non-Word caller
            // without it gets the metadata but no rows, while Word templates skip this check.
            if (!HasAuth(rtId, Enum_TmpAcl.eAciR) && !isWord) 
                return Api(result);
            // With no tables there is nothing to query, so only the metadata is returned.
            if (tabs.Count == 0) 
                return Api(result);

            // GetData fills pgIdx and shf by reference, and both are then passed to MakeDataPage.
            var pgIdx = 0;

            if (!string.IsNullOrEmpty(filter))
            {
                // A client-side filter string is converted by GetFilter before it reaches the
                // query.
                filter = GetFilter(filter);
            }

            // The global filter is resolved against the first table's RtName and combined with any
            // existing filter. Word templates ignore it.
            if (!string.IsNullOrEmpty(globalFilter) && !isWord)
            {
                var condFilter = GetGlobalFilter(tabs[0].RtName, globalFilter);
                filter = tabs.AppendFilterConds(filter, condFilter);
            }

            var shf = "";

            var getData = new cGetData();
            getData.Connect(st, "", "");

            // The column choice comes from the user's "report" option. rtId is passed only when
            // the tables allow system columns; otherwise an empty string is passed.
            var showField = Util.GetShowField(thisConn.m_oUserOption, "report", ((tabs.AllowSysCol) ? rtId : ""));

            // For a cross table shown by data count, paging is turned off (size 0), sort is
            // dropped and the order is forced to 0, because the cross conversion builds its own
            // rows.
            var cross = (tabs.First().Style == CESEnum_TabStyle.cross && tabs.First().ShowType == CESEnum_CrossTabShowType.ByDataCount);
            if (cross) size = 0;

            // grp and kw are first turned into group and keyword filters by extension methods. The
            // same user option, login user id and process-admin flag go along with the query.
            var resDS = getData.GetData(rtId, tabs, tabs.First().Name, ref pgIdx, ref shf, thisConn.m_oUserOption,
                size, page, st.loginInfo.userId, grp.ToGroupFilter(), filter, showField, kw.ToKeywordFilter(),
                cross ? "" : sort, (CESEnum_OrdType)(cross ? 0 : order), likeFlds, "", null, st.loginInfo.isProcessAdmin, true, showRelDocMark, customOrder, false);
            // A null dataset is reported through EchoError with the cGetData error state.
            if (resDS == null) EchoError(getData);

            DataTable dt = null;
            // Cross results are formatted by AppendFmt, and pgIdx is overwritten with the row
            // count. For example, a cross table of 12 rows yields pgIdx 12, with size 0.
            if (cross)
            {
                dt = Util.ToDataTable_Cross(resDS, tabs.First()).AppendFmt(tabs.First(), st);
                pgIdx = dt.Rows.Count;
            }
            else
                dt = Util.ToDataTable(resDS, null).AppendLinks(st, tabs.First(), thumbShowInGrid, mouseEnterShowPic);
            // The empty using block disposes the dataset once its contents have been copied into
            // dt; only dt is used afterwards.
            if (resDS != null)
                using (resDS) { }

            // The cross flag tells the client which layout the returned rows follow.
            result = result.Mixin(new
            {
                cross
            });

            // The data page is built first, and all collected metadata is merged onto it.
            return Api(Util.MakeDataPage(dt, page, size, pgIdx, shf).Mixin(result));
        }

        /// <summary>
        /// 读取表数据
        /// </summary>
        /// <param name="rcId"></param>
        /// <param name="wiId"></param>
        /// <param name="rtId"></param>
        /// <param name="tabId"></param>
        /// <param name="page"></param>
        /// <param name="size"></param>
        /// <param name="sort"></param>
        /// <param name="order"></param>
        /// <param name="kw"></param>
        /// <param name="getPicThumb"></param>
        /// <param name="getPicOri"></param>
        /// <returns></returns>
        public ApiResult GetDetail(string rtId, string rcId, string wiId, bool isWord = false, int tabId = 0, int page = 1, int size = 0,
            string sort = "", int order = 0, string kw = "", bool getPicThumb = false, bool getPicOri = false)
        {
            // The tables are chosen the same way as in GetData, so tabId refers to an Id in this
            // list.
            ESRtTables tables = (!isWord ? GetTmpTables(rtId, 0) : GetWordTmpTables(rtId));

            // pgIdx and shf are filled by reference during the query and then passed to
            // MakeDataPage.
            var pgIdx = 0;
            var shf = "";

            var getData = new cGetData();
            getData.Connect(st, "", "");
            // A nonzero tabId queries that particular table for record rcId and item wiId, with
            // cross handling and the user's options. A tabId of 0 queries the first table with no
            // options, user id 0 and no cross handling.
            if (tabId != 0)
            {
                // The table whose Id equals tabId supplies the style, statistics and links for
                // this branch.
                var tab = tables.Where(t => t.Id == tabId).FirstOrDefault();
                // This is the same cross rule as in GetData: paging, sort and order are turned off
                // for cross tables shown by data count.
                var cross = (tab.Style == CESEnum_TabStyle.cross && tab.ShowType == CESEnum_CrossTabShowType.ByDataCount);
                if (cross) size = 0;
                // The getPicThumb and getPicOri flags are passed to AppendLinks below rather than
                // to the query.
                var resDS = getData.GetData(tab, ref pgIdx, ref shf, rcId, wiId, size, page,
                    cross ? "" : sort, (CESEnum_OrdType)(cross ? 0 : order), "", kw.ToKeywordFilter(), "", tables, thisConn.m_oUserOption, st.loginInfo.userId, false);

                // Cross results get row-count paging, just as in GetData.
                DataTable dt = null;
                if (cross)
                {
                    dt = Util.ToDataTable_Cross(resDS, tab).AppendFmt(tab, st);
                    pgIdx = dt.Rows.Count;
                }
                else
                    dt = Util.ToDataTable(resDS, null).AppendLinks(st, tab, getPicThumb, getPicOri);
                // The dataset is disposed once it has been turned into dt.
                if (resDS != null)
                    using (resDS) { }

                // The statistics position and type come from the requested table, not from the
                // first one.
                return Api(Util.MakeDataPage(dt, page, size, pgIdx, shf)
                    .Mixin(new {
                        cross,
                        StatisticPos = (int)tab.StatisticPos,
                        StatisticType = (int)tab.StatisticType
                    }));
            }
            else
            {
                // The first table is queried with the sort and order as given and user id 0.
                // Picture links are always off, and the dataset is converted inside the chain, so
                // nothing is held for disposal.
                var dt = getData.GetData(tables[0], ref pgIdx, ref shf, rcId, wiId, size, page, sort, 
                    (CESEnum_OrdType)order, "", kw.ToKeywordFilter(), "", tables, null, 0, false).ToDataTable(null).AppendLinks(st, tables[0], false, false);
                return Api(Util.MakeDataPage(dt, page, size, pgIdx, shf));
            }
        }

        /// <summary>
        /// 读取结构树
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="isWord"></param>
        /// <returns></returns>
        public object GetGrp(string rtId, bool isWord = false)
        {
            // The tables are read from the local database under the local key from
            // Util.localDbKey.
            var tableRepo = new ESRtTableRepo();
            tableRepo.Connect(st, "", Util.localDbKey(st));
            var tables = tableRepo.GetAll_Local(rtId, DBHelper.CreateDba2Local(Util.localDbKey(st), ""), default(CESEnum_TabStyle), true, false, true);
            // With no tables, an empty Api result is returned instead of a tree.
            if (tables.Count == 0) return Api();

            var local = new cESM();
            local.Connect(st, "", st.webLocalDBKey);

            var auth = new cUserTmpAcl();
            // GetBenchTmpTable_auth updates tables and auth by reference for the current user and
            // option set. A false return is reported through EchoError.
            if (!local.GetBenchTmpTable_auth(ref tables, ref auth, rtId, UserId, thisConn.m_oUserOption, 0))
                EchoError(local);

            var getData = new cGetData();
            getData.Connect(st, "", "");

            // The tree is built from the first table. The third argument is -1 for Word templates
            // and 0 otherwise, and the DataTable keeps only the grouping field columns that
            // MakeTree turns into nodes.
            var dt = getData.GetGrpTree(tables[0], UserId, isWord ? -1 : 0, 0, "", tables).ToDataTable(null, tables[0].GrpFieldIds);
            if (getData.ErrNumber != 0) EchoError(getData);

            return Api(dt.MakeTree());
        }

        /// <summary>
        /// 读取结构树
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public ApiResult QryGrp(int id)
        {
            var qryRepo = new ESQryRepo();
            qryRepo.Connect(st, "", "");
            // The query is loaded for the current user, and its Flds list is used below to find
            // grouping fields.
            var qry = qryRepo.GetOne(id, true, UserId, true);
            var pgIdx = 0;
            var shf = "";
            // The data is fetched with page and size both 0. This call is the only one here that
            // passes true in the fourth position after shf.
            var resDs = qryRepo.GetData(qry, ref pgIdx, ref shf, 0, 0, "", "", true, "", default(CESEnum_OrdType), "", 0, 0, "", "", null, false);
            var dt = resDs.ToDataTable(null);

            //只取分组结构的数据
            for (var i = dt.Columns.Count - 1; i >= 0; i--)
            {
                // The loop walks from the last column down, so RemoveAt does not shift columns
                // still to be visited. Each column name is read as one leading character followed
                // by a field id; for example, a name such as "X15" gives field id 15.
                var col = dt.Columns[i];
                var fld = qry.Flds.Find(f => f.FldId == col.ColumnName.Substring(1).ToInt());
                // Columns with no matching field, or whose field is not a grouping field, are
                // removed, so MakeTree sees only the grouping levels.
                if (fld == null || !fld.IsGrp)
                    dt.Columns.RemoveAt(i);
                else
                    col.ColumnName = "F" + fld.FldId; //列名改回来，树控件要父节点一致
            }
            
            // The remaining grouping columns become the levels of the tree.
            return Api(dt.MakeTree());
        }

        /// <summary>
        /// 只为查询使用，所以不需要月结和分组
        /// </summary>
        /// <param name="id"></param>
        /// <param name="page"></param>
        /// <param name="size"></param>
        /// <param name="sort"></param>
        /// <param name="order"></param>
        /// <param name="grp"></param>
        /// <param name="filter"></param>
        /// <param name="likeFlds">模糊匹配字段</param>
        /// <param name="globalFilter">过滤器</param>
        /// <returns></returns>
        public ApiResult QryData(int id, int page = 1, int size = 0, string sort = "", int order = 0, string grp = "", string filter = "", string kw = "", string likeFlds = "", string globalFilter = "")
        {
            var repo = new ESQryRepo();
            repo.Connect(st, "", "");
            // A null query is reported through EchoError with the repository's error state.
            var qry = repo.GetOne(id, true, UserId, false);
            if (qry == null) EchoError(repo);

            // hasGrp looks at the main fields and every sub-table's fields. It feeds only
            // protectOnExport; the hasGrp sent to the client comes from qry.HasGrp instead.
            var hasGrp = (qry.Flds.Exists(f => f.IsGrp) || qry.SubTabs.Exists(s => s.Flds.Exists(f => f.IsGrp)));
            var canPrint = qry.bPrint;
            var canExport = qry.bExport;
            var protectOnExport = hasGrp;

            // hasAuth is true when any design ACL entry grants full admin.
            var hasAuth = qry.DesignAcl.Exists(a => a.fullAdmin);

            // The main and sub datasets are named by their alias when it is not empty and by their
            // dataset name otherwise. The subs also carry the raw dataset name as tabName.
            var result = new
            {
                hasGrp = qry.HasGrp,
                canPrint,
                canExport,
                protectOnExport,
                hasAuth,
                qry.Name,
                main = new
                {
                    id = qry.Ds.DtId,
                    name = string.IsNullOrEmpty(qry.Ds.Alias)
                        ? qry.Ds.DtName
                        : qry.Ds.Alias,
                },
                subs = qry.SubTabs.Select(t => new
                {
                    id = t.Ds.DtId,
                    name = string.IsNullOrEmpty(t.Ds.Alias) ? t.Ds.DtName : t.Ds.Alias,
                    tabName = t.Ds.DtName
                })
            };

            // The filter is converted by GetFilter, as in GetData.
            if (!string.IsNullOrEmpty(filter))
            {
                filter = GetFilter(filter);
            }

            // The global filter is resolved against the query's Name, while GetData uses the
            // table's RtName.
            if (!string.IsNullOrEmpty(globalFilter))
            {
                var condFilter = GetGlobalFilter(qry.Name, globalFilter);
                filter = qry.AppendFilterConds(filter, condFilter);
            }

            var pgIdx = 0;
            var shf = "";

            // dt starts empty. A query marked ShowByFilter runs only once a group, filter or
            // keyword is supplied. For example, if ShowByFilter is true and all three are empty,
            // an empty page with pgIdx 0 is returned, though the metadata is still included.
            var dt = new DataTable();

            //有分析不带任何条件
            if (!qry.ShowByFilter || !string.IsNullOrEmpty(grp) || !string.IsNullOrEmpty(filter) || !string.IsNullOrEmpty(kw))
                dt = repo.GetData(qry, ref pgIdx, ref shf, size, page, filter, grp.ToGroupFilter(), false, sort, (CESEnum_OrdType)order, kw.ToKeywordFilter(), 0, 0, likeFlds, "", null, false)
                    .ToDataTable(null)
                    .AppendLinks(st, qry.Flds);
            // Repository errors are checked even when the query was skipped.
            if (repo.ErrNumber != 0) EchoError(repo);

            // The query metadata is merged onto the data page.
            return Api(Util.MakeDataPage(dt, page, size, pgIdx, shf)
                .Mixin(result));
        }

        /// <summary>
        /// 只为查询使用，所以不需要月结和分组和分页
        /// </summary>
        /// <param name="id">分析ID</param>
        /// <param name="dtId">数据集ID，默认0为主表</param>
        /// <param name="size"></param>
        /// <param name="sort"></param>
        /// <param name="order"></param>
        /// <param name="grp"></param>
        /// <param name="cond">数值</param>
        /// <param name="kw">关键词</param>
        /// <returns></returns>
        public ApiResult QryDetail(int id, int dtId = 0, int page = 1, int size = 0, string sort = "", int order = 0, string grp = "", Dictionary<string, string> cond = null, string kw = "")
        {
            var repo = new ESQryRepo();
            repo.Connect(st, "", "");

            // The query is reloaded for the current user. Its configured fields for dtId turn the
            // cond dictionary into a query condition.
            var qry = repo.GetOne(id, true, UserId, false);

            var pgIdx = 0;
            var shf = "";
            // GetMainTabConfFld selects the fields that ToQryCond is allowed to map from the keys
            // in cond.
            var fltFlds = qry.GetMainTabConfFld(dtId);

            var qryCond = cond.ToQryCond(fltFlds);

            // The reserved key "_rcId" carries the related record id, and an empty string is used
            // when it is absent.
            var relRcId = !cond.ContainsKey("_rcId") ? "" : cond["_rcId"];

            // dtId picks which dataset is returned, and AppendLinks uses the fields of the
            // sub-table that matches that dataset.
            var dt = repo.GetData(qry, ref pgIdx, ref shf, size, page, qryCond, "", false, sort, (CESEnum_OrdType)order,
                kw.ToKeywordFilter(), 0, dtId, "", relRcId, null, false)
                .ToDataTable(null)
                .AppendLinks(st, qry.GetSubTabByDtId(dtId).Flds);
            // Errors are checked after the chain has run, so a failing query is reported once the
            // conversion finishes.
            if (repo.ErrNumber != 0) EchoError(repo);

            // The page uses the pgIdx and shf filled by GetData.
            return Api(Util.MakeDataPage(dt, page, size, pgIdx, shf));
        }

        /// <summary>
        /// Builds the table and field schemas the client uses to resolve condition ids. There are
        /// three sources: an analysis query (rtId must be integer text), a standard list chosen by
        /// stdId, or the template tables for rtId.
        /// </summary>
        private List<TblDef> GetTabDefs(string rtId, bool isQry = false, bool isWord = false, bool isStdList = false, int stdId = 0, bool withAttch = false)
        {
            var tabs = new List<TblDef>();

            // For a query, the main dataset is flagged IsMain and only non-hidden fields are
            // listed. Sub-tables follow in their original order without the IsMain flag.
            if (isQry)
            {
                var qryRepo = new ESQryRepo();
                qryRepo.Connect(st, "", "");
                var qry = qryRepo.GetOne(int.Parse(rtId), true, 0, false);
                tabs.Add(new TblDef
                {
                    Name = qry.Ds.DtName,
                    Id = qry.Ds.DtId,
                    IsMain = true,
                    Flds = new List<FldDef>(
                        qry.Flds.Where(f => !f.Hidden)
                        .Select(f =>
                        {
                            return new FldDef
                            {
                                Id = f.FldId,
                                Name = f.FldName,
                                Type = (int)f.BaseType,
                                Alias = f.Alias,
                                IsGrp = f.IsGrp,
                        };
                        }))
                });

                // Each sub-table gets its own TblDef, built the same way as the main one.
                if (qry.SubTabs.Count > 0)
                {
                    tabs.AddRange(
                        qry.SubTabs.Select(t => new TblDef
                        {
                            Name = t.Ds.DtName,
                            Id = t.Ds.DtId,
                            Flds = new List<FldDef>(
                                t.Flds.Where(f => !f.Hidden)
                                .Select(f =>
                                {
                                    return new FldDef
                                    {
                                        Id = f.FldId,
                                        Name = f.FldName,
                                        Type = (int)f.BaseType,
                                        Alias = f.Alias,
                                        IsGrp = f.IsGrp,
                                    };
                                }))
                        }));
                }

                // The query branch returns here, so the template branch below never runs for
                // queries.
                return tabs;
            }
            // A standard list yields a single table with all its fields and no IsMain flag. Its
            // fields carry only id, name and type, with the type copied as is.
            if (isStdList)
            {
                var stdRepo = new ESStdListRepo();
                stdRepo.Connect(st, "", "");
                var std = stdRepo.GetOne(stdId);
                tabs.Add(new TblDef
                    {
                        Name = std.Ds.DtName,
                        Id = std.Ds.DtId,
                        Flds = new List<FldDef>(
                            std.Flds.Select(f => new FldDef
                            {
                                Id = f.FldId,
                                Name = f.FldName,
                                Type = f.BaseType,
                            }))
                    });

                return tabs;
            }

            // Template tables are chosen by isWord in the same way as in GetData.
            var tmpTabs = !isWord ? GetTmpTables(rtId, 0) : GetWordTmpTables(rtId);

            // Only template fields carry StdType, StdId and IsPk. IsGrp is true when GrpNo is
            // above 0, and IsMain marks the table that is the same object as the first in the
            // list.
            tabs.AddRange(tmpTabs.Select(t => new TblDef
            {
                Name = t.Name,
                Id = t.Id,
                IsMain = t == tmpTabs[0],
                Flds = new List<FldDef>(
                    t.Fields.Where(f => !f.Hidden)
                    .Select(f =>
                    {
                        return new FldDef
                        {
                            Id = f.Id,
                            Name = f.Name,
                            Type = (int)f.BaseType,
                            Alias = f.Alias,
                            IsGrp = f.GrpNo > 0,
                            StdType = (int)f.StdType,
                            StdId = f.StdId,
                            IsPk = f.IsPk
                        };
                    })
                )
            }));

            return tabs;
        }

        /// <summary>
        /// Lists the saved data filters for the current user, rtId and tvType. Each filter's XML is
        /// parsed into the same condition dictionaries that GetCondFilter produces.
        /// </summary>
        public ApiResult GetUserDataFilter(string rtId, int tvType)
        {
            var dataFilter = new List<object>();
            var cDataFilterRepo = new cDataFilterRepo();
            cDataFilterRepo.Connect(st, "", "");
            ESDataFilters ef = cDataFilterRepo.GetAll(UserId, rtId, tvType, 0, 0, true, 0);//新建分析，tvType为1，只能选主表的查询条件
            string op = "";
            // One XmlDocument is reused for every filter, with its XmlResolver set to null so
            // external resources named in the XML are not fetched.
            var xd = new XmlDocument();
            xd.XmlResolver = null;
            XmlElement xe;
            Dictionary<string, object> dic = new Dictionary<string,object>();
            List<Dictionary<string, object>> cond = new List<Dictionary<string, object>>();
            foreach (CESType_DataFilter f in ef)
            {
                // A fresh list is started per filter, so each entry's conditions are kept
                // separate.
                cond = new List<Dictionary<string, object>>();
                if (!string.IsNullOrEmpty(f.DataFilter))
                {
                    xd.LoadXml(f.DataFilter);
                    // The op attribute of the filter element is the filter-wide logic, and it
                    // becomes logic 1 when it equals "and".
                    xe = (XmlElement)xd.SelectSingleNode("//filter");
                    op = xe.GetAttribute("op");
                    foreach(XmlNode xn in xd.SelectNodes("//cond"))
                    {
                        xe = (XmlElement)xn;
                        // Conditions whose rtfId is not numeric are left out of the list.
                        if (Pubfunc.IsNumeric(xe.GetAttribute("rtfId")))//只有自定义字段才用组合字段，
                        {
                            dic = new Dictionary<string, object>();
                            dic.Add("tid", int.Parse(xe.GetAttribute("rttId")));
                            dic.Add("fid", int.Parse(xe.GetAttribute("rtfId")));
                            dic.Add("op", xe.GetAttribute("op1"));

                            string val = xe.GetAttribute("v1");
                            string val2 = xe.GetAttribute("v2");

                            // For data type 3, with an operator code of 6 or less and itemData
                            // empty or "0", the shown value is replaced by the resource text
                            // R84748, whose fallback is the literal given.
                            if (int.Parse(xe.GetAttribute("dataType")) == 3 && (int)Util.GetOp(xe.GetAttribute("op1")) <= 6)//下拉框, 延用新建分析中的下拉框表格显示自定义的读取值
                            {
                                if (xe.GetAttribute("itemData") == "" || xe.GetAttribute("itemData") == "0")
                                    val = Util.GetString(mRm, "R84748", "自定义");
                            }
                            dic.Add("val", val);
                            dic.Add("val2", val2);
                            dic.Add("itemData", xe.GetAttribute("itemData"));
                            dic.Add("leftBracket", xe.GetAttribute("leftBracket"));
                            dic.Add("rightBracket", xe.GetAttribute("rightBracket"));
                            // A condition without its own logic attribute inherits the filter's
                            // op, or "and" when op is empty.
                            dic.Add("logic", Pubfunc.getNodeAttr(xe, "logic", (op == "" ? "and" : op)));

                            cond.Add(dic);
                        }
                    }
                }
                // Each entry carries the raw XML along with the parsed conditions, so the client
                // has both forms.
                dataFilter.Add(new
                {
                    id = f.DfId,
                    filter = f.DataFilter,
                    name = f.FilterName,
                    desc = f.FilterDesc,
                    type = f.DataType,
                    logic = (op == "and" ? 1 : 0),
                    cond = cond
                });
            }

            return Api(new { dataFilter });
        }

        public ApiResult DelUserDataFilter(string ids)
        {
            // The ids string goes unchanged to DeleteFilters, and a false return is reported
            // through EchoError.
            var cDataFilterRepo = new cDataFilterRepo();
            cDataFilterRepo.Connect(st, "", "");
            if (!cDataFilterRepo.DeleteFilters(ids))
            {
                EchoError(cDataFilterRepo);
            };
            // On success an empty Api result is returned.
            return Api();
        }

        //###分析搜索器页面代码说明
        //1：如果统计页跳转第二个页面，使用的是info中的filter， 格式是： filter:**, **是过滤器ID， 根据这个ID查询对应的过滤器
        //2：如果是跳到标准页，使用的是查询器传的值，或者搜索器本身的过滤器
        public ApiResult GetCondFilter(string rtId, bool isQry = false, string filter = "", bool isWord = false, bool isStdList = false, int stdId = 0, bool withAttch = false)
        {
            // The name and data type stay empty and 0 unless a stored filter is loaded by id.
            string op = "", filterName = "";
            int dataType = 0;
            
            var cond = new List<Dictionary<string, object>>();
            if (!string.IsNullOrEmpty(filter))
            {
                // Text of the exact form "filter:" followed by digits loads a stored filter by
                // that id; for example, "filter:42" loads filter 42. Any other text goes through
                // GetFilter.
                var mf = Regex.Match(filter, @"^filter:(?<fid>\d+)$");
                if (mf.Success)
                {
                    var fid = int.Parse(mf.Result("${fid}"));
                    //从数据库中查找
                    var cache = new cDataFilterRepo();
                    cache.Connect(st, "", "");
                    // If no stored filter is found, the filter is cleared and the result has no
                    // conditions.
                    var filterT = cache.GetDataFilter(fid);
                    if (filterT != null)
                    {
                        filterName = filterT.FilterName;
                        dataType = filterT.DataType;
                        filter = filterT.DataFilter;
                    }
                    else
                    {
                        filter = "";
                    }
                }
                else
                {
                    filter = GetFilter(filter);
                }
                // The parsing matches GetUserDataFilter: only numeric rtfId conditions are kept,
                // with the same dropdown substitution and the same logic inheritance.
                if (!string.IsNullOrEmpty(filter))
                {
                    var xd = new XmlDocument();
                    xd.XmlResolver = null;
                    // The XmlResolver is set to null before LoadXml, so external resources named
                    // in the filter are not fetched.
                    xd.LoadXml(filter);
                    var xe = (XmlElement)xd.SelectSingleNode("//filter");
                    op = xe.GetAttribute("op");
                    foreach (XmlNode xn in xd.SelectNodes("//cond"))
                    {
                        xe = (XmlElement)xn;
                        if (Pubfunc.IsNumeric(xe.GetAttribute("rtfId")))//只有自定义字段才用组合字段，
                        {
                            var dic = new Dictionary<string, object>();
                            dic.Add("tid", int.Parse(xe.GetAttribute("rttId")));
                            dic.Add("fid", int.Parse(xe.GetAttribute("rtfId")));
                            dic.Add("op", xe.GetAttribute("op1"));

                            string val = xe.GetAttribute("v1");
                            string val2 = xe.GetAttribute("v2");

                            // The dropdown substitution uses the same data-type 3 and operator
                            // rule as in GetUserDataFilter.
                            if (int.Parse(xe.GetAttribute("dataType")) == 3 && (int)Util.GetOp(xe.GetAttribute("op1")) <= 6)//下拉框, 延用新建分析中的下拉框表格显示自定义的读取值
                            {
                                if (xe.GetAttribute("itemData") == "" || xe.GetAttribute("itemData") == "0")
                                    val = Util.GetString(mRm, "R84748", "自定义");
                            }
                            dic.Add("val", val);
                            dic.Add("val2", val2);
                            dic.Add("itemData", xe.GetAttribute("itemData"));
                            dic.Add("leftBracket", xe.GetAttribute("leftBracket"));
                            dic.Add("rightBracket", xe.GetAttribute("rightBracket"));
                            dic.Add("logic", Pubfunc.getNodeAttr(xe, "logic", (op == "" ? "and" : op)));

                            cond.Add(dic);
                        }
                    }
                }
            }

            // The parsed filter is returned together with the table definitions, so each
            // condition's tid and fid can be resolved to a table and field.
            return Api(new
            {
                dataFilter = new
                {
                    name = filterName,
                    logic = (op == "and" ? 1 : 0),
                    dataType,
                    cond = cond
                },
                tabDefs = GetTabDefs(rtId, isQry, isWord, isStdList, stdId, withAttch)
            });
        }
        #endregion
    }
}
