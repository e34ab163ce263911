/*
 * Static helpers for an ASP.NET MVC site. They read, write and expire named cookies, and wrap
 * WebRequest for GET, POST and file download. They also resolve the application's root URL and the
 * current database name, convert ES* tables and fields into Rt* lists, and emit a session-ID
 * Set-Cookie header with a SameSite attribute. Cookie getters read Request.Cookies while setters
 * and removers write Response.Cookies, so a value set during a request is seen by the getters only
 * on the next request. The database name falls back from the session's connection state, to the
 * first entry of the qz_db cookie, to the server default.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web.Mvc;
using System.IO;
using System.Web;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using EsWeb.Utility;
using System.Net.Sockets;
using EsWeb;

namespace EsWeb.Models
{
    public static class WebUtility
    {
        /// <summary>
        /// The cookie name SetAspSessionIdCookie copies from.
        /// </summary>
        internal const string ASPNET_COOKIE_ID = "ASP.NET_SessionId";

        /// <summary>
        /// Creates a persistent cookie that expires expireAfterHours after server local time, with
        /// no path or domain set.
        /// </summary>
        public static void SetCookie(Controller controller, string key, string value, int expireAfterHours = 24)
        {
            HttpCookie cookie = new HttpCookie(key, value);
            cookie.Expires = DateTime.Now.AddHours(expireAfterHours );
            controller.ControllerContext.HttpContext.Response.Cookies.Add(cookie);
        }

        /// <summary>
        /// Acts only if the browser sent the cookie. It is sent back with yesterday's expiry so the
        /// browser discards it; a missing key does nothing.
        /// </summary>
        public static void RemoveCookie(Controller controller, string key)
        {
            if (controller.ControllerContext.HttpContext.Request.Cookies.AllKeys.Contains(key))
            {
                HttpCookie myCookie = controller.ControllerContext.HttpContext.Request.Cookies[key];
                myCookie.Expires = DateTime.Now.AddDays(-1);
                controller.ControllerContext.HttpContext.Response.Cookies.Add(myCookie);
            }
        }

        /// <summary>
        /// Returns physicalPath relative to the application's physical root. With root "C:\site\"
        /// and "C:\site\chart\a.jpg" the result is "chart/a.jpg".
        /// </summary>
        public static string ToVirtualPath(this string physicalPath)
        {
            string path = Util.MapPath("~/");
           
            Uri u = new Uri(path,true);
            Uri u2 = new Uri(physicalPath, true);
            Uri tUri = u.MakeRelativeUri(u2);
           
           
            return tUri.ToString();
        }

        /// <summary>
        /// Returns "" when the browser did not send the key.
        /// </summary>
        public static string GetCookie(Controller controller, string key)
        {
            string result = "";
            if (controller.ControllerContext.HttpContext.Request.Cookies.AllKeys.Contains(key))
            {
                HttpCookie myCookie = controller.ControllerContext.HttpContext.Request.Cookies[key];
                result = myCookie.Value;
            }
            
            return result;
        }

        /// <summary>
        /// These wrappers fix the cookie names, so each getter, setter and remover pair must use
        /// the same literal (qzu, qzopenid, dormero_sk, qz_appserver, qz_db).
        /// </summary>
        public static string GetUserCookie(Controller controller)
        {
           return GetCookie(controller, "qzu");
        }

        public static string GetOpenIdCookie(Controller controller)
        {
            return GetCookie(controller, "qzopenid");
        }


		public static void SetOpenIdCookie(Controller controller, string val)
        {
            SetCookie(controller, "qzopenid", val, 24);
        }

        public static void SetUserCookie(Controller controller, string userKey)
        {
            SetCookie(controller, "qzu", userKey, 24);
        }

        public static void SetSessionCookie(Controller controller, string sessionKey)
        {
            SetCookie(controller, "dormero_sk", sessionKey, 24);
        }

        public static void SetAppServerCookie(Controller controller, string appServer)
        {
            SetCookie(controller, "qz_appserver", appServer, 24);
        }

        public static void SetDbCookie(Controller controller, string db)
        {
            SetCookie(controller, "qz_db", db, 24);
        }

        public static string GetAppServerCookie(Controller controller)
        {
            return GetCookie(controller, "qz_appserver");
        }

        public static string GetDbCookie(Controller controller)
        {
            return GetCookie(controller, "qz_db");
        }

        public static void RemoveAppServerCookie(Controller controller)
        {
            RemoveCookie(controller, "qz_appserver");
        }

        public static void RemoveDbCookie(Controller controller)
        {
            RemoveCookie(controller, "qz_db");
        }

        ///
        /// 用于支持共享session
        /// 将aspnet 的sessionId写入cookie。
        /// 在aspx页面要注意判断有qz_aspsessionid的cookie才进行转值到session .
        /// 并loadCookie(需要做一个OnPageLoad的接口)
        /// 
        public static void SetAspSessionIdCookie(this Controller controller)
        {
            // Reads the incoming ASP.NET session cookie. If it comes back null or empty, no copy
            // is written.
            string id = controller.Request.GetCookie(ASPNET_COOKIE_ID);
            if (string.IsNullOrEmpty(id)) return;
            SetCookie(controller, "qz_aspsessionid", id, 24);
        }

        public static void RemoveAspSessionIdCookie(Controller controller)
        {
            RemoveCookie(controller, "qz_aspsessionid");
        }

        public static void RemoveSessionCookie(Controller controller, string sessionKey)
        {
            RemoveCookie(controller, "dormero_sk");
        }


        public static string GetSessionCookie(Controller controller)
        {
            return GetCookie(controller, "dormero_sk");
        }


        /// <summary>
        /// All three POST overloads differ only in content type and go through SendPostHttpRequest.
        /// </summary>
        public static string PostData(ref CESError err,string url, string data)
        {
            return SendPostHttpRequest(ref err, url, "application/x-www-form-urlencoded", data) ;
        }

        public static string PostJsonData(ref CESError err,string url, string data)
        {
            return SendPostHttpRequest(ref err, url, "application/json", data);
        }

        public static string PostData(ref CESError err,string url, string contentType, string data)
        {
            return SendPostHttpRequest(ref err, url, contentType, data);
        }

        /// <summary>
        /// GET一个过来
        /// </summary>
        /// <param name="url"></param>
        /// <returns></returns>
        public static string GetData(ref CESError err,string url)
        {
            try
            {
                return SendGetHttpRequest(url, "application/x-www-form-urlencoded");
            }
            catch (Exception e)
            {
                err.SetError(e);
                return "";
            }
            
        }

        private static string SendPostHttpRequest(ref CESError err ,string url, string contentType, string requestData)
        {
            string responseString = string.Empty;
            // Clears any earlier error so that err reflects only this call.
            err.Reset();


            try {
                try
                {
                    // This sets TLS 1.2 for the whole process through ServicePointManager,
                    // affecting later requests too. A platform that rejects it is ignored.
                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                }
                catch (Exception) { 
                }

                System.Net.WebRequest req = System.Net.WebRequest.Create(url);
                req.Method = "POST";
                byte[] sendData = null;
                req.ContentType = contentType;

                // The body is UTF-8, and ContentLength is set from the byte count before the
                // stream is opened.
                sendData = System.Text.Encoding.UTF8.GetBytes(requestData);
                req.ContentLength = sendData.Length;
                using (Stream streamOut = req.GetRequestStream()) {
                    streamOut.Write(sendData, 0, sendData.Length);
                }


                using (System.Net.WebResponse reps = req.GetResponse()) {
                    if (reps != null)
                    {
                        using (Stream streamIn = reps.GetResponseStream())
                        {
                            using (StreamReader reader = new StreamReader(streamIn, System.Text.Encoding.UTF8))
                            {
                                responseString = reader.ReadToEnd();
                            }
                        }

                    }
                }
            }
            catch (System.Net.WebException e)
            {
                // The server's error body replaces the exception message when there is one. Only
                // ProtocolError, an HTTP error status, becomes err plus an empty return. Timeouts,
                // DNS failures and other statuses are rethrown to the caller.
                string responseError = e.Message;
                if (e.Response != null)
                {
                    using (System.Net.HttpWebResponse er = (System.Net.HttpWebResponse)e.Response)
                    {
                        using (Stream streamIn = er.GetResponseStream())
                        {
                            using (StreamReader reader = new StreamReader(streamIn))
                            {
                                responseError = reader.ReadToEnd();
                            }
                        }
                    }
                }
                if (e.Status != WebExceptionStatus.ProtocolError) throw;
                
                err.SetError(responseError);

                return "";

            }


            return responseString;


        }

        /// <summary>
        /// Has no error handling of its own; exceptions surface through GetData.
        /// </summary>
        private static string SendGetHttpRequest(string url, string contentType)
        {
            try
            {
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            }
            catch (Exception) { 
            }

            System.Net.WebRequest req = System.Net.WebRequest.Create(url);
            req.Method = "GET";
            req.ContentType = contentType;
            // The proxy applies only when a ProxyServer is configured; otherwise the default proxy
            // settings remain.
            if (StateManager.ServerInfo.ProxyServer != "")
            {
                //代理服务器   
                System.Net.WebProxy proxy = GetProxy();
                req.Proxy = proxy;  
            }

            string responseString = string.Empty;
            using (System.Net.WebResponse reps = req.GetResponse())
            {
                if (reps != null)
                {
                    using (Stream streamIn = reps.GetResponseStream())
                    {
                        using (StreamReader reader = new StreamReader(streamIn, System.Text.Encoding.UTF8))
                        {
                            responseString = reader.ReadToEnd();
                        }
                    }

                }
            }

            return responseString;

         
        }

        /// <summary>
        /// Kept in a static field so DownloadFile hands ServicePointManager one delegate instance.
        /// </summary>
        private static System.Net.Security.RemoteCertificateValidationCallback myRemoteCertificateValidationCallback; 
        /// <summary>
        /// 下载文件
        /// </summary>
        /// <param name="url"></param>
        /// <param name="fileSpec"></param>
        /// <returns></returns>
        public static string DownloadFile(string url, string fileSpec)
        {

            string err = "";
            string realUrl = "";

            if (myRemoteCertificateValidationCallback == null)
            {
                myRemoteCertificateValidationCallback = ValidateServerCertificate;
            }
            System.Net.ServicePointManager.ServerCertificateValidationCallback += myRemoteCertificateValidationCallback;
            //采用这种方式可以兼容微信，有https
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            // WebRequest.Create runs outside the try, so a malformed url throws to the caller
            // rather than being returned as a message.
            System.Net.HttpWebRequest req = System.Net.WebRequest.Create(url) as System.Net.HttpWebRequest ;
            req.Method = "GET";
            try {
                // The first GET follows any redirects to learn the final address from ResponseUri.
                // WebClient then downloads from that address, so two requests are made.
                using (System.Net.WebResponse reps = req.GetResponse())
                {
                    System.Net.HttpWebResponse r = (System.Net.HttpWebResponse)reps;
                    realUrl = r.ResponseUri.ToString();
                    System.Net.WebClient myWebClient = new System.Net.WebClient();

                    myWebClient.DownloadFile(realUrl, fileSpec);
                }
            }
            catch (Exception e) {

                err = e.Message;
            }



            // An empty string means success; otherwise it is the exception message.
            return err;
        }
       

    /// <summary>
    /// 取得app的虚拟根目录链接地址
    /// 因为微信调试的需要，不能用字符串操作来完成，比如从Request.URL
    /// 来从字符串上截取，这不靠谱。
    /// 比如微信通过二维码调用，那么request.URL 的网页地址必须要是二维码给出的地址，不能再生成一个地址
    /// 那么既要有虚拟目录，又要不用微信与移动端分开，所以就这样实现吧。
    /// </summary>
    /// <returns></returns>
    public static string GetAppRoot(HttpRequestBase request)
    {
         
       string FullAppPath  =   new Uri(request.Url, request.ApplicationPath).ToString() ;

       if (!FullAppPath.EndsWith("/"))
       {
           FullAppPath += "/";
       }

        return FullAppPath;

    }

    public static string GetDbName(HttpContextBase httpContext)
    {
       
        // Starts from a fresh state when the session has no "conn" entry, so state.db decides the
        // next step.
        CESTypeConnState state = new CESTypeConnState();
        if (httpContext.Session.ContainsKey("conn"))
        {
            state = httpContext.Session.GetConnInfo().m_stateForEsCore3;
        }


        string val = state.db;
        if (string.IsNullOrEmpty(state.db))
        {
            string dbCookie = httpContext.Request.GetCookie("qz_db");

            if (dbCookie != null)
            {

                // The cookie may hold a comma list. Outer commas are trimmed and the first entry
                // is taken: ",db1, db2," becomes "db1, db2", then "db1".
                val = dbCookie.Trim(',');
                if (val.IndexOf(",") > 0)
                {
                    val = val.Substring(0, val.IndexOf(",")).Trim();
                }
            
            
            }

        }


        if (string.IsNullOrEmpty(val))
        {
            // The server-wide default is used when neither session nor cookie produced a name.
            val = StateManager.ServerInfo.Db;
        }

        return val ;
        

    }

    /// <summary>
    /// Short form of BOTable.AddField. Only name, alias, type, length and key flag come from the
    /// caller; every other argument is a fixed value.
    /// </summary>
    public static void AddField(this BOTable tbl , string fldName, string fldAlias, CLDBCommon.ESDataTypes  dataType, int strLen, bool isPk)
    {
        tbl.AddField(fldName, dataType, "", fldAlias, strLen, isPk, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);


    }

    public static RtTable ToRtTable(this ESRtTable tbl)
    {
        return new RtTable(tbl);
    }

    /// <summary>
    /// Keeps enumeration order; an empty collection gives an empty list.
    /// </summary>
    public static List<RtFld> ToRtFldList(this ESRtFields flds)
    {

        List<RtFld> ret = new List<RtFld>();
        foreach (ESRtField f in flds)
        {
            ret.Add(new RtFld(f));
        }
        return ret;

    }

    public static List<RtTable> ToRtTableList(this ESRtTables tbls)
    {

        List<RtTable> ret = new List<RtTable>();
        foreach (ESRtTable t in tbls)
        {
            ret.Add(new RtTable(t));
        }
        return ret;

    }

     


 
    /// <summary>
    /// Linear scan that returns the first field whose FldId matches, or "" if none does.
    /// </summary>
    public static string GetFldNameByFldId(this cESQry qry,int id)
   {
      foreach (cESQryFld fld in qry.Flds)
      {
          if(fld.FldId == id ) return fld.FldName ;
      } 
      return "" ;
   } 

    /// <summary>
    /// Credentials are attached only when ProxyUser is non-empty; ProxyPwd and ProxyDomain are used
    /// only then.
    /// </summary>
    private static System.Net.WebProxy GetProxy()
    {
        System.Net.WebProxy proxy = new System.Net.WebProxy(StateManager.ServerInfo.ProxyServer, StateManager.ServerInfo.ProxyPort);

        if (StateManager.ServerInfo.ProxyUser != "")
        {
            proxy.Credentials = new System.Net.NetworkCredential(StateManager.ServerInfo.ProxyUser, StateManager.ServerInfo.ProxyPwd, StateManager.ServerInfo.ProxyDomain);
            
        }

        return proxy;


    }





    /// <summary>
    /// Adds a raw Set-Cookie header that re-issues the session ID with SameSite and Secure
    /// attributes. It uses the path of the qz_db response cookie if one is being set, else "/". The
    /// result looks like "ASP.NET_SessionId=abc; path=/; SameSite=None; Secure".
    /// </summary>
    public static void SetCookieSameSite(HttpContextBase context, SameSiteMode sameSite = SameSiteMode.None)
    {
        //如果只设置cookie的某个付，经测试无法删除旧的cookie。
        //而且如果删除，会有递归错误。
        //可以通过重写 sessionid 这个  值来实现

        string cookieDbPath = context.Response.Cookies.AllKeys.Contains("qz_db") ? context.Response.Cookies["qz_db"].Path : "/";

        string strSameSite = "";
        switch (sameSite) {
            case SameSiteMode.None:
                strSameSite = "SameSite=None;";
                break;
            case SameSiteMode.Lax:
                strSameSite = "SameSite=Lax;";
                break ;
            case SameSiteMode.Strict:
                strSameSite = "SameSite=Strict;";
                break;
            // Any mode other than Lax or Strict is written as SameSite=None.
            default:
                strSameSite = "SameSite=None;";
                break;

        }

        string strSessionId = context.Session.Contents.SessionID;

        // With no session ID no header is added.
        if (!string.IsNullOrEmpty(strSessionId))
        {           
            string sessionCookieStr = "ASP.NET_SessionId=" + strSessionId + 
                "; path=" + cookieDbPath + "; " + strSameSite + " Secure";

            context.Response.Headers.Add("set-cookie", sessionCookieStr);

        }

    }

    /// <summary>
    /// Same logic as the HttpContextBase overload, applied to the controller's context; both must
    /// be changed together.
    /// </summary>
    public static void SetCookieSameSite(EsWeb.Controllers.BaseController controller, SameSiteMode sameSite = SameSiteMode.None)
    {
        string cookieDbPath = controller.ControllerContext.HttpContext.Response.Cookies.AllKeys.Contains("qz_db") ? controller.ControllerContext.HttpContext.Response.Cookies["qz_db"].Path : "/";

        string strSameSite = "";
        switch (sameSite)
        {
            case SameSiteMode.None:
                strSameSite = "SameSite=None;";
                break;
            case SameSiteMode.Lax:
                strSameSite = "SameSite=Lax;";
                break;
            case SameSiteMode.Strict:
                strSameSite = "SameSite=Strict;";
                break;
            default:
                strSameSite = "SameSite=None;";
                break;

        }

        string strSessionId = controller.Session.Contents.SessionID;

        if (!string.IsNullOrEmpty(strSessionId))
        {
            string sessionCookieStr = "ASP.NET_SessionId=" + strSessionId +
                "; path=" + cookieDbPath + "; " + strSameSite + " Secure";

            controller.ControllerContext.HttpContext.Response.Headers.Add("set-cookie", sessionCookieStr);


        }

    }

    /// <summary>
    /// Accepts a server certificate only when there are no SSL policy errors.
    /// </summary>
    private static bool ValidateServerCertificate(object sender, X509Certificate cert, X509Chain chain, SslPolicyErrors sslPolicyErrors)
    {
        return sslPolicyErrors == SslPolicyErrors.None;
    }

    }
}
