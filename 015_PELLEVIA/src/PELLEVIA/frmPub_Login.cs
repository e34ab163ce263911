/*
 * Drives the sign-in window: it fills the server, user and password fields from local settings,
 * checks what the user typed, and then authenticates the account. LoginToSvr runs the steps in a
 * fixed order. It builds the connection state, reads the IM user and then the linked user, and
 * checks the password locally, against a directory bind or against a second LDAP server. After
 * that it sends a validation message over a socket and polls a shared state flag that
 * RecServerValid sets when the server replies. When that flag reaches isOK, the entered values are
 * saved locally and the main window opens; returning from it with Retry shows this window again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.DirectoryServices.Protocols;
using System.Net;
using System.IO;
using CLDBCommon;
using System.DirectoryServices;

namespace PELLEVIA
{
    public class frmPub_Login : baseForm
    {
        /// <summary>
        /// Outcome of the server round trip. LoginToSvr polls it and RecServerValid writes it, so
        /// the two meet only through this field.
        /// </summary>
        private enLogining logining;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label lblServer;
        private System.Windows.Forms.Label lblUser;
        private System.Windows.Forms.Label lblPwd;
        private System.Windows.Forms.CheckBox chkSavePwd;
        private System.Windows.Forms.CheckBox chkAutoLogin;
        private System.Windows.Forms.Button btnLogin;
        private System.Windows.Forms.GroupBox grpNews;
        private System.Windows.Forms.LinkLabel lblAbout;
        private System.Windows.Forms.Label lblSeparator;
        private System.Windows.Forms.LinkLabel lblContactUs;
        private System.Windows.Forms.Panel pnlTop;
        private System.Windows.Forms.Panel pnlLine;
        private System.Windows.Forms.ComboBox cboServer;
        private System.Windows.Forms.ComboBox cboUser;
        private System.Windows.Forms.TextBox txtPwd;
        private System.Windows.Forms.ContextMenuStrip contextMenu1;
        private System.Windows.Forms.ToolStripMenuItem miContactUs;
        private System.Windows.Forms.ToolStripMenuItem miAbout;
        private System.Windows.Forms.Label lblPort;
        private System.Windows.Forms.TextBox txtPort;

        /// <summary>
        /// Signature OpenMsg uses to re-invoke itself on the UI thread when a server notification
        /// arrives on another thread.
        /// </summary>
        delegate void MessageFromSvrDelege(CESEnum_ImQSourceType type);

        /// <summary>
        /// 登录状态
        /// </summary>
        private enum enLogining
        {
            /// <summary>
            /// Nothing in the shown code assigns isFree; the constructor and LoginToSvr start from
            /// isLogining.
            /// </summary>
            isFree,
            isLogining,
            isOK,
            isError
        }

        /// <summary>
        /// 构造函数
        /// </summary>
        public frmPub_Login()
        {
            // Controls and their event handlers must exist before the Load handler runs, because
            // it fills these controls.
            this.InitializeComponent();

            // A call to LoginToSvr resets this again right before it waits, so a value left here
            // only matters until the first attempt.
            logining = enLogining.isLogining;

            //主线程
            Thread.CurrentThread.ApartmentState = ApartmentState.Unknown;

            //改变当前线程内部属性
            Thread.CurrentThread.ApartmentState = ApartmentState.STA;
        }

        /// <summary>
        /// 加载事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmPub_Login_Load(object sender, EventArgs e)
        {
            // The order matters: users are read per server, and the saved password per server and
            // user. Selecting a server in LoadServer already fires cboServer_TextChanged, which
            // reloads the users.
            LoadServer();
            LoadUser();
            LoadSavePwd();
            LoadAutoLogin();

            // Publishes this form globally so other code can reach the login window.
            Global.g_frmLogin = this;

            // With auto-login on, the news browser is never created, because a successful login
            // hides this form.
            if (chkAutoLogin.Checked)
            {
                //自动登录
                LoginToSvr();           
            }
            else
            {
                // The news browser is built only on the manual path, so it is created once per
                // form load.
                AddWebBrowser();
            }
        }

        /// <summary>
        /// 加载服务器
        /// </summary>
        private void LoadServer()
        {
            // Saved servers are added in reverse, so the last one in the list shows first. For
            // example, [A, B, C] becomes the items C, B, A, and C is selected.
            List<string> list = modXmlSetting.GetServer();
            for (int i = list.Count - 1; i >= 0; i--)
            {
                cboServer.Items.Add(list[i]);
            }
            if (cboServer.Items.Count > 0)
            {
                // Setting SelectedIndex changes the text, which raises cboServer_TextChanged and
                // loads that server's users. An empty list leaves the box blank.
                cboServer.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// 加载用户列表
        /// </summary>
        private void LoadUser()
        {
            // Clearing first keeps the previous server's users out of the list when the server
            // changes.
            cboUser.Items.Clear();
            cboUser.Text = "";
            // Uses whatever server text is current, so users are looked up for that server,
            // including a name typed by hand.
            List<string> userlist = modXmlSetting.GetUser(cboServer.Text);
            // Same reverse order as LoadServer, so the last saved user for this server is
            // preselected.
            for (int i = userlist.Count - 1; i >= 0; i--)
            {
                cboUser.Items.Add(userlist[i]);
            }
            if (cboUser.Items.Count > 0)
            {
                cboUser.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// 加载保存密码
        /// </summary>
        private void LoadSavePwd()
        {
            // Setting Checked here can raise chkSavePwd_CheckedChanged, which writes the same
            // value back to the settings.
            chkSavePwd.Checked = modXmlSetting.GetSavePwd();
            if (chkSavePwd.Checked)
            {
                // The stored password is keyed by the server and user pair, so this must run after
                // LoadServer and LoadUser have set both.
                string pwd = modXmlSetting.GetPwd(cboServer.Text, cboUser.Text);
                txtPwd.Text = pwd;
            }
        }

        /// <summary>
        /// 加载自动登录
        /// </summary>
        private void LoadAutoLogin()
        {
            chkAutoLogin.Checked = modXmlSetting.GetAutoLogin();
        }

        /// <summary>
        /// 打开WebBrowser，用于显示新闻
        /// </summary>
        private void AddWebBrowser()
        {
            // The browser is added at run time instead of in InitializeComponent. Dock Fill makes
            // it cover the group box, so the location and size set here are overridden by the
            // docking.
            WebBrowser wb = new WebBrowser();
            wb.Dock = DockStyle.Fill;
            wb.Location = new Point(3, 17);
            wb.MinimumSize = new Size(20, 20);
            wb.Name = "webBrowser1";
            wb.Size = new Size(238, 272);
            grpNews.Controls.Add(wb);

            string url = modXmlSetting.GetNewsUrl();
            url = "http://www.baidu.com/";
            if (!string.IsNullOrEmpty(url))
            {
                // The Uri constructor throws on text it cannot parse as an absolute URI.
                Uri uri = new Uri(url);
                wb.Url = uri;
            }
        }

        /// <summary>
        /// 打开显示主页
        /// </summary>
        private void ShowFrmMain()
        {
            // The login form stays alive while hidden, so the Retry path can show it again with
            // its fields as they were.
            this.Hide();
            Global.g_frmMain = new frmPub_Main();
            DialogResult dialogResult = Global.g_frmMain.ShowAndReturn();
            // Retry is the signal to sign in again. Any other result ends the login window and
            // closes this form.
            if (dialogResult == DialogResult.Retry)
            {
                //重登
                this.Show();
                return;
            }
            CloseForm();
        }

        /// <summary>
        /// 关闭当前窗体
        /// </summary>
        public void CloseForm()
        {
            this.Close();
        }

        /// <summary>
        /// 登录按钮Click事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnLogin_Click(object sender, EventArgs e)
        {
            LoginToSvr();
        }

        /// <summary>
        /// 验证LDAP
        /// </summary>
        /// <param name="login"></param>
        /// <param name="pwd"></param>
        /// <param name="domain"></param>
        /// <returns></returns>
        private bool VerifyLdap(string login, string pwd, string domain)
        {
            // An empty password is rejected before any directory call is made.
            if (string.IsNullOrEmpty(pwd))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString(ConstResCls.RS_null_parameter), "");
                return false;
            }
            DirectoryEntry de = null;
            try
            {
                // Wrapping de in using disposes it when the block ends, and the finally also calls
                // Close on the same object, so cleanup runs on both the normal and the exception
                // path.
                de = new DirectoryEntry();
                using (de)
                {
                    de.Path = "LDAP://" + domain;
                    de.Username = domain + "\\" + login;
                    de.Password = pwd;
                    de.AuthenticationType = AuthenticationTypes.Secure;

                    // DirectoryEntry binds lazily, so enumerating Children forces a bind with
                    // these credentials. A wrong password then surfaces as an exception here, and
                    // reading the first child is enough.
                    foreach (DirectoryEntry deChild in de.Children)
                    {
                        if (deChild.Name != null)
                        {
                            break;
                        }
                    }
                }
                // Reached only when the enumeration threw nothing, which counts as a successful
                // bind.
                return true;
            }
            catch (Exception ex)
            {
                // Any failure, a bad password included, is shown with the full exception text and
                // reported as false.
                ErrorControl.EchoError(this, -370, ex.ToString(), "");
                return false;
            }
            finally
            {
                if (de != null)
                {
                    de.Close();
                }
            }
        }

        /// <summary>
        /// 验证LD
        /// </summary>
        /// <param name="pwd"></param>
        /// <returns></returns>
        private bool VerifyLd(string pwd)
        {
            if (string.IsNullOrEmpty(pwd))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString(ConstResCls.RS_null_parameter), "");
                return false;
            }
            // The LD server's host, port, base DN and bind account come from the Home settings row
            // in the database, so g_connState must already be set by GetConnString.
            ESHomeRepo homeRepo = new ESHomeRepo();
            homeRepo.Connect(Global.g_connState);
            ESHome home = homeRepo.GetOne(true);
            if (home == null)
            {
                ErrorControl.EchoError(this, -1, "读取Home设置失败\r\n" + homeRepo.ErrDescription, "");
                return false;
            }

            // LD accounts cannot sign in while the LD feature is turned off in the Home settings.
            if (!home.LDEnable)
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString(ConstResCls.RS_ldap_disable_error), "");
                return false;
            }

            //得到LDAP设置
            string ldHost = "";
            int ldPort = 389;
            string ldBaseDn = "";
            string ldBindDn = "";
            string ldPasswd = "";
            ldHost = home.LDHost;
            ldPort = home.LDPort;
            ldBaseDn = home.LDBaseDN;
            ldBindDn = home.LDBindDN;
            ldPasswd = home.LDPasswd;

            //开始验证LD密码
            bool isSuccess = false;
            int ldErrCode = 0;
            // Without a stored DN, the user is looked up by the configured login attribute and
            // their login name. With a stored DN, that DN is passed along with
            // ConstDBBase.AttributeKeyDN.
            if (string.IsNullOrEmpty(Global.g_user.LdDn))
            {
                //如果没有保存用户的唯一验证键，使用设置表中的登录属性和用户登录名
                if (string.IsNullOrEmpty(home.LDLoginNameProp))
                {
                    // With no stored DN and no login attribute configured, there is no way to
                    // locate the user, so the attempt stops here.
                    ErrorControl.EchoError(this, -1,
                        ResourceControl.LoadResString(ConstResCls.RS_DBNT_c_t_not_exists), "");
                    return false;
                }
                isSuccess = LDAPAccountVerify(ldHost, ldPort, ldBaseDn, ldBindDn, ldPasswd, home.LDLoginNameProp,
                    Global.g_user.Login, pwd, ref ldErrCode);
            }
            else
            {
                //如果保存了用户的唯一验证键，使用用户的
                isSuccess = LDAPAccountVerify(ldHost, ldPort, ldBaseDn, ldBindDn, ldPasswd, ConstDBBase.AttributeKeyDN,
                    Global.g_user.LdDn, pwd, ref ldErrCode);
            }

            if (!isSuccess)   //如果登录不成功
            {
                // The code LDAPAccountVerify returns is inserted into the resource message so the
                // user sees it.
                ErrorControl.EchoError(this, -1,
                    ResourceControl.GetErrMsg(ResourceControl.LoadResString(ConstResCls.RS_dir_error), new string[] { ldErrCode.ToString() }), "");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Called to verify the account is corrent or not
        /// </summary>
        /// <param name="ldapHost">Ldap Server address.</param>
        /// <param name="ldapPort">Port number</param>
        /// <param name="ldapBaseDn">Search Base</param>
        /// <param name="ldapBindDn">Search 帐号</param>
        /// <param name="ldapPwd">search 密码</param>
        /// <param name="ldapLogNameProp">Login NameProp</param>
        /// <param name="logname">Login name</param>
        /// <param name="pwd">Login password</param>
        /// <param name="ldErrCode">return err code</param>
        /// <returns>true:found</returns>
        private bool LDAPAccountVerify(string ldapHost, int ldapPort, string ldapBaseDn, string ldapBindDn,
            string ldapPwd, string ldapLogNameProp, string logname, string pwd, ref int ldErrCode)
        {
            // Works in two binds: first as the search account to find the user's DN, then as that
            // DN with the user's password. Both must succeed.
            LdapConnection ld = null;
            if (string.IsNullOrEmpty(pwd))
            {
                // An empty password fails at once without contacting the server and reports code
                // 49 to the caller.
                ldErrCode = 49;
                return false;
            }
            try
            {
                // The address is written as "host:port", for example "ldap1:389".
                ld = new LdapConnection(string.Format("{0}:{1}", ldapHost, ldapPort));
                // Forces LDAP protocol version 3 with a simple bind.
                ld.SessionOptions.ProtocolVersion = 3;
                ld.AuthType = AuthType.Basic;
                ld.Credential = new NetworkCredential(ldapBindDn, ldapPwd);
                // Binding with the search account first lets the lookup below see the directory. A
                // failure here lands in the LdapException handler with the server's code.
                ld.Bind();
                //尝试搜索此用户，并得到他的DN
                string strUserLdDN = "";
                // A non-empty attribute means logname is a login value to search for. An empty one
                // means logname is already a DN.
                if (ldapLogNameProp != "")
                {
                    // The login value is escaped before it goes into the filter, and the search
                    // covers the whole subtree under the base DN. For example, attribute uid and
                    // login jdoe give the filter "(uid=jdoe)".
                    SearchRequest srq = new SearchRequest(ldapBaseDn,
                        "(" + ldapLogNameProp + "=" + EscapeLdapFilter(logname) + ")",
                        System.DirectoryServices.Protocols.SearchScope.Subtree,
                        new string[1] { ldapLogNameProp });
                    SearchResponse searchRes = (SearchResponse)ld.SendRequest(srq);
                    // Exactly one match is required. Both zero matches and several matches fail
                    // with code 525, so a login shared by two entries cannot sign in.
                    if (searchRes.Entries.Count != 1)
                    {
                        ldErrCode = 525;
                        return false;
                    }
                    else
                    {
                        SearchResultEntry searchResE = searchRes.Entries[0];
                        strUserLdDN = searchResE.DistinguishedName;
                    }
                }
                else
                {
                    //判断是否能到达此dn
                    SearchRequest srq = new SearchRequest(logname,
                       "(objectclass=*)",
                        System.DirectoryServices.Protocols.SearchScope.Base,
                        new string[1] { ldapLogNameProp });
                    SearchResponse searchRes = (SearchResponse)ld.SendRequest(srq);

                    if (searchRes.Entries.Count != 1)
                    {
                        ldErrCode = 525;
                        return false;
                    }
                    strUserLdDN = logname;
                }

                //测试此用户名和密码
                ld.Credential = new NetworkCredential(strUserLdDN, pwd);
                ld.Bind();
                return true;
            }
            catch (LdapException ex)
            {
                // Only LdapException is caught here, and other exception types propagate to the
                // caller.
                ldErrCode = ex.ErrorCode;
                return false;
            }
        }

        /// <summary>
        /// 转义LDAP过滤条件中的特殊字符
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private static string EscapeLdapFilter(string value)
        {
            // Null passes through unchanged, and an empty string returns an empty string.
            if (value == null)
            {
                return null;
            }
            StringBuilder sb = new StringBuilder();
            foreach (char c in value)
            {
                // Each character that has meaning in a filter becomes a backslash and two hex
                // digits. For example, "x(y)*" becomes "x\28y\29\2a", so a typed asterisk or
                // parenthesis cannot widen or reshape the search.
                switch (c)
                {
                    case '\\':
                        sb.Append("\\5c");
                        break;
                    case '*':
                        sb.Append("\\2a");
                        break;
                    case '(':
                        sb.Append("\\28");
                        break;
                    case ')':
                        sb.Append("\\29");
                        break;
                    case '\0':
                        sb.Append("\\00");
                        break;
                    default:
                        sb.Append(c);
                        break;
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// 从服务端来的通知
        /// </summary>
        /// <param name="mi"></param>
        public void RecServerValid(cMsgInfoNew mi)
        { 
            // Called when a server notification arrives. Success only sets the flag the polling
            // loop in LoginToSvr is watching.
            if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.MsgQSucess)
            {
                logining = enLogining.isOK;
                return;
            }
            if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.FileNTFound)
            {
                // The flag is set before the message is shown, so the polling loop ends at its
                // next check no matter how long the dialog stays open. Other source types leave
                // the flag unchanged.
                logining = enLogining.isError;
                OpenMsg(mi.MsgInfo.SourceType);
            }
        }

        /// <summary>
        /// 打开msg
        /// </summary>
        /// <param name="type"></param>
        private void OpenMsg(CESEnum_ImQSourceType type)
        {
            // When called off the UI thread, it re-runs itself through Invoke and returns, so the
            // dialog is shown on the thread that owns this form.
            if (this.InvokeRequired)
            {
                Invoke(new MessageFromSvrDelege(OpenMsg), new object[] { type });
                return;
            }

            if (type == CESEnum_ImQSourceType.FileNTFound)
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString(ConstResCls.RS_error_gpsvr, "服务端验证失败"), "");
            }
        }

        /// <summary>
        /// 判断服务端，端口，用户名是否为空
        /// </summary>
        /// <returns></returns>
        private bool isNullAll()
        {
            // Checks run in field order and stop at the first failure, so only one message is
            // shown per attempt. A false result here means a field is missing or invalid.
            if (string.IsNullOrEmpty(cboServer.Text))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString(ConstResCls.RS_empty_server, "服务器不能为空"), "");
                return false;
            }

            if (string.IsNullOrEmpty(txtPort.Text))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString(ConstResCls.RS_empty_port, "端口不能为空"), "");
                return false;
            }

            // This check lets GetConnString call Int32.Parse on the port without a format failure.
            if (!Pubfunc.IsInt(txtPort.Text))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString(ConstResCls.RS_port_not_int, "端口必须为整数"), "");
                return false;
            }

            if (string.IsNullOrEmpty(cboUser.Text))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString(ConstResCls.RS_input_uid, "请输入用户名"), "");
                return false;
            }

            return true;
        }

        /// <summary>
        /// 得到用户，放入Global.g_imUser中
        /// </summary>
        /// <returns></returns>
        private bool GetImUser()
        {
            ESImUserRepo imUserRepo = new ESImUserRepo();
            // Needs g_connState from GetConnString. The IM user is looked up by the exact text in
            // the user box, @-suffix included.
            imUserRepo.Connect(Global.g_connState, ConstDBBase.TableRepoName_Home);

            Global.g_imUser = imUserRepo.GetOne(cboUser.Text);
            if (Global.g_imUser == null)
            {
                ErrorControl.EchoError(this, imUserRepo.ErrNumber, "读取IM用户失败\r\n" + imUserRepo.ErrDescription, "");
                return false;
            }

            return true;
        }

        /// <summary>
        /// 得到GLOBAL.G_CONNSTATE
        /// </summary>
        private void GetConnString()
        {
            //得到连接DB-IM初始的标准连接字符串
            string[] arr = cboUser.Text.Split('@');
            // The part after the first '@' in the user name picks the database. For example,
            // "bob@sales" gives "sales", and "bob" gives an empty name.
            string dbName = arr.Length > 1 ? arr[1] : "";
            // Builds the connection state every later repository call uses, from the server text,
            // the parsed port and the database name.
            Global.g_connState = DBHelper.GetConnBeforeLogin(cboServer.Text,Int32.Parse(txtPort.Text),dbName);
        }

        /// <summary>
        /// 登录
        /// </summary>
        private void LoginToSvr()
        {
            // Each step relies on the one before it. Field checks come first, then the connection
            // state, then the IM user, whose ESUserId finds the linked user.
            if (!isNullAll())
            {
                return;
            }

            //得到连接DB-IM初始的标准连接字符串
            GetConnString();

            //得到用户，放入Global.g_imUser中
            if (!GetImUser())
            {
                return;
            }

            //登录
            ESUserRepo uRepo = new ESUserRepo();
            uRepo.Connect(Global.g_connState);
            // The linked user is stored in Global.g_user, and VerifyLd later reads its Login and
            // LdDn from there.
            Global.g_user = uRepo.GetOne(Global.g_imUser.ESUserId);
            if (Global.g_user == null)
            {
                ErrorControl.EchoError(this, uRepo.ErrNumber, "读取用户信息失败\r\n" + uRepo.ErrDescription, "");
                return;
            }

            //本地帐号验证本地密码
            if (Global.g_user.UType == CESEnum_UserType.Official || Global.g_user.UType == CESEnum_UserType.OfficialEn)
            {
                if (!Global.g_user.VerifyPwd(txtPwd.Text))
                {
                    ErrorControl.EchoError(this, -1, ResourceControl.LoadResString(ConstResCls.RS_password, ConstResCls.RS_lose_efficacy), "");
                    return;
                }
            }
            //LDAP帐号验证LDAP密码
            else if (Global.g_user.UType == CESEnum_UserType.Ldap)
            {
                if (!VerifyLdap(Global.g_user.Login, txtPwd.Text, Global.g_user.Domain))
                {
                    return;
                }
            }
            //LD帐号验证LD密码
            else if (Global.g_user.UType == CESEnum_UserType.Ld)
            {
                if (!VerifyLd(txtPwd.Text))
                {
                    return;
                }
            }

            //dispName为空，使用name
            if (string.IsNullOrEmpty(Global.g_user.DispName))
            {
                // Falls back to the user name so later displays always have a display name.
                Global.g_user.DispName = Global.g_user.Name;
            }

            try
            {
                //初始化网络
                Global.g_socket = new cSocket();
                // Connects to the host from the server box. A failure is reported and stops the
                // login before any message is sent.
                Global.g_socket.Init(cboServer.Text);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null,-1, ex.Message, "");
                return;
            }
            //发送验证信息到服务端
            cMsgInfoNew mi = new cMsgInfoNew();

            mi.MsgInfo.ESop = CESEnum_IMesop.SecValidate;   //消息类型
            mi.UserInfo.IsIm = true;
            // The session id joins the user id and the database name and is lowercased. For
            // example, id 42 on database Sales gives "42_sales".
            mi.UserInfo.SessionId = (Global.g_user.Id.ToString() + "_" + Global.g_connState.db).ToLower();          //sessionId，用于区分同连接-数据库的所有用户
            mi.UserInfo.Uid = Global.g_user.Id.ToString() ;            //用户标识
            mi.UserInfo.UserName = Global.g_user.Name;      //用户名
            mi.UserInfo.UserLogin = Global.g_user.Login;    //ESUserName，用户登录名
            mi.UserInfo.Server = Global.g_connState.server;      //数据库服务器
            mi.UserInfo.Db = Global.g_connState.db;              //数据库名
            // The reply comes back through RecServerValid and sets logining.
            Global.g_socket.SendMsg(mi.ToXml());

            //将登录状态改为正在登录
            logining = enLogining.isLogining;

            //数久还没回应，返回
            int i = 0;
            // Checks the flag once, then sleeps one second per pass, for at most 10 passes, so the
            // wait is about 10 seconds. If success arrives after 3 seconds, the loop exits on the
            // next check.
            while (i < 10 && logining == enLogining.isLogining)
            {
                i++;
                Thread.Sleep(1000);
            }
            // A timeout leaves isLogining, which counts as failure, and it returns without a
            // message. isError returns too, after OpenMsg has shown its message.
            if (logining != enLogining.isOK)
            {
                return;
            }

            //到此登录成功
            this.Hide();

            //保存信息到本地
            modXmlSetting.SetServer(cboServer.Text);
            modXmlSetting.SetPort(txtPort.Text);
            modXmlSetting.SetUser(cboServer.Text, cboUser.Text, chkSavePwd.Checked ? txtPwd.Text : "");

            // The news URL for the next start comes from the system settings table.
            ESSysSettingRepo sysSettingRepo = new ESSysSettingRepo();
            sysSettingRepo.Connect(Global.g_connState);
            cESSysSetting sysSetting = sysSettingRepo.GetOne();
            if (sysSetting == null)
            {
                ErrorControl.EchoError(this, sysSettingRepo.ErrNumber, "读取系统设置失败\r\n" + sysSettingRepo.ErrDescription, "");
                return;
            }
            modXmlSetting.SetNewsUrl(sysSetting.LoginNewsUrl);

            // Loads local preferences into globals before the main window opens.
            Global.g_enter = modXmlSetting.GetEnter();
            Global.g_saveMsg2Local = modXmlSetting.GetMsg2Local();
            //记录密码以便修改密码时检验密码
            Global.g_pwd = txtPwd.Text;
            //以上均记录之后显示frmMain
            ShowFrmMain();
        }

        /// <summary>
        /// 点击 设置 lab的事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void lblAbout_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            bool isFrmMain = false;
            // Opens the settings dialog with isFrmMain set to false, since it is launched from the
            // login window.
            CesControl.Setting(ref isFrmMain, false);
        }

        /// <summary>
        /// lblContactUs点击事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void lblContactUs_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            //显示右键菜单
            this.contextMenu1.Show(Control.MousePosition.X, Control.MousePosition.Y);
        }
        
        private void miContactUs_Click(object sender, EventArgs e)
        {
            CesControl.ContactUs();
        }
        
        private void miAbout_Click(object sender, EventArgs e)
        {
            CesControl.About();
        }

        /// <summary>
        /// 是否保存密码的值发生改变时
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void chkSavePwd_CheckedChanged(object sender, EventArgs e)
        {
            // Written immediately, so the choice persists even if the login never succeeds.
            modXmlSetting.SetSavePwd(chkSavePwd.Checked ? ConstResCls.ValTrue : ConstResCls.ValFalse);
        }

        /// <summary>
        /// 是否自动登录的值发生改变时
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void chkAutoLogin_CheckedChanged(object sender, EventArgs e)
        {
            // Takes effect at the next start, when frmPub_Login_Load reads it and logs in without
            // waiting for the button.
            modXmlSetting.SetAutoLogin(chkAutoLogin.Checked ? ConstResCls.ValTrue : ConstResCls.ValFalse);
        }

        /// <summary>
        /// 服务器发生改变事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void cboServer_TextChanged(object sender, EventArgs e)
        {
            // The user list belongs to the server, so it is reloaded on every text change,
            // including each key typed.
            LoadUser();
            if (chkSavePwd.Checked)
            {
                // The password is refetched here because LoadUser may have changed the selected
                // user.
                string pwd = modXmlSetting.GetPwd(cboServer.Text, cboUser.Text);
                txtPwd.Text = pwd;
            }
        }

        /// <summary>
        /// 用户名发生改变事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void cboUser_TextChanged(object sender, EventArgs e)
        {
            // The saved password follows the server and user pair. This also fires when LoadUser
            // clears or selects a user.
            if (chkSavePwd.Checked)
            {
                string pwd = modXmlSetting.GetPwd(cboServer.Text, cboUser.Text);
                txtPwd.Text = pwd;
            }
        }

        /// <summary>
        /// dispose
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            // components holds the context menu, so it is released with the form.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// 初始化控件
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPub_Login));
            this.contextMenu1 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.miContactUs = new System.Windows.Forms.ToolStripMenuItem();
            this.miAbout = new System.Windows.Forms.ToolStripMenuItem();
            this.txtPort = new System.Windows.Forms.TextBox();
            this.txtPwd = new System.Windows.Forms.TextBox();
            this.cboUser = new System.Windows.Forms.ComboBox();
            this.cboServer = new System.Windows.Forms.ComboBox();
            this.pnlLine = new System.Windows.Forms.Panel();
            this.pnlTop = new System.Windows.Forms.Panel();
            this.lblContactUs = new System.Windows.Forms.LinkLabel();
            this.lblSeparator = new System.Windows.Forms.Label();
            this.lblAbout = new System.Windows.Forms.LinkLabel();
            this.grpNews = new System.Windows.Forms.GroupBox();
            this.btnLogin = new System.Windows.Forms.Button();
            this.chkAutoLogin = new System.Windows.Forms.CheckBox();
            this.chkSavePwd = new System.Windows.Forms.CheckBox();
            this.lblPwd = new System.Windows.Forms.Label();
            this.lblPort = new System.Windows.Forms.Label();
            this.lblUser = new System.Windows.Forms.Label();
            this.lblServer = new System.Windows.Forms.Label();
            this.contextMenu1.SuspendLayout();
            this.pnlTop.SuspendLayout();
            this.SuspendLayout();
            // 
            // contextMenu1
            // 
            this.contextMenu1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.miContactUs,
            this.miAbout});
            this.contextMenu1.Name = "contextMenu1";
            this.contextMenu1.Size = new System.Drawing.Size(137, 48);
            // 
            // miContactUs
            // 
            this.miContactUs.Name = "miContactUs";
            this.miContactUs.Size = new System.Drawing.Size(136, 22);
            this.miContactUs.Text = "联系我们";
            this.miContactUs.Click += new System.EventHandler(this.miContactUs_Click);
            // 
            // miAbout
            // 
            this.miAbout.Name = "miAbout";
            this.miAbout.Size = new System.Drawing.Size(136, 22);
            this.miAbout.Text = "关于";
            this.miAbout.Click += new System.EventHandler(this.miAbout_Click);
            // 
            // txtPort
            // 
            this.txtPort.Location = new System.Drawing.Point(43, 134);
            this.txtPort.Name = "txtPort";
            this.txtPort.Size = new System.Drawing.Size(154, 21);
            this.txtPort.TabIndex = 12;
            this.txtPort.Text = "";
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
            // pnlLine
            // 
            this.pnlLine.BackColor = System.Drawing.Color.FromArgb(192, 64, 0);
            this.pnlLine.Location = new System.Drawing.Point(0, 50);
            this.pnlLine.Name = "pnlLine";
            this.pnlLine.Size = new System.Drawing.Size(526, 6);
            this.pnlLine.TabIndex = 8;
            // 
            // pnlTop
            // 
            this.pnlTop.BackColor = System.Drawing.Color.White;
            this.pnlTop.BackgroundImage = (System.Drawing.Image)resources.GetObject("pnlTop.BackgroundImage");
            this.pnlTop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.pnlTop.Controls.Add(this.lblContactUs);
            this.pnlTop.Controls.Add(this.lblSeparator);
            this.pnlTop.Controls.Add(this.lblAbout);
            this.pnlTop.Location = new System.Drawing.Point(0, 0);
            this.pnlTop.Name = "pnlTop";
            this.pnlTop.Size = new System.Drawing.Size(524, 50);
            this.pnlTop.TabIndex = 7;
            // 
            // lblContactUs
            // 
            this.lblContactUs.AutoSize = true;
            this.lblContactUs.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.lblContactUs.Location = new System.Drawing.Point(485, 9);
            this.lblContactUs.Name = "lblContactUs";
            this.lblContactUs.Size = new System.Drawing.Size(29, 12);
            this.lblContactUs.TabIndex = 6;
            this.lblContactUs.TabStop = true;
            this.lblContactUs.Text = "帮助";
            this.lblContactUs.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lblContactUs_LinkClicked);
            // 
            // lblSeparator
            // 
            this.lblSeparator.AutoSize = true;
            this.lblSeparator.Location = new System.Drawing.Point(468, 9);
            this.lblSeparator.Name = "lblSeparator";
            this.lblSeparator.Size = new System.Drawing.Size(11, 12);
            this.lblSeparator.TabIndex = 0;
            this.lblSeparator.Text = "|";
            // 
            // lblAbout
            // 
            this.lblAbout.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline;
            this.lblAbout.Location = new System.Drawing.Point(389, 9);
            this.lblAbout.Name = "lblAbout";
            this.lblAbout.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.lblAbout.Size = new System.Drawing.Size(73, 12);
            this.lblAbout.TabIndex = 5;
            this.lblAbout.TabStop = true;
            this.lblAbout.Text = "设置";
            this.lblAbout.TextAlign = System.Drawing.ContentAlignment.TopRight;
            this.lblAbout.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lblAbout_LinkClicked);
            // 
            // grpNews
            // 
            this.grpNews.Location = new System.Drawing.Point(242, 72);
            this.grpNews.Name = "grpNews";
            this.grpNews.Size = new System.Drawing.Size(244, 292);
            this.grpNews.TabIndex = 4;
            this.grpNews.TabStop = false;
            this.grpNews.Text = "新闻";
            // 
            // btnLogin
            // 
            this.btnLogin.Location = new System.Drawing.Point(98, 338);
            this.btnLogin.Name = "btnLogin";
            this.btnLogin.Size = new System.Drawing.Size(99, 23);
            this.btnLogin.TabIndex = 3;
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
            this.chkSavePwd.Text = "保存密码";
            this.chkSavePwd.UseVisualStyleBackColor = true;
            this.chkSavePwd.CheckedChanged += new System.EventHandler(this.chkSavePwd_CheckedChanged);
            // 
            // lblPwd
            // 
            this.lblPwd.AutoSize = true;
            this.lblPwd.Location = new System.Drawing.Point(41, 215);
            this.lblPwd.Name = "lblPwd";
            this.lblPwd.Size = new System.Drawing.Size(41, 12);
            this.lblPwd.TabIndex = 0;
            this.lblPwd.Text = "密码";
            // 
            // lblPort
            // 
            this.lblPort.AutoSize = true;
            this.lblPort.Location = new System.Drawing.Point(41, 119);
            this.lblPort.Name = "lblPort";
            this.lblPort.Size = new System.Drawing.Size(53, 12);
            this.lblPort.TabIndex = 0;
            this.lblPort.Text = "端口";
            // 
            // lblUser
            // 
            this.lblUser.AutoSize = true;
            this.lblUser.Location = new System.Drawing.Point(41, 166);
            this.lblUser.Name = "lblUser";
            this.lblUser.Size = new System.Drawing.Size(53, 12);
            this.lblUser.TabIndex = 0;
            this.lblUser.Text = "用户名";
            // 
            // lblServer
            // 
            this.lblServer.AutoSize = true;
            this.lblServer.Location = new System.Drawing.Point(41, 72);
            this.lblServer.Name = "lblServer";
            this.lblServer.Size = new System.Drawing.Size(53, 12);
            this.lblServer.TabIndex = 0;
            this.lblServer.Text = "服务器";
            // 
            // frmPub_Login
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(526, 421);
            this.Controls.Add(this.txtPort);
            this.Controls.Add(this.txtPwd);
            this.Controls.Add(this.cboUser);
            this.Controls.Add(this.cboServer);
            this.Controls.Add(this.pnlLine);
            this.Controls.Add(this.pnlTop);
            this.Controls.Add(this.grpNews);
            this.Controls.Add(this.btnLogin);
            this.Controls.Add(this.chkAutoLogin);
            this.Controls.Add(this.chkSavePwd);
            this.Controls.Add(this.lblPwd);
            this.Controls.Add(this.lblPort);
            this.Controls.Add(this.lblUser);
            this.Controls.Add(this.lblServer);
            this.Icon = (System.Drawing.Icon)resources.GetObject("$this.Icon");
            this.Name = "frmPub_Login";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "登录";
            this.Load += new System.EventHandler(this.frmPub_Login_Load);
            this.contextMenu1.ResumeLayout(false);
            this.pnlTop.ResumeLayout(false);
            this.pnlTop.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
