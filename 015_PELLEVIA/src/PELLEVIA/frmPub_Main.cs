  /*
   * Builds and runs the main contact window of an instant-messaging client: it loads the user's
   * contacts from a user repository, draws them in a tree under a recent-contacts root, a
   * contact-group root (flat or by department) and custom group roots, and marks each one online
   * or offline. Server messages arrive through DealImServerMsg, which updates the shared set of
   * online ids in _recents and then either rebuilds the tree or only swaps icons, or passes chat,
   * file and friend messages on to per-contact chat windows or a shared friend window. Right-click
   * menus act on trvNames.SelectedNode, so the click handler must select the node before any menu
   * item runs. Closing sends a Bye message through the global socket and disposes the socket and
   * message log.
   */
  using System;
  using System.Collections.Generic;
  using System.Drawing;
  using System.Windows.Forms;
  
  namespace PELLEVIA
  {
  	public partial class frmPub_Main: baseForm
  	{
  		/// <summary>
  		/// Signature for re-invoking DealImServerMsg on the UI thread when a message arrives from
  		/// another thread.
  		/// </summary>
  		private delegate void DealImMsgHandler(cMsgInfoNew mi);
  		/// <summary>
  		/// Signature for re-invoking GetSendWndSync on the UI thread.
  		/// </summary>
  		private delegate frmPub_Message GetSendWndHandler(int userId, string userName);
  
  		/// <summary>
  		/// Which right-click menu to build in ctxMnuMyself: the user's own name, a contact node, or
  		/// a custom group header.
  		/// </summary>
  		private enum CESEnum_CtxMnuTyp
  		{
  			Me = 1,
  			Rct = 2,
  			Grp = 3
  		}
  
  		/// <summary>
  		/// Repository for contacts and groups; connected once in the constructor and used by every
  		/// refresh and edit.
  		/// </summary>
  		private ESUserRepo _userRepo;
  		/// <summary>
  		/// Users shown in the tree; starts empty and is replaced on each GetContactUsers call that
  		/// finds at least one contact.
  		/// </summary>
  		private ESUsers _users;
  		/// <summary>
  		/// Contact rows of the current user, holding each contact id and its custom group name.
  		/// </summary>
  		private ImUserContacts _contactUsers;
  		/// <summary>
  		/// Custom group names, reloaded by InsertCustomGroup and kept in step by the new-group and
  		/// delete-group handlers.
  		/// </summary>
  		private List<string> _grps;
  
  		/// <summary>
  		/// Ids, as strings, of users known to be online; no id appears twice. Every node's online
  		/// or offline icon is chosen by looking the id up here.
  		/// </summary>
  		private List<string> _recents;
  
  		public ESUsers ContactUsers
  		{
  			get
  			{
  				return _users;
  			}
  		}
  
  		public List<string> ContactGrp
  		{
  			get
  			{
  				return _grps;
  			}
  		}
  
  		public ImUserContacts ContactsUsersIm
  		{
  			get
  			{
  				return _contactUsers;
  			}
  		}
  
  		/// <summary>
  		/// InitializeComponent must run first because IniForm writes to the labels, menu items and
  		/// tree, and the repository must be connected before IniForm, which queries it through
  		/// RefreshFriendTree.
  		/// </summary>
  		public frmPub_Main()
  		{
  			InitializeComponent();
  			
  			_users = new ESUsers();
  			_recents = new List<string>();
  			
  			_userRepo = new ESUserRepo();
  			_userRepo.Connect(Global.g_connState);
  			Global.g_msgLog = new cMsgLog("MC.log");
  			
  			IniForm();
  		}
  		
  		/// <summary>
  		/// Shows the form modally and returns the result; ReLogin sets Retry, which closes the
  		/// dialog and lets the caller tell a re-login from a normal exit.
  		/// </summary>
  		public DialogResult ShowAndReturn()
  		{
  			ShowDialog();
  			
  			return DialogResult;
  		}
  		
  		void FrmMainLoad(object sender, EventArgs e)
  		{
  			
  		}
  		
  		/// <summary>
  		/// Every close, including one started by ReLogin setting DialogResult, asks for
  		/// confirmation; No cancels, and Yes still cancels if CloseForm refuses.
  		/// </summary>
  		void FrmMainFormClosing(object sender, FormClosingEventArgs e)
  		{
  			if(MessageBox.Show(ResourceControl.LoadResString("2397"), ResourceControl.LoadResString("2403"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
  			{
  				if(!this.CloseForm())
  				{
  					e.Cancel = true;
  					return;
  				}
  			}
  			else
  			{
  				e.Cancel = true;
  				return;
  			}
  		}
  
  		/// <summary>
  		/// Returns false to keep the program open. If any open chat window reports a file transfer,
  		/// the user must confirm, and then every window's transfer is terminated; otherwise a Bye
  		/// message naming this user and database is sent and the socket and log are disposed.
  		/// </summary>
  		public bool CloseForm()
  		{
  			bool hasFileSending = false;
  			if(Global.g_sendWndList.Count > 0)
  			{
  				foreach (frmPub_Message msgWnd in Global.g_sendWndList.Values)
  				{
  					// The loop stops at the first window with a transfer, so hasFileSending ends
  					// true if any window is sending.
  					hasFileSending = msgWnd.HasFileSending();
  					if(hasFileSending)
  						break;
  				}
  				
  				if(hasFileSending)
  				{
  					if(MessageBox.Show("有文件正在传送，确认关闭程序吗？", "传送文件", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
  					{
  						foreach (frmPub_Message msgWnd in Global.g_sendWndList.Values)
  						{
  							msgWnd.TerminateFile(false);
  						}
  					}
  					else
  					{
  						return false;
  					}
  				}
  			}
  			
  			
  			cMsgInfoNew ms = new cMsgInfoNew();
  			ms.MsgInfo.ESop = CESEnum_IMesop.Bye;
  			// Session id is the user id, LINE_BREAK and the database name, in lower case, matching
  			// the ToJid format used when deleting a contact.
  			ms.MsgInfo.StopSesIds = (Global.g_user.Id + Global.LINE_BREAK + Global.g_connState.db).ToLower();
  			ms.UserInfo.IsIm = true;
  			ms.UserInfo.Db = Global.g_connState.db;
  			ms.UserInfo.Uid = Global.g_user.Id.ToString();
  			Global.g_socket.SendMsg(ms.ToXml());
  			
  			this.DisposeForm();
  			return true;
  		}
  		
  		/// <summary>
  		/// Disposes the global socket and message log; nothing is sent after this, so the Bye
  		/// message has to go out first.
  		/// </summary>
  		private void DisposeForm()
  		{
  			Global.g_socket.Dispose();
  			Global.g_msgLog.Dispose();
  		}
  		
  		private void IniForm()
  		{
  			// Label shows the display name followed by a resource string.
  			lbDispName.Text = Global.g_user.DispName + ResourceControl.LoadResString("2417");
  
  			// The saved show-offline setting is restored before the first tree build because
  			// GetNeedAppendUser reads it.
  			itmOffline.Checked = modXmlSetting.GetShowOffline();
  			RefreshFriendTree();
  		}
  		
  		/// <summary>
  		/// Dispatches one server message by its source type. Login, Online and Logoff update
  		/// _recents; with offline contacts hidden the whole tree is rebuilt so users appear or
  		/// vanish, while with them shown only the icons change. Chat messages open or reuse the
  		/// sender's window.
  		/// </summary>
  		public void DealImServerMsg(cMsgInfoNew mi)
  		{
  			// Socket callbacks may run off the UI thread; this re-enters the method through Invoke
  			// so all tree and form work happens on the UI thread.
  			if(this.InvokeRequired)
  			{
  				DealImMsgHandler h = new DealImMsgHandler(this.DealImServerMsg);
  				this.Invoke(h, new object[]{mi});
  				return;
  			}
  			
  			if(mi.MsgInfo.SourceType == CESEnum_ImQSourceType.Login || mi.MsgInfo.SourceType == CESEnum_ImQSourceType.Online)
  			{
  				AppendLoginTree(mi.MsgInfo.SourceId);
  				if(!itmOffline.Checked)
  				{
  					RefreshFriendTree();
  				}
  				else
  				{
  					BringTreeToTopMost(trvNames.Nodes, mi.MsgInfo.SourceId, true);
  				}
  				return;
  			}
  			else if(mi.MsgInfo.SourceType == CESEnum_ImQSourceType.Logoff)
  			{
  				AppendLogoffTree(mi.MsgInfo.SourceId);
  				if(!itmOffline.Checked)
  				{
  					RefreshFriendTree();
  				}
  				else
  				{
  					BringTreeToTopMost(trvNames.Nodes, mi.MsgInfo.SourceId, false);
  				}
  				return;
  			}
  			else if(mi.MsgInfo.SourceType == CESEnum_ImQSourceType.Msg)
  			{
  				frmPub_Message msgWnd = GetSendWndSync(int.Parse(mi.UserInfo.Uid), mi.UserInfo.UserName);
  				msgWnd.ShowMsg(mi);
  				return;
  			}
  			else if(mi.MsgInfo.SourceType == CESEnum_ImQSourceType.FileSendReq 
  			   || mi.MsgInfo.SourceType == CESEnum_ImQSourceType.FileAccept
  			   || mi.MsgInfo.SourceType == CESEnum_ImQSourceType.FileQuit
  			   || mi.MsgInfo.SourceType == CESEnum_ImQSourceType.FilePop
  			   || mi.MsgInfo.SourceType == CESEnum_ImQSourceType.FileTrans)
  			{
  				// File messages other than a send request are dropped when no chat window is open
  				// for the sender, so only a request can open a new window.
  				if(mi.MsgInfo.SourceType != CESEnum_ImQSourceType.FileSendReq 
  				   && !Global.ContainsSendWnd(int.Parse(mi.UserInfo.Uid)))
  				{
  					return;
  				}
  				
  				frmPub_Message msgWnd = GetSendWndSync(int.Parse(mi.UserInfo.Uid), mi.UserInfo.UserName);
  				msgWnd.DealFileMsg(mi);
  			}
  			else if(mi.MsgInfo.SourceType == CESEnum_ImQSourceType.DelUser)
  			{
  				AppendLogoffTree(mi.MsgInfo.SourceId);
  				RefreshFriendTree();
  			}
  			else if(mi.MsgInfo.SourceType == CESEnum_ImQSourceType.UpdateUser)
  			{
  				AppendLoginTree(mi.MsgInfo.SourceId);
  				RefreshFriendTree();
  			}
  			else if(mi.MsgInfo.SourceType == CESEnum_ImQSourceType.FriendGetMsg 
  			       || mi.MsgInfo.SourceType == CESEnum_ImQSourceType.FriendSendMsg 
  			       || mi.MsgInfo.SourceType == CESEnum_ImQSourceType.FriendRollbackMsg 
  			       || mi.MsgInfo.SourceType == CESEnum_ImQSourceType.FriendGetCleared 
  			       || mi.MsgInfo.SourceType == CESEnum_ImQSourceType.FriendUpdate)
  			{
  				// Friend messages share one lazily created window held in Global.g_frmIMShow.
  				if(Global.g_frmIMShow == null)
  				{
  					Global.g_frmIMShow = new frmPub_IMShow();
  					Global.g_frmIMShow.Show();
  				}
  				Global.g_frmIMShow.ShowMsg(mi);
  			}
  		}
  		
  		/// <summary>
  		/// Returns the chat window for userId, creating it unshown when none is registered yet,
  		/// then reading it back from the global list.
  		/// </summary>
  		private frmPub_Message GetSendWndSync(int userId, string userName)
  		{
  			if(this.InvokeRequired)
  			{
  				GetSendWndHandler h = new GetSendWndHandler(this.GetSendWndSync);
  				this.Invoke(h, new object[]{userId, userName});
  				return null;
  			}
  			
  			if(!Global.ContainsSendWnd(userId))
  			{
  				CreateMessageForm(userId, userName, false);
  			}
  			frmPub_Message msgWnd = Global.GetSendWnd(userId);
  			return msgWnd;
  		}
  		
  		/// <summary>
  		/// Walks the tree recursively and sets the online or offline icon on every leaf whose name
  		/// ends with LINE_BREAK followed by one of the comma-separated ids; nodes with children are
  		/// only descended into. For ids "7,9", leaves ending in LINE_BREAK+"7" or LINE_BREAK+"9"
  		/// change.
  		/// </summary>
  		private void BringTreeToTopMost(TreeNodeCollection nodes, string ids, bool isLogin)
  		{
  			if(string.IsNullOrEmpty(ids))
  				return;
  			
  			string[] arrIds = ids.Split(new char[]{','});
  			
  			foreach (TreeNode node in nodes) 
  			{
  				// A node with no children counts as a leaf here, so an empty group header is
  				// tested like a contact.
  				if(node.Nodes.Count == 0)
  				{
  					foreach(string id in arrIds)
  					{
  						if(node.Name.EndsWith(Global.LINE_BREAK + id))
  						{
  							if(isLogin)
  							{
  								node.ImageKey = "online";
  								node.SelectedImageKey = "online";
  							}
  							else
  							{
  								node.ImageKey = "offline";
  								node.SelectedImageKey = "offline";
  							}
  						}
  					}
  				}
  				else
  				{
  					BringTreeToTopMost(node.Nodes, ids, isLogin);
  				}
  			}
  		}
  		
  		/// <summary>
  		/// Adds each comma-separated id to _recents unless already present; "3,5" with _recents
  		/// ["5"] gives ["5","3"].
  		/// </summary>
  		private void AppendLoginTree(string ids)
  		{
  			if(string.IsNullOrEmpty(ids))
  				return;
  			
  			string[] arrIds = ids.Split(new char[]{','});
  			
  			for(int i = 0; i < arrIds.Length; i++)
  			{
  				if(!_recents.Contains(arrIds[i]))
  				{
  					_recents.Add(arrIds[i]);
  				}
  			}
  		}
  		
  		/// <summary>
  		/// Removes each comma-separated id from _recents; ids not present are ignored.
  		/// </summary>
  		private void AppendLogoffTree(string ids)
  		{
  			if(string.IsNullOrEmpty(ids))
  				return;
  			
  			string[] arrIds = ids.Split(new char[]{','});
  			
  			for(int i = 0; i < arrIds.Length; i++)
  			{
  				if(_recents.Contains(arrIds[i]))
  				{
  					_recents.Remove(arrIds[i]);
  				}
  			}
  		}
  		
  		/// <summary>
  		/// Rebuilds the whole tree. Order matters: contacts are fetched first, then the tree is
  		/// cleared and filled with the recent root, its recents, the contact-group root, users or
  		/// departments, and custom groups, each step using the lists loaded before it. Any
  		/// exception is reported instead of thrown.
  		/// </summary>
  		private void RefreshFriendTree()
  		{
  			try
  			{
  				GetContactUsers();
  				trvNames.ShowPlusMinus = false;
  				trvNames.Clear();
  				trvNames.AddNode("rct", ResourceControl.LoadResString("2429", "联络人"), "", "msn-contactcategory", "", false, true, false, Color.Empty);
  				InsertRecent();
  				trvNames.AddNode("grp", ResourceControl.LoadResString("2437", "联系人群组"), "", "menubox", "", false, false, false, Color.Empty);
  				InsertNode();
  				InsertCustomGroup();
  				trvNames.GetNode("rct").Expand();
  				// Only top-level nodes are checked, and those whose name contains "!" are
  				// expanded.
  				foreach (TreeNode item in trvNames.Nodes) 
  				{
  					if(item.Name.Contains("!"))
  					{
  						item.Expand();
  					}
  				}
  			}
  			catch (Exception ex)
  			{
  				ErrorControl.EchoError(this, -1, "无法刷新好友列表" + ex.Message);
  			}
  		}
  		
  		/// <summary>
  		/// Loads the contact rows, then the user records for those contact ids. If the query fails
  		/// or returns no contacts, _users keeps whatever it held before.
  		/// </summary>
  		private void GetContactUsers()
  		{
  			_contactUsers = _userRepo.GetImUserContact(Global.g_user.Id, "");
  			
  			if(_contactUsers == null)
  			{
  				ErrorControl.EchoError(this, _userRepo.ErrNumber, "查询联系人时出错" + _userRepo.ErrDescription);
  				return;
  			}
  			
  			if(_contactUsers.Count == 0)
  			{
  				return;
  			}
  			
  			string ids = "";
  			foreach (ImUserContact c in _contactUsers) 
  			{
  				// Contact ids are joined into one string with Global.ID_SPLITE to pass as the id
  				// filter of GetList.
  				Pubfunc.f_appItemToList(c.ContactId.ToString(), ref ids, Global.ID_SPLITE, false);
  			}
  			
  			bool needFilter = true;
  			
  			_users = _userRepo.GetList("", 0, -1, "", false, ids.ToString(), needFilter, 0, false);
  		}
  		
  		/// <summary>
  		/// Adds saved recent contacts under "rct". Each saved item's text before '@' is parsed as a
  		/// user id; items whose user is not loaded or is hidden by GetNeedAppendUser are skipped.
  		/// </summary>
  		private void InsertRecent()
  		{
  			List<string> items = modXmlSetting.GetRecent(Global.g_connState.server, Global.g_imUser.ImId);
  			
  			foreach (string item in items)
  			{
  				ESUser user = _users.ItemById(int.Parse(item.Split('@')[0]));
  				if(user == null)
  					continue;
  				if(!GetNeedAppendUser(user.Id))
  					continue;
  				
  				trvNames.AddNode(Global.MC_USR + user.Id, string.IsNullOrEmpty(user.DispName) ? user.Name : user.DispName, "rct", _recents.Contains(user.Id.ToString()) ? Global.MC_STU_ONLINE : Global.MC_STU_OFFLINE, "", false, false, false, Color.Empty);
  			}
  		}
  		
  		/// <summary>
  		/// Adds one user under the recent root unless a node with that key is already there, the
  		/// user is not loaded, or the user is hidden by the offline filter.
  		/// </summary>
  		public void Recent2Tree(int userId)
  		{
  			string key = Global.MC_USR + userId.ToString();
  			if(trvNames.GetNode("rct").Nodes.ContainsKey(key))
  				return;
  			
  			ESUser user = _users.ItemById(userId);
  			
  			if(user == null)
  				return;
  			
  			if(!GetNeedAppendUser(user.Id))
  				return;
  				
  			trvNames.AddNode(Global.MC_USR + userId, string.IsNullOrEmpty(user.DispName) ? user.Name : user.DispName, "rct", _recents.Contains(user.Id.ToString()) ? Global.MC_STU_ONLINE : Global.MC_STU_OFFLINE, "", false, false, false, Color.Empty);
  			
  		}
  		
  		/// <summary>
  		/// Fills the contact-group root. When the department setting is off, every visible user
  		/// goes directly under "grp"; otherwise users are placed under department folders.
  		/// </summary>
  		private void InsertNode()
  		{
  			bool applyCoOnly = modXmlSetting.GetShowDept();
  			
  			
  			if(!applyCoOnly)
  			{
  				
  				foreach (ESUser user in _users)
  				{
  					if(!GetNeedAppendUser(user.Id))
  						continue;
  					
  					trvNames.AddNode(Global.MC_USR + user.Id, string.IsNullOrEmpty(user.DispName) ? user.Name : user.DispName, "grp", _recents.Contains(user.Id.ToString()) ? Global.MC_STU_ONLINE : Global.MC_STU_OFFLINE, "", false, false, false, Color.Empty);
  				}
  				
  				return;
  			}
  			
  			// Department paths of visible users are gathered so that only departments holding at
  			// least one shown user get a folder.
  			string depts = "";
  			foreach (ESUser user in _users)
  			{
  				if(!GetNeedAppendUser(user.Id))
  					continue;
  				
  				Pubfunc.f_appItemToList(user.DeptPath, ref depts, Global.PATH_SPLITE);
  			}
  			
  			
  			ESDepts cos = GetDepts();
  			
  			if(cos == null)
  				return;
  			
  			foreach (ESDept c in cos)
  			{
  				int deptId = c.Id;
  				if(!Pubfunc.f_itemExists(deptId.ToString(), depts, Global.PATHID_SPLITE))
  					continue;
  				
  				// Top-level departments, with SuperId 0, are added under the "menubox" key; others
  				// under their parent department's node.
  				if(c.SuperId == 0)
  					trvNames.AddNode(Global.MC_DEP + c.Id, c.Name, "menubox", "folder", "", false, false, false, Color.Empty);
  				else
  					trvNames.AddNode(Global.MC_DEP + c.Id, c.Name, Global.MC_DEP + c.SuperId, "folder", "", false, false, false, Color.Empty);
  			}
  			
  			
  			// Users go under the node of their own DeptId, after all department folders exist.
  			foreach (ESUser user in _users)
  			{
  				if(!GetNeedAppendUser(user.Id))
  					continue;
  				
  				trvNames.AddNode(Global.MC_USR + user.Id, string.IsNullOrEmpty(user.DispName) ? user.Name : user.DispName, Global.MC_DEP + user.DeptId, _recents.Contains(user.Id.ToString()) ? Global.MC_STU_ONLINE : Global.MC_STU_OFFLINE, "", false, false, false, Color.Empty);
  			}
  		}
  		
  		/// <summary>
  		/// Reloads custom group names and adds each as a top-level node, then adds member contacts
  		/// under it. Members use the MC_UCR prefix, so their node names differ from the MC_USR
  		/// nodes of the same user elsewhere in the tree.
  		/// </summary>
  		private void InsertCustomGroup()
  		{
  			_grps = _userRepo.GetImContactGrp(Global.g_user.Id);
  			if(_grps == null)
  			{
  				ErrorControl.EchoError(this, _userRepo.ErrNumber, "查询联系人组时出错" + _userRepo.ErrDescription);
  				return;
  			}
  			foreach (string g in _grps)
  			{
  				trvNames.AddNode(Global.MC_GRP + g, g, "", "menubox", "", false, false, false, Color.Empty);
  				foreach (ImUserContact c in _contactUsers)
  				{
  					if(string.IsNullOrEmpty(c.GrpName) || c.GrpName != g)
  						continue;
  					
  					ESUser u = _users.ItemById(c.ContactId);
  					
  					if(u == null || !GetNeedAppendUser(u.Id))
  						continue;
  					
  					trvNames.AddNode(Global.MC_UCR + c.ContactId, string.IsNullOrEmpty(u.DispName) ? u.Name : u.DispName, Global.MC_GRP + g, _recents.Contains(c.ContactId.ToString()) ? Global.MC_STU_ONLINE : Global.MC_STU_OFFLINE, "", false, false, false, Color.Empty);
  				}
  			}
  		}
  		
  		/// <summary>
  		/// Loads all departments through a separately connected department repository; returns null
  		/// after reporting the error when the query fails or throws.
  		/// </summary>
  		private ESDepts GetDepts()
  		{
  			try
  			{
  				ESDepts depts;
  				ESDeptRepo dq = new ESDeptRepo();
  				dq.Connect(Global.g_connState);
  				depts = dq.GetList();
  				if(depts == null)
  				{
  					ErrorControl.EchoError(this, -1, "查询部门信息时出错" + dq.ErrDescription);
  					return null;
  				}
  				else
  				{
  					return depts;
  				}
  			}
  			catch (Exception ex)
  			{
  				ErrorControl.EchoError(this, -1, "查询部门信息时出错" + ex.Message);
  			}
  			return null;
  		}
  		
  		/// <summary>
  		/// Rebuilds the move-to-group submenu for the clicked contact: a remove item if it is
  		/// already in a group, then one item per other group. With no groups the submenu stays
  		/// empty.
  		/// </summary>
  		private void InsertCustomGrpMenu(string nodeName)
  		{
  			itmGroup.DropDownItems.Clear();
  			
  			if(_grps == null || _grps.Count == 0)
  			{
  				return;
  			}
  			// The contact id is parsed from the node name and looked up in the contact rows to
  			// learn its current group.
  			int uid = GetIdFromNodeName(nodeName);
  			ImUserContact u = _contactUsers.ItemById(uid);
  			
  			if(!string.IsNullOrEmpty(u.GrpName))
  			{
  				ToolStripMenuItem item1 = new ToolStripMenuItem(ResourceControl.LoadResString("2449", "从自定义组中移除"));
  				item1.Name = "RemoveFromGrps";
  				item1.Click += new EventHandler(this.GrpToolStripMenuItemClick);
  				itmGroup.DropDownItems.Add(item1);
  			}
  			
  			foreach (string g in _grps)
  			{
  				if(g == u.GrpName)
  					continue;
  				else
  				{
  					ToolStripMenuItem item = new ToolStripMenuItem(g);
  					item.Name = "GrpApp" + g;
  					item.Click += new EventHandler(this.GrpToolStripMenuItemClick);
  					itmGroup.DropDownItems.Add(item);
  				}
  			}
  		}
  		
  		/// <summary>
  		/// Parses the part after the last '-' as the id, so a name ending in "-42" yields 42; a
  		/// name without '-' is parsed whole.
  		/// </summary>
  		private int GetIdFromNodeName(string nodeName)
  		{
  			string[] arr = nodeName.Split('-');
  			int result = int.Parse(arr[arr.Length - 1]);
  			return result;
  		}
  		
  		/// <summary>
  		/// A user is shown when offline contacts are displayed, or otherwise only when the id is in
  		/// _recents.
  		/// </summary>
  		private bool GetNeedAppendUser(int id)
  		{
  			if(itmOffline.Checked)
  				return true;
  			
  			if(_recents.Contains(id.ToString()))
  				return true;
  			
  			return false;
  		}
  		
  		private void LinkLbSettingLinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
  		{
  			// The settings dialog reports through needRefresh whether the tree must be rebuilt.
  			bool needRefresh = false;
  			CesControl.Setting(ref needRefresh, true);
  			if(needRefresh)
  			{
  				RefreshFriendTree();
  			}
  		}
  		
  		private void LbMenuLinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
  		{
  			ctxMenuSetting.Show(Control.MousePosition.X, Control.MousePosition.Y);
  		}
  		
  		private void LinkLbHelpLinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
  		{
  			ctxMenuHelp.Show(Control.MousePosition.X, Control.MousePosition.Y);
  		}
  		
  		private void Lb8LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
  		{
  			CesControl.MsgLog(0);
  		}
  		
  		/// <summary>
  		/// Toggles show-offline, saves it as "1" or "0", and rebuilds so hidden users appear or
  		/// vanish.
  		/// </summary>
  		private void ToolStripMenuItemClick(object sender, EventArgs e)
  		{
  			itmOffline.Checked = !itmOffline.Checked;
  			modXmlSetting.SetShowOffline(itmOffline.Checked? "1" : "0");
  			
  			RefreshFriendTree();
  		}
  		
  		private void FindToolsStripMenuItemClick(object sender, EventArgs e)
  		{
  			frmPub_FindContacts fm = new frmPub_FindContacts();
  			if(fm.ShowAndReturn(_users) == DialogResult.OK)
  			{
  				RefreshFriendTree();
  			}
  		}
  		
  		/// <summary>
  		/// A new group is added to the tree and to _grps directly, without a rebuild.
  		/// </summary>
  		private void NewGrpToolStripMenuItemClick(object sender, EventArgs e)
  		{
  			string grp = "";
  			frmPub_CreateGroup fm = new frmPub_CreateGroup();
  			if(fm.ShowAndReturn(ref grp) == DialogResult.OK)
  			{
  				trvNames.AddNode(Global.MC_GRP + grp, grp, "", "menubox", "", false, false, false, Color.Empty);
  				_grps.Add(grp);
  			}
  		}
  		
  		private void ContactUsToolStripMenuItemClick(object sender, EventArgs e)
  		{
  			CesControl.ContactUs();
  		}
  		
  		private void AboutUsLinkClicked(object sender, EventArgs e)
  		{
  			CesControl.About();
  		}
  		
  		
  		
  		/// <summary>
  		/// Acts on the node chosen by the right-click handler, opening or raising that contact's
  		/// chat window.
  		/// </summary>
  		private void SendMsgClick(object sender, EventArgs e)
  		{
  			string id = trvNames.SelectedNode.Name;
  			string nm = trvNames.SelectedNode.Text;
  			CreateMessageForm(GetIdFromNodeName(id), nm);
  		}
  		
  		/// <summary>
  		/// After confirmation, deletes the contact in the repository, tells the removed user
  		/// through the socket with a DelUser update addressed to their id and database, rebuilds
  		/// the tree, and closes any open chat window with that user. A failed delete stops before
  		/// any message or tree change.
  		/// </summary>
  		private void deleteContactMsg(object sender, EventArgs e)
  		{
  			TreeNode cNode = trvNames.SelectedNode;
  			if(MessageBox.Show(ResourceControl.GetErrMsg(327, cNode.Text), ResourceControl.LoadResString("2129", "删除"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
  			{
  				return;
  			}
  			int uid = GetIdFromNodeName(cNode.Name);
  			if(!_userRepo.DelImContact(Global.g_user.Id, uid))
  			{
  				ErrorControl.EchoError(this, _userRepo.ErrNumber, _userRepo.ErrDescription);
  				return;
  			}
  
  			cMsgInfoNew cMi = new cMsgInfoNew();
  			cMi.MsgInfo.ESop = CESEnum_IMesop.UpdateUser;
  			cMi.MsgInfo.SourceId = Global.g_user.Id.ToString();
  			cMi.MsgInfo.SourceType = CESEnum_ImQSourceType.DelUser;
  			cMi.UserInfo.ToJid = (uid.ToString() + Global.LINE_BREAK + Global.g_connState.db).ToLower();
  			Global.g_socket.SendMsg(cMi.ToXml());
  			
  			RefreshFriendTree();
  			
  			if(Global.g_sendWndList.ContainsKey(uid))
  			{
  				frmPub_Message frm = Global.g_sendWndList[uid];
  				if(frm != null)
  				{
  					frm.Close();
  				}
  			}
  		}
  		
  		/// <summary>
  		/// Moves every member of the selected group out of it by setting their group to "", then
  		/// deletes the group; either failure stops before the tree and _grps change. The group name
  		/// is the node name without its first character.
  		/// </summary>
  		private void delGroupClick(object sender, EventArgs e)
  		{
  			TreeNode cNode = trvNames.SelectedNode;
  			if(cNode.Nodes.Count > 0)
  			{
  				string uids = "";
  				foreach (TreeNode item in cNode.Nodes) 
  				{
  					Pubfunc.f_appItemToList(GetIdFromNodeName(item.Name).ToString(), ref uids, Global.ID_SPLITE);
  				}
  				if(!_userRepo.UpdateContactGrp(Global.g_user.Id, uids, ""))
  				{
  					ErrorControl.EchoError(this, _userRepo.ErrNumber, _userRepo.ErrDescription);
  					return;
  				}
  			}
  			
  			if(!_userRepo.DelImContactGrp(Global.g_user.Id, cNode.Name.Substring(1)))
  			{
  				ErrorControl.EchoError(this, _userRepo.ErrNumber, _userRepo.ErrDescription);
  				return;
  			}
  			
  			trvNames.Remove(cNode.Name);
  			_grps.Remove(cNode.Name.Substring(1));
  		}
  		
  		/// <summary>
  		/// The remove item sets an empty group name; any other item moves the selected contact to
  		/// the group named by the item text. The tree is rebuilt only after the repository update
  		/// succeeds.
  		/// </summary>
  		private void GrpToolStripMenuItemClick(object sender, EventArgs e)
  		{
  			ToolStripMenuItem tool = (ToolStripMenuItem)sender;
  			string grp;
  			if(tool.Name == "RemoveFromGrps")
  			{
  				grp = "";
  			}
  			else
  			{
  				grp = tool.Text;
  			}
  			
  			int uid = GetIdFromNodeName(trvNames.SelectedNode.Name);
  			if(!_userRepo.UpdateContactGrp(Global.g_user.Id, uid.ToString(), grp))
  			{
  				ErrorControl.EchoError(this, _userRepo.ErrNumber, _userRepo.ErrDescription);
  				return;
  			}
  			RefreshFriendTree();
  		}
  		
  		/// <summary>
  		/// Setting DialogResult on the modal form closes it and goes through FrmMainFormClosing.
  		/// </summary>
  		private void ReLogin(object sender, EventArgs e)
  		{
  			this.DialogResult = DialogResult.Retry;
  		}
  		
  		private void lblMyselfLinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
  		{
  			ctxMnuMyself(CESEnum_CtxMnuTyp.Me);
  		}
  		
  		
  		
  		/// <summary>
  		/// Shows the shared context menu with only the items for the given kind: send, delete and
  		/// move-to-group for contacts, delete-group for group headers, re-login for the user's own
  		/// name.
  		/// </summary>
  		private void ctxMnuMyself(CESEnum_CtxMnuTyp e)
  		{
  			SendMsg.Visible = e == CESEnum_CtxMnuTyp.Rct;
  			mSgLOg.Visible = e == CESEnum_CtxMnuTyp.Rct;
  			itmGroup.Visible = e == CESEnum_CtxMnuTyp.Rct;
  			deleteContactMng4.Visible = e == CESEnum_CtxMnuTyp.Grp;
  			logoutMnuItm.Visible = e == CESEnum_CtxMnuTyp.Me;
  			
  			ctxMnuTyp.Show(Control.MousePosition.X, Control.MousePosition.Y);
  		}
  		
  		private void trvNamesNodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
  		{
  			if(e.Button != MouseButtons.Right)
  				return;
  			
  			if(e.Node == null)
  				return;
  			
  			// Only contact nodes, MC_UCR or MC_USR, and custom group headers, MC_GRP, open a menu
  			// on right-click. Folders are ignored.
  			if( ! (e.Node.Name.Contains(Global.MC_UCR) || e.Node.Name.StartsWith(Global.MC_USR) || e.Node.Name.StartsWith(Global.MC_GRP)))
  				return;
  			
  			// Selecting the node first lets the menu handlers read it from trvNames.SelectedNode.
  			trvNames.SelectedNode = e.Node;
  			
  			// A group header starts with MC_GRP and has no MC_UCR in its name; anything else that
  			// passed the check is treated as a contact.
  			bool isGrpMenu = e.Node.Name.StartsWith(Global.MC_GRP) && !e.Node.Name.Contains(Global.MC_UCR);
  			if(!isGrpMenu)
  			{
  				InsertCustomGrpMenu(e.Node.Name);
  			}
  			ctxMnuMyself(isGrpMenu ? CESEnum_CtxMnuTyp.Grp : CESEnum_CtxMnuTyp.Rct);
  		}
  		
  		/// <summary>
  		/// Collapse and expand set each folder's icon pair for the new state from the folder image
  		/// keys.
  		/// </summary>
  		private void TrvNamesAfterCollapse(object sender, TreeViewEventArgs e)
  		{
  			e.Node.ImageKey = "folder";
  			e.Node.SelectedImageKey = "openfolder";
  		}
  		
  		private void TrvNamesAfterExpand(object sender, TreeViewEventArgs e)
  		{
  			e.Node.ImageKey = "openfolder";
  			e.Node.SelectedImageKey = "folder";
  		}
  
  		/// <summary>
  		/// Only nodes whose name contains MC_USR open a chat window on double-click.
  		/// </summary>
  		private void TrvNamesNodeMouseDClick(object sender, TreeNodeMouseClickEventArgs e)
  		{
  			if(! e.Node.Name.Contains(Global.MC_USR))
  				return;
  			
  			CreateMessageForm(GetIdFromNodeName(e.Node.Name), e.Node.Text);
  		}
  		
  		/// <summary>
  		/// Raises an existing chat window when needShow is true: restoring it and toggling TopMost
  		/// brings it to the front without leaving it always on top. Otherwise it creates a window
  		/// for the user's login plus LINE_BREAK and database, passing !needShow to its constructor.
  		/// </summary>
  		private void CreateMessageForm(int userId, string userName, bool needShow = true)
  		{
  			if(Global.ContainsSendWnd(userId))
  			{
  				frmPub_Message msgWnd = Global.GetSendWnd(userId);
  				if(needShow)
  				{
  					msgWnd.WindowState = FormWindowState.Normal;
  					msgWnd.TopMost = true;
  					msgWnd.TopMost = false;
  				}
  				return;
  			}
  			
  			ESUser user = _users.ItemById(userId);
  
  			frmPub_Message fm = new frmPub_Message(userId, user.Login + Global.LINE_BREAK + Global.g_connState.db, !needShow);
  
  			fm.Text = userName;
  			fm.Show();
  		}
  	}
  }
