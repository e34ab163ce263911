/*
 * Talks to the DingTalk open API over HTTP. Init stores the corp id, secret, agent id and optional
 * app key, and the endpoint methods first call GetAccessToken, which fetches a token once and
 * reuses it until a locally computed expiry. Each call builds a URL with the token, sends it
 * through WebUtility with m_err passed by ref, and reads errcode and errmsg with _ParseReturnJson;
 * non-zero codes go to SetErr and to the log. The endpoint wrappers catch exceptions and return
 * false, -1, null or an empty string on failure. GetJsApiSignature adds a cached jsapi ticket and
 * a SHA-1 signature for page-side JS configuration.
 */
namespace EsWeb.Models
{
    using System;
    using System.Collections.Generic;
    using System.Text;
    using System.Web;

    /// <summary>
    /// 与钉钉的通信类库
    /// </summary>
    public class DingHelper : ESBaseObj, IDingHelper
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// Returns the cached token without refreshing it, so the value is empty, or possibly past
        /// its expiry, until GetAccessToken has succeeded.
        /// </summary>
        public string AccessToken()
        {
            return m_sAccessToken;
        }

        /// <summary>
        /// 获取钉钉的 access_token
        /// </summary>
        /// <returns></returns>
        public bool GetAccessToken(bool getNew = false)
        {
            // The cached token is reused unless getNew is true, no token is held, or its expiry
            // has passed. With m_expires_in at 7200, a token fetched at time T is reused until T
            // plus two hours.
            if (!getNew && m_sAccessToken != "" && m_dAccessTokenExpire > System.DateTime.Now)    // 还没到有效期
            {
                return true ;
            }
            try
            {
                string url = "";
                // A non-empty app key selects the appkey/appsecret query; otherwise the corp id is
                // sent with the same secret as corpsecret.
                if (m_sAppKey != "")
                {
                    url = string.Format("https://oapi.dingtalk.com/gettoken?appkey={0}&appsecret={1}",
                        m_sAppKey, m_sSecret);
                }
                else
                {
                    url = string.Format("https://oapi.dingtalk.com/gettoken?corpid={0}&corpsecret={1}",
                        m_sCorpId, m_sSecret);
                }

                var result = WebUtility.GetData(ref m_err, url);
                // An empty reply returns false, with whatever error WebUtility.GetData left in
                // m_err.
                if (string.IsNullOrEmpty(result))
                {
                    return false;
                }
                Newtonsoft.Json.Linq.JObject jo = Newtonsoft.Json.Linq.JObject.Parse(result);
                // A reply without access_token makes this line throw, and the catch turns that
                // into error 102.
                m_sAccessToken = jo["access_token"].ToString();
                // Expiry is set from the fixed m_expires_in, not from any expires_in in the reply.
                m_dAccessTokenExpire = System.DateTime.Now.AddSeconds(m_expires_in);
                return true;
            }
            catch (Exception e)
            {
                // Parse failures and a missing access_token both land here, and the previously
                // cached token is left in place.
                SetErr("获取钉钉 access_token 出错: " + e.Message, 102);
                return false;
            }
        }

        /// <summary>
        /// 解析钉钉的返回
        /// </summary>
        /// <param name="result">返回的结果</param>
        /// <param name="errcode">(out) 错误代码</param>
        /// <param name="errmsg">(out) 错误消息</param>
        private void _ParseReturnJson(string result, out int errcode, out string errmsg)
        {
            // These defaults mean success, and every caller treats errcode 0 as OK. The body must
            // be a JSON object, or JObject.Parse throws into the caller's catch.
            errcode = 0;
            errmsg = "";

            Newtonsoft.Json.Linq.JObject jo = Newtonsoft.Json.Linq.JObject.Parse(result);

            // A reply with no errcode key is treated as failure code -1, with the whole body as
            // the message.
            if (jo["errcode"] == null)
            {
                errcode = -1;
                errmsg = result; ;
                return;
            }

            string oo = jo["errcode"].ToString();
            string oom = jo["errmsg"].ToString();

            // Codes are compared as text, so "0" leaves the defaults. Any other value must parse
            // as an int; for example, "42" becomes errcode 42.
            if (oo != "0")
            {
                errcode = Int32.Parse(oo);
                errmsg = oom;
            }
        }

        /// <summary>
        /// 发送钉钉的 工作通知消息
        /// </summary>
        /// <param name="agentId">企业应用的 id</param>
        /// <param name="msg">消息内容</param>
        /// <returns></returns>
        public bool SendDingMessage(long agentId, string msg)
        {
            try
            {
                // The token is fetched lazily. On failure this method only logs and returns false,
                // leaving m_err as GetAccessToken set it.
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get accesstoken");
                    return false;
                }

                // msg is posted verbatim as the JSON body of the asynchronous corp-conversation
                // send, so the caller builds the whole payload.
                string url = string.Format("https://oapi.dingtalk.com/topapi/message/corpconversation/asyncsend_v2?access_token={0}",
                    m_sAccessToken);
                string result = "";
                result = WebUtility.PostJsonData(ref m_err, url, msg);
                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(result, out errcode, out errmsg);
                // Request and reply are logged whether or not the send succeeded.
                StateManager.log.log(string.Format("Send Message to DingTalk:\r\n {0} \r\n return: {1}", msg, result ));

                if (errcode == 0)
                {
                    return true;
                }
                else
                {
                    // SetErr stores the API's message and code in m_err, which the following log
                    // line prints.
                    SetErr(errmsg, errcode);
                    errmsg = m_err.ToString();
                    StateManager.log.log("SendMessage Error: " + m_err.ToString());
                    return false;
                }
            }
            catch (Exception e)
            {
                StateManager.log.log("Error in DingSendMessage: " + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Must run before any API call. The app key chooses the token query in GetAccessToken, and
        /// the agent id is kept as text for GetJsApiSignature's reply.
        /// </summary>
        public void Init(string corpId, string secret, long agentId, string appKey)
        {
            m_sCorpId = corpId;
            m_sSecret = secret;
            m_sAgentId = agentId.ToString();
            m_sAppKey = appKey;
        }

        /// <summary>
        /// Exchanges a login code for the user's id; any failure returns an empty string.
        /// </summary>
        public string GetUserId(string code)
        {
            string result = "";
            try
            {
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get GetUserId()");
                    return "";
                }

                string url = string.Format("https://oapi.dingtalk.com/user/getuserinfo?access_token={0}&code={1}",
                    m_sAccessToken, code);
                result = WebUtility.GetData(ref m_err, url);

                if (string.IsNullOrEmpty(result)) return "";

                Newtonsoft.Json.Linq.JObject jo = Newtonsoft.Json.Linq.JObject.Parse(result);
                // An error reply has no userid, so this line throws, and the catch logs the raw
                // reply.
                string userId = jo["userid"].ToString();
                return userId;
            }
            catch (Exception e)
            {
                StateManager.log.log("Error in DingHelper::GetUserId(): " + e.Message + " result = " + result);
                return "";
            }
        }

        /// <summary>
        /// Subscribes urlCallBack to the user add, modify and leave contact events, sending token
        /// and aes key for the callback. Unlike most methods here, the body goes through PostData
        /// rather than PostJsonData.
        /// </summary>
        public bool RegisterCallBack(string urlCallBack, string token, string aeskey)
        {
            try
            {
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get RegisterCallBack()");
                    return false;
                }

                string url = string.Format("https://oapi.dingtalk.com/call_back/register_call_back?access_token={0}",
                    m_sAccessToken);
                string result = "";
                var param = new
                {
                    call_back_tag = new[] { "user_add_org", "user_modify_org", "user_leave_org" },
                    token = token,
                    aes_key = aeskey,
                    url = urlCallBack
                };
                result = WebUtility.PostData(ref m_err, url, Newtonsoft.Json.JsonConvert.SerializeObject(param));
                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(result, out errcode, out errmsg);

                if (errcode == 0)
                {
                    return true;
                }
                else
                {
                    SetErr(errmsg, errcode);
                    errmsg = m_err.ToString();
                    StateManager.log.log("RegisterCallBack() Error: " + m_err.ToString());
                    return false;
                }
            }
            catch (Exception e)
            {
                StateManager.log.log("Error in RegisterCallBack(): " + e.Message);
                return false;
            }
        }

        //http请求方式: POST https://oapi.dingtalk.com/department/create?access_token=ACCESS_TOKEN
        public int CreateDept(DingDept dept)
        {
            try
            {
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get CreateDept()");
                    return -1;
                }

                string url = string.Format("https://oapi.dingtalk.com/department/create?access_token={0}",
                    m_sAccessToken);
                string result = "";
                var param = new
                {
                    name = dept.name,
                    parentid = dept.parentid
                };
                result = WebUtility.PostJsonData(ref m_err, url, Newtonsoft.Json.JsonConvert.SerializeObject(param));
                int errcode = 0;
                string errmsg = "";
                int id = 0;

                // The reply is parsed here so that the id can be read once _ParseReturnJson
                // confirms success.
                Newtonsoft.Json.Linq.JObject jo = Newtonsoft.Json.Linq.JObject.Parse(result);
                _ParseReturnJson(result, out errcode, out errmsg);

                if (errcode == 0)
                {
                    // A success reply without id throws here, and the catch returns -1.
                    id = Int32.Parse(jo["id"].ToString());
                    return id;
                }
                else
                {
                    SetErr(errmsg, errcode);
                    errmsg = m_err.ToString();
                    StateManager.log.log("CreateDept() Error: " + m_err.ToString());
                    return -1;
                }
            }
            catch (Exception e)
            {
                StateManager.log.log("Error in CreateDept(): " + e.Message);
                return -1;
            }
        }

        //https://oapi.dingtalk.com/department/update?access_token=ACCESS_TOKEN
        public bool UpdateDept(DingDept dept)
        {
            try
            {
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get UpdateDept()");
                    return false;
                }

                string url = string.Format("https://oapi.dingtalk.com/department/update?access_token={0}",
                    m_sAccessToken);
                string result = "";
                var param = new
                {
                    name = dept.name,
                    parentid = dept.parentid,
                    order = dept.order,
                    id = dept.id,
                    createDeptGroup = dept.createDeptGroup,
                    deptHiding = dept.deptHiding,
                    deptPerimits = dept.deptPerimits,
                    userPerimits = dept.userPerimits,
                    outerDept = dept.outerDept,
                    outerPermitDepts = dept.outerPermitDepts,
                    outerPermitUsers = dept.outerPermitUsers
                };
                result = WebUtility.PostJsonData(ref m_err, url, Newtonsoft.Json.JsonConvert.SerializeObject(param));
                int errcode = 0;
                string errmsg = "";

                _ParseReturnJson(result, out errcode, out errmsg);

                if (errcode == 0)
                {
                    return true;
                }
                else
                {
                    SetErr(errmsg, errcode);
                    errmsg = m_err.ToString();
                    StateManager.log.log("UpdateDept() Error: " + m_err.ToString());
                    return false;
                }
            }
            catch (Exception e)
            {
                StateManager.log.log("Error in UpdateDept(): " + e.Message);
                return false;
            }
        }

        //http://https://oapi.dingtalk.com/department/delete?access_token=xxx&id=1
        public bool DeleteDept(int deptId)
        {
            try
            {
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get DeleteDept()");
                    return false;
                }

                // Deletion is a GET with the id in the query string; an empty reply returns false.
                string url = string.Format("https://oapi.dingtalk.com/department/delete?access_token={0}&id={1}",
                    m_sAccessToken, deptId);
                string result = "";
                result = WebUtility.GetData(ref m_err, url);
                if (string.IsNullOrEmpty(result)) return false;

                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(result, out errcode, out errmsg);

                if (errcode == 0)
                {
                    return true;
                }
                else
                {
                    SetErr(errmsg, errcode);
                    errmsg = m_err.ToString();
                    StateManager.log.log("DeleteDept() Error: " + m_err.ToString());
                    return false;
                }
            }
            catch (Exception e)
            {
                StateManager.log.log("Error in DeleteDept(): " + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Returns the reply's department array as JSON text for DingDepts.GetAll, or null on
        /// failure, so that caller's empty check copies ErrInfo.
        /// </summary>
        public string GetDepts()
        {
            try
            {
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get GetDepts()");
                    return null;
                }

                string url = string.Format("https://oapi.dingtalk.com/department/list?access_token={0}",
                    m_sAccessToken);
                string result = "";
                result = WebUtility.GetData(ref m_err, url);
                if (string.IsNullOrEmpty(result)) return null;

                int errcode = 0;
                string errmsg = "";
                Newtonsoft.Json.Linq.JObject jo = Newtonsoft.Json.Linq.JObject.Parse(result);
                _ParseReturnJson(result, out errcode, out errmsg);

                if (errcode == 0)
                {
                    // A success reply without a department key throws here, and the method returns
                    // null.
                    return jo["department"].ToString();
                }
                else
                {
                    SetErr(errmsg, errcode);
                    errmsg = m_err.ToString();
                    StateManager.log.log("GetDepts() Error: " + m_err.ToString());
                    return null;
                }
            }
            catch (Exception e)
            {
                StateManager.log.log("Error in GetDepts(): " + e.Message);
                return null;
            }
        }

        public bool CreateUser(DingUser user)
        {
            try
            {
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get CreateUser()");
                    return false;
                }

                string url = string.Format("https://oapi.dingtalk.com/user/create?access_token={0}",
                    m_sAccessToken);
                string result = "";

                // Only the length is checked: any 11-character string passes, and any other length
                // fails with -1 before the request is sent. A null mobile throws, and the catch
                // returns false.
                if (user.mobile.Length != 11)
                {
                    SetErr("手机号码格式不正确，请输入11位手机号码。", -1);
                    return false;
                }
                // Only userid, name, department, mobile and email are sent on creation.
                var param = new
                {
                    userid = user.userid,
                    name = user.name,
                    department = user.department,
                    mobile = user.mobile,
                    email = user.email
                };
                result = WebUtility.PostJsonData(ref m_err, url, Newtonsoft.Json.JsonConvert.SerializeObject(param));
                int errcode = 0;
                string errmsg = "";

                _ParseReturnJson(result, out errcode, out errmsg);

                if (errcode == 0)
                {
                    return true;
                }
                else
                {
                    SetErr(errmsg, errcode);
                    errmsg = m_err.ToString();
                    StateManager.log.log("CreateUser() Error: " + m_err.ToString());
                    return false;
                }
            }
            catch (Exception e)
            {
                StateManager.log.log("Error in CreateUser(): " + e.Message);
                return false;
            }
        }

        public bool UpdateUser(DingUser user)
        {
            try
            {
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get UpdateUser()");
                    return false;
                }

                string url = string.Format("https://oapi.dingtalk.com/user/update?access_token={0}",
                    m_sAccessToken);
                string result = "";
                // isAdmin, dingId, isLeader, isBoss, active and avatar are not sent, and
                // orderInDepts goes out as whatever string it holds.
                var param = new
                {
                    userid = user.userid,  //必须，”一个userId、不能更改，默认设置为员工的手机号“
                    name = user.name,   //成员名称。长度为1~64个字符, 如果不更新请务必不要设置空值。
                    orderInDepts = user.orderInDepts, //{\"行政部\":40151269005717}”. 这是一个map，在一个或多个部门中的排序号。
                    department = user.department,     //成员所属部门id列表, 如果不更新请务必不要设置空值。
                    position = user.position,   //职位信息。长度为0~64个字符。
                    mobile = user.mobile,       // necessary: 手机号码，企业内必须唯一，mobile/email 二者不能同时为空。格式不正确会返回400错误。
                    tel = user.tel,
                    workPlace = user.workPlace,   //办公地点。长度为0~64个字符。
                    remark = user.remark,         //备注。长度为0~2000个字符。
                    email = user.email,            //邮箱地址。长度为0~64个字符。必须填写正确的邮箱格式。
                    jobnumber = user.jobnumber,
                    isHide = user.isHide,
                    isSenior = user.isSenior
                };
                result = WebUtility.PostJsonData(ref m_err, url, Newtonsoft.Json.JsonConvert.SerializeObject(param));
                int errcode = 0;
                string errmsg = "";

                _ParseReturnJson(result, out errcode, out errmsg);

                if (errcode == 0)
                {
                    return true;
                }
                else
                {
                    SetErr(errmsg, errcode);
                    errmsg = m_err.ToString();
                    StateManager.log.log("UpdateUser() Error: " + m_err.ToString());
                    return false;
                }
            }
            catch (Exception e)
            {
                StateManager.log.log("Error in CreateUser(): " + e.Message);
                return false;
            }
        }

        public bool DeleteUser(int userId)
        {
            try
            {
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get DeleteUser()");
                    return false;
                }

                // The int userId is written into the query string of a GET request; an empty reply
                // returns false.
                string url = string.Format("https://oapi.dingtalk.com/user/delete?access_token={0}&userid={1}",
                    m_sAccessToken, userId);
                string result = "";
                result = WebUtility.GetData(ref m_err, url);
                if (string.IsNullOrEmpty(result)) return false;

                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(result, out errcode, out errmsg);

                if (errcode == 0)
                {
                    return true;
                }
                else
                {
                    SetErr(errmsg, errcode);
                    errmsg = m_err.ToString();
                    StateManager.log.log("DeleteUser() Error: " + m_err.ToString());
                    return false;
                }

            }
            catch (Exception e)
            {
                StateManager.log.log("Error in DeleteUser(): " + e.Message);
                return false;
            }
        }

        //批量删除
        public bool BatchDeleteUsers(List<int> listUserId)
        {
            try
            {
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get BatchDeleteUsers()");
                    return false;
                }

                // This posts to the user/batchdelete address.
                string url = string.Format("https://oapi.dingtalk.com/user/batchdelete?access_token={0}",
                    m_sAccessToken);

                string result = "";
                // The ids are serialized as a JSON array under useridlist.
                var param = new
                {
                    useridlist = listUserId
                };
                result = WebUtility.PostJsonData(ref m_err, url, Newtonsoft.Json.JsonConvert.SerializeObject(param));
                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(result, out errcode, out errmsg);

                if (errcode == 0)
                {
                    return true;
                }
                else
                {
                    SetErr(errmsg, errcode);
                    errmsg = m_err.ToString();
                    StateManager.log.log("BatchDeleteUsers() Error: " + m_err.ToString());
                    return false;
                }
            }
            catch (Exception e)
            {
                StateManager.log.log("Error in CreateUser(): " + e.Message);
                return false;
            }
        }

        public string GetDeptUsers(int deptId)
        {
            try
            {
                if (!GetAccessToken())
                {
                    StateManager.log.log("fail to get GetDeptUser()");
                    return null;
                }

                // Only one page is read, at offset 0 with size 100, so a department with more
                // members yields just its first 100 entries.
                string url = string.Format("https://oapi.dingtalk.com/user/listbypage?access_token={0}&department_id={1}&offset=0&size=100",
                    m_sAccessToken, deptId);
                string result = "";
                result = WebUtility.GetData(ref m_err, url);
                if (string.IsNullOrEmpty(result)) return null;

                int errcode = 0;
                string errmsg = "";
                Newtonsoft.Json.Linq.JObject jo = Newtonsoft.Json.Linq.JObject.Parse(result);
                _ParseReturnJson(result, out errcode, out errmsg);

                if (errcode == 0)
                {
                    // Returns the userlist array as JSON text; a reply without that key throws,
                    // and the method returns null.
                    return jo["userlist"].ToString();
                }
                else
                {
                    SetErr(errmsg, errcode);
                    errmsg = m_err.ToString();
                    StateManager.log.log("GetDeptUser() Error: " + m_err.ToString());
                    return null;
                }
            }
            catch (Exception e)
            {
                StateManager.log.log("Error in GetDeptUser(): " + e.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns a JSON string in each outcome: errno -1 when the ticket cannot be obtained, -2
        /// when the signature is empty, and 0 with agentId, corpId, timeStamp, nonceStr and
        /// signature on success. Exceptions from _GetJsapiTicket are not caught here.
        /// </summary>
        public string GetJsApiSignature(string url)
        {
            if (!_GetJsapiTicket())
            {
                var retObj1 = new
                {
                    errno = -1,
                    errinfo = m_err.ToString()
                };
                return Newtonsoft.Json.JsonConvert.SerializeObject(retObj1);
            }

            string timeStamp = _GetTimestamp();
            string nonceStr = Pubfunc.RandomString(10) ;
            // The signed string lists jsapi_ticket, noncestr, timestamp and url in that order. The
            // same timestamp and nonce are returned so the page can pass them alongside the
            // signature.
            string stringForSign = "jsapi_ticket=" + m_sJsapiTicket + "&noncestr=" + nonceStr + "&timestamp=" + timeStamp + "&url=" + url ;
            string signature = _SHA1(stringForSign);
            if (signature == "")
            {
                var retObj1 = new
                {
                    errno = -2,
                    errinfo = m_err.ToString()
                };
                return Newtonsoft.Json.JsonConvert.SerializeObject(retObj1);
            }

            var retObj = new
            {
                errno = 0,
                agentId = m_sAgentId,
                corpId = m_sCorpId,
                timeStamp = timeStamp,
                nonceStr = nonceStr,
                signature = signature
            };

            return Newtonsoft.Json.JsonConvert.SerializeObject(retObj);
        }

        /// <summary>
        /// Empty means no token is cached; GetAccessToken fills it.
        /// </summary>
        private string m_sAccessToken = "";
        /// <summary>
        /// Starts at construction time, so it is already due. The first call fetches a token in any
        /// case, because none is held.
        /// </summary>
        private DateTime m_dAccessTokenExpire = DateTime.Now;
        
        private string m_sCorpId = "";
        private string m_sSecret = "";
        private string m_sAppKey = "";
        private string m_sAgentId = "" ;

        private DateTime m_dSsoTokenExpire = DateTime.Now ;
        private DateTime m_dSNSTokenExpire = DateTime.Now ;

        /// <summary>
        /// Cached ticket and its expiry, refreshed by _GetJsapiTicket from the reply's expires_in.
        /// </summary>
        private string m_sJsapiTicket = "" ;
        private DateTime m_dJsapiTicketExpire = DateTime.Now ;
       
        /// <summary>
        /// Token lifetime in seconds assumed by GetAccessToken; 7200 seconds is two hours.
        /// </summary>
        private int m_expires_in = 7200;

        /// <summary>
        /// Counts whole seconds from the epoch date in the code up to DateTime.Now; the int cast
        /// drops the fraction.
        /// </summary>
        protected static string _GetTimestamp()
        {
            DateTime timeStampBeginTime = new DateTime(1970, 1, 1);
            TimeSpan ts = DateTime.Now - timeStampBeginTime;
            int sJMts = (int)ts.TotalSeconds;
            return sJMts.ToString();
        }

        /// <summary>
        /// Hashes the ASCII bytes of source and returns 40 lowercase hex characters, with
        /// BitConverter's dash-separated output stripped and lowered. ASCIIEncoding turns each
        /// non-ASCII character into '?', so such characters are signed as '?'.
        /// </summary>
        protected string _SHA1(string source)
        {
            System.Security.Cryptography.SHA1 sha1 = new System.Security.Cryptography.SHA1CryptoServiceProvider();        //实例化加密生成Sha1对象,
            System.Text.ASCIIEncoding asciiEncoding = new System.Text.ASCIIEncoding();                //实例化ASCIIEncoding对象
            byte[] byteStr = asciiEncoding.GetBytes(source);
            byte[] shaStr = sha1.ComputeHash(byteStr);                      //加密
            string result = BitConverter.ToString(shaStr).Replace("-", "").ToLower() ;           // 转化成字符串.
            return result ;
        }

        private bool _GetJsapiTicket()
        {
            // A cached, unexpired ticket is reused, which skips the access-token step entirely.
            if (m_sJsapiTicket != "" && m_dJsapiTicketExpire > System.DateTime.Now)    // 还没到有效期
            {
                return true;
            }

            // 先获取 access_token
            if (!GetAccessToken())
            {
                return false;
            }

            string url = string.Format("https://oapi.dingtalk.com/get_jsapi_ticket?access_token={0}",
                m_sAccessToken);
            string result = WebUtility.GetData(ref m_err, url);
            // This method has no try/catch, so an empty or non-JSON reply, or a missing key,
            // throws out past GetJsApiSignature to its caller.
            Newtonsoft.Json.Linq.JObject jo = Newtonsoft.Json.Linq.JObject.Parse(result);
            int errcode = (int)jo["errcode"];
            string errmsg = jo["errmsg"].ToString();
            if (errcode != 0)
            {
                // A non-zero errcode is recorded, and the cached ticket stays as it was.
                SetErr(errmsg, errcode, CESEnum_ErrType.DBErr);
                return false;
            }

            m_sJsapiTicket = jo["ticket"].ToString();
            // Unlike the access token, the ticket's lifetime comes from the reply's expires_in.
            int expireInSeconds = (int)jo["expires_in"];
            m_dJsapiTicketExpire = System.DateTime.Now.AddSeconds(expireInSeconds);

            // Logs the absolute expiry time rather than the seconds count.
            StateManager.log.log("_GetJsapiTicket(): ticket obtained" + "\r\n" + "expire_in=" + m_dJsapiTicketExpire.ToString());

            return true;
        }
    }

}
