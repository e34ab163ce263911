''' <summary>The run-time pop-ups of a case (its cells' pickers, saving it), as the signed-in user.</summary>
<Collection("ES database")>
Public Class PopupDialogTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>A handwritten signature (frmRun_PopSign on the handwriting pad): signed and confirmed, the pop-up closes at
    ''' once with the picture saved in the user's work folder, its name and path.</summary>
    <Fact>
    Public Sub HandwrittenSignatureGivesItsSavedPicture()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim t As New Timer() With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim pad As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "frmHWSignPad")
                               If pad Is Nothing OrElse Not pad.Visible Then Return
                               t.Stop()
                               CType(pad.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                           End Sub
        t.Start()
        Dim watch As New DialogWatch()
        Dim id As Integer = -1, name As String = "", path As String = ""
        Assert.Equal(DialogResult.OK, New frmRun_PopSign().ShowAndReturn(False, True, id, name, path))
        Assert.Empty(watch.Seen)
        Assert.Equal(0, id)
        Assert.StartsWith(st.loginInfo.workDir, path)
        Assert.True(IO.File.Exists(path))
        Assert.Equal(IO.Path.GetFileName(path), name)
    End Sub

    ''' <summary>Saving a case at a workflow step (frmRun_CaseSave): each next step keeps the handler saved for its step,
    ''' and OK hands back the step's id with its handler's.</summary>
    <Fact>
    Public Sub CaseSaveKeepsTheHandlerOfEachNextStep()
        DocumentDialogTests.SignIn(db)
        Dim nextWfts As String = "<Wfts><NextWft Tid=""7"" Name=""Review""/></Wfts>", users As String = "7&&34||Li"
        Dim choice As Enum_ESCBase.CESEnum_SaveChoice, seen As New List(Of String)
        Dim dlg As New frmRun_CaseSave()
        DesignerDialogTests.Drive(dlg, Sub() dlg.ShowAndReturn("1", "Case", 3, nextWfts, False, "", 0, False, choice, False, users),
                                  Sub() CType(dlg.Controls.Find("cmdOk", True).Single(), Button).PerformClick(), seen)
        Assert.True(seen.Count = 0, String.Join(" ## ", seen))
        Assert.Equal(Enum_ESCBase.CESEnum_SaveChoice.eChoiceSave, choice)
        Assert.Equal("7@34", nextWfts)
    End Sub

    ''' <summary>The unit picker (FrmPub_SelectDept) opens while no user object is set: the unit administrators' own-branch
    ''' check reads none.</summary>
    <Fact>
    Public Sub UnitPickerOpensWithNoUserSet()
        DocumentDialogTests.SignIn(db)
        gModule.goUser = Nothing
        Dim dlg As New FrmPub_SelectDept()
        Dim shown As Boolean
        AddHandler dlg.Shown, Sub()
                                  shown = True
                                  dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        Assert.Equal(DialogResult.Cancel, dlg.ShowAndReturn("", ""))
        Assert.Empty(watch.Seen)
        Assert.True(shown)
    End Sub
End Class
