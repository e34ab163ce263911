' A modal picker that moves roles between an available grid on the left and a chosen grid on the
' right, keeping the comma lists of chosen ids and names in step with every move. ShowAndReturn
' stores the caller's initial id list and exclusion list in fields before the base dialog shows.
' The Load handler then splits the roles fetched from SimpleQry between the two grids. A
' role-class tree, when any classes exist, filters which unchosen roles the left grid shows. Each
' move reads a row's name, id and path from grid columns 1, 2 and 3.
Option Compare Text
Public Class frmPub_SelectRole
    Inherits BaseDialogForm

#Region "变量定义"
    ''' <summary>
    ''' Separated by "&amp;", unlike the comma lists below; roles listed here never appear in either
    ''' grid.
    ''' </summary>
    Private m_sRolesCantSel As String   '不能选择的角色列表

    ''' <summary>
    ''' Edited in place by every add and remove, so it already holds the selection when the dialog
    ''' closes.
    ''' </summary>
    Private m_sIds As String      '生成的角色列表
    Private m_sNames As String    '生成的顺序名列表

    ''' <summary>
    ''' Filled once on Load and reused by RefreshGrid each time the tree selection changes.
    ''' </summary>
    Private m_oRoles As New ESRoles
#End Region

#Region "对外接口"
    ''' <summary>
    ''' 显示，并生成角色ids列表，name列表
    ''' </summary>
    ''' <param name="ids">初始的id列表，如："1,2,5"</param>
    ''' <param name="names">出口的名称列表</param>
    ''' <param name="cantSelIds">不能选择的角色列表</param>
    Public Function ShowAndReturn(Optional ByRef ids As String = "", Optional ByRef names As String = "", Optional ByVal cantSelIds As String = "") As System.Windows.Forms.DialogResult
        ' The ByRef lists are written back whatever the dialog result, so the caller tells OK from
        ' Cancel only by the returned DialogResult.
        On Error Resume Next
        Me.m_sIds = ids
        Me.m_sNames = names
        Me.m_sRolesCantSel = cantSelIds
        ' Blocks until btnOk or btnCancel closes the form; Load reads the fields set just above.
        MyBase.ShowAndReturn()

        names = Me.m_sNames
        ids = Me.m_sIds

        Return Me.DialogResult
    End Function
#End Region

#Region "事件处理"

#Region "控件事件"

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            ' No list work is needed here, because the add and remove methods have already updated
            ' m_sIds and m_sNames.
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    Private Sub btnAddAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddAll.Click
        Me.AddAll()
    End Sub

    Private Sub btnAddOne_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddOne.Click
        Me.AddOne()
    End Sub

    Private Sub btnRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveAll.Click
        Me.RemoveAll()
    End Sub

    Private Sub btnRemoveOne_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveOne.Click
        Me.RemoveOne()
    End Sub

    Private Sub AddOne()
        Try
            ' An empty grid has no current row, so nothing is added.
            If Me.grdLeft.CurrentRow Is Nothing Then
                Exit Sub
            End If
            ' Ids and names are appended before TransRow moves the rows, while the row indexes
            ' still point into grdLeft.
            For Each dr As DataGridViewRow In Me.grdLeft.SelectedRows
                PubFunc.AppItemToList(Me.grdLeft.Text(dr.Index, 2), Me.m_sIds)
                PubFunc.AppItemToList(Me.grdLeft.Text(dr.Index, 1), Me.m_sNames)
            Next
            Me.TransRow(Me.grdLeft, Me.grdRight)
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub RemoveOne()
        Try
            If Me.grdRight.RowCount = 0 Then
                Exit Sub
            End If
            ' The texts are read before the selected rows move.
            For Each dr As DataGridViewRow In Me.grdRight.SelectedRows
                PubFunc.RemoveItemFromList(Me.grdRight.Text(dr.Index, 2), Me.m_sIds)
                PubFunc.RemoveItemFromList(Me.grdRight.Text(dr.Index, 1), Me.m_sNames)
            Next
            ' The selected rows go back to grdLeft only if they would pass its current filter: the
            ' tree is hidden, the node name is empty, or the node is in the path of the current
            ' row. That one row's path decides for all selected rows. Otherwise the rows are
            ' dropped. RefreshGrid brings them back when a matching node is chosen, since they are
            ' no longer in m_sIds.
            If Not Me.tv.Visible OrElse Me.InList(Me.tv.CurrentNode.Name, Me.grdRight.Text(Me.grdRight.CurrentRowIndex, 3)) OrElse Me.tv.CurrentNode.Name = "" Then
                Me.TransRow(Me.grdRight, Me.grdLeft)
                Exit Sub
            End If
            For Each dr As DataGridViewRow In Me.grdRight.SelectedRows
                Me.grdRight.Rows.Remove(dr)
            Next
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub AddAll()
        Try
            For i As Integer = 0 To Me.grdLeft.RowCount - 1
                PubFunc.AppItemToList(Me.grdLeft.Text(i, 2), Me.m_sIds)
                PubFunc.AppItemToList(Me.grdLeft.Text(i, 1), Me.m_sNames)
            Next
            Me.TransRowAll(Me.grdLeft, Me.grdRight)
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub RemoveAll()
        Try
            ' Unlike RemoveOne, each row gets its own filter test on its own path, so one pass can
            ' return some rows to grdLeft and drop others.
            Dim b As Boolean = False
            While Me.grdRight.RowCount > 0
                PubFunc.RemoveItemFromList(Me.grdRight.Text(0, 2), Me.m_sIds)
                PubFunc.RemoveItemFromList(Me.grdRight.Text(0, 1), Me.m_sNames)
                b = (Not Me.tv.Visible OrElse Me.InList(Me.tv.CurrentNode.Name, Me.grdRight.Text(0, 3)) OrElse Me.tv.CurrentNode.Name = "")
                Dim dr As DataGridViewRow = Nothing
                ' Always row 0: removing it shifts the next row up, and the loop ends when
                ' grdRight is empty.
                dr = Me.grdRight.Rows(0)
                Me.grdRight.Rows.Remove(dr)
                If b Then
                    Me.grdLeft.Rows.Add(dr)
                End If
            End While
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
#End Region

#Region "窗体事件"

    Private Sub FrmPub_SelectRole_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' InitTree selects the root node, which raises AfterSelect, so RefreshGrid runs here
            ' before m_oRoles is loaded; the loop below fills the grids itself.
            Me.InitTree()

            With Me.grdLeft
                ' Columns are added in the order name, id, path, the same order SetRow fills them
                ' in AddRoleToGrd.
                .AddCol(ResourceControl.LoadResString(26901), 150)
                .AddCol("id", 0)
                .AddCol("path", 0)
            End With
            With Me.grdRight
                .AddCol(ResourceControl.LoadResString(26902), 150)
                .AddCol("id", 0)
                .AddCol("path", 0)
            End With
            Me.m_oRoles = SimpleQry.GetRoles(False, "", False)
            Dim count As Integer = Me.m_oRoles.Count
            Dim oRole As ESRole
            For i As Integer = 0 To count - 1
                oRole = Me.m_oRoles.Item(i)
                ' Exclusions use "&" as separator, e.g. id "4" is found in "2&4" because "&4&"
                ' occurs in "&2&4&".
                If Me.InList(oRole.Id, Me.m_sRolesCantSel, "&") = True Then
                    Continue For
                End If
                '不能选择的角色跳过
                If Me.InList(oRole.Id, Me.m_sIds) Then
                    ' Roles already in the caller's id list start in grdRight. Every other role
                    ' starts in grdLeft unfiltered, which matches the root node InitTree selects.
                    Me.AddRoleToGrd(oRole, Me.grdRight)
                    Continue For
                End If
                Me.AddRoleToGrd(oRole, Me.grdLeft)
            Next

            ' The search box is bound to grdLeft only, so it searches just the roles still
            ' available.
            Me.uo_SearchBox.HideResult()
            Me.uo_SearchBox.Grid = Me.grdLeft
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

#End Region

#End Region

#Region "私有函数"

#Region "控件事件"

    Private Sub grdLeft_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdLeft.DoubleClick
        Me.AddOne()
    End Sub

    Private Sub grdRight_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdRight.DoubleClick
        Me.RemoveOne()
    End Sub

#End Region

#Region "Tree操作"

    Private Sub InitTree()
        Try
            ' The root node has id 0 and no parent; RefreshGrid treats node name 0 as showing
            ' every role.
            Me.tv.AddNode(0, ResourceControl.LoadResString(50003), "", "dtSpace_15367.gif")

            '添加角色类别
            Dim oRoleClasses As New ESRoleClasses
            oRoleClasses = SimpleQry.GetRoleClasses()
            ' With no role classes there is nothing to filter by, so the tree is hidden and
            ' RemoveOne and RemoveAll always send rows back to grdLeft.
            If oRoleClasses.Count = 0 Then
                Me.HideTree()
                Exit Sub
            End If

            For i As Integer = 0 To oRoleClasses.Count - 1
                With oRoleClasses.Item(i)
                    Me.tv.AddNode(.Id, .Name, .SuperId, "dtSpace_15367.gif")
                End With
            Next
            Dim oNode As System.Windows.Forms.TreeNode = Me.tv.GetNode(0)
            Me.tv.SelectedNode = oNode
        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, "", 0)
        End Try
    End Sub

    Private Sub HideTree()
        Me.tv.Visible = False

        ' Shrinks the form by the tree's width plus its left offset and locks the splitter.
        Me.Width = Me.Width - Me.tv.Width - Me.tv.Left
        Me.spt.IsSplitterFixed = True
    End Sub

    Private Sub tv_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
        Me.RefreshGrid()
    End Sub

    ''' <summary>
    ''' Rebuilds grdLeft only; grdRight and the id and name lists are left alone.
    ''' </summary>
    Private Sub RefreshGrid()
        Try
            Me.grdLeft.Rows.Clear()
            Dim oNode As System.Windows.Forms.TreeNode
            oNode = Me.tv.SelectedNode
            Dim oRole As ESRole
            For i As Integer = 0 To Me.m_oRoles.Count - 1
                oRole = Me.m_oRoles.Item(i)
                With oRole
                    '不能选择的角色跳过
                    If Not Me.InList(.Id, Me.m_sRolesCantSel, "&") And (Me.InList(oNode.Name, .Path) Or oNode.Name = 0) And Not Me.InList(.Id, Me.m_sIds) Then
                        Me.AddRoleToGrd(oRole, Me.grdLeft)
                    End If
                End With
            Next
        Catch ex As Exception
            ErrorControl.EchoError(ex, -1, "", 0)
        End Try
    End Sub

#End Region

#Region "其他"

    ''' <summary>
    ''' Moves the selected rows as row objects, so their id and path cells travel with them. Nothing
    ''' happens when g1 is empty or has no current or selected row.
    ''' </summary>
    Private Sub TransRow(ByVal g1 As Ocx11.MyGrid, ByVal g2 As Ocx11.MyGrid)
        If g1.RowCount = 0 Then
            Exit Sub
        End If
        If g1.CurrentRow Is Nothing Then
            Exit Sub
        End If
        Dim iCount As Integer = g1.Rows.GetRowCount(DataGridViewElementStates.Selected)
        If iCount = 0 Then
            Exit Sub
        End If
        Dim dr As DataGridViewRow = Nothing
        Dim drs As DataGridViewSelectedRowCollection = g1.SelectedRows
        ' Walks the collection captured before any removal, from its last entry down to the first.
        For j As Integer = iCount - 1 To 0 Step -1
            dr = drs(j)
            g1.Rows.Remove(dr)
            g2.Rows.Add(dr)
        Next
    End Sub

    Private Sub TransRowAll(ByVal g1 As Ocx11.MyGrid, ByVal g2 As Ocx11.MyGrid)
        If g1.RowCount = 0 Then
            Exit Sub
        End If
        Dim dr As DataGridViewRow = Nothing
        While g1.RowCount > 0
            dr = g1.Rows(0)
            g1.Rows.Remove(dr)
            g2.Rows.Add(dr)
        End While
    End Sub

    ''' <summary>
    ''' 向grd增加Role
    ''' </summary>
    Private Sub AddRoleToGrd(ByVal role As ESRole, ByVal g As Ocx11.MyGrid)
        ' Grows the grid by one row and fills the new last index: with 3 rows, index 3 receives
        ' name, id and path, and the count becomes 4.
        Dim count As Integer = g.RowCount
        g.RowCount = g.RowCount + 1
        g.SetRow(count, role.Name, role.Id, role.Path)
    End Sub

    Private Function InList(ByVal itm As String, ByVal lst As String, Optional ByVal spliter As String = ",") As Boolean
        ' Wrapping both list and item in the separator lets only whole entries match: "5" is found
        ' in "1,2,5" as ",5," inside ",1,2,5,", but not in "15,25". CompareMethod.Text makes the
        ' match case-insensitive.
        If InStr(1, spliter & lst & spliter, spliter & itm & spliter, CompareMethod.Text) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#End Region

End Class
