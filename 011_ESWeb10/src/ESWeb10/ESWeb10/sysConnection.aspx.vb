' Lists the current application's logged-in sessions in a paged, sortable DataGrid and lets the
' user end selected ones. Page_Load checks the connection in Session and, on the first request,
' seeds the page index and sort in ViewState before calling setDbGrid. setDbGrid fetches the
' sessions through ESSessionRepo and hands them to showGrid, which builds a DataTable, works out
' the page count and binds the grid. The paging and sort handlers only change ViewState and call
' setDbGrid again, so "CurrentPageIndex", "PageCount" and "sortdbGrid1" in ViewState are the state
' shared across postbacks. btnDisConnect_Click ends the checked sessions other than the caller's
' own through cESM and then rebinds.
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Xml
Imports System.Web.UI.WebControls
Imports ESBasic
Imports ESBasic.Helpers
Imports ESBasic.ObjectManagement
Imports ES.ESPrj.cCLDBCommon
Imports ES.ES_WebPubFunc
Imports ES_WebPubFunc.WebPubFunc
Imports ES.ESPrj.DataBase

Namespace ESWeb10.ESWeb10
Public Class sysConnection
    Inherits ESBasePage


#Region "declaration"
    ''' <summary>
    ''' Sort field and direction, filled by getOrderInfo from the stored sort string each time
    ''' setDbGrid runs.
    ''' </summary>
    Dim m_sOrdByFld As String = ""
    Dim m_lOrdBy As Long = 0

    ''' <summary>
    ''' Values below 1 turn off cell-text truncation in grid_itemDataBound; Page_Load replaces the
    ''' default with the "dataMaxLen" setting.
    ''' </summary>
    Dim m_iMaxLen As Integer = 50           '显示长度
    ''' <summary>
    ''' True when the "HeaderStyleWrap" setting is 0; when it is False, grid_itemDataBound marks
    ''' every cell nowrap.
    ''' </summary>
    Dim m_bStyleWrap As Boolean = False     '是否自动换行

    Dim m_oThisstyle As inc.styleInfo
#End Region


#Region "page page"

    ''' <summary>
    ''' Grid cell positions, one ahead of the DataTable columns because cell 0 holds the checkbox,
    ''' so DataTable column 5 (sesId) shows up as Col_id = 6.
    ''' </summary>
    Private Enum Enum_SesCol
        Col_chkBox = 0
        Col_userName
        Col_computer
        Col_ip
        Col_beginTime
        Col_loginType
        Col_id

    End Enum

#End Region

#Region "Page Control"
    '控制button 的显示和隐藏
    Public Sub ShowButton()
        btnGo.Visible = True
        ' ViewState keeps a zero-based index, while the labels and the text box show one-based
        ' page numbers.
        lblCurPage.Text = ViewState("CurrentPageIndex") + 1
        txtCurPage.Text = lblCurPage.Text
        lblPageNum.Text = ViewState("PageCount")


        ' On page 1, First and Previous appear as plain labels instead of clickable buttons.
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

        ' Compared as text, so with a single page both the first-page and last-page label states
        ' apply at once.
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

    ' 排序
    Public Sub dataGridSort(ByVal sender As System.Object, ByVal e As DataGridSortCommandEventArgs)
        Dim strSort As String = ViewState("sort" & sender.id)
        Dim strName As String
        Dim strSortOrder As String
        ' Example: stored "UserName asc" and UserName clicked again gives " desc"; a click on a
        ' different column, or an empty stored sort, gives " asc".
        If Not (strSort.ToLower.IndexOf(" desc") = -1 And strSort.ToLower.IndexOf(" asc") = -1) Then
            strName = strSort.Substring(0, strSort.IndexOf(" "))
            If strName = e.SortExpression Then
                If strSort.ToLower.IndexOf(" asc") = -1 Then
                    strSortOrder = " asc"
                Else
                    strSortOrder = " desc"
                End If
            Else
                strSortOrder = " asc"
            End If
        Else
            strSortOrder = " asc"
        End If
        ViewState("sort" & sender.id) = e.SortExpression & strSortOrder

        setDbGrid()
    End Sub


    ' 页面跳转
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' Non-numeric input falls back to page 1 before the range check.
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If

        ' Clamps the typed page to 1..PageCount; for example, with 4 pages an entry of 9 becomes
        ' 4, which is stored as index 3.
        If txtCurPage.Text > ViewState("PageCount") Then
            txtCurPage.Text = ViewState("PageCount")
        ElseIf txtCurPage.Text < 1 Then
            txtCurPage.Text = 1
        End If

        ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1

        setDbGrid()

    End Sub

    '页面跳转
    Public Sub PageChange(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' "pre" and "next" start from the displayed page and are not clamped here, because
        ' ShowButton hides those buttons at the ends of the range.
        Select Case e.CommandArgument.ToString.ToLower
            Case "first"
                lblCurPage.Text = 1
            Case "pre"
                lblCurPage.Text = lblCurPage.Text - 1
            Case "next"
                lblCurPage.Text = lblCurPage.Text + 1
            Case "last"
                lblCurPage.Text = ViewState("PageCount")
        End Select
        ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1

        setDbGrid()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Without a connection object the page only reports an error and stops, so nothing below
        ' runs.
        If Session("conn") Is Nothing Then
            ' 代码页面
            '
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            If Not mRm Is Nothing Then Page.DataBind()
            Exit Sub
        End If

        m_iMaxLen = GetSettings("dataMaxLen", 50)
        m_bStyleWrap = (GetSettings("HeaderStyleWrap", 0) = 0)

        ' 初始化表格的属性，从Session中的StyleInfo中得到。
        '
        m_oThisstyle = Session("GridStyleStructure")

        ' Only the first request sets the defaults; later requests rely on ViewState, and the
        ' event handlers rebind the grid themselves.
        If Not IsPostBack Then
            ' 代码页面
            '
            If Not mRm Is Nothing Then Page.DataBind()
            ViewState("CurrentPageIndex") = 0
            ViewState("sortdbGrid1") = ""
            ' 必须有缺省的排列方式
            '
            setDbGrid()

        End If

    End Sub

#Region "page Control(not system)"

    Public Sub setDbGrid()
        Dim iRowCount As Integer

        Dim es As New ESSessions
        '排序
        getOrderInfo(ViewState("sortdbGrid1"), m_sOrdByFld, m_lOrdBy)


        Dim repo = New ESSessionRepo
        ' The repository uses the page connection's state, and sessions are filtered by that
        ' login's appId.
        repo.Connect(Me.thisConn.m_stateForEsCore3)
        es = repo.GetList(Me.thisConn.m_stateForEsCore3.loginInfo.appId)

        ' The error is shown but execution continues with whatever list was returned.
        If repo.ErrNumber <> 0 Then
            errWindow.errDebug(Me, repo.ErrNumber - vbObjectError, repo.ErrDescription, True)
        End If

        ' When there are no sessions the method returns before showGrid, so the grid and pager
        ' labels are left as they were.
        iRowCount = CType(es, List(Of CESType_Session)).Count

        ' 2. 显示。

        If iRowCount = 0 Then Exit Sub

        showGrid(dbGrid1, es, iRowCount)

    End Sub

    ' 显示Grid
    Private Sub showGrid(ByVal g As DataGrid, ByRef es As ESSessions, ByVal rowCount As Integer)
        ' 偏好设置
        '
        If CType(es, List(Of CESType_Session)).Count = 0 Then Exit Sub

        Dim i, pSize As Integer

        Try
            ' 生成并显示一个缺省的空Table.
            '
            Dim dt As DataTable
            Dim dv As DataView
            Dim dr As DataRow

            dt = New DataTable
            ' Captions come from resources; the order of these columns must match the dr indices
            ' below and the Enum_SesCol offset.
            dt.Columns.Add(mRm.GetString("S5758"))
            dt.Columns.Add(mRm.GetString("S5759"))
            dt.Columns.Add(mRm.GetString("S5760"))
            ' Typed as DateTime so that sorting on the begin-time column is chronological rather
            ' than textual.
            dt.Columns.Add(mRm.GetString("S5761")).DataType = Type.GetType("System.DateTime")
            dt.Columns.Add(mRm.GetString("S5762"))
            dt.Columns.Add("sesId")


            pSize = m_oThisstyle.pageSize

            ' 若第一次连接至Web数据库，则显示第一页。
            '
            Dim es1 As CESType_Session
            Dim strLoginType As String = ""

            ' 总记录数
            '
            lblRecordNum.Text = rowCount
            ' 总页数。
            '
            ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / pSize))
            ' 当前页。
            '
            If Me.ViewState("CurrentPageIndex") + 1 > Me.ViewState("PageCount") Then
                Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1
            End If


            For i = 0 To rowCount - 1
                es1 = CType(es, BOList(Of CESType_Session)).Item(i)

                dr = dt.NewRow()
                dr(0) = es1.UserName
                dr(1) = es1.Computer
                dr(2) = es1.IP
                dr(3) = es1.BeginTime
                ' Each known login type is mapped to a resource caption for the display column.
                Select Case es1.LoginType
                    Case CESEnum_LoginType.cESOne
                        strLoginType = mRm.GetString("S5764")
                    Case CESEnum_LoginType.cESRemote
                        strLoginType = mRm.GetString("S5765")
                    Case CESEnum_LoginType.cOneLevelAuth
                        strLoginType = mRm.GetString("S5766")
                    Case CESEnum_LoginType.cAccess
                        strLoginType = mRm.GetString("S5767")
                    Case CESEnum_LoginType.cSQL
                        strLoginType = mRm.GetString("S5768")
                    Case CESEnum_LoginType.cMqFreeRefresh
                        strLoginType = mRm.GetString("S5769")
                End Select
                dr(4) = strLoginType

                ' The session id goes into the last column, which the grid hides but
                ' btnDisConnect_Click reads back.
                dr(5) = es1.Id
                dt.Rows.Add(dr)

                es1 = Nothing

            Next i

            dv = New DataView(dt)

            With g
                DataStyleSet(g, m_oThisstyle)
                .DataSource = dv
                .PageSize = pSize
                .CurrentPageIndex = Me.ViewState("CurrentPageIndex")
                AddHandler .ItemDataBound, AddressOf grid_itemDataBound

                ' The sort is set on the view before DataBind, so paging applies to the sorted
                ' order.
                If .AllowSorting Then dv.Sort = Me.ViewState("sortdbGrid1")


                .DataBind()

                If .AllowSorting Then setGridHeaderText(g, Me.ViewState("sortdbGrid1"))

                .Attributes.Add("style", "border:1px;margin-top: 10px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
            End With
        Catch exp As XmlException
            ' On any failure the pager is reset to an empty state: 0 records, 1 page, index 0.
            errWindow.errDebug(Me, exp.LineNumber, exp.Message, True)

            ' 显示空信息
            '
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0

            ShowButton()

            Exit Sub
        Catch exp As Exception
            errWindow.errDebug(Me, -3001, exp.Message, True)

            ' 显示空信息
            '
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0

            ShowButton()

            Exit Sub
        End Try

        ' 2. 处理Go. 显示页的按钮状态和页数。
        '
        ' 显示交替颜色
        '
        If m_oThisstyle.turnflag = "1" Then
            For i = 0 To g.Items.Count - 1
                If i Mod 2 = 0 Then
                    g.Items(i).BackColor = Drawing.Color.FromName(m_oThisstyle.turnColor1)
                Else
                    g.Items(i).BackColor = Drawing.Color.FromName(m_oThisstyle.turnColor2)
                End If
            Next i
        End If

        ShowButton()

        ' 一定有选择的行
        '
        If g.SelectedIndex = -1 And (g.Items.Count > 0) Then
            g.SelectedIndex = 0
        End If
        If g.SelectedIndex > (g.Items.Count - 1) Then
            g.SelectedIndex = 0
        End If

    End Sub

    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        Dim i As Integer

        ' Runs for every item, header included; cell 6 is hidden so the session id stays in the
        ' markup without being shown.
        e.Item.Cells(0).Width = Unit.Parse("40px")
        e.Item.Cells(6).Style.Add("display", "none")

        ' 设置表头的
        For i = 0 To e.Item.Cells.Count - 1
            With e.Item.Cells(i)
                .Style.Add("font-size", m_oThisstyle.HbgFontSize.ToString)
                .Style.Add("color", m_oThisstyle.HbgFontColor)

                If .Controls.Count > 0 Then
                    If String.Compare(.Controls(0).GetType().Name, "linkbutton", True) = 0 Or
                       String.Compare(.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                        CType(.Controls(0), LinkButton).Style.Add("font-size", m_oThisstyle.HbgFontSize.ToString)
                        CType(.Controls(0), LinkButton).Style.Add("color", m_oThisstyle.HbgFontColor)
                    ElseIf String.Compare(.Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                        CType(.Controls(0), HyperLink).Style.Add("font-size", m_oThisstyle.HbgFontSize.ToString)
                        CType(.Controls(0), HyperLink).Style.Add("color", m_oThisstyle.HbgFontColor)
                    End If
                End If

                ' 设置表头自动换行 
                If Not m_bStyleWrap Then
                    .Attributes.Remove("nowrap")
                    .Attributes.Add("nowrap", "nowrap")
                End If

                ' Applies to the header and to data cells alike, except the id cell; for example,
                ' with a limit of 50 a 60-character text becomes its first 50 characters plus "
                ' ...".
                Dim strHeadText As String = e.Item.Cells(i).Text.Trim
                If Not strHeadText = "" Then
                    ' The id column is never shortened because btnDisConnect_Click compares its
                    ' full text with the current session id.
                    If Not m_iMaxLen < 1 AndAlso i <> Enum_SesCol.Col_id Then ' 不限制长度
                        If Len(strHeadText) > m_iMaxLen Then
                            e.Item.Cells(i).Text = Left(strHeadText, m_iMaxLen) & " ..."
                        End If
                    End If
                End If

            End With
        Next i

        ' 写入数据的背景色
        '														 
        If m_oThisstyle.turnflag = "1" Then
            Exit Sub
        End If
        ' Hover and selection colours are used only when alternating colours are off.
        setGridBgColorOnMouseover(e.Item, m_oThisstyle.thselBgColor, m_oThisstyle.thoverColor, m_oThisstyle.thoutColor)

    End Sub

#End Region


    Private Sub btnDisConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDisConnect.Click
        Dim i As Integer
        Dim sesidList As String = ""
        Dim bStopThis As Boolean = False
        ' After ending sessions the grid restarts at the first page.
        ViewState("CurrentPageIndex") = 0

        Dim oChk As HtmlControls.HtmlInputCheckBox
        For i = 0 To dbGrid1.Items.Count - 1
            Try
                ' The checkbox is expected as control 1 of cell 0; any failure while reading a row
                ' rebinds the grid and abandons the whole operation.
                oChk = TryCast(dbGrid1.Items(i).Cells(0).Controls(1), HtmlControls.HtmlInputCheckBox)
                If oChk.Checked Then
                    '判断是否停止当前会话
                    If Not dbGrid1.Items(i).Cells(Enum_SesCol.Col_id).Text = Me.thisConn.m_stateForEsCore3.loginInfo.sesId Then
                        ' Each selected id is passed to f_appItemToList with a "," separator to
                        ' build sesidList.
                        f_appItemToList(dbGrid1.Items(i).Cells(Enum_SesCol.Col_id).Text, sesidList, ",", True)
                    Else
                        bStopThis = True
                    End If
                End If
            Catch ex As Exception
                setDbGrid()
                Exit Sub
            End Try
        Next

        ' With nothing to end, the message depends on whether only the caller's own session was
        ' checked.
        If sesidList = "" Then
            If bStopThis Then
                errWindow.errDebug(Me, "", mRm.GetString("S5763"), True) ' 不能停止当前会话
            Else
                errWindow.errDebug(Me, "", mRm.GetString("S5757"), True)
            End If
        Else
            If bStopThis Then
                errWindow.errDebug(Me, "", mRm.GetString("S5763"), True) ' 不能停止当前会话
            End If

            Dim oESM As New cESM
            oESM.Connect(Me.thisConn.m_stateForEsCore3, "", "")
            ' The ES server is told about the ended sessions only when TerminateSession succeeds.
            If Not oESM.TerminateSession(sesidList) Then
                errWindow.errDebug(Me, oESM.ErrNumber - vbObjectError, oESM.ErrDescription, True)
            Else
                Dim oImMsg As New ImMsg
                oImMsg.SendSesTerminateMsg2ESServer(Me.thisConn, sesidList)
                oESM = Nothing
            End If
        End If
        ' Rebinding reloads the list from the repository so that the ended sessions drop out of
        ' it.
        setDbGrid()
    End Sub

End Class

End Namespace
