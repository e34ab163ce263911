Imports System.Threading
Imports System.Windows.Forms
Imports CoESFpDriverLib
Imports Xunit

' The dialogs run on their own STA thread, as under the calling program; the test presses fingers
' on the reader stand-in and clicks the dialog's buttons.
<Collection("fingerprint reader")>
Public Class FingerprintTests

    Private Shared Function RunDialog(work As Action) As Thread
        Dim t As New Thread(Sub() work())
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Return t
    End Function

    Private Shared Function WaitForForm(name As String) As Form
        For i As Integer = 1 To 200
            For Each f As Form In Application.OpenForms
                If f.Name = name AndAlso f.IsHandleCreated Then Return f
            Next
            Thread.Sleep(50)
        Next
        Dim open As String = ""
        For Each f As Form In Application.OpenForms
            open &= f.Name & "/" & f.Text & ";"
            For Each c As Control In f.Controls
                open &= c.Text & ";"
            Next
        Next
        Throw New TimeoutException(name & " did not open; open: " & open)
    End Function

    Private Shared Sub WaitReading()
        For i As Integer = 1 To 200
            If ESFpDriverClass.Reading Then Return
            Thread.Sleep(50)
        Next
        Throw New TimeoutException("no read started")
    End Sub

    Private Shared Function Button(f As Form, name As String) As Button
        Return DirectCast(f.Controls.Find(name, True)(0), Button)
    End Function

    Private Shared Sub WaitEnabled(f As Form, name As String)
        For i As Integer = 1 To 200
            If CBool(f.Invoke(Function() Button(f, name).Enabled)) Then Return
            Thread.Sleep(50)
        Next
        Throw New TimeoutException(name & " stayed disabled")
    End Sub

    Private Shared Sub Click(f As Form, name As String)
        f.Invoke(Sub() Button(f, name).PerformClick())
    End Sub

    <Fact>
    Public Sub CapturedTemplateIsTheFingerPressedThreeTimes()
        Dim core As New Global.ESFpCore.EsFpCore()
        Dim ok As Boolean, main As String = Nothing, snd As String = Nothing
        Dim t = RunDialog(Sub() ok = core.GatherFpTemplate("Enrol", "Press", main, snd))
        Dim f = WaitForForm("frmGatherFpTmpl")
        WaitEnabled(f, "cmdMain")
        Click(f, "cmdMain")
        For i As Integer = 1 To 3
            ESFpDriverClass.Press("FINGER-A")
        Next
        WaitEnabled(f, "cmdOk")
        Click(f, "cmdOk")
        Assert.True(t.Join(10000))
        Assert.True(ok)
        Assert.Equal("FINGER-A", main.TrimEnd(ChrW(0)))
        Assert.Equal("", snd)
    End Sub

    <Fact>
    Public Sub DifferingPressesGiveNoTemplate()
        Dim core As New Global.ESFpCore.EsFpCore()
        Dim ok As Boolean = True, main As String = Nothing, snd As String = Nothing
        Dim t = RunDialog(Sub() ok = core.GatherFpTemplate("Enrol", "Press", main, snd))
        Dim f = WaitForForm("frmGatherFpTmpl")
        WaitEnabled(f, "cmdMain")
        Click(f, "cmdMain")
        ESFpDriverClass.Press("FINGER-A")
        ESFpDriverClass.Press("FINGER-A")
        ESFpDriverClass.Press("FINGER-B")
        For i As Integer = 1 To 200
            If CStr(f.Invoke(Function() f.Controls.Find("Label2", True)(0).Text)) = "采集指纹失败" Then Exit For
            Thread.Sleep(50)
        Next
        WaitEnabled(f, "cmdMain")
        Assert.Equal("采集指纹失败", CStr(f.Invoke(Function() f.Controls.Find("Label2", True)(0).Text)))
        Assert.False(CBool(f.Invoke(Function() Button(f, "cmdOk").Enabled)))
        Click(f, "cmdCancel")
        Assert.True(t.Join(10000))
        Assert.False(ok)
        Assert.Equal("", main)
    End Sub

    <Fact>
    Public Sub PressedFingerMatchesItsTemplateIndex()
        Dim core As New Global.ESFpCore.EsFpCore()
        Dim ok As Boolean, index As Integer = -1
        Dim t = RunDialog(Sub() ok = core.GatherAndMatchFpFeatures("Match", "Press", "FINGER-A,FINGER-B,FINGER-C", index))
        WaitForForm("frmGatherFp")
        ESFpDriverClass.Press("FINGER-X")
        ESFpDriverClass.Press("FINGER-B")
        Assert.True(t.Join(10000))
        Assert.True(ok)
        Assert.Equal(1, index)
        Assert.Equal(1, core.matchedIndex())
    End Sub

    <Fact>
    Public Sub CancelledMatchReturnsFalseAndNoIndex()
        Dim core As New Global.ESFpCore.EsFpCore()
        Dim ok As Boolean = True, index As Integer = 5
        Dim t = RunDialog(Sub() ok = core.GatherAndMatchFpFeatures("Match", "Press", New String() {"FINGER-A"}, index))
        Dim f = WaitForForm("frmGatherFp")
        WaitReading()
        Click(f, "cmdCancel")
        Assert.True(t.Join(10000))
        Assert.False(ok)
        Assert.Equal(-1, index)
    End Sub
End Class
