' Lists documents that the user can pick as relations for another document, one page at a time and
' sortable. Page_Load rebuilds the already-related ids from the query string, the type labels and
' the grid style before anything else runs. LoadData depends on them and runs on first load, on
' pager clicks, on sort clicks and on hidden-field changes. LoadData resolves either a folder id
' or a quick-query string, fetches one page through DmDocs and maps each document through
' GetDocRowData. It then lets InitGrid configure the columns, binds the grid and updates the
' pager.
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI.WebControls
Imports ESWeb10.Resources

Namespace ESWeb10.ESWeb10
Partial Public Class dmRelationDocAdd
    Inherits ESBasePage
    '关联选中的文档ID,跨页保留
    Public Property Selected() As List(Of String)
        Get
            ' Kept in ViewState so it survives postbacks, but Page_Load reassigns it from the
            ' query string on every request, postbacks included.
            Return ViewState("Selected")
        End Get
        Set(ByVal value As List(Of String))
            ViewState("Selected") = value
        End Set
    End Property


#Region "Variable"
    ''' <summary>
    ''' Order field and direction passed with the stored sort string to publicCls.getOrderInfo, then
    ''' handed to the document query.
    ''' </summary>
    Dim msOrdByFld As String = ""
    Dim miOrdBy As Long = 0
    Dim thisstyle As inc.styleInfo
    ''' <summary>
    ''' GetDocRowData indexes this directly with doc.caxDocType, so with four labels that value must
    ''' be 0 to 3.
    ''' </summary>
    Dim m_cstCaxDocType() As String
#End Region

    '功能：页面初始化相关事件:输出工具栏、视图选择项、初始化相关用户信息
    '-------------------------------------------------------------------
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a session connection only the error is shown and resource text is bound; no data
        ' is loaded.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, res.S00272, True)
            If mRm Is Nothing Then Exit Sub
            Me.Page.DataBind()
            Exit Sub
        End If

        Dim select_docs As String = Request.QueryString("selected") '已关联的文档的ID，以逗号隔开，这些文档的 checkbox 将被选中
        Dim returnUrl As String = Request.QueryString("returl")
        m_cstCaxDocType = New String() {mRm.GetString("S04027"), mRm.GetString("S04026"), mRm.GetString("S04025"), mRm.GetString("S04024")} '"文档", "图片", "视频", "音频"
        ' Empty entries are dropped, so "5,,7," yields ["5","7"].
        Selected = New List(Of String)(Request.QueryString("selected").Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries))
        thisstyle = CType(Session("GridStyleStructure"), inc.styleInfo)
        If Not IsPostBack Then '第一次加载时的处理
            If mRm IsNot Nothing Then Me.Page.DataBind()  '多语言转换
            ' An empty sort string contains neither " asc" nor " desc", so the first click on any
            ' column in dataGridSort sorts ascending.
            ViewState("sortdbGrid1") = ""

            LoadData()

        End If
    End Sub

    ''' <summary>
    ''' Builds one anonymous row object for the grid. The flag is "" when the document is not
    ''' checked out (state 0 or no checkout user). It is "checkout" when the current user holds it
    ''' with matching CheckOut_kk and LocalCheckOut_kk, and "lock" otherwise.
    ''' </summary>
    Function GetDocRowData(ByRef doc As ESDm.DmDoc)
        Dim docId As Integer = doc.docId
        Dim flag As Object = IIf(doc.state = 0 Or doc.checkoutById = 0, "", _
                   IIf(doc.checkoutById = thisConn.m_stateForEsCore3.loginInfo.userId And _
                       doc.CheckOut_kk = doc.LocalCheckOut_kk, "checkout", "lock") _
               )
        Dim docName As String = doc.docName
        Dim docName2 As String = doc.docName
        Dim filename As String = doc.filenameUser
        Dim type As String = m_cstCaxDocType(doc.caxDocType)
        ' 1 only when every test holds: state nonzero, checked out by the current user, matching
        ' kk values, same computer name, and the client IP found as a substring of
        ' CheckOutComputerIp. Any failing test gives 0.
        Dim isLocal As Integer = If(doc.state = 0 OrElse doc.checkoutById <> thisConn.m_stateForEsCore3.loginInfo.userId OrElse doc.CheckOut_kk <> doc.LocalCheckOut_kk OrElse doc.CheckOutComputerName <> thisConn.m_stateForEsCore3.clientInfo.computerName OrElse (doc.CheckOutComputerIp.Contains(thisConn.m_stateForEsCore3.clientInfo.ip) = False), 0, 1)
        ' IIf treats the integer as a Boolean: 1 selects S04009, 0 selects S04008.
        Dim locstr As Object = IIf(isLocal, mRm.GetString("S04009"), mRm.GetString("S04008"))
        Dim version As String = doc.version
        Dim updateTime As Date = doc.lastOperateTime
        Dim lastUser As String = ""
        Dim checkinUser As String = doc.checkoutByName
        ' Ids are compared as strings, so the row is marked disabled only when its id text exactly
        ' matches an entry from the "selected" list.
        Dim isSelect As Boolean = Selected.Contains(doc.docId.ToString)
        Return New With {.docId = docId, .ico = flag, .docName = docName, .pathName = docName2, .filenameUser = filename, .docTypeText = type, .docStateText = locstr,
                         .version = version, .lastOpTime = updateTime, .docLocalPath = lastUser, .checkoutByName = checkinUser, .disabled = isSelect}
    End Function

    Protected Sub uoPager_OnPageIndexChange(sender As Object, index As Integer) Handles uoPager.PageIndexChange
        ' The pager index is zero-based and passes straight through to LoadData.
        LoadData(index)
    End Sub

    '加载数据 pageIndex:加载数据的页码(从零开始)
    Protected Sub LoadData(Optional ByVal pageIndex As Integer = 0)
        ' Folder id precedence: the hidden field, then the "fid" query value, then "0".
        Dim PID As String = hdnFId.Value
        If String.IsNullOrEmpty(PID) = True Then
            PID = Request.QueryString("fid")
            If String.IsNullOrEmpty(PID) = True Then
                PID = "0"
            End If
        End If

        Dim cond As ESDm.FindCond = Nothing
        '处理快速查询
        If PID.StartsWith("query=true") Then
            Dim argDic As New Dictionary(Of String, String)
            For Each arg As String In PID.Split(New String() {"&"}, StringSplitOptions.RemoveEmptyEntries)
                Dim sk As String = arg
                If sk.IndexOf("=") < 0 Then sk &= "="
                Dim key As String = sk.Substring(0, sk.IndexOf("="))
                Dim val As String = sk.Substring(sk.IndexOf("=") + 1)
                If argDic.ContainsKey(key) = False Then
                    argDic.Add(key, HttpUtility.UrlDecode(val))
                End If
            Next

            cond = New ESDm.FindCond
            cond.UserId = thisConn.m_stateForEsCore3.loginInfo.userId
            ' The keys rep, dir, dn, fn, tf, tt, lu and mark must all be present, because the
            ' Dictionary indexer throws for a missing key. An empty value such as "dn=" is enough.
            ' An unparsable rep leaves DMId at 0.
            Integer.TryParse(argDic("rep"), cond.DMId)
            cond.Folder = argDic("dir") : cond.DocName = argDic("dn")
            cond.FileName = argDic("fn")
            ' Defaults give an open time range when tf or tt is missing or unparsable.
            cond.BeginTime = CDate("1900-1-1 00:00:00") : cond.EndTime = CDate("9999-12-31 23:59:59")
            Dim tt As Date
            If Date.TryParse(argDic("tf"), tt) Then cond.BeginTime = tt
            ' Only the date part of tt is kept and 23:59:59 is added, so the end day is included
            ' in full.
            If Date.TryParse(argDic("tt"), tt) Then cond.EndTime = tt.Date.Add(CType("23:59:59", Date).TimeOfDay)
            cond.CheckInName = argDic("lu") : cond.CheckInMes = argDic("mark")
            ' Reset so CInt below succeeds; the folder id is ignored because cond is set.
            PID = "0"
        End If

        ' Outside the quick-query branch, PID must be numeric or CInt throws.
        Dim pid_int As Integer = CInt(PID)
        Dim pageSize As Integer = thisstyle.pageSize
        Dim recordcount As Integer = 0
        '-----------------------
        'doc datagrid
        publicCls.getOrderInfo(ViewState("sortdbGrid1"), msOrdByFld, miOrdBy)
        Dim oDmDocs As New ESDm.DmDocs(thisConn.m_stateForEsCore3)
        Dim fo As New ESDm.DmFolder(thisConn.m_stateForEsCore3)

        If cond IsNot Nothing Then
            oDmDocs.findCond = cond
            ' Both fetch calls take one-based page numbers, hence pageIndex + 1.
            If oDmDocs.FindAll(pageSize, pageIndex + 1, msOrdByFld, miOrdBy, recordcount, True) = False Then
                errWindow.errDebug(Me, oDmDocs.ErrNumber, oDmDocs.ErrDescription, True)
                Exit Sub
            End If
        ElseIf oDmDocs.GetAllInFolderIncludeSubDir(pid_int, thisConn.m_stateForEsCore3.loginInfo.userId,
                                                   "", pageSize, pageIndex + 1, msOrdByFld,
                                                   miOrdBy, recordcount, True, thisConn.m_oUserOption.ShowSubDirFile) = False Then
            errWindow.errDebug(Me, oDmDocs.ErrNumber, oDmDocs.ErrDescription, True)
            Exit Sub
        End If

        Dim listData As New List(Of Object)
        For Each doc In oDmDocs.List
            listData.Add(GetDocRowData(doc))
        Next doc

        ' Columns are configured before binding so visibility, headers and sort keys apply to this
        ' bind.
        InitGrid()

        dbGrid1.AutoGenerateColumns = False
        dbGrid1.DataSource = listData
        dbGrid1.DataBind()
        '-----------------------
        uoPager.SetPage(CInt(Math.Max(1, Math.Ceiling(recordcount / pageSize))), pageIndex, recordcount)
    End Sub

    ''' <summary>
    ''' Applies the user's column settings in list order starting at grid column 2, so columns 0 and
    ''' 1 stay fixed and the settings order must match the markup's column order. LOCAL_PATH gets no
    ''' sort expression and so cannot be sorted.
    ''' </summary>
    Private Sub InitGrid()
        Dim key As New ArrayList
        Dim col As Integer
        Dim klist As String
        Dim oDmColSettings
        Dim ocolsetting As ESDm.DmColSetting
        klist = ""
        oDmColSettings = New ESDm.DmColSettings(thisConn.m_stateForEsCore3)
        If Not oDmColSettings.GetAll(thisConn.m_stateForEsCore3.loginInfo.userId) Then
            errWindow.errDebug(Me, oDmColSettings.ErrNumber, oDmColSettings.ErrDescription, True)
            Exit Sub
        End If
        col = 1
        For Each ocolsetting In oDmColSettings.List
            col = col + 1
            dbGrid1.Columns.Item(col).Visible = (ocolsetting.ShowCol = 1)
            dbGrid1.Columns.Item(col).HeaderText = ocolsetting.ColName
            If ocolsetting.ColKey = "LOCAL_PATH" Then
                'path
            Else
                dbGrid1.Columns.Item(col).SortExpression = ocolsetting.ColKey
            End If
        Next
        With dbGrid1 'jb342
            publicCls.DataStyleSet(dbGrid1, thisstyle)
            .PageSize = thisstyle.pageSize
            .ItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
            .AlternatingItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
            ' The header text reflects the current sort only when sorting is enabled.
            If .AllowSorting Then
                publicCls.setGridHeaderText(dbGrid1, ViewState("sortdbGrid1"))
            End If
        End With
    End Sub

    ''' <summary>
    ''' Toggles direction per column. With "docName asc" stored, clicking docName gives "docName
    ''' desc", and clicking it again gives "docName asc". Clicking another column always starts at "
    ''' asc". The field name is read up to the first space, so sort keys must not contain spaces.
    ''' </summary>
    Sub dataGridSort(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs) Handles dbGrid1.SortCommand
        Dim preSort, sortExp, sortOrder As String
        preSort = CStr(ViewState("sortdbGrid1"))
        If ((preSort.ToLower.IndexOf(" desc") = -1) And (preSort.ToLower.IndexOf(" asc") = -1)) Then
            sortOrder = " asc"
        Else
            sortExp = preSort.Substring(0, preSort.IndexOf(" "))
            If sortExp = e.SortExpression Then
                If preSort.ToLower.IndexOf(" asc") = -1 Then
                    sortOrder = " asc"
                Else
                    sortOrder = " desc"
                End If
            Else
                sortOrder = " asc"
            End If
        End If
        ViewState("sortdbGrid1") = e.SortExpression & sortOrder
        ' A new sort always reloads from page 0.
        LoadData()
    End Sub

    Private Sub hdnFId_ValueChanged(sender As Object, e As EventArgs) Handles hdnFId.ValueChanged
        ' A changed folder id reloads from the first page, and LoadData reads the new value first.
        LoadData()
    End Sub
End Class
End Namespace
