using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using BriroDor.Models;
using BriroDor.Public;
using BriroDor.ValueObject;
using CLDBCommon;
using Lorsario.Zenvaro.Core;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// BriroDor's managers on an ES application database with a template table of rows A and B: a WeChat query is
    /// saved (its spec made by the rule engine) and run page by page with and without a search; a reply rule is
    /// saved, read back and executed into the reply text.
    /// </summary>
    [Collection("ES database")]
    public class WxDataTests
    {
        private readonly EsDatabase db;
        private readonly CESTypeConnState st;
        private readonly ESRtTable table;

        public WxDataTests(EsDatabase db)
        {
            this.db = db;
            st = db.As(db.NewUser("Pw-12345"));
            db.NewTemplate(st, ref table);
            EsDatabase.Exec(db.Dba(), "insert into " + table.Name + " (Item) values ('Apple')");
            EsDatabase.Exec(db.Dba(), "insert into " + table.Name + " (Item) values ('Banana')");
            BriroDorSchema.Load(EsDatabase.AppDb, "ESSystem");
        }

        [Fact]
        public void QueryIsSavedAndRunWithAndWithoutASearch()
        {
            EsWxQryManager m = new EsWxQryManager(EsDatabase.AppDb);
            EsWxQry q = new EsWxQry { QryName = db.Unique("q"), DtName = table.Name };
            q.FldList = new List<EsWxQryFld> { new EsWxQryFld { FldName = "Item", RealName = "Item", Checked = true, IsFilter = true, OrdType = (int)CESEnum_OrdType.eOrderByAsc } };
            Assert.True(m.Save(q, st), m.Err.ErrDescription);
            Assert.False(string.IsNullOrEmpty(q.Spec));
            int id = m.GetAll("QryName=@n", new { n = q.QryName }).Single().Id;

            int pageNo = 1, pageCount = 0, total = 0;
            CESTypeConnState s = st;
            DataTable all = m.DoQry(id, "", 10, ref pageNo, ref pageCount, ref total, ref q, ref s);
            Assert.NotNull(all);
            Assert.Equal(2, total);
            Assert.Single(q.FldList);
            Assert.Equal(new[] { "Apple", "Banana" }, all.Rows.Cast<DataRow>().Select(r => r[0].ToString()).OrderBy(v => v));

            pageNo = 1; total = 0;
            DataTable found = m.DoQry(id, "nan", 10, ref pageNo, ref pageCount, ref total, ref q, ref s);
            Assert.Equal(1, total);
            Assert.Equal("Banana", found.Rows[0][0].ToString());

            // One row a page, in the query's order: the first page, a middle one and the last.
            EsDatabase.Exec(db.Dba(), "insert into " + table.Name + " (Item) values ('Cherry')");
            string[] items = { "Apple", "Banana", "Cherry" };
            for (int page = 1; page <= items.Length; page++)
            {
                pageNo = page;
                Assert.Equal(items[page - 1], m.DoQry(id, "", 1, ref pageNo, ref pageCount, ref total, ref q, ref s).Rows[0][0].ToString());
            }
        }

        [Fact]
        public void AQueryShowsEachRowsLinkedCaseByItsName()
        {
            ESRtTable lt = null;
            db.NewTemplate(st, ref lt, new ESRtField { Name = "Lnk", RealName = "Lnk", BaseType = CESEnum_BaseType.esBaseTypeLink, L = 20 });
            string c1 = db.Unique("c"), c2 = db.Unique("c");
            EsDatabase.Exec(db.Dba(), "insert into ES_RepCase (RcId, RcDesc) values ('" + c1 + "', 'First case'), ('" + c2 + "', 'Second case')");
            EsDatabase.Exec(db.Dba(), "insert into " + lt.Name + " (Item, Lnk) values ('Apple', '" + c1 + "'), ('Banana', '" + c2 + "'), ('Cherry', null)");
            EsWxQryManager m = new EsWxQryManager(EsDatabase.AppDb);
            EsWxQry q = new EsWxQry { QryName = db.Unique("q"), DtName = lt.Name };
            q.FldList = new List<EsWxQryFld> {
                new EsWxQryFld { FldName = "Item", RealName = "Item", Checked = true, OrdType = (int)CESEnum_OrdType.eOrderByAsc },
                new EsWxQryFld { FldName = "Lnk", RealName = "Lnk", Checked = true, BaseType = (int)CESEnum_BaseType.esBaseTypeLink } };
            Assert.True(m.Save(q, st), m.Err.ErrDescription);

            int pageNo = 1, pageCount = 0, total = 0;
            CESTypeConnState s = st;
            DataTable dt = m.DoQry(m.GetAll("QryName=@n", new { n = q.QryName }).Single().Id, "", 10, ref pageNo, ref pageCount, ref total, ref q, ref s);
            Assert.Equal(new[] { "Apple:First case", "Banana:Second case", "Cherry:" }, dt.Rows.Cast<DataRow>().Select(r => r[0] + ":" + r[1]).OrderBy(v => v));
        }

        [Fact]
        public void ReplyRuleIsSavedAndExecutedIntoTheReplyText()
        {
            EsWxReplyRuleManager m = new EsWxReplyRuleManager(EsDatabase.AppDb);
            EsWxReplyRule r = new EsWxReplyRule { Name = db.Unique("r"), Dts = table.Name, ReplyContent = "Item:【Item】" };
            // An item left without an expression is no column of the rule's query.
            r.FillList = new List<EsWxReplyFill> { new EsWxReplyFill { Name = "Item", Expr = table.Name + ".Item" }, new EsWxReplyFill { Name = "Note" } };
            Assert.True(m.Save(r, st), m.Err.ErrDescription);

            EsWxReplyRule read = m.GetOne(m.GetAll("Name=@n", new { n = r.Name }).Single().Id);
            Assert.NotNull(read);
            Assert.Equal(new[] { "Item", "Note" }, read.FillList.Select(f => f.Name).OrderBy(n => n));
            string reply = m.Execute(read, "");
            Assert.Equal(new[] { "Item:Apple", "Item:Banana" },
                reply.Split(new[] { "@_@" }, StringSplitOptions.RemoveEmptyEntries).OrderBy(v => v));
        }

        [Fact]
        public void AccountsAreListedPerApplicationAndTheirMenusInOrder()
        {
            EsWxMpManager mps = new EsWxMpManager();
            EsWxMp mp = new EsWxMp { Name = db.Unique("mp"), EsAppId = EsDatabase.AppId, Db = EsDatabase.AppDb };
            Assert.True(mps.Insert(mp), mps.Err.ErrDescription);
            Assert.True(mps.Insert(new EsWxMp { Name = db.Unique("other"), EsAppId = EsDatabase.AppId + 1 }), mps.Err.ErrDescription);
            EsWxMp read = mps.GetAll(EsDatabase.AppId).Single(m => m.Name == mp.Name);
            Assert.DoesNotContain(mps.GetAll(EsDatabase.AppId), m => m.EsAppId != EsDatabase.AppId);

            EsWxMenuManager menus = new EsWxMenuManager(EsDatabase.AppDb);
            Assert.True(menus.Insert(new EsWxMenu { WxMpId = read.Id, Name = "Second", OrderNo = 2 }), menus.Err.ErrDescription);
            Assert.True(menus.Insert(new EsWxMenu { WxMpId = read.Id, Name = "First", OrderNo = 1 }), menus.Err.ErrDescription);
            Assert.True(menus.Insert(new EsWxMenu { WxMpId = read.Id + 1000000, Name = "Elsewhere", OrderNo = 0 }), menus.Err.ErrDescription);
            Assert.Equal(new[] { "First", "Second" }, menus.GetAll(read.Id).Select(m => m.Name));
        }

        [Fact]
        public void TheDesignersHoldAnAdministratorButNotAPlainUser()
        {
            ESUser admin = db.NewUserInRole("Pw-12345", "Administrators");
            ESUsers designers = EsWxSimpleQryManager.GetDesigners(st);
            Assert.NotNull(designers);
            Assert.True(designers.ContainsId(admin.Id));
            Assert.False(designers.ContainsId(st.loginInfo.userId));
        }

        [Fact]
        public void ATableNotYetRegisteredFromTheDataSourceIsListedAndARegisteredOneIsNot()
        {
            string reged = db.Unique("es_tests_reg"), free = db.Unique("es_tests_free");
            EsDatabase.Exec(db.Dba(), "create table " + reged + " (Id int)");
            EsDatabase.Exec(db.Dba(), "create table " + free + " (Id int)");
            EsWxDataSourceESManager m = new EsWxDataSourceESManager();
            cESDataSource ds = new cESDataSource { Name = db.Unique("ds"), DsType = CESEnum_DsType.AppDb, Db = EsDatabase.AppDb };
            Assert.True(m.Save(ds, st), m.Err.ErrDescription);
            ESDBTables dts = new ESDBTables { new ESDBTable { Name = reged, RealName = reged, FdsName = ds.Name, Created = true } };
            Assert.True(m.RegDsTables(st, ds.Id, dts), m.Err.ErrDescription);

            EsWxDsTables notReged = m.GetTablesNotReged(st, ds.Id, ds.Name);
            Assert.True(notReged != null, m.Err.ErrDescription);
            Assert.Contains(notReged, t => t.RealName == free);
            Assert.DoesNotContain(notReged, t => t.RealName == reged);
        }

        [Fact]
        public void ATableOfTheApplicationIsReadWithItsFields()
        {
            ESDBTable dt = new EsWxDataTablesESManager().GetAll(st, 0).SingleOrDefault(t => t.RealName == table.Name);
            Assert.NotNull(dt);
            Assert.Equal(table.Name, new EsWxDataSourceESManager().GetDsTable(st, dt.Id).RealName);
            Assert.Equal(new[] { "Item" }, new EsWxDataFieldManager(EsDatabase.AppDb).GetAll(dt.Id).Select(f => f.FldName));
        }
    }
}
