''' <summary>The template dialogs (frmDgn_Tmp*) on templates of the core (EsDatabase.NewTemplate), as the signed-in designer.</summary>
<Collection("ES database")>
Public Class TemplateDialogTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>Clicks OK; a dialog that stays open is closed, so its test fails rather than waits.</summary>
    Private Shared Sub Ok(dlg As Form)
        CType(dlg.Controls.Find("btnOK", True).Single(), Button).PerformClick()
        If dlg.Visible Then dlg.Close()
    End Sub

    ''' <summary>Picking a template to fill (CMControl.ShowForm_SelectTmpToFill's dialog): the templates of the
    ''' repository under "all", the recently used ones first when there are any.</summary>
    <Fact>
    Public Sub SelectingATemplateReturnsItsIdAndName()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim first As cTmp = db.NewTemplate(st, table)
        Dim second As cTmp = db.NewTemplate(st, table)
        ' The templates the caller hands in (SimpleQry.GetTmps, the user's templates).
        Dim tmps As New cTmps()
        tmps.Add(first.RtId, first)
        tmps.Add(second.RtId, second)

        Dim nodes As New List(Of String), texts As New List(Of String)
        Dim dlg As New frmDgn_TmpSelect()
        AddHandler dlg.Shown, Sub()
                                  Dim tv As Ocx11.MyTree = CType(dlg.Controls.Find("tv", True).Single(), Ocx11.MyTree)
                                  For Each node As TreeNode In tv.Nodes
                                      nodes.Add(node.Name)
                                      texts.Add(node.Text)
                                  Next
                                  Ok(dlg)
                              End Sub
        Dim rtId As String = second.RtId, rtName As String = ""
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(tmps, "", rtId, rtName))
        Assert.Equal(second.RtId, rtId)
        Assert.Equal(second.Name, rtName)
        ' No recent templates: the tree begins with "all"; the unclassified ones stand under "nirvana".
        Assert.Equal({CESEXPRESSION.TMP_MODE_ALL, CESEXPRESSION.TMP_MODE_NIRVANA}, nodes.ToArray())
        ' Their captions come from the library's string table.
        Assert.Equal({"所有模板", "未分类模板"}, texts.ToArray())

        dlg = New frmDgn_TmpSelect()
        AddHandler dlg.Shown, Sub() Ok(dlg)
        rtId = ""
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(tmps, first.RtId, rtId, rtName))
        Assert.Equal(first.RtId, rtId)
    End Sub

    ''' <summary>The template's sheet protection (frmDgn_TmpProp's dialog): the ticked sheets are protected, and the
    ''' template is partly protected when some of its sheets are.</summary>
    <Fact>
    Public Sub ProtectingOneOfTwoSheetsProtectsTheTemplateInPart()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        ' Two sheets, as the template's save writes them.
        For Each sheet As Integer In {1, 2}
            EsDatabase.Exec(db.Dba(), "insert into ES_TmpSheet (RtId, SheetId, SheetNo, SheetName, IfProtect) values ('" &
                            tmp.RtId & "', " & sheet & ", 'S" & sheet & "', 'Sheet" & sheet & "', 0)")
        Next

        Dim dlg As New frmDgn_TmpProtect()
        AddHandler dlg.Shown, Sub()
                                  Dim grd As Ocx11.MyGrid = CType(dlg.Controls.Find("grdProtect", True).Single(), Ocx11.MyGrid)
                                  grd.Rows(1).Cells(1).Value = True
                                  Ok(dlg)
                              End Sub
        Dim protect As CESEnum_ProtectType = CESEnum_ProtectType.noProtect
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(tmp.RtId, protect))
        Assert.Equal(CESEnum_ProtectType.protectPartial, protect)

        Dim repo As New cTmpRepo()
        repo.Connect(st, "", "")
        Dim read As New cTmp With {.RtId = tmp.RtId}
        Assert.True(repo.GetSheets(read), repo.ErrDescription)
        Assert.Equal({False, True}, read.Sheets.Cast(Of cTmpSheet).OrderBy(Function(x) x.Id).Select(Function(x) x.IfProtect).ToArray())
    End Sub

    ''' <summary>The table designer (CMControl.ShowTables' dialog, frmDgn_Tables) on a saved template: its tree holds the
    ''' template's table with its fields, and the tables' grid the table; the table selected, the fields' grid shows its
    ''' fields under its name (the string table's 35615, a number, sets how much of the name the caption shows).</summary>
    <Fact>
    Public Sub TableDesignerListsTheTemplatesTablesAndFields()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table, New ESRtField With {.Name = "Qty", .BaseType = CESEnum_BaseType.esBaseTypeNum, .L = 10})

        Dim dlg As New frmDgn_Tables()
        Dim nodes As New List(Of String), rows As New List(Of String), fields As New List(Of String), caption As String = ""
        AddHandler dlg.Shown, Sub()
                                  Dim walk As Action(Of TreeNodeCollection) = Sub(ns)
                                                                                  For Each n As TreeNode In ns
                                                                                      nodes.Add(n.Text)
                                                                                      walk(n.Nodes)
                                                                                  Next
                                                                              End Sub
                                  walk(CType(dlg.Controls.Find("tv", True).Single(), TreeView).Nodes)
                                  Dim grd As Ocx11.MyGrid = CType(dlg.Controls.Find("grdTable", True).Single(), Ocx11.MyGrid)
                                  For r As Integer = 0 To grd.RowCount - 1
                                      rows.Add(String.Join("|", grd.Rows(r).Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(c.Value))))
                                  Next
                                  ' The table's node selected: its fields in the fields' grid, its name over them.
                                  Dim tv As TreeView = CType(dlg.Controls.Find("tv", True).Single(), TreeView)
                                  tv.SelectedNode = tv.Nodes.Cast(Of TreeNode).First(Function(n) n.Text = table.Name)
                                  Dim flds As Ocx11.MyGrid = CType(dlg.Controls.Find("grdFld", True).Single(), Ocx11.MyGrid)
                                  For r As Integer = 0 To flds.RowCount - 1
                                      fields.Add(flds.Text(r, 1))
                                  Next
                                  caption = dlg.Controls.Find("lblTabName", True).Single().Text
                                  dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        Dim deleted As String = "", changed As Boolean
        dlg.ShowAndReturn(tmp.RtId, deleted, changed)
        Assert.Empty(watch.Seen)
        Assert.Contains(table.Name, nodes)
        Assert.Contains("Item", nodes)
        Assert.Contains("Qty", nodes)
        Assert.True(rows.Single().Split("|"c).Contains(table.Name), rows.Single())
        Assert.Equal({"Item", "Qty"}, fields.ToArray())
        Assert.Equal("表名：[" & table.Name & "]", caption)
        Assert.False(changed)
    End Sub

    ''' <summary>Saving a template as another (CMControl.TmpSaveAs' wizard, frmDgn_TmpSaveAs): the new template has the
    ''' old one's table under the new name the wizard gives it, with its fields, and a copy of its workflow.</summary>
    <Fact>
    Public Sub SavingAsCopiesTheTablesUnderNewNames()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table, New ESRtField With {.Name = "Qty", .BaseType = CESEnum_BaseType.esBaseTypeNum, .L = 10})
        Dim newName As String = db.Unique("Copy"), newTable As String = db.Unique("es_tests_copy")
        ' The template's workbook, as the designer's save stores it.
        Dim book As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("book") & ".xlsx")
        IO.File.WriteAllBytes(book, {80, 75, 5, 6, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0})
        Dim tmpRepo As New cTmpRepo()
        tmpRepo.Connect(st, "", "")
        Assert.True(tmpRepo.SaveFile(tmp.RtId, book, "", CESEnum_fileFormat.Xlsx), tmpRepo.ErrDescription)
        ' Its workflow, as the designer saves it.
        Dim wfRepo As New cWorkflowRepo()
        wfRepo.Connect(st, "", "")
        Dim wf As New cWorkflow With {.RtId = tmp.RtId, .PName = "Approval", .PDesc = "two steps", .Enable = True}
        Assert.True(wfRepo.Save(wf), wfRepo.ErrDescription)

        Dim dlg As New frmDgn_TmpSaveAs()
        Dim boxes As Integer
        Dim find = Function(name As String) dlg.Controls.Find(name, True).Single()
        AddHandler dlg.Shown, Sub()
                                  find("txtRepNo").Text = newName
                                  find("txtRepName").Text = newName
                                  CType(find("chkTable"), CheckBox).Checked = True
                                  CType(find("cmdNext"), Button).PerformClick()
                                  CType(find("gridTab"), Ocx11.MyGrid).Text(0, 2) = newTable
                                  CType(find("cmdNext"), Button).PerformClick()
                                  ' The wizard's closing message, answered as the user does.
                                  Dim ok As New Timer With {.Interval = 200}
                                  AddHandler ok.Tick, Sub()
                                                          For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                                              boxes += 1
                                                              box.Close()
                                                          Next
                                                      End Sub
                                  ok.Start()
                                  CType(find("cmdOK"), Button).PerformClick()
                                  ok.Stop()
                                  If dlg.Visible Then dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        Dim newId As String = ""
        dlg.ShowAndReturn(tmp.RtId, newId)
        Assert.Empty(watch.Seen)
        Assert.Equal(1, boxes)
        Assert.NotEqual("", newId)
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim copied As ESRtTables = repo.GetAll(newId, True, False, False)
        Assert.Equal({newTable}, copied.Cast(Of ESRtTable).Select(Function(t) t.Name).ToArray())
        Assert.Equal({"Item", "Qty"}, copied.Item(newTable).Fields.Cast(Of ESRtField).Select(Function(f) f.Name).ToArray())
        ' The workflow comes along under the template's new name (the wizard's process name).
        Dim copiedWf As cWorkflow = wfRepo.GetOne(newId)
        Assert.NotEqual(0, copiedWf.PId)
        Assert.NotEqual(wf.PId, copiedWf.PId)
        Assert.Equal(newName, copiedWf.PName)
        Assert.Equal("two steps", copiedWf.PDesc)
    End Sub

    ''' <summary>Picking from the recently used templates: the caller's template is the row selected, wherever it stands
    ''' in the recent list.</summary>
    <Fact>
    Public Sub RecentTemplateHandedInIsTheOneSelected()
        Dim tmps As New cTmps()
        tmps.Add("r1", New cTmp With {.RtId = "r1", .RtNo = "N1", .RtName = "First"})
        tmps.Add("r2", New cTmp With {.RtId = "r2", .RtNo = "N2", .RtName = "Second"})
        Dim dlg As New frmDgn_TmpSelect()
        AddHandler dlg.Shown, Sub() Ok(dlg)
        Dim rtId As String = "r1", rtName As String = ""
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(tmps, "r1,r2", rtId, rtName))
        Assert.Equal("First", rtName)
    End Sub

    ''' <summary>A class's node in the template picker lists the templates of that class; with every template in a class,
    ''' and none used recently, the tree holds "all" and the classes only.</summary>
    <Fact>
    Public Sub ClassNodeListsTheTemplatesOfItsClass()
        Dim tmps As New cTmps()
        tmps.Add("c1", New cTmp With {.RtId = "c1", .RtNo = "N1", .RtName = "Order", .ClassFullName = "Sales", .Path = "/p1/"})
        Dim dlg As New frmDgn_TmpSelect()
        Dim nodes As New List(Of String)
        AddHandler dlg.Shown, Sub()
                                  Dim tv As Ocx11.MyTree = CType(dlg.Controls.Find("tv", True).Single(), Ocx11.MyTree)
                                  nodes.AddRange(tv.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                                  tv.SelectedNode = tv.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "Sales")
                                  Ok(dlg)
                              End Sub
        Dim rtId As String = "", rtName As String = ""
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(tmps, "", rtId, rtName))
        Assert.Equal("c1", rtId)
        Assert.Equal({"所有模板", "Sales"}, nodes.ToArray())
    End Sub

    ''' <summary>The sheet protection's grid with its rows in another order, as a click on its header sorts them: the box
    ''' ticked protects the sheet of its row.</summary>
    <Fact>
    Public Sub TickInAReorderedGridProtectsThatRowsSheet()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        For Each sheet As Integer In {1, 2}
            EsDatabase.Exec(db.Dba(), "insert into ES_TmpSheet (RtId, SheetId, SheetNo, SheetName, IfProtect) values ('" &
                            tmp.RtId & "', " & sheet & ", 'S" & sheet & "', 'Sheet" & sheet & "', 0)")
        Next

        Dim dlg As New frmDgn_TmpProtect()
        AddHandler dlg.Shown, Sub()
                                  Dim grd As Ocx11.MyGrid = CType(dlg.Controls.Find("grdProtect", True).Single(), Ocx11.MyGrid)
                                  Dim sheet1 As DataGridViewRow = grd.Rows(0)
                                  grd.Rows.RemoveAt(0)
                                  grd.Rows.Add(sheet1)
                                  grd.Rows(0).Cells(1).Value = True
                                  Ok(dlg)
                              End Sub
        Dim protect As CESEnum_ProtectType = CESEnum_ProtectType.noProtect
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(tmp.RtId, protect))
        Dim repo As New cTmpRepo()
        repo.Connect(st, "", "")
        Dim read As New cTmp With {.RtId = tmp.RtId}
        Assert.True(repo.GetSheets(read), repo.ErrDescription)
        Assert.Equal({False, True}, read.Sheets.Cast(Of cTmpSheet).OrderBy(Function(x) x.Id).Select(Function(x) x.IfProtect).ToArray())
    End Sub

    ''' <summary>Saving a template to a local file (CMControl's save choice, frmDgn_TmpSave): another file format gives the
    ''' typed name its extension, also in a folder whose name holds a dot.</summary>
    <Fact>
    Public Sub OtherFormatGivesTheLocalFileItsExtension()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim dlg As New frmDgn_TmpSave()
        AddHandler dlg.Shown, Sub()
                                  CType(dlg.Controls.Find("chkSaveLocal", True).Single(), CheckBox).Checked = True
                                  dlg.Controls.Find("txtFileName", True).Single().Text = "D:\v1.2\book"
                                  CType(dlg.Controls.Find("cboXlFileFormat", True).Single(), Ocx11.MyCbo).ItemData = CESEnum_fileFormat.Xlsm
                                  CType(dlg.Controls.Find("cmdSave", True).Single(), Button).PerformClick()
                                  If dlg.Visible Then dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        Dim shXml As String = "", saveLocal As Boolean, file As String = "", makeWeb As Boolean
        Dim format As CESEnum_fileFormat = CESEnum_fileFormat.Xlsx, choice As Enum_ESCBase.CESEnum_SaveChoice
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(tmp.Name, False, 12, shXml, saveLocal, file, makeWeb, format, choice))
        Assert.Empty(watch.Seen)
        Assert.True(saveLocal)
        Assert.Equal("D:\v1.2\book.xlsm", file)
    End Sub

    ''' <summary>A new template (CMControl's new template dialog, frmDgn_TmpNew) in the default layout takes the format the
    ''' caller asks for, also after the Excel layout was chosen and left again.</summary>
    <Fact>
    Public Sub NewTemplateInTheDefaultLayoutKeepsTheFormatAskedFor()
        DocumentDialogTests.SignIn(db)
        Dim name As String = db.Unique("New")
        Dim dlg As New frmDgn_TmpNew()
        AddHandler dlg.Shown, Sub()
                                  CType(dlg.Controls.Find("optLayout1", True).Single(), RadioButton).Checked = True
                                  CType(dlg.Controls.Find("optLayout0", True).Single(), RadioButton).Checked = True
                                  dlg.Controls.Find("txtNo", True).Single().Text = name
                                  dlg.Controls.Find("txtName", True).Single().Text = name
                                  CType(dlg.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                                  If dlg.Visible Then dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        Dim rtId As String = "", rtName As String = "", file As String = ""
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(rtId, rtName, file, CESEnum_fileFormat.Xlsx))
        Assert.Empty(watch.Seen)
        Dim repo As New cTmpRepo()
        repo.Connect(gModule.g_newConnState, "", "")
        Assert.Equal(CInt(CESEnum_fileFormat.Xlsx), repo.GetOne(rtId).FileFormat)
    End Sub

    ''' <summary>Editing a template class that can't be read (CMControl's class dialog, frmDgn_TmpClass): the error is shown
    ''' and the dialog closes with Abort, so no save starts from its empty fields.</summary>
    <Fact>
    Public Sub UnreadableClassClosesItsDialogWithAbort()
        DocumentDialogTests.SignIn(db)
        Dim boxes As Integer
        Dim ok As New Timer With {.Interval = 200}
        AddHandler ok.Tick, Sub()
                                For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                    boxes += 1
                                    box.Close()
                                Next
                            End Sub
        ok.Start()
        Dim watch As New DialogWatch()
        Dim classId As Integer = Integer.MaxValue, superId As Integer = 0, className As String = ""
        Dim result As DialogResult = New frmDgn_TmpClass().ShowAndReturn(classId, superId, className)
        ok.Stop()
        Assert.Empty(watch.Seen)
        Assert.Equal(1, boxes)
        Assert.Equal(DialogResult.Abort, result)
    End Sub
End Class
