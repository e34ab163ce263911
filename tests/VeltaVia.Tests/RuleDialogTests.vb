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

    ''' <summary>Several rules changed at once (frmDgn_RuleInsSysDTBatch) with the workflow task group ticked and no task
    ''' picked: the warning is asked once for the batch, and Yes saves every rule.</summary>
    <Fact>
    Public Sub BatchOfRulesAsksTheTaskWarningOnce()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        gModule.g_oHome = New ESHome()
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim repo As New cRuleInsDTRepo()
        repo.Connect(st, "", "")
        Dim ids As New List(Of String)
        For Each name As String In {"First", "Second"}
            Dim rule As New cRuleInsDT With {.RtId = tmp.RtId, .RuleName = name, .Op = "1", .RuleType = ESBasic.RuleConfigExp.Enum_RuleType.eRuleUser}
            Assert.True(repo.Add(rule), repo.ErrDescription)
            ids.Add(rule.RuleId)
        Next
        Dim boxes As New List(Of String)
        Dim onIdle As EventHandler = Sub()
                                         For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso f.DialogResult = DialogResult.None).ToList()
                                             boxes.Add(box.Text)
                                             box.DialogResult = DialogResult.Yes
                                         Next
                                     End Sub
        Dim dlg As New frmDgn_RuleInsSysDTBatch()
        AddHandler dlg.Shown, Sub()
                                  ' Clicked as the user ticks it: its page and OK follow the box's Click.
                                  GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dlg.Controls.Find("chkWorkFlowTask", True).Single(), {EventArgs.Empty})
                                  CType(dlg.Controls.Find("btnOk", True).Single(), Button).PerformClick()
                                  If dlg.Visible Then dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        AddHandler Application.Idle, onIdle
        Dim result As DialogResult
        Try
            result = dlg.ShowAndReturn(String.Join(",", ids), True, New cWfTasks(), ESBasic.RuleConfigExp.Enum_RuleType.eRuleUser)
        Finally
            RemoveHandler Application.Idle, onIdle
        End Try
        Assert.Empty(watch.Seen)
        Assert.Equal(DialogResult.OK, result)
        Assert.Single(boxes)
    End Sub
End Class
