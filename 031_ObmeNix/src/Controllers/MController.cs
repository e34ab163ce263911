/*
 * Serves the mobile and web front end: it signs users in (plain web, WeChat enterprise apps,
 * DingTalk, and an app client that passes credentials in the query string), keeps cookie histories
 * of app servers and databases, and shows to-do, done and in-progress work item lists as views or
 * as paged JSON. It also handles work item actions (batch submit, return, release, check-in),
 * password change and switching database. Most actions first call CurrentConnState and stop on
 * conn.assigned == 0, so they depend on an earlier successful Login. The inherited m_err object is
 * shared: Login, Logout and the failure paths write it, and error views and JSON replies read it.
 * The session "Pwd" entry written by POST Login is read back by ChangeApp.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Xml;
using Newtonsoft.Json;
using ObmeNix.Models;
using ObmeNix.Resource;
using ObmeNix.ViewModel;
using ESWeb10;
using CLDBCommon;

namespace ObmeNix.Controllers
{
    public class MController : _BaseController
    {
        public MController() : base(false)
        {
        }

        /// <summary>
        /// If the session for agentId is valid, redirects to List. Otherwise it renders the login
        /// form by calling GET Login directly, with empty db and appServer.
        /// </summary>
        public ActionResult Index(int agentId = 0 ,string uid = "",string fromMenuId = "",int from=0,string openId="")
        {
            if (this._CheckSessionVallid(agentId))
            {
                return RedirectToAction("List");
            }
            else
            {
                return this.Login(agentId, uid, fromMenuId,"","",from,openId);
            }
        }

        /// <summary>
        /// Builds the login form model. The database comes from the caller's source. Web
        /// (fromDingOrWx 0, agentId 0) uses db or the server default. WeChat (1) uses
        /// AllWxApps[agentId]. DingTalk (2) uses AllDingApps[agentId], but only when the licensed
        /// feature is at least EIS_FS_DING. Every other case falls to the last branch. For example,
        /// fromDingOrWx=2 with a lower feature uses db or si.Db, yet DingAgentId is still set to
        /// agentId, because the ternary below checks only fromDingOrWx.
        /// </summary>
        public ActionResult Login(int agentId = 0, string uid = "",string fromMenuId = "",string db="",string appServer = "",int fromDingOrWx = 0,string openId = "")
        {
            CESError err = new CESError();
            ESServerInfo si = StateManager.ServerInfo;
            
            // An empty Host means no server is configured for this application, so the error page
            // is shown with code 200 from the shared m_err.
            if (si.Host == "")
            {
                m_err.SetError(200,"当前应用找不到对应的服务器","",CESEnum_ErrType.CES);
                return View("_loginErrPage",m_err);
            }

            if (fromDingOrWx == 0 && agentId == 0 )//web
            {
                if (string.IsNullOrEmpty(db))
                {
                    db = si.Db;
                }
            }
            else if (fromDingOrWx == 1)//wx
            {
                // An agentId missing from the configured WeChat apps stops with error 201 instead
                // of guessing a database.
                if (!StateManager.AllWxApps.ContainsKey(agentId))
                {
                    m_err.SetError(201,"微信企业应用AgendId值无效,请检查Web.Config");
                    return View("_loginErrPage", m_err);
                }
                else
                {
                    db = StateManager.AllWxApps[agentId].Db;
                }
            }
            else if (fromDingOrWx == 2 && LoginInfo.feature >= (int)CESEnum_FeatureType.EIS_FS_DING )
            {
                if (!StateManager.AllDingApps.ContainsKey(agentId))
                {
                    m_err.SetError(202, "钉钉应用AgendId值无效,请检查Web.Config");
                    return View("_loginErrPage", m_err);
                }
                else
                {
                    db = StateManager.AllDingApps[agentId].Db;
                }
            }
            else if (string.IsNullOrEmpty(db))
            {
                db = si.Db;
            }

            // NewsUrl and DbList come from cookies, or from system settings on the first visit, so
            // the form can show the login news link and the recently used databases.
            LoginInfo li = new LoginInfo() 
            {
                Server = si.Server,
                Port = si.Port,
                Db = db,
                WxAgentId = fromDingOrWx == 1 ? agentId:0,
                DingAgentId = fromDingOrWx == 2 ? agentId : 0,
                Uid = uid,
                FromMenuId = fromMenuId,
                AppServer = appServer,
                NewsUrl = GetNewsUrl(),
                DbList = GetLoginHisAppList(),
                MiniOpenId = openId
            };

            return View("Login",li);
        }


        /// <summary>
        /// Posted login: classifies the client, records the app server, authenticates through the
        /// base Login, then picks the landing page. Along the way it stores the password in
        /// session, sets the session cookie and may bind a mini-program openId.
        /// </summary>
        [HttpPost]
        public ActionResult Login(LoginInfo login)
        {
            // An invalid model re-renders the default view without attempting to authenticate.
            if (!ModelState.IsValid)
            {
                return View();
            }
            //判断是PDA还是PhoneOrPad
            bool bIsPda = Request.UserAgent != null && Request.UserAgent.Contains("IE");

            bool bIsIPad = Request.UserAgent != null && Request.UserAgent.Contains("iPad");
            bool bIsIPhone = Request.UserAgent != null && Request.UserAgent.Contains("iPhone");
            bool bIsMobile = Request.UserAgent != null && Request.UserAgent.Contains("Mobile");
            bool bIsDingTalk = bIsMobile && Request.UserAgent.Contains("DingTalk/"); 
            CESEnum_LoginType loginType = CESEnum_LoginType.FOR_GENERAL;
            if (bIsPda)
            {
                loginType = CESEnum_LoginType.FOR_PDA;
            }
            else if (bIsIPad)
            {
                loginType = CESEnum_LoginType.FOR_PAD;
            }
            else if (bIsIPhone)
            {
                loginType = CESEnum_LoginType.FOR_PHONE;
            }
            if (bIsMobile)
            {
                loginType = CESEnum_LoginType.FOR_GENERAL;
                if (bIsDingTalk)
                {
                    loginType = CESEnum_LoginType.FOR_DINGMINI;
                }
            }

            // Runs before the credentials are checked, so the server and database histories are
            // updated even when the login fails. An empty AppServer falls back to AppRoot.
            string sa = login.AppServer;
            if (string.IsNullOrEmpty(sa))
            {
                sa = StateManager.AppRoot;
            }
            SaveAppServerToCookie(sa, login.Db);
                        
           
            bool bChgPwd = false;
            CESEnum_LoginErrResult LoginErr = CESEnum_LoginErrResult.LOGIN_OK;
            // The base Login reports the failure reason through LoginErr by ref and maps
            // RememberPwd to 1 or 0. WxAgentId, DingAgentId and VerCode come from the hidden
            // fields of the GET form.
            if (!Login(login.Server, login.Port, login.Db, login.Uid, login.Pwd, ref bChgPwd, ref LoginErr, loginType, (short)(login.RememberPwd ? 1 : 0), login.WxAgentId,login.AppServer,login.VerCode,login.DingAgentId))
            {
                // The failure reason goes back to the view on the model. For NeedPhoneVerify no
                // error text is put in ViewBag; only the LoginErr value tells the view what
                // happened.
                login.LoginErr = LoginErr;
                if (LoginErr != CESEnum_LoginErrResult.NeedPhoneVerify)
                {
                    ViewBag.LoginErr = m_err.ToString();
                }
                return View(login);
            }
            else
            {
                // For a DingTalk client the session is already authenticated at this point. The
                // licence check only decides whether to show the error page instead of continuing.
                if (bIsDingTalk)
                {
                    if (LoginInfo.feature < (int)CESEnum_FeatureType.EIS_FS_MINI_DING)
                    {
                        m_err.SetError(-1,"没授权手机钉钉应用");
                        return View("_loginErrPage",m_err);
                    }
                }
            }

            // The plain password is kept in session so that ChangeApp can log in to another
            // database without asking for it again.
            HttpContext.Session["Pwd"] = login.Pwd;
            //重新获取 connect 原先的conn是没有带上userId的  201808088
            CESTypeConnState conn = this.CurrentConnState();
            // The user options read here decide the landing page at the end of this method,
            // through MbFirstPage.
            ESUserRepo ur = new ESUserRepo();
            ur.Connect(thisConn.m_stateForEsCore3,"","");
            var uo = ur.GetOption(conn.loginInfo.userId);
            
            string sesId = conn.loginInfo.sesId;
            // Writes the new session id to the cookie. Later requests use it to find this
            // connection state.
            WebUtility.SetSessionCookie(this, sesId);

            // With BindWxOpenId set and a non-empty MiniOpenId, the user is loaded by login name
            // and the mini-program openId is saved on the record. ClearWxBind undoes this.
            if (login.BindWxOpenId && login.MiniOpenId != "")
            {
                ESUserRepo userRepo = new ESUserRepo();
                userRepo.Connect(conn, "", "");
                ESUser user = userRepo.GetOne(login.Uid, CESEnum_UserFilterType.USER_LOGIN);
                user.OpenId = login.MiniOpenId;
                userRepo.Save(ref user);
            }

            string rtId_dft = GetConn().DftRtId;
            if (rtId_dft != "" && ViewModel.MbFormHelper.HasFunc(rtId_dft, conn))
            {
                var myURL = this.Url.Action("Todolist", "M",
                          new  { taskId = -1, title = "待办流程脚本", filter = "", rtId = rtId_dft });

                return this.Redirect(myURL);
            }
                        
            // Menu ids are compared as exact strings, so any other FromMenuId falls through to the
            // user's first-page option.
            if (login.FromMenuId == "ES0293-0800-1")//报表
            {
                return RedirectToAction("Index", "RepShow");
            }
            else if (login.FromMenuId == "ES0329-1200-3")//公告通知
            {
                return RedirectToAction("List", "Bulletin");
            }
            else
            {
                if (uo.MbFirstPage == CESEnum_MbFirstPage.WORKITEM)
                {
                    return RedirectToAction("TodoSummary");
                }
                else
                {
                    return RedirectToAction("Main");
                }
            }
        }
        
        public string TestAction()
        {
            return "test";
        }
        /// <summary>
        /// Returns the login-page news URL. A LoginNewsUrl cookie wins whenever it exists, even if
        /// it is empty. Only without the cookie are system settings read, through a pre-login
        /// connection to the default server and database.
        /// </summary>
        private string GetNewsUrl()
        {
            string sUrl = "";

            // The cached value is returned as is; no http prefix check is done on this path.
            if (ControllerContext.HttpContext.Request.Cookies.AllKeys.Contains("LoginNewsUrl"))
            {
                HttpCookie cookie = ControllerContext.HttpContext.Request.Cookies["LoginNewsUrl"];
                sUrl = cookie.Value;
                return sUrl;
            }
            else
            {
                sUrl = "";
                //从数据库拿缺省值
                ESServerInfo si = StateManager.ServerInfo;
                CESTypeConnState conn = DBHelper.GetConnBeforeLogin(si.Server, si.Port, si.Db, "");
                ESSysSettingRepo ssRepo = new ESSysSettingRepo();
                ssRepo.Connect(conn, "", "");
                cESSysSetting ss = ssRepo.GetOption(false);
                // If the settings can't be read, the failure is logged and no cookie is set. The
                // next request therefore tries the database again.
                if (ss == null)
                {
                    StateManager.log.log(string.Format("从系统配置中获取登陆页图片url失败:{0}", ssRepo.ErrDescription));
                    return "";
                }

                if (string.IsNullOrEmpty(ss.LoginImage))
                {
                    if (!string.IsNullOrEmpty(ss.LoginNewsUrl))
                    {
                        sUrl = ss.LoginNewsUrl;
                        if (!sUrl.StartsWith("http") && !sUrl.StartsWith("https"))
                        {
                            sUrl = "http://" + sUrl;
                        }

                        
                    }
                }
                else
                {
                    sUrl = "";
                }
                // The result, even an empty one, is cached in the cookie, so later calls skip the
                // database.
                WebUtility.SetCookie(this, "LoginNewsUrl", sUrl, 1);
            }
            return sUrl;
        }    
        /// <summary>
        /// Login for the app client. Credentials arrive in the query string and the reply is
        /// written directly to the response, not returned as a view. Client classification matches
        /// POST Login except that DingTalk is not detected.
        /// </summary>
        public void LoginFromApp()
        {
            m_err.Reset();
            //判断是PDA还是PhoneOrPad
            bool bIsPda = Request.UserAgent != null && Request.UserAgent.Contains("IE");
            bool bIsIPad = Request.UserAgent != null && Request.UserAgent.Contains("iPad");
            bool bIsIPhone = Request.UserAgent != null && Request.UserAgent.Contains("iPhone");
            bool bIsMobile = Request.UserAgent != null && Request.UserAgent.Contains("Mobile");
            CESEnum_LoginType loginType = CESEnum_LoginType.FOR_GENERAL;
            if (bIsPda)
            {
                loginType = CESEnum_LoginType.FOR_PDA;
            }
            else if (bIsIPad)
            {
                loginType = CESEnum_LoginType.FOR_PAD;
            }
            else if (bIsIPhone)
            {
                loginType = CESEnum_LoginType.FOR_PHONE;
            }
            if (bIsMobile)
            {
                loginType = CESEnum_LoginType.FOR_GENERAL;
            }

            
            ESServerInfo si = StateManager.ServerInfo;
            CESEnum_LoginErrResult LoginErr = CESEnum_LoginErrResult.LOGIN_OK;
            // With no server configured, m_err is set and the login block below is skipped; the
            // error is reported in the JSON.
            if (si.Host == "")
            {
                m_err.SetError("当前应用找不到对应的服务器", CESEnum_ErrType.CES);
            }

            if (!m_err.HasError())
            {
                bool bChgPwdOK = false;

                string db = Request.QueryString["db"];
                string uid = Request.QueryString["uid"];
                string pwd = Request.QueryString["pwd"];
                string appServer = Request.QueryString["appServer"];
                string isRemeberPwd = Request.QueryString["isRemeberPwd"];
                string verCode = Request.QueryString["verCode"];

                // Only the exact text "true" turns remember-password on; a missing value or any
                // other text gives 0.
                if (string.IsNullOrEmpty(isRemeberPwd))
                {
                    isRemeberPwd = "false";
                }
                short RemPwd = (short)((isRemeberPwd == "true") ? 1 : 0);

                if (Login(si.Server, si.Port, db, uid, pwd, ref bChgPwdOK, ref LoginErr, loginType, RemPwd, 0, appServer,verCode,0))
                {
                    // The history cookies are written only after a successful login here, unlike
                    // POST Login. A null appServer becomes AppRoot.
                    SaveAppServerToCookie(appServer ?? StateManager.AppRoot, db);
                }              
            }

            string result = "";
            Hashtable table = new Hashtable();

            if (!m_err.HasError())
            {
                UrlHelper MyUrlHelper = new UrlHelper(Request.RequestContext);
                string todoListUrl = "/m/todolist";
                ESUserRepo ur = new ESUserRepo();
                //重新获取 connect 原先的conn是没有带上userId的  201808088
                var conn = this.CurrentConnState();
                ur.Connect(conn, "", "");
                var uo = ur.GetOption(conn.loginInfo.userId);
                if (uo.MbFirstPage == CESEnum_MbFirstPage.WORKITEM)
                {
                    todoListUrl = "/m/TodoSummary";
                }

                string rtId_dft = GetConn().DftRtId;
                if (rtId_dft != "" && ViewModel.MbFormHelper.HasFunc(rtId_dft, conn ))
                {
                    todoListUrl = "/m/Todolist?taskId=" + rtId_dft + "&filter=&rtId=" + rtId_dft;
                }

                // Success carries errCode 0 and the URL in result. Failure carries the message and
                // LoginErr but no errCode key, so clients must check which keys are present.
                table.Add("errCode", 0);
                table.Add("result", todoListUrl);
            }
            else
            {
                table.Add("result", m_err.ToString());
                table.Add("LoginErr", LoginErr);
            }

            // Despite the JSON content type, the body is vueUrl + "/" + JSON. With vueUrl "app"
            // the body is "app/{...}", and with vueUrl missing the null concatenates as empty,
            // giving "/{...}".
            result = JsonConvert.SerializeObject(table);
            Response.ContentType = "application/json";
            Response.AddHeader("X-Content-Type-Options", "nosniff");

            string vueUrl = Request.QueryString["vueUrl"];
            Response.Write(vueUrl+"/"+result+"");
            
        }

        /// <summary>
        /// Home page listing the functions available to the signed-in user. The print number and
        /// reload flag from session are passed through to the view.
        /// </summary>
        public ActionResult Main()
        {
            ViewBag.isMobile = Request.UserAgent.Contains("Mobile");

            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return View("_loginErrPage",m_err);
            }
            MbFuncs fList = new MbFuncs(conn);
            if (!fList.GetAll(conn.loginInfo.userId))
            {
                return View("_loginErrPage",fList.ErrInfo);
            }

            ViewBag.loginFromWx = conn.clientInfo.loginFromApp;
            ViewBag.prtNo = Session["prtNo"];
            ViewBag.reload = Session["reload"];
            return View(fList);
        }

        /// <summary>
        /// Shows the workflow schedule nodes of a work item. isManager is 1 for admins or process
        /// admins.
        /// </summary>
        public ActionResult WiProc(string wiId, string rtId)
        {
            CESTypeConnState conn = CurrentConnState();
            ESWfSchedule wfSchedule = new ESWfSchedule(conn);
            List<WfNode> list = wfSchedule.GetList(wiId);

            ViewBag.isManager = conn.loginInfo.isAdmin || conn.loginInfo.isProcessAdmin ? 1 : 0;
            ViewBag.uid = conn.loginInfo.userId;
            ViewBag.rtId = rtId;

            // The lock flag comes from the case of the first node's RcId. With no nodes, rcLocked
            // is never set in ViewBag.
            if (list.Count() > 0)
            {
                string rcId = list[0].RcId;
                var caseRepo = new cRepCaseRepo();
                caseRepo.Connect(thisConn.m_stateForEsCore3);
                var rcCase = caseRepo.GetOne(rcId);
                ViewBag.rcLocked = rcCase.Locked ? 1 : 0;
            }

            return View("WiProc", list);
        }

        /// <summary>
        /// Returns JSON with the confirmation text to show before handling a work item. If a later
        /// ordinary step has already been rejected, that warning wins. Otherwise flag 0 picks the
        /// message for handling every remaining step, and any other flag picks the message for
        /// possibly losing later turns.
        /// </summary>
        public string NextStepsHasCom(string wiId, int flag)
        {
            Dictionary<string, object> table = new Dictionary<string, object>();
            try
            {
                CESTypeConnState conn = CurrentConnState();
                table.Add("errCode", 0);
                string msg = "";
                cESM esm = new cESM();
                esm.Connect(thisConn.m_stateForEsCore3,"",thisConn.localDBKey);
                if (esm.NextStepsHasCom(wiId))
                {
                    msg = ResourceControl.LoadResString("HasBeenSitedId", "下一步骤有普通节点，而且已经有人驳回，如果再办理这个步骤，那么就把其他人相关的步骤都设置为无效");
                }
                else
                {
                    if (flag == 0)
                    {
                        msg = ResourceControl.LoadResString("IsReturnStepId","本次办理已对整个流程全部步骤进行了操作，如果继续办理，你的工作任务列表中就不会有该流程了，是否要继续？");
                    }
                    else
                    {
                        msg = ResourceControl.LoadResString("IsTransferId","本次办理可能导致当前操作人没有后续的办理机会，确认办理吗？");
                    }
                }
                table.Add("result", msg);
            }
            catch (Exception e)
            {
                // The dictionary is replaced because errCode was already added. A second Add with
                // the same key would throw, and partial entries must not leak into the error
                // reply.
                table = new Dictionary<string, object> ();
                table.Add("errCode", -1);
                table.Add("result", e.Message + "\r\n" + e.StackTrace);
            }

            return (JsonConvert.SerializeObject(table));
        }

        public ActionResult DoWi(string wiId,int source = 0)
        {
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return ShowError(m_err);
            }

            MbTodoList todo = new MbTodoList(conn);
            if (!todo.GetOne(wiId))
            {
                return ShowError(todo.ErrInfo);
            }

            string iaction="todobuzform";
            string icontroller = "Home";
            string rtId = todo.GetFldText("RtId");
            string tId = todo.GetFldText("TaskId");
            int fromTodoList = 1;
            string rcId = todo.GetFldText("RcId");
            int readonly1 = (todo.GetFldValue<int>("BeginClerk", 0) == 1 && todo.GetFldValue<int>("DealStatus", 0) != 2) ? 1 : 0;
           
            return RedirectToAction(iaction, icontroller, 
                new { rtId = rtId , tId = tId, fromTodoList = fromTodoList , wiId = wiId ,@readonly=readonly1,source=source});
        }

      
        public ActionResult DoneSummary(string filter = "")
        {
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return ShowError(m_err);
            }
                       

            ViewBag.prtNo = Session["prtNo"];

            ESDoneNums doneNums = new ESDoneNums(conn);
            doneNums.GetAll(conn.loginInfo.userId, filter);


            string ListUrl = this.Url.Action("TodoSummary");

            ViewBag.ListUrl = ListUrl;
          

            return View(doneNums);
        }


        /// <summary>
        /// First page of handled items for a task. An empty title is built as "RtName-TaskName"
        /// when the task exists. The list view is returned whether or not GetPage succeeds, because
        /// the ShowError result is not returned.
        /// </summary>
        public ActionResult DoneList(int taskId, string title = "", string rtId="" ,string filter = "")
        {
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return ShowError(m_err);
            }
    
            if (title == "")
            {
                WfTaskRepository taskRepo = new WfTaskRepository(conn);
                WfTask task = taskRepo.GetOne(taskId);
                if (task != null)
                {
                    title = task.RtName + '-' + task.TaskName ;
                }
            }

            ViewBag.PageTitle = title;
            ViewBag.taskId = taskId;
            ViewBag.filter = filter;
            ViewBag.rtId = rtId;

            ObmeNix.Models.MbDoneList list = new ObmeNix.Models.MbDoneList(conn);
            if (!list.GetPage(taskId, conn.loginInfo.userId,1,filter,rtId))
            {
                ShowError(list.ErrInfo);
            }
            
            return View(list);
        }

        /// <summary>
        /// Paged JSON for the done list. On failure the error comes from m_err rather than the list
        /// object, and len and data are still added from RecordNum. finishTime carries InsertTime
        /// and wiStatus carries DealStatus.
        /// </summary>
        public string GetPageOfDoneList(int taskId, int pageNo,string filter="",string rtId="")
        {
            Dictionary<string, object> table = new Dictionary<string, object>();
            try
            {
                CESTypeConnState conn = CurrentConnState();
                ObmeNix.Models.MbDoneList list = new ObmeNix.Models.MbDoneList(conn);
                table.Add("errCode", 0);
               
                if (!list.GetPage(taskId, conn.loginInfo.userId, pageNo, filter,rtId))
                {
                    table["errCode"] = m_err.ErrNumber;
                    table.Add("result", m_err.ErrDescription);
                }
                table.Add("len", list.RecordNum);
                List<Object> pageDatas = new List<Object>();
                for (int i = 0; i < list.RecordNum; i++)
                {
                    pageDatas.Add(new {
                        wiId = list.GetFldText("WiId", i),
                        wiName = list.GetFldText("WiName", i),
                        finishTime = list.GetFldText("InsertTime", i),
                        wiStatus = list.GetFldValue<int>("DealStatus",i),
                    }
                    );
                }

                table.Add("data", pageDatas);
            }
            catch (Exception e)
            {
                table = new Dictionary<string, object>();
                table.Add("errCode", -1);
                table.Add("result", e.Message + "\r\n" + e.StackTrace);
            }

            return (JsonConvert.SerializeObject(table));

        }

        /// <summary>
        /// Summary of pending items counted per task, like DoneSummary but from ESTodoNums.
        /// </summary>
        public ActionResult TodoSummary(string filter = "")
        {
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return ShowError(m_err);
            }

            ViewBag.prtNo = Session["prtNo"];
            ESTodoNums todoNums = new ESTodoNums(conn);
            todoNums.GetAll(conn.loginInfo.userId,filter);


            string ListUrl = this.Url.Action("TodoSummary");

            ViewBag.ListUrl = ListUrl;

            return View(todoNums);
        }

        /// <summary>
        /// Shows the app-server picker. If the connection has no app server, it takes the cookie
        /// entry marked current or falls back to AppRoot, and stores the result on the connection.
        /// </summary>
        [HttpGet]
        public ActionResult SetAppServer()
        {
            CESTypeConnState conn = CurrentConnState();
            if (string.IsNullOrEmpty(conn.clientInfo.appServer))
            {
                string sServer = GetLastLoginAppServer();
                if (sServer == "")
                {
                    conn.clientInfo.appServer = StateManager.AppRoot;
                }
                else
                {
                    conn.clientInfo.appServer = sServer;
                }
            }

            AppServerInfo asi = new AppServerInfo()
            {
                AppServer = conn.clientInfo.appServer,
                Db = conn.db,
                Uid = conn.uid,
                AppServerList = GetLoginHisServerList()
            };
           
            return View("AppServer",asi);
        }

        /// <summary>
        /// Records the posted server with an empty db, so only the server history changes and the
        /// database history is left alone.
        /// </summary>
        [HttpPost]
        public string AppServerChanged()
        {
            string sa = Request.Form["AppServer"];
            SaveAppServerToCookie(sa,"");
            return "";
        }


        /// <summary>
        /// The server cookie is a comma list of "server|flag" entries, with flag 2 on the current
        /// server and 0 on the others. Matching ignores case. With "a/|2,b/|0" and appServer "b",
        /// the result is "a/|0,b/|2". A new server "c" gives "a/|0,b/|0,c/|2". Entry order is kept
        /// and the list has no size limit.
        /// </summary>
        private void SaveAppServerToCookie(string appServer,string db = "")
        {
            //二次处理
            if (!appServer.EndsWith("/"))
            {
                appServer = appServer + "/";
            }
         
            //检查是否已经存在了
            bool bFlg = true;

            string cacheUpdate = "";

            string sData = WebUtility.GetAppServerCookie(this);
            if (string.IsNullOrEmpty(sData))
            {
                cacheUpdate = appServer + "|0";
            }
            else
            {
                string[] list = sData.Split(',');
                //从第一个开始查询
                for (int i = 0; i < list.Length; i++)
                {
                    string[] list1 = list[i].Split('|');
                    if (list1[0].ToLower() == appServer.ToLower())
                    {
                        bFlg = false;
                        cacheUpdate = cacheUpdate + "," + appServer + "|2";
                    }
                    else
                    {
                        cacheUpdate = cacheUpdate + "," + list1[0] + "|0";
                    }
                }

                if (bFlg)
                {
                    cacheUpdate = cacheUpdate + "," + appServer + "|2";
                }
                // Each entry was written with a leading comma; this drops the first one.
                cacheUpdate = cacheUpdate.Substring(1);
            }
            WebUtility.SetAppServerCookie(this, cacheUpdate);

            //处理db
            bFlg = true;
            // The db cookie is a comma list with the latest database moved to the front, in the
            // casing just used. "x,y" with db "Y" becomes "Y,x", and "x,y" with "z" becomes
            // "z,x,y". An empty db leaves the cookie unchanged.
            if (!string.IsNullOrEmpty(db))
            {
                string sData2 = WebUtility.GetDbCookie(this);
                if (string.IsNullOrEmpty(sData2))
                {
                    sData2 = db;
                }
                else
                {
                    foreach (string cc in sData2.Split(','))
                    {
                        if (cc.ToLower() == db.ToLower())
                        {
                            bFlg = false;
                            break;
                        }
                    }
                    //更新缓存
                    if (bFlg)
                    {
                        sData2 = sData2 + "," + db;
                    }
                    //相互转换一下下
                    sData2 = (db + "," + string.Join(",", sData2.Split(',').Where(m => m.ToLower() != db.ToLower()).ToArray())).Trim(',');

                    
                }
                WebUtility.SetDbCookie(this, sData2);
            }
        }



        /// <summary>
        /// Server names in cookie order for the picker. The localized "enter another" entry is
        /// appended only when the history is not empty.
        /// </summary>
        private ArrayList GetLoginHisServerList()
        {
            ArrayList table = new ArrayList();

            string sData = WebUtility.GetAppServerCookie(this);
            if (!string.IsNullOrEmpty(sData))
            {
                string[] list = sData.Split(',');
                for (int i = 0; i < list.Length; i++)
                {
                    string[] list1 = list[i].Split('|');
                    table.Add(list1[0]);
                }
                //特殊情况
                table.Add(ResourceControl.LoadResString("InputOtherAppSpace","输入其他应用空间"));
            }
            return table;
        }

        /// <summary>
        /// Returns the first entry flagged 2, or "" when there is none. It reads the part after
        /// '|', which entries written by SaveAppServerToCookie always have.
        /// </summary>
        private string GetLastLoginAppServer()
        {
            string sData = WebUtility.GetAppServerCookie(this);
            if (!string.IsNullOrEmpty(sData))
            {
                string[] list = sData.Split(',');
                for (int i = 0; i < list.Length; i++)
                {
                    string[] list1 = list[i].Split('|');

                    if (list1[1] == "2")
                    {
                        return list1[0];
                    }
                   
                }
                
            }
            return "";
        }
        
        [HttpPost]
        public void ClearLoginHisServer()
        {
            WebUtility.RemoveAppServerCookie(this);
        }
        /// <summary>
        /// Database names with the most recent first, as SaveAppServerToCookie orders them, plus a
        /// trailing "enter another" entry when the history is not empty.
        /// </summary>
        private ArrayList GetLoginHisAppList()
        {

            ArrayList table = new ArrayList();

            string sData = WebUtility.GetDbCookie(this);
            if (!string.IsNullOrEmpty(sData))
            {
                string[] list = sData.Split(',');
                for (int i = 0; i < list.Length; i++)
                {
                    table.Add(list[i]);
                }
                //特殊情况
                table.Add(ResourceControl.LoadResString("InputOtherApp","输入其他应用空间"));
            }

            return table;
        }

        [HttpPost]
        public void ClearLoginHisApp()
        {
            WebUtility.RemoveDbCookie(this);
        }

        
        /// <summary>
        /// Clears the stored openId on the current user's record and returns whether the save
        /// succeeded.
        /// </summary>
        public bool ClearWxBind()
        {
            CESTypeConnState conn = CurrentConnState();
            ESUserRepo reporsitory = new ESUserRepo();
            reporsitory.Connect(conn);

            var user = reporsitory.GetOne(conn.loginInfo.userLogin, CESEnum_UserFilterType.USER_LOGIN);
            user.OpenId = "";
            return reporsitory.Save(ref user);
        }

        private string _GetDeptStringfromList(List<Object> list)
        {

            return "";
        }

        /// <summary>
        /// Logs out and shows the login form again for the same user. The WeChat or DingTalk agent
        /// is read before Logout. For example, wxAgentId 0 and dingAgentId 5 give agentId 5 and
        /// fromDingOrWx 2. The session cookie value is also read first so it can be removed
        /// afterwards.
        /// </summary>
        public ActionResult ReLogin()
        {
            string cookie = WebUtility.GetSessionCookie(this);

            var conn = CurrentConnState();

            int agentId = (int)(conn.clientInfo.wxAgentId == 0 ? conn.clientInfo.dingAgentId : conn.clientInfo.wxAgentId);
            int fromDingOrWx = 0;
            if(conn.clientInfo.wxAgentId != 0)
            {
                fromDingOrWx = 1;
            }
            else if(conn.clientInfo.dingAgentId != 0)
            {
                fromDingOrWx = 2;
            }
            else
            {
                fromDingOrWx = 0;
            }

            if (!Logout())
            {
                return ShowError(m_err);
            }

            WebUtility.RemoveSessionCookie(this, cookie);

            // A query-string appServer overrides the one stored on the connection.
            string appServer = Request.QueryString["appServer"];
            if (string.IsNullOrEmpty(appServer))
            {
                appServer = conn.clientInfo.appServer;
            }
            return this.Login(agentId, conn.loginInfo.userLogin,"",CurrentConnState().db , appServer,fromDingOrWx);
            
        }

        /// <summary>
        /// Lists the business application databases for switching. On a lookup error the view is
        /// still returned, with whatever GetAllAppDb gave.
        /// </summary>
        public ActionResult ShowAppList()
        {
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return ShowError(m_err);
            }
            ESApplicationRepo appList = new ESApplicationRepo();
            appList.Connect(conn);

            string bzApps = appList.GetAllAppDb();
            if (appList.ErrNumber != 0)
            {
                ShowError(appList.ErrInfo);
            }

            ViewBag.bzApps = bzApps;
            ViewBag.myDb = conn.db;

            return View();
            
        }

        /// <summary>
        /// Switches database. It captures the user, server and port, logs out, then runs the full
        /// POST Login with the posted "database" and the password kept in session. That path
        /// includes client classification and the cookie updates. Without a session password the
        /// login is tried with an empty one.
        /// </summary>
        public ActionResult ChangeApp()
        {
            string cookie = WebUtility.GetSessionCookie(this);


            var conn = CurrentConnState();
           
            if (!Logout())
            {
                return ShowError(m_err);
            }

            WebUtility.RemoveSessionCookie(this, cookie);

            string pwd = "";
            if (HttpContext.Session["Pwd"]!=null)
            {
                pwd = HttpContext.Session["Pwd"].ToString();
            }

            LoginInfo li = new LoginInfo()
            {
                Uid = conn.loginInfo.userLogin,
                Db = Request.Form["database"],
                Server = conn.server,
                Pwd = pwd,
                Port = conn.port
            };

            return this.Login(li);
        }

        public ActionResult ChgPwd()
        {
            return View();
        }

        /// <summary>
        /// Changes the password through the core singleton, which also reports the error. On
        /// success it redirects to GET Login with its defaults, which take the plain web path.
        /// </summary>
        public ActionResult DoChgPwd(string OldPd, string NewPd, string ConfirmPd)
        {
            CESError err = new CESError();
            try
            {            
                ESWeb10.ESWeb10.connInfo newConn = new ESWeb10.ESWeb10.connInfo();
                newConn = GetConn();
                if (!ESWeb10.ESWeb10.IESWebCore.GetInstance().ChgPwd(newConn, OldPd, NewPd))
                {
                    err.SetError(ESWeb10.ESWeb10.IESWebCore.GetInstance().err.ErrNumber, ESWeb10.ESWeb10.IESWebCore.GetInstance().err.ErrDescription, "", CESEnum_ErrType.CES);
                    return View("errorPage", err);
                }
            }
            catch (Exception ex)
            {
                err.SetError(ex.Message, CESEnum_ErrType.CES);
                return View("errorPage", err);
            }
            return RedirectToAction("Login");
        }

        /// <summary>
        /// Loads the selected work items into a dealer bound to both connection objects, for the
        /// batch-handling form.
        /// </summary>
        public ActionResult DoWis(string rtId, int tId, string wiIds, string rcIds, int isBack = 0)
        {
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return ShowError(m_err);
            }
            WiDealer dealer = new WiDealer();
            dealer.Bind(conn,GetConn());
            dealer.GetData(rtId, tId, wiIds, rcIds, isBack);

            return View("DoWis",dealer);
        }

        /// <summary>
        /// Batch-submits the DoWis form. Each posted key starting with "i" becomes an item named
        /// without that "i" in the XML passed to BatchSubmit. iNames, wiIds and rcIds are also read
        /// separately.
        /// </summary>
        [HttpPost]
        public ActionResult DealWis()
        {
            //获取数据
            string iNames = Request.Form["iNames"];
            string wiIds = Request.Form["wiIds"];
            string rcIds = Request.Form["rcIds"];
            int rtId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtId" );
            int isBack = MbFormHelper._GetIntParaFromPost(Request.Form, "isBack"); 

            XmlDocument appDoc = new XmlDocument();
            XmlElement xmlRoot = appDoc.CreateElement("root");
            foreach(string s in Request.Form.AllKeys)
            {
                // Any key starting with "i" qualifies, so "isBack" also becomes an item named
                // "sBack" and "iNames" an item named "Names".
                if (s.Substring(0, 1) == "i")
                {
                    string sItemName = s.Substring(1);
                    //有时页面上有duplicate的input，两个input的name相同，但是只有最后一个有实际值，
                    //这种情况下，只需获取最后一个就可以了。
                    //frmWiDealer页面上有Name="iHandWrite"，重复定义，第二个没值
                    if (s.EndsWith("iHandWrite") || !Request.Form.AllKeys.Contains(s + "iHandWrite"))
                    {
                        if (sItemName.EndsWith("CanEdit"))
                        {
                            // Replace removes the suffix everywhere in the name, so "iMemoCanEdit"
                            // yields "Memo".
                            sItemName = sItemName.Replace("CanEdit", "");
                        }
                        XmlElement eleNew = appDoc.CreateElement("item");
                        eleNew.SetAttribute("name", sItemName);
                        eleNew.SetAttribute("value", Request.Form[s]);
                        
                        xmlRoot.AppendChild(eleNew);
                    }
                    
                }

            }

            // Items are appended only to the root element, which is never added to appDoc.
            // OuterXml still serializes the root with all its items.
            string sXml = xmlRoot.OuterXml;
            WiDealer dealer = new WiDealer();
            dealer.Bind(this.CurrentConnState(), GetConn());

            if (!dealer.BatchSubmit(wiIds, sXml, iNames, rcIds, isBack == 1))
            {
                return View("validateMsg", dealer.ErrInfo);
            }
            
            // After success it returns to the pending list. The posted rtId is used as taskId.
            return RedirectToAction("Todolist", new {taskId = rtId, filter = ""} );
        }

        /// <summary>
        /// Returns the items with an empty XML and back set to true. rtId goes in the third
        /// argument, the one DealWis fills with iNames.
        /// </summary>
        public ActionResult BackWis(int taskId,string rtId, string wiIds, string rcIds)
        {
            WiDealer dealer = new WiDealer();
            dealer.Bind(this.CurrentConnState(), GetConn());
            if (!dealer.BatchSubmit(wiIds, "", rtId, rcIds, true))
            {
                return View("validateMsg", dealer.ErrInfo);
            }
            return RedirectToAction("Todolist", new {taskId = taskId , filter = "",rtId = rtId} );
        }

        /// <summary>
        /// First page of pending items for a task. The title always comes from the task, overriding
        /// the parameter, and an unknown task shows the error page. The task's return,
        /// save-on-return and batch flags go to the view.
        /// </summary>
        public ActionResult Todolist(int taskId, string title="", string rtId = "",string filter = "")
        {
            //获取会话和数据库连接
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return ShowError(m_err);
            }
            


            //获取当前任务信息
            WfTaskRepository taskRepo = new WfTaskRepository(conn);
            WfTask task = taskRepo.GetOne(taskId);
            if (task != null)
            {
                title = task.RtName + '-' + task.TaskName;
            }
            else
            {
                return View("_loginErrPage", taskRepo.ErrInfo);    
            }

            //配置视图
            ViewBag.PageTitle = title;
            ViewBag.taskId = taskId;
            ViewBag.filter = filter;
            ViewBag.rtId = rtId;
            ViewBag.canReturn = task.CanReturn ? 1 : 0;
            ViewBag.saveRetData = task.SaveRetData ? 1 : 0;
            ViewBag.canBatchDealWi = task.CanBatchDealWi;

            //获取待办列表
            ObmeNix.Models.MbTodoList list = new ObmeNix.Models.MbTodoList(conn);
            if (!list.GetPage(taskId, conn.loginInfo.userId, 1,filter,rtId))
            {
                ShowError(list.ErrInfo);
            }
            
            
            //输出
            return View(list);
        }


        /// <summary>
        /// Paged JSON for the to-do list, with the same error handling as GetPageOfDoneList. The
        /// finishTime key carries the SplType value.
        /// </summary>
        public string GetPageOfTodoList(int taskId, int pageNo,string filter="",string rtId="" )
        {
            Dictionary<string, object> table = new Dictionary<string, object>();
            try
            {
                CESTypeConnState conn = CurrentConnState();
                ObmeNix.Models.MbTodoList list = new ObmeNix.Models.MbTodoList(conn);
                table.Add("errCode", 0);
                if (!list.GetPage(taskId, conn.loginInfo.userId, pageNo,filter,rtId))
                {
                    table["errCode"] = m_err.ErrNumber;
                    table.Add("result", m_err.ErrDescription);
                }
                table.Add("len", list.RecordNum);
                List<Object> pageDatas = new List<Object>();
                for (int i = 0; i < list.RecordNum; i++)
                {
                    pageDatas.Add(new {
                        wiId = list.GetFldText("WiId", i),
                        wiName = list.GetFldText("WiName", i),
                        handTime = list.GetFldText("HandTime", i),
                        comTime = list.GetFldText("ComTime", i),
                        comments = list.GetFldText("Comments", i),
                        dealFlag = list.GetFldValue<int>("DealFlag",i),
                        dealType = list.GetFldValue<int>("DealType",i),
                        finishTime = list.GetFldValue<int>("SplType",i)
                    }
                    );
                }

                table.Add("data", pageDatas);
            }
            catch (Exception e)
            {
                table = new Dictionary<string, object>();
                table.Add("errCode", -1);
                table.Add("result", e.Message + "\r\n" + e.StackTrace);
            }

            return (JsonConvert.SerializeObject(table));

        }

        public ActionResult DoingList()
        {
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return ShowError(m_err);
            }
            //获取我的办理列表
            WxWorkItemsRepository wiRepos = new WxWorkItemsRepository(conn);
            List<WorkItem> wis = wiRepos.GetDoing(conn.loginInfo.userId);

            if (wis.Count() == 0)
            {
                return RedirectToAction("Todolist");
            }

            return View(wis);
        }

        /// <summary>
        /// Type 1 marks the case open and then withdraws the work item; type 2 releases it. Any
        /// other type does nothing and returns errCode 0 with an empty message.
        /// </summary>
        public string ReleaseOrRepealWorkItem(int type, string rcId, string wiId)
        {
            object tb = new { errCode = 0, errMsg = "" };
            try
            {
                ESWeb10.ESWeb10.connInfo conn = new ESWeb10.ESWeb10.connInfo();
                
                conn = GetConn();
                cESM esm = new cESM();
                esm.Connect(conn.m_stateForEsCore3, "", conn.localDBKey);
                switch (type)
                {
                    case 1://退回
                        bool isSend = false;
                        bool isSelect = false;
                        // The withdraw step runs only if MarkOpen succeeds. Whichever step fails
                        // first supplies the error code and text.
                        bool b2 = esm.MarkOpen(rcId, "", ref isSelect, isSend, true);
                        if (!b2)
                        {
                            tb = new { errCode = esm.ErrNumber, errMsg = esm.ErrDescription };
                        }
                        else
                        {
                            string msg = "";
                            if (!esm.RepearWorkItem(wiId, ref msg, true))
                            {
                                tb = new { errCode = esm.ErrNumber, errMsg = esm.ErrDescription };
                            }
                        }
                        break;
                    case 2://释放
                        if (!esm.ReleaseWorkItem(wiId))
                        {
                            tb = new { errCode = esm.ErrNumber, errMsg = esm.ErrDescription };
                        }
                        break;
                }

            }
            catch (Exception ex)
            {
                tb = new { errCode = -1, errMsg = ex.Message };
            }

            return JsonConvert.SerializeObject(tb);
        }

        /// <summary>
        /// Checks in the listed cases and work items. Unlike ReleaseOrRepealWorkItem, it connects
        /// with an empty local database key.
        /// </summary>
        [HttpPost]
        public string Checkin(string rcIds, string wiIds)
        {
            object tb = new { errCode = 0, errMsg = "" };
            try
            {
                ESWeb10.ESWeb10.connInfo conn = new ESWeb10.ESWeb10.connInfo();
                conn = GetConn();
                cESM esm = new cESM();
                esm.Connect(conn.m_stateForEsCore3,"","");
                if (!esm.CheckIn(rcIds, wiIds, true,false))
                {
                    tb = new { errCode = esm.ErrNumber, errMsg = esm.ErrDescription };
                }
            }
            catch (Exception ex)
            {
                tb = new { errCode = -1, errMsg = ex.Message };
            }

            return JsonConvert.SerializeObject(tb);

        }

        /// <summary>
        /// Looks up a resource string by the posted "resid", falling back to an empty string. Json
        /// without JsonRequestBehavior.AllowGet refuses GET requests, so only POST gets the JSON
        /// back.
        /// </summary>
        public ActionResult GetResource(FormCollection collection)
        {
            string res = ResourceControl.LoadResString(collection["resid"],"");
            return Json(res);
        }

        public ActionResult FormatSize()
        {
            return View();

        }
    }
}
