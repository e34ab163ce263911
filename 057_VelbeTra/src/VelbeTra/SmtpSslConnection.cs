/*
 * Partial ISmtpConnection implementation holding one static certificate validation callback shared
 * by every instance.
 */
namespace VelbeTra
{
    using System.Net.Sockets;
    using System.Net.Security;

    public partial class SmtpSslConnection : ISmtpConnection
    {
        private static RemoteCertificateValidationCallback certificateValidationCallback;
    }
}
