using System.Collections.Generic;
using System.IO;
using CLDBCommon;
using ES_Tests;
using Xunit;

namespace ESDmCs.Tests
{
    /// <summary>The audit log of a repository and of its documents (ES_DMLOG, ES_DMLOG_DETAIL) through ESDmLogRepo, written
    /// for the logged-in session.</summary>
    [Collection("ES database")]
    public class LogTests
    {
        private readonly EsDatabase db;
        private readonly RepositoryTests repos;

        public LogTests(EsDatabase db)
        {
            this.db = db;
            repos = new RepositoryTests(db);
        }

        [Fact]
        public void RepositoryAndDocumentActionsAreLoggedForTheSession()
        {
            ESUser u = repos.User();
            CESTypeConnState st = repos.SignedIn(u);
            ESDm repo = repos.NewRepository(st);
            ESDmDocRepo docs = new ESDmDocRepo(st);
            string work = DocumentTests.Work(db, "ESDmCs.Tests.log");
            ESDmDoc doc = DocumentTests.NewDoc(docs, repo, repo.FolderId, work, "a.txt", "a");
            Assert.True(docs.CheckOut(doc, Path.Combine(work, "out").Replace("/", "\\")), docs.ErrDescription);

            ESDmLogRepo logs = new ESDmLogRepo(st);
            int rowCount = 0;
            IESRecordset rs = logs.GetAll(doc.DocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, ref rowCount, 0, 1, "OP_TIME", 1);
            Assert.True(rs != null, logs.ErrDescription);
            List<int> ops = new List<int>();
            List<string> funcs = new List<string>();
            while (!rs.eof)
            {
                ops.Add(rs.get_fieldsInt("OP_TYPE", 0));
                funcs.Add(rs.get_fieldsText("FUNC_NAME", ""));
                Assert.Equal(u.Name, rs.get_fieldsText("USER_NAME", ""));
                rs.MoveNext();
            }
            Assert.Equal(new[] { (int)CESENUM_DMLOG_OPTYPE.kDmLogOpAdd, (int)CESENUM_DMLOG_OPTYPE.kDmLogOpCheckOut }, ops.ToArray());
            // The entries' names come from the library's string table.
            Assert.Equal(new[] { "文档-新建", "文档-检出" }, funcs.ToArray());
            rs = logs.GetAll(repo.RepositoryId, CESENUM_DMLOG_OBJTYPE.kObjIsRepository, ref rowCount);
            Assert.Equal(3, rs.rowCount);
        }
    }
}
