/*
 * Contract for opening an SMTP stream to a given host and port.
 */
namespace VelbeTra
{
    using System.Net.Sockets;
    using System.Net.Security;

    public interface ISmtpConnection
    {
        SmtpStream Connect(string host, int port);
    }
}
