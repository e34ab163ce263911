' Lets the user pick one or more departments from a checkbox tree and hands the selection back to
' the caller. ShowAndReturn records the options, which may narrow the root, and then opens the
' dialog modally. The Load handler builds the tree under that root and pre-checks the departments
' whose ids were passed in. The OK handler walks the tree and packs the checked departments into
' the result string. ShowAndReturn copies that string out only when the dialog ends with OK.
' Option Compare Text makes string comparisons here, including InList's search, case-insensitive.
Option Compare Text

Imports Ocx11
Imports ESCore

Public Class FrmPub_SelectDept
#Region " private var define "
    Private m_bMulti As Boolean             ' 是否允许多个部门
    ''' <summary>
    ''' Holds the caller's pre-selected ids until OK is pressed, then is rebuilt with the selected
    ''' ids.
    ''' </summary>
    Private m_sIds As String
    Private m_oDepts As ESDepts
    Private m_bIsOuter As Boolean
    Private m_bRelaSub As Boolean = False
    Private m_sRootId As String '根ID
#End Region

#Region " public property  define "
    ''' <summary>
    ''' Result string: ids, names, full names and numbers lists, then a path, joined by
    ''' NOD_IDENTIFIER_0; stays empty when nothing is checked.
    ''' </summary>
    Private m_sDepts As String
    Private m_bAllDepts As Boolean ' 无论是否管理员都返回全部
    Private m_sNos As String
    Private m_sNames As String
    Private m_sFullNames As String
    ''' <summary>
    ''' Path of the last checked node found in traversal order, since each checked node overwrites
    ''' it.
    ''' </summary>
    Private m_sPath As String
#End Region

#Region " public method define "

    ''' <summary>
    ''' The ids parameter is only read, never written back; depts and isOuter keep the caller's
    ''' values unless the dialog ends with OK.
    ''' </summary>
    Public Function ShowAndReturn( _
        ByRef ids As String, _
        ByRef depts As String, _
        Optional ByVal multi As Boolean = True, _
        Optional ByVal rootId As String = "", _
        Optional ByVal allDepts As Boolean = False, _
        Optional ByRef isOuter As Boolean = False, _
        Optional ByVal relaSub As Boolean = False) As System.Windows.Forms.DialogResult

        m_bMulti = multi
        m_sIds = ids
        m_sRootId = rootId
        m_bAllDepts = allDepts
        m_bRelaSub = relaSub
        ' A department admin who is not a full administrator is limited to their charge
        ' department's subtree, overriding rootId, unless allDepts is set.
        If Not (goUser Is Nothing) AndAlso goUser.IsDeptAdmin AndAlso Not goUser.IsAdministrator AndAlso Not m_bAllDepts Then
            m_sRootId = g_newConnState.loginInfo.chargeDeptId
        End If
        Me.ShowDialog()
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            depts = m_sDepts
            isOuter = Me.m_bIsOuter
        End If
        Return Me.DialogResult
    End Function

#End Region

#Region " private method define "

    Private Sub FrmPub_SelectDept_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer
        Dim foundSuperNode As Boolean

        Try

            foundSuperNode = False ' 默认父节点不在其中

            m_oDepts = SimpleQry.GetDepts(m_sRootId, -1)

            Me.tvDept.CheckBoxes = True
            Me.tvDept.MultiSelect = m_bMulti
            For i = 0 To m_oDepts.Count - 1
                With m_oDepts.Item(i)
                    ' A parent must already be in the tree to nest under it, so a department
                    ' listed before its parent is added at the top level.
                    If .SuperNo = "" Then
                        foundSuperNode = False
                    Else
                        foundSuperNode = Not (Me.tvDept.GetNode(.SuperNo) Is Nothing)
                    End If
                    If Not foundSuperNode Then
                        Me.tvDept.AddNode(.No, .Name, "", "", "", False, False, False, Nothing)
                    Else
                        Me.tvDept.AddNode(.No, .Name, .SuperNo, "", "", False, False, False, Nothing)
                    End If

                    ' Pre-selection expects m_sIds to use the Escape character as its separator.
                    If InList(CStr(.Id), m_sIds, Chr(Keys.Escape)) Then
                        Me.tvDept.GetNode(.No).Checked = True
                    End If
                End With
            Next
            If Me.tvDept.Nodes.Count > 0 Then Me.tvDept.Nodes(0).Expand()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try


    End Sub

    ''' <summary>
    ''' Wraps both strings in the separator so only whole items match, e.g. ",12," is found in
    ''' ",3,12,45," but ",1," is not.
    ''' </summary>
    Private Function InList(ByVal itm As String, ByVal lst As String, Optional ByVal spliter As String = ",") As Boolean

        If InStr(1, (spliter & lst & spliter), (spliter & itm & spliter), CompareMethod.Text) > 0 Then
            InList = True
        Else
            InList = False
        End If

    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim vco As TreeNode
        Dim selectCount As Integer

        Try

            ' Cleared first so that a click rejected below in single-select mode does not leave
            ' values that a later click would add to.
            m_sDepts = ""
            m_sNames = ""
            m_sIds = ""
            m_sFullNames = ""
            m_sNos = ""

            selectCount = 0
            For Each vco In tvDept.Nodes
                TravelTree(vco, selectCount)
            Next

            If selectCount > 0 Then
                ' Each append puts a separator before the item, so Mid(s, 2) removes the leading
                ' one.
                m_sNames = Mid(m_sNames, 2)
                m_sIds = Mid(m_sIds, 2)
                m_sFullNames = Mid(m_sFullNames, 2)
                m_sNos = Mid(m_sNos, 2)
            End If

            If selectCount <> 0 Then
                ' In single-select mode, more than one checked node shows a message and keeps the
                ' dialog open with no result.
                If selectCount > 1 And Not m_bMulti Then
                    EchoMsg(LoadResString("2687", ResDefault.Message687))
                    Exit Sub
                End If
            End If
            ' With nothing checked, m_sDepts stays empty yet the dialog still returns OK.
            If selectCount > 0 Then m_sDepts = m_sIds & NOD_IDENTIFIER_0 _
                & m_sNames & NOD_IDENTIFIER_0 _
                & m_sFullNames & NOD_IDENTIFIER_0 _
                & m_sNos & NOD_IDENTIFIER_0 _
                & m_sPath
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first and parent-before-child, so every list follows tree order; node.Name is used as
    ''' the key into m_oDepts.
    ''' </summary>
    Private Sub TravelTree(ByRef node As TreeNode, _
            ByRef selectCount As Integer)
        Dim child As TreeNode

        If node.Checked Then
            m_sIds = m_sIds & SELECT_LIST_SPLIT_CHAR & m_oDepts.Item(node.Name).Id
            m_sNos = m_sNos & SELECT_LIST_SPLIT_CHAR & m_oDepts.Item(node.Name).No
            m_sNames = m_sNames & SELECT_LIST_SPLIT_CHAR & node.Text
            m_sFullNames = m_sFullNames & SELECT_LIST_SPLIT_CHAR & m_oDepts.Item(node.Name).FullName
            m_sPath = m_oDepts.Item(node.Name).Path
            ' IsOuter, like the path, comes from the last checked node visited.
            m_bIsOuter = m_oDepts.Item(m_oDepts.Item(node.Name).No).IsOuter
            selectCount = selectCount + 1
        End If
        For Each child In node.Nodes
            TravelTree(child, selectCount)
        Next child
    End Sub
    ''' <summary>
    ''' Copies a node's checked state to all of its descendants.
    ''' </summary>
    Private Sub TravelTreeForCheck(ByRef node As TreeNode)
        Dim child As TreeNode

        For Each child In node.Nodes
            child.Checked = node.Checked
            TravelTreeForCheck(child)
        Next child
    End Sub

    ''' <summary>
    ''' Marks a parent checked only when all its children are checked, then repeats the test for
    ''' each ancestor up to the root.
    ''' </summary>
    Private Sub TravelUpForCheck(ByRef node As TreeNode)
        Dim child As TreeNode
        Dim nodeChecked As Boolean

        If node.Parent Is Nothing Then Return
        nodeChecked = True
        For Each child In node.Parent.Nodes
            nodeChecked = nodeChecked And child.Checked
        Next child
        node.Parent.Checked = nodeChecked
        TravelUpForCheck(node.Parent)

    End Sub

    Private Sub tvDept_NodeCheckChanged(ByVal node As System.Windows.Forms.TreeNode) Handles tvDept.NodeCheckChanged

        ' OK is disabled while the tree reports no checked nodes.
        If tvDept.CheckedNodes Is Nothing Then
            btnOk.Enabled = False
        Else
            btnOk.Enabled = True
        End If


        ' When relaSub is set, checking or unchecking a node applies the same state to its whole
        ' subtree.
        If m_bRelaSub Then
            TravelTreeForCheck(node)
        End If

    End Sub

#End Region


End Class
