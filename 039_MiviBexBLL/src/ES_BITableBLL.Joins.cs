using System.Collections.Generic;
using System.Linq;
using MiviBex.Model;

namespace MiviBex.BLL
{
    public partial class ES_BITableBLL
    {
        /// <summary>The join of each relation type (ES_BITableRelation.ReType).</summary>
        static readonly Dictionary<int, string> JoinTypeDict = new Dictionary<int, string>
        {
            { (int)ERelationType.LEFT, " left join" }, { (int)ERelationType.INNER, " inner join" }, { (int)ERelationType.RIGHT, " right join" },
            { (int)ERelationType.FULL, " full join" }, { (int)ERelationType.UNION_LEFT, " left join" },
        };

        /// <summary>
        /// The field whose related right-hand fields ("id;id;") hold tableFldId, or 0.
        /// </summary>
        static int GetDataByDict(Dictionary<int, string> dict, int tableFldId)
        {
            return dict.FirstOrDefault(d => d.Value.Split(';').Contains(tableFldId.ToString())).Key;
        }

        /// <summary>
        /// The FROM clause of an object's data tables: the first table, the others joined to it
        /// on the case record id that every table of an object carries.
        /// </summary>
        static string GetJoinExpr(List<ES_DataTableModel> dtList)
        {
            string main = dtList[0].DtName;
            return main + string.Concat(dtList.Skip(1).Select(dt => " left join " + dt.DtName + " on " + dt.DtName + ".RcId=" + main + ".RcId"));
        }

        /// <summary>The column of a workflow task in the continuation table: the task's name.</summary>
        static string GetFormulaByFlowId(ES_WfTaskModel task)
        {
            return task.TName;
        }
    }
}
