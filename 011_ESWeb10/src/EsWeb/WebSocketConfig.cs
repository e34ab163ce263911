/*
 * Runs a Fleck WebSocket server that links client ids to browser sockets and logs a session out
 * once its socket stays gone. Two static maps share one lock on m_oUserSocket: one maps socket
 * address to connection, the other maps id to address. A "0|id" message binds an id to its socket,
 * and a message starting with "1" unbinds and closes it. When a socket closes, a one-shot timer 20
 * seconds later checks whether the id has a live socket again; if not, it drops both entries and
 * logs the session out through the ESSystem database. SendMsg2Client pushes text to the socket
 * bound to an id.
 */
using EsWeb.Models;
using EsWeb.Utility;
using Fleck;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Web;
using System.Web.Mvc;

namespace EsWeb
{
    public class WebSocketConfig
    {
        private static WebSocketServer wss = null;

        /// <summary>
        /// Starts nothing unless the WebSocketType setting is "1" and a port is set; the server
        /// listens on all interfaces on that port, default 5224.
        /// </summary>
        public static void Init()
        {
            string wsType = Util.GetSetting("WebSocketType", "1");
            if (wsType != "1")
            {
                return;
            }
            string wsHost = "0.0.0.0";
            string wsPort = Util.GetSetting("WebSocketPort", "5224");
            if (string.IsNullOrEmpty(wsPort)){
                return;
            }

            // When ws.config sets Ssl, the server uses wss and loads the certificate file with its
            // password; if loading fails, it falls back to plain ws on the same port.
            WebSocketSetting wss_set = WebSocketSetting.FromXmlFile(Util.MapPath("~/ws.config"));
            if (!wss_set.Ssl)
            {
                wss = new WebSocketServer(string.Format("ws://{0}:{1}", wsHost, wsPort));
            }
            else
            {
                wss = new WebSocketServer(string.Format("wss://{0}:{1}", wsHost, wsPort));
                try
                {
                    wss.Certificate = new X509Certificate2(wss_set.Cert, wss_set.Pw);
                }
                catch
                {
                    wss = new WebSocketServer(string.Format("ws://{0}:{1}", wsHost, wsPort));
                }
            }
            wss.Start((socket) =>
            {
                socket.OnOpen = () =>
                {
                    // A reconnect from the same address replaces the old entry, because
                    // Dictionary.Add throws on a duplicate key.
                    lock (m_oUserSocket)
                    {
                        IWebSocketConnection oIWebSocketConnection = null;
                        if (m_oUserSocket.TryGetValue(socket.Addr(), out oIWebSocketConnection))
                        {
                            m_oUserSocket.Remove(socket.Addr());
                        }
                        m_oUserSocket.Add(socket.Addr(), socket);
                    }
                };
                socket.OnClose = () =>
                {
                    lock (m_oUserSocket)
                    {
                        m_oUserSocket.Remove(socket.Addr());
                        // Finds the id bound to this address; when none is bound, the default pair
                        // has a null Key and StartTimerWaitTerminate returns at once.
                        KeyValuePair<string, string> item = m_oUserAddr.FirstOrDefault(q => q.Value == socket.Addr());
                        StartTimerWaitTerminate(item.Key);
                    }
                };
                socket.OnMessage = message => DealRecMeg(message, socket.Addr());
            });
        }

        /// <summary>
        /// Maps each id to a socket address and is filled by "0" messages; this field and the one
        /// below are both guarded by the lock on m_oUserSocket.
        /// </summary>
        private static Dictionary<string, string> m_oUserAddr = new Dictionary<string, string>();
        private static Dictionary<string, IWebSocketConnection> m_oUserSocket = new Dictionary<string, IWebSocketConnection>();

        /// <summary>
        /// Splits the message on '|': "0|abc" binds id abc to this address and replaces any earlier
        /// address. A message without '|', such as "0", throws on arr[1]; the empty catch swallows
        /// that and any other error.
        /// </summary>
        private static void DealRecMeg(string message, string addr)
        {
            try
            {
                string[] arr = message.Split('|');
                if (arr[0] == "0")
                {
                    //登陆后接收UserId
                    string userId = arr[1];
                    lock (m_oUserSocket)
                    {
                        if (m_oUserAddr.ContainsKey(userId))
                        {
                            m_oUserAddr[userId] = addr;
                        }
                        else
                        {
                            m_oUserAddr.Add(userId, addr);
                        }
                    }
                }
                else if (arr[0] == "1")
                {
                    // A "1" message ignores its id part and unbinds by this socket's address.
                    IWebSocketConnection socket = null;
                    lock (m_oUserSocket)
                    {
                        if (m_oUserSocket.ContainsKey(addr))
                        {
                            KeyValuePair<string, string> item = m_oUserAddr.FirstOrDefault(q => q.Value == addr);
                            m_oUserAddr.Remove(item.Key);
                            socket = m_oUserSocket[addr];
                            m_oUserSocket.Remove(addr);
                        }
                    }
                    // Closed outside the lock: the close handshake waits for the client.
                    if (socket != null) socket.Close();
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// A due time of 20000 ms and a period of 0 make the timer fire CheckTerminate once, 20
        /// seconds after the close; null or empty ids are skipped.
        /// </summary>
        private static void StartTimerWaitTerminate(string sessionId)
        {
            if(sessionId == null || string.IsNullOrEmpty(sessionId.ToString()))
            {
                return;
            }

            Timer t = new Timer(CheckTerminate, sessionId, 20000, 0);
        }

        /// <summary>
        /// Runs on a thread-pool thread. It stops if the id is no longer bound, for example because
        /// a "1" message removed it. It also stops if the bound address now has an available
        /// socket, e.g. the page reconnected and sent "0|id" from a new address within the 20 s.
        /// </summary>
        private static void CheckTerminate(object sessionId)
        {
            try
            {
                if (sessionId == null || string.IsNullOrEmpty(sessionId.ToString()))
                {
                    return;
                }

                String sId = sessionId.ToString();
                String addr = "";
                lock (m_oUserSocket)
                {
                    if (!m_oUserAddr.TryGetValue(sId, out addr))
                    {
                        return;
                    }

                    if (!_CheckNeedTerminate(addr))
                    {
                        return;
                    }

                    if (m_oUserSocket.ContainsKey(addr))
                    {
                        m_oUserSocket.Remove(addr);
                    }
                    m_oUserAddr.Remove(sId);
                }

                // The logout runs after the lock is released, so the database work does not hold
                // up socket events.
                TerminateSession(sId);
            }
            catch
            {
            }
        }

        /// <summary>
        /// The caller must hold the lock. Returns true when no socket is stored for addr or the
        /// stored one reports that it is not available.
        /// </summary>
        private static bool _CheckNeedTerminate(String addr)
        {
            if (m_oUserSocket.ContainsKey(addr))
            {
                return !m_oUserSocket[addr].IsAvailable;
            }
            return true;
        }

        /// <summary>
        /// Looks the id up in the ESSystem session store and, if found, logs that session out with
        /// the reason "Close Browser,&lt;id&gt;"; a missing session or any error is ignored.
        /// </summary>
        private static void TerminateSession(string sesId)
        {
            if(string.IsNullOrEmpty(sesId))
            {
                return;
            }

            try
            {
                CESTypeConnState cs = StateManager.StaticConn;
                cs.db = "ESSystem";
                ESSessionRepo sessionRepo = new ESSessionRepo();
                sessionRepo.Connect(cs);
                CESType_Session ses = sessionRepo.GetOne(sesId);
                if (ses != null)
                {
                    Utility.ESWebCore.WebCore.Logout(cs, null, ses, "Close Browser," + sesId);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Tries at most twice and returns true right after the first Send that does not throw; an
        /// unbound id, or a missing or unavailable socket, gives false.
        /// </summary>
        public static bool SendMsg2Client(string sesId, string msg)
        {
            for (int i = 1; i <= 2; i++)//发送不成功重试
            {
                try
                {
                    lock (m_oUserSocket)
                    {
                        if (m_oUserAddr.ContainsKey(sesId))
                        {
                            string addr = m_oUserAddr[sesId];
                            if (m_oUserSocket.ContainsKey(addr) && m_oUserSocket[addr].IsAvailable)
                            {
                                m_oUserSocket[addr].Send(msg);
                                return true;
                            }
                        }
                    }
                }
                catch
                {
                }
            }

            return false;
        }
    }
}
