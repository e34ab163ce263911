/*
 * Runs a TCP server that accepts clients, reads each client's stream on its own background thread
 * and splits the received text into framed messages for modMQ. The listening thread started by
 * Init accepts connections and files each socket and its receive thread under the client's remote
 * endpoint string. The lock on dict guards both maps. RecMsg decodes the bytes as UTF-8 and
 * appends them to a per-client buffer, and UnPack enqueues every complete FLG_BGN to FLG_END
 * frame. SendMsg2Client finds a socket by the same key, and RemoveSocketClient shuts a client down
 * and drops it from both maps.
 */
using System;
using ESSync;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Collections.Generic;
using System.Text;

namespace ES_Sync_Server
{
    public class cSocket
    {
        #region internal members
        
        /// <summary>
        /// Connected client sockets, keyed by the remote endpoint string; every read and write of
        /// this map, and of dictThread, happens under lock(dict).
        /// </summary>
        Dictionary<string, Socket> dict =
            new Dictionary<string, Socket>();

        /// <summary>
        /// Receive thread for each client, under the same key as dict.
        /// </summary>
        Dictionary<string, Thread> dictThread =
            new Dictionary<string, Thread>();

        Thread threadWatch = null;

        Socket socketWatch = null;
        #endregion

        #region public members
        public void Init(int port)
        {
            //创建一个负责监听IP和端口号的Socket
            socketWatch = new Socket(AddressFamily.InterNetwork,
                SocketType.Stream, ProtocolType.Tcp);

            IPEndPoint endpoint = new IPEndPoint(IPAddress.Any, port);

            // Bind is tried up to 20 times, 2 seconds apart, so a port still held by another
            // socket has about 40 seconds to free up.
            int iteTimes = 0;
            bool listenSuccess = false;            
            while (iteTimes < 20)
            {
                try
                {
                    socketWatch.Bind(endpoint);
                    modLogFile.WriteLog_("Bind successful.");
                    listenSuccess = true;
                    break;
                }
                catch (Exception ex)
                {
                    iteTimes++;
                    modLogFile.WriteLog_("Port " + port.ToString() + " Socket.Bind() failed:" +
                        ex.Message + " (retry in 2s)");
                    System.Threading.Thread.Sleep(2000);
                }
            }

            // When every bind fails, the method returns without listening, so no accept thread
            // starts and modMQ is not initialised.
            if (!listenSuccess)
            {
                modLogFile.WriteLog_("Listened Port " + port.ToString() + " failed after " +
                    "20 iterates");
                return;
            }

            //开启监听
            socketWatch.Listen(10);
            //创建一个监听线程
            threadWatch = new Thread(new ParameterizedThreadStart(WatchConnection));
            threadWatch.IsBackground = true;
            // The queue is initialised before the accept thread starts, so it exists before any
            // RecMsg can call Enqueue.
            modMQ.Init();
            threadWatch.Start();
        }
        public void Dispose()
        {
            try
            {
                // The lock covers the whole foreach, which shuts down each connected socket. The
                // sockets stay in dict.
                lock (dict)
                foreach (Socket item in dict.Values)
                {
                    if (item != null && item.Connected)
                    {
                        item.Shutdown(SocketShutdown.Both);
                    }
                }
            }
            catch (Exception ex)
            {
                modLogFile.WriteLog_("cSocket::Dispose() failed:" + ex.Message);
            }
        }
        #endregion

        #region internal methods
        //监听客户端连接
        void WatchConnection(object obj)
        {
            while (true)
            {
                // Accept blocks until a client connects; the loop has no exit, and the thread ends
                // with the process because it is a background thread.
                Socket soc = socketWatch.Accept();
                lock (dict) { dict.Add(soc.RemoteEndPoint.ToString(), soc); }
                ParameterizedThreadStart pts = new ParameterizedThreadStart(RecMsg);
                Thread thr = new Thread(pts);
                thr.IsBackground = true;
                //开启线程接收消息
                thr.Start(soc);
                // The thread is recorded after Start, so its RecMsg may already be running at this
                // point.
                lock (dict) { dictThread.Add(soc.RemoteEndPoint.ToString(), thr); }
            }
        }

        void RecMsg(object socketClient)
        {
            Socket soc = socketClient as Socket;
            string clientKey = soc.RemoteEndPoint.ToString();

            // Holds text left over after the last complete frame, carried into the next read.
            string tmpMsg = "";
            // One decoder serves the whole connection, so a UTF-8 sequence split across two reads
            // is completed on the next call.
            Decoder decoder = Encoding.UTF8.GetDecoder();
            byte[] data = null;
            int length = -1;
            while (true)
            {
                data = new byte[1024 * 1024];
                try
                {
                    length = soc.Receive(data);
                }
                catch (Exception ex)
                {
                    modLogFile.WriteLog_("recv msg from [" + clientKey + "] throws out exception[" + ex.Message);
                    //ex says that client has went out
                    RemoveSocketClient(clientKey);

                    break;
                }                

                //recv empty data means client went out.
                if (length == 0)
                {
                    RemoveSocketClient(clientKey);

                    break;
                }
                char[] chars = new char[decoder.GetCharCount(data, 0, length)];
                int charLength = decoder.GetChars(data, 0, length, chars, 0);
                string strMsg = new string(chars, 0, charLength);

                tmpMsg += strMsg;
                // UnPack returns only the text after the last complete frame, and that text
                // becomes the new buffer.
                tmpMsg = UnPack(tmpMsg, clientKey);

                data = null;
                // The 1 MB buffer from this pass is now unreferenced when the full collection
                // runs.
                GC.Collect(2);
            }
        }
        /// <summary>
        /// 解析data，并加入queue
        /// </summary>
        /// <param name="orgStr"></param>
        /// <param name="sClientKey"></param>
        /// <returns></returns>
        string UnPack(string orgStr, string sClientKey)
        {
            string target;
            int x = orgStr.IndexOf(modMsgAgent.FLG_BGN);
            // The end marker is searched for only from the begin marker onward, so an end marker
            // that comes earlier is ignored.
            int x2 = x != -1 ? orgStr.IndexOf(modMsgAgent.FLG_END, x) : -1;
            if (x != -1)//应该有数据
            {
                while ((x != -1) && (x2 != -1))//应该有数据                   
                {
                    // The frame runs from the begin marker to 10 characters past the start of the
                    // end marker. For example, x=3 and x2=20 give Substring(3, 27), which is
                    // characters 3 to 29, and the next search starts at index 30.
                    target = orgStr.Substring(x, x2 - x + 10);
                    modMQ.Enqueue(sClientKey, target);//加入queue
                    orgStr = orgStr.Substring(x2 + 10);
                    x = orgStr.IndexOf(modMsgAgent.FLG_BGN);
                    x2 = x != -1 ? orgStr.IndexOf(modMsgAgent.FLG_END, x) : -1;
                }
            }

            // Text with no begin marker, or a begin marker with no end marker after it, is
            // returned whole.
            return orgStr;
        }
        /// <summary>
        /// 向指定的客户端发送消息
        /// </summary>
        /// <param name="clientKey"></param>
        /// <param name="msg"></param>
        public void SendMsg2Client(string clientKey, string msg)
        {
            // A null or empty key or message sends nothing and logs nothing.
            if (!string.IsNullOrEmpty(clientKey) && !string.IsNullOrEmpty(msg))
            {
                string logDesc = "";
                byte[] buffer = Encoding.UTF8.GetBytes(msg);
                try
                {
                    if (CheckClientExist(clientKey))
                    {
                        Socket target;
                        lock (dict) { target = dict[clientKey]; }
                        // A Send exception is only logged below, and the client stays in dict.
                        target.Send(buffer);
                    }
                    else
                    {
                        logDesc = "SendMsg2Client() is failed, client has not been exist[" + clientKey + "]";
                        modLogFile.WriteLog_(logDesc);
                        //remove from dict.
                        RemoveSocketClient(clientKey);
                    }
                    
                }
                catch (Exception ex)
                {
                    logDesc = "SendMsg2Client() to client[" + clientKey + "]failed:" + ex.Message;
                    modLogFile.WriteLog_(logDesc);
                }
            }
        }
        /// <summary>
        /// 检查客户端是否还存在
        /// </summary>
        /// <param name="clientKey"></param>
        /// <returns></returns>
        private bool CheckClientExist(string clientKey)
        {
            // The lock covers the whole if statement, so the three checks see one state of dict.
            lock (dict)
            if (dict.ContainsKey(clientKey)
                && dict[clientKey] != null && dict[clientKey].Connected)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// 移除指定的客户端对象
        /// </summary>
        /// <param name="key"></param>
        public void RemoveSocketClient(string key)
        {
            try
            {
                lock (dict)
                {
                    if (dict.ContainsKey(key))
                    {
                        if (dict[key] != null && dict[key].Connected)
                        {
                            //close the connection for both send and recv             
                            dict[key].Shutdown(SocketShutdown.Both);
                        }
                    }
                    // Both maps are cleared even when the key was missing or the socket was
                    // already disconnected; the socket itself is shut down but not closed.
                    dict.Remove(key);
                    dictThread.Remove(key);
                }
            }
            catch (Exception ex)
            {
                modLogFile.WriteLog_("RemoveSocketClient(" + key + ") failed:" + ex.Message);
            }
            
        }
        #endregion
    }
}
