/*
 * Carries the resArrV list, which the constructor creates empty. ToJson places that same list
 * object under the key "resArrV", so an empty list is still sent.
 */
using System.Collections;
using System.Web;

namespace ESWeb10
{
    public class DataDelRowToMb:IClassSendToMb
    {
        public ArrayList resArrV;
        public DataDelRowToMb()
        {
            resArrV = new ArrayList();
        }
        public Hashtable ToJson()
        {
            Hashtable hs = new Hashtable();
            hs.Add("resArrV", resArrV);
            return hs;
        }
    }
}
