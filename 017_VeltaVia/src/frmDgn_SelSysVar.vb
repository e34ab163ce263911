' Shows a modal list of entries built from one resource string, which is split on SPLITER, and
' returns the chosen entry. Each part is wrapped as "构建器." plus the part plus ")". Pressing OK, or
' double-clicking a non-empty list, stores the list's current text and closes the dialog with OK.
' ShowAndReturn copies that stored text to the caller only when the result is OK.
Option Compare Text
Friend Class frmDgn_SelSysVar
    Inherits BaseDialogForm

    Dim m_sSelSys As String
   
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    Private Sub CmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        m_sSelSys = Me.lstSys.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub


    Private Sub frmDgn_SelSysVar_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' A failing step is skipped rather than raised, so the list may end up partly filled or
        ' empty.
        On Error Resume Next
        Dim sCmdList As String
        Dim ar As String()
        Dim I As Integer

        sCmdList = LoadResString(FILE_DGNSYSVAR)
        ar = Split(sCmdList, SPLITER)

        For I = 0 To UBound(ar)
            ' For example, the part X becomes the list entry 构建器.X).
            Call Me.lstSys.Items.Add("构建器." & ar(I) & ")")
        Next I
    End Sub


    Private Sub lstSys_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstSys.DoubleClick
        ' Double-click acts as OK only when the list has entries; on an empty list it does
        ' nothing.
        If Me.lstSys.Items.Count > 0 Then
            CmdOk_Click(cmdOK, New EventArgs())
        End If
    End Sub

    Public Function ShowAndReturn(ByRef sSys As String) As System.Windows.Forms.DialogResult
        Dim dr As System.Windows.Forms.DialogResult
        dr = Me.ShowDialog()
        If dr = Windows.Forms.DialogResult.OK Then
            ' On Cancel, sSys is not assigned, so the caller keeps its previous value.
            sSys = m_sSelSys
        End If

        ShowAndReturn = dr
    End Function
End Class
