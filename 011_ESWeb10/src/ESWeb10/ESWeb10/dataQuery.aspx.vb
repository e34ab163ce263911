' Shows the records of one report (Session "repref") as a paged main grid, dbGrid0, with per-row
' action links, and under it one grid per detail table, filled for the rcId of the selected main
' row. On the first request Page_Load works out whether the template is web fillable and calls
' setdbgrid. setdbgrid loads the table list, fetches one page through cGetData and hands it to
' showGrid, which builds a DataTable and binds it; adjustMenu then trims the action cells row by
' row, BindPic wraps picture and link cells, and newDetailTable builds each detail grid with its
' own pager. Paging, sorting, selection and grid commands change ViewState or Session values and
' call setdbgrid again; Page_LoadComplete rebuilds on any postback where no handler did, tracked
' by m_bSetdbgridDone. A recordset column n shows up in main-grid cell n + miFixCol, so the fixed
' template columns must come first.
Imports CLDBCommon
Imports ESCal
Imports ESWeb10.ESWeb10.inc
Imports System.Xml
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Runtime.InteropServices
Imports System.Text

Namespace ESWeb10.ESWeb10
Partial Public Class Appfunc_dataQuery
    Inherits ESBasePage

#Region "私有变量"
    ''' <summary>
    ''' Sort column and direction parsed by publicCls.getOrderInfo; setdbgrid and every
    ''' newDetailTable call overwrite them in turn, so they hold the values of the last grid built.
    ''' </summary>
    Private sOrdByFld As String = ""
    Private iOrdBy As Long = 0
    Private aepUrl As String
    ''' <summary>
    ''' When this setting is 1, grid_itemDataBound makes the open link call window.open instead of
    ''' setting an href with target _blank.
    ''' </summary>
    Private miNoCopy As Integer = WebPubFunc.GetSettings("noCopy", 0)
    ''' <summary>
    ''' Cell texts longer than this many characters are cut in grid_itemDataBound; 0 turns cutting
    ''' off. With 50, an 80-character text shows its first 50 characters followed by " ...".
    ''' </summary>
    Private mIMaxLen As Integer = WebPubFunc.GetSettings("dataMaxLen", 50)
    ''' <summary>
    ''' True when the HeaderStyleWrap setting is 0; when False, grid_itemDataBound gives every
    ''' header cell nowrap.
    ''' </summary>
    Private mbStyleWrap As Boolean = (CInt(WebPubFunc.GetSettings("HeaderStyleWrap", 0)) = 0)
    ''' <summary>
    ''' setdbgrid sets this to 0 unless Session "flag" is "TR".
    ''' </summary>
    Private miMultiUpd As Integer = -1 'multiple user update check
    ''' <summary>
    ''' Number of fixed template columns in dbGrid0, added to every thisColIndex position to reach
    ''' the matching data cell. setdbgrid resets it from dbGrid0.Columns.Count; the starting 12
    ''' matches the 12 colHeader entries and is what postback handlers use before setdbgrid runs.
    ''' </summary>
    Private miFixCol As Integer = 12 'fix colunm and width index
    ''' <summary>
    ''' Only when this is True does setdbgrid ask the ACL for read rights; otherwise bCanRead stays
    ''' False and the checkbox column and both export controls are hidden.
    ''' </summary>
    Private mbCanExport As Boolean = (CInt(WebPubFunc.GetSettings("exprotExlToLocal", 0)) <> 0) '是否可以导出
    Private selbgcolor As String = "" '选中背景色
    Private turnflag As String = ""

    ''' <summary>
    ''' Keyed by lower-case grid ID: the largest byte count of visible cell text in any row,
    ''' gathered in grid_itemDataBound during DataBind and passed to SetGridWrapOrNo after it.
    ''' </summary>
    Private m_hMaxCharCount As New Hashtable

    ''' <summary>
    ''' Set just before each DataBind (hidden list of the main grid, or of the detail grid being
    ''' built), so the width count in grid_itemDataBound skips those columns.
    ''' </summary>
    Private m_sHiddenCols As String = "" '隐藏列的index(这里指在dbgrid中的column index)

    ''' <summary>
    ''' Grid style from Session "GridStyleStructure", set in Page_Load; page size, colors, fonts and
    ''' the alternating-row flag all come from here.
    ''' </summary>
    Public thisstyle As styleInfo
    ''' <summary>
    ''' Item 0 is the main table and items 1 and up are detail tables, loaded by
    ''' ESVbPub.GetTabs_new_.
    ''' </summary>
    Private m_oTabsNew As ESRtTables
    ''' <summary>
    ''' Set in showGrid when any row has a non-empty work item id.
    ''' </summary>
    Private m_bHasWi As Boolean
    ''' <summary>
    ''' Positions of the system columns (rcId, wiId, lock state, rights flags) inside the recordset.
    ''' GetHiddenColsNew fills it and it is kept in ViewState so postback handlers can read cells
    ''' before the grid is rebound.
    ''' </summary>
    Private thisColIndex As colIndex
    ''' <summary>
    ''' When False, adjustMenu removes redo, undo and update links on every row.
    ''' </summary>
    Private m_bWebFillable As Boolean = True '是否Web可录入的

    ''' <summary>
    ''' The values are used directly as cell indices of dbGrid0 rows, e.g. colHeader.delete is cell
    ''' 8 and colHeader.open is cell 4.
    ''' </summary>
    Public Enum colHeader '这些顺序应该和 DbGrid0 的 column 顺序保持一致
        chkbox
        rcId
        detail
        proc
        open
        redo
        undo
        update
        delete
        lock
        unlock
        reldoc
    End Enum

    ''' <summary>
    ''' Set at the start of setdbgrid so Page_LoadComplete does not rebuild the grid a second time
    ''' in the same request.
    ''' </summary>
    Private m_bSetdbgridDone As Boolean = False

    ''' <summary>
    ''' Comma lists of main-table column names (alias when set) whose base type is picture or link
    ''' file, from GetPicLinkColsInTables.
    ''' </summary>
    Private m_sPicCols, m_sLinkCols As String
    ''' <summary>
    ''' Same lists for detail tables: entry i belongs to table i + 1 of m_oTabsNew.
    ''' </summary>
    Private m_arrPicCols(), m_arrLinkCols() As String
    ''' <summary>
    ''' Indexed [row, n-th link column of that row], each entry "LinkNo|display", filled by
    ''' MakeLinkNos and read while rows are copied.
    ''' </summary>
    Private m_arrLinkNos(,) As String = Nothing
    ''' <summary>
    ''' Picture cells keyed "tableId-rowIndex-column" with a 1-based column and tableId 0 for the
    ''' main grid; the value is the cell value passed to GetPic.
    ''' </summary>
    Private m_arrPicN As New Hashtable
    ''' <summary>
    ''' Link cells with the same key format; the value is the LinkNo passed to GetLinkFile.
    ''' </summary>
    Private m_arrLinkN As New Hashtable
    ''' <summary>
    ''' Table id to (1-based recordset column to field definition), used by GetColSpecBaseType to
    ''' find case-link columns.
    ''' </summary>
    Private FieldMaps As New Dictionary(Of Integer, Dictionary(Of Integer, ESRtField))
#End Region

#Region "私有过程"
    ''' <summary>
    ''' Syncs the pager controls with ViewState: page numbers are shown 1-based, and on the first or
    ''' last page the button pair is replaced by its plain label, so with a single page all four
    ''' buttons are labels.
    ''' </summary>
    Private Sub ShowButton()
        Me.btnGo.Visible = True
        Me.lblCurPage.Text = Me.ViewState("CurrentPageIndex") + 1
        Me.txtCurPage.Text = Me.lblCurPage.Text
        Me.lblPageNum.Text = Me.ViewState("PageCount")
        ' The label text is compared as a number through late binding, so "1" equals 1.
        If Me.lblCurPage.Text = 1 Then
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
        ' Text against text: on page 3 of 3 both labels read "3" and next/last turn into labels.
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
    ''' Sort handler for detail grids, attached in newDetailTable. It toggles the stored "column
    ''' direction" string kept under "sort" plus the grid ID (for example "sortdbGrid5"), which
    ''' newDetailTable reads to sort its DataView, then rebuilds the page.
    ''' </summary>
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        Dim stmp As String = ViewState("sort" & sender.id)
        Dim strDatGrd As String
        Dim strAD As String
        ' An empty stored value, as set on first build, has no direction and always starts
        ' ascending.
        If stmp.ToLower.IndexOf(" desc") = -1 And stmp.ToLower.IndexOf(" asc") = -1 Then
            strAD = " asc"
        Else
            ' The stored column is the text before the first space of "column asc" or "column
            ' desc".
            strDatGrd = stmp.Substring(0, stmp.IndexOf(" "))
            If strDatGrd = e.SortExpression Then
                ' Clicking the same column flips it: "amount asc" becomes "amount desc" and
                ' "amount desc" becomes "amount asc"; a different column starts at asc.
                If stmp.ToLower.IndexOf(" asc") = -1 Then
                    strAD = " asc"
                Else
                    strAD = " desc"
                End If
            Else
                strAD = " asc"
            End If
        End If
        ViewState("sort" & sender.id) = e.SortExpression & strAD
        setdbgrid(Session("repref"))
    End Sub

    ''' <summary>
    ''' Clamps the typed page number to 1..PageCount, with non-numeric input becoming 1. With
    ''' PageCount 4, typing 9 gives 4 and CurrentPageIndex 3.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click
        If Not IsNumeric(Me.txtCurPage.Text) Then Me.txtCurPage.Text = 1
        If Me.txtCurPage.Text > Me.ViewState("PageCount") Then
            Me.txtCurPage.Text = Me.ViewState("PageCount")
        ElseIf Me.txtCurPage.Text < 1 Then
            Me.txtCurPage.Text = 1
        End If
        ' CurrentPageIndex is zero-based while the text box is one-based.
        Me.ViewState("CurrentPageIndex") = Me.txtCurPage.Text - 1
        setdbgrid(Session("repref"))
    End Sub

    ''' <summary>
    ''' Handles the first, previous, next and last buttons. No clamping happens here; it relies on
    ''' ShowButton hiding the buttons that would leave the range.
    ''' </summary>
    Public Sub PageChange(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Select Case e.CommandArgument
            Case "first"
                Me.lblCurPage.Text = 1
            Case "pre"
                Me.lblCurPage.Text = Me.lblCurPage.Text - 1
            Case "next"
                Me.lblCurPage.Text = Me.lblCurPage.Text + 1
            Case "last"
                Me.lblCurPage.Text = Me.ViewState("PageCount")
        End Select
        Me.ViewState("CurrentPageIndex") = Me.lblCurPage.Text - 1
        setdbgrid(Session("repref"))
    End Sub

    ''' <summary>
    ''' The main grid's DataSource is the DataTable built in showGrid; it is cleared and disposed
    ''' through late-bound calls before the grid itself.
    ''' </summary>
    Protected Sub Page_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        If Me.dbGrid0.DataSource IsNot Nothing Then
            Me.dbGrid0.DataSource.clear()
            Me.dbGrid0.DataSource.dispose()
        End If
        Me.dbGrid0.Dispose()
    End Sub
#End Region

    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        '在Init 时加进此句，主要因为转态没有保存
        If ViewState("thisColIndex") IsNot Nothing Then
            thisColIndex = ViewState("thisColIndex")
        End If
    End Sub

    ''' <summary>
    ''' Runs on every request; first requests prepare state and build the grid, and postbacks
    ''' restore state so event handlers can work on the existing grid.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' In "W" mode the form is hidden; setdbgrid then shows only the Word button.
        Form1.Visible = (Session("flag") <> "W")
        Me.aepUrl = "../Appfunc/dataQuery.aspx"
        ' Every later styling step reads thisstyle, so this session value must be set before the
        ' page loads.
        Me.thisstyle = Session("GridStyleStructure")
        Me.selbgcolor = thisstyle.thselBgColor
        Me.turnflag = thisstyle.turnflag
        ' First request: start at page 0 with no sort, and keep DataCond only when the query
        ' string says a condition is being applied.
        If Not Me.IsPostBack Then
            ' 如果没有绑定，则bind一下，否则收藏夹不能用
            If mRm IsNot Nothing Then
                ' The page is data-bound once when the resource manager exists; the existing
                ' comment ties this to the favorites feature.
                Me.Page.DataBind()
            End If
            Me.ViewState("CurrentPageIndex") = 0
            Me.ViewState("ifHasCond") = Request.QueryString("ifHasCond")
            Me.ViewState("sortdbGrid0") = ""
            If Me.ViewState("ifHasCond") <> "1" Then
                Session("DataCond") = ""
            End If
            ' Without a session connection nothing can be queried, so error 3859 is shown and
            ' loading stops.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If
            Dim curRepref As String = Session("repref")
            ' Session "webFillable" holds "repref,flag"; it wins only when its repref matches the
            ' current one. For "R12,0" while repref is R12, the page is not fillable.
            If Session("webFillable") IsNot Nothing AndAlso Session("webFillable").split(",")(0) = curRepref Then  '如果是从其它表过来的
                'control webFillable attribute by webFillable session
                m_bWebFillable = (Session("webFillable").split(",")(1) = "1")
            Else
                ' Otherwise the template properties are read, first from the local cache through
                ' GetProp_Local and, if that fails, from the repository by rtId.
                If Session("flag") <> "W" Then
                    Dim curTmp As New CLDBCommon.cTmp
                    Dim tmpRepo As New cTmpRepo
                    tmpRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                    curTmp.RtId = curRepref
                    Dim bGetFromLocal As Boolean = tmpRepo.GetProp_Local(thisConn.localDBKey, curTmp)
                    If Not (bGetFromLocal) Then
                        tmpRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                        curTmp = tmpRepo.GetOne(curRepref, CESEnum_KeyName.rtId, False)
                        If tmpRepo.ErrNumber <> 0 Then
                            errWindow.errDebug(Me, tmpRepo.ErrNumber, tmpRepo.ErrDescription, True)
                            Exit Sub
                        End If
                    End If
                    m_bWebFillable = curTmp.Prop.WebFillable
                End If
            End If
            ' Stored so postbacks can restore it without another lookup.
            Me.ViewState("TmpWebFillable") = m_bWebFillable

            ' Detail paging defaults to on when the cookie is missing.
            cbxDetailPager.Checked = WebPubFunc.GetCookie(Request, "detailpager", "val", "1") = "1"
            cbxDetailPager.Text = mRm.GetString("S58554")

            setdbgrid(curRepref)
        Else
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If
            ' Postback: restore the flag and column positions, then trim the actions of the grid
            ' rebuilt from view state.
            m_bWebFillable = Me.ViewState("TmpWebFillable")
            thisColIndex = ViewState("thisColIndex")
            adjustMenu()
            ' The event source is read so detail grids are recreated only when the event did not
            ' come from dbGrid0 or a button.
            Dim sEvtSourceID As String = Request(postEventSourceID)
            ' Those events call setdbgrid, which rebuilds panelMain anyway; other events, such as
            ' a detail grid sort or pager click, need their dynamic controls recreated for the
            ' event to be raised.
            If (sEvtSourceID Is Nothing) OrElse Not (sEvtSourceID.StartsWith("dbGrid0$") Or sEvtSourceID.StartsWith("btn")) Then
                AddDetailTabControls()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole page for a report: the main grid, its pager state, the action columns and
    ''' all detail grids. Every refresh path ends here.
    ''' </summary>
    Public Sub setdbgrid(ByVal repref As String)
        Dim bCanRead As Boolean
        Dim bCanDel As Boolean
        Dim sLlkCols As String

        ' Marks the rebuild as done for Page_LoadComplete, even if it ends in NoData.
        m_bSetdbgridDone = True
        m_bHasWi = False
        ' Data columns are appended after the declared columns, so their count is the offset into
        ' each row's cells.
        miFixCol = dbGrid0.Columns.Count

        ' The picture and link maps are keyed by row index and must be empty before a new page
        ' fills them, since Hashtable.Add rejects duplicate keys.
        Me.m_arrLinkN.Clear()
        Me.m_arrPicN.Clear()
        Me.btnCreateWord.Visible = False
        ' "W" and "TW" modes show no data; "W" also swaps export for the Word button.
        If Session("flag") = "W" Then
            exportDataList.Visible = False
            Me.btnCreateWord.Visible = True
            GoTo NoData
        ElseIf Session("flag") = "TW" Then
            'list the tasks that doesn't know case id, don't output this information.
            GoTo NoData
        End If
        If Session("flag") <> "TR" Then
            miMultiUpd = 0
        End If
        ' A failed table load goes to NoData; an empty table list leaves the page as it is.
        If ESVbPub.GetTabs_new_(Me, m_oTabsNew, thisConn, repref, 0) = False Then
            GoTo NoData
        End If
        If m_oTabsNew.Count = 0 Then
            Exit Sub
        End If
        ' With no detail tables the detail column (cell 2) is hidden.
        If m_oTabsNew.Count = 1 Then dbGrid0.Columns(2).Visible = False
        Dim lCount As Integer = 1
        Dim tab As ESRtTable
        Dim tab0 As ESRtTable

        Dim sShowField As String
        Dim sGrpFilter As String

        'set grid title and table property============================================
        tab0 = m_oTabsNew.Item(0)
        ' The caption uses the table alias when it has one, otherwise the name.
        lbl0.Text = "[ " & IIf(tab0.Alias <> "", tab0.Alias, tab0.Name) & " ]"
        With lbl0
            .Attributes.Add("align", "left")
            .ForeColor = Drawing.Color.FromName("#FF9900")
            .Style.Add("margin-left", "40px")
        End With

        ' The sort string comes from ViewState "sortdbGrid0" and is parsed into sOrdByFld and
        ' iOrdBy.
        Dim sFltStr As String = ViewState("sortdbGrid0")
        publicCls.getOrderInfo(sFltStr, sOrdByFld, iOrdBy)
        Dim lPageSize As Integer = thisstyle.pageSize
        Dim sFilter As String = ""
        ' The stored condition is applied only when ifHasCond is "1"; ReplaceFilterFlds converts
        ' its field references for this table set.
        If Me.ViewState("ifHasCond") = "1" Then
            sFilter = m_oTabsNew.ReplaceFilterFlds(Session("DataCond"), False)
        End If

        sShowField = ESVbPub.GetShowField(Me, thisConn, "report")
        Dim Rs As CLDBCommon.IESRecordset = Nothing
        ' A missing group filter is normalized to an empty string.
        sGrpFilter = CStr(Session("grpFilter"))
        If sGrpFilter Is Nothing Then sGrpFilter = ""

        Dim lRecordNum As Integer = 0

        ' cGetData is connected with the local DB key before fetching.
        Dim oGetData As New cGetData
        oGetData.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)

        ' One page is fetched with a 1-based page index; lRecordNum and sLlkCols are passed by
        ' reference and come back as the total count and the hidden-column list that showGrid
        ' receives.
        Rs = oGetData.GetData(tab0.RtId, m_oTabsNew, tab0.Name, lRecordNum, _
                    sLlkCols, lPageSize, Me.ViewState("CurrentPageIndex") + 1, _
                    thisConn.m_stateForEsCore3.loginInfo.userId, sGrpFilter, sFilter, _
                    sShowField, EsPubFunc.GetFilter(txtSearch.Text), sOrdByFld, iOrdBy, "", "")
        If Rs Is Nothing Then
            errWindow.errDebug(Me, oGetData.ErrNumber, oGetData.ErrDescription, True)
            GoTo NoData
        End If

        ' An empty page shows the no-data state.
        If Rs.EOF Then GoTo NoData

        ' Query parameters saved for the export page as "key|value" pairs joined by ";", for
        ' example "iPageSize|20;CurrentPageIndex|1;...".
        Session("exportDataListPara") = "iPageSize|" & lPageSize & _
            ";CurrentPageIndex|" & (Me.ViewState("CurrentPageIndex") + 1) & _
            ";sFilter|" & sFilter & ";sGrpFilter|" & sGrpFilter & ";OrdByFld|" & _
            sOrdByFld & ";OrdBy|" & iOrdBy & ";sShowField|" & sShowField & _
            ";likeStr|" & EsPubFunc.GetFilter(txtSearch.Text)

        If dbGrid0.Visible = False Then dbGrid0.Visible = True
        btnGotoCond.Visible = True
        export.Visible = True
        ' When no total comes back, the count of fetched rows is used.
        If lRecordNum = 0 Then lRecordNum = Rs.rowCount

        ' The main table is passed both as the table for date formats and as the table for link
        ' and field maps.
        showGrid(Me.dbGrid0, Rs, sLlkCols, lRecordNum, tab0, m_oTabsNew.Item(0))

        ' Runs after DataBind because it walks the bound rows.
        adjustMenu()

        '为图片和超链接绑定事件
        BindPic()

        ' Read and delete rights come from the ACL for the current user and template.
        If Me.mbCanExport Then
            Dim cACMgr As New cACMgr
            cACMgr.Connect(thisConn.m_stateForEsCore3, "", "")
            cACMgr.UserTmpAcl(thisConn.m_stateForEsCore3.loginInfo.userId, CStr(Session("repref")), bCanRead, bCanDel, False, False)
        End If
        ' Without read rights the checkbox column and both export controls are hidden.
        If Not bCanRead Then
            dbGrid0.Columns(0).Visible = False
            export.Visible = False
            exportDataList.Visible = False
        End If

        '显示子表
        If panelMain.Controls.Count > 0 Then panelMain.Controls.Clear()
        ' Detail grids are rebuilt, one per table after the first, for the rcId in the selected
        ' row; showGrid always leaves a row selected when there is one.
        If m_oTabsNew.Count <= 1 Then GoTo CleanUp
        For lCount = 1 To m_oTabsNew.Count - 1
            tab = m_oTabsNew.Item(lCount)
            ' idx lCount - 1 picks the matching entry in m_arrPicCols and m_arrLinkCols.
            newDetailTable(tab, dbGrid0.SelectedItem.Cells(thisColIndex.rcId + miFixCol).Text, lCount - 1, m_oTabsNew.Item(lCount))
        Next
        ' The detail-pager checkbox appears only when at least one detail grid was added.
        If Not dbGrid0.Visible OrElse m_oTabsNew.Count <= 1 OrElse panelMain.Controls.Count = 0 Then
            cbxDetailPager.Visible = False
        Else
            cbxDetailPager.Visible = True
        End If

' Using on Rs disposes it; Rs may still be Nothing, which Using skips.
CleanUp:
        Using Rs
        End Using
        Exit Sub

' No-data state: hide the grid, reset to one page, clear detail grids and hide export. The
' condition button stays while a condition is active so it can be changed.
NoData:
        dbGrid0.Visible = False
        lblRecordNum.Text = 0
        Me.ViewState("PageCount") = 1
        Me.ViewState("CurrentPageIndex") = 0
        ShowButton()
        If panelMain.Controls.Count > 0 Then panelMain.Controls.Clear()
        If Me.ViewState("ifHasCond") <> "1" Then
            btnGotoCond.Visible = False
        End If
        export.Visible = False
        exportDataList.Visible = False
        GoTo CleanUp
    End Sub

    ''' <summary>
    ''' Recreates detail grids on postback so their sort and pager events can be raised; it does
    ''' nothing if they already exist or no main row is selected.
    ''' </summary>
    Private Sub AddDetailTabControls()
        If panelMain.Controls.Count > 0 Then Exit Sub
        If dbGrid0.SelectedItem Is Nothing Then Exit Sub
        ' Tables are loaded here only when setdbgrid has not loaded them in this request.
        If m_oTabsNew Is Nothing AndAlso Not ESVbPub.GetTabs_new_(Me, m_oTabsNew, thisConn, Session("repref"), 0) Then Exit Sub

        If m_oTabsNew.Count <= 1 Then Exit Sub

        For i As Integer = 1 To m_oTabsNew.Count - 1
            Dim tab As ESRtTable = m_oTabsNew.Item(i)
            newDetailTable(tab, dbGrid0.SelectedItem.Cells(thisColIndex.rcId + miFixCol).Text, i - 1, m_oTabsNew.Item(i))
        Next
    End Sub

    ''' <summary>
    ''' Copies the recordset into a string DataTable, records picture and link cells, binds the
    ''' grid, works out the page count and applies styles, selection and hidden columns.
    ''' </summary>
    Private Sub showGrid(ByVal g As DataGrid, ByRef rs As IESRecordset, ByVal hiddenCols As String, _
                        ByVal lRecordNum As Integer, ByVal tab As ESRtTable, ByVal tab0 As ESRtTable)
        If rs.EOF Then Exit Sub
        Dim i As Integer
        Dim minusPageCount As Integer
        Dim lPageSize As Integer
        Dim lCount As Integer
        Dim lShowDateCount As Integer
        Dim lBaseDate As DateTime
        Dim objValue As Object
        Dim dt As DataTable
        Dim sHiddenCols As String = ""
        Dim dateformats As New Hashtable
        Dim leafColIndices As New List(Of Integer)
        Dim datarow As DataRow
        Dim dateformat As Hashtable
        Dim sColName As String
        Dim sPicCols As String
        Dim sLinkCols As String
        Dim dbg As DataGrid

        Try
            ' Fills thisColIndex with the system column positions and returns the comma list of
            ' columns to hide.
            sHiddenCols = ESVbPub.GetHiddenColsNew(rs, thisColIndex, hiddenCols, True, lRecordNum)
            ' Saved so postback handlers read the right cells before the grid is rebuilt.
            ViewState("thisColIndex") = thisColIndex
            dateformat = publicCls.GetFieldsDataFormat_new(tab)

            dt = New System.Data.DataTable
            ' All columns are untyped strings here; numeric column indices are kept for
            ' CellFormat.
            For i = 0 To rs.fieldCount - 1
                sColName = rs.fieldName(i)
                dt.Columns.Add(sColName)
                dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
                If rs.fieldType(i) = ESDataTypes.ES_INT OrElse rs.fieldType(i) = ESDataTypes.ES_DOUBLE Then
                    leafColIndices.Add(i)
                End If
                ' Date formats are keyed by recordset column index.
                If dateformat IsNot Nothing AndAlso dateformat.ContainsKey(sColName) Then
                    dateformats.Add(i, dateformat(sColName))
                End If
            Next

            ' -------------------------- 增加两列，一列放停止进程，一列放删除进程 ------------------------
            If thisColIndex.wiId > 0 Then
                ' With work items present, the process column links through the "_wiId" field and
                ' process admins get stopProc and delProc columns.
                TryCast(g.Columns(colHeader.proc), HyperLinkColumn).DataNavigateUrlField = "_wiId"
                If thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin Then dt.Columns.Add("stopProc")
                If thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin Then dt.Columns.Add("delProc")
            End If
            ' The lock column is always the last data column; adjustMenu addresses it as the last
            ' cell (j) and the two process columns as the two before it (k, k - 1).
            dt.Columns.Add("lock")
            ' Refreshes the picture and link column name lists for all tables.
            GetPicLinkColsInTables()
            sLinkCols = "" : sPicCols = ""

            ' Names become 1-based positions: a link field at recordset index 3 adds "4" to
            ' sLinkCols.
            If Not m_sPicCols = "" Or Not m_sLinkCols = "" Then
                For i = 0 To rs.fieldCount - 1
                    If pubfunc.f_itemExists(rs.fieldName(i), m_sPicCols, ",") Then
                        pubfunc.f_appItemToList(CStr(i + 1), sPicCols, ",", True)
                    End If
                    If pubfunc.f_itemExists(rs.fieldName(i), m_sLinkCols, ",") Then
                        pubfunc.f_appItemToList(CStr(i + 1), sLinkCols, ",", True)
                    End If
                Next
            End If
            ' Looks up link display texts for this page; it rewinds rs so the loop below starts at
            ' the first row.
            MakeLinkNos(rs, sLinkCols, tab0)
            InitFieldMaps(rs, tab0)
            'set page size
            lPageSize = thisstyle.pageSize
            ' With 45 records and page size 20, PageCount is 3, and a stored page index past the
            ' last page is pulled back to 2.
            lblRecordNum.Text = lRecordNum
            ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / lPageSize))
            If (Me.ViewState("CurrentPageIndex") + 1) > ViewState("PageCount") Then Me.ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
            lCount = 0
            minusPageCount = 0
            lShowDateCount = 0
            ' 1899-12-30 is the OLE base date; a value on that day is treated as time only and
            ' shown as "HH:mm:ss", e.g. 14:05:00.
            lBaseDate = New DateTime(1899, 12, 30)
            Do While Not rs.EOF
                datarow = dt.NewRow()
                For i = 0 To rs.fieldCount - 1
                    objValue = rs.fields(i)
                    If objValue IsNot DBNull.Value AndAlso rs.fieldType(i) = CLDBCommon.ESDataTypes.ES_DATETIME Then
                        If DateTime.Compare(CDate(objValue).Date, lBaseDate) = 0 Then
                            objValue = Format(CDate(objValue), "HH:mm:ss")
                        End If
                        ' Every date-time is stored as a string because the DataTable columns are
                        ' strings.
                        objValue = CStr(objValue)
                    ElseIf rs.fieldType(i) = CLDBCommon.ESDataTypes.ES_CHARS AndAlso objValue IsNot DBNull.Value AndAlso Not (String.IsNullOrEmpty(CStr(objValue))) Then
                        ' Char values have < and > escaped because the grid renders cell text as
                        ' HTML.
                        objValue = objValue.Replace("<", "&lt;").Replace(">", "&gt;")
                    End If
                    ' minusPageCount is the row and lShowDateCount counts link columns within the
                    ' row, matching the two dimensions of m_arrLinkNos.
                    If sLinkCols <> "" AndAlso pubfunc.f_itemExists(CStr(i + 1), sLinkCols, ",") Then
                        ' A non-empty link value is replaced by its display text and its LinkNo is
                        ' stored under "0-row-column".
                        If Not IsDBNull(objValue) AndAlso Not String.IsNullOrEmpty(CStr(objValue)) AndAlso m_arrLinkNos(minusPageCount, lShowDateCount) IsNot Nothing Then
                            objValue = m_arrLinkNos(minusPageCount, lShowDateCount).Split("|"c)(1)
                            m_arrLinkN.Add("0-" & minusPageCount & "-" & (i + 1), m_arrLinkNos(minusPageCount, lShowDateCount).Split("|"c)(0))
                        End If
                        lShowDateCount = lShowDateCount + 1
                    End If
                    ' Non-empty picture values are stored under the same key pattern for BindPic.
                    If Not IsDBNull(objValue) AndAlso Not String.IsNullOrEmpty(CStr(objValue)) AndAlso Not (String.IsNullOrEmpty(sPicCols)) AndAlso pubfunc.f_itemExists(CStr(i + 1), sPicCols, ",") Then
                        m_arrPicN.Add("0-" & minusPageCount & "-" & (i + 1), objValue)
                    End If
                    datarow(i) = objValue
                    ' Records that at least one row carries a work item.
                    If i = thisColIndex.wiId AndAlso Not IsDBNull(objValue) AndAlso objValue <> "" Then
                        m_bHasWi = True
                    End If
                Next
                dt.Rows.Add(datarow)
                rs.MoveNext()
                ' Row counter advances and the per-row link counter restarts.
                minusPageCount = minusPageCount + 1
                lShowDateCount = 0
                lCount = lCount + 1
            Loop

            dbg = g
            ' Captions from resources; grid_itemDataBound matches these same captions to give each
            ' action link its menu id.
            TryCast(dbg.Columns(colHeader.detail), ButtonColumn).Text = mRm.GetString("S00086")
            TryCast(dbg.Columns(colHeader.proc), HyperLinkColumn).Text = mRm.GetString("S00274")
            TryCast(dbg.Columns(colHeader.open), ButtonColumn).Text = mRm.GetString("S00047")
            TryCast(dbg.Columns(colHeader.redo), ButtonColumn).Text = mRm.GetString("S00089")
            TryCast(dbg.Columns(colHeader.undo), ButtonColumn).Text = mRm.GetString("S00644")
            TryCast(dbg.Columns(colHeader.update), ButtonColumn).Text = mRm.GetString("S00216")
            TryCast(dbg.Columns(colHeader.delete), ButtonColumn).Text = mRm.GetString("S00087")
            TryCast(dbg.Columns(colHeader.lock), ButtonColumn).Text = mRm.GetString("S00297")
            TryCast(dbg.Columns(colHeader.unlock), ButtonColumn).Text = mRm.GetString("S00298")
            TryCast(dbg.Columns(colHeader.reldoc), HyperLinkColumn).Text = mRm.GetString("S04085")

            ' Styles are applied and the ItemDataBound handler is attached before DataBind so it
            ' runs for every item.
            publicCls.DataStyleSet(g, thisstyle)
            With dbg
                .DataSource = dt
                .PageSize = lPageSize
                AddHandler .ItemDataBound, New DataGridItemEventHandler(AddressOf Me.grid_itemDataBound)
                ' The width counter for this grid starts fresh; grid_itemDataBound raises it
                ' during binding and SetGridWrapOrNo reads it afterwards.
                publicCls.InitMaxCharCount(m_hMaxCharCount, dbg.ID)

                m_sHiddenCols = sHiddenCols

                .DataBind()
                publicCls.SetGridWrapOrNo(g, thisstyle, m_hMaxCharCount(dbg.ID.ToLower))
                ' Sortable grids get header texts marked with the current sort.
                If .AllowSorting = True Then
                    publicCls.setGridHeaderText(g, ViewState("sortdbGrid0"))
                End If
                .Attributes.Add("style", "border-bottom:1px #666 solid;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")

            End With

        Catch ex As XmlException
            ' On failure the pager is reset to one empty page and the method returns before
            ' selection and hidden columns are applied.
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
            lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
            Exit Sub
        End Try

        ' turnflag "1" paints alternating rows with two fixed colors; otherwise grid_itemDataBound
        ' sets mouse-over colors.
        If turnflag = "1" Then
            Dim sum As Integer = g.Items.Count
            Dim k1 As Integer
            For k1 = 0 To sum - 1
                If k1 Mod 2 = 0 Then
                    g.Items(k1).BackColor = Drawing.Color.FromName(thisstyle.turnColor1)
                Else
                    g.Items(k1).BackColor = Drawing.Color.FromName(thisstyle.turnColor2)
                End If
            Next
        End If
        ' Formats date and numeric cells using the indices gathered above.
        publicCls.CellFormat(dateformats, g, leafColIndices)
        ShowButton()

        '============================================================================
        'selectindex setting
        If g.SelectedIndex = -1 And g.Items.Count > 0 Then g.SelectedIndex = 0
        ' Selection defaults to the first row and is reset when it falls outside the current page,
        ' so detail grids always have a parent row.
        If g.SelectedIndex > g.Items.Count - 1 Then g.SelectedIndex = 0
        '============================================================================
        ESVbPub.setGridHiddenCols(g, sHiddenCols, 0, False)
    End Sub

    ''' <summary>
    ''' Decides row by row which action links stay, using the rights and state columns of each row,
    ''' then shows an action column when at least one row kept its link and merges consecutive rows
    ''' with the same rcId.
    ''' </summary>
    Public Sub adjustMenu()
        Dim bShowMoreActions As Boolean
        Dim j, k As Integer
        ' Nothing to adjust on an empty grid.
        If dbGrid0.Items.Count = 0 Then Exit Sub
        Dim bCanView, bCanUpdate As Boolean
        Dim canDeleteCase As Boolean
        Dim lockDeleteSta As Object
        ' declare role and status variable
        Dim bCanDo As Boolean
        Dim bCanReleaseTodoTask As Boolean
        Dim bCanCancel As Boolean
        Dim bCanLock As Boolean
        Dim bCanUnlock As Boolean
        Dim bShowLinkViewWFDetailAsLink, bShowLinkRedo, bShowLinkUndo, bShowLinkUpdate As Boolean
        Dim bShowLinkcancel, bShowLinkLock, bShowLinkUnLock As Boolean
        Dim locSt As Integer = -1
        Dim wiStatus As Boolean
        Dim lockDel As Boolean
        lockDeleteSta = -1
        bShowLinkViewWFDetailAsLink = False : bShowLinkRedo = False : bShowLinkUndo = False : bShowLinkUpdate = False
        bShowLinkcancel = False : bShowLinkLock = False : bShowLinkUnLock = False
        Dim i As Integer
        Dim procLink As LinkButton = Nothing

        'hide column header text
        '===============================================================================
        Dim objCtl As TableRow
        ' Controls(0) is the grid's rendered table; the header row comes first and sets j and k,
        ' which data rows reuse.
        For Each objCtl In dbGrid0.Controls(0).Controls
            If TryCast(objCtl, DataGridItem).ItemType = ListItemType.Header Then
                ' The header of the last cell (lock column) is emptied and hidden.
                j = objCtl.Cells.Count - 1
                With objCtl.Cells(j)
                    .Controls.Clear()
                    .Text = mRm.GetString("S00303")
                    .Style.Add("display", "none")
                End With
                ' For process admins on a report with work items, the delProc (k) and stopProc (k
                ' - 1) headers are hidden too.
                If thisColIndex.wiId > 0 And thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin Then
                    k = objCtl.Cells.Count - 2
                    With objCtl.Cells(k)
                        .Controls.Clear()
                        .Text = mRm.GetString("S00307")
                        .Style.Add("display", "none")
                    End With
                    With objCtl.Cells(k - 1)
                        .Controls.Clear()
                        .Text = mRm.GetString("S58508")
                        .Style.Add("display", "none")
                    End With
                End If
            ElseIf (TryCast(objCtl, DataGridItem).ItemType = ListItemType.Item) Or (TryCast(objCtl, DataGridItem).ItemType = ListItemType.AlternatingItem) Or (TryCast(objCtl, DataGridItem).ItemType = ListItemType.SelectedItem) Then
                ' All rights are reset per row so one row cannot leak into the next.
                bCanView = False : bCanDo = False : bCanReleaseTodoTask = False : bCanUpdate = False
                bCanCancel = False : bCanLock = False : bCanUnlock = False
                ' Lock and delete states are read from hidden cells as numbers.
                locSt = objCtl.Cells(thisColIndex.lockState + miFixCol).Text
                lockDeleteSta = objCtl.Cells(thisColIndex.lockDeleteState + miFixCol).Text
                wiStatus = objCtl.Cells(thisColIndex.wiId + miFixCol).Text <> "" AndAlso objCtl.Cells(thisColIndex.wiId + miFixCol).Text <> "&nbsp;"
                ' Lock states 0, 3 and 4 allow deletion and locking; any other state allows only
                ' unlocking.
                Select Case locSt
                    Case 0, 3, 4
                        lockDel = True
                    Case Else
                        lockDel = False
                End Select
                ' A case can be deleted only in such a state with lock-delete state 0.
                canDeleteCase = (lockDel AndAlso (lockDeleteSta = 0))
                ' The process view needs a work item and canWatchWfProc of 1.
                bCanView = (wiStatus AndAlso objCtl.Cells(thisColIndex.canWatchWfProc + miFixCol).Text = 1)
                ' Without a work item, update and delete follow the row's canUpdate and CanDelete
                ' flags. With one, redo and undo are allowed only to the last filler, and delete
                ' only when isFirst is "2" and CanDelete is 1. Example: lock state 3, lock-delete
                ' 0, no work item, canUpdate 1, CanDelete 0 shows update and hides delete.
                If Not (wiStatus) Then
                    If lockDel Then
                        bCanUpdate = (objCtl.Cells(thisColIndex.canUpdate + miFixCol).Text <> 0)
                        bCanCancel = (objCtl.Cells(thisColIndex.CanDelete + miFixCol).Text <> 0 AndAlso canDeleteCase)
                    End If
                Else
                    If wiStatus AndAlso canDeleteCase And objCtl.Cells(thisColIndex.lstFiller + miFixCol).Text = thisConn.m_stateForEsCore3.loginInfo.userId Then
                        bCanDo = True : bCanReleaseTodoTask = True
                        If objCtl.Cells(thisColIndex.isFirst + miFixCol).Text = "2" AndAlso objCtl.Cells(thisColIndex.CanDelete + miFixCol).Text = 1 Then bCanCancel = True
                    End If
                End If

                'Open Lock
                '=======================================================================
                procLink = Nothing

                If lockDel Then
                    ' Lock or unlock depends on the row's canLock or canUnlock flag, chosen by the
                    ' lock state.
                    bCanLock = (objCtl.Cells(thisColIndex.canLock + miFixCol).Text <> 0)
                Else
                    bCanUnlock = (objCtl.Cells(thisColIndex.canUnlock + miFixCol).Text <> 0)
                End If

                '一些自己的特殊处理
                If j > 0 Then
                    ' The lock data cell is hidden like its header.
                    objCtl.Cells(j).Style.Add("display", "none")
                End If

                ' Process admins get delete-process and stop-process links, with a confirm prompt,
                ' on deletable rows that have a work item.
                bShowMoreActions = wiStatus And thisConn.m_stateForEsCore3.loginInfo.isProcessAdmin
                If bShowMoreActions Then
                    If canDeleteCase Then
                        procLink = New LinkButton
                        procLink.Text = mRm.GetString("S00307")
                        procLink.CommandName = "delProc"
                        procLink.ForeColor = Drawing.Color.FromName(thisstyle.HbgFontColor)
                        procLink.Attributes.Add("onclick", "javascript:return confirm(""" & mRm.GetString("S00306") & """)")
                        ' The id follows the "type-itemIndex" pattern grid_itemDataBound uses for
                        ' the other actions.
                        procLink.Attributes.Add("id", "delProc-" & TryCast(objCtl, DataGridItem).ItemIndex.ToString())
                        objCtl.Cells(k).Attributes.Add("menuId", procLink.CommandName)

                        With objCtl.Cells(k).Controls
                            .Clear()
                            .Add(procLink)
                        End With

                        procLink = New LinkButton
                        procLink.Text = mRm.GetString("S58508")
                        procLink.CommandName = "stopProc"
                        procLink.ForeColor = Drawing.Color.FromName(thisstyle.HbgFontColor)
                        procLink.Attributes.Add("onclick", "javascript:return confirm(""" & mRm.GetString("S58509") & """)")
                        procLink.Attributes.Add("id", "stopProc-" & TryCast(objCtl, DataGridItem).ItemIndex.ToString())
                        objCtl.Cells(k - 1).Attributes.Add("menuId", procLink.CommandName)

                        With objCtl.Cells(k - 1).Controls
                            .Clear()
                            .Add(procLink)
                        End With
                    End If

                End If

                ' The process cells stay hidden even when links were added.
                If k > 0 Then
                    objCtl.Cells(k).Style.Add("display", "none")
                    objCtl.Cells(k - 1).Style.Add("display", "none")
                End If

                ' Clearing a cell removes that row's link; the flag records whether any row kept
                ' one, which decides column visibility below.
                If bCanView = False Then
                    objCtl.Cells(colHeader.proc).Controls.Clear()
                Else
                    bShowLinkViewWFDetailAsLink = True
                End If

                ' Redo, undo and update also need the template to be web fillable.
                If bCanDo = False Or Not m_bWebFillable Then
                    objCtl.Cells(colHeader.redo).Controls.Clear()
                Else
                    bShowLinkRedo = True
                End If

                If bCanReleaseTodoTask = False Or Not m_bWebFillable Then
                    objCtl.Cells(colHeader.undo).Controls.Clear()
                Else
                    bShowLinkUndo = True
                End If

                If bCanUpdate = False Or Not m_bWebFillable Then
                    objCtl.Cells(colHeader.update).Controls.Clear()
                Else
                    bShowLinkUpdate = True
                End If
                If bCanCancel = False Then
                    objCtl.Cells(colHeader.delete).Controls.Clear()
                Else
                    bShowLinkcancel = True
                End If
                If bCanLock = False Then
                    objCtl.Cells(colHeader.lock).Controls.Clear()
                Else
                    bShowLinkLock = True
                End If
                If bCanUnlock = False Then
                    objCtl.Cells(colHeader.unlock).Controls.Clear()
                Else
                    bShowLinkUnLock = True
                End If
            End If
        Next

        If bShowLinkViewWFDetailAsLink = False Then
            ' When no row may view its process, the column at k - miFixCol in data-column terms is
            ' hidden.
            ESVbPub.setGridHiddenCols(dbGrid0, CStr(k - miFixCol), 0, False)
        End If

        'control these columns visible
        dbGrid0.Columns(colHeader.proc).Visible = bShowLinkViewWFDetailAsLink
        ' Each action column is visible only if at least one row kept its link.
        dbGrid0.Columns(colHeader.redo).Visible = bShowLinkRedo
        dbGrid0.Columns(colHeader.undo).Visible = bShowLinkUndo
        dbGrid0.Columns(colHeader.update).Visible = bShowLinkUpdate
        dbGrid0.Columns(colHeader.delete).Visible = bShowLinkcancel
        dbGrid0.Columns(colHeader.lock).Visible = bShowLinkLock
        dbGrid0.Columns(colHeader.unlock).Visible = bShowLinkUnLock

        'the hyperlink column of relate has name
        dbGrid0.Columns(colHeader.reldoc).Visible = True

        'hide the same core id row
        Dim preRcid As String = ""
        ' Consecutive rows with the same rcId are merged: the first row of a run (index diff) gets
        ' a larger RowSpan and the later rows hide their cells. For rcIds A, A, B, row 1 is
        ' hidden, row 0 spans 2 and row 2 starts a new run.
        Dim currRcid As String = ""
        Dim count As Integer = 0
        Dim diff As Integer = 0
        Dim dataItemCType As DataGridItem
        For Each dataItemCType In dbGrid0.Items

            currRcid = dataItemCType.Cells(thisColIndex.rcId + miFixCol).Text
            If currRcid = preRcid And currRcid <> "" Then
                ' Only the declared columns plus the trailing lock and process cells are merged;
                ' data cells of repeated rows are hidden through the declared-column loop only
                ' where they fall in it.
                For i = 0 To dbGrid0.Columns.Count - 1
                    dataItemCType.Cells(i).Visible = False
                    ' RowSpan defaults to 0, so Math.Max makes the first increase give 2.
                    dbGrid0.Items(diff).Cells(i).RowSpan = Math.Max(1, dbGrid0.Items(diff).Cells(i).RowSpan) + 1
                Next

                dataItemCType.Cells(j).Visible = False
                dbGrid0.Items(diff).Cells(j).RowSpan = Math.Max(1, dbGrid0.Items(diff).Cells(j).RowSpan) + 1

                '加入停止和删除
                If bShowMoreActions Then
                    dataItemCType.Cells(k).Visible = False
                    dbGrid0.Items(diff).Cells(k).RowSpan = Math.Max(1, dbGrid0.Items(diff).Cells(k).RowSpan) + 1
                    dataItemCType.Cells(k - 1).Visible = False
                    dbGrid0.Items(diff).Cells(k - 1).RowSpan = Math.Max(1, dbGrid0.Items(diff).Cells(k - 1).RowSpan) + 1
                End If
            Else
                ' A new rcId starts a run at the current row index.
                preRcid = currRcid
                diff = count
            End If
            count = count + 1
        Next

    End Sub

    ''' <summary>
    ''' Wraps main-grid picture and link cells in clickable links after binding; detail grids get
    ''' the same treatment inside grid_itemDataBound instead.
    ''' </summary>
    Private Sub BindPic()
        Dim hLink As HyperLink
        For Each dataItem As DataGridItem In dbGrid0.Items
            For i As Integer = 0 To dataItem.Cells.Count - 1
                ' Header and footer items have ItemIndex -1 and are skipped.
                If dataItem.ItemIndex > -1 Then
                    Dim memCell As TableCell = dataItem.Cells(i)
                    ' Cell i maps to 1-based data column i - miFixCol + 1: with miFixCol 12, cell
                    ' 15 is column 4 and key "0-row-4".
                    If m_arrLinkN("0-" & dataItem.ItemIndex & "-" & (i - miFixCol + 1)) IsNot Nothing Then
                        hLink = New HyperLink
                        hLink.Text = memCell.Text
                        hLink.Style.Add("cursor", "pointer") '加入手标，表示可点击
                        ' Case-link columns tell the client script to open a case rather than a
                        ' file.
                        Dim bIsCase_Link As Boolean = GetColSpecBaseType(m_oTabsNew.Item(0).Id, i - miFixCol + 1) = CESEnum_SpecialBaseType.ES_CASE_Link '激活关联Case的功能
                        ' The LinkNo is JavaScript-encoded before going into the onclick string.
                        hLink.Attributes.Add("onclick", "javascript:GetLinkFile('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrLinkN("0-" & dataItem.ItemIndex & "-" & (i - miFixCol + 1)))) & "'," & bIsCase_Link.ToString.ToLower() & ")")
                        memCell.Controls.Clear()
                        memCell.Controls.Add(hLink)
                    End If
                    ' Picture cells call GetPic with the stored value.
                    If m_arrPicN("0-" & dataItem.ItemIndex & "-" & (i - miFixCol + 1)) IsNot Nothing Then
                        hLink = New HyperLink
                        hLink.Text = memCell.Text
                        hLink.Attributes.Add("onclick", "javascript:GetPic('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrPicN("0-" & dataItem.ItemIndex & "-" & (i - miFixCol + 1)))) & "')")
                        hLink.Style.Add("cursor", "pointer") '加入手标，表示可点击
                        memCell.Controls.Clear()
                        memCell.Controls.Add(hLink)
                    End If
                    memCell = Nothing
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds one detail block in panelMain (caption, grid, pager) for the rows of Tab that belong
    ''' to rcId. idx selects the table's picture and link lists; tab0 is the table whose field map
    ''' is built.
    ''' </summary>
    Public Sub newDetailTable(ByVal Tab As ESRtTable, ByVal rcId As String, ByVal idx As Integer, ByVal tab0 As ESRtTable)
        Dim dt As DataTable
        Dim leafColIndices As List(Of Integer)
        Dim dateformat As Hashtable
        Dim dateformats As Hashtable
        Dim Rs As CLDBCommon.IESRecordset
        Dim n As Integer
        Dim datarow As DataRow
        Dim sShowField As String
        Dim s As New Label
        Dim Rsd As DataView
        Dim objColIndex As New colIndex

        ' Each control gets an ID from the table id so it is recreated with the same ID on
        ' postback.
        s.ID = "lbl" & Tab.Id
        With s
            .Text = "[ " & IIf(Tab.Alias <> "", Tab.Alias, Tab.Name) & " ]"
            .Font.Bold = True
            .Attributes.Add("align", "left")
            .ForeColor = Drawing.Color.FromName("#FF9900")
            .Style.Add("margin-left", "40px")
        End With
        '上部增加预留
        panelMain.Controls.Add(s)
        'accept filter
        Dim dg As DataGrid
        dg = New DataGrid
        ' The sort key is created empty on first use; dataGridSort updates it.
        If Me.ViewState("sortdbGrid" & Tab.Id) Is Nothing Then
            Me.ViewState("sortdbGrid" & Tab.Id) = ""
        End If
        Dim sFltStr As String = Me.ViewState("sortdbGrid" & Tab.Id)
        ' The detail sort is parsed into the shared sOrdByFld and iOrdBy.
        publicCls.getOrderInfo(sFltStr, sOrdByFld, iOrdBy)
        Dim sLlkCols As String
        Dim sLlkBCols As String
        Dim sLinkCols As String

        sShowField = ""
        sLlkCols = ""
        Dim oGetData As New cGetData
        oGetData.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        Dim lGetAll As Integer
        Dim lPageSize As Integer = thisstyle.pageSize
        Dim lPageIndex As Integer = 1

        'Pager filter
        If cbxDetailPager.Checked Then
            ' With paging on, the page index comes from ViewState and defaults to 1.
            If Not Integer.TryParse(Me.ViewState("PageIndex_" & Tab.Id), lPageIndex) Then
                lPageIndex = 1
            End If
        Else
            ' Page size 0 fetches all rows, and the pager is then hidden and not set.
            lPageSize = 0
        End If
        ' The search text filters this table only when its pager's filter box was checked.
        If Me.ViewState("PageFilterChecked_" & Tab.Id) IsNot Nothing AndAlso Me.ViewState("PageFilterChecked_" & Tab.Id) = "1" Then
            Rs = oGetData.GetData(Tab, lGetAll, sLlkCols, rcId, "", lPageSize, lPageIndex, sOrdByFld, iOrdBy, "", EsPubFunc.GetFilter(txtSearch.Text), "")
        Else
            Rs = oGetData.GetData(Tab, lGetAll, sLlkCols, rcId, "", lPageSize, lPageIndex, sOrdByFld, iOrdBy, "", "", "")
        End If
        ' A stored page past the end is replaced by the last page and fetched again: 25 rows at
        ' size 10 give 3 pages, so a stored 5 becomes 3. With page size 0 the floating division
        ' gives a non-finite bound, the comparison is false and no refetch happens.
        If lPageIndex > Math.Max(1, Math.Ceiling(lGetAll / lPageSize)) Then
            lPageIndex = Math.Max(1, Math.Ceiling(lGetAll / lPageSize)) : Me.ViewState("PageIndex_" & Tab.Id) = lPageIndex
            ' The first recordset is disposed before the second fetch replaces it.
            Using Rs
            End Using
            If Me.ViewState("PageFilterChecked_" & Tab.Id) IsNot Nothing AndAlso Me.ViewState("PageFilterChecked_" & Tab.Id) = "1" Then
                Rs = oGetData.GetData(Tab, lGetAll, sLlkCols, rcId, "", lPageSize, lPageIndex, sOrdByFld, iOrdBy, "", EsPubFunc.GetFilter(txtSearch.Text), "")
            Else
                Rs = oGetData.GetData(Tab, lGetAll, sLlkCols, rcId, "", lPageSize, lPageIndex, sOrdByFld, iOrdBy, "", "", "")
            End If
        End If

        ' A failed fetch hides the main grid and clears every detail grid.
        If Rs Is Nothing Then
            errWindow.errDebug(Me, oGetData.ErrNumber, oGetData.ErrDescription, True)
            Me.dbGrid0.Visible = False
            If panelMain.Controls.Count > 0 Then panelMain.Controls.Clear()
            Exit Sub
        End If

        dateformats = New Hashtable
        dateformat = publicCls.GetFieldsDataFormat_new(Tab)
        leafColIndices = New List(Of Integer)
        dt = New System.Data.DataTable
        ' Unlike the main grid, numeric columns are typed Double or Int32 so the DataView sorts
        ' them as numbers.
        For n = 0 To Rs.fieldCount - 1
            dt.Columns.Add(Rs.fieldName(n))
            dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
            If Rs.fieldType(n) = ESDataTypes.ES_DOUBLE Then
                dt.Columns(dt.Columns.Count - 1).DataType = System.Type.GetType("System.Double")
            End If
            If Rs.fieldType(n) = ESDataTypes.ES_INT Then
                dt.Columns(dt.Columns.Count - 1).DataType = System.Type.GetType("System.Int32")
            End If
            If Rs.fieldType(n) = ESDataTypes.ES_INT OrElse Rs.fieldType(n) = ESDataTypes.ES_DOUBLE Then
                leafColIndices.Add(n)
            End If

            ' Date formats are keyed by recordset column index, as in showGrid.
            If dateformat IsNot Nothing AndAlso dateformat.ContainsKey(Rs.fieldName(n)) Then
                dateformats.Add(n, dateformat(Rs.fieldName(n)))
            End If
        Next

        ' Ensures m_arrPicCols and m_arrLinkCols are sized and filled for idx.
        GetPicLinkColsInTables()

        sLinkCols = "" : sLlkBCols = ""
        ' Picture and link column names become 1-based positions in sLlkBCols and sLinkCols.
        If Not m_arrPicCols(idx) = "" Or Not m_arrLinkCols(idx) = "" Then
            For n = 0 To Rs.fieldCount - 1
                If pubfunc.f_itemExists(Rs.fieldName(n), m_arrPicCols(idx), ",") Then
                    pubfunc.f_appItemToList(CStr(n + 1), sLlkBCols, ",", True)
                End If
                If pubfunc.f_itemExists(Rs.fieldName(n), m_arrLinkCols(idx), ",") Then
                    pubfunc.f_appItemToList(CStr(n + 1), sLinkCols, ",", True)
                End If
            Next
        End If
        MakeLinkNos(Rs, sLinkCols, tab0)
        Dim i As Integer = 0
        Dim j As Integer = 0
        InitFieldMaps(Rs, tab0)
        ' Nulls stay DBNull, date-times become strings, and everything else becomes a string with
        ' char values HTML-escaped; i counts rows and j counts link columns within a row.
        Do While Not Rs.EOF
            datarow = dt.NewRow()
            For n = 0 To Rs.fieldCount - 1
                If IsDBNull(Rs.fields(n)) OrElse Rs.fields(n) Is Nothing Then
                    datarow(n) = DBNull.Value
                ElseIf Rs.fieldType(n) = CLDBCommon.ESDataTypes.ES_DATETIME Then
                    datarow(n) = CStr(Rs.fields(n))
                Else
                    Dim objVal As Object = Rs.fields(n).ToString()
                    If Rs.fieldType(n) = CLDBCommon.ESDataTypes.ES_CHARS Then
                        objVal = CStr(objVal).Replace("<", "&lt;").Replace(">", "&gt;")
                    End If
                    If sLinkCols <> "" AndAlso pubfunc.f_itemExists(CStr(n + 1), sLinkCols, ",") Then
                        If Not IsDBNull(objVal) AndAlso Not String.IsNullOrEmpty(CStr(objVal)) AndAlso m_arrLinkNos(i, j) IsNot Nothing Then
                            objVal = m_arrLinkNos(i, j).Split("|"c)(1)
                            ' Keys use the table id, so they never clash with main-grid keys that
                            ' use 0.
                            m_arrLinkN.Add(Tab.Id & "-" & i & "-" & (n + 1), m_arrLinkNos(i, j).Split("|"c)(0))
                        End If
                        j = j + 1
                    End If

                    ' Non-empty picture values are stored for the link pass in grid_itemDataBound.
                    If Not IsDBNull(objVal) AndAlso Not String.IsNullOrEmpty(CStr(objVal)) AndAlso Not (String.IsNullOrEmpty(sLlkBCols)) AndAlso pubfunc.f_itemExists(CStr(n + 1), sLlkBCols, ",") Then
                        m_arrPicN.Add(Tab.Id & "-" & i & "-" & (n + 1), objVal)
                    End If
                    datarow(n) = objVal
                End If
            Next
            dt.Rows.Add(datarow)
            Rs.MoveNext()
            i = i + 1
            j = 0
        Loop
        ' The DataView applies the stored sort, e.g. "amount desc"; an empty sort keeps the
        ' fetched order.
        Rsd = New DataView(dt)
        Rsd.Sort = ViewState("sortdbGrid" & Tab.Id)

        ' The grid joins the control tree before its ID is set and it is bound.
        panelMain.Controls.Add(dg)
        Try
            With dg
                ' grid_itemDataBound recovers the table id by cutting the six-character "dbGrid"
                ' prefix from this ID.
                .ID = "dbGrid" & CStr(Tab.Id)
                .AllowPaging = False
                .AllowSorting = True
                .AutoGenerateColumns = True
                .CellPadding = 3
                .CellSpacing = 0
                .BorderWidth = System.Web.UI.WebControls.Unit.Pixel(1)
                publicCls.DataStyleSet(dg, thisstyle)
                dg.CssClass = "ctt2"
                .DataSource = Rsd
                AddHandler .ItemDataBound, New DataGridItemEventHandler(AddressOf Me.grid_itemDataBound)
                publicCls.InitMaxCharCount(m_hMaxCharCount, .ID)
                ' Set before binding so the width count in grid_itemDataBound skips this grid's
                ' hidden columns.
                m_sHiddenCols = sLlkCols
                .DataBind()
                If .AllowSorting = True Then
                    publicCls.setGridHeaderText(dg, ViewState("sortdbGrid" & Tab.Id))
                End If
                ' The sort handler is attached on every build, including postback rebuilds, so
                ' sort clicks are raised.
                AddHandler .SortCommand, New DataGridSortCommandEventHandler(AddressOf dataGridSort)
                .Attributes.Add("style", "margin-top: 5px;margin-bottom: 10px;margin-left:20px;border-bottom:1px #666 solid;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
                ' Wrapping is decided from the widest row counted during binding.
                publicCls.SetGridWrapOrNo(dg, thisstyle, m_hMaxCharCount(.ID.ToLower))

            End With

        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
        End Try


        ' One pager user control per detail table, tied to the table through TargetId.
        Dim ctlPager As Uo_Pagination = Me.Page.LoadControl("~/Appfunc/Uo_Pagination.ascx")
        ctlPager.ID = "dbGridPager" & Tab.Id
        ctlPager.Visible = cbxDetailPager.Checked
        panelMain.Controls.Add(ctlPager)
        ctlPager.TargetId = Tab.Id
        If lPageSize <> 0 Then
            ' SetPage receives the page count, a zero-based page index and the total rows.
            ctlPager.SetPage(Math.Max(1, Math.Ceiling(lGetAll / lPageSize)), lPageIndex - 1, lGetAll)
        End If
        ' The pager only stores the new 1-based index; the rebuild happens in Page_LoadComplete
        ' because no handler calls setdbgrid for this event.
        AddHandler ctlPager.PageIndexChange, Sub(sender As Object, index As Integer)
                                                 Dim TargetView As String = CType(sender, Uo_Pagination).TargetId
                                                 Me.ViewState("PageIndex_" & TargetView) = index + 1
                                             End Sub

        ' The filter box is offered only while a search text is entered.
        ctlPager.ShowPageFilter(Not String.IsNullOrEmpty(txtSearch.Text.Trim))
        ' The stored filter choice is shown again after each rebuild.
        If Me.ViewState("PageFilterChecked_" & Tab.Id) = "1" Then
            ctlPager.SetPageFilterChecked(True)
        End If
        ' A filter change resets this table to page 1 in PageFilterCheckedChanged.
        AddHandler ctlPager.PageFilterCheckedChanged, AddressOf PageFilterCheckedChanged

        publicCls.CellFormat(dateformats, dg, leafColIndices)

        ' The hidden list is recomputed with a fresh colIndex, so the main grid's thisColIndex is
        ' not touched.
        sLlkCols = ESVbPub.GetHiddenColsNew(Rs, objColIndex, sLlkCols, False, 0)

        'set hiddenCol of subgrid Start
        If sLlkCols.Length > 0 Then
            ' Hidden columns are applied after binding, once the grid has its cells.
            ESVbPub.setGridHiddenCols(dg, sLlkCols, 0, False)
        End If
        'set hiddenCol of subgrid End
        Using Rs
        End Using

    End Sub


    ''' <summary>
    ''' Builds the picture and link column name lists, using the alias when one is set because the
    ''' recordset names columns that way: one pair for the main table and one array entry per detail
    ''' table.
    ''' </summary>
    Private Sub GetPicLinkColsInTables()
        Dim colNum As Integer
        Dim tabNum As Integer
        Dim sPicCols As String = ""
        Dim sLinkCols As String = ""

        Try
            ' The main table checks both base types separately; a field has one base type, so at
            ' most one list gets it.
            With m_oTabsNew.Item(0)
                For colNum = 0 To .Fields.Count - 1
                    If .Fields.Item(colNum).BaseType = CESEnum_BaseType.ES_PICTURE Then
                        If .Fields.Item(colNum).Alias = "" Then
                            pubfunc.f_appItemToList(.Fields.Item(colNum).Name, sPicCols, ",", True)
                        Else
                            pubfunc.f_appItemToList(.Fields.Item(colNum).Alias, sPicCols, ",", True)
                        End If
                    End If
                    If .Fields.Item(colNum).BaseType = CESEnum_BaseType.ES_LINKFILE Then
                        If .Fields.Item(colNum).Alias = "" Then
                            pubfunc.f_appItemToList(.Fields.Item(colNum).Name, sLinkCols, ",", True)
                        Else
                            pubfunc.f_appItemToList(.Fields.Item(colNum).Alias, sLinkCols, ",", True)
                        End If
                    End If
                Next
            End With
            'end with
            m_sPicCols = sPicCols
            ' With no detail tables the arrays are left unchanged.
            m_sLinkCols = sLinkCols

            Dim max As Integer = m_oTabsNew.Count

            If max < 2 Then
                Exit Sub
            End If
            ' Arrays get one entry per detail table; ReDim Preserve keeps earlier entries when the
            ' size is unchanged.
            ReDim Preserve m_arrPicCols(max - 2)
            ReDim Preserve m_arrLinkCols(max - 2)

            For tabNum = 1 To max - 1
                With m_oTabsNew.Item(tabNum)
                    sPicCols = ""
                    sLinkCols = ""
                    For colNum = 0 To .Fields.Count - 1
                        If .Fields.Item(colNum).BaseType = CESEnum_BaseType.ES_PICTURE Then
                            If .Fields.Item(colNum).Alias = "" Then
                                pubfunc.f_appItemToList(.Fields.Item(colNum).Name, sPicCols, ",", True)
                            Else
                                pubfunc.f_appItemToList(.Fields.Item(colNum).Alias, sPicCols, ",", True)
                            End If
                        Else
                            If .Fields.Item(colNum).BaseType = CESEnum_BaseType.ES_LINKFILE Then
                                If .Fields.Item(colNum).Alias = "" Then
                                    pubfunc.f_appItemToList(.Fields.Item(colNum).Name, sLinkCols, ",", True)
                                Else
                                    pubfunc.f_appItemToList(.Fields.Item(colNum).Alias, sLinkCols, ",", True)
                                End If
                            End If
                        End If
                    Next
                End With
                'end with
                m_arrPicCols(tabNum - 1) = sPicCols
                ' Entry tabNum - 1 belongs to table tabNum, matching the idx that setdbgrid and
                ' AddDetailTabControls pass to newDetailTable.
                m_arrLinkCols(tabNum - 1) = sLinkCols
            Next
        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
        End Try
    End Sub


    ''' <summary>
    ''' Fills m_arrLinkNos for one page: it gathers every link value row by row into one comma list,
    ''' asks the case repository for their display texts, and places each returned LinkNo by its
    ''' position in that list.
    ''' </summary>
    Private Sub MakeLinkNos(ByVal rs As IESRecordset, ByVal linkColsN As String, ByVal tab As ESRtTable)
        ' With no link columns it returns at once and m_arrLinkNos keeps whatever it held before.
        If linkColsN = "" Then Exit Sub

        m_arrLinkNos = Nothing

        Dim i, j, minuspageCall As Integer
        ' 获取各个连接文件
        Dim lkList As String = ""
        Dim linkList() As String
        Dim oCase As cRepCaseRepo
        Dim rs1 As CLDBCommon.IESRecordset
        Dim tmp As Integer

        rs1 = Nothing
        minuspageCall = 0
        ' linkColsN holds 1-based positions, hence the - 1 when reading fields.
        linkList = linkColsN.Split(","c)

        For i = 0 To rs.rowCount - 1
            For j = 0 To linkList.Length - 1
                ' Values are appended row after row, so a list position encodes both row and link
                ' column.
                lkList = lkList & "," & rs.fields(CInt(linkList(j)) - 1, "")
            Next
            ' The cursor is moved to the end here and rewound below, because the caller copies
            ' rows from the first one.
            rs.MoveNext()
        Next

        ' 将 rs 重返起点。
        rs.MoveFirst()
        ' Mid drops the leading comma left by the first append.
        lkList = Mid(lkList, 2)
        If lkList = "" Then Exit Sub
        oCase = New cRepCaseRepo
        oCase.Connect(thisConn.m_stateForEsCore3, "", "")

        ' One repository call resolves every link on the page.
        rs1 = oCase.GetCaseLinkByLinkNos(lkList)
        If oCase.ErrNumber <> 0 Then
            ' An error is raised; showGrid catches it in its general handler.
            Err.Raise(oCase.ErrNumber, , oCase.ErrDescription)
        End If
        If Not rs1 Is Nothing Then
            ' Sized rows by link columns of the source page.
            ReDim m_arrLinkNos(rs.rowCount - 1, linkList.Length - 1)
            j = 0
            For i = 0 To rs1.rowCount - 1
                tmp = PubWeb.f_itemExistsIndex(rs1.fields("LinkNo", ""), lkList, ",")
                If tmp = 0 Then
                    minuspageCall = 0
                    j = 0
                Else
                    ' The list position is split into row and column: with 2 link columns,
                    ' position 3 gives row 1, column 1.
                    minuspageCall = tmp \ (UBound(m_arrLinkNos, 2) + 1)
                    j = tmp Mod (UBound(m_arrLinkNos, 2) + 1)
                End If

                ' Positions beyond the page's rows end the fill.
                If minuspageCall >= rs.rowCount Then Exit For
                m_arrLinkNos(minuspageCall, j) = rs1.fields("LinkNo", "") & "|" & rs1.fields("display", "")
                rs1.MoveNext()
            Next
        End If
        rs1 = Nothing

    End Sub

    ''' <summary>
    ''' Choosing another main row resets every detail pager to page 1 before the rebuild.
    ''' </summary>
    Private Sub dbGrid0_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles dbGrid0.SelectedIndexChanged

        For Each key As String In Me.ViewState.Keys
            If key.StartsWith("PageIndex_") Then
                Me.ViewState(key) = 1
            End If
        Next
        ' Rebuilds the main grid and all detail grids for the new selection.
        setdbgrid(Session("repref"))
    End Sub

    Private Sub btnGotoCond_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click
        ' The condition page gets this page's URL as its return address.
        Response.Redirect("dataCond.aspx?aepUrl=" & aepUrl)
    End Sub

    ''' <summary>
    ''' Deletes the row's work item or, when there is none, the whole case, then rebuilds the grid
    ''' and writes a log entry.
    ''' </summary>
    Private Sub dbGrid0_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid0.DeleteCommand

        Dim bReturn As Boolean
        Dim sDesc As String
        Dim sCurWi As String
        Dim sCurRcId As String
        Dim m_oSys As cESM
        Dim stmp As String
        Dim arr(2) As String

        ' Column positions are restored so the right cells are read.
        If Me.ViewState("thisColIndex") IsNot Nothing Then
            thisColIndex = ViewState("thisColIndex")
        End If
        sDesc = ""
        Try
            sCurWi = e.Item.Cells(thisColIndex.wiId + miFixCol).Text
            sCurRcId = e.Item.Cells(thisColIndex.rcId + miFixCol).Text
            ' DataGrid renders an empty value as &nbsp;, so both mean no work item. Rows with a
            ' work item go through RepearWorkItem and all others through deleteCase.
            If Not (sCurWi = "" Or sCurWi = "&nbsp;") Then 'add &nbsp; for sqlserver
                'call wf deleter proc
                m_oSys = New cESM
                ' cESM is connected with the local DB key before the work-item call.
                m_oSys.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
                Dim sErrMsg As String
                sErrMsg = ""
                bReturn = m_oSys.RepearWorkItem(sCurWi, sErrMsg, True)

                ' A failure shows the repository's message when it has an error number, otherwise
                ' a fixed text, and leaves the grid as it is.
                If bReturn = False Then
                    stmp = "删除失败。"
                    If m_oSys.ErrNumber <> 0 Then
                        stmp = m_oSys.ErrDescription
                    End If
                    errWindow.errDebug(Me, m_oSys.ErrNumber, stmp, True)
                    Exit Sub
                End If
            Else
                ' deleteCase reports its own errors and fills sDesc for the log.
                bReturn = deleteCase(sCurRcId, sDesc)
                If bReturn = False Then Exit Sub
            End If
            ' Rebuilt before logging so the deleted row disappears at once.
            setdbgrid(Session("repref"))
            'AddLogScript
            ESVbPub2.AddLog(thisConn, mRm.GetString("S00290") & " - " & mRm.GetString("S00183"), sDesc)

        Catch exCOM As COMException
            ' COM errors show the declaring type and method name before the message.
            errWindow.errDebug(Me, exCOM.ErrorCode, exCOM.TargetSite.DeclaringType.FullName & "." & exCOM.TargetSite.Name & ": " & exCOM.Message, True)
        Catch ex As Exception
            errWindow.errDebug(Me, -934, ex.Message & ex.TargetSite.Name, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a case after checking its state; each refusal shows its own message and returns
    ''' False. sDesc comes back from CheckState for the log.
    ''' </summary>
    Private Function deleteCase(ByVal sRcId As String, ByRef sDesc As String) As Boolean
        ' An empty rcId is refused without any call.
        If sRcId = "" Then Return False
        Dim CanUpdate, isOverTimed, canDeleteCase As Boolean
        Dim m_oCase As cRepCaseRepo
        Dim m_oSys As cESM
        Dim wiStatus As String
        Dim sWiCode As String = ""

        ' check case state
        ' if is ready or deferred, can cancel
        m_oCase = New cRepCaseRepo
        m_oCase.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim sCaseName As String
        ' CheckState returns the case name, work-item status and code, overtime flag, description
        ' and the delete and update rights.
        If m_oCase.CheckState(sRcId, sCaseName, wiStatus, isOverTimed, sWiCode, sDesc, canDeleteCase, CanUpdate) = False Then
            ' Subtracting vbObjectError turns the COM-style error number back into the component's
            ' own code.
            errWindow.errDebug(Me, m_oCase.ErrNumber - vbObjectError, m_oCase.ErrDescription, True)
            Return False
        End If

        If Not canDeleteCase Then
            errWindow.errDebug(Me, 817, mRm.GetString("S00309"), True)
            Return False
        End If

        ' if is processing, cannot delete
        If isOverTimed = True Then
            ' An overtime case is refused with a message that includes its work-item code.
            errWindow.errDebug(Me, 823, PubWeb.rmFunc(mRm.GetString("S00233"), New String() {sWiCode}), True)
            Return False
        End If

        m_oSys = New cESM
        m_oSys.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        ' The case is deleted within the current report.
        If m_oSys.CaseDelete(sRcId, CStr(Session("repref")), False, "") = False Then
            errWindow.errDebug(Me, m_oSys.ErrNumber, m_oSys.ErrDescription, True)
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Shared ItemDataBound handler for the main grid and every detail grid: it tags action links
    ''' with menu ids, styles header rows, sets open and update links, shortens long texts, adds
    ''' detail-grid picture and link wrappers, tracks row width and highlights search matches.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        ' 如果是 dbgrid0 则将第一行隐藏
        Dim tabId As String = TryCast(sender, DataGrid).ID.Substring(6)

        ' In the main grid cell 1, the rcId template column, is hidden in every item.
        If TryCast(sender, DataGrid).ID.ToLower = "dbgrid0" Then
            e.Item.Cells(1).Style.Add("display", "none")
        End If

        '加入动态链接属性
        Dim dgCell As TableCell
        Dim linkKey, linkType As String
        Dim m As String
        Dim hLink As HyperLink

        With e.Item
            Dim iLast As Long
            ' Each cell whose first control is a link gets action font and color; its caption is
            ' matched to the localized action captions.
            For iLast = 0 To .Cells.Count() - 1
                dgCell = e.Item.Cells(iLast)
                linkKey = "" : linkType = ""
                If dgCell.Controls.Count() > 0 Then
                    Dim k As System.Object
                    k = dgCell.Controls.Item(0)
                    If String.Compare(dgCell.Controls(0).GetType.Name(), "linkbutton", True) = 0 Or _
                        String.Compare(dgCell.Controls(0).GetType.Name(), "datagridlinkbutton", True) = 0 Then
                        TryCast(dgCell.Controls(0), LinkButton).Style.Add("font-size", thisstyle.HbgFontSize.ToString())
                        TryCast(dgCell.Controls(0), LinkButton).Style.Add("color", thisstyle.HbgFontColor)
                        linkKey = TryCast(dgCell.Controls(0), LinkButton).Text
                    ElseIf String.Compare(dgCell.Controls(0).GetType.Name(), "HyperLink", True) = 0 Then
                        TryCast(dgCell.Controls(0), HyperLink).Style.Add("font-size", thisstyle.HbgFontSize.ToString())
                        TryCast(dgCell.Controls(0), HyperLink).Style.Add("color", thisstyle.HbgFontColor)
                        linkKey = TryCast(dgCell.Controls(0), HyperLink).Text
                    End If
                    Select Case linkKey
                        Case mRm.GetString("S00047") '打开连接
                            linkType = "openLnk"
                        Case mRm.GetString("S00089") '重办
                            linkType = "reDo"
                        Case mRm.GetString("S00644") '撤回
                            linkType = "unDo"
                        Case mRm.GetString("S00216") '更改
                            linkType = "update"
                        Case mRm.GetString("S00087") '删除
                            linkType = "delete"
                        Case mRm.GetString("S00086") '明细
                            linkType = "detail"
                        Case mRm.GetString("S00274") '流程
                            linkType = "proc"
                        Case mRm.GetString("S00307") '删除流程
                            linkType = "delProc"
                        Case mRm.GetString("S58508") '停止流程
                            linkType = "stopProc"
                        Case mRm.GetString("S00297") '锁定
                            linkType = "lock"
                        Case mRm.GetString("S00298") '解锁
                            linkType = "unlock"
                        Case mRm.GetString("S04085") '关联文档
                            linkType = "reldoc"
                    End Select
                    If linkType.Length > 0 Then
                        ' A matched link gets id "type-itemIndex" and its cell gets a menuId
                        ' attribute, as adjustMenu does for the process links.
                        k.Attributes.Add("id", linkType & "-" & e.Item.ItemIndex.ToString())
                        dgCell.Attributes.Add("menuId", linkType)
                    End If
                End If
                dgCell = Nothing
            Next
            ' Items without a data item are header or footer rows; they get header font and color,
            ' optional nowrap, and no further handling.
            If e.Item.DataItem Is Nothing Then
                For iLast = 0 To .Cells.Count - 1
                    With .Cells(iLast)
                        .Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                        .Style.Add("color", thisstyle.thbgFontColor)
                        If .Controls.Count > 0 Then
                            If String.Compare(.Controls(0).GetType.Name(), "linkbutton", True) = 0 Or _
                                 String.Compare(.Controls(0).GetType.Name(), "datagridlinkbutton", True) = 0 Then
                                TryCast(.Controls(0), LinkButton).Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                                TryCast(.Controls(0), LinkButton).Style.Add("color", thisstyle.thbgFontColor)
                            ElseIf String.Compare(.Controls(0).GetType.Name(), "HyperLink", True) = 0 Then
                                TryCast(.Controls(0), HyperLink).Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                                TryCast(.Controls(0), HyperLink).Style.Add("color", thisstyle.thbgFontColor)
                            End If
                        End If
                    End With
                Next

                ' When header wrapping is off, nowrap is reset on each cell so it is not added
                ' twice.
                If Not mbStyleWrap Then
                    For iLast = 0 To .Cells.Count() - 1
                        With .Cells(iLast)
                            .Attributes.Remove("nowrap")
                            .Attributes.Add("nowrap", "nowrap")
                        End With
                    Next
                End If
                Exit Sub
            End If

            ' Main-grid data rows only: confirm prompts and case URLs.
            If TryCast(sender, DataGrid).ID.ToLower = "dbgrid0" And _
                (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem) Then
                ' Cell 8 is colHeader.delete; the confirm aborts the postback when declined.
                If e.Item.Cells(8).Controls.Count() > 0 AndAlso e.Item.Cells(8).Controls(0).GetType.Name.ToLower = "DataGridLinkButton".ToLower Then
                    TryCast(e.Item.Cells(8).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:return confirm(""" & mRm.GetString("S00213") & """)")
                End If
                ' Cell 5 is colHeader.redo: after confirming, the form target is set to _blank
                ' just for that postback, so the redo redirect opens in a new window.
                If e.Item.Cells(5).Controls.Count() > 0 AndAlso e.Item.Cells(5).Controls(0).GetType.Name.ToLower = "DataGridLinkButton".ToLower Then
                    TryCast(e.Item.Cells(5).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:if(confirm(""" & mRm.GetString("S00304") & """)){" &
                        "jQuery('#Form1').attr('target', '_blank');eval(jQuery(this).attr('href'));jQuery('#Form1').removeAttr('target');}return false;")
                End If
                ' Cell 6 is colHeader.undo.
                If e.Item.Cells(6).Controls.Count() > 0 AndAlso e.Item.Cells(6).Controls(0).GetType.Name.ToLower = "DataGridLinkButton".ToLower Then
                    TryCast(e.Item.Cells(6).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:return confirm(""" & mRm.GetString("S00305") & """)")
                End If
                'check AuthorID&FillerID
                Dim CanUpdate, canDeleteCase As Boolean
                Dim lockDeleteSta As Object
                ' declare role and status variable
                Dim bCanReleaseTodoTask As Boolean
                Dim locSt As Integer
                Dim wiStatus As Boolean
                Dim lockDel As Boolean
                ' Update and redo rights are recomputed here with the same rules as adjustMenu, to
                ' pass them as URL flags.
                locSt = -1 : lockDeleteSta = -1
                bCanReleaseTodoTask = False : CanUpdate = False : wiStatus = False
                Dim canWatchWfProc As String = e.Item.Cells(thisColIndex.canWatchWfProc + miFixCol).Text
                Dim wfProcStr As String = ""

                ' A real work-item id also adds openWiId to the URL; DataGrid renders an empty
                ' value as &nbsp;.
                If e.Item.Cells(thisColIndex.wiId + miFixCol).Text <> "" AndAlso e.Item.Cells(thisColIndex.wiId + miFixCol).Text <> "&nbsp;" Then
                    wfProcStr = "&openWiId=" & e.Item.Cells(thisColIndex.wiId + miFixCol).Text
                    wiStatus = True
                End If
                locSt = e.Item.Cells(thisColIndex.lockState + miFixCol).Text
                lockDeleteSta = e.Item.Cells(thisColIndex.lockDeleteState + miFixCol).Text
                Select Case locSt
                    Case 0, 3, 4
                        lockDel = True
                    Case Else
                        lockDel = False
                End Select
                ' Deletable needs lock state 0, 3 or 4 and lock-delete state 0.
                canDeleteCase = (lockDel AndAlso (lockDeleteSta = 0))

                If wiStatus = False Then
                    If lockDel Then
                        CanUpdate = (e.Item.Cells(thisColIndex.canUpdate + miFixCol).Text <> 0)
                    End If
                Else
                    If canDeleteCase And e.Item.Cells(thisColIndex.lstFiller + miFixCol).Text = thisConn.m_stateForEsCore3.loginInfo.userId Then
                        bCanReleaseTodoTask = True
                    End If
                End If

                ' The open link shows the case read-only in main.aspx.
                Dim goCaseUrl As String = "main.aspx?repref=" & Session("repref") & "&rcId=" & e.Item.Cells(thisColIndex.rcId + miFixCol).Text & "&flag=" & Session("flag") & "&aepUrl=rcFrame.aspx&isReadOnly=1" & "&canWatchWfProc=" & canWatchWfProc & wfProcStr
                ' With update allowed and redo not, the URL ends "&caseEdit=1&caseRedo=0".
                goCaseUrl = goCaseUrl & "&caseEdit=" & IIf(CanUpdate, 1, 0)
                goCaseUrl = goCaseUrl & "&caseRedo=" & IIf(bCanReleaseTodoTask, 1, 0)
                ' With noCopy on, the link opens a popup window without address or menu bars.
                If miNoCopy = 1 Then
                    With (TryCast(e.Item.Cells(4).Controls(0), LinkButton).Attributes)
                        .Remove("href")
                        .Add("href", "#")
                        .Remove("target")
                        .Add("target", "_self")
                        .Remove("onclick")
                        .Add("onclick", "javascript:window.open('" & goCaseUrl & _
                                        "', 'answer', 'scrollbars=1,directories=no,location=no,menubar=no,resizable=1,status=no,toolbar=no');")
                    End With

                Else
                    ' Otherwise the link opens the case in a new tab.
                    With (TryCast(e.Item.Cells(4).Controls(0), LinkButton)).Attributes
                        .Remove("href")
                        .Add("href", goCaseUrl)
                        .Remove("target")
                        .Add("target", "_blank")
                    End With
                End If

                ' Only rows that kept the update link get an editable URL with isReadOnly=0.
                If e.Item.Cells(colHeader.update).Controls.Count > 0 AndAlso e.Item.Cells(colHeader.update).Controls(0).GetType.Name.ToLower = "DataGridLinkButton".ToLower Then
                    goCaseUrl = "main.aspx?repref=" & Session("repref") & "&rcId=" & e.Item.Cells(thisColIndex.rcId + miFixCol).Text & "&flag=" & Session("flag") & "&aepUrl=rcFrame.aspx&isReadOnly=0"
                    With (TryCast(e.Item.Cells(colHeader.update).Controls(0), LinkButton)).Attributes
                        .Remove("href")
                        .Add("href", goCaseUrl)
                        .Remove("target")
                        .Add("target", "_blank")
                    End With
                End If
            End If
            ' 设置数据区背景
            If turnflag = "1" Then

            Else
                ' Without fixed alternating colors, rows change color on selection, mouse-over and
                ' mouse-out.
                publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
            End If

            'cellFormat
            Dim bMainGrid As Boolean = (TryCast(sender, DataGrid).ID.ToLower = "dbgrid0")
            ' Main-grid cells are offset by the fixed columns; detail grids have none.
            Dim iFixCol As Integer = If(bMainGrid, miFixCol, 0)
            ' The first data column and, in the main grid, the rcId column are skipped, so
            ' identifiers are never cut.
            For iLast = iFixCol To .Cells.Count() - 1
                ' The first data column and, in the main grid, the rcId column are left as bound.
                If .Cells(iLast).Visible = True And iLast > iFixCol And (Not bMainGrid OrElse iLast <> thisColIndex.rcId + miFixCol) Then
                    m = .Cells(iLast).Text.Trim
                    If m <> "" Then
                        ' A midnight date-time is shown as a short date.
                        If IsDate(m) And e.Item.DataItem(CInt(iLast - iFixCol)).GetType.ToString.ToLower = "system.datetime" Then
                            'hour, Minute, Second All show time
                            If Hour(CDate(m)) = 0 And Minute(CDate(m)) = 0 And Second(CDate(m)) = 0 Then
                                .Cells(iLast).Text = CDate(m).ToShortDateString
                            End If
                        Else
                            ' if appear '...', bind pop window
                            If Len(m) > mIMaxLen And mIMaxLen > 0 Then
                                ' Texts longer than the limit are cut, e.g. limit 50 turns 80
                                ' characters into 50 plus " ...".
                                .Cells(iLast).Text = Left(m, mIMaxLen) & " ..."
                            End If
                        End If
                    End If
                End If
            Next

            '在每一行中加入连接
            If tabId <> 0 Then
                ' tabId "0" means the main grid, whose links BindPic adds after binding; detail
                ' cells use iLast + 1 directly because they have no fixed columns.
                For iLast = 0 To .Cells.Count() - 1
                    If e.Item.ItemIndex > -1 Then
                        Dim memCell As TableCell = e.Item.Cells(iLast)
                        ' Same key format and onclick as BindPic, using this grid's table id.
                        If m_arrLinkN.Item(tabId & "-" & CType(e.Item.ItemIndex, String) & "-" & (iLast + 1)) IsNot Nothing Then
                            hLink = New HyperLink
                            hLink.Text = memCell.Text
                            hLink.Style.Add("cursor", "pointer") '加入手标，表示可点击
                            ' GetColSpecBaseType finds the field through the map InitFieldMaps
                            ' built for this table.
                            Dim bIsCase_Link As Boolean = GetColSpecBaseType(CInt(tabId), CInt(iLast + 1)) = CESEnum_SpecialBaseType.ES_CASE_Link  '激活关联Case的功能
                            hLink.Attributes.Add("onclick", "javascript:GetLinkFile('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrLinkN.Item(tabId & "-" & CType(e.Item.ItemIndex, String) & "-" & (iLast + 1)))) & "'," & bIsCase_Link.ToString.ToLower() & ")")
                            memCell.Controls.Clear()
                            memCell.Controls.Add(hLink)
                        End If
                        ' Picture cells open through GetPic with the stored value.
                        If m_arrPicN.Item(tabId & "-" & e.Item.ItemIndex & "-" & (iLast + 1)) IsNot Nothing Then
                            hLink = New HyperLink
                            hLink.Text = memCell.Text
                            hLink.Attributes.Add("onclick", "javascript:GetPic('" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(m_arrPicN.Item(tabId & "-" & e.Item.ItemIndex & "-" & (iLast + 1)))) & "')")
                            hLink.Style.Add("cursor", "pointer") '加入手标，表示可点击
                            memCell.Controls.Clear()
                            memCell.Controls.Add(hLink)
                        End If
                        memCell = Nothing
                    End If
                Next
            End If

            ' 021023
            If thisstyle.setHWeight <> "1" Then
                ' Adds the byte counts of all non-hidden cells, in the system default encoding,
                ' and keeps the grid's maximum for SetGridWrapOrNo.
                Dim tmp1 As Integer = 0
                For iLast = 0 To .Cells.Count - 1
                    ' Hidden positions are compared after taking away the main grid's fixed-column
                    ' offset.
                    If m_sHiddenCols.Length = 0 OrElse Not pubfunc.f_itemExists(CStr(iLast - miFixCol), m_sHiddenCols, ",") Then
                        tmp1 = tmp1 + Encoding.Default.GetByteCount(.Cells(iLast).Text)
                    End If
                Next
                If tmp1 > m_hMaxCharCount(TryCast(sender, DataGrid).ID.ToLower) Then m_hMaxCharCount(TryCast(sender, DataGrid).ID.ToLower) = tmp1
            End If
            ' /021023

            ' 行内搜索匹配行高亮显示。
            If (Not String.IsNullOrEmpty(Me.txtSearch.Text)) Then
                ' The search text loses its leading and trailing % before matching.
                Dim Search As String = Me.txtSearch.Text.Trim("%"c)

                For cellIndex As Integer = 0 To e.Item.Cells.Count - 1
                    ' Hidden cells are never highlighted.
                    If (Not e.Item.Cells(cellIndex).Visible) Then Continue For

                    Dim flag As Boolean = False
                    Dim typeflag As Boolean = True
                    ' A value match through a type conversion is tried first; if the conversion
                    ' throws, the text comparison below is used.
                    Dim o As Object = e.Item.Cells(cellIndex)
                    If Not TypeOf o Is String Then
                        Try
                            Dim s As Object = Convert.ChangeType(Search, o.GetType())
                            If (s = o) Then flag = True
                        Catch ex As Exception
                            typeflag = False
                        End Try
                    End If
                    If (TypeOf o Is String OrElse Not typeflag) Then
                        ' Text matching checks prefix, then suffix, then containment, so a cell
                        ' containing the term is highlighted; searching "%abc" highlights "xabcx".
                        If (Not Me.txtSearch.Text.StartsWith("%") AndAlso e.Item.Cells(cellIndex).Text.StartsWith(Search)) Then
                            flag = True
                        ElseIf (Not Me.txtSearch.Text.EndsWith("%") AndAlso e.Item.Cells(cellIndex).Text.EndsWith(Search)) Then
                            flag = True
                        ElseIf (e.Item.Cells(cellIndex).Text.Contains(Search)) Then
                            flag = True
                        End If
                    End If
                    ' Cells that stop matching lose the highlight again.
                    If (flag) Then
                        e.Item.Cells(cellIndex).Style.Add("background-color", thisstyle.thselBgColor)
                    Else
                        e.Item.Cells(cellIndex).Style.Remove("background-color")
                    End If
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Lock or open handler taking rcId from the command argument; it builds a log text for the
    ''' command, calls OpenLock, rebuilds the grid and logs.
    ''' </summary>
    Private Sub lockApp(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim m_rcStatus As cRepCaseRepo
        Dim xmlMd As System.Xml.XmlDocument
        Dim sRcId As String = ""
        Dim sDesc As String = ""
        xmlMd = New System.Xml.XmlDocument

        ' CommandArgument carries the case id.
        sRcId = e.CommandArgument
        If e.CommandName = "lock" Then
            '锁定案件不在此限制用户的权限
            sDesc = PubWeb.rmFunc(mRm.GetString("S00299"), New String() {sRcId})
        ElseIf e.CommandName = "open" Then
            sDesc = PubWeb.rmFunc(mRm.GetString("S00300"), New String() {sRcId})
        End If

        m_rcStatus = New cRepCaseRepo()
        m_rcStatus.Connect(thisConn.m_stateForEsCore3, "", "")
        '去除 stateid 使其锁定成当前用户
        If Not m_rcStatus.OpenLock(sRcId, -1, -1) Then
            errWindow.errDebug(Me, m_rcStatus.ErrNumber - vbObjectError, m_rcStatus.ErrDescription, True)
            Exit Sub
        End If

        ' The grid is rebuilt so the row shows its new lock state.
        setdbgrid(Session("repref"))
        'AddLogScript
        ESVbPub2.AddLog(thisConn, mRm.GetString("S00290") & " - " & mRm.GetString("S00301"), sDesc)

    End Sub

    ''' <summary>
    ''' Handles the main grid's row commands: lock and unlock on the row's case, and redo, undo,
    ''' delProc and stopProc on its work item.
    ''' </summary>
    Private Sub dbGrid0_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid0.ItemCommand
        Dim nWiId, preWiid As String
        ' Column positions are restored so rcId and wiId are read from the right cells.
        If Me.ViewState("thisColIndex") IsNot Nothing Then
            thisColIndex = ViewState("thisColIndex")
        End If
        With e.Item
            ' Only data rows carry commands.
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
                Dim curRcid As String = e.Item.Cells(thisColIndex.rcId + miFixCol).Text
                Dim sDesc As String = ""

                ' 激活图象上的超链接
                If e.CommandName = "lock" OrElse e.CommandName = "unlock" Then
                    ' Lock and unlock make the same OpenLock call and differ only in log text; no
                    ' rebuild happens here, so Page_LoadComplete rebuilds the grid.
                    If e.CommandName = "lock" Then
                        sDesc = PubWeb.rmFunc(mRm.GetString("S00299"), New String() {curRcid})
                    ElseIf e.CommandName = "unlock" Then
                        sDesc = PubWeb.rmFunc(mRm.GetString("S00300"), New String() {curRcid})
                    End If
                    Dim m_rcStatus As New cRepCaseRepo
                    m_rcStatus.Connect(thisConn.m_stateForEsCore3, "", "")
                    If Not m_rcStatus.OpenLock(curRcid, -1, -1) Then
                        errWindow.errDebug(Me, m_rcStatus.ErrNumber - vbObjectError, m_rcStatus.ErrDescription, True)
                        Exit Sub
                    End If
                    'AddLogScript
                    ESVbPub2.AddLog(thisConn, mRm.GetString("S00290") & " - " & mRm.GetString("S00301"), sDesc)

                Else
                    '处理弹出菜单的内容
                    Dim curWiid As String = e.Item.Cells(thisColIndex.wiId + miFixCol).Text

                    ' The process commands need a work item; rows without one do nothing.
                    If curWiid = "" Or curWiid = "&nbsp;" Then Exit Sub

                    ' 上下文菜单
                    Dim cESM As cESM
                    cESM = New cESM
                    cESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
                    ' Each process command rebuilds the grid on success and shows the error on
                    ' failure.
                    Select Case e.CommandName()
                        Case "redo", "undo"
                            ' Redo and undo both start with Undo on the work item.
                            If Not cESM.Undo(curWiid, nWiId, preWiid, False) Then
                                Dim sMsg As String = mRm.GetString("S5813")

                                If cESM.ErrNumber() <> 0 Then
                                    sMsg = cESM.ErrDescription
                                End If
                                errWindow.errDebug(Me, cESM.ErrNumber(), sMsg, True)
                                Exit Sub
                            End If
                            ' Redo then redirects to main.aspx to work the item again (dowi=1);
                            ' undo rebuilds and shows a VBScript message box.
                            If e.CommandName = "redo" Then
                                Dim canWatchWfProc As String = e.Item.Cells(thisColIndex.canWatchWfProc + miFixCol).Text
                                Dim prgUrl As String = "main.aspx?repref=" & Session("repref") & "&rcId=" & curRcid & "&wiId=" & curWiid & "&aepUrl=../Appfunc/rcFrame.aspx" & "&tid=0&flag=" & Session("flag") & "&canWatchWfProc=" & canWatchWfProc & "&isReadOnly=0"
                                prgUrl = prgUrl & "&dowi=1"
                                Response.Redirect(prgUrl)
                            Else
                                setdbgrid(Session("repref"))
                                Dim script As String = ("MsgBox space(5) & " & """" & mRm.GetString("S00188") & """" & " & space(15), vbInformation+vbOKOnly,""" & mRm.GetString("S00147") & """" & vbCr)
                                errWindow.innerScript(Me, script, "vbscript", "showMsgClientScript", True, 0)
                            End If
                        Case "delProc"
                            ' Deletes the case's process, then confirms with a message box.
                            If Not cESM.DeleteProc(curRcid, nWiId, False, "") Then
                                errWindow.errDebug(Me, cESM.ErrNumber(), cESM.ErrDescription, True)
                                Exit Sub
                            Else
                                setdbgrid(Session("repref"))
                                Dim script As String = ("MsgBox space(5) & " & """" & mRm.GetString("S00348") & """" & " & space(15), vbInformation+vbOKOnly,""" & mRm.GetString("S00147") & """" & vbCr)
                                errWindow.innerScript(Me, script, "vbscript", "showMsgClientScript", True, 0)
                            End If
                        Case "stopProc"
                            ' Stops the case's process and rebuilds the grid.
                            If Not cESM.StopProc(curRcid) Then
                                errWindow.errDebug(Me, cESM.ErrNumber(), cESM.ErrDescription, True)
                                Exit Sub
                            Else
                                setdbgrid(Session("repref"))
                            End If
                    End Select
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Final rebuild for postbacks where no handler did one, such as a detail pager change, a
    ''' filter change or a lock/unlock; first requests are built in Page_Load.
    ''' </summary>
    Private Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LoadComplete
        If IsPostBack Then
            If m_bSetdbgridDone Then Exit Sub
            setdbgrid(Session("repref"))
        End If
    End Sub

    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload
    End Sub

    Private Sub btnSearch_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.ServerClick

    End Sub

    ''' <summary>
    ''' Only saves the choice in a cookie; the grids are rebuilt through Page_LoadComplete.
    ''' </summary>
    Protected Sub cbxDetailPager_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        WebPubFunc.SaveCookie(Request, Response, "detailpager", "val", IIf(cbxDetailPager.Checked, "1", "0"), "/")
    End Sub

    ''' <summary>
    ''' A filter change on a detail pager restarts that table at page 1 and stores the choice as "1"
    ''' or "0".
    ''' </summary>
    Private Sub PageFilterCheckedChanged(ByVal sender As Object, ByVal checked As Boolean, ByVal pageIndex As Integer)
        Dim TargetView As String = CType(sender, Uo_Pagination).TargetId
        Me.ViewState("PageIndex_" & TargetView) = 1
        Me.ViewState("PageFilterChecked_" & TargetView) = IIf(checked, "1", "0")
    End Sub

    ''' <summary>
    ''' Maps 1-based recordset columns to field definitions once per table id, matching on alias
    ''' when set and otherwise on name; the first column with that name wins.
    ''' </summary>
    Private Sub InitFieldMaps(ByVal rs As CLDBCommon.IESRecordset, ByVal tbl As ESRtTable)
        If FieldMaps.ContainsKey(tbl.Id) Then Exit Sub
        FieldMaps.Add(tbl.Id, New Dictionary(Of Integer, ESRtField))

        For i As Integer = 0 To tbl.Fields.Count - 1
            Dim ColName As String = tbl.Fields.Item(i).Alias
            If (String.IsNullOrEmpty(ColName)) Then ColName = tbl.Fields.Item(i).Name
            '寻找此Col在Field集合中的位置
            For j As Integer = 0 To rs.fieldCount - 1
                If (rs.fieldName(j) = ColName) Then
                    ' Keys are 1-based to match the column numbers used in the link keys.
                    FieldMaps(tbl.Id).Add(j + 1, tbl.Fields.Item(i))

                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the special base type of a 1-based column, or the enum's default value when the
    ''' table or column is not mapped.
    ''' </summary>
    Private Function GetColSpecBaseType(ByVal tblId As Integer, ByVal col As Integer) As CESEnum_SpecialBaseType
        If (Not FieldMaps.ContainsKey(tblId)) Then Return Nothing
        If (Not FieldMaps(tblId).ContainsKey(col)) Then Return Nothing
        Dim fld As ESRtField = FieldMaps(tblId)(col)

        Return fld.SpecialBaseType
    End Function
End Class
End Namespace
