/*
 * Reads and writes rows of the ES_ViewTable table in the database named by dbName, each method
 * passing a parameterized SQL string and a parameter source to DBWrapper. Add inserts all twenty
 * columns. Update writes only DtId, DirectSql, SelectStmt, CreateStmt, ViewDesc, BaseTables,
 * JoinCond, UseIsNull, Filter, ClassId and Remark, each only when non-zero or not blank. Get and
 * GetList turn that same subset into AND filters, where numbers count only when above 0. Database
 * errors are caught and logged with the model as JSON; Add, Update and Delete then return 0, while
 * Get and GetList return null.
 */
using System;
using System.Text;
using System.Collections.Generic;
using MiviBex.Common;
using MiviBex.Model;
using Newtonsoft.Json;

namespace MiviBex.DAL
{
    /// <summary>
    /// Stateless helper with only static members; each call names its target database.
    /// </summary>
    public class ES_ViewTableDAL
    {
        /// <summary>
        /// 增加一条记录
        /// </summary>
        public static int Add(ES_ViewTableModel model, string dbName)
        {
            // Stays 0 if AddModel throws; otherwise it carries AddModel's result.
            int result = 0;
            // DtId is inserted with the rest, so the caller picks the key. CreatedTime, CreatedId,
            // OperateTime and OperateId are written only here, because Update has no clause for
            // them.
            StringBuilder strSql = new StringBuilder(@"
                INSERT INTO [ES_ViewTable]
                   ([DtId]
                   ,[DirectSql]
                   ,[SelectStmt]
                   ,[PreSql1]
                   ,[PreSql2]
                   ,[Rows]
                   ,[Data]
                   ,[IsFinal]
                   ,[CreateStmt]
                   ,[ViewDesc]
                   ,[BaseTables]
                   ,[JoinCond]
                   ,[UseIsNull]
                   ,[Filter]
                   ,[ClassId]
                   ,[CreatedTime]
                   ,[CreatedId]
                   ,[OperateTime]
                   ,[OperateId]
                   ,[Remark])
            VALUES (@DtId,
                    @DirectSql,
                    @SelectStmt,
                    @PreSql1,
                    @PreSql2,
                    @Rows,
                    @Data,
                    @IsFinal,
                    @CreateStmt,
                    @ViewDesc,
                    @BaseTables,
                    @JoinCond,
                    @UseIsNull,
                    @Filter,
                    @ClassId,
                    @CreatedTime,
                    @CreatedId,
                    @OperateTime,
                    @OperateId,
                    @Remark)");
            try
            {
                result = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // Logs the key and the model as JSON, then returns 0 instead of rethrowing.
                LogHelper.Error("ES_ViewTable.Add(),DtId:" + model.DtId + "," + JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }


        /// <summary>
        /// 更新一条记录
        /// </summary>
        public static int Update(ES_ViewTableModel model, string dbName)
        {
            int result = 0;
            // Null is the one input that throws; every later failure is logged and reported as 0.
            if (model == null) throw new ArgumentNullException("ES_ViewTableModel", "parameter is null");
            StringBuilder strSql = new StringBuilder();
            // Every clause below ends with ", " so that clauses can be appended in any
            // combination; the final separator is removed once all checks are done.
            strSql.Append("update ES_ViewTable set ");
                  
            // DtId is one of the columns set here, separate from the @Key_DtId placeholder that
            // selects the row.
            if (model.DtId != 0)
            {
                strSql.Append("[DtId]=@DtId, ");
            }
            // A value of 0, or a string that is null or whitespace, means "keep the stored value",
            // so no column can be cleared to 0 or blank through this method.
            if (model.DirectSql != 0)
            {
                strSql.Append("[DirectSql]=@DirectSql, ");
            }
            if (!string.IsNullOrWhiteSpace(model.SelectStmt))
            {
                strSql.Append("[SelectStmt]=@SelectStmt, ");
            }
            if (!string.IsNullOrWhiteSpace(model.CreateStmt))
            {
                strSql.Append("[CreateStmt]=@CreateStmt, ");
            }
            if (!string.IsNullOrWhiteSpace(model.ViewDesc))
            {
                strSql.Append("[ViewDesc]=@ViewDesc, ");
            }
            if (!string.IsNullOrWhiteSpace(model.BaseTables))
            {
                strSql.Append("[BaseTables]=@BaseTables, ");
            }
            if (!string.IsNullOrWhiteSpace(model.JoinCond))
            {
                strSql.Append("[JoinCond]=@JoinCond, ");
            }
            if (model.useIsNull != 0)
            {
                strSql.Append("[UseIsNull]=@UseIsNull, ");
            }
            if (!string.IsNullOrWhiteSpace(model.filter))
            {
                strSql.Append("[Filter]=@Filter, ");
            }
            if (model.ClassId != 0)
            {
                strSql.Append("[ClassId]=@ClassId, ");
            }
            if (!string.IsNullOrWhiteSpace(model.Remark))
            {
                strSql.Append("[Remark]=@Remark, ");
            }
            
            // Removes the trailing ", ". Example: with only ClassId and Remark set, the text ends
            // in "[ClassId]=@ClassId, [Remark]=@Remark, " and loses its last two characters before
            // the WHERE.
            strSql.Remove(strSql.Length - 2, 2);
            // PreSql1, PreSql2, Rows, Data, IsFinal and the created and operate columns have no
            // clause above, so this statement leaves them as stored.
            strSql.Append(" where [DtId]=@Key_DtId");
           
            try
            {
                result = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_ViewTable.Update(),DtId:"+model.DtId+"," + JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 根据DtId删除一条记录
        /// </summary>
        public static int Delete(int DtId, string dbName)
        {
            // Deletes by key; Key_DtId is the property name of the anonymous parameter object
            // below.
            string strSql = "DELETE FROM [ES_ViewTable] WHERE [DtId]=@Key_DtId";

            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new { Key_DtId = DtId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_ViewTable.Delete,DtId:" + DtId, ex);
            }
            // Reached only after a logged failure.
            return 0;
        }

        /// <summary>
        /// 得到一个对象
        /// </summary>
        public static ES_ViewTableModel Get(ES_ViewTableModel model, string dbName)
        {
            // WHERE 1= 1 lets each optional condition below begin with AND.
            StringBuilder strSql = new StringBuilder(@"
                SELECT [DtId]
                      ,[DirectSql]
                      ,[SelectStmt]
                      ,[PreSql1]
                      ,[PreSql2]
                      ,[Rows]
                      ,[Data]
                      ,[IsFinal]
                      ,[CreateStmt]
                      ,[ViewDesc]
                      ,[BaseTables]
                      ,[JoinCond]
                      ,[UseIsNull]
                      ,[Filter]
                      ,[ClassId]
                      ,[CreatedTime]
                      ,[CreatedId]
                      ,[OperateTime]
                      ,[OperateId]
                      ,[Remark]
                FROM [ES_ViewTable] WHERE 1= 1");
            // A null model adds no filters, so the whole table is queried.
            if (model != null)
            {
                // The checks use > 0 rather than != 0, so zero and negative numbers add no
                // condition, unlike in Update.
                if (model.DtId > 0)
                {
                    strSql.Append(" AND [DtId]=@DtId ");
                }
                if (model.DirectSql > 0)
                {
                    strSql.Append(" AND [DirectSql]=@DirectSql ");
                }
                // Text filters compare whole values with =, not with a pattern match.
                if (!string.IsNullOrWhiteSpace(model.SelectStmt))
                {
                    strSql.Append(" AND [SelectStmt]=@SelectStmt ");
                }
                if (!string.IsNullOrWhiteSpace(model.CreateStmt))
                {
                    strSql.Append(" AND [CreateStmt]=@CreateStmt ");
                }
                if (!string.IsNullOrWhiteSpace(model.ViewDesc))
                {
                    strSql.Append(" AND [ViewDesc]=@ViewDesc ");
                }
                if (!string.IsNullOrWhiteSpace(model.BaseTables))
                {
                    strSql.Append(" AND [BaseTables]=@BaseTables ");
                }
                if (!string.IsNullOrWhiteSpace(model.JoinCond))
                {
                    strSql.Append(" AND [JoinCond]=@JoinCond ");
                }
                if (!string.IsNullOrWhiteSpace(model.filter))
                {
                    strSql.Append(" AND [Filter]=@Filter ");
                }
                if (model.useIsNull > 0)
                {
                    strSql.Append(" AND [UseIsNull]=@UseIsNull ");
                }
                if (model.ClassId > 0)
                {
                    strSql.Append(" AND [ClassId]=@ClassId ");
                }
                if (!string.IsNullOrWhiteSpace(model.Remark))
                {
                    strSql.Append(" AND [Remark]=@Remark ");
                }
            }
            try
            {
                // Example: a model holding only DtId 7 produces SQL ending in "WHERE 1= 1 AND
                // [DtId]=@DtId ".
                return DBWrapper.GetModel<ES_ViewTableModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The null-conditional access keeps logging from throwing when model is null.
                LogHelper.Error("ES_ViewTable.Get,DtId:" + model?.DtId + "," + JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }

        /// <summary>
        /// 存 在条件的查询
        /// </summary>
        public static List<ES_ViewTableModel> GetList(ES_ViewTableModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder(@"
                SELECT [DtId]
                      ,[DirectSql]
                      ,[SelectStmt]
                      ,[PreSql1]
                      ,[PreSql2]
                      ,[Rows]
                      ,[Data]
                      ,[IsFinal]
                      ,[CreateStmt]
                      ,[ViewDesc]
                      ,[BaseTables]
                      ,[JoinCond]
                      ,[UseIsNull]
                      ,[Filter]
                      ,[ClassId]
                      ,[CreatedTime]
                      ,[CreatedId]
                      ,[OperateTime]
                      ,[OperateId]
                      ,[Remark]
                FROM [ES_ViewTable] WHERE 1= 1");
            // Applies the same filter set and rules as Get but asks for all matching rows.
            if (model != null)
            {
                if (model.DtId > 0)
                {
                    strSql.Append(" AND [DtId]=@DtId ");
                }
                if (model.DirectSql > 0)
                {
                    strSql.Append(" AND [DirectSql]=@DirectSql ");
                }
                if (!string.IsNullOrWhiteSpace(model.SelectStmt))
                {
                    strSql.Append(" AND [SelectStmt]=@SelectStmt ");
                }
                if (!string.IsNullOrWhiteSpace(model.CreateStmt))
                {
                    strSql.Append(" AND [CreateStmt]=@CreateStmt ");
                }
                if (!string.IsNullOrWhiteSpace(model.ViewDesc))
                {
                    strSql.Append(" AND [ViewDesc]=@ViewDesc ");
                }
                if (!string.IsNullOrWhiteSpace(model.BaseTables))
                {
                    strSql.Append(" AND [BaseTables]=@BaseTables ");
                }
                if (!string.IsNullOrWhiteSpace(model.JoinCond))
                {
                    strSql.Append(" AND [JoinCond]=@JoinCond ");
                }
                if (!string.IsNullOrWhiteSpace(model.filter))
                {
                    strSql.Append(" AND [Filter]=@Filter ");
                }
                if (model.useIsNull > 0)
                {
                    strSql.Append(" AND [UseIsNull]=@UseIsNull ");
                }
                if (model.ClassId > 0)
                {
                    strSql.Append(" AND [ClassId]=@ClassId ");
                }
                if (!string.IsNullOrWhiteSpace(model.Remark))
                {
                    strSql.Append(" AND [Remark]=@Remark ");
                }
            }
            try
            {
                 return DBWrapper.GetList<ES_ViewTableModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The conditional yields an empty string for a null model instead of throwing
                // while the log text is built.
                LogHelper.Error("ES_ViewTable.GetList,DtId:" + (model != null ? model.DtId.ToString() : "") + "," + JsonConvert.SerializeObject(model), ex);
            }
            // Unlike ES_BIAnalyseDrillDAL.GetList, a failure here returns null rather than an
            // empty list, so callers must check for null before iterating.
            return null;
        }
    }
}
