/*
 * MVC twin of the API captcha filter, with the same one-use, case-insensitive session vcode check,
 * but a mismatch redirects to the login page. Exceptions thrown by the action are logged.
 */
using MiviBex.Common;
using System.Web.Mvc;

namespace MiviBex.Web
{
    public class VCodeMvcAttribute : ActionFilterAttribute
    {
        private readonly bool _needCheck;
        public VCodeMvcAttribute(bool needCheck = true)
        { _needCheck = needCheck; }

        public override void OnActionExecuting(ActionExecutingContext filterContext)
        {
            base.OnActionExecuting(filterContext);

            //查看是否需要检查验证码,默认需要检查
            if (!_needCheck) return;

            var context = System.Web.HttpContext.Current;
            //从session中获取事先已生成好的验证码
            var vcode = (string)context.Session["vcode"];
            // Removed before checking, so a failed post needs a freshly generated code.
            context.Session.Remove("vcode");
            var fo = context.Request.Form;
            // For example, a stored "aB3k" matches a posted " AB3K "; a missing VCode field or
            // session value always fails.
            if (fo["VCode"] == null || vcode == null || fo["VCode"].Trim().ToLower() != vcode.Trim().ToLower())
            {
                filterContext.Result = new RedirectResult("../Account/Login");
            }
        }

        public override void OnActionExecuted(ActionExecutedContext filterContext)
        {
            if (filterContext.Exception != null)
            {
                LogHelper.Error(filterContext.Exception.ToString());
            }

            base.OnActionExecuted(filterContext);
        }
    }
}
