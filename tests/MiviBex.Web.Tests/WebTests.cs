using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using ES_Pub_Functions;
using ESBasic.BO;
using MiviBex.Model;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace MiviBex.Web.Tests
{
    /// <summary>One test a job, each through the site's own controllers as a browser reaches them.</summary>
    [Collection("BI site")]
    public class WebTests
    {
        readonly BISite site;

        public WebTests(BISite site)
        {
            this.site = site;
        }

        static FormUrlEncodedContent Form(params string[] kv)
        {
            var d = new List<KeyValuePair<string, string>>();
            for (int i = 0; i < kv.Length; i += 2) d.Add(new KeyValuePair<string, string>(kv[i], kv[i + 1]));
            return new FormUrlEncodedContent(d);
        }

        static string Post(HttpClient c, string url, params string[] kv)
        {
            return c.PostAsync(url, Form(kv)).Result.Content.ReadAsStringAsync().Result;
        }

        /// <summary>
        /// A client behind the login, which the licence check refuses here: the test opens the user's ES
        /// session (ESSessionRepo.BeginOne) and writes the session file that a login leaves for its ASP.NET
        /// session (~/UpFiles/Temp/user_&lt;session id&gt;).
        /// </summary>
        HttpClient LoggedIn(out string esSesId)
        {
            var cookies = new CookieContainer();
            var c = site.Client(cookies);
            c.GetAsync("api/VCode/GetVCode").Wait();
            string sid = cookies.GetCookies(c.BaseAddress)["ASP.NET_SessionId"].Value;
            var m = new ES_SesLogModel { AuthTokenExpire = DateTime.Now.AddHours(1), Conn = site.App };
            m.AppId = BISite.AppId;
            m.UserId = 1;
            m.UserName = "admin";
            m.Db = BISite.AppDb;
            var sessions = new ESSessionRepo();
            sessions.Connect(site.App, "ESSystem");
            esSesId = sessions.BeginOne(m);
            var conn = m.Conn;
            conn.loginInfo.sesId = esSesId;
            m.Conn = conn;
            string dir = Path.Combine(site.Site, "UpFiles", "Temp");
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "user_" + sid), JsonConvert.SerializeObject(m));
            return c;
        }

        HttpClient LoggedIn()
        {
            string esSesId;
            return LoggedIn(out esSesId);
        }

        /// <summary>A client of the site behind the login (see LoggedIn).</summary>
        public static HttpClient SignedIn(BISite site)
        {
            return new WebTests(site).LoggedIn();
        }

        [Fact]
        public void CaptchaIsAnImage()
        {
            using (var c = site.Client())
            {
                var r = c.GetAsync("api/VCode/GetVCode").Result;
                Assert.Equal("image/jpeg", r.Content.Headers.ContentType.MediaType);
                using (var img = Image.FromStream(r.Content.ReadAsStreamAsync().Result))
                    Assert.True(img.Width > 0);
            }
        }

        [Fact]
        public void LoginIsRefusedByTheLicenceCheck()
        {
            using (var c = site.Client())
            {
                var ret = JObject.Parse(Post(c, "api/Account/Login", "db", BISite.AppDb, "loginName", "admin", "pwd", "x"));
                string serverVersion;
                var check = new CoESDBWrapperLib_x64.cESDBWrapperRegClass();
                check.RegVerLogin("", BISite.AppDb, "", out serverVersion);
                Assert.Equal(134, (int)ret["status"]);
                Assert.Contains(check.errDescription, (string)ret["msg"]);
            }
        }

        /// <summary>A page behind the login sends a client without one to the login message, also when its query names the login.</summary>
        [Fact]
        public void PageBehindTheLoginSendsToTheLoginMessage()
        {
            using (var c = site.Client())
            {
                string page = c.GetStringAsync("Home/Step?ReturnUrl=" + Uri.EscapeDataString("/Account/Login")).Result;
                string msg = System.Text.RegularExpressions.Regex.Match(page, "href='([^']+)'").Groups[1].Value;
                Assert.StartsWith("../Help/Msg", msg);
                Assert.Contains("id=\"msg\"", c.GetStringAsync(new Uri(new Uri(c.BaseAddress, "Home/Step"), msg)).Result);
            }
        }

        [Fact]
        public void SharedBoardOpensByItsLink()
        {
            site.Sql("set search_path to " + BISite.AppDb + "; insert into ES_BIDashBoard (ObjId, BoardName, SharePublish) values (7001, 'Sales', 1), (7002, 'Costs', 0);" +
                "insert into ES_BIComponent (CId, ObjId, Title, ChartType) values (70011, 7001, 'Revenue', 4)");
            using (var c = site.Client())
            {
                string page = c.GetStringAsync("Home/Share?key=" + Uri.EscapeDataString(DBHelper.EncryptSM4("boardId=7001&appId=" + BISite.AppId))).Result;
                Assert.Contains("Sales", page);
                Assert.Contains("Revenue", page);
                page = c.GetStringAsync("Home/Share?key=" + Uri.EscapeDataString(DBHelper.EncryptSM4("boardId=7002&appId=" + BISite.AppId))).Result;
                Assert.DoesNotContain("Costs", page);
            }
        }

        [Fact]
        public void SettingOfTheSiteIsSaved()
        {
            using (var c = LoggedIn())
            {
                Assert.Equal("true", Post(c, "api/Manage/UpdateSetting", "Title", "Board room", "FontColor", "#123456", "FontSize", "16px"));
                string saved = File.ReadAllText(Path.Combine(site.Site, "App_Data", "BISetting.xml"));
                Assert.Contains("Board room", saved);
                Assert.Contains("#123456", saved);
            }
        }

        [Fact]
        public void SetupSavesTheSettingsAndInitBISyncsTheObjects()
        {
            site.Sql("set search_path to " + BISite.AppDb + "; insert into ES_TmpClass (ClassId, SuperId, ClassName) values (71, 0, 'Sales');" +
                "insert into ES_BO (ObjId, ObjName, ObjType, ClassId) values (7101, 'Orders', 1, 71);" +
                "insert into ES_DataTable (DtId, DsId, DtName, State, IsView) values (7102, 0, 'T_Order', 1, 0);" +
                "insert into ES_DataField (FldId, DtId, FldName, FldNo, BaseType) values (7103, 7102, 'Amount', 1, 1)");
            using (var c = site.Client())
            {
                Assert.Equal("true", Post(c, "api/Setup/Index", "SetDB", "1", "DBProduct", "12", "DBServer", "127.0.0.1", "DBPort", "5432", "DBUser", "postgres", "DBUserPwd", "postgres", "Server", "127.0.0.1", "Port", "7777", "PageSize", "20"));
                Assert.Contains("key=\"PageSize\" value=\"20\"", File.ReadAllText(Path.Combine(site.Site, "AppSettings.config")));
                Assert.Equal("true", Post(c, "api/Setup/InitBI"));
                Assert.Equal("Orders", site.Sql("select TableName from " + BISite.AppDb + ".ES_BITable where ObjId = 7101"));
            }
        }

        /// <summary>InitBI run again finds the report tables of the first run and adds no second one.</summary>
        [Fact]
        public void InitBIRunAgainKeepsOneReportTableAPiece()
        {
            site.Sql("set search_path to " + BISite.AppDb + "; insert into ES_TmpClass (ClassId, SuperId, ClassName) values (7701, 0, 'Stock');" +
                "insert into ES_BO (ObjId, ObjName, ObjType, ClassId) values (7702, 'Goods', 1, 7701);" +
                "insert into ES_DataTable (DtId, DsId, DtName, State, IsView) values (7703, 0, 'T_Goods', 1, 0);" +
                "insert into ES_DataField (FldId, DtId, FldName, FldNo, BaseType) values (7704, 7703, 'Qty', 1, 1)");
            using (var c = site.Client())
            {
                Assert.Equal("true", Post(c, "api/Setup/InitBI"));
                Assert.Equal("true", Post(c, "api/Setup/InitBI"));
                Assert.Equal(1L, site.Sql("select count(*) from " + BISite.AppDb + ".ES_BITable where DtId = 7703"));
                Assert.Equal(1L, site.Sql("select count(*) from " + BISite.AppDb + ".ES_BITable where ObjId = 7702"));
            }
        }

        [Fact]
        public void FoldersDataSourcesAndThemesAreKept()
        {
            using (var c = LoggedIn())
            {
                string ds = JsonConvert.SerializeObject(new ES_DataSourceModel { DsName = "Warehouse", DsType = 1, DbmsType = 12, DataSrc = "127.0.0.1", Port = 5432, UId = "postgres", Pwd = "postgres", Db = "esmasterdb" });
                var ret = JObject.Parse(Post(c, "api/Manage/DSource", "dataSource", ds));
                Assert.True((int)ret["status"] == 200, ret.ToString());
                Assert.Equal("Warehouse", site.Sql("select DsName from " + BISite.AppDb + ".ES_DataSource where DsId = " + ret["data"]["id"]));
                int folder = (int)JObject.Parse(Post(c, "api/Manage/Folder", "ClassName", "Finance", "PId", "0"))["data"]["id"];
                Assert.Equal("Finance", site.Sql("select ClassName from " + BISite.AppDb + ".ES_TmpClass where ClassId = " + folder));
                Assert.Equal("true", Post(c, "api/Manage/SaveTheme", "ThemeName", "Dusk", "TopStyle", "dark", "ComponentBorderWidth", "2"));
                var id = site.Sql("select ThemeId from " + BISite.AppDb + ".ES_BITheme where ThemeName = 'Dusk'");
                Assert.Equal("true", Post(c, "api/Manage/ApplyTheme", "themeId", id.ToString()));
                Assert.Equal("Dusk", site.Sql("select ThemeName from " + BISite.AppDb + ".ES_BITheme where IsDefault = 1"));
            }
        }

        [Fact]
        public void LogOffEndsTheLogin()
        {
            string esSesId;
            using (var c = LoggedIn(out esSesId))
            {
                Assert.Equal("true", Post(c, "api/Manage/ApplyTheme", "themeId", "0"));
                Assert.Equal(1L, site.Sql("select count(*) from ESSystem.ES_SesLog where SesId = " + esSesId));
                c.GetAsync("Account/LogOff").Wait();
                Assert.Equal(107, (int)JObject.Parse(Post(c, "api/Manage/ApplyTheme", "themeId", "0"))["status"]);
                Assert.Equal(0L, site.Sql("select count(*) from ESSystem.ES_SesLog where SesId = " + esSesId));
            }
        }

        [Fact]
        public void BITableIsCreatedWithItsCreatorsRights()
        {
            using (var c = LoggedIn())
            {
                int id = (int)JObject.Parse(Post(c, "api/PrePare/CreateBITable", "ClassId", "0"))["data"]["tableId"];
                try
                {
                    Assert.Equal(1L, site.Sql("select count(*) from " + BISite.AppDb + ".ES_BITable where TableId = " + id));
                    Assert.Equal(1L, site.Sql("select count(*) from " + BISite.AppDb + ".ES_DtDesignAcl where UserId = 1 and TableId = " + id + " and Qry = 1"));
                }
                finally
                {
                    site.Sql("delete from " + BISite.AppDb + ".ES_BITable where TableId = " + id);
                }
            }
        }

        [Fact]
        public void BITablesAreListedUnderTheirFolder()
        {
            using (var c = LoggedIn())
            {
                int id = (int)JObject.Parse(Post(c, "api/PrePare/CreateBITable", "ClassId", "7301"))["data"]["tableId"];
                try
                {
                    var menu = JObject.Parse(c.GetStringAsync("api/PrePare/GetNavMenu?classId=7301").Result)["data"];
                    Assert.Equal(new[] { id }, menu["tableList"].Select(t => (int)t["TableId"]).ToArray());
                }
                finally
                {
                    site.Sql("delete from " + BISite.AppDb + ".ES_BITable where TableId = " + id);
                }
            }
        }

        /// <summary>A pivot table's rows come from the page that shows it: "cell$$$$$rowspan$$$$$colspan", cells by #####, rows by |||||.</summary>
        const string PivotRows = "Region$$$$$1$$$$$1#####Sales$$$$$1$$$$$1|||||North$$$$$1$$$$$1#####42$$$$$1$$$$$1";

        [Fact]
        public void PivotTableIsExportedToExcel()
        {
            site.Sql("insert into " + BISite.AppDb + ".ES_BIComponent (CId, TableId, ObjId, Title, Type, ChartType) values (7401, 0, 0, 'Sales', 3, 2) on conflict do nothing");
            using (var c = LoggedIn())
            {
                var res = c.PostAsync("api/Home/ExportComponent?cid=7401", Form("htmlTable7401", PivotRows)).Result;
                Assert.Equal(HttpStatusCode.OK, res.StatusCode);
                var book = new NPOI.HSSF.UserModel.HSSFWorkbook(res.Content.ReadAsStreamAsync().Result);
                Assert.Equal("North", book.GetSheetAt(0).GetRow(2).GetCell(0).StringCellValue);
            }
        }

        [Fact]
        public void BoardsReportsAreExportedToExcel()
        {
            site.Sql("set search_path to " + BISite.AppDb + "; insert into ES_BIDashBoard (ObjId, BoardName, ClassId, Status) values (7402, 'Sales board', 0, 1) on conflict do nothing;" +
                "insert into ES_BIComponent (CId, TableId, ObjId, Title, Type, ChartType) values (7403, 0, 7402, 'Sales', 3, 2), (7404, 0, 7402, 'Logo', 1, 0) on conflict do nothing");
            using (var c = LoggedIn())
            {
                var res = c.PostAsync("api/Home/ExportBoard?objId=7402&type=xls", Form("htmlTable7403", PivotRows)).Result;
                Assert.Equal(HttpStatusCode.OK, res.StatusCode);
                var book = new NPOI.HSSF.UserModel.HSSFWorkbook(res.Content.ReadAsStreamAsync().Result);
                Assert.Equal(1, book.NumberOfSheets);
                Assert.Equal("42", book.GetSheetAt(0).GetRow(2).GetCell(1).StringCellValue);
            }
        }

        [Fact]
        public void PivotTablesOfOneTitleAreExportedEachToItsSheet()
        {
            site.Sql("set search_path to " + BISite.AppDb + "; insert into ES_BIDashBoard (ObjId, BoardName, ClassId, Status) values (7405, 'Regions', 0, 1) on conflict do nothing;" +
                "insert into ES_BIComponent (CId, TableId, ObjId, Title, Type, ChartType) values (7406, 0, 7405, 'Sales', 3, 2), (7407, 0, 7405, 'Sales', 3, 2), (7408, 0, 7405, '', 3, 2) on conflict do nothing");
            using (var c = LoggedIn())
            {
                var res = c.PostAsync("api/Home/ExportBoard?objId=7405&type=xls", Form("htmlTable7406", PivotRows, "htmlTable7407", PivotRows, "htmlTable7408", PivotRows)).Result;
                Assert.Equal(3, new NPOI.HSSF.UserModel.HSSFWorkbook(res.Content.ReadAsStreamAsync().Result).NumberOfSheets);
            }
        }

        [Fact]
        public void BoardsAreListedUnderTheirFoldersAndOpened()
        {
            site.Sql("set search_path to " + BISite.AppDb + "; insert into ES_TmpClass (ClassId, SuperId, ClassName) values (7201, 0, 'Board room');" +
                "insert into ES_BIDashBoard (ObjId, BoardName, ClassId, Status, OnlinePublish) values (7202, 'Weekly', 7201, 1, 1)");
            using (var c = LoggedIn())
            {
                string page = c.GetStringAsync("Analysis/Index").Result;
                Assert.Contains("Board room", page);
                Assert.Contains("Weekly", page);
                Assert.Contains("value=\"Weekly\"", c.GetStringAsync("Analysis/GetBoard?objId=7202").Result);
            }
        }

        /// <summary>A board's rights list their rules, and a rule opened for editing comes with its departments checked.</summary>
        [Fact]
        public void BoardRightsListTheirRulesAndTheirDepartments()
        {
            site.Sql("set search_path to " + BISite.AppDb + "; insert into ES_Dept (DeptId, SuperId, DeptName) values (7611, 0, 'Sales');" +
                "insert into ES_Acl (AuthId, ObjId, AuthBy, UserId, DeptScope, DeptIds) values (7612, 7610, 1, 1, 1, '7611')");
            using (var c = LoggedIn())
            {
                Assert.Contains("&quot;AuthId&quot;:7612", c.GetStringAsync("Analysis/LoadBoardAcl?objId=7610").Result);
                Assert.Matches("&quot;id&quot;:7611,[^}]*&quot;checked&quot;:true", c.GetStringAsync("Analysis/LoadTree?authId=7612").Result);
            }
        }
    }
}
