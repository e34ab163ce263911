' Wraps a pager toolbar (pgDetail) and a data grid (grdDetail) into one control, and re-raises
' their paging, sorting, filtering, selection and column-width events to the host with the grid's
' current sort attached. ShowData loads a DataTable and records which column numbers hold
' pictures, links, multi-file links and field links. Those columns are made editable, so editing
' one of them swaps in a pop button; the popup resolves the cell to a file and opens it with
' ShellExecute or a file-list form, or raises OpenLinkCase. The m_bShowData flag mutes page and
' row events while ShowData rebuilds the grid. Row painting draws state and read markers from
' columns located during ShowData.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESEnumCollection
Imports Ocx11
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices
Public Class Uo_PageData
    Inherits Uo_BaseControl
    ''' <summary>
    ''' Raised for both pager page changes and grid header clicks, so the host can re-query one page
    ''' with the requested sort.
    ''' </summary>
    Public Event PageIndexChangedWithOrderBy(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByVal sortName As String, ByVal sortMode As SortOrder)
    Public Event RowIndexSelectChanged(ByVal rowIndex As Integer)
    Public Event ColWidthChanged(ByVal columnIndex As Integer, ByVal Name As String, ByVal headerText As String, ByVal width As Integer)

    Public Event StatisticChanged(ByVal checked As Boolean)
    Public Event PreviewChanged(ByVal checked As Boolean)
    Public Event MultiChanged(ByVal checked As Boolean)

    Public Event CellContentClick()
    Public Event GrdDoubleClick()
    Public Event CellEnter(ByVal r As Integer, ByVal c As Integer, ByVal v As String, ByVal style As CESEnum_PicOrLink)
    Public Event OpenLinkCase(ByVal r As Integer, ByVal c As Integer, ByVal linkInfo As String)

    Public Event PageFilterClick(ByVal checked As Boolean, ByVal pageIndex As Integer, ByVal pageSize As Integer, sortName As String, ByVal sortMode As SortOrder)

    Public Sub New()
        InitializeComponent()
        ' Starts true; ShowData clears it after a load, and this class sets it nowhere else.
        m_bRefreshData = True
    End Sub

    ''' <summary>
    ''' True only while ShowData runs; pgDetail_PageIndexChanged and grdDetail_RowEnter exit early
    ''' while it is set, so rebuilding the grid raises no page or row events.
    ''' </summary>
    Dim m_bShowData As Boolean

    Private m_bRefreshData As Boolean
    Public Property RefreshData() As Boolean
        Get
            Return Me.m_bRefreshData
        End Get
        Set(ByVal value As Boolean)
            Me.m_bRefreshData = value
        End Set
    End Property

    '以下为数据显示出工具栏操作
    Public Property CurrentPageIndex() As Integer
        Get
            Return Me.pgDetail.CurrentPageIndex
        End Get
        Set(ByVal value As Integer)
            Me.pgDetail.CurrentPageIndex = value
        End Set
    End Property
    '页面信息
    Public ReadOnly Property PageCount() As Integer
        Get
            Return Me.pgDetail.PageCount
        End Get
    End Property
    Public ReadOnly Property PageSize() As Integer
        Get
            Return Me.pgDetail.PageSize
        End Get
    End Property
    Public Sub SetPageInfo(ByVal byPage As Boolean, ByVal pageSize As Integer)
        Me.pgDetail.SetPageInfo(byPage, pageSize)
    End Sub

    '二级工具栏
    Public Property ShowMultiSelect() As Boolean
        Get
            Return Me.pgDetail.MultiSelect
        End Get
        Set(ByVal value As Boolean)
            Me.pgDetail.MultiSelect = value
        End Set
    End Property
    ''' <summary>
    ''' The setter keeps the grid's check mode in step with the toolbar value, as
    ''' pgDetail_MultiChanged does for user clicks.
    ''' </summary>
    Public Property MultiChecked() As Boolean
        Get
            Return Me.pgDetail.MultiValue
        End Get
        Set(ByVal value As Boolean)
            Me.pgDetail.MultiValue = value
            Me.grdDetail.ChkMultiSelect = value
        End Set
    End Property
    Public Property ShowStatisticSelect() As Boolean
        Get
            Return Me.pgDetail.StatisticSelect
        End Get
        Set(ByVal value As Boolean)
            Me.pgDetail.StatisticSelect = value
        End Set
    End Property
    Public Property StatisticChecked() As Boolean
        Get
            Return Me.pgDetail.StatisticValue
        End Get
        Set(ByVal value As Boolean)
            Me.pgDetail.StatisticValue = value
        End Set
    End Property
    Public Property ShowPreviewSelect() As Boolean
        Get
            Return Me.pgDetail.PreviewSelect
        End Get
        Set(ByVal value As Boolean)
            Me.pgDetail.PreviewSelect = value
        End Set
    End Property
    Public Property PreviewChecked() As Boolean
        Get
            Return Me.pgDetail.PreviewChecked
        End Get
        Set(ByVal value As Boolean)
            Me.pgDetail.PreviewChecked = value
        End Set
    End Property
    Public Property ShowTitle() As Boolean
        Get
            Return Me.pgDetail.ShowTitle
        End Get
        Set(ByVal value As Boolean)
            Me.pgDetail.ShowTitle = value
        End Set
    End Property

    Public Property PageOnTop() As Boolean
        Get
            ' Top placement is inferred from position: the toolbar is taken to be on top when it
            ' sits at Y = 0.
            If Me.pgDetail.Location.Y = 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Anchors are cleared so that only docking decides layout; the grid always fills the
            ' space the toolbar leaves.
            Me.pgDetail.Anchor = AnchorStyles.None
            Me.grdDetail.Anchor = AnchorStyles.None
            If value Then
                Me.pgDetail.Dock = DockStyle.Top
                Me.grdDetail.Dock = DockStyle.Fill
            Else
                Me.pgDetail.Dock = DockStyle.Bottom
                Me.grdDetail.Dock = DockStyle.Fill
            End If

        End Set
    End Property


    Private Sub pgDetail_MultiChanged(ByVal checked As Boolean) Handles pgDetail.MultiChanged
        Me.grdDetail.ChkMultiSelect = checked
        RaiseEvent MultiChanged(checked)
    End Sub

    Private Sub pgDetail_StatisticChanged(ByVal checked As Boolean) Handles pgDetail.StatisticChanged
        RaiseEvent StatisticChanged(checked)
    End Sub

    Private Sub pgDetail_PreviewChanged(ByVal checked As Boolean) Handles pgDetail.PreviewChanged
        RaiseEvent PreviewChanged(checked)
    End Sub
    ''' <summary>
    ''' Carries the grid's current sort with the new page, so paging keeps the order the user chose.
    ''' </summary>
    Private Sub pgDetail_PageIndexChanged(ByVal pageIndex As Integer, ByVal pageSize As Integer) Handles pgDetail.PageIndexChanged
        If m_bShowData = True Then Exit Sub
        RaiseEvent PageIndexChangedWithOrderBy(pageIndex, pageSize, Me.dataGrid.SortName, Me.dataGrid.SortMode)
    End Sub

    Public ReadOnly Property dataGrid() As MyGrid
        Get
            Return Me.grdDetail
        End Get
    End Property
    Dim m_oPopGridHeader As ContextMenuStrip
    Public WriteOnly Property PopGridHeader() As ContextMenuStrip
        Set(ByVal value As ContextMenuStrip)
            Me.m_oPopGridHeader = value
        End Set
    End Property


    Public Property pgFilterChecked() As Boolean
        Get
            Return Me.pgDetail.FilterChecked
        End Get
        Set(ByVal value As Boolean)
            Me.pgDetail.FilterChecked = value
        End Set
    End Property

    Public WriteOnly Property pgFilterShow() As Boolean
        Set(ByVal value As Boolean)
            Me.pgDetail.ShowFilter = value
        End Set
    End Property


    ''' <summary>
    ''' linkCols, picCols, multiFileCols and the second "|" part of fldLinkCols are 1-based column
    ''' numbers. linkNos is indexed by (row, position in linkCols) and must cover every row and link
    ''' column of v.
    ''' </summary>
    Public Sub ShowData(ByVal v As DataTable, Optional ByVal hiddenCols As String = "", Optional ByVal sortName As String = "", Optional ByVal sortMode As SortOrder = SortOrder.None, Optional ByVal tabName As String = "", Optional ByVal pageSize As Integer = 0, Optional ByVal recordNum As Integer = 0, Optional ByVal pageIndex As Integer = 1, Optional ByVal picCols As String = "", Optional ByVal linkCols As String = "", Optional ByVal linkNos As String(,) = Nothing, Optional ByVal fldLinkCols As String = "", Optional ByVal dataFormat As Hashtable = Nothing, Optional ByVal rcIdColIdx As Integer = 0, Optional ByVal rnColIdx As Integer = 0, Optional ByVal multiFileCols As String = "")

        ' The columns are cleared before m_bShowData is set, and the row header is widened to 40
        ' so the state icon and read dot drawn in grdDetail_RowPostPaint fit.
        Me.grdDetail.ClearCols()
        m_bShowData = True
        Me.grdDetail.RowHeadersWidth = 40

        '初始化链接号存放
        m_hLinkNo.Clear()

        ' For link columns, a nullable column named by LS(196276) is appended. Each row gets a new
        ' GUID string as its row key, and each non-empty link cell is replaced by linkNos(i, j).
        If Not String.IsNullOrEmpty(linkCols) Then
            Dim clmn As DataColumn = New DataColumn
            clmn.ColumnName = LS(196276)
            clmn.DataType = System.Type.GetType(LS(196316))
            clmn.AllowDBNull = True
            v.Columns.Add(clmn)
            Dim linkIndex() As String = linkCols.Split(",")
            Dim strTmp As String = ""
            For i As Integer = 0 To v.Rows.Count - 1
                v.Rows.Item(i).Item(LS(196346)) = Guid.NewGuid().ToString
                For j As Integer = 0 To linkIndex.Length - 1
                    ' linkIndex values are 1-based, so 1 is subtracted to index the DataTable; for
                    ' example, "3,5" reads columns 2 and 4. Null and empty cells are skipped and
                    ' keep their value.
                    If IsDBNull(v.Rows(i)(CInt(linkIndex(j)) - 1)) Then
                        strTmp = ""
                    Else
                        strTmp = v.Rows(i)(CInt(linkIndex(j)) - 1)
                    End If
                    If String.IsNullOrEmpty(strTmp) Then
                        Continue For
                    Else
                        v.Rows.Item(i).Item(CInt(linkIndex(j)) - 1) = linkNos(i, j)
                        ' The original cell text is kept in m_hLinkNo under a key made from the
                        ' row's GUID, a separator and the 1-based column number. The popup and
                        ' CellEnter handlers later read it back with the same key. The first entry
                        ' for a key wins.
                        If Not m_hLinkNo.ContainsKey(CStr(v.Rows.Item(i).Item(LS(196386)) & LS(196426) & linkIndex(j))) Then
                            m_hLinkNo.Add(CStr(v.Rows.Item(i).Item(LS(196432)) & LS(196472) & linkIndex(j)), strTmp)
                        End If
                    End If
                Next
            Next
        End If


        If v IsNot Nothing Then Me.grdDetail.SetDataSource(v, hiddenCols, sortName, sortMode, dataFormat)

        '初始化状态,已提交,未提交,已评价
        m_iState1Idx = -1
        ' Looks up the state and read-flag columns by name; -1 means absent, and
        ' grdDetail_RowPostPaint then draws nothing for that marker.
        If Me.grdDetail.Columns.Contains(LS(196478)) Then
            m_iState1Idx = Me.grdDetail.Columns(LS(196496)).Index
        End If

        '已读,未读
        m_iHaveReadIdx = -1
        If Me.grdDetail.Columns.Contains(LS(196514)) Then
            m_iHaveReadIdx = Me.grdDetail.Columns(LS(196528)).Index
        End If

        Dim arrCols() As String, k As Integer

        m_sPicCols = picCols

        '链接列信息 
        m_sLinkCols = linkCols
        m_sMultiFileCols = multiFileCols
        '链接编号信息
        m_arrLinkNos = linkNos
        '字段链接信息
        m_sFldLinkCols = fldLinkCols
        '主键列索引
        m_iRcIdColIdx = rcIdColIdx
        '行号列索引 
        m_iRnColIdx = rnColIdx
        ' Builds one list of every picture, link, multi-file and field-link column number.
        ' Multi-file items are appended with ";" and the others with ",".
        Dim s As String = m_sPicCols
        '添加链接列,多文件列 ,取数指标列
        PubFunc.AppItemToList(m_sLinkCols, s, ",", False)
        PubFunc.AppItemToList(m_sMultiFileCols, s, ";", False)
        If m_sFldLinkCols <> "" Then
            PubFunc.AppItemToList(m_sFldLinkCols.Split("|")(1), s, ",", False)
        End If

        ' These columns are made writable so the grid opens an editing control on them.
        ' grdDetail_EditingControlShowing skips read-only cells, so without this step no pop
        ' button would appear.
        If s <> "" Then
            arrCols = Split(s, LS(196560))
            For k = 0 To arrCols.Length - 1
                ' The stored numbers are mapped to grid column positions through ColumnIndex.
                Me.grdDetail.Columns(grdDetail.ColumnIndex(CInt(arrCols(k)))).ReadOnly = False
            Next
        End If

        Me.RefreshData = False
        ' Clearing the flag before ShowPageInfo lets later page and row events through.
        ' RowIndexSelectChanged(0) is then raised once, in place of the RowEnter events muted
        ' during loading.
        m_bShowData = False

        If tabName = "" Then
            ShowTitle = False
        Else
            ShowTitle = True
        End If
        ShowPageInfo(tabName, pageSize, recordNum, pageIndex)
        RaiseEvent RowIndexSelectChanged(0)
    End Sub

    Public Sub ShowPageInfo(ByVal tabName As String, ByVal pageSize As Integer, ByVal recordNum As Integer, ByVal pageIndex As Integer)
        Me.pgDetail.ShowPageInfo(tabName, pageSize, recordNum, pageIndex)
        ' Grid-side sorting is allowed only when the data fits in a single page. With more pages,
        ' a local sort would reorder only the visible rows.
        Me.grdDetail.AutoSort = Me.pgDetail.PageCount <= 1
    End Sub

    Public Sub ClearSort()
        Me.grdDetail.ClearSort()
    End Sub

    Public Sub ClearCols()
        Me.grdDetail.ClearCols()
    End Sub

    Public ReadOnly Property SortName() As String
        Get
            Return Me.grdDetail.SortName
        End Get
    End Property

    Public ReadOnly Property SortMode() As SortOrder
        Get
            Return Me.grdDetail.SortMode
        End Get
    End Property


    Private Sub grdDetail_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdDetail.CellDoubleClick
        RaiseEvent GrdDoubleClick()
    End Sub

    Dim m_oPopButton As DataGridViewPopButtonEditingControl
    Private Sub grdDetail_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdDetail.CellEndEdit
        Try
            ' Detaches the popup handler added in grdDetail_EditingControlShowing, so the handler
            ' is not kept on a pop button that has finished editing.
            If Not m_oPopButton Is Nothing Then RemoveHandler m_oPopButton.Popup, AddressOf grdDetail_popup
            m_oPopButton = Nothing
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub grdDetail_ColumnWidthChanged(ByVal columnIndex As Integer, ByVal Name As String, ByVal headerText As String, ByVal width As Integer) Handles grdDetail.ColumnWidthChanged
        RaiseEvent ColWidthChanged(columnIndex, Name, headerText, width)
    End Sub

    Public Sub SetColumnwidth(ByVal columnName As String, Optional ByVal width As Integer = 0)
        ' A width of 0 means the current width is left unchanged.
        If width = 0 Then Exit Sub
        grdDetail.SetColumnWidth(columnName, width)
    End Sub

    ''' <summary>
    ''' Keeps the current page and size and passes the new sort from the header to the host.
    ''' </summary>
    Private Sub grdDetail_headerClicked(ByVal sortName As String, ByVal sortMode As SortOrder) Handles grdDetail.headerClicked
        RaiseEvent PageIndexChangedWithOrderBy(pgDetail.CurrentPageIndex, pgDetail.PageSize, sortName, sortMode)
    End Sub

    Private Sub grdDetail_RowEnter(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdDetail.RowEnter
        If m_bShowData = True Then Exit Sub
        RaiseEvent RowIndexSelectChanged(e.RowIndex)
    End Sub


    ''' <summary>
    ''' Sums or averages the visible columns whose value type matches one of the two types named by
    ''' LS, over checked rows only. statisticType 0 gives sums; any other value gives averages. One
    ''' line per column is appended to sRet, which is not cleared first. The function returns True
    ''' when done, and False when the grid has no rows or columns or when an exception is shown.
    ''' </summary>
    Public Function Statistic(ByVal statisticType As Integer, ByRef sRet As String) As Boolean
        Try
            Dim bRet As Boolean = False
            Dim flen As Integer
            Dim arrCols(0) As Integer, cntCols As Integer = 0
            Dim vfmt As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
            Dim sval As String = ""
            Dim bFirstRow As Boolean = True
            Dim arrChecks(0) As Integer

            ' GoTo quit skips to the end of the function, so bRet is never returned and the result
            ' stays False.
            If Me.grdDetail.RowCount = 0 Then GoTo quit
            If Me.grdDetail.ColumnCount = 0 Then GoTo quit

            '取得前台有效列和行用于统计
            For i As Integer = 0 To Me.grdDetail.ColumnCount - 1
                If Me.grdDetail.Columns(i).Visible AndAlso Not Me.grdDetail.Columns(i).ValueType Is Nothing AndAlso (Me.grdDetail.Columns(i).ValueType.Equals(System.Type.GetType(LS(196566))) Or Me.grdDetail.Columns(i).ValueType.Equals(System.Type.GetType(LS(196598)))) Then
                    ' Each ReDim adds one slot, so after n matches the array has n + 1 slots. The
                    ' later loops run to UBound - 1 to skip the spare slot.
                    ReDim Preserve arrCols(UBound(arrCols) + 1)
                    arrCols(cntCols) = i
                    cntCols = cntCols + 1
                    vfmt.Add(i, Me.grdDetail.Columns(i).DefaultCellStyle.Format)
                End If
            Next
            ' cntCols is reused here as the count of checked rows.
            cntCols = 0
            For ir As Integer = 0 To Me.grdDetail.RowCount - 1
                If dataGrid.Checked(ir) Then
                    ReDim Preserve arrChecks(UBound(arrChecks) + 1)
                    arrChecks(cntCols) = ir
                    cntCols = cntCols + 1
                End If
            Next

            For i As Integer = 0 To UBound(arrCols) - 1
                Dim sum As Double = 0.0#
                Dim ave As Double = 0.0#
                bFirstRow = True
                For ir As Integer = 0 To UBound(arrChecks) - 1
                    If Not IsDBNull(Me.grdDetail.Rows(arrChecks(ir)).Cells(arrCols(i)).Value) Then
                        If bFirstRow Then
                            If IsNumeric(Me.grdDetail.Rows(arrChecks(ir)).Cells(arrCols(i)).FormattedValue) Then
                                ' The precision comes from the first row whose formatted value is
                                ' numeric. If the separator is at position p in a value of length
                                ' L, the precision is L - p - 1; for example, p = 2 and L = 5 give
                                ' 2. If no row of a column qualifies, flen keeps the previous
                                ' column's value.
                                flen = Me.grdDetail.Rows(arrChecks(ir)).Cells(arrCols(i)).FormattedValue.ToString.IndexOf(LS(196626)) '小数位数
                                If flen = -1 Then flen = 0 Else flen = Me.grdDetail.Rows(arrChecks(ir)).Cells(arrCols(i)).FormattedValue.ToString.Length - flen - 1
                                bFirstRow = False
                            End If
                        End If
                        sum = sum + CDbl(Me.grdDetail.Rows(arrChecks(ir)).Cells(arrCols(i)).Value)
                    End If
                Next

                If statisticType = 0 Then
                    ' The column's own format string is used when it has one. Otherwise the grid
                    ' formats the number with the detected precision.
                    If vfmt.ContainsKey(arrCols(i)) AndAlso Not String.IsNullOrEmpty(vfmt(arrCols(i))) Then
                        sval = sum.ToString(vfmt(arrCols(i)))
                    Else
                        sval = grdDetail.FormatNumerial(arrCols(i) - 1, sum, flen)
                    End If
                    sRet = sRet & LS(196632) & grdDetail.HeaderText(arrCols(i)) & ResourceControl.LoadResString(LS(196638)) & sval & LS(196648)
                Else
                    If sum = 0.0# Or UBound(arrChecks) = 0 Then
                        ave = 0.0#
                    Else
                        ' The divisor is the number of checked rows, including rows whose cell is
                        ' null. For example, checked values 2, 4 and null give 6 / 3 = 2.
                        ave = sum / UBound(arrChecks)
                    End If
                    If vfmt.ContainsKey(arrCols(i)) AndAlso Not String.IsNullOrEmpty(vfmt(arrCols(i))) Then
                        sval = ave.ToString(vfmt(arrCols(i)))
                    Else
                        sval = grdDetail.FormatNumerial(arrCols(i) - 1, ave, flen)
                    End If
                    sRet = sRet & LS(196654) & grdDetail.HeaderText(arrCols(i)) & ResourceControl.LoadResString(LS(196660)) & sval & LS(196670)
                End If
            Next
            bRet = True
            Return bRet = True
quit:
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Private Sub grdDetail_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdDetail.CellContentClick
        RaiseEvent CellContentClick()
    End Sub

    Private Sub grdDetail_CheckBoxHeaderClicked(ByVal sender As Object, ByVal e As DataGridViewCheckBoxHeaderEventArgs) Handles grdDetail.CheckBoxHeaderClicked
        RaiseEvent CellContentClick()
    End Sub

    ''' <summary>
    ''' For an editable cell, the editing panel is emptied and rebuilt with a new pop button filling
    ''' it and the original text box set read-only. Controls other than the text box are disposed.
    ''' m_oPopButton holds the button until grdDetail_CellEndEdit detaches it.
    ''' </summary>
    Private Sub grdDetail_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs) Handles grdDetail.EditingControlShowing
        Try
            If grdDetail.DataSource Is Nothing Then Exit Sub
            If grdDetail.CurrentCell.ReadOnly Then Exit Sub
            Dim popTextbox As TextBox = DirectCast(e.Control, TextBox)
            Dim popPanel As Panel = popTextbox.Parent
            ' The controls are copied out before Clear, because disposing while iterating the live
            ' collection would change it.
            Dim oldCtls(popPanel.Controls.Count - 1) As Control
            popPanel.Controls.CopyTo(oldCtls, 0)
            popPanel.Controls.Clear()
            For Each oldCtl As Control In oldCtls
                If oldCtl IsNot popTextbox Then oldCtl.Dispose()
            Next

            m_oPopButton = New DataGridViewPopButtonEditingControl(True, True)
            m_oPopButton.EditingControlDataGridView = grdDetail
            AddHandler m_oPopButton.Popup, AddressOf grdDetail_popup

            popPanel.Controls.Add(m_oPopButton)
            ' The button shows the cell's current text. Because the text box becomes read-only,
            ' the value can change only through the popup.
            m_oPopButton.EditingControlFormattedValue = popTextbox.Text
            m_oPopButton.Dock = DockStyle.Fill
            m_oPopButton.BringToFront()
            popTextbox.ReadOnly = True
            popPanel.Controls.Add(popTextbox)
            popTextbox.BorderStyle = BorderStyle.Fixed3D
            popTextbox.Dock = DockStyle.Fill
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the cell's kind by searching the stored column lists for the real column number,
    ''' padded by LS strings on both sides. Later matches override earlier ones, so multi-file beats
    ''' link, and link beats picture. A field-link match is tracked separately in hadJump.
    ''' </summary>
    Private Sub grdDetail_popup(ByVal sender As Object, ByVal e As BtnPopupEventArgs) Handles grdDetail.popup
        Try
            If grdDetail.DataSource Is Nothing Then Exit Sub
            Dim filemd5 As String = ""
            Dim hadJump As Boolean = False
            Dim style As CESEnum_PicOrLink
            '寻找链接类型
            If InStr(1, LS(196676) + m_sPicCols + LS(196682), LS(196688) + CStr(grdDetail.RealColumnIndex(e.ColumnIndex)) + LS(196694)) > 0 Then
                style = CESEnum_PicOrLink.EPic
            End If
            If InStr(1, LS(196700) + m_sLinkCols + LS(196706), LS(196712) + CStr(grdDetail.RealColumnIndex(e.ColumnIndex)) + LS(196718)) > 0 Then
                style = CESEnum_PicOrLink.ELink
            End If
            If InStr(1, LS(196724) + m_sMultiFileCols + LS(196730), LS(196736) + CStr(grdDetail.RealColumnIndex(e.ColumnIndex)) + LS(196742)) > 0 Then
                style = CESEnum_PicOrLink.EMultiLink
            End If
            If m_sFldLinkCols <> "" AndAlso InStr(1, LS(196748) + m_sFldLinkCols.Split("|")(1) + LS(196754), LS(196760) + CStr(grdDetail.RealColumnIndex(e.ColumnIndex)) + LS(196766)) > 0 Then
                hadJump = True
            End If
            Dim filemd As String = ""
            ' idx is looked up in the link list even for multi-file cells, so a multi-file column
            ' must also be listed in linkCols to resolve to a stored value.
            Dim idx As Integer = PubFunc.ItemExistsIndex(grdDetail.RealColumnIndex(e.ColumnIndex), m_sLinkCols, ",")
            If style = CESEnum_PicOrLink.ELink OrElse style = CESEnum_PicOrLink.EMultiLink Then
                If m_arrLinkNos IsNot Nothing AndAlso idx <> -1 Then
                    ' Rebuilds the m_hLinkNo key from the row's key column and the real column
                    ' number. This gives back the original cell text that ShowData replaced.
                    Dim rid As String = grdDetail.Text(e.RowIndex, LS(196772))
                    Dim cid As String = grdDetail.RealColumnIndex(e.ColumnIndex)
                    If m_hLinkNo.ContainsKey(rid + LS(196812) + cid) Then
                        If m_hLinkNo(rid + LS(196818) + cid) IsNot Nothing Then
                            filemd = m_hLinkNo(rid + LS(196824) + cid)
                        End If

                    End If
                End If
            Else
                ' For a picture cell, the displayed cell text itself is the value passed on.
                If style = CESEnum_PicOrLink.EPic Then
                    filemd = grdDetail.Text(e.RowIndex, grdDetail.RealColumnIndex(e.ColumnIndex))
                End If
            End If

            If filemd <> "" Then
                filemd5 = g_oEMnew.picToLocal(filemd, style)
                ' An error from picToLocal is reported, but the code still goes on with whatever
                ' string it returned.
                If g_oEMnew.ErrNumber <> 0 Then ErrorControl.EchoError(g_oEMnew.ErrNumber, g_oEMnew.ErrDescription, "", True, 0)

                If filemd5 <> "" Then
                    ' Multi-file results open in a file-list form. Picking a file to open shells
                    ' it, and any other selection is raised as CellEnter with the file key, so the
                    ' host can react to it.
                    If style = CESEnum_PicOrLink.EMultiLink Then
                        Dim frm As New frmRun_PopFiles
                        AddHandler frm.FileSelected, Sub(ByVal arg As KeyValuePair(Of String, Boolean))
                                                         If arg.Value Then
                                                             '打开附件
                                                             ShellExecute(0, LS(354002), arg.Key, Nothing, Nothing, 1)
                                                         Else
                                                             '提供给外部使用，当点击了文件名，可以获取md5号
                                                             RaiseEvent CellEnter(e.RowIndex, e.ColumnIndex, arg.Key, CESEnum_PicOrLink.EMultiLink)
                                                         End If
                                                     End Sub
                        frm.ShowAndReturn(filemd5, "", "", False, False)


                    Else
                        ' nShowCmd 1 shows the opened window in its normal size.
                        ShellExecute(0, LS(196830), filemd5, Nothing, Nothing, 1)
                    End If

                End If

            End If

            ' A field-link column raises OpenLinkCase even when no file was opened, passing the
            ' whole field-link spec for the host to read.
            If hadJump Then
                RaiseEvent OpenLinkCase(e.RowIndex, grdDetail.RealColumnIndex(e.ColumnIndex), m_sFldLinkCols)
            End If

        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads resource strings for the control whenever the grid's context menu is swapped, so the
    ''' new menu's texts are set as well.
    ''' </summary>
    Private Sub grdDetail_ContextMenuStripChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdDetail.ContextMenuStripChanged
        ResourceControl.LoadResStrings(Me, False)
    End Sub

    Private Sub grdDetail_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles grdDetail.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.C Then
            Dim str As String = grdDetail.Text
            System.Windows.Forms.Clipboard.SetText(str)
        End If
    End Sub

    ''' <summary>
    ''' Any click on a cell flips that row's check mark. This is the selection Statistic reads.
    ''' </summary>
    Private Sub grdDetail_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdDetail.CellClick
        If grdDetail.Checked(e.RowIndex) Then
            grdDetail.Checked(e.RowIndex) = False
        Else
            grdDetail.Checked(e.RowIndex) = True
        End If
        RaiseEvent CellContentClick()
    End Sub
    ''' <summary>
    ''' Works like the popup lookup but without multi-file or field-link handling. When the cell is
    ''' neither a picture nor a link, an empty value and the default style are raised.
    ''' </summary>
    Private Sub grdDetail_CellEnter(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdDetail.CellEnter
        '寻找链接类型
        Dim style As CESEnum_PicOrLink
        If InStr(1, LS(196842) + m_sPicCols + LS(196848), LS(196854) + CStr(grdDetail.RealColumnIndex(e.ColumnIndex)) + LS(196860)) > 0 Then
            style = CESEnum_PicOrLink.EPic
        End If
        If InStr(1, LS(196866) + m_sLinkCols + LS(196872), LS(196878) + CStr(grdDetail.RealColumnIndex(e.ColumnIndex)) + LS(196884)) > 0 Then
            style = CESEnum_PicOrLink.ELink

        End If
        Dim filemd As String = ""

        Dim rid As String, cid As String
        If style = CESEnum_PicOrLink.ELink Then
            Dim idx As Integer = PubFunc.ItemExistsIndex(CStr(grdDetail.RealColumnIndex(e.ColumnIndex)), m_sLinkCols, ",")
            If m_arrLinkNos IsNot Nothing AndAlso idx <> -1 Then
                rid = grdDetail.Text(e.RowIndex, LS(196890))
                cid = grdDetail.RealColumnIndex(e.ColumnIndex)
                If m_hLinkNo.ContainsKey(rid + LS(196930) + cid) Then
                    If m_hLinkNo(rid + LS(196936) + cid) IsNot Nothing Then
                        filemd = m_hLinkNo(rid + LS(196942) + cid)
                    End If
                End If
            End If
        ElseIf style = CESEnum_PicOrLink.EPic Then
            filemd = grdDetail.Text(e.RowIndex, grdDetail.RealColumnIndex(e.ColumnIndex))
        End If
        RaiseEvent CellEnter(e.RowIndex, e.ColumnIndex, filemd, style)
    End Sub

    Dim m_sPicCols, m_sLinkCols, m_sMultiFileCols As String
    Dim m_arrLinkNos As String(,)
    Dim m_sFldLinkCols As String
    Dim m_iRcIdColIdx As Integer '主键列索引
    Dim m_iRnColIdx As Integer '行号列索引
    ''' <summary>
    ''' A right-click shows the header menu at the cursor. Items are toggled by frozen state: a
    ''' frozen column hides one item and shows another. For other columns, the item at LS(197030) is
    ''' shown only if some column from 0 up to the clicked one is frozen.
    ''' </summary>
    Private Sub grdDetail_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles grdDetail.ColumnHeaderMouseClick
        Try
            If e.Button <> Windows.Forms.MouseButtons.Right OrElse Me.m_oPopGridHeader Is Nothing Then
                Exit Sub
            End If
            Me.m_oPopGridHeader.Show(Control.MousePosition.X, Control.MousePosition.Y)
            If grdDetail.Columns(e.ColumnIndex).Frozen = True Then
                Me.m_oPopGridHeader.Items(LS(196948)).Visible = False
                Me.m_oPopGridHeader.Items(LS(196974)).Visible = True
            Else
                Me.m_oPopGridHeader.Items(LS(197004)).Visible = True
                Dim prvFrozenOpen As Boolean = False
                For i As Integer = 0 To e.ColumnIndex
                    If Me.grdDetail.Columns(i).Frozen = True Then
                        prvFrozenOpen = True
                        Exit For
                    End If
                Next
                Me.m_oPopGridHeader.Items(LS(197030)).Visible = prvFrozenOpen
            End If
            ' The grid and the clicked column index are left in the Tag properties, for whichever
            ' code handles the menu items.
            Me.m_oPopGridHeader.Tag = Me.grdDetail
            Me.grdDetail.Tag = e.ColumnIndex
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    Dim m_iState1Idx As Integer = -1
    Dim m_iHaveReadIdx As Integer = -1
    ''' <summary>
    ''' Maps "row GUID + separator + column number" to a link cell's original text. ShowData clears
    ''' and refills it.
    ''' </summary>
    Dim m_hLinkNo As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Draws at most one marker per row. A matching state value draws the first image of imageList1
    ''' and returns, so a read dot is not drawn on that row as well.
    ''' </summary>
    Private Sub grdDetail_RowPostPaint(ByVal sender As Object, ByVal e As DataGridViewRowPostPaintEventArgs) Handles grdDetail.RowPostPaint
        Dim stateStr As String = ""

        If m_iState1Idx <> -1 Then
            stateStr = Convert.ToString(dataGrid.Rows(e.RowIndex).Cells(m_iState1Idx).Value)
            If stateStr = LS(197060) Then
                Dim curImgToDraw As Image = imageList1.Images(0)
                e.Graphics.DrawImage(curImgToDraw, e.RowBounds.Left + 2, e.RowBounds.Top)
                Return
            End If
        End If

        Dim haveReadStr As String = ""
        If m_iHaveReadIdx <> -1 Then
            haveReadStr = Convert.ToString(dataGrid.Rows(e.RowIndex).Cells(m_iHaveReadIdx).Value)
            If haveReadStr = LS(197066) Then
                Using _brush As New SolidBrush(System.Drawing.Color.Blue)

                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                ' The dot is 6 × 6 at x + 12 and is centred vertically; for example, a row of
                ' height 22 gives top + 8, spanning 8 to 14.
                e.Graphics.FillEllipse(_brush, New Rectangle(New Point(e.RowBounds.Left + 12, e.RowBounds.Top + e.RowBounds.Height / 2 - 3), New Size(6, 6)))
                End Using
                Return
            End If
        End If
    End Sub


    '设置过滤按钮按下事件
    Private Sub PageFilter_Click(ByVal checked As Boolean, ByVal pageIndex As Integer, ByVal pageSize As Integer) Handles pgDetail.PageFilterChecked
        ' Forwards the filter toggle with the current page and the grid's sort, just like page
        ' changes.
        RaiseEvent PageFilterClick(checked, pageIndex, pageSize, Me.dataGrid.SortName, Me.dataGrid.SortMode)
    End Sub

    ''' <summary>
    ''' Binds the ANSI entry point of the shell32 ShellExecute function, used to open files resolved
    ''' by the popup.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
End Class
