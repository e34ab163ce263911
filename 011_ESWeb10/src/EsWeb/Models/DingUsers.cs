/*
 * Loads the members of one department, fetched from an external directory service, into a
 * dictionary keyed by user id. GetAll clears the collection and gets a helper for the connection
 * state's database. It asks the helper for the department's users as a JSON array string and
 * copies each element's fields into a DingUser. The connection state must come from the second
 * constructor, because GetAll reads its db.
 */
using System.Collections.Generic;
using System.Web;
using Newtonsoft.Json.Linq;
using CLDBCommon;

namespace EsWeb.Models
{
    public class DingUsers : Dictionary<string, DingUser>
    {
        private CESTypeConnState m_st;
        public DingUsers() { }
        public DingUsers(CESTypeConnState st)
        {
            m_st = st;
        }

        public void GetAll(int deptId, long offset = 0, int size = 0, string order = "custom")
        {
            this.Clear();

            string flag = "";
            IDingHelper helper = StateManager.GetDingHelper(m_st.db, ref flag);
            var users = helper.GetDeptUsers(deptId);
            // A null or empty reply leaves the collection empty rather than failing on parse.
            if (string.IsNullOrEmpty(users)) return;
            JArray jArr = JArray.Parse(users);
            foreach (var deptUser in jArr)
            {
                DingUser model = new DingUser();
                model.userid = deptUser.Value<string>("userid");
                model.name = deptUser.Value<string>("name");
                // The department value lists every department id the user belongs to, not only
                // deptId.
                model.department = deptUser.Value<JArray>("department").ToObject<int[]>();
                model.mobile = deptUser.Value<string>("mobile");
                model.email = deptUser.Value<string>("email");
                model.dingId = deptUser.Value<string>("dingid");
                model.position = deptUser.Value<string>("position");
                model.tel = deptUser.Value<string>("tel");
                model.workPlace = deptUser.Value<string>("workPlace");
                model.remark = deptUser.Value<string>("remark");
                // Records the user's sort order within this department as a braced pair, e.g.
                // deptId 5 and order 100 give "{5:100}".
                model.orderInDepts = "{" + deptId.ToString() + ":" + deptUser.Value<long>("order").ToString() + "}";
                model.isAdmin = deptUser.Value<bool>("isAdmin");
                model.isHide = deptUser.Value<bool>("isHide");
                model.isLeader = deptUser.Value<bool>("isLeader");
                model.isBoss = deptUser.Value<bool>("isBoss");
                model.active = deptUser.Value<bool>("active");
                model.jobnumber = deptUser.Value<string>("jobnumber");
                model.avatar = deptUser.Value<string>("avatar");
                // Dictionary.Add throws if the array repeats a userid.
                this.Add(model.userid, model);
            }
        }
    }
}
