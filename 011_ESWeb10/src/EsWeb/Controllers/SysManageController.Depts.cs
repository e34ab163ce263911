/*
 * Serves the admin API for departments and roles. It reads a department with its
 * extension-property settings, values and dropdown lists, saves and deletes departments, reorders
 * or re-parents them among siblings, and imports them from an uploaded Excel or zip file. Import
 * takes two calls. UploadImportDepts saves and parses the file, renames its columns to property
 * keys and returns the table plus the extraction folder. The client then posts the rows and that
 * folder to ImportAppDepts, which creates or overwrites departments. Each action opens its own
 * repositories, and the global flag changes which store or GetOne mode is used.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using ESBasic;
using ESCore;
using System.IO;
using CLDBCommon;
using EsWeb.Models;
using ICSharpCode.SharpZipLib.Zip;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    /// <summary>
    /// 管理后台api接口控制器
    /// </summary>
    public partial class SysManageController : BaseApiController
    {
        #region 组织机构相关接口

        /// <summary>
        /// 获取部门
        /// </summary>
        /// <returns>返回部门信息，和部门属性扩展项，属性扩展项选择的值，也就是部门的属性扩展</returns>
        [Auth(Roles = AuthAttribute.Role_Admin_DeptAdmin)]
        public ApiResult GetDept(int global = 0, int Id = 0)
        {
            //根据部门 ID，获取部门及其属性扩展项的值
            int id = Id;
            //前端执行GetDept()不传参数时，id传0，进入新建部门页面
            ESDept dept = new ESDept();
            // An id of 0 keeps the blank ESDept, which is then used for the property values below.
            if (id != 0)
            {
                ESDeptRepo deptRepo = new ESDeptRepo();
                deptRepo.ConnectToAuth();
                // GetOne's second argument is false for global requests and true otherwise.
                dept = deptRepo.GetOne(id, global==1 ? false : true);
                if (dept == null) return Api(ApiResultType.Error, deptRepo.ErrNumber + ":" + deptRepo.ErrDescription);
            }
            // Global requests get only the department record; settings, dropdowns and values are
            // built only on the non-global path.
            if (global == 1)
            {
                return Api(dept);
            }
            
            //批量获取部门属性扩展项的名称和基础类型，包括图片基础类型

            cESM stdMng = new cESM();
            // stdMng is used only below, to turn stored picture file names into local paths.
            stdMng.Connect(st);


            ESAddPropSettingRepo settingRepo = new ESAddPropSettingRepo();
            settingRepo.ConnectToAuth();
            int totalCount = 0;
            // totalCount is filled by ref but not used afterwards.
            var allLst = settingRepo.GetAll(ref totalCount, false);
            if (allLst == null)
            {
                this.EchoError(settingRepo);
            }
            // Only settings whose DataSource is the department or Xq object type are kept;
            // settings for other object types are ignored.
            var lst = (from it in allLst where it.DataSource == BOBase_GOB.ObjType_Dept || it.DataSource== BOBase_GOB.ObjType_Xq select it).ToList();

            //批量获取集合类部门属性的集合元数据类型，比如，File类型
            Dictionary<int, CESEnum_StdType> dic = new Dictionary<int, CESEnum_StdType>();



            // String-typed settings carry their fill standard id in FillStdIds, parsed as an int;
            // the query is deferred and runs again on each Distinct call.
            var idLst = from it in lst where it.BaseType == CESEnum_BaseType.esBaseTypeString select it.FillStdIds.ToInt();
            Dictionary<int, object> obj = new Dictionary<int, object>();
            // When there are no string settings, dic and obj stay empty and every setting falls
            // back to stdDropdown below.
            if (idLst.Distinct().Count() > 0)//为了避免出现 "xx in ()"，不加这个条件
            {
                ESFillStdRepo fillRepo = new ESFillStdRepo();
                fillRepo.ConnectToAuth();
                // Ids are joined as a comma list, e.g. ids 3, 7, 3 become "3,7" after Distinct.
                var fillLst = fillRepo.GetAll(new CESType_FilterDropdown() { Id = string.Join(",", idLst.Distinct().ToArray()) });
                foreach (var item in fillLst)
                {
                    // Maps each fill standard id to its StdType, which sets the FillStdType of
                    // each setting row below.
                    dic.Add(item.Id, item.StdType);
                }

                //获取下接拉框的列表
                ESFillStds std = fillLst as ESFillStds;
                // Only string-based fill standards get their dropdown items, read through
                // CacheHelper and keyed by fill standard id.
                foreach (var item in std.Where(it => it.BaseType == CESEnum_BaseType.esBaseTypeString))
                {
                    obj.Add(item.Id, CacheHelper.GetStdDdl(st, item.Id));
                }

            }


            // Builds one row per setting for the client. DefaultValue is always empty, and
            // FillStdType falls back to stdDropdown when the parsed FillStdIds has no entry in
            // dic, e.g. a numeric setting.
            var lstWithValue = (from it in lst select new { Key = it.RealName_1, DisplayName = it.Name, BaseType = it.BaseType, FillStdId = it.FillStdIds, DefaultValue = "", FillStdType = dic.ContainsKey(it.FillStdIds.ToInt())?dic[it.FillStdIds.ToInt()]:CESEnum_StdType.stdDropdown }).ToList();
            // Keys compare ignoring case, so two stored keys that differ only by case would
            // collide on Add below.
            var dicPropSettingValue = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            foreach (var p in dept.AddProp.List.Keys)
            {
                // A stored value whose key matches no setting RealName_1 is left out of Kv.
                var item = lstWithValue.FirstOrDefault(it => it.Key.Equals(p));
                if (item != null)
                {
                    string value = dept.AddProp.List[p] == null ? "" : dept.AddProp.List[p].ToString();
                    // Picture values are stored as file names; picToLocal resolves a local file,
                    // and a non-empty result is rewritten by DynamicImgPath into the path returned
                    // to the client.
                    if (item.BaseType == CESEnum_BaseType.esBaseTypePic && !string.IsNullOrEmpty(value))
                    {
                        //部门属性属性设置的值都是存储文件名，不存放Files目录下，在web端存储rzt目录下，因此此处不用处理。
                        // 修正为动态路径(如果要支持多 worker)
                        value = stdMng.picToLocal(value, 1);
                        if (!string.IsNullOrEmpty(value))
                        {
                            value = Util.DynamicImgPath(value);
                        }
                    }
                    dicPropSettingValue.Add(p.ToString(), value);
                }
            }

 

            // The response carries the department, the setting rows, the dropdown items keyed by
            // fill standard id, and the key-to-value map.
            return Api(new
            {
                DeptInfo = dept,   //部门信息
                PropSetting = lstWithValue, //属性设置
                PropDdl = obj,
                Kv = dicPropSettingValue
            });
        }


        /// <summary>
        /// 创建或修改部门
        /// </summary>
        /// <param name="props">部门属性字典</param>
        /// <returns></returns>
        public ApiResult SaveDept(int global = 0, int id = 0, Dictionary<string, string> props = null)
        {

            ESDept dept = new ESDept();
            ESDeptRepo repo = new ESDeptRepo();
            // Connects with the session state, so the database is whichever the session points at;
            // the essystem check after saving depends on this.
            repo.Connect(thisConn.m_stateForEsCore3);
            if (id != 0)
            {
                // For id 0 the blank department is saved as new; the GetOne flag follows the same
                // global rule as GetDept.
                dept = repo.GetOne(id, global == 1 ? false : true);
            }
            // The old parent, name and path are captured before any change so SyncGlobalDept can
            // compare; a null or blank path becomes "".
            int oldSuperId = dept.SuperId;
            string oldName = dept.Name;
            string oldPath = !string.IsNullOrWhiteSpace(dept.Path) ? dept.Path : "";

            // Name, No and the two flags come from the raw request form, not from props.
            dept.Name = Request["Name"];
            dept.No = Request["No"];
            dept.IsOuter = Request["IsOuter"].ToBoolean();
            dept.IsOrg = Request["IsOrg"].ToBoolean();
            int superId = Request["SuperId"].ToInt();
            // A SuperId of 0 in the request leaves the current parent unchanged.
            if (dept.SuperId != superId && superId != 0)
            {//修改部门上级；新建部门时dept无SuperId
                ESDept objDept = repo.GetOne(superId, false);
                // Paths are dot-delimited id lists. If department 5's chosen parent has a path
                // containing ".5.", that parent lies under department 5, and the move would create
                // a cycle.
                if (objDept != null && objDept.Path.Contains("." + dept.Id + "."))
                {//所有被修改部门的下级部门或子下级部门之上级部门不能是被修改部门
                    return Api(ApiResultType.Error, mRm.GetString("R84014"));//"上级部门错误"
                }
                dept.SuperId = superId;
            }

            // lst stays null when global is not 0 and is passed to Save as null.
            ESAddPropSettings lst = null;
            //当在部门的web请求下编辑“全局”部门的附加属性时，不改动
            if (global == 0)
            {
                // 获取部门全域的属性扩展项
                ESAddPropSettingRepo settingRepo = new ESAddPropSettingRepo();
                settingRepo.ConnectToAuth();
                int totalCount = 0;
                

                //获取全域属性扩展项列表
                lst = settingRepo.GetAll(ref totalCount, false);

                //检查部门附加属性是否满足属性扩展项设置的要求
                foreach (var k in props.Keys)
                {
                    // Client keys are matched to setting RealName_1 ignoring case; keys with no
                    // setting are skipped and never stored.
                    var oneSetting = lst.FirstOrDefault(it => it.RealName_1.Equals(k, StringComparison.InvariantCultureIgnoreCase));
                    if (oneSetting == null) continue;// 客户端可能会传入值为 null 的属性列表

                    var onePropValue = props[k];

                    // Numeric settings accept an empty value; a non-empty one must pass IsNumeric,
                    // e.g. "12" passes while "12a" reports R82797 with the setting name.
                    if (oneSetting.BaseType == CESEnum_BaseType.esBaseTypeNum && !string.IsNullOrEmpty(onePropValue) && !Pubfunc.IsNumeric(onePropValue))
                    {
                        //注意，这里的逻辑在保存附加项设置的时候，是没检查过的，因为Int类型不存在“必填”要求,比如吧int类型设置为必填，则此处的检查失效。
                        this.EchoError(-1, Util.FmtRes(mRm.GetString("R82797"), oneSetting.Name));

                    }

                    //属性扩展项为图片类型时
                    if (oneSetting.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        //保存到Files后的名称，去掉dynamic_前缀，只存储文件名称，作为一个属性扩展项的值
                        onePropValue = string.IsNullOrEmpty(onePropValue) ? "" : Util.DeDynamicImgPath(onePropValue);
                    }

                    // The indexer adds or replaces, so only keys sent by the client change, and
                    // other stored values remain.
                    dept.AddProp.List[k] = onePropValue;

                }
            }

  

            // CheckUnique writes its message into hint, and that message is returned to the client
            // when No or Name collides.
            string hint = "";
            //部门No和部门名称需要唯一
            if (!repo.CheckUnique(dept, ref hint))
            {
                return Api(ApiResultType.Error, hint);
            }

            // Save receives the settings list, which is null for global saves.
            if (!repo.Save(dept,null,lst))
            {
                return Api(ApiResultType.Error, repo.ErrNumber + ":"+ repo.ErrDescription);
            }

            // After a save to essystem, SyncGlobalDept gets the captured old parent, name and
            // path, with id == 0 marking a new department.
            if (thisConn.m_stateForEsCore3.db.ToLower() == "essystem")//实际是指 global=1
            {
                repo.SyncGlobalDept(dept, oldSuperId, oldName, oldPath, id == 0);
            }

            // Returns dept.Id as it stands after Save.
            return Api(new { Id = dept.Id });
        }


        /// <summary>
        /// 删除部门
        /// </summary>
        /// <returns></returns>
        public ApiResult DelDept()
        {
            // The department to delete is identified by No, not by Id.
            string no = Request["deptNo"];//必传参数
            int global = Request["global"].ToInt();
            ESDeptRepo deptRepo = new ESDeptRepo();
            if (global == 1)
                deptRepo.ConnectToGlobalAuth();
            else
                deptRepo.ConnectToAuth();
            // The global path checks for children and users itself, deletes, then syncs; the
            // normal path relies on Delete alone.
            if (global == 1)
            {
                ESDept oESDept = null;
                ESDepts oESDepts = deptRepo.GetList();

                // If no global department has this No, nothing is deleted and the call still
                // returns success.
                oESDept = oESDepts.FirstOrDefault(it => it.No == no);

                if (oESDept != null)
                {
                    //删除时判断是否有下级部门
                    if (oESDepts.FirstOrDefault(it => it.SuperId == oESDept.Id) != null)
                    {
                        return Api(ApiResultType.Error, mRm.GetString("R84049"));//"该部门中存在下级部门不允许删除！"
                    }


                    //删除部门之前检查属于该部门的用户，如果存在则返回提示错误。
                    ESUserRepo userRepo = new ESUserRepo();
                    // On this branch global is 1, so the conditional picks ESSystem.
                    userRepo.ConnectToAuth(global!=0?"ESSystem":"");
                    // The last argument is the department id as a string; any user found blocks
                    // the delete.
                    ESUsers users = userRepo.GetList("", 0, -1, oESDept.Id + "");
                    if (users.Count > 0)
                    {
                        return Api(ApiResultType.Error, mRm.GetString("R84050"));//"该部门已经有用户，不允许删除。"
                    }   


                    if (!deptRepo.DeleteGlobalDept(no))
                    {
                        return Api(ApiResultType.Error, deptRepo.ErrDescription);
                    }
                    // Sync runs only after DeleteGlobalDept succeeds, and its result is not
                    // checked.
                    deptRepo.SyncGlobalDeptDel(oESDept);
                }
            }
            else {
                if (!deptRepo.Delete(no))
                {
                    return Api(ApiResultType.Error, deptRepo.ErrDescription);
                }
            }
            

            return Api(0, "");
        }

        /// <summary>
        /// 部门排序
        /// </summary>
        /// <returns></returns>
        public ApiResult MoveDept()
        {
            int deptId = Request["deptId"].ToInt();
            int global = Request["global"].ToInt();
            string moveOp=Request["moveOp"];
            string msg = string.Empty;
            // GetDeptList signals failure either by returning null or by setting msg.
            List<ESDept> depts = GetDeptList("", ref msg, global);
            if (depts == null || !string.IsNullOrWhiteSpace(msg))
            {
                return Api(ApiResultType.Error, msg);
            }
            ESDeptRepo deptRepo = new ESDeptRepo();
            if (global == 1)
                deptRepo.ConnectToGlobalAuth();
            else
                deptRepo.ConnectToAuth();
            //初始化当前位置
            ESDept dept = depts.FirstOrDefault(it => it.Id == deptId);

            //如果参数传递不为空
            if (dept != null)
            {
                //初始化顺序号
                var ordNum = dept.OrdNum;
                // Siblings share SuperId. They are sorted by OrdNum and renumbered 1..n below, so
                // stored gaps are normalised, e.g. 2, 5, 9 become 1, 2, 3.
                var oldList = depts.Where(it => it.SuperId == dept.SuperId).OrderBy(it => it.OrdNum).ToList();
                // dept comes from depts and oldList holds every entry with its SuperId, so the
                // loop always finds it and oldIndex never stays -1.
                int oldIndex = -1;//交换之前位置
                for (int index = 0; index < oldList.Count(); index = index + 1)
                {
                    oldList[index].OrdNum = index + 1;
                    if (oldList[index].Id == dept.Id)
                    {
                        oldIndex = index; //计算当前位置
                    }
                }

                // A moveOp other than the four cases changes nothing and still returns success.
                switch (moveOp)
                {
                    case "down"://向下移动
                        // ordNum is the stored value from before renumbering and oldIndex the
                        // position after it; either one marking the last place rejects the move.
                        if (ordNum == oldList.Count || oldIndex + 1 >= oldList.Count) //必须小于列表长度
                        {
                            return Api(ApiResultType.Error, mRm.GetString("R84005"));//"部门顺序错误"
                        }

                        // Swaps with the next sibling, e.g. positions 2 and 3 become 3 and 2;
                        // every sibling is then saved, which also stores the normalised numbers.
                        ESDept oESDept = oldList[oldIndex + 1]; //获取下一个
                        oESDept.OrdNum = oESDept.OrdNum - 1; //把手工位置-1
                        ESDept moveUp = oldList[oldIndex];
                        moveUp.OrdNum = moveUp.OrdNum + 1; //把下一个位置+1

                        foreach (var item in oldList)
                        {
                            // Save results are not checked, so the action reports success either
                            // way.
                            deptRepo.Save(item);
                        }

                        break;
                    case "up"://向上
                        // Rejected only when the stored OrdNum is 1 and the index is 0. A first
                        // sibling with another stored OrdNum skips the swap, but all siblings are
                        // still saved with normalised numbers.
                        if (ordNum == 1 && oldIndex == 0)//列表的第一个
                        {
                            return Api(ApiResultType.Error, mRm.GetString("R84006"));//"部门顺序错误"
                        }

                        if (oldIndex > 0)
                        {
                            ESDept oESDept1 = oldList[oldIndex - 1];//获取上一个
                            oESDept1.OrdNum = oESDept1.OrdNum + 1;//把上一个位置+1
                            ESDept moveDown = oldList[oldIndex];
                            moveDown.OrdNum = moveDown.OrdNum - 1;//向上移动后被指定的上一个位置-1
                        }

                        foreach (var item in oldList)
                        {
                            deptRepo.Save(item,null,null);
                        }

                        break;
                    // The department becomes a child of the sibling just above it; dept is the
                    // same object as its oldList entry, so its renumbered OrdNum is saved too.
                    case "right"://降级处理
                        //设置上级部分。
                        if (oldIndex == 0)
                        {
                            return Api(ApiResultType.Error, mRm.GetString("R84012"));//"本部门是同级列表中的最后一级部门，不能指定对应的上级部门。"
                        }

                        dept.SuperId = oldList[oldIndex - 1].Id;
                        deptRepo.Save(dept,null,null);
                        break;
                    case "left"://提升级别处理
                        // A root department (SuperId 0) has no parent level to rise from.
                        if (dept.SuperId == 0)
                        {
                            return Api(ApiResultType.Error, mRm.GetString("R84013"));//部门顺序错误
                        }
                        ESDept oESDept2 = depts.FirstOrDefault(it => it.Id == dept.SuperId);
                        if (oESDept2 != null)
                        {
                            // The grandparent becomes the new parent; if the parent is not in
                            // depts, SuperId is left unchanged and the department is saved as it
                            // is.
                            dept.SuperId = oESDept2.SuperId;
                        }
                        deptRepo.Save(dept,null,null);
                        break;
                    default:
                        break;
                }
            }

            return Api(0);
        }


        /// <summary>
        /// 上传部门Excel文件用于导入部门
        /// </summary>
        /// <returns></returns>
        public ApiResult UploadImportDepts(HttpPostedFileBase file)
        {
            if (file == null)
            {
                return Api(ApiResultType.Error, mRm.GetString("R84001"));//"请选择Excel文件！"
            }

            // Forbidden file names are refused with status 403 before anything is written.
            if (Util.IsForbiddonUploadFile(file.FileName))
                return Api(ApiResultType.Error, "forbidden 403", null, 403);

            // The upload is saved under a fixed name in the user's work directory, replacing any
            // earlier upload; the extension picks .xlsx or .zip, otherwise .xls.
            string path = st.loginInfo.workDir + Path.DirectorySeparatorChar + "AppDepts.xls";
            if (file.FileName.ToLower().EndsWith(".xlsx"))
                path = st.loginInfo.workDir + Path.DirectorySeparatorChar + "AppDepts.xlsx";
            else if (file.FileName.ToLower().EndsWith(".zip"))
                path = st.loginInfo.workDir + Path.DirectorySeparatorChar + "AppDepts.zip";

            file.SaveAs(path);

            string zipDir = "";

            if (file.FileName.ToLower().EndsWith(".zip"))
            {
                // The zip is extracted to a folder named after the archive without ".zip", e.g.
                // AppDepts in the work directory; an existing folder is removed first so no stale
                // files remain.
                zipDir = path.Replace(".zip", "");
                if (Directory.Exists(zipDir))
                    Directory.Delete(zipDir, true);

                FastZip zip = new FastZip();
                zip.ExtractZip(path, zipDir, "");

                // "*.xls*" matches both .xls and .xlsx; only the top level of the folder is
                // searched, and the first match is used.
                var dirFiles = Directory.GetFiles(zipDir, "*.xls*");
                if (dirFiles.Length == 0)
                    return Api(ApiResultType.Error, "not found depts excel file");

                path = dirFiles[0];
            }

            DataTable dt = Util.ExcelToDataTable(path, null, true);
            // At least the No, Name and SuperNo columns are required.
            if (dt.Columns.Count < 3)
                return Api(ApiResultType.Error, "depts excel file format error");


            //获取部门属性扩展项
            // 获取部门全域的属性扩展项
            ESAddPropSettingRepo settingRepo = new ESAddPropSettingRepo();
            settingRepo.ConnectToAuth();
            int totalCount = 0;


            //获取全域属性扩展项列表
            var settings = settingRepo.GetAll(ref totalCount, false);
            if (settings == null)
            {
                this.EchoError(settingRepo);
            }
            //属性扩展项显示名称
            var lstAddProp = (from it in settings where it.DataSource == BOBase_GOB.ObjType_Dept || it.DataSource == BOBase_GOB.ObjType_Xq select it).ToList();


            //属性扩展项基础类型扩 显示名称
            List<EsWeb.Models.AddPropModel> lstAddPropModel = new List<EsWeb.Models.AddPropModel>();

            //Excel 列名保存时属性名
            for (int i = 0; i < dt.Columns.Count; i++)
            {
                string colName = dt.Columns[i].ColumnName;
                string realName = colName;
                // The first three columns are renamed by position, whatever their headers say.
                // Later columns take the RealName_1 of the setting whose display Name equals the
                // header, or keep the header when none matches.
                if (i == 0)
                {
                    realName = "No";
                    dt.Columns[i].ColumnName = "No";
                }
                else if (i == 1)
                {
                    realName = "Name";
                    dt.Columns[i].ColumnName = "Name";
                }
                else if (i == 2)
                {
                    realName = "SuperNo";
                    dt.Columns[i].ColumnName = "SuperNo";
                }
                else
                {
                    ESAddPropSetting oneSetting = lstAddProp.Find(it => it.Name.Equals(colName));
                    if (oneSetting != null)
                    {
                        realName = oneSetting.RealName_1;
                    }
                    dt.Columns[i].ColumnName = realName;
                }
                // Pairs each original header with the key now used in the table.
                lstAddPropModel.Add(new AddPropModel()
                {
                    Name = colName,
                    RealName = realName
                });
            }

            ESDeptRepo deptRepo = new ESDeptRepo();
            deptRepo.ConnectToAuth();
            var deptLst = deptRepo.GetList();
            if (deptLst == null)
                return Api(ApiResultType.Error, deptRepo.ErrNumber + ":" + deptRepo.ErrDescription);

            // zipDir is returned so the import call can resolve picture file names; it is empty
            // for Excel uploads.
            return Api(new { table = dt, depts = deptLst, props = lstAddPropModel, extractZipPath = zipDir });
        }

        /// <summary>
        /// 解析部门Excel，生成对应json导入部门
        /// </summary>
        /// <returns></returns>
        public ApiResult ImportAppDepts()
        {
            bool importCoverOriginalDept = Request["importCoverOriginalDept"].ToBoolean();
            // Each posted row carries No, Name, SuperNo and property values keyed by the same
            // names as the renamed columns.
            List<EsWeb.Models.ImportDept> serverDepts = Newtonsoft.Json.JsonConvert.DeserializeObject<List<EsWeb.Models.ImportDept>>(Request["postJson"]);
            //extractZipPath传递是要读取的文件
            string extractZipPath = Request["extractZipPath"];

            //获取部门属性扩展项
            // 获取部门全域的属性扩展项
            ESAddPropSettingRepo settingRepo = new ESAddPropSettingRepo();
            settingRepo.ConnectToAuth();
            int totalCount = 0;


            //获取全域属性扩展项列表
            var settings = settingRepo.GetAll(ref totalCount, false);
            if (settings == null)
            {
                this.EchoError(settingRepo);
            }
            //属性扩展项显示名称
            var lstAddProp = (from it in settings where it.DataSource == BOBase_GOB.ObjType_Dept || it.DataSource == BOBase_GOB.ObjType_Xq select it).ToList();

            ESDeptRepo deptRepo = new ESDeptRepo();
            deptRepo.ConnectToAuth();
            // Departments are loaded once. Rows created during this loop are not added to depts,
            // so a later row whose SuperNo names an earlier row is resolved through GetOne.
            var depts = deptRepo.GetList();
            foreach (var item in serverDepts)
            {
                // With overwrite on, an existing department is reused and only its Name is
                // replaced. With it off, the first existing No stops the import, and rows saved
                // before it stay saved.
                ESDept oSelDept = depts.FirstOrDefault(it => it.No.Equals(item.No));
                ESDept oDept = new ESDept();
                oDept.Name = item.Name;
                oDept.No = item.No;
                if (oSelDept != null)
                {
                    if (importCoverOriginalDept)
                    {
                        oDept = oSelDept;
                        oDept.Name = item.Name;
                    }
                    else 
                    {
                        return Api(ApiResultType.Error, mRm.GetString("R84159")+" : ["+item.No+"] exist");//"部门已经存在。"
                    }
                }

                if (string.IsNullOrEmpty(item.SuperNo))
                {
                    // An empty SuperNo is defaulted to "_root", so the parent lookup below always
                    // runs.
                    item.SuperNo = "_root";
                }

                if (oDept.Id == 0)
                {
                    // Creator fields are set only for departments that are new to the store.
                    oDept.CreUid = thisConn.m_stateForEsCore3.loginInfo.userId;
                    oDept.CreUName = thisConn.m_stateForEsCore3.loginInfo.userName;
                }

                if (lstAddProp.Count > 0)
                {
                    foreach (var oneProp in lstAddProp)
                    {
                        string propName = oneProp.RealName_1;

                        //将Excel对应的列转成对应数据值
                        string propValue = Util.GetPropertyValue(item, propName).ToString();


                        //属性为图片属性时，只保留文件名称，并且从上传的临时目录获取对应路径。
                        if (oneProp.BaseType == CESEnum_BaseType.esBaseTypePic && !string.IsNullOrEmpty(propValue))
                        {
                            // A picture value is a file name joined to the extraction folder. It
                            // is kept only if that folder lies inside the work directory, the
                            // joined path lies inside the folder, and the file exists; otherwise
                            // "" is stored, e.g. for "..\x.png".
                            propValue = extractZipPath + Path.DirectorySeparatorChar + propValue;
                            if (!IsInsideFolder(st.loginInfo.workDir, extractZipPath)
                                || !IsInsideFolder(extractZipPath, propValue)
                                || !System.IO.File.Exists(propValue)) {
                                propValue = "";
                            }
                        }
                        oDept.AddProp.List[propName] = propValue;
                    }
                }


                //没有上级部门则上级部门为_root
                oDept.SuperNo = item.SuperNo;

                // The parent is looked up in the cached list first and then by No through GetOne;
                // if neither finds it, the import stops with R84271, and IsOuter is inherited from
                // the parent.
                if (!string.IsNullOrWhiteSpace(oDept.SuperNo))
                {
                    //存在上级部门先获取
                    ESDept oSuperDept = depts.FirstOrDefault(it => it.No.Equals(item.SuperNo));
                    if (oSuperDept != null)
                    {
                        oDept.SuperId = oSuperDept.Id;
                        oDept.IsOuter = oSuperDept.IsOuter;
                    }
                    else
                    {
                        //不存在则直接获取部门
                        ESDept oDeptSpec= deptRepo.GetOne(item.SuperNo);
                        if (oDeptSpec == null)
                        {
                            return Api(ApiResultType.Error, "[" + item.Name + "] " + mRm.GetString("R84271"));
                        }

                        oDept.SuperId = oDeptSpec.Id;
                        oDept.IsOuter = oDeptSpec.IsOuter;
                    }
                }

                // The full settings list is passed so Save can handle the extension values.
                if (!deptRepo.Save(oDept,null,settings))
                {
                    return Api(ApiResultType.Error, deptRepo.ErrNumber + ":" + deptRepo.ErrDescription);
                }

                // The saved Id is written back onto the posted row object.
                item.Id = oDept.Id;

                
            }

            return Api();
        }

        /// <summary>
        /// 判断路径是否位于指定目录之下
        /// </summary>
        private static bool IsInsideFolder(string baseDir, string path)
        {
            if (string.IsNullOrEmpty(baseDir) || string.IsNullOrEmpty(path))
                return false;
            try
            {
                // The base becomes a full path with exactly one trailing separator, so "C:\work"
                // does not match "C:\work2\x"; GetFullPath resolves ".." before the comparison,
                // which ignores case.
                string basePath = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
                return Path.GetFullPath(path).StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                // Paths that GetFullPath rejects count as outside the folder.
                return false;
            }
        }

        #endregion

        #region 角色相关接口

        /// <summary>
        /// 获取角色列表，根据部门，包括下级部门
        /// </summary>
        /// <returns></returns>
        [Auth(Roles = AuthAttribute.Role_Admin_DeptAdmin_AuthAdmin)]
        public ApiResult GetRoles(string deptId = "", int includeSubDept = 1)
        {
            ESUserRepo userRepo = new ESUserRepo();
            userRepo.ConnectToAuth();
            ESRoleRepo roleRepo = new ESRoleRepo();
            roleRepo.ConnectToAuth();
            // includeSubDept 1 asks for roles of sub-departments too; any other value passes
            // false.
            List<ESRole> tempAllRoles = roleRepo.GetList(true, deptId, includeSubDept == 1 ? true : false, true).ToList();
            if (tempAllRoles == null)
            {
                return Api(ApiResultType.Error, roleRepo.ErrNumber + ":" + roleRepo.ErrDescription);
            }

            ESRoleClassRepo classRepo = new ESRoleClassRepo();
            // Class and group repositories use the session state, while user and role repositories
            // use ConnectToAuth.
            classRepo.Connect(thisConn.m_stateForEsCore3);
            var allClasses = classRepo.GetList();

            ESRoleGroupRepo groupRepo = new ESRoleGroupRepo();
            groupRepo.Connect(thisConn.m_stateForEsCore3);
            var allgroups = groupRepo.GetList();

            // Returns the roles with all role classes and groups so the client can label them.
            return Api(new { Items = tempAllRoles, Classes = allClasses, Groups = allgroups });
        }

        #endregion
    }
}
