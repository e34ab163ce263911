' Lists roles in a paged, sortable DataGrid and deletes selected roles over two postbacks. Every
' request reaches BuildGrd through Page_Load, using a page index and sort expression held in
' ViewState; the first request seeds them from request values. BuildGrd reloads all roles, clamps
' the page index, binds the grid, and then runs ShowButton and setState. The paging and sorting
' handlers change ViewState and call BuildGrd again. A delete click first emits a setDel script
' that leaves out built-in roles; only a second postback with hidisDel set performs the delete.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10
Public Class sysRolesSet
    Inherits ESBasePage

    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents btnNew As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnProp As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnDelete As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnRoleUser As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents grd As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblRecordNum As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnFirst As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblFirst As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnPre As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblPre As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnNext As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblNext As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnLast As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblLast As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCurPage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNum As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCurPage As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnGo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents refreshSelf As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents hidCurruntRow As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidSelIds As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidisDel As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    ''' <summary>
    ''' Taken from Session("GridStyleStructure") in Page_Load before any BuildGrd call; it supplies
    ''' the page size, the alternating and hover colours, and header font settings.
    ''' </summary>
    Public thisstyle As styleInfo

    ''' <summary>
    ''' 行列表
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum Enum_grdCol
        ''' <summary>
        ''' Values are DataTable column positions filled in BuildGrd; code reading rendered grid
        ''' cells adds 1, so grdCol_id (6) is read from cell 7, the cell grid_itemDataBound hides.
        ''' </summary>
        grdCol_Name = 0
        grdCol_BuildIn
        grdCol_desc
        grdCol_CreName
        grdCol_UpdName
        grdCol_UpdTime
        grdCol_id
    End Enum

    ''' <summary>
    ''' 显示翻页按钮
    ''' </summary>
    ''' <remarks></remarks>
    Sub ShowButton()
        ' CurrentPageIndex is zero-based, the label one-based; with index 0 of 3 pages,
        ' first/previous show as plain labels while next/last stay links.
        btnGo.Visible = True
        Me.lblCurPage.Text = Me.ViewState("CurrentPageIndex") + 1
        Me.lblPageNum.Text = Me.ViewState("PageCount")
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
        ' Compared as text; with a single page both this and the first-page test hold, so all four
        ' navigation links are hidden.
        If lblCurPage.Text = lblPageNum.Text Then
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


    ''' <summary>
    ''' 数据网格排序事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Sub dataGridSort(ByVal sender As Object, ByVal e As Web.UI.WebControls.DataGridSortCommandEventArgs)
        ' Clicking the same column again flips desc/asc, while a new column (or no prior sort)
        ' starts at desc; e.g. Name gives "Name  desc", Name again "Name  asc", then another
        ' column "X  desc".
        If Me.ViewState("sSortExpType") <> "" And Me.ViewState("sSortExp") = e.SortExpression Then
            If Me.ViewState("sSortExpType") = "desc" Then
                Me.ViewState("sSortExpType") = "asc"
            ElseIf Me.ViewState("sSortExpType") = "asc" Then
                Me.ViewState("sSortExpType") = "desc"
            End If
        Else
            Me.ViewState("sSortExpType") = "desc"
        End If
        Me.ViewState("sSortExp") = e.SortExpression
        ' Stored in sDgridSortExp so later paging and Go calls keep this order; the current page
        ' index is not reset by sorting.
        Dim sDgridSortExp As String = e.SortExpression & "  " & Me.ViewState("sSortExpType")
        Me.ViewState("sDgridSortExp") = sDgridSortExp
        BuildGrd(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
    End Sub


    ''' <summary>
    ''' 转到指定页事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' PageCount is only set by BuildGrd, so without it there is no range to clamp against and
        ' the grid is not rebound.
        If Me.ViewState("PageCount") Is Nothing Then
            txtCurPage.Text = ""
            Exit Sub
        End If
        ' Non-numeric input becomes page 1 and numeric input is clamped to 1..PageCount; e.g. "9"
        ' with 4 pages becomes 4, stored as index 3.
        If Not IsNumeric(txtCurPage.Text) Then txtCurPage.Text = 1
        If CDbl(txtCurPage.Text) > Me.ViewState("PageCount") Then
            txtCurPage.Text = Me.ViewState("PageCount")
        ElseIf CDbl(txtCurPage.Text) < 1 Then
            txtCurPage.Text = 1
        End If
        Me.ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
        BuildGrd(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
    End Sub


    ''' <summary>
    ''' 翻页事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' Previous/next work from the page number ShowButton last wrote to lblCurPage; ShowButton
        ' hides these links at the ends, and BuildGrd pulls back any index at or beyond PageCount.
        Dim arg As Object = e.CommandArgument
        If arg = "first" Then
            lblCurPage.Text = 1
        ElseIf arg = "pre" Then
            lblCurPage.Text = CDbl(lblCurPage.Text) - 1
        ElseIf arg = "next" Then
            lblCurPage.Text = CDbl(lblCurPage.Text) + 1
        ElseIf arg = "last" Then
            lblCurPage.Text = Me.ViewState("PageCount")
        End If
        Me.ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1
        BuildGrd(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
    End Sub

    ''' <summary>
    ''' 页面加载函数
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '若检查不到会话则马上返回不再往下执行,并提示.
        If Session("conn") Is Nothing Then
            ' Without a "conn" session entry the page reports error 3859 and stops before building
            ' the grid.
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        End If
        ' Page data-binding expressions are evaluated only when the resource object mRm exists.
        If Not mRm Is Nothing Then Me.Page.DataBind()

        thisstyle = Session("GridStyleStructure")
        ' On postbacks Load rebuilds from ViewState before event handlers run; handlers that
        ' change the page or sort then call BuildGrd a second time.
        If IsPostBack = False Then
            '翻页的时候，返回到第一页(CurrentPageIndex=0)
            If Not (Request("sSendDgridCurPage") = "") And Not (Request("sSendDgridCurPage") = "undefined") Then
                ' Kept as a trimmed string; BuildGrd's comparisons and CInt convert it later.
                Me.ViewState("CurrentPageIndex") = Request("sSendDgridCurPage").Trim
            Else
                Me.ViewState("CurrentPageIndex") = 0
            End If

            If Not (Request("sSendDgridSortExp") = "") And Not (Request("sSendDgridSortExp") = "undefined") Then
                Me.ViewState("sDgridSortExp") = Request("sSendDgridSortExp").Trim
            Else
                Me.ViewState("sDgridSortExp") = ""
            End If

            BuildGrd(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        Else
            BuildGrd(Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        End If

    End Sub

    ''' <summary>
    ''' 构造DataGrid。
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BuildGrd(ByVal sCurPage As String, ByVal sSorExp As String)
        Dim i As Integer
        Dim oRole As ESRole
        Dim oRoles As ESRoles
        Dim oRoleRepo As ESRoleRepo
        Dim oRow As DataRow

        ' A fresh table is built from all roles on every call; the DataGrid pages over the full
        ' DataView rather than fetching one page.
        Dim dt = New DataTable

        oRoles = New ESRoles
        oRoleRepo = New ESRoleRepo
        Try
            With dt
                .Columns.Add(New DataColumn(mRm.GetString("S00664"), GetType(String)))  '名称
                .Columns.Add(New DataColumn(mRm.GetString("S00669"), GetType(String)))  '类型
                .Columns.Add(New DataColumn(mRm.GetString("S00091"), GetType(String)))  '描述
                .Columns.Add(New DataColumn(mRm.GetString("S00670"), GetType(String)))  '创建者
                .Columns.Add(New DataColumn(mRm.GetString("S00671"), GetType(String)))  '修改者
                .Columns.Add(New DataColumn(mRm.GetString("S00648"), GetType(String)))  '修改时间
                .Columns.Add(New DataColumn("id", GetType(String)))
            End With
            ' If GetList returns Nothing the repository error is shown and the method exits inside
            ' Try, so nothing is bound and ShowButton and setState are skipped.
            oRoleRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            oRoles = oRoleRepo.GetList(False, "", True, True)
            If oRoles Is Nothing Then
                errWindow.errDebug(Me, oRoleRepo.ErrNumber, oRoleRepo.ErrDescription, True)
                Exit Sub
            End If
            For i = 0 To oRoles.Count - 1
                oRole = oRoles.Item(i)
                oRow = dt.NewRow
                oRow(Enum_grdCol.grdCol_Name) = oRole.Name
                ' The type column holds resource text, not a Boolean; setState and btnDelete_Click
                ' detect built-in roles by comparing cell text with S00491, so all three must use
                ' the same resource.
                oRow(Enum_grdCol.grdCol_BuildIn) = IIf(oRole.BuiltIn, mRm.GetString("S00491"), mRm.GetString("S00492"))
                oRow(Enum_grdCol.grdCol_desc) = oRole.Description
                oRow(Enum_grdCol.grdCol_CreName) = oRole.CreUName
                oRow(Enum_grdCol.grdCol_UpdName) = oRole.UpdUName
                oRow(Enum_grdCol.grdCol_UpdTime) = oRole.UpdTime
                oRow(Enum_grdCol.grdCol_id) = oRole.Id
                dt.Rows.Add(oRow)
                oRole = Nothing
            Next

            Dim dv As DataView
            dv = New DataView(dt)
            Dim pageS As Integer
            pageS = thisstyle.pageSize

            lblRecordNum.Text = oRoles.Count
            ' Page count is the ceiling of rows over page size, at least 1; e.g. 23 roles at size
            ' 10 give 3 pages, and 0 roles give 1.
            Me.ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / pageS))
            ' Both the stored index and the parameter are clamped, so after deletes shrink 3 pages
            ' to 2 an index of 2 becomes 1 and DataBind gets an index in range.
            If Me.ViewState("CurrentPageIndex") >= Me.ViewState("PageCount") Then
                Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1
            End If
            If sCurPage >= Me.ViewState("PageCount") Then
                sCurPage = Me.ViewState("PageCount") - 1
            End If

            With grd
                publicCls.DataStyleSet(grd, thisstyle)

                .Width = Unit.Parse("98%")
                .DataSource = dv
                .PageSize = pageS
                .CurrentPageIndex = CInt(sCurPage)
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                If .AllowSorting Then
                    ' The sort is set on the view before DataBind, so the page shown is cut from
                    ' the sorted rows.
                    dv.Sort = sSorExp
                End If
                .DataBind()
            End With
        Catch mXmlException As XmlException
            ' On any failure the state is reset to one empty page and the navigation refreshed;
            ' execution then continues below the Try.
            errWindow.errDebug(Me, mXmlException.LineNumber, mXmlException.Message, True)
            lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
        Catch e As Exception
            errWindow.errDebug(Me, -3001, e.Message, True)
            lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
        Finally
            oRoles = Nothing
        End Try

        '交换datagrid的背景色（加个开关）
        If thisstyle.turnflag = "1" Then
            Dim count As Integer
            Dim j As Integer
            count = grd.Items.Count
            For j = 0 To count - 1 Step 1
                If j Mod 2 = 0 Then
                    grd.Items(j).BackColor = Drawing.Color.FromName(thisstyle.turnColor1)
                Else
                    grd.Items(j).BackColor = Drawing.Color.FromName(thisstyle.turnColor2)
                End If
            Next
        End If

        ShowButton()
        ' Selection defaults to the first row when rows exist; if the old selection is past this
        ' page's rows, Math.Min(0, count - 1) gives 0, or -1 on an empty page, clearing it.
        If (grd.SelectedIndex = -1 And grd.Items.Count > 0) Then
            grd.SelectedIndex = 0
        End If
        If (grd.SelectedIndex > grd.Items.Count - 1) Then
            grd.SelectedIndex = Math.Min(0, grd.Items.Count - 1)
        End If
        setState()
    End Sub

    ''' <summary>
    ''' 设定状态
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setState()
        ' Buttons are toggled through CSS display so they still render; a built-in role hides
        ' delete, and a role named "Everyone" hides the role-user button.
        If (grd.SelectedIndex >= 0) Then
            btnProp.Style.Add("display", "")
            btnNew.Style.Add("display", "")
            If (grd.Items(grd.SelectedIndex).Cells(Enum_grdCol.grdCol_BuildIn + 1).Text = mRm.GetString("S00491")) Then
                btnDelete.Style.Add("display", "none")
            Else
                btnDelete.Style.Add("display", "")
            End If
            If (grd.Items(grd.SelectedIndex).Cells(Enum_grdCol.grdCol_Name + 1).Text = "Everyone") Then
                btnRoleUser.Style.Add("display", "none")
            Else
                btnRoleUser.Style.Add("display", "")
            End If
        End If

        '部门权限管理员只有有限权限
        If thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin = True AndAlso thisConn.m_stateForEsCore3.loginInfo.isAdmin = False Then
            btnNew.Visible = False
            btnProp.Visible = False
            btnDelete.Visible = False
            btnRoleUser.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Runs for each item as the grid binds, header rows included; cell 7 holds the id and is
    ''' hidden with CSS, so its text stays readable on the server in btnDelete_Click.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        '最后一个单元设隐藏
        e.Item.Cells(7).Style.Add("display", "none")
        e.Item.Style.Add("cursor", "pointer")

        ' Only full admins get the setRow click handler, passing the one-based row number; a
        ' header (ItemIndex -1) would pass 0.
        If thisConn.m_stateForEsCore3.loginInfo.isAdmin Then e.Item.Attributes.Add("onclick", "setRow(" & (e.Item.ItemIndex + 1) & ",'" & thisstyle.thselBgColor & "','" & thisstyle.thoutColor & "')")
        e.Item.Cells(0).Width = Unit.Parse("40px")

        '部门管理员只有查看权限，其他用户只有编辑权限
        Dim k As Integer
        ' For department admins who are not full admins, a checkbox found as the second control of
        ' a cell is disabled; the Count > 1 check keeps Controls(1) in range.
        For k = 0 To e.Item.Cells.Count - 1
            If e.Item.Cells(k).Controls.Count > 0 AndAlso thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin AndAlso thisConn.m_stateForEsCore3.loginInfo.isAdmin = False Then
                If e.Item.Cells(k).Controls.Count > 1 AndAlso String.Compare(e.Item.Cells(k).Controls(1).GetType().Name, "HtmlInputCheckBox", True) = 0 Then
                    CType(e.Item.Cells(k).Controls(1), HtmlInputCheckBox).Disabled = True
                End If
            End If
        Next

        '交换datagrid的背景色（加个开关）
        If thisstyle.turnflag = "1" Then

        Else
            publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
        End If


        '设置第0行的背景色和字体色（因为好像不自动执行）
        If e.Item.DataItem Is Nothing Then

            Dim maxCol = e.Item.Cells.Count() - 1
            For k = 0 To maxCol
                e.Item.Cells(k).Style.Add("font-size", thisstyle.thbgFontSize.ToString + "px")
                e.Item.Cells(k).Style.Add("color", thisstyle.thbgFontColor)
                If (e.Item.Cells(k).Controls.Count > 0) Then
                    If String.Compare(e.Item.Cells(k).Controls(0).GetType().Name, "linkbutton", True) = 0 Or String.Compare(e.Item.Cells(k).Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                        TryCast(e.Item.Cells(k).Controls(0), LinkButton).Style.Add("font-size", thisstyle.thbgFontSize.ToString + "px")
                        TryCast(e.Item.Cells(k).Controls(0), LinkButton).Style.Add("color", thisstyle.thbgFontColor)
                    ElseIf String.Compare(e.Item.Cells(k).Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                        TryCast(e.Item.Cells(k).Controls(0), HyperLink).Style.Add("font-size", thisstyle.thbgFontSize.ToString + "px")
                        TryCast(e.Item.Cells(k).Controls(0), HyperLink).Style.Add("color", thisstyle.thbgFontColor)
                    End If
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' 删除记录。
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim sSelIds As String
        Dim sRoleIds As String
        Dim sRoleNames As String
        Dim sDelRoleIds As String
        Dim sDelRoleNames As String
        Dim arrSel() As String
        Dim arrPart() As String
        Dim i As Integer
        Dim sScript As String
        Dim sNotDeletedKeys As String
        Dim oRole As ESRole
        Dim oRoleRepo As ESRoleRepo

        ' In the first phase hidSelIds holds comma-separated "id|name" pairs; in the second it is
        ' treated as comma-separated ids only.
        sSelIds = hidSelIds.Value
        sNotDeletedKeys = ""
        oRole = New ESRole
        oRoleRepo = New ESRoleRepo
        sDelRoleIds = ""
        sDelRoleNames = ""

        If hidisDel.Value = "" Then
            If (Not sSelIds = "") Then


                arrSel = Split(sSelIds, ",")
                For i = 0 To UBound(arrSel)
                    ' Each entry must contain "|", otherwise arrPart(1) is out of range; e.g.
                    ' "5|Sales,7|Admin" yields ids "5,7" and names "Sales,Admin".
                    arrPart = Split(arrSel(i), "|")
                    sDelRoleIds = sDelRoleIds & "," & arrPart(0)
                    sDelRoleNames = sDelRoleNames & "," & arrPart(1)
                Next
                ' Removes the leading comma left by the concatenation loop.
                sDelRoleIds = sDelRoleIds.Substring(1)
                sDelRoleNames = sDelRoleNames.Substring(1)
            End If

            '弹出确认删除对话框.
            sRoleIds = ""
            sRoleNames = ""
            Dim sTmpRoleName As String
            sTmpRoleName = ""
            ' Only rows on the current grid page are checked, so selected ids not on this page are
            ' dropped from the lists.
            If (Not sDelRoleIds = "") Then '先对要删除的记录进行遍历
                For i = 0 To grd.Items.Count - 1
                    ' Both sides are wrapped in commas so an id matches whole: ",5,7," contains
                    ' ",5," but not ",15,".
                    If InStr("," & sDelRoleIds & ",", "," & grd.Items(i).Cells(Enum_grdCol.grdCol_id + 1).Text & ",") > 0 Then
                        ' Built-in rows are gathered by name into sTmpRoleName and left out of the
                        ' ids to delete.
                        If (grd.Items(i).Cells(Enum_grdCol.grdCol_BuildIn + 1).Text = mRm.GetString("S00491")) Then

                            sTmpRoleName = sTmpRoleName & "," & grd.Items(i).Cells(Enum_grdCol.grdCol_Name + 1).Text

                        Else
                            sRoleIds = sRoleIds & "," & grd.Items(i).Cells(Enum_grdCol.grdCol_id + 1).Text
                            sRoleNames = sRoleNames & "," & grd.Items(i).Cells(Enum_grdCol.grdCol_Name + 1).Text
                        End If
                    End If
                Next
                ' If every selected role was built-in, the id and name lists end up empty.
                If sRoleIds <> "" Then
                    sDelRoleIds = sRoleIds.Substring(1)
                    sDelRoleNames = sRoleNames.Substring(1)
                Else
                    sDelRoleIds = ""
                    sDelRoleNames = ""
                End If
                If sTmpRoleName <> "" Then sTmpRoleName = sTmpRoleName.Substring(1)

            End If
            ' The three lists are JavaScript-encoded and passed to the client setDel function;
            ' deletion happens only when a later postback arrives with hidisDel set.
            sScript = "setDel('" & HttpUtility.JavaScriptStringEncode(sDelRoleIds) & "','" & HttpUtility.JavaScriptStringEncode(sDelRoleNames) & "','" & HttpUtility.JavaScriptStringEncode(sTmpRoleName) & "')"
            errWindow.innerScript(Me, sScript, "javascript", "del", True, 1)
        Else
            If (Not sSelIds = "") Then
                Try
                    oRoleRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                    Dim sIds() As String = sSelIds.Split(",")
                    ' A single id goes to Delete, and its failure is shown as an alert; several
                    ' ids go to Delete_n, which reports keys it did not delete through
                    ' sNotDeletedKeys.
                    If sIds.Length = 1 Then
                        If Not (oRoleRepo.Delete(CInt(sSelIds), Nothing)) Then
                            sScript = "alert('" & oRoleRepo.ErrDescription & "');"
                            errWindow.innerScript(Me, sScript, "JavaScript", "showMsgClientScript", True, 0)
                            Exit Try
                        End If
                    Else
                        If Not (oRoleRepo.Delete_n(sSelIds, sNotDeletedKeys)) Then
                            errWindow.errDebug(Me, oRoleRepo.ErrNumber, oRoleRepo.ErrDescription, True)
                            Exit Try
                        Else
                            ' A non-empty f_setMinus result of the selected and not-deleted keys
                            ' is shown through the S01032 message.
                            Dim strError As String = f_setMinus(sSelIds, sNotDeletedKeys, ",")
                            If strError <> "" Then
                                sScript = "alert('" & rmFunc(mRm.GetString("S01032"), strError) & "');"
                                errWindow.innerScript(Me, sScript, "JavaScript", "showMsgClientScript", True, 0)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    errWindow.errDebug(Me, -3001, ex.Message, True)
                Finally
                    oRole = Nothing
                End Try
            End If
            ' Clearing both hidden fields makes the next delete click start again at the
            ' confirmation phase.
            hidSelIds.Value = ""
            hidisDel.Value = ""
            ' Load already built the grid before this handler ran, so calling Page_Load again
            ' rebuilds it without the deleted roles.
            Page_Load(Me, e)

        End If
    End Sub

End Class
End Namespace
