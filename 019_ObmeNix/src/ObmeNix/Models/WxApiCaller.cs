/*
 * Wraps several WeChat official-account HTTP endpoints and builds XML replies to incoming
 * messages. Each API method first calls GetAccessToken, which fetches a token using AppId and
 * AppSecret and caches it with its expiry in m_sAccessToken and m_dAccessTokenExpire. The method
 * then checks that field rather than GetAccessToken's return text, puts the token into its URL and
 * sends a GET or a JSON POST through WebUtility. Results come back as the raw response text, or as
 * a message string when the response is empty or no token is held. ProcMsg picks a text or news
 * reply from the incoming message, and CallByName runs a public method given its name.
 */
using System;
using System.Xml;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using CLDBCommon;
using System.Security.Cryptography;

namespace ObmeNix.Models
{
    /// <summary>
    /// m_err is inherited from ESBaseObj and is passed by ref to every WebUtility call, so its
    /// ErrDescription can be reported when a response comes back empty.
    /// </summary>
    public class WxApiCaller : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// {0} is filled with AppId and {1} with AppSecret in GetAccessToken.
        /// </summary>
        private const string cstUrlGetAccessToken = "https://api.weixin.qq.com/cgi-bin/token?grant_type=client_credential&appid={0}&secret={1}";

        /// <summary>
        /// The menu, user and material URLs below all take the cached access token as {0}; the two
        /// user URLs add a second value as {1}.
        /// </summary>
        private const string cstUrlGetMenu = "https://api.weixin.qq.com/cgi-bin/menu/get?access_token={0}";
        private const string cstUrlGetMenuInfo = "https://api.weixin.qq.com/cgi-bin/get_current_selfmenu_info?access_token={0}";
        private const string cstUrlCreateMenu = "https://api.weixin.qq.com/cgi-bin/menu/create?access_token={0}";
        
        private const string cstUrlGetUsers = "https://api.weixin.qq.com/cgi-bin/user/get?access_token={0}&next_openid={1}";
        private const string cstUrlGetUserInfo = "https://api.weixin.qq.com/cgi-bin/user/info?access_token={0}&openid={1}&lang=zh_CN";

        private const string cstUrlGetMaterialCount = "https://api.weixin.qq.com/cgi-bin/material/get_materialcount?access_token={0}";
        private const string cstUrlGetMaterialList = "https://api.weixin.qq.com/cgi-bin/material/batchget_material?access_token={0}";


        /// <summary>
        /// Defaults used by the parameterless constructor; cstMpId is used only as the sender of
        /// the news reply in ReturnMaterialMsg.
        /// </summary>
        private const string cstEncodingAESKey = "YOUR_ENCODING_AES_KEY";
        private const string cstAppId = "YOUR_APP_ID";
        private const string cstAppSecret = "YOUR_APP_SECRET";
        private const string cstMpId = "YOUR_MP_ID";

        /// <summary>
        /// Token cache shared by all API methods; an empty token or a past expiry makes
        /// GetAccessToken request a new one.
        /// </summary>
        private string m_sAccessToken;
        private DateTime m_dAccessTokenExpire;

        //开发者设置
        //在微信公众平台上，开发者设置需要填写的Token 
        public string Token { get; set; }
        //在微信公众平台上，开发者设置需要填写的EncodingAESKey 
        //消息加密密钥由43位字符组成，
        //范围为A-Z，a-z，0-9
        public string EncodingAESKey { get; set; }
        // 在微信公众平台开发者中心页中可接收到AppId和AppSecret。
        public string AppId { get; set; }
        public string AppSecret { get; set; }


        /// <summary>
        /// Takes its credentials from the constants; Token is never assigned here and stays null.
        /// </summary>
        public WxApiCaller()
        {
            m_sAccessToken = "";
            // An expiry of now, together with the empty token, makes the first GetAccessToken call
            // go to the network.
            m_dAccessTokenExpire = DateTime.Now;
            AppId = cstAppId;
            AppSecret = cstAppSecret;
            EncodingAESKey = cstEncodingAESKey;
        }

        public WxApiCaller(string appId, string appSecret, string token, string encodingAESKey)
        {
            m_sAccessToken = "";
            m_dAccessTokenExpire = DateTime.Now;
            this.AppId = appId;
            this.AppSecret = appSecret;
            this.Token = token;
            this.EncodingAESKey = encodingAESKey;
        }

        #region 基础接口

        #region 获取凭据
        /// <summary>
        /// Returns a status string, not the token itself: a description when the cache is still
        /// valid, otherwise the raw JSON reply or an error message. Callers read m_sAccessToken
        /// afterwards.
        /// </summary>
        public string GetAccessToken()
        {
            // Both conditions must hold, so a fetched token is reused until its expiry passes.
            if (m_sAccessToken != "" && m_dAccessTokenExpire > DateTime.Now)
            {
                return "当前缓存的凭据：" + m_sAccessToken + "，有效期： " + m_dAccessTokenExpire.ToShortTimeString();
            }

            string sUrl = string.Format(cstUrlGetAccessToken, AppId, AppSecret);

            string data = WebUtility.GetData(ref m_err, sUrl);

            // An empty or null body counts as failure; the cached token and expiry stay as they
            // were.
            if (string.IsNullOrEmpty(data))
            {
                StateManager.log.log("测试返回值：" + data + "错误： " + m_err.ErrDescription);
                return "返回错误:" + m_err.ErrDescription;
            }

            JObject tokenObj = JObject.Parse(data);
            try
            {
                // If the reply has no access_token, the indexer yields null and ToString throws.
                // The catch logs the body and leaves the previous token in place.
                m_sAccessToken = tokenObj["access_token"].ToString();

                int expiresIn = (int)tokenObj["expires_in"];
                // Example: expires_in 7200 sets the expiry two hours from now, and calls before
                // then reuse the cached token.
                m_dAccessTokenExpire = DateTime.Now.AddSeconds(expiresIn);
            }
            catch (Exception ex)
            {
                StateManager.log.log("返回值转换错误：" + ex.Message + "数据：" + data);
            }

            return data;
        }
        #endregion 获取凭据

        #region 获取素材列表
        /// <summary>
        /// Like every API method here, it refreshes the token first and then tests the field, not
        /// the text GetAccessToken returns.
        /// </summary>
        public string GetMaterialCount()
        {
            GetAccessToken();

            //凭据失效条件
            if (string.IsNullOrEmpty(m_sAccessToken))
            {
                return "Not access credential!";
            }

            string sUrl = string.Format(cstUrlGetMaterialCount, m_sAccessToken);

            string data = WebUtility.GetData(ref m_err, sUrl);

            if (string.IsNullOrEmpty(data))
            {
                return "返回错误:" + m_err.ErrDescription;
            }

            return data;
        }
        #endregion 获取素取列表
        #region 获取素材列表
        /// <summary>
        /// Sends a fixed query for the first 20 image materials, starting at offset 0. Other types
        /// or pages would need a different body.
        /// </summary>
        public string GetMaterialList()
        {
            GetAccessToken();

            //凭据失效条件
            if (string.IsNullOrEmpty(m_sAccessToken))
            {
                return "Not access credential!";
            }

            string sUrl = string.Format(cstUrlGetMaterialList, m_sAccessToken);

            // Serializes to {"type":"image","offset":0,"count":20}, which becomes the POST body.
            string sPostData = JsonConvert.SerializeObject(new
            {
                type="image",
                offset=0,
                count=20
            });

            string data = WebUtility.PostJsonData(ref m_err, sUrl, sPostData);

            if (string.IsNullOrEmpty(data))
            {
                return "返回错误:" + m_err.ErrDescription;
            }

            return data;
        }
        #endregion 获取素取列表

        #region 创建菜单
        public string GetMenu()
        {
            GetAccessToken();

            //凭据失效条件
            if (string.IsNullOrEmpty(m_sAccessToken))
            {
                return "Not access credential!";
            }

            string sUrl = string.Format(cstUrlGetMenu, m_sAccessToken);

            string data = WebUtility.GetData(ref m_err, sUrl);

            if (string.IsNullOrEmpty(data))
            {
                return "返回错误:" + m_err.ErrDescription;
            }

            return data;
        }

        /// <summary>
        /// Builds a fixed sample menu and sends it through CreateMenu: a click button, a submenu
        /// named 菜单1 that holds a view and a click, and a view button, in that order.
        /// </summary>
        public string CreateMenuTest()
        {
            string menuData = "";

            // first holds the top-level buttons in display order; the submenu entry is added only
            // after second1 has been filled.
            JArray first = new JArray();
            first.Add(new JObject(
                new JProperty("type", "click"),
                new JProperty("name", "今日歌曲"),
                new JProperty("key", "V1001_TODAY_MUSIC"),
                new JProperty("url", "http://mp.weixin.qq.com")
                ));

            JArray second1 = new JArray();
            second1.Add(new JObject(
                new JProperty("type", "view"),
                new JProperty("name", "公司网站"),
                new JProperty("url", "http://www.school.example/")
                ));

            second1.Add(new JObject(
                new JProperty("type", "click"),
                new JProperty("name", "赞一下我们"),
                new JProperty("key", "V1001_GOOD")
                ));


            // The parent button carries only a name; its children in second1 supply the types,
            // keys and URLs.
            first.Add(new JObject(
                new JProperty("name", "菜单1"),
                new JProperty("sub_button", second1)
                ));
            first.Add(new JObject(
                new JProperty("type", "view"),
                new JProperty("name", "搜索"),
                new JProperty("url", "http://www.soso.com/")
                ));

            menuData = (new JObject(
                new JProperty("button", first)
                )).ToString();

            return CreateMenu(menuData);
        }

        /// <summary>
        /// Posts menuData unchanged as the JSON body and logs it first. It also appends the data to
        /// the returned text, on success or failure, so the caller sees what was sent.
        /// </summary>
        public string CreateMenu(string menuData)
        {
            GetAccessToken();

            //凭据失效条件
            if (string.IsNullOrEmpty(m_sAccessToken))
            {
                return "Not access credential!";
            }
            
            StateManager.log.log(menuData);
            string sUrl = string.Format(cstUrlCreateMenu, m_sAccessToken);

            string data = WebUtility.PostJsonData(ref m_err, sUrl, menuData);

            if (string.IsNullOrEmpty(data))
            {
                return "返回错误:" + m_err.ErrDescription + "，菜单数据" + menuData;
            }

            return data + "，菜单数据" + menuData;
        }
        #endregion 创建菜单

        #region 获取菜单信息
        /// <summary>
        /// A parameterless wrapper, so it can be invoked through CallByName.
        /// </summary>
        public string GetMenuInfoTest()
        {
             return GetMenuInfo();
        }

        public string GetMenuInfo()
        {
            GetAccessToken();

            //凭据失效条件
            if (string.IsNullOrEmpty(m_sAccessToken))
            {
                return "Not access credential!";
            }

            string sUrl = string.Format(cstUrlGetMenuInfo, m_sAccessToken);

            string data = WebUtility.GetData(ref m_err, sUrl);

            if (string.IsNullOrEmpty(data))
            {
                return "返回错误:" + m_err.ErrDescription;
            }

            return data;
        }
        #endregion 获取菜单信息

        #region 关注用户操作
        public string GetUsers()
        {
            GetAccessToken();

            //凭据失效条件
            if (string.IsNullOrEmpty(m_sAccessToken))
            {
                return "Not access credential!";
            }

            // An empty next_openid requests the first page of followers; later pages are not
            // fetched here.
            string sUrl = string.Format(cstUrlGetUsers, m_sAccessToken,"");

            string data = WebUtility.GetData(ref m_err, sUrl);

            if (string.IsNullOrEmpty(data))
            {
                return "返回错误:" + m_err.ErrDescription;
            }

            return data;
        }

        /// <summary>
        /// openId is put into the URL as given, and lang is fixed to zh_CN.
        /// </summary>
        public string GetUserInfo(string openId)
        {
            GetAccessToken();

            //凭据失效条件
            if (string.IsNullOrEmpty(m_sAccessToken))
            {
                return "Not access credential!";
            }

            string sUrl = string.Format(cstUrlGetUserInfo, m_sAccessToken, openId);

            string data = WebUtility.GetData(ref m_err, sUrl);

            if (string.IsNullOrEmpty(data))
            {
                return "返回错误:" + m_err.ErrDescription;
            }

            return data;
        }
        #endregion 关注用户操作


        #endregion 基础接口

        /// <summary>
        /// Picks a reply by exact match on Content and swaps the addresses: the sender becomes the
        /// recipient, and the account the message was sent to becomes the sender. Example: content
        /// 图片 yields the two-article news reply. Any other text, including null, falls to the
        /// default text reply.
        /// </summary>
        public string ProcMsg(WxMsg wxMsg)
        {
            string toUser = wxMsg.FromUserName;
            string rs = "";
            switch (wxMsg.Content)
            {
                case "你好":
                    // This branch echoes the received content after the fixed greeting.
                    rs = ReturnTextMsg("[你好，我们正在测试中！]" + wxMsg.Content, toUser, wxMsg.ToUserName);
                    break;
                case "图片":
                    rs = ReturnMaterialMsg(toUser);
                    break;
                default:
                    rs = ReturnTextMsg("Test:你好，我们正在测试中！", toUser, wxMsg.ToUserName);
                    break;
            }

            return rs;
        }

        /// <summary>
        /// Builds a fixed two-article news reply whose sender is cstMpId, not the incoming
        /// message's ToUserName.
        /// </summary>
        public string ReturnMaterialMsg(string toUser)
        {
            WxNewsMsg newsMsg = new WxNewsMsg();
            newsMsg.ToUserName = toUser;
            newsMsg.FromUserName = cstMpId;
            // Set by hand; it must match the number of items added to Articles below.
            newsMsg.ArticleCount = 2;//最多10条
            WxNewsMsg.MsgItem item;
            item = new WxNewsMsg.MsgItem();
            item.Title = "Test 1. bbb";
            item.Description = "123456";
            //图片好像要70像素
            item.PicUrl = "http://www.school.example/test/weixin/images/1.jpg";
            item.Url = "http://www.school.example/test/weixin/images/1.jpg";
            newsMsg.Articles.Add(item);

            item = new WxNewsMsg.MsgItem();
            item.Title = "Test 2. 没有字？";
            item.Description = "这个description应该是接着Title的那个点的，为毛没有显示";
            //图片好像要70像素
            item.PicUrl = "http://mmbiz.qpic.cn/mmbiz/Tn6hibFlLKoAgNOaVT8nMRWx1DCFQ0icZ6hjpbXRf1C2NO6vJ1SmOgR2hayHdsoibJ7RXVLJQZEfxVgbdgsvQnK4A/0";
            item.Url = "http://www.school.example/test/weixin/images/2.jpg";
            newsMsg.Articles.Add(item);

            return newsMsg.ToXml();
        }

        /// <summary>
        /// toUser and fmUser are used as given, and ProcMsg passes them already swapped. ToXml is
        /// called twice, once for the log and once for the return value.
        /// </summary>
        public string ReturnTextMsg(string text, string toUser, string fmUser)
        {
            WxMsg msg = new WxMsg();
            msg.ToUserName = toUser;
            msg.FromUserName = fmUser;
            msg.Content = text;

            Log.Instance().log(msg.ToXml());
            return msg.ToXml();
        }

        //这个方法用于生成带CDATA节点的node
        private void NewSubCDataNode(XmlNode node, XmlDocument doc, string value)
        {
            // doc should be the document that owns node, because AppendChild rejects a node
            // created by a different XmlDocument.
            XmlCDataSection nodeData = doc.CreateCDataSection(value);
            node.AppendChild(nodeData);
        }
        /// <summary>
        /// 根据菜单事件的EventKey，直接调用对应处理过程，加速微信响应速度
        /// </summary>
        /// <param name="methodName">对应方法名</param>
        /// <returns>返回微信Xml对话</returns>
        public string CallByName(string methodName)
        {
            // GetMethod matches public methods by name only. An unknown name returns null and the
            // call throws, overloads make the lookup ambiguous, and the target must take no
            // parameters and return a string.
            return (string)this.GetType().GetMethod(methodName).Invoke(this, null);
        }
    }
}
