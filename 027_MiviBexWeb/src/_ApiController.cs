/*
 * Base Web API controller that gives derived controllers the static HttpContext.Current and its
 * request, which the AuthApi and captcha filters also read.
 */
using System.Web;
using System.Web.Http;

namespace MiviBex.Web
{
    public class _ApiController : ApiController
    {
        /// <summary>
        /// 获取请求对象
        /// </summary>
        /// <returns></returns>
        public HttpRequest GetRequest()
        {
            return HttpContext.Current.Request;
        }
        /// <summary>
        /// 获取当前HTTP上下文
        /// </summary>
        /// <returns></returns>
        public HttpContext GetHttpContext()
        {
            return HttpContext.Current;
        }
    }
}
