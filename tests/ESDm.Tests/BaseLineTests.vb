''' <summary>A repository's baseline (ES_DMBASELINE*): the revisions its documents had when it was made, downloaded later.</summary>
<Collection("ES database")>
Public Class BaseLineTests
    Private ReadOnly db As EsDatabase
    Private ReadOnly repos As RepositoryTests

    Public Sub New(db As EsDatabase)
        Me.db = db
        repos = New RepositoryTests(db)
    End Sub

    <Fact>
    Public Sub BaselineDownloadsTheRevisionsItWasMadeOf()
        Dim st As CESTypeConnState = db.As(repos.User())
        Dim repo As DmRepository = repos.NewRepository(st)
        Dim work As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("ESDm.Tests.bl"))
        IO.Directory.CreateDirectory(work)
        Dim local As String = IO.Path.Combine(work, "b.txt")
        IO.File.WriteAllText(local, "one")
        Dim doc As New DmDoc(st)
        doc.Init(0, 0, repo.repositoryId, repo.folderId, "B", "b.txt")
        Assert.True(doc.Add(local.Replace("/", "\")), doc.ErrDescription)

        Dim bl As New DmBaseLine(st)
        bl.Init(0, repo.repositoryId, "Release 1")
        Assert.True(bl.CreateBaseLine(), bl.ErrDescription)
        Dim other As New DmBaseLine(st)
        other.Init(0, repo.repositoryId)
        Assert.False(other.CheckNameIsUnique("Release 1"))
        Assert.True(other.CheckNameIsUnique("Release 2"), other.ErrDescription)

        ' The document moves on to its next revision.
        Assert.True(doc.CheckOut(IO.Path.Combine(work, "out").Replace("/", "\")), doc.ErrDescription)
        IO.File.WriteAllText(doc.localPath.Replace("\", "/"), "two")
        Assert.True(doc.CanCheckIn(), doc.ErrDescription)
        Assert.True(doc.CheckIn(doc.localPath, False), doc.ErrDescription)

        Dim saved As New DmBaseLine(st)
        Assert.True(saved.GetOne(bl.Key), saved.ErrDescription)
        Dim blDir As String = IO.Path.Combine(work, "baseline")
        Assert.True(saved.DownLoad(blDir.Replace("/", "\")), saved.ErrDescription)
        Assert.Equal("one", IO.File.ReadAllText(IO.Path.Combine(blDir, repo.name, "b.txt")))
    End Sub
End Class
