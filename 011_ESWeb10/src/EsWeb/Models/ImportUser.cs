/*
 * Holds the state for importing users. It keeps ES departments next to Wx and Ding departments,
 * along with the department and users selected from each. The state-taking constructor builds
 * these from one CESTypeConnState. Each Get...DeptTree loads its collection when it is empty. It
 * then walks the flat list recursively by parent id and emits nested JSON nodes with text, tags
 * and nodes keys. SetSelected... takes a department by id from the loaded collection.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Web.Mvc;
using System.Web;
using Newtonsoft.Json;
using ESWeb10;

namespace EsWeb.Models
{
    public class ImportUser : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }

        ESDepts m_oESDepts;
        WxDepts m_oWXDepts;
        WxDept m_oSelectedWXDept;
        ESDept m_oSelectedESDept;
        WxUsers m_oSelectedWXUsers;
        ESUsers2 m_oSelectedESUsers;
        DingDepts m_oDingDepts;
        DingDept m_oSelectedDingDept;
        DingUsers m_oSelectedDingUsers;
        public int NewDeptId;
        public Dictionary<string, int> NewUserDeptIdList = new Dictionary<string, int>();
        //给钉钉导入定义的存储部门的键值对 2016-05-27
        public Dictionary<string, int[]> DingNewUserDeptIdList = new Dictionary<string, int[]>();
        /// <summary>
        /// Leaves every collection and holder null; only the two dictionaries are created.
        /// </summary>
        public ImportUser() { }
        public ImportUser(CESTypeConnState st)
        {
            m_oESDepts = new ESDepts(st);

            m_oWXDepts = new WxDepts(st);
            m_oSelectedWXDept = new WxDept();
            m_oSelectedESDept = new ESDept();
            m_oSelectedWXUsers = new WxUsers(st);
            m_oSelectedESUsers = new ESUsers2(st);
            //钉钉模块 添加部门、成员导入
            if (st.loginInfo.feature >= 4)
            {
                // Below feature level 4 these stay null, so the Ding methods need a feature level
                // of 4 or more.
                m_oDingDepts = new DingDepts(st);
                m_oSelectedDingDept = new DingDept();
                m_oSelectedDingUsers = new DingUsers(st);
            }
        }

        public WxUsers SelectedWXUsers
        {
            get { return m_oSelectedWXUsers; }
            set { m_oSelectedWXUsers = value; }
        }
        public ESUsers2 SelectedESUsers
        {
            get { return m_oSelectedESUsers; }
            set { m_oSelectedESUsers = value; }
        }
        public DingUsers SelectedDingUsers
        {
            get { return m_oSelectedDingUsers; }
            set { m_oSelectedDingUsers = value; }
        }
        public Boolean CreateRoot { get; set; }



        public ESDepts GetAllESDepts()
        {
            return m_oESDepts;
        }
        public WxDepts GetAllWxDepts()
        {
            return m_oWXDepts;
        }
        //获取钉钉部门
        public DingDepts GetAllDingDepts()
        {
            return m_oDingDepts;
        }

        public ESDept GetSelectedESDept()
        {
            return m_oSelectedESDept;
        }
        /// <summary>
        /// Reads from m_oESDepts, which GetESDeptTree fills when it is empty.
        /// </summary>
        public void SetSelectedESDept(int deptId)
        {
            m_oSelectedESDept = m_oESDepts[deptId];
        }
        /// <summary>
        /// Loads every ES department only when the collection is empty, then builds from parent id
        /// 0. No load error is checked here, unlike the Wx and Ding trees.
        /// </summary>
        public string GetESDeptTree()
        {
            if (m_oESDepts.Count == 0)
            {
                m_oESDepts.GetAll();
            }
            return _GetESDeptsJsonString(0);
        }
        /// <summary>
        /// Emits one object per department whose SuperId equals parentId, and adds nodes only when
        /// the recursive call finds children. Only the top call adds the brackets, so nested calls
        /// return a bare comma-separated list. Example: department 3 with one child gives
        /// [{"text":..,"tags":"3","nodes":[{..}]}].
        /// </summary>
        private string _GetESDeptsJsonString(int parentId)
        {
            string s = "";
            string subsub;
            if (parentId == 0)
            {
                s = "[";
            }
            var parentDept = from k in m_oESDepts.Values
                             where k.SuperId == parentId
                             select k;
            foreach (ESDept dept in parentDept)
            {
                s = s + "{\"text\":\"" + dept.Name + "\",\"tags\":\"" + dept.Id + "\"";


                subsub = _GetESDeptsJsonString(dept.Id);
                if (subsub != "")
                {
                    s = s + ",\"nodes\":[" + subsub + "]";
                }
                s = s + "},";
            }


            // Cuts the comma left after the last object.
            s = (s == "") ? "" : s.Substring(0, s.Length - 1);


            if (parentId == 0)
            {
                s = s + "]";
            }
            return s;
        }

        /************************* WX ******************************/
        public WxDept GetSelectedWXDept()
        {
            return m_oSelectedWXDept;
        }
        public void SetSelectedWXDept(int deptId)
        {
            m_oSelectedWXDept = m_oWXDepts[deptId];
        }
        /// <summary>
        /// On a failed load, passes the collection's error to SetErr and returns an empty string
        /// instead of JSON.
        /// </summary>
        public string GetWXDeptTree()
        {
            if (m_oWXDepts.Count == 0)
            {
                m_oWXDepts.GetAll();
                if (m_oWXDepts.ErrInfo.ErrNumber != 0)
                {
                    SetErr(m_oWXDepts.ErrInfo);
                    return "";
                }
            }
            return _GetWXDeptsJsonString(0);
        }
        /// <summary>
        /// Same walk as the ES tree, over Wx departments, matching parentid and recursing on id.
        /// </summary>
        private string _GetWXDeptsJsonString(int parentId)
        {
            string s = "";
            string subsub;
            if (parentId == 0)
            {
                s = "[";
            }
            var parentDept = from k in m_oWXDepts.Values
                             where k.parentid == parentId
                             select k;
            foreach (WxDept dept in parentDept)
            {
                s = s + "{\"text\":\"" + dept.name + "\",\"tags\":\"" + dept.id + "\"";


                subsub = _GetWXDeptsJsonString(dept.id);
                if (subsub != "")
                {
                    s = s + ",\"nodes\":[" + subsub + "]";
                }
                s = s + "},";

            }


            s = (s == "") ? "" : s.Substring(0, s.Length - 1);


            if (parentId == 0)
            {
                s = s + "]";
            }
            return s;
        }
        /**************************Ding****************************/
        //20160513 钉钉模块获取已选部门
        public DingDept GetSelectedDingDept()
        {
            return m_oSelectedDingDept;
        }
        public void SetSelectedDingDept(int deptId)
        {
            m_oSelectedDingDept = m_oDingDepts[deptId];
        }
        /// <summary>
        /// Loads on first use and reports a failed load through SetErr with an empty result, as the
        /// Wx tree does.
        /// </summary>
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
            //钉钉总部是从1开始遍历的
            return _GetDingDeptsJsonString(1);
        }
        /// <summary>
        /// The top call (parentId 1) also emits department 1 itself and puts its children under
        /// that node's nodes key, giving a one-element array. Deeper calls leave s empty and return
        /// only sub, the comma-separated children.
        /// </summary>
        private string _GetDingDeptsJsonString(int parentId)
        {
            string s = "";
            string subsub;
            string sub;
            if (parentId == 1)
            {
                s = "[";
                DingDept dept = m_oDingDepts[parentId];
                s = s + "{\"text\":\"" + dept.name + "\",\"tags\":\"" + dept.id + "\"";
            }
            var parentDept = from k in m_oDingDepts.Values
                             where k.parentid == parentId
                             select k;
            sub = "";
            foreach (DingDept dept in parentDept)
            {
                sub = sub + "{\"text\":\"" + dept.name + "\",\"tags\":\"" + dept.id + "\"";

                subsub = _GetDingDeptsJsonString(dept.id);
                if (subsub != "")
                {
                    sub = sub + ",\"nodes\":[" + subsub + "]";
                }


                sub = sub + "},";

            }

            sub = (sub == "") ? "" : sub.Substring(0, sub.Length - 1);
            if (parentId == 1)
            {
                if (sub != "")
                {
                    s = s + ",\"nodes\":[" + sub + "]";
                }
                s = s + "}]";
            }
            // s is only non-empty in the top call, so this returns the wrapped array there and the
            // bare list below.
            return s == "" ? sub : s;
        }
    }
}
