using System;
using System.Collections.Generic;

/// <summary>The sync server's queue of the messages that its clients send (cSocket → cMsgAgent).</summary>
public class modMQ
{
    static Queue<SyncMsg> q;

    public static void Init()
    {
        q = new Queue<SyncMsg>();
    }

    /// <summary>Reads the message a client (ip:port) sent and queues it with its sender.</summary>
    public static void Enqueue(string clientKey, string msg)
    {
        try
        {
            string[] ss = clientKey.Split(':');
            SyncMsg m = new SyncMsg();
            m.FromXml(msg);
            m.ClientIp = ss[0];
            m.ClientPort = int.Parse(ss[1]);
            lock (q) q.Enqueue(m);
        }
        catch (Exception ex)
        {
            modLogFile.WriteLog_("消息队列推送错误:" + ex.Message);
        }
    }

    public static SyncMsg Dequeue()
    {
        lock (q) return q.Dequeue();
    }

    public static int Count()
    {
        return q == null ? 0 : q.Count;
    }
}
