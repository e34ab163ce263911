/*
 * Runs the main contact window of an instant-messaging client: it loads the user's contacts,
 * groups and departments through a repository and draws them as a tree, then keeps that tree and
 * the per-contact chat windows up to date as server messages arrive. Server messages enter through
 * DealImServerMsg, which updates the shared online-id list m_onLineContacts and either rebuilds
 * the whole tree with InitTree or only recolors matching nodes with ChangeTreeColor. Every tree
 * node key follows one naming scheme ("N0", "N1", "D<dept>", "G<group>", and user leaves ending in
 * "-U-<id>"), and the menu handlers parse the user id back out of that key with GetClickedNode.
 * Closing the window only hides it; CloseForm is the real shutdown, which sends a logout to the
 * server and then disposes the socket, the chat windows and the message log.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using Ocx11;

namespace PELLEVIA
{
    public partial class frmPub_Main : baseForm
    {
        /// <summary>
        /// Contact repository. The constructor connects it before InitForm runs, because InitTree
        /// reads through it.
        /// </summary>
        private ESUserRepo eu_r;
        /// <summary>
        /// Contact relations for the logged-in user, each with a contact id and a group name.
        /// GetContacts refreshes this on every InitTree.
        /// </summary>
        private ImUserContacts icu_s;
        /// <summary>
        /// User records of the contacts. Tree nodes and chat windows look them up by id.
        /// </summary>
        private ESUsers m_users = new ESUsers();
        /// <summary>
        /// Group names, reloaded by Group2Tree on each rebuild and kept in step by group create and
        /// delete.
        /// </summary>
        private List<string> m_grps;
        /// <summary>
        /// Ids of online contacts, held as strings, so lookups use uid.ToString().
        /// </summary>
        private List<string> m_onLineContacts = new List<string>();
        Thread t;
        private bool m_openIm = false;
        private bool m_hiden = false;

        /// <summary>
        /// Exposes the contact records from the latest InitTree.
        /// </summary>
        public ESUsers ContactUsers
        {
            get
            {
                return m_users;
            }
        }

        public List<string> ContactGrp
        {
            get
            {
                return m_grps;
            }
        }

        public ImUserContacts ContactsUsersIm
        {
            get
            {
                return icu_s;
            }
        }

        /// <summary>
        /// InitializeComponent has to run first, because InitForm touches the designer controls.
        /// The repository connects before InitForm for the same reason, since InitTree loads
        /// contacts through it.
        /// </summary>
        public frmPub_Main()
        {
            InitializeComponent();

            eu_r = new ESUserRepo();
            eu_r.Connect(Global.g_connState, "", "");
            // The message log created here is the one that CloseIm disposes.
            Global.g_msgLog = new cMsgLog("im");
            InitForm();
        }

        /// <summary>
        /// 显示窗体并获取窗体的返回值
        /// </summary>
        /// <returns></returns>
        public DialogResult ShowAndReturn()
        {
            // ShowDialog blocks until the form closes. A close only gets through when DialogResult
            // is Retry (see FormClosing), so in practice this returns Retry after a re-login.
            this.ShowDialog();
            return this.DialogResult;
        }

        private void frmPub_Main_Load(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Closing the window only hides it. The close is cancelled unless re-login was chosen, so the form stays alive
        /// and keeps receiving server messages. Real shutdown goes through CloseForm.
        /// </summary>
        private void frmPub_Main_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Retry is set by mPopReLogin_Click. Setting DialogResult on a modal form closes it,
            // and letting that close through is what ends ShowDialog.
            if (this.DialogResult == DialogResult.Retry)
            {
                return;
            }
            this.Hide();
            e.Cancel = true;
        }

        /// <summary>
        /// 关闭窗体
        /// </summary>
        /// <returns></returns>
        public bool CloseForm()
        {
            // Holds true only once a window reports a transfer in progress; the loop stops at the
            // first one it finds.
            bool isfileSending = false;
            if (Global.g_sendWndList.Count > 0)
            {
                foreach (frmPub_Message item in Global.g_sendWndList.Values)
                {
                    isfileSending = item.HasFileSending();
                    if (isfileSending == true)
                    {
                        break;
                    }
                }

                if (isfileSending == true)
                {
                    // On No the method returns false with the socket and every window still open,
                    // so the caller must not treat the session as closed.
                    if (MessageBox.Show("您确定要中断文件传送吗？", "提示信息", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                    {
                        foreach (frmPub_Message item in Global.g_sendWndList.Values)
                        {
                            // Every window is told to stop, not only the one that was found
                            // sending.
                            item.TerminateFile(false);
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
            }


            // Builds the logout message. The session key is "<user id>:<db>" in lower case, so
            // user 42 on db "Sales" gives "42:sales".
            cMsgInfoNew mi = new cMsgInfoNew();
            mi.MsgInfo.ESop = CESEnum_IMesop.Logout;
            mi.MsgInfo.StopSesIds = (Global.g_user.Id + ":" + Global.g_connState.db).ToLower();
            mi.UserInfo.IsIm = true;
            mi.UserInfo.Db = Global.g_connState.db;
            mi.UserInfo.Uid = Global.g_user.Id.ToString();
            // The logout has to go out before CloseIm disposes the socket.
            Global.g_socket.SendMsg(mi.ToXml());

            CloseIm();
            return true;
        }

        private void CloseIm()
        {
            Global.g_socket.Dispose();
            Global.DisposeSendWnd();
            Global.g_msgLog.Dispose();
        }

        /// <summary>
        /// 初始化窗体
        /// </summary>
        private void InitForm()
        {
            // Hides the user and help links and the separator, then moves the settings link into
            // the freed space.
            llbUser.Visible = false;
            llbHelp.Visible = false;
            lblSp.Visible = false;
            llbSetting.Location = new Point(216, 9);
            // The saved show-offline choice has to be read before InitTree, because
            // ShowOnlineContact filters nodes by this check state.
            mPopShowOfflineContacts.Checked = modXmlSetting.GetShowOffline();
            InitTree();
        }

        /// <summary>
        /// 处理IM服务器消息
        /// </summary>
        /// <param name="mi"></param>
        public void DealImServerMsg(cMsgInfoNew mi)
        {
            // Server messages can arrive off the UI thread. Invoke re-enters this method on the UI
            // thread and blocks until it returns.
            if (this.InvokeRequired)
            {
                dlgShowMsg d = new dlgShowMsg(DealImServerMsg);
                this.Invoke(d, new object[] { mi });
            }
            else
            {
                // SourceId can hold several user ids separated by commas.
                switch (mi.MsgInfo.SourceType)
                {
                    case CESEnum_ImQSourceType.OfflineImUsers:    //用户上线
                    case CESEnum_ImQSourceType.OnlineImUsers:
                        SelectOnlineUser(mi.MsgInfo.SourceId);
                        // When offline contacts are hidden, a status change alters which nodes
                        // exist, so the whole tree is rebuilt. When they are shown, all nodes
                        // already exist and only their icons need to change.
                        if (mPopShowOfflineContacts.Checked == false)
                        {
                            InitTree();
                        }
                        else
                        {
                            ChangeTreeColor(tv.Nodes, mi.MsgInfo.SourceId, true);
                        }
                        break;
                    case CESEnum_ImQSourceType.NewOnlineImUsers:    //用户下线
                        RemoveUser(mi.MsgInfo.SourceId);
                        if (mPopShowOfflineContacts.Checked == false)
                        {
                            InitTree();
                        }
                        else
                        {
                            ChangeTreeColor(tv.Nodes, mi.MsgInfo.SourceId, false);
                        }
                        break;
                    case CESEnum_ImQSourceType.HelloTalkMsg:   //对方发送过来的聊天消息
                        // Creates the chat window hidden if none is open for the sender yet, then
                        // passes it the message.
                        frmPub_Message fs = GetSendWnd(int.Parse(mi.UserInfo.Uid), mi.UserInfo.UserName);
                        fs.ShowMsg(mi);
                        break;
                    case CESEnum_ImQSourceType.NotifyRequestSendfile:  //有对方发送文件接收请求
                    case CESEnum_ImQSourceType.NotifyAcceptSendfile: //对方接受文件传送
                    case CESEnum_ImQSourceType.NotifyReceiverReadyfile: //对方接受文件传送已经准备就绪
                    case CESEnum_ImQSourceType.NotifyUnknownReceiverfile: //对方不存在
                    case CESEnum_ImQSourceType.NotifyCancelSendfile:   //取消发送文件请求成功
                        // Only a file request may open a new chat window. Every other file notice
                        // is dropped when no window exists for that user, since no transfer was
                        // started there.
                        if (mi.MsgInfo.SourceType != CESEnum_ImQSourceType.NotifyRequestSendfile && !Global.ContainsSendWnd(int.Parse(mi.UserInfo.Uid)))
                        {
                            return;
                        }
                        fs = GetSendWnd(int.Parse(mi.UserInfo.Uid), mi.UserInfo.UserName);
                        fs.DealFileMsg(mi);
                        break;
                    // Updates the online list and rebuilds the tree so the contact set read from
                    // the repository is drawn again.
                    case CESEnum_ImQSourceType.NewContact:
                        RemoveUser(mi.MsgInfo.SourceId);
                        InitTree();
                        break;
                    case CESEnum_ImQSourceType.DelContactUser:
                        SelectOnlineUser(mi.MsgInfo.SourceId);
                        InitTree();
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// 获取发送窗体对象
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="userName"></param>
        /// <returns></returns>
        private frmPub_Message GetSendWnd(int userId, string userName)
        {
            // Off the UI thread this marshals the call and returns null. The result of the
            // marshalled call is discarded.
            if (this.InvokeRequired)
            {
                dlgGetSendWnd d = new dlgGetSendWnd(GetSendWnd);
                this.Invoke(d, new object[] { userId, userName });
                return null;
            }
            else
            {
                if (!Global.ContainsSendWnd(userId))
                {
                    // Opens the window with shown=false, so an incoming message does not bring it
                    // to the front.
                    NewSendWnd(userId, userName, false);
                }
                // The returned window is read from Global's window list, not taken from
                // NewSendWnd.
                frmPub_Message fs = Global.GetSendWnd(userId);
                return fs;
            }
        }

        /// <summary>
        /// Walks the tree recursively and switches the icon of every user leaf whose key ends in
        /// "-U-&lt;id&gt;" for any id in srcid. One user can appear under recent contacts, friends
        /// and a group at the same time, and all of those copies are updated. Matching uses the
        /// whole suffix, so id "4" matches "N1-U-4" but not "N1-U-42".
        /// </summary>
        private void ChangeTreeColor(TreeNodeCollection tn, string srcid, bool isOnline)
        {
            if (string.IsNullOrEmpty(srcid))
            {
                return;
            }
            string httalkids = srcid;
            string[] httalkArr = httalkids.Split(',');
            foreach (TreeNode item in tn)
            {
                // Nodes with children are only searched, never recolored. Empty category nodes are
                // tested, but their keys never end in "-U-".
                if (item.Nodes.Count == 0)
                {
                    foreach (string id in httalkArr)
                    {
                        if (item.Name.EndsWith("-U-" + id))
                        {
                            if (isOnline == true)
                            {
                                item.ImageKey = "online";
                                item.SelectedImageKey = "online";
                            }
                            else
                            {
                                item.ImageKey = "offline";
                                item.SelectedImageKey = "offline";
                            }
                        }
                    }
                }
                else
                {
                    ChangeTreeColor(item.Nodes, srcid, isOnline);
                }
            }
        }

        /// <summary>
        /// Adds each comma-separated id to the online list, skipping ids that are already there so
        /// the list has no duplicates.
        /// </summary>
        private void SelectOnlineUser(string sourceId)
        {
            if (string.IsNullOrEmpty(sourceId))
            {
                return;
            }
            string[] userIds = sourceId.Split(',');
            for (int i = 0; i < userIds.Length; i++)
            {
                if (!this.m_onLineContacts.Contains(userIds[i]))
                {
                    this.m_onLineContacts.Add(userIds[i]);
                }
            }
        }

        /// <summary>
        /// Removes each comma-separated id from the online list. Ids that are not in the list are
        /// ignored.
        /// </summary>
        private void RemoveUser(string sourceId)
        {
            if (string.IsNullOrEmpty(sourceId))
            {
                return;
            }
            string[] userIds = sourceId.Split(',');
            for (int i = 0; i < userIds.Length; i++)
            {
                if (this.m_onLineContacts.Contains(userIds[i]))
                {
                    this.m_onLineContacts.Remove(userIds[i]);
                }
            }
        }

        /// <summary>
        /// 初始化联系人树
        /// </summary>
        private void InitTree()
        {
            // The order matters. GetContacts must fill icu_s and m_users before any node is built,
            // "N0" must exist before Recent2Tree adds children under it, and "N1" must exist
            // before Dept2Tree. Any exception is reported and leaves the tree partly built.
            try
            {
                this.GetContacts();			// 获取联系人信息
                tv.ShowPlusMinus = false;
                //清空树的节点
                tv.Clear();
                // 最近联系人
                tv.AddNode("N0", ResourceControl.LoadResString("392", "最近联系人"), "", "right",
                           "", false, true /* isexpand */, false);

                this.Recent2Tree();
                //// 我的所有好友
                tv.AddNode("N1", ResourceControl.LoadResString("393", "我的好友"), "", "right",
                           "", false, false /* isexpand */, false);

                this.Dept2Tree();

                this.Group2Tree();			    //构建普通组节点

                this.ExpendNode();
            }
            catch (Exception e)
            {
                ErrorControl.EchoError(this, -1, "Error in frmPub_Main.InitTree():" + e.Message, "");
            }
        }

        /// <summary>
        /// 展开节点
        /// </summary>
        private void ExpendNode()
        {
            // Friends are always expanded. Among top-level nodes only group keys ("G" + name)
            // contain "G", so every group is expanded as well.
            tv.GetNode("N1").Expand();
            foreach (TreeNode node in tv.Nodes)
            {
                if (node.Name.Contains("G"))
                {
                    node.Expand();
                }
            }
        }

        /// <summary>
        /// 获取联系人信息
        /// </summary>
        private void GetContacts()
        {
            // A null result is a load error. An empty result returns early and leaves m_users as
            // it was, which is an empty ESUsers on the first load.
            icu_s = eu_r.GetImUserContact(Global.g_user.Id, "");
            if (icu_s == null)
            {
                ErrorControl.EchoError(this, eu_r.ErrNumber, "Error in GetAllContacts:" + eu_r.ErrDescription, "");
                return;
            }
            if (icu_s.Count == 0)
            {
                return;
            }
            string contactIds = "";
            foreach (ImUserContact icu in icu_s)
            {
                // Collects every contact id into one string, passing "," as separator, for the
                // user query below.
                Pubfunc.f_appItemToList(icu.ContactId.ToString(), ref contactIds, ",", false);
            }

            m_users = eu_r.GetList("", 0, -1, "", false, contactIds, true, 0, false, true, false);
        }

        /// <summary>
        /// 最近联系人
        /// </summary>
        private void Recent2Tree()
        {
            // Each recent entry is "<id>@..." and only the part before '@' is used, so "42@x"
            // gives user 42. Entries that are no longer contacts, or that are hidden as offline,
            // are skipped.
            List<string> userlist = modXmlSetting.GetRecent(Global.g_connState.server, Global.g_imUser.ImId);
            ESUser eu_s;
            foreach (string recentEntry in userlist)
            {
                eu_s = m_users.ItemById(int.Parse(recentEntry.Split('@')[0]));
                if (eu_s != null)
                {
                    if (ShowOnlineContact(eu_s.Id))
                    {
                        tv.AddNode("N0-U-" + eu_s.Id, string.IsNullOrEmpty(eu_s.DispName) ? eu_s.Name : eu_s.DispName, "N0",
                                  m_onLineContacts.Contains(eu_s.Id.ToString()) ? "online" : "offline", "", false, false, false);
                    }
                }
            }
        }

        /// <summary>
        /// Adds a single user to recent contacts after the tree has been built. It does nothing if
        /// the node already exists, if the id is not a contact, or if the user is offline while
        /// offline contacts are hidden.
        /// </summary>
        public void Recent2Tree(int userId)
        {
            string nodename = "N0-U-" + userId.ToString();
            if (tv.GetNode("N0").Nodes.ContainsKey(nodename))
            {
                return;
            }
            ESUser eu_s = m_users.ItemById(userId);
            if (eu_s == null)
            {
                return;
            }
            if (ShowOnlineContact(eu_s.Id))
            {
                tv.AddNode("N0-U-" + userId, string.IsNullOrEmpty(eu_s.DispName) ? eu_s.Name : eu_s.DispName, "N0",
                          m_onLineContacts.Contains(eu_s.Id.ToString()) ? "online" : "offline", "", false, false, false);
            }
        }

        /// <summary>
        /// 我的好友
        /// </summary>
        private void Dept2Tree()
        {
            //根据软件设置获取界面是否需要展开部门
            bool 树图是否显示部门 = modXmlSetting.GetShowDept();
            // The flat layout puts every visible contact directly under "N1".
            if (树图是否显示部门 == false)
            {
                foreach (ESUser item in m_users)
                {
                    if (ShowOnlineContact(item.Id))
                    {
                        tv.AddNode("N1-U-" + item.Id, string.IsNullOrEmpty(item.DispName) ? item.Name : item.DispName, "N1",
                                m_onLineContacts.Contains(item.Id.ToString()) ? "online" : "offline", "", false, false, false);
                    }
                }
            }
            else
            {
                // Collects the dept paths of the visible contacts, so that only departments
                // holding a visible contact get a node.
                string deptpath = "";
                foreach (ESUser item in m_users)
                {
                    if (ShowOnlineContact(item.Id))
                    {
                        Pubfunc.f_appItemToList(item.DeptPath, ref deptpath, ",", false);
                    }
                }

                ESDepts ed_s = GetDepts();
                if (ed_s == null)
                {
                    return;
                }
                foreach (ESDept item in ed_s)
                {
                    if (Pubfunc.f_itemExists(item.Id.ToString(), deptpath, ".") == true)
                    {
                        // Top-level departments (SuperId 0) hang under "N1", and the others under
                        // their parent's "D<id>" key, so the tree nests by SuperId.
                        if (item.SuperId == 0)
                        {
                            tv.AddNode("D" + item.Id, item.Name, "N1", "right", "", false, false, false);
                        }
                        else
                        {
                            tv.AddNode("D" + item.Id, item.Name, "D" + item.SuperId, "right", "", false, false, false);
                        }
                    }
                }
                foreach (ESUser item in m_users)
                {
                    if (ShowOnlineContact(item.Id))
                    {
                        // In this layout each contact hangs under its own department node
                        // "D<DeptId>".
                        tv.AddNode("N1-U-" + item.Id, string.IsNullOrEmpty(item.DispName) ? item.Name : item.DispName, "D" + item.DeptId,
                                m_onLineContacts.Contains(item.Id.ToString()) ? "online" : "offline", "", false, false, false);
                    }
                }
            }
        }
        /// <summary>
        /// 普通组
        /// </summary>
        private void Group2Tree()
        {
            // A null list is an error and stops the group build. This runs after the friends
            // section, so those nodes stay in place.
            m_grps = eu_r.GetImContactGrp(Global.g_user.Id);
            if (m_grps == null)
            {
                ErrorControl.EchoError(this, eu_r.ErrNumber, "Error in Group2Tree:" + eu_r.ErrDescription, "");
                return;
            }
            ESUser eu_s;
            foreach (string item in m_grps)
            {
                // Every group gets a top-level node, even when it is empty. Members are then found
                // by scanning all relations for a matching group name.
                tv.AddNode("G" + item, item, "", "right", "", false, false, false);
                foreach (ImUserContact icu in icu_s)
                {
                    //分组节点下
                    if (!string.IsNullOrEmpty(icu.GrpName) && icu.GrpName == item)
                    {
                        eu_s = m_users.ItemById(icu.ContactId);
                        if (eu_s != null && ShowOnlineContact(eu_s.Id))
                        {
                            // Group members use the key "G-U-<id>". Its "-U-" marks the node as a
                            // user, which is how the click handlers tell it apart from the group
                            // node itself.
                            tv.AddNode("G-U-" + icu.ContactId, string.IsNullOrEmpty(eu_s.DispName) ? eu_s.Name : eu_s.DispName, "G" + item,
                                       m_onLineContacts.Contains(icu.ContactId.ToString()) ? "online" : "offline", "", false, false, false);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Opens its own department repository for this read. On a null list or an exception it
        /// reports the error and returns null, and Dept2Tree then adds no department or user nodes.
        /// </summary>
        private ESDepts GetDepts()
        {
            try
            {
                ESDepts ed_s;
                ESDeptRepo ed_r = new ESDeptRepo();
                ed_r.Connect(Global.g_connState, "", "");

                ed_s = ed_r.GetList(-1, "");
                if (ed_s == null)
                {
                    ErrorControl.EchoError(this, -1, "Error in GetDepts:" + ed_r.ErrDescription, "");
                    return null;
                }
                return ed_s;
            }
            catch (Exception e)
            {
                ErrorControl.EchoError(this, -1, "Error in GetDepts():" + e.Message, "");
                return null;
            }
        }

        /// <summary>
        /// 构造右键菜单
        /// </summary>
        /// <param name="tag"></param>
        private void MoveGrpItems(string tag)
        {
            // The submenu is rebuilt on every right-click, so it always reflects the contact's
            // current group.
            mPopMove2Grp.DropDownItems.Clear();
            if (m_grps == null || m_grps.Count == 0)
            {
                return;
            }
            ToolStripMenuItem item;
            // Looks up the contact's relation to find its current group.
            int userid = GetClickedNode(tag);
            ImUserContact icu = icu_s.ItemById(userid);
            // "My friends" (key "N1") is offered only to a contact that is in a group; choosing it
            // moves the contact out of any group.
            if (!string.IsNullOrEmpty(icu.GrpName))
            {
                item = new ToolStripMenuItem(ResourceControl.LoadResString("393", "我的好友"));
                item.Name = "N1";
                item.Click += new EventHandler(mPopMove2Grp_Click);
                mPopMove2Grp.DropDownItems.Add(item);
            }
            foreach (string s in m_grps)
            {
                // Skips the group the contact is already in. With groups A and B and a contact in
                // A, the menu shows "My friends" and "B".
                if (s == icu.GrpName)
                {
                    continue;
                }
                item = new ToolStripMenuItem(s);
                item.Name = "G" + s;
                item.Click += new EventHandler(mPopMove2Grp_Click);
                mPopMove2Grp.DropDownItems.Add(item);
            }
        }

        /// <summary>
        /// 获取选中节点

        /// </summary>
        private int GetClickedNode(string tag)
        {
            // Takes the text after the last '-' as the user id, so "N1-U-42", "N0-U-42" and
            // "G-U-42" all give 42. A key without a numeric tail throws FormatException.
            string[] strs = tag.Split('-');
            int userid = int.Parse(strs[strs.Length - 1]);
            return userid;
        }

        /// <summary>
        /// 查看此人是否在线
        /// </summary>
        /// <param name="uid"></param>
        /// <returns></returns>
        private bool ShowOnlineContact(int uid)
        {
            // With show-offline checked every contact is shown. Otherwise a contact is shown only
            // if its id is in the online list.
            if (mPopShowOfflineContacts.Checked)
            {
                return true;
            }
            else if (m_onLineContacts.Contains(uid.ToString()))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// 点击右下设置键
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void llbSetting_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            bool b = false;
            // Rebuilds the tree only when Setting reports a change through b.
            CesControl.Setting(ref b, true);
            if (b == true)
            {
                InitTree();
            }
        }

        /// <summary>
        /// 帮助
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void llbHelp_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            this.contextMenuStrip1.Show(Control.MousePosition.X, Control.MousePosition.Y);
        }

        /// <summary>
        /// 右键小齿轮菜单
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void llbContact_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            this.popMenu.Show(Control.MousePosition.X, Control.MousePosition.Y);
        }

        /// <summary>
        /// 消息记录
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void llbMsgLog_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            CesControl.MsgLog(0);
        }

        /// <summary>
        /// 显示离线联系人
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mPopShowOfflineContacts_Click(object sender, EventArgs e)
        {
            // Toggles the check, saves it as "1" or "0", and rebuilds, because the set of visible
            // nodes depends on it.
            mPopShowOfflineContacts.Checked = !mPopShowOfflineContacts.Checked;
            modXmlSetting.SetShowOffline(mPopShowOfflineContacts.Checked ? "1" : "0");
            InitTree();
        }

        /// <summary>
        /// 添加联系人窗体
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void 添加联系人ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            frmPub_FindContacts f_fc = new frmPub_FindContacts();
            // The dialog receives the current contact records, and the tree is rebuilt only when
            // it closes with OK.
            if (f_fc.ShowAndReturn(m_users) == DialogResult.OK)
            {
                //info: 添加联系人时更新
                InitTree();
            }
        }

        /// <summary>
        /// 创建分组
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void 创建分组ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string groupname = "";
            //打开 创建分组窗体
            frmPub_CreateGroup f_CreateGroup = new frmPub_CreateGroup();
            if (f_CreateGroup.ShowAndReturn(ref groupname) == DialogResult.OK)
            {
                // Adds the group node and list entry in place, without a rebuild. The group key is
                // "G" + name, the same form that Group2Tree and mPopDelGrp use.
                tv.AddNode("G" + groupname, groupname, "", "right", "", false, false, false);
                m_grps.Add(groupname);
            }
        }

        /// <summary>
        /// 联系我们
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void 联系我们ToolStripMenuItem_Click(object sender, EventArgs e)
        {
            CesControl.ContactUs();
        }

        /// <summary>
        /// 关于eTALK
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void 关于eTALKToolStripMenuItem_Click(object sender, EventArgs e)
        {
            CesControl.About();
        }

        /// <summary>
        /// 发送
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mPopSend_Click(object sender, EventArgs e)
        {
            // Acts on the node that tv_NodeMouseClick selected just before it opened this menu.
            NewSendWnd(GetClickedNode(tv.SelectedNode.Name), tv.SelectedNode.Text);
        }

        /// <summary>
        /// 删除联系人
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mPopDelContact_Click(object sender, EventArgs e)
        {
            TreeNode node = tv.SelectedNode;
            if (MessageBox.Show(ResourceControl.GetErrMsg(327, node.Text), ResourceControl.LoadResString("14", "提示"),
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
            {
                return;
            }
            int delId = GetClickedNode(node.Name);
            // On a failed repository delete, the error is shown and the server, tree and windows
            // are left untouched.
            if (!eu_r.DelImContact(Global.g_user.Id, delId))
            {
                ErrorControl.EchoError(this, eu_r.ErrNumber, eu_r.ErrDescription, "");
                return;
            }
            // Tells the server about the change, addressed to the removed contact as "<id>:<db>"
            // in lower case, so user 7 on db "Sales" gives "7:sales".
            cMsgInfoNew mi_s = new cMsgInfoNew();
            mi_s.MsgInfo.ESop = CESEnum_IMesop.ContactToServer;
            mi_s.MsgInfo.SourceId = Global.g_user.Id.ToString();
            mi_s.MsgInfo.SourceType = CESEnum_ImQSourceType.NewContact;
            mi_s.UserInfo.ToJid = (delId + ":" + Global.g_connState.db).ToLower();
            Global.g_socket.SendMsg(mi_s.ToXml());
            InitTree();
            // Any chat window still open with the removed contact is closed.
            if (Global.g_sendWndList.ContainsKey(delId))
            {
                frmPub_Message frm = Global.g_sendWndList[delId];
                if (frm != null)
                {
                    frm.Close();
                }
            }
        }

        /// <summary>
        /// 删除联系人组
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mPopDelGrp_Click(object sender, EventArgs e)
        {
            TreeNode node = tv.SelectedNode;
            // Members are first moved out of the group (group name "") so no relation keeps the
            // deleted group's name. Child keys are "G-U-<id>", so GetClickedNode gives each member
            // id.
            if (node.Nodes.Count > 0)
            {
                string contacts = "";
                foreach (TreeNode tn in node.Nodes)
                {
                    Pubfunc.f_appItemToList(GetClickedNode(tn.Name).ToString(), ref contacts, ",", false);
                }
                if (!eu_r.UpdateContactGrp(Global.g_user.Id, contacts, ""))
                {
                    ErrorControl.EchoError(this, eu_r.ErrNumber, eu_r.ErrDescription, "");
                    return;
                }
            }
            // The key minus its leading "G" is the group name, so "GFriends" gives "Friends".
            if (!eu_r.DelImContactGrp(Global.g_user.Id, node.Name.Substring(1)))
            {
                ErrorControl.EchoError(this, eu_r.ErrNumber, eu_r.ErrDescription, "");
                return;
            }
            tv.Remove(node.Name);
            m_grps.Remove(node.Name.Substring(1));
        }

        /// <summary>
        /// 移动到组子项
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mPopMove2Grp_Click(object sender, EventArgs e)
        {
            ToolStripMenuItem item = (ToolStripMenuItem)sender;
            string grp;
            switch (item.Name)
            {
                // The "N1" entry from MoveGrpItems means no group, so the contact is stored with
                // an empty group name.
                case "N1":
                    grp = "";
                    break;
                default:
                    grp = item.Text;
                    break;
            }
            int c = GetClickedNode(tv.SelectedNode.Name);
            if (!eu_r.UpdateContactGrp(Global.g_user.Id, c.ToString(), grp))
            {
                ErrorControl.EchoError(this, eu_r.ErrNumber, eu_r.ErrDescription, "");
                return;
            }
            InitTree();
        }

        /// <summary>
        /// 重新登录
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mPopReLogin_Click(object sender, EventArgs e)
        {
            // Setting DialogResult on the modal form closes it; FormClosing lets Retry through,
            // and ShowAndReturn hands Retry to the caller.
            this.DialogResult = DialogResult.Retry;
        }

        /// <summary>
        /// 联系人控制菜单
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void llbUser_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            ShowByCMS(ShowCMS.userLink);
        }

        /// <summary>
        /// Shows the operate menu with only the items that fit the clicked target: send, delete and
        /// move for a user node, delete for a group node, and re-login for the user link.
        /// </summary>
        private void ShowByCMS(ShowCMS nodeType)
        {
            mPopSend.Visible = nodeType == ShowCMS.userNode;
            mPopDelContact.Visible = nodeType == ShowCMS.userNode;
            mPopMove2Grp.Visible = nodeType == ShowCMS.userNode;
            mPopDelGrp.Visible = nodeType == ShowCMS.groupNode;
            mPopReLogin.Visible = nodeType == ShowCMS.userLink;
            popOperate.Show(Control.MousePosition.X, Control.MousePosition.Y);
        }

        private void tv_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            if (e.Button != MouseButtons.Right)
            {
                return;
            }
            if (e.Node == null)
            {
                return;
            }
            // Only user leaves and group nodes get a menu. Category and department nodes are
            // ignored.
            if (!e.Node.Name.Contains("-U-") && !e.Node.Name.StartsWith("G"))
            {
                return;
            }
            // Selecting the node here is what lets the menu handlers read their target from
            // tv.SelectedNode.
            tv.SelectedNode = e.Node;
            // "G-U-<id>" also starts with "G", so a node counts as a group only when its key has
            // no "-U-".
            bool isgrp = e.Node.Name.StartsWith("G") && !e.Node.Name.Contains("-U-");
            if (isgrp == false)
            {
                MoveGrpItems(e.Node.Name);
            }
            ShowByCMS(isgrp ? ShowCMS.groupNode : ShowCMS.userNode);
        }
        /// <summary>
        /// 树形菜单展开后改变节点图标
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void tv_AfterExpand(object sender, TreeViewEventArgs e)
        {
            // Expanded container nodes show the "down" arrow, and collapsed ones switch back to
            // "right" (see tv_AfterCollapse).
            e.Node.ImageKey = "down";
            e.Node.SelectedImageKey = "down";
        }

        /// <summary>
        /// 树形菜单折叠后改变节点图标
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void tv_AfterCollapse(object sender, TreeViewEventArgs e)
        {
            e.Node.ImageKey = "right";
            e.Node.SelectedImageKey = "right";
        }

        /// <summary>
        /// 打开发送消息窗口
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void tv_NodeMouseDoubleClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            // Only user leaves open a chat. Double-clicks on category, department or group nodes
            // are ignored.
            if (!e.Node.Name.Contains("-U-"))
            {
                return;
            }
            NewSendWnd(GetClickedNode(e.Node.Name), e.Node.Text);
        }

        /// <summary>
        /// 新建发送窗体
        /// </summary>
        /// <param name="currentNodeid"></param>
        /// <param name="text"></param>
        /// <param name="shown"></param>
        private void NewSendWnd(int currentNodeid, string text, bool shown = true)
        {
            // At most one chat window is kept per user id. An existing one is restored and raised
            // only when shown is true; toggling TopMost brings it to the front without leaving it
            // pinned.
            if (Global.ContainsSendWnd(currentNodeid))
            {
                frmPub_Message f = Global.GetSendWnd(currentNodeid);
                if (shown)
                {
                    f.WindowState = FormWindowState.Normal;
                    f.TopMost = true;
                    f.TopMost = false;
                }
                return;
            }
            // The peer address is "<login>@<db>", so login "u01" on db "hr" gives "u01@hr". The
            // third argument is the inverse of shown.
            ESUser eu = m_users.ItemById(currentNodeid);
            frmPub_Message sendWnd = new frmPub_Message(currentNodeid, eu.Login + "@" + Global.g_connState.db, !shown);
            sendWnd.Text = text;
            sendWnd.Show();
        }

        /// <summary>
        /// Lets GetSendWnd re-enter itself on the UI thread through Invoke.
        /// </summary>
        private delegate frmPub_Message dlgGetSendWnd(int userId, string userName);

        /// <summary>
        /// Lets DealImServerMsg re-enter itself on the UI thread through Invoke.
        /// </summary>
        private delegate void dlgShowMsg(cMsgInfoNew mi);

        /// <summary>
        /// Chooses which operate-menu items ShowByCMS shows. Values start at 1.
        /// </summary>
        private enum ShowCMS
        {
            userLink = 1,
            userNode,
            groupNode
        }

        private void mFrmClose_Click(object sender, EventArgs e)
        {
            m_openIm = true;
            // This close still passes through FormClosing, which hides the form and cancels the
            // close unless DialogResult is Retry.
            this.Close();
        }

        private void notifyIcon1_DoubleClick(object sender, EventArgs e)
        {
            // Restores the form from the tray, hides the tray icon and rebuilds the tree so it
            // matches the current online list.
            this.Show();
            this.WindowState = FormWindowState.Normal;
            this.ShowInTaskbar = true;
            notifyIcon1.Visible = false;
            m_hiden = true;
            InitTree();
        }

        private void notifyIcon1_MouseClick(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Right)
            {
                // A right-click on the tray icon opens the menu that holds the exit item.
                ContextMenu.Show(Control.MousePosition.X, Control.MousePosition.Y);
            }
        }
    }
}
