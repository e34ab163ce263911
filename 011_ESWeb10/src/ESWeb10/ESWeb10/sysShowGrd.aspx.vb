' Shows one paged, sortable DataGrid (grd) listing departments, users or registered users, chosen
' by the "t" query value, and drives the toolbar buttons that act on the selected rows. InitData
' copies the query string into ViewState and hidden fields on the first request. Every request
' then rebuilds the grid from ViewState in Page_Load, so grd.Items exist before click handlers
' read cell text from them. Each Build method fills a DataTable, binds it with the saved page
' index and sort expression, records PageCount, then calls ShowButton and a button-state routine.
' The paging, sorting and action handlers change ViewState and call the matching Build method
' again.
Imports CLDBCommon
Imports System.Web.UI
Imports ESCore3
Imports ESCore3.ESCore3V3
Imports System.Web.UI.WebControls
Imports System.Xml
Imports ADODB
Namespace ESWeb10.ESWeb10
Public Class sysShowGrd
    Inherits ESBasePage
    ''' <summary>
    ''' Grid look and paging settings read from Session("GridStyleStructure") on every load;
    ''' pageSize, turnflag and the colour fields feed all three Build methods and both ItemDataBound
    ''' handlers.
    ''' </summary>
    Public thisstyle As inc.styleInfo
    ''' <summary>
    ''' Grid cell indices for the department grid; each is one higher than the matching DataTable
    ''' column in BuildGrdDepts (isOuter is table column 3 but cell 4), because cell 0 is an extra
    ''' leading column ahead of the bound data.
    ''' </summary>
    Private Enum Enum_DeptCol
        Col_deptNo = 1
        Col_deptName = 2
        Col_isOrg = 3
        Col_isOuter = 4
        Col_deptId = 5
    End Enum
    ''' <summary>
    ''' Grid cell indices for the user grids; like the department enum, each sits one position after
    ''' its DataTable column in BuildGrdUsers, so Col_userBuiltIn (5) reads the built-in marker
    ''' written to row(4).
    ''' </summary>
    Private Enum Enum_UserCol
        Col_userId = 1
        Col_userName = 2
        Col_userLogin = 3
        Col_userDept = 4
        Col_userBuiltIn = 5
        Col_userState = 6
        Col_isAdmin = 7
    End Enum
    '显示分页操作的可视性
    Sub ShowButton()
        ' Must run after a Build method has set CurrentPageIndex (zero-based) and PageCount; the
        ' label shows the one-based page, e.g. index 2 of 3 pages shows "3" and "3", so Next/Last
        ' are swapped for plain labels.
        btnGo.Visible = True
        lblCurPage.Text = Me.ViewState("CurrentPageIndex") + 1
        lblPageNum.Text = ViewState("PageCount")
        ' Label text is compared with numbers and strings through late binding; on a single-page
        ' result both branches hide every navigation button and show only the labels.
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
    ''' Clicking the column already sorted flips between desc and asc; any other column, or the
    ''' first click, starts at desc. E.g. "Name" twice gives "Name  desc" then "Name  asc".
    ''' </summary>
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs)
        '排序
        If (Me.ViewState("sSortExpType") <> "") And (Me.ViewState("sSortExp") = e.SortExpression) Then 
            If Me.ViewState("sSortExpType") = "desc" Then
                Me.ViewState("sSortExpType") = "asc"
            ElseIf Me.ViewState("sSortExpType") = "asc" Then
                Me.ViewState("sSortExpType") = "desc"
            End If
        Else
            Me.ViewState("sSortExpType") = "desc"
        End If
        Me.ViewState("sSortExp") = e.SortExpression
        ' The combined expression is what DataView.Sort and setGridHeaderText receive, and it is
        ' kept in ViewState so paging and later rebuilds keep the same order.
        Dim sSorExp As String = e.SortExpression & "  " & Me.ViewState("sSortExpType")
        Me.ViewState("sDgridSortExp") = sSorExp
        ' Only the dept and user views are rebuilt here, at the current page index.
        If Me.ViewState("t") = "dept" Then
            Call BuildGrdDepts(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        ElseIf Me.ViewState("t") = "user" Then
            Call BuildGrdUsers(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        End If
    End Sub
    '当前页面输入处理
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' PageCount is only set once a Build method has run, so without it there is no grid to
        ' page and the box is cleared.
        If Me.ViewState("PageCount") Is Nothing Then
            txtCurPage.Text = ""
            Exit Sub
        End If
        ' The typed page is forced into 1..PageCount before use: non-numeric becomes 1, and e.g. 9
        ' with 5 pages becomes 5, giving CurrentPageIndex 4.
        If Not (IsNumeric(txtCurPage.Text)) Then
            txtCurPage.Text = 1
        End If
        If CInt((txtCurPage.Text)) > Me.ViewState("PageCount") Then
            txtCurPage.Text = Me.ViewState("PageCount")

        ElseIf (txtCurPage.Text) < 1 Then
            txtCurPage.Text = 1
        End If
        Me.ViewState("CurrentPageIndex") = txtCurPage.Text - 1
        If Me.ViewState("t") = "dept" Then
            Call BuildGrdDepts(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        ElseIf Me.ViewState("t") = "user" Then
            Call BuildGrdUsers(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        End If
    End Sub
    '分页操作
    Public Sub PageChange(ByVal sender As Object, ByVal e As CommandEventArgs)
        ' The label holds the one-based page, so first/pre/next/last adjust it directly and the
        ' zero-based index is derived from it afterwards.
        Dim sArg As Object
        sArg = e.CommandArgument
        ' No range check is done here; ShowButton hides First/Pre on page 1 and Next/Last on the
        ' last page, so these arguments only arrive from pages where the step stays inside
        ' 1..PageCount.
        If sArg = "first" Then
            lblCurPage.Text = 1
        ElseIf sArg = "pre" Then
            lblCurPage.Text -= 1
        ElseIf sArg = "next" Then
            lblCurPage.Text += 1
        ElseIf sArg = "last" Then
            lblCurPage.Text = Me.ViewState("PageCount")
        End If
        Me.ViewState("CurrentPageIndex") = lblCurPage.Text - 1
        If Me.ViewState("t") = "dept" Then
            Call BuildGrdDepts(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        ElseIf Me.ViewState("t") = "user" Then
            Call BuildGrdUsers(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        End If
    End Sub
    ''' <summary>
    ''' A null session style makes the Build methods fail on thisstyle.pageSize, which their catch
    ''' blocks turn into an error message and an empty single page.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        thisstyle = Session("GridStyleStructure")
        If Not IsPostBack Then
            If Not (mRm Is Nothing) Then Me.Page.DataBind()
            ' Without a session connection the error is shown and InitData never runs, so
            ' ViewState("t") stays unset and no grid is built.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If
            Call InitData()
            ' An empty or missing "t" leaves the page without any grid.
            If Me.ViewState("t") = "" Then Exit Sub
            If Me.ViewState("t") = "dept" Then
                Call BuildGrdDepts(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
            ElseIf Me.ViewState("t") = "user" Then
                Call BuildGrdUsers(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
            ElseIf Me.ViewState("t") = "reguser" Then
                Call BuildGrdRegUsers(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
            End If
        Else
            ' Postbacks rebuild the grid from ViewState before click events run, which is what
            ' lets btnDelete, btnUnLock and btnClearPwd read cells from grd.Items.
            If Me.ViewState("t") = "dept" Then
                Call BuildGrdDepts(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
            ElseIf Me.ViewState("t") = "user" Then
                Call BuildGrdUsers(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
            ElseIf Me.ViewState("t") = "reguser" Then
                Call BuildGrdRegUsers(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
            End If
        End If
        ' The hidden field is 1 only for a department administrator who is not also a full
        ' administrator, and 0 for everyone else.
        hidIsDeptAdmin.Value = IIf(thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin AndAlso Not thisConn.m_stateForEsCore3.loginInfo.isAdmin, 1, 0)
            
    End Sub
    '初始化变量
    Private Sub InitData()
        ' Every query value is copied once into ViewState on the first request, so later postbacks
        ' keep working after the URL is no longer read.
        If (Not Request.QueryString("t") Is Nothing) Then
            Me.ViewState("t") = Request.QueryString("t")
        Else
            Me.ViewState("t") = ""
        End If
        If (Not Request.QueryString("rootDeptId") Is Nothing) Then
            Me.ViewState("rootDeptId") = Request.QueryString("rootDeptId")
        Else
            Me.ViewState("rootDeptId") = ""
        End If
        If (Not Request.QueryString("rootDeptName") Is Nothing) Then
            Me.ViewState("rootDeptName") = Server.UrlDecode(Request.QueryString("rootDeptName"))
        Else
            Me.ViewState("rootDeptName") = ""
        End If
        If (Not Request.QueryString("isOuter") Is Nothing) Then
            Me.hidIsOuter.Value = Request.QueryString("isOuter")
        Else
            Me.hidIsOuter.Value = ""
        End If
        
        ' "s" is the registration state filter parsed by BuildGrdRegUsers; an empty value there
        ' means the waiting state.
        If (Not Request.QueryString("s") Is Nothing) Then
            Me.ViewState("s") = Request.QueryString("s")
        Else
            Me.ViewState("s") = ""
        End If


        ' The hidden fields expose the view type and root department to the page's client side.
        Me.hidType.Value = Me.ViewState("t")
        Me.hidDeptName.Value = Me.ViewState("rootDeptName")
        Me.hidDeptId.Value = Me.ViewState("rootDeptId")
        If Me.ViewState("t") = "user" Then '隐藏设置管理员按钮
            Me.btnDeptAdmin.Style.Add("display", "none")
        End If
        If Me.ViewState("t") = "dept" Then
            Me.btnUnLock.Style.Add("display", "none")
            Me.btnClearPwd.Style.Add("display", "none")
            Me.btnHandOverJob.Style.Add("display", "none")
            Me.btnHandOverJob.Style.Add("display", "none")
            Me.btnHandOverDesign.Style.Add("display", "none")
        End If
        '当前页跳转用
        If (Request.Item("sSendDgridCurPage") <> "") And (Request.Item("sSendDgridCurPage") <> "undefined") Then
            Me.ViewState("CurrentPageIndex") = Request.Item("sSendDgridCurPage").Trim
        Else
            Me.ViewState("CurrentPageIndex") = 0
        End If
        If (Request.Item("sSendDgridSortExp") <> "") And (Request.Item("sSendDgridSortExp") <> "undefined") Then
            Me.ViewState("sDgridSortExp") = Request.Item("sSendDgridSortExp").Trim
        Else
            Me.ViewState("sDgridSortExp") = ""
        End If
        
    End Sub


    '生成部门列表
    Private Sub BuildGrdDepts(ByVal sCurPage As String, ByVal sSorExp As String)
        ' The name localDeptId is a counter of rows added to the table, not an id; it becomes the
        ' record count and drives PageCount.
        Dim idx As Integer
        Dim dept As ESDept = New ESDept
        Dim depts As ESDepts = New ESDepts
        Dim row As DataRow
        Dim t As DataTable = New DataTable
        Dim home As ESHome = New ESHome
        Dim localDeptId As Integer = 0
        Dim oDepts As ESDeptRepo = New ESDeptRepo()
        Dim oHomeRepo As ESHomeRepo = New ESHomeRepo()

        Try
            CType(oHomeRepo, BOSet).Connect(thisConn.m_stateForEsCore3, "", "")
            CType(oDepts, BOSet).Connect(thisConn.m_stateForEsCore3, "", "")
            ' home is a fresh ESHome, and its AllowOuter picks which first argument GetList
            ' receives; the root department id is parsed with CInt, so an empty rootDeptId throws
            ' and lands in the catch block.
            If home.AllowOuter Then
                depts = oDepts.GetList(-1, CInt(Me.ViewState("rootDeptId")))
                ' The repository reports failure through ErrNumber rather than an exception, so
                ' each call is checked and the method exits after showing the error.
                If CType(oDepts, ESBaseObj).ErrNumber <> 0 Then
                    errWindow.errDebug(Me, CType(oDepts, ESBaseObj).ErrNumber, CType(oDepts, ESBaseObj).ErrDescription, True)
                    Exit Sub
                End If
            Else
                depts = oDepts.GetList(0, CInt(Me.ViewState("rootDeptId")))
                If CType(oDepts, ESBaseObj).ErrNumber <> 0 Then
                    errWindow.errDebug(Me, CType(oDepts, ESBaseObj).ErrNumber, CType(oDepts, ESBaseObj).ErrDescription, True)
                    Exit Sub
                End If
            End If
            ' Column order here must match Enum_DeptCol shifted by one; the last two columns are
            ' hidden in grid_itemDataBound but kept in the markup.
            With t
                .Columns.Add(New DataColumn(mRm.GetString("S00687"), GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00662"), GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00716"), GetType(String)))
                .Columns.Add(New DataColumn("isOuter", GetType(String)))
                .Columns.Add(New DataColumn("id", GetType(String)))
            End With

            If depts.Count > 0 Then
                For idx = 0 To depts.Count - 1
                    Dim dept1 As ESDept = depts.Item(idx)
                    ' The "_out" and "_root" entries are skipped, so they neither appear nor count
                    ' toward the record number.
                    If dept1.No <> "_out" And dept1.No <> "_root" Then
                        row = t.NewRow
                        row(0) = dept1.No
                        row(1) = dept1.Name
                        row(2) = IIf(dept1.IsOrg = True, "是", "否")
                        row(3) = IIf(dept1.IsOuter = True, 1, 0)
                        row(4) = dept1.Id
                        t.Rows.Add(row)
                        localDeptId = localDeptId + 1
                    End If
                    dept1 = Nothing
                Next
            End If
            Dim dvNames As DataView = New DataView(t)
            Dim dgridPageSize As Integer = thisstyle.pageSize
            Me.lblRecordNum.Text = localDeptId
            ' Page count is ceil(records / pageSize) but never below 1, e.g. 23 rows at 10 per
            ' page gives 3, and 0 rows still gives 1 so the index clamp below stays valid.
            Me.ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / (dgridPageSize)))
            '添加页码大于总页数的情况
            If Me.ViewState("CurrentPageIndex") >= Me.ViewState("PageCount") Then Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1
            If sCurPage >= Me.ViewState("PageCount") Then sCurPage = Me.ViewState("PageCount") - 1
            With grd
                Call publicCls.DataStyleSet(Me.grd, thisstyle)
                .CellPadding = 0
                .CellSpacing = 0
                .Width = Unit.Parse("98%")
                .DataSource = dvNames
                .PageSize = dgridPageSize
                .CurrentPageIndex = sCurPage
                ' The handler is attached before DataBind so it runs for every header, item and
                ' pager row as they are created.
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                ' The sort must be set on the view before DataBind for the current page to contain
                ' the sorted rows; the header text is updated afterwards because the header cells
                ' only exist once bound.
                If .AllowSorting = True Then
                    dvNames.Sort = sSorExp
                End If
                .DataBind()
                If .AllowSorting = True Then
                    Call publicCls.setGridHeaderText(Me.grd, sSorExp)
                End If
            End With
           
            ' When turnflag is "1" rows get fixed alternating colours here; otherwise the
            ' ItemDataBound handler adds mouse-over colouring instead.
            If thisstyle.turnflag = "1" Then
                Dim i As Integer = 0
                For i = 0 To grd.Items.Count - 1
                    If i Mod 2 = 0 Then
                        grd.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                    Else
                        grd.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                    End If
                Next
            End If
            ShowButton() '生成分页
            DeptButtonState()
            ' The first row becomes the default selection, and a selection left beyond the rows of
            ' a shorter page is reset to 0 so the button-state code never indexes past grd.Items.
            If Me.grd.SelectedIndex = -1 And Me.grd.Items.Count > 0 Then Me.grd.SelectedIndex = 0
            If Me.grd.SelectedIndex > (Me.grd.Items.Count - 1) Then Me.grd.SelectedIndex = 0
        Catch ex As XmlException
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
            Me.lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Me.lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
        Finally
            depts = Nothing
            home = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Cell 0 is narrowed to 40px and the hidden cells use display:none, so their text is still
    ''' rendered for the row's client script to read.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        e.Item.Cells(0).Width = Unit.Parse("40px")
        e.Item.Cells(Enum_DeptCol.Col_isOuter).Style.Add("display", "none")
        e.Item.Cells(Enum_DeptCol.Col_deptId).Style.Add("display", "none")
        ' setRow receives the one-based row position plus the selected and normal colours; the
        ' button handlers later send back a zero-based row index in hidCurruntRow.
        e.Item.Attributes.Add("onclick", "setRow(" & (e.Item.ItemIndex + 1) & ",'" & thisstyle.thselBgColor & "','" & thisstyle.thoutColor & "')")
        e.Item.Style.Add("cursor", "pointer")
        If thisstyle.turnflag = "1" Then
        Else
            publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
        End If
        ' DataItem is Nothing for header, footer and pager rows; only those get the header font
        ' size and colour, including sort links, which are found by a case-insensitive compare of
        ' the control's type name.
        If e.Item.DataItem Is Nothing Then
            Dim i As Integer
            With e.Item
                For i = 0 To .Cells.Count - 1
                    With .Cells(i)
                        .Style.Add("font-size", thisstyle.thbgFontSize.ToString + "px")
                        .Style.Add("color", thisstyle.thbgFontColor)
                        If .Controls.Count > 0 Then
                            If String.Compare(.Controls(0).GetType.Name, "linkbutton", True) = 0 Or String.Compare(.Controls(0).GetType.Name, "datagridlinkbutton", True) = 0 Then
                                TryCast(.Controls(0), LinkButton).Style.Add("font-size", thisstyle.thbgFontSize.ToString + "px")
                                TryCast(.Controls(0), LinkButton).Style.Add("color", thisstyle.thbgFontColor)
                            ElseIf String.Compare(.Controls(0).GetType.Name, "HyperLink", True) = 0 Then
                                TryCast(.Controls(0), HyperLink).Style.Add("font-size", thisstyle.thbgFontSize.ToString + "px")
                                TryCast(.Controls(0), HyperLink).Style.Add("color", thisstyle.thbgFontColor)
                            End If
                        End If
                    End With
                Next
            End With
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' With no rows the property, admin and delete buttons are hidden; the outer-unit check that
    ''' follows still sets the admin button's display in both branches.
    ''' </summary>
    Private Sub DeptButtonState()
        If grd.Items.Count = 0 Then
            btnProp.Style.Add("display", "none")
            btnDeptAdmin.Style.Add("display", "none")
            btnDelete.Style.Add("display", "none")
        End If
        '输出单位不能设置管理员
        If hidIsOuter.Value <> "" AndAlso CBool(hidIsOuter.Value) Then
            btnDeptAdmin.Style.Add("display", "none")
        Else
            btnDeptAdmin.Style.Add("display", "")
        End If
    End Sub


    '生成用户列表
    Private Sub BuildGrdUsers(ByVal sCurPage As String, ByVal sSorExp As String)
        ' Reuses the department flow (table, page count, clamp, bind, colours, selection) with
        ' user columns and grid_users_itemDataBound.
        Dim idx As Integer
        Dim users As ESUsers = New ESUsers
        Dim row As DataRow
        Dim t As DataTable = New DataTable
        Try
            With t
                .Columns.Add(New DataColumn("id", GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00321"), GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00630"), GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00717"), GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00669"), GetType(String)))
                .Columns.Add(New DataColumn(mRm.GetString("S00456"), GetType(String)))
                .Columns.Add(New DataColumn("isAdmin", GetType(Integer)))
            End With
            Dim oUsers As ESUserRepo = New ESUserRepo()
            CType(oUsers, BOSet).Connect(thisConn.m_stateForEsCore3, "", "")

            ' Without a root department no lookup is made and the grid binds an empty table with
            ' one page.
            If Me.ViewState("rootDeptId") <> "" Then
                users = oUsers.GetList("", 0, -1, Me.ViewState("rootDeptId"), True, "", False, 0, False)
            End If
            For idx = 0 To users.Count - 1
                row = t.NewRow
                Dim user1 As ESUser = users.Item(idx)
                row(0) = user1.Id
                row(1) = user1.Name
                row(2) = user1.Login
                row(3) = user1.DeptName
                ' Built-in users get the localized marker text in this column; ButtonState,
                ' BuildGrdUsers and btnDelete_Click detect built-in users by comparing cell text
                ' with the same string.
                row(4) = IIf(user1.BuiltIn = True, mRm.GetString("S00491"), "")
                ' Locked takes precedence over disabled, so a user who is both shows only the
                ' locked text, which is the value ButtonState checks to show Unlock.
                row(5) = IIf(user1.Locked = True, mRm.GetString("S00295"), IIf(user1.AccState = CESEnum_AccState.disable, mRm.GetString("S01100"), ""))
                row(6) = IIf(user1.IsAdministrator, 1, 0)
                user1 = Nothing
                t.Rows.Add(row)
            Next

            Dim dvNames As DataView = New DataView(t)

            Dim dgridPageSize As Integer = thisstyle.pageSize
            lblRecordNum.Text = users.Count '显示记录数
            Me.ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / dgridPageSize)) '生成数据集的最大页面数
            If Me.ViewState("CurrentPageIndex") >= Me.ViewState("PageCount") Then Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1 '设置数据中最大页码为CurrentPageIndex
            If sCurPage >= Me.ViewState("PageCount") Then sCurPage = Me.ViewState("PageCount") - 1 '设置数据中最大页码为sCurPage
            With grd
                Call publicCls.DataStyleSet(grd, thisstyle)
                .CellPadding = 0
                .CellSpacing = 0
                .Width = Unit.Parse("98%")
                .DataSource = dvNames
                .PageSize = dgridPageSize
                .CurrentPageIndex = sCurPage
                AddHandler .ItemDataBound, AddressOf grid_users_itemDataBound '先自动排序再刷新
                If .AllowSorting = True Then
                    dvNames.Sort = sSorExp
                End If
                .DataBind()
                If .AllowSorting = True Then
                    Call publicCls.setGridHeaderText(Me.grd, sSorExp)
                End If
            End With
            If thisstyle.turnflag = "1" Then
                Dim i As Integer = 0
            
                For i = 0 To grd.Items.Count - 1
                    If i Mod 2 = 0 Then
                        grd.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                    Else
                        grd.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                    End If
                Next
            End If
            ShowButton()
            If Me.grd.SelectedIndex = -1 And Me.grd.Items.Count > 0 Then Me.grd.SelectedIndex = 0
            If Me.grd.SelectedIndex > (Me.grd.Items.Count - 1) Then Me.grd.SelectedIndex = 0
            ' Checks only the selected row, which the lines above force to 0 when nothing valid is
            ' selected.
            If Me.grd.Items.Count > 0 AndAlso grd.Items(grd.SelectedIndex).Cells(Enum_UserCol.Col_userBuiltIn).Text = mRm.GetString("S00491") Then btnDelete.Style.Add("display", "none")
            ButtonState()
        Catch ex As XmlException
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
            Me.lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Me.lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
        Finally
            users = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Registered users come from a recordset rather than entity objects, optionally filtered by
    ''' the search text saved by btnSearch, then bound like the other grids.
    ''' </summary>
    Private Function BuildGrdRegUsers(ByVal sCurPage As String, ByVal sSorExp As String)
        Dim users As ESUsers = New ESUsers
        Dim tmpDv As DataTable = New DataTable
        Try
            Dim state As CESEnum_UserRegState = CESEnum_UserRegState.esUserRegWaiting
            ' A non-numeric "s" makes Int32.Parse throw, which the general catch turns into an
            ' error and an empty page.
            If Not String.IsNullOrEmpty(Me.ViewState("s")) Then
                state = Int32.Parse(Me.ViewState("s"))
            End If
            Dim oUsers As ESUserRepo = New ESUserRepo()
            CType(oUsers, BOSet).Connect(thisConn.m_stateForEsCore3, "", "")
            ' Full administrators pass an empty department filter; anyone else is limited to their
            ' chargeDeptId.
            Dim rs As CLDBCommon.IESRecordset = oUsers.GetRs_reg(state, IIf(thisConn.m_stateForEsCore3.loginInfo.isAdmin, "", thisConn.m_stateForEsCore3.loginInfo.chargeDeptId))
            ' Err.Raise throws, so a missing recordset ends in the catch blocks with the
            ' repository's own error number and text.
            If rs Is Nothing Then
                Err.Raise(oUsers.ErrNumber, , oUsers.ErrDescription)
            End If

            tmpDv = TransData.TransRs(rs, "", Nothing, 0, 0)
            If Not String.IsNullOrEmpty(Me.ViewState("search")) Then
                Dim sfilter As String = Me.ViewState("search")
                ' LIKE wildcards and brackets are wrapped in brackets and quotes doubled so the
                ' text is matched literally by DataTable.Select, e.g. "50%" becomes "50[%]" and
                ' O'Neil becomes O''Neil.
                sfilter = System.Text.RegularExpressions.Regex.Replace(sfilter, "[\[\]\*%]", "[$0]").Replace("'", "''")
                Dim ss As String = ""
                For i As Integer = 0 To tmpDv.Columns.Count - 1
                    ' Columns 0 and 6 are left out of the search; every other column is OR-ed,
                    ' e.g. "colA like '%x%' or colB like '%x%'" after the trailing " or " is cut.
                    If i = 0 Or i = 6 Then Continue For
                    ss = ss & tmpDv.Columns(i).ColumnName & " like '%" & sfilter & "%' or "
                Next
                If (ss.EndsWith(" or ")) Then
                    ss = ss.Substring(0, ss.Length - 4)
                End If
                Dim rows As Object = tmpDv.Select(ss)
                ' Matching rows are copied into an empty clone with the same schema, and the clone
                ' replaces the full table so counts and paging reflect only the matches.
                Dim dt As DataTable = tmpDv.Clone
                For Each row As DataRow In rows
                    dt.Rows.Add(row.ItemArray)
                Next
                tmpDv.Dispose()
                tmpDv = dt
            End If
            Dim dvNames As DataView = New DataView(tmpDv)


            Dim dgridPageSize As Integer = thisstyle.pageSize

            lblRecordNum.Text = tmpDv.Rows.Count '显示记录数
            Me.ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / dgridPageSize)) '生成数据集的最大页面数
            If Me.ViewState("CurrentPageIndex") >= Me.ViewState("PageCount") Then Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1 '设置数据中最大页码为CurrentPageIndex
            If sCurPage >= Me.ViewState("PageCount") Then sCurPage = Me.ViewState("PageCount") - 1 '设置数据中最大页码为sCurPage
            With grd
                Call publicCls.DataStyleSet(grd, thisstyle)
                .CellPadding = 0
                .CellSpacing = 0
                .Width = Unit.Parse("98%")
                .DataSource = dvNames
                .PageSize = dgridPageSize
                .CurrentPageIndex = sCurPage
                AddHandler .ItemDataBound, AddressOf grid_users_itemDataBound '先自动排序再刷新
                If .AllowSorting = True Then
                    dvNames.Sort = sSorExp
                End If
                .DataBind()
                If .AllowSorting = True Then
                    Call publicCls.setGridHeaderText(Me.grd, sSorExp)
                End If
            End With
            ' For passed registrations the first grid column is hidden.
            If state = CESEnum_UserRegState.esUserRegPassed Then grd.Columns(0).Visible = False
            If thisstyle.turnflag = "1" Then
                Dim i As Integer = 0
            
                For i = 0 To grd.Items.Count - 1
                    If i Mod 2 = 0 Then
                        grd.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                    Else
                        grd.Items(i).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                    End If
                Next
            End If
            ShowButton()
            If Me.grd.SelectedIndex = -1 And Me.grd.Items.Count > 0 Then Me.grd.SelectedIndex = 0
            If Me.grd.SelectedIndex > (Me.grd.Items.Count - 1) Then Me.grd.SelectedIndex = 0
            ' The same built-in check as the user grid, reading cells by Enum_UserCol positions
            ' from the recordset's column layout.
            If Me.grd.Items.Count > 0 AndAlso grd.Items(grd.SelectedIndex).Cells(Enum_UserCol.Col_userBuiltIn).Text = mRm.GetString("S00491") Then btnDelete.Style.Add("display", "none")
            ButtonStateRegUser(state)
        Catch ex As XmlException
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
            Me.lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            Me.lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
        Finally
            users = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same layout work as grid_itemDataBound, with the id and isAdmin cells hidden but left in the
    ''' markup.
    ''' </summary>
    Private Sub grid_users_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        e.Item.Cells(0).Width = Unit.Parse("40px")
        e.Item.Cells(Enum_UserCol.Col_userId).Style.Add("display", "none")
        e.Item.Cells(Enum_UserCol.Col_isAdmin).Style.Add("display", "none")
        Dim strVar As String = "setRow(" & (e.Item.ItemIndex + 1) & ",'" & thisstyle.thselBgColor & "','" & thisstyle.thoutColor & "');"
        ' Clicking the logged-in user's own row also hides the delete button in the browser.
        If e.Item.Cells(Enum_UserCol.Col_userId).Text = CStr(thisConn.m_stateForEsCore3.loginInfo.userId) Then
            strVar = strVar & "document.getElementById('btnDelete').style.display='none';"
        End If
        e.Item.Attributes.Add("onclick", strVar)
        e.Item.Style.Add("cursor", "pointer")
        If thisstyle.turnflag = "1" Then
        Else
            Call publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
        End If
        If e.Item.DataItem Is Nothing Then
            Dim i As Integer
            With e.Item
                For i = 0 To .Cells.Count - 1
                    With .Cells(i)
                        .Style.Add("font-size", thisstyle.thbgFontSize.ToString + "px")
                        .Style.Add("color", thisstyle.thbgFontColor)
                        If .Controls.Count > 0 Then
                            If String.Compare(.Controls(0).GetType.Name, "linkbutton", True) = 0 Or String.Compare(.Controls(0).GetType.Name, "datagridlinkbutton", True) = 0 Then
                                TryCast(.Controls(0), LinkButton).Style.Add("font-size", thisstyle.thbgFontSize.ToString + "px")
                                TryCast(.Controls(0), LinkButton).Style.Add("color", thisstyle.thbgFontColor)
                            ElseIf String.Compare(.Controls(0).GetType.Name, "HyperLink", True) = 0 Then
                                TryCast(.Controls(0), HyperLink).Style.Add("font-size", thisstyle.thbgFontSize.ToString + "px")
                                TryCast(.Controls(0), HyperLink).Style.Add("color", thisstyle.thbgFontColor)
                            End If
                        End If
                    End With
                Next
            End With
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Verify is never offered in the plain user view; with no rows every row action is hidden and
    ''' the method returns before indexing grd.Items.
    ''' </summary>
    Private Sub ButtonState()
        btnVerify.Style.Add("display", "none")
        If grd.Items.Count = 0 Then
            btnProp.Style.Add("display", "none")
            btnDelete.Style.Add("display", "none")
            btnUnLock.Style.Add("display", "none")
            btnClearPwd.Style.Add("display", "none")
            btnHandOverJob.Style.Add("display", "none")
            btnHandOverDesign.Style.Add("display", "none")
            Exit Sub
        End If
        '删除按钮
        If grd.Items(grd.SelectedIndex).Cells(Enum_UserCol.Col_userBuiltIn).Text = mRm.GetString("S00491") OrElse (thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin AndAlso Not thisConn.m_stateForEsCore3.loginInfo.isAdmin AndAlso grd.Items(grd.SelectedIndex).Cells(Enum_UserCol.Col_isAdmin).Text = 1) Then
            btnDelete.Style.Add("display", "none")
        Else
            btnDelete.Style.Add("display", "")
        End If

        ' Unlock is shown only when the state cell holds the locked text written in BuildGrdUsers.
        If grd.Items(grd.SelectedIndex).Cells(Enum_UserCol.Col_userState).Text = mRm.GetString("S00295") Then
            btnUnLock.Style.Add("display", "")
        Else
            btnUnLock.Style.Add("display", "none")
        End If
        
        ' A department administrator who is not a full administrator cannot open properties, clear
        ' passwords or hand over work for an administrator row.
        If (thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin AndAlso Not thisConn.m_stateForEsCore3.loginInfo.isAdmin AndAlso grd.Items(grd.SelectedIndex).Cells(Enum_UserCol.Col_isAdmin).Text = 1) Then
            btnProp.Style.Add("display", "none")
            btnClearPwd.Style.Add("display", "none")
            btnHandOverJob.Style.Add("display", "none")
            btnHandOverDesign.Style.Add("display", "none")
        Else
            btnProp.Style.Add("display", "")
            btnClearPwd.Style.Add("display", "")
            btnHandOverJob.Style.Add("display", "")
            btnHandOverDesign.Style.Add("display", "")
        End If

    End Sub
    ''' <summary>
    ''' All row actions are hidden first and the search box shown; only Verify for waiting
    ''' registrations and Delete for rejected ones are turned back on.
    ''' </summary>
    Private Sub ButtonStateRegUser(state As CESEnum_UserRegState)
        btnNew.Style.Add("display", "none")
        btnProp.Style.Add("display", "none")
        btnUnLock.Style.Add("display", "none")
        btnClearPwd.Style.Add("display", "none")
        btnHandOverJob.Style.Add("display", "none")
        btnHandOverDesign.Style.Add("display", "none")
        btnDelete.Style.Add("display", "none")
        btnVerify.Style.Add("display", "none")
        searchbox.Style.Add("display", "")
        If state = CESEnum_UserRegState.esUserRegWaiting Then btnVerify.Style.Add("display", "")
        If state = CESEnum_UserRegState.esUserRegRejected Then btnDelete.Style.Add("display", "")
    End Sub
    ''' <summary>
    ''' Runs in two passes chosen by hidIsDel: when it is empty the selection is checked and handed
    ''' to the client through setDel, otherwise the delete itself is carried out.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim sel_Ids As String = Me.hidSelIds.Value
        Dim arObjs() As String
        Dim lpdeptNos As String
        Dim lpdeptIds As String
        Dim idx As Integer
        Dim retScript As String
        Dim retDeptIds As String
        Dim retDeptNos As String
        If Me.hidIsDel.Value = "" Then
            ' hidSelIds holds "no|id" pairs separated by commas, e.g. "7|A,9|B" gives lpdeptNos
            ' "7,9" and lpdeptIds "A,B"; Substring(1) drops the leading comma added by the loop.
            If sel_Ids <> "" Then
                Dim tmpAr() As String
                arObjs = Split(sel_Ids, ",")
                For idx = 0 To UBound(arObjs)
                    tmpAr = Split(arObjs(idx), "|")
                    lpdeptNos = lpdeptNos & "," & tmpAr(0)
                    lpdeptIds = lpdeptIds & "," & tmpAr(1)
                Next
                lpdeptNos = lpdeptNos.Substring(1)
                lpdeptIds = lpdeptIds.Substring(1)
            End If
            Dim strbuiltins As String
            If (Me.ViewState("t") = "user") And lpdeptNos <> "" Then
                Dim strdelNo As String
                Dim strdelId As String

                For i As Integer = 0 To grd.Items.Count - 1
                    ' Wrapping both sides in commas makes the match exact, so id 7 is found in
                    ' ",7,9," but not inside ",17,"; only rows on the current grid page can be
                    ' matched.
                    If InStr("," & lpdeptNos & ",", "," & grd.Items(i).Cells(Enum_UserCol.Col_userId).Text & ",") > 0 Then
                        ' Built-in users are pulled out by name for the client message; the rest
                        ' are rebuilt as the id list and the matching name list.
                        If grd.Items(i).Cells(Enum_UserCol.Col_userBuiltIn).Text = mRm.GetString("S00491") Then
                            strbuiltins = strbuiltins & "," & grd.Items(i).Cells(Enum_UserCol.Col_userName).Text
                        Else
                            strdelNo = strdelNo & "," & grd.Items(i).Cells(Enum_UserCol.Col_userId).Text
                            strdelId = strdelId & "," & grd.Items(i).Cells(Enum_UserCol.Col_userName).Text
                        End If
                    End If
                Next

                If strdelNo <> "" Then
                    lpdeptNos = strdelNo.Substring(1)
                    lpdeptIds = strdelId.Substring(1)
                Else
                    lpdeptNos = ""
                    lpdeptIds = ""
                End If
                If strbuiltins <> "" Then
                    strbuiltins = strbuiltins.Substring(1)
                End If
            End If
            ' Every value is JavaScript-string-encoded before being placed between quotes in the
            ' generated setDel call.
            Dim strScript As String = "setDel('" & System.Web.HttpUtility.JavaScriptStringEncode(lpdeptNos) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(lpdeptIds) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(strbuiltins) & "')"
            errWindow.innerScript(Me, strScript, "javascript", "del", True, 1)
            Exit Sub
        End If

        If Me.ViewState("t") = "dept" Then
            Try
                Dim oDepts As ESDeptRepo = New ESDeptRepo()
                CType(oDepts, BOSet).Connect(thisConn.m_stateForEsCore3, "", "")
                arObjs = sel_Ids.Split(","c)
                ' A single value goes through Delete, several through Delete_n, which returns
                ' retDeptIds; ids in sel_Ids that are not in retDeptIds are listed in an alert
                ' built from S01003.
                If arObjs.Length = 1 Then
                    If oDepts.Delete(sel_Ids, Nothing) = False Then
                        retScript = "alert('" & System.Web.HttpUtility.JavaScriptStringEncode(CType(oDepts, ESBaseObj).ErrDescription) & "');"
                        errWindow.innerScript(Me, retScript, "JavaScript", "showMsgClientScript", True, 0)
                    End If
                Else
                    If oDepts.Delete_n(sel_Ids, retDeptIds) = False Then
                        errWindow.errDebug(Me, CType(oDepts, ESBaseObj).ErrNumber, CType(oDepts, ESBaseObj).ErrDescription, True)
                    Else

                        retDeptNos = PubWeb.f_setMinus(sel_Ids, retDeptIds, ",")
                        If retDeptNos <> "" Then
                            retScript = "alert('" & System.Web.HttpUtility.JavaScriptStringEncode(PubWeb.rmFunc(mRm.GetString("S01003"), retDeptNos)) & "');"
                            errWindow.innerScript(Me, retScript, "JavaScript", "showMsgClientScript", True, 0)
                        End If
                    End If

                End If
            Catch ex As Exception
                errWindow.errDebug(Me, -3001, ex.Message, True)
            Finally
            End Try
            ' Whatever the outcome, the parent window is sent back to the department settings
            ' page.
            Dim strScript1 As String = "window.parent.location.href = '../sys/sysDeptsSet.aspx';"
            errWindow.innerScript(Me, strScript1, "JavaScript", "showMsgClientScript", True, 1)
        ElseIf Me.ViewState("t") = "user" OrElse Me.ViewState("t") = "reguser" Then
            Dim oUsers As ESUserRepo = New ESUserRepo

            Try
                CType(oUsers, BOSet).Connect(thisConn.m_stateForEsCore3, "", "")
                ' Users and registered users share the same bulk delete; failures are shown but
                ' the redirect below still runs.
                If oUsers.Delete_n(sel_Ids, retDeptIds, retDeptNos, True) = False Then
                    errWindow.errDebug(Me, CType(oUsers, ESBaseObj).ErrNumber, CType(oUsers, ESBaseObj).ErrDescription, True)
                End If
            Catch ex As Exception
                errWindow.errDebug(Me, -3001, ex.Message, True)
            Finally
            End Try
            ' Redirecting reloads the grid from the query string with page 0; the reg-user view
            ' only carries "t" and "s".
            Dim url = "sysShowGrd.aspx?t=" & Me.ViewState("t") & "&rootDeptId=" & Me.ViewState("rootDeptId") & "&rootDeptName=" & Server.UrlEncode(CStr(Me.ViewState("rootDeptName")))
            If Me.ViewState("t") = "reguser" Then
                url = "sysShowGrd.aspx?t=" & Me.ViewState("t") & "&s=" & Me.ViewState("s")
            End If
            ' Response.Redirect ends the response by default, so the hidSelIds reset below is only
            ' reached by the department path.
            Response.Redirect(url)
        End If
        Me.hidSelIds.Value = ""

    End Sub

    ''' <summary>
    ''' hidCurruntRow carries a zero-based index into the current page's grd.Items, which exist
    ''' because Page_Load rebuilt the grid before this handler.
    ''' </summary>
    Private Sub btnUnLock_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUnLock.Click
        Dim iRow As Integer
        If Me.hidCurruntRow.Value = "" Then iRow = 0 Else iRow = Me.hidCurruntRow.Value
        Me.grd.SelectedIndex = iRow
        Dim iId As Integer = 0
        iId = grd.Items(iRow).Cells(Enum_UserCol.Col_userId).Text
        ' The id comes from the hidden user-id cell; 0 or less skips the repository call but the
        ' row is still reselected and the grid refreshed.
        If iId > 0 Then
            Try
                Dim oUsers As ESUserRepo = New ESUserRepo()
                CType(oUsers, BOSet).Connect(thisConn.m_stateForEsCore3, "", "")
                If oUsers.UnlockUser(iId, "") = False Then
                    errWindow.errDebug(Me, CType(oUsers, ESBaseObj).ErrNumber, CType(oUsers, ESBaseObj).ErrDescription, True)
                Else
                    Dim info As String = mRm.GetString("S00718")
                    ' Response.Write puts the alert script ahead of the page markup.
                    Response.Write("<script type='text/javascript' language='javascript'>alert('" & info & "');</script>")
                End If
            Catch ex As Exception
                errWindow.errDebug(Me, -3001, ex.Message, True)
            Finally

            End Try
        End If
        Dim retScript As String
        ' setRow takes the one-based row, so iRow + 1 restores the selection the user made before
        ' the postback.
        retScript = "setRow('" & iRow + 1 & "','" & Me.thisstyle.thselBgColor & "','" & Me.thisstyle.thoutColor & "');"
        errWindow.innerScript(Me, retScript, "JavaScript", "showMsgClientScript", True, 1)
        ' The grid is rebuilt so the state column and the Unlock button reflect the new state at
        ' the same page and sort.
        If Me.ViewState("t") = "dept" Then
            Call BuildGrdDepts(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        ElseIf Me.ViewState("t") = "user" Then
            Call BuildGrdUsers(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        End If


    End Sub

    ''' <summary>
    ''' Same row lookup and id check as btnUnLock_Click, but the grid is not rebuilt afterwards.
    ''' </summary>
    Private Sub btnClearPwd_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles btnClearPwd.Click

        Dim iRow As Integer
        If Me.hidCurruntRow.Value = "" Then
            iRow = 0
        Else
            iRow = Me.hidCurruntRow.Value
        End If
        Me.grd.SelectedIndex = iRow
        Dim iId As Integer = 0
        Dim oUsers As ESUserRepo = New ESUserRepo()
        iId = Me.grd.Items(iRow).Cells(Enum_UserCol.Col_userId).Text
        If iId > 0 Then
            Try
                CType(oUsers, BOSet).Connect(thisConn.m_stateForEsCore3, "", "")
                If oUsers.ClearPwd(iId, "") = False Then
                    errWindow.errDebug(Me, CType(oUsers, ESBaseObj).ErrNumber, CType(oUsers, ESBaseObj).ErrDescription, True)
                Else
                    Dim tmpInfo As String = mRm.GetString("S00719")
                    Response.Write("<script type='text/javascript' language='javascript'>alert('" & tmpInfo & "');</script>")
                End If
            Catch ex As Exception
                errWindow.errDebug(Me, -3001, ex.Message, True)
            Finally
            End Try
        End If
        Dim retScript As String
        retScript = "setRow('" & iRow + 1 & "','" & Me.thisstyle.thselBgColor & "','" & Me.thisstyle.thoutColor & "');"
        errWindow.innerScript(Me, retScript, "JavaScript", "showMsgClientScript", True, 1)
    End Sub 

    ''' <summary>
    ''' The search text stays in ViewState, so Page_Load rebuilds on later postbacks keep applying
    ''' it until it is changed.
    ''' </summary>
    Private Sub btnSearch_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.ServerClick
        Me.ViewState("search") = txtSearch.Text
        Call BuildGrdRegUsers(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))


    End Sub
 
End Class
End Namespace
