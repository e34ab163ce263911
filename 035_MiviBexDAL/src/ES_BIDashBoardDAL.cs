/*
 * Reads and writes rows of the ES_BIDashBoard table, keyed by ObjId, using parameterized SQL built
 * in a StringBuilder and run through DBWrapper. As in ES_BIComponentJumpDAL, exceptions are logged
 * with the serialized model and turned into 0 or null. BoardNameIsExist and ShareUrlIsExist look
 * for another row with the same name or share link while excluding the row being edited, so a
 * non-null result means some other board already uses it. FixInvalidClassId rewrites ClassId
 * values of 0 or NULL to -1. This ties in with GetList, where a negative ClassId means "no class
 * filter" and 0 is matched exactly.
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
      * 名称：BI仪表表
      * 描述：BI仪表表
      * 
      * *************************************/

    public class ES_BIDashBoardDAL
    {
        /// <summary>
        /// 添加实体
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Add(ES_BIDashBoardModel model, string dbName)
        {
            int result = 0;

            // The insert leaves ObjId to the database and ends with SELECT @@IDENTITY so the new
            // key can be read back.
            StringBuilder sb = new StringBuilder(
                @"insert into ES_BIDashBoard(
									[BoardName],
									[ClassId],
									[SharePublishUrl],
									[OnlineRefreshSpan],
									[CreateUser],
									[CreateUserId],
									[ThemeId]
                                    )
                VALUES(
									@BoardName,
									@ClassId,
									@SharePublishUrl,
									@OnlineRefreshSpan,
									@CreateUser,
									@CreateUserId,
									@ThemeId
       	                           );
            SELECT @@IDENTITY;");
            try
            {
                // AddModel's return value is discarded, and the method returns model.ObjId as it
                // stands after the call. If the call throws, 0 is returned after logging.
                DBWrapper.AddModel(sb.ToString(), dbName, model);
                result = model.ObjId;
            }
            catch(Exception e)
            {
                LogHelper.Error("BI仪表表表Add:ObjId:" + model.ObjId+ JsonConvert.SerializeObject(model), e);
            }
            return result;
        }

        /// <summary>
        /// 更新实体
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Update(ES_BIDashBoardModel model, string dbName)
        {
            int result = 0;

            if (model == null)
            {
                throw new ArgumentNullException("model", "参数 model 不能为null");
            }

            StringBuilder sb = new StringBuilder();
            sb.Append("update ES_BIDashBoard set ");

             				// BoardName, CreateUser, CreateUserId and ThemeId are written only
             				// when non-blank or non-zero. ClassId, SharePublishUrl and
             				// OnlineRefreshSpan are always written, so a null URL or a 0 span on
             				// the model overwrites the stored value.
             				if (!string.IsNullOrWhiteSpace(model.BoardName))
				{
					sb.Append("[BoardName] = @BoardName, ");
				}				
				
				sb.Append("[ClassId] = @ClassId, ");
				
				sb.Append("[SharePublishUrl] = @SharePublishUrl, ");
				
				sb.Append("[OnlineRefreshSpan] = @OnlineRefreshSpan, ");
				
				if (!string.IsNullOrWhiteSpace(model.CreateUser))
				{
					sb.Append("[CreateUser] = @CreateUser, ");
				}				
				
				if (model.CreateUserId != 0)
				{
					sb.Append("[CreateUserId] = @CreateUserId, ");
				}				
				
				if (model.ThemeId != 0)
				{
					sb.Append("[ThemeId] = @ThemeId, ");
				}				
			
            // Three assignments are always appended, so there is always a trailing ", " for this
            // Remove to cut. For example, a model with only BoardName set gives "set [BoardName] =
            // @BoardName, [ClassId] = @ClassId, [SharePublishUrl] = @SharePublishUrl,
            // [OnlineRefreshSpan] = @OnlineRefreshSpan where 1=1 And ObjId=@ObjId ".
            sb.Remove(sb.Length - 2, 2);
            sb.Append(" where 1=1 And ObjId=@ObjId ");
            try
            {
                result = DBWrapper.UpdateModel(sb.ToString(), dbName, model);
            }
            catch(Exception e)
            {
                LogHelper.Error("BI仪表表Update:ObjId:" + model.ObjId+ JsonConvert.SerializeObject(model), e);
            }
            return result;
        }

        /// <summary>
        /// 删除实体
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Delete(int ObjId, string dbName)
        {
            string sql = @"DELETE FROM ES_BIDashBoard WHERE 1=1 And ObjId=@ObjId ";
            try
            {
                // The anonymous object's ObjId property binds @ObjId. Errors are logged and give
                // 0.
                return DBWrapper.DeleteModel(sql, dbName, new { @ObjId = ObjId });
            }
            catch (Exception e)
            {
                LogHelper.Error("BI仪表表删除 ObjId: " + ObjId, e);
            }
            return 0;
        }


        /// <summary>
        /// 得到模型
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BIDashBoardModel Get(int ObjId, string dbName)
        {
            // Only ObjId is assigned on the probe model, so the lookup is by key when ObjId is
            // positive.
            return Get(new ES_BIDashBoardModel { ObjId = ObjId }, dbName);
        }


        /// <summary>
        /// 看板名称是否已存在
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BIDashBoardModel BoardNameIsExist(ES_BIDashBoardModel model, string dbName)
        {
            StringBuilder sb = new StringBuilder(@" SELECT top 1
									[ObjId],
									[BoardName],
									[ClassId],
									[SharePublishUrl],
									[OnlineRefreshSpan],
									[CreateUser],
									[CreateUserId],
									[ThemeId] 
                            FROM ES_BIDashBoard WHERE 1=1 ");
            
            if (model != null)
            {
				
				
				// The != excludes the board being edited. Renaming board 12 to a name that only
				// board 12 holds finds nothing, while another board with that name is returned.
				// With ObjId 0, as for a board not yet saved, every row is checked.
				if (model.ObjId > 0)
				{
	                sb.Append(" And ObjId != @ObjId "); 
				}				
				
				// If BoardName is blank this filter is skipped, so any board other than ObjId is
				// returned.
				if (!string.IsNullOrWhiteSpace(model.BoardName))
				{
					sb.Append(" And BoardName=@BoardName "); 
				}				
				
			
			}
            try
            {
                return DBWrapper.GetModel<ES_BIDashBoardModel>(sb.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                LogHelper.Error("看板名称是否已存在 ObjId:" + model?.ObjId +JsonConvert.SerializeObject(model), e);
            }
            return null;
        }

		
        /// <summary>
        /// 分享链接是否已存在
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BIDashBoardModel ShareUrlIsExist(ES_BIDashBoardModel model, string dbName)
        {
            StringBuilder sb = new StringBuilder(@" SELECT top 1
									[ObjId],
									[BoardName],
									[ClassId],
									[SharePublishUrl],
									[OnlineRefreshSpan],
									[CreateUser],
									[CreateUserId],
									[ThemeId] 
                            FROM ES_BIDashBoard WHERE 1=1 ");
            
            if (model != null)
            {
				
				
				if (model.ObjId > 0)
				{
	                sb.Append(" And ObjId != @ObjId "); 
				}				
				
				// This follows the same pattern as the name check: a blank SharePublishUrl leaves
				// only the ObjId exclusion, so any other board comes back.
				if (!string.IsNullOrWhiteSpace(model.SharePublishUrl))
				{
					sb.Append(" And SharePublishUrl=@SharePublishUrl "); 
				}				
				
			
			}
            try
            {
               return DBWrapper.GetModel<ES_BIDashBoardModel>(sb.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                LogHelper.Error("分享链接是否已存在 ObjId:" + model?.ObjId +JsonConvert.SerializeObject(model), e);
            }
            return null;
        }
		
		
		
        /// <summary>
        /// 查询一个实体
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BIDashBoardModel Get(ES_BIDashBoardModel model, string dbName)
        {
            // Unlike GetList and the two existence checks, this query also reads Status,
            // SharePublish, SharePwd, ShareExpDate and OnlinePublish. Of the methods here, only
            // Get fills those fields.
            StringBuilder sb = new StringBuilder(@" SELECT top 1
									[ObjId],
									[BoardName],
									[ClassId],
									[SharePublishUrl],
									[OnlineRefreshSpan],
									[CreateUser],
									[CreateUserId],
									[ThemeId], [Status], [SharePublish], [SharePwd], [ShareExpDate], [OnlinePublish] 
                            FROM ES_BIDashBoard WHERE 1=1 ");
            
            if (model != null)
            {
				
				
				// Each positive or non-blank property narrows the match. A null model, or one with
				// nothing set, returns whichever row TOP 1 yields first.
				if (model.ObjId > 0)
				{
					sb.Append(" And ObjId=@ObjId "); 
				}				
				
				if (!string.IsNullOrWhiteSpace(model.BoardName))
				{
					sb.Append(" And BoardName=@BoardName "); 
				}				
				
				
				
				if (model.ClassId > 0)
				{
					sb.Append(" And ClassId=@ClassId "); 
				}
				
				if (!string.IsNullOrWhiteSpace(model.SharePublishUrl))
				{
					sb.Append(" And SharePublishUrl=@SharePublishUrl "); 
				}				
				
				
				
				if (model.OnlineRefreshSpan > 0)
				{
					sb.Append(" And OnlineRefreshSpan=@OnlineRefreshSpan "); 
				}				
				
				if (!string.IsNullOrWhiteSpace(model.CreateUser))
				{
					sb.Append(" And CreateUser=@CreateUser "); 
				}				
				
				
				
				if (model.CreateUserId > 0)
				{
					sb.Append(" And CreateUserId=@CreateUserId "); 
				}				
				
				
				
				if (model.ThemeId > 0)
				{
					sb.Append(" And ThemeId=@ThemeId "); 
				}				
			
			}
            try
            {
                return DBWrapper.GetModel<ES_BIDashBoardModel>(sb.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                LogHelper.Error("查询BI仪表表实体 ObjId:" + model?.ObjId +JsonConvert.SerializeObject(model), e);
            }
            return null;
        }

        /// <summary>
        /// 得到模型列表
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BIDashBoardModel> GetList(ES_BIDashBoardModel model, string dbName)
        {
            StringBuilder sb = new StringBuilder(@" SELECT
									[ObjId],
									[BoardName],
									[ClassId],
									[SharePublishUrl],
									[OnlineRefreshSpan],
									[CreateUser],
									[CreateUserId],
									[ThemeId] 
                            FROM ES_BIDashBoard WHERE 1=1 ");
            
            if (model != null)
            {
				if (model.ObjId > 0)
				{
					sb.Append(" And ObjId=@ObjId ");                 
				}				
				
				if (!string.IsNullOrWhiteSpace(model.BoardName))
				{
					sb.Append(" And BoardName=@BoardName ");                 
				}				
				
				// Unlike the other numeric filters, this one uses >= 0. A ClassId of 0 lists only
				// boards whose ClassId is 0, while any negative value such as -1 drops the class
				// filter and lists every class.
				if (model.ClassId >= 0)
				{
					sb.Append(" And ClassId=@ClassId ");                 
				}				
			}
            try
            {
                return DBWrapper.GetList<ES_BIDashBoardModel>(sb.ToString(), dbName, model);
            }
            catch (Exception e)
            {
                LogHelper.Error("查询BI仪表表实体列表 ObjId:" + model?.ObjId+JsonConvert.SerializeObject(model), e);
            }
            return null;
            
        }
		
	
	/// <summary>
	/// Sets ClassId to -1 on every row of the table where it is 0 or NULL, taking no model and no
	/// filter. It returns what DBWrapper.Execute returns, or 0 after logging a failure.
	/// </summary>
	[MethodImpl(MethodImplOptions.NoInlining)]
	public static int FixInvalidClassId(string dbName)
	{
		string sql = @"  UPDATE ES_BIDashBoard
        SET ClassId = -1
        WHERE
            ClassId = 0
            OR ClassId IS NULL";
		int result = 0;
		try
		{
			result = DBWrapper.Execute(sql.ToString(), dbName);
		}
		catch(Exception e){
			LogHelper.Error("修正ClassId", e);
		}
		return result;
	}
    }
}
