' Modal dialog that asks how many rows to insert and, optionally, in which direction. A caller
' uses ShowAndReturn, which stores the prompt and the direction flag in fields before showing the
' form, so Load can read them to fill the label and hide the direction group. OK closes the form
' only after the count passes validation, and only then are the count and direction copied into
' the caller's ByRef arguments.
Option Compare Text
Namespace ObtaTor
Public Class frmRun_InsertRow
    ''' <summary>
    ''' 是否可以展示插入方向（暂时用于区分横向插行还是纵向插行）比如横向插行的话展示方向就没有必要了，
    ''' 因为横向只能是插在左边或者右边的
    ''' </summary>
    ''' <remarks></remarks>
    Dim mblnShowDiRection As Boolean
    ''' <summary>
    ''' 提示信息
    ''' </summary>
    ''' <remarks></remarks>
    Dim mstrPrompt As String
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        ' A failed check returns without setting DialogResult, so the dialog stays open for
        ' correction.
        If Check_Validate() = False Then Exit Sub
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub frmRun_InsertRow_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblPrompt.Text = mstrPrompt
        '如果临时显示方向为否的话则不必显示选择插入方向的区域
        grpDiRection.Visible = mblnShowDiRection
        If mblnShowDiRection = False Then
            ' The hidden group would leave a gap of its own height, so the form shrinks by exactly
            ' that amount.
            Me.Height = Me.Height - grpDiRection.Height
            '缩小窗体后把按钮提升一下到合适位置
            cmdOk.Location = New Point(cmdOk.Location.X, cmdOk.Location.Y - grpDiRection.Height)
            cmdCancel.Location = New Point(cmdCancel.Location.X, cmdCancel.Location.Y - grpDiRection.Height)
        End If
    End Sub
    ''' <summary>
    ''' 检查输入的数字的有效性
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Check_Validate() As Boolean
        '验证输入的数字的有效性
        Dim strNum As String = Trim$(txtNum.Text)
        If Not IsNumeric(strNum) Then
            EchoMsg(Localizer.LoadResString("R24509"))
            Return False
        ElseIf CDbl(strNum) < 1 Then
            EchoMsg(Localizer.LoadResString("R24510"))
            Return False
        ElseIf CDbl(strNum) <> Fix(CDbl(strNum)) OrElse CDbl(strNum) > Integer.MaxValue Then
            EchoMsg(Localizer.LoadResString("R24509"))
            Return False
        End If
        Return True
    End Function
    Public Overloads Function ShowAndReturn(ByVal prompt As String, ByVal showDirection As Boolean, _
                                            ByRef num As Integer, ByRef atDown As Boolean) As DialogResult

        '由于调用者已经保存过前面的提示文字格式，可以直接获取
        mstrPrompt = prompt
        '是否显示插入方向的设置
        mblnShowDiRection = showDirection
        Call MyBase.ShowAndReturn()
        ' On Cancel, num and atDown keep whatever values the caller passed in.
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then

            '取出输入的数据
            num = Trim(txtNum.Text)
            atDown = rdoDown.Checked
        End If
        Return Me.DialogResult

    End Function

    Private Sub frmRun_InsertRow_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated

        ' This runs on every activation, so the count box regains focus.
        Me.ActiveControl = txtNum
        txtNum.Focus()

    End Sub


End Class
End Namespace
