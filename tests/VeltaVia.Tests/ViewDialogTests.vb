''' <summary>The view designer's class dialog on the core's view classes, as the signed-in designer.</summary>
<Collection("ES database")>
Public Class ViewDialogTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>A new view class under a parent: its name without blanks, its full name and path under the parent's,
    ''' saved.</summary>
    <Fact>
    Public Sub NewViewClassIsSavedUnderItsParent()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim repo As New ESViewClassRepo()
        CType(repo, BOSet).Connect(st, "", "")
        Dim parent As New ESViewClassItem With {.Name = db.Unique("Views"), .SuperId = 0}
        parent.FullName = parent.Name
        Assert.True(repo.AddItem(parent), repo.ErrDescription)

        Dim dlg As New frmDgn_ViewClass()
        AddHandler dlg.Shown, Sub()
                                  dlg.txtName.Text = " Sales Views "
                                  dlg.btnOK.PerformClick()
                              End Sub
        Dim watch As New DialogWatch()
        Dim superId As Integer = parent.Id, classId As Integer = 0, name As String = ""
        Assert.True(dlg.ShowAndReturn(superId, classId, name))
        Assert.Empty(watch.Seen)
        Assert.Equal("SalesViews", name)
        Dim saved As ESViewClassItem = repo.GetOne(classId)
        Assert.Equal(parent.Id, saved.SuperId)
        Assert.Equal(parent.Name & "/SalesViews", saved.FullName)
        Assert.Equal("," & parent.Id & "," & classId & ",", saved.Path)
    End Sub

    ''' <summary>A view's fields by batch (frmDgn_ViewFld's batch button, ObtaTor's picker frmDgn_SelectViewFld on the base
    ''' table's fields): the view's own field shows ticked, and a field ticked there comes back as a new row, its
    ''' expression "table.field" and its name; OK keeps both on the view.</summary>
    <Fact>
    Public Sub BatchPickedFieldsBecomeViewFields()
        ' The picker reads the fields on the signed-in connection (ObtaTor's AppState.ConnState).
        DocumentDialogTests.SignIn(db)
        Dim dtId As Integer = 780000 + New Random().Next(99999) * 3
        Dim table As String = db.Unique("es_tests_vw")
        EsDatabase.Exec(db.Dba(), "insert into ES_DataTable (DtId, DtName) values (" & dtId & ", '" & table & "')")
        EsDatabase.Exec(db.Dba(), "insert into ES_DataField (FldId, DtId, DtName, FldName, BaseType, IsVirtual) values (" &
                        dtId & ", " & dtId & ", '" & table & "', 'Item', " & CInt(CESEnum_BaseType.esBaseTypeString) & ", 0), (" &
                        dtId + 1 & ", " & dtId & ", '" & table & "', 'Qty', " & CInt(CESEnum_BaseType.esBaseTypeNum) & ", 0)")
        Dim view As New ESDBView With {.BaseTables = table}
        view.Fields.Add(New ESDBField With {.Name = "Item", .Expr = table & ".Item"})

        Dim dlg As New frmDgn_ViewFld()
        Dim itemTicked As Boolean
        Dim picker As New Timer With {.Interval = 200}
        AddHandler picker.Tick, Sub()
                                    Dim pick As Form = Application.OpenForms.OfType(Of VeltaVia.ObtaTor.frmDgn_SelectViewFld)().FirstOrDefault()
                                    If pick Is Nothing Then Return
                                    picker.Stop()
                                    Dim grid As Ocx11.MyGrid = CType(pick.Controls.Find("grd", True).Single(), Ocx11.MyGrid)
                                    For i As Integer = 0 To grid.RowCount - 1
                                        If grid.Text(i, 3) = table & ".Item" Then itemTicked = grid.Checked(i)
                                        If grid.Text(i, 3) = table & ".Qty" Then grid.Checked(i) = True
                                    Next
                                    CType(pick.Controls.Find("btnOk", True).Single(), IButtonControl).PerformClick()
                                    If pick.Visible Then pick.Close()
                                End Sub
        AddHandler dlg.Shown, Sub()
                                  picker.Start()
                                  CType(dlg.Controls.Find("btnBatchSetting", True).Single(), Button).PerformClick()
                                  CType(dlg.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                                  If dlg.Visible Then dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(view))
        Assert.Empty(watch.Seen)
        Assert.True(itemTicked)
        Assert.Equal({"Item", "Qty"}, view.Fields.Cast(Of ESDBField).Select(Function(f) f.Name).ToArray())
        Assert.Equal(table & ".Qty", view.Fields.Item("Qty").Expr)
    End Sub
End Class
