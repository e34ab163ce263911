' Shows the current user's completed work items in a paged, sortable main grid (dbGrid1) and, for
' the selected row, builds one dynamically created grid per detail table inside panelMain.
' setDbGrid is the central routine: it loads the table set into m_oTabsNew, queries either the
' work-item repository (tid 0) or the table data source, and passes the recordset to showGridNew,
' then calls adjustMenu, BindPic and newDetailTable. Paging, sorting and column positions are kept
' in ViewState (CurrentPageIndex, PageCount, sort<gridId>, PageIndex_<tabId>,
' PageFilterChecked_<tabId>, thisColIndex), while tid, repref and DataCond come from Session.
' Picture and link cells are recorded in m_arrPicN and m_arrLinkN under "tabId-row-fieldNo" keys
' and become clickable HyperLinks after binding. On postbacks, Page_Load recreates the dynamic
' detail controls so their events can be raised, and Page_LoadComplete rebinds only if no event
' handler has already called setDbGrid.
Imports System.Collections.Generic
Imports System.Text
Imports System.Data.SqlClient
Imports CLTaskDA
Imports System.Data
Imports System.Xml
Imports System.Web.UI.WebControls
Imports ESBasic.Helpers
Imports ESBasic
Imports ESSearchResult
Imports CLDBCommon
Imports CLCodeDA
Imports ESDb
Imports CLDoWiDA
Imports ESWeb10.ESWeb10.inc
Imports CLDefineDA
Imports CLCaseDA

Namespace ESWeb10.ESWeb10
Partial Public Class Appfunc_haveDone
    Inherits ESBasePage
    ''' <summary>
    ''' Return address passed to main.aspx and dataCond.aspx so they can navigate back to this page;
    ''' Page_Load sets it on every request.
    ''' </summary>
    Dim aepUrl As String
    ''' <summary>
    ''' Sort field and direction, parsed by publicCls.getOrderInfo from a grid's sort ViewState
    ''' entry; newDetailTable overwrites both for each detail grid, so after a full bind they hold
    ''' the last detail grid's sort.
    ''' </summary>
    Dim msOrdByFld As String = ""
    Dim miOrdBy As Long = 0    '文件名排序的参数 
    ''' <summary>
    ''' From the "noCopy" setting; when it is 1, the open link in cell 2 opens main.aspx through
    ''' window.open instead of a plain href.
    ''' </summary>
    Dim miNoCopy As Integer = 0
    ''' <summary>
    ''' Longer cell text is cut to this many characters plus " ..." in grid_itemDataBound; a value
    ''' of 0 or less turns truncation off.
    ''' </summary>
    Dim mIMaxLen As Integer = 50
    ''' <summary>
    ''' True when the HeaderStyleWrap setting is 0; when it is False, header cells get a nowrap
    ''' attribute.
    ''' </summary>
    Dim mbStyleWrap As Boolean = False
    ''' <summary>
    ''' Number of fixed action columns (detail, proc, open, redo, undo, delete) ahead of the data
    ''' fields in dbGrid1, so field n from thisColIndex sits in cell n + 6; for example, a rcId
    ''' index of 3 is read from cell 9.
    ''' </summary>
    Private miFixCol As Integer = 6 '固定的几列 
    ''' <summary>
    ''' Table id taken from Session("tid"); 0 selects the work-item list path in setDbGrid, any
    ''' other value selects the table-data path with detail grids.
    ''' </summary>
    Private miTid As Integer = 0
    ''' <summary>
    ''' Maps each grid's lowercase ID to the largest byte length of a rendered row;
    ''' grid_itemDataBound raises it and publicCls.SetGridWrapOrNo reads it after DataBind.
    ''' </summary>
    Private m_hMaxCharCount As New Hashtable
    ''' <summary>
    ''' Hidden-column list of the grid that is binding at the moment; it is set just before each
    ''' DataBind so grid_itemDataBound can leave those columns out when it measures row width.
    ''' </summary>
    Private m_sHiddenCols As String = ""
    Public thisstyle As styleInfo
    '上面表鉴权实体列表
    Private m_oTabsNew As ESRtTables
    '主列index实体
    Private thisColIndex As colIndex
    '图片字段以","隔开 
    Private m_sPicCols As String
    ''' <summary>
    ''' Comma-separated link field names (aliases where set) of the main table, filled by
    ''' GetPicLinkColsInTables and matched against recordset field names.
    ''' </summary>
    Private m_sLinkCols As String
    '各个视图的 是图片的字段（以","隔开)
    Private m_arrPicCols() As String
    '各个视图的 是link的字段（以","隔开)
    Private m_arrLinkCols() As String
    ''' <summary>
    ''' Matrix indexed [row, nth link column of that row] that holds "linkNo|display" strings;
    ''' MakeLinkNosNew rebuilds it for each recordset, so showGridNew and newDetailTable read it
    ''' straight after building it.
    ''' </summary>
    Private m_arrLinkNos(,) As String = Nothing

    '保存第一个视图中图片栏位显示值
    Private m_arrPicN As New Hashtable
    '保存第一个视图中Link类型栏位linkNo
    Private m_arrLinkN As New Hashtable
    ''' <summary>
    ''' Page_LoadComplete reads this flag to decide whether the grids still need binding on a
    ''' postback.
    ''' </summary>
    Private m_bSetdbgridDone As Boolean = False 'SetDbGridNew 方法是否完成执行

#Region " Web 窗体设计器生成的代码 "

    '显示分页按钮
    Public Sub ShowButton()
        Me.btnGo.Visible = True
        ' CurrentPageIndex is zero-based while the label is one-based, so index 2 is shown as page
        ' 3; the text box mirrors the label for btnGo.
        Me.lblCurPage.Text = Me.ViewState("CurrentPageIndex") + 1
        Me.txtCurPage.Text = Me.lblCurPage.Text
        Me.lblPageNum.Text = CStr(Me.ViewState("PageCount"))
        ' On page 1 the first/previous buttons are swapped for their plain labels so they cannot
        ' be clicked.
        If CDbl(Me.lblCurPage.Text) = 1 Then
            Me.lblFirst.Visible = True
            Me.lblPre.Visible = True
            Me.btnFirst.Visible = False
            Me.btnPre.Visible = False
        Else
            Me.lblFirst.Visible = False
            Me.lblPre.Visible = False
            Me.btnFirst.Visible = True
            Me.btnPre.Visible = True
        End If
        ' The comparison is between label texts; with one page both button pairs are swapped for
        ' labels, and on page 3 of 3 only next/last are disabled.
        If Me.lblCurPage.Text = Me.lblPageNum.Text Then
            Me.btnNext.Visible = False
            Me.btnLast.Visible = False
            Me.lblNext.Visible = True
            Me.lblLast.Visible = True
        Else
            Me.btnNext.Visible = True
            Me.btnLast.Visible = True
            Me.lblNext.Visible = False
            Me.lblLast.Visible = False
        End If
    End Sub
    '排序按钮
    Public Sub dataGridSort(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        ' Sort state is "field asc" or "field desc" and is kept per grid under "sort" plus the
        ' grid ID, for example "sortdbGrid1" or "sortdbGrid12" for a detail grid.
        Dim sSortState As String
        Dim sSortExtend As String
        'sSortState = table asc/desc
        sSortState = Me.ViewState("sort" & sender.id) '保存在VIEWSTATE中，各Grid独立排序 
        ' An empty state (Page_Load and newDetailTable set it to "") has no direction, so the
        ' first click sorts ascending.
        If (sSortState.ToLower.IndexOf(" desc") = -1 And sSortState.ToLower.IndexOf(" asc") = -1) Then
            sSortExtend = " asc"
        Else
            ' The current sort field is the text before the first space in the stored state.
            sSortExtend = sSortState.Substring(0, sSortState.IndexOf(" "))
            ' Clicking the same field again flips the direction: "Name asc" becomes "Name desc"
            ' when Name is clicked, while clicking Age gives "Age asc".
            If sSortExtend = e.SortExpression Then
                If sSortState.ToLower.IndexOf(" asc") = -1 Then
                    sSortExtend = " asc"
                Else
                    sSortExtend = " desc"
                End If
            Else
                sSortExtend = " asc"
            End If
        End If
        Me.ViewState("sort" & sender.id) = e.SortExpression & sSortExtend
        ' A full rebind follows, which rebuilds the main grid and every detail grid; each reads
        ' its own sort key.
        setDbGrid()
    End Sub
    '执行跳转按钮 
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' Non-numeric input falls back to page 1.
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If

        ' The typed page is clamped to 1..PageCount through late-bound comparison against the
        ' ViewState value; with PageCount 4, "9" becomes 4 and "0" becomes 1.
        If txtCurPage.Text > Me.ViewState("PageCount") Then
            txtCurPage.Text = Me.ViewState("PageCount")
        ElseIf txtCurPage.Text < 1 Then
            txtCurPage.Text = 1
        End If

        ' Stored zero-based, so typing 4 gives CurrentPageIndex 3.
        Me.ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
        setDbGrid()
    End Sub
    '分页按钮 , 行动的控制方法，在页面控件中声明"首页、下一页....等按钮" 
    Public Sub PageChange(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' The command argument comes from the first/pre/next/last buttons declared in the page;
        ' the new page is derived from the label text, and showGridNew pulls an index past
        ' PageCount back to the last page.
        Select Case e.CommandArgument.ToString.ToLower
            Case "first"
                Me.lblCurPage.Text = 1
            Case "pre"
                Me.lblCurPage.Text = CDbl(Me.lblCurPage.Text) - 1
            Case "next"
                Me.lblCurPage.Text = CDbl(Me.lblCurPage.Text) + 1
            Case "last"
                Me.lblCurPage.Text = CStr(Me.ViewState("PageCount"))
        End Select
        ' The one-based label value is stored as the zero-based index that setDbGrid passes (+1)
        ' to the queries.
        Me.ViewState("CurrentPageIndex") = CDbl(Me.lblCurPage.Text) - 1
        setDbGrid()
    End Sub
    '恢复主列索引
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Copies the column-position map from ViewState when present; Page_Load and
        ' dbGrid1_ItemCommand copy it again before use.
        If Me.ViewState("thisColIndex") Is Nothing = False Then
            thisColIndex = Me.ViewState("thisColIndex")
        End If
    End Sub
    '页面加载的动作
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set on every request because dbGrid1_ItemCommand and btnGotoCond_Click build redirect
        ' URLs from it.
        aepUrl = "../Appfunc/haveDone.aspx"
        ' Without the connection held in Session nothing can be queried, so an error is reported
        ' and loading stops; the page is still data-bound so its resource texts render.
        If Session("conn") Is Nothing Then 'session 丢失
            errWindow.errDebug(Me, 3859, Me.mRm.GetString("S00272"), True)
            If Me.mRm Is Nothing = False Then
                Me.Page.DataBind()
            End If
            Exit Sub
        End If
        ' Display settings are read on every request because grid_itemDataBound and
        ' dbGrid1_ItemDataBound run again on postback rebinds.
        miNoCopy = WebPubFunc.GetSettings("noCopy", 0)
        mIMaxLen = WebPubFunc.GetSettings("dataMaxLen", 50)
        mbStyleWrap = (WebPubFunc.GetSettings("HeaderStyleWrap", 0) = 0)
        ' The style structure supplies page size, colours, font sizes and wrap flags used
        ' throughout binding.
        Me.thisstyle = Session("GridStyleStructure")
        If Not Me.IsPostBack Then '第一次执行页面时 
            '向页面声明text 
            If Me.mRm Is Nothing = False Then
                Me.Page.DataBind()
            End If
            '初始化页面中的icontrol对象
            Me.ViewState("CurrentPageIndex") = 0
            ' "1" in ifHasCond marks a return from a condition page; tid and repref already in
            ' Session are kept then, and DataCond keeps its value.
            Me.ViewState("ifHasCond") = Request.QueryString("ifHasCond")
            ' Without conditions, tid and repref come from the query string, defaulting to "0"
            ' (main list) and "" respectively.
            If Me.ViewState("ifHasCond") = "" Then
                If Not Request.QueryString("tid") Is Nothing Then
                    Session("tid") = Request.QueryString("tid") '记住即将要显示的表，因为要区分menu是显示视图还是表
                Else
                    Session("tid") = "0" '记住即将要显示的表，只是默认主表
                End If
                If Not Request.QueryString("repref") Is Nothing Then '写视图 ，主要是根据标记值
                    Session("repref") = Request.QueryString("repref")
                Else
                    Session("repref") = "" '表明此时为主表，即sysTables的
                End If
            End If
            publicCls.SaveGrpFilterToSession(Me, Request)
            ' Any earlier condition is dropped unless this request was opened with ifHasCond=1.
            If Me.ViewState("ifHasCond") <> "1" Then
                Session("DataCond") = ""
            End If
            ' The main grid's sort state starts as an empty string so getOrderInfo and
            ' dataGridSort always receive a string.
            Me.ViewState("sortdbGrid1") = ""
            ' The detail-pager checkbox is restored from the "detailpager" cookie; a missing
            ' cookie counts as "1", so it starts checked.
            cbxDetailPager.Checked = WebPubFunc.GetCookie(Request, "detailpager", "val", "1") = "1"
            cbxDetailPager.Text = mRm.GetString("S58554")
            setDbGrid() '执行方法  
        Else '非第一次执行页面时  
            ' On postback the column-position map is restored first, because adjustMenu and the
            ' detail rebuild read cells by thisColIndex plus miFixCol.
            Me.thisColIndex = Me.ViewState("thisColIndex")
            ' adjustMenu runs again on the grid rebuilt from view state, so its dynamically added
            ' admin delete/stop LinkButtons exist again before postback events are raised.
            adjustMenu()
            ' The posted name of the control that raised the postback decides whether the detail
            ' grids are rebuilt here.
            Dim ctrlName As String = Me.Request(Me.postEventSourceID)
            ' Events from inside dbGrid1 (names prefixed "dbGrid1$") lead to setDbGrid, which
            ' rebuilds the detail grids itself; any other event, such as a detail sort or pager
            ' click, needs those grids recreated now so it can be raised.
            If ctrlName Is Nothing OrElse Not ctrlName.StartsWith("dbGrid1$") Then
                AddDetailTabControls()
            End If
        End If
    End Sub
    '设置绑定dbgrid，主执行方法 
    Public Sub setDbGrid()
        Dim PageCount As Integer
        Dim resultCount As Integer
        Dim hiddenCols As String = ""
        Dim rowCount As Integer
        Dim i, j, k As Integer
        Dim TabNo As Integer = 0
        Dim MyrsNew As IESRecordset
        Dim MyrsNewXml As IESRecordset
        Dim MyTabNewXml As ESRtTable

        ' The picture and link maps are keyed by row index, so entries from the previous bind must
        ' go before new rows reuse the same keys.
        m_arrLinkN.Clear()
        m_arrPicN.Clear()

        ' Set at the start so Page_LoadComplete does not bind a second time, even when this method
        ' leaves early through returnPoint.
        m_bSetdbgridDone = True  '已执行setdbgridnew

        ' Parses the main grid's "field asc|desc" state into msOrdByFld and miOrdBy for the query
        ' below.
        publicCls.getOrderInfo(Me.ViewState("sortdbGrid1"), msOrdByFld, miOrdBy)

        If Not Session("tid") Is Nothing Then
            miTid = Session("tid")
        End If

        '新获取表结构的方式 
        Dim tmpRepref As String = ""
        tmpRepref = Session("repref")
        ' Loads the table set: item 0 is the main table and items 1 onward are detail tables; if
        ' loading fails, the grid is hidden with zero records through returnPoint.
        If Not ESVbPub.GetTabs_new_(Me, m_oTabsNew, thisConn, tmpRepref, miTid) Then
            GoTo returnPoint
        End If

        ' The detail button column stays hidden unless the table-data path finds detail tables
        ' below.
        dbGrid1.Columns(0).Visible = False
        ' The style's page size is sent as the number of rows per page; when the query leaves
        ' rowCount at 0, showGrid falls back to the recordset's own rowCount.
        resultCount = thisstyle.pageSize
        rowCount = 0
        Dim orderField As String
        ' Table id 0 lists work items in the done state for the logged-in user through the
        ' work-item repository.
        If miTid = 0 Then
            Dim ShowField As String = ESVbPub.GetShowField(Me, thisConn, "works")
            Dim comfilter As String = publicCls.getComFilter(thisConn, Me)

            ' 仅有一个领用未知的客户时，不显示已处理列表，因为会触发有人领用的邮件。
            If comfilter = "no" Then
                Return
            End If
            '主表 haveDone
            Dim oWorkItems As New cWorkItemRepo
            oWorkItems.Connect(thisConn.m_stateForEsCore3, "", "")
            ' The page number is sent one-based, together with the search-box filter, the user's
            ' replacer id and the session banner id.
            MyrsNew = oWorkItems.GetList(thisConn.m_stateForEsCore3.loginInfo.userId, CESEnum_wiState.wiDone, _
                                     rowCount, msOrdByFld, resultCount, Me.ViewState("CurrentPageIndex") + 1, _
                                     ShowField, miOrdBy, comfilter, EsPubFunc.GetFilter(txtSearch.Text), thisConn.replacerId, Session("bannerId"), tmpRepref, Nothing)
            ' A repository error is shown with vbObjectError subtracted from its number, and the
            ' grid is cleared through returnPoint.
            If oWorkItems.ErrNumber <> 0 Then
                errWindow.errDebug(Me, oWorkItems.ErrNumber - vbObjectError, oWorkItems.ErrDescription, True)
                GoTo returnPoint
            Else
                ' A non-empty result goes to showGrid; an empty one falls through to returnPoint
                ' and shows zero records.
                If Not MyrsNew.eof Then
                    GoTo showGrid
                End If
            End If
            GoTo returnPoint
        Else '子表 haveDone
            Dim thisShowField As String

            Dim filters As String = "" 'haveDone.aspx 分页不显示过滤条件的描述
            If Me.ViewState("ifHasCond") = "1" Then
                filters = m_oTabsNew.ReplaceFilterFlds(Session("DataCond"), False)
            End If

            '查询指定表的数据 
            thisShowField = ESVbPub.GetShowField(Me, thisConn, "work")
            Dim comFilterXml As String = publicCls.getComFilterXml(thisConn, Me)

            ' 仅有一个领用未知的客户时，不显示已处理列表，因为会触发有人领用的邮件。
            If comFilterXml = "no" Then
                Return
            End If

            ' Item 0 is the base table whose name and data drive the main grid.
            MyTabNewXml = m_oTabsNew.Item(0)
            Dim BasetName As String = m_oTabsNew.Item(0).Name
            Dim data As New cGetData
            data.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

            ' Returns one page of done rows for the base table, using the current sort and the
            ' page number one-based.
            MyrsNewXml = data.GetData_done(tmpRepref, m_oTabsNew, _
                                  BasetName, miTid, rowCount, hiddenCols, resultCount, _
                                  Me.ViewState("CurrentPageIndex") + 1, _
                                  thisConn.m_stateForEsCore3.loginInfo.userId, _
                                  comFilterXml, Session("DataCond"), thisShowField, EsPubFunc.GetFilter(txtSearch.Text), msOrdByFld, miOrdBy, "")
            ' Nothing signals a query failure, reported with the data object's error number and
            ' description.
            If MyrsNewXml Is Nothing Then
                errWindow.errDebug(Me, data.ErrNumber, data.ErrDescription, True)
                GoTo returnPoint
            End If

            ' An empty result is dropped and shown as zero records.
            If MyrsNewXml.eof Then
                MyrsNewXml = Nothing
                GoTo returnPoint
            Else
                '-----如果记录不为空，显示--------
                If m_oTabsNew.Count > 1 Then
                    ' The detail button column appears only when detail tables exist to be driven
                    ' by the selected row.
                    dbGrid1.Columns(0).Visible = True
                End If
                '-----------------------------
            End If
        End If

showGrid:

        ' returnPoint may have hidden the grid during an earlier bind, so it is made visible again
        ' whenever there is data.
        If dbGrid1.Visible = False Then dbGrid1.Visible = True
        If miTid = 0 Then
            ' The total row count drives PageCount inside showGridNew; a zero total from the query
            ' is replaced by the recordset's count.
            If rowCount = 0 Then rowCount = MyrsNew.rowCount
            showGridNew(dbGrid1, MyrsNew, hiddenCols, rowCount)
        Else
            If rowCount = 0 Then rowCount = MyrsNewXml.rowCount
            showGridNew(dbGrid1, MyrsNewXml, hiddenCols, rowCount)
        End If

        ' adjustMenu and BindPic run after binding because both work on the cells the DataGrid has
        ' just created.
        adjustMenu() '调整菜单
        '检查是否有图片，有的话，则在该单元格上显示图片
        BindPic()

        '-------------显示明细表数据

        If panelMain.Controls.Count > 0 Then panelMain.Controls.Clear()

        If m_oTabsNew.Count <= 1 Then Exit Sub
        If miTid <> 0 AndAlso m_oTabsNew.Count > 1 Then
            '为每一个能显示的明细表产生面板，并显示对应的列表           
            For i = 1 To m_oTabsNew.Count - 1
                MyTabNewXml = m_oTabsNew.Item(i)
                newDetailTable(MyTabNewXml, dbGrid1.SelectedItem.Cells(thisColIndex.rcId + miFixCol).Text, _
                               dbGrid1.SelectedItem.Cells(thisColIndex.wiId + miFixCol).Text, CESEnum_wiState.wiDone, CInt(dbGrid1.SelectedItem.Cells(thisColIndex.state1 + miFixCol).Text), i - 1)
            Next
        End If

        ' The detail-pager checkbox is shown only when at least one detail grid was actually
        ' built.
        If Not dbGrid1.Visible OrElse m_oTabsNew.Count <= 1 OrElse panelMain.Controls.Count = 0 Then
            cbxDetailPager.Visible = False
        Else
            cbxDetailPager.Visible = True
        End If
        Exit Sub
' Common exit for errors and empty results: it hides the grid, shows zero records on a single page
' and clears the detail panel.
returnPoint:
        dbGrid1.Visible = False
        lblRecordNum.Text = 0
        Me.ViewState("PageCount") = 1
        Me.ViewState("CurrentPageIndex") = 0
        ShowButton()
        '-----------------
        If panelMain.Controls.Count > 0 Then panelMain.Controls.Clear()
    End Sub

    '回发时为明细表重新生成控件
    Private Sub AddDetailTabControls()
        Dim myTab As ESRtTable
        Dim i As Integer
        Dim rt As Boolean
        Dim tmpRepref As String
        ' If setDbGrid already filled the panel during this request, rebuilding would duplicate
        ' the detail controls.
        If panelMain.Controls.Count > 0 Then Return '非第一次加载或排序页面时，不像明细表绑定控件

        ' Detail grids depend on the selected main row; with none there is nothing to rebuild.
        If dbGrid1.SelectedItem Is Nothing Then Exit Sub
        If Not Session("tid") Is Nothing Then
            miTid = Session("tid")
        End If
        tmpRepref = ""
        tmpRepref = Session("repref")
        ' m_oTabsNew is not kept across requests, so on a plain postback it is loaded again with
        ' the same tid and repref that setDbGrid uses.
        If m_oTabsNew Is Nothing Then
            If Not ESVbPub.GetTabs_new_(Me, m_oTabsNew, thisConn, tmpRepref, miTid) Then Exit Sub
        End If

        If m_oTabsNew.Count <= 1 Then
            Exit Sub
        End If
        '为每一个能显示的明细表产生面板，并显示对应的列表           
        If miTid <> 0 And m_oTabsNew.Count > 1 Then
            For i = 1 To m_oTabsNew.Count - 1
                myTab = m_oTabsNew.Item(i)
                newDetailTable(myTab, dbGrid1.SelectedItem.Cells(thisColIndex.rcId + miFixCol).Text, _
                               dbGrid1.SelectedItem.Cells(thisColIndex.wiId + miFixCol).Text, CESEnum_wiState.wiDone, CInt(dbGrid1.SelectedItem.Cells(thisColIndex.state1 + miFixCol).Text), i - 1)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Per data row, decides which of the proc, open, redo and delete buttons remain, inserts admin
    ''' delete/stop buttons, then shows only the columns where at least one row kept its button.
    ''' </summary>
    Public Sub adjustMenu()
        Dim setOpen As Boolean
        Dim setDelete As Boolean
        Dim setRedo As Boolean
        Dim setproc As Boolean
        Dim i As Integer
        Dim stRow As TableRow
        Dim linkbt As LinkButton

        Dim lockState As Integer = -1
        Dim showRedo As Boolean = False
        Dim showSetOpen As Boolean = False
        Dim showdelete As Boolean = False
        Dim showproc As Boolean = False

        Dim delState As Object = -1
        Dim canDel As Boolean
        Dim isAdminDo As Boolean
        Dim showAdminDel As Boolean
        Dim hasWiId As Boolean

        ' Index of the last cell, which holds the admin delete column; it stays 0 unless the list
        ' has a wiId column and the user is a process admin.
        Dim iCol As Integer  '有几列是不可见的
        ' With no rows there is nothing to adjust, and column visibility is left as it was.
        If dbGrid1.Items.Count = 0 Then Return
        ' Walks the rows of the grid's inner table, which also holds header and footer rows; only
        ' item, alternating and selected rows are adjusted.
        For Each stRow In dbGrid1.Controls(0).Controls
            ' When showGridNew has appended the admin columns, the last two cells of each row are
            ' stopProc and delProc.
            If Me.thisColIndex.wiId > 0 And thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin = True Then
                iCol = stRow.Cells.Count - 1
            End If
            If CType(stRow, DataGridItem).ItemType = ListItemType.Item Or CType(stRow, DataGridItem).ItemType = ListItemType.AlternatingItem Or _
               CType(stRow, DataGridItem).ItemType = ListItemType.SelectedItem Then
                '管理员删除时
                setproc = False
                setOpen = False
                setRedo = False
                setDelete = False
                ' Lock and delete states come from hidden data cells located through thisColIndex
                ' plus miFixCol.
                lockState = stRow.Cells(thisColIndex.lockState + miFixCol).Text
                delState = stRow.Cells(thisColIndex.lockDeleteState + miFixCol).Text

                ' Empty grid cells render as "&nbsp;", so both forms mean the row has no work
                ' item.
                hasWiId = Not (stRow.Cells(thisColIndex.wiId + miFixCol).Text = "" OrElse stRow.Cells(thisColIndex.wiId + miFixCol).Text = "&nbsp;")
                ' Rows are actionable only for lock states 0, 3 or 4 with delete state 0; for
                ' example lockState 3 with delState 0 gives canDel True, while lockState 1 gives
                ' False.
                isAdminDo = (lockState = 0 OrElse lockState = 3 OrElse lockState = 4)
                canDel = (isAdminDo And delState = 0)
                ' The process link needs a work item and a canWatchWfProc cell equal to 1.
                setproc = hasWiId AndAlso stRow.Cells(thisColIndex.canWatchWfProc + miFixCol).Text = 1

                ' A row without a work item can only be deleted, and only when its CanDelete cell
                ' is non-zero.
                If hasWiId = False Then
                    '没有wiid 
                    If canDel Then '可以删除或恢复操作
                        setDelete = (stRow.Cells(thisColIndex.CanDelete + miFixCol).Text <> 0)
                    End If
                ElseIf hasWiId = True Then
                    ' With a work item, the open and redo buttons stay; delete also needs isFirst
                    ' "2", CanDelete 1 and lstFiller equal to the logged-in user id.
                    If canDel Then
                        setOpen = True
                        setRedo = True

                        '撤回、删除
                        If stRow.Cells(thisColIndex.isFirst + miFixCol).Text = "2" AndAlso _
                              stRow.Cells(thisColIndex.CanDelete + miFixCol).Text = 1 AndAlso _
                              stRow.Cells(thisColIndex.lstFiller + miFixCol).Text = thisConn.m_stateForEsCore3.loginInfo.userId Then
                            setDelete = True
                        End If
                    End If
                End If
                '管理员删除
                showAdminDel = hasWiId And thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin
                ' Process admins get admin delete and stop buttons in the last two cells; the ids
                ' carry the item index, and the command names are handled in dbGrid1_ItemCommand.
                If showAdminDel Then
                    If canDel Then
                        '设置删除：管理员删除
                        Dim lDel1 As New LinkButton
                        lDel1.Attributes.Add("id", "delProc" & CType(stRow, DataGridItem).ItemIndex.ToString)
                        lDel1.Text = mRm.GetString("S00307")
                        lDel1.CommandName = "delProc"
                        lDel1.Attributes.Add("onclick", "javascript:return confirm(""" & mRm.GetString("S00306") & """)")
                        With stRow.Cells(iCol)
                            .Controls.Clear()
                            .Controls.Add(lDel1)
                        End With
                        With stRow.Cells(iCol)
                            .Controls.Clear()
                            .Controls.Add(lDel1)
                        End With

                        ' The stop button goes into the cell before the admin delete cell,
                        ' matching the order in which showGridNew appends stopProc and delProc.
                        Dim lblStop As New LinkButton
                        lblStop.Attributes.Add("id", "stopProc" & CType(stRow, DataGridItem).ItemIndex.ToString)
                        lblStop.Text = mRm.GetString("S58508")
                        lblStop.CommandName = "stopProc"
                        lblStop.Attributes.Add("onclick", "javascript:return confirm(""" & mRm.GetString("S58509") & """)")
                        With stRow.Cells(iCol - 1)
                            .Controls.Clear()
                            .Controls.Add(lblStop)
                        End With
                    End If
                End If

                ' Both admin cells are hidden with display:none whenever they exist.
                If iCol > 0 Then '隐藏列
                    stRow.Cells(iCol).Style.Add("display", "none")
                    stRow.Cells(iCol - 1).Style.Add("display", "none")
                End If

                ' Cells 1, 3, 4 and 5 hold the buttons whose ids grid_itemDataBound sets to proc,
                ' reDo, unDo and delete; a button not allowed for the row is removed from its
                ' cell.
                If setproc = False Then
                    stRow.Cells(1).Controls.Clear()
                Else
                    showproc = True
                End If
                If setOpen = False Then
                    stRow.Cells(3).Controls.Clear()
                Else
                    showSetOpen = True
                End If

                If setRedo = False Then
                    stRow.Cells(4).Controls.Clear()
                Else
                    showRedo = True
                End If
                If setDelete = False Then
                    stRow.Cells(5).Controls.Clear()
                Else
                    showdelete = True
                End If
            End If
        Next
        ' Each column is visible only if at least one row kept its button, so a page with no
        ' deletable row shows no delete column.
        dbGrid1.Columns(1).Visible = showproc
        dbGrid1.Columns(3).Visible = showSetOpen
        dbGrid1.Columns(4).Visible = showRedo
        dbGrid1.Columns(5).Visible = showdelete


    End Sub

    ''' <summary>
    ''' 当字段为图片或链接时，写入图片或链接
    ''' </summary>
    Private Sub BindPic()
        ' Turns main-grid picture and link cells into clickable HyperLinks, reading the maps that
        ' showGridNew filled during binding.
        Dim dr As DataGridItem
        Dim lnk As HyperLink
        Dim iCol As Integer
        For Each dr In dbGrid1.Items
            For iCol = 0 To dr.Cells.Count - 1
                If dr.ItemIndex > -1 Then
                    With dr.Cells(iCol)
                        ' The key is the grid ID without its "dbGrid" prefix, the item index and
                        ' the one-based field number; cell 8 of row 0 in dbGrid1 gives field 8 - 6
                        ' + 1 = 3 and key "1-0-3", the key showGridNew stores.
                        If m_arrLinkN(dbGrid1.ID.Substring(6) & "-" & dr.ItemIndex & "-" & CStr(iCol - miFixCol + 1)) Is Nothing = False Then '添加link链接
                            lnk = New HyperLink
                            lnk.Text = .Text
                            lnk.Style.Add("cursor", "pointer")
                            ' The link number is JavaScript-string encoded before going inside the
                            ' single-quoted GetLinkFile argument.
                            lnk.Attributes.Add("onclick", "javascript:GetLinkFile('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrLinkN(dbGrid1.ID.Substring(6) & "-" & dr.ItemIndex & "-" & CStr(iCol - miFixCol + 1)))) & "')")
                            .Controls.Clear()
                            .Controls.Add(lnk)
                        End If
                        ' The picture check runs after the link check, so a cell found in both
                        ' maps ends up as a picture link.
                        If m_arrPicN(dbGrid1.ID.Substring(6) & "-" & dr.ItemIndex & "-" & CStr(iCol - miFixCol + 1)) Is Nothing = False Then '添加至图片
                            lnk = New HyperLink
                            lnk.Text = .Text
                            lnk.Attributes.Add("onclick", "javascript:GetPic('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrPicN(dbGrid1.ID.Substring(6) & "-" & dr.ItemIndex & "-" & CStr(iCol - miFixCol + 1)))) & "')")
                            lnk.Style.Add("cursor", "pointer")
                            .Controls.Clear()
                            .Controls.Add(lnk)
                        End If
                    End With
                End If
            Next
        Next
    End Sub
    '生成grid数据显示，未引入缓存 
    ' 传入参数 g  ：  DataGrid控件
    '           rs ：  数据源数据集
    '           rowCount ： 记录总数
    Private Sub showGridNew(ByVal g As DataGrid, ByRef rs As IESRecordset, ByVal hiddenCols As String, ByVal rowCount As Integer)
        Dim hidCols As String = ""
        ' An empty recordset leaves the grid and the paging labels untouched.
        If rs.eof Then Exit Sub
        Dim i, j, k As Integer
        Dim hFmtCol As New Hashtable
        Dim iDigitCol As New List(Of Integer)
        Dim tabId As String
        ' Grid ID minus its six-character "dbGrid" prefix; for dbGrid1 this is "1", the first part
        ' of the picture and link keys.
        tabId = g.ID.Substring(6)
        Dim m_mhFmts As Hashtable
        Dim iCount As Integer
        Dim iRow As Integer
        Try
            ' Works out the hidden columns from the recordset; thisColIndex is stored right after
            ' so later postbacks can find rcId, wiId and state cells without querying again.
            hidCols = ESVbPub.GetHiddenColsNew(rs, thisColIndex, hiddenCols, True, rowCount)
            Me.ViewState("thisColIndex") = thisColIndex
            ' Display formats of the main table's fields, matched below by column name and applied
            ' by publicCls.CellFormat after binding.
            If m_oTabsNew.Count > 0 Then m_mhFmts = publicCls.GetFieldsDataFormat_new(m_oTabsNew.Item(0))
            Dim dt As DataTable = New DataTable
            Dim colName As String
            For i = 0 To rs.fieldCount - 1
                colName = rs.fieldName(i)
                dt.Columns.Add(colName)
                dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
                ' Date fields are typed DateTime so grid_itemDataBound can tell real dates from
                ' text through the DataItem type.
                If rs.fieldType(i) = ESDataTypes.ESdate Then
                    dt.Columns(dt.Columns.Count - 1).DataType = System.Type.GetType("System.DateTime")
                End If

                ' Numeric and decimal field indexes are collected so CellFormat can treat them as
                ' numbers.
                If rs.fieldType(i) = ESDataTypes.ESnumeric OrElse rs.fieldType(i) = ESDataTypes.ESdecimal Then
                    iDigitCol.Add(i)
                End If
                If Not m_mhFmts Is Nothing Then
                    If m_mhFmts.ContainsKey(colName) Then
                        hFmtCol.Add(i, m_mhFmts.Item(colName))
                    End If
                End If
                '-------
            Next
            ' With a wiId column, HyperLinkColumn 1 takes its address from the "_wiId" field, and
            ' process admins get two extra columns appended last, which adjustMenu fills with stop
            ' and delete buttons.
            If (Me.thisColIndex.wiId > 0) Then
                '添加连接到wiid的处理地址 
                Dim lnk As HyperLinkColumn
                lnk = g.Columns(1)
                lnk.DataNavigateUrlField = "_wiId"
                If thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin = True Then
                    dt.Columns.Add("stopProc") '停止流程处理列
                End If
                If thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin = True Then
                    dt.Columns.Add("delProc") '删除流程处理列
                End If

            End If

            ' Refreshes the picture and link field lists for every table before the positions are
            ' looked up.
            GetPicLinkColsInTables() '获取各个表中的图片字段 

            Dim LinkColPos As String = ""
            Dim PicColPos As String = ""
            ' Positions are stored as one-based field numbers; with fields Title, Photo and Doc,
            ' where Photo is a picture and Doc a link, PicColPos becomes "2" and LinkColPos "3".
            If Not m_sPicCols = "" Or Not m_sLinkCols = "" Then
                '找到有图片字段的列号 
                For j = 0 To rs.fieldCount - 1
                    If pubfunc.f_itemExists(rs.fieldName(j), m_sPicCols, ",") Then
                        Call pubfunc.f_appItemToList(CStr(j + 1), PicColPos, ",", True)
                    End If
                    If pubfunc.f_itemExists(rs.fieldName(j), m_sLinkCols, ",") Then
                        Call pubfunc.f_appItemToList(CStr(j + 1), LinkColPos, ",", True)
                    End If
                Next
            End If

            ' Builds the link matrix for this recordset; MakeLinkNosNew rewinds the recordset, so
            ' the row loop below starts at the first row.
            If m_oTabsNew.Count > 0 Then MakeLinkNosNew(rs, LinkColPos, m_oTabsNew.Item(0)) '生成linkNo的二维矩阵

            '分页 
            Dim pageSize As Integer
            Dim rowNum As Integer
            Dim pageCount As Integer
            Dim i1 As Integer
            Dim pageNo As Integer

            pageSize = thisstyle.pageSize

            lblRecordNum.Text = rowCount
            ' PageCount is ceil(total / pageSize) with a floor of 1: 45 rows at 20 per page give 3
            ' pages, and 0 rows give 1.
            Me.ViewState("PageCount") = System.Math.Max(1, System.Math.Ceiling(CDbl(lblRecordNum.Text) / pageSize))
            ' An index left over from a larger result is pulled back to the last page; the query
            ' has already run, so only the labels change.
            If ViewState("CurrentPageIndex") + 1 > Me.ViewState("PageCount") Then  '上一次的索引太大
                ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1
            End If

            i = 0 '行号
            k = 0 '记录集行号
            i1 = 0
            ' Each recordset row is copied into a DataTable row; k is the row number the DataGrid
            ' item will get, which BindPic uses as its ItemIndex.
            While Not rs.eof
                Dim dtrow As DataRow = dt.NewRow()
                For j = 0 To rs.fieldCount - 1
                    Dim column As Object = rs.fields(j)
                    If column Is Nothing Then
                        column = Convert.DBNull
                    End If
                    ' Non-empty strings have < and > escaped because cell text is written into the
                    ' page as HTML.
                    If rs.fieldType(j) = ESDataTypes.ESString AndAlso column IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(column) Then
                        column = column.Replace("<", "&lt;").Replace(">", "&gt;")
                    End If
                    ' i1 counts link columns within the row, matching the matrix's second index; a
                    ' matched cell shows the display part, and the link number is kept under its
                    ' key, so "L7|Contract" shows "Contract" and stores "L7".
                    If LinkColPos <> "" AndAlso pubfunc.f_itemExists(CStr(j + 1), LinkColPos, ",") Then
                        If Not IsDBNull(column) AndAlso Not String.IsNullOrEmpty(column) AndAlso m_arrLinkNos(k, i1) IsNot Nothing Then
                            column = m_arrLinkNos(k, i1).Split("|")(1)
                            m_arrLinkN.Add(tabId & "-" & k & "-" & CStr(j + 1), m_arrLinkNos(k, i1).Split("|")(0))
                        End If
                        i1 = i1 + 1
                    End If
                    ' Picture values are kept as they are under the same kind of key; BindPic
                    ' passes them to GetPic.
                    If Not IsDBNull(column) AndAlso Not String.IsNullOrEmpty(column) AndAlso Not String.IsNullOrEmpty(PicColPos) AndAlso pubfunc.f_itemExists(CStr(j + 1), PicColPos, ",") Then
                        m_arrPicN.Add(tabId & "-" & k & "-" & CStr(j + 1), column)
                    End If
                    dtrow(j) = column
                Next
                dt.Rows.Add(dtrow)
                rs.MoveNext()
                k = k + 1
                ' The per-row link-column counter restarts for every row.
                i1 = 0
                i = i + 1
            End While

            Dim dv As DataView = New DataView(dt)

            With g

                ' Columns 0 through 5 are the fixed action columns, given their captions from the
                ' resource strings; grid_itemDataBound later matches these same texts to assign
                ' button ids.
                Dim col As Integer = 2

                CType(.Columns(col - 2), ButtonColumn).Text = Me.mRm.GetString("S00086")
                CType(.Columns(col - 1), HyperLinkColumn).Text = Me.mRm.GetString("S00274")
                CType(.Columns(col), ButtonColumn).Text = Me.mRm.GetString("S00047")
                CType(.Columns(col + 1), ButtonColumn).Text = Me.mRm.GetString("S00089")
                CType(.Columns(col + 2), ButtonColumn).Text = Me.mRm.GetString("S00644")
                CType(.Columns(col + 3), ButtonColumn).Text = Me.mRm.GetString("S00087")

                publicCls.DataStyleSet(g, Me.thisstyle)

                .DataSource = dv
                .PageSize = pageSize
                ' grid_itemDataBound runs alongside dbGrid1_ItemDataBound for every item of this
                ' bind.
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                publicCls.InitMaxCharCount(m_hMaxCharCount, .ID)
                ' Set before DataBind because grid_itemDataBound reads it while measuring rows.
                m_sHiddenCols = hidCols

                .DataBind()

                ' By now the handler has recorded the widest row, which decides whether the grid
                ' wraps.
                publicCls.SetGridWrapOrNo(g, thisstyle, m_hMaxCharCount(.ID.ToLower))

                ' The sort icon in the header reflects the main grid's stored sort state.
                If .AllowSorting = True Then
                    '设置排序图标
                    publicCls.setGridHeaderText(g, ViewState("sortdbGrid1"))
                End If

                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
            End With  '设置grid的CSS属性 
        Catch ex As System.Xml.XmlException
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
            lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        End Try

        ' With turnflag "1", rows alternate between the two style colours by even and odd index.
        If thisstyle.turnflag = "1" Then
            '隔行变色
            iCount = g.Items.Count
            For iRow = 0 To iCount - 1
                If iRow Mod 2 = 0 Then
                    g.Items(iRow).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                Else
                    g.Items(iRow).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                End If
            Next
        End If
        publicCls.CellFormat(hFmtCol, g, iDigitCol)
        ShowButton()
        ' Row 0 is selected when nothing is selected, or when the old selection is past the end
        ' after a shorter page; setDbGrid reads the selected row's cells to build the detail
        ' grids.
        If g.SelectedIndex = -1 And g.Items.Count > 0 Then
            g.SelectedIndex = 0
        End If
        If g.SelectedIndex > g.Items.Count - 1 Then
            g.SelectedIndex = 0
        End If
        ' Hides the columns listed by GetHiddenColsNew.
        ESVbPub.setGridHiddenCols(g, hidCols, 0, False)
    End Sub


    ''' <summary>
    ''' 创建一个明细表的列表，并放置到面板中，涉及控件的动态创建 
    ''' </summary>
    ''' <param name="tab">当前表的ESTable对象</param>
    ''' <param name="rcId">主表id</param>
    ''' <param name="wiId">主表workItemId</param>
    ''' <param name="state">主表workItem状态</param>
    ''' <param name="idx">第一个idx个表</param>
    ''' <remarks></remarks>
    Public Sub newDetailTable(ByVal Tab As ESRtTable, ByVal rcId As String, ByVal wiId As String, _
                              ByVal state As CESEnum_wiState, ByVal state1 As CESEnum_wiState1, ByVal idx As Integer)
        Dim i As Integer
        Dim rowNum As Integer = 0
        Dim k As Integer = 0
        Dim i1 As Integer
        Dim nTotal As Integer
        Dim title As New Label
        title.ID = "lbl" & Tab.Id
        ' The title uses the table alias, or its name when the alias is empty.
        title.Text = "[ " & IIf(Tab.Alias <> "", Tab.Alias, Tab.Name) & " ]"
        title.Font.Bold = True
        title.Attributes.Add("align", "left")
        title.ForeColor = System.Drawing.Color.FromName("#FF9900")
        title.Style.Add("margin-left", "40px")
        panelMain.Controls.Add(title)
        Dim g As New DataGrid

        '加上如果未有sort的语句
        If Me.ViewState("sortdbGrid" & CStr(Tab.Id)) Is Nothing Then
            Me.ViewState("sortdbGrid" & CStr(Tab.Id)) = ""

        End If

        ' This overwrites the shared sort fields with this detail table's sort.
        publicCls.getOrderInfo(Me.ViewState("sortdbGrid" & CStr(Tab.Id)), msOrdByFld, miOrdBy)
        Dim text As String = ""

        Dim oRS As IESRecordset
        Dim data As New cGetData
        data.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)


        Dim PageSize As Integer = thisstyle.pageSize '详情主表分页时每页的记录数
        Dim PageIndex As Integer = 1 '详情主键分页所在的页数

        ' An unchecked pager sends page size 0, which requests every row; otherwise the stored
        ' page is used, defaulting to 1 when the entry is missing or not numeric.
        If Not cbxDetailPager.Checked Then
            '不分页
            PageSize = 0
        Else
            If Not Integer.TryParse(Me.ViewState("PageIndex_" & Tab.Id), PageIndex) Then
                PageIndex = 1
            End If
        End If

        ' The search-box filter applies to a detail table only when its pager's filter option is
        ' checked.
        If Me.ViewState("PageFilterChecked_" & Tab.Id) IsNot Nothing AndAlso Me.ViewState("PageFilterChecked_" & Tab.Id) = "1" Then
            '分页附加过滤条件
            oRS = data.GetData(Tab, nTotal, text, rcId, wiId, PageSize, PageIndex, msOrdByFld, miOrdBy, "", EsPubFunc.GetFilter(txtSearch.Text), "")
        Else
            '不分页过滤条件
            oRS = data.GetData(Tab, nTotal, text, rcId, wiId, PageSize, PageIndex, msOrdByFld, miOrdBy, "", "", "")
        End If

        ' A stored page past the end is reset to the last page and fetched again: 45 rows at 20
        ' per page with stored page 5 give page 3; with page size 0 the Double division yields
        ' Infinity or NaN, so the condition is false and no second query runs.
        If PageIndex > Math.Max(1, Math.Ceiling(nTotal / PageSize)) Then
            PageIndex = CInt(Math.Max(1, Math.Ceiling(nTotal / PageSize)))
            Me.ViewState("PageIndex_" & Tab.Id) = PageIndex
            ' text is cleared so the second query starts it empty.
            text = ""
            If Me.ViewState("PageFilterChecked_" & Tab.Id) IsNot Nothing AndAlso Me.ViewState("PageFilterChecked_" & Tab.Id) = "1" Then
                oRS = data.GetData(Tab, nTotal, text, rcId, wiId, PageSize, PageIndex, msOrdByFld, miOrdBy, "", EsPubFunc.GetFilter(txtSearch.Text), "")
            Else
                oRS = data.GetData(Tab, nTotal, text, rcId, wiId, PageSize, PageIndex, msOrdByFld, miOrdBy, "", "", "")
            End If
        End If

        ' A failed query hides the main grid and clears every detail control, not only this
        ' table's.
        If oRS Is Nothing Then
            errWindow.errDebug(Me, Tab.ErrNumber - vbObjectError, Tab.ErrDescription, True)
            dbGrid1.Visible = False
            If panelMain.Controls.Count > 0 Then panelMain.Controls.Clear()
            Exit Sub
        End If
        Me.GetPicLinkColsInTables()
        Dim LinkColPos As String = ""
        Dim PicColPos As String = ""
        ' idx is this table's slot in the per-table lists; only when it has picture or link fields
        ' are their one-based positions worked out.
        If Not m_arrPicCols(idx) = "" Or Not m_arrLinkCols(idx) = "" Then
            '找到有图片字段的列号 
            For i = 0 To oRS.fieldCount - 1
                If pubfunc.f_itemExists(oRS.fieldName(i), m_arrPicCols(idx), ",") Then
                    Call pubfunc.f_appItemToList(CStr(i + 1), PicColPos, ",", True)
                End If
                If pubfunc.f_itemExists(oRS.fieldName(i), m_arrLinkCols(idx), ",") Then
                    Call pubfunc.f_appItemToList(CStr(i + 1), LinkColPos, ",", True)
                End If
            Next
        End If
        ' Rebuilds m_arrLinkNos for this recordset, replacing the main grid's matrix.
        MakeLinkNosNew(oRS, LinkColPos, Tab)

        Dim iRow As Integer
        Dim iCol As Integer = 0
        Dim hFmtCol As New Hashtable
        Dim m_mhFmts As Hashtable
        ' Display formats of this detail table's fields, applied by CellFormat after binding.
        m_mhFmts = publicCls.GetFieldsDataFormat_new(Tab)


        Dim iDigitCol As New List(Of Integer)
        Dim dt As DataTable = New DataTable
        For i = 0 To oRS.fieldCount - 1

            dt.Columns.Add(oRS.fieldName(i))
            dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
            If oRS.fieldType(i) = ESDataTypes.ESdate Then
                dt.Columns(dt.Columns.Count - 1).DataType = System.Type.GetType("System.DateTime")
            ElseIf oRS.fieldType(i) = ESDataTypes.ESdecimal Then
                dt.Columns(dt.Columns.Count - 1).DataType = System.Type.GetType("System.Double")
            End If
            If oRS.fieldType(i) = ESDataTypes.ESnumeric OrElse oRS.fieldType(i) = ESDataTypes.ESdecimal Then
                iDigitCol.Add(i)
            End If

            If Not m_mhFmts Is Nothing Then
                If m_mhFmts.ContainsKey(oRS.fieldName(i)) Then
                    hFmtCol.Add(i, m_mhFmts.Item(oRS.fieldName(i)))
                End If
            End If
            '-------
        Next



        While Not oRS.eof
            Dim dtrow As DataRow = dt.NewRow()
            For i = 0 To oRS.fieldCount - 1
                ' Database nulls go straight into the row without any escaping or link handling.
                If IsDBNull(oRS.fields(i)) Then
                    dtrow(i) = DBNull.Value
                    Continue For
                End If
                Dim column As Object = oRS.fields(i)
                If column Is Nothing Then
                    column = Convert.DBNull
                End If
                If oRS.fieldType(i) = ESDataTypes.ESString AndAlso column IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(column) Then
                    column = column.Replace("<", "&lt;").Replace(">", "&gt;")
                End If
                ' iCol counts link columns within the row, as i1 does in showGridNew; keys use the
                ' table id, matching the grid ID set below.
                If LinkColPos <> "" AndAlso pubfunc.f_itemExists(CStr(i + 1), LinkColPos, ",") Then
                    If Not IsDBNull(column) AndAlso Not String.IsNullOrEmpty(column) AndAlso m_arrLinkNos(rowNum, iCol) IsNot Nothing Then
                        column = m_arrLinkNos(rowNum, iCol).Split("|")(1)
                        m_arrLinkN.Add(Tab.Id & "-" & rowNum & "-" & CStr(i + 1), m_arrLinkNos(rowNum, iCol).Split("|")(0))
                    End If
                    iCol = iCol + 1
                End If
                If Not IsDBNull(column) AndAlso Not String.IsNullOrEmpty(column) AndAlso Not String.IsNullOrEmpty(PicColPos) AndAlso pubfunc.f_itemExists(CStr(i + 1), PicColPos, ",") Then
                    '图片不做处理，仅是设置值
                    m_arrPicN.Add(Tab.Id & "-" & rowNum & "-" & CStr(i + 1), column)
                End If
                dtrow(i) = column
            Next
            dt.Rows.Add(dtrow)
            oRS.MoveNext()
            rowNum = rowNum + 1
            iCol = 0
        End While

        Dim dv As DataView = New DataView(dt)


        ' The grid is added to the panel before its ID is set and it is bound.
        panelMain.Controls.Add(g)
        Try
            With g
                ' ID "dbGrid" plus the table id: removing the six-character prefix gives the table
                ' id used in the picture and link keys, and "sort" plus this ID is the sort key
                ' set earlier.
                .ID = "dbGrid" & CStr(Tab.Id)


                ' The DataGrid's own paging is off because paging is done by the query and the
                ' pager control.
                .AllowPaging = False
                .AllowSorting = True
                .AutoGenerateColumns = True

                publicCls.DataStyleSet(g, Me.thisstyle)
                g.CssClass = "content2"
                .CellPadding = 3
                .CellSpacing = 0
                .BorderWidth = Unit.Pixel(1)

                '如果grid的example字段含有中文的话，不容易在grid控件的最后一个单元作空白处，将grid的宽度设置为96%

                .Width = Unit.Parse("96%")

                .DataSource = dv
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                publicCls.InitMaxCharCount(m_hMaxCharCount, .ID)
                ' The hidden list from the data query is set before DataBind for the width
                ' measurement in grid_itemDataBound.
                m_sHiddenCols = text
                .DataBind()

                If .AllowSorting = True Then
                    publicCls.setGridHeaderText(g, Me.ViewState("sortdbGrid" & CStr(Tab.Id)))
                End If
                '替换排序事件处理事件
                AddHandler .SortCommand, AddressOf dataGridSort
                .Attributes.Add("style", "margin-top: 5px;margin-bottom: 10px;margin-left:20px;border-bottom:1px #666 solid;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")

                publicCls.SetGridWrapOrNo(g, thisstyle, m_hMaxCharCount(.ID.ToLower))
            End With
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
        End Try

        ' Each detail table gets its own pager control, shown only when detail paging is checked.
        Dim uoPagination As Uo_Pagination = Me.Page.LoadControl("~/Appfunc/Uo_Pagination.ascx")
        uoPagination.ID = "dbGridPager" & CStr(Tab.Id)
        uoPagination.Visible = cbxDetailPager.Checked
        panelMain.Controls.Add(uoPagination)
        uoPagination.TargetId = CStr(Tab.Id)
        ' Page count, zero-based page index and total are passed only when paging is on.
        If PageSize <> 0 Then
            uoPagination.SetPage(CInt(Math.Max(1, Math.Ceiling(nTotal / PageSize))), PageIndex - 1, nTotal)
        End If

        ' A page change only stores the new one-based page; since no event handler calls
        ' setDbGrid, Page_LoadComplete rebinds and this table is fetched with the new page.
        AddHandler uoPagination.PageIndexChange, Sub(pagerSender As Object, index As Integer)
                                                     Dim pagerTabId As String = CType(pagerSender, Uo_Pagination).TargetId
                                                     Me.ViewState("PageIndex_" & pagerTabId) = index + 1
                                                 End Sub
        ' The per-table filter option is offered only when the search box has non-blank text.
        uoPagination.ShowPageFilter(Not String.IsNullOrEmpty(txtSearch.Text.Trim()))
        If Me.ViewState("PageFilterChecked_" & Tab.Id) = "1" Then
            uoPagination.SetPageFilterChecked(True)
        End If

        AddHandler uoPagination.PageFilterCheckedChanged, AddressOf chkFilter_PageFilterCheckedChanged
        publicCls.CellFormat(hFmtCol, g, iDigitCol)

        '设置隐藏列
        text = ESVbPub.GetHiddenColsNew(oRS, thisColIndex, text, False, 0)
        If text.Length > 0 Then
            ESVbPub.setGridHiddenCols(g, text, 0, False)
        End If
    End Sub


    ''' <summary>
    ''' 获取各个表中的图片及链接的字段 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetPicLinkColsInTables()
        ' Builds the picture and link field lists: the main table's go into m_sPicCols and
        ' m_sLinkCols, and each detail table k1 goes into slot k1 - 1 of the arrays, which
        ' newDetailTable reads by idx.
        Dim pCols As String = ""
        Dim lnkCols As String = ""
        Dim k, k1, iTabCount As Integer
        If m_oTabsNew.Count = 0 Then Exit Sub
        Try
            '主表 
            Dim tab As ESRtTable = m_oTabsNew.Item(0)
            For k = 0 To tab.Fields.Count - 1
                ' The alias is stored when set because the lists are matched against recordset
                ' field names.
                If tab.Fields.Item(k).BaseType = CESEnum_BaseType.Pic Then
                    If tab.Fields(k).Alias = "" Then
                        Call pubfunc.f_appItemToList(tab.Fields.Item(k).Name, pCols, ",", True)
                    Else
                        Call pubfunc.f_appItemToList(tab.Fields.Item(k).Alias, pCols, ",", True)
                    End If
                End If
                If tab.Fields.Item(k).BaseType = CESEnum_BaseType.Link Then
                    If tab.Fields(k).Alias = "" Then
                        Call pubfunc.f_appItemToList(tab.Fields.Item(k).Name, lnkCols, ",", True)
                    Else
                        Call pubfunc.f_appItemToList(tab.Fields.Item(k).Alias, lnkCols, ",", True)
                    End If
                End If
            Next

            tab = Nothing
            m_sPicCols = pCols
            m_sLinkCols = lnkCols
            '其他表 
            iTabCount = m_oTabsNew.Count
            ' With only the main table, the detail arrays keep whatever they held before.
            If iTabCount < 2 Then Exit Sub
            ' Preserve keeps the old contents while the arrays are sized to one slot per table.
            ReDim Preserve m_arrPicCols(iTabCount - 1), m_arrLinkCols(iTabCount - 1)
            For k1 = 1 To iTabCount - 1
                tab = m_oTabsNew.Item(k1)
                pCols = "" : lnkCols = ""
                For k = 0 To tab.Fields.Count - 1
                    If tab.Fields.Item(k).BaseType = CESEnum_BaseType.Pic Then
                        If tab.Fields(k).Alias = "" Then
                            Call pubfunc.f_appItemToList(tab.Fields.Item(k).Name, pCols, ",", True)
                        Else
                            Call pubfunc.f_appItemToList(tab.Fields.Item(k).Alias, pCols, ",", True)
                        End If
                    ElseIf tab.Fields.Item(k).BaseType = CESEnum_BaseType.Link Then
                        If tab.Fields(k).Alias = "" Then
                            Call pubfunc.f_appItemToList(tab.Fields.Item(k).Name, lnkCols, ",", True)
                        Else
                            Call pubfunc.f_appItemToList(tab.Fields.Item(k).Alias, lnkCols, ",", True)
                        End If
                    End If
                Next
                tab = Nothing
                m_arrPicCols(k1 - 1) = pCols
                m_arrLinkCols(k1 - 1) = lnkCols
            Next
        Catch ex As Exception
            ' Errors are reported on the page rather than passed to the caller.
            errWindow.errDebug(Me, -3001, ex.Message, True)
        End Try
    End Sub

    'rs为GetData 方法中返回的recordset，现在它= GetData_new 中返回的recordset + 多字段主键列 列表 
    Private Sub MakeLinkNosNew(ByVal rs As IESRecordset, ByVal linkColsN As String, ByVal tab As ESRtTable)
        ' With no link columns the method returns before m_arrLinkNos is cleared, so callers read
        ' the matrix only when their own link position list is non-empty.
        If linkColsN = "" Then Exit Sub
        m_arrLinkNos = Nothing
        Dim i, j1, k2 As Integer
        Dim sCol() As String

        Dim fs As String = "" '由字段值联合而成
        Dim oResult As IESRecordset = Nothing
        Dim lCol As Integer
        Dim lRow As Integer = 0

        ' Entries are one-based field numbers, hence the -1 when reading fields.
        sCol = linkColsN.Split(",")

        '获取fs  
        For i = 0 To rs.rowCount - 1
            For lCol = 0 To sCol.Length - 1
                fs = fs & "," & rs.fields(CInt(sCol(lCol)) - 1, "")
            Next
            rs.MoveNext()
        Next
        ' The recordset is rewound because the caller copies its rows next.
        rs.MoveFirst() 'moveFirst 后面的代码还能使用

        ' Drops the leading comma: ",a,b,c,d" becomes "a,b,c,d".
        fs = Mid(fs, 2)

        If fs = "" Then Exit Sub

        Dim oCase As New cRepCaseRepo
        oCase.Connect(thisConn.m_stateForEsCore3, "", "")

        ' A single lookup covers all link numbers in the list.
        oResult = oCase.GetCaseLinkByLinkNos(fs)

        If oCase.ErrNumber <> 0 Then
            ' A lookup error is raised as an exception to the caller.
            Err.Raise(oCase.ErrNumber, , oCase.ErrDescription)
        End If

        '添加link类型的处理
        If Not oResult Is Nothing Then
            ' One row per recordset row and one column per link column.
            ReDim m_arrLinkNos(rs.rowCount - 1, sCol.Length - 1)
            lCol = 0
            For j1 = 0 To oResult.rowCount - 1

                ' The result's position in the list is turned into a row-major cell: with 2 link
                ' columns, position 5 goes to row 2, column 1, and position 0 goes to row 0,
                ' column 0.
                k2 = PubWeb.f_itemExistsIndex(oResult.fields("LinkNo", ""), fs, ",")
                If k2 = 0 Then
                    lRow = 0
                    lCol = 0
                Else

                    lRow = k2 \ (UBound(m_arrLinkNos, 2) + 1)
                    lCol = k2 Mod (UBound(m_arrLinkNos, 2) + 1)
                End If
                ' A position beyond the recordset's rows ends the loop.
                If lRow >= rs.rowCount Then
                    Exit For
                End If
                ' Stored as "linkNo|display"; readers split on "|" to get the link number (part 0)
                ' and the shown text (part 1).
                m_arrLinkNos(lRow, lCol) = oResult.fields("LinkNo", "") & "|" & oResult.fields("display", "")
                oResult.MoveNext()
            Next
        End If
        oResult = Nothing
    End Sub


    '列表行上的操作命令
    Private Sub dbGrid1_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid1.ItemCommand
        Dim oEsm As cESM
        Dim rcId As String
        Dim UID As String
        Dim turl As String
        Dim curRsRef As String
        Dim forwardRsRef As String
        ' Restores the column-position map before reading cells, as commands arrive on postback.
        If Me.ViewState("thisColIndex") Is Nothing = False Then
            thisColIndex = Me.ViewState("thisColIndex")
        End If
        oEsm = New cESM
        oEsm.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        ' The row's rcId, canWatchWfProc and wiId are read from their cells through thisColIndex
        ' plus miFixCol.
        rcId = e.Item.Cells(Me.thisColIndex.rcId + Me.miFixCol).Text
        UID = e.Item.Cells(Me.thisColIndex.canWatchWfProc + Me.miFixCol).Text
        Dim wiid As String = e.Item.Cells(Me.thisColIndex.wiId + Me.miFixCol).Text
        Select Case e.CommandName
            Case "redo", "undo"
                Dim bHasNextStepCom As Boolean = False
                ' For admins, the Undo call is told whether the following steps are already
                ' completed.
                If thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin OrElse thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
                    bHasNextStepCom = oEsm.NextStepsHasCom(wiid)
                End If

                ' Redo and undo both first withdraw the work item; on failure the fixed message is
                ' replaced by the service's error text when it has an error number.
                If oEsm.Undo(wiid, curRsRef, forwardRsRef, bHasNextStepCom) = False Then
                    Dim sErrInfo As String = "本工作项目下一步已处理，不能撤回。"
                    If oEsm.ErrNumber <> 0 Then
                        sErrInfo = oEsm.ErrDescription
                    End If
                    errWindow.errDebug(Me, oEsm.ErrNumber, sErrInfo, True)
                    Return
                End If

                ' Redo then sends the user to main.aspx to handle the item again, with aepUrl
                ' pointing back here and dowi=1.
                If e.CommandName = "redo" Then
                    turl = "main.aspx?repref=" & Session("repref") & "&rcId=" & rcId & "&wiId=" & wiid & "&aepUrl=" & _
                            aepUrl & "&tid=" & Session("tid") & "&canWatchWfProc=" & UID & "&isReadOnly=0"


                    turl = turl & "&dowi=1"

                    Response.Redirect(turl)
                Else '否则只重做列表 
                    ' Undo stays on the page, rebinds the list and asks the left frame to rebuild
                    ' its tree.
                    setDbGrid()
                    Dim script As String = "window.parent.leftFrame.BuildNode();"
                    errWindow.innerScript(Me, script, "JavaScript", "refresh", False, 0)
                End If
            Case "delete"
                ' Delete works on the work item; failure is reported the same way as for undo.
                If Not oEsm.RepearWorkItem(wiid, curRsRef, True) Then
                    Dim sInfo As String = "本工作项目下一步已处理，不能删除。"
                    If oEsm.ErrNumber <> 0 Then
                        sInfo = oEsm.ErrDescription
                    End If
                    errWindow.errDebug(Me, oEsm.ErrNumber, sInfo, True)
                    Return
                End If
                setDbGrid()
                ' The confirmation is sent as a client-side VBScript MsgBox built from resource
                ' strings.
                Dim script As String = "MsgBox space(5) & """ & Me.mRm.GetString("S00188") & """ & space(15), vbInformation+vbOKOnly,""" & Me.mRm.GetString("S00147") & """" & vbCr
                errWindow.innerScript(Me, script, "vbscript", "showMsgClientScript", False, 0)
                '更新左树
                errWindow.innerScript(Me, "window.parent.leftFrame.BuildNode();", "JavaScript", "refresh", False, 0)
            Case "delProc" '管理员删除
                ' Admin delete works on the record id rather than the work item.
                If Not oEsm.DeleteProc(rcId, curRsRef, False, "") Then
                    errWindow.errDebug(Me, oEsm.ErrNumber, oEsm.ErrDescription, True)
                    Return
                End If
                setDbGrid()
                Dim script As String = "MsgBox space(5) & """ & Me.mRm.GetString("S00348") & """ & space(15), vbInformation+vbOKOnly,""" & Me.mRm.GetString("S00147") & """" & vbCr
                errWindow.innerScript(Me, script, "vbscript", "showMsgClientScript", False, 0)
                '更新左树
                errWindow.innerScript(Me, "window.parent.leftFrame.BuildNode();", "JavaScript", "refresh", False, 0)
            Case "stopProc"
                ' Stop also works on the record id, then refreshes the list and the left tree.
                If Not oEsm.StopProc(rcId) Then
                    errWindow.errDebug(Me, oEsm.ErrNumber, oEsm.ErrDescription, True)
                    Return
                End If
                setDbGrid()
                '更新左树
                errWindow.innerScript(Me, "window.parent.leftFrame.BuildNode();", "JavaScript", "refresh", False, 0)
        End Select

    End Sub

    '明细表的排序、分页
    Private Sub dbgrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dbGrid1.SelectedIndexChanged
        ' A new main row means new detail data, so every detail page index goes back to 1 before
        ' the rebind.
        For Each key As String In Me.ViewState.Keys
            If key.StartsWith("PageIndex_") Then
                Me.ViewState(key) = 1
            End If
        Next
        setDbGrid()
    End Sub
    '过滤grid列
    Private Sub dbGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dbGrid1.ItemDataBound
        ' The action cells 0, 1, 3, 4 and 5 stay in the markup but are hidden with CSS; adjustMenu
        ' and the column settings decide what remains.
        If CType(sender, DataGrid).ID.ToLower = "dbgrid1" Then
            e.Item.Cells(5).Style.Add("display", "none")
        End If
        If CType(sender, DataGrid).ID.ToLower = "dbgrid1" Then
            e.Item.Cells(3).Style.Add("display", "none")
        End If
        If CType(sender, DataGrid).ID.ToLower = "dbgrid1" Then
            e.Item.Cells(4).Style.Add("display", "none")
        End If
        If CType(sender, DataGrid).ID.ToLower = "dbgrid1" Then
            e.Item.Cells(0).Style.Add("display", "none")
        End If
        If CType(sender, DataGrid).ID.ToLower = "dbgrid1" Then
            e.Item.Cells(1).Style.Add("display", "none")
        End If
        e.Item.Cells(e.Item.Cells.Count - 1).Style.Add("display", "none") '隐藏横向坐标的开关控件
        e.Item.Cells(e.Item.Cells.Count - 2).Style.Add("display", "none") '隐藏横向坐标表类型控件
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or _
                e.Item.ItemType = ListItemType.SelectedItem Then
            ' Confirmation texts for the open and redo buttons; for admins, when the next steps
            ' are already completed, both use the same alternative text.
            Dim openStr As String = Me.mRm.GetString("S00304")
            Dim redoStr As String = Me.mRm.GetString("S00305")
            If thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin OrElse thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
                Dim oEsm As New cESM
                oEsm.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

                If oEsm.NextStepsHasCom(e.Item.Cells(thisColIndex.wiId + miFixCol).Text) = True Then
                    openStr = Me.mRm.GetString("S58507")
                    redoStr = openStr
                End If
            End If
            ' After confirming, the form is posted to a new window by briefly setting its target
            ' to _blank and running the button's postback href.
            CType(e.Item.Cells(3).Controls(0), LinkButton).Attributes.Add("onclick", "javascript: if(confirm(""" & openStr & """)){ jQuery('#form1').attr('target', '_blank');  eval(jQuery(this).attr('href')); jQuery('#form1').removeAttr('target');};return false;")
            CType(e.Item.Cells(4).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:return confirm(""" & redoStr & """)")
            CType(e.Item.Cells(5).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:return confirm(""" & Me.mRm.GetString("S00213") & """)")
            Dim cp As String = e.Item.Cells(thisColIndex.canWatchWfProc + miFixCol).Text
            ' Opens main.aspx read-only; when Session("repref") is empty, the repref comes from
            ' the row's cell at ViewState("RepRefColIndex") plus miFixCol.
            Dim url As String = "main.aspx?repref=" & IIf(Session("repref") = "", _
                            e.Item.Cells(ViewState("RepRefColIndex") + miFixCol).Text, Session("repref")) & _
                            "&rcId=" & e.Item.Cells(thisColIndex.rcId + miFixCol).Text & _
                            "&wiId=" & e.Item.Cells(thisColIndex.wiId + miFixCol).Text & "&flag=" & Session("flag") & _
                        "&canWatchWfProc=" & cp & "&aepUrl=rcFrame.aspx&isReadOnly=1"
            ' With noCopy 1 the link opens a popup window with no toolbars; otherwise it is a
            ' plain link opening in a new tab.
            If miNoCopy = 1 Then
                With CType(CType(e.Item.Cells(2), TableCell).Controls(0), LinkButton).Attributes
                    .Remove("href")
                    .Add("href", "#")
                    .Remove("target")
                    .Add("target", "_self")
                    .Remove("onclick")
                    .Add("onclick", "javascript:window.open('" & url & "', 'answer', 'scrollbars=1,directories=no,location=no,menubar=no,resizable=1,status=no,toolbar=no');")
                End With
            Else
                With CType(CType(e.Item.Cells(2), TableCell).Controls(0), LinkButton).Attributes
                    .Remove("href")
                    .Add("href", url)
                    .Remove("target")
                    .Add("target", "_blank")
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared by the main and detail grids: assigns ids and styles to action controls, styles
    ''' headers, shortens long or date-only values, adds detail picture and link cells, and records
    ''' the widest row.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Dim i, iMaxLen As Long
        Dim lnk As HyperLink
        ' The table id, taken from the grid ID minus "dbGrid", is used in the picture and link
        ' keys.
        Dim tabId As String = TryCast(sender, DataGrid).ID.Substring(6)
        iMaxLen = e.Item.Cells.Count

        For i = 0 To iMaxLen - 1

            With e.Item.Cells(i)
                If .Controls.Count > 0 Then
                    If String.Compare(.Controls(0).GetType.Name, "linkbutton", True) = 0 Or _
                        String.Compare(.Controls(0).GetType.Name, "datagridlinkbutton", True) = 0 Then
                        CType(.Controls(0), LinkButton).Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                        CType(.Controls(0), LinkButton).Style.Add("color", thisstyle.HbgFontColor)
                        ' Button ids are chosen by comparing the button text with resource
                        ' strings, so they depend on the captions set in showGridNew and
                        ' adjustMenu.
                        Select Case CType(.Controls(0), LinkButton).Text
                            Case Me.mRm.GetString("S00047")
                                CType(.Controls(0), LinkButton).Attributes.Add("id", "openLnk" & e.Item.ItemIndex.ToString())
                            Case Me.mRm.GetString("S00089")
                                CType(.Controls(0), LinkButton).Attributes.Add("id", "reDo" & e.Item.ItemIndex.ToString())
                            Case Me.mRm.GetString("S00644")
                                CType(.Controls(0), LinkButton).Attributes.Add("id", "unDo" & e.Item.ItemIndex.ToString())
                            Case Me.mRm.GetString("S00087")
                                CType(.Controls(0), LinkButton).Attributes.Add("id", "delete" & e.Item.ItemIndex.ToString())
                            Case Me.mRm.GetString("S00086")
                                CType(.Controls(0), LinkButton).Attributes.Add("id", "detail" & e.Item.ItemIndex.ToString())
                            Case Me.mRm.GetString("S00307")
                                CType(.Controls(0), LinkButton).Attributes.Add("id", "delProc" & e.Item.ItemIndex.ToString())
                            Case Me.mRm.GetString("S58508")
                                CType(.Controls(0), LinkButton).Attributes.Add("id", "stopProc" & e.Item.ItemIndex.ToString())

                        End Select
                    ElseIf String.Compare(.Controls(0).GetType.Name, "HyperLink", True) = 0 Then
                        CType(.Controls(0), HyperLink).Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                        CType(.Controls(0), HyperLink).Style.Add("color", thisstyle.HbgFontColor)
                        Select Case CType(.Controls(0), HyperLink).Text
                            Case Me.mRm.GetString("S00274")
                                CType(.Controls(0), HyperLink).Attributes.Add("id", "proc" & e.Item.ItemIndex.ToString())
                        End Select
                    End If
                End If
            End With
        Next
        ' Items without a DataItem are header and footer rows; they get the header font settings
        ' and, when wrapping is off, a nowrap attribute.
        If e.Item.DataItem Is Nothing Then
            iMaxLen = e.Item.Cells.Count
            For i = 0 To iMaxLen - 1

                With e.Item.Cells(i)
                    .Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                    .Style.Add("color", thisstyle.thbgFontColor)
                    If .Controls.Count > 0 Then
                        If String.Compare(.Controls(0).GetType.Name, "linkbutton", True) = 0 Or _
                            String.Compare(.Controls(0).GetType.Name, "datagridlinkbutton", True) = 0 Then
                            CType(.Controls(0), LinkButton).Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                            CType(.Controls(0), LinkButton).Style.Add("color", thisstyle.thbgFontColor)
                        ElseIf String.Compare(.Controls(0).GetType.Name, "HyperLink", True) = 0 Then
                            CType(.Controls(0), HyperLink).Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                            CType(.Controls(0), HyperLink).Style.Add("color", thisstyle.thbgFontColor)
                        End If
                    End If
                End With
            Next
            If mbStyleWrap = False Then
                '如果禁止自动换行，添加空格将所有字段串在一行。
                iMaxLen = e.Item.Cells.Count
                For i = 0 To iMaxLen - 1

                    With e.Item.Cells(i)
                        .Attributes.Remove("nowrap")
                        .Attributes.Add("nowrap", "nowrap")
                    End With
                Next
            End If
        Else
            iMaxLen = e.Item.Cells.Count
            ' Starts after the main grid's fixed action columns, since data field n sits in cell
            ' n + iFixCol; detail grids have none.
            Dim iFixCol As Integer = If(sender Is dbGrid1, miFixCol, 0)
            For i = iFixCol To iMaxLen - 1
                '如果字符串长度大于最大长度，则只显示最大长度
                If e.Item.Cells(i).Visible = True Then
                    Dim s As String = e.Item.Cells(i).Text.Trim
                    If s <> "" Then
                        '判断是否是日期,如果是，只显示日期
                        If IsDate(s) And e.Item.DataItem(CInt(i - iFixCol)).GetType.ToString.ToLower = "system.datetime" Then
                            If Hour(s) = 0 And Minute(s) = 0 And Second(s) = 0 Then
                                e.Item.Cells(i).Text = CDate(s).ToShortDateString()
                            End If
                        ElseIf Len(s) > mIMaxLen And mIMaxLen > 0 Then
                            e.Item.Cells(i).Text = Left(s, mIMaxLen) & " ..."
                        End If
                    End If
                End If
            Next

            For i = 0 To iMaxLen - 1
                ' Detail grids get their picture and link cells here, keyed by cell index + 1
                ' because they have no fixed columns; the main grid's are added by BindPic after
                ' binding.
                If e.Item.ItemIndex > -1 AndAlso sender IsNot dbGrid1 Then
                    With e.Item.Cells(i)
                        If m_arrLinkN(tabId & "-" & e.Item.ItemIndex & "-" & i + 1) Is Nothing = False Then '添加link链接
                            lnk = New HyperLink
                            lnk.Text = .Text
                            lnk.Style.Add("cursor", "pointer")
                            lnk.Attributes.Add("onclick", "javascript:GetLinkFile('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrLinkN(tabId & "-" & e.Item.ItemIndex & "-" & i + 1))) & "')")
                            .Controls.Clear()
                            .Controls.Add(lnk)
                        End If
                        If m_arrPicN(tabId & "-" & e.Item.ItemIndex & "-" & i + 1) Is Nothing = False Then '添加至图片
                            lnk = New HyperLink
                            lnk.Text = .Text
                            lnk.Attributes.Add("onclick", "javascript:GetPic('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrPicN(tabId & "-" & e.Item.ItemIndex & "-" & i + 1))) & "')")
                            lnk.Style.Add("cursor", "pointer")
                            .Controls.Clear()
                            .Controls.Add(lnk)
                        End If
                    End With
                End If
            Next


            ' The mouse-over highlight applies only when alternating row colours are off.
            If thisstyle.turnflag = "1" Then
            Else
                '不是变色效果
                publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
            End If
            ' Unless setHWeight is "1", the row's byte length under Encoding.Default is summed
            ' over columns not in m_sHiddenCols, matched as i - miFixCol.
            If thisstyle.setHWeight <> "1" Then
                Dim fLen As Integer = 0
                For i = 0 To iMaxLen - 1

                    If m_sHiddenCols.Length = 0 OrElse _
                        Not pubfunc.f_itemExists(CStr(i - miFixCol), m_sHiddenCols, ",") Then
                        fLen = fLen + System.Text.Encoding.Default.GetByteCount(e.Item.Cells(i).Text)
                    End If
                Next
                ' Only the widest row per grid is kept, for SetGridWrapOrNo.
                If fLen > m_hMaxCharCount(TryCast(sender, DataGrid).ID.ToLower) Then '存储比较大的那个grid的长度
                    m_hMaxCharCount(TryCast(sender, DataGrid).ID.ToLower) = fLen
                End If
            End If

        End If
    End Sub
    '带条件查询
    Private Sub btnGotoCond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click
        ' Work-item lists (empty repref) go to DoWiCond.aspx, while table views go to
        ' dataCond.aspx with this page as the return address.
        If Session("repref") = "" Then
            Response.Redirect("DoWiCond.aspx")
        Else
            Response.Redirect("dataCond.aspx" & "?aepUrl=" & aepUrl)
        End If

    End Sub
    Private Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        ' Runs after postback events; when no handler has already bound the grids, for example
        ' after a detail pager or filter change, they are bound here using the updated ViewState.
        If IsPostBack Then
            If m_bSetdbgridDone = False Then
                setDbGrid()
            End If
        End If
    End Sub

    Private Sub btnSearch_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.ServerClick
    End Sub

    '主表分页是否显示
    Protected Sub cbxDetailPager_CheckedChanged(sender As Object, e As EventArgs)
        ' The detail pager choice is saved in the "detailpager" cookie as "1" or "0", which
        ' Page_Load reads on the next first load.
        WebPubFunc.SaveCookie(Request, Response, "detailpager", "val", IIf(cbxDetailPager.Checked, "1", "0"), "/")
    End Sub

    '明细表自身分页查询是否附加条件
    Protected Sub chkFilter_PageFilterCheckedChanged(sender As Object, checked As Boolean, pageIndex As Integer)
        ' A filter change on a detail pager restarts that table at page 1 and stores the flag; the
        ' rebind happens in Page_LoadComplete.
        Dim tabId = CType(sender, Uo_Pagination).TargetId
        Me.ViewState("PageIndex_" & tabId) = 1
        Me.ViewState("PageFilterChecked_" & tabId) = IIf(checked, "1", "0")
    End Sub

#End Region

    ''' <summary>
    ''' Its order matches the six fixed action columns at the start of dbGrid1, the count held in
    ''' miFixCol.
    ''' </summary>
    Enum colHeader
        detail
        proc
        open
        redo
        undo
        delete
    End Enum


End Class
End Namespace
