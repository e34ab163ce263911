/*
 * Writes, reads and expires browser cookies through HttpContext.Current. AddCookie URL-encodes
 * values and GetCookie URL-decodes them, so the two stay symmetric. DeleteCookie expires a cookie
 * by sending an empty replacement dated a day back, while RemoveCookie only drops a cookie queued
 * on the outgoing response. DeleteCookieLoginInfo applies DeleteCookie to the fixed login cookie
 * name.
 */
using System;
using System.Collections.Generic;
using System.Web;

namespace MiviBex.Common
{
    public class CookieHelper
    {
        private static string cookieLogin = "CookieLogin";

        /// <summary>
        /// 添加Cookie
        /// </summary>
        public static void AddCookie(string cookieName, object obj, int minute = 20, string domain = "/")
        {
            string val = ConvertHelper.ToString(obj);
            // val is a string, so overload resolution picks the string overload and this call does
            // not recurse.
            AddCookie(cookieName, val, minute, domain);
        }

        /// <summary>
        /// 添加Cookie
        /// </summary>
        public static void AddCookie(string cookieName, string val, int minute, string domain = "/")
        {
            HttpCookie cookie = new HttpCookie(cookieName);
            // The default "/" leaves Domain unset, so the cookie stays bound to the issuing host.
            if (!string.IsNullOrEmpty(domain) && domain != "/")
            {
                cookie.Domain = domain;
            }
            cookie.Value = HttpUtility.UrlEncode(val); ;
            // Minutes count from server local time; zero or a negative value gives an already
            // expired cookie.
            cookie.Expires = DateTime.Now.AddMinutes(minute);
            HttpContext.Current.Response.Cookies.Add(cookie);
        }

        /// <summary>
        /// 获取Cookie
        /// </summary>
        public static string GetCookie(string cookieName)
        {
            HttpCookie cookie = null;
            try
            {
                cookie = HttpContext.Current.Request.Cookies[cookieName];
                // A missing cookie and a blank value both return string.Empty.
                if (cookie == null || string.IsNullOrWhiteSpace(cookie.Value))
                {
                    return string.Empty;
                }
                return HttpUtility.UrlDecode(cookie.Value);
            }
            catch (Exception ex)
            {
                LogHelper.Error("获取CookieName:", ex);
            }
            return string.Empty;
        }
        /// <summary>
        /// 删除Cookie
        /// </summary>
        public static void DeleteCookie(string cookieName)
        {
            HttpCookie cookie = new HttpCookie(cookieName);
            cookie.Domain = "";
            cookie.Value = "";
            cookie.Expires = DateTime.Now.AddDays(-1);
            HttpContext.Current.Response.Cookies.Add(cookie);
        }
        /// <summary>
        ///清除cookie
        /// </summary>
        public static void RemoveCookie(string cookieName)
        {
            // Touches only this response's collection; a cookie already stored by the browser is
            // unaffected.
            HttpContext.Current.Response.Cookies.Remove(cookieName);
        }

        /// <summary>
        /// 退出登录
        /// </summary>
        public static void DeleteCookieLoginInfo()
        {
            CookieHelper.DeleteCookie(cookieLogin);
        }
    }
}
