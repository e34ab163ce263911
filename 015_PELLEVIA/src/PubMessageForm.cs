/*
 * Runs the chat window with one contact. It sends and shows rich-text messages, and moves files
 * between the two users over the same XML message channel that text uses: every outgoing message
 * is built as a cMsgInfoNew and passed to AppContext.yb.xm. A file transfer follows a fixed order:
 * the sender offers the file (willSendFile), the receiver answers agreeRevFile or refuseRevFile,
 * the sender streams base64 chunks tagged isSendFile, and either side may send cancelSendFile.
 * Each transfer owns one panel in pnlFile whose child controls are named "<prefix>-<recId>", and a
 * hidden label in that panel holds the FileSendState as an integer string, so the panel is both
 * the view and the only record of the transfer. The sending loop runs on a background thread and
 * hands progress, state and finish updates back to the UI thread through Invoke.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Windows.Forms;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Runtime.InteropServices;



public class PubMessageForm : BaseForm
{
    /// <summary>
    /// States are stored as the integer text of a hidden label and read back with int.Parse and a
    /// cast, so the numbers must stay as they are: willSend is 1, sending 2, refuse 3 and succ 4. A
    /// sender's item starts at willSend and a receiver's item starts at sending.
    /// </summary>
    enum FileSendState
    {
        willSend = 1,
        sending,
        refuse,
        succ
    }

    /// <summary>
    /// toUserId is the address of every outgoing chat and file message, and startMinimized is read
    /// by the Load handler.
    /// </summary>
    public PubMessageForm(int toUserId, string toUserJid, bool startMinimized = false)
    {
        this.toUserId = toUserId;
        this.toUserJid = toUserJid;
        this.startMinimized = startMinimized;
        this.InitializeComponent();
    }

    private void PubMessageForm_Load(object sender, System.EventArgs e)
    {
        // pnlWidth is a hidden 512-pixel strip whose width gives the collapsed width, and the full
        // designer width is kept as the expanded width; both must be read before CollapseFilePanel
        // shrinks the form.
        this.collapsedWidth = this.pnlWidth.Width;
        this.expandedWidth = this.Width;
        AppContext.yj(this.toUserId, this);
        this.CollapseFilePanel();
        // Each link is shown only when its matching flag on AppContext.yf is set.
        this.llbSendFile.Visible = AppContext.yf.ImFileSend;
        this.llbScreen.Visible = AppContext.yf.ImScreenShot;
        // When only the file link is shown it moves right by the screenshot link's width into the
        // freed slot; with the designer values its X goes from 294 to 359.
        if (this.llbSendFile.Visible && !this.llbScreen.Visible)
        {
            System.Drawing.Point location = this.llbSendFile.Location;
            location.X += this.llbScreen.Width;
            this.llbSendFile.Location = location;
        }
        // The window is still created and loaded; it is only shown minimized.
        if (this.startMinimized)
        {
            this.WindowState = System.Windows.Forms.FormWindowState.Minimized;
        }
    }

    private void PubMessageForm_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
    {
        // The user is asked only when some item is in the sending state; a No answer cancels the
        // close, so AppContext.yi is reached only when the window really closes.
        if (!this.ConfirmCancelTransfers(true))
        {
            e.Cancel = true;
            return;
        }
        AppContext.yi(this.toUserId);
    }

    /// <summary>
    /// Win32 FlashWindow; passing true flips the window caption once, which the receive paths use
    /// to catch the user's eye.
    /// </summary>
    [DllImport("User32.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
    static extern void FlashWindow(System.IntPtr p0, bool p1);

    public void ReceiveTextMessage(cMsgInfoNew msg)
    {
        PubMessageForm.FlashWindow(this.Handle, true);
        // Date and time are taken once so the history header and the log entry carry the same
        // moment.
        System.DateTime now = System.DateTime.Now;
        string date = now.ToString("yyyy-MM-dd");
        string time = now.ToLongTimeString();
        string header = msg.MsgInfo.FromDisp + " " + time;
        this.rtxRec.AppendText(header);
        this.rtxRec.AppendText(System.Environment.NewLine);
        // Selecting an empty range at the end and assigning SelectedRtf inserts the sender's RTF
        // body after the header with its formatting kept, then the view scrolls to it.
        this.rtxRec.Select(this.rtxRec.TextLength, 0);
        this.rtxRec.SelectedRtf = msg.MsgInfo.Body;
        this.rtxRec.Update();
        this.rtxRec.ScrollToCaret();
        // Uid is parsed as an int, so a non-numeric id throws here after the message has already
        // been shown.
        this.UpdateRecentContact(int.Parse(msg.UserInfo.Uid));
        // The sender's address is built as login@db and our own ImId is logged as the recipient,
        // the reverse of the order SendMessage logs.
        string fromJid = msg.UserInfo.UserLogin + "@" + msg.UserInfo.Db;
        this.SaveMessageLog(msg.MsgInfo.FromDisp, fromJid, AppContext.xv.ImId, date, time, msg.MsgInfo.Body);
    }

    public void HandleFileMessage(cMsgInfoNew msg)
    {
        // Dispatches on SourceType: an offer from the peer, the peer's answer to our offer, a file
        // chunk, or a cancel; any other type is ignored.
        if (msg.MsgInfo.SourceType == CESEnum_ImQSourceType.willSendFile)
        {
            this.WindowState = System.Windows.Forms.FormWindowState.Normal;
            PubMessageForm.FlashWindow(this.Handle, true);
            // 执行用户操作
            System.Windows.Forms.DialogResult dr =
            System.Windows.Forms.MessageBox.Show(
                    LocalizationHelper.zx("394", "是否接收文件？"),
                    LocalizationHelper.zx("14", "提示"),
                    System.Windows.Forms.MessageBoxButtons.YesNo,
                    System.Windows.Forms.MessageBoxIcon.Question
                    );
            // Declining sends a refusal carrying the sender's recId, which the sender's
            // SetRefuseState uses to mark its item red.
            if (dr != System.Windows.Forms.DialogResult.Yes)
            {
                this.ReplyFileRequest(msg.MsgInfo.SourceId, false);
                return;
            }
            System.Windows.Forms.SaveFileDialog saveFileDialog = new System.Windows.Forms.SaveFileDialog();
            // The offer body holds only the file name, which becomes the default save name; its
            // extension, if any, sets the filter, e.g. "a.txt" gives "*.txt|*.txt".
            saveFileDialog.FileName = msg.MsgInfo.Body;
            // 获取扩展名
            string fileExt = Pubfunc.GetFileExtend(msg.MsgInfo.Body, false, "");
            if (!string.IsNullOrEmpty(fileExt))
            {
                saveFileDialog.Filter = "*." + fileExt + "|*." + fileExt;
            }
            if (saveFileDialog.ShowDialog() == DialogResult.OK)
            {
                if (saveFileDialog.FileName == null)
                {
                    return;
                }
            }
            else
            {
                // Cancelling the save dialog also answers with a refusal.
                this.ReplyFileRequest(msg.MsgInfo.SourceId, false);
                return;
            }
            // The item is created with the sender's recId and in the sending state before
            // agreeing, because the chunks the sender starts after our agreement are matched to
            // this panel by that id and are dropped unless its state is sending.
            this.AddFileItem(saveFileDialog.FileName, FileSendState.sending, msg.MsgInfo.SourceId);
            this.ReplyFileRequest(msg.MsgInfo.SourceId, true);
            if (!this.filePanelExpanded)
            {
                this.ToggleFilePanel();
            }
            this.UpdateRecentContact(this.toUserId);
        }
        else if (msg.MsgInfo.SourceType == CESEnum_ImQSourceType.agreeRevFile)
        {
            // Here we are the sender: the peer accepted our offer, so the chunk thread is started.
            this.AcceptRecFile(msg.MsgInfo.SourceId);
            this.UpdateRecentContact(this.toUserId);
        }
        else if (msg.MsgInfo.SourceType == CESEnum_ImQSourceType.refuseRevFile)
        {
            this.SetRefuseState(msg.MsgInfo.SourceId, false);
        }
        else if (msg.MsgInfo.SourceType == CESEnum_ImQSourceType.isSendFile)
        {
            // The calling thread pauses 200 ms before each chunk is written.
            Thread.Sleep(200);
            this.RecFile(msg);
        }
        else if (msg.MsgInfo.SourceType == CESEnum_ImQSourceType.cancelSendFile)
        {
            // A cancel from the peer marks the item with the cancelled text; a running
            // SendFileThread then sees the changed state before its next chunk and stops.
            this.CancelRecFile(msg);
        }
    }

    /// <summary>
    /// 对方同意接收后，开启线程来发送文件
    /// </summary>
    private void AcceptRecFile(string recId)
    {
        // 每个别一个线程来处理
        Control panel = this.pnlFile.Controls["pnlOne-" + recId];
        if (panel == null)
        {
            return;
        }
        Control ctle = panel.Controls["lblFileSendState-" + recId];
        // Only a willSend item may start sending; switching it to sending first means a repeated
        // agree message for the same id starts no second thread.
        FileSendState oldState = (FileSendState)int.Parse(ctle.Text);
        if (oldState != FileSendState.willSend)
        {
            return;
        }
        ctle.Text = ((int)FileSendState.sending).ToString();
        try
        {
            ctle = panel.Controls["lblFilePath-" + recId];
            string path = ctle.Text;
            if (!System.IO.File.Exists(path))
            {
                Dialogs.xq(this, -1, LocalizationHelper.zx("395", "文件不存在"), "");
                return;
            }
            // The hidden path label itself is the thread argument: the thread reads the path from
            // its text and the recId from its name. IsBackground lets the process end while a
            // transfer is still running.
            System.Threading.ParameterizedThreadStart rp = new System.Threading.ParameterizedThreadStart(this.SendFileThread);
            System.Threading.Thread thread = new System.Threading.Thread(rp);
            thread.IsBackground = true;
            thread.Start(ctle);
        }
        catch (System.Exception ex)
        {
            Dialogs.xq(this, -1, "error in AcceptRecFile():" + ex.Message, "");
        }
    }

    private void SendFileThread(object state)
    {
        System.Windows.Forms.Label pathLabel = (System.Windows.Forms.Label)state;
        string path = pathLabel.Text;
        // The id is the part after the first '-': "lblFilePath-1234567890" gives "1234567890", so
        // ids must hold no '-'.
        string recId = pathLabel.Name.Split('-')[1];
        FileStream fs;
        try
        {
            // If the file cannot be opened the exception text is shown in the item's description
            // and nothing is sent.
            fs = new FileStream(path, FileMode.Open, FileAccess.Read);
        }
        catch (System.Exception ex)
        {
            this.SetProgressDesc(recId, ex.Message);
            return;
        }
        try
        {
            // Chunks hold at most 1048576 raw bytes: a 2621440-byte file goes as 1048576, 1048576
            // and 524288 bytes, then Read returns 0 and the loop ends.
            long fileLen = fs.Length;
            // 每回传1M
            byte[] buffer = new byte[1048576];
            // 已传输
            long readLen = 0;
            while (true)
            {
                Control ctle;
                // 若面板不存在，则表示用户取消
                ctle = this.pnlFile.Controls["pnlOne-" + recId];
                // A missing panel means the user closed the item, so the transfer stops without a
                // message.
                if (ctle == null)
                {
                    if (this.receivedBytes.ContainsKey(recId))
                    {
                        this.receivedBytes.Remove(recId);
                    }
                    return;
                }
                ctle = ctle.Controls["lblFileSendState-" + recId];
                FileSendState oldState = (FileSendState)int.Parse(ctle.Text);
                // Any state other than sending means SetRefuseState has run for a cancel from the
                // peer, so the loop stops with the cancelled note.
                if (oldState != FileSendState.sending)
                {
                    // 此时一定是取消文件
                    this.SetProgressDesc(recId, LocalizationHelper.zx("396", "对方已取消"));
                    if (this.receivedBytes.ContainsKey(recId))
                    {
                        this.receivedBytes.Remove(recId);
                    }
                    return;
                }
                int length = fs.Read(buffer, 0, buffer.Length);
                if (length == 0)
                {
                    break;
                }
                readLen += length;
                cMsgInfoNew mi = new cMsgInfoNew();
                mi.MsgInfo.ESop = CESEnum_IMesop.CESE_IM_COOR_MSG;
                // The body is the base64 chunk, and SourceId carries the total size ahead of the
                // id, e.g. "2621440|1234567890", so the receiver knows when the file is complete
                // without a separate end message.
                mi.MsgInfo.Body = System.Convert.ToBase64String(buffer, 0, length);
                // 文件大小
                mi.MsgInfo.SourceId = fileLen.ToString() + "|" + recId;
                mi.MsgInfo.SourceType = CESEnum_ImQSourceType.isSendFile;
                // Addresses take the form "<id>:<db>" in lower case, the same form every outgoing
                // message in this class uses.
                mi.UserInfo.ToJid = (this.toUserId + ":" + AppContext.xu.db).ToLower();
                mi.UserInfo.Uid = AppContext.xw.Id.ToString();
                mi.UserInfo.UserName = AppContext.xw.Name;
                mi.UserInfo.UserLogin = AppContext.xw.Login;
                mi.UserInfo.Db = AppContext.xu.db;
                // Progress counts bytes read and sent so far, not bytes the peer has confirmed.
                AppContext.yb.xm(mi.ToXml());
                // 更新进度
                this.SetRecSendProgress(recId, readLen, fileLen);
            }
            // Both calls marshal to the UI thread; the item becomes succ and shows its Open link.
            this.SetRecFileState(recId, FileSendState.succ);
            // 传送完毕
            this.ProTransFinish(recId);
        }
        finally
        {
            // The file is closed on every exit, including stops on close or cancel.
            if (fs != null)
            {
                fs.Dispose();
            }
        }
    }

    /// <summary>
    /// 拒绝接收文件
    /// </summary>
    private void SetRefuseState(string recId, bool cancelled)
    {
        // Runs for a refusal (cancelled false) or a cancel (cancelled true) from the peer; a
        // missing panel means the item was already closed and the message is ignored.
        Control ctle = pnlFile.Controls["pnlOne-" + recId];
        if (ctle == null)
        {
            return;
        }

        ctle = pnlFile.Controls["pnlOne-" + recId].Controls["lblFileSendState-" + recId];
        // Setting refuse is what stops a running SendFileThread and makes RecFile drop later
        // chunks for this id.
        ctle.Text = ((int)FileSendState.refuse).ToString();

        ctle = pnlFile.Controls["pnlOne-" + recId].Controls["lblFileName-" + recId];
        ctle.ForeColor = System.Drawing.Color.Red;

        ctle = pnlFile.Controls["pnlOne-" + recId].Controls["lblProgressDesc-" + recId];
        if (cancelled)
        {
            ctle.Text = LocalizationHelper.zx("396", "对方已取消");

        }
        else
        {
            ctle.Text = LocalizationHelper.zx("397", "对方拒绝接收");
        }
    }

    /// <summary>
    /// 接收文件
    /// </summary>
    private void RecFile(object state)
    {
        cMsgInfoNew mi = (cMsgInfoNew)state;
        string msgId = mi.MsgInfo.SourceId;
        // "2621440|1234567890" gives fileLen 2621440 and recId "1234567890".
        string[] items = msgId.Split('|');
        Int64 fileLen = Int64.Parse(items[0]);
        string recId = items[1];
        // A chunk for a closed item is dropped and its byte count forgotten.
        Control ctle = pnlFile.Controls["pnlOne-" + recId];
        if (ctle == null)
        {
            if (this.receivedBytes.ContainsKey(recId))
            {
                this.receivedBytes.Remove(recId);
            }
            return;
        }
        ctle = ctle.Controls["lblFileSendState-" + recId];
        FileSendState oldState = (FileSendState)int.Parse(ctle.Text);
        if (oldState != FileSendState.sending)
        {
            // 此时一定是取消文件
            this.SetProgressDesc(recId, LocalizationHelper.zx("396", "对方已取消"));
            if (this.receivedBytes.ContainsKey(recId))
            {
                this.receivedBytes.Remove(recId);
            }
            return;
        }
        ctle = pnlFile.Controls["pnlOne-" + recId].Controls["lblFilePath-" + recId];
        string savePath = ctle.Text;
        long fileSure;
        // A recId absent from receivedBytes marks the first chunk: counting starts at 0 and any
        // file already at the save path is deleted, so the appends that follow build the file from
        // scratch; later chunks resume from the stored count.
        if (this.receivedBytes.ContainsKey(recId))
        {
            fileSure = this.receivedBytes[recId];
        }
        else
        {
            fileSure = 0;
            this.receivedBytes.Add(recId, fileSure);
            if (System.IO.File.Exists(savePath))
            {
                System.IO.File.Delete(savePath);
            }
        }
        //写入本地文件
        byte[] buffer = System.Convert.FromBase64String(mi.MsgInfo.Body);
        FileStream fsw = null;

        // Opening for append is tried up to 50 times with 200 ms pauses between tries, about 9.8 s
        // in all, before the last error is shown and the chunk is dropped.
        try
        {
            // 防止文件未被及时关闭，此处循环50次，来try catch写出本地文件
            for (int i = 1; i <= 50; i++)
            {
                try
                {
                    fsw = new FileStream(savePath, FileMode.Append, FileAccess.Write);
                    break;
                }
                catch (Exception ex)
                {
                    if (i == 50)
                    {
                        throw ex;
                    }
                    else
                    {
                        System.Threading.Thread.Sleep(200);
                    }
                }
            }
        }
        catch (Exception ex)
        {

            Dialogs.xq(this, -1, "error in RecFile():" + ex.Message, "");
            return;
        }

        using (fsw)
        {
            // 写入
            fsw.Write(buffer, 0, buffer.Length);

            // Completion is judged by bytes written: with fileLen 2621440 the third chunk takes
            // the count from 2097152 to 2621440, the entry is removed, the item becomes succ and
            // its Open link appears; the progress update after it then hides the bar.
            fileSure += buffer.Length;
            if (fileSure >= fileLen)
            {
                this.receivedBytes.Remove(recId);
                // 传送完毕
                this.SetRecFileState(recId, FileSendState.succ);
                this.ProTransFinish(recId);
            }
            else
            {
                this.receivedBytes[recId] = fileSure;
            }
            // 更新进度条
            this.SetRecSendProgress(recId, fileSure, fileLen);
        }
    }

    private void CancelRecFile(cMsgInfoNew msg)
    {
        CancelRecFile(msg.MsgInfo.SourceId);
    }

    /// <summary>
    /// 取消接收文件
    /// </summary>
    private void CancelRecFile(string recId)
    {
        // Closed items ignore the cancel.
        Control ctle = pnlFile.Controls["pnlOne-" + recId];
        if (ctle == null)
        {
            return;
        }
        this.SetRefuseState(recId, true);
    }
    #region 判断当前页窗口是否存在文件正在发送
    /// <summary>
    /// Only items in the sending state count; offers still waiting for an answer do not hold up
    /// closing.
    /// </summary>
    public bool HasActiveFileSend()
    {
        if (this.pnlFile.Controls.Count == 0)
        {
            return false;
        }
        foreach (Control panel in this.pnlFile.Controls)
        {
            // Row panels are named "pnlOne-<id>", so index 1 of the split is the id.
            string recId = panel.Name.Split('-')[1];
            Control ctle = panel.Controls["lblFileSendState-" + recId];
            FileSendState oldState = (FileSendState)int.Parse(ctle.Text);
            if (oldState == FileSendState.sending)
            {
                return true;
            }
        }
        return false;
    }
    /// <summary>
    /// Returns true when closing may go on. With askUser false no question is asked. Each item in
    /// the sending state gets a cancel message to the peer; its local state is left as it is.
    /// </summary>
    public bool ConfirmCancelTransfers(bool askUser)
    {
        if (!this.HasActiveFileSend())
        {
            return true;
        }
        if (askUser)
        {
            System.Windows.Forms.DialogResult dr = System.Windows.Forms.MessageBox.Show("您确定要中断文件传送吗？", "提示信息", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question);
            if (dr == System.Windows.Forms.DialogResult.No)
            {
                return false;
            }
        }
        // Reached only when the user agreed or was not asked.
        foreach (Control panel in this.pnlFile.Controls)
        {
            string recId = panel.Name.Split('-')[1];
            Control ctle = panel.Controls["lblFileSendState-" + recId];
            FileSendState oldState = (FileSendState)int.Parse(ctle.Text);
            if (oldState == FileSendState.sending)
            {
                this.ProCancelTrans(recId);
            }
        }
        return true;
    }
    #endregion
    /// <summary>
    /// Hover and leave pick the highlighted or idle arrow for the current panel state; the images
    /// are copied from hidden picture boxes stacked under pic.
    /// </summary>
    private void pic_MouseHover(object sender, System.EventArgs e)
    {
        System.Drawing.Image image = null;
        if (this.filePanelExpanded)
        {
            image = this.picleftA.Image;
        }
        else
        {
            image = this.picrightA.Image;
        }
        this.pic.Image = image;
    }

    private void pic_MouseLeave(object sender, System.EventArgs e)
    {
        System.Drawing.Image image = null;
        if (this.filePanelExpanded)
        {
            image = this.picleftInA.Image;
        }
        else
        {
            image = this.picrightInA.Image;
        }
        this.pic.Image = image;
    }

    private void pic_Click(object sender, System.EventArgs e)
    {
        this.ToggleFilePanel();
    }

    private void ToggleFilePanel()
    {
        if (this.filePanelExpanded)
        {
            this.CollapseFilePanel();
            return;
        }
        this.ExpandFilePanel();
    }

    /// <summary>
    /// Widens the client area to the expanded width and shows the idle image for the open state.
    /// </summary>
    private void ExpandFilePanel()
    {
        this.ClientSize = new System.Drawing.Size(this.expandedWidth, this.ClientSize.Height);
        this.filePanelExpanded = true;
        System.Drawing.Image image = this.picleftInA.Image;
        this.pic.Image = image;
    }

    /// <summary>
    /// Narrows the client area to the collapsed width, hiding pnlFile, which lies beyond it.
    /// </summary>
    private void CollapseFilePanel()
    {
        this.ClientSize = new System.Drawing.Size(this.collapsedWidth, this.ClientSize.Height);
        this.filePanelExpanded = false;
        System.Drawing.Image image = this.picrightInA.Image;
        this.pic.Image = image;
    }

    private void btnClose_Click(object sender, System.EventArgs e)
    {
        this.Close();
    }

    private void btnSend_Click(object sender, System.EventArgs e)
    {
        this.SendMessage(this.rtxSend.Rtf, null);
    }

    /// <summary>
    /// With toUser null the message goes to this window's partner; otherwise, as when forwarding,
    /// to the given user with address login@db. An empty rtf sends nothing, and showInHistory
    /// decides whether the message is echoed in rtxRec.
    /// </summary>
    private void SendMessage(string rtf, ESUser toUser, bool showInHistory = true)
    {
        if (string.IsNullOrEmpty(rtf))
        {
            return;
        }
        // The display name falls back to the account name when empty.
        string senderName = string.IsNullOrEmpty(AppContext.xw.DispName) ? AppContext.xw.Name : AppContext.xw.DispName;
        int targetId = this.toUserId;
        string targetJid = this.toUserJid;
        if (toUser != null)
        {
            targetId = toUser.Id;
            targetJid = toUser.Login + "@" + AppContext.xu.db;
        }
        cMsgInfoNew msg = new cMsgInfoNew();
        msg.MsgInfo.ESop = CESEnum_IMesop.CESE_IM_COOR_MSG;
        msg.MsgInfo.Body = rtf;
        msg.MsgInfo.FromDisp = senderName;
        msg.MsgInfo.SourceType = CESEnum_ImQSourceType.none;
        msg.UserInfo.ToJid = (targetId + ":" + AppContext.xu.db).ToLower();
        msg.UserInfo.Uid = AppContext.xw.Id.ToString();
        msg.UserInfo.UserName = AppContext.xw.Name;
        msg.UserInfo.UserLogin = AppContext.xw.Login;
        msg.UserInfo.Db = AppContext.xu.db;
        AppContext.yb.xm(msg.ToXml());
        System.DateTime now = System.DateTime.Now;
        string date = now.ToString("yyyy-MM-dd");
        string time = now.ToLongTimeString();
        if (showInHistory)
        {
            string header = senderName + " " + time;
            this.rtxRec.AppendText(header);
            this.rtxRec.AppendText(System.Environment.NewLine);
            this.rtxRec.Select(this.rtxRec.TextLength, 0);
            this.rtxRec.SelectedRtf = rtf;
            this.rtxRec.Update();
            this.rtxRec.ScrollToCaret();
        }
        this.UpdateRecentContact(targetId);
        // Logged from our ImId to the target's address.
        this.SaveMessageLog(senderName, AppContext.xv.ImId, targetJid, date, time, rtf);
        // The input box is cleared even when forwarding, which is why ForwardMenuItem_Click saves
        // and restores the draft.
        this.rtxSend.Text = "";
    }

    private void UpdateRecentContact(int userId)
    {
        // The target is recorded through ContactService.zd and AppContext.xy.nc, both keyed by its
        // user id.
        ContactService.zd(AppContext.xu.server, AppContext.xv.ImId, userId.ToString());
        AppContext.xy.nc(userId);
    }

    private void SaveMessageLog(string fromDisp, string fromJid, string toJid, string date, string time, string body)
    {
        // Log entries are written only while AppContext.yd is set.
        if (AppContext.yd)
        {
            AppContext.ye.wv(AppContext.xv.ImId, fromDisp, fromJid, toJid, date, time, body);
        }
    }

    private void llbSendFile_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
    {
        System.Windows.Forms.OpenFileDialog openFileDialog = new System.Windows.Forms.OpenFileDialog();
        // The panel is opened first so the new row is visible; the row starts in willSend under a
        // new id, and the offer carries that same id.
        if (openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK && !string.IsNullOrEmpty(openFileDialog.FileName))
        {
            if (!this.filePanelExpanded)
            {
                this.ToggleFilePanel();
            }
            string recId = this.AddFileItem(openFileDialog.FileName, FileSendState.willSend);
            this.SendFileRequest(recId, openFileDialog.FileName);
        }
    }

    private void SendFileRequest(string recId, string filePath)
    {
        string extension = "";

        // Only the bare file name goes into the offer; the extension output is not used here.
        string fileName = Pubfunc.GetPureFileName(filePath, ref extension);
        cMsgInfoNew msg = new cMsgInfoNew();
        msg.MsgInfo.ESop = CESEnum_IMesop.CESE_IM_COOR_MSG;
        msg.MsgInfo.Body = fileName;
        msg.MsgInfo.SourceId = recId;
        msg.MsgInfo.SourceType = CESEnum_ImQSourceType.willSendFile;
        msg.UserInfo.ToJid = (this.toUserId + ":" + AppContext.xu.db).ToLower();
        msg.UserInfo.Uid = AppContext.xw.Id.ToString();
        msg.UserInfo.UserName = AppContext.xw.Name;
        msg.UserInfo.UserLogin = AppContext.xw.Login;
        msg.UserInfo.Db = AppContext.xu.db;
        AppContext.yb.xm(msg.ToXml());
    }

    private void ReplyFileRequest(string recId, bool agree)
    {
        cMsgInfoNew msg = new cMsgInfoNew();
        msg.MsgInfo.ESop = CESEnum_IMesop.CESE_IM_COOR_MSG;
        msg.MsgInfo.SourceId = recId;
        // The reply has no body; SourceId echoes the offer id so the sender finds its row.
        msg.MsgInfo.SourceType = (agree ? CESEnum_ImQSourceType.agreeRevFile : CESEnum_ImQSourceType.refuseRevFile);
        msg.UserInfo.ToJid = (this.toUserId + ":" + AppContext.xu.db).ToLower();
        msg.UserInfo.Uid = AppContext.xw.Id.ToString();
        msg.UserInfo.UserName = AppContext.xw.Name;
        msg.UserInfo.UserLogin = AppContext.xw.Login;
        msg.UserInfo.Db = AppContext.xu.db;
        AppContext.yb.xm(msg.ToXml());
    }

    /// <summary>
    /// Builds one transfer row and returns its id. An empty recId (an outgoing file) gets a new id
    /// from Pubfunc.RandomNumber(10); an incoming file reuses the sender's id so both sides name
    /// their rows alike.
    /// </summary>
    private string AddFileItem(string filePath, FileSendState state, string recId = "")
    {
        string id = recId;
        if (string.IsNullOrEmpty(id))
        {
            id = Pubfunc.RandomNumber(10);
        }
        System.Windows.Forms.ProgressBar progressBar = new System.Windows.Forms.ProgressBar();
        // Every position and size goes through ScaledPoint or ScaledSize so rows match the scaled
        // layout.
        progressBar.Location = this.ScaledPoint(4, 39);
        progressBar.Name = "prg-" + id;
        progressBar.Size = this.ScaledSize(234, 19);
        System.Windows.Forms.Label lblFileName = new System.Windows.Forms.Label();
        lblFileName.AutoSize = false;
        lblFileName.Location = this.ScaledPoint(3, 17);
        lblFileName.Name = "lblFileName-" + id;
        lblFileName.Size = this.ScaledSize(203, 12);
        string extension = "";
        lblFileName.Text = Pubfunc.GetPureFileName(filePath, ref extension);
        System.Windows.Forms.Label lblFilePath = new System.Windows.Forms.Label();
        lblFilePath.Name = "lblFilePath-" + id;
        // The full path is kept in a hidden label; SendFileThread reads the source path and
        // RecFile the save path from it.
        lblFilePath.Text = filePath;
        lblFilePath.Visible = false;

        System.Windows.Forms.PictureBox picClose = new System.Windows.Forms.PictureBox();
        picClose.Location = this.ScaledPoint(212, 7);
        picClose.Name = "picClose-" + id;
        picClose.Size = this.ScaledSize(26, 26);
        picClose.Image = this.picCloseIcon.Image;
        picClose.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
        picClose.Click += new System.EventHandler(this.picClose_Click);
        picClose.MouseHover += new System.EventHandler(this.picClose_MouseHover);
        picClose.MouseLeave += new System.EventHandler(this.picClose_MouseLeave);

        System.Windows.Forms.Label lblProgressDesc = new System.Windows.Forms.Label();
        lblProgressDesc.AutoSize = false;
        lblProgressDesc.Location = this.ScaledPoint(3, 71);
        lblProgressDesc.Name = "lblProgressDesc-" + id;
        lblProgressDesc.Size = this.ScaledSize(234, 12);
        lblProgressDesc.Text = LocalizationHelper.zx("398", "正在准备传送...");
        System.Windows.Forms.PictureBox picTop = new System.Windows.Forms.PictureBox();
        picTop.Location = this.ScaledPoint(4, 4);
        picTop.Name = "picTop-" + id;
        picTop.Size = this.ScaledSize(234, 2);
        picTop.Image = this.picftpTopBar.Image;
        picTop.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
        System.Windows.Forms.LinkLabel llbOpen = new System.Windows.Forms.LinkLabel();
        llbOpen.Location = this.ScaledPoint(180, 96);
        llbOpen.Name = "llbOpen-" + id;
        llbOpen.Size = this.ScaledSize(40, 12);
        llbOpen.Text = LocalizationHelper.zx("399", "打开");
        llbOpen.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
        llbOpen.Visible = false;
        llbOpen.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbOpen_LinkClicked);
        System.Windows.Forms.Label lblFileSendState = new System.Windows.Forms.Label();
        lblFileSendState.Name = "lblFileSendState-" + id;
        lblFileSendState.Text = ((int)state).ToString();
        lblFileSendState.Visible = false;
        // A new row goes below the existing ones: with two rows and a factor of 1, y is 2 × 126 =
        // 252.
        int itemCount = this.pnlFile.Controls.Count;
        System.Drawing.Point location = this.ScaledPoint(4, itemCount * this.fileItemHeight);
        System.Windows.Forms.Panel pnlOne = new System.Windows.Forms.Panel();
        pnlOne.Controls.Add(progressBar);
        pnlOne.Controls.Add(lblFileName);
        pnlOne.Controls.Add(lblFilePath);
        pnlOne.Controls.Add(picClose);
        pnlOne.Controls.Add(lblProgressDesc);
        pnlOne.Controls.Add(picTop);
        pnlOne.Controls.Add(llbOpen);
        pnlOne.Controls.Add(lblFileSendState);
        pnlOne.Location = new System.Drawing.Point(location.X, location.Y);
        pnlOne.Name = "pnlOne-" + id;
        pnlOne.Size = this.ScaledSize(241, 120);
        this.pnlFile.Controls.Add(pnlOne);
        return id;
    }

    private void picClose_MouseHover(object sender, System.EventArgs e)
    {
        System.Windows.Forms.PictureBox pictureBox = (System.Windows.Forms.PictureBox)sender;
        // Hover and leave swap the close icon between two hidden image holders.
        pictureBox.Image = this.picCloseIcon.Image;
    }

    private void picClose_MouseLeave(object sender, System.EventArgs e)
    {
        System.Windows.Forms.PictureBox pictureBox = (System.Windows.Forms.PictureBox)sender;
        pictureBox.Image = this.picCloseIcon0.Image;
    }

    private void picClose_Click(object sender, System.EventArgs e)
    {
        string name = ((System.Windows.Forms.PictureBox)sender).Name;
        // The id is taken from "picClose-<id>".
        string recId = name.Split('-')[1];
        this.CloseFileItem(recId);
    }

    private void CloseFileItem(string recId)
    {
        Control ctle = pnlFile.Controls["pnlOne-" + recId].Controls["lblFileSendState-" + recId];
        FileSendState oldState = (FileSendState)int.Parse(ctle.Text);
        // An active item (willSend or sending) needs confirmation: No keeps it, Yes sends a cancel
        // to the peer. Finished or refused items close without a question.
        if (oldState == FileSendState.willSend || oldState == FileSendState.sending)
        {
            ctle = pnlFile.Controls["pnlOne-" + recId].Controls["lblFileName-" + recId];
            System.Windows.Forms.DialogResult dr = System.Windows.Forms.MessageBox.Show(
                LocalizationHelper.zz(LocalizationHelper.zx("400", "您确定中断文件 @ 的传输？"), ctle.Text),
                LocalizationHelper.zx("14", "提示"),
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question
                );
            if (dr != System.Windows.Forms.DialogResult.Yes)
            {
                return;
            }
            this.ProCancelTrans(recId);
        }
        // Walks rows from last to first, moving each later row up one scaled row height, then
        // removes the target: rows at 0, 126 and 252 with the middle one closed leave the last at
        // 126. Removing the panel also stops a running SendFileThread before its next chunk.
        for (int i = this.pnlFile.Controls.Count - 1; i >= 0; i--)
        {
            ctle = this.pnlFile.Controls[i];
            if (ctle.Name == "pnlOne-" + recId)
            {
                this.pnlFile.Controls.RemoveByKey("pnlOne-" + recId);
                return;
            }
            ctle.Location = new System.Drawing.Point(ctle.Location.X, ctle.Location.Y - System.Convert.ToInt32((float)this.fileItemHeight * LocalizationHelper.zt));
        }
    }

    private void ProCancelTrans(string recId)
    {
        // Only notifies the peer; the local row is not changed here.
        cMsgInfoNew msg = new cMsgInfoNew();
        msg.MsgInfo.ESop = CESEnum_IMesop.CESE_IM_COOR_MSG;
        msg.MsgInfo.SourceId = recId;
        msg.MsgInfo.SourceType = CESEnum_ImQSourceType.cancelSendFile;
        msg.UserInfo.ToJid = (this.toUserId + ":" + AppContext.xu.db).ToLower();
        msg.UserInfo.Uid = AppContext.xw.Id.ToString();
        msg.UserInfo.UserName = AppContext.xw.Name;
        msg.UserInfo.UserLogin = AppContext.xw.Login;
        msg.UserInfo.Db = AppContext.xu.db;
        AppContext.yb.xm(msg.ToXml());
    }

    private void llbOpen_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
    {
        string name = ((System.Windows.Forms.LinkLabel)sender).Name;
        string recId = name.Split('-')[1];
        Control ctle = this.pnlFile.Controls["pnlOne-" + recId].Controls["lblFilePath-" + recId];
        try
        {
            // Opens the file with its associated program; any failure is ignored.
            System.Diagnostics.Process.Start(ctle.Text);
        }
        catch (System.Exception)
        {
        }
    }

    private void SetRecSendProgress(string recId, long size, long top)
    {
        try
        {
            // Callable from any thread: off the UI thread it re-enters itself there through Invoke
            // and returns. Exceptions are swallowed.
            if (this.InvokeRequired)
            {
                PubMessageForm.UpdateProgressHandler handler = new PubMessageForm.UpdateProgressHandler(this.SetRecSendProgress);
                this.Invoke(handler, new object[]
                {
                recId,
                size,
                top
                });
                return;
            }
            Control items = this.pnlFile.Controls["pnlOne-" + recId];
            if (items == null)
            {
                return;
            }
            ProgressBar progressBar = (ProgressBar)items.Controls["prg-" + recId];
            // The percentage is floored and capped at 100: 524288 of 1048576 bytes gives 50.
            double d = (double)size * 1.0 / (double)top * 100.0;
            int num = (int)Math.Floor(System.Convert.ToDouble(d.ToString()));
            progressBar.Value = ((num > 100) ? 100 : num);
            // At 100 the bar is hidden, leaving the text and, once finished, the Open link.
            if (progressBar.Value == 100)
            {
                progressBar.Hide();
            }
            items = this.pnlFile.Controls["pnlOne-" + recId].Controls["lblProgressDesc-" + recId];
            // Both directions show the same prefix text with "done/total", e.g. "1MB/2.5MB".
            items.Text = LocalizationHelper.zx("401", "接收文件") + " " + this.FormatFileSize(size) + "/" + this.FormatFileSize(top);
        }
        catch (System.Exception)
        {
        }
    }

    private string FormatFileSize(long size)
    {
        string[] units = new string[]
        {
            "B",
            "KB",
            "MB",
            "GB",
            "TB"
        };
        int unitIndex = 0;
        double value = (double)size;
        // Only sizes above 1024 are converted, so 1024 prints as "1024B".
        if (size > 1024L)
        {
            unitIndex = 0;
            while (size / 1024L > 0L)
            {
                value = (double)size / 1024.0;
                unitIndex++;
                size /= 1024L;
            }
        }
        // Up to two decimals: 1536 gives "1.5KB" and 3145728 gives "3MB" after dividing twice.
        return string.Format("{0:0.##}{1}", value, units[unitIndex]);
    }

    /// <summary>
    /// 更新进度描述
    /// </summary>
    /// <param name="recId"></param>
    /// <param name="txt"></param>
    private void SetProgressDesc(string recId, string txt)
    {
        // Same marshalling pattern as SetRecSendProgress; closed items are ignored.
        if (this.InvokeRequired)
        {
            PubMessageForm.SetProgressDescHandler mss = new PubMessageForm.SetProgressDescHandler(this.SetProgressDesc);
            this.Invoke(mss, new object[]
            {
                recId,
                txt
            });
            return;
        }
        Control items = this.pnlFile.Controls["pnlOne-" + recId];
        if (items == null)
        {
            return;
        }
        items = this.pnlFile.Controls["pnlOne-" + recId].Controls["lblProgressDesc-" + recId];
        items.Text = txt;
    }

    /// <summary>
    /// 更新文件状态
    /// </summary>
    /// <param name="recId"></param>
    private void SetRecFileState(string recId, FileSendState state)
    {
        if (this.InvokeRequired)
        {
            PubMessageForm.SetSendStateHandler mss = new PubMessageForm.SetSendStateHandler(this.SetRecFileState);
            this.Invoke(mss, new object[]
            {
                recId,
                state
            });
            return;
        }
        // Same marshalling pattern; writes the new state as its integer text.
        Control items = this.pnlFile.Controls["pnlOne-" + recId];
        if (items == null)
        {
            return;
        }
        items = items.Controls["lblFileSendState-" + recId];
        items.Text = ((int)state).ToString();
    }

    /// <summary>
    /// 文件传送完毕
    /// </summary>
    /// <param name="recId"></param>
    private void ProTransFinish(string recId)
    {
        // Same marshalling pattern; shows the Open link, which opens the path in the row's hidden
        // label, the source file on the sending side.
        if (this.InvokeRequired)
        {
            PubMessageForm.ShowOpenLinkHandler mss = new PubMessageForm.ShowOpenLinkHandler(this.ProTransFinish);
            this.Invoke(mss, new object[]
            {
                recId
            });
            return;
        }
        Control items = this.pnlFile.Controls["pnlOne-" + recId];
        if (items == null)
        {
            return;
        }
        items = items.Controls["llbOpen-" + recId];
        items.Visible = true;
    }

    private System.Drawing.Size ScaledSize(int width, int height)
    {
        // Both values are multiplied by LocalizationHelper.zt and rounded with Convert.ToInt32,
        // which rounds halves to even: with 1.25, 234 gives 292 and 19 gives 24.
        System.Drawing.Size size = new System.Drawing.Size(System.Convert.ToInt32((float)width * LocalizationHelper.zt), System.Convert.ToInt32((float)height * LocalizationHelper.zt));
        return size;
    }

    private System.Drawing.Point ScaledPoint(int x, int y)
    {
        System.Drawing.Point point = new System.Drawing.Point(System.Convert.ToInt32((float)x * LocalizationHelper.zt), System.Convert.ToInt32((float)y * LocalizationHelper.zt));
        return point;
    }

    private void llbScreen_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
    {
        this.CaptureScreen();
    }

    private void CaptureScreen()
    {
        // Hiding and waiting 200 ms keeps this window out of the capture.
        this.Hide();
        System.Threading.Thread.Sleep(200);
        // The capture covers the bounds of Screen.AllScreens[0], copied from the desktop origin
        // (0,0).
        Image image = new Bitmap(Screen.AllScreens[0].Bounds.Width, Screen.AllScreens[0].Bounds.Height);
        Graphics graphics = Graphics.FromImage(image);
        graphics.CopyFromScreen(new Point(0, 0), new Point(0, 0), Screen.AllScreens[0].Bounds.Size);
        IntPtr hdc = graphics.GetHdc();
        graphics.ReleaseHdc(hdc);
        ScreenCaptureForm captureForm = new ScreenCaptureForm();
        // On OK the clipboard contents are pasted into the input box; the window is shown again
        // either way.
        if (captureForm.vr(image) == System.Windows.Forms.DialogResult.OK)
        {
            this.rtxSend.Paste();
        }
        this.Show();
    }

    private void llbMsgLog_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
    {
        FormManager.wn(this.toUserId);
    }

    private void rtxSend_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
    {
        // With AppContext.yc set, Enter sends and Ctrl+Enter does nothing here; with it clear,
        // Ctrl+Enter sends and a plain Enter falls through to the default new line. Handled stops
        // the key from also inserting a line.
        if (e.KeyCode == System.Windows.Forms.Keys.Return && !e.Control)
        {
            if (AppContext.yc)
            {
                e.Handled = true;
                this.SendMessage(this.rtxSend.Rtf, null);
                return;
            }
        }
        else if (e.KeyCode == System.Windows.Forms.Keys.Return && e.Control && !AppContext.yc)
        {
            e.Handled = true;
            this.SendMessage(this.rtxSend.Rtf, null);
        }
    }

    private void PubMessageForm_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
    {
        // KeyPreview is set, so Ctrl+Alt+A reaches the form even while a text box has focus.
        if (e.KeyCode == System.Windows.Forms.Keys.A && e.Control && e.Alt)
        {
            this.CaptureScreen();
        }
    }

    private void ForwardMenuItem_Click(object sender, System.EventArgs e)
    {
        // The picker is offered the user list from AppContext.xy.aai and fills selectedUsers.
        ESUsers users = AppContext.xy.aai;
        ESUsers selectedUsers = new ESUsers();
        UserSelectForm selectForm = new UserSelectForm();
        if (selectForm.tg(users, ref selectedUsers) == System.Windows.Forms.DialogResult.OK && selectedUsers.Count != 0)
        {
            // The input box is used as scratch space: the draft is saved, the selected history RTF
            // is loaded into the box and read back as the text to forward.
            string savedRtf = this.rtxSend.Rtf;
            this.rtxSend.Text = "";
            this.rtxSend.Rtf = this.rtxRec.SelectedRtf;
            string forwardRtf = this.rtxSend.Rtf;
            foreach (ESUser user in (List<ESUser>)selectedUsers)
            {
                // Each recipient gets its own message; it is echoed in this history only when the
                // recipient is this window's partner.
                this.SendMessage(forwardRtf, user, user.Id == this.toUserId);
            }
            // Each SendMessage cleared the box, so a non-empty draft is put back with the caret at
            // its end.
            if (!string.IsNullOrEmpty(savedRtf))
            {
                this.rtxSend.Text = "";
                this.rtxSend.Rtf = savedRtf;
                this.rtxSend.Select(this.rtxSend.TextLength, 0);
                this.rtxSend.Update();
                this.rtxSend.ScrollToCaret();
            }
        }
    }

    private void RecContextMenu_Opening(object sender, System.ComponentModel.CancelEventArgs e)
    {
        // The menu opens only with a non-empty selection, so Forward always has text to send.
        if (this.rtxRec.SelectedText.Length == 0)
        {
            e.Cancel = true;
        }
    }

    protected override void Dispose(bool disposing)
    {
        // components owns designer-created parts such as the context menu.
        if (disposing && this.components != null)
        {
            this.components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Designer layout. The pic arrow strip is added to Controls before the four hidden arrow
    /// holders, so it sits in front of them at the same spot; pnlWidth is a hidden strip used only
    /// for its width, and each Tag holds a numeric text key.
    /// </summary>
    private void InitializeComponent()
    {
        this.components = new System.ComponentModel.Container();
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PubMessageForm));
        this.pnlFile = new System.Windows.Forms.Panel();
        this.pic = new System.Windows.Forms.PictureBox();
        this.rtxSend = new System.Windows.Forms.RichTextBox();
        this.rtxRec = new System.Windows.Forms.RichTextBox();
        this.RecContextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
        this.ForwardMenuItem = new System.Windows.Forms.ToolStripMenuItem();
        this.llbScreen = new System.Windows.Forms.LinkLabel();
        this.llbSendFile = new System.Windows.Forms.LinkLabel();
        this.llbMsgLog = new System.Windows.Forms.LinkLabel();
        this.btnSend = new System.Windows.Forms.Button();
        this.btnClose = new System.Windows.Forms.Button();
        this.picleftA = new System.Windows.Forms.PictureBox();
        this.picrightA = new System.Windows.Forms.PictureBox();
        this.picleftInA = new System.Windows.Forms.PictureBox();
        this.picrightInA = new System.Windows.Forms.PictureBox();
        this.picCloseIcon = new System.Windows.Forms.PictureBox();
        this.picCloseIcon0 = new System.Windows.Forms.PictureBox();
        this.picftpTopBar = new System.Windows.Forms.PictureBox();
        this.pnlWidth = new System.Windows.Forms.Panel();
        ((System.ComponentModel.ISupportInitialize)(this.pic)).BeginInit();
        this.RecContextMenu.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.picleftA)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picrightA)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picleftInA)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picrightInA)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picCloseIcon)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picCloseIcon0)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picftpTopBar)).BeginInit();
        this.SuspendLayout();
        this.pnlFile.AutoScroll = true;
        this.pnlFile.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
        this.pnlFile.Location = new System.Drawing.Point(516, 34);
        this.pnlFile.Name = "pnlFile";
        this.pnlFile.Size = new System.Drawing.Size(267, 439);
        this.pnlFile.TabIndex = 8;
        this.pic.Image = ((System.Drawing.Image)(resources.GetObject("pic.Image")));
        this.pic.Location = new System.Drawing.Point(486, 34);
        this.pic.Name = "pic";
        this.pic.Size = new System.Drawing.Size(13, 439);
        this.pic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
        this.pic.TabIndex = 7;
        this.pic.TabStop = false;
        this.pic.Click += new System.EventHandler(this.pic_Click);
        this.pic.MouseLeave += new System.EventHandler(this.pic_MouseLeave);
        this.pic.MouseHover += new System.EventHandler(this.pic_MouseHover);
        this.rtxSend.EnableAutoDragDrop = true;
        this.rtxSend.Location = new System.Drawing.Point(12, 315);
        this.rtxSend.Name = "rtxSend";
        this.rtxSend.Size = new System.Drawing.Size(457, 158);
        this.rtxSend.TabIndex = 6;
        this.rtxSend.Text = "";
        this.rtxSend.KeyDown += new System.Windows.Forms.KeyEventHandler(this.rtxSend_KeyDown);
        this.rtxRec.ContextMenuStrip = this.RecContextMenu;
        this.rtxRec.HideSelection = false;
        this.rtxRec.Location = new System.Drawing.Point(12, 34);
        this.rtxRec.Name = "rtxRec";
        this.rtxRec.ReadOnly = true;
        this.rtxRec.Size = new System.Drawing.Size(457, 250);
        this.rtxRec.TabIndex = 5;
        this.rtxRec.Text = "";
        this.RecContextMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.ForwardMenuItem});
        this.RecContextMenu.Name = "ContextMenu";
        this.RecContextMenu.Size = new System.Drawing.Size(153, 48);
        this.RecContextMenu.Opening += new System.ComponentModel.CancelEventHandler(this.RecContextMenu_Opening);
        this.ForwardMenuItem.Name = "mForward";
        this.ForwardMenuItem.Size = new System.Drawing.Size(152, 22);
        this.ForwardMenuItem.Tag = "419";
        this.ForwardMenuItem.Text = "转发";
        this.ForwardMenuItem.Click += new System.EventHandler(this.ForwardMenuItem_Click);
        this.llbScreen.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
        this.llbScreen.Location = new System.Drawing.Point(404, 292);
        this.llbScreen.Name = "llbScreen";
        this.llbScreen.Size = new System.Drawing.Size(65, 12);
        this.llbScreen.TabIndex = 4;
        this.llbScreen.TabStop = true;
        this.llbScreen.Tag = "330";
        this.llbScreen.Text = "屏幕截图";
        this.llbScreen.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbScreen_LinkClicked);
        this.llbSendFile.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
        this.llbSendFile.Location = new System.Drawing.Point(294, 292);
        this.llbSendFile.Name = "llbSendFile";
        this.llbSendFile.Size = new System.Drawing.Size(104, 12);
        this.llbSendFile.TabIndex = 3;
        this.llbSendFile.TabStop = true;
        this.llbSendFile.Tag = "329";
        this.llbSendFile.Text = "文件传输";
        this.llbSendFile.TextAlign = System.Drawing.ContentAlignment.TopRight;
        this.llbSendFile.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbSendFile_LinkClicked);
        this.llbMsgLog.AutoSize = true;
        this.llbMsgLog.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
        this.llbMsgLog.Location = new System.Drawing.Point(416, 9);
        this.llbMsgLog.Name = "llbMsgLog";
        this.llbMsgLog.Size = new System.Drawing.Size(53, 12);
        this.llbMsgLog.TabIndex = 2;
        this.llbMsgLog.TabStop = true;
        this.llbMsgLog.Tag = "325";
        this.llbMsgLog.Text = "消息记录";
        this.llbMsgLog.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbMsgLog_LinkClicked);
        this.btnSend.Location = new System.Drawing.Point(394, 499);
        this.btnSend.Name = "btnSend";
        this.btnSend.Size = new System.Drawing.Size(75, 23);
        this.btnSend.TabIndex = 1;
        this.btnSend.Tag = "317";
        this.btnSend.Text = "发送";
        this.btnSend.UseVisualStyleBackColor = true;
        this.btnSend.Click += new System.EventHandler(this.btnSend_Click);
        this.btnClose.Location = new System.Drawing.Point(313, 499);
        this.btnClose.Name = "btnClose";
        this.btnClose.Size = new System.Drawing.Size(75, 23);
        this.btnClose.TabIndex = 0;
        this.btnClose.Tag = "331";
        this.btnClose.Text = "关闭";
        this.btnClose.UseVisualStyleBackColor = true;
        this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
        this.picleftA.Image = ((System.Drawing.Image)(resources.GetObject("picleftA.Image")));
        this.picleftA.Location = new System.Drawing.Point(486, 34);
        this.picleftA.Name = "picleftA";
        this.picleftA.Size = new System.Drawing.Size(13, 439);
        this.picleftA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
        this.picleftA.TabIndex = 9;
        this.picleftA.TabStop = false;
        this.picrightA.Image = ((System.Drawing.Image)(resources.GetObject("picrightA.Image")));
        this.picrightA.Location = new System.Drawing.Point(486, 34);
        this.picrightA.Name = "picrightA";
        this.picrightA.Size = new System.Drawing.Size(13, 439);
        this.picrightA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
        this.picrightA.TabIndex = 10;
        this.picrightA.TabStop = false;
        this.picleftInA.Image = ((System.Drawing.Image)(resources.GetObject("picleftInA.Image")));
        this.picleftInA.Location = new System.Drawing.Point(486, 34);
        this.picleftInA.Name = "picleftInA";
        this.picleftInA.Size = new System.Drawing.Size(13, 439);
        this.picleftInA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
        this.picleftInA.TabIndex = 11;
        this.picleftInA.TabStop = false;
        this.picrightInA.Image = ((System.Drawing.Image)(resources.GetObject("picrightInA.Image")));
        this.picrightInA.Location = new System.Drawing.Point(486, 34);
        this.picrightInA.Name = "picrightInA";
        this.picrightInA.Size = new System.Drawing.Size(13, 439);
        this.picrightInA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
        this.picrightInA.TabIndex = 12;
        this.picrightInA.TabStop = false;
        this.picCloseIcon.Image = ((System.Drawing.Image)(resources.GetObject("picCloseIcon.Image")));
        this.picCloseIcon.Location = new System.Drawing.Point(486, 479);
        this.picCloseIcon.Name = "picCloseIcon";
        this.picCloseIcon.Size = new System.Drawing.Size(26, 26);
        this.picCloseIcon.TabIndex = 13;
        this.picCloseIcon.TabStop = false;
        this.picCloseIcon.Visible = false;
        this.picCloseIcon0.Image = ((System.Drawing.Image)(resources.GetObject("picCloseIcon0.Image")));
        this.picCloseIcon0.Location = new System.Drawing.Point(486, 508);
        this.picCloseIcon0.Name = "picCloseIcon0";
        this.picCloseIcon0.Size = new System.Drawing.Size(26, 26);
        this.picCloseIcon0.TabIndex = 13;
        this.picCloseIcon0.TabStop = false;
        this.picCloseIcon0.Visible = false;
        this.picftpTopBar.Image = ((System.Drawing.Image)(resources.GetObject("picftpTopBar.Image")));
        this.picftpTopBar.Location = new System.Drawing.Point(516, 499);
        this.picftpTopBar.Name = "picftpTopBar";
        this.picftpTopBar.Size = new System.Drawing.Size(276, 2);
        this.picftpTopBar.TabIndex = 13;
        this.picftpTopBar.TabStop = false;
        this.picftpTopBar.Visible = false;
        this.pnlWidth.BackColor = System.Drawing.Color.Red;
        this.pnlWidth.Location = new System.Drawing.Point(2, 541);
        this.pnlWidth.Name = "pnlWidth";
        this.pnlWidth.Size = new System.Drawing.Size(512, 1);
        this.pnlWidth.TabIndex = 14;
        this.pnlWidth.Visible = false;
        this.AutoScaleDimensions = new System.Drawing.SizeF(6f, 12f);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(797, 546);
        this.Controls.Add(this.pnlWidth);
        this.Controls.Add(this.picftpTopBar);
        this.Controls.Add(this.picCloseIcon0);
        this.Controls.Add(this.picCloseIcon);
        this.Controls.Add(this.pnlFile);
        this.Controls.Add(this.pic);
        this.Controls.Add(this.rtxSend);
        this.Controls.Add(this.rtxRec);
        this.Controls.Add(this.llbScreen);
        this.Controls.Add(this.llbSendFile);
        this.Controls.Add(this.llbMsgLog);
        this.Controls.Add(this.btnSend);
        this.Controls.Add(this.btnClose);
        this.Controls.Add(this.picrightInA);
        this.Controls.Add(this.picleftInA);
        this.Controls.Add(this.picrightA);
        this.Controls.Add(this.picleftA);
        this.KeyPreview = true;
        this.Name = "frmPub_Message";
        this.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultLocation;
        this.Text = "toUser";
        this.Load += new System.EventHandler(this.PubMessageForm_Load);
        this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.PubMessageForm_FormClosing);
        this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.PubMessageForm_KeyDown);
        ((System.ComponentModel.ISupportInitialize)(this.pic)).EndInit();
        this.RecContextMenu.ResumeLayout(false);
        ((System.ComponentModel.ISupportInitialize)(this.picleftA)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.picrightA)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.picleftInA)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.picrightInA)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.picCloseIcon)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.picCloseIcon0)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.picftpTopBar)).EndInit();
        this.ResumeLayout(false);
        this.PerformLayout();
    }

    // 声明一个委托
    private delegate void UpdateProgressHandler(string recId, long size, long top);

    // 声明一个委托
    private delegate void ShowOpenLinkHandler(string recId);

    // 声明一个委托
    private delegate void SetProgressDescHandler(string recId, string txt);

    // 声明一个委托
    private delegate void SetSendStateHandler(string recId, PubMessageForm.FileSendState state);

    private bool startMinimized;

    private int toUserId;

    private string toUserJid;

    /// <summary>
    /// Read by the arrow handlers and by the file paths that open the panel before adding a row.
    /// </summary>
    private bool filePanelExpanded;

    /// <summary>
    /// Row pitch in unscaled units: a 120-high row plus a 6-unit gap.
    /// </summary>
    private int fileItemHeight = 126;

    /// <summary>
    /// Collapsed and expanded widths are captured once in the Load handler.
    /// </summary>
    private int collapsedWidth;

    private int expandedWidth;

    /// <summary>
    /// Bytes written so far for each incoming recId; an entry is added on the first chunk and
    /// removed on completion, on cancel or when the row is gone.
    /// </summary>
    private Dictionary<string, long> receivedBytes = new Dictionary<string, long>();

    private IContainer components;

    private System.Windows.Forms.Button btnClose;

    private System.Windows.Forms.Button btnSend;

    private System.Windows.Forms.LinkLabel llbMsgLog;

    private System.Windows.Forms.LinkLabel llbSendFile;

    private System.Windows.Forms.LinkLabel llbScreen;

    private System.Windows.Forms.RichTextBox rtxRec;

    private System.Windows.Forms.RichTextBox rtxSend;

    private System.Windows.Forms.PictureBox pic;

    private System.Windows.Forms.Panel pnlFile;

    private System.Windows.Forms.PictureBox picleftA;

    private System.Windows.Forms.PictureBox picrightA;

    private System.Windows.Forms.PictureBox picleftInA;

    private System.Windows.Forms.PictureBox picrightInA;

    private System.Windows.Forms.PictureBox picCloseIcon;

    private System.Windows.Forms.PictureBox picCloseIcon0;

    private System.Windows.Forms.PictureBox picftpTopBar;

    private System.Windows.Forms.Panel pnlWidth;

    internal System.Windows.Forms.ContextMenuStrip RecContextMenu;

    internal System.Windows.Forms.ToolStripMenuItem ForwardMenuItem;
}
