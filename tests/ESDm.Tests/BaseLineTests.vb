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

    <Fact>
    Public Sub DeletingAnotherRepositorysBaselineIsLoggedUnderThatRepository()
        Dim u As ESUser = repos.User()
        EsDatabase.Exec(db.Dba("ESSystem"), String.Format("insert into ES_SesLog (SesId, UserId, UserLogin, Computer, Ip) values ({0}, {0}, '{1}', 'pc1', '10.0.0.1')", u.Id, u.Login))
        Dim st As CESTypeConnState = db.As(u)
        st.loginInfo.sesId = CStr(u.Id)
        Dim first As DmRepository = repos.NewRepository(st)
        Dim second As DmRepository = repos.NewRepository(st)
        Dim bl As New DmBaseLine(st)
        bl.Init(0, second.repositoryId, "Release 1")
        Assert.True(bl.CreateBaseLine(), bl.ErrDescription)

        ' Deleted through an object of the first repository, as by its id.
        Dim other As New DmBaseLine(st)
        other.Init(0, first.repositoryId)
        Assert.True(other.Delete(CInt(bl.Key)), other.ErrDescription)
        Assert.Equal(first.repositoryId, other.repositoryId)
        Dim rs As IESRecordset = db.Dba().ExecQuery(String.Format("select REPOSITORY_ID from ES_DMLOG_DETAIL where OBJECT_ID = {0} and OBJECT_TYPE = {1} and OP_TYPE = {2}",
            bl.Key, CInt(CESENUM_DMLOG_OBJTYPE.kObjIsBaseLine), CInt(CESENUM_DMLOG_OPTYPE.kDmLogOpDelete)))
        Assert.Equal(1, rs.rowCount)
        Assert.Equal(second.repositoryId, rs.fieldsInt(0))
    End Sub
End Class
