using System.Collections.Generic;
using System.Net.Http;
using System.Security.Cryptography;

using EsWeb.Utility;
using EsWeb.Models;

namespace EsWeb.Models
{
    /// <summary>
    /// Department and user ids are int, but agentId is long. CreateDept returns an int rather than
    /// a bool.
    /// </summary>
    interface IDingHelper
    {
        CESError ErrInfo { get; }

        void Init(string corpId, string secret, long agentId, string appKey);
        bool GetAccessToken(bool getNew = false); // 获取AccessToken

        bool SendDingMessage(long agentId, string msg); //发送消息

        string GetUserId(string code);    //得到用户id

        bool RegisterCallBack(string url, string token, string aeskey);
        int CreateDept(DingDept dept);
        bool UpdateDept(DingDept dept);
        bool DeleteDept(int deptId);

        //ESWeb的部门表
        string GetDepts();

        bool CreateUser(DingUser user);
        bool UpdateUser(DingUser user);
        bool DeleteUser(int userId);
        bool BatchDeleteUsers(List<int> listUserId);
        string GetDeptUsers(int deptId);

        string GetJsApiSignature(string url);   //获取签名(JsApi专用，用于页面加载时的签名提交验证)
        string AccessToken();  //得到AccessToken
    }
}
