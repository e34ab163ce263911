/*
 * Runs the login window: it fills the server, user and password fields from SettingsStore, then
 * either logs in at once when auto-login is set or shows a news page or a local picture. doLogin
 * chains the checks in a fixed order. valiLogin checks the fields, connDB opens the database
 * connection, valiImUser loads the IM user, and then the ES user is loaded and its password
 * checked by local hash, Windows domain or LDAP. After that it connects ImSocket, sends a login
 * request and polls loginResultVal, which ReceiveLoginStatus sets. Results pass between steps
 * through AppState, so connDB must run before any repository call.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

using System.DirectoryServices;
using System.DirectoryServices.Protocols;
using System.Net;

/// <summary>
/// Login window whose login outcome is shared through AppState before MainForm is opened by
/// showeTalkForm.
/// </summary>
public class LoginForm : BaseForm
{
    /// <summary>
    /// notValid means no server reply yet; ReceiveLoginStatus sets succ or fail.
    /// </summary>
    private enum LoginState { notValid = 1, succ = 2, fail = 3, };

    /// <summary>
    /// Written by ReceiveLoginStatus and polled by the wait loop in doLogin; reset to notValid
    /// before every request.
    /// </summary>
    private LoginState loginResultVal = LoginState.notValid;

    public LoginForm()
    {
        InitializeComponent();
    }



    /// <summary>
    /// Order matters: loadLoginUser reads cboServer.Text, and loadSavePwd reads both combo texts,
    /// so servers load first. With auto-login on, loadWeb is skipped.
    /// </summary>
    private void Form1_Load(object sender, EventArgs e)
    {

        loadServerDB();
        loadLoginUser();
        loadSavePwd();
        loadAutoLogin();
        AppState.MainWindow = this;

        if (chkAutoLogin.Checked)
        {
            doLogin();
        }
        else
        {
            loadWeb();
        }
    }

    #region 加载文件

    private void loadServerDB()
    {
        //====加载上次登录服务器及数据库
        List<string> servers = SettingsStore.GetServers();
        // Stored servers are added in reverse so the last entry comes first and is selected; for
        // example, stored [a, b, c] lists c, b, a with c selected.
        for (int i = (servers.Count - 1); i >= 0; i--)
        {
            cboServer.Items.Add(servers[i]);
        }
        if (cboServer.Items.Count > 0)
        {
            cboServer.SelectedIndex = 0;
        }

    }


    /// <summary>
    /// Clearing the list and text first keeps users from a previously chosen server from remaining;
    /// users are stored per server.
    /// </summary>
    private void loadLoginUser()
    {
        cboUser.Items.Clear();
        cboUser.Text = "";
        List<string> users = SettingsStore.GetUsers(cboServer.Text);
        for (int i = (users.Count - 1); i >= 0; i--)
        {
            cboUser.Items.Add(users[i]);
        }
        if (cboUser.Items.Count > 0)
        {
            cboUser.SelectedIndex = 0;
        }
    }


    /// <summary>
    /// A password is filled in only when the save flag is set, and it is looked up by the current
    /// server and user text.
    /// </summary>
    private void loadSavePwd()
    {
        chkSavePwd.Checked = SettingsStore.GetSavePassword();
        if (chkSavePwd.Checked)
        {
            string pwd = SettingsStore.GetUserPassword(cboServer.Text, cboUser.Text);
            txtPwd.Text = pwd;
        }
    }

    private void loadAutoLogin()
    {
        chkAutoLogin.Checked = SettingsStore.GetAutoLogin();
    }
    #endregion
    #region 加载网页信息
    /// <summary>
    /// A configured news URL wins: pnlWeb sits above the docked browser, so hiding it shows the
    /// page. Otherwise the picture from GetLoginImage replaces the default one; any exception
    /// leaves the form as it was.
    /// </summary>
    private void loadWeb()
    {
        try
        {
            string url = SettingsStore.GetNewsUrl();
            if (!string.IsNullOrEmpty(url))
            {
                wb.Navigate(url);
                pnlWeb.Visible = false;
            }
            else
            {
                string picFile = SettingsStore.GetLoginImage();
                if (System.IO.File.Exists(picFile))
                {
                    System.IO.Stream tStream = System.IO.File.Open(picFile, System.IO.FileMode.Open);
                    Image tImg = Image.FromStream(tStream);
                    tStream.Close();
                    tStream.Dispose();
                    picWeb.Image = tImg;

                    // picWeb auto-sizes to the image, so this centres it; a 61x75 image in the
                    // 238x272 panel goes to (88, 98).
                    picWeb.Location = new Point((pnlWeb.Size.Width - picWeb.Size.Width) / 2, (pnlWeb.Size.Height - picWeb.Size.Height) / 2);
                }
            }


        }
        catch { }

    }
    #endregion

    #region 打开其他窗体

    /// <summary>
    /// 打开eTalk窗口
    /// </summary>
    private void showeTalkForm()
    {
        // The login form is hidden, not closed, while MainForm runs; a Retry result brings it back
        // for another login, and any other result closes it.
        this.Hide();
        AppState.CurrentClient = new MainForm();
        if (AppState.CurrentClient.ShowMainDialog() == DialogResult.Retry)
        {
            this.Show();
            return;
        }

        CloseLogin();
    }

    /// <summary>
    /// 关闭当前窗口
    /// </summary>
    public void CloseLogin()
    {
        this.Close();
    }
    #endregion

    #region 登录处理

    private void btnLogin_Click(object sender, EventArgs e)
    {
        doLogin();
    }

    /// <summary>
    /// Each step reports its own error and returns early, leaving the form open for another try.
    /// </summary>
    private void doLogin()
    {
        if (!valiLogin())
        {
            return;
        }
        // connDB sets AppState.ConnectionState, which valiImUser and every repository below
        // connect with.
        if (!connDB())
        {
            return;
        }
        if (!valiImUser())
        {
            return;
        }

        ESUserRepo user = new ESUserRepo();
        user.Connect(AppState.ConnectionState, "", "");
        // The ES user is found through the ESUserId of the IM user loaded by valiImUser.
        AppState.CurrentUser = user.GetOne(AppState.CurrentImUser.ESUserId, null, false, false, false, false, null);
        if (AppState.CurrentUser == null)
        {
            MessageHelper.ReportError(this, user.ErrNumber, "Error in Login:" + user.ErrDescription, "");
            return;
        }



        // The password check depends on the user type: a local check for General and autoReg, a
        // domain bind for DomainUser, and an LDAP bind for ldapUser.
        if (AppState.CurrentUser.UType == CESEnum_UserType.General || AppState.CurrentUser.UType == CESEnum_UserType.autoReg)
        {
            //验证esuser密码
            if (!AppState.CurrentUser.VerifyPwd(txtPwd.Text))
            {
                MessageHelper.ReportError(this, -1, UiTranslator.Translate("386", "密码错误"), "");
                return;
            }

        }
        else if (AppState.CurrentUser.UType == CESEnum_UserType.DomainUser)
        {
            if (!valiWinUser(AppState.CurrentUser.Login, txtPwd.Text, AppState.CurrentUser.Domain))
            {
                return;
            }
        }
        else if (AppState.CurrentUser.UType == CESEnum_UserType.ldapUser)
        {
            if (!valiLDAPUser(txtPwd.Text))
            {
                return;
            }

        }


        // Falls back to Name so later code has a display name.
        if (string.IsNullOrEmpty(AppState.CurrentUser.DispName))
        {
            AppState.CurrentUser.DispName = AppState.CurrentUser.Name;
        }
        //验证成功，注册至im服务器
        try
        {
            AppState.ImSocket = new ImSocketClient();
            // The IM socket goes to the same server text the database connection used, through the
            // connection's proxy.
            AppState.ImSocket.Connect(cboServer.Text, AppState.ConnectionState.proxy);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, ex.Message, "");
            return;
        }
        cMsgInfoNew aMsgInfoNew = new cMsgInfoNew();
        aMsgInfoNew.MsgInfo.ESop = CESEnum_IMesop.loginrequest;
        aMsgInfoNew.UserInfo.IsIm = true;

        //设置sessionid
        aMsgInfoNew.UserInfo.SessionId = (AppState.CurrentUser.Id.ToString() + ":" + AppState.ConnectionState.db).ToLower();
        aMsgInfoNew.UserInfo.Uid = AppState.CurrentUser.Id.ToString();
        aMsgInfoNew.UserInfo.UserName = AppState.CurrentUser.Name;
        aMsgInfoNew.UserInfo.UserLogin = AppState.CurrentUser.Login;
        aMsgInfoNew.UserInfo.Server = AppState.ConnectionState.server;
        aMsgInfoNew.UserInfo.Db = AppState.ConnectionState.db;

        // Cleared before sending, so that an answer arriving at once is not overwritten.
        loginResultVal = LoginState.notValid;
        AppState.ImSocket.Send(aMsgInfoNew.ToXml());
        // Polls up to ten times with one-second sleeps, so it waits about ten seconds and stops
        // early once ReceiveLoginStatus changes the state. If no reply comes, it stays notValid
        // and the method returns with no message.
        int i = 0;
        while (i < 10 && loginResultVal == LoginState.notValid)
        {
            i++;
            System.Threading.Thread.Sleep(1000);
        }
        if (loginResultVal != LoginState.succ)
        {
            return;
        }

        this.Hide();

        //======保存上次登录服务器及数据库进配置文件            
        SettingsStore.SetServer(cboServer.Text);
        SettingsStore.SetPort(txtPort.Text);

        // The password is stored only when "save password" is checked; otherwise an empty string
        // is saved for this user.
        SettingsStore.SetUser(cboServer.Text, cboUser.Text, chkSavePwd.Checked ? txtPwd.Text : "");

        ESSysSettingRepo SysSettingRepo = new ESSysSettingRepo();                    //设置系统参数
        SysSettingRepo.Connect(AppState.ConnectionState, "", "");
        cESSysSetting oSysSetting = SysSettingRepo.GetOne();
        // Without system settings the hidden form is shown again before the error, so the user can
        // retry.
        if(oSysSetting==null)
        {
            this.Show();
            MessageHelper.ReportError(this, user.ErrNumber, "Error in Login 2:" + user.ErrDescription, "");
            return;
        }
        // Stored for the next start, where loadWeb reads them back.
        SettingsStore.SetNewsUrl(oSysSetting.LoginNewsUrl);
        SettingsStore.SetLoginImage(oSysSetting.LoginImage);
        AppState.IsLoggedIn = SettingsStore.GetEnter();
        AppState.IsShuttingDown = SettingsStore.GetMsg2Local();

        AppState.CurrentUserName = txtPwd.Text;
        showeTalkForm();
    }

    private bool valiWinUser(string username, string pwd, string domain)
    {
        DirectoryEntry entry = null;
        try
        {
            entry = new DirectoryEntry();
            using (entry)
            {
                entry.Path = "WinNT://" + domain;
                entry.Username = domain + "\\" + username;
                entry.Password = pwd;
                entry.AuthenticationType = AuthenticationTypes.Secure;
                foreach (DirectoryEntry child in entry.Children)
                {
                    if (child.Name != null)
                    {
                        break;
                    }
                }
            }
            return true;
        }
        catch (Exception err)
        {
            MessageHelper.ReportError(this, -370, err.ToString(), "");
            return false;
        }
        finally
        {
            if (entry != null) entry.Close();
        }
    }

    /// <summary>
    /// An empty password is refused before any directory call. LDAP settings come from ESHome and
    /// must be enabled. If the user has no stored DN, the user is searched by the configured login
    /// attribute. Otherwise the stored DN is used with the "dn" marker. Each mode tries the
    /// LdapConnection route first and then the DirectoryServices route, and the error code left by
    /// the attempts goes into message 409.
    /// </summary>
    private bool valiLDAPUser(string LdapPwd)
    {
        if (string.IsNullOrEmpty(LdapPwd))
        {
            MessageHelper.ReportError(this, -1, UiTranslator.Translate("407"), "");
            return false;
        }
        ESHomeRepo ESHome1Repo = new ESHomeRepo();
        ESHome1Repo.Connect(AppState.ConnectionState, "", "");
        ESHome oHome = ESHome1Repo.GetOne(true, false);

        if (oHome == null)
        {
            MessageHelper.ReportError(this, -1, "Error in ValiLDAPUser:" + ESHome1Repo.ErrDescription, "");
            return false;
        }

        if (!oHome.LDEnable)
        {
            MessageHelper.ReportError(this, -1, UiTranslator.Translate("408"), "");
            return false;
        }

        string m_strLdapHost = "";
        // The initial 389 is replaced by oHome.LDPort just below.
        int m_iLdapPort = 389;
        string m_strLdapBaseDn = "";
        string m_strLdapBindDn = "";
        string m_strLdapPassword = "";

        m_strLdapHost = oHome.LDHost;
        m_iLdapPort = oHome.LDPort;
        m_strLdapBaseDn = oHome.LDBaseDN;
        m_strLdapBindDn = oHome.LDBindDN;
        m_strLdapPassword = oHome.LDPasswd;

        bool t_isok = false;
        int errcode = 0;

        if (string.IsNullOrEmpty(AppState.CurrentUser.LdDn))
        {
            if (string.IsNullOrEmpty(oHome.LDLoginNameProp))
            {
                MessageHelper.ReportError(this, -1, UiTranslator.Translate("410"), "");
                return false;
            }

            t_isok = useLdapFindUser(m_strLdapHost, m_iLdapPort, m_strLdapBaseDn, m_strLdapBindDn, m_strLdapPassword
                              , oHome.LDLoginNameProp, AppState.CurrentUser.Login, LdapPwd, ref errcode);
            if (!t_isok)
            {
                t_isok = useDirectoryFindUser(m_strLdapHost, m_iLdapPort, m_strLdapBaseDn, m_strLdapBindDn, m_strLdapPassword
                                        , oHome.LDLoginNameProp, AppState.CurrentUser.Login, LdapPwd, ref errcode);
            }

        }
        else
        {
            t_isok = useLdapFindUser(m_strLdapHost, m_iLdapPort, m_strLdapBaseDn, m_strLdapBindDn, m_strLdapPassword
                            , "dn", AppState.CurrentUser.LdDn, LdapPwd, ref errcode);
            if (!t_isok)
            {
                t_isok = useDirectoryFindUser(m_strLdapHost, m_iLdapPort, m_strLdapBaseDn, m_strLdapBindDn, m_strLdapPassword
                                        , "dn", AppState.CurrentUser.LdDn, LdapPwd, ref errcode);
            }
        }


        if (!t_isok)
        {
            MessageHelper.ReportError(this, -1, UiTranslator.ReplacePlaceholders(UiTranslator.Translate("409"), new string[] { errcode.ToString() }), "");
            return false;
        }


        return true;
    }

    /// <summary>
    /// 转义ldap过滤器中的特殊字符
    /// </summary>
    private static string escapeLdapValue(string value)
    {
        // Null passes through unchanged.
        if (value == null)
        {
            return null;
        }
        StringBuilder sb = new StringBuilder();
        // Replaces backslash, asterisk, parentheses and NUL with their backslash-hex forms so the
        // value matches literally in a filter; "a*b(c)" becomes "a\2ab\28c\29".
        foreach (char c in value)
        {
            switch (c)
            {
                case '\\': sb.Append("\\5c"); break;
                case '*': sb.Append("\\2a"); break;
                case '(': sb.Append("\\28"); break;
                case ')': sb.Append("\\29"); break;
                case '\0': sb.Append("\\00"); break;
                default: sb.Append(c); break;
            }
        }
        return sb.ToString();
    }

    /// <summary>
    /// 通过ldap api验证ldap用户
    /// </summary>
    private bool useLdapFindUser(string LDHost, int LDPort, string LDBaseDN, string LDBindDN, string LDPasswd, string LDLoginNameProp, string LDLoginVal, string LdapPwd, ref int errcode)
    {
        // Uses two binds: the configured bind DN searches for the user, then the found DN rebinds
        // with the typed password, and that second bind succeeding is the password check. Anything
        // but exactly one match sets errcode 525. Only LdapException and
        // DirectoryOperationException are caught here.
        try
        {
            // Host "h" and port 389 give the server string "h:389".
            LdapConnection conn = new LdapConnection(string.Format("{0}:{1}", LDHost, LDPort));
            conn.SessionOptions.ProtocolVersion = 3;

            // Basic authentication is a simple bind with the DN and password as given.
            conn.AuthType = AuthType.Basic;

            //----使用配置的管理员DN和密码绑定ldap
            conn.Credential = new NetworkCredential(LDBindDN, LDPasswd);
            conn.Bind();

            //-----ldap搜索目标值
            string findDN = "";
            if (LDLoginNameProp != "dn")
            {
                // A subtree search under the base DN for a person or user whose attribute equals
                // the escaped value; attribute "uid" and value "jo*" give
                // "(&(|(objectClass=person)(objectClass=user))(uid=jo\2a))".
                SearchRequest request = new SearchRequest(LDBaseDN, "(&(|(objectClass=person)(objectClass=user))(" + LDLoginNameProp + "=" + escapeLdapValue(LDLoginVal) + "))", System.DirectoryServices.Protocols.SearchScope.Subtree, LDLoginNameProp);
                SearchResponse response = (SearchResponse)conn.SendRequest(request);
                if (response.Entries.Count != 1)
                {
                    errcode = 525;
                    return false;
                }
                //----获得目标值dn
                SearchResultEntry entry = response.Entries[0];
                findDN = entry.DistinguishedName;
            }
            else
            {
                // In "dn" mode a base-scope search on the stored DN only confirms that it exists
                // as a person; the DN itself is then used for the rebind.
                SearchRequest request = new SearchRequest(LDLoginVal, "(objectClass=person)", System.DirectoryServices.Protocols.SearchScope.Base, LDLoginNameProp);
                SearchResponse response = (SearchResponse)conn.SendRequest(request);
                if (response.Entries.Count != 1)
                {
                    errcode = 525;
                    return false;
                }
                findDN = LDLoginVal;
            }

            //----使用目标值dn和臆测的密码重新绑定ldap服务器
            conn.Credential = new NetworkCredential(findDN, LdapPwd);
            // Throws LdapException on a wrong password, which the catch turns into errcode.
            conn.Bind();

            return true;
        }
        catch (LdapException exp)
        {
            errcode = exp.ErrorCode;
            return false;
        }
        catch (DirectoryOperationException exp)
        {
            errcode = (int)exp.Response.ResultCode;
            return false;
        }

    }

    /// <summary>
    /// 通过域账户目录搜索功能(System.DirectoryServices)验证ldap用户
    /// </summary>
    private bool useDirectoryFindUser(string LDHost, int LDPort, string LDBaseDN, string LDBindDN, string LDPasswd, string LDLoginNameProp, string LDLoginVal, string LdapPwd, ref int errcode)
    {
        DirectoryEntry adsEntry = new DirectoryEntry();
        DirectorySearcher adsSearcher = new DirectorySearcher();

        try
        {

            //----使用配置的管理员DN和密码绑定ldap
            adsEntry.Username = LDBindDN;
            adsEntry.Password = LDPasswd;
            adsEntry.AuthenticationType = AuthenticationTypes.None;
            adsSearcher.SearchRoot = adsEntry;

            //-----ldap搜索目标值
            string findDN = "";
            if (LDLoginNameProp != "dn")
            {
                adsEntry.Path = string.Format("LDAP://{0}:{1}/{2}", LDHost, LDPort, LDBaseDN);
                adsSearcher.Filter = "(&(|(objectClass=person)(objectClass=user))(" + LDLoginNameProp + "=" + escapeLdapValue(LDLoginVal) + "))";
            }
            else
            {
                findDN = LDLoginVal;
                adsEntry.Path = string.Format("LDAP://{0}:{1}/{2}", LDHost, LDPort, LDLoginVal);
                adsSearcher.Filter = "(objectClass=person)";
            }

            SearchResultCollection results = adsSearcher.FindAll();
            if (results.Count != 1)
            {
                errcode = 525;
                return false;
            }
            //----获得目标值dn

            string adsaddr2 = "";
            ResultPropertyCollection rs = results[0].Properties;
            // distinguishedname ends the loop and wins; adspath is only kept as a fallback.
            foreach (string props in rs.PropertyNames)
            {
                if (props.ToLower() == "distinguishedname")
                {
                    findDN = rs[props][0].ToString();
                    break;
                }
                else if (props.ToLower() == "adspath")
                {
                    adsaddr2 = rs[props][0].ToString();
                }
            }

            if (findDN == "" && adsaddr2 != "")
            {
                findDN = adsaddr2.Replace(string.Format("LDAP://{0}:{1}/", LDHost, LDPort), "");
            }


            //----使用目标值dn和臆测的密码重新绑定ldap服务器

            adsEntry.Path = string.Format("LDAP://{0}:{1}/{2}", LDHost, LDPort, LDBaseDN);
            adsEntry.Username = findDN;
            adsEntry.Password = LdapPwd;
            adsEntry.AuthenticationType = AuthenticationTypes.None;
            adsSearcher.SearchRoot = adsEntry;
            // FindOne forces the bind with the user's DN and password; a failure throws into the
            // catch blocks.
            adsSearcher.FindOne();
            return true;
        }
        catch (LdapException exp)
        {
            errcode = exp.ErrorCode;
            return false;
        }
        catch (Exception exp)
        {
            string errmsg;
            if (exp.Message.Contains("对象不存在"))
            {
                errmsg = "用户DN不存在";
            }
            else
            {
                errmsg = "访问LDAP服务器出错：" + exp.Message;
            }

            return false;
        }
    }
    //定义处理客户端消息的委托
    private delegate void StatusUpdateHandler(CESEnum_ImQSourceType type);

    /// <summary>
    /// 登录返回处理
    /// </summary>
    /// <param name="aMsgInfoNew"></param>
    public void ReceiveLoginStatus(cMsgInfoNew aMsgInfoNew)
    {
        // Only loginsucc and loginfail change the state; other source types leave it at notValid,
        // so the wait loop keeps polling.
        if (aMsgInfoNew.MsgInfo.SourceType == CESEnum_ImQSourceType.loginsucc)
        {
            loginResultVal = LoginState.succ;
        }
        else if (aMsgInfoNew.MsgInfo.SourceType == CESEnum_ImQSourceType.loginfail)
        {
            loginResultVal = LoginState.fail;
            ProcMsg(aMsgInfoNew.MsgInfo.SourceType);
        }
    }

    /// <summary>
    /// 处理登录返回信息，显示登录信息
    /// </summary>
    /// <param name="type"></param>
    private void ProcMsg(CESEnum_ImQSourceType type)
    {

        // When called off the UI thread, it re-runs itself through the synchronous Invoke with the
        // same type, so the message box is raised on the form's thread.
        if (this.InvokeRequired)
        {
            StatusUpdateHandler m = new StatusUpdateHandler(ProcMsg);
            this.Invoke(m, new object[] { type });
        }
        else
        {
            if (type == CESEnum_ImQSourceType.loginfail)
            {
                MessageHelper.ReportError(this, -1, UiTranslator.Translate("388", "该用户已登录"), "");
            }
        }
    }

    /// <summary>
    /// Checks the fields in order (server, port present and an integer, user) and reports only the
    /// first problem; the password is not checked here.
    /// </summary>
    private bool valiLogin()
    {
        if (string.IsNullOrEmpty(cboServer.Text))
        {
            MessageHelper.ReportError(this, -1, UiTranslator.Translate("302", "请输入服务器ip地址"), "");
            return false;
        }

        if (string.IsNullOrEmpty(txtPort.Text))
        {
            MessageHelper.ReportError(this, -1, UiTranslator.Translate("389", "请输入端口号"), "");
            return false;
        }
        else
        {
            if (!Pubfunc.IsInt(txtPort.Text))
            {
                MessageHelper.ReportError(this, -1, UiTranslator.Translate("390", "端口号的输入应为整数"), "");
                return false;
            }
        }

        if (string.IsNullOrEmpty(cboUser.Text))
        {
            MessageHelper.ReportError(this, -1, UiTranslator.Translate("303", "请输入用户名"), "");
            return false;
        }

        return true;
    }

    private bool valiImUser()
    {
        // The IM user is looked up by the full user text, and the result goes into
        // AppState.CurrentImUser for doLogin.
        ESImUserRepo ImUserRepo = new ESImUserRepo();
        ImUserRepo.Connect(AppState.ConnectionState, "ESSystem", "");
        AppState.CurrentImUser = ImUserRepo.GetOne(cboUser.Text);
        if (AppState.CurrentImUser == null)
        {
            MessageHelper.ReportError(this, ImUserRepo.ErrNumber, "Error in GetImUser:" + ImUserRepo.ErrDescription, "");
            return false;
        }
        return true;
    }

    private bool connDB()
    {
        //连接数据库
        try
        {
            string DB;
            // The user text must be "name@database": "tom@sales" gives "sales", and "a@b@c" gives
            // "b". Text with no '@' throws here and is reported by the catch.
            DB = cboUser.Text.Split('@')[1];
            // int.Parse cannot fail here, because valiLogin has already checked the port.
            AppState.ConnectionState = DBHelper.GetConnBeforeLogin(cboServer.Text, int.Parse(txtPort.Text), DB, "", null);


        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(this, -1, "Error in GetConn:" + ex.Message, "");
            return false;
        }
        return true;

    }
    #endregion

    #region 界面操作
    private void llbSetting_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
        bool changed = false;
        // The changed flag is not used after the settings dialog closes.
        ShellActions.ShowPersonalSettings(ref changed, false);
    }

    private void llbHelp_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
        // Opens the help menu at the mouse cursor.
        contextMenuStrip1.Show(Control.MousePosition.X, Control.MousePosition.Y);
    }

    private void mPopContactUs_Click(object sender, EventArgs e)
    {
        ShellActions.OpenWebsite();
    }

    /// <summary>
    /// 关于
    /// </summary>
    private void mPopAbout_Click(object sender, EventArgs e)
    {
        ShellActions.OpenMainWindow();
    }

    private void chkSavePwd_CheckedChanged(object sender, EventArgs e)
    {
        // The flag is stored as "1" or "0"; loadSavePwd reads it back at startup.
        SettingsStore.SetSavePassword(chkSavePwd.Checked ? "1" : "0");
    }

    private void chkAutoLogin_CheckedChanged(object sender, EventArgs e)
    {
        SettingsStore.SetAutoLogin(chkAutoLogin.Checked ? "1" : "0");
    }
    #endregion

    private void cboServer_TextChanged(object sender, EventArgs e)
    {
        // Reloads the users stored for the new server, then refills the password for the user now
        // shown.
        loadLoginUser();
        if (chkSavePwd.Checked)
        {
            string pwd = SettingsStore.GetUserPassword(cboServer.Text, cboUser.Text);
            txtPwd.Text = pwd;
        }
    }

    private void cboUser_TextChanged(object sender, EventArgs e)
    {
        // Refills the saved password for the server and user pair whenever the user text changes.
        if (chkSavePwd.Checked)
        {
            string pwd = SettingsStore.GetUserPassword(cboServer.Text, cboUser.Text);
            txtPwd.Text = pwd;
        }
    }

    #region 窗体设计器生成的代码

    private System.ComponentModel.IContainer components = null;

    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// The form layout built in code also wires Load to Form1_Load and hooks up the TextChanged and
    /// CheckedChanged handlers, so setting those controls in code runs the handlers too. pnlWeb is
    /// added to gb before wb, which places it in front of the browser.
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
        this.cboUser.TextChanged += new System.EventHandler(this.cboUser_TextChanged);
        // 
        // cboServer
        // 
        this.cboServer.FormattingEnabled = true;
        this.cboServer.Location = new System.Drawing.Point(43, 87);
        this.cboServer.Name = "cboServer";
        this.cboServer.Size = new System.Drawing.Size(154, 20);
        this.cboServer.TabIndex = 9;
        this.cboServer.TextChanged += new System.EventHandler(this.cboServer_TextChanged);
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
        this.Load += new System.EventHandler(this.Form1_Load);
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
    /// Holds picWeb and covers the browser until loadWeb hides it.
    /// </summary>
    private System.Windows.Forms.Panel pnlWeb;
    private System.Windows.Forms.PictureBox picWeb;
    /// <summary>
    /// Docked to fill gb, behind pnlWeb.
    /// </summary>
    private System.Windows.Forms.WebBrowser wb;

    #endregion
}
