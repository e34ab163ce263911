/*
 * Runs a session-backed wizard that copies users from the local "ES" department tree into "Ding"
 * departments, plus a shorter wizard that matches users between the two. The ImportUser and
 * AssDingUsers actions put a fresh ImportUser into session key "impUser", and every other action
 * reads that one object and writes it back. The tree and user-list endpoints record the selected
 * Ding and ES departments, and NextStep/PrevStep move between views. Preparation then walks the ES
 * subtree, finds or creates matching Ding departments, and stores a login-to-department map.
 * Import is called once per user and creates that Ding user from the map.
 */
using System;
using System.Collections.Generic;
using System.Web.Mvc;
using System.Linq;
using ObmeNix.Models;
using ObmeNix.Filters;
using ESEnum;
using System.Web;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Converters;
using System.ComponentModel.DataAnnotations;

namespace ObmeNix.Controllers
{
    [Authorize]
    public class DingImportUserController : _BaseController
    {
        public DingImportUserController()
            : base(false)
        {
        }

        /// <summary>
        /// Shows the SSO import page when DingAppsInApp returns any entries for the logged-in app
        /// id, and the default view otherwise.
        /// </summary>
        [HttpGet]
        public ActionResult Index()
        {
            CESTypeConnState oConnState = CurrentConnState();
            Models.DingApps appInApp = Models.StateManager.DingAppsInApp(oConnState.loginInfo.appId);
            if(appInApp.Count > 0)
            {
                return View("ImportpageSSO");
            }
            return View();
        }

        /// <summary>
        /// Starts the import wizard at step 1 and replaces any earlier session object, so
        /// selections from a previous run are dropped.
        /// </summary>
        public ActionResult ImportUser()
        {
            ViewBag.ImportUserStep = 1;
            CESTypeConnState oConnState = CurrentConnState();
            ImportUser x = new ImportUser(oConnState);
            HttpContext.Session["impUser"] = x;
            return View("ImportUser", x);
        }

        /// <summary>
        /// The posted "nextstep" value is the step being left; int.Parse throws if it is missing or
        /// not numeric. Only CreateRoot is read from the model-bound x; every other value comes
        /// from the session object.
        /// </summary>
        [ClickButton("nextstep")]
        [HttpPost]
        public ActionResult NextStep(ImportUser x)
        {
            ImportUser oImpUser = (ImportUser)HttpContext.Session["impUser"];
            String strstep = Request.Form["nextstep"];
            int curStep = int.Parse(strstep);
            switch (curStep)
            {
                // Step 1 moves on only after GetDingUsers has recorded a Ding department with a
                // non-empty name; otherwise step 1 is shown again.
                case 1:
                    {
                        if (string.IsNullOrEmpty(oImpUser.GetSelectedDingDept().name))
                        {
                            ViewBag.ImportUserStep = 1;
                            return View("ImportUser", oImpUser);
                        }
                        else
                        {
                            ViewBag.ImportUserStep = 2;
                            return View("importusersecond", oImpUser);
                        }

                    }
                // Step 2 likewise needs an ES department chosen through GetESUsers.
                case 2:
                    {
                        if (string.IsNullOrEmpty(oImpUser.GetSelectedESDept().Name))
                        {
                            ViewBag.ImportUserStep = 2;
                            return View("importusersecond", oImpUser);
                        }
                        else
                        {
                            ViewBag.ImportUserStep = 3;
                            return View("importuserthrid", oImpUser);
                        }
                    }
                case 3:
                    {
                        // Copies the checkbox from the form into the session object, because
                        // Preparation later reads CreateRoot from session, not from the form.
                        oImpUser.CreateRoot = x.CreateRoot;
                        HttpContext.Session["impUser"] = oImpUser;
                        ViewBag.ImportUserStep = 4;
                        return View("importuserfour", oImpUser);
                    }
                // Any other number, such as 4, ends the wizard on the result view.
                default:
                    return View("importuserresult");
            }
        }

        [ClickButton("prevstep")]
        [HttpPost]
        public ActionResult PrevStep(ImportUser x)
        {
            // Here "prevstep" holds the current step, and each case shows the previous one; step 1
            // or unknown values fall to the result view.
            ImportUser oImpUser = (ImportUser)HttpContext.Session["impUser"];
            String strstep = Request.Form["prevstep"];
            int curStep = int.Parse(strstep);
            switch (curStep)
            {
                case 2:
                    {
                        ViewBag.ImportUserStep = 1;
                        return View("importuser", oImpUser);
                    }
                case 3:
                    {
                        // Keeps the CreateRoot choice when going back from step 3, so it is not
                        // lost before the user moves forward again.
                        oImpUser.CreateRoot = x.CreateRoot;
                        HttpContext.Session["impUser"] = oImpUser;
                        ViewBag.ImportUserStep = 2;
                        return View("importusersecond", oImpUser);
                    }
                default:
                    return View("importuserresult");
            }
        }

        /// <summary>
        /// Starts the user-association wizard and also resets the shared "impUser" session object.
        /// </summary>
        public ActionResult AssDingUsers()
        {
            ViewBag.AssDingUserStep = 1;
            CESTypeConnState oConnState = CurrentConnState();
            ImportUser x = new ImportUser(oConnState);
            HttpContext.Session["impUser"] = x;
            return View("AssDingUsers", x);
        }

        [ClickButton("nextAssStep")]
        [HttpPost]
        public ActionResult NextAssStep(ImportUser x)
        {
            ImportUser oImpUser = (ImportUser)HttpContext.Session["impUser"];
            String strstep = Request.Form["nextAssStep"];
            int curStep = int.Parse(strstep);
            switch (curStep)
            {
                case 1:
                    {
                        if (string.IsNullOrEmpty(oImpUser.GetSelectedDingDept().name))
                        {
                            ViewBag.AssDingUserStep = 1;
                            return View("AssDingUsers", oImpUser);
                        }
                        else
                        {
                            // Once a Ding department is chosen, the second view gets the list
                            // built by AssESUsers.
                            List<AssUser> lstUser = new List<AssUser>();
                            lstUser = AssESUsers(oImpUser);
                            ViewBag.AssDingUserStep = 2;
                            return View("AssDingUsers2", lstUser);
                        }
                    }
                default:
                    return View("AssDingUsers");
            }
        }

        /// <summary>
        /// Delegates the matching to ESUsers.GetAssUsers, passing the session ImportUser and a
        /// fixed 1.
        /// </summary>
        public List<AssUser> AssESUsers(ImportUser oImpUser)
        {
            List<AssUser> lstUser = new List<AssUser>();

            CESTypeConnState oConnState = CurrentConnState();
            Models.ESUsers oESUsers = new Models.ESUsers(oConnState);
            lstUser = oESUsers.GetAssUsers(oImpUser, 1);

            return lstUser;
        }

        /// <summary>
        /// Creates the session object on demand, so the tree can load before either wizard has
        /// started. The reply is always {errno, errdes, json}: errno 0 means success,
        /// ImportUser.ErrInfo errors are passed through, and exceptions give -1 with their message.
        /// </summary>
        public JsonResult GetDingDeptTree()
        {
            int errno = 0;
            string errdes = "";
            string json = "";
            try
            {
                if (HttpContext.Session["impUser"] == null)
                {
                    HttpContext.Session["impUser"] = new ImportUser(CurrentConnState());
                }
                ImportUser oUser = (ImportUser)HttpContext.Session["impUser"];
                json = oUser.GetDingDeptTree();
                if (oUser.ErrInfo.ErrNumber != 0)
                {
                    errno = oUser.ErrInfo.ErrNumber;
                    errdes = oUser.ErrInfo.ErrDescription;
                }
                HttpContext.Session["impUser"] = oUser;
            }
            catch (Exception e)
            {
                errno = -1;
                errdes = e.Message;
            }

            return Json(new { errno = errno, errdes = errdes, json = json }, JsonRequestBehavior.AllowGet);
        }

        /// <summary>
        /// Needs the session ImportUser to exist already. It records the chosen Ding department,
        /// the one NextStep step 1 checks, and loads that department's users into
        /// SelectedDingUsers.
        /// </summary>
        public ActionResult GetDingUsers(int deptId = 1)
        {
            ImportUser oUser = (ImportUser)HttpContext.Session["impUser"];
            oUser.SetSelectedDingDept(deptId);
            oUser.SelectedDingUsers.GetAll(deptId, 0, 0, "");
            HttpContext.Session["impUser"] = oUser;

            return PartialView("DingUserInfo", oUser.SelectedDingUsers);
        }

        /// <summary>
        /// Same envelope as GetDingDeptTree, but errno is set only by exceptions; ErrInfo is not
        /// checked here.
        /// </summary>
        public JsonResult GetESDeptTree()
        {
            int errno = 0;
            string errdes = "";
            string json = "";
            try
            {
                if (HttpContext.Session["impUser"] == null)
                {
                    HttpContext.Session["impUser"] = new ImportUser(CurrentConnState());
                }
                ImportUser oUser = (ImportUser)HttpContext.Session["impUser"];
                json = oUser.GetESDeptTree();
                HttpContext.Session["impUser"] = oUser;
            }
            catch (Exception e)
            {
                errno = -1;
                errdes = e.Message;
            }

            return Json(new { errno = errno, errdes = errdes, json = json }, JsonRequestBehavior.AllowGet);
        }

        /// <summary>
        /// Records the ES department that NextStep step 2 checks and loads its users into
        /// SelectedESUsers, the set Preparation and Import work from.
        /// </summary>
        public ActionResult GetESUsers(int deptId)
        {
            ImportUser oUser = (ImportUser)HttpContext.Session["impUser"];
            oUser.SetSelectedESDept(deptId);
            oUser.SelectedESUsers.GetAll(deptId);
            HttpContext.Session["impUser"] = oUser;

            return PartialView("ESUserInfo", oUser.SelectedESUsers);
        }

        /// <summary>
        /// Must run before Import in the same session, because it fills DingNewUserDeptIdList. It
        /// returns a JSON array such as [{"key":"jdoe","value":"John"}] with one entry per selected
        /// ES user; each key is the userId Import expects.
        /// </summary>
        public string Preparation()
        {
            ImportUser oUser = (ImportUser)HttpContext.Session["impUser"];
            bool createRoot = oUser.CreateRoot;

            Dictionary<string, int[]> dicListUser = new Dictionary<string, int[]>();
            var oSelectDingDept = oUser.GetSelectedDingDept();
            var oSelectESDept = oUser.GetSelectedESDept();

            // A parent ES id of 0 selects the root branch of ListSelectUser.
            ListSelectUser(0, oSelectDingDept.id, ref dicListUser);

            oUser.DingNewUserDeptIdList = dicListUser;
            HttpContext.Session["impUser"] = oUser;

            JArray jArray = new JArray();
            foreach (ESUser user in oUser.SelectedESUsers.Values)
            {
                var a = new { key = user.Login, value = user.Name };
                var bb = Newtonsoft.Json.Linq.JObject.FromObject(a);
                jArray.Add(bb);
            }
            return jArray.ToString();
        }

        /// <summary>
        /// A depth-first walk that maps each selected ES user's login to a one-element array of
        /// Ding department ids. At the root, a CreateRoot session finds or creates a Ding
        /// department named after the selected ES department under the selected Ding department.
        /// Otherwise the root users go straight into the selected Ding department. Children are
        /// matched by SuperId. Example: ES Sales(5) with child East(7) and Ding target 100 with
        /// CreateRoot on gives Sales→Ding 201 under 100 and East→202 under 201, so an East user
        /// maps to [202].
        /// </summary>
        private bool ListSelectUser(int parentESDeptId, int parentDingDeptId, ref Dictionary<string, int[]> listUser)
        {
            ImportUser oUser = (ImportUser)HttpContext.Session["impUser"];

            var oAllDepts = oUser.GetAllESDepts();
            var oAllDingDepts = oUser.GetAllDingDepts();

            var oSelectESDept = oUser.GetSelectedESDept();

            //首节点的情况
            int currentDingDeptId = 0;
            if (parentESDeptId == 0)
            {
                if (oUser.CreateRoot)
                {
                    currentDingDeptId = MergeDept(oSelectESDept, parentDingDeptId, oAllDingDepts);
                }
                else
                {
                    currentDingDeptId = parentDingDeptId;
                }
                int[] ids = { currentDingDeptId };
                foreach (ESUser user in oUser.SelectedESUsers.Values.Where(user => user.DeptId == oSelectESDept.Id))
                {
                    // Dictionary.Add throws if a login is already present.
                    listUser.Add(user.Login, ids);
                }
                ListSelectUser(oSelectESDept.Id, currentDingDeptId, ref listUser);
            }
            else
            {
                foreach (ESDept dept in oAllDepts.Values.Where(dept => dept.SuperId == parentESDeptId))
                {
                    currentDingDeptId = MergeDept(dept, parentDingDeptId, oAllDingDepts);
                    int[] ids = { currentDingDeptId };
                    // When creation fails, this department's users and its whole subtree get no
                    // map entry, and Import then reports that no Ding department was found.
                    if (currentDingDeptId > 0)//-1表示创建钉钉部门失败
                    {
                        foreach (ESUser user in oUser.SelectedESUsers.Values.Where(user => user.DeptId == dept.Id))
                        {
                            listUser.Add(user.Login, ids);
                        }
                        ListSelectUser(dept.Id, currentDingDeptId, ref listUser);
                    }
                }
            }

            return true;
        }

        //先判断是否已经创建该节点
        //如果已创建则返回节点ID,否则创建钉钉节点
        private int MergeDept(ESDept esDept_src, int parentId_Ding, DingDepts DingDepts)
        {
            // Only direct children of the given Ding parent are checked, by exact, case-sensitive
            // name equality; the first match wins, so reruns reuse existing departments instead of
            // creating duplicates.
            foreach (var dingDept in DingDepts.Values.Where(dept => dept.parentid == parentId_Ding))
            {
                if (dingDept.name == esDept_src.Name)
                {
                    return dingDept.id;
                }
            }
            return CreateNewDeptNode(esDept_src.Name, parentId_Ding);
        }

        private int CreateNewDeptNode(string newDeptName, int parentId)
        {
            string err = "";
            CESTypeConnState oConnState = CurrentConnState();
            // A helper is fetched on every call; if none is available, the error text goes to
            // m_err and -1 is returned, which ListSelectUser treats as failure.
            IDingHelper oDingHelper = Models.StateManager.GetDingHelper(oConnState.db, ref err);
            if (oDingHelper == null)
            {
                m_err.SetError(err, CESEnum_ErrType.NoError);
                return -1;
            }
            DingDept newDept = new DingDept();
            newDept.name = newDeptName;
            newDept.parentid = parentId;
            // The new department's id is whatever CreateDept returns.
            return oDingHelper.CreateDept(newDept);
        }

        public JsonResult Import(string userId)
        {
            ImportUser oUser = (ImportUser)HttpContext.Session["impUser"];
            int[] deptid = { 1 };

            // TryGetValue overwrites deptid, so the initial {1} is never used. A login missing
            // from the map, because Preparation was not run or its department failed, produces an
            // error reply.
            if (!oUser.DingNewUserDeptIdList.TryGetValue(userId, out deptid))
            {
                return Json(new { esid = userId, dingid = "", errinfo = "未找到该用户对应的钉钉部门" }, JsonRequestBehavior.AllowGet);
            }

            string err = "";
            CESTypeConnState oConnState = CurrentConnState();
            IDingHelper oDingHelper = Models.StateManager.GetDingHelper(oConnState.db, ref err);
            DingUser ding_user = new DingUser();
            // Any login that is in the map came from SelectedESUsers, so this lookup finds it.
            ding_user = ToDingUser(oUser.SelectedESUsers[userId], deptid);
            if (oDingHelper == null)
            {
                return Json(new { esid = userId, dingid = ding_user.name, errinfo = err }, JsonRequestBehavior.AllowGet);
            }

            // Each reply has esid, dingid and errinfo, and dingid holds the display name. Success
            // also puts a message in errinfo, so callers must tell the outcomes apart by its text.
            object oResult = new { esid = "", dingid = "", errinfo = "" };
            if (!oDingHelper.CreateUser(ding_user))
            {
                oResult = new { esid = userId, dingid = ding_user.name, errinfo = oDingHelper.ErrInfo.ErrDescription };
            }
            else
            {
                oResult = new { esid = userId, dingid = ding_user.name, errinfo = "导入成功" };
            }
            return Json(oResult, JsonRequestBehavior.AllowGet);
        }

        /// <summary>
        /// Builds the Ding user from the ES fields and the department array. userid is assigned
        /// twice, and the final value comes from DingUserId, not Login.
        /// </summary>
        public DingUser ToDingUser(ESUser user, int[] deptid)
        {
            DingUser ding_user = new DingUser();
            ding_user.userid = user.Login;
            ding_user.name = user.Name;
            ding_user.department = deptid;
            ding_user.mobile = user.MobilePhone;
            ding_user.email = user.Email;
            ding_user.dingId = user.DingAccount;
            ding_user.userid = user.DingUserId;
            return ding_user;
        }
    }
}
