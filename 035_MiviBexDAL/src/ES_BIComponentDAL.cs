/*
 * Reads and writes rows of the ES_BIComponent table through DBWrapper, and also runs an arbitrary
 * SQL text into a DataTable. Each method builds a parameterized SQL string, and DBWrapper binds
 * its @-names from the model or anonymous object passed with it. Update and the two query methods
 * share one rule: an integer field of 0 (or not above 0 when querying) and a null or blank string
 * count as "not given", so they are left out of the SET list or the WHERE filter. Failures are
 * caught, logged through LogHelper, and returned as 0 or null instead of propagating, except that
 * Update throws for a null model before it builds any SQL. The methods are static and keep no
 * state between calls, so no call order is required.
 */
#pragma warning disable
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;

namespace MiviBex.DAL
{
    /// <summary>
    /// The dbName each method takes is passed unchanged to DBWrapper, and the same model instance
    /// serves both as the filter or row data and as the parameter source.
    /// </summary>
    public class ES_BIComponentDAL
    {
        /// <summary>
        /// 新增
        /// </summary>
        /// <param name="model"></param>
        /// <param name="dbName"></param>
        /// <returns>0为失败或异常</returns>
        public static int Add(ES_BIComponentModel model, string dbName)
        {
            // Stays 0 if the insert throws, which is how the caller tells a failure apart from a
            // new key.
            int result = 0;

            // The column list and the Values list must keep the same count and order. Id and CId
            // are not in either list, so the database supplies their values.
            StringBuilder sql = new StringBuilder(@"Insert Into ES_BIComponent(Title,TitleHtml,ParentCId,BGColor,HintStyle,ObjId,Interval,SQLTxt,Type,StaticType,StaticTxt,StaticPic,StaticPicJump,StaticPageURL,StaticButtonType,StaticButtonPic,StaticButtonTheme,StaticButtonClick,StaticButtonJumpUrl,FilterType,FilterTableId,FilterTableFldIds,CreateTime,ChartType,ChartStyle,ChartColor,ChartSize,ChartFontColor,Margin,TableId) ");
            sql.Append(@"Values(@Title,@TitleHtml,@ParentCId,@BGColor,@HintStyle,@ObjId,@Interval,@SQLTxt,@Type,@StaticType,@StaticTxt,@StaticPic,@StaticPicJump,@StaticPageURL,@StaticButtonType,@StaticButtonPic,@StaticButtonTheme,@StaticButtonClick,@StaticButtonJumpUrl,@FilterType,@FilterTableId,@FilterTableFldIds,@CreateTime,@ChartType,@ChartStyle,@ChartColor,@ChartSize,@ChartFontColor,@Margin,@TableId);");
            // LAST_INSERT_ID() returns the auto-increment value generated by the insert on the
            // same connection. It is appended to the same batch so that one call both inserts the
            // row and returns the new key.
            sql.Append("Select LAST_INSERT_ID();");

            try
            {
                // Any exception from running the batch or from the conversion is caught below,
                // which leaves result at 0.
                result = (int)DBWrapper.AddModel(sql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The whole model is serialized into the log, including long fields such as SQLTxt
                // and StaticTxt. CId at this point is whatever the caller set, because the
                // database assigns the real key.
                LogHelper.Error("新增 BI组件表记录失败。CId:" + model.CId + "，传入的对象值：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }

            return result;
        }

        /// <summary>
        /// 更新
        /// </summary>
        /// <param name="model"></param>
        /// <param name="dbName"></param>
        /// <returns>0为失败或异常</returns>
        public static int Update(ES_BIComponentModel model, string dbName)
        {
            // Holds what DBWrapper.UpdateModel returns, or 0 when the update throws.
            int result = 0;
            // Every condition below reads a member of model, so this check has to come before the
            // SQL is built.
            if (model == null)
            {
                throw new ArgumentNullException("model", "传入的对象值有误！");
            }

            StringBuilder sql = new StringBuilder();
            sql.Append("Update ES_BIComponent Set ");
            // A guarded column keeps its stored value when the model holds the default. This lets
            // a partly filled model update only some fields, but it also means such a column can
            // never be set back to 0 or blank through this method.
            if (model.TableId != 0)
            {
                sql.Append("TableId=@TableId,");
            }
            if (model.ObjId != 0)
            {
                sql.Append("ObjId=@ObjId,");
            }
            // Unguarded columns (Title, TitleHtml, ParentCId, BGColor, SQLTxt, StaticTxt,
            // CreateTime, ChartFontColor) are always written. For example, a model with only CId=5
            // and Title="Sales" also writes a null TitleHtml, a ParentCId of 0, and so on.
            sql.Append("Title=@Title,");
            sql.Append("TitleHtml=@TitleHtml,");
            sql.Append("ParentCId=@ParentCId,");
            sql.Append("BGColor=@BGColor,");
            // IsNullOrWhiteSpace treats "  " the same as null, so a whitespace-only value leaves
            // the column unchanged rather than overwriting it.
            if (!string.IsNullOrWhiteSpace(model.HintStyle))
            {
                sql.Append("HintStyle=@HintStyle,");
            }
            if (model.Interval != 0)
            {
                sql.Append("Interval=@Interval,");
            }
            sql.Append("SQLTxt=@SQLTxt,");
            if (model.Type != 0)
            {
                sql.Append("Type=@Type,");
            }
            if (model.StaticType != 0)
            {
                sql.Append("StaticType=@StaticType,");
            }
            sql.Append("StaticTxt=@StaticTxt,");
            if (!string.IsNullOrWhiteSpace(model.StaticPic))
            {
                sql.Append("StaticPic=@StaticPic,");
            }
            if (!string.IsNullOrWhiteSpace(model.StaticPicJump))
            {
                sql.Append("StaticPicJump=@StaticPicJump,");
            }
            if (!string.IsNullOrWhiteSpace(model.StaticPageURL))
            {
                sql.Append("StaticPageURL=@StaticPageURL,");
            }
            if (model.StaticButtonType != 0)
            {
                sql.Append("StaticButtonType=@StaticButtonType,");
            }
            if (!string.IsNullOrWhiteSpace(model.StaticButtonPic))
            {
                sql.Append("StaticButtonPic=@StaticButtonPic,");
            }
            if (model.StaticButtonTheme != 0)
            {
                sql.Append("StaticButtonTheme=@StaticButtonTheme,");
            }
            if (model.StaticButtonClick != 0)
            {
                sql.Append("StaticButtonClick=@StaticButtonClick,");
            }
            if (!string.IsNullOrWhiteSpace(model.StaticButtonJumpUrl))
            {
                sql.Append("StaticButtonJumpUrl=@StaticButtonJumpUrl,");
            }

            if (model.FilterType != 0)
            {
                sql.Append("FilterType=@FilterType,");
            }
            if (model.FilterTableId != 0)
            {
                sql.Append("FilterTableId=@FilterTableId,");
            }
            if (!string.IsNullOrWhiteSpace(model.FilterTableFldIds))
            {
                sql.Append("FilterTableFldIds=@FilterTableFldIds,");
            }

            // CreateTime is always overwritten, so the caller must carry the original value in the
            // model or the stored time will be replaced.
            sql.Append("CreateTime=@CreateTime,");
            if (model.ChartType != 0)
            {
                sql.Append("ChartType=@ChartType,");
            }
            if (model.ChartStyle != 0)
            {
                sql.Append("ChartStyle=@ChartStyle,");
            }
            if (!string.IsNullOrWhiteSpace(model.ChartColor))
            {
                sql.Append("ChartColor=@ChartColor,");
            }
            if (!string.IsNullOrWhiteSpace(model.ChartSize))
            {
                sql.Append("ChartSize=@ChartSize,");
            }
            sql.Append("ChartFontColor=@ChartFontColor,");
            if (!string.IsNullOrWhiteSpace(model.Margin))//前台编辑安全界面的组件时，未传递Margin属性导致被更新为NULL空值
            {
                sql.Append("Margin=@Margin,");
            }
            // At least the unconditional assignments are always present, so the SET list is never
            // empty and always ends in a comma. For example, "...ChartFontColor=@ChartFontColor,"
            // becomes "...ChartFontColor=@ChartFontColor" before the Where clause is added.
            sql.Remove(sql.Length - 1, 1);//去掉多出的最后一个逗号
            // CId is the only key used. A model whose CId is 0 changes only rows stored with CId
            // 0.
            sql.Append(" Where CId=@CId");
            try
            {
                result = DBWrapper.UpdateModel(sql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("更新 BI组件表记录失败。CId" + model.CId + "，传入的对象值：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }

            return result;
        }

        /// <summary>
        /// 删除实体
        /// </summary>
        /// <param name="CId"></param>
        /// <param name="dbName"></param>
        /// <returns>0为失败或异常</returns>
        public static int Delete(int CId, string dbName)
        {
            // The @CId placeholder is bound from the anonymous object's CId property, so the
            // property name must match it exactly.
            string sql = @"Delete From ES_BIComponent Where CId=@CId";
            try
            {
                return DBWrapper.DeleteModel(sql, dbName, new { CId = CId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("删除 BI组件表记录失败。CId:" + CId, ex);
            }

            // Reached only after a logged exception.
            return 0;
        }

        /// <summary>
        /// 获取实体
        /// </summary>
        /// <param name="CId"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public static ES_BIComponentModel Get(int CId, string dbName)
        {
            // Only CId is set on the probe model, so the filter becomes just "and CId=@CId". A CId
            // of 0 or below adds no filter at all, and the query then runs over the whole table.
            return Get(new ES_BIComponentModel() { CId = CId }, dbName);
        }

        /// <summary>
        /// 获取实体
        /// </summary>
        /// <param name="model"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public static ES_BIComponentModel Get(ES_BIComponentModel model, string dbName)
        {

            // "Where 1=1" lets every optional filter begin with "and", whether or not an earlier
            // one was added. The trailing space on each fragment keeps clauses from running
            // together. CreateTime is selected but never used as a filter.
            StringBuilder sql = new StringBuilder(@"Select Id,CId,TableId,ObjId,Title,TitleHtml,ParentCId,BGColor,HintStyle,Interval,SQLTxt,Type,StaticType,StaticTxt,StaticPic,StaticPicJump,StaticPageURL,StaticButtonType,StaticButtonPic,StaticButtonTheme,StaticButtonClick,StaticButtonJumpUrl,FilterType,FilterTableId,FilterTableFldIds,CreateTime,ChartType,ChartStyle,ChartColor,ChartSize,ChartFontColor,Margin From ES_BIComponent Where 1=1 ");
            // A null model adds no filters, and null is passed to DBWrapper as the parameter
            // source.
            if (model != null)
            {
                // Integer fields filter only when above 0, so negative values are ignored too. For
                // example, a model with ParentCId=3 and Type=2 gives "... Where 1=1 and
                // ParentCId=@ParentCId and Type=@Type ".
                if (model.CId > 0)
                    sql.Append(@"and CId=@CId ");
                if (model.TableId > 0)
                    sql.Append(@"and TableId=@TableId ");
                if (model.ObjId > 0)
                    sql.Append(@"and ObjId=@ObjId ");
                if (!string.IsNullOrWhiteSpace(model.Title))
                    sql.Append(@"and Title=@Title ");
                if (!string.IsNullOrWhiteSpace(model.TitleHtml))
                    sql.Append(@"and TitleHtml=@TitleHtml ");
                if (model.ParentCId > 0)
                    sql.Append(@"and ParentCId=@ParentCId ");
                if (!string.IsNullOrWhiteSpace(model.BGColor))
                    sql.Append(@"and BGColor=@BGColor ");
                if (!string.IsNullOrWhiteSpace(model.HintStyle))
                    sql.Append(@"and HintStyle=@HintStyle ");
                if (model.Interval > 0)
                    sql.Append(@"and Interval=@Interval ");
                if (!string.IsNullOrWhiteSpace(model.SQLTxt))
                    sql.Append(@"and SQLTxt=@SQLTxt ");
                if (model.Type > 0)
                    sql.Append(@"and Type=@Type ");
                if (model.StaticType > 0)
                    sql.Append(@"and StaticType=@StaticType ");
                if (!string.IsNullOrWhiteSpace(model.StaticTxt))
                    sql.Append(@"and StaticTxt=@StaticTxt ");
                if (!string.IsNullOrWhiteSpace(model.StaticPic))
                    sql.Append(@"and StaticPic=@StaticPic ");
                if (!string.IsNullOrWhiteSpace(model.StaticPicJump))
                    sql.Append(@"and StaticPicJump=@StaticPicJump ");
                if (!string.IsNullOrWhiteSpace(model.StaticPageURL))
                    sql.Append(@"and StaticPageURL=@StaticPageURL ");
                if (model.StaticButtonType > 0)
                    sql.Append(@"and StaticButtonType=@StaticButtonType ");
                if (!string.IsNullOrWhiteSpace(model.StaticButtonPic))
                    sql.Append(@"and StaticButtonPic=@StaticButtonPic ");
                if (model.StaticButtonTheme > 0)
                    sql.Append(@"and StaticButtonTheme=@StaticButtonTheme ");
                if (model.StaticButtonClick > 0)
                    sql.Append(@"and StaticButtonClick=@StaticButtonClick ");
                if (!string.IsNullOrWhiteSpace(model.StaticButtonJumpUrl))
                    sql.Append(@"and StaticButtonJumpUrl=@StaticButtonJumpUrl ");
                if (model.FilterType > 0)
                    sql.Append(@"and FilterType=@FilterType ");
                if (model.FilterTableId > 0)
                    sql.Append(@"and FilterTableId=@FilterTableId ");
                if (!string.IsNullOrWhiteSpace(model.FilterTableFldIds))
                    sql.Append(@"and FilterTableFldIds=@FilterTableFldIds ");
                if (model.ChartType > 0)
                    sql.Append(@"and ChartType=@ChartType ");
                if (model.ChartStyle > 0)
                    sql.Append(@"and ChartStyle=@ChartStyle ");
                if (!string.IsNullOrWhiteSpace(model.ChartColor))
                    sql.Append(@"and ChartColor=@ChartColor ");
                if (!string.IsNullOrWhiteSpace(model.ChartSize))
                    sql.Append(@"and ChartSize=@ChartSize ");
                if (!string.IsNullOrWhiteSpace(model.ChartFontColor))
                    sql.Append(@"and ChartFontColor=@ChartFontColor ");
                if (!string.IsNullOrWhiteSpace(model.Margin))
                    sql.Append(@"and Margin=@Margin ");
            }
            try
            {
                // No ORDER BY is given, so when several rows match the filter, the SQL fixes no
                // order among them.
                return DBWrapper.GetModel<ES_BIComponentModel>(sql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The null-conditional model?.CId keeps this log line from throwing when the model
                // is null.
                LogHelper.Error("查询 BI组件表记录失败。CId:" + model?.CId + ",查询条件:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }

            // After a logged failure the caller receives null.
            return null;
        }

        /// <summary>
        /// 根据实体查询列表
        /// </summary>
        /// <param name="model"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public static List<ES_BIComponentModel> GetList(ES_BIComponentModel model, string dbName)
        {

            // The filter building repeats the one in Get line for line. Both must be changed
            // together, or the same model would match different rows in the single and list
            // lookups.
            StringBuilder sql = new StringBuilder(@"Select Id,CId,TableId,ObjId,Title,TitleHtml,ParentCId,BGColor,HintStyle,Interval,SQLTxt,Type,StaticType,StaticTxt,StaticPic,StaticPicJump,StaticPageURL,StaticButtonType,StaticButtonPic,StaticButtonTheme,StaticButtonClick,StaticButtonJumpUrl,FilterType,FilterTableId,FilterTableFldIds,CreateTime,ChartType,ChartStyle,ChartColor,ChartSize,ChartFontColor,Margin From ES_BIComponent Where 1=1 ");
            if (model != null)
            {
                if (model.CId > 0)
                    sql.Append(@"and CId=@CId ");
                if (model.TableId > 0)
                    sql.Append(@"and TableId=@TableId ");
                if (model.ObjId > 0)
                    sql.Append(@"and ObjId=@ObjId ");
                if (!string.IsNullOrWhiteSpace(model.Title))
                    sql.Append(@"and Title=@Title ");
                if (!string.IsNullOrWhiteSpace(model.TitleHtml))
                    sql.Append(@"and TitleHtml=@TitleHtml ");
                if (model.ParentCId > 0)
                    sql.Append(@"and ParentCId=@ParentCId ");
                if (!string.IsNullOrWhiteSpace(model.BGColor))
                    sql.Append(@"and BGColor=@BGColor ");
                if (!string.IsNullOrWhiteSpace(model.HintStyle))
                    sql.Append(@"and HintStyle=@HintStyle ");
                if (model.Interval > 0)
                    sql.Append(@"and Interval=@Interval ");
                if (!string.IsNullOrWhiteSpace(model.SQLTxt))
                    sql.Append(@"and SQLTxt=@SQLTxt ");
                if (model.Type > 0)
                    sql.Append(@"and Type=@Type ");
                if (model.StaticType > 0)
                    sql.Append(@"and StaticType=@StaticType ");
                if (!string.IsNullOrWhiteSpace(model.StaticTxt))
                    sql.Append(@"and StaticTxt=@StaticTxt ");
                if (!string.IsNullOrWhiteSpace(model.StaticPic))
                    sql.Append(@"and StaticPic=@StaticPic ");
                if (!string.IsNullOrWhiteSpace(model.StaticPicJump))
                    sql.Append(@"and StaticPicJump=@StaticPicJump ");
                if (!string.IsNullOrWhiteSpace(model.StaticPageURL))
                    sql.Append(@"and StaticPageURL=@StaticPageURL ");
                if (model.StaticButtonType > 0)
                    sql.Append(@"and StaticButtonType=@StaticButtonType ");
                if (!string.IsNullOrWhiteSpace(model.StaticButtonPic))
                    sql.Append(@"and StaticButtonPic=@StaticButtonPic ");
                if (model.StaticButtonTheme > 0)
                    sql.Append(@"and StaticButtonTheme=@StaticButtonTheme ");
                if (model.StaticButtonClick > 0)
                    sql.Append(@"and StaticButtonClick=@StaticButtonClick ");
                if (!string.IsNullOrWhiteSpace(model.StaticButtonJumpUrl))
                    sql.Append(@"and StaticButtonJumpUrl=@StaticButtonJumpUrl ");
                if (model.FilterType > 0)
                    sql.Append(@"and FilterType=@FilterType ");
                if (model.FilterTableId > 0)
                    sql.Append(@"and FilterTableId=@FilterTableId ");
                if (!string.IsNullOrWhiteSpace(model.FilterTableFldIds))
                    sql.Append(@"and FilterTableFldIds=@FilterTableFldIds ");
                if (model.ChartType > 0)
                    sql.Append(@"and ChartType=@ChartType ");
                if (model.ChartStyle > 0)
                    sql.Append(@"and ChartStyle=@ChartStyle ");
                if (!string.IsNullOrWhiteSpace(model.ChartColor))
                    sql.Append(@"and ChartColor=@ChartColor ");
                if (!string.IsNullOrWhiteSpace(model.ChartSize))
                    sql.Append(@"and ChartSize=@ChartSize ");
                if (!string.IsNullOrWhiteSpace(model.ChartFontColor))
                    sql.Append(@"and ChartFontColor=@ChartFontColor ");
                if (!string.IsNullOrWhiteSpace(model.Margin))
                    sql.Append(@"and Margin=@Margin ");
            }
            try
            {
                // The model serves both as the filter values and as the parameter source, so every
                // @-name appended above must exist as a member of the model.
                return DBWrapper.GetList<ES_BIComponentModel>(sql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("查询 BI组件表列表记录失败。CId:" + model?.CId + ",查询条件:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }

            // A failure yields null rather than a list, so callers must check for null before
            // iterating.
            return null;
        }

        /// <summary>
        /// Runs the given SQL text through DBWrapper.ExecuteReader and copies the result into a
        /// DataTable named tabelName. Failure is reported through both a null return and errMsg.
        /// </summary>
        public static DataTable GetTable(string tabelName, string sql, string dbName, ES_SesLogModel user, ref string errMsg)
        {
            try
            {
                // The using block disposes the reader once Load finishes, including on the return
                // from inside the block. DataTable.Load consumes only the first result set the
                // reader offers.
                using (IDataReader dr = DBWrapper.ExecuteReader(sql, dbName, tabelName).CreateDataReader())
                {
                    var dt = new DataTable(tabelName);
                    dt.Load(dr);
                    return dt;
                }
            }
            catch (Exception ex)
            {
                // errMsg is written only on failure. On success it keeps whatever value the caller
                // passed in.
                errMsg = ex.Message;
                LogHelper.Error("执行查询SQL：" + tabelName + " 失败，SQL：" + sql, ex);
                return null;
            }
        }
    }
}
