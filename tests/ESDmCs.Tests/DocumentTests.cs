using System.IO;
using CLDBCommon;
using ES_Tests;
using Xunit;

namespace ESDmCs.Tests
{
    /// <summary>A document's life in a repository folder through ESDmDocRepo: add, check out, check in, cancel a check-out,
    /// rename, move and delete, with the file on the file server and the user's local copies in localDm.db (ESDmDocLocal).</summary>
    [Collection("ES database")]
    public class DocumentTests
    {
        private readonly EsDatabase db;
        private readonly RepositoryTests repos;

        public DocumentTests(EsDatabase db)
        {
            this.db = db;
            repos = new RepositoryTests(db);
        }

        internal static string Work(EsDatabase db, string name)
        {
            string work = Path.Combine(Path.GetTempPath(), db.Unique(name));
            Directory.CreateDirectory(work);
            return work;
        }

        internal static ESDmDoc NewDoc(ESDmDocRepo docs, ESDm repo, int folderId, string work, string name, string text)
        {
            File.WriteAllText(Path.Combine(work, name), text);
            ESDmDoc doc = new ESDmDoc { RepositoryId = repo.RepositoryId, FolderId = folderId, DocName = name, FilenameUser = name };
            Assert.True(docs.Add(doc, Path.Combine(work, name).Replace("/", "\\")), docs.ErrDescription);
            return docs.GetOne(doc.DocId, true);
        }

        [Fact]
        public void DocumentIsAddedCheckedOutCheckedInRenamedMovedAndDeleted()
        {
            CESTypeConnState st = db.As(repos.User());
            ESDm repo = repos.NewRepository(st);
            ESDmFolder specs = repos.NewFolder(st, "Specs", repo.FolderId);
            ESDmDocRepo docs = new ESDmDocRepo(st);
            string work = Work(db, "ESDmCs.Tests.doc");
            ESDmDoc doc = NewDoc(docs, repo, specs.FolderId, work, "spec.txt", "first");
            Assert.Equal(1, doc.Revision);
            Assert.Equal(repo.Name + @"\Specs", doc.PathName);

            // Checked out below a folder of its own (the repository's path under it), changed there and checked in.
            string outDir = Path.Combine(work, "out");
            Assert.True(docs.CheckOut(doc, outDir.Replace("/", "\\")), docs.ErrDescription);
            string outFile = doc.LocalPath.Replace("\\", "/");
            Assert.Equal("first", File.ReadAllText(outFile));
            int localId = 0;
            Assert.True(docs.GetInfoLocal(doc.LocalPath, ref localId), docs.ErrDescription);
            Assert.Equal(doc.DocId, localId);
            Assert.Equal((int)CESENUM_DMDOC_STATE.kDmDocStateCheckedout, docs.GetOne(doc.DocId).State);
            Assert.False(docs.CheckOut(docs.GetOne(doc.DocId), outDir), "a checked-out document is checked out once");
            File.WriteAllText(outFile, "second");
            doc = docs.GetOne(doc.DocId, true);
            Assert.True(docs.CanCheckIn(doc), docs.ErrDescription);
            Assert.True(docs.CheckIn(doc, doc.LocalPath, false), docs.ErrDescription);
            ESDmDoc read = docs.GetOne(doc.DocId);
            Assert.Equal(2, read.Revision);
            Assert.Equal((int)CESENUM_DMDOC_STATE.kDmDocStateReadonly, read.State);

            // A check-out given up leaves the document as it was.
            Assert.True(docs.CheckOut(read, outDir), docs.ErrDescription);
            Assert.True(docs.CancelCheckOut(docs.GetOne(doc.DocId)), docs.ErrDescription);
            read = docs.GetOne(doc.DocId);
            Assert.Equal(2, read.Revision);
            Assert.Equal((int)CESENUM_DMDOC_STATE.kDmDocStateReadonly, read.State);
            string copies = Path.Combine(work, "copies");
            Assert.True(docs.DownLoad(read, copies, true, true), docs.ErrDescription);
            Assert.Equal("second", File.ReadAllText(Path.Combine(copies, "spec.txt")));

            Assert.True(docs.Rename(read, "Spec", "spec2.txt"), docs.ErrDescription);
            ESDmFolder archive = repos.NewFolder(st, "Archive", repo.FolderId);
            Assert.True(docs.ChangeFolder(doc.DocId, archive.FolderId), docs.ErrDescription);
            read = docs.GetOne(doc.DocId);
            Assert.Equal("spec2.txt", read.FilenameUser);
            Assert.Equal(archive.FolderId, read.FolderId);
            Assert.True(docs.Delete(read), docs.ErrDescription);
            Assert.Null(docs.GetOne(doc.DocId));
        }

        [Fact]
        public void FormsLinkedPerRevisionAreRecordedUnderTheRevisionTheyLinkTo()
        {
            CESTypeConnState st = db.As(repos.User());
            ESDm repo = repos.NewRepository(st);
            ESDmDocRepo docs = new ESDmDocRepo(st);
            string work = Work(db, "ESDmCs.Tests.rc");
            File.WriteAllText(Path.Combine(work, "form.txt"), "first");
            ESDmDoc doc = new ESDmDoc { RepositoryId = repo.RepositoryId, FolderId = repo.FolderId, DocName = "form.txt", FilenameUser = "form.txt" };
            Assert.True(docs.Add(doc, Path.Combine(work, "form.txt").Replace("/", "\\"), false, "", "", "RC1", "RT1",
                CommonLib.CesEnum_DocMatch.EveryRevisionHasOneRc), docs.ErrDescription);
            doc = docs.GetOne(doc.DocId, true);
            Assert.True(docs.CheckOut(doc, Path.Combine(work, "out").Replace("/", "\\")), docs.ErrDescription);
            doc = docs.GetOne(doc.DocId, true);
            File.WriteAllText(doc.LocalPath.Replace("\\", "/"), "second");
            Assert.True(docs.CheckIn(doc, doc.LocalPath, false, "", "RC2", "RT1", CommonLib.CesEnum_DocMatch.EveryRevisionHasOneRc), docs.ErrDescription);

            IESRecordset rs = db.Dba().ExecQuery("select RC_ID, REVISION from ES_DMDOC_RC where DOC_ID = " + doc.DocId + " order by RC_ID");
            Assert.Equal(2, rs.rowCount);
            Assert.Equal(1, rs.get_fieldsInt("REVISION", 0));
            rs.MoveNext();
            Assert.Equal(2, rs.get_fieldsInt("REVISION", 0));
        }

        [Fact]
        public void DocumentsAreFoundByNameAPageAtATimeInFoldersTheUserMayRead()
        {
            ESUser owner = repos.User();
            CESTypeConnState st = repos.SignedIn(owner);
            ESDm repo = repos.NewRepository(st);
            ESDmDocRepo docs = new ESDmDocRepo(st);
            string work = Work(db, "ESDmCs.Tests.find");
            ESDmDoc plan1 = NewDoc(docs, repo, repo.FolderId, work, "plan1.txt", "plan1");
            foreach (string name in new[] { "plan2.txt", "notes.txt" })
                NewDoc(docs, repo, repo.FolderId, work, name, name);
            Assert.True(docs.CheckOut(plan1, Path.Combine(work, "out").Replace("/", "\\")), docs.ErrDescription);
            plan1 = docs.GetOne(plan1.DocId, true);
            Assert.True(docs.CheckIn(plan1, plan1.LocalPath, false, "fixes the margins"), docs.ErrDescription);

            DmFindCond cond = new DmFindCond { UserId = owner.Id, DMId = repo.RepositoryId, DocName = "plan" };
            int rowCount = 0;
            ESDmDocs page = docs.FindAll(cond, ref rowCount, 1, 2, "DOC_NAME", 1, false);
            Assert.True(page != null, docs.ErrDescription);
            Assert.Equal(2, rowCount);
            Assert.Equal("plan2.txt", Assert.Single(page).DocName);

            // Found by what was said at its check-in.
            Assert.Equal(plan1.DocId, Assert.Single(docs.FindAll(new DmFindCond { UserId = owner.Id, CheckInMes = "margins" }, ref rowCount,
                0, 1, "", 0, false)).DocId);

            cond.UserId = repos.User().Id;
            Assert.Empty(docs.FindAll(cond, ref rowCount, 0, 1, "", 0, false));
        }

        [Fact]
        public void DocumentCheckedOutWithTheDocumentsItDependsOn()
        {
            CESTypeConnState st = db.As(repos.User());
            ESDm repo = repos.NewRepository(st);
            ESDmDocRepo docs = new ESDmDocRepo(st);
            string work = Work(db, "ESDmCs.Tests.dep");
            ESDmDoc part = NewDoc(docs, repo, repo.FolderId, work, "part.txt", "part");
            File.WriteAllText(Path.Combine(work, "asm.txt"), "asm");
            ESDmDoc asm = new ESDmDoc { RepositoryId = repo.RepositoryId, FolderId = repo.FolderId, DocName = "asm", FilenameUser = "asm.txt" };
            Assert.True(docs.Add(asm, Path.Combine(work, "asm.txt").Replace("/", "\\"), false, "", part.DocId.ToString()), docs.ErrDescription);

            Assert.Equal(asm.DocId, Assert.Single(docs.GetAllDepend(part.DocId)).DocId);
            Assert.Equal(2, docs.GetDocsByIds(part.DocId + "," + asm.DocId).Count);
            string outDir = Path.Combine(work, "out");
            Assert.True(docs.CheckOut(docs.GetOne(asm.DocId), outDir.Replace("/", "\\")), docs.ErrDescription);
            Assert.Equal("part", File.ReadAllText(Path.Combine(outDir, repo.Name, "part.txt")));
        }
    }
}
