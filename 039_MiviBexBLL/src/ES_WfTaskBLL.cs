/*
 * Reads workflow tasks through ES_WfTaskDAL with the application's database name, either one task
 * by model or a list for an object id.
 */
using MiviBex.DAL;
using MiviBex.Model;
using MiviBex.Common;
using System.Collections.Generic;
using MiviBex.BLL;

namespace MiviBex.BLL
{
	public class ES_WfTaskBLL
	{
		public static ES_WfTaskModel Get(ES_WfTaskModel model)
		{
			return ES_WfTaskDAL.Get(model, ES_ApplicationBLL.GetDBName());
		}

		public static List<ES_WfTaskModel> GetList(int objId)
		{
			return ES_WfTaskDAL.GetList(objId, ES_ApplicationBLL.GetDBName());
		}
	}
}
