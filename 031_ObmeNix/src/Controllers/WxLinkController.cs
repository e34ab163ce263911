using CLDBCommon;
using ObmeNix.Models;
using System;
using System.IO;
using System.Text;
using System.Web;
using System.Web.Mvc;
using wxCrypt;

namespace ObmeNix.Controllers
{
    /// <summary>
    /// 连接微微的连接处理器
    /// </summary>
    public class WxLinkController : _BaseController
    {
        public WxLinkController() : base(false)
        {
        }

        /// <summary>
        /// 处理从微信过来的回调2018-01-25
        /// </summary>
        /// <returns></returns>
        [AcceptVerbs(HttpVerbs.Get | HttpVerbs.Post)]
        public string Index(int agentId, string msg_signature, string timestamp, string nonce, string echostr = "")
        {
            WxApps wxa = StateManager.AllWxApps;
            // A missing app list or an unconfigured agentId gets an empty reply rather than an
            // error.
            if (wxa == null)
            {
                return "";
            }
            else
                if (!wxa.ContainsKey(agentId))
            {
                return "";
            }

            WxApp wx = wxa[agentId];

            // A fresh helper is built per request from the agent's Token, EncodingAESKey and
            // CorpId, which the signature checks and decryption below depend on.
            WxHelper wxHelper = new WxHelper();
            wxHelper.Init(wx.Token, wx.EncodingAESKey, wx.CorpId);
            string sEchoStr = "";  //需要返回的明文
            int iRet = 0;

            // WeChat sends echostr only when verifying the callback URL; without it, the request
            // body carries a pushed message.
            if (echostr == "")
            {
                // The body is read as UTF-8 XML and handed to GetWxMessage together with the
                // signature, timestamp and nonce from the query string.
                var bufferStream = new StreamReader(HttpContext.Request.InputStream, Encoding.UTF8);
                var xml = bufferStream.ReadToEnd();
                WxMessage wxMsg = null;
                iRet = wxHelper.GetWxMessage(msg_signature, timestamp, nonce, xml, out wxMsg);


                // The reply to a pushed message is an empty string whatever iRet is.
                return "";
            }
            else
            {
                // A zero iRet means the signature matched and sEchoStr holds the decrypted echo.
                // WeChat accepts the URL only when that echo is returned as is; any other code
                // yields an empty reply.
                iRet = wxHelper.VerifyUrl(msg_signature, timestamp, nonce, echostr, out sEchoStr);
                if (iRet == 0)
                    return sEchoStr;
                else
                    return "";
            }
        }

        /// <summary>
        /// Stores the message's string form in a cookie named wxMessage, passing 24 to SetCookie.
        /// </summary>
        private void DealWxMessage(WxMessage msg)
        {
            string s = msg.ToString();
            WebUtility.SetCookie(this, "wxMessage", msg.ToString(), 24);
            return;
        }

        /// <summary>
        /// 菜单：待办
        /// </summary>
        /// <returns></returns>
        public ActionResult Todo(int agentId, string code = "", string state = "")
        {
            string uid = "";
            try
            {
                // The browser goes to WeChat OAuth only when neither a cookie nor a code yields an
                // id. If a code is present but the exchange fails, the flow continues to login
                // with an empty uid.
                uid = _GetUid(agentId, code);
                if (uid == "" && code == "")
                {
                    // Response.Redirect ends the response by throwing ThreadAbortException. The
                    // catch below turns that into a permanent redirect to a newly built OAuth URL
                    // with a new random state.
                    Response.Redirect(_OAuthUrl());
                }

                // An existing valid session for this agent skips login entirely.
                if (_CheckSessionVallid(agentId))
                {
                    StateManager.log.log("已登录，待办。" + string.Format("uid={0}", uid));
                    return RedirectToAction("Index", "Todo");
                }

                StateManager.log.log("先登录后进入，待办。" + string.Format("uid={0}", uid));
                string errMsg = "";
                bool bSuccess = false;
                bSuccess = _Login(agentId, uid, out errMsg);
                if (bSuccess)
                    return RedirectToAction("Index", "Todo");

            }
            catch (System.Threading.ThreadAbortException ex)
            {
                return RedirectPermanent(_OAuthUrl());
            }

            return RedirectToAction("Message", "Login", new { agentId = agentId, uid = uid, action = "Todo", filter = 1 });
        }


        public ActionResult Done(int agentId, string code = "", string state = "")
        {
            string uid = _GetUid(agentId, code);
            if (uid == "" && code == "")
            {
                Response.Redirect(_OAuthUrl());
            }

            if (_CheckSessionVallid(agentId))
            {
                StateManager.log.log("已登录，已办。" + string.Format("uid={0}", uid));
                return RedirectToAction("Index", "Done");
            }

            StateManager.log.log("先登录后进入，已办。" + string.Format("uid={0}", uid));
            string errMsg = "";
            bool bSuccess = false;
            bSuccess = _Login(agentId, uid, out errMsg);
            if (!bSuccess)
                return RedirectToAction("Message", "Login", new { agentId = agentId, uid = uid, action = "Done", filter = 1 });


            return RedirectToAction("Index", "Done");
        }


        /// <summary>
        /// Same sequence for the Main page; its failure redirect carries no action value.
        /// </summary>
        public ActionResult Main(int agentId, string code = "", string state = "")
        {
            string uid = _GetUid(agentId, code);
            if (uid == "" && code == "")
            {
                Response.Redirect(_OAuthUrl());
            }

            if (_CheckSessionVallid(agentId))
            {
                StateManager.log.log("已登录，首页。" + string.Format("uid={0}", uid));
                return RedirectToAction("Index", "Main");
            }

            StateManager.log.log("先登录后进入，首页。" + string.Format("uid={0}", uid));
            string errMsg = "";
            bool bSuccess = false;
            bSuccess = _Login(agentId, uid, out errMsg);
            if (!bSuccess)
                return RedirectToAction("Message", "Login", new { agentId = agentId, uid = uid, filter = 1 });

            return RedirectToAction("Index", "Main");

        }



        public ActionResult DoWi(int agentId, string wiId, string code = "")
        {
            string uid = _GetUid(agentId, code);
            if (uid == "" && code == "")
            {
                Response.Redirect(_OAuthUrl());
            }

            if (_CheckSessionVallid(agentId))
            {
                StateManager.log.log("已登录，待办。" + string.Format("uid={0}, wiid={1}", uid, wiId));
                return RedirectToAction("LoadWorkItem", "Todo", new { wiId = wiId, filter = 1 });
            }

            StateManager.log.log("先登录后进入，待办。" + string.Format("uid={0}，wiid={1}", uid, wiId));
            string errMsg = "";
            bool bSuccess = false;
            bSuccess = _Login(agentId, uid, out errMsg);
            if (!bSuccess)
                return View("~/Views/Common/WxError.cshtml", m_err);

            return RedirectToAction("LoadWorkItem", "Todo", new { wiId = wiId, filter = 1 });
        }




        /// <summary>
        /// Exchanges the code for an open id through the helper of cstMiniAgentId and looks that id
        /// up with the Cm filter type. It then logs in as the matching user.
        /// </summary>
        public ActionResult LoginFromMiniProgram(string code)
        {
            string errMsg = "";
            IWxHelper web = StateManager.GetWxHelper(cstMiniAgentId, ref errMsg);
            if (web == null)
            {
                m_err.SetError(errMsg);
                return View("~/Views/Common/WxError.cshtml", m_err);
            }

            string uid = web.GetMiniProgramOpenId(code);



            //小程序直接登录

            Boolean bTryTime = false;
            Boolean bRet = false;
            // The connection is opened before any login, using the mini-program agent's Db, so the
            // user table can be searched by open id.
            var connInfo = DBHelper.GetConnBeforeLogin(StateManager.ServerInfo.Server, StateManager.ServerInfo.Port, StateManager.AllWxApps[cstMiniAgentId].Db);
            ESUserRepo usRepo = new ESUserRepo();
            usRepo.Connect(connInfo);

            //如果除此之外还要支持用户名密码等，则这个还得变
            ESUser u = usRepo.GetOne(uid, CESEnum_UserFilterType.Cm);
            if (u == null)
            {
                m_err.SetError(-1, "没有找到相应的用户。", "", CESEnum_ErrType.Normal);
                return View("~/Views/Common/WxError.cshtml", m_err);
            }

            CESEnum_LoginErrResult enumErrRet = CESEnum_LoginErrResult.NoError;
            // Uses the found user's Login with an empty password and the WxMiniProgram login type.
            // bTryTime and enumErrRet go by ref, so the base login may update them.
            bRet = base.Login(StateManager.ServerInfo.Server,
                StateManager.ServerInfo.Port,
                StateManager.AllWxApps[cstMiniAgentId].Db,
                u.Login, "",
                ref bTryTime,
                ref enumErrRet,
                CESEnum_LoginType.WxMiniProgram,
                2,
                cstMiniAgentId
            );

            // A failed login redirects to ShowMessageCtrl/Message under cstMpAgentId, putting the
            // open id in the action parameter.
            if (!bRet)
                return RedirectToAction("Message", "ShowMessageCtrl", new { agentId = cstMpAgentId, uid = "", filter = 1, action = uid });

            //登录后要获得功能点数目，如果功能点数目比较少，就显示
            if (LoginInfo.feature < 6)
            {
                // Login has already succeeded, yet a workspace with a feature count below 6 is
                // refused. For example, 5 shows this error view and 6 continues.
                m_err.SetError(-1, "当前用户工作空间功能点数目过少，该功能没有开通，请联系管理员。", "", CESEnum_ErrType.Normal);
                return View("~/Views/Common/WxError.cshtml", m_err);
            }


            // Success continues at Jump on this controller with no parameters.
            return RedirectToAction("Jump", "WxLink");
        }


        /// <summary>
        /// Same sign-in as LoginFromMiniProgram; only the final redirect differs by forwarding rtId
        /// and rcId to Jump.
        /// </summary>
        public ActionResult ShareFormMiniProgram(string code, string rtId, string rcId)
        {
            string errMsg = "";
            IWxHelper web = StateManager.GetWxHelper(cstMiniAgentId, ref errMsg);
            if (web == null)
            {
                m_err.SetError(errMsg);
                return View("~/Views/Common/WxError.cshtml", m_err);
            }

            string uid = web.GetMiniProgramOpenId(code);



            //小程序直接登录

            Boolean bTryTime = false;
            Boolean bRet = false;
            var connInfo = DBHelper.GetConnBeforeLogin(StateManager.ServerInfo.Server, StateManager.ServerInfo.Port, StateManager.AllWxApps[cstMiniAgentId].Db);
            ESUserRepo usRepo = new ESUserRepo();
            usRepo.Connect(connInfo);

            //如果除此之外还要支持用户名密码等，则这个还得变
            ESUser u = usRepo.GetOne(uid, CESEnum_UserFilterType.Cm);
            if (u == null)
            {
                m_err.SetError(-1, "没有找到相应的用户。", "", CESEnum_ErrType.Normal);
                return View("~/Views/Common/WxError.cshtml", m_err);
            }

            CESEnum_LoginErrResult enumErrRet = CESEnum_LoginErrResult.NoError;
            bRet = base.Login(StateManager.ServerInfo.Server,
                StateManager.ServerInfo.Port,
                StateManager.AllWxApps[cstMiniAgentId].Db,
                u.Login, "",
                ref bTryTime,
                ref enumErrRet,
                CESEnum_LoginType.WxMiniProgram,
                2,
                cstMiniAgentId
            );

            if (!bRet)
                return RedirectToAction("Message", "ShowMessageCtrl", new { agentId = cstMpAgentId, uid = "", filter = 1, action = uid });

            //登录后要获得功能点数目，如果功能点数目比较少，就显示
            if (LoginInfo.feature < 6)
            {
                m_err.SetError(-1, "当前用户工作空间功能点数目过少，该功能没有开通，请联系管理员。", "", CESEnum_ErrType.Normal);
                return View("~/Views/Common/WxError.cshtml", m_err);
            }

            // rtId and rcId travel as rtid and rcid, along with filter=1.
            return RedirectToAction("Jump", "WxLink", new { rtid = rtId, rcid = rcId, filter = 1 });
        }





        /// <summary>
        /// 从code获得用户uid
        /// </summary>
        /// <param name="code"></param>
        /// <returns></returns>
        private string _GetUid(int agentId, string code = "")
        {
            string uid = "";
            // The cookie comes first: a code is exchanged only when the cookie is empty, so a
            // cookie id is returned even if a new code arrives.
            uid = WebUtility.GetUserCookie(this);
            if ((uid == "") && (code != ""))
            {
                string errMsg = "";
                // A missing helper records errMsg in m_err and yields an empty id, which callers
                // treat like a failed exchange.
                IWxHelper web = StateManager.GetWxHelper(agentId, ref errMsg);
                if (web == null)
                {
                    m_err.SetError(errMsg);
                    return "";
                }
                // A non-empty id is saved to the user cookie so later requests skip the code
                // exchange.
                uid = web.GetUserId(code);
                if (!string.IsNullOrEmpty(uid))
                    WebUtility.SetUserCookie(this, uid);

            }
            // Logs the code and the resulting uid. For example, "_GetUid abc --> " means code abc
            // produced no id.
            StateManager.log.log("_GetUid " + code + " --> " + uid);
            return uid;
        }

        /// <summary>
        /// 登录
        /// </summary>
        /// <param name="uid"></param>
        /// <returns></returns>
        private bool _Login(int agentId, string uid, out string errMsg)
        {
            // Refuses agents missing from AllWxApps before their Db is read, with a message naming
            // the agentId.
            if (!StateManager.AllWxApps.ContainsKey(agentId))
            {
                errMsg = "登录时，没有找到相应的agentId：" + agentId.ToString();
                return false;
            }
            string db = StateManager.AllWxApps[agentId].Db;
            errMsg = "";
            Boolean bTryTime = false;
            bool b = false;
            string server = StateManager.ServerInfo.Server;
            CESEnum_LoginErrResult enumErrRet = CESEnum_LoginErrResult.NoError;
            // Logs in by WeChat user id with an empty password and the Wechat login type, against
            // the agent's database on the shared server and port.
            b = base.Login(StateManager.ServerInfo.Server, StateManager.ServerInfo.Port, db, uid, "", ref bTryTime, ref enumErrRet, CESEnum_LoginType.Wechat, 2, agentId);    //登录，用obj传递登录相关信息
            if (!b)
            {
                // On failure, errMsg takes m_err's text and is also written to the log.
                errMsg = m_err.ToString();
                StateManager.log.log("fail to login.errMsg=" + errMsg);
            }

            return b;
        }




        /// <summary>
        /// Builds a WeChat OAuth authorize address with the silent snsapi_base scope. appid is the
        /// CorpId of the first configured app, redirect_uri is the encoded current request URL, and
        /// state is a 10-character random string. WeChat therefore sends the browser back to the
        /// same action with a code.
        /// </summary>
        private string _OAuthUrl()
        {
            string url = string.Format(
                "https://open.weixin.qq.com/connect/oauth2/authorize?appid={0}&redirect_uri={1}&response_type=code&scope=snsapi_base&state={2}#wechat_redirect",
                StateManager.AllWxApps.FirstItem().CorpId, HttpUtility.UrlEncode(HttpContext.Request.Url.ToString()), Pubfunc.RandomString(10));
            StateManager.log.log(url);
            return url;
        }


    }
}
