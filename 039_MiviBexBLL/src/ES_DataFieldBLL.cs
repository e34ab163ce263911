using System.Collections.Generic;
using System.Linq;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    /// <summary>
    /// 数据字段 (ES_DataField): the fields of a registered data table, and the select list of
    /// a table's fields.
    /// </summary>
    public partial class ES_DataFieldBLL
    {
        public static int Add(ES_DataFieldModel model)
        {
            return ES_DataFieldDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        public static int DeleteByDtId(int dtId)
        {
            return ES_DataFieldDAL.DeleteByDtId(dtId, ES_ApplicationBLL.GetDBName());
        }

        public static ES_DataFieldModel Get(ES_DataFieldModel model)
        {
            return ES_DataFieldDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>The fields of a data table, in their order.</summary>
        public static List<ES_DataFieldModel> GetFieldList(ES_DataTableModel dt)
        {
            return GetFieldList(dt.DtId);
        }

        public static List<ES_DataFieldModel> GetFieldList(int dtId)
        {
            return (ES_DataFieldDAL.GetList(dtId, ES_ApplicationBLL.GetDBName()) ?? new List<ES_DataFieldModel>()).OrderBy(f => f.FldNo).ToList();
        }

        /// <summary>The select list of a data table's fields: "Table.Field,Table.Field".</summary>
        public static string GetFieldStr(ES_DataTableModel dt)
        {
            return GetFieldStr(dt.DtId, dt.DtName);
        }

        public static string GetFieldStr(int dtId, string dtName)
        {
            return string.Join(",", GetFieldList(dtId).Select(f => dtName + "." + f.FldName));
        }
    }
}
