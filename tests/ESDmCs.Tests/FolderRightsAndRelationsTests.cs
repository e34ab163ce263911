using System.Linq;
using CLDBCommon;
using ES_Tests;
using Xunit;

namespace ESDmCs.Tests
{
    /// <summary>What the site's document pages (DMController) ask of the folder and document repositories: the rights to
    /// save a copy and to read online (which lists a folder's documents where an online platform is on), a subtree's
    /// rights at once, and the folders of a document's related documents.</summary>
    [Collection("ES database")]
    public class FolderRightsAndRelationsTests
    {
        private readonly EsDatabase db;
        private readonly RepositoryTests repos;

        public FolderRightsAndRelationsTests(EsDatabase db)
        {
            this.db = db;
            repos = new RepositoryTests(db);
        }

        [Fact]
        public void SaveAsAndOnlineReadRightsAreKeptAndGivenForASubtree()
        {
            ESUser manager = db.NewUser("pw"), reader = db.NewUser("pw");
            CESTypeConnState st = db.As(manager);
            ESDm repo = repos.NewRepository(st);
            ESDmFolder docs = repos.NewFolder(st, "Docs", repo.FolderId);
            ESDmFolderRepo folders = new ESDmFolderRepo(st);
            ESDmAuths auths = new ESDmAuths();
            auths.Add(new ESDmAuth { FolderId = docs.FolderId, UserOrRole = 1, UserId = reader.Id, SaveAs = true, OnlineR = true });
            Assert.True(folders.SaveAuth(docs.FolderId, auths), folders.ErrDescription);
            Assert.Contains(folders.GetAuthOnDesign(docs.FolderId), a => a.UserId == reader.Id && a.SaveAs && a.OnlineR && !a.R);

            ESDmFolderRepo asReader = new ESDmFolderRepo(db.As(reader));
            ESDmFolderUseAuth useAuth = null;
            Assert.True(asReader.GetUseAuth(ref useAuth, reader.Id, docs.FolderId), asReader.ErrDescription);
            Assert.True(useAuth.saveAs && useAuth.onlineR && !useAuth.r);

            ESDmFolders subtree = null;
            Assert.True(asReader.GetUseAuth(ref subtree, docs.PathId), asReader.ErrDescription);
            Assert.True(subtree.ItemById(docs.FolderId).UseAuth.onlineR);
            Assert.False(subtree.ContainsId(repo.FolderId));
            Assert.True(folders.GetFolderCnt() >= 2);

            // An online reader lists the folder's documents only where an online platform is enabled.
            ESDmDoc doc = DocumentTests.NewDoc(new ESDmDocRepo(st), repo, docs.FolderId, DocumentTests.Work(db, "ESDmCs.Tests.onr"), "r.txt", "r");
            ESDmDocRepo readerDocs = new ESDmDocRepo(db.As(reader));
            int n = 0;
            Assert.Empty(readerDocs.GetAllInFolderIncludeSubDir(docs.FolderId, reader.Id, "", ref n, getDocLocalInfo: false));
            Assert.Equal(doc.DocId, Assert.Single(readerDocs.GetAllInFolderIncludeSubDir(docs.FolderId, reader.Id, "", ref n,
                getDocLocalInfo: false, withOnlineR: true)).DocId);
        }

        [Fact]
        public void RelatedDocumentsGiveTheirFoldersAndAreFilteredByPath()
        {
            CESTypeConnState st = db.As(repos.User());
            ESDm repo = repos.NewRepository(st);
            ESDmFolder sub = repos.NewFolder(st, "Sub", repo.FolderId);
            ESDmFolder other = repos.NewFolder(st, "Other", repo.FolderId);
            ESDmDocRepo docs = new ESDmDocRepo(st);
            string work = DocumentTests.Work(db, "ESDmCs.Tests.rel");
            ESDmDoc part = DocumentTests.NewDoc(docs, repo, repo.FolderId, work, "part.txt", "part");
            System.IO.File.WriteAllText(System.IO.Path.Combine(work, "asm.txt"), "asm");
            ESDmDoc asm = new ESDmDoc { RepositoryId = repo.RepositoryId, FolderId = sub.FolderId, DocName = "asm", FilenameUser = "asm.txt" };
            Assert.True(docs.Add(asm, System.IO.Path.Combine(work, "asm.txt").Replace("/", "\\"), false, "", part.DocId.ToString()), docs.ErrDescription);

            ESDmFolders related = docs.GetRelaDocFolders("doc", part.DocId.ToString());
            Assert.True(related != null, docs.ErrDescription);
            Assert.Equal(sub.PathId, Assert.Single(related).PathId);
            Assert.Equal(asm.DocId, Assert.Single(docs.GetAllDepend(part.DocId, false, sub.PathId)).DocId);
            Assert.Empty(docs.GetAllDepend(part.DocId, false, other.PathId));
        }
    }
}
