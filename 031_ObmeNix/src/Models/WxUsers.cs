/*
 * Fetches enterprise WeChat members through the IWxHelper that StateManager returns for the
 * connection's db, and stores them keyed by userid. GetAll clears the collection, gets the helper,
 * asks it for a JSON array of users, and turns each element into a WxUser. The constructor taking
 * a connection state must be used, because GetAll reads m_st.db.
 */
#region

using System.Collections.Generic;
using System.Web;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

#endregion

namespace ObmeNix.Models
{
    public class WxUsers : Dictionary<string, WxUser>
    {
        private CESTypeConnState m_st;

        public WxUsers()
        {

        }

        public WxUsers(CESTypeConnState st)
        {
            m_st = st;
        }

        public void GetAll(int deptId =1, bool fetch_child = true, int status = 0 , bool simple = false)
        {
            this.Clear();
            string rtnInfo = "";
            // When no helper is returned, rtnInfo carries the reason and becomes the exception
            // message.
            IWxHelper helper = StateManager.GetWxHelper(m_st.db,ref rtnInfo);
            if (helper == null)
            {
                throw new System.InvalidOperationException(rtnInfo);
            }
            string json = helper.GetWxUsers(deptId,fetch_child,status,simple);
            // A null or empty reply leaves the collection empty instead of failing to parse.
            if (string.IsNullOrEmpty(json))
            {
                return;
            }

            JArray list = JArray.Parse(json);
            foreach(JToken obj in list)
            {
                WxUser wxUser = new WxUser();
                wxUser.userid = obj.Value<string>(WxConst.m_StrWxUser_userid);
                wxUser.name = obj.Value<string>(WxConst.m_StrWxUser_name);
                // Each element needs a department array of integers for this conversion to work.
                wxUser.department = obj.Value<JArray>(WxConst.m_StrWxUser_department).ToObject<int[]>();
                // In simple mode mobile and email are left null.
                if (!simple)
                {
                    wxUser.mobile = obj.Value<string>(WxConst.m_StrWxUser_mobile);
                    wxUser.email = obj.Value<string>(WxConst.m_StrWxUser_email);
                }
                // A repeated userid makes Dictionary.Add throw ArgumentException.
                this.Add(wxUser.userid, wxUser);
            }
        }
    }
}
