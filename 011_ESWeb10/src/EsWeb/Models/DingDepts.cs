/*
 * Loads the department list for the connection's database into a dictionary keyed by department
 * id, using the IDingHelper returned by StateManager.GetDingHelper. Requires the state
 * constructor, because GetAll reads m_st.db.
 */
namespace EsWeb.Models
{
    using System.Collections.Generic;
    using System.Web;
    using Newtonsoft.Json;
    public class DingDepts : Dictionary<int, DingDept>
    {
        public DingDepts()
        {
        }

        public DingDepts(CESTypeConnState st)
        {
            m_st = st;
        }

        public CESError ErrInfo { get { return m_oErrInfo; } }

        public void GetAll()
        {
            Clear();
            string agentId = "";
            IDingHelper odHelper = StateManager.GetDingHelper(m_st.db, ref agentId);
            var result = odHelper.GetDepts();
            // Null or empty means the helper failed, so its error is copied into ErrInfo.
            if (string.IsNullOrEmpty(result))
            {
                m_oErrInfo = odHelper.ErrInfo;
                return;
            }

            // An empty array is reported as error -1, asking the user to check that the admin
            // group has contacts-management permission.
            if (result == "[]")
            {
                m_oErrInfo.SetError(-1, "请检查管理组是否有通讯录的管理权限", "");
                return;
            }

            Newtonsoft.Json.Linq.JArray ja = Newtonsoft.Json.Linq.JArray.Parse(result);

            foreach (var item in ja)
            {
                DingDept itm = new DingDept();
                itm = item.ToObject<DingDept>();
                // Dictionary.Add throws if the list repeats a department id.
                Add(itm.id, itm);
            }
        }

        private CESTypeConnState m_st;
        private CESError m_oErrInfo = new CESError();
    }
}
