/*
 * Partial ISmtpConnection implementation whose certificate validation callback is static, so all
 * instances share it.
 */
namespace VelbeTra
{
    using System.Net.Sockets;
    using System.Net.Security;

    public partial class SmtpStartTlsConnection : ISmtpConnection
    {
        private static RemoteCertificateValidationCallback certificateValidationCallback;
    }
}
