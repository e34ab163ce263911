''' <summary>The template's rules dialog and workflow designer (CMControl's menus) on a template of the core
''' (EsDatabase.NewTemplate), as the signed-in designer.</summary>
<Collection("ES database")>
Public Class DesignerDialogTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>Shows dlg; once it is up, act reads and drives it, and it closes. Any other window that opens meanwhile (a
    ''' message, an error) is closed, its texts kept in seen.</summary>
    Friend Shared Sub Drive(dlg As Form, show As Action, act As Action, seen As List(Of String))
        Dim t As New Timer() With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x IsNot dlg).ToList()
                                   Dim text As Object = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)
                                   seen.Add(f.Text & ": " & If(text Is Nothing, "", text & ": ") & String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text)))
                                   f.Close()
                               Next
                           End Sub
        AddHandler dlg.Shown, Sub()
                                  Try
                                      act()
                                  Finally
                                      dlg.Close()
                                  End Try
                              End Sub
        t.Start()
        Try
            show()
        Finally
            t.Stop()
        End Try
    End Sub

    ''' <summary>The rules dialog lists the template's saved rules (by id: the grid's named columns wait on the string
    ''' table), each counted under its type's node.</summary>
    <Fact>
    Public Sub RulesDialogListsTheSavedRules()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        gModule.g_oHome = New ESHome()
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim rule As New cRuleInsDT With {.RtId = tmp.RtId, .RuleName = "Stamp", .Op = "1", .RuleType = ESBasic.RuleConfigExp.Enum_RuleType.eRuleUser}
        Dim repo As New cRuleInsDTRepo()
        repo.Connect(st, "", "")
        Assert.True(repo.Add(rule), repo.ErrDescription)

        Dim dlg As New frmDgn_Rules()
        Dim ids As New List(Of String), userNode As String = "", seen As New List(Of String)
        Drive(dlg, Sub() dlg.ShowAndReturn(tmp.RtId, tmp.RtName, ""),
              Sub()
                  Dim grd As Ocx11.MyGrid = CType(dlg.Controls.Find("grd", True).Single(), Ocx11.MyGrid)
                  For i As Integer = 0 To grd.RowCount - 1
                      ids.Add(grd.Text(i, 5))
                  Next
                  userNode = CType(dlg.Controls.Find("tv", True).Single(), Ocx11.MyTree).GetNode("N" & CInt(ESBasic.RuleConfigExp.Enum_RuleType.eRuleUser)).Text
              End Sub, seen)
        Assert.True(seen.Count = 0, String.Join(" ## ", seen))
        Assert.Equal({rule.RuleId}, ids)
        Assert.EndsWith("(1)", userNode)
    End Sub

    ''' <summary>Runs act, which opens a message box and waits in it; once the box is up (Application.Idle on this thread:
    ''' the box's own loop has shown it and has nothing left to do) it is answered. Gives its caption, text and buttons,
    ''' or Nothing when act opened no box.</summary>
    Friend Shared Function AnswerBox(act As Action, answer As DialogResult) As String
        Dim seen As String = Nothing, thread As Threading.Thread = Threading.Thread.CurrentThread
        Dim onIdle As EventHandler =
            Sub()
                If seen IsNot Nothing OrElse Threading.Thread.CurrentThread IsNot thread Then Return
                Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible)
                If box Is Nothing Then Return
                Dim text As Object = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                seen = box.Text & ": " & CStr(text) & ": " & String.Join(" ", box.Controls.Cast(Of Control).Select(Function(c) c.Text))
                box.DialogResult = answer
            End Sub
        AddHandler Application.Idle, onIdle
        Try
            act()
        Finally
            RemoveHandler Application.Idle, onIdle
        End Try
        Return seen
    End Function

    ''' <summary>The workflow designer saves its diagram into the template's workflow, and draws it again from there; its
    ''' save message and its closing question (the diagram redrawn counts as changed) show their texts.</summary>
    <Fact>
    Public Sub WorkflowDesignerSavesItsDiagram()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        gModule.g_oHome = New ESHome()
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim drawn As New List(Of String), saved As String = Nothing, question As String = Nothing
        Dim watch As New DialogWatch()
        For Each reopen As Boolean In {False, True}
            Dim dlg As New frmDgn_wf()
            AddHandler dlg.Shown,
                Sub()
                    Dim pic As ObtaTor.Uo_BaseGraphic = dlg.Controls.Find("picGraphic", True).OfType(Of ObtaTor.Uo_BaseGraphic)().Single()
                    If reopen Then
                        drawn.AddRange(pic.Shapes.Cast(Of CShape).Select(Function(s) s.Text))
                        question = AnswerBox(Sub() dlg.Close(), DialogResult.No)
                    Else
                        pic.AddShape(40, 30, 1, "Review", "")
                        saved = AnswerBox(Sub() CType(dlg.Controls.Find("ToolStrip1", True).Single(), ToolStrip).Items("btnSave").PerformClick(), DialogResult.OK)
                        dlg.Close()
                    End If
                End Sub
            dlg.ShowAndReturn(tmp.RtId, tmp.RtName)
        Next
        Assert.Empty(watch.Seen)
        Assert.Equal(": 工作流已保存。: OK", saved)
        Assert.Equal("保存工作流: 工作流已修改，是否保存？: Yes No", question)
        Assert.Equal({"Review"}, drawn)
    End Sub
End Class

''' <summary>Each dialog that CMControl's menus open comes up under Xvfb and closes: its designer's controls and images,
''' and its Load on the signed-in designer's state.</summary>
<Collection("ES database")>
Public Class MenuDialogTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub MenuDialogsOpen()
        DocumentDialogTests.SignIn(db)
        gModule.g_oHome = New ESHome()
        Dim failed As New List(Of String)
        Dim current As Form = Nothing
        ' A message a dialog's Load shows without the menu's arguments (no template given …) is closed.
        Dim closer As New Timer() With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x IsNot current).ToList()
                                        f.Close()
                                    Next
                                End Sub
        closer.Start()
        For Each t As Type In {GetType(frmAdm_Std2dBarcode), GetType(frmAdm_StdAutoId), GetType(frmAdm_StdClass), GetType(frmAdm_StdDropDown_SelTable),
                               GetType(frmAdm_StdDropdown), GetType(frmAdm_StdList), GetType(frmAdm_StdTree), GetType(frmDat_SaveFilter), GetType(frmDgn_Exp),
                               GetType(frmDgn_Rules), GetType(frmDgn_SelectStd), GetType(frmDgn_SelectStdClass), GetType(frmDgn_ShowInitAutoId),
                               GetType(frmDgn_Table_1), GetType(frmDgn_Tables), GetType(frmDgn_TmpClass), GetType(frmDgn_TmpNew), GetType(frmDgn_TmpOpen),
                               GetType(frmDgn_TmpProp), GetType(frmDgn_TmpSave), GetType(frmDgn_TmpSaveAs), GetType(frmDgn_TmpSelect), GetType(frmDgn_View),
                               GetType(frmDgn_selectTmpClass), GetType(frmDm_RelationDoc), GetType(frmRun_CaseSave), GetType(frmRun_Date),
                               GetType(frmRun_PopList), GetType(frmRun_PopSign), GetType(frmRun_PopTree), GetType(frmRun_RuleInput), GetType(frmRun_RuleSel),
                               GetType(frm_WaitingMessage)}
            Try
                current = CType(Activator.CreateInstance(t, True), Form)
                current.Show()
                Application.DoEvents()
                current.Close()
                current.Dispose()
            Catch ex As Exception
                Dim e As Exception = If(TypeOf ex Is Reflection.TargetInvocationException, ex.InnerException, ex)
                failed.Add(t.Name & ": " & e.Message)
            End Try
            current = Nothing
        Next
        closer.Stop()
        Assert.True(failed.Count = 0, String.Join(vbLf, failed))
    End Sub
End Class
