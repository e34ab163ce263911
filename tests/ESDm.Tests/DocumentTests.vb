''' <summary>A document's life in a repository folder: add, check out, check in, cancel a check-out, download, rename,
''' move and delete, with the file on the file server and the user's local copies in localDm.db.</summary>
<Collection("ES database")>
Public Class DocumentTests
    Private ReadOnly db As EsDatabase
    Private ReadOnly repos As RepositoryTests

    Public Sub New(db As EsDatabase)
        Me.db = db
        repos = New RepositoryTests(db)
    End Sub

    <Fact>
    Public Sub DocumentIsAddedCheckedOutCheckedInRenamedMovedAndDeleted()
        Dim st As CESTypeConnState = db.As(repos.User())
        Dim repo As DmRepository = repos.NewRepository(st)
        Dim docs As New DmFolder(st)
        docs.Init(0, "Docs", repo.folderId)
        Assert.True(docs.Save(), docs.ErrDescription)
        Dim work As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("ESDm.Tests.work"))
        IO.Directory.CreateDirectory(work)
        Dim local As String = IO.Path.Combine(work, "spec.txt")
        IO.File.WriteAllText(local, "first")

        Dim doc As New DmDoc(st)
        doc.Init(0, 0, repo.repositoryId, docs.folderId, "Spec", "spec.txt")
        Assert.True(doc.Add(local.Replace("/", "\")), doc.ErrDescription)
        Dim read As New DmDoc(st)
        Assert.True(read.GetOne(doc.docId), read.ErrDescription)
        Assert.Equal("Spec", read.docName)

        ' Checked out into a folder of its own, changed there and checked in as the next revision.
        Dim outDir As String = IO.Path.Combine(work, "out")
        Assert.True(read.CheckOut(outDir.Replace("/", "\")), read.ErrDescription)
        Dim outFile As String = read.localPath.Replace("\", "/")
        Assert.Equal("first", IO.File.ReadAllText(outFile))
        IO.File.WriteAllText(outFile, "second")
        Assert.True(read.CanCheckIn(), read.ErrDescription)
        Assert.True(read.CheckIn(read.localPath, False), read.ErrDescription)
        Assert.True(read.GetOne(doc.docId), read.ErrDescription)
        Assert.Equal(doc.revision + 1, read.revision)

        Assert.True(read.CheckOut(outDir.Replace("/", "\")), read.ErrDescription)
        Assert.True(read.CancelCheckOut(), read.ErrDescription)
        Dim copyDir As String = IO.Path.Combine(work, "copy")
        Assert.True(read.DownLoad(copyDir.Replace("/", "\"), False, True), read.ErrDescription)
        Assert.Equal("second", IO.File.ReadAllText(IO.Path.Combine(copyDir, "spec.txt")))

        Assert.True(read.Rename("Specification", "specification.txt"), read.ErrDescription)
        Dim archive As New DmFolder(st)
        archive.Init(0, "Archive", repo.folderId)
        Assert.True(archive.Save(), archive.ErrDescription)
        Assert.True(read.ChangeFolder(archive.folderId), read.ErrDescription)
        Dim moved As New DmDoc(st)
        Assert.True(moved.GetOne(doc.docId), moved.ErrDescription)
        Assert.Equal("specification.txt", moved.filenameUser)
        Assert.Equal(archive.folderId, moved.folderId)

        Assert.True(moved.Delete(), moved.ErrDescription)
        Assert.False(New DmDoc(st).GetOne(doc.docId))
    End Sub

    <Fact>
    Public Sub DocumentsAreFoundByNameAPageAtATime()
        Dim u As ESUser = repos.User()
        Dim st As CESTypeConnState = db.As(u)
        Dim repo As DmRepository = repos.NewRepository(st)
        Dim work As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("ESDm.Tests.find"))
        IO.Directory.CreateDirectory(work)
        For Each name As String In {"Plan A", "Plan B", "Plan C", "Plan D", "Plan E", "Plan F", "Report"}
            Dim local As String = IO.Path.Combine(work, name & ".txt")
            IO.File.WriteAllText(local, name)
            Dim doc As New DmDoc(st)
            doc.Init(0, 0, repo.repositoryId, repo.folderId, name, name & ".txt")
            Assert.True(doc.Add(local.Replace("/", "\")), doc.ErrDescription)
        Next

        Dim docs As New DmDocs(st)
        docs.findCond = New FindCond With {.UserId = u.Id, .DMId = repo.repositoryId, .Folder = "", .DocName = "Plan",
            .FileName = "", .CheckInName = "", .CheckInMes = ""}
        Dim rowCount As Integer
        Assert.True(docs.FindAll(2, 1, "DOC_NAME", SortOrder.Ascending, rowCount, False), docs.ErrDescription)
        Assert.Equal(6, rowCount)
        Assert.Equal({"Plan A", "Plan B"}, docs.List.Select(Function(d) d.docName).ToArray())
        ' A middle page is numbered in a temp table (#Qry), the last one read from the end.
        Assert.True(docs.FindAll(2, 2, "DOC_NAME", SortOrder.Ascending, rowCount, False), docs.ErrDescription)
        Assert.Equal({"Plan C", "Plan D"}, docs.List.Select(Function(d) d.docName).ToArray())
        Assert.True(docs.FindAll(2, 3, "DOC_NAME", SortOrder.Ascending, rowCount, False), docs.ErrDescription)
        Assert.Equal({"Plan E", "Plan F"}, docs.List.Select(Function(d) d.docName).ToArray())

        ' Someone without rights on the repository finds nothing.
        docs.findCond.UserId = repos.User().Id
        Assert.True(docs.FindAll(2, 1, "DOC_NAME", SortOrder.Ascending, rowCount, False), docs.ErrDescription)
        Assert.Equal(0, docs.Count)
    End Sub

    <Fact>
    Public Sub NewDocumentLinksItsFormUnderItsOwnRevision()
        Dim st As CESTypeConnState = db.As(repos.User())
        Dim repo As DmRepository = repos.NewRepository(st)
        Dim work As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("ESDm.Tests.rc"))
        IO.Directory.CreateDirectory(work)
        Dim local As String = IO.Path.Combine(work, "form.txt")
        IO.File.WriteAllText(local, "form")
        Dim doc As New DmDoc(st)
        doc.Init(0, 0, repo.repositoryId, repo.folderId, "Form", "form.txt")
        Assert.True(doc.Add(local.Replace("/", "\"), False, "", "", "RC1", "RT1", CommonLib.CesEnum_DocMatch.EveryRevisionHasOneRc), doc.ErrDescription)
        Dim rs As IESRecordset = db.Dba().ExecQuery("select REVISION from ES_DMDOC_RC where DOC_ID = " & doc.docId)
        Assert.Equal(1, rs.rowCount)
        Assert.Equal(1, rs.fieldsInt(0))
    End Sub

    <Fact>
    Public Sub CheckedOutFileWithoutExtensionIsFoundByItsLocalPath()
        Dim st As CESTypeConnState = db.As(repos.User())
        Dim repo As DmRepository = repos.NewRepository(st)
        ' No dot anywhere in the local path.
        Dim work As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("ESDmLocal"))
        IO.Directory.CreateDirectory(work)
        Dim local As String = IO.Path.Combine(work, "README")
        IO.File.WriteAllText(local, "read me")
        Dim doc As New DmDoc(st)
        doc.Init(0, 0, repo.repositoryId, repo.folderId, "Readme", "README")
        Assert.True(doc.Add(local.Replace("/", "\")), doc.ErrDescription)
        Assert.True(doc.CheckOut(IO.Path.Combine(work, "out").Replace("/", "\")), doc.ErrDescription)
        Dim found As New DmDoc(st)
        Assert.True(found.getInfoLocal(doc.localPath), found.ErrDescription)
        Assert.Equal(doc.docId, found.docId)
    End Sub
End Class
