using CLDBCommon;
using ESBasic;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Http;
using System.Xml;
using EsWeb.Models;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    /// <summary>
    /// wi
    /// </summary>
    [Auth]
    public class WiController : BaseApiController
    {
        /// <summary>
        /// 获取工作项菜单
        /// </summary>
        /// <param name="bId">业务Id</param>
        /// <returns>菜单</returns>
        [HttpGet]
        public ApiResult GetWiMenus(int bId = 0)
        {
            if(thisConn.m_oUserOption.ShowDoneWi == CESEnum_ShowDoneWi.none && !thisConn.m_oUserOption.ShowTodo)
                return Api();

            var menuTodo = new MenuItem();
            var menuDone = new MenuItem();
            string strWftIds = "";
            CESEnum_wiState state = CESEnum_wiState.wiState_Any;
            if (thisConn.m_oUserOption.ShowTodo && thisConn.m_oUserOption.ShowDoneWi != CESEnum_ShowDoneWi.none)
            {
                state = CESEnum_wiState.wiState_Any;
            }
            else if (thisConn.m_oUserOption.ShowTodo)
            {
                state = CESEnum_wiState.wiState_Open;
                // A null Children list marks the done section as switched off: both tree-building
                // loops skip entries whose root has null Children, and the response carries null
                // for done.
                menuDone.Children = null;
            }
            else if (thisConn.m_oUserOption.ShowDoneWi != CESEnum_ShowDoneWi.none)
            {
                state = CESEnum_wiState.wiState_Com;
                menuTodo.Children = null;
            }
                
            var repo = new cMenuRepo();
            repo.Connect(st);
            cMenus menus = repo.GetWiTree(UserId, state, st.loginInfo.agentId, 0, strWftIds,"",bId);
            if (repo.ErrNumber != 0)
            {
                EchoError(repo);
            }

            ESHome eshome = CacheHelper.GetESHome(st, true);
            if (eshome.TodoShowTmpClass)
            {
                //需要工作项工作分类
                ESTmpClassRepo tcls_Repo = new ESTmpClassRepo();
                tcls_Repo.Connect(st);
                ESTmpClasss tcls = tcls_Repo.GetAll(0);

                foreach (var tcl in tcls)
                {
                    // Matches on the dotted form, so for class 7 a path such as ".3.7." is
                    // selected but ".17." is not.
                    List<CESType_ESMenuItem> tmpmenus = menus.FindAll(it => it.MenuIdPath.Contains("." + tcl.ClassId + "."));
                    if (tmpmenus.Count != 0)
                    {
                        foreach (CESType_ESMenuItem item in tmpmenus)
                        {
                            MenuItem parent = (item.Menu =="0") ? menuTodo : menuDone;

                            MenuItem child = parent;
                            // Skips entries for a section that was switched off above.
                            if (child.Children == null)
                                continue;

                            // Splits the dotted path into class ids, for example ".3.7." becomes
                            // ["3","7"]. The walk below then descends one folder per id.
                            string[] keys = item.MenuIdPath.Trim('.').Split(new[] { "." }, StringSplitOptions.RemoveEmptyEntries);
                            for (int i = 0; i < keys.Length; i++)
                            {
                                var key = keys[i];
                                // Looks for an existing folder with that class id among the
                                // current node's children, so folders shared by several entries
                                // are created once.
                                MenuItem temp = child.Children.Where(m => m.ClassId == int.Parse(key)).FirstOrDefault();
                                {
                                    // Missing folders are created from the classification list
                                    // with InsIdx 0, so template entries placed with TmpFirst
                                    // start at the front of each new folder.
                                    if (temp == null)
                                    {
                                        ////从类别树中取出工作分类
                                        temp = new MenuItem() { Name = tcls.ItemById(int.Parse(key)).ClassName, Type = "F", Id = tcls.ItemById(int.Parse(key)).FullName, ClassId = int.Parse(key) ,InsIdx=0};
                                        child.Children.Add(temp);
                                    }
                                }
                                child = temp;
                            }
                        }
                    }
                }
            }

            // Second pass: attaches each template entry, and the task under it, to the folder tree
            // built above or to the bare root.
            foreach (var item in menus)
            {
                // Splits the item id at the first "/" and the first "-" after it. For "R1/12-x",
                // rtid is "R1" and tid is "12". Ids without that shape are skipped.
                Match match = Regex.Match(item.Id, @"^(?<rtid>.*?)/(?<tid>.*?)-.*?");
                if (!match.Success)
                {
                    continue;
                }
                string rtId = match.Result("${rtid}");
                string tId = match.Result("${tid}");

                int menu = int.Parse(item.Menu);

                MenuItem parent = (menu == 0) ? menuTodo : menuDone;

                MenuItem child = parent;
                if (child.Children == null)
                    continue;

                // Descends the same dotted path again. It only looks folders up, because the first
                // pass has already created them.
                if (eshome.TodoShowTmpClass && !string.IsNullOrEmpty(item.MenuIdPath))
                {
                    //需要工作项工作分类
                    string[] keys = item.MenuIdPath.Trim('.').Split(new[] { "." }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < keys.Length; i++)
                    {
                        var key = keys[i];
                        MenuItem temp = child.Children.Where(m => m.ClassId== int.Parse(key)).FirstOrDefault();
                        if (temp == null)
                        {
                            // A folder missing at this point stops the whole request with an error
                            // result, and no partial tree is returned.
                            return Api(-1, "menu path not found");
                        }
                        child = temp;
                    }
                }
                // One template node per template name per folder. Later entries for the same
                // template reuse it and only add their counts.
                MenuItem tableTemp = child.Children.Where(m =>
                {
                    return m.Name == item.Path;
                }).FirstOrDefault();

                if (tableTemp == null)
                {
                    tableTemp = new MenuItem()
                    {
                        Id = rtId,
                        Data = new { rtId = rtId },
                        Name = item.Path,
                        Badge = item.MenuPath,
                        Type = "TMP"
                    };
                    // With TmpFirst, templates are inserted at InsIdx, which then advances. With
                    // InsIdx 0, the first template goes to position 0 and the second to position
                    // 1, ahead of folders added later. Otherwise templates are appended in arrival
                    // order.
                    if(eshome.TmpFirst)
                    {
                        child.Children.Insert(child.InsIdx, tableTemp);
                        child.InsIdx+=1;
                    }
                    else
                    {
                        child.Children.Add(tableTemp);
                    }
                }
                else
                {
                    // Badge is a running total kept as text. An existing "3" plus an item count of
                    // "2" becomes "5".
                    tableTemp.Badge = (int.Parse(tableTemp.Badge) + int.Parse(item.MenuPath)).ToString();
                }

                child = tableTemp;

                // Each task becomes a leaf under its template. A task with groups is typed
                // "expend" so the client can expand it further.
                child.Children.Add(new MenuItem()
                {
                    Id = tId,
                    Data = new { rtId= rtId, tId= tId },
                    Type= (item.HasGrp) ? "expend" : "",
                    Name = item.Name,
                    Badge = item.MenuPath,
                });
            }

            // The open work item ids are attached so the client can tell which items are currently
            // in progress.
            var doingList = GetDoingList();
            return Api(new
            {
                todo = menuTodo.Children,
                done = menuDone.Children,
                doingList
            });
        }

        /// <summary>
        /// 待办数量
        /// </summary>
        /// <param name="unread">未读待办</param>
        /// <param name="bId">业务Id</param>
        /// <returns>数量</returns>
        [HttpGet]
        public ApiResult GetTodoNum(bool unread=false, int bId = 0)
        {
            var repo = new cMenuRepo();
            repo.Connect(st);
            // Queries only open items for the given business id, so done items never add to the
            // count.
            cMenus menus = repo.GetWiTree(UserId, CESEnum_wiState.wiState_Open, st.loginInfo.agentId, 0, "", "", bId) ;
            if (repo.ErrNumber != 0)
            {
                EchoError(repo);
            }
            int count = 0;
            foreach (var item in menus)
            {
                // In unread mode, each entry adds its total count minus its read count. For
                // example, a MenuPath of "5" with ReadCount 2 adds 3.
                if(unread)
                    count+=(int.Parse(item.MenuPath)- item.ReadCount);
                else
                    count += int.Parse(item.MenuPath);
            }

            return Api(new { todo = count });
        }

        /// <summary>
        /// 待办
        /// </summary>
        /// <param name="rtId">填报单Id</param>
        /// <param name="tId">分类节点Id</param>
        /// <param name="page">页码</param>
        /// <param name="size">每页条数</param>
        /// <param name="sort">排序字段名(格式:F124->fldName)</param>
        /// <param name="order">order=0升序,其他降序</param>
        /// <param name="kw">关键字</param>
        /// <param name="grp">当前分组</param>
        /// <param name="filter">过滤条件</param>
        /// <param name="likeFlds">查询字段</param>
        /// <param name="bid">业务Id</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult GetTodo(string rtId = "", int tId = 0, int page = 1, int size = 0, string sort = "", int order = 0, string kw = "", int bid = 0, string grp = "", string filter = "",string likeFlds="", bool seachAllDetall=false)
        {
            int len = 0;
            var varParam = new Dictionary<string, object>();
            DataTable dt = null;
            string condClass = "";
            object oResult = new { };
            if (string.IsNullOrEmpty(rtId))
            {
                string sFld = Util.GetShowField(thisConn.m_oUserOption, "workings", "");
                var wiRepo = new cWorkItemRepo();
                wiRepo.Connect(st);
                // len and sort come back through ref parameters. len becomes the total row count
                // used for paging, and sort may be rewritten by the repository.
                dt = Util.ToDataTable(wiRepo.GetList(UserId, CESEnum_wiState.wiState_Open, ref len, ref sort, size, page, sFld, (CESEnum_OrdType)order, "", kw.ToKeywordFilter(), thisConn.replacerId, bid, "", thisConn.m_oUserOption, false));
            }
            else
            {
                string sFld = Util.GetShowField(thisConn.m_oUserOption, "working", "");
                // The first table returned is treated as the main table. Its name drives the data
                // query and its style decides the cross-table layout.
                var tables = GetTmpTables(rtId, tId);
                // Lists every table as an (Id, display name) pair for the client's tabs. The alias
                // is used when one is set.
                varParam.Add("tabs", from t in tables select new ZS<int,string>(t.Id, (!string.IsNullOrEmpty(t.Alias)) ? t.Alias : t.Name));
                string name = tables[0].Name;
                string strWhere = null;
                var cGetData = new cGetData();
                cGetData.Connect(st);
                var tmpRepo = new cTmpRepo();
                tmpRepo.Connect(st);
                var tmp = tmpRepo.GetOne_Local(rtId, thisConn.localDBKey);
                if (tmpRepo.ErrNumber != 0)
                {
                    EchoError(tmpRepo);
                }
                // Loads the template's extra properties into tmp. The thumbnail, hover picture,
                // export and search flags used below come from these.
                if (!tmpRepo.GetProp_Local(thisConn.localDBKey, ref tmp))
                {
                    EchoError(tmpRepo);
                }


                bool hasStatistic = false;
                bool hasNoAutoRowNum = false;
                bool specialFld = false;
                string noSearch = "";
                // Fills hasStatistic and hasNoAutoRowNum from the table definitions. Either flag
                // turns on the grid total row in the response.
                tables.HasSpecialFld(ref hasStatistic,ref hasNoAutoRowNum,ref specialFld,ref noSearch,ref specialFld,ref noSearch, ref specialFld) ;

                var table = tables[0];
                // A cross table shown by column is pivoted after loading, so it is fetched in one
                // piece.
                bool crossTbl = (table.Style == CESEnum_TabStyle.cross) && (table.ShowType == CESEnum_CrossTabShowType.ByCol);
                if(crossTbl)
                {
                    // Size 0 is passed as the page size so the whole set is fetched for the pivot.
                    size = 0;
                }
                // For cross tables the sort field is blanked and the order is forced to 0, because
                // the pivot defines its own column layout.
                var rs = cGetData.GetData_todo(rtId, tables, name, tId, ref len, ref condClass, thisConn.m_oUserOption, size, page, UserId, grp.ToGroupFilter(), strWhere, sFld, kw.ToKeywordFilter(), (!crossTbl)?sort:"", (CESEnum_OrdType)((!crossTbl) ? order:0),likeFlds,"",!seachAllDetall);
                if(rs==null)
                {
                    EchoError(cGetData);
                }
                if (crossTbl)
                {
                    // After pivoting, len is reset to the pivoted row count so the paging totals
                    // match what is returned.
                    dt = Util.ToDataTable_Cross(rs, tables[0]);
                    len = dt.Rows.Count;
                }
                else
                {
                    // Plain tables get link columns appended, with thumbnail and hover-picture
                    // behaviour taken from the template properties.
                    dt = Util.AppendLinks(Util.ToDataTable(rs), st, tables[0], tmp.Prop.ThumbShowInGrid, tmp.Prop.MouseEnterShowPic);
                }
                rs?.Dispose();
                // Mixin merges the anonymous objects' properties into one response object. Here it
                // adds the grid and export flags to the base result.
                oResult = Util.Mixin(oResult, new {
                    gridStatistic= crossTbl,
                    statisticPos = (int)table.StatisticPos,
                    statisticType = (int)table.StatisticType,
                    showTotal = hasStatistic || hasNoAutoRowNum,
                    exportList = tables.bExportList,
                    exportSysCol =tmp.Prop.ExportSysCol,
                    showThumb = tmp.Prop.ThumbShowInGrid,
                    showPop = tmp.Prop.MouseEnterShowPic,
                    noSearchTables = cGetData.NoSearchTables,
                    ForbiddenSearch= tmp.Prop.ForbiddenSearch,
                });
            }

            // Builds the page envelope from dt, then merges in the tabs list and the template
            // flags. With an empty rtId only the page envelope is filled.
            return Api(Util.Mixin(Util.Mixin(Util.MakeDataPage(dt, page, size, len), varParam), oResult));
        }

        /// <summary>
        /// 正在执行
        /// </summary>
        /// <returns></returns>
        private object GetDoingList()
        {
            var repo = new cWorkItemRepo();
            repo.Connect(st);
            int count = 0;
            string newLatestWiIds = "";
            // Reads the current user's open items. newLatestWiIds is filled by the call but not
            // used here.
            var rs =repo.GetList(st.loginInfo.userId, CESEnum_wiState.wiState_Open, ref count, ref newLatestWiIds);
            if (rs == null)
            {
                EchoError(repo);
            }
            var ids = new List<string>();
            // Walks the recordset forward to its end, collecting each row's _wiId text. The ids
            // list is in recordset order.
            while (!rs.eof)
            {
                ids.Add(rs.get_fieldsText("_wiId"));
                rs.MoveNext();
            }
            return new { count , ids };
        }
        /// <summary>
        /// 获取wftask属性
        /// </summary>
        /// <param name="tId">任务Id</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult GetWfTask(int tId)
        {
            var repo = new WfTaskRepository();
            repo.Connect(st);
            var task = repo.GetOne(tId);
            if(task == null)
                EchoError(repo);
            // Only the return, batch-processing and save-return-data flags of the task are sent.
            return Api(new
            {
                prop=new { task.CanReturn, task.CanBatchDealWi, task.SaveRetData },
            });
        }

        /// <summary>
        /// 已办任务
        /// </summary>
        /// <param name="page">页码</param>
        /// <param name="size">每页条数</param>
        /// <param name="sort">排序字段名(格式:F124->fldName)</param>
        /// <param name="order">order=0升序,其他降序</param>
        /// <param name="kw">关键字</param>
        /// <param name="grp">当前分组</param>
        /// <param name="filter">过滤条件</param>
        /// <param name="likeFlds">查询字段</param>
        /// <param name="bid">业务Id</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult GetDone(string rtId = "", int tId=0, int page = 1, int size = 0, string sort = "", int order = 0, string kw = "", int bid = 0, string grp = "", string filter = "", string likeFlds="") {
            int len = 0;
            var varParam = new Dictionary<string, object>();
            DataTable dt = null;
            string condClass = "";
            object oResult = new { };
            if (string.IsNullOrEmpty(rtId))
            {
                string sFld = Util.GetShowField(thisConn.m_oUserOption, "works", "");
                var wiRepo = new cWorkItemRepo();
                wiRepo.Connect(st);
                dt = Util.ToDataTable(wiRepo.GetList(UserId, CESEnum_wiState.wiState_Com, ref len, ref sort, size, page, sFld, (CESEnum_OrdType)order, "", kw.ToKeywordFilter(), thisConn.replacerId, bid, "", thisConn.m_oUserOption,st.loginInfo.isProcessAdmin));
            }
            else
            {
                string sFld = Util.GetShowField(thisConn.m_oUserOption, "work", "");
                var tables = GetTmpTables(rtId, tId);
                string name = tables[0].Name;
                varParam.Add("tabs", from t in tables select new ZS<int, string>(t.Id, (!string.IsNullOrEmpty(t.Alias)) ? t.Alias : t.Name));
                string strWhere = null;
                var cGetData = new cGetData();
                cGetData.Connect(st);

                var tmpRepo = new cTmpRepo();
                tmpRepo.Connect(st);
                var tmp = tmpRepo.GetOne_Local(rtId, thisConn.localDBKey);
                if (tmpRepo.ErrNumber != 0)
                {
                    EchoError(tmpRepo);
                }
                if (!tmpRepo.GetProp_Local(thisConn.localDBKey, ref tmp))
                {
                    EchoError(tmpRepo);
                }

                bool hasStatistic = false;
                bool hasNoAutoRowNum = false;
                bool specialFld = false;
                string noSearch = "";
                tables.HasSpecialFld(ref hasStatistic, ref hasNoAutoRowNum, ref specialFld, ref noSearch, ref specialFld, ref noSearch, ref specialFld);
                var table = tables[0];
                // Same cross-table rule as GetTodo: all rows are fetched and sorting is disabled
                // for by-column cross tables.
                bool crossTbl = (table.Style == CESEnum_TabStyle.cross) && (table.ShowType == CESEnum_CrossTabShowType.ByCol);
                if (crossTbl)
                {
                    size = 0;
                }
                IESRecordset rs = cGetData.GetData_done(rtId, tables, name, tId, ref len,ref condClass, thisConn.m_oUserOption, size, page, UserId, grp.ToGroupFilter(), strWhere, sFld, kw.ToKeywordFilter(), (!crossTbl) ?sort:"",(CESEnum_OrdType)((!crossTbl) ? order:0), likeFlds, st.loginInfo.isProcessAdmin);
                if(rs==null)
                {
                    EchoError(cGetData);
                }
                if (crossTbl)
                {
                    dt = Util.ToDataTable_Cross(rs, tables[0]);
                    len = dt.Rows.Count;
                }
                else
                {
                    dt = Util.AppendLinks(Util.ToDataTable(rs), st, tables[0], tmp.Prop.ThumbShowInGrid, tmp.Prop.MouseEnterShowPic);
                }
                rs?.Dispose();

                oResult = Util.Mixin(oResult, new
                {
                    gridStatistic = crossTbl,
                    statisticPos = (int)table.StatisticPos,
                    statisticType = (int)table.StatisticType,
                    showTotal = hasStatistic || hasNoAutoRowNum,
                    exportList = tables.bExportList,
                    exportSysCol = tmp.Prop.ExportSysCol,
                    showThumb = tmp.Prop.ThumbShowInGrid,
                    showPop = tmp.Prop.MouseEnterShowPic,
                    ForbiddenSearch = tmp.Prop.ForbiddenSearch,
                });
            }

            // Unlike GetTodo, the condClass filled by the data query is also passed into the page
            // envelope.
            return Api(Util.Mixin(Util.Mixin(Util.MakeDataPage(dt, page, size, len, condClass), varParam), oResult));
        }

        /// <summary>
        /// 执行中
        /// </summary>
        /// <param name="rtId">填报单Id</param>
        /// <param name="tId">分类节点Id</param>
        /// <param name="page">页码</param>
        /// <param name="size">每页条数</param>
        /// <param name="sort">排序字段名(格式:F124->fldName)</param>
        /// <param name="order">order=0升序,其他降序</param>
        /// <param name="kw">关键字</param>
        /// <param name="bid">业务Id</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult GetDoing(string rtId = "", int tId = 0, int page = 1, int size = 0, string sort = "", int order = 0, string kw = "", int bid = 0)
        {
            string sFld = Util.GetShowField(thisConn.m_oUserOption, "workings", "");
            var wiRepo = new cWorkItemRepo();
            wiRepo.Connect(st);
            int totalCount = 0;
            // Uses the same field set and open-state query as the generic branch of GetTodo, but
            // returns only the page and no template flags.
            DataTable dt = Util.ToDataTable(wiRepo.GetList(UserId, CESEnum_wiState.wiState_Open, ref totalCount, ref sort, size, page, sFld, (CESEnum_OrdType)order, "", kw.ToKeywordFilter(), thisConn.replacerId,bid,"",thisConn.m_oUserOption, false));
            return Api(Util.MakeDataPage(dt, page, size, totalCount));
        }

        /// <summary>
        /// 获取独立任务页签
        /// </summary>
        /// <param name="rtId">填报单Id</param>
        /// <param name="tId">分类节点Id</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult GetTabs(string rtId, int tId = 0)
        {
            var tables = GetTmpTables(rtId, tId);

            // Each tab is returned as text/value for a client select control.
            var ret = from t in tables select new { text = t.Name, value = t.Id };

            return Api(ret);
        }

        /// <summary>
        /// 获取明细
        /// </summary>
        /// <param name="size">每页数量</param>
        /// <param name="page">页码</param>
        /// <param name="rtId">填报单Id</param>
        /// <param name="rcId">工作Id</param>
        /// <param name="wiId">工作项Id</param>
        /// <param name="sort">字段名前加正负表示顺序或逆序,查询时前台加F前缀，模组中的Fid，工作项表sender，创建日期，完成日期，活动名称、流程编号、表单名称</param>
        /// <param name="tabId">细表Id</param>
        /// <param name="order">0时为顺序</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult GetDetail(string rtId,string rcId,string wiId, int tabId=0,int page=1,int size=0, string sort="", int order=0)
        {
            // Only the template id is used to load tables here; the task id is fixed at 0.
            var tables = GetTmpTables(rtId, 0);
            int total = 0;
            string totals = "";
            var cGetData = new cGetData();
            cGetData.Connect(st);
            // A nonzero tabId selects the matching detail table. Otherwise the first (main) table
            // is used. totals, the per-column totals text, is filled by the query and passed
            // through.
            if (tabId != 0)
            {
                var tb = tables.Where<ESRtTable>(m => m.Id == tabId).FirstOrDefault();
                var dtc = Util.AppendLinks(Util.ToDataTable(
                    cGetData.GetData(tb, ref total, ref totals, rcId, wiId, size, page, sort, (CESEnum_OrdType)order)
                ), st, tb, false, false);
                return Api(Util.MakeDataPage(dtc, page, size, total, totals));
            }
            
            var cbase = Util.ToDataTable(cGetData.GetData(tables[0], ref total, ref totals, rcId, wiId, size, page, sort, (CESEnum_OrdType)order));
            DataTable dta = Util.AppendLinks(cbase, st, tables[0],false,false);
            return Api(Util.MakeDataPage(dta, page, size, total, totals));
        }

        [HttpGet]
        public ApiResult ProcessState(string wiId)
        {
            var repo = new cProcInstRepo();
            repo.Connect(st);

            string xml = "";
            string name = "";
            var data = new Dictionary<string,string>();
            bool bread = false;

            if (!repo.GetSchedule(wiId, ref xml,ref name, ref data, ref bread))
            {
                EchoError(repo);
            }
            

            var xdoc = new XmlDocument();
            // Clearing XmlResolver stops LoadXml from fetching any external DTD or entity the
            // schedule XML refers to.
            xdoc.XmlResolver = null;
            xdoc.LoadXml(xml);

            // The parsed schedule document is returned together with the process name, the extra
            // key/value data and the read flag from GetSchedule.
            return Api(new {
                xdoc,
                name,
                data,
                read=bread
            });
        }

        /// <summary>
        /// 获取分组
        /// </summary>
        /// <param name="rtId">填报单Id</param>
        /// <param name="tId">分类节点Id</param>
        /// <param name="type">类型</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult GetGrp(string rtId, int tId = 0, int type = 0)
        {
            var tables = GetTmpTables(rtId, 0);
            // A template without tables returns an empty result instead of a group tree.
            if (tables.Count == 0)
            {
                return Api();
            }
            var cGetData = new cGetData();
            cGetData.Connect(st);
            // The table's group field ids select the columns that are kept, and MakeTree then
            // nests the rows into the grouping hierarchy.
            DataTable dt = Util.ToDataTable(
                cGetData.GetGrpTree(tables[0], UserId, type, tId)
                ,null,tables[0].GrpFieldIds
            );
            if (cGetData.ErrNumber != 0)
            {
                EchoError(cGetData);
            }
            return Api(dt.MakeTree());
        }

        /// <summary>
        /// 作废项
        /// </summary>
        /// <param name="rcId">工作Id</param>
        /// <param name="wiId">工作项Id</param>
        /// <param name="wis">工作项Id列表(为空使用rcId和wiId)</param>
        /// <param name="first">首项(未关闭的ESM)</param>
        /// <returns></returns>
        [HttpPost]
        public ApiResult Delete(string rcId, string wiId, [FromBody]List<WiItemParam> wis, bool first=true)
        {
            // When the body list is null or empty, the single rcId/wiId pair from the query string
            // is used instead.
            if (wis == null || wis.Count == 0)
            {
                wis=new List<WiItemParam>()
                {
                    new WiItemParam() { RcId=rcId, WiId= wiId }
                };
            }

            var esm = new cESM();
            esm.Connect(st);
            cSaveResult saveret = new cSaveResult();
             
            // With first set, each item is marked open and then passed to RepearWorkItem one by
            // one. Processing follows list order, and each failure goes to EchoError at that item.
            if (first)
            {
                bool unmarkOpen = false;
                foreach (var wi in wis)
                {
                    if(!esm.MarkOpen(wi.RcId, "",false, ref unmarkOpen))
                    {
                        EchoError(esm);
                    }

                    string msg = "";
                    if (!esm.RepearWorkItem(wi.WiId, ref msg, ref saveret,true))
                    {
                        EchoError(esm);
                    }
                }

            }
            else
            {
                // Without first, the whole process for rcId is deleted, and the wis list is not
                // consulted.
                string msg = "";
                if (!esm.DeleteProc(rcId, ref msg, ref saveret))
                {
                    EchoError(esm);
                }
            }

            return Api();
        }

        /// <summary>
        /// 释放工作项
        /// </summary>
        /// <param name="rcId">工作Id</param>
        /// <param name="wiId">工作项Id</param>
        /// <returns></returns>
        [HttpDelete]
        public ApiResult Release(string rcId, string wiId)
        { 
            var esm = new cESM();
            esm.Connect(st);

            // Only wiId reaches ReleaseWorkItem; rcId is not used.
            if (!esm.ReleaseWorkItem(wiId))
            {
                EchoError(esm);
            }

            return Api();
        }

        /// <summary>
        /// 恢复
        /// </summary>
        /// <param name="rcId">工作Id</param>
        /// <param name="wiId">工作项Id</param>
        /// <returns></returns>
        [HttpPost]
        public ApiResult Recover(string rcId, string wiId)
        {
            var esm = new cESM();
            esm.Connect(st);

            // Checks the item back in with the first flag true and the second false. BackWi uses
            // the opposite pair when it undoes a check-out.
            if (!esm.CheckIn(rcId, wiId,true, false))
            {
                EchoError(esm);
            }

            return Api();
        }

        /// <summary>
        /// 后续步骤是否已全部完成
        /// </summary>
        /// <param name="wiId">工作项Id</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult NextStepsHasCom(string wiId)
        {
            var esm = new cESM();
            esm.Connect(st);

            bool hasAllCom = false;
            // Non-admins always get false, without asking the state machine.
            if (st.loginInfo.isProcessAdmin || st.loginInfo.isAdmin)
            {
                hasAllCom=esm.NextStepsHasCom(wiId);
            }
            return Api(new { hasAllCom });
        }

        /// <summary>
        /// 打回项
        /// </summary>
        /// <param name="rtId">填报单Id</param>
        /// <param name="rcId">工作Id</param>
        /// <param name="wiId">工作项Id</param>
        /// <returns></returns>
        [HttpPost]
        public ApiResult BackWi(string rtId,string rcId, string wiId)
        {
            var esm = new cESM();
            esm.Connect(st);

            bool unmarkOpen = false;
            // The item is marked open before it is returned, so the failure path below checks it
            // in again.
            if (!esm.MarkOpen(rcId, wiId,false, ref unmarkOpen))
            {
                EchoError(esm);
            }

            // When the client omits the template id, it is read from the work record.
            if(string.IsNullOrEmpty(rtId))
            {
                var rcRepo = new cRepCaseRepo();
                rcRepo.Connect(st);
                var rc = rcRepo.GetOne(rcId);
                rtId = rc.RtId;
            }

            string msg = "";
            cSaveResult saveret = new cSaveResult();
            if(!esm.BatchBackWorkItem(rtId, wiId, "", rcId, ref msg, ref saveret, 0))
            {
                // The error number and description are saved first, because the CheckIn below runs
                // on the same esm and the original failure is what gets reported.
                int errorCode = esm.ErrNumber;
                string err = esm.ErrDescription;
                if (!esm.CheckIn(rcId, wiId, false, true))
                {
                    EchoError(esm);
                }
                EchoError(errorCode, err);
            }
            return Api();
        }

        /// <summary>
        /// 收回
        /// </summary>
        /// <param name="rcId">工作Id</param>
        /// <param name="wiId">工作项Id</param>
        /// <returns></returns>
        [HttpPost]
        public ApiResult Undo(string rcId, string wiId)
        {
            // Undo is handled by the web book repository rather than cESM, and that repository
            // receives st in its constructor.
            var repo = new ESWebCore.WebBookRepo(st);

            if (!repo.Undo(rcId, wiId))
            {
                EchoError(repo);
            }
            return Api();
        }

        /// <summary>
        /// 终止流程
        /// </summary>
        /// <param name="rcId">工作Id</param>
        /// <param name="rcIds">工作Id列表</param>
        /// <returns></returns>
        [HttpPost]
        public ApiResult StopProc(string rcId, List<string> rcIds)
        {
            var repo = new cESM();
            repo.Connect(st);
            // A missing list falls back to the single rcId. If that is empty too, an empty id
            // string is passed on.
            if(rcIds==null)
            {
                rcIds = new List<string>();
                if(!string.IsNullOrEmpty(rcId))
                    rcIds.Add(rcId);
            }
            // All ids go to one StopProc call as a comma-separated string.
            if (!repo.StopProc(string.Join(",", rcIds)))
            {
                EchoError(repo);
            }
            return Api();
        }

        /// <summary>
        /// 删除流程
        /// </summary>
        /// <param name="rcId">工作Id</param>
        /// <param name="rcIds">工作Id列表</param>
        /// <returns></returns>
        [HttpPost]
        public ApiResult DelProc(string rcId, List<string> rcIds)
        {
            var repo = new cESM();
            repo.Connect(st);

            string strSuccId =  "";
            if (rcIds == null)
            {
                rcIds = new List<string>();
                if (!string.IsNullOrEmpty(rcId))
                    rcIds.Add(rcId);
            }
            cSaveResult saveret = new cSaveResult();
            // Unlike StopProc, processes are deleted one per call. Items before a failing id have
            // already been deleted when EchoError is reached.
            foreach (var id in rcIds)
            {
                if (!repo.DeleteProc(id, ref strSuccId, ref saveret))
                {
                    EchoError(repo);
                }
            }
            return Api();
        }

        /// <summary>
        /// 锁定流程
        /// </summary>
        /// <param name="rcId">工作Id</param>
        /// <param name="rcIds">工作Id列表</param>
        /// <returns></returns>
        [HttpPut]
        public ApiResult SetLock(string rcId, List<string> rcIds)
        {
            // A missing list falls back to a one-element list holding rcId as given.
            if (rcIds == null)
            {
                rcIds = new List<string>() { rcId};
            }

            var repo = new cRepCaseRepo();
            repo.Connect(st);

            foreach (var id in rcIds)
            {
                // Calls OpenLock with -1 for both numeric arguments, once per id.
                if (!repo.OpenLock(id,-1,-1))
                {
                    EchoError(repo);
                }
            }
            return Api();
        }

        /// <summary>
        /// 多选检出
        /// </summary>
        /// <param name="wis">工作项参数列表</param>
        /// <returns></returns>
        [HttpPost]
        public ApiResult CheckOut([FromBody]List<WiItemParam> wis)
        {
            // The current time and the comma-joined id lists are passed by reference, so cESM can
            // read and update them during the batch check-out.
            DateTime ran = DateTime.Now;
            string sprcid = string.Join(",", wis.Select(t => t.RcId));
            string sprwiid = string.Join(",", wis.Select(t => t.WiId));
            cESM esm = new cESM();
            esm.Connect(st);
            if (!esm.CheckOut(ref ran, false, ref sprcid, ref sprwiid))
            {
                EchoError(esm);
            }
            return Api();
        }
        /// <summary>
        /// 多选检入
        /// </summary>
        /// <param name="wis">工作项参数列表集合类型</param>
        /// <returns></returns>
        [HttpPost]
        public ApiResult CheckIn([FromBody]List<WiItemParam> wis)
        {
            // Record ids and item ids are joined in the same order, so the nth rcId pairs with the
            // nth wiId.
            string sprcid = string.Join(",", wis.Select(t => t.RcId));
            string sprwiid = string.Join(",", wis.Select(t => t.WiId));
            cESM esm = new cESM();
            esm.Connect(st);
            if (!esm.CheckIn(sprcid, sprwiid, false,true))
            {
                EchoError(esm);
            }
            return Api();
        }
        /// <summary>
        /// 创建标准树结构
        /// </summary>
        /// <param name="treeId">树标准Id</param>
        /// <returns></returns>
        private List<StdTreeItemParam> CreateTreeFromLocal(int treeId)
        {
            // Reads the local table named after the tree id, for example "Tree_5" for tree 5. The
            // caller must have filled that table first with CreateLocalData.
            var table = thisConn.localDba.SelectTable("Tree_" + treeId, "k,v,fk");

            DataTable dt = Util.ToDataTable(table);

            // k is the node key, v its text and fk the parent key, which MakeTree uses to nest the
            // rows.
            return dt.MakeTree("k", "v", "fk");
        }

        /// <summary>
        /// 获取过滤条件
        /// </summary>
        /// <param name="key">键</param>
        /// <returns></returns>
        protected string GetFilter(string key)
        {
            string strFilter = null;
            // Only keys in the "filter:" form are looked up in the cache, as produced by
            // SetStdListFilter. Any other value, or a cache miss, yields an empty string.
            if (key.StartsWith("filter:"))//条件传值方式：filter:xxxx//|filter
            {
                strFilter = Cache.Get<string>(key);
            }
            if (!string.IsNullOrEmpty(strFilter))
            {
                return strFilter;
            }
            return string.Empty;
        }
        /// <summary>
        /// 弹出树
        /// </summary>
        /// <param name="stdId">树标准Id</param>
        /// <param name="size"></param>
        /// <param name="page"></param>
        /// <param name="grp"></param>
        /// <param name="filter"></param>
        /// <param name="kw"></param>
        /// <param name="sort"></param>
        /// <param name="order"></param>
        /// <param name="listFill"></param>
        /// <param name="rtId"></param>
        /// <param name="fldId"></param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult PopList(int stdId,int size=20,int page=1,string grp="",string filter="",string kw="",string sort="",CESEnum_OrdType order=0,string listFill="",string rtId="", int fldId=0)
        {
            // The filter parameter arrives as a cache key and is replaced here by the cached
            // condition XML, or by an empty string.
            if (!string.IsNullOrEmpty(filter))//条件传值方式：filter:xxxx//|filter
            {
                filter = GetFilter(filter);
            }

            var listRepo = new ESStdListRepo();
            listRepo.Connect(st);
            var std = listRepo.GetOne(stdId);
            if (std == null)
            {
                EchoError(listRepo);
            }

            // Both hasGrp and hasTree come from the same test, so they are either both true or
            // both false.
            object oProp = new
            {
                std.NoPage,
                hasGrp=(std.GrpType == CESEnum_ListGrpType.GrpSelf),
                hasTree=(std.GrpType == CESEnum_ListGrpType.GrpSelf),
                std.RepeatSel,
                std.QryType,
                thumbShowInGrid=std.ThumbShowInGrid,
                mouseEnterShowPic=std.MouseEnterShowPic,
            };

            int total = 0;
            string sFld = "";
            // With a field and template given, the fill mapping comes from that field's setting
            // for this list standard. Otherwise the caller's listFill is used.
            if (fldId > 0 && !string.IsNullOrEmpty(rtId))
            {
                var tableRepo = new ESRtTableRepo();
                tableRepo.Connect(st);
                var tables = tableRepo.GetAll(rtId);
                var table = tables.FirstOrDefault(t => t.Fields.Exists(f => f.Id == fldId));
                var field = table.Fields.FirstOrDefault(f => f.Id == fldId);
                var fs = field.FldStdList.FirstOrDefault(t => t.StdId == stdId);
                sFld = fs.ListFill;
            }
            else
            {
                sFld = listFill;
            }

            //默认值
            if (string.IsNullOrEmpty(sFld))
            {
                // With no mapping, the first field marked as return text is used, or else the
                // first field. For list field 4 and fldId 9 this gives "4->9".
                var fld = std.GetStdFlds().Where(f => f.IsReturnText).FirstOrDefault();
                if (fld == null)
                {
                    fld = std.GetStdFlds().FirstOrDefault();
                }
                sFld = $"{fld.FldId}->{fldId}";
            }
 
            // Parses mapping pairs such as "3->15,4:1->16" into {from 3, to 15} and {from 4, to
            // 16}. The optional ":1" suffix is matched but not carried into the maps.
            var matches = Regex.Matches(sFld, @"(?<f>\d+)(?<l>(\:1)?)->(?<t>\d+)").Cast<Match>();
            var maps = from m in matches select new {
                @from=int.Parse(m.Result("${f}")),
                to=int.Parse(m.Result("${t}"))
            };

            // Sends every list field's id, display name and base type so the client can label the
            // mapped columns. The display name is used when set, otherwise the field name.
            var mapsName = from t in std.GetStdFlds() select new {
                id=t.FldId,
                text=(string.IsNullOrEmpty(t.DispName))? t.FldName:t.DispName,
                type=t.BaseType
            };

            oProp = Util.Mixin(oProp, new { maps, mapsName });
            // The group and filter conditions are built against the list definition from the grp
            // text and the resolved filter XML.
            IESRecordset rs = listRepo.Execute(std, ref total, size, page, Util.ToGrpCond(grp, std), Util.ToFilterCond(filter, std),kw.ToKeywordFilter(), sort, order);
            if(rs==null)
            {
                EchoError(listRepo);
            }
            // Collects the display names of the hidden fields and passes them into the page
            // envelope.
            var listFlds = from t in std.GetStdFlds() where t.Hidden select (string.IsNullOrEmpty(t.DispName)) ? t.FldName : t.DispName;
            var listFld = listFlds.ToList();
            DataTable dt = Util.ToDataTable(rs);
            // Only visible fields of base type 6 or 7 get link columns appended.
            var returnTexIds = from f in std.GetStdFlds() where !f.Hidden && (f.BaseType == 6 || f.BaseType == 7) select f.FldId;
            var returnTextIdList = returnTexIds.ToList();
            if (returnTextIdList.Count > 0)
            {
                dt = Util.AppendLinks(dt, st, std.GetStdFlds(), returnTextIdList, std.ThumbShowInGrid, std.MouseEnterShowPic);
            }
            Util.AppendFmt(dt, st, std);
            object oResult = Util.MakeDataPage(dt, page, size, total, listFld);
            if (std.HasGrp)
            {
                var dt2 = listRepo.ExecuteGrp(std, 0, 1);
                var dtGrp = Util.ToDataTable(dt2);
                // Runs from the last column down, so RemoveAt does not shift the columns still to
                // be visited.
                for (int i=dtGrp.Columns.Count-1;i>=0;i--)
                {
                    var fid = std.GetStdFlds().Where(t => t.IsGrp && t.DispName == dtGrp.Columns[i].ColumnName).FirstOrDefault();
                    if (fid == null)
                    {
                        dtGrp.Columns.RemoveAt(i);
                        continue;
                    }
                   
                    // A kept group column is renamed to F plus its field id. For example, a column
                    // "Region" matching group field 9 becomes "F9".
                    dtGrp.Columns[i].ColumnName = "F" + fid.FldId;
                    
                }

                oResult = Util.Mixin(oResult, new { grpTree = Util.MakeTree(dtGrp) });
                
            }
            else if(std.GrpType == CESEnum_ListGrpType.GrpSelf)
            {
                // Uses the first field that names a tree. Its tree is copied into the local
                // database before CreateTreeFromLocal reads it.
                var fld = std.GetStdFlds().Where(f => f.TreeId != 0).FirstOrDefault();
                var strepo = new ESStdTreeRepo();
                strepo.Connect(st);
                var str = strepo.GetOne(fld.TreeId);
                if (!strepo.CreateLocalData(thisConn.localDBKey,str, ref total,"","",thisConn.localDba))
                {
                    EchoError(listRepo);
                }
                // onlyChoseLeaf is true when the tree style is keylens or when the field has no
                // tree field id.
                oResult = Util.Mixin(oResult, new { treeData = CreateTreeFromLocal(str.Id), fldId = fld.FldId, leafOnly = str.LeafOnly, onlyChoseLeaf = (str.Style == CESEnum_TreeStyle.keylens) || (fld.TreeFldId == 0) });
            }

            return Api(Util.Mixin(oResult, new { propName = std.Name, prop = oProp }));
        }

        /// <summary>
        /// 获取查询字段
        /// </summary>
        /// <param name="spec">说明描述</param>
        /// <returns></returns>
        private List<string> GetSpecPara(string spec)
        {
            List<string> flds = new List<string>();
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(spec);
            // Takes the first digit run of each parameter name whose paramsymbol is 7. A name such
            // as "F12" yields "12".
            foreach (XmlNode node in doc.SelectNodes("//params/param[@paramsymbol=7]"))
            {
                flds.Add(Regex.Match(node.GetAttribute("paramname"), @"\d+").Value);
            }

            // The field ids listed under rtts/t are appended after the parameter ids.
            foreach (XmlNode node in doc.SelectNodes("//rtts/t/f"))
            {
                flds.Add(node.GetAttribute("id"));
            }

            return flds;
        }

        /// <summary>
        /// 获取掩码查询条件
        /// </summary>
        /// <param name="filter">过滤条件</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult GetStdListFilter(string filter="")
        {
            string fields = "";
            string strLogic = "";
            int count = 0;
            string peri = "";
            List<Dictionary<string, object>> data = new List<Dictionary<string, object>>();
            if (!string.IsNullOrEmpty(filter))//条件传值方式：filter:xxxx//|filter
            {
                peri = GetFilter(filter);
                if (!string.IsNullOrEmpty(peri))
                {
                    XmlDocument xdoc = new XmlDocument();
                    xdoc.XmlResolver = null;
                    xdoc.LoadXml(peri);
                    // Reads back the layout written by SetStdListFilter: op on the root, and table
                    // id, field id, raw operator and both values on each cond.
                    XmlElement el = (XmlElement)xdoc.SelectSingleNode("//filter");
                    strLogic = el.GetAttribute("op");
                    foreach(XmlNode node in xdoc.SelectNodes("//cond"))
                    {
                        el = (XmlElement)node;
                        Dictionary<string, object> it = new Dictionary<string, object>();
                        it.Add("tid",int.Parse(el.GetAttribute("rttId")));
                        it.Add("fid", int.Parse(el.GetAttribute("rtfId")));
                        it.Add("op", el.GetAttribute("op1"));
                        it.Add("val", el.GetAttribute("v1"));
                        it.Add("val2", el.GetAttribute("v2"));
                        data.Add(it);
                    }
                }
            }

            return Api(new
            {
                data = new { fields = fields, strLogic = (strLogic == "and") ? 1 : 0, count = count, data }
            });
        }

        /// <summary>
        /// 打开工作项
        /// </summary>
        /// <param name="rcId">工作Id</param>
        /// <param name="wiId">工作项Id</param>
        /// <param name="readonly">只读方式</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult MakeOpen(string rcId, string wiId, bool @readonly = false)
        {
            var esm = new cESM();
            esm.Connect(st);
            bool unMarkOpen = false;
            // The readonly flag goes straight to MarkOpen, and the unMarkOpen output is ignored.
            if(!esm.MarkOpen(rcId, wiId,@readonly, ref unMarkOpen))
            {
                EchoError(esm);
            }

            return Api();
        }

        /// <summary>
        /// 设置掩码查询条件
        /// </summary>
        /// <param name="filter">过滤条件(格式:filter:xxx)</param>
        /// <param name="stdId">标准Id</param>
        /// <param name="op">操作</param>
        /// <param name="data">操作数据</param>
        /// <returns></returns>
        [HttpPost]
        public ApiResult SetStdListFilter(string filter, int stdId, int op, List<Dictionary<string,string>> data)
        {
            var repo = new ESStdListRepo();
            repo.Connect(st);
            var std = repo.GetOne(stdId);
            if (std == null)
            {
                EchoError(repo);
            }
            var stdFlds = std.GetStdFlds();
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("filter");
            // op 1 combines the conditions with "and"; any other value uses "or".
            root.SetAttribute("op", (op==1)?"and":"or");
            foreach(var it in data)
            {
                // Each condition's fid must match a field of the list standard, because that
                // field's name and base type are read below.
                var stdFld = stdFlds.Where(t => t.FldId == int.Parse(it["fid"])).FirstOrDefault();
                XmlElement cond = doc.CreateElement("cond");
                cond.SetAttribute("rttId", std.Ds.DtId.ToString());
                cond.SetAttribute("rtTName", std.Ds.DtName);
                cond.SetAttribute("rtfId", it["fid"]);
                cond.SetAttribute("rtfName", stdFld.FldName);
                // op stores the operator code from Util.GetOp, while op1 keeps the client's raw
                // operator text for GetStdListFilter to return.
                cond.SetAttribute("op", Util.GetOp(it["op"]).ToString());
                cond.SetAttribute("op1", it["op"]);
                cond.SetAttribute("type","0");
                cond.SetAttribute("itemData", "0");
                cond.SetAttribute("v1", it["val"]);
                cond.SetAttribute("v2", it["val2"]);
                // For base type 3 with a single-value comparison, v2 is overwritten with v1, so
                // both values carry the same bound.
                if(stdFld.BaseType == 3)
                {
                    if (it["op"] == "=" || it["op"] == ">" || it["op"]=="<" || it["op"]==">=" || it["op"] == "<=")
                    {
                        cond.SetAttribute("v2", it["val"]);
                        
                    }
                }
                root.AppendChild(cond);
            }

            // The key is the MD5 of the condition XML, so identical conditions map to the same
            // cache entry and key.
            string key = "filter:" + Util.Md5(root.OuterXml);
            Cache.Set(key, root.OuterXml);

            return Api(new { filter = key});
        }

        /// <summary>
        /// 弹出树(树型掩码)
        /// </summary>
        /// <param name="stdId">树标准Id</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult PopTree(int stdId)
        {
            var repo = new ESStdTreeRepo();
            repo.Connect(st);
            var std = repo.GetOne(stdId);
            if (std == null)
            {
                EchoError(repo);
            }
            int total = 0;
            // Copies the tree into the local database; CreateTreeFromLocal reads from there.
            if(!repo.CreateLocalData(thisConn.localDBKey,std, ref total, "", "", thisConn.localDba))
            {
                EchoError(repo);
            }
            // Tree pop-ups have no grouping or paging, and the tree style, leaf-only flag and
            // split character are passed on for selection.
            return Api(new { propName = std.Name, treeData = CreateTreeFromLocal(std.Id),
                prop=new {
                    hasGrp=false,
                    hasTree=false,
                    noPage =false,
                    pageSize=0,
                    treeStyle=std.Style,
                    leafOnly=std.LeafOnly,
                    splitChar=std.SplitChar,
                }
            });
        }
 

        /// <summary>
        /// 获取工作项属性
        /// </summary>
        /// <param name="rtId">填报单Id(为空时使用度过该函数)</param>
        /// <param name="tId">任务Id</param>
        /// <returns></returns>
        [HttpGet]
        public ApiResult GetWiFlds(string rtId, int tId)
        {
            var wfRepo = new cWorkflowRepo();
            wfRepo.Connect(st);
            // Loads the task's field settings. When rtId is empty it is filled from the task
            // below, before the tables are loaded.
            cWftFlds flds = wfRepo.GetAllOfWft(tId,rtId);
            if (flds == null)
            {
                EchoError(wfRepo);
            }

            if (string.IsNullOrEmpty(rtId))
            {
                var task = wfRepo.GetOneTask(tId, false);
                if (task == null)
                {
                    EchoError(wfRepo);
                }
                rtId = task.RtId;
            }

            //数据模型的可见性
            var tables = GetTmpTables(rtId, tId);

            Dictionary<int, dynamic> loadData = new Dictionary<int, dynamic>();
            var data = new List<InputFldParam>();
            foreach (var f in flds)
            {
                // Only editable, non-virtual, visible fields are offered for batch input.
                if (!f.Editable || f.IsVirtual || f.Hidden)
                    continue;

                 // The matching table must exist, be visible and be of simple style, so fields of
                 // detail and cross tables are skipped.
                 var t= tables.FirstOrDefault(tab => tab.Name == f.DtName);

                if (t == null || t.Hidden)
                    continue;

                if (t.Style != CESEnum_TabStyle.simple)
                    continue;

                var fld = t.Fields.Find(it => it.Id == f.RtfId);
                // Identity fields and fields whose standard type is unknown are skipped.
                if (fld == null || fld.IsIdentity || fld.StdType == CESEnum_StdType.unknown)//系统字段、自定义类别泪啊型不允许在此修改
                    continue;

                string val = "";
                // For system-variable fields, the value is prefilled with the variable's current
                // value as text.
                if ((fld.StdType == CESEnum_StdType.stdSysvar))
                    val = GetSysVar(fld.StdId).ToString();
                if ((fld.StdType == CESEnum_StdType.unknown) && !loadData.ContainsKey(fld.StdId))
                {
                    loadData.Add(fld.StdId, ExecStd(CESEnum_StdType.unknown, fld.StdId).data);
                }

                data.Add(new InputFldParam
                {
                    Id = f.RtfId,
                    Name = (!string.IsNullOrEmpty(fld.Alias)) ? fld.Alias : fld.Name,
                    NotNull = fld.NotNull,
                    Mia = fld.StdMia,
                    StdType = fld.StdType,
                    StdId = fld.StdId,
                    BaseType = fld.BaseType,
                    Val = val,
                });
            }
            

            return Api(new {
                data,
                loadData,
                rtId
            });
        }

        /// <summary>
        /// 批量处理工作项
        /// </summary>
        /// <param name="dowi">批量处理工作项参数</param>
        /// <param name="isBack">正常 | 打回</param>
        /// <returns>错误码</returns>
        [HttpPost]
        public ApiResult DoWis(BatchDoWiParam dowi,bool isBack=false)
        {
            // The entered field values are sent as XML, and the items' record ids and item ids are
            // joined in the same order so they pair by position.
            string fldVals = dowi.ToXml() ;
            string rcIds= string.Join(",", dowi.Items.Select(t => t.RcId));
            string wiIds = string.Join(",", dowi.Items.Select(t => t.WiId));
            
            var repo = new ESWebCore.WebBookRepo(st);

            if (!repo.DealWis(dowi.RtId, rcIds, wiIds, fldVals, isBack))
            {
                EchoError(repo);
            }

            return Api();
        }

        /// <summary>
        /// 设置已读
        /// </summary>
        /// <param name="rtId">填报单Id</param>
        /// <param name="tId">分类节点Id</param>
        /// <param name="kw">关键字</param>
        /// <param name="grp">当前分组</param>
        /// <param name="filter">过滤条件</param>
        /// <param name="lastWi">最后工作项</param>
        /// <returns></returns>
        [HttpPost]
        public ApiResult SetRead(string rtId = "", int tId = 0, string kw = "", string grp = "", string filter = "", string lastWi = "")
        {
            if (string.IsNullOrEmpty(rtId))
            {
                Util.GetShowField(thisConn.m_oUserOption, "workings", "");
                var wiRepo = new cWorkItemRepo();
                wiRepo.Connect(st);
                wiRepo.SetRead(UserId, kw.ToKeywordFilter(), thisConn.replacerId, 0, lastWi);
            }
            else
            {
                string sFld = Util.GetShowField(thisConn.m_oUserOption, "working", "");
                var tables = GetTmpTables(rtId, tId);
                string name = tables[0].Name;
                string strWhere = null;
                var cGetData = new cGetData();
                cGetData.Connect(st);
                // The filter parameter is not passed on here; only the group and keyword
                // conditions limit which rows are marked.
                cGetData.SetRead_todo(rtId, tables, name, tId, thisConn.m_oUserOption, UserId, grp.ToGroupFilter(), strWhere, sFld, kw.ToKeywordFilter(), "", lastWi);
            }
            return Api();
        }
    }
}
