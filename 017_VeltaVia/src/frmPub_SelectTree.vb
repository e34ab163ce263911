' A modal dialog for picking one tree from the current user's standard trees, and then one field
' of that tree. ShowAndReturn stores the caller's ids before showing the form, so that Load can
' preselect them. Choosing a tree rebuilds the field list and the field-type list according to the
' tree's style. The field-type choice then picks the field. OK validates the choice and copies it
' into the form fields, and ShowAndReturn writes those back only when the result is OK.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESCore.FileVersionControl

Partial Public Class frmPub_SelectTree

    Inherits BaseDialogForm
    '-- 树的基本信息
    Private m_iTreeId As Integer
    ''' <summary>
    ''' Zero on entry means no field is preselected. On OK it is set to 0 when the field-type text
    ''' matches the ConstTreeId resource.
    ''' </summary>
    Private m_iTreeFldId As Integer
    Private m_sTreeName As String
    Private m_sTreeFldName As String
    '-- 当前选中树
    Private m_oTrees As New ESStdTrees
    ''' <summary>
    ''' Stays Nothing until a tree is chosen in cboTree. The field handlers read it.
    ''' </summary>
    Private m_oTree As ESStdTree
    '-- 转换数据标志, 主要用于序时账操作
    Private m_bOK As Boolean

    ''' <summary>
    ''' Field type 1 picks the code field for code-name trees and the key field for plain trees.
    ''' Grade trees leave iFldId at 0. Any other type picks the display field, or keeps the current
    ''' field selection when the text matches ConstTreeDisp.
    ''' </summary>
    Private Sub cboFldType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboFldType.SelectedIndexChanged
        Dim iFldId As Integer
        ' Load selects a field type before any tree exists, so this guard stops that early event.
        If m_oTree Is Nothing Then Exit Sub
        If cboFldType.ItemData = 1 Then
            If m_oTree.Style = CESEnum_TreeStyle.Enum_CodeName Then
                iFldId = m_oTree.CodeFldId
            ElseIf m_oTree.Style = CESEnum_TreeStyle.Enum_Grade Then
            Else
                iFldId = m_oTree.KeyFldId
            End If
        Else
            iFldId = m_oTree.DispFldId
            If cboFldType.Text = ResourceControl.LoadResString(ConstTreeDisp) Then
                iFldId = CInt(cboTreeFld.ItemData)
            End If
        End If
        cboTreeFld.ItemData = iFldId
    End Sub

    Private Sub cboTree_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTree.SelectedIndexChanged
        Dim lId As Integer
        Dim sName As String = ""
        Dim iOrdType As Integer
        If cboTree.Text <> "" Then
            ' Trees are keyed by "Cls" plus the id, so id 7 is looked up as "Cls7".
            m_oTree = m_oTrees.Item("Cls" & cboTree.ItemData)
            With cboTreeFld
                .Clear()
                cboFldType.Clear()
                If m_oTree.Style = CESEnum_TreeStyle.Enum_CodeName Then
                    .AddItem(m_oTree.CodeFldId, m_oTree.CodeFldName, True)
                    ' Skips the second entry when the code field is also the display field, which
                    ' avoids a duplicate.
                    If m_oTree.CodeFldId <> m_oTree.DispFldId Then
                        .AddItem(m_oTree.DispFldId, m_oTree.DispFldName, True)
                    End If
                    cboFldType.AddItem(0, ResourceControl.LoadResString(CStr(36144)), True)
                    cboFldType.AddItem(1, ResourceControl.LoadResString(CStr(36152)), True)
                    ' The list was just cleared, so selecting index 0 raises
                    ' cboFldType_SelectedIndexChanged, which picks the matching field.
                    cboFldType.SelectedIndex = 0
                ElseIf m_oTree.Style = CESEnum_TreeStyle.Enum_Grade Then
                    ' Grade trees offer one field only: the one at index GradeFldsCount, returned
                    ' through the ByRef arguments.
                    m_oTree.GradeFld(m_oTree.GradeFldsCount, lId, sName, iOrdType)
                    .AddItem(lId, sName, True)
                    .ItemData = lId
                    cboFldType.AddItem(0, ResourceControl.LoadResString(CStr(36153)), True)
                    cboFldType.SelectedIndex = 0
                Else
                    .AddItem(m_oTree.KeyFldId, m_oTree.KeyFldName, True)
                    If m_oTree.KeyFldId <> m_oTree.DispFldId Then
                        .AddItem(m_oTree.DispFldId, m_oTree.DispFldName, True)
                    End If
                    cboFldType.AddItem(0, ResourceControl.LoadResString(CStr(36144)), True)
                    cboFldType.AddItem(1, ResourceControl.LoadResString(CStr(36145)), True)
                    cboFldType.SelectedIndex = 0
                End If
            End With
        End If
    End Sub
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        ' Checks the tree before the field and puts focus on the first empty combo.
        If cboTree.Text = "" Then
            ErrorControl.EchoMsg((ResourceControl.LoadResString(CStr(36142))))
            cboTree.Focus()
            Exit Sub
        End If
        If cboTreeFld.Text = "" Then
            ErrorControl.EchoMsg((ResourceControl.LoadResString(CStr(36143))))
            cboTreeFld.Focus()
            Exit Sub
        End If

        m_iTreeId = cboTree.ItemData
        m_sTreeName = cboTree.Text
        If cboFldType.Text <> ResourceControl.LoadResString(ConstTreeId) Then
            m_iTreeFldId = cboTreeFld.ItemData
        Else
            m_iTreeFldId = 0
        End If
        m_sTreeFldName = cboTreeFld.Text
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub
    Private Sub frmPub_SelectTree_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler
        Dim i As Integer
        With cboFldType
            ' Default field types shown before any tree is chosen. Selecting a tree replaces them.
            .AddItem(0, ResourceControl.LoadResString(CStr(36144)), True)
            .AddItem(1, ResourceControl.LoadResString(CStr(36145)), True)
            .SelectedIndex = 0
        End With

        m_oTrees = SimpleQry.GetStdTrees(0, gModule.goUser.Id, False, True)
        ' With no trees, both combos stay empty, so OK will refuse to close.
        If m_oTrees.Count = 0 Then
            Exit Sub
        End If

        With cboTree
            For i = 0 To m_oTrees.Count - 1
                .AddItem(m_oTrees.Item(i).Id, m_oTrees.Item(i).Name, True)
            Next
            ' Selects the tree first, because selecting it rebuilds cboTreeFld. Only after that
            ' can the saved field id be selected.
            If m_iTreeId <> 0 Then
                .ItemData = m_iTreeId
                If m_iTreeFldId <> 0 Then
                    cboTreeFld.ItemData = m_iTreeFldId
                End If
            End If
        End With
        Exit Sub
ErrorHandler:
        ' The error is shown under the form caption, and the dialog stays open with whatever was
        ' loaded.
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    ''' <summary>
    ''' For example, treeId 5 with treeFldId 0 preselects tree 5 without choosing a field. On
    ''' Cancel, all four ByRef arguments keep the caller's values.
    ''' </summary>
    Public Function ShowAndReturn(ByRef treeId As Integer, ByRef treeFldId As Integer, ByRef treeName As String, ByRef treeFldName As String) As DialogResult

        m_iTreeId = treeId
        m_iTreeFldId = treeFldId

        Me.ShowDialog()

        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            treeId = m_iTreeId
            treeFldId = m_iTreeFldId
            treeName = m_sTreeName
            treeFldName = m_sTreeFldName
        End If

        Return Me.DialogResult
    End Function
End Class
