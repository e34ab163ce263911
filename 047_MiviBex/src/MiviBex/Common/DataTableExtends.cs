/*
 * Turns DataTable rows into JSON array text and cuts a table down to one page of rows, using a
 * page length read from configuration once, when the class is first used.
 */
using System;
using System.Data;
using System.Linq;
using System.Text;
using System.Web;

namespace MiviBex.Common
{
    public static class DataTableExtends
    {
        /// <summary>
        /// Shared by every call to Page. The static constructor replaces it with the configured
        /// PageSize, and any value not above zero falls back to 10.
        /// </summary>
        public static int PageSize = 10;

        static DataTableExtends()
        {
            PageSize = ConfigHelper.GetInt32Value("PageSize");
            PageSize = PageSize > 0 ? PageSize : 10;
        }

        /// <summary>
        /// 将数据表转换成JSON格式字符串
        /// </summary>
        /// <param name="dt"></param>
        /// <param name="columns"></param>
        /// <returns></returns>
        public static string ToJson(this DataTable dt, string[] columns = null)
        {
            StringBuilder jsonString = new StringBuilder();
            jsonString.Append("[");
            DataRow dr;

            for (int i = 0; i < dt.Rows.Count; i++)
            {
                dr = dt.Rows[i];
                jsonString.Append("{");
                var dic = new System.Collections.Generic.Dictionary<string, object>();
                foreach (DataColumn dataColumn in dt.Columns)
                {
                    // A null columns array keeps every column; otherwise only names found in the
                    // array are written.
                    if (columns == null || columns.Contains(dataColumn.ColumnName))
                    {
                        // Every value is written as a JSON string and DBNull becomes an empty
                        // string, so numbers and booleans come out quoted.
                        jsonString.Append(string.Format(@"""{0}"":""{1}"",", HttpUtility.JavaScriptStringEncode(dataColumn.ColumnName),
                                                              dr[dataColumn] == DBNull.Value ? "" : HttpUtility.JavaScriptStringEncode(dr[dataColumn].ToString())));
                    }
                }

                jsonString.Remove(jsonString.Length - 1, 1);
                jsonString.Append("},");
            }

            // Drops the comma after the last object only when at least one row was written; an
            // empty table yields [].
            if (jsonString.Length > 1) jsonString.Remove(jsonString.Length - 1, 1);
            jsonString.Append("]");
            return jsonString.ToString();
        }

        /// <summary>
        /// 分页
        /// </summary>
        /// <param name="table"></param>
        /// <param name="pageId"></param>
        /// <param name="pageCount"></param>
        /// <returns></returns>
        public static DataTable Page(this DataTable table, int pageId, ref int pageCount)
        {
            // PageCount rounds up, so 25 rows at 10 per page gives 3; a null or empty table gives
            // 0.
            pageCount = table != null && table.Rows.Count > 0 ? (int)Math.Ceiling(table.Rows.Count / (PageSize * 1D)) : 0;

            var rows = table != null ? table.Rows.Cast<DataRow>() : null;
            // pageId counts from 1, so page 3 skips 20 rows and takes the remaining 5.
            var pageRows = rows != null ? rows.Skip((pageId - 1) * PageSize).Take(PageSize).ToArray() : null;
            DataTable pageTable = null;
            if (table != null)
            {
                // Clone copies the schema without rows, so each page row is rebuilt value by value
                // by column name; a null table returns null.
                pageTable = table.Clone();
                if (pageRows != null)
                    foreach (var row in pageRows)
                    {
                        var newRow = pageTable.NewRow();
                        foreach (DataColumn col in pageTable.Columns)
                        {
                            newRow[col.ColumnName] = row[col.ColumnName];
                        }
                        pageTable.Rows.Add(newRow);
                    }
            }

            return pageTable;
        }
    }
}
