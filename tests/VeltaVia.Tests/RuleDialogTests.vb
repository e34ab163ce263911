''' <summary>The rule design dialogs on a template of the core (EsDatabase.NewTemplate), as the signed-in designer.</summary>
<Collection("ES database")>
Public Class RuleDialogTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub NewCaseRuleIsFilledByAFieldOfTheTemplate()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim field As ESRtField = table.Fields.Item(0)
        Dim listed As New List(Of String)
        Dim fillerType As Integer = 0, fillerFld As Integer = 0, rtId As String = tmp.RtId
        Dim dlg As New frmDgn_RuleCase_Adv()
        AddHandler dlg.Shown, Sub()
                                  Dim cbo As Ocx11.MyCbo = CType(dlg.Controls.Find("cboFld", True).Single(), Ocx11.MyCbo)
                                  For Each item As Object In cbo.Items
                                      listed.Add(CType(item, Ocx11.CboItem).Text)
                                  Next
                                  CType(dlg.Controls.Find("_OptFiller_1", True).Single(), RadioButton).Checked = True
                                  cbo.ItemData = field.Id
                                  CType(dlg.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                              End Sub
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(fillerType, fillerFld, rtId))
        Assert.Contains(table.Name & "." & field.Name, listed)
        Assert.Equal(1, fillerType)
        Assert.Equal(field.Id, fillerFld)
    End Sub
End Class
