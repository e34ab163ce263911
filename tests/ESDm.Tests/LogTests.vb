''' <summary>The audit log of a repository and of its documents (ES_DMLOG, ES_DMLOG_DETAIL), written for the logged-in session.</summary>
<Collection("ES database")>
Public Class LogTests
    Private ReadOnly db As EsDatabase
    Private ReadOnly repos As RepositoryTests

    Public Sub New(db As EsDatabase)
        Me.db = db
        repos = New RepositoryTests(db)
    End Sub

    <Fact>
    Public Sub RepositoryAndDocumentActionsAreLoggedForTheSession()
        Dim u As ESUser = repos.User()
        EsDatabase.Exec(db.Dba("ESSystem"), String.Format("insert into ES_SesLog (SesId, UserId, UserLogin, Computer, Ip) values ({0}, {0}, '{1}', 'pc1', '10.0.0.1')", u.Id, u.Login))
        Dim st As CESTypeConnState = db.As(u)
        st.loginInfo.sesId = CStr(u.Id)
        Dim repo As DmRepository = repos.NewRepository(st)
        Dim work As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("ESDm.Tests.log"))
        IO.Directory.CreateDirectory(work)
        Dim local As String = IO.Path.Combine(work, "a.txt")
        IO.File.WriteAllText(local, "a")
        Dim doc As New DmDoc(st)
        doc.Init(0, 0, repo.repositoryId, repo.folderId, "A", "a.txt")
        Assert.True(doc.Add(local.Replace("/", "\")), doc.ErrDescription)
        Assert.True(doc.CheckOut(IO.Path.Combine(work, "out").Replace("/", "\")), doc.ErrDescription)

        Dim logs As New DmLogs(st)
        Dim rs As IESRecordset = logs.GetAll(doc.docId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, 0, 1, "OP_TIME", SortOrder.Ascending)
        Assert.NotNull(rs)
        Dim ops As New List(Of Integer)
        While Not rs.eof
            ops.Add(rs.fieldsInt("OP_TYPE"))
            Assert.Equal(u.Name, rs.fieldsText("USER_NAME"))
            rs.MoveNext()
        End While
        Assert.Equal({CInt(CESENUM_DMLOG_OPTYPE.kDmLogOpAdd), CInt(CESENUM_DMLOG_OPTYPE.kDmLogOpCheckOut)}, ops.ToArray())

        rs = logs.GetAll(repo.repositoryId, CESENUM_DMLOG_OBJTYPE.kObjIsRepository)
        Assert.Equal(3, rs.rowCount)
        ' The entries' names come from the library's string table.
        Dim funcs As New List(Of String)
        While Not rs.eof
            funcs.Add(rs.fieldsText("FUNC_NAME"))
            rs.MoveNext()
        End While
        Assert.Contains("文档库-新建", funcs)
    End Sub
End Class
