''' <summary>The mobile functions (ES_MbFunc): a user's menu, and saving, reading, checking and deleting a function.</summary>
<Collection("ES database")>
Public Class MbFuncTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>A user of the application; the menu takes only the user's id.</summary>
    Private Function User() As ESUser
        Static n As Integer = 990000 + New Random().Next(9999) * 10
        n += 1
        Return New ESUser With {.Id = n, .Login = db.Unique("u")}
    End Function

    Private Function NewFunc(rtId As String) As EsMbFunc
        Dim f As New EsMbFunc(db.App)
        f.Init(0, db.Unique("FN"), db.Unique("Func"), 0, rtId, EsMbConst.Enum_FuncOpType.fill)
        Return f
    End Function

    <Fact>
    Public Sub UsersMenuHoldsTheFunctionsOfTemplatesTheyMayFill()
        Dim allowed As ESUser = User()
        Dim other As ESUser = User()
        Dim repo As New cTmpRepo()
        repo.Connect(db.As(allowed), "", "")
        Dim tmp As New cTmp With {.Name = db.Unique("Orders")}
        tmp.No = tmp.Name
        Assert.True(repo.Add(tmp, ""), repo.ErrDescription)
        EsDatabase.Exec(db.Dba(), String.Format("insert into ES_Acl (AuthId, ObjId, UserId, RoleId, R, C) values ({0}, {1}, {2}, 0, 1, 1)", tmp.ObjId * 10, tmp.ObjId, allowed.Id))
        Dim f As EsMbFunc = NewFunc(tmp.RtId)
        Assert.True(f.Save(), f.ErrDescription)

        Dim menu As New EsMbFuncs(db.App)
        Assert.True(menu.GetAllOfUser(allowed.Id, False), menu.ErrDescription)
        Assert.Contains(menu.List, Function(x) x.funcName = f.funcName AndAlso x.linkId = tmp.RtId)
        Assert.True(menu.GetAllOfUser(other.Id, False), menu.ErrDescription)
        Assert.DoesNotContain(menu.List, Function(x) x.funcName = f.funcName)
        Assert.False(menu.GetAllOfUser(allowed.Id, True))
    End Sub

    <Fact>
    Public Sub FunctionIsSavedReadCheckedAndDeleted()
        Dim f As EsMbFunc = NewFunc(db.Unique("R"))
        Assert.Equal(0, f.CheckUnique())
        Assert.True(f.Save(), f.ErrDescription)
        ' Saved again after an edit, the function is updated, not inserted a second time.
        f.funcName = db.Unique("Func")
        Assert.True(f.Save(), f.ErrDescription)

        Dim read As New EsMbFunc(db.App)
        Assert.True(read.GetOne(f.funcName, EsMbFunc.CESENUM_MBFUNC_FILTER.kFilterName), read.ErrDescription)
        Assert.True(read.funcId > 0)
        Assert.Equal(f.funcNo, read.funcNo)
        Assert.Equal(f.linkId, read.linkId)

        Dim sameNo As EsMbFunc = NewFunc(db.Unique("R"))
        sameNo.funcNo = f.funcNo
        Assert.Equal(1, sameNo.CheckUnique())
        Dim sameName As EsMbFunc = NewFunc(db.Unique("R"))
        sameName.funcName = f.funcName
        Assert.Equal(2, sameName.CheckUnique())
        Dim sameLink As EsMbFunc = NewFunc(f.linkId)
        Assert.Equal(3, sameLink.CheckUnique())
        Assert.Equal(0, read.CheckUnique())

        Assert.True(read.Delete(read.funcId), read.ErrDescription)
        Assert.False(New EsMbFunc(db.App).GetOne(read.funcId))
        Assert.False(read.Delete(0))
    End Sub
End Class

''' <summary>A mobile function exported to XML (ToXml2) and imported back into a template (FromXml2).</summary>
<Collection("ES database")>
Public Class MbFuncXmlTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub FunctionIsExportedAndImported()
        Dim f As New EsMbFunc(db.App)
        f.Init(0, db.Unique("FN"), db.Unique("Func"), 0, db.Unique("R"), EsMbConst.Enum_FuncOpType.dataQuery)
        Assert.True(f.Save(), f.ErrDescription)
        Assert.True(f.GetOne(f.funcName, EsMbFunc.CESENUM_MBFUNC_FILTER.kFilterName), f.ErrDescription)
        Dim xml As String = ""
        Assert.True(f.ToXml2(xml), f.ErrDescription)

        Dim doc As New System.Xml.XmlDocument()
        doc.LoadXml(xml)
        Dim rtId As String = db.Unique("R")
        Dim imported As New EsMbFunc(db.App)
        Assert.True(imported.FromXml2(doc.DocumentElement, rtId, New ESRtTables()), imported.ErrDescription)
        Dim read As New EsMbFunc(db.App)
        Assert.True(read.GetOne(imported.funcId), read.ErrDescription)
        Assert.NotEqual(f.funcId, read.funcId)
        Assert.Equal(f.funcName, read.funcName)
        Assert.Equal(rtId, read.linkId)
        Assert.Equal(EsMbConst.Enum_FuncOpType.dataQuery, read.opType)
        Assert.NotEqual(f.funcNo, read.funcNo)
    End Sub

    ''' <summary>The older package (MbFuncs and MbTmp) keeps only the index fields that the target's tables hold, by their ids there.</summary>
    <Fact>
    Public Sub OlderPackageImportsTheTemplatesIndexByTheTargetsFieldIds()
        Dim u As New ESUser With {.Id = 990000 + New Random().Next(9999), .Login = db.Unique("u")}
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(db.As(u), table)
        Dim tabs As New ESRtTables()
        tabs.Add(table)
        Dim doc As New System.Xml.XmlDocument()
        doc.LoadXml(String.Format("<MbModule><MbFuncs><MbFunc FuncName=""{0}"" LinkName=""{0}"" LinkType=""0"" OpType=""0""/></MbFuncs>" &
            "<MbTmp Title=""T"" IndexDesc=""&lt;{1}.Item&gt;,&lt;{1}.Gone&gt;"" OnlyShowCompleteFlds=""0""><MbTables/></MbTmp></MbModule>", db.Unique("Func"), table.Name))

        Dim funcs As New EsMbFuncs(db.App)
        Assert.True(funcs.FromXml(doc.DocumentElement, tmp.RtId, tabs), funcs.ErrDescription)
        Dim w As New cESParams()
        w.SetText(0, "RtId", tmp.RtId)
        Assert.Equal("<T" & table.Id & ".F" & table.Fields.Item(0).Id & ">", db.Dba().SelectTable("ES_MbTmp", "IndexSpec", w).fieldsText("IndexSpec"))
    End Sub
End Class
