''' <summary>
''' An auto-numbering standard (CMControl.EditAutoId): its name and pattern, saved through the core's ESStdAutoIdRepo; a
''' name that no standard has yet makes a new one in the caller's class.
''' </summary>
Public Class frmAdm_StdAutoId
    Inherits BaseDialogForm

    Friend ReadOnly txtName As New TextBox With {.Name = "txtName", .Dock = DockStyle.Top}
    Friend ReadOnly txtPattern As New TextBox With {.Name = "txtPattern", .Dock = DockStyle.Top}
    Private WithEvents cmdOk As New Button With {.Name = "cmdOk", .Text = "OK"}
    Private ReadOnly cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
    Private ReadOnly m_oRepo As New ESStdAutoIdRepo
    Private m_oStd As ESStdAutoId
    Private m_iClassId As Integer

    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({cmdCancel, cmdOk})
        Controls.AddRange({txtPattern, txtName, buttons})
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
            txtPattern.Text = m_oStd.Pattern
        End If
        ShowDialog()
        addNew = DialogResult = DialogResult.OK AndAlso m_oStd.Id <> 0 AndAlso name = ""
        Return DialogResult
    End Function

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        Try
            Dim isNew As Boolean = m_oStd Is Nothing
            If isNew Then m_oStd = New ESStdAutoId With {.ClassId = m_iClassId}
            m_oStd.Name = txtName.Text.Trim()
            m_oStd.Pattern = txtPattern.Text.Trim()
            Dim msg As String = ""
            If Not m_oRepo.CheckUnique(m_oStd, msg) Then Err.Raise(-1, , msg)
            If Not If(isNew, m_oRepo.Add(m_oStd), m_oRepo.Update(m_oStd)) Then Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            EchoError(Err.Number, ex.Message, Text, True, 0)
        End Try
    End Sub
End Class
