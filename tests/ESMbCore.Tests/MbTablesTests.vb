''' <summary>A template's mobile tables (ES_MbRTTS/ES_MbRTFS), taken from the template's tables.</summary>
<Collection("ES database")>
Public Class MbTablesTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub TablesCopiedFromTheTemplateAreSavedAndReadBack()
        Dim u As New ESUser With {.Id = 990000 + New Random().Next(9999), .Login = db.Unique("u")}
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(db.As(u), table)
        Dim rtTables As New ESRtTables()
        table.Style = 2
        rtTables.Add(table)

        Dim mb As New EsMbTables(db.App)
        Dim t As EsMbTable = mb.NewTable(table.Id)
        t.title = "Orders"
        t.r = 1
        t.w = 1
        ' A field the phone may write: GetAll(rtId, "w") reads back the writable tables and fields alone.
        Dim f As EsMbField = t.fields.NewField(table.Fields.Item(0).Id)
        f.title = "Item"
        f.w = 1
        Assert.True(mb.CopyFromEsXlTables(rtTables), mb.ErrDescription)
        Assert.Equal(2, t.style)
        Assert.True(mb.Save(tmp.RtId), mb.ErrDescription)
        Assert.True(mb.Save(tmp.RtId), mb.ErrDescription)

        Dim read As New EsMbTables(db.App)
        Assert.True(read.GetAll(tmp.RtId, "w"), read.ErrDescription)
        Assert.Equal(1, read.Count)
        Assert.Equal("Orders", read.Item(0).title)
        Assert.Equal(1, read.Item(0).fields.Count)
        Assert.True(read.ExistsFld(table.Fields.Item(0).Id))
    End Sub
End Class
