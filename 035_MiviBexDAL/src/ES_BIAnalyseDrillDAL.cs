/*
 * Reads and writes rows of the ES_BIAnalyseDrill table in the database named by dbName. Each
 * method builds a parameterized SQL string and hands it to DBWrapper, together with either the
 * model or an anonymous object as the parameter source. Update, Get and GetList build their SQL
 * from the model. A numeric member at 0 (in Get and GetList, one not above 0), or a string member
 * that is null or whitespace, counts as absent and leaves its column out. Each database call sits
 * in a try block whose catch logs through LogHelper, with the model serialized to JSON. After
 * logging, the method returns 0, null or an empty list instead of rethrowing, and nothing is kept
 * between calls.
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
    /// All members are static and take the target database name on each call, so the class holds no
    /// state and is never instantiated.
    /// </summary>
    public class ES_BIAnalyseDrillDAL
    {
        /// <summary>
        /// 增加一条记录
        /// </summary>
        public static int Add(ES_BIAnalyseDrillModel model, string dbName)
        {
            // Stays 0 if AddModel throws; otherwise it holds whatever AddModel returns, passed
            // through unchanged.
            int result = 0;
            // All fifteen columns are inserted, DrillId among them, so the caller must supply the
            // key. Each @ placeholder is matched by name against the model passed to AddModel.
            StringBuilder strSql = new StringBuilder(@"
                INSERT INTO [ES_BIAnalyseDrill]
                   ([DrillId]
                   ,[CId]
                   ,[Name]
                   ,[Type]
                   ,[Level1TableFldId]
                   ,[Level2TableFldId]
                   ,[Level3TableFldId]
                   ,[Level4TableFldId]
                   ,[CodeTableFldId]
                   ,[CodeRange]
                   ,[CodeShowTableFldId]
                   ,[KeyTableFldId]
                   ,[KeyParentTableFldId]
                   ,[KeyShowTableFldId]
                   ,[StdId])
            VALUES (@DrillId,
                    @CId,
                    @Name,
                    @Type,
                    @Level1TableFldId,
                    @Level2TableFldId,
                    @Level3TableFldId,
                    @Level4TableFldId,
                    @CodeTableFldId,
                    @CodeRange,
                    @CodeShowTableFldId,
                    @KeyTableFldId,
                    @KeyParentTableFldId,
                    @KeyShowTableFldId,
                    @StdId)");
            try
            {
                 result = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // Logs the key and the whole model as JSON, then falls through to return 0 instead
                // of rethrowing.
                LogHelper.Error("ES_BIAnalyseDrill.Add(),DrillId:" + model.DrillId + "," + JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }


        /// <summary>
        /// 更新一条记录
        /// </summary>
        public static int Update(ES_BIAnalyseDrillModel model, string dbName)
        {
            int result = 0;
            // Null is rejected before any clause is built because every check below reads a model
            // member. This is the only exception the method throws; later failures are logged and
            // reported as 0.
            if (model == null) throw new ArgumentNullException("ES_BIAnalyseDrillModel", "parameter is null");
            StringBuilder strSql = new StringBuilder();
            // Each clause below ends with ", " so that any combination can be appended in
            // sequence; the final separator is cut off after the last check.
            strSql.Append("update ES_BIAnalyseDrill set ");
                  
            // A member equal to 0, or a string that is null or whitespace, means "leave
            // unchanged", so Update cannot write 0 or a blank string to a column. Negative numbers
            // are non-zero and are therefore written.
            if (model.CId != 0)
            {
                strSql.Append("[CId]=@CId, ");
            }
            if (!string.IsNullOrWhiteSpace(model.Name))
            {
                strSql.Append("[Name]=@Name, ");
            }
            if (model.Type != 0)
            {
                strSql.Append("[Type]=@Type, ");
            }
            if (model.Level1TableFldId != 0)
            {
                strSql.Append("[Level1TableFldId]=@Level1TableFldId, ");
            }
            if (model.Level2TableFldId != 0)
            {
                strSql.Append("[Level2TableFldId]=@Level2TableFldId, ");
            }
            if (model.Level3TableFldId != 0)
            {
                strSql.Append("[Level3TableFldId]=@Level3TableFldId, ");
            }
            if (model.Level4TableFldId != 0)
            {
                strSql.Append("[Level4TableFldId]=@Level4TableFldId, ");
            }
            if (model.CodeTableFldId != 0)
            {
                strSql.Append("[CodeTableFldId]=@CodeTableFldId, ");
            }
            if (!string.IsNullOrWhiteSpace(model.CodeRange))
            {
                strSql.Append("[CodeRange]=@CodeRange, ");
            }
            if (model.CodeShowTableFldId != 0)
            {
                strSql.Append("[CodeShowTableFldId]=@CodeShowTableFldId, ");
            }
            if (model.KeyTableFldId != 0)
            {
                strSql.Append("[KeyTableFldId]=@KeyTableFldId, ");
            }
            if (model.KeyParentTableFldId != 0)
            {
                strSql.Append("[KeyParentTableFldId]=@KeyParentTableFldId, ");
            }
            if (model.KeyShowTableFldId != 0)
            {
                strSql.Append("[KeyShowTableFldId]=@KeyShowTableFldId, ");
            }
            if (model.StdId != 0)
            {
                strSql.Append("[StdId]=@StdId, ");
            }
            
            // Strips the ", " left by the last clause. Example: with only Name and StdId set, the
            // text "update ES_BIAnalyseDrill set [Name]=@Name, [StdId]=@StdId, " loses its last
            // two characters before the WHERE is appended.
            strSql.Remove(strSql.Length - 2, 2);
            // The row is selected by the @Key_DrillId placeholder, and DrillId is not among the
            // columns set above, so this statement never changes the key column.
            strSql.Append(" where [DrillId]=@Key_DrillId");
           
            try
            {
                 result = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseDrill.Update(),DrillId:"+model.DrillId+"," + JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 根据DrillId删除一条记录
        /// </summary>
        public static int Delete(int DrillId, string dbName)
        {
            // Deletes by key. The placeholder name Key_DrillId matches the property of the
            // anonymous object passed as the parameter source.
            string strSql = "DELETE FROM [ES_BIAnalyseDrill] WHERE [DrillId]=@Key_DrillId";

            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new { Key_DrillId = DrillId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseDrill.Delete,DrillId:" + DrillId, ex);
            }
            // Reached only after DeleteModel threw and the failure was logged.
            return 0;
        }
        /// <summary>
        /// 根据CId删除一条记录
        /// </summary>
        public static int DeleteByCId(int CId, string dbName)
        {
            // Matches on CId instead of the key, so one call may remove many rows. A CId of 0 gets
            // no special treatment and is passed to the query as is.
            string strSql = "DELETE FROM [ES_BIAnalyseDrill] WHERE [CId]=@Key_CId";

            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new { Key_CId = CId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseDrill.DeleteByCId,CId:" + CId, ex);
            }
            return 0;
        }

        /// <summary>
        /// 得到一个对象
        /// </summary>
        public static ES_BIAnalyseDrillModel Get(int DrillId, string dbName)
        {
            // Builds a probe model with DrillId set and delegates to the filtering overload. If
            // DrillId is 0 or less, that overload adds no DrillId condition at all.
            return ES_BIAnalyseDrillDAL.Get(new ES_BIAnalyseDrillModel { DrillId = DrillId }, dbName);
        }

        /// <summary>
        /// 得到一个对象
        /// </summary>
        public static ES_BIAnalyseDrillModel Get(ES_BIAnalyseDrillModel model, string dbName)
        {
            // WHERE 1= 1 is always true, which lets every optional condition below start with AND
            // whichever of them come first.
            StringBuilder strSql = new StringBuilder(@"
                SELECT [DrillId]
                      ,[CId]
                      ,[Name]
                      ,[Type]
                      ,[Level1TableFldId]
                      ,[Level2TableFldId]
                      ,[Level3TableFldId]
                      ,[Level4TableFldId]
                      ,[CodeTableFldId]
                      ,[CodeRange]
                      ,[CodeShowTableFldId]
                      ,[KeyTableFldId]
                      ,[KeyParentTableFldId]
                      ,[KeyShowTableFldId]
                      ,[StdId]
                FROM [ES_BIAnalyseDrill] WHERE 1= 1");
            // A null model adds no conditions, so the whole table is queried and null is passed on
            // as the parameter source.
            if (model != null)
            {
                // A number filters only when above 0, so zero and negatives are ignored, and a
                // string filters only when not null or whitespace. Type is never checked here and
                // never narrows the result.
                if (model.DrillId > 0)
                {
                    strSql.Append(" AND [DrillId]=@DrillId ");
                }
                if (model.CId > 0)
                {
                    strSql.Append(" AND [CId]=@CId ");
                }
                if (!string.IsNullOrWhiteSpace(model.Name))
                {
                    strSql.Append(" AND [Name]=@Name ");
                }
                if (model.Level1TableFldId > 0)
                {
                    strSql.Append(" AND [Level1TableFldId]=@Level1TableFldId ");
                }
                if (model.Level2TableFldId > 0)
                {
                    strSql.Append(" AND [Level2TableFldId]=@Level2TableFldId ");
                }
                if (model.Level3TableFldId > 0)
                {
                    strSql.Append(" AND [Level3TableFldId]=@Level3TableFldId ");
                }
                if (model.Level4TableFldId > 0)
                {
                    strSql.Append(" AND [Level4TableFldId]=@Level4TableFldId ");
                }
                if (model.CodeTableFldId > 0)
                {
                    strSql.Append(" AND [CodeTableFldId]=@CodeTableFldId ");
                }
                if (!string.IsNullOrWhiteSpace(model.CodeRange))
                {
                    strSql.Append(" AND [CodeRange]=@CodeRange ");
                }
                if (model.CodeShowTableFldId > 0)
                {
                    strSql.Append(" AND [CodeShowTableFldId]=@CodeShowTableFldId ");
                }
                if (model.KeyTableFldId > 0)
                {
                    strSql.Append(" AND [KeyTableFldId]=@KeyTableFldId ");
                }
                if (model.KeyParentTableFldId > 0)
                {
                    strSql.Append(" AND [KeyParentTableFldId]=@KeyParentTableFldId ");
                }
                if (model.KeyShowTableFldId > 0)
                {
                    strSql.Append(" AND [KeyShowTableFldId]=@KeyShowTableFldId ");
                }
                if (model.StdId > 0)
                {
                    strSql.Append(" AND [StdId]=@StdId ");
                }
            }
            try
            {
                // Conditions are joined with AND, so each set member narrows the match. Example: a
                // model with only CId 5 produces SQL ending in "WHERE 1= 1 AND [CId]=@CId ".
                return DBWrapper.GetModel<ES_BIAnalyseDrillModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // model?.DrillId stops the log line from throwing on a null model, which is an
                // accepted input for this method.
                LogHelper.Error("ES_BIAnalyseDrill.Get,DrillId:" + model?.DrillId + "," + JsonConvert.SerializeObject(model), ex);
            }
            // Reached only after a logged failure.
            return null;
        }

        /// <summary>
        /// 存 在条件的查询
        /// </summary>
        public static List<ES_BIAnalyseDrillModel> GetList(ES_BIAnalyseDrillModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder(@"
                SELECT [DrillId]
                      ,[CId]
                      ,[Name]
                      ,[Type]
                      ,[Level1TableFldId]
                      ,[Level2TableFldId]
                      ,[Level3TableFldId]
                      ,[Level4TableFldId]
                      ,[CodeTableFldId]
                      ,[CodeRange]
                      ,[CodeShowTableFldId]
                      ,[KeyTableFldId]
                      ,[KeyParentTableFldId]
                      ,[KeyShowTableFldId]
                      ,[StdId]
                FROM [ES_BIAnalyseDrill] WHERE 1= 1");
            // Uses the same filter rules as Get, including ignoring Type and skipping values of 0
            // or less, but asks for every matching row.
            if (model != null)
            {
                if (model.DrillId > 0)
                {
                    strSql.Append(" AND [DrillId]=@DrillId ");
                }
                if (model.CId > 0)
                {
                    strSql.Append(" AND [CId]=@CId ");
                }
                if (!string.IsNullOrWhiteSpace(model.Name))
                {
                    strSql.Append(" AND [Name]=@Name ");
                }
                if (model.Level1TableFldId > 0)
                {
                    strSql.Append(" AND [Level1TableFldId]=@Level1TableFldId ");
                }
                if (model.Level2TableFldId > 0)
                {
                    strSql.Append(" AND [Level2TableFldId]=@Level2TableFldId ");
                }
                if (model.Level3TableFldId > 0)
                {
                    strSql.Append(" AND [Level3TableFldId]=@Level3TableFldId ");
                }
                if (model.Level4TableFldId > 0)
                {
                    strSql.Append(" AND [Level4TableFldId]=@Level4TableFldId ");
                }
                if (model.CodeTableFldId > 0)
                {
                    strSql.Append(" AND [CodeTableFldId]=@CodeTableFldId ");
                }
                if (!string.IsNullOrWhiteSpace(model.CodeRange))
                {
                    strSql.Append(" AND [CodeRange]=@CodeRange ");
                }
                if (model.CodeShowTableFldId > 0)
                {
                    strSql.Append(" AND [CodeShowTableFldId]=@CodeShowTableFldId ");
                }
                if (model.KeyTableFldId > 0)
                {
                    strSql.Append(" AND [KeyTableFldId]=@KeyTableFldId ");
                }
                if (model.KeyParentTableFldId > 0)
                {
                    strSql.Append(" AND [KeyParentTableFldId]=@KeyParentTableFldId ");
                }
                if (model.KeyShowTableFldId > 0)
                {
                    strSql.Append(" AND [KeyShowTableFldId]=@KeyShowTableFldId ");
                }
                if (model.StdId > 0)
                {
                    strSql.Append(" AND [StdId]=@StdId ");
                }
            }
            try
            {
                 // A null model leaves only "WHERE 1= 1", so all rows of the table are returned.
                 return DBWrapper.GetList<ES_BIAnalyseDrillModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseDrill.GetList,DrillId:" + model?.DrillId + "," + JsonConvert.SerializeObject(model), ex);
            }
            // After a failure an empty list is returned rather than null, so callers can iterate
            // without a null check. ES_ViewTableDAL.GetList returns null in the same case.
            return new List<ES_BIAnalyseDrillModel>();
        }
    }
}
