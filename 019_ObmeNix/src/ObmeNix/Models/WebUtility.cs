/*
 * Static helpers for the web controllers. They read and rewrite appSettings, and set, read and
 * expire named cookies. They send HTTP GET and POST requests that report failures through a
 * CESError instead of throwing, and download files only from hosts that resolve to public
 * addresses. They also build the application root URL, pick the current database name, and convert
 * ES runtime collections into RtTable and RtFld lists. The named cookie accessors are thin
 * wrappers over SetCookie, GetCookie and RemoveCookie with fixed cookie names, so GetDbName can
 * read the same "DbCookie" that SetDbCookie writes. Several helpers need an active request
 * context.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Net;
using ESBasic;
using ESBasic.ObjectManagement;
using System.IO;
using System.Configuration;
using BriroDor;
using Newtonsoft.Json;
using BriroDor;
using System.Security.Cryptography;
using System.Web.UI;
using ICSharpCode.SharpZipLib.Tar;
using System.Web.Configuration;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Data;
using System.Dynamic;
using System.Web.Mvc;
using System.Security.Policy;
using CLDBCommon;
using ESWeb10;

namespace ObmeNix.Models
{
    // 微网站辅助类
    public static class WebUtility
    {

        #region Utility

        /// <summary>
        /// 读取配置开关
        /// </summary>
        /// <param name="name">KEY</param>
        /// <returns>值</returns>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string ReadSetting(string name,string dft="")
        {
            // A missing key and a key set to an empty string are treated the same, so
            // ReadSetting("x", "5") yields "5" in both cases.
            string val = "";
            if (ConfigurationManager.AppSettings[name] != null)
            {
                val = ConfigurationManager.AppSettings[name].ToString();
            }
            if (val == "")
            {
                return dft;
            }
            return val;
        }

        /// <summary>
        /// 改写配置开关
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void WriteSetting(string name, string value)
        {
            // Opens the web.config for the current request's application path, so this only works
            // while HttpContext.Current is set.
            var config = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration
                (System.Web.HttpContext.Current.Request.ApplicationPath);
            var section = (AppSettingsSection)config.GetSection("appSettings");
            // Adds the key when it is absent and otherwise overwrites its value, so calling twice
            // with the same name leaves a single entry.
            if (section.Settings[name] == null)
            {
                section.Settings.Add(name, value);
            }
            else
            {
                section.Settings[name].Value = value;
            }

            // Writes the file to disk; ASP.NET normally restarts the application when web.config
            // changes, which drops in-process state such as in-memory sessions.
            config.Save();
        }
        #endregion

        #region Cookie

        /// <summary>
        /// 通用设置
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void SetCookie(Controller controller, string key, string value, int expireAfterHours = 24)
        {
            // The cookie is added only to the response, so GetCookie sees the new value on a later
            // request, after the browser sends it back.
            var cookie = new HttpCookie(key, value);
            // The expiry is local server time plus expireAfterHours; with the default of 24, the
            // cookie lasts one day from now.
            cookie.Expires = DateTime.Now.AddHours(expireAfterHours);
            controller.ControllerContext.HttpContext.Response.Cookies.Add(cookie);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void RemoveCookie(Controller controller, string key)
        {
            // Only a cookie the browser actually sent can be expired; when the key is absent from
            // the request, nothing is written.
            if (controller.ControllerContext.HttpContext.Request.Cookies.AllKeys.Contains(key))
            {
                HttpCookie cookie = controller.ControllerContext.HttpContext.Request.Cookies[key];
                // Re-sending the request cookie with an expiry one day in the past tells the
                // browser to delete it.
                cookie.Expires = DateTime.Now.AddDays(-1);
                controller.ControllerContext.HttpContext.Response.Cookies.Add(cookie);
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string GetCookie(Controller controller, string key)
        {
            // Returns "" when the request has no such cookie, so callers cannot tell an absent
            // cookie from an empty one.
            string val = "";
            if (controller.ControllerContext.HttpContext.Request.Cookies.AllKeys.Contains(key))
            {
                HttpCookie cookie = controller.ControllerContext.HttpContext.Request.Cookies[key];
                val=cookie.Value;
            }
            return val;
        }

        /// <summary>
        /// The named accessors below pair up by cookie name, for example SetDbCookie and
        /// GetDbCookie both use "DbCookie", which GetDbName also reads directly.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string GetUserCookie(Controller controller)
        {
            return GetCookie(controller, "userCookie");
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string GetOpenIdCookie(Controller controller)
        {
            return GetCookie(controller, "openIdCookie");
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void SetOpenIdCookie(Controller controller, string val)
        {
            SetCookie(controller, "openIdCookie", val);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void SetUserCookie(Controller controller, string userKey)
        {
            SetCookie(controller, "userCookie", userKey);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void SetSessionCookie(Controller controller, string sessionKey)
        {
            SetCookie(controller, "sessionCookie", sessionKey);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void SetAppServerCookie(Controller controller, string appServer)
        {
            SetCookie(controller, "AppServerCookie", appServer);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void SetDbCookie(Controller controller, string db)
        {
            SetCookie(controller, "DbCookie", db);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string GetAppServerCookie(Controller controller)
        {
            return GetCookie(controller, "AppServerCookie");
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string GetDbCookie(Controller controller)
        {
            return GetCookie(controller, "DbCookie");
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void RemoveAppServerCookie(Controller controller)
        {
            RemoveCookie(controller, "AppServerCookie");
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void RemoveDbCookie(Controller controller)
        {
            RemoveCookie(controller, "DbCookie");
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void RemoveSessionCookie(Controller controller, string sessionKey)
        {
            RemoveCookie(controller, "sessionCookie");
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string GetSessionCookie(Controller controller)
        {
            return GetCookie(controller, "sessionCookie");
        }

        #endregion

        #region HttpRequest

        /// <summary>
        /// Sends data unchanged as the UTF-8 form body, so it must already be URL-encoded, e.g.
        /// "a=1&amp;b=x%20y".
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string PostData(ref CESError err, string url, string data)
        {
            return SendPostHttpRequest(ref err, url, "application/x-www-form-urlencoded", data);
        }

        /// <summary>
        /// Follows the same path as PostData, but the body is labelled application/json and the
        /// caller supplies the serialized JSON text.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string PostJsonData(ref CESError err, string url, string data)
        {
            return SendPostHttpRequest(ref err, url, "application/json", data);
        }

        /// <summary>
        /// SendGetHttpRequest throws on network or HTTP errors; this wrapper turns that into an
        /// error on err and an empty result.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string GetData(ref CESError err, string url)
        {
            try
            {
                return SendGetHttpRequest(url, "application/x-www-form-urlencoded");
            }
            catch (Exception e)
            {
                err.SetError(e, (int)CESEnum_ErrCode.SystemException, CESEnum_ErrType.APIThrow);
                return "";
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static string SendPostHttpRequest(ref CESError err, string url, string contentType, string requestData)
        {
            string respContent = string.Empty;

            // err is cleared first so that afterwards it reflects only this request; a failure
            // sets it and returns "", which looks like an empty body unless err is checked.
            err.Reset();
            try
            {
                WebRequest req = WebRequest.Create(url);
                req.Method = "POST";
                byte[] sentData = null;
                req.ContentType = contentType;
                // ContentLength uses the UTF-8 byte count, not the string length: "中" is one char
                // but 3 bytes.
                sentData = System.Text.Encoding.UTF8.GetBytes(requestData);
                req.ContentLength = sentData.Length;
                // The body must be written and the request stream closed before GetResponse is
                // called.
                using (Stream reqStream = req.GetRequestStream())
                {
                    reqStream.Write(sentData, 0, sentData.Length);
                }

                // GetResponse throws WebException for non-success HTTP status codes, so those also
                // end up in the catch below.
                using (WebResponse resp = req.GetResponse())
                {
                    if (resp != null)
                    {
                        using (System.IO.Stream stream = resp.GetResponseStream())
                        {
                            using (System.IO.StreamReader sr = new System.IO.StreamReader(stream
                                            , System.Text.Encoding.UTF8))
                            {
                                respContent = sr.ReadToEnd();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                err.SetError(e, (int)CESEnum_ErrCode.SystemException, CESEnum_ErrType.APIThrow);
                return "";
            }

            return respContent;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static String SendGetHttpRequest(String url, String contentType)
        {
            // Exceptions from this method propagate to the caller; GetData is the caller that
            // catches them.
            WebRequest req = WebRequest.Create(url);
            req.Method = "GET";
            req.ContentType = contentType;
            string respContent = string.Empty;
            using (WebResponse resp = req.GetResponse())
            {
                if (resp != null)
                {
                    using (System.IO.Stream stream = resp.GetResponseStream())
                    {
                        using (System.IO.StreamReader sr = new System.IO.StreamReader(stream
                                        , System.Text.Encoding.UTF8))
                        {
                            respContent = sr.ReadToEnd();
                        }
                    }
                }
            }
            return respContent;
        }

        #endregion

        #region 文件访问

        /// <summary>
        /// 从url下载文件。只下载外部服务器上的文件：地址（及其转向的地址）指向本机或内部网络的，不下载，返回错误
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string DownloadFile(string url, string fileSpec)
        {
            // Returns "" on success, otherwise an error message, so callers test for an empty
            // string.
            string error = "";
            string targetURI = "";

            // ServicePointManager is process-wide, so forcing TLS 1.2 here affects every later
            // request in the application that goes through it.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;


            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(url);
            // A HEAD request follows redirects without fetching the body, so ResponseUri shows the
            // final address before any file is downloaded.
            req.Method = "HEAD";

            try
            {
                // The starting URL is checked before any request is sent; the redirect target is
                // checked again below, because a public host can redirect to an internal one.
                if (!_IsExternalUrl(url))
                    return "不从内部地址下载文件:" + url;
                using (req.GetResponse())
                {
                    HttpWebResponse res = (HttpWebResponse)req.GetResponse();
                    
                    // ResponseUri is the address after redirects; a request to host A that
                    // redirects to host B reports B.
                    targetURI = res.ResponseUri.ToString();
                    if (!_IsExternalUrl(targetURI))
                        return "不从内部地址下载文件:" + targetURI;
                    WebClient oWC = new WebClient();
                    // Downloads from the already checked final address into fileSpec, replacing an
                    // existing file at that path.
                    oWC.DownloadFile(targetURI, fileSpec);
                }
            }
            catch (Exception ee)
            {
                // Errors from DNS lookup, HTTP or file writing come back as message text rather
                // than being thrown.
                error = ee.Message;
            }
            return error;
        }

        /// <summary>http(s)地址，其主机只解析到外部地址（不是本机、内部网络或链路本地地址）</summary>
        private static bool _IsExternalUrl(string url)
        {
            // Only absolute http or https URLs qualify; anything else, such as a file: URL or a
            // relative path, returns false.
            Uri uri;
            if (!Uri.TryCreate(url, UriKind.Absolute, out uri) || (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps))
                return false;
            // Every address the host resolves to must be external, and one internal address
            // rejects the whole URL. An unresolvable host throws here, which DownloadFile reports
            // as an error message.
            foreach (IPAddress ip in Dns.GetHostAddresses(uri.DnsSafeHost))
            {
                // IPv4 addresses wrapped as IPv6 (::ffff:a.b.c.d) are unwrapped so the IPv4 range
                // tests below apply to them.
                IPAddress a = ip.IsIPv4MappedToIPv6 ? ip.MapToIPv4() : ip;
                byte[] b = a.GetAddressBytes();
                if (IPAddress.IsLoopback(a) || a.IsIPv6LinkLocal || a.IsIPv6SiteLocal || a.Equals(IPAddress.IPv6Any) || (b.Length == 16 && (b[0] & 0xFE) == 0xFC)
                    || (b.Length == 4 && (b[0] == 0 || b[0] == 10 || (b[0] == 100 && (b[1] & 0xC0) == 64) || (b[0] == 169 && b[1] == 254)
                        || (b[0] == 172 && (b[1] & 0xF0) == 16) || (b[0] == 192 && b[1] == 168))))
                    return false;
            }
            return true;
        }
        #endregion

        #region 访问应用环境
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string GetAppRoot(HttpRequestBase request)
        {
            // Always builds an http URL from the Host header, whatever scheme the request used.
            string str = "http://" + request.ServerVariables["HTTP_HOST"];
            // When the rewrite header equals "/aspnet_client" (case-insensitive), one fixed host
            // prefix is swapped for a fixed https address; any other host is left as it is.
            if (!string.IsNullOrEmpty(request.ServerVariables["HTTP_X_REWRITE_URL"]) && request.ServerVariables["HTTP_X_REWRITE_URL"].ToLower() == "/aspnet_client")
            {
                if (str.StartsWith("http://demo.example:9000"))
                {
                    str = str.Replace("http://demo.example:9000", "https://www.example");
                }

            }
            str += System.Web.HttpRuntime.AppDomainAppVirtualPath;
            if (!str.EndsWith("/"))
            {
                str += "/";
            }

            return str;
        }

        #endregion

        #region 访问会话

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string GetDbName()
        {
            // Resolution order: the db in the session's stateInfo connection state, then the first
            // entry of the DbCookie cookie, then StateManager.ServerInfo.Db.
            CESTypeConnState st = new CESTypeConnState();
            // Without a stateInfo session entry, st stays a fresh CESTypeConnState, and its empty
            // db sends the lookup on to the cookie.
            if (System.Web.HttpContext.Current.Session["stateInfo"] != null)
                st = ((ESWeb10.ESWeb10.connInfo)System.Web.HttpContext.Current.Session["stateInfo"]).m_stateForEsCore3;

            string db = st.db;
            if (string.IsNullOrEmpty(st.db))
            {
                System.Web.HttpCookie cook = System.Web.HttpContext.Current.Request.Cookies["DbCookie"];
                if (cook != null)
                {
                    // The cookie may hold a comma list: ",db1,db2" trims to "db1,db2", and the
                    // first comma at index 3 cuts it to "db1".
                    db = cook.Value.Trim(',');
                    if (db.IndexOf(",") > 0)
                        db = db.Substring(0, db.IndexOf(",")).Trim();
                }
            }

            // Reached when neither the session nor the cookie gave a name.
            if (string.IsNullOrEmpty(db))
            {
                db = StateManager.ServerInfo.Db;
            }

            return db;
        }
        #endregion

        #region 构造微端台表定义

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void AddField(this BOTable tbl, string fldName, string fldAlias, CLDBCommon.ESDataTypes dataType, int strLen, bool isPk)
        {
            // Forwards to the full BOTable.AddField overload with fixed values for every other
            // argument, so callers supply only name, alias, type, length and key flag.
            tbl.AddField(fldName, dataType, "", fldAlias
                , strLen, isPk, CESEnum_SysId.None, false, "", "", 0, false, true, "", 0, "", "", false, false
                , true, true);
        }

        #endregion

        #region IEDI modules related

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static RtTable ToRtTable(this ESRtTable tbl)
        {
            return new RtTable(tbl);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static List<RtFld> ToRtFldList(this ESRtFields flds)
        {
            // Wraps each field in an RtFld in the collection's order; an empty collection gives an
            // empty list.
            List<RtFld> list = new List<RtFld>();

            foreach (ESRtField fld in flds)
            {
                list.Add(new RtFld(fld));
            }

            return list;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static List<RtTable> ToRtTableList(this ESRtTables tbls)
        {
            // Same pattern for tables: one RtTable per element, in order.
            List<RtTable> list = new List<RtTable>();
            foreach (ESRtTable tbl in tbls)
            {
                list.Add(new RtTable(tbl));
            }

            return list;
        }

        // 按字段Id返回字段名
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string GetFldNameByFldId(this cESQry qry, int id)
        {
            // Linear scan that returns the first field whose FldId matches, or "" when none does.
            foreach (cESQryFld fld in qry.Flds)
            {
                if (fld.FldId == id)
                {
                    return fld.FldName;
                }
            }

            return "";
        }
        #endregion

    }
}
