/*
 * Reads and writes rows of ES_AclDept, which pair a DeptId with an ObjId under an AuthId key. Each
 * static method builds one SQL string and passes it to DBWrapper together with the connection name
 * and a parameter object. The lookups grow a "where 1=1" clause by adding one condition for each
 * populated field of a model that serves as a query template, so fields left at their defaults do
 * not filter. Every method catches its own exceptions, logs them and returns 0 or null.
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
    /// 用户组织视域（部门授权）访问类
    /// </summary>
    public class ES_AclDeptDAL
    {
        /// <summary>
        /// 插入一条记录
        /// </summary>
        /// <param name="model">模型对象</param>
        /// <param name="dbName">数据库串名</param>
        /// <returns>成功返回主键，否则返回0</returns>
        public static int Add(ES_AclDeptModel model, string dbName)
        {
            int ret = 0;
            // The insert leaves AuthId to the database, and the trailing select @@IDENTITY reports
            // the key it generated.
            StringBuilder strSql = new StringBuilder("insert  into ES_AclDept (DeptId, ObjId, DeptName) values ( @DeptId, @ObjId, @DeptName);  select @@IDENTITY");
            try
            {
                DBWrapper.AddModel(strSql.ToString(), dbName, model);
                // The key is read back from model.AuthId rather than from a query result, so the
                // method returns whatever AuthId holds after AddModel returns.
                ret = model.AuthId;
            }
            catch (System.Exception err)
            {
                LogHelper.Error("新增 AuthId=" + model.AuthId + " 时发生错误 " + Newtonsoft.Json.JsonConvert.SerializeObject(model), err);
                ret = 0;
            }

            return ret; ;
        }

        /// <summary>
        /// 删除一条记录
        /// </summary>
        /// <param name="authId">主键</param>
        /// <param name="dbName">数据库串名</param>
        /// <returns>影响的记录数</returns>
        public static int Delete(int authId, string dbName)
        {
            string strSql = "delete from ES_AclDept where AuthId=@AuthId;";

            try
            {
                // A delete that throws also yields 0, so callers cannot tell an error from an
                // AuthId that matched no row.
                return DBWrapper.DeleteModel(strSql, dbName, new { @AuthId = authId });
            }
            catch (Exception err)
            {
                LogHelper.Error("删除 AuthId=" + authId, err);
            }

            return 0;
        }

        /// <summary>
        /// 得到一个模型
        /// </summary>
        /// <param name="model">模型对象</param>
        /// <param name="dbName">数据库串名</param>
        /// <returns>模型对象</returns>
        public static ES_AclDeptModel Get(ES_AclDeptModel model, string dbName)
        {
            // With 1=1 in place, every optional condition can start with " and". Only AuthId,
            // DeptId and ObjId can narrow this lookup, and each only when it is above 0.
            StringBuilder strSql = new StringBuilder("select AuthId, DeptId, ObjId, DeptName from ES_AclDept where 1=1 ");

            if (model != null)
            {
                if (model.AuthId > 0)
                {
                    strSql.Append(" and AuthId=@AuthId");
                }
                if (model.DeptId > 0)
                {
                    strSql.Append(" and DeptId=@DeptId");
                }
                if (model.ObjId > 0)
                {
                    strSql.Append(" and ObjId=@ObjId");
                }
            }

            try
            {
                // The model is also the parameter source for the @ names in the appended
                // conditions.
                return DBWrapper.GetModel<ES_AclDeptModel>(strSql.ToString(), dbName, model);
            }
            catch (System.Exception err)
            {
                LogHelper.Error("查询 AuthId=" + model?.AuthId + " 时发生错误 " + Newtonsoft.Json.JsonConvert.SerializeObject(model), err);
            }

            return null;
        }

        /// <summary>
        /// 查询符合条件的记录
        /// </summary>
        /// <param name="model">模型对象，用以传入查询条件</param>
        /// <param name="dbName">数据库串名</param>
        /// <returns>数据实体集</returns>
        public static List<ES_AclDeptModel> GetList(ES_AclDeptModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder("select AuthId, DeptId, ObjId, DeptName from ES_AclDept where 1=1 ");

            if (model != null)
            {
                if (model.AuthId > 0)
                {
                    strSql.Append(" and AuthId=@AuthId");
                }
                if (model.ObjId > 0)
                {
                    strSql.Append(" and ObjId=@ObjId");
                }
                if (model.DeptId > 0)
                {
                    strSql.Append(" and DeptId=@DeptId");
                }
                if (!string.IsNullOrWhiteSpace(model.DeptName))
                {
                    // The value is passed unchanged, so the caller must add any % wildcards: "abc"
                    // matches only names equal to abc, while "%abc%" matches names that contain
                    // it.
                    strSql.Append(" and DeptName like @DeptName");
                }
            }

            try
            {
                return DBWrapper.GetList<ES_AclDeptModel>(strSql.ToString(), dbName, model);
            }
            catch (System.Exception err)
            {
                LogHelper.Error("查询记录列表时发生错误", err);
            }
            // null means the query threw and the error was logged, but the log line does not
            // include the filter model.
            return null;
        }
    }
}
