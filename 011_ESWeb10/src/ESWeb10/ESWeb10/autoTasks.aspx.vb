' Lists the current user's automatic task plans in a paged, sortable DataGrid and deletes the
' plans the user selects. Page_Load takes the starting page and sort from the request on first
' load. Every load, sort click, page jump and deletion then calls BuildGrd, which reloads the
' plans from the ESSystem database, binds them and calls ShowButton to sync the pager controls.
' Paging and sorting state lives in the ViewState keys CurrentPageIndex, PageCount, sSortExp,
' sSortExpType and sDgridSortExp, which the handlers write and BuildGrd clamps. Deletion reads
' comma-separated ids from a hidden field and deletes only ids found among the current user's
' plans.
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Xml
Imports ESCal3
Namespace ESWeb10.ESWeb10
Partial Class frmAutoTasks
    Inherits ESBasePage
    Dim thisstyle As inc.styleInfo
    ''' <summary>
    ''' Grid column positions; grdCol_id = 3 matches the fourth column, "id", that BuildGrd adds and
    ''' then hides.
    ''' </summary>
    Private Enum Enum_grdCol
        grdCol_Name = 0
        grdCol_Time
        grdCol_Tmps
        grdCol_id

    End Enum
    ''' <summary>
    ''' Shows the 1-based page number and page count, and swaps link buttons for plain labels at the
    ''' ends of the range. Example: index 0 and PageCount 3 give "1"/"3", with First/Pre as labels
    ''' and Next/Last as buttons; with one page all four are labels. It needs PageCount to be set by
    ''' BuildGrd first.
    ''' </summary>
    Sub ShowButton()
        Dim currentPageIndex, pageCount As String
        Me.btnGo.Visible = True
        currentPageIndex = ViewState("CurrentPageIndex") + 1
        pageCount = ViewState("PageCount")
        Me.lblCurPage.Text = currentPageIndex
        Me.lblPageNum.Text = pageCount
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

        ' Both sides are label text, so the check is a string comparison, such as "3" = "3".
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
    ''' Clicking the column already sorted flips its direction; a new column starts descending.
    ''' Example: Name gives "Name  desc", and clicking it again gives "Name  asc". The combined text
    ''' in sDgridSortExp is what BuildGrd applies.
    ''' </summary>
    Sub dataGridSort(ByVal sender As System.Object, ByVal e As DataGridSortCommandEventArgs)
        Dim sSortExp As String
        If ViewState("sSortExpType") <> "" And ViewState("sSortExp") = e.SortExpression Then
            If ViewState("sSortExpType") = "desc" Then
                ViewState("sSortExpType") = "asc"
            ElseIf ViewState("sSortExpType") = "asc" Then
                ViewState("sSortExpType") = "desc"
            End If
        Else
            ViewState("sSortExpType") = "desc"
        End If

        ViewState("sSortExp") = e.SortExpression
        sSortExp = e.SortExpression & "  " & ViewState("sSortExpType")
        ViewState("sDgridSortExp") = sSortExp

        BuildGrd(ViewState("CurrentPageIndex"), ViewState("sDgridSortExp"))
    End Sub
    '翻页事件
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' With no PageCount, no grid has been built yet, so the box is cleared and nothing else
        ' happens.
        If ViewState("PageCount") Is Nothing Then
            txtCurPage.Text = ""
            Return
        End If
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If
        ' Clamps the typed page: non-numeric text becomes 1, values above the page count become
        ' the last page, and values below 1 become 1. Example: PageCount 4 and input 9 give 4, so
        ' CurrentPageIndex becomes 3.
        If CInt(txtCurPage.Text) > ViewState("PageCount") Then
            txtCurPage.Text = ViewState("PageCount")
        ElseIf CDbl(txtCurPage.Text) < 1 Then
            txtCurPage.Text = 1
        End If
        ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
        BuildGrd(ViewState("CurrentPageIndex"), ViewState("sDgridSortExp"))
    End Sub
    ''' <summary>
    ''' Changes the 1-based page label according to the command argument, then stores the 0-based
    ''' index. "pre" and "next" do arithmetic on the label text, with no bounds check here;
    ''' ShowButton hides those buttons at the ends of the range.
    ''' </summary>
    Public Sub PageChange(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim iCmdArg = e.CommandArgument
        If iCmdArg = "first" Then
            lblCurPage.Text = 1
        ElseIf iCmdArg = "pre" Then
            lblCurPage.Text -= 1
        ElseIf iCmdArg = "next" Then
            lblCurPage.Text += 1
        ElseIf iCmdArg = "last" Then
            lblCurPage.Text = ViewState("PageCount")
        End If
        ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1
        BuildGrd(ViewState("CurrentPageIndex"), ViewState("sDgridSortExp"))
    End Sub
    Protected Sub Page_Load(ByVal Sender As Object, ByVal E As EventArgs) Handles Me.Load
        ' Without a session connection, or in replacer mode, an error is shown and the grid is
        ' never built.
        If Session("conn") Is Nothing OrElse thisConn.workByReplacer = True Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        End If
        If Not mRm Is Nothing Then
            Page.DataBind()
        End If

        thisstyle = Session("GridStyleStructure")
        ' Done only on the first request; later postbacks keep the ViewState values set by the
        ' handlers.
        If Not Page.IsPostBack Then     '第一次加载
            ' An empty value or the literal text "undefined" counts as absent and falls back to
            ' page 0 and no sort.
            If (Request("sSendDgridCurPage") <> "") And Request("sSendDgridCurPage") <> "undefined" Then
                ViewState("CurrentPageIndex") = Request("sSendDgridCurPage").Trim
            Else
                ViewState("CurrentPageIndex") = 0
            End If

            If (Request("sSendDgridSortExp") <> "") And Request("sSendDgridSortExp") <> "undefined" Then
                ViewState("sDgridSortExp") = Request("sSendDgridSortExp").Trim
            Else
                ViewState("sDgridSortExp") = ""
            End If
        End If

        ' Runs on every request, including postbacks, so the grid always has data bound; the event
        ' handlers then rebuild it with their updated state.
        BuildGrd(ViewState("CurrentPageIndex"), ViewState("sDgridSortExp"))
    End Sub

    '------------------------------------------------------------------------
    ' 输出自动任务计划列表
    ' 输入：
    '   sCurPage: 当前页
    '   sSorExp: 排序表达式
    '------------------------------------------------------------------------
    Private Sub BuildGrd(ByVal sCurPage As String, ByVal sSorExp As String)
        Dim idx As Integer

        ' Builds a table with three localized headings plus an id column, fills it from the plan
        ' list, works out the paging and binds the grid. Any exception resets the page to zero
        ' records, one page and index 0.
        Dim tb As New System.Data.DataTable, nRow As DataRow
        Dim lst As New ESAFPlans
        Try
            With tb
                .Columns.Add(New System.Data.DataColumn(mRm.GetString("S54805"), GetType(String)))
                .Columns.Add(New System.Data.DataColumn(mRm.GetString("S54806"), GetType(String)))
                .Columns.Add(New System.Data.DataColumn(mRm.GetString("S54807"), GetType(String)))
                .Columns.Add(New System.Data.DataColumn("id", GetType(String)))
            End With
            Dim repo As New ESAFPlanRepo
            Dim connState As CESTypeConnState = thisConn.m_stateForEsCore3
            ' Points the connection state at the ESSystem database before connecting.
            connState.db = "ESSystem"
            With repo
                .Connect(connState, "", "")
                lst = .GetListPlan(thisConn.m_stateForEsCore3.loginInfo.appId, thisConn.m_stateForEsCore3.loginInfo.userId, -1)
                ' On a repository error the method exits here, so the button visibility, row
                ' colours and ShowButton below are skipped.
                If .ErrNumber <> 0 Then
                    errWindow.errDebug(Me, .ErrNumber, .ErrDescription, True)
                    Exit Sub
                End If
            End With

            For idx = 0 To lst.Count - 1
                With lst(idx)
                    nRow = tb.NewRow
                    nRow(0) = .Name
                    nRow(1) = .Schedule.Description()
                    nRow(2) = .RtNames
                    nRow(3) = .Id
                    tb.Rows.Add(nRow)
                End With
            Next


            Dim dv As New DataView(tb)    ' 创建DataView实例

            Dim pageSize As Integer = thisstyle.pageSize

            '记录总数
            Me.lblRecordNum.Text = lst.Count

            '总页数=记录数/每页行数
            ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / pageSize))

            ' Both the stored index and the parameter are clamped, because a deletion can shrink
            ' the page count. Example: index 2 of 3 pages, leaving 15 records at 10 per page,
            ' gives 2 pages and index 1.
            If ViewState("CurrentPageIndex") >= ViewState("PageCount") Then
                ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
            End If
            If sCurPage >= ViewState("PageCount") Then
                sCurPage = ViewState("PageCount") - 1
            End If

            With grd
                publicCls.DataStyleSet(grd, thisstyle)
                .Width = Unit.Parse("98%")
                .DataSource = dv
                .PageSize = pageSize
                .CurrentPageIndex = sCurPage
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound '绑定事件
                If .AllowSorting Then
                    ' The sort expression is applied only when the grid allows sorting, after the
                    ' style has been set.
                    dv.Sort = sSorExp
                End If
                .DataBind()
            End With

        Catch e As XmlException
            ' Both handlers leave the same empty paging state and refresh the pager.
            errWindow.errDebug(Me, e.LineNumber, e.Message, True)
            Me.lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
        Catch ee As Exception
            errWindow.errDebug(Me, -3001, ee.Message, True)
            Me.lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
        Finally
            lst = Nothing
        End Try
        ' Properties and Delete appear only when the current page has rows.
        btnProp.Visible = IIf(Me.grd.Items.Count > 0, True, False)
        btnDelete.Visible = IIf(Me.grd.Items.Count > 0, True, False)
        '-------------控件添加的客户端事件,不能放在onItemdatabund中写，tb翻页后不能选择第一行----------------------
        Dim i As Integer, j As Integer

        ' Alternating colours are set here, after binding: even indexes get turnColor1 and odd
        ' indexes get turnColor2.
        If thisstyle.turnflag = "1" Then
            j = grd.Items.Count
            For i = 0 To j - 1
                If i Mod 2 = 0 Then
                    grd.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                Else
                    grd.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                End If
            Next
        End If
        ShowButton()

        If grd.Items.Count > 0 Then
            ' Keeps the selection inside the current page and defaults it to the first row.
            If grd.SelectedIndex = -1 OrElse grd.SelectedIndex > grd.Items.Count - 1 Then
                grd.SelectedIndex = 0
            End If
        End If
        ' Hides the id column, which stays in the grid for row identification.
        ESVbPub.setGridHiddenCols(grd, Enum_grdCol.grdCol_id, 0, True)
    End Sub

    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        e.Item.Style.Add("cursor", "pointer")
        ' Gives the client-side setRow the 1-based row index and the selected and normal colours.
        e.Item.Attributes.Add("onclick", "setRow(" & e.Item.ItemIndex + 1 & ",'" & thisstyle.thselBgColor & "','" & thisstyle.thoutColor & "')")
        e.Item.Cells(0).Width = Unit.Parse("40px")


        ' When alternating colours are on, no mouseover colouring is attached, so the colours set
        ' after binding stay visible.
        If thisstyle.turnflag = "1" Then
            '隔行换色
        Else
            '鼠标移上改变背景色
            publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
        End If

    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        If Session("conn") Is Nothing Then Return
        If String.IsNullOrEmpty(hidSelIds.Value) Then Return
        Dim ids() As String
        Dim needRr As Boolean
        Dim s As String, i As Integer
        Dim lst As ESAFPlans
        Dim repo As New ESAFPlanRepo
        Dim connState As CESTypeConnState = thisConn.m_stateForEsCore3
        connState.db = "ESSystem"
        With repo
            .Connect(connState, "", "")
            lst = .GetListPlan(thisConn.m_stateForEsCore3.loginInfo.appId, thisConn.m_stateForEsCore3.loginInfo.userId, -1)
            If .ErrNumber <> 0 Then
                errWindow.errDebug(Me, .ErrNumber, .ErrDescription, True)
                Exit Sub
            End If
            needRr = False
            s = ""
            ' The hidden field holds the selected ids separated by commas.
            ids = hidSelIds.Value.Split(",")

            For i = 0 To ids.Length - 1
                ' Ids not found among the current user's plans are skipped without any message.
                If Not IsOwnPlan(lst, CInt(ids(i))) Then Continue For
                If Not .DeleteById(CInt(ids(i))) Then
                    ' Each failure message is added to s on its own line; a non-empty s means the
                    ' failure path below is taken.
                    Pubfunc.f_appItemToList(.ErrDescription, s, vbCrLf, False)
                Else
                    ' At least one successful delete makes the scheduler change message be sent.
                    needRr = True
                End If

            Next

            ' If any delete fails, the method returns here. The selection is kept, but the grid is
            ' rebuilt and the scheduler is notified for ids that were deleted in this
            ' loop.
            If Not String.IsNullOrEmpty(s) Then
                BuildGrd(ViewState("CurrentPageIndex"), ViewState("sDgridSortExp"))
                If needRr Then IMC.SendMsgOfSchChange(thisConn)
                errWindow.errDebug(Me, .ErrNumber, s, True)
                Exit Sub
            End If
        End With

        '清除选中项
        hidSelIds.Value = ""
        ' The selected names are cleared along with the ids so that the two hidden fields match.
        hidSelNames.Value = ""

        '删除完成
        BuildGrd(ViewState("CurrentPageIndex"), ViewState("sDgridSortExp"))
        ' The scheduler is notified only after the grid has been rebuilt without the deleted
        ' plans.
        If needRr Then IMC.SendMsgOfSchChange(thisConn)
    End Sub

    ''' <summary>
    ''' Linear scan comparing each plan's Id, converted to an integer, with the requested id; a
    ''' Nothing list owns nothing.
    ''' </summary>
    Private Function IsOwnPlan(ByVal plans As ESAFPlans, ByVal id As Integer) As Boolean
        If plans Is Nothing Then Return False
        For k As Integer = 0 To plans.Count - 1
            If CInt(plans(k).Id) = id Then Return True
        Next
        Return False
    End Function
End Class
End Namespace
