/*
 * Reads and writes class records that form a parent-child tree through SuperId. Add, Update and
 * Delete go through ESTmpClassRepo on the cached session connection. Reads and GetOrdNum go
 * through ES_TmpClassDAL with the application's database name. Lists come back sorted by OrdNum,
 * and GetZNode serializes them as flat nodes.
 */
using MiviBex.DAL;
using MiviBex.Model;
using MiviBex.Common;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace MiviBex.BLL
{
	public class ES_TmpClassBLL
	{
		public static int Add(ES_TmpClassModel model)
		 {
			// 自动给CreTime赋值
			model.CreTime = DateTime.Now;
			// The new id is taken before the insert, so it is stored on the row and returned to
			// the caller.
			model.ClassId = ES_SysIdDAL.GetSysId(CESEnum_SysId.SysIdTmpClass, 1, ES_ApplicationBLL.GetDBName());
			// Connect is called on each new repository before any add, update or delete on it.
			ESTmpClassRepo repo = new ESTmpClassRepo();
			repo.Connect(ES_SesLogBLL.GetByCache().Conn);
			ESTmpClass item = model;
			repo.AddItem(ref item);
			return model.ClassId;
		}
		public static int Update(ES_TmpClassModel model)
		{
			// 自动给UpdTime赋值
			model.UpdTime = DateTime.Now;
			ESTmpClassRepo repo = new ESTmpClassRepo();
			repo.Connect(ES_SesLogBLL.GetByCache().Conn);
			// Only the parent, name, order and updater fields are copied onto the stored row, so
			// CreTime keeps its saved value.
			ESTmpClass item = repo.GetOne(model.ClassId);
			item.SuperId = model.SuperId;
			item.ClassName = model.ClassName;
			item.OrdNum = model.OrdNum;
			item.UpdUid = model.UpdUid;
			item.UpdTime = model.UpdTime;
			item.UpdUName = model.UpdUName;
			repo.UpdateItem(ref item);
			// The class id is returned, not a count of changed rows.
			return model.ClassId;
		}
		public static int Delete(int classId) {
			ESTmpClassRepo repo = new ESTmpClassRepo();
			repo.Connect(ES_SesLogBLL.GetByCache().Conn);
			bool rlt = repo.DeleteItem(classId);
			// A failed delete returns 0, and a success returns 1.
			if (!rlt) return 0;
			return 1;
		}

		public static int GetOrdNum(int pId)
		{
			return ES_TmpClassDAL.GetOrdNum(pId, ES_ApplicationBLL.GetDBName());
		}

		public static ES_TmpClassModel Get(ES_TmpClassModel model)
		{
			// A null model, or an id below 1 such as 0, returns null without a query.
			if(model == null || model.ClassId < 1) { return null; }
			return ES_TmpClassDAL.Get(model, ES_ApplicationBLL.GetDBName());
		}

		public static List<ES_TmpClassModel> GetList(ES_TmpClassModel model = null)
		{
			List<ES_TmpClassModel> list = ES_TmpClassDAL.GetList(model, ES_ApplicationBLL.GetDBName());
			// OrderBy is stable, so classes with the same OrdNum keep the DAL's order. A null list
			// is passed on as null.
			if(list != null) { list = list.OrderBy(b=>b.OrdNum).ToList(); }
			return list;
		}

		public static string GetZNode()
		{
			// A null list becomes an empty one, so serialization still runs. Each node takes pId
			// from SuperId and gets the same fixed open, nocheck and title values.
			var list = (GetList(null) ?? new List<ES_TmpClassModel>()).Select(b => new
			{
				Id = b.ClassId,
				pId = b.SuperId,
				name = b.ClassName,
				open = true,
				nocheck = false,
				title = "0"
			}).ToList();
			return ConvertHelper.ToJson(list);
		}
	}
}
