' A modal picker that lists the tables returned by GetRtts for a given id as parent tree nodes,
' each with its fields as checkable child nodes. The caller sets the state through ShowAndReturn,
' the Load handler builds the tree from that state, and the check handlers keep the OK button in
' step with the ticks. On OK, the checked field nodes are turned into a comma list of field ids
' and a comma list of "table.field" names. Option Compare Text makes the string tests below
' case-insensitive.
Option Compare Text

Friend Class frmDgn_SelFlds
    Inherits BaseDialogForm
#Region "成员变量"
    Dim m_sRtId As String
    ''' <summary>
    ''' Holds the comma list of ids to pre-check on entry, and is replaced by the chosen ids when OK
    ''' is pressed.
    ''' </summary>
    Dim m_sFldIds As String
    Dim m_sFldNames As String
    Dim m_sCaption As String
    Dim m_bDetailNumOnly As Boolean
    Dim m_bMultiSel As Boolean
#End Region

    Public Overloads Function ShowAndReturn(ByVal rtId As String, ByVal caption As String, _
                                            ByRef fldIds As String, ByRef fldNames As String, _
                                            Optional ByVal DetailNumOnly As Boolean = False, _
                                            Optional ByVal multiSel As Boolean = True) As System.Windows.Forms.DialogResult
        ' The fields must be set before ShowDialog, because the Load handler reads them while
        ' building the tree.
        m_sRtId = rtId
        m_sFldIds = fldIds
        m_sCaption = caption
        m_bDetailNumOnly = DetailNumOnly
        m_bMultiSel = multiSel

        ShowAndReturn = ShowDialog()
        ' Both assignments after the colon belong to the single-line If, so on Cancel fldIds and
        ' fldNames keep the caller's values.
        If ShowAndReturn.Equals(System.Windows.Forms.DialogResult.OK) Then _
            fldIds = m_sFldIds : fldNames = m_sFldNames
    End Function

    Private Sub chkAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAll.CheckedChanged
        Dim intTotal As Integer = tv.GetNodeCount(False)
        ' With an empty tree there is nothing to check, so OK stays off whatever the box says.
        If intTotal = 0 Then cmdOk.Enabled = False : Exit Sub

        Dim bOK As Boolean = (chkAll.CheckState = CheckState.Checked)
        tv.CheckedAllNodes(bOK)
        cmdOk.Enabled = bOK
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Dim nodes() As TreeNode = tv.CheckedNodes
        ' With nothing checked, the dialog stays open.
        If nodes Is Nothing Then Exit Sub

        m_sFldIds = "" : m_sFldNames = ""
        For Each node As TreeNode In nodes
            ' Table nodes are skipped. For a field node, the text after the one-character mark is
            ' the field id, and table "A" with field "B" yields the name "A.B".
            If Mid(node.Name, 1, 1) = conNodeMark_RtFielded Then
                AppItemToList(Mid(node.Name, 2), m_sFldIds, conToken_Comma, False)
                AppItemToList(node.Parent.Text & "." & node.Text, m_sFldNames, conToken_Comma, False)
            End If
        Next
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub FrmDgn_SelFlds_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim rtt As ESRtTable
        Dim rtts As New ESRtTables

        On Error GoTo ErrHandle
        If m_sCaption <> "" Then Me.Text = m_sCaption

        rtts = GetRtts(m_sRtId)
        Dim rttCount As Integer = rtts.Count
        If rttCount = 0 Then
            EchoMsg(LoadResString("161"))
            chkAll.Enabled = False : cmdOk.Enabled = False
        Else
            ' Single-select mode hides check-all and lets only leaf (field) nodes be chosen.
            chkAll.Visible = m_bMultiSel : tv.MultiSelect = m_bMultiSel : tv.LeafOnly = Not m_bMultiSel
            For i As Integer = 0 To rttCount - 1
                ' Numeric-only mode drops the first table entirely and keeps only decimal fields
                ' from the rest.
                If m_bDetailNumOnly And i = 0 Then Continue For
                rtt = rtts(i)
                tv.AddNode(conNodeMark_Rt & CStr(rtt.Id), rtt.Name, "", "", CStr(True), False, False, False, Nothing)
                Dim fldCount As Integer = rtt.Fields.Count
                For j As Integer = 0 To fldCount - 1
                    Dim rtf As ESRtField = rtt.Fields(j)
                    If m_bDetailNumOnly And rtf.BaseType <> CESEnum_BaseType.xsdDecimal Then Continue For
                    Dim bSel As Boolean = ItemExists(CStr(rtf.Id), m_sFldIds, ",")
                    ' The parent key rebuilds the table node's name, which places the field under
                    ' its table, and bSel pre-checks it.
                    tv.AddNode(conNodeMark_RtFielded & CStr(rtf.Id), rtf.Name, conNodeMark_Rt & CStr(rtt.Id), "", "", False, False, bSel, Nothing)
                    rtf = Nothing
                Next
            Next

            ' OK starts off when nothing is preselected, and the check handlers enable it later.
            If m_sFldIds = "" Then cmdOk.Enabled = False
        End If
ExitHandle:
        ' Cleanup runs on both the normal and the error path, with errors suppressed so it cannot
        ' raise again.
        On Error Resume Next
        rtt = Nothing
        rtts = Nothing
        Exit Sub
ErrHandle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        ' After a load error both controls are disabled, so a partly built tree cannot be
        ' confirmed.
        chkAll.Enabled = False : cmdOk.Enabled = False
        Resume ExitHandle
    End Sub

    Private Sub tv_NodeCheckChanged(ByVal node As System.Windows.Forms.TreeNode) Handles tv.NodeCheckChanged
        If node.GetNodeCount(False) > 0 Then
            ' Checking a table node cascades its state to all of its field nodes.
            tv.CheckedAllChildNodes(node, node.Checked)
        End If
        Dim nodes() As TreeNode = tv.CheckedNodes
        cmdOk.Enabled = nodes IsNot Nothing AndAlso nodes.Length > 0
    End Sub
End Class
