/*
 * Runs a multi-step wizard that copies people from the ES directory into Wx departments, and a
 * second wizard that pairs Wx users with directory users. Wizard progress lives in the ImportUser
 * object stored under the session key "ImportUser". The tree and user-list endpoints the views
 * call work on a separate "ImportUserTemp" session object. Preparation walks the selected ES
 * department subtree and records a target Wx department id for each selected login, merging or
 * creating departments on the way. TestImport then reads that map and creates one Wx user per
 * request.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.ComponentModel.DataAnnotations;
using ObmeNix.Models;
using ObmeNix.Filters;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ObmeNix.Controllers
{
    [Authorize]
    public class ImportUserController : _BaseController
    {
        public ImportUserController() : base(true) { }
        [HttpGet]
        public ActionResult Index()
        {
            // When the app already has Wx apps attached, the permit view is shown instead of the
            // import start page.
            CESTypeConnState oConnState = CurrentConnState();
            var corpWx = StateManager.WxAppsInApp(oConnState.loginInfo.appId);
            if (corpWx.Count > 0)
            {
                return View("~/Controllers/Weixin/WxPermitView.aspx");
            }
            return View();
        }

        /// <summary>
        /// Starting the wizard always replaces any earlier session state with a fresh ImportUser,
        /// so a restart begins at step 1 with nothing selected.
        /// </summary>
        public ActionResult ImportUser()
        {
            ViewBag.currentStep = 1;
            ImportUser impUser = new ImportUser(CurrentConnState());
            HttpContext.Session["ImportUser"] = impUser;
            return View("StepView", impUser);
        }
        [ClickButton("nextstep")]
        [HttpPost]
        public ActionResult NextStep(ImportUser x)
        {
            // Only CreateRoot is taken from the posted model; every other selection comes from the
            // session object, which must already exist.
            ImportUser impUser = (ImportUser)HttpContext.Session["ImportUser"];
            // int.Parse throws if the hidden currentstep field is missing or not numeric.
            int curstep = int.Parse(Request.Form["currentstep"]);
            switch (curstep)
            {
                case 1://已选好微信部门，下一步选择通讯录部门
                    // Step 1 only advances when the selected Wx department has a non-empty name;
                    // otherwise the same step is shown again.
                    if (string.IsNullOrEmpty(impUser.GetSelectedWXDept().name))
                    {
                        ViewBag.currentStep = 1;
                        return View("StepView", impUser);
                    }
                    else
                    {
                        ViewBag.currentStep = 2;
                        return View("StepView", impUser);
                    }
                case 2://已选好通讯录部门，下一步核准创建微信
                    // Step 2 stays put until an ES department with a non-empty Name has been
                    // picked.
                    if (string.IsNullOrEmpty(impUser.GetSelectedESDept().Name))
                    {
                        ViewBag.currentStep = 2;
                        return View("StepView", impUser);
                    }
                    else
                    {
                        ViewBag.currentStep = 3;
                        return View("StepView", impUser);
                    }
                case 3://下一步选择通讯录人员
                    // The CreateRoot choice made on step 3 is written back to the session so that
                    // Preparation can read it later.
                    impUser.CreateRoot = x.CreateRoot;
                    HttpContext.Session["ImportUser"] = impUser;
                    ViewBag.currentStep = 4;
                    return View("StepView",impUser);
                // Any other step number renders StepView with no model.
                default:
                    return View("StepView");
            }

        }
        [ClickButton("prevstep")]
        [HttpPost]
        public ActionResult PrevStep(ImportUser x)
        {
            ImportUser impUser = (ImportUser)HttpContext.Session["ImportUser"];
            int curstep = int.Parse(Request.Form["currentstep"]);
            switch (curstep)
            {
                case 2://上一步重选微信的部门
                    ViewBag.currentStep = 1;
                    return View("StepView", impUser);

                case 3://上一步重选人员
                    // Going back from step 3 also keeps the CreateRoot value, so it survives the
                    // return to step 2.
                    impUser.CreateRoot = x.CreateRoot;
                    HttpContext.Session["ImportUser"] = impUser;
                    ViewBag.currentStep = 2;
                    return View("StepView",impUser);
                default:
                    return View("StepView");
            }
        }

        /// <summary>
        /// Starts the pairing wizard with a fresh ImportUser, just as ImportUser does for the
        /// import wizard.
        /// </summary>
        public ActionResult AssWxUsers()
        {
            ViewBag.currentStep = 1;
            ImportUser impUser = new ImportUser(CurrentConnState());
            HttpContext.Session["ImportUser"] = impUser;
            return View("AssStepView", impUser);
        }
        /// <summary>
        ///选择通迅录部门
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        [ClickButton("nextAssStep")]
        [HttpPost]
        public ActionResult NextAssStep(ImportUser x)
        {
            ImportUser impUser = (ImportUser)HttpContext.Session["ImportUser"];
            int curstep = int.Parse(Request.Form["currentstep"]);
            switch (curstep)
            {
                case 1://已选好通讯录部门，下一步对比微信
                    // Advancing needs a selected Wx department name; after that, the view model
                    // changes from ImportUser to the list of AssUser built by AssESUsers.
                    if (string.IsNullOrEmpty(impUser.GetSelectedWXDept().name))
                    {
                        ViewBag.currentStep = 1;
                        return View("AssStepView", impUser);
                    }
                    else
                    {
                        List<AssUser> assUsers = new List<AssUser>();
                       assUsers= AssESUsers(impUser);//重新分配活动通讯录与通讯录的关系
                        ViewBag.currentStep = 2;
                        return View("AssStepView",assUsers);
                    }
            }
            // Every step except 1 falls through to the view with no model.
            return View("AssStepView");
        }
        public List<AssUser> AssESUsers(ImportUser oImpUser)
        {
            List<AssUser> assUsers = new List<AssUser>();
            CESTypeConnState oConnState = CurrentConnState();
            Models.ESUsers esUsers = new Models.ESUsers(oConnState);
            assUsers=esUsers.GetAssUsers(oImpUser, 0);//为通讯录部门分配通讯录里人员
            return assUsers;
        }




        /// <summary>
        /// Returns ret 0 with the tree in retdata on success. It returns ImportUser's own error
        /// number and description when that object reports an error, and -1 with the exception
        /// message when the call throws. The temp session object is created on first use, and this
        /// call or GetESDeptTree must run before GetWXUsers or GetESUsers.
        /// </summary>
        public JsonResult GetWXDeptTree()
        {
            int retcode = 0;
            string err = "";
            string wxDepts = "";
            try
            {
                if (HttpContext.Session["ImportUserTemp"] == null)
                {
                    HttpContext.Session["ImportUserTemp"] = new ImportUser(CurrentConnState());
                }
                ImportUser impUser = (ImportUser)HttpContext.Session["ImportUserTemp"];

                wxDepts = impUser.GetWXDeptTree();
                if (impUser.ErrInfo.ErrNumber != 0)
                {
                    retcode = impUser.ErrInfo.ErrNumber;
                    err = impUser.ErrInfo.ErrDescription;
                }
                HttpContext.Session["ImportUserTemp"] = impUser;
            }
            catch (Exception ex)
            {
                retcode = -1;
                err = ex.Message;
            }
            return Json(new { ret = retcode, desc = err, retdata = wxDepts }, JsonRequestBehavior.AllowGet);
        }

        /// <summary>
        /// Records the chosen Wx department on the temp session object, loads that department's
        /// users, and renders them as a partial view.
        /// </summary>
        public ActionResult GetWXUsers(int deptId = 1)
        {
            ImportUser impUser = (ImportUser)HttpContext.Session["ImportUserTemp"];

            impUser.SetSelectedWXDept(deptId);
            impUser.SelectedWXUsers.GetAll(deptId, true);

            HttpContext.Session["ImportUserTemp"] = impUser;
            return PartialView("GetWxUsers", impUser.SelectedWXUsers);
        }

        /// <summary>
        /// Unlike GetWXDeptTree, this does not check ErrInfo, so only thrown exceptions produce a
        /// non-zero ret.
        /// </summary>
        public JsonResult GetESDeptTree()
        {
            int retcode = 0;
            string err = "";
            string ESDepts = "";
            try
            {
                if (HttpContext.Session["ImportUserTemp"] == null)
                {
                    HttpContext.Session["ImportUserTemp"] = new ImportUser(CurrentConnState());
                }
                ImportUser impUser = (ImportUser)HttpContext.Session["ImportUserTemp"];

                ESDepts = impUser.GetESDeptTree();

                HttpContext.Session["ImportUserTemp"] = impUser;
            }
            catch (Exception ex)
            {
                retcode = -1;
                err = ex.Message;
            }
            return Json(new { ret = retcode, desc = err, retdata = ESDepts }, JsonRequestBehavior.AllowGet);
        }
        /// <summary>
        /// Marks the ES department as selected and loads its users into SelectedESUsers, which
        /// Preparation and TestImport later read.
        /// </summary>
        public ActionResult GetESUsers(int deptId)
        {
            ImportUser impUser = (ImportUser)HttpContext.Session["ImportUserTemp"];

            impUser.SetSelectedESDept(deptId);
            impUser.SelectedESUsers.GetAll(deptId);//根据选中的通讯录组织下级部门

            HttpContext.Session["ImportUserTemp"] = impUser;
            return PartialView("GetESUsers", impUser.SelectedESUsers);
        }

        //【开始】审查名单，新加成员的微信部门归属。
        public string Preparation()
        {
            // Preparation builds the login-to-Wx-department map and stores it in
            // NewUserDeptIdList, which TestImport needs. It returns a JSON array of {Code, Name}
            // for every user in SelectedESUsers, whether or not that user received a department.
            ImportUser oImpUser = (ImportUser)HttpContext.Session["ImportUser"];

            bool createRoot = oImpUser.CreateRoot;
            Dictionary<string, int> listUserDept = new Dictionary<string, int>();//用户登录名与被对应的微信部门Id标识

            // 微信的当前选中部门数据
            WxDept  selectedWXDept= oImpUser.GetSelectedWXDept();
            // 通讯录的当前选中部门数据
            ESDept selectESDept= oImpUser.GetSelectedESDept();
            // Passing 0 as the ES parent id sends ListSelectUser into its root branch, which
            // starts from the selected ES department.
            ListSelectUser(0,selectedWXDept.id, ref listUserDept);
            oImpUser.NewUserDeptIdList = listUserDept;
            HttpContext.Session["ImportUser"] = oImpUser;
            //输出名单
            JArray wxUsers = new JArray();
            foreach (ESUser u in oImpUser.SelectedESUsers.Values)
            {
                JObject o = JObject.FromObject(new { Code = u.Login, Name = u.Name });
                wxUsers.Add(o);
            }
            return wxUsers.ToString();
        }

        //平铺dept下的选中节点
        private bool ListSelectUser(int parentESDeptId, int parentWXDeptId, ref Dictionary<string, int> listUser)
        {
            ImportUser impUser = (ImportUser)HttpContext.Session["ImportUser"];
            //查询内存中的选中部门
            Dictionary<int, ESDept> totalESDepts = impUser.GetAllESDepts();
            var totalWxDepts = impUser.GetAllWxDepts();
            ESDept oSelectESDept = impUser.GetSelectedESDept();
            //以当前递归部门编号查询微信增部门
            int wxDeptId = 0;
            if (parentESDeptId == 0)
            {
                // With CreateRoot set, the selected ES department itself is merged or created
                // under the selected Wx department instead of its users going straight into it.
                if (impUser.CreateRoot)
                {
                    wxDeptId = MergeDept(oSelectESDept, parentWXDeptId,totalWxDepts);
                }
                else
                {
                    wxDeptId = parentWXDeptId;
                }
                foreach (ESUser user in impUser.SelectedESUsers.Values.Where(user => user.DeptId == oSelectESDept.Id))
                {
                    // Dictionary.Add throws ArgumentException if the same login is already in the
                    // map.
                    listUser.Add(user.Login, wxDeptId);
                }
                ListSelectUser(oSelectESDept.Id, wxDeptId, ref listUser);
            }
            else
            {
                // Only direct children of parentESDeptId are visited here; deeper levels come from
                // the recursive call.
                foreach (ESDept dept in totalESDepts.Values.Where(dept => dept.SuperId == parentESDeptId))
                {
                    wxDeptId = MergeDept(dept, parentWXDeptId, totalWxDepts);
                    // A non-positive id, such as the -1 from CreateNewDeptNode when no helper is
                    // available, skips that department's users and its whole subtree.
                    if (wxDeptId > 0)
                    {
                        foreach (ESUser user in impUser.SelectedESUsers.Values.Where(user => user.DeptId == dept.Id))
                        {
                            listUser.Add(user.Login, wxDeptId);
                        }
                        ListSelectUser(dept.Id, wxDeptId, ref listUser);
                    }
                }
            }

            return true;
        }

        //融合部门：在微信的parentId下是否同名；有，则取微信的id；没有，则创建同名。
        private int MergeDept(ESDept esDept_src, int parentId_wx,WxDepts wxDepts)
        {
            // Returns the first existing Wx child under parentId_wx whose name equals the ES name
            // exactly (ordinal, case-sensitive). A new department is created only when no such
            // child exists.
            foreach (WxDept dept_temp in wxDepts.Values.Where(dept=>dept.parentid==parentId_wx))
            {
                if (dept_temp.name == esDept_src.Name)
                {
                    return dept_temp.id;
                }
            }
            //名字不匹配则新增
            return CreateNewDeptNode(esDept_src.Name, parentId_wx);
        }

        //创建部门
        private int CreateNewDeptNode(string newDeptName, int parentId)
        {
            //串接微信
            string retDesc = ""; //如果创建行军返回一个错误消息，此参数标识该错误消息
            // Returns -1 and records the helper's message in m_err when no Wx helper can be
            // obtained; otherwise it returns whatever CreateDepartment returns as the new id.
            var wxHelper = StateManager.GetWxHelper(CurrentConnState().db, ref retDesc);
            if (wxHelper == null)
            {
                m_err.SetError(retDesc, CESEnum_ErrType.Common);
                return -1;
            }


            
            WxDept dept = new WxDept();
            dept.name = newDeptName;
            dept.parentid = parentId;
            WxDeptToServer wxDept = new WxDeptToServer();
            wxDept = dept.ChangeToServer();
            // The department is sent as JSON text built from the server-side form returned by
            // ChangeToServer.
            JObject o = JObject.FromObject(wxDept);
            string json_deptToSvr = o.ToString();
            return wxHelper.CreateDepartment(json_deptToSvr);
        }

        /// <summary>
        /// 导入部门选好的人员
        /// </summary>
        /// <returns></returns>
        public JsonResult TestImport(string userId)
        {
            ImportUser oImpUser = (ImportUser)HttpContext.Session["ImportUser"];
            int deptId = 0;//根据所在主部门id并取
            if (!oImpUser.NewUserDeptIdList.TryGetValue(userId, out deptId))//取出所在的部门
            {
                // A user with no mapped department gets a descriptive message rather than an error
                // status.
                return Json(new { userId = userId, name = "", desc = "未找到该用户对应的微信部门" }, JsonRequestBehavior.AllowGet);
            }

            //串接微信
            string retDesc = ""; //如果创建行军返回一个错误消息，此参数标识该错误消息
            var wxHelper = StateManager.GetWxHelper(CurrentConnState().db, ref retDesc);

            WxUser oWxUser = new WxUser();
            oWxUser = ToWxUser(oImpUser.SelectedESUsers[userId],deptId);//根部部门序列设置所属部门
            // Without a helper, the response still carries the user's name, and the helper's
            // failure text goes in desc.
            if (wxHelper == null)
            {
                return Json(new { userId = userId, name = oWxUser.name, desc = retDesc }, JsonRequestBehavior.AllowGet);
            }
            JObject o = JObject.FromObject(oWxUser);//也可以更换成微信格式的json在传递
            string jsonUserService = o.ToString();
            var message = new { userId = "", name = "", desc = "" };
            // desc holds either the helper's error description or the standard success message, so
            // callers tell the outcome apart by that text alone.
            if (!wxHelper.CreateUser(jsonUserService))//指定了使用员工登录账号作为其UserID
            {

                message = new { userId = userId, name = oWxUser.name, desc = wxHelper.ErrInfo.ErrDescription };
            }
            else
            {
                message = new { userId = userId, name = oWxUser.name, desc = CESMsg.msg_operationSucceed };//"操作成功"
            }

            return Json(message, JsonRequestBehavior.AllowGet);
        }

        /// <summary>
        /// 通讯录人员转换到微信系统人员
        /// </summary>
        /// <param name="user"></param>
        /// <returns></returns>
        public WxUser ToWxUser(ESUser user,int deptid=1)
        {
            WxUser oWxUser = new WxUser();

            oWxUser.userid =user.Login;
            oWxUser.name = user.Name;
            oWxUser.department =new int[] { deptid};
            oWxUser.mobile= user.MobilePhone;
            oWxUser.email = user.Email;
            oWxUser.userid = user.WxUserId;
            return oWxUser;
        }

    }
}
