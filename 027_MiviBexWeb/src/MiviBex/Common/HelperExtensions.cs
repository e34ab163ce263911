using System.Web.Mvc;

namespace MiviBex.Common
{
    /// <summary>
    /// View helpers that wrap UrlHelper and HtmlHelper.
    /// </summary>
    public static class HelperExtensions
    {
        /// <summary>
        /// 解决View层无法使用Action名称的问题；
        /// </summary>
        /// <param name="helper"></param>
        /// <param name="action"></param>
        /// <param name="controller"></param>
        /// <returns></returns>
        public static string Action2(this UrlHelper helper, string action, string controller)
        {
            // Same result as Url.Action.
            return helper.Action(action, controller);
        }
        /// <summary>
        /// 解决输出字符串进行HMTL编码的问题；
        /// </summary>
        /// <param name="helper"></param>
        /// <param name="val"></param>
        /// <returns></returns>
        public static string Raw2(this HtmlHelper<object> helper, string val)
        {
            return val;
        }
    }
}
