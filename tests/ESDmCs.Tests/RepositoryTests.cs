using System;
using System.IO;
using CLDBCommon;
using ES_Tests;
using Xunit;

namespace ESDmCs.Tests
{
    /// <summary>A repository on the file server (ClESNfs stand-in, files under ESNFS_ROOT), its folder tree and folder rights.</summary>
    [Collection("ES database")]
    public class RepositoryTests
    {
        private readonly EsDatabase db;
        private static int s_user = 970000 + new Random().Next(9999) * 10;

        public RepositoryTests(EsDatabase db)
        {
            this.db = db;
            Environment.SetEnvironmentVariable("ESNFS_ROOT", Path.Combine(Path.GetTempPath(), "ESDmCs.Tests.nfs"));
        }

        internal ESUser User()
        {
            int n = ++s_user;
            return new ESUser { Id = n, Login = db.Unique("u"), Name = "User " + n };
        }

        /// <summary>The application's connection state of u signed in: his session in ESSystem's ES_SesLog, its id in sesId.</summary>
        internal CESTypeConnState SignedIn(ESUser u)
        {
            EsDatabase.Exec(db.Dba("ESSystem"), string.Format("insert into ES_SesLog (SesId, UserId, UserLogin, Computer, Ip) values ({0}, {0}, '{1}', 'pc1', '10.0.0.1')", u.Id, u.Login));
            CESTypeConnState st = db.As(u);
            st.loginInfo.sesId = u.Id.ToString();
            return st;
        }

        /// <summary>A repository saved as the repository dialog saves one, under D:\dm on the file server.</summary>
        internal ESDm NewRepository(CESTypeConnState st)
        {
            Directory.CreateDirectory(ClESNfs.NFS_Cmd.LocalPath(@"D:\dm"));
            ESDmRepository repo = new ESDmRepository(st);
            ESDm x = new ESDm { Name = db.Unique("Repo"), Server = "127.0.0.1", Port = 7777, WinUser = "nfs", WinUserPwd = "",
                Phypath = @"D:\dm\" + db.Unique("repo") };
            Assert.True(repo.Save(x), repo.ErrDescription);
            return x;
        }

        internal ESDmFolder NewFolder(CESTypeConnState st, string name, int parentId)
        {
            ESDmFolderRepo folders = new ESDmFolderRepo(st);
            ESDmFolder f = new ESDmFolder { FolderName = name, ParentFolderId = parentId };
            Assert.True(folders.Save(f), folders.ErrDescription);
            return folders.GetOne(f.FolderId);
        }

        [Fact]
        public void RepositoryWithAFolderTreeAndFolderRights()
        {
            ESUser manager = db.NewUser("pw"), reader = db.NewUser("pw");
            CESTypeConnState st = db.As(manager);
            ESDm repo = NewRepository(st);
            Assert.True(Directory.Exists(ClESNfs.NFS_Cmd.LocalPath(repo.Phypath + @"\trunk")));

            ESDmFolder docs = NewFolder(st, "Docs", repo.FolderId);
            ESDmFolder drawings = NewFolder(st, "Drawings", docs.FolderId);
            Assert.Equal("." + repo.FolderId + "." + docs.FolderId + "." + drawings.FolderId + ".", drawings.PathId);
            Assert.Equal(repo.Name + @"\Docs\Drawings", drawings.PathName);
            Assert.Equal(repo.RepositoryId, drawings.RepositoryId);
            ESDmFolderRepo folders = new ESDmFolderRepo(st);
            Assert.False(folders.CheckNameIsUnique(new ESDmFolder { FolderName = "Drawings", ParentFolderId = docs.FolderId }));

            // The repository's creator manages it; a reader has no rights until Docs grants him read.
            ESDmFolderUseAuth useAuth = null;
            Assert.True(folders.GetUseAuth(ref useAuth, manager.Id, drawings.FolderId), folders.ErrDescription);
            Assert.True(useAuth.r && useAuth.c && useAuth.m);
            ESDmFolderRepo asReader = new ESDmFolderRepo(db.As(reader));
            Assert.True(asReader.GetUseAuth(ref useAuth, reader.Id, docs.FolderId), asReader.ErrDescription);
            Assert.False(useAuth.r);

            ESDmAuths auths = new ESDmAuths();
            auths.Add(new ESDmAuth { FolderId = docs.FolderId, UserOrRole = 1, UserId = reader.Id, R = true });
            Assert.True(folders.SaveAuth(docs.FolderId, auths), folders.ErrDescription);
            Assert.True(asReader.GetUseAuth(ref useAuth, reader.Id, docs.FolderId), asReader.ErrDescription);
            Assert.True(useAuth.r);
            Assert.False(useAuth.c);
            Assert.Contains(folders.GetAuthOnDesign(docs.FolderId), a => a.UserId == reader.Id && a.R && !a.C);
            ESDmFolders visible = asReader.GetAllWithAuth(reader.Id);
            Assert.True(visible != null, asReader.ErrDescription);
            Assert.Contains(visible, f => f.FolderId == docs.FolderId && f.UseAuth.r);

            // A second manager manages every folder of the repository.
            ESDmRepository repos = new ESDmRepository(st);
            Assert.True(repos.SaveManager(repo.RepositoryId, manager.Id + "," + reader.Id), repos.ErrDescription);
            string ids = "", names = "";
            Assert.True(repos.GetManager(repo.RepositoryId, ref ids, ref names), repos.ErrDescription);
            Assert.Contains(reader.Id.ToString(), ids.Split(','));
            Assert.Contains(repos.GetAllCanManage(reader.Id), r => r.RepositoryId == repo.RepositoryId);
            Assert.True(asReader.GetUseAuth(ref useAuth, reader.Id, drawings.FolderId), asReader.ErrDescription);
            Assert.True(useAuth.m && useAuth.d);

            // Renamed, the repository's root folder takes the new name, and the paths below it.
            ESDm saved = repos.GetOne(repo.RepositoryId);
            saved.Name = db.Unique("Renamed");
            Assert.True(repos.Save(saved), repos.ErrDescription);
            Assert.Equal(saved.Name + @"\Docs\Drawings", folders.GetOne(drawings.FolderId).PathName);
        }

        [Fact]
        public void FolderGivenRightsOfItsOwnNoLongerTakesThoseAboveIt()
        {
            ESUser manager = db.NewUser("pw"), reader = db.NewUser("pw");
            CESTypeConnState st = db.As(manager);
            ESDmFolder docs = NewFolder(st, "Docs", NewRepository(st).FolderId);
            ESDmFolder own = NewFolder(st, "Own", docs.FolderId);
            ESDmFolderRepo folders = new ESDmFolderRepo(st);
            ESDmAuths auths = new ESDmAuths();
            auths.Add(new ESDmAuth { FolderId = docs.FolderId, UserOrRole = 1, UserId = reader.Id, R = true });
            Assert.True(folders.SaveAuth(docs.FolderId, auths), folders.ErrDescription);
            ESDmAuths ownAuths = new ESDmAuths();
            ownAuths.Add(new ESDmAuth { FolderId = own.FolderId, UserOrRole = 1, UserId = reader.Id, SaveAs = true });
            Assert.True(folders.SaveAuth(own.FolderId, ownAuths), folders.ErrDescription);

            ESDmFolderUseAuth useAuth = null;
            ESDmFolderRepo asReader = new ESDmFolderRepo(db.As(reader));
            Assert.True(asReader.GetUseAuth(ref useAuth, reader.Id, own.FolderId), asReader.ErrDescription);
            Assert.True(useAuth.saveAs && !useAuth.r);
        }

        [Fact]
        public void ManagersStayWhenSavingThemFails()
        {
            ESUser manager = db.NewUser("pw");
            CESTypeConnState st = db.As(manager);
            ESDm repo = NewRepository(st);
            ESDmRepository repos = new ESDmRepository(st);
            Assert.False(repos.SaveManager(repo.RepositoryId, manager.Id + ",x"));
            ESDm saved = repos.GetOne(repo.RepositoryId);
            saved.Name = db.Unique("Renamed");
            Assert.True(repos.Save(saved), repos.ErrDescription);
            string ids = "", names = "";
            Assert.True(new ESDmRepository(st).GetManager(repo.RepositoryId, ref ids, ref names));
            Assert.Equal(manager.Id.ToString(), ids);
        }

        [Fact]
        public void RepositorySizeCountsTwoThousandGigabytesAndMore()
        {
            CESTypeConnState st = db.As(User());
            ESDm repo = NewRepository(st);
            ESDmDoc doc = DocumentTests.NewDoc(new ESDmDocRepo(st), repo, repo.FolderId, DocumentTests.Work(db, "ESDmCs.Tests.size"), "big.bin", "b");
            EsDatabase.Exec(db.Dba(), "update ES_DMDOC set SIZE_G = 2048, SIZE_M = 0, SIZE_B = 0 where DOC_ID = " + doc.DocId);
            ESDmRepository repos = new ESDmRepository(st);
            long total = 0;
            int n = 0;
            string size = "";
            Assert.True(repos.GetFilesInfo(repo.RepositoryId, ref total, ref n, ref size), repos.ErrDescription);
            Assert.Equal(2048L * 1024 * 1024, total);
        }

        [Fact]
        public void FolderIsDeletedWithItsDocumentsOnlyWhenNoneIsCheckedOut()
        {
            CESTypeConnState st = db.As(User());
            ESDm repo = NewRepository(st);
            ESDmFolder old = NewFolder(st, "Old", repo.FolderId);
            ESDmDocRepo docs = new ESDmDocRepo(st);
            string work = DocumentTests.Work(db, "ESDmCs.Tests.del");
            ESDmDoc doc = DocumentTests.NewDoc(docs, repo, NewFolder(st, "Inner", old.FolderId).FolderId, work, "d.txt", "d");
            string file = ClESNfs.NFS_Cmd.LocalPath(repo.Phypath + doc.RelativePhyPath);
            Assert.True(File.Exists(file));
            Assert.True(docs.CheckOut(doc, Path.Combine(work, "out").Replace("/", "\\")), docs.ErrDescription);

            ESDmFolderRepo folders = new ESDmFolderRepo(st);
            Assert.False(folders.Delete(old.FolderId), "a folder holding a checked-out document stays");
            Assert.True(docs.CancelCheckOut(docs.GetOne(doc.DocId)), docs.ErrDescription);
            Assert.True(folders.Delete(old.FolderId), folders.ErrDescription);
            Assert.Null(folders.GetOne(old.FolderId));
            Assert.Null(docs.GetOne(doc.DocId));
            Assert.False(File.Exists(file));
        }
    }
}
