/*
 * Builds the JSON data behind mobile-form lists, print views, bound-field events and filter
 * pickers. AppendInfo calls SetAuth first to turn each row's underscore-prefixed state columns
 * into short per-row permission flags and drop the internal columns. It then blanks hidden field
 * values and batches picture, link and map-location lookups into one call each. PrtForm and
 * BindChanged work on the current form found by its kk key. The filter actions (GetStdListFilter,
 * GetInventoryFilter, GetQryInventoryFilter) give, for each requested field, its display name and
 * base type and, where the field allows it, a list of tree nodes or distinct values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Web.Http;
using System.Data;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Mvc;
using System.DirectoryServices;
using Newtonsoft.Json.Linq;
using Microsoft.VisualBasic;

using ESBasic;
using CLDBCommon;
using ESCore;

using EsWeb;
using EsWeb.Models;
using ESWeb10;
using DataTable = System.Data.DataTable;
using ClESRule;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    public partial class MbFormController : MbFormBaseController
    {
        /// <summary>
        /// 设置所有Dt的auth，状态字段，删除掉Dt中多余的字段
        /// </summary>
        private void SetAuth(DataTable dt,int uid)
        {
            // These columns are added with no type, so they are string columns and the 1/0 flags
            // set below are stored as text.
            dt.Columns.Add("rc");
            dt.Columns.Add("wi");
            dt.Columns.Add("u");
            dt.Columns.Add("d");

            dt.Columns.Add("undo");

            dt.Columns.Add("canWatchWfProc");
            dt.Columns.Add("stopproc");
            dt.Columns.Add("delproc");

            dt.Columns.Add("lock");
            dt.Columns.Add("unlock");

            for (int j = 0; j < dt.Rows.Count; j++)
            {
                var dr = dt.Rows[j];
                // The underscore columns must hold boxed int values, because unboxing a DBNull or
                // another numeric type with (int) throws.
                int copyState = (int) dr["_lockState"];
                //lockstate 0:无任何锁 1：他人赋了表锁 2：他人赋了记录锁 3：我赋了写锁 4：我赋了拷贝锁  5：我赋了表锁 6：我赋了撤销锁
                bool hasLock = (copyState == 0 || copyState == 3 || copyState == 4);
                int deleteState = (int) dr["_lockDeleteState"]; // 1:不可拷，2：不可删，3：我可删，4：他人可删
                // Any non-empty _wiId counts as a change in progress. A DBNull value gives an
                // empty string through ToString, so it counts as none.
                bool caozuoed = dr["_wiId"].ToString() != "";
                // Delete rights need a lock state of 0, 3 or 4 and a delete state of 0 or 3. For
                // example, lock 3 with delete 2 gives hasLock true but canDel false.
                bool canDel = hasLock && (deleteState == 0 || deleteState == 3);

                // rc and wi copy _rcId and _wiId because every underscore column is removed at the
                // end. AppendInfo later reads rc for map locations.
                dr["rc"] = dr["_rcId"];
                dr["wi"] = dr["_wiId"];

                // Worked case: _wiId empty, _lockState 3, _upd 1 gives u = 1. The same row with a
                // non-empty _wiId gives u = 0, so a row with a change in progress can't be edited.
                dr["u"] = (!caozuoed && hasLock && (int) dr["_upd"] != 0) ? 1 : 0;
                // Delete is allowed on two paths. A row with no change in progress needs canDel
                // and a non-zero _del. A row with a change in progress needs canDel, _First 2,
                // _del exactly 1 and the current user as last filler (_lstFiller == uid).
                dr["d"] = ((!caozuoed && canDel && (int) dr["_del"] != 0) ||
                          (caozuoed && canDel && (int) dr["_First"] == 2 && (int) dr["_del"] == 1 &&
                           (int) dr["_lstFiller"] == uid))
                    ? 1
                    : 0;

                // Undo needs only a change in progress, canDel and the current user as last
                // filler. It does not check _First or _del.
                dr["undo"] = (caozuoed && canDel && (int) dr["_lstFiller"] == uid) ? 1 : 0; // 撤销变更

                dr["canWatchWfProc"] = (caozuoed && (int) dr["_canWatchWfProc"] == 1) ? 1 : 0; // 查看变更的审批过程
                // Both process actions need the login to be a process admin. Stopping also needs
                // _procState 0, and deleting needs canDel.
                dr["stopproc"] = (caozuoed && st.loginInfo.isProcessAdmin && (int) dr["_procState"] == 0) ? 1 : 0; // 终止流程
                dr["delproc"] = (caozuoed && st.loginInfo.isProcessAdmin && canDel) ? 1 : 0; // 删除流程

                // lock requires canDel and unlock requires !canDel, so no row gets both set to 1.
                dr["lock"] = (canDel && (int) dr["_lock"] != 0) ? 1 : 0; // 锁
                dr["unlock"] = (!canDel && (int) dr["_unlock"] != 0) ? 1 : 0; // 解锁
            }

            //去掉多余的列
            var readuntil = (from DataColumn c in dt.Columns where c.ColumnName.StartsWith("_") select c.ColumnName).ToList();
            // The names are first copied into a list by ToList, because removing columns while
            // enumerating dt.Columns would throw.
            foreach (var colname in readuntil)
            {
                dt.Columns.Remove(colname);
            }
        }
        /// <summary>
        /// Adds permission flags to the row table, hides fields, and builds field metadata plus
        /// batched picture, link and location lookups. It returns them together with totalCount in
        /// one anonymous object.
        /// </summary>
        public object AppendInfo(DataTable dt, MbInventoryList inventoryList, ESRtTables tabs, int totalCount)
        {
            var ss = new HashSet<int>();
            var hiddenFlds = new List<string>();
            var attachPicFlds = new List<string>();
            var attachFileFlds = new List<string>();
            var attachFlds = new List<object>(); //fmt中含有图片、文件
            // SetAuth must run first. After it the underscore columns are gone and rc exists, and
            // both facts are relied on below.
            SetAuth(dt, st.loginInfo.userId);

            // The hidden-field ids are read from the first table only, as a comma-separated list
            // of ints. Empty parts such as the middle of "12,,15" are skipped, but any non-numeric
            // part makes int.Parse throw.
            var strHiddenFlds = tabs.FirstOrDefault().HiddenFlds;
            foreach (var f in strHiddenFlds.Split(','))
            {
                if (!string.IsNullOrEmpty(f))
                {
                    ss.Add(int.Parse(f));
                }
            }

            foreach (DataColumn col in dt.Columns)
            {
                // Only columns named F followed by digits are field columns. "F12" gives field id
                // 12, while columns like rc or u are skipped.
                if (!Regex.IsMatch(col.ColumnName, @"^F\d+$")) continue;
                var fid = int.Parse(col.ColumnName.Substring(1));
                if (ss.Contains(fid))
                {
                    hiddenFlds.Add(col.ColumnName);
                }

                // The field is looked up in the runtime tables first and in the attached fields
                // second. A column found in neither gets no metadata and is not scanned for
                // pictures or links.
                var fld = tabs.FindFld(fid); // find in rt
                if (fld == null)
                {
                    var atchFld = tabs.FindAttchFld(fid); // find in attach
                    if (atchFld != null)
                    {
                        attachFlds.Add(new { id = atchFld.Id, name = atchFld.Name, baseType = atchFld.BaseType, specialBaseType=atchFld.SpecialBaseType });
                        if (atchFld.BaseType == CESEnum_BaseType.esBaseTypePic)
                        {
                            attachPicFlds.Add(col.ColumnName);
                        }
                        if (atchFld.BaseType == CESEnum_BaseType.esBaseTypeLink)
                        {
                            attachFileFlds.Add(col.ColumnName);
                        }
                    }
                }
                else
                {
                    if (fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        attachPicFlds.Add(col.ColumnName);
                    }
                    if (fld.BaseType == CESEnum_BaseType.esBaseTypeLink)
                    {
                        attachFileFlds.Add(col.ColumnName);
                    }

                    // Runtime fields show Alias when it is set, else Name, and carry a parsed data
                    // format. Attached-field entries always use Name and have no fmt.
                    attachFlds.Add(new
                    {
                        id = fld.Id,
                        name = !string.IsNullOrEmpty(fld.Alias) ? fld.Alias : fld.Name,
                        baseType = fld.BaseType,
                        specialBaseType=(int)fld.SpecialBaseType,
                        fmt = string.IsNullOrEmpty(fld.DataFormat) ? null : DataFmtParam.FromXmlString(fld.DataFormat, false)
                    });
                }
            }
            // strHiddenFlds已经确定了相关字段，以及其附表字段。以下仅仅得到实际这部分数据，并且准备好 工作项。
            var rcs = new List<string>();
            var fileRcs = new List<string>();
            var locPks = new List<string>();
            bool showLocation = false;
            // Locations are gathered only for a map view with a positive location field id.
            if (inventoryList.ShowType == Enum_MbInventoryShowType.Map && inventoryList.LocFldId > 0)
            {
                showLocation = true;
            }
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                var r = dt.Rows[i];
                // Hidden values are cleared before the picture and link scans in the same row
                // pass. A hidden picture column then reads as DBNull, gives an empty string, and
                // is left out of the lookup.
                foreach (var hiddenFldName in hiddenFlds)
                {
                    r[hiddenFldName] = DBNull.Value;
                }
                foreach (var f in attachPicFlds)
                {
                    if (!string.IsNullOrEmpty(r[f].ToString()))
                    {
                        rcs.Add(r[f].ToString());
                    }
                }
                foreach (var f in attachFileFlds)
                {
                    if (!string.IsNullOrEmpty(r[f].ToString()))
                    {
                        fileRcs.Add(r[f].ToString());
                    }
                }
                if (showLocation)
                {
                    // rc holds the record id copied from _rcId by SetAuth. One id is added per
                    // row, and the ids are joined with commas for a single location query.
                    locPks.Add(r["rc"].ToString());
                }

            } // end of for each row
            object pic = null;
            if (rcs.Count > 0)
            {
                pic = this.GetPicFldPath(rcs);
            }
            object links = null;
            if (fileRcs.Count > 0)
            {
                var flds = CacheHelper.GetLinks(this.st, fileRcs);
                // links is a deferred LINQ query, so it runs when the result is enumerated. Each
                // key gets a one-element data list in which dispKey and desc both take the value
                // stored for that key.
                links = from key in flds.Keys
                        select new
                        {
                            key = key,
                            data = from d in new[] { key }
                                   select new
                                   {
                                       dispKey = flds[d],
                                       rc = d,
                                       desc = flds[d]
                                   }
                        };
            }

            object locations = null;
            if (showLocation)
            {
                var repo = new ESLocationRepo();
                repo.Connect(this.st);
                var locs = repo.GetLocations(string.Join(",", locPks), inventoryList.LocFldId);
                // Locations are reshaped into a key-to-{lat, lng} dictionary for the client map.
                locations = locs.ToDictionary(p => p.Key, p => new { lat = p.Value.Latitude, lng = p.Value.Longitude });
            }
                
            // pic, links and locations stay null when no row supplied a value for them.
            return new
            {
                dt = dt,
                flds = attachFlds,
                pic = pic,
                links = links,
                locations = locations,
                totalCount = totalCount
            };

        }

        /// <summary>
        /// mbform的表单打印函数入口
        /// </summary>
        /// <param name="prt">是否用打印场景</param>
        [Visitor]
        public ApiResult PrtForm(string kk, bool prt = true)
        {
            // The current form is found by kk in the HTTP context and session. Its scenario is the
            // default for both print and non-print calls.
            var curFm = MbFormHelper._GetCurrentFm(kk, this.HttpContext, this.Session);
            var sce = curFm.MbScenarioObj;
            
            if (prt)
            {
                // 选择打印的场景
                var mbScRepo = new MbScenarioRepository(this.st);
                // For printing, the PrintStyle scenario linked to the current one is used. When
                // none exists, it falls back to the form's own scenario.
                sce = mbScRepo.GetOne(sce.LinkId, Enum_ScenarioType.PrintStyle, 0);
                if (sce == null)
                {
                    sce = curFm.MbScenarioObj;
                }
            }

            var fi = curFm.MbFuncInfo;
            
            // RtTable
            var rtRepo = new ESRtTableRepo();
            rtRepo.Connect(this.st);
            // The runtime tables are loaded into the local store named by this session's local db
            // key. Both ranges and rttOutput are built from them.
            var rtTs = rtRepo.GetAll_Local(curFm.MbFormProp.RtId, DBHelper.CreateDba2Local(Util.localDbKey(this.st)));


            // ranges
            var output = new List<object>();
            int showType = 0;
            var condTriggers = new List<Trigger>();
            var repo_chart = new MbChartRepository(this.st);
            var rangeRepo = new MbRangeRepository(this.st);
            // Ranges are read for the chosen scenario, so a print style can lay out different
            // ranges than the screen scenario.
            var ranges = rangeRepo.GetAll(sce.ScenarioId);

            // output always holds exactly one entry. tabPageKey is "_prt" for a PrintStyle
            // scenario, otherwise the scenario's TId as text.
            output.Add(new { ranges = InitRanges(ranges, rtTs, curFm, condTriggers, repo_chart), tabPageKey = (sce.ScenarioType == Enum_ScenarioType.PrintStyle) ? "_prt" : sce.TId.ToString(), showType = sce.ShowType, fmkey = curFm.MbFormProp.kk });
            showType = (int)sce.ShowType;

            return this.Api(new
            {
                fId = fi.LinkId,
                fName = fi.FuncName,
                showType = showType,
                output = output,
                linkName = fi.LinkName,
                rttOutput = this.GetRtts(rtTs),
                stsXml = curFm.GetStsXmlToJson()
            });
        }

        /// <summary>
        /// 遇到事件触发CTL时（选项卡点击，`轨迹跳转等），向后台发送的表单信息。
        /// 注意此时仅仅只发送表单信息，不发送所有的Rt
        /// </summary>
        [Visitor]
        public ApiResult BindChanged(string kk, int rtfId, int rowIndex, double lat=0, double lng=0, string v="")
        {
            var curFm = MbFormHelper._GetCurrentFm(kk, this.HttpContext, this.Session);

            // RttIdOf gives 0 when rtfId maps to no runtime table. The call then returns code -1
            // with the form's error text and changes nothing.
            var rtId=curFm.RttIdOf(rtfId);
            if (rtId == 0)
            {
                return this.Api(-1, curFm.ErrInfo.ToString());
            }
            
            // 从Request.Form中取出相应，保存到curFm中
            MbFormHelper._SetFldValueWithFormValue(Request.Form,curFm,rtId, rowIndex, 0);

            // The posted values for this row are written into curFm first, so BindChanged sees the
            // values currently on the client, not the last saved ones.
            var ret = curFm.BindChanged(rtfId, rowIndex,lat,lng,v);

            return this.Api(ret);  
        }

        #region  图表选择器

        /// <summary>
        /// 获取字典表或用户自定义下拉表的定义(
        /// </summary>
        [Visitor]
        public ApiResult GetStdListFilter(int stdId, List<FilterFld> filterFlds)
        {
            // For each requested field of standard list stdId, three shapes are possible. A
            // tree-backed field gets its tree. A non-string field that doesn't return text gets
            // name and type only. Any other field gets its distinct values.
            var df = new ESStdListRepo();
            df.Connect(this.st);
            var slist = df.GetOne(stdId);
            if (slist == null)
            {
                return this.Api();
            }
            var data = new List<object>();
            var flds = slist.GetStdFlds().ToArray();

            foreach (var fld in filterFlds)
            {
                // FldId arrives as a string and must parse as an int, otherwise int.Parse throws.
                // Ids not found in the list are skipped without an entry.
                int fId = int.Parse(fld.FldId);
                var sf = flds.FirstOrDefault(p => p.FldId == fId);
                if (sf == null)
                {
                    continue;
                }

                var dispName = !string.IsNullOrEmpty(sf.DispName) ? sf.DispName : sf.FldName;
                if (!fld.UseText)
                {
                    // 树形下拉
                    if (sf.TreeId != 0)
                    {
                        // The tree is first written into the local database, and its nodes are
                        // then read back from there as vals.
                        var repo_tree = new ESStdTreeRepo();
                        repo_tree.Connect(this.st);
                        var tree = repo_tree.GetOne(sf.TreeId);
                        if (tree == null)
                        {
                            this.EchoError(repo_tree);
                        }
                        int lastLayer = 0;
                        if (!repo_tree.CreateLocalData(this.thisConn.localDBKey, tree, ref lastLayer, "", "", this.thisConn.localDba))
                        {
                            this.EchoError(repo_tree);
                        }
                        data.Add(new
                        {
                            fldId = sf.FldId,
                            baseType = sf.BaseType,
                            name = dispName,
                            vals = Util.CreateTreeFromLocal(this.thisConn.localDba, tree.Id)
                        });
                        continue;
                    }//if (sf.TreeId != 0)

                    // 代码下拉
                    if (sf.BaseType != (int)CESEnum_BaseType.esBaseTypeString)
                    {
                        // A non-string field that doesn't return text is sent without values, and
                        // the client builds the picker from baseType alone.
                        if (!sf.IsReturnText)
                        {
                            // 枚举字段
                            data.Add(new
                            {
                                fldId = sf.FldId,
                                baseType = sf.BaseType,
                                name = dispName
                            });
                            continue;
                        }
                    } 
                }

                // The distinct-value query runs for fields compared as text (UseText), string
                // fields and text-returning fields.
                if (fld.UseText || sf.BaseType == (int)CESEnum_BaseType.esBaseTypeString || sf.IsReturnText)
                {
                    IESRecordset rcd = null;
                    var ru = new cRuleAgent();
                    ru.Connect(this.st);
                    // slist is changed in place on each pass. Clearing and re-adding leaves sf as
                    // its only list field, so column 0 of the result is that field. Distinct
                    // removes repeats, and UseIsNull keeps a null entry.
                    slist.ClearListFld();
                    slist.AddListFld(sf);
                    slist.GrpType = CESEnum_ListGrpType.GrpOther;
                    slist.Distinct = true;
                    slist.Ds.UseIsNull = true;
                    var spec = slist.GetSql(this.st);
                    rcd = ru.ApplySimple(spec, 0, 1, "", "", "", "", null, true);
                    if (rcd == null)
                    {
                        this.EchoError(ru);
                    }

                    var vals = new List<string>();
                    while (!rcd.eof)
                    {
                        vals.Add(rcd.get_fields(0).ToString());
                        rcd.MoveNext();
                    }
                    rcd.Dispose();

                    data.Add(new
                    {
                        fldId = sf.FldId,
                        baseType = sf.BaseType,
                        name = dispName,
                        vals = vals
                    });
                }

            }

            return this.Api(data);
        }

        /// <summary>
        /// 得到字典表、列表的详细定义，客户端据此生成筛选器界面
        /// </summary>
        public ApiResult GetStdListDef(int stdId)
        {
            // Returns the list's id, name and one parsed definition per list field, in the list's
            // own field order. An unknown stdId gives an empty result.
            var df = new ESStdListRepo();
            df.Connect(this.st);
            var slist = df.GetOne(stdId);
            if (slist == null)
            {
                return this.Api();
            }

            var r = new
            {
                stdId = slist.Id,
                stdName = slist.Name,
                flds = new List<StdListFldParam>()
            };
            for (var i = 0; i < slist.CountListFld; i++)
            {
                r.flds.Add(StdListFldParam.Parse(slist.ListFld(i)));
            }


            return this.Api(r);
        }

        /// <summary>
        /// Gets one page of a popup list view for the standard list, using paging, search text,
        /// tree name and filters. Layout, formats, links and field info are merged into the list
        /// data. When the layout names an icon field, the result also gets a fmtOfRc map built from
        /// that column's non-empty values.
        /// </summary>
        public ApiResult ViewPopList(int stdId, bool first=false, int page=1, string search = "", string treeName = "", List<MbListFilter> filters=null)
        {
            var funcBook = new EsFuncBook(this.thisConn, this.HttpContext);
            var iconFls = new List<string>();

            var dataView = funcBook.GetPopListDataView(stdId, page, search, treeName, first, filters);

            var pl = new MbPopList();
            object data = pl.GetListData(dataView);
            var mixing = new
            {
                layout = dataView.layout,
                fmts = dataView.fmts,
                links = dataView.links,
                flds = dataView.flds
            };
            data = Util.Mixin(data, mixing);
            
            if (dataView.layout != null && dataView.layout.IconFld != 0 && iconFls != null)
            {
                // The icon column index comes from the view's field-id list, so IconFld must be
                // among dataView.fIds for row.v to be indexed correctly.
                var iconColIndex = dataView.fIds.IndexOf(dataView.layout.IconFld);
                foreach (DataListToMb.DataItemOfList row in dataView.items)
                {
                    if (!string.IsNullOrEmpty(row.v[iconColIndex].ToString()))
                    {
                        iconFls.Add(row.v[iconColIndex].ToString());
                    }
                }
            }
            if (iconFls.Count > 0)
            {
                var getFmt = this.GetPicFldPath(iconFls);
                data = Util.Mixin(data, new { fmtOfRc = getFmt });
            }
            
            return this.Api(data);
        }

        /// <summary>
        /// 获取库存列表的筛选器控件定义
        /// </summary>
        [Visitor]
        public ApiResult GetInventoryFilter(string rtId, List<FilterFld> filterFlds,bool dgn=false,bool isQry=false)
        {
            // The same per-field shapes as GetStdListFilter, but fields come from the runtime
            // tables and a field's standard type picks its value source. With dgn set, only id,
            // base type and name are returned, with no values.
            var tabs = this.GetTmpTables(rtId);

            var data = new List<object>();
            foreach (var fld in filterFlds)
            {
                int fId = int.Parse(fld.FldId);
                var rf = tabs.FindFld(fId);
                if (rf == null)
                {
                    continue;
                }
                var dispName = !string.IsNullOrEmpty(rf.Alias) ? rf.Alias : rf.Name;
                if (dgn)
                {
                    data.Add(new
                    {
                        fldId = rf.Id,
                        baseType = rf.BaseType,
                        name = dispName
                    });
                    continue;
                }
                if (!fld.UseText)
                {
                    // Tree-typed fields load the tree named by StdId into the local database and
                    // return its nodes.
                    if (rf.StdType == CESEnum_StdType.stdTree)
                    {
                        var repo_tree = new ESStdTreeRepo();
                        repo_tree.Connect(this.st);
                        var tree = repo_tree.GetOne(rf.StdId);
                        if (tree == null)
                        {
                            this.EchoError(repo_tree);
                        }
                        int lastLayer = 0;
                        if (!repo_tree.CreateLocalData(this.thisConn.localDBKey, tree, ref lastLayer, "", "", this.thisConn.localDba))
                        {
                            this.EchoError(repo_tree);
                        }
                        data.Add(new
                        {
                            fldId = rf.Id,
                            baseType = rf.BaseType,
                            name = dispName,
                            vals = Util.CreateTreeFromLocal(this.thisConn.localDba, tree.Id)
                        });
                        continue;
                    }
                    // Dropdown-typed fields run the dropdown and collect the first column of every
                    // returned row.
                    if (rf.StdType == CESEnum_StdType.stdDropdown)
                    {
                        var repo_dd = new ESStdDropdownRepo();
                        repo_dd.Connect(this.st);
                        var dd = repo_dd.GetOne(rf.StdId);
                        if (dd == null)
                        {
                            this.EchoError(repo_dd);
                        }
                        var rcd = repo_dd.Execute(dd);
                        if (rcd == null)
                        {
                            this.EchoError(repo_dd);
                        }
                        var vals = new List<string>();
                        while (!rcd.eof)
                        {
                            vals.Add(rcd.get_fields(0).ToString());
                            rcd.MoveNext();
                        }
                        rcd.Dispose();
                        data.Add(new
                        {
                            fldId=rf.Id,
                            baseType=rf.BaseType,
                            name=dispName,
                            vals=vals
                        });

                        continue;
                    }

                    if (rf.StdType == CESEnum_StdType.stdList)
                    {
                        // The first ListFill entry is wrapped in commas so that "->12," matches
                        // only field 12. For example ",3->12,5->14," contains "->12," but not
                        // "->1,". Without a mapping the field falls through to the base-type
                        // checks below.
                        var strloword=(","+((List<ESRtFldStd>)rf.FldStdList)[0].ListFill+",");
                        if (strloword.Contains("->" + fId + ","))
                        {
                            var repo_list = new ESStdListRepo();
                            repo_list.Connect(this.st);
                            var slist = repo_list.GetOne(rf.StdId);
                            if (slist == null)
                            {
                                this.EchoError(repo_list);
                            }
                            int rgconn = 0;
                            CLDBCommon.IESRecordset rcd = repo_list.Execute(slist, ref rgconn, 0, 1);
                            if (rcd == null)
                            {
                                this.EchoError(repo_list);
                            }
                            // With ListFill "3->12,5->14" and fId 12, the regex captures 3, so
                            // tFldId is the list field that feeds field 12.
                            var mat = Regex.Match(((List<ESRtFldStd>)rf.FldStdList)[0].ListFill, @"(?<fid>\d+)-\>" + fId);
                            int tFldId = int.Parse(mat.Result("${fid}"));
                            // The values are read by that list field's display name, or by its
                            // field name when no display name is set, so the recordset columns
                            // must carry that name.
                            var colbytType = slist.Flds.Where(p => p.FldId == tFldId).Select(p => (!string.IsNullOrEmpty(p.DispName) ? p.DispName : p.FldName)).FirstOrDefault();
                            var vals = new List<string>();
                            while (!rcd.eof)
                            {
                                vals.Add(rcd.get_fields(colbytType).ToString());
                                rcd.MoveNext();
                            }
                            rcd.Dispose();
                            data.Add(new
                            {
                                fldId = rf.Id,
                                baseType = rf.BaseType,
                                name = dispName,
                                vals = vals
                            });
                            continue;
                        }
                    }

                    // A non-string field with no tree, dropdown or list mapping is sent without
                    // values.
                    if (rf.BaseType != CESEnum_BaseType.esBaseTypeString)
                    {
                        data.Add(new
                        {
                            fldId = rf.Id,
                            baseType = rf.BaseType,
                            name = dispName
                        });
                        continue;
                    }

                }
                // Text-compared and string fields get the distinct values of DtName.Name,
                // including a null entry.
                if (fld.UseText || rf.BaseType==CESEnum_BaseType.esBaseTypeString)
                {
                    var ru = new cRuleQry();
                    ru.Dts = rf.DtName;
                    ru.IsDistinct = true;
                    ru.UseIsNull = true;
                    ESRuleQry_FillItem item=new ESRuleQry_FillItem();
                    item.BaseType = rf.BaseType;
                    item.FldName = rf.Name;
                    item.Expr=rf.DtName+ "."+rf.Name;
                    ru.FillManner.Add(item);
                    
                    var spec = ru.GetSpec_(this.st);
                    var ra = new cRuleAgent();
                    ra.Connect(this.st);
                    var rcd = ra.ApplySimple(spec, 0, 1, "", "", "", "", null, true);
                    if (rcd == null)
                    {
                        this.EchoError(ra);
                    }

                    var vals = new List<string>();
                    while (!rcd.eof)
                    {
                        vals.Add(rcd.get_fields(0).ToString());
                        rcd.MoveNext();
                    }
                    rcd.Dispose();
                    data.Add(new
                    {
                        fldId = rf.Id,
                        baseType = rf.BaseType,
                        name = dispName,
                        vals = vals
                    });

                }

            }// foreach (var fld in filterFlds)
            return this.Api(data);
        }

        /// <summary>
        /// 获取查询列表的筛选器控件定义
        /// </summary>
        [Visitor]
        public ApiResult GetQryInventoryFilter(int id, List<FilterFld> filterFlds, bool dgn = false)
        {
            // Works like GetInventoryFilter, but the fields and their table come from the stored
            // query with this id.
            var df = new ESQryRepo();
            df.Connect(this.st);
            var q = df.GetOne(id);

            var data = new List<object>();
            foreach (var fld in filterFlds)
            {
                var f = q.Flds.ItemById(int.Parse(fld.FldId));
                if (f == null)
                {
                    continue;
                }
                var dispName = !string.IsNullOrEmpty(f.Alias) ? f.Alias : f.FldName;
                if (dgn)
                {
                    data.Add(new
                    {
                        fldId =  f.FldId,
                        baseType=f.BaseType,
                        name = dispName
                    });
                    continue;
                }

                // Only string and NText fields, or fields compared as text, get a value list. All
                // other types return name and type only.
                if (f.BaseType != CESEnum_BaseType.esBaseTypeString && !fld.UseText && f.BaseType != CESEnum_BaseType.esBaseTypeNText)
                {
                    data.Add(new
                    {
                         fldId =  f.FldId,
                        baseType=f.BaseType,
                        name = dispName
                    });
                    continue;
                }

                var rule = new cRuleQry();
                rule.Dts = q.Ds.DtName;
                rule.IsDistinct = true;
                rule.UseIsNull = true;
                //自动生成SQL的填充值
                ESRuleQry_FillItem item = new ESRuleQry_FillItem();
                item.BaseType = f.BaseType;
                item.FldName = f.FldName;
                //自动生成SQL的use表的名
                item.Expr =q.Ds.DtName+ "." + f.FldName;
                rule.FillManner.Add(item);

                // The query's own data-set filter is applied, so the offered values come only from
                // rows that pass that filter.
                if (!string.IsNullOrEmpty(q.Ds.DtFilter))
                {
                    rule.FilterCond = q.Ds.DtFilter;
                }

                var spec = rule.GetSpec_(this.st);
                var ra = new cRuleAgent();
                ra.Connect(this.st);
                var rcd=ra.ApplySimple(spec, 0, 1, "", "", "", "", null, true);

                var vals = new List<string>();
                while (!rcd.eof)
                {
                    vals.Add(rcd.get_fields(0).ToString());
                    rcd.MoveNext();
                }
                rcd.Dispose();
                data.Add(new
                {
                    fldId =  f.FldId,
                    baseType=f.BaseType,
                    name = dispName,
                    vals = vals
                });

            }// foreach (var fld in filterFlds)
            return this.Api(data);
        }

        #endregion
    }
}
