using System.Linq;
using System.Threading;
using CLDBCommon;
using CommonLib;
using ES_Tests;
using Lorsario.Zenvaro.Core;
using Newtonsoft.Json.Linq;
using NPOI.SS.UserModel;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>A template's data as the signed-in user's form pages read it (FormController, api/Form/…).</summary>
    [Collection("site")]
    public class FormTests
    {
        readonly Site m_site;

        public FormTests(Site site)
        {
            m_site = site;
        }

        [Fact]
        public void TheFormsDataListsItsCasesAndExportsThemToExcel()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = m_site.NewTemplate(m_site.As(u), ref table);
            string rcId = m_site.Unique("RC");
            Site.Exec(m_site.Dba(), "insert into ES_RepCase (RcId, RtId, State, HidState) values ('" + rcId + "', '" + t.RtId + "', 1, 0)");
            Site.Exec(m_site.Dba(), "insert into " + table.Name + " (" + ESCreateDB.SqlHelper.SysFldName(CESEnum_SysFld.sysRcId) + ", Item) values ('" + rcId + "', 'Bolts')");
            m_site.Grant(t, u);
            var web = new LoggedIn(m_site, u);

            JToken data = LoggedIn.Ok(web.Get("api/Form/GetData?rtId=" + t.RtId));
            Assert.True((int?)data["total"] == 1, data.ToString());
            Assert.Contains("Bolts", data["rows"].ToString());

            JToken file = LoggedIn.Ok(web.Post("api/Form/ExportAsync", new { rtId = t.RtId, isAll = true }));
            for (int i = 0; i < 60 && (int)file["progress"] != -1 && (int)file["progress"] != (int)EsWeb.Models.CESEnum_UploadFileStatus.Success; i++)
            {
                Thread.Sleep(500);
                file = LoggedIn.Ok(web.Get("api/File/ExportResult?tk=" + (string)file["tk"]));
            }
            Assert.True(string.IsNullOrEmpty((string)file["err"]), file.ToString());
            var xlsx = web.Send("GET", "api/File/DownloadFile?tk=" + (string)file["tk"]);
            Assert.True(xlsx.Body.Length > 2 && xlsx.Body[0] == 'P' && xlsx.Body[1] == 'K', xlsx.Status + ": " + xlsx.Text);
            ISheet sheet = WorkbookFactory.Create(new System.IO.MemoryStream(xlsx.Body)).GetSheetAt(0);
            Assert.Contains("Bolts", Enumerable.Range(0, sheet.LastRowNum + 1).Select(r => sheet.GetRow(r)).Where(r => r != null)
                .SelectMany(r => r.Cells).Select(c => c.ToString()));
        }

        /// <summary>
        /// The initial-data page of a template with a workflow offers the steps a user deals (cWorkflowRepo.GetWfTasks's
        /// ACT: entries) and counts the work items already dealt.
        /// </summary>
        [Fact]
        public void TheInitialDataPageOffersTheWorkflowsStepsAndCountsTheDealtItems()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            cTmp t;
            string rcId;
            string wiId = m_site.StartProcess(u, out t, out rcId);
            var web = new LoggedIn(m_site, u);

            JToken page = LoggedIn.Ok(web.Get("api/Form/GetInitTbls?rtId=" + t.RtId));
            Assert.True((bool)page["hasWf"]);
            int tId = System.Convert.ToInt32(m_site.Scalar("select TId from ES_WorkItem where WiId = '" + wiId + "'"));
            Assert.Equal(new[] { "ACT:" + tId + ":Fill in" }, page["acts"].Select(a => (string)a["a"]));
            Assert.Equal(0, (int)page["totalRec"]);

            Site.Exec(m_site.Dba(), "update ES_WorkItem set State = " + (int)CESEnum_wiState.wiState_Com + " where WiId = '" + wiId + "'");
            Assert.Equal(1, (int)LoggedIn.Ok(web.Get("api/Form/GetInitTbls?rtId=" + t.RtId))["totalRec"]);

            // A sheet of initial data is read whole also when a column's head is a number (ExcelHelper.ReadExcel).
            int tblId = (int)page["tbls"][0]["Id"];
            var book = new NPOI.XSSF.UserModel.XSSFWorkbook();
            ISheet sheet = book.CreateSheet("Sheet1");
            IRow head = sheet.CreateRow(0);
            head.CreateCell(0).SetCellValue("Item");
            head.CreateCell(1).SetCellValue(2024);
            IRow row = sheet.CreateRow(1);
            row.CreateCell(0).SetCellValue("Bolts");
            row.CreateCell(1).SetCellValue(7);
            using (var file = System.IO.File.Create(System.IO.Path.Combine(web.Conn.m_stateForEsCore3.loginInfo.workDir, "init.xlsx")))
                book.Write(file);
            JToken read = LoggedIn.Ok(web.Post("api/Form/GetExcelData", new { rtId = t.RtId, key = "init.xlsx", tblId, mainId = tblId, fillerFld = "" }));
            Assert.Equal(1, (int)read["recsSetupTotal"]);
        }

        /// <summary>The initial-data check of a sheet read for a table (CheckInitDataNotNull) lists its rows whose required cell is empty.</summary>
        [Fact]
        public void TheInitialDataCheckListsTheSheetsRowsWithAnEmptyRequiredCell()
        {
            ESUser u = m_site.NewUserInRole("Pw-12345", "Administrators");
            ESRtTable table = null;
            cTmp t = m_site.NewTemplate(m_site.As(u), ref table);
            Site.Exec(m_site.Dba(), "insert into ES_DataDomain (DomainId, DomainName, BaseType, L, D) values (9102, 'Line text', "
                + (int)CESEnum_BaseType.esBaseTypeString + ", 50, 0)");
            Site.Exec(m_site.Dba(), "insert into ES_DesignAcl (UserId, ObjId, Dgn) values (" + u.Id + ", " + t.ObjId + ", 1)");
            var web = new LoggedIn(m_site, u);
            int rtfId = (int)LoggedIn.Ok(web.Get("api/TmpDesign/GetRTFields?RtId=" + t.RtId + "&RttId=" + table.Id)).Single()["Id"];
            string flds = Newtonsoft.Json.JsonConvert.SerializeObject(new[] { new { Id = rtfId, DataDmId = 9102, NotNull = true } });
            LoggedIn.Ok(web.Post("api/TmpDesign/SaveRtTableFlds", new { RtId = t.RtId, RttId = table.Id, rtTableJson = flds }));

            var book = new NPOI.XSSF.UserModel.XSSFWorkbook();
            ISheet sheet = book.CreateSheet("Sheet1");
            IRow head = sheet.CreateRow(0);
            head.CreateCell(0).SetCellValue("Item");
            head.CreateCell(1).SetCellValue("Note");
            sheet.CreateRow(1).CreateCell(1).SetCellValue("no item");
            IRow row = sheet.CreateRow(2);
            row.CreateCell(0).SetCellValue("Bolts");
            row.CreateCell(1).SetCellValue("ok");
            using (var file = System.IO.File.Create(System.IO.Path.Combine(web.Conn.m_stateForEsCore3.loginInfo.workDir, "init.xlsx")))
                book.Write(file);
            LoggedIn.Ok(web.Post("api/Form/GetExcelData", new { rtId = t.RtId, key = "init.xlsx", tblId = table.Id, mainId = table.Id, fillerFld = "" }));

            JToken rs = LoggedIn.Ok(web.Get("api/Form/CheckInitDataNotNull?rtId=" + t.RtId + "&dataSource=1&tName=" + System.Uri.EscapeDataString(table.RefName)))["rs"];
            Assert.Equal("", (string)rs.Single()["Item"]);
        }

        /// <summary>A sheet of two cells as a template's web content holds it: one in a style that names a font of the book, one with no style.</summary>
        const string Sheet = "<WebContent><bk><sh i='1' n='Sheet1' r1='1' c1='1' rn='2' cn='2'><att><standard height='18' width='56'/></att></sh></bk>"
            + "<css><fonts><font id='1' name='DejaVu Sans' style='bold'/></fonts><xl id='xl1' fontid='1'/></css>"
            + "<cs><cssh i='1'><c r1='1' c1='1'><val v='Bolts'/></c><c r1='2' c1='2' xl='xl1'><val v='Nuts'/></c></cssh></cs></WebContent>";

        /// <summary>
        /// A template's sheet previews as an image (WebBookRepo.GetSheetImage) with the text of its cells, one in a style
        /// that names a font of the book and one with no style.
        /// </summary>
        [Fact]
        public void TheSheetsPreviewDrawsTheTextOfCellsWithAndWithoutAStyle()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = m_site.NewTemplate(m_site.As(u), ref table);
            var tmps = new cTmpRepo();
            tmps.Connect(m_site.As(u), "", "");
            Assert.True(tmps.SaveCss(t.RtId, Sheet), tmps.ErrDescription);
            var repo = new EsWeb.Utility.ESWebCore.WebBookRepo(new LoggedIn(m_site, u).Conn.m_stateForEsCore3);

            var image = (System.Drawing.Bitmap)repo.GetSheetImage(t.RtId);
            Assert.True(image != null, repo.ErrDescription);
            Assert.Contains(Enumerable.Range(0, image.Width * image.Height), i => image.GetPixel(i % image.Width, i / image.Width).R < 128);
        }

        /// <summary>A field's link to an address, set up without parameters, opens that address (EsFuncBook.OpenLink on the template's book).</summary>
        [Fact]
        public void AFieldsLinkWithoutParametersOpensItsAddress()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            var site = new ESRtField { Name = "Site", RealName = "Site", BaseType = CESEnum_BaseType.esBaseTypeString, L = 50, LinkType = ESBasic.RuleConfigExp.Enum_LinkType.eLinkToURL };
            site.FldLinks.Add("", new ESRtFldLink { LinkToUrl = "example.com/a.aspx", LinkPara = "" }, 0);
            ESRtTable table = null;
            cTmp t = m_site.NewTemplate(m_site.As(u), ref table, site);
            var tmps = new cTmpRepo();
            tmps.Connect(m_site.As(u), "", "");
            Assert.True(tmps.SaveCss(t.RtId, Sheet), tmps.ErrDescription);
            var web = new LoggedIn(m_site, u);
            var book = new EsWeb.Utility.ESWebCore.WebBookRepo(web.Conn.m_stateForEsCore3);
            Assert.True(book.NewBookForPreview(t.RtId), book.ErrDescription);

            Assert.Equal("http://example.com/a.aspx", new EsWeb.Models.EsFuncBook(web.Conn, null).OpenLink(book, site.Id, 1, 1).sUrl);
        }

        /// <summary>
        /// A form's cells show their values in the template's custom formats (ESFormat over the sts of the template's
        /// WebContent): scientific numbers, and times on a 24-hour or, with an AM/PM marker, a 12-hour clock.
        /// </summary>
        [Fact]
        public void TheFormsCellsShowScientificNumbersAndTimesInTheirFormats()
        {
            var doc = new System.Xml.XmlDocument();
            doc.LoadXml("<sts><st flds='1' nfl='0.00E+00' t='0'/><st flds='2' nfl='0.0E+00' t='0'/><st flds='3' nfl='h:mm AM/PM' t='0'/>"
                + "<st flds='4' nfl='hh:mm am/pm' t='0'/><st flds='5' nfl='h:mm' t='0'/></sts>");
            var format = new EsWeb.Utility.ESWebCore.ESFormat(doc.DocumentElement);
            string Shown(string fld, string v)
            {
                string txt = "", style = "";
                Assert.True(format.getValByStyle(fld, ref v, ref txt, ref style));
                return txt;
            }
            Assert.Equal("5.00E+00", Shown("1", "5"));
            Assert.Equal("1.0E+01", Shown("2", "9.99"));
            Assert.Equal("12:30 PM", Shown("3", "2024-01-01 12:30:00"));
            Assert.Equal("03:05 pm", Shown("4", "2024-01-01 15:05:00"));
            Assert.Equal("15:05", Shown("5", "2024-01-01 15:05:00"));
        }
    }
}
