/*
 * Runs a chat window with one peer: RTF text is packed into a cMsgInfoNew, serialised with ToXml
 * and sent over AppState.ImSocket, while messages from the peer are handed to DispatchMessage and
 * ShowIncomingMessage. File transfer is a small protocol keyed by a shared id: a request, an OK or
 * NO reply, 1 MiB Base64 chunks sent from a background thread, and a cancel that either side can
 * send. Each transfer owns a panel in pnlFile whose children are named prefix-id, with hidden
 * labels for the path and the numeric FileSendState. That panel is the state all transfer methods
 * share, and worker threads update it through Invoke wrappers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Threading;
using System.Windows.Forms;
using System.Diagnostics;
using System.Runtime.InteropServices;
/// <summary>
/// Chat window bound to the peer in toUserId. It registers itself in AppState under that id on load
/// and removes the entry only when closing is not cancelled.
/// </summary>
public class MessageForm : BaseForm {
    /// <summary>
    /// Set by the constructor and applied at the end of MessageForm_Load, after the layout work is
    /// done.
    /// </summary>
    private bool startMinimized;
    private int toUserId;
    private string toUserLogin;
    /// <summary>
    /// Tracks whether the form is widened to show pnlFile. ExpandFilePanel and CollapseFilePanel
    /// are its only writers, and each also sets the arrow image in pic.
    /// </summary>
    private bool filePanelExpanded = false;
    /// <summary>
    /// Unscaled vertical step between transfer panels. Each panel is 120 high, which leaves a gap
    /// of 6. AddFileItem and RemoveFileItem both scale this value by UiTranslator.DpiScale.
    /// </summary>
    private int fileItemHeight = 126;
    /// <summary>
    /// Client widths for the two panel states, read once in MessageForm_Load. The collapsed width
    /// comes from the hidden pnlWidth strip and the expanded width from the form's designed width.
    /// </summary>
    private int collapsedWidth;
    private int expandedWidth;
    /// <summary>
    /// Used on the receiving side only: the bytes written so far for each transfer id. If an id is
    /// missing, the next chunk counts as the first one, and ReceiveFileChunk deletes any existing
    /// file at the target path. Entries are removed when a transfer completes, or when it is found
    /// cancelled or removed.
    /// </summary>
    private Dictionary<string, long> receivedBytes = new Dictionary<string, long>();
    private System.ComponentModel.IContainer components;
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
    internal System.Windows.Forms.ContextMenuStrip contextMenu;
    internal System.Windows.Forms.ToolStripMenuItem mForward;

    /// <summary>
    /// Win32 FlashWindow. With invert set to true it flashes the window caption once to signal a
    /// new message or file request.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "FlashWindow", CharSet = CharSet.Unicode)]
    private static extern void FlashWindow(IntPtr hWnd, bool invert);
    /// <summary>
    /// Only stores the peer and the start flag. AppState registration and layout work wait for
    /// MessageForm_Load, when the controls exist.
    /// </summary>
    public MessageForm(int toId, string toLogin, bool minimized = false) {
        toUserId = toId;
        toUserLogin = toLogin;
        startMinimized = minimized;
        this.InitializeComponent();
    }
    /// <summary>
    /// The order of steps matters here. Both widths must be read before CollapseFilePanel shrinks
    /// ClientSize to collapsedWidth. For example, with pnlWidth at 512 the form starts 512 wide and
    /// the file list is hidden.
    /// </summary>
    private void MessageForm_Load(object sender, System.EventArgs e) {
        collapsedWidth = pnlWidth.Width;
        expandedWidth = this.Width;
        AppState.AddOpenForm(toUserId, this);
        CollapseFilePanel();
        llbSendFile.Visible = AppState.ImSettings.ImFileSend;
        llbScreen.Visible = AppState.ImSettings.ImScreenShot;
        // If the screenshot link is hidden, the send-file link moves right by the screenshot
        // link's width (65 at designer size). This lets it take the freed spot instead of leaving
        // a gap.
        if (llbSendFile.Visible && !llbScreen.Visible) {
            System.Drawing.Point pt = llbSendFile.Location;
            pt.X = pt.X + llbScreen.Width;
            llbSendFile.Location = pt;
        }

        if (startMinimized) {
            this.WindowState = System.Windows.Forms.FormWindowState.Minimized;
        }
    }
    /// <summary>
    /// Closing is cancelled if the user declines to abort running transfers. Otherwise those
    /// transfers get a cancel message and the form leaves AppState's open-form list.
    /// </summary>
    private void MessageForm_FormClosing(object sender, FormClosingEventArgs e) {
        if (!ConfirmCloseWithTransfers(true)) {
            e.Cancel = true;
            return;
        }
        AppState.RemoveOpenForm(toUserId);
    }
    /// <summary>
    /// Adds a header line with the sender and the time, then inserts the RTF body at the end. It
    /// does this by selecting the empty range at TextLength and assigning SelectedRtf, which keeps
    /// earlier formatting intact. UserInfo.Uid must parse as an int, or int.Parse throws before the
    /// log call.
    /// </summary>
    public void ShowIncomingMessage(cMsgInfoNew message) {
        FlashWindow(this.Handle, true);
        DateTime dtNow = DateTime.Now;
        string sToday = dtNow.ToString("yyyy-MM-dd");
        string sTime = dtNow.ToLongTimeString();
        string sTxt = message.MsgInfo.FromDisp + " " + sTime;
        rtxRec.AppendText(sTxt);
        rtxRec.AppendText(Environment.NewLine);
        rtxRec.Select(rtxRec.TextLength, 0);
        rtxRec.SelectedRtf = message.MsgInfo.Body;
        rtxRec.Update();
        rtxRec.ScrollToCaret();
        UpdateRecentContact(int.Parse(message.UserInfo.Uid));
        string sTo = message.UserInfo.UserLogin + "@" + message.UserInfo.Db;
        SaveMessageLog(message.MsgInfo.FromDisp, sTo, AppState.CurrentImUser.ImId, sToday, sTime, message.MsgInfo.Body);
    }
    /// <summary>
    /// Routes an incoming message by its SourceType. For file messages, SourceId is the transfer id
    /// chosen by the sender, except for data chunks, where it has the form total|id. Any other type
    /// is ignored here.
    /// </summary>
    public void DispatchMessage(cMsgInfoNew message) {
        // Receiver side of a file request. The window is restored so the prompt and the save
        // dialog can be seen. Answering No at either step sends Request_NO.
        if (message.MsgInfo.SourceType == CESEnum_ImQSourceType.EImQSourceTypeC2C_FileTransffer_Request) {
            this.WindowState = System.Windows.Forms.FormWindowState.Normal;
            FlashWindow(this.Handle, true);
            var iret = MessageBox.Show(UiTranslator.Translate("394", "是否接收文件？"), UiTranslator.Translate("14", "提示"), MessageBoxButtons.YesNo, MessageBoxIcon.Question);
            if (iret != System.Windows.Forms.DialogResult.Yes) {
                ReplyFileRequest(message.MsgInfo.SourceId, false);
                return;
            }
            SaveFileDialog m_saveFileDialog = new SaveFileDialog();
            m_saveFileDialog.FileName = message.MsgInfo.Body;
            // If GetFileExtend returns pdf, the filter becomes *.pdf|*.pdf. An empty extension
            // leaves the dialog's default filter.
            string sExt = Pubfunc.GetFileExtend(message.MsgInfo.Body, false, "");
            if (!string.IsNullOrEmpty(sExt)) {
                m_saveFileDialog.Filter = "*." + sExt + "|*." + sExt;
            }
            if (m_saveFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK) {
                if (m_saveFileDialog.FileName == null) {
                    return;
                }
            } else {
                ReplyFileRequest(message.MsgInfo.SourceId, false);
                return;
            }
            // The panel is added in the sending state before Request_OK goes out. Every arriving
            // chunk is dropped unless a panel with this id exists and is in the sending state.
            this.AddFileItem(m_saveFileDialog.FileName, MessageForm.FileSendState.sending, message.MsgInfo.SourceId);
            this.ReplyFileRequest(message.MsgInfo.SourceId, true);
            if (!filePanelExpanded) {
                ToggleFilePanel();
            }
            this.UpdateRecentContact(toUserId);
            return;
        }
        // Sender side: the peer accepted, so OnFileAccepted starts streaming the file.
        if (message.MsgInfo.SourceType == CESEnum_ImQSourceType.EImQSourceTypeC2C_FileTransffer_Request_OK) {
            this.OnFileAccepted(message.MsgInfo.SourceId);
            this.UpdateRecentContact(toUserId);
            return;
        }
        // The peer declined. cancelled is false, so the item reads as refused rather than
        // cancelled.
        if (message.MsgInfo.SourceType == CESEnum_ImQSourceType.EImQSourceTypeC2C_FileTransffer_Request_NO) {
            this.MarkRefused(message.MsgInfo.SourceId, false);
            return;
        }
        // A data chunk. The thread pauses 200 ms before handing it to ReceiveFileChunk, which runs
        // on the same thread that called DispatchMessage.
        if (message.MsgInfo.SourceType == CESEnum_ImQSourceType.EImQSourceTypeC2C_FileTransffer) {
            Thread.Sleep(200);
            this.ReceiveFileChunk(message);
            return;
        }
        // The peer aborted. The item is marked refuse, which also makes SendFileWorker stop at its
        // next loop check.
        if (message.MsgInfo.SourceType == CESEnum_ImQSourceType.EImQSourceTypeC2C_FileTransffer_Cancel) {
            this.CancelTransfer(message);
        }
    }
    /// <summary>
    /// Sending starts only from the willSend state. A repeated or late OK is ignored, whether the
    /// transfer is already sending, refused or done. An OK for an id with no panel is ignored too.
    /// </summary>
    private void OnFileAccepted(string sourceId) {
        Control ctl = pnlFile.Controls["pnlOne-" + sourceId];
        if (ctl == null) {
            return;
        }
        ctl = ctl.Controls["lblFileSendState-" + sourceId];
        MessageForm.FileSendState state = (MessageForm.FileSendState)int.Parse(ctl.Text);
        if (state != MessageForm.FileSendState.willSend) {
            return;
        }
        // The state flips to sending before the worker starts, because SendFileWorker exits at
        // once for any other state.
        ctl.Text = ((int)MessageForm.FileSendState.sending).ToString();
        try {
            ctl = pnlFile.Controls["pnlOne-" + sourceId];
            ctl = ctl.Controls["lblFilePath-" + sourceId];
            string path = ctl.Text;
            if (!System.IO.File.Exists(path)) {
                MessageHelper.ReportError(this, -1, UiTranslator.Translate("395", "文件不存在"), "");
                return;
            }
            // The worker receives the hidden path label itself and recovers the id from the
            // label's name. This means the id must not contain '-', or Split('-')[1] would cut it
            // short.
            ParameterizedThreadStart ts = new ParameterizedThreadStart(this.SendFileWorker);
            Thread thd = new Thread(ts);
            thd.IsBackground = true;
            thd.Start(ctl);
        } catch (Exception ex) {
            MessageHelper.ReportError(this, -1, "error in AcceptRecFile():" + ex.Message, "");
        }
    }
    /// <summary>
    /// Background sender that reads the file in 1 MiB blocks and sends each block as Base64 with
    /// SourceId set to length|id; a 3 MiB file, for example, goes out as three chunks. Before each
    /// block it looks up the panel again, so removing the item or any state other than sending ends
    /// the loop. At end of file it sets succ and shows the Open link.
    /// </summary>
    private void SendFileWorker(object state) {
        Label lblPath = (Label)state;
        string path = lblPath.Text;
        string name = lblPath.Name;
        string sourceId = name.Split('-')[1];
        FileStream fs;
        try {
            // If the file cannot be opened, the exception message is shown in the item and no
            // chunk is sent.
            fs = new FileStream(path, FileMode.Open, FileAccess.Read);
        } catch (Exception ex) {
            this.SetProgressText(sourceId, ex.Message);
            return;
        }
        try {
            long top = fs.Length;
            byte[] buff = new byte[1048576];
            long current = 0;
            while (true) {
                Control pnlOne = pnlFile.Controls["pnlOne-" + sourceId];
                if (pnlOne == null) {
                    if (receivedBytes.ContainsKey(sourceId)) {
                        receivedBytes.Remove(sourceId);
                    }
                    return;
                }
                Control lblState = pnlOne.Controls["lblFileSendState-" + sourceId];
                MessageForm.FileSendState fileState = (MessageForm.FileSendState)int.Parse(lblState.Text);
                if (fileState != MessageForm.FileSendState.sending) {
                    this.SetProgressText(sourceId, UiTranslator.Translate("396", "对方已取消"));
                    if (receivedBytes.ContainsKey(sourceId)) {
                        receivedBytes.Remove(sourceId);
                    }
                    return;
                }

                // A read of 0 bytes means end of file. The last block is usually shorter than the
                // buffer, so only readcount bytes are encoded.
                int readcount = fs.Read(buff, 0, buff.Length);
                if (readcount == 0) {
                    break;
                }
                current += readcount;
                cMsgInfoNew message = new cMsgInfoNew();
                message.MsgInfo.ESop = CESEnum_IMesop.ESopProxytoc;
                message.MsgInfo.Body = System.Convert.ToBase64String(buff, 0, readcount);
                // The total length travels with every chunk, so the receiver can tell when it has
                // everything without a separate end message.
                message.MsgInfo.SourceId = top.ToString() + "|" + sourceId;
                message.MsgInfo.SourceType = CESEnum_ImQSourceType.EImQSourceTypeC2C_FileTransffer;
                message.UserInfo.ToJid = String.Concat(toUserId, ":", AppState.ConnectionState.db).ToLower();
                message.UserInfo.Uid = AppState.CurrentUser.Id.ToString();
                message.UserInfo.UserName = AppState.CurrentUser.Name;
                message.UserInfo.UserLogin = AppState.CurrentUser.Login;
                message.UserInfo.Db = AppState.ConnectionState.db;
                AppState.ImSocket.Send(message.ToXml());
                // Progress is based on bytes sent. For example, after the second of three 1 MiB
                // blocks it shows 2MB/3MB at 66%.
                UpdateProgress(sourceId, current, top);

            }
            SetFileState(sourceId, MessageForm.FileSendState.succ);
            this.ShowOpenLink(sourceId);
        } finally {
            if (fs != null) {
                fs.Dispose();
            }
        }
    }
    /// <summary>
    /// Shared by refusal and cancellation. It sets the state to refuse, turns the file name red and
    /// writes the reason. It does nothing if the item has already been removed.
    /// </summary>
    private void MarkRefused(string sourceId, bool cancelled) {
        Control ctl = pnlFile.Controls["pnlOne-" + sourceId];
        if (ctl == null) {
            return;
        }
        ctl = pnlFile.Controls["pnlOne-" + sourceId].Controls["lblFileSendState-" + sourceId];
        ctl.Text = ((int)MessageForm.FileSendState.refuse).ToString();
        ctl = pnlFile.Controls["pnlOne-" + sourceId].Controls["lblFileName-" + sourceId];
        ctl.ForeColor = System.Drawing.Color.Red;
        ctl = pnlFile.Controls["pnlOne-" + sourceId].Controls["lblProgressDesc-" + sourceId];
        if (cancelled) {
            ctl.Text = UiTranslator.Translate("396", "对方已取消");
        } else {
            ctl.Text = UiTranslator.Translate("397", "对方拒绝接收");
        }
    }
    /// <summary>
    /// Handles one received chunk: it appends the decoded bytes to the path stored in the item and
    /// counts them in receivedBytes until the total from SourceId is reached. For example, a total
    /// of 2500000 might arrive as 1048576, 1048576 and 402848 bytes. After the third append the
    /// count equals 2500000, so the entry is dropped and the item is marked succ.
    /// </summary>
    private void ReceiveFileChunk(object state) {
        cMsgInfoNew message = (cMsgInfoNew)state;
        string sourceId = message.MsgInfo.SourceId;
        var splits = sourceId.Split('|');
        long top = Int64.Parse(splits[0]);
        string filesign = splits[1];
        Control pnlOne = pnlFile.Controls["pnlOne-" + filesign];
        if (pnlOne == null) {
            if (receivedBytes.ContainsKey(filesign)) {
                receivedBytes.Remove(filesign);
            }
            return;
        }
        Control ctl = pnlOne.Controls["lblFileSendState-" + filesign];
        MessageForm.FileSendState fileState = (MessageForm.FileSendState)int.Parse(ctl.Text);
        // If the panel is not in the sending state (for example, refused after a cancel), the
        // chunk is discarded and the partial count is forgotten.
        if (fileState != MessageForm.FileSendState.sending) {
            this.SetProgressText(filesign, UiTranslator.Translate("396", "对方已取消"));
            if (receivedBytes.ContainsKey(filesign)) {
                receivedBytes.Remove(filesign);
            }
            return;
        }
        ctl = pnlOne.Controls["lblFilePath-" + filesign];
        string path = ctl.Text;
        long received;
        // The first chunk for an id starts the count at 0 and deletes any existing file, so the
        // appends start from an empty file.
        if (receivedBytes.ContainsKey(filesign)) {
            received = receivedBytes[filesign];
        } else {
            received = 0;
            receivedBytes.Add(filesign, received);
            //为了支多客户端，文件接收方默认为第一次接收时重写新文件
            //清空文件
            if (System.IO.File.Exists(path)) {
                System.IO.File.Delete(path);
            }
        }
        byte[] buff = System.Convert.FromBase64String(message.MsgInfo.Body);
        FileStream fs = null;
        try {
            //尝试重新打开锁定的文件
            for (int i = 1; i <= 50; i++) {
                try {
                    fs = new FileStream(path, FileMode.Append, FileAccess.Write);
                    break;
                } catch (Exception ee) {
                    if (i == 50) {
                        throw ee;
                    } else {
                        Thread.Sleep(200);//等待200ms
                    }
                }
            }
        } catch (Exception ex) {
            MessageHelper.ReportError(this, -1, "error in RecFile():" + ex.Message, "");
            return;
        }
        using (fs) {
            fs.Write(buff, 0, buff.Length);
            received += buff.Length;
            // Completion is judged only by comparing the byte count with the sender's total. Using
            // >= means the transfer also ends if more bytes arrive than were announced.
            if (received >= top) {
                receivedBytes.Remove(filesign);
                this.SetFileState(filesign, MessageForm.FileSendState.succ);
                this.ShowOpenLink(filesign);
            } else {
                receivedBytes[filesign] = received;
            }
            this.UpdateProgress(filesign, received, top);
        }
    }
    /// <summary>
    /// The cancel message carries the plain transfer id, not the total|id form that chunks use.
    /// </summary>
    private void CancelTransfer(cMsgInfoNew message) {
        this.CancelTransfer(message.MsgInfo.SourceId);
    }
    /// <summary>
    /// Ignores ids that have no panel. Otherwise it shows the item as cancelled by the peer.
    /// </summary>
    private void CancelTransfer(string sourceId) {
        Control pnlOne = pnlFile.Controls["pnlOne-" + sourceId];
        if (pnlOne == null) {
            return;
        }
        this.MarkRefused(sourceId, true);
    }
    /// <summary>
    /// True if any item is in the sending state; willSend items still waiting for an answer do not
    /// count. Every child of pnlFile is assumed to be a transfer panel named pnlOne-id.
    /// </summary>
    public bool IsFileSending() {
        if (pnlFile.Controls.Count == 0) {
            return false;
        }
        foreach (Control pnlOne in pnlFile.Controls) {
            string name = pnlOne.Name;
            string sourceId = name.Split('-')[1];
            Control lblState = pnlOne.Controls["lblFileSendState-" + sourceId];
            MessageForm.FileSendState fileState = (MessageForm.FileSendState)int.Parse(lblState.Text);
            if (fileState == MessageForm.FileSendState.sending) {
                return true;
            }
        }
        return false;
    }
    /// <summary>
    /// Returns false only when ask is true and the user answers No. Otherwise it sends a cancel for
    /// each item in the sending state and returns true. The local item states are left unchanged.
    /// </summary>
    public bool ConfirmCloseWithTransfers(bool ask) {
        if (!this.IsFileSending()) {
            return true;
        }
        if (ask) {
            DialogResult dr = MessageBox.Show("您确定要中断文件传送吗？", "提示信息", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
            if (dr == System.Windows.Forms.DialogResult.No) {
                return false;
            }
        }

        foreach (Control pnlOne in pnlFile.Controls) {
            string name = pnlOne.Name;
            string sourceId = name.Split('-')[1];
            Control lblState = pnlOne.Controls["lblFileSendState-" + sourceId];
            MessageForm.FileSendState fileState = (MessageForm.FileSendState)int.Parse(lblState.Text);
            if (fileState == MessageForm.FileSendState.sending) {
                SendFileCancel(sourceId);
            }
        }
        return true;
    }
    /// <summary>
    /// Hover shows picleftA or picrightA, and leaving shows picleftInA or picrightInA. The choice
    /// between left and right depends on filePanelExpanded.
    /// </summary>
    private void pic_MouseHover(object sender, System.EventArgs e) {
        Image img = null;
        if (filePanelExpanded) {
            img = picleftA.Image;
        } else {
            img = picrightA.Image;
        }
        pic.Image = img;
    }
    private void pic_MouseLeave(object sender, System.EventArgs e) {
        Image img = null;
        if (filePanelExpanded) {
            img = picleftInA.Image;
        } else {
            img = picrightInA.Image;
        }
        pic.Image = img;
    }
    private void pic_Click(object sender, System.EventArgs e) {
        this.ToggleFilePanel();
    }
    private void ToggleFilePanel() {
        if (filePanelExpanded) {
            CollapseFilePanel();
            return;
        }
        ExpandFilePanel();
    }
    /// <summary>
    /// Widening the client area reveals pnlFile, which the designer places at x 516, just past the
    /// 512 collapsed width.
    /// </summary>
    private void ExpandFilePanel() {
        this.ClientSize = new System.Drawing.Size(expandedWidth, this.ClientSize.Height);
        filePanelExpanded = true;
        Image img = picleftInA.Image;
        pic.Image = img;
    }
    private void CollapseFilePanel() {
        this.ClientSize = new System.Drawing.Size(collapsedWidth, this.ClientSize.Height);
        filePanelExpanded = false;
        Image img = picrightInA.Image;
        pic.Image = img;
    }
    private void btnClose_Click(object sender, System.EventArgs e) {
        this.Close();
    }
    /// <summary>
    /// Sends the whole RTF of the input box to this window's peer and echoes it in the history.
    /// </summary>
    private void btnSend_Click(object sender, System.EventArgs e) {
        SendChatMessage(rtxSend.Rtf, null, true);
    }
    /// <summary>
    /// Builds and sends one chat message. A null user means this window's peer; a non-null user is
    /// a forward target whose login is built as login@db. The sender shown is DispName, or Name
    /// when DispName is empty. The input box is cleared at the end in every case, which is why
    /// mForward_Click saves and restores the draft.
    /// </summary>
    private void SendChatMessage(string body, ESUser user, bool showLocal = true) {
        // Nothing is sent for a null or empty body.
        if (string.IsNullOrEmpty(body)) {
            return;
        }
        string spRelName = string.IsNullOrEmpty(AppState.CurrentUser.DispName) ? AppState.CurrentUser.Name : AppState.CurrentUser.DispName;
        var tooid = toUserId;
        string toLogin = toUserLogin;
        if (user != null) {
            tooid = user.Id;
            toLogin = user.Login + "@" + AppState.ConnectionState.db;
        }
        cMsgInfoNew message = new cMsgInfoNew();
        message.MsgInfo.ESop = CESEnum_IMesop.ESopProxytoc;
        message.MsgInfo.Body = body;
        message.MsgInfo.FromDisp = spRelName;
        message.MsgInfo.SourceType = CESEnum_ImQSourceType.EImQSourceTypeC2C_Message;
        message.UserInfo.ToJid = String.Concat(tooid, ":", AppState.ConnectionState.db).ToLower();
        message.UserInfo.Uid = AppState.CurrentUser.Id.ToString();
        message.UserInfo.UserName = AppState.CurrentUser.Name;
        message.UserInfo.UserLogin = AppState.CurrentUser.Login;
        message.UserInfo.Db = AppState.ConnectionState.db;
        AppState.ImSocket.Send(message.ToXml());
        DateTime dtNow = DateTime.Now;
        string sToday = dtNow.ToString("yyyy-MM-dd");
        string sTime = dtNow.ToLongTimeString();

        if (showLocal) {
            string sTxt = AppState.CurrentUser.DispName + " " + sTime;
            rtxRec.AppendText(sTxt);
            rtxRec.AppendText(Environment.NewLine);
            rtxRec.Select(rtxRec.TextLength, 0);
            rtxRec.SelectedRtf = body;
            rtxRec.Update();
            rtxRec.ScrollToCaret();
        }
        UpdateRecentContact(tooid);
        SaveMessageLog(spRelName, AppState.CurrentImUser.ImId, toLogin, sToday, sTime, body);
        rtxSend.Text = "";
    }
    /// <summary>
    /// Records the contact in two places: the persisted settings for this server and IM user, and
    /// the client's recent list.
    /// </summary>
    private void UpdateRecentContact(int uid) {
        SettingsStore.SetRecent2(AppState.ConnectionState.server, AppState.CurrentImUser.ImId, uid.ToString());
        AppState.CurrentClient.AddRecentContact(uid);
    }
    private void SaveMessageLog(string fromDisp, string fromLogin, string toLogin, string date, string time, string body) {
        if (AppState.IsShuttingDown) {
            AppState.CurrentScreen.InsertMessage(AppState.CurrentImUser.ImId, fromDisp, fromLogin, toLogin, date, time, body);
        }
    }
    /// <summary>
    /// Starts a send. The item is created as willSend with a new id, and that id travels in the
    /// request so the peer's OK, NO, chunks and cancels can find the same panel.
    /// </summary>
    private void llbSendFile_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) {
        OpenFileDialog dialog = new OpenFileDialog();
        if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK) {
            if (String.IsNullOrEmpty(dialog.FileName)) {
                return;
            }

            if (!filePanelExpanded) {
                ToggleFilePanel();
            }
            string sourceId = AddFileItem(dialog.FileName, MessageForm.FileSendState.willSend);
            SendFileRequest(sourceId, dialog.FileName);
        }
    }
    /// <summary>
    /// Body is set to GetPureFileName of the chosen path, which the receiver offers as the default
    /// save name. sExt is filled by ref but is not sent.
    /// </summary>
    private void SendFileRequest(string sourceId, string name) {
        string sExt = "";
        string sFileName = Pubfunc.GetPureFileName(name, ref sExt);
        cMsgInfoNew message = new cMsgInfoNew();
        message.MsgInfo.ESop = CESEnum_IMesop.ESopProxytoc;
        message.MsgInfo.Body = sFileName;
        message.MsgInfo.SourceId = sourceId;
        message.MsgInfo.SourceType = CESEnum_ImQSourceType.EImQSourceTypeC2C_FileTransffer_Request;
        message.UserInfo.ToJid = String.Concat(toUserId, ":", AppState.ConnectionState.db).ToLower();
        message.UserInfo.Uid = AppState.CurrentUser.Id.ToString();
        message.UserInfo.UserName = AppState.CurrentUser.Name;
        message.UserInfo.UserLogin = AppState.CurrentUser.Login;
        message.UserInfo.Db = AppState.ConnectionState.db;
        AppState.ImSocket.Send(message.ToXml());
    }
    /// <summary>
    /// accept chooses between Request_OK and Request_NO. The id is echoed back unchanged so the
    /// sender can find its item.
    /// </summary>
    private void ReplyFileRequest(string sourceId, bool accept) {
        cMsgInfoNew reply = new cMsgInfoNew();
        reply.MsgInfo.ESop = CESEnum_IMesop.ESopProxytoc;
        reply.MsgInfo.SourceId = sourceId;
        reply.MsgInfo.SourceType = accept ? CESEnum_ImQSourceType.EImQSourceTypeC2C_FileTransffer_Request_OK : CESEnum_ImQSourceType.EImQSourceTypeC2C_FileTransffer_Request_NO;
        reply.UserInfo.ToJid = String.Concat(toUserId, ":", AppState.ConnectionState.db).ToLower();
        reply.UserInfo.Uid = AppState.CurrentUser.Id.ToString();
        reply.UserInfo.UserName = AppState.CurrentUser.Name;
        reply.UserInfo.UserLogin = AppState.CurrentUser.Login;
        reply.UserInfo.Db = AppState.ConnectionState.db;
        AppState.ImSocket.Send(reply.ToXml());
    }
    /// <summary>
    /// Builds a transfer panel whose children are named prefix-id and adds it to pnlFile. The
    /// sending side gets a new id from Pubfunc.RandomNumber(10); the receiving side reuses the
    /// sender's id. Hidden labels hold the path and the state as integer text, for example 1 for
    /// willSend. Returns the id.
    /// </summary>
    private string AddFileItem(string path, MessageForm.FileSendState state, string sourceId = "") {
        string id;
        if (string.IsNullOrEmpty(sourceId)) {
            id = Pubfunc.RandomNumber(10);
        } else {
            id = sourceId;
        }
        ProgressBar prg =new ProgressBar();
        prg.Location = ScaledPoint(4, 39);
        prg.Name = "prg-" + id;
        prg.Size = ScaledSize(234, 19);
        Label lblFileName =new Label();
        lblFileName.AutoSize = false;
        lblFileName.Location = ScaledPoint(3, 17);
        lblFileName.Name = "lblFileName-" + id;
        lblFileName.Size = ScaledSize(203, 12);
        string ext = "";
        lblFileName.Text = Pubfunc.GetPureFileName(path, ref ext);
        Label lblFilePath =new Label();
        lblFilePath.Name = "lblFilePath-" + id;
        lblFilePath.Text = path;
        lblFilePath.Visible = false;
        PictureBox picClose =new PictureBox();
        picClose.Location = ScaledPoint(212, 7);
        picClose.Name = "picClose-" + id;
        picClose.Size = ScaledSize(26, 26);
        picClose.Image = picCloseIcon.Image;
        picClose.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
        picClose.Click += new EventHandler(this.picClose_Click);
        picClose.MouseHover += new EventHandler(this.picClose_MouseHover);
        picClose.MouseLeave += new EventHandler(this.picClose_MouseLeave);

        Label lblProgressDesc = new Label();
        lblProgressDesc.AutoSize = false;
        lblProgressDesc.Location = ScaledPoint(3, 71);
        lblProgressDesc.Name = "lblProgressDesc-" + id;
        lblProgressDesc.Size = ScaledSize(234, 12);
        lblProgressDesc.Text = UiTranslator.Translate("398", "正在准备传送...");
        PictureBox picTop =new PictureBox();
        picTop.Location = ScaledPoint(4, 4);
        picTop.Name = "picTop-" + id;
        picTop.Size = ScaledSize(234, 2);
        picTop.Image = picftpTopBar.Image;
        picTop.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
        LinkLabel llbOpen = new LinkLabel();
        llbOpen.Location = ScaledPoint(180, 96);
        llbOpen.Name = "llbOpen-" + id;
        llbOpen.Size = ScaledSize(40, 12);
        llbOpen.Text = UiTranslator.Translate("399", "打开");
        llbOpen.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
        llbOpen.Visible = false;
        llbOpen.LinkClicked += new LinkLabelLinkClickedEventHandler(this.llbOpen_LinkClicked);
        Label lblFileSendState =new Label();
        lblFileSendState.Name = "lblFileSendState-" + id;
        lblFileSendState.Text = ((int)state).ToString();
        lblFileSendState.Visible = false;

        // Items stack by count. The third item (count 2) goes at y 252 before DPI scaling, which
        // becomes 315 at a scale of 1.25.
        int count = pnlFile.Controls.Count;
        var loc = ScaledPoint(4, count * fileItemHeight);
        Panel pnlOne = new Panel();
        pnlOne.Controls.Add(prg);
        pnlOne.Controls.Add(lblFileName);
        pnlOne.Controls.Add(lblFilePath);
        pnlOne.Controls.Add(picClose);
        pnlOne.Controls.Add(lblProgressDesc);
        pnlOne.Controls.Add(picTop);
        pnlOne.Controls.Add(llbOpen);
        pnlOne.Controls.Add(lblFileSendState);
        pnlOne.Location = new System.Drawing.Point(loc.X, loc.Y);
        pnlOne.Name = "pnlOne-" + id;
        pnlOne.Size = ScaledSize(241, 120);
        pnlFile.Controls.Add(pnlOne);
        return id;
    }
    private void picClose_MouseHover(object sender, System.EventArgs e) {
        PictureBox box = (PictureBox)sender;
        box.Image = picCloseIcon.Image;
    }
    private void picClose_MouseLeave(object sender, System.EventArgs e) {
        PictureBox box = (PictureBox)sender;
        box.Image = picCloseIcon0.Image;
    }
    /// <summary>
    /// Recovers the id from the close icon's name, picClose-id.
    /// </summary>
    private void picClose_Click(object sender, System.EventArgs e) {
        string name = ((PictureBox)sender).Name;
        string uuidfile = name.Split('-')[1];
        this.RemoveFileItem(uuidfile);
    }
    /// <summary>
    /// For an active item (willSend or sending), the user must confirm and a cancel is sent first;
    /// declining keeps the item. The item must exist, because its state label is read without a
    /// null check. The loop walks back from the last panel, moving each later panel up by one
    /// scaled item height, then removes the target so the list stays packed.
    /// </summary>
    private void RemoveFileItem(string sourceId) {
        var ctl = pnlFile.Controls["pnlOne-" + sourceId].Controls["lblFileSendState-" + sourceId];
        MessageForm.FileSendState state = (MessageForm.FileSendState)int.Parse(ctl.Text);
        if (state == MessageForm.FileSendState.willSend || state == MessageForm.FileSendState.sending) {
            ctl = pnlFile.Controls["pnlOne-" + sourceId].Controls["lblFileName-" + sourceId];
            string prompt = UiTranslator.Translate("400", "您确定中断文件 @ 的传输？");
            DialogResult dr = MessageBox.Show(UiTranslator.ReplacePlaceholders(prompt, new string[] { ctl.Text }), UiTranslator.Translate("14", "提示"), MessageBoxButtons.YesNo, MessageBoxIcon.Question);
            if (dr != System.Windows.Forms.DialogResult.Yes) {
                return;
            }
            this.SendFileCancel(sourceId);
        }
        for (int i = pnlFile.Controls.Count - 1; i >= 0; i--) {
            ctl = pnlFile.Controls[i];
            if (ctl.Name == "pnlOne-" + sourceId) {
                pnlFile.Controls.RemoveByKey("pnlOne-" + sourceId);
                return;
            }
            ctl.Location = new System.Drawing.Point(ctl.Location.X, ctl.Location.Y - Convert.ToInt32(fileItemHeight * UiTranslator.DpiScale));
        }
    }
    /// <summary>
    /// Tells the peer to drop transfer sourceId. The local item state is not changed here.
    /// </summary>
    private void SendFileCancel(string sourceId) {
        cMsgInfoNew message = new cMsgInfoNew();
        message.MsgInfo.ESop = CESEnum_IMesop.ESopProxytoc;
        message.MsgInfo.SourceId = sourceId;
        message.MsgInfo.SourceType = CESEnum_ImQSourceType.EImQSourceTypeC2C_FileTransffer_Cancel;
        message.UserInfo.ToJid = String.Concat(toUserId, ":", AppState.ConnectionState.db).ToLower();
        message.UserInfo.Uid = AppState.CurrentUser.Id.ToString();
        message.UserInfo.UserName = AppState.CurrentUser.Name;
        message.UserInfo.UserLogin = AppState.CurrentUser.Login;
        message.UserInfo.Db = AppState.ConnectionState.db;
        AppState.ImSocket.Send(message.ToXml());
    }
    /// <summary>
    /// Opens the stored path with its associated program through Process.Start. Any failure is
    /// ignored.
    /// </summary>
    private void llbOpen_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) {
        string name = ((LinkLabel)sender).Name;
        string uuidfile = name.Split('-')[1];
        Control lblPath = pnlFile.Controls["pnlOne-" + uuidfile].Controls["lblFilePath-" + uuidfile];
        try {
            Process.Start(lblPath.Text);
        } catch (Exception) {
        }
    }
    /// <summary>
    /// Runs on the UI thread, calling itself again through Invoke when called from a worker. The
    /// percent is floored and capped at 100; for example, 524288 of 1048576 gives 50. At 100 the
    /// bar is hidden. Any exception, including one from a missing child control, is swallowed.
    /// </summary>
    private void UpdateProgress(string sourceId, long current, long total) {
        try {
            if (this.InvokeRequired) {
                FileProgressHandler d = new FileProgressHandler(this.UpdateProgress);
                this.Invoke(d, new object[] { sourceId, current, total });
            } else {
                Control ctl = pnlFile.Controls["pnlOne-" + sourceId];
                if (ctl == null) {
                    return;
                }
                ProgressBar prg = (ProgressBar)ctl.Controls["prg-" + sourceId];
                double percent = current * 1.0 / total * 100;
                int value = (int)Math.Floor(Convert.ToDouble(percent.ToString()));
                prg.Value = value > 100 ? 100 : value;
                if (prg.Value == 100) {
                    prg.Hide();
                }
                ctl = pnlFile.Controls["pnlOne-" + sourceId].Controls["lblProgressDesc-" + sourceId];
                ctl.Text = UiTranslator.Translate("401", "接收文件") + " " + FormatSize(current) + "/" + FormatSize(total);
            }
        } catch (Exception) {
        }
    }
    /// <summary>
    /// Divides by 1024 while the integer quotient is non-zero, then prints up to two decimals. For
    /// example, 1536 gives 1.5KB and 1048576 gives 1MB. Exactly 1024 fails the &gt; 1024 test and
    /// prints 1024B.
    /// </summary>
    private string FormatSize(long size) {
        string[] units = new string[5] {
                    "B",
                    "KB",
                    "MB",
                    "GB",
                    "TB"
                };
        int index = 0;
        double value = size;
        if (size > 1024) {
            index = 0;
            while (size / 1024 > 0) {
                value = size / 1024.0;
                ++index;
                size /= 1024;
            }
        }
        return String.Format("{0:0.##}{1}", value, units[index]);
    }
    /// <summary>
    /// Invoke wrapper for the progress text. A missing item is ignored.
    /// </summary>
    private void SetProgressText(string sourceId, string text) {
        if (this.InvokeRequired) {
            FileTextHandler d = new FileTextHandler(this.SetProgressText);
            this.Invoke(d, new object[] { sourceId, text });
        } else {
            Control ctl = pnlFile.Controls["pnlOne-" + sourceId];
            if (ctl == null) {
                return;
            }
            ctl = pnlFile.Controls["pnlOne-" + sourceId].Controls["lblProgressDesc-" + sourceId];
            ctl.Text = text;
        }
    }
    /// <summary>
    /// Invoke wrapper that stores the state as integer text in the hidden label, for example 4 for
    /// succ.
    /// </summary>
    private void SetFileState(string sourceId, MessageForm.FileSendState state) {
        if (this.InvokeRequired) {
            FileStateHandler d = new FileStateHandler(this.SetFileState);
            this.Invoke(d, new object[] { sourceId, state });
        } else {
            Control ctl = pnlFile.Controls["pnlOne-" + sourceId];
            if (ctl == null) {
                return;
            }
            ctl = ctl.Controls["lblFileSendState-" + sourceId];
            ctl.Text = ((int)state).ToString();
        }
    }
    /// <summary>
    /// Invoke wrapper that reveals the Open link once the file is complete. A missing item is
    /// ignored.
    /// </summary>
    private void ShowOpenLink(string sourceId) {
        if (this.InvokeRequired) {
            FileOpenHandler d = new FileOpenHandler(this.ShowOpenLink);
            this.Invoke(d, new object[] { sourceId });
        } else {
            Control pnlOne = pnlFile.Controls["pnlOne-" + sourceId];
            if (pnlOne == null) {
                return;
            }
            Control link = pnlOne.Controls["llbOpen-" + sourceId];
            link.Visible = true;
        }
    }
    /// <summary>
    /// Multiplies by UiTranslator.DpiScale and rounds with Convert.ToInt32. For example, 234 at
    /// 1.25 gives 292.5, which rounds to the even value 292.
    /// </summary>
    private Size ScaledSize(int width, int height) {
        Size size = new System.Drawing.Size(Convert.ToInt32(width * UiTranslator.DpiScale), Convert.ToInt32(height * UiTranslator.DpiScale));
        return size;
    }
    private System.Drawing.Point ScaledPoint(int x, int y) {
        System.Drawing.Point pt = new System.Drawing.Point(Convert.ToInt32(x * UiTranslator.DpiScale), Convert.ToInt32(y * UiTranslator.DpiScale));
        return pt;
    }
    private void llbScreen_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) {
        this.CaptureScreen();
    }
    /// <summary>
    /// Hides this window and waits 200 ms before copying. It then copies the first screen in
    /// AllScreens into a bitmap and passes it to ScreenCaptureForm. On OK the clipboard is pasted
    /// into the input box, and the window is shown again either way.
    /// </summary>
    private void CaptureScreen() {
        this.Hide();
        Thread.Sleep(200);
        Image screenShot;
        Graphics g;
        IntPtr dc1;
        ScreenCaptureForm captureForm;
        System.Drawing.Rectangle screenBounds = Screen.AllScreens[0].Bounds;
        screenShot = new Bitmap(screenBounds.Width, Screen.AllScreens[0].Bounds.Height);
        g = Graphics.FromImage(screenShot);
        g.CopyFromScreen(new System.Drawing.Point(0, 0), new System.Drawing.Point(0, 0), Screen.AllScreens[0].Bounds.Size);
        dc1 = g.GetHdc();
        g.ReleaseHdc(dc1);
        captureForm = new ScreenCaptureForm();
        if (captureForm.ShowCapture(screenShot) == System.Windows.Forms.DialogResult.OK) {
            rtxSend.Paste();
        }

        this.Show();
    }
    private void llbMsgLog_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) {
        ShellActions.OpenChatWindow(toUserId);
    }
    /// <summary>
    /// Enter without Ctrl sends when AppState.IsLoggedIn is true, and Ctrl+Enter sends when it is
    /// false. In all other cases the key is left to the text box.
    /// </summary>
    private void rtxSend_KeyDown(object sender, KeyEventArgs e) {
        if (e.KeyCode == System.Windows.Forms.Keys.Return && !e.Control) {
            if (AppState.IsLoggedIn) {
                e.Handled = true;
                SendChatMessage(rtxSend.Rtf, null, true);
                return;
            }
        } else if (e.KeyCode == System.Windows.Forms.Keys.Return && e.Control && !AppState.IsLoggedIn) {
            e.Handled = true;
            SendChatMessage(rtxSend.Rtf, null, true);
        }
    }
    /// <summary>
    /// Ctrl+Alt+A opens the screenshot tool. KeyPreview is on, so the form sees this key before the
    /// focused control does.
    /// </summary>
    private void MessageForm_KeyDown(object sender, KeyEventArgs e) {
        if (e.KeyCode == System.Windows.Forms.Keys.A && e.Control && e.Alt) {
            this.CaptureScreen();
        }
    }
    /// <summary>
    /// Forwards the selected part of the history to chosen contacts. The selection is loaded into
    /// rtxSend so it becomes a full RTF document, then sent to each user; it is echoed in the
    /// history only for this window's peer. A non-empty draft is then put back with the caret at
    /// its end.
    /// </summary>
    private void mForward_Click(object sender, System.EventArgs e) {
        ESUsers allUsers = AppState.CurrentClient.Users;
        ESUsers selected = new ESUsers();
        frmPub_SelContacts picker = new frmPub_SelContacts();
        if (picker.ShowAndReturn(allUsers, ref selected) == System.Windows.Forms.DialogResult.OK) {
            if (selected.Count == 0) {
                return;
            }
            string current = rtxSend.Rtf;
            rtxSend.Text = "";
            rtxSend.Rtf = rtxRec.SelectedRtf;
            string forward = rtxSend.Rtf;
            foreach (ESUser user in selected) {
                SendChatMessage(forward, user, user.Id == toUserId);
            }
            if (!string.IsNullOrEmpty(current)) {
                rtxSend.Text = "";
                rtxSend.Rtf = current;
                rtxSend.Select(rtxSend.TextLength, 0);
                rtxSend.Update();
                rtxSend.ScrollToCaret();
            }
        }
    }
    /// <summary>
    /// Blocks the menu, and with it Forward, when nothing is selected in the history.
    /// </summary>
    private void contextMenu_Opening(object sender, System.ComponentModel.CancelEventArgs e) {
        if (rtxRec.SelectedText.Length == 0) {
            e.Cancel = true;
        }
    }
    protected override void Dispose(bool disposing) {
        if (disposing && (components != null)) {
            components.Dispose();
        }
        base.Dispose(disposing);
    }
    /// <summary>
    /// Designer layout. pnlWidth is an invisible strip whose 512 width sets the collapsed width.
    /// The arrow, close-icon and top-bar picture boxes serve as image sources for pic and for each
    /// transfer item.
    /// </summary>
    private void InitializeComponent() {
        this.components = new System.ComponentModel.Container();
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MessageForm));
        this.pnlFile = new System.Windows.Forms.Panel();
        this.pic = new System.Windows.Forms.PictureBox();
        this.rtxSend = new System.Windows.Forms.RichTextBox();
        this.rtxRec = new System.Windows.Forms.RichTextBox();
        this.contextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
        this.mForward = new System.Windows.Forms.ToolStripMenuItem();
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
        this.contextMenu.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.picleftA)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picrightA)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picleftInA)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picrightInA)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picCloseIcon)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picCloseIcon0)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.picftpTopBar)).BeginInit();
        this.SuspendLayout();
        // 
        // pnlFile
        // 
        this.pnlFile.AutoScroll = true;
        this.pnlFile.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
        this.pnlFile.Location = new System.Drawing.Point(516, 34);
        this.pnlFile.Name = "pnlFile";
        this.pnlFile.Size = new System.Drawing.Size(267, 439);
        this.pnlFile.TabIndex = 8;
        // 
        // pic
        // 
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
        // 
        // rtxSend
        // 
        this.rtxSend.EnableAutoDragDrop = true;
        this.rtxSend.Location = new System.Drawing.Point(12, 315);
        this.rtxSend.Name = "rtxSend";
        this.rtxSend.Size = new System.Drawing.Size(457, 158);
        this.rtxSend.TabIndex = 6;
        this.rtxSend.Text = "";
        this.rtxSend.KeyDown += new System.Windows.Forms.KeyEventHandler(this.rtxSend_KeyDown);
        // 
        // rtxRec
        // 
        this.rtxRec.ContextMenuStrip = this.contextMenu;
        this.rtxRec.HideSelection = false;
        this.rtxRec.Location = new System.Drawing.Point(12, 34);
        this.rtxRec.Name = "rtxRec";
        this.rtxRec.ReadOnly = true;
        this.rtxRec.Size = new System.Drawing.Size(457, 250);
        this.rtxRec.TabIndex = 5;
        this.rtxRec.Text = "";
        // 
        // ContextMenu
        // 
        this.contextMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mForward});
        this.contextMenu.Name = "ContextMenu";
        this.contextMenu.Size = new System.Drawing.Size(153, 48);
        this.contextMenu.Opening += new System.ComponentModel.CancelEventHandler(this.contextMenu_Opening);
        // 
        // mForward
        // 
        this.mForward.Name = "mForward";
        this.mForward.Size = new System.Drawing.Size(152, 22);
        this.mForward.Tag = "419";
        this.mForward.Text = "转发";
        this.mForward.Click += new System.EventHandler(this.mForward_Click);
        // 
        // llbScreen
        // 
        this.llbScreen.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
        this.llbScreen.Location = new System.Drawing.Point(404, 292);
        this.llbScreen.Name = "llbScreen";
        this.llbScreen.Size = new System.Drawing.Size(65, 12);
        this.llbScreen.TabIndex = 4;
        this.llbScreen.TabStop = true;
        this.llbScreen.Tag = "330";
        this.llbScreen.Text = "屏幕截图";
        this.llbScreen.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbScreen_LinkClicked);
        // 
        // llbSendFile
        // 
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
        // 
        // llbMsgLog
        // 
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
        // 
        // btnSend
        // 
        this.btnSend.Location = new System.Drawing.Point(394, 499);
        this.btnSend.Name = "btnSend";
        this.btnSend.Size = new System.Drawing.Size(75, 23);
        this.btnSend.TabIndex = 1;
        this.btnSend.Tag = "317";
        this.btnSend.Text = "发送";
        this.btnSend.UseVisualStyleBackColor = true;
        this.btnSend.Click += new System.EventHandler(this.btnSend_Click);
        // 
        // btnClose
        // 
        this.btnClose.Location = new System.Drawing.Point(313, 499);
        this.btnClose.Name = "btnClose";
        this.btnClose.Size = new System.Drawing.Size(75, 23);
        this.btnClose.TabIndex = 0;
        this.btnClose.Tag = "331";
        this.btnClose.Text = "关闭";
        this.btnClose.UseVisualStyleBackColor = true;
        this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
        // 
        // picleftA
        // 
        this.picleftA.Image = ((System.Drawing.Image)(resources.GetObject("picleftA.Image")));
        this.picleftA.Location = new System.Drawing.Point(486, 34);
        this.picleftA.Name = "picleftA";
        this.picleftA.Size = new System.Drawing.Size(13, 439);
        this.picleftA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
        this.picleftA.TabIndex = 9;
        this.picleftA.TabStop = false;
        // 
        // picrightA
        // 
        this.picrightA.Image = ((System.Drawing.Image)(resources.GetObject("picrightA.Image")));
        this.picrightA.Location = new System.Drawing.Point(486, 34);
        this.picrightA.Name = "picrightA";
        this.picrightA.Size = new System.Drawing.Size(13, 439);
        this.picrightA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
        this.picrightA.TabIndex = 10;
        this.picrightA.TabStop = false;
        // 
        // picleftInA
        // 
        this.picleftInA.Image = ((System.Drawing.Image)(resources.GetObject("picleftInA.Image")));
        this.picleftInA.Location = new System.Drawing.Point(486, 34);
        this.picleftInA.Name = "picleftInA";
        this.picleftInA.Size = new System.Drawing.Size(13, 439);
        this.picleftInA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
        this.picleftInA.TabIndex = 11;
        this.picleftInA.TabStop = false;
        // 
        // picrightInA
        // 
        this.picrightInA.Image = ((System.Drawing.Image)(resources.GetObject("picrightInA.Image")));
        this.picrightInA.Location = new System.Drawing.Point(486, 34);
        this.picrightInA.Name = "picrightInA";
        this.picrightInA.Size = new System.Drawing.Size(13, 439);
        this.picrightInA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
        this.picrightInA.TabIndex = 12;
        this.picrightInA.TabStop = false;
        // 
        // picCloseIcon
        // 
        this.picCloseIcon.Image = ((System.Drawing.Image)(resources.GetObject("picCloseIcon.Image")));
        this.picCloseIcon.Location = new System.Drawing.Point(486, 479);
        this.picCloseIcon.Name = "picCloseIcon";
        this.picCloseIcon.Size = new System.Drawing.Size(26, 26);
        this.picCloseIcon.TabIndex = 13;
        this.picCloseIcon.TabStop = false;
        this.picCloseIcon.Visible = false;
        // 
        // picCloseIcon0
        // 
        this.picCloseIcon0.Image = ((System.Drawing.Image)(resources.GetObject("picCloseIcon0.Image")));
        this.picCloseIcon0.Location = new System.Drawing.Point(486, 508);
        this.picCloseIcon0.Name = "picCloseIcon0";
        this.picCloseIcon0.Size = new System.Drawing.Size(26, 26);
        this.picCloseIcon0.TabIndex = 13;
        this.picCloseIcon0.TabStop = false;
        this.picCloseIcon0.Visible = false;
        // 
        // picftpTopBar
        // 
        this.picftpTopBar.Image = ((System.Drawing.Image)(resources.GetObject("picftpTopBar.Image")));
        this.picftpTopBar.Location = new System.Drawing.Point(516, 499);
        this.picftpTopBar.Name = "picftpTopBar";
        this.picftpTopBar.Size = new System.Drawing.Size(276, 2);
        this.picftpTopBar.TabIndex = 13;
        this.picftpTopBar.TabStop = false;
        this.picftpTopBar.Visible = false;
        // 
        // pnlWidth
        // 
        this.pnlWidth.BackColor = System.Drawing.Color.Red;
        this.pnlWidth.Location = new System.Drawing.Point(2, 541);
        this.pnlWidth.Name = "pnlWidth";
        this.pnlWidth.Size = new System.Drawing.Size(512, 1);
        this.pnlWidth.TabIndex = 14;
        this.pnlWidth.Visible = false;
        // 
        // frmPub_Message
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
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
        this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MessageForm_FormClosing);
        this.Load += new System.EventHandler(this.MessageForm_Load);
        this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.MessageForm_KeyDown);
        ((System.ComponentModel.ISupportInitialize)(this.pic)).EndInit();
        this.contextMenu.ResumeLayout(false);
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
    /// <summary>
    /// Delegate types used with Invoke when the matching methods are called off the UI thread.
    /// </summary>
    private delegate void FileProgressHandler(string recId, long size, long top);
    private delegate void FileTextHandler(string recId, string txt);
    private delegate void FileStateHandler(string recId, MessageForm.FileSendState state);
    private delegate void FileOpenHandler(string recId);
    /// <summary>
    /// The transfer state is stored as integer text in each item's hidden label. Chunks are sent or
    /// accepted only while the state is sending.
    /// </summary>
    enum FileSendState {   //文件发送状态
        willSend = 1,
        sending = 2,
        refuse = 3,
        succ = 4
    }
}
