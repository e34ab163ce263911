/*
 * Calls WeChat Official Account HTTP endpoints for access tokens, menus, users and media, and
 * builds XML replies to incoming chat messages. Each API method first calls GetAccessToken, which
 * caches the token and its expiry in m_sAccessToken and m_dAccessTokenExpire. It then formats the
 * endpoint URL with the token and issues a GET or JSON POST through WebUtility, with transport
 * errors stored in the inherited m_err. Results come back as raw response text, or as a string
 * starting with "error" when the token is missing or the response is empty, so callers must
 * inspect the text. ProcMsg maps a user's text to a text or news reply.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;



namespace EsWeb.Models
{
    /// <summary>
    /// 调用微信的API
    /// </summary>
    public class WxApiCaller : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// 获取Access Token
        /// </summary>
        const string cstUrlGetAccessToken = "https://api.weixin.qq.com/cgi-bin/token?grant_type=client_credential&appid={0}&secret={1}";

        //获取已创建的菜单
        const string cstUrlGetMenu = "https://api.weixin.qq.com/cgi-bin/menu/get?access_token={0}";

        //获取菜单详情
        const string cstUrlGetMenuInfo = "https://api.weixin.qq.com/cgi-bin/get_current_selfmenu_info?access_token={0}";

        //创建菜单
        const string cstUrlCreateMenu = "https://api.weixin.qq.com/cgi-bin/menu/create?access_token={0}";

        //获取已有用户
        const string cstUrlGetUsers = "https://api.weixin.qq.com/cgi-bin/user/get?access_token={0}&next_openid={1}";

        //获取某用户的个人信息
        const string cstUrlGetUserInfo = "https://api.weixin.qq.com/cgi-bin/user/info?access_token={0}&openid={1}&lang=zh_CN";

        //获取素材总数
        const string cstUrlGetMaterialCount = "https://api.weixin.qq.com/cgi-bin/material/get_materialcount?access_token={0}";

        //获取素材列表
        const string cstUrlGetMaterialList = "https://api.weixin.qq.com/cgi-bin/material/batchget_material?access_token={0}";

        /// <summary>
        /// 以下三项值需由客户端传递
        /// </summary>
        const string cstEncodingAESKey = "YOUR_ENCODING_AES_KEY";
        const string cstAppId = "YOUR_APP_ID";
        const string cstAppSecret = "YOUR_APP_SECRET";
        const string cstMpId = "YOUR_MP_ID";//公众平台账号




        /// <summary>
        /// An empty value means no token yet. Together with the expiry, this is the whole token
        /// cache, shared by every API method on the instance.
        /// </summary>
        private string m_sAccessToken = "";
        private DateTime m_dAccessTokenExpire = DateTime.Now;

        /// <summary>
        /// Copies the credentials from the class constants; Token stays null with this constructor.
        /// </summary>
        public WxApiCaller()
        {
            this.AppId = cstAppId;
            this.AppSecret = cstAppSecret;

            this.EncodingAESKey = cstEncodingAESKey;
        }

        /// <param name="appId"></param>
        /// <param name="appSecret"></param>
        /// <param name="token"></param>
        /// <param name="encodingAESKey"></param>
        public WxApiCaller(string appId, string appSecret, string token, string encodingAESKey)
        {
            this.AppId = appId;
            this.AppSecret = appSecret;
            this.Token = token;

            this.EncodingAESKey = encodingAESKey;
        }

        public string Token { get; set; }
        public string EncodingAESKey { get; set; }
        public string AppId { get; set; }
        public string AppSecret { get; set; }

        /// <summary>
        /// 获取Access Token
        /// </summary>
        /// <returns></returns>
        public string GetAccessToken()
        {
            // A token is reused only when it is non-empty and its expiry is still in the future.
            // The cached path returns a status text rather than the JSON the fresh path returns,
            // so the other methods ignore the return value and read m_sAccessToken instead.
            if (m_sAccessToken != "" && m_dAccessTokenExpire > System.DateTime.Now)//之前已获取
            {
                return "m_sAccessToken exists, ="+m_sAccessToken+", m_dAccessTokenExpire="+m_dAccessTokenExpire.ToShortTimeString();
            }

            string url = string.Format(cstUrlGetAccessToken,this.AppId, this.AppSecret);

            // appid and secret travel in the query string. An empty reply means WebUtility failed,
            // and m_err holds the cause.
            string ret = WebUtility.GetData(ref this.m_err, url);

            if (string.IsNullOrEmpty(ret))
            {
                StateManager.log.log("Get AccessToken Error : " +ret + "\r\nm_err.ErrDescription : " + m_err.ErrDescription);
                return "error：" + m_err.ErrDescription;
            }

            JObject    jo = JObject.Parse(ret);
            try
            {
                // Example: expires_in of 7200 sets the expiry two hours from now. If either key is
                // missing, the exception is logged and the raw reply returned; a token read before
                // a failing expires_in read is kept with the old expiry.
                this.m_sAccessToken = jo["access_token"].ToString();
                int expiresIn = (int)jo["expires_in"];
                this.m_dAccessTokenExpire = DateTime.Now.AddSeconds(expiresIn);
            }
            catch (Exception ex)
            {
                StateManager.log.log("Get AccessToken Error : "+ex.Message+"\r\nResult:" + ret);
            }
            
            return ret;
        }

        public string GetMaterialCount()
        {
            // Refreshes the token if needed; only the token's emptiness is checked, not the text
            // GetAccessToken returns.
            this.GetAccessToken();
            if (string.IsNullOrEmpty(this.m_sAccessToken))
            {
                return "error: 没有 Access Token。";
            }

            string url = string.Format(cstUrlGetMaterialCount, this.m_sAccessToken);
            string ret = WebUtility.GetData(ref this.m_err, url);
            if (string.IsNullOrEmpty(ret))
            {
                return "error：" + m_err.ErrDescription;
            }
            return ret;
        }

        public string GetMaterialList()
        {
            this.GetAccessToken();
            if (string.IsNullOrEmpty(this.m_sAccessToken))
            {
                return "error: 没有 Access Token。";
            }

            string url = string.Format(cstUrlGetMaterialList, this.m_sAccessToken);

            // Requests the first 20 news items from offset 0; later items need another call with a
            // larger offset.
            string data = JsonConvert.SerializeObject(new
                {
                    type = "news",
                    offset = 0,
                    count = 20
                });

            string ret = WebUtility.PostJsonData(ref this.m_err, url, data);
            if (string.IsNullOrEmpty(ret))
            {
                return "error：" + m_err.ErrDescription;
            }
            return ret;
        }

        /// <summary>
        /// 获取微信菜单
        /// </summary>
        /// <returns></returns>
        public string GetMenu()
        {
            this.GetAccessToken();
            if (string.IsNullOrEmpty(this.m_sAccessToken))
            {
                return "error: 没有 Access Token。";
            }

            string url = string.Format(cstUrlGetMenu, this.m_sAccessToken);
            string ret = WebUtility.GetData(ref this.m_err, url);
            if (string.IsNullOrEmpty(ret))
            {
                return "error：" + m_err.ErrDescription;
            }
            return ret;
        }



        /// <summary>
        /// 建立一个菜单
        /// </summary>
        public string CreateMenuTest()
        {
            string menuData = "";
            JArray jaBtn = new JArray();

            jaBtn.Add(new JObject(
                new JProperty("type", "click"),
                new JProperty("name", "菜单一"),
                new JProperty("key", "V1001_MENU1"),
                new JProperty("url", @"http://wx.vendor.example/TestWxApi/ClickedMenu")));

            JArray jaBtn2 = new JArray();
            jaBtn2.Add(new JObject(
                new JProperty("type", "view"),
                new JProperty("name", "搜索"),
                new JProperty("url", "http://wx.vendor.example/WxApp/DoQry?wx=" + cstMpId + "&id=1")));

            jaBtn2.Add(new JObject(
                new JProperty("type", "click"),
                new JProperty("name", "子菜单一"),
                new JProperty("key", "V1001_MENU2")));

            jaBtn.Add(new JObject(
                new JProperty("name", "菜单二"),
                new JProperty("sub_button", jaBtn2)));

            jaBtn.Add(new JObject(
                new JProperty("type", "view"),
                new JProperty("name", "帮助"),
                new JProperty("url", "http://www.vendor.example")));

            // Builds {"button":[...]} with three top-level entries: a click button, a parent whose
            // sub_button holds a view entry and a click entry, and a view link.
            menuData = (new JObject(new JProperty("button", jaBtn))).ToString();
            return this.CreateMenu(menuData);
        }

        /// <summary>
        /// 建立一个菜单
        /// </summary>
        public string CreateMenu(string menuData)
        {
            this.GetAccessToken();
            if (string.IsNullOrEmpty(this.m_sAccessToken))
            {
                return "error: 没有 Access Token。";
            }

            // The menu JSON is logged before posting and appended, after a newline, to both the
            // success and the error result.
            StateManager.log.log(menuData);

            string url = string.Format(cstUrlCreateMenu, this.m_sAccessToken);

            string ret = WebUtility.PostJsonData(ref this.m_err, url, menuData);
            if (string.IsNullOrEmpty(ret))
            {
                return "error：" + m_err.ErrDescription + "\n" + menuData;
            }
            return ret + "\n" + menuData;
        }

        public string GetMenuInfoTest()
        {
            return this.GetMenuInfo();
        }

        /// <summary>
        /// 获取微信菜单信息
        /// </summary>
        /// <returns></returns>
        public string GetMenuInfo()
        {
            this.GetAccessToken();
            if (string.IsNullOrEmpty(this.m_sAccessToken))
            {
                return "error: 没有 Access Token。";
            }

            string url = string.Format(cstUrlGetMenuInfo, this.m_sAccessToken);
            string ret = WebUtility.GetData(ref this.m_err, url);
            if (string.IsNullOrEmpty(ret))
            {
                return "error：" + m_err.ErrDescription;
            }

            return ret;
        }

        /// <summary>
        /// 获取用户列表
        /// </summary>
        /// <returns></returns>
        public string GetUsers()
        {
            this.GetAccessToken();
            if (string.IsNullOrEmpty(this.m_sAccessToken))
            {
                return "error: 没有 Access Token。";
            }

            // An empty next_openid asks for the list from its start; the reply's next_openid is
            // not followed here.
            string url = string.Format(cstUrlGetUsers, this.m_sAccessToken, "");
            string ret = WebUtility.GetData(ref this.m_err, url);
            if (string.IsNullOrEmpty(ret))
            {
                return "error：" + m_err.ErrDescription;
            }
            return ret;
        }

        /// <summary>
        /// 获取用户信息
        /// </summary>
        /// <param name="openId"></param>
        /// <returns></returns>
        public string GetUserInfo(string openId)
        {
            this.GetAccessToken();
            if (string.IsNullOrEmpty(this.m_sAccessToken))
            {
                return "error: 没有 Access Token。";
            }

            string url = string.Format(cstUrlGetUserInfo, this.m_sAccessToken, openId);
            string ret = WebUtility.GetData(ref this.m_err, url);
            if (string.IsNullOrEmpty(ret))
            {
                return "error：" + m_err.ErrDescription;
            }
            return ret;
        }



        public string ProcMsg(WxMsg wxMsg)
        {
            string openId = wxMsg.FromUserName;
            string ret ="";
            // Dispatch is on the exact message text: "1" echoes it back, "2" sends the news reply,
            // and anything else gets the help text listing both choices.
            switch (wxMsg.Content)
            {
                case "1":
                    // The sender is the recipient of the reply; the account that received the message is its sender.
                    ret = this.ReturnTextMsg("回复：" + wxMsg.Content + "\n  你好", openId, wxMsg.ToUserName);
                    break;
                case "2":
                    // The news reply is sent from cstMpId, not from wxMsg.ToUserName as the text
                    // replies are.
                    ret = this.ReturnMaterialMsg(openId);
                    break;
                default:
                    ret = this.ReturnTextMsg("输入如下内容：\n1: 返回文字消息\n2: 返回图文消息\n", openId, wxMsg.ToUserName);
                    break;
            }

            

            return ret;
        }

        public string ReturnMaterialMsg(string toUser)
        {
            WxNewsMsg m = new WxNewsMsg();
            m.ToUserName = toUser;
            m.FromUserName = cstMpId;
            // ArticleCount is set by hand and must match the two items added below.
            m.ArticleCount = 2;

            WxNewsMsg.MsgItem item = new WxNewsMsg.MsgItem();
            item.Title = "刷一刷，看看能拿多少年终奖";
            item.Description = "刷一下身份证，全年的工资奖金，全出来了啊！额，交税光荣......\n我们财务的电脑，怎么变得和12306的取票机一样高大上？\n因为，你们财务用的系统是示例Excel服务器做的嘛......";
            item.PicUrl = "http://media.vendor.example/cover1.jpg";
            item.Url = "http://news.vendor.example/article1";

            m.Articles.Add(item);

            item = new WxNewsMsg.MsgItem();
            item.Title = "示例Excel服务器在电厂管理中的应用";
            item.Description = "示例Excel服务器在电厂管理中的应用 企业简介：示例水电站处在某流域的江上，位于某省交界处";
            item.PicUrl = "http://media.vendor.example/cover2.jpg";
            item.Url = "http://news.vendor.example/article2";

            m.Articles.Add(item);

            return m.ToXml();
        }

        public string ReturnTextMsg(string text, string toUser, string fmUser)
        {
            WxMsg m = new WxMsg();
            m.ToUserName = toUser;
            m.FromUserName = fmUser;
            m.Content = text;

            // Serialized twice, once for the log and once for the result.
            Log.Instance().log(m.ToXml());

            return m.ToXml();
        }

        /// <summary>
        /// 创建带CDATA节的节点
        /// </summary>
        /// <param name="node"></param>
        /// <param name="doc"></param>
        /// <param name="value"></param>
        private void NewSubCDataNode(System.Xml.XmlNode node, System.Xml.XmlDocument doc, string value)
        {
            // A CDATA section keeps the value's text from being parsed as markup inside the node.
            System.Xml.XmlCDataSection cData = doc.CreateCDataSection(value);
            node.AppendChild(cData);
        }

        public string CallByName(string methodName)
        {           
            // Finds a public instance method by name and invokes it with no arguments, so only
            // parameterless methods returning string fit, such as GetMenu or CreateMenuTest. An
            // unknown name makes GetMethod return null and the call throw NullReferenceException.
            // A method that needs arguments throws TargetParameterCountException.
            return (string)this.GetType().GetMethod(methodName).Invoke(this, null);
        }

    }
}
