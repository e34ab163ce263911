''' <summary>A mobile query's filter (ES_MbQry).</summary>
<Collection("ES database")>
Public Class MbQryTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub QueryIsSavedAndReadBack()
        Dim q As New ESMbQry()
        q.Conn(db.App)
        q.QryId = "7301"
        q.IndexSpec = "<t.Item>"
        q.IndexDesc = "Item"
        Assert.True(q.Save(), q.ErrDescription)

        Dim read As New ESMbQry()
        read.Conn(db.App)
        Assert.True(read.GetOne("7301"), read.ErrDescription)
        Assert.Equal("<t.Item>", read.IndexSpec)
        Assert.Equal("Item", read.IndexDesc)

        q.IndexSpec = ""
        Assert.True(q.Save(), q.ErrDescription)
        Assert.Equal(0, db.Dba().ExecQuery("select 1 from ES_MbQry where QryId = 7301").rowCount)
    End Sub
End Class
