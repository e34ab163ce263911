using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using eS.Im.Server;

/// <summary>
/// The IM agent's body: opens the embedded and remote databases, listens for IM clients when the
/// IM server is enabled (tbl_imserver), and then takes its jobs in turn: the messages clients
/// send (modMQ), the IM queue (tbl_imq) and the work items waiting for the to-do system (FW).
/// The settings are those of scinquiry.ini beside the program.
/// </summary>
public class cMsgAgent
{
    private cSocket m_oSocket;
    private ServerIni m_oIni = new ServerIni();
    private volatile bool m_bStop;
    private int m_iFWWait;

    public cMsgAgent()
    {
        m_oIni.Read(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scinquiry.ini"));
        Global.g_DBAgent.CreateDba("GalteNia", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalteNia.db"));
        Global.g_DBAgent.CreateInnerDB();

        bool useIm = m_oIni.enablePrompt == 1;
        int imPort = 0;
        if (!Global.g_DBAgent.GetImSetting(ref useIm, ref imPort))
        {
            modLogFile.WriteLog_("IM server not started: no IM setting");
        }
        else if (useIm)
        {
            m_oSocket = new cSocket();
            m_oSocket.Init(imPort);
            StartThread(DealRecMsg);
        }

        modWebService.Init();
        StartThread(DealQueue);
    }

    public void Dispose()
    {
        m_bStop = true;
        if (m_oSocket != null)
        {
            m_oSocket.Dispose();
        }
    }

    private static void StartThread(ThreadStart job)
    {
        Thread th = new Thread(job);
        th.IsBackground = true;
        th.Start();
    }

    /// <summary>Takes the clients' messages off modMQ one by one.</summary>
    private void DealRecMsg()
    {
        while (!m_bStop)
        {
            if (modMQ.Count() == 0)
            {
                Thread.Sleep(200);
                continue;
            }
            try
            {
                DealMsg(modMQ.Dequeue());
            }
            catch (Exception ex)
            {
                modLogFile.WriteLog_("DealRecMsg error:" + ex.Message);
            }
        }
    }

    private void DealMsg(cMsgInfoNew mi)
    {
        switch (mi.MsgInfo.ESop)
        {
            case CESEnum_IMesop.esopLogin:
                Global.g_DBAgent.SaveUserInfo(mi.UserInfo);
                break;
            case CESEnum_IMesop.esopLogout:
                Global.g_DBAgent.DeleteUserInfo(mi.UserInfo.Addr());
                break;
            case CESEnum_IMesop.esopFw:
                // The ES server has queued work items for the to-do system: push them now.
                m_iFWWait = 0;
                break;
            case CESEnum_IMesop.esopSesTerminate:
                // The ES server names the sessions it ended; a client that dropped comes with its
                // own user, and the others are told.
                List<UserInfo> users = string.IsNullOrEmpty(mi.MsgInfo.StopSesIds) ? Global.g_DBAgent.GetOnlineUser()
                    : Global.g_DBAgent.GetOnlineUser_BySesIds(mi.MsgInfo.StopSesIds);
                foreach (UserInfo u in users)
                {
                    if (u.Addr() != mi.UserInfo.Addr()) m_oSocket.SendMsg2Client(u.Addr(), mi.ToXml());
                }
                break;
            default:
                // Other notices (work items submitted or deleted, rule messages) go to every
                // online client.
                foreach (UserInfo u in Global.g_DBAgent.GetOnlineUser())
                {
                    m_oSocket.SendMsg2Client(u.Addr(), mi.ToXml());
                }
                break;
        }
    }

    /// <summary>Every second the IM queue; every fwinterval seconds the to-do system.</summary>
    private void DealQueue()
    {
        while (!m_bStop)
        {
            try
            {
                SendImq();
                if (!m_oIni.fwDisabled && --m_iFWWait <= 0)
                {
                    m_iFWWait = m_oIni.fwInterval;
                    SendFW();
                }
            }
            catch (Exception ex)
            {
                modLogFile.WriteLog_("DealQueue error:" + ex.Message);
            }
            Thread.Sleep(1000);
        }
    }

    /// <summary>
    /// Delivers the queued IM messages to the clients of their online users and the app ones to
    /// WeChat/DingTalk, and moves those sent to tbl_imq_bak; the others wait for their user.
    /// </summary>
    private void SendImq()
    {
        List<cImq> list = Global.g_DBAgent.GetSengMsg(true);
        if (list == null || list.Count == 0)
        {
            return;
        }
        List<UserInfo> users = Global.g_DBAgent.GetOnlineUser();
        string imIds = "";
        foreach (cImq imq in list)
        {
            bool sent = false;
            string err = "";
            if (imq.Target != CESEnum_ImQTarget.app && m_oSocket != null)
            {
                foreach (UserInfo u in users)
                {
                    if (u.Uid != imq.UserId.ToString()) continue;
                    m_oSocket.SendMsg2Client(u.Addr(), imq.ToMsgInfo());
                    sent = true;
                }
            }
            if (imq.Target != CESEnum_ImQTarget.client)
            {
                sent = modWebService.SendMsg2Wx(imq, ref err) || sent;
            }
            if (!sent)
            {
                continue;
            }
            imq.State = CESEnum_ImQSendState.succ;
            imq.ErrDesc = err;
            Pubfunc.f_appItemToList(imq.ImId.ToString(), ref imIds, "|");
        }
        Global.g_DBAgent.MoveImq2Bak(list, imIds);
    }

    /// <summary>
    /// Pushes the work items waiting in FW to the to-do system (tbl_fwsetting), one application
    /// database at a time, and moves them on with their result.
    /// </summary>
    private void SendFW()
    {
        string sysCode = "", url = "";
        if (!Global.g_DBAgent.GetFWSetting(ref sysCode, ref url) || string.IsNullOrEmpty(url))
        {
            return;
        }
        Dictionary<string, List<FW>> waits = Global.g_DBAgent.GetFWWait();
        if (waits == null)
        {
            return;
        }
        foreach (KeyValuePair<string, List<FW>> app in waits)
        {
            using (CLDBCommon.IDBAccessor dba = Global.g_DBAgent.CreateAppDba(app.Key))
            {
                Dictionary<int, string> users = Global.g_DBAgent.GetESUser(dba);
                foreach (FW fw in app.Value)
                {
                    try
                    {
                        string msg = "";
                        if (!string.IsNullOrEmpty(fw.DeleteWis)) msg = FWSend.DeleteWis(sysCode, url, fw.DeleteWis);
                        if (!string.IsNullOrEmpty(fw.TodoWis)) Pubfunc.f_appItemToList(FWSend.TodoWis(app.Key, dba, users, sysCode, url, fw.TodoWis), ref msg, "|", true);
                        if (!string.IsNullOrEmpty(fw.DoneWis)) Pubfunc.f_appItemToList(FWSend.DoneWis(app.Key, dba, users, sysCode, url, fw.DoneWis), ref msg, "|", true);
                        fw.SendResult = msg;
                        fw.SendState = CESEnum_FWSendState.Succ;
                    }
                    catch (Exception ex)
                    {
                        fw.SendResult = ex.Message;
                        fw.SendState = CESEnum_FWSendState.Fail;
                    }
                    fw.SendTime = DateTime.Now;
                }
            }
            Global.g_DBAgent.MoveFW2Bak(app.Value);
        }
    }
}
