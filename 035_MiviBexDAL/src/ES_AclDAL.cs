/*
 * Reads and writes rows of the [ES_Acl] table through static methods that build SQL text and hand
 * it, with a model or an anonymous object as the parameter source, to DBWrapper. Add and Update
 * write one row, the two Delete methods remove rows by key or by ObjId, and Get and GetList build
 * a WHERE clause from whichever model fields are set. No state is shared between calls, so the
 * methods can be called in any order. Every method catches its own exceptions, logs them through
 * LogHelper, and signals failure with 0 or null instead of rethrowing.
 */
using MiviBex.Model;
using MiviBex.Common;
using System;
using System.Text;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace MiviBex.DAL {
	///<summary>
	///访问表:[ES_Acl]的数据访问层。
	///</summary>
	public class ES_AclDAL {

		#region 添加ES_Acl
		
		///<summary>
		///添加新的ES_AclModel记录到数据库中。
		///</summary>
		///<param name="model">要添加的ES_AclModel</param>
		///<returns>成功:返回记录的主键：AuthId,失败:返回0</returns>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static int Add(ES_AclModel model, string dbName) {
 
			// Stays 0 unless AddModel returns normally, so 0 is the only failure signal callers
			// get.
			int result = 0;
			// The INSERT lists every column except AuthId and ends with SELECT SCOPE_IDENTITY(),
			// which returns the identity value the insert just generated. The model is the
			// parameter source, so each @ placeholder name must match a model property name.
			StringBuilder strSql = new StringBuilder(@"
				INSERT INTO [ES_Acl]
				(ObjId,AuthBy,AuthType,UserId,RoleId,DeptScope,DeptIds,R,[Export],C,U,D,ReadScope,PartInProc,FillBySub,FillBySuper,SelfUpd,Prt,SaveLocal,FillFlds,HiddenFlds,ByFlds,ExpDesc,ExpSpec,[Lock],[Unlock],InitData,DeleteDetails,InitPic,CanWatchWfProc,CreateWord)
				VALUES
				(@ObjId,@AuthBy,@AuthType,@UserId,@RoleId,@DeptScope,@DeptIds,@R,@Export,@C,@U,@D,@ReadScope,@PartInProc,@FillBySub,@FillBySuper,@SelfUpd,@Prt,@SaveLocal,@FillFlds,@HiddenFlds,@ByFlds,@ExpDesc,@ExpSpec,@Lock,@Unlock,@InitData,@DeleteDetails,@InitPic,@CanWatchWfProc,@CreateWord);
				SELECT SCOPE_IDENTITY();");
			// The key comes from model.AuthId after AddModel returns, so the value returned is
			// whatever AuthId holds at that point, not a value read here from the SELECT.
			try {
				//执行操作。
				DBWrapper.AddModel(strSql.ToString(), dbName, model);
				//返回主键值
				result = model.AuthId;
			}
			catch (Exception ex) {
				// The whole model is serialized to JSON so the log records the exact values that
				// failed to insert.
				LogHelper.Error("添加ES_Acl信息失败!AuthId:" + model.AuthId + ",model:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
				result = 0;
			}
			return result;
		}
		#endregion
			
		#region 更新ES_Acl 全字段
		
		///<summary>
		///根据主键AuthId，更新一条ES_Acl数据。
		///</summary>
		///<param name="model">要更新的ES_AclModel</param>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static int Update(ES_AclModel model, string dbName) {
 
			// A null model is rejected before any SQL is built; this exception is thrown outside
			// the try block, so it reaches the caller.
			if (model == null) {
				throw new ArgumentNullException("model", "参数值不能为空!");
			}
			// Stays 0 if UpdateModel throws; otherwise it holds whatever UpdateModel returns.
			int result = 0;
			// The SET list is built field by field. A numeric field of 0 or a blank string means
			// "leave this column unchanged", so this method cannot write 0 or a blank string to
			// those columns.
			StringBuilder strSql = new StringBuilder();
			strSql.Append("update [ES_Acl] set ");
			if (model.ObjId != 0) {
				strSql.Append("ObjId = @ObjId,");
			}

			if (model.AuthBy != 0) {
				strSql.Append("AuthBy = @AuthBy,");
			}

			if (model.UserId != 0) {
				strSql.Append("UserId = @UserId,");
			}

			if (model.RoleId != 0) {
				strSql.Append("RoleId = @RoleId,");
			}

			// DeptScope uses >= 0 rather than != 0, so 0 is written and only a negative value
			// leaves the column unchanged.
			if (model.DeptScope >= 0) {
				strSql.Append("DeptScope = @DeptScope,");
			}
			// DeptIds is written unconditionally, even when null or blank. This guarantees the SET
			// list has at least one assignment ending in a comma before the Remove call below.
			strSql.Append("DeptIds = @DeptIds,");
			if (model.R != 0) {
				strSql.Append("R = @R,");
			}

			if (model.Export != 0) {
				strSql.Append("Export = @Export,");
			}

			if (model.C != 0) {
				strSql.Append("C = @C,");
			}

			if (model.U != 0) {
				strSql.Append("U = @U,");
			}

			if (model.D != 0) {
				strSql.Append("D = @D,");
			}

			if (model.ReadScope != 0) {
				strSql.Append("ReadScope = @ReadScope,");
			}

			if (model.PartInProc != 0) {
				strSql.Append("PartInProc = @PartInProc,");
			}

			if (model.FillBySub != 0) {
				strSql.Append("FillBySub = @FillBySub,");
			}

			if (model.FillBySuper != 0) {
				strSql.Append("FillBySuper = @FillBySuper,");
			}

			if (model.SelfUpd != 0) {
				strSql.Append("SelfUpd = @SelfUpd,");
			}

			if (model.Prt != 0) {
				strSql.Append("Prt = @Prt,");
			}

			if (model.SaveLocal != 0) {
				strSql.Append("SaveLocal = @SaveLocal,");
			}

			// Text columns are skipped when null, empty or whitespace only, so they cannot be
			// cleared to blank through this method.
			if (!string.IsNullOrWhiteSpace(model.FillFlds)) {
				strSql.Append("FillFlds = @FillFlds,");
			}
			if (!string.IsNullOrWhiteSpace(model.HiddenFlds)) {
				strSql.Append("HiddenFlds = @HiddenFlds,");
			}
			if (!string.IsNullOrWhiteSpace(model.ByFlds)) {
				strSql.Append("ByFlds = @ByFlds,");
			}
			if (!string.IsNullOrWhiteSpace(model.ExpDesc)) {
				strSql.Append("ExpDesc = @ExpDesc,");
			}

			if (!string.IsNullOrWhiteSpace(model.ExpSpec)) {
				strSql.Append("ExpSpec = @ExpSpec,");
			}

			// Lock and Unlock are bracketed because the column list in Add brackets them too.
			if (model.Lock != 0) {
				strSql.Append("[Lock] = @Lock,");
			}

			if (model.Unlock != 0) {
				strSql.Append("[Unlock] = @Unlock,");
			}

			if (model.InitData != 0) {
				strSql.Append("InitData = @InitData,");
			}

			if (model.DeleteDetails != 0) {
				strSql.Append("DeleteDetails = @DeleteDetails,");
			}

			if (model.InitPic != 0) {
				strSql.Append("InitPic = @InitPic,");
			}

			if (model.CanWatchWfProc != 0) {
				strSql.Append("CanWatchWfProc = @CanWatchWfProc,");
			}

			if (model.CreateWord != 0) {
				strSql.Append("CreateWord = @CreateWord,");
			}

			// Drops the trailing comma of the last assignment. Example: with ObjId=5, R=1,
			// DeptScope=-1 and the rest 0 or blank, the text becomes "update [ES_Acl] set ObjId =
			// @ObjId,DeptIds = @DeptIds,R = @R".
			strSql.Remove(strSql.Length - 1, 1);
			// The row is matched only by AuthId, so the model's AuthId must hold the key of the
			// row to change.
			strSql.Append(" WHERE 1 = 1 AND [AuthId]=@AuthId");
			try {
				//执行操作。
				result = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
			}
			catch (Exception ex) {
				// The error is only logged; result keeps 0, which callers see as nothing updated.
				LogHelper.Error("更新ES_Acl信息失败!AuthId:" + model.AuthId + ",model:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
			}
			return result;
		}		
		#endregion		

		#region 删除ES_Acl
		
		///<summary>
		///根据主键删除一条ES_Acl数据。
		///</summary>
		///<param name="authId">主键AuthId</param>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static int Delete(int authId, string dbName) {
			// The parameter comes from an anonymous object whose Id property binds to @Id.
			const string sql = "DELETE FROM [ES_Acl] WHERE [AuthId] = @Id";
			try {
				// Returns DeleteModel's result directly. The 0 below is reached only when the call
				// throws.
				return DBWrapper.DeleteModel(sql, dbName, new { Id = authId });
			}
			catch (Exception ex) {
				LogHelper.Error("删除ES_Acl信息失败!authId:" + authId, ex);
			}
			return 0;
		}
		
		///<summary>
		///根据键值删除ES_Acl数据。
		///</summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static int DeleteByObjId(int objId, string dbName) {
			// Removes every row with this ObjId, not just one, using the same @Id binding as
			// Delete.
			const string sql = "DELETE FROM [ES_Acl] WHERE [ObjId] = @Id";
			try {
				// A failed call is logged and turned into 0, the same value a delete that matched
				// no rows would plausibly return.
				return DBWrapper.DeleteModel(sql, dbName, new { Id = objId });
			}
			catch (Exception ex) {
				LogHelper.Error("删除ES_Acl信息失败!objId:" + objId, ex);
			}
			return 0;
		}
		#endregion

		#region 查询ES_Acl
		///<summary>
		///根据输入条件查询唯一键,如果唯一键是多个，返回第一个。
		///</summary>
		///<returns>如果返回Null，表示没有数据 </returns>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static ES_AclModel Get(ES_AclModel model, string dbName) {
 
			// The SELECT lists every column, and the WHERE clause starts open here so each filter
			// below can append "condition AND ".
			StringBuilder strSql = new StringBuilder(@"SELECT
				[AuthId]
			,[ObjId]
			,[AuthBy]
			,[AuthType]
			,[UserId]
			,[RoleId]
			,[DeptScope]
			,[DeptIds]
			,[R]
			,[Export]
			,[C]
			,[U]
			,[D]
			,[ReadScope]
			,[PartInProc]
			,[FillBySub]
			,[FillBySuper]
			,[SelfUpd]
			,[Prt]
			,[SaveLocal]
			,[FillFlds]
			,[HiddenFlds]
			,[ByFlds]
			,[ExpDesc]
			,[ExpSpec]
			,[Lock]
			,[Unlock]
			,[InitData]
			,[DeleteDetails]
			,[InitPic]
			,[CanWatchWfProc]
			,[CreateWord] FROM [ES_Acl] WHERE ");
			// A null model adds no filters, so the query becomes "WHERE 1 = 1" and matches all
			// rows.
			if (model != null) {
				// Numeric filters apply only to values above 0, so 0 and negative values cannot be
				// searched for. AuthType is never a filter.
				if (model.AuthId > 0) {
					strSql.Append("AuthId = @AuthId AND ");
				}

				if (model.ObjId > 0) {
					strSql.Append("ObjId = @ObjId AND ");
				}

				if (model.AuthBy > 0) {
					strSql.Append("AuthBy = @AuthBy AND ");
				}

				if (model.UserId > 0) {
					strSql.Append("UserId = @UserId AND ");
				}

				if (model.RoleId > 0) {
					strSql.Append("RoleId = @RoleId AND ");
				}

				if (model.DeptScope > 0) {
					strSql.Append("DeptScope = @DeptScope AND ");
				}

				// String filters need a non-blank value and compare for exact equality.
				if (!string.IsNullOrWhiteSpace(model.DeptIds)) {
					strSql.Append("DeptIds = @DeptIds AND ");
				}
				if (model.R > 0) {
					strSql.Append("R = @R AND ");
				}

				if (model.Export > 0) {
					strSql.Append("Export = @Export AND ");
				}

				if (model.C > 0) {
					strSql.Append("C = @C AND ");
				}

				if (model.U > 0) {
					strSql.Append("U = @U AND ");
				}

				if (model.D > 0) {
					strSql.Append("D = @D AND ");
				}

				if (model.ReadScope > 0) {
					strSql.Append("ReadScope = @ReadScope AND ");
				}

				if (model.PartInProc > 0) {
					strSql.Append("PartInProc = @PartInProc AND ");
				}

				if (model.FillBySub > 0) {
					strSql.Append("FillBySub = @FillBySub AND ");
				}

				if (model.FillBySuper > 0) {
					strSql.Append("FillBySuper = @FillBySuper AND ");
				}

				if (model.SelfUpd > 0) {
					strSql.Append("SelfUpd = @SelfUpd AND ");
				}

				if (model.Prt > 0) {
					strSql.Append("Prt = @Prt AND ");
				}

				if (model.SaveLocal > 0) {
					strSql.Append("SaveLocal = @SaveLocal AND ");
				}

				if (!string.IsNullOrWhiteSpace(model.FillFlds)) {
					strSql.Append("FillFlds = @FillFlds AND ");
				}
				if (!string.IsNullOrWhiteSpace(model.HiddenFlds)) {
					strSql.Append("HiddenFlds = @HiddenFlds AND ");
				}
				if (!string.IsNullOrWhiteSpace(model.ByFlds)) {
					strSql.Append("ByFlds = @ByFlds AND ");
				}
				if (!string.IsNullOrWhiteSpace(model.ExpDesc)) {
					strSql.Append("ExpDesc = @ExpDesc AND ");
				}

				if (!string.IsNullOrWhiteSpace(model.ExpSpec)) {
					strSql.Append("ExpSpec = @ExpSpec AND ");
				}

				if (model.Lock > 0) {
					strSql.Append("[Lock] = @Lock AND ");
				}

				if (model.Unlock > 0) {
					strSql.Append("[Unlock] = @Unlock AND ");
				}

				if (model.InitData > 0) {
					strSql.Append("InitData = @InitData AND ");
				}

				if (model.DeleteDetails > 0) {
					strSql.Append("DeleteDetails = @DeleteDetails AND ");
				}

				if (model.InitPic > 0) {
					strSql.Append("InitPic = @InitPic AND ");
				}

				if (model.CanWatchWfProc > 0) {
					strSql.Append("CanWatchWfProc = @CanWatchWfProc AND ");
				}

				if (model.CreateWord > 0) {
					strSql.Append("CreateWord = @CreateWord AND ");
				}
			}
			// Closes the dangling "AND " left by the last filter, or completes a WHERE with no
			// filters. Example: AuthId=7 and ObjId=3 give "WHERE AuthId = @AuthId AND ObjId =
			// @ObjId AND 1 = 1".
			strSql.Append("1 = 1");
			// The same model supplies the parameter values, so each placeholder appended above
			// reads the same field that was tested.
			try {
				//执行操作。
				return DBWrapper.GetModel<ES_AclModel>(strSql.ToString(), dbName, model);
			}
			catch (Exception ex) {
				// Builds the log message from model.AuthId and the serialized model.
				LogHelper.Error("查询ES_Acl信息失败!AuthId:" + model.AuthId + ",model:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
			}
			// Reached only after an exception, so null here means a failed query that was logged,
			// in addition to the no-data case named in the summary.
			return null;
		}
		#endregion

		#region 查询ES_Acl结果集

		///<summary>
		///根据输入条件查询多行多列数据。
		///</summary>
		///<param name="model">ES_AclModel查询条件</param>
		///<returns>返回满足条件的数据集</returns>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static List<ES_AclModel> GetList(ES_AclModel model, string dbName) {
 
			// Uses the same column list and filter rules as Get, but returns every matching row.
			StringBuilder strSql = new StringBuilder(@"SELECT
				[AuthId]
			,[ObjId]
			,[AuthBy]
			,[AuthType]
			,[UserId]
			,[RoleId]
			,[DeptScope]
			,[DeptIds]
			,[R]
			,[Export]
			,[C]
			,[U]
			,[D]
			,[ReadScope]
			,[PartInProc]
			,[FillBySub]
			,[FillBySuper]
			,[SelfUpd]
			,[Prt]
			,[SaveLocal]
			,[FillFlds]
			,[HiddenFlds]
			,[ByFlds]
			,[ExpDesc]
			,[ExpSpec]
			,[Lock]
			,[Unlock]
			,[InitData]
			,[DeleteDetails]
			,[InitPic]
			,[CanWatchWfProc]
			,[CreateWord] FROM [ES_Acl] WHERE ");
			// A null model leaves only "1 = 1", so the whole table is returned.
			if (model != null) {
				if (model.AuthId > 0) {
					strSql.Append("AuthId = @AuthId AND ");
				}

				if (model.ObjId > 0) {
					strSql.Append("ObjId = @ObjId AND ");
				}

				if (model.AuthBy > 0) {
					strSql.Append("AuthBy = @AuthBy AND ");
				}

				if (model.UserId > 0) {
					strSql.Append("UserId = @UserId AND ");
				}

				if (model.RoleId > 0) {
					strSql.Append("RoleId = @RoleId AND ");
				}

				// DeptScope filters only when above 0, unlike Update, where 0 is written.
				if (model.DeptScope > 0) {
					strSql.Append("DeptScope = @DeptScope AND ");
				}

				if (!string.IsNullOrWhiteSpace(model.DeptIds)) {
					strSql.Append("DeptIds = @DeptIds AND ");
				}
				if (model.R > 0) {
					strSql.Append("R = @R AND ");
				}

				if (model.Export > 0) {
					strSql.Append("Export = @Export AND ");
				}

				if (model.C > 0) {
					strSql.Append("C = @C AND ");
				}

				if (model.U > 0) {
					strSql.Append("U = @U AND ");
				}

				if (model.D > 0) {
					strSql.Append("D = @D AND ");
				}

				if (model.ReadScope > 0) {
					strSql.Append("ReadScope = @ReadScope AND ");
				}

				if (model.PartInProc > 0) {
					strSql.Append("PartInProc = @PartInProc AND ");
				}

				if (model.FillBySub > 0) {
					strSql.Append("FillBySub = @FillBySub AND ");
				}

				if (model.FillBySuper > 0) {
					strSql.Append("FillBySuper = @FillBySuper AND ");
				}

				if (model.SelfUpd > 0) {
					strSql.Append("SelfUpd = @SelfUpd AND ");
				}

				if (model.Prt > 0) {
					strSql.Append("Prt = @Prt AND ");
				}

				if (model.SaveLocal > 0) {
					strSql.Append("SaveLocal = @SaveLocal AND ");
				}

				if (!string.IsNullOrWhiteSpace(model.FillFlds)) {
					strSql.Append("FillFlds = @FillFlds AND ");
				}
				if (!string.IsNullOrWhiteSpace(model.HiddenFlds)) {
					strSql.Append("HiddenFlds = @HiddenFlds AND ");
				}
				if (!string.IsNullOrWhiteSpace(model.ByFlds)) {
					strSql.Append("ByFlds = @ByFlds AND ");
				}
				if (!string.IsNullOrWhiteSpace(model.ExpDesc)) {
					strSql.Append("ExpDesc = @ExpDesc AND ");
				}

				if (!string.IsNullOrWhiteSpace(model.ExpSpec)) {
					strSql.Append("ExpSpec = @ExpSpec AND ");
				}

				if (model.Lock > 0) {
					strSql.Append("[Lock] = @Lock AND ");
				}

				if (model.Unlock > 0) {
					strSql.Append("[Unlock] = @Unlock AND ");
				}

				if (model.InitData > 0) {
					strSql.Append("InitData = @InitData AND ");
				}

				if (model.DeleteDetails > 0) {
					strSql.Append("DeleteDetails = @DeleteDetails AND ");
				}

				if (model.InitPic > 0) {
					strSql.Append("InitPic = @InitPic AND ");
				}

				if (model.CanWatchWfProc > 0) {
					strSql.Append("CanWatchWfProc = @CanWatchWfProc AND ");
				}

				if (model.CreateWord > 0) {
					strSql.Append("CreateWord = @CreateWord AND ");
				}
			}
			// Terminates the chain of "AND " fragments exactly as in Get.
			strSql.Append("1 = 1");
			try {
				//执行操作。
				return DBWrapper.GetList<ES_AclModel>(strSql.ToString(), dbName, model);
			}
			catch (Exception ex) {
				// Logs the failing criteria, including the serialized model, before falling
				// through to return null.
				LogHelper.Error("查询ES_Acl信息失败!AuthId:" + model.AuthId + ",model:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
			}
			// Null is returned only after a logged exception, so callers should check for null
			// before using the list.
			return null;
		}
		#endregion
	}
}
