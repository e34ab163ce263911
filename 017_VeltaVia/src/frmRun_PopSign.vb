' Lets the user pick a signature image, either from the user's stored signatures or by drawing a
' new one, and returns its id, file name and path to the caller. ShowAndReturn sets the two device
' flags before the form loads. The Load handler needs them to enable the sign button and, with the
' handwriting editor, to open that editor at once. Selecting a stored item or drawing a new image
' updates the shared m_iSignId, m_sSignPicName and m_sSignPicPath fields, and those are copied out
' only when the dialog closes with OK.
Option Compare Text

Imports ESBasic
Imports ESUtil
Imports ESCore3

Partial Public Class frmRun_PopSign
    Inherits VeltaVia.BaseDialogForm

    Private m_oSignRepo As New ESSignatureRepo
    Private m_iUserId As Integer
    ''' <summary>
    ''' Zero marks a newly drawn image; otherwise it holds the id of a stored signature chosen from
    ''' the list.
    ''' </summary>
    Private m_iSignId As Integer
    Private m_bUseSignPad As Boolean                    '是否绑定了电子签批设备
    Private m_bUseHW As Boolean                         '是否使用汉王文档图片编辑器手写签批
    Private m_sSignPicName As String
    Private m_sSignPicPath As String
    ''' <summary>
    ''' 显示并返回，供表单内部调用
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShowAndReturn(ByVal useSignPad As Boolean, ByVal useHW As Boolean, ByRef SignId As Integer, ByRef SignName As String, ByRef SignPath As String) As System.Windows.Forms.DialogResult
        m_bUseSignPad = useSignPad
        m_bUseHW = useHW
        MyBase.ShowAndReturn()
        ' Output parameters are left untouched unless the result is OK, so a cancel keeps the
        ' caller's values.
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then

            SignId = m_iSignId
            SignName = m_sSignPicName
            SignPath = m_sSignPicPath
        End If
        Return Me.DialogResult
    End Function


    Private Sub frmRun_PopSign_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oSigns As New ESSignatures

        If Not m_bUseSignPad Then
            Me.btnSign.Enabled = False
        End If

        ' With the handwriting editor, a successful drawing during Load calls btnOk_Click, which
        ' sets OK and closes the form, yet the stored signatures below are still loaded.
        If m_bUseHW Then
            Dim frmSign As New ESSignPad.frmHWSignPad
            ' The temporary name joins unpadded date and time parts, so different moments can give
            ' the same text: month 1 day 12 and month 11 day 2 both give 112.
            m_sSignPicPath = g_newConnState.loginInfo.workDir & "Temp_" & g_newConnState.loginInfo.sesId & "_" & Date.Now.Year.ToString & Date.Now.Month.ToString & Date.Now.Day.ToString & Date.Now.Hour.ToString & Date.Now.Minute.ToString & Date.Now.Second.ToString & ".bmp"
            If frmSign.showAndReturn(m_sSignPicPath) Then
                Try
                    Me.picSign.LoadAsync(m_sSignPicPath)
                    m_sSignPicName = System.IO.Path.GetFileName(m_sSignPicPath)
                    m_iSignId = 0
                    Call btnOk_Click(sender, e)
                Catch ex As Exception

                End Try
            End If
        End If

        m_oSignRepo.Connect(g_newConnState, "175770", "175790")
        oSigns = m_oSignRepo.GetUserSign(g_newConnState.loginInfo.userId)
        For Each oSign As ESSignature In oSigns
            If oSign.SignatureFilePath = "" Then
                Continue For
            End If
            ' Copying into a new Bitmap lets the Using block dispose the file image, which
            ' Image.FromFile keeps locked until disposal, while the list keeps the copy.
            Using oFileImage As Image = Image.FromFile(oSign.SignatureFilePath)
                addSignInView(oSign.SignId.ToString(), oSign.SignatureName + "175814" + oSign.SignatureFilePath, New Bitmap(oFileImage))
            End Using
        Next

    End Sub

    ''' <summary>
    ''' The id is both the image key in lstSign and the item key and image key in ltvSign, and the
    ''' Tag holds the name and path joined by a separator for ltvSign_Click to split.
    ''' </summary>
    Private Sub addSignInView(ByVal id As String, ByVal desc As String, ByVal pic As Image)
        Me.lstSign.Images.Add(id, pic)
        Me.ltvSign.Items.Add(id, "", id)
        Me.ltvSign.Items.Item(id).Tag = desc
    End Sub

    Private Sub btnSign_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSign.Click
        m_sSignPicPath = g_newConnState.loginInfo.workDir & "Temp_" & g_newConnState.loginInfo.sesId & "_" & Date.Now.Year.ToString & Date.Now.Month.ToString & Date.Now.Day.ToString & Date.Now.Hour.ToString & Date.Now.Minute.ToString & Date.Now.Second.ToString & ".bmp"

        ' The handwriting editor or the signing pad form writes the image to m_sSignPicPath; only
        ' when it reports success is the image shown and the id reset to zero.
        If m_bUseHW Then
            Dim frmSign As New ESSignPad.frmHWSignPad
            If frmSign.showAndReturn(m_sSignPicPath) Then
                Try
                    Me.picSign.LoadAsync(m_sSignPicPath)
                    m_sSignPicName = System.IO.Path.GetFileName(m_sSignPicPath)
                    m_iSignId = 0
                Catch ex As Exception

                End Try
            End If
        Else
            Dim frmSign As New ESSignPad.frmSignature
            If frmSign.showAndReturn(m_sSignPicPath) Then
                Try
                    Me.picSign.LoadAsync(m_sSignPicPath)
                    m_sSignPicName = System.IO.Path.GetFileName(m_sSignPicPath)
                    m_iSignId = 0
                Catch ex As Exception

                End Try
            End If
        End If

    End Sub

    Private Sub ltvSign_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ltvSign.Click
        ' The item's image key is the stored signature id, so it picks the picture and converts
        ' directly to m_iSignId; the Tag is split into the name at index 0 and the path at index
        ' 1.
        Dim SignId As String = Me.ltvSign.SelectedItems(0).ImageKey
        Me.picSign.Image = Me.lstSign.Images.Item(SignId)
        m_iSignId = CInt(SignId)
        Dim oNames As Array = Split(Me.ltvSign.Items.Item(SignId).Tag, "175854")
        m_sSignPicName = oNames(0)
        m_sSignPicPath = oNames(1)
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closing without setting OK leaves ShowAndReturn's output parameters unassigned.
    ''' </summary>
    Private Sub btnCancle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancle.Click
        Me.Close()
    End Sub


End Class
