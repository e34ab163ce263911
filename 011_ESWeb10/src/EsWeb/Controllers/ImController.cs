/*
 * Bridges a user's IM server connection to the browser. GetIm opens one IM client per login
 * session, registers DealImMsg for incoming messages and keeps the client in SessionState under
 * "im {sesId}". Depending on the WebSocketType setting, DealImMsg either adds each message to the
 * shared "ImMsg" cache dictionary, which GetImMsg long-polls and empties, or pushes it straight to
 * the session's web socket. ImMsgLock serializes the read-modify-write of that cache entry between
 * the two paths.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Resources;
using Fleck;
using ICSharpCode.SharpZipLib.Zip;
using NPOI.HSSF.UserModel;
using System.Runtime.CompilerServices;
using System.Web;
using System.Web.Mvc;
using EsWeb.Models;
using EsWeb.Utility;
using ESCore3;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Image = System.Drawing.Image;
using Font = System.Drawing.Font;
using FontStyle = System.Drawing.FontStyle;
using System.Net.Http;
using System.Web.Http;


namespace EsWeb.Controllers
{
    [Auth]
    public class ImController : BaseApiController
    {
        /// <summary>
        /// Static, so it guards the "ImMsg" cache entry across all controller instances and
        /// requests.
        /// </summary>
        private static readonly object ImMsgLock = new object();
        public ApiResult GetIm()
        {
            var sysSetRepo = new ESSysSettingRepo();
            sysSetRepo.Connect(this.st);
            ESImSetting imSet = sysSetRepo.GetIm();
            if (imSet == null || !imSet.UseIm)
            {
                return Api(new { bIm = false });
            }
            bool bSocket = SessionState.Instance[$"im {st.loginInfo.sesId}"] != null;
            // A client is created only when none is stored for this session; if Connect returns
            // null, bSocket stays false and the next call tries again.
            if (!bSocket)
            {
                var port = imSet.GetConnPort(st.server);
                var imClient = Utility.Im.ImClient.Connect(st.server, port);
                if (imClient != null)
                {
                    // The handler is attached before the login message goes out, so replies to the
                    // login already reach DealImMsg.
                    imClient.Recv += DealImMsg;
                    imClient.Send(CreateImLoginMsg(CESEnum_IMesop.esopLogin).ToXml());
                    SessionState.Instance[$"im {st.loginInfo.sesId}"] = imClient;
                    bSocket = true;
                }
            }
            return Api(new { bIm = true, bSocket = bSocket, webSocketType = Util.GetSetting("WebSocketType", "0") });
        }
        public ApiResult GetWebSocketInfo()
        {
            var host = Request.GetHost();
            if (host.Contains(":"))
            {  
                // Drops the port, so "host:8080" becomes "host"; the socket port comes from the
                // WebSocketPort setting instead.
                host = Util.ToArray(host, ":")[0];
            }
            
            return Api(new { webSocketType = Util.GetSetting("WebSocketType", "0"), host = host, port = Util.GetSetting("WebSocketPort", ""), sesId = st.loginInfo.sesId });
        }

        public ApiResult GetImMsg(int wt = 15)
        {
            int i = 0;
            Dictionary<DateTime, dynamic> info = Cache.Get<Dictionary<DateTime, dynamic>>("ImMsg");
            // Long-poll that checks once per second for up to wt seconds, so the default 15 allows
            // at most 15 sleeps; a wt of zero or less checks only once.
            while (info == null)
            {
                if (i >= wt)
                {
                    break;
                }

                i++;
                System.Threading.Thread.Sleep(1000);  
                info = Cache.Get<Dictionary<DateTime, dynamic>>("ImMsg");
            }

            if (info != null)
            {
                lock (ImMsgLock)
                {
                    // Re-read inside the lock because another request may have taken the batch
                    // since the check; removing it means each batch is returned to one caller
                    // only.
                    info = Cache.Get<Dictionary<DateTime, dynamic>>("ImMsg");
                    Cache.Remove<Dictionary<DateTime, dynamic>>("ImMsg");
                }

                if (info != null)
                {
                    return Api(info);
                }

            }
            return Api();
        }
         

        private void DealImMsg(cMsgInfoNew oM)
        {
            object umsg;
            DateTime now = DateTime.Now;

            string msgTime = now.ToLongTimeString();
            string msgFrom = oM.MsgInfo.FromDisp;
            // Only messages with SourceType none are shortened: a 250-character body becomes its
            // first 200 characters plus "...", while fullInfo carries the whole body.
            string msgInfo = oM.MsgInfo.SourceType != CESEnum_ImQSourceType.none ? oM.MsgInfo.Body : (oM.MsgInfo.Body.Length <= 200 ? oM.MsgInfo.Body : oM.MsgInfo.Body.Substring(0,200) + "...");
             
            umsg = new
            {
                time = msgTime,
                from = msgFrom,
                info = msgInfo,
                fullInfo = oM.MsgInfo.Body,
                sourceId = oM.MsgInfo.SourceId,
                sourceType = oM.MsgInfo.SourceType,
                esop = oM.MsgInfo.ESop,
                sesId = st.loginInfo.sesId
            };
            if ((oM.MsgInfo.SourceType == CESEnum_ImQSourceType.none ||
                 oM.MsgInfo.SourceType == CESEnum_ImQSourceType.none ||
                 oM.MsgInfo.SourceType == CESEnum_ImQSourceType.none))
            {
                cESM todo = new cESM();
                todo.Connect(st);
                // The to-do info is split on '_' and only its first part is added as userNamePlus;
                // with no '_' the whole string is used.
                string d = todo.GetToDoInfo(oM.MsgInfo.SourceId, st.loginInfo.userId);
                string[] userNamePlus = d.Split('_');
                umsg = Util.Mixin(umsg, new { userNamePlus = userNamePlus[0]});
            }
            if (Util.GetSetting("WebSocketType", "0") == "2")
            {
                lock (ImMsgLock)
                {
                    Dictionary<DateTime, object> info =
                        Cache.Get<Dictionary<DateTime, object>>("ImMsg");
                    if (info == null)
                    {
                        info = new Dictionary<DateTime, object>();
                    }

                    // Keys are arrival times; if two messages land on the same tick, the key moves
                    // forward one tick at a time so both are kept in order.
                    DateTime msgKey = DateTime.Now;
                    while (info.ContainsKey(msgKey))
                    {
                        msgKey = msgKey.AddTicks(1);
                    }
                    info.Add(msgKey, umsg);

                    Cache.Set<Dictionary<DateTime, object>>("ImMsg", info);
                }
            }
            else if (Util.GetSetting("WebSocketType", "0") == "1")
            {
                // When the push fails, waits five seconds and tries once more; the second result
                // is not checked, and the wait blocks the Recv handler.
                if (!WebSocketConfig.SendMsg2Client(st.loginInfo.sesId, JsonConvert.SerializeObject(umsg, Util._jsonSerializerSettings)))
                {
                    System.Threading.Thread.Sleep(5000);  
                    WebSocketConfig.SendMsg2Client(st.loginInfo.sesId, JsonConvert.SerializeObject(umsg, Util._jsonSerializerSettings));

                }
            }
        }


        private void test()
        {
            // Takes the unsent queue entries matching a fixed content filter and, if any exist,
            // feeds the 内容 field of the current record through DealImMsg as a sample message.
            ESImQ imq = new ESImQ();
            imq.Connect(st);
            CESType_ImFilter f = new CESType_ImFilter()
            {
                State = CESEnum_ImQSendState.notSend,
                Content = "20请及时填报 @ 模板。"
            };
            int r = 0;
            var RS = imq.GetAll(f, ref r, 0, 0, 0, "", 0, 0);
            if (RS.eof == true)
            {
                return;
            }
            else
            { 
                cMsgInfoNew newMsg = new cMsgInfoNew();
                newMsg.MsgInfo.FromDisp = "aaa";
                newMsg.MsgInfo.SourceId = "173.1";
                newMsg.MsgInfo.SourceType = CESEnum_ImQSourceType.none;
                newMsg.MsgInfo.Body = RS.get_fieldsText("内容");
                DealImMsg(newMsg);

            }
        }


        private cMsgInfoNew CreateImLoginMsg(CESEnum_IMesop op, string stopSesIds = "")
        {
            // Identity comes from thisConn.m_stateForEsCore3 rather than st; StopSesIds defaults
            // to empty and IsIm is set to false.
            cMsgInfoNew resMsg = new cMsgInfoNew()
            {
                UserInfo = new UserInfo
                {
                    SessionId = thisConn.m_stateForEsCore3.loginInfo.sesId,
                    Uid = thisConn.m_stateForEsCore3.loginInfo.userId.ToString(),
                    Server = thisConn.m_stateForEsCore3.server,
                    Db = thisConn.m_stateForEsCore3.db,
                    UserLogin = thisConn.m_stateForEsCore3.loginInfo.userLogin,
                    UserName = thisConn.m_stateForEsCore3.loginInfo.userName,
                    IsIm = false
                },
                MsgInfo = new MsgInfo
                {
                    ESop = op,
                    StopSesIds = stopSesIds
                }
            };
            return resMsg;
        }
    }
}
