/*
 * Extension methods that give session, request, response, cookie and socket objects a common set
 * of short accessors. Session values are cast straight from the session store, and typed
 * dictionaries are created and stored on first use. A static queue keyed by session id holds
 * actions that other threads add; SaveToSes runs them later on a thread that has the session. The
 * attribute helpers read controller and action attributes to decide whether a request needs no
 * login and which roles it requires.
 */
using EsWeb.Models;
using EsWeb.Utility.Im;
using SameSiteMode = EsWeb.Models.SameSiteMode;
using Fleck;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.Linq;
using System.Web;
using EsWeb.Utility.ESWebCore;
using System.Net.Http;
using System.Web.Http.Controllers;
using System.IO;
using System.Web.Mvc;

namespace EsWeb.Utility
{
    public static class Extensions
    {
        public static void Set(this HttpSessionStateBase session, string key, object obj)
        {
            session.SetObj(key, obj);
        }

        /// <summary>
        /// The create flag passed to GetObj does not change its result; GetObj always casts the
        /// stored value.
        /// </summary>
        public static T Get<T>(this HttpSessionStateBase session, string key)
        {
            return session.GetObj<T>(key, true);
        }

        public static ConnInfo GetConnInfo(this HttpSessionStateBase session, bool create = false)
        {
            return session.GetObj<ConnInfo>("thisConn", create);
        }

        public static void SetConnInfo(this HttpSessionStateBase session, ConnInfo connInfo)
        {
            session.SetObj("thisConn", connInfo);
        }

        public static Dictionary<string, MbSessionData> GetMbForms(this HttpSessionStateBase session)
        {
            // A missing entry casts to null, so a new empty dictionary is stored and returned.
            // Later changes to it are seen through the session because the session holds the same
            // instance.
            var forms = session.GetObj<Dictionary<string, MbSessionData>>("forms", true);
            if (forms == null)
            {
                forms = new Dictionary<string, MbSessionData>();
                session.SetMbForms(forms);
            }
            return forms;
        }

        public static void SetMbForms(this HttpSessionStateBase session, Dictionary<string, MbSessionData> forms)
        {
            session.SetObj("forms", forms);
        }

        public static Dictionary<string, EsWeb.Utility.ESWebCore.SessionCaseBook> GetCaseBooks(this HttpSessionStateBase session, bool create = true, bool upd = false)
        {
            // Returns null when nothing is stored and create is false.
            Dictionary<string, EsWeb.Utility.ESWebCore.SessionCaseBook> bks = session.GetObj<Dictionary<string, EsWeb.Utility.ESWebCore.SessionCaseBook>>("ESRepcases", true);
            if (bks == null && create)
            {
                bks = new Dictionary<string, SessionCaseBook>();
                session.SetCaseBooks(bks);
            }
            return bks;
        }


        /// <summary>
        /// Appends generic arguments in brackets, recursively: List&lt;int&gt; gives
        /// "List`1[Int32]", and Dictionary&lt;string,List&lt;int&gt;&gt; gives
        /// "Dictionary`2[String,List`1[Int32]]", because Type.Name keeps the backtick arity.
        /// </summary>
        public static string GetShortName(this Type type)
        {
            var name = type.Name;
            var genericArguments = type.IsGenericType
                ? "[" + string.Join(",", type.GetGenericArguments().Select(t => t.GetShortName())) + "]"
                : "";

            return name + genericArguments;
        }


        // Hack to put things into session from a background thread.
        public static ConcurrentDictionary<string, List<Action>> _saveToSes = new ConcurrentDictionary<string, List<Action>>();
        /// <summary>
        /// Queues an action under the session id. A new list is built by the add factory without a
        /// lock because no other thread can see it yet. An existing list is locked so that it is
        /// not changed while SaveToSes copies it.
        /// </summary>
        private static void _addUpdateAct(HttpSessionStateBase session, Action act)
        {
            var id = session.Id();
            _saveToSes.AddOrUpdate(session.Id(),
                dummy =>
                {
                    var acts = new List<Action>();
                    acts.Add(act);
                    return acts;
                },
                (dummy, acts) =>
                {
                    lock (acts) acts.Add(act);
                    return acts;
                });
        }

        public static void SaveToSes(this HttpSessionStateBase session)
        {
            var id = session.Id();
            List<Action> acts = null;
            // The list is copied and cleared under the lock, and the actions run outside it. Other
            // threads can then keep queuing while the actions run, and actions added during the
            // run wait for the next call.
            if (_saveToSes.TryGetValue(id, out acts))
            {
                List<Action> l;
                lock (acts)
                {
                    l = acts.ToList();
                    acts.Clear();
                }
                foreach (var act in l) act();
            }

        }

        public static void SetUpdCaseBook(this HttpSessionStateBase session, string kk, EsWeb.Utility.ESWebCore.SessionCaseBook bk)
        {

        }

        public static void RemoveCaseBook(this HttpSessionStateBase session, string kk)
        {
            // Passes create true, so the dictionary always exists here and Remove on an unknown
            // key just returns false.
            var bks = session.GetCaseBooks(true, false);
            bks.Remove(kk);
        }

        public static SessionCaseBook GetCaseBook(this HttpSessionStateBase session, string kk)
        {
            SessionCaseBook bk = null;
            var bks = session.GetCaseBooks(true, false);
            if (!bks.TryGetValue(kk, out bk))
            {
                return null;
            }
            return bk;
        }

        public static void SetCaseBooks(this HttpSessionStateBase session, Dictionary<string, SessionCaseBook> bks)
        {
            session.SetObj("ESRepcases", bks);
        }

        public static void SetCaseBook(this HttpSessionStateBase session, string kk, SessionCaseBook bk, bool upd = false)
        {
            // Assigning by key adds a new entry or replaces the one already there; no
            // duplicate-key error is raised.
            var bks = session.GetCaseBooks(true, false);

            bks[kk] = bk;
        }



        public static string Id(this HttpSessionStateBase session)
        {
            return session.SessionID;
        }

        /// <summary>
        /// A key stored with a null value counts as absent.
        /// </summary>
        public static bool ContainsKey(this HttpSessionStateBase session, string key)
        {
            return session[key] != null;
        }

        public static string GetString(this HttpSessionStateBase session, string key)
        {
            return session[key] as string;
        }

        public static void SetString(this HttpSessionStateBase session, string key, string val)
        {
            session[key] = val;
        }

        public static void SetInt32(this HttpSessionStateBase session, string key, int val)
        {
            session[key] = val;
        }

        public static int GetInt32(this HttpSessionStateBase session, string key, int defaultVal = 0)
        {
            // Unboxing cast: a stored value that is not an int throws InvalidCastException.
            if (session[key] != null)
            {
                return (int)session[key];
            }
            return defaultVal;
        }

        public static T GetObj<T>(this HttpSessionStateBase session, string key, bool create = true)
        {
            // For a value-type T, a missing key gives null, and the cast throws.
            return (T)session[key];
        }

        public static void SetObj(this HttpSessionStateBase session, string key, object val)
        {
            session[key] = val;
        }

        public static string Get(this HttpRequestBase request, string key)
        {
            // Form takes precedence over the query string; an empty string is returned when
            // neither has the key, so callers cannot tell missing from empty.
            string val = request.Form[key];
            if (val == null)
            {
                val = request.QueryString[key];
            }
            if (val != null)
            {
                return val;
            }
            return string.Empty;
        }

        public static bool IsSet(this HttpRequestBase request, string key)
        {
            // Unlike Get, this tells a key present with an empty value from a missing one.
            return (request.Form.ContainsKey(key) || request.QueryString.ContainsKey(key));
        }

        public static string GetUserHostAddress(this HttpRequestBase request)
        {
            return request.UserHostAddress;
        }

        public static string GetUserHostName(this HttpRequestBase request)
        {
            return request.UserHostName;
        }

        public static string GetHost(this HttpRequestBase request)
        {
            return request.ServerVariables["Http_Host"];
        }

        public static string GetDisplayUrl(this HttpRequestBase request)
        {
            return request.Url.ToString();
        }

        public static HttpRequestBase GetRequest(this HttpContextBase ctx)
        {
            return ctx.Request;
        }

        public static string Url(this HttpRequestBase request)
        {
            return request.Url.ToString();
        }

        public static string AbsoluteUri(this HttpRequestBase request)
        {
            return request.Url.AbsoluteUri;
        }

        public static string GetReferrerAbsolutePath(this HttpRequestBase request)
        {
            return request.UrlReferrer.AbsolutePath;
        }

        /// <summary>
        /// Parts are joined with "/" and added after a single "/", e.g. "/" with ("Home","Index") gives
        /// "/Home/Index"; with no parts the application path is returned as it is.
        /// </summary>
        public static string ApplicationPath(this HttpRequestBase request, params string[] parts)
        {
            return parts.Length == 0 ? request.ApplicationPath : request.ApplicationPath.TrimEnd('/') + "/" + String.Join("/", parts);
        }

        public static bool ContainsKey(this NameValueCollection form, string name)
        {
            return form.AllKeys.Contains(name);
        }

        public static NameValueCollection ToNameValueCollection(this NameValueCollection form)
        {
            // Do nothing
            return form;
        }

        public static string Addr(this IWebSocketConnection socket)
        {
            // Produces "ip:port" of the remote end of the WebSocket.
            return socket.ConnectionInfo.ClientIpAddress + ":" + socket.ConnectionInfo.ClientPort;
        }

        public static Stream OpenReadStream(this HttpPostedFileBase file)
        {
            return file.InputStream;
        }

        public static string GetPath(this HttpRequestBase request)
        {
            return request.Path;
        }

        public static HttpContextBase GetHttpContext(this HttpRequestBase request)
        {
            return request.RequestContext.HttpContext;
        }

        public static string UserAgent(this HttpRequestBase request)
        {
            return request.UserAgent;
        }

        public static HttpFileCollectionBase GetFiles(this HttpRequestBase request)
        {
            return request.Files;
        }

        public static void CopyTo(this HttpPostedFileBase file, MemoryStream ms)
        {
            file.InputStream.CopyTo(ms);
        }

        public static HttpPostedFileBase GetFile(this HttpRequestBase request, int index)
        {
            // Returns null for any index at or past Count, e.g. index 1 with one file.
            if(request.Files.Count < index + 1)
            {
                return null;
            }

            return request.Files[index];
        }

        public static string GetCookie(this HttpRequestBase request, string name)
        {
            var cookie = request.Cookies.Get(name);
            if (cookie != null)
            {
                return cookie.Value;
            }

            return null;
        }
        
        public static void AppendCookie(this HttpResponseBase Response, string name, string value, DateTime expires)
        {
            var cookies = Response.Cookies;
            // Set replaces a response cookie of the same name rather than adding a second one.
            cookies.Set(new HttpCookie(name, value) { Expires = expires });
        }

        public static void AppendCookie(this HttpResponseBase Response, string name, string value, string path)
        {
            var cookies = Response.Cookies;
            cookies.Set(new HttpCookie(name, value) { Path = path });
        }


        public static void AppendCookie(this HttpResponseBase Response, string name, string value)
        {
            Response.Cookies.Set(new HttpCookie(name, value));
        }


        public static bool ContainsKey(this HttpCookieCollection cookies, string name)
        {
            return cookies.AllKeys.Contains(name);
        }
        
        public static string GetHeader(this HttpRequestBase request, string name)
        {
            return request.Headers[name];
        }

        public static string GetHeader(this HttpRequestMessage request, string name)
        {
            // A FastCGI host hands a header on with '-' where its name has '_' (ESServer_access_token).
            IEnumerable<string> values;
            // Example: "ESServer_access_token" is retried as "ESServer-access-token". If neither
            // name is present, GetValues throws InvalidOperationException.
            if (!request.Headers.TryGetValues(name, out values)) name = name.Replace('_', '-');
            return request.Headers.GetValues(name).FirstOrDefault();
        }

        public static string[] QueryKeys(this HttpRequestBase request)
        {
            return request.QueryString.AllKeys;
        }

        public static string GetQuery(this HttpRequestBase request, string name)
        {
            return request.QueryString[name];
        }

        public static string GetReferer(this HttpRequestBase request)
        {
            // Returns null when the request has no Referer header.
            if (request.UrlReferrer == null) return null;
            return request.UrlReferrer.ToString();
        }

        public static long Length(this HttpPostedFileBase file)
        {
            return file.ContentLength;
        }

        public static string GetActionName(this HttpControllerContext context)
        {
            // Runs the configured action selector on the context, so the name is the action
            // routing would pick.
            return System.Web.Http.ServicesExtensions.GetActionSelector(context.Configuration.Services).SelectAction(context).ActionName;
        }

        public static HttpContextBase GetHttpContext(this AuthorizationContext context)
        {
            return context.RequestContext.HttpContext;
        }

        /// <summary>
        /// AllowAnonymousAttribute counts on the controller or the action, but VisitorAttribute is
        /// looked for on the action only.
        /// </summary>
        public static bool AllowAnonymous(this ActionDescriptor actionDescriptor)
        {
            if (actionDescriptor.ControllerDescriptor.GetCustomAttributes(typeof(AllowAnonymousAttribute), true).Length > 0)
                return true;
            if (actionDescriptor.GetCustomAttributes(typeof(AllowAnonymousAttribute), true).Length > 0)
                return true;
            if (actionDescriptor.GetCustomAttributes(typeof(VisitorAttribute), true).Length > 0)
                return true;
            return false;
        }

        public static string GetRoles(this ActionDescriptor actionDescriptor)
        {
            var roles = "";

            // Roles build up from controller attributes and then action attributes. A Clear
            // attribute throws away everything gathered so far, including controller roles when it
            // sits on the action. Example: controller "A" and action "B" give "A,B"; an action "B"
            // with Clear gives "B".
            foreach(AuthAttribute a in actionDescriptor.ControllerDescriptor.GetCustomAttributes(typeof(AuthAttribute), true))
            {
                if (a.Clear == false)
                {
                    roles = roles + "," + a.Roles;
                }
                else
                {
                    roles = a.Roles;
                }
            }
            foreach (AuthAttribute a in actionDescriptor.GetCustomAttributes(typeof(AuthAttribute), true))
            {
                if(a.Clear == false)
                {
                    roles = roles + "," + a.Roles;
                }
                else
                {
                    roles = a.Roles;
                }
            }
            // Removes the empty pieces left by the leading comma or by blank Roles values;
            // duplicate role names are kept.
            roles = string.Join(",", roles.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
            return roles;
        }
    }

    /// <summary>
    /// Holder for cookie path, expiry and SameSite mode; no code shown here reads it.
    /// </summary>
    public class CookieOptions
    {
        public string Path { get; set; }
        public DateTimeOffset Expires { get; set; }
        public SameSiteMode SameSite { get; set; }
    }

}
