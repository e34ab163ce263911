' A small popup for picking a date, a time or both, starting from and returning a text value.
' ShowAndReturn stores the caller's string and format, places and widens the form, then shows it
' through the base class. On load, Init splits the string across two pickers and lays them out
' with ControlLength. OK rebuilds the string from the checked pickers, and Cancel clears it. The
' caller's variable is updated only when the result is OK.
Option Compare Text

Friend Class frmRun_Date
    Inherits BaseDialogForm

    '-----------------------------------
    '日期和时间选择类
    '-----------------------------------

    Dim m_sDate As String = "" '返回值
    ''' <summary>
    ''' In DateOrTime mode a picker may be left unchecked to mean that part is absent; the other
    ''' modes hide the unused picker instead.
    ''' </summary>
    Dim m_iTimeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.DateOrTime

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        On Error Resume Next

        ' Clearing has no effect on the caller, because ShowAndReturn copies m_sDate back only on
        ' OK.
        m_sDate = ""

        DialogResult = Windows.Forms.DialogResult.Cancel

        Me.Close()


    End Sub

    Private Sub frmRun_Date_DoubleClick(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick

        ' Double-clicking the form acts the same as pressing OK.
        cmdOk_Click(cmdOk, New System.EventArgs())

    End Sub

    Private Sub frmRun_Date_Load(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load


        On Error Resume Next

        Init()

    End Sub

    Private Sub Init()
        ' Text that is not a date, such as an empty string, starts both pickers at the current
        ' time, with the time part unchecked in DateOrTime mode.
        If Not IsDate(m_sDate) Then
            dtPDate.Value = Now
            dtPTime.Value = Now
            If m_iTimeFmt = CESEnum_TimeFmt.DateOrTime Then
                dtPTime.Checked = False
            End If
        Else
            ' Any year before 1900, or exactly 1 January 1900, counts as having no date part, so
            ' only the time is kept.
            If DateAndTime.Year(m_sDate) < 1900 OrElse (DateAndTime.Year(m_sDate) = 1900 AndAlso DateAndTime.Month(m_sDate) = 1 AndAlso DateAndTime.Day(m_sDate) = 1) Then
                dtPDate.Value = Now
                If m_iTimeFmt = CESEnum_TimeFmt.DateOrTime Then
                    dtPDate.Checked = False
                End If
            Else
                dtPDate.Value = DateAndTime.DateSerial(DateAndTime.Year(m_sDate), DateAndTime.Month(m_sDate), DateAndTime.Day(m_sDate))
            End If
            dtPTime.Value = CDate(m_sDate)

            ' A value of exactly 0:00:00, as a date-only string parses to, counts as having no
            ' time part, so the time starts at the current time instead.
            If dtPTime.Value.Hour = 0 AndAlso dtPTime.Value.Minute = 0 Then
                If dtPTime.Value.Second = 0 Then
                    dtPTime.Value = Now
                    If m_iTimeFmt = CESEnum_TimeFmt.DateOrTime Then
                        dtPTime.Checked = False
                    End If
                End If
            End If
        End If
        Select Case m_iTimeFmt
            Case CESEnum_TimeFmt.DateOrTime
                ControlLength(True, True)
            Case CESEnum_TimeFmt.PureDate
                ControlLength(True, False)
            Case CESEnum_TimeFmt.PureTime
                ControlLength(False, True)
            Case CESEnum_TimeFmt.DateTime
                ControlLength(True, True)
            Case Else
                ' Init runs from Load under On Error Resume Next, so this exception does not stop
                ' the form from opening.
                Throw New Exception("未知类型:" & m_iTimeFmt)
        End Select
    End Sub

    Private Sub ControlLength(ByVal showDate As Boolean, ByVal showTime As Boolean)
        Dim dateWidth As Integer
        Dim timeLeft As Integer
        Dim timeWidth As Integer
        ' With m_fDpi = 1, the combined width is 124 + 91 - 9 = 206, running from the date
        ' picker's edge to the time picker's right edge.
        dateWidth = 106 * m_fDpi
        timeLeft = 124 * m_fDpi
        timeWidth = 91 * m_fDpi
        Dim allWidth As Integer
        allWidth = timeLeft + timeWidth - 9

        If (showDate And showTime) Then
            dtPDate.Visible = True
            dtPDate.Width = dateWidth
            dtPTime.Visible = True
            dtPTime.Left = timeLeft
            dtPTime.Width = timeWidth
        ElseIf (showDate And Not showTime) Then
            dtPDate.Visible = True
            dtPDate.Width = allWidth
            dtPTime.Visible = False
            ' Unchecking the hidden picker makes cmdOk_Click leave its part out of the result.
            dtPTime.Checked = False
        ElseIf (showTime And Not showDate) Then
            dtPDate.Visible = False
            dtPDate.Checked = False
            dtPTime.Visible = True
            dtPTime.Left = 9
            dtPTime.Width = allWidth
        End If

    End Sub

    Private Sub frmRun_Date_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        ' A left-button move releases mouse capture and posts a message to the form's own handle,
        ' while a right-button move cancels.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim captureResult As Integer = NativeMethods.ReleaseCapture()
            Dim rv As Integer = NativeMethods.SendMessage(Me.Handle.ToInt32, 161, 2, 0)
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            cmdCancel_Click(cmdCancel, New System.EventArgs())
        End If

    End Sub

    Private Sub Image1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Image1.Click

        cmdCancel_Click(cmdCancel, New System.EventArgs())

    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        On Error Resume Next


        If dtPDate.Checked AndAlso Not IsDBNull(dtPDate.Value) Then
            m_sDate = Format(DateSerial(dtPDate.Value.Year, dtPDate.Value.Month, dtPDate.Value.Day), "yyyy-MM-dd")
        Else
            ' With the date unchecked the result starts with "0:00:00", so leaving both pickers
            ' unchecked returns exactly that.
            m_sDate = "0:00:00"
        End If

        If dtPTime.Checked AndAlso Not IsDBNull(dtPTime.Value) Then
            ' The TimeSerial Date is turned into text by string concatenation after a space.
            m_sDate = m_sDate & " " & TimeSerial(dtPTime.Value.Hour, dtPTime.Value.Minute, dtPTime.Value.Second)
        End If

        DialogResult = Windows.Forms.DialogResult.OK

        Me.Close()


    End Sub

    Public Function ShowAndReturn(ByVal left As Double, ByVal top As Double, _
                         ByRef value As String, Optional ByVal timeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.DateOrTime) As System.Windows.Forms.DialogResult
        m_sDate = value
        m_iTimeFmt = timeFmt

        If left > 0 Then
            Me.Left = left
        End If
        If top > 0 Then
            Me.Top = top
        End If

        If m_bUseDpi Then
            Me.Width = Me.Width * m_fDpi
        End If

        ' DialogResult is read only after the base call returns, so it reflects whichever button
        ' closed the form.
        MyBase.ShowAndReturn()


        ShowAndReturn = DialogResult
        If DialogResult = Windows.Forms.DialogResult.OK Then
            value = m_sDate
        End If

    End Function

    Private Sub frmRun_Date_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        Try
            If m_bUseDpi Then
                Image1.Height = 15 * m_fDpi
                Image1.Width = 15 * m_fDpi

                ' Under DPI scaling, Paint moves the close image and the OK button relative to the
                ' current width.
                Image1.Left = Width - 15

                cmdOk.Left = Me.Width - cmdOk.Width - 20
            End If

            Dim graphic As Graphics
            graphic = Graphics.FromHwnd(Me.Handle)

            Dim c As Color
            c = System.Drawing.Color.LemonChiffon
            Dim b As New SolidBrush(c)
            ' The fill starts below the close image and leaves a 3-pixel margin at each side.
            graphic.FillRectangle(b, New Rectangle(3, Image1.Height + 3, Me.Width - 6, Me.Height - 3 - 20))
            b.Dispose()
            graphic.Dispose()
        Catch ex As Exception
            ' Paint errors are reported through EchoError and are not rethrown.
            EchoError(ex, -1, Text, AppInstance.ExcelAppHwnd)
        End Try

    End Sub
End Class
