' Shows the records of a chosen template's table in a paged, sortable grid and keeps a
' comma-separated selection from the query string in view state. On first load it checks for a
' session connection, fills the template drop-down with the user's templates and then loads the
' first page. LoadData is the one path that fetches data: it resolves the template's tables, adds
' the session condition when ifHasCond is set, queries through cGetData, binds the grid, and
' updates the pager and hidden columns. The pager, sort and drop-down events all call LoadData
' again, and the sort text is kept in ViewState("sortdbGrid0") between postbacks.
Imports ESWeb10.ESWeb10.inc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ESWeb10.ESWeb10
Partial Class dmRelationFrmAdd
Inherits ESDmBasePage
    ''' <summary>
    ''' Kept in view state so it survives postbacks; first load splits the "selected" parameter on
    ''' commas and drops empty entries, so "a,,b" gives two items. It returns Nothing until it is
    ''' set.
    ''' </summary>
    Public Property Selected() As List(Of String)
        Get
            Return DirectCast(ViewState("Selected"), List(Of String))
        End Get
        Set(ByVal value As List(Of String))
            ViewState("Selected") = value
        End Set
    End Property
    Private thisstyle As styleInfo
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Without a session connection the error is shown and nothing is loaded.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, Resources.res.S00272, True)
            If Not mRm Is Nothing Then Me.Page.DataBind()
            Exit Sub
        End If
        thisstyle = DirectCast(Session("GridStyleStructure"), styleInfo)
        If Not IsPostBack Then
            If Not mRm Is Nothing Then Me.Page.DataBind()
            Dim selectedText As String = Request.QueryString("selected")
            If selectedText Is Nothing Then selectedText = String.Empty
            Me.Selected = New List(Of String)(selectedText.Split(New String() {","}, System.StringSplitOptions.RemoveEmptyEntries))

            ' True when the parameter contains a "1" anywhere; a missing parameter counts as
            ' empty, so the flag is false and the session condition is cleared below.
            ViewState.Item("ifHasCond") = IIf(Request.QueryString("ifHasCond") Is Nothing, "", Request.QueryString("ifHasCond")).Contains("1")
            ViewState.Item("sortdbGrid0") = ""
            If ViewState("ifHasCond") <> True Then Session("DataCond") = ""
            ' LoadTmps must run first, because LoadData exits on an empty drop-down and reads its
            ' selected value.
            Call LoadTmps()
            Call LoadData()
        End If
    End Sub
    Private Sub LoadTmps()
        Dim tmps As New cTmps
        Dim tmpRepo As New cTmpRepo
        Dim rt_id As String
        ' Session("repref") is written by btnGotoCond_Click, so coming back from the condition
        ' page reselects the same template.
        If Not Session("repref") Is Nothing Then rt_id = Session("repref")
        tmpRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        tmps = tmpRepo.GetAll_UseByUser(thisConn.m_stateForEsCore3.loginInfo.userId)
        ' Nothing from the repository means failure; an empty list leaves the drop-down empty.
        If tmps Is Nothing Then errWindow.errDebug(Me, tmpRepo.ErrNumber, tmpRepo.ErrDescription, True) : Exit Sub
        If tmps.Count = 0 Then Exit Sub
        Dim i As Integer
        For i = 0 To tmps.Count - 1
            Dim li As New ListItem(tmps.Item(i).RtName, tmps.Item(i).RtId)
            If rt_id = tmps(i).RtId Then
                li.Selected = True
            End If
            ddlTmp.Items.Add(li)
        Next
    End Sub
    ''' <summary>
    ''' pageIndex is zero-based, and GetData is passed pageIndex + 1.
    ''' </summary>
    Protected Sub LoadData(ByVal Optional pageIndex As Integer = 0)
        If ddlTmp.Items.Count = 0 Then Exit Sub
        Dim RsTmp As System.Data.DataTable
        Dim objGetData As cGetData
        Dim hds As String
        Dim recCount As Integer
        Dim temRs As CLDBCommon.IESRecordset
        Dim TmpCondition As String
        Dim pageCount As Integer
        Dim ptabid As String = ddlTmp.SelectedItem.Value
        Dim rttab As ESRtTable
        Dim showfield As String
        Dim rttabs As ESRtTables
        Dim sorter As String = "" 'OrderFld,ASC/DESC，排序
        Dim ordtype As Integer
        Dim thplottcond As String
        Dim hiddenColIdx As colIndex
        pageCount = thisstyle.pageSize
        hds = ""
        ' Parses the stored sort text into the field and order type passed to GetData.
        publicCls.getOrderInfo(ViewState("sortdbGrid0"), sorter, ordtype)
        showfield = String.Empty
        TmpCondition = String.Empty
        thplottcond = ""
        rttabs = New ESRtTables
        If Not ESVbPub.GetTabs_new_(Me, rttabs, thisConn, ptabid, 0) Then Exit Sub
        If rttabs.Count = 0 Then Exit Sub
        ' The first returned table is treated as the current table.
        rttab = rttabs.Item(0)   '当前表信息
        TmpCondition = ""

        If ViewState("ifHasCond") = True Then
            ' The session condition applies only when ifHasCond was set; its field names are
            ' mapped through rttabs.
            TmpCondition = rttabs.ReplaceFilterFlds(Session("DataCond"), False)
        End If

        showfield = ESVbPub.GetShowField(Me, thisConn, "report")
        objGetData = New cGetData
        objGetData.Connect(thisConn.m_stateForEsCore3, "", "")
        temRs = objGetData.GetData(ptabid, rttabs, rttab.Name, recCount, _
                                   hds, pageCount, pageIndex + 1, thisConn.m_stateForEsCore3.loginInfo.userId, "", TmpCondition, showfield, "", sorter, ordtype, thplottcond, "")

        If temRs Is Nothing Then errWindow.errDebug(Me, objGetData.ErrNumber, objGetData.ErrDescription, True) : Exit Sub
        ' Collects the hidden-column list from the recordset, which is applied to the grid after
        ' binding.
        hds = ESVbPub.getHiddenColsNew(temRs, hiddenColIdx, hds, True, recCount)
        RsTmp = TransData.TransRs(temRs)

        InitGrid()
        dbGrid1.DataSource = RsTmp
        dbGrid1.DataBind()

        ' Page count is recCount / pageSize rounded up, at least 1: 45 records at 20 per page give
        ' 3 pages, and 0 records still give 1.
        uoPager.SetPage(CInt(Math.Max(1, Math.Ceiling(recCount / pageCount))), pageIndex, recCount)
        ESVbPub.setGridHiddenCols(dbGrid1, hds, 0, False)
    End Sub

    Private Sub InitGrid()
        With dbGrid1
            publicCls.DataStyleSet(dbGrid1, thisstyle)
            .ItemStyle.BackColor = Drawing.Color.FromName(thisstyle.turnColor1)
            .AlternatingItemStyle.BackColor = Drawing.Color.FromName(thisstyle.turnColor2)
            If .AllowSorting Then publicCls.setGridHeaderText(dbGrid1, ViewState("sortdbGrid0"))
        End With
    End Sub

    Protected Sub uoPager_OnPageIndexChange(ByVal sender As Object, ByVal index As Integer) Handles uoPager.PageIndexChange
        LoadData(index)
    End Sub

    ''' <summary>
    ''' Clicking the sorted field again flips its direction, and any other field starts ascending:
    ''' "Name asc" then Name gives "Name desc". The reload returns to the first page.
    ''' </summary>
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dbGrid1.SortCommand
        Dim fld As String
        Dim poststr As String
        Dim orderstr As String
        '-------得到原有排序的结果----------------
        orderstr = ViewState("sortdbGrid0")


        If (orderstr.ToLower.IndexOf(" desc") <> -1 Or orderstr.ToLower.IndexOf(" asc") <> -1) Then
            ' The sorted field is the text before the first space.
            fld = orderstr.Substring(0, orderstr.IndexOf(" "))
            If fld = e.SortExpression Then
                If orderstr.ToLower.IndexOf(" asc") = -1 Then poststr = " asc" Else poststr = " desc"
            Else
                poststr = " asc"
            End If
        Else
            poststr = " asc"
        End If

        ViewState("sortdbGrid0") = e.SortExpression & poststr

        LoadData()
    End Sub

    Protected Sub btnGotoCond_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click
        If ddlTmp.SelectedItem Is Nothing Then Exit Sub
        Session("repref") = ddlTmp.SelectedItem.Value
        ' The return URL repeats the current query string and appends ifHasCond with an empty
        ' value, all URL-encoded into aepUrl.
        Response.Redirect("../Appfunc/dataCond.aspx?aepUrl=" + HttpUtility.UrlEncode("../Appfunc/dmRelationFrmAdd.aspx?" + Request.QueryString.ToString() + "&ifHasCond="))
    End Sub

    Protected Sub ddlTmp_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlTmp.SelectedIndexChanged
        ' A new template reloads from the first page and keeps the current sort text.
        LoadData()
    End Sub
End Class
End Namespace
