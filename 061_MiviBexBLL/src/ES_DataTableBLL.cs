/*
 * Deletes a data set's temporary table data for a node by filling a delete template, then returns
 * a success message.
 */
using System;
using CLDBCommon;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using ESCore3;
using Newtonsoft.Json;
using MiviBex.Biz.DWNT_DE;
using MiviBex.Biz.DWNT_BI;
using MiviBex.Biz.Neo4j;
using MiviBex.Biz.BIDBExecute;

namespace MiviBex.BLL
{
    public class ES_DataTableBLL
    {
        #region  筛选数据集
        /// <summary>
        /// 筛选数据集
        /// </summary>
        public static String PageDataTable_del(string DsID, string NodeID_Doing)
        {
            //删除临时表格
            if (NodeID_Doing != "0")
            {
                // Both values have their quotes doubled before substitution. When NodeID_Doing is
                // "0" no delete runs, yet the same success message is returned.
                string sql = CSql_SERIA.DataTable_dsdel_sql.Replace("{0}", (DsID ?? "").Replace("'", "''"))
                    .Replace("{NodeID_Doing}", (NodeID_Doing ?? "").Replace("'", "''"));

                CDAL.ExecuteSql(sql);
            }
            return "删除成功!";
        }
        #endregion
    }
}
