/*
 * Declares opening an SmtpStream to a host and port, and lists three socket security modes.
 */
namespace ESBasic.Mail
{
    public interface ISmtpConnection
    {
        SmtpStream Connect(string host, int port);
    }

    public enum SecureSocketOptions
    {
        None,
        SslOnConnect,
        StartTls,
    }
}
