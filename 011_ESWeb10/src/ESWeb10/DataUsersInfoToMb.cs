/*
 * Holds two strings. ToJson writes each under "userInfos" or "classInfos" only when it is not
 * null, so an empty string is still sent.
 */
using System.Collections;
using System.Web;

namespace ESWeb10
{
    public class DataUsersInfoToMb:IClassSendToMb
    {
        public string sUserInfos;	//（磁盘文件名称）
        public string sClassInfos;	//（磁盘文件名称）
        public Hashtable ToJson()
        {
            Hashtable hs = new Hashtable();
            if (sUserInfos != null)
                hs.Add("userInfos", this.sUserInfos);
            if (sClassInfos != null)
                hs.Add("classInfos", this.sClassInfos);
            return hs;
        }
    }
}
