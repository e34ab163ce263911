' A waiting-message form whose display can be deferred: DelayShow starts Timer1, whose first tick
' stops it and shows the form, and EndShow stops the timer and hides, so an early EndShow cancels
' the pending display.
Imports ESMbCore12

Public Class frm_WaitingMessage

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

    Public Sub ShowMessage(ByVal msg As String)
        lblMessage.Text = msg
    End Sub

    Private Sub frm_WaitingMessage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        Me.Visible = True
        ' Lets the newly visible form paint.
        Application.DoEvents()
    End Sub

    Public Sub DelayShow()
        Timer1.Enabled = True
    End Sub

    Public Sub EndShow()
        Timer1.Enabled = False
        Me.Hide()
    End Sub
End Class
