Imports System.Windows.Forms
Imports CoESFpDriverLib
Imports Xunit

' The dialogs run on the test's thread, as on the calling program's UI thread; a timer on that thread
' presses fingers on the reader stand-in and clicks the dialog's buttons, one step a tick.
<Collection("fingerprint reader")>
Public Class FingerprintTests

    ''' <summary>Runs the steps while the dialog that show opens is up; a step is done when it returns True.
    ''' After 20 s the dialog is closed and the test fails: with the step's number, or because the dialog stayed open.</summary>
    Private Shared Sub Drive(show As Action, ParamArray steps As Func(Of Boolean)())
        Dim stepIndex = 0, ticks = 0, stuck As String = Nothing
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick,
            Sub()
                ticks += 1
                If stepIndex < steps.Length AndAlso steps(stepIndex)() Then stepIndex += 1
                If ticks > 400 Then
                    t.Stop()
                    stuck = If(stepIndex < steps.Length, "step " & stepIndex & " waited in vain", "the dialog stayed open after the last step")
                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                        f.Close()
                    Next
                End If
            End Sub
        t.Start()
        show()
        t.Dispose()
        Assert.Null(stuck)
        Assert.Equal(steps.Length, stepIndex)
    End Sub

    Private Shared Function OpenForm(name As String) As Form
        Return Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Name = name AndAlso f.IsHandleCreated)
    End Function

    Private Shared Function Control(name As String, ctl As String) As Control
        Dim f = OpenForm(name)
        Return If(f Is Nothing, Nothing, f.Controls.Find(ctl, True)(0))
    End Function

    ''' <summary>Clicks the button once it is enabled.</summary>
    Private Shared Function Click(name As String, button As String) As Func(Of Boolean)
        Return Function()
                   Dim b = TryCast(Control(name, button), Button)
                   If b Is Nothing OrElse Not b.Enabled Then Return False
                   b.PerformClick()
                   Return True
               End Function
    End Function

    Private Shared Function Press(ParamArray fingers As String()) As Func(Of Boolean)
        Return Function()
                   For Each finger In fingers
                       ESFpDriverClass.Press(finger)
                   Next
                   Return True
               End Function
    End Function

    <Fact>
    Public Sub CapturedTemplateIsTheFingerPressedThreeTimes()
        Dim core As New Global.ESFpCore.EsFpCore()
        Dim ok As Boolean, main As String = Nothing, snd As String = Nothing
        Drive(Sub() ok = core.GatherFpTemplate("Enrol", "Press", main, snd),
              Click("frmGatherFpTmpl", "cmdMain"), Press("FINGER-A", "FINGER-A", "FINGER-A"), Click("frmGatherFpTmpl", "cmdOk"))
        Assert.True(ok)
        Assert.Equal("FINGER-A", main.TrimEnd(ChrW(0)))
        Assert.Equal("", snd)
    End Sub

    <Fact>
    Public Sub DifferingPressesGiveNoTemplate()
        Dim core As New Global.ESFpCore.EsFpCore()
        Dim ok As Boolean = True, main As String = Nothing, snd As String = Nothing
        Dim okEnabled As Boolean = True
        Drive(Sub() ok = core.GatherFpTemplate("Enrol", "Press", main, snd),
              Click("frmGatherFpTmpl", "cmdMain"), Press("FINGER-A", "FINGER-A", "FINGER-B"),
              Function()
                  If Control("frmGatherFpTmpl", "Label2").Text <> "采集指纹失败" OrElse Not Control("frmGatherFpTmpl", "cmdMain").Enabled Then Return False
                  okEnabled = Control("frmGatherFpTmpl", "cmdOk").Enabled
                  Return True
              End Function,
              Click("frmGatherFpTmpl", "cmdCancel"))
        Assert.False(okEnabled)
        Assert.False(ok)
        Assert.Equal("", main)
    End Sub

    <Fact>
    Public Sub PressedFingerMatchesItsTemplateIndex()
        Dim core As New Global.ESFpCore.EsFpCore()
        Dim ok As Boolean, index As Integer = -1
        Drive(Sub() ok = core.GatherAndMatchFpFeatures("Match", "Press", "FINGER-A,FINGER-B,FINGER-C", index),
              Function() OpenForm("frmGatherFp") IsNot Nothing, Press("FINGER-X", "FINGER-B"))
        Assert.True(ok)
        Assert.Equal(1, index)
        Assert.Equal(1, core.matchedIndex())
    End Sub

    <Fact>
    Public Sub CancelledMatchReturnsFalseAndNoIndex()
        Dim core As New Global.ESFpCore.EsFpCore()
        Dim ok As Boolean = True, index As Integer = 5
        Drive(Sub() ok = core.GatherAndMatchFpFeatures("Match", "Press", New String() {"FINGER-A"}, index),
              Function() OpenForm("frmGatherFp") IsNot Nothing AndAlso ESFpDriverClass.Reading, Click("frmGatherFp", "cmdCancel"))
        Assert.False(ok)
        Assert.Equal(-1, index)
    End Sub
End Class
