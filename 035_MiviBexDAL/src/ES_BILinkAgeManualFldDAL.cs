/*
 * Reads and writes rows of the ES_BILinkAgeManualFld table, which holds field pairs (TableFldId,
 * DesTableFldId) tied to a manual by ManualId. Every operation builds parameterized SQL, binds the
 * model or an anonymous object, and passes it to Common.DBWrapper. Database errors are logged with
 * the serialized model and swallowed, so callers see 0 or null. As in the manual table's methods,
 * 0 values mean "not given" for both updates and filters. ManualId also serves as the key for
 * update and delete, so those act on every field row of a manual at once.
 */
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace MiviBex.DAL
{
    public class ES_BILinkAgeManualFldDAL
    {
        #region Add
        /// <summary>
        /// 增加一条QzBl数据
        /// </summary>
        public static int Add(ES_BILinkAgeManualFldModel model, string dbName)
        {
            int i = 0;
            StringBuilder strSql = new StringBuilder();
            strSql.Append("insert into ES_BILinkAgeManualFld(");
            strSql.Append(" ManualId, TableFldId, DesTableFldId )");
            strSql.Append(" values (");
            strSql.Append(" @ManualId, @TableFldId, @DesTableFldId)");
            // The trailing select returns the new row's identity from the same scope. A failed
            // insert leaves i at 0.
            strSql.Append(";select CAST(scope_identity() as int)");
            try
            {
                i = Common.DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                Common.LogHelper.Error($"操作失败，对应ManualId：{model.ManualId}，参数为：{Newtonsoft.Json.JsonConvert.SerializeObject(model)}", ex);
            }
            return i;
        }

        #endregion

        #region Update
        /// <summary>
        /// 更新信息
        /// </summary>
        public static int Update(ES_BILinkAgeManualFldModel model, string dbName)
        {
            int i = 0;
            if (model == null)
            {
                throw new ArgumentNullException("model", "the model is null");
            }
            StringBuilder strSql = new StringBuilder();
            strSql.Append("update ES_BILinkAgeManualFld set ");
            // ManualId is both a SET column and the WHERE key, so a non-zero ManualId is written
            // back onto the rows it already matched.
            if (model.ManualId != 0)
            {
                strSql.Append(" ManualId=@ManualId,");
            }
            if (model.TableFldId != 0)
            {
                strSql.Append(" TableFldId=@TableFldId,");
            }
            // A 0 value skips the column, so no field id can be updated to 0 here.
            if (model.DesTableFldId != 0)
            {
                strSql.Append(" DesTableFldId=@DesTableFldId,");
            }
            // Removes the comma that ends the last appended clause before the WHERE is added.
            strSql.Remove(strSql.Length - 1, 1);
            // Matching on ManualId means every field row of that manual receives the same
            // TableFldId and DesTableFldId.
            strSql.Append(" where ManualId=@ManualId");
            try
            {
                i = Common.DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                Common.LogHelper.Error($"操作失败，对应ManualId：{model.ManualId}，参数为：{Newtonsoft.Json.JsonConvert.SerializeObject(model)}", ex);
            }
            return i;
        }
        #endregion

        #region Delete
        /// <summary>
        /// 删除一条数据
        /// </summary>
        public static int Delete(int ManualId, string dbName)
        {
            // Deletes all field rows belonging to the manual, not a single field row.
            string strSql = "delete from ES_BILinkAgeManualFld where ManualId = @ManualId";
            try
            {
                // The DeleteModel result is passed through; on an exception 0 is returned after
                // logging.
                return Common.DBWrapper.DeleteModel(strSql, dbName, new { ManualId });
            }
            catch (Exception ex)
            {
                Common.LogHelper.Error("操作失败，对应ManualId：" + ManualId, ex);
            }
            return 0;
        }
        #endregion

        #region Get
        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BILinkAgeManualFldModel Get(int ManualId, string dbName)
        {
            // Returns one field row of the given manual. A ManualId of 0 or less applies no filter
            // at all.
            return Get(new ES_BILinkAgeManualFldModel { ManualId = ManualId }, dbName);
        }


        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BILinkAgeManualFldModel Get(ES_BILinkAgeManualFldModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append("select  top 1 * from ES_BILinkAgeManualFld ");
            // "1=1" lets every optional filter be appended with AND. With a null model, the first
            // row of the table is returned.
            strSql.Append(" where 1=1");
            if (model != null)
            {
                if (model.ManualId > 0)
                    strSql.Append(" AND ManualId = @ManualId ");

                if (model.TableFldId > 0)
                    strSql.Append(" AND TableFldId = @TableFldId ");

                if (model.DesTableFldId > 0)
                    strSql.Append(" AND DesTableFldId = @DesTableFldId ");
            }
            try
            {
                // With top 1 and no ORDER BY, which of several matching rows is returned is left
                // to the database.
                return Common.DBWrapper.GetModel<ES_BILinkAgeManualFldModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                Common.LogHelper.Error($"操作失败，对应ManualId：{model.ManualId}，参数为：{Newtonsoft.Json.JsonConvert.SerializeObject(model)}", ex);
            }
            return null;
        }

        /// <summary>
        /// 获取数据列表
        /// </summary>
        public static List<ES_BILinkAgeManualFldModel> GetList(ES_BILinkAgeManualFldModel model, string dbName)
        {
            // Unlike the manual table's GetList, this is a single-table query with no grouping, so
            // each row maps to one model.
            StringBuilder strSql = new StringBuilder("select MLinkAgeFld.* from ES_BILinkAgeManualFld AS MLinkAgeFld where 1=1");

            if (model != null)
            {
                // Filters apply only to positive ids. Example: ManualId 7 and TableFldId 0 returns
                // every field row of manual 7.
                if (model.ManualId > 0)
                    strSql.Append(" AND ManualId = @ManualId ");

                if (model.TableFldId > 0)
                    strSql.Append(" AND TableFldId = @TableFldId ");

                if (model.DesTableFldId > 0)
                    strSql.Append(" AND DesTableFldId = @DesTableFldId ");
            }
            try
            {
                // A null model adds no filter, and the whole table is listed. Null is returned
                // only after a logged failure.
                return Common.DBWrapper.GetList<ES_BILinkAgeManualFldModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                Common.LogHelper.Error($"获取列表失败，对应ManualId：{model.ManualId}，参数为：{Newtonsoft.Json.JsonConvert.SerializeObject(model)}", ex);
            }
            return null;
        }




        #endregion
    }
}
