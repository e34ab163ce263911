''' <summary>The table and field design dialogs on a template table of the core (EsDatabase.NewTemplate), as the signed-in
''' designer.</summary>
<Collection("ES database")>
Public Class TableDialogTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>A field's properties (frmDgn_Tables' dialog): the new name, prompt and flags go into the field and
    ''' are saved with it.</summary>
    <Fact>
    Public Sub FieldPropertiesAreWrittenIntoTheField()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        gModule.g_oHome = New ESHome()
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        ' The template's tables as frmDgn_Tables reads them.
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim tables As ESRtTables = repo.GetAll(tmp.RtId, True, False, False)
        Assert.NotNull(tables)
        table = tables.Item(table.Name)
        Dim field As ESRtField = table.Fields.Item(0)
        ' The data types the designer picks from: the field's, and the identity type that the list leaves out.
        Dim ddRepo As New ESDataDomainRepo()
        ddRepo.Connect(st, "", "")
        Dim text As New ESDataDomain With {.Name = db.Unique("Text"), .BaseType = CESEnum_BaseType.esBaseTypeString, .DataLen = 50}
        Dim identity As New ESDataDomain With {.Name = db.Unique("Id"), .BaseType = CESEnum_BaseType.esBaseTypeNum, .IsIdentity = True}
        Assert.True(ddRepo.Save(text), ddRepo.ErrDescription)
        Assert.True(ddRepo.Save(identity), ddRepo.ErrDescription)
        field.DataType = text.Name

        Dim dlg As New frmDgn_FldProp()
        AddHandler dlg.Shown, Sub()
                                  dlg.Controls.Find("txtFldName", True).Single().Text = "Article"
                                  dlg.Controls.Find("txtPrompt", True).Single().Text = "What is ordered"
                                  CType(dlg.Controls.Find("chkNotNull", True).Single(), CheckBox).Checked = True
                                  CType(dlg.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                              End Sub
        Dim watch As New DialogWatch()
        Dim result As DialogResult = dlg.ShowAndReturn(field, table, tables, 0)
        Assert.Empty(watch.Seen)
        Assert.Equal(DialogResult.OK, result)
        Assert.Equal("Article", field.Name)
        Assert.Equal("What is ordered", field.Prompt)
        Assert.True(field.NotNull)
        ' Saved at once (cESM.SaveTabFld): the table read again has the renamed field.
        Dim saved As ESRtField = repo.GetAll(tmp.RtId, True, False, False).Item(table.Name).Fields.Item("Article")
        Assert.Equal("What is ordered", saved.Prompt)
        ' The table's column is renamed with it.
        Assert.Equal(1L, CLng(db.Dba().ExecQuery("select count(*) from information_schema.columns where table_name = '" & field.DtName.ToLower() & "' and column_name = 'article'").fields(0)))
    End Sub

    ''' <summary>Fingerprint input turned off on a field that compared fingerprints against a template table: the
    ''' field is saved without it, and the template table's lists, on the page that went with it, are not asked for.</summary>
    <Fact>
    Public Sub FieldWithFingerprintInputTurnedOffIsSaved()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        gModule.g_oHome = New ESHome() With {.UseFingerPrint = True}
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim tables As ESRtTables = repo.GetAll(tmp.RtId, True, False, False)
        table = tables.Item(table.Name)
        Dim field As ESRtField = table.Fields.Item(0)
        Dim ddRepo As New ESDataDomainRepo()
        ddRepo.Connect(st, "", "")
        Dim text As New ESDataDomain With {.Name = db.Unique("Text"), .BaseType = CESEnum_BaseType.esBaseTypeString, .DataLen = 50}
        Assert.True(ddRepo.Save(text), ddRepo.ErrDescription)
        field.DataType = text.Name
        field.InputFingerPrint = True
        field.FpTmpSource = 1

        Dim dlg As New frmDgn_FldProp()
        AddHandler dlg.Shown, Sub()
                                  CType(dlg.Controls.Find("chkInputFinger", True).Single(), CheckBox).Checked = False
                                  CType(dlg.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                              End Sub
        Dim watch As New DialogWatch()
        Dim result As DialogResult = dlg.ShowAndReturn(field, table, tables, 0)
        Assert.Empty(watch.Seen)
        Assert.Equal(DialogResult.OK, result)
        Assert.False(field.InputFingerPrint)
    End Sub

    ''' <summary>The field's data type list: a field of a linked-server table shows its own type and loads without error
    ''' (the type's fingerprint option is looked up by the text shown); with no identity type among the data types, every
    ''' type stays in the list.</summary>
    <Fact>
    Public Sub DataTypeListHoldsTheFieldsTypes()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        gModule.g_oHome = New ESHome() With {.UseFingerPrint = True}
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim tables As ESRtTables = repo.GetAll(tmp.RtId, True, False, False)
        table = tables.Item(table.Name)
        Dim field As ESRtField = table.Fields.Item(0)
        Dim ddRepo As New ESDataDomainRepo()
        ddRepo.Connect(st, "", "")
        Dim text As New ESDataDomain With {.Name = db.Unique("Text"), .BaseType = CESEnum_BaseType.esBaseTypeString, .DataLen = 50}
        Assert.True(ddRepo.Save(text), ddRepo.ErrDescription)
        field.DataType = text.Name
        Dim seen As New List(Of String)
        Dim show = Sub()
                       Dim dlg As New frmDgn_FldProp()
                       AddHandler dlg.Shown, Sub()
                                                 Dim cbo As ComboBox = CType(dlg.Controls.Find("cboDataType", True).Single(), ComboBox)
                                                 seen.Add(cbo.Text & " " & cbo.Items.Count & " " & dlg.Controls.Find("cmdOk", True).Single().Enabled)
                                                 dlg.Close()
                                             End Sub
                       dlg.ShowAndReturn(field, table, tables, 0)
                   End Sub
        Dim watch As New DialogWatch()
        EsDatabase.Exec(db.Dba(), "update ES_DataDomain set IsIdentity = 2 where IsIdentity = 1")
        Try
            show()
        Finally
            EsDatabase.Exec(db.Dba(), "update ES_DataDomain set IsIdentity = 1 where IsIdentity = 2")
        End Try
        Dim types As Integer = ddRepo.GetAll("").Count
        EsDatabase.Exec(db.Dba(), "update ES_DataTable set DsId = 1 where DtId = " & table.DtId)
        tables = repo.GetAll(tmp.RtId, True, False, False)
        table = tables.Item(table.Name)
        field = table.Fields.Item(0)
        field.DataType = text.Name
        field.InnerType = "varchar(50)"
        show()
        Assert.Empty(watch.Seen)
        Assert.Equal({text.Name & " " & types & " True", text.Name & " 1 True"}, seen.ToArray())
    End Sub

    ''' <summary>A field's display format whose save fails (a custom format longer than the stored column takes): the
    ''' error is shown, and the field keeps the format it had when the dialog is then cancelled.</summary>
    <Fact>
    Public Sub FieldKeepsItsFormatWhenTheNewOneFailsToSave()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim field As ESRtField = repo.GetAll(tmp.RtId, True, False, False).Item(table.Name).Fields.Item(0)
        Dim before As String = field.DataFormat

        Dim dlg As New frmDgn_FldDataFormat()
        Dim errors As New List(Of String)
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    Dim shown As Form = Application.OpenForms.OfType(Of frmPub_EchoError)().FirstOrDefault()
                                    If shown Is Nothing Then Return
                                    closer.Stop()
                                    errors.Add(shown.Controls.Find("txtDesc", True).Single().Text)
                                    shown.Close()
                                End Sub
        AddHandler dlg.Shown, Sub()
                                  dlg.txtCustom.Text = New String("0"c, 1600)
                                  closer.Start()
                                  CType(dlg.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                                  CType(dlg.Controls.Find("cmdCancel", True).Single(), Button).PerformClick()
                              End Sub
        Dim watch As New DialogWatch()
        Dim classType As modFldFormat.CESEnum_FontClass
        Assert.Equal(DialogResult.Cancel, dlg.ShowAndReturn(field, classType))
        Assert.Empty(watch.Seen)
        Assert.Single(errors)
        Assert.Equal(before, field.DataFormat)
    End Sub

    ''' <summary>Picking fields (frmDgn_SelFlds, the print settings' field list): the template's fields under their tables,
    ''' the caller's ticked; OK gives the ticked fields' ids and "table.field" names, comma-joined.</summary>
    <Fact>
    Public Sub PickedFieldsComeBackAsIdsAndTableDotNames()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table, New ESRtField With {.Name = "Qty", .BaseType = CESEnum_BaseType.esBaseTypeNum, .L = 10})
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim fields = repo.GetAll(tmp.RtId, True, False, False).Item(table.Name).Fields
        Dim item As ESRtField = fields.Item("Item"), qty As ESRtField = fields.Item("Qty")

        Dim dlg As New frmDgn_SelFlds()
        Dim ticked As Boolean
        AddHandler dlg.Shown, Sub()
                                  Dim tv As Ocx11.MyTree = CType(dlg.Controls.Find("tv", True).Single(), Ocx11.MyTree)
                                  ticked = tv.GetNode(conNodeMark_RtFielded & item.Id).Checked
                                  tv.GetNode(conNodeMark_RtFielded & qty.Id).Checked = True
                                  CType(dlg.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                                  If dlg.Visible Then dlg.Close()
                              End Sub
        Dim ids As String = CStr(item.Id), names As String = ""
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(tmp.RtId, "", ids, names))
        Assert.True(ticked)
        Assert.Equal(item.Id & "," & qty.Id, ids)
        Assert.Equal(table.Name & ".Item," & table.Name & ".Qty", names)
    End Sub

    ''' <summary>A new table from three marked cells (CMControl.DefineFlds' wizard, frmDgn_Table_1): the fields keep the
    ''' order the up and down buttons give them; the header's box ticks and clears every field, and the data type can be
    ''' set only while some field is ticked.</summary>
    <Fact>
    Public Sub NewTableKeepsTheFieldOrderOfTheGrid()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim existing As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, existing)
        Dim ddRepo As New ESDataDomainRepo()
        ddRepo.Connect(st, "", "")
        Dim text As New ESDataDomain With {.Name = db.Unique("Text"), .BaseType = CESEnum_BaseType.esBaseTypeString, .DataLen = 50}
        Assert.True(ddRepo.Save(text), ddRepo.ErrDescription)
        ' The cells the case book hands in, each named by the text in its first column (naming button 1).
        Dim cells As String = "<Cells SheetId=""1"" FirstCell=""$B$2""><Cell>" &
            "<C Rng=""$B$2"" 第一列=""Alpha""/><C Rng=""$B$3"" 第一列=""Beta""/><C Rng=""$B$4"" 第一列=""Gamma""/></Cell></Cells>"
        Dim tableName As String = db.Unique("es_tests_new")

        Dim dlg As New frmDgn_Table_1()
        Dim find = Function(name As String) dlg.Controls.Find(name, True).Single()
        Dim setTypeEnabled As New List(Of Boolean)
        AddHandler dlg.Shown, Sub()
                                  Dim nextBtn As Button = CType(find("cmdNext"), Button)
                                  nextBtn.PerformClick()
                                  find("txtTableName").Text = tableName
                                  nextBtn.PerformClick()
                                  Dim grd As Ocx11.MyGrid = CType(find("grd"), Ocx11.MyGrid)
                                  Dim setType As Button = CType(find("cmdSetDataType"), Button)
                                  ' The header's box: every field ticked, then cleared, then ticked again.
                                  For i As Integer = 1 To 3
                                      ClickHeaderBox(grd)
                                      setTypeEnabled.Add(setType.Enabled)
                                  Next
                                  CType(find("cboDataType"), Ocx11.MyCbo).Text = text.Name
                                  setType.PerformClick()
                                  ' Gamma up above Beta, then Alpha down below it: Gamma, Alpha, Beta.
                                  grd.SelectedRow(2)
                                  CType(find("btnUp"), Button).PerformClick()
                                  grd.SelectedRow(0)
                                  CType(find("btnDown"), Button).PerformClick()
                                  nextBtn.PerformClick()
                                  nextBtn.PerformClick()
                                  If dlg.Visible Then dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        Dim rttId As Integer
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(tmp.RtId, tmp.Name, cells, True, 0, rttId))
        Assert.Empty(watch.Seen)
        Assert.Equal({True, False, True}, setTypeEnabled.ToArray())
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim saved As ESRtTable = repo.GetAll(tmp.RtId, True, False, False).Item(tableName)
        Assert.Equal(rttId, saved.Id)
        Assert.Equal({"Gamma", "Alpha", "Beta"}, saved.Fields.Cast(Of ESRtField).Select(Function(f) f.Name).ToArray())
        Assert.Equal({"$B$4", "$B$2", "$B$3"}, saved.Fields.Cast(Of ESRtField).Select(Function(f) f.DataRng).ToArray())
    End Sub

    ''' <summary>Deleting a new field in the table wizard (frmDgn_Table_1) makes the field above it current, so a second
    ''' delete removes that one.</summary>
    <Fact>
    Public Sub DeletingAFieldMakesTheOneAboveCurrent()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim existing As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, existing)
        Dim ddRepo As New ESDataDomainRepo()
        ddRepo.Connect(st, "", "")
        Dim text As New ESDataDomain With {.Name = db.Unique("Text"), .BaseType = CESEnum_BaseType.esBaseTypeString, .DataLen = 50}
        Assert.True(ddRepo.Save(text), ddRepo.ErrDescription)
        Dim cells As String = "<Cells SheetId=""1"" FirstCell=""$B$2""><Cell>" &
            "<C Rng=""$B$2"" 第一列=""Alpha""/><C Rng=""$B$3"" 第一列=""Beta""/><C Rng=""$B$4"" 第一列=""Gamma""/></Cell></Cells>"
        Dim tableName As String = db.Unique("es_tests_del")

        Dim dlg As New frmDgn_Table_1()
        Dim find = Function(name As String) dlg.Controls.Find(name, True).Single()
        AddHandler dlg.Shown, Sub()
                                  Dim nextBtn As Button = CType(find("cmdNext"), Button)
                                  nextBtn.PerformClick()
                                  find("txtTableName").Text = tableName
                                  nextBtn.PerformClick()
                                  Dim grd As Ocx11.MyGrid = CType(find("grd"), Ocx11.MyGrid)
                                  ' Beta deleted, then the row made current: Alpha.
                                  grd.SelectedRow(1)
                                  CType(find("cmdDelete"), Button).PerformClick()
                                  CType(find("cmdDelete"), Button).PerformClick()
                                  ClickHeaderBox(grd)
                                  CType(find("cboDataType"), Ocx11.MyCbo).Text = text.Name
                                  CType(find("cmdSetDataType"), Button).PerformClick()
                                  nextBtn.PerformClick()
                                  nextBtn.PerformClick()
                                  If dlg.Visible Then dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        Dim rttId As Integer
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(tmp.RtId, tmp.Name, cells, True, 0, rttId))
        Assert.Empty(watch.Seen)
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim saved As ESRtTable = repo.GetAll(tmp.RtId, True, False, False).Item(tableName)
        Assert.Equal({"Gamma"}, saved.Fields.Cast(Of ESRtField).Select(Function(f) f.Name).ToArray())
    End Sub

    ''' <summary>A click on the check box of the grid's check column header, where its last paint put it.</summary>
    Friend Shared Sub ClickHeaderBox(grd As Ocx11.MyGrid)
        Dim header As DataGridViewColumnHeaderCell = grd.Columns(0).HeaderCell
        Dim field = Function(name As String) CType(header.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(header), Drawing.Point)
        Dim box As Drawing.Point = field("m_oCheckBoxLocation"), cell As Drawing.Point = field("m_oCellLocation")
        header.GetType().GetMethod("OnMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(header,
            {New DataGridViewCellMouseEventArgs(0, -1, box.X - cell.X, box.Y - cell.Y, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))})
    End Sub
End Class
