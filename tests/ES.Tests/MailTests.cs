using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

namespace ES_Tests
{
    /// <summary>Mail as the mail queue (ESMailQ) sends it through ESSmtpClient, to an SMTP server on this machine.</summary>
    public class MailTests
    {
        [Fact]
        public void MailToTwoRecipientsIsSentAsOneWellFormedMessage()
        {
            TcpListener server = new TcpListener(IPAddress.Loopback, 0);
            server.Start();
            string data = null;
            Thread t = new Thread(() =>
            {
                using (TcpClient c = server.AcceptTcpClient())
                {
                    NetworkStream s = c.GetStream();
                    StreamReader r = new StreamReader(s, Encoding.ASCII);
                    Action<string> say = x => { byte[] b = Encoding.ASCII.GetBytes(x); s.Write(b, 0, b.Length); };
                    say("220 test\r\n");
                    for (string line; (line = r.ReadLine()) != null; )
                    {
                        // The EHLO reply has two lines, and the second comes a moment later.
                        if (line.StartsWith("EHLO")) { say("250-test\r\n"); Thread.Sleep(300); say("250 SIZE 1000000\r\n"); }
                        else if (line == "DATA")
                        {
                            say("354 go on\r\n");
                            StringBuilder m = new StringBuilder();
                            for (string l; (l = r.ReadLine()) != "."; ) m.Append(l).Append('\n');
                            data = m.ToString();
                            say("250 queued\r\n");
                        }
                        else if (line == "QUIT") { say("221 bye\r\n"); break; }
                        else say("250 ok\r\n");
                    }
                }
            }) { IsBackground = true };
            t.Start();
            ESSmtpClient sc = new ESSmtpClient();
            sc.Host = "127.0.0.1";
            sc.Port = ((IPEndPoint)server.LocalEndpoint).Port;
            ESMailMessage mail = new ESMailMessage();
            mail.From = "es@example.com";
            mail.NickName = "ES";
            mail.To = "a@example.com,b@example.com";
            mail.Subject = "Report";
            mail.Body = new string('x', 1000);
            sc.Connect();
            sc.Send(mail);
            sc.Close();
            t.Join(10000);
            server.Stop();

            string headers = data.Substring(0, data.IndexOf("\n\n"));
            Assert.Single(Regex.Matches(headers, "^To:", RegexOptions.Multiline));
            Assert.Contains(" <b@example.com>", headers);
            Assert.DoesNotContain("base64", headers);
            Assert.All(data.Split('\n'), l => Assert.True(l.Length <= 998, l));
        }
    }
}
