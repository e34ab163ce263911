using System.Linq;
using CLDBCommon;
using ES_Tests;
using Lorsario.Zenvaro.Core;
using ES_Pub_Functions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>
    /// The mobile form (MbFormController, api/MbForm/…) of a template the user may fill in: opening it passes the rights
    /// and the mobile function and stops in the core's new case; filling and saving need the open form it doesn't give.
    /// </summary>
    [Collection("site")]
    public class MbFormTests
    {
        readonly Site m_site;

        public MbFormTests(Site site)
        {
            m_site = site;
        }

        [Fact]
        public void OpeningANewFormStopsAtTheCoresHiddenCaseTables()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = m_site.NewTemplate(m_site.As(u), ref table);
            m_site.Grant(t, u);
            // The template published to the mobile app, enabled (the mobile design's function list).
            var func = new MbFuncInfo { FuncNo = t.No, FuncName = t.Name, LinkType = 1, LinkId = t.RtId, Enable = true };
            var funcs = new MbFuncInfoRepository(m_site.As(u));
            Assert.True(funcs.Save(ref func), funcs.ErrDescription);
            // Logged in from the Android app (MbLogin: LoginFromMobile with the type its user agent gives).
            var web = new LoggedIn(m_site, u, loginType: CESEnum_LoginType.logAndroid);
            JObject r = web.Get("api/MbForm/NewForm?rtId=" + t.RtId);
            Assert.True((int?)r["ret"] != 0, r.ToString());
            // cESM.CaseNew reads the case's work tables under names the code leaves empty: "table ''".
            Assert.Contains("cESM.CaseNew", (string)r["msg"]);
            Assert.Contains("table ''", (string)r["msg"]);
        }

        /// <summary>
        /// The mobile design (MbFuncController, MobileDgn): a designer reaches the template he designs and is refused
        /// another's, also from the mobile page.
        /// </summary>
        [Fact]
        public void AMobileDesignerReachesOnlyTheTemplateHeDesigns()
        {
            ESUser admin = m_site.NewUserInRole("Pw-12345", "Administrators"), designer = m_site.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp mine = m_site.NewTemplate(m_site.As(admin), ref table), other = m_site.NewTemplate(m_site.As(admin), ref table);
            Site.Exec(m_site.Dba(), "insert into ES_DesignAcl (UserId, ObjId, Dgn) values (" + designer.Id + ", " + mine.ObjId + ", 1)");
            // A designer's login (this schema's view of system roles, ES_v_UserSysRole, gives none but the administrators').
            var web = new LoggedIn(m_site, designer) { Referrer = "http://127.0.0.1/iesweb/m.html" };
            web.Conn.m_stateForEsCore3.loginInfo.isDesigner = true;
            LoggedIn.Ok(web.Get("api/MbFunc/GetAllKpi?rtId=" + mine.RtId));
            Assert.Equal(403, web.Send("GET", "api/MbFunc/GetAllKpi?rtId=" + other.RtId).Status);
        }

        /// <summary>
        /// Saving a mobile form's layout of two pages (SaveFormLayout) keeps each part on its page, also when the id the
        /// first page gets in the database is the client's id of the second page.
        /// </summary>
        [Fact]
        public void EachPartStaysOnItsPageWhenAPagesNewIdIsAnotherPagesClientId()
        {
            ESUser admin = m_site.NewUserInRole("Pw-12345", "Administrators");
            ESRtTable table = null;
            cTmp t = m_site.NewTemplate(m_site.As(admin), ref table);
            var func = new MbFuncInfo { FuncNo = t.No, FuncName = t.Name, LinkType = 1, LinkId = t.RtId, Enable = true };
            var funcs = new MbFuncInfoRepository(m_site.As(admin));
            Assert.True(funcs.Save(ref func), funcs.ErrDescription);
            // The id the first page will get: the one after the last one given.
            int next = DBHelper.GetSysId(m_site.Dba(), CESEnum_SysId.SysIdMbPageId) + 1;
            var layout = new
            {
                actionBars = new object[0], triggers = new object[0],
                layouts = new[] { new {
                    wftid = "_fill", ShowType = 0,
                    pages = new[] { new { id = 1, title = "First" }, new { id = next, title = "Second" } },
                    parts = new[] { new { pageId = 1, order = 1, name = "A", items = new object[0] }, new { pageId = next, order = 1, name = "B", items = new object[0] } } } }
            };
            var web = new LoggedIn(m_site, admin);
            LoggedIn.Ok(web.Post("api/MbFunc/SaveFormLayout", new { PostStr = JsonConvert.SerializeObject(layout), rtId = t.RtId }));

            Assert.Equal("A " + next + ",B " + (next + 1), m_site.Scalar("select string_agg(r.RangeTitle || ' ' || r.PageId, ',' order by r.RangeTitle) from ES_MbRange r"
                + " join ES_MbScenario s on s.ScenarioId = r.ScenarioId where s.FuncId = " + func.FuncId));
        }

        /// <summary>
        /// A list's filter (GetStdListFilter) gives the values of a number field that the list shows by its text.
        /// </summary>
        [Fact]
        public void AListsFilterGivesTheValuesOfANumberFieldShownByText()
        {
            ESUser admin = m_site.NewUserInRole("Pw-12345", "Administrators");
            ESRtTable table = null;
            m_site.NewTemplate(m_site.As(admin), ref table, new ESRtField { Name = "Qty", RealName = "Qty", BaseType = CESEnum_BaseType.esBaseTypeNum });
            Site.Exec(m_site.Dba(), "insert into " + table.Name + " (Qty) values (3), (5)");
            var tables = new ESDBTableRepo();
            tables.Connect(m_site.AdminSt());
            ESDBTable dt = tables.GetAll(new CESType_FilterTable { dtNames = table.Name }, true).Item(table.Name);
            ESDBField qty = dt.Fields.Cast<ESDBField>().Single(f => f.Name == "Qty");
            var list = new ECLBO.ESStdList { Name = m_site.Unique("Stock") };
            list.Ds.DsType = 1;
            list.Ds.DtId = dt.Id;
            list.Ds.DtName = dt.Name;
            list.AddListFld(new ECLBO.CESType_ListFld { FldId = qty.Id, FldName = qty.Name, DispName = "Qty", BaseType = (int)qty.BaseType, IsReturnText = true });
            var lists = new ClESDataWs.ESStdListRepo();
            lists.Connect(m_site.AdminSt());
            Assert.True(lists.Add(ref list), lists.ErrDescription);

            var web = new LoggedIn(m_site, admin);
            JToken data = LoggedIn.Ok(web.PostJson("api/MbForm/GetStdListFilter", new { stdId = list.Id, filterFlds = new[] { new { FldId = qty.Id.ToString(), UseText = false } } }));
            Assert.Equal("3,5", string.Join(",", data.Single()["vals"].Select(v => (string)v).OrderBy(v => v)));
        }

        /// <summary>
        /// A form table's rows keep their own field properties when the form grows the table (RecordNum, as the
        /// form's load does) and when rows are inserted and removed.
        /// </summary>
        [Fact]
        public void RowsKeepTheirFieldPropertiesWhenTheTableGrowsAndRowsAreInsertedOrRemoved()
        {
            var table = new EsWeb.Models.MbFormTable();
            table.SetTable(1, "Orders", true);
            table.AddField(new EsWeb.Models.RtFld { RtfId = 5, FldName = "Item" });
            table.RecordNum = 2;
            Assert.NotNull(table.GetFldUiProp("Item", 1));

            var locked = new EsWeb.Models.FldUiProp { Readonly = true };
            table.SetFldUiProp("Item", 1, locked);
            table.InsertRow(0);
            Assert.Same(locked, table.GetFldUiProp("Item", 2));
            table.RemoveRow(0);
            Assert.Same(locked, table.GetFldUiProp("Item", 1));
        }

        /// <summary>
        /// A value the core pushes to the form (IEsWebPushResult) for a field of a table that has no sheet on the form
        /// is kept, at position 0 in its table.
        /// </summary>
        [Fact]
        public void AValuePushedForAFieldOfATableWithoutASheetIsKept()
        {
            var tables = new ESMbTables20();
            tables.MbTables.Add(new ESMbTable20 { RttId = 7, Fields = new System.Collections.Generic.List<ESMbField20> { new ESMbField20 { RtfId = 5 } } });
            var push = new ESWeb10.ESWeb10.IEsWebPushResult();
            push.Init(tables, new EsWeb.Utility.ESWebCore.XlTables());
            var h = new System.Collections.Generic.Dictionary<string, System.Collections.Generic.Dictionary<string, object>>();
            push.PushV(ref h, 1, 12, 3, "9", "nine", 5);
            Assert.Equal(0, h["1-12-3"]["pos"]);
            Assert.Equal("nine", h["1-12-3"]["txt"]);
        }
    }
}
