' Renders a stored workbook as an HTML page of per-sheet tables, with a generated stylesheet,
' sheet tabs, row and column rulers, pictures and charts, plus the client scripts that configure
' the browser-side book. On the first request Page_Load builds the book from query-string
' parameters through ESBook_new and writes the stylesheet; on postbacks ESBook_load restores it
' from Session("bookDatas") using the key that PreRender left in ViewState("thisBookKey"). Button
' handlers for row/column insert and delete and for case edit/redo run after Page_Load and work on
' that same moBaseBook. Page_PreRender then rebuilds every sheet's controls, fills them from
' moBaseBook.ArrV, saves the book back to the session and emits startup scripts. The mbEnd flag,
' set by any failed load, makes PreRender skip all of this and only report a page-load error.
Imports System.IO
Imports System.Data
Imports ESCore.DbBase
Imports System.Xml
Imports ADODB
Imports ESBaseObj
Imports ESBaseEnum
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Threading
Imports ClientCache
Imports ESCal
Imports System.Text.RegularExpressions
Imports ESMenu
Imports System.Configuration

Namespace ESWeb10.ESWeb10
Partial Public Class Main1
    Inherits ESBasePage

#Region "属性定义"
    ''' <summary>
    ''' WebBook wrapper created anew by both ESBook_new and ESBook_load; its maMenus and maRuleMenus
    ''' dictionaries are changed by dealMenu and bindAppRulesGrid and serialized into the "menu"
    ''' script in Page_PreRender.
    ''' </summary>
    Private m_oBook As WebBook
    ''' <summary>
    ''' The book being shown, returned by either NewBook or loadFromSession; nearly every rendering
    ''' step reads its XML roots (moBkRoot, moTpRoot, moTsNode, moCssNode), moSheetInfo and
    ''' BookProp.
    ''' </summary>
    Public moBaseBook As BaseBook
    ''' <summary>
    ''' Set in Page_Load to True only when the browser name reported by Request.Browser contains
    ''' "IE" or "ie".
    ''' </summary>
    Dim bIE As Boolean = True
    ''' <summary>
    ''' Emptied in Page_Init1 for iPad and iPhone user agents; otherwise keeps this quoted DTD text.
    ''' </summary>
    Public m_sDocType As String = """http://www.w3.org/TR/html4/loose.dtd"""
    ''' <summary>
    ''' Set whenever the session check, book creation or Page_Load fails; Page_PreRender tests it
    ''' first and then emits only the pageLoadError script, because every later step dereferences
    ''' moBaseBook.
    ''' </summary>
    Dim mbEnd As Boolean = False
    ''' <summary>
    ''' Becomes True inside ESBook_load so that Page_Load and insertRow, which both check it on
    ''' postback, restore the book from the session at most once per request.
    ''' </summary>
    Private mbLoadedBook As Boolean = False

    ''' <summary>
    ''' Filled from the fontname attribute of the first sheet's att/standard element in
    ''' createCssFile and written as the body font-family.
    ''' </summary>
    Private msFontName As String = ""
    ''' <summary>
    ''' createCssFile always resets this to "10" before writing the body font-size, so the body rule
    ''' is always 10pt.
    ''' </summary>
    Private msFontSize As String = "10"

    ''' <summary>
    ''' Class given to a sheet's Grid table when its sheet info has DisplayGridline set; otherwise
    ''' createWindow_createTable uses "SimpleResultTable2".
    ''' </summary>
    Private Const cstMainTableClassName As String = "SimpleResultTable"

    ''' <summary>
    ''' Class shared by the horizontal and vertical ruler tables built in createWindow_createRuler.
    ''' </summary>
    Private Const cstHeadClassName As String = "SimpleResultTableHead"

    ''' <summary>
    ''' Height used for the header row (row 0) of each grid when headers are displayed, for the
    ''' first vertical ruler row and for column 1 of the horizontal ruler.
    ''' </summary>
    Private Const cstHeaderHeight As String = "22px"

    ''' <summary>
    ''' Width applied only to the row-1 cell of the vertical ruler, which sets the ruler column
    ''' width.
    ''' </summary>
    Private Const cstHeaderWidth As String = "38px"

    ''' <summary>
    ''' Cap on rows rendered per sheet in createWindow_fillTable; a value of 0 or below means no
    ''' cap, since Math.Min(0, rows) = 0 falls back to the full row count.
    ''' </summary>
    Private mlLoadingMaxRows As Long '设置一个最大加载行数

    ''' <summary>
    ''' Forced to 500 in Page_Init1 when the configured value is not positive; on the server it is
    ''' only passed to the client as ES.ActiveBook.LoadingRows.
    ''' </summary>
    Private mlLoadingRows As Long '6.0.2812.30会使用该参数。默认加载500行，加载小于等于该行，认为全部加载；如果要加载Book.pageLoadRowsPerTime行，则局部加载，初始只加载500行


#End Region

#Region "Page_Init"

    ''' <summary>
    ''' Runs before Page_Load, so the doc type and both loading limits are fixed before any book is
    ''' built or rendered.
    ''' </summary>
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Request.UserAgent can be Nothing, in which case ToLower throws; the empty Catch leaves
        ' m_sDocType at its default instead of failing the page.
        Try
            If Request.UserAgent.ToLower.Contains("ipad") OrElse Request.UserAgent.ToLower.Contains("iphone") Then
                m_sDocType = ""
            End If
        Catch ex As Exception

        End Try

        ' The result is used as-is, so 0 (the value passed as the second argument) keeps row
        ' loading uncapped in createWindow_fillTable.
        mlLoadingMaxRows = WebPubFunc.GetSettings("LoadingMaxRows", 0)
        '读webconfig中的项，得到此值，将其设置为参数.缓冲行数
        mlLoadingRows = WebPubFunc.GetSettings("LoadingRows", 500)
        ' Guarantees a positive value for the client; a setting of 0 or -1 becomes 500.
        If mlLoadingRows <= 0 Then
            mlLoadingRows = 500
        End If
    End Sub

#End Region

#Region "Page_Load===>ESBook_new;ESBook_Ini"

    ''' <summary>
    ''' First request: build the book, escape its input variables into a hidden field and write the
    ''' stylesheet; postback: restore the book from the session. Both paths end by binding the
    ''' manual rules grid, and any failure sets mbEnd so PreRender only reports the error.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The page proceeds only when either a connection or a notice marker is in the session;
        ' with neither, an error window is queued and rendering is cut short through mbEnd.
        If Session("conn") Is Nothing And Session("notice") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            errWindow.innerScript(Me, "openError();", "JavaScript", "error", False, 1)
            mbEnd = True
            Return
        Else
            Try
                ' Both values are passed to NewBook in ESBook_new, and msLastKK also selects which
                ' earlier book entry is evicted from Session("bookDatas").
                msLastKK = WebPubFunc.GetRequest(Request, "lastKK", Nothing)
                msLastRepref = WebPubFunc.GetRequest(Request, "lastRepref", Nothing)
                ' IIf evaluates both branches; an empty browser name yields False, otherwise True
                ' when "IE" or "ie" appears anywhere in the name.
                bIE = IIf(Request.Browser.Browser <> String.Empty, (Request.Browser.Browser.IndexOf("IE") >= 0 Or Request.Browser.Browser.IndexOf("ie") >= 0), False)
                If Not Me.IsPostBack Then
                    If mRm IsNot Nothing Then
                        ' Data-binding expressions in the page markup are evaluated only on the
                        ' first request and only when the resource manager mRm exists.
                        Me.Page.DataBind()
                    End If
                    ' Marks the save state as not clicked (0) when the book is first opened.
                    hidClickedBtnSave.Value = CStr(clickedBtnSave.notClicked)
                    If ESBook_new() = False Then
                        errWindow.innerScript(Me, "openError();", "JavaScript", "error", False, 1)
                        mbEnd = True
                        Return
                    Else
                        ' Only when the rules-inputs XML contains at least one InputVar element is
                        ' it copied into the hidden field, with angle brackets turned into
                        ' entities so it travels as plain text, e.g. "<InputVar/>" becomes
                        ' "&lt;InputVar/&gt;".
                        If Me.moBaseBook.moRulesInputsRoot.GetElementsByTagName("InputVar").Count > 0 Then
                            hidInputVars.Value = moBaseBook.moRulesInputsRoot.OuterXml
                            hidInputVars.Value = Replace(Replace(hidInputVars.Value, "<", "&lt;"), ">", "&gt;")
                        End If
                    End If

                    ' The stylesheet is generated only on the first request; postbacks rely on
                    ' hidCssFile1 still carrying the file name set here.
                    createCssFile()
                Else
                    ' Event handlers run after Page_Load, so this is normally where a postback
                    ' restores the book; insertRow checks the same flag.
                    If mbLoadedBook = False Then
                        ESBook_load()
                    End If
                End If

                ' Runs on every request, including postbacks; it exits at once when the book has
                ' no manual rules.
                bindAppRulesGrid()
            Catch em As Exception
                ' Any exception during loading is reported with code -191 and stops further
                ' rendering via mbEnd.
                errWindow.errDebug(Me, -191, em.Message, True)
                errWindow.innerScript(Me, "openError();", "JavaScript", "error", False, 1)
                mbEnd = True
            End Try
        End If
    End Sub

#End Region

#Region "Page_PreRender"

    ''' <summary>
    ''' Builds the whole visible page from moBaseBook in a fixed order: menus, print settings, copy
    ''' protection, formula errors, sheet controls, table contents, charts, client caches, session
    ''' save, then the startup scripts.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' A failed load leaves moBaseBook unusable, so only a flag for the client script is
        ' emitted and everything else is skipped.
        If mbEnd = True Then
            Dim strScript As String = ""
            strScript += "ES.ActiveBook.pageLoadError = true ;" & vbCrLf
            errWindow.innerScript(Me, strScript, "JavaScript", "activebook", False, 0)
            Return
        End If
        ' Note that hidCssFile receives BookProp.kk, while the stylesheet file name itself lives
        ' in hidCssFile1.
        hidCssFile.Value = Me.moBaseBook.BookProp.kk


        '把菜单处理提到前面，因为forClient_setActiveBookAtt有对菜单是否存在的判断
        dealMenu()
        '处理打印设置
        If Not Me.IsPostBack AndAlso Me.moBaseBook.moTpRoot IsNot Nothing And Me.moBaseBook.msPrintProp.Length > 0 Then
            ' Print settings are applied only on the first request, only when a template root
            ' exists and only when msPrintProp is non-empty.
            publicCls.setPrintProp(Me, Me.moBaseBook.msPrintProp)
        End If

        ' Copy blocking is applied only when the book both forbids copying and is read-only.
        If moBaseBook.BookProp.ForbidCopy And moBaseBook.BookProp.IsReadOnly Then
            forbidCopy()
        End If

        '取系统设置中是否显示计算公式错误，但不能改变WebBook中同名变量，其对应计算公式功能含义不同
        getErrorFormula()

        ' Runs before createWindow_fillTables, which reads each sheet's rows from moBaseBook.ArrV.
        Me.moBaseBook.MakeArrv_PreRender()

        ' Creates the Panel{n}/PanelMain{n}/Grid{n} controls; the next call finds them by those
        ' IDs, so this must run first.
        createWindow()

        ' Also sets m_hStyle, which forClient_setActiveBookAtt serializes further down.
        createWindow_fillTables()


        '下面三个函数必须保证createWindow在其之前执行
        If Me.moBaseBook.moChartsRoot IsNot Nothing Then
            ' Chart objects are registered only when the book has a charts root; an export failure
            ' is reported with code 190 but rendering continues.
            chartCLs.setChartsObj(Me, moBaseBook.moChartsRoot, moBaseBook.moBkRoot, Nothing, moBaseBook.moSheetInfo)
            If EsMsChart.ExportChartImages(Me.moBaseBook.moChartsRoot, Me.moBaseBook.ArrV, Me.moBaseBook.moFormat,
                    Me.moBaseBook.moTpRoot) = False Then
                errWindow.errDebug(Me, 190, EsMsChart.m_sErr, True)
            End If
        End If
        '使用客户端缓存前一刻需要把解析出来的单元格数据做客户端缓存
        If Not moBaseBook.BookProp.IsReadOnly Then forClient_makeCellMap()

        '缓存树节点数据到客户端
        If Not moBaseBook.BookProp.IsReadOnly Then forClient_createClientCache()

        ' The book is saved and its key stored in ViewState so that ESBook_load on the next
        ' postback can find the same entry in Session("bookDatas").
        EsWebCore.SaveBookToSession(Me, moBaseBook)

        ViewState("thisBookKey") = moBaseBook.BookProp.kk

        ' Runs after dealMenu, since the existing comment notes it checks whether menus exist.
        forClient_setActiveBookAtt()


        Dim strt As String = "<script type='text/javascript' language='javascript'>"

        ' Stays 0 for read-only books or when the user has no options; otherwise it takes the
        ' user's MoveDirect value.
        Dim nMoveDire As Integer = 0

        If Not moBaseBook.BookProp.IsReadOnly Then

            If Not thisConn.m_oUserOption Is Nothing Then

                nMoveDire = thisConn.m_oUserOption.MoveDirect

            End If

        End If
        ' The client receives the sheet panel count, the current sheet index and the move
        ' direction; with three panels, txtCurSheet "1" and no user options the call is
        ' WorkBook_init(3,1,0), and Val of an empty value gives 0.
        strt = strt + " WorkBook_init(" + Me.PanelTotal.Controls.Count.ToString + "," + CInt(Val(txtCurSheet.Value)).ToString + "," + nMoveDire.ToString() + ");"
        strt = strt & "</script>"
        ClientScript.RegisterStartupScript(Me.GetType(), "test", strt)


        strt = "<script type='text/javascript' language='javascript'>"
        ' The stylesheet is attached with document.createStyleSheet where the browser offers it,
        ' otherwise by appending a link element through jQuery; the path is encoded for a
        ' JavaScript string, and for the link also as an HTML attribute.
        Dim cssFilePath As String = "../tmpStyles/" & Me.hidCssFile1.Value
        strt = strt + "(document.createStyleSheet) ? document.createStyleSheet(""" & HttpUtility.JavaScriptStringEncode(cssFilePath) & """) : jQuery('<link rel=""stylesheet"" type=""text/css"" href=""" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlAttributeEncode(cssFilePath)) & """ />').appendTo('head');"
        strt = strt & "</script>"
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "css", strt)

        ' The whole menu script, including the CTI include call, is emitted only when at least one
        ' menu entry exists.
        If Me.m_oBook.maMenus.Count > 0 Then
            strt = "<script type='text/javascript' language='javascript'>"
            ' Menu and rule-menu dictionaries are serialized to JSON and evaluated on the client
            ' as the thisMenu and thisRuleMenu objects.
            strt = strt + "var thisMenu=eval(""(" & JsonTools.toJson(m_oBook.maMenus, True) & ")""); var thisRuleMenu=eval(""(" & JsonTools.toJson(m_oBook.maRuleMenus, True) & ")"");"
            ' Books opened with flag "Q" expose an empty sRcid_main; all other flags expose the
            ' encoded RcId.
            If moBaseBook.BookProp.Flag = "Q" Then
                strt = strt + "var sRcid_main = '';"
            Else
                strt = strt + "var sRcid_main = '" + HttpUtility.JavaScriptStringEncode(moBaseBook.BookProp.RcId) + "';"
            End If
            strt = strt + "var sFormFlag = '" + HttpUtility.JavaScriptStringEncode(moBaseBook.BookProp.Flag) + "';"
            strt = strt + "var sKK = '" + HttpUtility.JavaScriptStringEncode(moBaseBook.BookProp.kk) + "';"
            strt = strt + "var sRtid_main = '" + HttpUtility.JavaScriptStringEncode(moBaseBook.BookProp.RtId) + "';"
            strt = strt + "var sExportExcelTitle = '" + mRm.GetString("S00363") + "';"

            '增加界面是否显示0值，以及快速输入区是否可输入
            strt = strt + "var sDisplayZeros = '" & PubWeb.GetWorkBookOptions(Me.moBaseBook.moOptions, "view/window", "DisplayZeros") & "';"
            '为可扩展考虑，添加变量isDisableExcelExport
            strt = strt + " var isDisableExcelExport;"
            ' The variable is declared for every book but set to true only for editable books, so
            ' read-only books leave it undefined.
            If Not moBaseBook.BookProp.IsReadOnly Then
                strt = strt + " isDisableExcelExport=true;"
            End If
            Dim cti_enabled, cti_appConfig, cti_wait_svr, cti_sessionToken,
                cti_new_url, cti_find_url, cti_rtNo, cti_connChain As String
            cti_enabled = WebPubFunc.GetSettings("cti_enabled", "False")

            cti_appConfig = WebPubFunc.GetSettings("cti_appConfig", "")

            cti_wait_svr = String.Empty

            cti_sessionToken = String.Empty

            cti_new_url = String.Empty

            cti_find_url = String.Empty

            cti_rtNo = String.Empty

            cti_connChain = String.Empty

            ' CTI support needs the setting to be exactly "True" (case-sensitive string
            ' comparison) and a non-empty config file name relative to the site root.
            If cti_enabled = "True" And cti_appConfig <> String.Empty Then
                Dim oFileContent = PubWeb.GetAppConfigXml(Me.Page.Server.MapPath("~") & "\" & cti_appConfig)
                If oFileContent IsNot Nothing Then
                    ' Fills cti_wait_svr, cti_sessionToken, cti_rtNo and cti_new_url through ByRef
                    ' arguments for the current application and database.
                    PubWeb.GetCtiConfigFromXml(oFileContent, thisConn.loginAppName, thisConn.m_stateForEsCore3.db, cti_wait_svr, cti_sessionToken, cti_rtNo, cti_new_url)
                End If

                ' cti_rtNo and cti_new_url are parallel comma lists; the position of this book's
                ' RtNo in the first selects the entry in the second, e.g. rtNo "A,B" with RtNo "B"
                ' gives nIndex 1 and the second URL entry.
                If cti_rtNo <> "" Then
                    Dim cti_rtNos() As String = cti_rtNo.Split(",")
                    Dim nIndex As Long = Array.IndexOf(cti_rtNos, moBaseBook.BookProp.RtNo)
                    If nIndex <> -1 Then

                        Dim leftTop As New xlRng
                        Dim rightTop As New xlRng

                        ' Each selected entry is split on "|": part 0 and part 2 are cell
                        ' references parsed into row/column pairs, part 1 is the connection
                        ' database id and part 3 the template id; the "1" initial values are
                        ' always overwritten.
                        Dim cti_connDbId As String = 1
                        Dim cti_rtId As String = 1
                        PubWeb.CellInterpreter(cti_new_url.Split(",")(nIndex).Split("|")(0), leftTop.r1, leftTop.c1)
                        PubWeb.CellInterpreter(cti_new_url.Split(",")(nIndex).Split("|")(2), rightTop.r1, rightTop.c1)
                        cti_connDbId = cti_new_url.Split(",")(nIndex).Split("|")(1)
                        cti_rtId = cti_new_url.Split(",")(nIndex).Split("|")(3)
                        ' The client function is called only if it is defined on the page, so a
                        ' page without the CTI script ignores this.
                        strt = strt & " if (typeof(IncludeObject) != 'undefined') IncludeObject(" & cti_connDbId & "," & leftTop.r1 & "," & leftTop.c1 & "," & cti_rtId & "," & rightTop.r1 & "," & rightTop.c1 & ",'" & cti_wait_svr & "',0);"
                    End If
                End If
            End If
            strt = strt & "</script>"
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "menu", strt)
        End If

    End Sub

#End Region

#Region "insertRow===>insertRC;delRC"

    ''' <summary>
    ''' One handler serves all four buttons; the sender's id decides between rows ("r") and columns
    ''' ("c") and between insert (delIns = 1) and delete (delIns = -1).
    ''' </summary>
    Private Sub insertRow(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInsertRow.ServerClick, btnInsertCol.ServerClick,
            btnDelRow.ServerClick, btnDelCol.ServerClick
        ' Without a session connection nothing is changed and PreRender only reports an error.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            mbEnd = True
            Return
        End If

        ' Page_Load normally restored the book already; this guard makes the handler work even if
        ' it did not.
        If mbLoadedBook = False Then
            ESBook_load()
        End If
        Dim sInOr As String = ""
        Dim delIns As Integer = 1
        Dim rc As Long
        'delIns==1时为插入，==-1时为删除
        If sender.id = "btnInsertRow" Or sender.id = "btnDelRow" Then
            sInOr = "r"
            rc = CLng(hidCurR.Value)
            delIns = IIf(sender.id = "btnInsertRow", 1, -1)
        Else
            sInOr = "c"
            rc = CLng(hidCurC.Value)
            delIns = IIf(sender.id = "btnInsertCol", 1, -1)
        End If

        Dim count As Long
        ' The count comes from hidNumIns for the two insert buttons and from hidNumDel for the two
        ' delete buttons.
        If sender.id.ToString.IndexOf("Insert") >= 0 Then
            count = CLng(hidNumIns.Value)
        ElseIf sender.id.ToString.IndexOf("Del") >= 0 Then
            count = CLng(hidNumDel.Value)
        End If



        Dim strErrmsg As String
        ' Deletion is refused, with a message naming the blocking table, when the range would
        ' touch a summary table.
        If delIns = -1 Then
            strErrmsg = String.Empty
            If canDelRC(sInOr, rc, count, strErrmsg) = False Then
                errWindow.errDebug(Me, 358, strErrmsg, True)
                Return
            End If
        End If


        If delIns = 1 Then
            Dim Node_cell As XmlElement
            ' The current cell must lie inside some f range of a t element on the current sheet
            ' (sheet numbers here are 1-based, hence txtCurSheet + 1); its parent t element is the
            ' form that will grow.
            Node_cell = moBaseBook.moTsNode.SelectSingleNode("t/" & "f[@sh='" & CStr(CDbl(txtCurSheet.Value) + 1) & "' and @r1<=" & hidCurR.Value & " and " & hidCurR.Value & "<=@r2 and @c1<=" & hidCurC.Value & " and " & hidCurC.Value & "<=@c2 ]")

            Dim fmNode As XmlElement
            fmNode = Node_cell.ParentNode

            If sInOr Is Nothing OrElse sInOr.Length = 0 Then
                sInOr = "r"
                If fmNode.GetAttribute("s") = editStyle.clientCalc Then
                    sInOr = "c"
                ElseIf fmNode.GetAttribute("s") = editStyle.clientCalcNew Then
                    If Node_cell.GetAttribute("hm") = "2" Then
                        sInOr = "c"
                    End If
                End If
            End If
            ' A position strictly inside the field's range is moved back one, while positions on
            ' the range edges stay; with r1 = 5 and r2 = 10, rc = 7 becomes 6 and rc = 5 stays 5.
            If rc > CDbl(Node_cell.GetAttribute(sInOr & "1")) AndAlso rc < CDbl(Node_cell.GetAttribute(sInOr & "2")) Then
                rc = rc - 1
            End If

            ' The form is expanded by count rows or columns at rc.
            moBaseBook.expandForm(sInOr, CInt(count), CInt(rc), fmNode, True, False)

        ElseIf delIns = -1 Then
            ' Deletion passes the current sheet and cell along with the direction, count and start
            ' position.
            moBaseBook.delRC(sInOr, count, rc, Nothing, CInt(txtCurSheet.Value), CInt(hidCurR.Value), CInt(hidCurC.Value), False)

        End If

    End Sub
    ''' <summary>
    ''' Returns False when the delete range overlaps a summary table on the current sheet: sumCol
    ''' tables are checked for rows and sumRow tables for columns. The range is baseRC to baseRC +
    ''' delNum - 1, so deleting 3 rows from row 4 tests 4..6.
    ''' </summary>
    Private Function canDelRC(ByVal insertAt As String, ByVal baseRC As Long, ByVal delNum As Long, ByRef errMsg As String) As Boolean
        Dim r1 As Long
        Dim r2 As Long
        r1 = baseRC
        r2 = baseRC + delNum - 1
        Dim xPath As String
        ' The three OR clauses catch a range whose start falls inside the table, whose end falls
        ' inside it, or which covers the table completely.
        xPath = "t[@sh=" & CStr(CDbl(txtCurSheet.Value) + 1) & " and @s=" & IIf(insertAt = "r", CESEnum_TabStyle.sumCol, CESEnum_TabStyle.sumRow) & " and (" & _
            "(@" & insertAt & "1<=" & r1 & " and " & r1 & "<=@" & insertAt & "2) or " & _
            "(@" & insertAt & "1<=" & r2 & " and " & r2 & "<=@" & insertAt & "2) or " & _
            "(" & r1 & "<=@" & insertAt & "1 and @" & insertAt & "2<=" & r2 & ")) ]"

        Dim oTsElmt As XmlElement
        oTsElmt = Me.moBaseBook.moTsNode.SelectSingleNode(xPath)

        ' Only the first overlapping table is reported; its n attribute is inserted into the
        ' resource message.
        If oTsElmt IsNot Nothing Then
            If insertAt = "r" Then
                errMsg = PubWeb.rmFunc(mRm.GetString("S00505"), oTsElmt.GetAttribute("n"))
            Else
                errMsg = PubWeb.rmFunc(mRm.GetString("S00506"), oTsElmt.GetAttribute("n"))
            End If
            Return False
        End If

        Return True
    End Function
#End Region

#Region "ESBook_new()"

    ''' <summary>
    ''' Creates the book from the request through NewBook and returns False, after showing the error
    ''' unless suppressed, when the WebBook reports a non-zero error number.
    ''' </summary>
    Private Function ESBook_new() As Boolean
        m_oBook = New WebBook(thisConn, thisConn.localDba)

        '此处对BookProp初始化,以便外部调用NewBook方法时传入BookProp参数
        Dim oOl As New BookProp(True, "", "", "", False)

        SetBookPropFmRequest_(oOl)

        Dim bReVal As Boolean = True

        ' A missing showErr parameter compares equal to "" in VB and gives False; any other value
        ' is converted to Boolean.
        Dim bShowErr As Boolean = IIf(Request.QueryString("showErr") = "", False, Request.QueryString("showErr"))

        ' Session("TransPara") is handed over here and cleared at the end of this method, so it is
        ' used by one book creation only.
        moBaseBook = m_oBook.NewBook(oOl, 0, msLastRepref, msLastKK, Session("TransPara"), False, False)


        If Not Me.m_oBook.errNumber = 0 Then
            bReVal = False
            ' The error window is shown only when showErr is false or absent.
            If bShowErr = False Then
                errWindow.errDebug(Me, Me.m_oBook.errNumber, Me.m_oBook.errDesc, True)
            End If

            ' On failure the book is checked in again whenever a book object came back or the
            ' BookProp already has a kk value.
            If Me.moBaseBook IsNot Nothing OrElse Not String.IsNullOrEmpty(oOl.kk) Then
                ESVbPub.checkInBook(thisConn, oOl, True)
            End If
        End If
        ' The previous book's data is removed from Session("bookDatas") when its key is present,
        ' so opening a new book drops the last one's cached data.
        If Not String.IsNullOrEmpty(msLastKK) Then
            Dim bdata As Hashtable = Page.Session.Item("bookDatas")
            If bdata IsNot Nothing AndAlso bdata.Count > 0 AndAlso bdata.ContainsKey(msLastKK) Then
                EsWebCore.DoRemoveBookDataFromSession(Me, bdata, msLastKK)
            End If
        End If
        If Session("TransPara") IsNot Nothing Then
            Session("TransPara") = Nothing
        End If
        ' True unless NewBook reported an error.
        Return bReVal
    End Function

#End Region
    ''' <summary>
    ''' 从request中获得书本属性
    ''' </summary>
    ''' <param name="book"></param>
    ''' <remarks></remarks>
    Private Sub SetBookPropFmRequest_(ByRef book As BookProp)
        ' Missing query parameters become empty strings rather than Nothing.
        book.RtId = IIf(Request.QueryString("repref") Is Nothing, "", Request.QueryString("repref"))
        book.RcId = IIf(Request.QueryString("rcId") Is Nothing, "", Request.QueryString("rcId"))
        book.WiId = IIf(Request.QueryString("wiId") Is Nothing, "", Request.QueryString("wiId"))
        book.OpenWiId = IIf(Request.QueryString("openWiId") Is Nothing, "", Request.QueryString("openWiId"))
        ' True only when the parameter is present and equals 1.
        book.CanWatchWfProc = IIf(Request.QueryString("canWatchWfProc") Is Nothing, False, IIf(Request.QueryString("canWatchWfProc") = 1, True, False))

        ' Flag may stay Nothing here; the later Flag checks test for Nothing first.
        book.Flag = Request.QueryString("flag")

        ' The raw query string is kept and later reused to build the save URL in
        ' forClient_setActiveBookAtt.
        book.Para = Request.ServerVariables("QUERY_STRING")

        book.AepUrl = IIf(Request.QueryString("aepUrl") Is Nothing, "", Request.QueryString("aepUrl"))
        ' Any value of isLink, even empty, counts as a link request, but it is honoured only once:
        ' Session("isLink") must be truthy and is cleared when used, so reopening the same URL is
        ' treated as a non-link request.
        book.IsLink = IIf(Request.QueryString("isLink") Is Nothing, False, True)
        If book.IsLink Then
            If Session("isLink") Is Nothing OrElse Not Session("isLink") Then
                book.IsLink = False
            Else
                Session("isLink") = Nothing
            End If
        End If
        ' hasTransData is considered only for link requests and is True only for the value "1".
        If book.IsLink Then
            book.hasTransData = False
            If Not Request.QueryString("hasTransData") Is Nothing Then
                If Request.QueryString("hasTransData") = "1" Then
                    book.hasTransData = True
                End If
            End If
        End If

        ' The first matching rule wins: dowi=1 without a link or isCaseRedo=1 makes the book
        ' editable, a work item id makes it read-only, flag "R" read-only, flag "Q" editable, then
        ' an explicit isReadOnly parameter, and otherwise read-only. For example wiId=5 with
        ' isReadOnly=0 is still read-only.
        If (Not book.IsLink And Request.QueryString("dowi") = "1") OrElse
                (Not Request.QueryString("isCaseRedo") Is Nothing AndAlso Request.QueryString("isCaseRedo") = 1) Then
            book.IsReadOnly = False

        ElseIf book.WiId <> "" Then
            '关联状态下，需要判断工作单元
            book.IsReadOnly = True
            '********以下两个elseif没用，book.isReadOnly在js-esbase中会更新
        ElseIf (Not book.Flag Is Nothing) AndAlso book.Flag = "R" Then
            book.IsReadOnly = True
        ElseIf (Not book.Flag Is Nothing) AndAlso book.Flag = "Q" Then
            book.IsReadOnly = False
        ElseIf Not Request.QueryString("isReadOnly") Is Nothing Then
            book.IsReadOnly = (CDbl(Request.QueryString("isReadOnly")) = 1)
        Else
            book.IsReadOnly = True
        End If

        ' Any non-zero noCopy setting forbids copying; tipDelay falls back to the value 5000
        ' passed here.
        book.ForbidCopy = WebPubFunc.GetSettings("noCopy", 0) <> 0
        book.TipDelay = WebPubFunc.GetSettings("tipDelay", 5000)
        '********以上两个elseif没用，book.isReadOnly在js-esbase中会更新
        If Not Session("notice") Is Nothing AndAlso Session("notice") = (thisConn.m_stateForEsCore3.server & "," & thisConn.m_stateForEsCore3.db) Then
            book.IsNotice = True
            Session("notice") = Nothing
        End If
        If Request.QueryString("caseEdit") IsNot Nothing Then
            ' caseEdit and caseRedo are True only for numeric 1; a non-numeric value makes CDbl
            ' throw.
            book.bCaseEdit = (CDbl(Request.QueryString("caseEdit")) = 1)
        End If
        If Request.QueryString("caseRedo") IsNot Nothing Then
            book.bCaseRedo = (CDbl(Request.QueryString("caseRedo")) = 1)
        End If

    End Sub

#Region "ESBook_DealMenu"

    ''' <summary>
    ''' Lets the WebBook fill its menus, then adjusts them: query-only books pre-select every manual
    ''' rule, and the Excel export and temporary-save buttons may be disabled.
    ''' </summary>
    Private Sub dealMenu()
        Me.m_oBook.dealMenu(Me.moBaseBook.BookProp)

        '判断是否是查询模板，查询模板的规则如果默认选中，则需要将其在选中状态中保留
        If Me.moBaseBook.BookProp.QryOnly Then
            ' Every rule row with a checkbox is checked and its hidden id collected; Mid(…, 2)
            ' drops the leading comma, so ",3,7" becomes "3,7".
            If Me.GridRules.Items.Count > 0 Then
                Dim item As DataGridItem
                Dim sRuleIds As String = ""
                For Each item In Me.GridRules.Items
                    If item.FindControl("C") IsNot Nothing Then
                        CType(item.FindControl("C"), HtmlControls.HtmlInputCheckBox).Checked = True
                        sRuleIds = sRuleIds & "," & CType(item.FindControl("hidId"), HtmlControls.HtmlInputHidden).Value
                    End If
                Next
                Me.hidSelRules.Value = Mid(sRuleIds, 2)
            End If
        End If
        ' When the setting is non-zero and the user's template ACL is not read-only, the export
        ' button is disabled; both branches end with the entry set to "disable".
        If WebPubFunc.GetSettings("exprotExlToLocal", 0) <> 0 Then
            Dim oAcl As New cACMgr
            oAcl.Connect(thisConn.m_stateForEsCore3, "", "")
            Dim bReadOnly, bCanDelete As Boolean
            oAcl.UserTmpAcl(thisConn.m_stateForEsCore3.loginInfo.userId, Me.moBaseBook.BookProp.RtId, bReadOnly, bCanDelete, False, False)
            If Not bReadOnly Then
                If m_oBook.maMenus.ContainsKey("tbtn_excel_export") Then
                    m_oBook.maMenus.Item("tbtn_excel_export") = "disable"
                Else
                    m_oBook.maMenus.Add("tbtn_excel_export", "disable")
                End If
            End If
        End If

        ' A read-only work item disables the temporary-save button whether or not the entry
        ' already existed.
        If Me.moBaseBook.BookProp.bWiIsReadOnly Then
            If m_oBook.maMenus.ContainsKey("btnSaveTempWi") Then
                m_oBook.maMenus.Item("btnSaveTempWi") = "disable"
            Else
                m_oBook.maMenus.Add("btnSaveTempWi", "disable")
            End If
        End If
    End Sub

#End Region

#Region "forbidCopy"

    ''' <summary>
    ''' Blocks the context menu, text selection, copy, cut and every key press on the form;
    ''' selection and key presses also move focus to the toolbar's print item. The startup script
    ''' adds the same handlers as FOR/EVENT script blocks that cancel through
    ''' window.event.returnValue.
    ''' </summary>
    Public Sub forbidCopy()
        Dim sAtt = CType(Me.FindControl("Form1"), HtmlControls.HtmlForm).Attributes
        sAtt.Add("oncontextmenu", "return false;")
        sAtt.Add("onselectstart", "toolbar1.items.get(""tbtn_print"").focus();return false;")
        sAtt.Add("oncopy", "return false;")
        sAtt.Add("oncut", "return false;")
        sAtt.Add("onkeydown", "toolbar1.items.get(""tbtn_print"").focus();return false;")
        sAtt = Nothing
        Dim ostr As String = ""
        ostr += "<script type='text/javascript' language='javascript' FOR=document EVENT=oncontextmenu>"
        ostr += " document_oncontextmenu()"
        ostr += "</script>"
        ostr += "<script type='text/javascript' id='clientEventHandlersJS' language='javascript'>"
        ostr += "function document_oncontextmenu() {window.event.returnValue=false}"
        ostr += "</script>"

        ostr += "<script type='text/javascript' language='javascript' FOR=document EVENT=onselectstart>"
        ostr += " document_onselectstart()"
        ostr += "</script>"
        ostr += "<script type='text/javascript' id='clientEventHandlersJS' language='javascript'>"
        ostr += "function document_onselectstart() {toolbar1.items.get(""tbtn_print"").focus();window.event.returnValue = false}"
        ostr += "</script>"

        ostr += "<script type='text/javascript' language='javascript' FOR=document EVENT=onkeydown>"
        ostr += " document_onkeydown()"
        ostr += "</script>"
        ostr += "<script type='text/javascript' id='clientEventHandlersJS' language='javascript'>"
        ostr += "function document_onkeydown() {toolbar1.items.get(""tbtn_print"").focus();window.event.returnValue = false}"
        ostr += "</script>"
        ClientScript.RegisterStartupScript(Me.GetType(), "nocopybody", ostr)

    End Sub

#End Region

#Region "ESBookload===>loadFromSession"

    ''' <summary>
    ''' Needs a key left in ViewState by an earlier PreRender and a matching entry still in
    ''' Session("bookDatas"); a missing session table makes the lookup throw.
    ''' </summary>
    Private Function ESBook_load() As Boolean
        Dim sbookKey As String = ViewState("thisBookKey")
        Dim bookDatas As Hashtable = Session("bookDatas")
        m_oBook = New WebBook(thisConn, thisConn.localDba)
        moBaseBook = m_oBook.loadFromSession(bookDatas.Item(sbookKey))
        mbLoadedBook = True
    End Function

#End Region


#Region "createCssFile==>createCssFile_xlClass、createCssFile_height、createCssFile_borders"
    ''' <summary>
    ''' Writes one stylesheet per application id and book into ../tmpStyles, unless the file already
    ''' exists. Concurrent requests coordinate through the Hashtable in
    ''' Application("WritingCssFiles"), which must already exist: the first request registers the
    ''' file name and writes; others wait and then return without writing.
    ''' </summary>
    Private Function createCssFile() As Boolean
        ' Old files of the same template are removed before the new name is decided; see
        ' deleteOldCssFile_.
        deleteOldCssFile_(Server.MapPath("../tmpStyles"))
        Dim fileName As String = thisConn.m_stateForEsCore3.loginInfo.appId & "_" & moBaseBook.BookProp.fn & ".css"
        ' PreRender builds the client stylesheet path from this hidden field, on first load and on
        ' postbacks.
        hidCssFile1.Value = fileName
        fileName = Server.MapPath("../tmpStyles/" & fileName)
        Dim sw As StreamWriter

        Dim bWrittingOuter As Boolean

        If Not System.IO.File.Exists(fileName) Then
            ' Under the application lock, a request that finds no entry either registers itself as
            ' writer, or, if it has already waited at least once, assumes another request finished
            ' and leaves. A request that finds an entry releases the lock, sleeps one second and
            ' retries.
            Do
                Application.Lock()
                If Not CType(Application("WritingCssFiles"), Hashtable).ContainsKey(fileName) Then
                    If bWrittingOuter = True Then
                        Application.UnLock()
                        Exit Do
                    Else
                        CType(Application("WritingCssFiles"), Hashtable).Add(fileName, Now)
                        Application.UnLock()
                        Exit Do
                    End If
                Else
                    Application.UnLock()
                    Threading.Thread.Sleep(1000)
                    bWrittingOuter = True
                End If
            Loop

            If bWrittingOuter = True Then
                Return True
            Else
                ' If the file cannot be created, the writer entry is removed before rethrowing so
                ' waiting requests do not loop forever.
                Try
                    sw = System.IO.File.CreateText(fileName)
                Catch
                    Application.Lock()
                    CType(Application("WritingCssFiles"), Hashtable).Remove(fileName)
                    Application.UnLock()
                    Throw
                End Try
            End If

        Else
            Return True
        End If

        Dim bldCss As New System.Text.StringBuilder
        Try


            ' Font settings for the body rule come from the first sheet's att/standard element.
            Dim tr As XmlElement = moBaseBook.moBkRoot.FirstChild.SelectSingleNode("att").SelectSingleNode("standard")
            msFontName = tr.GetAttribute("fontname")
            msFontSize = "10"

            sw.WriteLine("* {font-size:9pt;}")
            sw.WriteLine("body {")
            sw.WriteLine("margin: 0px;")
            sw.WriteLine("	padding: 0px;")
            sw.WriteLine("FONT-SIZE: " & msFontSize & "pt;")
            sw.WriteLine("font-family :" & msFontName & ";")
            sw.WriteLine("}")
            Dim t As XmlElement = Nothing
            Dim r As XmlElement = Nothing
            Dim defaultRow As XmlElement = Nothing

            Dim nodeNo As Integer = 0
            Dim gridClsName As String = ""
            Dim topCls As String = ""
            Dim leftCls As String = ""
            Dim h As String = ""

            ' nodeNo counts every child, including empty ones, so the numbers stay aligned with
            ' moSheetInfo indexes and the Grid{n} IDs.
            For Each child As System.Xml.XmlElement In moBaseBook.moBkRoot

                If child.ChildNodes.Count <> 0 Then

                    Dim shInfo As Hashtable = moBaseBook.moSheetInfo(nodeNo)
                    t = child.GetElementsByTagName("standard").Item(0)
                    gridClsName = "#Grid" & nodeNo.ToString
                    sw.WriteLine(gridClsName & " {")
                    sw.WriteLine(" font-size: " & t.GetAttribute("fontsize") & "pt;")
                    sw.WriteLine(" font-family :" & t.GetAttribute("fontname") & ";")
                    sw.WriteLine("}")
                    ' Each sheet gets a height class for its standard row height, named by
                    ' PubWeb.GetCssClsHeightName.
                    h = "." & PubWeb.GetCssClsHeightName(t.GetAttribute("height"), True)
                    createCssFile_height_grid(sw, h, t.GetAttribute("height"), True)
                    If CBool(shInfo("DisplayHeader")) Then
                        topCls = "#rulerTableV" & nodeNo.ToString
                        leftCls = "#rulerTableH" & nodeNo.ToString
                    End If

                    r = child.GetElementsByTagName("rows").Item(0)

                    '定义所有存在该编号高度的行
                    Dim defaultRows As XmlNodeList = child.SelectNodes("att/rows/rowheight[@height>0]")
                    '设置所有td的高度
                    For Each defaultRow In defaultRows
                        ' A rule is written once per child node of each rowheight element, so a
                        ' rowheight element without children writes no rule.
                        For Each tr In defaultRow.ChildNodes
                            h = "." & PubWeb.GetCssClsHeightName(defaultRow.GetAttribute("height"), True)
                            createCssFile_height_tr(sw, h, defaultRow.GetAttribute("height"), False)
                        Next
                    Next
                End If
                nodeNo = nodeNo + 1
            Next
            ' Each xl element yields two rules: ".id" for table cells, including background and
            ' borders, and ".id-div" for inner divs, which omit them.
            Dim xlClsNode As XmlElement = moBaseBook.moCssNode
            If Not xlClsNode Is Nothing Then
                Dim oFontsNode As XmlElement = xlClsNode.SelectSingleNode("fonts")
                Dim oBordersNode As XmlElement = xlClsNode.SelectSingleNode("borders")
                Dim n As XmlElement
                For Each n In xlClsNode.ChildNodes
                    If n.Name = "xl" Then
                        Dim sb As New StringBuilder

                        createCssFile_xlClass(sb, n, oBordersNode, oFontsNode, True)
                        sw.WriteLine("." + n.GetAttribute("id") + sb.ToString)
                        sb = New StringBuilder
                        createCssFile_xlClass(sb, n, oBordersNode, oFontsNode, False)
                        sw.WriteLine("." + n.GetAttribute("id") + "-div " + sb.ToString)
                    End If
                Next

            End If
        Catch ex As Exception
            ' On any error the partly written file is closed and deleted and the exception is not
            ' rethrown, so the page continues without that stylesheet.
            sw.Close()
            sw = Nothing
            System.IO.File.Delete(fileName)
        Finally
            ' The writer entry is always removed from the application table, so waiting requests
            ' can stop waiting.
            If sw IsNot Nothing Then
                sw.Flush()
                sw.Close()
            End If
            sw = Nothing
            Application.Lock()
            CType(Application("WritingCssFiles"), Hashtable).Remove(fileName)
            Application.UnLock()
        End Try


    End Function

    ''' <summary>
    ''' Appends one CSS block for an xl element: background and borders only when isTd is set, then
    ''' font, alignment, vertical text, indentation and wrapping, all marked !important.
    ''' </summary>
    Private Function createCssFile_xlClass(ByRef cssBld As StringBuilder, ByRef oXlNode As XmlElement, ByRef oBordersNode As XmlElement, ByRef oFontsNode As XmlElement, ByVal isTd As Boolean)
        cssBld.AppendLine(" {")
        Dim bgColor As String = ""
        Dim border As String
        Dim fontid As String = ""
        If isTd Then
            bgColor = oXlNode.GetAttribute("color")

            If Not bgColor = "" Then
                cssBld.AppendLine("background-color:" + bgColor + "!important;")
            End If

            border = oXlNode.GetAttribute("border")

            ' With no border ids but a background colour, the top and left borders are painted in
            ' the background colour.
            If Not border.Trim = "" Then
                createCssFile_borders(cssBld, border, oBordersNode, bgColor)
            Else
                If Not bgColor = "" Then
                    cssBld.AppendLine("border-top:1pt solid " + bgColor + "!important;")
                    cssBld.AppendLine("border-left:1pt solid " + bgColor + "!important;")
                End If
            End If
        End If

        fontid = oXlNode.GetAttribute("fontid")

        ' The font is looked up by fontid among the fonts children; if none matches, no font
        ' properties are written.
        Dim fontNode As XmlElement = CType(oFontsNode.SelectSingleNode("font[@id='" + fontid + "']"), XmlElement)

        If Not fontNode Is Nothing Then
            Dim fontname As String = fontNode.GetAttribute("name")
            Dim fontsize As String
            Dim fontcolor As String
            Dim fontstyle As String
            If Not fontname = "" Then
                cssBld.AppendLine("font-family:" + fontname + "!important;")
            End If

            fontsize = fontNode.GetAttribute("size")

            If Not fontsize = "" Then
                cssBld.AppendLine("font-size:" + fontsize + "!important;")
            End If

            fontcolor = fontNode.GetAttribute("color")

            If Not fontcolor = "" Then
                cssBld.AppendLine("color:" + fontcolor + "!important;")
            End If

            fontstyle = fontNode.GetAttribute("style")

            If Not fontstyle = "" Then
                ' Style tokens are matched as substrings, so "bold italic" sets both weight and
                ' style.
                If fontstyle.IndexOf("bold") >= 0 Then
                    cssBld.AppendLine("font-weight:bold!important;")
                End If

                If fontstyle.IndexOf("italic") >= 0 Then
                    cssBld.AppendLine("font-style:italic!important;")
                End If

                If fontstyle.IndexOf("underline") >= 0 Then
                    cssBld.AppendLine("text-decoration:underline!important;")
                End If

            End If
        End If

        Dim aValue As String
        Dim align As String
        ' align holds "horizontal,vertical,flag" and defaults to ",,"; a value with fewer than two
        ' commas would make arr(2) out of range. For "left,center,1" the result is
        ' text-align:left, vertical-align:middle and vertical ideographic layout.
        If oXlNode.Attributes.GetNamedItem("align") IsNot Nothing Then
            aValue = oXlNode.GetAttribute("align")
        Else
            aValue = ",,"
        End If

        Dim arr() = aValue.Split(",")
        align = arr(0)

        Dim valign As String = arr(1)
        Dim aw As String = arr(2)

        If Not align = "" Then
            cssBld.AppendLine("text-align:" + align + "!important;")
        End If

        ' CSS has no "center" value for vertical-align, so it is mapped to "middle".
        If valign = "center" Then
            valign = "middle"
        End If

        If Not valign = "" Then
            cssBld.AppendLine("vertical-align:" + valign + "!important;")
        End If

        If aw = "1" Then
            cssBld.AppendLine("layout-flow : vertical-ideographic!important;")
        End If
        Dim indent As Integer = 0
        If oXlNode.Attributes.GetNamedItem("indent") IsNot Nothing Then
            indent = CInt(oXlNode.GetAttribute("indent"))
        End If
        ' Each indent step is 30px: -2 gives padding-left 60px and 1 gives padding-right 30px.
        If indent < 0 Then
            cssBld.AppendLine("padding-left : " & (Math.Abs(indent) * 30).ToString & "px!important;")
        ElseIf indent > 0 Then
            cssBld.AppendLine("padding-right : " & (indent * 30).ToString & "px!important;")
        End If


        ' Only the presence of the aw attribute counts, not its value.
        If Not oXlNode.Attributes.GetNamedItem("aw") Is Nothing Then
            cssBld.AppendLine("white-space:normal!important;")
            cssBld.AppendLine("word-wrap : break-word!important;")
        End If
        cssBld.AppendLine("}")
    End Function

    ''' <summary>
    ''' Writes only the height rule, converting the point value to pixels with PubWeb.Pt2Px;
    ''' applyToAllTr does not affect the output.
    ''' </summary>
    Private Sub createCssFile_height_grid(ByRef sw As StreamWriter, ByVal clsName As String, ByVal v As String, Optional ByVal applyToAllTr As Boolean = False)
        sw.WriteLine(clsName & " {")
        sw.WriteLine(" height: " & PubWeb.Pt2Px(v) & "px;")
        sw.WriteLine("}")
    End Sub
    ''' <summary>
    ''' Besides the row height, writes a "-div" class that clips content to that height; the
    ''' underscore-prefixed height with expression() is an old Internet Explorer hack that other
    ''' browsers ignore.
    ''' </summary>
    Private Sub createCssFile_height_tr(ByRef sw As StreamWriter, ByVal clsName As String, ByVal v As String, Optional ByVal applyToAllTr As Boolean = False)
        sw.WriteLine(clsName & " {")
        sw.WriteLine(" height: " & PubWeb.Pt2Px(v) & "px;")
        sw.WriteLine("}")
        sw.WriteLine(clsName & "-div {")
        sw.WriteLine(" overflow:hidden;")
        sw.WriteLine(" display:inline-block;")
        sw.WriteLine(" max-height: " & PubWeb.Pt2Px(v) & "px;")
        sw.WriteLine(" _height: expression(this.scrollHeight  > " & PubWeb.Pt2Px(v) & " ?  '" & PubWeb.Pt2Px(v) & "px': 'auto');")
        sw.WriteLine("}")
    End Sub
    ''' <summary>
    ''' border holds up to four space-separated border ids in the order top, bottom, left, right,
    ''' and "0" means no border. For "3 0 0 5" with a background colour, top uses border 3, right
    ''' border 5 and left gets 1px solid in the background colour.
    ''' </summary>
    Private Sub createCssFile_borders(ByRef cssBld As StringBuilder, ByVal border As String, ByRef oBordersNode As XmlElement, ByVal bgColor As String)
        Dim aBorders As Object = border.Split(" ")
        Dim i As Integer
        Dim color As String
        Dim style As String
        Dim weight As String

        Dim tmpPos() As String = New String() {"border-top", "border-bottom", "border-left", "border-right"}
        Dim b As XmlElement
        For i = 0 To UBound(aBorders)
            If aBorders(i) <> "0" Then
                b = oBordersNode.SelectSingleNode("border[@id='" & aBorders(i) & "']")
                ' A border element without a color attribute is drawn black.
                If Not b.Attributes.GetNamedItem("color") Is Nothing Then
                    color = b.GetAttribute("color")
                Else
                    color = "black"
                End If

                weight = b.GetAttribute("weight")

                ' Thin, medium and thick map to 1px, 2px and 3px; any other weight falls back to
                ' 1px.
                If weight = xlWeight.xlThin Then
                    weight = "1px"
                ElseIf weight = xlWeight.xlMedium Then
                    weight = "2px"
                ElseIf weight = xlWeight.xlThick Then
                    weight = "3px"
                Else
                    weight = "1px"
                End If

                style = b.GetAttribute("style")

                Select Case style
                    Case xlLineStyle.xlContinuous
                        ' A continuous line whose weight attribute is 1 is drawn dotted; dash
                        ' variants become dashed and unknown styles solid.
                        If PubWeb.GetXmlAttrInt(b, "weight", 0) = 1 Then
                            style = "dotted"
                        Else
                            style = "solid"
                        End If
                    Case xlLineStyle.xlDash, xlLineStyle.xlDashDot, xlLineStyle.xlDashDotDot, xlLineStyle.xlSlantDashDot
                        style = "dashed"
                    Case xlLineStyle.xlDouble
                        style = "double"
                    Case xlLineStyle.xlDot
                        style = "dotted"
                    Case Else
                        style = "solid"
                End Select
                cssBld.AppendLine(tmpPos(i) & ": " & weight & " " & style & " " & color & "!important;")
            ElseIf bgColor = "" = False Then
                ' Only missing top (index 0) and left (index 2) borders are filled with the
                ' background colour.
                If i = 0 Or i = 2 Then
                    cssBld.AppendLine(tmpPos(i) & ": " & "1px solid " & bgColor & "!important;")
                End If
            End If
        Next
    End Sub

#End Region

#Region "createWindow"

    ''' <summary>
    ''' Rebuilds the sheet tabs and one panel per sheet node from scratch on every request; nothing
    ''' is built when the template root is missing.
    ''' </summary>
    Public Sub createWindow()
        If Me.moBaseBook.moTpRoot Is Nothing Then
            Exit Sub
        End If
        '清空上一次的sheet
        Me.PanelTotal.Controls.Clear()
        Me.trSheets.Controls.Clear()
        Dim currentNum As Integer
        Dim i As Integer
        Dim oSheet As XmlElement
        Dim no As Integer

        ' activeSh is 1-based and defaults to 1, so the index starts at 0; out-of-range values are
        ' reset to 0 below.
        currentNum = PubWeb.GetXmlAttrInt(moBaseBook.moBkRoot, "activeSh", 1) - 1
        Try
            ' maxNo is the index of the last visible tab, which the tab builders and scroll
            ' buttons use to find the end.
            Dim maxNo As Integer = moBaseBook.moBkRoot.SelectNodes("sh[not(@hide)]").Count - 1
            '创建sheet前面的位置按钮
            createWindow_newSheetsPosBtn(Me.trSheetsPos, maxNo)

            If currentNum < 0 OrElse currentNum > moBaseBook.moBkRoot.ChildNodes.Count - 1 Then
                currentNum = 0
            End If
            ' Only when the current sheet is still unset (first request): the tab index subtracts
            ' hidden sheets before it, e.g. activeSh 4 with sheets 1 and 2 hidden gives
            ' txtCurSheet 3 and txtCurBtn 1.
            If txtCurSheet.Value = "" Then
                txtCurSheet.Value = currentNum
                txtCurBtn.Value = currentNum - moBaseBook.moBkRoot.SelectNodes("sh[@hide=1 and @i<" & (currentNum + 1).ToString & "]").Count
            End If
            Dim newBtnIndex As Integer = -1
            ' Sheets are looked up by @i = 1..count, so every number in that range must exist.
            ' Hidden sheets still get a panel but no tab, and they share the tab index of the last
            ' visible sheet before them (-1 before the first).
            For i = 0 To moBaseBook.moBkRoot.ChildNodes.Count - 1
                no = i
                oSheet = moBaseBook.moBkRoot.SelectSingleNode("sh[@i=" & (i + 1).ToString & "]")
                If oSheet.Attributes.GetNamedItem("hide") Is Nothing OrElse CDbl(oSheet.GetAttribute("hide")) = 0 Then
                    '创建sheet按扭
                    newBtnIndex = newBtnIndex + 1
                    createWindow_newSheetsBtn(oSheet, Application("waBgColor"), Me.trSheets, no, newBtnIndex, maxNo)
                End If
                '创建sheet
                createWindow_newSheet(oSheet, no, newBtnIndex)
            Next

            ' Pictures are placed only after every PanelMain{n} exists.
            createWindow_createTmpPic()

        Catch xmle As XmlException
            ' Only XML errors are caught here; other exceptions propagate to the page.
            errWindow.errDebug(Me, xmle.LineNumber, xmle.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' 创建sheet显示动态的按扭
    ''' </summary>
    ''' <param name="tr"></param>
    ''' <remarks></remarks>
    Private Sub createWindow_newSheetsPosBtn(ByRef tr As HtmlControls.HtmlTableRow, ByVal maxNo As Integer)
        '清空一行
        tr.Cells.Clear()
        ' Adds four scroll cells in order: to start, left, right and to end; left and right also
        ' pass maxNo to clkSheetPos.
        Dim tdBtn As New HtmlControls.HtmlTableCell
        With tdBtn
            .InnerHtml = "<img src='../images/sheet_left_begin.gif' style='width:15px; height:15px' border='0' onmouseover=javascript:this.src='../images/sheet_left_begin_blue.gif' onmouseout=javascript:this.src='../images/sheet_left_begin.gif' >"
            .Attributes.Add("style", "border-bottom: 1px solid black;cursor:pointer;")
            .Attributes.Add("language", "javascript")
            .Attributes.Add("onclick", "javascript:clkSheetPos('begin');")
        End With
        tr.Cells.Add(tdBtn)
        tdBtn = New HtmlControls.HtmlTableCell
        With tdBtn
            .InnerHtml = "<img src='../images/sheet_left.gif' style='width:15px; height:15px' border='0' onmouseover=javascript:this.src='../images/sheet_left_blue.gif' onmouseout=javascript:this.src='../images/sheet_left.gif' >"
            .Attributes.Add("style", "border-bottom: 1px solid black;cursor:pointer;")
            .Attributes.Add("language", "javascript")
            .Attributes.Add("onclick", "javascript:clkSheetPos('left'," & maxNo & ");")
        End With
        tr.Cells.Add(tdBtn)
        tdBtn = New HtmlControls.HtmlTableCell
        With tdBtn
            .InnerHtml = "<img src='../images/sheet_right.gif' style='width:15px; height:15px' border='0' onmouseover=javascript:this.src='../images/sheet_right_blue.gif' onmouseout=javascript:this.src='../images/sheet_right.gif' >"
            .Attributes.Add("style", "border-bottom: 1px solid black;cursor:pointer;")
            .Attributes.Add("language", "javascript")
            .Attributes.Add("onclick", "javascript:clkSheetPos('right'," & maxNo & ");")
        End With
        tr.Cells.Add(tdBtn)
        tdBtn = New HtmlControls.HtmlTableCell
        With tdBtn
            .InnerHtml = "<img src='../images/sheet_right_end.gif' style='width:15px; height:15px' border='0' onmouseover=javascript:this.src='../images/sheet_right_end_blue.gif' onmouseout=javascript:this.src='../images/sheet_right_end.gif' >"
            .Attributes.Add("style", "border-bottom: 1px solid black;cursor:pointer;")
            .Attributes.Add("language", "javascript")
            .Attributes.Add("onclick", "javascript:clkSheetPos('end');")
        End With
        tr.Cells.Add(tdBtn)
        tr.Attributes.Add("style", " left:0px;top:0px;z-index:1;")
    End Sub
    ''' <summary>
    ''' 创建sheet按扭
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub createWindow_newSheetsBtn(ByRef SNode As XmlElement, ByVal fontColor As String,
            ByRef tr As HtmlControls.HtmlTableRow, ByVal gridNo As Integer, ByVal no As Integer, ByVal maxNo As Integer)
        ' Builds the cells for one tab: a leading cap image only before the first tab, the
        ' labelled tab, a separator image, and a filler cell after the last tab. Images and top
        ' borders depend on whether this tab is current.
        Dim str As String = SNode.Attributes("n").Value.Trim

        Dim curSheetNo As Integer = txtCurBtn.Value
        Dim newCell As HtmlControls.HtmlTableCell
        If tr.Controls.Count = 0 Then '创建第一个cell作为新的一行
            newCell = New HtmlControls.HtmlTableCell
            newCell.Width = "8px"
            If no = curSheetNo Then
                newCell.InnerHtml = "<img src='../images/1.gif' border='0'>"
                newCell.Attributes.Add("style", "border-top: 1px solid white;")
            Else
                newCell.InnerHtml = "<img src='../images/5.gif' border='0'>"
                newCell.Attributes.Add("style", "border-top: 1px solid black;")
            End If
            tr.Cells.Add(newCell)
        End If

        '创建按extend属性而定数目的第2-n-1个单元
        newCell = New HtmlControls.HtmlTableCell()
        With newCell
            .Align = "Center"
            .NoWrap = True
            ' A sheet named "_workflow" (any letter case) keeps its cell but is hidden with
            ' display:none.
            If Not str.ToLower = "_workflow" Then
                .InnerText = SNode.Attributes("n").Value.Trim
                ' Width is 15px per character, so "Sheet1" gets 90px.
                .Width = (.InnerText.Trim.Length * 15) & "px"
                .Attributes.Add("type", "text/javascript")
                .Attributes.Add("language", "javascript")
                .Attributes.Add("onclick", "javascript:clkSheet(" & gridNo & "," & maxNo & ");")
                If no = curSheetNo Then
                    .BgColor = "white"
                    .Attributes.Add("style", "cursor:pointer;border-top: 1px solid white;border-bottom: 1px solid black;")
                Else
                    .BgColor = "#D4D0C8"
                    .Attributes.Add("style", "cursor:pointer;border-top: 1px solid black;border-bottom: 1px solid black;")
                End If
            Else
                newCell.Style.Add("display", "none")
            End If
        End With
        tr.Cells.Add(newCell)

        '创建每一个按扭后面的图片元素
        newCell = New HtmlControls.HtmlTableCell()
        With newCell
            .Width = "8px"
            ' The separator depends on position: the current tab shows 2.gif, the tab just before
            ' the current one shows 6.gif, others 3.gif; after the last tab, 7.gif if current,
            ' else 4.gif.
            If no <> maxNo Then
                If no = curSheetNo Then
                    .InnerHtml = "<img src='../images/2.gif' border='0'>"
                    .Attributes.Add("style", "border-top: 1px solid white;")
                Else
                    If no + 1 = curSheetNo Then
                        .InnerHtml = "<img src='../images/6.gif' border='0'>"
                        .Attributes.Add("style", "border-top: 1px solid black;")
                    Else
                        .InnerHtml = "<img src='../images/3.gif' border='0'>"
                        .Attributes.Add("style", "border-top: 1px solid black;")
                    End If
                End If
            Else
                If no = curSheetNo Then
                    .InnerHtml = "<img src='../images/7.gif' border='0'>"
                    .Attributes.Add("style", "border-top: 1px solid white;")
                Else
                    .InnerHtml = "<img src='../images/4.gif' border='0'>"
                    .Attributes.Add("style", "border-top: 1px solid black;")
                End If
            End If
        End With
        tr.Cells.Add(newCell)

        ' The last visible tab is followed by an empty grey cell of class lastCell.
        If no = maxNo Then
            newCell = New HtmlControls.HtmlTableCell()
            newCell.BgColor = "#D4D0C8"
            newCell.Attributes.Add("class", "lastCell")
            newCell.NoWrap = True
            tr.Cells.Add(newCell)
        End If
    End Sub

    ''' <summary>
    ''' 创建sheet
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub createWindow_newSheet(ByRef SNode As XmlElement, ByVal no As Integer, ByVal sheetBtnNo As Integer)
        '建立表
        Dim c As Long
        Dim r As Long

        ' The panel's btn attribute records which tab this sheet belongs to, linking hidden sheets
        ' to the preceding visible tab.
        Dim oPanel As New Panel
        With oPanel
            .ID = "Panel" & no.ToString
            .Attributes.Add("btn", sheetBtnNo)
        End With
        '添加新建的panel到现有panel集合中
        Me.PanelTotal.Controls.Add(oPanel)

        ' The last column and row are start plus count minus one; a sheet with c1 = 1 and cn = 0
        ' gives 0 and gets an empty panel with no table.
        c = CLng(SNode.GetAttribute("c1")) + CLng(SNode.GetAttribute("cn")) - 1
        r = CLng(SNode.GetAttribute("r1")) + CLng(SNode.GetAttribute("rn")) - 1

        If r = 0 Or c = 0 Then Exit Sub

        createWindow_createTable(oPanel, no)

    End Sub

#Region "createEditorBar"
    ''' <summary>
    ''' Builds pnlEditorBarPanel{no} holding a one-cell table with an input of class "editor"; the
    ''' sheet number suffix keeps IDs unique per sheet.
    ''' </summary>
    Private Function createEditorBar(ByVal oPanel As Panel, ByVal no As Integer)
        '创建最外层panel
        Dim pnlEditorBar_td As New Panel
        With pnlEditorBar_td
            .ID = "pnlEditorBarPanel" & no.ToString
            .Attributes.Add("class", "editorBar")
        End With
        oPanel.Controls.Add(pnlEditorBar_td)

        '创建表
        Dim tbContainer As New HtmlGenericControl("table")
        With tbContainer
            .ID = "tbEditorBarContainerTable" & no.ToString
            .Attributes.Add("CellSpacing", 0)
            .Attributes.Add("CellPadding", 0)
            .Style.Add("width", "100%")
        End With
        Dim trContainer As New HtmlGenericControl("tr")
        Dim txtEditor As New HtmlGenericControl("input")
        txtEditor.Attributes.Add("class", "editor")
        Dim tdEditor As New HtmlGenericControl("td")
        tdEditor.Controls.Add(txtEditor)

        trContainer.Controls.Add(tdEditor)
        tbContainer.Controls.Add(trContainer)
        pnlEditorBar_td.Controls.Add(tbContainer)
    End Function

#End Region

#Region "createTable"
    ''' <summary>
    ''' Creates PanelMain{no} and an empty Grid{no} table inside the sheet panel; rows are added
    ''' later by createWindow_fillTable and, with view state off, rebuilt on every request.
    ''' </summary>
    Private Function createWindow_createTable(ByVal oPanel As Panel, ByVal no As Integer)
        '创建存放所有主窗体的panel
        Dim pnlMain_td As New Panel

        With pnlMain_td
            .ID = "PanelMain" & no.ToString
            .Attributes.Add("class", "mainPanel")
        End With

        oPanel.Controls.Add(pnlMain_td)
        Dim main_table As New HtmlGenericControl("table")
        main_table.EnableViewState = False
        With main_table
            .ID = "Grid" & no.ToString


            .Attributes.Add("CellSpacing", 0)
            .Attributes.Add("CellPadding", 0)
            If moBaseBook.moSheetInfo(no).item("DisplayGridline") Then
                .Attributes.Add("class", cstMainTableClassName)
            Else
                .Attributes.Add("class", "SimpleResultTable2")
            End If


        End With
        pnlMain_td.Controls.Add(main_table)


    End Function
#End Region

#Region "createRuler"

    ''' <summary>
    ''' Builds the column ruler (RulerPaneH/rulerTableH) and the row ruler (RulerPaneV/rulerTableV)
    ''' for a sheet whose Grid table is already filled, copying widths and heights so the rulers
    ''' line up with the data.
    ''' </summary>
    Private Sub createWindow_createRuler(ByVal oPanel As Panel, ByVal no As Integer)
        Dim bHidden As Boolean
        Dim bNotstd As Boolean
        Dim stdHeight, rowsLoaded, i, j As Integer
        Dim hiddenRows As Dictionary(Of Integer, Integer)
        Dim notStdRows As Dictionary(Of Integer, Integer)

        '创建作为纵坐标的表和作为横坐标的表，把它们的宽高和标志行或标志列的宽高设为一致，使其能遮住右边或下边的数据，使其const起来      
        Dim main_table As HtmlGenericControl = CType(oPanel.FindControl("Grid" & no.ToString), HtmlGenericControl)
        ' The first child of Grid is the "thead" element that createWindow_fillTable adds for row
        ' 0, so its children are the column header cells and Count - 1 is the last loaded column.
        Dim main_tbody As HtmlGenericControl = CType(main_table.Controls.Item(0), HtmlGenericControl)

        '横标志列。tbody=thead+1
        '-------------------------------------------------------------------

        Dim rulerH_col As New Panel
        With rulerH_col
            .ID = "RulerPaneH" & no.ToString
            .Attributes.Add("class", "topPanel")
        End With

        oPanel.Controls.Add(rulerH_col)

        Dim rulerTableH As New HtmlGenericControl("table")
        rulerH_col.Controls.Add(rulerTableH)

        With rulerTableH
            .ID = "rulerTableH" & no.ToString
            .Attributes.Add("CellSpacing", 0)
            .Attributes.Add("CellPadding", 0)
            .Attributes.Add("class", cstHeadClassName)

        End With

        Dim rulerTheadH As New HtmlGenericControl("thead")
        rulerTableH.Controls.Add(rulerTheadH)

        Dim ruler_tdh As HtmlGenericControl
        Dim styleH As String = ""
        rowsLoaded = main_tbody.Controls.Count - 1
        hiddenRows = moBaseBook.m_oColsHidden(no)
        ' Each ruler cell copies the style (and so the width) of the matching header cell; hidden
        ' columns or width 0pt get no letter, and cell 0 stays blank.
        For i = 0 To rowsLoaded
            '创建横标志列上的每一个标志
            bHidden = hiddenRows.ContainsKey(i)
            styleH = CType(main_tbody.Controls(i), HtmlGenericControl).Attributes("style")
            If IsNothing(styleH) Then styleH = ""
            ruler_tdh = New HtmlGenericControl("th")

            If bHidden Then ruler_tdh.Attributes.Add("class", "xlHidden")
            If i > 0 Then ruler_tdh.InnerText = PubWeb.ColCombiner(i)
            If styleH.Length > 0 Then ruler_tdh.Attributes.Add("style", styleH)
            ' Cell 1 gets the fixed header height instead of the copied one.
            If i = 1 Then
                ruler_tdh.Style.Remove("height")
                ruler_tdh.Style.Add("height", cstHeaderHeight)
            End If
            If bHidden OrElse ruler_tdh.Style("width") = "0pt" Then
                ruler_tdh.InnerText = ""
            End If

            ruler_tdh.Attributes.Add("name", "th")
            ruler_tdh.Attributes.Add("x", 0)
            ruler_tdh.Attributes.Add("y", i)
            rulerTheadH.Controls.Add(ruler_tdh)

        Next
        '-------------------------------------------------------------------

        '纵标志行
        Dim rulerV_row As New Panel
        With rulerV_row
            .ID = "RulerPaneV" & no.ToString
            .Attributes.Add("class", "leftPanel")
        End With
        oPanel.Controls.Add(rulerV_row)

        Dim rulerTableV As New HtmlGenericControl("table")
        rulerV_row.Controls.Add(rulerTableV)
        With rulerTableV
            .ID = "rulerTableV" & no.ToString
            .Attributes.Add("CellSpacing", 0)
            .Attributes.Add("CellPadding", 0)
            .Attributes.Add("style", main_table.Attributes("style"))
            .Attributes.Add("class", cstHeadClassName)

        End With

        Dim ruler_tdv As HtmlGenericControl
        Dim ruler_tr As HtmlGenericControl

        Dim cssV As String
        ' rowsLoaded is written by createWindow_fillTable, so the ruler can only be built after
        ' the table has been filled.
        rowsLoaded = moBaseBook.moSheetInfo(no).item("rowsLoaded")
        hiddenRows = moBaseBook.m_oRowsHidden(no)
        notStdRows = moBaseBook.m_oRowsNotstd(no)
        stdHeight = moBaseBook.m_oRowsStd(no)
        cssV = ""
        For i = 0 To rowsLoaded
            '创建纵标志行上的每一个标志
            bHidden = hiddenRows.ContainsKey(i)
            bNotstd = notStdRows.ContainsKey(i)

            ruler_tr = New HtmlGenericControl("tr")
            rulerTableV.Controls.Add(ruler_tr)

            ruler_tdv = New HtmlGenericControl("th")
            If i = 0 Then
                ruler_tr.Style.Add("height", cstHeaderHeight)
                ruler_tdv.Style.Add("height", cstHeaderHeight)
            Else

                ' Hidden rows get class xlHidden; non-standard rows wrap the number in a "-div" so
                ' it is clipped to the row height; standard rows use the standard height class.
                If bHidden Then '隐藏行

                    cssV = "xlHidden"
                ElseIf bNotstd Then '非标准行
                    cssV = PubWeb.GetCssClsHeightName(notStdRows.Item(i))
                    ruler_tdv.InnerHtml = "<div class='" & cssV & "-div'>" & CStr(i) & "</div>"
                Else '标准行
                    cssV = PubWeb.GetCssClsHeightName(stdHeight)
                    ruler_tdv.InnerHtml = CStr(i)
                End If
                ruler_tr.Attributes.Add("class", cssV)
                ruler_tdv.Attributes.Add("class", cssV)
                If i = 1 Then
                    ruler_tdv.Style.Add("width", cstHeaderWidth)
                End If
            End If

            ruler_tdv.Attributes.Add("name", "th")
            ruler_tdv.Attributes.Add("x", i)
            ruler_tdv.Attributes.Add("y", 0)
            ruler_tr.Controls.Add(ruler_tdv)
        Next
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Loads the work-section prompt style into m_hStyle, then fills each visible sheet's Grid
    ''' table from moBaseBook.ArrV and adds rulers where DisplayHeader is set.
    ''' </summary>
    Public Sub createWindow_fillTables()
        Dim arr As ArrayList, sheetNo As Integer
        Dim robj As New ESHomeRepo
        robj.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim homeObj = robj.GetOne(True)

        ' m_hStyle feeds the editable-cell styling in setTd and is later sent to the client by
        ' forClient_setActiveBookAtt.
        m_hStyle = publicCls.MarkWorkSectionPromptStyle(homeObj.WorkSectionPromptStyle)

        For sheetNo = 0 To moBaseBook.moSheetInfo.Count - 1
            Dim oSheetInfo As Hashtable = CType(moBaseBook.moSheetInfo.Item(sheetNo), Hashtable)
            ' Sheets with isHide set keep their empty panel but get no rows or rulers.
            If CBool(oSheetInfo("isHide")) Then
                Continue For
            End If
            ' Relies on createWindow having created Panel{n} and Grid{n} for this index.
            Dim t As HtmlGenericControl = CType(Me.PanelTotal.FindControl("Panel" & sheetNo.ToString).FindControl("Grid" & sheetNo.ToString), HtmlGenericControl)
            arr = CType(moBaseBook.ArrV(sheetNo), ArrayList)
            createWindow_fillTable(arr, t, oSheetInfo, sheetNo, m_hStyle)
            If CBool(oSheetInfo("DisplayHeader")) Then
                createWindow_createRuler(Me.PanelTotal.FindControl("Panel" & sheetNo.ToString), sheetNo)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Read from Session("GridStyleStructure") in forClient_setActiveBookAtt.
    ''' </summary>
    Private thisstyle As inc.styleInfo

    ''' <summary>
    ''' Keys have the form "target_cssProperty", which SetCaseFieldCustomStyle splits to pick the
    ''' target and property.
    ''' </summary>
    Private m_hStyle As Hashtable = Nothing

#Region "createWindow_fillTable"

    Private msLastKK As String = ""
    Private msLastRepref As String = ""

    ''' <summary>
    ''' Adds rows 0..tdNum to a Grid table: row 0 is a thead element and column 0 a header column,
    ''' both rendered as th cells; every other cell becomes a td filled by setTd. The loaded row
    ''' count is recorded in the sheet info for the ruler.
    ''' </summary>
    Private Sub createWindow_fillTable(ByRef arrT As ArrayList, ByRef t As HtmlGenericControl, ByRef shInfo As Hashtable, ByVal sheetNo As Integer, Optional ByVal style As Hashtable = Nothing)
        Dim oRow As ArrayList
        Dim i As Integer, j As Integer, stdHeight As Integer, tdNum As Integer
        Dim oCell As Hashtable

        Dim tbody As New HtmlGenericControl("thead")

        '1、取得start，循环，取得每行数据set到值属性
        '2、将行set到很多个div相属性，以后分批set才出现innerHtml属性
        tdNum = Math.Min(mlLoadingMaxRows, shInfo("rows"))
        If tdNum <= 0 Then
            tdNum = shInfo("rows")
        End If
        PubWeb.appendProp(shInfo, "rowsLoaded", tdNum)
        Dim rowsHidden As Dictionary(Of Integer, Integer) = moBaseBook.m_oRowsHidden(sheetNo)
        Dim rowsNotstd As Dictionary(Of Integer, Integer) = moBaseBook.m_oRowsNotstd(sheetNo)
        Dim colsHidden As Dictionary(Of Integer, Integer) = moBaseBook.m_oColsHidden(sheetNo)
        Dim cssV As String
        Dim bHidden, bNotStd, bDisplayNone As Boolean, oTd As HtmlControls.HtmlGenericControl
        stdHeight = moBaseBook.m_oRowsStd(sheetNo)
        cssV = ""
        bDisplayNone = False
        ' The loop is inclusive, so arrT must hold tdNum + 1 rows including header row 0.
        For i = 0 To tdNum
            If Not i = 0 Then
                tbody = New HtmlGenericControl("tr")
            End If
            t.Controls.Add(tbody)

            oRow = CType(arrT.Item(i), ArrayList)

            bNotStd = rowsNotstd.ContainsKey(i)
            bHidden = rowsHidden.ContainsKey(i)

            ' Columns run from 0 to cols inclusive but stop early if the row holds fewer cells.
            For j = 0 To CInt(shInfo.Item("cols"))
                If j >= oRow.Count Then Exit For
                oCell = CType(oRow(j), Hashtable)

                Dim nullTag As Integer
                ' Cells in row 0 or column 0 become th, all others td.
                If Not i = 0 AndAlso Not j = 0 Then
                    nullTag = 0
                Else
                    nullTag = 1
                End If

                oTd = New HtmlGenericControl(IIf(nullTag, "th", "td"))


                tbody.Controls.Add(oTd)

                oTd.Attributes.Add("x", i)
                oTd.Attributes.Add("y", j)
                If i = 0 OrElse j = 0 Then
                    ' The corner cell sets the first column width and a header-height row, or 0pt
                    ' with the whole row hidden when headers are off.
                    If i = 0 And j = 0 Then
                        If oCell.ContainsKey("width") Then
                            oTd.Style.Add("width", oCell.Item("width"))
                        End If
                        oTd.Style.Add("height", IIf(shInfo("DisplayHeader"), cstHeaderHeight, "0pt"))
                        If Not shInfo("DisplayHeader") Then
                            tbody.Attributes.Add("class", "xlHidden")
                        End If
                    Else
                        If i = 0 Then
                            oTd.Attributes.Add("name", "th")
                            If oCell.ContainsKey("width") Then
                                oTd.Style.Add("width", oCell.Item("width"))
                            End If
                            ' Hidden columns are marked on the header row only when headers are
                            ' not displayed.
                            If Not shInfo("DisplayHeader") AndAlso colsHidden.ContainsKey(j) Then
                                oTd.Attributes.Add("class", "xlHidden")
                            End If
                        Else
                            ' The column-0 cell decides the row's height class (hidden,
                            ' non-standard or standard) and applies it to both the row and the
                            ' cell.
                            If j = 0 Then
                                If bHidden Then
                                    cssV = "xlHidden"
                                ElseIf bNotStd Then '非标准行
                                    cssV = PubWeb.GetCssClsHeightName(rowsNotstd(i))
                                Else
                                    cssV = PubWeb.GetCssClsHeightName(stdHeight)
                                End If
                                tbody.Attributes.Add("class", cssV)
                                oTd.Attributes.Add("class", cssV)

                            End If
                        End If
                    End If
                    ' With headers off, header cells get no content; with headers on, they also go
                    ' through setTd.
                    If Not shInfo("DisplayHeader") Then
                        Continue For
                    End If
                End If

                ' Cells styled DisplayNone are never treated as invisible, so setTd reaches its
                ' display:none branch; any other cell in a hidden row or column becomes xlHidden.
                bDisplayNone = IIf(oCell.Contains("s") AndAlso oCell.Item("s") = editStyle.DisplayNone, True, False)

                Dim bInvisible As Boolean

                If bDisplayNone OrElse (Not bHidden AndAlso Not colsHidden.ContainsKey(j)) Then
                    bInvisible = False
                Else
                    bInvisible = True
                End If

                ' The isNotStdRow argument receives True when the row has standard height.
                setTd(oTd, oCell, t,
                        sheetNo,
                        i,
                        j,
                        arrT,
                        bInvisible,
                        Not bNotStd,
                        rowsHidden, rowsNotstd, stdHeight, style)
            Next

        Next
    End Sub

#End Region

#Region "setTd"
    ''' <summary>
    ''' Copies one cell's data into a td: hidden cells get only class and auto; otherwise class,
    ''' merge and auto attributes, edit-style handling, custom styling, value and other attributes,
    ''' and finally content chosen by the cell's bt type.
    ''' </summary>
    Private Sub setTd(ByRef td As HtmlGenericControl,
            ByRef oCell As Hashtable,
            ByRef t As HtmlGenericControl,
            ByVal sheetNo As Integer,
            ByVal r As Long,
            ByVal c As Long,
            ByRef arrT As ArrayList,
            ByVal isHiddenCell As Boolean,
            ByVal isNotStdRow As Boolean,
            ByVal rowsHidden As Dictionary(Of Integer, Integer),
            ByRef rowsNotstd As Dictionary(Of Integer, Integer),
            ByVal stdHeight As Integer,
            ByVal arrStyle As Hashtable)
        If isHiddenCell Then
            td.Attributes.Add("class", "xlHidden")
            If oCell.ContainsKey("auto") Then
                td.Attributes.Add("auto", CStr(oCell.Item("auto")))
            End If
        Else
            If oCell.ContainsKey("css") Then
                td.Attributes.Add("class", CStr(oCell.Item("css")))
            End If

            Dim s As editStyle
            If oCell.ContainsKey("s") Then
                s = CInt(oCell.Item("s"))
            Else
                ' A cell without "s" is treated as cantEdit.
                s = editStyle.cantEdit
            End If
            If oCell.ContainsKey("mc") Then td.Attributes.Add("mc", CStr(oCell.Item("mc")))
            If oCell.ContainsKey("mr") Then td.Attributes.Add("mr", CStr(oCell.Item("mr")))
            If oCell.ContainsKey("auto") Then
                td.Attributes.Add("auto", CStr(oCell.Item("auto")))
            End If
            ' DisplayNone, VisibitiHidden and hiddenV cells stop early; hiddenV keeps only its
            ' spans and style number.
            If s = editStyle.DisplayNone Then
                td.Style.Add("display", "none")
                Exit Sub
            ElseIf s = editStyle.VisibitiHidden Then
                td.Style.Add("visibility", "hidden")
                Exit Sub
            ElseIf s = editStyle.hiddenV Then
                If oCell.ContainsKey("rowSpan") Then td.Attributes.Add("rowSpan", CStr(oCell.Item("rowSpan")))
                If oCell.ContainsKey("colSpan") Then td.Attributes.Add("colSpan", CStr(oCell.Item("colSpan")))
                If oCell.ContainsKey("s") Then td.Attributes.Add("s", CStr(oCell.Item("s")))
                Exit Sub
            End If

            ' Non-editable cells with an fid get the "unabledit" styles only when the book is
            ' neither query-only nor read-only; all other cells reaching here get "enabledit"
            ' styles when the book is not query-only.
            If s = editStyle.cantEdit Then
                If oCell.ContainsKey("fid") Then
                    If arrStyle Is Nothing = False Then
                        If moBaseBook.BookProp.QryOnly = False Then
                            If moBaseBook.BookProp.IsReadOnly = False Then
                                SetCaseFieldCustomStyle(td, arrStyle, "unabledit")
                            End If
                        End If
                    End If
                End If
            Else
                If arrStyle Is Nothing = False Then
                    If moBaseBook.BookProp.QryOnly = False Then
                        SetCaseFieldCustomStyle(td, arrStyle, "enabledit")
                    End If
                End If
            End If

            ' The value attribute is written only for style numbers of 0 or more.
            If oCell.ContainsKey("v") AndAlso s >= 0 Then
                td.Attributes.Add("v", CStr(oCell.Item("v")))
            End If

            Dim i As Integer
            ' Every attribute name listed in cell.moAtts that the cell holds is copied to the td.
            For i = 0 To cell.moAtts.Length - 1
                If oCell.ContainsKey(cell.moAtts(i)) Then
                    td.Attributes.Add(cell.moAtts(i), CStr(oCell.Item(cell.moAtts(i))))
                End If
            Next
            Dim bt As Integer
            If oCell.ContainsKey("bt") Then
                bt = CInt(oCell.Item("bt"))
            Else
                bt = CellBt.xlNormal
            End If
            ' Chart, picture, drill and barcode cells render through MakeImg, the two link types
            ' through their href builders, and everything else as text.
            Select Case bt
                Case CellBt.xlChart, CellBt.xlPic, CellBt.xlDrill, CellBt.xlBarcode
                    td.InnerHtml = ExcelView.MakeImg(oCell, sheetNo, r, c, arrT, mRm, rowsHidden, rowsNotstd, stdHeight, Me, td, Nothing)
                Case CellBt.xlHref
                    td.InnerHtml = ExcelView.MakeHref(oCell, Me)
                Case CellBt.xlHrefForUrl
                    td.InnerHtml = ExcelView.MakeHrefForUrl(oCell, Me)
                Case Else
                    td.InnerHtml = ExcelView.MakeTxt(oCell, r, c, Me.moBaseBook.BookProp.kk, isNotStdRow, rowsHidden, rowsNotstd, stdHeight)
                    ' A text cell with a link but empty txt gets an onclick that calls GotoLink
                    ' with the link, position and book key.
                    If (oCell.ContainsKey("link") AndAlso String.IsNullOrEmpty(oCell.Item("txt"))) Then
                        td.Attributes.Add("onclick", "javascript:GotoLink(" & oCell.Item("link") & "," & r & "," & c & ",'" & Me.moBaseBook.BookProp.kk & "');")

                    End If

            End Select
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Applies every style entry whose key prefix before "_" equals target, e.g. key
    ''' "enabledit_background-color" with "#ff0" gives background-color:#ff0 for target "enabledit".
    ''' </summary>
    Private Sub SetCaseFieldCustomStyle(ByRef td As HtmlControls.HtmlGenericControl, ByVal style As Hashtable, ByVal target As String)
        If style Is Nothing Then Exit Sub

        Dim key As String

        For Each key In style.Keys
            If key.Split("_")(0) = target Then
                td.Style.Add(key.Split("_")(1), style.Item(key).ToString)
            End If
        Next

    End Sub

#Region "createWindow_createTmpPic"

    ''' <summary>
    ''' 创建临时图片
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub createWindow_createTmpPic()
        ' For each pics child with utype "1", the image under ../chart is rewritten with
        ' transparency, placed by absolute position over its sheet's PanelMain and sized from its
        ' DPI; any error is reported once and stops the remaining pictures.
        Try
            Dim tTmpPic As XmlElement
            tTmpPic = moBaseBook.moTpRoot.SelectSingleNode("WebContent/pics")
            If tTmpPic Is Nothing Then Exit Sub
            If Not tTmpPic.HasChildNodes Then Exit Sub
            Dim pnlTotal As Panel = CType(Me.FindControl("PanelTotal"), Panel)
            If pnlTotal Is Nothing Then Exit Sub
            Dim tacsRow As XmlElement
            For Each tacsRow In tTmpPic.ChildNodes
                If tacsRow.GetAttribute("utype") <> "1" Then
                    Continue For
                End If
                ' Picture sheet numbers are 1-based, panel IDs 0-based.
                Dim sPgNo As String = CInt(tacsRow.GetAttribute("sh")) - 1
                Dim oPanel As Panel = CType(pnlTotal.FindControl("Panel" + sPgNo), Panel)
                If oPanel Is Nothing Then Continue For
                Dim oTablePanel As Panel = CType(oPanel.FindControl("PanelMain" + sPgNo), Panel)
                If oTablePanel Is Nothing Then Continue For
                Dim Path As String = Server.MapPath("..") & "\chart\" & tacsRow.GetAttribute("path")
                If File.Exists(Path) = False Then Continue For
                '处理微缩图由于背景色设置的问题返回一个有色矩形框（建议模板修改背景色--调整为无色）
                Try
                    Dim ext As String = Pubfunc.GetFileExtend(Path, True, "")
                    ' The transparent copy is saved next to the original with "_1" inserted before
                    ' the first occurrence of the extension text, e.g. "a.png" becomes "a_1.png",
                    ' and then replaces the original.
                    Dim newpath As String = Path.Substring(0, Path.IndexOf(ext)) + "_1" + ext
                    Dim bitmap As System.Drawing.Bitmap
                    bitmap = System.Drawing.Bitmap.FromFile(Path)
                    Try
                        bitmap.MakeTransparent()

                        bitmap.Save(newpath)
                    Finally
                        bitmap.Dispose()
                    End Try
                    File.Delete(Path)
                    File.Move(newpath, Path)

                Catch ex As Exception
                    Continue For
                End Try
                Dim pic As System.Drawing.Image = Drawing.Image.FromFile(Path)
                Dim ismove As String
                Dim Top As String = tacsRow.GetAttribute("t")
                Dim Left As String = tacsRow.GetAttribute("l")
                Dim Height As String = tacsRow.GetAttribute("h")
                Dim Width As String = tacsRow.GetAttribute("w")
                Dim hResolution As String, vResolution As String
                ' The image is reopened only to read its resolution; 96 dpi is the fallback in
                ' code.
                If pic IsNot Nothing Then  '未找到图片时缺省设为96dpi
                    hResolution = pic.HorizontalResolution
                    vResolution = pic.VerticalResolution
                    pic.Dispose()
                Else
                    hResolution = 96
                    vResolution = 96
                End If
                '加上标题栏后定位少了一个标题栏的高度
                '列标志高22 行标志宽38
                '需要确认moTsNode已经赋值了
                If moBaseBook.moTpRoot.SelectSingleNode("WebContent/bk/sh[@i='" + tacsRow.GetAttribute("sh") + "']/att/standard").Attributes("header").Value = "1" Then

                    Top = CDbl(Top) + PubWeb.Px2Pt(22)
                    Left = CDbl(Left) + PubWeb.Px2Pt(38)
                End If

                ' The r and c attributes are treated as extra pixel offsets and converted to
                ' points.
                Top = CDbl(Top) + PubWeb.Px2Pt(CInt(tacsRow.GetAttribute("r")))
                Left = CDbl(Left) + PubWeb.Px2Pt(CInt(tacsRow.GetAttribute("c")))

                ' Width and height are in points and converted to pixels by dpi / 72, e.g. 72pt at
                ' 96 dpi gives 96px.
                Width = CDbl(Width) * CDbl(hResolution) / 72
                Height = CDbl(Height) * CDbl(vResolution) / 72
                Dim style As String = "px"
                Dim oPanelP As New Panel
                oPanelP.Attributes.Add("style", "left:" + Left + "pt;top:" + Top + "pt;position:absolute;z-index:4;")

                Dim sImgUrl As String = "../chart/" & tacsRow.GetAttribute("path")
                ismove = tacsRow.GetAttribute("ismove")
                Dim oThisPic As New Label
                oThisPic.Text = "<img " & " src='" & sImgUrl & "'   height='" & Height & style & "' width='" & Width & style & "'/>" & "<br/>"
                oPanelP.Controls.Add(oThisPic)
                oTablePanel.Controls.Add(oPanelP)
            Next
        Catch ex As Exception
            errWindow.errDebug(Me, "createWindow_createTmpPic", ex.Message, True)
        End Try
    End Sub

#End Region

#Region "bindAppRulesGrid"

    ''' <summary>
    ''' RulesManul holds five "@@@"-separated parts: ids, names, types, descriptions and app-hide
    ''' flags, the lists split on commas and read by position. One grid row is built per id, so the
    ''' other lists must be at least as long. RulesMenu, with ids, names and types, then becomes
    ''' buttons btnRule1..n.
    ''' </summary>
    Public Sub bindAppRulesGrid()
        Dim oRulesId As String()
        Dim oRulesNames As String()
        Dim oRuleDesc As String()
        Dim oRuleTypes As String()
        Dim oRuleAppHide As String()
        ' Without manual rules neither the grid nor the rule menu buttons are built.
        If Me.moBaseBook.BookProp.RulesManul.Length = 0 Then Exit Sub
        Dim dt As New DataTable
        Dim df As New DataColumn("Id")
        dt.Columns.Add(df)
        df = New DataColumn("Name")
        dt.Columns.Add(df)

        oRulesId = Regex.Split(Me.moBaseBook.BookProp.RulesManul, "@@@")(0).Split(",")
        oRulesNames = Regex.Split(Me.moBaseBook.BookProp.RulesManul, "@@@")(1).Split(",")
        oRuleTypes = Regex.Split(Me.moBaseBook.BookProp.RulesManul, "@@@")(2).Split(",")
        ' Descriptions are separated by "###" and may be Nothing, in which case every row gets an
        ' empty description.
        oRuleDesc = parseRuleDesc(Regex.Split(Me.moBaseBook.BookProp.RulesManul, "@@@")(3))
        oRuleAppHide = Regex.Split(Me.moBaseBook.BookProp.RulesManul, "@@@")(4).Split(",")

        df = New DataColumn("RuleType")
        dt.Columns.Add(df)
        df = New DataColumn("RuleDesc")
        dt.Columns.Add(df)
        df = New DataColumn("AppHide")
        dt.Columns.Add(df)
        Dim i As Integer
        Dim dx As DataRow
        For i = 0 To oRulesId.Length - 1
            dx = dt.NewRow
            dx.Item("Id") = oRulesId(i)
            dx.Item("Name") = oRulesNames(i)
            dx.Item("RuleType") = oRuleTypes(i)
            dx.Item("RuleDesc") = If(oRuleDesc IsNot Nothing, oRuleDesc(i), "")
            dx.Item("AppHide") = oRuleAppHide(i)
            dt.Rows.Add(dx)
        Next
        With Me.GridRules
            .HeaderStyle.BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
            .DataSource = dt
            Try
                .DataBind()
                .Attributes.Add("style", "border:1px;border-top:1px #666 solid;" & _
                        "border-right:1px #666 solid;border-left:1px #666 solid;width:96%;")
            Catch ex As HttpException
                errWindow.errDebug(Me, ex.ErrorCode, ex.Message, True)
                .DataBind()
            End Try


            ' The first item of the grid's inner table is the header row when headers are shown;
            ' its aSelect anchor toggles all rule checkboxes.
            Dim oHeader As HtmlControls.HtmlAnchor = CType(CType(.Controls(0).Controls(0), DataGridItem).FindControl("aSelect"), HtmlControls.HtmlAnchor)
            If Not oHeader Is Nothing Then
                oHeader.Attributes.Add("onclick", "javascript:selectAll('" + Me.GridRules.ID + "');return false;")
                oHeader.Attributes.Add("href", "#")
            End If

            For i = 0 To .Items.Count - 1
                .Items(i).Attributes.Add("onclick", "javascript:showRuleDesc(this);")
            Next
        End With
        Dim nRulesMenu As Integer
        If Me.moBaseBook.BookProp.RulesMenu.Length = 0 Then Exit Sub
        ' Each menu rule is registered as "name|id|type" under button ids numbered from 1.
        oRulesId = Regex.Split(Me.moBaseBook.BookProp.RulesMenu, "@@@")(0).Split(",")
        oRulesNames = Regex.Split(Me.moBaseBook.BookProp.RulesMenu, "@@@")(1).Split(",")
        oRuleTypes = Regex.Split(Me.moBaseBook.BookProp.RulesMenu, "@@@")(2).Split(",")
        nRulesMenu = 0
        For i = 0 To oRulesId.Length - 1
            nRulesMenu = nRulesMenu + 1
            Me.m_oBook.dealRuleMenu("btnRule" & CStr(i + 1), oRulesNames(i) & "|" & oRulesId(i) & "|" & oRuleTypes(i))
        Next
    End Sub

#Region "parseRuleDesc"

    ''' <summary>
    ''' 将字符转化为xml转入txt属性
    ''' </summary>
    ''' <param name="ruleDescs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function parseRuleDesc(ByVal ruleDescs As String) As String()
        ' Returns one entry per "###" piece: blank pieces and pieces without "<desc" give "",
        ' others are parsed as XML and give the txt attribute with angle brackets turned back into
        ' entities. An empty input returns Nothing.
        Dim ruleDesc As String
        Dim ruleDesc_xml() As String
        Dim ruleDesc_xml_parse() As String
        Dim i As Integer
        Dim j As Integer
        Dim oRoot As XmlElement
        Dim oDoc As XmlDocument

        If ruleDescs.Length = 0 Then Return Nothing
        ' Line breaks become the two characters "\n" before splitting, so each description stays
        ' on one line; malformed XML makes LoadXml throw to the caller.
        ruleDescs = ruleDescs.Replace(vbNewLine, "\n")
        ruleDesc_xml = Regex.Split(ruleDescs, "###")
        j = ruleDesc_xml.Length
        ReDim ruleDesc_xml_parse(j - 1)
        For i = 0 To ruleDesc_xml.Length - 1
            ruleDesc = ruleDesc_xml(i)
            If Trim(ruleDesc).Length = 0 Then
                ruleDesc_xml_parse(i) = ""
            ElseIf InStr(ruleDesc, "<desc") Then
                '字符转化为XmlElement，为了获取txt属性
                oDoc = New XmlDocument
                oDoc.LoadXml(ruleDesc)
                oRoot = oDoc.DocumentElement
                If oRoot IsNot Nothing Then
                    ' For <desc txt="x &gt; 1"/> the attribute reads "x > 1" and is stored as "x
                    ' &gt; 1".
                    ruleDesc_xml_parse(i) = oRoot.GetAttribute("txt").Replace("<", "&lt;").Replace(">", "&gt;")
                Else
                    ruleDesc_xml_parse(i) = ""
                End If
            Else
                ruleDesc_xml_parse(i) = ""
            End If
        Next
        Return ruleDesc_xml_parse
    End Function
#End Region

#End Region


#Region "forClient_createClientCache"
    ''' <summary>
    ''' 添加tree节点的客户端缓存
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub forClient_createClientCache()
        '缓存tree节点
        Dim oRtreesDic As New Hashtable
        ' Each tree entry is sent as addActiveBookProp(key, json); nothing is emitted when the
        ' book has no trees.
        m_oBook.GetTreeInfo(oRtreesDic, moBaseBook.moTpRoot, moBaseBook.moTsNode)
        If oRtreesDic.Count > 0 Then
            Dim stb As New StringBuilder
            stb.Append("<script type='text/javascript' language='javascript'>")
            Dim enm As System.Collections.IEnumerator = oRtreesDic.Keys.GetEnumerator
            While enm.MoveNext
                stb.Append("addActiveBookProp(""" & enm.Current & """,""" & JsonTools.toJson(oRtreesDic.Item(enm.Current), True) & """);")
            End While
            stb.Append("</script>")
            ClientScript.RegisterStartupScript(Me.GetType(), "clientcache_proctable", stb.ToString)
        End If

        ' Pending operations for this book are read from the local database and exposed as the
        ' client variable ops.
        Dim localDba As CLDBCommon.IDBAccessor = DBHelper.CreateDba2Local(thisConn.localDBKey, "")
        Dim oOpsHash As Hashtable = localDB.getOpsHash(localDba, moBaseBook.BookProp.kk)
        If oOpsHash.Count > 0 Then
            Dim stb = New StringBuilder
            stb.Append("<script type='text/javascript' language='javascript'>")
            stb.Append("ops=eval(""(" & JsonTools.toJson(oOpsHash, True) & ")""" + ");")
            stb.Append("</script>")
            Me.Page.ClientScript.RegisterStartupScript(Me.GetType(), "InitDataScript", stb.ToString)
        End If
        '在用配置生成的js创建书本时，服务器端会生成formatSpec节点，我们需要在js中取到这个节点
        If Not Me.moBaseBook.moStsRoot Is Nothing Then
            ' The format specification is sent as JSON inside a single-quoted string under the
            ' "formatSpec" property.
            Dim json = JsonTools.Xml2Json(Me.moBaseBook.moStsRoot, True)
            Dim str As String
            str = "<script type='text/javascript' language=""JavaScript"">"
            str += ("addActiveBookProp(""formatSpec"", '" & json & "');")
            str = str & "</script>"
            ClientScript.RegisterStartupScript(Me.GetType(), "formatSpecScript", str)
        End If
        ' Field properties are sent only when at least one table field exists.
        Dim oFieldDic As Hashtable = GetFldsProp2Client()
        If oFieldDic.Count > 0 Then
            Dim stb = New StringBuilder
            stb.Append("<script type='text/javascript' language='javascript'>")
            stb.Append("ES.ActiveBook.XlFlds=eval(""(" & JsonTools.toJson(oFieldDic, True) & ")""" + ");")
            stb.Append("</script>")
            Me.Page.ClientScript.RegisterStartupScript(Me.GetType(), "InitXlFieldScript", stb.ToString)
        End If
    End Sub

    ''' <summary>
    ''' 获取所有xlFld的属性值并转化为json对象（当前只处理时间类型）
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetFldsProp2Client() As Hashtable
        ' Collections are 1-based; each field id maps to a table holding only its TimeFmt, and
        ' Hashtable.Add throws if two fields share an id.
        Dim oFieldDic As New Hashtable
        Dim oFld As xlField
        Dim oTbl As xlTable
        Dim i As Integer
        Dim j As Integer
        Dim oFldProp As Hashtable
        For i = 1 To moBaseBook.Tables.Count
            oTbl = moBaseBook.Tables.item(i)
            For j = 1 To oTbl.fieldNum
                oFld = oTbl.item(j)
                oFldProp = New Hashtable
                With oFld
                    oFldProp.Add("TimeFmt", .TimeFmt)
                    oFieldDic.Add(oFld.fldId, oFldProp)
                End With
                oFld = Nothing
            Next
        Next

        Return oFieldDic
    End Function

#End Region

#Region "forClient_setActiveBookAtt"
    ''' <summary>
    ''' Builds the ES.ActiveBook settings script. Read-only books stop after the common settings;
    ''' editable books also get the save URL, task name, pre-save rule ids, dirty-buffer size,
    ''' refresh flag, update permission and prompt style.
    ''' </summary>
    Private Sub forClient_setActiveBookAtt()
        Dim oScript As String = ""

        oScript += "ES.ActiveBook.readonly = " + moBaseBook.BookProp.IsReadOnly.ToString.ToLower + ";" + vbCrLf
        oScript += "ES.ActiveBook.appMenu = " + moBaseBook.BookProp.hasRulesMenu.ToString.ToLower + ";" + vbCrLf
        oScript += "ES.ActiveBook.hasRulesManual = " + moBaseBook.BookProp.hasRulesManual.ToString.ToLower + ";" + vbCrLf
        oScript += "ES.ActiveBook.forbidCopy = " + moBaseBook.BookProp.ForbidCopy.ToString.ToLower + ";" + vbCrLf
        oScript += "ES.ActiveBook.isNew = " + moBaseBook.BookProp.IsNew.ToString.ToLower + ";" + vbCrLf
        oScript += "ES.ActiveBook.tipDelay = " & moBaseBook.BookProp.TipDelay & ";" + vbCrLf
        oScript += "addActiveBookProp('sheetInfo', """ + JsonTools.toJson(moBaseBook.moSheetInfo, True) + """);"
        oScript += "ES.ActiveBook.BrowserLang = """ + Thread.CurrentThread.CurrentUICulture.Name.ToLower + """;" + vbCrLf
        oScript &= "ES.ActiveBook.ShowOkBtnOnCalendar = " &
        IIf(WebPubFunc.GetSettings("ShowOkBtnOnCalendar", 0) = 0, "false", "true") & ";" & vbCrLf
        oScript += "ES.ActiveBook.BtnSaveTitle = """ + moBaseBook.BookProp.BtnSaveCaption + """;" + vbCrLf
        oScript += "ES.ActiveBook.WiId = """ + HttpUtility.JavaScriptStringEncode(moBaseBook.BookProp.WiId) + """;" + vbCrLf
        oScript += "ES.ActiveBook.OpenWiId = """ + HttpUtility.JavaScriptStringEncode(moBaseBook.BookProp.OpenWiId) + """;" + vbCrLf
        oScript += "ES.ActiveBook.rcId = """ + HttpUtility.JavaScriptStringEncode(moBaseBook.BookProp.RcId) + """;" + vbCrLf
        oScript += "ES.ActiveBook.LoadingRows = " + mlLoadingRows.ToString & ";" + vbCrLf
        oScript += "ES.ActiveBook.LoadingMaxRows =" + mlLoadingMaxRows.ToString & ";" + vbCrLf
        oScript += "ES.ActiveBook.CanDeleteDetails = " + moBaseBook.BookProp.CanDeleteDetails.ToString.ToLower + ";" + vbCrLf
        ' Session("GridStyleStructure") must hold a style structure, since its thselBgColor is
        ' read directly.
        Me.thisstyle = Session("GridStyleStructure")
        oScript += "ES.ActiveBook.thselBgColor = """ + thisstyle.thselBgColor + """;" + vbCrLf
        If Not String.IsNullOrEmpty(Me.moBaseBook.BookProp.RulesInterval) Then
            oScript += "ES.ActiveBook.RulesInterval = """ + Me.moBaseBook.BookProp.RulesInterval + """;" + vbCrLf
        End If
        If (Me.moBaseBook.BookProp.IsReadOnly) Then
            errWindow.innerScript(Me, oScript, "JavaScript", "activebook", False, 0)
            Return
        End If

        '加入wiId等参数
        Dim sPara As String, sUrl As String
        sPara = Me.moBaseBook.BookProp.Para
        ' The original query string gets a wiId parameter if it has none, then its k and repref
        ' values are replaced with this book's values to form the save URL.
        If sPara.IndexOf("&wiId=") < 0 Then sPara &= "&wiId=" + Me.moBaseBook.BookProp.WiId
        sPara = publicCls.ReplaceParams(sPara, {"k", Me.moBaseBook.BookProp.kk, "repref", Me.moBaseBook.BookProp.RtId})
        sUrl = "../Appfunc/preSave.aspx?" & sPara

        oScript += "ES.ActiveBook.saveUrl = """ & HttpUtility.JavaScriptStringEncode(sUrl) & """;" + vbCrLf
        oScript += "ES.ActiveBook.taskName = """ + moBaseBook.BookProp.wftName + """;" + vbCrLf

        Dim [oR] As cRules, sRules As String
        [oR] = New cRules
        sRules = ""
        Dim oRepo = New cRuleBaseRepo()
        oRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        ' Fetches update rules for this template, for its workflow only when wftId is positive;
        ' new books use the esEq operator and existing ones esGt.
        Dim filter = New CESType_FilterRule()
        With filter
            .rtIds = moBaseBook.BookProp.RtId
            .RuleType = CStr(Enum_RuleType.eRuleUpd)
            If moBaseBook.BookProp.wftId > 0 Then
                .wftId = moBaseBook.BookProp.wftId
            End If
            .Op = IIf(moBaseBook.BookProp.IsNew, Enum_esRuleOp.esEq, Enum_esRuleOp.esGt)
        End With
        [oR] = oRepo.GetAll(filter)
        ' On a repository error the rule list stays empty; otherwise the ids are joined with
        ' commas.
        If oRepo.ErrNumber = 0 Then
            For i As Integer = 0 To [oR].Count - 1
                pubfunc.f_appItemToList([oR].Item(i).RuleId, sRules, ",", True)
            Next
        End If
        oScript += "ES.ActiveBook.rulesBeforeSave = """ & sRules & """;" + vbCrLf

        [oR] = Nothing
        ' Defaults to 50; a non-numeric BufferSize setting makes CInt throw.
        Dim bufferSize As Integer = 50
        If System.Configuration.ConfigurationManager.AppSettings("BufferSize") IsNot Nothing Then
            bufferSize = CInt(System.Configuration.ConfigurationManager.AppSettings("BufferSize"))
        End If
        oScript += "dirtyBuffer.bufferSize = " + bufferSize.ToString & ";" + vbCrLf

        '双击刷新指定节点
        Dim d As Boolean = False
        ' Refresh on double-click is enabled only for the exact setting value "1".
        d = (WebPubFunc.GetSettings("AutoRefreshWiTreeNode", "") = "1")
        oScript += "var canFresh =" + d.ToString.ToLower + ";" + vbCrLf


        Dim oTmplsCol As cTmps
        Dim cTmpRepoObj = New cTmpRepo()
        cTmpRepoObj.Connect(thisConn.m_stateForEsCore3, "", "")
        oTmplsCol = cTmpRepoObj.GetAllByUserAuth(thisConn.m_stateForEsCore3.loginInfo.userId, False, False, True,
                                                 False, moBaseBook.BookProp.RtId)


        ' canUpd is "1" when the user has at least one template by authorisation for this template
        ' id, else "0".
        oScript &= "ES.ActiveBook.canUpd = """ & IIf(oTmplsCol.Count > 0, 1, 0) & """;" & vbCrLf
        Dim moPromptColorXML As String = ""
        ' m_hStyle was filled by createWindow_fillTables earlier in PreRender.
        If Not m_hStyle Is Nothing Then
            moPromptColorXML = JsonTools.toJson(m_hStyle, True)
        End If
        If Not String.IsNullOrEmpty(moPromptColorXML) Then
            oScript += "ES.ActiveBook.workSectionPromptStyle = eval(""(" + moPromptColorXML + ")"");" + vbCrLf
        End If

        errWindow.innerScript(Me, oScript, "JavaScript", "activebook", False, 0)
    End Sub

#End Region

#Region "forClient_makeCellMap"

    ''' <summary>
    ''' For each sheet, links every visible cell with a non-negative style number into a ring: each
    ''' "r:c" entry stores the previous cell in p and the next in n, and the last cell wraps to the
    ''' first. Cells at 1:2, 1:4 and 3:1 give 1:2{p 3:1, n 1:4}, 1:4{p 1:2, n 3:1}, 3:1{p 1:4, n
    ''' 1:2}.
    ''' </summary>
    Private Sub forClient_makeCellMap()


        For j As Integer = 0 To moBaseBook.moBkRoot.ChildNodes.Count - 1
            If Not PanelTotal.FindControl("Panel" & j.ToString) Is Nothing Then
                Dim oRowN As New Hashtable
                Dim oTable As HtmlGenericControl
                oTable = CType(PanelTotal.FindControl("Panel" & j.ToString).FindControl("Grid" & j.ToString), HtmlGenericControl)
                Dim rN As Integer = oTable.Controls.Count
                If rN <> 0 Then
                    ' Every row is scanned with the first row's cell count.
                    Dim cN As Integer = oTable.Controls(0).Controls.Count
                    Dim rp = 0, cp = 0
                    Dim startCell As String = ""
                    For r = 0 To rN - 1
                        For c = 0 To cN - 1
                            Dim oCell As HtmlGenericControl
                            oCell = CType(oTable.Controls(r).Controls(c), HtmlGenericControl)
                            Dim s = oCell.Attributes("s")
                            ' A cell without an inline display value counts as visible.
                            Dim disply As String = oCell.Style("display")
                            If disply Is Nothing Then
                                disply = "block"
                            End If

                            If s IsNot Nothing And Not disply.Equals("none") AndAlso Integer.Parse(s) > -1 Then
                                Dim oProp As New Hashtable
                                oProp.Add("p", rp & ":" & cp)
                                oProp.Add("n", r & ":" & c)

                                If Not oCell.Attributes("rowspan") Is Nothing Then
                                    oProp.Add("rs", Integer.Parse(oCell.Attributes("rowspan")))
                                End If
                                If Not oCell.Attributes("colspan") Is Nothing Then
                                    oProp.Add("cs", Integer.Parse(oCell.Attributes("colspan")))
                                End If

                                oRowN.Add(r & ":" & c, oProp)

                                ' The first matching cell starts with p "0:0" and becomes
                                ' startCell; each later cell sets the previous entry's n to
                                ' itself.
                                If oRowN.Count > 1 And (rp + cp) > 0 Then
                                    Dim preProp As Hashtable = oRowN(rp & ":" & cp)
                                    preProp("n") = r & ":" & c
                                    oRowN(rp & ":" & cp) = preProp
                                Else
                                    startCell = r & ":" & c
                                End If
                                rp = r
                                cp = c
                            End If
                        Next
                    Next
                    ' Closing the ring makes navigation from the last editable cell continue at
                    ' the first, and backward from the first reach the last.
                    If oRowN.ContainsKey(startCell) AndAlso oRowN.ContainsKey(rp & ":" & cp) Then
                        Dim startProp As Hashtable = oRowN(startCell)
                        startProp("p") = rp & ":" & cp
                        oRowN(startCell) = startProp
                        Dim nprop As Hashtable = oRowN(rp & ":" & cp)
                        nprop("n") = startCell
                        oRowN(rp & ":" & cp) = nprop
                    End If

                    ' Maps with 1000 or more entries are not sent to the client.
                    If oRowN.Keys.Count < 1000 Then
                        Dim stb As New StringBuilder
                        stb.Append("<script type='text/javascript' language='javascript'>")
                        stb.Append("addActiveBookProp(""cellMap" + CStr(j) + """,""" + JsonTools.toJson(oRowN, True) & """);")
                        stb.Append("</script>")
                        ClientScript.RegisterStartupScript(Me.GetType(), "clientcache_cellmap" & j.ToString, stb.ToString)
                    End If


                End If
            End If
        Next
    End Sub

#End Region

#Region "getErrorFormula()"

    ''' <summary>
    ''' Each formula cell reference without a deep attribute is marked deep = 8 and step = 1, and
    ''' its cell is listed in one error message with code -2068; marked nodes are not reported
    ''' again.
    ''' </summary>
    Private Sub getErrorFormula()
        If Me.moBaseBook.moFsRoot Is Nothing Then Exit Sub
        If Me.moBaseBook.moFsRoot.ChildNodes.Count = 0 Then Exit Sub
        Dim nodes As XmlNodeList
        Dim rc As XmlElement
        Dim sErr As String = ""

        nodes = moBaseBook.moFsRoot.SelectNodes("fm/rcs/rc[not(@deep)]")
        For Each rc In nodes
            rc.SetAttribute("deep", 8)
            rc.SetAttribute("step", 1)
            sErr = sErr & "," & PubWeb.CellCombiner(CInt(rc.GetAttribute("r1")), CInt(rc.GetAttribute("c1")))
        Next
        If nodes.Count > 0 Then

            ' Substring(1) removes the leading comma from the collected list.
            sErr = PubWeb.rmFunc(mRm.GetString("S00418"), sErr.Substring(1))
            errWindow.errDebug(Me, -2068, sErr, True)
        End If
    End Sub
#End Region

#Region "deleteOldCssFile_"
    ''' <summary>
    ''' 获得临时文件的时间戳,仅临时文件调用
    ''' </summary>
    ''' <param name="fn">临时文件名</param>
    ''' <param name="rtId">返回临时updv文件对应的模板编号</param>
    ''' <returns>临时Css文件对应的时间戳</returns>
    ''' <remarks></remarks>
    Private Function getTmpVer_(ByVal fn As String, Optional ByRef rtId As String = "") As Long
        ' Parses "prefix_rtId.version": the text after the last dot must be numeric and becomes
        ' the version, and the text between the first underscore and the last dot becomes rtId.
        ' "app_123.45" gives 45 and rtId "123"; no dot, a trailing dot or a non-numeric suffix
        ' gives -1.
        Dim st As Integer
        st = fn.LastIndexOf(".")

        If st <= 0 Or st = fn.Length() - 1 Then
            Return -1
        End If

        Dim tmp As String

        tmp = fn.Substring(st + 1)

        If Not IsNumeric(tmp) Then
            Return -1
        End If
        st = fn.IndexOf("_")
        ' Without an underscore the template id starts at the beginning of the name.
        If st < 0 Then st = 0 Else st = st + 1
        rtId = fn.Substring(st, fn.LastIndexOf(".") - st)
        Return CLng(tmp)

    End Function
    ''' <summary>
    ''' Deletes older stylesheets of the current template from the folder: files changed within the
    ''' last two calendar days, non-.css files, the current book's file and names that do not parse
    ''' are kept.
    ''' </summary>
    Private Sub deleteOldCssFile_(ByVal dirPath As String)
        Dim di As New IO.DirectoryInfo(dirPath)
        Dim fi As IO.FileInfo
        Dim fn As String
        Dim ver As Long
        Dim rtid As String
        For Each fi In di.GetFiles
            ' DateDiff with "d" counts date boundaries, so a file written late yesterday still
            ' counts as 1 and is kept.
            If DateDiff("d", fi.LastWriteTime, Now) < 2 Then
                Continue For
            End If
            fn = fi.Name
            If Len(fn) <= 4 Then Continue For
            If fn.EndsWith(".css") = False Then
                Continue For
            End If
            fn = Left(fn, fn.Length - 4)
            If fn = moBaseBook.BookProp.fn Then
                '当前书本的css文件，不能删除
                Continue For
            End If
            ver = getTmpVer_(fn, rtid)
            If ver < 0 Then
                Continue For
            End If
            If rtid <> moBaseBook.BookProp.RtId Then
                Continue For
            End If
            ' A file is removed only when its version is below the book's version, e.g.
            ' "x_12.3.css" written three days ago with RtId "12" and version 5 is deleted.
            If ver < moBaseBook.BookProp.version Then
                fi.Delete()
            End If
        Next
        di = Nothing
    End Sub

#End Region
    ''' <summary>
    ''' 解析工作数字单元格模板样式返回数值位置
    ''' </summary>
    ''' <param name="oBaseBook"></param>
    ''' <param name="workNum">数字位置</param>
    ''' <param name="workPass">返回密码的位置（密码不显示）</param>
    ''' <remarks></remarks>
    Private Sub getWorkNumField(ByVal oBaseBook As BaseBook, ByRef workNum As xlRng, ByRef workPass As xlRng)
        ' Scans the fields of the first table only; a field with StdId -1 sets workNum and one
        ' with -2 sets workPass, later matches overwriting earlier ones, and both stay unchanged
        ' when nothing matches.
        If oBaseBook Is Nothing Then Exit Sub
        If oBaseBook.Tables.Count > 0 Then
            If oBaseBook.Tables.item(1).fieldNum > 0 Then
                For i As Integer = 1 To oBaseBook.Tables.item(1).fieldNum
                    If CDbl(oBaseBook.Tables.item(1).item(i).StdId) <> 0 Then
                        If CDbl(oBaseBook.Tables.item(1).item(i).StdId) = -1 Then
                            workNum = oBaseBook.Tables.item(1).item(i).rng
                        End If
                        If CDbl(oBaseBook.Tables.item(1).item(i).StdId) = -2 Then
                            workPass = oBaseBook.Tables.item(1).item(i).rng
                        End If
                    End If
                Next
            End If
        End If
    End Sub
#Region "CaseEditAndRedo"

    ''' <summary>
    ''' Both buttons redirect to main.aspx with isReadOnly=0. Edit simply reopens the case in the
    ''' current window; redo first calls cESM.Undo on the opened work item and, on success, reloads
    ''' the parent window with isCaseRedo=1, which SetBookPropFmRequest_ treats as editable.
    ''' </summary>
    Private Sub CaseEditAndRedo(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCaseEdit.ServerClick, btnCaseRedo.ServerClick
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            mbEnd = True
            Return
        End If
        If sender.id = "btnCaseEdit" Then
            Dim url As String = Nothing
            url = "main.aspx?repref=" & Session("repref") & "&rcId=" & moBaseBook.BookProp.RcId & "&wiId=" & moBaseBook.BookProp.OpenWiId & "&aepUrl=rcFrame.aspx" & "&flag=" & Session("flag") & "&isReadOnly=0"
            Dim strScript As String = "window.location.href=""" & HttpUtility.JavaScriptStringEncode(url) & """"
            errWindow.innerScript(Me, strScript, "JavaScript", "showMsgClientScript", False, 1)

        ElseIf sender.id = "btnCaseRedo" Then
            Dim oCESM As cESM
            oCESM = New cESM
            oCESM.Connect(thisConn.m_stateForEsCore3, "", "")
            ' On failure the resource message S5813 is shown unless the object reports its own
            ' error description; the code shown is ErrNumber minus vbObjectError.
            If oCESM.Undo(moBaseBook.BookProp.OpenWiId, "", "", False) = False Then
                Dim sErr As String = mRm.GetString("S5813")
                If oCESM.ErrNumber <> 0 Then
                    sErr = oCESM.ErrDescription
                End If
                errWindow.errDebug(Me, oCESM.ErrNumber - vbObjectError, sErr, True)
            Else
                Dim url As String = "main.aspx?repref=" & Session("repref") & "&rcId=" & moBaseBook.BookProp.RcId & "&wiId=" & moBaseBook.BookProp.OpenWiId & "&aepUrl=../Appfunc/rcFrame.aspx" & "&tid=0" & "&flag=" & Session("flag") & "&canWatchWfProc=" & IIf(moBaseBook.BookProp.CanWatchWfProc, 1, 0) & "&isReadOnly=0" & "&isCaseRedo=1"
                Dim strScript As String = "window.parent.location.href=""" & HttpUtility.JavaScriptStringEncode(url) & """"
                errWindow.innerScript(Me, strScript, "JavaScript", "showMsgClientScript", False, 1)
            End If
        End If

    End Sub

#End Region

#Region "cstValue"

    ''' <summary>
    ''' 保存时的操作标志.1代表点击保存按钮
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum clickedBtnSave
        ''' <summary>
        ''' Written to hidClickedBtnSave as "0" when the book is first opened.
        ''' </summary>
        notClicked = 0 '未点击保存
        clicked = 1 '执行了保存操作
    End Enum
#End Region

End Class
End Namespace
