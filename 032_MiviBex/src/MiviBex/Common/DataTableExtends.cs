/*
 * Extensions for DataTable: one writes rows out as a JSON array of objects, and one slices a table
 * into pages. The default page size is read from configuration once, when the class is first used.
 * It falls back to 10 when that setting is not positive. Page uses this default whenever the
 * caller passes 0.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;

namespace MiviBex.Common
{
    public static class DataTableExtends
    {

        /// <summary>  
    /// 把DataTable转换成Json格式字符串。  
    /// </summary>  
    /// <param name="dt">原始DataTable。</param>  
    /// <returns>转换得到的Json格式字符串。</returns>  
    /// <remarks>  
    /// <mark>  
    /// 转换前需要检查以下：  
    /// 1）传入的DataTable是否为null引用。  
    /// 2）传入的DataTable的Rows是否大于0，也就是说传入的DataTable内部是否包含至少一行数据。  
    /// </mark>  
    /// <code>  
    /// // 转换前需要检查dt是否为null引用，并且dt是否包含至少一行的数据，这里省略。  
    /// string jsonString = dt.ToJson();  
    /// </code>  
    /// </remarks>  
        public static string ToJson(this DataTable dt, string[] columns = null)
        {
            StringBuilder jsonString = new StringBuilder();
            jsonString.Append("[");
            foreach (DataRow dr in dt.Rows)
            {
                jsonString.Append("{");
                Dictionary<string, object> data = new Dictionary<string, object>();
                foreach (DataColumn dc in dt.Columns)
                {
                    // Only columns listed in the columns array are written; the name match is
                    // case-sensitive. Every value is written as a JSON string through
                    // JsonConvert.ToString, which adds quotes and escapes, so numbers and dates
                    // come out quoted. DBNull becomes "".
                    if(columns == null || columns.Contains(dc.ColumnName))
                        jsonString.Append(string.Format("\"{0}\":{1},", dc.ColumnName, Newtonsoft.Json.JsonConvert.ToString(dr[dc] == DBNull.Value ? "" : dr[dc].ToString())));
                }
                // Drops the comma after the last name/value pair in the current row.
                jsonString.Remove(jsonString.Length - 1, 1);
                jsonString.Append("},");
            }
            // A length above 1 means at least one row was written, so the comma after the last
            // object is removed. An empty table yields "[]".
            if (jsonString.Length > 1)
                jsonString.Remove(jsonString.Length - 1, 1);
            jsonString.Append("]");
            return jsonString.ToString();
        }

        public static int PageSize = 10;

        static DataTableExtends()
        {
            // The value from ConfigHelper is kept only when positive; 0 or a negative number
            // resets it to 10.
            PageSize = ConfigHelper.GetInt32Value("PageSize");
            PageSize = PageSize > 0 ? PageSize : 10;
        }

        /// <summary>
        /// 分页
        /// </summary>
        /// <param name="table">待分页表</param>
        /// <param name="pageId">当前页码</param>
        /// <param name="pageCount">总页数</param>
        /// <param name="pageSize">每页项数（可选）</param>
        /// <returns>分页后的表</returns>
        public static DataTable Page(this DataTable table, int pageId, ref int pageCount, int pageSize = 0)
        {
            pageSize = pageSize == 0 ? PageSize : pageSize;
            // Rounds up, so 23 rows with a page size of 10 give 3 pages. A null or empty table
            // gives 0.
            pageCount = (table != null && table.Rows.Count > 0) ? (int)Math.Ceiling((table.Rows.Count) / (pageSize * 1.0)) : 0;
            if (table != null && table.Rows.Count != 0)
                return table.AsEnumerable().Skip((pageId - 1) * pageSize).Take(pageSize).CopyToDataTable();
            return null;
        }
    }
}
