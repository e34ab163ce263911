/*
 * Shows a modal picker of users who can be added as IM contacts and saves the ones the user
 * checks. PickContacts stores name and department filters plus the existing contacts, then opens
 * the dialog, whose Load handler fills the grid through InitGrid and CheckUser. On confirm,
 * btnAdd_Click writes a pair of contact records per checked row to the server, and a background
 * thread running Impl sends each new contact a notification. The result is Retry for back, Cancel,
 * or OK after a successful save.
 */
using System;
using System.Windows.Forms;
using Ocx11;
using System.Threading;
using ESBasic;
using ESBasic.ObjectManagement;

public class AddContactsForm : BaseForm
{
    /// <summary>
    /// Numbers follow the order InitGrid adds columns, starting at 1, which are the positions
    /// btnAdd_Click reads with get_Text (2 for the name, 4 for the id).
    /// </summary>
    private enum ContactColumn
    {
        ImId=1,
        UserName,
        DeptName,
        UserId
    }
    public AddContactsForm()
    {
        this.InitializeComponent();
    }

    private string _name;
    private string _dept;
    private string _deptCode;
    private ESUsers _exUsers;

    private System.ComponentModel.IContainer components = null;
    private System.Windows.Forms.Button btnBack;
    private System.Windows.Forms.Button btnAdd;
    private System.Windows.Forms.Button btnCancel;
    private Ocx11.MyGrid grd;

    /// <summary>
    /// The fields must be set before ShowDialog, because the Load handler it triggers reads them in
    /// InitGrid; the return value is whatever a button handler assigned to DialogResult.
    /// </summary>
    public DialogResult PickContacts(string name, string dept, string deptCode,ESUsers exUsers)
    {
        this._name = name;
        this._dept = dept;
        this._deptCode = deptCode;
        this._exUsers = exUsers;
        this.ShowDialog();
        return this.DialogResult;
    }

    private void frmPub_AddContacts_Load(object sender, EventArgs e)
    {
        this.InitGrid();
    }

    private void InitGrid()
    {
        
        this.grd.ClearCols();
        this.grd.AddCol(LocalizationHelper.GetString("404", "账号"), 150, MyGrid.CESEnum_GridColEditStyle.EdNon, MyGrid.CESEnum_GridColDataType.cdString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal, false, 0);
        this.grd.AddCol(LocalizationHelper.GetString("406", "姓名"), 100, MyGrid.CESEnum_GridColEditStyle.EdNon, MyGrid.CESEnum_GridColDataType.cdString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal, false, 0);
        this.grd.AddCol(LocalizationHelper.GetString("405", "部门"), 150, MyGrid.CESEnum_GridColEditStyle.EdNon, MyGrid.CESEnum_GridColDataType.cdString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal, false, 0);
        // Width 0 hides the id column while keeping the value that btnAdd_Click parses back into
        // an int.
        this.grd.AddCol("UserId", 0, MyGrid.CESEnum_GridColEditStyle.EdNon, MyGrid.CESEnum_GridColDataType.cdString, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal, false, 0);
        // Overrides the false set in InitializeComponent, so rows get checkboxes only once the
        // dialog loads.
        this.grd.ChkMultiSelect = true;

        ESUsers users;
        ESUserRepo container = new ESUserRepo();
        container.Connect(AppContext.serverInfo, "", "");
        users = container.GetList("", 0, -1, "", false, "", true,0,false,true,false);
        // On failure the error is shown and the grid stays empty, so Add then returns Cancel.
        if (users == null)
        {
            Dialogs.ShowErrInf(this, container.ErrNumber, "Error in InitGrid:" + container.ErrDescription, "");
            return;
        }            
        //去掉自己、已有联系人和微信用户
        ESImUserRepo imUserContainer = new ESImUserRepo();
        imUserContainer.Connect(AppContext.serverInfo,"ESSystem", "");
        ESImUsers imUsers = imUserContainer.GetList(AppContext.serverInfo.loginInfo.appId,this._deptCode);
        ESUser exUser;
        foreach (ESImUser imUser in imUsers)
        {
            // A user is skipped if already in _exUsers, if it is the current user, if its ImId
            // contains "wxuser" in any case, if it has no entry in users, or if it fails the name
            // and department filters.
            if (!this._exUsers.ContainsId(imUser.ESUserId) && imUser.ESUserId != AppContext.CurrentImUser.ESUserId)
            {
                if (imUser.ImId.ToLower().Contains("wxuser"))
                {
                    continue;
                }
                exUser = users.ItemById(imUser.ESUserId);
                if (exUser != null)
                {
                    // The shown name falls back to Name when DispName is empty; the same choice
                    // fills the name column below.
                    if (this.CheckUser((string.IsNullOrEmpty(exUser.DispName) ? exUser.Name : exUser.DispName), exUser.DeptName))
                    {
                        this.grd.RowCount++;
                        this.grd.SetRow(this.grd.RowCount - 1, new object[]{
                    imUser.ImId,//账号
                    string.IsNullOrEmpty(exUser.DispName)?exUser.Name:exUser.DispName,
                    exUser.DeptName,
                    exUser.Id
                });
                    }
                }
            }
        }
    }

    /// <summary>
    /// 判断是否显示
    /// </summary>
    private bool CheckUser(string dispName, string deptName)
    {
        // An empty filter matches everything; otherwise the value must contain it as a
        // case-sensitive substring. Example: name filter "Li" with "Li Wei" passes, and an empty
        // department filter lets any department through.
        bool isName = true;
        bool isDept = true;
        if (!string.IsNullOrEmpty(this._name))
        {
            isName = dispName.Contains(_name);
        }
        if (!string.IsNullOrEmpty(this._dept))
        {
            isDept = deptName.Contains(_dept);
        }
        if (!isName)
        {
            return false;
        }
        return isDept;
    }

    private void btnBack_Click(object sender, EventArgs e)
    {
        // Assigning DialogResult closes the modal form, so PickContacts returns Retry.
        this.DialogResult = System.Windows.Forms.DialogResult.Retry;
    }

    private void btnCancel_Click(object sender, EventArgs e)
    {
        this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
    }

    private void btnAdd_Click(object sender, EventArgs e)
    {
        // An empty grid counts as cancelling, whereas rows with none checked only show a message
        // and keep the dialog open.
        if (this.grd.RowCount < 1)
        {
            this.DialogResult = DialogResult.Cancel;
            return;
        }
        ImUserContacts insertContacts = new ImUserContacts();
        ImUserContact insertContact;
        for (int i = 0; i < this.grd.RowCount; i++)
        {
            if (this.grd.get_Checked(i))
            {
                // Each checked row gives two records, one in each direction, each aliased with the
                // other side's name, so checking 2 rows sends 4 records.
                insertContact = new ImUserContact();
                insertContact.UserId = AppContext.CurrentUser.Id;
                insertContact.ContactId = int.Parse(this.grd.get_Text(i, 4));
                insertContact.Alias = this.grd.get_Text(i, 2);
                insertContacts.Add(insertContact);

                insertContact = new ImUserContact();
                insertContact.UserId = int.Parse(this.grd.get_Text(i, 4));
                insertContact.ContactId = AppContext.CurrentUser.Id;
                insertContact.Alias = AppContext.CurrentUser.DispName;
                insertContacts.Add(insertContact);
            }
        }
        if (insertContacts.Count==0)
        {
            Dialogs.ShowMsg(LocalizationHelper.GetString("377", "请选择要添加的用户"), false, "");
            return;
        }
        ESUserRepo container = new ESUserRepo();
        container.Connect(AppContext.serverInfo, "", "");
        // If the save fails the dialog stays open and no notifications are sent.
        if (!container.AddImContact(insertContacts))
        {
            Dialogs.ShowErrInf(this, container.ErrNumber, container.ErrDescription, "");
            return;
        }
        // Notifications are sent off the UI thread so the dialog can close at once; as a
        // background thread it does not keep the process alive.
        ParameterizedThreadStart start = new ParameterizedThreadStart(this.Impl);
        Thread thread = new Thread(start);
        thread.IsBackground = true;
        thread.Start(insertContacts);
        this.DialogResult = DialogResult.OK;
        this.Close();
    }

    private void Impl(object obj)
    {
        ImUserContacts insertContacts = (ImUserContacts)obj;
        cMsgInfoNew newContact;
        foreach (ImUserContact insertContact in insertContacts)
        {
            // Skips the reverse records, whose contact is the current user, so each selected user
            // gets exactly one message.
            if (insertContact.ContactId == AppContext.CurrentUser.Id)
            {
                continue;
            }
            newContact = new cMsgInfoNew();
            newContact.MsgInfo.ESop = CESEnum_IMesop.Uchat_Recommend;
            newContact.MsgInfo.SourceId = AppContext.CurrentUser.Id.ToString();
            newContact.MsgInfo.SourceType = CESEnum_ImQSourceType.CONTACT_CHANGE;
            // Addresses the recipient as "contactId:db" in lower case, for example contact 42 on
            // db "Main" becomes "42:main".
            newContact.UserInfo.ToJid = (insertContact.ContactId.ToString() + ":" + AppContext.serverInfo.db).ToLower();
            AppContext.clsTCPClient.SendXmlData(newContact.ToXml());
        }
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        System.Windows.Forms.DataGridViewCellStyle alternatingRowStyle = new System.Windows.Forms.DataGridViewCellStyle();
        System.Windows.Forms.DataGridViewCellStyle columnHeaderStyle = new System.Windows.Forms.DataGridViewCellStyle();
        System.Windows.Forms.DataGridViewCellStyle rowHeaderStyle = new System.Windows.Forms.DataGridViewCellStyle();
        System.Windows.Forms.DataGridViewCellStyle rowStyle = new System.Windows.Forms.DataGridViewCellStyle();
        this.btnBack = new System.Windows.Forms.Button();
        this.btnAdd = new System.Windows.Forms.Button();
        this.btnCancel = new System.Windows.Forms.Button();
        this.grd = new Ocx11.MyGrid();
        ((System.ComponentModel.ISupportInitialize)(this.grd)).BeginInit();
        this.SuspendLayout();
        // 
        // btnBack
        // 
        this.btnBack.Location = new System.Drawing.Point(218, 327);
        this.btnBack.Name = "btnBack";
        this.btnBack.Size = new System.Drawing.Size(75, 23);
        this.btnBack.TabIndex = 1;
        this.btnBack.Tag = "363";
        this.btnBack.Text = "上一步";
        this.btnBack.UseVisualStyleBackColor = true;
        this.btnBack.Click += new System.EventHandler(this.btnBack_Click);
        // 
        // btnAdd
        // 
        this.btnAdd.Location = new System.Drawing.Point(299, 327);
        this.btnAdd.Name = "btnAdd";
        this.btnAdd.Size = new System.Drawing.Size(75, 23);
        this.btnAdd.TabIndex = 2;
        this.btnAdd.Tag = "332";
        this.btnAdd.Text = "确定";
        this.btnAdd.UseVisualStyleBackColor = true;
        this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
        // 
        // btnCancel
        // 
        this.btnCancel.Location = new System.Drawing.Point(380, 327);
        this.btnCancel.Name = "btnCancel";
        this.btnCancel.Size = new System.Drawing.Size(75, 23);
        this.btnCancel.TabIndex = 3;
        this.btnCancel.Tag = "312";
        this.btnCancel.Text = "取消";
        this.btnCancel.UseVisualStyleBackColor = true;
        this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
        // 
        // grd
        // 
        this.grd.AllowUserToAddRows = false;
        this.grd.AllowUserToDeleteRows = false;
        alternatingRowStyle.BackColor = System.Drawing.Color.FromArgb(224, 224, 224);
        this.grd.AlternatingRowsDefaultCellStyle = alternatingRowStyle;
        this.grd.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
        | System.Windows.Forms.AnchorStyles.Left)
        | System.Windows.Forms.AnchorStyles.Right)));
        this.grd.AutoSort = true;
        this.grd.BackgroundColor = System.Drawing.SystemColors.Window;
        this.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
        this.grd.ChkMultiSelect = false;
        this.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText;
        columnHeaderStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
        columnHeaderStyle.BackColor = System.Drawing.SystemColors.Control;
        columnHeaderStyle.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
        columnHeaderStyle.ForeColor = System.Drawing.SystemColors.WindowText;
        columnHeaderStyle.SelectionBackColor = System.Drawing.SystemColors.Highlight;
        columnHeaderStyle.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
        this.grd.ColumnHeadersDefaultCellStyle = columnHeaderStyle;
        this.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
        this.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter;
        this.grd.ImageValue = null;
        this.grd.Location = new System.Drawing.Point(12, 12);
        this.grd.MultiSelect = false;
        this.grd.MultiSelectChecked = false;
        this.grd.Name = "grd";
        rowHeaderStyle.BackColor = System.Drawing.SystemColors.Control;
        rowHeaderStyle.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
        rowHeaderStyle.ForeColor = System.Drawing.SystemColors.WindowText;
        rowHeaderStyle.SelectionBackColor = System.Drawing.SystemColors.Highlight;
        rowHeaderStyle.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
        this.grd.RowHeadersDefaultCellStyle = rowHeaderStyle;
        this.grd.RowHeadersVisible = false;
        this.grd.RowHeadersWidth = 30;
        rowStyle.BackColor = System.Drawing.SystemColors.Window;
        this.grd.RowsDefaultCellStyle = rowStyle;
        this.grd.RowTemplate.Height = 23;
        this.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.False;
        this.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
        this.grd.Size = new System.Drawing.Size(443, 302);
        this.grd.TabIndex = 4;
        this.grd.Value = null;
        this.grd.ValueIsIcon = false;
        // 
        // frmPub_AddContacts
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(467, 362);
        this.Controls.Add(this.grd);
        this.Controls.Add(this.btnCancel);
        this.Controls.Add(this.btnAdd);
        this.Controls.Add(this.btnBack);
        this.MinimizeBox = false;
        this.Name = "frmPub_AddContacts";
        this.Tag = "323";
        this.Text = "添加联系人";
        this.Load += new System.EventHandler(this.frmPub_AddContacts_Load);
        ((System.ComponentModel.ISupportInitialize)(this.grd)).EndInit();
        this.ResumeLayout(false);
    }
}
