/*
 * Shows a modal message-history dialog. A tree lists frequent contacts, contact groups and their
 * members, and picking a contact node loads that contact's saved messages into a rich text box,
 * optionally starting from a chosen date. Contact data comes from Global.g_frmMain, and messages
 * come from Global.g_msgLog, addressed by a table key of login, "@" and the connected database
 * name. Node keys carry a contact id after a letter prefix, and GetUid turns a key back into that
 * id. ShowAndReturn sets the contact to preselect before ShowDialog, because the Load handler
 * builds the tree and reads it.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Ocx11;

namespace PELLEVIA
{
  public class frmPub_MsgLog : baseForm
  {
    /// <summary>
    /// Id of the contact to select once the tree is built; 0 means select nothing.
    /// </summary>
    private int m_ToUserId;
    /// <summary>
    /// Table key of the contact shown last, rebuilt on each ShowMsgLog call.
    /// </summary>
    private string m_table;
    /// <summary>
    /// Owns ImageSys and cmsUser, so Dispose releases them with the form.
    /// </summary>
    private IContainer components;
    private DateTimePicker dtpDtime;
    private LinkLabel lbClear;
    private LinkLabel lbFont;
    private Button btnCancel;
    private Button btnOK;
    /// <summary>
    /// Node keys: "OSYS" root, "OU"+id frequent contact, "G"+name group, "U"+id group member.
    /// </summary>
    private MyTree tvUsers;
    private RichTextBox txtCont;
    private ImageList ImageSys;
    private LinkLabel lnkSave;
    private ContextMenuStrip cmsUser;
    private ToolStripMenuItem mnuClear;

    [MethodImpl(MethodImplOptions.NoInlining)]
    public frmPub_MsgLog()
    {
      InitializeComponent();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public DialogResult ShowAndReturn(int toUserId = 0)
    {
      // Must be stored before ShowDialog, since frm_Load runs inside that call and reads it.
      this.m_ToUserId = toUserId;
      this.ShowDialog();
      return this.DialogResult;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void frm_Load(object sender, EventArgs e) => this.frmPub_MsgLog_OnFormLoad();

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void frmPub_MsgLog_OnFormLoad() => this.LoadTree();

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void LoadTree()
    {
      try
      {
        this.tvUsers.ShowPlusMinus = false;
        this.tvUsers.Clear();
        this.tvUsers.AddNode("OSYS", ResourceControl.LoadResString(30080), "", "1", "", false, false, false, new Color());
        // Order matters: LoadGrpUsers only expands nodes that the two calls before it have added.
        this.LoadOftenUsers();
        this.LoadGrp();
        this.LoadGrpUsers();
        // Looks only among the root's direct children for key "U"+id; the TreeNodeCollection
        // indexer gives null when no key matches. Assigning a node raises AfterSelect, which loads
        // its log.
        if (this.m_ToUserId != 0)
          this.tvUsers.SelectedNode = this.tvUsers.GetNode("OSYS").Nodes["U" + this.m_ToUserId];
      }
      catch (Exception ex)
      {
        ErrorControl.EchoError(this, -1, "frmPub_MsgLog.Load() " + ex.Message);
      }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void LoadOftenUsers()
    {
      // Uses the display name, falling back to the login name when it is null or empty.
      foreach (ESUser contactUser in Global.g_frmMain.ContactUsers)
        this.tvUsers.AddNode("OU" + contactUser.Id, string.IsNullOrEmpty(contactUser.DispName) ? contactUser.Name : contactUser.DispName, "", "4", "", false, false, false, new Color());
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void LoadGrp()
    {
      // Scans every IM contact once per group, adding members under the group key passed as third
      // argument.
      foreach (string grpName in Global.g_frmMain.ContactGrp)
      {
        this.tvUsers.AddNode("G" + grpName, grpName, "", "2", "", false, false, false, new Color());
        foreach (ImUserContact imUserContact in Global.g_frmMain.ContactsUsersIm)
        {
          if (!string.IsNullOrEmpty(imUserContact.GrpName) && imUserContact.GrpName == grpName)
          {
            ESUser esUser = Global.g_frmMain.ContactUsers.ItemById(imUserContact.ContactId);
            this.tvUsers.AddNode("U" + imUserContact.ContactId, string.IsNullOrEmpty(esUser.DispName) ? esUser.Name : esUser.DispName, "G" + grpName, "3", "", false, false, false, new Color());
          }
        }
      }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void LoadGrpUsers()
    {
      this.tvUsers.GetNode("OSYS").Expand();
      // TreeView.Nodes holds only top-level nodes, and the test is a substring match on the key.
      foreach (TreeNode node in this.tvUsers.Nodes)
      {
        if (node.Name.Contains("G"))
          node.Expand();
      }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void lbClear_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      // Re-reads the log for the selected contact, so this link works as a refresh.
      this.ShowMsgLog();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void lbFont_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      this.SaveMsgLog();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void lnkSave_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      if (MessageBox.Show(ResourceControl.LoadResString(30565), ResourceControl.LoadResString(30576), MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
        return;
      // Passes empty id and table; what ClearLog does with them is decided by g_msgLog.
      this.ClearAllLog();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void tvUsers_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
    {
      // Key "U7" or "OU7" passes the substring test, while "OSYS" does not.
      if (e.Button != MouseButtons.Right || e.Node == null || !e.Node.Name.Contains("U"))
        return;
      // Selecting first loads that contact's log and makes mnuClear_Click act on this node.
      this.tvUsers.SelectedNode = e.Node;
      // The menu is not attached to the tree, so it is shown by hand at the cursor's screen
      // position.
      this.cmsUser.Show(MousePosition.X, MousePosition.Y);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void mnuClear_Click(object sender, EventArgs e)
    {
      string nodeText = this.tvUsers.SelectedNode.Text;
      if (MessageBox.Show(ResourceControl.GetErrMsg(ResourceControl.LoadResString(30587), nodeText), ResourceControl.LoadResString(30619), MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
        return;
      int uid = this.GetUid(this.tvUsers.SelectedNode.Name);
      ESUser esUser = Global.g_frmMain.ContactUsers.ItemById(uid);
      // Builds the same table key as ShowMsgLog, so the log being viewed is the one cleared.
      this.ClearAllLog(Global.g_imUser.ImId, esUser.Login + "@" + Global.g_connState.db);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void ClearAllLog(string imid = "", string table = "")
    {
      Global.g_msgLog.ClearLog(imid, table);
      this.txtCont.Text = "";
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void tvUsers_AfterSelect(object sender, TreeViewEventArgs e)
    {
      this.ShowMsgLog();
    }

    /// <summary>
    /// Changing or ticking the date re-filters the log shown.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private void dtpDtime_ValueChanged(object sender, EventArgs e) => this.ShowMsgLog();

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void ShowMsgLog()
    {
      TreeNode selectedNode = this.tvUsers.SelectedNode;
      // Group nodes, the root and no selection leave the text box untouched.
      if (selectedNode == null || !selectedNode.Name.Contains("U"))
        return;
      ESUser esUser = Global.g_frmMain.ContactUsers.ItemById(this.GetUid(selectedNode.Name));
      // For login "u01" on database "main" the key is "u01@main".
      this.m_table = esUser.Login + "@" + Global.g_connState.db;
      // An unticked picker gives an empty start, and the date is only applied when ticked.
      string start = this.dtpDtime.Checked ? this.dtpDtime.Value.ToString("yyyy-MM-dd") : "";
      this.txtCont.Text = "";
      foreach (cMsgLog.MsgLog all in Global.g_msgLog.GetAll(this.m_table, start))
      {
        // Setting the colour before AppendText makes the title blue and the line break black.
        this.txtCont.SelectionColor = Color.SteelBlue;
        this.txtCont.AppendText(all.Title);
        this.txtCont.SelectionColor = Color.Black;
        this.txtCont.AppendText(Environment.NewLine);
        // Moves the caret to the end so SelectedRtf inserts the body there instead of replacing a
        // selection.
        this.txtCont.Select(this.txtCont.TextLength, 0);
        this.txtCont.SelectedRtf = all.Body;
      }
      this.txtCont.Update();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void SaveMsgLog()
    {
      // Declared outside the try so the finally block can close a writer opened before a failure.
      StreamWriter streamWriter = null;
      try
      {
        SaveFileDialog saveFileDialog = new SaveFileDialog();
        saveFileDialog.Filter = "RTF文件(*.rtf)|*.rtf";
        saveFileDialog.FileName = ResourceControl.LoadResString(30723);
        if (saveFileDialog.ShowDialog() != DialogResult.OK)
          return;
        // Deleting first means append mode still starts an empty file rather than adding to an old
        // one.
        if (File.Exists(saveFileDialog.FileName))
          File.Delete(saveFileDialog.FileName);
        streamWriter = new StreamWriter(saveFileDialog.FileName, true);
        streamWriter.Write(this.txtCont.Rtf);
        ErrorControl.EchoMsg(ResourceControl.LoadResString(30749), false);
      }
      catch (Exception ex)
      {
        ErrorControl.EchoError(this, -1, "SaveFile.Save() " + ex.Message);
      }
      finally
      {
        if (streamWriter != null)
        {
          streamWriter.Close();
          streamWriter.Dispose();
        }
      }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private int GetUid(string n)
    {
      // The id is the text after the last '-', or the whole name if there is none, less the
      // letter prefix of this dialog's contact keys ("OU" or "U").
      string[] parts = n.Split('-');
      // "OU15" has no '-', so parts is {"OU15"} and trimming gives 15; int.Parse throws on
      // non-digit text.
      return int.Parse(parts[parts.Length - 1].TrimStart('O', 'U'));
    }

    /// <summary>
    /// Neither button sets DialogResult; both only close the form.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private void btnOK_Click(object sender, EventArgs e) => this.Close();

    [MethodImpl(MethodImplOptions.NoInlining)]
    private void btnCancel_Click(object sender, EventArgs e) => this.Close();

    [MethodImpl(MethodImplOptions.NoInlining)]
    protected override void Dispose(bool disposing)
    {
      if (disposing && this.components != null)
        this.components.Dispose();
      base.Dispose(disposing);
    }

    /// <summary>
    /// The date picker shows a checkbox, which ShowMsgLog reads as on or off for date filtering,
    /// and the tree's right-click handler shows cmsUser by hand.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private void InitializeComponent()
    {
      this.components = new Container();
      ComponentResourceManager componentResourceManager = new ComponentResourceManager(typeof (frmPub_MsgLog));
      this.ImageSys = new ImageList(this.components);
      this.txtCont = new RichTextBox();
      this.tvUsers = new MyTree();
      this.btnCancel = new Button();
      this.btnOK = new Button();
      this.lbFont = new LinkLabel();
      this.lbClear = new LinkLabel();
      this.dtpDtime = new DateTimePicker();
      this.lnkSave = new LinkLabel();
      this.cmsUser = new ContextMenuStrip(this.components);
      this.mnuClear = new ToolStripMenuItem();
      this.cmsUser.SuspendLayout();
      this.SuspendLayout();
      this.ImageSys.ImageStream = (ImageListStreamer) componentResourceManager.GetObject("ImageSys.ImageStream");
      this.ImageSys.TransparentColor = Color.Transparent;
      this.ImageSys.Images.SetKeyName(0, "");
      this.ImageSys.Images.SetKeyName(1, "");
      this.ImageSys.Images.SetKeyName(2, "");
      this.ImageSys.Images.SetKeyName(3, "");
      this.txtCont.Location = new Point(223, 39);
      this.txtCont.Name = "txtCont";
      this.txtCont.Size = new Size(551, 452);
      this.txtCont.TabIndex = 12;
      this.txtCont.Text = "";
      this.tvUsers.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left;
      this.tvUsers.HideSelection = false;
      this.tvUsers.ImageIndex = 0;
      this.tvUsers.ImageList = this.ImageSys;
      this.tvUsers.ItemHeight = 16;
      this.tvUsers.LeafOnly = false;
      this.tvUsers.Location = new Point(12, 39);
      this.tvUsers.MultiSelect = false;
      this.tvUsers.Name = nameof (tvUsers);
      this.tvUsers.SelectedImageIndex = 0;
      this.tvUsers.Size = new Size(204, 452);
      this.tvUsers.TabIndex = 11;
      this.tvUsers.AfterSelect += new TreeViewEventHandler(this.tvUsers_AfterSelect);
      this.tvUsers.NodeMouseClick += new TreeNodeMouseClickEventHandler(this.tvUsers_NodeMouseClick);
      this.btnCancel.Location = new Point(699, 497);
      this.btnCancel.Name = "btnCancel";
      this.btnCancel.Size = new Size(75, 23);
      this.btnCancel.TabIndex = 4;
      this.btnCancel.Tag = "取消";
      this.btnCancel.Text = "关闭(&D)";
      this.btnCancel.UseVisualStyleBackColor = true;
      this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
      this.btnOK.Location = new Point(618, 497);
      this.btnOK.Name = "btnOK";
      this.btnOK.Size = new Size(75, 23);
      this.btnOK.TabIndex = 3;
      this.btnOK.Tag = "确定";
      this.btnOK.Text = "确认(&O)";
      this.btnOK.UseVisualStyleBackColor = true;
      this.btnOK.Click += new EventHandler(this.btnOK_Click);
      this.lbFont.AutoSize = true;
      this.lbFont.LinkBehavior = LinkBehavior.HoverUnderline;
      this.lbFont.Location = new Point(733, 18);
      this.lbFont.Name = "lbFont";
      this.lbFont.Size = new Size(29, 12);
      this.lbFont.TabIndex = 2;
      this.lbFont.TabStop = true;
      this.lbFont.Tag = "字体";
      this.lbFont.Text = "字体";
      this.lbFont.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lbFont_LinkClicked);
      this.lbClear.LinkBehavior = LinkBehavior.HoverUnderline;
      this.lbClear.Location = new Point(603, 18);
      this.lbClear.Name = "lbClear";
      this.lbClear.Size = new Size(65, 12);
      this.lbClear.TabIndex = 1;
      this.lbClear.TabStop = true;
      this.lbClear.Tag = "清除";
      this.lbClear.Text = "清除(&C)";
      this.lbClear.TextAlign = ContentAlignment.TopRight;
      this.lbClear.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lbClear_LinkClicked);
      this.dtpDtime.Format = DateTimePickerFormat.Custom;
      this.dtpDtime.Location = new Point(12, 12);
      this.dtpDtime.MinDate = new DateTime(2000, 1, 1, 0, 0, 0, 0);
      this.dtpDtime.Name = "dtpDtime";
      this.dtpDtime.ShowCheckBox = true;
      this.dtpDtime.Size = new Size(122, 21);
      this.dtpDtime.TabIndex = 0;
      this.dtpDtime.ValueChanged += new EventHandler(this.dtpDtime_ValueChanged);
      this.lnkSave.AutoSize = true;
      this.lnkSave.LinkBehavior = LinkBehavior.HoverUnderline;
      this.lnkSave.Location = new Point(674, 18);
      this.lnkSave.Name = "lnkSave";
      this.lnkSave.Size = new Size(53, 12);
      this.lnkSave.TabIndex = 2;
      this.lnkSave.TabStop = true;
      this.lnkSave.Tag = "另存";
      this.lnkSave.Text = "另存(&S)";
      this.lnkSave.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkSave_LinkClicked);
      this.cmsUser.Items.AddRange(new ToolStripItem[1]
      {
        this.mnuClear
      });
      this.cmsUser.Name = "cmsUser";
      this.cmsUser.Size = new Size(125, 26);
      this.mnuClear.Name = "mnuClear";
      this.mnuClear.Size = new Size(124, 22);
      this.mnuClear.Tag = "聊天记录";
      this.mnuClear.Text = "清除聊天记录";
      this.mnuClear.Click += new EventHandler(this.mnuClear_Click);
      this.AutoScaleDimensions = new SizeF(6f, 12f);
      this.AutoScaleMode = AutoScaleMode.Font;
      this.ClientSize = new Size(786, 532);
      this.Controls.Add(this.txtCont);
      this.Controls.Add(this.tvUsers);
      this.Controls.Add(this.btnCancel);
      this.Controls.Add(this.btnOK);
      this.Controls.Add(this.lnkSave);
      this.Controls.Add(this.lbFont);
      this.Controls.Add(this.lbClear);
      this.Controls.Add(this.dtpDtime);
      this.Name = nameof (frmPub_MsgLog);
      this.Tag = "消息记录";
      this.Text = "消息记录";
      this.Load += new EventHandler(this.frm_Load);
      this.cmsUser.ResumeLayout(false);
      this.ResumeLayout(false);
      this.PerformLayout();
    }
  }
}
