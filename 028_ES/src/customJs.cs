/*
 * Sends mail over SMTP and stores OAuth token records in a database table. ESSmtpClient.Connect
 * picks one of three ISmtpConnection types from EnableSSL and UseStartTls. That connection returns
 * an SmtpStream that is already past the server greeting, and every later EHLO, AUTH LOGIN, MAIL,
 * RCPT, DATA and QUIT exchange goes through it as CRLF-terminated writes and whole-reply reads.
 * Calls must run in the order Connect, Authenticate, Send, Close on one client, because they all
 * share its Stream. ESMailMessage carries the message, with attachments Base64-encoded when added.
 * ESOAuthTokenRepo maps ESOAuthToken objects to rows of ES_OAuthToken and wraps each Save, Delete
 * and SweepExpiredTokens in a transaction.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;
using System.IO;
using CLDBCommon;
using System.Data.Common;

/// <summary>
/// Set Host, Port and EnableSSL before Connect. Authenticate, Send and Close all use Stream, which
/// stays null until Connect succeeds.
/// </summary>
public class ESSmtpClient
{
    private ISmtpConnection _connection;
    private ISmtpConnection Connection
    {
        get
        {
            return this._connection;
        }
        set
        {
            this._connection = value;
        }
    }

    private SmtpStream _stream;
    private SmtpStream Stream
    {
        get
        {
            return this._stream;
        }
        set
        {
            this._stream = value;
        }
    }

    private string _host;
    public string Host
    {
        get
        {
            return this._host;
        }
        set
        {
            this._host = value;
        }
    }

    private int _port;
    public int Port
    {
        get
        {
            return this._port;
        }
        set
        {
            this._port = value;
        }
    }

    private bool _enableSSL;
    public bool EnableSSL
    {
        get
        {
            return this._enableSSL;
        }
        set
        {
            this._enableSSL = value;
        }
    }

    /// <summary>
    /// The &amp;&amp; operators inside the parentheses bind before ||. With EnableSSL true, the
    /// result is true when the lower-cased host ends with the checked suffix or the port is 587.
    /// Example: EnableSSL true, Host "smtp.example.org", Port 587 gives true and the STARTTLS path;
    /// the same host on port 465 gives false and implicit TLS. With EnableSSL false the result is
    /// false whatever the host.
    /// </summary>
    public bool UseStartTls
    {
        get
        {
            return this.EnableSSL && (!string.IsNullOrEmpty(this.Host) && this.Host.ToLower().EndsWith("office365.com") || this.Port == 587);
        }
    }

    /// <summary>
    /// The three conditions are mutually exclusive and cover every case, so exactly one connection
    /// type is assigned before Connection.Connect is called. On the STARTTLS path the connection
    /// has already sent one EHLO in plain text. The EHLO here is then the first one sent over the
    /// encrypted stream, which the session needs after TLS starts.
    /// </summary>
    public void Connect()
    {
        if (!this.EnableSSL)
        {
            this.Connection = new SmtpUnSafeConnection();
        }
        if (this.EnableSSL && this.UseStartTls)
        {
            this.Connection = new SmtpStartTlsConnection();
        }
        if (this.EnableSSL && !this.UseStartTls)
        {
            this.Connection = new SmtpSslConnection();
        }
        this.Stream = this.Connection.Connect(this.Host, this.Port);
        this.Stream.Write("EHLO d820");
        string msg = this.Stream.Read();
        // The check only looks for "250" anywhere in the reply, which Read returns whole, however
        // many lines it has.
        if (msg.IndexOf("250") == -1)
        {
            throw new Exception(msg);
        }
    }

    /// <summary>
    /// Runs the AUTH LOGIN exchange. The server must prompt with a 334 reply, the Base64 user name
    /// must get 334 again, and the Base64 password must get 235. Example: user name "bob" is
    /// encoded as bytes 62 6F 62 and sent as "Ym9i". Names and passwords are turned into bytes with
    /// Encoding.Default before Base64.
    /// </summary>
    public void Authenticate(string userName, string password)
    {
        try
        {
            this.Stream.Write("AUTH LOGIN");
            string msg = this.Stream.Read();
            if (msg.IndexOf("334") == -1)
            {
                throw new Exception(msg);
            }
            byte[] bytes = Encoding.Default.GetBytes(userName);
            string base64String = Convert.ToBase64String(bytes);
            this.Stream.Write(base64String);
            msg = this.Stream.Read();
            if (msg.IndexOf("334") == -1)
            {
                throw new Exception(msg);
            }
            bytes = Encoding.Default.GetBytes(password);
            string base64Password = Convert.ToBase64String(bytes);
            this.Stream.Write(base64Password);
            msg = this.Stream.Read();
            if (msg.IndexOf("235") == -1)
            {
                throw new Exception(msg);
            }
        }
        catch (Exception ex)
        {
            // Any failure disposes the stream, which nulls its inner Stream. A later Close then
            // returns without sending QUIT, and Connect must run again before the client can be
            // used.
            this.Stream.Dispose();
            throw ex;
        }
    }

    /// <summary>
    /// Writes the envelope (MAIL FROM, then one RCPT TO per recipient), then DATA, the header
    /// block, a blank line and a preamble. Next comes an outer multipart/mixed whose first part is
    /// a multipart/alternative holding only the text/plain body, followed by each attachment and
    /// the closing boundaries. Unlike Authenticate, a failure here leaves the stream open, so Close
    /// can still send QUIT.
    /// </summary>
    public void Send(ESMailMessage mailMessage)
    {
        try
        {
            string msg = string.Format("MAIL FROM:<{0}>", mailMessage.From);
            this.Stream.Write(msg);
            string response = this.Stream.Read();
            if (response.IndexOf("250") == -1)
            {
                throw new Exception(response);
            }
            // To is split on commas only. Entries are sent exactly as split, including any spaces
            // next to the commas. Every entry must get a reply containing 250 before DATA is sent.
            string[] recipientArrary = mailMessage.To.Split(new char[] { ',' });
            foreach (var recipient in recipientArrary)
            {
                msg = string.Format("RCPT TO:<{0}>", recipient);
                this.Stream.Write(msg);
                response = this.Stream.Read();
                if (response.IndexOf("250") == -1)
                {
                    throw new Exception(response);
                }
            }
            msg = "DATA";
            this.Stream.Write(msg);
            response = this.Stream.Read();
            if (response.IndexOf("354") == -1)
            {
                throw new Exception(response);
            }

            // The display name is sent as a UTF-8 Base64 encoded-word. NickName is set to "" in
            // the ESMailMessage constructor so that ToBase64 does not throw when no name is given.
            msg = string.Format("From: =?utf-8?B?{0}?=<{1}>", this.ToBase64(mailMessage.NickName),
                mailMessage.From);
            this.Stream.Write(msg);
            // All recipients go in one To header, folded one per line, in the same order and split
            // as the RCPT commands above.
            msg = string.Format("To: {0}", string.Join(",\r\n ", recipientArrary.Select(r => "<" + r + ">").ToArray()));
            this.Stream.Write(msg);
            msg = string.Format("Subject:=?utf-8?B?{0}?=", this.ToBase64(mailMessage.Subject));
            this.Stream.Write(msg);

            // The outer boundary string must match the "--unique-boundary-1" lines written below
            // and in WriteAttachment exactly; otherwise MIME readers cannot find the parts.
            msg = string.Format("Content-Type:multipart/mixed;boundary=\"unique-boundary-1\"");
            this.Stream.Write(msg);
            msg = string.Format("Reply-To: " + mailMessage.From);
            this.Stream.Write(msg);
            msg = string.Format("X-Priority: 3");
            this.Stream.Write(msg);
            msg = string.Format("MIME-Version:1.0");
            this.Stream.Write(msg);
            msg = string.Format("Message-Id: " + DateTime.Now.ToFileTime() + "@security.com");
            this.Stream.Write(msg);
            msg = string.Format("Content-Transfer-Encoding:7bit");
            this.Stream.Write(msg);
            msg = string.Format("X-Mailer:ES Mail Sender");
            this.Stream.Write(msg);
            // The empty line ends the header block. Every line after it is body.
            msg = "";
            this.Stream.Write(msg);
            // This preamble sits before the first boundary, so MIME readers skip it.
            msg = this.ToBase64("This is a multi-part message in MIME format");
            this.Stream.Write(msg);

            msg = "";
            this.Stream.Write(msg);
            msg = "--unique-boundary-1";
            this.Stream.Write(msg);
            // The inner multipart/alternative is nested as the first part of the outer
            // multipart/mixed, and its own boundary closes before any attachment starts.
            msg = "Content-Type:multipart/alternative;Boundary=\"unique-boundary-2\"";
            this.Stream.Write(msg);
            msg = "";
            this.Stream.Write(msg);

            msg = "--unique-boundary-2";
            this.Stream.Write(msg);

            msg = "Content-Type:text/plain;charset=utf-8";
            this.Stream.Write(msg);
            msg = "Content-Transfer-Encoding:base64";
            this.Stream.Write(msg);
            msg = "";
            this.Stream.Write(msg);
            // Body is encoded as Base64 in 76-character lines joined by CRLF. Write sends it in
            // 75-byte chunks on the wire.
            msg = Convert.ToBase64String(Encoding.UTF8.GetBytes(mailMessage.Body.ToCharArray()), Base64FormattingOptions.InsertLineBreaks);
            this.Stream.Write(msg);
            // This blank line separates the Base64 body from the closing inner boundary.
            msg = "";

            this.Stream.Write(msg);
            msg = "--unique-boundary-2--";
            this.Stream.Write(msg);

            // Attachments come after the inner part has closed. Each opens with the outer
            // boundary, so they are siblings of the text part.
            this.WriteAttachment(mailMessage.Attachments);

            msg = "";
            this.Stream.Write(msg);

            msg = "--unique-boundary-1--";
            this.Stream.Write(msg);

            // A line holding only "." ends DATA. The Base64 alphabet has no '.', so no encoded
            // body or attachment line can be mistaken for this marker.
            msg = ".";
            this.Stream.Write(msg);

            // The final reply must contain 250, which means the server accepted the whole message.
            response = Stream.Read();
            if (response.IndexOf("250") == -1)
            {
                throw new Exception(response);
            }
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }

    /// <summary>
    /// Returns without writing anything when Connect was never called, or when the stream was
    /// already disposed, because SmtpStream.Dispose nulls its inner Stream. A second Close
    /// therefore does nothing. Otherwise it sends QUIT, reads the reply without checking it, and
    /// disposes the stream and socket.
    /// </summary>
    public void Close()
    {
        if (this.Stream == null)
        {
            return;
        }
        if (this.Stream.Stream == null)
        {
            return;
        }
        this.Stream.Write("QUIT");
        this.Stream.Read();
        this.Stream.Dispose();
    }

    /// <summary>
    /// Keys are bare file names and values are the Base64 text built by AddAttachment, already
    /// split into lines. The name goes into both the name and filename parameters as a UTF-8 Base64
    /// encoded-word. Parts are written in the dictionary's enumeration order.
    /// </summary>
    private void WriteAttachment(Dictionary<string, string> attachmentDict)
    {
        string attachmentName = "";
        foreach (var item in attachmentDict)
        {
            attachmentName = Path.GetFileName(item.Key);
            attachmentName = string.Format("=?utf-8?B?{0}?=", this.ToBase64(attachmentName));
            this.Stream.Write("--unique-boundary-1");
            this.Stream.Write("Content-Type:application/octet-stream;name=\"" + attachmentName + "\"");
            this.Stream.Write("Content-Transfer-Encoding: base64");
            this.Stream.Write("Content-Disposition:attachment;filename=\"" + attachmentName + "\"");
            this.Stream.Write("");
            this.Stream.Write(item.Value);
            this.Stream.Write("");
        }
    }

    /// <summary>
    /// Encodes the string as UTF-8 and returns one Base64 line with no breaks. Example: "Hi"
    /// becomes bytes 48 69 and then "SGk=".
    /// </summary>
    private string ToBase64(string str)
    {
        try
        {
            // str is not checked, so a null Subject throws a NullReferenceException here.
            byte[] bytes = Encoding.UTF8.GetBytes(str.ToCharArray());
            str = Convert.ToBase64String(bytes);
        }
        catch (Exception ex)
        {
            throw ex;
        }
        return str;
    }
}

/// <summary>
/// Opens a plain TCP connection. The NetworkStream is created with ownsSocket true, so closing it
/// also closes the socket.
/// </summary>
public class SmtpUnSafeConnection : ISmtpConnection
{
    public SmtpStream Connect(string host, int port)
    {
        SocketUtils socketUtils = new SocketUtils();
        Socket socket = socketUtils.Connect(host, port);
        NetworkStream ns = new NetworkStream(socket, true);
        var stream = new SmtpStream(ns, socket);
        // The server greeting (220) is read whole and discarded so that the next Read returns the
        // EHLO reply.
        stream.Read();
        return stream;
    }
}

/// <summary>
/// Implicit TLS: the handshake starts straight after the TCP connect, before any SMTP traffic. Only
/// after the handshake is the greeting read and discarded.
/// </summary>
public class SmtpSslConnection : ISmtpConnection
{
    /// <summary>
    /// A static field, so the delegate is made on the first Connect and then reused by every
    /// instance of this class.
    /// </summary>
    private static RemoteCertificateValidationCallback _serverValidationCallback;

    public SmtpStream Connect(string host, int port)
    {
        SocketUtils socketUtils = new SocketUtils();
        Socket socket = socketUtils.Connect(host, port);
        NetworkStream internalStream = new NetworkStream(socket, true);
        bool leaveInnerStreamOpen = false;
        if (_serverValidationCallback == null)
        {
            _serverValidationCallback = ServerValidationCallBack;
        }
        // With leaveInnerStreamOpen false, closing the SslStream also closes the NetworkStream,
        // and through it the socket.
        SslStream sslStream = new SslStream(internalStream, leaveInnerStreamOpen, _serverValidationCallback);
        SmtpStream stream = new SmtpStream(sslStream, socket);
        try
        {
            // Host is the target name the server certificate is checked against. TLS 1.0, 1.1 and
            // 1.2 are allowed, and the last argument turns off certificate revocation checking.
            sslStream.AuthenticateAsClient(host, null,
                System.Security.Authentication.SslProtocols.Tls |
                System.Security.Authentication.SslProtocols.Tls11 |
                System.Security.Authentication.SslProtocols.Tls12, false);
            stream.Read();
        }
        catch (Exception ex)
        {
            sslStream.Close();
            sslStream.Dispose();
            throw ex;
        }

        return stream;
    }

    /// <summary>
    /// Accepts a certificate only when the platform reports no policy errors, such as a name
    /// mismatch or an untrusted chain.
    /// </summary>
    private static bool ServerValidationCallBack(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
    {
        return sslPolicyErrors == SslPolicyErrors.None;
    }
}

/// <summary>
/// STARTTLS: the session starts in plain text on a NetworkStream, goes from greeting to EHLO to
/// STARTTLS, and only then wraps the same NetworkStream in an SslStream. That SslStream is swapped
/// into the SmtpStream, so every later Write and Read on the returned object is encrypted.
/// </summary>
public class SmtpStartTlsConnection : ISmtpConnection
{
    private static RemoteCertificateValidationCallback _serverValidationCallback;

    public SmtpStream Connect(string host, int port)
    {
        SocketUtils socketUtils = new SocketUtils();
        Socket socket = socketUtils.Connect(host, port);
        NetworkStream internalStream = new NetworkStream(socket, true);
        SmtpStream stream = new SmtpStream(internalStream, socket);
        string msg = "";
        try
        {
            // The greeting is read here and discarded. msg is overwritten by the EHLO reply.
            msg = stream.Read();
            stream.Write("EHLO d820");
            msg = stream.Read();
            if (msg.IndexOf("250") == -1)
            {
                throw new Exception(msg);
            }
            stream.Write("STARTTLS");
            // A reply containing 220 means the server is ready to begin the TLS handshake on this
            // connection.
            msg = stream.Read();
            if (msg.IndexOf("220") == -1)
            {
                throw new Exception(msg);
            }
        }
        catch (Exception ex)
        {
            stream.Dispose();
            throw ex;
        }

        Stream networkStream = stream.Stream;
        bool leaveInnerStreamOpen = false;
        if (_serverValidationCallback == null)
        {
            _serverValidationCallback = ServerValidationCallBack;
        }
        SslStream sslStream = new SslStream(networkStream, leaveInnerStreamOpen, _serverValidationCallback);
        try
        {
            string param = "";
            // For hosts with the checked suffix, the handshake is checked against a fixed name
            // instead of host, so the server certificate must match that name.
            if (host.ToLower().EndsWith("office365.com"))
            {
                param = "mail.protection.outlook.com";
            }
            else
            {
                param = host;
            }

            sslStream.AuthenticateAsClient(param, null,
                System.Security.Authentication.SslProtocols.Tls11 |
                System.Security.Authentication.SslProtocols.Tls12 |
                System.Security.Authentication.SslProtocols.Tls, false);
            // The inner stream is replaced only after the handshake succeeds. On failure, closing
            // the SslStream closes the NetworkStream, and stream.Dispose shuts down the socket.
            stream.Stream = sslStream;
        }
        catch (Exception ex)
        {
            sslStream.Close();
            sslStream.Dispose();
            stream.Dispose();
            throw ex;
        }
        return stream;
    }

    private static bool ServerValidationCallBack(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
    {
        return sslPolicyErrors == SslPolicyErrors.None;
    }
}

/// <summary>
/// Pairs the byte stream used for SMTP traffic with its socket. The Stream setter is internal so
/// that the STARTTLS path can swap in the SslStream. Dispose closes both and nulls them, and
/// ESSmtpClient.Close reads that as already closed.
/// </summary>
public class SmtpStream
{
    private Stream _stream;
    public Stream Stream
    {
        get
        {
            return this._stream;
        }
        internal set
        {
            this._stream = value;
        }
    }

    private Socket _socket;
    public Socket Socket
    {
        get
        {
            return this._socket;
        }
        private set
        {
            this._socket = value;
        }
    }

    public SmtpStream(Stream stream, Socket socket)
    {
        this.Stream = stream;
        this.Socket = socket;
    }

    /// <summary>
    /// Appends CRLF, encodes with Encoding.Default and sends the bytes in pieces of at most 75
    /// bytes. Example: a 160-byte line goes out as writes of 75, 75 and 10 bytes. Chunking changes
    /// only the number of Write calls, not the bytes sent.
    /// </summary>
    public void Write(string s)
    {
        s += "\r\n";
        byte[] writeBuf = Encoding.Default.GetBytes(s.ToCharArray());
        int writeLength = 0;
        MemoryStream writeStream = new MemoryStream();
        writeStream.Write(writeBuf, 0, writeBuf.Length);
        writeStream.Seek(0, SeekOrigin.Begin);

        writeBuf = new byte[75];
        while ((writeLength = writeStream.Read(writeBuf, 0, writeBuf.Length)) > 0)
        {
            if (writeLength > 0)
            {
                this.Stream.Write(writeBuf, 0, writeLength);
            }
        }
        writeStream.Close();
    }

    /// <summary>
    /// All bytes received so far are decoded from the start on every pass. A UTF-8 character split
    /// across two reads therefore decodes correctly once its last byte arrives. Example:
    /// "250-SIZE\r\n" alone is not complete, so Read waits for more; after "250 OK\r\n" arrives,
    /// the whole two-line reply is returned.
    /// </summary>
    public string Read()
    {
        byte[] buf = new byte[1024];
        // Reads go on until the last reply line is complete. It returns "" when the peer has
        // closed first, and then every code check fails and throws.
        MemoryStream readStream = new MemoryStream();
        int readLength = this.Stream.Read(buf, 0, buf.Length);
        string msg = "";
        while (readLength > 0)
        {
            readStream.Write(buf, 0, readLength);
            msg = Encoding.UTF8.GetString(readStream.ToArray());
            if (IsReplyComplete(msg))
            {
                break;
            }
            readLength = this.Stream.Read(buf, 0, buf.Length);
        }
        readStream.Close();
        return msg;
    }

    /// <summary>
    /// A multi-line SMTP reply puts '-' after the three-digit code on every line except the last.
    /// Trailing CR and LF are trimmed, and only the last line is tested. Example:
    /// "250-PIPELINING\r\n250 OK\r\n" gives the last line "250 OK"; its fourth character is a
    /// space, so the reply is complete. Text that does not end in '\n' is never complete.
    /// </summary>
    private static bool IsReplyComplete(string msg)
    {
        if (!msg.EndsWith("\n"))
        {
            return false;
        }
        string[] lines = msg.TrimEnd('\r', '\n').Split('\n');
        string last = lines[lines.Length - 1];
        return last.Length < 4 || last[3] != '-';
    }
    /// <summary>
    /// Shuts down both directions, then closes the socket and the stream. Nulling Stream is what
    /// ESSmtpClient.Close checks to skip QUIT afterwards.
    /// </summary>
    public void Dispose()
    {
        Socket.Shutdown(SocketShutdown.Both);
        Socket.Close();
        Stream.Close();
        Stream.Dispose();
        Socket = null;
        Stream = null;
    }
}

public class SocketUtils
{
    /// <summary>
    /// Creates an IPv4-only TCP socket. Connect resolves host by name. The send and receive
    /// timeouts of 3600000 ms (one hour) apply to blocking calls made after the connect. On failure
    /// the socket is closed and the exception rethrown.
    /// </summary>
    public Socket Connect(string host, int port)
    {
        Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
        try
        {
            socket.Connect(host, port);
            socket.ReceiveTimeout = 3600000;
            socket.SendTimeout = 3600000;
        }
        catch (Exception ex)
        {
            socket.Close();
            socket = null;
            throw ex;
        }
        return socket;
    }
}

/// <summary>
/// To is a comma-separated address list that Send splits. Attachments maps bare file names to
/// Base64 content and can be changed only through AddAttachment. NickName starts as "", while the
/// other strings start as null.
/// </summary>
public class ESMailMessage
{
    private string _from;
    public string From
    {
        get
        {
            return this._from;
        }
        set
        {
            this._from = value;
        }
    }

    private string _nickName;
    public string NickName
    {
        get
        {
            return this._nickName;
        }
        set
        {
            this._nickName = value;
        }
    }

    private string _to;
    public string To
    {
        get
        {
            return this._to;
        }
        set
        {
            this._to = value;
        }
    }

    private string _subject;
    public string Subject
    {
        get
        {
            return this._subject;
        }
        set
        {
            this._subject = value;
        }
    }

    private string _body;
    public string Body
    {
        get
        {
            return this._body;
        }
        set
        {
            this._body = value;
        }
    }

    private Dictionary<string, string> _attachments;
    public Dictionary<string, string> Attachments
    {
        get
        {
            return this._attachments;
        }
        private set
        {
            this._attachments = value;
        }
    }

    public ESMailMessage()
    {
        this.NickName = "";
        this.Attachments = new Dictionary<string, string>();
    }

    /// <summary>
    /// A file whose bare name is already a key is skipped, so of two paths with the same name, only
    /// the first is kept. File.Open runs outside the try and uses FileShare.None, so an open
    /// failure reaches the caller. A failure while reading or encoding is caught and leaves the
    /// dictionary unchanged. The content is Base64 split into 76-character lines.
    /// </summary>
    public void AddAttachment(string file)
    {
        if (this.Attachments.ContainsKey(Path.GetFileName(file)))
        {
            return;
        }
        FileStream fileStream = File.Open(file, FileMode.Open, FileAccess.Read, FileShare.None);
        int readLength = 0;
        byte[] buf = new byte[4096];
        MemoryStream memoryStream = new MemoryStream();

        try
        {
            while ((readLength = fileStream.Read(buf, 0, buf.Length)) > 0)
            {
                if (readLength > 0)
                {
                    memoryStream.Write(buf, 0, readLength);
                }
            }
            string base64 = Convert.ToBase64String(memoryStream.ToArray(), Base64FormattingOptions.InsertLineBreaks);
            this.Attachments.Add(Path.GetFileName(file), base64);
        }
        catch (Exception)
        {
        }
        finally
        {
            fileStream.Close();
            fileStream.Dispose();
            fileStream = null;
        }
    }
}

/// <summary>
/// The constructor sets every string to "" and both times to the current time, so _setO never
/// writes null from a new object. OldId holds the key as loaded, and Save uses it to choose between
/// insert and update.
/// </summary>
public class ESOAuthToken : BOItem
{
    public ESOAuthToken()
    {
        this.Id = "";
        this.OldId = "";
        this.AppId = 0;
        this.Computer = "";
        this.Ip = "";
        this.ClientId = "";
        this.UserLogin = "";
        this.UserId = 0;
        this.UserName = "";
        this.AuthToken = "";
        this.AuthTokenIssueTime = DateTime.Now;
        this.AuthTokenExpireTime = DateTime.Now;
        this.AuthRequestContext = "";
    }

    private string _id;
    public string Id
    {
        get
        {
            return _id;
        }
        set
        {
            _id = value;
        }
    }

    private string _oldId;
    internal string OldId
    {
        get
        {
            return _oldId;
        }
        set
        {
            _oldId = value;
        }
    }

    private int _appId;
    public int AppId
    {
        get
        {
            return _appId;
        }
        set
        {
            _appId = value;
        }
    }

    private string _computer;
    public string Computer
    {
        get
        {
            return _computer;
        }
        set
        {
            _computer = value;
        }
    }

    private string _ip;
    public string Ip
    {
        get
        {
            return _ip;
        }
        set
        {
            _ip = value;
        }
    }

    private string _clientId;
    public string ClientId
    {
        get
        {
            return _clientId;
        }
        set
        {
            _clientId = value;
        }
    }

    private string _userLogin;
    public string UserLogin
    {
        get
        {
            return _userLogin;
        }
        set
        {
            _userLogin = value;
        }
    }

    private int _userId;
    public int UserId
    {
        get
        {
            return _userId;
        }
        set
        {
            _userId = value;
        }
    }

    private string _userName;
    public string UserName
    {
        get
        {
            return _userName;
        }
        set
        {
            _userName = value;
        }
    }

    private string _authToken;
    public string AuthToken
    {
        get
        {
            return _authToken;
        }
        set
        {
            _authToken = value;
        }
    }

    private System.DateTime _authTokenIssueTime;
    public System.DateTime AuthTokenIssueTime
    {
        get
        {
            return _authTokenIssueTime;
        }
        set
        {
            _authTokenIssueTime = value;
        }
    }

    private System.DateTime _authTokenExpireTime;
    public System.DateTime AuthTokenExpireTime
    {
        get
        {
            return _authTokenExpireTime;
        }
        set
        {
            _authTokenExpireTime = value;
        }
    }

    private string _authRequestContext;
    public string AuthRequestContext
    {
        get
        {
            return _authRequestContext;
        }
        set
        {
            _authRequestContext = value;
        }
    }

    internal override void RefreshByDB_()
    {
    }
}

/// <summary>
/// Maps ESOAuthToken objects to rows of the ES_OAuthToken table through the BOSet field layer. The
/// constructor runs Init_, so the column list is in place before any query.
/// </summary>
public class ESOAuthTokenRepo : BOSet
{
    public ESOAuthTokenRepo()
        : base()
    {
        Init_();
    }

    protected override void Init_()
    {
        // Id is a 20-character key column with an alternate key declared on it. The string sizes
        // here bound what Save can write, for example 50 characters for AuthToken and 4000 for
        // AuthRequestContext.
        SetMainTable("ES_OAuthToken", "", "", "", "", "");
        AddFldInMain("Id", ESDataTypes.ftCharCS, "", "", 20, true);
        AddFldInMain("AppId", ESDataTypes.ftInt, "", "", 0, false);
        AddFldInMain("Computer", ESDataTypes.ftCharCS, "", "", 50, false);
        AddFldInMain("Ip", ESDataTypes.ftCharCS, "", "", 256, false);
        AddFldInMain("ClientId", ESDataTypes.ftCharCS, "", "", 50, false);
        AddFldInMain("UserLogin", ESDataTypes.ftCharCS, "", "", 50, false);
        AddFldInMain("UserId", ESDataTypes.ftInt, "", "", 0, false);
        AddFldInMain("UserName", ESDataTypes.ftCharCS, "", "", 50, false);
        AddFldInMain("AuthToken", ESDataTypes.ftCharCS, "", "", 50, false);
        AddFldInMain("AuthTokenIssueTime", ESDataTypes.ftDateTime, "", "", 0, false);
        AddFldInMain("AuthTokenExpireTime", ESDataTypes.ftDateTime, "", "", 0, false);
        AddFldInMain("AuthRequestContext", ESDataTypes.ftCharCS, "", "", 4000, false);
        MainTable.AddAk("Id");
    }

    /// <summary>
    /// Builds a token from one row of MainTable. It sets ExistsInDB and copies Id into OldId, so a
    /// later Save of the same object takes the update path.
    /// </summary>
    private ESOAuthToken _getO(int rowNo = 0)
    {
        ESOAuthToken backObj = new ESOAuthToken();
        backObj.ExistsInDB = true;
        backObj.Id = MainTable.GetFldValue<string>("Id", rowNo, false);
        backObj.OldId = backObj.Id;
        backObj.AppId = MainTable.GetFldValue<int>("AppId", rowNo, false);
        backObj.Computer = MainTable.GetFldValue<string>("Computer", rowNo, false);
        backObj.Ip = MainTable.GetFldValue<string>("Ip", rowNo, false);
        backObj.ClientId = MainTable.GetFldValue<string>("ClientId", rowNo, false);
        backObj.UserLogin = MainTable.GetFldValue<string>("UserLogin", rowNo, false);
        backObj.UserId = MainTable.GetFldValue<int>("UserId", rowNo, false);
        backObj.UserName = MainTable.GetFldValue<string>("UserName", rowNo, false);
        backObj.AuthToken = MainTable.GetFldValue<string>("AuthToken", rowNo, false);
        backObj.AuthTokenIssueTime = MainTable.GetFldValue<DateTime>("AuthTokenIssueTime", rowNo, false);
        backObj.AuthTokenExpireTime = MainTable.GetFldValue<DateTime>("AuthTokenExpireTime", rowNo, false);
        backObj.AuthRequestContext = MainTable.GetFldValue<string>("AuthRequestContext", rowNo, false);

        return backObj;
    }

    /// <summary>
    /// Writes every property into one row. Id is the only field passed its old value (t.OldId)
    /// along with the new one.
    /// </summary>
    private void _setO(ESOAuthToken t, int rowNo = 0)
    {
        MainTable.SetFldValue("Id", t.Id, t.OldId, rowNo, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("AppId", t.AppId, rowNo, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("Computer", t.Computer, rowNo, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("Ip", t.Ip, rowNo, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("ClientId", t.ClientId, rowNo, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("UserLogin", t.UserLogin, rowNo, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("UserId", t.UserId, rowNo, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("UserName", t.UserName, rowNo, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("AuthToken", t.AuthToken, rowNo, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("AuthTokenIssueTime", t.AuthTokenIssueTime, rowNo, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("AuthTokenExpireTime", t.AuthTokenExpireTime, rowNo, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("AuthRequestContext", t.AuthRequestContext, rowNo, false, null, Enum_FldValueState.normal, true, false);
    }

    /// <summary>
    /// Hides the base Connect with new and passes st and otherDB on to it.
    /// </summary>
    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB);
    }

    /// <summary>
    /// Filters on AuthToken only when the argument is not empty; otherwise the unfiltered query
    /// runs. Returns null in three cases: a query error (recorded with SetErr), no matching rows,
    /// or an exception. Only row 0 is mapped.
    /// </summary>
    public ESOAuthToken GetOne(string AuthToken = "")
    {
        try
        {
            if (AuthToken != "")
            {
                MainTable.SetFilter("AuthToken", AuthToken, "=", null);
            }
            bool res = MainTable.GetOne();
            if (!res)
            {
                SetErr(MainTable.ErrInfo);
                return null;
            }
            if (MainTable.RecordNum == 0)
            {
                return null;
            }
            return _getO(0);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESOAuthTokenRepo.GetOne:" + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// BeginTrans sets localTrans when this call opens the transaction, and EndTrans in finally
    /// runs on every path. A token counts as new when OldId is "" or ExistsInDB is false. In that
    /// case, every row with the same ClientId is deleted first, a fresh system Id replaces x.Id and
    /// the row is inserted. Through this path a client keeps at most one token. Otherwise the
    /// existing row is updated.
    /// </summary>
    public bool Save(ESOAuthToken x)
    {
        bool localTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref localTrans);
            bool res;
            if (x.OldId == "" || !x.ExistsInDB)
            {
                MainTable.SetFilter("ClientId", x.ClientId, "=", null);
                MainTable.Delete();

                x.Id = DBHelper.GetSysId_s(st, CESEnum_SysId.SysIdOAuthToken, 1, "");
                x.OldId = x.Id;

                _setO(x, 0);
                res = MainTable.Add2DB();
            }
            else
            {
                _setO(x);
                res = MainTable.Update2DB();
            }

            if (!res)
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            // On failure paths the transaction it may have begun is ended by EndTrans in finally,
            // as in Delete and SweepExpiredTokens.
            return CommitTrans(ref localTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESOAuthTokenrRepo.Save:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(localTrans);
        }
    }

    /// <summary>
    /// Deletes every row whose AuthToken equals the argument inside one transaction. It returns
    /// false when the delete, the commit or any step throws, with the reason recorded through
    /// SetErr.
    /// </summary>
    public bool Delete(string AuthToken)
    {
        bool localTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref localTrans);
            MainTable.SetFilter("AuthToken", AuthToken, "=", null);
            bool res = MainTable.Delete();
            if (!res)
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            res = CommitTrans(ref localTrans);
            return res;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESOAuthTokenrRepo.Delete:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(localTrans);
        }
    }

    /// <summary>
    /// Deletes every row whose AuthTokenExpireTime is earlier than a date-time function expression
    /// built for the connected DBMS type, so the database side does the comparison. The method
    /// returns nothing, and any failure is reported only through SetErr.
    /// </summary>
    public void SweepExpiredTokens()
    {
        bool localTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref localTrans);

            MainTable.SetFilter("AuthTokenExpireTime", SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, dba.DBMSType), "<", null, true);

            bool res = MainTable.Delete();
            if (!res)
            {
                SetErr(MainTable.ErrInfo);
                return;
            }
            res = CommitTrans(ref localTrans);
            return;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESOAuthTokenrRepo.SweepExpiredTokens:" + ex.Message, CESEnum_ErrType.Customed);
            return;
        }
        finally
        {
            EndTrans(localTrans);
        }
    }

}
