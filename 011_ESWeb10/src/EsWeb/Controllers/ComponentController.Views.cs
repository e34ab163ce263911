/*
 * Serves the component designer's actions: deleting standards, keeping a tree of view classes,
 * designing, previewing and saving views, and registering outside data sources. Every action
 * connects its repository or model to the shared session `st`, passes any failure to EchoError and
 * wraps its result with Api. GetViewClass builds the class tree that both GetViewMenu and GetView
 * return. FillView turns the posted view design into an ESDBView without saving it. ExecView uses
 * it to run a preview page, and SaveView uses it to build the view it then stores through cESM.
 */
using System;
using System.IO;
using System.Web;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web.Mvc;

using CLDBCommon;

using EsWeb.Models;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    public partial class ComponentController : ModuleController
    {


        #region 删除标准
        /// <summary>
        /// Handles a mixed batch by grouping items on Type and opening one repository per group.
        /// For example, items (stdTree,5), (stdList,7), (stdTree,9) make two groups: the tree
        /// repository deletes 5 and 9, and the list repository deletes 7. A group whose type
        /// matches none of the six checks below is skipped without any error.
        /// </summary>
        public ApiResult DeleteStd(List<DeleteStdParam> items)
        {
            // GroupBy throws ArgumentNullException on a null list, so callers must send at least
            // an empty list.
            var stds = items.GroupBy(f => f.Type);
            foreach (var g in stds)
            {
                if (g.Key == CESEnum_StdType.stdAutoId)
                {
                    var repo = new ESStdAutoIdRepo();
                    repo.Connect(st);
                    // Each id is deleted on its own, so a failure is reported against the id that
                    // failed.
                    foreach (var it in g)
                        if (!repo.Delete(it.Id))
                            EchoError(repo);
                }

                if (g.Key == CESEnum_StdType.stdDropdown)
                {
                    var repo = new ESStdDropdownRepo();
                    repo.Connect(st);
                    foreach (var it in g)
                        if (!repo.Delete(it.Id))
                            EchoError(repo);
                }

                if (g.Key == CESEnum_StdType.stdTree)
                {
                    var repo = new ESStdTreeRepo();
                    repo.Connect(st);
                    foreach (var it in g)
                        if (!repo.Delete(it.Id))
                            EchoError(repo);
                }

                if (g.Key == CESEnum_StdType.stdList)
                {
                    var repo = new ESStdListRepo();
                    repo.Connect(st);
                    foreach (var it in g)
                        if (!repo.Delete(it.Id))
                            EchoError(repo);
                }

                if (g.Key == CESEnum_StdType.std2dBarcode)
                {
                    var repo = new ESStd2dBarCodeRepo();
                    repo.Connect(st);
                    foreach (var it in g)
                        if (!repo.Delete(it.Id))
                            EchoError(repo);
                }

                if (g.Key == CESEnum_StdType.stdFormControl)
                {
                    var repo = new ESStdFormControlRepo();
                    repo.Connect(st);
                    foreach (var it in g)
                        if (!repo.Delete(it.Id))
                            EchoError(repo);
                }
            }

            return Api();
        }
        #endregion

        #region 视图设计
        /// <summary>
        /// Rebuilds the class hierarchy from each class's dotted Path. For example, paths "1" and
        /// "1.3" give one root child "1" holding child "3". A missing ancestor is created on the
        /// fly, so the order of GetAll does not matter. Name and Data are filled only on the node
        /// where a record's path ends. A record whose path has no segments lands on the hidden
        /// root, which is not returned.
        /// </summary>
        private List<MenuItem> GetViewClass()
        {
            var repo = new ESViewClassRepo();
            repo.Connect(st);
            var bos = repo.GetAll();
            if (bos == null) EchoError(repo);

            var realTop = new MenuItem();
            foreach (var bo in bos)
            {
                var temp = realTop;
                MenuItem item = null;
                // RemoveEmptyEntries makes "1..3" and "1.3." build the same nodes as "1.3".
                var keys = bo.Path.Split(new string[] { ".", }, StringSplitOptions.RemoveEmptyEntries);
                for (int i = 0; i < keys.Length; i++)
                {
                    var key = keys[i];
                    // This is a linear search of the current level by segment Id, so each segment
                    // is reused rather than duplicated.
                    item = temp.Children.Where(p => p.Id == key).FirstOrDefault();
                    if (item == null)
                    {
                        item = new MenuItem
                        {
                            Id = key,
                        };
                        temp.Children.Add(item);
                    }

                    // The walk descends one level per segment, so after the loop temp is the node
                    // for the whole path.
                    temp = item;
                }

                temp.Name = bo.Name;
                temp.Data = bo.Path;
            }

            return realTop.Children;
        }

        public ApiResult GetViewMenu()
        {
            return Api(GetViewClass());
        }

        /// <summary>
        /// A normal user's id is passed to GetAllForDesigner as the filter. If that id appears in
        /// AclRule.DesignAllViewUserIds, 0 is passed instead.
        /// </summary>
        public ApiResult GetViewAll()
        {
            int filter = st.loginInfo.userId;
           if (Pubfunc.f_itemExists(st.loginInfo.userId.ToString(),AclRule.DesignAllViewUserIds)) 
            {
                filter = 0;
            }

            var repo = new ESDBViewRepo();
            repo.Connect(st);
            var bos = repo.GetAllForDesigner(filter);
            if (bos == null) EchoError(repo);

            // Renames the stored fields for the client (ClassFullName becomes ClassName, CreTime
            // becomes CreateTime, SelectStmt becomes Select). The query is deferred and runs only
            // when the result is enumerated.
            var list = (from bo in bos
                        select new
                        {
                            Id = bo.Id,
                            Name = bo.Name,
                            DefineType = bo.DefineType,
                            ClassId = bo.ClassId,
                            ClassName = bo.ClassFullName,
                            CreateTime = bo.CreTime,
                            ModifyTime = bo.UpdTime,
                            BaseTables = bo.BaseTables,
                            Select = bo.SelectStmt,
                            Filter = bo.Filter,
                            Remark = bo.Remark,
                        }
                  );
            return Api(list);
        }

        /// <summary>
        /// An id of 0 creates a new class; any other id edits that class. Parent 0 is the default
        /// parent.
        /// </summary>
        public ApiResult SaveViewClass(int id, string name, int parent = 0)
        {
            // The validated name returned here is what gets compared and stored, not the raw
            // input.
            name = ApiValid.ValidClassName(name);

            var repo = new ESViewClassRepo();
            repo.Connect(st);

            // The early return below, when neither name nor parent has changed, runs before
            // CheckUnique. Saving an unchanged class therefore never fails against its own name.
            var bo = id != 0 ? repo.GetOne(id) : new ESViewClassItem();
            if (bo == null) EchoError(repo);

            // 如果特性没有发生变化则直接返回
            if (bo.Name == name && bo.SuperId == parent) return Api();

            // 检查特性是否唯一
            if (!repo.CheckUnique(parent, name)) EchoError(repo);

            // 保存数据到数据库里
            bo.Name = name;
            bo.SuperId = parent;
            // The same id test that chose between load and create also chooses insert or update.
            if (id == 0)
            {
                if (!repo.AddItem(ref bo)) EchoError(repo);
            }
            else
            {
                if (!repo.Update(ref bo)) EchoError(repo);
            }

            return Api();
        }

        /// <summary>
        /// Moves a class under a new parent if needed, then stores the order of its children from
        /// subs.
        /// </summary>
        public ApiResult SortViewClass(int id, string subs, int parent = 0)
        {
            var repo = new ESViewClassRepo();
            repo.Connect(st);

            var bo = repo.GetOne(id);
            if (bo == null) EchoError(repo);

            // The name is checked for uniqueness only when the parent changes, and it is checked
            // under the new parent.
            if (bo.SuperId != parent)
            {
                if (!repo.CheckUnique(parent, bo.Name)) EchoError(repo);
                bo.SuperId = parent;
                if (!repo.Update(ref bo)) EchoError(repo);
            }

            // The order is updated even when no move took place, and only after any move has been
            // saved.
            if (!repo.UpdateSubOrder(id, subs)) EchoError(repo);

            return Api();
        }

        public ApiResult DeleteViewClass(int id)
        {
            var repo = new ESViewClassRepo();
            repo.Connect(st);

            if (!repo.DeleteItem(id))
                EchoError(repo);

            return Api();
        }

        /// <summary>
        /// With id 0 this returns an empty ESDBView, so the client gets a blank form together with
        /// the class tree.
        /// </summary>
        public ApiResult GetView(int id = 0)
        {
            var classes = GetViewClass();

            var repo = new ESDBViewRepo();
            repo.Connect(st);
            var bo = id != 0 ? repo.GetOne(id) : new ESDBView();
            if (bo == null) EchoError(repo);

            var baseTables = bo.BaseTables;
            // Each comma-separated entry of BaseTables becomes both an Id and a Name. For example,
            // "12,15" yields {12,"12"} and {15,"15"}.
            var data = from it in baseTables.Split(new char[] { ',', }, StringSplitOptions.RemoveEmptyEntries)
                       select new
                       {
                           Id = ConvertHelper.ToInt32(it),
                           Name = ConvertHelper.ToString(it),
                       };
            // JoinCond is stored as XML and turned back into LinkCondParam objects for the client.
            var conds = LinkCondParam.FromXml(bo.JoinCond);
            
            var viewCond = new
            {
                Id = bo.Id,
                Class = bo.ClassId,
                Type = (int)bo.DefineType,
                UnionDefine = bo.UnionDefine,
                Select = bo.SelectStmt,
                From = bo.BaseTables,
                Filter = bo.Filter,
                Name = bo.Name,
                IsDistinct = bo.IsDistinct,
                NotAddRcIdRel = bo.NotAddRcIdRel,
                UseIsNull = bo.UseIsNull,
                Remark = bo.Description,
                Auth = bo.AuthDesigners,
                Records = from f in bo.Fields
                          select new
                          {
                              // OldName carries the stored field name. When the client sends it
                              // back as Name_0, FillView can match the existing field instead of
                              // adding a new one.
                              Expr = f.Expr,
                              Alias = f.Name,
                              BaseType = f.BaseType,
                              DataFmt=f.DataFormat,
                              OldName = f.Name_0,
                          },
            };

            // DirectSql comes from the cached home settings and is sent next to the view data.
            var home = CacheHelper.GetESHome(st);
            return Api(new
            {
                ViewCond = viewCond,
                Tables = data,
                Conds = conds,
                View = classes,
                DirectSql = home.DirectSql,
            });
        }

        /// <summary>
        /// Builds an ESDBView from the posted design but does not save it. An id of 0 starts from a
        /// new view; any other id loads the stored one first.
        /// </summary>
        private ESDBView FillView(int id, int defineType, string sql, string baseTables, string filter,
            List<LinkCondParam> conds, List<ViewFldParam> flds,
            bool useIsNull, bool isDistinct, bool notAddRcIdRel = false,
            string unionDefineJson="")
        {
            var repo = new ESDBViewRepo();
            repo.Connect(st);
            var bo = id != 0 ? repo.GetOne(id) : new ESDBView();
            if (bo == null) EchoError(repo);
            // The union definition is parsed from JSON before the type check, so it is set for
            // every define type.
            bo.UnionDefine = ConvertHelper.ToJsonObj<UnionDefine>(unionDefineJson);
            
            bo.DefineType = (CESEnum_ViewDefineType)defineType;
            // A direct-SQL view keeps the raw SQL and clears tables, join and filter. It returns
            // before the fields and the UseIsNull, IsDistinct and NotAddRcIdRel flags are changed.
            if (bo.DefineType == CESEnum_ViewDefineType.DirectSql)
            {
                bo.SelectStmt = sql;
                bo.BaseTables = "";
                bo.JoinCond = "";
                bo.Filter = "";
                return bo;
            }
            var newFlds = new ESDBFields();

            bo.BaseTables = baseTables;
            bo.Filter = filter;
            bo.JoinCond = LinkCondParam.ToXml(conds);
            // If the field list is null or empty, the view's existing fields are left as they are.
            // Otherwise the collection is rebuilt in the posted order. For example, with stored
            // fields A and B, posting {Name_0 "B", Name "B2"} then {Name "C"} gives B's entry
            // renamed to B2 with No 0 and a new C with No 1, and A is dropped.
            if (flds != null && flds.Count > 0)
            {
                // 解析字段列表
                int no = 0;
                foreach (ViewFldParam f in flds)
                {
                    // Only a posted field whose Name_0 matches a stored key reuses that stored
                    // entry. Its properties not set here are kept.
                    if (!string.IsNullOrEmpty(f.Name_0) && bo.Fields.ContainsKey(f.Name_0))    // 只修改
                    {
                        newFlds.Add(bo.Fields.Item(f.Name_0));
                        // The reused entry is looked up by its old name, Name_0, for every
                        // assignment.
                        newFlds.Item(f.Name_0).Expr = f.Expr;
                        newFlds.Item(f.Name_0).Name = f.Name;
                        newFlds.Item(f.Name_0).RealName = f.Name;
                        newFlds.Item(f.Name_0).BaseType = (CESEnum_BaseType)f.BaseType;
                        // A missing format is stored as an empty string; otherwise the format
                        // object is stored as its XML.
                        newFlds.Item(f.Name_0).DataFormat = f.Fmt==null?"":f.Fmt.ToXmlString();
                        newFlds.Item(f.Name_0).No = no++;
                    }
                    else  // ADD
                    {
                        newFlds.Add(new ESDBField
                        {
                            Expr = f.Expr,
                            Name = f.Name,
                            RealName = f.Name,
                            BaseType = (CESEnum_BaseType)f.BaseType,
                            DataFormat=f.Fmt==null? "": f.Fmt.ToXmlString(),
                            No = no++,
                        });
                    }
                }

                // 原有字段中非是数据库字段, 在界面上被删除的(数据库字段不能删除), 列表中应该没有此字段
                bo.Fields.Clear();

                // 将字段填充到批次中去
                bo.Fields = newFlds;
            }

            bo.UseIsNull = useIsNull;
            bo.IsDistinct = isDistinct;
            bo.NotAddRcIdRel = notAddRcIdRel;

            return bo;
        }

        /// <summary>
        /// Previews a design without storing it. FillView is given id 0, so no stored view is
        /// loaded or changed. Page and size default to 1 and 20.
        /// </summary>
        public ApiResult ExecView(int defineType, string sql, string baseTables, string filter,
            List<LinkCondParam> conds, List<ViewFldParam> flds, bool useIsNull = false, bool isDistinct = false,
            bool notAddRcIdRel = false,
            int page = 1, int size = 20,string unionDefineJson="")
        {
            var bo = FillView(0, defineType, sql, baseTables, filter, conds, flds, useIsNull, isDistinct,
                notAddRcIdRel,
                unionDefineJson);
            // RefreshSpec runs on the unsaved view before its SelectStmt is handed to the pager.
            if (!bo.RefreshSpec(st))
            {
                EchoError(bo);
            }

            var repo = new ESDBViewRepo();
            repo.Connect(st);

            int totalRows = 0;
            // totalRows is filled through ref and later passed to MakeDataPage together with page
            // and size.
            IESRecordset recordset = SqlHelper.getPageData(repo.dba, bo.SelectStmt, size, page, ref totalRows, st.dbMajorVersion);

                    return Api(new
                    {
                        Sql = bo.SelectStmt,
                        Message = bo.Description,
                        Data = Util.MakeDataPage(
                            Util.ToDataTable(recordset),
                            page, size, totalRows),
                    });
        }

        /// <summary>
        /// Saves only the name, class and two flags through the repository. Unlike SaveView, it
        /// does not go through FillView or cESM.
        /// </summary>
        public ApiResult SaveViewProp(int id, string name, int parent, bool useIsNull, bool isDistinct)
        {
            var repo = new ESDBViewRepo();
            repo.Connect(st);

            var bo = repo.GetOne(id);
            if (bo == null) EchoError(repo);
            bo.Name = name;
            bo.ClassId = parent;
            bo.UseIsNull = useIsNull;
            bo.IsDistinct = isDistinct;
            if (!repo.Save(ref bo)) EchoError(repo);

            return Api();
        }

        /// <summary>
        /// The current user is always appended and Distinct removes repeats, so the caller can
        /// never remove itself. For example, auths [5,7,5] with UserId 7 store "5,7". A null list
        /// stores only the user's id.
        /// </summary>
        public ApiResult SaveViewAuth(int id, List<int> auths)
        {
            var repo = new ESDBViewRepo();
            repo.Connect(st);

            var bo = repo.GetOne(id);
            if (bo == null) EchoError(repo);
            if (auths == null) auths = new List<int>();
            auths.Add(UserId);
            bo.AuthDesigners = string.Join(",", auths.Distinct().ToArray());
            if (!repo.Save(ref bo)) EchoError(repo);

            return Api();
        }

        /// <summary>
        /// A null or empty list does nothing and still returns success.
        /// </summary>
        public ApiResult DeleteView(List<int> ids)
        {
            if (ids != null && ids.Count > 0)
            {
                var repo = new ESDBViewRepo();
                repo.Connect(st);

                foreach (var m in ids)
                {
                    if (!repo.Delete(m))
                    {
                        EchoError(repo);
                    }
                }
            }
            return Api();
        }

        /// <summary>
        /// Completes the FillView result with name, class, HTML-decoded description and remark,
        /// then stores it through cESM.SaveView rather than the view repository.
        /// </summary>
        public ApiResult SaveView(int id, string name, int parent, int defineType, string sql, string baseTables,
            string filter, List<LinkCondParam> conds, List<ViewFldParam> flds,
            bool useIsNull = false, bool isDistinct = false,
            bool notAddRcIdRel = false,
            string desc = "", string remark = "",string unionDefineJson="")
        {
            var bo = FillView(id, defineType, sql, baseTables, filter, conds, flds, useIsNull, isDistinct,
                notAddRcIdRel,
                unionDefineJson);

            bo.Name = name;
            bo.ClassId = parent;
            bo.Description = ConvertHelper.ToHtmlDecode(desc);
            bo.Remark = remark;
            // A new view, or one with no designer list, is assigned to the current user alone. An
            // existing non-empty list is kept.
            if (id == 0 || string.IsNullOrEmpty(bo.AuthDesigners)) bo.AuthDesigners = UserId.ToString();
            var m = new cESM();
            m.Connect(st);
            if (!m.SaveView(ref bo))
            {
                EchoError(m);
            }

            return Api();
        }

        /// <summary>
        /// Chooses one of three reference queries. With noref true, getRefInfo2(true) runs no
        /// matter what id is. A positive id queries that view with the key "0:" plus the id, for
        /// example "0:42". Otherwise getRefInfo2(false) runs.
        /// </summary>
        public ApiResult ViewRef(int id, bool noref)
        {
            var m = new cESM();
            m.Connect(st);
            IESRecordset recordset;
            if (noref)
            {
                recordset = m.getRefInfo2(true);
            }
            else if (id > 0)
            {
                recordset = m.getRefInfo("0:" + id);
            }
            else
            {
                recordset = m.getRefInfo2(false);
            }

            // The recordset is copied into a DataTable first. The empty using block that follows
            // then disposes the recordset.
            DataTable table = Util.ToDataTable(recordset);
            using (recordset)
            {
            }

            return Api(table);
        }
        #endregion

        #region 数据源
        /// <summary>
        /// With id 0 this lists only the Id and Name of every source. Any other id returns that
        /// source's full connection settings. Both forms add the session's own DBMS type as an int.
        /// </summary>
        public ApiResult GetDataSource(int id = 0)
        {
            var repo = new ESDataSourceRepo();
            repo.Connect(st);
            if (id == 0)
            {
                var bos = repo.GetAll();
                if (bos == null) EchoError(repo);
                var items = from o in bos
                            select new
                            {
                                Id = o.Id,
                                Name = o.Name,
                            };
                return Api(new
                {
                    DataSource = items,
                    Type = (int)st.dbmsType,
                });
            }
            else
            {
                var bo = repo.GetOne(id);
                if (bo == null) EchoError(repo);
                var item = new
                {
                    Id = bo.Id,
                    Name = bo.Name,
                    DbType = bo.DbmsType,
                    SqlHomeType = bo.SqlHomeInst,
                    DataSource = bo.DataSrc,
                    Port = bo.Port,
                    Database = bo.Db,
                    Tran = bo.TransType,
                    Join = bo.JoinType,
                    Uid = bo.UId,
                    Pwd = bo.Pwd,
                    Provider = bo.Provider,
                };
                return Api(new
                {
                    DataSource = item,
                    Type = (int)st.dbmsType,
                });
            }
        }

        /// <summary>
        /// Only SQL Server sources are actually connected to. Every other type returns success
        /// without a test.
        /// </summary>
        public ApiResult TestDataSource(DBMSTypes type, string host, int port, string db, string uid, string pwd)
        {
            if (type == DBMSTypes.SQLSERVER)
            {
                var helper = new CLDBCommon.DBAgent();
                if (!helper.CanConnect(type, host, port, db, uid, pwd,false))
                {
                    // A failed connection returns code -1 with the agent's error text.
                    return Api(-1, helper.ErrDesc);
                }
            }
            return Api();
        }

        /// <summary>
        /// A new source is created as a ForeignDB. Its name and DBMS type are set only at creation,
        /// while every connection setting below is overwritten on each save.
        /// </summary>
        public ApiResult SaveDataSource(int id, string name, DBMSTypes type, bool sqlHomeInst, string host, int port, string db,
         CESEnum_DBTransType tran, CESEnum_JoinType join, string uid, string pwd,string provider)
        {
            var repo = new ESDataSourceRepo();
            repo.Connect(st);

            var bo = id != 0 ? repo.GetOne(id) : new cESDataSource();
            if (id == 0)
            {
                bo.DsType = CESEnum_DsType.ForeignDB;
                bo.Name = name;
                bo.DbmsType = type;
            }
            bo.SqlHomeInst = sqlHomeInst;
            bo.DataSrc = host;
            bo.Port = port;
            bo.Db = db;
            bo.TransType = tran;
            bo.JoinType = join;
            bo.UId = uid;
            bo.Pwd = pwd;
            bo.Provider = provider;

            // The connection is tested only when both this source and the session's database are
            // SQL Server.
            if (type == DBMSTypes.SQLSERVER && st.dbmsType == CLDBCommon.DBMSTypes.SQLSERVER)
            {
                var helper = new CLDBCommon.DBAgent();
                if (!helper.CanConnect(type, host, port, db, uid, pwd, false))
                {
                    return Api(-1, helper.ErrDesc);
                }
            }

            string errMsg = "";
            // Uniqueness is checked on the filled object before RegisterFDS stores it.
            if (!repo.CheckUnique(bo, ref errMsg)) EchoError(-1, errMsg);

            if (!repo.RegisterFDS(bo)) EchoError(repo);

            return Api();
        }

        public ApiResult UnregDs(int dsId)
        {
            var repo = new ESDataSourceRepo();
            repo.Connect(st);

            if (!repo.Delete(dsId)) EchoError(repo);
            return Api();
        }

        /// <summary>
        /// Lists the tables native to the named source, marking those already registered. dbType
        /// and required are filled through ref but are not used here.
        /// </summary>
        public ApiResult GetDsTables(string name)
        {
            var dbType = DBMSTypes.SQLSERVER;
            var required = "";
            var repo = new ESDataSourceRepo();
            repo.Connect(st);

            var natTbls = repo.GetNativeTables(name, ref dbType, ref required);
            if (natTbls == null) EchoError(repo);

            var cicTblRepo = new ESDBTableRepo();
            cicTblRepo.Connect(st);
            var cicTbls = cicTblRepo.GetAll(new CESType_FilterTable
            {
                fdsName = name,
            });

            // This is a left outer join on table name. A native table with no registered match
            // keeps its name, with Id and ClusterId 0, an empty Desc and Mst false.
            var temp = from nat in natTbls
                       join 
                       cic in cicTbls
                           on nat.Name
                           equals cic.Name
                           into xxx
                       from cic in xxx.DefaultIfEmpty()
                       select new
                       {
                           ClusterId = cic == null ? 0 : cic.ClusterId,
                           Id = cic == null ? 0 : cic.Id,
                           Name = nat.Name,
                           Desc = cic == null ? "" : cic.Description,
                           Mst = cic == null ? false : true,
                       };
            // OrderByDescending on Mst puts registered tables first. It is a stable sort, so the
            // native order is kept within each group.
            return Api(
                        temp.OrderByDescending(
                          m => m.Mst
                        )
            );
        }
        #endregion

        #region 设计器用户
        /// <summary>
        /// Loads the current user, then asks for designers using that user's id, department and
        /// organisation.
        /// </summary>
        private ESUsers _GetAllDesigners()
        {
            var repo = new ESUserRepo();
            repo.Connect(st);
            var designer = repo.GetOne(UserId);

            return repo.GetAllDesigner(designer.Id, designer.DeptId, designer.OrgId);
        }
        #endregion
    }
}
