' Shows a modal tree of all view classes so the user can check one, optionally hiding classes
' whose full name contains a given name and optionally allowing a new class to be created.
' ShowAndReturn seeds the preselected id and the hide filter, shows the dialog, then copies back
' the chosen id, its full path name, whether OK was pressed and whether a class was added. Load
' fills the tree. OK builds the result from the checked node. Add creates a class through a second
' dialog.
Option Compare Text
Option Strict Off
Option Explicit On
Public Class frmDgn_SelectViewClass
    Inherits BaseDialogForm

    Private m_iClassId As Integer
    Private m_sClassName As String
    Private m_sHidClass As String
    Private m_bAddNew As Boolean

    ''' <summary>
    ''' The results are read only after ShowDialog returns. On Cancel, classId comes back unchanged
    ''' and className gets whatever m_sClassName holds.
    ''' </summary>
    Public Function ShowAndReturn(ByRef classId As Integer, ByRef className As String, Optional ByVal hidClass As String = "", Optional ByVal newAllowed As Boolean = False, Optional ByRef addNew As Boolean = False) As Boolean
        m_iClassId = classId
        m_sHidClass = hidClass
        btnAdd.Visible = newAllowed
        Me.ShowDialog()
        classId = m_iClassId
        className = m_sClassName
        ShowAndReturn = (Me.DialogResult = Windows.Forms.DialogResult.OK)
        addNew = m_bAddNew
    End Function

    Private Sub frmDgn_SelectViewClass_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Init()
    End Sub

    Private Sub Init()
        Try
            Dim ci As ESViewClass
            ci = New ESViewClass
            ci = SimpleQry.GetAllViewClass
            Dim i As Integer
            Dim bAdd As Boolean
            Dim cii As ESViewClassItem
            Dim clrNone As Color
            For i = 0 To ci.Count - 1
                bAdd = True
                cii = ci.Item(i)
                ' Wrapping both names in SPLIT_CHAR1 makes this a whole-segment, case-insensitive
                ' match. With separator s, hidden "B" excludes "AsBsC" but not "AsBB".
                If Len(m_sHidClass) > 0 AndAlso InStr(ESConst.SPLIT_CHAR1 & cii.FullName & ESConst.SPLIT_CHAR1, ESConst.SPLIT_CHAR1 & m_sHidClass & ESConst.SPLIT_CHAR1, CompareMethod.Text) >= 1 Then
                    bAdd = False
                End If
                If bAdd Then
                    ' Classes with SuperId 0 get an empty parent key, so they become top-level
                    ' nodes.
                    Me.tv.AddNode(cii.Id, cii.Name, IIf(cii.SuperId = 0, "", cii.SuperId), , , True, , , clrNone)
                End If
                cii = Nothing
            Next i
            ' An Integer compared with Nothing is compared with 0, so a node is preselected only
            ' when the id is nonzero.
            If m_iClassId <> Nothing Then
                tv.GetNode(m_iClassId).Checked = True
            End If
        Catch ex As Exception
            EchoError(ex)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            Dim node As TreeNode
            node = tv.CheckedNode()
            If node Is Nothing Then
                m_iClassId = 0
                m_sClassName = ""
            Else
                m_iClassId = node.Name
                m_sClassName = node.Text
                ' Prefixes each ancestor up to the root. For example, C under B under A gives
                ' "A?B?C".
                Do While Not (node.Parent Is Nothing)
                    m_sClassName = node.Parent.Text & "?" & m_sClassName
                    node = node.Parent
                Loop
            End If
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            EchoMsg(ex.Message)
            ' Abort makes ShowAndReturn return False.
            Me.DialogResult = Windows.Forms.DialogResult.Abort
        End Try

    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Try
            Dim iClassId As Integer
            Dim iNewClassId As Integer
            Dim sClassName As String
            sClassName = ""
            ' The new class goes under the checked class, or at the top level when nothing is
            ' checked.
            If tv.CheckedNode Is Nothing Then
                iClassId = 0
            Else
                iClassId = tv.CheckedNode.Name
            End If
            Dim f2 = New frmDgn_ViewClass
            If f2.ShowAndReturn(iClassId, iNewClassId, sClassName) Then
                Dim clr As Color
                If iClassId = 0 Then
                    Me.tv.AddNode(iNewClassId, sClassName, , , , False, True, , clr)
                Else
                    Me.tv.AddNode(iNewClassId, sClassName, iClassId, , , False, True, , clr)
                End If
                ' Reported through addNew even if the dialog is later cancelled.
                m_bAddNew = True
            End If

        Catch ex As Exception
            EchoError(-1, ex.Message, Me.Text)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
