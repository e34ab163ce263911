' Shows a paged, sortable grid of login log entries filtered by a date range, a user and an
' optional description, all taken from the query string. Page_Load reads those parameters once
' into ViewState, turning the numeric type into start and end dates, then calls setDbGrid1.
' setDbGrid1 fetches one page through ESLogRepo, copies it into a DataTable, binds dbGrid1 and
' ends with ShowButton to set the pager. The go box, the pager images and header sorting each
' change the ViewState page index or the sort text kept in txtSortField and Session("sort"), then
' rebuild the grid through setDbGrid1.
Imports System.Web.UI.WebControls

Namespace ESWeb10.ESWeb10
Public Class Appfunc_log
    Inherits ESBasePage
    'fields
    Public thisstyle As inc.styleInfo
    ''' <summary>
    ''' Filled by getOrderInfo from txtSortField; only a field of logtime is passed on to the
    ''' repository for ordering.
    ''' </summary>
    Dim sOrdByFld As String = ""
    Dim iOrdBy As Long = 0
    Dim aepUrl As String
    Public msLogType As String = ""

    ''' <summary>
    ''' Field positions in a recordset row when no leading row-number column is present; setDbGrid1
    ''' uses each position plus one otherwise.
    ''' </summary>
    Public Enum colIndex
        'tblName fldTitle
        desprition = 5
        logtime = 0
        repName = 6
        opr = 1
    End Enum

    ''' <summary>
    ''' Pager state comes entirely from ViewState, so setDbGrid1 must have set PageCount first. With
    ''' a single page both the first/previous and the next/last pairs show as plain labels.
    ''' </summary>
    Public Sub ShowButton()
        btnGo.Visible = True
        lblCurPage.Text = Me.ViewState("CurrentPageIndex") + 1
        lblPageNum.Text = Me.ViewState("PageCount")
        ' Late-bound comparison of label text with numbers; on page 1 the clickable first and
        ' previous buttons are swapped for labels.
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
        ' Equal text means the last page, so next and last become labels.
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
    ''' The stored sort text has the form "field asc" or "field desc". Clicking the same field
    ''' toggles it, so "logtime desc" becomes "logtime asc" and back; any other field starts
    ''' ascending.
    ''' </summary>
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dbGrid1.SortCommand
        Dim sNewSortStr As String
        Dim sSortStr As String

        ' Text without a direction, such as an empty value, is treated as a fresh ascending sort.
        If (txtSortField.Value.ToLower.IndexOf(" desc") = -1) And (txtSortField.Value.ToLower.IndexOf(" asc") = -1) Then
            sNewSortStr = " asc"
        Else
            ' The field name is everything before the first space.
            sSortStr = txtSortField.Value.Substring(0, txtSortField.Value.IndexOf(" "))
            If sSortStr = e.SortExpression Then
                If txtSortField.Value.ToLower.IndexOf(" asc") = -1 Then
                    sNewSortStr = " asc"
                Else
                    sNewSortStr = " desc"
                End If
            Else
                sNewSortStr = " asc"
            End If
        End If
        txtSortField.Value = e.SortExpression & sNewSortStr
        ' Kept in Session so the sort survives later requests; setDbGrid1 also applies it to the
        ' DataView.
        Session("sort") = txtSortField.Value
        setDbGrid1()
    End Sub

    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' Non-numeric input falls back to page 1.
        If Not (IsNumeric(txtCurPage.Text)) Then
            txtCurPage.Text = 1
        End If
        ' Clamps the typed page into 1..PageCount, so with 3 pages an entry of 9 becomes 3 and 0
        ' becomes 1.
        If txtCurPage.Text > Me.ViewState("PageCount") Then
            txtCurPage.Text = Me.ViewState("PageCount")
        ElseIf txtCurPage.Text < 1 Then
            txtCurPage.Text = 1
        End If
        ' ViewState holds a zero-based index while the box shows a one-based page.
        Me.ViewState("CurrentPageIndex") = txtCurPage.Text - 1
        setDbGrid1()
    End Sub


    '点击分页iamge后翻页
    Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim sFlag As Object
        sFlag = e.CommandArgument
        If sFlag = "first" Then
            lblCurPage.Text = 1
        ElseIf sFlag = "pre" Then
            lblCurPage.Text -= 1
        ElseIf sFlag = "next" Then
            lblCurPage.Text += 1
        ElseIf sFlag = "last" Then
            lblCurPage.Text = Me.ViewState("PageCount")
        End If
        Me.ViewState("CurrentPageIndex") = lblCurPage.Text - 1
        setDbGrid1()
    End Sub

    ''' <summary>
    ''' All filter values are read only on the first request and kept in ViewState; postbacks rely
    ''' on the handlers above to rebuild the grid.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sFirstDate As String
        Dim sEndDate As String


        Dim theStyleStructure As Object
        aepUrl = "../Appfunc/log.aspx"
        theStyleStructure = Session.Item("GridStyleStructure")
        thisstyle = CType(theStyleStructure, inc.styleInfo)
        ' Without a connection in Session an error is reported and nothing is loaded.
        If Session.Item("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            If Not (mRm Is Nothing) Then Me.Page.DataBind()
            Exit Sub
        End If
        ' A connection that works by replacer ends the response without rendering the page.
        If Session.Item("conn") Is Nothing OrElse Session.Item("conn").workByReplacer Then
            Response.End()
        End If
        If Not IsPostBack Then
            Me.ViewState("CurrentPageIndex") = 0

            Dim str As Object
            str = Request.QueryString("type")
            Me.ViewState("type") = str
            Me.ViewState("operator") = Request.QueryString("operator")
            ' A missing operator parameter compares equal to an empty string, so the logged-in
            ' user's id is used.
            If Me.ViewState("operator") = "" Then
                Me.ViewState("operator") = thisConn.m_stateForEsCore3.loginInfo.userId
            End If

            If Request.QueryString("desc") Is Nothing Then
                Me.ViewState("desc") = ""
            Else
                Me.ViewState("desc") = Request.QueryString("desc")
            End If

            Me.ViewState("rtid") = Request.QueryString("rtid")
            ' The & binds looser than -, so type "1" looks up key "S00030" and type "5" looks up
            ' "S00034"; a non-numeric type makes the conversion throw.
            msLogType = mRm.GetString("S0003" & CType(str, Integer) - 1)
            Select Case str
                ' Type 1 is today, 2 yesterday, 3 this week, 4 this month and 5 the startdate and
                ' enddate parameters; only types 1 to 4 append the dates to msLogType.
                Case "1"
                    sFirstDate = Today.ToShortDateString()
                    sEndDate = Today.ToShortDateString()
                    msLogType = msLogType & " " & sEndDate.ToString()
                Case "2"
                    sFirstDate = Today.AddDays(-1).ToShortDateString()
                    sEndDate = Today.AddDays(-1).ToShortDateString()
                    msLogType = msLogType & " " & sEndDate.ToString()
                Case "3"
                    ' Sunday is counted as day 7, so weeks run Monday to Sunday: on a Wednesday
                    ' (3) the start is today minus 2 and the end today plus 4, on a Sunday the
                    ' start is today minus 6 and the end is today.
                    sFirstDate = Today.AddDays(1 - IIf(Today.DayOfWeek = (System.DayOfWeek.Sunday), 7, Today.DayOfWeek)).ToShortDateString()
                    sEndDate = Today.AddDays(7 - IIf(Today.DayOfWeek = (System.DayOfWeek.Sunday), 7, Today.DayOfWeek)).ToShortDateString()
                    msLogType = msLogType & " " & sFirstDate.ToString() & " " & mRm.GetString("S00122") & " " & sEndDate.ToString()
                Case "4"
                    ' On the 15th, AddDays(-14) gives the 1st; one month later minus a day gives
                    ' the last day of this month.
                    sFirstDate = Today.AddDays(1 - Today.Day).ToShortDateString()
                    sEndDate = Today.AddDays(1 - Today.Day).AddMonths(1).AddDays(-1).ToShortDateString()
                    msLogType = msLogType & " " & sFirstDate.ToString() & " " & mRm.GetString("S00122") & " " & sEndDate.ToString()
                Case "5"
                    sFirstDate = Request.QueryString("startdate")
                    sEndDate = Request.QueryString("enddate")
            End Select
            If Not (mRm Is Nothing) Then Me.Page.DataBind()

            ' Missing, unparsable or pre-1900 dates all become 1 January 1900, so setDbGrid1 can
            ' always convert the ViewState values with CDate.
            If Not (IsDate(sFirstDate)) Then
                Me.ViewState("startdate") = #1/1/1900#
            ElseIf CDate(sFirstDate) < #1/1/1900# Then
                Me.ViewState("startdate") = #1/1/1900#
            Else
                Me.ViewState("startdate") = CDate(sFirstDate)
            End If

            If Not (IsDate(sEndDate)) Then
                Me.ViewState("enddate") = #1/1/1900#
            ElseIf CDate(sEndDate) < #1/1/1900# Then
                Me.ViewState("enddate") = #1/1/1900#
            Else
                Me.ViewState("enddate") = CDate(sEndDate)
            End If

            ' Default order is newest first.
            If Session.Item("sort") Is Nothing Then
                Session.Item("sort") = "logtime desc"
            End If
            txtSortField.Value = Session.Item("sort")
            setDbGrid1()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the grid for the current ViewState page and filters; every paging and sorting
    ''' handler calls it.
    ''' </summary>
    Public Sub setDbGrid1()
        'add dataset
        Dim dt As New DataTable
        With dt.Columns
            .Add("description")
            .Add("logtime", System.Type.GetType("System.DateTime"))
            .Add("repName")
            .Add("operator")
            .Add("rcId")
            .Add("wiId")
        End With

        Dim theLogRepo As ESLogRepo = New ESLogRepo
        theLogRepo.Connect(thisConn.m_stateForEsCore3, "", "")

        ' getOrderInfo is given the sort text together with the two order fields, whose values
        ' then decide the ordering passed to GetAll.
        Call getOrderInfo(txtSortField.Value, sOrdByFld, iOrdBy)
        Dim theType_FilterLog As CESType_FilterLog = New CESType_FilterLog
        With theType_FilterLog
            ' The log type is always Login, whatever type was in the query string; the type only
            ' chose the date range.
            .LogType = CESEnum_LogType.Login
            .startDate = CDate(Me.ViewState("startdate"))
            .endDate = CDate(Me.ViewState("enddate"))
            .rtIds = Me.ViewState("rtid")
            .Desc = Me.ViewState("desc")
            .userIds = Me.ViewState("operator")
        End With

        Dim iTotalRecords As Integer
        Dim pageSize As Integer = thisstyle.pageSize
        Dim theRecordset As CLDBCommon.IESRecordset

        'get recordset
        If Not String.IsNullOrEmpty(sOrdByFld) AndAlso sOrdByFld = "logtime" Then
            ' The repository takes a one-based page number and returns the total record count
            ' through iTotalRecords; the logtime column is ordered by the repository as "optime".
            theRecordset = theLogRepo.GetAll(theType_FilterLog, iTotalRecords, pageSize, Me.ViewState("CurrentPageIndex") + 1, "optime", iOrdBy)
        Else
            theRecordset = theLogRepo.GetAll(theType_FilterLog, iTotalRecords, pageSize, Me.ViewState("CurrentPageIndex") + 1, "", 0)
        End If

        ' Repository errors are reported with vbObjectError removed from the number, and the grid
        ' is hidden.
        If theLogRepo.ErrNumber <> 0 Then
            errWindow.errDebug(Me, theLogRepo.ErrNumber - vbObjectError, theLogRepo.ErrDescription, True)
            dbGrid1.Visible = False
            Exit Sub
        End If
        If theRecordset Is Nothing Then
            theLogRepo = Nothing
            dbGrid1.Visible = False
            Exit Sub
        End If

        'Loop datagrid fill
        Dim i As Integer
        Dim thisDataRow As DataRow
        i = 0
        lblRecordNum.Text = iTotalRecords
        ' For example 45 records at 20 per page give 3 pages; zero records still give 1 page so
        ' the pager reads 1 of 1.
        Me.ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / pageSize))
        ' Pulls an index past the end back to the last page for ShowButton and later requests.
        If Me.ViewState("CurrentPageIndex") >= Me.ViewState("PageCount") Then
            Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1
        End If
        ' Copies at most one page of rows, stopping early at the end of the recordset.
        For i = 1 To pageSize '===从记录集向格子中填数据
            If theRecordset.eof Then Exit For
            thisDataRow = dt.NewRow
            With thisDataRow
                ' The columns follow the row number that SqlHelper.GetOnePage puts first on a page of several.
                If Not theRecordset.fieldName(0).Equals("_rowNum", StringComparison.OrdinalIgnoreCase) Then
                    .Item("description") = theRecordset.fields(colIndex.desprition)
                    .Item("logtime") = theRecordset.fields(colIndex.logtime)
                    .Item("repName") = theRecordset.fields(colIndex.repName)
                    .Item("operator") = theRecordset.fields(colIndex.opr)
                Else
                    ' Each index is one more than the matching colIndex value because of the
                    ' leading row-number column.
                    .Item("description") = theRecordset.fields(6)
                    .Item("logtime") = theRecordset.fields(1)
                    .Item("repName") = theRecordset.fields(7)
                    .Item("operator") = theRecordset.fields(2)
                End If
            End With
            dt.Rows.Add(thisDataRow)
            theRecordset.MoveNext()
        Next

        theRecordset = Nothing

        'set datagrid
        Dim dv As DataView
        dv = New DataView(dt)
        ' This sort applies only to the rows of the fetched page.
        dv.Sort = Session.Item("sort")
        Try
            With dbGrid1
                DataStyleSet(dbGrid1, thisstyle)
                ' Header texts are set by grid column position, so these indexes must match the
                ' column layout of dbGrid1.
                .Columns(2).HeaderText = mRm.GetString("S00037") 'desprition
                .Columns(3).HeaderText = mRm.GetString("S00092") 'logtime
                .Columns(4).HeaderText = mRm.GetString("S00093") 'repName
                .Columns(5).HeaderText = mRm.GetString("S00094") 'operator
                .DataSource = dv
                .PageSize = pageSize
                AddHandler .ItemDataBound, New DataGridItemEventHandler(AddressOf grid_itemDataBound)
                .DataBind()
                If .AllowSorting = True Then
                    setGridHeaderText(dbGrid1, txtSortField.Value)
                End If
                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;width:96%;")
            End With
            ' With turnflag "1" rows alternate between the two colours starting with turnColor1 on
            ' the first row; otherwise grid_itemDataBound sets mouseover colours instead.
            If thisstyle.turnflag = "1" Then
                Dim j As Integer
                Dim count As Integer
                count = dbGrid1.Items.Count
                For j = 0 To count - 1
                    If j Mod 2 = 0 Then
                        dbGrid1.Items(j).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                    Else
                        dbGrid1.Items(j).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure while binding or styling is reported with -185, and the pager is still
            ' updated below.
            errWindow.errDebug(Me, -185, ex.Message, True)
        End Try

        ShowButton()
    End Sub


    ''' <summary>
    ''' Applies per-item styling while dbGrid1 binds; setDbGrid1 attaches it just before DataBind.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        If thisstyle.turnflag <> "1" Then
            SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
        End If

        ' Items without a data row, such as the header, get the header font size and colour on
        ' each cell.
        If e.Item.DataItem Is Nothing Then
            Dim i As Integer
            For i = 0 To e.Item.Cells.Count - 1
                With e.Item.Cells(i)
                    .Style.Add("font-size", thisstyle.thbgFontSize.ToString() & "px")
                    .Style.Add("color", thisstyle.thbgFontColor)
                    If .Controls.Count > 0 Then
                        ' Sortable headers hold a link button as their first control, whose own
                        ' style would otherwise override the cell's font and colour.
                        If String.Compare(.Controls(0).GetType().Name, "linkbutton", True) = 0 Or String.Compare(.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                            TryCast(.Controls(0), LinkButton).Style.Add("font-size", thisstyle.thbgFontSize.ToString() & "px")
                            TryCast(.Controls(0), LinkButton).Style.Add("color", thisstyle.thbgFontColor)
                        ElseIf String.Compare(.Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                            TryCast(.Controls(0), HyperLink).Style.Add("font-size", thisstyle.thbgFontSize.ToString() & "px")
                            TryCast(.Controls(0), HyperLink).Style.Add("color", thisstyle.thbgFontColor)
                        End If
                    End If
                End With
            Next
            Exit Sub
        End If
    End Sub
End Class
End Namespace
