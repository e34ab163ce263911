/*
 * Reads rows from the ES_Tmp table by example: the caller fills an ES_TmpModel with the values to
 * match, and Get or GetList turns each set property into an equality condition joined with AND. A
 * numeric property counts as set when it is above zero, and a string counts as set when it is not
 * null, empty or whitespace. The model is passed to DBWrapper as the parameter object for the @
 * placeholders. Get returns one model and GetList a list. Both log a failure through LogHelper,
 * using ToLogJson for the model, and then return null.
 */
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace MiviBex.DAL
{
    public class ES_TmpDAL
    {
        public static ES_TmpModel Get(ES_TmpModel model, string dbName)
        {
            // The constant 1=1 lets every later condition start with AND, whether or not an
            // earlier condition was added.
            StringBuilder SQL = new StringBuilder("SELECT * FROM ES_Tmp where 1=1");
            // A null model adds no condition, so the query covers the whole table and
            // DBWrapper.GetModel decides which single row comes back.
            if (model!=null)
            {
                if (!string.IsNullOrWhiteSpace(model.RtId))
                {
                    SQL.Append(" AND RtId=@RtId");
                }

				if (model.ObjId >0)
				{
					SQL.Append(" AND ObjId=@ObjId");
				}

				if (!string.IsNullOrWhiteSpace(model.RtNo))
				{
					SQL.Append(" AND RtNo=@RtNo");
				}

				if (!string.IsNullOrWhiteSpace(model.RtName))
				{
					SQL.Append(" AND RtName=@RtName");
				}

				// State and every flag below it are filtered only when positive, so rows holding 0
				// in these columns cannot be singled out here.
				if (model.State >0)
				{
					SQL.Append(" AND State=@State");
				}

				if (model.ClassId >0)
				{
					SQL.Append(" AND ClassId=@ClassId");
				}

				if (model.CreUId >0)
				{
					SQL.Append(" AND CreUId=@CreUId");
				}

				if (!string.IsNullOrWhiteSpace(model.CreUName))
				{
					SQL.Append(" AND CreUName=@CreUName");
				}

				if (model.UpdUId >0)
				{
					SQL.Append(" AND UpdUId=@UpdUId");
				}

				if (!string.IsNullOrWhiteSpace(model.UpdUName))
				{
					SQL.Append(" AND UpdUName=@UpdUName");
				}

				if (model.QryOnly >0)
				{
					SQL.Append(" AND QryOnly=@QryOnly");
				}

				if (model.IfCheckOut >0)
				{
					SQL.Append(" AND IfCheckOut=@IfCheckOut");
				}

				if (model.CheckOutBy >0)
				{
					SQL.Append(" AND CheckOutBy=@CheckOutBy");
				}

				if (!string.IsNullOrWhiteSpace(model.CheckOutByName))
				{
					SQL.Append(" AND CheckOutByName=@CheckOutByName");
				}

				if (!string.IsNullOrWhiteSpace(model.CheckOutBySesId))
				{
					SQL.Append(" AND CheckOutBySesId=@CheckOutBySesId");
				}

				if (model.ProtectType >0)
				{
					SQL.Append(" AND ProtectType=@ProtectType");
				}

				if (!string.IsNullOrWhiteSpace(model.RtPwd))
				{
					// When RtPwd is given, it is used in the filter like any other string, so the
					// stored value must match it exactly.
					SQL.Append(" AND RtPwd=@RtPwd");
				}

				if (model.IfLockByExp >0)
				{
					SQL.Append(" AND IfLockByExp=@IfLockByExp");
				}

				if (!string.IsNullOrWhiteSpace(model.LockExpText))
				{
					SQL.Append(" AND LockExpText=@LockExpText");
				}

				if (!string.IsNullOrWhiteSpace(model.LockExpSpec))
				{
					SQL.Append(" AND LockExpSpec=@LockExpSpec");
				}

				// LockDependDate is compared with zero, so it follows the positive-number rule
				// rather than the non-blank string rule.
				if (model.LockDependDate >0)
				{
					SQL.Append(" AND LockDependDate=@LockDependDate");
				}

				if (model.IfMakeWeb >0)
				{
					SQL.Append(" AND IfMakeWeb=@IfMakeWeb");
				}

				if (model.Ver >0)
				{
					SQL.Append(" AND Ver=@Ver");
				}

				if (model.IndexType >0)
				{
					SQL.Append(" AND IndexType=@IndexType");
				}

				if (!string.IsNullOrWhiteSpace(model.IndexDesc))
				{
					SQL.Append(" AND IndexDesc=@IndexDesc");
				}

				if (!string.IsNullOrWhiteSpace(model.IndexSpec))
				{
					SQL.Append(" AND IndexSpec=@IndexSpec");
				}

				if (model.HasNoticeExp >0)
				{
					SQL.Append(" AND HasNoticeExp=@HasNoticeExp");
				}

				if (model.FileFormat >0)
				{
					SQL.Append(" AND FileFormat=@FileFormat");
				}

				if (model.IsCaxForm >0)
				{
					SQL.Append(" AND IsCaxForm=@IsCaxForm");
				}

				if (model.HasGrp >0)
				{
					SQL.Append(" AND HasGrp=@HasGrp");
				}

				if (model.IfLockDeleteByExp >0)
				{
					SQL.Append(" AND IfLockDeleteByExp=@IfLockDeleteByExp");
				}

				if (!string.IsNullOrWhiteSpace(model.LockDeleteExpText))
				{
					SQL.Append(" AND LockDeleteExpText=@LockDeleteExpText");
				}

				if (!string.IsNullOrWhiteSpace(model.LockDeleteExpSpec))
				{
					SQL.Append(" AND LockDeleteExpSpec=@LockDeleteExpSpec");
				}

				if (model.LockDeleteDependDate >0)
				{
					SQL.Append(" AND LockDeleteDependDate=@LockDeleteDependDate");
				}

				if (model.OrdNum >0)
				{
					SQL.Append(" AND OrdNum=@OrdNum");
				}

				if (!string.IsNullOrWhiteSpace(model.LockDts))
				{
					SQL.Append(" AND LockDts=@LockDts");
				}

				if (!string.IsNullOrWhiteSpace(model.LockJoinCond))
				{
					SQL.Append(" AND LockJoinCond=@LockJoinCond");
				}

				if (!string.IsNullOrWhiteSpace(model.LockDeleteDts))
				{
					SQL.Append(" AND LockDeleteDts=@LockDeleteDts");
				}

				if (!string.IsNullOrWhiteSpace(model.LockDeleteJoinCond))
				{
					SQL.Append(" AND LockDeleteJoinCond=@LockDeleteJoinCond");
				}
			}

            try
            {
                // The whole model is passed as the parameter object, including properties that
                // added no condition.
                return DBWrapper.GetModel<ES_TmpModel>(SQL.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // ToLogJson is used here rather than a plain serialize so RtPwd stays out of the log.
                LogHelper.Error("Get 数据访问类出错！【model.RtId：" + model?.RtId + "】【参数：" + ToLogJson(model) + "】", ex);
                // A null return therefore means the query failed, and the cause is in the log.
                return null;
            }
        }
		
        /// <summary>
        /// Builds exactly the same set of conditions as Get, so the two must be kept in step when a
        /// column is added or removed. Only the DBWrapper.GetList call and the return type differ.
        /// </summary>
        public static List<ES_TmpModel> GetList(ES_TmpModel model, string dbName)
        {
            StringBuilder SQL = new StringBuilder("SELECT * FROM ES_Tmp where 1=1");
            // With a null model there is no condition, and every ES_Tmp row is requested.
            if (model!=null)
            {
                if (!string.IsNullOrWhiteSpace(model.RtId))
                {
                    SQL.Append(" AND RtId=@RtId");
                }

				if (model.ObjId >0)
				{
					SQL.Append(" AND ObjId=@ObjId");
				}

				if (!string.IsNullOrWhiteSpace(model.RtNo))
				{
					SQL.Append(" AND RtNo=@RtNo");
				}

				if (!string.IsNullOrWhiteSpace(model.RtName))
				{
					SQL.Append(" AND RtName=@RtName");
				}

				if (model.State >0)
				{
					SQL.Append(" AND State=@State");
				}

				if (model.ClassId >0)
				{
					SQL.Append(" AND ClassId=@ClassId");
				}

				if (model.CreUId >0)
				{
					SQL.Append(" AND CreUId=@CreUId");
				}

				if (!string.IsNullOrWhiteSpace(model.CreUName))
				{
					SQL.Append(" AND CreUName=@CreUName");
				}

				if (model.UpdUId >0)
				{
					SQL.Append(" AND UpdUId=@UpdUId");
				}

				if (!string.IsNullOrWhiteSpace(model.UpdUName))
				{
					SQL.Append(" AND UpdUName=@UpdUName");
				}

				if (model.QryOnly >0)
				{
					SQL.Append(" AND QryOnly=@QryOnly");
				}

				if (model.IfCheckOut >0)
				{
					SQL.Append(" AND IfCheckOut=@IfCheckOut");
				}

				if (model.CheckOutBy >0)
				{
					SQL.Append(" AND CheckOutBy=@CheckOutBy");
				}

				if (!string.IsNullOrWhiteSpace(model.CheckOutByName))
				{
					SQL.Append(" AND CheckOutByName=@CheckOutByName");
				}

				if (!string.IsNullOrWhiteSpace(model.CheckOutBySesId))
				{
					SQL.Append(" AND CheckOutBySesId=@CheckOutBySesId");
				}

				if (model.ProtectType >0)
				{
					SQL.Append(" AND ProtectType=@ProtectType");
				}

				if (!string.IsNullOrWhiteSpace(model.RtPwd))
				{
					SQL.Append(" AND RtPwd=@RtPwd");
				}

				if (model.IfLockByExp >0)
				{
					SQL.Append(" AND IfLockByExp=@IfLockByExp");
				}

				if (!string.IsNullOrWhiteSpace(model.LockExpText))
				{
					SQL.Append(" AND LockExpText=@LockExpText");
				}

				if (!string.IsNullOrWhiteSpace(model.LockExpSpec))
				{
					SQL.Append(" AND LockExpSpec=@LockExpSpec");
				}

				if (model.LockDependDate >0)
				{
					SQL.Append(" AND LockDependDate=@LockDependDate");
				}

				if (model.IfMakeWeb >0)
				{
					SQL.Append(" AND IfMakeWeb=@IfMakeWeb");
				}

				if (model.Ver >0)
				{
					SQL.Append(" AND Ver=@Ver");
				}

				if (model.IndexType >0)
				{
					SQL.Append(" AND IndexType=@IndexType");
				}

				if (!string.IsNullOrWhiteSpace(model.IndexDesc))
				{
					SQL.Append(" AND IndexDesc=@IndexDesc");
				}

				if (!string.IsNullOrWhiteSpace(model.IndexSpec))
				{
					SQL.Append(" AND IndexSpec=@IndexSpec");
				}

				if (model.HasNoticeExp >0)
				{
					SQL.Append(" AND HasNoticeExp=@HasNoticeExp");
				}

				if (model.FileFormat >0)
				{
					SQL.Append(" AND FileFormat=@FileFormat");
				}

				if (model.IsCaxForm >0)
				{
					SQL.Append(" AND IsCaxForm=@IsCaxForm");
				}

				if (model.HasGrp >0)
				{
					SQL.Append(" AND HasGrp=@HasGrp");
				}

				if (model.IfLockDeleteByExp >0)
				{
					SQL.Append(" AND IfLockDeleteByExp=@IfLockDeleteByExp");
				}

				if (!string.IsNullOrWhiteSpace(model.LockDeleteExpText))
				{
					SQL.Append(" AND LockDeleteExpText=@LockDeleteExpText");
				}

				if (!string.IsNullOrWhiteSpace(model.LockDeleteExpSpec))
				{
					SQL.Append(" AND LockDeleteExpSpec=@LockDeleteExpSpec");
				}

				if (model.LockDeleteDependDate >0)
				{
					SQL.Append(" AND LockDeleteDependDate=@LockDeleteDependDate");
				}

				if (model.OrdNum >0)
				{
					SQL.Append(" AND OrdNum=@OrdNum");
				}

				if (!string.IsNullOrWhiteSpace(model.LockDts))
				{
					SQL.Append(" AND LockDts=@LockDts");
				}

				if (!string.IsNullOrWhiteSpace(model.LockJoinCond))
				{
					SQL.Append(" AND LockJoinCond=@LockJoinCond");
				}

				if (!string.IsNullOrWhiteSpace(model.LockDeleteDts))
				{
					SQL.Append(" AND LockDeleteDts=@LockDeleteDts");
				}

				if (!string.IsNullOrWhiteSpace(model.LockDeleteJoinCond))
				{
					SQL.Append(" AND LockDeleteJoinCond=@LockDeleteJoinCond");
				}
			}

            try
            {
                return DBWrapper.GetList<ES_TmpModel>(SQL.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("GetList 数据访问类出错！【model.RtId：" + model?.RtId + "】【参数：" + ToLogJson(model) + "】", ex);
                // Unlike ES_TmpClassDAL.GetList, which rethrows, this method logs the failure and
                // returns null, so callers must check for null before iterating.
                return null;
            }
        }

        /// <summary>
        /// Converts the model to a JObject so one property can be removed before the text is
        /// written. JObject.Remove returns false rather than throwing when the name is absent. If
        /// the property's serialized name changed, the removal would silently match nothing.
        /// </summary>
        private static string ToLogJson(ES_TmpModel model)
        {
            Newtonsoft.Json.Linq.JObject json = Newtonsoft.Json.Linq.JObject.FromObject(model);
            json.Remove("RtPwd");
            // Formatting.None writes the JSON without indentation or line breaks, which keeps it
            // inside the single log message.
            return json.ToString(Newtonsoft.Json.Formatting.None);
        }

    }
}
