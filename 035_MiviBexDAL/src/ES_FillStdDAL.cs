/*
 * Queries the ES_FillStd table, either by a model whose set properties become equality filters or
 * by a DtId value passed as objId. Each method builds a parameterized SQL string, hands it with
 * its parameter object to DBWrapper for the database named by dbName, and on any exception logs
 * the input and falls back to a default result. The fallback differs between methods: both Get
 * overloads and GetList return null, while GetListByObjId returns an empty list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Common;
using MiviBex.Model;

namespace MiviBex.DAL
{
    public class ES_FillStdDAL
    {
        public static ES_FillStdModel Get(ES_FillStdModel model, string dbName)
        {
            // CreTime and UpdTime are selected but have no filter below; numeric properties filter
            // only when above 0 and string ones only when not null, empty or whitespace, all
            // joined with "and" after the constant "1=1".
            StringBuilder strSql = new StringBuilder("select StdId,StdName,StdType,BuiltIn,BuiltInId,DsType,DtId,Filter,Expr,Mia,CreUId,CreUName,CreTime,UpdUId,UpdUName,UpdTime,OtherCanUpd,GrpExpr,UseIsNull,ClassId from ES_FillStd where 1=1 ");
            if (model != null)
            {
                if (model.StdId > 0) strSql.Append("and StdId=@StdId ");
                if (!string.IsNullOrWhiteSpace(model.StdName)) strSql.Append("and StdName=@StdName ");
                if (model.StdType > 0) strSql.Append("and StdType=@StdType ");
                // Since 0 means no filter, a row whose BuiltIn, OtherCanUpd or UseIsNull is 0
                // can't be singled out by that value here; only positive values narrow the query.
                if (model.BuiltIn > 0) strSql.Append("and BuiltIn=@BuiltIn ");
                if (model.BuiltInId > 0) strSql.Append("and BuiltInId=@BuiltInId ");
                if (model.DsType > 0) strSql.Append("and DsType=@DsType ");
                if (model.DtId > 0) strSql.Append("and DtId=@DtId ");
                // Filter and Expr are matched by whole-string equality, not by pattern.
                if (!string.IsNullOrWhiteSpace(model.Filter)) strSql.Append("and Filter=@Filter ");
                if (!string.IsNullOrWhiteSpace(model.Expr)) strSql.Append("and Expr=@Expr ");
                if (model.Mia > 0) strSql.Append("and Mia=@Mia ");
                if (model.CreUId > 0) strSql.Append("and CreUId=@CreUId ");
                if (!string.IsNullOrWhiteSpace(model.CreUName)) strSql.Append("and CreUName=@CreUName ");
                if (model.UpdUId > 0) strSql.Append("and UpdUId=@UpdUId ");
                if (!string.IsNullOrWhiteSpace(model.UpdUName)) strSql.Append("and UpdUName=@UpdUName ");
                if (model.OtherCanUpd > 0) strSql.Append("and OtherCanUpd=@OtherCanUpd ");
                if (!string.IsNullOrWhiteSpace(model.GrpExpr)) strSql.Append("and GrpExpr=@GrpExpr ");
                if (model.UseIsNull > 0) strSql.Append("and UseIsNull=@UseIsNull ");
                if (model.ClassId > 0) strSql.Append("and ClassId=@ClassId ");
            }
            try
            {
                // The whole model is the parameter source, so each @name in the built SQL binds to
                // the property of the same name.
                return DBWrapper.GetModel<ES_FillStdModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                LogHelper.Error("[MiviBex.DAL.ES_FillStdDAL.Get]StdId:" + model?.StdId + ",Argument:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), e);
            }
            return null;
        }

        public static List<ES_FillStdModel> GetList(ES_FillStdModel model, string dbName)
        {
            // Same conditions as the model-based Get; a null model adds no condition, so every row
            // of the table is selected.
            StringBuilder strSql = new StringBuilder("select StdId,StdName,StdType,BuiltIn,BuiltInId,DsType,DtId,Filter,Expr,Mia,CreUId,CreUName,CreTime,UpdUId,UpdUName,UpdTime,OtherCanUpd,GrpExpr,UseIsNull,ClassId from ES_FillStd where 1=1 ");
            if (model != null)
            {
                if (model.StdId > 0) strSql.Append("and StdId=@StdId ");
                if (!string.IsNullOrWhiteSpace(model.StdName)) strSql.Append("and StdName=@StdName ");
                if (model.StdType > 0) strSql.Append("and StdType=@StdType ");
                if (model.BuiltIn > 0) strSql.Append("and BuiltIn=@BuiltIn ");
                if (model.BuiltInId > 0) strSql.Append("and BuiltInId=@BuiltInId ");
                if (model.DsType > 0) strSql.Append("and DsType=@DsType ");
                if (model.DtId > 0) strSql.Append("and DtId=@DtId ");
                if (!string.IsNullOrWhiteSpace(model.Filter)) strSql.Append("and Filter=@Filter ");
                if (!string.IsNullOrWhiteSpace(model.Expr)) strSql.Append("and Expr=@Expr ");
                if (model.Mia > 0) strSql.Append("and Mia=@Mia ");
                if (model.CreUId > 0) strSql.Append("and CreUId=@CreUId ");
                if (!string.IsNullOrWhiteSpace(model.CreUName)) strSql.Append("and CreUName=@CreUName ");
                if (model.UpdUId > 0) strSql.Append("and UpdUId=@UpdUId ");
                if (!string.IsNullOrWhiteSpace(model.UpdUName)) strSql.Append("and UpdUName=@UpdUName ");
                if (model.OtherCanUpd > 0) strSql.Append("and OtherCanUpd=@OtherCanUpd ");
                if (!string.IsNullOrWhiteSpace(model.GrpExpr)) strSql.Append("and GrpExpr=@GrpExpr ");
                if (model.UseIsNull > 0) strSql.Append("and UseIsNull=@UseIsNull ");
                if (model.ClassId > 0) strSql.Append("and ClassId=@ClassId ");
            }
            try
            {
                return DBWrapper.GetList<ES_FillStdModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                LogHelper.Error("[MiviBex.DAL.ES_FillStdDAL.GetList]StdId:" + model?.StdId + ",Argument:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), e);
            }
            return null;
        }

        public static List<ES_FillStdModel> GetListByObjId(int objId, int stdType, string dbName)
        {
            // objId is bound to DtId and a stdType of 0 or less drops the StdType condition, so
            // stdType 0 gives "select * from ES_FillStd where DtId=@DtId order by Mia asc"; either
            // way rows come back ordered by Mia ascending.
            StringBuilder strSql = new StringBuilder("select * from ES_FillStd where DtId=@DtId" + (stdType > 0 ? " and StdType=@StdType" : "") + " order by Mia asc");
            try
            {
                // The anonymous object always carries StdType, even when the SQL has no @StdType
                // to bind it to.
                return DBWrapper.GetList<ES_FillStdModel>(strSql.ToString(), dbName, new { StdType = stdType, DtId = objId });
            }
            catch (Exception e)
            {
                LogHelper.Error("[MiviBex.DAL.ES_FillStdDAL.GetListByObjId]StdId:" + objId, e);
            }
            // Reached only after an exception, giving callers an empty list they can iterate
            // without a null check.
            return new List<ES_FillStdModel>();
        }

        public static ES_FillStdModel Get(int objId, string dbName)
        {
            // Overload keyed only on DtId; select * returns all columns, and with no ORDER BY the
            // order in which the database returns matching rows is unspecified.
            StringBuilder strSql = new StringBuilder("select * from ES_FillStd where DtId=@DtId");
            try
            {
                return DBWrapper.GetModel<ES_FillStdModel>(strSql.ToString(), dbName, new { DtId = objId });
            }
            catch (Exception e)
            {
                LogHelper.Error("[MiviBex.DAL.ES_FillStdDAL.Get]StdId:" + objId, e);
            }
            return null;
        }
    }
}
