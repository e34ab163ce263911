' Lets the user pick fields from a cWftFlds collection in a checkbox tree and returns the picks as
' a string joined by "、". ShowAndReturn stores the collection and the incoming string, then opens
' the dialog modally. The Load handler builds the tree and checks each node named in that string.
' OK rebuilds the string from the checked nodes.
Option Compare Text

Public Class frmDgn_SelectFields

#Region "声明"
    Private m_oFlds As cWftFlds
    ''' <summary>
    ''' Holds the incoming selection when the dialog opens, and becomes the result only if the
    ''' dialog closes with OK.
    ''' </summary>
    Private m_sSelectedFlds As String
#End Region

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub


    Private Sub frmDgn_SelectFields_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call InitTree()
        If m_sSelectedFlds <> "" Then
            Call SelectTree()
        End If
    End Sub


    Public Function ShowAndReturn(ByVal wftFlds As cWftFlds, ByRef selectedFlds As String) As System.Windows.Forms.DialogResult
        m_oFlds = wftFlds
        m_sSelectedFlds = selectedFlds
        Dim dr As DialogResult
        dr = MyBase.ShowDialog()
        If dr = DialogResult.OK Then
            ' On Cancel, the caller's ByRef string stays unchanged.
            selectedFlds = m_sSelectedFlds
        End If
        Return dr
    End Function

    Private Sub InitTree()
        If m_oFlds Is Nothing Then
            Exit Sub
        End If

        tv.MyTree1.CheckBoxes = True
        tv.MyTree1.MultiSelect = True

        Dim i As Integer
        For i = 0 To m_oFlds.Count - 1
            With m_oFlds.Item(i)
                ' Virtual fields get no node, so they can never be picked.
                If .IsVirtual Then Continue For
                tv.AddNode(CStr(.RtfId), .DtName & "_" & .RtfName, "", "", "", False, False, False)
            End With
        Next i
        tv.Scrollable = False
        tv.Scrollable = True
    End Sub

    Private Sub SelectTree()
        Dim aryIDs() As String
        aryIDs = Split(m_sSelectedFlds, "、")
        Dim i As Integer
        For i = 0 To UBound(aryIDs)
            tv.Nodes(aryIDs(i)).Checked = True
        Next i
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' Cleared first so the result reflects only the nodes checked now.
        m_sSelectedFlds = ""

        Dim i As Integer
        For i = 0 To tv.Nodes.Count - 1
            If tv.Nodes(i).Checked Then
                Call AppItemToList(tv.Nodes(i).Name, m_sSelectedFlds, "、", False)
            End If
        Next i
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
