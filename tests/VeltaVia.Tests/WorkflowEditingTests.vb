Imports System.Reflection

''' <summary>The workflow designer's editing (frmDgn_wf) of a template's saved diagram, as the signed-in designer.</summary>
<Collection("ES database")>
Public Class WorkflowEditingTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>Shows the designer on tmp; once it is up, act drives its diagram and toolbar, and it closes. Each other
    ''' window is answered, as it opens, by the next of answers (the name or text of the button to press) and noted in
    ''' seen with it; one that no answer is left for is closed and noted with its texts.</summary>
    Private Shared Sub Design(tmp As cTmp, act As Action(Of ObtaTor.Uo_BaseGraphic, ToolStrip), answers As Queue(Of String), seen As List(Of String))
        Dim dlg As New frmDgn_wf()
        Dim answered As New HashSet(Of Form)
        Dim t As New Timer() With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x IsNot dlg AndAlso x.Visible AndAlso Not answered.Contains(x)).ToList()
                                   answered.Add(f)
                                   Dim answer As String = If(answers.Count > 0, answers.Dequeue(), Nothing)
                                   Dim button As Control = If(answer Is Nothing, Nothing, Descendants(f).FirstOrDefault(Function(c) TypeOf c Is ButtonBase AndAlso (c.Name = answer OrElse c.Text = answer)))
                                   seen.Add(f.GetType().Name & ": " & If(button IsNot Nothing, answer, f.Text & " " & String.Join(" | ", Descendants(f).Select(Function(c) c.Text).Where(Function(s) s <> ""))))
                                   ' Pressed once the tick is over: the window's own loop runs what the press opens.
                                   f.BeginInvoke(Sub()
                                                     If button Is Nothing Then
                                                         f.Close()
                                                     Else
                                                         GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, {EventArgs.Empty})
                                                     End If
                                                 End Sub)
                               Next
                           End Sub
        AddHandler dlg.Shown, Sub()
                                  Try
                                      act(dlg.Controls.Find("picGraphic", True).OfType(Of ObtaTor.Uo_BaseGraphic)().Single(), CType(dlg.Controls.Find("ToolStrip1", True).Single(), ToolStrip))
                                  Finally
                                      dlg.Close()
                                  End Try
                              End Sub
        t.Start()
        Try
            dlg.ShowAndReturn(tmp.RtId, tmp.RtName)
        Finally
            t.Stop()
        End Try
    End Sub

    Private Shared Function Descendants(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(Descendants(x)))
    End Function

    ''' <summary>The mouse pressed at (x, y) on the diagram, as a click starts: the designer selects there (the release on
    ''' a route reads the tasks at its ends, which a diagram drawn without tasks has none of).</summary>
    Private Shared Sub Press(pic As ObtaTor.Uo_BaseGraphic, x As Integer, y As Integer)
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pic.Graphic(), {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    ''' <summary>A click at (x, y) on the diagram: the mouse pressed and released there.</summary>
    Private Shared Sub ClickAt(pic As ObtaTor.Uo_BaseGraphic, x As Integer, y As Integer)
        Press(pic, x, y)
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pic.Graphic(), {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    ''' <summary>A route drawn with the mouse from one task to another, both saved through the core, and clicked, is saved
    ''' from the first to the second: it stands on the reopened diagram, is clicked and saved again there, and the process
    ''' finds the second task after the first.</summary>
    <Fact>
    Public Sub RouteDrawnBetweenSavedTasksIsKept()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        gModule.g_oHome = New ESHome()
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim seen As New List(Of String), lines As String = ""
        Design(tmp, Sub(pic, bar)
                        pic.AddShape(40, 40, 1, "Fill in", "", "S_1")
                        pic.AddShape(240, 40, 1, "Review", "", "S_2")
                        bar.Items("btnSave").PerformClick()
                    End Sub, New Queue(Of String)({"OK"}), seen)
        ' The diagram's tasks, saved through the core on their shapes.
        Dim repo As New cWorkflowRepo()
        repo.Connect(st, "", "")
        Dim wf As cWorkflow = repo.GetOne(tmp.RtId)
        wf.AddTask(New cWfTask With {.TType = cWfTask.LaunchTaskMode, .TName = "Fill in", .ShapeName = "S_1"})
        wf.AddTask(New cWfTask With {.TType = cWfTask.CopyTaskMode, .TName = "Review", .ShapeName = "S_2"})
        Assert.True(repo.Save(wf), repo.ErrDescription)
        ' The route from S_1 to S_2 (its dialog's OK), then a click on it, between the shapes (64 x 64 each).
        Design(tmp, Sub(pic, bar)
                        bar.Items("btnFlow").PerformClick()
                        ClickAt(pic, 72, 72)
                        ClickAt(pic, 272, 72)
                        ClickAt(pic, 170, 72)
                        bar.Items("btnSave").PerformClick()
                    End Sub, New Queue(Of String)({"cmdOk", "OK"}), seen)
        Design(tmp, Sub(pic, bar)
                        ClickAt(pic, 170, 72)
                        lines = String.Join(",", pic.Lines.Cast(Of CLine).Select(Function(l) l.Key & ":" & l.StartKey & ">" & l.EndKey))
                        bar.Items("btnSave").PerformClick()
                    End Sub, New Queue(Of String)({"OK"}), seen)
        Assert.True(seen.SequenceEqual({"MessageBoxForm: OK", "frmDgn_wfLine: cmdOk", "MessageBoxForm: OK", "MessageBoxForm: OK"}), String.Join(" ## ", seen))
        Assert.Equal("L_1:S_1>S_2", lines)
        Dim fillIn As Integer = repo.GetOne(tmp.RtId).FindTask("S_1").TId
        Assert.Equal({"Review"}, repo.getTaskNextWf(tmp.RtId, fillIn).Tasks.Cast(Of cWfTask).Select(Function(t) t.TName))
    End Sub

    ''' <summary>A new task that the process refuses (its dialog cancelled) goes off the diagram again; a route and a task
    ''' deleted, the task with the route that ends on it, are gone from the diagram saved and opened again.</summary>
    <Fact>
    Public Sub DeletedTasksAndRoutesAreGoneFromTheSavedDiagram()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        gModule.g_oHome = New ESHome()
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim seen As New List(Of String), shapes As String = "", lines As String = ""
        ' The diagram: S_1 and S_2 side by side, S_3 below S_1; routes S_1 to S_2, S_2 to S_3 and S_1 to S_3 (L_3, straight
        ' down from S_1's bottom to S_3's top).
        Design(tmp, Sub(pic, bar)
                        pic.AddShape(40, 40, 1, "Fill in", "", "S_1")
                        pic.AddShape(240, 40, 1, "Review", "", "S_2")
                        pic.AddShape(40, 240, 1, "Close", "", "S_3")
                        pic.AddLine("S_1", "S_2", 1, Drawing.Color.Green, "L_1")
                        pic.AddLine("S_2", "S_3", 1, Drawing.Color.Green, "L_2")
                        pic.AddLine("S_1", "S_3", 1, Drawing.Color.Green, "L_3")
                        bar.Items("btnSave").PerformClick()
                    End Sub, New Queue(Of String)({"OK"}), seen)
        Design(tmp, Sub(pic, bar)
                        bar.Items("btnTask").PerformClick()
                        Press(pic, 400, 300)
                        shapes = String.Join(",", pic.Shapes.Cast(Of CShape).Select(Function(s) s.Key))
                        Press(pic, 72, 170)
                        bar.Items("btnDel").PerformClick()
                        Press(pic, 72, 272)
                        bar.Items("btnDel").PerformClick()
                        bar.Items("btnSave").PerformClick()
                    End Sub, New Queue(Of String)({"cmdCancel", "Yes", "Yes", "OK"}), seen)
        Design(tmp, Sub(pic, bar)
                        shapes &= " / " & String.Join(",", pic.Shapes.Cast(Of CShape).Select(Function(s) s.Key & "(" & s.Lines & ")"))
                        lines = String.Join(",", pic.Lines.Cast(Of CLine).Select(Function(l) l.Key))
                    End Sub, New Queue(Of String)({"No"}), seen)
        Assert.Equal({"MessageBoxForm: OK", "frmDgn_wfTask: cmdCancel", "MessageBoxForm: Yes", "MessageBoxForm: Yes", "MessageBoxForm: OK", "MessageBoxForm: No"}, seen)
        Assert.Equal("S_1,S_2,S_3 / S_1(L_1),S_2(L_1)", shapes)
        Assert.Equal("L_1", lines)
    End Sub

    ''' <summary>A task's roles (frmDgn_wfTaskAuth): a stored role that the role list no longer holds, listed after one
    ''' that it does, shows no name, and OK names the task's job by the listed role alone.</summary>
    <Fact>
    Public Sub TaskRoleNoLongerListedShowsNoName()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim roleRepo As New ESFramework.Core.ESRoleRepo()
        roleRepo.Connect(st, "", "")
        Dim clerks As New ES9CsV2.ESRole With {.Name = db.Unique("Clerks")}
        Assert.True(roleRepo.Save(clerks), roleRepo.ErrDescription)
        Dim roles As New cWftRoles()
        roles.Add(New CESType_wftRole With {.RoleId = clerks.Id})
        roles.Add(New CESType_wftRole With {.RoleId = 987654321})
        Dim dlg As New frmDgn_wfTaskAuth()
        Dim names As New List(Of String), seen As New List(Of String), jobName As String = ""
        DesignerDialogTests.Drive(dlg, Sub() dlg.ShowAndReturn(roles, jobName),
              Sub()
                  Dim grd As Ocx11.MyGrid = CType(dlg.Controls.Find("grd", True).Single(), Ocx11.MyGrid)
                  For i As Integer = 0 To grd.RowCount - 1
                      names.Add(grd.Text(i, 1))
                  Next
                  CType(dlg.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
              End Sub, seen)
        Assert.True(seen.Count = 0, String.Join(" ## ", seen))
        Assert.Equal({clerks.Name, ""}, names)
        Assert.Equal(clerks.Name, jobName)
    End Sub

    ''' <summary>A joint task's dialog (frmDgn_wfJoint): OK with merging chosen and no field ticked is refused, and the
    ''' dialog then cancelled leaves the task as it was (its name, no merging).</summary>
    <Fact>
    Public Sub RefusedJointTaskCancelledIsUnchanged()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim task As New cWfTask With {.RtId = tmp.RtId, .TType = cWfTask.JointTaskMode, .TName = "Merge"}
        Dim dlg As New frmDgn_wfJoint()
        Dim seen As New List(Of String)
        Dim result As DialogResult
        DesignerDialogTests.Drive(dlg, Sub() result = dlg.ShowAndReturn(task, False, "", True),
              Sub()
                  CType(dlg.Controls.Find("cboCond", True).Single(), Ocx11.MyCbo).ItemData = 1
                  dlg.Controls.Find("txtTaskName", True).Single().Text = "Merge 2"
                  CType(dlg.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                  CType(dlg.Controls.Find("cmdCancel", True).Single(), Button).PerformClick()
              End Sub, seen)
        Assert.Equal(DialogResult.Cancel, result)
        Assert.Contains(ResourceControl.LoadResString(100100001), seen.Single())
        Assert.Equal("Merge", task.TName)
        Assert.False(task.IfJointData)
    End Sub
End Class
