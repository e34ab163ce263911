using System.Linq;
using MiviBex.Model;
using Xunit;

namespace MiviBex.DAL.Tests
{
    /// <summary>
    /// The data access of the BI tables as the BLL calls it, on PostgreSQL through DBWrapper's
    /// PostgreSQL branch.
    /// </summary>
    public class DALTests : IClassFixture<BIDatabase>
    {
        readonly BIDatabase db;

        public DALTests(BIDatabase db)
        {
            this.db = db;
        }

        [Fact]
        public void ThemesAreAddedAppliedAndDeleted()
        {
            var blue = ES_BIThemeModel.Init();
            blue.ThemeName = "Blue";
            blue.IsSys = true;
            var grey = ES_BIThemeModel.Init();
            grey.ThemeName = "Grey";
            ES_BIThemeDAL.Add(blue, db.DbName);
            ES_BIThemeDAL.Add(grey, db.DbName);

            var themes = ES_BIThemeDAL.GetList(null, db.DbName);
            Assert.Equal(new[] { "Blue", "Grey" }, themes.Select(t => t.ThemeName).OrderBy(n => n).ToArray());
            Assert.True(themes.Single(t => t.ThemeName == "Blue").IsSys);

            int greyId = themes.Single(t => t.ThemeName == "Grey").ThemeId;
            Assert.Equal(1, ES_BIThemeDAL.ApplyTheme(greyId, db.DbName));
            var current = ES_BIThemeDAL.Get(new ES_BIThemeModel { IsDefault = 1 }, db.DbName);
            Assert.Equal("Grey", current.ThemeName);
            Assert.Equal("#666666", current.LeftNavStyle);

            Assert.Equal(1, ES_BIThemeDAL.Delete(greyId, db.DbName));
            Assert.Null(ES_BIThemeDAL.Get(greyId, db.DbName));
        }

        [Fact]
        public void LogicTableListsItsFieldPairsWithTheirNames()
        {
            db.Exec("insert into ES_BITable(TableId,TableName) values (101,'Orders'),(102,'Customers');" +
                    "insert into ES_BITableField(TableFldId,TableId,Rename) values (201,101,'CustNo'),(202,102,'No');");

            int logicId = ES_BITableLogicDAL.Add(new ES_BITableLogicModel { TableId = 100, SrcTableId = 101, DesTableId = 102 }, db.DbName);
            Assert.True(logicId > 0);
            ES_BITableLogicFldDAL.Add(new ES_BITableLogicFldModel { LogicId = logicId, SrcTableFldId = 201, DesTableFldId = 202 }, db.DbName);
            int bare = ES_BITableLogicDAL.Add(new ES_BITableLogicModel { TableId = 100, SrcTableId = 102, DesTableId = 101 }, db.DbName);

            var logics = ES_BITableLogicDAL.GetList(new ES_BITableLogicModel { TableId = 100 }, db.DbName);
            Assert.Equal(2, logics.Count);
            var logic = logics.Single(l => l.LogicId == logicId);
            Assert.Equal("Orders", logic.SrcTableName);
            Assert.Equal("Customers", logic.DesTableName);
            var pair = Assert.Single(logic.FldList);
            Assert.Equal("CustNo", pair.SrcTableFldName);
            Assert.Equal("No", pair.DesTableFldName);
            Assert.Empty(logics.Single(l => l.LogicId == bare).FldList);

            Assert.Equal(102, ES_BITableLogicDAL.Get(new ES_BITableLogicModel { LogicId = bare }, db.DbName).SrcTableId);
        }

        [Fact]
        public void GeoMatchesOfAFieldCarryTheGeoAndItsParent()
        {
            db.Exec("insert into ES_BIGeo(GeoId,GeoName,ParentGeoId) values (1,'Province A',0),(2,'City B',1);");

            Assert.Equal(301, ES_BITableGeoMatchDAL.Add(new ES_BITableGeoMatchModel { TableFldId = 301, UserGeoName = "B city", GeoId = 2 }, db.DbName));
            ES_BITableGeoMatchDAL.Add(new ES_BITableGeoMatchModel { TableFldId = 302, UserGeoName = "A", GeoId = 1 }, db.DbName);

            var match = Assert.Single(ES_BITableGeoMatchDAL.GetList(new ES_BITableGeoMatchModel { TableFldId = 301 }, db.DbName));
            Assert.Equal("B city", match.UserGeoName);
            Assert.Equal("City B", match.GeoName);
            Assert.Equal(1, match.ParentGeoId);
            Assert.Equal("Province A", match.ParentGeoName);
        }

        [Fact]
        public void DataSourcesAreListedAndFoundById()
        {
            db.Exec("insert into ES_DataSource(DsId,DsName,DsType,DbmsType,DataSrc,Port,Db) values (7,'Sales',1,12,'127.0.0.1',5432,'sales'),(8,'Stock',1,12,'127.0.0.1',5432,'stock');");

            Assert.Equal(new[] { "Sales", "Stock" }, ES_DataSourceDAL.GetList(db.DbName).Select(d => d.DsName).OrderBy(n => n).ToArray());
            var ds = ES_DataSourceDAL.Get(new ES_DataSourceModel { DsId = 8 }, db.DbName);
            Assert.Equal("stock", ds.Db);
            Assert.Equal(5432, ds.Port);
        }

        [Fact]
        public void AFilterOfAComponentIsSavedChangedAndDeleted()
        {
            var filter = new ES_BIAnalyseFilterModel { CId = 41, FilterCond = "Amount > 10", RuleSpec = "{}" };
            Assert.Equal(100, ES_BIAnalyseFilterDAL.Add(filter, db.DbName).status);
            Assert.Equal(101, ES_BIAnalyseFilterDAL.Add(filter, db.DbName).status);

            filter.FilterCond = "Amount > 20";
            Assert.Equal(100, ES_BIAnalyseFilterDAL.Update(filter, db.DbName).status);
            Assert.Equal("Amount > 20", ES_BIAnalyseFilterDAL.Get(41, db.DbName).FilterCond);
            Assert.Equal(101, ES_BIAnalyseFilterDAL.Update(new ES_BIAnalyseFilterModel { CId = 42, FilterCond = "x", RuleSpec = "" }, db.DbName).status);

            Assert.Equal(1, ES_BIAnalyseFilterDAL.DeleteByCId(41, db.DbName));
            Assert.Null(ES_BIAnalyseFilterDAL.Get(41, db.DbName));
        }
    }
}
