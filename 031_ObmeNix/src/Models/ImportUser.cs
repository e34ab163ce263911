/*
 * Keeps the department collections and the selected departments and users for importing users
 * between the ES, Wx and Ding sides, and renders each side's departments as nested JSON text for a
 * tree view. The constructor that takes connection state builds these objects. Each tree method
 * loads its collection on first use if it is empty, then recurses from a root parent id, wrapping
 * each level's objects in a "children" array. Selecting a department reads it by id from the same
 * collection. The Ding members exist only when LoginInfo.feature is at least 4.
 */
namespace ObmeNix.Models
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Web;

    /// <summary>
    /// 引入用户的类
    /// </summary>
    public class ImportUser:ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// 公司所有部门
        /// </summary>
        private ESDepts m_oESDepts;

        /// <summary>
        /// 微信端所有部门
        /// </summary>
        private WxDepts m_oWXDepts;

        /// <summary>
        /// 微信端选中的部门
        /// </summary>
        private WxDept m_oSelectedWXDept;

        /// <summary>
        /// 选中的部门
        /// </summary>
        private ESDept m_oSelectedESDept;

        /// <summary>
        /// Only the state constructor assigns these, and only when LoginInfo.feature &gt;= 4, so
        /// otherwise GetAllDingDepts and GetSelectedDingDept return null.
        /// </summary>
        private DingDepts m_oDingDepts;
        private DingDept m_oSelectedDingDept;

        /// <summary>
        /// 默认用户新增部门id
        /// </summary>
        public int NewDeptId;

        /// <summary>
        /// 记录新增用户对应的新增部门
        /// 微信端用
        /// </summary>
        public Dictionary<string, int> NewUserDeptIdList;

        /// <summary>
        /// 记录新增用户对应的新增部门
        /// 钉钉端用
        /// </summary>
        public Dictionary<string, int[]> DingNewUserDeptIdList;

        /// <summary>
        /// Creates only the two dictionaries, so the department collections, selections and user
        /// sets stay null until they are assigned.
        /// </summary>
        public ImportUser()
        {
            NewUserDeptIdList = new Dictionary<string, int>();
            DingNewUserDeptIdList = new Dictionary<string, int[]>();
        }

        /// <summary>
        /// 初始化数据库连接和读取所有部门
        /// </summary>
        public ImportUser(CESTypeConnState st)
        {
            NewUserDeptIdList = new Dictionary<string, int>();
            DingNewUserDeptIdList = new Dictionary<string, int[]>();
            m_oESDepts = new ESDepts(st);
            m_oWXDepts = new WxDepts(st);
            m_oSelectedWXDept = new WxDept();
            m_oSelectedESDept = new ESDept();
            SelectedWXUsers = new WxUsers(st);
            SelectedESUsers = new ESUsers(st);
            // Below 4, the Ding collection, selection and SelectedDingUsers are not created.
            if (LoginInfo.feature >= 4)
            {
                m_oDingDepts = new DingDepts(st);
                m_oSelectedDingDept = new DingDept();
                SelectedDingUsers = new DingUsers(st);
            }
        }

        /// <summary>
        /// 选中的微信用户
        /// </summary>
        public WxUsers SelectedWXUsers { get; set; }

        /// <summary>
        /// 选中的公司用户
        /// </summary>
        public ESUsers SelectedESUsers { get; set; }

        /// <summary>
        /// 选中的钉钉用户
        /// </summary>
        public DingUsers SelectedDingUsers { get; set; }
        
        /// <summary>
        /// 是否建立根用户
        /// </summary>
        public bool CreateRoot { get; set; }

        #region 企业通讯录部分
        public ESDepts GetAllESDepts()
        {
            return m_oESDepts;
        }

        public WxDepts GetAllWxDepts()
        {
            return m_oWXDepts;
        }

        public DingDepts GetAllDingDepts()
        {
            return m_oDingDepts;
        }

        public ESDept GetSelectedESDept()
        {
            return m_oSelectedESDept;
        }

        /// <summary>
        /// 设置选中的部门
        /// </summary>
        public void SetSelectedESDept(int deptId)
        {
            m_oSelectedESDept = m_oESDepts[deptId];
        }

        /// <summary>
        /// The collection loads only while it is empty, so a later call reuses the departments
        /// already read; unlike the Wx and Ding trees, no load error is checked here.
        /// </summary>
        public string GetESDeptTree()
        {
            if (m_oESDepts.Count == 0)
                m_oESDepts.GetAll();
            return _GetESDeptsJsonString(0);
        }

        /// <summary>
        /// Emits an object for each department whose SuperId equals parentId, then recurses on that
        /// department's id to nest its children. Only the top call (parentId 0) adds the outer
        /// brackets, and nested calls return bare comma-joined objects for the caller to wrap. For
        /// example, A (id 1, SuperId 0) and B (id 2, SuperId 1) give
        /// [{"text":"A","id":1,"children":[{"text":"B","id":2}]}].
        /// </summary>
        private string _GetESDeptsJsonString(int parentId)
        {
            string s_return = "";
            string jsonArrString = "";
            if (parentId == 0)
                s_return = "[";
            foreach (ESDept item in m_oESDepts.Values.Where(dept => dept.SuperId == parentId))
            {
                s_return = s_return + "{\"text\":\"" + item.Name + "\",\"id\":" + item.Id;
                jsonArrString = _GetESDeptsJsonString(item.Id);
                if (jsonArrString != "")
                    s_return = s_return + ",\"children\":[" + jsonArrString + "]";
                s_return += "},";
            }

            // Drops the comma left after the last object. A department with no children gives "",
            // so its caller adds no "children" key, and an empty root level gives "[]".
            s_return = !s_return.EndsWith(",") ? s_return : s_return.Substring(0, s_return.Length - 1);
            if (parentId == 0)
                s_return += "]";
            return s_return;
        }
        #endregion

        #region 微信端通讯录部分
        /// <summary>
        /// 获取选中
        /// </summary>
        public WxDept GetSelectedWXDept()
        {
            return m_oSelectedWXDept;
        }

        public void SetSelectedWXDept(int deptId)
        {
            m_oSelectedWXDept = m_oWXDepts[deptId];
        }

        public string GetWXDeptTree()
        {
            if (m_oWXDepts.Count == 0)
            {
                m_oWXDepts.GetAll();
                // On a load error the error is copied to this object and "" is returned instead of
                // a tree, so callers must check for the empty string.
                if (m_oWXDepts.ErrInfo.ErrNumber != 0)
                {
                    SetErr(m_oWXDepts.ErrInfo);
                    return "";
                }
            }
            // Top-level Wx departments are those whose parentid is 0.
            return _GetWXDeptsJsonString(0);
        }

        private string _GetWXDeptsJsonString(int parentId)
        {
            string s_return = "";
            string jsonArrString = "";
            if (parentId == 0)
                s_return = "[";
            foreach (WxDept item in m_oWXDepts.Values.Where(dept => dept.parentid == parentId))
            {
                s_return = s_return + "{\"text\":\"" + item.name + "\",\"id\":" + item.id;
                jsonArrString = _GetWXDeptsJsonString(item.id);
                if (jsonArrString != "")
                    s_return = s_return + ",\"children\":[" + jsonArrString + "]";
                s_return += "},";
            }

            s_return = !s_return.EndsWith(",") ? s_return : s_return.Substring(0, s_return.Length - 1);
            if (parentId == 0)
                s_return += "]";
            return s_return;
        }
        #endregion
        #region 钉钉通讯录部分
        /// <summary>
        /// 获取选中
        /// </summary>
        public DingDept GetSelectedDingDept()
        {
            return m_oSelectedDingDept;
        }

        public void SetSelectedDingDept(int deptId)
        {
            m_oSelectedDingDept = m_oDingDepts[deptId];
        }

        public string GetDingDeptTree()
        {
            if (m_oDingDepts.Count == 0)
            {
                m_oDingDepts.GetAll();
                if (m_oDingDepts.ErrInfo.ErrNumber != 0)
                {
                    SetErr(m_oDingDepts.ErrInfo);
                    return "";
                }
            }
            // Starts from department id 1, which is emitted as the single root node itself rather
            // than only as the parent of the top level.
            return _GetDingDeptsJsonString(1);
        }

        /// <summary>
        /// For parentId 1, the root's own entry comes from m_oDingDepts[1] and its children nest
        /// inside it. For any other id, only the comma-joined children are returned. For example,
        /// root 1 "Co" with child 2 gives [{"text":"Co","id":1,"children":[{"text":"X","id":2}]}].
        /// </summary>
        private string _GetDingDeptsJsonString(int parentId)
        {
            string s_return = "";
            string s_temp = "";
            string jsonArrString = "";
            if (parentId == 1)
            {
                s_return = "[";
                DingDept dept = m_oDingDepts[parentId];
                s_return = s_return + "{\"text\":\"" + dept.name + "\",\"id\":" + dept.id;
            }
            foreach (DingDept item in m_oDingDepts.Values.Where(dept => dept.parentid == parentId))
            {
                s_temp = s_temp + "{\"text\":\"" + item.name + "\",\"id\":" + item.id;
                jsonArrString = _GetDingDeptsJsonString(item.id);
                if (jsonArrString != "")
                    s_temp = s_temp + ",\"children\":[" + jsonArrString + "]";
                s_temp += "},";
            }

            // s_temp is either empty or ends with a comma here, so cutting one character removes
            // exactly that trailing comma.
            s_temp = s_temp == "" ? "" : s_temp.Substring(0, s_temp.Length - 1);
            if (parentId == 1)
            {
                if (s_temp != "")
                    s_return = s_return + ",\"children\":[" + s_temp + "]";
                // Closes the root object and the outer array together, so the result is a
                // one-element array even when the root has no children.
                s_return += "}]";
            }
            // Non-root calls never set s_return, so they return just the children list for the
            // caller to wrap.
            if (s_return == "")
                return s_temp;
            return s_return;
        }
        #endregion
    }
}
