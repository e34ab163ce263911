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
End Class
