/*
 * Provides a chat window for one contact, identified by userId. It sends rich-text messages and
 * files through Global.g_socket as XML built from cMsgInfoNew, and shows incoming ones handed in
 * through ShowMsg and DealFileMsg. Outgoing text goes out at once, is echoed into txtHistory,
 * moves the contact up the recent list and may be written to the local log. A file moves through a
 * request (T14), an accept or refuse reply (T15/T16), base64 chunks of up to 1 MB (T17) and an
 * optional terminate notice (T18), and both sides key the transfer by the same recId. Each
 * transfer owns a panel in pnlFiles whose hidden labels hold its state and path; that panel is the
 * state shared by the UI thread and the background sending thread, so removing it or changing its
 * state label stops the transfer. The window registers itself in Global on load and unregisters on
 * close, and it cancels the close if the user declines to abort running transfers.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Data;
using System.Linq;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using System.Runtime.InteropServices;



using System.ComponentModel;
using System.Drawing;

namespace PELLEVIA
{
    public class frmPub_Message : baseForm
    {
        /// <summary>
        /// Set by the constructor and read once in the Load handler to start the window minimized.
        /// </summary>
        private bool startMinimized;
        /// <summary>
        /// Contact's user id. It is the key in Global's window registry and the recent-list entry,
        /// and it is combined with the connection's db name to build the target jid of every
        /// outgoing message.
        /// </summary>
        private int userId = 0;

        /// <summary>
        /// Contact's IM id, used only as the recipient when outgoing text messages are written to
        /// the local log.
        /// </summary>
        private string imId;
        /// <summary>
        /// True while the window is widened to show pnlFiles; ToggleFilePanel and the splitter
        /// image handlers branch on it.
        /// </summary>
        private bool filePanelExpanded;

        /// <summary>
        /// Vertical spacing in unscaled pixels between stacked transfer panels. A panel is 120
        /// high, which leaves a 6-pixel gap. AddFilePanel and RemoveFilePanel both multiply it by
        /// the DPI factor, so the two must stay in step.
        /// </summary>
        private const int FilePanelHeight = 126;
        /// <summary>
        /// Receiving side: bytes already written per recId. A missing key means the next chunk is
        /// the first one, which deletes any existing file at the target path. The entry is dropped
        /// when the file completes or the transfer is abandoned, and SendFileData also removes
        /// entries when it exits early.
        /// </summary>
        private Dictionary<string, long> receivedSizes = new Dictionary<string, long>();

        /// <summary>
        /// Client widths with the file panel hidden and shown, both captured in the Load handler.
        /// </summary>
        int collapsedWidth;
        int expandedWidth;

        /// <summary>
        /// Delegate types matching the UI-update methods, so calls made off the UI thread can be
        /// re-posted through Invoke. The ShowFinished one is declared further down.
        /// </summary>
        private delegate void SetStatusTextHandler(string recId, string txt);
        private delegate void UpdateProgressHandler(string recId, long size, long top);
        private delegate void SetFileStateHandler(string recId, FileState state);

        /// <summary>
        /// Win32 FlashWindow; with invert true it toggles the window's caption/taskbar highlight
        /// once to draw attention.
        /// </summary>
        [DllImport("User32.dll", CharSet = CharSet.Unicode)]
        private static extern void FlashWindow(IntPtr hWnd, bool invert);

        private delegate void ShowFinishedHandler(string recId);

        #region 发送消息窗体区

        /// <summary>
        /// Only stores the arguments; sizing, registration in Global and minimizing happen later in
        /// the Load handler.
        /// </summary>
        public frmPub_Message(Int32 userId, string imId, bool minimized = false)
        {
            InitializeComponent();
            this.userId = userId;
            this.imId = imId;
            startMinimized = minimized;
        }



        private void frmPub_Message_Load(object sender, EventArgs e)
        {
            // The hidden pnlWidthRef strip (512 wide in the designer) gives the width without the
            // file panel. The designed full width is taken as the expanded width before the window
            // is collapsed below.
            collapsedWidth = pnlWidthRef.Width;
            expandedWidth = this.Width;

            // Registers this window under the contact's id; FormClosing removes it again.
            Global.AddSendWnd(userId, this);

            // Starts collapsed, and the file panel opens when a transfer begins. The send-file
            // link appears only when the IM setting allows file sending.
            CollapseFilePanel();
            lnkSendFile.Visible = Global.g_ImSetting.ImFileSend;

            if (startMinimized)
            {
                this.WindowState = FormWindowState.Minimized;
            }
        }

        private void frmPub_Message_FormClosing(object sender, FormClosingEventArgs e)
        {
            // TerminateFile(true) asks the user whether to abort transfers that are in progress.
            // Answering No cancels the close and leaves the window registered.
            if (TerminateFile(true) == false)
            {
                e.Cancel = true;
                return;
            }

            Global.RemoveSendWnd(userId);
        }



        /// <summary>
        /// Displays a message received from the contact: a header line with the sender's display
        /// name and the local receive time, then the RTF body. After that the contact is moved up
        /// the recent list and the message may be logged.
        /// </summary>
        public void ShowMsg(cMsgInfoNew mi)
        {
            // Flashes the window so an incoming message is noticed even when it is not in front.
            FlashWindow(this.Handle, true);

            DateTime dd = DateTime.Now;
            string sd = dd.ToString("yyyyMMdd");
            string st = dd.ToLongTimeString();

            string txt = mi.MsgInfo.FromDisp + ":    " + st;
            txtHistory.AppendText(txt);
            txtHistory.AppendText(Environment.NewLine);
            // A zero-length selection at the end plus SelectedRtf appends the formatted body
            // rather than replacing the history; ScrollToCaret then brings it into view.
            txtHistory.Select(txtHistory.TextLength, 0);
            txtHistory.SelectedRtf = mi.MsgInfo.Body;
            txtHistory.Update();
            txtHistory.ScrollToCaret();

            // Uid arrives as a string and must parse as an int here, otherwise this throws before
            // the message is logged.
            UpdateRecent(int.Parse(mi.UserInfo.Uid));

            //保存到本地消息记录中
            string UserCodeDb = mi.UserInfo.UserLogin + "@" + mi.UserInfo.Db;
            // Logged with the sender as login@db and this user's ImId as recipient, and the date
            // as an eight-digit yyyyMMdd string.
            SaveLocalLog(mi.MsgInfo.FromDisp, UserCodeDb, Global.g_imUser.ImId, sd, st, mi.MsgInfo.Body);
        }




        /// <summary>
        /// Dispatches file-transfer control messages by SourceType, and any other type is ignored.
        /// SourceId carries the recId chosen by the sender, except in data chunks, where the total
        /// size is put in front of it.
        /// </summary>
        public void DealFileMsg(cMsgInfoNew mi)
        {
            //文件交互信息
            //1 询问是否接收
            if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.T14_File_ASKFOR)
            {
                // A request is restored and flashed, then asked about in a Yes/No box. Declining
                // here, or cancelling the save dialog below, replies with a refusal (T16), and the
                // sender then marks its panel rejected.
                this.WindowState = FormWindowState.Normal;
                FlashWindow(this.Handle, true);

                DialogResult kd = MessageBox.Show(ResourceControl.LoadResString(StringId.IDS_msgAcceptFile), ResourceControl.LoadResString(StringId.IDS_msgNotice), MessageBoxButtons.YesNo, MessageBoxIcon.Question);

                if (kd != DialogResult.Yes)
                {
                    SendFileReply(mi.MsgInfo.SourceId, false);
                    return;
                }

                // The sender's file name is the default save name; when it has an extension, the
                // filter offers only that extension.
                SaveFileDialog saveDialog = new SaveFileDialog();
                saveDialog.FileName = mi.MsgInfo.Body;
                string extension = Pubfunc.GetFileExtend(mi.MsgInfo.Body, false, "");
                if (string.IsNullOrEmpty(extension) == false)
                {
                    saveDialog.Filter = ".|*." + extension + "|All|*." + extension;
                }

                // Once a path is chosen, the panel is created in Accepting state before the
                // acceptance reply goes out, so chunks that follow find a panel ready to take
                // them.
                if (saveDialog.ShowDialog() == DialogResult.OK)
                {
                    if (saveDialog.FileName == null) return;
                }
                else
                {
                    SendFileReply(mi.MsgInfo.SourceId, false);
                    return;
                }

                //开始接收
                AddFilePanel(saveDialog.FileName, FileState.Accepting, mi.MsgInfo.SourceId);



                //通知发送端已经开始接收文件了
                SendFileReply(mi.MsgInfo.SourceId, true);

                //展开文件传输面板
                if (filePanelExpanded == false)
                {
                    // Opens the file panel so the new receiving entry is visible.
                    ToggleFilePanel();
                }

                //把会话 Tab 提到最前
                UpdateRecent(userId);
            }
            else if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.T15_File_ACCEPTING)
            {
                // Sender side: the receiver accepted, so StartSending launches the chunk thread
                // for this recId.
                StartSending(mi.MsgInfo.SourceId);

                //把会话 Tab 提到最前
                UpdateRecent(userId);
            }
            else if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.T16_File_REFUSE)
            {
                // Receiver refused; the local panel is marked rejected.
                MarkStopped(mi.MsgInfo.SourceId, false);
            }
            else if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.T17_File_DATA)
            {
                //因为 发送端并不知道文件是否已经收到，才发送了该文件数据
                //所以等一会儿再保存，以免第二次接收的文件显示保存失败
                Thread.Sleep(200);
                // The chunk is written on the thread that delivered the message, after the pause
                // described above.
                SaveFileData(mi);

            }
            else if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.T18_File_TERMINATE)
            {
                // The peer stopped the transfer; the panel is marked as stopped by the sender.
                OnFileTerminated(mi);
            }
        }





        //收件端开始
        private void StartSending(string recId)
        {
            //检查文件控件条状态是否已经发送数据
            Control ctrl = pnlFiles.Controls["G-" + recId];
            // No panel means the transfer was removed locally, so the reply is ignored.
            if (ctrl == null)
            {
                return;
            }

            Control ctlState = ctrl.Controls["L3-" + recId];
            // The state is stored as the enum's integer in the hidden L3 label.
            FileState state = (FileState)int.Parse(ctlState.Text);
            // Only a ReadyAccept panel goes on, so a repeated accept reply cannot start a second
            // sending thread. The state becomes Accepting before the thread starts, and the thread
            // checks for that state before each chunk.
            if (state != FileState.ReadyAccept) return;

            //修改状态为 "接收中"
            ctlState.Text = ((int)FileState.Accepting).ToString();

            //让发送端开始发送文件
            string path;
            try
            {
                // The hidden L5 label holds the full local path chosen when the file was picked.
                ctlState = ctrl.Controls["L5-" + recId];

                path = ctlState.Text;

                if (!File.Exists(path))
                {
                    ErrorControl.EchoError(this, -1, ResourceControl.LoadResString(StringId.IDS_msgCreateFileFail), "");
                    return;
                }

                ParameterizedThreadStart ts = new ParameterizedThreadStart(SendFileData);
                Thread myThread = new Thread(ts);
                myThread.IsBackground = true;
                // The L5 label itself is passed, and the thread takes both the path (its Text) and
                // the recId (the part of its Name after '-') from it.
                myThread.Start(ctlState);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(this, -1, "初始化文件时发生错误。" + ex.Message, "");
            }
        }

        //发送端
        private void SendFileData(object o)
        {
            // Runs on the background thread started by StartSending. It reads the file in 1 MB
            // blocks and sends each as a T17 message until end of file, until the panel
            // disappears, or until its state leaves Accepting.
            Label ctlPath = (Label)o;
            string path = ctlPath.Text;
            string name = ctlPath.Name;

            // "L5-" + recId splits into "L5" and the recId.
            string sourceId = name.Split(new char[] { '-' })[1];

            //打开文件
            FileStream inStream = null;

            try
            {
                inStream = new FileStream(path, FileMode.Open, FileAccess.Read);
                long total = inStream.Length;

                //每次发送 1 ＭＢ
                byte[] buffer = new byte[1048576];
                // Each full 1,048,576-byte block becomes 1,398,104 base64 characters, so a 5 MB
                // file takes five messages.
                long sent = 0L;
                while (true)
                {
                    //如果当前发送端消息项销毁了（因发送端手动终止）了，就要退出该线程了
                    Control panel = pnlFiles.Controls["G-" + sourceId];
                    // A panel removed through its close icon ends the thread quietly.
                    if (panel == null)
                    {
                        if (receivedSizes.ContainsKey(sourceId))
                        {
                            receivedSizes.Remove(sourceId);
                        }
                        //根据控件状态可以知道是主动退出
                        return;
                    }

                    //查看当前状态
                    Control ctlState = panel.Controls["L3-" + sourceId];
                    FileState state = (FileState)int.Parse(ctlState.Text);
                    // MarkStopped sets RejectAccept when the peer refuses or terminates, so the
                    // loop stops before the next block and shows the reject text.
                    if (state != FileState.Accepting)
                    {
                        SetStatusText(sourceId, ResourceControl.LoadResString(StringId.IDS_msgRejectFile));
                        if (receivedSizes.ContainsKey(sourceId))
                        {
                            receivedSizes.Remove(sourceId);
                        }
                        return;
                    }

                    int length = inStream.Read(buffer, 0, buffer.Length);
                    // Read returns 0 at end of file. For an empty file this happens on the first
                    // pass: no chunk is sent and the transfer is marked finished at once.
                    if (length == 0) break;

                    sent += length;

                    cMsgInfoNew basicInfo = new cMsgInfoNew();
                    basicInfo.MsgInfo.ESop = CESEnum_IMesop.IMS_MSGTEXT;
                    basicInfo.MsgInfo.Body = Convert.ToBase64String(buffer, 0, length);
                    // The total file length travels in front of the recId, e.g. "5242880|"
                    // followed by the recId, so the receiver can tell when it has everything.
                    basicInfo.MsgInfo.SourceId = total + "|" + sourceId;
                    basicInfo.MsgInfo.SourceType = CESEnum_ImQSourceType.T17_File_DATA;

                    // Same addressing as every outgoing message: lower-cased userId@db plus this
                    // user's id, name, login and db.
                    basicInfo.UserInfo.ToJid = (userId + "@" + Global.g_connState.db).ToLower();
                    basicInfo.UserInfo.Uid = Global.g_user.Id.ToString();
                    basicInfo.UserInfo.UserName = Global.g_user.Name;
                    basicInfo.UserInfo.UserLogin = Global.g_user.Login;
                    basicInfo.UserInfo.Db = Global.g_connState.db;

                    // Each block is sent before the next read. Progress is then reported through
                    // UpdateProgress, which marshals to the UI thread.
                    Global.g_socket.SendMsg(basicInfo.ToXml());


                    //显示发送进度
                    UpdateProgress(sourceId, sent, total);
                }

                //发送完毕了
                SetFileState(sourceId, FileState.AcceptSucess);

                //显示打开文件的链接
                ShowFinished(sourceId);
            }
            catch (Exception ex)
            {
                // Any failure marks the transfer RejectAccept and shows the exception text. Errors
                // while reporting, such as from a closed window, are swallowed so the thread still
                // ends.
                try
                {
                    SetFileState(sourceId, FileState.RejectAccept);
                    SetStatusText(sourceId, ex.Message);
                }
                catch (Exception)
                {
                }
            }
            finally
            {
                // The file is closed on every exit path, including the early returns inside the
                // loop.
                if (inStream != null)
                {
                    inStream.Dispose();
                }
            }
        }

        //拒绝或者取消
        private void MarkStopped(string recId, bool terminated)
        {
            // Ends a transfer locally after a refusal (terminated false) or a terminate notice
            // (true). The state goes to RejectAccept, the file name turns red and the status label
            // says why; if the panel is missing, nothing happens.
            Control ctrl = pnlFiles.Controls["G-" + recId];
            if (ctrl == null)
            {
                return;
            }

            ctrl = pnlFiles.Controls["G-" + recId].Controls["L3-" + recId];
            // This state change is what makes the sending loop and SaveFileData stop at their next
            // check.
            ctrl.Text = ((int)FileState.RejectAccept).ToString();

            ctrl = pnlFiles.Controls["G-" + recId].Controls["L1-" + recId];
            ctrl.ForeColor = Color.Red;

            ctrl = pnlFiles.Controls["G-" + recId].Controls["L2-" + recId];

            if (terminated)
            {
                ctrl.Text = ResourceControl.LoadResString(StringId.IDS_msgSenderStop);
            }
            else
            {
                ctrl.Text = ResourceControl.LoadResString(StringId.IDS_msgRejectFile);
            }
        }

        //保存文件
        private void SaveFileData(object o)
        {
            // Appends one decoded chunk to the chosen file and keeps the running size in
            // receivedSizes.
            cMsgInfoNew mInfo = (cMsgInfoNew)o;
            string sourceId = mInfo.MsgInfo.SourceId;
            // SourceId is "total|recId": field 0 is the full file length and field 1 the key
            // shared with the sender.
            string[] fields = sourceId.Split(new char[] { '|' });
            long total = long.Parse(fields[0]);
            string key = fields[1];

            //查看当前状态
            Control ctrl = pnlFiles.Controls["G-" + key];
            // Panel removed: the partial count is dropped, so a later transfer with this key
            // starts over.
            if (ctrl == null)
            {
                if (receivedSizes.ContainsKey(key))
                {
                    receivedSizes.Remove(key);
                }
                return;
            }

            Control ctlState = ctrl.Controls["L3-" + key];
            FileState state = (FileState)int.Parse(ctlState.Text);
            // A panel that is no longer Accepting was refused, terminated or finished; the chunk
            // is discarded with a save-failure status and the count is forgotten.
            if (state != FileState.Accepting)
            {
                SetStatusText(key, ResourceControl.LoadResString(StringId.IDS_msgSaveFileFail));
                if (receivedSizes.ContainsKey(key))
                {
                    receivedSizes.Remove(key);
                }
                return;
            }

            ctlState = ctrl.Controls["L5-" + key];

            string path = ctlState.Text;
            long received = 0L;
            // An existing entry means earlier chunks were written; a new entry marks this as the
            // first chunk.
            if (receivedSizes.ContainsKey(key))
            {
                received = receivedSizes[key];
            }
            else
            {
                received = 0;
                receivedSizes.Add(key, received);

                //移除已经存在的文件
                if (File.Exists(path))
                {
                    // Chunks are appended, so without this delete the new data would follow
                    // whatever the file already held.
                    File.Delete(path);
                }
            }

            //解析文件内容
            byte[] data = Convert.FromBase64String(mInfo.MsgInfo.Body);

            //写入文件
            FileStream outStream = null;
            try
            {

                // Up to 50 attempts to open the file for append, with 200 ms between them (at most
                // 49 pauses, about 9.8 seconds). The failure from the 50th attempt is rethrown to
                // the outer catch.
                for (int i = 1; i <= 50; i++)
                {
                    try
                    {
                        //因为之前的发送端可能顺序打开了几个同一个文件,开过的流关闭速度不同一会…………
                        outStream = new FileStream(path, FileMode.Append, FileAccess.Write);
                        break;
                    }
                    catch (Exception e)
                    {
                        if (i == 50)
                        {
                            throw e;
                        }
                        Thread.Sleep(200);
                    }
                }
            }
            catch (Exception ex)
            {
                // After the error is shown the chunk is dropped, and receivedSizes is not
                // advanced.
                ErrorControl.EchoError(this, -1, "保存文件时发生错误。" + ex.Message, "");
                return;
            }

            // The using block closes the file after each chunk, so the next chunk's open can
            // succeed.
            using (outStream)
            {


                outStream.Write(data, 0, data.Length);

                // Example: a total of 2,500,000 arrives as 1,048,576 + 1,048,576 + 402,848 bytes.
                // After the third write, received equals total, so the key is removed, the state
                // becomes AcceptSucess and the open link appears.
                received += data.Length;
                if (received >= total)
                {
                    receivedSizes.Remove(key);

                    //接受完毕
                    SetFileState(key, FileState.AcceptSucess);


                    //显示打开文件的链接
                    ShowFinished(key);
                }
                else
                {
                    receivedSizes[key] = received;
                }

                //显示进度
                UpdateProgress(key, received, total);

            }

        }

        /// <summary>
        /// A T18 SourceId is the plain recId, without the size prefix used by data chunks.
        /// </summary>
        private void OnFileTerminated(cMsgInfoNew o)
        {
            TerminateTransfer(o.MsgInfo.SourceId);
        }

        //终止接收/发送文件
        private void TerminateTransfer(string recId)
        {
            // No panel for this recId means there is nothing to mark.
            Control panel = pnlFiles.Controls["G-" + recId];
            if (panel == null)
            {
                return;
            }

            //标记为已终止
            MarkStopped(recId, true);
        }






        //检查是否还有未发送完毕的文件
        public bool HasFileSending()
        {
            // Reports whether any panel is still Accepting. Panels awaiting an answer
            // (ReadyAccept), refused or finished do not count, and an empty list gives false.
            if (pnlFiles.Controls.Count == 0)
            {
                return false;
            }

            //判断每一个文件是否发送完毕
            foreach (Control pnl_mx in pnlFiles.Controls)
            {
                string name = pnl_mx.Name;
                // Panel names are "G-" + recId, so fields[1] is the recId.
                string[] fields = name.Split(new char[] { '-' });

                string recId = fields[1];

                Control ctlState = pnl_mx.Controls["L3-" + recId];
                FileState state = (FileState)int.Parse(ctlState.Text);
                if (state == FileState.Accepting)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Returns true when the caller may go on: no transfer is active, the user agreed, or
        /// callBySelf is false and no one was asked. A terminate notice goes to the peer for each
        /// Accepting transfer, but local panel states are not changed here.
        /// </summary>
        public bool TerminateFile(bool callBySelf)
        {
            if (HasFileSending() == false)
            {
                return true;
            }

            if (callBySelf)
            {
                DialogResult d = MessageBox.Show("正在发送/接收文件，是否要终止操作？", "传输文件", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                if (d == DialogResult.No)
                {
                    return false;
                }
            }

            //发送终止接收/发送文件信息
            foreach (Control pnl_mx in pnlFiles.Controls)
            {
                string name = pnl_mx.Name;
                string[] fields = name.Split(new char[] { '-' });

                string recId = fields[1];

                Control ctlState = pnl_mx.Controls["L3-" + recId];
                FileState state = (FileState)int.Parse(ctlState.Text);
                if (state == FileState.Accepting)
                {
                    SendFileTerminate(recId);
                }
            }

            return true;
        }
        #endregion


        #region 文件发送/接收


        /// <summary>
        /// The hover image matches what a click would do: the collapse picture while expanded, the
        /// expand picture while collapsed.
        /// </summary>
        private void picSplitter_MouseHover(object sender, EventArgs e)
        {
            Image image = null;
            if (filePanelExpanded)
            {
                image = picCollapseHover.Image;
            }
            else
            {
                image = picExpandHover.Image;
            }

            picSplitter.Image = image;
        }

        /// <summary>
        /// Restores the non-hover picture for the current expanded state.
        /// </summary>
        private void picSplitter_MouseLeave(object sender, EventArgs e)
        {
            Image image = null;
            if (filePanelExpanded)
            {
                image = picCollapse.Image;
            }
            else
            {
                image = picExpand.Image;
            }

            picSplitter.Image = image;
        }

        private void picSplitter_Click(object sender, EventArgs e)
        {
            ToggleFilePanel();
        }

        private void ToggleFilePanel()
        {
            if (filePanelExpanded)
            {
                CollapseFilePanel();
            }
            else
            {
                ExpandFilePanel();
            }
        }

        //展开文件面板
        private void ExpandFilePanel()
        {
            // Changes only the client width and keeps the height. The splitter switches to the
            // collapse picture because the next click collapses.
            this.ClientSize = new Size(expandedWidth, this.ClientSize.Height);
            filePanelExpanded = true;

            Image image = picCollapse.Image;
            picSplitter.Image = image;
        }

        //收起文件面板
        private void CollapseFilePanel()
        {
            // Narrows the window to the width captured from pnlWidthRef, which hides pnlFiles, and
            // shows the expand picture.
            this.ClientSize = new Size(collapsedWidth, this.ClientSize.Height);
            filePanelExpanded = false;

            Image image = picExpand.Image;
            picSplitter.Image = image;
        }



        /// <summary>
        /// Close goes through FormClosing, which may cancel it.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// The input is sent as RTF so its formatting travels with the message.
        /// </summary>
        private void btnSend_Click(object sender, EventArgs e)
        {
            SendTextMessage(txtInput.Rtf);
        }



        //发送消息
        private void SendTextMessage(string body)
        {
            // The emptiness check uses the plain Text, not the RTF that is sent.
            if (string.IsNullOrEmpty(txtInput.Text))
            {
                return;
            }

            // The display name falls back to the account name when it is empty.
            string senderName = string.IsNullOrEmpty(Global.g_user.DispName) ? Global.g_user.Name : Global.g_user.DispName;

            //发送消息
            cMsgInfoNew basicInfo = new cMsgInfoNew();
            basicInfo.MsgInfo.ESop = CESEnum_IMesop.IMS_MSGTEXT;
            basicInfo.MsgInfo.Body = body;
            basicInfo.MsgInfo.FromDisp = senderName;
            basicInfo.MsgInfo.SourceType = CESEnum_ImQSourceType.T8_MSG_MSG;
            basicInfo.UserInfo.ToJid = (userId + "@" + Global.g_connState.db).ToLower();
            basicInfo.UserInfo.Uid = Global.g_user.Id.ToString();
            basicInfo.UserInfo.UserName = Global.g_user.Name;
            basicInfo.UserInfo.UserLogin = Global.g_user.Login;
            basicInfo.UserInfo.Db = Global.g_connState.db;

            // The message is sent before it is echoed; if SendMsg throws, nothing is echoed,
            // logged or cleared.
            Global.g_socket.SendMsg(basicInfo.ToXml());

            DateTime dd = DateTime.Now;
            string sd = dd.ToString("yyyyMMdd");
            string st = dd.ToLongTimeString();

            string txt = senderName + ":    " + st;
            txtHistory.AppendText(txt);
            txtHistory.AppendText(Environment.NewLine);
            txtHistory.Select(txtHistory.TextLength, 0);
            txtHistory.SelectedRtf = body;
            txtHistory.Update();
            txtHistory.ScrollToCaret();
            UpdateRecent(userId);

            //保存到本地消息记录中
            SaveLocalLog(senderName, Global.g_imUser.ImId, imId, sd, st, body);

            //清除上一条消息
            txtInput.Text = "";
        }

        private void UpdateRecent(int contactId)
        {
            // Saves the contact as recent under the server and this user's ImId, then has the main
            // window refresh its recent tree for that contact.
            modXmlSetting.SetRecent(Global.g_connState.server, Global.g_imUser.ImId, contactId.ToString());
            Global.g_frmMain.Recent2Tree(contactId);
        }

        private void SaveLocalLog(string fromDisp, string from, string to, string date, string time, string body)
        {
            // Logs only when local saving is enabled globally; the log is filed under this user's
            // ImId.
            if (Global.g_saveMsg2Local)
            {
                Global.g_msgLog.SaveLog(Global.g_imUser.ImId, fromDisp, from, to, date, time, body);
            }
        }



        private void lnkSendFile_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // Picking a file creates a ReadyAccept panel with a new recId and sends a T14 request.
            // Nothing is read from the file until the receiver accepts.
            OpenFileDialog openDialog = new OpenFileDialog();
            if (openDialog.ShowDialog() == DialogResult.OK)
            {
                if (!string.IsNullOrEmpty(openDialog.FileName))
                {
                    // The file panel is opened first so the new entry is visible.
                    if (filePanelExpanded == false)
                    {
                        ToggleFilePanel();
                    }

                    //开始发送文件
                    string recId = AddFilePanel(openDialog.FileName, FileState.ReadyAccept);

                    //发送消息给接收端，告知我要开始发送文件了
                    SendFileRequest(recId, openDialog.FileName);
                }
            }
        }

        private void SendFileRequest(string recId, string path)
        {
            string extension = "";
            // The body is only the name from GetPureFileName, not the full path, and the receiver
            // offers it as the default save name. SourceId is the recId the receiver must echo
            // back.
            string fileName = Pubfunc.GetPureFileName(path, ref extension);

            cMsgInfoNew basicInfo = new cMsgInfoNew();
            basicInfo.MsgInfo.ESop = CESEnum_IMesop.IMS_MSGTEXT;
            basicInfo.MsgInfo.Body = fileName;
            basicInfo.MsgInfo.SourceId = recId;
            basicInfo.MsgInfo.SourceType = CESEnum_ImQSourceType.T14_File_ASKFOR;
            basicInfo.UserInfo.ToJid = (userId + "@" + Global.g_connState.db).ToLower();
            basicInfo.UserInfo.Uid = Global.g_user.Id.ToString();
            basicInfo.UserInfo.UserName = Global.g_user.Name;
            basicInfo.UserInfo.UserLogin = Global.g_user.Login;
            basicInfo.UserInfo.Db = Global.g_connState.db;

            Global.g_socket.SendMsg(basicInfo.ToXml());
        }

        private void SendFileReply(string recId, bool accept)
        {
            // T15 when accepting, T16 when refusing; the body is left unset.
            cMsgInfoNew basicInfo = new cMsgInfoNew();
            basicInfo.MsgInfo.ESop = CESEnum_IMesop.IMS_MSGTEXT;
            basicInfo.MsgInfo.SourceId = recId;
            basicInfo.MsgInfo.SourceType = accept ? CESEnum_ImQSourceType.T15_File_ACCEPTING : CESEnum_ImQSourceType.T16_File_REFUSE;
            basicInfo.UserInfo.ToJid = (userId + "@" + Global.g_connState.db).ToLower();
            basicInfo.UserInfo.Uid = Global.g_user.Id.ToString();
            basicInfo.UserInfo.UserName = Global.g_user.Name;
            basicInfo.UserInfo.UserLogin = Global.g_user.Login;
            basicInfo.UserInfo.Db = Global.g_connState.db;

            Global.g_socket.SendMsg(basicInfo.ToXml());
        }

        private string AddFilePanel(string path, FileState state, string key = "")
        {
            // Builds one transfer panel named "G-" + recId and returns recId. Outgoing files get a
            // new id from Pubfunc.RandomNumber(10); incoming ones pass the sender's id as key, so
            // both sides address the same transfer. Its children are found later by name: L0
            // progress bar, L1 file name, L2 status, L3 state, L4 open link, L5 full path, L6
            // close icon, L7 separator.
            string recId = key;
            if (string.IsNullOrEmpty(recId)) recId = Pubfunc.RandomNumber(10);

            ProgressBar progressBar = new ProgressBar();
            progressBar.Location = ScalePoint(4, 39);
            progressBar.Name = "L0-" + recId;
            progressBar.Size = ScaleSize(234, 19);

            Label lblFileName = new Label();
            lblFileName.AutoSize = false;
            lblFileName.Location = ScalePoint(3, 17);
            lblFileName.Name = "L1-" + recId;
            lblFileName.Size = ScaleSize(203, 12);
            string extension = "";
            lblFileName.Text = Pubfunc.GetPureFileName(path, ref extension);

            //保存完整路径（以便接收到该文件后打开它）
            Label lblPath = new Label();
            // Hidden; its Text is read back when sending, saving and opening the file.
            lblPath.Name = "L5-" + recId;
            lblPath.Text = path;
            lblPath.Visible = false;

            PictureBox pictureBox1 = new PictureBox();
            pictureBox1.Location = ScalePoint(212, 7);
            pictureBox1.Name = "L6-" + recId;
            pictureBox1.Size = ScaleSize(26, 26);
            pictureBox1.Image = picCloseActive.Image;
            pictureBox1.SizeMode = PictureBoxSizeMode.Zoom;
            // The close icon removes this transfer's panel, after confirmation if the transfer is
            // still waiting or running.
            pictureBox1.Click += new System.EventHandler(closeIcon_Click);
            pictureBox1.MouseHover += new System.EventHandler(closeIcon_MouseHover);
            pictureBox1.MouseLeave += new System.EventHandler(closeIcon_MouseLeave);

            Label lblStatus = new Label();
            lblStatus.AutoSize = false;
            lblStatus.Location = ScalePoint(3, 71);
            lblStatus.Name = "L2-" + recId;
            lblStatus.Size = ScaleSize(234, 12);
            lblStatus.Text = ResourceControl.LoadResString(StringId.IDS_msgAskAndWait);

            //水平分割线
            PictureBox horizline = new PictureBox();
            horizline.Location = ScalePoint(4, 4);
            horizline.Name = "L7-" + recId;
            horizline.Size = ScaleSize(234, 2);
            horizline.Image = picLine.Image;
            horizline.SizeMode = PictureBoxSizeMode.Zoom;


            //link lable
            LinkLabel linkLabel1 = new LinkLabel();
            linkLabel1.Location = ScalePoint(180, 96);
            linkLabel1.Name = "L4-" + recId;
            linkLabel1.Size = ScaleSize(40, 12);
            linkLabel1.Text = ResourceControl.LoadResString(StringId.IDS_msgOpenFolder);
            linkLabel1.TextAlign = ContentAlignment.MiddleCenter;
            // Stays hidden until ShowFinished reveals it.
            linkLabel1.Visible = false;
            linkLabel1.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(lnkOpen_LinkClicked);


            //保存文件状态
            //当这个值（字符串）与全局变量（整数）比较时用
            Label lblState = new Label();
            lblState.Name = "L3-" + recId;
            // Hidden label that stores the state as its integer, e.g. Accepting as "2"; every
            // reader parses it back with int.Parse.
            lblState.Text = ((int)state).ToString();
            lblState.Visible = false;

            //计算一个放置该Panel的位置

            int count = pnlFiles.Controls.Count;

            // New panels stack below the existing ones: with three panels present and a DPI factor
            // of 1.0, the next one goes at y = 3 × 126 = 378.
            Point location = ScalePoint(4, count * FilePanelHeight);

            //组装panel
            Panel panel = new Panel();
            panel.Controls.Add(progressBar);
            panel.Controls.Add(lblFileName);
            panel.Controls.Add(lblPath);
            panel.Controls.Add(pictureBox1);
            panel.Controls.Add(lblStatus);
            panel.Controls.Add(horizline);
            panel.Controls.Add(linkLabel1);
            panel.Controls.Add(lblState);
            panel.Location = new System.Drawing.Point(location.X, location.Y);
            panel.Name = "G-" + recId;
            panel.Size = ScaleSize(241, 120);

            pnlFiles.Controls.Add(panel);

            return recId;
        }

        private void closeIcon_MouseHover(object sender, EventArgs e)
        {
            // Hover shows the active close picture; leaving shows the normal one.
            PictureBox p = (PictureBox)sender;
            p.Image = picCloseActive.Image;
        }

        private void closeIcon_MouseLeave(object sender, EventArgs e)
        {
            PictureBox p = (PictureBox)sender;
            p.Image = picCloseNormal.Image;
        }

        //终止发送/接收文件
        private void closeIcon_Click(object sender, EventArgs e)
        {
            // The icon's name is "L6-" + recId, so the recId follows the '-'.
            string name = ((PictureBox)sender).Name;
            string[] fields = name.Split(new char[] { '-' });
            string recId = fields[1];

            RemoveFilePanel(recId);
        }

        private void RemoveFilePanel(string recId)
        {
            // Expects the panel for recId to exist. A transfer that is waiting or running asks for
            // confirmation, showing the path; declining changes nothing, and agreeing sends a
            // terminate notice before removal.
            Control ctlState = pnlFiles.Controls["G-" + recId].Controls["L3-" + recId];
            FileState state = (FileState)int.Parse(ctlState.Text);
            if (state == FileState.ReadyAccept || state == FileState.Accepting)
            {
                ctlState = pnlFiles.Controls["G-" + recId].Controls["L5-" + recId];
                DialogResult k = MessageBox.Show(ResourceControl.GetErrMsg(ResourceControl.LoadResString(StringId.IDS_msgAskStopSendFile), ctlState.Text), ResourceControl.LoadResString(StringId.IDS_msgNotice), MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                if (k != DialogResult.Yes)
                {
                    return;
                }

                //发送结束信息
                SendFileTerminate(recId);
            }

            //移除 panel
            //视图上移其余Panel
            for (int index = pnlFiles.Controls.Count - 1; index >= 0; index--)
            {
                // Walking from the last child down, each panel added after the removed one moves
                // up one slot. The loop stops at the removed panel, so earlier panels keep their
                // place, which relies on child order matching the order the panels were added.
                ctlState = pnlFiles.Controls[index];
                if (ctlState.Name == "G-" + recId)
                {
                    pnlFiles.Controls.RemoveByKey("G-" + recId);
                    break;
                }
                else
                {
                    // At a DPI factor of 1.25 the shift is 126 × 1.25 = 157.5, which
                    // Convert.ToInt32 rounds to 158.
                    ctlState.Location = new System.Drawing.Point(ctlState.Location.X, ctlState.Location.Y - Convert.ToInt32((FilePanelHeight) * ResourceControl.m_fDpi));
                }
            }
        }

        private void SendFileTerminate(string recId)
        {
            // Sends T18 with the bare recId; the peer then marks its panel stopped through
            // MarkStopped.
            cMsgInfoNew basicInfo = new cMsgInfoNew();
            basicInfo.MsgInfo.ESop = CESEnum_IMesop.IMS_MSGTEXT;
            basicInfo.MsgInfo.SourceId = recId;
            basicInfo.MsgInfo.SourceType = CESEnum_ImQSourceType.T18_File_TERMINATE;
            basicInfo.UserInfo.ToJid = (userId + "@" + Global.g_connState.db).ToLower();
            basicInfo.UserInfo.Uid = Global.g_user.Id.ToString();
            basicInfo.UserInfo.UserName = Global.g_user.Name;
            basicInfo.UserInfo.UserLogin = Global.g_user.Login;
            basicInfo.UserInfo.Db = Global.g_connState.db;

            Global.g_socket.SendMsg(basicInfo.ToXml());
        }

        private void lnkOpen_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // The link's name is "L4-" + recId.
            string name = ((LinkLabel)sender).Name;
            string[] fields = name.Split(new char[] { '-' });
            string recId = fields[1];

            Control lblPath = pnlFiles.Controls["G-" + recId].Controls["L5-" + recId];

            //打开文件
            try
            {
                // Process.Start opens the saved path through the shell; any failure, such as a
                // moved file, is ignored.
                System.Diagnostics.Process.Start(lblPath.Text);
            }
            catch (Exception)
            {

            }
        }


        //更新文件传输进度
        private void UpdateProgress(string recId, long size, long top)
        {
            try
            {
                // Called from the sending thread and from SaveFileData. Off the UI thread it calls
                // itself again synchronously through Invoke with the same arguments.
                if (this.InvokeRequired)
                {
                    UpdateProgressHandler handler = new UpdateProgressHandler(UpdateProgress);
                    this.Invoke(handler, recId, size, top);
                    return;
                }

                //查找进度条控件
                Control ctrl = pnlFiles.Controls["G-" + recId];
                if (ctrl == null)
                {
                    return;
                }

                ProgressBar pb = (ProgressBar)ctrl.Controls["L0-" + recId];

                //更新进度条
                int percent = (int)Math.Floor(Convert.ToDouble((size * 1.0 / top * 100).ToString()));
                pb.Value = percent > 100 ? 100 : percent;

                if (pb.Value == 100)
                {
                    pb.Hide();
                }

                //更新进度文本
                ctrl = pnlFiles.Controls["G-" + recId].Controls["L2-" + recId];
                // The status then ends with "[3.0 MB/10.0 MB" for the example above. Any
                // exception, including a missing child control, is swallowed.
                ctrl.Text = ResourceControl.LoadResString(StringId.IDS_msgProgress) + "    [" + FormatFileSize(size) + "/" + FormatFileSize(top);
            }
            catch (Exception)
            {

            }
        }

        private string FormatFileSize(long size)
        {
            string[] fileSizeWeight = { "B", "KB", "MB", "GB", "TB" };
            int index = 0;//进位数
            double result = 0;//最后的结果

            //没有达到进位的就直接等于结果
            result = size;
            // Sizes up to 1024 stay in bytes, e.g. 1024 gives "1024.0 B".
            if (size > 1024)
            {
                // Each pass divides by 1024 while the quotient is non-zero. 1536 gives 1.5 at
                // index 1, "1.5 KB"; 3,145,728 passes twice, giving 3.0 at index 2, "3.0 MB". The
                // unit table reaches TB at index 4.
                for (index = 0; size / 1024 > 0; size = size / 1024)
                {
                    result = size / 1024.0;
                    ++index;
                }
            }

            // Always one decimal place, followed by the unit.
            return string.Format("{0:F1} {1}", result, fileSizeWeight[index]);// 结果需要保留小数点后一位
        }

        private void SetStatusText(string recId, string txt)
        {
            // Marshals to the UI thread through Invoke when needed, and does nothing if the panel
            // is gone.
            if (this.InvokeRequired)
            {
                SetStatusTextHandler handler = new SetStatusTextHandler(SetStatusText);
                this.Invoke(handler, recId, txt);
                return;
            }

            //查找状态显示文本控件
            Control ctrl = pnlFiles.Controls["G-" + recId];
            if (ctrl == null)
            {
                return;
            }

            ctrl = pnlFiles.Controls["G-" + recId].Controls["L2-" + recId];
            ctrl.Text = txt;
        }

        private void SetFileState(string recId, FileState state)
        {
            // Marshals like SetStatusText; the sending thread's completion and failure paths rely
            // on it, and a missing panel is ignored.
            if (this.InvokeRequired)
            {
                SetFileStateHandler handler = new SetFileStateHandler(SetFileState);
                this.Invoke(handler, recId, state);
                return;
            }

            //查找附加的标签，更新标签里的状态
            Control panel = pnlFiles.Controls["G-" + recId];
            if (panel == null)
            {
                return;
            }

            Control ctrl = panel.Controls["L3-" + recId];
            ctrl.Text = ((int)state).ToString();
        }

        private void ShowFinished(string recId)
        {
            // Reveals the L4 open link once a transfer finishes, switching to the UI thread first
            // when needed.
            if (this.InvokeRequired)
            {
                ShowFinishedHandler handler = new ShowFinishedHandler(ShowFinished);
                this.Invoke(handler, recId);
                return;
            }

            //发送文件成功标志
            Control panel = pnlFiles.Controls["G-" + recId];
            if (panel == null)
            {
                return;
            }

            Control ctrl = panel.Controls["L4-" + recId];
            ctrl.Visible = true;
        }

        private Size ScaleSize(int width, int height)
        {
            // Multiplies by ResourceControl.m_fDpi and rounds to the nearest integer, ties to
            // even: at 1.25, 234 becomes 292.5 and then 292.
            int fw = Convert.ToInt32(width * ResourceControl.m_fDpi);
            int fh = Convert.ToInt32(height * ResourceControl.m_fDpi);
            Size rullSize = new Size(fw, fh);
            return rullSize;
        }

        private Point ScalePoint(int X, int Y)
        {
            // Same scaling as ScaleSize, applied to a position.
            int fx = Convert.ToInt32(X * ResourceControl.m_fDpi);
            int fy = Convert.ToInt32(Y * ResourceControl.m_fDpi);
            Point fPoint = new Point(fx, fy);
            return fPoint;
        }

        private void lnkScreenshot_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            CaptureScreen();
        }

        private void CaptureScreen()
        {
            //当前窗口隐藏
            this.Hide();
            // The chat window is hidden and given 200 ms to disappear so it is not in the capture.
            Thread.Sleep(200);

            //截取整个屏幕内容     
            Image img;
            // Only the first entry of Screen.AllScreens is used, copied from the screen origin for
            // that screen's size.
            Rectangle rect = System.Windows.Forms.Screen.AllScreens[0].Bounds;
            img = new Bitmap(rect.Width, (Screen.AllScreens[0].Bounds).Height);
            Graphics g = Graphics.FromImage(img);
            g.CopyFromScreen(new Point(0, 0), new Point(0, 0), (Screen.AllScreens[0].Bounds).Size);
            IntPtr dc2 = g.GetHdc();
            g.ReleaseHdc(dc2);

            //截取对话框,打开截图窗体截屏体
            frmPub_ScreenBody fm = new frmPub_ScreenBody();
            // The bitmap goes to frmPub_ScreenBody; on OK, the clipboard contents are pasted into
            // the input box. The window is shown again in either case.
            if (fm.ShowAndReturn(img) == DialogResult.OK)
            {
                txtInput.Paste();
            }


            //显示当前窗体
            this.Show();
        }

        private void lnkHistory_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // Opens the message history for this contact through CesControl.MsgLog.
            CesControl.MsgLog(userId);
            return;
        }

        private void txtInput_KeyDown(object sender, KeyEventArgs e)
        {
            //ctrl+enter 发送
            if (e.KeyCode == Keys.Return && e.Control == false)
            {
                // With Global.g_enter set, plain Enter sends and is marked handled; otherwise
                // Ctrl+Enter sends. The other combination passes through to the text box.
                if (Global.g_enter)
                {
                    e.Handled = true;
                    SendTextMessage(txtInput.Rtf);
                }
            }
            else if (e.KeyCode == Keys.Return && e.Control == true && (!Global.g_enter))
            {
                e.Handled = true;
                SendTextMessage(txtInput.Rtf);
            }
        }

        private void frmPub_Message_KeyDown(object sender, KeyEventArgs e)
        {
            // KeyPreview is on, so the form sees Ctrl+Alt+A even while a child control has focus.
            if (e.KeyCode == Keys.A && e.Control == true && e.Alt == true)
            {
                CaptureScreen();
                return;
            }

        }
        #endregion

        /// <summary>
        /// Disposes the designer container, then lets the base form release the rest.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. picCollapseHover, picExpandHover, picCollapse and picExpand sit at the
        /// splitter's position but are added to Controls after picSplitter, so the splitter is
        /// drawn above them; they, like the hidden close and line pictures, serve as image sources.
        /// pnlWidthRef is hidden and only supplies the collapsed width.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPub_Message));
            this.pnlFiles = new System.Windows.Forms.Panel();
            this.picSplitter = new System.Windows.Forms.PictureBox();
            this.txtInput = new System.Windows.Forms.RichTextBox();
            this.txtHistory = new System.Windows.Forms.RichTextBox();
            this.lnkScreenshot = new System.Windows.Forms.LinkLabel();
            this.lnkSendFile = new System.Windows.Forms.LinkLabel();
            this.lnkHistory = new System.Windows.Forms.LinkLabel();
            this.btnSend = new System.Windows.Forms.Button();
            this.btnClose = new System.Windows.Forms.Button();
            this.picCollapseHover = new System.Windows.Forms.PictureBox();
            this.picExpandHover = new System.Windows.Forms.PictureBox();
            this.picCollapse = new System.Windows.Forms.PictureBox();
            this.picExpand = new System.Windows.Forms.PictureBox();
            this.picCloseActive = new System.Windows.Forms.PictureBox();
            this.picCloseNormal = new System.Windows.Forms.PictureBox();
            this.picLine = new System.Windows.Forms.PictureBox();
            this.pnlWidthRef = new System.Windows.Forms.Panel();
            ((System.ComponentModel.ISupportInitialize)(this.picSplitter)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCollapseHover)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picExpandHover)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCollapse)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picExpand)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCloseActive)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCloseNormal)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picLine)).BeginInit();
            this.SuspendLayout();
            // 
            // pnlFiles
            // 
            this.pnlFiles.AutoScroll = true;
            this.pnlFiles.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.pnlFiles.Location = new System.Drawing.Point(516, 34);
            this.pnlFiles.Name = "pnlFiles";
            this.pnlFiles.Size = new System.Drawing.Size(267, 439);
            this.pnlFiles.TabIndex = 8;
            // 
            // picSplitter
            // 
            this.picSplitter.Image = ((System.Drawing.Image)(resources.GetObject("TuTfAStnlG.Image")));
            this.picSplitter.Location = new System.Drawing.Point(486, 34);
            this.picSplitter.Name = "picSplitter";
            this.picSplitter.Size = new System.Drawing.Size(13, 439);
            this.picSplitter.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picSplitter.TabIndex = 7;
            this.picSplitter.TabStop = false;
            this.picSplitter.Click += new System.EventHandler(this.picSplitter_Click);
            this.picSplitter.MouseLeave += new System.EventHandler(this.picSplitter_MouseLeave);
            this.picSplitter.MouseHover += new System.EventHandler(this.picSplitter_MouseHover);
            // 
            // txtInput
            // 
            this.txtInput.EnableAutoDragDrop = true;
            this.txtInput.Location = new System.Drawing.Point(12, 315);
            this.txtInput.Name = "txtInput";
            this.txtInput.Size = new System.Drawing.Size(457, 158);
            this.txtInput.TabIndex = 6;
            this.txtInput.Text = "";
            this.txtInput.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txtInput_KeyDown);
            // 
            // txtHistory
            // 
            this.txtHistory.HideSelection = false;
            this.txtHistory.Location = new System.Drawing.Point(12, 34);
            this.txtHistory.Name = "txtHistory";
            this.txtHistory.ReadOnly = true;
            this.txtHistory.Size = new System.Drawing.Size(457, 250);
            this.txtHistory.TabIndex = 5;
            this.txtHistory.Text = "";
            // 
            // lnkScreenshot
            // 
            this.lnkScreenshot.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.lnkScreenshot.Location = new System.Drawing.Point(404, 292);
            this.lnkScreenshot.Name = "lnkScreenshot";
            this.lnkScreenshot.Size = new System.Drawing.Size(65, 12);
            this.lnkScreenshot.TabIndex = 4;
            this.lnkScreenshot.TabStop = true;
            this.lnkScreenshot.Tag = "1";
            this.lnkScreenshot.Text = "截屏";
            this.lnkScreenshot.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lnkScreenshot_LinkClicked);
            // 
            // lnkSendFile
            // 
            this.lnkSendFile.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.lnkSendFile.Location = new System.Drawing.Point(294, 292);
            this.lnkSendFile.Name = "lnkSendFile";
            this.lnkSendFile.Size = new System.Drawing.Size(104, 12);
            this.lnkSendFile.TabIndex = 3;
            this.lnkSendFile.TabStop = true;
            this.lnkSendFile.Tag = "1";
            this.lnkSendFile.Text = "传送文件";
            this.lnkSendFile.TextAlign = System.Drawing.ContentAlignment.TopRight;
            this.lnkSendFile.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lnkSendFile_LinkClicked);
            // 
            // lnkHistory
            // 
            this.lnkHistory.AutoSize = true;
            this.lnkHistory.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.lnkHistory.Location = new System.Drawing.Point(416, 9);
            this.lnkHistory.Name = "lnkHistory";
            this.lnkHistory.Size = new System.Drawing.Size(53, 12);
            this.lnkHistory.TabIndex = 2;
            this.lnkHistory.TabStop = true;
            this.lnkHistory.Tag = "1";
            this.lnkHistory.Text = "消息记录";
            this.lnkHistory.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lnkHistory_LinkClicked);
            // 
            // btnSend
            // 
            this.btnSend.Location = new System.Drawing.Point(394, 499);
            this.btnSend.Name = "btnSend";
            this.btnSend.Size = new System.Drawing.Size(75, 23);
            this.btnSend.TabIndex = 1;
            this.btnSend.Tag = "1";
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
            this.btnClose.Tag = "1";
            this.btnClose.Text = "关闭";
            this.btnClose.UseVisualStyleBackColor = true;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // picCollapseHover
            // 
            this.picCollapseHover.Image = ((System.Drawing.Image)(resources.GetObject("ghff2AOUSg.Image")));
            this.picCollapseHover.Location = new System.Drawing.Point(486, 34);
            this.picCollapseHover.Name = "picCollapseHover";
            this.picCollapseHover.Size = new System.Drawing.Size(13, 439);
            this.picCollapseHover.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picCollapseHover.TabIndex = 9;
            this.picCollapseHover.TabStop = false;
            // 
            // picExpandHover
            // 
            this.picExpandHover.Image = ((System.Drawing.Image)(resources.GetObject("cUBfWeO9iI.Image")));
            this.picExpandHover.Location = new System.Drawing.Point(486, 34);
            this.picExpandHover.Name = "picExpandHover";
            this.picExpandHover.Size = new System.Drawing.Size(13, 439);
            this.picExpandHover.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picExpandHover.TabIndex = 10;
            this.picExpandHover.TabStop = false;
            // 
            // picCollapse
            // 
            this.picCollapse.Image = ((System.Drawing.Image)(resources.GetObject("puPfHiY9Eh.Image")));
            this.picCollapse.Location = new System.Drawing.Point(486, 34);
            this.picCollapse.Name = "picCollapse";
            this.picCollapse.Size = new System.Drawing.Size(13, 439);
            this.picCollapse.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picCollapse.TabIndex = 11;
            this.picCollapse.TabStop = false;
            // 
            // picExpand
            // 
            this.picExpand.Image = ((System.Drawing.Image)(resources.GetObject("r3XfJ6DcKJ.Image")));
            this.picExpand.Location = new System.Drawing.Point(486, 34);
            this.picExpand.Name = "picExpand";
            this.picExpand.Size = new System.Drawing.Size(13, 439);
            this.picExpand.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.picExpand.TabIndex = 12;
            this.picExpand.TabStop = false;
            // 
            // picCloseActive
            // 
            this.picCloseActive.Image = ((System.Drawing.Image)(resources.GetObject("SyofgxPvAL.Image")));
            this.picCloseActive.Location = new System.Drawing.Point(486, 479);
            this.picCloseActive.Name = "picCloseActive";
            this.picCloseActive.Size = new System.Drawing.Size(26, 26);
            this.picCloseActive.TabIndex = 13;
            this.picCloseActive.TabStop = false;
            this.picCloseActive.Visible = false;
            // 
            // picCloseNormal
            // 
            this.picCloseNormal.Image = ((System.Drawing.Image)(resources.GetObject("JqdfBMGX7Q.Image")));
            this.picCloseNormal.Location = new System.Drawing.Point(486, 508);
            this.picCloseNormal.Name = "picCloseNormal";
            this.picCloseNormal.Size = new System.Drawing.Size(26, 26);
            this.picCloseNormal.TabIndex = 13;
            this.picCloseNormal.TabStop = false;
            this.picCloseNormal.Visible = false;
            // 
            // picLine
            // 
            this.picLine.Image = ((System.Drawing.Image)(resources.GetObject("lVcfm3EPdg.Image")));
            this.picLine.Location = new System.Drawing.Point(516, 499);
            this.picLine.Name = "picLine";
            this.picLine.Size = new System.Drawing.Size(276, 2);
            this.picLine.TabIndex = 13;
            this.picLine.TabStop = false;
            this.picLine.Visible = false;
            // 
            // pnlWidthRef
            // 
            this.pnlWidthRef.BackColor = System.Drawing.Color.Red;
            this.pnlWidthRef.Location = new System.Drawing.Point(2, 541);
            this.pnlWidthRef.Name = "pnlWidthRef";
            this.pnlWidthRef.Size = new System.Drawing.Size(512, 1);
            this.pnlWidthRef.TabIndex = 14;
            this.pnlWidthRef.Visible = false;
            // 
            // frmPub_Message
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(797, 546);
            this.Controls.Add(this.pnlWidthRef);
            this.Controls.Add(this.picLine);
            this.Controls.Add(this.picCloseNormal);
            this.Controls.Add(this.picCloseActive);
            this.Controls.Add(this.pnlFiles);
            this.Controls.Add(this.picSplitter);
            this.Controls.Add(this.txtInput);
            this.Controls.Add(this.txtHistory);
            this.Controls.Add(this.lnkScreenshot);
            this.Controls.Add(this.lnkSendFile);
            this.Controls.Add(this.lnkHistory);
            this.Controls.Add(this.btnSend);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.picExpand);
            this.Controls.Add(this.picCollapse);
            this.Controls.Add(this.picExpandHover);
            this.Controls.Add(this.picCollapseHover);
            this.KeyPreview = true;
            this.Name = "frmPub_Message";
            this.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultLocation;
            this.Text = "正在与 XXXX 对话";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmPub_Message_FormClosing);
            this.Load += new System.EventHandler(this.frmPub_Message_Load);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmPub_Message_KeyDown);
            ((System.ComponentModel.ISupportInitialize)(this.picSplitter)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCollapseHover)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picExpandHover)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCollapse)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picExpand)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCloseActive)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picCloseNormal)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picLine)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #region 控件初始化区
        /// <summary>
        /// Controls created in InitializeComponent; pnlFiles holds the per-transfer panels built by
        /// AddFilePanel.
        /// </summary>
        private IContainer components;
        private Button btnClose;
        private Button btnSend;
        private LinkLabel lnkHistory;
        private LinkLabel lnkSendFile;
        private LinkLabel lnkScreenshot;
        private RichTextBox txtHistory;
        private RichTextBox txtInput;
        private PictureBox picSplitter;
        private Panel pnlFiles;
        private PictureBox picCollapseHover;
        private PictureBox picExpandHover;
        private PictureBox picCollapse;
        private PictureBox picExpand;
        private PictureBox picCloseActive;
        private PictureBox picCloseNormal;
        private PictureBox picLine;
        private Panel pnlWidthRef;

        #endregion

        /// <summary>
        /// States of a transfer panel, stored as their integer in the L3 label. ReadyAccept:
        /// request sent, awaiting a reply. Accepting: set on the receiver when it accepts and on
        /// the sender when the reply arrives. RejectAccept: refused, terminated or failed.
        /// AcceptSucess: all data sent or written.
        /// </summary>
        private enum FileState
        {
            Init,
            ReadyAccept,
            Accepting,
            RejectAccept,
            AcceptSucess
        }
    }
}
