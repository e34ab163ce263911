/*
 * Sends dynamic-list settings. ToJson leaves out sn and style when they are null, and it always
 * writes multiSel.
 */
using System.Collections;
using System.Web;

namespace ESWeb10
{
    public class DataDynamicListToMb : IClassSendToMb
    {
        public string sn;
        public string mia;
        public string style;
        public bool bMultiSel = false;//多选
        public Hashtable ToJson()
        {
            Hashtable hs = new Hashtable();
            if (sn != null) hs.Add("sn", sn);            
            // mia is sent as a boolean: the string "1" gives true, any other non-null string gives
            // false, and null leaves the key out.
            if (mia != null) hs.Add("mia", "1" == mia);
            if (style != null) hs.Add("style", style);
            hs.Add("multiSel", this.bMultiSel);
            return hs;
        }
    }
}
