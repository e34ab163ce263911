/*
 * Serves the home dashboard, a guided setup flow and publicly shared dashboards through MVC
 * actions that fill ViewBag and pick a view. Index and Embed need an authenticated user. The three
 * Step actions show a message view unless the user is an admin or passes the data-analysis check.
 * Share unpacks an encrypted link token into a board id and an app id. It can write a share-only
 * session record, then checks the board's publish flag, expiry and password before rendering the
 * Board view. It also records in that session which components the visitor may load.
 */
using System;
using System.Data;
using System.Linq;
using System.IO;
using Newtonsoft.Json;
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;
using System.Web;
using System.Web.Mvc;

namespace MiviBex.Web.Controllers
{
    public class HomeController : BaseController
    {
        /// <summary>
        /// 首页
        /// </summary>
        /// <returns></returns>
        [AuthMvc(true)]
        public ActionResult Index()
        {
            // Share-link sessions are sent to the login view, so a share visitor cannot open the
            // full home page.
            if (BaseInfo.UserModel.IsShare)
            {
                return View(@"~/Views/Account/Login.cshtml");
            }

            // The user-agent test decides both the IsMobile flag and whether IndexPad or IndexPC
            // is rendered.
            ViewBag.IsMobile = CommonHelper.IsMoblie(Request.UserAgent);
            ViewBag.ZNodes = ES_BIDashBoardBLL.GetHomeZNode(BaseInfo.UserModel, false, 0, true);
            ViewBag.User = BaseInfo.UserModel;
            ViewBag.Token = BaseInfo.Token;

            return View(ViewBag.IsMobile ? "IndexPad" : "IndexPC");
        }

        /// <summary>
        /// 嵌入页面
        /// </summary>
        /// <returns></returns>
        [AuthMvc(true)]
        public ActionResult Embed()
        {
            // Only Index's ViewBag entries are used here; its returned view is discarded and Embed
            // renders its own view.
            Index();
            return View();
        }
        /// <summary>
        /// 引导页
        /// </summary>
        /// <returns></returns>
        public ActionResult Step()
        {
            // This admin or data-analysis check is repeated in each Step action, so a direct URL
            // cannot skip it.
            if (!ES_DtDesignAclBLL.IsAdmin(BaseInfo.UserModel) && !ES_SesLogBLL.CheckDataAnalysis(BaseInfo.UserModel))
            {
                ViewBag.Msg = LangHelper.GetString("R65536");
                return View(@"~/Views/Help/Msg.cshtml");
            }

            var m = ES_BIGuideBLL.Get(new ES_BIGuideModel() { UserId = BaseInfo.UID });
            // On a first visit a guide record is created with both guide flags on, so new users
            // always see the guide.
            if (m == null)
            {
                m = new ES_BIGuideModel()
                {
                    UserId = BaseInfo.UID,
                    ShowDesignGuide = true,
                    ShowGuide = true
                };

                m.UserId = ES_BIGuideBLL.Add(m);
            }

            // Once the guide is switched off, the user goes straight to template selection.
            if (!m.ShowGuide)
            {
                return Redirect("~/Home/StepTmp");
            }

            ViewBag.User = BaseInfo.UserModel;
            ViewBag.DSList = ES_DataSourceBLL.GetList();
            return View();
        }
        /// <summary>
        /// 选择模版
        /// </summary>
        /// <returns></returns>
        public ActionResult StepTmp()
        {
            if (!ES_DtDesignAclBLL.IsAdmin(BaseInfo.UserModel) && !ES_SesLogBLL.CheckDataAnalysis(BaseInfo.UserModel))
            {
                ViewBag.Msg = LangHelper.GetString("R65536");
                return View(@"~/Views/Help/Msg.cshtml");
            }

            ViewBag.ZNodes = ES_BITableBLL.GetZNode(BaseInfo.UserModel, null);
            ViewBag.User = BaseInfo.UserModel;
            return View();
        }
        /// <summary>
        /// 选择字段
        /// </summary>
        /// <returns></returns>
        public ActionResult StepTmpFld()
        {
            if (!ES_DtDesignAclBLL.IsAdmin(BaseInfo.UserModel) && !ES_SesLogBLL.CheckDataAnalysis(BaseInfo.UserModel))
            {
                ViewBag.Msg = LangHelper.GetString("R65536");
                return View(@"~/Views/Help/Msg.cshtml");
            }

            // The table to pick fields from comes from the tableId request value, converted by
            // ConvertHelper.ToInt32.
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            ViewBag.BITable = ES_BITableBLL.Get(new ES_BITableModel()
            {
                TableId = tableId,
            });
            ViewBag.User = BaseInfo.UserModel;
            return View();
        }
        /// <summary>
        /// 版本说明
        /// </summary>
        /// <returns></returns>
        public ActionResult About()
        {
            ViewBag.Message = LangHelper.GetString("R65002");
            return View();
        }

        /// <summary>
        /// 分享页
        /// </summary>
        /// <returns></returns>
        public ActionResult Share()
        {
            // GetRequest runs before any request values are read.
            GetRequest();
            var token = ConvertHelper.ToString(Request["key"]);
            var pwd = ConvertHelper.ToString(Request["sharePwd"]);
            if (string.IsNullOrEmpty(token))
            {
                ViewBag.Msg = LangHelper.GetString("R65838", "链接不存在或已过期");
                return View(@"~/Views/Help/Msg.cshtml");
            }

            // The decrypted token must be a query-style string; an empty result is treated the
            // same as a missing link.
            var param = DBHelper.DecryptSM4(token, "");
            if (string.IsNullOrEmpty(param))
            {
                ViewBag.Msg = LangHelper.GetString("R65838", "链接不存在或已过期");
                return View(@"~/Views/Help/Msg.cshtml");
            }

            // Only position matters: the value after '=' in the first pair is the board id and in
            // the second the app id, so "a=5&b=2" gives board 5 and app 2.
            var ps = param.Split('&');
            int boardId = int.Parse(ps[0].Split('=')[1]);
            int appId = int.Parse(ps[1].Split('=')[1]);
            var m = ES_SesLogBLL.GetByCache();
            // With no cached session, a share-only record is built with user id -99, IsShare set
            // and a two-hour expiry. It is encrypted as JSON and saved under UpFiles/Temp as user_
            // plus the session id.
            if (m == null)
            {
                m = new ES_SesLogModel();
                m.AuthTokenExpire = DateTime.Now.AddHours(2);
                m.AppId = appId;
                m.UserId = -99;
                m.IsShare = true;
                var httpContext = GetHttpContext();
                var filePath = httpContext.ServerMapPath("~/UpFiles/Temp/");
                if (!Directory.Exists(filePath))
                {
                    FileHelper.CreateDirectory(filePath);
                }
                var sessonId = httpContext.Session.GetSessionID();
                var content = EncryptHelper.EncryptMessage(ConvertHelper.ToJson(m));
                FileHelper.UpdateFile(filePath + "user_" + sessonId, content);
            }
            var b = ES_BIDashBoardBLL.Get(new ES_BIDashBoardModel()
            {
                ObjId = boardId
            });
            if (b == null)
            {
                ViewBag.Msg = LangHelper.GetString("R65274");
                return View(@"~/Views/Help/Msg.cshtml");
            }
            if (!b.SharePublish)
            {
                ViewBag.Msg = LangHelper.GetString("R65838", "链接不存在或已过期");
                return View(@"~/Views/Help/Msg.cshtml");
            }
            // 1900-01-01 marks a share with no expiry. Otherwise the comparison is against today's
            // date at midnight, so a link still opens on its expiry day.
            if (b.ShareExpDate != new DateTime(1900, 1, 1))
            {
                if (b.ShareExpDate < DateTime.Now.Date)
                {
                    ViewBag.Msg = LangHelper.GetString("R65838", "链接不存在或已过期");
                    return View(@"~/Views/Help/Msg.cshtml");
                }
            }

            // A protected board with no password supplied shows the password form and passes the
            // token back, so the form can resubmit the same key.
            if (!string.IsNullOrEmpty(b.SharePwd) && string.IsNullOrEmpty(pwd))
            {
                ViewBag.Key = token;
                return View("SharePwd");
            }
            // The stored password is kept encrypted, so the entered one is encrypted the same way
            // and the two results are compared.
            if (!string.IsNullOrEmpty(b.SharePwd) && b.SharePwd != DBHelper.EncryptSM4_2(pwd, "<share-password-key>"))
            {
                ViewBag.Msg = LangHelper.GetString("R65525", "密码错误");
                ViewBag.Key = token;
                return View("SharePwd");
            }

            var clist = ES_BIComponentBLL.GetList(new ES_BIComponentModel()
            {
                ObjId = boardId
            }, true);

            ViewBag.Board = b;
            ViewBag.ComponentList = clist;
            ViewBag.IsShare = "1";
            ViewBag.LinkageList = ES_BILinkageBLL.GetListByObjId(boardId);

            // For share sessions the board's entry becomes the comma-joined component ids, e.g.
            // components 3 and 7 give "3,7". Repeat visits overwrite the entry rather than append
            // to it.
            if (m.IsShare)
            {
                if (!m.ShareCIds.ContainsKey(boardId))
                {
                    m.ShareCIds.Add(boardId, "");
                }
                m.ShareCIds[boardId] = string.Join(",", clist.Select(o => o.CId.ToString()));
            }

            return View("Board");
        }
    }
}
