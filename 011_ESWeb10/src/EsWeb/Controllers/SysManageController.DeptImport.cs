/*
 * Implements the department and user spreadsheet import and export actions of the
 * system-management controller. The department export builds a DataTable from department records;
 * with extra properties it also moves linked files into a fresh "Depts" work folder. Both upload
 * actions either take an uploaded .xls/.xlsx or .zip (unpacked by ExtractZipInto), or export an
 * application's own data to a sheet first. They then read the rows back, match each one against
 * existing records and return the rows as JSON, with the chosen action for each row carried in
 * OrdNum. ImportDepts takes that JSON back, removes repeated full names and hands the list to
 * ImportDept, which creates, overwrites or copies departments and their parent chains.
 */
using System.Collections.Generic;
using System;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Text;
using System.IO;
using System.Data;
using ESBasic;
using ESBasic.ObjectManagement;

using CLDBCommon;


using System.Web.Http;
using System.Runtime.Serialization.Json;
using System.Web.Script.Serialization;
using EsWeb.Models;
using ICSharpCode.SharpZipLib;
using ICSharpCode.SharpZipLib.Zip;
using System.Net.Http;
using System.Net.Http.Headers;
using EsWeb;

namespace EsWeb.Controllers
{
    public partial class SysManageController : BaseApiController
    {
        #region export dept
        /// <summary>
        /// Builds the export table. The first four columns are strings, in the order of the
        /// resource captions, and are filled from No, Name, SuperNo and FullName. When withAddProp
        /// is true, one typed column is added for each department extra-property setting, and
        /// fileDir is set to the folder that receives linked files. Otherwise fileDir is left as
        /// passed in.
        /// </summary>
        public DataTable ESDeptToDataTable(ESDepts oDepts, ref string fileDir, bool withAddProp = false)
        {            
            DataTable dt = new DataTable(this.mRm.GetString("R80067"));
            string[] columnTitles = { this.mRm.GetString("R84159"), this.mRm.GetString("R84160"), this.mRm.GetString("R84270"), this.mRm.GetString("R84161") };
            foreach (string columnTitle in columnTitles)
            {
                DataColumn dc = new DataColumn();
                dc.Caption = columnTitle;
                dc.ColumnName = columnTitle;
                dc.DataType = System.Type.GetType("System.String");
                dc.AllowDBNull = true;

                dt.Columns.Add(dc);
            }

            // Only this branch skips the "_root" and "_out" records and blanks a "_root" parent
            // number. The plain branch below writes every department as is.
            if (withAddProp)
            {
                ESDeptRepo repo = new ESDeptRepo();
                repo.Connect(this.st);
                ESAddPropSettingRepo settingRepo = new ESAddPropSettingRepo();
                settingRepo.Connect(this.st);

                int er = 0;
                ESAddPropSettings settings = settingRepo.GetAll(ref er, false);
                if (settings == null)
                {
                    this.EchoError(settingRepo);
                }

                // Only settings whose BelongType is Dept become columns. Their order in
                // settingList fixes their column positions, starting at index 4.
                List<ESAddPropSetting> settingList = settings.Where<ESAddPropSetting>(o => o.BelongType == (int)CESEnum_BelongType.Dept).ToList();
                foreach (ESAddPropSetting setting in settingList)
                {
                    DataColumn dc = new DataColumn();
                    dc.Caption = setting.Name;
                    dc.ColumnName = setting.Name;
                    dc.DataType = Util.AdoType(setting.BaseType);
                    dc.AllowDBNull = true;

                    dt.Columns.Add(dc);
                }

                // Collects every department Id into one string through Pubfunc.f_appItemToList, so
                // the extra properties for all departments are loaded in a single GetDeptsAddProp
                // call instead of one call per department.
                string deptIDs = "";
                foreach (ESDept dept in oDepts)
                {
                    Pubfunc.f_appItemToList(dept.Id.ToString(), ref deptIDs);
                }
                Dictionary<int, CESType_DeptAddProp> addPropDic = repo.GetDeptsAddProp(deptIDs, settings);

                // The Depts folder under the login work directory is deleted and recreated on
                // every export with properties, so files from an earlier export never remain in
                // it.
                fileDir = this.st.loginInfo.workDir + Path.DirectorySeparatorChar + "Depts";
                if (Directory.Exists(fileDir))
                {
                    Directory.Delete(fileDir, true);
                }
                Directory.CreateDirectory(fileDir);

                foreach (ESDept oDept in oDepts)
                {
                    if (oDept.No == "_root" || oDept.No == "_out")
                    {
                        continue;
                    }

                    // Departments missing from the property dictionary keep whatever AddProp they
                    // already had.
                    if (addPropDic.ContainsKey(oDept.Id))
                    {
                        oDept.AddProp = addPropDic[oDept.Id];
                    }

                    DataRow row = dt.NewRow();
                    row[0] = oDept.No;
                    row[1] = oDept.Name;
                    row[2] = oDept.SuperNo == "_root" ? "" : oDept.SuperNo;
                    row[3] = oDept.FullName;

                    // Column 4 + i matches settingList[i], the same order in which the extra
                    // columns were added above.
                    for (int i = 0; i < settingList.Count; i++)
                    {
                        ESAddPropSetting setting = settingList[i];
                        Object v = oDept.AddProp.List[setting.Name];
                        // A link value names a stored file plus one trailing extension that is not
                        // part of the stored name. For "x/plan.doc.v1", the file "x/plan.doc" must
                        // exist. It is moved to fileDir/plan.doc.v1, and the cell then holds only
                        // "plan.doc.v1". Moving, rather than copying, takes the file out of its
                        // old place.
                        if (setting.BaseType == CESEnum_BaseType.esBaseTypeLink && v != null && !string.IsNullOrEmpty(v.ToString()) && System.IO.File.Exists(v.ToString().Substring(0, v.ToString().LastIndexOf("."))))
                        {
                            string fileName = Path.GetFileName(v.ToString());
                            string newFile = fileDir + Path.DirectorySeparatorChar + fileName;
                            // File.Move does not overwrite, so an older file with the same name is
                            // deleted first.
                            if (System.IO.File.Exists(newFile))
                            {
                                System.IO.File.Delete(newFile);
                            }
                            System.IO.File.Move(v.ToString().Substring(0, v.ToString().LastIndexOf(".")), newFile);
                            v = fileName;
                        }
                        row[4 + i] = v == null ? DBNull.Value : v;
                    }

                    dt.Rows.Add(row);
                }
            }
            else
            {
                foreach (ESDept oDept in oDepts)
                {
                    dt.Rows.Add(oDept.No, oDept.Name, oDept.SuperNo, oDept.FullName);
                }
            }
            return dt;
        }
        #endregion

        #region excel import dept
        /// <summary>
        /// With importType 2, the departments of the chosen application's database are exported to
        /// Depts.xlsx, and that file is read back as if it had been uploaded. Otherwise the
        /// uploaded file is saved under the work directory, and a .zip is unpacked so that the
        /// first .xls* file inside can be read. In both cases each row is matched against ESSystem
        /// departments, and the rows go back as excelDataJson for the client to confirm.
        /// </summary>
        public ApiResult UploadDeptXls(HttpPostedFileBase file)
        {
            int importType = ConvertHelper.ToInt32(Request["importType"]);
            int appId = ConvertHelper.ToInt32(Request["appId"]);

            string zipPath = this.st.loginInfo.workDir + Path.DirectorySeparatorChar + "Depts.xlsx";
            ESDeptRepo deptRepo = new ESDeptRepo();
            // appId 0 is rejected because the application record, and with it the database to
            // export from, is looked up by this Id.
            if (importType == 2)
            {
                if (appId == 0)
                {
                    return Api(-1, this.mRm.GetString("R84000"));
                }
                ESApplicationRepo appRepo = new ESApplicationRepo();
                appRepo.Connect(this.thisConn.m_stateForEsCore3);
                cESApplication app = appRepo.GetOne(appId);

                deptRepo.Connect(this.thisConn.m_stateForEsCore3, app.Db);
                ESDepts depts = deptRepo.GetList();
                if (depts == null)
                {
                    return Api(-1, deptRepo.ErrNumber + ":" + deptRepo.ErrDescription);
                }
                string fileDir = "";
                ExcelHelper.WriteExcel(this.ESDeptToDataTable(depts, ref fileDir), zipPath, null);                
            }
            else
            {
                if (file == null)
                {
                    return Api(-1, this.mRm.GetString("R84001"));
                }
                if (Util.IsForbiddonUploadFile(file.FileName))
                {
                    return Api(-1, "forbidden 403", null, 403);
                }
                // The saved file's name follows the upload's extension: Depts.zip for archives,
                // Depts.xlsx for anything else. The saved .xlsx is read as it is.
                if (file.FileName.ToLower().EndsWith(".zip"))
                {
                    zipPath = this.st.loginInfo.workDir + Path.DirectorySeparatorChar + "Depts.zip";
                }

                file.SaveAs(zipPath);
                if (file.FileName.ToLower().EndsWith(".zip"))
                {
                    // Unpacks into a folder named after the archive without ".zip", for example
                    // workDir/Depts. An older folder of that name is removed first, so files from
                    // a previous upload cannot be picked.
                    string unzipDir = zipPath.Replace(".zip", "");
                    if (Directory.Exists(unzipDir))
                    {
                        Directory.Delete(unzipDir, true);
                    }
                    ExtractZipInto(zipPath, unzipDir);
                    string[] excelFiles = Directory.GetFiles(unzipDir, "*.xls*");
                    if (excelFiles.Length == 0)
                    {
                        return Api(-1, "not found depts excel file");
                    }
                    zipPath = excelFiles[0];
                }
            }
            int sameDeptType = ConvertHelper.ToInt32(Request["sameDeptType"]);//1：全称，2：部门编号
            int sameDeptOp = ConvertHelper.ToInt32(Request["sameDeptOp"]);//1：覆盖，2：忽略
            // Matching always runs against the ESSystem department list, even when the rows came
            // from an application's database.
            DataTable dt = Util.ExcelToDataTable(zipPath, null);
            deptRepo.Connect(this.thisConn.m_stateForEsCore3, "ESSystem");
            ESDepts allDepts = deptRepo.GetList();

            List<ESDept> excelDataJson = new List<ESDept>();
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                DataRow dr = dt.Rows[i];

                // Column 3 holds the hyphen-joined full name, and the department's own name is its
                // last part: "HQ-Sales-East" gives Name "East". Column 0 is the department number.
                string[] split = dr[3].ToString().Split('-');
                ESDept tmpDept = null;
                // OrdNum 3 marks an unmatched row. A matched row takes sameDeptOp (1 overwrite, 2
                // ignore) instead. ImportDept later switches on this value per row.
                var importDept = new ESDept()
                {
                    Id = 0,
                    No = dr[0].ToString(),
                    Name = split[split.Length - 1],
                    FullName = dr[3].ToString(),
                    OrdNum = 3,
                };
                // A sameDeptType other than 1 or 2 matches nothing, so every row keeps Id 0 and
                // OrdNum 3. Only departments with LinkId 0 are matched.
                switch (sameDeptType)
                {
                    case 1:
                        // A blank key stops the whole upload at the first offending row, and none
                        // of the rows are returned.
                        if (String.IsNullOrWhiteSpace(importDept.FullName))
                        {
                            return Api(-1, "Name:" + importDept.FullName + ", fullname is null");
                        }
                        tmpDept = allDepts.FirstOrDefault(item => item.FullName == importDept.FullName && item.LinkId==0);
                        break;
                    case 2:
                        if (String.IsNullOrWhiteSpace(importDept.No))
                        {
                            return Api(-1, "Name:" + importDept.FullName + ", DeptNo is null");
                        }
                        tmpDept = allDepts.FirstOrDefault(item => item.No == importDept.No && item.LinkId == 0);
                        break;
                }

                if (tmpDept != null)
                {
                    importDept.Id = tmpDept.Id;
                    importDept.OrdNum = sameDeptOp;
                }
                excelDataJson.Add(importDept);
            }

            return Api(new
            {
                excelDataJson = excelDataJson
            });
        }

        /// <summary>
        /// Takes back the rows that the client confirmed, keeps only the first row for each full
        /// name, and imports them into ESSystem (global 1). The root there is "_groot". ImportDept
        /// fills ExcelDeptNo and NewDeptNo on each list entry, but only an empty success result is
        /// returned.
        /// </summary>
        public ApiResult ImportDepts()
        {
            bool createDeptNoExist = ConvertHelper.ToBoolean(Request["createDeptNoExist"]);
            int sameDeptType = ConvertHelper.ToInt32(Request["sameDeptType"]);//1：全称，2：部门编号
            int sameDeptOp = ConvertHelper.ToInt32(Request["sameDeptOp"]);//1：覆盖，2：忽略            
            List<ESDept> deptList = ConvertHelper.ToJsonObj<List<ESDept>>(Request["excelDataJson"]);
            List<ImportExeclESDept> finalList = new List<ImportExeclESDept>();
            foreach (var dept in deptList)
            {
                // If two rows share "HQ-Sales", only the first one is kept, with its number and
                // OrdNum.
                if (finalList.FirstOrDefault(item => item.FullName == dept.FullName) == null)
                {
                    // SuperNo and SuperFullName are filled with the row's own values. ImportDept
                    // rebuilds the parent from the full name, and for root rows it replaces
                    // SuperFullName with the root's.
                    finalList.Add(new ImportExeclESDept
                    {
                        No = dept.No,
                        FullName = dept.FullName,
                        SuperNo = dept.No,
                        SuperFullName = dept.FullName,
                        OrdNum = dept.OrdNum
                    });
                }
            }
            // The trailing 1 selects ESSystem and the "_groot" root inside ImportDept.
            ImportDept(createDeptNoExist, sameDeptType, sameDeptOp, ref finalList, 1);
            return Api();
        }

        /// <summary>
        /// 上传EXCEL
        /// </summary>
        /// <param name="file"></param>
        /// <returns> 操作结果 </returns>
        public ApiResult UploadUsersXls(HttpPostedFileBase file)
        {
            // global non-zero matches against users of all applications through ESSystem.
            // Otherwise matching uses the current connection's user list.
            int importType = ConvertHelper.ToInt32(Request["importType"]);
            int global = ConvertHelper.ToInt32(Request["global"]);
            int appId = ConvertHelper.ToInt32(Request["appId"]);


            string zipPath = this.st.loginInfo.workDir + Path.DirectorySeparatorChar + "Users.xlsx";
            string dir = "";
            ESUserRepo userRepo = new ESUserRepo();
            // With importType 2, the application's user list is filtered to autoReg users, written
            // to Users.xlsx, and then read back like an upload.
            if (importType == 2)
            {
                if (appId == 0)
                {
                    return Api(-1, this.mRm.GetString("R84000"));
                }
                ESApplicationRepo appRepo = new ESApplicationRepo();
                appRepo.Connect(this.thisConn.m_stateForEsCore3);
                cESApplication app = appRepo.GetOne(appId);

                userRepo.Connect(this.thisConn.m_stateForEsCore3, app.Db);
                var users = userRepo.GetList("", 0, -1, "", false, "", false, 0, false, true);
                List<ESUser> list = users.Where(e=> e.UType == CESEnum_UserType.autoReg).ToList();
                if (list == null)
                {
                    return Api(-1, userRepo.ErrNumber + ":" + userRepo.ErrDescription);
                }
                string fileDir = "";
                ExcelHelper.WriteExcel(this.ESUserToDataTable(list, ref fileDir), zipPath, null);
            }
            else
            {
                if (file == null)
                {
                    return Api(-1, this.mRm.GetString("R84001"));
                }
                if (Util.IsForbiddonUploadFile(file.FileName))
                {
                    return Api(-1, "forbidden 403", null, 403);
                }
                if (file.FileName.ToLower().EndsWith(".zip"))
                {
                    zipPath = this.st.loginInfo.workDir + Path.DirectorySeparatorChar + "Users.zip";
                }

                file.SaveAs(zipPath);
                if (file.FileName.ToLower().EndsWith(".zip"))
                {
                    // dir stays empty unless a zip was unpacked. It is returned as fileDir so that
                    // files shipped inside the archive can be found later.
                    dir = zipPath.Replace(".zip", "");
                    if (Directory.Exists(dir))
                    {
                        Directory.Delete(dir, true);
                    }
                    ExtractZipInto(zipPath, dir);
                    string[] excelFiles = Directory.GetFiles(dir, "*.xls*");
                    if (excelFiles.Length == 0)
                    {
                        return Api(-1, "not found users excel file");
                    }
                    zipPath = excelFiles[0];
                }
            }
            int sameUserType = ConvertHelper.ToInt32(Request["sameUserType"]);//1 phone,2 email,3 phone or email ,4 login,5 dispName
            int sameUserOp = ConvertHelper.ToInt32(Request["sameUserOp"]);//1：覆盖，2：忽略
            // Columns 0 to 12 are read by fixed position and must exist in the sheet. The UType
            // flag compares column 10 with the resource string R84201.
            DataTable dt = Util.ExcelToDataTable(zipPath, null);
            userRepo.Connect(this.thisConn.m_stateForEsCore3, global != 0 ? "ESSystem" : "");
            List<ESUser> allUsers;
            if (global != 0)
            {
                allUsers = userRepo.GetAllUsersInApps();
            }
            else
            {
                allUsers = userRepo.GetList("", 0, -1, "", false, "", false, 0, false, true);
            }

            List<ESUser> excelDataJson = new List<ESUser>();
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                DataRow dr = dt.Rows[i];

                ESUser tmpDept = null;
                var importUser = new ESUser()
                {
                    Id = 0,
                    Name = dr[0].ToString(),  //*用户名 *用于登录
                    DispName = dr[1].ToString(),     //姓名   *用于显示
                    Login = dr[2].ToString(),
                    DeptName = dr[3].ToString(),
                    DeptNo = dr[4].ToString(),
                    Pwd = dr[5].ToString(),
                    MobilePhone = dr[6].ToString(),    //用于登录
                    Email = dr[7].ToString(),          //用于登录
                    WxAccount = dr[8].ToString(),
                    RoleNames = dr[9].ToString(),   //用于设置角色
                    LdDn = dr[10].ToString(),
                    UType = this.mRm.GetString("R84201") == dr[10].ToString() ? CESEnum_UserType.General : CESEnum_UserType.autoReg, //业务用户
                    DeptFullName = dr[12].ToString(),
                    OrdNum = 3,
                };
                // Columns 13 to 22 are optional. A sheet with fewer columns throws at the first
                // missing index and the exception is swallowed, so the fields before that index
                // are kept and the rest keep their defaults. For example, with 16 columns, the
                // fields up to ExitOnNewLogin are set and those from PwdNoChange on are not.
                try
                {
                    importUser.IpList = dr[13].ToString();
                    importUser.SynLogin = this.mRm.GetString("R84201") != dr[14].ToString();
                    // ExitOnNewLogin is true only when both column 14 and column 15 equal R84201.
                    // SynLogin is true whenever column 14 does not.
                    importUser.ExitOnNewLogin = this.mRm.GetString("R84201") == dr[14].ToString() && this.mRm.GetString("R84201") == dr[15].ToString();
                    importUser.PwdNoChange = this.mRm.GetString("R84201") == dr[16].ToString();
                    importUser.NoAgent = this.mRm.GetString("R84201") == dr[17].ToString();
                    importUser.SmsVerify = this.mRm.GetString("R84201") == dr[18].ToString();
                    importUser.WxUserId = dr[19].ToString();
                    importUser.DingUserId = dr[20].ToString();
                    importUser.FsUserId = dr[21].ToString();
                    importUser.EmailVerify = this.mRm.GetString("R84201") == dr[22].ToString();
                }
                catch { }
                // Only cases 1 to 3 skip a blank key. Login and display-name matching run even
                // when the cell is empty. Any other sameUserType matches nothing.
                switch (sameUserType)
                {
                    case 1: //phone 
                        if (!String.IsNullOrWhiteSpace(importUser.MobilePhone))
                        {
                            tmpDept = allUsers.FirstOrDefault(item => item.MobilePhone == importUser.MobilePhone);
                        }
                        break;
                    case 2: //email
                        if (!String.IsNullOrWhiteSpace(importUser.Email))
                        {
                            tmpDept = allUsers.FirstOrDefault(item => item.Email == importUser.Email);
                        }
                        break;
                    case 3: //phone or email 
                        if (!String.IsNullOrWhiteSpace(importUser.MobilePhone) || !String.IsNullOrWhiteSpace(importUser.Email))
                        {
                            // A row matches an existing user if either the phone or the e-mail is
                            // equal. The first such user in allUsers wins.
                            tmpDept = allUsers.FirstOrDefault(item => (item.MobilePhone == importUser.MobilePhone || item.Email == importUser.Email));
                        }
                        break;
                    case 4: //login
                        tmpDept = allUsers.FirstOrDefault(item => item.Login == importUser.Login);
                        break;
                    case 5: //displyname
                        tmpDept = allUsers.FirstOrDefault(item => item.DispName == importUser.DispName);
                        break;
                }
                // As with departments, a matched row carries the existing Id and uses OrdNum for
                // the chosen action (1 overwrite, 2 ignore). Unmatched rows keep Id 0 and OrdNum
                // 3.
                if (tmpDept != null)
                {
                    importUser.Id = tmpDept.Id;
                    importUser.OrdNum = sameUserOp;
                }
                // AccState is set to the row's position in the sheet, starting at 0, so each
                // returned user can be traced back to its row.
                importUser.AccState = i;
                excelDataJson.Add(importUser);
            }

            return Api(new {
                excelDataJson = excelDataJson,
                fileDir = dir
            });
        }

        /// <summary>
        /// Unpacks every file and folder entry of the archive under targetDir, creating the folders
        /// as needed. An existing file with the same path is replaced by File.Create.
        /// </summary>
        private static void ExtractZipInto(string zipPath, string targetDir)
        {
            // The trailing separator makes the prefix check below exact. "C:\w\Users2\a.xls" does
            // not start with "C:\w\Users\", even though it starts with "C:\w\Users".
            string baseDir = Path.GetFullPath(targetDir).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            Directory.CreateDirectory(baseDir);
            using (ZipFile zf = new ZipFile(zipPath))
            {
                foreach (ZipEntry entry in zf)
                {
                    // Entry names are resolved to full paths, so a name such as "..\x.xls"
                    // resolves outside baseDir and is skipped rather than written there.
                    string fullPath = Path.GetFullPath(Path.Combine(baseDir, entry.Name));
                    if (!fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }
                    if (entry.IsDirectory)
                    {
                        Directory.CreateDirectory(fullPath);
                        continue;
                    }
                    // Entries that are neither folders nor regular files are not extracted.
                    if (!entry.IsFile)
                    {
                        continue;
                    }
                    Directory.CreateDirectory(Path.GetDirectoryName(fullPath));
                    using (Stream input = zf.GetInputStream(entry))
                    using (FileStream output = System.IO.File.Create(fullPath))
                    {
                        input.CopyTo(output);
                    }
                }
            }
        }

        /// <summary>
        /// 滤选重复部门以及部门的检查
        /// </summary>
        /// <param name="createDeptNoExist">是否创建不存在的部门</param>
        /// <param name="sameDeptType">当部门重复时 1：全称，2：部门编号</param>
        /// <param name="sameDeptOp">当部门重复时 1：覆盖，2：忽略，3：复制</param>
        /// <param name="list">部门列表</param>
        private void ImportDept(bool createDeptNoExist, int sameDeptType, int sameDeptOp, ref List<ImportExeclESDept> list,int global = 0)
        {
            // Holds the full names (sameDeptType 1) or numbers (2) that this call has already
            // saved. Later rows with the same key are skipped, so a department is created or
            // changed at most once per import.
            List<string> tempRepDeptList = new List<string>();
            string tempMsg = "";
            //新建一个部门再saveNew的时候如果全称一样会导致没保存也会加到数据集合，会导致后续操作找不到应用的对象
            ESDeptRepo deptRepo = new ESDeptRepo();
            deptRepo.Connect(this.thisConn.m_stateForEsCore3, global == 1 ? "ESSystem" : "");
            foreach (ImportExeclESDept ess in list)
            {
                var deptNo = ess.No;
                var deptFulllName = ess.FullName;
                // The department list is reloaded for every row, so parents and departments saved
                // for earlier rows are visible when later rows are matched.
                List<ESDept> oAllDept = GetDeptList("", ref tempMsg, global);
                //相同全称或部门编号跳过
                ESDept tDept = null;
                // A sameDeptType other than 1 or 2 leaves tDept null, so every row goes to the
                // create-or-skip branch below.
                switch (sameDeptType)
                {
                    case 1:
                        if (tempRepDeptList.Contains(deptFulllName))
                        {
                            continue;
                        }
                        tDept = oAllDept.FirstOrDefault(item => item.FullName == deptFulllName);                        
                        break;
                    case 2:
                        if (tempRepDeptList.Contains(deptNo))
                        {
                            continue;
                        }
                        tDept = oAllDept.FirstOrDefault(item => item.No == deptNo);
                        break;
                }
                // In a non-global import, a department linked to another one (LinkId > 0) is left
                // untouched, and its row gets no NewDeptNo.
                if (global == 0 && tDept != null && tDept.LinkId > 0)
                {
                    continue;
                }

                string[] split = deptFulllName.Split('-');
                ESDept locDept;
                // The top of every new chain is "_root", or "_groot" when global is 1. Rows with
                // these numbers are mapped straight to the root.
                if (global != 1)
                {
                    locDept = oAllDept.FirstOrDefault(item => item.No == "_root");
                }
                else
                {
                    locDept = oAllDept.FirstOrDefault(item => item.No == "_groot");
                }
                var parentDeptId = locDept.Id;
                ess.ExcelDeptNo = deptNo;
                if (ess.No == "_root" || ess.No == "_groot")
                {
                    ess.SuperFullName = locDept.FullName;
                    ess.NewDeptNo = locDept.No;
                }
                else if (tDept != null)
                {
                    // OrdNum is the per-row action from the upload step. 1 and 3 rebuild the
                    // parent chain and then save, while any other value (2, ignore) only records
                    // the existing number.
                    switch (ess.OrdNum)
                    {
                        case 1: //覆盖
                        case 3: //复制
                            var parentDeptFullName = "";
                            #region 创建部门上下级关系
                            string perDept = "";
                            // Walks every part of the full name except the last. For
                            // "HQ-Sales-East", it looks up "HQ-" and then "HQ-Sales-", saves a new
                            // department numbered "c" plus a five-character random code for each
                            // level not found, and uses each level's Id as the parent of the next.
                            for (int j = 0; j < split.Length - 1; j++)
                            {
                                perDept = split[j];
                                parentDeptFullName += (perDept + "-");
                                var randHeihei = RandomHelper.RandCode(5);
                                var temp = oAllDept.FirstOrDefault(item => item.FullName == parentDeptFullName);
                                if (temp == null)
                                {
                                    temp = new ESDept
                                    {
                                        Id = 0,
                                        No = "c" + randHeihei,
                                        Name = perDept,
                                        SuperId = parentDeptId
                                    };
                                    deptRepo.Save(temp);
                                }
                                parentDeptId = temp.Id;
                            }
                            #endregion
                            //覆盖
                            if (ess.OrdNum == 1)
                            {
                                // Overwrite keeps the department's Id and number, moves it under
                                // the rebuilt parent and renames it to the last part of the full
                                // name. A parent Id of 0 keeps the old parent.
                                tDept.SuperId = parentDeptId == 0 ? tDept.SuperId : parentDeptId;
                                tDept.Name = split[split.Length - 1];
                            }
                            else
                            {
                                // Copy saves a new record by clearing the Id and appending
                                // separate random suffixes to both the number and the name, so the
                                // copy does not repeat the original's keys.
                                tDept.Id = 0;
                                tDept.SuperId = parentDeptId == 0 ? tDept.SuperId : parentDeptId;
                                tDept.No = tDept.No + "_" + RandomHelper.RandCode(5);
                                tDept.Name = split[split.Length - 1] + "_" + RandomHelper.RandCode(5);
                            }
                            deptRepo.Save(tDept);
                            ess.NewDeptNo = tDept.No;
                            // Only overwritten or copied departments are recorded here. Rows that
                            // hit the default case may be processed again by a later row with the
                            // same key.
                            if (sameDeptType == 1)
                            {
                                tempRepDeptList.Add(deptFulllName);
                            }
                            else if (sameDeptType == 2)
                            {
                                tempRepDeptList.Add(deptNo);
                            }
                            break;
                        default:
                            ess.NewDeptNo = tDept.No;
                            break;
                    }
                }
                else
                {
                    // An unmatched row creates its missing parent levels and the department itself
                    // only when createDeptNoExist is set.
                    if (createDeptNoExist)
                    {
                        var parentDeptFullName = "";
                        #region 创建部门上下级关系
                        string perDept = "";
                        for (int j = 0; j < split.Length - 1; j++)
                        {
                            perDept = split[j];
                            parentDeptFullName += (perDept + "-");
                            var temp = oAllDept.FirstOrDefault(item => item.FullName == parentDeptFullName);
                            if (temp == null)
                            {
                                // When a level is missing, its parent is reset to the root, so a
                                // new level hangs under the root rather than under the level found
                                // just before it.
                                parentDeptId = locDept.Id;
                                temp = new ESDept
                                {
                                    Id = 0,
                                    No = "c" + RandomHelper.RandCode(5),
                                    Name = perDept,
                                    SuperId = parentDeptId
                                };
                                deptRepo.Save(temp);
                            }
                            parentDeptId = temp.Id;
                        }

                        #endregion
                        // The new department is numbered "c" plus a five-character random code.
                        // The number from the sheet is kept only in ExcelDeptNo.
                        tDept = new ESDept
                        {
                            Id = 0,
                            No = "c" + RandomHelper.RandCode(5),
                            Name = split[split.Length - 1],
                            SuperId = parentDeptId,
                        };
                        deptRepo.Save(tDept);
                        ess.NewDeptNo = tDept.No;
                        //相同的全称之后跳过
                        tempRepDeptList.Add(deptFulllName);
                    }
                    else
                    {
                        // Without creation, the row still gets a random NewDeptNo, but nothing is
                        // saved under that number.
                        ess.NewDeptNo = "c" + RandomHelper.RandCode(5);
                    }
                }
            }
        }
        #endregion        
    }
}
