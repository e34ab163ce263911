/*
 * Serves the designer screens for standard dropdowns, form controls, lists and trees, and
 * describes data tables for them. Each public action opens a fresh repository, connects it with
 * st, and either loads the item by id or starts a blank one when id is 0. It then returns the
 * item's settings plus the class tree and, for table-backed items, the table definition from
 * _GetDtDef. Save actions copy request values onto the loaded object, run CheckUnique, then Add or
 * Update. FillStdList builds an unsaved list so the SQL and execute actions can preview a design
 * without persisting it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Data;
using System.Web;
using System.Web.Mvc;
using CLDBCommon;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using EsWeb.Models;

namespace EsWeb.Controllers
{
    public partial class ComponentController : ModuleController
    {
        #region DSet

        /// <summary>
        /// When ids is non-null it wins and names is ignored; when both are null an empty result is
        /// returned. The Select calls are deferred, so each _GetDtDef lookup runs only when the
        /// returned sequence is enumerated.
        /// </summary>
        public ApiResult GetDtsDef(List<int> ids, List<string> names, bool withRts = false)
        {
            IEnumerable<object> tbls;
            if(ids != null)
            {
                tbls = ids.Select(tblId =>
                {
                    var tblDef = _GetDtDef(id: tblId, withRts: withRts);
                    return tblDef;
                });
                return Api(tbls);
            }
            else if(names != null)
            {
                tbls = names.Select(tblName =>
                {
                    var tblDef = _GetDtDef(name: tblName, withRts: withRts);
                    return tblDef;
                });
                return Api(tbls);
            }
            return Api();
        }

        /// <summary>
        /// An id of 0 switches the lookup to name, so callers pass exactly one of the two. Each
        /// call opens its own ESDBTableRepo connection, so a list of n ids makes n connections.
        /// </summary>
        private object _GetDtDef(int id = 0, string name = "", bool withRts = false)
        {
            var repo = new ESDBTableRepo();
            repo.Connect(st);

            // The second argument true is passed on both branches; withRts is forwarded so only
            // callers that ask (GetStdTree) get runtime ids.
            var tbl = id == 0 ? repo.GetOne(name, true, withRts) : repo.GetOne(id, true, withRts);
            if (tbl == null)
                EchoError(repo);

            // RtIds drops empty entries and duplicates. For example, MapByRtIds "3,,5,3" splits to
            // 3, 5, 3, and Distinct keeps the first occurrences, giving "3,5".
            return new
            {
                Name = tbl.Name,
                TableId = tbl.Id,
                RtIds = string.Join(",", tbl.MapByRtIds.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Distinct()),   // 保证rt id的顺序
                Fields = tbl.Fields.Select(fld =>
                    new
                    {
                        FieldId = fld.Id,
                        FieldName = fld.Name,
                        FieldBaseType = fld.BaseType,
                        FieldDispType = fld.DispType,
                        FieldDispInMobile = fld.DispInMobile,
                        FieldIsRef = fld.IsRef && fld.RefTableId != 0,
                        RtId = fld.RtId
                    })
            };
        }

        #endregion DSet

        #region Tree

        /// <summary>
        /// Returns trees restricted to the current UserId as designer. GetStdList calls it with
        /// classId 0 and withDetail true so it can read each tree's field settings.
        /// </summary>
        private ESStdTrees GetTreeList(int classId = 0, bool withDetail = false)
        {
            var repo = new ESStdTreeRepo();
            repo.Connect(st);

            var filter = new CESType_FilterDropdown();
            filter.ClassId = classId;
            // 先只显示自己设计的，当需要时增加参数查询其他人设计的
            filter.DesignerId = UserId;
            filter.NotMultiFlds = false; //多属性树

            var trees = repo.GetAll(filter, withDetail);
            if(trees == null)
                EchoError(repo);

            return trees;
        }

        #endregion Tree

        #region Dropdown

        /// <summary>
        /// With id 0 a new unsaved ESStdDropdown backs a blank editor. otherCanUpd is reported true
        /// for it regardless of its OtherCanDesign value.
        /// </summary>
        public ApiResult GetStdDropdown(int id = 0)
        {
            var classes = GetClassTree(CESEnum_StdType.stdDropdown).Children;

            var repo = new ESStdDropdownRepo();
            repo.Connect(st);

            // Missing ids are reported through EchoError(repo) before the fields are read.
            var dp = id == 0 ? new ESStdDropdown() : repo.GetOne(id);
            if(dp == null)
                EchoError(repo);

            // Only a DsType of 1 (table source) triggers the table definition lookup; any other
            // type sends ds as null.
            object ds = dp.Ds.DsType == 1 ? _GetDtDef(id: dp.Ds.DtId) : null;
            // The nested DsParam carries only DsType, UseIsNull, DtName, DtId and DtFilter, not
            // DtFilterSpec or IsDistinct, even though the save action accepts those.
            return Api(new {
                f = new
                {
                    id = dp.Id,
                    name = dp.Name,
                    parent = dp.ClassId,
                    valSets = dp.ValSet,
                    orderFldId = dp.OrderFldId,
                    orderFldName = dp.OrderFldName,
                    vFldId = dp.VFldId,
                    vFldName = dp.VFldName,
                    orderType = dp.OrderType,
                    builtIn = dp.BuiltIn,
                    otherCanUpd = dp.Id == 0 ? true : dp.OtherCanDesign,
                    ds = new DsParam()
                    {
                        DsType = dp.Ds.DsType,
                        UseIsNull = dp.Ds.UseIsNull,
                        DtName = dp.Ds.DtName,
                        DtId = dp.Ds.DtId,
                        DtFilter = dp.Ds.DtFilter
                    }
                },
                classes = classes,
                ds = ds
            });
        }

        /// <summary>
        /// The same entry point both creates (id 0) and updates an existing dropdown. Which
        /// settings are written depends on ds.DsType.
        /// </summary>
        public ApiResult SaveStdDropdown(int id, string name, int parent, int vFldId, string vFldName, int orderFldId, string orderFldName, int orderType, bool otherCanUpd, List<ValSetParam> valSet, DsParam ds)
        {
            var repo = new ESStdDropdownRepo();
            repo.Connect(st);

            var dp = id == 0 ? new ESStdDropdown() : repo.GetOne(id);
            if(dp == null)
                EchoError(repo);

            dp.Name = Util.ClearCrLf(name);
            dp.ClassId = parent;
            dp.OtherCanDesign = otherCanUpd;
            // ValSet is always emptied first, so a dropdown switched to a table source is saved
            // with no fixed values.
            dp.ValSet.Clear();

            dp.Ds.DsType = ds.DsType;
            // DsType 0 means a fixed value list: each ValSetParam Value becomes the item Key and
            // DispStr becomes Val. In this branch the value, order and table fields keep their
            // stored values.
            if (dp.Ds.DsType == 0)
                dp.ValSet.AddRange(valSet.Select(v => new CESType_StdValItem { Key = v.Value, Val = v.DispStr }));
            else
            {
                // Table-sourced dropdowns take the value field, ordering and every data-source
                // setting from the request. orderType is cast straight to CESEnum_OrdType.
                dp.VFldId = vFldId;
                dp.VFldName = vFldName;
                dp.OrderFldId = orderFldId;
                dp.OrderFldName = orderFldName;
                dp.OrderType = (CESEnum_OrdType)orderType;
                dp.Ds.DsType = ds.DsType;
                dp.Ds.DtFilter = ds.DtFilter;
                dp.Ds.DtId = ds.DtId;
                dp.Ds.DtName = ds.DtName;
                dp.Ds.DtFilterSpec = ds.DtFilterSpec;
                dp.Ds.IsDistinct = ds.IsDistinct;
                dp.Ds.UseIsNull = ds.UseIsNull;
            }
            var newName = "";
            // CheckUnique can fill newName, which is then passed to EchoError with code -1 when
            // the check fails.
            if (!repo.CheckUnique(dp, ref newName))
                EchoError(-1, newName);

            // dp.Id rather than the id argument picks Add or Update. Both take dp by ref, so the
            // repository can hand back a different object.
            if (dp.Id == 0)
            {
                if (!repo.Add(ref dp))
                    EchoError(repo);
            }
            else
            {
                if (!repo.Update(ref dp))
                    EchoError(repo);
            }
            return Api();
        }

        #endregion Dropdown

        #region Form

        /// <summary>
        /// Mirrors GetStdDropdown and also returns the control type, the per-row maximum and the
        /// split character. No builtIn flag is sent here.
        /// </summary>
        public ApiResult GetStdFormControl(int id = 0)
        {
            var classes = GetClassTree(CESEnum_StdType.stdFormControl).Children;

            var repo = new ESStdFormControlRepo();
            repo.Connect(st);

            var dp = id == 0 ? new ESStdFormControl() : repo.GetOne(id);
            if(dp == null)
                EchoError(repo);

            // The table definition is fetched only for a DsType of 1.
            object ds = dp.Ds.DsType == 1 ? _GetDtDef(id: dp.Ds.DtId) : null;

            return Api(new
            {
                f = new
                {
                    id = dp.Id,
                    name = dp.Name,
                    parent = dp.ClassId,
                    valSets = dp.ValSet,
                    orderFldId = dp.OrderFldId,
                    orderFldName = dp.OrderFldName,
                    vFldId = dp.VFldId,
                    vFldName = dp.VFldName,
                    orderType = dp.OrderType,
                    otherCanUpd = dp.Id == 0 ? true : dp.OtherCanDesign,
                    controlType = dp.ControlType,
                    maxOfRow = dp.MaxOfRow,
                    splitChar = dp.SplitChar,
                    ds = new DsParam()
                    {
                        DsType = dp.Ds.DsType,
                        UseIsNull = dp.Ds.UseIsNull,
                        DtName = dp.Ds.DtName,
                        DtId = dp.Ds.DtId,
                        DtFilter = dp.Ds.DtFilter
                    }
                },
                classes = classes,
                ds = ds
            });
        }

        /// <summary>
        /// The ordering parameters are optional. A table-sourced save that omits them resets
        /// OrderFldId to 0, OrderFldName to empty and OrderType to the enum value 0. splitChar
        /// defaults to a comma.
        /// </summary>
        public ApiResult SaveStdFormControl(int id, string name, int parent, int vFldId, string vFldName, bool otherCanUpd,
            int controlType, int maxOfRow, List<ValSetParam> valSet, DsParam ds, int orderFldId = 0, string orderFldName = "", int orderType = 0, string splitChar = ",")
        {
            var repo = new ESStdFormControlRepo();
            repo.Connect(st);

            var dp = id == 0 ? new ESStdFormControl() : repo.GetOne(id);
            if(dp == null)
                EchoError(repo);

            dp.Name = Util.ClearCrLf(name);
            dp.ClassId = parent;
            dp.OtherCanDesign = otherCanUpd;
            // controlType is cast directly to CESEnum_StdFormControlType without a range check.
            // These display settings are written for both source types.
            dp.ControlType = (CESEnum_StdFormControlType)controlType;
            dp.MaxOfRow = maxOfRow;
            dp.SplitChar = splitChar;
            dp.ValSet.Clear();

            dp.Ds.DsType = ds.DsType;
            // The value-list and table branches follow the same rules as SaveStdDropdown.
            if (dp.Ds.DsType == 0)
                dp.ValSet.AddRange(valSet.Select(v => new CESType_StdValItem { Key = v.Value, Val = v.DispStr }));
            else
            {
                dp.VFldId = vFldId;
                dp.VFldName = vFldName;
                dp.OrderFldId = orderFldId;
                dp.OrderFldName = orderFldName;
                dp.OrderType = (CESEnum_OrdType)orderType;
                dp.Ds.DsType = ds.DsType;
                dp.Ds.DtFilter = ds.DtFilter;
                dp.Ds.DtId = ds.DtId;
                dp.Ds.DtName = ds.DtName;
                dp.Ds.DtFilterSpec = ds.DtFilterSpec;
                dp.Ds.IsDistinct = ds.IsDistinct;
                dp.Ds.UseIsNull = ds.UseIsNull;
            }
            var newName = "";
            // Uniqueness is checked before any write. A failure reports newName with code -1.
            if (!repo.CheckUnique(dp, ref newName))
                EchoError(-1, newName);

            if (dp.Id == 0)
            {
                if (!repo.Add(ref dp))
                    EchoError(repo);
            }
            else
            {
                if (!repo.Update(ref dp))
                    EchoError(repo);
            }
            return Api();
        }

        #endregion Form

        #region List

        /// <summary>
        /// Builds an ESStdList in memory without saving it. An id of 0 yields a new list, and a
        /// nonzero id loads the stored one so unchanged properties such as Name survive.
        /// </summary>
        private ESStdList FillStdList(int id, DsParam ds, bool otherCanUpd, bool showByFilter, bool distinct, bool byPage, CESEnum_ListGrpType grpType, List<StdListFldParam> flds, bool repeatSel, int pageSize, int qryType = 0, bool thumbShowInGrid = false, bool mouseEnterShowPic = false)
        {
            var repo = new ESStdListRepo();
            repo.Connect(st);

            var lst = id != 0 ? repo.GetOne(id) : new ESStdList();
            if(lst == null)
                EchoError(repo);

            lst.Ds.DtId = ds.DtId;
            lst.Ds.DtName = ds.DtName;
            // Lists are always table-sourced, so DsType is forced to 1 whatever ds contains.
            lst.Ds.DsType = 1;
            lst.Ds.DtFilter = ds.DtFilter;
            lst.Ds.UseIsNull = ds.UseIsNull;
            lst.OtherCanDesign = otherCanUpd;
            lst.Distinct = distinct;
            lst.ShowByFilter = showByFilter;
            // NoPage is the inverse of byPage. For example, byPage false stores NoPage true, which
            // ExecStdList turns into a page size of 0.
            lst.NoPage = !byPage;
            lst.GrpType = grpType;
            lst.RepeatSel = repeatSel;
            lst.PageSize = pageSize;
            lst.QryType = (CESEnum_StdListQryType)qryType;
            lst.ThumbShowInGrid = thumbShowInGrid;
            lst.MouseEnterShowPic = mouseEnterShowPic;

            // Existing columns are dropped and rebuilt in the order the request lists them.
            lst.ClearListFld();
            foreach (var fld in flds)
            {
                var f = new CESType_ListFld
                {
                    FldId = fld.FldId,
                    FldName = fld.FldName,
                    OrdType = fld.OrdType,
                    Hidden = fld.Hidden,
                    IsReturnText = fld.IsReturnText,
                    DispName = fld.DispName,
                    DispTotal = fld.DispTotal
                };
                // HasGrp is read after GrpType was set above. Grouped lists keep each field's
                // IsGrp flag and drop any tree binding.
                if (lst.HasGrp)
                    f.IsGrp = fld.IsGrp;
                else if (lst.GrpType == CESEnum_ListGrpType.GrpNone && fld.TreeId != 0)
                {
                    f.TreeId = fld.TreeId;
                    f.TreeFldId = fld.TreeFldId;
                    f.TreeName = fld.TreeName;
                }

                lst.AddListFld(f);
            }

            return lst;
        }

        /// <summary>
        /// Previews the SQL for an unsaved design. id 0 in FillStdList keeps the stored lists
        /// untouched, and qryType and the picture options take their defaults.
        /// </summary>
        public ApiResult GetStdListSql(DsParam ds, bool otherCanUpd, bool showByFilter, bool distinct, bool byPage, CESEnum_ListGrpType grpType, List<StdListFldParam> flds, bool repeatSel, int pageSize)
        {
            ESStdList lst = FillStdList(0, ds, otherCanUpd, showByFilter, distinct, byPage, grpType, flds, repeatSel, pageSize);
            string s = lst.GetSql(st);

            XmlDocument xml = new XmlDocument();
            // A null XmlResolver stops LoadXml from fetching external DTDs or entities referenced
            // by the generated text.
            xml.XmlResolver = null;
            xml.LoadXml(s);
            // GetSql returns XML, and the statement is read from the sql attribute of its root
            // element.
            s = xml.DocumentElement.Attributes["sql"].Value;

            return Api(new { sql = s });
        }

        /// <summary>
        /// Runs an unsaved design and returns the first page of results as a data page.
        /// </summary>
        public ApiResult ExecStdList(DsParam ds, bool otherCanUpd, bool showByFilter, bool distinct, bool byPage, CESEnum_ListGrpType grpType, List<StdListFldParam> flds, bool repeatSel, int pageSize)
        {
            ESStdList lst = FillStdList(0, ds, otherCanUpd, showByFilter, distinct, byPage, grpType, flds, repeatSel, pageSize);

            ESStdListRepo repo = new ESStdListRepo();
            repo.Connect(st);

            string sql = lst.GetSql(st);
            // A list without paging passes 0 as the page size to both Execute and MakeDataPage.
            // For example, byPage false with pageSize 20 sends 0.
            pageSize = lst.NoPage ? 0 : pageSize;
            int recordCount = 0;
            // Execute fills recordCount through ref, and that total is handed to MakeDataPage
            // together with page number 1.
            IESRecordset rs = repo.Execute(lst, ref recordCount, pageSize);
            if (rs == null)
                EchoError(repo);
            var data = Util.MakeDataPage(Util.ToDataTable(rs), 1, pageSize, recordCount);
            return Api(data);
        }

        /// <summary>
        /// Runs a stored dropdown by id and returns its rows as a DataTable together with its name.
        /// </summary>
        public ApiResult ExecStdDropDown(int stdId)
        {
            ESStdDropdownRepo repo = new ESStdDropdownRepo();
            repo.Connect(st);

            ESStdDropdown dd = repo.GetOne(stdId);
            if (dd == null)
                EchoError(repo);

            IESRecordset rs = repo.Execute(dd);
            if (rs == null)
                EchoError(repo);

            return Api(new { tbl = Util.ToDataTable(rs), name = dd.Name });
        }

        /// <summary>
        /// Same as ExecStdDropDown but for a stored form control.
        /// </summary>
        public ApiResult ExecStdFormControl(int stdId)
        {
            ESStdFormControlRepo repo = new ESStdFormControlRepo();
            repo.Connect(st);

            ESStdFormControl ddl = repo.GetOne(stdId);
            if (ddl == null)
                EchoError(repo);

            IESRecordset rs = repo.Execute(ddl);
            if (rs == null)
                EchoError(repo);

            return Api(new { tbl = Util.ToDataTable(rs), name = ddl.Name });
        }

        /// <summary>
        /// Loads a list for editing along with the class tree, the table definition and a summary
        /// of the current user's trees that columns can bind to.
        /// </summary>
        public ApiResult GetStdList(int id = 0)
        {
            var classes = GetClassTree(CESEnum_StdType.stdList).Children;

            var repo = new ESStdListRepo();
            repo.Connect(st);

            var lst = id != 0 ? repo.GetOne(id) : new ESStdList();
            if(lst == null)
                EchoError(repo);

            object ds = lst.Ds.DsType == 1 ? _GetDtDef(id: lst.Ds.DtId) : null;
            List<object> trees = new List<object>();
            var treeList = GetTreeList(0, true);
            // Each tree gets a fixed set of selectable fields depending on its style. The grp and
            // key numbers tell the client which tree field a column uses.
            foreach (var t in treeList)
            {
                var t1 = new
                {
                    treeId = t.Id,
                    name = t.Name,
                    style = t.Style,
                    flds = new List<object>()
                };
                // Self-property trees offer the display field (grp 0, key 0) and the code field
                // (grp 1, key 1).
                if (t.Style == CESEnum_TreeStyle.selfprop)
                {
                    t1.flds.Add(new { grp = 0, key = 0, fldId = t.DispFldId, fldName = t.DispFldName });
                    t1.flds.Add(new { grp = 1, key = 1, fldId = t.CodeFldId, fldName = t.CodeFldName });
                }
                else if (t.Style == CESEnum_TreeStyle.multiflds)
                {
                    int fldId = 0;
                    string fldName = "";
                    CESEnum_OrdType ordType = CESEnum_OrdType.eOrderByAsc;
                    // Multi-field trees offer only the last grade field (key 2). With three grade
                    // fields, GradeFld(2, ...) is read. With none, fldId stays 0 and fldName stays
                    // empty.
                    if (t.GradeFldsCount() > 0)
                        t.GradeFld(t.GradeFldsCount()-1, ref fldId, ref fldName, ref ordType);
                    t1.flds.Add(new { grp = 1, key = 2, fldId = fldId, fldName = fldName });
                }
                else
                {
                    // Every other style offers the display field and the key field (key 3).
                    t1.flds.Add(new { grp = 0, key = 0, fldId = t.DispFldId, fldName = t.DispFldName });
                    t1.flds.Add(new { grp = 1, key = 3, fldId = t.KeyFldId, fldName = t.KeyFldName });
                }
                trees.Add(t1);
            }

            var f = new
            {
                id = lst.Id,
                name = lst.Name,
                parent = lst.ClassId,
                pageMode = !lst.NoPage,
                filterMode = lst.ShowByFilter,
                grpType = lst.GrpType,
                otherCanUpd = lst.Id == 0 ? true : lst.OtherCanDesign,
                distinct = lst.Distinct,
                repeatSel = lst.RepeatSel,
                pageSize = lst.PageSize,
                qryType = (int)lst.QryType,
                thumbShowInGrid = lst.ThumbShowInGrid,
                mouseEnterShowPic = lst.MouseEnterShowPic,
                ds = new DsParam()
                {
                    UseIsNull = lst.Ds.UseIsNull,
                    DtName = lst.Ds.DtName,
                    DtId = lst.Ds.DtId,
                    DtFilter = lst.Ds.DtFilter
                },
                flds = new List<StdListFldParam>()
            };
            // Columns are emitted in stored order, 0 through CountListFld - 1, each converted with
            // StdListFldParam.Parse.
            for (int i = 0; i < lst.CountListFld; i++)
                f.flds.Add(StdListFldParam.Parse(lst.ListFld(i)));

            return Api(new
            {
                f = f,
                classes = classes,
                ds = ds,
                trees = trees
            });
        }

        /// <summary>
        /// Unlike the dropdown save, the id argument rather than the object's Id chooses Add or
        /// Update. FillStdList opens its own connection, so this action connects twice.
        /// </summary>
        public ApiResult SaveStdList(int id, string name, int parent, DsParam ds, bool otherCanUpd, bool showByFilter, bool distinct, bool byPage, CESEnum_ListGrpType grpType, List<StdListFldParam> flds, bool repeatSel, int pageSize, int qryType, bool thumbShowInGrid, bool mouseEnterShowPic)
        {
            ESStdList lst = FillStdList(id, ds, otherCanUpd, showByFilter, distinct, byPage, grpType, flds, repeatSel, pageSize, qryType, thumbShowInGrid, mouseEnterShowPic);
            // Name and class are set here because FillStdList does not touch them. The name passes
            // through Util.ClearCrLf like the other save actions.
            lst.Name = Util.ClearCrLf(name);
            lst.ClassId = parent;

            var repo = new ESStdListRepo();
            repo.Connect(st);

            var newName = "";
            // The uniqueness check runs after the full list is built, so it sees the new name and
            // class.
            if (!repo.CheckUnique(lst, ref newName))
                EchoError(-1, newName);
            if (id == 0)
            {
                if (!repo.Add(ref lst))
                    EchoError(repo);
            }
            else
            {
                if (!repo.Update(ref lst))
                    EchoError(repo);
            }
            return Api();
        }

        #endregion List

        #region Tree

        /// <summary>
        /// Loads a tree for editing. The table definition is requested with withRts true, so RtIds
        /// and each field's RtId are included.
        /// </summary>
        public ApiResult GetStdTree(int id = 0)
        {
            var classes = GetClassTree(CESEnum_StdType.stdTree).Children;

            var repo = new ESStdTreeRepo();
            repo.Connect(st);

            var dp = id != 0 ? repo.GetOne(id) : new ESStdTree();
            if(dp == null)
                EchoError(repo);

            object ds = dp.Ds.DsType == 1 ? _GetDtDef(id: dp.Ds.DtId, withRts: true) : null;
            var itms = new List<StdTreeItemParam>();
            // Fixed-value trees (DsType 0) have their ValSet turned into nested items by
            // Util.MakeTree. Table trees send an empty Items list.
            if (dp.Ds.DsType == 0)
                foreach (var itm in Util.MakeTree(dp.ValSet))
                    itms.Add(itm);

            var p_gfs = new List<StdTreeGradeFldParam>();
            // Grade fields are listed only for multi-field trees. Any index where GradeFld returns
            // false is skipped, so GradeFlds can be shorter than GradeFldsCount.
            if (dp.Style == CESEnum_TreeStyle.multiflds)
            {
                int fldId = 0;
                string fldName = "";
                CESEnum_OrdType ordType = CESEnum_OrdType.eOrderByAsc;
                for (int i = 0; i < dp.GradeFldsCount(); i++)
                {
                    if (dp.GradeFld(i, ref fldId, ref fldName, ref ordType))
                        p_gfs.Add(new StdTreeGradeFldParam()
                        {
                            FldId = fldId, 
                            FldName = fldName,
                            OrdType = ordType
                        });
                }
            }

            var sorts = new List<SortFldParam>();
            // SortFlds is stored as XML text and parsed only when it is not blank, so an empty
            // value yields an empty list.
            if (!string.IsNullOrWhiteSpace(dp.SortFlds))
                sorts.AddRange(EsWeb.Models.SortFldParam.FromXml(dp.SortFlds));

            // Some keys differ from the property names: noLeaf carries LeafOnly, gradeFldId
            // carries CodeFldId, and the data source is sent as dsrc while ds holds the table
            // definition.
            return Api(new
            {
                f = new
                {
                    id = dp.Id,
                    name = dp.Name,
                    parent = dp.ClassId,
                    otherCanUpd = dp.Id == 0 ? true : dp.OtherCanDesign,
                    noLeaf = dp.LeafOnly,
                    splitChar = dp.SplitChar,
                    distinct = dp.Distinct,
                    builtIn = dp.BuiltIn,
                    treeStyle = dp.Style,
                    valSets = dp.ValSet,
                    orderBy = dp.OrdBy,
                    orderType = dp.OrdType,
                    dispFldId = dp.DispFldId,
                    dispFldName = dp.DispFldName,
                    keyFldId = dp.KeyFldId,
                    fkeyFldId = dp.FKeyFldId,
                    keyFldName = dp.KeyFldName,
                    fkeyFldName = dp.FKeyFldName,
                    gradeFldId = dp.CodeFldId,
                    codeFldName = dp.CodeFldName,
                    codeLen = dp.CodeLen,
                    dsrc = new DsParam()
                    {
                        UseIsNull = dp.Ds.UseIsNull,
                        DtName = dp.Ds.DtName,
                        DtId = dp.Ds.DtId,
                        DtFilter = dp.Ds.DtFilter,
                        DsType = dp.Ds.DsType
                    },
                    GradeFlds = p_gfs,
                    Items = itms,
                    SortFlds = sorts
                },
                classes = classes,
                ds = ds
            });
        }

        #endregion Tree
    }
}
