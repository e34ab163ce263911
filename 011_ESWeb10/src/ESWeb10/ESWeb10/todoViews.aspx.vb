' Lists the signed-in user's pending work items, or start-flow records, in a paged, sortable grid.
' Page_Load reads settings and session values; on the first request it also copies query-string
' flags into session and view state, then calls setDbGrid. setDbGrid fetches one page through
' cWorkItemRepo or cGetData and hands it to showGrid, which binds dbGrid1, sizes it and refreshes
' the pager through ShowButton. The paging, sorting, selection and row-command handlers only
' change the stored page index or sort string and then call setDbGrid again. thisColIndex, built
' in showGrid and kept in view state, tells postback handlers which cell, shifted by miFixCol,
' holds wiId, rcId and the state fields.
Option Strict Off
Option Explicit On 	 

Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ESWeb10.errWindow
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Web.UI.HtmlControls
Imports CLDBCommon
Imports CLCdCln
Imports System.Data
Imports System.Drawing
Imports ESWeb10.ESWeb10.inc
Imports ESWeb10.Resources

Namespace ESWeb10.ESWeb10
	Partial Public Class Main_todoViews
		Inherits ESBasePage
		
		#Region "Webform 设计器生成的代码 "
		
		''' <summary>
		''' Rows per page: Session("iPageSize") when it is positive, otherwise the grid style's
		''' pageSize.
		''' </summary>
		Dim iPageSizes As Integer
        ''' <summary>
        ''' This page's own relative URL, passed as aepUrl to pages opened from here.
        ''' </summary>
        Dim aepUrl As String
		''' <summary>
		''' Sort field and direction, parsed by publicCls.getOrderInfo from the stored sort string
		''' and passed to every data query.
		''' </summary>
		Dim msOrdByFld As String = ""
		Dim miOrdBy As Long = 0
        Dim miFixCol As Integer = 5	'前5列不能修改
        ''' <summary>
        ''' Read from Session("tid1"). The value 0 selects the work-item list in setDbGrid; any
        ''' other value selects the GetData_todo path with batch actions.
        ''' </summary>
        Dim miTid As Integer = 0      'tid=0表示待处理，tid=1表示启动流程  

		''' <summary>
		''' True when the HeaderStyleWrap setting is 0. When it is false, grid_itemDataBound marks
		''' header cells nowrap.
		''' </summary>
		Dim mbStyleWrap As Boolean = False
		''' <summary>
		''' Body text longer than this many characters is cut off with " ..."; a value of 0 or less
		''' turns the cut off.
		''' </summary>
		Dim mIMaxLen As Integer = 50
		''' <summary>
		''' Byte count of each body row bound through grid_itemDataBound. showGrid uses the largest
		''' count to derive the grid width.
		''' </summary>
		Dim varrayList As New List(Of Integer)
		''' <summary>
		''' Grid style taken from Session("GridStyleStructure"); it supplies font sizes, colours,
		''' page size and flags.
		''' </summary>
		Dim thisstyle As styleInfo
        ''' <summary>
        ''' Tables for the current repref, filled by ESVbPub.GetTabs_new_. Item 0 is the main table,
        ''' and a count above 1 enables the detail column.
        ''' </summary>
        Dim m_oTabs As New ESRtTables

		''' <summary>
		''' Positions of known fields (wiId, rcId, state1, isFirst, dlDate) among the data columns,
		''' computed by GetHiddenColsNew. It is saved in view state because it is only rebuilt when
		''' the grid is rebound.
		''' </summary>
		Private thisColIndex As colIndex

        Public lNum As Long
        Public lNoNum As Long
        Public lDealNum As Long
		
		''' <summary>
		''' Indexes of the declared grid columns. showGrid treats 1, 2 and 4 as button columns and 3
		''' as the hyperlink column.
		''' </summary>
		Private Enum colHeader
			chkbox = 0
			undo = 4
			detail = 1
			proc = 3
			dowi = 2
			open = 5
		End Enum
		
		''' <summary>
		''' Restores the column map saved by an earlier showGrid, if view state already holds it.
		''' </summary>
		Protected Sub Page_Init1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            If ViewState.Item("thisColIndex") IsNot Nothing Then
                thisColIndex = ViewState.Item("thisColIndex")
            End If
		End Sub
		
		#End Region
		
		Protected Sub Page_Load1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

            ' Without a connection in session, the error is reported and the page stops before any
            ' grid is built.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, CStr(3859), res.S00272, True)
                If Not mRm Is Nothing Then
                    Page.DataBind()
                End If
                Exit Sub
            End If

            ' Restored again at load time so that the event handlers running after Load can find
            ' the data cells.
            If ViewState.Item("thisColIndex") IsNot Nothing Then
                thisColIndex = ViewState.Item("thisColIndex")
            End If

            Dim sUrl As String = "../Main/todoViews.aspx"
            aepUrl = sUrl

            ' Truncation length comes from the dataMaxLen setting, with a default of 50.
            mIMaxLen = CInt(WebPubFunc.GetSettings("dataMaxLen", 50))
            mbStyleWrap = WebPubFunc.GetSettings("HeaderStyleWrap", 0) = 0
            thisstyle = Session("GridStyleStructure")	'样式
            Session("lastTime") = Now

            ' If the session holds no positive page size, the style's page size is used instead.
            If Session("iPageSize") > 0 Then
                iPageSizes = Session("iPageSize")
            Else
                iPageSizes = thisstyle.pageSize
            End If

            ' Query-string parsing, the reset of sort and page, and the first build happen only on
            ' the initial request. On postbacks the grid is rebuilt by the event handlers.
            If Not IsPostBack Then
                Dim reportName As String
                If Not mRm Is Nothing Then
                    Page.DataBind()
                End If

                ' An ifHasCond value of "1" marks a return with a data condition in
                ' Session("DataCond").
                If Not Request.QueryString("ifHasCond") Is Nothing Then
                    ViewState.Item("ifHasCond") = Request.QueryString("ifHasCond")
                Else
                    ViewState.Item("ifHasCond") = ""
                End If
                ' Only without an ifHasCond flag are tid1 and repref taken from the query string,
                ' defaulting to "0" and "". Otherwise the values already in session are kept.
                If ViewState.Item("ifHasCond") = "" Then
                    If Not Request.QueryString("tid1") Is Nothing Then
                        Session("tid1") = Request.QueryString("tid1")
                    Else
                        Session("tid1") = "0"
                    End If

                    If Not Request.QueryString("repref") Is Nothing Then
                        Session("repref") = Request.QueryString("repref")
                    Else
                        Session("repref") = ""
                    End If
                End If

                ' The condition button is offered only when a report reference is set.
                If Session("repref") = "" Then
                    btnGotoCond.Visible = False
                Else
                    btnGotoCond.Visible = True
                End If

                publicCls.SaveGrpFilterToSession(Me, Request)

                ' A condition left in the session is dropped unless this request carries
                ' ifHasCond=1, so an old filter does not narrow a fresh list.
                If ViewState.Item("ifHasCond") <> "1" Then
                    Session("DataCond") = ""
                End If
                ' The page index is zero-based here; queries receive it plus 1.
                ViewState.Item("sortdbGrid1") = ""
                ViewState.Item("CurrentPageIndex") = 0
                setDbGrid()
            End If
		End Sub
		
        ''' <summary>
        ''' Loads the current page for the current mode and binds it through showGrid. Any empty
        ''' result goes to fillNoRecord, which may step back a page and call this method again.
        ''' </summary>
        Sub setDbGrid()
            Dim hiddenCols As String = ""
            Dim tId As Long = -1
            Dim rowCount As Integer = 0
            ' Turns the sort string stored for dbGrid1 into msOrdByFld and miOrdBy before
            ' querying.
            publicCls.getOrderInfo(ViewState("sortdbGrid1"), msOrdByFld, miOrdBy)

            If Not Session.Item("tid1") Is Nothing Then
                miTid = CInt(Session.Item("tid1"))	'待处理、启动流程标记
            End If
            Dim rs As IESRecordset
            Dim repRef As String = ""

            repRef = Session("repref")
            ' If the tables for the report reference cannot be loaded, the no-record path is
            ' taken.
            If Not ESVbPub.GetTabs_new_(Me, m_oTabs, thisConn, repRef, miTid) Then
                GoTo fillNoRecord
            End If


            ' Checkbox and detail columns start hidden; only the start-flow branch shows them
            ' again.
            dbGrid1.Columns(0).Visible = False
            dbGrid1.Columns(1).Visible = False

            Dim pageSize As Integer = iPageSizes
            Dim iRowCount As Integer = 0
            Dim pageIndex As Integer
            Dim shortName As String
            ' Work-item mode fetches the user's open work items one page at a time. iRowCount
            ' comes back by reference as the total count.
            If miTid = 0 Then
                shortName = ESVbPub.GetShowField(Me, thisConn, "workings")
                Dim wiRepo As New cWorkItemRepo
                wiRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                rs = wiRepo.GetList(thisConn.m_stateForEsCore3.loginInfo.userId, CESEnum_wiState.stateOpen, _
                    iRowCount, msOrdByFld, pageSize, ViewState.Item("CurrentPageIndex") + 1, shortName, miOrdBy, _
                    "", "", thisConn.replacerId, 0, "", Nothing)

                ' Work-item mode has no checkbox column and no batch button.
                dbGrid1.Columns(0).Visible = False
                btnBatchDowi.Visible = False
            Else
                ' A department condition is applied only when returning from the condition page;
                ' ReplaceFilterFlds rewrites its field names against m_oTabs.
                Dim departCond As String = ""
                If ViewState.Item("ifHasCond") = "1" Then
                    departCond = m_oTabs.ReplaceFilterFlds(Session("DataCond"), False)
                End If
                Dim grpFilter As String
                Dim shortName2 As String
                shortName2 = ESVbPub.GetShowField(Me, thisConn, "working")
                ' A missing group filter becomes "" so that GetData_todo always receives a string.
                grpFilter = Session("grpFilter")
                If grpFilter Is Nothing Then
                    grpFilter = ""
                End If
                ' The first loaded table is queried as the main table of the to-do list.
                Dim thisTable As ESRtTable = m_oTabs.Item(0)
                Dim thisCGetData As New cGetData
                thisCGetData.Connect(thisConn.m_stateForEsCore3, "", "")
                rs = thisCGetData.GetData_todo(repRef, m_oTabs, thisTable.Name, miTid, iRowCount _
                , hiddenCols, pageSize, ViewState.Item("CurrentPageIndex") + 1, thisConn.m_stateForEsCore3.loginInfo.userId, grpFilter, departCond, _
                shortName2, "", msOrdByFld, miOrdBy, "")
                ' An empty page in this mode goes straight to the no-record handling.
                If rs.eof Then
                    rs = Nothing
                    GoTo fillNoRecord
                End If

                '针对流程发起参会需要显示wiId，号办部署需要显示wiId，其他需要显示recordId
                dbGrid1.Columns(0).Visible = True
                btnBatchDowi.Visible = True	'只有流程发起参会需要批量操作

                ' The detail column only makes sense when child tables exist beside the main
                ' table.
                If m_oTabs.Count > 1 Then
                    dbGrid1.Columns(1).Visible = True
                End If
            End If
            ' Both branches meet here. The work-item branch has not yet checked for an empty
            ' result.
            If rs.eof Then
                GoTo fillNoRecord
            Else
                ' When the query reports no total, the recordset's own row count is used instead.
                If iRowCount = 0 Then
                    iRowCount = rs.rowCount
                End If
                dbGrid1.Visible = True
                showGrid(dbGrid1, rs, hiddenCols, iRowCount)
                ' Clears detail grids that newDetailTable added for a previous selection.
                If panelMain.Controls.Count > 0 Then
                    panelMain.Controls.Clear()
                End If
            End If
            Exit Sub

' An empty page past the first steps back one page and retries. For example, after the last item
' on page 3 is processed, index 2 comes up empty, so index 1 is loaded. Only at index 0 is the
' grid hidden and the pager reset to a single page.
fillNoRecord:
            If Me.ViewState.Item("CurrentPageIndex") > 0 Then
                Me.ViewState.Item("CurrentPageIndex") = Me.ViewState.Item("CurrentPageIndex") - 1
                setDbGrid()
                Exit Sub
            End If
            dbGrid1.Visible = False
            lblRecordNum.Text = 0
            Me.ViewState.Item("PageCount") = 1
            Me.ViewState.Item("CurrentPageIndex") = 0
            ShowButton()
            If panelMain.Controls.Count > 0 Then
                panelMain.Controls.Clear()

            End If
        End Sub

        ''' <summary>
        ''' Copies the recordset into a DataTable, binds it to the grid, derives the page count and
        ''' width, then sets alternating colours, the selection and the hidden columns. The
        ''' recordset is read to its end.
        ''' </summary>
        Private Sub showGrid(ByVal g As System.Web.UI.WebControls.DataGrid, ByRef rs As IESRecordset, ByVal hiddenCols As String, ByVal rowCount As Integer)
            If rs.eof Then
                Exit Sub
            End If
            Dim i As Integer, c As Integer
            Dim newHiddenCols As String = ""
            Dim fieldName As String
            Dim gridTable As DataTable
            Dim gridView As DataView
            Dim pageSize As Integer
            Dim newRow As DataRow
            Dim fieldValue As Object
            Dim hbWidth As Integer, maxBytes As Integer, thWidth As Integer
            Dim itemCount As Integer, w As Integer

            Try
                ' Builds thisColIndex and the list of columns to hide. The map is stored right
                ' away so that later postbacks can find the data cells.
                newHiddenCols = ESVbPub.GetHiddenColsNew(rs, thisColIndex, hiddenCols, True, rowCount)
                ViewState("thisColIndex") = thisColIndex

                gridTable = New DataTable
                ' Each field becomes a nullable column. Date fields are typed DateTime so that
                ' grid_itemDataBound can tell real dates from text that only looks like a date.
                For i = 0 To rs.fieldCount - 1
                    fieldName = rs.get_fieldName(i)
                    gridTable.Columns.Add(fieldName)
                    gridTable.Columns(gridTable.Columns.Count - 1).AllowDBNull = True
                    If rs.get_fieldType(i) = ESDataTypes.adDate Then
                        gridTable.Columns(gridTable.Columns.Count - 1).DataType = System.Type.GetType("System.DateTime")
                    End If
                Next i

                ' When a wiId field exists, the hyperlink column takes its link target from the
                ' _wiId field.
                If thisColIndex.wiId > 0 Then
                    DirectCast(g.Columns(3), HyperLinkColumn).DataNavigateUrlField = "_wiId"
                End If

                pageSize = iPageSizes
                lblRecordNum.Text = rowCount
                ' The page count is the rounded-up number of rows over page size, and never below
                ' 1. For example, 45 rows at 20 per page give 3 pages. A stored index past the end
                ' is pulled back, so index 5 with 3 pages becomes 2.
                ViewState("PageCount") = Math.Max(1, Math.Ceiling(CDbl(lblRecordNum.Text) / pageSize))
                If ViewState("CurrentPageIndex") + 1 > ViewState("PageCount") Then
                    ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
                End If

                i = 0
                ' Only the rows of the current page are in the recordset. Nothing values are
                ' stored as DBNull, which the nullable columns accept.
                Do Until rs.eof
                    newRow = gridTable.NewRow()
                    For c = 0 To rs.fieldCount - 1
                        fieldValue = rs.get_fields(c)
                        If fieldValue Is Nothing Then
                            fieldValue = DBNull.Value
                        End If
                        newRow(c) = fieldValue
                    Next c
                    gridTable.Rows.Add(newRow)
                    rs.MoveNext()
                    i += 1
                Loop

                gridView = New DataView(gridTable)

                With g
                    ' Captions of the declared button and hyperlink columns come from the resource
                    ' strings.
                    DirectCast(.Columns(1), ButtonColumn).Text = res.S00086
                    DirectCast(.Columns(2), ButtonColumn).Text = res.S00046
                    DirectCast(.Columns(3), HyperLinkColumn).Text = res.S00274
                    DirectCast(.Columns(4), ButtonColumn).Text = res.S00047
                    publicCls.DataStyleSet(g, thisstyle)
                    .DataSource = gridView
                    .PageSize = pageSize
                    AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                    .DataBind()

                    ' Width is either a fixed 96%, or the longest row's byte count times the
                    ' larger of (header font size − 1) and (body font size − 1). For example, 120
                    ' bytes with sizes "12" and "10" give 120 × 11 = 1320 against 1080, so the
                    ' width is 1320. Val reads the leading number, so "12px" counts as 12.
                    If thisstyle.setHWeight = "1" Then
                        .Width = Unit.Parse("96%")
                    Else
                        maxBytes = 0
                        For i = 0 To varrayList.Count - 1
                            If varrayList(i) > maxBytes Then
                                maxBytes = varrayList(i)
                            End If
                        Next i
                        thWidth = CInt(maxBytes * (Val(thisstyle.thbgFontSize) - 1))
                        hbWidth = CInt(maxBytes * (Val(thisstyle.HbgFontSize) - 1))
                        If thWidth > hbWidth Then
                            .Width = Unit.Parse(thWidth.ToString)
                        Else
                            .Width = Unit.Parse(hbWidth.ToString)
                        End If
                    End If

                    ' Adds sort links and direction marks to the headers when sorting is enabled.
                    If .AllowSorting Then
                        publicCls.setGridHeaderText(g, ViewState("sortdbGrid1"))
                    End If
                End With
            Catch xmlEx As XmlException
                errWindow.errDebug(Me, CStr(xmlEx.LineNumber), xmlEx.Message, True)
                lblRecordNum.Text = 0
                ViewState("PageCount") = 1
                ViewState("CurrentPageIndex") = 0
                ShowButton()
                Exit Sub
            Catch ex As Exception
                errWindow.errDebug(Me, CStr(-491), ex.Message, True)
                lblRecordNum.Text = 0
                ViewState("PageCount") = 1
                ViewState("CurrentPageIndex") = 0
                Exit Sub
            End Try

            ' With alternating colours on, even rows get turnColor1 and odd rows turnColor2.
            ' grid_itemDataBound then skips the mouse-over colouring.
            If thisstyle.turnflag = "1" Then
                itemCount = g.Items.Count
                For w = 0 To itemCount - 1
                    If w Mod 2 = 0 Then
                        g.Items(w).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                    Else
                        g.Items(w).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                    End If
                Next w
            End If

            ShowButton()
            ' Selects the first row when nothing is selected or the saved index is beyond the rows
            ' on this page.
            If g.SelectedIndex = -1 And g.Items.Count > 0 Then
                g.SelectedIndex = 0
            End If
            If g.SelectedIndex > g.Items.Count - 1 Then
                g.SelectedIndex = 0
            End If
            ' From here until the end of the request, cell offsets use the number of declared
            ' columns.
            miFixCol = g.Columns.Count
            ESVbPub.setGridHiddenCols(g, newHiddenCols, 0, False)
        End Sub
		
		''' <summary>
		''' For each data row, appends the value from cell 2 plus an icon to cell 2. The redo icon
		''' is used when state1 is "2"; otherwise the delay icon is used when the deadline lies in
		''' the past. Deadlines at or before OLE Automation day zero count as empty and get no icon.
		''' </summary>
		Private Sub maskWi_wait()
			Dim item As System.Web.UI.WebControls.DataGridItem
			Dim wiId As String
			Dim linkbutton As System.Web.UI.WebControls.Label 
			Dim img As HtmlControls.HtmlImage
			Dim lbl As Label
			Dim imgoverdue As HtmlControls.HtmlImage
			Dim overdue As Boolean
			For Each item In dbGrid1.Items
				If item.ItemType = ListItemType.Item Or item.ItemType = ListItemType.AlternatingItem _
					Or item.ItemType = ListItemType.SelectedItem Then
					wiId = item.Cells(2).Text

                    If item.Cells(thisColIndex.state1 + miFixCol).Text = "2" Then
                        lbl = New Label
                        With lbl
                            .Text = wiId
                        End With
                        item.Cells(2).Controls.Add(lbl)

                        img = New HtmlControls.HtmlImage
                        With img
                            .Height = 16
                            .Width = 16
                            .Src = "../images/redo_red.bmp"
                        End With
                        item.Cells(2).Controls.Add(img)

                    ElseIf IsDate(item.Cells(thisColIndex.dlDate + miFixCol).Text) AndAlso CDate(item.Cells(thisColIndex.dlDate + miFixCol).Text) < Now Then
                        If CDate(item.Cells(thisColIndex.dlDate + miFixCol).Text).ToOADate > 0 Then

                            lbl = New Label
                            With lbl
                                .Text = wiId
                            End With
                            item.Cells(2).Controls.Add(lbl)
                            imgoverdue = New HtmlControls.HtmlImage
                            With imgoverdue
                                .Height = 16
                                .Width = 16
                                .Src = "../images/DELAY.bmp"
                            End With
                            item.Cells(2).Controls.Add(imgoverdue)

                        End If
                    End If
                End If
            Next
        End Sub

		''' <summary>
		''' Adds a titled, unpaged, sortable grid for one child table of the record rcId/wiId to
		''' panelMain. If there are no rows, the title label is removed again.
		''' </summary>
		Public Sub newDetailTable(ByVal Tab As ESRtTable, _
		ByVal rcId As String, ByVal wiId As String, _
		ByVal state As CESEnum_wiState, ByVal state1 As CESEnum_wiState1)

			Dim dataTable As DataTable
			Dim dataView As DataView
			Dim i As Integer, c As Integer
			Dim myDataGrid As DataGrid
			Dim thisCGetData As cGetData

			Dim showLabel As New System.Web.UI.WebControls.Label
			Dim recordset As IESRecordset
			Dim newRow As DataRow
			With showLabel
				.ID = "lbl" & Tab.Id
				.Text = "[ " & IIf(Tab.Alias = "", Tab.Name, Tab.Alias) & " ]"
				.Font.Bold = True
				.Attributes.Add("align", "left")
				.ForeColor = System.Drawing.Color.FromName("#FF9900")
				.Style.Add("margin-left", "40px")
			End With
			panelMain.Controls.Add(showLabel)

			myDataGrid = New DataGrid

			Dim sessionName As String
			' The sort key "sortdbGrid" plus the table Id matches the key dataGridSort builds from
			' "sort" plus the grid ID "dbGrid" plus the Id.
			sessionName = "sortdbGrid" & Tab.Id
			If ViewState.Item(sessionName) Is Nothing Then
				ViewState.Item(sessionName) = ""
			End If
			publicCls.getOrderInfo(ViewState.Item(sessionName), msOrdByFld, miOrdBy)
			
			Dim hiddenCols As String = ""
			
			thisCGetData = New cGetData
			
			Dim totalRecord As Integer
			thisCGetData.Connect(thisConn.m_stateForEsCore3, "", "")
			recordset = thisCGetData.GetData(Tab, totalRecord, hiddenCols, rcId, wiId, _
			0, 1, msOrdByFld, miOrdBy, "", "", "")
            If recordset.eof Then
                panelMain.Controls.Remove(showLabel)
                Exit Sub
            End If

			dataTable = New DataTable
			' Date and double fields get typed columns so that the view sorts them by value and
			' not as text.
			For c = 0 To recordset.fieldCount - 1
				dataTable.Columns.Add(recordset.get_fieldName(c))
				dataTable.Columns(dataTable.Columns.Count - 1).AllowDBNull = True
				If recordset.get_fieldType(c) = ESDataTypes.adDate Then
					dataTable.Columns(dataTable.Columns.Count - 1).DataType = System.Type.GetType("System.DateTime")
				ElseIf recordset.get_fieldType(c) = ESDataTypes.adDouble Then
					dataTable.Columns(dataTable.Columns.Count - 1).DataType = System.Type.GetType("System.Double")
				End If
			Next c
			Dim j As Integer
			Do Until recordset.eof
				newRow = dataTable.NewRow()
				For j = 0 To recordset.fieldCount - 1
                    ' Values go in as strings; the DataTable converts them to the typed columns
                    ' above.
                    If IsDBNull(recordset.get_fields(j)) Then
                        newRow.Item(j) = DBNull.Value
                    Else
                        newRow.Item(j) = recordset.get_fields(j).ToString
                    End If
                Next j

                dataTable.Rows.Add(newRow)
                recordset.MoveNext()
            Loop

            dataView = New DataView(dataTable)
			' The stored sort string, such as "name desc", orders the view; an empty string leaves
			' it in query order.
			dataView.Sort = ViewState.Item(sessionName)
			If dataView.Count = 0 Then
				Exit Sub
			End If

			Try
				With myDataGrid
					.ID = "dbGrid" & Tab.Id
					.AllowPaging = False

					.AllowSorting = True
					.AutoGenerateColumns = True
					.CellPadding = 3
					.CellSpacing = 0
					.BorderWidth = System.Web.UI.WebControls.Unit.Pixel(1)
					publicCls.DataStyleSet(myDataGrid, thisstyle)

					.DataSource = dataView
					AddHandler .ItemDataBound, AddressOf grid_itemDataBound
					.DataBind()

                    '为grid的header加超链选项
                    If .AllowSorting Then
                        publicCls.setGridHeaderText(myDataGrid, ViewState.Item(sessionName))
                    End If
                    '超链设置完成
                    AddHandler .SortCommand, New System.Web.UI.WebControls.DataGridSortCommandEventHandler(AddressOf Me.dataGridSort)
					.Attributes.Add("style", "margin-top: 5px;margin-bottom: 10px;margin-left:20px;border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
					
				End With
			Catch eX As Exception
                errWindow.errDebug(Me, CStr(-3001), eX.Message, True)
            End Try
            ' The grid is added even if binding failed and the error was reported.
            panelMain.Controls.Add(myDataGrid)
            
            'Begin 隐藏列 of AEP
            hiddenCols = ESVbPub.GetHiddenColsNew(recordset, thisColIndex, hiddenCols, False, 0)
            If hiddenCols.Length > 0 Then
                ESVbPub.setGridHiddenCols(myDataGrid, hiddenCols, 0, False)
            End If
        End Sub

        ''' <summary>
        ''' Reads wiId, rcId and isFirst from data cells at thisColIndex plus miFixCol, and does
        ''' nothing for a row without wiId. "dowi" opens the item for editing, "undo" redoes or
        ''' releases it, and "open" shows the record read-only in a new window.
        ''' </summary>
        Private Sub dbGrid_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid1.ItemCommand
            If ViewState.Item("thisColIndex") IsNot Nothing Then
                thisColIndex = ViewState.Item("thisColIndex")
            End If
            Dim item1 As System.Web.UI.WebControls.DataGridItem
            item1 = e.Item
            Dim goOp As xmlElement
            goOp = Session("goOp")
            ' A cell's index here depends on miFixCol, which is 5 at the start of a request unless
            ' showGrid has already run in it.
            dim wiId As String = e.Item.Cells(thisColIndex.wiId + miFixCol).Text
            dim isFirst as boolean = e.Item.Cells(thisColIndex.isFirst + miFixCol).Text = "2"
            Dim rcId As String = e.Item.Cells(thisColIndex.rcId + miFixCol).Text
            If wiId = "" Then Exit Sub
            Dim thisESM As cESM = New cESM
            Dim sUrl As String
            thisESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            Select Case e.CommandName

                Case "dowi"
                    sUrl = "../Appfunc/main.aspx?repref=" & Session.Item("repref") & _
                    "&rcId=" & rcId & "&wiId=" & wiId & _
                        "&aepUrl=" & aepUrl & "&tid1=" & miTid & "&isReadOnly=0"

                    ' dowi=1 together with isReadOnly=0 opens the item in processing mode;
                    ' Response.Redirect ends this request.
                    sUrl = sUrl & "&dowi=1"
                    Response.Redirect(sUrl)
                Case "undo"
                    Dim linkbutton As System.Web.UI.WebControls.LinkButton
                    Dim lbText As String
                    Dim okAlert As String
                    Dim mess As String
                    linkbutton = e.CommandSource
                    lbText = linkbutton.Text
                    ' The action is chosen by the link's caption, which adjustMenu sets: S00087
                    ' redoes the work item and S01038 releases it. A failure reports the error
                    ' number relative to vbObjectError and leaves the grid unchanged.
                    Select Case lbText
                        Case res.S00087
                            '取消重做也可以取消会议
                            mess = ""
                            If Not thisESM.RepearWorkItem(wiId, mess, True) Then
                                errWindow.errDebug(Me, CStr(thisESM.ErrNumber - vbObjectError), rmFunc(res.S01041, lbText), True)
                                Exit Sub
                            End If
                        Case res.S01038	 '取消会议
                            If Not thisESM.ReleaseWorkItem(wiId) Then
                                errWindow.errDebug(Me, CStr(thisESM.ErrNumber - vbObjectError), rmFunc(res.S01041, lbText), True)
                                Exit Sub
                            End If
                    End Select
                    ' The grid is rebuilt before the confirmation message so that it shows the
                    ' changed state.
                    setDbGrid()
                    ' Builds a client-side VBScript MsgBox call that shows the result text and the
                    ' title S00147.
                    okAlert = "MsgBox space(5) & """ & rmFunc(res.S01041, lbText) & """ & space(15), vbInformation+vbOKOnly,""" & res.S00147 & """" & vbCr
                    errWindow.innerScript(Me, okAlert, "vbscript", "showMsgClientScript", True, 0)
                Case "open"

                    sUrl = "../Appfunc/main.aspx?repref=" & Server.UrlEncode(CStr(Session.Item("repref"))) & "&rcId=" & Server.UrlEncode(rcId) & _
                    "&aepUrl=" & aepUrl & "&isReadOnly=1"
                    ' The URL is JavaScript-encoded before it is placed inside the window.open
                    ' string literal.
                    Response.Write("<script type='text/javascript' language='javascript'>window.open('" & System.Web.HttpUtility.JavaScriptStringEncode(sUrl) & "','_blank')</script>")
                    setDbGrid()
            End Select

        End Sub

		''' <summary>
		''' Styles each bound item. Every cell, and a link button or hyperlink inside it, gets the
		''' body font size and colour. Items without a data row are then restyled as headers, while
		''' data rows get their dates formatted, long text cut off and their byte size recorded.
		''' </summary>
		Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
            Dim i As Long
            Dim c As Long

			Dim thisContent As String
			Dim Bytecount As Integer
            Dim encoding As System.Text.Encoding

            c = e.Item.Cells.Count

            For i = 0 To c - 1
                With e.Item.Cells(i)
                    .Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                    .Style.Add("color", thisstyle.HbgFontColor)
                    If .Controls.Count > 0 Then
                        If String.Compare(.Controls(0).GetType.Name, "linkbutton", True) = 0 _
                            Or String.Compare(.Controls(0).GetType.Name, "datagridlinkbutton", True) = 0 Then
                            DirectCast(.Controls(0), LinkButton).Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                            DirectCast(.Controls(0), LinkButton).Style.Add("color", thisstyle.HbgFontColor)
                        ElseIf String.Compare(.Controls(0).GetType.Name, "HyperLink", True) = 0 Then
                            DirectCast(.Controls(0), HyperLink).Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                            DirectCast(.Controls(0), HyperLink).Style.Add("color", thisstyle.HbgFontColor)
                        End If
                    End If
                End With
            Next

            ' Items with no data row are the header (and the footer or pager if shown); they use
            ' the header font and may be set to nowrap.
            If e.Item.DataItem Is Nothing Then
                'Header
                c = e.Item.Cells.Count

                For i = 0 To c - 1
                    With e.Item.Cells(i)
                        .Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                        .Style.Add("color", thisstyle.thbgFontColor)
                        If .Controls.Count > 0 Then
                            If String.Compare(.Controls(0).GetType.Name, "linkbutton", True) = 0 _
                                Or String.Compare(.Controls(0).GetType.Name, "datagridlinkbutton", True) = 0 Then
                                DirectCast(.Controls(0), LinkButton).Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                                DirectCast(.Controls(0), LinkButton).Style.Add("color", thisstyle.thbgFontColor)
                            ElseIf String.Compare(.Controls(0).GetType.Name, "HyperLink", True) = 0 Then
                                DirectCast(.Controls(0), HyperLink).Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                                DirectCast(.Controls(0), HyperLink).Style.Add("color", thisstyle.thbgFontColor)
                            End If
                        End If
                    End With
                Next

                If Not mbStyleWrap Then
                    c = e.Item.Cells.Count

                    For i = 0 To c - 1
                        With e.Item.Cells(i)
                            ' Removing the attribute first stops a second "nowrap" from being
                            ' added when the same cell is styled again.
                            .Attributes.Remove("nowrap")
                            .Attributes.Add("nowrap", "nowrap")
                        End With
                    Next
                End If
            Else
                Dim dbText As String
                c = e.Item.Cells.Count
                Bytecount = 0
                For i = miFixCol To c - 1 '因为前面5列无内容

                    If e.Item.Cells(i).Visible Then
                        dbText = e.Item.Cells(i).Text.Trim

                        If dbText <> "" Then
                            If IsDate(dbText) Then
                                ' Cell i maps to data field i − miFixCol. With 5 fixed columns,
                                ' cell 7 is field 2. Only fields that are really DateTime are
                                ' reformatted, and the length cut-off is skipped for them.
                                If e.Item.DataItem(CInt(i - miFixCol)).GetType().ToString().ToLower() = "system.datetime" Then

                                    ' Dates at or before OLE Automation day zero are blanked. A
                                    ' value at exactly midnight is shown as a short date without
                                    ' the time.
                                    If CDate(dbText).ToOADate <= 0 Then
                                        e.Item.Cells(i).Text = ""

                                    ElseIf Hour(CDate(dbText)) = 0 AndAlso Minute(CDate(dbText)) = 0 AndAlso Second(CDate(dbText)) = 0 Then
                                        e.Item.Cells(i).Text = CDate(dbText).ToShortDateString
                                    End If

                                    Continue For
                                End If
                            End If

                            ' For example, with mIMaxLen 50, an 80-character text shows its first
                            ' 50 characters followed by " ...".
                            If Len(dbText) > mIMaxLen And mIMaxLen > 0 Then
                                e.Item.Cells(i).Text = Left(dbText, mIMaxLen) & " ..."
                            End If
                        End If
                    End If
                Next

                'Body
                For i = 0 To c - 1
                    ' Counts bytes over all cells of the row, fixed columns included, in the
                    ' system default encoding. The total feeds the width calculation in showGrid.
                    encoding = System.Text.Encoding.Default
                    Bytecount += encoding.GetByteCount(e.Item.Cells(i).Text)
                Next

                varrayList.Add(Bytecount)

                ' With alternating colours on, the mouse-over colouring is skipped so that it does
                ' not override them.
                If thisstyle.turnflag = "1" Then
                    Exit Sub
                End If

                publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
            End If
        End Sub
		
		''' <summary>
		''' Selecting another row rebuilds the main grid and clears the detail panel.
		''' </summary>
		Private Sub dbGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dbGrid1.SelectedIndexChanged
			setDbGrid()
		End Sub
		
		Private Sub btnGotoCond_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click
			Response.Redirect("../Appfunc/dataCond.aspx?aepUrl=" & aepUrl)
		End Sub

        ''' <summary>
        ''' Shows the current page and the page count. At page 1, First and Previous appear as plain
        ''' labels instead of buttons. When the current page equals the page count, Next and Last
        ''' appear as labels instead.
        ''' </summary>
        Private Sub ShowButton()

            'Show PageNumber
            btnGo.Visible = True

            lblCurPage.Text = ViewState("CurrentPageIndex") + 1
            lblPageNum.Text = ViewState("PageCount")
            If CDbl(lblCurPage.Text) = 1 Then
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
            ' This is a text comparison, so the current page "3" matches a page count of "3".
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
        ''' Sets a new sort for the grid that raised the event, stored under "sort" plus its ID.
        ''' Clicking the same column flips asc and desc. A new column, or a stored string without a
        ''' direction, starts with " asc". The main grid is then rebuilt.
        ''' </summary>
        Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
            Dim sortString As String = ViewState("sort" & sender.id)
            Dim oldSort, newSortDirection As String
            If Not (sortString.ToLower.IndexOf(" desc") = -1 And sortString.ToLower.IndexOf(" asc") = -1) Then
                ' The old sort column is the text before the first space; for example, "name asc"
                ' gives "name".
                oldSort = sortString.Substring(0, sortString.IndexOf(" "))
                If oldSort = e.SortExpression Then
                    'Change the sort direction
                    If sortString.ToLower.IndexOf(" asc") = -1 Then
                        newSortDirection = " asc"
                    Else
                        newSortDirection = " desc"
                    End If
                Else
                    'New sort column
                    newSortDirection = " asc"
                End If
            Else
                'First time
                newSortDirection = " asc"
            End If

            ViewState("sort" & sender.id) = e.SortExpression & newSortDirection
            setDbGrid()
        End Sub

        ''' <summary>
        ''' Moves to the typed page, kept within 1 to PageCount. Non-numeric input becomes 1, so 9
        ''' with 4 pages becomes 4 and 0 becomes 1.
        ''' </summary>
        Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click
            If Not IsNumeric(txtCurPage.Text) Then txtCurPage.Text = 1
            If txtCurPage.Text > ViewState("PageCount") Then
                txtCurPage.Text = ViewState("PageCount")
            ElseIf CDbl(txtCurPage.Text) < 1 Then
                txtCurPage.Text = 1
            End If

            ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
            setDbGrid()
        End Sub

        ''' <summary>
        ''' Changes the page label by the command argument ("first", "pre", "next" or "last"), then
        ''' stores the page minus 1 as the index. The ends are protected only because ShowButton
        ''' hides the buttons that would pass them.
        ''' </summary>
        Sub PageChange(ByVal sender As Object, ByVal e As CommandEventArgs)
            Dim lstr As String
            lstr = (e.CommandArgument.ToString).ToLower
            If lstr = "first" Then
                lblCurPage.Text = 1

            ElseIf lstr = "pre" Then
                lblCurPage.Text -= 1
            ElseIf lstr = "next" Then
                lblCurPage.Text += 1
            ElseIf lstr = "last" Then
                lblCurPage.Text = ViewState("PageCount")
            End If

            ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1

            setDbGrid()
        End Sub

        ''' <summary>
        ''' For each data row, the undo cell keeps its link only when state1 is 1 or isFirst is "2".
        ''' isFirst "2" wins and sets the caption S00087 with the confirm text S01039; otherwise
        ''' state1 1 sets S01038 with S01040. These captions are what dbGrid_ItemCommand matches,
        ''' and the column stays visible only if at least one row kept a link.
        ''' </summary>
        Sub adjustMenu()
            Dim tr As System.Web.UI.WebControls.TableRow
            Dim linkbutton As System.Web.UI.Control
            Dim ownStatusText As String = ""
            Dim addUndo As Boolean = False

			Dim Flag As Boolean	

            If dbGrid1.Items.Count = 0 Then Exit Sub
            ' The grid's first child control holds its rows; the item-type check skips the header
            ' and footer.
            For Each tr In dbGrid1.Controls(0).Controls
				If DirectCast(tr, DataGridItem).ItemType = ListItemType.Item Or DirectCast(tr, DataGridItem).ItemType = ListItemType.AlternatingItem _
				Or DirectCast(tr, DataGridItem).ItemType = ListItemType.SelectedItem Then


                    Flag = False					
                    If tr.Cells(thisColIndex.state1 + miFixCol).Text = 1 Or tr.Cells(thisColIndex.isFirst + miFixCol).Text = "2" Then
                        Flag = True
                    End If
                    If Flag = False Then
                        tr.Cells(4).Controls.Clear()
                    Else
                        If tr.Cells(thisColIndex.isFirst + miFixCol).Text = "2" Then
                            ownStatusText = res.S00087
							DirectCast(tr.Cells(4).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:return confirm(""" & res.S01039 & """)")
                        ElseIf tr.Cells(thisColIndex.state1 + miFixCol).Text = 1 Then
                            ownStatusText = res.S01038	 ' 取消会议''取消会议的按钮和启动按钮在同一列,解锁状态时才有取消按钮
							DirectCast(tr.Cells(4).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:return confirm(""" & res.S01040 & """)")
                        End If
                        DirectCast(tr.Cells(4).Controls(0), LinkButton).Text = ownStatusText
                        addUndo = True
                    End If
                End If
            Next
            dbGrid1.Columns(4).Visible = addUndo
        End Sub
	End Class
End Namespace
