using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// The upload size rule the forms check a file against (ESHome.CheckFileLimit, as the mobile form's upload reads
    /// the home from ESHomeRepo): a limit in bytes, K or KB, M or MB; a link field without one takes the home's AttLimit.
    /// </summary>
    [Collection("ES database")]
    public class FileLimitTests
    {
        private readonly EsDatabase db;

        public FileLimitTests(EsDatabase db)
        {
            this.db = db;
        }

        [Fact]
        public void AFileIsCheckedAgainstItsLimitWithTheLimitsUnit()
        {
            ESHomeRepo homes = new ESHomeRepo();
            homes.Connect(db.App, "", "");
            ESHome home = homes.GetOne(true);

            Assert.True(home.CheckFileLimit(1024, "pic", "1KB"));
            Assert.False(home.CheckFileLimit(1025, "pic", "1KB"));
            Assert.NotEqual(0, home.ErrNumber);
            Assert.True(home.CheckFileLimit(2 * 1024 * 1024, "pic", "2m"));
            Assert.False(home.CheckFileLimit(2 * 1024 * 1024 + 1, "pic", "2M"));
            Assert.True(home.CheckFileLimit(int.MaxValue, "pic", ""));

            home.AttLimit = "10";
            Assert.False(home.CheckFileLimit(11, "Link", ""));
            Assert.True(home.CheckFileLimit(11, "pic", ""));
        }
    }
}
