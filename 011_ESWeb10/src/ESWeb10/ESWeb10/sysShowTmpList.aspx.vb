' Lists the objects of one class for the designer in a paged, sortable DataGrid, with the class
' picked by the "n" query value. Page_Load loads the grid style from the session and, on the first
' request, seeds ViewState from the request through InitData. Every request then goes through
' BuildGrd, which fetches the objects, builds a DataTable, binds one page and refreshes the pager
' through ShowButton. The sort handler, the page buttons and the Go button change the ViewState
' keys CurrentPageIndex, sDgridSortExp and PageCount, then call BuildGrd again.
Imports System
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml


Namespace ESWeb10.ESWeb10
Partial Public Class sysShowTmpList
    Inherits ESBasePage
    ''' <summary>
    ''' Grid style read from Session("GridStyleStructure") on each load; it supplies the page size,
    ''' row colours, header fonts and alternating-row flag used by BuildGrd and grid_itemDataBound.
    ''' </summary>
    Public thisstyle As inc.styleInfo


    ''' <summary>
    ''' Shows the page number counting from 1 and the page total, and swaps each pager button for
    ''' its plain label when that move is impossible: first/previous on page 1, next/last on the
    ''' final page.
    ''' </summary>
    Public Sub ShowButton()
        btnGo.Visible = True
        ' CurrentPageIndex is zero-based, so index 2 shows as page 3.
        lblCurPage.Text = CStr(ViewState("CurrentPageIndex") + 1)
        lblPageNum.Text = CStr(ViewState("PageCount"))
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

        ' Compares the two label texts as strings, so page 3 of 3 hides next/last, and a
        ' single-page list hides all four buttons.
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
    ''' Works out the sort direction for the clicked column, stores it as sDgridSortExp and rebinds
    ''' the current page.
    ''' </summary>
    Public Sub dataGridSort(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        ' A repeat click on the column already sorted flips the direction: "desc" becomes "asc",
        ' and "asc" becomes "desc".
        If (ViewState("sSortExpType") <> "") And (ViewState("sSortExp") = e.SortExpression) Then
            If ViewState("sSortExpType") = "desc" Then
                ViewState("sSortExpType") = "asc"
            ElseIf ViewState("sSortExpType") = "asc" Then
                ViewState("sSortExpType") = "desc"
            End If
        Else
            ' A new column, or no earlier direction, always starts with "desc".
            ViewState("sSortExpType") = "desc"
        End If
        ViewState("sSortExp") = e.SortExpression
        ' Gives a DataView sort string such as "Name  desc"; the extra space is tolerated by
        ' DataView.Sort.
        Dim s As String = e.SortExpression + "  " & ViewState("sSortExpType")
        ViewState("sDgridSortExp") = s
        BuildGrd(CStr(ViewState("CurrentPageIndex")), CStr(ViewState("sDgridSortExp")))
    End Sub
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' PageCount is only set once BuildGrd has run, so with no count there is nothing to jump
        ' to.
        If ViewState("PageCount") Is Nothing Then
            txtCurPage.Text = ""
            Exit Sub
        End If
        ' Non-numeric input falls back to page 1.
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If
        ' Clamps the typed page into 1..PageCount; with 4 pages, typing 9 becomes 4, which is
        ' index 3.
        If CInt(txtCurPage.Text) > ViewState("PageCount") Then
            txtCurPage.Text = CStr(ViewState("PageCount"))
        ElseIf CDbl(txtCurPage.Text) < 1 Then
            txtCurPage.Text = 1
        End If
        ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
        BuildGrd(CStr(ViewState("CurrentPageIndex")), CStr(ViewState("sDgridSortExp")))
    End Sub
    ''' <summary>
    ''' Moves one step or to an end, based on the command argument of the pager button.
    ''' </summary>
    Public Sub PageChange(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Select Case e.CommandArgument
            Case "first"
                lblCurPage.Text = 1
            Case "pre"
                lblCurPage.Text = CDbl(lblCurPage.Text) - 1
            Case "next"
                lblCurPage.Text = CDbl(lblCurPage.Text) + 1
            Case "last"
                lblCurPage.Text = CStr(ViewState("PageCount"))
        End Select
        ' The bounds depend on ShowButton hiding the buttons that would leave the page range;
        ' BuildGrd also lowers any index past the last page.
        ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1
        BuildGrd(CStr(ViewState("CurrentPageIndex")), CStr(ViewState("sDgridSortExp")))
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The style is reloaded on every request, including postbacks, because BuildGrd and the
        ' item-bound handler read it.
        Me.thisstyle = CType(Session("GridStyleStructure"), inc.styleInfo)
        If Not IsPostBack Then
            If Not mRm Is Nothing Then Page.DataBind()
            ' Without a session connection the page reports an error and builds no grid.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If

            InitData()
            BuildGrd(CStr(ViewState("CurrentPageIndex")), CStr(ViewState("sDgridSortExp")))
        Else
            ' On postback the grid is rebuilt from the stored state before any event handler runs;
            ' sort and page handlers then rebuild it again after changing that state.
            BuildGrd(CStr(ViewState("CurrentPageIndex")), CStr(ViewState("sDgridSortExp")))
        End If
    End Sub
    ''' <summary>
    ''' Seeds ViewState from the request on first load: the class from the URL-decoded "n" query
    ''' value, plus an optional start page and sort passed by the caller.
    ''' </summary>
    Private Sub InitData()
        If Not Request.QueryString("n") Is Nothing Then
            ViewState("classId") = Server.UrlDecode(Request.QueryString("n"))
        Else
            ViewState("classId") = ""
        End If
        '初始化整个页面操作的时候,DataGrid要显示的页面
        '初始化DataGrid中的排序的字段无
        If Not Request("sSendDgridCurPage") = "" And Request("sSendDgridCurPage") <> "undefined" Then
            ViewState("CurrentPageIndex") = Request("sSendDgridCurPage").Trim
        Else
            ViewState("CurrentPageIndex") = 0
        End If
        If Not Request("sSendDgridSortExp") = "" And Request("sSendDgridSortExp") <> "undefined" Then
            ViewState("sDgridSortExp") = Request("sSendDgridSortExp").Trim
        Else
            ViewState("sDgridSortExp") = ""
        End If
    End Sub

    ''' <summary>
    ''' Loads the objects visible to the current user for the selected class, copies them into a
    ''' DataTable, then binds page sCurPage sorted by sSorExp; any failure shows the error and
    ''' resets to one empty page.
    ''' </summary>
    Private Sub BuildGrd(ByVal sCurPage As String, ByVal sSorExp As String)
        Dim i As Integer

        Dim oBORepo As New cBORepo
        Dim oFilter As CESType_FilterObj
        Dim oBOs As cBOs = New cBOs

        Dim oBO As cBO = New cBO()
        Dim n As DataRow
        Dim dt As DataTable = New Data.DataTable
        Try
            With dt
                ' Header texts come from the resource manager; the column order must match
                ' grd_col, because rows are filled and cells hidden by position.
                .Columns.Add(New DataColumn(mRm.GetString("S00766"), GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00589"), GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00767"), GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00670"), GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00671"), GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00768"), GetType(String)))
                .Columns.Add(New DataColumn("rtId", GetType(String)))
            End With
            oBORepo.Connect(thisConn.m_stateForEsCore3, "", "")
            Dim classID As Integer = 0
            ' "T-1" maps to class 0; any other value has its "T" removed, so "T12" gives 12. An
            ' empty classId fails CInt and lands in the general Catch.
            If ViewState("classId") <> "T-1" Then
                classID = CInt(ViewState("classId").ToString().Replace("T", ""))
            End If
            Dim ESGlob As New ESGlobalSafeRepo
            ESGlob.Connect(thisConn.m_stateForEsCore3, "", "")
            Dim tmpAclRule As CESType_AclRule = ESGlob.GetAclRule()
            ' A missing ACL rule is turned into an exception carrying the repository's error text.
            If tmpAclRule Is Nothing Then
                Throw New Exception(ESGlob.ErrDescription)
            End If
            oFilter.OpType = CESEnum_opType.opUnknown
            ' UserId gets the logged-in user's id only when the rule grants design rights and the
            ' user is not an admin excluded by ExcludeAdmin; every other case sets 0.
            If tmpAclRule.AdminDesignAll = True AndAlso thisConn.m_stateForEsCore3.loginInfo.userLogin.ToLower() = "admin" Then
                oFilter.UserId = 0
            ElseIf tmpAclRule.RWHasDesignAuth = True Then
                If thisConn.m_stateForEsCore3.loginInfo.isAdmin = True AndAlso tmpAclRule.ExcludeAdmin = True Then
                    oFilter.UserId = 0
                Else
                    oFilter.UserId = thisConn.m_stateForEsCore3.loginInfo.userId
                End If
            Else
                oFilter.UserId = 0
            End If
            oFilter.rtClassId = classID
            oFilter.ObjTypes = 1
            '这里的rtClassId 用来作为 Obj的RtClassId
            oBOs = oBORepo.GetAllForDesigner(oFilter)

            ' Each object becomes one row whose values follow grd_col order, with RtId last so it
            ' can be hidden.
            For i = 0 To oBOs.Count - 1
                oBO = oBOs(i)
                n = dt.NewRow
                n(0) = oBO.No
                n(1) = oBO.Name
                n(2) = oBO.ClassFullName
                n(3) = oBO.CreUName
                n(4) = oBO.UpdUName
                n(5) = oBO.UpdTime
                n(6) = oBO.RtId
                oBO = Nothing
                dt.Rows.Add(n)
            Next

            Dim oCtrlDv As New DataView(dt)
            Dim iPageSize As Integer = thisstyle.pageSize

            lblRecordNum.Text = oBOs.Count()
            ' Always at least one page: 45 records at page size 20 give Ceiling(2.25) = 3 pages,
            ' and 0 records give 1.
            ViewState("PageCount") = Math.Max(1, Math.Ceiling(CDbl(lblRecordNum.Text) / iPageSize))

            ' When the list has shrunk, for example after deletions, both the stored index and the
            ' index about to be bound are lowered to the last page.
            If ViewState("CurrentPageIndex") >= ViewState("PageCount") Then
                ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
            End If
            If sCurPage >= ViewState("PageCount") Then
                sCurPage = ViewState("PageCount") - 1
            End If
            With grd
                publicCls.DataStyleSet(grd, thisstyle)
                .CellPadding = 0
                .CellSpacing = 0
                .Width = Unit.Parse("98%")
                .DataSource = oCtrlDv
                .PageSize = iPageSize
                .CurrentPageIndex = sCurPage
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                ' The sort is only applied when the grid allows sorting, and it is set on the view
                ' before DataBind so the chosen page is cut from sorted rows.
                If .AllowSorting = True Then
                    oCtrlDv.Sort = sSorExp
                End If

                .DataBind()
                If .AllowSorting Then
                    publicCls.setGridHeaderText(grd, sSorExp)
                End If
            End With
            '以下代码用于实现 隔行换色
            If thisstyle.turnflag = "1" Then   '是否选择隔行换色
                Dim count1, i1 As Integer
                count1 = grd.Items.Count '获得datagrid的行数
                For i1 = 0 To count1 - 1
                    ' Only the items of the current page are coloured; the first row, index 0,
                    ' gets turnColor1.
                    If i1 Mod 2 = 0 Then '偶数行
                        grd.Items(i1).BackColor = Color.FromName(thisstyle.turnColor1)  '设置偶数行的背景色
                    Else
                        grd.Items(i1).BackColor = Color.FromName(thisstyle.turnColor2)  '设置奇数行的背景色
                    End If
                Next
            End If
            ShowButton()
            ' Selects the first row when nothing is selected and rows exist, and resets to the
            ' first row when a shorter page leaves the old selection out of range.
            If grd.SelectedIndex = -1 And grd.Items.Count > 0 Then
                grd.SelectedIndex = 0
            End If
            If grd.SelectedIndex > grd.Items.Count - 1 Then
                grd.SelectedIndex = 0
            End If
        Catch ex As XmlException
            ' An XML error uses its own line number as the error code; both handlers then reset
            ' the state to one empty page so the pager stays consistent.
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' 设置datagrid的选定背景色，鼠标移动背景色.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        '处理RtId
        e.Item.Cells(CInt(grd_col.col_rtId)).Style.Add("display", "none")

        ' Every item already has its rtId cell hidden just above. The client-side setRow receives
        ' a 1-based row number plus the selected and normal colours, so a header (ItemIndex -1)
        ' passes 0.
        e.Item.Attributes.Add("onclick", "setRow(" & CStr(e.Item.ItemIndex + 1) & ",'" & thisstyle.thselBgColor & "','" & thisstyle.thoutColor & "')")
        e.Item.Style.Add("cursor", "pointer")
        ' Hover colours are attached only when alternating colours are off.
        If thisstyle.turnflag = "1" Then
        Else
            publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
        End If
        ' Items without a data row, such as the header, get the header font size and colour, which
        ' is also pushed onto a sort link or hyperlink inside the cell, since the link's own style
        ' would otherwise apply.
        If e.Item.DataItem Is Nothing Then
            Dim intCellCount As Integer
            Dim intCells As Integer
            intCellCount = e.Item.Cells.Count

            For intCells = 0 To intCellCount - 1
                Dim objCell As Web.UI.WebControls.TableCell = e.Item.Cells(intCells)
                objCell.Style.Add("font-size", thisstyle.thbgFontSize.ToString & "px")
                objCell.Style.Add("color", thisstyle.thbgFontColor)
                If objCell.Controls.Count > 0 Then
                    If String.Compare(objCell.Controls(0).GetType().Name, "linkbutton", True) = 0 Or String.Compare(objCell.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                        Dim lb As System.Web.UI.WebControls.LinkButton = TryCast(objCell.Controls(0), Web.UI.WebControls.LinkButton)
                        lb.Style.Add("font-size", thisstyle.thbgFontSize.ToString & "px")
                        lb.Style.Add("color", thisstyle.thbgFontColor)
                    ElseIf String.Compare(objCell.Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                        Dim lb As System.Web.UI.WebControls.HyperLink = TryCast(objCell.Controls(0), Web.UI.WebControls.HyperLink)
                        lb.Style.Add("font-size", thisstyle.thbgFontSize.ToString & "px")
                        lb.Style.Add("color", thisstyle.thbgFontColor)
                    End If
                End If
                objCell = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' Cell positions of the grid columns, matching the DataTable column order; col_rtId marks the
    ''' hidden column.
    ''' </summary>
    Private Enum grd_col
        col_tmpId = 0
        col_tmpName = 1
        col_className = 2
        col_creator = 3
        col_update = 4
        col_date = 5
        col_rtId = 6
    End Enum

   
End Class
End Namespace
