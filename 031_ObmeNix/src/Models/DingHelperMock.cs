/*
 * Implements IDingHelper on top of ESBaseObj and answers with fixed values instead of results from
 * the service. SendDingMessage, CreateDept and CreateUser post a JSON body, and GetDeptUsers sends
 * a GET. Each request address carries m_sAccessToken, and m_err, inherited from the base class, is
 * passed by reference into WebUtility. Every other method returns a constant at once. No return
 * value depends on the request or on the stored fields, so callers get the same answers on every
 * call.
 */
using ESBasic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;

namespace ObmeNix.Models
{
    public class DingHelperMock:ESBaseObj,IDingHelper
    {
        /// <summary>
        /// Overrides the base property with a plain auto-property; nothing in this class reads or
        /// sets it.
        /// </summary>
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// Goes into every request address built here; no method in this class assigns it, so it
        /// keeps its declared value.
        /// </summary>
        private string m_sAccessToken = "ACCESS_TOKEN_PLACEHOLDER";

        private DateTime m_dAccessTokenExpire = DateTime.Now;

        private string m_sCorpId = "";

        private string m_sSecret = "";

        /// <summary>
        /// Returns true for either value of getNew; no request is sent and no field changes.
        /// </summary>
        public bool GetAccessToken(bool getNew = false)
        {
         
            string sUrl = string.Format("https://oapi.dingtalk.com/gettoken?corpid={0}&corpsecret={1}", m_sCorpId, m_sSecret);
         
            return true;
        }

        /// <summary>
        /// Returns true for either value of getNew without any other work.
        /// </summary>
        public bool GetSNSToken(bool getNew = false)
        {
        return true;
        }

        /// <summary>
        /// Returns true for either value of getNew without any other work.
        /// </summary>
        public bool GetSsoToken(bool getNew = false)
        {
        return true;
     }


        /// <summary>
        /// msg is posted unchanged as the request body, so the caller must supply the complete
        /// message JSON. The result is true whatever the post produced.
        /// </summary>
        public bool SendDingMessage(int agentId, string msg)
        {
            string sUrl = string.Format("https://oapi.dingtalk.com/message/send?access_token={0}", m_sAccessToken);
            WebUtility.PostData(ref m_err, sUrl, msg);
          
            return true;
        }

        /// <summary>
        /// The body is empty, so the arguments are not stored and the corp id, secret and token
        /// fields keep their declared values.
        /// </summary>
        public void Init(string corpId, string secret, int agentId, string appKey )
        {
            
        }

        /// <summary>
        /// Returns an empty string for any code.
        /// </summary>
        public string GetUserId(string code)
        {
        return "";
        }

        /// <summary>
        /// Returns true for any arguments without registering anything.
        /// </summary>
        public bool RegisterCallBack(string urlCallBack, string token, string aeskey)
        {
        return true;
        }

        public int CreateDept(DingDept dept)
        {
            string sUrl = string.Format("https://oapi.dingtalk.com/department/create?access_token={0}", m_sAccessToken);

            // Copies ten members of dept into an anonymous object. Json.NET serializes it with
            // these exact member names, so renaming one here changes the key sent.
            var obj = new { name = dept.name, parentid = dept.parentid, order = dept.order, createDeptGroup = dept.createDeptGroup, deptHiding = dept.deptHiding, deptPerimits = dept.deptPerimits, userPerimits = dept.userPerimits, outerDept = dept.outerDept, outerPermitDepts = dept.outerPermitDepts,outerPermitUsers=dept.outerPermitUsers };
            WebUtility.PostData(ref m_err, sUrl, JsonConvert.SerializeObject(obj));

            // Returns 1 whatever the post produced, so callers cannot learn a created id from it.
            return 1;
        }

        public bool UpdateDept(DingDept dept)
        {
            return true;
        }

        public bool DeleteDept(int deptId)
        {
            return true;
        }

        /// <summary>
        /// Returns a fixed JSON array of thirteen departments, each with id, parentid, name, order
        /// and permission fields. Parentage is by parentid: id 1 has parentid 0, ids 2 to 8 point
        /// at 1, and ids 9 and 10 point at 36.
        /// </summary>
        public string GetDepts()
        {
            string sUrl = string.Format("https://oapi.dingtalk.com/department/list?access_token={0}", m_sAccessToken);
            string str = "";
            str = @"[{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":1,""name"":""示范企业"",""order"":100000000,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":0,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":2,""name"":""1"",""order"":1668879788900,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":1,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":3,""name"":""2"",""order"":1668879793700,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":1,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":4,""name"":""81"",""order"":1668895933200,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":1,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":5,""name"":""46"",""order"":1668880091800,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":1,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":36,""name"":""23"",""order"":122851211500,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":78778750,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":6,""name"":""3"",""order"":1668879801800,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":1,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":7,""name"":""4"",""order"":1668879805800,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":1,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":37,""name"":""2"",""order"":9061201500,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":78879245,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":8,""name"":""5"",""order"":1668879811000,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":1,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":38,""name"":""34"",""order"":131128981900,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":51940000,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":9,""name"":""6"",""order"":1668879414700,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":36,""userPerimits"":""""},"
                              + @"{""createDeptGroup"":false,""deptHiding"":false,""deptPerimits"":"""",""id"":10,""name"":""7"",""order"":1668879418600,""outerDept"":false,""outerPermitDepts"":"""",""outerPermitUsers"":"""",""parentid"":36,""userPerimits"":""""}]";

            return str;
        }

        public bool CreateUser(DingUser user)
        {

            string sUrl = string.Format("https://oapi.dingtalk.com/user/create?access_token={0}", m_sAccessToken);

            // Only userid, name, department, mobile and email are sent; the other DingUser fields
            // stay out of the body.
            var obj = new { userid = user.userid, name = user.name, department = user.department, mobile = user.mobile, email = user.email };
            WebUtility.PostData(ref m_err, sUrl, JsonConvert.SerializeObject(obj));

            return true;
        }

        /// <summary>
        /// Returns true for any user without sending anything.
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

        /// <summary>
        /// The GET is sent with deptId in the query, but the return value is the same one-element
        /// array holding errcode, errmsg and a userIds list, whatever deptId or the response was.
        /// </summary>
        public string GetDeptUsers(int deptId )
        {
            string sUrl = string.Format("https://oapi.dingtalk.com/user/getDeptMember?access_token={0}&deptId={1}", m_sAccessToken, deptId);
       string      str=WebUtility.GetData(ref m_err, sUrl);

       return @"[{""errcode"":0,""errmsg"":""ok"",""userIds"":[""001"",""002""]}]";
         
        }

        /// <summary>
        /// Returns an empty string for any url.
        /// </summary>
        public string GetJsApiSignature(string url)
        {
            return "";
        }


        /// <summary>
        /// Explicit interface implementation, so ErrInfo is reached through this property only via
        /// an IDingHelper reference; it hands back the base object's ErrInfo.
        /// </summary>
        CESError IDingHelper.ErrInfo
        {
            get { return base.ErrInfo; }
        }
    }
}
