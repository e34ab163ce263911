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
    ''' template's table with its fields, and the tables' grid the table.</summary>
    <Fact>
    Public Sub TableDesignerListsTheTemplatesTablesAndFields()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table, New ESRtField With {.Name = "Qty", .BaseType = CESEnum_BaseType.esBaseTypeNum, .L = 10})

        Dim dlg As New frmDgn_Tables()
        Dim nodes As New List(Of String), rows As New List(Of String)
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
        Assert.False(changed)
    End Sub
End Class
