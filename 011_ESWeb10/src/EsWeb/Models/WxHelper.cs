/*
 * Wraps the WeChat server APIs for one configured app. It caches three credentials in fields, each
 * with its own expiry, and refreshes them on demand before outbound calls: an app access token, an
 * address-book admin token and a JS-API ticket. Callers first set up the object through InitMp,
 * the crypto Init or the three-argument Init. VerifyUrl and GetWxMessage need the crypto object,
 * while the outbound calls need the corp id and secrets. Each outbound method gets a token, builds
 * a URL, calls WebUtility.GetData or PostData with the shared m_err, and reads errcode from the
 * JSON reply, recording failures through SetErr or the log. An agent id equal to cstMpAgentId
 * switches the token, ticket and media calls to the public-account endpoints instead of the
 * enterprise ones.
 */
using System;
using System.Linq;
using System.Xml;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ESBasic;

namespace EsWeb.Models
{
    public class WxHelper : ESBaseObj, IWxHelper
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        private const int cstMpAgentId = 9999999;   //表示微信公众号的 agentId
        private const int cstMiniAgentId = 9999998;   //表示微信小程序的 agentId

        /// <summary>
        /// Cached app token. An empty string means none has been fetched yet; together with
        /// m_dAccessTokenExpire it lets GetAccessToken skip the network call.
        /// </summary>
        private string m_sAccessToken = "";
        /// <summary>
        /// Starts at construction time, so the first check already sees it as expired. Each
        /// successful fetch sets it to now plus expires_in.
        /// </summary>
        private DateTime m_dAccessTokenExpire = DateTime.Now;

        /// <summary>
        /// Also serves as the app id for the public-account token call and for
        /// GetMiniProgramOpenId.
        /// </summary>
        private string m_sCorpId = "";
        /// <summary>
        /// Written by both InitMp and the three-argument Init, so whichever runs last decides the
        /// secret used by every token and openid call.
        /// </summary>
        private string m_sSecret = "";

        private string m_sAdminSecret = "";     //本应用在微信通讯录的 Scret，非通讯录功能的不知道 adminSecret  
        private string m_sAdminAccessToken = ""; //用于同步通讯录使用的的 token
        private DateTime m_dAdminAccessTokenExpire = DateTime.Now;

        /// <summary>
        /// Stays null until the token/AES Init runs; VerifyUrl and GetWxMessage dereference it
        /// directly.
        /// </summary>
        private wxCrypt.Tencent.WXBizMsgCrypt m_oWxcpt;
        
        /// <summary>
        /// Cached JS-API ticket. It follows the same empty-or-expired rule as the tokens and is
        /// refreshed only by _GetJsapiTicket.
        /// </summary>
        private string m_sJsapiTicket = "";
        private string m_sWxMpAppId = "";   //微信公众号 AppID
        private DateTime m_dJsapiTicketExpire = DateTime.Now;
        /// <summary>
        /// The default of zero differs from cstMpAgentId, so the enterprise endpoints are used
        /// unless Init passes that sentinel.
        /// </summary>
        private int m_iAgentId = 0;

        public void InitMp(string wxMpAppId, string secret)
        {
            // Only GetOpenId reads this app id; the other public-account calls use m_sCorpId
            // instead.
            this.m_sWxMpAppId = wxMpAppId;
            this.m_sSecret = secret;
        }

        public void Init(string token, string encodingAESKey, string corpId)
        {
            // The crypto helper is built once from the callback token, AES key and corp id, and is
            // used for both URL verification and message decryption.
            this.m_oWxcpt = new wxCrypt.Tencent.WXBizMsgCrypt(token, encodingAESKey, corpId);
        }

        //公众号直接用 corpId  作为wxmpappid
        public void Init(string corpId, string[] secret, int agentId)
        {
            // The secret array needs at least two entries: index 0 is the app secret and index 1
            // the admin secret used by GetAdminAccessToken. A shorter array throws
            // IndexOutOfRangeException before anything is stored past the corp id.
            this.m_sCorpId = corpId;
            this.m_sSecret = secret[0];
            this.m_sAdminSecret = secret[1];
            this.m_iAgentId = agentId;
        }

        public int VerifyUrl(string msgSig, string timestamp, string nonce, string echostr, out string rtnEchostr)
        {
            int ret = 0;
            
            // rtnEchostr starts empty and receives whatever VerifyURL writes. The helper's result
            // code is returned unchanged.
            rtnEchostr = "";
            ret = this.m_oWxcpt.VerifyURL(msgSig, timestamp, nonce, echostr, ref rtnEchostr);
                       
            return ret;
        }


        /// <summary>
        /// 获取 Access_Token
        /// </summary>
        /// <param name="getNew"></param>
        /// <returns></returns>
        public bool GetAccessToken(bool getNew=false)
        {
            // The cache is used only when the call is not forced, a token exists, and its expiry
            // is still ahead; getNew=true always refetches.
            if (!getNew && m_sAccessToken != "" && m_dAccessTokenExpire > System.DateTime.Now)
            {
                return true; //缓存的 AccessToken 未过期，则直接返回
            }

            try
            {
                string url = "";
                // Any agent id other than the sentinel, including the default zero, takes the
                // enterprise gettoken endpoint. The sentinel takes the client_credential endpoint,
                // with m_sCorpId passed as appid.
                if (m_iAgentId != cstMpAgentId)
                {
                    url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/gettoken?corpid={0}&corpsecret={1}", this.m_sCorpId, this.m_sSecret);
                    StateManager.log.log(this.m_iAgentId + "|" + this.m_sCorpId);
                }
                else
                {
                    url = string.Format("https://api.weixin.qq.com/cgi-bin/token?grant_type=client_credential&appid={0}&secret={1}", this.m_sCorpId, this.m_sSecret);
                }
                StateManager.log.log(this.m_iAgentId + "|" + this.m_sCorpId);
                // GetData can write its failure into m_err through the ref argument. An empty or
                // null reply returns false and leaves the cached token as it was.
                string result = WebUtility.GetData(ref this.m_err, url);

                if (string.IsNullOrEmpty(result))
                {
                    return false;
                }

                JObject oJson = JObject.Parse(result);
                
                // The reply is checked as text. A body containing errcode must carry 0 to succeed,
                // while a body without it is read directly as a token reply, so both reply shapes
                // are accepted.
                if (result.Contains("errcode"))
                {
                    if ((int)oJson["errcode"] == 0)
                    {
                        m_sAccessToken = oJson["access_token"].ToString();
                        int expire = (int)oJson["expires_in"];
                        // For example, expires_in 7200 makes the token reusable for two hours from
                        // this moment, with no margin subtracted.
                        m_dAccessTokenExpire = DateTime.Now.AddSeconds(expire);
                    }
                    else
                    {
                        // A nonzero errcode is only logged, without SetErr, and the previous token
                        // and expiry stay as they were.
                        StateManager.log.log("WxHelper.GetAccessToken出错，Errcode:" + oJson["errcode"].ToString()
                            + ", ErrMsg:" + oJson["errmsg"].ToString());
                        return false;
                    }
                }
                else
                {
                    m_sAccessToken = oJson["access_token"].ToString();
                    int expire = (int)oJson["expires_in"];
                    m_dAccessTokenExpire = DateTime.Now.AddSeconds(expire);
                }
                
                return true;

                
            }
            catch (Exception ex)
            {
                // JSON parse failures, missing fields and failed int casts all end here; the
                // message is kept through SetErr and the method reports false.
                this.SetErr("获取微信 access_token 出错: " + ex.Message, 102);
                return false;
            }
        }

        public bool GetAdminAccessToken(bool getNew = false)
        {
            // Uses the same caching rule as GetAccessToken but with its own token and expiry
            // fields, so refreshing one never touches the other.
            if (!getNew && m_sAdminAccessToken != "" && m_dAdminAccessTokenExpire > System.DateTime.Now)
            {
                return true; //缓存的 AccessToken 未过期，则直接返回
            }

            try
            {
                // Always uses the enterprise endpoint with the admin secret, whatever the agent
                // id.
                string url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/gettoken?corpid={0}&corpsecret={1}", this.m_sCorpId, this.m_sAdminSecret);
                string result = WebUtility.GetData(ref this.m_err, url);

                if (string.IsNullOrEmpty(result))
                {
                    return false;
                }

                JObject oJson = JObject.Parse(result);
                // Here errcode is required: a reply without it fails the int cast and ends in the
                // catch below.
                if ((int)oJson["errcode"] == 0)
                {
                    m_sAdminAccessToken = oJson["access_token"].ToString();
                    int expire = (int)oJson["expires_in"];
                    m_dAdminAccessTokenExpire = DateTime.Now.AddSeconds(expire);
                }
                else
                {
                    StateManager.log.log("WxHelper.GetAdminAccessToken出错，Errcode:" + oJson["errcode"].ToString()
                        + ", ErrMsg:" + oJson["errmsg"].ToString());
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                this.SetErr("获取微信通讯录 access_token 出错: " + ex.Message, 102);
                return false;
            }
        }


        /// <summary>
        /// 仅用于微信公众号，获取网页授权OpenId 和 AccessToken
        /// 如果是微信小程序，参考文档：https://developers.weixin.qq.com/miniprogram/dev/api/open.html
        /// </summary>
        /// <param name="code"></param>
        /// <returns></returns>
        public string GetOpenId(string code)
        {
            try
            {
                // Clearing first means m_err afterwards reflects only this call.
                this.ClearErr();
                // Takes the app id from InitMp together with m_sSecret; the code is put into the
                // URL exactly as given.
                string url = string.Format("https://api.weixin.qq.com/sns/oauth2/access_token?appid={0}&secret={1}&code={2}&grant_type=authorization_code",
                    this.m_sWxMpAppId, this.m_sSecret, code);
                
                string result = WebUtility.GetData(ref this.m_err, url);

                if (string.IsNullOrEmpty(result))
                {
                    return "";
                }

                JObject oJson = JObject.Parse(result);
                // An error reply without openid makes ToString run on null; the resulting
                // exception is caught and turned into an empty result.
                string openId = oJson["openid"].ToString();

                return openId;

            }
            catch (Exception ex)
            {
                this.SetErr("获取微信 openId 出错: " + ex.Message, 172);
            }

            return "";
        }

        /// <summary>
        /// 获取微信小程序 openId
        /// 参考文档：https://developers.weixin.qq.com/miniprogram/dev/api/open.html
        /// </summary>
        /// <param name="code"></param>
        /// <returns></returns>
        public string GetMiniProgramOpenId(string code)
        {
            try
            {
                this.ClearErr();
                // Unlike GetOpenId, the app id comes from m_sCorpId, so this call depends on the
                // three-argument Init rather than on InitMp.
                string url = string.Format("https://api.weixin.qq.com/sns/jscode2session?appid={0}&secret={1}&js_code={2}&grant_type=authorization_code",
                    this.m_sCorpId, this.m_sSecret, code);

                string result = WebUtility.GetData(ref this.m_err, url);

                if (string.IsNullOrEmpty(result))
                {
                    return "";
                }

                JObject oJson = JObject.Parse(result);
                string openId = oJson["openid"].ToString();

                return openId;

            }
            catch (Exception ex)
            {
                this.SetErr("获取微信小程序 openId 出错: " + ex.Message, 172);
            }

            return "";
        }


        public string GetUserId(string code)
        {
            // Exceptions are not caught here, so a malformed reply reaches the caller.
            if (!GetAccessToken())
                return "";

            // Uses the token cached by GetAccessToken, which is refreshed only if it is missing or
            // expired.
            string url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/user/getuserinfo?access_token={0}&code={1}", this.m_sAccessToken, code);
            StateManager.log.log("访问 " + url);
            string result = WebUtility.GetData(ref this.m_err, url);

            StateManager.log.log("结束 WxHelper.GetUserId，返回 " + result);

            if (string.IsNullOrEmpty(result))
            {
                return "";
            }

            JObject oJson = JObject.Parse(result);

            // errcode is compared as text, so the string "0" is the only success value, and a
            // reply without errcode throws here.
            if (oJson["errcode"].ToString() != "0")
            {
                StateManager.log.log("WxHelper.GetUserId出错，Errcode：" + oJson["errcode"].ToString());
                return "";
            }

            // The field name is case-sensitive here: UserId, not userid. A reply without it returns "".
            string userId = oJson["UserId"]?.ToString() ?? "";

            return userId;
        }


        /// <summary>
        /// 创建自定义菜单
        /// </summary>
        /// <returns></returns>
        public bool CreateMenu(int agentId,string menus)
        {
            // The menus string is posted as the raw request body, for example the output of
            // WxMenu.ToJson. The agentId argument, not m_iAgentId, selects the app in the URL.
            if (!GetAccessToken())
                return false;

            string url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/menu/create?access_token={0}&agentid={1}", this.m_sAccessToken, agentId);
            string result = "";

            result = WebUtility.PostData(ref this.m_err, url, menus);

            int code = 0;
            string msg = "";

            // A reply that is not JSON, or that has no errcode, comes back as code -1 with the raw
            // reply as the message, so it counts as a failure.
            this._ParseReturnJson(result, out code, out msg);

            if (code == 0)
            {
                return true;
            }
            else
            {
                this.SetErr(msg, code);
                return false;
            }
        }

        /// <summary>
        /// 解析微信返回的结果中的 Json 串，获取其中的代码和消息
        /// </summary>
        /// <param name="result"></param>
        /// <param name="errcode"></param>
        /// <param name="errmsg"></param>
        private void _ParseReturnJson(string result, out int errcode, out string errmsg)
        {
            // The defaults mean success: errcode stays 0 and errmsg empty unless the reply carries
            // a nonzero code.
            errcode = 0;
            errmsg = "";

            JObject oJson;
            try
            {
                // For example, {"errcode":123,"errmsg":"x"} gives 123 and "x", while the text not
                // json gives -1 and the raw text.
                oJson = JObject.Parse(result);
            }
            catch (Exception)
            {
                errcode = -1;
                errmsg = result;
                return;
            }

            if (oJson["errcode"] == null)
            {
                errcode = -1;
                errmsg = result;
                return;
            }

            // When errcode is present, errmsg must be too; otherwise ToString on null throws out
            // of this method to the caller.
            string sErrcode = oJson["errcode"].ToString();
            string sErrmsg = oJson["errmsg"].ToString();

            // A zero code leaves both defaults in place, so the service's errmsg text is not
            // passed back on success.
            if (sErrcode != "0")
            {
                errcode = int.Parse(sErrcode);
                errmsg = sErrmsg;
            }
        }


        /// <summary>
        /// 获取微信公众号或者微信企业号返回的数据包
        /// </summary>
        /// <param name="msgSig"></param>
        /// <param name="timestamp"></param>
        /// <param name="nonce"></param>
        /// <param name="postdata"></param>
        /// <param name="msg"></param>
        /// <returns></returns>
        public int GetWxMessage(string msgSig, string timestamp, string nonce, string postdata, out WxMessage msg)
        {
            int ret = 0;
            string sMsg = "";
            // msg is always a fresh object, even when decryption fails and the code is returned
            // early.
            msg = new WxMessage();

            // Any nonzero result from decryption is returned before the XML is touched; the caller
            // receives that code as is.
            ret = this.m_oWxcpt.DecryptMsg(msgSig, timestamp, nonce, postdata, ref sMsg);

            if (ret != 0)
            {
                return ret;
            }

            XmlDocument doc = new XmlDocument();
            // A null resolver stops LoadXml from fetching external DTDs or entities named in the
            // decrypted text.
            doc.XmlResolver = null;

            doc.LoadXml(sMsg);
            // FirstChild is taken as the root element, so the decrypted text must begin with that
            // element and not with an XML declaration or comment.
            XmlNode root = doc.FirstChild;
            // If MsgType is missing, the indexer returns null and InnerText throws; this method
            // has no catch.
            msg.MsgType = root["MsgType"].InnerText;

            #region 公众号解析数据包
            // MsgType is read from the XML above, so this branch runs for event messages.
            if (msg.MsgType == "event") //公众号的
            {
                msg.Event = root["Event"].InnerText;
                // EventKey is optional; without it, only Event is filled.
                if (root["EventKey"] != null)
                {
                    string eventKey = root["EventKey"].InnerText;

                    // Only CLICK and VIEW are mapped: the key goes to Key for CLICK and to Url for
                    // VIEW, and other events leave both empty.
                    switch (msg.Event)
                    {
                        case "CLICK":
                            {
                                msg.Key = eventKey;
                                break;
                            }
                        case "VIEW":
                            {
                                msg.Url = eventKey;
                                break;
                            }
                    }
                }
            }
            #endregion
            return ret;
        }

        /// <summary>
        /// 调用微信公众号或者企业号的接口推送消息
        /// </summary>
        /// <param name="url"></param>
        /// <param name="msg"></param>
        /// <returns></returns>
        public bool SendWxMessage(int agentId,string msg)
        {
            try
            {
                // The token is fetched, or taken from the cache, before posting; if that fails,
                // the post is never attempted.
                if (!this.GetAccessToken())
                {
                    StateManager.log.log("fail to get accesstoken");
                    return false;
                }
                string gennetURL, content;
                gennetURL = "https://qyapi.weixin.qq.com/cgi-bin/message/send?access_token=";
                gennetURL += this.m_sAccessToken;
                content = "";

                // msg is posted as the complete JSON body of the send request.
                content = WebUtility.PostData(ref this.m_err, gennetURL, msg);
                StateManager.log.log(string.Format("Send Message to Tencent:\r\n {0} \r\n return: {1}", msg,content));

                int code = 0;
                string mgs = "";

                // Any exception raised here or in the post is caught below, logged, and returned
                // as false.
                this._ParseReturnJson(content, out code, out mgs);

                if (code == 0)
                {
                    return true;
                }
                else
                {
                    this.SetErr(mgs, code);
                    mgs = this.m_err.ToString();
                    StateManager.log.log("SendMessage Error: " + this.m_err.ToString());
                    return false;
                }
            }
            catch (Exception ex)
            {
                StateManager.log.log("Error in WxSendMessage: " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 获取jsapi_ticket，先尝试从缓存中获取，过期了则重新获取
        /// </summary>
        /// <returns></returns>
        private bool _GetJsapiTicket()
        {
            // Uses the same cache rule as the tokens but has no force option, so a cached ticket
            // is reused until its own expiry.
            if (m_sJsapiTicket != "" && m_dJsapiTicketExpire > System.DateTime.Now)
            {
                return true; //缓存的 JsapiTicket 未过期，则直接返回
            }

            // The ticket request needs a valid access token, which this call may refresh as a side
            // effect.
            if (!GetAccessToken())   //获取 access_token
            {
                return false;
            }

            // The ticket endpoint follows the same agent-id switch as GetAccessToken, so the
            // ticket and the token always come from the same API family.
            string url = "";

            //2016-09-20：发现微信的公众号和企业号接口不一致
            if (this.m_iAgentId != cstMpAgentId)
            {
                url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/get_jsapi_ticket?access_token={0}", this.m_sAccessToken);
            }
            else
            {
                url = string.Format("https://api.weixin.qq.com/cgi-bin/ticket/getticket?access_token={0}&type=jsapi", this.m_sAccessToken);
            }

            string result = WebUtility.GetData(ref this.m_err, url);

            // An empty reply returns false before parsing.
            if (string.IsNullOrEmpty(result))
            {
                return false;
            }
            JObject oJson = JObject.Parse(result);

            // Both errcode and errmsg must be in the reply; if either is missing the method
            // throws, because it has no catch.
            int errcode = (int)oJson["errcode"];
            string errmsg = oJson["errmsg"].ToString();

            if (errcode != 0)
            {
                this.SetErr(errmsg, errcode);
                return false;
            }

            this.m_sJsapiTicket = oJson["ticket"].ToString();

            int expire = (int)oJson["expires_in"];
            // The ticket expiry is tracked separately from the token expiry, so the ticket can
            // outlive a token refresh.
            this.m_dJsapiTicketExpire = DateTime.Now.AddSeconds(expire);

            return true;
        }

        /// <summary>
        /// 获取 jsapi 的签名字符串
        /// </summary>
        /// <param name="url"></param>
        /// <returns></returns>
        public string GetJsApiSignature(string url)
        {
            // Every outcome is a JSON string: errcode -1 when no ticket can be had, -2 when the
            // hash is empty, and 0 with the signing fields on success.
            if (!_GetJsapiTicket())  //获取 jsapi ticket
            {
                return Newtonsoft.Json.JsonConvert.SerializeObject(new { errcode = -1, errmsg = this.m_err.ToString()});
            }

            string timestamp = Pubfunc.GetTimestamp(1);

            string nonceStr = Pubfunc.RandomString(10);     //随机数

            // The fields are joined in the key order jsapi_ticket, noncestr, timestamp, url, with
            // the url exactly as passed. For example, ticket T, nonce abc, timestamp 100 and url u
            // give jsapi_ticket=T&noncestr=abc&timestamp=100&url=u, which is then hashed.
            string verify = "jsapi_ticket=" + this.m_sJsapiTicket + "&noncestr=" + nonceStr
                + "&timestamp=" + timestamp + "&url=" + url;

            StateManager.log.log("签名，timestamp=" + timestamp);
            StateManager.log.log("签名，nonceStr=" + nonceStr);
            StateManager.log.log("签名，m_sJsapiTicket=" + this.m_sJsapiTicket);
            StateManager.log.log("签名， url=" + url);

            // The signature is the lowercase hex SHA-1 of that joined string.
            string signature = _SHA1(verify);

            StateManager.log.log("签名， signature=" + signature);

            if (signature == "")
            {
                return Newtonsoft.Json.JsonConvert.SerializeObject(new { errcode = -2, errmsg = this.m_err.ToString() });
            }

            // The corp id and agent id go out under the keys m_sCorpId and m_iAgentId, so the page
            // script must read exactly those names.
            return Newtonsoft.Json.JsonConvert.SerializeObject(new { errcode = 0, m_sCorpId = m_sCorpId, timestamp = timestamp, noncestr = nonceStr, signature = signature,
            m_iAgentId = m_iAgentId, ticket = this.m_sJsapiTicket, url = url});
        }

        private string _SHA1(string source)
        {
            System.Security.Cryptography.SHA1 sha1 = new System.Security.Cryptography.SHA1CryptoServiceProvider();

            System.Text.ASCIIEncoding encoding = new System.Text.ASCIIEncoding();
            // ASCIIEncoding replaces every non-ASCII character with '?', so such characters in the
            // url are hashed as '?'.
            byte[] bytes = encoding.GetBytes(source);

            byte[] result = sha1.ComputeHash(bytes);
            // The 20-byte hash becomes 40 lowercase hex digits once the dashes inserted by
            // BitConverter are removed.
            string sha1String = BitConverter.ToString(result).Replace("-", "").ToLower();
            return sha1String;
        }

        /// <summary>
        /// 从微信服务器下载媒体文件
        /// </summary>
        /// <param name="mediaId"></param>
        /// <returns></returns>
        public string DownloadMediaFromWxServer(string mediaId)
        {
            // Returns the saved local path on success and an empty string on any failure.
            if (!GetAccessToken())
            {
                return "";
            }

            string localPath = "";
            string url = "";

            // The sentinel agent id selects the public-account media endpoint and every other id
            // the enterprise one, as in the token and ticket calls.
            if (this.m_iAgentId == cstMpAgentId)
            {
                url = "https://api.weixin.qq.com/cgi-bin/media/get?access_token=" + this.m_sAccessToken
                    + "&media_id=" + mediaId;
            }
            else
            {
                url = "https://qyapi.weixin.qq.com/cgi-bin/media/get?access_token=" + this.m_sAccessToken
                + "&media_id=" + mediaId;
            }

            // Every download gets a random name with a .jpg extension, whatever the media is;
            // Util.GetChartPath turns that name into the local path.
            string fileName = Pubfunc.RandomNo() + ".jpg";

            localPath = Util.GetChartPath(fileName);

            StateManager.log.log(url + "|" + localPath);

            // DownloadFile reports success as an empty string; any other text is taken as the
            // error message.
            string result = WebUtility.DownloadFile(url, localPath);

            if (result != "")
            {
                this.SetErr(result);
                return "";
            }

            return localPath;
        }

       

        /// <summary>
        /// 本应用是访问微信通讯录的应用，此方法获取部门列表
        /// 参考链接：http://qydev.weixin.qq.com/wiki/index.php?title=%E7%AE%A1%E7%90%86%E5%91%98%E7%AE%A1%E7%90%86#.E8.8E.B7.E5.8F.96.E8.8F.9C.E5.8D.95
        /// </summary>
        public string GetWxDepts()
        {
            StateManager.log.log("开始获取部门列表 Begin GetWxDepts()");
            string sDepts = "";
            // Address-book calls use the admin token built from the second secret, not the app
            // token.
            if (!this.GetAdminAccessToken())
                return "";

            string url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/department/list?access_token={0}", this.m_sAdminAccessToken);
            StateManager.log.log("Url=" + url);

            string result = WebUtility.GetData(ref this.m_err, url);

            if (string.IsNullOrEmpty(result))
            {
                return "";
            }
            StateManager.log.log("Result=" + result);

            JObject oJson = JObject.Parse(result);

            // errcode must be present or the cast throws. A nonzero code is recorded with SetErr
            // and gives an empty result.
            int errcode = (int)oJson["errcode"];
            if (errcode != 0)
            {
                string sErrMsg = (string)oJson["errmsg"];
                this.SetErr(sErrMsg, errcode);
                StateManager.log.log("SendMessage Error: " + sErrMsg);
                return "";
            }

            // The department array is returned as JSON text and not parsed into objects.
            sDepts = oJson["department"].ToString();
            StateManager.log.log("结束GetWxDepts() 返回值：" + sDepts);

            return sDepts;
        }

        /// <summary>
        /// 本应用是访问微信通讯录的应用，此方法获取部门下的成员
        /// 参考链接：http://qydev.weixin.qq.com/wiki/index.php?title=%E7%AE%A1%E7%90%86%E5%91%98%E7%AE%A1%E7%90%86#.E8.8E.B7.E5.8F.96.E8.8F.9C.E5.8D.95
        /// </summary>
        /// <param name="deptId">部门ID，缺省则表示根节点</param>
        /// <param name="fetch_child">是否递归获取成员，默认不递归</param>
        /// <param name="status">状态过滤，默认0，表示全部成员；1：已关注成员；2：禁用成员；4：未关注成员</param>
        /// <param name="simple">是否获取简单成员列表，默认false，获取成员详情</param>
        public string GetWxUsers(int deptId = 1, bool fetch_child = true, int status=0, bool simple = false)
        {
            StateManager.log.log("开始获取用户列表 Begin GetWxUsers()");

            string sUsers = "";
            if (!this.GetAdminAccessToken())
                return "";

            // fetch_child is sent as 1 or 0, and status is sent as given; deptId defaults to 1.
            string url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/user/list?access_token={0}&department_id={1}&fetch_child={2}&status={3}",
                this.m_sAdminAccessToken, deptId, fetch_child ? 1 : 0, status);
            StateManager.log.log("Url=" + url);

            string result = WebUtility.GetData(ref this.m_err, url);

            if (string.IsNullOrEmpty(result))
            {
                return "";
            }

            JObject oJson = JObject.Parse(result);

            // A nonzero errcode returns an empty string without SetErr or a log entry, so m_err
            // holds only what GetData may have written.
            int errcode = (int)oJson["errcode"];
            if (errcode != 0)
            {
                return "";
            }

            // The userlist array is returned as JSON text.
            sUsers = oJson["userlist"].ToString();
            StateManager.log.log("结束GetWxUsers() 返回值：" + sUsers);

            return sUsers;
        }

        /// <summary>
        /// 创建一个微信企业号的部门
        /// </summary>
        /// <param name="dept"></param>
        /// <returns>返回微信创建的部门ID，失败返回-1</returns>
        public int CreateDepartment(string dept)
        {
            StateManager.log.log("开始创建部门 Begin CreateDepartment()");

            StateManager.log.log("传入参数： dept=" + dept);
            // A missing admin token returns -1, the same value that signals a failed create below.
            if (!this.GetAdminAccessToken())
                return -1;

            string url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/department/create?access_token={0}", this.m_sAdminAccessToken);
            StateManager.log.log("Url=" + url);

            string result = "";

            result = WebUtility.PostData(ref this.m_err, url, dept);

            StateManager.log.log("Result=" + result);
            int code = 0;
            string msg = "";

            this._ParseReturnJson(result, out code, out msg);

            // On success the reply is parsed again to read id. For example,
            // {"errcode":0,"errmsg":"created","id":5} returns 5.
            if (code == 0)
            {
                JObject oJson = JObject.Parse(result);

                StateManager.log.log("结束CreateDepartment() 返回值：" + int.Parse(oJson["id"].ToString()));
                return int.Parse(oJson["id"].ToString());
            }
            else
            {
                this.SetErr(msg, code);
                StateManager.log.log("结束CreateDepartment() 返回值：" + "-1");
                return -1;
            }
        }


        /// <summary>
        /// 创建一个微信企业号用户
        /// 没测试过公众号，估计是不支持公众号的
        /// </summary>
        /// <param name="user"></param>
        /// <returns></returns>
        public bool CreateUser(string user)
        {
            StateManager.log.log("开始创建用户列表 Begin CreateUser()");

            StateManager.log.log("传入参数： user=" + user);
            if (!this.GetAdminAccessToken())
                return false;

            string url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/user/create?access_token={0}", this.m_sAdminAccessToken);
            StateManager.log.log("Url=" + url);

            string result = "";

            result = WebUtility.PostData(ref this.m_err, url, user);

            StateManager.log.log("Result=" + result);
            int code = 0;
            string msg = "";

            this._ParseReturnJson(result, out code, out msg);

            if (code == 0)
            {
                StateManager.log.log("结束CreateDepartment() 返回值：" + "true");
                return true;
            }
            else if(code == 60102)
            {
                // When the create call reports code 60102, the same payload is posted as an update
                // and that result is returned, so the method acts as create-or-update.
                return this.UpdateUser(user);
            }

            else
            {
                this.SetErr(msg, code);
                StateManager.log.log("结束CreateDepartment() 返回值：" + "false");
                return false;
            }
        }

        /// <summary>
        /// 更新微信企业号用户
        /// </summary>
        /// <param name="user"></param>
        /// <returns></returns>
        public bool UpdateUser(string user)
        {
            StateManager.log.log("开始创建用户列表 Begin UpdateUser()");

            StateManager.log.log("传入参数： user=" + user);
            // Follows the same token, post and _ParseReturnJson sequence as CreateUser, but
            // against the update endpoint and without any fallback.
            if (!this.GetAdminAccessToken())
                return false;

            string url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/user/update?access_token={0}", this.m_sAdminAccessToken);
            StateManager.log.log("Url=" + url);

            string result = "";

            result = WebUtility.PostData(ref this.m_err, url, user);

            StateManager.log.log("Result=" + result);
            int code = 0;
            string msg = "";

            this._ParseReturnJson(result, out code, out msg);

            if (code == 0)
            {
                StateManager.log.log("结束UpdateUser() 返回值：" + "true");
                return true;
            }
            else
            {
                this.SetErr(msg, code);
                StateManager.log.log("结束UpdateUser（） 返回值：" + "false");
                return false;
            }
        }


        /// <summary>
        /// Explicit interface member that passes the base object's error info through to IWxHelper
        /// callers.
        /// </summary>
        CESError IWxHelper.ErrInfo => base.ErrInfo;
        
    }
}
