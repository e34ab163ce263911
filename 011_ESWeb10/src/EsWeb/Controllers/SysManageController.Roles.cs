/*
 * Serves the role-administration API requests. It reads one role together with the global roles,
 * role classes and data-permission rows, and finds which selected templates still lack an
 * identical grant for a role. It also saves a role with its per-template grants and its users,
 * lists users for picking, deletes role groups, classes and roles, and reads role classes. Each
 * action reads its inputs from Request and builds its own repository objects, most of them
 * connected with thisConn.m_stateForEsCore3. Failures come back as Api(-1, "number:description")
 * taken from the failing repository. IsSame serves RoleAuthBatch and SameDepts serves SaveRole;
 * both compare comma-separated department lists.
 */
#define CLCERTE

using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Data;

using CLDBCommon;
using ESBasic;
using EsWeb.Models;
using System.Data.OleDb;
using System.Security.Permissions;

namespace EsWeb.Controllers
{
    public partial class SysManageController : BaseApiController
    {
        /// <summary>
        /// 读取单个角色，用于编辑、查看角色
        /// </summary>
        /// id:角色id
        /// <returns>角色所有属性，部门，用户，角色组</returns>
        public ApiResult GetRole() 
        {
            // An id of zero or below stands for a new role: the empty ESRole built below is
            // returned as the detail, and the data-permission section is skipped.
            int id = ConvertHelper.ToInt32(Request["roleId"]);
            ESRoleRepo repo = new ESRoleRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            ESRole role = new ESRole();

            if (id > 0)
            {
                role = repo.GetOne(id, true);
                // A null from GetOne ends the request with the repository's error number and
                // description joined by a colon.
                if (role == null) return Api(-1, repo.ErrNumber + ":" + repo.ErrDescription);
            }

            //全局角色
            ESRoleRepo repo2 = new ESRoleRepo();
            repo2.Connect(thisConn.m_stateForEsCore3);
            // Keeps only roles whose ClassId is 0 and whose SuperDeptType is neither 5 nor 8;
            // these are offered as the global roles.
            List<ESRole> roles = repo2.GetList(false, "", true).ToList().Where(o => o.ClassId == 0 && o.SuperDeptType != 5 && o.SuperDeptType != 8).ToList();
            if (roles == null) return Api(-1, repo2.ErrNumber + ":" + repo2.ErrDescription);

            //角色类
            ESRoleClassRepo classRepo = new ESRoleClassRepo();
            classRepo.Connect(thisConn.m_stateForEsCore3);
            ESRoleClasses roleClasses = classRepo.GetList();

            // Gets one anonymous row per ACL entry of the role, with fields a to e: object-type
            // label, object name, write mark, the No text and the workflow names.
            List<object> trKeys = new List<object>();

            if (id > 0)
            {
                //数据权限
                ESRoleRepo roleRepo = new ESRoleRepo();
                roleRepo.Connect(thisConn.m_stateForEsCore3);
                ESRoleAcl roleAcl = roleRepo.GetAcl(id);
                if (roleAcl == null) return Api(-1, roleRepo.ErrNumber + ":" + roleRepo.ErrDescription);

                //显示英文
                if (roleAcl.Count > 0)
                {
                    // Yes, No and the starting ObjType label are looked up once, before the loop.
                    // The default branch leaves ObjType unchanged, so an entry with an unknown
                    // type shows the label of the entry before it, or the type-1 label if it comes
                    // first.
                    string Yes = mRm.GetString("R84162"); //有
                    string No = mRm.GetString("R84163");
                    string ObjType = mRm.GetString("R84164"); //工作底稿
                    foreach (var bo in roleAcl)
                    {
                        switch (bo.ObjType)
                        {
                            case 1:
                                //File Storage
                                ObjType = mRm.GetString("R84164"); //工作底稿
                                break;
                            case 2:
                                //FileType Cfg
                                ObjType = mRm.GetString("R84134"); //文件类型定制
                                break;
                            case 3:
                                //（Function ）Module
                                ObjType = mRm.GetString("R84144"); //（功能）模块
                                break;
                            case 4:
                                //Software 
                                ObjType = mRm.GetString("R84145"); //软件计数
                                break;
                            case 5:
                                //Task
                                ObjType = mRm.GetString("R84146"); //任务
                                break;
                            case 6:
                                //File System
                                ObjType = mRm.GetString("R84203"); //文件系统
                                break;
                            default:
                                break;
                        }

                        // Column c holds the Yes text only when bo.W is set and is empty
                        // otherwise; column d holds the No text on every row.
                        string me = bo.W ? Yes : "";
                        trKeys.Add(new { a = ObjType, b = bo.ObjName, c = me, d = No, e = bo.WftNames });
                    }
                }
            }

            return Api(new { detail = role, roles = roles, roleClasses = roleClasses, trKeys = trKeys});
        }

        /// <summary>
        /// Returns false when the two lists are equal or share any element, and true only when they
        /// share none. Before comparing, the localized "all" text on either side is replaced with
        /// an empty string. Example: "A,B" against "B,C" share B, so false; "A" against "C" gives
        /// true; "all" against "A" becomes [""] against ["A"], so true.
        /// </summary>
        private bool IsSame(string sDept1, string sDept2)
        {
            if (sDept1 == mRm.GetString("R84179")) sDept1 = ""; //全部
            if (sDept2 == mRm.GetString("R84179")) sDept2 = "";

            if (sDept1 == sDept2) return false;

            string[] dept1 = sDept1.Split(',');
            string[] dept2 = sDept2.Split(',');

            foreach (string d1 in dept1)
            {
                foreach (string d2 in dept2)
                {
                    if (d1 == d2) return false;
                }
            }

            return true;
        }

        public ApiResult RoleAuthBatch() 
        {
            int roleId = ConvertHelper.ToInt32(Request["RoleId"]);
            // boAci is the proposed grant whose scope and flags are compared, and selTmps holds
            // the selected templates with their RtId and Name.
            TmpAuth deptRole = ConvertHelper.ToJsonObj<TmpAuth>(Request["boAci"]);
            List<cTmp> tmps = ConvertHelper.ToJsonObj<List<cTmp>>(Request["selTmps"]);

            cTmpRepo muldr = new cTmpRepo();
            muldr.Connect(st);

            // The same auth object is refilled by GetAcl for each template name in turn.
            cTmp auth = new cTmp();
            // These two parallel comma lists first receive every selected template. A template is
            // removed again once an identical grant is found, so whatever remains is the set of
            // templates that still need the grant.
            string noAuthRtIds = "";
            string noAuthTemplNames = "";

            //筛选出没有授权过同样角色的
            foreach (var t in tmps)
            {
                string rtId = t.RtId;
                string sTmplName = t.Name;
                Pubfunc.f_appItemToList(rtId, ref noAuthRtIds, ",", false);
                Pubfunc.f_appItemToList(sTmplName, ref noAuthTemplNames, ",", false);
                // With roleId zero or below nothing is filtered out, so every selected template is
                // returned.
                if (roleId > 0)
                {
                    if (!muldr.GetAcl(ref auth, sTmplName)) EchoError(auth);
                    //筛选
                    foreach (var aci in auth.Acl)
                    {
                        if (aci.AuthBy == (int)ESEnumAciAuthBy.role)
                        {
                            if (aci.RoleId == roleId)
                            {
                                // A grant counts as a match only with the same scope: both "all
                                // departments", or both specific departments with department lists that
                                // share at least one name.
                                if ((aci.DeptScope == (int)ESEnumAciDeptScope.AllDept && deptRole.DeptScope == (int)ESEnumAciDeptScope.AllDept) || (aci.DeptScope == (int)ESEnumAciDeptScope.SpecDept && !IsSame(aci.DeptNames, deptRole.DeptNames)))
                                {
                                    // All fourteen flags have to be equal. The break then leaves
                                    // only the ACL loop, so a template is removed at most once.
                                    if (aci.C == deptRole.C && aci.U == deptRole.U && aci.D == deptRole.D && aci.R == deptRole.R
                                        && aci.Prt == deptRole.Prt && aci.CanLock == deptRole.CanLock && aci.CanUnlock == deptRole.CanUnlock
                                        && aci.SaveLocal == deptRole.SaveLocal && aci.Export == deptRole.Export
                                        && aci.InitData == deptRole.InitData && aci.DeleteDetails == deptRole.DeleteDetails
                                        && aci.InitPic == deptRole.InitPic && aci.CanWatchWfProc == deptRole.CanWatchWfProc
                                        && aci.RelaDoc == deptRole.RelaDoc
                                        )
                                    {
                                        Pubfunc.f_removeItemFromList(rtId, ref noAuthRtIds, ",");
                                        Pubfunc.f_removeItemFromList(sTmplName, ref noAuthTemplNames, ",");
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            List<object> result = new List<object>();
            // The ids and names are paired by position, ids[i] with names[i]. Example: templates
            // (7,"A") and (9,"B"), with B already granted, leave "7" and "A", which gives one row
            // {RtId "7", TmplName "A"}.
            if (!string.IsNullOrWhiteSpace(noAuthRtIds) && !string.IsNullOrWhiteSpace(noAuthTemplNames))
            {
                string[] ids = noAuthRtIds.Split(',');
                string[] names = noAuthTemplNames.Split(',');
                for (var i = 0; i < ids.Length; i++)
                {
                    result.Add(new { RtId = ids[i], TmplName = names[i] });
                }
            }
            return Api(result);
        }

        /// <summary>
        /// 保存角色
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveRole() 
        {
            // When id is positive, the stored role is loaded and its fields are then overwritten
            // from the request; otherwise a fresh ESRole with Id 0 is filled.
            ESRole role = new ESRole();
            ESRoleRepo repo = new ESRoleRepo();
            role.Id = ConvertHelper.ToInt32(Request["id"]);
            repo.Connect(thisConn.m_stateForEsCore3);
            if (role.Id > 0)
                role = repo.GetOne(role.Id, false);
            
            role.Name = Request["name"];
            role.Description = Request["description"];
            role.ClassId = ConvertHelper.ToInt32(Request["classId"]);
            role.RestrictDept = ConvertHelper.ToInt32(Request["restrictDept"]);
            role.SuperDeptType = ConvertHelper.ToInt32(Request["superDeptType"]);
            role.HasSuperRole = ConvertHelper.ToBoolean(Request["hasSuperRole"]);
            // This accessor is passed to both Save calls and committed at the end, after the
            // second save succeeds.
            IDBAccessor dba = DBHelper.CreateDba(thisConn.m_stateForEsCore3);

            int num;
            // Creator fields are stamped only on a new role, and updater fields only on an
            // existing one.
            if (role.Id == 0)
            {
                role.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                role.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            else
            {
                role.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                role.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            // Restricted department ids and names are read only when RestrictDept is 1; otherwise
            // an existing role keeps the values it loaded.
            if (role.RestrictDept == 1) 
            {
                role.RestrictDeptIds = Request["RestrictDeptIds"];
                role.RestrictDeptNames = Request["RestrictDeptNames"];
            }
            // SuperDeptType picks where SuperDeptId comes from. Type 2 takes superDeptId with its
            // name, or clears both when that id is 0. Type 4 takes superOrgId and type 6 takes
            // superEqualOrgId. Any other type keeps the current SuperDeptId.
            if (role.HasSuperRole == true) 
            {
                role.SuperRoleId = ConvertHelper.ToInt32(Request["superRoleId"]);
                role.SuperRoleName = Request["superRoleName"];
                role.SuperDeptType = ConvertHelper.ToInt32(Request["superDeptType"]);
                num = ConvertHelper.ToInt32(Request["superDeptId"]);
                if (role.SuperDeptType == 2) 
                {                  
                    if (num != 0) 
                    {
                        role.SuperDeptId = num;
                        role.SuperDeptName = Request["superDeptName"];
                    }
                    else 
                    {
                        role.SuperDeptId = 0;
                        role.SuperDeptName = "";
                    }
                }
                if (role.SuperDeptType == 4)
                    role.SuperDeptId = ConvertHelper.ToInt32(Request["superOrgId"]);
                if (role.SuperDeptType == 6)
                    role.SuperDeptId = ConvertHelper.ToInt32(Request["superEqualOrgId"]);
            }
            else 
            {
                role.SuperRoleId = 0;
                role.SuperRoleName = "";
                role.SuperDeptType = 0;
                role.SuperDeptId = 0;
            }
            string sMessage = "";
            // Uniqueness is checked before anything is written. A failure is reported under the
            // EM_ESCORE_GENERAL number with the message CheckUnique filled in.
            if (!repo.CheckUnique(role, ref sMessage))
                return Api(-1, (int)ESEnumOtherVal.EM_ESCORE_GENERAL + ":" + sMessage);
            // The template grants below copy role.Id and role.Name, so they take whatever values
            // the role holds after this first save.
            if (!repo.Save(role, dba)) 
            {
                return Api(-1, repo.ErrNumber + ":" + repo.ErrDescription);
            }
            // Maps each template name to the list of grant entries posted for it.
            Dictionary<string, List<cBOAci>> jsonScopes = ConvertHelper.ToJsonObj<Dictionary<string, List<cBOAci>>>(Request["PostBoAci"]);
            cTmpRepo mulr = new cTmpRepo();
            // mulr is joined to repo with JoinTrans before any template ACL is written.
            mulr.JoinTrans(repo);
            foreach (string sTmplName in jsonScopes.Keys)
            {
                cTmp item = mulr.GetOneByName(sTmplName, false);
                //一种情况就是：当该角色被重新编辑授权的时候，也没有修改授权信息，为了防止重复将模板授权进入ess_aci表将会授权两条
                //另一种情况是：这门编辑的角色有旧版本的授权（被修改后的授权信息已经加进内存的cTmp对象中)，然后这个角色再进行批量授权
                foreach (var A in jsonScopes[sTmplName])
                {
                    // Each posted entry is reset to AuthId 0 and stamped with this role's id and
                    // name before it is matched against the template's existing ACL.
                    A.AuthId = 0;
                    A.RoleId = role.Id;
                    A.RoleName = role.Name;
                    bool bga = false;
                    foreach (var b in item.Acl)
                    {
                        // An existing entry matches when role and DeptScope are equal and either
                        // the scope is all departments or SameDepts finds the same department ids.
                        // The match gets its fourteen flags overwritten and no new entry is added;
                        // otherwise the posted entry is appended.
                        if (b.RoleId == A.RoleId && b.DeptScope == A.DeptScope)
                        {
                            if (b.DeptScope == (int)ESEnumAciDeptScope.AllDept || SameDepts(b.DeptIds, A.DeptIds))
                            {
                                b.C = A.C;
                                b.R = A.R;
                                b.Prt = A.Prt;
                                b.CanLock = A.CanLock;
                                b.CanUnlock = A.CanUnlock;
                                b.InitData = A.InitData;
                                b.DeleteDetails = A.DeleteDetails;
                                b.U = A.U;
                                b.D = A.D;

                                b.SaveLocal = A.SaveLocal;
                                b.Export = A.Export;
                               
                                b.InitPic = A.InitPic;
                                b.CanWatchWfProc = A.CanWatchWfProc;
                                b.RelaDoc = A.RelaDoc;
                                bga = true;
                                break;
                            }
                        }
                    }
                    if (!bga)
                    {
                        item.Acl.Add(A);
                    }
                }
                // The whole template, with its merged ACL, is written back once per template after
                // all its posted entries are merged.
                if(!mulr.UpdateAcl(ref item)){
                    EchoError(mulr);
                }
            }

            //处理角色下的用户
            ESRoleUsers roleUsers = new ESRoleUsers();
            ESUserRepo userRepo = new ESUserRepo();
            userRepo.Connect(thisConn.m_stateForEsCore3);

            // Derives each user's scope from DeptIds. Example for a user in department 12: ""
            // gives AllDept with names cleared, "12" gives OwnDept, and "12,15" gives SpecDept.
            List<ESRoleUser> listUsers = ConvertHelper.ToJsonObj<List<ESRoleUser>>(Request["usersJson"]);
            if (listUsers != null && listUsers.Count > 0)
            {
                foreach (var ru in listUsers)
                {
                    ESUser u = userRepo.GetOne(ru.UserId);
                    if (string.IsNullOrWhiteSpace(ru.DeptIds))
                    {
                        ru.DeptScope = (int)ESEnumAciDeptScope.AllDept;
                        ru.DeptNames = "";
                    }
                    else if (ru.DeptIds == u.DeptId.ToString())
                    {
                        ru.DeptScope = (int)ESEnumAciDeptScope.OwnDept;
                    }
                    else
                    {
                        ru.DeptScope = (int)ESEnumAciDeptScope.SpecDept;
                    }

                    roleUsers.Add(ru);
                }
            }
            // The role's users are replaced by the built list, which is empty when usersJson is
            // missing or empty.
            role.Users = roleUsers;

            // The second save writes the user membership. The accessor is committed only when this
            // save succeeds.
            if (!repo.Save(role, dba)) {
                return Api(-1, repo.ErrNumber + ":" + repo.ErrDescription);
            }
            dba.CommitTrans();
            dba = null;
            return Api();
        }

        /// <summary>
        /// Compares two lists regardless of order by sorting their parts before joining them.
        /// Example: "3,1" and "1,3" both become "1,3", so true. Counts still matter: "1,1" against
        /// "1" is false.
        /// </summary>
        private bool SameDepts(string str1, string str2)
        {
            string[] strs = str1.Split(',');
            Array.Sort(strs);
            str1 = string.Join(",", strs);

            strs = str2.Split(',');
            Array.Sort(strs);
            str2 = string.Join(",", strs);

            return str1 == str2;
        }

        /// <summary>
        /// 显示当前部门下面的用户列表
        /// </summary>
        /// <returns>用户对象列表</returns>
        public ApiResult GetUsers() 
        {
            //参数读取
            int pageId = ConvertHelper.ToInt32(Request["pageId"]);  //页码
            int pageSize = ConvertHelper.ToInt32(Request["pageSize"]); //动态表格要显示的行数
            int deptId = ConvertHelper.ToInt32(Request["deptId"]);  //部门ID
            string sort = Request["sort"];
            // An order of 1 sorts ascending; any other value, including none, sorts descending.
            CESEnum_OrdType order = ConvertHelper.ToInt32(Request["order"]) == 1 ? CESEnum_OrdType.eOrderByAsc : CESEnum_OrdType.eOrderByDesc;
            int global = ConvertHelper.ToInt32(Request["global"]);
            string search = Request["search"];

            // Department administrators who are not full administrators are pinned to their charge
            // department, whatever deptId was requested.
            if (thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin && !thisConn.m_stateForEsCore3.loginInfo.isAdmin)
            {
                deptId = Convert.ToInt32(thisConn.m_stateForEsCore3.loginInfo.chargeDeptId);
            }
            
            //获取用户列表
            //已验证用户可访问
            ESUserRepo repo = new ESUserRepo();
            // Local mode (global 0) connects with an empty second argument, and global mode
            // connects with "ESSystem".
            repo.Connect(thisConn.m_stateForEsCore3, global == 0 ? "" : "ESSystem");

            //过滤已经设置过的角色
            string sameRolesUid = Request["sameRolesUid"];  //与此用户拥有相同角色的ID

            #region 获取与当前角色相同的用户id
            // Collects the ids of users who share roles with the sameRolesUid user, so that those
            // users can be skipped below.
            string sameRoleUserIds = "";
            if (!string.IsNullOrWhiteSpace(sameRolesUid))
            {
                string rootDeptId = Request["rootDeptId"];
                if (rootDeptId == null) rootDeptId = "";
                if (thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin && !thisConn.m_stateForEsCore3.loginInfo.isAdmin)
                {
                    rootDeptId = thisConn.m_stateForEsCore3.loginInfo.chargeDeptId;
                }
                // The root department is taken from the request, then replaced by the charge
                // department for department administrators, then by deptId when that is nonzero.
                if (deptId != 0)
                {
                    rootDeptId = deptId.ToString();
                }
                var rs = repo.GetUserLists(Convert.ToInt32(sameRolesUid), rootDeptId, sameRolesUid);
                for (int i = 0; i < rs.rowCount; i++)
                {
                    Pubfunc.f_appItemToList(rs.get_fields("UserId").ToString(), ref sameRoleUserIds, ",", false);
                    rs.MoveNext();
                }

                repo.Connect(thisConn.m_stateForEsCore3, global == 0 ? "" : "ESSystem");
                // Wrapping the list in commas lets Contains(",5,") match whole ids only. Example:
                // ",5,15," contains ",5,", while a test for ",1," finds nothing even though 15
                // starts with 1.
                sameRoleUserIds = "," + sameRoleUserIds + ",";
            }
            #endregion

            #region 获取选中部门
            //获取部门信息
            ESDeptRepo deptrepo = new ESDeptRepo();
            deptrepo.Connect(thisConn.m_stateForEsCore3, "");
            ESDept dept = new ESDept();
            if (deptId != 0)
            {
                dept = deptrepo.GetOne(deptId, false);
                if (dept == null) return Api(-1, deptrepo.ErrNumber + ":" + deptrepo.ErrDescription);
            }
            #endregion

            // The list is then walked by id: each user is reloaded with GetOne and turned into an
            // ESUserModel through a JSON round trip.
            ESUsers users = repo.GetList("", 0, -1, deptId.ToString());

            if (repo.ErrNumber != 0) return Api(-1, repo.ErrNumber + ":" + repo.ErrDescription);

            
            List<ESUserModel> UsersList = new List<ESUserModel>();
            //获取系统应对的业务
            List<cESApplication> apps = GetAllApp();
            ESDeptRepo deptRepo2 = new ESDeptRepo();
            deptRepo2.Connect(thisConn.m_stateForEsCore3, "ESSystem");
            foreach (int i in users.Select(item=>item.Id))
            {
                ESUser e = repo.GetOne(i);
                ESUserModel u = ConvertHelper.ToJsonObj<ESUserModel>(ConvertHelper.ToJson(e));
                // In local mode, the reference user and users already sharing its roles are
                // skipped, and only users with LinkId 0 are kept. In global mode the search text
                // is matched as a substring of name, login, email or mobile phone.
                if (global == 0)
                {
                    //过滤掉已经与当前用户共享过角色的用户。sameRoleUserIds
                    if (sameRolesUid != "")
                    {
                        if (sameRolesUid != "" && 
                            (sameRoleUserIds.Contains("," + u.Id + ",") || sameRolesUid == u.Id.ToString()))
                            continue;
                    }
                    if (u.LinkId == 0)
                    {
                        UsersList.Add(u);
                    }
                }
                else
                {
                    if (!string.IsNullOrWhiteSpace(search))
                    {
                        if (!(u.Name.Contains(search) ||
                            u.Login.Contains(search) ||
                            u.Email.Contains(search) ||
                            u.MobilePhone.Contains(search)))
                        {
                            continue;
                        }
                    }
                    u.AppNames = "";
                    // AppNames lists every application whose department list contains the user's
                    // DeptId; each user causes one GetDeptAppList call per application.
                    foreach (var item in apps) 
                    {
                        List<int> depts = deptRepo2.GetDeptAppList(item.AppId);
                        if (depts != null && depts.Contains(u.DeptId)) 
                        {
                            u.AppNames += item.AppName + ",";
                        }
                    }
                    //去除最后的，
                    u.AppNames = u.AppNames.TrimEnd(',');
                    UsersList.Add(u);
                }
            }
            // Counted before paging, so the total covers every user that passed the filters.
            int Total = UsersList.Count;

            //判断是否分页 这种写法和pagedt不一致
            if (pageSize > 0 && pageId > 0)
            {
                // Sorting and paging happen only when both pageSize and pageId are positive. The
                // sort value names an ESUserModel property, which is read by reflection; without
                // paging, users come back in load order.
                if (order == CESEnum_OrdType.eOrderByAsc)
                {
                    UsersList = UsersList.OrderBy(o => o.GetType().GetProperty(sort).GetValue(o, null)).ToList();
                }
                else
                {
                    UsersList = UsersList.OrderByDescending(o => o.GetType().GetProperty(sort).GetValue(o, null)).ToList();
                }
                // Example: pageSize 20 and pageId 3 skip 40 users and take up to 20.
                UsersList = UsersList.Skip(pageSize * (pageId - 1)).Take(pageSize).ToList();
            }
            
            return Api(new
            {
                data = UsersList,
                deptName = dept.Name, //返回一个部门全名,如果全局返回空
                deptId = deptId,
                totalCount = Total //总条数
            });
        }

        /// <summary>
        /// 显示当前部门下面的用户列表
        /// </summary>
        /// <returns>用户对象列表</returns>
        [EsWeb.Auth(Roles = "Admin,DeptAdmin,AuthAdmin")]
        public ApiResult GetUserList()
        {
            //参数读取
            int pageId = ConvertHelper.ToInt32(Request["pageId"]);  //页码
            int pageSize = ConvertHelper.ToInt32(Request["pageSize"]); //动态表格要显示的行数
            int deptId = ConvertHelper.ToInt32(Request["deptId"]);  //部门ID
            string sort = Request["sort"];
            CESEnum_OrdType order = ConvertHelper.ToInt32(Request["order"]) == 1 ? CESEnum_OrdType.eOrderByAsc : CESEnum_OrdType.eOrderByDesc;
            int global = ConvertHelper.ToInt32(Request["global"]);
            string search = Request["search"];
            // Disabled users are included unless the request carries exactly "false".
            bool withDisabled = Request["withDisabled"] != "false"; //不传值就是true

            //获取用户列表
            //已验证用户可访问
            ESUserRepo repo = new ESUserRepo();
            repo.Connect(thisConn.m_stateForEsCore3);

            #region 获取选中部门
            //获取部门信息
            ESDeptRepo deptrepo = new ESDeptRepo();
            deptrepo.Connect(thisConn.m_stateForEsCore3);
            ESDept dept = new ESDept();

            // For a department administrator, the departments come from the charge department. A
            // requested deptId missing from that list falls back to the first entry. With deptId
            // 0, dept stays an empty ESDept.
            if (thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin && !thisConn.m_stateForEsCore3.loginInfo.isAdmin)
            {
                var deptlist = deptrepo.GetList(-1, thisConn.m_stateForEsCore3.loginInfo.chargeDeptId);
                if (deptId != 0)
                {
                    dept = deptlist.FirstOrDefault(d => d.Id == deptId);
                    if (dept == null)
                    {
                        dept = deptlist[0];
                        deptId = dept.Id;
                    }
                }
            }
            else
            {
                if (deptId != 0)
                {
                    dept = deptrepo.GetOne(deptId, false);
                    if (dept == null) return Api(-1, deptrepo.ErrNumber + ":" + deptrepo.ErrDescription);
                }
            }
            
            #endregion
            
            //获取系统应对的业务
            List<cESApplication> apps = GetAllApp();
            ESDeptRepo deptRepo2 = new ESDeptRepo();
            deptRepo2.Connect(thisConn.m_stateForEsCore3,"ESSystem");

            int count = 0;
            string ordFlds = "";
            string styFlds = "";

            // Filtering, sorting and paging are left to GetRs. The search text is wrapped in % on
            // both sides, and the page index passed is zero-based, pageId minus 1. count, ordFlds
            // and styFlds come back through the out parameters.
            IESRecordset rs = repo.GetRs(deptId.ToString(),
                string.IsNullOrWhiteSpace(search) ? "" : "%" + search + "%",
                out count, out ordFlds, out styFlds, pageSize, pageId - 1,
                sort, (int)order, false, withDisabled);

            DataTable dt = Util.ToDataTable(rs);
            // Global mode adds an AppNames column and fills each row with the same per-application
            // department lookup that GetUsers uses.
            if (global == 1)
            {
                DataColumn dc = new DataColumn("AppNames");
                dc.DataType = System.Type.GetType("System.String");
                dt.Columns.Add(dc);
                foreach (DataRow dr in dt.Rows)
                {
                    dr["AppNames"] = "";
                    foreach (var item in apps)
                    {
                        List<int> depts = deptRepo2.GetDeptAppList(item.AppId);
                        if (depts != null && depts.Contains(ConvertHelper.ToInt32(dr["DeptId"]))) 
                        {
                            dr["AppNames"] = dr["AppNames"] + item.AppName + ",";
                        }
                    }
                    //去除最后的，
                    dr["AppNames"] = dr["AppNames"].ToString().TrimEnd(',');
                }
            }
            if (dt != null)
            {
                // AppendLinks runs only when GetRs reported style fields.
                if (!string.IsNullOrEmpty(styFlds))
                {
                    dt = Util.AppendLinks(dt, thisConn.m_stateForEsCore3, styFlds);
                }
            }
            else
            {
                dt = new DataTable();
            }
            
            // fieldsName and sty are the comma lists split into arrays. pic is whatever the table
            // carries under the "pics" extended property, or null when that key is absent.
            return Api(new
            {
                data = dt,
                deptName = dept.Name,
                deptId = deptId,
                totalCount = count, //总条数
                fieldsName =  Util.ToArray(ordFlds, ","),
                sty = Util.ToArray(styFlds, ","),
                pic = dt.ExtendedProperties["pics"]
            });
        }
        
        /// <summary>
        /// 删除角色
        /// </summary>
        /// true/false
        public ApiResult DeleteRole() 
        {
            // Three independent comma lists of ids. Groups are deleted first, then classes, then
            // roles. The first failed group or class delete returns at once, and deletions already
            // done stay done.
            string groups = Request["groups"]; //要删除的角色组IDS
            string classes = Request["classes"]; //要删除的角色类IDS
            string roles = Request["roles"]; //要删除的单个角色IDS
            if (!string.IsNullOrWhiteSpace(groups)) {
                ESRoleGroupRepo repo = new ESRoleGroupRepo();
                repo.Connect(thisConn.m_stateForEsCore3);
                int[] arrGroups = ConvertHelper.ToInt32Array(groups, ',');
                foreach (int id in arrGroups) {
                    if (!repo.Delete(id)) {
                        return Api(-1, repo.ErrNumber + ":" + repo.ErrDescription);
                    }
                }
            }
            if (!string.IsNullOrWhiteSpace(classes)) {
                ESRoleClassRepo repo = new ESRoleClassRepo();
                repo.Connect(thisConn.m_stateForEsCore3);
                int[] arrGroups = ConvertHelper.ToInt32Array(classes, ',');
                foreach (int id in arrGroups) {
                    if (!repo.DeleteItem(id)) {
                        return Api(-1, repo.ErrNumber + ":" + repo.ErrDescription);
                    }
                }
            }
            //单个角色批量删除
            if (!string.IsNullOrWhiteSpace(roles)) {
                ESRoleRepo repo = new ESRoleRepo();
                repo.Connect(thisConn.m_stateForEsCore3);
                string error = "";
                // All listed roles are deleted in one call, and success is judged from
                // repo.ErrNumber afterwards.
                repo.Delete_n(roles, ref error);
                if (repo.ErrNumber != 0) {
                    return Api(-1, repo.ErrNumber + ":" + repo.ErrDescription);
                }
            }
            return Api();
        }

        public ApiResult GetRoleClass() {
            int cId = ConvertHelper.ToInt32(Request["cId"]);
            ESRoleClassRepo repo = new ESRoleClassRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            ESRoleClasses list = repo.GetList();
            ESRoleClassItem role = new ESRoleClassItem();
            // A positive cId picks that class from the full list, or a null detail if no class has
            // that id; otherwise the detail is an empty ESRoleClassItem.
            if (cId > 0) {
                role = list.FirstOrDefault(r => r.Id == cId);
            }
            return Api(new { detail = role, list = list });
        }
    }
}
