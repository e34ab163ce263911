/*
 * Describes a link to open. ToJson always writes linkType, url and rtId, including null strings,
 * and places the enum value in the Hashtable unchanged.
 */
using System.Collections;
using System.Web;
using ESWeb10;

namespace ESWeb10
{
    public class DataOpenLinkToMb:IClassSendToMb
    {
        public Enum_LinkType iLinkType;
        public string sUrl;
        public string sRtId;
        public Hashtable ToJson()
        {
            Hashtable hs = new Hashtable();
            hs.Add("linkType", this.iLinkType);
            hs.Add("url", this.sUrl);
            hs.Add("rtId", this.sRtId);
            return hs;
        }
    }
}
