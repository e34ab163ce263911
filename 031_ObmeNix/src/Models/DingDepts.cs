/*
 * DingDept is a plain data object, and JToken.ToObject maps department JSON fields onto its
 * lowercase property names. DingDepts gets a helper from StateManager for the connection's db and
 * asks it for the department list as JSON text. It parses that array and stores each department
 * keyed by its id. Each failure path sets ErrInfo and returns with the collection still empty.
 */
using System.Collections.Generic;
using System.Web;
using Newtonsoft.Json.Linq;

namespace ObmeNix.Models
{
    public class DingDept
    {
        private string m_sName;
        private int m_nParentId;
        private int m_nOrder;
        private int m_nId;
        private bool m_bCreateDeptGroup;
        private bool m_bDeptHiding;
        private string m_sDeptPerimits;
        private string m_sUserPerimits;
        private bool m_bOuterDept;
        private string m_sOuterPermitDepts;
        private string m_sOuterPermitUsers;
        private bool m_bAutoAddUser;

        public string name { get => m_sName; set => m_sName = value; }

        public int parentid { get => m_nParentId; set => m_nParentId = value; }

        public int order { get => m_nOrder; set => m_nOrder = value; }

        public int id { get => m_nId; set => m_nId = value; }

        public bool createDeptGroup { get => m_bCreateDeptGroup; set => m_bCreateDeptGroup = value; }

        public bool deptHiding { get => m_bDeptHiding; set => m_bDeptHiding = value; }

        public string deptPerimits { get => m_sDeptPerimits; set => m_sDeptPerimits = value; }

        public string userPerimits { get => m_sUserPerimits; set => m_sUserPerimits = value; }

        public bool outerDept { get => m_bOuterDept; set => m_bOuterDept = value; }

        public string outerPermitDepts { get => m_sOuterPermitDepts; set => m_sOuterPermitDepts = value; }

        public string outerPermitUsers { get => m_sOuterPermitUsers; set => m_sOuterPermitUsers = value; }

        public bool autoAddUser { get => m_bAutoAddUser; set => m_bAutoAddUser = value; }
    }

    public class DingDepts : Dictionary<int, DingDept> {
        CESError m_oErrInfo = null;
        /// <summary>
        /// Stays default with the parameterless constructor; GetAll reads m_st.db to choose the
        /// helper.
        /// </summary>
        CESTypeConnState m_st = default(CESTypeConnState);

        public DingDepts(){
            m_oErrInfo = new CESError();
        }

        public DingDepts(CESTypeConnState st) {
            m_oErrInfo = new CESError();

            m_st = st;
        }

        public CESError ErrInfo {
            get {
                return m_oErrInfo;
            }
        }

        public void GetAll()
        {
            // Clearing first means every early return below leaves the collection empty, not
            // holding a previous result.
            Clear();
            string sErr = "";
            IDingHelper helper = StateManager.GetDingHelper(m_st.db, ref sErr);
            if (helper == null)
            {
                // The message comes from sErr, which the helper lookup fills through ref.
                m_oErrInfo.SetError(-1, sErr, "", CESEnum_ErrType.NORMAL);
                return;
            }
           
            string sDepts = helper.GetDepts();

            if (string.IsNullOrEmpty(sDepts))
            {
                // For a null or empty response, ErrInfo now returns the helper's own error object
                // instead of the one created in the constructor.
                m_oErrInfo = helper.ErrInfo;
                return;
            }

            // Only the exact text "[]" counts as an empty answer here; an empty array written with
            // spaces passes this check and leaves the collection empty with no error set.
            if (sDepts == "[]")
            {
                m_oErrInfo.SetError(-1, "钉钉未返回任何部门", "", CESEnum_ErrType.NORMAL);
                return;
            }

            JArray depts = JArray.Parse(sDepts);
            DingDept item;
            foreach (JToken dept in depts)
            {
                item = new DingDept();
                // The object created on the line above is replaced by the deserialized one; fields
                // missing from the JSON keep their defaults (0, false or null).
                item = dept.ToObject<DingDept>();
                // Keyed by department id; a repeated id makes Dictionary.Add throw
                // ArgumentException.
                Add(item.id, item);
            }

        }

    }




}
