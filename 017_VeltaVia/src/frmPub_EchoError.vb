''' <summary>
''' Shows an error number and description in a modal dialog that switches between a compact view and
''' a taller view with detail text. Callers first fill the three error fields through one of the
''' ShowAndReturn overloads. The Load handler then copies those fields into the number label,
''' description box, window title and detail box. The detail button flips a flag, and ChangeState
''' resizes the form and relabels the button to match it.
''' </summary>
Public Class frmPub_EchoError

    Private m_iErrNum As Integer
    Private m_sErrDesc As String
    Private m_sErrSource As String
    Private m_bDetailFlag As Boolean = False
    ''' <summary>
    ''' The fields are set before the form opens because the Load handler reads them; the result is
    ''' whatever DialogResult a close button set.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByVal num As Integer, ByVal desc As String, ByVal source As String) As System.Windows.Forms.DialogResult

        m_iErrNum = num
        m_sErrDesc = desc
        m_sErrSource = source
        MyBase.ShowAndReturn()
        Select Case DialogResult
            Case Windows.Forms.DialogResult.OK
        End Select
        Return DialogResult

    End Function

    ''' <summary>
    ''' Takes the same three values from an ICesError object and opens the form directly with
    ''' ShowDialog.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByVal obj As ICesError) As System.Windows.Forms.DialogResult

        m_iErrNum = obj.ErrNumber
        m_sErrDesc = obj.ErrDescription
        m_sErrSource = obj.Source

        ShowAndReturn = Me.ShowDialog()
        Select Case ShowAndReturn
            Case Windows.Forms.DialogResult.OK
        End Select

    End Function

    Private Sub FrmPub_EchoError_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The form opens collapsed; with a DPI factor of 1.5, 215 becomes 322.5, which rounds to
        ' 322 when stored in the Integer Height.
        Me.Height = 215 * ResourceControl.m_fDpi

        Me.lblNum.Text = m_iErrNum
        Me.txtDesc.Text = m_sErrDesc

        ' The designer title stays unless a non-empty source is given.
        If m_sErrSource.Length > 0 Then
            Me.Text = m_sErrSource
        End If
        Me.txtDetail.Text = GetErr()
    End Sub
    Private Function GetErr() As String
        Dim sErrMessage As String = ""
        ' In each resource text, literal "\n" markers become CRLF; the number and then the
        ' description are appended after their texts, with blank lines between the parts.
        sErrMessage = sErrMessage & ResourceControl.LoadResString("2228", "根据系统管理员提供的错误信息确定出错原因，如有必要，请重新登录系统或重新启动．\n若确实需要，请通知您的系统管理员！").Replace("\n", vbCrLf) & m_iErrNum & vbCrLf & vbCrLf
        sErrMessage = sErrMessage & ResourceControl.LoadResString("2229", "测试中断！\n错误说明：").Replace("\n", vbCrLf) & m_sErrDesc & vbCrLf & vbCrLf
        Return sErrMessage
    End Function

    Private Sub btnDetail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetail.Click
        m_bDetailFlag = Not m_bDetailFlag
        ChangeState()
    End Sub
    ''' <summary>
    ''' Expanded and collapsed heights are 515 and 215 scaled by DPI, and each has its own resource
    ''' caption and fallback text.
    ''' </summary>
    Private Sub ChangeState()
        If m_bDetailFlag Then
            Me.btnDetail.Text = ResourceControl.LoadResString("ClErr_EchoError_001", "隐藏详细信息(&D)")
            Me.Height = 515 * ResourceControl.m_fDpi
        Else
            Me.btnDetail.Text = ResourceControl.LoadResString("ClErr_EchoError_000", "详细信息(&D)")
            Me.Height = 215 * ResourceControl.m_fDpi
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnHowToDo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHowToDo.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
