/*
 * Calls the Feishu open API for one app: it gets a tenant access token from the app id and secret,
 * exchanges an OAuth code for a user access token, sends messages, reads the signed-in user's id
 * and builds JS-API signatures. Init must run first, because every request uses the id and secret
 * it stores. The tokens and the JS-API ticket are kept in instance fields together with their
 * expiry times. SendFsMessage and the ticket lookup depend on the tenant token, and GetUserId
 * depends on the user token. Failures come back as false or empty results, with details kept
 * through SetErr and written to the log.
 */
using System;
using System.Net;
using System.Web;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Data;

namespace EsWeb.Models
{
    public class FsHelper : ESBaseObj, IFsHelper
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// Overwritten by each successful GetTenantAccessToken call and sent as the Bearer header
        /// by SendFsMessage and _GetJsapiTicket.
        /// </summary>
        private string m_sTenantAccessToken = "";
        private DateTime m_dTenantAccessTokenExpire = DateTime.Now;
        /// <summary>
        /// GetUserAccessToken reuses this token while it is non-empty and its expiry is later than
        /// now. The expiry starts at construction time, so a new instance has nothing to reuse.
        /// </summary>
        private string m_sUserAccessToken = "";
        private DateTime m_dUserAccessTokenExpire = DateTime.Now;
        private string m_sFsAppId = "";
        private string m_sFsAppSecret = "";

        /// <summary>
        /// The ticket follows the same reuse rule as the user token, checked in _GetJsapiTicket.
        /// </summary>
        private string m_sJsapiTicket = "";
        private DateTime m_dJsapiTicketExpire = DateTime.Now;

        #region IDingHelper
        /// <summary>
        /// Only stores the credentials; no request is made until a token is needed.
        /// </summary>
        public void Init(string fsAppId, string FsAppSecret)
        {            
            m_sFsAppId = fsAppId;
            m_sFsAppSecret = FsAppSecret;
        }
        
        /// <summary>
        /// Explicit implementation, so the inherited error is also reachable through IFsHelper.
        /// </summary>
        CESError IFsHelper.ErrInfo
        {
            get { return base.ErrInfo; }
        }

        /// <summary>
        /// Posts the stored app id and secret, and on code 0 keeps the token with an expiry of now
        /// plus the returned seconds (7200 gives two hours). Each call makes a fresh request,
        /// because no cached token is checked here.
        /// </summary>
        public bool GetTenantAccessToken(bool getNew = false)
        {
            try
            {
                string url = "https://open.feishu.cn/open-apis/auth/v3/tenant_access_token/internal";

                var postData = new
                {
                    app_id = m_sFsAppId,                    
                    app_secret = m_sFsAppSecret,
                };

                // PostData takes the error object by ref; an empty result counts as failure
                // without further logging.
                string result = WebUtility.PostData(ref m_err, url, @"application/json; charset=utf-8", JsonConvert.SerializeObject(postData));
                if (string.IsNullOrEmpty(result)) return false;

                // 解析结果  
                JObject jo = JObject.Parse(result);
                // The check looks for the text "code" anywhere in the raw reply; a reply without
                // it is logged whole and rejected.
                if (result.Contains("code"))
                {
                    if ((int)jo["code"] == 0)
                    {
                        // 解析并赋值信息                        
                        m_sTenantAccessToken = jo["tenant_access_token"].ToString();
                        int expire_in = (int)jo["expire"];
                        m_dTenantAccessTokenExpire = DateTime.Now.AddSeconds(expire_in);
                        return true;
                    }
                    StateManager.log.log("FsHelper.GetAccessToken出错，Errcode:" + jo["code"].ToString() + ", ErrMsg:" + jo["msg"].ToString());
                    return false;
                }
                StateManager.log.log("FsHelper.GetAccessToken出错，result:" + result);
                return false;
            }
            catch (WebException e)
            {

                string msg = e.Message;
                // When the server sends an error body, it replaces the exception message, so the
                // logged text carries the API's own reply.
                using (HttpWebResponse response = (HttpWebResponse)e.Response)
                {
                    using (Stream s = response.GetResponseStream())
                    {
                        using (StreamReader sr = new StreamReader(s))
                        {
                            msg = sr.ReadToEnd();
                        }
                    }
                }

                // Only HTTP error statuses become error 102 with a false return; other network
                // failures are rethrown to the caller.
                if (e.Status == WebExceptionStatus.ProtocolError)
                {
                    SetErr("获取飞书 Tenant_access_token 出错: " + msg, 102, CESEnum_ErrType.ESWebCore);
                    StateManager.log.log("飞书 Tenant_access_token 出错: " + msg);
                }
                else
                {
                    throw;
                }
                return false;
            }
            catch (Exception e)
            {
                // Any other exception, such as a malformed reply or a missing field in the cast,
                // is recorded as error 102.
                SetErr("获取飞书 Tenant_access_token 出错: " + e.Message, 102, CESEnum_ErrType.ESWebCore);
                StateManager.log.log("飞书 Tenant_access_token 出错: " + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Exchanges an OAuth authorization code for a user access token, unless getNew is false
        /// and the cached token has not expired. The redirect URI is passed through
        /// _BuildRedirectUri first, which strips the code and state parameters that the
        /// authorization redirect added.
        /// </summary>
        public bool GetUserAccessToken(string code, string redirectUri, bool getNew = false)
        {
            if (!getNew && m_sUserAccessToken != "" && m_dUserAccessTokenExpire > DateTime.Now)
                return true;

            try
            {
                string url = "https://open.feishu.cn/open-apis/authen/v2/oauth/token";
                StateManager.log.log("GetUserAccessToken: " + m_sFsAppId + "|" + redirectUri + "|" + _BuildRedirectUri(redirectUri));

                var postData = new
                {
                    grant_type = "authorization_code",
                    app_id = m_sFsAppId,
                    app_secret = m_sFsAppSecret,
                    code = code,
                    redirect_uri = _BuildRedirectUri(redirectUri),
                };

                string result = WebUtility.PostData(ref m_err, url, @"application/json; charset=utf-8", JsonConvert.SerializeObject(postData));
                if (string.IsNullOrEmpty(result))
                {
                    StateManager.log.log("FsHelper.GetUserAccessToken出错。 err :"+m_err);
                    return false;
                }
                // 解析结果  
                JObject jo = JObject.Parse(result);
                // A non-zero code is logged with the error and error_description fields and falls
                // through to the final false; a reply without the text "code" returns false
                // without logging.
                if (result.Contains("code"))
                {
                    if ((int)jo["code"] == 0)
                    {
                        // 解析并赋值信息                        
                        m_sUserAccessToken = jo["access_token"].ToString();
                        // expires_in is in seconds, so the expiry is now plus that many seconds.
                        int expire_in = (int)jo["expires_in"];
                        m_dUserAccessTokenExpire = DateTime.Now.AddSeconds(expire_in);
                        return true;
                    }
                    StateManager.log.log("FsHelper.GetUserAccessToken出错，Errcode:" + jo["error"].ToString() + ", ErrMsg:" + jo["error_description"].ToString());
                }
                else
                {
                    return false;
                }
            }
            catch (WebException e)
            {

                string msg = e.Message;
                using (HttpWebResponse response = (HttpWebResponse)e.Response)
                {
                    using (Stream s = response.GetResponseStream())
                    {
                        using (StreamReader sr = new StreamReader(s))
                        {
                            msg = sr.ReadToEnd();
                        }
                    }
                }

                // As in GetTenantAccessToken, only HTTP error statuses become error 102; other
                // failures are rethrown, and GetUserId catches them and returns an empty result.
                if (e.Status == WebExceptionStatus.ProtocolError)
                {
                    SetErr("获取飞书 user_access_token 出错: " + msg, 102, CESEnum_ErrType.ESWebCore);
                    StateManager.log.log("飞书 user_access_token 出错: " + msg);
                    return false;
                }
                else
                {
                    throw;
                }                
            }
            catch (Exception e)
            {
                SetErr("获取飞书 user_access_token 出错: " + e.Message, 102, CESEnum_ErrType.ESWebCore);
                StateManager.log.log("飞书 user_access_token 出错: " + e.Message);
                return false;
            }

            return false;
        }

        /// <summary>
        /// msg is the complete JSON request body, sent as UTF-8, and the query tells the API to
        /// read the receiver id as a user id. A tenant token is requested first, so each send makes
        /// two calls.
        /// </summary>
        public bool SendFsMessage(string appId, string msg)
        {
            try
            {
                if (!GetTenantAccessToken(false))
                {
                    StateManager.log.log("fail to get accesstoken");
                    return false;
                }

                WebRequest webRequest = WebRequest.Create("https://open.feishu.cn/open-apis/im/v1/messages?receive_id_type=user_id");
                webRequest.Headers.Add("Authorization", "Bearer " + m_sTenantAccessToken);
                webRequest.ContentType = "application/json";
                webRequest.Method = "POST";
                Byte[] byteArr = null;
                byteArr = System.Text.Encoding.UTF8.GetBytes(msg);
                // ContentLength is the byte count after UTF-8 encoding, so a body with two Chinese
                // characters adds six bytes, not two.
                webRequest.ContentLength = byteArr.Length;
                using (var newStream = webRequest.GetRequestStream())
                {
                    newStream.Write(byteArr, 0, byteArr.Length);
                }

                // 获取并解析返回结果
                string result = "";
                using (var httpWebResponse = webRequest.GetResponse())
                {
                    if (httpWebResponse != null)
                    {
                        using (var streamReader = new StreamReader(httpWebResponse.GetResponseStream(), Encoding.UTF8))
                        {
                            result = streamReader.ReadToEnd();
                        }
                    }
                }

                StateManager.log.log(string.Format("Send Message to FeiShu:\r\n {0} \r\n return: {1}", msg, result));

                // 解析result
                int code = 0;
                string sMsg = "";
                // A reply with code 0 counts as success; otherwise the API's code and message
                // become the error.
                _ParseReturnJson(result, out code, out sMsg);
                if (code == 0)
                    return true;
                SetErr(sMsg, code, CESEnum_ErrType.ESWebCore);                
                sMsg = m_err.ToString();
                StateManager.log.log("SendMessage Error: " + m_err.ToString());
                return false;
            }
            catch (WebException e)
            {
                string errMsg = e.Message;
                using (HttpWebResponse response = (HttpWebResponse)e.Response)
                {
                    using (Stream s = response.GetResponseStream())
                    {
                        using (StreamReader sr = new StreamReader(s))
                        {
                            errMsg = sr.ReadToEnd();
                        }
                    }
                }

                // A non-HTTP WebException, including one rethrown by GetTenantAccessToken, is
                // rethrown again from here.
                if (e.Status == WebExceptionStatus.ProtocolError)
                {
                    SetErr("飞书 sendFsMessage 出错: " + errMsg, 102, CESEnum_ErrType.ESWebCore);

                    StateManager.log.log("飞书 sendFsMessage 出错: " + errMsg);
                    return false;
                }
                else
                {
                    throw;
                }
            }
            catch (Exception e)
            {                
                // Other exceptions, such as a reply that is not JSON, set error 102 without
                // logging.
                SetErr("飞书 sendFsMessage 出错: " + e.Message, 102, CESEnum_ErrType.ESWebCore);
                return false;
            }                        
        }

        /// <summary>
        /// Always fetches a fresh user token from the code, since getNew is passed as true, then
        /// reads the user profile with it and returns data.user_id. A non-zero code, an empty reply
        /// or any exception yields "".
        /// </summary>
        public string GetUserId(string code, string redirectUri)
        {
            string result = "";
            try
            { 
                if (!GetUserAccessToken(code, redirectUri, true))
                {
                    StateManager.log.log("fail to get GetUserAccessToken()");
                    return "";
                }

                // The request uses WebRequest's default method, GET, with the user token as Bearer
                // credentials.
                WebRequest webRequest = WebRequest.Create("https://open.feishu.cn/open-apis/authen/v1/user_info");
                webRequest.Headers.Add("Authorization", "Bearer " + m_sUserAccessToken);
                webRequest.ContentType = "application/json";

                using (var httpWebResponse = webRequest.GetResponse())
                {
                    if (httpWebResponse != null)
                    {
                        using (var streamReader = new StreamReader(httpWebResponse.GetResponseStream(), Encoding.UTF8))
                        {
                            result = streamReader.ReadToEnd();
                        }
                    }
                }

                if (string.IsNullOrEmpty(result))
                    return "";

                string userId = "";

                JObject jo = JObject.Parse(result);
                // code is compared as text, so both 0 and "0" in the reply are accepted.
                if (((JValue)jo["code"]).ToString() == "0")
                {
                    jo = JObject.Parse(jo["data"].ToString());
                    userId = ((JValue)jo["user_id"]).ToString();
                }
                return userId;
            }
            catch (Exception e)
            {
                // The raw reply is logged with the error to show what failed to parse.
                StateManager.log.log("Error in FsHelper::GetUserId(): " + e.Message +" result = "+result);
                return "";
            }
        }
        #endregion

        #region JsApi
        /// <summary>
        /// Returns a JSON string: ret -1 when no ticket can be obtained, ret -2 when signing yields
        /// nothing, and otherwise ret 0 with app_id, timestamp, nonce_str and signature.
        /// </summary>
        public string GetJsApiSignature(string url)
        {
            object jsApiData;
            if (!_GetJsapiTicket())
            {
                jsApiData = new
                {
                    ret = -1,
                    msg = m_err.ToString(),
                };
                return JsonConvert.SerializeObject(jsApiData);
            }
            // The timestamp is in milliseconds and the nonce is ten random characters. Both are
            // returned with the signature because they are part of the signed text.
            long timestamp = _GetTimestamp();

            string noncestr = Pubfunc.RandomString(10);
            // Fields are joined in the fixed order ticket, nonce, timestamp, url. For example,
            // ticket T, nonce abc, timestamp 1000 and url u give
            // jsapi_ticket=T&noncestr=abc&timestamp=1000&url=u, which is then hashed.
            string rawStr = "jsapi_ticket=" + m_sJsapiTicket + "&noncestr=" + noncestr
                + "&timestamp=" + timestamp.ToString() + "&url=" + url;
            string sign = _SHA1(rawStr);
            if (sign == "")
            {
                jsApiData = new
                {
                    ret = -2,
                    msg = m_err.ToString(),
                };
                return JsonConvert.SerializeObject(jsApiData);
            }

            jsApiData = new
            {
                ret = 0,
                app_id = m_sFsAppId,
                timestamp = timestamp,
                nonce_str = noncestr,
                signature = sign
            };
            return JsonConvert.SerializeObject(jsApiData);
        }

        /// <summary>
        /// Counts milliseconds from 1970-01-01 using local time, so 1.5 seconds after that instant
        /// gives 1500; the cast cuts off any fraction.
        /// </summary>
        protected static long _GetTimestamp()
        {
            DateTime origin = new DateTime(1970, 1, 1);
            double timestamp = (DateTime.Now - origin).TotalMilliseconds;                        
            return (long)timestamp;
        }

        /// <summary>
        /// Hashes the ASCII bytes of the text with SHA-1 and returns 40 lowercase hex digits;
        /// characters outside ASCII are encoded as '?' before hashing.
        /// </summary>
        protected string _SHA1(string source)
        {
            SHA1 sha1 = new SHA1CryptoServiceProvider();
            ASCIIEncoding enc = new ASCIIEncoding();
            byte[] dataToHash = enc.GetBytes(source);
            byte[] dataHashed = sha1.ComputeHash(dataToHash);
            // BitConverter gives pairs like "0A-1B", and removing the dashes and lowering the case
            // gives "0a1b".
            string sHash = BitConverter.ToString(dataHashed).Replace("-", "").ToLower();
            return sHash;
        }

        /// <summary>
        /// Reuses the cached ticket until it expires; otherwise it gets a tenant token and reads a
        /// new ticket from data.ticket, with its lifetime in seconds from data.expire_in.
        /// Exceptions are not caught here, so they reach the caller of GetJsApiSignature.
        /// </summary>
        private bool _GetJsapiTicket()
        {
            if (m_sJsapiTicket != "" && m_dJsapiTicketExpire > DateTime.Now)
                return true;            
            
            if(!GetTenantAccessToken(false))
                return false;
                       
            WebRequest webRequest = WebRequest.Create("https://open.feishu.cn/open-apis/jssdk/ticket/get");
            webRequest.Headers.Add("Authorization", "Bearer " + m_sTenantAccessToken);            
            webRequest.ContentType = "application/json";

            string result = "";
            using (var httpWebResponse = webRequest.GetResponse())
            {
                if (httpWebResponse != null)
                {
                    using (var streamReader = new StreamReader(httpWebResponse.GetResponseStream(), Encoding.UTF8))
                    {
                        result = streamReader.ReadToEnd();
                    }
                }
            }

            if (string.IsNullOrEmpty(result)) return false;

            JObject joAll = JObject.Parse(result);
            int code = (int)joAll["code"];
            string message = ((JValue)joAll["msg"]).ToString();
            // A non-zero code stores the API's code and message as the error and leaves the cached
            // ticket unchanged.
            if(code != 0)
            {
                SetErr(message, code, CESEnum_ErrType.ESWebCore);
                return false;
            }

            m_sJsapiTicket = JObject.Parse(joAll["data"].ToString())["ticket"].ToString();
            int expire = (int)JObject.Parse(joAll["data"].ToString())["expire_in"];
            m_dJsapiTicketExpire = DateTime.Now.AddSeconds(expire);
            StateManager.log.log("_GetJsapiTicket(): ticket=" + m_sJsapiTicket + "\r\nexpire_in=" + m_dJsapiTicketExpire.ToString());
            return true;
        }

        /// <summary>
        /// 解析返回内容
        /// </summary>
        private void _ParseReturnJson(string result, out int code, out string msg)
        {
            // On code "0" the whole reply is returned as msg. Otherwise the code is parsed to an
            // int and msg takes the msg field, so a code that is not a whole number throws to the
            // caller's catch.
            code = 0;
            msg = "";
            JObject jo = JObject.Parse(result);
            if (((JValue)jo["code"]).ToString() == "0")
            {
                // 解析并赋值信息
                code = 0;
                msg = result;
                return;
            }

            string codeStr = ((JValue)jo["code"]).ToString();
            string message = ((JValue)jo["msg"]).ToString();

            if (codeStr != "0")
            {
                code = int.Parse(codeStr);
                msg = message;
            }
        }
        #endregion

        private string _BuildRedirectUri(string url)
        {
            if (string.IsNullOrEmpty(url))
            {
                return url;
            }

            try
            {
                var uri = new Uri(url);

                // 解析查询参数（保留多值）
                var query = HttpUtility.ParseQueryString(uri.Query);
                query.Remove("code");
                query.Remove("state");

                // 重建 UriBuilder
                var builder = new UriBuilder(uri);

                // 处理查询字符串
                var newQuery = query.ToString();
                // A null query leaves no trailing "?" when code and state were the only
                // parameters.
                builder.Query = string.IsNullOrEmpty(newQuery) ? null : newQuery;

                // 规范化端口
                if ((builder.Scheme == "http" && builder.Port == 80) ||
                    (builder.Scheme == "https" && builder.Port == 443))
                {
                    // Port -1 tells UriBuilder to leave the port out of the text.
                    builder.Port = -1;
                }

                // The rebuilt address keeps each '&' as it is, so "a=1&b=2" is sent as "a=1&b=2".
                string newRedirectUri = builder.ToString();

                return newRedirectUri;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }                       
        }
    }
}
