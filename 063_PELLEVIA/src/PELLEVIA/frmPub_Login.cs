/*
 * Logs a user in. The form fills server, port, user and, if enabled, the saved password from local
 * XML settings, then doLogin checks the input and loads the user records from the database. It
 * checks the password locally, against a Windows domain or against an LDAP directory, then opens a
 * socket, sends a login message and polls retLogin until RecServerValid reports the server's
 * verdict. On success it writes server, port, user and optional password back to the settings,
 * stores results in Global (g_user, g_socket, g_pwd and others) and creates the main form.
 * StartByClient drives the same path with a connection supplied by the caller.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using System.IO;
using System.DirectoryServices;
using DirectoryServices = System.DirectoryServices;
using DS = System.DirectoryServices; using DP = System.DirectoryServices.Protocols;
using System.Net;
using CLDBCommon;
using System.Net.NetworkInformation;

namespace PELLEVIA
{
    /// <summary>
    /// frmPub_Login 的摘要说明。
    /// </summary>
    public class frmPub_Login : baseForm
    {
        /// <summary> 
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components;







        /// <summary>
        /// Result of the server-side login check; notValid means no reply has arrived yet, and
        /// doLogin resets to it before each wait.
        /// </summary>
        private enum LoginResult
        {
            notValid=1,
            succ,
            fail
        }
        /// <summary>
        /// Lets showMsgByType re-invoke itself on the form's UI thread when called from another
        /// thread.
        /// </summary>
        private delegate void ShowMsgByTypeHandler(CESEnum_ImQSourceType type);





        private Label label1;
        private Label label3;
        private CheckBox chkAutoLogin;
        private Button btnLogin;
        private GroupBox gb;
        private LinkLabel llbSetting;
        private Label label5;
        private LinkLabel llbHelp;
        private Panel panel1;
        private Panel panel2;
        private ComboBox cboServer;
        private ComboBox cboUser;
        private TextBox txtPwd;
        private ContextMenuStrip contextMenuStrip1;
        private ToolStripMenuItem mPopContactUs;
        private ToolStripMenuItem mPopAbout;
        private CheckBox chkSavePwd;
        private Label label4;
        private Label label6;
        private TextBox txtPort;
        private Panel pnlWeb;
        private PictureBox picWeb;
        private WebBrowser wb;

        /// <summary>
        /// Written by RecServerValid and polled by doLogin's wait loop; this is the only link
        /// between the server reply and the login flow.
        /// </summary>
        private LoginResult retLogin =LoginResult.notValid;

        #region client api
        /// <summary>
        /// Fills the controls from the given connection (user shown as "login@db") and runs the
        /// normal login. It returns true only when doLogin reached showMain and replaced
        /// Global.g_frmMain; any exception, including the one thrown when the server reply fails,
        /// yields false.
        /// </summary>
        public bool StartByClient(CESTypeConnState conn, string server, string pwd)
        {
            try
            {
                cboServer.Text = server;
                txtPort.Text = conn.port.ToString();
                cboUser.Text = conn.loginInfo.userLogin + "@" + conn.db;
                txtPwd.Text = pwd;
                Global.g_frmLogin = this;
                Global.g_connState = conn;
                object prevMain = Global.g_frmMain;
                doLogin();
                return !object.ReferenceEquals(prevMain, Global.g_frmMain);
            }
            catch (Exception ex)
            {
                return false;
            }
            
        }
        /// <summary>
        /// With noSize the main form is left minimized; otherwise it passes through Minimized and
        /// ends in Normal state.
        /// </summary>
        public void ShowMain(bool noSize = false)
        {
            Global.g_frmMain.Show();
            if (noSize)
            {
                Global.g_frmMain.WindowState = FormWindowState.Minimized;
                return;
            }
            Global.g_frmMain.WindowState = FormWindowState.Minimized;
            Global.g_frmMain.WindowState = FormWindowState.Normal;
        }
        public void HideMain()
        {
            Global.g_frmMain.Hide();
        }
        /// <summary>
        /// The flag that CesControl.Setting reports through bModified is discarded; only its return
        /// value is passed on.
        /// </summary>
        public bool ShowSetting()
        {
            bool bModified = false;
            return CesControl.Setting(ref bModified,false);
        }
        #endregion

        /// <summary>
        /// The WebBrowser control needs a single-threaded apartment, so the thread is marked STA
        /// before the controls are created.
        /// </summary>
        public frmPub_Login()
        {
            //
            // Windows 窗体设计器支持所必需的
            //
            Thread.CurrentThread.ApartmentState = ApartmentState.Unknown;
            Thread.CurrentThread.ApartmentState = ApartmentState.STA;
            InitializeComponent();
        }
        /// <summary>
        /// Order matters: users are read per server text, and the saved password per server and
        /// user, so each step needs the previous one. Setting the checkboxes fires their
        /// CheckedChanged handlers, which write the same values back to the settings.
        /// </summary>
        private void frmPub_Login_Load(object sender, EventArgs e)
        {
            initServer();
            initUser();
            initCheckStatus();
            initAutoLogin();
            Global.g_frmLogin = this;
            if (chkAutoLogin.Checked)
            {
                doLogin();
            }
        }
        /// <summary>
        /// Saved servers are added in reverse, so with a stored list [A, B, C] the combo shows C,
        /// B, A and selects C. Selecting fires cboServer_TextChanged, which calls initUser once
        /// before Load calls it again.
        /// </summary>
        private void initServer()
        {
            List<string> lstServer = modXmlSetting.GetServer();
            for (int i = lstServer.Count - 1; i >= 0; --i)
            {
                cboServer.Items.Add(lstServer[i]);
            }
            if (cboServer.Items.Count > 0)
            {
                cboServer.SelectedIndex = 0;
            }
        }
        /// <summary>
        /// Clears the combo and its text first so that users of a previously selected server never
        /// remain. While chkSavePwd is still unchecked during Load, the cboUser_TextChanged this
        /// triggers does not fill the password.
        /// </summary>
        private void initUser()
        {
            cboUser.Items.Clear();
            cboUser.Text = "";
            List<string> lstUser = modXmlSetting.GetUser(cboServer.Text);
            for (int i = lstUser.Count - 1; i >= 0; --i)
            {
                cboUser.Items.Add(lstUser[i]);
            }
            if (cboUser.Items.Count > 0)
            {
                cboUser.SelectedIndex = 0;
            }
        }
        /// <summary>
        /// Runs after initUser because the password is looked up for the server and user that are
        /// now selected.
        /// </summary>
        private void initCheckStatus()
        {
            chkSavePwd.Checked = modXmlSetting.GetSavePwd();
            if (chkSavePwd.Checked)
            {
                string pwd = modXmlSetting.GetPwd(cboServer.Text, cboUser.Text);
                txtPwd.Text = pwd;
            }
        }
        private void initAutoLogin()
        {
            chkAutoLogin.Checked = modXmlSetting.GetAutoLogin();
        }
        /// <summary>
        /// A configured news URL wins: the browser navigates to it and the picture panel that
        /// overlays it is hidden. Otherwise a login image file, if it exists, is shown in the
        /// panel. Any exception is swallowed, so the designer defaults stay.
        /// </summary>
        private void initUrl()
        {
            try
            {
                string url = modXmlSetting.GetNewsUrl();
                if (!string.IsNullOrEmpty(url))
                {
                    wb.Navigate(url);
                    pnlWeb.Visible = false;
                }
                else
                {
                    string image = modXmlSetting.GetLoginImage();
                    if (System.IO.File.Exists(image))
                    {
                        Stream stream = File.Open(image, FileMode.Open);
                        System.Drawing.Image originalImg = System.Drawing.Image.FromStream(stream);
                        stream.Close();
                        stream.Dispose();
                        picWeb.Image = originalImg;
                        // Centres the picture in the panel; with the designer sizes, a 238x272
                        // panel and a 61x75 picture give ((238-61)/2, (272-75)/2) = (88, 98).
                        picWeb.Location = new System.Drawing.Point((pnlWeb.Size.Width - picWeb.Size.Width) / 2, (pnlWeb.Size.Height - picWeb.Size.Height) / 2);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Hides the login form rather than closing it, so it stays available through
        /// Global.g_frmLogin.
        /// </summary>
        private void showMain()
        {
            this.Hide();
            Global.g_frmMain = new frmPub_Main();
        }

        /// <summary>
        /// The main form may refuse to close; when its CloseForm returns false the login form stays
        /// open as well.
        /// </summary>
        public void CloseForm()
        {
            if (Global.g_frmMain != null)
            {
                bool result = Global.g_frmMain.CloseForm();
                if (!result)
                    return;
            }
            this.Close();
        }

        private void btnLogin_Click(object sender, EventArgs e)
        {
            doLogin();
        }



        #region 登录功能
        /// <summary>
        /// Each check below returns early and leaves the form visible, except the socket failure
        /// and a missing or negative server reply, which throw.
        /// </summary>
        private void doLogin()
        {
            if (!checkLoginInput())
                return;
            if (!getLoginUser())
                return;
            // Global.g_imUser was set by getLoginUser and supplies the id of the user record
            // loaded here.
            ESUserRepo User = new ESUserRepo();
            User.Connect(Global.g_connState, "", "");
            Global.g_user = User.GetOne(Global.g_imUser.ESUserId, null);
            if (Global.g_user == null)
            {
                ErrorControl.EchoError(this, User.ErrNumber, "Error in Login:" + User.ErrDescription, "");
                return;
            }
            // An empty display name falls back to the user's name.
            if (string.IsNullOrEmpty(Global.g_user.DispName))
            {
                Global.g_user.DispName = Global.g_user.Name;
            }
            // The password check depends on the user type. General and autoReg users are checked
            // by the user record itself, domain users by the Windows domain and LDAP users by the
            // directory. A type matching none of these branches goes on without a password check.
            if (Global.g_user.UType == CESEnum_UserType.General || Global.g_user.UType == CESEnum_UserType.autoReg)
            {
                if (!Global.g_user.VerifyPwd(txtPwd.Text))
                {
                    ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("386"), "");
                    return;
                }
            }
            else if (Global.g_user.UType == CESEnum_UserType.DomainUser)
            {
                if (!ValiLDAPUser(Global.g_user.Login, txtPwd.Text, Global.g_user.Domain))
                    return;
            }
            else if (Global.g_user.UType == CESEnum_UserType.ldapUser)
            {
                // LLogon turns unexpected directory errors into exceptions; they are shown here as
                // the error text instead of leaving doLogin.
                try
                {
                    if (!ValiLDAPUser(txtPwd.Text))
                        return;
                }
                catch (Exception ex)
                {
                    ErrorControl.EchoError(this, -1, ex.Message, "");
                    return;
                }
            }
            try
            {
                Global.g_socket = new cSocket();
                Global.g_socket.Init(cboServer.Text);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Builds the message that announces this client to the server, then sends it as XML.
            cMsgInfoNew mi = new cMsgInfoNew();
            mi.MsgInfo.ESop = CESEnum_IMesop.imesopIm;
            mi.UserInfo.IsIm = true;
            // The session id joins user id and database and lower-cases the result, e.g. id 42 and
            // db "Sales" give "42:sales".
            mi.UserInfo.SessionId = (Global.g_user.Id.ToString() + ":" + Global.g_connState.db).ToLower();
            mi.UserInfo.Uid = Global.g_user.Id.ToString();
            mi.UserInfo.UserName = Global.g_user.Name;
            mi.UserInfo.UserLogin = Global.g_user.Login;

            mi.UserInfo.Server = Global.g_connState.server;
            mi.UserInfo.Db = Global.g_connState.db;
            Global.g_socket.SendMsg(mi.ToXml());
            // Reset before waiting so that a reply left over from an earlier attempt cannot count.
            retLogin = LoginResult.notValid;
            int iCount = 0;
            // Sleeps in one-second steps for at most 10 rounds, about 10 seconds, and relies on
            // RecServerValid changing retLogin meanwhile. Only a succ reply passes; timeout and
            // fail both throw.
            while (iCount < 10 && retLogin == LoginResult.notValid)
            {
                iCount++;
                Thread.Sleep(1000);
            }
            if (retLogin != LoginResult.succ)
                throw new Exception("login IM fail.");

            //记住密码
            this.Hide();
            modXmlSetting.SetServer(cboServer.Text);
            modXmlSetting.SetPort(txtPort.Text);
            // The password is stored only when "save password" is checked; otherwise an empty
            // string is stored for this server and user.
            modXmlSetting.SetUser(cboServer.Text, cboUser.Text, chkSavePwd.Checked ? txtPwd.Text : "");
            ESSysSettingRepo sr = new ESSysSettingRepo();
            sr.Connect(Global.g_connState, "", "");
            // System settings are needed next; if they cannot be read, the form is shown again and
            // login stops before the main form exists.
            cESSysSetting sys = sr.GetOne();
            if (sys == null)
            {
                this.Show();
                ErrorControl.EchoError(this, User.ErrNumber, "Error in Login 2:" + User.ErrDescription, "");
                return;
            }
            // News URL and login image are stored in the local settings, where initUrl reads them.
            modXmlSetting.SetNewsUrl(sys.LoginNewsUrl);
            modXmlSetting.SetLoginImage(sys.LoginImage);

            // These globals must be set before showMain, which constructs the main form.
            Global.g_enter = modXmlSetting.GetEnter();
            Global.g_saveMsg2Local = modXmlSetting.GetMsg2Local();
            Global.g_pwd = txtPwd.Text;
            showMain();
        }

        /// <summary>
        /// for win
        /// </summary>
        /// <param name="userName"></param>
        /// <param name="password"></param>
        /// <param name="domain"></param>
        /// <returns></returns>
        private bool ValiLDAPUser(string userName, string password, string domain)
        {
            // Checks a domain account through the WinNT provider with the user's credentials.
            // Reading the first child forces the bind, so wrong credentials raise an exception,
            // which is reported with code -370 and gives false.
            DirectoryEntry entry = null;
            try
            {
                entry = new DirectoryEntry();
                using (DS.DirectoryEntry adEntry = entry)
                {
                    entry.Path = "WinNT://" + domain;
                    entry.Username = domain + "\\" + userName;
                    entry.Password = password;
                    entry.AuthenticationType = DS.AuthenticationTypes.Secure;
                    DS.DirectoryEntries children = entry.Children;
                    foreach (DS.DirectoryEntry d in children)
                    {
                        if (d.Name != null)
                            break;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(this, -370, ex.ToString(), "");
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

        /// <summary>
        /// for win,linux
        /// </summary>
        /// <param name="strPassword"></param>
        private bool ValiLDAPUser(string strPassword)
        {
            // An empty password is refused before any bind, because an LDAP simple bind with an
            // empty password can be accepted as unauthenticated.
            if (string.IsNullOrEmpty(strPassword))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("407"), ""); //如果登陆人密码为空，则不允许登陆
                return false;
            }

            ESHomeRepo HomeDef = new ESHomeRepo();
            HomeDef.Connect(Global.g_connState, "", "");
            // The home record holds the directory settings (host, port, base DN, bind account and
            // password, login attribute) and an LDEnable switch that must be on.
            ESHome HomePare = HomeDef.GetOne(true, false);
            if (HomePare == null)
            {
                ErrorControl.EchoError(this, -1, "Error in ValiLDAPUser:" + HomeDef.ErrDescription, "");
                return false;
            }
            if (!HomePare.LDEnable)
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("408"), ""); //未启用LADP，不被允许登陆
                return false;
            }

            //读取系统设置等参数
            string strHost = "";
            int iPort = 389;
            string strDN = "";
            string strAdmin = "";
            string strPass = "";
            strHost = HomePare.LDHost;
            iPort = HomePare.LDPort;
            strDN = HomePare.LDBaseDN;
            strAdmin = HomePare.LDBindDN;
            strPass = HomePare.LDPasswd;




            bool b = false;
            int intCode = 0;


            // Without a stored DN the user is searched by the configured login attribute, which
            // must then be set. With a stored DN the special property name "dn" makes ELogon and
            // LLogon address the entry directly.
            if (string.IsNullOrEmpty(Global.g_user.LdDn))
            {
                if (string.IsNullOrEmpty(HomePare.LDLoginNameProp))
                {
                    ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("410"), "");
                    return false;
                }
                // The protocol-based check is tried first, then the ADSI-based LLogon as fallback;
                // intCode holds the code of the last failed attempt.
                b = ELogon(strHost, iPort, strDN, strAdmin, strPass, HomePare.LDLoginNameProp, Global.g_user.Login, strPassword, ref intCode);
                if (!b)
                {
                    b = LLogon(strHost, iPort, strDN, strAdmin, strPass, HomePare.LDLoginNameProp, Global.g_user.Login, strPassword, ref intCode);
                }
            }
            else
            {
                b = ELogon(strHost, iPort, strDN, strAdmin, strPass, "dn", Global.g_user.LdDn, strPassword, ref intCode);
                if (!b)
                {
                    b = LLogon(strHost, iPort, strDN, strAdmin, strPass, "dn", Global.g_user.LdDn, strPassword, ref intCode);
                }
            }

            // The code of the last failure is inserted into message 409, e.g. 525 when the user
            // was not found exactly once.
            if (!b)
            {
                ErrorControl.EchoError(this, -1, ResourceControl.GetErrMsg(ResourceControl.LoadResString("409"), new string[] { intCode.ToString() }), "");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Escapes the filter metacharacters backslash, '*', '(', ')' and NUL as backslash plus two
        /// hex digits, so a login name cannot change the filter. Example: "a*(b)" becomes
        /// "a\2a\28b\29". Null or empty input is returned unchanged.
        /// </summary>
        private static string escapeLdapFilter(string value)
        {
            if (string.IsNullOrEmpty(value))
                return value;
            StringBuilder sb = new StringBuilder();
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
        /// for win
        /// </summary>
        /// <param name="strHost"></param>
        /// <param name="iPort"></param>
        /// <param name="strDN"></param>
        /// <param name="strAdmin"></param>
        /// <param name="strPass"></param>
        /// <param name="loginNameProp"></param>
        /// <param name="loginName"></param>
        /// <param name="password"></param>
        /// <param name="intCode"></param>
        /// <returns></returns>
        private bool ELogon(string strHost, int iPort, string strDN, string strAdmin, string strPass, string loginNameProp, string loginName, string password, ref int intCode)
        {
            // Binds as the configured admin account to find the user's DN, then binds again on the
            // same connection as that DN with the user's password. Only LdapException is caught;
            // its ErrorCode becomes intCode and the result is false.
            try
            {
                // Protocol version 3 is set before the first bind.
                DP.LdapConnection l = new DP.LdapConnection(string.Format("{0}:{1}",strHost,iPort));
                l.SessionOptions.ProtocolVersion = 3; //非常关键
                //简单身份认证
                l.AuthType = DP.AuthType.Basic;
                l.Credential = new NetworkCredential(strAdmin,strPass); //输入通讯凭据到目录中

                //服务器绑定
                l.Bind();//执行绑定

                //执行查询请求
                string dn = "";
                if (loginNameProp != "dn")
                {
                    // Matches entries of class person or user whose login attribute equals the
                    // escaped name, searching the whole subtree below the base DN.
                    string strFilter = "(&(|(objectClass=person)(objectClass=user))(" + loginNameProp + "=" + escapeLdapFilter(loginName) + "))";
                    DP.SearchRequest sr = new DP.SearchRequest(strDN, strFilter, DP.SearchScope.Subtree, loginNameProp);
                    DP.SearchResponse srp = (DP.SearchResponse)l.SendRequest(sr);
                    // Zero or several matches count as "user not found" with code 525, so an
                    // ambiguous name never picks one of the matching accounts.
                    if (srp.Entries.Count != 1)
                    {
                        intCode = 525;
                        return false;
                    }
                    DP.SearchResultEntry entry = srp.Entries[0];
                    dn = entry.DistinguishedName;
                }
                else
                {
                    // In "dn" mode a base-scope search on the stored DN only confirms that it
                    // names a person entry.
                    DP.SearchRequest sr = new DP.SearchRequest(loginName, "(objectClass=person)", DP.SearchScope.Base, loginNameProp);
                    DP.SearchResponse srp = (DP.SearchResponse)l.SendRequest(sr);
                    if (srp.Entries.Count != 1)
                    {
                        intCode = 525;
                        return false;
                    }
                    // The rebind below throws LdapException on a wrong password, so reaching the
                    // return means the credentials were accepted.
                    dn = loginName;
                }
                //重登陆
                l.Credential = new NetworkCredential(dn, password);
                //服务器绑定
                l.Bind();//执行绑定
                return true;
            }
            catch (DP.LdapException e)
            {
                intCode = e.ErrorCode;
                return false;
            }
        }

        /// <summary>
        /// for linux
        /// </summary>
        /// <param name="strHost"></param>
        /// <param name="iPort"></param>
        /// <param name="strDN"></param>
        /// <param name="strAdmin"></param>
        /// <param name="strPass"></param>
        /// <param name="loginNameProp"></param>
        /// <param name="loginName"></param>
        /// <param name="password"></param>
        /// <param name="intCode"></param>
        /// <returns></returns>
        private bool LLogon(string strHost, int iPort, string strDN, string strAdmin, string strPass, string loginNameProp, string loginName, string password, ref int intCode)
        {
            // Same two-phase check through ADSI: search as the admin account, then rebind as the
            // found DN with the user's password. LdapException sets intCode; any other error is
            // rethrown as an Exception with a readable message, which doLogin shows.
            DirectoryEntry oADSearchRoot = new DirectoryEntry();
            DirectorySearcher oDirSearcher = new DirectorySearcher();
            try
            {
                
                oADSearchRoot.Username = strAdmin;
                oADSearchRoot.Password = strPass;
                //no auth to invoke ADSI(NetBios,secure,fatSigning,fastBind,reading,readonlyServer,sealing,serverBind,signing)
                oADSearchRoot.AuthenticationType = DS.AuthenticationTypes.None;
                // The searcher keeps this entry, so later changes to its path and credentials
                // apply to the next search.
                oDirSearcher.SearchRoot = oADSearchRoot;

                string dn = "";
                if (loginNameProp != "dn")
                {
                    // Searches below the base DN with the same filter as ELogon.
                    oADSearchRoot.Path = string.Format("LDAP://{0}:{1}/{2}", strHost, iPort, strDN);
                    oDirSearcher.Filter = "(&(|(objectClass=person)(objectClass=user))(" + loginNameProp + "=" + escapeLdapFilter(loginName) + "))";
                }
                else
                {
                    dn = loginName;
                    // In "dn" mode the search root is the stored DN itself and dn starts as that
                    // value.
                    oADSearchRoot.Path = string.Format("LDAP://{0}:{1}/{2}", strHost, iPort, loginName);
                    oDirSearcher.Filter = "(objectClass=person)";
                }
                DirectorySearcher _solutionSearcher = oDirSearcher;
                SearchResultCollection _rsSolutions = _solutionSearcher.FindAll();
                // As in ELogon, anything but exactly one match gives code 525.
                if (_rsSolutions.Count != 1)
                {
                    intCode = 525;
                    return false;
                }

                string adsPath = "";
                ResultPropertyCollection fields = _rsSolutions[0].Properties;
                // Property names are compared case-insensitively; distinguishedName ends the loop,
                // while adsPath is kept as a fallback.
                foreach (string ldapField in fields.PropertyNames)
                {
                    if (ldapField.ToLower() == "distinguishedname")
                    {
                        dn = fields[ldapField][0].ToString();
                        break;
                    }
                    if (ldapField.ToLower() == "adspath")
                    {
                        adsPath = fields[ldapField][0].ToString();
                    }
                }
                if (dn == "" && adsPath != "")
                {
                    dn = adsPath.Replace(string.Format("LDAP://{0}:{1}/", strHost, iPort), "");
                }

                // Rebinding as the user is done by searching again; FindOne throws when the bind
                // fails, and its result is not needed.
                oADSearchRoot.Path = string.Format("LDAP://{0}:{1}/{2}", strHost, iPort, strDN);
                oADSearchRoot.Username = dn;
                oADSearchRoot.Password = password;
                oADSearchRoot.AuthenticationType = DS.AuthenticationTypes.None;
                oDirSearcher.SearchRoot = oADSearchRoot;
                SearchResult rs = oDirSearcher.FindOne();
                return true;
            }
            catch (DP.LdapException e)
            {
                intCode = e.ErrorCode;
                return false;
            }
            catch (Exception e)
            {
                // The message depends on whether the error text contains a fixed phrase; either
                // way a plain Exception leaves this method.
                string message = "";
                if (e.Message.Contains("对象不存在"))
                {
                    message = "用户DN不存在";
                }
                else
                {
                    message = "访问LDAP服务器出错：" + e.Message;
                }
                throw new Exception(message);
            }
        }
        /// <summary>
        /// Maps the server's reply onto retLogin; any other source type leaves it unchanged, so
        /// doLogin keeps waiting.
        /// </summary>
        public void RecServerValid(cMsgInfoNew mi)
        {
            if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.imQstIsImValid)
                retLogin = LoginResult.succ;
            else if (mi.MsgInfo.SourceType == CESEnum_ImQSourceType.imQstNotValid)
                retLogin = LoginResult.fail;
        }
        #endregion


        #region validate
        /// <summary>
        /// When called off the UI thread it re-invokes itself through Invoke and returns; only
        /// imQstNotValid shows message 388.
        /// </summary>
        private void showMsgByType(CESEnum_ImQSourceType type)
        {
            if (this.InvokeRequired)
            {
                ShowMsgByTypeHandler handler = new ShowMsgByTypeHandler(showMsgByType);
                Invoke(handler, new object[] { type });
                return;
            }
            if (type == CESEnum_ImQSourceType.imQstNotValid)
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("388", "该用户已登录"), "");
            }
        }
        /// <summary>
        /// Checks in order server, port present, port numeric and user, and reports only the first
        /// failure. The password is not checked here.
        /// </summary>
        private bool checkLoginInput()
        {
            if (string.IsNullOrEmpty(cboServer.Text))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("302", "请输入服务器ip地址"), "");
                return false;
            }
            if (string.IsNullOrEmpty(txtPort.Text))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("389", "请输入端口号"), "");
                return false;
            }
            if (!Pubfunc.IsInt(txtPort.Text))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("390", "端口号的输入应为整数"), "");
                return false;
            }
            if (string.IsNullOrEmpty(cboUser.Text))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.LoadResString("303", "请输入用户名"), "");
                return false;
            }
            return true;
        }
        /// <summary>
        /// Looks up the IM user by the full text of the user box and stores it in Global.g_imUser;
        /// a null result is reported with the repository's error.
        /// </summary>
        private bool getLoginUser()
        {
            ESImUserRepo imUserRepo = new ESImUserRepo();
            imUserRepo.Connect(Global.g_connState, "ESSystem", "");
            Global.g_imUser = imUserRepo.GetOne(cboUser.Text);
            if (Global.g_imUser == null)
            {
                ErrorControl.EchoError(this, imUserRepo.ErrNumber, "Error in GetImUser:" + imUserRepo.ErrDescription, "");
                return false;
            }
            return true;
        }
        /// <summary>
        /// Takes the database name after the first '@' of the user text, e.g. "u@sales" gives
        /// "sales". Text without '@' throws on the index and is reported as a GetConn error.
        /// </summary>
        private bool getConn()
        {
            string db;
            try
            {
                db = this.cboUser.Text.Split('@')[1];
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(this, -1, "Error in GetConn:" + ex.Message, "");
                return false;
            }
            try
            {
                // Builds the pre-login connection from server, numeric port and database and
                // replaces Global.g_connState.
                Global.g_connState = DBHelper.GetConnBeforeLogin(cboServer.Text, int.Parse(txtPort.Text), db, "", null);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(this, -1, "Error in GetConn:" + ex.Message, "");
                return false;
            }
            return true;
        }
        #endregion





        #region 各种接口
        /// <summary>
        /// The changed flag reported by the settings dialog is ignored here.
        /// </summary>
        private void llbSetting_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            bool bChanged = false;
            CesControl.Setting(ref bChanged, false);
        }

        private void llbHelp_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // Opens the help menu at the current screen position of the mouse.
            contextMenuStrip1.Show(Control.MousePosition.X, Control.MousePosition.Y);
        }
        private void mPopContactUs_Click(object sender, EventArgs e)
        {
            CesControl.ContactUs();
        }
        private void mPopAbout_Click(object sender, EventArgs e)
        {
            CesControl.About();
        }

        /// <summary>
        /// The choice is saved at once as "1" or "0", also when initCheckStatus sets it during
        /// Load.
        /// </summary>
        private void chkSavePwd_CheckedChanged(object sender, EventArgs e)
        {
            modXmlSetting.SetSavePwd(chkSavePwd.Checked ? "1" : "0");
        }

        /// <summary>
        /// Saved at once like chkSavePwd; Load reads it to decide whether to log in automatically.
        /// </summary>
        private void chkAutoLogin_CheckedChanged(object sender, EventArgs e)
        {
            modXmlSetting.SetAutoLogin(chkAutoLogin.Checked ? "1" : "0");
        }
        #endregion

        /// <summary>
        /// A new server brings its own user list, which resets the user box; the saved password is
        /// then loaded for the new pair.
        /// </summary>
        private void cboServer_TextChanged(object sender, EventArgs e)
        {
            initUser();
            if (chkSavePwd.Checked)
            {
                string pwd = modXmlSetting.GetPwd(cboServer.Text, cboUser.Text);
                txtPwd.Text = pwd;
            }
        }

        /// <summary>
        /// Refills the password whenever the user text changes, so it always matches the current
        /// server and user; while saving is off the box is left unchanged.
        /// </summary>
        private void cboUser_TextChanged(object sender, EventArgs e)
        {
            if (chkSavePwd.Checked)
            {
                string pwd = modXmlSetting.GetPwd(cboServer.Text, cboUser.Text);
                txtPwd.Text = pwd;
            }
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        /// 
        protected override void Dispose(bool disposing)
        {
            // The components container owns designer components such as the context menu and is
            // disposed before the base form.
            if (disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        /// <summary>
        /// Creates and places the controls and wires their events. The port box starts at "7777",
        /// and the Tag values are numeric strings of the same kind this form passes to
        /// ResourceControl.LoadResString.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPub_Login));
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
            this.label6 = new System.Windows.Forms.Label();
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
            this.mPopContactUs.Text = "联系我们"; // 371
            this.mPopContactUs.Click += new System.EventHandler(this.mPopContactUs_Click);
            // 
            // mPopAbout
            // 
            this.mPopAbout.Name = "mPopAbout";
            this.mPopAbout.Size = new System.Drawing.Size(136, 22);
            this.mPopAbout.Tag = "372"; // 372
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
            this.panel2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(64)))), ((int)(((byte)(0)))));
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
            this.llbHelp.Text = "帮助"; // 305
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
            this.llbSetting.Text = "设置"; // 304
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
            this.gb.Text = "最新消息"; // 313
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
            this.btnLogin.Text = "登录"; // 311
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
            this.chkAutoLogin.Text = "自动登录"; // 310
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
            this.chkSavePwd.Text = "记住密码"; // 309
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
            this.label4.Text = "密码："; // 308
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(41, 119);
            this.label6.Name = "label2";
            this.label6.Size = new System.Drawing.Size(53, 12);
            this.label6.TabIndex = 0;
            this.label6.Tag = "362";
            this.label6.Text = "端口号："; // 362
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(41, 166);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(53, 12);
            this.label3.TabIndex = 0;
            this.label3.Tag = "307";
            this.label3.Text = "用户名："; // 307
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(41, 72);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(53, 12);
            this.label1.TabIndex = 0;
            this.label1.Tag = "306";
            this.label1.Text = "服务器："; // 306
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
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.gb);
            this.Controls.Add(this.btnLogin);
            this.Controls.Add(this.chkAutoLogin);
            this.Controls.Add(this.chkSavePwd);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.label6);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.label1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "frmPub_Login";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Tag = "314";
            this.Text = "勤哲eTALK"; // 314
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

        #endregion
    }
}
