/*
 * Passes view-table records to ES_ViewTableDAL, together with the application's database name, for
 * adding, updating, deleting, reading one record and listing.
 */
using MiviBex.DAL;
using MiviBex.Model;
using MiviBex.Common;
using System.Collections.Generic;
using MiviBex.BLL;

namespace MiviBex.BLL
{
	public class ES_ViewTableBLL
	{
		public static int Add(ES_ViewTableModel model)
		{
			// Add replaces null text fields with empty strings before the insert. Update passes
			// its model through unchanged, so null fields reach the DAL there.
			model.SelectStmt = model.SelectStmt ?? string.Empty;
			model.CreateStmt = model.CreateStmt ?? string.Empty;
			model.ViewDesc = model.ViewDesc ?? string.Empty;
			model.BaseTables = model.BaseTables ?? string.Empty;
			model.JoinCond = model.JoinCond ?? string.Empty;
			model.filter = model.filter ?? string.Empty;
			model.Remark = model.Remark ?? string.Empty;
			return ES_ViewTableDAL.Add(model, ES_ApplicationBLL.GetDBName());
		}

		public static int Update(ES_ViewTableModel model)
		{
			return ES_ViewTableDAL.Update(model, ES_ApplicationBLL.GetDBName());
		}

		public static int Delete(int id)
		{
			return ES_ViewTableDAL.Delete(id, ES_ApplicationBLL.GetDBName());
		}

		public static ES_ViewTableModel Get(ES_ViewTableModel model)
		{
			return ES_ViewTableDAL.Get(model, ES_ApplicationBLL.GetDBName());
		}

		public static List<ES_ViewTableModel> GetList(ES_ViewTableModel model)
		{
			return ES_ViewTableDAL.GetList(model, ES_ApplicationBLL.GetDBName());
		}
	}
}
