/*
 * Implements IDingHelper with fixed answers. Most methods return true, 1 or an empty string, while
 * GetDepts and GetDeptUsers return hard-coded JSON in the same shape as the real helper's output.
 * SendDingMessage, CreateDept, CreateUser and GetDeptUsers still send a request through WebUtility
 * and ignore the reply. Init stores nothing, so the corp id and secret stay empty.
 */
namespace EsWeb.Models
{
    using System;
    using System.Collections.Generic;
    using System.Web;

    /// <summary>
    /// 与钉钉的通信类库, 使用 mock的数据，供测试
    /// </summary>
    public class DingHelperMock : ESBaseObj, IDingHelper
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// Always returns an empty token.
        /// </summary>
        public string AccessToken()
        {
            return "" ;
        }
        /// <summary>
        /// 获取钉钉的 access_token
        /// </summary>
        /// <returns></returns>
        public bool GetAccessToken(bool getNew = false)
        {
            string url = string.Format("https://oapi.dingtalk.com/gettoken?corpid={0}&corpsecret={1}",
                    m_sCorpId, m_sSecret);

            // Sends no request and always reports success.
            return true;
        }

        /// <summary>
        /// Always succeeds; DingHelper defines no GetSNSToken or GetSsoToken.
        /// </summary>
        public bool GetSNSToken(bool getNew = false)
        {
            return true;
        }

        public bool GetSsoToken(bool getNew = false)
        {
            return true;
        }

        /// <summary>
        /// 发送钉钉的 工作通知消息
        /// </summary>
        /// <param name="agentId">企业应用的 id</param>
        /// <param name="msg">消息内容</param>
        /// <returns></returns>
        public bool SendDingMessage(long agentId, string msg)
        {
            // Posts msg to a different endpoint than DingHelper uses, with the fixed
            // m_sAccessToken. It ignores the reply and any error left in m_err, and returns true.
            string url = string.Format("https://oapi.dingtalk.com/message/send?access_token={0}", 
                m_sAccessToken);
            WebUtility.PostData(ref m_err, url, msg);
            return true;
        }

        /// <summary>
        /// Ignores its arguments, so m_sCorpId and m_sSecret stay empty.
        /// </summary>
        public void Init(string corpId, string secret, long agentId, string appKey)
        {
        }

        /// <summary>
        /// No user id is ever resolved.
        /// </summary>
        public string GetUserId(string code)
        {
            return "";
        }

        public bool RegisterCallBack(string urlCallBack, string token, string aeskey)
        {
            return true;
        }

        public int CreateDept(DingDept dept)
        {
            string url = string.Format("https://oapi.dingtalk.com/department/create?access_token={0}",
                m_sAccessToken);
            string result = "";
            // Sends every department field except id and autoAddUser, ignores the reply, and
            // returns 1 as the new id.
            var param = new
            {
                name = dept.name,
                parentid = dept.parentid,
                order = dept.order,
                createDeptGroup = dept.createDeptGroup,
                deptHiding = dept.deptHiding,
                deptPerimits = dept.deptPerimits,
                userPerimits = dept.userPerimits,
                outerDept = dept.outerDept,
                outerPermitDepts = dept.outerPermitDepts,
                outerPermitUsers = dept.outerPermitUsers
            };
            result = WebUtility.PostData(ref m_err, url, Newtonsoft.Json.JsonConvert.SerializeObject(param));
            return 1;
        }

        /// <summary>
        /// UpdateDept and DeleteDept report success without any request.
        /// </summary>
        public bool UpdateDept(DingDept dept)
        {
            return true;
        }

        public bool DeleteDept(int deptId)
        {
            return true;
        }

        public string GetDepts()
        {
            string url = string.Format("https://oapi.dingtalk.com/department/list?access_token={0}", m_sAccessToken);
            string result = "" ;
            // A fixed department array. Each entry has id and name, and every entry except the
            // root, id 1, has parentid, so DingDepts.GetAll leaves the root's parentid at 0. At
            // least one child is listed before its parent, so consumers cannot rely on parents
            // coming first.
            result = "[{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":1,\"name\":\"勤哲软件\"},{\"autoAddUser\":true,\"createDeptGroup\":true,\"id\":19736921,\"name\":\"开发部\",\"parentid\":1},{\"autoAddUser\":true,\"createDeptGroup\":true,\"id\":19747149,\"name\":\"销售部\",\"parentid\":1},{\"autoAddUser\":true,\"createDeptGroup\":true,\"id\":19650958,\"name\":\"财务部\",\"parentid\":1},{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":19817072,\"name\":\"总经办\",\"parentid\":19736921},{\"autoAddUser\":true,\"createDeptGroup\":true,\"id\":19860085,\"name\":\"示例数据\",\"parentid\":1},{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":19881421,\"name\":\"A公司\",\"parentid\":19860085},{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":19885430,\"name\":\"生产科\",\"parentid\":19910442},{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":19889432,\"name\":\"储运部\",\"parentid\":19881421},{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":19889433,\"name\":\"人力资源部\",\"parentid\":19881421},{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":19890476,\"name\":\"总经办\",\"parentid\":19881421},{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":19908360,\"name\":\"设备科\",\"parentid\":19910442},{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":19909400,\"name\":\"信息中心\",\"parentid\":19881421},{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":19910442,\"name\":\"一分厂\",\"parentid\":19881421},{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":19915500,\"name\":\"财务部\",\"parentid\":19881421},{\"autoAddUser\":false,\"createDeptGroup\":false,\"id\":19937352,\"name\":\"销售部\",\"parentid\":19881421}]" ;
            return result;
        }

        public bool CreateUser(DingUser user)
        {
            string url = string.Format("https://oapi.dingtalk.com/user/create?access_token={0}",
                m_sAccessToken);
            string result = "";
            var param = new
            {
                userid = user.userid,
                name = user.name,
                department = user.department,
                mobile = user.mobile,
                email = user.email
            };
            // Sends the same five fields as DingHelper.CreateUser but with no mobile-length check,
            // then reports success regardless.
            result = WebUtility.PostData(ref m_err, url, Newtonsoft.Json.JsonConvert.SerializeObject(param));
            return true;
        }

        /// <summary>
        /// UpdateUser, DeleteUser and BatchDeleteUsers succeed without any request.
        /// </summary>
        public bool UpdateUser(DingUser user)
        {
            return true;
        }

        public bool DeleteUser(int userId)
        {
            return true;
        }

        public bool BatchDeleteUsers(List<int> listUserId)
        {
            return true;
        }

        public string GetDeptUsers(int deptId)
        {
            // Requests a different list endpoint than DingHelper, then discards the reply.
            string url = string.Format("https://oapi.dingtalk.com/user/list?access_token={0}&department_id={1}", 
                m_sAccessToken, deptId);

            string result = WebUtility.GetData(ref m_err, url);

            // A one-user array whose keys match DingUser's fields, except openId and order.
            // department is an id array, and order needs a 64-bit number.
            return @"[{""active"": true,""avatar"": """",""department"": [1],""dingId"": ""$:LWCP_v1:$placeholder=="",""isAdmin"": true,""isBoss"": true,""isHide"": false,""isLeader"": false,""jobnumber"": ""0000000000000001"",""mobile"": ""13800000000"",""name"": ""sytavex"",""openId"": ""placeholder-open-id"",""order"": 45528806321022456,""position"": """",""userid"": ""0000000000000001""}]";
        }

        /// <summary>
        /// Returns a fixed plain string rather than the JSON object that
        /// DingHelper.GetJsApiSignature builds.
        /// </summary>
        public string GetJsApiSignature(string url)
        {
            return "www.dormero.example" ;
        }

        private string m_sAccessToken = "fw3qw0ni1k21g8o0g7ud0b";
        private DateTime m_dAccessTokenExpire = DateTime.Now;

        private string m_sCorpId = "";
        private string m_sSecret = "";
    }
}
