' Lists the current user's work items in the "doing" state in a paged, sortable DataGrid and calls
' CheckIn on one row or on each ticked row. Page_Load checks the session connection and, on first
' load, resets paging and sort state before calling setDbGrid. The sort, pager and go-to handlers
' change ViewState and call setDbGrid again, which fetches one page and hands it to showGrid for
' building, binding, styling and sizing. ViewState holds CurrentPageIndex (zero-based), PageCount,
' sortdbGrid1 and thisColIndex across postbacks, and varrayList gathers per-row widths during
' binding for the width calculation.
Option Strict Off
Option Explicit On
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports CLDBCommon
Imports System.Xml
Imports ESCal3.WorkItemCalClass

Namespace ESWeb10.ESWeb10
Partial Class Appfunc_Doing
    Inherits ESBasePage
    Dim aepUrl As String

    '''<summary>
    '''排序字段
    ''' </summary>
    Dim msOrdByFld As String = ""
    ''' <summary>
    ''' Filled together with msOrdByFld by getOrderInfo from the stored sort string, then passed to
    ''' GetList as the sort direction.
    ''' </summary>
    Dim miOrdBy As Long = 0
    ''' <summary>
    ''' Byte count of each bound row's cell text, added in grid_itemDataBound; showGrid uses the
    ''' largest entry to size the grid.
    ''' </summary>
    Dim varrayList As New List(Of Integer)
    Public thisstyle As inc.styleInfo
    ''' <summary>
    ''' Passed to GetHiddenColsNew in showGrid and kept in ViewState, so Init and ItemCommand can
    ''' restore it on postback to locate id columns.
    ''' </summary>
    Dim thisColIndex As colIndex
    ''' <summary>
    ''' 显示转页按钮
    ''' </summary>
    ''' <remarks></remarks>
    Sub ShowButton()

        btnGo.Visible = True
        ' CurrentPageIndex is zero-based, so the label shows it plus one.
        lblCurPage.Text = ViewState("CurrentPageIndex") + 1
        lblPageNum.Text = CStr(ViewState("PageCount"))

        ' On page 1, plain labels replace the first and previous buttons, so PageChange never goes
        ' below page 1.
        If CDbl(lblCurPage.Text) = 1 Then  '如果是第一页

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
        ' Compared as text; with a single page, e.g. "1" = "1", both sets of buttons are hidden.
        If lblCurPage.Text = lblPageNum.Text Then  '如果是最后一页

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
    Sub dataGridSort(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs) Handles dbGrid1.SortCommand
        Dim ordStr As String
        Dim fldstr As String

        ' No direction suffix, such as the empty value after first load, starts the new column
        ' ascending.
        If (txtSortField.Value.ToLower.IndexOf(" desc") = -1) And (txtSortField.Value.ToLower.IndexOf(" asc") = -1) Then 'if already desc then asc
            ordStr = " asc"
        Else
            ' Takes the field name before the first space, e.g. "wiName desc" gives "wiName".
            fldstr = txtSortField.Value.Substring(0, txtSortField.Value.IndexOf(" "))
            ' Clicking the same column again flips the direction: asc becomes desc and desc
            ' becomes asc.
            If fldstr = e.SortExpression Then
                If txtSortField.Value.ToLower.IndexOf(" asc") = -1 Then
                    ordStr = " asc"
                Else
                    ordStr = " desc"
                End If
            Else
                ' A different column always starts ascending.
                ordStr = " asc"
            End If
        End If
        txtSortField.Value = e.SortExpression & ordStr
        ' setDbGrid reads the sort only from ViewState, so it must be saved before the refresh.
        Me.ViewState("sortdbGrid1") = txtSortField.Value
        setDbGrid()
    End Sub


    ''' <summary>
    ''' 转页文本框
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click

        ' Non-numeric input falls back to page 1.
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If

        ' Clamps the requested page to 1..PageCount, e.g. 9 with PageCount 4 becomes 4.
        If txtCurPage.Text > ViewState("PageCount") Then
            txtCurPage.Text = ViewState("PageCount")
        ElseIf txtCurPage.Text < 1 Then
            txtCurPage.Text = 1
        End If

        ' Converts the one-based page number to the zero-based index used by setDbGrid.
        ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
        setDbGrid()
    End Sub


    ''' <summary>
    '''  翻转页，按第一页，最后一页等 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)

        ' Expects "first", "pre", "next" or "last"; with Option Strict Off the label text is
        ' converted implicitly, e.g. "3" - 1 gives 2.
        Dim targetm As String = e.CommandArgument.ToString()

        If targetm = "first" Then
            lblCurPage.Text = 1
        ElseIf targetm = "pre" Then
            lblCurPage.Text = lblCurPage.Text - 1
        ElseIf targetm = "next" Then
            lblCurPage.Text = lblCurPage.Text + 1
        ElseIf targetm = "last" Then
            lblCurPage.Text = ViewState("PageCount")

        End If

        ' Bounds rely on ShowButton hiding buttons that would step past the first or last page.
        ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1

        setDbGrid()
    End Sub

    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        ' Restores column positions before any postback event handler runs.
        If (Not Me.ViewState("thisColIndex") Is Nothing) Then
            Me.thisColIndex = CType(Me.ViewState("thisColIndex"), colIndex)
        End If
    End Sub

    Protected Sub Page_Load1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        aepUrl = "../Appfunc/Doing.aspx"  '定位此页面在客户端的路径


        ' Without a session connection, reports the error and stops; the page is bound only when
        ' mRm exists.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, If(mRm Is Nothing, "", mRm.GetString("S00272")), True)
            If Not mRm Is Nothing Then
                Me.Page.DataBind()
            End If
            Return
        End If


        ' The grid style comes from session on every request; showGrid and the row binding handler
        ' depend on it.
        thisstyle = CType(Session("GridStyleStructure"), inc.styleInfo)
        '第一次进入页面时，绑定grid
        If Not IsPostBack Then
            If Not mRm Is Nothing Then
                Me.Page.DataBind()
            End If
            ' First load starts at page 1 with no sort.
            ViewState("CurrentPageIndex") = 0   '当前页默认是第一页
            Me.ViewState("sortdbGrid1") = ""
            setDbGrid()
        End If
    End Sub
    Sub setDbGrid()

        Dim rs As IESRecordset
        Dim dbGridWkId As New cWorkItemRepo
        Dim cnt As Integer
        Dim pgSize As Integer
        Dim cols As String
        Dim sSortFld As String = CStr(ViewState("sortdbGrid1"))

        ' Splits the stored sort string into the field and direction passed to GetList.
        publicCls.getOrderInfo(sSortFld, msOrdByFld, miOrdBy)

        pgSize = thisstyle.pageSize   '获取页尺寸
        cols = ESVbPub.GetShowField(Me, thisConn, "workings")

        dbGridWkId.Connect(thisConn.m_stateForEsCore3, "", "")
        ' Requests one page (CurrentPageIndex + 1, one-based) of the user's items in the
        ' wimayDoing state, with the columns configured for "workings".
        rs = dbGridWkId.GetList(thisConn.m_stateForEsCore3.loginInfo.userId, CESEnum_wiState.wimayDoing, cnt, msOrdByFld, _
                                      pgSize, ViewState("CurrentPageIndex") + 1, cols, miOrdBy, "",
                                    "", thisConn.replacerId, Session("bannerId"), "", Nothing)

        ' On a repository error the grid is left as it was.
        If dbGridWkId.ErrNumber <> 0 Then
            errWindow.errDebug(Me, dbGridWkId.ErrNumber + vbObjectError, dbGridWkId.ErrDescription, True)
            Return
        End If

        If Not rs.eof Then  '如果表不为空，就设置grid
            If dbGrid1.Visible = False Then
                dbGrid1.Visible = True
            End If

            If cnt = 0 Then
                cnt = rs.rowCount
            End If
            showGrid(dbGrid1, rs)
            Return
        End If

        '空表时的设置
        dbGrid1.Visible = False
        lblRecordNum.Text = 0
        ViewState("PageCount") = 1
        ViewState("CurrentPageIndex") = 0
        ShowButton()

    End Sub

    Private Sub showGrid(ByVal g As DataGrid, ByRef rs As IESRecordset)

        Dim i, j, k As Integer
        Dim sCol As String = ""
        Dim argName As String
        Dim dw As DataView
        Dim pgSize As Integer

        If rs.eof Then Return

        Try
            ' Returns the hidden-column list and sets k, which is read below as the total record
            ' count.
            sCol = ESVbPub.GetHiddenColsNew(rs, thisColIndex, "", True, k) 'hidden columns

            Me.ViewState("thisColIndex") = Me.thisColIndex

            Dim dt As New DataTable()

            '绑定列结构，即gridView的行结构
            For i = 0 To rs.fieldCount - 1
                argName = rs.fieldName(i)
                dt.Columns.Add(argName)
                dt.Columns(dt.Columns.Count - 1).AllowDBNull = True

                If rs.fieldType(i) = ESDataTypes.ESTypeDate Then  '绑定列类型
                    dt.Columns(dt.Columns.Count - 1).DataType = Type.GetType("System.DateTime")
                End If

            Next

            pgSize = CInt(thisstyle.pageSize) '获取页尺寸

            lblRecordNum.Text = k '记录数
            'init session pageCount
            Me.ViewState("PageCount") = System.Math.Max(1.0, System.Math.Ceiling(CDbl(lblRecordNum.Text) / pgSize))

            ' Pulls the index back to the last page when it has shrunk, e.g. index 3 with
            ' PageCount 3 becomes 2.
            If Me.ViewState("CurrentPageIndex") + 1 > Me.ViewState("PageCount") Then
                Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1
            End If

            Dim dr As DataRow
            Dim ob As Object
            i = 0
            ' Copies each remaining row, turning Nothing values into DBNull.
            While Not rs.eof
                dr = dt.NewRow()
                For j = 0 To rs.fieldCount - 1
                    ob = IIf(rs.fields(j) Is Nothing, System.DBNull.Value, rs.fields(j))
                    dr(j) = ob
                Next

                dt.Rows.Add(dr)

                rs.MoveNext()
                i = i + 1
            End While

            dw = New DataView(dt)
            With g
                ' Column 1 is treated as a ButtonColumn and gets its caption from resources.
                CType(.Columns(1), ButtonColumn).Text = mRm.GetString("S00186")   '修改
                publicCls.DataStyleSet(g, thisstyle) '设置样式
                .DataSource = dw
                ' The handler styles each row and records its width in varrayList during the
                ' DataBind below.
                AddHandler .ItemDataBound, AddressOf Me.grid_itemDataBound ' bind dataview data to grid.
                .PageSize = pgSize

                .DataBind()

                ' Style value 1 gives a fixed 96% width; otherwise the width is derived from the
                ' longest row.
                If thisstyle.setHWeight = CDbl("1") Then
                    .Width = System.Web.UI.WebControls.Unit.Parse("96%") '设置表格的宽度
                Else

                    Dim maxLengh As Integer = 0
                    Dim contentWidth, titleWidth As Integer
                    For j = 0 To varrayList.Count - 1
                        If varrayList(j) > maxLengh Then
                            maxLengh = varrayList(j)
                        End If
                    Next

                    ' Width is the longest row's byte count times font size minus one, the larger
                    ' of header and content, e.g. 120 bytes with fonts 12 and 10 gives 1320
                    ' against 1080, so 1320 pixels.
                    titleWidth = maxLengh * (Val(thisstyle.thbgFontSize) - 1)
                    contentWidth = maxLengh * (Val(thisstyle.HbgFontSize) - 1)
                    If titleWidth > contentWidth Then
                        .Width = System.Web.UI.WebControls.Unit.Parse(titleWidth.ToString())
                    Else
                        .Width = System.Web.UI.WebControls.Unit.Parse(contentWidth.ToString())
                    End If
                End If



                '这个设置对action表示升序asc或降序desc是必须的
                If .AllowSorting Then publicCls.setGridHeaderText(g, ViewState("sortdbGrid1"))
                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;" & "border-top:1px #666 solid;border-right:1px #666 solid;" & "border-left:1px #666 solid")
            End With
        Catch Excep As XmlException
            ' An XML error reports its line number as the error code; like any other failure, it
            ' resets paging to a single page.
            errWindow.errDebug(Me, Excep.LineNumber, Excep.Message, True)
            '空表时的设置
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Return
        Catch ex As Exception
            errWindow.errDebug(Me, -491, ex.Message, True)
            '空表时的设置
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Return
        End Try

        '显示转页按钮
        If thisstyle.turnflag = CDbl("1") Then
            ' With alternating colors on, even-index rows get turnColor1 and odd ones turnColor2.
            Dim count As Integer = g.Items.Count
            For j = 0 To count - 1
                If (j Mod 2 = 0) Then
                    g.Items(j).BackColor = Color.FromName(thisstyle.turnColor1)
                Else
                    g.Items(j).BackColor = Color.FromName(thisstyle.turnColor2)
                End If
            Next
        End If
        ShowButton()

        ' Keeps a valid selection: selects the first row when none is selected or the index is
        ' past the end.
        If g.SelectedIndex = -1 And g.Items.Count > 0 Then g.SelectedIndex = 0
        If g.SelectedIndex > g.Items.Count - 1 Then g.SelectedIndex = 0

        ' Hides the columns listed by GetHiddenColsNew.
        ESVbPub.setGridHiddenCols(g, sCol, 0, False) 'hide the chosen cols

    End Sub

    Private Sub dbGrid_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dbGrid1.ItemCommand

        Dim item As DataGridItem
        Dim esm As cESM
        Dim script As String

        ' The column index is needed to find the id cells of the clicked row.
        If Not Me.ViewState("thisColIndex") Is Nothing Then
            Me.thisColIndex = CType(Me.ViewState("thisColIndex"), colIndex)
        End If

        item = CType(e.Item, DataGridItem)
        Select Case e.CommandName
            Case "undo"
                esm = New cESM
                esm.Connect(thisConn.m_stateForEsCore3, "", "")
                If Not esm.CheckIn(e.Item.Cells(thisColIndex.rcId + dbGrid1.Columns.Count).Text, e.Item.Cells(thisColIndex.wiId + dbGrid1.Columns.Count).Text, True, False) Then
                    errWindow.errDebug(Me, esm.ErrNumber + vbObjectError, esm.ErrDescription, True)
                Else
                    ' On success the grid is refreshed and a VBScript message box confirms the
                    ' undo.
                    esm = Nothing
                    setDbGrid()
                    script = "MsgBox space(5) & """ & mRm.GetString("S00187") & """ & space(15), vbInformation+vbOKOnly,""" & mRm.GetString("S00147") & """" & vbCr '申请撤消成功,工作流程
                    errWindow.innerScript(Me, script, "vbscript", "showMsgClientScript", True, 0)
                End If
        End Select

    End Sub
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        Dim intLoopval As Long
        Dim fldCount As Long
        Dim itemWidth As Integer = 0
        Dim tc As TableCell
        Dim vencoding As System.Text.Encoding

        ' First pass applies the content font size and color to link controls in every cell.
        fldCount = e.Item.Cells.Count

        For intLoopval = 0 To fldCount - 1
            tc = e.Item.Cells(intLoopval)
            If tc.Controls.Count > 0 Then
                If (String.Compare(tc.Controls(0).GetType().Name, "linkbutton", True) = 0) Or (String.Compare(tc.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0) Then
                    CType(tc.Controls(0), LinkButton).Style.Add("font-size", thisstyle.HbgFontSize.ToString())
                    CType(tc.Controls(0), LinkButton).Style.Add("color", thisstyle.HbgFontColor)
                ElseIf String.Compare(tc.Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                    CType(tc.Controls(0), HyperLink).Style.Add("font-size", thisstyle.HbgFontSize.ToString())
                    CType(tc.Controls(0), HyperLink).Style.Add("color", thisstyle.HbgFontColor)
                End If
            End If
            tc = Nothing
        Next


        ' A row without a DataItem is treated as the header and gets the header font and color on
        ' its cells and links.
        If e.Item.DataItem Is Nothing Then ' row is Header

            fldCount = e.Item.Cells.Count
            For intLoopval = 0 To fldCount - 1
                tc = e.Item.Cells(intLoopval)
                tc.Style.Add("font-size", thisstyle.thbgFontSize.ToString())
                tc.Style.Add("color", thisstyle.thbgFontColor)
                If tc.Controls.Count > 0 Then
                    If (String.Compare(tc.Controls(0).GetType().Name, "linkbutton", True) = 0) Or (String.Compare(tc.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0) Then
                        CType(tc.Controls(0), LinkButton).Style.Add("font-size", thisstyle.thbgFontSize.ToString())
                        CType(tc.Controls(0), LinkButton).Style.Add("color", thisstyle.thbgFontColor)
                    ElseIf String.Compare(tc.Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                        CType(tc.Controls(0), HyperLink).Style.Add("font-size", thisstyle.thbgFontSize.ToString())
                        CType(tc.Controls(0), HyperLink).Style.Add("color", thisstyle.thbgFontColor)
                    End If
                End If
                tc = Nothing
            Next
        End If

        ' change row background color when the mouse moves over
        If thisstyle.turnflag = CDbl("1") Then
        Else
            publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
        End If

        ' Adds up the byte length of every cell's text in the default encoding, giving a rough
        ' text width for the row.
        For intLoopval = 0 To fldCount - 1
            vencoding = System.Text.Encoding.Default
            itemWidth += vencoding.GetByteCount(e.Item.Cells(intLoopval).Text)
        Next

        varrayList.Add(itemWidth)

    End Sub
    Protected Sub btnRollBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRollBack.Click
        Dim cbox As System.Web.UI.HtmlControls.HtmlInputCheckBox
        Dim counter As Long
        Dim rcid, wkid As String
        Dim undoCount As Long = 0
        Dim esm As cESM = New cESM
        esm.Connect(thisConn.m_stateForEsCore3, "", "")

        Dim gdCount As Long
        Dim checkMaxCounner As Long = 0
        Dim showMsgScript As String

        gdCount = dbGrid1.Items.Count - 1
        For counter = 0 To gdCount
            Try
                ' If the first control in column 0 is not a checkbox, cbox is Nothing and the
                ' handler ends the whole click with no message.
                cbox = TryCast(dbGrid1.Items(counter).Cells(0).Controls(0), HtmlInputCheckBox)
                If Not cbox.Checked Then
                    Continue For
                End If
            Catch ex As Exception
                Return
            End Try
            checkMaxCounner += 1

            ' Record and work item ids are read from fixed cells 2 and 3.
            rcid = dbGrid1.Items(counter).Cells(2).Text
            wkid = dbGrid1.Items(counter).Cells(3).Text
            If esm.CheckIn(rcid, wkid, True, False) = True Then undoCount += 1

        Next
        ' Nothing ticked shows an alert and refreshes the grid.
        If checkMaxCounner = 0 Then
            showMsgScript = "alert('" & mRm.GetString("S24576") & "');"
            errWindow.innerScript(Me, showMsgScript, "JavaScript", "showMsgClientScript", True, 0)
            setDbGrid()
        ElseIf undoCount > 0 Then
            showMsgScript = "alert('" & PubWeb.rmFunc(mRm.GetString("S24577"), CStr(checkMaxCounner), CStr(undoCount)) & "');"
            errWindow.innerScript(Me, showMsgScript, "JavaScript", "showMsgClientScript", True, 0)
            setDbGrid()
        End If


    End Sub
End Class
End Namespace
