' Shows a modal dialog where the user picks a filler type: option 0 uses no field, and option 1
' uses one field chosen from the tables loaded for m_sRtId. ShowAndReturn stores the caller's
' values in fields before the form loads. Load then presets the options and fills the combo. OK
' validates the choice and writes it back to those fields, which ShowAndReturn copies to the
' caller.
Option Compare Text
Option Strict Off
Option Explicit On
Imports ADODB

Friend Class frmDgn_RuleCase_Adv
    Inherits BaseDialogForm
    Private m_iFillerType As Integer
    Private m_iFillerFld As Integer
    Private m_sRtId As String

    ''' <summary>
    ''' The ByRef arguments are overwritten only when the dialog ends with OK, so Cancel or closing
    ''' the window leaves the caller's values unchanged.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByRef iFillerType As Integer, ByRef iFillerFld As Integer, ByRef sRtId As String) As System.Windows.Forms.DialogResult
        m_iFillerType = iFillerType
        m_iFillerFld = iFillerFld
        m_sRtId = sRtId
        ShowAndReturn = ShowDialog()
        If ShowAndReturn = System.Windows.Forms.DialogResult.OK Then
            iFillerType = m_iFillerType
            iFillerFld = m_iFillerFld
            sRtId = m_sRtId
        End If
    End Function

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        ' Option 1 needs a combo entry whose data is not 0, because 0 belongs to the placeholder
        ' entry; otherwise a message shows and the dialog stays open.
        If _OptFiller_0.Checked Then
            m_iFillerType = 0
            m_iFillerFld = 0
        Else
            m_iFillerType = 1
            If cboFld.ItemData = 0 Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString("41650", "41669"))
                Exit Sub
            End If
            m_iFillerFld = cboFld.ItemData
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub frmDgn_RuleCase_Adv_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Setting Checked fires OptFiller_CheckedChanged, so the combo is enabled only for type 1
        ' before the list is filled.
        If m_iFillerType = 0 Then
            _OptFiller_0.Checked = True
        Else
            _OptFiller_1.Checked = True
        End If
        Call InitCboFld()
    End Sub

    Private Sub OptFiller_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _OptFiller_0.CheckedChanged, _OptFiller_1.CheckedChanged
        If _OptFiller_1.Checked Then
            cboFld.Enabled = True
        Else
            cboFld.Enabled = False
        End If
    End Sub

    Private Sub InitCboFld()
        Dim oFlds As New ESRtTables
        Dim oFld As New ESRtTable
        Dim i As Integer
        Dim loop_j As Integer
        Dim j As Integer
        Dim sTbl As String
        Dim loCnt As Integer
        Dim oFldtemp As ESRtField
        Dim m_oRepo As New ESRtTableRepo

        On Error GoTo ProcError

        Call cboFld.AddItem(0, ResourceControl.LoadResString(41685), True)

        Call m_oRepo.Connect(g_newConnState, "", "")
        ' GetAll returns Nothing on failure; the repository's error is raised so ProcError reports
        ' it.
        oFlds = m_oRepo.GetAll(m_sRtId, True, False, False)
        If IsNothing(oFlds) Then
            Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
        End If
        loCnt = oFlds.Count

        If loCnt = 0 Then
            Call ErrorControl.EchoMsg(ResourceControl.LoadResString("41691", "41707"))
        Else
            For i = 0 To loCnt - 1
                oFld = oFlds.Item(i)
                sTbl = oFld.Name
                j = oFld.Fields.Count

                For loop_j = 0 To j - 1
                    oFldtemp = oFld.Fields.Item(loop_j)
                    ' For example, field Amount of table Orders shows as Orders.Amount, with its
                    ' Id as item data.
                    Call cboFld.AddItem(oFldtemp.Id, sTbl & "." & oFldtemp.Name, True)
                    oFldtemp = Nothing
                Next loop_j
            Next i

            ' Runs only when tables were found, selecting the entry whose data matches the stored
            ' field id.
            cboFld.ItemData = m_iFillerFld
        End If
ProcExit:
        oFlds = Nothing
        oFld = Nothing
        Exit Sub
ProcError:
        ' After the error is shown, control resumes at ProcExit so the references are still
        ' released.
        Call ErrorControl.EchoError(Err.Number, Err.Description, "", True, 0)
        Resume ProcExit
    End Sub
End Class
