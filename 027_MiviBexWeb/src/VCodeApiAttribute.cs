/*
 * Web API action filter that compares the form's VCode with the vcode stored in session, ignoring
 * case and surrounding spaces. When they differ or either is missing, it answers err103 instead of
 * running the action. It also logs exceptions thrown by the action.
 */
using MiviBex.Common;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;

namespace MiviBex.Web
{
    public class VCodeApiAttribute : ActionFilterAttribute
    {
        private readonly bool _needCheck;
        public VCodeApiAttribute(bool needCheck = true)
        { _needCheck = needCheck; }

        public override void OnActionExecuting(HttpActionContext actionContext)
        {
            base.OnActionExecuting(actionContext);

            //查看是否需要检查验证码,默认需要检查
            if (!_needCheck) return;

            var context = System.Web.HttpContext.Current;
            //从session中获取事先已生成好的验证码
            var vcode = (string)context.Session["vcode"];
            // Removed before comparing, so each stored code serves only one attempt, right or
            // wrong.
            context.Session.Remove("vcode");
            var fo = context.Request.Form;
            if (fo["VCode"] == null || vcode == null || fo["VCode"].Trim().ToLower() != vcode.Trim().ToLower())
            {
                actionContext.Response = new RetInfo(ErrCode.err103).ToResMsg();
            }
        }

        public override void OnActionExecuted(System.Web.Http.Filters.HttpActionExecutedContext filterContext)
        {
            if (filterContext.Exception != null)
            {
                LogHelper.Error(filterContext.Exception.ToString());
            }

            base.OnActionExecuted(filterContext);
        }
    }
}
