/*
 * Runs the request side of the server. On construction it uses an ESSync instance to check that
 * syncing is enabled, and stops the service if it is not. It then gets a listen port, opens a
 * cSocket listener on that port and starts a background worker. The worker takes messages from the
 * shared modMQ queue and handles rename and registration requests through the same ESSync
 * instance. It writes each handled message back to its sender as XML.
 */
using System;
using System.Threading;
using ESSync;


public class cMsgAgent
{
    private cSocket m_oSocket;
    private int m_iImPort;
    private ESSync.ESSync oESSync;
    public cMsgAgent()
    {
        Thread th = null;            
        // If syncing is disabled or the check throws, the service is stopped and no listener or
        // worker is created.
        if( UseSync() == false)
        {
            modLogFile.WriteLog_("Check  UseSync fail");  
            modService.ServiceStop();
            return;
        }
        GetListenPort();          
        // A port of zero means all 30 attempts failed. The agent then stays idle without stopping
        // the service.
        if(m_iImPort == 0)
        {
            modLogFile.WriteLog_("Server get listenport fail");  
            return;
        }
        CreateSocketListen();
        th = new Thread(new ThreadStart(DealRecMsg));
        th.IsBackground = true;
        th.Start();
    }
    

    /// <summary>
    /// Tries up to 30 times, 3 seconds apart. An exception discards the ESSync instance so the next
    /// attempt builds a new one.
    /// </summary>
    private void GetListenPort()
    {
        int i = 0;
        while(i < 30)
        {
            try
            {                
                if(oESSync == null)
                {
                    oESSync = new ESSync.ESSync();
                }
                m_iImPort = oESSync.GetListenPort();
                if(m_iImPort > 0)
                {
                    return;
                }
                i++;
                modLogFile.WriteLog_("GetListenPort fail");
                Thread.Sleep(3000);
            }
            catch(Exception ex)
            {
                i++;
                modLogFile.WriteLog_("GetListenPort Exception[" + ex.Message + "]");
                Thread.Sleep(3000);
                oESSync = null;
            }
        }
    }
    /// <summary>
    /// The instance created here is kept in oESSync and shared by every later step. Any exception
    /// counts as "not enabled".
    /// </summary>
    private bool UseSync()
    {
        bool bR = false;
        try
        {
            if(oESSync == null)
            {
                oESSync = new ESSync.ESSync();
            }
            bR = oESSync.UseSync();
        }
        catch(Exception ex)
        {
            modLogFile.WriteLog_("UseSync Exception[" + ex.Message);
            bR = false;
        }
        return bR;
    }
    public void Dispose()
    {
        if(m_oSocket != null)
        {
            m_oSocket.Dispose();
        }
    }
    
    
    private void CreateSocketListen()
    {
        m_oSocket = new cSocket();
        m_oSocket.Init(m_iImPort);
    }
    
    /// <summary>
    /// Polls once a second while the queue is empty. Operations other than rename and registration
    /// are dequeued and dropped without a reply.
    /// </summary>
    private void DealRecMsg()
    {
        SyncMsg m = null;
        CESEnum_Syncop op = CESEnum_Syncop.esopUnDefine;
        while(true)
        {
            if(modMQ.Count() != 0)
            {
                m = modMQ.Dequeue();
            }
            else 
            {
                Thread.Sleep(1000);
                continue;
            }
            op = m.Op;
            switch(op)
            {
                case CESEnum_Syncop.esopChangeServerName:
                    _DealSendMsg_ChangeServerName(m);
                    break;
                case CESEnum_Syncop.esopRegist:
                    _DealSendMsg_Regist(m);
                    break;
            }
        }
    }
    
    /// <summary>
    /// The DistServer fields are always filled. If registration or the lookup fails, they keep
    /// their defaults (empty strings and port 0) and Err holds the reason.
    /// </summary>
    private void _DealSendMsg_Regist(SyncMsg m)
    {
        string sDistServerName = "";
        string sDistServerIp = "";
        int iDistServerPort = 0;
        string sWinLogin = "";
        string sWinPwd = "";
        string sRootPath = "";
        if(!oESSync.RegistSubServer(m.SubServerName, m.Db))
        {
            m.Err = oESSync.ErrDesc;
        }
        else
        {
            try
            {
                oESSync.GetDistServerMsg(m.Db, out sDistServerName, out sDistServerIp, out iDistServerPort, out sWinLogin, out sWinPwd, out sRootPath);
            }
            catch(Exception ex)
            {
                m.Err = "Regist GetDistServerMsg Exception[" + ex.Message;
            }
        }            
        m.DistServer.DistServerName = sDistServerName;
        m.DistServer.DistServerIp = sDistServerIp;
        m.DistServer.DistServerPort = iDistServerPort;
        m.DistServer.WinLogin = sWinLogin;
        m.DistServer.WinPwd = sWinPwd;
        m.DistServer.RootPath = sRootPath;
        // The reply goes to the address carried by the request message itself.
        m_oSocket.SendMsg2Client(m.Addr(), m.ToXml());
    }
    
    private void _DealSendMsg_ChangeServerName(SyncMsg m)
    {
        if(!oESSync.ChangeServerName(m.SubServerName, m.SubServerNo))
        {
            m.Err = oESSync.ErrDesc;
        }            
        // The message is sent back whether or not the rename succeeded, and Err tells the client
        // which.
        m_oSocket.SendMsg2Client(m.Addr(), m.ToXml());
    }
}
