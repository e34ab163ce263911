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
End Class
