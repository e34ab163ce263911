/*
 * Bundles a calculation response. resArrV is sent as the same list object, ops is sent only when
 * not null, and each table is converted through its own ToJson into the "tables" list.
 */
using System.Collections;
using System.Collections.Generic;
using System.Web;

namespace ESWeb10
{
    public class DataRequestCalToMb : IClassSendToMb
    {
        public ArrayList resArrV;
        /// 工作簿ID：{ 操作项名: {参数名: 值,...}...} 
        public Dictionary<string,ArrayList> ops;
        /// <summary>
        /// 数据表：DataTable
        /// </summary>
        public ArrayList tables;

        /// <summary>
        /// Both lists start empty, so ToJson always writes resArrV and tables even when nothing was
        /// added.
        /// </summary>
        public DataRequestCalToMb()
        {
            resArrV = new ArrayList();
            tables = new ArrayList();
        }
        public System.Collections.Hashtable ToJson()
        {
            Hashtable hs = new Hashtable();
            hs.Add("resArrV", resArrV);
            if (ops != null)
                hs.Add("ops", ops);
            ArrayList tables1 = new ArrayList();
            foreach (IClassSendToMb t in tables)
            {
                tables1.Add(t.ToJson());
            }
            hs.Add("tables", tables1);
            return hs;
        }
    }
}
