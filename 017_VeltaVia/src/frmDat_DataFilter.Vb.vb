' Shows a modal dialog for editing a data filter on a task tree node, and hands the result back to
' the caller. ShowAndReturn takes an rtId, a tree type, a tables object and the filter XML: it
' splits an optional task id out of rtId and maps the tree type to a filter type before showing
' the form. On load, the tables become XML and the incoming filter's fields are rewritten before
' the UoDataFilter control is filled. Apply returns the built filter by reference, OK stores it as
' a saved filter without closing, and Manage reloads the control from a saved filter.
Option Compare Text

Imports ESCore3
Imports ESMbCore12
Imports ESDfnCore12
Imports ESClientGlobal

Public Class frmDat_DataFilter
    Inherits BaseDialogForm

    Private m_sRtId As String          '任务定义RTID
    Private m_sFilterXml As String '可以是条件Xml，可以是表名Xml
    Private m_iTId As Int32    '单任务Id
    Private m_iDFId As Int32   '条件Id
    Private m_oDataFilter As New CESType_DataFilter
    Private m_oTabs
    Private m_iType As CesEnum_FilterType   'todo,done,others
    Private m_sTabsXml As String
    ''' <summary>
    ''' Heights are scaled by the DPI factor: the max height is for the expanded state, the min
    ''' height for collapsed, and the no-expand height for filter folders, where the expand button
    ''' is hidden.
    ''' </summary>
    Private cstMaxHeight As Integer = 590 * ResourceControl.m_fDpi
    Private cstMinHeight As Integer = 514 * ResourceControl.m_fDpi
    Private cstNoExpandHeight As Integer = 476 * ResourceControl.m_fDpi
    Private m_bExpanded As Boolean

    Public Function ShowAndReturn(ByVal rtId As String, _
                                  ByVal tp As CESEnum_DataTvType, _
                                  ByVal tabs As Object, _
                                  ByRef filter As String) As DialogResult

        '对于cesDone，TId可能有值：Like'12345678.1'
        '对于cesTodo，TId可能有
        m_sFilterXml = filter
        m_oTabs = tabs
        m_iTId = 0
        m_sRtId = rtId
        If tp = CESEnum_DataTvType.Done OrElse tp = CESEnum_DataTvType.Todo Then
            Dim pos As Integer = rtId.IndexOf(".")
            If pos > 0 Then
                m_sRtId = Mid$(rtId, 1, pos)
                m_iTId = Mid$(rtId, pos + 2)
            End If
        End If

        If tp = CESEnum_DataTvType.Done Then
            m_iType = CesEnum_FilterType.CesDone
        ElseIf tp = CESEnum_DataTvType.Todo Then
            m_iType = CesEnum_FilterType.CesTodo
        ElseIf tp = CESEnum_DataTvType.View Then
            m_iType = CesEnum_FilterType.CesView
        ElseIf tp = CESEnum_DataTvType.FilterFolder Then
            m_iType = CesEnum_FilterType.CesPopList
        Else
            m_iType = CesEnum_FilterType.CesTmp
        End If

        ShowDialog()

        ' The filter is written back only on OK, so Cancel or closing the window leaves the
        ' caller's string as it was.
        ShowAndReturn = DialogResult
        If DialogResult = DialogResult.OK Then
            filter = m_sFilterXml
        End If
    End Function

    ''' <summary>
    ''' 应用当前筛选条件，先前已有的无效（但可以通过管理筛选条件进行应用）
    ''' </summary>
    ''' <remarks>
    ''' 控件布局：将固定的排列在一起，将可变的放在edit中。
    ''' 内容布局：横着一排的，用户如果看到是竖着的，表示一个语文句子
    ''' </remarks>
    Private Sub btnApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApp.Click
        ' If MakeFilter fails the dialog stays open; the description is not requested here.
        If Not UoDataFilter.MakeFilter(GetLineOp, m_sFilterXml, "") Then Exit Sub
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Function GetLineOp() As String
        ' Conditions are joined with And unless the Or radio button is checked.
        GetLineOp = "And"
        If rdoRelaOr.Checked Then
            GetLineOp = "Or"
        End If
    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub frmDatFilter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '对于树上的筛选文件夹格式打开
        If m_iType = CesEnum_FilterType.CesPopList Then
            Height = cstNoExpandHeight
            btnExpand.Visible = False
            btnAdd.Visible = False
        Else
            Height = cstMinHeight
            btnExpand.Visible = True
            btnAdd.Visible = True
        End If
        ' The tables XML is built once here and reused by InitApp and by the field selector in
        ' btnAdd_Click.
        m_sTabsXml = FilterTablesToXml(m_oTabs)
        InitApp(m_sFilterXml)
    End Sub

    Private Sub InitApp(ByVal filter As String)
        ' Only a cESQry or ESRtTables object rewrites the filter's fields; for any other tables
        ' object the filter passes through unchanged.
        filter = ReplaceFilterFlds(filter)
        UoDataFilter.Init(m_sTabsXml, filter)
    End Sub

    Private Function ReplaceFilterFlds(ByVal filter As String) As String
        ReplaceFilterFlds = filter
        If TypeOf m_oTabs Is cESQry Then
            ReplaceFilterFlds = CType(m_oTabs, cESQry).ReplaceFilterFlds(ReplaceFilterFlds)
        ElseIf TypeOf m_oTabs Is ESRtTables Then
            ReplaceFilterFlds = CType(m_oTabs, ESRtTables).ReplaceFilterFlds(ReplaceFilterFlds, True)
        End If
    End Function

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim frm As New frmDat_SelectFlds
        Dim flds As String = ""
        If frm.ShowAndReturn(m_sTabsXml, m_iType, flds) <> DialogResult.OK Then Exit Sub
        UoDataFilter.AddFlds(flds)
    End Sub

    Private Sub btnExpand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExpand.Click
        ' The button text names the next action; this handler is only reachable outside filter
        ' folders, where the button is visible.
        If m_bExpanded Then
            Height = cstMinHeight
            btnExpand.Text = "展开->>"
        Else
            Height = cstMaxHeight
            btnExpand.Text = "隐藏-<<"
        End If
        m_bExpanded = Not m_bExpanded
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim sFilter As String = ""
        Dim sDesc As String = ""
        On Error GoTo lblError
        If Not UoDataFilter.MakeFilter(GetLineOp, sFilter, sDesc) Then Exit Sub
        ' An empty filter raises error 27544, which jumps to lblError, is shown through EchoError
        ' and ends the handler without saving.
        If sFilter = "" Then Err.Raise(27544, , ResourceControl.LoadResString(CStr(27544)))

        '保存
        m_oDataFilter.DataFilter = sFilter
        m_oDataFilter.FilterDesc = sDesc
        ' Identity fields are set only while no filter id is known. After the first save m_iDFId
        ' holds DfId, so later OK clicks keep the same object and its identity.
        If m_iDFId = 0 Then
            With m_oDataFilter
                .RtId = m_sRtId
                .TvType = m_iType
                .UserId = goUser.Id
                .TId = m_iTId
                .DataType = 0
            End With
        End If
        If Not SaveFilter(m_oDataFilter) Then Exit Sub
        m_iDFId = m_oDataFilter.DfId
lblExit:
        Exit Sub
lblError:
        EchoError(Err.Number, Err.Description, Err.Source, True, 0)
        Resume lblExit
    End Sub

    Private Sub btnManage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnManage.Click
        ' m_oDataFilter is passed by reference and may come back as the filter chosen in the
        ' manager. Its id then makes later OK clicks skip the identity fields, and its text
        ' refills the control.
        If Not ManageFilters(m_sRtId, m_iType, m_iTId, m_oDataFilter) Then Exit Sub

        '更新当前值
        m_iDFId = m_oDataFilter.DfId
        InitApp(m_oDataFilter.DataFilter)
    End Sub

    Private Shared Function ManageFilters(ByVal rtId As String, _
                                   ByVal tp As CesEnum_FilterType, _
                                   ByVal tId As Int32, _
                                   ByRef dataFilter As CESType_DataFilter) As Boolean
        Dim frm As New frmDat_ManageFilters
        ' Returns True only when the manage dialog closes with OK.
        ManageFilters = frm.ShowAndReturn(rtId, tp, tId, dataFilter) = DialogResult.OK
        frm = Nothing
    End Function

End Class
