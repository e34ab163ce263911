/*
 * Runs the sign-in window of a WinForms messaging client. Settings come from MyIni, and Login then
 * walks a fixed chain in which each step needs state that the previous step put in AppSession.
 * ValiInput checks the fields. CheckOrg opens AppSession.Conn from the part of the user name after
 * '@'. GetUser and the user repository fill AppSession.ImUser and AppSession.User. CheckPassword
 * verifies the password locally, against a Windows domain, or over LDAP v3 with an LDAP v2
 * fallback. Login then connects AppSession.ImProtocol, sends a Logon message and polls
 * loginSuccFlag, which OnMessageReceived sets from the server's reply, and only after success
 * saves the choices and opens the main window.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using ESBasic;
using CLDBCommon;
using System.IO;
using System.Drawing;
using System.DirectoryServices.Protocols;
using System.DirectoryServices;

/// <summary>
/// 登陆窗体
/// </summary>
public class LoginForm : BaseForm
{
    /// <summary>
    /// Designer container that owns contextMenuStrip1; it is disposed in Dispose.
    /// </summary>
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.Label label1;
    private System.Windows.Forms.Label label3;
    private System.Windows.Forms.Label label4;
    private System.Windows.Forms.CheckBox chkSavePwd;
    private System.Windows.Forms.CheckBox chkAutoLogin;
    private System.Windows.Forms.Button btnLogin;
    private System.Windows.Forms.GroupBox gb;
    private System.Windows.Forms.LinkLabel llbSetting;
    private System.Windows.Forms.Label label5;
    private System.Windows.Forms.LinkLabel llbHelp;
    private System.Windows.Forms.Panel panel1;
    private System.Windows.Forms.Panel panel2;
    private System.Windows.Forms.ComboBox cboServer;
    private System.Windows.Forms.ComboBox cboUser;
    private System.Windows.Forms.TextBox txtPwd;
    private System.Windows.Forms.ContextMenuStrip contextMenuStrip1;
    private System.Windows.Forms.ToolStripMenuItem mPopContactUs;
    private System.Windows.Forms.ToolStripMenuItem mPopAbout;
    private System.Windows.Forms.Label label2;
    private System.Windows.Forms.TextBox txtPort;
    /// <summary>
    /// pnlWeb is added to gb before wb, so it sits in front of the browser and hides it until
    /// LoadLoginImage makes pnlWeb invisible.
    /// </summary>
    private System.Windows.Forms.Panel pnlWeb;
    private System.Windows.Forms.PictureBox picWeb;
    private System.Windows.Forms.WebBrowser wb;

    //登录是否成功的标志
    enum LoginSuccFlag
    {
        /// <summary>
        /// notValid means no reply has arrived yet; Login resets the flag to this value before each
        /// wait.
        /// </summary>
        notValid = 1,
        succ = 2,
        fail = 3,
    }
    /// <summary>
    /// Written by OnMessageReceived and read by the polling loop in Login; it is the only link
    /// between the server's reply and the waiting login.
    /// </summary>
    private LoginSuccFlag loginSuccFlag = LoginSuccFlag.notValid;

    /// <summary>
    /// Same signature as ShowAlreadyMsg, so that method can pass itself to Control.Invoke.
    /// </summary>
    private delegate void InvokeMethod(CESEnum_ImQSourceType type);

    /// <summary>
    /// 构造函数
    /// </summary>
    public LoginForm()
    {
        // The form hosts a WebBrowser control, which needs a single-threaded apartment, so the
        // thread is switched to STA before any control is created.
        System.Threading.Thread.CurrentThread.ApartmentState = System.Threading.ApartmentState.Unknown;//如果不手动设置，会出错
        System.Threading.Thread.CurrentThread.ApartmentState = System.Threading.ApartmentState.STA;//如果不手动设置，会出错

        this.InitializeComponent();
    }

    /// <summary>
    /// Order matters: the user list depends on the selected server, and the saved password depends
    /// on both the server and the user.
    /// </summary>
    private void frmPub_Login_Load(object sender, EventArgs e)
    {
        this.LoadServerList();//服务器列表
        this.LoadUserList();//用户名列表
        this.LoadLocalPwd();//密码
        this.LoadAutoLogin();//自动登录

        // Assigned before the automatic login below, so AppSession.LoginForm already refers to
        // this form when Login runs.
        AppSession.LoginForm = this;//处理链的入口

        // With auto-login on, the login starts straight from Load, before the form is shown.
        // LoadLoginImage is not called on this path, even when the login fails.
        if (chkAutoLogin.Checked)
        {
            this.btnLogin_Click(null, null);
        }
        else
        {
            this.LoadLoginImage();
        }
    }
    //加载服务器列表
    private void LoadServerList()
    {
        List<string> serverList = MyIni.GetServerList();
        // The list is walked backwards, so the last server stored by MyIni appears first and
        // becomes the default selection.
        for (int i = serverList.Count - 1; i >= 0; i--)
        {
            this.cboServer.Items.Add(serverList[i]);
        }

        if (this.cboServer.Items.Count > 0)
        {
            // Changing the selection changes Text, which fires comboBox2_TextChanged and already
            // reloads the users for that server.
            this.cboServer.SelectedIndex = 0;

        }
    }

    //加载用户名列表
    private void LoadUserList()
    {
        // Clearing Text fires cboUser.TextChanged, which is wired to
        // cmbAccount_SelectionChangeCommitted.
        this.cboUser.Items.Clear();
        this.cboUser.Text = "";
        List<string> listUser = MyIni.GetUserList(this.cboServer.Text);
        // As with servers, the reverse loop puts the last stored user first and selects it.
        for (int i = listUser.Count - 1; i >= 0; i--)
        {
            this.cboUser.Items.Add(listUser[i]);
        }

        if (this.cboUser.Items.Count > 0)
        {
            this.cboUser.SelectedIndex = 0;
        }
    }

    //加载密码
    private void LoadLocalPwd()
    {
        // Setting Checked can raise chkSavePwd_CheckedChanged, which writes the same value back to
        // MyIni.
        this.chkSavePwd.Checked = MyIni.GetIsSavePwd();
        if (this.chkSavePwd.Checked)
        {
            // The saved password is looked up by the server and user pair currently shown, so this
            // must run after both lists are loaded.
            string savedPwd = MyIni.GetSavedPwd(this.cboServer.Text, this.cboUser.Text);
            this.txtPwd.Text = savedPwd;
        }
    }

    private void LoadAutoLogin()
    {
        this.chkAutoLogin.Checked = MyIni.GetIsAutoLogin();
    }

    //加载登录界面的消息页或图片
    private void LoadLoginImage()
    {
        // Any error while loading the news page or image is swallowed, leaving the designer's
        // default picture in place.
        try
        {
            string newsUrl = MyIni.GetLoginNewsUrl();
            if (!string.IsNullOrEmpty(newsUrl))
            {
                this.wb.Navigate(newsUrl);
                // A non-empty news URL wins over the image: hiding pnlWeb uncovers the docked
                // browser behind it.
                this.pnlWeb.Visible = false;
            }
            else
            {
                string imagePath = MyIni.GetLoginImagePath();
                if (File.Exists(imagePath))
                {
                    Stream stream = File.Open(imagePath, FileMode.Open);
                    Image loginImage = Image.FromStream(stream);
                    stream.Close();
                    stream.Dispose();
                    this.picWeb.Image = loginImage;
                    // Centers picWeb inside pnlWeb by halving the free space with integer
                    // division. For the default 61x75 box in the 238x272 panel, (238-61)/2 = 88
                    // and (272-75)/2 = 98. With AutoSize the box has already taken the loaded
                    // image's size.
                    this.picWeb.Location = new Point((this.pnlWeb.Size.Width - this.picWeb.Size.Width) / 2, (this.pnlWeb.Size.Height - this.picWeb.Size.Height) / 2);
                }
            }
        }
        catch
        {
        }
    }

    //打开聊天窗体
    private void OpenIMForm()
    {
        // FirstShow returning Retry brings the login window back for another attempt; any other
        // result closes this form.
        this.Hide();
        AppSession.MainForm = new frmIM_Main();
        if (AppSession.MainForm.FirstShow() == DialogResult.Retry)
        {
            this.Show();
            return;
        }
        this.ExitApplication();
    }

    public void ExitApplication()
    {
        this.Close();
    }

    private void btnLogin_Click(object sender, EventArgs e)
    {
        this.Login();//登录
    }

    //登录
    private void Login()
    {
        //验证输入是否正确
        if (!this.ValiInput())
        {
            return;
        }

        //获取数据库连接
        if (!this.CheckOrg())
        {
            return;
        }

        //获取ImUser
        if (!this.GetUser())
        {
            return;
        }

        //获取用户
        ESUserRepo userRepo = new ESUserRepo();
        // The user record is found through ImUser.ESUserId, which GetUser has just filled.
        userRepo.Connect(AppSession.Conn, "", "");
        AppSession.User = userRepo.GetOne(AppSession.ImUser.ESUserId, null, false, false, false, false, null);
        if (AppSession.User == null)
        {
            MessageHelper.ShowExclamation(this, userRepo.ErrNumber, "Error in Login:" + userRepo.ErrDescription, "");
            return;
        }

        //验证密码
        if (!this.CheckPassword())
        {
            return;
        }

        // Guarantees a display name by falling back to the account name.
        if (string.IsNullOrEmpty(AppSession.User.DispName))
        {
            AppSession.User.DispName = AppSession.User.Name;
        }

        //创建通信对象
        try
        {
            // The IM connection is made only after the password is accepted. It uses the server
            // text and the proxy of the connection that CheckOrg opened.
            AppSession.ImProtocol = new ImProtocol();
            AppSession.ImProtocol.Connect(this.cboServer.Text, AppSession.Conn.proxy);
        }
        catch (Exception ex)
        {
            MessageHelper.ShowExclamation(null, -1, ex.Message, "");
            return;
        }

        //发登录消息
        cMsgInfoNew msgInfo = new cMsgInfoNew();
        msgInfo.MsgInfo.ESop = CESEnum_IMesop.Logon;

        msgInfo.UserInfo.IsIm = true;
        // Combines the user id and database name in lower case; for example, id 42 and db "MyDb"
        // give "42:mydb".
        msgInfo.UserInfo.SessionId = (AppSession.User.Id.ToString() + ":" + AppSession.Conn.db).ToLower();
        msgInfo.UserInfo.Uid = AppSession.User.Id.ToString();
        msgInfo.UserInfo.UserName = AppSession.User.Name;
        msgInfo.UserInfo.UserLogin = AppSession.User.Login;
        msgInfo.UserInfo.Server = AppSession.Conn.server;
        msgInfo.UserInfo.Db = AppSession.Conn.db;

        AppSession.ImProtocol.SendMsg(msgInfo.ToXml());


        //等待登录响应(10秒)

        this.loginSuccFlag = LoginSuccFlag.notValid;
        // Waits up to about ten seconds, checking once a second, for OnMessageReceived to change
        // the flag. If the flag stays notValid or becomes fail, Login returns and nothing is
        // saved.
        for (int j = 0; j < 10; j++)
        {
            if (this.loginSuccFlag != LoginSuccFlag.notValid)
            {
                break;
            }
            System.Threading.Thread.Sleep(1000);
        }

        if (this.loginSuccFlag != LoginSuccFlag.succ)
        {
            return;
        }

        //隐藏登录窗体
        this.Hide();

        //保存到ini文件
        MyIni.SetLastServer(this.cboServer.Text);
        // Settings are written only after the server has accepted the login, so a failed attempt
        // does not overwrite the remembered server, port or user.
        MyIni.SetUserPort(this.txtPort.Text);
        // The password is stored only when "remember password" is checked; otherwise an empty
        // string replaces any earlier saved one.
        MyIni.SetServerUser(this.cboServer.Text, this.cboUser.Text, this.chkSavePwd.Checked ? this.txtPwd.Text : "");

        //获取登录界面的信息
        ESSysSettingRepo sysSettingRepo = new ESSysSettingRepo();
        sysSettingRepo.Connect(AppSession.Conn, "", "");
        cESSysSetting sysSetting = sysSettingRepo.GetOne();
        if (sysSetting == null)
        {
            MessageHelper.ShowExclamation(this, sysSettingRepo.ErrNumber, "Error in Login 2:" + sysSettingRepo.ErrDescription, "");
            return;
        }

        MyIni.SetLoginNewsVCode(sysSetting.LoginNewsUrl);
        MyIni.SetLoginImageVCode(sysSetting.LoginImage);

        //转到IM界面
        AppSession.IsMyAppAutorun = MyIni.GetIsMyAppAutorun();
        AppSession.MinimizeMeAtAutorun = MyIni.GetMinimizeMe();

        // Keeps the password as typed in the session for use after the main window opens.
        AppSession.LoginPwd = this.txtPwd.Text;
        this.OpenIMForm();
    }

    //验证完用户名之后验证域用户
    private bool ValiADUser(string login, string pwd, string domain)
    {
        DirectoryEntry entry = null;

        try
        {
            entry = new DirectoryEntry();
            using (entry)
            {
                entry.Path = "WinNT://" + domain;
                entry.Username = domain + "\\" + login;
                entry.Password = pwd;
                entry.AuthenticationType = AuthenticationTypes.Secure;
                // Enumeration is only used to trigger authentication; the loop stops at the first
                // child with a name.
                foreach (DirectoryEntry child in entry.Children)
                {
                    if (null != child.Name)
                        break;
                }
            }
            return true;
        }
        catch (Exception err)
        {
            MessageHelper.ShowExclamation(this, -370, err.ToString(), "");
            return false;
        }
        finally
        {
            if (entry != null)
            {
                entry.Close();
            }
        }
    }

    //验证完用户名之后验证LDAP用户
    private bool ValiLDAPUser(string pwd)
    {
        // Rejected before contacting the server, because under the LDAP standard a simple bind
        // with an empty password counts as an unauthenticated bind and can succeed.
        if (String.IsNullOrEmpty(pwd))
        {
            MessageHelper.ShowExclamation(this, -1, LocalizationHelper.GetText("407"), "");
            return false;
        }

        //获取LDAP配置
        ESHomeRepo homeRepo = new ESHomeRepo();
        homeRepo.Connect(AppSession.Conn, "", "");
        ESHome home = homeRepo.GetOne(true, false);
        if (home == null)
        {
            MessageHelper.ShowExclamation(this, -1, "Error in ValiLDAPUser:" + homeRepo.ErrDescription, "");
            return false;
        }

        if (!home.LDEnable)
        {
            MessageHelper.ShowExclamation(this, -1, LocalizationHelper.GetText("408"), "");
            return false;
        }

        string host = "";
        int port = 389;
        string baseDN = "";
        string bindDN = "";
        string bindPwd = "";

        host = home.LDHost;
        port = home.LDPort;
        baseDN = home.LDBaseDN;
        bindDN = home.LDBindDN;
        bindPwd = home.LDPasswd;


        bool fSucc = false;
        int ldapErrCode = 0;

        // Without a stored DN, the user is found by searching for LDLoginNameProp equal to the
        // login name; with a DN, that entry is checked directly. In both cases v3 is tried first
        // and v2 only if v3 fails.
        if (string.IsNullOrEmpty(AppSession.User.LdDn))
        {//Dn为空，就使用LoginNameProp来构建用户的请求
            if (string.IsNullOrEmpty(home.LDLoginNameProp))
            {
                MessageHelper.ShowExclamation(this, -1, LocalizationHelper.GetText("410"), "");
                return false;
            }
            fSucc = this.LDAP3Verify(host, port, baseDN, bindDN, bindPwd, home.LDLoginNameProp, AppSession.User.Login, pwd, out ldapErrCode);
            if (!fSucc)
            {
                fSucc = this.LDAP2Verify(host, port, baseDN, bindDN, bindPwd, home.LDLoginNameProp, AppSession.User.Login, pwd, out ldapErrCode);
            }

        }
        else
        {//Dn不为空，则使用dn来构建用户请求
            fSucc = this.LDAP3Verify(host, port, baseDN, bindDN, bindPwd, "dn", AppSession.User.LdDn, pwd, out ldapErrCode);
            if (! fSucc)
            {
                fSucc = this.LDAP2Verify(host, port, baseDN, bindDN, bindPwd, "dn", AppSession.User.LdDn, pwd, out ldapErrCode);
            }
        }


        if (!fSucc)
        {
            // ldapErrCode comes from whichever verifier ran last.
            MessageHelper.ShowExclamation(this, -1, LocalizationHelper.Format(LocalizationHelper.GetText("409"), new string[] { ldapErrCode.ToString() }), "");
            return false;
        }

        return true;
    }

    //使用LDAPv3
    private bool LDAP3Verify(string host, int port, string ldapBaseDN, string ldapDN, string ldapPwd, string prop, string propValue, string pwd, out int errCode)
    {
        try
        {
            LdapConnection ldapConn = new LdapConnection(string.Format("{0}:{1}", host, port));//ip和端口
            ldapConn.SessionOptions.ProtocolVersion = 3;
            ldapConn.AuthType = System.DirectoryServices.Protocols.AuthType.Basic;
            ldapConn.Credential = new System.Net.NetworkCredential(ldapDN, ldapPwd);//bindDN的账号和密码
            ldapConn.Bind();//以管理员用户身份绑定

            string userDN = "";
            if (prop != "dn")//LDAP的Dn属性
            {
                // Subtree search under the base DN. For prop "uid" and value "alice" the filter is
                // (&(|(objectClass=person)(objectClass=user))(uid=alice)). No match, or more than
                // one, fails with 525.
                SearchRequest searchRequest = new SearchRequest(ldapBaseDN, "(&(|(objectClass=person)(objectClass=user))(" + prop + "=" + propValue + "))", System.DirectoryServices.Protocols.SearchScope.Subtree, prop);
                SearchResponse searchResponse = (SearchResponse)ldapConn.SendRequest(searchRequest);

                if (searchResponse.Entries.Count != 1)
                {
                    errCode = 525;
                    return false;
                }

                SearchResultEntry entry = searchResponse.Entries[0];
                userDN = entry.DistinguishedName;
            }
            else
            {//如果是Dn属性
                // With a stored DN, a base-scope search on that DN confirms the entry exists and
                // is a person before the DN is used for the user bind.
                SearchRequest searchRequest = new SearchRequest(propValue, "(objectClass=person)", System.DirectoryServices.Protocols.SearchScope.Base, prop);
                SearchResponse searchResponse = (SearchResponse)ldapConn.SendRequest(searchRequest);

                if (searchResponse.Entries.Count != 1)
                {
                    errCode = 525;
                    return false;
                }

                userDN = propValue;
            }



            ldapConn.Credential = new System.Net.NetworkCredential(userDN, pwd);//用客户输入的密码绑定
            ldapConn.Bind();
            errCode = 0;
            return true;

        }
        catch (LdapException ex)
        {
            errCode = ex.ErrorCode;
            return false;
        }
        catch (DirectoryOperationException ex)
        {
            // A failed operation carries its LDAP result code in the response, which is passed
            // back as errCode.
            errCode = (int)ex.Response.ResultCode;
            return false;
        }

    }

    //使用LDAPv2
    private bool LDAP2Verify(string host, int port, string ldapBaseDN, string ldapDN, string ldapPwd, string prop, string propValue, string pwd, out int errCode)
    {
        DirectoryEntry Domain = new DirectoryEntry();
        DirectorySearcher search = new DirectorySearcher();

        try
        {
            Domain.Username = ldapDN;
            Domain.Password = ldapPwd;
            Domain.AuthenticationType = AuthenticationTypes.None;
            search.SearchRoot = Domain;
            string dnValue = "";
            if (prop != "dn")
            {
                Domain.Path = string.Format("LDAP://{0}:{1}/{2}", host, port, ldapBaseDN);
                search.Filter = "(&(|(objectClass=person)(objectClass=user))(" + prop + "=" + propValue + "))";
            }
            else
            {
                // In the DN case dnValue starts as the given DN, so it is still usable even if the
                // search result lacks a distinguishedName property.
                dnValue = propValue;
                Domain.Path = string.Format("LDAP://{0}:{1}/{2}", host, port, propValue);
                search.Filter = "(objectClass=person)";
            }
            SearchResultCollection resany = search.FindAll();

            if (resany.Count != 1)
            {
                errCode = 525;
                return false;
            }

            string ADsPath = "";
            ResultPropertyCollection p = resany[0].Properties;
            // Property names are compared in lower case. The loop stops at distinguishedName and
            // otherwise remembers adsPath as a fallback.
            foreach (String propName in p.PropertyNames)//属性
            {
                if (propName.ToLower() == "distinguishedname")
                {
                    dnValue = p[propName][0].ToString(); //distinguishedName
                    break;
                }

                if (propName.ToLower() == "adspath")
                {
                    ADsPath = p[propName][0].ToString();
                }
            }

            if (dnValue == "" && ADsPath != "")//转不成功
            {
                dnValue = ADsPath.Replace(string.Format("LDAP://{0}:{1}/", host, port), "");
            }

            Domain.Path = string.Format("LDAP://{0}:{1}/{2}", host, port, ldapBaseDN);
            Domain.Username = dnValue;
            Domain.Password = pwd;
            Domain.AuthenticationType = AuthenticationTypes.None;
            search.SearchRoot = Domain;
            search.FindOne();

            errCode = 0;
            return true;

        }
        catch (System.DirectoryServices.Protocols.LdapException ex)
        {
            errCode = ex.ErrorCode;
            return false;
        }
        catch (Exception ex)
        {
            string errMsg;
            // An "object does not exist" message becomes a "user DN does not exist" text; any
            // other message gets a prefix about an LDAP server access error. CheckPassword shows
            // either one.
            if (ex.Message.Contains("对象不存在"))
            {
                errMsg = "用户DN不存在";
            }
            else
            {
                errMsg = "访问LDAP服务器出错：" + ex.Message;
            }
            throw new Exception(errMsg);
        }
    }

    //接受响应的线程方法
    public void OnMessageReceived(cMsgInfoNew msg)
    {
        if (msg.MsgInfo.SourceType == CESEnum_ImQSourceType.AllInIM)
        {//成功
            this.loginSuccFlag = LoginSuccFlag.succ;
            return;
        }
        if (msg.MsgInfo.SourceType == CESEnum_ImQSourceType.AlreadyLogin)
        {//和别人登录账号冲突
            this.loginSuccFlag = LoginSuccFlag.fail;
            this.ShowAlreadyMsg(msg.MsgInfo.SourceType);
        }
    }

    //弹出警告窗体
    private void ShowAlreadyMsg(CESEnum_ImQSourceType msgType)
    {
        // When called off the form's thread, Invoke re-runs this method on the form's thread and
        // waits for it to finish before returning.
        if (this.InvokeRequired)
        {
            InvokeMethod d = new InvokeMethod(ShowAlreadyMsg);
            this.Invoke(d, new object[] { msgType});
        }
        else
        {
            if (msgType == CESEnum_ImQSourceType.AlreadyLogin)
            {
                MessageHelper.ShowExclamation(this, -1, LocalizationHelper.GetText("388", "该用户已登录"), "");
            }

        }
    }

    //验证输入是否正确
    private bool ValiInput()
    {
        if (string.IsNullOrEmpty(this.cboServer.Text))
        {
            MessageHelper.ShowExclamation(this, -1, LocalizationHelper.GetText("302", "请输入服务器ip地址"), "");
            return false;
        }

        if (string.IsNullOrEmpty(this.txtPort.Text))
        {
            MessageHelper.ShowExclamation(this, -1, LocalizationHelper.GetText("389", "请输入端口号"), "");
            return false;
        }

        // CheckOrg parses the port with int.Parse and relies on this check having passed.
        if (!Pubfunc.IsInt(this.txtPort.Text))
        {
            MessageHelper.ShowExclamation(this, -1, LocalizationHelper.GetText("390", "端口号的输入应为整数"), "");
            return false;
        }

        if (string.IsNullOrEmpty(this.cboUser.Text))
        {
            MessageHelper.ShowExclamation(this, -1, LocalizationHelper.GetText("303", "请输入用户名"), "");
            return false;
        }
        return true;
    }

    //验证密码
    private bool CheckPassword()
    {
        //验证密码
        if (AppSession.User.UType == CESEnum_UserType.Normal || AppSession.User.UType == CESEnum_UserType.Admin)
        {
            if (!AppSession.User.VerifyPwd(this.txtPwd.Text))
            {
                MessageHelper.ShowExclamation(this, -1, LocalizationHelper.GetText("386", "密码错误"), "");
                return false;
            }
        }
        else if (AppSession.User.UType == CESEnum_UserType.AD)
        {
            if (!this.ValiADUser(AppSession.User.Login, this.txtPwd.Text, AppSession.User.Domain))
            {
                return false;
            }
        }
        else if (AppSession.User.UType == CESEnum_UserType.LDAP)
        {
            // LDAP2Verify reports most failures by throwing, so the exception message is shown
            // here instead of the error-code message in ValiLDAPUser.
            try
            {
                if (!this.ValiLDAPUser(this.txtPwd.Text))
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                MessageHelper.ShowExclamation(this, -1, ex.Message, "");
                return false;
            }
        }
        return true;
    }

    //验证登录账号的后缀（域名）
    private bool CheckOrg()
    {
        try
        {
            // The organization is the text after the first '@'; "alice@org1" gives "org1", and
            // "a@b@c" gives "b". A name without '@' makes strPart[1] throw, which the catch
            // reports as a connection error.
            String[] strPart = this.cboUser.Text.Split('@');
            string orgName = strPart[1];//机构的名字
            AppSession.Conn = DBHelper.GetConnBeforeLogin(this.cboServer.Text, int.Parse(this.txtPort.Text), orgName, "", null);
        }
        catch (Exception ex)
        {
            MessageHelper.ShowExclamation(this, -1, "Error in GetConn:" + ex.Message, "");
            return false;
        }
        return true;
    }

    //获取用户对象
    private bool GetUser()
    {
        //获取ImUser
        ESImUserRepo iuRepo = new ESImUserRepo();
        iuRepo.Connect(AppSession.Conn, "ESSystem", "");
        // Looks the IM user up by the full text typed, including the @organization part.
        AppSession.ImUser = iuRepo.GetOne(this.cboUser.Text);
        if (AppSession.ImUser == null)
        {
            MessageHelper.ShowExclamation(this, iuRepo.ErrNumber, "Error in GetImUser:" + iuRepo.ErrDescription, "");
            return false;
        }
        return true; 
    }      

    #region 其他事件

    //打开网络设置
    private void llbSetting_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
        bool autoSyncTime = false;
        FrmBase.ShowNetOption( ref autoSyncTime ,false);
    }

    //打开帮助菜单
    private void llbHelp_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
        // Opens the help menu at the current mouse position in screen coordinates.
        this.contextMenuStrip1.Show(System.Windows.Forms.Control.MousePosition.X, System.Windows.Forms.Control.MousePosition.Y);
    }

    //联系我们
    private void mPopContactUs_Click( object sender, EventArgs e )
    {
        FrmBase.ShowCompanyInfo();
    }  

    private void mPopAbout_Click( object sender, EventArgs e )
    {
        FrmBase.ShowAboutInfo();
    }

    //更改是否记住密码
    private void chkSavePwd_CheckedChanged(object sender, EventArgs e)
    {
        // Stored as "1" or "0" as soon as the box changes, independent of whether a login
        // succeeds.
        MyIni.SetIsSavePwd(this.chkSavePwd.Checked ? "1" : "0");
    }

    //更改是否自动登录
    private void chkAutoLogin_CheckedChanged(object sender, EventArgs e)
    {
        MyIni.SetIsAutoLogin(this.chkAutoLogin.Checked ? "1" : "0");
    }

    //在服务器更改的情况下重新加载账号
    private void comboBox2_TextChanged(object sender, EventArgs e)
    {
        // Typing or selecting a server reloads its user list, then refreshes the saved password
        // for the new server and user pair when remembering is on.
        this.LoadUserList();
        if (this.chkSavePwd.Checked)
        {
            string savedPwd = MyIni.GetSavedPwd(this.cboServer.Text, this.cboUser.Text);
            this.txtPwd.Text = savedPwd;
        }
    }

    //选择新的登录名时重新加载密码
    private void cmbAccount_SelectionChangeCommitted(object sender, EventArgs e)
    {
        // Wired to cboUser.TextChanged, so the saved password is refreshed on every edit of the
        // user name, not only on a committed selection.
        if (this.chkSavePwd.Checked)
        {
            string savedPwd = MyIni.GetSavedPwd(this.cboServer.Text, this.cboUser.Text);
            this.txtPwd.Text = savedPwd;
        }
    }
    #endregion

    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Designer-built layout. The wiring matters: cboServer.TextChanged and cboUser.TextChanged
    /// drive the list and password reloads, Load starts frmPub_Login_Load, and txtPort defaults to
    /// 7777.
    /// </summary>
    private void InitializeComponent()
    {
        this.components = new System.ComponentModel.Container();
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LoginForm));
        this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
        this.mPopContactUs = new System.Windows.Forms.ToolStripMenuItem();
        this.mPopAbout = new System.Windows.Forms.ToolStripMenuItem();
        this.txtPort = new System.Windows.Forms.TextBox();
        this.txtPwd = new System.Windows.Forms.TextBox();
        this.cboUser = new System.Windows.Forms.ComboBox();
        this.cboServer = new System.Windows.Forms.ComboBox();
        this.panel2 = new System.Windows.Forms.Panel();
        this.panel1 = new System.Windows.Forms.Panel();
        this.llbHelp = new System.Windows.Forms.LinkLabel();
        this.label5 = new System.Windows.Forms.Label();
        this.llbSetting = new System.Windows.Forms.LinkLabel();
        this.gb = new System.Windows.Forms.GroupBox();
        this.pnlWeb = new System.Windows.Forms.Panel();
        this.picWeb = new System.Windows.Forms.PictureBox();
        this.wb = new System.Windows.Forms.WebBrowser();
        this.btnLogin = new System.Windows.Forms.Button();
        this.chkAutoLogin = new System.Windows.Forms.CheckBox();
        this.chkSavePwd = new System.Windows.Forms.CheckBox();
        this.label4 = new System.Windows.Forms.Label();
        this.label2 = new System.Windows.Forms.Label();
        this.label3 = new System.Windows.Forms.Label();
        this.label1 = new System.Windows.Forms.Label();
        this.contextMenuStrip1.SuspendLayout();
        this.panel1.SuspendLayout();
        this.gb.SuspendLayout();
        this.pnlWeb.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.picWeb)).BeginInit();
        this.SuspendLayout();
        // 
        // contextMenuStrip1
        // 
        this.contextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
        this.mPopContactUs,
        this.mPopAbout});
        this.contextMenuStrip1.Name = "contextMenuStrip1";
        this.contextMenuStrip1.Size = new System.Drawing.Size(137, 48);
        // 
        // mPopContactUs
        // 
        this.mPopContactUs.Name = "mPopContactUs";
        this.mPopContactUs.Size = new System.Drawing.Size(136, 22);
        this.mPopContactUs.Tag = "371";
        this.mPopContactUs.Text = "联系我们";
        this.mPopContactUs.Click += new System.EventHandler(this.mPopContactUs_Click);
        // 
        // mPopAbout
        // 
        this.mPopAbout.Name = "mPopAbout";
        this.mPopAbout.Size = new System.Drawing.Size(136, 22);
        this.mPopAbout.Tag = "372";
        this.mPopAbout.Text = "关于eTALK";
        this.mPopAbout.Click += new System.EventHandler(this.mPopAbout_Click);
        // 
        // txtPort
        // 
        this.txtPort.Location = new System.Drawing.Point(43, 134);
        this.txtPort.Name = "txtPort";
        this.txtPort.Size = new System.Drawing.Size(154, 21);
        this.txtPort.TabIndex = 12;
        this.txtPort.Text = "7777";
        // 
        // txtPwd
        // 
        this.txtPwd.Location = new System.Drawing.Point(43, 231);
        this.txtPwd.Name = "txtPwd";
        this.txtPwd.PasswordChar = '*';
        this.txtPwd.Size = new System.Drawing.Size(154, 21);
        this.txtPwd.TabIndex = 12;
        // 
        // cboUser
        // 
        this.cboUser.FormattingEnabled = true;
        this.cboUser.Location = new System.Drawing.Point(43, 183);
        this.cboUser.Name = "cboUser";
        this.cboUser.Size = new System.Drawing.Size(154, 20);
        this.cboUser.TabIndex = 11;
        this.cboUser.TextChanged += new System.EventHandler(this.cmbAccount_SelectionChangeCommitted);
        // 
        // cboServer
        // 
        this.cboServer.FormattingEnabled = true;
        this.cboServer.Location = new System.Drawing.Point(43, 87);
        this.cboServer.Name = "cboServer";
        this.cboServer.Size = new System.Drawing.Size(154, 20);
        this.cboServer.TabIndex = 9;
        this.cboServer.TextChanged += new System.EventHandler(this.comboBox2_TextChanged);
        // 
        // panel2
        // 
        this.panel2.BackColor = System.Drawing.Color.FromArgb(192, 64, 0);
        this.panel2.Location = new System.Drawing.Point(0, 50);
        this.panel2.Name = "panel2";
        this.panel2.Size = new System.Drawing.Size(526, 6);
        this.panel2.TabIndex = 8;
        // 
        // panel1
        // 
        this.panel1.BackColor = System.Drawing.Color.White;
        this.panel1.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("panel1.BackgroundImage")));
        this.panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
        this.panel1.Controls.Add(this.llbHelp);
        this.panel1.Controls.Add(this.label5);
        this.panel1.Controls.Add(this.llbSetting);
        this.panel1.Location = new System.Drawing.Point(0, 0);
        this.panel1.Name = "panel1";
        this.panel1.Size = new System.Drawing.Size(524, 50);
        this.panel1.TabIndex = 7;
        // 
        // llbHelp
        // 
        this.llbHelp.AutoSize = true;
        this.llbHelp.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
        this.llbHelp.Location = new System.Drawing.Point(485, 9);
        this.llbHelp.Name = "llbHelp";
        this.llbHelp.Size = new System.Drawing.Size(29, 12);
        this.llbHelp.TabIndex = 6;
        this.llbHelp.TabStop = true;
        this.llbHelp.Tag = "305";
        this.llbHelp.Text = "帮助";
        this.llbHelp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbHelp_LinkClicked);
        // 
        // label5
        // 
        this.label5.AutoSize = true;
        this.label5.Location = new System.Drawing.Point(468, 9);
        this.label5.Name = "label5";
        this.label5.Size = new System.Drawing.Size(11, 12);
        this.label5.TabIndex = 0;
        this.label5.Text = "|";
        // 
        // llbSetting
        // 
        this.llbSetting.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
        this.llbSetting.Location = new System.Drawing.Point(389, 9);
        this.llbSetting.Name = "llbSetting";
        this.llbSetting.RightToLeft = System.Windows.Forms.RightToLeft.No;
        this.llbSetting.Size = new System.Drawing.Size(73, 12);
        this.llbSetting.TabIndex = 5;
        this.llbSetting.TabStop = true;
        this.llbSetting.Tag = "304";
        this.llbSetting.Text = "设置";
        this.llbSetting.TextAlign = System.Drawing.ContentAlignment.TopRight;
        this.llbSetting.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.llbSetting_LinkClicked);
        // 
        // gb
        // 
        this.gb.Controls.Add(this.pnlWeb);
        this.gb.Controls.Add(this.wb);
        this.gb.Location = new System.Drawing.Point(242, 72);
        this.gb.Name = "gb";
        this.gb.Size = new System.Drawing.Size(244, 292);
        this.gb.TabIndex = 4;
        this.gb.TabStop = false;
        this.gb.Tag = "313";
        this.gb.Text = "最新消息";
        // 
        // pnlWeb
        // 
        this.pnlWeb.Controls.Add(this.picWeb);
        this.pnlWeb.Location = new System.Drawing.Point(3, 17);
        this.pnlWeb.Name = "pnlWeb";
        this.pnlWeb.Size = new System.Drawing.Size(238, 272);
        this.pnlWeb.TabIndex = 1;
        // 
        // picWeb
        // 
        this.picWeb.Image = ((System.Drawing.Image)(resources.GetObject("picWeb.Image")));
        this.picWeb.Location = new System.Drawing.Point(88, 98);
        this.picWeb.Name = "picWeb";
        this.picWeb.Size = new System.Drawing.Size(61, 75);
        this.picWeb.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
        this.picWeb.TabIndex = 0;
        this.picWeb.TabStop = false;
        // 
        // wb
        // 
        this.wb.Dock = System.Windows.Forms.DockStyle.Fill;
        this.wb.Location = new System.Drawing.Point(3, 17);
        this.wb.MinimumSize = new System.Drawing.Size(20, 20);
        this.wb.Name = "wb";
        this.wb.Size = new System.Drawing.Size(238, 272);
        this.wb.TabIndex = 0;
        // 
        // btnLogin
        // 
        this.btnLogin.Location = new System.Drawing.Point(98, 338);
        this.btnLogin.Name = "btnLogin";
        this.btnLogin.Size = new System.Drawing.Size(99, 23);
        this.btnLogin.TabIndex = 3;
        this.btnLogin.Tag = "311";
        this.btnLogin.Text = "登录";
        this.btnLogin.UseVisualStyleBackColor = true;
        this.btnLogin.Click += new System.EventHandler(this.btnLogin_Click);
        // 
        // chkAutoLogin
        // 
        this.chkAutoLogin.AutoSize = true;
        this.chkAutoLogin.Location = new System.Drawing.Point(43, 295);
        this.chkAutoLogin.Name = "chkAutoLogin";
        this.chkAutoLogin.Size = new System.Drawing.Size(72, 16);
        this.chkAutoLogin.TabIndex = 2;
        this.chkAutoLogin.Tag = "310";
        this.chkAutoLogin.Text = "自动登录";
        this.chkAutoLogin.UseVisualStyleBackColor = true;
        this.chkAutoLogin.CheckedChanged += new System.EventHandler(this.chkAutoLogin_CheckedChanged);
        // 
        // chkSavePwd
        // 
        this.chkSavePwd.AutoSize = true;
        this.chkSavePwd.Location = new System.Drawing.Point(43, 273);
        this.chkSavePwd.Name = "chkSavePwd";
        this.chkSavePwd.Size = new System.Drawing.Size(72, 16);
        this.chkSavePwd.TabIndex = 1;
        this.chkSavePwd.Tag = "309";
        this.chkSavePwd.Text = "记住密码";
        this.chkSavePwd.UseVisualStyleBackColor = true;
        this.chkSavePwd.CheckedChanged += new System.EventHandler(this.chkSavePwd_CheckedChanged);
        // 
        // label4
        // 
        this.label4.AutoSize = true;
        this.label4.Location = new System.Drawing.Point(41, 215);
        this.label4.Name = "label4";
        this.label4.Size = new System.Drawing.Size(41, 12);
        this.label4.TabIndex = 0;
        this.label4.Tag = "308";
        this.label4.Text = "密码：";
        // 
        // label2
        // 
        this.label2.AutoSize = true;
        this.label2.Location = new System.Drawing.Point(41, 119);
        this.label2.Name = "label2";
        this.label2.Size = new System.Drawing.Size(53, 12);
        this.label2.TabIndex = 0;
        this.label2.Tag = "362";
        this.label2.Text = "端口号：";
        // 
        // label3
        // 
        this.label3.AutoSize = true;
        this.label3.Location = new System.Drawing.Point(41, 166);
        this.label3.Name = "label3";
        this.label3.Size = new System.Drawing.Size(53, 12);
        this.label3.TabIndex = 0;
        this.label3.Tag = "307";
        this.label3.Text = "用户名：";
        // 
        // label1
        // 
        this.label1.AutoSize = true;
        this.label1.Location = new System.Drawing.Point(41, 72);
        this.label1.Name = "label1";
        this.label1.Size = new System.Drawing.Size(53, 12);
        this.label1.TabIndex = 0;
        this.label1.Tag = "306";
        this.label1.Text = "服务器：";
        // 
        // LoginForm
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(526, 421);
        this.Controls.Add(this.txtPort);
        this.Controls.Add(this.txtPwd);
        this.Controls.Add(this.cboUser);
        this.Controls.Add(this.cboServer);
        this.Controls.Add(this.panel2);
        this.Controls.Add(this.panel1);
        this.Controls.Add(this.gb);
        this.Controls.Add(this.btnLogin);
        this.Controls.Add(this.chkAutoLogin);
        this.Controls.Add(this.chkSavePwd);
        this.Controls.Add(this.label4);
        this.Controls.Add(this.label2);
        this.Controls.Add(this.label3);
        this.Controls.Add(this.label1);
        this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
        this.Name = "frmPub_Login";
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
        this.Tag = "314";
        this.Text = "勤哲eTALK";
        this.Load += new System.EventHandler(this.frmPub_Login_Load);
        this.contextMenuStrip1.ResumeLayout(false);
        this.panel1.ResumeLayout(false);
        this.panel1.PerformLayout();
        this.gb.ResumeLayout(false);
        this.pnlWeb.ResumeLayout(false);
        this.pnlWeb.PerformLayout();
        ((System.ComponentModel.ISupportInitialize)(this.picWeb)).EndInit();
        this.ResumeLayout(false);
        this.PerformLayout();
    }
}
