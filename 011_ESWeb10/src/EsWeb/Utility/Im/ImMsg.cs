/*
 * Builds ES operation messages for the IM server and delivers them through a DBAgent connection.
 * CreateImMsg fills a cMsgInfo from the connection state and sets the sender's jid and display
 * name. Work-item notices and session-terminate notices differ only in op code and which id list
 * they carry. Empty id lists send nothing.
 */
using EsWeb;
using CLDBCommon;
using System;
using System.Linq;
using System.Net.Sockets;
using System.Text;

namespace EsWeb.Utility.Im
{
    public static class ImMsg
    {


        public static void SendWiMsg2ESServer(CESTypeConnState st, string wiIds)
        {
            if (String.IsNullOrEmpty(wiIds))
                return;
            cMsgInfo msg = CreateImMsg(st, CESEnum_IMesop.esopImMsg, wiIds);
            SendMsg(st, msg);
        }

        public static String CreateWiImMsg(CESTypeConnState st, string wiIds)
        {
            return CreateImMsg(st, CESEnum_IMesop.esopImMsg, wiIds).ToXml();
        }

        static cMsgInfo CreateImMsg(CESTypeConnState st, CESEnum_IMesop sop, string wiIds = "", string stopSesIds = "")
        {
            cMsgInfo msg = new cMsgInfo();
            msg.Tag = "message";
            msg.MsgType = CESEnum_IMmsgType.msgEsop;
            msg.FromJid = conJid(st.loginInfo.userId, st.server, st.db, st.loginInfo.sesId);
            msg.FromDisp = st.loginInfo.userName;

            msg.ESop = sop;
            msg.ESRcId = "";
            msg.ESWiId = wiIds;
            msg.Subject = "";
            msg.Body = "";
            msg.StopSesIds = stopSesIds;

            return msg;
        }

        /// <summary>
        /// A new DBAgent is opened per message and disposed after sending; any failure is
        /// swallowed, so callers get no sign of delivery.
        /// </summary>
        private static void SendMsg(CESTypeConnState st, cMsgInfo imMsg)
        {
            try
            {
                var dbAgent = new DBAgent();
                using (dbAgent)
                {
                    dbAgent.Init(st.server + ":" + st.port, st.proxy, "", false);
                    dbAgent.SendMsg(imMsg.ToXml());
                }
            }
            catch (Exception)
            {
            }
        }

        public static void SendSesTerminateMsg2ESServer(CESTypeConnState st, string sesIds)
        {
            if (!string.IsNullOrEmpty(sesIds))
            {
                cMsgInfo msg = CreateImMsg(st, CESEnum_IMesop.esopSesTerminate, "", sesIds);
                SendMsg(st, msg);
            }
        }

        /// <summary>
        /// Format "uid@server|db/sesId:ip:port", each part optional: uid 5, server "s", db "d",
        /// sesId "x" give "5@s|d/x"; adding ip "h", port 9 gives "5@s|d/x:h:9". Server appears only
        /// when db is set, and ip only with a session id.
        /// </summary>
        public static string conJid(int uid, string server, string db = "", string sesId = "", string ip = "", int localPort = 0)
        {
            StringBuilder retval = new StringBuilder();
            if (uid != 0)
            {
                retval.Append(uid).Append("@");
            }

            if (!string.IsNullOrEmpty(db))
            {
                retval.Append(server).Append("|").Append(db);
            }

            if (!string.IsNullOrEmpty(sesId))
            {
                retval.Append("/").Append(sesId);
                if (!string.IsNullOrEmpty(ip))
                {
                    retval.Append(":").Append(ip).Append(":").Append(localPort);
                }
            }

            return retval.ToString();
        }
    }
}
