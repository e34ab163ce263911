' Shows a paged to-do grid of workflow work items, plus one detail grid per extra table for the
' selected row, and runs the row and batch actions on them. On first load, Page_Load1 copies the
' query parameters into Session and ViewState, then calls setDbGrid and counts the user's work
' items in the Doing state. setDbGrid loads the table set through GetTabs_new_ and fills dbGrid1
' through showGridNew. It then calls newDetailTableNew once for each table after the first. Link
' and picture cells are collected into m_arrLinkN and m_arrPicN, keyed "gridKey-row-column", and
' grid_itemDataBound turns them into clickable links while binding. Paging, sorting, the column
' map and the detail page state live in ViewState, so each postback can rebuild the grids, with
' Page_LoadComplete as the fallback when no handler already did.
Imports Microsoft.VisualBasic
Imports ESCal3
Imports System.Web.UI
Imports CLDBCommon.SQLDmlBase
Imports System.Web.UI.WebControls
Imports System.Data
Imports ESWeb10.ESWeb10.inc
Imports System.Xml
Imports ESBasic
#If NET3 Then
Imports CLDBCommon
#Else
Imports ADODB
#End If

Namespace ESWeb10.ESWeb10
Partial Public Class Main_todolist
    Inherits ESBasePage

    ''' <summary>
    ''' Return address handed to other pages in redirects; it is set again on every Load.
    ''' </summary>
    Private aepUrl As String
    ''' <summary>
    ''' Sort field and direction parsed by publicCls.getOrderInfo; the main grid and each detail
    ''' grid overwrite them in turn before fetching.
    ''' </summary>
    Private msOrdByFld As String = ""
    Private miOrdBy As Long = 0
    ''' <summary>
    ''' Offset added to thisColIndex positions to reach the hidden data cells of a dbGrid1 row; it
    ''' starts at 6 and is reset to dbGrid1.Columns.Count after each main-grid bind.
    ''' </summary>
    Private miFixCol As Integer = 6
    ''' <summary>
    ''' Task id copied from Session("tid1"). -1 lists all of the user's work items through
    ''' cWorkItemRepo; a positive value loads task data and enables the checkbox column and the
    ''' batch buttons.
    ''' </summary>
    Private miTid As Integer = -1
    ''' <summary>
    ''' Positions of the fixed leading columns of dbGrid1: checkbox 0, detail 1, then do, back,
    ''' process and undo at 2 to 5, matching the Columns(n) and Cells(n) indexes used below.
    ''' </summary>
    Private Enum colHeader
        chkbox = 0
        detail = 1
        dowi
        backwi
        proc
        undo
    End Enum
    ''' <summary>
    ''' True when the HeaderStyleWrap setting is 0; when False, grid_itemDataBound adds nowrap to
    ''' header cells.
    ''' </summary>
    Private mbStyleWrap As Boolean = False
    ''' <summary>
    ''' Data text longer than this is cut and given " ..." in grid_itemDataBound; a value of 0 or
    ''' less turns cutting off.
    ''' </summary>
    Private mIMaxLen As Integer = 50
    ''' <summary>
    ''' Widest rendered row, in bytes, per lower-cased grid ID; InitMaxCharCount seeds it,
    ''' grid_itemDataBound raises it, and SetGridWrapOrNo reads it after DataBind.
    ''' </summary>
    Private m_hMaxCharCount As New Hashtable()
    ''' <summary>
    ''' Hidden-column list of the grid being bound right now; it is set just before each DataBind
    ''' because grid_itemDataBound reads it.
    ''' </summary>
    Private m_sHiddenCols As String = ""
    Public thisstyle As inc.styleInfo
    ''' <summary>
    ''' Table set for the current task: Item(0) feeds the main grid and each later item feeds one
    ''' detail grid.
    ''' </summary>
    Private m_oTabsNew As ESRtTables
    ''' <summary>
    ''' Positions of the system fields (wiId, rcId, state1 and so on) within the recordset; kept in
    ''' ViewState so postback handlers can find the hidden cells again.
    ''' </summary>
    Private thisColIndex As colIndex
    ''' <summary>
    ''' Counters for the batch pages: rows selected, rows left unprocessed, and rows passed on for
    ''' processing.
    ''' </summary>
    Public lNum, lNoNum, lDealNum As Long
    ''' <summary>
    ''' Comma lists of picture and link field names (alias, else name) for the main table; the
    ''' arrays hold the same lists for detail tables at index j-1.
    ''' </summary>
    Private m_sPicCols, m_sLinkCols As String
    Private m_arrPicCols(), m_arrLinkCols() As String
    ''' <summary>
    ''' Rows by link columns of the current recordset; each entry is "LinkNo|display", built by
    ''' MakeLinkNosNew.
    ''' </summary>
    Private m_arrLinkNos(,) As String = Nothing
    ''' <summary>
    ''' Picture values and link numbers keyed "{grid key}-{row}-{1-based column}", where the main
    ''' grid key is "1" and a detail grid key is its table Id; cleared at the start of setDbGrid.
    ''' </summary>
    Private m_arrPicN As New Hashtable()
    Private m_arrLinkN As New Hashtable()
    ''' <summary>
    ''' Set as soon as setDbGrid runs in this request, so Page_LoadComplete does not bind a second
    ''' time.
    ''' </summary>
    Private m_bSetdbgridDone As Boolean = False
    ' 上下级PDM调整
    Private FieldMaps As New Dictionary(Of Integer, Dictionary(Of Integer, ESRtField))

    ''' <summary>
    ''' Brings the pager in line with ViewState: CurrentPageIndex is 0-based and is shown 1-based.
    ''' On the first page the first/previous buttons are swapped for plain labels, on the last page
    ''' the next/last ones are, so with PageCount 1 all four are labels.
    ''' </summary>
    Private Sub ShowButton()

        btnGo.Visible = True
        lblCurPage.Text = Me.ViewState("CurrentPageIndex") + 1
        txtCurPage.Text = lblCurPage.Text
        lblPageNum.Text = Me.ViewState("PageCount")

        ' Text is compared with numbers through VB late conversion, so "1" equals 1 here.
        If lblCurPage.Text = 1 Then
            lblFirst.Visible = True
            lblPre.Visible = True
            btnFirst.Visible = False
            btnPre.Visible = False
        Else
            lblFirst.Visible = False
            lblPre.Visible = False
            btnFirst.Visible = True
            btnPre.Visible = True
        End If

        If lblCurPage.Text = lblPageNum.Text Then
            btnNext.Visible = False
            btnLast.Visible = False
            lblNext.Visible = True
            lblLast.Visible = True
        Else
            btnNext.Visible = True
            btnLast.Visible = True
            lblNext.Visible = False
            lblLast.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Sort handler wired to each detail grid. The expression is stored under "sort" plus the grid
    ''' ID, for example "sortdbGrid5". Clicking the same field toggles between ascending and
    ''' descending; clicking another field starts ascending. For example, "Name asc" becomes "Name
    ''' desc", and a click on Age then gives "Age asc".
    ''' </summary>
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        Dim exp As String = Me.ViewState("sort" & sender.id)
        Dim oldExp As String
        Dim sortExp As String

        ' An empty or direction-less stored value always starts at ascending.
        If exp.ToLower().IndexOf(" desc") = -1 And exp.ToLower().IndexOf(" asc") = -1 Then
            sortExp = " asc"
        Else
            ' The field part is everything before the first space of the stored "field dir" value.
            oldExp = exp.Substring(0, exp.IndexOf(" "))
            If oldExp = e.SortExpression Then
                If exp.ToLower().IndexOf(" asc") = -1 Then
                    sortExp = " asc"
                Else
                    sortExp = " desc"
                End If
            Else
                sortExp = " asc"
            End If
        End If

        Me.ViewState("sort" & sender.id) = e.SortExpression & sortExp
        ' Rebuilds the whole page; newDetailTableNew applies the stored value through getOrderInfo
        ' and DataView.Sort.
        setDbGrid()
    End Sub
    ''' <summary>
    ''' Limits the typed page number to 1..PageCount, and non-numeric text becomes 1. For example,
    ''' with PageCount 4, a typed 9 becomes 4 and CurrentPageIndex 3.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If

        If txtCurPage.Text > Me.ViewState("PageCount") Then
            txtCurPage.Text = Me.ViewState("PageCount")
        Else
            If txtCurPage.Text < 1 Then
                txtCurPage.Text = 1
            End If
        End If

        Me.ViewState("CurrentPageIndex") = txtCurPage.Text - 1

        setDbGrid()
    End Sub
    ''' <summary>
    ''' Moves lblCurPage by the command argument and stores it 0-based. Edges are not checked here:
    ''' ShowButton hides first/previous on page 1 and next/last on the last page, and showGridNew
    ''' clamps an index past PageCount.
    ''' </summary>
    Public Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim act As String
        act = e.CommandArgument.ToString().ToLower()
        If act = "first" Then
            lblCurPage.Text = 1
        ElseIf act = "pre" Then
            lblCurPage.Text = lblCurPage.Text - 1
        ElseIf act = "next" Then
            lblCurPage.Text = lblCurPage.Text + 1
        ElseIf act = "last" Then
            lblCurPage.Text = Me.ViewState("PageCount")
        End If

        Me.ViewState("CurrentPageIndex") = lblCurPage.Text - 1

        setDbGrid()
    End Sub

    ''' <summary>
    ''' Releases the DataTable that showGridNew bound to dbGrid1, and then the grid itself.
    ''' </summary>
    Protected Sub Page_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        If dbGrid1.DataSource IsNot Nothing Then
            dbGrid1.DataSource.clear()
            dbGrid1.DataSource.dispose()
        End If
        dbGrid1.Dispose()
    End Sub

    Protected Sub Page_Init1(sender As Object, e As System.EventArgs) Handles Me.Init
        '因为ViewState会在load中给控件赋值，所以必须写在init中
        If ViewState("thisColIndex") IsNot Nothing Then thisColIndex = ViewState("thisColIndex")
    End Sub
    ''' <summary>
    ''' First visits set up Session state, bind the grid and warn about unfinished work. Postbacks
    ''' restore checkbox state and rebuild detail grids when the event did not come from a dbGrid1
    ''' row.
    ''' </summary>
    Protected Sub Page_Load1(sender As Object, e As System.EventArgs) Handles Me.Load

        Dim rsTmp As CLDBCommon.IESRecordset

        Dim bookDatas As Hashtable
        Dim bookItem As BookData

        ' Without a connection in Session, the page only reports the error and stops; it binds
        ' page expressions only when the resource manager exists.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, Resources.res.S00272, True)
            If mRm Is Nothing Then
                Exit Sub
            End If
            Me.Page.DataBind()
            Exit Sub
        End If

        ' A missing or -1 banner hides the form, but loading goes on.
        If Session("bannerId") Is Nothing OrElse Session("bannerId") = -1 Then
            form1.Visible = False
        End If

        If ViewState("thisColIndex") IsNot Nothing Then thisColIndex = ViewState("thisColIndex")
        aepUrl = "../Main/todolist.aspx"
        mIMaxLen = WebPubFunc.GetSettings("dataMaxLen", 50)
        Dim settingValue As Object = WebPubFunc.GetSettings("HeaderStyleWrap", 0)
        ' mbStyleWrap becomes True only when the setting is 0.
        mbStyleWrap = (settingValue = 0)
        thisstyle = Session("GridStyleStructure")
        Session("lastTime") = Now()

        If IsPostBack = False Then
            If mRm IsNot Nothing Then
                Me.Page.DataBind()
            End If

            ' When ifHasCond is absent, tid1 and repref are read again from the query; when it is
            ' present, the Session values from the earlier visit are kept.
            If Request.QueryString("ifHasCond") IsNot Nothing Then
                ViewState("ifHasCond") = Request.QueryString("ifHasCond")
            Else
                ViewState("ifHasCond") = ""
            End If

            If ViewState("ifHasCond") = "" Then
                ' A missing or non-numeric tid1 is stored as "-1", which setDbGrid treats as "all
                ' my work items".
                If Request.QueryString("tid1") IsNot Nothing AndAlso IsNumeric(Request.QueryString("tid1")) Then
                    Session("tid1") = Request.QueryString("tid1")
                Else
                    Session("tid1") = "-1"
                End If
                If Request.QueryString("repref") IsNot Nothing Then
                    Session("repref") = Request.QueryString("repref")
                Else
                    Session("repref") = ""
                End If
            End If

            If Session("repref") = "" Then
                btnGotoCond.Visible = False
            Else
                btnGotoCond.Visible = True
            End If

            ' For a real task, the task record decides whether batch processing is offered. A
            ' failed lookup reports an error and stops before any grid is bound.
            If Session("tid1") > 0 Then
                Dim objWfmTask As cWfTask
                Dim objWorkflowRepo As cWorkflowRepo
                objWfmTask = New cWfTask
                objWorkflowRepo = New cWorkflowRepo
                objWorkflowRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                objWfmTask = objWorkflowRepo.GetOneTask(Session("tid1"), False)

                If objWfmTask Is Nothing Then
                    errWindow.errDebug(Me, objWorkflowRepo.ErrNumber - vbObjectError, objWorkflowRepo.ErrDescription, True)
                    Exit Sub
                End If
                btnBatchDowi.Visible = objWfmTask.CanBatchDealWi
            Else
                btnBatchDowi.Visible = False
            End If

            '20120524 added
            Call SaveGrpFilterToSession(Me, Request)

            ' Any saved data condition is dropped unless the page was opened with ifHasCond=1.
            If Me.ViewState("ifHasCond") <> "1" Then
                Session("DataCond") = ""
            End If

            ' A fresh visit starts unsorted on the first page.
            Me.ViewState("sortdbGrid1") = ""

            Me.ViewState("CurrentPageIndex") = 0
            ' The detail-pager choice comes from the "detailpager" cookie and defaults to "1",
            ' meaning checked.
            cbxDetailPager.Checked = WebPubFunc.GetCookie(Request, "detailpager", "val", "1") = "1"
            cbxDetailPager.Text = mRm.GetString("S58554")

            setDbGrid()

            ' Counts the user's work items in the Doing state that are not already open in
            ' Session("bookDatas"). With 3 such items and 1 of them open, the alert reports 2.
            Dim wis As cWorkItemRepo
            wis = New cWorkItemRepo
            Dim recN As Integer = 0
            wis.Connect(thisConn.m_stateForEsCore3, "", "")
            rsTmp = wis.GetList(thisConn.m_stateForEsCore3.loginInfo.userId, CESEnum_wiState.wiStatusDoing, recN, String.Empty, 0, 0, GetShowField(Me, thisConn, "workings"), CESEnum_OrdType.Ord_Modify_Down, "", "", 0, Session("bannerId"), "", Nothing)
            If wis.ErrNumber <> 0 Then
                errWindow.errDebug(Me, wis.ErrNumber - vbObjectError, wis.ErrDescription, True)
                Exit Sub
            End If
            Dim recordNum As Integer
            recordNum = rsTmp.rowCount
            Dim listWorkings As List(Of String) = New List(Of String)
            While Not rsTmp.eof
                listWorkings.Add(rsTmp.fieldsText("_wiId", Nothing))
                rsTmp.MoveNext()
            End While
            ' An empty Using block disposes the recordset at End Using.
            Using rsTmp
            End Using
            bookDatas = Session("bookDatas")
            If bookDatas IsNot Nothing Then
                For Each bookItem In bookDatas.Values
                    ' Items are matched on the work item id (WiId) of each open book.
                    If listWorkings.Contains(bookItem.thisBook.WiId) Then
                        listWorkings.Remove(bookItem.thisBook.WiId)
                    End If
                Next
            End If

            recordNum = listWorkings.Count

            If recordNum > 0 Then
                ' Alerts the count, sends the main frame to Doing.aspx and selects node 2 of the
                ' left frame's tree.
                Dim strScript As String = "alert('" & rmFunc(Resources.res.S00308, recordNum) & "');"
                strScript = strScript + "window.parent.main.location.href='../Appfunc/Doing.aspx';" + _
                                                            "var tree=window.parent.leftFrame.document.getElementById(""tvTreeView"");" + _
                                                            "tree.style.height=document.body.clientHeight;" + _
                                                            "tree.selectedNodeIndex=""2"";"
                innerScript(Me, strScript, "JavaScript", "gotoDoing", False, 1)
            End If

        Else
            Dim i As Integer
            Dim j As Integer
            Dim strCkBoxSeled As String = ""
            Dim strAryCkBox() As String = {}
            ' Collects checked row indexes as ",0,3"; the leading comma gives an empty first
            ' element after Split, so the replay loop starts at 1.
            If dbGrid1.Items.Count > 0 Then
                For i = 0 To dbGrid1.Items.Count - 1
                    If CType(dbGrid1.Items(i).Cells(0).Controls(0), HtmlControls.HtmlInputCheckBox).Checked = True Then
                        strCkBoxSeled += "," + i.ToString
                    End If
                Next
            End If
            If strCkBoxSeled.Length > 0 Then
                strAryCkBox = strCkBoxSeled.Split(",")
            End If
            ' The checked rows are then re-ticked, so the selection the user made is still shown
            ' after the postback.
            If strAryCkBox.Length > 1 Then
                For j = 1 To strAryCkBox.Length - 1
                    Dim col As Integer = CInt(strAryCkBox(j))
                    CType(dbGrid1.Items(col).Cells(0).Controls(0), HtmlControls.HtmlInputCheckBox).Checked = True
                Next
            End If

            Dim meventSourceID As String = Request(postEventSourceID)
            ' For postbacks that did not come from a dbGrid1 row, the detail grids, which are
            ' added at run time and not rebuilt by the framework, are created again from the saved
            ' column map.
            If meventSourceID Is Nothing OrElse meventSourceID.StartsWith("dbGrid1$") = False Then
                '文档自动刷新没有正确的控件源 indicate wi_wait file is updated,should refresh it's data grid
                thisColIndex = ViewState("thisColIndex")
                AddDetailTabControlsNew()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds dbGrid1 for the current task, sort and page, then rebuilds the detail grids for the
    ''' selected row. Every path ends at ExitLine, which leaves an empty page of one, or at
    ''' SecondExit, which keeps the grid; both dispose the recordsets.
    ''' </summary>
    Sub setDbGrid()
        Dim i As Integer
        Dim irc As Integer
        Dim rs As CLDBCommon.IESRecordset = Nothing
        Dim rsWi As CLDBCommon.IESRecordset = Nothing
        Dim err As String = ""
        Dim RecordCount As Long = -1
        Dim PageCount As Integer = 0
        Dim tab As ESRtTable

        ' The link and picture lookups are rebuilt from scratch for each bind.
        m_arrLinkN.Clear()
        m_arrPicN.Clear()
        m_bSetdbgridDone = True

        publicCls.getOrderInfo(Me.ViewState("sortdbGrid1"), msOrdByFld, miOrdBy)

        If Session("tid1") IsNot Nothing Then miTid = Session("tid1")
        Dim _repref As String = ""
        _repref = Session("repref")
        ' Without a table set nothing can be shown, so the page falls back to the empty state.
        If Not GetTabs_new_(Me, m_oTabsNew, thisConn, _repref, miTid) Then GoTo ExitLine
        ' The checkbox and detail columns stay hidden until data has been bound and the task is
        ' known.
        dbGrid1.Columns(0).Visible = False
        dbGrid1.Columns(1).Visible = False

        ' Despite its name, this holds the page size passed to the data calls.
        PageCount = thisstyle.pageSize
        ' Gets the total record count from the data call, which is later shown as the record
        ' number; if it comes back 0, the fetched row count is used.
        Dim pageIndex As Integer

        ' With no task, the user's work items of every state are paged (page number 1-based), and
        ' a non-empty result skips the task-data branch.
        If miTid = -1 Then
            Dim wis As cWorkItemRepo
            Dim sqlORD As String = GetShowField(Me, thisConn, "workings")
            wis = New cWorkItemRepo
            wis.Connect(thisConn.m_stateForEsCore3, "", "")
            rsWi = wis.GetList(thisConn.m_stateForEsCore3.loginInfo.userId, CESEnum_wiState.wiStatusAll, pageIndex, msOrdByFld,
                            PageCount, Me.ViewState("CurrentPageIndex") + 1, sqlORD, miOrdBy, "", GetFilter(txtSearch.Text), thisConn.replacerId, Session("bannerId"), "", thisConn.m_oUserOption)
            If rsWi.eof = False Then GoTo ExpectedLine
            GoTo ExitLine
        End If
        Dim sqlFilter As String = ""
        If Me.ViewState("ifHasCond") = "1" Then
            sqlFilter = m_oTabsNew.ReplaceFilterFlds(Session("DataCond"), False)
        End If

        Dim sqlShow As String

        ' Task data uses the "working" field set; the no-task list uses "workings".
        sqlShow = GetShowField(Me, thisConn, "working")
        Dim grpFilter As String
        grpFilter = Session("grpFilter")
        If grpFilter Is Nothing Then
            grpFilter = ""
        End If
        tab = m_oTabsNew.Item(0)
        Dim oGetData As cGetData

        ' Task rows are ordered by the main table's name.
        Dim orderByRcBy As String = m_oTabsNew.Item(0).Name
        ' 上下级PDM调整
        oGetData = New cGetData
        oGetData.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        rs = oGetData.GetData_todo(_repref, m_oTabsNew, orderByRcBy, miTid, pageIndex, err, PageCount, Me.ViewState("CurrentPageIndex") + 1,
                              thisConn.m_stateForEsCore3.loginInfo.userId, grpFilter, Session("DataCond"), sqlShow, GetFilter(txtSearch.Text), msOrdByFld, miOrdBy, "")

        If rs Is Nothing Then
            errWindow.errDebug(Me, oGetData.ErrNumber, oGetData.ErrDescription, True)
            GoTo ExitLine
        End If

        ' An empty result still resets paging through ExitLine.
        If rs.eof Then GoTo ExitLine
ExpectedLine:
        If dbGrid1.Visible = False Then
            dbGrid1.Visible = True
        End If
        If miTid = -1 Then
            If pageIndex = 0 Then
                pageIndex = rsWi.rowCount
            End If
            showGridNew(dbGrid1, rsWi, err, pageIndex)
        Else
            If pageIndex = 0 Then
                pageIndex = rs.rowCount
            End If
            showGridNew(dbGrid1, rs, err, pageIndex)
        End If

        ' Row checkboxes are offered only for a positive task id, which the batch buttons need.
        If miTid > 0 Then
            dbGrid1.Columns(0).Visible = True
        Else
            dbGrid1.Columns(0).Visible = False
        End If

        adjustMenu()

        ' The detail grids are built again below, so any earlier ones are removed first.
        If panelMain.Controls.Count > 0 Then
            panelMain.Controls.Clear()
        End If

        ' With a single table there are no detail grids, and cbxDetailPager keeps its previous
        ' visibility.
        If m_oTabsNew.Count <= 1 Then GoTo SecondExit

        ' Each detail table is filtered by the selected row's record id, work item id and state1,
        ' read from the hidden cells at thisColIndex plus miFixCol; j-1 picks that table's picture
        ' and link lists.
        If miTid <> 0 And m_oTabsNew.Count > 1 Then
            dbGrid1.Columns(1).Visible = True
            Dim j As Integer
            For j = 1 To m_oTabsNew.Count - 1
                tab = m_oTabsNew.Item(j)
                newDetailTableNew(tab, dbGrid1.SelectedItem.Cells(thisColIndex.rcId + miFixCol).Text,
                  dbGrid1.SelectedItem.Cells(thisColIndex.wiId + miFixCol).Text, 0, CType(CInt(dbGrid1.SelectedItem.Cells(thisColIndex.state1 + miFixCol).Text), CESEnum_wiState1), j - 1)
            Next
        End If

        ' The detail-pager checkbox shows only when at least one detail grid was added.
        If dbGrid1.Visible AndAlso m_oTabsNew.Count > 1 AndAlso panelMain.Controls.Count > 0 Then
            cbxDetailPager.Visible = True
        Else
            cbxDetailPager.Visible = False
        End If
        GoTo SecondExit
' Empty state: the grid is hidden and paging is reset to page 1 of 1 before the pager is
' refreshed.
ExitLine:
        dbGrid1.Visible = False
        lblRecordNum.Text = 0
        Me.ViewState("PageCount") = 1
        Me.ViewState("CurrentPageIndex") = 0
        ShowButton()
        If panelMain.Controls.Count > 0 Then
            panelMain.Controls.Clear()
        End If
SecondExit:
        ' Using with Nothing skips Dispose, so recordsets that were never fetched do not matter.
        Using rs
        End Using
        Using rsWi
        End Using
    End Sub

    '待办页面 主表和子表需要连接
    Private Sub AddDetailTabControlsNew()
        ' Stops if setDbGrid already filled the panel in this request, so grids are not added
        ' twice.
        If panelMain.Controls.Count > 0 Then Exit Sub
        If dbGrid1.SelectedItem Is Nothing Then Exit Sub

        If (Session("tid1") IsNot Nothing) Then
            miTid = Session("tid1")
        End If
        Dim _repref As String = ""
        _repref = Session("repref")
        ' The table set is reused when setDbGrid already loaded it, and fetched only otherwise.
        If m_oTabsNew Is Nothing AndAlso Not GetTabs_new_(Me, m_oTabsNew, thisConn, _repref, miTid) Then Exit Sub

        If m_oTabsNew.Count <= 1 Then Exit Sub

        If (miTid <> 0) And m_oTabsNew.Count > 1 Then
            Dim j As Integer

            dbGrid1.Columns(1).Visible = True
            For j = 1 To m_oTabsNew.Count - 1
                Dim tab As ESRtTable = m_oTabsNew.Item(j)
                newDetailTableNew(tab, dbGrid1.SelectedItem.Cells(thisColIndex.rcId + miFixCol).Text, dbGrid1.SelectedItem.Cells(thisColIndex.wiId + miFixCol).Text, 0, CType(CInt(dbGrid1.SelectedItem.Cells(thisColIndex.state1 + miFixCol).Text), CESEnum_wiState1), j - 1)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the recordset into a DataTable, escapes text, and replaces link values with their
    ''' display text. It also records the link and picture lookups, updates paging from rowCount,
    ''' binds g, then styles rows, picks a selection and hides system columns. Errors reset paging
    ''' and leave the grid unchanged.
    ''' </summary>
    Private Sub showGridNew(ByVal g As DataGrid, ByRef rs As CLDBCommon.IESRecordset, ByVal hiddenCols As String, ByVal rowCount As Integer)
        ' An empty recordset leaves the grid and paging as they were.
        If rs.eof Then Exit Sub
        Dim i As Integer
        Dim fieldName As String
        Dim hiddenColsGrid As String = ""
        Dim hFormat As New Hashtable()
        Dim idx As New List(Of Integer)
        ' Grid key is the ID after "dbGrid"; "dbGrid1" gives "1", which is the key prefix used in
        ' the link and picture lookups.
        Dim gridKey As String = g.ID.Substring(6)
        Dim fieldsDataFormat As Hashtable

        Try
            ' The hidden-column list is worked out first; thisColIndex is saved to ViewState right
            ' after it so postbacks can find the system cells.
            hiddenColsGrid = getHiddenColsNew(rs, thisColIndex, hiddenCols, True, rowCount)

            Me.ViewState("thisColIndex") = thisColIndex
            If m_oTabsNew.Count = 0 Then
                fieldsDataFormat = GetFieldsDataFormat_new(Nothing)
            Else
                fieldsDataFormat = GetFieldsDataFormat_new(m_oTabsNew.Item(0))
            End If

            Dim dt As DataTable
            dt = New DataTable

            '创建列
            For i = 0 To rs.fieldCount - 1
                ' Each recordset column becomes a DataTable column of the same name.
                fieldName = rs.fieldName(i)
                dt.Columns.Add(fieldName)

                dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
                ' Date-only fields are typed DateTime so grid_itemDataBound can recognise them by
                ' the DataItem type.
                If rs.fieldType(i) = CLDBCommon.ESDataTypes.ESDT_DateOnly Then
                    dt.Columns(dt.Columns.Count - 1).DataType = Type.GetType("System.DateTime")
                End If

                ' Integer and double columns are remembered for CellFormat.
                If rs.fieldType(i) = CLDBCommon.ESDataTypes.ESDT_Integer Or rs.fieldType(i) = CLDBCommon.ESDataTypes.ESDT_Double Then
                    idx.Add(i)
                End If
                ' Display formats are looked up by field name and stored by column index.
                If Not fieldsDataFormat Is Nothing AndAlso fieldsDataFormat.ContainsKey(fieldName) Then
                    hFormat.Add(i, fieldsDataFormat(fieldName))
                End If
            Next

            ' When a wiId field exists, the hyperlink column takes its target from _wiId.
            If thisColIndex.wiId > 0 Then
                CType(g.Columns(4), HyperLinkColumn).DataNavigateUrlField = "_wiId"
            End If
            GetPicLinkColsInTablesNew()
            Dim linkColsN As String = "", picColsN As String = ""
            ' Field names are turned into 1-based positions; a link field at index 2 adds "3" to
            ' linkColsN.
            If (m_sPicCols <> "") Or (m_sLinkCols <> "") Then
                For i = 0 To rs.fieldCount - 1
                    If f_itemExists(rs.fieldName(i), m_sPicCols, ",") Then
                        f_appItemToList((i + 1), picColsN, ",", True)
                    End If
                    If f_itemExists(rs.fieldName(i), m_sLinkCols, ",") Then
                        f_appItemToList((i + 1), linkColsN, ",", True)
                    End If
                Next
            End If
            ' MakeLinkNosNew walks the recordset and rewinds it, so the row loop below still
            ' starts at the first record.
            If m_oTabsNew.Count > 0 Then
                MakeLinkNosNew(rs, linkColsN, m_oTabsNew.Item(0))
                InitFieldMaps(rs, m_oTabsNew.Item(0))
            End If

            Dim pageSize As Integer
            pageSize = thisstyle.pageSize
            lblRecordNum.Text = rowCount
            ' PageCount is at least 1: 45 rows at page size 20 give 3 pages, and 0 rows give 1.
            Me.ViewState("PageCount") = Math.Max(1.0#, Math.Ceiling(CDbl(lblRecordNum.Text) / pageSize))

            ' Pulls the current page back inside range; for example, index 3 with 3 pages becomes
            ' 2.
            If Me.ViewState("CurrentPageIndex") + 1 > Me.ViewState("PageCount") Then
                Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1
            End If

            Dim num As Integer
            Dim rowNum As Integer = 0
            Dim colNum As Integer = 0
            num = 0
            While rs.eof = False

                Dim row As DataRow
                row = dt.NewRow
                For i = 0 To rs.fieldCount - 1

                    Dim fValue As Object = rs.fields(i)
                    '处理XML非法字符
                    If fValue Is Nothing Then
                        ' Nothing is stored as DBNull so the DataTable column accepts it.
                        fValue = Convert.DBNull
                    End If
                    If rs.fieldType(i) = CLDBCommon.ESDataTypes.ESDT_Text AndAlso fValue IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(CType(fValue, String)) Then
                        ' Angle brackets in text are escaped before binding.
                        fValue = fValue.Replace("<", "&lt;").Replace(">", "&gt;")
                    End If
                    '处理图片和链接字段
                    If linkColsN <> "" AndAlso f_itemExists($"{(i + 1)}", linkColsN, ",") Then
                        ' colNum counts link columns within this row, matching the second index of
                        ' m_arrLinkNos. The cell shows the display part, and the link number is
                        ' stored under "1-{row}-{column}".
                        If Not IsDBNull(fValue) AndAlso Not String.IsNullOrEmpty(fValue) AndAlso m_arrLinkNos(rowNum, colNum) IsNot Nothing Then
                            fValue = m_arrLinkNos(rowNum, colNum).Split("|")(1)
                            m_arrLinkN.Add($"{gridKey}-{rowNum}-{(i + 1)}", m_arrLinkNos(rowNum, colNum).Split("|")(0))
                        End If
                        ' colNum moves on even for empty values, so later link columns keep their
                        ' position.
                        colNum += 1
                    End If
                    If Not IsDBNull(fValue) AndAlso Not String.IsNullOrEmpty(fValue) AndAlso Not String.IsNullOrEmpty(picColsN) And f_itemExists($"{(i + 1)}", picColsN, ",") Then
                        ' Pictures keep their raw value under the same key scheme for GetPic.
                        m_arrPicN.Add($"{gridKey}-{rowNum}-{(i + 1)}", fValue)
                    End If
                    row(i) = fValue

                Next

                dt.Rows.Add(row)
                rs.MoveNext()

                rowNum += 1
                colNum = 0
                num += 1
            End While

            With g
                ' Action column captions come from resources.
                TryCast(.Columns(1), ButtonColumn).Text = Resources.res.S00086
                TryCast(.Columns(2), ButtonColumn).Text = Resources.res.S00046
                TryCast(.Columns(3), ButtonColumn).Text = Resources.res.S00313
                TryCast(.Columns(4), HyperLinkColumn).Text = Resources.res.S00274
                TryCast(.Columns(5), ButtonColumn).Text = Resources.res.S00090
                DataStyleSet(g, thisstyle)

                .DataSource = dt
                .PageSize = pageSize
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                InitMaxCharCount(m_hMaxCharCount, .ID)
                ' m_sHiddenCols is set before DataBind because grid_itemDataBound reads it for
                ' every row.
                m_sHiddenCols = hiddenColsGrid
                .DataBind()

                ' Runs after DataBind, once grid_itemDataBound has recorded the widest row.
                Call SetGridWrapOrNo(g, thisstyle, m_hMaxCharCount(.ID.ToLower()))

                '设置标题 title sort
                If .AllowSorting Then
                    setGridHeaderText(g, Me.ViewState("sortdbGrid1"))
                End If
                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid")

            End With
        Catch ex As XmlException

            ' XML errors report the line number and refresh the pager; the general branch below
            ' resets paging without calling ShowButton.
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
            lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        Catch ex As Exception
            errWindow.errDebug(Me, -491, ex.Message, True)
            lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            Exit Sub
        End Try

        ' Alternate coloring: even rows take turnColor1 and odd rows turnColor2.
        If thisstyle.turnflag = "1" Then
            For i = 0 To g.Items.Count - 1
                If i Mod 2 = 0 Then
                    g.Items(i).BackColor = Drawing.Color.FromName(thisstyle.turnColor1)
                Else
                    g.Items(i).BackColor = Drawing.Color.FromName(thisstyle.turnColor2)
                End If
            Next
        End If

        CellFormat(hFormat, g, idx)

        ' Called after PageCount is updated so the pager buttons match the new page count.
        ShowButton()

        ' Something always stays selected when rows exist, because the detail grids read
        ' dbGrid1.SelectedItem.
        If g.SelectedIndex = -1 And g.Items.Count > 0 Then
            g.SelectedIndex = 0
        Else
            If g.SelectedIndex > g.Items.Count - 1 Then
                g.SelectedIndex = 0
            End If
        End If
        '
        miFixCol = g.Columns.Count

        '标识同步消息
        maskWi_wait()

        ' System columns are hidden last, after the selection is fixed.
        setGridHiddenCols(g, hiddenColsGrid, 0, False)
    End Sub

    ''' <summary>
    ''' Decides per row which action links stay in the undo, process and back cells, then shows each
    ''' whole column only if some row kept its link. The undo link's text is later compared in
    ''' dbGrid_ItemCommand to choose the operation.
    ''' </summary>
    Public Sub adjustMenu()
        If dbGrid1.Items.Count = 0 Then Exit Sub

        Dim myCurRow As TableRow
        Dim isFirst As Boolean
        Dim delSrcEn As Boolean
        Dim canWatchWfProc As Boolean
        Dim canReturn As Boolean
        Dim strWords As String

        strWords = ""
        delSrcEn = False
        canWatchWfProc = False
        canReturn = False
        ' Walks the rendered table rows, including header and footer, and acts only on item,
        ' alternating and selected rows.
        For Each myCurRow In dbGrid1.Controls(0).Controls
            If CType(myCurRow, DataGridItem).ItemType = ListItemType.Item _
                    Or CType(myCurRow, DataGridItem).ItemType = ListItemType.AlternatingItem _
                    Or CType(myCurRow, DataGridItem).ItemType = ListItemType.SelectedItem Then
                isFirst = False
                ' Undo is considered only when state1 is 1 or isFirst is "2"; other rows lose the
                ' link in cell 5.
                If (CDbl(myCurRow.Cells(thisColIndex.state1 + miFixCol).Text) = 1) Or (myCurRow.Cells(thisColIndex.isFirst + miFixCol).Text = "2") Then
                    isFirst = True
                End If
                If isFirst = False Then
                    myCurRow.Cells(5).Controls.Clear()
                Else
                    ' With isFirst "2", the link gets the S00087 text and a confirm prompt only
                    ' when CanDelete is 1.
                    If myCurRow.Cells(thisColIndex.isFirst + miFixCol).Text = "2" Then
                        If CDbl(myCurRow.Cells(thisColIndex.CanDelete + miFixCol).Text) = 1 Then
                            strWords = Resources.res.S00087
                            CType(myCurRow.Cells(5).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:return confirm(""" + Resources.res.S01039 + """)")
                            CType(myCurRow.Cells(5).Controls(0), LinkButton).Text = strWords
                            delSrcEn = True
                        Else
                            myCurRow.Cells(5).Controls.Clear()
                        End If
                    Else
                        ' With state1 1, the link gets the S01038 text and its own confirm prompt.
                        If CDbl(myCurRow.Cells(thisColIndex.state1 + miFixCol).Text) = 1 Then
                            strWords = Resources.res.S01038
                            CType(myCurRow.Cells(5).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:return confirm(""" + Resources.res.S01040 + """)")
                            CType(myCurRow.Cells(5).Controls(0), LinkButton).Text = strWords
                            delSrcEn = True '所有用户可以 undo
                        End If
                    End If
                End If
                ' The process cell keeps its link only when canWatchWfProc is 1.
                If CDbl(myCurRow.Cells(thisColIndex.canWatchWfProc + miFixCol).Text) <> 1 Then
                    myCurRow.Cells(4).Controls.Clear()
                Else
                    canWatchWfProc = True
                End If

                ' The back link needs isFirst other than 2 and a non-zero canReturn.
                If CDbl(myCurRow.Cells(thisColIndex.isFirst + miFixCol).Text) <> 2 Then
                    If CDbl(myCurRow.Cells(thisColIndex.canReturn + miFixCol).Text) <> 0 Then
                        canReturn = True
                    Else '不能返回时应该隐
                        myCurRow.Cells(3).Controls.Clear()
                    End If
                Else
                    ' 第一次到达时应隐
                    myCurRow.Cells(3).Controls.Clear()
                End If
            End If
        Next
        ' A column shows as soon as one row kept its link.
        dbGrid1.Columns(5).Visible = delSrcEn
        dbGrid1.Columns(4).Visible = canWatchWfProc
        dbGrid1.Columns(3).Visible = canReturn
        ' Batch back also needs batch processing to be offered, at least one returnable row, and a
        ' positive task id.
        btnBatchBackwi.Visible = btnBatchDowi.Visible AndAlso canReturn AndAlso Session("tid1") > 0
    End Sub
    ''对书籍目录的各表进行标识
    Private Sub maskWi_wait()
        ' Marks each row's cell 2 with one status, checked in this order: returned (state1 "2"),
        ' overdue, then unread.
        Dim myCurRow As DataGridItem
        For Each myCurRow In dbGrid1.Items
            If myCurRow.ItemType = ListItemType.Item Or _
                   myCurRow.ItemType = ListItemType.AlternatingItem Or _
                   myCurRow.ItemType = ListItemType.SelectedItem Then
                Dim fName As String

                ' Keeps the cell's text so a label can show it next to the icon.
                fName = myCurRow.Cells(2).Text
                If myCurRow.Cells(thisColIndex.state1 + miFixCol).Text = "2" Then
                    '已经返回，显示另一常量不一样
                    Dim lbl As New Label
                    lbl.Text = fName
                    myCurRow.Cells(2).Controls.Add(lbl)
                    Dim redoImg As New HtmlControls.HtmlImage
                    With redoImg
                        .Height = 16
                        .Width = 16
                        .Src = "../images/redo_red.bmp"
                    End With
                    myCurRow.Cells(2).Controls.Add(redoImg)
                ElseIf IsDate(myCurRow.Cells(thisColIndex.dlDate + miFixCol).Text) AndAlso CDate(myCurRow.Cells(thisColIndex.dlDate + miFixCol).Text) < Now AndAlso CDate(myCurRow.Cells(thisColIndex.dlDate + miFixCol).Text).ToOADate > 0 Then
                    Dim lbl As New Label
                    lbl.Text = fName
                    myCurRow.Cells(2).Controls.Add(lbl)
                    Dim DELAYImg As New HtmlControls.HtmlImage
                    With DELAYImg
                        .Height = 16
                        .Width = 16
                        .Src = "../images/DELAY.bmp"
                    End With
                    myCurRow.Cells(2).Controls.Add(DELAYImg)
                ElseIf myCurRow.Cells(thisColIndex.read + miFixCol).Text = "0" Then
                    '未读显示背景图案
                    Dim lbl As New Label
                    lbl.Text = fName
                    myCurRow.Cells(2).Controls.Add(lbl)
                    Dim lbBtn As LinkButton
                    ' Controls(0) is still the cell's own link button because the label was added
                    ' after it.
                    lbBtn = myCurRow.Cells(2).Controls(0)
                    lbBtn.Style.Add("background-image", "../images/noRead.PNG")
                    lbBtn.Style.Add("background-repeat", "no-repeat")
                    lbBtn.Style.Add("padding-right", "10px")
                    lbBtn.Style.Add("background-position", "right")
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds a title label, a sortable DataGrid and a pager for one detail table, limited to the
    ''' given record and work item. The page index and filter choice come from ViewState keys ending
    ''' in Tab.Id. link and picture keys use Tab.Id as the grid key.
    ''' </summary>
    Public Sub newDetailTableNew(ByVal Tab As ESRtTable, ByVal rcId As String, ByVal wiId As String,
        ByVal state As CESEnum_wiState, ByVal state1 As CESEnum_wiState1, ByVal idx As Integer)
        Dim myGrid As DataGrid
        Dim rs As CLDBCommon.IESRecordset

        Dim pageSize As Integer
        Dim pageIndex As Integer
        Dim linkColsN As String = "", picColsN As String = ""
        Dim colNum, rowNum As Integer
        '建立label
        Dim titleLabel As New Label

        With titleLabel
            ' IDs carry the table id, so postbacks and grid_itemDataBound can tell the detail
            ' tables apart.
            .ID = "lbl" & Tab.Id
            .Text = "[ " & IIf(Tab.Alias <> "", Tab.Alias, Tab.Name) & " ]"
            .Font.Bold = True
            .Attributes.Add("align", "left")
            .ForeColor = Drawing.Color.FromName("#FF9900")
            .Style.Add("margin-left", "40px")
        End With
        panelMain.Controls.Add(titleLabel)
        '建立gridview
        myGrid = New DataGrid
        Dim totalNum As Integer
        ' A missing sort entry becomes "" so getOrderInfo and DataView.Sort get a string.
        If Me.ViewState("sortdbGrid" & Tab.Id) Is Nothing Then
            Me.ViewState("sortdbGrid" & Tab.Id) = ""
        End If
        ' Overwrites msOrdByFld and miOrdBy that the main grid set earlier.
        publicCls.getOrderInfo(Me.ViewState("sortdbGrid" & Tab.Id), msOrdByFld, miOrdBy)

        Dim strHiddenCols As String = ""
        Dim oGetData As cGetData
        oGetData = New cGetData
        oGetData.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

        pageSize = thisstyle.pageSize
        pageIndex = 1
        ' When detail paging is off, a page size of 0 is passed and the pager's SetPage is
        ' skipped; otherwise the stored 1-based page is used, defaulting to 1.
        If Not cbxDetailPager.Checked Then
            pageSize = 0
        Else
            If Not Integer.TryParse(Me.ViewState("PageIndex_" & Tab.Id), pageIndex) Then
                pageIndex = 1
            End If
        End If
FetchDetail:
        ' The search text filters this table only when its pager's filter box was ticked.
        If Me.ViewState("PageFilterChecked_" & Tab.Id) IsNot Nothing AndAlso Me.ViewState("PageFilterChecked_" & Tab.Id) = "1" Then
            rs = oGetData.GetData(Tab, totalNum, strHiddenCols, rcId, wiId, pageSize, pageIndex, msOrdByFld, miOrdBy, "", GetFilter(Me.txtSearch.Text), "")
        Else
            rs = oGetData.GetData(Tab, totalNum, strHiddenCols, rcId, wiId, pageSize, pageIndex, msOrdByFld, miOrdBy, "", "", "")
        End If

        ' A stored page beyond the last one is clamped and saved, and the data is fetched again.
        ' With 25 rows and page size 10, a stored page 5 becomes 3.
        If pageIndex > Math.Max(1, Math.Ceiling(CDbl(totalNum) / pageSize)) Then
            pageIndex = Math.Max(1, Math.Ceiling(CDbl(totalNum) / pageSize))
            Me.ViewState("PageIndex_" & Tab.Id) = pageIndex
            Using rs
            End Using
            ' The hidden-column list is refilled by the new fetch, so it is emptied first.
            strHiddenCols = ""
            GoTo FetchDetail
        End If

        ' A failed fetch hides the main grid and removes all detail controls.
        If rs Is Nothing Then
            errWindow.errDebug(Me, Tab.ErrNumber - vbObjectError, Tab.ErrDescription, True)
            dbGrid1.Visible = False
            If panelMain.Controls.Count > 0 Then
                panelMain.Controls.Clear()
            End If
            Exit Sub
        End If

        GetPicLinkColsInTablesNew()

        ' idx selects this table's picture and link lists from the arrays filled by
        ' GetPicLinkColsInTablesNew.
        If (m_arrPicCols(idx) <> "") Or (m_arrLinkCols(idx) <> "") Then
            For i As Integer = 0 To rs.fieldCount - 1
                If f_itemExists(rs.fieldName(i), m_arrPicCols(idx), ",") Then
                    f_appItemToList((i + 1), picColsN, ",", True)
                End If
                If f_itemExists(rs.fieldName(i), m_arrLinkCols(idx), ",") Then
                    f_appItemToList((i + 1), linkColsN, ",", True)
                End If
            Next
        End If
        MakeLinkNosNew(rs, linkColsN, Tab)
        InitFieldMaps(rs, Tab)

        rowNum = 0
        colNum = 0
        Dim hcolumn As New Hashtable
        '存储字段格式
        Dim fieldsDataFormat As Hashtable = publicCls.GetFieldsDataFormat_new(Tab)
        Dim idx1 As List(Of Integer) = New List(Of Integer)
        '
        Dim dt As DataTable
        dt = New DataTable

        '创建列
        For i As Integer = 0 To rs.fieldCount - 1
            dt.Columns.Add(rs.fieldName(i))
            dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
            ' Date-only fields become DateTime and doubles become Double, so the DataView sorts
            ' them by value.
            If rs.fieldType(i) = CLDBCommon.ESDataTypes.ESDT_DateOnly Then
                dt.Columns(dt.Columns.Count - 1).DataType = Type.GetType("System.DateTime")
            ElseIf rs.fieldType(i) = CLDBCommon.ESDataTypes.ESDT_Double Then
                dt.Columns(dt.Columns.Count - 1).DataType = Type.GetType("System.Double")
            End If
            If rs.fieldType(i) = CLDBCommon.ESDataTypes.ESDT_Integer Or rs.fieldType(i) = CLDBCommon.ESDataTypes.ESDT_Double Then
                idx1.Add(i)
            End If
            If Not fieldsDataFormat Is Nothing AndAlso fieldsDataFormat.ContainsKey(rs.fieldName(i)) Then
                hcolumn.Add(i, fieldsDataFormat(rs.fieldName(i)))
            End If
        Next

        While rs.eof = False

            Dim row As DataRow
            row = dt.NewRow
            For i As Integer = 0 To rs.fieldCount - 1

                ' DBNull values go straight into the row, skipping escaping and the link and
                ' picture handling.
                If IsDBNull(rs.fields(i)) Then
                    row(i) = DBNull.Value

                    GoTo ConLine
                End If

                Dim fValue As Object = rs.fields(i)
                If fValue Is Nothing Then
                    fValue = Convert.DBNull
                End If
                If rs.fieldType(i) = CLDBCommon.ESDataTypes.ESDT_Text AndAlso fValue IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(CType(fValue, String)) Then
                    fValue = fValue.Replace("<", "&lt;").Replace(">", "&gt;")
                End If
                If linkColsN <> "" AndAlso f_itemExists($"{(i + 1)}", linkColsN, ",") Then
                    If Not IsDBNull(fValue) AndAlso Not String.IsNullOrEmpty(fValue) AndAlso m_arrLinkNos(rowNum, colNum) IsNot Nothing Then
                        fValue = m_arrLinkNos(rowNum, colNum).Split("|")(1)
                        ' Link numbers are keyed by Tab.Id, matching the key grid_itemDataBound
                        ' takes from "dbGrid"&Tab.Id.
                        m_arrLinkN.Add($"{Tab.Id}-{rowNum}-{i + 1}", m_arrLinkNos(rowNum, colNum).Split("|")(0))
                    End If
                    colNum += 1
                End If
                If Not IsDBNull(fValue) AndAlso Not String.IsNullOrEmpty(fValue) AndAlso Not String.IsNullOrEmpty(picColsN) AndAlso f_itemExists($"{(i + 1)}", picColsN, ",") Then
                    m_arrPicN.Add($"{Tab.Id}-{rowNum}-{i + 1}", fValue)
                End If
                row(i) = fValue

ConLine:

            Next

            dt.Rows.Add(row)

            rs.MoveNext()
            rowNum += 1
            colNum = 0
        End While

        Dim dv As New DataView(dt)

        ' The stored "field asc/desc" value sorts the rows in memory; "" leaves the order as
        ' fetched.
        dv.Sort = Me.ViewState("sortdbGrid" & Tab.Id) 'sortExp

        '建立datagrid
        panelMain.Controls.Add(myGrid)

        Try

            With myGrid
                ' dataGridSort and grid_itemDataBound both take the table id from this ID.
                .ID = "dbGrid" & Tab.Id
                .AllowPaging = False
                .AllowSorting = True
                ' Columns are generated from the data, so detail cells start at index 0 and need
                ' no fixed-column offset.
                .AutoGenerateColumns = True
                .CellPadding = 3
                .CellSpacing = 0
                .BorderWidth = 1
                DataStyleSet(myGrid, thisstyle)
                .CssClass = "ctt2"
                .DataSource = dv
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                InitMaxCharCount(m_hMaxCharCount, .ID)
                ' Set before DataBind for grid_itemDataBound.
                m_sHiddenCols = strHiddenCols

                .DataBind()

                '设置标题 title sort
                If .AllowSorting Then
                    setGridHeaderText(myGrid, Me.ViewState("sortdbGrid" & Tab.Id))
                End If
                '
                AddHandler .SortCommand, AddressOf dataGridSort
                '边线
                .Attributes.Add("style", "margin-top: 5px;margin-bottom: 10px;margin-left:20px;border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")

                Call SetGridWrapOrNo(myGrid, thisstyle, m_hMaxCharCount(.ID.ToLower()))
            End With
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
        End Try

        Dim dbGridPager As Uo_Pagination
        ' A pager user control is loaded for every detail table and shown only when detail paging
        ' is on.
        dbGridPager = Me.Page.LoadControl("~/Appfunc/Uo_Pagination.ascx")
        dbGridPager.ID = "dbGridPager" & Tab.Id
        dbGridPager.Visible = cbxDetailPager.Checked
        panelMain.Controls.Add(dbGridPager)
        ' TargetId links the pager events back to this table's ViewState keys.
        dbGridPager.TargetId = Tab.Id
        If pageSize <> 0 Then
            ' SetPage takes the page count, a 0-based index and the total: 25 rows at size 10 on
            ' page 2 give (3, 1, 25).
            dbGridPager.SetPage(Math.Max(1, Math.Ceiling(totalNum / pageSize)), pageIndex - 1, totalNum)
        End If
        ' Only records the chosen page; it is used the next time this table is built.
        AddHandler dbGridPager.PageIndexChange,
            Sub(sender As Object, index As Integer)
                Dim targetId = DirectCast(sender, Uo_Pagination).TargetId
                Me.ViewState("PageIndex_" & targetId) = index + 1 '恢复成页面上显示的页码
            End Sub
        ' The filter option is offered only when the search box has non-blank text.
        dbGridPager.ShowPageFilter(Not String.IsNullOrEmpty(txtSearch.Text.Trim))
        If Me.ViewState("PageFilterChecked_" & Tab.Id) = "1" Then
            dbGridPager.SetPageFilterChecked(True)
        End If
        AddHandler dbGridPager.PageFilterCheckedChanged, AddressOf chkFilter_PageFilterCheckedChanged

        CellFormat(hcolumn, myGrid, idx1)

        ' The hidden-column list is worked out again from the exhausted recordset before it is
        ' disposed.
        strHiddenCols = getHiddenColsNew(rs, thisColIndex, strHiddenCols, False, 0)
        Using rs
        End Using
        If strHiddenCols.Length > 0 Then
            setGridHiddenCols(myGrid, strHiddenCols, 0, False)
        End If
    End Sub

    ''' <summary>
    ''' Collects picture and link field names (alias, else name) into m_sPicCols and m_sLinkCols for
    ''' the main table, and into the arrays at index j-1 for each detail table.
    ''' </summary>
    Private Sub GetPicLinkColsInTablesNew()
        Dim pics As String = ""
        Dim links As String = ""
        Dim i As Integer
        ' With no tables, the earlier lists are kept.
        If m_oTabsNew.Count = 0 Then Exit Sub

        Try
            Dim tabs As ESRtTable = m_oTabsNew.Item(0)
            For i = 0 To tabs.Fields.Count - 1
                If tabs.Fields.Item(i).BaseType = CESEnum_BaseType.ESDT_Picture Then
                    If tabs.Fields(i).Alias = "" Then
                        f_appItemToList(tabs.Fields.Item(i).Name, pics, ",", True)
                    Else
                        f_appItemToList(tabs.Fields.Item(i).Alias, pics, ",", True)
                    End If
                End If
                If tabs.Fields.Item(i).BaseType = CESEnum_BaseType.ESDT_Link Then
                    If tabs.Fields(i).Alias = "" Then
                        f_appItemToList(tabs.Fields.Item(i).Name, links, ",", True)
                    Else
                        f_appItemToList(tabs.Fields.Item(i).Alias, links, ",", True)
                    End If
                End If
            Next
            m_sPicCols = pics
            m_sLinkCols = links
            Dim tabCount As Integer = m_oTabsNew.Count
            ' With a single table the arrays are left as they are; otherwise indexes 0 to
            ' tabCount-2 are filled.
            If tabCount < 2 Then Exit Sub
            ReDim Preserve m_arrPicCols(tabCount - 1)
            ReDim Preserve m_arrLinkCols(tabCount - 1)
            For j As Integer = 1 To tabCount - 1
                Dim tab As ESRtTable = m_oTabsNew.Item(j)
                pics = ""
                links = ""
                For i = 0 To tab.Fields.Count - 1
                    If tab.Fields.Item(i).BaseType = CESEnum_BaseType.ESDT_Picture Then
                        If tab.Fields(i).Alias = "" Then
                            f_appItemToList(tab.Fields.Item(i).Name, pics, ",", True)
                        Else
                            f_appItemToList(tab.Fields.Item(i).Alias, pics, ",", True)
                        End If
                    ElseIf tab.Fields.Item(i).BaseType = CESEnum_BaseType.ESDT_Link Then
                        If tab.Fields(i).Alias = "" Then
                            f_appItemToList(tab.Fields.Item(i).Name, links, ",", True)
                        Else
                            f_appItemToList(tab.Fields.Item(i).Alias, links, ",", True)
                        End If
                    End If
                Next
                m_arrPicCols(j - 1) = pics
                m_arrLinkCols(j - 1) = links
            Next
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Resolves the link numbers held in the given 1-based link columns into "LinkNo|display"
    ''' entries of m_arrLinkNos, laid out by row and link column.
    ''' </summary>
    Private Sub MakeLinkNosNew(ByVal rs As CLDBCommon.IESRecordset, ByVal linkColsN As String, ByVal tab As ESRtTable)

        ' With no link columns the earlier array stays as it is; callers check linkColsN before
        ' reading it.
        If linkColsN = "" Then Exit Sub
        m_arrLinkNos = Nothing

        Dim arrTmp() As String
        Dim i As Integer
        Dim vIdx As Integer
        Dim hIdx As Integer
        Dim oRepCaseRepo As cRepCaseRepo
        Dim rsTmp As CLDBCommon.IESRecordset
        Dim strIds As String = ""
        Dim RowIdx As Integer = 0

        rsTmp = Nothing

        arrTmp = linkColsN.Split(",")

        ' Collects every link value row by row, so 2 rows with 2 link columns give "a1,b1,a2,b2";
        ' the 1-based positions are turned back to 0-based for rs.fields.
        For i = 0 To rs.rowCount - 1
            For vIdx = 0 To arrTmp.Length - 1
                strIds = strIds & "," & rs.fields(CInt(arrTmp(vIdx)) - 1, "")
            Next
            rs.MoveNext()
        Next
        ' Rewinds so the caller can read the recordset from the start.
        rs.MoveFirst()
        ' Mid drops the leading comma.
        strIds = Mid(strIds, 2)

        If strIds = "" Then
            Exit Sub
        End If
        oRepCaseRepo = New cRepCaseRepo
        oRepCaseRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        rsTmp = oRepCaseRepo.GetCaseLinkByLinkNos(strIds)
        If oRepCaseRepo.ErrNumber <> 0 Then
            ' A repository failure is raised as an exception instead of being returned.
            Err.Raise(oRepCaseRepo.ErrNumber, , oRepCaseRepo.ErrDescription)
        End If

        If Not rsTmp Is Nothing Then
            ReDim m_arrLinkNos(rs.rowCount - 1, arrTmp.Length - 1)
            hIdx = 0
            For i = 0 To rsTmp.rowCount - 1
                ' The position of the returned LinkNo in strIds is split into row and column by
                ' the link-column count; with 2 link columns, position 3 gives row 1, column 1.
                vIdx = f_itemExistsIndex(rsTmp.fields("LinkNo", ""), strIds, ",")
                If vIdx = 0 Then
                    RowIdx = 0
                    hIdx = 0
                Else
                    RowIdx = vIdx \ (UBound(m_arrLinkNos, 2) + 1)
                    hIdx = vIdx Mod (UBound(m_arrLinkNos, 2) + 1)
                End If
                ' Positions past the last row end the fill.
                If RowIdx >= rs.rowCount Then Exit For
                m_arrLinkNos(RowIdx, hIdx) = rsTmp.fields("LinkNo", "") & "|" & rsTmp.fields("display", "")
                rsTmp.MoveNext()
            Next
        End If
        rsTmp = Nothing
    End Sub

    ''' <summary>
    ''' Runs the row actions of dbGrid1: "dowi" opens the record, "undo" runs the action named by
    ''' the link text, and "backwi" returns the work item, either through the batch page or
    ''' directly.
    ''' </summary>
    Private Sub dbGrid_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid1.ItemCommand
        Dim reopen As Boolean
        Dim objESM As cESM
        Dim goOp As XmlElement
        Dim wiId, strRecordId As String '
        Dim jumpStr As String
        Dim tstStr As String

        ' thisColIndex is restored before any hidden cell is read.
        If Me.ViewState("thisColIndex") IsNot Nothing Then
            thisColIndex = Me.ViewState("thisColIndex")
        End If
        goOp = Session("goOp")

        ' Work item id, reopen flag, record id and process permission are read from the hidden
        ' cells at thisColIndex plus miFixCol.
        wiId = e.Item.Cells(thisColIndex.wiId + miFixCol).Text
        reopen = (e.Item.Cells(thisColIndex.isFirst + miFixCol).Text = "2")

        strRecordId = e.Item.Cells(thisColIndex.rcId + miFixCol).Text
        Dim canWatchWfProc As String = ""
        canWatchWfProc = e.Item.Cells(thisColIndex.canWatchWfProc + miFixCol).Text

        ' Rows without a work item id are ignored.
        If wiId = "" Then
            Exit Sub
        End If
        objESM = New cESM
        objESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        Select Case e.CommandName
            Case "dowi"
                'window.open 自动弹出窗口要求要点击事件，window.location.href在xmlhttprequest时无法重定向,因此跳转到一新页面
                jumpStr = "../Appfunc/main.aspx?repref=" & Session("repref") & "&rcId=" & strRecordId & "&wiId=" & wiId & "&aepUrl=" & aepUrl & _
                    "&tid1=" & Session("tid1") & "&canWatchWfProc=" & canWatchWfProc & "&isReadOnly=" & CStr(0)
                ' Passing ifHasCond=1 on makes the page keep the saved data condition on return.
                If Me.ViewState("ifHasCond") = "1" Then
                    jumpStr = jumpStr + "&ifHasCond=1"
                End If
                jumpStr = jumpStr & "&dowi=1"
                Response.Redirect(jumpStr)
            Case "undo"
                Dim text As String
                ' The text adjustMenu put on the link decides which operation runs.
                text = CType(e.CommandSource, LinkButton).Text

                ' Default VBScript message box shown after the operation; the first case may
                ' replace it with an error text.
                tstStr = "MsgBox space(5) & """ & rmFunc(Resources.res.S01041, text) & """ & space(15), vbInformation+vbOKOnly,""" & Resources.res.S00147 & """" + ControlChars.Cr

                Select Case text
                    Case Resources.res.S00087 '"另开"
                        Dim moblnOpen, mobireadOnly As Boolean
                        moblnOpen = False
                        mobireadOnly = False
                        ' When MarkOpen fails, only the message changes; otherwise RepearWorkItem
                        ' runs, and a failure there reports and stops.
                        mobireadOnly = objESM.MarkOpen(strRecordId, "", moblnOpen, False, True)
                        If Not mobireadOnly Then
                            tstStr = "MsgBox space(5) & """ & objESM.ErrDescription & """ & space(15), vbInformation+vbOKOnly,""" & Resources.res.S00147 & """" + ControlChars.Cr
                        Else
                            If Not objESM.RepearWorkItem(wiId, "", True) Then
                                errWindow.errDebug(Me, objESM.ErrNumber, rmFunc(Resources.res.S01041, text), True)
                                Exit Sub
                            End If
                        End If
                    Case Resources.res.S01038 '"undo"
                        If Not objESM.ReleaseWorkItem(wiId) Then
                            errWindow.errDebug(Me, objESM.ErrNumber - vbObjectError, rmFunc(Resources.res.S01041, text), True)
                            Exit Sub
                        End If
                End Select
                ' The grid is rebuilt before the message script is added.
                setDbGrid()
                Call innerScript(Me, tstStr, "vbscript", "showMsgClientScript", True, 0)
            Case "backwi"
                Dim tabId, rtid As String
                tabId = e.Item.Cells(thisColIndex.tId + miFixCol).Text
                rtid = Session("repref").ToString
                ' The cell text is converted by VB rules into a Boolean.
                Dim saveRetData As Boolean = e.Item.Cells(thisColIndex.saveRetData + miFixCol).Text
                ' Without a task, the record's RtId is looked up and stored as repref.
                If Session("tid1").ToString = "-1" Then '如果没有通过流程中的待办进入,则
                    Dim oRepCaseRepo As cRepCaseRepo
                    oRepCaseRepo = New cRepCaseRepo
                    oRepCaseRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                    Dim case1 As cRepCase = oRepCaseRepo.GetOne(strRecordId)
                    If case1 Is Nothing Then
                        errWindow.errDebug(Me, oRepCaseRepo.ErrNumber - vbObjectError, oRepCaseRepo.ErrDescription, True)
                        Exit Sub
                    End If
                    rtid = case1.RtId
                    Session("repref") = rtid
                End If

                Dim moblnOpen, mobireadOnly As Boolean
                moblnOpen = False
                mobireadOnly = False
                ' The record must be marked open before returning it; otherwise the command stops.
                mobireadOnly = objESM.MarkOpen(strRecordId, wiId, moblnOpen, False, True)
                If Not mobireadOnly Then
                    errWindow.errDebug(Me, objESM.ErrNumber - vbObjectError, objESM.ErrDescription, True)
                    Exit Sub
                End If

                '退回
                If saveRetData = True Then '
                    ' A single-item return: one selected, none left out, one handled.
                    lNum = 1
                    lNoNum = 0
                    lDealNum = 1

                    Dim jumpUrl As String = "todoBatch.aspx?tid=" & tabId & "&rtid=" & rtid & "&swiIds=" & wiId & _
                        "&srcIds=" & strRecordId & "&isBack=1&batchBack=0"
                    ' The client script opens the batch page in return mode for this single item.
                    innerScript(Me, "BatchDowiClick('" & jumpUrl & "', 1)", "JavaScript", "showMsgClientScript", True, 1)
                Else '不保存数据， 则直接退回,然后打开主表
                    Dim rtnWiId As String = ""
                    ' A direct return that fails reports the error and checks the record back in.
                    If Not objESM.BatchBackWorkItem(rtid, wiId, "", strRecordId, rtnWiId) Then
                        errWindow.errDebug(Me, objESM.ErrNumber, objESM.ErrDescription, True)
                        If Not objESM.CheckIn(strRecordId, wiId, False, True) Then
                            errWindow.errDebug(Me, objESM.ErrNumber - vbObjectError, objESM.ErrDescription, True)
                            Exit Sub
                        End If
                    End If
                    setDbGrid()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Shared ItemDataBound handler for the main and detail grids. It styles links and headers,
    ''' blanks empty dates, cuts long text, and turns cells found in m_arrLinkN or m_arrPicN into
    ''' clickable links. It also tracks the widest row and adds hover colors.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        Dim pos As Long
        Dim text As String
        Dim hbg As HyperLink
        Dim imgLink As Boolean
        ' The grid key is the ID after "dbGrid": "1" for the main grid, the table id for detail
        ' grids.
        Dim pressedKey As String = CType(sender, DataGrid).ID.Substring(6)

        Dim cols As Long = e.Item.Cells.Count
        ' Every link button or hyperlink in the row takes the HbgFont size and color.
        For pos = 0 To cols - 1
            With e.Item.Cells(pos)
                If .Controls.Count > 0 Then
                    If String.Compare(.Controls(0).GetType().Name, "linkbutton", True) = 0 _
                        OrElse String.Compare(.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                        CType(.Controls(0), LinkButton).Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                        CType(.Controls(0), LinkButton).Style.Add("color", thisstyle.HbgFontColor)
                    ElseIf String.Compare(.Controls(0).GetType().Name, "hyperlink", True) = 0 Then
                        CType(.Controls(0), HyperLink).Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                        CType(.Controls(0), HyperLink).Style.Add("color", thisstyle.HbgFontColor)
                    End If
                End If
            End With
        Next

        ' Rows without DataItem (header, footer) take the header font and, when mbStyleWrap is
        ' False, nowrap, then stop.
        If e.Item.DataItem Is Nothing Then
            Dim cols1 As Long = e.Item.Cells.Count
            For pos = 0 To cols1 - 1
                With e.Item.Cells(pos)
                    .Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                    .Style.Add("color", thisstyle.thbgFontColor)
                    If .Controls.Count > 0 Then
                        If String.Compare(.Controls(0).GetType().Name, "linkbutton", True) = 0 _
                            OrElse String.Compare(.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                            CType(.Controls(0), LinkButton).Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                            CType(.Controls(0), LinkButton).Style.Add("color", thisstyle.thbgFontColor)
                        ElseIf String.Compare(.Controls(0).GetType().Name, "hyperlink", True) = 0 Then
                            CType(.Controls(0), HyperLink).Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                            CType(.Controls(0), HyperLink).Style.Add("color", thisstyle.thbgFontColor)
                        End If
                    End If
                End With
            Next

            If Not mbStyleWrap Then
                Dim cols2 As Long = e.Item.Cells.Count
                For pos = 0 To cols2 - 1
                    With e.Item.Cells(pos)
                        .Attributes.Remove("nowrap")
                        .Attributes.Add("nowrap", "nowrap")
                    End With
                Next
            End If
            Exit Sub
        End If

        Dim viewColcount As Integer
        Dim cols4 As Long = e.Item.Cells.Count
        ' In the main grid, data cells start after the miFixCol fixed columns; in detail grids
        ' they start at 0.
        Dim fixCol As Integer = If(sender Is dbGrid1, miFixCol, 0)
        For pos = fixCol To cols4 - 1
            If e.Item.Cells(pos).Visible Then
                text = e.Item.Cells(pos).Text.Trim

                If text <> "" Then

                    If IsDate(text) Then
                        ' Only DateTime columns are changed: a zero or negative OLE date is
                        ' blanked, and a midnight value shows the date only. Dates are never cut.
                        If e.Item.DataItem(pos - fixCol).GetType.ToString.ToLower = "system.datetime" Then
                            If CDate(text).ToOADate <= 0 Then
                                e.Item.Cells(pos).Text = ""
                            ElseIf Hour(CDate(text)) = 0 AndAlso Minute(CDate(text)) = 0 AndAlso Second(CDate(text)) = 0 Then
                                e.Item.Cells(pos).Text = CDate(text).ToShortDateString
                            End If
                            Continue For
                        End If
                    End If
                    ' With mIMaxLen 50, a 60-character value shows its first 50 characters plus "
                    ' ...".
                    If Len(text) > mIMaxLen And mIMaxLen > 0 Then
                        e.Item.Cells(pos).Text = Left(text, mIMaxLen) & " ..."
                    End If
                End If
            End If
        Next

        '# 处理grid中的记录点击等
        For pos = 0 To cols4 - 1
            If e.Item.ItemIndex > -1 Then

                With e.Item.Cells(pos)
                    ' The main grid's key column is pos - miFixCol + 1; with miFixCol 6, cell 8 of
                    ' row 0 looks up "1-0-3".
                    If CDbl(pressedKey) = 1 Then

                        If (m_arrLinkN.Item($"{pressedKey}-{e.Item.ItemIndex}-{(pos - miFixCol + 1)}") IsNot Nothing) Then
                            '#
                            '#链接的情况
                            hbg = New HyperLink
                            hbg.Text = .Text
                            hbg.Style.Add("cursor", "pointer")
                            ' The link's special base type tells GetLinkFile whether the link is
                            ' an image link.
                            imgLink = (GetColSpecBaseType(m_oTabsNew.Item(0).Id, pos - miFixCol + 1) = CESEnum_SpecialBaseType.ESSBT_Link)
                            ' Values are JavaScript-encoded before being put into the onclick
                            ' string.
                            hbg.Attributes.Add("onclick", "javascript:GetLinkFile('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrLinkN.Item($"{pressedKey}-{e.Item.ItemIndex}-{(pos - miFixCol + 1)}"))) & "'," & imgLink.ToString.ToLower & ")")
                            .Controls.Clear()
                            .Controls.Add(hbg)
                        End If

                        If (m_arrPicN.Item($"{pressedKey}-{e.Item.ItemIndex}-{(pos - miFixCol + 1)}") IsNot Nothing) Then
                            '#
                            '#图片的情况（单图片和多图片）
                            hbg = New HyperLink
                            hbg.Text = .Text
                            hbg.Attributes.Add("onclick", "javascript:GetPic('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrPicN.Item($"{pressedKey}-{e.Item.ItemIndex}-{(pos - miFixCol + 1)}"))) & "')")
                            hbg.Style.Add("cursor", "pointer")
                            .Controls.Clear()
                            .Controls.Add(hbg)
                        End If
                    Else
                        ' Detail grids have no fixed columns, so the key column is pos + 1.
                        If (m_arrLinkN.Item($"{pressedKey}-{e.Item.ItemIndex}-{pos + 1}") IsNot Nothing) Then
                            '#
                            '#链接的情况
                            hbg = New HyperLink
                            hbg.Text = .Text
                            hbg.Style.Add("cursor", "pointer")
                            imgLink = (GetColSpecBaseType(pressedKey, pos + 1) = CESEnum_SpecialBaseType.ESSBT_Link)
                            hbg.Attributes.Add("onclick", "javascript:GetLinkFile('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrLinkN.Item($"{pressedKey}-{e.Item.ItemIndex}-{(pos + 1)}"))) & "'," & imgLink.ToString.ToLower & ")")
                            .Controls.Clear()
                            .Controls.Add(hbg)
                        End If

                        If (m_arrPicN.Item($"{pressedKey}-{e.Item.ItemIndex}-{pos + 1}") IsNot Nothing) Then
                            '#
                            '#图片的情况（单图片和多图片）
                            hbg = New HyperLink
                            hbg.Text = .Text
                            hbg.Attributes.Add("onclick", "javascript:GetPic('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrPicN.Item($"{pressedKey}-{e.Item.ItemIndex}-{(pos + 1)}"))) & "')")
                            hbg.Style.Add("cursor", "pointer")
                            .Controls.Clear()
                            .Controls.Add(hbg)
                        End If
                    End If
                End With

            End If
        Next


        ' Unless setHWeight is "1", the bytes of the visible cells are summed in the default
        ' encoding, and the largest row per grid is kept for SetGridWrapOrNo.
        If thisstyle.setHWeight <> "1" Then
            viewColcount = 0
            For pos = 0 To cols4 - 1
                If m_sHiddenCols.Length = 0 OrElse Not inc.pubfunc.f_itemExists(CStr(pos - miFixCol), m_sHiddenCols, ",") Then
                    viewColcount = viewColcount + System.Text.Encoding.Default.GetByteCount(e.Item.Cells(pos).Text)
                End If
            Next

            If viewColcount > m_hMaxCharCount(CType(sender, DataGrid).ID.ToLower()) Then
                m_hMaxCharCount(CType(sender, DataGrid).ID.ToLower()) = viewColcount
            End If
        End If
        ' Alternate-colored grids skip the hover colors.
        If thisstyle.turnflag = "1" Then
            Exit Sub
        End If

        SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
    End Sub

    ''' <summary>
    ''' For cell 2 of each data row, the click hides the link, points the form at a new window, runs
    ''' the link's href, then clears the target so later postbacks stay in this window.
    ''' </summary>
    Private Sub dbGrid1_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dbGrid1.ItemDataBound
        '待办用2在同一页打开要求新打开一个窗口
        If e.Item.ItemType <> ListItemType.Item AndAlso e.Item.ItemType <> ListItemType.AlternatingItem AndAlso e.Item.ItemType <> ListItemType.SelectedItem Then Exit Sub
        With e.Item.Cells(2)
            If .Controls.Count > 0 Then
                If String.Compare(.Controls(0).GetType().Name, "linkbutton", True) = 0 _
                    OrElse String.Compare(.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                    CType(.Controls(0), LinkButton).Attributes.Add("onclick", "javascript:this.style.display='none';jQuery('#form1').attr('target', '_blank');eval(jQuery(this).attr('href'));jQuery('#form1').removeAttr('target');return false;")
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' A new selection sends every detail table back to page 1 before the rebuild.
    ''' </summary>
    Private Sub dbGrid1_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles dbGrid1.SelectedIndexChanged
        Dim key As String
        For Each key In Me.ViewState.Keys
            If key.StartsWith("PageIndex_") Then
                Me.ViewState(key) = 1
            End If
        Next
        setDbGrid()
    End Sub

    Private Sub btnGotoCond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click
        Response.Redirect("../Appfunc/dataCond.aspx?aepUrl=" + aepUrl)
    End Sub

    ''' <summary>
    ''' Gathers the checked rows' work item and record ids as comma lists, checks them out, works
    ''' out the counters, and opens the batch page through client script. With 5 rows checked and 3
    ''' ids in wiIds after checkout, lDealNum is 3 and lNoNum is 2.
    ''' </summary>
    Protected Sub btnBatchDowi_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBatchDowi.Click
        Dim ckbox As HtmlControls.HtmlInputCheckBox, i As Long
        Dim wiId, rcId As String
        Dim wiIds, rcIds As String
        Dim canWatchWfProc As Boolean
        Dim objESM As cESM
        objESM = New cESM
        objESM.Connect(thisConn.m_stateForEsCore3, "", "")
        lNum = 0
        lNoNum = 0
        lDealNum = 0
        For i = 0 To dbGrid1.Items.Count - 1
            Try
                ' A cell without a checkbox as its first control ends the handler.
                ckbox = dbGrid1.Items(i).Cells(colHeader.chkbox).Controls(0)
                If ckbox.Checked = False Then Continue For
            Catch ex As Exception
                Exit Sub
            End Try

            lNum += 1
            wiId = dbGrid1.Items(i).Cells(thisColIndex.wiId + miFixCol).Text
            rcId = dbGrid1.Items(i).Cells(thisColIndex.rcId + miFixCol).Text
            f_appItemToList(wiId, wiIds, ",", True)
            f_appItemToList(rcId, rcIds, ",", True)
        Next

        If canWatchWfProc Then
            errWindow.errDebug(Me, "", mRm.GetString("S01006"), True)
            Exit Sub
        End If
        ' Checkout runs before the empty-list check.
        If (objESM.CheckOut(rcIds, wiIds) = False) Then
            errWindow.errDebug(Me, objESM.ErrNumber - vbObjectError, objESM.ErrDescription, True)
            Exit Sub
        End If
        If wiIds = "" Then
            errWindow.errDebug(Me, "", mRm.GetString("S01007"), True)
            Exit Sub
        End If

        lDealNum = UBound(Split(wiIds, ",")) + 1
        lNoNum = lNum - lDealNum

        Dim jumpUrl As String = "todoBatch.aspx?tid=" & Session("tid1").ToString & "&rtid=" & Session("repref").ToString & "&swiIds=" & wiIds & _
                                    "&srcIds=" & rcIds
        innerScript(Me, "BatchDowiClick('" & jumpUrl & "')", "JavaScript", "showMsgClientScript", True, 1)
    End Sub

    ''' <summary>
    ''' Batch return of the checked rows. The first row's saveRetData decides for all of them
    ''' between the batch page and a direct BatchBackWorkItem; a failed direct return removes the
    ''' client overlay, reports the error and checks the records back in.
    ''' </summary>
    Protected Sub btnBatchBackwi_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBatchBackwi.Click

        Dim ckbox As HtmlControls.HtmlInputCheckBox, i As Long
        Dim wiId, rcId As String
        Dim wiIds, rcIds As String
        Dim objESM As cESM
        objESM = New cESM
        objESM.Connect(thisConn.m_stateForEsCore3, "", "")
        lNum = 0
        lNoNum = 0
        lDealNum = 0
        For i = 0 To dbGrid1.Items.Count - 1
            Try
                ckbox = dbGrid1.Items(i).Cells(colHeader.chkbox).Controls(0)
                If ckbox.Checked = False Then Continue For
            Catch ex As Exception
                Exit Sub
            End Try
            lNum += 1
            wiId = dbGrid1.Items(i).Cells(thisColIndex.wiId + miFixCol).Text
            rcId = dbGrid1.Items(i).Cells(thisColIndex.rcId + miFixCol).Text
            f_appItemToList(wiId, wiIds, ",", True)
            f_appItemToList(rcId, rcIds, ",", True)
        Next

        If (objESM.CheckOut(rcIds, wiIds) = False) Then
            errWindow.errDebug(Me, objESM.ErrNumber - vbObjectError, objESM.ErrDescription, True)
            Exit Sub
        End If

        If wiIds = "" Then
            errWindow.errDebug(Me, "", mRm.GetString("S01007"), True)
            Exit Sub
        End If

        ' Row 0 alone decides the return mode for the whole batch.
        Dim saveRetData As Boolean = dbGrid1.Items(0).Cells(thisColIndex.saveRetData + miFixCol).Text
        If saveRetData = True Then
            lDealNum = UBound(Split(wiIds, ",")) + 1
            lNoNum = lNum - lDealNum

            Dim jumpUrl As String = "todoBatch.aspx?tid=" & Session("tid1").ToString & "&rtid=" & Session("repref").ToString & "&swiIds=" & wiIds & _
                                        "&srcIds=" & rcIds & "&isBack=1&batchBack=1"
            innerScript(Me, "BatchDowiClick('" & jumpUrl & "', 1)", "JavaScript", "showMsgClientScript", True, 1)
        Else
            Dim rtnWiId As String = ""
            If Not objESM.BatchBackWorkItem(Session("repref").ToString, wiIds, "", rcIds, rtnWiId) Then
                innerScript(Me, "putOffShelter()", "JavaScript", False, True, 0)
                errWindow.errDebug(Me, objESM.ErrNumber - vbObjectError, objESM.ErrDescription, True)
                If Not objESM.CheckIn(rcIds, wiIds, False, True) Then
                    errWindow.errDebug(Me, objESM.ErrNumber - vbObjectError, objESM.ErrDescription, True)
                    Exit Sub
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fallback bind for postbacks that no handler answered by calling setDbGrid.
    ''' </summary>
    Private Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        If Not Me.IsPostBack Then Exit Sub
        '只在非grid控件触发的回传时调用setDbGrid

        If Me.m_bSetdbgridDone Then Exit Sub
        setDbGrid()
    End Sub


    ''' <summary>
    ''' Search needs no code here: Page_LoadComplete then calls setDbGrid, which reads txtSearch
    ''' through GetFilter.
    ''' </summary>
    Private Sub btnSearch_ServerClick(sender As Object, e As EventArgs) Handles btnSearch.ServerClick
    End Sub

    Protected Sub cbxDetailPager_CheckedChanged(sender As Object, e As EventArgs)
        ' Stores the choice in the "detailpager" cookie on path "/"; the first load of the page
        ' reads it back.
        SaveCookie(Request, Response, "detailpager", "val", IIf(cbxDetailPager.Checked, "1", "0"), "/")

    End Sub

    ''' <summary>
    ''' Ticking or clearing a pager's filter box resets that table to page 1 and stores the flag as
    ''' "1" or "0".
    ''' </summary>
    Private Sub chkFilter_PageFilterCheckedChanged(sender As Object, ByVal checked As Boolean, pageIndex As Integer)
        Dim targetId As String = DirectCast(sender, Uo_Pagination).TargetId
        Me.ViewState("PageIndex_" & targetId) = 1
        Me.ViewState("PageFilterChecked_" & targetId) = IIf(checked, "1", "0")
    End Sub

    ' 上下级PDM调整
    Private Sub InitFieldMaps(rs As CLDBCommon.IESRecordset, tbl As ESRtTable)
        ' Maps 1-based recordset columns to table fields by alias, else name; a field at recordset
        ' index 2 is stored under 3, matching the column numbers grid_itemDataBound passes in.
        Dim idx As Integer
        Dim fieldName As String
        ' Only the first call for a table id builds its map.
        If FieldMaps.ContainsKey(tbl.Id) Then Exit Sub
        FieldMaps.Add(tbl.Id, New Dictionary(Of Integer, ESRtField))
        For idx = 0 To tbl.Fields.Count - 1
            fieldName = tbl.Fields.Item(idx).Alias
            If String.IsNullOrEmpty(fieldName) Then fieldName = tbl.Fields.Item(idx).Name
            For col As Integer = 0 To rs.fieldCount - 1
                If rs.fieldName(col) = fieldName Then
                    FieldMaps(tbl.Id).Add(col + 1, tbl.Fields.Item(idx))
                    Exit For
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Gives the special base type of a mapped column, or ESSBT_None when the table or column has
    ''' no entry.
    ''' </summary>
    Private Function GetColSpecBaseType(tblId As Integer, col As Integer) As CESEnum_SpecialBaseType
        If Not FieldMaps.ContainsKey(tblId) Then Return CESEnum_SpecialBaseType.ESSBT_None
        If Not FieldMaps(tblId).ContainsKey(col) Then Return CESEnum_SpecialBaseType.ESSBT_None
        Dim fld = FieldMaps(tblId).Item(col)
        Return fld.SpecialBaseType
    End Function

End Class

End Namespace
