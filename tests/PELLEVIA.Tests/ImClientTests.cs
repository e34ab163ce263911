using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using CLDBCommon;
using Ocx11;
using PELLEVIA;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// The IM client as a user runs it: the login form logs the user in to the IM server (here a socket the test
    /// opens, which answers the login as the agent does), the main window lists the user's contacts, and a chat
    /// window sends a message to a contact and shows the contact's answer.
    /// </summary>
    [Collection("ES database")]
    public class ImClientTests
    {
        private readonly EsDatabase db;
        private readonly BlockingCollection<cMsgInfoNew> received = new BlockingCollection<cMsgInfoNew>();
        private Socket client;
        private cMsgInfoNew loginRequest;

        public ImClientTests(EsDatabase db)
        {
            this.db = db;
        }

        private static object Field(object o, string name)
        {
            return o.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(o);
        }

        private static object Call(object o, string name, params object[] args)
        {
            return o.GetType().GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(o, args);
        }

        /// <summary>The IM server: each message the client sends is kept; a login is answered as accepted.</summary>
        private void Serve(TcpListener listener)
        {
            client = listener.AcceptSocket();
            string pending = "";
            byte[] buf = new byte[65536];
            int n;
            while ((n = client.Receive(buf)) > 0)
            {
                pending += Encoding.UTF8.GetString(buf, 0, n);
                int end;
                while ((end = pending.IndexOf("</Message>")) >= 0)
                {
                    cMsgInfoNew mi = new cMsgInfoNew();
                    mi.FromXml(pending.Substring(pending.IndexOf("<Message>"), end + 10 - pending.IndexOf("<Message>")));
                    pending = pending.Substring(end + 10);
                    if (mi.MsgInfo.ESop == CESEnum_IMesop.esopLogin)
                    {
                        loginRequest = mi;
                        cMsgInfoNew answer = new cMsgInfoNew();
                        answer.MsgInfo.SourceType = CESEnum_ImQSourceType.imLoginSucc;
                        client.Send(Encoding.UTF8.GetBytes(answer.ToXml()));
                    }
                    received.Add(mi);
                }
            }
        }

        [Fact]
        public void LogsInListsContactsAndChats()
        {
            ESUser me = db.NewUser("Pw-12345");
            ESUser friend = db.NewUser("Pw-12345");
            // Saving a user gives it its IM account.
            string imId = db.Dba("ESSystem").ExecQuery("select ImId from ES_ImUser where ESUserId = " + me.Id).get_fieldsText("ImId");
            EsDatabase.Exec(db.Dba(), string.Format("insert into ES_ImUserContact (UserId, contactId, alias, grpName) values ({0}, {1}, '', '')",
                me.Id, friend.Id));

            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            new Thread(() => Serve(listener)) { IsBackground = true }.Start();
            SettingsStore.SetTcpIpPort(((IPEndPoint)listener.LocalEndpoint).Port.ToString());
            SettingsStore.SetShowOffline("1");

            LoginForm login = new LoginForm();
            login.Show();
            ((Control)Field(login, "cboServer")).Text = "127.0.0.1";
            ((Control)Field(login, "txtPort")).Text = "7777";
            ((Control)Field(login, "cboUser")).Text = imId;
            ((Control)Field(login, "txtPwd")).Text = "Pw-12345";

            // The main window is modal: what it shows is checked while it is open, then the user logs out
            // through its re-login item.
            string tree = null, shown = null;
            cMsgInfoNew sent = null;
            MessageForm chat = null;
            DateTime deadline = DateTime.Now.AddSeconds(60);
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                MainForm main = AppState.CurrentClient;
                if (main == null || !main.Visible) return;
                if (chat == null)
                {
                    StringBuilder names = new StringBuilder();
                    foreach (TreeNode top in ((MyTree)Field(main, "contactTree")).Nodes)
                        foreach (TreeNode node in top.Nodes) names.Append(node.Name).Append(';');
                    tree = names.ToString();
                    chat = (MessageForm)Call(main, "GetChat", friend.Id, friend.Name);
                    ((RichTextBox)Field(chat, "rtxSend")).Text = "Lunch at noon?";
                    Call(chat, "btnSend_Click", chat, EventArgs.Empty);
                }
                else if (sent == null)
                {
                    cMsgInfoNew mi;
                    if (received.TryTake(out mi) && mi.MsgInfo.ESop == CESEnum_IMesop.esopImMsg)
                    {
                        sent = mi;
                        cMsgInfoNew answer = new cMsgInfoNew();
                        answer.MsgInfo.ESop = CESEnum_IMesop.esopImMsg;
                        answer.MsgInfo.SourceType = CESEnum_ImQSourceType.imMsg;
                        answer.MsgInfo.FromDisp = friend.Name;
                        answer.MsgInfo.Body = new RichTextBox { Text = "Yes, see you there" }.Rtf;
                        answer.UserInfo.Uid = friend.Id.ToString();
                        answer.UserInfo.UserName = friend.Name;
                        client.Send(Encoding.UTF8.GetBytes(answer.ToXml()));
                    }
                }
                else if (((RichTextBox)Field(chat, "rtxRec")).Text.Contains("see you there"))
                {
                    if (shown == null)
                    {
                        // The next answer reaches the client in two reads that split a character of its sender's name.
                        cMsgInfoNew next = new cMsgInfoNew();
                        next.MsgInfo.ESop = CESEnum_IMesop.esopImMsg;
                        next.MsgInfo.SourceType = CESEnum_ImQSourceType.imMsg;
                        next.MsgInfo.FromDisp = "王小明";
                        next.MsgInfo.Body = new RichTextBox { Text = "OK" }.Rtf;
                        next.UserInfo.Uid = friend.Id.ToString();
                        next.UserInfo.UserName = friend.Name;
                        string xml = next.ToXml();
                        byte[] bytes = Encoding.UTF8.GetBytes(xml);
                        int cut = Encoding.UTF8.GetByteCount(xml.Substring(0, xml.IndexOf("王"))) + 1;
                        new Thread(() =>
                        {
                            client.Send(bytes, cut, SocketFlags.None);
                            Thread.Sleep(500);
                            client.Send(bytes, cut, bytes.Length - cut, SocketFlags.None);
                        }) { IsBackground = true }.Start();
                    }
                    shown = ((RichTextBox)Field(chat, "rtxRec")).Text;
                }
                if ((shown != null && shown.Contains("王小明")) || DateTime.Now > deadline)
                {
                    timer.Stop();
                    Call(main, "reLoginItem_Click", main, EventArgs.Empty);
                }
            };
            timer.Start();
            Call(login, "btnLogin_Click", login, EventArgs.Empty);

            Assert.NotNull(loginRequest);
            Assert.Equal(me.Id.ToString(), loginRequest.UserInfo.Uid);
            Assert.True(loginRequest.UserInfo.IsIm);
            Assert.Equal(me.Id, AppState.CurrentUser.Id);
            Assert.Contains("N1-U-" + friend.Id + ";", tree);
            Assert.NotNull(sent);
            Assert.Equal(me.Id.ToString(), sent.UserInfo.Uid);
            Assert.StartsWith(friend.Id + ":", sent.UserInfo.ToJid);
            Assert.Contains("Lunch at noon?", sent.MsgInfo.Body);
            Assert.NotNull(shown);
            Assert.Contains("Lunch at noon?", shown);
            Assert.Contains("王小明", shown);
            cMsgInfoNew logout = null;
            while (received.TryTake(out logout, 5000) && logout.MsgInfo.ESop != CESEnum_IMesop.esopLogout) { }
            Assert.NotNull(logout);
            Assert.Equal(me.Id + ":" + EsDatabase.AppDb.ToLower(), logout.MsgInfo.StopSesIds);
        }

        /// <summary>When the IM server drops the connection, the main window's dialogs (the failed send's error, then the
        /// question whether to log in again) open on its own thread; OK ends it with Retry, so the login form comes back.</summary>
        [Fact]
        public void AsksToLogInAgainWhenTheServerDrops()
        {
            ESUser me = db.NewUser("Pw-12345");
            string imId = db.Dba("ESSystem").ExecQuery("select ImId from ES_ImUser where ESUserId = " + me.Id).get_fieldsText("ImId");
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            new Thread(() => Serve(listener)) { IsBackground = true }.Start();
            SettingsStore.SetTcpIpPort(((IPEndPoint)listener.LocalEndpoint).Port.ToString());

            LoginForm login = new LoginForm();
            login.Show();
            ((Control)Field(login, "cboServer")).Text = "127.0.0.1";
            ((Control)Field(login, "txtPort")).Text = "7777";
            ((Control)Field(login, "cboUser")).Text = imId;
            ((Control)Field(login, "txtPwd")).Text = "Pw-12345";

            Thread uiThread = Thread.CurrentThread;
            MainForm main = null;
            bool asked = false, onMainThread = true;
            HashSet<Form> answered = new HashSet<Form>();
            DateTime deadline = DateTime.Now.AddSeconds(90);
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                if (main == null && AppState.CurrentClient != null && AppState.CurrentClient.Visible)
                {
                    main = AppState.CurrentClient;
                    client.Close();
                }
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => (f is frmPub_EchoError || f is ReconnectDialog) && answered.Add(f)).ToArray())
                {
                    asked |= f is ReconnectDialog;
                    f.BeginInvoke(new Action(() =>
                    {
                        onMainThread &= Thread.CurrentThread == uiThread;
                        if (f is ReconnectDialog) Call(f, "btnOk_Click", f, EventArgs.Empty); else f.Close();
                    }));
                }
                if (main != null && DateTime.Now > deadline)
                {
                    timer.Stop();
                    Call(main, "reLoginItem_Click", main, EventArgs.Empty);
                    main.Close();
                }
            };
            timer.Start();
            Call(login, "btnLogin_Click", login, EventArgs.Empty);
            timer.Stop();

            Assert.True(asked);
            Assert.True(onMainThread, "a dialog opened on the connection monitor's thread");
            Assert.Equal(DialogResult.Retry, main.DialogResult);
            Assert.True(login.Visible);
            login.Close();
        }
    }
}
