''' <summary>The initial data that a case hands the case opened next (CVbaPub: PushFldsPair, then TransData into the new
''' case's local tables), on a template saved through the core, as the signed-in user.</summary>
<Collection("ES database")>
Public Class CaseInitDataTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>A simple table's field given two fixed values takes the last.</summary>
    <Fact>
    Public Sub SimpleFieldTakesTheLastOfItsValues()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim tables As ESRtTables = repo.GetAll(tmp.RtId, True, False, False)
        Dim t As ESRtTable = tables.Item(table.Name)
        Dim xt As New XlTable With {.TabId = t.Id, .Style = CESEnum_TabStyle.simple}
        xt.AddFld(New XlField With {.LocalName = "fld" & t.Fields.Item("Item").Id, .Parent = xt})
        Dim xts As New XlTables()
        xts.Add(xt)

        Dim pub As New CVbaPub()
        Dim local As IDBAccessor = ES_Pub_Functions.DBHelper.CreateDba2Local(st.db, "")
        Assert.True(local.ExecSql("drop table if exists " & xt.LocalName), local.errDescription)
        Assert.True(local.ExecSql("create table " & xt.LocalName & " (keyValue varchar(50), fld" & t.Fields.Item("Item").Id & " varchar(50))"), local.errDescription)
        Assert.True(local.ExecSql("insert into " & xt.LocalName & " values ('K2', '')"), local.errDescription)
        pub.InitRt(tmp.RtId, tables)
        pub.PushFldsPair(table.Name & ".Item", "Bolt", True)
        pub.PushFldsPair(table.Name & ".Item", "Nut", True)
        pub.TransData("K2", "K1", tables, xts, xts, "")
        Assert.Equal("Nut", CStr(local.ExecQuery("select fld" & t.Fields.Item("Item").Id & " from " & xt.LocalName).fields(0)))
    End Sub
End Class
