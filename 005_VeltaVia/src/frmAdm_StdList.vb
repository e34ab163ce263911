''' <summary>
''' A list standard (CMControl.EditList): its name and the table it lists, saved through the core's ESStdListRepo; a
''' name that no standard has yet makes a new one in the caller's class.
''' </summary>
Public Class frmAdm_StdList
    Inherits BaseDialogForm

    Friend ReadOnly txtName As New TextBox With {.Name = "txtName", .Dock = DockStyle.Top}
    Friend ReadOnly txtDtName As New TextBox With {.Name = "txtDtName", .Dock = DockStyle.Top}
    Private WithEvents cmdOk As New Button With {.Name = "cmdOk", .Text = "OK"}
    Private ReadOnly cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
    Private ReadOnly m_oRepo As New ESStdListRepo
    Private m_oStd As ESStdList
    Private m_iClassId As Integer

    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({cmdCancel, cmdOk})
        Controls.AddRange({txtDtName, txtName, buttons})
        CancelButton = cmdCancel
        Size = New Size(380, 150)
    End Sub

    ''' <summary>addNew is True when OK saved a new standard.</summary>
    Public Overloads Function ShowAndReturn(ByVal name As String, ByVal classId As Integer, Optional ByRef addNew As Boolean = False) As DialogResult
        m_oRepo.Connect(g_newConnState, "", "")
        m_iClassId = classId
        If name <> "" Then m_oStd = m_oRepo.GetOne(name)
        If m_oStd IsNot Nothing Then
            txtName.Text = m_oStd.Name
            txtDtName.Text = m_oStd.DtName
        End If
        ShowDialog()
        addNew = DialogResult = DialogResult.OK AndAlso m_oStd.Id <> 0 AndAlso name = ""
        Return DialogResult
    End Function

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        Try
            Dim isNew As Boolean = m_oStd Is Nothing
            If isNew Then m_oStd = New ESStdList With {.ClassId = m_iClassId}
            m_oStd.Name = txtName.Text.Trim()
            m_oStd.DtName = txtDtName.Text.Trim()
            Dim msg As String = ""
            If Not m_oRepo.CheckUnique(m_oStd, msg) Then Err.Raise(-1, , msg)
            If Not If(isNew, m_oRepo.Add(m_oStd), m_oRepo.Update(m_oStd)) Then Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            EchoError(Err.Number, ex.Message, Text, True, 0)
        End Try
    End Sub
End Class
