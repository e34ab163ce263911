/*
 * Reads and writes ES_DtDesignAcl rows, each keyed by a UserId and DtId pair and carrying Qry,
 * Rewrite, Map and TableId values. Every method builds a parameterized SQL string and hands it,
 * with the model or an anonymous object as the parameter source, to DBWrapper for the database
 * named by dbName. On an exception a method logs the call with its serialized argument instead of
 * rethrowing, so failures reach callers as 0 from the write methods and null from the read
 * methods.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Common;
using MiviBex.Model;

namespace MiviBex.DAL
{
    public class ES_DtDesignAclDAL
    {        
        public static int Add(ES_DtDesignAclModel model, string dbName)
        {
            int result = 0;
            // The batch inserts the row and then selects @@IDENTITY as Id, SQL Server's last
            // identity value generated on the connection; every column value, zeros included,
            // comes from the model property of the same name.
            StringBuilder strSql = new StringBuilder("INSERT INTO ES_DtDesignAcl(UserId,DtId,Qry,Rewrite,Map,TableId)values(@UserId,@DtId,@Qry,@Rewrite,@Map,@TableId);select @@IDENTITY as Id;");
            try
            {
                result = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                // The exception is swallowed here, so result keeps its initial 0 and the caller
                // sees 0 rather than an exception.
                LogHelper.Error("[MiviBex.DAL.ES_DtDesignAclDAL.Add]UserId:" + model.UserId + ",Argument:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), e);
            }
            return result;
        }

        public static int Update(ES_DtDesignAclModel model, string dbName)
        {
            int result = 0;
            // Unlike the other methods, a null model throws before any SQL is built rather than
            // being caught and logged.
            if (model == null)
            {
                throw new ArgumentNullException("model", "Model not null.");
            }
            StringBuilder strSql = new StringBuilder();
            strSql.Append("Update ES_DtDesignAcl set ");
            strSql.Append("Qry=@Qry,");
            strSql.Append("Rewrite=@Rewrite,");
            strSql.Append("Map=@Map,");
            strSql.Append("TableId=@TableId");
            // UserId and DtId together pick the rows; all four value columns are overwritten, so a
            // model that leaves one of them at 0 writes 0.
            strSql.Append(" where UserId=@UserId and DtId=@DtId; ");
            // Strips the trailing "; " so the next append joins with a single semicolon, giving
            // "...and DtId=@DtId;select @UserId as Id;".
            strSql.Remove(strSql.Length - 2, 2);
            strSql.Append(";select @UserId as Id;");
            try
            {
                result = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                LogHelper.Error("[MiviBex.DAL.ES_DtDesignAclDAL.Update]UserId:" + model.UserId + ",Argument:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), e);
            }
            return result;
        }

        public static int Delete(int UserId, string dbName)
        {
            // Removes every row of the user, whatever its DtId.
            string sql = "DELETE FROM ES_DtDesignAcl WHERE UserId=@UserId";
            try
            {
                return DBWrapper.DeleteModel(sql, dbName, new { UserId = UserId });
            }
            catch (Exception e)
            {
                LogHelper.Error("[MiviBex.DAL.ES_DtDesignAclDAL.Delete]UserId:" + UserId, e);
            }
            return 0;
        }

        public static ES_DtDesignAclModel Get(ES_DtDesignAclModel model, string dbName)
        {
            // The "1=1" lets each optional filter below begin with "and"; a property adds its
            // condition only when above 0, so 0 or a negative value means no filter and a null
            // model adds none. For example, UserId=5 with the rest 0 yields "... where 1=1 and
            // UserId=@UserId ".
            StringBuilder strSql = new StringBuilder("select UserId,DtId,Qry,Rewrite,Map,TableId from ES_DtDesignAcl where 1=1 ");
            if (model != null)
            {
                if (model.UserId > 0) strSql.Append("and UserId=@UserId ");
                if (model.DtId > 0) strSql.Append("and DtId=@DtId ");
                if (model.Qry > 0) strSql.Append("and Qry=@Qry ");
                if (model.Rewrite > 0) strSql.Append("and Rewrite=@Rewrite ");
                if (model.Map > 0) strSql.Append("and Map=@Map ");
                if (model.TableId > 0) strSql.Append("and TableId=@TableId ");
            }
            try
            {
                return DBWrapper.GetModel<ES_DtDesignAclModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                LogHelper.Error("[MiviBex.DAL.ES_DtDesignAclDAL.Get]UserId:" + model?.UserId + ",Argument:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), e);
            }
            return null;
        }

        public static List<ES_DtDesignAclModel> GetList(ES_DtDesignAclModel model, string dbName)
        {
            // Same filter rules as Get, but for all matching rows; on error it returns null, not
            // an empty list.
            StringBuilder strSql = new StringBuilder("select UserId,DtId,Qry,Rewrite,Map,TableId from ES_DtDesignAcl where 1=1 ");
            if (model != null)
            {
                if (model.UserId > 0) strSql.Append("and UserId=@UserId ");
                if (model.DtId > 0) strSql.Append("and DtId=@DtId ");
                if (model.Qry > 0) strSql.Append("and Qry=@Qry ");
                if (model.Rewrite > 0) strSql.Append("and Rewrite=@Rewrite ");
                if (model.Map > 0) strSql.Append("and Map=@Map ");
                if (model.TableId > 0) strSql.Append("and TableId=@TableId ");
            }
            try
            {
                return DBWrapper.GetList<ES_DtDesignAclModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                LogHelper.Error("[MiviBex.DAL.ES_DtDesignAclDAL.GetList]UserId:" + model?.UserId + ",Argument:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), e);
            }
            return null;
        }
    }
}
