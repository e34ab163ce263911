/*
 * Chat window for one contact: it shows received and sent rich-text messages, saves them through
 * the global message log, and runs a two-sided file transfer in a side panel that can be opened or
 * folded away. Each transfer is a small subpanel in pnlFile named "pnlOne-<id>". Its hidden labels
 * hold the file path and the numeric SendState, and that label text is the only transfer state the
 * UI thread and the background sending thread share. The sender sends S_FileReq, the receiver
 * answers S_FileRec or S_FileCancel, and the sender then streams base64 S_File chunks. Either side
 * can send S_FileCut to stop. Cross-thread updates go through InvokeRequired checks with the
 * private delegates at the bottom.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;


namespace PELLEVIA
{
    /// <summary>
    /// 消息窗口(单个联系人对话窗口及所有关联窗口)
    /// </summary>
    public partial class frmPub_Message : baseForm
    {
        /// <summary>
        /// 是否最小化创建
        /// </summary>
        private bool m_bFirstMini;
        /// <summary>
        /// TO_USER
        /// </summary>
        private int m_iToUser;
        /// <summary>
        /// TO_USER_DB
        /// </summary>
        private string m_sToUserDB;
        /// <summary>
        /// 是否已拓展
        /// </summary>
        private bool m_bHasExtend = false;
        /// <summary>
        /// Vertical step between file subpanels before DPI scaling. A subpanel is 120 high, so a
        /// step of 126 leaves a 6 pixel gap. ClosePanel uses the same step to shift the panels
        /// below a removed one back up.
        /// </summary>
        private int m_picWidth =126;

        /// <summary>
        /// Maps a transfer id to the number of bytes already appended to the incoming file.
        /// SendFileReq adds the entry on the first chunk and removes it when the file is complete
        /// or the transfer stops. AccExecute only removes it.
        /// </summary>
        Dictionary<string, long> tempPosition = new Dictionary<string, long>();

        /// <summary>
        /// 收起时的窗口宽度
        /// </summary>
        private int m_iWidth;

        /// <summary>
        /// Win32 FlashWindow with bInvert true flips the title bar's active look once, so an
        /// incoming message or file request is noticed.
        /// </summary>
        [DllImport("User32.dll", EntryPoint = "FlashWindow", CharSet = CharSet.Unicode)]
        private static extern void FlashWindow(IntPtr hWnd, bool bInvert);

        /// <summary>
        /// 初始化
        /// </summary>
        /// <param name="iToUser">好友Id</param>
        /// <param name="sToUserDb">好友数据库</param>
        /// <param name="bMini">是否最小化</param>
        public frmPub_Message(int iToUser, string sToUserDb, bool bMini = false)
        {
            // The contact id and DB key are stored before InitializeComponent, because the Load
            // handler and every send method read them.
            m_iToUser = iToUser;
            m_sToUserDB = sToUserDb;
            m_bFirstMini = bMini;
            InitializeComponent();
        }
        /// <summary>
        /// 窗体载入
        /// </summary>
        private void frmPub_Message_Load(object sender, EventArgs e)
        {
            // pnlWidth is a hidden 512-wide marker strip, so its width becomes the folded client
            // width. That width covers the chat area but not the file panel.
            m_iWidth = pnlWidth.Width;
            // Captures the full designed width before Collapse shrinks the form, so UnExtend can
            // restore it later.
            m_iWidIdTab = Width;
            // Registers this window for the contact so incoming messages can be routed to it.
            // FormClosing removes it again.
            Global.AddSendWnd(m_iToUser, this);
            // Windows start folded, with the file panel hidden and the toggle strip showing its
            // "expand" image.
            Collapse();

            llbSendFile.Visible = Global.g_ImSetting.ImFileSend;
            llbScreen.Visible = Global.g_ImSetting.ImScreenShot;
            // With the screenshot link hidden, the file link moves right by the screenshot link's
            // width (294 + 65 = 359) so no gap is left at the right edge.
            if (llbSendFile.Visible && !llbScreen.Visible)
            {
                Point pt = llbSendFile.Location;
                pt.X += llbScreen.Width;
                llbSendFile.Location = pt;
            }

            // Applied last, so the window is sized and registered even when it is created
            // minimized for a message that arrives in the background.
            if (m_bFirstMini)
            {
                WindowState = FormWindowState.Minimized;
            }
        }
        /// <summary>
        /// 窗体关闭
        /// </summary>
        private void frmPub_Message_FormClosing(object sender, FormClosingEventArgs e)
        {
            // TerminateFile(true) returns true at once when nothing is sending. Otherwise it asks
            // the user: No keeps the window open, and Yes sends S_FileCut for each active transfer
            // before closing goes on.
            if(!TerminateFile(true))
            {
                e.Cancel = true;
                return; 
            }

            // Runs only when closing really proceeds, so a cancelled close keeps the window
            // registered.
            Global.RemoveSendWnd(m_iToUser);
        }
        /// <summary>
        /// 展示消息
        /// </summary>
        /// <param name="mi"></param>
        public void ShowMsg(cMsgInfoNew mi)
        {
            //闪烁窗口标题
            FlashWindow(this.Handle, true);
            // The timestamp is the local arrival time, not a time carried in the message. The date
            // and the long time string are also the keys used when saving to the log.
            DateTime t = DateTime.Now;
            string sDate = t.ToString("yyyy-MM-dd");
            string sTime = t.ToLongTimeString();
            //显示消息
            string sText = mi.MsgInfo.FromDisp + " " + sTime;
            // Writes the header line "sender-name time" as plain text, then moves an empty
            // selection to the very end. Setting SelectedRtf there inserts the formatted body
            // after the header without replacing earlier text.
            rtxRec.AppendText(sText);
            rtxRec.AppendText(Environment.NewLine);
            rtxRec.Select(rtxRec.TextLength, 0);
            rtxRec.SelectedRtf = mi.MsgInfo.Body;
            rtxRec.Update();
            // Keeps the newest message visible. HideSelection is false on rtxRec, so any selection
            // the user made stays highlighted.
            rtxRec.ScrollToCaret();
            //缓存消息
            SetChatRecent(Int32.Parse(mi.UserInfo.Uid));
            // For incoming messages the sender's "login@db" goes in the to-user slot and the own
            // IM id in the contact slot. SendMsg passes these two the other way round.
            string sChatUser = mi.UserInfo.UserLogin + "@" + mi.UserInfo.Db;
            SaveMsg(mi.MsgInfo.FromDisp, sChatUser, Global.g_imUser.ImId, sDate, sTime, mi.MsgInfo.Body);
        }

        #region  处理文件消息

        /// <summary>
        /// Sends incoming file-protocol messages to their handler by SourceType. The sender side
        /// gets S_FileRec, S_FileCancel and S_FileCut. The receiver side gets S_FileReq, S_File and
        /// S_FileCut.
        /// </summary>
        public void DealFileMsg(cMsgInfoNew mi)
        {
            //1、 收到文件发送申请
            if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.S_FileReq)
            {
                // The window is restored before the Yes/No prompt, because the request must be
                // answered right away and the window may be minimized.
                WindowState = FormWindowState.Normal;
                //闪烁窗口标题
                FlashWindow(this.Handle, true);

                DialogResult dr = MessageBox.Show(ResourceControl.LoadResString("394","是否接收文件？"), ResourceControl.LoadResString("14", "提示"), MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                // Any answer other than Yes is sent back as S_FileCancel, so the sender's subpanel
                // is marked as refused.
                if (dr != DialogResult.Yes)
                {
                    //告知对方不接收
                    SendFileMsg(mi.MsgInfo.SourceId, false);
                    return;
                }

                SaveFileDialog sfd = new SaveFileDialog();
                sfd.FileName = mi.MsgInfo.Body;
                // The proposed name is the file name in the request body. When it has an
                // extension, the save dialog is filtered to that extension only, for example
                // "*.pdf|*.pdf".
                string sExtend = Pubfunc.GetFileExtend(mi.MsgInfo.Body, false);
                if (!string.IsNullOrEmpty(sExtend))
                {
                    sfd.Filter = "*." + sExtend + "|*." + sExtend;
                }
                // Cancelling the save dialog counts as a refusal. An OK with a null name returns
                // without answering the sender.
                if (sfd.ShowDialog() == DialogResult.OK)
                {
                    if (sfd.FileName == null) return;
                }
                else
                {
                    SendFileMsg(mi.MsgInfo.SourceId, false);
                    return;
                }

                //初始化收文件进度界面
                AddSendSubPanel(sfd.FileName, SendState.sending, mi.MsgInfo.SourceId);
                // The acceptance goes out only after the subpanel exists, so the first data chunk
                // always has a panel and a state label to check.
                SendFileMsg(mi.MsgInfo.SourceId, true);
                if (m_bHasExtend == false)
                {
                    Extend();
                }
                SetChatRecent(m_iToUser);
                return;
             }
            //2、 收到立即接收文件消息
            if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.S_FileRec)
            {
                // The contact accepted: the matching willSend subpanel switches to sending and the
                // streaming thread starts.
                AcceptRecFile(mi.MsgInfo.SourceId);
                SetChatRecent(m_iToUser);
                return;
             }
            //3 收到拒绝接收文件消息
            if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.S_FileCancel)
            {
                // isSend false picks the "the other side refused" text for the subpanel.
                CancelSendFile(mi.MsgInfo.SourceId, false);
                return;
            }
            //3.1 收到文件数据,写入文件
            if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.S_File)
            {

                //睡眠线程，防止定时器已经获取该文件进度
                System.Threading.Thread.Sleep(200);
                // The 200 ms pause happens before each chunk is written. The receive handler is
                // called directly here, not on a new thread.
                SendFileReq(mi);
                return;
            }
            //4 收到终止传送文件消息
            if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.S_FileCut)
            {
                // The contact stopped the transfer, so the local subpanel is marked as cancelled.
                // Nothing is sent back.
                CancelRecFile(mi);
            }
        }

        /// <summary>
        /// 接收文件网络消息
        /// </summary>
        /// <param name="sRecId">记录Id</param>
        private void AcceptRecFile(string sRecId)
        {
            // 检查该文件的状态，必须是待发送的状态
            Control ctl = pnlFile.Controls["pnlOne-" + sRecId];
            // An unknown id (a closed subpanel) is ignored.
            if (ctl == null) return;
            ctl = ctl.Controls["lblFileSendState-" + sRecId];
            SendState state = (SendState)Int32.Parse(ctl.Text);
            // Only a willSend transfer may start, so a repeated S_FileRec cannot start a second
            // sending thread for the same file.
            if (state != SendState.willSend)
            {
                return;// 如果文件状态不是等待发送则退出
            }
            // The state becomes sending before the file is checked. If the file is missing, the
            // subpanel stays in sending with an error shown.
            ctl.Text = ((int)SendState.sending).ToString(); //修改文件发送状态为正在发送

            // 请求打开文件
            try
            {
                ctl = pnlFile.Controls["pnlOne-" + sRecId].Controls["lblFilePath-" + sRecId];
                string file = ctl.Text;
                if (!System.IO.File.Exists(file))
                {
                    ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("395","文件不存在"));
                    return;
                }

                //启用自动发送的线程
                System.Threading.ParameterizedThreadStart paraThreadStart =
                        new System.Threading.ParameterizedThreadStart(AccExecute);
                // The thread gets the hidden path label itself. It reads the path from the label's
                // Text and the transfer id from its Name, "lblFilePath-<id>". IsBackground lets
                // the process exit even while a send is running.
                System.Threading.Thread thread = new System.Threading.Thread(paraThreadStart);
                thread.IsBackground = true;
                thread.Start(ctl);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(this, -1, "error in AcceptRecFile():" + ex.Message);
            }
        }
       /// <summary>
        /// 自动发文件线程
        /// </summary>
        /// <param name="para"></param>
        private void AccExecute(Object para)
        {
            // Runs on the background thread started by AcceptRecFile. It streams the file in
            // chunks of up to 1 MB until a read returns 0.
            Label lbl = (Label)para;
            string file = lbl.Text;
            string[] aryTxt = lbl.Name.Split('-');

            // The label name "lblFilePath-<id>" splits on '-' into the prefix and the id.
            string sRecId = aryTxt[1];
            System.IO.FileStream fs;
            try
            {
                // If the file cannot be opened, the error text is shown in the subpanel and the
                // thread ends. The state stays sending.
                fs = new System.IO.FileStream(file, System.IO.FileMode.Open,
                        System.IO.FileAccess.Read);
            }
            catch (Exception ex)
            {
                TtChangeTxt(sRecId, ex.Message);
                return;
            }
            try
            {
                long total = fs.Length; // 文件总长度
                // A 2.5 MB file is sent as 1 MB, 1 MB and 0.5 MB chunks. The fourth read returns 0
                // and ends the loop.
                int RCount = 1024 * 1024; // 最大一次读1M
                byte[] message = new byte[RCount];// 用于缓存数据
                long pos = 0;//读取长度
                while (true)
                {
                    // 如果当前文件传输功能已被关闭，或者传输已终止，则退出线程
                    Control ctrBase=pnlFile.Controls["pnlOne-" + sRecId];
                    // The state is checked again before every chunk. A closed subpanel ends the
                    // thread quietly, and a state other than sending (for example after a refusal
                    // or a cancel from the contact) ends it with the cancelled text.
                    if (ctrBase == null)
                    {
                        if (tempPosition.ContainsKey(sRecId))
                            tempPosition.Remove(sRecId);
                        return;
                    }
                    ctrBase = ctrBase.Controls["lblFileSendState-" + sRecId];
                    SendState state = (SendState)Int32.Parse(ctrBase.Text);
                    if (state != SendState.sending)
                    {
                        TtChangeTxt(sRecId, ResourceControl.LoadResString("396", "对方已取消"));
                        if (tempPosition.ContainsKey(sRecId))
                            tempPosition.Remove(sRecId);
                        return;
                    }

                    //读取文件
                    int r = fs.Read(message, 0, message.Length);
                    // A read of 0 bytes means end of file. This is the only normal way out of the
                    // loop.
                    if (r == 0)
                    {
                        break;
                    }
                    //发送内容
                    pos+=r;
                    cMsgInfoNew mi = new cMsgInfoNew();
                    mi.MsgInfo.ESop = CESEnum_IMesop.S_Form; //表单数据交换
                    // Only the first r bytes are encoded, so the shorter last chunk carries no
                    // leftover bytes from the earlier, fuller read.
                    mi.MsgInfo.Body = Convert.ToBase64String(message, 0, r);
                    // Every chunk repeats the full file length ahead of the id, as "total|id". The
                    // receiver needs it to tell when the file is complete.
                    mi.MsgInfo.SourceId = total.ToString() + "|" + sRecId;
                    mi.MsgInfo.SourceType = CESEnum_ImQSourceType.S_File;
                    // The recipient address is "<contact id>:<db>" in lower case, built the same
                    // way in every send method.
                    mi.UserInfo.ToJid = (m_iToUser + ":" + Global.g_connState.db).ToLower();
                    mi.UserInfo.Uid = Global.g_user.Id.ToString();
                    mi.UserInfo.UserName = Global.g_user.Name;
                    mi.UserInfo.UserLogin = Global.g_user.Login;
                    mi.UserInfo.Db = Global.g_connState.db;
                    Global.g_socket.SendMsg(mi.ToXml());
                    
                    //修改进度
                    AddPgsAmount(sRecId,pos,total);
                }
                //进度完成
                ChangePgsState(sRecId, SendState.succ);
                // Success is marked only after the loop ends with a zero-length read. It sets the
                // state to succ and shows the "open" link.
                AddPrt(sRecId);
            }
            finally
            {
                // fs is always assigned when this block is reached, because a failed open returns
                // earlier. The finally block closes the file on every exit, including early
                // returns and exceptions.
                if (fs != null)
                {
                    fs.Dispose();
                }
            }
        }
        #region "接收文件相关方法"

        /// <summary>
        /// 停止接收文件
        /// </summary>
        /// <param name="e"></param>
        private void CancelRecFile(cMsgInfoNew e)
        {
            // Unwraps the transfer id from an S_FileCut message.
            CancelRecFile(e.MsgInfo.SourceId);
        }

        /// <summary>
        /// 停止接收文件
        /// </summary>
        /// <param name="sRecId"></param>
        private void CancelRecFile(string sRecId)
        {
            //如果发送方取消发送，那么修改界面
            Control ctl = pnlFile.Controls["pnlOne-" + sRecId];
            // Ignores ids whose subpanel is already closed. CancelSendFile makes the same check.
            if (ctl == null) return;

            // isSend true shows "cancelled by the other side" and sets the state to refuse. A
            // running send loop sees that state and stops before its next chunk.
            CancelSendFile(sRecId, true);
        }
        
        /// <summary>
        /// 接收文件线程
        /// </summary>
        /// <param name="para"></param>
        private void SendFileReq(Object para)
        {
            // Takes one S_File chunk, appends it to the chosen save path, and moves the running
            // offset stored in tempPosition forward.
            cMsgInfoNew mi = (cMsgInfoNew)para;
            string aimInfo=mi.MsgInfo.SourceId;
            string[] aryTxt = aimInfo.Split('|');
            // SourceId is "total|id" from AccExecute, for example "2621440|4821093756" for a 2.5
            // MB file.
            long total = Int64.Parse(aryTxt[0]);//文件总长度
            string sRecId = aryTxt[1];
            //查看文件当前状态
            Control ctl = pnlFile.Controls["pnlOne-" + sRecId];
            // No subpanel means the user closed it, so the chunk is dropped and the offset entry
            // removed. Later chunks for this id are dropped the same way.
            if(ctl==null)
            {
                if (tempPosition.ContainsKey(sRecId))
                    tempPosition.Remove(sRecId);
                return;
            }
            ctl = ctl.Controls["lblFileSendState-" + sRecId];
            SendState state = (SendState)Int32.Parse(ctl.Text);
            // A state other than sending (refused, cancelled, or already finished) drops the
            // chunk.
            if (state != SendState.sending)
            {
                TtChangeTxt(sRecId, ResourceControl.LoadResString("396", "对方已取消"));
                if (tempPosition.ContainsKey(sRecId))
                    tempPosition.Remove(sRecId);
                return; // 如果状态不是接收则退出
            }

            //获取文件路径
            ctl = pnlFile.Controls["pnlOne-" + sRecId];
            ctl = ctl.Controls["lblFilePath-" + sRecId];
            String sFileName = ctl.Text;

            //文件偏移量
            long savePos;
            // With no stored offset this is the first chunk, and any existing file at the path is
            // deleted. Because the file is opened in Append mode, a stale file would otherwise sit
            // in front of the new data.
            if(tempPosition.ContainsKey(sRecId))
                savePos=tempPosition[sRecId];
            else
            {
                savePos = 0L;
                tempPosition.Add(sRecId, savePos);
                //删除旧文件,涉及格式错误，或者服务端未删除旧文件
                if (System.IO.File.Exists(sFileName))
                    System.IO.File.Delete(sFileName);
            }

            //存储文件
            byte[] message = Convert.FromBase64String(mi.MsgInfo.Body);
            System.IO.FileStream fs = null;
            //尝试打开文件，如果被另一个进程占用，则重试打开
            try
            {
                // Tries to open the file up to 50 times, sleeping 200 ms after each of the first
                // 49 failures, so about 9.8 seconds in all. The 50th failure is rethrown to the
                // outer catch, which reports it and drops this chunk.
                for (int i = 1; i < 51; i++)
                {
                    try
                    {
                        fs = new System.IO.FileStream(sFileName,
                                   System.IO.FileMode.Append,
                                   System.IO.FileAccess.Write);
                        break;
                    }
                    catch (Exception ex0)// 多次尝试未成功则抛出异常
                    {
                        if (i == 50)
                        {
                            throw ex0;
                        }
                        System.Threading.Thread.Sleep(200);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(this, -1, "error in RecFile():" + ex.Message);
                return;
            }

            //写入信息,修改进度
            using (fs)
            {
                // The offset grows by the decoded length, not by a file position. With total
                // 2621440, the chunks bring it to 1048576, then 2097152, then 2621440, and the
                // last one reaches total and finishes.
                fs.Write(message, 0, message.Length);
                savePos += message.Length;
                if (savePos >= total)// 传输完毕
                {
                    // On completion the entry is removed, so a later transfer with the same id
                    // starts again at offset 0.
                    tempPosition.Remove(sRecId);
                    ChangePgsState(sRecId, SendState.succ);
                    AddPrt(sRecId);
                }
                else
                    tempPosition[sRecId] = savePos;
                // Progress is updated after the completion check. On the last chunk that fills the
                // bar to 100, which hides it.
                AddPgsAmount(sRecId, savePos, total);
            }
        }

        #endregion

        #endregion

        #region 取消文件传输

        /// <summary>
        /// 标记文件传输已取消
        /// </summary>
        /// <param name="sourceId"></param>
        /// <param name="isSend">true对方已取消,false对方拒绝接收</param>
        private void CancelSendFile(string sourceId, bool isSend)
        {
            // Does nothing if the subpanel is gone. Otherwise it sets the state to refuse (3),
            // paints the file name red, and sets the cancelled or refused text.
            Control ctl = pnlFile.Controls["pnlOne-" + sourceId];
            if (ctl == null) return;
            ctl = pnlFile.Controls["pnlOne-" + sourceId].Controls["lblFileSendState-" + sourceId];
            ctl.Text = ((int)SendState.refuse).ToString();
            ctl = pnlFile.Controls["pnlOne-" + sourceId].Controls["lblFileName-" + sourceId];
            ctl.ForeColor = Color.Red;
            ctl = pnlFile.Controls["pnlOne-" + sourceId].Controls["lblProgressDesc-" + sourceId];
            if (isSend)
            {
                ctl.Text = ResourceControl.LoadResString("396", "对方已取消");
                return;
            }
                ctl.Text = ResourceControl.LoadResString("397", "对方拒绝接收");

        }
        #endregion

        #region 终止文件传送
        /// <summary>
        ///  控制文件是否可终止
        /// </summary>
        /// <returns></returns>
        public bool HasFileSending()
        {
            // Scans the subpanels and reports whether any is in the sending state. A willSend
            // transfer whose request has not been answered does not count.
            if (pnlFile.Controls.Count == 0)
                return false;

            Control ctl;
            SendState state;
            foreach (Control ctrBase in pnlFile.Controls)//控制"取消传输"标记
            {
                // Every child of pnlFile is a subpanel named "pnlOne-<id>", so the second piece
                // after splitting is the id.
                string[] aryTxt = ctrBase.Name.Split('-');
                string recId = aryTxt[1];
                ctl = ctrBase.Controls["lblFileSendState-" + recId];
                state = (SendState)Int32.Parse(ctl.Text);
                if (state == SendState.sending)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// 终止文件传送
        /// </summary>
        /// <param name="callBySelf">由当前线程发送true</param>
        public bool TerminateFile(bool callBySelf)
        {
            // With nothing sending, no prompt is shown and true is returned, so closing goes on.
            if(!HasFileSending())
                return true;

            Control ctl;
            SendState state;
            // callBySelf false skips the confirmation. Only the No answer returns false.
            if (callBySelf)
            {
                DialogResult dr=MessageBox.Show("您确定要中断文件传送吗？", "提示信息",
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                if (dr == DialogResult.No)
                    return false;
            }

            foreach (Control ctrBase in pnlFile.Controls)//控制"取消传输"标记
            {
                string[] aryTxt = ctrBase.Name.Split('-');
                string recId = aryTxt[1];
                ctl = ctrBase.Controls["lblFileSendState-" + recId];
                state = (SendState)Int32.Parse(ctl.Text);
                // Only a cut message is sent for each active transfer. The local state labels are
                // not changed here.
                if (state == SendState.sending)
                    TerminateFile(recId);
            }
            return true;

        }

        #endregion

        /// <summary>
        /// 移入
        /// </summary>
        private void picAdd_MouseHover(object sender, EventArgs e)
        {
            // On hover, the image matches the current fold state: the "collapse" arrow when the
            // panel is open, the "expand" arrow when folded.
            PictureBox pic;
            if (m_bHasExtend)
            {
                pic = picleftA;
            }
            else
            {
                pic = picrightA;
            }
            this.pic.Image = pic.Image;
        }
        /// <summary>
        /// 移出
        /// </summary>
        private void picAdd_MouseLeave(object sender, EventArgs e)
        {
            // On mouse leave, the toggle strip goes back to the resting image for the current fold
            // state.
            PictureBox pic;
            if (m_bHasExtend)
            {
                pic = picleftInA;
            }
            else
            {
                pic = picrightInA;
            }
            this.pic.Image = pic.Image;
        }
        /// <summary>
        /// 点击
        /// </summary>
        private void picAdd_Click(object sender, EventArgs e)
        {
            Extend();
        }
        /// <summary>
        /// Toggles the file panel. The name stands for the toggle: when already open it folds the
        /// panel, otherwise it opens it through UnExtend.
        /// </summary>
        private void Extend()
        {
            if (m_bHasExtend)
            {
                Collapse();
                return;
            }

            UnExtend();
        }

        private void UnExtend()
        {
            // Sets the client width back to the width captured at load and marks the panel as
            // open. The toggle strip then shows the "collapse" arrow.
            this.ClientSize = new Size(m_iWidIdTab, ClientSize.Height);
            m_bHasExtend = true;
            Image pic = picleftInA.Image;
            this.pic.Image = pic;
        }

        private void Collapse()
        {
            // Shrinks the client width to the marker strip's 512 so the file panel falls outside
            // the window. The height is not changed.
            this.ClientSize = new Size(m_iWidth, ClientSize.Height);
            m_bHasExtend = false;
            Image pic = picrightInA.Image;
            this.pic.Image = pic;
        }
        /// <summary>
        /// 点击
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            Close();
        }
        /// <summary>
        /// 点击
        /// </summary>
        private void btnSend_Click(object sender, EventArgs e)
        {
            // Sends the whole RTF of the input box to the current contact, echoes it and clears
            // the box.
            SendMsg(rtxSend.Rtf, null);
        }

        /// <summary>
        /// 发送消息
        /// </summary>
        /// <param name="sRtfFormat">带格式的文本</param>
        /// <param name="uerInfo">发送给多个人 群发时,统计对象传</param>
        /// <param name="isMySelf">是否是自己发送</param>
        private void SendMsg(string sRtfFormat,ESUser uerInfo,bool isMySelf=true)
        {
            // Null or empty RTF is ignored, so nothing is sent and the box is not cleared.
            if (string.IsNullOrEmpty(sRtfFormat))
            {
                return;
            }
            // The display name is used when set, otherwise the login name. This name is what gets
            // saved in the log.
            string sName = string.IsNullOrEmpty(Global.g_user.DispName) ? Global.g_user.Name : Global.g_user.DispName;
            int tUid = m_iToUser;
            string tUserDB = m_sToUserDB;
            // When forwarding, the target is the given user, and the log key becomes "login@db" of
            // the current connection's database in place of the window's own contact key.
            if (uerInfo != null)
            {
                tUid = uerInfo.Id;
                tUserDB = uerInfo.Login + "@" + Global.g_connState.db;
            }
            cMsgInfoNew mi = new cMsgInfoNew();
            mi.MsgInfo.ESop = CESEnum_IMesop.S_Form;//表单数据交换
            mi.MsgInfo.Body = sRtfFormat;
            mi.MsgInfo.FromDisp = sName;
            mi.MsgInfo.SourceType = CESEnum_ImQSourceType.S_Text;
            mi.UserInfo.ToJid = (tUid + ":" + Global.g_connState.db).ToLower();
            mi.UserInfo.Uid = Global.g_user.Id.ToString();
            mi.UserInfo.UserName = Global.g_user.Name;
            mi.UserInfo.UserLogin = Global.g_user.Login;
            mi.UserInfo.Db = Global.g_connState.db;
            Global.g_socket.SendMsg(mi.ToXml());
            //显示消息
            DateTime t = DateTime.Now;
            string date = t.ToString("yyyy-MM-dd");
            string time = t.ToLongTimeString();
            string sName0;
            // Forwarded copies to other contacts are sent and logged but not echoed here. Only
            // messages to this window's own contact appear in rtxRec.
            if (isMySelf)
            {
               sName0= Global.g_user.DispName + " " + time;
                rtxRec.AppendText(sName0);
                rtxRec.AppendText(Environment.NewLine);
                rtxRec.Select(rtxRec.TextLength, 0);
                rtxRec.SelectedRtf = sRtfFormat;
                rtxRec.Update();
                rtxRec.ScrollToCaret();
            }
            //缓存消息
            SetChatRecent(tUid);
            
            // The send is logged with the own IM id in the to-user slot and the contact key in the
            // contact slot, the reverse of ShowMsg.
            SaveMsg(sName,Global.g_imUser.ImId, tUserDB,date,time,sRtfFormat);
            // The input box is cleared even after each forwarded copy. mSentTo_Click puts the
            // saved draft back afterwards.
            rtxSend.Text = "";
        }
        /// <summary>
        /// 设置最近联系人
        /// </summary>
        /// <param name="iReceiver">联系人ID</param>
        private void SetChatRecent(int iReceiver)
        {
            // Records the contact as recent in the settings XML for this server and user, then
            // moves it in the main window's recent tree.
            modXmlSetting.SetRecent(Global.g_connState.server, Global.g_imUser.ImId, iReceiver.ToString());
            Global.g_frmMain.Recent2Tree(iReceiver);
        }

        /// <summary>
        /// 保存消息
        /// </summary>
        /// <param name="fromUser">消息发送者</param>
        /// <param name="toUser">消息接收者</param>
        /// <param name="cntUser">联系人Im帐户</param>
        /// <param name="date">日期</param>
        /// <param name="title">时间</param>
        /// <param name="txtContent">消息内容</param>
        private void SaveMsg(string fromUser, string toUser,string cntUser, string date, string title, string txtContent)
        {
            //缓存消息
            if (Global.g_saveMsg2Local)
            {
                // Messages are written to the local log only when local saving is switched on.
                // Otherwise this call does nothing.
                Global.g_msgLog.SaveLog(Global.g_imUser.ImId, fromUser, toUser, cntUser, 
                                                date, title, txtContent);
            }
        }

      /// <summary>
        /// 点击
        /// </summary>
        private void llbSendFile_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            //选择待发送的文件
            OpenFileDialog ofd = new OpenFileDialog();
            // The file panel is opened first, so the new subpanel can be seen as soon as it is
            // added.
            if (ofd.ShowDialog() == DialogResult.OK && !string.IsNullOrEmpty(ofd.FileName))
            {
                if (m_bHasExtend == false)
                {
                    Extend();
                }
                // The sender's subpanel gets a new random id and the willSend state. The request
                // carries that id, and the receiver reuses it for its own subpanel.
                string sRecId = AddSendSubPanel(ofd.FileName, SendState.willSend);
                SendFileMsg(sRecId, ofd.FileName);//发送文件传送请求
                return;
            }
        }
        /// <summary>
        /// 发送文件消息
        /// </summary>
        /// <param name="sRecId"></param>
        /// <param name="sFilePath">文件路径</param>
        private void SendFileMsg(string sRecId, string sFilePath)
        {
            //拼装文件请求需要传递的信息 文件名+文件大小
            string fileInfo = "";
            string sFileName = "";//获取文件名
            // Only the pure file name goes to the contact. The full local path stays in the hidden
            // label.
            sFileName = Pubfunc.GetPureFileName(sFilePath, ref fileInfo);

            cMsgInfoNew mi = new cMsgInfoNew();
            mi.MsgInfo.ESop = CESEnum_IMesop.S_Form; //表单数据交换
            mi.MsgInfo.Body = sFileName;
            mi.MsgInfo.SourceId = sRecId;
            mi.MsgInfo.SourceType = CESEnum_ImQSourceType.S_FileReq;
            mi.UserInfo.ToJid = (m_iToUser + ":" + Global.g_connState.db).ToLower();
            mi.UserInfo.Uid = Global.g_user.Id.ToString();
            mi.UserInfo.UserName = Global.g_user.Name;
            mi.UserInfo.UserLogin = Global.g_user.Login;
            mi.UserInfo.Db = Global.g_connState.db;
            Global.g_socket.SendMsg(mi.ToXml());
        }
        /// <summary>
        /// 发送文件传输消息
        /// </summary>
        /// <param name="sRecId">recId</param>
        /// <param name="bAccept">true接收,false拒绝</param>
        private void SendFileMsg(string sRecId, bool bAccept)
        {
            cMsgInfoNew mi = new cMsgInfoNew();
            mi.MsgInfo.ESop = CESEnum_IMesop.S_Form; //表单数据交换
            mi.MsgInfo.SourceId = sRecId;
            // One message type answers a request: S_FileRec starts the sender's thread and
            // S_FileCancel marks its subpanel as refused.
            mi.MsgInfo.SourceType = bAccept ? CESEnum_ImQSourceType.S_FileRec : CESEnum_ImQSourceType.S_FileCancel;
            mi.UserInfo.ToJid = (m_iToUser + ":" + Global.g_connState.db).ToLower();
            mi.UserInfo.Uid = Global.g_user.Id.ToString();
            mi.UserInfo.UserName = Global.g_user.Name;
            mi.UserInfo.UserLogin = Global.g_user.Login;
            mi.UserInfo.Db = Global.g_connState.db;
            Global.g_socket.SendMsg(mi.ToXml());
        }

         /// <summary>
        /// 给文件模块添加一个兄弟元素
        /// </summary>
        /// <param name="sFilePath">文件的路径</param>
        /// <param name="sendState">文件发送方式,在发送方，文件状态文willSend，接收方是send</param>
        /// <param name="sRecId">标识</param>
        /// <returns>返回文件列表的标志</returns>
        private string AddSendSubPanel(string sFilePath, SendState sendState, string sRecId = "")
        {
            //添加组件 组件绑定 添加文件组件，尾部添加
            //每一个组件包含的组建有进度条，文件名，最后的进度文本都采用动态生成
            string sRandom = sRecId;//加入rec_id
            // A given id is used as it is, which the receiving side does. Without one, a
            // 10-character random id is made, which the sending side does.
            if (string.IsNullOrEmpty(sRandom))
            {
                sRandom = Pubfunc.RandomNumber(10);//rec_id不存在时生成随机标识
            }
            ProgressBar ProgressBar = new ProgressBar();
            ProgressBar.Location = MeetDpi(4, 39);
            // Each child control name ends in "-<id>". Lookups such as Controls["prg-" + id] and
            // the Split('-') calls in the handlers rely on this naming.
            ProgressBar.Name = "prg-" + sRandom;
            ProgressBar.Size = MeetDpiSize(234, 19);
            Label lblTemp = new Label();
            lblTemp.AutoSize = false;//自动调整大小属性=false
            lblTemp.Location = MeetDpi(3, 17);
            lblTemp.Name = "lblFileName-" + sRandom;
            lblTemp.Size = MeetDpiSize(203, 12);
            string sExtend = "";
            // The visible label shows only the file name. The full path is kept in the hidden
            // lblFilePath and read by the sending thread, the receiver and the open link.
            lblTemp.Text = Pubfunc.GetPureFileName(sFilePath, ref sExtend);
            //显示文件路径的标签
            Label lblFilePath = new Label();
            lblFilePath.Name = "lblFilePath-" + sRandom;
            lblFilePath.Text = sFilePath;
            lblFilePath.Visible = false;
            //关闭按钮的picter
            PictureBox picClose = new PictureBox();
            picClose.Location = MeetDpi(212, 7);
            picClose.Name = "picClose-" + sRandom;
            picClose.Size = MeetDpiSize(26, 26);
            picClose.Image = this.picCloseIcon.Image;
            picClose.SizeMode = PictureBoxSizeMode.Zoom;
            // The close icon reads its transfer id from its own name in ClosePanel_Click. The
            // hover handlers switch between the two hidden template images.
            picClose.Click += new EventHandler(ClosePanel_Click);
            picClose.MouseHover += PicClose_MouseHover;
            picClose.MouseLeave += PicClose_MouseLeave;
            //显示进度文本的Lbl进度显示
            Label lblProgressDesc = new Label();
            lblProgressDesc.AutoSize = false;
            lblProgressDesc.Location = MeetDpi(3, 71);
            lblProgressDesc.Name = "lblProgressDesc-" + sRandom;
            lblProgressDesc.Size = MeetDpiSize(234, 12);
            lblProgressDesc.Text = ResourceControl.LoadResString("398", "正在准备传送...");

            PictureBox picTop = new PictureBox();
            picTop.Location = MeetDpi(4, 4);
            picTop.Name = "picTop-" + sRandom;
            picTop.Size = MeetDpiSize(234, 2);
            picTop.Image = this.picftpTopBar.Image;
            picTop.SizeMode = PictureBoxSizeMode.Zoom;
        

            LinkLabel llbOutFile = new LinkLabel();
            llbOutFile.Location = MeetDpi(180, 96);
            llbOutFile.Name = "llbOpen-" + sRandom;
            llbOutFile.Size = MeetDpiSize(40, 12);
            llbOutFile.Text = ResourceControl.LoadResString("399", "打开");
            llbOutFile.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            llbOutFile.Visible = false;
            llbOutFile.LinkClicked += new LinkLabelLinkClickedEventHandler(OutFile_LinkClicked);
            Label lblFileSendState = new Label();
            lblFileSendState.Name = "lblFileSendState-" + sRandom;
            // The state is stored as its integer text, for example willSend as "1". Every check
            // parses it back with Int32.Parse.
            lblFileSendState.Text = ((int)sendState).ToString();
            lblFileSendState.Visible = false;

            // The slot comes from the current child count: with two subpanels already present and
            // a DPI factor of 1.0, the new one is placed at y = 2 × 126 = 252.
            int iCounts = pnlFile.Controls.Count;
            //添加子面板
            Point pt = MeetDpi(4, iCounts * m_picWidth);
            Panel pnlSubPanel = new Panel();
            pnlSubPanel.Controls.Add(ProgressBar);
            pnlSubPanel.Controls.Add(lblTemp);
            pnlSubPanel.Controls.Add(lblFilePath); pnlSubPanel.Controls.Add(picClose);
            pnlSubPanel.Controls.Add(lblProgressDesc);
            pnlSubPanel.Controls.Add(picTop);
            pnlSubPanel.Controls.Add(llbOutFile);
            pnlSubPanel.Controls.Add(lblFileSendState);
            //添加面板信息
            pnlSubPanel.Location = new System.Drawing.Point(pt.X,pt.Y);
            pnlSubPanel.Name = "pnlOne-" + sRandom;
            pnlSubPanel.Size = MeetDpiSize(241, 120);
            // The subpanel is added last, after all its parts are named, so any lookup by
            // "pnlOne-<id>" finds a complete subpanel.
            pnlFile.Controls.Add(pnlSubPanel);
            return sRandom;
        }

  
        private void PicClose_MouseHover(object sender, EventArgs e)
        {
            PictureBox pic = (PictureBox)sender;
            // The hover image and the starting image are the same picCloseIcon image. Mouse leave
            // switches to picCloseIcon0.
            pic.Image = this.picCloseIcon.Image;
        }
        private void PicClose_MouseLeave(object sender, EventArgs e)
        {
            PictureBox pic = (PictureBox)sender;
            pic.Image = this.picCloseIcon0.Image;
        }
        /// <summary>
        /// 关闭按钮
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ClosePanel_Click(object sender, EventArgs e)
        {
            // The close icon is named "picClose-<id>", so the second piece after splitting is the
            // transfer id.
            PictureBox targerCtl = (PictureBox)sender;
            string sIndex = targerCtl.Name;
            string[] aryTxt = sIndex.Split('-');
            string index = aryTxt[1];
            ClosePanel(index);
        }
        /// <summary>
        /// 关闭子面板
        /// </summary>
        /// <param name="sRecId"></param>
        private void ClosePanel(string sRecId)
        {
            // A transfer that is still waiting or sending needs confirmation. Yes sends S_FileCut
            // and then removes the subpanel, and No leaves everything as it is.
            Control ctl = pnlFile.Controls["pnlOne-" + sRecId];
            ctl = ctl.Controls["lblFileSendState-" + sRecId];
            SendState st = (SendState)Int32.Parse(ctl.Text);
            if (st == SendState.willSend || st == SendState.sending)
            {
                ctl =  pnlFile.Controls["pnlOne-" + sRecId];
                ctl = ctl.Controls["lblFileName-" + sRecId];
                DialogResult dr = MessageBox.Show(ResourceControl.GetErrMsg(ResourceControl.LoadResString("400","您确定中断文件 @ 的传输？"),ctl.Text), ResourceControl.LoadResString("14", "提示"), MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                if (dr != DialogResult.Yes) return;
                TerminateFile(sRecId);
            }
            // Walks from the last subpanel back toward the target, moving each later one up by one
            // DPI-scaled slot. This keeps the spacing gapless, since subpanels are added in order
            // and the later ones sit lower. The target is then removed and the loop stops.
            for (int i = pnlFile.Controls.Count - 1; i >= 0; i--)
            {
                ctl = pnlFile.Controls[i];
                if (ctl.Name == "pnlOne-" + sRecId)
                {
                    pnlFile.Controls.RemoveByKey("pnlOne-" + sRecId);
                    return;
                }
                ctl.Location = new Point(ctl.Location.X, (ctl.Location.Y - Convert.ToInt32(m_picWidth * ResourceControl.m_fDpi)));
            }
        }
        /// <summary>
        /// 取消传送
        /// </summary>
        /// <param name="sRecId"></param>
        private void TerminateFile(string sRecId)
        {
            // Sends only the S_FileCut message for this id to the contact. The local subpanel's
            // state is not changed here.
            cMsgInfoNew mi = new cMsgInfoNew();
            mi.MsgInfo.ESop = CESEnum_IMesop.S_Form; //表单数据交换
            mi.MsgInfo.SourceId = sRecId;
            mi.MsgInfo.SourceType = CESEnum_ImQSourceType.S_FileCut;
            mi.UserInfo.ToJid = (m_iToUser + ":" + Global.g_connState.db).ToLower();
            mi.UserInfo.Uid = Global.g_user.Id.ToString();
            mi.UserInfo.UserName = Global.g_user.Name;
            mi.UserInfo.UserLogin = Global.g_user.Login;
            mi.UserInfo.Db = Global.g_connState.db;
            Global.g_socket.SendMsg(mi.ToXml());
        }

        /// <summary>
        /// 打开文件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OutFile_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            LinkLabel llb = (LinkLabel)sender;
            string[] aryTxt = llb.Name.Split('-');
            string name = aryTxt[1];
            Control ctl = pnlFile.Controls["pnlOne-" + name];
            ctl = ctl.Controls["lblFilePath-" + name];
            //打开文件
            try
            {
                // Opens the saved or sent file with the shell's default handler. Any failure is
                // ignored and nothing is reported.
                System.Diagnostics.Process.Start(ctl.Text);
            }
            catch (Exception)
            {}
        }
       
        /// <summary>
        /// 修改进度条的进度
        /// </summary>
        ///<param name="sRecId"></param>
        ///<param name="size">传送的文件大小</param>
        ///<param name= "total">文件大小</param>
        private void AddPgsAmount(string sRecId, long size, long total)
        {
            try
            {
                //由于在另外的线程中使用控件，委托设置属性
                if (this.InvokeRequired)
                {
                    // When called from the sending thread, the call is marshalled to the UI thread
                    // synchronously with Invoke and runs this same method there.
                    TtChangeValu d = new TtChangeValu(AddPgsAmount);
                    this.Invoke(d, new object[] { sRecId,  size,  total });
                }
                else
                {
                    Control ctrBase = pnlFile.Controls["pnlOne-" + sRecId];
                    if (ctrBase == null) return;
                    ProgressBar prg = (ProgressBar)ctrBase.Controls["prg-" + sRecId];
                    // Percent is floored and capped at 100. For example, 512 of 2048 bytes gives
                    // 25.0, so the bar shows 25. Any exception in this method is swallowed.
                    double iValue = size* 1.0 / total * 100;
                    int iValue1 = (int)Math.Floor(Convert.ToDouble(iValue.ToString()));
                    prg.Value = iValue1 > 100 ? 100 : iValue1;
                    // A full bar is hidden, leaving only the text line, for example "1MB/1MB".
                    if (prg.Value == 100)
                    {
                        prg.Hide();
                    }
                    ctrBase = pnlFile.Controls["pnlOne-" + sRecId].Controls["lblProgressDesc-" + sRecId];
                    ctrBase.Text =ResourceControl.LoadResString("401","接收文件")+" " + GetPrtUnit(size) + "/" + GetPrtUnit(total);
                }
            }
            catch (Exception)
            {
            }
        }
     /// <summary>
      /// 获取文件真实大小和单位
      /// </summary>
      /// <param name="size"> 文件真实大小</param>
      /// <returns> 文件大小值+大小单位 </returns>
        private string GetPrtUnit(long size)
        {
            const int unitPow = 1024;
            string[] units = new string[] { "B", "KB", "MB", "GB", "TB" };
            int index = 0;
            double result = size;
            // Divides by 1024 while at least one whole unit is left. For 1536: result = 1.5 and
            // index = 1, giving "1.5KB". For 1048576 the loop runs twice, giving "1MB". Exactly
            // 1024 is not greater than 1024, so it prints "1024B".
            if (size > unitPow)
            {
                while (size / unitPow > 0)
                {
                    result = size / (double)unitPow;
                    size /= unitPow;
                    index++;
                }
            }
            // The "0.##" format keeps at most two decimals and drops trailing zeros.
            return String.Format("{0:0.##}{1}", result, units[index]);
        }

        /// <summary>
        /// 修改进度文字描述
        /// </summary>
        private void TtChangeTxt(string sRecId, string txt)
        {
            //由于在另外的线程中使用控件，委托设置属性
            if (this.InvokeRequired)
            {
                // Invoke blocks the background thread until the label is updated on the UI thread.
                TtChangeText d = new TtChangeText(TtChangeTxt);
                this.Invoke(d, new object[] { sRecId, txt });
                return;
            }
            Control ctrBase = pnlFile.Controls["pnlOne-" + sRecId];
            if (ctrBase == null) return;
            ctrBase = pnlFile.Controls["pnlOne-" + sRecId].Controls["lblProgressDesc-" + sRecId];
            ctrBase.Text = txt;
        }
       /// <summary>
        /// 修改进度状态
        /// </summary>
        /// <param name="sRecId"></param>
        /// <param name="state"></param>
         private void ChangePgsState(string sRecId, SendState state)
         {
             //由于在另外的线程中使用控件，委托设置属性
             if (this.InvokeRequired)
             {
                 // Writes the new state's integer text into the hidden state label on the UI
                 // thread. The send loop and the receiver read that label.
                 TtChangeState d = new TtChangeState(ChangePgsState);
                 this.Invoke(d, new object[] { sRecId, state });
                 return;
             }
             Control ctrBase = this.pnlFile.Controls["pnlOne-" + sRecId];
             if (ctrBase == null) return;
             Control ctl = ctrBase.Controls["lblFileSendState-" + sRecId];
             ctl.Text = ((int)state).ToString();
         }
        /// <summary>
        /// 操作完成
        /// </summary>
        /// <param name="sRecId"></param>
        private void AddPrt(string sRecId)
        {
            //由于在另外的线程中使用控件，委托设置属性
            if (this.InvokeRequired)
            {
                // Shows the "open" link on the UI thread once a transfer completes. Nothing
                // happens if the subpanel was closed.
                TtAddPrt d = new TtAddPrt(AddPrt);
                this.Invoke(d, new object[] { sRecId });
                return;
            }
            Control ctrBase = pnlFile.Controls["pnlOne-" + sRecId];
            if (ctrBase == null) return;
            Control idLbl = ctrBase.Controls["llbOpen-" + sRecId];
            idLbl.Visible = true;
        }


        /// <summary>
        /// 按Dpi获取尺寸
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        private Size MeetDpiSize(int x, int y)
        {
            // Scales design pixels by the global DPI factor and rounds to the nearest integer,
            // with halves going to the even one: at 1.25, 234 becomes 292.5, which rounds to 292.
            Size size = new Size(Convert.ToInt32(x * ResourceControl.m_fDpi), Convert.ToInt32(y * ResourceControl.m_fDpi));
            return size;

        }
        /// <summary>
        /// 按Dpi获取点坐标
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        private Point MeetDpi(int x, int y)
        {
            // Scales a design coordinate the same way as MeetDpiSize.
            Point point = new Point(Convert.ToInt32(x * ResourceControl.m_fDpi), Convert.ToInt32(y * ResourceControl.m_fDpi));
            return point;
        }

       

        /// <summary>
        /// 截取屏幕
        /// </summary>
        private void llbScreen_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
                ScreenCut();
        }
            private void ScreenCut()
        {
           
            // The window is hidden and the code waits 200 ms before capture, so the chat window is
            // not in the screenshot.
            this.Hide();//隐藏本窗口
            System.Threading.Thread.Sleep(200);//加短暂延迟
            //屏幕截图,截取屏幕
            Image img;
            Graphics graph;
            IntPtr hdc;
            // Only the first screen in Screen.AllScreens is captured, at its full bounds and at a
            // 1:1 scale.
            Rectangle bounds = Screen.AllScreens[0].Bounds;
            img = new Bitmap(bounds.Width, Screen.AllScreens[0].Bounds.Height);
            graph = Graphics.FromImage(img);
            //将屏幕上的目标区域以1:1的比例绘制到当前graph上下文中，目的是将目标区域图像复制到其作为当前处理图像的组件去
            graph.CopyFromScreen(new Point(0,0), 
                                                new Point(0, 0), 
                    Screen.AllScreens[0].Bounds.Size);//获取屏幕信息
            hdc = graph.GetHdc();
            graph.ReleaseHdc(hdc);
            //执行截屏逻辑
            frmPub_ScreenBody formSnapBody = new frmPub_ScreenBody();
            // The captured image goes to the snipping form. On OK the current clipboard content is
            // pasted into the input box, and in every case the window is shown again.
            if (formSnapBody.ShowAndReturn(img) == DialogResult.OK)
            {
                //如果窗体的对话框结果为ok则执行粘贴
                rtxSend.Paste();
            }
            Show();//显示本窗口
        }
        private void LlbMsgLog_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // Opens the message history for this window's contact.
            CesControl.MsgLog(m_iToUser);
        }




        #region 消息发送

        /// <summary>
        /// 按下
        /// </summary>
        private void rtxSend_KeyDown(object sender, KeyEventArgs e)
        {
            // With Global.g_enter true, plain Enter sends and Ctrl+Enter is left to the box. With
            // it false, only Ctrl+Enter sends. Handled stops the sending key from reaching the
            // box.
            if (e.KeyCode == Keys.Return && e.Control == false && Global.g_enter == true)
            {
                e.Handled = true;
                SendMsg(rtxSend.Rtf,null);
            }
            else if (e.KeyCode == Keys.Return && e.Control == true && Global.g_enter == false)
            {
                e.Handled = true;
                SendMsg(rtxSend.Rtf,null);
            }
        }
        /// <summary>
        /// 按下
        /// </summary>
        private void frmPub_Message_KeyDown(object sender, KeyEventArgs e)
        {
            // KeyPreview is on, so Ctrl+Alt+A starts a screenshot from any control in this window.
            if (e.KeyCode == Keys.A && e.Control == true && e.Alt == true)
            {
                ScreenCut();
            }
        }
        #endregion

        /// <summary>
        /// 消息发送选择功能
        /// </summary>
        private void mSentTo_Click(object sender, EventArgs e)
        {
            // Forwards the selected received text to the contacts picked in the dialog. An empty
            // pick does nothing.
            ESUsers contacts = Global.g_frmMain.ContactUsers;
            ESUsers selUsers=new ESUsers();
            frmPub_SelContacts frmSelUsers = new frmPub_SelContacts();
            if (frmSelUsers.ShowAndReturn(contacts, ref selUsers) == DialogResult.OK)
            {
                //进行群发
                if (selUsers.Count == 0) return;
                // The current draft is saved first, because the selection is loaded into the input
                // box as RTF and SendMsg clears the box after each copy.
                string strTemp = rtxSend.Rtf;
                rtxSend.Text = "";
                rtxSend.Rtf = rtxRec.SelectedRtf;
                string strForward = rtxSend.Rtf;
                foreach (ESUser user in selUsers)
                {
                    // The echo flag is true only for this window's own contact, so only that copy
                    // appears in the conversation.
                    SendMsg(strForward, user, user.Id == m_iToUser);
                }
                // The saved draft is put back only if it was not empty. The caret is then moved
                // and the box scrolled.
                if (!string.IsNullOrEmpty(strTemp))
                {
                    rtxSend.Text = "";
                    rtxSend.Rtf = strTemp;
                    rtxSend.Select(rtxRec.TextLength, 0);
                    rtxSend.Update();
                    rtxSend.ScrollToCaret();
                }
            }
        }
       /// <summary>
       /// 当无选中文字，自动关闭菜单
       /// </summary>
        private void ContextMenu_Opening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            
            // Opening the context menu with nothing selected in the conversation is cancelled, so
            // Forward never runs on an empty selection.
            if (rtxRec.SelectedText.Length == 0)
            {
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Full form width captured at load. UnExtend restores it as the client width.
        /// </summary>
        private int m_iWidIdTab;

        /// <summary>
        /// Delegates whose signatures match the progress methods, so those methods can Invoke
        /// themselves on the UI thread.
        /// </summary>
        private delegate void TtChangeText(string recId, string txt);

        /// <summary>
        /// 文件传输状态
        /// </summary>
        private enum SendState : int
        {
            /// <summary>
            /// Stored as integer text in each subpanel's hidden state label. willSend is the sender
            /// waiting for a reply, sending is data moving, refuse covers both a refusal and a
            /// cancel, and succ is complete.
            /// </summary>
            willSend = 1,
            sending = 2,
            refuse = 3,
            succ = 4,
        }

        private delegate void TtChangeValu(string recId, long size, long top);

        private delegate void TtAddPrt(string recId);

        private delegate void TtChangeState(string recId, SendState state);
    }
}
