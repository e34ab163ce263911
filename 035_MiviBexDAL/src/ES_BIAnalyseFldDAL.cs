/*
 * Reads and writes rows of T_BI_ANALYSE_FIELD, keyed by AFId and grouped by CId, through static
 * DBWrapper calls that take hand-built SQL, with the model supplying each @ value. Update writes a
 * column set that depends on sentinel values in the model, so some fields are left unchanged.
 * Delete and DeleteByCId only set Status to 0. DeleteStatus then physically removes the rows for a
 * CId whose Status is 0, so calling DeleteByCId first and DeleteStatus second purges a whole
 * group. Get and GetList filter only on the fields that are set. Errors are logged and turned into
 * 0 or null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using MiviBex.Common;

namespace MiviBex.DAL
{
    /// <summary>
    /// 数据访问类:ES_BIAnalyseFld
    /// </summary>
    public class ES_BIAnalyseFldDAL
    {
        #region  BasicMethod

        public static int Add(ES_BIAnalyseFldModel model, string dbName)
        {
            // Stays 0 when AddModel throws, so 0 signals failure to the caller.
            int retVal = 0;
            StringBuilder strSql = new StringBuilder("INSERT INTO T_BI_ANALYSE_FIELD");
            strSql.Append("(DrillId,TableFldId,CId,Rename,DateGroupType,SumMode,FastCalMode,Axis,FormatType,FormatNum,FormatUnit,FormatPrefix,FormatSuffix,OrderType,OrderNum,Status)");
            strSql.Append(" VALUES");
            strSql.Append("(@DrillId,@TableFldId,@CId,@Rename,@DateGroupType,@SumMode,@FastCalMode,@Axis,@FormatType,@FormatNum,@FormatUnit,@FormatPrefix,@FormatSuffix,@OrderType,@OrderNum,@Status)");

            try
            {
                // Returns whatever AddModel yields; this method does not interpret it.
                retVal = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFldDAL Add model:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return retVal;
        }

        public static int Update(ES_BIAnalyseFldModel model, string dbName)
        {
            int retVal = 0;
            // Checked before the try block, so a null model throws to the caller instead of
            // returning 0.
            if (model == null)
            {
                throw new ArgumentNullException("model", "为null.");
            }
            StringBuilder strSql = new StringBuilder();
            strSql.Append("UPDATE T_BI_ANALYSE_FIELD SET ");
            // Each optional column is written only when the model holds a non-sentinel value.
            // DrillId, CId and OrderType need a value above 0, Rename must not be blank, and
            // DateGroupType, Axis, OrderNum and Status must be nonzero.
            if (model.DrillId > 0)
            {
                strSql.Append("DrillId=@DrillId,");
            }
            // TableFldId, SumMode, FastCalMode and the three Format text columns are always
            // written, so their current model values, including null or 0, overwrite stored ones.
            strSql.Append("TableFldId=@TableFldId,");
            if (model.CId > 0)
            {
                strSql.Append("CId=@CId,");
            }
            if (model.OrderType > 0)
            {
                strSql.Append("OrderType=@OrderType,");
            }
            if (!string.IsNullOrWhiteSpace(model.Rename))
            {
                strSql.Append("Rename=@Rename,");
            }
            if (model.DateGroupType != 0)
            {
                strSql.Append("DateGroupType=@DateGroupType,");
            }
            strSql.Append("SumMode=@SumMode,");
            strSql.Append("FastCalMode=@FastCalMode,");
            if (model.Axis != 0)
            {
                strSql.Append("Axis=@Axis,");
            }
            // The threshold here is -1, not 0, so FormatType and FormatNum can be set to 0 and are
            // skipped only when -1 or lower.
            if (model.FormatType > -1)
            {
                strSql.Append("FormatType=@FormatType,");
            }
            if (model.FormatNum > -1)
            {
                strSql.Append("FormatNum=@FormatNum,");
            }
            strSql.Append("FormatUnit=@FormatUnit,");
            strSql.Append("FormatPrefix=@FormatPrefix,");
            strSql.Append("FormatSuffix=@FormatSuffix,");
            if (model.OrderNum != 0)
            {
                strSql.Append("OrderNum=@OrderNum,");
            }
            // Because 0 is skipped, Update can never set Status to 0; UpdateStatus or Delete does
            // that.
            if (model.Status != 0)
            {
                strSql.Append("Status=@Status,");
            }
            // Removes the trailing comma. TableFldId is always appended, so the SET list is never
            // empty. Example: AFId=7 with Status=0 and FormatNum=-1 leaves Status and FormatNum
            // out and ends "...FormatSuffix=@FormatSuffix WHERE AFId=@AFId".
            strSql.Remove(strSql.Length - 1, 1);
            strSql.Append(" WHERE AFId=@AFId ");

            try
            {
                // Returns UpdateModel's integer, or 0 when it throws.
                retVal = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFldDAL Update model:" + model.AFId + ", model JSON:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return retVal;
        }
        /// <summary>
        /// 更新状态
        /// </summary>
        /// <param name="model"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public static int UpdateStatus(ES_BIAnalyseFldModel model, string dbName)
        {
            // Unlike Update, this writes any Status value, 0 included, for the model's AFId.
            string strSql = "UPDATE T_BI_ANALYSE_FIELD SET Status=@Status WHERE AFId=@AFId";

            try
            {
                // Runs through DeleteModel, and its integer result is returned as is.
                return DBWrapper.DeleteModel(strSql, dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFldDAL UpdateStatus model:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return 0;
        }

        /// <summary>
        /// 删除
        /// </summary>
        /// <param name="AFId"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public static int Delete(int AFId, string dbName)
        {
            // Soft delete: the row stays in the table with Status 0.
            string strSql = "UPDATE T_BI_ANALYSE_FIELD SET Status=0 WHERE AFId=@AFId";
            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new {
                    AFId = AFId
                });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFldDAL Delete AFId:" + AFId, ex);
            }
            return 0;
        }

        /// <summary>
        /// 删除
        /// </summary>
        /// <param name="CId"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public static int DeleteByCId(int CId, string dbName)
        {
            // Soft-deletes every field row of the given CId at once.
            string strSql = "UPDATE T_BI_ANALYSE_FIELD SET Status=0 WHERE CId=@CId";
            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new
                {
                    CId = CId
                });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFldDAL DeleteByCId CId:" + CId, ex);
            }
            return 0;
        }

        /// <summary>
        /// 删除
        /// </summary>
        /// <param name="CId"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public static int DeleteStatus(int CId, string dbName)
        {
            // Physically removes only rows of this CId whose Status is 0, meaning rows flagged by
            // Delete, DeleteByCId or UpdateStatus. Rows with any other status survive.
            string strSql = "DELETE FROM T_BI_ANALYSE_FIELD WHERE CId=@CId and Status=0";
            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new
                {
                    CId = CId
                });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFldDAL DeleteStatus CId:" + CId, ex);
            }
            return 0;
        }
        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BIAnalyseFldModel Get(int AFId, string dbName)
        {
            // An AFId of 0 or less adds no filter in the overload below, so the lookup runs
            // unfiltered.
            return Get(new ES_BIAnalyseFldModel() { AFId = AFId }, dbName);
        }

        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BIAnalyseFldModel Get(ES_BIAnalyseFldModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder("SELECT * FROM T_BI_ANALYSE_FIELD WHERE 1=1 ");

            if (model != null)
            {
                // Numeric fields filter only when above 0 and text fields only when not blank.
                // Zero, negative, null or whitespace values never narrow the result.
                if (model.AFId > 0)
                {
                    strSql.Append(" AND AFId=@AFId");
                }
                if (model.DrillId > 0)
                {
                    strSql.Append(" AND DrillId=@DrillId");
                }
                if (model.TableFldId > 0)
                {
                    strSql.Append(" AND TableFldId=@TableFldId");
                }
                if (model.CId > 0)
                {
                    strSql.Append(" AND CId=@CId");
                }
                if (!string.IsNullOrWhiteSpace(model.Rename))
                {
                    strSql.Append(" AND Rename=@Rename");
                }
                if (model.DateGroupType > 0)
                {
                    strSql.Append(" AND DateGroupType=@DateGroupType");
                }
                if (model.SumMode > 0)
                {
                    strSql.Append(" AND SumMode=@SumMode");
                }
                if (model.FastCalMode > 0)
                {
                    strSql.Append(" AND FastCalMode=@FastCalMode");
                }
                if (model.Axis > 0)
                {
                    strSql.Append(" AND Axis=@Axis");
                }
                // FormatType and FormatNum of 0 are not filters here, although Update does write 0
                // for them.
                if (model.FormatType > 0)
                {
                    strSql.Append(" AND FormatType=@FormatType");
                }
                if (model.FormatNum > 0)
                {
                    strSql.Append(" AND FormatNum=@FormatNum");
                }
                if (!string.IsNullOrWhiteSpace(model.FormatUnit))
                {
                    strSql.Append(" AND FormatUnit=@FormatUnit");
                }
                if (!string.IsNullOrWhiteSpace(model.FormatPrefix))
                {
                    strSql.Append(" AND FormatPrefix=@FormatPrefix");
                }
                if (!string.IsNullOrWhiteSpace(model.FormatSuffix))
                {
                    strSql.Append(" AND FormatSuffix=@FormatSuffix");
                }
                if (model.OrderNum > 0)
                {
                    strSql.Append(" AND OrderNum=@OrderNum");
                }
                // Status filters only when positive, so leaving it 0 returns soft-deleted rows
                // alongside active ones, and rows with Status 0 cannot be selected on their own.
                if (model.Status > 0)
                {
                    strSql.Append(" AND Status=@Status");
                }
            }

            try
            {
                return DBWrapper.GetModel<ES_BIAnalyseFldModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFldDAL Get model:" + model?.AFId + ", model JSON:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // Null here follows a logged exception from GetModel.
            return null;
        }
        /// <summary>
        /// 获得数据列表
        /// </summary>
        public static List<ES_BIAnalyseFldModel> GetList(ES_BIAnalyseFldModel model, string dbName)
        {
            // Builds the same optional filters as Get, with the same rule that zero, negative or
            // blank values are ignored.
            StringBuilder strSql = new StringBuilder("SELECT * FROM T_BI_ANALYSE_FIELD WHERE 1=1 ");
            if (model != null)
            {
                if (model.AFId > 0)
                {
                    strSql.Append(" AND AFId=@AFId");
                }
                if (model.DrillId > 0)
                {
                    strSql.Append(" AND DrillId=@DrillId");
                }
                if (model.TableFldId > 0)
                {
                    strSql.Append(" AND TableFldId=@TableFldId");
                }
                if (model.CId > 0)
                {
                    strSql.Append(" AND CId=@CId");
                }
                if (!string.IsNullOrWhiteSpace(model.Rename))
                {
                    strSql.Append(" AND Rename=@Rename");
                }
                if (model.DateGroupType > 0)
                {
                    strSql.Append(" AND DateGroupType=@DateGroupType");
                }
                if (model.SumMode > 0)
                {
                    strSql.Append(" AND SumMode=@SumMode");
                }
                if (model.FastCalMode > 0)
                {
                    strSql.Append(" AND FastCalMode=@FastCalMode");
                }
                if (model.Axis > 0)
                {
                    strSql.Append(" AND Axis=@Axis");
                }
                if (model.FormatType > 0)
                {
                    strSql.Append(" AND FormatType=@FormatType");
                }
                if (model.FormatNum > 0)
                {
                    strSql.Append(" AND FormatNum=@FormatNum");
                }
                if (!string.IsNullOrWhiteSpace(model.FormatUnit))
                {
                    strSql.Append(" AND FormatUnit=@FormatUnit");
                }
                if (!string.IsNullOrWhiteSpace(model.FormatPrefix))
                {
                    strSql.Append(" AND FormatPrefix=@FormatPrefix");
                }
                if (!string.IsNullOrWhiteSpace(model.FormatSuffix))
                {
                    strSql.Append(" AND FormatSuffix=@FormatSuffix");
                }
                if (model.OrderNum > 0)
                {
                    strSql.Append(" AND OrderNum=@OrderNum");
                }
                if (model.Status > 0)
                {
                    strSql.Append(" AND Status=@Status");
                }
            }

            try
            {
                return DBWrapper.GetList<ES_BIAnalyseFldModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFldDAL GetList model:" + model?.AFId + ", model JSON:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // Returned only after a logged exception, so callers get null rather than an empty
            // list on failure.
            return null;
        }
        #endregion  BasicMethod
    }
}
