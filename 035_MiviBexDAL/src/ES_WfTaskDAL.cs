/*
 * Reads rows from the ES_WfTask table through DBWrapper. Get matches one row by example: it adds
 * an AND condition for each positive number or non-blank string in the model, passes the model as
 * the parameter object, and returns null after logging on failure. GetList instead selects the
 * rows whose TId, divided by 1,000,000, equals a given id. It also returns null after logging on
 * failure.
 */
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace MiviBex.DAL
{
    public class ES_WfTaskDAL
    {

        public static ES_WfTaskModel Get(ES_WfTaskModel model, string dbName)
        {
            StringBuilder SQL = new StringBuilder("SELECT * FROM ES_WfTask where 1=1");
            // A null model skips all conditions, and the catch block reads model?.TId so that the
            // log message can still be built.
            if (model!=null)
            {
                if (model.TId >0)
                {
                    SQL.Append(" AND TId=@TId");
                }

				if (model.PId >0)
				{
					SQL.Append(" AND PId=@PId");
				}

				if (model.TType >0)
				{
					SQL.Append(" AND TType=@TType");
				}

				if (!string.IsNullOrWhiteSpace(model.RtId))
				{
					SQL.Append(" AND RtId=@RtId");
				}

				if (!string.IsNullOrWhiteSpace(model.TName))
				{
					SQL.Append(" AND TName=@TName");
				}

				if (!string.IsNullOrWhiteSpace(model.TDesc))
				{
					SQL.Append(" AND TDesc=@TDesc");
				}

				if (!string.IsNullOrWhiteSpace(model.ShapeName))
				{
					SQL.Append(" AND ShapeName=@ShapeName");
				}

				if (model.Flag >0)
				{
					SQL.Append(" AND Flag=@Flag");
				}

				if (model.IfReadOnly >0)
				{
					SQL.Append(" AND IfReadOnly=@IfReadOnly");
				}

				if (model.IfSendSms >0)
				{
					SQL.Append(" AND IfSendSms=@IfSendSms");
				}

				if (model.IfSendEmail >0)
				{
					SQL.Append(" AND IfSendEmail=@IfSendEmail");
				}

				if (model.CanReturn >0)
				{
					SQL.Append(" AND CanReturn=@CanReturn");
				}

				// PIdNew, RtIdNew and TIdNew are matched as separate columns, each under the same
				// positive or non-blank rule as the rest.
				if (model.PIdNew >0)
				{
					SQL.Append(" AND PIdNew=@PIdNew");
				}

				if (!string.IsNullOrWhiteSpace(model.RtIdNew))
				{
					SQL.Append(" AND RtIdNew=@RtIdNew");
				}

				if (model.TIdNew >0)
				{
					SQL.Append(" AND TIdNew=@TIdNew");
				}

				if (model.JointType >0)
				{
					SQL.Append(" AND JointType=@JointType");
				}

				if (model.JointNum >0)
				{
					SQL.Append(" AND JointNum=@JointNum");
				}

				if (model.JointNumType >0)
				{
					SQL.Append(" AND JointNumType=@JointNumType");
				}

				if (model.IfJointData >0)
				{
					SQL.Append(" AND IfJointData=@IfJointData");
				}

				if (model.QuickOpen >0)
				{
					SQL.Append(" AND QuickOpen=@QuickOpen");
				}

				if (!string.IsNullOrWhiteSpace(model.SaveCaption))
				{
					SQL.Append(" AND SaveCaption=@SaveCaption");
				}

				if (!string.IsNullOrWhiteSpace(model.SavePrompt))
				{
					SQL.Append(" AND SavePrompt=@SavePrompt");
				}

				if (model.DelFlag >0)
				{
					SQL.Append(" AND DelFlag=@DelFlag");
				}

				if (model.CommitByDataWriter >0)
				{
					SQL.Append(" AND CommitByDataWriter=@CommitByDataWriter");
				}

				if (model.LogoutAfterCommit >0)
				{
					SQL.Append(" AND LogoutAfterCommit=@LogoutAfterCommit");
				}

				if (model.SaveRetData >0)
				{
					SQL.Append(" AND SaveRetData=@SaveRetData");
				}

				if (model.BackData >0)
				{
					SQL.Append(" AND BackData=@BackData");
				}

				if (model.NoTempSave >0)
				{
					SQL.Append(" AND NoTempSave=@NoTempSave");
				}

				if (model.PrtEnabled >0)
				{
					SQL.Append(" AND PrtEnabled=@PrtEnabled");
				}

				if (model.CanBatchDealWi >0)
				{
					SQL.Append(" AND CanBatchDealWi=@CanBatchDealWi");
				}

				if (model.PrtReadEnabled >0)
				{
					SQL.Append(" AND PrtReadEnabled=@PrtReadEnabled");
				}
			}

            try
            {
                return DBWrapper.GetModel<ES_WfTaskModel>(SQL.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Get 数据访问类出错！【model.TId：" + model?.TId + "】【参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model) + "】", ex);
                // The whole model is serialized into the log, and the caller sees only null.
                return null;
            }
        }

        /// <summary>
        /// objId is bound as the TId parameter through an anonymous object, and the condition
        /// compares TId divided by 1,000,000 with it. If TId is an integer column, the division
        /// truncates: objId 12 matches TId 12000000 through 12999999, so 12000345 is returned and
        /// 13000000 is not.
        /// </summary>
        public static List<ES_WfTaskModel> GetList(int objId, string dbName)
        {
            StringBuilder SQL = new StringBuilder("SELECT * FROM ES_WfTask where 1=1 AND TId/1000000=@TId");

            try
            {
                return DBWrapper.GetList<ES_WfTaskModel>(SQL.ToString(), dbName, new { TId = objId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("GetList 数据访问类出错！【TId：" + objId + "】", ex);
            }
            // Reached only after a logged failure, because a successful call returns inside the
            // try.
            return null;
        }
    }
}
