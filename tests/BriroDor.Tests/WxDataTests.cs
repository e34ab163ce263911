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
            using (DbConnection conn = SqlServerDialectFactory.Instance.CreateConnection())
            {
                conn.ConnectionString = "Initial Catalog=" + EsDatabase.AppDb;
                conn.Open();
                DbCommand cmd = conn.CreateCommand();
                cmd.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", "BriroDor.PostgreSQL.sql"));
                cmd.ExecuteNonQuery();
            }
        }

        [Fact]
        public void QueryIsSavedAndRunWithAndWithoutASearch()
        {
            EsWxQryManager m = new EsWxQryManager(EsDatabase.AppDb);
            EsWxQry q = new EsWxQry { QryName = db.Unique("q"), DtName = table.Name };
            q.FldList = new List<EsWxQryFld> { new EsWxQryFld { FldName = "Item", RealName = "Item", Checked = true, IsFilter = true } };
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
        }

        [Fact]
        public void ReplyRuleIsSavedAndExecutedIntoTheReplyText()
        {
            EsWxReplyRuleManager m = new EsWxReplyRuleManager(EsDatabase.AppDb);
            EsWxReplyRule r = new EsWxReplyRule { Name = db.Unique("r"), Dts = table.Name, ReplyContent = "Item:【Item】" };
            r.FillList = new List<EsWxReplyFill> { new EsWxReplyFill { Name = "Item", Expr = table.Name + ".Item" } };
            Assert.True(m.Save(r, st), m.Err.ErrDescription);

            EsWxReplyRule read = m.GetOne(m.GetAll("Name=@n", new { n = r.Name }).Single().Id);
            Assert.NotNull(read);
            Assert.Equal("Item", read.FillList.Single().Name);
            string reply = m.Execute(read, "");
            Assert.Equal(new[] { "Item:Apple", "Item:Banana" },
                reply.Split(new[] { "@_@" }, StringSplitOptions.RemoveEmptyEntries).OrderBy(v => v));
        }
    }
}
