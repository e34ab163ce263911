using System.IO;
using CLDBCommon;
using ES_Tests;
using Xunit;

namespace ESDmCs.Tests
{
    /// <summary>A repository's baseline (ES_DMBASELINE*) through ESDmBaseLineRepo: the revisions its documents had when it was
    /// made, downloaded after the documents moved on.</summary>
    [Collection("ES database")]
    public class BaseLineTests
    {
        private readonly EsDatabase db;
        private readonly RepositoryTests repos;

        public BaseLineTests(EsDatabase db)
        {
            this.db = db;
            repos = new RepositoryTests(db);
        }

        [Fact]
        public void BaselineDownloadsTheRevisionsItWasMadeOf()
        {
            CESTypeConnState st = db.As(repos.User());
            ESDm repo = repos.NewRepository(st);
            ESDmDocRepo docs = new ESDmDocRepo(st);
            string work = DocumentTests.Work(db, "ESDmCs.Tests.bl");
            ESDmDoc doc = DocumentTests.NewDoc(docs, repo, repo.FolderId, work, "b.txt", "one");

            ESDmBaseLineRepo baselines = new ESDmBaseLineRepo(st);
            ESDmBaseLine bl = new ESDmBaseLine { RepositoryId = repo.RepositoryId, BaseLineName = "Release 1" };
            Assert.True(baselines.CreateBaseLine(bl), baselines.ErrDescription);
            ESDmBaseLines all = baselines.GetAll(repo.RepositoryId);
            Assert.True(all != null, baselines.ErrDescription);
            Assert.Contains(all, b => b.BaseLineId == bl.BaseLineId && b.BaseLineName == "Release 1");

            // The document moves on to its next revision.
            Assert.True(docs.CheckOut(doc, Path.Combine(work, "out").Replace("/", "\\")), docs.ErrDescription);
            File.WriteAllText(doc.LocalPath.Replace("\\", "/"), "two");
            doc = docs.GetOne(doc.DocId, true);
            Assert.True(docs.CheckIn(doc, doc.LocalPath, false), docs.ErrDescription);

            string blDir = Path.Combine(work, "baseline");
            Assert.True(baselines.DownLoad(blDir.Replace("/", "\\"), bl.BaseLineId), baselines.ErrDescription);
            Assert.Equal("one", File.ReadAllText(Path.Combine(blDir, repo.Name, "b.txt")));
        }
    }
}
