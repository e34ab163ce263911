''' <summary>A field's standard dialog (frmDgn_FldStds, opened from the table designer) on a field of a saved template, as
''' the signed-in designer.</summary>
<Collection("ES database")>
Public Class FieldStandardDialogTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>The options follow one another: the barcode's contents are bound to fields only in the numbered use
    ''' (use type 1), the signature pad and handwriting exclude each other, and ticking a node's descendants is offered
    ''' only while several nodes may be ticked.</summary>
    <Fact>
    Public Sub OptionsFollowTheUseTypeAndEachOther()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim tables As ESRtTables = repo.GetAll(tmp.RtId, True, False, False)
        table = tables.Item(table.Name)
        Dim field As ESRtField = table.Fields.Item(0)

        Dim dlg As New frmDgn_FldStds()
        Dim check = Function(name As String) CType(dlg.Controls.Find(name, True).Single(), Object)
        Dim seen As New List(Of Boolean)
        AddHandler dlg.Shown, Sub()
                                  Dim bind As Control = CType(check("grd2dBarcodeBind"), Control)
                                  check("optUseType2").Checked = True
                                  seen.Add(bind.Enabled)
                                  check("optUseType1").Checked = True
                                  seen.Add(bind.Enabled)
                                  check("chkHW").Checked = True
                                  check("chkSignPad").Checked = True
                                  seen.Add(check("chkHW").Checked)
                                  check("chkTreeMultiSel").Checked = True
                                  check("chkCheckDescendant").Checked = True
                                  check("chkTreeMultiSel").Checked = False
                                  seen.Add(check("chkCheckDescendant").Enabled)
                                  seen.Add(check("chkCheckDescendant").Checked)
                                  dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        Assert.Equal(DialogResult.Cancel, dlg.ShowAndReturn(table, tables, field))
        Assert.Empty(watch.Seen)
        Assert.Equal({False, True, False, False, False}, seen.ToArray())
    End Sub

    ''' <summary>A standard picked for the field (the select button's picker, frmDgn_SelectStd, lists the dictionary's
    ''' standards from ES_v_FillStd) is saved on the field with OK.</summary>
    <Fact>
    Public Sub PickedStandardIsSavedOnTheField()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim stdId As Integer = 880000 + New Random().Next(99999)
        Dim stdName As String = db.Unique("Colours")
        EsDatabase.Exec(db.Dba(), "insert into ES_FillStd (StdId, StdName, StdType, BuiltIn, OtherCanUpd) values (" & stdId & ", '" & stdName & "', " & CInt(CESEnum_StdType.stdDropdown) & ", 0, 1)")
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim tables As ESRtTables = repo.GetAll(tmp.RtId, True, False, False)
        table = tables.Item(table.Name)
        Dim field As ESRtField = table.Fields.Item(0)

        Dim dlg As New frmDgn_FldStds()
        Dim picker As New Timer With {.Interval = 200}
        AddHandler picker.Tick, Sub()
                                    Dim pick As Form = Application.OpenForms.OfType(Of frmDgn_SelectStd)().FirstOrDefault()
                                    If pick Is Nothing Then Return
                                    picker.Stop()
                                    Dim lst As ListBox = CType(pick.Controls.Find("lstStds", True).Single(), ListBox)
                                    lst.SelectedIndex = lst.Items.IndexOf(stdName)
                                    CType(pick.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                                End Sub
        AddHandler dlg.Shown, Sub()
                                  picker.Start()
                                  CType(dlg.Controls.Find("cmdSelStd", True).Single(), Button).PerformClick()
                                  CType(dlg.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                                  If dlg.Visible Then dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(table, tables, field))
        Assert.Empty(watch.Seen)
        Dim saved As ESRtField = repo.GetAll(tmp.RtId, True, False, False).Item(table.Name).Fields.Item(0)
        Assert.Equal(stdId, saved.FldStdList.Item(0).StdId)
        Assert.Equal(CESEnum_StdType.stdDropdown, saved.StdType)
    End Sub

    ''' <summary>A tree standard typed by hand (frmAdm_StdTree): a node added under another whose key (its parent's key and
    ''' its text) is already a node's elsewhere, "B" under root "A" beside root "AB", is refused with a message.</summary>
    <Fact>
    Public Sub NodeWhoseKeyIsAnotherNodesIsRefused()
        Dim boxes As Integer
        Dim keys As List(Of String) = TreeKeys({"cmdAddNode", "cmdAddNode", "=rA", "cmdAddSon"}, {"A", "AB", "B"}, boxes)
        Assert.Equal(1, boxes)
        Assert.Equal({"rA", "rAB"}, keys)
    End Sub

    ''' <summary>Renaming a node renames the keys below it by their prefix only: under root "A" renamed "X", the node "rAx"
    ''' (its text holds the old key) gets the key "rX" and its own text.</summary>
    <Fact>
    Public Sub RenamedNodesChildKeepsItsTextInItsKey()
        Dim boxes As Integer
        Dim keys As List(Of String) = TreeKeys({"cmdAddNode", "cmdAddSon", "=rA", "cmdUpdNode"}, {"A", "rAx", "X"}, boxes)
        Assert.Equal(0, boxes)
        Assert.Equal({"rX", "rXrAx"}, keys)
    End Sub

    ''' <summary>Opens a new tree standard and runs its steps: a button's name clicks it, "=key" selects that node. The text
    ''' boxes the steps open are answered with texts in turn, the message boxes with OK (counted in boxes). Gives the nodes'
    ''' keys, each root followed by its children.</summary>
    Private Function TreeKeys(steps As String(), texts As String(), ByRef boxes As Integer) As List(Of String)
        DocumentDialogTests.SignIn(db)
        Dim dlg As New frmAdm_StdTree()
        Dim answers As New Queue(Of String)(texts), answered As New HashSet(Of Form), keys As New List(Of String)
        Dim messages As Integer
        Dim onIdle As EventHandler =
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible AndAlso Not answered.Contains(x)).ToList()
                    If TypeOf f Is FrmPubInput Then
                        answered.Add(f)
                        CType(f, FrmPubInput).txtInput.Text = answers.Dequeue()
                        CType(f.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                    ElseIf f.GetType().Name = "MessageBoxForm" Then
                        answered.Add(f)
                        messages += 1
                        f.DialogResult = DialogResult.OK
                    End If
                Next
            End Sub
        AddHandler dlg.Shown, Sub()
                                  Dim tv As Ocx11.MyTree = CType(dlg.Controls.Find("tvValues", True).Single(), Ocx11.MyTree)
                                  For Each [step] As String In steps
                                      If [step].StartsWith("=") Then
                                          tv.SelectedNode = tv.GetNode([step].Substring(1))
                                      Else
                                          CType(dlg.Controls.Find([step], True).Single(), Button).PerformClick()
                                      End If
                                  Next
                                  For Each root As TreeNode In tv.Nodes
                                      keys.Add(root.Name)
                                      keys.AddRange(root.Nodes.Cast(Of TreeNode).Select(Function(n) n.Name))
                                  Next
                                  dlg.Close()
                              End Sub
        AddHandler Application.Idle, onIdle
        Dim watch As New DialogWatch()
        Try
            dlg.ShowAndReturn("", 0)
        Finally
            RemoveHandler Application.Idle, onIdle
        End Try
        Assert.Empty(watch.Seen)
        Assert.Empty(answers)
        boxes = messages
        Return keys
    End Function

    ''' <summary>A signature standard's saved bindings, table and field id pairs, show their fields ticked, and only
    ''' theirs: a field whose table and field ids stand across two pairs is not.</summary>
    <Fact>
    Public Sub SignatureBindingsTickTheirPairsOnly()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table, New ESRtField With {.Name = "Qty", .BaseType = CESEnum_BaseType.esBaseTypeNum, .L = 10})
        Dim repo As New ESRtTableRepo()
        repo.Connect(st, "", "")
        Dim tables As ESRtTables = repo.GetAll(tmp.RtId, True, False, False)
        table = tables.Item(table.Name)
        Dim item As ESRtField = table.Fields.Item("Item"), qty As ESRtField = table.Fields.Item("Qty")
        Dim sign As New ESRtFldStd With {.StdType = CESEnum_StdType.StdType_Signature}
        ' The pairs (table, Qty), (999, table) and (Item, 998): the table and Item stand next to each other across two.
        sign.FldSign.BindRtfIds = String.Join(""",""", {CStr(table.Id), CStr(qty.Id), "999", CStr(table.Id), CStr(item.Id), "998"})
        item.FldStdList.Add(sign)

        Dim dlg As New frmDgn_FldStds()
        Dim ticked As New List(Of Integer)
        AddHandler dlg.Shown, Sub()
                                  For Each fld As ESRtField In table.Fields
                                      If dlg.tvSign.GetNode("SIGN_FLD" & fld.Id) IsNot Nothing Then ticked.Add(fld.Id)
                                  Next
                                  dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        dlg.ShowAndReturn(table, tables, item)
        Assert.Empty(watch.Seen)
        Assert.Equal({qty.Id}, ticked.ToArray())
    End Sub
End Class
