using CLDBCommon;
using Xunit;

namespace ES_Tests
{
    /// <summary>Saving and reading a user (ESUserRepo), and the password rules the save applies (ES_GlobalSafe).</summary>
    [Collection("ES database")]
    public class UserTests
    {
        private readonly EsDatabase db;

        public UserTests(EsDatabase db)
        {
            this.db = db;
        }

        [Fact]
        public void SavedUserIsReadBackByLoginWithItsPassword()
        {
            ESUser u = db.NewUser("Pw-12345");
            Assert.NotEqual(0, u.Id);

            ESUserRepo repo = new ESUserRepo();
            repo.Connect(db.App, "", "");
            ESUser read = repo.GetOne(u.Login, CESEnum_KeyName.esByNo);
            Assert.NotNull(read);
            Assert.Equal(u.Id, read.Id);
            Assert.Equal(u.Name, read.Name);
            Assert.Equal(1, read.DeptId);
            Assert.True(repo.CheckPwd1(u.Login, "Pw-12345"), repo.ErrDescription);
            Assert.False(repo.CheckPwd1(u.Login, "Pw-54321"));

            read.Name = "Renamed " + u.Login;
            Assert.True(repo.Save(ref read), repo.ErrDescription);
            Assert.Equal(read.Name, repo.GetOne(u.Id).Name);
        }

        [Fact]
        public void AMemberOfTheAdministratorsRoleIsAnAdministratorAndDesignerAndAnotherUserIsNeither()
        {
            ESUser admin = db.NewUserInRole("Pw-12345", "Administrators");
            ESUser other = db.NewUser("Pw-12345");

            ESUserRepo repo = new ESUserRepo();
            repo.Connect(db.App, "", "");
            ESUser read = repo.GetOne(admin.Id, null, true);
            Assert.True(read.IsAdministrator);
            Assert.True(read.IsDesigner);
            read = repo.GetOne(other.Id, null, true);
            Assert.False(read.IsAdministrator);
            Assert.False(read.IsDesigner);
        }

        [Fact]
        public void PasswordShorterThanTheGlobalMinimumIsNotSaved()
        {
            EsDatabase.Exec(db.Dba(), "update ES_GlobalSafe set PwdMinLen = 8 where Id = 1");
            try
            {
                ESUserRepo repo = new ESUserRepo();
                repo.Connect(db.App, "", "");
                ESUser u = new ESUser();
                u.Login = db.Unique("short");
                u.Name = u.Login;
                u.Pwd = "Pw-1";
                Assert.False(repo.Save(ref u));
                Assert.Null(repo.GetOne(u.Login, CESEnum_KeyName.esByNo));
            }
            finally
            {
                EsDatabase.Exec(db.Dba(), "update ES_GlobalSafe set PwdMinLen = 0 where Id = 1");
            }
        }
    }
}
