' Dialog that edits a per-template notice: a filter expression plus an optional validity period in
' days. ShowAndReturn stores the template id and name and then shows the form modally. Load fills
' the combo and connects the repository, then copies any stored notice into the controls. OK
' validates and then saves the notice, or deletes it when the filter is blank. Handlers report
' errors through EchoError instead of letting them propagate.
Option Compare Text
#Region " Option "
Option Strict On
Option Explicit On
#End Region

Friend Class frmDgn_TmpNotice
    Inherits BaseDialogForm
#Region " Private "
    Private m_sRtName As String
    ''' <summary>
    ''' An empty id means no template was passed in, so the user picks one from their own list.
    ''' </summary>
    Private m_sRtId As String
    ''' <summary>
    ''' Holds the last combo text, so only a real template change clears the filter.
    ''' </summary>
    Private m_sName As String
    ''' <summary>
    ''' Replaced by GetOne when a template id is given; Valid compares its RtName to decide whether
    ''' to check uniqueness.
    ''' </summary>
    Private m_oTmpNotice As New ESTmpNotice
    Private m_oRepo As New ESTmpNoticeRepo
#End Region


    ''' <summary>
    ''' The fields must be set before ShowDialog, because the Load handler reads them.
    ''' </summary>
    Public Function ShowAndReturn(ByVal rtId As String, ByVal rtName As String) As System.Windows.Forms.DialogResult
        m_sRtName = rtName
        m_sRtId = rtId
        ShowAndReturn = Me.ShowDialog()
        If ShowAndReturn = System.Windows.Forms.DialogResult.OK Then

        End If

    End Function

    Private Sub cboName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboName.SelectedIndexChanged
        ' Reselecting the same template keeps the filter; a different template clears it, since an
        ' expression belongs to one template.
        If cboName.Text <> m_sName Then
            Me.txtFilter.Text = ""
            m_sName = cboName.Text
        End If
    End Sub

    Private Sub chkDate_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkDate.CheckStateChanged
        txtDay.Enabled = chkDate.Checked
    End Sub


    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdExpress_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExpress.Click
        On Error GoTo Error_Renamed
        Dim sfl As String = ""
        Dim bCompleted As Boolean = False
        ' Without a chosen template there is nothing to build the expression against.
        If cboName.Text = "" Then Exit Sub
        sfl = Me.txtFilter.Text
        Call InputExp(sfl, bCompleted, Enum_ExpDataType.esETxt, _
               Enum_esExpUseFor.DynaSury, Enum_ExpDataType.esETxt, _
               "", CStr(cboName.ItemData), LoadResString(CStr(41706)), False, 0, "", "")
        ' The filter box is written back only when the builder returned different text.
        If Me.txtFilter.Text <> sfl Then
            Me.txtFilter.Text = sfl
        End If
Exit_Renamed:
        Exit Sub
Error_Renamed:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume Exit_Renamed
    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        On Error GoTo Error_Renamed
        ' Valid raises on bad input, which jumps to the error handler, so nothing is saved and the
        ' dialog stays open.
        Call Valid()
        m_oRepo.Connect(g_newConnState, "", "")
        With m_oTmpNotice
            .RtName = Me.cboName.Text
            .AppId = g_newConnState.loginInfo.appId
            .RtId = CStr(cboName.ItemData)
            .Expr = Me.txtFilter.Text
            .HasEndTime = Me.chkDate.Checked
            If .HasEndTime Then
                ' This fits in a Short because Valid rejects values above 32767 and the key filter
                ' allows at most five digits.
                .ValidDays = CShort(txtDay.Text)
            Else
                .ValidDays = 0
            End If
            ' A blank filter removes the stored notice for the template instead of saving an empty
            ' expression.
            If Me.txtFilter.Text.Trim = "" Then
                If m_oRepo.Delete(m_oTmpNotice.RtId) = False Then
                    Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
                End If
            ElseIf m_oRepo.Save(m_oTmpNotice) = False Then
                Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
            End If
            m_sRtId = .RtId
            m_sRtName = .RtName
        End With
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
Exit_Renamed:
        Exit Sub
Error_Renamed:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume Exit_Renamed
    End Sub
    Private Sub Valid()
        If Me.cboName.Text = "" Then
            Call RaiseError(41714, "")
        End If
        ' Uniqueness is checked only when the template differs from the loaded notice, which is
        ' the case for a new notice.
        If cboName.Text <> m_oTmpNotice.RtName Then
            If Not m_oRepo.CheckUnique(CStr(cboName.ItemData)) Then
                Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
            End If
        End If
        If Me.chkDate.Checked = False Then _
            Exit Sub
        If Trim(Me.txtDay.Text) = "" Then
            RaiseError(41713, "")
        End If
        ' For example, "99999" passes the five-digit key limit but fails here with 41716.
        If CInt(Trim(Me.txtDay.Text)) > 32767 Then
            RaiseError(41716, "")
        End If

    End Sub

    Private Sub frmDgn_TmpNotice_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        On Error GoTo Error_Renamed
        ' GetTmpNames runs first so the combo is populated, and Connect runs before GetInfo
        ' because GetInfo reads through the repository.
        Call GetTmpNames()
        Call m_oRepo.Connect(g_newConnState, "", "")
        Call GetInfo()
        m_sName = m_sRtName
        ' With no templates to choose, building or saving is disabled.
        If cboName.Items.Count <= 0 Then
            cmdExpress.Enabled = False
            cmdOk.Enabled = False
        End If
        txtDay.Enabled = chkDate.Checked
        Exit Sub
Error_Renamed:
        ' If loading fails, both actions are disabled and the user can only close.
        cmdExpress.Enabled = False
        cmdOk.Enabled = False
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub GetTmpNames()
        Dim tmps As New cTmps
        On Error GoTo Error_Renamed
        ' With no id, the combo lists the current user's templates; with an id, it holds just that
        ' template.
        If m_sRtId = "" Then
            tmps = SimpleQry.GetTmps(g_newConnState.loginInfo.userId, True, False, False, False, False, False)
            If tmps.Count = 0 Then _
                Exit Sub
            Dim I As Integer
            Dim oTmp As cTmp
            For I = 0 To tmps.Count - 1
                oTmp = tmps.Item(I)
                Call cboName.AddItem(oTmp.RtId, oTmp.RtName, True)
                oTmp = Nothing
            Next
        Else
            Call cboName.AddItem(m_sRtId, m_sRtName, True)
        End If

        If Me.m_sRtId <> "" Then
            ' Selects the entry whose item data matches the id.
            cboName.ItemData = m_sRtId
        Else
            cboName.SelectedIndex = 0
        End If

        tmps = Nothing
        Exit Sub
Error_Renamed:
        EchoError(Err.Number(), Err.Description(), Me.Text, True, 0)
    End Sub
    Private Sub GetInfo()
        If m_sRtId = "" Then _
            Exit Sub
        On Error GoTo Error_Renamed
        ' GetOne returns Nothing on failure, and its error is then raised.
        m_oTmpNotice = m_oRepo.GetOne(m_sRtId)
        If m_oTmpNotice Is Nothing Then
            cmdOk.Enabled = False
            Err.Raise(m_oRepo.ErrNumber(), , m_oRepo.ErrDescription())
        End If
        ' The template cannot be changed while editing an existing notice.
        cboName.Enabled = False
        ' An empty RtId means no notice is stored yet, so the controls keep their defaults.
        If m_oTmpNotice.RtId = "" Then _
            Exit Sub
        With m_oTmpNotice
            Me.txtFilter.Text = .Expr
            Me.chkDate.Checked = .HasEndTime
            Me.txtDay.Enabled = .HasEndTime
            If .HasEndTime Then
                ' A stored value of zero days is shown as a blank box.
                Me.txtDay.Text = CStr(IIf(.ValidDays = 0, "", .ValidDays))
            End If
        End With
        Exit Sub
Error_Renamed:
        EchoError(Err.Number(), Err.Description(), Me.Text, True, 0)
    End Sub

    Private Sub txtDay_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtDay.KeyPress
        ' Only digits and Backspace get through, and at most five characters; for example, a sixth
        ' digit is discarded.
        If (Not IsNumeric(e.KeyChar) Or txtDay.Text.Length >= 5) And e.KeyChar <> ChrW(Keys.Back) Then
            e.Handled = True
        End If
    End Sub
End Class
