/*
 * Holds SMTP connection settings (host, port and an SSL flag) in ESSmtpClient, and pairs a stream
 * with a socket in SmtpStream. The only computed member is UseStartTls, which is derived from
 * EnableSSL and Port. The connection and stream members are private and hold whatever is assigned
 * to them.
 */
using System.Net.Mail;
using System.Net.Sockets;
using System.Net.Security;
using System.Security;
using System.Security.Authentication;

namespace ESSmn3
{
    /// <summary>
    /// 发送邮件的客户端
    /// </summary>
    public class ESSmtpClient
    {
        private ISmtpConnection connection;
        private SmtpStream smtpStream;
        /// <summary>
        /// Host starts as null and Port as -1, which is outside the TCP port range of 0 to 65535.
        /// </summary>
        private string host = null;
        private int port = -1;
        private bool enableSSL = false;
                
        private ISmtpConnection Connection
        {
            get { return connection; }
            set { connection = value; }
        }
        private SmtpStream SmtpStream
        {
            get { return smtpStream; }
            set { smtpStream = value; }
        }
               

        public string Host
        {
            get { return host; }
            set { host = value; }
        }
        public int Port
        {
            get { return port; }
            set { port = value; }
        }
        public bool EnableSSL
        {
            get { return enableSSL; }
            set { enableSSL = value; }
        }

        /// <summary>
        /// True only when SSL is enabled and the port is not 465. With EnableSSL set, port 587
        /// gives true, port 465 gives false, and the default port -1 also gives true. When
        /// EnableSSL is false, the result is always false.
        /// </summary>
        public bool UseStartTls
        {
            get { return enableSSL && port != 465; }
        }
    

    }
    /// <summary>
    /// socket托管流
    /// </summary>
    public class SmtpStream
    {
        private System.IO.Stream inner;

        /// <summary>
        /// The Stream setter is internal and the Socket setter is private, so code outside this
        /// assembly can read both but set neither.
        /// </summary>
        public System.IO.Stream Stream
        {
            get { return inner; }
            internal set { inner = value; }
        }

        private Socket socket;
        public Socket Socket
        {
            get { return socket; }
            private set { socket = value; }
        }


    }

}
