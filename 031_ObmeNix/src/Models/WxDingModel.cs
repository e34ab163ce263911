/*
 * Declares types for two platforms named Ding and Wx: user gender and status enums, and internal
 * helper interfaces for access tokens, departments, users, messages and JS API signatures. Each
 * helper reports failure through ErrInfo. Only the Wx side adds menus, callback verification and
 * media download.
 */
using System.Web;
using System.Collections.Generic;
//

using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
//
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
namespace ObmeNix.Models
{
    #region Ding
    public enum CESEnum_DingUserGender
    {
        Undefined = 0,
        male = 1,
        female = 2
    }
    /// <summary>
    /// Values are 1, 2 and 4 with 3 skipped, and 0 is not a member, so
    /// default(CESEnum_DingUserStatus) is unnamed; the Wx status enum uses the same numbers.
    /// </summary>
    public enum CESEnum_DingUserStatus
    {
        subscribe = 1,     // 测试状态/应邀请状态
        froze = 2,         // 已冻结
        unsubscribe = 4,   // 已离职 不计入企业总人数
    }


    internal interface IDingHelper
    {
        CESError ErrInfo { get; }
        void Init(string corpId, string secret, int agentId, string appKey);
        bool GetAccessToken(bool getNew = false);
        bool SendDingMessage(int agentId, string msg);
        string GetUserId(string code);
        bool RegisterCallBack(string url, string token, string aeskey);
        int CreateDept(DingDept dept);
        bool UpdateDept(DingDept dept);
        bool DeleteDept(int deptId);
        string GetDepts();
        bool CreateUser(DingUser user);
        bool UpdateUser(DingUser user);
        bool DeleteUser(int userId);
        bool BatchDeleteUsers(List<int> listUserId);
        string GetDeptUsers(int deptId);
        string GetJsApiSignature(string url);
    }
    #endregion

    #region Wx
    /// <summary>
    /// hasSub is 0, so an unset menu type reads as hasSub.
    /// </summary>
    public enum CESEnum_WxMenuType
    {
        hasSub = 0,
        click = 1,
        view = 2,
        scancode_push = 3,
        scancode_waitmsg = 4,
        pic_sysphoto = 5,
        pic_photo_or_album = 6,
        pic_weixin = 7,
        location_select = 8
    }
    public enum CESEnum_WxType
    {
        Qy = 0, // type - qy
        Mp = 1 // type - mp
    }
    public enum CESEnum_WxUserGender
    {
        Undefined = 0,
        male = 1,
        female = 2
    }
    public enum CESEnum_WxUserStatus
    {
        subscribe = 1,     // 测试状态/应邀请状态
        froze = 2,         // 已冻结
        unsubscribe = 4,   // 已离职 不计入企业总人数
    }
    internal interface IWxHelper
    {
        CESError ErrInfo { get; }
        /// <summary>
        /// One Init overload takes the corp id, an array of secrets and an agent id; the other
        /// takes a token, an encoding AES key and the corp id last.
        /// </summary>
        void Init(string corpId, string[] secret, int agentId);
        void Init(string token, string encodingAESKey, string corpId);
        /// <summary>
        /// VerifyUrl and GetWxMessage return an int and pass their payload back through an out
        /// parameter.
        /// </summary>
        int VerifyUrl(string msgSig, string timestamp, string nonce, string echostr, out string rtnEchostr);
        // common
        bool GetAccessToken(bool getNew = false);
        bool GetAdminAccessToken(bool getNew = false);
        string GetUserId(string code);
        string GetOpenId(string code);
        string GetMiniProgramOpenId(string code);
        bool CreateMenu(int agentId, string menus);
        int GetWxMessage(string msgSig, string timestamp, string nonce, string postdata, out WxMessage msg);
        bool SendWxMessage(int agentId, string msg);
        string GetJsApiSignature(string url);
        string DownloadMediaFromWxServer(string mediaId);
        // user/dept Control
        string GetWxDepts();
        /// <summary>
        /// Every parameter is optional, defaulting to department 1, fetch_child true, status 0 and
        /// simple false.
        /// </summary>
        string GetWxUsers(int deptId = 1, bool fetch_child = true, int status = 0, bool simple = false);
        int CreateDepartment(string dept);
        bool CreateUser(string user);
        bool UpdateUser(string user);
    }
    #endregion
}
