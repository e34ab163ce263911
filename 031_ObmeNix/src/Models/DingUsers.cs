/*
 * Keeps the users of one department in a dictionary keyed by userid. GetAll looks up the
 * IDingHelper for the connection state's database, asks it for the department's users and parses
 * each element of the returned JSON array into a DingUser.
 */
using System.Collections.Generic;
using ESBasic;
using Newtonsoft.Json.Linq;

namespace ObmeNix.Models
{
    public class DingUsers : Dictionary<string, DingUser>
    {
        /// <summary>
        /// GetAll reads m_st.db, so only instances built with a connection state can call it.
        /// </summary>
        private CESTypeConnState m_st;

        public DingUsers()
        { 
        }

        public DingUsers(CESTypeConnState st)
        {
            m_st = st;
        }

        /// <summary>
        /// Clears the dictionary first, so it holds only the result of the latest call. A null or
        /// empty reply leaves it empty.
        /// </summary>
        public void GetAll(int deptId, long offset = 0, int size = 0, string order = "custom")
        {
           
            base.Clear();
  
           string error="";

           IDingHelper helper= DingLib.StateManager.GetDingHelper(m_st.db,ref error);
           if (helper == null)
           {
               // Raised with the error text filled in by the lookup when no helper is returned.
               throw new System.InvalidOperationException(error);
           }

           string returnVal = helper.GetDeptUsers(deptId);

            if (string.IsNullOrEmpty(returnVal))
            { 
            return;
            }

            JArray userListObjs = JArray.Parse(returnVal);
            foreach (JToken o in userListObjs)
            {
                DingUser user = new DingUser() ;

                // Value<string> gives null for a key the element lacks, so such fields become
                // null, not the DingUser default of an empty string.
                user.userid = o.Value<string>("userid");
                user.name = o.Value<string>("name");
                user.department=o.Value<JArray>("department").ToObject<int[]>();             
                user.mobile = o.Value<string>("mobile");
                user.email = o.Value<string>("email");
                user.dingId = o.Value<string>("dingId");
                user.position = o.Value<string>("position");
                user.tel = o.Value<string>("tel");
                user.workPlace = o.Value<string>("workPlace");
                user.remark = o.Value<string>("remark");
                // For deptId 3 and an element whose order is 100, this builds "{3:100}".
                user.orderInDepts = "{" + deptId.ToString() + ":" + o.Value<long>("order") + "}";
                user.isAdmin = o.Value<bool>("isAdmin");
                user.isHide = o.Value<bool>("isHide");
                user.isLeader = o.Value<bool>("isLeader");
                user.isBoss = o.Value<bool>("isBoss");
                user.active = o.Value<bool>("active");
                user.jobnumber = o.Value<string>("jobnumber");
                user.avatar = o.Value<string>("avatar");
               
                // Dictionary.Add throws ArgumentException on a repeated userid and
                // ArgumentNullException on a null one.
                this.Add(user.userid, user);

            }



        }
    }
}
