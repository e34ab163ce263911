/*
 * Maintains the TCP link to the messaging server and the application-wide helpers around it.
 * ImSocketClient.Connect loads the IM settings into AppState, reads the port from SettingsStore,
 * opens the socket directly or through an HTTP proxy, then starts a background thread that decodes
 * incoming UTF-8 text and cuts it into <Message>…</Message> blocks for
 * ShellActions.HandleIncomingMessage. Send and SendInitialMessage write only once Connect has
 * produced a connected socket. MessageHelper shows error and information dialogs and fills "@"
 * templates, while AppState holds the static session objects plus a table of open message forms
 * keyed by integer.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.IO;
using CLDBCommon;

public class ImSocketClient
{
    /// <summary>
    /// The socket shared by Connect, the receive thread, Send and Disconnect; it is null until
    /// Connect succeeds and is set back to null when a direct connect fails or times out.
    /// </summary>
    private Socket m_socket;
    private List<string> m_ips;
    private System.Timers.Timer tmr;
    /// <summary>
    /// Written by ConnectCallback on the thread that completes the asynchronous connect and read by
    /// Connect after its wait, recording whether the socket ended up connected.
    /// </summary>
    private bool bConnect;
    /// <summary>
    /// Signalled by ConnectCallback so Connect can stop waiting; Connect resets it before each
    /// attempt so a signal left from an earlier attempt cannot end the new wait at once.
    /// </summary>
    private ManualResetEvent timeoutObject = new ManualResetEvent(false);
    /// <summary>
    /// Connect Server
    /// </summary>
    /// <param name="ip"></param>
    /// <param name="pi"></param>
    public void Connect(string ip, ProxyInfo pi)
    {
        // Throws to the caller on failure: a non-numeric stored port makes int.Parse throw, and a
        // socket that could not be opened raises "connect socket error"; in those cases no receive
        // thread is started.
        try
        {
            int iPort = 0;
            ESSysSettingRepo settingRepo = new ESSysSettingRepo();
            // The repository is connected with AppState.ConnectionState, so that field must
            // already be set up before Connect is called.
            settingRepo.Connect(AppState.ConnectionState, "", "");
            ESImSetting setting = settingRepo.GetIm();
            AppState.ImSettings = setting;
            iPort = int.Parse(SettingsStore.GetTcpIpPort());

            // ProxyType.BASIC routes through PELLEVIA.HttpSocket.connectViaHTTPProxy with the
            // proxy's server, port and credentials; any other type connects straight to ip, which
            // must be a literal address because IPAddress.Parse does not resolve host names.
            if (pi.type == ProxyType.BASIC)
            {
                m_socket = PELLEVIA.HttpSocket.connectViaHTTPProxy(ip, iPort, pi.server, pi.port, pi.userName, pi.userPwd);
            }
            else
            {
                IPAddress ipAddress = IPAddress.Parse(ip);
                IPEndPoint point = new IPEndPoint(ipAddress, iPort);
                m_socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);

                bConnect = false;
                timeoutObject.Reset();
                m_socket.BeginConnect(point, ConnectCallback, m_socket);
                // Waits at most 3000 ms for ConnectCallback; a signal with bConnect false means
                // the connect completed unsuccessfully, and no signal in time counts as a timeout,
                // both leaving m_socket null.
                if (timeoutObject.WaitOne(3000, false))
                {
                    if (!bConnect)//connect failed
                        m_socket = null;
                }
                else
                {
                    m_socket = null;
                }
            }

            if (m_socket == null)
                throw new Exception("connect socket error");

            // The receive loop runs on a background thread, so it does not keep the process alive
            // after the forms close.
            Thread th = new Thread(new ParameterizedThreadStart(Receive));
            th.IsBackground = true;
            th.ApartmentState = ApartmentState.STA;
            th.Start();
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }

    /// <summary>
    /// Resolves a host name through DNS and returns the first IPv4 address as text, or the input
    /// unchanged when the lookup yields only non-IPv4 addresses; Dns.GetHostEntry throws if the
    /// name cannot be resolved.
    /// </summary>
    private static string getIP(string domain)
    {
        IPHostEntry hostEntry = Dns.GetHostEntry(domain);
        foreach (IPAddress ip in hostEntry.AddressList)
        {
            if (ip.AddressFamily == AddressFamily.InterNetwork)
            {
                return ip.ToString();
            }
        }
        return domain;
    }

    /// <summary>
    /// callback function
    /// </summary>
    /// <param name="ar"></param>
    private void ConnectCallback(IAsyncResult ar)
    {
        // Runs when BeginConnect completes; the finally block signals timeoutObject even if
        // reading the socket state throws, so Connect's wait is released instead of running into
        // its timeout.
        try
        {
            if (ar != null)
            {
                Socket socket = (Socket)ar.AsyncState;
                bConnect = socket.Connected;
            }
        }
        catch (Exception)
        {
        }
        finally
        {
            timeoutObject.Set();//释放阻塞线程
        }

    }
    /// <summary>
    /// close socket
    /// </summary>
    public void Disconnect()
    {
        // Shuts down both directions of a connected socket without closing it and ignores any
        // exception, so it can be called more than once and from the receive thread's error path.
        try
        {
            if (m_socket == null)
                return;
            if (m_socket.Connected)
            {
                m_socket.Shutdown(SocketShutdown.Both);
            }
        }
        catch (Exception)
        {

        }
    }

    /// <summary>
    /// Loops until the peer closes the connection (a read of zero bytes) or a read fails, calling
    /// Disconnect in both cases.
    /// </summary>
    private void Receive(object sender)
    {
        try
        {
            string oldXml = "";
            // One Decoder serves every read because it keeps the bytes of a UTF-8 character split
            // between two reads and emits that character on the next read; decoding each read on
            // its own would turn such a character into replacement characters.
            Decoder decoder = Encoding.UTF8.GetDecoder();
            while (true)
            {
                // Each read accepts up to 2 MB (1024 * 1024 * 2 bytes); a message longer than one
                // read is still handled because unfinished text carries over in oldXml.
                byte[] arrData = new byte[1024 * 1024 * 2];
                int bytelength = m_socket.Receive(arrData);
                if (bytelength == 0)
                    break;//退出循环

                char[] chars = new char[decoder.GetCharCount(arrData, 0, bytelength)];
                int charLength = decoder.GetChars(arrData, 0, bytelength, chars, 0);
                string recceiveString = new string(chars, 0, charLength);
                oldXml += recceiveString;
                // oldXml keeps only what DealMsg did not consume, i.e. a trailing message that has
                // not yet received its closing tag.
                oldXml = DealMsg(oldXml);
            }
            Disconnect();
        }
        catch (Exception)
        {
            Disconnect();
        }
    }

    /// <summary>
    /// 处理消息,对string中的消息分拆、处理并返回未处理的字符串
    /// </summary>
    /// <param name="str"></param>
    /// <returns></returns>
    private string DealMsg(string str)
    {
        // Cuts complete messages from the front of the buffer and returns the rest. The constant
        // 10 is the length of "</Message>", so each slice runs from the opening tag through the
        // closing tag: for "xx<Message>a</Message>yy" iBegin is 2, iEnd is 12, the slice is the 20
        // characters "<Message>a</Message>" and "yy" is returned. Text before an opening tag is
        // dropped along with the message. This runs on the receive thread, so
        // HandleIncomingMessage is called off the UI thread.
        int iBegin = str.IndexOf("<Message>");
        int iEnd = str.IndexOf("</Message>");

        while (iBegin != -1 && iEnd != -1)
        {
            string strMsg = str.Substring(iBegin, iEnd - iBegin + 10);
            ShellActions.HandleIncomingMessage(strMsg);
            str = str.Substring(iEnd + 10);
            iBegin = str.IndexOf("<Message>");
            iEnd = str.IndexOf("</Message>");

        }
        return str;
    }

    /// <summary>
    /// 发送信息
    /// </summary>
    /// <param name="mi"></param>
    public void Send(string mi)
    {
        // Sends nothing and reports nothing when there is no connected socket; a send error is
        // shown through ReportError instead of being thrown.
        try
        {
            if (m_socket == null || m_socket.Connected == false)
                return;
            string strMsg = mi;
            Byte[] arr = Encoding.UTF8.GetBytes(strMsg);
            m_socket.Send(arr);
        }
        catch (Exception ex)
        {
            // With iErrNo -1, ReportError shifts the number to 2147221503 (-1 minus -2147221504)
            // before showing it.
            MessageHelper.ReportError(null, -1, "error in SendMsg():" + ex.Message,"");
        }
    }

    /// <summary>
    /// check if socket is connected
    /// </summary>
    public bool SendInitialMessage()
    {
        // Returns false when there is no connected socket or an exception escapes the try block;
        // because Send catches its own errors, true means the SimpleData message was handed to
        // Send, not that it arrived.
        if (m_socket == null || m_socket.Connected == false)
            return false;
        try
        {
            cMsgInfoNew dinfo = new cMsgInfoNew();
            dinfo.MsgInfo.ESop = CESEnum_IMesop.SimpleData;
            Send(dinfo.ToXml());
        }
        catch (Exception)
        {
            return false;
        }
        return true;
    }
}

/// <summary>
/// help methods
/// </summary>
public class MessageHelper
{
    /// <summary>
    /// The offset that ReportError removes from negative error numbers.
    /// </summary>
    private static readonly int ONEMS_ERRNO = -2147221504;
    public static bool ReportError(Form frmParent, int iErrNo, String desc = "", string pageName = "")
    {
        // When a parent form is given but no page name, the form's Name labels the error.
        if (frmParent != null && string.IsNullOrEmpty(pageName))
            pageName = frmParent.Name;
        int tempiErrNo;
        // A negative number above ONEMS_ERRNO is shifted into the positive range: -2147181296
        // minus -2147221504 gives 40208. Zero, positive numbers and values at or below ONEMS_ERRNO
        // pass through unchanged.
        if (iErrNo < 0 && iErrNo >ONEMS_ERRNO)
            tempiErrNo = iErrNo - ONEMS_ERRNO;
        else 
            tempiErrNo = iErrNo;
        
        // Error 40208, or a description containing resource text 8302, gets an OK/Cancel box with
        // resource 56 and a false return; every other error opens frmPub_EchoError and returns
        // true.
        if (tempiErrNo == 40208 || IsLicenseError(desc))
        {
            MessageBox.Show(UiTranslator.Translate(56, ""),
                "", MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk);
            return false;
        }
        frmPub_EchoError err = new frmPub_EchoError();
        err.ShowAndReturn(frmParent,tempiErrNo, desc, pageName);
        return true;
    }

    /// <summary>
    /// sErrDesc must not be null, since IndexOf is called on it.
    /// </summary>
    private static bool IsLicenseError(string sErrDesc)
    {
        return (sErrDesc.IndexOf(UiTranslator.Translate(8302, "")) > -1);
    }


    /// <summary>
    /// Without a caption, resource 15 is used for warnings and resource 14 otherwise; the icon
    /// follows bIsWarn.
    /// </summary>
    public static void ShowMessage(string sMsg, bool bIsWarn = false, string sCaption = "")
    {
        if(sCaption.Length==0)
            sCaption = bIsWarn ? UiTranslator.Translate(15, "") : UiTranslator.Translate(14, "");
        MessageBox.Show(sMsg, sCaption, MessageBoxButtons.OK,
            bIsWarn ? MessageBoxIcon.Warning : MessageBoxIcon.Information);
    }

    /// <summary>
    /// Replaces each "@" in turn with the next parameter in brackets, e.g. "File @ of @" with 1 and
    /// 2 gives "File [1] of [2]". Every search restarts at index 0, so an "@" inside an inserted
    /// value is found by the next search, and an "@" at the very start of the text stops
    /// replacement; surplus parameters are ignored and a null parameter throws.
    /// </summary>
    public static string FormatTemplate(string msg, params object[] param)
    {
        string rtnMsg = msg;
        if (param != null)
        {
            for (int i = 0, L = param.Length; i < L; i++)
            {
                int iStart = rtnMsg.IndexOf("@", 0);
                if (iStart <= 0) break;
                rtnMsg = rtnMsg.Substring(0, iStart) + "[" + param[i].ToString() + "]" + rtnMsg.Substring(iStart + 1);
            }
        }
        return rtnMsg;
    }
}

/// <summary>
/// Process-wide state shared by the forms and the socket client; every member is static, so there
/// is one login session per process.
/// </summary>
public static class AppState
{
    public static ESImUser CurrentImUser;
    public static ESUser CurrentUser;
    public static string CurrentUserName;
    public static MainForm CurrentClient;
    public static LoginForm MainWindow; 
    public static frmPub_IMShow CurrentSession;
    public static ImSocketClient ImSocket;
    public static bool IsLoggedIn;
    public static bool IsShuttingDown;
    public static MessageLog CurrentScreen;
    public static ESImSetting ImSettings;
    public static Dictionary<int, MessageForm> OpenForms = new Dictionary<int, MessageForm>();
    /// <summary>
    /// Passed by ImSocketClient.Connect to the settings repository.
    /// </summary>
    public static CESTypeConnState ConnectionState = default(CESTypeConnState);

    /// <summary>
    /// get ES registered version
    /// </summary>
    public static string RegisteredVersion
    {
        // Reads the version value from the native registry path first and falls back to the
        // Wow6432Node path where 32-bit registrations are kept; returns whatever
        // Reg.GetRegKeyValue yields when neither holds a value.
        get
        {
            string version = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, "Software\\Cynoren\\ES2016", "version");
            if (string.IsNullOrEmpty(version))
                version = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, "Software\\Wow6432Node\\Cynoren\\ES2016", "version");
            return version;
        }
    }

    /// <summary>
    /// Removing an absent key, or calling this with OpenForms set to null, does nothing.
    /// </summary>
    public static void RemoveOpenForm(int key)
    {
        if (OpenForms == null)
            return;
        if (!OpenForms.ContainsKey(key))
            return;
        OpenForms.Remove(key);
    }

    /// <summary>
    /// Recreates the dictionary if it was set to null; a key already present keeps its existing
    /// form and the new one is not stored.
    /// </summary>
    public static void AddOpenForm(int key, MessageForm form)
    {
        if (OpenForms == null)
            OpenForms = new Dictionary<int, MessageForm>();
        if (OpenForms.ContainsKey(key))
            return;
        OpenForms.Add(key, form);
    }

    public static bool IsFormOpen(int key)
    {
        if (OpenForms == null)
            return false;
        return OpenForms.ContainsKey(key);
    }

    /// <summary>
    /// Returns null both for an unknown key and when the dictionary is null.
    /// </summary>
    public static MessageForm GetOpenForm(int key)
    {
        if (OpenForms == null)
            return null;
        if (!OpenForms.ContainsKey(key))
            return null;
        return OpenForms[key];
    }

    /// <summary>
    /// Copies the forms to a list before closing them, so changes to OpenForms made while a form
    /// closes (for example through RemoveOpenForm) do not disturb the loop; forms close in reverse
    /// of the order Values yields, and entries are not removed here.
    /// </summary>
    public static void CloseAllForms()
    {
        if (OpenForms == null)
            return;
        if (OpenForms.Count == 0)
            return;
        List<MessageForm> forms = new List<MessageForm>(OpenForms.Values);
        for (int i = forms.Count - 1; i >= 0; i--)
            forms[i].Close();
    }
}
