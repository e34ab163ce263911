/*
 * Reads and writes rows of the ES_BIComponentJump table, whose rows link a component to a filter
 * component, a destination component and a destination board, with CId as the key. Each method
 * builds parameterized SQL text and hands it, with the database name and a parameter object, to
 * DBWrapper. Exceptions are logged together with the serialized model and turned into a default
 * result of 0 or null instead of being rethrown. Update, Get and GetList treat a field of zero
 * (or, for the queries, not positive) as "not given" and leave it out of the SET or WHERE clause.
 * That means such values can be neither written nor searched for. The class keeps no state between
 * calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.CompilerServices;
using MiviBex.Common;
using MiviBex.Model;
using Newtonsoft.Json;
namespace MiviBex.DAL
{
    /************************************
      * 
      * 名称：组件联动配置表
      * 描述：组件联动配置表
      * 
      * *************************************/

    public class ES_BIComponentJumpDAL
    {
        /// <summary>
        /// 添加实体
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Add(ES_BIComponentJumpModel model, string dbName)
        {
            int result = 0;

            // The trailing SELECT @@IDENTITY returns the identity value the insert created, and
            // the @ parameter names follow the model's property names because the model itself is
            // passed as the parameter object.
            StringBuilder sb = new StringBuilder(
                @"insert into ES_BIComponentJump(
									[CId],
									[FilterCId],
									[DesCId],
									[DesBoardId]
                                    )
                VALUES(
									@CId,
									@FilterCId,
									@DesCId,
									@DesBoardId
       	                           );
            SELECT @@IDENTITY;");
            try
            {
                 // Whatever AddModel returns is passed back. If it throws, the error is logged
                 // with the serialized model and 0 is returned.
                 result =  DBWrapper.AddModel(sb.ToString(), dbName, model);
            }
            catch(Exception e)
            {
                LogHelper.Error("组件联动配置表表Add:CId:" + model.CId+ JsonConvert.SerializeObject(model), e);
            }
            return result;
        }

        /// <summary>
        /// 更新实体
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Update(ES_BIComponentJumpModel model, string dbName)
        {
            int result = 0;

            // The null check sits outside the try, so a null model reaches the caller as an
            // exception rather than as a logged 0.
            if (model == null)
            {
                throw new ArgumentNullException("model", "参数 model 不能为null");
            }

            StringBuilder sb = new StringBuilder();
            sb.Append("update ES_BIComponentJump set ");

             				// Each non-zero field adds an assignment ending in ", ". For CId=5,
             				// DesCId=7 and the other two fields at 0, the text so far is "update
             				// ES_BIComponentJump set [CId] = @CId, [DesCId] = @DesCId, ".
             				if (model.CId != 0)
				{
					sb.Append("[CId] = @CId, ");
				}				
				
				if (model.FilterCId != 0)
				{
					sb.Append("[FilterCId] = @FilterCId, ");
				}				
				
				if (model.DesCId != 0)
				{
					sb.Append("[DesCId] = @DesCId, ");
				}				
				
				if (model.DesBoardId != 0)
				{
					sb.Append("[DesBoardId] = @DesBoardId, ");
				}				
			
            // This cuts the last two characters, the ", " after the final assignment, before the
            // WHERE is added. The earlier example ends as "... [DesCId] = @DesCId where 1=1 And
            // CId=@CId ", so the row is matched by the model's CId.
            sb.Remove(sb.Length - 2, 2);
            sb.Append(" where 1=1 And CId=@CId ");
            try
            {
                result = DBWrapper.UpdateModel(sb.ToString(), dbName, model);
            }
            catch(Exception e)
            {
                LogHelper.Error("组件联动配置表Update:CId:" + model.CId+ JsonConvert.SerializeObject(model), e);
            }
            return result;
        }

        /// <summary>
        /// 删除实体
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Delete(int CId, string dbName)
        {
            string sql = @"DELETE FROM ES_BIComponentJump WHERE 1=1 And CId=@CId ";
            try
            {
                // The anonymous object's CId property supplies @CId. The affected count is passed
                // through, and a failure is logged and yields 0.
                return DBWrapper.DeleteModel(sql, dbName, new { @CId = CId });
            }
            catch (Exception e)
            {
                LogHelper.Error("组件联动配置表删除 CId: " + CId, e);
            }
            return 0;
        }


        /// <summary>
        /// 得到模型
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BIComponentJumpModel Get(int CId, string dbName)
        {
            // Only CId is assigned on the probe model. A CId of 0 or less adds no filter in the
            // other Get, so the query would then return whatever row the database yields first.
            return Get(new ES_BIComponentJumpModel { CId = CId }, dbName);
        }

        /// <summary>
        /// 查询一个实体
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BIComponentJumpModel Get(ES_BIComponentJumpModel model, string dbName)
        {
            StringBuilder sb = new StringBuilder(@" SELECT top 1
									[CId],
									[FilterCId],
									[DesCId],
									[DesBoardId] 
                            FROM ES_BIComponentJump WHERE 1=1 ");
            
            if (model != null)
            {
				
				
				// Only positive values filter. "WHERE 1=1" lets every clause start with " And ",
				// so the clauses can be added in any combination.
				if (model.CId > 0)
				{
					sb.Append(" And CId=@CId "); 
				}				
				
				
				
				if (model.FilterCId > 0)
				{
					sb.Append(" And FilterCId=@FilterCId "); 
				}				
				
				
				
				if (model.DesCId > 0)
				{
					sb.Append(" And DesCId=@DesCId "); 
				}				
				
				
				
				if (model.DesBoardId > 0)
				{
					sb.Append(" And DesBoardId=@DesBoardId "); 
				}				
			
			}
            try
            {
                return DBWrapper.GetModel<ES_BIComponentJumpModel>(sb.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                // model?.CId keeps the log call from failing when model is null. After any error,
                // null is returned.
                LogHelper.Error("查询组件联动配置表实体 CId:" + model?.CId +JsonConvert.SerializeObject(model), e);
            }
            return null;
        }

        /// <summary>
        /// 得到模型列表
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BIComponentJumpModel> GetList(ES_BIComponentJumpModel model, string dbName)
        {
            StringBuilder sb = new StringBuilder(@" SELECT
									[CId],
									[FilterCId],
									[DesCId],
									[DesBoardId] 
                            FROM ES_BIComponentJump WHERE 1=1 ");
            
            if (model != null)
            {
				// These are the same positive-only filters as Get, but without TOP 1. A null
				// model, or one with no positive field, lists the whole table.
				if (model.CId > 0)
				{
					sb.Append(" And CId=@CId ");                 
				}				
				
				if (model.FilterCId > 0)
				{
					sb.Append(" And FilterCId=@FilterCId ");                 
				}				
				
				if (model.DesCId > 0)
				{
					sb.Append(" And DesCId=@DesCId ");                 
				}				
				
				if (model.DesBoardId > 0)
				{
					sb.Append(" And DesBoardId=@DesBoardId ");                 
				}				
			}
            try
            {
                return DBWrapper.GetList<ES_BIComponentJumpModel>(sb.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                LogHelper.Error("查询组件联动配置表实体列表 CId:" + model?.CId+JsonConvert.SerializeObject(model), e);
            }
            // After a failure the result is null rather than an empty list, so callers must check
            // for null.
            return null;
            
        }
    }
}
