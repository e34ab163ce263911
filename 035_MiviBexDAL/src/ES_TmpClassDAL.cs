/*
 * Reads rows from the ES_TmpClass table, and every method passes its SQL text and the database
 * name to DBWrapper. GetOrdNum counts the rows whose SuperId matches a given id. Get fetches one
 * row filtered by ClassId and SuperId. GetList fetches rows by ClassId, or by SuperId when no
 * ClassId is given. The methods handle failure in three ways: GetOrdNum returns 0, Get returns
 * null and GetList rethrows.
 */
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace MiviBex.DAL
{
    public class ES_TmpClassDAL
    {
        /// <summary>
        /// Counts the ES_TmpClass rows whose SuperId equals pId. A failure is logged and also
        /// returns 0, so a caller cannot tell it apart from a pId with no matching rows.
        /// </summary>
        public static int GetOrdNum(int pId, string dbName)
        {
            string SQL = "SELECT COUNT(ObjId) FROM ES_TmpClass WHERE SuperId=" + pId;
            try
            {
                return DBWrapper.ExecuteScalar<int>(SQL, dbName);
            }
            catch (Exception ex)
            {
                LogHelper.Error("GetOrdNum 数据访问类出错！【pId：" + pId + "】", ex);

            }
            return 0;
        }

        /// <summary>
        /// model must not be null, because its properties are read before the try. When both ids
        /// are positive, both conditions are joined with AND. When neither is positive, the WHERE
        /// clause filters nothing. The model is the parameter object for the @ placeholders, and a
        /// failure is logged and returns null.
        /// </summary>
        public static ES_TmpClassModel Get(ES_TmpClassModel model, string dbName)
        {
            StringBuilder SQL = new StringBuilder("SELECT * FROM ES_TmpClass where 1=1");
            if (model.ClassId > 0)
            {
                SQL.Append(" AND ClassId=@ClassId");
            }
            if (model.SuperId > 0)
            {
                SQL.Append(" AND SuperId=@SuperId");
            }

            try
            {
                return DBWrapper.GetModel<ES_TmpClassModel>(SQL.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Get 数据访问类出错！【model.ClassId：" + model.ClassId + "】【参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model) + "】", ex);

            }
            return null;
        }

        public static List<ES_TmpClassModel> GetList(ES_TmpClassModel model, string dbName)
        {
            StringBuilder SQL = new StringBuilder("SELECT * FROM ES_TmpClass where 1=1");
            // A null model adds no condition, so every row is requested.
            if (model != null)
            {
                // ClassId takes precedence over SuperId. With ClassId 5 and SuperId 2, only
                // ClassId=5 is added. With both ids non-positive, the query asks for ClassId -1.
                if (model.ClassId > 0)
                {
                    SQL.Append(" AND ClassId=" + model.ClassId);
                }
                else if (model.SuperId > 0)
                {
                    SQL.Append(" AND SuperId=" + model.SuperId);
                }
                else
                {
                    SQL.Append(" AND ClassId = -1");        //不覆盖为缺省的根目录
                }
            }

            try
            {
                return DBWrapper.GetList<ES_TmpClassModel>(SQL.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("GetList 数据访问类出错！【参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model) + "】", ex);
                // Unlike Get, a failure here is logged and then rethrown to the caller.
                throw ex;
            }
        }

    }
}
