/*
 * Serves test pages that run calls through StateManager.wxApiCaller and show the returned text.
 * Many actions pass their own name, read by reflection, to GetResult, which hands it to CallByName
 * and renders the shared GetResult view, so renaming such an action changes the call it makes. The
 * other actions set a caption or site path and render their own views, and TestWxLink forwards
 * verification parameters to the WxApi controller.
 */
using System;
using System.Reflection;
using System.Web;
using System.Web.Mvc;
using ObmeNix.Models;

namespace ObmeNix.Controllers
{
    public class TestWxApiController : _BaseController
    {
        public TestWxApiController() : base(false)
        {
        }

        public ActionResult Index()
        {
            return View();
        }
        
        #region 接口测试
        /// <summary>
        /// Here MethodBase.GetCurrentMethod().Name yields "GetAccessToken", so the action's own
        /// name is what selects the call.
        /// </summary>
        public ActionResult GetAccessToken() { return GetResult(MethodBase.GetCurrentMethod().Name); }
        #endregion

        #region 菜单
        public ActionResult GetMenu() { return GetResult(MethodBase.GetCurrentMethod().Name); }
        public ActionResult CreateMenuTest() { return GetResult(MethodBase.GetCurrentMethod().Name); }
        #endregion

        #region 素材管理
        public ActionResult GetMaterialCount()
        {
            return GetResult(MethodBase.GetCurrentMethod().Name);
        }

        public ActionResult GetMaterialList()
        {
            return GetResult(MethodBase.GetCurrentMethod().Name);
        }
        #endregion

        #region 事件推送
        public ActionResult ReceiveMenuEvent()
        {
            // The link is the path from Log.Instance() with the http scheme prefixed.
            var siteUrl = "http://" + Log.Instance().Path;
            this.ViewBag.siteUrl = MethodBase.GetCurrentMethod().Name;
            this.ViewBag.representLink = siteUrl;
            return View();
        }
        #endregion

        #region 账号管理
        public ActionResult GetMenuInfoTest() { return GetResult(MethodBase.GetCurrentMethod().Name); }
        #endregion

        #region 用户管理
        /// <summary>
        /// 获取关注该公众号的所有用户的openid编号字符串数组，通过 ‘|’ 字符分隔
        /// </summary>
        public ActionResult GetUsers() { return GetResult(MethodBase.GetCurrentMethod().Name); }
        /// <summary>
        /// 获取关注该公众号的某个用户的详细信息
        /// </summary>
        [HttpGet]
        public ActionResult GetUserInfo()
        {
            this.ViewBag.captionName = MethodBase.GetCurrentMethod().Name;
            return View();
        }
        /// <summary>
        /// 获取某个用户的信息
        /// </summary>
        [HttpPost]
        public ActionResult GetUserInfo(ObmeNix.Models.UserInfo user)
        {
            this.ViewBag.captionName = MethodBase.GetCurrentMethod().Name;
            // When binding fails, the form is shown again with only the caption set, and no API
            // call is made.
            if (!ModelState.IsValid)
                return View();
            this.ViewBag.resultInfo =
                StateManager.wxApiCaller.GetUserInfo(openId: user.OpenId);
            return View();
        }
        #endregion

        #region 接收信息

        [HttpGet]
        public ActionResult ReceiveMsg()
        {
            this.ViewBag.captionName = MethodBase.GetCurrentMethod().Name;
            string appPath = System.Web.HttpRuntime.AppDomainAppVirtualPath;
            // AppDomainAppVirtualPath is "/" at the site root and, for example, "/app" under a
            // virtual directory; the slash is added only in the second case, giving "/app/" and
            // avoiding "//".
            if (appPath != "/")
            {
                appPath = appPath + "/";
            }
            this.ViewBag.webSite = appPath;//取得一个应用程序的虚拟目录
            return View();
        }
        [HttpPost]
        public ActionResult TestWxLink(string signature, string timestamp, string nonce, string echostr = "")
        {
            // The redirect makes the browser send a GET to WxApi/Index with the four values in the
            // query string; echostr is empty when it isn't posted.
            return RedirectToAction("Index", "WxApi",
                new { signature = signature, timestamp = timestamp, nonce = nonce, echostr = echostr });
        }
        #endregion
        public ActionResult Todo() { return View(); }

        #region 辅助

        /// <summary>
        /// Stores whatever CallByName returns, and renders the common GetResult view rather than
        /// one named after the action.
        /// </summary>
        ActionResult GetResult(string methodName)
        {
            this.ViewBag.captionName = methodName;
            var resultString = StateManager.wxApiCaller.CallByName(methodName);
            this.ViewBag.resultInfo = resultString;
            return View("GetResult");
        }
        #endregion
    }
}
