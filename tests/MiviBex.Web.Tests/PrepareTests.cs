using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using Xunit;

namespace MiviBex.Web.Tests
{
    /// <summary>
    /// The BI tables, boards and pages over a prepared table: the sales table T_Sale (Region, Amount) and
    /// T_Region (Region, Manager), registered as data tables with their fields, each prepared as a BI table.
    /// </summary>
    [Collection("BI site")]
    public class PrepareTests
    {
        readonly BISite site;

        public PrepareTests(BISite site)
        {
            this.site = site;
            site.Sql("set search_path to " + BISite.AppDb + ";" +
                "create table if not exists T_Sale (Region varchar(20), Amount int); delete from T_Sale; insert into T_Sale values ('North', 10), ('North', 32), ('South', 5);" +
                "create table if not exists T_Region (Region varchar(20), Manager varchar(20)); delete from T_Region; insert into T_Region values ('North', 'Ann'), ('South', 'Bob');" +
                "delete from ES_DataTable where DtId in (7501, 7502); insert into ES_DataTable (DtId, DsId, DtName, RealName, State, IsView) values (7501, 0, 'T_Sale', 'T_Sale', 1, 0), (7502, 0, 'T_Region', 'T_Region', 1, 0);" +
                "delete from ES_DataField where FldId between 75000 and 75999; insert into ES_DataField (FldId, DtId, FldName, FldNo, BaseType, DataType) values (75011, 7501, 'Region', 1, 2, 'varchar(20)'), (75012, 7501, 'Amount', 2, 1, 'int'), (75021, 7502, 'Region', 1, 2, 'varchar(20)'), (75022, 7502, 'Manager', 2, 2, 'varchar(20)');" +
                "delete from ES_BITable where TableId in (7511, 7512); insert into ES_BITable (TableId, TableName, ClassId, BuiltIn, DtId, ObjId, DataView, CreateUserId) values (7511, 'T_Sale', 0, 0, 7501, 0, 'SELECT T_Sale.Region,T_Sale.Amount FROM T_Sale', 1), (7512, 'T_Region', 0, 10, 7502, 0, 'SELECT T_Region.Region,T_Region.Manager FROM T_Region', 1);" +
                "delete from ES_BITableField where TableId in (7511, 7512); insert into ES_BITableField (TableFldId, TableId, FldId, OrderNum) values (75111, 7511, 75011, 1), (75112, 7511, 75012, 2), (75121, 7512, 75021, 1), (75122, 7512, 75022, 2);" +
                "insert into ES_BIDashBoard (ObjId, BoardName, ClassId, Status) values (7531, 'Sales by region', 0, 1) on conflict do nothing;" +
                "delete from ES_BIAnalyseFld where CId = 7532; delete from ES_BIComponent where CId in (7532, 7533);" +
                "insert into ES_BIComponent (CId, TableId, ObjId, Title, Type, ChartType) values (7532, 7511, 7531, 'Sales', 2, 4);" +
                "insert into ES_BIComponent (CId, TableId, ObjId, Title, Type, FilterType, FilterTableId, FilterTableFldIds) values (7533, 0, 7531, 'Amount', 4, 4, 7511, '75112');");
        }

        static string Post(HttpClient c, string url, params string[] kv)
        {
            var d = new List<KeyValuePair<string, string>>();
            for (int i = 0; i < kv.Length; i += 2) d.Add(new KeyValuePair<string, string>(kv[i], kv[i + 1]));
            return c.PostAsync(url, new FormUrlEncodedContent(d)).Result.Content.ReadAsStringAsync().Result;
        }

        /// <summary>The designer lays the component out as a bar chart over the regions of the sales.</summary>
        static void Layout(HttpClient c)
        {
            string component = "{\"ChartType\":4,\"Title\":\"Sales\",\"TableId\":7511,\"AnalyseFldList\":[{\"CId\":7532,\"TableFldId\":75111,\"Axis\":1,\"Status\":1}]}";
            var layout = c.PostAsync("Analysis/LoadCLayOut", new FormUrlEncodedContent(new Dictionary<string, string> { { "cid", "7532" }, { "Component", component } })).Result;
            Assert.Equal(HttpStatusCode.OK, layout.StatusCode);
        }

        [Fact]
        public void BITableIsCopiedAndDeleted()
        {
            using (var c = WebTests.SignedIn(site))
            {
                var copy = JObject.Parse(Post(c, "api/PrePare/CopyBITable", "tableId", "7511"))["data"];
                int id = (int)copy["tableId"];
                Assert.Equal(2L, site.Sql("select count(*) from " + BISite.AppDb + ".ES_BITableField where TableId = " + id));
                Assert.Equal("T_Sale_", site.Sql("select substr(TableName, 1, 7) from " + BISite.AppDb + ".ES_BITable where TableId = " + id));
                Assert.Equal("true", Post(c, "api/PrePare/DelTable", "tableId", id.ToString()));
                Assert.Equal(0L, site.Sql("select count(*) from " + BISite.AppDb + ".ES_BITable where TableId = " + id));
            }
        }

        [Fact]
        public void ChartShowsThePreparedTablesData()
        {
            using (var c = WebTests.SignedIn(site))
            {
                Layout(c);
                string chart = c.GetStringAsync("Analysis/LoadCEChart?cid=7532").Result;
                Assert.Contains("North", chart);
                Assert.Contains("South", chart);
                chart = c.GetStringAsync("Analysis/LoadCEChart?cid=7532&filterWhere=" + Uri.EscapeDataString("[{\"CId\":7533,\"Value\":\"32\"}]")).Result;
                Assert.Contains("North", chart);
                Assert.DoesNotContain("South", chart);
            }
        }

        /// <summary>A drill on a region's bar narrows the chart to that region and steps to the drill's next level.</summary>
        [Fact]
        public void ChartDrillsDownToTheNextLevel()
        {
            site.Sql("set search_path to " + BISite.AppDb + "; delete from ES_BIAnalyseDrill where CId = 7534; delete from ES_BIAnalyseFld where CId = 7534; delete from ES_BIComponent where CId = 7534;" +
                "insert into ES_BIComponent (CId, TableId, ObjId, Title, Type, ChartType) values (7534, 7512, 7531, 'Managers', 2, 4);" +
                "insert into ES_BIAnalyseDrill (DrillId, CId, Name, Type, Level1TableFldId, Level2TableFldId) values (7535, 7534, 'Region', 1, 75121, 75122);");
            using (var c = WebTests.SignedIn(site))
            {
                string component = "{\"ChartType\":4,\"Title\":\"Managers\",\"TableId\":7512,\"AnalyseFldList\":[{\"CId\":7534,\"TableFldId\":75121,\"Axis\":1,\"DrillId\":7535,\"Status\":1}]}";
                Assert.Equal(HttpStatusCode.OK, c.PostAsync("Analysis/LoadCLayOut", new FormUrlEncodedContent(new Dictionary<string, string> { { "cid", "7534" }, { "Component", component } })).Result.StatusCode);
                string chart = c.GetStringAsync("Analysis/LoadCEChart?cid=7534&drillData=" + Uri.EscapeDataString("{\"DrillId\":7535,\"Level\":1,\"DrillParams\":[{\"TFid\":75121,\"TFName\":\"Region\",\"TFValue\":\"North\"}]}")).Result;
                Assert.Contains("Ann", chart);
                Assert.DoesNotContain("Bob", chart);
            }
        }

        [Fact]
        public void BoardIsExportedToPdfWithItsWatermark()
        {
            using (var c = WebTests.SignedIn(site))
            {
                Assert.Equal("true", Post(c, "api/Manage/UpdateWaterMark", "WaterMark", "{\"Id\":1,\"WaterWord\":\"CONFIDENTIAL\",\"FontFamily\":4,\"FontStyle\":1,\"FontSize\":20,\"Position\":3,\"Color\":\"#ff0000\"}"));
                Assert.Contains("CONFIDENTIAL", (string)site.Sql("select F_WaterMarkContent from " + BISite.AppDb + ".ES_BIWaterMark where F_Id = 1"));
                var png = new System.Drawing.Bitmap(200, 100);
                var ms = new MemoryStream();
                png.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                var res = c.PostAsync("api/Home/ExportBoard?objId=7531&type=pdf", new FormUrlEncodedContent(new Dictionary<string, string> { { "base64Info", "data:image/png;base64," + Convert.ToBase64String(ms.ToArray()) } })).Result;
                Assert.Equal(HttpStatusCode.OK, res.StatusCode);
                string pdf = System.Text.Encoding.ASCII.GetString(res.Content.ReadAsByteArrayAsync().Result);
                Assert.StartsWith("%PDF", pdf);
                Assert.Contains("/Image", pdf);
            }
        }

        /// <summary>
        /// Data preparation places the source tables as nodes of a new BI table, each under its own id. (Relating,
        /// filtering and calculating over the nodes stop at ES_BITableBLL.GenSQLTxt: see the README.)
        /// </summary>
        [Fact]
        public void SourceTablesArePlacedInDataPreparation()
        {
            using (var c = WebTests.SignedIn(site))
            {
                string p = JObject.Parse(Post(c, "api/PrePare/CreateBITable", "ClassId", "0"))["data"]["tableId"].ToString();
                try
                {
                    var node = JObject.Parse(Post(c, "api/PrePare/AddReNode", "tableId", p, "addTableId", "7511", "margin", "10,10"))["data"]["model"];
                    Assert.Equal("T_Sale", (string)node["NodeTable"]["TableName"]);
                    int n2 = (int)JObject.Parse(Post(c, "api/PrePare/AddReNode", "tableId", p, "addTableId", "7512", "margin", "10,200"))["data"]["model"]["NodeId"];
                    Assert.Equal(n2, site.Sql("select NodeId from " + BISite.AppDb + ".ES_BITableReNode where TableId = " + p + " and NodeTableId = 7512"));
                    Assert.NotEqual((int)node["NodeId"], n2);
                }
                finally
                {
                    site.Sql("delete from " + BISite.AppDb + ".ES_BITable where TableId = " + p + "; delete from " + BISite.AppDb + ".ES_BITableReNode where TableId = " + p);
                }
            }
        }

        /// <summary>Each page that the menus, links and redirects open renders its view.</summary>
        [Fact]
        public void EachPageRenders()
        {
            string[] pages = File.ReadAllLines(Path.Combine(site.Root, "tests", "MiviBex.Web.Tests", "pages.txt")).Where(l => l.Trim() != "").ToArray();
            var failed = new List<string>();
            using (var c = WebTests.SignedIn(site))
            {
                Layout(c);
                string afid = site.Sql("select min(AFId) from " + BISite.AppDb + ".ES_BIAnalyseFld where CId = 7532 and Status = 1").ToString();
                foreach (string page in pages)
                {
                    var res = c.GetAsync(page.Replace("{afid}", afid)).Result;
                    string body = res.Content.ReadAsStringAsync().Result;
                    if (res.StatusCode != HttpStatusCode.OK || body.Contains("Server Error") || body.Contains("R65521"))
                        failed.Add(page.Split('?')[0] + " " + (int)res.StatusCode + " " + System.Text.RegularExpressions.Regex.Match(body, @"\w+Exception[\s\S]{0,2500}").Value);
                }
            }
            Assert.True(failed.Count == 0, string.Join("\n", failed));
        }
    }
}
