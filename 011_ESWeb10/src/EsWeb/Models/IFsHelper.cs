using System.Net.Http;
using System.Security.Cryptography;

using EsWeb.Utility;
using EsWeb.Models;

namespace EsWeb.Models
{
    /// <summary>
    /// The token methods return bool and take getNew, which is false when omitted.
    /// </summary>
    interface IFsHelper
    {
        CESError ErrInfo { get; }

        void Init(string fsAppId, string fsAppSecret);
        bool GetTenantAccessToken(bool getNew = false); // 获取AccessToken（应用身份）
        bool GetUserAccessToken(string code, string redirectUri,  bool getNew = false);
        
        string GetUserId(string code, string redirectUri); // 根据code获得用户id

        bool SendFsMessage(string fsAppId, string msg);

        string GetJsApiSignature(string url);   //获取签名(JsApi专用，用于页面加载时的签名提交验证)
    }
}
