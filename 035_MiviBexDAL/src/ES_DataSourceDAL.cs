/*
 * Looks up data-source definitions in ES_DataSource, which hold connection settings such as host,
 * port, user, password and database. Get narrows its select with one equality condition for each
 * populated field of a template model and passes the query to DBWrapper.GetModel. GetList fetches
 * every row without filters. Both methods catch exceptions, log them and return null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using MiviBex.Common;
using Dapper;

namespace MiviBex.DAL
{
    /// <summary>
    /// 数据源定义访问类
    /// </summary>
    public class ES_DataSourceDAL
    {
        /// <summary>
        /// 得到一个模型
        /// </summary>
        /// <param name="model">模型对象</param>
        /// <param name="dbName">数据库串名</param>
        /// <returns>模型对象</returns>
        public static ES_DataSourceModel Get(ES_DataSourceModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder("select DsId, DsName, DsType, DbmsType, DataSrc, Port, UId, Pwd, Db, LnkServerName, SubType, SupportTrans, Remark, State, JoinType from ES_DataSource where 1=1 ");

            // A field joins the filter only when it is above 0 or, for strings, not null or
            // whitespace. For example, a model with DsId 0 and DsName "Main" yields "... where 1=1
            // and DsName=@DsName". Remark is never used as a filter.
            if (model != null)
            {
                if (model.DsId > 0)
                {
                    strSql.Append(" and DsId=@DsId");
                }
                if (!string.IsNullOrWhiteSpace(model.DsName))
                {
                    strSql.Append(" and DsName=@DsName");
                }
                if (model.DsType > 0)
                {
                    strSql.Append(" and DsType=@DsType");
                }
                if (model.DbmsType > 0)
                {
                    strSql.Append(" and DbmsType=@DbmsType");
                }
                if (!string.IsNullOrWhiteSpace(model.DataSrc))
                {
                    strSql.Append(" and DataSrc=@DataSrc");
                }
                if (model.Port > 0)
                {
                    strSql.Append(" and Port=@Port");
                }
                if (!string.IsNullOrWhiteSpace(model.UId))
                {
                    strSql.Append(" and UId=@UId");
                }
                // A Pwd value that is set is matched by exact equality against the stored column.
                if (!string.IsNullOrWhiteSpace(model.Pwd))
                {
                    strSql.Append(" and Pwd=@Pwd");
                }
                if (!string.IsNullOrWhiteSpace(model.Db))
                {
                    strSql.Append(" and Db=@Db");
                }
                if (!string.IsNullOrWhiteSpace(model.LnkServerName))
                {
                    strSql.Append(" and LnkServerName=@LnkServerName");
                }
                if (model.SubType > 0)
                {
                    strSql.Append(" and SubType=@SubType");
                }
                if (model.SupportTrans > 0)
                {
                    strSql.Append(" and SupportTrans=@SupportTrans");
                }
                // Because 0 counts as unset, rows whose State, SupportTrans or JoinType is 0
                // cannot be singled out by that value through this method.
                if (model.State > 0)
                {
                    strSql.Append(" and State=@State");
                }
                if (model.JoinType > 0)
                {
                    strSql.Append(" and JoinType=@JoinType");
                }
            }

            try
            {
                return DBWrapper.GetModel<ES_DataSourceModel>(strSql.ToString(), dbName, model);
            }
            catch (System.Exception err)
            {
                // Unlike the other classes, the model is not serialized here, which keeps Pwd out
                // of the log.
                LogHelper.Error("查询 DsId=" + model?.DsId + " 时发生错误 ", err);
            }

            return null;
        }

        /// <summary>
        /// 查询符合条件的记录
        /// </summary>
        /// <param name="dbName">数据库串名</param>
        /// <returns>数据实体集</returns>
        public static List<ES_DataSourceModel> GetList(string dbName)
        {
            StringBuilder strSql = new StringBuilder("select DsId, DsName, DsType, DbmsType, DataSrc, Port, UId, Pwd, Db, LnkServerName, SubType, SupportTrans, Remark, State, JoinType from ES_DataSource where 1=1 ");

            try
            {
                // No parameter object is needed because the SQL has no placeholders. Every row
                // comes back with the full column list, Pwd included.
                return DBWrapper.GetList<ES_DataSourceModel>(strSql.ToString(), dbName, null);
            }
            catch (System.Exception err)
            {
                LogHelper.Error("查询记录列表时发生错误", err);
            }
            // null means the query threw and the error was logged.
            return null;
        }
    }
}
