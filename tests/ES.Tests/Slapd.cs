using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using Novell.Directory.Ldap;

namespace ES_Tests
{
    /// <summary>
    /// An OpenLDAP server (Debian's slapd) for the directory tests of ES.Tests and ESSvr3.Tests (linked there), with
    /// its suffix and administrator.
    /// </summary>
    internal static class Slapd
    {
        internal const string Base = "dc=es,dc=test", Admin = "cn=admin,dc=es,dc=test", AdminPwd = "secret";

        internal static LdapEntry Entry(string dn, string classes, params string[] values)
        {
            LdapAttributeSet set = new LdapAttributeSet();
            set.Add(new LdapAttribute("objectClass", classes.Split(',')));
            foreach (string v in values)
            {
                int i = v.IndexOf('=');
                set.Add(new LdapAttribute(v.Substring(0, i), v.Substring(i + 1)));
            }
            return new LdapEntry(dn, set);
        }

        /// <summary>Adds the entries as the administrator.</summary>
        internal static void Add(int port, params LdapEntry[] entries)
        {
            LdapConnection conn = new LdapConnection();
            conn.Connect("127.0.0.1", port);
            conn.Bind(LdapConnection.Ldap_V3, Admin, AdminPwd);
            foreach (LdapEntry e in entries) conn.Add(e);
            try
            {
                conn.Disconnect();
            }
            catch (NullReferenceException)
            {
                // As in ESApi's SearchLdap: the library's Disconnect races its reader thread.
            }
        }

        /// <summary>slapd in the foreground with a directory of its own under dir, listening on 127.0.0.1 at a free port.</summary>
        internal static Process Start(string dir, out int port)
        {
            TcpListener free = new TcpListener(System.Net.IPAddress.Loopback, 0);
            free.Start();
            port = ((System.Net.IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            Directory.CreateDirectory(Path.Combine(dir, "db"));
            string conf = Path.Combine(dir, "slapd.conf");
            File.WriteAllText(conf, string.Join("\n", "include /etc/ldap/schema/core.schema", "include /etc/ldap/schema/cosine.schema",
                "include /etc/ldap/schema/inetorgperson.schema", "modulepath /usr/lib/ldap", "moduleload back_mdb", "database mdb",
                "suffix \"" + Base + "\"", "rootdn \"" + Admin + "\"", "rootpw " + AdminPwd, "directory " + Path.Combine(dir, "db"), ""));
            Process p = Process.Start(new ProcessStartInfo("/usr/sbin/slapd", "-d 0 -f " + conf + " -h ldap://127.0.0.1:" + port + "/")
            { UseShellExecute = false });
            for (int i = 0; i < 100; i++)
            {
                try
                {
                    using (new TcpClient("127.0.0.1", port)) return p;
                }
                catch (SocketException)
                {
                    Thread.Sleep(100);
                }
            }
            throw new Exception("slapd did not start on port " + port);
        }
    }
}
