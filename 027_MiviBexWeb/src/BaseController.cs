/*
 * Base for MVC controllers that loads the current session into BaseInfo before every action. When
 * no session is found, a non-exempt page is sent to the help message with err107 instead of
 * running the action. BaseInfo and the controller's StartTime reach views through ViewBag, and
 * BaseAuthController adds the AuthMvc filter on top of this check.
 */
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Linq;
using System.Web;
using System.Web.Mvc;

namespace MiviBex.Web
{
    public class BaseController : _Controller
    {
        public BaseModel BaseInfo { get; private set;}

        public int UserID { get { return BaseInfo == null ? 0 : BaseInfo.UID; } }
        public string Token { get { return BaseInfo == null ? "" : BaseInfo.Token; } }

        /// <summary>
        /// 初始化访问令牌基础参数
        /// </summary>
        public void InitBaseParam(HttpRequestBase req)
        {
            // Same lookup order as the API base: the cache first, then a QZToken from any
            // collection the request indexer searches (query string, form, cookies, server
            // variables).
            ES_SesLogModel model = ES_SesLogBLL.GetByCache();
            if (model == null && req["QZToken"] != null)
            {
                model = ES_SesLogBLL.GetByAuthToken(req["QZToken"].ToString());
            }
            BaseInfo = new BaseModel { UID = model == null ? 0 : model.UserId,
                Token = model == null ? ConvertHelper.ToString(req["QZToken"]) : model.AuthToken.SafeToString(),
                Platform = ConvertHelper.ToInt32(req["Platform"]),
                UserModel = model };
        }

        /// <summary>
        /// 从请求中获取请求对象
        /// </summary>
        /// <returns></returns>
        protected new HttpRequestBase GetRequest()
        {
            return this.HttpContext.Request;
        }

        /// <summary>
        /// Set when the controller instance is built, and shown to views as ViewBag.StartTime.
        /// </summary>
        public DateTime StartTime = DateTime.Now;
        
        /// <summary>
        /// Action前的处理
        /// </summary>
        /// <param name="filterContext"></param>
        protected override void OnActionExecuting(ActionExecutingContext filterContext)
        {
            HttpRequestBase req = filterContext.HttpContext.Request;

            this.InitBaseParam(req); //init token param

            // The match is a substring test on the lowercased path only, so any path
            // containing login, account or about gets through, and so does Help/Msg, where this check
            // sends the user. The query string is not considered.
            if (this.BaseInfo.UserModel == null
              && !req.Url.AbsolutePath.ToLower().Contains("login")
              && !req.Url.AbsolutePath.ToLower().Contains("account")
              && !req.Url.AbsolutePath.ToLower().Contains("about")
              && !req.Url.AbsolutePath.ToLower().Contains("/home/share")
              && !req.Url.AbsolutePath.ToLower().Contains("/help/msg"))
            {
                // The script navigates the top-level window, so a page loaded in a frame leaves
                // it; Response.End then stops output so the action and its view do not run.
                filterContext.HttpContext.Response.Write("<script>window.top.location.href='../Help/Msg?code=" + ErrCode.err107 + "&url=../Account/Login';</script>");
                filterContext.HttpContext.Response.End();
                return;
            }

            ViewBag.BaseInfo = this.BaseInfo;
            ViewBag.StartTime = this.StartTime;
            
            base.OnActionExecuting(filterContext);
        }
    }
    [AuthMvcAttribute()]
    public class BaseAuthController : BaseController
    { }
}
