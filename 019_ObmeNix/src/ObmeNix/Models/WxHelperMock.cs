/*
 * Answers the IWxHelper operations from literal values held in the code rather than from the
 * remote replies its URLs point to. Token lookups parse a fixed JSON reply and cache the token
 * with an expiry time so repeat calls can skip the lookup. Department and user queries parse fixed
 * JSON and hand back one array from it as a string. The create calls pass a fixed reply through
 * _ParseReturnJson to decide success. Failures go to the inherited SetErr, and the explicit
 * ErrInfo property exposes that same base error state through the interface.
 */
using System;
using System.Web;
using Newtonsoft.Json.Linq;
using wxCrypt.Tencent;
using Newtonsoft.Json;

namespace ObmeNix.Models
{
    public class WxHelperMock : ESBaseObj,IWxHelper  
    {
        /// <summary>
        /// Overrides the base member as a plain auto-property with no logic of its own.
        /// </summary>
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// Stays null until the three-argument Init creates it; a later call to that Init replaces
        /// it.
        /// </summary>
        private WXBizMsgCrypt m_oWxcpt;  // 加密类

        /// <summary>
        /// Together with m_dAccessTokenExpire this is the cache GetAccessToken checks; an empty
        /// string means no token has been stored yet.
        /// </summary>
        private string m_sAccessToken;          //获取微信token的时候，需要以下字段
        private DateTime m_dAccessTokenExpire;
        private string m_sCorpId;
        private string m_sSecret;
        /// <summary>
        /// Set only by the three-argument Init that takes a secret array; CreateMenu and
        /// SendWxMessage take their own agentId argument instead of reading this field.
        /// </summary>
        private int m_iAgentId;

        /// <summary>
        /// Holds the second element of the secret array, so the admin token is fetched and cached
        /// apart from the ordinary token and refreshing one leaves the other untouched.
        /// </summary>
        private string m_sAdminSecret;   //管理组的token内容
        private string m_sAdminAccessToken;
        private DateTime m_dAdminAccessTokenExpire;

        private string m_sJsapiTicket;
        private DateTime m_dJsapiTicketExpire;

        /// <summary>
        /// Each expiry starts at the construction time and each token at an empty string, so the
        /// first GetAccessToken or GetAdminAccessToken call always takes the fetch path.
        /// </summary>
        public WxHelperMock()
        {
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
        #region .NET环境下使用（JAVA不用实现）
        /// <summary>
        /// 初始化Token和secret
        /// </summary>
        /// <param name="corpId"></param>
        /// <param name="secret"></param>
        /// <param name="agentId"></param>
        public void Init(string corpId,string[] secret,int agentId)
        {
            // The secret array needs at least two elements: index 0 feeds the ordinary token
            // request and index 1 the admin token request. A shorter array throws
            // IndexOutOfRangeException on the next line, and a null array throws before any field
            // after m_sCorpId is set.
            m_sCorpId = corpId;
            m_sSecret = secret[0];
            m_sAdminSecret = secret[1];
            m_iAgentId = agentId;
        }

        #endregion

        #region .NET和JAVA都需要实现
        /// <summary>
        /// 构造函数，完成初始值设定
        /// </summary>
        /// <param name="token"></param>
        /// <param name="encodingAESKey"></param>
        /// <param name="corpId"></param>
        public void Init(string token,string encodingAESKey,string corpId)
        {
            // Token, AES key and corp id go straight to the WXBizMsgCrypt constructor; no other
            // argument checks happen here.
            m_oWxcpt = new WXBizMsgCrypt(token, encodingAESKey, corpId);
        }
        /// <summary>
        /// 验证微信URL（类似微博验证方式，只需验证一次URL合法性）
        /// 微信后台的api信息，发送真实侦到服务端后返回的结果
        /// 执行CESError ret = GetWx.VerifyUrl(sMsg_signature, sTimestamp, sNonce, sEchostr, out rtnEchostr);
        /// return ret == null ? 0 : ret.code;
        /// </summary>
        /// <param name="msgSig">微信加密签名</param>
        /// <param name="timestamp">时间戳</param>
        /// <param name="nonce">随机数</param>
        /// <param name="echostr">微信返回的随机串</param>
        /// <param name="rtnEchostr">原样返回微信返回的加密串</param>
        /// <returns></returns>
        public int VerifyUrl(string msgSig, string timestamp, string nonce, string echostr, out string rtnEchostr)
        {
            // The out parameter must be assigned before returning, so it gets an empty string; the
            // inputs are not read and 0 is returned for any call.
            rtnEchostr = "";

            return 0;
        }

        /// <summary>
        /// 获取微信Token，有返回值（判断strError是否为空）
        /// 参数返回微信Token值，是否返回新获取Token值
        /// </summary>
        /// <returns></returns>
        public bool GetAccessToken(bool getNew = false)
        {
            //如果Token没有过期，则取已有token值，主要是为了节省调用微信api的次数
            if (!getNew && m_sAccessToken != "" && m_dAccessTokenExpire > DateTime.Now)
            {
                // Cache hit: the caller did not force a refresh, a token is stored and its expiry
                // still lies in the future, so no parsing happens.
                return true;
            }
            try
            {
                // The request URL carries the corp id and the ordinary secret from the array-based
                // Init; both are empty strings if that Init was never called.
                string url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/gettoken?corpid={0}&corpsecret={1}", m_sCorpId, m_sSecret);
                string result = @"{""errcode"":0,""errmsg"":""ok"",""access_token"":""ACCESS_TOKEN_PLACEHOLDER"",""expires_in"":7200}";
                if (String.IsNullOrEmpty(result))
                {
                    return false;
                }
                // JObject.Parse throws on text that is not a JSON object; the catch below turns
                // that into a false return.
                JObject json = JObject.Parse(result);
                // A reply without access_token yields a null token here, and calling ToString on
                // it throws, which also lands in the catch.
                m_sAccessToken = json["access_token"].ToString();
                int iExpire = (int)json["expires_in"];
                // Expiry is now plus expires_in seconds: a fetch at 10:00:00 with 7200 stores
                // 12:00:00, and calls before then return true from the cache unless getNew is
                // true.
                m_dAccessTokenExpire = DateTime.Now.AddSeconds(iExpire);

                return true;
            }
            catch (Exception ex)
            {
                // Error code 102 with the exception text goes to the base error state, readable
                // through ErrInfo, and the cached token and expiry keep their previous values.
                SetErr("获取微信Token出现异常:" + ex.Message, 102, CESEnum_ErrType.Message);
                return false;
            }
        }

        /// <summary>
        /// 获取管理员WxToken值，而非OA和CRM的Token值
        /// getNew参数默认false
        /// </summary>
        /// <returns></returns>
        public bool GetAdminAccessToken(bool getNew = false)
        {
            //如果Token没有过期，则取已有token值，主要是为了节省调用微信api的次数
            if (!getNew && m_sAdminAccessToken != "" && m_dAdminAccessTokenExpire > DateTime.Now)
            {
                // Same cache rule as GetAccessToken, but checked against the admin token and its
                // own expiry.
                return true;
            }
            try
            {
                // Identical to the ordinary request except that the admin secret, index 1 of the
                // Init array, is used.
                string url = string.Format("https://qyapi.weixin.qq.com/cgi-bin/gettoken?corpid={0}&corpsecret={1}", m_sCorpId, m_sAdminSecret);
                string result = @"{""errcode"":0,""errmsg"":""ok"",""access_token"":""ACCESS_TOKEN_PLACEHOLDER"",""expires_in"":7200}";
                if (String.IsNullOrEmpty(result))
                {
                    return false;
                }
                JObject json = JObject.Parse(result);
                m_sAdminAccessToken = json["access_token"].ToString();
                int iExpire = (int)json["expires_in"];
                // The admin expiry follows the same arithmetic: 7200 seconds after the fetch time.
                m_dAdminAccessTokenExpire = DateTime.Now.AddSeconds(iExpire);

                return true;
            }
            catch (Exception ex)
            {
                // Uses the same error code 102 as the ordinary token path; only the message text
                // tells the two failures apart.
                SetErr("获取微信管理员Token出现异常:" + ex.Message, 102, CESEnum_ErrType.Message);
                return false;
            }
        }

        /// <summary>
        /// 获取用户的Id值
        /// </summary>
        /// <param name="code"></param>
        /// <returns></returns>
        public string GetUserId(string code)
        {
            // The code argument is ignored; the returned id matches the userid of one entry in the
            // list GetWxUsers returns for department 1 or 2, so lookups that combine both methods
            // find that user.
            return "demouser";
        }

        /// <summary>
        /// 获取用户的OpenId值
        /// </summary>
        /// <param name="code"></param>
        /// <returns></returns>
        public string GetOpenId(string code)
        {
            // The code argument is ignored and the same fixed string is returned on every call.
            return @"oDemoOpenId00000000000000000";
        }

        public string GetMiniProgramOpenId(string code)
        {
            // Returns the same string as GetOpenId, whatever code is passed.
            return @"oDemoOpenId00000000000000000";
        }

        /// <summary>
        /// 创建Token菜单
        /// </summary>
        /// <param name="agentId"></param>
        /// <param name="menus"></param>
        /// <returns></returns>
        public bool CreateMenu(int agentId,string menus)
        {

            // Neither the agent id nor the menu text is read; the call reports success every time.
            return true;
        }
        /// <summary>
        /// 接收消息
        /// </summary>
        /// <param name="msgSig"></param>
        /// <param name="timestamp"></param>
        /// <param name="nonce"></param>
        /// <param name="postdata"></param>
        /// <param name="msg"></param>
        /// <returns></returns>
        public int GetWxMessage(string msgSig, string timestamp, string nonce, string postdata, out WxMessage msg)
        {
            // The out message is a newly constructed WxMessage and the return code is 0, whatever
            // was posted.
            msg = new WxMessage();
            return 0;
        }

        /// <summary>
        /// 发送消息
        /// </summary>
        /// <param name="msg"></param>
        /// <returns></returns>
        public bool SendWxMessage(int agentId, string msg)
        {
            // Reports success without reading agentId or msg.
            return true;
        }

        /// <summary>
        /// 获取JsapiTicket值，jssdk使用
        /// 参数返回JsapiTicket值，是否重新获取JsapiTicket值
        /// </summary>
        /// <returns></returns>
        public string GetJsApiSignature(string url)
        {
            //签名到时间戳，有要求。有效期为1分钟（具体自行查WX文档）
            string sStamp = Pubfunc.GetTimestamp(1);

            //随机字符串，自定义
            string sRandom = Pubfunc.RandomString(10);

            // The url argument is not used; only the timestamp and the ten-character random string
            // change between calls.
            object json = new { errcode = 0, appid = "ok", timestamp = sStamp, nonceStr = sRandom, signature = "" };

            // Json.NET keeps the anonymous type's member names, so callers receive keys errcode,
            // appid, timestamp, nonceStr and signature in that order.
            return JsonConvert.SerializeObject(json);

        }

        /// <summary>
        /// 获取媒体文件，具体为下载指定mediaid的文件
        /// </summary>
        /// <param name="mediaId"></param>
        /// <returns>返回下载文件所在的路径</returns>
        public string DownloadMediaFromWxServer(string mediaId)
        {
            // The mediaId argument is ignored; every call yields the same file name.
            string fileName = "WinForm.docx";
            string filePath = @"Upload/File/wx/" + fileName;//保存文件的目录
            // The result is the application's physical root from HttpRuntime.AppDomainAppPath
            // followed by Upload/File/wx/WinForm.docx; nothing here checks that the file exists or
            // writes it.
            string strFile = System.Web.HttpRuntime.AppDomainAppPath + filePath;

            return strFile;
        }

        #endregion

        #region .NET和JAVA都需要实现
        /// <summary>
        /// 获取微信部门数据，成功返回部门数据，失败返回空
        /// </summary>
        /// <returns></returns>
        public string GetWxDepts()
        {
            // Stays empty unless the errcode check below passes.
            string rtn = "";

            string sResult = @"{""errcode"":0,""errmsg"":""ok"",""department"":[{""id"":1,""name"":""商机销售部"",""parentid"":0,""order"":0},{""id"":2,""name"":""商机销售管理部"",""parentid"":0,""order"":0},{""id"":3,""name"":""市场部"",""parentid"":0,""order"":0},{""id"":8,""name"":""OA"",""parentid"":6,""order"":0},{""id"":9,""name"":""CRM"",""parentid"":6,""order"":0},{""id"":10,""name"":""JAVA"",""parentid"":6,""order"":0},{""id"":11,""name"":""商机管理"",""parentid"":2,""order"":0},{""id"":12,""name"":""商机销销售中心1"",""parentid"":1,""order"":1},{""id"":13,""name"":""元器件"",""parentid"":1,""order"":0},{""id"":14,""name"":""MCU"",""parentid"":1,""order"":0},{""id"":15,""name"":""商机销销售中心3"",""parentid"":1,""order"":2},{""id"":16,""name"":""商机销销售中心2"",""parentid"":1,""order"":1},{""id"":17,""name"":""商机销售管理部(原业务部)"",""parentid"":1,""order"":0},{""id"":18,""name"":""网站"",""parentid"":22,""order"":0},{""id"":30,""name"":""UI组"",""parentid"":3,""order"":0},{""id"":40,""name"":""研发"",""parentid"":3,""order"":0},{""id"":41,""name"":"".NET"",""parentid"":40,""order"":0},{""id"":42,""name"":""JAVA"",""parentid"":40,""order"":0},{""id"":43,""name"":""硬件组"",""parentid"":40,""order"":0},{""id"":44,""name"":""内核"",""parentid"":40,""order"":0},{""id"":45,""name"":""测试中心"",""parentid"":40,""order"":0},{""id"":47,""name"":""WebGL"",""parentid"":40,""order"":0},{""id"":50,""name"":""办公室"",""parentid"":35,""order"":0},{""id"":55,""name"":""运营部"",""parentid"":6,""order"":0},{""id"":56,""name"":""呼叫中心"",""parentid"":3,""order"":0},{""id"":57,""name"":""市场部"",""parentid"":3,""order"":0},{""id"":58,""name"":""行政"",""parentid"":35,""order"":0},{""id"":59,""name"":""BPM"",""parentid"":6,""order"":0},{""id"":60,""name"":""售后技术支持部"",""parentid"":1,""order"":0},{""id"":61,""name"":""测试组"",""parentid"":45,""order"":0},{""id"":62,""name"":""元器件组"",""parentid"":13,""order"":0},{""id"":63,""name"":""研发管理部"",""parentid"":40,""order"":0},{""id"":65,""name"":""公共科技"",""parentid"":40,""order"":0},{""id"":67,""name"":""运营部"",""parentid"":55,""order"":0},{""id"":68,""name"":""ERP"",""parentid"":6,""order"":10},{""id"":69,""name"":""CAPP"",""parentid"":6,""order"":9},{""id"":71,""name"":""售后技术支持中心"",""parentid"":60,""order"":0},{""id"":74,""name"":""网站SEO优化组"",""parentid"":18,""order"":1},{""id"":77,""name"":""研发专家组"",""parentid"":40,""order"":1},{""id"":78,""name"":""数据监控组"",""parentid"":18,""order"":4},{""id"":79,""name"":""OA自动化"",""parentid"":8,""order"":1},{""id"":109,""name"":""售后测试组"",""parentid"":65,""order"":10},{""id"":110,""name"":""RFID"",""parentid"":65,""order"":9},{""id"":113,""name"":""产品结构中心"",""parentid"":40,""order"":4},{""id"":114,""name"":""产品PCB热设计"",""parentid"":113,""order"":100},{""id"":118,""name"":""特色园区BF"",""parentid"":65,""order"":8},{""id"":121,""name"":""可靠性实验室"",""parentid"":40,""order"":5},{""id"":122,""name"":""近场探头"",""parentid"":123,""order"":10},{""id"":123,""name"":""EMC半电波暗室"",""parentid"":40,""order"":3}]}";

            // The literal is parsed on every call; nothing is cached between calls.
            JObject json = JObject.Parse(sResult);
            // A reply whose errcode is not 0 makes the method return an empty string, the
            // documented failure value.
            int code = (int)json["errcode"];
            if (code != 0)
            {
                return "";
            }

            // JToken.ToString formats the department array with indentation, so callers get a
            // multi-line JSON array string rather than the compact literal.
            rtn = json["department"].ToString();
            return rtn;
        }

        /// <summary>
        /// 获取所有部门下所有用户详细信息，成功返回用户详细内容，失败返回空
        /// </summary>
        /// <returns></returns>
        public string GetWxUsers(int deptId = 1, bool fetch_child = true, int status = 0, bool simple = false)
        {
            // fetch_child, status and simple are not consulted; only deptId selects the reply.
            string rtn = "";

            string sResult = "";
            //生产
            if (deptId == 2 || deptId == 1)
            {
                sResult = @"{""errcode"":0,""errmsg"":""ok"",""userlist"":[{""userid"":""yukefu01"",""name"":""客服一号"",""department"":[13],""position"":"""",""mobile"":""13800000000"",""gender"":""1"",""email"":"""",""weixinid"":"""",""avatar"":"""",""status"":4,""extattr"":{""attrs"":[]}},{""userid"":""yukefu02"",""name"":""客服二号"",""department"":[13],""position"":"""",""mobile"":""13800000001"",""gender"":""1"",""email"":"""",""weixinid"":"""",""avatar"":"""",""status"":4,""extattr"":{""attrs"":[]}},{""userid"":""User01"",""name"":""演示用户一"",""department"":[65,11],""position"":""集成电路专家"",""mobile"":""13800000010"",""gender"":""1"",""email"":""User01@corp.example"",""weixinid"":""User01"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-05-28/7408e144-8502-466b-93d3-b238a1857581.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""User02"",""name"":""演示用户二"",""department"":[12,11],""position"":""股权研发部软件总监"",""mobile"":""13800000011"",""gender"":""1"",""email"":""User02@corp.example"",""weixinid"":""User02"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-29/e09b69a2-f58a-41e8-96c1-3636db96ca98.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""User03"",""name"":""演示用户三"",""department"":[16,11],""position"":""主任"",""mobile"":""13800000012"",""gender"":""1"",""email"":""User03@corp.example"",""weixinid"":""User03"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-30/3b2e8f53-ba87-4dbc-acac-8db16c4bfcf0.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""User04"",""name"":""演示用户四"",""department"":[16,11],""position"":""系统工程师"",""mobile"":""13800000013"",""gender"":""2"",""email"":""User04@corp.example"",""weixinid"":""User04"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-30/e57cc9a1-09b9-431d-abc1-8e8f29588ea9.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""User05"",""name"":""演示用户五"",""department"":[16,11],""position"":""商机销售顾问"",""mobile"":""13800000014"",""gender"":""1"",""email"":""User05@corp.example"",""weixinid"":""User05"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-30/0d51caeb-3c00-46c8-84f7-7d189ac36fcc.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""User06"",""name"":""演示用户六"",""department"":[16,11],""position"":""高级技术专家"",""mobile"":""13800000015"",""gender"":""1"",""email"":""User06@corp.example"",""weixinid"":""User06"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2018-03-05/e41762bd-8fcb-41ea-9b6f-631fc66e775c.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""User07"",""name"":""演示用户七"",""department"":[16],""position"":""总经理"",""mobile"":""13800000016"",""gender"":""1"",""email"":""User07@corp.example"",""weixinid"":""User07"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-30/671a11ad-0891-4879-850a-cfce338c00e8.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""User08"",""name"":""演示用户八"",""department"":[16,17],""position"":""商机销售顾问"",""mobile"":""13800000017"",""gender"":""1"",""email"":""User08@corp.example"",""weixinid"":""User08"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-30/67002414-9e16-46dc-9bec-6f2de33f05cb.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""User09"",""name"":""演示用户九"",""department"":[16,17],""position"":""商机销售顾问"",""mobile"":""13800000018"",""gender"":""1"",""email"":""User09@corp.example"",""weixinid"":""User09"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-30/bc6e3cbd-7fac-49c3-8828-597b310d76b1.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""User10"",""name"":""演示用户十"",""department"":[16,17],""position"":""商机销售顾问"",""mobile"":""13800000019"",""gender"":""1"",""email"":""User10@corp.example"",""weixinid"":""User10"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-30/f91c42eb-0d30-488f-8908-165ab01bf661.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""demouser"",""name"":""演示用户"",""department"":[9,57],""position"":"""",""mobile"":""13800000020"",""gender"":""1"",""email"":""demouser@corp.example"",""weixinid"":""demouser"",""avatar"":""http://media.corp.example/Upload/wx_photo/demouser.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""yukefu03"",""name"":""客服三号"",""department"":[""13""],""position"":""客服"",""mobile"":""13800000021"",""gender"":""0"",""email"":""13800000021@corp.example"",""weixinid"":""13800000021"",""avatar"":"""",""status"":1,""extattr"":{""attrs"":[]}}]}";
            }
            else if (deptId == 3)//市场部
            {
                // Department 3 has its own list, distinct from the one shared by departments 1 and
                // 2.
                sResult = @"{""errcode"":0,""errmsg"":""ok"",""userlist"":[{""userid"":""DemoUser01"",""name"":""网站部"",""department"":[18],""position"":""网站开发人员"",""mobile"":""13800000000"",""gender"":""1"",""email"":""demouser01@corp.example"",""weixinid"":""DemoUser01"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-05-28/7408e144-8502-466b-93d3-b238a1857581.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""DemoUser02"",""name"":""网站部"",""department"":[18],""position"":""网站开发人员"",""mobile"":""13800000010"",""gender"":""1"",""email"":""demouser02@corp.example"",""weixinid"":""DemoUser02"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-29/e09b69a2-f58a-41e8-96c1-3636db96ca98.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""DemoUser03"",""name"":""网站部"",""department"":[18],""position"":""网站开发负责人"",""mobile"":""13800000022"",""gender"":""1"",""email"":""demouser03@corp.example"",""weixinid"":""DemoUser03"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-30/3b2e8f53-ba87-4dbc-acac-8db16c4bfcf0.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""DemoUser04"",""name"":""市场部"",""department"":[3],""position"":""官微开发负责人"",""mobile"":""15899999999"",""gender"":""2"",""email"":""demouser04@corp.example"",""weixinid"":""DemoUser04"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-30/e57cc9a1-09b9-431d-abc1-8e8f29588ea9.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""DemoUser05"",""name"":""市场部"",""department"":[3],""position"":""策划"",""mobile"":""12800000000"",""gender"":""1"",""email"":""demouser05@corp.example"",""weixinid"":""DemoUser03"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-30/3b2e8f53-ba87-4dbc-acac-8db16c4bfcf0.jpg"",""status"":1,""extattr"":{""attrs"":[]}},{""userid"":""DemoUser06"",""name"":""市场部"",""department"":[3],""position"":""文案"",""mobile"":""12000000000"",""gender"":""2"",""email"":""demouser06@corp.example"",""weixinid"":""DemoUser04"",""avatar"":""http://203.0.113.10/icsoc-apply/File/2017-09-30/e57cc9a1-09b9-431d-abc1-8e8f29588ea9.jpg"",""status"":1,""extattr"":{""attrs"":[]}}]}";
            }

            // For any other deptId, sResult is still empty here, so an empty string is returned
            // before parsing.
            if (String.IsNullOrEmpty(sResult))
            {
                return "";
            }
            // Parsing happens only for departments 1, 2 and 3, because every other id has already
            // returned.
            JObject json = JObject.Parse(sResult);
            int code = (int)json["errcode"];
            if (code != 0)
            {
                return "";
            }

            // As in GetWxDepts, the array comes back indented; a caller parsing it needs to accept
            // both numeric and string department entries, since both forms appear in the data.
            rtn = json["userlist"].ToString();
            return rtn;
        }

        /// <summary>
        /// 创建部门，成功返回部门ID，失败返回-1
        /// </summary>
        /// <param name="user"></param>
        /// <returns></returns>
        public int CreateDepartment(string dept)
        {
            //部门参数格式在文档上有说明，需符合格式

            string result = @"{""errcode"":0,""errmsg"":""created"",""id"":123}";

            // These initial values are overwritten by the out parameters of _ParseReturnJson
            // before they are read.
            int iErrCode = 0;
            string sErrMsg = "";
            //parentid":1,"order":1, --排序，当一个部门的数量大于1时，会报错 errcode""2201,""errmsg"":""invalid department order, can not create/update department since sibling orders conflict."

            this._ParseReturnJson(result, out iErrCode, out sErrMsg);
            // With the fixed reply errcode is 0, so this branch parses the reply a second time and
            // returns the id field, 123; the dept argument never reaches the result.
            if (iErrCode == 0)
            {
                JObject json = JObject.Parse(result);
                return int.Parse(json["id"].ToString());
            }

            // Reached only when _ParseReturnJson reports a nonzero code; that code and its message
            // go into the base error state and -1 signals failure to the caller.
            this.SetErr(sErrMsg, iErrCode, CESEnum_ErrType.Message);
            return -1;
        }
        /// <summary>
        /// 创建用户到微信，成功返回true
        /// </summary>
        /// <param name="user"></param>
        /// <returns></returns>
        public bool CreateUser(string user)
        {
            //用户参数格式在文档上有说明，需符合格式

            string result = @"{""errcode"":0,""errmsg"":""created""}";

            // Overwritten by _ParseReturnJson in the same way as in CreateDepartment.
            int iErrCode = 0;
            string sErrMsg = "";
            //s=更新时候：{"errcode":40075,"errmsg":"No permission to modify the Internationalization department.","invaliduser":""}--指权限不够
            this._ParseReturnJson(result, out iErrCode, out sErrMsg);
            // The fixed reply has errcode 0, so the user text is not read and the method returns
            // true.
            if (iErrCode == 0)
            {
                return true;
            }
            // A nonzero code, for example 40075, would be stored with its message before false is
            // returned.
            this.SetErr(sErrMsg, iErrCode, CESEnum_ErrType.Message);
            return false;

        }

        /// <summary>
        /// 更新微信端的用户信息
        /// </summary>
        /// <param name="user"></param>
        /// <returns></returns>
        public bool UpdateUser(string user)
        {
            // Reports success without reading the user argument.
            return true;
        }

        /// <summary>
        /// 解析result
        /// </summary>
        /// <param name="result"></param>
        /// <param name="errcode"></param>
        /// <param name="errmsg"></param>
        private void _ParseReturnJson(string result, out int errcode, out string errmsg)
        {
            // Out parameters must be set on every path, so success values are assigned first and
            // only changed on failure.
            errcode = 0;
            errmsg = "";

            // Input that is not a JSON object throws here, and the exception reaches the caller;
            // neither CreateDepartment nor CreateUser catches it.
            JObject json = JObject.Parse(result);
            // A reply with no errcode at all is treated as failure: code -1 and the whole raw text
            // as the message.
            if (json["errcode"] == null)
            {
                errcode = -1;
                errmsg = result;
                return;
            }
            // Both fields are read as text. If errcode is present but errmsg is not, the null
            // token's ToString throws before the comparison.
            string erc = json["errcode"].ToString();
            string erm = json["errmsg"].ToString();
            // Comparison is on the string form, so errcode 0 leaves the success defaults in place,
            // while errcode 40075 sets errcode to 40075 and errmsg to the reply's message.
            if (erc != "0")
            {
                // int.Parse needs the errcode text to be an integer; anything else throws
                // FormatException to the caller.
                errcode = int.Parse(erc);
                errmsg = erm;
            }
        }
        #endregion
        #region IWxHelper 成员


        /// <summary>
        /// Explicit interface implementation: callers holding an IWxHelper read the same base
        /// ErrInfo that SetErr fills in the methods above.
        /// </summary>
        CESError IWxHelper.ErrInfo
        {
            get { return base.ErrInfo; }
        }

        #endregion

    }
}
