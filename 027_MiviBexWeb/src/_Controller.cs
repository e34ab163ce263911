/*
 * Base MVC controller that exposes the static HttpContext.Current and its HttpRequest;
 * BaseController hides GetRequest with a version that returns the MVC request wrapper.
 */
using System.Web;
using System.Web.Mvc;

namespace MiviBex.Web
{
    public class _Controller : Controller
    {
        /// <summary>
        /// 获取请求对象
        /// </summary>
        /// <returns></returns>
        public HttpRequest GetRequest()
        {
            return System.Web.HttpContext.Current.Request;
        }
        /// <summary>
        /// 获取当前HTTP上下文
        /// </summary>
        /// <returns></returns>
        public HttpContext GetHttpContext()
        {
            return System.Web.HttpContext.Current;
        }
    }
}
