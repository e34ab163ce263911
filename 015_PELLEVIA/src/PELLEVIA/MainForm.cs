/*
 * Runs the main contact-list window of an instant-messaging client. It rebuilds a tree of recent
 * contacts (N0), friends (N1, optionally nested under department nodes D<id>) and named groups
 * (G<name>) from repository data. Each user node shows an online or offline icon taken from the
 * onlineIds list, which presence messages keep up to date. HandleIncomingMessage moves socket
 * messages onto the UI thread and sends them to presence updates, chat windows or a shared notice
 * window. A background thread checks the connection, and setting DialogResult to Retry closes the
 * window so the caller of ShowMainDialog can log in again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Threading;
using Ocx11;
using ESClientAuto;

namespace PELLEVIA
{
	public class MainForm : BaseForm
	{
		/// <summary>
		/// Connected once in the constructor and reused for loading contacts and groups and for all
		/// delete and move calls.
		/// </summary>
		private ESUserRepo userRepo;
		public ESUsers Users => users;
		/// <summary>
		/// Replaced by LoadContacts with the users behind the current contact ids; node text and
		/// OpenChat look users up here by id.
		/// </summary>
		private ESUsers users;
		/// <summary>
		/// Contact records holding each contact's group name; reloaded on every RefreshTree.
		/// </summary>
		private ImUserContacts contacts;
		/// <summary>
		/// Group names in tree order; null when the repository call fails. createGroupItem_Click
		/// and deleteGroupItem_Click keep it in step with the G nodes.
		/// </summary>
		private List<string> groups;
		public List<string> Groups => groups;
		/// <summary>
		/// Ids, as strings, of users currently known to be online; presence messages add and remove
		/// entries and SetOnline(true) clears it.
		/// </summary>
		private List<string> onlineIds;

		private Thread monitorThread;

		/// <summary>
		/// Set only by the tray Exit item, so that FormClosing asks before a real exit instead of
		/// hiding the window to the tray.
		/// </summary>
		private bool exitRequested;
		/// <summary>
		/// Set when the window is restored from the tray; the next ordinary close is cancelled
		/// without hiding, and the flag is then cleared.
		/// </summary>
		private bool restoredFromTray;

		private IContainer components;
		private Panel headerPanel;
		private LinkLabel helpLink;
		private Label separatorLabel;
		private LinkLabel settingsLink;
		private LinkLabel userLink;
		private Panel dividerPanel;
		private MyTree contactTree;
		private LinkLabel contactLink;
		private LinkLabel messageLogLink;
		private PictureBox contactIcon;
		private PictureBox messageLogIcon;
		private ContextMenuStrip contactMenu;
		private ToolStripMenuItem showOfflineItem;
		private ToolStripMenuItem addContactItem;
		private ContextMenuStrip helpMenu;
		private ToolStripMenuItem contactUsItem;
		private ToolStripMenuItem aboutItem;
		private ToolStripMenuItem createGroupItem;
		private ContextMenuStrip operateMenu;
		private ToolStripMenuItem sendItem;
		private ToolStripMenuItem deleteContactItem;
		private ToolStripMenuItem moveToGroupItem;
		private ToolStripMenuItem deleteGroupItem;
		private ToolStripMenuItem reLoginItem;
		private ImageList treeImages;
		internal NotifyIcon trayIcon;
		internal ContextMenuStrip trayMenu;
		internal ToolStripMenuItem trayExitItem;

		public ImUserContacts Contacts => contacts;

		/// <summary>
		/// users and onlineIds exist before InitializeComponent, and InitView runs last because it
		/// needs userLink, showOfflineItem and the connected userRepo.
		/// </summary>
		public MainForm()
		{
			users = new ESUsers();
			onlineIds = new List<string>();
			InitializeComponent();
			userRepo = new ESUserRepo();
			userRepo.Connect(AppState.ConnectionState, "", "");
			AppState.CurrentScreen = new MessageLog("im");
			InitView();

			Microsoft.Win32.SystemEvents.PowerModeChanged += OnPowerModeChanged;
		}
		/// <summary>
		/// On resume from sleep, any running monitor thread is aborted and a fresh background
		/// thread starts, so polling begins again with a full 10-second wait.
		/// </summary>
		private void OnPowerModeChanged(object sender, Microsoft.Win32.PowerModeChangedEventArgs e)
		{
			if (e.Mode == Microsoft.Win32.PowerModes.Resume)
			{
				if (monitorThread != null)
				{
					monitorThread.Abort();
				}
				monitorThread = new Thread(MonitorConnection);
				monitorThread.IsBackground = true;
				monitorThread.Start();
			}
		}
		/// <summary>
		/// Blocks until the window closes and returns its DialogResult, which is Retry after a
		/// re-login request or an OK in the reconnect dialog.
		/// </summary>
		public DialogResult ShowMainDialog()
		{
			ShowDialog();
			return base.DialogResult;
		}
		/// <summary>
		/// The monitor starts on Load rather than in the constructor because its Invoke calls need
		/// the window handle to exist.
		/// </summary>
		private void MainForm_Load(object sender, EventArgs e)
		{
			monitorThread = new Thread(MonitorConnection);
			monitorThread.IsBackground = true;
			monitorThread.Start();
		}
		private delegate void SetOnlineHandler(bool online);
		/// <summary>
		/// Called from the monitor and from other threads, so it re-invokes itself on the UI thread
		/// first. Going online clears onlineIds and rebuilds the tree, so every contact shows
		/// offline until new presence messages arrive.
		/// </summary>
		private void SetOnline(bool online)
		{
			if (base.InvokeRequired)
			{
				SetOnlineHandler value = new SetOnlineHandler(SetOnline);
				object[] args = new object[1];
				args[0] = online;
				base.Invoke(value, args);
				return;
			}
			if (online)
			{
				onlineIds.Clear();
				RefreshTree();
				userLink.Text = AppState.CurrentUser.DispName + UiTranslator.Translate("391", "（在线）");
				return;
			}
			userLink.Text = AppState.CurrentUser.DispName + UiTranslator.Translate("416", "（离线）");
		}
		/// <summary>
		/// Runs on a background thread and every 10 seconds has the window's thread poll the socket.
		/// On loss it marks the user offline and shows a login dialog; OK sets Retry so
		/// ShowMainDialog returns Retry to its caller.
		/// </summary>
		private void MonitorConnection()
		{
			while (true)
			{
				Thread.Sleep(10000);
				base.Invoke(new MethodInvoker(delegate
				{
					// A false result from SendInitialMessage counts as a lost connection; this
					// body runs on the UI thread because of the surrounding Invoke.
					if (!AppState.ImSocket.SendInitialMessage())
					{
						try
						{
							SetOnline(false);
							ReconnectDialog loginDialog = new ReconnectDialog();
							if (loginDialog.ShowReconnectDialog() == DialogResult.OK)
							{
								// Setting DialogResult on a window shown with ShowDialog closes
								// it, and FormClosing then takes the Retry path through
								// ConfirmExit.
								base.DialogResult = DialogResult.Retry;
							}
						}
						catch (Exception exception)
						{
							MessageHelper.ReportError(null, -1, exception.Message, "");
						}
					}
				}));
			}
		}
		/// <summary>
		/// Handles three cases. On Retry, ConfirmExit runs directly. After the tray Exit item, the
		/// user confirms and then ConfirmExit runs. Any other close is cancelled and the window
		/// hides to the tray. Only a close that goes through stops the monitor and removes the tray
		/// icon.
		/// </summary>
		private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
		{
			if (base.DialogResult != DialogResult.Retry)
			{
				if (exitRequested)
				{
					if (MessageBox.Show(UiTranslator.Translate("321", "您确定退出该程序？"), UiTranslator.Translate("14", "提示"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
					{
						if (!ConfirmExit())
						{
							e.Cancel = true;
						}
					}
					else
					{
						e.Cancel = true;
					}
				}
				else
				{
					// The window is never really closed from here; it is minimised and removed
					// from the taskbar, and the tray icon balloon tells the user how to bring it
					// back.
					e.Cancel = true;
					if (!restoredFromTray)
					{
						base.WindowState = FormWindowState.Minimized;
						base.ShowInTaskbar = false;
						trayIcon.Visible = true;
						trayIcon.Text = UiTranslator.Translate("R307", "用户名: ") + AppState.CurrentUser.DispName;
						trayIcon.BalloonTipText = UiTranslator.Translate("R417", "双击托盘图标还原窗口");
						trayIcon.ShowBalloonTip(2000);
					}
					restoredFromTray = false;
				}
				// Cleared after each attempt, so a cancelled exit does not make the next plain
				// close quit the program.
				exitRequested = false;
			}
			else if (!ConfirmExit())
			{
				e.Cancel = true;
			}
			if (!e.Cancel)
			{
				if (monitorThread != null)
				{
					monitorThread.Abort();
				}
				trayIcon.Dispose();
			}
		}
		/// <summary>
		/// Returns false, with nothing sent, only when a file transfer is active and the user
		/// declines to stop it. The loop stops at the first chat window that is sending. Otherwise
		/// it sends a logout whose StopSesIds is "&lt;userId&gt;:&lt;db&gt;" in lower case (user 42
		/// on db "Main" gives "42:main"), shuts down, and returns true.
		/// </summary>
		public bool ConfirmExit()
		{
			bool fileSending = false;
			if (AppState.OpenForms.Count > 0)
			{
				foreach (MessageForm im in AppState.OpenForms.Values)
				{
					fileSending = im.IsFileSending();
					if (fileSending)
					{
						break;
					}
				}
				if (fileSending)
				{
					if (MessageBox.Show("您确定要中断文件传送吗？", "提示信息", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
					{
						// Once the user agrees, every open chat window is told to close its
						// transfers, not only the one that was found sending.
						foreach (MessageForm im2 in AppState.OpenForms.Values)
						{
							im2.ConfirmCloseWithTransfers(false);
						}
					}
					else
					{
						return false;
					}
				}
			}
			cMsgInfoNew cMsgInfoNew = new cMsgInfoNew();
			cMsgInfoNew.MsgInfo.ESop = CESEnum_IMesop.ESqLogout;
			cMsgInfoNew.MsgInfo.StopSesIds = (AppState.CurrentUser.Id.ToString() + ":" + AppState.ConnectionState.db).ToLower();
			cMsgInfoNew.UserInfo.IsIm = true;
			cMsgInfoNew.UserInfo.Db = AppState.ConnectionState.db;
			cMsgInfoNew.UserInfo.Uid = AppState.CurrentUser.Id.ToString();
			AppState.ImSocket.Send(cMsgInfoNew.ToXml());
			Shutdown();
			return true;
		}
		/// <summary>
		/// Disconnects the socket, then closes all registered forms, then closes the message log,
		/// in that order.
		/// </summary>
		private void Shutdown()
		{
			AppState.ImSocket.Disconnect();
			AppState.CloseAllForms();
			AppState.CurrentScreen.CloseLog();
		}
		/// <summary>
		/// Sets the header text and the show-offline check from stored settings before the first
		/// tree build, since ShouldShow reads that check.
		/// </summary>
		private void InitView()
		{
			userLink.Text = AppState.CurrentUser.DispName + UiTranslator.Translate("391", "（在线）");
			showOfflineItem.Checked = SettingsStore.GetShowOffline();
			RefreshTree();
		}
		private delegate void SendMessageHandler(cMsgInfoNew mi);
		/// <summary>
		/// May be called from the socket thread, so it re-invokes itself on the UI thread and then
		/// branches on SourceType.
		/// </summary>
		public void HandleIncomingMessage(cMsgInfoNew mi)
		{
			if (base.InvokeRequired)
			{
				SendMessageHandler value = new SendMessageHandler(HandleIncomingMessage);
				object[] args = new object[1];
				args[0] = mi;
				base.Invoke(value, args);
				return;
			}
			if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgOnline || mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgAlive)
			{
				// SourceId may hold several comma-separated ids. When offline contacts are hidden,
				// nodes must appear or disappear, so the whole tree is rebuilt. When they are
				// shown, only the icons change.
				AddOnline(mi.MsgInfo.SourceId);
				if (!showOfflineItem.Checked)
				{
					RefreshTree();
					return;
				}
				UpdateNodeStatus(contactTree.Nodes, mi.MsgInfo.SourceId, true);
			}
			else if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgOffline)
			{
				RemoveOnline(mi.MsgInfo.SourceId);
				if (!showOfflineItem.Checked)
				{
					RefreshTree();
					return;
				}
				UpdateNodeStatus(contactTree.Nodes, mi.MsgInfo.SourceId, false);
			}
			else if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.cCoLoginAuth)
			{
				// This message type opens a chat window for the sender even when none is open yet.
				MessageForm im = GetChat(int.Parse(mi.UserInfo.Uid), mi.UserInfo.UserName);
				im.ShowIncomingMessage(mi);
			}
			else if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgChat ||
				mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgFileTrans ||
				mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgSendFilesToList ||
				mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgFileTransAgree ||
				mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgSendFilesToListAgree)
			{
				// Plain chat opens a window when needed. File-transfer messages are dropped unless
				// a chat window for that sender is already open.
				if (mi.MsgInfo.SourceType != CESEnum_ImQSourceType.ESqmgChat && !AppState.IsFormOpen(int.Parse(mi.UserInfo.Uid)))
				{
					return;
				}
				MessageForm im2 = GetChat(int.Parse(mi.UserInfo.Uid), mi.UserInfo.UserName);
				im2.DispatchMessage(mi);
			}
			else if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgDelContact)
			{
				RemoveOnline(mi.MsgInfo.SourceId);
				RefreshTree();
			}
			else if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgAddContact)
			{
				AddOnline(mi.MsgInfo.SourceId);
				RefreshTree();
			}
			else if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgAnnounce ||
				mi.MsgInfo.SourceType == CESEnum_ImQSourceType.cAnounce ||
				mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgFileServerChangeAgreeNotifyFromServer ||
				mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqsFileServerChangeAgreeAgreeResultServerToClient ||
				mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmqFileServerChangeNotifyAgreeServerToOther ||
				mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgRecallMsgFromServer ||
				mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgRecallMsgResultFromServer ||
				mi.MsgInfo.SourceType == CESEnum_ImQSourceType.ESqmgUpdateContactGroupFromServer)
			{
				// Notice-type messages all share one window, created and shown when first needed.
				if (AppState.CurrentSession == null)
				{
					AppState.CurrentSession = new frmPub_IMShow();
					AppState.CurrentSession.Show();
				}
				AppState.CurrentSession.ShowMsg(mi);
			}
		}
		private delegate MessageForm GetChatHandler(int userId, string userName);
		/// <summary>
		/// HandleIncomingMessage already runs on the UI thread, so the direct path is taken. A
		/// missing window is opened with activate false, so it does not come to the front, and then
		/// the form registered in AppState for that id is returned.
		/// </summary>
		private MessageForm GetChat(int userId, string userName)
		{
			if (base.InvokeRequired)
			{
				GetChatHandler value = new MainForm.GetChatHandler(GetChat);
				object[] args = new object[2];
				args[0] = userId;
				args[1] = userName;
				base.Invoke(value, args);
				return null;
			}
			if (!AppState.IsFormOpen(userId))
			{
				OpenChat(userId, userName, false);
			}
			return AppState.GetOpenForm(userId);
		}
		/// <summary>
		/// Walks the tree recursively and updates only leaf nodes whose name ends in
		/// "-U-&lt;id&gt;", so the same user's copies under N0, N1, a department and a group all
		/// change. With ids "7", node "N1-U-7" matches but "N1-U-17" does not, because its last
		/// four characters are "U-17".
		/// </summary>
		private void UpdateNodeStatus(TreeNodeCollection nodes, string ids, bool online)
		{
			if (string.IsNullOrEmpty(ids))
			{
				return;
			}

			string[] userIds = ids.Split(new char[] { ',' });
			foreach (TreeNode treeNode in nodes)
			{
				if (treeNode.Nodes.Count == 0)
				{
					foreach (string userId in userIds)
					{
						if (treeNode.Name.EndsWith("-U-" + userId))
						{
							if (online)
							{
								treeNode.ImageKey = "online";
								treeNode.SelectedImageKey = "online";
							}
							else
							{
								treeNode.ImageKey = "offline";
								treeNode.SelectedImageKey = "offline";
							}
						}
					}
				}
				else
				{
					UpdateNodeStatus(treeNode.Nodes, ids, online);
				}
			}
		}
		/// <summary>
		/// Adds each comma-separated id once; an empty or null list does nothing.
		/// </summary>
		private void AddOnline(string ids)
		{
			if (string.IsNullOrEmpty(ids))
			{
				return;
			}
			string[] userIds = ids.Split(new char[] { ',' });
			for (int i = 0; i < userIds.Length; i++)
			{
				if (!onlineIds.Contains(userIds[i]))
				{
					onlineIds.Add(userIds[i]);
				}
			}
		}
		/// <summary>
		/// Removes each listed id if present; ids not in the list are ignored.
		/// </summary>
		private void RemoveOnline(string ids)
		{
			if (string.IsNullOrEmpty(ids))
			{
				return;
			}
			string[] userIds = ids.Split(new char[] { ',' });
			for (int i = 0; i < userIds.Length; i++)
			{
				if (onlineIds.Contains(userIds[i]))
				{
					onlineIds.Remove(userIds[i]);
				}
			}
		}
		/// <summary>
		/// Reloads contacts from the repository, then clears and rebuilds the tree. Each parent
		/// node (N0, N1, departments) is added before its children, because children name their
		/// parent by key. Group nodes are roots, with an empty parent key. Errors are reported, not
		/// rethrown, so a failed rebuild can leave a partial tree.
		/// </summary>
		private void RefreshTree()
		{
			try
			{
				LoadContacts();
				contactTree.ShowPlusMinus = false;
				contactTree.Clear();
				contactTree.AddNode("N0", UiTranslator.Translate("392", "最近联系人"), "", "right", "", false, true, false, default(Color));
				LoadRecentContacts();
				contactTree.AddNode("N1", UiTranslator.Translate("393", "我的好友"), "", "right", "", false, false, false, default(Color));
				LoadFriends();
				LoadGroups();
				ExpandGroups();
			}
			catch (Exception ex)
			{
				MessageHelper.ReportError(this, -1, "Error in frmPub_Main.InitTree():" + ex.Message, "");
			}
		}
		/// <summary>
		/// Expands N1 and every top-level node whose name contains "G"; nested nodes and N0 are not
		/// expanded here.
		/// </summary>
		private void ExpandGroups()
		{
			contactTree.GetNode("N1").Expand();
			foreach (TreeNode treeNode in contactTree.Nodes)
			{
				if (treeNode.Name.Contains("G"))
				{
					treeNode.Expand();
				}
			}
		}
		/// <summary>
		/// On a null result it reports the error and keeps the earlier users. On an empty contact
		/// list it also returns early, so users keeps its previous contents. Otherwise the contact
		/// ids are joined with a comma separator through Pubfunc.f_appItemToList and the matching
		/// users are fetched in one GetList call.
		/// </summary>
		private void LoadContacts()
		{
			this.contacts = this.userRepo.GetImUserContact(AppState.CurrentUser.Id, "");
			if (this.contacts == null)
			{
				MessageHelper.ReportError(this, this.userRepo.ErrNumber, "Error in GetAllContacts:" + this.userRepo.ErrDescription, "");
				return;
			}
			if (this.contacts.Count == 0)
			{
				return;
			}
			string contactIds = "";
			foreach (ImUserContact current in this.contacts)
			{
				Pubfunc.f_appItemToList(current.ContactId.ToString(), ref contactIds, ",", false);
			}
			this.users = this.userRepo.GetList("", 0, -1, "", false, contactIds, true, 0, false, true, false);
		}
		/// <summary>
		/// Each stored entry is split at '@' and the part before it is parsed as a user id;
		/// "15@host" gives 15. A non-numeric entry throws, which RefreshTree's catch reports.
		/// </summary>
		private void LoadRecentContacts()
		{
			List<string> list = SettingsStore.GetRecents(AppState.ConnectionState.server, AppState.CurrentImUser.ImId);
			foreach (string current in list)
			{
				string recent = current;
				char[] separator = new char[] { '@' };
				// Recent entries that are no longer contacts are skipped, because they are not
				// found in users.
				ESUser eSUser = this.users.ItemById(int.Parse(recent.Split(separator)[0]));
				if (eSUser != null)
				{
					if (this.ShouldShow(eSUser.Id))
					{
						contactTree.AddNode("N0-U-" + eSUser.Id, string.IsNullOrEmpty(eSUser.DispName) ? eSUser.Name : eSUser.DispName, "N0", this.onlineIds.Contains(eSUser.Id.ToString()) ? "online" : "offline", "", false, false, false, default(System.Drawing.Color));
					}
				}
			}
		}
		/// <summary>
		/// Adds one user under N0 unless a node with that key already exists, using the same
		/// filters as LoadRecentContacts.
		/// </summary>
		public void AddRecentContact(int userId)
		{
			string nodeName = "N0-U-" + userId.ToString();
			if (contactTree.GetNode("N0").Nodes.ContainsKey(nodeName))
			{
				return;
			}
			ESUser eSUser = this.users.ItemById(userId);
			if (eSUser != null)
			{
				if (this.ShouldShow(eSUser.Id))
				{
					contactTree.AddNode("N0-U-" + userId, string.IsNullOrEmpty(eSUser.DispName) ? eSUser.Name : eSUser.DispName, "N0", this.onlineIds.Contains(eSUser.Id.ToString()) ? "online" : "offline", "", false, false, false, default(System.Drawing.Color));
				}
			}
		}
		/// <summary>
		/// In flat mode, each visible user goes straight under N1. In department mode, the DeptPath
		/// values of visible users are gathered first. Each department whose id appears in those
		/// paths, checked with a "." separator, is added under N1 if SuperId is 0, or else under
		/// its parent D node. Users are then added under "D"+DeptId.
		/// </summary>
		private void LoadFriends()
		{
			bool showDept = SettingsStore.GetShowDept();
			if (!showDept)
			{
				foreach (ESUser current in this.users)
				{
					if (this.ShouldShow(current.Id))
					{
						contactTree.AddNode("N1-U-" + current.Id, string.IsNullOrEmpty(current.DispName) ? current.Name : current.DispName, "N1", this.onlineIds.Contains(current.Id.ToString()) ? "online" : "offline", "", false, false, false, default(System.Drawing.Color));
					}
				}
			}
			else
			{
				string deptPaths = "";
				foreach (ESUser current2 in this.users)
				{
					if (this.ShouldShow(current2.Id))
					{
						Pubfunc.f_appItemToList(current2.DeptPath, ref deptPaths, ",", false);
					}
				}
				ESDepts eSDepts = this.GetDepts();
				if (eSDepts == null)
				{
					// When departments cannot be loaded, no friend nodes are added in department
					// mode.
					return;
				}
				foreach (ESDept current3 in eSDepts)
				{
					int id = current3.Id;
					if (Pubfunc.f_itemExists(id.ToString(), deptPaths, "."))
					{
						if (current3.SuperId == 0)
						{
							contactTree.AddNode("D" + current3.Id, current3.Name, "N1", "right", "", false, false, false, default(Color));
						}
						else
						{
							contactTree.AddNode("D" + current3.Id, current3.Name, "D" + current3.SuperId, "right", "", false, false, false, default(Color));
						}
					}
				}
				foreach (ESUser current4 in this.users)
				{
					if (this.ShouldShow(current4.Id))
					{
						contactTree.AddNode("N1-U-" + current4.Id, string.IsNullOrEmpty(current4.DispName) ? current4.Name : current4.DispName, "D" + current4.DeptId, this.onlineIds.Contains(current4.Id.ToString()) ? "online" : "offline", "", false, false, false, default(Color));
					}
				}
			}
		}
		/// <summary>
		/// Adds one root node "G"+name per group, then adds under it each contact whose GrpName
		/// equals that name, as "G-U-&lt;id&gt;". A null group list is reported, and the tree keeps
		/// no group nodes.
		/// </summary>
		private void LoadGroups()
		{
			this.groups = this.userRepo.GetImContactGrp(AppState.CurrentUser.Id);
			if (this.groups == null)
			{
				MessageHelper.ReportError(this, this.userRepo.ErrNumber, "Error in Group2Tree:" + this.userRepo.ErrDescription, "");
				return;
			}
			foreach (string current in this.groups)
			{
				contactTree.AddNode("G" + current, current, "", "right", "", false, false, false, default(Color));
				foreach (ImUserContact current2 in this.contacts)
				{
					if (!string.IsNullOrEmpty(current2.GrpName))
					{
						if (!(current2.GrpName != current))
						{
							ESUser eSUser = this.users.ItemById(current2.ContactId);
							if (eSUser != null && this.ShouldShow(eSUser.Id))
							{
								contactTree.AddNode(string.Concat(new object[]
								{
									"G-U-",
									current2.ContactId
								}), string.IsNullOrEmpty(eSUser.DispName) ? eSUser.Name : eSUser.DispName, "G" + current, this.onlineIds.Contains(current2.ContactId.ToString()) ? "online" : "offline", "", false, false, false, default(System.Drawing.Color));
							}
						}
					}
				}
			}
		}
		/// <summary>
		/// Connects a new department repository on every call and returns null after reporting
		/// either a null list or an exception.
		/// </summary>
		private ESDepts GetDepts()
		{
			try
			{
				ESDeptRepo repo = new ESDeptRepo();
				repo.Connect(AppState.ConnectionState, "", "");
				ESDepts eSDepts = repo.GetList(-1, "");
				if (eSDepts == null)
				{
					MessageHelper.ReportError(this, -1, "Error in GetDepts:" + repo.ErrDescription, "");
					return null;
				}
				return eSDepts;
			}
			catch (Exception ex)
			{
				MessageHelper.ReportError(this, -1, "Error in GetDepts():" + ex.Message, "");
			}
			return null;
		}
		/// <summary>
		/// Rebuilds the Move submenu on every right-click. A contact already in a group gets a "N1"
		/// item to move it back to the friend list, and every group except its current one is
		/// listed. With groups A and B and the contact in A, the items are named "N1" and "GB".
		/// </summary>
		private void BuildMoveMenu(string nodeName)
		{
			this.moveToGroupItem.DropDownItems.Clear();
			if (this.groups == null || this.groups.Count == 0)
			{
				return;
			}
			int contactId = this.GetIdFromNodeName(nodeName);
			ImUserContact contact = this.contacts.ItemById(contactId);
			if (!string.IsNullOrEmpty(contact.GrpName))
			{
				ToolStripMenuItem om = new ToolStripMenuItem(UiTranslator.Translate("393", "我的好友"));
				om.Name = "N1";
				om.Click += new EventHandler(this.MoveToGroup_Click);
				this.moveToGroupItem.DropDownItems.Add(om);
			}
			foreach (string group in this.groups)
			{
				if (!(group == contact.GrpName))
				{
					ToolStripMenuItem om2 = new ToolStripMenuItem(group);
					om2.Name = "G" + group;
					om2.Click += new EventHandler(this.MoveToGroup_Click);
					this.moveToGroupItem.DropDownItems.Add(om2);
				}
			}
		}
		/// <summary>
		/// Parses the part after the last '-'; "G-U-12" gives 12. Group names like "GTeam" would
		/// not parse, so callers pass only user node names.
		/// </summary>
		private int GetIdFromNodeName(string nodeName)
		{
			string[] parts = nodeName.Split(new char[] { '-' });
			return int.Parse(parts[parts.Length - 1]);
		}
		/// <summary>
		/// A user is shown when offline contacts are shown or when its id is in onlineIds.
		/// </summary>
		private bool ShouldShow(int userId)
		{
			return showOfflineItem.Checked || this.onlineIds.Contains(userId.ToString());
		}
		/// <summary>
		/// Rebuilds the tree only when the settings dialog reports a change through the ref flag.
		/// </summary>
		private void settingsLink_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			bool changed = false;
			ShellActions.ShowPersonalSettings(ref changed, true);
			if (changed)
			{
				RefreshTree();
			}
		}
		private void helpLink_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			helpMenu.Show(MousePosition.X, MousePosition.Y);
		}
		private void contactLink_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			contactMenu.Show(MousePosition.X, MousePosition.Y);
		}
		private void messageLogLink_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			ShellActions.OpenChatWindow(0);
		}
		/// <summary>
		/// Flips the check, stores it as "1" or "0", and rebuilds because visibility depends on it.
		/// </summary>
		private void showOfflineItem_Click(object sender, EventArgs e)
		{
			showOfflineItem.Checked = !showOfflineItem.Checked;
			SettingsStore.SetShowOffline(showOfflineItem.Checked ? "1" : "0");
			RefreshTree();
		}
		private void addContactItem_Click(object sender, EventArgs e)
		{
			frmPub_FindContacts findForm = new frmPub_FindContacts();
			if (findForm.ShowAndReturn(this.users) == DialogResult.OK)
			{
				RefreshTree();
			}
		}
		/// <summary>
		/// Here only the tree node and the local groups list are added, after the dialog returns OK
		/// with the name.
		/// </summary>
		private void createGroupItem_Click(object sender, EventArgs e)
		{
			string groupName = "";
			GroupNameDialog nameDialog = new GroupNameDialog();
			if (nameDialog.ShowCreateGroupDialog(ref groupName) == DialogResult.OK)
			{
				contactTree.AddNode("G" + groupName, groupName, "", "right", "", false, false, false, default(System.Drawing.Color));
				this.groups.Add(groupName);
			}
		}
		private void contactUsItem_Click(object sender, EventArgs e)
		{
			ShellActions.OpenWebsite();
		}
		private void aboutItem_Click(object sender, EventArgs e)
		{
			ShellActions.OpenMainWindow();
		}
		/// <summary>
		/// Reads SelectedNode, which contactTree_NodeMouseClick sets before showing this menu.
		/// </summary>
		private void sendItem_Click(object sender, EventArgs e)
		{
			this.OpenChat(this.GetIdFromNodeName(contactTree.SelectedNode.Name), contactTree.SelectedNode.Text, true);
		}
		/// <summary>
		/// After the user confirms, the contact is deleted in the repository. Only then is the
		/// other side notified at "&lt;contactId&gt;:&lt;db&gt;" in lower case, the tree rebuilt
		/// and any open chat window with that contact closed. A failed delete stops before the
		/// message is sent.
		/// </summary>
		private void deleteContactItem_Click(object sender, EventArgs e)
		{
			TreeNode selectedNode = contactTree.SelectedNode;
			if (MessageBox.Show(UiTranslator.ReplacePlaceholders(327, new string[]
			{
				selectedNode.Text
			}), UiTranslator.Translate("14", "提示"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
			{
				return;
			}
			int contactId = this.GetIdFromNodeName(selectedNode.Name);
			if (!this.userRepo.DelImContact(AppState.CurrentUser.Id, contactId))
			{
				MessageHelper.ReportError(this, this.userRepo.ErrNumber, this.userRepo.ErrDescription, "");
				return;
			}
			cMsgInfoNew cMsgInfoNew = new cMsgInfoNew();
			cMsgInfoNew.MsgInfo.ESop = CESEnum_IMesop.ESqDelContact;
			cMsgInfoNew.MsgInfo.SourceId = AppState.CurrentUser.Id.ToString();
			cMsgInfoNew.MsgInfo.SourceType = CESEnum_ImQSourceType.ESqmgDelContact;
			cMsgInfoNew.UserInfo.ToJid = string.Concat(new object[]
			{
				contactId,
				":",
				AppState.ConnectionState.db
			}).ToLower();
			AppState.ImSocket.Send(cMsgInfoNew.ToXml());
			this.RefreshTree();
			if (AppState.OpenForms.ContainsKey(contactId))
			{
				MessageForm im = AppState.OpenForms[contactId];
				if (im != null)
				{
					im.Close();
				}
			}
		}
		/// <summary>
		/// Members are first moved out of the group by setting their group to an empty name; if
		/// that fails, the group is kept. Then the group is deleted by its node name without the
		/// leading "G" ("GTeam" gives "Team") and removed from the tree and the list.
		/// </summary>
		private void deleteGroupItem_Click(object sender, EventArgs e)
		{
			TreeNode selectedNode = contactTree.SelectedNode;
			if (selectedNode.Nodes.Count > 0)
			{
				string contactIds = "";
				foreach (TreeNode treeNode in selectedNode.Nodes)
				{
					Pubfunc.f_appItemToList(this.GetIdFromNodeName(treeNode.Name).ToString(), ref contactIds, ",", false);
				}
				if (!this.userRepo.UpdateContactGrp(AppState.CurrentUser.Id, contactIds, ""))
				{
					MessageHelper.ReportError(this, this.userRepo.ErrNumber, this.userRepo.ErrDescription, "");
					return;
				}
			}
			if (!this.userRepo.DelImContactGrp(AppState.CurrentUser.Id, selectedNode.Name.Substring(1)))
			{
				MessageHelper.ReportError(this, this.userRepo.ErrNumber, this.userRepo.ErrDescription, "");
				return;
			}
			contactTree.Remove(selectedNode.Name);
			this.groups.Remove(selectedNode.Name.Substring(1));
		}
		/// <summary>
		/// The "N1" item maps to an empty group name, which takes the contact out of any group;
		/// other items pass their text as the group name.
		/// </summary>
		private void MoveToGroup_Click(object sender, EventArgs e)
		{
			ToolStripMenuItem toolStripMenuItem = (ToolStripMenuItem)sender;
			string groupName;
			if (toolStripMenuItem.Name == "N1")
			{
				groupName = "";
			}
			else
			{
				groupName = toolStripMenuItem.Text;
			}
			int contactId = this.GetIdFromNodeName(contactTree.SelectedNode.Name);
			if (!this.userRepo.UpdateContactGrp(AppState.CurrentUser.Id, contactId.ToString(), groupName))
			{
				MessageHelper.ReportError(this, this.userRepo.ErrNumber, this.userRepo.ErrDescription, "");
				return;
			}
			this.RefreshTree();
		}
		/// <summary>
		/// Closes the modal window with Retry, which goes through ConfirmExit in FormClosing.
		/// </summary>
		private void reLoginItem_Click(object sender, EventArgs e)
		{
			base.DialogResult = DialogResult.Retry;
		}
		private void userLink_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			this.ShowOperateMenu(MainForm.MenuKind.userLink);
		}
		/// <summary>
		/// One shared menu serves three cases: user node items for userNode, delete-group for
		/// groupNode and re-login for userLink.
		/// </summary>
		private void ShowOperateMenu(MainForm.MenuKind kind)
		{
			this.sendItem.Visible = (kind == MainForm.MenuKind.userNode);
			this.deleteContactItem.Visible = (kind == MainForm.MenuKind.userNode);
			this.moveToGroupItem.Visible = (kind == MainForm.MenuKind.userNode);
			this.deleteGroupItem.Visible = (kind == MainForm.MenuKind.groupNode);
			this.reLoginItem.Visible = (kind == MainForm.MenuKind.userLink);
			this.operateMenu.Show(MousePosition.X, MousePosition.Y);
		}
		private enum MenuKind
		{
			userLink = 1,
			userNode,
			groupNode
		}
		/// <summary>
		/// Reacts only to right-clicks on user nodes ("-U-") or group roots. The node is selected
		/// first so menu handlers can read SelectedNode. "GTeam" counts as a group while "G-U-5"
		/// counts as a user.
		/// </summary>
		private void contactTree_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
		{
			if (e.Button != MouseButtons.Right)
			{
				return;
			}
			if (e.Node == null)
			{
				return;
			}
			if (!(e.Node.Name.Contains("-U-") || e.Node.Name.StartsWith("G")))
			{
				return;
			}
			contactTree.SelectedNode = e.Node;
			bool isGroup = e.Node.Name.StartsWith("G") && !e.Node.Name.Contains("-U-");
			if (!isGroup)
			{
				this.BuildMoveMenu(e.Node.Name);
			}
			this.ShowOperateMenu(isGroup ? MainForm.MenuKind.groupNode : MainForm.MenuKind.userNode);
		}
		/// <summary>
		/// Group and department nodes show a down arrow while expanded and a right arrow while
		/// collapsed, using image keys from treeImages.
		/// </summary>
		private void contactTree_AfterExpand(object sender, TreeViewEventArgs e)
		{
			e.Node.ImageKey = "down";
			e.Node.SelectedImageKey = "down";
		}
		private void contactTree_AfterCollapse(object sender, TreeViewEventArgs e)
		{
			e.Node.ImageKey = "right";
			e.Node.SelectedImageKey = "right";
		}
		/// <summary>
		/// Only user nodes open a chat; the id comes from the node name and the window title from
		/// the node text.
		/// </summary>
		private void contactTree_NodeMouseDoubleClick(object sender, TreeNodeMouseClickEventArgs e)
		{
			if (!e.Node.Name.Contains("-U-"))
			{
				return;
			}
			this.OpenChat(this.GetIdFromNodeName(e.Node.Name), e.Node.Text, true);
		}
		/// <summary>
		/// For an existing window with activate set, it restores the window and toggles TopMost to
		/// bring it to the front. A new window gets the identity "&lt;login&gt;@&lt;db&gt;", and
		/// activate is passed to its constructor in negated form.
		/// </summary>
		private void OpenChat(int userId, string userName, bool activate = true)
		{
			MessageForm im;
			if (AppState.IsFormOpen(userId))
			{
				im = AppState.GetOpenForm(userId);
				if (activate)
				{
					im.WindowState = FormWindowState.Normal;
					im.TopMost = true;
					im.TopMost = false;
				}
				return;
			}
			ESUser eSUser = this.users.ItemById(userId);
			im = new MessageForm(userId, eSUser.Login + "@" + AppState.ConnectionState.db, !activate);
			im.Text = userName;
			im.Show();
		}
		/// <summary>
		/// Sets the flag before Close so FormClosing takes the confirmed-exit path.
		/// </summary>
		private void trayExitItem_Click(object sender, EventArgs e)
		{
			exitRequested = true;
			Close();
		}
		/// <summary>
		/// Shows the window again and rebuilds the tree, since presence may have changed while it
		/// was hidden.
		/// </summary>
		private void trayIcon_DoubleClick(object sender, EventArgs e)
		{
			this.Show();
			WindowState = FormWindowState.Normal;
			base.ShowInTaskbar = true;
			trayIcon.Visible = false;
			restoredFromTray = true;
			RefreshTree();
		}
		/// <summary>
		/// Only a right-click opens the tray menu, at the cursor position.
		/// </summary>
		private void trayIcon_MouseClick(object sender, MouseEventArgs e)
		{
			if (e.Button == MouseButtons.Right)
			{
				this.trayMenu.Show(MousePosition.X, MousePosition.Y);
			}
		}

		/// <summary>
		/// Disposes the designer container, which owns the menus, image list and tray icon.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Designer setup; the image keys "offline", "online", "down" and "right" must match the
		/// keys used by the tree code, and the Load handler that starts the monitor is wired here.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new Container();
			global::System.ComponentModel.ComponentResourceManager resources = new global::System.ComponentModel.ComponentResourceManager(typeof(global::PELLEVIA.MainForm));
			this.treeImages = new ImageList(components);
			this.operateMenu = new ContextMenuStrip(components);
			this.sendItem = new global::System.Windows.Forms.ToolStripMenuItem();
			this.deleteContactItem = new global::System.Windows.Forms.ToolStripMenuItem();
			this.moveToGroupItem = new global::System.Windows.Forms.ToolStripMenuItem();
			this.deleteGroupItem = new global::System.Windows.Forms.ToolStripMenuItem();
			this.reLoginItem = new global::System.Windows.Forms.ToolStripMenuItem();
			this.contactMenu = new ContextMenuStrip(components);
			this.showOfflineItem = new global::System.Windows.Forms.ToolStripMenuItem();
			this.addContactItem = new global::System.Windows.Forms.ToolStripMenuItem();
			this.createGroupItem = new global::System.Windows.Forms.ToolStripMenuItem();
			this.helpMenu = new ContextMenuStrip(components);
			this.contactUsItem = new global::System.Windows.Forms.ToolStripMenuItem();
			this.aboutItem = new global::System.Windows.Forms.ToolStripMenuItem();
			this.trayIcon = new global::System.Windows.Forms.NotifyIcon(components);
			this.trayMenu = new ContextMenuStrip(components);
			this.trayExitItem = new global::System.Windows.Forms.ToolStripMenuItem();
			this.messageLogIcon = new global::System.Windows.Forms.PictureBox();
			this.contactIcon = new global::System.Windows.Forms.PictureBox();
			this.messageLogLink = new global::System.Windows.Forms.LinkLabel();
			this.contactLink = new global::System.Windows.Forms.LinkLabel();
			this.contactTree = new global::Ocx11.MyTree();
			this.dividerPanel = new global::System.Windows.Forms.Panel();
			this.headerPanel = new global::System.Windows.Forms.Panel();
			this.helpLink = new global::System.Windows.Forms.LinkLabel();
			this.separatorLabel = new global::System.Windows.Forms.Label();
			this.userLink = new global::System.Windows.Forms.LinkLabel();
			this.settingsLink = new global::System.Windows.Forms.LinkLabel();
			this.operateMenu.SuspendLayout();
			this.contactMenu.SuspendLayout();
			this.helpMenu.SuspendLayout();
			this.trayMenu.SuspendLayout();
			((global::System.ComponentModel.ISupportInitialize)(this.messageLogIcon)).BeginInit();
			((global::System.ComponentModel.ISupportInitialize)(this.contactIcon)).BeginInit();
			this.headerPanel.SuspendLayout();
			this.SuspendLayout();
			this.treeImages.ImageStream = (global::System.Windows.Forms.ImageListStreamer)resources.GetObject("imageTreeList.ImageStream");
			this.treeImages.TransparentColor = global::System.Drawing.Color.Transparent;
			this.treeImages.Images.SetKeyName(0, "offline");
			this.treeImages.Images.SetKeyName(1, "online");
			this.treeImages.Images.SetKeyName(2, "down");
			this.treeImages.Images.SetKeyName(3, "right");
			this.operateMenu.Items.AddRange(new global::System.Windows.Forms.ToolStripItem[]
			{
				this.sendItem,
				this.deleteContactItem,
				this.moveToGroupItem,
				this.deleteGroupItem,
				this.reLoginItem
			});
			this.operateMenu.Name = "popOperate";
			this.operateMenu.Size = new global::System.Drawing.Size(137, 114);
			this.sendItem.Name = "mPopSend";
			this.sendItem.Size = new global::System.Drawing.Size(136, 22);
			this.sendItem.Tag = "317";
			this.sendItem.Text = "发送";
			this.sendItem.Click += new global::System.EventHandler(this.sendItem_Click);
			this.deleteContactItem.Name = "mPopDelContact";
			this.deleteContactItem.Size = new global::System.Drawing.Size(136, 22);
			this.deleteContactItem.Tag = "318";
			this.deleteContactItem.Text = "删除联系人";
			this.deleteContactItem.Click += new global::System.EventHandler(this.deleteContactItem_Click);
			this.moveToGroupItem.Name = "mPopMove2Grp";
			this.moveToGroupItem.Size = new global::System.Drawing.Size(136, 22);
			this.moveToGroupItem.Tag = "375";
			this.moveToGroupItem.Text = "移动到组";
			this.deleteGroupItem.Name = "mPopDelGrp";
			this.deleteGroupItem.Size = new global::System.Drawing.Size(136, 22);
			this.deleteGroupItem.Tag = "319";
			this.deleteGroupItem.Text = "删除组";
			this.deleteGroupItem.Click += new global::System.EventHandler(this.deleteGroupItem_Click);
			this.reLoginItem.Name = "mPopReLogin";
			this.reLoginItem.Size = new global::System.Drawing.Size(136, 22);
			this.reLoginItem.Tag = "376";
			this.reLoginItem.Text = "重新登录";
			this.reLoginItem.Click += new global::System.EventHandler(this.reLoginItem_Click);
			this.contactMenu.Items.AddRange(new global::System.Windows.Forms.ToolStripItem[]
			{
				this.showOfflineItem,
				this.addContactItem,
				this.createGroupItem
			});
			this.contactMenu.Name = "popMenu";
			this.contactMenu.Size = new global::System.Drawing.Size(161, 70);
			this.showOfflineItem.Checked = true;
			this.showOfflineItem.CheckState = global::System.Windows.Forms.CheckState.Checked;
			this.showOfflineItem.Name = "mPopShowOfflineContacts";
			this.showOfflineItem.Size = new global::System.Drawing.Size(160, 22);
			this.showOfflineItem.Tag = "322";
			this.showOfflineItem.Text = "显示离线联系人";
			this.showOfflineItem.Click += new global::System.EventHandler(this.showOfflineItem_Click);
			this.addContactItem.Name = "mPopAddContacts";
			this.addContactItem.Size = new global::System.Drawing.Size(160, 22);
			this.addContactItem.Tag = "323";
			this.addContactItem.Text = "添加联系人";
			this.addContactItem.Click += new global::System.EventHandler(this.addContactItem_Click);
			this.createGroupItem.Name = "mPopCreateGroup";
			this.createGroupItem.Size = new global::System.Drawing.Size(160, 22);
			this.createGroupItem.Tag = "324";
			this.createGroupItem.Text = "创建组";
			this.createGroupItem.Click += new global::System.EventHandler(this.createGroupItem_Click);
			this.helpMenu.Items.AddRange(new global::System.Windows.Forms.ToolStripItem[]
			{
				this.contactUsItem,
				this.aboutItem
			});
			this.helpMenu.Name = "contextMenuStrip1";
			this.helpMenu.Size = new global::System.Drawing.Size(137, 48);
			this.contactUsItem.Name = "mPopContactUs";
			this.contactUsItem.Size = new global::System.Drawing.Size(136, 22);
			this.contactUsItem.Tag = "371";
			this.contactUsItem.Text = "联系我们";
			this.contactUsItem.Click += new global::System.EventHandler(this.contactUsItem_Click);
			this.aboutItem.Name = "mPopAbout";
			this.aboutItem.Size = new global::System.Drawing.Size(136, 22);
			this.aboutItem.Tag = "372";
			this.aboutItem.Text = "关于eTALK";
			this.aboutItem.Click += new global::System.EventHandler(this.aboutItem_Click);
			this.trayIcon.Icon = (global::System.Drawing.Icon)resources.GetObject("nfyHiden.Icon");
			this.trayIcon.Text = "GARROVEL";
			this.trayIcon.DoubleClick += new global::System.EventHandler(this.trayIcon_DoubleClick);
			this.trayIcon.MouseClick += new global::System.Windows.Forms.MouseEventHandler(this.trayIcon_MouseClick);
			this.trayMenu.Items.AddRange(new global::System.Windows.Forms.ToolStripItem[]
			{
				this.trayExitItem
			});
			this.trayMenu.Name = "ContextMenu";
			this.trayMenu.Size = new global::System.Drawing.Size(153, 48);
			this.trayExitItem.Name = "FrmClose";
			this.trayExitItem.Size = new global::System.Drawing.Size(152, 22);
			this.trayExitItem.Tag = "R418";
			this.trayExitItem.Text = "退出";
			this.trayExitItem.Click += new global::System.EventHandler(this.trayExitItem_Click);
			this.messageLogIcon.Image = (global::System.Drawing.Image)resources.GetObject("pictureBox2.Image");
			this.messageLogIcon.Location = new global::System.Drawing.Point(118, 526);
			this.messageLogIcon.Name = "pictureBox2";
			this.messageLogIcon.Size = new global::System.Drawing.Size(16, 16);
			this.messageLogIcon.TabIndex = 12;
			this.messageLogIcon.TabStop = false;
			this.contactIcon.Image = (global::System.Drawing.Image)resources.GetObject("pictureBox1.Image");
			this.contactIcon.Location = new global::System.Drawing.Point(6, 526);
			this.contactIcon.Name = "pictureBox1";
			this.contactIcon.Size = new global::System.Drawing.Size(16, 16);
			this.contactIcon.TabIndex = 11;
			this.contactIcon.TabStop = false;
			this.messageLogLink.AutoSize = true;
			this.messageLogLink.LinkBehavior = global::System.Windows.Forms.LinkBehavior.HoverUnderline;
			this.messageLogLink.Location = new global::System.Drawing.Point(140, 528);
			this.messageLogLink.Name = "llbMsgLog";
			this.messageLogLink.Size = new global::System.Drawing.Size(53, 12);
			this.messageLogLink.TabIndex = 9;
			this.messageLogLink.TabStop = true;
			this.messageLogLink.Tag = "325";
			this.messageLogLink.Text = "消息记录";
			this.messageLogLink.LinkClicked += new global::System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.messageLogLink_LinkClicked);
			this.contactLink.AutoSize = true;
			this.contactLink.LinkBehavior = global::System.Windows.Forms.LinkBehavior.HoverUnderline;
			this.contactLink.Location = new global::System.Drawing.Point(28, 528);
			this.contactLink.Name = "llbContact";
			this.contactLink.Size = new global::System.Drawing.Size(65, 12);
			this.contactLink.TabIndex = 9;
			this.contactLink.TabStop = true;
			this.contactLink.Tag = "316";
			this.contactLink.Text = "联系人管理";
			this.contactLink.LinkClicked += new global::System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.contactLink_LinkClicked);
			this.contactTree.Font = new global::System.Drawing.Font("微软雅黑", 12f, global::System.Drawing.FontStyle.Regular, global::System.Drawing.GraphicsUnit.Pixel, (byte)134);
			this.contactTree.FullRowSelect = true;
			this.contactTree.HideSelection = false;
			this.contactTree.HotTracking = true;
			this.contactTree.ImageIndex = 0;
			this.contactTree.ImageList = this.treeImages;
			this.contactTree.ItemHeight = 16;
			this.contactTree.LeafOnly = false;
			this.contactTree.Location = new global::System.Drawing.Point(6, 73);
			this.contactTree.MultiSelect = false;
			this.contactTree.Name = "tv";
			this.contactTree.SelectedImageIndex = 0;
			this.contactTree.ShowLines = false;
			this.contactTree.Size = new global::System.Drawing.Size(283, 447);
			this.contactTree.TabIndex = 10;
			this.contactTree.AfterCollapse += new global::System.Windows.Forms.TreeViewEventHandler(this.contactTree_AfterCollapse);
			this.contactTree.AfterExpand += new global::System.Windows.Forms.TreeViewEventHandler(this.contactTree_AfterExpand);
			this.contactTree.NodeMouseClick += new global::System.Windows.Forms.TreeNodeMouseClickEventHandler(this.contactTree_NodeMouseClick);
			this.contactTree.NodeMouseDoubleClick += new global::System.Windows.Forms.TreeNodeMouseClickEventHandler(this.contactTree_NodeMouseDoubleClick);
			this.dividerPanel.BackColor = global::System.Drawing.Color.FromArgb(192, 64, 0);
			this.dividerPanel.Location = new global::System.Drawing.Point(0, 61);
			this.dividerPanel.Name = "panel2";
			this.dividerPanel.Size = new global::System.Drawing.Size(294, 6);
			this.dividerPanel.TabIndex = 9;
			this.headerPanel.BackColor = global::System.Drawing.Color.White;
			this.headerPanel.BackgroundImage = (global::System.Drawing.Image)resources.GetObject("panel1.BackgroundImage");
			this.headerPanel.BackgroundImageLayout = global::System.Windows.Forms.ImageLayout.None;
			this.headerPanel.Controls.Add(this.helpLink);
			this.headerPanel.Controls.Add(this.separatorLabel);
			this.headerPanel.Controls.Add(this.userLink);
			this.headerPanel.Controls.Add(this.settingsLink);
			this.headerPanel.Location = new global::System.Drawing.Point(0, 0);
			this.headerPanel.Name = "panel1";
			this.headerPanel.Size = new global::System.Drawing.Size(294, 59);
			this.headerPanel.TabIndex = 0;
			this.helpLink.AutoSize = true;
			this.helpLink.LinkBehavior = global::System.Windows.Forms.LinkBehavior.HoverUnderline;
			this.helpLink.Location = new global::System.Drawing.Point(260, 9);
			this.helpLink.Name = "llbHelp";
			this.helpLink.Size = new global::System.Drawing.Size(29, 12);
			this.helpLink.TabIndex = 9;
			this.helpLink.TabStop = true;
			this.helpLink.Tag = "305";
			this.helpLink.Text = "帮助";
			this.helpLink.LinkClicked += new global::System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.helpLink_LinkClicked);
			this.separatorLabel.AutoSize = true;
			this.separatorLabel.Location = new global::System.Drawing.Point(243, 9);
			this.separatorLabel.Name = "lblSp";
			this.separatorLabel.Size = new global::System.Drawing.Size(11, 12);
			this.separatorLabel.TabIndex = 7;
			this.separatorLabel.Text = "|";
			this.userLink.LinkBehavior = global::System.Windows.Forms.LinkBehavior.HoverUnderline;
			this.userLink.Location = new global::System.Drawing.Point(144, 40);
			this.userLink.Name = "llbUser";
			this.userLink.RightToLeft = global::System.Windows.Forms.RightToLeft.No;
			this.userLink.Size = new global::System.Drawing.Size(145, 18);
			this.userLink.TabIndex = 8;
			this.userLink.TabStop = true;
			this.userLink.Text = "Admin（在线）";
			this.userLink.TextAlign = global::System.Drawing.ContentAlignment.TopRight;
			this.userLink.LinkClicked += new global::System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.userLink_LinkClicked);
			this.settingsLink.LinkBehavior = global::System.Windows.Forms.LinkBehavior.HoverUnderline;
			this.settingsLink.Location = new global::System.Drawing.Point(164, 9);
			this.settingsLink.Name = "llbSetting";
			this.settingsLink.RightToLeft = global::System.Windows.Forms.RightToLeft.No;
			this.settingsLink.Size = new global::System.Drawing.Size(73, 15);
			this.settingsLink.TabIndex = 8;
			this.settingsLink.TabStop = true;
			this.settingsLink.Tag = "304";
			this.settingsLink.Text = "设置";
			this.settingsLink.TextAlign = global::System.Drawing.ContentAlignment.TopRight;
			this.settingsLink.LinkClicked += new global::System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.settingsLink_LinkClicked);
			base.AutoScaleMode = global::System.Windows.Forms.AutoScaleMode.None;
			base.ClientSize = new global::System.Drawing.Size(295, 554);
			base.Controls.Add(this.messageLogIcon);
			base.Controls.Add(this.contactIcon);
			base.Controls.Add(this.messageLogLink);
			base.Controls.Add(this.contactLink);
			base.Controls.Add(this.contactTree);
			base.Controls.Add(this.dividerPanel);
			base.Controls.Add(this.headerPanel);
			base.Name = "frmPub_Main";
			base.Tag = "314";
			this.Text = "勤哲eTALK";
			base.FormClosing += new global::System.Windows.Forms.FormClosingEventHandler(this.MainForm_FormClosing);
			// 添加初始化事件处理
			this.Load += new EventHandler(MainForm_Load);
			this.operateMenu.ResumeLayout(false);
			this.contactMenu.ResumeLayout(false);
			this.helpMenu.ResumeLayout(false);
			this.trayMenu.ResumeLayout(false);
			((global::System.ComponentModel.ISupportInitialize)this.messageLogIcon).EndInit();
			((global::System.ComponentModel.ISupportInitialize)this.contactIcon).EndInit();
			this.headerPanel.ResumeLayout(false);
			this.headerPanel.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
