' Collects a name and an export type in a dialog, then hands the caller one combined string. Load
' fills the combo box with three resource strings and selects the first one. On OK, ValidInput
' cleans and checks the text into m_sInputItem, and OKButton_Click then adds a label prefix and an
' extension line. ShowAndReturn passes m_sInputItem back only when the dialog closes with OK.
Option Compare Text

Public Class frmDgn_Exp_Input

    ''' <summary>
    ''' 试题库名称
    ''' </summary>
    ''' <remarks></remarks>
    Private m_sInputItem As String

    ''' <summary>
    ''' 显示窗体并返回
    ''' </summary>
    ''' <param name="inputItem">输入的试题库名称</param>
    ''' <returns>成功设置操作类型</returns>
    ''' <remarks></remarks>
    Public Shadows Function ShowAndReturn(ByRef inputItem As String) As DialogResult

        '显示模式窗体
        MyBase.ShowAndReturn()

        '确定返回值
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            ' inputItem is ByRef and is only written on OK, so a cancelled dialog leaves the
            ' caller's value unchanged.
            inputItem = m_sInputItem
        End If
        Return Me.DialogResult

    End Function


    ''' <summary>
    ''' 窗体加载
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmDgn_Exp_Input_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '加载试题库导出类型
        cboType.AddItem(ResourceControl.LoadResString(3604), "", True)
        cboType.AddItem(ResourceControl.LoadResString(3605), "", True)
        cboType.AddItem(ResourceControl.LoadResString(3606), "", True)

        ' The first type is selected by default, so cboType.Text normally matches one of the three
        ' strings when OK is pressed.
        cboType.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' 取消输入
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CnlButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CnlButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' 输入OK
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click


        Try

            If Not ValidInput() Then
                Exit Sub
            End If

            '试题库名称
            m_sInputItem = ResourceControl.LoadResString(3607) & ": " & m_sInputItem

            ' Option Compare Text makes these comparisons ignore case, and text that matches none
            ' of the three adds no extension line. For example, name Bank1 with the second type
            ' gives the label text, then ": Bank1", a CrLf, and ".xls".
            If cboType.Text = ResourceControl.LoadResString(3604) Then
                m_sInputItem &= vbCrLf & ".es"


            ElseIf cboType.Text = ResourceControl.LoadResString(3605) Then
                m_sInputItem &= vbCrLf & ".xls"


            ElseIf cboType.Text = ResourceControl.LoadResString(3606) Then
                m_sInputItem &= vbCrLf & ".pdf"

            End If

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()

        Catch ex As Exception
            '报错
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    ''' <summary>
    ''' 验证输入
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidInput() As Boolean
        Dim sErr As String = ""

        ' This validation also stores the cleaned text that OKButton_Click builds on, and
        ' returning False keeps the dialog open.
        m_sInputItem = PubFunc.ClearSpecChar(TextBox1.Text)

        ' Text made only of removed characters cleans down to empty and is rejected here.
        If Len(m_sInputItem) = 0 Then
            ErrorControl.GetErrMsg(ResourceControl.LoadResString("3741", "试题库名称不能为空"))
            Return False
        End If


        If Not ValidFunc.Valid_ObjName(m_sInputItem, sErr) Then
            ErrorControl.EchoError(-1, sErr, "", True, 0)
            Return False
        End If

        Return True

    End Function

End Class
