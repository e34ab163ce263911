using System;
using System.IO;
using CLDBCommon;
using Xunit;

namespace CLDBCommon.Tests
{
    public class LocalAccessorTests : IDisposable
    {
        private readonly string m_file = Path.Combine(Path.GetTempPath(), "CLDBCommon.Tests." + Guid.NewGuid().ToString("N") + ".db");
        private readonly IDBAccessor dba;

        public LocalAccessorTests()
        {
            dba = new cDBAccessorCreator().CreateAccessor_Local("_test", m_file);
            Exec("create table t (id integer primary key, name text, pic blob)");
        }

        public void Dispose()
        {
            dba.Dispose();
            File.Delete(m_file);
        }

        private void Exec(string sql, cESParams ps = null)
        {
            Assert.True(dba.ExecSql(ref sql, ps), dba.errDescription);
        }

        [Fact]
        public void SetsInALoopMakeOneRowEach()
        {
            cESParams ps = new cESParams();
            foreach (string name in new[] { "a", "b", "c" })
            {
                ps.SetInt(0, "", name[0]);
                ps.SetText(1, "", name);
            }
            Assert.Equal(2, ps.count);
            Assert.Equal(3, ps.rowCount);
            Exec("insert into t (id, name) values (?, ?)", ps);
            Assert.Equal(3, dba.affectedRows);
            IESRecordset rs = dba.ExecQuery("select id, name from t order by id");
            Assert.Equal(DBMSTypes.dbmsClient, dba.DBMSType);
            Assert.Equal("a", rs.get_fieldsText(1));
            rs.MoveNext();
            rs.MoveNext();
            Assert.Equal((int)'c', rs.get_fieldsInt("ID"));
            rs.MoveFirst();
            Assert.Equal("name", rs.fieldName(1));
            Assert.Equal(2, rs.fieldCount);
        }

        [Fact]
        public void RollbackUndoesAndErrorsAreReported()
        {
            dba.BeginTrans();
            Exec("insert into t (id) values (1)");
            string bad = "insert into nothing values (1)";
            Assert.False(dba.ExecSql(ref bad));
            Assert.NotEqual(0, dba.errNumber);
            Assert.Contains("nothing", dba.errDescription);
            Assert.True(dba.RollbackTrans());
            Assert.True(dba.ExecQuery("select * from t").eof);
        }

        [Fact]
        public void BlobsGoInFromFilesAndStringsAndComeBack()
        {
            string src = m_file + ".in", dest = m_file + ".out";
            File.WriteAllBytes(src, new byte[] { 1, 2, 3 });
            cESParams ps = new cESParams();
            ps.SetInt(0, "id", 1);
            ps.SetBlob(1, "pic", src);
            Assert.True(dba.InsertTable("t", ps), dba.errDescription);
            ps = new cESParams();
            ps.SetInt(0, "id", 2);
            ps.SetBlobStr(1, "pic", "text 文");
            Assert.True(dba.InsertTable("t", ps), dba.errDescription);

            IESRecordset rs = dba.SelectTable("t", "id, pic", null, "id");
            bool isNull = true;
            Assert.True(rs.ReadBlobToFile("pic", dest, ref isNull));
            Assert.False(isNull);
            Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(dest));
            rs.MoveNext();
            string s = null;
            Assert.True(rs.ReadBlobToStr(1, ref s, ref isNull));
            Assert.Equal("text 文", s);
            File.Delete(src);
            File.Delete(dest);
        }

        [Fact]
        public void SaveIntoLocalDBCopiesARecordset()
        {
            Exec("create table src (_rowNum integer, name text, ord_x integer)");
            Exec("insert into src values (1, 'x', 9), (2, 'y', 8)");
            Exec("create table dest (kk text, name text)");
            IESRecordset rs = dba.ExecQuery("select * from src order by _rowNum");
            Assert.True(dba.SaveIntoLocalDB(rs, "dest", "K1", "ord_x"), dba.errDescription);
            rs = dba.ExecQuery("select kk || name as v from dest order by name");
            Assert.Equal("K1x", rs.get_fieldsText("v"));
            Assert.Equal(2, rs.rowCount);
        }
    }
}
