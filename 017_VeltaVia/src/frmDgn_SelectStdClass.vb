' Presents a modal tree of standard classes of one type, so the user can check one, optionally add
' a new class, and get back its id and slash-joined path name. ShowAndReturn stores its arguments
' in fields before the base dialog shows. The Load handler then fills the tree through Init, and
' the OK handler writes the chosen id and name into those fields. ShowAndReturn copies them to its
' ByRef arguments only on OK. Text comparison is case-insensitive here, which affects the
' hide-class match in Init.
Option Compare Text
Imports ESBase.Const.ConstValue_File
Imports ESBase.Const.ConstValue
Imports DrawingObject
Imports DBOperate
Imports ESSel.CESInterface_Sel
Public Class frmDgn_SelectStdClass
    Inherits BaseDialogForm

    Private m_iStdType As CESEnum_StdType
    Private m_sHideClass As String '本窗体中应该隐藏的分类。
    ''' <summary>
    ''' Holds the incoming class to pre-check and, after OK, the chosen class id; 0 means none.
    ''' </summary>
    Private m_iClassId As Integer
    Private m_sClassName As String
    Private m_bAdd As Boolean

    ''' <summary>
    ''' superId is read to pre-check a node and is overwritten, along with superName, only on OK.
    ''' addNew is written back on every return, so a class added before cancelling is still
    ''' reported.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByVal stdType As CESEnum_StdType, ByRef superId As Integer, ByRef superName As String, Optional ByVal hideClass As String = "", Optional ByVal newAllowed As Boolean = False, Optional ByRef addNew As Boolean = False) As DialogResult
        m_iStdType = stdType
        m_iClassId = superId
        m_sHideClass = hideClass
        btnAdd.Visible = newAllowed
        m_bAdd = addNew
        MyBase.ShowAndReturn()

        ShowAndReturn = MyBase.DialogResult
        If ShowAndReturn.Equals(DialogResult.OK) Then
            superName = m_sClassName
            superId = m_iClassId
        End If
        addNew = m_bAdd
    End Function

    Private Sub frmDgn_SelectStdClass_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Init()
    End Sub

    Private Sub Init()
        Dim bNoHide As Boolean
        Dim i As Integer
        Dim stdClass As New ESStdClass
        stdClass = SimpleQry.GetAllStdClass(m_iStdType)

        Dim oNodeColor As System.Drawing.Color
        For i = 0 To stdClass.Count - 1
            bNoHide = True
            With stdClass(i)
                If Len(m_sHideClass) > 0 Then
                    ' Matches when the full name starts with the hide text or holds it right after
                    ' a comma. For example, hide "Pipe" hides "Pipe/Steel" and also "Pipes".
                    If InStr("," & .FullName & "", "," & m_sHideClass & "") >= 1 Then
                        '本结点应该隐藏：
                        bNoHide = False
                    End If
                End If
                If bNoHide Then
                    If .SuperId = 0 Then
                        ' Node keys are "C" plus the id; root classes (SuperId 0) are added with
                        ' no parent key.
                        trv.AddNode("C" & CStr(.Id), .Name, "", "", "", False, True, False, oNodeColor)
                    Else
                        trv.AddNode("C" & CStr(.Id), .Name, "S" & CStr(.SuperId), "", "", False, True, False, oNodeColor)
                    End If
                End If
            End With
        Next
        '要显示的:
        If m_iClassId <> 0 Then
            trv.GetNode("C" & CStr(m_iClassId)).Checked = True
        End If

    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            Dim selectNode As TreeNode
            selectNode = trv.CheckedNode
            If selectNode Is Nothing Then
                m_iClassId = 0
                m_sClassName = ""
            Else
                ' Drops the one-letter key prefix, so "C12" gives 12.
                m_iClassId = CInt(Mid(selectNode.Name, 2))
                m_sClassName = selectNode.Text
                ' Prefixes each ancestor's text in turn, so a leaf under Root and then Sub yields
                ' "Root/Sub/Leaf".
                While Not (selectNode.Parent Is Nothing)
                    '这种方式考虑到结点本身即是分类目录结点和标准结点两种
                    m_sClassName = selectNode.Parent.Text & "/" & m_sClassName
                    selectNode = selectNode.Parent
                End While
            End If
            MyBase.DialogResult = DialogResult.OK
        Catch ex As Exception
            ErrorControl.EchoMsg(ex.Message)
            ' Abort makes ShowAndReturn skip copying the fields back to the caller.
            MyBase.DialogResult = DialogResult.Abort
        End Try
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Try
            Dim newClassId As Integer
            Dim superId As Integer
            Dim newClassName As String
            newClassName = ""

            Dim selectNode As TreeNode
            selectNode = trv.CheckedNode
            ' The checked node becomes the new class's parent; with none checked, the class goes
            ' at root level.
            If selectNode Is Nothing Then
                superId = 0
            Else
                superId = CInt(Mid(trv.CheckedNode.Name, 2))
            End If

            If CMControl.EditStdClass(newClassId, superId, m_iStdType, newClassName) Then
                Dim oNodeColor As System.Drawing.Color
                If superId = 0 Then
                    trv.AddNode("C" & newClassId, newClassName, "", "", "", False, True, False, oNodeColor)
                Else
                    trv.AddNode("C" & newClassId, newClassName, "S" & superId, "", "", False, True, False, oNodeColor)
                End If
                ' Reported to the caller through addNew, whether or not OK is pressed later.
                m_bAdd = True
            End If
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Closing without OK leaves the caller's superId and superName unchanged.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
