/*
 * Holds one permission record tied to an ObjId, a UserId and a RoleId, with many int settings,
 * field lists kept as strings, and optional attached Role, User and DeptList objects. Nothing
 * keeps those attached objects in step with RoleId, UserId and DeptIds: setting one leaves the
 * other as it was.
 */
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Data.Common;

namespace MiviBex.Model
{
    public class ES_AclModel
    {
        public int AuthId { get; set; }
        public int ObjId { get; set; }
        public int AuthBy { get; set; }
        public int UserId { get; set; }
        public int RoleId { get; set; }
        public int DeptScope { get; set; }
        /// <summary>
        /// DeptIds is a single string next to the typed DeptList; this class does not parse or fill
        /// one from the other.
        /// </summary>
        public string DeptIds { get; set; }
        /// <summary>
        /// These settings are plain ints with no range check; a new instance has every one at 0.
        /// </summary>
        public int R { get; set; }
        public int Export { get; set; }
        public int C { get; set; }
        public int U { get; set; }
        public int D { get; set; }
        public int ReadScope { get; set; }
        public int PartInProc { get; set; }
        public int FillBySub { get; set; }
        public int FillBySuper { get; set; }
        public int SelfUpd { get; set; }
        public int Prt { get; set; }
        public int SaveLocal { get; set; }
        public string FillFlds { get; set; }
        public string HiddenFlds { get; set; }
        public string ByFlds { get; set; }
        public string ExpDesc { get; set; }
        public string ExpSpec { get; set; }
        public int Lock { get; set; }
        public int Unlock { get; set; }
        public int InitData { get; set; }
        public int DeleteDetails { get; set; }
        public int InitPic { get; set; }
        public int CanWatchWfProc { get; set; }
        public int CreateWord { get; set; }

        /// <summary>
        /// Role, User and DeptList stay null until a caller assigns them, unlike the lists in
        /// LinkageFilterModel, which start empty.
        /// </summary>
        public ES_RoleModel Role { get; set; }
        public ES_UserModel User { get; set; }
        public List<ES_AclDeptModel> DeptList { get; set; }
    }
}
