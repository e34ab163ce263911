' Shows one saved query, chosen by Session("viewId"), as a server-paged main grid plus one extra
' grid per sub table, added to panelMain and filtered by the selected main row. Page_Load, the
' pager handlers and the sort handler change ViewState (CurrentPageIndex, PageCount, sort strings)
' and then call setdbgrid. setdbgrid reloads the query definition, binds one page through showGrid
' and builds each sub grid in newSubTable. While rows are copied into DataTables, picture, file
' and linked-field cells are recorded in hashtables keyed by grid, row and column.
' grid_itemDataBound reads those keys to turn cells into client-side links, and also formats
' dates, shortens long text and highlights search hits. The sub grids are created in code, so the
' whole set is rebuilt on every request.
Imports System.Web
Imports System.Configuration
Imports System.Data
Imports System.Collections
Imports System.Collections.Generic
Imports System.Text
Imports System.Math
Imports ADODB
Imports ESWeb10.publicCls
Imports ESWeb10.Pubfunc
Imports ESVbPub
Imports CLDBCommon
Imports System.Web.UI
Imports System.Xml
Imports ESWeb10.CaseRepo
Imports Spire.Xls
Imports System.Web.UI.WebControls
Imports ClESEpd
Imports System.Drawing
Imports ESDm.EsPubFunc
Imports ESDm
Imports ESCAL3


Namespace ESWeb10.ESWeb10
    Partial Public Class Appfunc_view
        Inherits ESBasePage

        ''' <summary>
        ''' Set from the query's Name each time setdbgrid loads the definition, so the name read
        ''' from the query string on first load is replaced.
        ''' </summary>
        Public a_sRptName As String = ""
        ''' <summary>
        ''' True only when the HeaderStyleWrap setting is the number 0. While it is False,
        ''' grid_itemDataBound gives header and footer cells a nowrap attribute.
        ''' </summary>
        Dim mbStyleWrap As Boolean = False
        ''' <summary>
        ''' Sort field and direction that getOrderInfo parses from a stored sort string. newSubTable
        ''' overwrites both, so they hold the main grid's sort only until the first sub table is
        ''' built.
        ''' </summary>
        Dim msOrdByFld As String = "" '20130211
        Dim miOrdBy As Long = 0 '20130211
        ''' <summary>
        ''' Maximum characters shown in a non-date cell before it is cut and " ..." is appended. The
        ''' dataMaxLen app setting replaces it, and 0 or less turns cutting off.
        ''' </summary>
        Dim mIMaxLen As Integer = 50 '20110506
        ''' <summary>
        ''' Number of leading non-data cells in the main grid, the "+" expand column. The cell index
        ''' minus this gives the data column; sub grids use 0 instead.
        ''' </summary>
        Dim miFixCol As Integer = 1
        Dim aepUrl As String

        Dim varrayList As New ArrayList
        Dim thisstyle As inc.styleInfo
        Private m_oQry As New cESQry
        ''' <summary>
        ''' Comma lists of main-query field names that are pictures, files or other linked fields
        ''' (for linked fields the alias is preferred). setdbgrid rebuilds them, and showGrid
        ''' matches them against recordset column names.
        ''' </summary>
        Private m_sPicCols As String = ""
        ''' <summary>
        ''' Picture values keyed "grid-row-column" with a 0-based row and a 1-based column
        ''' (m_arrLinkN does the same for file values). The grid part is the grid ID after "dbGrid":
        ''' "1" for the main grid and the DtId for sub grids.
        ''' </summary>
        Private m_arrPicN As New Hashtable
        Private m_sLinkCols As String = ""
        Private m_arrLinkN As New Hashtable
        ''' <summary>
        ''' Display text for file link numbers, indexed by row and by position in the link-column
        ''' list. MakeLinkNos fills it and replaces it on each call that has link columns.
        ''' </summary>
        Private m_arrLinkNos(,) As String = Nothing
        Private m_sFldLink As String = ""
        ''' <summary>
        ''' Linked-field names keyed "grid-column", with no row part, so every data row of that
        ''' column becomes an openCaseLink link.
        ''' </summary>
        Private m_arrFldLinkN As New Hashtable
        ''' <summary>
        ''' Per-grid character counts, keyed by lower-case grid ID. They are initialised by
        ''' InitMaxCharCount before binding and handed to SetGridWrapOrNo afterwards.
        ''' </summary>
        Private m_hMaxCharCount As New Hashtable
        ''' <summary>
        ''' Column index that GetHiddenColsNew returns for the main grid, kept in ViewState so
        ''' postbacks can restore it.
        ''' </summary>
        Private thisColIndex As colIndex
        Public Enum colHeader
            detail
        End Enum

        ''' <summary>
        ''' Syncs the pager with ViewState; the shown page is CurrentPageIndex + 1. At each end the
        ''' First/Previous or Next/Last buttons are swapped for plain labels, so a single page shows
        ''' all four as labels. PageChange relies on this and never steps outside 1..PageCount.
        ''' </summary>
        Sub ShowButton()
            btnGo.Visible = True
            Me.lblCurPage.Text = Me.ViewState("CurrentPageIndex") + 1
            Me.lblPageNum.Text = CStr((Me.ViewState("PageCount")))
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
        ''' Shared SortCommand handler for the main grid and every sub grid. The sort string lives
        ''' in ViewState under "sort" plus the grid ID, e.g. "sortdbGrid1" or "sortdbGrid15", in the
        ''' form "&lt;column&gt; asc" or "&lt;column&gt; desc".
        ''' </summary>
        Sub dataGridSort(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs)

            Dim sCol, sDesc, strsort As String

            strsort = CStr(Me.ViewState("sort" & sender.id))
            ' Only a string that already holds a direction is parsed, and the column is the text
            ' before its first space. Clicking the same column flips it ("Name asc" becomes "Name
            ' desc" and back); another column or an empty string starts at " asc".
            If Not (strsort.ToLower.IndexOf(" desc") = -1 And strsort.ToLower.IndexOf(" asc") = -1) Then
                sCol = strsort.Substring(0, strsort.IndexOf(" "))

                If sCol = e.SortExpression Then
                    If strsort.ToLower.IndexOf(" asc") = -1 Then
                        sDesc = " asc"
                    Else
                        sDesc = " desc"
                    End If
                Else
                    sDesc = " asc"
                End If
            Else
                sDesc = " asc"
            End If

            Me.ViewState("sort" & sender.id) = e.SortExpression & sDesc

            ' The grids are rebuilt after the new string is stored, so both the query and the
            ' DataView use it.
            setdbgrid(Session("viewId"))


        End Sub
        ''' <summary>
        ''' Jumps to the typed page. Non-numeric input becomes 1, values above PageCount become
        ''' PageCount and values below 1 become 1. The 1-based number is then stored as the 0-based
        ''' CurrentPageIndex; typing 7 with 5 pages shows page 5.
        ''' </summary>
        Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
            If Not IsNumeric(txtCurPage.Text) Then
                txtCurPage.Text = 1
            End If
            If txtCurPage.Text > Me.ViewState("PageCount") Then
                txtCurPage.Text = CStr((Me.ViewState("PageCount")))
            ElseIf txtCurPage.Text < 1 Then
                txtCurPage.Text = 1
            End If
            Me.ViewState.Item("CurrentPageIndex") = txtCurPage.Text - 1
            setdbgrid(Session("viewId"))


        End Sub
        ''' <summary>
        ''' Handles the first, pre, next and last commands by changing the 1-based page label and
        ''' storing it minus one, so "pre" on page 3 gives index 1. Bounds are not checked here
        ''' because ShowButton hides the buttons that would pass either end.
        ''' </summary>
        Sub PageChange(ByVal sender As Object, ByVal e As CommandEventArgs)
            Dim str As Object
            str = e.CommandArgument
            If str = "first" Then
                lblCurPage.Text = 1
            ElseIf str = "pre" Then
                lblCurPage.Text -= 1
            ElseIf str = "next" Then
                lblCurPage.Text += 1
            ElseIf str = "last" Then
                lblCurPage.Text = CStr((Me.ViewState("PageCount")))
            End If
            Me.ViewState.Item("CurrentPageIndex") = lblCurPage.Text - 1
            setdbgrid(Session("viewId"))


        End Sub
        ''' <summary>
        ''' Restores the main grid's column index if ViewState already holds one; Page_Load repeats
        ''' this on postback.
        ''' </summary>
        Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
            If Not Me.ViewState("thisColIndex") Is Nothing Then
                Me.thisColIndex = CType(Me.ViewState("thisColIndex"), colIndex)
            End If
        End Sub
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            'Put user code to initialize the page here
            If Session("conn") Is Nothing Then
                ' Without a connection in Session the page only shows the error and binds, with no
                ' grid.
                errWindow.errDebug(Me, 44, mRm.GetString("S00272"), True)
                Me.DataBind()
                Return
            Else
                If (mRm IsNot Nothing) Then
                    Page.DataBind()
                End If
            End If
            aepUrl = "../Appfunc/view.aspx"

            '20110406
            If ConfigurationManager.AppSettings("dataMaxLen") IsNot Nothing AndAlso IsNumeric(ConfigurationManager.AppSettings.Item("dataMaxLen")) Then
                ' Both settings are read on every request and apply only when present and numeric;
                ' otherwise the field defaults stay (50 characters, nowrap headers).
                mIMaxLen = CType(ConfigurationManager.AppSettings.Item("dataMaxLen"), Integer)
            End If
            If ConfigurationManager.AppSettings("HeaderStyleWrap") IsNot Nothing AndAlso IsNumeric(ConfigurationManager.AppSettings.Item("HeaderStyleWrap")) Then
                ' Only the exact value 0 lets header cells wrap.
                mbStyleWrap = CType(ConfigurationManager.AppSettings.Item("HeaderStyleWrap"), Double) = 0
            End If


            ' Grid style (page size, fonts, colours) shared by all grids. It must be in Session
            ' before any grid is built, since setdbgrid and grid_itemDataBound read it directly.
            thisstyle = CType(Session("GridStyleStructure"), inc.styleInfo)

            If Not IsPostBack Then
                Me.ViewState.Item("CurrentPageIndex") = 0
                ' An ifHasCond of "1" means a condition was supplied in Session("DataCond"). The
                ' view id and name are then not read again, and Session("viewId") keeps its
                ' earlier value.
                If Request.QueryString.Item("ifHasCond") IsNot Nothing Then
                    Me.ViewState("ifHasCond") = Request.QueryString("ifHasCond")
                Else
                    Me.ViewState("ifHasCond") = ""
                End If
                If Me.ViewState("ifHasCond") = "" Then
                    If Not Request.QueryString.Item("name") Is Nothing Then
                        a_sRptName = Server.UrlDecode(Request.QueryString.Item("name"))
                    End If
                    If Not Request.QueryString.Item("repref") Is Nothing Then
                        Session("viewId") = Request.QueryString.Item("repref")
                    Else
                        ' Without repref the view id is 0, and setdbgrid passes that to GetOne as
                        ' it is.
                        Session("viewId") = 0
                    End If
                End If
                ' The main sort string starts empty on first load, so no header sort applies until
                ' a header is clicked.
                Me.ViewState("sortdbGrid1") = ""
                '框架crm中的数据格式返回时，需重新设定  20111102
                If Me.ViewState("ifHasCond") <> "1" Then
                    Session("DataCond") = ""
                End If

                '框架crm中的群组保存到Session 20121214
                publicCls.SaveGrpFilterToSession(Me, Request)

                setdbgrid(Session("viewId"))
            Else
                ' Dynamically added sub grids and their handlers must exist again before postback
                ' events fire, so the grids are rebuilt here from the stored state. Handlers such
                ' as dataGridSort or PageChange then change ViewState and rebuild once more.
                Me.thisColIndex = CType(Me.ViewState("thisColIndex"), colIndex)
                setdbgrid(Session("viewId"))
            End If

        End Sub
        ''' <summary>
        ''' Builds everything for one view: the query definition, one page of main data with the
        ''' current sort, condition, group filter and search text, the export parameters and the sub
        ''' grids. On error or empty data the grid is hidden and paging resets to a single empty
        ''' page.
        ''' </summary>
        Sub setdbgrid(ByVal viewId As Integer)

            Dim rsTmp As CLDBCommon.IESRecordset
            Dim sFilter As String
            Dim sGroup As String
            Dim lRecordNum As Long
            Dim a As Integer

            Dim oQryRepo As New ESQryRepo '20150418
            oQryRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            ' When no definition comes back, the repository's error is shown and nothing is built.
            m_oQry = oQryRepo.GetOne(viewId, True, thisConn.m_stateForEsCore3.loginInfo.userId, False) '20140326
            If m_oQry Is Nothing Then
                errWindow.errDebug(Me, oQryRepo.ErrNumber - vbObjectError, oQryRepo.ErrDescription, True)
                Return '电脑视图不存在
            End If

            ' These tables describe row positions of this request's data, so old entries must go
            ' before new rows are recorded; Hashtable.Add throws on a repeated key.
            m_arrPicN.Clear()
            m_arrLinkN.Clear()
            m_arrFldLinkN.Clear()

            If m_oQry.bExport = True Then
                export.Visible = True
            Else
                export.Visible = False
            End If

            a_sRptName = m_oQry.Name

            Dim sShowFld As String

            sShowFld = ""
            Dim sortList As String = Me.ViewState("sortdbGrid1")

            ' getOrderInfo fills msOrdByFld and miOrdBy from the main grid's sort string for
            ' GetData below.
            getOrderInfo(sortList, msOrdByFld, miOrdBy)

            sFilter = ""
            lRecordNum = 0
            Dim asKeys As String

            asKeys = ""

            '首次加载栏目时，是否将三个表单已有数据一起加载
            If Me.ViewState("ifHasCond") = "1" Then
                ' The condition from the previous form is used only when ifHasCond is "1";
                ' otherwise sFilter stays empty.
                sFilter = Session("DataCond")
            End If

            '分页
            Dim iPageSize As Integer = thisstyle.pageSize


            '框架crm中的群组过滤 20121214
            Dim sGrpFilter As String = Session("grpFilter")
            If sGrpFilter Is Nothing Then sGrpFilter = ""

            Dim sOdbcField As String = ""
            '20150420
            rsTmp = oQryRepo.GetData(m_oQry, lRecordNum, sOdbcField, iPageSize, Me.ViewState.Item("CurrentPageIndex") + 1, sFilter, sGrpFilter, False, msOrdByFld, CType(miOrdBy, CESEnum_OrdType), GetFilter(txtSearch.Text), 0, 0, "")
            ' An error, a Nothing recordset and an empty recordset all fall through to the reset
            ' code after this If block.
            If oQryRepo.ErrNumber <> 0 Then
                errWindow.errDebug(Me, oQryRepo.ErrNumber - vbObjectError, oQryRepo.ErrDescription, True)
                '错误
            ElseIf rsTmp Is Nothing Then
            ElseIf rsTmp.eof Then
            Else
                dbGrid1.Visible = True

                m_sPicCols = "" '绑定数据后的显示列
                m_sLinkCols = ""
                m_sFldLink = ""
                ' Classifies each field once: picture and file fields by name, and other linked
                ' fields by alias when one is set, else by name. The ElseIf order keeps the three
                ' lists apart.
                For a = 0 To m_oQry.FldCount - 1
                    If m_oQry.Fld(a).BaseType = CESEnum_BaseType.ESP_PICTURE Then
                        f_appItemToList(m_oQry.Fld(a).FldName, m_sPicCols, ",", False)
                    ElseIf m_oQry.Fld(a).BaseType = CESEnum_BaseType.ESP_FILE Then
                        f_appItemToList(m_oQry.Fld(a).FldName, m_sLinkCols, ",", False)
                    ElseIf m_oQry.Fld(a).LinkType <> Enum_LinkType.NotLink AndAlso m_oQry.Fld(a).BaseType <> CESEnum_BaseType.ESP_FILE AndAlso m_oQry.Fld(a).BaseType <> CESEnum_BaseType.ESP_PICTURE Then ' 2016060
                        f_appItemToList(CStr(IIf(String.IsNullOrEmpty(m_oQry.Fld(a).Alias), m_oQry.Fld(a).FldName, m_oQry.Fld(a).Alias)), m_sFldLink, ",", False)
                    End If
                Next
                ' hiddenCols is empty here, so GetHiddenColsNew inside showGrid decides the hidden
                ' columns alone.
                showGrid(dbGrid1, rsTmp, asKeys, lRecordNum, "")


                ' Export parameters are semicolon-separated key|value pairs, e.g.
                ' "viewId|12;iPageSize|20;CurrentPageIndex|1;...". They are built before
                ' newSubTable overwrites msOrdByFld and miOrdBy with sub-table sorts.
                Session("exportPara") = "viewId|" & viewId & ";iPageSize|" & iPageSize & ";CurrentPageIndex|" & Me.ViewState.Item("CurrentPageIndex") + 1 & ";sFilter|" & sFilter & ";sGrpFilter|" & sGrpFilter & ";OrdByFld|" & msOrdByFld & ";OrdBy|" & miOrdBy & ";keyword|" & GetFilter(txtSearch.Text) '20150109


                '清除动态加入表单子窗体
                If panelMain.Controls.Count > 0 Then
                    ' Sub grids from an earlier build are removed so each sub table appears once.
                    panelMain.Controls.Clear()
                End If

                If m_oQry.SubTabCount = 0 Then
                    ' With no sub tables the "+" column in cell 0 is hidden. miFixCol still counts
                    ' it, so the cell-to-column arithmetic in grid_itemDataBound is unchanged.
                    dbGrid1.Columns(0).Visible = False '隐藏加载子档案“+”号 20110406便于更好处理宽度
                    Return
                Else
                    '动态加入主档案所有子窗体控件
                    '20140808
                    If m_oQry.SubTabCount = 0 Then
                        Return
                    End If
                    Dim oSubTab As cESQrySubTab
                    ' Each sub table is filtered by the selected main row inside newSubTable.
                    For a = 0 To m_oQry.SubTabCount - 1
                        oSubTab = m_oQry.GetSubTab(a)
                        newSubTable(oSubTab)
                    Next
                End If


                Return
            End If
            ' Reached on error, with no recordset or with no rows: the page shows zero records on
            ' a single page.
            dbGrid1.Visible = False
            lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState.Item("CurrentPageIndex") = 0
            ShowButton()
            '只有从前一窗体传入过滤条件时才显示
            If Me.ViewState("ifHasCond") <> "1" Then
                ' The button back to the condition form stays only when a condition came from it.
                btnGotoCond.Visible = False
            End If
        End Sub
        ''' <summary>
        ''' Adds a caption and a grid for one sub table, showing the rows that match the selected
        ''' main row. The grid ID "dbGrid" &amp; DtId is what grid_itemDataBound and dataGridSort
        ''' read back, so hashtable and ViewState keys use the same DtId.
        ''' </summary>
        Sub newSubTable(ByVal tab As cESQrySubTab)

            Dim lbl As New Label
            lbl.ID = "lbl" & tab.DtId
            lbl.Text = "[ " & tab.DtName & " ]"
            lbl.Font.Bold = True
            lbl.Attributes.Add("align", "left")
            lbl.ForeColor = Color.FromName("#FF9900")
            lbl.Style.Add("margin-left", "40px")
            ' The caption is added first and removed again if the sub table has no rows.
            panelMain.Controls.Add(lbl)
            Dim dgGrid As New DataGrid
            If Me.ViewState("sortdbGrid" & tab.DtId) Is Nothing Then
                Me.ViewState("sortdbGrid" & tab.DtId) = ""
            End If
            Dim sortList As String = Me.ViewState("sortdbGrid" & tab.DtId)
            ' This overwrites the shared msOrdByFld and miOrdBy with this sub grid's sort.
            getOrderInfo(sortList, msOrdByFld, miOrdBy)
            '控制子档案过滤条件
            Dim subFilter As String = ""
            ' Builds an XML filter from the selected main row. For each main-grid column whose
            ' header names a field configured for this sub table, a cond with that field id and
            ' the cell text is added, e.g. <filter op="and"><cond rtfId="7" v1="A001"/></filter>.
            ' With no selected row the filter stays empty.
            If dbGrid1.SelectedItem IsNot Nothing Then
                Dim tr As TableRow = dbGrid1.Controls(0).Controls(1)
                Dim listFldDef As List(Of cESQryFld) = m_oQry.GetMainTabConfFld(tab.DtId)
                Dim doc As New XmlDocument
                Dim nodeFilter As XmlElement = doc.CreateElement("filter")
                nodeFilter.SetAttribute("op", "and")
                For iCell As Integer = 1 To dbGrid1.SelectedItem.Cells.Count - 1
                    ' Header cells hold sort LinkButtons, and the "(A)" and "(D)" markers are
                    ' removed so the text can match a FldName. Cell 0 is skipped as the "+"
                    ' column.
                    Dim colName As String = CType(tr.Cells(iCell).Controls(0), LinkButton).Text.Trim().Replace("(A)", "").Replace("(D)", "")
                    For d As Integer = 0 To listFldDef.Count - 1
                        If listFldDef(d).FldName = colName Then
                            Dim nodeExpr As XmlElement = doc.CreateElement("cond")
                            nodeExpr.SetAttribute("rtfId", listFldDef(d).FldId)
                            nodeExpr.SetAttribute("v1", dbGrid1.SelectedItem.Cells(iCell).Text)
                            nodeFilter.AppendChild(nodeExpr)
                        End If
                    Next
                Next
                subFilter = nodeFilter.OuterXml
            End If

            Dim rs As CLDBCommon.IESRecordset
            Dim sRecCnt As Integer
            Dim sFilter As String = ""
            Dim oQryRepo As New ESQryRepo '20150418
            oQryRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            ' Page size 0, page 1 and the sub-table id ask for all of that sub table's rows in one
            ' block.
            rs = oQryRepo.GetData(m_oQry, sRecCnt, sFilter, 0, 1, subFilter, "", False, msOrdByFld, CType(miOrdBy, CESEnum_OrdType), "", 0, tab.DtId, "")
            If oQryRepo.ErrNumber <> 0 Then
                errWindow.errDebug(Me, oQryRepo.ErrNumber - vbObjectError, oQryRepo.ErrDescription, True)
                Return
            End If
            ' With no matching rows the caption is taken away and no grid is added.
            If rs.eof Then
                panelMain.Controls.Remove(lbl)
                Return
            End If
            Dim sTmp, sPicFlds As String
            Dim sLinkFlds As String
            Dim sFldLink As String
            sPicFlds = ""
            sLinkFlds = ""
            sFldLink = ""
            ' Classifies the sub table's fields the same way setdbgrid classifies the main
            ' query's, but into local lists.
            For Each fld As cESQryFld In (tab.Flds)
                If fld.BaseType = CESEnum_BaseType.ESP_PICTURE Then
                    pubfunc.f_appItemToList(fld.FldName, sPicFlds, ",", True)
                ElseIf fld.BaseType = CESEnum_BaseType.ESP_FILE Then
                    pubfunc.f_appItemToList(fld.FldName, sLinkFlds, ",", True)
                ElseIf fld.LinkType <> Enum_LinkType.NotLink AndAlso fld.BaseType <> CESEnum_BaseType.ESP_FILE AndAlso fld.BaseType <> CESEnum_BaseType.ESP_PICTURE Then  ' 2016060
                    pubfunc.f_appItemToList(fld.FldName, sFldLink, ",", True)
                End If
            Next

            Dim picCols, linkCols, tmpData As String
            picCols = "" '绑定数据后的显示列
            linkCols = ""
            tmpData = ""

            Dim dt As New DataTable
            Dim i As Integer
            ' Typed DataTable columns let the DataView sort dates and numbers by value rather than
            ' as text. Picture and file columns are recorded by 1-based position, and linked
            ' fields under "DtId-column".
            For i = 0 To rs.fieldCount - 1
                dt.Columns.Add(rs.get_fieldName(i))
                dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
                If (rs.get_fieldType(i) = ESDataTypes.ESDT_DateTime) Then
                    dt.Columns(dt.Columns.Count - 1).DataType = Type.GetType("System.DateTime")
                End If
                If (rs.get_fieldType(i) = ESDataTypes.ESDT_Double) Then
                    dt.Columns(dt.Columns.Count - 1).DataType = Type.GetType("System.Double")
                End If
                If (rs.get_fieldType(i) = ESDataTypes.ESDT_Long) Then
                    dt.Columns(dt.Columns.Count - 1).DataType = Type.GetType("System.Int32")
                End If
                If f_itemExists(rs.get_fieldName(i), sPicFlds, ",") Then
                    f_appItemToList(CStr(i + 1), picCols, ",", False)
                End If
                If f_itemExists(rs.get_fieldName(i), sLinkFlds, ",") Then
                    f_appItemToList(CStr(i + 1), linkCols, ",", False)
                End If
                If f_itemExists(rs.get_fieldName(i), sFldLink, ",") Then
                    m_arrFldLinkN.Add(tab.DtId & "-" & i + 1, rs.get_fieldName(i))
                End If
            Next
            ' Resolves the display text of every file link number in this recordset before rows
            ' are copied, and leaves the recordset at its first row.
            MakeLinkNos(rs, linkCols)
            Dim dr As DataRow
            Dim iIndex As Integer = 0
            Dim iLinkIdx As Integer
            While Not rs.eof
                dr = dt.NewRow
                For i = 0 To rs.fieldCount - 1
                    ' Missing or empty values, including an empty date, become DBNull, which the
                    ' typed columns accept.
                    If IsDBNull(rs.get_fields(i)) OrElse rs.get_fields(i) Is Nothing OrElse (rs.get_fieldType(i) = ESDataTypes.ESDT_DateTime AndAlso String.IsNullOrEmpty(rs.get_fields(i).ToString)) Then
                        dr(i) = DBNull.Value
                    Else
                        If (rs.get_fieldType(i) = ESDataTypes.ESDT_Double) Then
                            ' Doubles go in as text, and the Double column converts them back.
                            dr(i) = CStr(rs.get_fields(i))
                        Else
                            dr(i) = rs.get_fields(i).ToString

                            If Not String.IsNullOrEmpty(picCols) AndAlso pubfunc.f_itemExists(CStr(i + 1), picCols, ",") AndAlso Not rs.get_fields(i) Is Nothing AndAlso Not IsDBNull(rs.get_fields(i)) AndAlso Not String.IsNullOrEmpty(rs.get_fields(i)) Then

                                ' The key is "DtId-row-column", with the row 0-based within this
                                ' result and the column 1-based, e.g. "15-0-3". grid_itemDataBound
                                ' rebuilds the same key from the bound row's place in this table
                                ' and the cell index.
                                m_arrPicN.Add(tab.DtId & "-" & iIndex & "-" & (i + 1), rs.get_fields(i).ToString)
                            End If
                            If Not String.IsNullOrEmpty(linkCols) AndAlso pubfunc.f_itemExists(CStr(i + 1), linkCols, ",") AndAlso Not rs.get_fields(i) Is Nothing AndAlso Not IsDBNull(rs.get_fields(i)) AndAlso Not String.IsNullOrEmpty(rs.get_fields(i)) Then

                                m_arrLinkN.Add(tab.DtId & "-" & iIndex & "-" & (i + 1), rs.get_fields(i).ToString)

                                iLinkIdx = PubWeb.f_itemExistsIndex(CStr(i + 1), linkCols, ",")
                                ' When MakeLinkNos found a display text for this link number, the
                                ' cell shows that text, while m_arrLinkN keeps the raw value for
                                ' the click handler.
                                If Not m_arrLinkNos(iIndex, iLinkIdx) Is Nothing Then
                                    dr(i) = m_arrLinkNos(iIndex, iLinkIdx)
                                End If

                            End If
                        End If
                    End If
                Next
                dt.Rows.Add(dr)
                rs.MoveNext()

                iIndex += 1
            End While

            Dim dv1 As System.Data.DataView
            dv1 = New DataView(dt)
            ' The in-memory rows are sorted with the same "<column> asc|desc" string that
            ' dataGridSort stores; an empty string keeps the fetched order.
            dv1.Sort = Me.ViewState("sortdbGrid" & tab.DtId)
            '如果数据量为0则不加载子窗体表格控件 20140818
            If dv1.Count = 0 Then
                Return
            End If

            Try
                ' Handlers are attached before DataBind so every item passes through
                ' grid_itemDataBound. SortCommand is attached on every rebuild because the grid
                ' object is new on each request.
                With dgGrid
                    .ID = "dbGrid" & tab.DtId
                    .AllowPaging = False
                    .AllowSorting = True
                    .AutoGenerateColumns = True
                    .CellPadding = 3
                    .CellSpacing = 0
                    .BorderWidth = Unit.Pixel(1)
                    publicCls.DataStyleSet(dgGrid, thisstyle)
                    .DataSource = dv1
                    AddHandler .ItemDataBound, AddressOf grid_itemDataBound
                    publicCls.InitMaxCharCount(m_hMaxCharCount, .ID)
                    .DataBind()
                    If .AllowSorting Then
                        setGridHeaderText(dgGrid, Me.ViewState("sortdbGrid" & tab.DtId))
                    End If

                    AddHandler .SortCommand, AddressOf dataGridSort
                    .Attributes.Add("style", "margin-top: 5px;margin-bottom: 10px;margin-left:20px;border-bottom:1px #666 solid;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
                    '20130509
                    publicCls.SetGridWrapOrNo(dgGrid, thisstyle, m_hMaxCharCount(.ID.ToLower))

                End With
            Catch ex As Exception
                errWindow.errDebug(Me, -3001, ex.Message, True)
            End Try
            ' The grid is added even when binding threw, after the error has been reported.
            panelMain.Controls.Add(dgGrid)

            ' sFilter, passed to GetData above, seeds the hidden-column list for this grid.
            Dim sTmpHiddenCols As String = sFilter
            sTmpHiddenCols = ESVbPub.GetHiddenColsNew(rs, Nothing, sTmpHiddenCols, False, 0)
            If sTmpHiddenCols.Length > 0 Then
                ESVbPub.setGridHiddenCols(dgGrid, sTmpHiddenCols, 0, False)
            End If
        End Sub
        ''' <summary>
        ''' Binds one page of the main query to g and updates paging. Columns are copied into a
        ''' DataTable, and picture, file and linked-field positions are recorded under the key
        ''' prefix taken from g.ID after "dbGrid". File link numbers are replaced by their display
        ''' text. Any exception is shown, and the pager resets to one empty page.
        ''' </summary>
        Private Sub showGrid(ByVal g As DataGrid, ByRef rs As CLDBCommon.IESRecordset, ByVal hiddenCols As String, ByVal lRecordNum As Long, Optional ByVal picCols As String = "")
            If rs.eof Then Exit Sub

            Dim a, i As Integer
            Dim sCol As String = ""
            Dim sFld As String
            Dim colIndex As colIndex
            Dim dt As System.Data.DataTable
            Dim dv1 As System.Data.DataView
            Dim iPageSize As Integer

            Dim dr As DataRow
            Dim iIndex As Integer = 0
            Dim iLinkIdx As Integer
            Try
                ' GetHiddenColsNew returns the hidden columns as sCol and fills colIndex, which is
                ' kept in ViewState for later postbacks.
                sCol = ESVbPub.GetHiddenColsNew(rs, colIndex, hiddenCols, True, lRecordNum)

                Me.ViewState("thisColIndex") = colIndex
                Me.thisColIndex = colIndex

                dt = New System.Data.DataTable
                Dim linkCols, picCols1, tmpData As String
                picCols1 = "" '绑定数据后的显示列
                linkCols = ""
                tmpData = ""

                For i = 0 To rs.fieldCount - 1
                    sFld = rs.get_fieldName(i)
                    dt.Columns.Add(sFld)
                    dt.Columns(dt.Columns.Count - 1).AllowDBNull = True
                    '20070821(当时为解决不同时区导致的时间推。但是该设计确实有可能导致时间为空时默认为 1899-12-30，取消时需要mod) 
                    If (rs.get_fieldType(i) = ESDataTypes.ESDT_DateTime) Then
                        dt.Columns(dt.Columns.Count - 1).DataType = Type.GetType("System.DateTime")
                    End If
                    If f_itemExists(rs.get_fieldName(i), m_sPicCols, ",") Then
                        f_appItemToList(CStr(i + 1), picCols1, ",", False)
                    End If
                    If f_itemExists(rs.get_fieldName(i), m_sLinkCols, ",") Then
                        f_appItemToList(CStr(i + 1), linkCols, ",", False)
                    End If
                    If f_itemExists(rs.get_fieldName(i), m_sFldLink, ",") Then
                        m_arrFldLinkN.Add(g.ID.Substring(6) & "-" & (i + 1), rs.get_fieldName(i))
                    End If
                Next
                MakeLinkNos(rs, linkCols)

                iPageSize = thisstyle.pageSize

                lblRecordNum.Text = lRecordNum

                ' PageCount is the record count divided by the page size, rounded up and at least
                ' 1: 45 records with page size 20 give 3 pages, and 0 records give 1.
                Me.ViewState.Item("PageCount") = Max(1, Ceiling(lblRecordNum.Text / iPageSize))

                ' A current page past the last, e.g. after the result shrank, is moved back to the
                ' last page; the rows bound here were already fetched with the earlier index.
                If (Me.ViewState.Item("CurrentPageIndex") + 1) > Me.ViewState.Item("PageCount") Then
                    Me.ViewState.Item("CurrentPageIndex") = Me.ViewState.Item("PageCount") - 1
                End If

                iIndex = 0

                While Not rs.eof
                    dr = dt.NewRow
                    For i = 0 To rs.fieldCount - 1
                        ' An empty date value becomes DBNull, since a DateTime column cannot hold
                        ' an empty string.
                        If (rs.get_fieldType(i) = ESDataTypes.ESDT_DateTime) AndAlso String.IsNullOrEmpty(CStr(rs.get_fields(i))) Then
                            dr(i) = Convert.DBNull
                        Else
                            dr(i) = rs.get_fields(i)
                        End If


                        ' Keys use the row within this page (0-based) and the 1-based column, e.g.
                        ' "1-0-3" for the main grid's first row and third column.
                        If Not String.IsNullOrEmpty(picCols1) AndAlso pubfunc.f_itemExists(CStr(i + 1), picCols1, ",") AndAlso Not rs.get_fields(i) Is Nothing AndAlso Not IsDBNull(rs.get_fields(i)) AndAlso Not String.IsNullOrEmpty(rs.get_fields(i)) Then
                            m_arrPicN.Add(g.ID.Substring(6) & "-" & iIndex & "-" & (i + 1), rs.get_fields(i))
                        End If
                        If Not String.IsNullOrEmpty(linkCols) AndAlso pubfunc.f_itemExists(CStr(i + 1), linkCols, ",") AndAlso Not rs.get_fields(i) Is Nothing AndAlso Not IsDBNull(rs.get_fields(i)) AndAlso Not String.IsNullOrEmpty(rs.get_fields(i)) Then
                            m_arrLinkN.Add(g.ID.Substring(6) & "-" & iIndex & "-" & (i + 1), rs.get_fields(i))
                            Dim iTmp As Integer = i + 1
                            iLinkIdx = PubWeb.f_itemExistsIndex(iTmp.ToString(), linkCols, ",")
                            If Not m_arrLinkNos(iIndex, iLinkIdx) Is Nothing Then dr(i) = m_arrLinkNos(iIndex, iLinkIdx)
                        End If

                    Next
                    dt.Rows.Add(dr)
                    rs.MoveNext()
                    iIndex += 1
                End While

                dv1 = New DataView(dt)

                With g

                    publicCls.DataStyleSet(g, thisstyle)
                    .DataSource = dv1
                    .PageSize = iPageSize

                    AddHandler .ItemDataBound, AddressOf grid_itemDataBound

                    ' During this DataBind each item goes through grid_itemDataBound, which reads
                    ' the hashtables filled above.
                    .DataBind()
                    '20130509
                    publicCls.SetGridWrapOrNo(g, thisstyle, m_hMaxCharCount(.ID.ToLower))

                    If .AllowSorting Then
                        setGridHeaderText(g, Me.ViewState("sortdbGrid1"))
                    End If

                    .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
                End With
            Catch ex As XmlException
                errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
                lblRecordNum.Text = 0
                Me.ViewState("PageCount") = 1
                Me.ViewState("CurrentPageIndex") = 0
                ShowButton()
                Return
            Catch ex As Exception
                errWindow.errDebug(Me, -3001, ex.Message, True)
                lblRecordNum.Text = 0
                Me.ViewState("PageCount") = 1
                Me.ViewState("CurrentPageIndex") = 0
                ShowButton()
                Return
            End Try

            '===交叉色====

            If thisstyle.turnflag = "1" Then
                ' Alternate row colours are set after binding, only when the style's turnflag is
                ' "1".
                For i = 0 To g.Items.Count - 1
                    If (i Mod 2) = 0 Then
                        g.Items(i).BackColor = Color.FromName(thisstyle.turnColor1)
                    Else
                        g.Items(i).BackColor = Color.FromName(thisstyle.turnColor2)
                    End If
                Next

            End If

            ShowButton()
            ' The first row is selected by default, and a selection past the end of a shorter page
            ' goes back to row 0, so newSubTable has a row to filter by whenever there is data.
            If (g.SelectedIndex = -1 And g.Items.Count > 0) Then
                g.SelectedIndex = 0
            End If
            If g.SelectedIndex > g.Items.Count - 1 Then
                g.SelectedIndex = 0
            End If
            '隐藏列
            If sCol.Length > 0 Then
                ' Columns are hidden last so the hidden set applies to the generated columns.
                ESVbPub.setGridHiddenCols(g, sCol, 0, False)
            End If

        End Sub


        ''' <summary>
        ''' Looks up the display text of every file link number in rs with one repository call;
        ''' linkColsN holds 1-based column positions, e.g. "3,5". Values are gathered row by row
        ''' into one comma list, so with 2 rows the list is r0c3,r0c5,r1c3,r1c5. The value for row i
        ''' and link column ii sits at i * 2 + ii, and its text goes to m_arrLinkNos(i, ii).
        ''' </summary>
        Private Sub MakeLinkNos(ByVal rs As IESRecordset, ByVal linkColsN As String)
            If linkColsN = "" Then Exit Sub
            m_arrLinkNos = Nothing
            Dim dataArr() As String
            Dim i, ii As Integer
            Dim rsTmp As IESRecordset = Nothing
            Dim iIdx As Integer
            '比较用 
            Dim strDown As String
            Dim sql As String = ""
            Dim a_LinkNos() As String
            Dim hashLinkNos As Hashtable

            '先取得所有LinkNo
            dataArr = linkColsN.Split(",")
            For i = 0 To rs.rowCount - 1  '对关联栏目代号
                For ii = 0 To dataArr.Length - 1
                    ' Missing values are read as empty strings, so every row adds the same number
                    ' of entries and the positions stay aligned.
                    sql &= "," & rs.get_fields((CInt(dataArr(ii)) - 1), "")
                Next
                rs.MoveNext()
            Next
            ' The caller reads the rows again from the start.
            rs.MoveFirst()
            sql = Mid(sql, 2)
            ' With no rows the list is empty and nothing is looked up.
            If sql = "" Then Exit Sub
            Dim oRepo As cRepCaseRepo
            oRepo = New cRepCaseRepo
            oRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            rsTmp = oRepo.GetCaseLinkByLinkNos(sql)
            If oRepo.ErrNumber <> 0 Then
                ' A repository error is raised as an exception, which showGrid's Try turns into an
                ' error message.
                Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)
            End If
            hashLinkNos = New Hashtable
            If Not rsTmp Is Nothing Then
                a_LinkNos = sql.Split(",")
                strDown = ""
                For i = 0 To rsTmp.rowCount - 1
                    ' For a LinkNo returned more than once, the first display text is kept.
                    If Not hashLinkNos.ContainsKey(rsTmp.get_fields("LinkNo", "")) Then
                        hashLinkNos.Add(rsTmp.get_fields("LinkNo", ""), rsTmp.get_fields("display", ""))
                    End If
                    rsTmp.MoveNext()
                Next
                '二重
                ReDim m_arrLinkNos(rs.rowCount - 1, dataArr.Length - 1)
                iIdx = 0
                For i = 0 To rs.rowCount - 1
                    For ii = 0 To dataArr.Length - 1
                        strDown = a_LinkNos(i * dataArr.Length + ii)

                        ' A number with no display text leaves its slot Nothing, and the caller
                        ' then keeps the raw value.
                        If hashLinkNos.ContainsKey(strDown) AndAlso Not hashLinkNos(strDown) Is Nothing Then

                            m_arrLinkNos(i, ii) = hashLinkNos(strDown)
                        End If
                    Next
                Next
            End If
            rsTmp = Nothing
        End Sub

        ''' <summary>
        ''' Runs for every item of the main grid and of each sub grid. It styles all cells, tags
        ''' "detail" links, and in data rows turns recorded picture, file and linked-field cells
        ''' into client links. Header and footer items get header styling and return early; data
        ''' rows also get mouseover colours, date formatting, shortening and search highlighting.
        ''' </summary>
        Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
            Dim i As Long
            Dim n As Long
            Dim obj As Object
            Dim hasDate As Boolean

            ' The grid part of every hashtable key: "1" for dbGrid1 and the DtId for sub grids.
            Dim sTab As String = CType(sender, DataGrid).ID.Substring(6)

            n = e.Item.Cells.Count

            For i = 0 To n - 1
                Dim cellTmp As TableCell
                Dim menuId As String
                menuId = ""
                cellTmp = e.Item.Cells(i)
                cellTmp.Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                cellTmp.Style.Add("color", thisstyle.HbgFontColor)
                If cellTmp.Controls.Count > 0 Then
                    obj = cellTmp.Controls(0)
                    If String.Compare(cellTmp.Controls(0).GetType().Name, "linkbutton", True) = 0 Or String.Compare(cellTmp.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then '创建自定义目的类的情况下类型为DataGridLinkButton
                        DirectCast(cellTmp.Controls(0), LinkButton).Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                        DirectCast(cellTmp.Controls(0), LinkButton).Style.Add("color", thisstyle.HbgFontColor)
                        menuId = TryCast(cellTmp.Controls(0), LinkButton).Text ''取得链接按钮的文字
                    ElseIf String.Compare(cellTmp.Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                        DirectCast(cellTmp.Controls(0), HyperLink).Style.Add("font-size", thisstyle.HbgFontSize.ToString)
                        DirectCast(cellTmp.Controls(0), HyperLink).Style.Add("color", thisstyle.HbgFontColor)
                    End If
                    ' A link whose text equals the S00086 resource string gets the id
                    ' "detail-<itemIndex>" and a menuId attribute.
                    If menuId = mRm.GetString("S00086") Then
                        Dim menuIdAttr As String = "detail"
                        obj.Attributes.Add("id", menuIdAttr + "-" + e.Item.ItemIndex.ToString()) ''为链接按钮加上 “循环”或 “明细”属性
                        cellTmp.Attributes.Add("menuId", menuIdAttr)
                    End If
                End If

                ' Only data items (ItemIndex 0 or more) can carry pictures or links. The key
                ' column is i - miFixColTmp + 1: in the main grid, cell 3 maps to key column 3
                ' (data column 2 plus one), and in a sub grid cell 3 maps to key column 4.
                If e.Item.ItemIndex > -1 Then
                    '处理快捷查看
                    Dim miFixColTmp As Integer = CInt(IIf(sTab = 1, miFixCol, 0))
                    Dim iRowKey As Integer = e.Item.ItemIndex
                    ' After a DataView sort, ItemIndex and table position differ (item 0 may be
                    ' table row 4), and the table position is what matches the stored keys.
                    If TypeOf e.Item.DataItem Is DataRowView Then
                        Dim drvKey As DataRowView = DirectCast(e.Item.DataItem, DataRowView)
                        iRowKey = drvKey.Row.Table.Rows.IndexOf(drvKey.Row)
                    End If
                    If Not m_arrPicN(sTab & "-" & iRowKey & "-" & (i - miFixColTmp + 1)) Is Nothing Then
                        Dim hlkPic As New HyperLink
                        hlkPic.Text = cellTmp.Text
                        ' The stored value is encoded for a JavaScript string literal, and the
                        ' second argument is 1 for pictures and 2 for files.
                        hlkPic.Attributes.Add("onclick", "javascript:GetPicOrLink('" & HttpUtility.JavaScriptStringEncode(CStr(m_arrPicN(sTab & "-" & iRowKey & "-" & (i - miFixColTmp + 1)))) & "',1)")
                        hlkPic.Style.Add("cursor", "pointer")
                        cellTmp.Controls.Clear()
                        cellTmp.Controls.Add(hlkPic)
                    End If
                    If Not m_arrLinkN(sTab & "-" & iRowKey & "-" & (i - miFixColTmp + 1)) Is Nothing Then
                        Dim hlkPic As New HyperLink
                        hlkPic.Text = cellTmp.Text
                        hlkPic.Attributes.Add("onclick", "javascript:GetPicOrLink('" & HttpUtility.JavaScriptStringEncode(CStr(m_arrLinkN(sTab & "-" & iRowKey & "-" & (i - miFixColTmp + 1)))) & "',2)")
                        hlkPic.Style.Add("cursor", "pointer")
                        cellTmp.Controls.Clear()
                        cellTmp.Controls.Add(hlkPic)
                    End If
                    ' openCaseLink gets the item index, the field name, the dataset's DtId for the
                    ' main grid or the sub table's DtId, and the query id.
                    If m_arrFldLinkN.ContainsKey(sTab & "-" & CStr(i - miFixColTmp + 1)) Then
                        Dim hlkPic As New HyperLink
                        hlkPic.Text = cellTmp.Text
                        hlkPic.Attributes.Add("onclick", String.Format("javascript:openCaseLink('{0}','{1}','{2}','{3}')",
                                                                       e.Item.ItemIndex,
                                                                       HttpUtility.JavaScriptStringEncode(CStr(m_arrFldLinkN(sTab & "-" & CStr(i - miFixColTmp + 1)))),
                                                                       IIf(sTab = "1", m_oQry.Ds.DtId, sTab),
                                                                       m_oQry.Id))
                        hlkPic.Style.Add("cursor", "pointer")
                        cellTmp.Controls.Clear()
                        cellTmp.Controls.Add(hlkPic)
                    End If
                End If
                cellTmp = Nothing
            Next
            ' Header and footer items have no DataItem. Their cells take the header font and
            ' colour, get nowrap unless mbStyleWrap is set, and skip the data-row steps.
            If e.Item.DataItem Is Nothing Then
                n = e.Item.Cells.Count
                For i = 0 To n - 1
                    Dim cellTmp As TableCell
                    cellTmp = e.Item.Cells(i)
                    cellTmp.Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                    cellTmp.Style.Add("color", thisstyle.thbgFontColor)
                    If cellTmp.Controls.Count > 0 Then
                        If String.Compare(cellTmp.Controls(0).GetType().Name, "linkbutton", True) = 0 Or String.Compare(cellTmp.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then  '创建自定义目的类的情况下类型为DataGridLinkButton
                            DirectCast(cellTmp.Controls(0), LinkButton).Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                            DirectCast(cellTmp.Controls(0), LinkButton).Style.Add("color", thisstyle.thbgFontColor)
                        ElseIf String.Compare(cellTmp.Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                            DirectCast(cellTmp.Controls(0), HyperLink).Style.Add("font-size", thisstyle.thbgFontSize.ToString)
                            DirectCast(cellTmp.Controls(0), HyperLink).Style.Add("color", thisstyle.thbgFontColor)
                        End If
                    End If
                    cellTmp = Nothing
                Next

                If Not mbStyleWrap Then
                    '20110828
                    n = e.Item.Cells.Count
                    For i = 0 To n - 1
                        Dim cellTmp As TableCell
                        cellTmp = e.Item.Cells(i)
                        ' Removing the attribute first keeps it from being added twice.
                        cellTmp.Attributes.Remove("nowrap")
                        cellTmp.Attributes.Add("nowrap", "nowrap")
                        cellTmp = Nothing
                    Next
                End If
                Return
            End If


            ' Applies the style's selected, mouseover and mouseout colours to the row.
            SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)

            n = e.Item.Cells.Count
            Dim sVal As String
            Dim iFixCol As Integer = CInt(IIf(sTab = "1", miFixCol, 0))
            ' In the main grid, formatting starts after the fixed column.
            For i = iFixCol To n - 1
                If e.Item.Cells(i).Visible Then
                    sVal = e.Item.Cells(i).Text.Trim()
                    If sVal <> "" Then
                        '定制日期型数据
                        hasDate = IsDate(sVal)
                        ' DataItem(i - iFixCol) is the source column behind cell i; only the main
                        ' grid has the "+" column at cell 0. A midnight time shows as a short date. A value on
                        ' 1899-12-30, the zero date of OLE Automation dates, carries only a time
                        ' and shows as a short time.
                        If hasDate And e.Item.DataItem(CInt(i - iFixCol)).GetType().ToString.ToLower = "system.datetime" Then
                            If Hour(sVal) = 0 And Minute(sVal) = 0 And Second(sVal) = 0 Then
                                e.Item.Cells(i).Text = CDate(sVal).ToShortDateString
                            ElseIf Year(sVal) = 1899 AndAlso Month(sVal) = 12 AndAlso Day(sVal) = 30 Then ' 不管获取方式以及数据库是用日期还是用时间
                                e.Item.Cells(i).Text = CDate(sVal).ToShortTimeString
                            End If
                        ElseIf Len(sVal) > mIMaxLen And mIMaxLen > 0 Then
                            ' With mIMaxLen 50, an 80-character value shows its first 50
                            ' characters and " ...".
                            e.Item.Cells(i).Text = Left(sVal, mIMaxLen) & " ..."
                        End If
                    End If
                End If
            Next
            ' Highlights cells that match the search text with % trimmed from both ends. A typed
            ' value is compared for equality after converting the text to its type, so "12"
            ' matches 12.0 in a Double column. If the conversion throws, the cell text is used,
            ' and it matches whenever it contains the trimmed text.
            If Not String.IsNullOrEmpty(txtSearch.Text) Then
                Dim sVal1 As String = txtSearch.Text.Trim("%")
                Dim oCellVal As Object
                For i = 0 To e.Item.Cells.Count - 1
                    If Not e.Item.Cells(i).Visible Then
                        Continue For
                    End If
                    Dim blnIsBind As Boolean = False
                    Dim isNum As Boolean = True
                    ' Cells before the fixed-column count have no DataItem column, so their text
                    ' is used.
                    If i >= iFixCol Then
                        oCellVal = e.Item.DataItem(CInt(i - iFixCol))
                    Else
                        oCellVal = e.Item.Cells(i).Text
                    End If

                    If Not TypeOf oCellVal Is String Then
                        Dim sVal2 As Object
                        Try
                            sVal2 = Convert.ChangeType(sVal1, oCellVal.GetType())
                            If sVal2 = oCellVal Then
                                blnIsBind = True
                            End If
                        Catch ex As Exception
                            isNum = False
                        End Try
                    End If
                    If TypeOf oCellVal Is String OrElse isNum = False Then
                        If Not txtSearch.Text.StartsWith("%") AndAlso e.Item.Cells(i).Text.StartsWith(sVal1) Then
                            blnIsBind = True
                        ElseIf Not txtSearch.Text.EndsWith("%") AndAlso e.Item.Cells(i).Text.EndsWith(sVal1) Then
                            blnIsBind = True
                        ElseIf e.Item.Cells(i).Text.Contains(sVal1) Then
                            blnIsBind = True
                        End If
                    End If
                    If (blnIsBind) Then
                        e.Item.Cells(i).Style.Add("background-color", thisstyle.thselBgColor)
                    Else
                        ' Cells that no longer match lose the highlight.
                        e.Item.Cells(i).Style.Remove("background-color")
                    End If




                Next
            End If
        End Sub

        Sub dbGrid1_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dbGrid1.ItemCommand
            Dim item As DataGridItem
            item = e.Item
            If Not (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem) Then
                Exit Sub
            End If
        End Sub

        ''' <summary>
        ''' Selecting another main row rebuilds every grid so the sub tables follow the new row.
        ''' </summary>
        Private Sub dbGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dbGrid1.SelectedIndexChanged
            setdbgrid(Session("viewId"))
        End Sub

        ''' <summary>
        ''' Sends the user to the condition form and passes this page's path as aepUrl.
        ''' </summary>
        Private Sub btnGotoCond_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGotoCond.Click
            Response.Redirect("dataCond.aspx?isView=1" & "&aepUrl=" & aepUrl)
        End Sub

        ''' <summary>
        ''' Needs no code: the postback alone makes Page_Load rebuild the grids with txtSearch,
        ''' which both GetData and grid_itemDataBound read.
        ''' </summary>
        Private Sub btnSearch_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.ServerClick

        End Sub


    End Class
End Namespace
