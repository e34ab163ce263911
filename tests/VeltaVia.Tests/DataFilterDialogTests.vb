''' <summary>A data filter saved through its dialog (frmDat_SaveFilter) with the core's cDataFilterRepo, as the signed-in user.</summary>
<Collection("ES database")>
Public Class DataFilterDialogTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub FilterIsSavedWithTheNameDescriptionAndTypeEntered()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim name As String = db.Unique("Open orders")
        Dim filter As New CESType_DataFilter With {.UserId = st.loginInfo.userId, .RtId = db.Unique("rt"), .DataFilter = "<Filter/>"}
        Dim dlg As New frmDat_SaveFilter()
        AddHandler dlg.Shown, Sub()
                                  dlg.Controls.Find("txtName", True).Single().Text = name
                                  dlg.Controls.Find("txtDesc", True).Single().Text = "not yet delivered"
                                  CType(dlg.Controls.Find("cboType", True).Single(), Ocx11.MyCbo).ItemData = 1
                                  CType(dlg.Controls.Find("btnOk", True).Single(), Button).PerformClick()
                              End Sub
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(filter))
        Assert.True(filter.DfId > 0)

        Dim repo As New cDataFilterRepo()
        repo.Connect(st, "", "")
        Assert.True(repo.ExistsName(0, name), repo.ErrDescription)
        Dim saved As CESType_DataFilter = repo.GetAll(st.loginInfo.userId, filter.RtId).Item(0)
        Assert.Equal(name, saved.FilterName)
        Assert.Equal("not yet delivered", saved.FilterDesc)
        Assert.Equal(1, saved.DataType)
    End Sub

    ''' <summary>A name typed with spaces around it is saved as the repeat check reads it, trimmed.</summary>
    <Fact>
    Public Sub FilterNameIsSavedTrimmed()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim name As String = db.Unique("Late orders")
        Dim filter As New CESType_DataFilter With {.UserId = st.loginInfo.userId, .RtId = db.Unique("rt"), .DataFilter = "<Filter/>"}
        Dim dlg As New frmDat_SaveFilter()
        AddHandler dlg.Shown, Sub()
                                  dlg.Controls.Find("txtName", True).Single().Text = "  " & name & " "
                                  CType(dlg.Controls.Find("cboType", True).Single(), Ocx11.MyCbo).ItemData = 1
                                  CType(dlg.Controls.Find("btnOk", True).Single(), Button).PerformClick()
                              End Sub
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(filter))
        Dim repo As New cDataFilterRepo()
        repo.Connect(st, "", "")
        Assert.Equal(name, repo.GetAll(st.loginInfo.userId, filter.RtId).Item(0).FilterName)
    End Sub

    ''' <summary>A condition made in the filter's conditions (uo_DataFilter on the template's tables, as frmDat_DataFilter
    ''' joins it): it comes out as the core's filter XML, which the template's tables resolve to their real names.</summary>
    <Fact>
    Public Sub ConditionBecomesTheCoresFilter()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim tables As ESRtTables = repo.GetAll(tmp.RtId, True, False, False)
        Dim fld As ESRtField = tables.Item(table.Name).Fields.Item("Item")
        fld.IsFindFld = True

        Dim conditions As New uo_DataFilter()
        conditions.Init(DataFilterFunc.FilterTablesToXml(tables))
        conditions.AddFlds(tables.Item(table.Name).Id & "." & fld.Id)
        conditions.grd.Rows(0).Cells(2).Value = "Bolt"
        Dim filter As String = "", desc As String = ""
        Assert.True(conditions.MakeFilter("And", filter, desc))
        Assert.Equal(table.Name & ".Item = Bolt", desc)

        Dim resolved As New Xml.XmlDocument()
        resolved.LoadXml(tables.ReplaceFilterFlds(filter))
        Dim cond As Xml.XmlElement = CType(resolved.DocumentElement.SelectSingleNode("cond"), Xml.XmlElement)
        Assert.Equal("and", resolved.DocumentElement.GetAttribute("op"))
        Assert.Equal(fld.RealName, cond.GetAttribute("rtfName"))
        Assert.Equal("=", cond.GetAttribute("op1"))
        Assert.Equal("Bolt", cond.GetAttribute("v1"))
    End Sub
End Class
