' Shows the change log of a single document, folder or repository in a sorted, paged grid.
' Page_Load checks that a session connection exists, builds the localized operation-type names and
' the grid style, and on first load clears the sort state and calls LoadData. LoadData picks the
' object from the query string, shows its name, and fetches one page of log rows through
' DmLogs.GetAll using the sort kept in ViewState("sortdbGrid1"). The sort handler and the pager
' both write state and then call LoadData again, so every refresh goes through that one method.
Imports System.Web.UI.WebControls
Imports ESDm
Imports CLDBCommon
Imports ESCal3

Namespace ESWeb10.ESWeb10
Partial Public Class dmLog
    Inherits ESDmBasePage

#Region "成员变量"
    ''' <summary>
    ''' Localized names indexed by the numeric operation type; GetOpName relies on this order, so
    ''' entry 0 must match enum value 0 and so on.
    ''' </summary>
    Private Property OpTypeNames As String()
    Private thisstyle As inc.styleInfo
#End Region

    ''' <summary>排序</summary>
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dbGrid1.SortCommand
        ' ViewState("sortdbGrid1") holds "FIELD asc" or "FIELD desc". Clicking the same field
        ' flips the direction, and any other field or an empty value starts at asc. For example,
        ' "OP_TIME asc" plus a click on OP_TIME gives "OP_TIME desc", and a click on USER_NAME
        ' then gives "USER_NAME asc".
        Dim tmpstr As String, tmporderid As String = "", orderinfo As String = ""
        tmpstr = ViewState("sortdbGrid1")
        If Not (tmpstr.ToLower.IndexOf(" desc") = -1 And tmpstr.ToLower.IndexOf(" asc") = -1) Then
            ' The field name is the text before the first space of the stored value.
            tmporderid = tmpstr.Substring(0, tmpstr.IndexOf(" "))
            If tmporderid = e.SortExpression Then
                If tmpstr.ToLower.IndexOf(" asc") = -1 Then
                    orderinfo = " asc"
                Else
                    orderinfo = " desc"
                End If
            Else
                orderinfo = " asc"
            End If
        Else
            orderinfo = " asc"
        End If
        ViewState("sortdbGrid1") = e.SortExpression & orderinfo
        ' Reloads from page index 0, so a new sort always starts on the first page.
        Call LoadData()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Without a session connection the page reports the error and stops before any data
        ' access.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, Global.ESWeb10.Resources.res.S00272, True)
            If mRm IsNot Nothing Then
                Me.Page.DataBind()
            End If
            Exit Sub
        End If
        Dim docId = Request.QueryString("docid")
        ' These must be built on every request, postbacks included, because pager and sort events
        ' call LoadData, which reads them through GetOpName.
        OpTypeNames = {
            mRm.GetString("S04043"),
            mRm.GetString("S04044"),
            mRm.GetString("S04045"),
            mRm.GetString("S04046"),
            mRm.GetString("S04047"),
            mRm.GetString("S04048"),
            mRm.GetString("S04049"),
            mRm.GetString("S04050"),
            mRm.GetString("S04051"),
            mRm.GetString("S04052")
    }
        thisstyle = CType(Session("GridStyleStructure"), inc.styleInfo)
        If Not IsPostBack Then
            If mRm IsNot Nothing Then
                Me.Page.DataBind()
            End If
            ' An empty sort string here makes the first click in dataGridSort fall into the
            ' ascending branch.
            ViewState("sortdbGrid1") = ""
            LoadData()
        End If
    End Sub

    Protected Sub uoPager_OnPageIndexChange(sender As Object, index As Integer) Handles uoPager.PageIndexChange
        LoadData(index)
    End Sub

    ''' <summary>
    ''' Values below the array length index the names directly. Larger values show the name stored
    ''' for kDmLogOpAdd.
    ''' </summary>
    Private Function GetOpName(opType As CESENUM_DMLOG_OPTYPE) As String
        If opType < OpTypeNames.Length Then
            Return OpTypeNames(opType)
        End If
        Return OpTypeNames(CESENUM_DMLOG_OPTYPE.kDmLogOpAdd)
    End Function

    ''' <summary>
    ''' 加载记录日志数据
    ''' </summary>
    Protected Sub LoadData(Optional pageIndex As Integer = 0)
        'parmters
        Dim docId = Request.QueryString("docid")
        ' Only one target is used. docid wins over fid, which wins over repid, and each must parse
        ' as an integer or the next one is tried.
        Dim folderId = Request.QueryString("fid")
        Dim repId = Request.QueryString("repid")
        Dim searchValue As String
        Dim objId As Integer
        Dim objType As CESENUM_DMLOG_OBJTYPE
        Dim doc As DmDoc = Nothing
        Dim folder As DmFolder = Nothing
        Dim rep As DmRepository = Nothing
        If Not String.IsNullOrEmpty(docId) AndAlso Integer.TryParse(docId, objId) Then
            objType = CESENUM_DMLOG_OBJTYPE.kObjIsDoc
            doc = New DmDoc(thisConn.m_stateForEsCore3, "")
            If Not doc.GetOne(objId, False) Then
                errWindow.errDebug(Me, doc.ErrNumber, doc.ErrDescription, True)
                Exit Sub
            Else
                lblNameTitle.Text = mRm.GetString("S04039")
                lblName.Text = Web.HttpUtility.HtmlEncode(doc.docName)
            End If
        ElseIf Not String.IsNullOrEmpty(folderId) AndAlso Integer.TryParse(folderId, objId) Then
            objType = CESENUM_DMLOG_OBJTYPE.kObjIsFolder
            folder = New DmFolder(thisConn.m_stateForEsCore3, "")
            If Not folder.GetOne(objId, CESENUM_DMFOLDER_FILTER.kFilterFolderId) Then
                errWindow.errDebug(Me, folder.ErrNumber, folder.ErrDescription, True)
                Exit Sub
            Else
                lblNameTitle.Text = mRm.GetString("S04040")
                lblName.Text = Web.HttpUtility.HtmlEncode(folder.folderName)
            End If
        ElseIf Not String.IsNullOrEmpty(repId) AndAlso Integer.TryParse(repId, objId) Then
            objType = CESENUM_DMLOG_OBJTYPE.kObjIsRepository
            rep = New DmRepository(thisConn.m_stateForEsCore3, "")
            If Not rep.GetOne(objId) Then
                errWindow.errDebug(Me, rep.ErrNumber, rep.ErrDescription, True)
                Exit Sub
            Else
                lblNameTitle.Text = mRm.GetString("S04042")
                lblName.Text = Web.HttpUtility.HtmlEncode(rep.name)
            End If
        Else
            ' With no usable id the response ends here, and nothing is rendered.
            Response.End()
        End If

        Dim iPageSize As Integer = thisstyle.pageSize
        Dim totalCount As Integer = 0
        searchValue = ""
        Dim order As Long = 0
        Dim orderid = ViewState("sortdbGrid1")
        ' The stored sort string is handed over together with searchValue and order, which then go
        ' unchanged into GetAll.
        publicCls.getOrderInfo(orderid, searchValue, order)

        Dim logs As ESDm.DmLogs
        Dim rs As IESRecordset
        Dim dt As DataTable
        Try
            logs = New DmLogs(thisConn.m_stateForEsCore3, "")
            ' pageIndex is zero-based for the pager, but GetAll takes a one-based page number,
            ' hence the +1. totalCount receives the number of matching rows across all pages.
            rs = logs.GetAll(objId, objType, iPageSize, pageIndex + 1, searchValue, order, totalCount)
            If logs.Err.HasError Then
                errWindow.errDebug(Me, logs.ErrNumber, logs.ErrDescription, True)
                Exit Sub
            End If
            dt = TransData.TransRs(rs, "", Nothing, 0, 0)
            ' The numeric OP_TYPE column is swapped for a text column of the same name, so the
            ' grid column bound to OP_TYPE shows the localized name without any change to the
            ' markup.
            dt.Columns.Add("OP_TYPE_TMP")
            For Each r As DataRow In dt.Rows
                r("OP_TYPE_TMP") = GetOpName(r("OP_TYPE"))
            Next
            dt.Columns.Remove("OP_TYPE")
            dt.Columns("OP_TYPE_TMP").ColumnName = "OP_TYPE"
            ' Only LOG_DESC is encoded here, and the operation names are encoded nowhere.
            HtmlEncode(dt, {"LOG_DESC"})
            InitGrid()
            dbGrid1.DataSource = dt
            dbGrid1.DataBind()
            'math.max(option,1) 当第一页没有数据时，设置页码，总数
            uoPager.SetPage(CInt(Math.Max(1, Math.Ceiling(totalCount / iPageSize))), pageIndex, totalCount)
        Catch ex As Exception
            errWindow.errDebug(Me, -1, ex.Message, True)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' html encode,key=field
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <param name="columns"></param>
    ''' <remarks></remarks>
    Private Sub HtmlEncode(ByRef dt As DataTable, Optional columns As String() = Nothing)
        ' When no columns are passed, every column of the table is encoded. Every listed column is
        ' converted with CStr before encoding.
        If columns Is Nothing Then
            Dim _cols As New List(Of String)
            For Each c As DataColumn In dt.Columns
                _cols.Add(c.ColumnName)
            Next
            columns = _cols.ToArray
        End If
        Dim col As String
        For Each row As DataRow In dt.Rows
            For Each col In columns
                row(col) = Web.HttpUtility.HtmlEncode(CStr(row(col)))
            Next
        Next
    End Sub

    Private Sub InitGrid()
        ' Keys are DataField names. Only bound columns whose field appears here get a header and a
        ' sort expression, and that sort expression is the field name that dataGridSort stores.
        Dim headers As New Dictionary(Of String, String)
        headers.Add("FUNC_NAME", mRm.GetString("S04031"))
        headers.Add("OP_TYPE", mRm.GetString("S04032"))
        headers.Add("LOG_DESC", mRm.GetString("S04033"))
        headers.Add("OP_SPEC", mRm.GetString("S04034"))
        headers.Add("DOC_REVISION", mRm.GetString("S04035"))
        headers.Add("OP_TIME", mRm.GetString("S04036"))
        headers.Add("USER_NAME", mRm.GetString("S04037"))
        Dim field As String
        For Each col As DataGridColumn In dbGrid1.Columns
            If TypeOf col Is BoundColumn Then
                field = CType(col, BoundColumn).DataField
                If headers.ContainsKey(field) Then
                    col.HeaderText = headers(field)
                    col.SortExpression = field
                End If
            End If
        Next
        With dbGrid1
            publicCls.DataStyleSet(dbGrid1, thisstyle)
            .PageSize = thisstyle.pageSize
            .ItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
            .AlternatingItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
            ' 从排序中attribute获得排序依据并改变其相应的表头text
            If .AllowSorting Then
                ' Called after the headers are set, so the marker for the current sort is applied
                ' to the final header text.
                publicCls.setGridHeaderText(dbGrid1, ViewState("sortdbGrid1"))
            End If
        End With
    End Sub

End Class
End Namespace
