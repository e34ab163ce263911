/*
 * Fetches the department list through the WeChat helper for the connection's database and keeps
 * the departments keyed by id, reporting failures through ErrInfo.
 */
using System.Collections.Generic;
using ESBasic;

namespace EsWeb.Models
{
    public class WxDepts : Dictionary<int, WxDept>
    {
        private CESTypeConnState m_st;

        public WxDepts ()
        {

        }

        public WxDepts (CESTypeConnState st)
        {
            this.m_st = st;
        }

        private CESError m_oErrInfo = new CESError() ;
        public CESError ErrInfo
        {
            get { return this.m_oErrInfo; }
        }

        public void GetAll()
        {
            // ErrInfo is not reset here, so an earlier error remains after a later successful
            // load.
            this.Clear();
            string wxAppName = "";

            IWxHelper wxHelper = StateManager.GetWxHelper(this.m_st.db, ref wxAppName);

            string data = wxHelper.GetWxDepts();
            if (string.IsNullOrEmpty(data))
            {
                this.m_oErrInfo = wxHelper.ErrInfo;
                return ;
            }

            // An empty array is reported as error -1, asking to check the admin group's contact
            // permissions, and the collection stays empty.
            if (data == "[]")
            {
                m_oErrInfo.SetError(-1, "请检查管理组是否有通讯录的管理权限");
                return;
            }

            Newtonsoft.Json.Linq.JArray jaDepts = Newtonsoft.Json.Linq.JArray.Parse(data);

            foreach (Newtonsoft.Json.Linq.JToken jt in jaDepts)
            {
                WxDept d = new WxDept();

                d = jt.ToObject<WxDept>();
                // Duplicate department ids make Dictionary.Add throw.
                this.Add(d.id, d);
            }
        }
    }
}
