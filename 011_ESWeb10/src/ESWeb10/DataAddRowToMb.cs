/*
 * Wraps a list of tables for sending: ToJson converts each entry of tables through its own ToJson
 * and returns the results as a list under the single key "tables".
 */
using System.Collections;
using System.Web;

namespace ESWeb10
{
    public class DataAddRowToMb:IClassSendToMb
    {
        public ArrayList tables;
        public DataAddRowToMb()
        {
            tables = new ArrayList();
        }
        public Hashtable ToJson()
        {
            Hashtable hs = new Hashtable();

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
