' Shows a popup with the rows of a standard list in a paged, sortable grid, with an optional
' grouping tree, and sends the browser a script that tells it which list columns fill which sheet
' cells. Page_Load finds the open book in the session by the key in the "k" query value and
' connects the list and tree repositories. On the first request it runs initPara, BuildTree, one
' of the two MakeArrFill routines, setdbgrid and setSearchDll, in that order. Paging, sorting,
' searching, tree selection and page-size changes all end in setdbgrid, which queries the list
' again and hands the recordset to showGrid. State between postbacks is kept in ViewState (page
' index and count, sort, filter, specs, multi-select flag, picture and link columns, the client
' script) and in the session (tree filter, search filter).
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml

Imports CLDBCommon
Imports ESCal3
Imports ESCalCln10
Imports ESCore3


Namespace ESWeb10.ESWeb10
Partial Public Class popupList
    Inherits ESBasePage
#Region "Constant"
    ''' <summary>
    ''' Joins the values of several tree nodes in getValue. tv_SelectedNodeChanged turns it into
    ''' spaces when the joined value has no space of its own.
    ''' </summary>
    Private Const cstSplitInV As String = "|*1+|-0|"
#End Region
    ''' <summary>
    ''' Taken from mhBookDatas using the key kept in ViewState("thisBookKey"). It supplies the
    ''' template XML and the current sheet values (ArrV).
    ''' </summary>
    Private thisBookData As BookData
    Private thisBook As BookProp
    ''' <summary>
    ''' Filled in Page_Init1 from Session("bookDatas"), so it is ready before Page_Load looks up the
    ''' book.
    ''' </summary>
    Private mhBookDatas As Hashtable
    ''' <summary>
    ''' Result of joinClnArrvToSession. getParasD passes it to Rules.getTreeParams. It stays Nothing
    ''' when that call throws, because Page_Load ignores the exception.
    ''' </summary>
    Private moArrv As ArrayList

    ''' <summary>
    ''' Comma list of the target field ids that MakeArrFill collects and writes into the client
    ''' variable fillFlds.
    ''' </summary>
    Private msFillFlds As String = ""
    ''' <summary>
    ''' Record total that showGrid formats into msdesc.
    ''' </summary>
    Private mlNum As Long = 0
    ''' <summary>
    ''' Set after each grid fill from resource S00419 and the record count.
    ''' </summary>
    Public msdesc As String = ""
    Public msdesc1 As String = ""

    ''' <summary>
    ''' Query value "id". When it is empty the page runs in list-only mode: no sheet field, no
    ''' template lookup, and MakeArrFill_ instead of MakeArrFill.
    ''' </summary>
    Private msRtfId As String = ""
    ''' <summary>
    ''' Query value "paras": comma-separated parameter expressions. getParasD pairs them by position
    ''' with the template's "tpara" field ids.
    ''' </summary>
    Private msParas As String = ""
    Private msTaskName As String = ""

    ''' <summary>
    ''' Decrypted template XML. It is loaded only when the page is not a batch call. moTpRoot is its
    ''' root and is needed by getParasD and MakeArrFill.
    ''' </summary>
    Private moTpXml As New XmlDocument
    Private moTpRoot As XmlElement
    ''' <summary>
    ''' Owner document for the record XML that getParasD builds and writes to the local database.
    ''' </summary>
    Private moRcXml As New XmlDocument
    '标准列表
    Private m_oListRepo As New ESStdListRepo
    Private m_oTreeRepo As New ESStdTreeRepo
    ''' <summary>
    ''' Filled by CreateLocalData in BuildStdTreeGrp.
    ''' </summary>
    Private m_iNodeCount As Integer
    ''' <summary>
    ''' Filter built from the selected tree node. It is also kept in Session("popupListTreeFilter")
    ''' so later queries with no search conditions still respect the selection.
    ''' </summary>
    Dim m_oTreeFilter As New CESType_DataFilterCond
    ''' <summary>
    ''' Search-condition filter that setdbgrid rebuilds from getDataFilter on each query.
    ''' </summary>
    Dim m_oDataFilter As New CESType_DataFilterCond
    ''' <summary>
    ''' Loaded lazily by GetListObj and reloaded on each request. Its ExpSpec and GrpSpec are
    ''' therefore restored from ViewState before every Execute.
    ''' </summary>
    Private a_oList As ESStdList
    Private m_sExpSpec As String
    ''' <summary>
    ''' Filled from the query values "t", "r" and "c" in initPara. They pick the template cell in
    ''' XPath (sh is matched as sh + 1) and are passed to Rules.getTreeParams.
    ''' </summary>
    Dim sh, r, c As Integer
    '查询控件
    Private moSName As New ArrayList
    Private moSOp As New ArrayList
    Private moSValue As New ArrayList
    ''' <summary>
    ''' Set by the loop in initPara: t is the table whose Fields holds "F" &amp; msRtfId, and f is
    ''' that field. MakeArrFill reads both for the style, sheet id and head mark.
    ''' </summary>
    Private t As ESRtTable
    Private f As ESRtField
    ''' <summary>
    ''' Fill mapping with entries of the form "source[:subtotal]-&gt;target", separated by commas.
    ''' It comes from the field's ListFill, or from the matched standard's ListFill when the field
    ''' has more than one standard.
    ''' </summary>
    Private m_sListFill As String
    ''' <summary>
    ''' The entry of f.FldStdList whose StdName equals the "name" query value. initPara fails when
    ''' none matches.
    ''' </summary>
    Private m_oFldStd As ESRtFldStd = Nothing
    ''' <summary>
    ''' Filled by publicCls.getOrderInfo from the sort string kept in ViewState, then passed to
    ''' Execute.
    ''' </summary>
    Private sOrdByFld As String = ""
    Private iOrdBy As Long = 0
    ''' <summary>
    ''' True when the "k" query value is empty. The page then takes RtId from the "rtId" query value
    ''' and skips the template XML and the current cell values.
    ''' </summary>
    Private m_bCallByTodoBatch As Boolean = False

    ''' <summary>
    ''' Tree id of the first list field with a nonzero TreeId. BuildStdTreeGrp uses it in the
    ''' GrpOther mode.
    ''' </summary>
    Private mlTreeId As Integer
    ''' <summary>
    ''' Filter XML set by tv_SelectedNodeChanged and read by getDataFilter during the same request.
    ''' It is not kept across postbacks.
    ''' </summary>
    Private msStdFilter As String

    ''' <summary>
    ''' Compared with a_oList.GrpType in BuildTree to choose the standard-tree mode.
    ''' </summary>
    Public Enum CESEnum_ListGrpType
        GrpNone = 0
        GrpSelf = 1
        GrpOther = 2
    End Enum
    ''' <summary>
    ''' Switches each paging control between an active button and a plain label. With index 0 and
    ''' PageCount 3, first/previous show as labels and next/last as buttons. The last-page test
    ''' compares the two label texts, so a single page gives "1" = "1" and hides next/last as well.
    ''' </summary>
    Private Sub ShowButton()
        Dim i As Integer

        Me.btnGo.Visible = True
        Me.lblCurPage.Text = ViewState("CurrentPageIndex") + 1
        Me.lblPageNum.Text = ViewState("PageCount")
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
        If Me.lblCurPage.Text = Me.lblPageNum.Text Then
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
    ''' The sort state is kept per grid as "expression asc|desc" in ViewState("sort" &amp; id).
    ''' Clicking the same column flips the direction, and a new column or an empty state starts
    ''' ascending. Example: "Name asc" plus a click on Name gives "Name desc", and a click on Age
    ''' gives "Age asc".
    ''' </summary>
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs)
        Dim v, s1, s2 As String

        v = ViewState("sort" & sender.id)
        If v.ToLower.IndexOf(" desc") = -1 And v.ToLower.IndexOf(" asc") = -1 Then
            s2 = " asc"
        Else
            ' The column part is everything before the first space. It is compared with the
            ' clicked SortExpression to detect a repeated click.
            s1 = v.Substring(0, v.IndexOf(" "))
            If s1 = e.SortExpression Then
                If v.ToLower.IndexOf(" asc") = -1 Then
                    s2 = " asc"
                Else
                    s2 = " desc"
                End If
            Else

                s2 = " asc"
            End If
        End If
        Me.ViewState("sort" & sender.id) = e.SortExpression & s2
        setdbgrid()
    End Sub

    ''' <summary>
    ''' Clamps the typed page into range before storing the zero-based index. Example: with 3 pages,
    ''' "9" becomes 3 and "0" becomes 1. Non-numeric input becomes 1.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click
        If Not IsNumeric(Me.txtCurPage.Text) Then
            Me.txtCurPage.Text = 1
        End If
        ' The text is compared with the stored page count through VB's late-bound conversion, so
        ' "12" > 3 is a numeric comparison.
        If Me.txtCurPage.Text > ViewState("PageCount") Then
            Me.txtCurPage.Text = ViewState("PageCount")
        ElseIf CDbl(Me.txtCurPage.Text) < 1 Then
            Me.txtCurPage.Text = 1
        End If
        Me.ViewState("CurrentPageIndex") = CDbl(Me.txtCurPage.Text) - 1
        setdbgrid()
    End Sub

    ''' <summary>
    ''' The command arguments "first", "pre", "next" and "last" adjust the page label, and the label
    ''' then sets the zero-based page index. ShowButton hides first/previous on page 1 and next/last
    ''' on the last page, which keeps the label within 1..PageCount.
    ''' </summary>
    Public Sub PageChange(ByVal sender As Object, ByVal e As CommandEventArgs)
        Dim cmd As Object
        cmd = e.CommandArgument
        If cmd = "first" Then
            Me.lblCurPage.Text = 1
        ElseIf cmd = "pre" Then
            ' The label text is converted to a number for the arithmetic and written back as text.
            Me.lblCurPage.Text -= 1
        ElseIf cmd = "next" Then
            Me.lblCurPage.Text += 1
        ElseIf cmd = "last" Then
            Me.lblCurPage.Text = Me.ViewState("PageCount")
        End If
        Me.ViewState("CurrentPageIndex") = CDbl(Me.lblCurPage.Text) - 1
        setdbgrid()
    End Sub

    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        '看看有无历史记录存在
        mhBookDatas = CType(Session("bookDatas"), Hashtable)
    End Sub

    '页面定义及相关事件
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a connection in the session nothing else can run. The error is shown and the
        ' page is bound only when the resource manager exists.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            If Not mRm Is Nothing Then
                Me.Page.DataBind()
            End If
            Exit Sub
        End If

        ' The book key is read only on the first request and carried in ViewState afterwards. A
        ' tree filter left in the session by an earlier popup is cleared here.
        If IsPostBack = False Then
            Me.ViewState("thisBookKey") = Request.QueryString("k")
            Session("popupListTreeFilter") = Nothing
        End If

        ' Runs on every request because fields do not survive postbacks.
        Me.thisBookData = CType(Me.mhBookDatas(ViewState("thisBookKey")), BookData)
        Me.thisBook = Me.thisBookData.thisBook
        m_oListRepo.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        m_oTreeRepo.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        ' An empty key marks a batch call. RtId is then overwritten from the "rtId" query value
        ' before initPara loads tables with it.
        If Me.ViewState("thisBookKey") = "" Then
            m_bCallByTodoBatch = True
            Me.thisBook.RtId = Request.QueryString("rtId").ToString
        End If

        If Not m_bCallByTodoBatch Then
            Try
                ' Any failure is ignored, so moArrv can stay Nothing for the rest of the request.
                moArrv = inc.mainfunc.joinClnArrvToSession(Request.QueryString("data"), Me.Page, ViewState("thisBookKey"), True)
            Catch ex As Exception

            End Try
        End If

        If IsPostBack = False Then
            If Not mRm Is Nothing Then
                Me.Page.DataBind()
            End If
            ' First-load defaults: no sort and 50 rows per page. initPara must succeed before
            ' BuildTree, because BuildTree uses a_oList without loading it and relies on initPara
            ' having done so through GetListObj.
            Me.ViewState("sort" & dtGrid.ID) = ""
            Me.txtPageSize.Text = 50
            If Not initPara() Then
                Exit Sub
            End If
            ' Cleared so a search filter from an earlier popup is not picked up by
            ' btnSearch_Click.
            Session("filter") = ""
            '建立树
            Me.BuildTree()

            If String.IsNullOrEmpty(msRtfId) Then
                ' List-only mode has no sheet field to fill, so the simpler script is built.
                MakeArrFill_()
            Else
                MakeArrFill()
            End If
            ' bFirst lets setdbgrid skip the query when the list is set to show rows only after
            ' filtering.
            setdbgrid(True)
            setSearchDll()
        Else


            ''''多选框时，grid添加check
            If Me.ViewState("isMultiSel") Then
                ' Checkbox literals added in dtGrid_ItemDataBound are not recreated when the grid
                ' is rebuilt from ViewState on a postback, so they are added again here for every
                ' data row.
                For Each oItem As DataGridItem In dtGrid.Items
                    If oItem.ItemIndex >= 0 Then
                        oItem.Cells(0).Controls.Add(New LiteralControl("<input type='checkbox' onclick='this.checked=!this.checked'/>"))
                    End If
                Next

                ' hidDvTvHeight holds a pixel height from the browser. The result grid takes half
                ' of it and the selection grid 30%. Example: 600 gives 300px and 180px. The width
                ' is 790px when the search pane is hidden and 610px otherwise.
                If hidDvTvHeight.Value <> "" AndAlso (Not tdSearch.Visible OrElse tdSearch.Style("display") = "none") Then
                    dvGrd.Attributes.Add("style", "width: 790px;border: 1px solid gray;margin-bottom: 10px;overflow:auto;_overflow:scroll;height:" & Math.Round(hidDvTvHeight.Value * 0.5) & "px;")
                    dvGrdSelect.Attributes.Add("style", "width: 790px;border: 1px solid gray;overflow:auto;_overflow:scroll;height:" & Math.Round(hidDvTvHeight.Value * 0.3) & "px;")
                ElseIf hidDvTvHeight.Value <> "" Then
                    dvGrd.Attributes.Add("style", "width: 610px;border: 1px solid gray;margin-bottom: 10px;overflow:auto;_overflow:scroll;height:" & Math.Round(hidDvTvHeight.Value * 0.5) & "px;")
                    dvGrdSelect.Attributes.Add("style", "width: 610px;border: 1px solid gray;overflow:auto;_overflow:scroll;height:" & Math.Round(hidDvTvHeight.Value * 0.3) & "px;")
                End If
            Else
                If hidDvTvHeight.Value <> "" Then
                    ' Single select has no selection grid, so the result grid takes 80% (600 gives
                    ' 480px).
                    dvGrd.Attributes.Add("style", "width: 610px;border: 1px solid gray;overflow:auto;_overflow:scroll;height:" & Math.Round(hidDvTvHeight.Value * 0.8) & "px;")
                End If
            End If
        End If

        ' The script built once by MakeArrFill or MakeArrFill_ is registered again on every
        ' request, including UpdatePanel postbacks, so the client variables and initDtGrid run
        ' again after each partial refresh.
        ScriptManager.RegisterStartupScript(UpdatePanel1, Me.GetType, "initArrV", ViewState("arrFill"), True)
    End Sub


    Private Function initPara() As Boolean
        Dim i As Integer
        Dim ShowM As String
        Dim RecM As String
        Dim Para As String
        Dim sPara As String
        Dim bPara As Boolean
        Dim cn As XmlElement
        Dim oldRoot As XmlElement
        Dim sHide As String
        Dim sMono1 As String
        Dim lNum As Long
        Dim dtId As Integer
        Dim oRtField As ESRtField
        Dim fldId As Integer
        Dim s As Integer

        ' The "name" query value names the standard list. GetListObj and the standard match below
        ' both depend on it.
        Me.ViewState("name") = Request.QueryString("name")
        ' Only non-empty values are parsed. Otherwise sh, r and c keep 0.
        If Request.QueryString("t") IsNot Nothing And Request.QueryString("t") <> "" Then
            sh = CInt(Request.QueryString("t"))
        End If
        If Request.QueryString("r") IsNot Nothing And Request.QueryString("r") <> "" Then
            r = CInt(Request.QueryString("r"))
        End If
        If Request.QueryString("c") IsNot Nothing And Request.QueryString("c") <> "" Then
            c = CInt(Request.QueryString("c"))
        End If
        Me.msRtfId = Request.QueryString("id")

        ' List-only mode takes the expression and group specs straight from the list and skips all
        ' field and template work.
        If String.IsNullOrEmpty(msRtfId) Then
            If Not GetListObj() Then Return False
            Me.ViewState("ExpSpec") = a_oList.ExpSpec
            Me.ViewState("GrpSpec") = a_oList.GrpSpec
            Return True
        End If
        msParas = Request.QueryString("paras")

        ' Finds the template cell element that covers the clicked cell. The XML sheet number is
        ' one-based and sh is zero-based. Example: sh 0, r 5, c 2 matches an f with sh=1,
        ' r1<=5<=r2 and c1<=2<=c2.
        If Not m_bCallByTodoBatch Then
            Para = PubWeb.Decrypt(thisBookData.TpXml, PubWeb.esSec_op.Tpxml)
            moTpXml.LoadXml(Para)
            moTpRoot = moTpXml.DocumentElement
            cn = moTpRoot.SelectSingleNode("ts/t/f[@sh=" & sh + 1 & " and @r1<=" & r & " and @r2>=" & r & " and @c1<=" & c & " and @c2>=" & c & "]")
        End If

        ' The tables come from the local database for a normal book and from the full repository
        ' in a batch call.
        Dim ortTabs = New ESRtTables
        With New ESRtTableRepo
            .Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
            If m_bCallByTodoBatch = False Then
                ortTabs = .GetAll_Local(thisBook.RtId, DBHelper.CreateDba2Local(thisConn.localDBKey, ""), , False)
            Else
                ortTabs = .GetAll(thisBook.RtId, True, False, False)
            End If

        End With
        ' The first table that contains field "F" & msRtfId ends the loop, leaving t and f on that
        ' table and field.
        For Each t In ortTabs
            '版本1.2有重复
            f = t.Fields.Item("F" & msRtfId)
            If f IsNot Nothing Then
                Exit For
            End If
        Next
        ' The field's own ListFill is the default. A matching standard replaces it only when the
        ' field has more than one standard and that standard's ListFill is not empty.
        m_sListFill = f.ListFill

        For s = 0 To f.FldStdList.Count - 1
            If f.FldStdList.Item(s).StdName = Me.ViewState("name") Then
                m_oFldStd = f.FldStdList.Item(s)
                If f.FldStdList.Count > 1 Then
                    If Not String.IsNullOrEmpty(m_oFldStd.ListFill) Then
                        m_sListFill = m_oFldStd.ListFill
                        Exit For
                    End If
                End If
                Exit For
            End If
        Next
        ' Without a standard for this name, Page_Load stops before building the tree or grid.
        If m_oFldStd Is Nothing Then Return False
        Me.ViewState("isMultiSel") = m_oFldStd.MultiSel

        ' VB's And binds tighter than Or, so this reads ONE-style Or (DEFINED-style And HeadMark
        ' 1). TabNum counts the repeat rows, or columns, from the clicked cell to the end of the
        ' template cell's range. Example: r2 10 and clicked row 7 give 4.
        If t.Style = CESEnum_TabStyle.ESSHEET_BIGHEAD2_ONE Or t.Style = CESEnum_TabStyle.ESSHEET_BIG_HEAD_DEFINED And f.HeadMark = 1 Then
            Me.ViewState("TabNum") = CDbl(cn.GetAttribute("r2")) - r + 1
        ElseIf t.Style = CESEnum_TabStyle.ESSHEET_BIGHEAD1_UP Or t.Style = CESEnum_TabStyle.ESSHEET_BIG_HEAD_DEFINED And f.HeadMark = 2 Then
            Me.ViewState("TabNum") = CDbl(cn.GetAttribute("c2")) - c + 1
        Else
            Me.ViewState("TabNum") = 0
        End If

        Dim sExpSpec, sGrpSpec As String
        sExpSpec = ""
        sGrpSpec = ""
        ' Chooses between the list's own specs and the standard's filter specs, and may write
        ' parameter values first.
        If GetSpecOfList(ortTabs, sExpSpec, sGrpSpec) = False Then Return False
        Me.ViewState("ExpSpec") = sExpSpec
        Me.ViewState("GrpSpec") = sGrpSpec

        Me.ViewState("DtId") = dtId
        Me.ViewState("FldId") = fldId
        ' SearchNum is the starting count of search rows that textBox_Changed raises. The
        ' ViewState filter starts empty until btnSearch_Click copies Session("filter").
        Me.ViewState("SearchNum") = 2
        Me.ViewState("filter") = ""
        Return True
    End Function


    ''' <summary>
    ''' Without a standard filter the list's specs are used as they are. With one, the standard's
    ''' filter spec and group spec are used. A rule agent is initialised for the book's tables, and
    ''' getParasD stores parameter values locally when "paras" was given.
    ''' </summary>
    Private Function GetSpecOfList(ByRef oTabs As ESRtTables, ByRef spec As String, ByRef grpSpec As String) As Boolean
        If Not GetListObj() Then Return False
        If m_oFldStd.StdFilter = "" Then
            spec = a_oList.ExpSpec
            grpSpec = a_oList.GrpSpec
            Return True
        End If
        spec = m_oFldStd.StdFilterSpec
        grpSpec = m_oFldStd.ListGrpSpec
        Dim iCalAgent As New cRuleAgent
        iCalAgent.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        iCalAgent.InitForApp(thisBook.RtId, thisConn.m_stateForEsCore3.loginInfo.userId, thisBook.RcId, thisBook.kk, thisBook.wftName, oTabs, Nothing)
        If msParas.Length > 0 Then
            getParasD()
        End If
        Return True
    End Function


    ''' <summary>
    ''' Builds a record XML of the form d &gt; t(i, rn) &gt; r(n) &gt; f(i, s, bt, v). The
    ''' template's "tpara" names the parameter fields, and msParas, matched by position, gives the
    ''' expressions Rules.getTreeParams resolves against moArrv and the clicked cell. The result is
    ''' written to the local database for the book's RtId and kk. It needs moTpRoot, which is set
    ''' only for non-batch calls.
    ''' </summary>
    Private Sub getParasD()



        Dim arr, arrP As Object
        Dim fNew As XmlElement
        Dim fld As XmlElement
        Dim f, ta, cn As XmlElement
        Dim isTree As Boolean
        Dim sR As String
        Dim tX As XmlElement
        Dim t, c As String
        Dim i As Integer
        Dim k As Long

        Dim rcR As XmlElement = moRcXml.CreateElement("d")

        f = moTpRoot.SelectSingleNode("ts/t/f[@i='" & Me.msRtfId & "']")

        If f.Attributes.GetNamedItem("tpara") IsNot Nothing Then
            Dim tp = f.GetAttribute("tpara")
            If tp.Trim() <> "" Then

                arr = Split(tp, ",")
                arrP = Split(Me.msParas, ",")
                For i = 0 To UBound(arr)

                    t = arr(i)
                    ta = moTpRoot.SelectSingleNode("ts/t/f[@i='" & t & "']")
                    cn = ta.ParentNode
                    ' Tables whose "s" attribute is 4 are tree tables, and their first row also
                    ' gets x and y set to 1.
                    isTree = cn.GetAttribute("s") = 4

                    sR = cn.GetAttribute("i")
                    ' Parameters of the same table share one t element, and the first one creates
                    ' row n=1. Later parameters reuse that first row.
                    tX = rcR.SelectSingleNode("t[@i='" & sR & "']")
                    If tX Is Nothing Then
                        tX = moRcXml.CreateElement("t")
                        rcR.AppendChild(tX)
                        tX.SetAttribute("i", sR)
                        tX.SetAttribute("rn", 1)

                        tX.SetAttribute("rn1", 1)
                        tX.SetAttribute("rn2", 1)
                        fNew = moRcXml.CreateElement("r")
                        tX.AppendChild(fNew)
                        fNew.SetAttribute("n", 1)
                        fNew.SetAttribute("nu", 0)
                        If isTree Then
                            fNew.SetAttribute("x", 1)
                            fNew.SetAttribute("y", 1)
                        End If
                    Else
                        fNew = tX.ChildNodes(0)
                    End If

                    c = If(IsArray(arrP), Rules.getTreeParams(arrP(i), Me.moArrv, Me.r, Me.c), "")

                    ' A value holding several parts separated by "#####" spreads over rows: part k
                    ' goes to row k+1, rows are created as needed, and rn becomes the number of
                    ' parts. Example: "a#####b#####c" fills rows 1 to 3 and sets rn to 3.
                    If c.Contains("#####") Then
                        Dim rcrta = Regex.Split(c, "#####")
                        For k = 0 To rcrta.Length - 1
                            If k > 0 Then
                                If k + 1 > tX.ChildNodes.Count Then
                                    fNew = moRcXml.CreateElement("r")
                                    tX.AppendChild(fNew)
                                    fNew.SetAttribute("n", k + 1)
                                Else
                                    fNew = tX.ChildNodes(k)
                                End If
                            End If
                            fld = moRcXml.CreateElement("f")
                            fNew.AppendChild(fld)
                            fld.SetAttribute("i", ta.GetAttribute("i"))
                            ' A template "s" of -1 is stored as 0.
                            fld.SetAttribute("s", IIf(ta.GetAttribute("s") = -1, 0, ta.GetAttribute("s")))
                            fld.SetAttribute("bt", ta.GetAttribute("bt"))
                            fld.SetAttribute("v", rcrta(k))
                        Next
                        tX.SetAttribute("rn", rcrta.Length)
                    Else
                        fld = moRcXml.CreateElement("f")
                        fNew.AppendChild(fld)
                        fld.SetAttribute("i", ta.GetAttribute("i"))
                        fld.SetAttribute("s", IIf(ta.GetAttribute("s") = -1, 0, ta.GetAttribute("s")))
                        fld.SetAttribute("bt", ta.GetAttribute("bt"))
                        fld.SetAttribute("v", c)
                    End If

                Next
            End If

        End If


        localDB.RcXml2LocalDB(rcR, Me.thisBook.RtId, Me.thisBook.kk, thisConn.localDba, thisConn.localDBKey, False, False)
    End Sub

    ''' <summary>
    ''' Re-queries the list with the current page, page size, sort, fuzzy text, search filter and
    ''' tree filter, then redraws the grid. The query is skipped only when bFirst is set and the
    ''' list shows rows only by filter, which leaves the first page empty.
    ''' </summary>
    Private Function setdbgrid(Optional ByVal bFirst As Boolean = False) As Boolean
        Dim iNum As Integer
        Dim iStart As Integer
        Dim rs As CLDBCommon.IESRecordset
        Dim cond As String
        Dim s, s1 As String


        If Not GetListObj() Then Return False

        '过略
        Dim fuzzyInfo As String = EsPubFunc.GetFilter(txtFuzzy.Text)

        '排序 
        s = ViewState("sort" & dtGrid.ID)
        ' Splits the stored sort string into the column and the direction code for Execute.
        publicCls.getOrderInfo(s, sOrdByFld, iOrdBy)

        '重新查询
        If Not bFirst Or (bFirst And Not a_oList.ShowByFilter) Then

            ' Execute gets a one-based page number. On the first load CurrentPageIndex is Nothing,
            ' and VB treats Nothing + 1 as 1.
            iNum = txtPageSize.Text
            iStart = 0
            cond = getDataFilter()
            m_oDataFilter = DataFilterStr2Object_(cond)
            ' When the search gives no conditions, the tree filter saved in the session is used.
            ' Otherwise the search conditions go with whatever tree filter this request built,
            ' which is empty unless a node was just selected.
            If m_oDataFilter.CondList.Count = 0 Then
                m_oTreeFilter = Session("popupListTreeFilter")
            End If

            '读数
            a_oList.ExpSpec = Me.ViewState("ExpSpec")
            a_oList.GrpSpec = Me.ViewState("GrpSpec")
            rs = m_oListRepo.Execute(a_oList,
                                     iStart, iNum, Me.ViewState("CurrentPageIndex") + 1, m_oTreeFilter, m_oDataFilter,
                                     fuzzyInfo, sOrdByFld, iOrdBy,
                                     thisBook.RtId, thisBook.kk, thisConn.localDBKey)
            If m_oListRepo.ErrNumber <> 0 Then
                errWindow.errDebug(Me, m_oListRepo.ErrNumber, m_oListRepo.ErrDescription, True)
                Return False
            End If

            ' When iStart is still 0 after Execute, the recordset's row count becomes the record
            ' total. showGrid reads it from lblRecordNum to work out the page count, so it must be
            ' set first.
            If iStart = 0 Then
                iStart = rs.rowCount
            End If

            '显示
            lblRecordNum.Text = iStart '本查询所得记录数
            ' ViewState("canSearch") marks that at least one query has run.
            showGrid(dtGrid, rs, dtGridSelect)
            Me.ViewState("canSearch") = True
        End If
        Return True
    End Function


    ''' <summary>
    ''' Turns filter XML of the form filter(op) &gt; cond(rtfId, op1, v1, v2, itemData) into a
    ''' condition object. Each rtfId is mapped to the list field with that FldId to get its RealName
    ''' and BaseType. An empty string gives an empty CondList, which makes setdbgrid fall back to
    ''' the session tree filter.
    ''' </summary>
    Private Function DataFilterStr2Object_(filter As String) As CESType_DataFilterCond

        Dim wft As New CESType_DataFilterCond
        If filter = "" Then Return wft
        Dim confDom As New XmlDocument
        confDom.LoadXml(filter)
        Dim eleConfF As XmlElement
        eleConfF = confDom.DocumentElement
        wft.op = eleConfF.GetAttribute("op")
        Dim rtId As Integer = 0
        Dim index As Integer = 0
        For Each ele As XmlElement In eleConfF.ChildNodes '"cond"
            rtId = PubWeb.GetXmlAttrInt(ele, "rtfId", 0)
            Dim oFilterItem = New CESType_DataFilterCondItem
            ' When no list field has this id, FName and BaseType stay unset but the condition is
            ' still added.
            For index = 0 To a_oList.CountListFld - 1
                Dim fld = a_oList.ListFld(index)
                If fld.FldId = rtId Then
                    oFilterItem.FName = fld.RealName
                    oFilterItem.BaseType = CType(fld.BaseType, CESEnum_BaseType)
                    Exit For
                End If
            Next
            oFilterItem.op = PubWeb.GetXmlAttrStr(ele, "op1", "=")
            oFilterItem.v = PubWeb.GetXmlAttrStr(ele, "v1", "")
            oFilterItem.v1 = PubWeb.GetXmlAttrStr(ele, "v2", "")
            oFilterItem.DateValueType = PubWeb.GetXmlAttrInt(ele, "itemData", 0)
            wft.CondList.Add(oFilterItem)
        Next
        Return wft
    End Function

    ''' <summary>
    ''' Merges the user's search filter with the standard-tree filter. Either one is used alone when
    ''' the other is empty. With both, the last cond of the tree filter is appended under the search
    ''' filter's root. Both strings are loaded into the same XmlDocument, so the moved node and the
    ''' earlier root share an owner document.
    ''' </summary>
    Private Function getDataFilter() As String
        Dim filter, condStd As String
        If msStdFilter = "" Then 'not use stdFilter
            filter = Me.ViewState("filter")
        ElseIf Me.ViewState("filter") = "" Then ''not use CondConfig filter
            filter = msStdFilter
        Else
            Dim confDom As New XmlDocument
            Dim eleConfF, eleConnF, eleConn1 As XmlElement
            Dim eleCondNode As XmlNode
            confDom.LoadXml(Me.ViewState("filter"))
            eleConfF = confDom.DocumentElement
            confDom.LoadXml(msStdFilter)
            eleConnF = confDom.DocumentElement
            eleCondNode = eleConnF.LastChild
            eleConfF.AppendChild(eleCondNode)
            filter = eleConfF.OuterXml
            confDom = Nothing
            eleConfF = Nothing
            eleConnF = Nothing
            eleCondNode = Nothing

        End If
        Return filter
    End Function

    ''' <summary>
    ''' Builds two tables. dataT holds the current page, with a leading checkbox column. selectT
    ''' holds the rows already chosen in multi-select, with a leading delete column. Columns listed
    ''' by GetHiddenColsNew are left out of both. Values start at column 1 so column 0 stays for the
    ''' checkbox or delete cell, and that offset matches the column numbers in MakeArrFill and
    ''' MarkPicOrLink.
    ''' </summary>
    Private Sub showGrid(ByVal g As DataGrid, ByRef rs As CLDBCommon.IESRecordset, ByVal sg As DataGrid)
        Dim i, j As Integer
        Dim iRecTot As Long
        Dim sHid As String = ""

        Dim sName As String
        Dim hash As colIndex


        Try
            sHid = ESVbPub.GetHiddenColsNew(rs, hash, sHid, False, iRecTot)

            Dim dataT As New DataTable
            Dim selectT As New DataTable

            dataT.Columns.Add("全选")
            selectT.Columns.Add(mRm.GetString("S00087"))

            For i = 0 To rs.fieldCount - 1
                If Not pubfunc.f_itemExists(i, sHid, ",") Then
                    sName = rs.fieldName(i)
                    dataT.Columns.Add(sName)
                    selectT.Columns.Add(sName)
                    dataT.Columns(dataT.Columns.Count - 1).AllowDBNull = True
                    selectT.Columns(selectT.Columns.Count - 1).AllowDBNull = True
                End If
            Next

            ' Example: 120 records and 50 per page give 3 pages. 0 records still give 1 page. A
            ' page index past the end is pulled back to the last page.
            Dim pageSize As Integer = txtPageSize.Text
            ViewState("PageCount") = Math.Max(1, Math.Ceiling(CDbl(lblRecordNum.Text) / pageSize))
            If ViewState("CurrentPageIndex") + 1 > ViewState("PageCount") Then
                ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
            End If

            Dim row As DataRow, kv As Object
            Dim jj As Integer = 0

            i = 0
            j = 0
            While Not rs.eof
                row = dataT.NewRow
                j = 0
                For index As Integer = 0 To rs.fieldCount - 1
                    If Not pubfunc.f_itemExists(index, sHid, ",") Then
                        j = j + 1
                        kv = rs.fields(index).value
                        ' Dates are turned into strings before they go into the untyped columns.
                        If rs.fieldType(index) = CLDBCommon.ESDataTypes.ES_VTDATE AndAlso IsDate(kv) Then
                            kv = CType(kv, String)
                        End If
                        row.Item(j) = kv
                    End If
                Next
                dataT.Rows.Add(row)
                rs.movenext()
                i = i + 1
            End While


            With g
                .HeaderStyle.BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
                .DataSource = dataT
                .PageSize = pageSize
                .DataBind()

                If g.AllowSorting Then
                    publicCls.setGridHeaderText(g, ViewState("sort" & g.ID))
                End If

                .Attributes.Add("style", "border:1px;margin-top: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")

            End With

            ' hidSelectedData holds the chosen rows from the browser: rows are separated by "|"
            ' and cells by ",". The j-th visible column takes the j-th comma part, so values must
            ' not contain either separator. Example: "1,A|2,B" gives two rows.
            If Me.ViewState("isMultiSel") Then


                Dim rowCount As Integer = 0
                '''' 取出选中列表
                Dim strSelect As String = hidSelectedData.Value
                If strSelect <> "" Then
                    Dim strArray() = strSelect.Split("|")
                    rowCount = strArray.Length
                    For i = 0 To strArray.Length - 1
                        row = selectT.NewRow
                        j = 0
                        For index As Integer = 0 To rs.fieldCount - 1
                            If Not pubfunc.f_itemExists(index, sHid, ",") Then
                                j = j + 1
                                kv = strArray(i).Split(",")(j - 1)
                                row.Item(j) = kv
                            End If
                        Next
                        selectT.Rows.Add(row)
                    Next
                End If


                With sg
                    .HeaderStyle.BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
                    .DataSource = selectT
                    ' The selection grid's page size is never below 10, so small selections show
                    ' on one page.
                    .PageSize = IIf(rowCount < 10, 10, rowCount)
                    .AllowSorting = False
                    .DataBind()

                    .Attributes.Add("style", "border:1px;margin-top: 10px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")

                End With


            End If

        Catch ex As System.Xml.XmlException
            ' On a failure the count and paging are reset to a single empty page, so the paging
            ' controls stay consistent, and the hidden-column step is skipped.
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        End Try

        ' msdesc and mlNum are set only after a successful fill.
        Me.ShowButton()
        Me.mlNum = iRecTot
        Me.msdesc = PubWeb.rmFunc(mRm.GetString("S00419"), mlNum.ToString)
        Dim sFldId As Object = ""
        ' Hidden list fields become grid column numbers shifted by one for the leading column.
        ' Example: fields 0 and 2 hidden give "1,3", applied to both grids.
        For i = 0 To Me.a_oList.CountListFld - 1
            With Me.a_oList.ListFld(i)
                If .Hidden Then pubfunc.f_appItemToList(i + 1, sFldId, ",", True)
            End With
        Next

        If Not String.IsNullOrEmpty(sFldId) Then
            ESVbPub.setGridHiddenCols(g, sFldId, 0, True)
            ESVbPub.setGridHiddenCols(sg, sFldId, 0, True)
        End If
    End Sub

    ''生成字段数组
    Private Sub MakeArrFill()
        ' Builds the client script for filling sheet cells from a picked row. Each fill entry
        ' carries the sheet, row, column, source grid column, target field id and current cell
        ' value. The script is kept in ViewState("arrFill") and registered by Page_Load on every
        ' request.
        Dim a() As String
        Dim i, Num As Integer
        Dim fmColIndex As Integer
        Dim ht As Hashtable
        Dim htCol As Hashtable
        Dim rcFld, rcRec, tabNode As XmlElement
        Dim colInGrid As String
        Dim f1, f2 As String
        Dim cc As Integer
        Dim k As String
        Dim mark As Integer
        Dim prefix As String = ""
        Dim c1, r1 As Integer
        Dim hiddenProperty As String

        Dim fmList As New ArrayList

        Dim col As Integer
        col = Request.QueryString("c")
        Num = Request.QueryString("r")

        Dim sListFill As String
        sListFill = m_sListFill
        ' Without a fill mapping, the first return-text field, or else the first list field, fills
        ' the clicked field. Example: list field 12 and sheet field 345 give "12->345".
        If Len(sListFill) = 0 Then
            For i = 0 To Me.a_oList.CountListFld - 1
                If Me.a_oList.ListFld(i).IsReturnText Then
                    sListFill = Me.a_oList.ListFld(i).FldId & "->" & f.Id
                    Exit For
                End If
            Next
            If Len(sListFill) = 0 Then
                sListFill = Me.a_oList.ListFld(0).FldId & "->" & f.Id
            End If
        End If

        htCol = New Hashtable

        hiddenProperty = ""
        Dim bt = ""
        Dim ItemLinkStr = ""
        ' htCol maps each list FldId to its grid column (i + 1). BaseType 6 or 22 marks picture
        ' columns and 7 marks link columns. DispTotal fields are listed as "name:column" joined by
        ' "|".
        For i = 0 To Me.a_oList.CountListFld - 1
            With Me.a_oList.ListFld(i)
                htCol.Add(.FldId.ToString, i + 1)
                If .BaseType = 6 OrElse .BaseType = 22 Then
                    pubfunc.f_appItemToList(i + 1, bt, ",", True)
                End If
                If .DispTotal Then
                    pubfunc.f_appItemToList(.FldName & ":" & i + 1, hiddenProperty, "|", True)
                End If
                If .BaseType = 7 Then
                    pubfunc.f_appItemToList(i + 1, ItemLinkStr, ",", True)
                End If
            End With

        Next
        Me.ViewState("PicCols") = bt
        Me.ViewState("LinkCols") = ItemLinkStr

        a = sListFill.Split(",")
        Dim remark As String
        Dim strSplit() As String
        Dim subtotal As Integer

        ' Each entry reads "source[:subtotal]->target". Example: "12:1->345" gives source 12,
        ' subtotal 1 and target 345. A subtotal of 1 adds s = -1 to the entry.
        For i = 0 To UBound(a)
            subtotal = 0
            f1 = Split(a(i), "->")(0)
            If f1.IndexOf(":") >= 0 Then
                strSplit = f1.Split(":")
                f1 = strSplit(0)
                If IsNumeric(strSplit(1)) Then
                    subtotal = CInt(strSplit(1))
                End If

            End If
            f2 = Split(a(i), "->")(1)
            pubfunc.f_appItemToList(f2, msFillFlds, ",", True)

            If Not m_bCallByTodoBatch Then
                ' Targets missing from the template are skipped. The template gives the target's
                ' own row and column, and the repeat axis is then replaced by the clicked row or
                ' column according to the table style and head mark.
                rcFld = moTpRoot.SelectSingleNode("ts/t/f[@i=" & f2 & "]")
                If rcFld Is Nothing Then
                    Continue For
                End If

                r1 = rcFld.GetAttribute("r1")
                c1 = rcFld.GetAttribute("c1")
                Select Case t.Style
                    Case CESEnum_TabStyle.ESSHEET_BIGHEAD2_ONE
                        r1 = Num
                    Case CESEnum_TabStyle.ESSHEET_BIGHEAD1_UP
                        c1 = col
                    Case CESEnum_TabStyle.ESSHEET_BIG_HEAD_DEFINED
                        If f.HeadMark = 1 Then
                            r1 = Num
                        ElseIf f.HeadMark = 2 Then
                            c1 = col
                        Else
                            r1 = Num
                            c1 = col
                        End If
                End Select
            End If

            ''生成数组
            ht = New Hashtable
            ' The sheet index is zero-based, which is why SheetId - 1 is used here and when
            ' reading ArrV.
            ht.Add("t", f.SheetId - 1)
            ht.Add("r", r1)
            ht.Add("c", c1)
            ht.Add("fmColInGrid", htCol(f1.ToString))
            ht.Add("v", "")
            ht.Add("txt", "")
            If rcFld IsNot Nothing Then
                ht.Add("bt", rcFld.GetAttribute("bt"))
            End If
            ht.Add("src", "")
            ht.Add("picNo", "")
            ht.Add("fld", f2)

            If Not m_bCallByTodoBatch Then
                ' When the target cell's "mr" item is positive, the current value is read from the
                ' cell that many rows above. Otherwise it is read from the cell itself. Batch
                ' calls have no ArrV to read.
                If Me.thisBookData.ArrV(f.SheetId - 1)(r1)(c1).item("mr") IsNot Nothing AndAlso Me.thisBookData.ArrV(f.SheetId - 1)(r1)(c1).item("mr") > 0 Then
                    ht.Add("val", Me.thisBookData.ArrV(f.SheetId - 1)(r1 - Me.thisBookData.ArrV(f.SheetId - 1)(r1)(c1).item("mr"))(c1).item("v"))
                Else
                    ht.Add("val", Me.thisBookData.ArrV(f.SheetId - 1)(r1)(c1).item("v"))
                End If
            End If


            ht.Add("rtfid", f2)
            If subtotal = 1 Then
                ht.Add("s", -1)
            End If
            fmList.Add(ht)
        Next

        ' Styles other than DEFINED are sent as Style - 1. DEFINED uses the field's head mark,
        ' with 0 sent as 1.
        Dim tabStyle As Integer
        If t.Style <> CESEnum_TabStyle.ESSHEET_BIG_HEAD_DEFINED Then
            tabStyle = t.Style - 1
        Else
            If f.HeadMark = 0 Then
                tabStyle = 1
            Else
                tabStyle = f.HeadMark
            End If
        End If

        '注意，此处写法必须和PopupCalendar.vb.Page_Load中的写法对应
        k = "var maFillFld=eval(""" & JsonTools.toJson(fmList, True) & """);"
        ' The tab style, repeat count, fill list, total columns and multi-select flag set up the
        ' client grid through initDtGrid. The list name and book key are JavaScript-encoded before
        ' they are put inside quotes.
        k = k & "var miTabStyle=" & tabStyle & ";var miTabNum=" & Me.ViewState("TabNum") & ";"
        k = k & "var fillFlds=""" & msFillFlds & """;"

        k = k & "var displayTotalFmCols=""" & hiddenProperty & """;"
        k = k & "initDtGrid('dtGrid'," & tabStyle & "," & Me.ViewState("isMultiSel").ToString.ToLower & ");"
        k = k & "ESWeb.res[""00425""] = '" & mRm.GetString("S00425") & "';"
        k = k & "m_sTName='" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Me.ViewState("name"))) & "';"
        k = k & "m_sKK='" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Me.ViewState("thisBookKey"))) & "';"

        Me.ViewState("arrFill") = k
        ht = Nothing
        fmList = Nothing
        rcFld = Nothing
    End Sub

    ''' <summary>
    ''' List-only variant of the script: a single fill entry that points at the return-text column,
    ''' or column 1 when there is none, with tab style and count 0, no fill fields and an empty book
    ''' key.
    ''' </summary>
    Private Sub MakeArrFill_()


        Dim ht As Hashtable
        Dim k As String
        Dim mark As Integer

        Dim sListFill As String
        Dim fmColIndex As Integer
        For i As Integer = 0 To Me.a_oList.CountListFld - 1
            If Me.a_oList.ListFld(i).IsReturnText Then
                sListFill = Me.a_oList.ListFld(i).FldId
                fmColIndex = i + 1
                Exit For
            End If
        Next
        If Len(sListFill) = 0 Then
            sListFill = Me.a_oList.ListFld(0).FldId
            fmColIndex = 1
        End If

        ht = New Hashtable
        ht.Add("fmColInGrid", fmColIndex)
        ht.Add("v", "")

        Dim fmList As New ArrayList

        fmList.Add(ht)

        '注意，此处写法必须和PopupCalendar.vb.Page_Load中的写法对应
        k = "var maFillFld=eval(""" & JsonTools.toJson(fmList, True) & """);"
        ' The variable names match those written by MakeArrFill, so the client code can read
        ' either script.
        k = k & "var miTabStyle=0;var miTabNum=0;"
        k = k & "var fillFlds="""";"
        k = k & "var canExpend=""0"";"
        k = k & "var displayTotalFmCols="""";"
        k = k & "initDtGrid('dtGrid',0,false);"
        k = k & "ESWeb.res[""00425""] = '" & mRm.GetString("S00425") & "';"
        k = k & "m_sTName='" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Me.ViewState("name"))) & "';"

        k = k & "m_sKK='';"

        Me.ViewState("arrFill") = k
    End Sub

    '分类确定后增加搜索条件
    Private Sub addSearch(ByVal iNum As Integer, Optional ByVal iStart As Integer = 0)

    End Sub

    '加载查询控件
    Private Function setSearchDll() As Boolean
        ' Builds keys of the form prefix + FldId + "_" + BaseType. The prefix is "s" for BaseType
        ' 2 and "i" otherwise. Example: field 5 of type 2 gives "s5_2". setOpDll reads that prefix
        ' to choose the operators.
        If Not GetListObj() Then Return False


        Dim iEnd As Integer
        Dim i, j As Integer
        Dim s As String
        Dim dyType As Integer '1、日期  2、字符串  3、数字
        Dim bIsNew As Boolean
        Dim tr As HtmlTableRow
        Dim ddl As DropDownList
        Dim tb As TextBox
        Dim bb As Button
        Dim last As String
        Dim htmlc As LiteralControl
        Dim fullName As String
        Dim funcName As String

        Dim htmlT As New Hashtable
        For i = 0 To Me.a_oList.CountListFld - 1
            With Me.a_oList.ListFld(i)
                If .BaseType = 2 Then
                    htmlT.Add("s" & .FldId & ("_" & .BaseType), .FldName)
                Else
                    htmlT.Add("i" & .FldId & ("_" & .BaseType), .FldName)
                End If

            End With
        Next

        iEnd = Me.moSName.Count
        Dim l As Integer = Me.ViewState("SearchNum")

        htmlT = Nothing
    End Function
    ''' <summary>
    ''' Fills the operator dropdown at the given position. Values starting with "s" get the
    ''' resource-named operator and "=", and all others get =, &gt;, &gt;=, &lt; and &lt;=.
    ''' </summary>
    Private Sub setOpDll(iIndex As Integer)
        Dim htmlT As New ArrayList
        If Me.moSName(iIndex).SelectedItem.Value.StartsWith("s") Then
            htmlT.Add(mRm.GetString("S00073"))
            htmlT.Add("=")
        Else
            htmlT.Add("=")
            htmlT.Add(">")
            htmlT.Add(">=")
            htmlT.Add("<")
            htmlT.Add("<=")
        End If
        Me.moSOp(iIndex).DataSource = htmlT
        Me.moSOp(iIndex).DataBind()
        htmlT = Nothing
    End Sub

    Private Sub dropDownList_Click(sender As Object, e As EventArgs)
        Dim s As Object
        ' Mid(ID, 11) takes the ID from its 11th character on, which must be the numeric index of
        ' the dropdown.
        s = Mid(CType(sender, DropDownList).ID, 11)
        setOpDll(CInt(s))
    End Sub

    ''' <summary>
    ''' Counts the empty value boxes and raises SearchNum while at most two are empty.
    ''' </summary>
    Private Sub textBox_Changed(sender As Object, e As EventArgs)
        Dim i, num As Integer
        Dim last As String
        num = 0
        For i = 0 To Me.moSName.Count - 1
            If Me.moSValue(i).Text = "" Then
                num = num + 1
            End If
        Next
        If num <= 2 Then
            Me.ViewState("SearchNum") += 1

        End If
    End Sub

    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
    End Sub

    Private Sub dtGrid_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dtGrid.ItemDataBound
        ' In single select the checkbox column is hidden. In multi-select the header cell gets a
        ' select-all box, and each row gets a box whose onclick undoes a direct click on it.
        If Not Me.ViewState("isMultiSel") Then
            e.Item.Cells(0).Attributes("style") = "display:none;"
        Else
            If e.Item.ItemIndex = -1 Then ' title item
                e.Item.Cells(0).Controls.Clear()
                e.Item.Cells(0).Controls.Add(New LiteralControl("<input type='checkbox' id='chkAll'/>&nbsp;全选"))
            ElseIf e.Item.ItemIndex >= 0 Then
                e.Item.Cells(0).Controls.Add(New LiteralControl("<input type='checkbox' onclick='this.checked=!this.checked'/>"))
                e.Item.Cells(0).Attributes("style") = " text-align:center; width:50px;"
            End If

        End If

        ' Only data rows, not header or footer, get picture and link markup.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then

            MarkPicOrLink(e)

        End If

    End Sub

    ''' <summary>
    ''' Loads the list named in ViewState("name") once per request and caches it in a_oList. On a
    ''' repository error vbObjectError is subtracted from the error number before it is shown, and
    ''' False is returned.
    ''' </summary>
    Private Function GetListObj() As Boolean
        If a_oList Is Nothing Then
            a_oList = m_oListRepo.GetOne(Me.ViewState("name").ToString)
            If m_oListRepo.ErrNumber <> 0 Then
                errWindow.errDebug(Me, m_oListRepo.ErrNumber - vbObjectError, m_oListRepo.ErrDescription, True)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Non-numeric input becomes 2000 and values under 16 become 16. Example: "abc" gives 2000 and
    ''' "5" gives 16. The grid is then queried again with the new size.
    ''' </summary>
    Private Sub txtPageSize_TextChanged(sender As Object, e As EventArgs) Handles txtPageSize.TextChanged
        If Not IsNumeric(Me.txtPageSize.Text) Then
            Me.txtPageSize.Text = 2000
        End If
        If CDbl(Me.txtPageSize.Text) < 16 Then
            Me.txtPageSize.Text = 16
        End If
        setdbgrid()
    End Sub

    '建立树
    Private Sub BuildTree()
        ' Chooses the side tree. A list with groups gets a tree of the distinct group values.
        ' GrpType GrpOther gets a standard tree found through the first tree-linked field. Any
        ' other list hides the search and image cells.
        Dim nn As New Boolean


        Dim tNode As New TreeNode
        Dim sKey As String
        Dim sRootKey As String
        Dim sFKey As String
        Dim sText As String
        Dim rs As CLDBCommon.IESRecordset
        Dim sNodeName() As String
        Dim n As New Hashtable
        Dim sGrpFld As String
        Dim i, j As Integer
        Dim cond As String
        Dim m_sFld As String


        '选择生成分组类型
        If a_oList.HasGrp Then
            ' The specs chosen by initPara are put back before ExecuteGrp reads the group rows.
            Me.a_oList.ExpSpec = Me.ViewState("ExpSpec")
            Me.a_oList.GrpSpec = Me.ViewState("GrpSpec")
            rs = m_oListRepo.ExecuteGrp(a_oList, 0, 1, Nothing, "", "",
                                        thisBook.kk)
            If m_oListRepo.ErrNumber <> 0 Then
                errWindow.errDebug(Me, m_oListRepo.ErrNumber, m_oListRepo.ErrDescription, True)
                Exit Sub
            End If


            ' Without fields or group rows the tree shows only the root text.
            If a_oList.CountListFld = 0 Or rs.rowCount = 0 Then
                Me.tv.Nodes.Add(New TreeNode(mRm.GetString("S00107"), mRm.GetString("S00107")))
                Exit Sub
            End If
            '设置根节点的关键字
            For i = 0 To Me.a_oList.CountListFld - 1
                With Me.a_oList.ListFld(i)
                    If .IsGrp Then
                        ' ViewState("m_sFld") collects the indexes of the group fields in order,
                        ' such as "0,2". tv_SelectedNodeChanged maps tree depth to these indexes.
                        Me.ViewState("m_sFld") = IIf(Me.ViewState("m_sFld") = "", i.ToString, Me.ViewState("m_sFld") & "," & i.ToString)
                        sGrpFld = IIf(sGrpFld = "", .DispName, sGrpFld & "," & .DispName)
                    End If
                End With
            Next

            If sGrpFld = "" Then Exit Sub

            ' Each group row becomes a key path below the root text: root\value1\value2. BuildData
            ' registers each level under the previous one. Example: values A and B give root\A
            ' under root and root\A\B under root\A. An empty value still adds a "\" level.
            For i = 0 To rs.rowCount - 1
                sRootKey = mRm.GetString("S00107")
                sFKey = mRm.GetString("S00107")

                For j = 0 To rs.fieldCount - 1
                    ' A recordset column counts as a group column when its name is one of the
                    ' group fields' display names.
                    If InStr("," & sGrpFld & ",", "," & rs.fieldName(j) & ",") > 0 Then
                        If CType(rs.fields(j).value, String).ToString = "" Then
                            sRootKey = sRootKey & "\"
                        Else
                            sRootKey = sRootKey & "\" & CType(rs.fields(j).value, String).ToString
                        End If
                        BuildData(n, sRootKey, sFKey, CType(rs.fields(j).value, String))
                        sFKey = sRootKey
                    End If
                Next
                rs.MoveNext()
            Next
            showTree(tv.Nodes, n, mRm.GetString("S00107"))
            Exit Sub
        ElseIf a_oList.GrpType = CESEnum_ListGrpType.GrpOther Then
            Me.ViewState("GrpOther") = True
            Me.tv.Visible = True

            ' Display is True when the field has no TreeFldId, in which case the node text is used
            ' as the filter value. Otherwise the node key is used.
            For i = 0 To Me.a_oList.CountListFld - 1
                With Me.a_oList.ListFld(i)
                    If .TreeId <> 0 Then '标准树字段
                        mlTreeId = .TreeId
                        Me.ViewState("Display") = IIf(.TreeFldId <> 0, False, True)
                        Me.ViewState("ListFldId") = .FldId
                        Exit For
                    End If
                End With
            Next
            BuildStdTreeGrp()
        Else
            tdSearch.Visible = False
            tdImg.Visible = False
            Exit Sub
        End If

    End Sub
    '标准分类列表
    Private Sub BuildStdTreeGrp()
        ' Loads the standard tree, makes sure its local table exists, and reads the k, v and fk
        ' columns from "Tree_" & id. Keys are prefixed with "N", and rows without a parent key
        ' hang under the root. Example: k 12 with fk 3 gives node N12 under N3. Tree style 0
        ' forces the node text to be used as the filter value.
        Dim conn As CLDBCommon.IDBAccessor
        Dim sqlStr As String
        Dim n As New Hashtable
        Dim i As Integer
        Dim sNodeName() As String
        Dim rs As CLDBCommon.IESRecordset, sp As New CLDBCommon.cESParams
        Dim iRcTotal As Long
        Dim sRootKey As String
        Dim sFKey As String, sText As String

        n = New Hashtable
        Dim stdTree As New ESStdTree
        stdTree = m_oTreeRepo.GetOne(mlTreeId)
        If m_oTreeRepo.ErrNumber <> 0 Then Err.Raise(m_oTreeRepo.ErrNumber, , m_oTreeRepo.ErrDescription)
        If stdTree.Style = 0 Then
            Me.ViewState("Display") = True
        End If

        conn = thisConn.localDba
        If Not m_oTreeRepo.CreateLocalData(thisConn.localDBKey, stdTree, m_iNodeCount, "", "", Nothing) Then
        Else
            If m_oTreeRepo.ErrNumber <> 0 Then Err.Raise(m_oTreeRepo.ErrNumber, , m_oTreeRepo.ErrDescription)
        End If
        rs = conn.SelectTable("Tree_" & stdTree.Id, "k,v,fk", sp, Nothing, Nothing, Nothing)
        With rs
            ' An empty tree table leaves the tree without nodes.
            If .eof Then
                rs = Nothing
                Exit Sub
            End If
            For i = 0 To .rowCount - 1
                sRootKey = "N" & CType(.fields("k").value, String)
                sFKey = CType(.fields("fk").value, String)
                If sFKey = "" Then
                    sFKey = mRm.GetString("S00107")
                Else
                    sFKey = "N" & sFKey
                End If
                sText = CType(.fields("v").value, String)
                BuildData(n, sRootKey, sFKey, sText)
                .MoveNext()
            Next
        End With
        showTree(tv.Nodes, n, mRm.GetString("S00107"))

    End Sub

    '生成树节点信息
    Private Sub BuildData(ByRef oHash As Hashtable, ByVal sKey As String, ByVal sFKey As String, ByVal sText As String)
        ' Keeps a hash from node key to node entry, holding text, parent key and child keys.
        ' Missing keys for the node or its parent are added as placeholders. When both already
        ' existed and the node already has text, nothing changes. This keeps a shared path level
        ' from being added twice. Example: rows A\B and A\C both pass level A, and only the first
        ' attaches A to the root.
        Dim bNodeExist, bRootNodeExist As Boolean
        Dim oChildNode As nodeValue
        Dim oRootNode As nodeValue
        Dim oNode As nodeValue

        bNodeExist = True
        bRootNodeExist = True
        oNode = oHash(sKey)
        '根节点包含当前节点
        If Not oHash.ContainsKey(sKey) Then
            oHash.Add(sKey, oChildNode)
            bNodeExist = False
        Else
            ' A key that exists without text is a placeholder created earlier as someone's parent.
            ' It still needs its text and a place in its own parent's child list.
            If oNode.text Is Nothing Then
                bNodeExist = False
            End If
        End If
        '父节点包含当前节点
        If Not oHash.ContainsKey(sFKey) Then
            oHash.Add(sFKey, oChildNode)
            bRootNodeExist = False
        End If
        '如果根节点不为新创建的节点，说明已经执行过了。子节点已经加了父节点跟父节点上。
        If bNodeExist And bRootNodeExist Then
            Exit Sub
        End If

        oNode.parent = sFKey
        oNode.text = sText

        oRootNode = oHash(sFKey)
        If oRootNode.children Is Nothing Then
            ReDim oRootNode.children(0)
        Else
            ReDim Preserve oRootNode.children(UBound(oRootNode.children) + 1)
        End If
        oRootNode.children(UBound(oRootNode.children)) = sKey

        '重新赋值
        oHash(sKey) = oNode
        ' The changed entries are written back into the hash so the updates are kept.
        oHash(sFKey) = oRootNode
    End Sub

    ''' <summary>
    ''' Adds the node for oRootKey to the collection and then recurses into its children in the
    ''' order BuildData recorded them. The node value is set to the hash key, which
    ''' tv_SelectedNodeChanged later splits or trims. Every node except the root starts collapsed.
    ''' </summary>
    Public Sub showTree(ByVal nodes As TreeNodeCollection, ByRef oNodes As Hashtable, ByVal oRootKey As String)
        Dim oChildNode As TreeNode
        Dim oChildkey As String
        Dim oNode As nodeValue
        Dim oRootNode As TreeNode
        '如果树在根节点下不包含子节点

        If Not oNodes.ContainsKey(oRootKey) Then
            Exit Sub
        End If

        oRootNode = New TreeNode
        oNode = oNodes(oRootKey)

        If oRootKey <> mRm.GetString("S00107") Then
            oRootNode.Expanded = False
        End If



        oRootNode.Text = oNode.text
        oRootNode.Value = oRootKey
        nodes.Add(oRootNode)

        If oNode.children IsNot Nothing Then
            For Each oChildkey In oNode.children
                showTree(oRootNode.ChildNodes, oNodes, oChildkey)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Session("filter") is copied into ViewState so the search filter stays with this page's later
    ''' postbacks.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Me.ViewState("filter") = Session("filter")
        setdbgrid()
    End Sub

    ''' <summary>
    ''' Turns the chosen node into a tree filter. In group mode it walks from the node up to the
    ''' root, adding one equality condition per level for the group field at that depth. In
    ''' standard-tree mode it filters the tree-linked field by the values of the node and all its
    ''' descendants. The filter is saved in the session and the grid is queried again.
    ''' </summary>
    Protected Sub tv_SelectedNodeChanged(sender As Object, e As EventArgs) Handles tv.SelectedNodeChanged
        Dim node As New TreeNode
        Dim conds As XmlElement
        Dim cond As XmlElement
        Dim xDoc As New XmlDocument
        Dim fldArr() As String
        Dim nodeArr() As String
        Dim i As Integer
        Dim k, v As String
        Dim allCondItem As CESType_DataFilterCondItem
        Dim m_sFld As String
        Me.m_oTreeFilter.CondList.Clear()


        If Not GetListObj() Then Exit Sub

        node = Me.tv.SelectedNode

        If Not Me.ViewState("GrpOther") Then
            conds = xDoc.CreateElement("conds")
            fldArr = Split(Me.ViewState("m_sFld"), ",")
            nodeArr = Split(node.Value, "\")
            ' For a group path, the depth index is the number of path parts minus 2. Example:
            ' root\A\B has 3 parts, so i is 1: B is matched to the group field at fldArr(1), then
            ' its parent A to the one at fldArr(0). The root alone gives -1 and no conditions.
            i = UBound(nodeArr) - 1

            If Me.ViewState("m_sFld") <> "" And i > -1 Then
                While node.Text <> mRm.GetString("S00470")
                    If i = -1 Then
                        Exit While
                    End If
                    cond = xDoc.CreateElement("cond")
                    With cond
                        .SetAttribute("f", Me.a_oList.ListFld(fldArr(i)).RealName)
                        .SetAttribute("op", "=")
                        .SetAttribute("v", node.Text)
                    End With
                    conds.AppendChild(cond)

                    allCondItem = New CESType_DataFilterCondItem
                    allCondItem.FName = Me.a_oList.ListFld(fldArr(i)).RealName
                    allCondItem.op = "="
                    ' Group values are put in double quotes in the condition object but not in the
                    ' XML copy.
                    allCondItem.v = """" & node.Text & """"
                    allCondItem.BaseType = Me.a_oList.ListFld(fldArr(i)).BaseType
                    Me.m_oTreeFilter.CondList.Add(allCondItem)
                    node = node.Parent
                    i = i - 1
                End While
            End If

            If conds.ChildNodes.Count > 0 Then
                Me.ViewState("sGrpFilter") = conds.OuterXml
            Else
                Me.ViewState("sGrpFilter") = ""
            End If
        Else
            msStdFilter = ""
            If node.Value <> mRm.GetString("S00107") Then
                Dim valStr As String
                ' getValue joins the values of the node and all its descendants with cstSplitInV.
                getValue(valStr, node)

                ' A leaf value with spaces is quoted as one phrase. When the joined value has no
                ' spaces, the separators become spaces. Example: A with children B and C gives "A
                ' B C".
                If valStr.Contains(" ") AndAlso node.ChildNodes.Count = 0 Then
                    valStr = """" & valStr & """"
                End If

                If Not valStr.Contains(" ") Then
                    valStr = valStr.Replace(cstSplitInV, " ")
                End If


                conds = xDoc.CreateElement("filter")
                conds.SetAttribute("op", "and")
                cond = xDoc.CreateElement("cond")
                conds.AppendChild(cond)
                With cond
                    .SetAttribute("op", 1)
                    .SetAttribute("op1", "=")
                    .SetAttribute("v1", valStr)
                    .SetAttribute("rtfId", Me.ViewState("ListFldId"))
                    .SetAttribute("v2", "")
                    .SetAttribute("itemData", "")
                End With


                If conds.HasChildNodes Then
                    ' Kept in msStdFilter so getDataFilter can merge it during the setdbgrid call
                    ' below.
                    msStdFilter = conds.OuterXml
                End If
                allCondItem = New CESType_DataFilterCondItem
                allCondItem.op = "="
                allCondItem.FName = a_oList.TreeLinkFldName()
                allCondItem.v = valStr
                allCondItem.BaseType = Me.a_oList.TreeLinkFldBaseType()
                Me.m_oTreeFilter.CondList.Add(allCondItem)
            End If

        End If

        ' Saved so later queries with no search conditions, such as paging or sorting, keep this
        ' selection.
        If Not Me.m_oTreeFilter Is Nothing Then
            Session("popupListTreeFilter") = m_oTreeFilter
        End If

        setdbgrid()
    End Sub

    ''' <summary>
    ''' Appends the value of this node and then, depth-first, those of its descendants. With Display
    ''' set it uses the node text. Otherwise it uses the node value without its first character,
    ''' which removes the "N" added in BuildStdTreeGrp.
    ''' </summary>
    Private Sub getValue(ByRef v As String, Node As TreeNode)

        Dim childNode As TreeNode
        Dim m_Value As String
        Dim i As Integer

        If ViewState("Display") Then
            m_Value = Node.Text
        Else
            m_Value = Mid(Node.Value, 2)
        End If
        pubfunc.f_appItemToList(m_Value, v, cstSplitInV, True)

        If Node.ChildNodes.Count = 0 Then Exit Sub

        For i = 0 To Node.ChildNodes.Count - 1
            childNode = Node.ChildNodes(i)
            If childNode IsNot Nothing Then
                getValue(v, childNode)
            End If
        Next

    End Sub

    ''' <summary>
    ''' setdbgrid reads txtFuzzy itself, so a plain re-query applies the fuzzy text.
    ''' </summary>
    Private Sub btnFuzzy_Click(sender As Object, e As EventArgs) Handles btnFuzzy.Click
        setdbgrid()
    End Sub

    ''''grid右侧已选数据的添加删除按钮
    Private Sub dtGridSelect_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dtGridSelect.ItemDataBound

        ' Only multi-select has a selection grid. Each of its data rows gets a close image in the
        ' first cell that calls the client deleteSelectGridRow.
        If Not Me.ViewState("isMultiSel") Then
            Exit Sub
        End If


        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then

            MarkPicOrLink(e)

            If e.Item.ItemIndex >= 0 Then
                e.Item.Cells(0).Attributes("style") = "text-align:center;cursor: pointer;"
                e.Item.Cells(0).Controls.Add(New LiteralControl("<img src='../Images/close.gif' onclick='deleteSelectGridRow(this)'/>"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks up each cell of a data row, using cell index i as the data column index. Cells
    ''' starting with a space keep their spacing. Empty cells get an empty "v" attribute, and their
    ''' text is blanked except in column 0. Cells in the picture columns (ViewState PicCols) and
    ''' link columns (ViewState LinkCols) become anchors that call GetImageAndShow with 1 or 2. A
    ''' cell marked picLoaded "1" instead links straight to its src attribute.
    ''' </summary>
    Private Sub MarkPicOrLink(e As DataGridItemEventArgs)
        Dim _tc As TableCell
        Dim s, s1, ItemLink As String
        Dim isSelectedItem As Boolean
        Dim i As Integer

        s = ViewState("PicCols")
        ItemLink = ViewState("LinkCols")

        For i = 0 To e.Item.Cells.Count - 1
            _tc = e.Item.Cells(i)
            s1 = _tc.Text
            If Len(s1) > 0 AndAlso Left(s1, 1) = " " Then
                _tc.Attributes("style") = "white-space:pre;"
            End If
            If IsDBNull(e.Item.DataItem(i)) OrElse e.Item.DataItem(i).ToString = "" Then
                _tc.Attributes.Add("v", "") '辅助控件中通过此属性判断本列还未搜索，否则，它认为本列表已经搜索，仅仅只是没有找到记录而已！
                If i <> 0 Then
                    _tc.Text = ""
                End If
            End If

            If Not String.IsNullOrEmpty(s) AndAlso pubfunc.f_itemExists(i, s, ",") Then
                If Not IsDBNull(e.Item.DataItem(i)) AndAlso e.Item.DataItem(i).ToString <> "" Then
                    s1 = e.Item.DataItem(i)
                    If _tc.Attributes("picLoaded") = "1" Then
                        _tc.Controls.Add(New LiteralControl("<a href='" & _tc.Attributes("src") & "'>" & s1 & "</a>"))
                    Else
                        _tc.Attributes.Add("v", "") '辅助控件中通过此属性判断本列还未搜索，否则，它认为本列表已经搜索，仅仅只是没有找到记录而已！
                        _tc.Attributes.Add("picNo", s1)
                        _tc.Attributes.Add("picLoaded", "0")
                        _tc.Controls.Add(New LiteralControl("<a href='#' onclick='javascript:GetImageAndShow(event,1)'>" & s1 & "</a>"))
                    End If

                End If
            End If
            If Not String.IsNullOrEmpty(ItemLink) AndAlso pubfunc.f_itemExists(i, ItemLink, ",") Then
                If Not IsDBNull(e.Item.DataItem(i)) AndAlso e.Item.DataItem(i).ToString <> "" Then
                    s1 = e.Item.DataItem(i)
                    If _tc.Attributes("picLoaded") = "1" Then
                        _tc.Controls.Add(New LiteralControl("<a href='" & _tc.Attributes("src") & "'>" & s1 & "</a>"))
                    Else
                        _tc.Attributes.Add("v", "") '辅助控件中通过此属性判断本列还未搜索，否则，它认为本列表已经搜索，仅仅只是没有找到记录而已！
                        _tc.Attributes.Add("picNo", s1)
                        _tc.Attributes.Add("picLoaded", "0")
                        _tc.Controls.Add(New LiteralControl("<a href='#' onclick='javascript:GetImageAndShow(event,2)'>" & s1 & "</a>"))
                    End If

                End If
            End If
        Next
    End Sub

End Class
End Namespace
