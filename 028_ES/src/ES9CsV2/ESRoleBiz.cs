/*
 * Data classes for roles, the users assigned to them and access entries. ESRole keeps a current
 * and a previous copy of Id and Name. RefreshByDB_ copies the current values into the _0 copies
 * and marks the item as present in the database, so afterwards both copies agree. ESRoles,
 * ESRoleUsers and ESRoleAcl add nothing to BOList.
 */
using CLDBCommon;

namespace ES9CsV2
{
    public class ESRole : BOItem
    {
        /// <summary>
        /// Each role gets its own user list at construction, so Users is non-null unless a caller
        /// assigns null.
        /// </summary>
        private ESRoleUsers _Users = new ESRoleUsers();

        public int Id { get; set; }
        public int Id_0 { get; set; }
        public string Name { get; set; }
        public string Name_0 { get; set; }
        public string Description { get; set; }
        public bool BuiltIn { get; set; }
        public int BuiltInId { get; set; }
        public int ClassId { get; set; }
        public string ClassFullName { get; set; }
        public string Path { get; set; }
        public bool CanAssign { get; set; }   
        public bool HasSuperRole { get; set; }
        public int SuperRoleId { get; set; }
        public string SuperRoleName { get; set; }
        public int SuperDeptType { get; set; }
        public int SuperDeptId { get; set; }
        public string SuperDeptName { get; set; }
        public int RestrictDept { get; set; } // 0 不限制  1 限定部门
        public string RestrictDeptIds { get; set; }
        public string RestrictDeptNames { get; set; }

        public ESRoleUsers Users
        {
            get { return _Users; }
            set { _Users = value; }
        }

        /// <summary>
        /// Every property except Description gets a non-null default here. CanAssign is the only
        /// flag that starts true.
        /// </summary>
        public ESRole()
        {
            Name = "";
            Name_0 = "";
            Id = 0;
            Id_0 = 0;
            BuiltIn = false;
            BuiltInId = 0;
            ClassId = 0;
            ClassFullName = "";
            Path = "";
            CanAssign = true;
            HasSuperRole = false;
            SuperRoleId = 0;
            SuperRoleName = "";
            SuperDeptType = 0;
            SuperDeptId = 0;
            SuperDeptName = "";
            RestrictDept = 0;
            RestrictDeptIds = "";
            RestrictDeptNames = "";
        }

        /// <summary>
        /// After this runs, Id_0 and Name_0 equal Id and Name, and ExistsInDB is true.
        /// </summary>
        internal override void RefreshByDB_()
        {
            Id_0 = Id;
            Name_0 = Name;
            ExistsInDB = true;
        }
    }

    public class ESRoles : BOList<ESRole>
    { 
    
    }

    public class ESRoleUser
    {
        public int UserId { get; set; }
        public string UserName { get; set; }
        public string Login { get; set; }
        public bool BuiltIn { get; set; }
        public int DeptScope { get; set; } //self（0），cur（1），down（2）, UserDeptId(3)
        public string DeptNames { get; set; } 
        public string DeptIds { get; set; }
        public int UserDeptId { get; set; }  //用户分配到授权项所在的部门，供复制角色时，确保部门有匹配的对象。
        /// <summary>
        /// All defaults are zero, false or empty, so DeptScope and UserDeptId both start at 0.
        /// </summary>
        public ESRoleUser()
        {
            UserId=0;
            UserName="";
            Login="";
            BuiltIn=false;
            DeptScope=0;
            DeptIds="";
            DeptNames="";
            UserDeptId = 0;
        }
    }

    public class ESRoleUsers:BOList<ESRoleUser>
    { 

    }

    public class ESRoleAclItem
    {
        public int ObjType { get; set; }   //3f用户, 7f角色,1=企业资管理, 2=报表管理
        public string ObjTypeName { get; set; }
        public int ObjId { get; set; }
        public string ObjName { get; set; }
        public bool R { get; set; }  //Read 权限 ==  ACR_R  = 1
        public bool W { get; set; }  //Write 权限 (更改/管理/新建/删除) ==  ACR_C=2 + ACR_U=4 + ACR_D=8 +ACR_M=16
        public string WftNames { get; set; }  //数据分组的名称 --见ESGroupBysBiz

        /// <summary>
        /// R and W both start false, and the text fields start empty rather than null.
        /// </summary>
        public ESRoleAclItem()
        {
            ObjId = 0;
            ObjType = 0;
            ObjTypeName = "";
            ObjName = "";
            R = false;
            W = false;
            WftNames = "";
        }
    }

    public class ESRoleAcl : BOList<ESRoleAclItem>
    { 
    
    }
}
