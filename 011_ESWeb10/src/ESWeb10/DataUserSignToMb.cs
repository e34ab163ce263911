/*
 * Carries a user's signature data. ToJson writes userId, signsInfo and signFlds when they are not
 * null, and it always writes useSignPad.
 */
using System.Collections;
using System.Web;

namespace ESWeb10
{
    public class DataUserSignToMb : IClassSendToMb
    {
        public string UserId;
        public ArrayList SignsInfo;
        public bool bUseSignPad;

        public string SignFlds;

        public DataUserSignToMb()
        {
            // SignsInfo is created here, so signsInfo is sent, as an empty list if nothing was
            // added, unless a caller sets it to null.
            SignsInfo = new ArrayList();
        }

        public System.Collections.Hashtable ToJson()
        {
            System.Collections.Hashtable hs = new System.Collections.Hashtable();

            if (UserId != null)
                hs.Add("userId", this.UserId);

            if (SignsInfo != null)
                hs.Add("signsInfo", this.SignsInfo);

            if (SignFlds != null)
                hs.Add("signFlds", this.SignFlds);

            hs.Add("useSignPad", bUseSignPad);
            return hs;
        }
    }
}
