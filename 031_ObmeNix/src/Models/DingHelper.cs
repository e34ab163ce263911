/*
 * Wraps the DingTalk server API to send messages, register approval callbacks, manage departments
 * and members, and build signed JS-API configuration for web pages. Init stores the credentials.
 * Every API method then calls GetAccessToken, which reuses a cached token until a locally computed
 * expiry passes, and puts that token in the query string. The method sends a GET or POST through
 * WebUtility and checks the reply with _ParseReturnJson. A non-zero errcode is recorded with
 * SetErr and logged, and failure reaches the caller only as false, -1, null or "", with detail
 * left in m_err.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Net.Http;
using System.IO.Compression;
using System.Text;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

using System.Security.Cryptography;

namespace ObmeNix.Models
{
    /// <summary>
    /// Keeps the token, ticket and credentials in instance fields, so one instance carries its
    /// cache across calls; no locking guards the cached fields.
    /// </summary>
    public class DingHelper : ESBaseObj, IDingHelper
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// Cached access token; an empty string means none has been fetched yet, and GetAccessToken
        /// then always calls the server.
        /// </summary>
        private string m_sAccessToken;
        /// <summary>
        /// Local time after which the cached token is treated as stale; it is computed from
        /// m_expires_in, not from the server reply.
        /// </summary>
        private DateTime m_dAccessTokenExpire;

        /// <summary>
        /// Corp id used only when m_sAppKey is empty; it is also echoed to the page by
        /// GetJsApiSignature.
        /// </summary>
        private string m_sCorpId;
        /// <summary>
        /// Secret paired with either the app key or the corp id, whichever form GetAccessToken
        /// picks.
        /// </summary>
        private string m_sSecret;
        /// <summary>
        /// When non-empty, GetAccessToken uses the appkey/appsecret query form instead of
        /// corpid/corpsecret.
        /// </summary>
        private string m_sAppKey;
        /// <summary>
        /// Held as text because Init converts the int agent id; only GetJsApiSignature reads it,
        /// copying it into the returned config.
        /// </summary>
        private string m_sAgentId;

        private DateTime m_dSsoTokenExpire;
        private DateTime m_dSNSTokenExpire;

        /// <summary>
        /// Cached JS-API ticket; an empty string forces _GetJsapiTicket to fetch a new one.
        /// </summary>
        private string m_sJsapiTicket;
        /// <summary>
        /// Unlike the token expiry, this is taken from the expires_in value in the server's ticket
        /// reply.
        /// </summary>
        private DateTime m_dJsapiTicketExpire;

        /// <summary>
        /// Token lifetime in seconds, fixed at 7200 (two hours) in the constructor and added to the
        /// fetch time on each refresh.
        /// </summary>
        private Int32 m_expires_in;

        /// <summary>
        /// All expiries start at the current time and every cached string starts empty, so the
        /// first token and ticket requests always go to the server.
        /// </summary>
        public DingHelper()
        {
            m_sAccessToken = "";
            m_dAccessTokenExpire = DateTime.Now;

            m_sCorpId = "";
            m_sSecret = "";
            m_sAppKey = "";

            m_sAgentId = "";

            m_dSsoTokenExpire = DateTime.Now;
            m_dSNSTokenExpire = DateTime.Now;

            m_sJsapiTicket = "";
            m_dJsapiTicketExpire = DateTime.Now;

            m_expires_in = 7200;
        }

        /// <summary>
        /// 获取Token
        /// 错误：false，调用ErrInfo()查看错误.；正确：true.
        /// </summary>
        /// <returns></returns>
        public bool GetAccessToken(bool getNew = false)
        {
            // The cache is used only if the token is non-empty, getNew is false and the expiry is
            // strictly in the future. For example, a token fetched at 10:00:00 is reused until
            // 12:00:00, and a call at exactly 12:00:00 refetches it.
            if (!getNew && m_sAccessToken != "" && m_dAccessTokenExpire > DateTime.Now)
                return true;

            try
            {
                //访问URL获取返回结果
                string sUrl = "";
                // Picks the credential form by whether Init was given a non-empty app key; with
                // neither set, the query carries empty values.
                if (m_sAppKey != "")
                    sUrl = string.Format("https://oapi.dingtalk.com/gettoken?appkey={0}&appsecret={1}", m_sAppKey, m_sSecret);
                else
                    sUrl = string.Format("https://oapi.dingtalk.com/gettoken?corpid={0}&corpsecret={1}", m_sCorpId, m_sSecret);

                // m_err is passed by reference, so the helper can replace the error state before
                // this method inspects the result.
                string result = WebUtility.GetData(ref m_err, sUrl);

                // An empty reply returns false without calling SetErr, so ErrInfo shows whatever
                // the helper left in m_err.
                if (string.IsNullOrEmpty(result))
                    return false;

                JObject jo = JObject.Parse(result);
                // If the reply has no access_token, for example an error body, the indexer yields
                // null and ToString throws. The catch below then records error 102 and the old
                // expiry is left unchanged.
                m_sAccessToken = jo["access_token"].ToString();
                // The expiry counts from when the reply was parsed, not when the request was sent.
                m_dAccessTokenExpire = DateTime.Now.AddSeconds(m_expires_in);

                return true;
            }
            catch (System.Exception ex)
            {
                // Every exception on this path, including bad JSON and a missing token field, is
                // reported as code 102 with the exception text appended.
                SetErr("获取钉钉Token失败:" + ex.Message, 102, CESEnum_ErrType.err_code_exp);
                return false;
            }
        }

        /// <summary>
        /// Reduces a reply to (errcode, errmsg). It returns (0, "") for success, (-1, raw body)
        /// when errcode is absent, and otherwise the parsed code and message. Null or invalid JSON
        /// throws from JObject.Parse, and the callers' catch blocks handle that.
        /// </summary>
        private void _ParseReturnJson(string result, out int errcode, out string errmsg)
        {
            errcode = 0;
            errmsg = "";
            JObject jo = JObject.Parse(result);
            // A body with no errcode field is treated as failure with code -1, and the whole body
            // becomes the message so it appears in the log.
            if (jo["errcode"] == null)
            {
                errcode = -1;
                errmsg = result;
                return;
            }
            // The errcode is compared as text, so only the exact string "0" counts as success. An
            // errmsg field must also be present, or ToString on null throws.
            string codestr = jo["errcode"].ToString();
            string msgstr = jo["errmsg"].ToString();
            if (codestr != "0")
            {
                // Int32.Parse throws for codes that are not integers or do not fit in an int; the
                // exception reaches the caller's catch.
                errcode = Int32.Parse(codestr);
                errmsg = msgstr;
            }
        }

        /// <summary>
        /// 发送钉钉消息
        /// 错误：false；正确：true.
        /// </summary>
        /// <param name="msg"></param>
        /// <returns></returns>
        public bool SendDingMessage(int agentId,string msg)
        {
            // msg is posted verbatim as the JSON body, so the caller must supply the complete
            // payload the endpoint expects.
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    // Token failure is only logged here; the error detail stays in m_err from
                    // GetAccessToken.
                    StateManager.log.log("访问钉钉发送消息消息前获取access_token失败");
                    return false;
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/message/send?access_token={0}", m_sAccessToken);

                string DcRequestData = "";
                // 2.post提交  发送给企业号应用
                DcRequestData = WebUtility.PostJsonData(ref m_err, sUrl, msg);
                int errcode = 0;
                string errmsg = "";
                // A null or empty reply makes JObject.Parse throw, which lands in the catch below
                // and returns false with only a log entry.
                _ParseReturnJson(DcRequestData, out errcode, out errmsg);
                if (errcode != 0)
                {
                    // The server's errmsg and errcode become the stored error, and m_err's text
                    // form is what gets logged.
                    SetErr(errmsg, errcode, CESEnum_ErrType.err_code_exp);
                    errmsg = m_err.ToString();
                    StateManager.log.log("发送钉钉消息错误：" + m_err.ToString());
                    return false;
                }
                return true;
            }
            catch (System.Exception ex)
            {
                // Exceptions are logged but not passed to SetErr, so ErrInfo may still describe an
                // earlier failure.
                StateManager.log.log("发送钉钉消息异常:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Must run before any API method, or the token request carries empty credentials. It does
        /// not clear the cached token, so a token fetched under the old credentials stays in use
        /// until it expires or GetAccessToken(true) is called.
        /// </summary>
        public void Init(string corpId, string secret, int agentId, string appKey)
        {
            m_sCorpId = corpId;
            m_sSecret = secret;
            m_sAgentId = agentId.ToString();
            m_sAppKey = appKey;
        }

        /// <summary>
        /// 根据code获取成员信息
        /// 错误：""；正确：userId
        /// </summary>
        /// <returns></returns>
        public string GetUserId(string code)
        {
            string result = "";
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    StateManager.log.log("根据code获取成员信息前,获取access_token失败");
                    return "";
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/user/getuserinfo?access_token={0}&code={1}", m_sAccessToken, code);

                // The reply is not checked for errcode. An error body without userid makes
                // ToString on null throw, and that ends in the catch below.
                result = WebUtility.GetData(ref m_err, sUrl);
                if (string.IsNullOrEmpty(result))
                    return "";

                JObject jo = JObject.Parse(result);
                return jo["userid"].ToString();
            }
            catch (System.Exception ex)
            {
                // The raw reply is appended to the log line so the server's error body can be seen
                // even though it is never parsed.
                StateManager.log.log("根据code获取成员信息异常:" + ex.Message + " rcv:" + result);
                return "";
            }
        }

        /// <summary>
        /// 注册回调URL
        /// 错误：false；正确：true.
        /// </summary>
        /// <returns></returns>
        public bool RegisterCallBack(string urlCallBack, string token, string aeskey)
        {
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    StateManager.log.log("注册回调URL前获取access_token失败");
                    return false;
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/call_back/register_call_back?access_token={0}", m_sAccessToken);

                string DcRequestData = "";
                // 2.post提交  
                var regJson = new
                {
                    call_back_tag = "bpms_task_change,bpms_instance_change",
                    token = token,
                    aes_key = aeskey,
                    url = urlCallBack,
                };
                // This call goes through PostData, while the other POST methods here use
                // PostJsonData.
                DcRequestData = WebUtility.PostData(ref m_err, sUrl, JsonConvert.SerializeObject(regJson));
                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(DcRequestData, out errcode, out errmsg);
                if (errcode != 0)
                {
                    SetErr(errmsg, errcode, CESEnum_ErrType.err_code_exp);
                    errmsg = m_err.ToString();
                    StateManager.log.log("注册回调URL错误：" + m_err.ToString());
                    return false;
                }
                return true;
            }
            catch (System.Exception ex)
            {
                StateManager.log.log("注册回调URL异常:" + ex.Message);
                return false;
            }
        }


        /// <summary>
        /// 创建部门
        /// 错误：-1；正确：部门id.
        /// </summary>
        /// <param name="dept"></param>
        /// <returns></returns>
        public int CreateDept(DingDept dept)
        {
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    StateManager.log.log("创建部门前获取access_token失败");
                    return -1;
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/department/create?access_token={0}", m_sAccessToken);

                string DcRequestData = "";
                // 2.post提交  
                var deptJson = new
                {
                    name = dept.name,
                    parentid = dept.parentid,
                };
                DcRequestData = WebUtility.PostJsonData(ref m_err, sUrl, JsonConvert.SerializeObject(deptJson));
                int errcode = 0;
                string errmsg = "";
                int deptId = 0;
                // The reply is parsed once here so the id can be read, and parsed again inside
                // _ParseReturnJson; a reply that is not JSON throws at this first parse.
                JObject jo = JObject.Parse(DcRequestData);
                _ParseReturnJson(DcRequestData, out errcode, out errmsg);
                if (errcode == 0)
                {
                    // The id is read only on success, so a reply like
                    // {"errcode":0,"errmsg":"ok","id":5} returns 5. A success reply without id
                    // throws and returns -1 through the catch.
                    deptId = Int32.Parse(jo["id"].ToString());
                    return deptId;
                }
                SetErr(errmsg, errcode, CESEnum_ErrType.err_code_exp);
                errmsg = m_err.ToString();
                StateManager.log.log("创建部门错误：" + m_err.ToString());
                return -1;
            }
            catch (System.Exception ex)
            {
                StateManager.log.log("创建部门异常:" + ex.Message);
                return -1;
            }
        }

        /// <summary>
        /// 更新部门
        /// 错误：false；正确：true.
        /// </summary>
        /// <param name="dept"></param>
        /// <returns></returns>
        public bool UpdateDept(DingDept dept)
        {
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    StateManager.log.log("更新部门前获取access_token失败");
                    return false;
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/department/update?access_token={0}", m_sAccessToken);

                string DcRequestData = "";
                // 2.post提交  
                var deptJson = new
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
                    outerPermitUsers = dept.outerPermitUsers,
                };
                DcRequestData = WebUtility.PostJsonData(ref m_err, sUrl, JsonConvert.SerializeObject(deptJson));
                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(DcRequestData, out errcode, out errmsg);
                if (errcode == 0)
                {
                    return true;
                }
                SetErr(errmsg, errcode, CESEnum_ErrType.err_code_exp);
                errmsg = m_err.ToString();
                StateManager.log.log("更新部门错误：" + m_err.ToString());
                return false;
            }
            catch (System.Exception ex)
            {
                StateManager.log.log("更新部门异常:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 删除部门
        /// 错误：false；正确：true.
        /// </summary>
        /// <param name="deptId"></param>
        /// <returns></returns>
        public bool DeleteDept(int deptId)
        {
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    StateManager.log.log("删除部门前获取access_token失败");
                    return false;
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/department/delete?access_token={0}&id={1}", m_sAccessToken, deptId);

                string result = WebUtility.GetData(ref m_err, sUrl);

                // An empty reply returns false without SetErr and without a log line.
                if (string.IsNullOrEmpty(result))
                    return false;

                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(result, out errcode, out errmsg);
                if (errcode == 0)
                    return true;

                SetErr(errmsg, errcode, CESEnum_ErrType.err_code_exp);
                errmsg = m_err.ToString();
                StateManager.log.log("删除部门错误：" + m_err.ToString());
                return false;
            }
            catch (System.Exception ex)
            {
                StateManager.log.log("删除部门异常:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 获取部门列表
        /// 错误：null，调用ErrInfo()查看错误；正确：返回json格式.
        /// </summary>
        /// <returns></returns>
        public string GetDepts()
        {
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    StateManager.log.log("获取部门列表前,获取access_token失败");
                    return null;
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/department/list?access_token={0}", m_sAccessToken);

                string result = WebUtility.GetData(ref m_err, sUrl);

                if (string.IsNullOrEmpty(result))
                    return null;

                int errcode = 0;
                string errmsg = "";
                JObject jo = JObject.Parse(result);
                _ParseReturnJson(result, out errcode, out errmsg);
                if (errcode == 0)
                {
                    // JToken.ToString produces indented JSON. A success reply without a department
                    // key throws and returns null through the catch.
                    return jo["department"].ToString();
                }
                SetErr(errmsg, errcode, CESEnum_ErrType.err_code_exp);
                errmsg = m_err.ToString();
                StateManager.log.log("获取部门列表错误：" + m_err.ToString());
                return null;
            }
            catch (System.Exception ex)
            {
                StateManager.log.log("获取部门列表异常:" + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// 添加成员
        /// 错误：false；正确：true.
        /// </summary>
        /// <param name="user"></param>
        /// <returns></returns>
        public bool CreateUser(DingUser user)
        {
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    StateManager.log.log("添加成员前获取access_token失败");
                    return false;
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/user/create?access_token={0}", m_sAccessToken);

                string DcRequestData = "";
                // The mobile must be exactly 11 characters, with no check of digits. The check
                // runs after the token fetch, so a rejected call can still refresh the token. A
                // null mobile throws and ends in the catch with only a log entry.
                if( user.mobile.Length !=11)
                {
                    // Rejected input is reported as code -1 and is not logged, unlike the
                    // server-side failures below.
                    SetErr("手机号不合法!", -1, CESEnum_ErrType.err_code_exp);
                    return false;
                }
                // 2.post提交  
                var userJson = new
                {
                    userid = user.userid,
                    name = user.name,
                    department = user.department,
                    mobile = user.mobile,
                    email = user.email,
                };
                DcRequestData = WebUtility.PostJsonData(ref m_err, sUrl, JsonConvert.SerializeObject(userJson));
                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(DcRequestData, out errcode, out errmsg);
                if (errcode == 0)
                {
                    return true;
                }
                SetErr(errmsg, errcode, CESEnum_ErrType.err_code_exp);
                errmsg = m_err.ToString();
                StateManager.log.log("添加成员错误：" + m_err.ToString());
                return false;
            }
            catch (System.Exception ex)
            {
                StateManager.log.log("添加成员异常:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 修改成员
        /// 错误：false；正确：true.
        /// </summary>
        /// <param name="user"></param>
        /// <returns></returns>
        public bool UpdateUser(DingUser user)
        {
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    StateManager.log.log("修改成员前获取access_token失败");
                    return false;
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/user/update?access_token={0}", m_sAccessToken);

                string DcRequestData = "";
                // 2.post提交  
                var userJson = new
                {
                    userid = user.userid,
                    name = user.name,
                    orderInDepts = user.orderInDepts,
                    department = user.department,
                    position = user.position,
                    mobile = user.mobile,
                    tel = user.tel,
                    workPlace = user.workPlace,
                    remark = user.remark,
                    email = user.email,
                    jobnumber = user.jobnumber,
                    isHide = user.isHide,
                    isSenior = user.isSenior,
                };
                DcRequestData = WebUtility.PostJsonData(ref m_err, sUrl, JsonConvert.SerializeObject(userJson));
                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(DcRequestData, out errcode, out errmsg);
                if (errcode == 0)
                {
                    return true;
                }
                SetErr(errmsg, errcode, CESEnum_ErrType.err_code_exp);
                errmsg = m_err.ToString();
                StateManager.log.log("修改成员错误：" + m_err.ToString());
                return false;
            }
            catch (System.Exception ex)
            {
                StateManager.log.log("修改成员异常:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 删除成员
        /// 错误：false；正确：true.
        /// </summary>
        /// <param name="userId"></param>
        /// <returns></returns>
        public bool DeleteUser(int userId)
        {
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    StateManager.log.log("删除成员前获取access_token失败");
                    return false;
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/user/delete?access_token={0}&userid={1}", m_sAccessToken, userId);

                string result = WebUtility.GetData(ref m_err, sUrl);

                if (string.IsNullOrEmpty(result))
                    return false;

                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(result, out errcode, out errmsg);
                if (errcode == 0)
                    return true;

                SetErr(errmsg, errcode, CESEnum_ErrType.err_code_exp);
                errmsg = m_err.ToString();
                StateManager.log.log("删除成员错误：" + m_err.ToString());
                return false;
            }
            catch (System.Exception ex)
            {
                StateManager.log.log("删除成员异常:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Deletes many members in one POST. The list becomes a JSON array, so [3, 7] is sent as
        /// {"useridlist":[3,7]}. An empty list sends [] and a null list sends null.
        /// </summary>
        public bool BatchDeleteUsers(List<int> listUserId)
        {
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    StateManager.log.log("批量删除成员前获取access_token失败");
                    return false;
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/user/batchdelete?access_token={0}", m_sAccessToken);

                string DcRequestData = "";
                // 2.post提交  
                var userJson = new
                {
                    useridlist = listUserId
                };
                DcRequestData = WebUtility.PostJsonData(ref m_err, sUrl, JsonConvert.SerializeObject(userJson));
                int errcode = 0;
                string errmsg = "";
                _ParseReturnJson(DcRequestData, out errcode, out errmsg);
                if (errcode == 0)
                {
                    return true;
                }
                SetErr(errmsg, errcode, CESEnum_ErrType.err_code_exp);
                errmsg = m_err.ToString();
                StateManager.log.log("批量删除成员错误：" + m_err.ToString());
                return false;
            }
            catch (System.Exception ex)
            {
                StateManager.log.log("批量删除成员异常:" + ex.Message);
                return false;
            }
        }


        /// <summary>
        /// 获取部门用户
        /// 错误：null，调用ErrInfo()；正确：返回json格式.
        /// </summary>
        /// <param name="deptId"></param>
        /// <returns></returns>
        public string GetDeptUsers(int deptId)
        {
            try
            {
                // 1.获取access_token
                if (!GetAccessToken())
                {
                    StateManager.log.log("获取部门用户前,获取access_token失败");
                    return null;
                }

                //访问URL获取返回结果
                string sUrl = string.Format("https://oapi.dingtalk.com/user/simplelist?access_token={0}&department_id={1}", m_sAccessToken, deptId);

                string result = WebUtility.GetData(ref m_err, sUrl);

                if (string.IsNullOrEmpty(result))
                    return null;

                int errcode = 0;
                string errmsg = "";
                JObject jo = JObject.Parse(result);
                _ParseReturnJson(result, out errcode, out errmsg);
                if (errcode == 0)
                {
                    return jo["userlist"].ToString();
                }
                SetErr(errmsg, errcode, CESEnum_ErrType.err_code_exp);
                errmsg = m_err.ToString();
                StateManager.log.log("获取部门用户错误：" + m_err.ToString());
                return null;
            }
            catch (System.Exception ex)
            {
                StateManager.log.log("获取部门用户异常:" + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// 获取微应用js配置信息
        /// </summary>
        /// <returns></returns>
        public string GetJsApiSignature(string url)
        {
            // 1. 获取ticket
            if (!_GetJsapiTicket())
            {
                var err = new { errcode = -1, errmsg = m_err.ToString() };
                return JsonConvert.SerializeObject(err);
            }
            // 2. 获取返回结果
            string timesamp = _GetTimestamp();
            // The same nonce and timestamp go into both the signed string and the returned object,
            // so they must not be regenerated between the two.
            string noncestr = Pubfunc.RandomString(10);
            string signature;

            // The keys are joined in alphabetical order with the url appended as given. For
            // example, ticket T, nonce N, time S and url U give
            // "jsapi_ticket=T&noncestr=N&timestamp=S&url=U", which is then hashed.
            string clearSignatureString = "jsapi_ticket=" + m_sJsapiTicket + "&noncestr=" + noncestr + "&timestamp=" + timesamp + "&url=" + url;
            signature = _SHA1(clearSignatureString);
            if (signature == "")
            {
                var err = new { errcode = -2, errmsg = m_err.ToString() };
                return JsonConvert.SerializeObject(err);
            }

            var right = new
            {
                errcode = 0,
                agentId = m_sAgentId,
                corpId = m_sCorpId,
                timeStamp = timesamp,
                nonceStr = noncestr,
                signature = signature,
            };
            return JsonConvert.SerializeObject(right);
        }

        /// <summary>
        /// Returns whole seconds between 1970-01-01 and DateTime.Now, truncated by the int cast, so
        /// 90.7 seconds after that start gives "90".
        /// </summary>
        private static string _GetTimestamp()
        {
            DateTime TimeStampStartTime = new DateTime(1970, 1, 1);
            return ((int)(System.DateTime.Now - TimeStampStartTime).TotalSeconds).ToString();
        }

        /// <summary>
        /// Hashes the ASCII bytes of the text and returns the digest as 40 lowercase hex
        /// characters. Characters outside ASCII are encoded as '?', so such a URL is signed in that
        /// form.
        /// </summary>
        private string _SHA1(string source)
        {
            SHA1 sha1 = new SHA1CryptoServiceProvider();
            ASCIIEncoding enc = new ASCIIEncoding();
            byte[] bytes = enc.GetBytes(source);
            byte[] buffer = sha1.ComputeHash(bytes);
            // BitConverter writes bytes as "AB-01-…"; removing the dashes and lowering the case
            // turns bytes 0xAB, 0x01 into "ab01".
            return BitConverter.ToString(buffer).Replace("-", "").ToLower();
        }

        /// <summary>
        /// Returns true when a valid ticket is cached or has just been fetched. This method has no
        /// try block, so a failed parse or a missing field throws to its caller.
        /// </summary>
        private bool _GetJsapiTicket()
        {
            // The same strict-expiry rule as the token cache applies, but the lifetime comes from
            // the server.
            if (m_sJsapiTicket != "" && m_dJsapiTicketExpire > DateTime.Now)
                return true;

            // 1.获取access_token
            if (!GetAccessToken())
            {
                return false;
            }

            //访问URL获取返回结果
            string sUrl = string.Format("https://oapi.dingtalk.com/get_jsapi_ticket?access_token={0}", m_sAccessToken);

            // The reply is not checked for emptiness, so an empty result makes JObject.Parse throw
            // rather than return false.
            string result = WebUtility.GetData(ref m_err, sUrl);
            JObject jo = JObject.Parse(result);

            // errcode is read with a direct cast, so a reply without it throws instead of taking
            // the -1 path used by _ParseReturnJson.
            Int32 errcode = (Int32)jo["errcode"];
            string errmsg = jo["errmsg"].ToString();
            if (errcode != 0)
            {
                // This path records the error as err_code_json, while the other methods use
                // err_code_exp.
                SetErr(errmsg, errcode, CESEnum_ErrType.err_code_json);
                return false;
            }

            m_sJsapiTicket = jo["ticket"].ToString();
            Int32 expires_in = (Int32)jo["expires_in"];
            // The expiry is the parse time plus the server's expires_in seconds; a reply with
            // expires_in 7200 at 09:00:00 keeps the ticket until 11:00:00.
            m_dJsapiTicketExpire = DateTime.Now.AddSeconds(expires_in);

            StateManager.log.log("获取钉钉jsapi_ticket成功  超时时间" + m_dJsapiTicketExpire.ToString());

            return true;
        }


        /// <summary>
        /// Exposes the inherited ErrInfo through the IDingHelper interface, so interface callers
        /// can read the error stored by SetErr or WebUtility.
        /// </summary>
        CESError IDingHelper.ErrInfo
        {
            get
            {
                return ErrInfo;
            }
        }

    }



}
