' A modal dialog for editing the text of a workflow notice. ShowAndReturn stores the caller's
' inputs in the fields before ShowDialog, so the Load handler can build a tree of system variables
' and matrix table fields from them. Double-clicking a field leaf inserts a reference to it into
' the text box. OK saves the text, which is returned through desc.
Option Compare Text

Imports ESCore3

Public Class frmDgn_CustomNotice
    Private m_bHasNewLine As Boolean
    Private m_oWftFlds As cWftFlds
    Private m_arrSysVarNames() As String
    Private m_sDesc As String
    Private m_iNoticeType As CESEnum_wftNoticeType

    ''' <summary>
    ''' Returns True only when the dialog closed with OK; only then is desc overwritten. Cancel sets
    ''' No, so desc keeps its value.
    ''' </summary>
    Public Function ShowAndReturn(ByVal noticeType As CESEnum_wftNoticeType, ByVal hasNewLine As Boolean, ByVal descTitle As String, ByVal wftFlds As cWftFlds, ByRef sysVarNames() As String, ByRef desc As String) As Boolean
        m_bHasNewLine = hasNewLine
        m_iNoticeType = noticeType
        m_oWftFlds = wftFlds
        m_arrSysVarNames = sysVarNames
        m_sDesc = desc
        Label2.Text = descTitle
        ShowDialog()
        ShowAndReturn = DialogResult.Equals(Windows.Forms.DialogResult.OK)
        If ShowAndReturn Then
            desc = m_sDesc
        End If
    End Function

    Private Sub CmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        DialogResult = Windows.Forms.DialogResult.No
        Close()
    End Sub

    Private Sub CmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdOk.Click
        m_sDesc = txtDesc.Text
        If m_bHasNewLine = False Then
            ' Only CRLF pairs are removed; a lone CR or LF stays in the text.
            m_sDesc = Replace(m_sDesc, vbCrLf, "", , , vbTextCompare)
        End If

        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub frmDgn_CustomNotice_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The title suffix's resource id is offset by the notice type's enum value.
        Me.Text = Me.Text & "=>" & ResourceControl.LoadResString(CStr(34965 + m_iNoticeType))

        Dim i, y, M As Integer, g As CESType_wftFld, T As System.Drawing.Color
        tv.AddNode("-1", ResourceControl.LoadResString(CStr(34954)), "", "", True, False, False, False, T)
        ' Index 0 is never shown because the loop starts at 1. Unless the type is
        ' ModItem_Memo_Confirm, the last three names are dropped: UBound 10 gives nodes for names
        ' 1 to 7.
        y = UBound(m_arrSysVarNames)
        If (Not m_iNoticeType = CESEnum_wftNoticeType.EW_NT_ModItem_Memo_Confirm) Then
            y = y - 3
        End If
        For i = 1 To y
            tv.AddNode("A" & i, m_arrSysVarNames(i), "-1", "", "", False, False, False, T)
        Next i

        M = 0
        ' Only matrix-style fields are listed. A new parent table node is added whenever RttId
        ' differs from the previous matrix field's, so each table's fields must be consecutive.
        For i = 0 To m_oWftFlds.Count - 1
            g = m_oWftFlds.Item(i)
            Select Case g.Style
                Case CESEnum_TabStyle.EW_Tab_Matrix
                    If (g.RttId <> M) Then
                        tv.AddNode("A-" & g.RttId, g.DtName, "", "", True, False, False, False, T)
                        M = g.RttId
                    End If
                    tv.AddNode("B-" & g.RtfId, g.RtfName, "A-" & M, "", "", False, False, False, T)
            End Select
        Next
        txtDesc.Text = m_sDesc

    End Sub

    Private Sub Tv_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tv.DoubleClick
        Dim sAry As String
        sAry = tv.CurrentNode().Name
        ' Root and every node named with "A" (system variables and table nodes) are ignored, so
        ' only "B-" field leaves insert text.
        If sAry = "-1" Or Strings.Left(sAry, 1) = "A" Then Exit Sub

        Dim sTmp As String
        sTmp = "[" & tv.CurrentNode.Parent.Text & "].[" & tv.CurrentNode.Text & "]"

        ' With no selection, the reference is added with a CRLF. For "abc" with the caret at 1,
        ' the text becomes "a", the reference, CRLF, then "bc".
        If txtDesc.SelectionLength = 0 Then

            Dim iPos As Integer, sOut1 As String
            iPos = txtDesc.SelectionStart
            sOut1 = txtDesc.Text
            If sOut1 = "" Then
                txtDesc.Text = Trim(sTmp)
                txtDesc.SelectionStart = Len(Trim(sTmp))
            Else
                If iPos = 0 Then
                    txtDesc.Text = Trim(sTmp) & vbCrLf & sOut1
                ElseIf iPos = Len(sOut1) Then
                    txtDesc.Text = sOut1 & vbCrLf & Trim(sTmp)
                    txtDesc.SelectionStart = Len(txtDesc.Text)
                Else
                    txtDesc.Text = Mid(sOut1, 1, iPos) & Trim(sTmp) & vbCrLf & Mid(sOut1, iPos + 1)
                    txtDesc.SelectionStart = iPos + Len(Trim(sTmp))
                End If
            End If
        Else
            ' A selection is replaced by the reference with no line break.
            txtDesc.SelectedText = Trim(sTmp)
        End If
    End Sub

End Class
