/*
 * Implements IWxHelper without any network traffic: every call answers from fixed JSON literals or
 * constant values, in the same shapes the interface methods return. The two token methods still
 * run the full cache check, parse and expiry arithmetic, and keep the access token and admin
 * token, with their expiry times, in fields that persist between calls. Init(corpId, secret,
 * agentId) only copies configuration into fields, and Init(token, encodingAESKey, corpId) builds
 * the WXBizMsgCrypt object. Failures are reported by returning false or -1 after SetErr records a
 * message and code on the inherited ErrInfo.
 */
using System;
using System.Security.Cryptography;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using wxCrypt.Tencent;

namespace ObmeNix.Models
{
    /// <summary>
    /// 微信企业号（移动办公）的助手类
    /// </summary>
    public class WxHelperMock : ESBaseObj, IWxHelper
    {
        #region Member

        /// <summary>
        /// Message crypto object built by the three-string Init; it stays null until that call.
        /// </summary>
        WXBizMsgCrypt m_oWxcpt;

        /// <summary>
        /// Cached access token with its local expiry time; GetAccessToken reuses it only while both
        /// are valid.
        /// </summary>
        string m_sAccessToken;
        DateTime m_dAccessTokenExpire;

        /// <summary>
        /// Configuration copied in by Init(corpId, secret, agentId).
        /// </summary>
        string m_sCorpId;
        string m_sSecret;
        int m_iAgentId;

        /// <summary>
        /// The admin secret comes from secret[1], and the admin token cache is kept apart from the
        /// normal one.
        /// </summary>
        string m_sAdminSecret;
        string m_sAdminAccessToken;
        DateTime m_dAdminAccessTokenExpire;

        string m_sJsapiTicket;
        DateTime m_dJsapiTicketExpire;
        
        #endregion //Member

        #region 获取信息

        /// <summary>
        /// 构造
        /// </summary>
        public WxHelperMock() : base()
        {
            // An empty token together with an expiry equal to construction time makes every cache
            // check fail until a token is stored, because the cache needs both a non-empty token
            // and an expiry in the future.
            m_sAccessToken = "";
            m_dAccessTokenExpire = DateTime.Now;
            m_sCorpId = "";
            m_sSecret = "";
            m_sAdminSecret = "";
            m_sAdminAccessToken = "";
            m_dAdminAccessTokenExpire = DateTime.Now;
            m_sJsapiTicket = "";
            m_dJsapiTicketExpire = DateTime.Now;
        }

        #endregion //获取信息

        #region 公开接口

        /// <summary>
        /// 错误对象
        /// </summary>
        CESError IWxHelper.ErrInfo { get { return base.ErrInfo; } }

        /// <summary>
        /// 初始化微信命令助手
        /// 在调用所有接口之前，必须至少有一个Init()操作
        /// </summary>
        /// <param name="corpId">微信的企业Id</param>
        /// <param name="secret">secret列表</param>
        /// <param name="agentId">应用Id</param>
        public void Init(string corpId, string[] secret, int agentId)
        {
            // The secret array needs at least two entries, with index 0 the app secret and index 1
            // the admin secret. With one entry, corpId and the first secret are stored and then an
            // IndexOutOfRangeException is thrown. A null array throws a NullReferenceException.
            m_sCorpId = corpId;
            m_sSecret = secret[0];
            m_sAdminSecret = secret[1];
            m_iAgentId = agentId;
        }

        /// <summary>
        /// 初始化加密组件
        /// </summary>
        /// <param name="token">微信配置的Token</param>
        /// <param name="encodingAESKey">配置的encodingAESKey</param>
        /// <param name="corpId">企业Id</param>
        public void Init(string token, string encodingAESKey, string corpId)
        {
            // Replaces any earlier crypto object, and can run before or after the other Init.
            m_oWxcpt = new WXBizMsgCrypt(token, encodingAESKey, corpId);
        }

        /// <summary>
        /// 验证微信访问的URL
        /// </summary>
        /// <param name="msgSig"></param>
        /// <param name="timestamp"></param>
        /// <param name="nonce"></param>
        /// <param name="echostr"></param>
        /// <param name="rtnEchostr">返回需要验证的echo</param>
        /// <returns></returns>
        public int VerifyUrl(string msgSig, string timestamp, string nonce, string echostr, out string rtnEchostr)
        {
            // Reports success (0) and an empty echo string for every signature, timestamp, nonce
            // and echo input.
            rtnEchostr = "";
            return 0;
        }

        /// <summary>
        /// 从微信服务器获取AccessToken
        /// </summary>
        /// <param name="getNew">是否强制获取新的Token</param>
        /// <returns></returns>
        public bool GetAccessToken(bool getNew = false)
        {
            // A cache hit needs all three conditions: no forced refresh, a non-empty token and an
            // expiry still in the future; otherwise a new token is parsed and stored.
            if (!getNew && m_sAccessToken != "" && m_dAccessTokenExpire > DateTime.Now) return true;

            try
            {
                // Fixed response in the JSON shape the parsing below expects.
                string result = "{ \"success\": true, \"access_token\": \"MOCK-ACCESS-TOKEN\", \"expires_in\": 7200}";
                if (string.IsNullOrEmpty(result)) return false;

                JObject obj = JObject.Parse(result);
                m_sAccessToken = obj["access_token"].ToString();
                // Worked example: expires_in 7200 sets the expiry two hours after now, so calls in
                // that window return true from the cache check without parsing again.
                int seconds = (int)obj["expires_in"];
                m_dAccessTokenExpire = DateTime.Now.AddSeconds(seconds);
                return true;
            }
            catch (System.Exception e)
            {
                // Any parse or cast exception is recorded on ErrInfo with code 102 and reported as
                // false. Fields assigned before the failing step keep their new values, so the
                // token can change while the expiry does not.
                SetErr("调用微信接口失败；原因：" + e.Message, 102);
                return false;
            }
        }

        /// <summary>
        /// 管理员Secret调用的接口
        /// </summary>
        /// <param name="getNew"></param>
        /// <returns></returns>
        public bool GetAdminAccessToken(bool getNew = false)
        {
            // Same cache rule as GetAccessToken but on the admin fields, so the two tokens expire
            // and refresh independently.
            if (!getNew && m_sAdminAccessToken != "" && m_dAdminAccessTokenExpire > DateTime.Now) return true;

            try
            {
                string result = "{ \"success\": true, \"access_token\": \"MOCK-ADMIN-ACCESS-TOKEN\", \"expires_in\": 7200}";
                if (string.IsNullOrEmpty(result)) return false;

                JObject obj = JObject.Parse(result);
                m_sAdminAccessToken = obj["access_token"].ToString();
                int seconds = (int)obj["expires_in"];
                m_dAdminAccessTokenExpire = DateTime.Now.AddSeconds(seconds);
                return true;
            }
            catch (System.Exception e)
            {
                SetErr("调用微信接口失败；原因：" + e.Message, 102);
                return false;
            }
        }

        /// <summary>
        /// 获取当前登录人的企业内人员ID
        /// </summary>
        /// <param name="code"></param>
        /// <returns></returns>
        public string GetUserId(string code)
        {            
            // Returns the same user id for every code.
            return "$MOCK-USER-ID$"; 
        }

        /// <summary>
        /// 根据code获取成员信息(无权限)
        /// </summary>
        /// <param name="code"></param>
        /// <returns>当前用户的OpenId</returns>
        public string GetOpenId(string code)
        {
            // Returns the same open id for every code; GetMiniProgramOpenId returns this identical
            // value.
            return "$MOCK-OPEN-ID$";
        }

        /// <summary>
        /// 根据code获取成员信息(小程序)
        /// </summary>
        /// <param name="code"></param>
        /// <returns>当前用户的OpenId</returns>
        public string GetMiniProgramOpenId(string code)
        {
            return "$MOCK-OPEN-ID$";
        }

        /// <summary>
        /// 更新菜单
        /// 经验证之后的结论：1）按照微信菜单规则，一级菜单最多3个，每个一级菜单下的二级菜单最多5个
        ///                   2）应用菜单，目录候选最多10个，满足绝对菜单数量确实只能3*5=15个，要想更多的菜单，考虑个人菜单
        /// </summary>
        /// <param name="menus"></param>
        /// <returns></returns>
        public bool CreateMenu(int agentId, string menus)
        {
            //对于本工程，不需要设置企业微信的菜单
            return true;
        }

        /// <summary>
        /// 解析微信服务器提及的消息体
        /// </summary>
        /// <param name="msgSig"></param>
        /// <param name="timestamp"></param>
        /// <param name="nonce"></param>
        /// <param name="postdata"></param>
        /// <returns></returns>
        public int GetWxMessage(string msgSig, string timestamp, string nonce, string postdata, out WxMessage msg)
        {
            // Gives back a newly created WxMessage and code 0, whatever the signature and post
            // data are.
            msg = new WxMessage();
            return 0;
        }

        /// <summary>
        /// 发送微信消息
        /// </summary>
        /// <param name="msg"></param>
        /// <returns></returns>
        public bool SendWxMessage(int agentId, string msg)
        {
            // Reports the send as successful for any agentId and message.
            return true;
        }

        /// <summary>
        /// 获取JSAPI的签名
        /// </summary>
        /// <param name="url"></param>
        /// <returns></returns>
        public string GetJsApiSignature(string url)
        {
            // The timestamp and the 10-character nonce come from Pubfunc and can differ per call,
            // while appid and signature are fixed. The serialized object therefore always carries
            // errcode 0, appid, timestamp, nonceStr and signature.
            string timestamp = Pubfunc.GetTimestamp();
            string nonceStr = Pubfunc.RandomString(10);
            var obj = new { errcode = 0, appid = "MOCK-APPID", timestamp = timestamp, nonceStr = nonceStr, signature = "MOCK-SIGNATURE" };

            return JsonConvert.SerializeObject(obj);
        }

        /// <summary>
        /// 下载企业微信上传的媒体文件到本地
        /// </summary>
        /// <param name="mediaId">媒体文件MEDIA_ID</param>
        /// <returns></returns>
        public string DownloadMediaFromWxServer(string mediaId)
        {
            // The path joins the application root, UtilFolder and a fixed file name with a
            // backslash, so every mediaId maps to the same path and nothing is written to disk.
            string savePrefix = "TestFile.jpg";
            string savePath = System.Web.HttpRuntime.AppDomainAppPath + UtilFolder + "\\" + savePrefix;
            return savePath;
        }

        /// <summary>
        /// 获取微信企业号中的部门信息
        /// </summary>
        /// <returns></returns>
        public string GetWxDepts()
        {
            string data = "";

            #region 结果解析
            // The fixed reply lists one department, id 2 under parent 1. Only the department array
            // comes back as JSON text, or an empty string when errcode is non-zero.
            string result = "{  \"errcode\": 0,  \"errmsg\": \"ok\",  \"department\": [    {      \"id\": 2,      \"name\": \"广州研发中心\",      \"parentid\": 1,      \"order\": 10    }  ]}";
            JObject obj = JObject.Parse(result);
            int errcode = (int)obj["errcode"];
            if (errcode != 0) return "";
            data = obj["department"].ToString();
            #endregion

            return data;
        }

        /// <summary>
        /// 获取微信企业号中的人员信息
        /// </summary>
        /// <param name="deptId">部门Id</param>
        /// <param name="fetch_child">是否递归获取</param>
        /// <param name="status">状态</param>
        /// <param name="simple">是否正常人员数据</param>
        /// <returns></returns>
        public string GetWxUsers(int deptId = 1, bool fetch_child = true, int status = 0, bool simple = false)
        {
            string data = "";

            #region 结果解析
            string result = "";
            // deptId 1 or 2 gives three users and deptId 3 gives the first two of them;
            // fetch_child, status and simple do not change the result. Any other deptId leaves
            // result empty, and JObject.Parse then throws.
            if (deptId == 2 || deptId == 1) result = "{  \"errcode\": 0,  \"errmsg\": \"OK\",  \"userlist\": [    {      \"userid\": \"5898\",      \"name\": \"测试员\",      \"department\": [2],      \"order\": [1],      \"mobile\": \"13800000000\",      \"gender\": \"1\",      \"weixinid\": \"MOCK_WEIXIN_ID\",      \"status\": 1,      \"enable\": 1    }, {      \"userid\": \"5899\",      \"name\": \"测试员2\",      \"department\": [2],      \"order\": [1],      \"mobile\": \"13800000000\",      \"gender\": \"1\",      \"weixinid\": \"MOCK_WEIXIN_ID\",      \"status\": 1,      \"enable\": 1    }, {      \"userid\": \"5900\",      \"name\": \"测试员3\",      \"department\": [2],      \"order\": [1],      \"mobile\": \"13800000000\",      \"gender\": \"1\",      \"weixinid\": \"MOCK_WEIXIN_ID\",      \"status\": 1,      \"enable\": 1    }  ]}";
            else if (deptId == 3) result = "{  \"errcode\": 0,  \"errmsg\": \"OK\",  \"userlist\": [    {      \"userid\": \"5898\",      \"name\": \"测试员\",      \"department\": [2],      \"order\": [1],      \"mobile\": \"13800000000\",      \"gender\": \"1\",      \"weixinid\": \"MOCK_WEIXIN_ID\",      \"status\": 1,      \"enable\": 1    }, {      \"userid\": \"5899\",      \"name\": \"测试员2\",      \"department\": [2],      \"order\": [1],      \"mobile\": \"13800000000\",      \"gender\": \"1\",      \"weixinid\": \"MOCK_WEIXIN_ID\",      \"status\": 1,      \"enable\": 1    }  ]}";

            JObject obj = JObject.Parse(result);
            int errcode = (int)obj["errcode"];
            if (errcode != 0) return "";
            // JToken.ToString writes the userlist array as indented JSON text.
            data = obj["userlist"].ToString();
            #endregion

            return data;
        }

        /// <summary>
        /// 创建微信企业号部门
        /// </summary>
        /// <param name="dept"></param>
        /// <returns></returns>
        public int CreateDepartment(string dept)
        {
            // Fixed reply that reports a created department with id 1.
            string result = "{ \"errcode\":0, \"errmsg\":\"created\", \"id\":1}";

            int errcode = 0;
            string errmsg = "";
            // Only the parsed errcode decides the branch. On 0 the reply is parsed a second time
            // to read the new id; otherwise the message and code go to SetErr and -1 marks
            // failure.
            _ParseReturnJson(result, out errcode, out errmsg);
            if (errcode == 0)
            {
                JObject obj = JObject.Parse(result);
                return int.Parse(obj["id"].ToString());                
            }
            else
            {
                SetErr(errmsg, errcode);
                return -1;
            }
        }

        /// <summary>
        /// 创建微信企业号用户
        /// </summary>
        /// <param name="user"></param>
        /// <returns></returns>
        public bool CreateUser(string user)
        {
            string result = "{ \"errcode\":0, \"errmsg\":\"created\" }";

            int errcode = 0;
            string errmsg = "";
            // Same errcode handling as CreateDepartment, but the result is a bool and no id is
            // read.
            _ParseReturnJson(result, out errcode, out errmsg);
            if (errcode == 0)
            {
                return true;
            }
            else
            {
                SetErr(errmsg, errcode);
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
            // Reports success for any user payload.
            return true;
        }

        /// <summary>
        /// 解析微信反回的Json
        /// </summary>
        /// <param name="result"></param>
        /// <param name="errcode"></param>
        /// <param name="errmsg"></param>
        private void _ParseReturnJson(string result, out int errcode, out string errmsg)
        {
            // Starts from code 0 and an empty message. A reply with no errcode key becomes -1 with
            // the whole reply text as the message. A non-zero errcode is parsed to int together
            // with its errmsg; for example errcode 40001 with errmsg "x" gives 40001 and "x". On
            // errcode 0 both defaults stay, so errmsg is not copied.
            errcode = 0;
            errmsg = "";

            JObject obj = JObject.Parse(result);
            if (obj["errcode"] == null)
            {
                errcode = -1;
                errmsg = result;
            }
            else
            {
                string strcode = obj["errcode"].ToString();
                // errmsg must be present whenever errcode is; a missing errmsg makes ToString on
                // null throw a NullReferenceException.
                string strmsg = obj["errmsg"].ToString();
                // The comparison is on text, so a JSON number 0 matches because it prints as "0".
                if (strcode != "0")
                {
                    errcode = int.Parse(strcode);
                    errmsg = strmsg;
                }
            }
        }
        
        #endregion //公开接口
    }
}
