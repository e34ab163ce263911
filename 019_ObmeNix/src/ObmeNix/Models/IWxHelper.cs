namespace ObmeNix.Models 
{
    #region Usings

    using System;
    using System.Web;
    using System.Web.UI.WebControls;

    using ObmeNix;

    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    
    #endregion

    /// <summary>
    /// The CESEnum_WxType.
    /// </summary>
    public enum CESEnum_WxType
    {
        /// <summary>
        /// The qy.
        /// </summary>
        Qy, 

        /// <summary>
        /// The mp.
        /// </summary>
        Mp
    }

    /// <summary>
    /// Type of the IWx helper
    /// </summary>
    internal interface IWxHelper
    {
        /// <summary>
        ///     获取状态
        /// </summary>
        CESError ErrInfo { get; }

        /// <summary>
        /// The init.
        /// </summary>
        /// <param name="corpId">
        /// The corpid.
        /// </param>
        /// <param name="secret">
        /// The secret.
        /// </param>
        /// <param name="agentId">
        /// The agent id.
        /// </param>
        void Init(string corpId, string[] secret, int agentId);

        /// <summary>
        /// This overload takes a token, an encodingAESKey and a corpId, the same kind of inputs
        /// used to check and read callback messages in VerifyUrl and GetWxMessage.
        /// </summary>
        void Init(string token, string encodingAESKey, string corpId);

        /// <summary>
        /// The verify url.
        /// </summary>
        /// <param name="msgSig">
        /// The msg sig.
        /// </param>
        /// <param name="timestamp">
        /// The timestamp.
        /// </param>
        /// <param name="nonce">
        /// The nonce.
        /// </param>
        /// <param name="echostr">
        /// The echostr.
        /// </param>
        /// <param name="rtnEchostr">
        /// The rtn echostr.
        /// </param>
        /// <returns>
        /// The System.Int32.
        /// </returns>
        int VerifyUrl(
            string msgSig, 
            string timestamp, 
            string nonce, 
            string echostr, 
            out string rtnEchostr);

        /// <summary>
        /// The get access token.
        /// </summary>
        /// <param name="getNew">
        /// The get new.
        /// </param>
        /// <returns>
        /// The System.Boolean.
        /// </returns>
        bool GetAccessToken(bool getNew = false);

        /// <summary>
        /// Like GetAccessToken, getNew defaults to false, so a new token is only asked for when the
        /// caller passes true.
        /// </summary>
        bool GetAdminAccessToken(bool getNew = false);
         
        /// <summary>
        /// The get user id.
        /// </summary>
        /// <param name="code">
        /// The code.
        /// </param>
        /// <returns>
        /// The System.String.
        /// </returns>
        string GetUserId(string code);

        /// <summary>
        /// Exchanges a code for an identifier in the same way GetUserId does, but returns an open
        /// id.
        /// </summary>
        string GetOpenId(string code);


        /// <summary>
        /// Takes a code just like GetOpenId, but works on the mini program path.
        /// </summary>
        string GetMiniProgramOpenId(string code);

        /// <summary>
        /// 创建菜单
        /// </summary>
        /// <param name="agentId"></param>
        /// <param name="menus"></param>
        /// <returns></returns>
        bool CreateMenu(int agentId,string menus);

        /// <summary>
        /// 解析应用接收消息
        /// </summary>
        /// <param name="msgSig"></param>
        /// <param name="timestamp"></param>
        /// <param name="nonce"></param>
        /// <param name="postdata"></param>
        /// <param name="msg"></param>
        /// <returns></returns>
        int GetWxMessage(string msgSig, string timestamp, string nonce, string postdata,out WxMessage msg);

        /// <summary>
        /// 发送消息到微信服务器
        /// </summary>
        /// <param name="agentId"></param>
        /// <param name="msg"></param>
        /// <returns></returns>
        bool SendWxMessage(int agentId,string msg);

        /// <summary>
        ///  获取JSApi签名
        /// </summary>
        /// <returns></returns>
        string GetJsApiSignature(string url);

        /// <summary>
        /// Takes a media id and returns a string.
        /// </summary>
        string DownloadMediaFromWxServer(string mediaId);

        /// <summary>
        /// 获取微信部门列表
        /// </summary>
        /// <returns></returns>
        string GetWxDepts();

        /// <summary>
        ///  获取微信用户列表
        /// </summary>
        /// <returns></returns>
        string GetWxUsers(int deptId = 1, bool fetch_child = true, int status = 0, bool simple = false);

        /// <summary>
        /// Returns an int, unlike CreateUser and UpdateUser, which return a bool.
        /// </summary>
        int CreateDepartment(string dept);

        bool CreateUser(string user);

        bool UpdateUser(string user );
    }
}
