/*
 * Business-layer operations for report data tables. Each public method resolves the database name
 * through ES_ApplicationBLL.GetDBName and hands storage to ES_BITableDAL, adding cascades and
 * enrichment on top. Reads attach the table's field list, and Delete clears dependent records
 * before the table row itself. GenDataView keeps a companion data-table, view-table and data-field
 * definition in step with the table's view SQL, then has the DAL create the view. GetTable expands
 * ${ES_BITable.*} placeholders in the stored view SQL with the session user's details before
 * querying.
 */
namespace MiviBex.BLL
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Runtime.CompilerServices;

    using MiviBex.DAL;
    using MiviBex.Model;
    using MiviBex.Common;

    /// <summary>
    /// 报表数据表业务层
    /// </summary>
    public partial class ES_BITableBLL
    {
        #region 图标

        /// <summary>
        /// Maps integer icon keys to CSS class strings; 1, 2 and 101–104 are the only keys, so
        /// indexing with any other key throws KeyNotFoundException.
        /// </summary>
        public static Dictionary<int, string> IconDict = new Dictionary<int, string>()
        {
            { 1, "fa fa-sitemap" },
            { 2, "fa fa-table" },
            { 101, "fa fa-file-word-o" },
            { 102, "fa fa-file-excel-o" },
            { 103, "fa fa-file-powerpoint-o" },
            { 104, "fa fa-file-pdf-o" }
        };

        #endregion

        /// <summary>
        /// Null strings become empty so the DAL receives no null text for these columns; CreateTime
        /// is always overwritten with local server time, whatever the caller set.
        /// </summary>
        public static int Add(ES_BITableModel model)
        {
            model.TableName = model.TableName ?? string.Empty;
            model.DataView = model.DataView ?? string.Empty;
            model.FilterCond = model.FilterCond ?? string.Empty;
            model.RuleSpec = model.RuleSpec ?? string.Empty;
            model.CreateTime = DateTime.Now;
            model.CreateUser = model.CreateUser ?? string.Empty;
            return ES_BITableDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// Unlike Add, no null normalisation or timestamping happens here, so the model reaches the
        /// DAL exactly as given.
        /// </summary>
        public static int Update(ES_BITableModel model)
        {
            return ES_BITableDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// Children are removed before their parents: per-logic field rows before logic rows,
        /// per-relation field rows before relations, the companion view definitions next, and the
        /// table row last. Only the final DAL count is returned; the results of earlier steps are
        /// discarded. Each step is a separate call, so an exception partway through leaves the
        /// earlier deletions in place.
        /// </summary>
        public static int Delete(ES_BITableModel table)
        {
            // Logic rows are read first because their LogicIds are needed to delete their field
            // rows, and DeleteByTableId on the next block would remove them.
            List<ES_BITableLogicModel> tableLogicList = ES_BITableLogicBLL.GetList(new ES_BITableLogicModel { TableId = table.TableId });
            foreach (ES_BITableLogicModel tableLogic in tableLogicList)
            {
                ES_BITableLogicFldBLL.Delete(tableLogic.LogicId);
            }
            ES_BITableLogicBLL.DeleteByTableId(table.TableId);
            ES_BITableFieldBLL.DeleteByTableId(table.TableId);
            ES_BITableReNodeBLL.DeleteByTableId(table.TableId);
            ES_BITableReGroupBLL.DeleteByTableId(table.TableId);
            // Relations are read before DeleteByTableId for the same reason: their ReIds are
            // needed to delete the relation field rows.
            List<ES_BITableRelationModel> tblRelationList = ES_BITableRelationBLL.GetList(new ES_BITableRelationModel { TableId = table.TableId });
            foreach (ES_BITableRelationModel tblRelation in tblRelationList)
            {
                ES_BITableReFldBLL.Delete(tblRelation.ReId);
            }
            ES_BITableRelationBLL.DeleteByTableId(table.TableId);
            DelViewInfo(table);
            return ES_BITableDAL.Delete(table.TableId, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 删除数据融合的相关定义
        /// </summary>
        public static void DelViewInfo(ES_BITableModel table)
        {
            // Only non-built-in tables (BuiltIn 0) with a positive DtId have companion definitions
            // removed and the view named by TableName dropped; otherwise nothing happens.
            if (table.BuiltIn == 0 && table.DtId > 0)
            {
                // 删除ES_DataField
                ES_DataFieldBLL.DeleteByDtId(table.DtId);
                // 删除ES_DataTable
                ES_DataTableBLL.Delete(table.DtId);
                // 删除ES_ViewTable
                ES_ViewTableBLL.Delete(table.DtId);
                // 删除相关视图
                DropDataView(table.TableName);
            }
        }

        /// <summary>
        /// Removes every report table row through the DAL, without any of the cascading that Delete
        /// performs.
        /// </summary>
        public static int DeleteALL()
        {
            return ES_BITableDAL.DeleteAll(ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// The whole duplicate-name check is done by the DAL; the returned model is whatever match
        /// it reports.
        /// </summary>
        public static ES_BITableModel TableNameIsExist(ES_BITableModel model)
        {
            return ES_BITableDAL.TableNameIsExist(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 获取一个表详细信息，包括字段属性列表
        /// </summary>
        /// <param name="model">查询条件</param>
        /// <returns>ES_BITable类型的对象</returns>
        public static ES_BITableModel Get(ES_BITableModel model)
        {
            // A null result is returned as-is, with no field lookup.
            ES_BITableModel tableModel = ES_BITableDAL.Get(model, ES_ApplicationBLL.GetDBName());
            if (tableModel != null)
            {
                var fieldModel = new ES_BITableFieldModel { TableId = tableModel.TableId };
                List<ES_BITableFieldModel> fieldList = ES_BITableFieldBLL.GetList(fieldModel);
                // OrderBy is stable, so fields with equal OrderNum keep the order the field query
                // returned them in.
                tableModel.FieldList = fieldList.OrderBy(r => r.OrderNum).ToList();
            }
            return tableModel;
        }

        /// <summary>
        /// Wraps the value in single quotes and doubles embedded quotes, with null treated as
        /// empty. For example, O'Brien becomes 'O''Brien' and null becomes ''.
        /// </summary>
        private static string QuoteSqlValue(string value)
        {
            return "'" + (value ?? string.Empty).Replace("'", "''") + "'";
        }

        /// <summary>
        /// The user record is loaded only if the SQL contains at least one ${ES_BITable. token.
        /// Tokens that are not recognised are left in place. For example, "WHERE owner =
        /// ${ES_BITable.UserLogin}" becomes "WHERE owner = 'jsmith'" for that login.
        /// </summary>
        public static string ProcSystemVar(string sql, ES_SesLogModel user)
        {
            //用户相关
            if (sql.Contains("${ES_BITable."))
            {

                var objUser = ES_UserBLL.GetUserById(user.UserId);
                sql = sql.Replace("${ES_BITable.UserName}", QuoteSqlValue(objUser.UserName));
                sql = sql.Replace("${ES_BITable.UserLogin}", QuoteSqlValue(objUser.UserLogin));
                sql = sql.Replace("${ES_BITable.DispName}", QuoteSqlValue(objUser.DispName));
                sql = sql.Replace("${ES_BITable.DeptName}", QuoteSqlValue(objUser.DeptName));

                // The department is looked up only when one of these four tokens is present. If
                // the department is not found, those tokens stay unreplaced in the SQL.
                if (sql.Contains("${ES_BITable.DeptCode}") || sql.Contains("${ES_BITable.DeptFullName}") || sql.Contains("${ES_BITable.YYB}") || sql.Contains("${ES_BITable.YYBName}"))
                {
                    var objDept = ES_DeptBLL.Get(new ES_DeptModel { DeptId = objUser.DeptId });
                    if (objDept != null)
                    {
                        // DeptId is an int here, so it is quoted directly rather than passed
                        // through QuoteSqlValue.
                        sql = sql.Replace("${ES_BITable.DeptCode}", "'" + objDept.DeptId + "'");
                        sql = sql.Replace("${ES_BITable.DeptFullName}", QuoteSqlValue(objDept.FullName));
                        if (sql.Contains("${ES_BITable.YYB}") || sql.Contains("${ES_BITable.YYBName}"))
                        {
                            // The outer dots are trimmed from Path and the first ID is taken. For
                            // example, ".3.17.42." gives [3,17,42], so department 3 supplies YYB
                            // from its DeptName and YYBName from its FullName.
                            int[] ids = ConvertHelper.ToInt32Array(objDept.Path.Trim('.'), '.');
                            if (ids.Length > 0)
                            {
                                objDept = ES_DeptBLL.Get(new ES_DeptModel { DeptId = ids[0] });
                                if (objDept != null)
                                {
                                    sql = sql.Replace("${ES_BITable.YYB}", QuoteSqlValue(objDept.DeptName));
                                    sql = sql.Replace("${ES_BITable.YYBName}", QuoteSqlValue(objDept.FullName));
                                }
                            }
                        }
                    }
                }

                // These two are replaced whatever happened in the department branch; AgentName
                // comes from the session, not from the user record.
                sql = sql.Replace("${ES_BITable.MobilePhone}", QuoteSqlValue(objUser.MobilePhone));
                sql = sql.Replace("${ES_BITable.AgentName}", QuoteSqlValue(user.AgentName));

            }

            return sql;
        }

        /// <summary>
        /// Placeholders are expanded again on every call, so the same view SQL yields per-user
        /// text. Errors come back through errMsg.
        /// </summary>
        public static DataTable GetTable(ES_BITableModel model, ES_SesLogModel user, ref string errMsg)
        {
            var sql = ProcSystemVar(model.DataView, user);
            return ES_BITableDAL.GetTable(model.TableName, sql, ES_ApplicationBLL.GetDBName(), user, ref errMsg);
        }

        public static void DropDataView(string viewName)
        {
            ES_BITableDAL.DropDataView(viewName, ES_ApplicationBLL.GetDBName());
        }

        public static void GenDataView(ES_BITableModel model, int userId, ES_SesLogModel session, ref string errMsg)
        {
            // TableName and DataView are concatenated as they are; this text is stored only as the
            // companion CreateStmt. The view itself is created by the DAL call at the end, which
            // also runs for built-in tables, where no companion records are touched.
            string create = "CREATE OR REPLACE VIEW " + model.TableName + " AS " + model.DataView;

            if (model.BuiltIn == 0)
            {
                ES_DataTableModel dataTable = null;
                if (model.DtId > 0)
                {
                    // A positive DtId means a companion should exist. If the lookup finds none,
                    // control falls to the creation branch and a new DtId is issued.
                    dataTable = ES_DataTableBLL.GetList(new ES_DataTableModel { DtId = model.DtId }).FirstOrDefault();
                }
                if (dataTable != null)
                {
                    dataTable.DtName = model.TableName;
                    dataTable.RealName = model.TableName;
                    dataTable.RefName = model.TableName;
                    dataTable.updTime = DateTime.Now;
                    dataTable.updUid = userId;
                    dataTable.updUname = session.UserName;
                    ES_DataTableBLL.Update(dataTable);

                    ES_ViewTableModel viewTab = ES_ViewTableBLL.Get(new ES_ViewTableModel { DtId = model.DtId });
                    viewTab.BaseTables = model.TableName;
                    viewTab.CreateStmt = create;
                    viewTab.DirectSql = 1;
                    viewTab.SelectStmt = model.DataView;
                    ES_ViewTableBLL.Update(viewTab);

                    // All existing data fields are deleted and rebuilt from the visible fields, so
                    // hidden or renamed fields do not linger.
                    ES_DataFieldBLL.DeleteByDtId(model.DtId);
                    // This branch filters on CESEnum_YN.Y, while the creation branch compares
                    // ShowField with the literal 1.
                    foreach (ES_BITableFieldModel field in model.FieldList.Where(D => D.ShowField == (int)CESEnum_YN.Y))
                    {
                        // Fields with neither a Rename nor a DataField are skipped. The name is
                        // Rename if present, otherwise DataField.FldName. For example, Rename
                        // "Amt" gives FldName "Amt" and RealName "v.Amt", with defaults
                        // nvarchar(50), BaseType 2, InnerType "C" and L 20 when DataField is null.
                        if (string.IsNullOrWhiteSpace(field.Rename) && field.DataField == null) continue;
                        // Each field takes one new ID from the system ID sequence, fetched one at
                        // a time.
                        int dtnewid = ES_SysIdDAL.GetSysId(CESEnum_SysId.ES_DataField, 1, ES_ApplicationBLL.GetDBName());
                        string expr = string.IsNullOrWhiteSpace(field.Rename) ? field.DataField.FldName : field.Rename;
                        ES_DataFieldBLL.Add(new ES_DataFieldModel
                        {
                            FldId = dtnewid,
                            DataType = (field.DataField == null) ? "nvarchar(50)" : field.DataField.DataType,
                            DtId = model.DtId,
                            FldName = expr,
                            FldNo = field.OrderNum,
                            BaseType = field.DataField == null ? 2 : field.DataField.BaseType,
                            InnerType = field.DataField == null ? "C" : field.DataField.InnerType,
                            RealName = "v." + expr,
                            L = field.DataField == null ? 20 : field.DataField.L,
                            expr = expr
                        });
                    }
                }
                else
                {
                    // If Add reports 0 or fewer rows, no fields, view definition or ACL entry are
                    // created, but the DAL view generation below still runs.
                    int viewId = ES_SysIdDAL.GetSysId(CESEnum_SysId.ES_DataTable, 1, ES_ApplicationBLL.GetDBName());
                    int ret = ES_DataTableBLL.Add(new ES_DataTableModel
                    {
                        DtId = viewId,
                        BuiltIn = 0,
                        DsId = 0,
                        DtName = model.TableName,
                        RealName = model.TableName,
                        RefName = model.TableName,
                        IsView = 1,
                        State = 1
                    });
                    if (ret > 0)
                    {
                        model.DtId = viewId;
                        foreach (ES_BITableFieldModel field in model.FieldList.Where(D => D.ShowField == 1))
                        {
                            if (string.IsNullOrWhiteSpace(field.Rename) && field.DataField == null) continue;
                            int dtnewid = ES_SysIdDAL.GetSysId(CESEnum_SysId.ES_DataField, 1, ES_ApplicationBLL.GetDBName());
                            string expr = string.IsNullOrWhiteSpace(field.Rename) ? field.DataField.FldName : field.Rename;
                            // In this branch the default data type passes through
                            // LangHelper.GetString, unlike the update branch.
                            ES_DataFieldBLL.Add(new ES_DataFieldModel
                            {
                                FldId = dtnewid,
                                DataType = (field.DataField == null) ? LangHelper.GetString("nvarchar(50)") : field.DataField.DataType,
                                DtId = viewId,
                                FldName = expr,
                                FldNo = field.OrderNum,
                                BaseType = field.DataField == null ? 2 : field.DataField.BaseType,
                                InnerType = field.DataField == null ? "C" : field.DataField.InnerType,
                                RealName = "v." + expr,
                                L = field.DataField == null ? 20 : field.DataField.L,
                                expr = expr
                            });
                        }
                        // Remark holds only its fixed label text; no time value is appended.
                        ES_ViewTableModel viewTab = new ES_ViewTableModel
                        {
                            DtId = viewId,
                            DirectSql = 1,
                            BaseTables = model.TableName,
                            CreateStmt = create,
                            SelectStmt = model.DataView,
                            filter = "",
                            JoinCond = "",
                            Remark = "创建时间：",
                            ViewDesc = ""
                        };

                        ES_ViewTableBLL.Add(viewTab);
                        // Grants the creating user query access on the new data table and links it
                        // to this report table.
                        ES_DtDesignAclBLL.Add(new ES_DtDesignAclModel { UserId = userId, DtId = viewId, Qry = 1, TableId = model.TableId });
                        model.DtId = viewId;
                        // Persisting the new DtId means the next GenDataView call takes the update
                        // branch instead of creating another companion.
                        Update(model);
                    }
                }
            }

            ES_BITableDAL.GenDataView(model, ES_ApplicationBLL.GetDBName(), ref errMsg);
        }

        /// <summary>
        /// A null model is passed to the DAL as the filter. Each table then gets its FieldList
        /// through a separate query, unsorted, unlike Get, which orders by OrderNum.
        /// </summary>
        public static List<ES_BITableModel> GetList(ES_BITableModel model = null)
        {
            List<ES_BITableModel> lstTable = ES_BITableDAL.GetList(model, ES_ApplicationBLL.GetDBName());
            foreach (ES_BITableModel tableModel in lstTable)
            {
                tableModel.FieldList = ES_BITableFieldBLL.GetList(new ES_BITableFieldModel { TableId = tableModel.TableId });
            }
            return lstTable;
        }

        /// <summary>
        /// 取得用户有权限的分析表
        /// </summary>
        /// <param name="tableList"></param>
        /// <param name="user"></param>
        /// <returns></returns>
        public static List<ES_BITableModel> GetAnalysisTableList(List<ES_BITableModel> tableList, ES_SesLogModel user)
        {
            // Input order is kept for tables that pass the per-table ACL check; an empty input
            // gives an empty list.
            List<ES_BITableModel> list = new List<ES_BITableModel>();
            foreach (ES_BITableModel model in tableList)
            {
                if (ES_DtDesignAclBLL.AclOfAnalysis(model.TableId, user))
                {
                    list.Add(model);
                }
            }
            return list;
        }

        /// <summary>
        /// 获得节点关系表
        /// </summary>
        /// <param name="dtList"></param>
        /// <returns></returns>
        private static string InnerJoin(List<ES_DataTableModel> dtList)
        {
            // An empty list skips both branches and returns "". One table gives its DtName. Two
            // tables give "(A INNER JOIN B ON A = B)". Each further table C appends " INNER JOIN
            // (C INNER JOIN A ON C) ".
            string joinStr = "";
            if (dtList.Count == 1)
            {
                joinStr = dtList[0].DtName;
            }
            else
            {
                for (int i = 1; i < dtList.Count; i++)
                {
                    if (string.IsNullOrWhiteSpace(joinStr))
                    {
                        joinStr = "(" + dtList[0].DtName + " INNER JOIN " + dtList[i].DtName + " ON " + dtList[0].DtName + " = " + dtList[i].DtName + ")";
                    }
                    else
                    {
                        joinStr += " INNER JOIN (" + dtList[i].DtName + " INNER JOIN " + dtList[0].DtName + " ON " + dtList[i].DtName + ") ";
                    }
                }
            }
            return joinStr;
        }

        private static string AttachTag(ES_WfTaskModel tsk)
        {
            // TType values 0–4 and 6 prefix a shape template string to TName; 5 and any other
            // value return TName alone.
            switch (tsk.TType)
            {
                case 0:
                    return ".Template( Shape( GO(GO.Shape).Spot(0.5,0.5,23,23).Spot(0.5,0.5,25,25).Read( $=$, function( /*def user-props*/o, secondData) {o.diagram.model.setDataProperty(o.data,\"Radius\",Math.min(secondData.W,secondData.H)/2);}))" + tsk.TName;
                case 1:
                    return ".Template( Shape( GO(GO.RoundedRectangle))" + tsk.TName;
                case 2:
                    return ".Template( Shape( GO(GO.Ellipse))" + tsk.TName;
                case 3:
                    return ".Template( Shape(GO(GO.Diamond))" + tsk.TName;
                case 4:
                    return ".Template( Shape( $(GO.RoundedRectangle), new Binding(\"figure\", \"figure\", null, null).makeTwoWay())" + tsk.TName;
                case 6:
                    return ".Template( Shape( dotted($(GO.Ellipse)), new Binding(\"figure\", \"figure\", null, null).makeTwoWay())" + tsk.TName;
                default:
                    return "" + tsk.TName;
            }
        }
    }
}
