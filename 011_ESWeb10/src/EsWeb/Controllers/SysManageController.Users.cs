/*
 * Web API actions for user management in the system-management controller. They import users from
 * an Excel sheet, optionally taken from an extracted zip folder, check and delete users, load one
 * user with extra properties, roles, manager, signatures and home settings for an edit form, and
 * add or delete signature files. Each action reads its inputs from Request or from parameters and
 * connects a repository, mostly with thisConn.m_stateForEsCore3. It returns Api(), or Api(-1,
 * message) on failure, usually with the repository's ErrNumber and ErrDescription. Import runs in
 * this order: roles, departments, sheet departments, ImportDept, a fresh department list, then one
 * bulk user write.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Web.Http;
using System.Data.OleDb;
using System.IO;
using System.Data;
using NPOI.XSSF.UserModel;
using NPOI.SS.UserModel;
using EsWeb.Models;
using NPOI.HSSF.UserModel;
using CLDBCommon;
using ICSharpCode.SharpZipLib.Zip;
using System.Security.Policy;
using System.Text;
using ESBasic;
using System.Security.Cryptography;
using System.Xml.Serialization;
using Newtonsoft.Json;
using System.Web;
using ESCore;
using System.Drawing.Imaging;
using System.Reflection.Emit;
using Spire.Xls;
using SpireHelper;
using System.ServiceProcess;


namespace EsWeb.Controllers
{
    public partial class SysManageController : BaseApiController
    {
        #region 用户管理
        #region 导入用户
        /// <summary>
        /// The posted excelDataJson list decides how each sheet row is handled. Its entries are
        /// matched to rows by the Id in the fourth-from-last column. OrdNum 2 skips the row; Id 0
        /// creates a user with the posted names; OrdNum 1 with a nonzero Id updates that existing
        /// user; OrdNum 3 creates a user with a random suffix when the name or login is taken. A
        /// nonzero global works on system-wide users through the "ESSystem" connection, and skips
        /// roles and added properties.
        /// </summary>
        public ApiResult ImportUsers()
        {
            var excelPostList = ConvertHelper.ToJsonObj<List<ESUser>>(Request["excelDataJson"]);
            var createDeptNoExist = ConvertHelper.ToBoolean(Request["createDeptNoExist"]);
            var sameDeptType = ConvertHelper.ToInt32(Request["sameDeptType"]);
            var sameDeptOp = ConvertHelper.ToInt32(Request["sameDeptOp"]);
            var global = ConvertHelper.ToInt32(Request["global"]);
            var extractZipPath = Request["extractZipPath"];
            

            // The default sheet is Users.xlsx in the login's working directory; an extractZipPath
            // replaces it with a spreadsheet from that folder.
            var excelTemplateFile = st.loginInfo.workDir + Path.DirectorySeparatorChar + "Users.xlsx";
            //角色列表
            var roles=new List<ESRole>();
            // Roles are loaded only for an app-level import, because only then are the role names
            // in column 9 resolved.
            if (global==0)
            {
                var roleRepo = new ESRoleRepo();
                roleRepo.Connect(thisConn.m_stateForEsCore3,"","");
                roles = roleRepo.GetList(false,"",true,true).ToList();
                // A null list means the query failed, and the import stops before anything is
                // written.
                if (roles==null)
                {
                    return Api(-1,roleRepo.ErrNumber+":"+roleRepo.ErrDescription);
                }
            }
            
            string rangeColName = "";
            //部门列表
            var deptList = GetDeptList(@"", ref rangeColName,global);

            //解压工作路径不为空，读取excel路径

            if (!string.IsNullOrEmpty(extractZipPath))
            {
                // The pattern "*.xls*" matches both .xls and .xlsx files; only the first entry the
                // call returns is used.
                var temp = Directory.GetFiles(extractZipPath, "*.xls*");
                if (temp.Length==0)
                {
                    return Api(-1, "not found users excel file");
                }
                excelTemplateFile = temp[0];
            }

            // Collects one entry per distinct pair of department number (column 4) and department
            // full name (column 12), so rows that share a department add it once.
            List<ImportExeclESDept> echarts = new List<ImportExeclESDept>();
            //获取excel部门
            var dt = Util.ExcelToDataTable(excelTemplateFile, null, true);
            foreach (DataRow userRow in dt.Rows)
            {
                if (echarts.FirstOrDefault(o => o.No == userRow[4].ToString() && o.FullName == userRow[12].ToString()) == null)
                {
                    ESDept tempItem = null;
                    //遍历excel，关联部门列表中已存在部门，返回存在部门Id为0,创建部门；否则Id为更新部门id
                    string[] curParentEsDept = userRow[12].ToString().Split('-');
                    // Id 0 with OrdNum 3 marks a department that was not found in the current
                    // list.
                    var importDept = new ESDept()
                    {
                        Id = 0,
                        No = userRow[4].ToString(),
                        Name = curParentEsDept[curParentEsDept.Length - 1],
                        FullName = userRow[12].ToString(),
                        OrdNum = 3
                    };
                    // sameDeptType 1 matches an existing department by trimmed full name, and 2 by
                    // trimmed number. Any other value leaves tempItem null, so every sheet
                    // department counts as not found. An empty key aborts the whole import before
                    // any write.
                    switch (sameDeptType)
                    {
                        case 1:
                            if (string.IsNullOrWhiteSpace(importDept.FullName))
                            {
                                return Api(-1, "Name:" + importDept.FullName + ", fullname is null");
                            }
                            tempItem = deptList.FirstOrDefault(o => o.FullName?.Trim() == importDept.FullName?.Trim());
                            break;
                        case 2:
                            if (string.IsNullOrWhiteSpace(importDept.No))
                            {
                                return Api(-1, "Name:" + importDept.FullName + ", DeptNo is null");
                            }
                            tempItem = deptList.FirstOrDefault(o => o.No?.Trim() == importDept.No?.Trim());
                            break;
                    }

                    // A match takes the existing Id, and sameDeptOp replaces OrdNum. The OrdNum
                    // stored in echarts carries this choice to ImportDept, which then receives the
                    // list by ref.
                    if (tempItem != null)
                    {
                        importDept.Id = tempItem.Id;
                        importDept.OrdNum = sameDeptOp;
                    }

                    //获取excel部门列表
                    echarts.Add(new ImportExeclESDept
                    {
                        No = userRow[4].ToString(),
                        FullName = userRow[12].ToString(),
                        SuperNo = userRow[4].ToString(),
                        SuperFullName = userRow[12].ToString(),
                        OrdNum = importDept.OrdNum
                    });
                }

            }
            //根据部门名称，部门编号排序所在部门在前
            ImportDept(createDeptNoExist,sameDeptType,sameDeptOp, ref echarts, global);
            //获取所有自加字段
            List<ESAddPropSetting> filtersList = null;
            // Added-property settings are loaded only for an app-level import. Only settings with
            // DbType 2 are kept, the same filter GetUser applies.
            if (global==0)
            {
                var addPropSettingRepo=new ESAddPropSettingRepo();
                addPropSettingRepo.Connect(st,"","");
                int count = 0;
                var filters=addPropSettingRepo.GetAll(ref count, true);
                if (filters==null)
                {
                    EchoError(addPropSettingRepo);
                }
                filtersList = filters.Where(t => t.DbType == 2).ToList();
            }
           

           

            // The list is read again after ImportDept, so that departments created there can be
            // found with their Ids when each user is assigned below.
            deptList = GetDeptList( "", ref rangeColName, global);
            //批量插入账户
            var userRepo = new ESUserRepo();
            // For a global import, duplicates are checked against users across all apps; otherwise
            // they are checked against the current app's users only.
            userRepo.Connect(thisConn.m_stateForEsCore3,global!=0?"ESSystem":"","");
            var existUserInApp = global != 0 ? userRepo.GetAllUsersInApps() : userRepo.GetList("", 0);
            var users = new ESUsers();
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                // The row's id cell links the sheet row to its posted entry.
                var postUserInfo=excelPostList.FirstOrDefault(t => t.Id==Convert.ToInt32(dt.Rows[i][dt.Columns.Count - 4].ToString()));
                // OrdNum 2 rows are left out of the batch entirely.
                if (postUserInfo.OrdNum ==2)continue;

                var userRow = dt.Rows[i];
                var deptNo=userRow[4].ToString();
                var name = userRow[0].ToString();
                var login = userRow[2].ToString();
                var dispName = userRow[1].ToString();
                var pwd = userRow[5].ToString();
                

               var user = new ESUser()
                {
                    Id = 0
                };

                // These branches read excelPostList by the row index i, so the posted list is
                // expected in the same order as the sheet rows.
                if (postUserInfo.Id==0)
                {
                    name = excelPostList[i].Name;
                    dispName = excelPostList[i].DispName;
                    login = excelPostList[i].Login;
                }
                else if (postUserInfo.OrdNum==1 && postUserInfo.Id!=0)
                {
                    // The existing user is loaded so the bulk import updates that record; name,
                    // display name and login keep the sheet values.
                    user = userRepo.GetOne(postUserInfo.Id);
                    
                }
                else if (postUserInfo.OrdNum == 3)
                {
                    name = excelPostList[i].Name;
                    dispName = excelPostList[i].DispName;

                    // A five-character random suffix is added only on conflict. For example, if
                    // "Li" already exists, name and display name both become "Li_" plus the code.
                    // The login gets its own separate suffix.
                    var tempStr = "_" + RandomHelper.RandCode(5);
                    //员工姓名已存在
                    if (existUserInApp.FirstOrDefault(t=>t.Name==excelPostList[i].Name)==null)
                    {
                        tempStr = "";
                    }
                    name = name + tempStr;
                    dispName = dispName + tempStr;

                    //员工登录账号已存在
                    tempStr = "_" + RandomHelper.RandCode(5);
                    if (existUserInApp.FirstOrDefault(t => t.Login == excelPostList[i].Login) == null)
                    {
                        tempStr = "";
                    }
                    login = excelPostList[i].Login + tempStr;
                }

                // A blank password cell leaves Pwd as it was on the new or loaded user.
                if (!string.IsNullOrWhiteSpace(pwd))
                {
                    user.Pwd = pwd;
                }


                //设置部门信息
                var deptBean = echarts.FirstOrDefault(t => t.No == deptNo);
                // The department is found by number in echarts, then by that entry's SuperNo and
                // SuperFullName in the refreshed list. With no match the user gets DeptId 0 and an
                // empty DeptName.
                var curEsDept = deptList.FirstOrDefault(t => (deptBean != null && t.No == deptBean.SuperNo && t.FullName == deptBean.SuperFullName));


                user.DeptId = curEsDept?.Id ?? 0;
                user.DeptName = curEsDept?.Name ?? "";
               
                user.Name = name;
                user.DispName = dispName;
                user.Login = login;
               
               

                user.MobilePhone = userRow[6].ToString();
                user.Email = userRow[7].ToString();
                user.WxAccount = userRow[8].ToString();
                if (mRm.GetString("R84201")==userRow[10].ToString())
                {
                    user.UType = CESEnum_UserType.General;
                }
                else
                {
                    user.UType = CESEnum_UserType.General;
                }
                
                // Column 11 holds a signature image path. The extension check is case-sensitive,
                // so ".PNG" is rejected, and one bad path aborts the whole import.
                var picPath = userRow[11].ToString();
                if (!string.IsNullOrEmpty(picPath))
                {
                    var pictType = Path.GetExtension(picPath);
                    if (pictType != ".png" && pictType != ".jpg" && pictType != ".bmp" && pictType != ".jpeg")
                    {
                        return Api(-1, mRm.GetString("84002"));
                    }
                    var signature = new ESSignature { SignatureFilePath = picPath, SignatureName = Path.GetFileName(picPath) };
                    user.Signatures.Add(signature);
                }


                //导入部门EXCEL拥有角色无法控制，不载入角色
                if (global == 0)
                {
                    // Column 9 is a comma-separated list of role names. Each name must equal a
                    // role name exactly, and unknown names are skipped. Each role is scoped to the
                    // user's department with DeptScope 2, and UserId is 0 for new users.
                    var roleNames = userRow[9].ToString();
                    if (!string.IsNullOrWhiteSpace(roleNames))
                    {
                        var esRoles = new ESUserRoles();
                        var roleArray = roleNames.Split(',');
                        foreach (string roleName in roleArray)
                        {
                            if (string.IsNullOrWhiteSpace(roleName))
                            {
                                continue;
                            }
                            var tempR = roles.FirstOrDefault(o => o.Name == roleName);
                            if (tempR != null)
                            {
                                var role = new ESUserRole()
                                {
                                    UserId = user.Id,
                                    RoleId = tempR.Id,
                                    DeptIds = "" + user.DeptId,
                                    DeptNames = user.DeptName,
                                    DeptScope = 2
                                };
                                esRoles.Add(tempR.Name, role, 0);
                            }
                        }

                        user.Roles = esRoles;
                    }
                }

                

                if (global == 0)
                {
                    // Sheet columns are matched by the setting's Name, and the value is stored
                    // under its RealName.
                    if (filtersList.Count > 0)
                    {
                        foreach (ESAddPropSetting esAddPropSetting in filtersList)
                        {
                            if (dt.Columns.Contains(esAddPropSetting.Name))
                            {
                                var prop = esAddPropSetting.RealName;
                                var propValue = userRow[esAddPropSetting.Name].ToString();
                                // A picture property's value is a file name inside extractZipPath;
                                // if that file does not exist, an empty value is stored instead.
                                if (esAddPropSetting.BaseType == CESEnum_BaseType.esBaseTypePic && !string.IsNullOrEmpty(propValue))
                                {
                                    propValue = extractZipPath + Path.DirectorySeparatorChar + userRow[esAddPropSetting.Name];
                                    if (!System.IO.File.Exists(propValue))
                                    {
                                        propValue = "";
                                    }
                                }
                                user.AddProp.List[prop] = propValue;
                            }
                        }
                    }
                }
                #region sync config
                // Columns 13 to 22 hold login and sync options. An exception, for example from a
                // sheet with fewer columns, stops the remaining assignments in this block without
                // failing the import.
                try
                {
                    user.IpList = userRow[13].ToString();


                    // Each flag compares a cell with the localized string for key R84201. SynLogin
                    // is the only one that is set when the cell differs. ExitOnNewLogin can be
                    // true only when column 14 equals that string.
                    user.SynLogin = mRm.GetString("R84201") != userRow[14].ToString();
                    user.ExitOnNewLogin = mRm.GetString("R84201") == userRow[14].ToString() ? mRm.GetString("R84201") == userRow[15].ToString() : false;
                    user.PwdNoChange = mRm.GetString("R84201") == userRow[16].ToString();
                    user.NoAgent = mRm.GetString("R84201") == userRow[17].ToString();
                    user.SmsVerify = mRm.GetString("R84201") == userRow[18].ToString();
                    user.WxUserId = userRow[19].ToString();
                    user.DingUserId = userRow[20].ToString();
                    user.FsUserId = userRow[21].ToString();
                    user.EmailVerify = mRm.GetString("R84201") == userRow[22].ToString();

                }
                catch
                {
                }
                #endregion
                // Uses user.Id, which is 0 for new users and the stored Id for loaded ones.
                user.AddProp.UserId = user.Id;
                users.Add(user);
            }
            //批量插入账户
            if (global==0)
            {
                // Users are written in one call only after every row has been processed; the
                // department step has already run by then.
                if (!userRepo.ImportUsers(users))
                {
                    return Api(-1, userRepo.ErrNumber + ":" + userRepo.ErrDescription);
                }
            }
            else
            {
                if (!userRepo.ImportGlobalUsers(users))
                {
                    return Api(-1, userRepo.ErrNumber + ":" + userRepo.ErrDescription);
                }
            }
            
            return Api();
        }

        #endregion
        #region 删除前校验
        /// <summary>
        /// Requires the current login's password again. It returns only whether the repository
        /// produced a pre-delete message, not the message text.
        /// </summary>
        public ApiResult CheckBeforeDelUser()
        {
            var uids = Request["uids"];
            var pwd = Request["pwd"];
            if (!this.CheckLoginPwd(pwd))
            {
                return Api(-1,Util.GetString(mRm, "R84325", "密码不正确。"));
            }
            //判断是否可删除
            var repository = new ESUserRepo();
            repository.Connect(thisConn.m_stateForEsCore3,"","");
            var message = repository.GetMessageBeforeDelete(uids);
            return Api(new { hasError = !string.IsNullOrEmpty(message) });
        }
        #endregion
        #region 删除账户
        /// <summary>
        /// Ids are comma-separated and deleted one at a time. The first failure returns
        /// immediately, and users deleted before it stay deleted. Empty uids returns success
        /// without doing anything.
        /// </summary>
        public ApiResult DeleteUsers()
        {
            var uids = Request["uids"];
            var global = ConvertHelper.ToInt32(Request["global"]);
            if (!string.IsNullOrWhiteSpace(uids))
            {
                string[] uidArray = uids.Split(',');
                
                var userRepo = new ESUserRepo();

                foreach (string uidText in uidArray)
                {
                    // A user with LinkId greater than 0 is removed through the global delete and
                    // then synced; otherwise the ordinary delete is used.
                    userRepo.Connect(thisConn.m_stateForEsCore3,global!=0?"ESSystem":"","");
                    var user = userRepo.GetOne(Convert.ToInt32(uidText));

                    if (user.LinkId>0)
                    {
                        if (!userRepo.DeleteGlobalUser(Convert.ToInt32(uidText)))
                        {
                            return Api(-1, "DeleteGlobalUser err:"+userRepo.ErrDescription);
                        }

                        userRepo.SyncGlobalUserDel(user);
                    }
                    else
                    {
                        if (!userRepo.Delete(ConvertHelper.ToInt32(uidText)))
                        {
                            return Api(-1, userRepo.ErrNumber + ":" + userRepo.ErrDescription);
                        }

                    }
                 
                }
            }
            return Api();
        }

        #endregion

        #region 获取账户

        /// <summary>
        /// Builds the data for the user edit form. A nonzero userId loads that user; 0 prepares
        /// defaults for a new user in the department given by deptId.
        /// </summary>
        public ApiResult GetUser()
        {
            cESM md = new cESM();
            md.Connect(st, "", "");
            var uid = ConvertHelper.ToInt32(Request["userId"]);
            var deptId = ConvertHelper.ToInt32(Request["deptId"]);
            var user = new ESUser();
            var repo = new ESUserRepo();
            var filterRepo = new ESAddPropSettingRepo();
            filterRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            int count = 0;
            var setting=filterRepo.GetAll(ref count, true);
            var filters = new ESAddPropSettings();
            // Only DbType 2 settings are user added properties, the same filter ImportUsers uses.
            filters.AddRange(setting.Where(t=>t.DbType==2));
            var propList = new List<object>();


            //获取附加属性，查询标准名称/类型
            var stdRepo = new ESFillStdRepo();
            stdRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // Fill standards supply the StdType of properties with StdId above 0; the others get
            // default(CESEnum_StdType).
            var stds = stdRepo.GetAll(new CESType_FilterDropdown());

            #region 用户userId不为空时，获取账户
            if (uid!=0)
            {
                //仅当为编辑时进行判断
                repo.Connect(thisConn.m_stateForEsCore3,"","");
                user = repo.GetOne(uid, null, true, true, true, true, filters);
                if (user==null)
                {
                    return Api(-1, repo.ErrNumber + ":" + repo.ErrDescription);
                }
                // FpEnabled is true when either fingerprint option is set.
                user.FpEnabled = user.CheckLoginFp || user.CheckFpOnly;
                // Properties are sent ordered by L, and only those present in the user's AddProp
                // list are included; null values are sent as "".
                foreach (var filter in filters.OrderBy(t => t.L))
                {
                    string realName = filter.RealName;
                    if (user.AddProp.List.ContainsKey(realName))
                    {
                        string val = null;
                        if (user.AddProp.List[realName]!=null)
                        {
                            val = user.AddProp.List[realName].ToString();
                        }
                        else
                        {
                            val = "";
                        }


                        // A stored picture value is first passed through picToLocal and then, if a
                        // result remains, turned into a dynamic image path.
                        if (filter.BaseType==CESEnum_BaseType.esBaseTypePic && !string.IsNullOrEmpty(val))
                        {
                            val = md.picToLocal(val, 1);
                            if (!string.IsNullOrEmpty(val))
                            {
                                val = Util.DynamicImgPath(val);
                            }
                            
                        }
                        StdBase stdBase = filter.StdId > 0 ? stds.FirstOrDefault(t => t.Id == filter.StdId) : null;
                        propList.Add(new { filter.Name, propValue = val, Realname = realName, FillStdId = filter.StdId, FillType=stdBase?.StdType ?? default(CESEnum_StdType), filter.DefaultVal, filter.BaseType, filter.L });//属性名称（别名），属性值
                    }
                }

                // Managers are loaded only for users that are not built-in, and a failure is
                // reported only when LinkId is 0.
                if (!user.BuiltIn &&!repo.GetManager(ref user)  && user.LinkId==0)
                {
                    return Api(-1,repo.ErrNumber+":"+repo.ErrDescription);
                }

                //获取角色列表
                if (!repo.GetRoles(ref user))
                {
                    return Api(-1, repo.ErrNumber + ":" + repo.ErrDescription);
                }
            }
            else
            {
                #region 获取新账户
                // A new user gets every property with an empty value, plus its default value and
                // type, for the client to fill.
                foreach (var filter in filters.OrderBy(t => t.L))
                {
                    string realName = filter.RealName;
                    StdBase stdBase = filter.StdId > 0 ? stds.FirstOrDefault(t => t.Id == filter.StdId) : null;
                    //添加客户端，只传递名称，属性名称（别名），默认值（若有）
                    propList.Add(new { filter.Name, propValue = "", Realname = realName, FillStdId = filter.StdId, FillType = stdBase?.StdType ?? default(CESEnum_StdType), filter.DefaultVal, filter.BaseType, filter.L });
                }



                user.AddProp.UserId = 0;
                #endregion

                #region 获取部门信息
                var deptRepo = new ESDeptRepo();
                deptRepo.Connect(thisConn.m_stateForEsCore3, "", "");

                ESDept curDept = new ESDept();
                // With no deptId, a department admin who is not a full admin starts in the first
                // department returned for chargeDeptId; everyone else starts in "_root".
                if (deptId==0)
                {
                    if (thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin && !thisConn.m_stateForEsCore3.loginInfo.isAdmin)
                    {
                        curDept = deptRepo.GetList(thisConn.m_stateForEsCore3.loginInfo.chargeDeptId)[0];
                    }
                    else
                    {
                        curDept = deptRepo.GetOne("_root", false);
                    }
                        
                    
                }
                else
                {
                    curDept = deptRepo.GetOne(deptId != 0 ? deptId : 0);
                }

                if (curDept != null)
                {
                    user.DeptId = curDept.Id;
                    user.DeptName = curDept.Name;
                }
                #endregion
            }
            #endregion

            #region 所有角色
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            //获取当前所有角色及管理角色
            var roleRepo = new ESRoleRepo();
            roleRepo.Connect(thisConn.m_stateForEsCore3, "", ""
            );
            var roles = roleRepo.GetList(false, "", false, true);
            if (roles == null)
            {
                return Api(-1, roleRepo.ErrNumber + ":" + roleRepo.ErrDescription);
            }

            // The manager role is looked up by UserMgr.RoleId in the full role list; if none
            // matches, the role name is sent as "".
            var defaultRole = roles.FirstOrDefault(o => o.Id == user.UserMgr.RoleId);
            #endregion

            #region MgrType
                    // The department is loaded only when UserMgr.DeptId is nonzero; otherwise the
                    // empty ESDept yields an empty deptName.
                    var curUser = repo.GetOne(user.UserMgr.MgrId);
                    var deptRepo2 = new ESDeptRepo();
                    deptRepo2.Connect(thisConn.m_stateForEsCore3, "", "");
                    ESDept deptObj = new ESDept();
                    if (user.UserMgr.DeptId != 0)
                    {
                        deptObj = deptRepo2.GetOne(user.UserMgr.DeptId);
                        if (deptObj == null)
                        {
                            return Api(-1, deptRepo2.ErrNumber + ":" + deptRepo2.ErrDescription);
                        }
                    }

                    var userMagerInfo
                        = new
                        {
                            deptId = user.UserMgr.DeptId,
                            mgrId = user.UserMgr.MgrId,
                            roleId = user.UserMgr.RoleId,
                            mgrType = user.UserMgr.MgrType,
                            deptName = deptObj != null && !string.IsNullOrWhiteSpace(deptObj.Name) ? deptObj.Name : "",
                            mgrName = curUser != null ? curUser.Name : "",
                            roleName = defaultRole != null ? defaultRole.Name : ""
                        };

                    #endregion

            #region 获取签章信息

            // Signatures are loaded only when the feature level is 5 or above. Stored file paths
            // are made relative for the client, and empty paths are skipped.
            if (thisConn.m_stateForEsCore3.loginInfo.feature >= 5)
            {
                var signRepo = new ESSignatureRepo();
                signRepo.Connect(thisConn.m_stateForEsCore3, "", "");

                user.Signatures = signRepo.GetUserSign(user.Id).ToList();

                //签章文件相对路径
                foreach (ESSignature signature in user.Signatures)
                {
                    if (signature.SignatureFilePath == "") continue;
                    signature.SignatureFilePath = Util.MakeRelative(signature.SignatureFilePath);
                }
            }


            #endregion

            #region 首页配置

            var homeRepo = new ESHomeRepo();
            homeRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // A new user's login options start from the global home UI settings; an existing user
            // keeps its own.
            var home = homeRepo.GetOne(false, false);
            //默认新建用户，登录跟进全局设置
            if (uid==0)
            {
                user.SynLogin = home.UiOption.SynLogin;
                user.ExitOnNewLogin = home.UiOption.ExitOnNewLogin;
            }
            
            #endregion
            // The user object is sent with the feature level and the lower-cased UI culture name
            // mixed in.
            return Api(new {user = Util.Mixin(user, new { feature = thisConn.m_stateForEsCore3.loginInfo.feature,language = Thread.CurrentThread.CurrentUICulture.Name.ToLower() }), roles, userMagerInfo, propList, home,pwdTip= Util.GetPwdTip(st,"") });
        }
        #endregion

        #region 增加签章
        /// <summary>
        /// The file is stored in the working directory under the file name taken from filePath, not
        /// from the uploaded name. Both names are checked against forbidden upload types before
        /// anything is written. Save fills SignId by ref, and the user's signatures are then
        /// reloaded to return the new one with a relative path.
        /// </summary>
        public ApiResult addSign(HttpPostedFileBase file,int userId,string filePath,string signDesc)
        {
            var repo=new ESSignatureRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");

            var sign = new ESSignature
            {
                SignatureName = Path.GetFileName(filePath),
                SignDesc = signDesc,
                UserId = userId,
                SignatureFilePath = st.loginInfo.workDir + Path.DirectorySeparatorChar + Path.GetFileName(filePath)
            };
            if (Util.IsForbiddonUploadFile(file.FileName) || Util.IsForbiddonUploadFile(sign.SignatureName))
            {
                return Api(-1, "forbidden 403", null, 403);
            }
            file.SaveAs(sign.SignatureFilePath);
            if (!repo.Save(sign, ref sign.SignId))
            {
                EchoError(repo);
            }

            var temp = repo.GetUserSign(userId).FirstOrDefault(t => t.SignId == sign.SignId);
            if (temp==null)
            {
                return Api(-1,"add sign error");
            }
            temp.SignatureFilePath = Util.MakeRelative(temp.SignatureFilePath);
            return Api(temp);
        }
        #endregion

        #region 删除签章
        /// <summary>
        /// Deletes one signature record by the posted signId.
        /// </summary>
        public ApiResult DelSign()
        {
            var signId = ConvertHelper.ToInt32(Request["signId"]);
            var repo = new ESSignatureRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (!repo.Delete(signId))
            {
                EchoError(repo);
            }
            return Api();
        }
        #endregion


        #endregion
    }
}
