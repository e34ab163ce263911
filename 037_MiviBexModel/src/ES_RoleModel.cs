/*
 * Describes one role whose RoleId matches ES_AclModel.RoleId in name and type, and whose type is
 * that of ES_AclModel.Role. It holds built-in markers, audit fields and the HasSuper, SuperRoleId,
 * SuperDeptType and SuperDeptId settings; a new instance has every int at 0, strings null and
 * times at DateTime.MinValue.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace MiviBex.Model
{
    public class ES_RoleModel
    {
        public int RoleId { get; set; }
        public string RoleName { get; set; }
        public string RoleDesc { get; set; }
        public int BuiltIn { get; set; }
        public int BuiltInId { get; set; }
        public int CreUId { get; set; }
        public string CreUName { get; set; }
        public DateTime CreTime { get; set; }
        public int UpdUId { get; set; }
        public string UpdUName { get; set; }
        public DateTime UpdTime { get; set; }
        public int OtherCanUpd { get; set; }
        public int CanAssign { get; set; }
        /// <summary>
        /// HasSuper is an int kept apart from SuperRoleId; nothing here ties a zero in one to the
        /// other.
        /// </summary>
        public int HasSuper { get; set; }
        public int SuperRoleId { get; set; }
        public int SuperDeptType { get; set; }
        public int SuperDeptId { get; set; }
        public string RoleSpec { get; set; }
        public int DeptScope { get; set; }
        public int ClassId { get; set; }
    }
}
