/*
 * Runs a TCP server that accepts clients on one port, gives each connection its own background
 * receive thread, and splits the received UTF-8 text into <Message ...>...</Message> fragments
 * that it pushes onto the static modMQ queue. Sockets and threads are kept in two dictionaries
 * keyed by the remote endpoint text, and both are guarded by locking dict. Removal sets entries to
 * null, and the accept loop purges them after the next accepted connection. Init must run first,
 * because it creates the listener and, once bound, the queue.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

public class cSocket
{

    // socket 用于监听
    Socket socketWatch; //监听的Socket
    Thread threadWatch; //后台线程

    /// <summary>
    /// 初始化
    /// </summary>
    /// <param name="port">端口号</param>
    public void Init(int port)
    {
        this.socketWatch = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);

        IPEndPoint endPoint = new IPEndPoint(IPAddress.Any, port); //IP：任何IP 端口：port

        bool bound = false;
        // Retries binding up to 20 times, sleeping 2 seconds after each failure, so startup can
        // wait about 40 seconds for the port. If every attempt fails, bound stays false and no
        // listener, accept thread or queue is started.
        for (int i = 0; i < 20; i++)   //重试20次绑定
        {
            try
            {
                this.socketWatch.Bind(endPoint);    //绑定端口
                modLogFile.WriteLog_("Bind port success.");
                bound = true;
                break;
            }
            catch (Exception ex)
            {
                string[] s = { "Listen port fail.  port:", port.ToString(), ".  " };
                modLogFile.WriteLog_(string.Concat(s) + ex.Message);
            }
            // 每隔2秒尝试绑定端口; 一般的程序启动时，端口绑定会失败的
            Thread.Sleep(2000);
        }

        if (bound)
        {
            //开启监听： 并且设置一个阈值：10
            this.socketWatch.Listen(10);

            //多线程监听客户端连接请求
            //把方法当成参数传入线程的构造函数中
            this.threadWatch = new Thread(WatchConnection);
            this.threadWatch.IsBackground = true; //设置为后台运行
            this.threadWatch.Start();

            // modMQ's queue is created only here, after a successful bind; before that it is null.
            modMQ.Init();
        }

        modLogFile.WriteLog_("Listen on port: " + port);
    }
    /// <summary>
    /// Shuts down every connected client socket but leaves the dictionary entries in place; the
    /// first error stops the loop and is logged.
    /// </summary>
    public void Dispose()
    {
        try
        {
            lock (this.dict)
            foreach (Socket socket in this.dict.Values)
            {
                if (socket != null)
                {
                    if (socket.Connected)
                        socket.Shutdown(SocketShutdown.Both);
                }
            }
        }
        catch (Exception ex) {
            modLogFile.WriteLog_("Dispose.err:" + ex.Message);

        }
    }

    /// <summary>
    /// 监听客户端连接
    /// </summary>
    void WatchConnection(object obj)
    {
        // Each pass accepts one connection, registers it under its remote endpoint, starts a
        // RecMsg thread for it and then purges the dictionaries. An exception in one pass is
        // logged and the loop continues.
        while (true)
        {
            try
            {
                Socket socketConnection = socketWatch.Accept();  //等待接收客户端连接
                string sRemoteEndPoint = socketConnection.RemoteEndPoint.ToString();
                lock (dict)
                    dict[sRemoteEndPoint] = socketConnection; //把与之通信的Socket也放到dictionary集合中

                //每一个通信 线程 维护一个主程序界面要求的 Socket，监视客户端心跳包发送情况
                ParameterizedThreadStart ts = new ParameterizedThreadStart(RecMsg);
                var t = new Thread(ts);
                t.IsBackground = true;
                t.Start(socketConnection);
                // If a thread is already recorded for this endpoint, it is aborted and replaced by
                // the new one; otherwise the new thread is added.
                lock (dict)
                if (dictThread.ContainsKey(sRemoteEndPoint))
                {
                    try
                    {
                        dictThread[sRemoteEndPoint].Abort();
                    }
                    catch { }
                    dictThread[sRemoteEndPoint] = t;
                }
                else
                {
                    dictThread.Add(sRemoteEndPoint, t);
                }

                //获取已经断开的连接和退出的线程，移除
                lock (dict)
                {
                    // RemoveSocketClient marks closed clients by setting their entries to null
                    // rather than removing them. These keys are collected first and removed
                    // afterwards, because a dictionary cannot be changed while it is being
                    // enumerated.
                    List<string> listThread = new List<string>();
                    foreach (string ipPort in dict.Keys)
                    {
                        if (dict[ipPort] == null)
                        {
                            listThread.Add(ipPort);
                        }
                    }
                    foreach (string ipPort in listThread)
                    {
                        dict.Remove(ipPort);
                    }
                    listThread = new List<string>();
                    foreach (string ipPort in dictThread.Keys)
                    {
                        Thread circyThread = dictThread[ipPort];
                        if (circyThread == null)
                        {
                            listThread.Add(ipPort);
                        }
                    }
                    foreach (string ipPort in listThread)
                    {
                        dictThread.Remove(ipPort);
                    }
                }

            }
            catch (Exception ex)
            {
                object[] sss = new object[8];
                sss[0] = "网络错误:";
                sss[1] = ex.ToString();
                sss[2] = "  line:";
                sss[3] = ex.StackTrace;
                sss[4] = "  Error from :";
                sss[5] = ex.TargetSite;
                sss[6] = "  Method: ";
                sss[7] = ex.Source;

                modLogFile.WriteLog_(string.Concat(sss));
            }
        }
    }

    /// <summary>
    /// Maps the remote endpoint text (address:port) to its socket. A null value marks a client that
    /// has already been removed and is waiting to be purged in WatchConnection.
    /// </summary>
    private Dictionary<string, Socket> dict = new Dictionary<string, Socket>();  //保存 编码：远程Socket 结点
    /// <summary>
    /// Receive thread per endpoint key, using the same null-marking convention as dict.
    /// </summary>
    private Dictionary<string, Thread> dictThread = new Dictionary<string, Thread>();
    /// <summary>
    /// 服务器端不停的接收连接客户端发来的消息，推送队列
    /// </summary>
    /// <param name="socketClient"></param>
    private void RecMsg(object socketClient)
    {
        Socket socketConnection = socketClient as Socket; //获取通信的Socket
        // This endpoint text is the client key used by both dictionaries, by the queue and by
        // RemoveSocketClient.
        string sClientKey = socketConnection.RemoteEndPoint.ToString();
        string sData = "";
        // One stateful decoder per connection holds an incomplete multi-byte UTF-8 sequence that
        // is split across two Receive calls and completes it on the next call.
        Decoder decoder = Encoding.UTF8.GetDecoder();

        while (true)
        {
            //客户端连接服务器成功后，服务器接收客户端发送的消息
            byte[] buffer = new byte[1024 * 1024];
            //实际接收到的有效字节数
            int result = -1;
            try
            {
                // Receive blocks until data arrives, and a result of 0 means the peer closed the
                // connection. Either that or an exception removes the client and ends this thread.
                result = socketConnection.Receive(buffer);
                if (result > 0)
                {
                    char[] chars = new char[decoder.GetCharCount(buffer, 0, result)];
                    int charLength = decoder.GetChars(buffer, 0, result, chars, 0);
                    string mInStr = new string(chars, 0, charLength);
                    sData += mInStr;
                }
                else
                {
                    RemoveSocketClient(sClientKey);
                    return;
                }
            }
            catch
            {
                RemoveSocketClient(sClientKey);
                return;
            }

            try
            {
                buffer = null; //释放资源
                // sData keeps any text after the last complete message. A message split across
                // reads is therefore joined with the next chunk before UnPack runs again.
                sData = UnPack(sData, sClientKey);
                GC.Collect(2);
            }
            catch (Exception ex)
            {
                modLogFile.WriteLog_(ex.Message);
                // On a parse error all buffered text is dropped, so the next read starts fresh.
                sData = "";
            }
        }
    }

    /// <summary>
    /// Enqueues each complete span from "&lt;Message" through "&lt;/Message&gt;" in order and
    /// returns the trailing text that has no closing tag yet. The constant 10 is the length of
    /// "&lt;/Message&gt;". For example, with "xx&lt;Message a&gt;b&lt;/Message&gt;yy", j is 2 and i
    /// is 14, so Substring(2, 22) yields "&lt;Message a&gt;b&lt;/Message&gt;" and "yy" is returned.
    /// Text before an opening tag is discarded.
    /// </summary>
    private string UnPack(string orgStr, string sClientKey)
    {
        int j = orgStr.IndexOf("<Message");
        int i = orgStr.IndexOf("</Message>");

        while (j != -1 && i != -1)
        {
            string sData = orgStr.Substring(j, i - j + 10);
            modMQ.Enqueue(sClientKey, sData);
            orgStr = orgStr.Substring(i + 10);
            j = orgStr.IndexOf("<Message");
            i = orgStr.IndexOf("</Message>");
        }

        return orgStr;
    }
    /// <summary>
    /// Sends msg as UTF-8 to the client with the given key and ignores an empty key or message. A
    /// missing or disconnected client is removed, with notification, instead of being sent to. Send
    /// errors are only logged.
    /// </summary>
    public void SendMsg2Client(string clientKey, string msg)
    {
        string sMsg;
        if (string.IsNullOrEmpty(clientKey)) {
            return;
        }
        if (string.IsNullOrEmpty(msg))
        {
            return;
        }
        byte[] buffer = Encoding.UTF8.GetBytes(msg);
        try
        {
            if (!CheckClientExist(clientKey))
            {
                sMsg = "连接不存在。" + clientKey;
                modLogFile.WriteLog_(sMsg);
                RemoveSocketClient(clientKey, true);
                return;
            }
            Socket socket;
            lock (dict)
                socket = dict[clientKey];
            socket.Send(buffer);
        }
        catch (Exception ex)
        {
            sMsg = "发送数据:" + clientKey + ",连接已关闭。" + ex.Message;
            modLogFile.WriteLog_(sMsg);
        }
    }

    /// <summary>
    /// 检查连接是否存在
    /// </summary>
    /// <param name="clientKey"></param>
    /// <returns></returns>
    private bool CheckClientExist(string clientKey)
    {
        // True only when the key is present, its socket is not null and the socket reports
        // Connected.
        lock (dict)
        {
            if (!dict.ContainsKey(clientKey))
                return false;
            if (dict[clientKey] == null)
                return false;
            if (dict[clientKey].Connected) return true;
            return false;
        }
    }
    /// <summary>
    /// Shuts down the client's socket and aborts its receive thread, skipping the abort when it
    /// runs on that same thread, as it does from RecMsg. Both entries are then nulled in finally so
    /// that the accept loop can purge them. With notify, the user is looked up by address and port,
    /// and if one is found a session-terminate message is queued. Finally, the stored user record
    /// for the key is deleted.
    /// </summary>
    public void RemoveSocketClient(string key, bool notify = true)
    {
        try
        {
            lock (dict)
            try
            {
                if (dict.ContainsKey(key))
                {
                    if (dict[key] != null)
                    {
                        if (dict[key].Connected)
                        {
                            dict[key].Shutdown(SocketShutdown.Both);
                        }
                    }

                }
                if (dictThread.ContainsKey(key))
                {
                    if (dictThread[key] != null && dictThread[key] != Thread.CurrentThread)
                    {
                        dictThread[key].Abort();
                    }
                }
            }
            catch
            { }
            finally
            {
                if (dict.ContainsKey(key))
                {
                    dict[key] = null;
                }
                if (dictThread.ContainsKey(key))
                {
                    dictThread[key] = null;
                }
            }
            try
            {
                //移除用户端缓存
                if (notify == true)
                {
                    cMsgInfoNew msgInfo = new cMsgInfoNew();
                    msgInfo.MsgInfo.ESop = CESEnum_IMesop.esopSesTerminate;
                    // An IPv4 key has exactly one colon, which splits it into address and port.
                    if (key.Split(':').Length == 2)
                    {
                        msgInfo.UserInfo = Global.g_DBAgent.GetOne(key.Split(':')[0], int.Parse(key.Split(':')[1]));
                    }
                    if (msgInfo.UserInfo != null)
                    {
                        modMQ.Enqueue(msgInfo);
                    }
                }

            }
            catch (Exception ex)
            {
                string[] ssss = new string[4];
                ssss[0] = "通知其他用户";
                ssss[1] = key;
                ssss[2] = " 已下线 出现错误:";
                ssss[3] = ex.Message;
                modLogFile.WriteLog_(string.Concat(ssss));
            }
            Global.g_DBAgent.DeleteUserInfo(key);
        }
        catch { }
    }
}
