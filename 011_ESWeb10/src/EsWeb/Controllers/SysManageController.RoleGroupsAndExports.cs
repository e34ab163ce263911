/*
 * Handles role classes, role groups, role import, copying role permissions, and Excel exports of
 * roles, users and departments. Each action reads its inputs from Request, connects a repository
 * to the login state (thisConn.m_stateForEsCore3 or st), and returns Api() on success or Api(-1,
 * message) on failure. The export actions build a DataTable of captioned columns and hand it to
 * GetResponse. GetResponse writes an .xlsx into the user's workDir. When the export also filled a
 * side directory with files, GetResponse zips that directory together with the spreadsheet and
 * returns the zip instead. Role import has two steps: UploadImportRoles parses an uploaded sheet
 * and returns it with the existing roles without saving anything, and ImportRoles saves a JSON
 * list of roles.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.DirectoryServices;
using System.IO;
using System.Linq;
using System.ServiceProcess;


using ESBasic;
using CLDBCommon;
using ICSharpCode.SharpZipLib.Zip;

using System.Web;
using System.Web.SessionState;
using System.Web.Mvc;
using System.Web.Helpers;
using Newtonsoft.Json;
using System.Text;
namespace EsWeb.Controllers
{
    /// <summary>
    /// 系统管理（角色、用户、部门批量导入，管理员配置），不属于人员管理
    /// </summary>
    public partial class SysManageController : BaseApiController
    {
        #region 角色管理

        /// <summary>
        /// Creates a role class when id is 0 or less, or updates the stored one otherwise. For an
        /// update the stored record is loaded first, so fields that are not posted keep their
        /// values. Name and parent fields are then always overwritten from the request before the
        /// uniqueness check and save.
        /// </summary>
        public ApiResult SaveRoleClass()
        {
            ESRoleClassItem role = new ESRoleClassItem();
            ESRoleClassRepo rRepo = new ESRoleClassRepo();
            role.Id = Request["id"].ToInt();
            rRepo.Connect(thisConn.m_stateForEsCore3);
            if (role.Id > 0)
            {
                // GetOne replaces the fresh instance, so the Id assigned above only selects this
                // branch and the record to load.
                role = rRepo.GetOne(role.Id);
                role.UpdTime = DateTime.Now;
                role.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                role.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            else
            {
                role.CreTime = DateTime.Now;
                role.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                role.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            role.Name = Request["name"];
            role.SuperId = Request["superId"].ToInt();
            role.SuperFullName = Request["superFullName"];
            // Uniqueness is checked for the posted parent id and name. On failure the repository's
            // error number and description are returned and nothing is saved.
            if (!rRepo.CheckUnique(role.SuperId, role.Name))
            {
                return Api(-1, rRepo.ErrNumber + ":" + rRepo.ErrDescription);
            }
            if (!rRepo.Save(role))
            {
                return Api(-1, role.ErrNumber + ":" + role.ErrDescription);
            }
            return Api();

        }

        /// <summary>
        /// （编辑）角色组管理时用到的：所有角色和指定角色组
        /// </summary>
        /// <returns></returns>
        public ApiResult GetRoleGroup()
        {
            // An id of 0 or less returns an empty new ESRoleGroup. Either way the response carries
            // every role class and the role list, so an editor can show all choices next to the
            // group.
            int groupId = Request["id"].ToInt();
            ESRoleGroupRepo rgRepo = new ESRoleGroupRepo();
            rgRepo.Connect(thisConn.m_stateForEsCore3);
            ESRoleGroup group = new ESRoleGroup(); //或者指定角色组
            if (groupId > 0)
            {
                group = rgRepo.GetOne(groupId);
            }
            ESRoleClassRepo rcRepo = new ESRoleClassRepo();
            rcRepo.Connect(thisConn.m_stateForEsCore3);
            ESRoleClasses esSalaryTplClasses = rcRepo.GetList();

            ESRoleRepo rRepo = new ESRoleRepo();
            rRepo.Connect(thisConn.m_stateForEsCore3);
            // Uses the same role list call as ExportUserRoles and UploadImportRoles.
            var roles = rRepo.GetList(false, "", true, true).ToList();

            return Api(new
            {
                roleGroup = group,
                roles = roles,
                classes = esSalaryTplClasses
            });
        }

        /// <summary>
        /// Follows the same create-or-update pattern as SaveRoleClass. RoleIds is stored as the raw
        /// posted string, and the group must pass the repository's uniqueness check before it is
        /// saved.
        /// </summary>
        public ApiResult SaveRoleGroup()
        {
            ESRoleGroup group = new ESRoleGroup();
            ESRoleGroupRepo groupRepo = new ESRoleGroupRepo();
            group.Id = Request["id"].ToInt();
            groupRepo.Connect(thisConn.m_stateForEsCore3);
            if (group.Id > 0)
            {
                group = groupRepo.GetOne(group.Id);
                group.UpdTime = DateTime.Now;
                group.UpdUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                group.UpdUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            else
            {
                group.CreTime = DateTime.Now;
                group.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                group.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
            }
            group.Name = Request["name"];
            group.RoleIds = Request["roleIds"];
            string sameName = "";
            if (!groupRepo.CheckUnique(group, ref sameName))
            {
                return Api(-1, groupRepo.ErrNumber + ":" + groupRepo.ErrDescription);
            }
            if (!groupRepo.Save(group))
            {
                return Api(-1, groupRepo.ErrNumber + ":" + groupRepo.ErrDescription);
            }

            return Api();

        }

        /// <summary>
        /// Builds the path as workDir plus the filtered file name and deletes any earlier file, so
        /// WriteExcel always starts fresh. The result stays a failure with the R84011 message
        /// unless the write succeeds and the file exists. Any exception, including from the zip
        /// step, becomes Api(-1, e.Message).
        /// </summary>
        private ApiResult GetResponse(DataTable dt, string fileName, string fileDir = "")
        {
            try
            {
                fileName = st.loginInfo.workDir + Path.DirectorySeparatorChar + fileName.FilterInvalidChar();
                if (System.IO.File.Exists(fileName))
                {
                    System.IO.File.Delete(fileName);
                }
                var ok = ExcelHelper.WriteExcel(dt, fileName, null);
                var result = Api(-1, mRm.GetString("R84011"));
                if (ok)
                {
                    var tarField = Path.GetFileName(fileName);
                    if (!string.IsNullOrWhiteSpace(fileName) && System.IO.File.Exists(fileName))
                    {
                        string respPath = "";
                        // Zipping happens only when fileDir names an existing directory that
                        // already holds at least one file; otherwise the bare spreadsheet path is
                        // returned.
                        if (!string.IsNullOrEmpty(fileDir) && Directory.Exists(fileDir))
                        {
                            var fileList = Directory.GetFiles(fileDir, "*");
                            if (fileList.Length > 0)
                            {
                                // The spreadsheet is moved into fileDir before the directory is
                                // listed again, so the second listing and the zip include it.
                                System.IO.File.Move(fileName, fileDir + Path.DirectorySeparatorChar + tarField);
                                fileList = Directory.GetFiles(fileDir, "*");
                                // The zip is named after the text before the first dot of the
                                // spreadsheet name, so "Users.xlsx" becomes "Users.zip" in
                                // workDir.
                                fileName = st.loginInfo.workDir + Path.DirectorySeparatorChar + tarField.Split('.')[0] + ".zip";
                                var zip = ZipFile.Create(fileName);
                                zip.BeginUpdate();
                                foreach (var f in fileList)
                                {
                                    // Each entry name drops the directory and one separator. For
                                    // example, fileDir "/w/Users" and file "/w/Users/photo.jpg"
                                    // give the entry "photo.jpg".
                                    zip.Add(f, f.Substring(fileDir.Length + 1));
                                }
                                zip.CommitUpdate();
                                zip.Close();
                            }

                        }
                        // fileName now holds either the .xlsx or the .zip path, depending on which
                        // branch ran, and the client receives it as a relative path.
                        respPath = fileName.MakeRelative();
                        result = Api(0, respPath);
                    }
                }

                return result;
            }
            catch (Exception e)
            {
                return Api(-1, e.Message);
            }
        }

        /// <summary>
        /// 导出角色到Excel
        /// </summary>
        /// <returns></returns>
        [AuthAttribute(Roles = "Admin,DeptAdmin,AuthAdmin")]
        public ApiResult ExportUserRoles()
        {
            // Exports one row per role. No fileDir is passed, so the response is always a plain
            // spreadsheet and never a zip.
            ESRoleRepo rRepo = new ESRoleRepo();
            rRepo.Connect(thisConn.m_stateForEsCore3);
            var roles = rRepo.GetList(false, "", true, true).ToList();
            if (roles == null)
            {
                return Api(-1, rRepo.ErrNumber + ":" + rRepo.ErrDescription);
            }
            DataTable retValue = new DataTable(mRm.GetString("R84007"));
            // The three column captions come from resources, and their order must match the value
            // order of the row array below: name, description, superior role name.
            foreach (string fieldName in new[] { mRm.GetString("R84008"), mRm.GetString("R84009"), mRm.GetString("R84010")})
            {
                DataColumn column = new DataColumn()
                {
                    Caption = fieldName,
                    ColumnName = fieldName,
                    DataType = Type.GetType("System.String"),
                    AllowDBNull = true
                };
                retValue.Columns.Add(column);
            }

            foreach (var role in roles)
            {
                retValue.Rows.Add(new object[] { role.Name, role.Description, role.SuperRoleName});
            }

            return GetResponse(retValue, "UserRoles.xlsx");
        }
        #endregion
        #region 人员管理 下移上移角色分类
        /// <summary>
        /// Moves a role class one place up or down among the classes that share its parent. An
        /// unknown classId or an unrecognised moveOp saves nothing and still returns success.
        /// </summary>
        public ApiResult MoveRoleClass()
        {
            int classId = Request["classId"].ToInt();
            var moveOp = Request["moveOp"];
            var rcRepo = new ESRoleClassRepo();
            rcRepo.Connect(thisConn.m_stateForEsCore3);
            var rcs = rcRepo.GetList();
            var rc = rcs.FirstOrDefault(q => q.Id == classId);
            if (rc != null)
            {
                // currNum keeps the stored OrdNum from before renumbering. The "up" refusal needs
                // currNum to be 1 as well as index 0.
                int currNum = rc.OrdNum;
                // Siblings are sorted by stored OrdNum and renumbered 1..n, which closes gaps and
                // duplicates before the swap. For example, stored 3, 7, 9 becomes 1, 2, 3.
                var oList = rcs.Where(q => q.SuperId == rc.SuperId).OrderBy(s => s.OrdNum).ToList();
                int itemIndex = -1;
                for (int i = 0; i < oList.Count(); i++)
                {
                    oList[i].OrdNum = i + 1;//重置排序
                    if (oList[i].Id == rc.Id)
                    {
                        itemIndex = i;
                    }
                }
                switch (moveOp)
                {
                    case "down":
                        // The last sibling cannot move down. Using the example above, moving the
                        // middle item down makes the next item 2 and the moved item 3.
                        if (itemIndex == oList.Count - 1)
                        {
                            return Api(-1, mRm.GetString("R84005"));
                        }
                        else
                        {
                            //和下一个交换
                            var itemNext = oList[itemIndex + 1];
                            itemNext.OrdNum = itemNext.OrdNum - 1;
                            var itemCurr = oList[itemIndex];
                            itemCurr.OrdNum = itemCurr.OrdNum + 1;
                            // Every sibling is saved, not only the two that swapped, so the
                            // renumbering is stored as well.
                            foreach (var item in oList)
                            {
                                rcRepo.Save(item);
                            }
                        }
                        break;
                    case "up":
                        // If the first sibling's stored OrdNum is not 1, there is no refusal.
                        // itemIndex is 0, so no swap happens, but the renumbered list is still
                        // saved.
                        if (currNum == 1 && itemIndex == 0)
                        {
                            return Api(-1, mRm.GetString("R84006"));
                        }
                        else
                        {
                            if (itemIndex > 0)
                            {
                                //和上一个交换
                                var itemNext = oList[itemIndex-1];
                                itemNext.OrdNum = itemNext.OrdNum + 1;
                                var itemCurr = oList[itemIndex];
                                itemCurr.OrdNum = itemCurr.OrdNum - 1;
                            }
                            foreach (var item in oList)
                            {
                                rcRepo.Save(item);
                            }
                        }
                        break;
                    default:
                        break;

                }
            }

            return Api();
        }

        #endregion

        #region 角色组管理

        /// <summary>
        /// 文件夹里传上来的角色
        /// </summary>
        /// <returns></returns>
        public ApiResult UploadImportRoles(HttpPostedFileBase file)
        {
            // Returns R84001 when no file is posted, and a 403 result for file names that Util
            // rejects.
            if (file == null)
            {
                return Api(-1, mRm.GetString("R84001"));
            }
            if (Util.IsForbiddonUploadFile(file.FileName))
            {
                return Api(-1, "forbidden 403", null, 403);
            }
            // The upload is saved as Roles.xls or Roles.xlsx in workDir and overwrites the
            // previous upload. The lower-casing means ".XLSX" also counts as xlsx.
            var uploadRoleFile = st.loginInfo.workDir + Path.DirectorySeparatorChar + "Roles.xls";
            if (file.FileName.ToLower().EndsWith(".xlsx"))
            {
                uploadRoleFile = st.loginInfo.workDir + Path.DirectorySeparatorChar + "Roles.xlsx";
            }
            file.SaveAs(uploadRoleFile);//保存文件
            //存取数据
            var roleData = Util.ExcelToDataTable(uploadRoleFile);
            // At least three columns are required. The first three are renamed to the ESRole
            // property names so the client can bind them, and any extra columns are kept as they
            // are.
            if (roleData.Columns.Count < 3)
            {
                return Api(-1, @"roles excel file format error");
            }
            roleData.Columns[0].ColumnName = "Name";
            roleData.Columns[1].ColumnName = "Description";
            roleData.Columns[2].ColumnName = "SuperRoleName";
            var rRepo1 = new ESRoleRepo();
            rRepo1.Connect(thisConn.m_stateForEsCore3);
            var roles1 = rRepo1.GetList(false, "", true, true).ToList();
            if (roles1 == null)
            {
                return Api(-1, rRepo1.ErrNumber + ":" + rRepo1.ErrDescription);
            }
            // Returns the parsed rows together with the existing roles; nothing is written to the
            // database here.
            return Api(new
            {
                roleData = roleData,
                roles = roles1
            });
        }

        /// <summary>
        /// 保存上传的角色
        /// </summary>
        /// <returns></returns>
        public ApiResult ImportRoles()
        {
            // Each posted role is saved as a new ESRole with a newly generated id and the current
            // user as creator. Processing stops at the first unresolved superior role or failed
            // save, and roles saved in earlier iterations stay saved.
            var roles = ConvertHelper.ToJsonObj<List<ESRole>>(Request["postJson"]);
            var rRepo = new ESRoleRepo();
            rRepo.Connect(thisConn.m_stateForEsCore3);
            // The existing roles are loaded once before the loop, so roles added by this batch can
            // only be found through the posted list.
            var roles1 = rRepo.GetList(false, "", false, true);
            foreach (var role in roles)
            {
                var newRole = new ESRole();
                newRole.Name = role.Name;
                newRole.Description = role.Description;
                newRole.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                newRole.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
                // A superior role name is matched first against roles already in the system and
                // then against the posted list. An unknown name ends the import with R84004 and
                // the role's name.
                newRole.SuperRoleName = role.SuperRoleName;//上级角色名存在则以系统中已存在的为准
                if (!string.IsNullOrWhiteSpace(newRole.SuperRoleName))
                {
                    newRole.HasSuperRole = true;
                    var sRole1 = roles1.FirstOrDefault(q => q.Name == newRole.SuperRoleName);
                    if (sRole1 != null)
                    {
                        newRole.SuperRoleId = sRole1.Id;
                    }
                    else
                    {
                        //查找列表中的其他role
                        var sRole2 = roles.FirstOrDefault(q => q.Name == newRole.SuperRoleName);//上级角色在待添加的列表里
                        if (sRole2 != null)
                        {
                            // A superior role from the same batch has its new id only if it came
                            // earlier in the list. Otherwise this reads whatever Id was posted for
                            // it.
                            newRole.SuperRoleId = sRole2.Id;
                        }
                        else
                        {
                            return Api(-1, "[" + role.Name + "]：" + mRm.GetString("R84004"));
                        }
                    }
                }
                else
                {
                    newRole.HasSuperRole = false;
                }
                var id = DBHelper.GetSysId(thisConn.m_stateForEsCore3, CESEnum_SysId.SysIdRoleId);
                newRole.Id = id;
                // The generated id is written back into the posted item so that later roles naming
                // this one as superior pick up the new id.
                role.Id = newRole.Id;
                if (!rRepo.Save(newRole))
                {
                    return Api(-1, rRepo.ErrNumber + ":" + rRepo.ErrDescription);
                }
            }
            return Api();
        }

        /// <summary>
        /// 拷贝角色的权限（不拷贝角色基本属性）
        /// </summary>
        /// <returns></returns>
        public ApiResult CopyRoleAuth()
        {
            // roleId goes through int.Parse, which throws on a missing or non-numeric value; this
            // action does not catch it. toRoleIds is passed through as the raw posted string.
            var roleId = Request["roleId"];
            var toRoleIds = Request["toRoleIds"];
            var roleRepo = new cBORepo();
            roleRepo.Connect(thisConn.m_stateForEsCore3);
            if (!roleRepo.CopyAuth(int.Parse(roleId), toRoleIds, false))
            {
                return Api(-1, roleRepo.ErrNumber + ":" + roleRepo.ErrDescription);
            }
            return Api();
        }
        #endregion

        #region 用户导出
        /// <summary>
        /// 导出用户到Excel
        /// </summary>
        /// <returns></returns>
        [AuthAttribute(Roles = "Admin,DeptAdmin,AuthAdmin")]
        public ApiResult ExportUsers()
        {
            // A non-zero global connects with "ESSystem" and turns off extension columns. Only the
            // global == 0 path can fill fileDir and so produce a zip.
            var global = Request["global"].ToInt();
            ESUserRepo uRepo = new ESUserRepo();
            uRepo.Connect(thisConn.m_stateForEsCore3, global != 0 ? "ESSystem" : "");
            var users = uRepo.GetList("", 0, -1, "", false, "", false, 0, false, true, false);
            if (users == null)
            {
                return Api(-1, uRepo.ErrNumber + ":" + uRepo.ErrDescription);
            }
            string fileDir = "";
            DataTable retValue = ESUserToDataTable(users.ToList(), ref fileDir, global == 0);
            return GetResponse(retValue, "Users.xlsx", fileDir);
        }

        /// <summary>
        /// 导出用户到Excel
        /// </summary>
        /// <returns></returns>
        public DataTable ESUserToDataTable(List<ESUser> oUsers, ref string fileDir, bool withAddProp = false)
        {
            // Builds 23 fixed columns at indices 0..22, in the same order as the values written to
            // each row. Extension columns, when requested, follow from index 23. Yes/no cells are
            // resource strings with Chinese fallbacks.
            DataTable retValue = new DataTable(mRm.GetString("R84152"));
            foreach (string fieldName in new[] { mRm.GetString("R84167"), mRm.GetString("R84172"), mRm.GetString("R84168"),
                mRm.GetString("R80067"), mRm.GetString("R84159"), mRm.GetString("R84174"),
                mRm.GetString("R84169"),mRm.GetString("R84170"),
                mRm.GetString("R84173"),mRm.GetString("R84171"),mRm.GetString("R84175"),
                mRm.GetString("R84200"),mRm.GetString("R84161"),
                mRm.GetString("R84318"),
                mRm.GetString("R84319"),
                mRm.GetString("R84320"),
                mRm.GetString("R84321"),
                mRm.GetString("R84322"),
                mRm.GetString("R84323"), Util.GetString(mRm, "R84577","企业微信账号"), Util.GetString(mRm, "R84578", "钉钉UserId"), Util.GetString(mRm, "R83773", "飞书UserId"), Util.GetString(mRm, "R85405", "登录时需要邮件验证码验证")})
            {
                DataColumn column = new DataColumn()
                {
                    Caption = fieldName,
                    ColumnName = fieldName,
                    DataType = Type.GetType("System.String"),
                    AllowDBNull = true
                };
                retValue.Columns.Add(column);
            }
            #region 生成用户扩展字段的列
            // For each setting that is not forbidden, adds a column typed by its base type.
            // Extension values for all exported users are fetched in one call, and attached files
            // are collected into workDir/Users.
            if (withAddProp)
            {

                ESUserRepo userRepo = new ESUserRepo();
                userRepo.Connect(st);
                var apRepo = new ESAddPropSettingRepo();
                apRepo.Connect(st);
                int userType = 0; //导出普通用户
                ESAddPropSettings settings = apRepo.GetAll(ref userType, true);
                if (settings == null)
                {
                    EchoError(apRepo);
                }
                var profilesList = settings.Where(q => q.IsForbidden == false).ToList();
                foreach (var setting in profilesList)
                {
                    DataColumn column = new DataColumn()
                    {
                        Caption = setting.Name,
                        ColumnName = setting.Name,
                        DataType = Util.AdoType(setting.BaseType),
                        AllowDBNull = true
                    };
                    retValue.Columns.Add(column);

                }



                // Builds a comma-separated list of every exported user id for the single extension
                // lookup.
                string uIds = "";
                foreach (var user in oUsers)
                {
                    Pubfunc.f_appItemToList(user.Id.ToString(), ref uIds, ",", false);
                }
                var dic = userRepo.GetUsersAddProp(uIds, settings);
                fileDir = st.loginInfo.workDir + Path.DirectorySeparatorChar + "Users";
                // Any earlier Users directory is deleted with its contents, so the zip holds only
                // this export's files.
                if (Directory.Exists(fileDir))
                {
                    Directory.Delete(fileDir, true);
                }
                Directory.CreateDirectory(fileDir);//文件写入目录
                foreach (var u in oUsers)
                {
                    // A user with no entry in the fetched values keeps the AddProp it already had.
                    if (dic.ContainsKey(u.Id))
                    {
                        u.AddProp = dic[u.Id];
                    }
                    var row = retValue.NewRow();
                    row[0] = u.Name;
                    row[1] = u.DispName;
                    row[2] = u.Login;
                    row[3] = u.DeptName;
                    row[4] = u.DeptNo;
                    row[5] = "";
                    row[6] = u.MobilePhone;
                    row[7] = u.Email;
                    row[8] = u.WxAccount;
                    row[9] = u.RoleNames;
                    row[10] = !string.IsNullOrWhiteSpace(u.LdDn) ? Util.GetString(mRm, "R80320", "是") : Util.GetString(mRm, "R84202", "否"); ;
                    row[11] = "";
                    row[12] = u.DeptFullName; //部门全称
                    row[13] = u.IpList;
                    // This flag is inverted compared with the columns below it: SynLogin true is
                    // written as the "否" (no) text, and false as "是" (yes).
                    row[14] = u.SynLogin ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是");//是否允许多人登录
                    row[15] = !u.ExitOnNewLogin ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是");
                    row[16] = !u.PwdNoChange ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是");
                    row[17] = !u.NoAgent ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是");
                    row[18] = !u.SmsVerify ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是");
                    row[19] = u.WxUserId;
                    row[20] = u.DingUserId;
                    row[21] = u.FsUserId;
                    row[22] = !u.EmailVerify ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是");
                    // Column 23 + i matches profilesList[i] because the extension columns were
                    // added in the same list order.
                    for (int i = 0; i < profilesList.Count; i++)
                    {
                        var setting = profilesList[i];
                        var valueObj = u.AddProp.List[setting.Name];
                        if (setting.BaseType == CESEnum_BaseType.esBaseTypeLink)
                        {//文件类型，复制文件到目录中
                            // For a link value, the file that is checked and moved is the value
                            // with its last extension removed. For example, ".../photo.jpg" checks
                            // ".../photo", moves it to fileDir/photo.jpg, and the cell shows
                            // "photo.jpg".
                            if (valueObj != null && !string.IsNullOrEmpty(valueObj.ToString()) && System.IO.File.Exists(valueObj.ToString().Substring(0, valueObj.ToString().LastIndexOf("."))))
                            {
                                var tarFile = Path.GetFileName(valueObj.ToString());
                                var tarFile2 = fileDir + Path.DirectorySeparatorChar + tarFile;
                                if (System.IO.File.Exists(tarFile2))
                                {
                                    System.IO.File.Delete(tarFile2);
                                }
                                // File.Move takes the file out of its source location, and any
                                // same-named file already in fileDir was deleted just before.
                                System.IO.File.Move(valueObj.ToString().Substring(0, valueObj.ToString().LastIndexOf(".")), tarFile2);
                                valueObj = tarFile;
                            }

                        }
                        else if (setting.BaseType == CESEnum_BaseType.esBaseTypeDate) //如果时间类型保持则替换为null
                        {
                            // The date 1899-12-30, the zero of OLE Automation dates, is exported
                            // as an empty cell.
                            if (valueObj != null && (DateTime)valueObj == new DateTime(1899, 12, 30))
                            {
                                valueObj = null;
                            }
                        }
                        // Null values become DBNull so the cell is left blank.
                        row[23 + i] = valueObj == null ? DBNull.Value : valueObj;
                    }
                    retValue.Rows.Add(row);
                }
                return retValue;
            }
            #endregion
            // Without extension columns, rows are added by position in the same 23-column order.
            // Columns 5 and 11 are empty strings in both paths.
            foreach (var u in oUsers)
            {
                var LdIs = !string.IsNullOrWhiteSpace(u.LdDn) ? Util.GetString(mRm, "R80320", "是") : Util.GetString(mRm, "R84202", "否");
                retValue.Rows.Add(new object[] { u.Name, u.DispName, u.Login, u.DeptName, u.DeptNo, "", u.MobilePhone, u.Email, u.WxAccount, u.RoleNames, LdIs, "", u.DeptFullName,u.IpList,
                    u.SynLogin ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是"), !u.ExitOnNewLogin ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是"),
                    !u.PwdNoChange ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是"),
                    !u.NoAgent ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是"), !u.SmsVerify ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是"),
                    u.WxUserId,u.DingUserId,u.FsUserId,
                    !u.EmailVerify ? Util.GetString(mRm, "R84202", "否") : Util.GetString(mRm, "R80320", "是")});
            }

            return retValue;
        }


        /// <summary>
        /// 导出部门到Excel
        /// </summary>
        /// <returns></returns>
        [AuthAttribute(Roles = "Admin,DeptAdmin,AuthAdmin")]
        public ApiResult ExportDepts()
        {
            // Uses the same global switch as ExportUsers. The department list goes through
            // ESDeptToDataTable with fileDir by reference, and GetResponse zips only if fileDir
            // ends up naming a non-empty directory.
            var global = Request["global"].ToInt();
            ESDeptRepo uRepo = new ESDeptRepo();
            uRepo.Connect(thisConn.m_stateForEsCore3, global != 0 ? "ESSystem" : "");
            var depts = uRepo.GetList(-1);
            if (depts == null)
            {
                return Api(-1, uRepo.ErrNumber + ":" + uRepo.ErrDescription);
            }
            string fileDir = "";
            DataTable retValue = ESDeptToDataTable(depts, ref fileDir, global == 0);
            return GetResponse(retValue, "Depts.xlsx", fileDir);
        }

        #endregion
    }
}
