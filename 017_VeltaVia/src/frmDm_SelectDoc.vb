' A modal document picker that a caller opens through ShowAndReturn and that returns the chosen
' document IDs once the user confirms. ShowAndReturn stores whether the relation-type combo is
' wanted and then calls ShowDialog, and the Load handler uses that stored flag to fill or hide the
' combo. OK builds m_sDocIds from the DocID column of the grid in UoData, and only closes with OK
' when at least one ID was gathered. Search opens a find dialog and then selects a FindDocs node
' under the tree root, adding it first if needed.
Option Compare Text
#Region "Import Namespace"
Imports ESCore
Imports System.Windows.Forms
Imports System.Resources
Imports ESDm
Imports ESBase.PubClass.PubFunc
#End Region

Public Class frmDm_SelectDoc
#Region "Property Declare"
    ''' <summary>
    ''' Read by Load, so ShowAndReturn must set it before ShowDialog for it to take effect.
    ''' </summary>
    Private m_bIsShow As Boolean = True
#End Region

#Region "Interface Procedures for User"
    '
    '       frmDm_SelectDoc_Load(),加载文件管理面板
    '       ShowAndReturn(),返回文件选择结果
    '       DocFind(),搜索文档
    Private Sub frmDm_SelectDoc_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call UoData.Init()

        Init_RelaType(m_bIsShow)
    End Sub

    ''' <summary>
    ''' Filled by btnOk_Click and copied to the caller's docIds only after an OK result.
    ''' </summary>
    Private m_sDocIds As String = ""
    Public Function ShowAndReturn(ByVal type As String, _
                                  ByVal id As String, _
                                  ByRef caller As ICAXCallerForExcel, _
                                  Optional ByRef docIds As String = "", _
                                  Optional ByRef relaType As Integer = 0, _
                                  Optional ByVal typeVisible As Boolean = True) As DialogResult

        m_bIsShow = typeVisible
        ShowAndReturn = MyBase.ShowDialog()
        ' The ByRef caller is overwritten only when UoData holds one; otherwise the argument keeps
        ' the value passed in.
        If Me.UoData.Caller IsNot Nothing Then
            caller = Me.UoData.Caller
        End If

        If ShowAndReturn = DialogResult.OK Then
            docIds = m_sDocIds
            ' When the combo is shown, this is the item data 0 or 1 added in Init_RelaType.
            relaType = CInt(Me.cboRelaType.ItemData)
        End If
    End Function
    ''' <summary>
    ''' This overload hides the relation-type combo and turns off multi-selection before showing,
    ''' and it returns only the IDs.
    ''' </summary>
    Public Function ShowAndReturn(ByRef docIds As String) As DialogResult
        Me.m_bIsShow = False

        UoData.m_bShowMultiSel = False
        ShowAndReturn = MyBase.ShowDialog()
        If ShowAndReturn = DialogResult.OK Then
            docIds = m_sDocIds
        End If
    End Function
    Private Sub btnOk_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles btnOk.Click
        Dim i As Integer
        Try
            ' An empty grid leaves the dialog open, with no result set.
            If UoData.UoData.dataGrid.RowCount = 0 Then Exit Sub
            Me.m_sDocIds = ""
            If UoData.UoData.MultiChecked Then
                ' In multi-check mode every checked row adds its DocID; for example, checked rows
                ' 0 and 2 append two IDs.
                For i = 0 To UoData.UoData.dataGrid.RowCount - 1
                    If UoData.UoData.dataGrid.Checked(i) Then
                        PubFunc.AppItemToList(UoData.UoData.dataGrid.Text(i, UoData.GetColIndex(CESEnum_DOCCOLS_DM.DOCCOLS_DM_DocID)), Me.m_sDocIds)
                    End If
                Next i
            Else
                ' Without multi-check, one DocID is taken using the single-index Text overload
                ' with the DocID column.
                PubFunc.AppItemToList(UoData.UoData.dataGrid.Text(UoData.GetColIndex(CESEnum_DOCCOLS_DM.DOCCOLS_DM_DocID)), Me.m_sDocIds)
            End If
            ' If no ID was collected, the dialog stays open.
            If Me.m_sDocIds = "" Then Exit Sub
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception
            Call ErrorControl.EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub
    '
    '       搜索文档
    '
    Private Sub btnSearch_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles btnSearch.Click
        Call DocFind()
    End Sub

    Private Sub DocFind()
        ' FindDocs is created on first use and then reused, so its findCond carries over between
        ' searches.
        If UoData.FindDocs Is Nothing Then
            UoData.FindDocs = New ESDm.DmDocs(g_newConnState, "", False)
        End If

        Try
            Dim d As New frmDm_FindDoc()

            ' The root node has no parent, so the search uses DMId 0; any other node limits the
            ' search to the current DM and to the folder named by the node text.
            If UoData.tvwDms.CurrentNode().Parent Is Nothing Then
                UoData.FindDocs.findCond.DMId = 0
            Else
                UoData.FindDocs.findCond.DMId = Me.UoData.m_state.DMID
                UoData.FindDocs.findCond.Folder = UoData.tvwDms.CurrentNode().Text
            End If

            If d.ShowAndReturn(UoData.FindDocs.findCond) = Windows.Forms.DialogResult.OK Then
                ' The FindDocs node is looked up by key and added only the first time.
                If Me.UoData.tvwDms.Nodes(0).Nodes(TvNodeKey.NodeKey(DMTvType.FindDocs)) Is Nothing Then
                    Call Me.UoData.AddNode(DMTvType.FindDocs, _
                                          TvNodeKey.NodeKey(DMTvType.FindDocs), _
                                          ResourceControl.LoadResString("2545", "中文"), _
                                          Me.UoData.tvwDms.Nodes(0).Name, _
                                          "")
                End If
                ' Clearing the selection first makes the next assignment count as a change, even
                ' when the FindDocs node was already selected.
                Me.UoData.tvwDms.SelectedNode = Nothing
                Me.UoData.tvwDms.SelectedNode = Me.UoData.tvwDms.Nodes(0).Nodes(TvNodeKey.NodeKey(DMTvType.FindDocs))
            End If
        Catch ex As Exception
            Call ErrorControl.EchoError(ex, -1, "", 0)
        End Try
    End Sub

    Private Sub Init_RelaType(Optional ByVal isShow As Boolean = True)
        If isShow Then
            ' The first entry (item data 0) is selected by default.
            Me.cboRelaType.AddItem(0, ResourceControl.LoadResString("3520", "中文"), True)
            Me.cboRelaType.AddItem(1, ResourceControl.LoadResString("3521", "中文"), True)
            Me.cboRelaType.SelectedIndex = 0
        Else
            Me.cboRelaType.Visible = False
        End If
    End Sub
#End Region

End Class
