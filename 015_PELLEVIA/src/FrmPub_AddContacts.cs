/*
 * Supplies localized UI strings and the modal dialogs used to manage IM contacts. StringResources
 * looks up strings by id for the current UI culture and caches the hits per culture. On a miss it
 * falls back to a default or a placeholder, and its fill helpers put arguments in place of '@'
 * markers. Every form derives from BaseForm, whose Load handler passes the form to UiTranslator.
 * ContactSearch lists IM users matching the caller's filters, saves a pair of contact records for
 * each checked row, then notifies the added users on a background thread. GroupNameDialog saves a
 * new contact group and hands its name back through a ref argument.
 */
using Ocx11;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Reflection;
using System.Resources;
using System.Threading;
using System.Windows.Forms;

/// <summary>
/// Process-wide lookup of resource strings, shared by all forms through static state set up once in
/// the static constructor.
/// </summary>
internal static class StringResources
{
    private static ResourceManager resourceManager;
    /// <summary>
    /// Keyed by culture name followed by resource id, e.g. "zh-CN" + "R404" gives "zh-CNR404", so
    /// one id can hold a separate entry for each UI culture.
    /// </summary>
    private static Dictionary<string, string> cache;

    static StringResources()
    {
        string assemblyName = Assembly.GetExecutingAssembly().FullName;
        // The base name drops the version and culture parts and any _x64/_x86 suffix, so both
        // builds read one resource set: "PELLEVIA_x64, Version=..." becomes "PELLEVIA.Resources.res".
        resourceManager = new ResourceManager(assemblyName.Split(new char[] { ',' })[0].Replace("_x64", "").Replace("_x86", "") + ".Resources.res", Assembly.GetExecutingAssembly());
        cache = new Dictionary<string, string>();
    }

    public static string GetResource(string rid, string def = "")
    {
        try
        {
            // Ids are normalized to the "R" form, so "404" and "R404" read the same entry.
            if (!rid.StartsWith("R"))
            {
                rid = "R" + rid;
            }
            string text = "";
            CultureInfo culture = Thread.CurrentThread.CurrentUICulture;
            if (!cache.TryGetValue(culture.Name + rid, out text))
            {
                text = resourceManager.GetString(rid, culture);
                // Misses are returned without being cached, so every later request for a missing
                // id asks the ResourceManager again.
                if (text == null)
                {
                    if (!string.IsNullOrEmpty(def))
                    {
                        text = def;
                    }
                    else
                    {
                        text = "Undefined Resource " + rid;
                    }
                    return text;
                }
                cache.Add(culture.Name + rid, text);
            }
            return text;
        }
        catch (Exception ex)
        {
            Console.WriteLine(ex.ToString());
            // Any failure during the lookup yields the placeholder text instead of propagating.
            return "Undefined Resource " + rid;
        }
    }

    /// <summary>
    /// Unlike GetResource, this adds no "R" prefix, bypasses the cache and returns an empty string
    /// when the id is missing.
    /// </summary>
    internal static string GetResourceForCulture(string rid, CultureInfo cu)
    {
        string text = resourceManager.GetString(rid, cu);
        if (text == null)
        {
            return string.Empty;
        }
        return text;
    }

    public static string GetResourceById(int rid, string def = "")
    {
        return GetResource("R" + rid.ToString(), def);
    }

    public static string FormatBracketedResource(int rid, params string[] args)
    {
        string text = GetResource("R" + rid.ToString(), "");
        text = FormatBracketedText(text, args);
        return text;
    }

    /// <summary>
    /// Each argument replaces the first remaining '@', wrapped in brackets: "Add @ to @" with "Ann"
    /// and "Team" gives "Add [Ann] to [Team]". Arguments beyond the markers are dropped, and
    /// markers beyond the arguments stay as '@'.
    /// </summary>
    public static string FormatBracketedText(string template, params string[] args)
    {
        string text = template;
        int pos = 0;
        for (int i = 0; i < args.Length; i++)
        {
            pos = text.IndexOf('@');
            if (pos >= 0)
            {
                text = string.Concat(new string[] { text.Substring(0, pos), "[", args[i], "]", text.Substring(pos + 1) });
            }
        }
        return text;
    }

    /// <summary>
    /// Same '@' substitution as FormatBracketedText but without brackets: "@ joined" with "Ann"
    /// gives "Ann joined".
    /// </summary>
    public static string FillResourceById(int rid, params string[] args)
    {
        string text = GetResource("R" + rid.ToString(), "");
        int pos = 0;
        for (int i = 0; i < args.Length; i++)
        {
            pos = text.IndexOf('@');
            if (pos >= 0)
            {
                text = text.Substring(0, pos) + args[i] + text.Substring(pos + 1);
            }
        }
        return text;
    }

    /// <summary>
    /// With no arguments the text comes back unchanged, or as the placeholder if the id is missing.
    /// </summary>
    public static string GetPlainResource(int rid)
    {
        return FormatBracketedResource(rid, new string[0]);
    }
}

/// <summary>
/// Base of every dialog here; subclasses inherit the icon, fixed border, centring on the parent and
/// the Load-time translation.
/// </summary>
public class BaseForm : Form
{
    private IContainer components;

    public BaseForm()
    {
        InitializeComponent();
    }

    private void BaseForm_Load(object sender, EventArgs e)
    {
        try
        {
            UiTranslator.TranslateForm(this, true);
        }
        catch (Exception)
        {
            throw;
        }
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        ComponentResourceManager resources = new ComponentResourceManager(typeof(BaseForm));
        this.SuspendLayout();
        this.AutoScaleDimensions = new SizeF(6f, 12f);
        this.AutoScaleMode = AutoScaleMode.Font;
        this.ClientSize = new Size(284, 262);
        this.FormBorderStyle = FormBorderStyle.FixedSingle;
        this.Icon = (Icon)resources.GetObject("$this.Icon");
        this.MaximizeBox = false;
        this.Name = "baseForm";
        this.StartPosition = FormStartPosition.CenterParent;
        this.Text = "baseForm";
        this.Load += new EventHandler(BaseForm_Load);
        this.ResumeLayout(false);
    }
}

public class ContactWindow : BaseForm
{
    private IContainer _components;
    private PictureBox pictureBox1;
    private Label lblAppVer;
    private Label label2;
    private Button cmdOK;

    public ContactWindow()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Because cmdOK only calls Close, a modal form closed this way reports DialogResult.Cancel, so
    /// the returned value is Cancel however the box is dismissed.
    /// </summary>
    public DialogResult ShowAboutDialog()
    {
        ShowDialog();
        return DialogResult;
    }

    private void cmdOK_Click(object sender, EventArgs e)
    {
        Close();
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && _components != null)
        {
            _components.Dispose();
        }
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        ComponentResourceManager resources = new ComponentResourceManager(typeof(ContactWindow));
        this.cmdOK = new Button();
        this.label2 = new Label();
        this.lblAppVer = new Label();
        this.pictureBox1 = new PictureBox();
        ((ISupportInitialize)this.pictureBox1).BeginInit();
        this.SuspendLayout();
        // 
        // cmdOK
        // 
        this.cmdOK.Location = new Point(197, 60);
        this.cmdOK.Name = "btnOk";
        this.cmdOK.Size = new Size(75, 23);
        this.cmdOK.TabIndex = 2;
        this.cmdOK.Tag = "332";
        this.cmdOK.Text = "确定";
        this.cmdOK.UseVisualStyleBackColor = true;
        this.cmdOK.Click += new EventHandler(cmdOK_Click);
        // 
        // label2
        // 
        this.label2.AutoSize = true;
        this.label2.Location = new Point(65, 41);
        this.label2.Name = "label2";
        this.label2.Size = new Size(107, 12);
        this.label2.TabIndex = 1;
        this.label2.Text = "Copyright(C) 2019";
        // 
        // lblAppVer
        // 
        this.lblAppVer.AutoSize = true;
        this.lblAppVer.Location = new Point(65, 12);
        this.lblAppVer.Name = "label1";
        this.lblAppVer.Size = new Size(107, 12);
        this.lblAppVer.TabIndex = 1;
        this.lblAppVer.Text = "eTALK Version 1.0";
        // 
        // pictureBox1
        // 
        this.pictureBox1.BackgroundImage = (Image)resources.GetObject("pictureBox1.BackgroundImage");
        this.pictureBox1.BackgroundImageLayout = ImageLayout.Stretch;
        this.pictureBox1.Location = new Point(12, 12);
        this.pictureBox1.Name = "pictureBox1";
        this.pictureBox1.Size = new Size(32, 32);
        this.pictureBox1.TabIndex = 0;
        this.pictureBox1.TabStop = false;
        // 
        // frmPub_About
        // 
        this.AutoScaleDimensions = new SizeF(6f, 12f);
        this.AutoScaleMode = AutoScaleMode.Font;
        this.ClientSize = new Size(284, 95);
        this.Controls.Add(this.cmdOK);
        this.Controls.Add(this.label2);
        this.Controls.Add(this.lblAppVer);
        this.Controls.Add(this.pictureBox1);
        this.MinimizeBox = false;
        this.Name = "frmPub_About";
        this.Text = "About eTALK";
        ((ISupportInitialize)this.pictureBox1).EndInit();
        this.ResumeLayout(false);
        this.PerformLayout();
    }
}

/// <summary>
/// Second step of adding contacts: shows matching IM users in a check grid and saves the checked
/// ones as mutual contacts.
/// </summary>
public class ContactSearch : BaseForm
{
    /// <summary>
    /// Matched against the displayed user name in IsSearch.
    /// </summary>
    private string GroupName;
    /// <summary>
    /// Matched against the department name in IsSearch.
    /// </summary>
    private string SearchText;
    /// <summary>
    /// Passed with the login appId to ESImUserRepo.GetList to choose which IM users are listed.
    /// </summary>
    private string Id;
    private ESUsers _existedContacts;
    private IContainer _components;
    private Button btnBack;
    private Button btnAdd;
    private Button btnCancel;

    /// <summary>
    /// Grid column indexes read back by btnAdd; reordering the AddCol calls in InitGrid requires
    /// changing these values too.
    /// </summary>
    private enum ContactColumn : int
    {
        imId = 1,
        UserName = 2,
        DeptName = 3,
        UserId = 4
    }

    private MyGrid grd;

    public ContactSearch()
    {
        InitializeComponent();
    }

    /// <summary>
    /// The criteria must be stored before ShowDialog, because the Load handler builds the grid from
    /// them. The result is Retry for Back, Cancel, or OK after a successful save.
    /// </summary>
    public DialogResult ShowAddContactsDialog(string groupName, string searchText, string _ID, ESUsers existedContacts)
    {
        GroupName = groupName;
        SearchText = searchText;
        Id = _ID;
        _existedContacts = existedContacts;
        ShowDialog();
        return DialogResult;
    }

    private void AddContact_Load(object sender, EventArgs e)
    {
        InitGrid();
    }

    /// <summary>
    /// Loads all users once, then walks the IM users and resolves each one to its user record with
    /// users.ItemById.
    /// </summary>
    private void InitGrid()
    {
        grd.ClearCols();
        grd.AddCol(UiTranslator.Translate("404", "账号"), 150, default(MyGrid.CESEnum_GridColEditStyle), default(MyGrid.CESEnum_GridColDataType), DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal);
        grd.AddCol(UiTranslator.Translate("406", "姓名"), 100, default(MyGrid.CESEnum_GridColEditStyle), default(MyGrid.CESEnum_GridColDataType), DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal);
        grd.AddCol(UiTranslator.Translate("405", "部门"), 150, default(MyGrid.CESEnum_GridColEditStyle), default(MyGrid.CESEnum_GridColDataType), DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal);
        // Zero width keeps the user id in each row without showing it; btnAdd parses it from here.
        grd.AddCol("UserId", 0, default(MyGrid.CESEnum_GridColEditStyle), default(MyGrid.CESEnum_GridColDataType), DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal);
        // Overrides the designer's false so rows can be checked for btnAdd.
        grd.ChkMultiSelect = true;

        ESUsers users;
        ESUserRepo userRepo = new ESUserRepo();
        userRepo.Connect(AppState.ConnectionState, "", "");
        users = userRepo.GetList("", 0, -1, "", false, "", true, 0, false, true, false);
        // On failure the error is reported and the grid keeps its headers but no rows.
        if (users == null)
        {
            MessageHelper.ReportError(this, userRepo.ErrNumber, "Error in InitGrid:" + userRepo.ErrDescription, "");
            return;
        }

        ESImUserRepo imUserRepo = new ESImUserRepo();
        imUserRepo.Connect(AppState.ConnectionState, "ESSystem", "");
        ESImUsers imUsers = imUserRepo.GetList(AppState.ConnectionState.loginInfo.appId, Id);
        ESUser user;
        foreach (ESImUser imUser in imUsers)
        {
            // Skips people already in the contact list, the current user, and IM ids containing
            // "wxuser" in any letter case.
            if (!_existedContacts.ContainsId(imUser.ESUserId) && imUser.ESUserId != AppState.CurrentImUser.ESUserId && !imUser.ImId.ToLower().Contains("wxuser"))
            {
                user = users.ItemById(imUser.ESUserId);
                if (user != null)
                {
                    // Falls back to Name when DispName is empty; this value is both displayed and
                    // saved as the alias.
                    string userName = string.IsNullOrEmpty(user.DispName) ? user.Name : user.DispName;
                    if (IsSearch(userName, user.DeptName))
                    {
                        // Grows the grid by one row, then fills that last row in the ContactColumn
                        // order.
                        grd.RowCount = grd.RowCount + 1;
                        grd.SetRow(grd.RowCount - 1, new object[] { imUser.ImId, userName, user.DeptName, user.Id });
                    }
                }
            }
        }
    }

    /// <summary>
    /// An empty filter matches everything; otherwise the match is an ordinal, case-sensitive
    /// Contains. With GroupName "Li" and SearchText empty, "Li Lei" in any department passes, while
    /// a null name fails.
    /// </summary>
    private bool IsSearch(string userName, string deptName)
    {
        bool nameMatched = true;
        bool deptMatched = true;
        if (!string.IsNullOrEmpty(GroupName))
        {
            nameMatched = userName != null && userName.Contains(GroupName);
        }
        if (!string.IsNullOrEmpty(SearchText))
        {
            deptMatched = deptName != null && deptName.Contains(SearchText);
        }
        if (nameMatched)
        {
            return deptMatched;
        }
        return false;
    }

    private void btnBack_Click(object sender, EventArgs e)
    {
        // Setting DialogResult on a modal form closes it, letting the caller return to the
        // previous step.
        DialogResult = DialogResult.Retry;
    }

    private void btnCancel_Click(object sender, EventArgs e)
    {
        DialogResult = DialogResult.Cancel;
    }

    /// <summary>
    /// Each checked row yields two records: current user to contact, aliased by the contact's name,
    /// and contact to current user, aliased by the current user's DispName. So 3 checked rows save
    /// 6 records.
    /// </summary>
    private void btnAdd_Click(object sender, EventArgs e)
    {
        if (grd.RowCount < 1)
        {
            DialogResult = DialogResult.Cancel;
            return;
        }

        ImUserContacts contacts = new ImUserContacts();
        ImUserContact contact;
        for (int i = 0; i < grd.RowCount; i++)
        {
            if (grd[i])
            {
                contact = new ImUserContact();
                contact.UserId = AppState.CurrentUser.Id;
                contact.ContactId = int.Parse(grd.get_Text(i, (int)ContactColumn.UserId));
                contact.Alias = grd.get_Text(i, (int)ContactColumn.UserName);
                contacts.Add(contact);

                contact = new ImUserContact();
                contact.UserId = int.Parse(grd.get_Text(i, (int)ContactColumn.UserId));
                contact.ContactId = AppState.CurrentUser.Id;
                contact.Alias = AppState.CurrentUser.DispName;
                contacts.Add(contact);
            }
        }

        // With rows present but none checked, the dialog stays open after the message.
        if (contacts.Count == 0)
        {
            MessageHelper.ShowMessage(UiTranslator.Translate("377", "请选择要添加的用户"), false, "");
            return;
        }

        ESUserRepo userRepo = new ESUserRepo();
        userRepo.Connect(AppState.ConnectionState, "", "");
        // A failed save leaves the dialog open, and no notifications are sent.
        if (!userRepo.AddImContact(contacts))
        {
            MessageHelper.ReportError(this, userRepo.ErrNumber, userRepo.ErrDescription, "");
            return;
        }

        // Sending on a background thread lets the dialog close without waiting on the socket;
        // IsBackground keeps the thread from holding the process open.
        Thread thread = new Thread(new ParameterizedThreadStart(NotifyFirend));
        thread.IsBackground = true;
        thread.Start(contacts);
        DialogResult = DialogResult.OK;
        Close();
    }

    private void NotifyFirend(object obj)
    {
        ImUserContacts contacts = (ImUserContacts)obj;
        cMsgInfoNew msg;
        foreach (ImUserContact contact in contacts)
        {
            // Skips the reverse records, whose ContactId is the current user, so each added user
            // gets exactly one message.
            if (contact.ContactId != AppState.CurrentUser.Id)
            {
                msg = new cMsgInfoNew();
                msg.MsgInfo.ESop = CESEnum_IMesop.AddContact;
                msg.MsgInfo.SourceId = AppState.CurrentUser.Id.ToString();
                msg.MsgInfo.SourceType = CESEnum_ImQSourceType.AddContact;
                // The target is the contact id and the database name joined by ':' and lowercased,
                // e.g. 57 and "CorpDB" give "57:corpdb".
                msg.UserInfo.ToJid = (contact.ContactId.ToString() + ":" + AppState.ConnectionState.db).ToLower();
                AppState.ImSocket.Send(msg.ToXml());
            }
        }
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && _components != null)
        {
            _components.Dispose();
        }
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
        DataGridViewCellStyle dataGridViewCellStyle2 = new DataGridViewCellStyle();
        DataGridViewCellStyle dataGridViewCellStyle3 = new DataGridViewCellStyle();
        DataGridViewCellStyle dataGridViewCellStyle4 = new DataGridViewCellStyle();
        this.btnBack = new Button();
        this.btnAdd = new Button();
        this.btnCancel = new Button();
        this.grd = new MyGrid();
        ((ISupportInitialize)this.grd).BeginInit();
        this.SuspendLayout();
        // 
        // btnBack
        // 
        this.btnBack.Location = new Point(218, 327);
        this.btnBack.Name = "btnBack";
        this.btnBack.Size = new Size(75, 23);
        this.btnBack.TabIndex = 1;
        this.btnBack.Tag = "363";
        this.btnBack.Text = "上一步";
        this.btnBack.UseVisualStyleBackColor = true;
        this.btnBack.Click += new EventHandler(btnBack_Click);
        // 
        // btnAdd
        // 
        this.btnAdd.Location = new Point(299, 327);
        this.btnAdd.Name = "btnAdd";
        this.btnAdd.Size = new Size(75, 23);
        this.btnAdd.TabIndex = 2;
        this.btnAdd.Tag = "332";
        this.btnAdd.Text = "确定";
        this.btnAdd.UseVisualStyleBackColor = true;
        this.btnAdd.Click += new EventHandler(btnAdd_Click);
        // 
        // btnCancel
        // 
        this.btnCancel.Location = new Point(380, 327);
        this.btnCancel.Name = "btnCancel";
        this.btnCancel.Size = new Size(75, 23);
        this.btnCancel.TabIndex = 3;
        this.btnCancel.Tag = "312";
        this.btnCancel.Text = "取消";
        this.btnCancel.UseVisualStyleBackColor = true;
        this.btnCancel.Click += new EventHandler(btnCancel_Click);
        // 
        // grd
        // 
        this.grd.AllowUserToAddRows = false;
        this.grd.AllowUserToDeleteRows = false;
        dataGridViewCellStyle1.BackColor = Color.FromArgb(224, 224, 224);
        this.grd.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
        this.grd.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
        this.grd.AutoSort = true;
        this.grd.BackgroundColor = SystemColors.Window;
        this.grd.BorderStyle = BorderStyle.Fixed3D;
        this.grd.ChkMultiSelect = false;
        this.grd.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText;
        dataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleCenter;
        dataGridViewCellStyle2.BackColor = SystemColors.Control;
        dataGridViewCellStyle2.Font = new Font("宋体", 9f, FontStyle.Regular, GraphicsUnit.Point, 134);
        dataGridViewCellStyle2.ForeColor = SystemColors.WindowText;
        dataGridViewCellStyle2.SelectionBackColor = SystemColors.Highlight;
        dataGridViewCellStyle2.SelectionForeColor = SystemColors.HighlightText;
        this.grd.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
        this.grd.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
        this.grd.EditMode = DataGridViewEditMode.EditOnEnter;
        this.grd.ImageValue = null;
        this.grd.Location = new Point(12, 12);
        this.grd.MultiSelect = false;
        this.grd.MultiSelectChecked = false;
        this.grd.Name = "grd";
        dataGridViewCellStyle3.BackColor = SystemColors.Control;
        dataGridViewCellStyle3.Font = new Font("宋体", 9f, FontStyle.Regular, GraphicsUnit.Point, 134);
        dataGridViewCellStyle3.ForeColor = SystemColors.WindowText;
        dataGridViewCellStyle3.SelectionBackColor = SystemColors.Highlight;
        dataGridViewCellStyle3.SelectionForeColor = SystemColors.HighlightText;
        this.grd.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
        this.grd.RowHeadersVisible = false;
        this.grd.RowHeadersWidth = 30;
        dataGridViewCellStyle4.BackColor = SystemColors.Window;
        this.grd.RowsDefaultCellStyle = dataGridViewCellStyle4;
        this.grd.RowTemplate.Height = 23;
        this.grd.RowTemplate.Resizable = DataGridViewTriState.False;
        this.grd.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
        this.grd.Size = new Size(443, 302);
        this.grd.TabIndex = 4;
        this.grd.Value = null;
        this.grd.ValueIsIcon = false;
        // 
        // frmPub_AddContacts
        // 
        this.AutoScaleDimensions = new SizeF(6f, 12f);
        this.AutoScaleMode = AutoScaleMode.Font;
        this.ClientSize = new Size(467, 362);
        this.Controls.Add(this.grd);
        this.Controls.Add(this.btnCancel);
        this.Controls.Add(this.btnAdd);
        this.Controls.Add(this.btnBack);
        this.MinimizeBox = false;
        this.Name = "frmPub_AddContacts";
        this.Tag = "323";
        this.Text = "添加联系人";
        this.Load += new EventHandler(AddContact_Load);
        ((ISupportInitialize)this.grd).EndInit();
        this.ResumeLayout(false);
    }
}

/// <summary>
/// Asks for a group name, saves it as a contact group of the current user and returns the name to
/// the caller.
/// </summary>
public class GroupNameDialog : BaseForm
{
    private string FGroupName;
    private IContainer components;
    private Label label1;
    private Label label2;
    private TextBox txtGroupName;
    private TextBox txtCreater;
    private Button btnOk;
    private Button btnCancel;

    public GroupNameDialog()
    {
        InitializeComponent();
    }

    /// <summary>
    /// groupName stays null unless OK saved a group on this instance; Cancel leaves the result as
    /// Cancel.
    /// </summary>
    public DialogResult ShowCreateGroupDialog(ref string groupName)
    {
        ShowDialog();
        groupName = FGroupName;
        return DialogResult;
    }

    private void AddGroup_Load(object sender, EventArgs e)
    {
        // Displays the creator as DispName[ImId] in a disabled box, so it can't be edited.
        txtCreater.Text = AppState.CurrentUser.DispName + "[" + AppState.CurrentImUser.ImId + "]";
    }

    /// <summary>
    /// The name is copied and OK set only after the save succeeds; failed validation or a failed
    /// save keeps the dialog open.
    /// </summary>
    private void btnOk_Click(object sender, EventArgs e)
    {
        if (!CheckValidation())
        {
            return;
        }
        ESUserRepo userRepo = new ESUserRepo();
        userRepo.Connect(AppState.ConnectionState, "", "");
        if (!userRepo.AddContactGrp(AppState.CurrentUser.Id, txtGroupName.Text))
        {
            MessageHelper.ReportError(this, userRepo.ErrNumber, userRepo.ErrDescription, "");
            return;
        }
        FGroupName = txtGroupName.Text;
        DialogResult = DialogResult.OK;
        Close();
    }

    private void btnCancel_Click(object sender, EventArgs e)
    {
        Close();
    }

    /// <summary>
    /// Rejects only an empty name; whitespace-only text passes.
    /// </summary>
    private bool CheckValidation()
    {
        if (string.IsNullOrEmpty(txtGroupName.Text))
        {
            MessageHelper.ShowMessage(UiTranslator.Translate("378", "请输入组名"), false, "");
            return false;
        }
        return true;
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        this.btnCancel = new Button();
        this.btnOk = new Button();
        this.txtCreater = new TextBox();
        this.txtGroupName = new TextBox();
        this.label2 = new Label();
        this.label1 = new Label();
        this.SuspendLayout();
        // 
        // btnCancel
        // 
        this.btnCancel.Location = new Point(260, 109);
        this.btnCancel.Name = "btnCancel";
        this.btnCancel.Size = new Size(75, 23);
        this.btnCancel.TabIndex = 5;
        this.btnCancel.Tag = "312";
        this.btnCancel.Text = "取消";
        this.btnCancel.UseVisualStyleBackColor = true;
        this.btnCancel.Click += new EventHandler(btnCancel_Click);
        // 
        // btnOk
        // 
        this.btnOk.Location = new Point(179, 109);
        this.btnOk.Name = "btnOk";
        this.btnOk.Size = new Size(75, 23);
        this.btnOk.TabIndex = 4;
        this.btnOk.Tag = "332";
        this.btnOk.Text = "确定";
        this.btnOk.UseVisualStyleBackColor = true;
        this.btnOk.Click += new EventHandler(btnOk_Click);
        // 
        // txtCreater
        // 
        this.txtCreater.Enabled = false;
        this.txtCreater.Location = new Point(106, 59);
        this.txtCreater.Name = "txtCreater";
        this.txtCreater.Size = new Size(229, 21);
        this.txtCreater.TabIndex = 3;
        // 
        // txtGroupName
        // 
        this.txtGroupName.Location = new Point(106, 25);
        this.txtGroupName.Name = "txtGroupName";
        this.txtGroupName.Size = new Size(229, 21);
        this.txtGroupName.TabIndex = 2;
        // 
        // label2
        // 
        this.label2.Location = new Point(-6, 62);
        this.label2.Name = "label2";
        this.label2.Size = new Size(97, 18);
        this.label2.TabIndex = 1;
        this.label2.Tag = "365";
        this.label2.Text = "创建者：";
        this.label2.TextAlign = ContentAlignment.TopRight;
        // 
        // label1
        // 
        this.label1.Location = new Point(3, 28);
        this.label1.Name = "label1";
        this.label1.Size = new Size(88, 18);
        this.label1.TabIndex = 0;
        this.label1.Tag = "364";
        this.label1.Text = "组名：";
        this.label1.TextAlign = ContentAlignment.TopRight;
        // 
        // frmPub_CreateGroup
        // 
        this.AutoScaleDimensions = new SizeF(6f, 12f);
        this.AutoScaleMode = AutoScaleMode.Font;
        this.ClientSize = new Size(347, 144);
        this.Controls.Add(this.btnCancel);
        this.Controls.Add(this.btnOk);
        this.Controls.Add(this.txtCreater);
        this.Controls.Add(this.txtGroupName);
        this.Controls.Add(this.label2);
        this.Controls.Add(this.label1);
        this.MinimizeBox = false;
        this.Name = "frmPub_CreateGroup";
        this.Tag = "324";
        this.Text = "创建组";
        this.Load += new EventHandler(AddGroup_Load);
        this.ResumeLayout(false);
        this.PerformLayout();
    }
}
