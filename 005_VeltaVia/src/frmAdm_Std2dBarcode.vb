''' <summary>
''' A two-dimensional barcode standard (CMControl.Edit2dBarcode): its name and the characters that split its parts,
''' saved through the core's ESStd2dBarCodeRepo; id 0 makes a new one in the caller's class.
''' </summary>
Public Class frmAdm_Std2dBarcode
    Inherits BaseDialogForm

    Friend ReadOnly txtName As New TextBox With {.Name = "txtName", .Dock = DockStyle.Top}
    Friend ReadOnly txtSplitChars As New TextBox With {.Name = "txtSplitChars", .Dock = DockStyle.Top}
    Private WithEvents cmdOk As New Button With {.Name = "cmdOk", .Text = "OK"}
    Private ReadOnly cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
    Private ReadOnly m_oRepo As New ESStd2dBarCodeRepo
    Private m_oStd As ESStd2dBarCode

    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({cmdCancel, cmdOk})
        Controls.AddRange({txtSplitChars, txtName, buttons})
        CancelButton = cmdCancel
        Size = New Size(380, 150)
    End Sub

    ''' <summary>True on OK; addNew tells a new standard, barcodeName its name.</summary>
    Public Overloads Function ShowAndReturn(ByVal id As Integer, ByVal classId As Integer, ByRef addNew As Boolean, ByRef barcodeName As String) As Boolean
        m_oRepo.Connect(g_newConnState)
        m_oStd = If(id <> 0, m_oRepo.GetOne(id), Nothing)
        If m_oStd Is Nothing Then m_oStd = New ESStd2dBarCode With {.ClassId = classId}
        txtName.Text = m_oStd.Name
        txtSplitChars.Text = m_oStd.SplitChars
        If ShowDialog() <> DialogResult.OK Then Return False
        addNew = id = 0
        barcodeName = m_oStd.Name
        Return True
    End Function

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        Try
            Dim msg As String = ""
            If Not m_oRepo.CheckExists(txtName.Text.Trim(), msg, m_oStd.Id) Then Err.Raise(-1, , msg)
            m_oStd.Name = txtName.Text.Trim()
            m_oStd.SplitChars = txtSplitChars.Text
            If Not m_oRepo.Save(m_oStd) Then Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            EchoError(Err.Number, ex.Message, Text, True, 0)
        End Try
    End Sub
End Class
