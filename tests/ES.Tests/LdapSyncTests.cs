using System.Diagnostics;
using System.IO;
using CLDBCommon;
using Xunit;
using static ES_Tests.Slapd;

namespace ES_Tests
{
    /// <summary>
    /// The directory (LDAP) users that the user manager searches (ESHome.GetUsersFromLDSNew) and the LDAP sync task
    /// imports (ESSyncLdapRepo.LdapTimingSync), against an OpenLDAP server (Debian's slapd) started for the test.
    /// </summary>
    [Collection("ES database")]
    public class LdapSyncTests
    {
        private readonly EsDatabase db;

        public LdapSyncTests(EsDatabase db)
        {
            this.db = db;
        }

        [Fact]
        public void DirectoryUsersAreFoundByTheHomesSettingsAndImportedAsLdapUsers()
        {
            string dir = Path.Combine(Path.GetTempPath(), db.Unique("slapd"));
            Process slapd = Slapd.Start(dir, out int port);
            try
            {
                string zhang = db.Unique("zhang"), li = db.Unique("li");
                Slapd.Add(port, Entry(Base, "dcObject,organization", "dc=es", "o=es"),
                    Entry("uid=" + zhang + "," + Base, "inetOrgPerson", "uid=" + zhang, "cn=Zhang " + zhang, "sn=Zhang", "mail=" + zhang + "@es.test"),
                    Entry("uid=" + li + "," + Base, "inetOrgPerson", "uid=" + li, "cn=Li " + li, "sn=Li"));

                EsDatabase.Exec(db.Dba(), string.Format("update ES_HomeInfo set LdEnable = 1, LdHost = '127.0.0.1', LdPort = {0}, LdBaseDn = '{1}', "
                    + "LdBindDn = '{2}', LdPasswd = '{3}', LDUidFirst = 1, LDFilter = null", port, Base, Admin, AdminPwd));
                ESHomeRepo homes = new ESHomeRepo();
                homes.Connect(db.App, "", "");
                ESHome home = homes.GetOne(true);
                string err = "";
                string xml = home.GetUsersFromLDSNew(ref err, "(uid=" + li + ")");
                Assert.Equal("", err);
                Assert.Contains("DN=\"uid=" + li + "," + Base + "\"", xml);
                Assert.DoesNotContain(zhang, xml);

                home.LDPasswd = "wrong";
                Assert.Equal("", home.GetUsersFromLDSNew(ref err));
                Assert.NotEqual("", err);

                ESSyncLdapRepo sync = new ESSyncLdapRepo();
                sync.Connect(db.App, "", "");
                // The user manager's settings page saves the task with its schedule.
                ESSyncLdap task = sync.GetOne();
                task.HasSche = true;
                EsDatabase.Daily(task.Schedule);
                Assert.True(sync.Save(ref task), sync.ErrDescription);
                Assert.NotEqual(0, sync.GetOne().Id);
                Assert.True(sync.LdapTimingSync(task.Id, ref task), sync.ErrDescription);
                ESUserRepo users = new ESUserRepo();
                users.Connect(db.App, "", "");
                ESUser u = users.GetOne(zhang, CESEnum_KeyName.esByNo);
                Assert.NotNull(u);
                Assert.Equal("Zhang " + zhang, u.Name);
                Assert.Equal(zhang + "@es.test", u.Email);
                Assert.Equal("uid=" + zhang + "," + Base, u.LdDn);
                Assert.Equal(CommonLib.CESEnum_UserType.ldapUser, u.UType);
                Assert.NotNull(users.GetOne(li, CESEnum_KeyName.esByNo));
            }
            finally
            {
                slapd.Kill();
                slapd.WaitForExit(5000);
                EsDatabase.Exec(db.Dba(), "update ES_HomeInfo set LdEnable = 0, LdHost = null");
            }
        }
    }
}
