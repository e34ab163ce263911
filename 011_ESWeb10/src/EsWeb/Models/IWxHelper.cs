using System.Web;
using System.Net.Http;
using System.Security.Cryptography;
using System.Web.Script.Serialization;
using System.Net.Http.Formatting;

using EsWeb.Utility;
using EsWeb.Models;

namespace EsWeb.Models
{
    interface IWxHelper
    {
        CESError ErrInfo { get; }

        /// <summary>
        /// The two Init overloads take different argument sets: corpId, a secret array and agentId,
        /// or token, AES key and corpId.
        /// </summary>
        void Init(string corpId, string[] secret, int agentId);
        void Init(string token, string encodingAESKey, string corpId);
        /// <summary>
        /// VerifyUrl and GetWxMessage return an int code and hand their result back through an out
        /// parameter.
        /// </summary>
        int VerifyUrl(string msgSig, string timestamp, string nonce, string echostr, out string rtnEchostr);     //验证url
        bool GetAccessToken(bool getNew = false); // 获取AccessToken
        bool GetAdminAccessToken(bool getNew = false); // 获取通讯录管理的AccessToken
        string GetUserId(string code);    //得到用户id

        string GetOpenId(string code); //通过code得到用户的openid
        string GetMiniProgramOpenId(string code); // 通过code得到小程序用户的openid
        bool CreateMenu(int agentId, string menus);  //创建企业号菜单
        int GetWxMessage(string msgSig, string timestamp, string nonce, string postdata, out WxMessage msg);     // 接受微信发送过来的数据，验证并获得msg
        bool SendWxMessage(int agentId, string msg);
        string GetJsApiSignature(string url);   //获取微信签名(JsApi专用，用于页面加载时的签名提交验证)
        string DownloadMediaFromWxServer(string mediaId);   //微信用户上传的媒体文件保存到server端， 返回绝对路径


        string GetWxDepts(); //ESWeb的部门表
        /// <summary>
        /// By default this lists department 1, includes child departments, uses status 0 and
        /// returns full rather than simple records.
        /// </summary>
        string GetWxUsers(int deptId = 1, bool fetch_child =true, int status = 0, bool simple = false);
        int CreateDepartment(string dept);
        bool CreateUser(string user);
        bool UpdateUser(string user);
    }

    
}
