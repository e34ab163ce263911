/*
 * Calls the WeChat enterprise and public-account HTTP endpoints for one configured app. It caches
 * access tokens and a JS-SDK ticket in fields, exchanges login codes for user ids, sends messages
 * and menus, and creates departments and users. An Init overload or InitMp must run before the
 * calls that read the id, secrets and agent id they store. Each API method first gets a
 * still-valid token, then sends a URL or caller-supplied JSON through WebUtility and reads errcode
 * from the reply; on failure it records the error through SetErr where it can and returns false,
 * "" or -1. Callback URLs and pushed messages are checked and decrypted by a WXBizMsgCrypt
 * instance built by the three-string Init.
 */
using System;
using System.Linq;
using System.Web;
using wxCrypt.Tencent;
using ClESRule;
using Newtonsoft.Json;
using System.Xml;
using System.Security.Cryptography;
using System.Text;

namespace ObmeNix.Models
{
    /// <summary>
    /// All tokens, tickets and settings live in instance fields, so caching is per instance: a new
    /// instance starts with empty caches and fetches fresh values on its first call.
    /// </summary>
    public class WxHelper : ESBaseObj,IWxHelper
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// Only Init(token, encodingAESKey, corpId) builds this; VerifyUrl and GetWxMessage
        /// dereference it, so calling them before that overload throws a NullReferenceException.
        /// </summary>
        WXBizMsgCrypt m_oWxcpt;
        /// <summary>
        /// Token obtained with m_sSecret; GetAccessToken reuses it while it is non-empty and
        /// m_dAccessTokenExpire is still in the future, and the empty start value forces a fetch on
        /// first use.
        /// </summary>
        string m_sAccessToken = "";
        DateTime m_dAccessTokenExpire = DateTime.Now;
        /// <summary>
        /// Sent as corpid to the enterprise endpoints, but also as appid for the public-account
        /// token, the mini-program session call and the appId returned by GetJsApiSignature.
        /// </summary>
        string m_sCorpId = "";
        string m_sSecret = "";
        /// <summary>
        /// Compared with cstMpAgentId to choose between the two URL families in GetAccessToken and
        /// _GetJsapiTicket.
        /// </summary>
        int m_iAgentId;

        /// <summary>
        /// Only an agent id equal to this value switches to the public-account token and ticket
        /// URLs; any other value uses the enterprise ones.
        /// </summary>
        const int cstMpAgentId = 9999999; //服务号
        const int cstMiniAgentId = 9999998; //小程序

        string m_sAdminSecret = ""; //通讯录管理员获取access_token,必须与agent对应的secret不同 4.8日 在应用里测试的时候 管理员的通讯录secret要填在应用里的secret才可以用
        /// <summary>
        /// Separate cache from m_sAccessToken: the department and user methods use this token,
        /// which is fetched with m_sAdminSecret.
        /// </summary>
        string m_sAdminAccessToken = "";
        DateTime m_dAdminAccessTokenExpire = DateTime.Now;

        /// <summary>
        /// Cached by _GetJsapiTicket with its own expiry, which is independent of the access
        /// token's expiry.
        /// </summary>
        string m_sJsapiTicket = "";

        /// <summary>
        /// Only GetOpenId reads this value, and only InitMp sets it.
        /// </summary>
        string m_sWxMpAppId = "";

        DateTime m_dJsapiTicketExpire = DateTime.Now;

        /// <summary>
        /// Explicit interface implementation that hands the base error object to callers holding an
        /// IWxHelper.
        /// </summary>
        CESError IWxHelper.ErrInfo
        {
            get
            {
                return base.ErrInfo;
            }
        }

        /// <summary>
        /// Overwrites m_sSecret, which the three-argument Init also sets; whichever runs last
        /// decides the secret that every token and openid call uses.
        /// </summary>
        public void InitMp(string wxMpAppId, string secret)
        {
            m_sWxMpAppId = wxMpAppId;
            m_sSecret = secret;
        }
        /// <summary>
        /// The three values go unchanged to WXBizMsgCrypt, which uses them to check signatures and
        /// decrypt payloads for VerifyUrl and GetWxMessage.
        /// </summary>
        public void Init(string token,string encodingAESKey,string corpId)
        {
            m_oWxcpt = new WXBizMsgCrypt(token,encodingAESKey, corpId);
        }
        /// <summary>
        /// secret[0] becomes the app secret and secret[1] the admin secret, so the array needs at
        /// least two elements; a shorter one throws IndexOutOfRangeException.
        /// </summary>
        public void Init(string corpId, string[] secret, int agentId)
        {
            m_sCorpId = corpId;
            m_sSecret = secret[0];
            m_sAdminSecret = secret[1];
            m_iAgentId = agentId;
        }
        /// <summary>
        /// Returns the library's result code unchanged; rtnEchostr is reset first, so it stays
        /// empty unless the library fills it.
        /// </summary>
        public int VerifyUrl(string msgSig, string timestamp, string nonce, string echostr, out string rtnEchostr)
        {
            int ret = 0;
            rtnEchostr = "";
            ret = m_oWxcpt.VerifyURL(msgSig, timestamp, nonce, echostr, ref rtnEchostr);
            return ret;
        }

        /// <summary>
        /// getNew=true skips the cache and always requests a new token. On success the expiry is
        /// now plus expires_in seconds: expires_in 7200 read at 10:00 keeps the token until 12:00,
        /// and calls inside that window return true without a request.
        /// </summary>
        public bool GetAccessToken(bool getNew=false)
        {
            if (!getNew && m_sAccessToken!="" && m_dAccessTokenExpire>DateTime.Now)
            {
                return true;
            }
            try
            {
                string sUrl = "";
                if (m_iAgentId != cstMpAgentId)
                {
                    sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/gettoken?corpid={m_sCorpId}&corpsecret={m_sSecret}";
                }
                else
                {
                    sUrl = $"https://api.weixin.qq.com/cgi-bin/token?grant_type=client_credential&appid={m_sCorpId}&secret={m_sSecret}";
                }
                // The shared error object is passed by reference to WebUtility; an empty or null
                // reply returns false without calling SetErr here.
                string result = WebUtility.GetData(ref m_err, sUrl);
                if (string.IsNullOrEmpty(result))
                {
                    return false;
                }
                var jObj = Newtonsoft.Json.Linq.JObject.Parse(result);
                int iExpire;
                // This is a text search for the errcode key. A reply that has the key must carry 0
                // to be accepted, while a reply without it is read as success and must then hold
                // access_token and expires_in.
                if (result.Contains("\"errcode\""))
                {
                    if ((int)jObj["errcode"] == 0)
                    {
                        m_sAccessToken = jObj["access_token"].ToString();
                        iExpire = (int)jObj["expires_in"];
                        m_dAccessTokenExpire = DateTime.Now.AddSeconds(iExpire);
                    }
                    else
                    {
                        StateManager.log.log("GetAccessToken出错 errcode="+ jObj["errcode"].ToString()+" errmsg="+ jObj["errmsg"].ToString());
                        return false;
                    }
                }
                else
                {
                    // If access_token or expires_in is missing here, the cast or ToString throws
                    // and the catch below records the error.
                    m_sAccessToken = jObj["access_token"].ToString();
                    iExpire = (int)jObj["expires_in"];
                    m_dAccessTokenExpire = DateTime.Now.AddSeconds(iExpire);
                }
                
                return true;
            }
            catch(Exception err)
            {
                // Request failures, parse errors and missing fields all end here, so exceptions
                // inside the try reach the caller as false, with the message in ErrInfo.
                SetErr("错误：获取AccessToken获取失败 。" + err.Message, 102, CESEnum_ErrType.THIRD_PARTY);
                return false;
            }
        }

        /// <summary>
        /// Same cache pattern as GetAccessToken, but it always calls the enterprise endpoint with
        /// m_sAdminSecret and requires errcode: a reply without it throws on the int cast and ends
        /// in the catch.
        /// </summary>
        public bool GetAdminAccessToken(bool getNew=false)
        {
            if (!getNew && m_sAdminAccessToken != "" && m_dAdminAccessTokenExpire > DateTime.Now)
            {
                return true;
            }
            try
            {
                string sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/gettoken?corpid={m_sCorpId}&corpsecret={m_sAdminSecret}";
                string result = WebUtility.GetData(ref m_err, sUrl);
                if(string.IsNullOrEmpty(result))
                {
                    return false;
                }
                var jObj = Newtonsoft.Json.Linq.JObject.Parse(result);
                int iExpire;
                if ((int)jObj["errcode"] == 0)
                {
                    m_sAdminAccessToken = jObj["access_token"].ToString();
                    iExpire = (int)jObj["expires_in"];
                    m_dAdminAccessTokenExpire = DateTime.Now.AddSeconds(iExpire);
                }
                else
                {
                    StateManager.log.log("GetAccessToken出错 errcode=" + jObj["errcode"].ToString() + " errmsg=" + jObj["errmsg"].ToString());
                    return false;
                }
                return true;
            }
            catch (Exception err)
            {
                SetErr("错误：获取AdminAccessToken获取失败 。" + err.Message, 102, CESEnum_ErrType.THIRD_PARTY);
                return false;
            }
        }
        /// <summary>
        /// 获取service的用户身份信息 , 此openid与微信openid不相同
        /// UserId和OpenId转换。如果需要将当前成员的OpenId转换为UserId，或者相反，需要调用相应的openid与userid转换接口 （https://open.work.weixin.qq.com/api/doc/90000/90135/90202）
        /// 通过授权码code获取openid
        /// </summary>
        public string GetOpenId(string code)
        {
            try
            {
                // ClearErr runs first so ErrInfo reflects only this call; a reply without openid
                // throws on ToString, and the catch then returns an empty string.
                ClearErr();
                // Uses m_sWxMpAppId from InitMp together with m_sSecret, so InitMp must have run;
                // code is inserted into the query unescaped.
                string sUrl = $"https://api.weixin.qq.com/sns/oauth2/access_token?appid={m_sWxMpAppId}&secret={m_sSecret}&code={code}&grant_type=authorization_code";//获取openid
                string result = WebUtility.GetData(ref m_err, sUrl);
                if(string.IsNullOrEmpty(result))
                {
                    return "";
                }
                var jObj = Newtonsoft.Json.Linq.JObject.Parse(result);
                return jObj["openid"].ToString();
            }
            catch (Exception err)
            {
                SetErr("错误：获取openid失败 。" + err.Message, 172, CESEnum_ErrType.THIRD_PARTY);
            }
            return "";
        }

        /// <summary>
        /// 获取service的用户身份信息 , 此openid与微信openid不相同
        /// UserId和OpenId转换。如果需要将当前成员的OpenId转换为UserId，或者相反，需要调用相应的openid与userid转换接口 （https://open.work.weixin.qq.com/api/doc/90000/90135/90202）
        /// </summary>
        public string GetMiniProgramOpenId(string code)
        {
            try
            {
                ClearErr();
                // Unlike GetOpenId, this call uses m_sCorpId as the app id, so the mini-program id
                // has to be passed to Init as corpId.
                string sUrl = $"https://api.weixin.qq.com/sns/jscode2session?appid={m_sCorpId}&secret={m_sSecret}&js_code={code}&grant_type=authorization_code";//获取openid
                string result = WebUtility.GetData(ref m_err, sUrl);
                if (string.IsNullOrEmpty(result))
                {
                    return "";
                }
                var jObj = Newtonsoft.Json.Linq.JObject.Parse(result);
                return jObj["openid"].ToString();
            }
            catch (Exception err)
            {
                SetErr("错误：获取小程序openid失败 。" + err.Message, 172, CESEnum_ErrType.THIRD_PARTY);
            }
            return "";
        }


        /// <summary>
        /// Exchanges an enterprise OAuth code for the member id using the cached app token. No try
        /// block surrounds the parse, so a non-JSON reply, or one without errmsg, throws to the
        /// caller.
        /// </summary>
        public string GetUserId(string code)
        {
            if (!GetAccessToken(false))
            {
                return "";
            }
            string sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/user/getuserinfo?access_token={m_sAccessToken}&code={code}";//获取发起操作的用户
            // Only the part before '?' is logged, which keeps the token and the code out of this
            // log line.
            StateManager.log.log("getuserinfo sUrl= "+ sUrl.Split('?')[0]);
            string result = WebUtility.GetData(ref m_err, sUrl);
            StateManager.log.log("getuserinfo result= " + result);
            if(string.IsNullOrEmpty(result))
            {
                return "";
            }
            var jObj = Newtonsoft.Json.Linq.JObject.Parse(result);
            // Success is judged by errmsg being exactly "ok", not by errcode.
            if(jObj["errmsg"].ToString()!= "ok")
            {
                StateManager.log.log("GetOpenId error:" + jObj["errmsg"].ToString());
                return "";
            }
            // The field name is case-sensitive. A reply without "UserId" returns an empty string.
            return jObj["UserId"]?.ToString() ?? "";
        }

        /// <summary>
        /// The agentId parameter goes into the URL instead of m_iAgentId, so the target app is
        /// chosen per call; menus is posted as the body unchanged.
        /// </summary>
        public bool CreateMenu(int agentId, string menus)
        {
            if(!GetAccessToken(false))
            {
                return false;
            }
        string sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/menu/create?access_token={m_sAccessToken}&agentid={agentId}";//应用菜单
            string result = "";
            result = WebUtility.PostData(ref m_err, sUrl, menus);
            
            int errcode = 0;
            string errmsg = "";
            // A reply that is not JSON or has no errcode comes back as -1 with the raw text as
            // errmsg, so it is recorded as a failure too.
            _ParseReturnJson(result, out errcode, out errmsg);
            if (errcode == 0)
            {
                return true;
            }
            SetErr(errmsg, errcode, CESEnum_ErrType.THIRD_PARTY);
            return false;
        }
        /// <summary>
        /// Turns an API reply into errcode and errmsg. Both stay 0 and "" when errcode is "0". Text
        /// that does not parse, or parses without errcode, gives -1 with the whole reply as errmsg.
        /// Any other errcode is parsed to int, so {"errcode":123,"errmsg":"x"} yields 123 and "x".
        /// </summary>
        private void _ParseReturnJson(string result, out int errcode, out string errmsg)
        {
            errcode = 0;
            errmsg = "";
            Newtonsoft.Json.Linq.JObject jObj;
            try
            {
                jObj = Newtonsoft.Json.Linq.JObject.Parse(result);
            }
            catch (Exception)
            {
                errcode = -1;
                errmsg = result;
                return;
            }
            if(jObj["errcode"]==null)
            {
                errcode = -1;
                errmsg = result;
                return;
            }
            string sErrcode = jObj["errcode"].ToString();
            string sErrmsg = jObj["errmsg"].ToString();
            if (sErrcode != "0")
            {
                errcode = int.Parse(sErrcode);
                errmsg = sErrmsg;
            }
        }
    

        /// <summary>
        /// msg is always a new WxMessage, even on failure, so callers get an empty object when the
        /// return is non-zero; a non-zero decrypt code is returned unchanged and no XML is read.
        /// </summary>
        public int GetWxMessage(string msgSig,string timestamp,string nonce, string postdata, out WxMessage msg)
        {
            int ret = 0;
            string strData = "";
            msg = new WxMessage();
            ret = m_oWxcpt.DecryptMsg(msgSig, timestamp, nonce, postdata, ref strData);
            if (ret != 0)
            {
                return ret;
            }
            XmlDocument xml = new XmlDocument();
            xml.LoadXml(strData);
            // Fields are read from the document's first child. MsgType must exist, or the indexer
            // returns null and InnerText throws.
            XmlNode info = xml.FirstChild;
            msg.MsgType = info["MsgType"].InnerText;
            // Only event messages are read further; for other types only MsgType is filled. Event
            // is matched case-sensitively, so only "click" sets Key and only "view" sets Url, and
            // any other event leaves EventKey unused.
            if (msg.MsgType == "event")
            {
                msg.Event = info["Event"].InnerText;
                // EventKey is optional; without it Key and Url stay unset.
                if(info["EventKey"]!=null)
                {
                    string sEventKey = info["EventKey"].InnerText;
                    switch(msg.Event)
                    {
                        case "click":
                            msg.Key = sEventKey;
                            break;
                        case "view":
                            msg.Url = sEventKey;
                            break;
                    }
                }
                
            }
            return ret;
        }
        /// <summary>
        /// 发送消息
        /// </summary>
        public bool SendWxMessage(int agentId, string msg)
        {
            // The whole send runs inside this try, so any exception is logged and turned into
            // false; msg is posted unchanged as the JSON body.
            try
            {
                if (!GetAccessToken(false))
                {
                    StateManager.log.log("获取access_token失败");
                    return false;
                }
                string sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/message/send?access_token={m_sAccessToken}";//发送信息
                string result = "";
                result = WebUtility.PostData(ref m_err, sUrl, msg);
                StateManager.log.log($"发送信息到企业微信msg={msg},result={result}");
                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(result, out errcode, out errmsg);
                if (errcode == 0)
                {
                    return true;
                }
                SetErr(errmsg, errcode, CESEnum_ErrType.THIRD_PARTY);
                errmsg = m_err.ToString();
                StateManager.log.log("发送信息到企业微信出错:" + m_err.ToString());
                return false;
            }
            catch(Exception err)
            {
                StateManager.log.log("发送信息到企业微信出错:" + err.Message);
                return false;
            }
        }

        /// <summary>
        /// Unlike the token getters, this has no force flag. A cached ticket is reused until it
        /// expires, and a new one is requested with the current access token, which GetAccessToken
        /// renews first if needed.
        /// </summary>
        bool _GetJsapiTicket()
        {
            if(m_sJsapiTicket!="" && m_dJsapiTicketExpire>DateTime.Now)
            {
                return true;
            }
            if(!GetAccessToken(false))
            {
                return false;
            }
            string sUrl = "";
            if (m_iAgentId != cstMpAgentId)
            {
                sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/get_jsapi_ticket?access_token={m_sAccessToken}";
            }
            else
            {
                sUrl = $"https://api.weixin.qq.com/cgi-bin/ticket/getticket?access_token={m_sAccessToken}&type=jsapi";
            }
            
            string result = WebUtility.GetData(ref m_err, sUrl);
            // An empty reply returns false before parsing.
            if (string.IsNullOrEmpty(result))
            {
                return false;
            }
            var jObj = Newtonsoft.Json.Linq.JObject.Parse(result);
            // errcode is required here. A reply without it throws on the cast, and with no try in
            // this method the exception reaches GetJsApiSignature's caller.
            int iErrcode = (int)jObj["errcode"];
            string sErrmsg = jObj["errmsg"].ToString();
            if(iErrcode!=0)
            {
                SetErr(sErrmsg, iErrcode, CESEnum_ErrType.THIRD_PARTY);
                return false;
            }
            m_sJsapiTicket = jObj["ticket"].ToString();
            int iExpire = (int)jObj["expires_in"];
            m_dJsapiTicketExpire = DateTime.Now.AddSeconds(iExpire);
            return true;
        }

        /// <summary>
        /// 小程序版js要加sdk因此也要有signature
        /// </summary>
        public string GetJsApiSignature(string url)
        {
            // Always returns a JSON string. It holds ret -1 and the error text when no ticket is
            // available, ret -2 if hashing yields "", and otherwise ret 0 with appId, timestamp,
            // nonceStr and signature for the page's JS-SDK setup.
            object data;
            if (!_GetJsapiTicket())
            {
                data = new
                {
                    ret = -1,
                    errmsg = m_err.ToString()
                };
                return JsonConvert.SerializeObject(data);
            }
            string sTimestamp = Pubfunc.GetTimestamp(1);
            // A fresh 10-character nonce and timestamp are made on each call, so signatures differ
            // even for the same url; the page must use the returned values because they are the
            // ones signed.
            string sNonceStr = Pubfunc.RandomString(10);
            // The string is signed with its keys in alphabetical order and raw, unescaped values,
            // for example "jsapi_ticket=T&noncestr=N&timestamp=1&url=U". Changing the order,
            // escaping, or the url, including its query, changes the hash.
            string str = "jsapi_ticket=" + m_sJsapiTicket + "&noncestr=" + sNonceStr + "&timestamp=" + sTimestamp + "&url=" + url;
            string sSHA1 = _SHA1(str);
            if (sSHA1 == "")
            {
                data = new
                {
                    ret = -2,
                    errmsg = m_err.ToString()
                };
            }
            else
            {
                data = new
                {
                    ret = 0,
                    appId = m_sCorpId,
                    timestamp = sTimestamp,
                    nonceStr = sNonceStr,
                    signature = sSHA1
                };
            }
            return JsonConvert.SerializeObject(data);
        }

        /// <summary>
        /// Hashes the ASCII bytes of source, and ASCIIEncoding turns any non-ASCII character into
        /// '?', so url should already be percent-encoded. The 20-byte digest becomes 40 lowercase
        /// hex characters: BitConverter gives "AB-0F-..." and removing dashes and lowering gives
        /// "ab0f...".
        /// </summary>
        string _SHA1(string source)
        {
            SHA1 shaM = new SHA1CryptoServiceProvider();
            ASCIIEncoding enc = new ASCIIEncoding();
            byte[] dataToHash = enc.GetBytes(source);
            byte[] dataHashed = shaM.ComputeHash(dataToHash);
            return BitConverter.ToString(dataHashed).Replace("-", "").ToLower();
        }

        /// <summary>
        /// https://developer.work.weixin.qq.com/document/path/90254
        /// </summary>
        public string DownloadMediaFromWxServer(string mediaId)
        {
            // Saves the media item under files\ in the app root with a random name and always a
            // .jpg extension, whatever its type. It returns the full path, or "" when the token
            // fetch or the download fails.
            if(!GetAccessToken(false))
            {
                return "";
            }
            string sFilePath = "";
            string sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/media/get?access_token={m_sAccessToken}&media_id={mediaId}";
            string sFilename = Pubfunc.RandomNo() + ".jpg";
            sFilePath = HttpRuntime.AppDomainAppPath + "files\\" + sFilename;
            // DownloadFile reports failure as a non-empty message, and "" is taken as success.
            string error = WebUtility.DownloadFile(sUrl, sFilePath);
            if (error != "")
            {
                SetErr(error, CESEnum_ErrType.DB, "");
                return "";
            }
            return sFilePath;
        }
        /// <summary>
        /// 获取微信部门
        /// </summary>
        public string GetWxDepts()
        {
            // Returns the department array as JSON text, fetched with the admin token, or "" on
            // failure; a non-zero errcode also records errmsg and the code through SetErr.
            StateManager.log.log("企业微信start");
            string sDept = "";
            if (!GetAdminAccessToken(false))
            {
                return "";
            }
            string sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/department/list?access_token={m_sAdminAccessToken}";
            // Only the URL before '?' is logged, so the admin token stays out of this line; the
            // full reply is logged after the empty check.
            StateManager.log.log($"企业微信获取部门信息sUrl={sUrl.Split('?')[0]}");
            string result = WebUtility.GetData(ref m_err, sUrl);
            if (string.IsNullOrEmpty(result))
            {
                return "";
            }
            StateManager.log.log($"企业微信获取部门信息result={result}");
            var jObj = Newtonsoft.Json.Linq.JObject.Parse(result);
            int iRet = (int)jObj["errcode"];
            if (iRet != 0)
            {
                SetErr((string)jObj["errmsg"], (int)jObj["errcode"], CESEnum_ErrType.THIRD_PARTY);
                StateManager.log.log("企业微信获取部门信间出错" + (string)jObj["errmsg"]);
                return "";
            }
            sDept = jObj["department"].ToString();
            StateManager.log.log($"企业微信获取部门信息sDepartment={sDept}");
            return sDept;
        }

        /// <summary>
        /// 获取微信部门员工
        /// </summary>
        public string GetWxUsers(int deptId=1, bool fetch_child=true, int status=0, bool simple=false)
        {
            // fetch_child is sent as 1 or 0. With the defaults, the list starts at department 1,
            // includes child departments and sends status 0; the returned string is the userlist
            // array as JSON text.
            StateManager.log.log("获取企业微信部门开始");
            string users = "";
            if (!GetAdminAccessToken(false))
            {
                return "";
            }
            string sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/user/list?access_token={m_sAdminAccessToken}&department_id={deptId}&fetch_child={(fetch_child?1:0)}&status={status}";
            StateManager.log.log($"企业微信获取用户信息sUrl={sUrl.Split('?')[0]}");
            string result = WebUtility.GetData(ref m_err, sUrl);
            if (string.IsNullOrEmpty(result))
            {
                return "";
            }
            var jObj = Newtonsoft.Json.Linq.JObject.Parse(result);
            // errcode is required, and any non-zero value returns "".
            int iRet = (int)jObj["errcode"];
            if (iRet != 0)
            {
                return "";
            }
            users = jObj["userlist"].ToString();
            StateManager.log.log($"获取成功:{users}");
            return users;
        }


        /// <summary>
        /// https://developer.work.weixin.qq.com/document/path/90205
        /// </summary>
        public int CreateDepartment(string dept)
        {
            // Posts the caller's department JSON and returns the reply's id field on success, or
            // -1 otherwise. A reply that passes _ParseReturnJson is parsed a second time to read
            // id, and a missing or non-numeric id throws.
            StateManager.log.log(@"开始创建微信企业号部门");
            StateManager.log.log("创建微信企业号部门传递的参数" + dept);
            if (!GetAdminAccessToken(false))
            {
                return -1;
            }
            string sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/department/create?access_token={m_sAdminAccessToken}";
            StateManager.log.log($"创建微信企业号部门请求:" + sUrl.Split('?')[0]);
            string result = "";
            result = WebUtility.PostData(ref m_err, sUrl, dept);
            StateManager.log.log($"企业微信result=" + result);
            int errcode = 0;
            string errmsg = "";
            _ParseReturnJson(result, out errcode, out errmsg);
            if (errcode == 0)
            {
                var jObj = Newtonsoft.Json.Linq.JObject.Parse(result);
                StateManager.log.log("创建微信企业号部门返回ID:" + int.Parse(jObj["id"].ToString()));
                return int.Parse(jObj["id"].ToString());
            }
            SetErr(errmsg, errcode, CESEnum_ErrType.THIRD_PARTY);
            StateManager.log.log("创建微信部门失败");
            return -1;
        }
        /// <summary>
        /// https://developer.work.weixin.qq.com/document/path/90195
        /// </summary>
        public bool CreateUser(string user)
        {
            // Creates a member from the caller's JSON with the admin token, returning true on
            // errcode 0.
            StateManager.log.log(@"开始创建微信企业号员工账户");
            StateManager.log.log("创建微信企业号员工账户，传递的参数" + user);
            if (!GetAdminAccessToken(false))
            {
                return false;
            }
            string sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/user/create?access_token={m_sAdminAccessToken}";
            StateManager.log.log($"创建微信企业号员工账户请求:" + sUrl.Split('?')[0]);
            string result = "";
            result = WebUtility.PostData(ref m_err, sUrl, user);
            StateManager.log.log($"企业微信result=" + result);
            int errcode = 0;
            string errmsg = "";
            _ParseReturnJson(result, out errcode, out errmsg);
            if (errcode == 0)
            {
                StateManager.log.log("创建微信企业号员工账户成功");
                return true;
            }
            // For this one errcode the same body is sent to UpdateUser, so the create becomes an
            // update and its result is returned; no error is recorded for the create attempt.
            if(errcode == 60102)//更新
            {
                return UpdateUser(user);
            }
            SetErr(errmsg, errcode, CESEnum_ErrType.THIRD_PARTY);
            StateManager.log.log("调用创建员工API失败");
            return false;
        }

        /// <summary>
        /// Same flow as CreateUser without the fallback: it posts the body to the update endpoint
        /// with the admin token and records the API's errcode and errmsg on failure.
        /// </summary>
        public bool UpdateUser(string user)
        {
            StateManager.log.log(@"开始更新微信企业号员工账户");
            StateManager.log.log("更新微信企业号员工账户，传递的参数" + user);
            if (!GetAdminAccessToken(false))
            {
                return false;
            }
            string sUrl = $"https://qyapi.weixin.qq.com/cgi-bin/user/update?access_token={m_sAdminAccessToken}";
            StateManager.log.log($"更新微信企业号员工账户请求:" + sUrl.Split('?')[0]);
            string result = "";
            result = WebUtility.PostData(ref m_err, sUrl, user);
            StateManager.log.log($"企业微信result=" + result);
            int errcode = 0;
            string errmsg = "";
            _ParseReturnJson(result, out errcode, out errmsg);
            if (errcode == 0)
            {
                StateManager.log.log("更新微信企业号员工账户成功");
                return true;
            }
            SetErr(errmsg, errcode, CESEnum_ErrType.THIRD_PARTY);
            StateManager.log.log("调用更新员工API失败");
            return false;
        }
    }
}
