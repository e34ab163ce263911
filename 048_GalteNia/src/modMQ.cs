/*
 * Holds one process-wide FIFO of cMsgInfoNew messages that socket threads fill and other code
 * drains through Dequeue and Count. Init must run before any other call, and calling it again
 * replaces the queue.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

public class modMQ
{
    static Queue<cMsgInfoNew> q;
    public static void Init()
    {
        q = new Queue<cMsgInfoNew>();
    }
    /// <summary>
    /// 把网络传输的字符转换成标准格式，推送队列
    /// </summary>
    /// <param name="clientKey"></param>
    /// <param name="msg"></param>
    public static void Enqueue(string clientKey,string msg)
    {
        try
        {
            // The "address:port" key is split so that the parsed message carries the sender's
            // address and port. Any parse failure is logged and the message is dropped.
            string[] ss = clientKey.Split(':');
            cMsgInfoNew mi = new cMsgInfoNew();
            mi.FromXml(msg);
            mi.UserInfo.ClientIp = ss[0];
            mi.UserInfo.ClientPort = int.Parse(ss[1]);
            q.Enqueue(mi);
        }
        catch(Exception ex)
        {
            modLogFile.WriteLog_("消息队列推送错误:"+ex.Message);
        }
    }
    public static void Enqueue(cMsgInfoNew mi)
    {
        q.Enqueue(mi);
    }
    /// <summary>
    /// 消息队列出队
    /// </summary>
    /// <returns></returns>
    public static cMsgInfoNew Dequeue()
    {
        // Queue.Dequeue throws InvalidOperationException on an empty queue.
        return q.Dequeue();
    }
    /// <summary>
    /// 消息队列长度
    /// </summary>
    /// <returns></returns>
    public static int Count()
    {
        return q.Count;
    }
}
