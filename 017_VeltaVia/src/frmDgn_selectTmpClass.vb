' Shows template classes as a checkable tree, lets the user pick one, and can optionally add a new
' class. ShowAndReturn stores the caller's values in fields before the base dialog opens; Load
' then runs Init, which uses those fields to hide classes and pre-check the match. The OK handler
' turns the checked node into an id and names, and ShowAndReturn copies them back only on an OK
' result. Option Compare Text makes the string matching in Init case-insensitive.
Option Compare Text

Imports Ocx11

Public Class frmDgn_selectTmpClass
    Inherits BaseDialogForm

    Private m_iClassId As Integer
    Private m_sFullName As String
    Private m_sSelfName As String
    Private m_bHideClassIn As Boolean
    Private m_sHideClass As String
    Private m_bNewAllowed As Boolean

    ''' <summary>
    ''' On Cancel or Abort the ByRef arguments keep the caller's original values.
    ''' </summary>
    Overloads Function ShowAndReturn(ByRef iClassId As Integer, ByRef sFullName As String, _
                                    ByRef sSelfName As String, ByVal bNewAllowed As Boolean, _
                                    ByVal bHideClassIn As Boolean, ByVal sHideClass As String) As DialogResult
        m_iClassId = iClassId
        m_sFullName = sFullName
        m_sSelfName = sSelfName
        m_bNewAllowed = bNewAllowed
        m_bHideClassIn = bHideClassIn
        m_sHideClass = sHideClass

        MyBase.ShowAndReturn()

        ShowAndReturn = DialogResult
        If DialogResult.OK.Equals(ShowAndReturn) Then
            iClassId = m_iClassId
            sFullName = m_sFullName
            sSelfName = m_sSelfName
        End If
    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim nd As TreeNode
        Try

            nd = Trv.MyTree1.CheckedNode
            ' With nothing checked the result is still OK, with id 0 and empty names.
            If nd Is Nothing Then
                m_iClassId = 0
                m_sSelfName = ""
                m_sFullName = ""
            Else
                ' Node names are "o" plus the class id, so Mid$ from position 2 gives "o42" -> 42;
                ' a non-numeric remainder throws and the dialog ends with Abort.
                m_iClassId = Mid$(nd.Name, 2)
                m_sSelfName = nd.Text
                m_sFullName = nd.Text
                ' Prepends each ancestor's text up to the root, so root "A" with child "B" gives
                ' "A->B".
                While (Not nd.Parent Is Nothing)
                    m_sFullName = nd.Parent.Text & "->" & m_sFullName
                    nd = nd.Parent
                End While
            End If
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            MsgBox(ex.Message)
            nd = Nothing
            Me.DialogResult = Windows.Forms.DialogResult.Abort
        End Try
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public Sub New()
        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
    End Sub

    Private Sub Init()
        Dim tmpClasses As New ESTmpClasss
        Dim iit As Integer
        Dim bProcess As Boolean

        Try
            tmpClasses = SimpleQry.GetTmpClasses()

            For iit = 0 To tmpClasses.Count - 1
                bProcess = True
                With tmpClasses.Item(iit)

                    If m_bHideClassIn And Len(m_sHideClass) > 0 Then
                        ' Wrapping both strings in commas matches only whole comma-delimited
                        ' items, so hiding "A" skips FullName "A" but not "AB".
                        If InStr("," & .FullName & ",", "," & m_sHideClass & ",") >= 1 Then
                            bProcess = False
                        End If
                    End If

                    If bProcess = True Then

                        If .SuperId = 0 Then
                            ' The last argument checks the node whose FullName equals the name
                            ' passed to ShowAndReturn.
                            Trv.AddNode("o" & .ClassId, .ClassName, "", "", "", False, False, .FullName = m_sFullName)
                        Else
                            Trv.AddNode("o" & .ClassId, .ClassName, "o" & .SuperId, "", "", False, False, .FullName = m_sFullName)
                        End If
                    End If
                End With
            Next
            Trv.Scrollable = False
            Trv.Scrollable = True
            Trv.MyTree1.CheckBoxes = True
            btnAdd.Visible = m_bNewAllowed
        Catch ex As Exception
            MsgBox(ex.Message)
            tmpClasses = Nothing
        End Try
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim iClassId As Integer
        Dim iSuperId As Integer
        Dim sClassName As String
        Dim sSuperId As String

        iSuperId = 0 : iClassId = 0 : sClassName = ""
        ' A new class is parented to the checked node, or created at the root when none is
        ' checked.
        If Trv.MyTree1.CheckedNode IsNot Nothing Then iSuperId = Mid$(Trv.MyTree1.CheckedNode.Name, 2)
        If CMControl.EditClass(iClassId, iSuperId, sClassName) Then
            If iSuperId = 0 Then
                sSuperId = ""
            Else
                sSuperId = "o" & iSuperId
            End If
            ' The added node is passed True in the same position Init uses to check a node.
            Trv.AddNode("o" & iClassId, sClassName, sSuperId, "", "", False, False, True)
        End If

    End Sub

    ''' <summary>
    ''' Init runs here, after ShowAndReturn has set the filter fields.
    ''' </summary>
    Private Sub frmDgn_selectTmpClass_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Init()
    End Sub
End Class
