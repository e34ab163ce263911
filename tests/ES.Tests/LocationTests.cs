using System.Collections.Generic;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// The locations recorded for cases' location fields (ES_CaseLocation), as the mobile form reads them: all of a
    /// case's, and one field's over a list of cases.
    /// </summary>
    [Collection("ES database")]
    public class LocationTests
    {
        private readonly EsDatabase db;

        public LocationTests(EsDatabase db)
        {
            this.db = db;
        }

        private void Record(string rcId, int rtfId, int rowIndex, string name, double lat)
        {
            EsDatabase.Exec(db.Dba(), string.Format(System.Globalization.CultureInfo.InvariantCulture,
                "insert into ES_CaseLocation (RcId,RtfId,RowIndex,Name,Address,Latitude,Longitude,RealLatitude,RealLongitude) values ('{0}',{1},{2},'{3}','',{4},121.5,0,0)",
                rcId, rtfId, rowIndex, name, lat));
        }

        [Fact]
        public void CaseLocationsKeepTheirFieldAndRowAndAFieldsAreReadByCase()
        {
            string a = db.Unique("A"), b = db.Unique("B"), other = db.Unique("C");
            Record(a, 7, 0, "a0", 31.1);
            Record(a, 7, 1, "a1", 31.2);
            Record(a, 8, 0, "a-other-field", 31.3);
            Record(b, 7, 0, "b0", 30.0);
            Record(other, 7, 0, "not asked", 29.0);

            ESLocationRepo repo = new ESLocationRepo();
            repo.Connect(db.App, "", "");

            List<ESLocation> ofA = repo.GetLocations(a);
            Assert.Equal(3, ofA.Count);
            ESLocation row1 = ofA.Find(x => x.RtfId == 7 && x.RowIndex == 1);
            Assert.Equal("a1", row1.Name);
            Assert.Equal(31.2, row1.Latitude, 6);

            Dictionary<string, ESLocation> byCase = repo.GetLocations(a + "," + b, 7);
            Assert.Equal(2, byCase.Count);
            Assert.Equal("a0", byCase[a].Name);
            Assert.Equal("b0", byCase[b].Name);
            Assert.Empty(repo.GetLocations("", 7));
        }
    }
}
