' Shared helpers for the web pages. They fill list controls, mark DataGrid sort headers, style and
' format rendered grid cells, and convert date and number cells in form XML. They also check IP
' lists, rebuild HTML fragments against a tag whitelist, build filter XML, call remote services by
' POST, GET or SOAP, and write record sets to xls or xlsx workbooks through NPOI. State kept
' between calls sits in three shared fields (the tag whitelist, a decimal pattern and a per-URL
' SOAP namespace cache) and in session keys: ReturnStr fills "GridStyleStructure" with a style
' structure of the kind DataStyleSet and SetGridWrapOrNo apply, SaveGrpFilterToSession fills
' "grpFilter" which getComFilterXml extends with date conditions, and "DoWiCond" steers
' getComFilter. setDateByValue and setValueByDate, like AddComma and RemoveComma, are inverse
' passes over the same cells of a form document.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls

Imports System.Resources
Imports System.Xml
Imports FontClass
Imports System.IO
Imports System.Collections.Generic
Imports System.Web
Imports ESCal3
Imports ESCalCln10
Imports ESDataManage.DataMana
Imports ESDataManage.DataMana.BusiData
Imports ESMetadata
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports System.Collections
Imports System.Web.UI

Namespace ESWeb10.ESWeb10
    ''' <summary>
    ''' All members are Shared, so the class is used without an instance; anything kept between
    ''' calls lives in the shared fields or in the session of the page passed in.
    ''' </summary>
    Public Class publicCls

        ''' <summary>
        ''' Tag names that getNodeStr re-emits as markup; ArrayList.IndexOf is an exact,
        ''' case-sensitive match, so "b" is kept while "B" or "Table" is escaped as text.
        ''' </summary>
        Private Shared arrMark As New ArrayList(New [String]() {"html", "body", "h1", "h2", "h3", "h4", "h5", "h6", "p", "font", "basefont", "b", "i", "u", "big", "small", "s", "strike", "tt", "sub", "sup", "marquee", "blink", "br", "nobr", "wbr", "em", "strong", "address", "cite", "code", "kbd", "a", "map", "area", "base", "link", "button", "table", "tr", "th", "td", "thead", "caption", "col", "colgroup", "center", "spacer", "hr", "img", "style", "span", "input", "select", "option", "textarea", "label", "ol", "ul", "li"})
        ''' <summary>
        ''' Read only by IsDecimal: one or more digits, a dot, then one or more digits, anchored at
        ''' both ends, so "12.5" matches but "12", ".5" and "-1.5" do not.
        ''' </summary>
        Shared regex As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("^(\d+)(\.\d+)$")
        'XmlNamespace不是每个站点都一样，缓存起来可以提升效率
        Private Shared _xmlNamespaces As New Hashtable

        '隐藏某行
        Public Shared Sub HideTr(ByRef tr As System.Web.UI.HtmlControls.HtmlTableRow)
            ' Clear drops every other inline style on the row before hiding it, so showing the row
            ' again means rebuilding whatever styles it had.
            tr.Style.Clear()
            tr.Style.Add("display", "none")
        End Sub


        ''' <summary>
        ''' Cuts a URL at the earliest separator character listed in the "SpecialCharInURL" setting
        ''' ("|"-separated, default "?" and "!"). Only positions above zero count, and iSpePos = 0
        ''' doubles as "none found yet", so a separator at index 0 or an empty entry in the setting
        ''' (IndexOf returns 0) is ignored. Example: for "a.aspx!x?y" the positions are 8 for "?"
        ''' and 6 for "!", so the result is "a.aspx".
        ''' </summary>
        Public Shared Function GetURLBeforeSpecialChar(ByVal url As String) As String
            Dim SplitSign As String() = WebPubFunc.GetSettings("SpecialCharInURL", "?|!").Split("|")
            Dim sRet As String = url
            Dim iSpePos As Integer = 0, tmpPos As Integer = 0
            For i As Integer = 0 To SplitSign.Length - 1
                tmpPos = url.IndexOf(SplitSign(i))
                If tmpPos > 0 Then
                    If iSpePos = 0 OrElse tmpPos < iSpePos Then iSpePos = tmpPos
                End If
            Next
            If iSpePos > 0 Then
                sRet = url.Substring(0, iSpePos)
            End If
            Return sRet
        End Function

        ''' <summary>
        ''' Rebuilds a table row as a toolbar of LinkButtons, one cell per comma-separated entry of
        ''' funcList, each entry being "text:command[:argument[:script[:language]]]". Every button
        ''' raises hand through its Command event with CommandName and CommandArgument from the
        ''' entry. Example: "Save:save,Del:del:5:confirmDel()" gives buttons save_0 and del_1, the
        ''' second with argument "5" and onclick "javascript:return confirmDel();".
        ''' </summary>
        Public Shared Sub funcBanner(ByVal funcList As String, ByVal bgColor As String, ByVal fontColor As String, ByVal w As Integer, ByRef tr As System.Web.UI.WebControls.TableRow, ByVal hand As System.Web.UI.WebControls.CommandEventHandler)
            Dim arrFunc As Array, arrParam As Array
            Dim i As Integer, j As Integer
            Dim tc As System.Web.UI.WebControls.TableCell, obja As System.Web.UI.WebControls.LinkButton
            Dim strClick As String, nArrParamNum As Integer
            ' Clearing first means a repeated call replaces the buttons instead of appending more
            ' of them.
            tr.Controls.Clear()

            ' An empty list leaves the row cleared, with no filler cell and no background colour.
            If IsDBNull(funcList) Or funcList = "" Then Exit Sub
            arrFunc = Split(funcList, ",")

            For i = 0 To arrFunc.GetUpperBound(0)
                ' Each entry needs at least text and a command; an entry without ":" has no index
                ' 1 and throws at the ID line.
                arrParam = Split(arrFunc(i), ":")
                nArrParamNum = arrParam.Length
                obja = New System.Web.UI.WebControls.LinkButton
                With obja
                    ' Appending the loop index keeps control IDs unique when two entries share a
                    ' command name.
                    .ID = arrParam(1) & "_" & i
                    .Text = arrParam(0)
                    .ForeColor = System.Drawing.Color.FromName(fontColor)
                    .CommandName = arrParam(1)
                End With
                If nArrParamNum >= 3 Then
                    obja.CommandArgument = arrParam(2)
                End If
                strClick = ""
                ' With a script part the handler is "return script;", so a false result from the
                ' script stops the postback; with language "vbscript" (any case) the "return" is
                ' dropped and the script just runs.
                If nArrParamNum >= 4 Then
                    If arrParam(3).ToString().Trim() <> "" Then
                        strClick = "return " & arrParam(3) & ";"
                    End If
                    If nArrParamNum >= 5 Then
                        If String.Compare(arrParam(4), "vbscript", True) = 0 And arrParam(3).ToString().Trim() <> "" Then
                            strClick = arrParam(3) & ";"
                        End If
                    End If
                End If

                If strClick.Trim() = "" Then
                Else
                    If nArrParamNum >= 5 Then
                        ' With a fifth part the language name sits between "javascript:" and the
                        ' statement; language "vbscript" and script "Chk()" give
                        ' "javascript:vbscript:Chk();".
                        obja.Attributes.Add("onclick", "javascript:" & arrParam(4) & ":" & strClick)
                    Else
                        obja.Attributes.Add("onclick", "javascript:" & strClick)
                    End If
                End If
                ' Dynamically created controls keep no handlers across postbacks, so the buttons
                ' have to be rebuilt through this method on each request that must receive their
                ' Command events.
                AddHandler obja.Command, hand

                tc = New System.Web.UI.WebControls.TableCell
                With tc
                    .Width = System.Web.UI.WebControls.Unit.Pixel(w)
                    .HorizontalAlign = HorizontalAlign.Center
                    .Controls.Add(obja)
                End With
                tr.Cells.Add(tc)
            Next
            '匹配更长的空白位置
            tc = New System.Web.UI.WebControls.TableCell
            ' The filler cell has no width, so it takes whatever width the fixed-pixel button
            ' cells leave.
            tr.Cells.Add(tc)
            tr.BackColor = System.Drawing.Color.FromName(bgColor)
        End Sub

        '创建下拉列表,并根据默认值来设定之
        Public Shared Sub CreateDropList(ByRef objDropDownList As DropDownList, _
                                         ByVal connString As String, _
                                         ByVal selectCommandText As String, _
                                         Optional ByVal defaultVal As String = "", _
                                         Optional ByVal sortColumn As Integer = 1, _
                                         Optional ByVal sortTypeValue As SortType = SortType.Asc)
            '加载Resources
            Dim rm As ResourceManager = objDropDownList.Page.Application("RM")

            ' Fills the list from a SQL query: the first column becomes the value, and the second
            ' column the text only when the query returns exactly two columns; otherwise the text
            ' repeats the value. Any failure in the query, sort or bind leaves a single
            ' placeholder item (resource S00062) and reports through errWindow with code -518.
            Try
                Dim objAdapter As New SqlDataAdapter(selectCommandText, connString)
                Dim objDataSet As New DataSet
                objAdapter.Fill(objDataSet, "selectTable")

                Dim objTable As New DataTable
                Dim strSort As String
                objTable = objDataSet.Tables("selectTable")

                ' An empty result gets one row with an empty value and the resource text S00061,
                ' so the list is never bound empty; writing Item(1) requires the query to return
                ' at least two columns.
                If objTable.Rows.Count = 0 Then
                    Dim objRow As DataRow
                    objRow = objTable.NewRow
                    With objRow
                        .Item(0) = ""
                        .Item(1) = Global.ESWeb10.Resources.res.S00061
                    End With
                    objTable.Rows.Add(objRow)
                End If

                Dim objView As New DataView(objTable)
                If sortTypeValue <> SortType.NoSort Then
                    ' sortColumn is a zero-based column index used only when the table has more
                    ' than one column; the default 1 sorts by the text column. The sort string
                    ' uses the column Caption, which equals the column name unless changed, e.g.
                    ' "name desc".
                    If objTable.Columns.Count > 1 Then
                        strSort = objTable.Columns(sortColumn).Caption()
                    Else
                        strSort = objTable.Columns(0).Caption()
                    End If
                    If sortTypeValue = SortType.Desc Then
                        strSort &= " desc"
                    ElseIf sortTypeValue = SortType.Asc Then
                        strSort &= " asc"
                    End If
                    objView.Sort = strSort
                End If
                '创建下拉菜单
                With objDropDownList
                    .DataSource = objView
                    .DataValueField = objTable.Columns(0).Caption
                    .DataTextField = .DataValueField
                    ' With three or more columns the extra ones are not shown, and the text stays
                    ' the value column.
                    If objTable.Columns.Count = 2 Then
                        .DataTextField = objTable.Columns(1).Caption
                    End If
                    .DataBind()
                End With
                ' "" is not the "[noVal]" marker, so SetDropListValue looks for an item whose
                ' value is empty, which is the placeholder row when the query returned nothing; if
                ' no item has an empty value the selection stays as DataBind left it.
                If defaultVal Is Nothing Then defaultVal = ""
                SetDropListValue(objDropDownList, defaultVal)
            Catch ex As Exception
                objDropDownList.Items.Clear()
                Dim objListItem As New Web.UI.WebControls.ListItem
                With objListItem
                    .Value = ""
                    .Text = Global.ESWeb10.Resources.res.S00062
                End With
                objDropDownList.Items.Add(objListItem)
                errWindow.errDebug(objDropDownList.Page, -518, PubWeb.rmFunc(Global.ESWeb10.Resources.res.S00063, New String() {objDropDownList.ID.ToString(), ex.Message, selectCommandText}), True)
            End Try
        End Sub

        ''' <summary>
        ''' Selects the item whose value equals the trimmed sVal and returns 1, or returns -1 when
        ''' nothing matches or an error occurs. "[noVal]" and "[noText]" mark an omitted argument,
        ''' and Nothing is mapped to them. sText is tried only when sVal is omitted, and it is also
        ''' looked up with FindByValue. Errors go through errWindow with code -191.
        ''' </summary>
        Public Shared Function SetDropListValue(ByRef objDropDownList As DropDownList, Optional ByVal sVal As String = "[noVal]", Optional ByVal sText As String = "[noText]") As Integer
            '加载Resources
            Dim rm As ResourceManager = objDropDownList.Page.Application("RM")

            Try
                If sVal Is Nothing Then sVal = "[noVal]"
                If sText Is Nothing Then sText = "[noText]"
                If String.Compare(sVal.Trim(), "[noVal]") <> 0 Then
                    Dim objListItem As ListItem = objDropDownList.Items.FindByValue(sVal.Trim())
                    If Not objListItem Is Nothing Then
                        ' A DropDownList rendering two Selected items throws, so the existing
                        ' selection is cleared before the found item is marked.
                        objDropDownList.SelectedIndex = -1
                        objListItem.Selected = True
                        Return 1
                    End If
                Else
                    If String.Compare(sText, "[noText]") <> 0 Then
                        Dim objListItem As ListItem = objDropDownList.Items.FindByValue(sText.Trim())
                        If Not objListItem Is Nothing Then
                            objDropDownList.SelectedIndex = -1
                            objListItem.Selected = True
                            Return 1
                        End If
                    End If
                End If
                Return -1
            Catch ex As Exception
                errWindow.errDebug(objDropDownList.Page, -191, PubWeb.rmFunc(Global.ESWeb10.Resources.res.S00064, New String() {objDropDownList.ID.ToString(), ex.Message}), True)
                Return -1
            End Try
        End Function

        '创建下拉列表遍历itemlist给默认属性值，并把其印射到默认值为selIndex
        Public Shared Sub CreateDropListBydef(ByRef objDropDownList As DropDownList, _
                                         ByVal strItemList As String, _
                                         Optional ByVal defaultVal As String = "")
            '加载Resources
            Dim rm As ResourceManager = objDropDownList.Page.Application("RM")

            ' Fills the list from a literal "value:text,value:text" string instead of a query; an
            ' entry without ":" becomes an item whose value and text are equal, and an entry with
            ' more than one ":" adds no item. Example: "1:Yes,0:No" with defaultVal "0" gives two
            ' items and selects index 1. Failures leave the placeholder item and report code -607.
            Try
                objDropDownList.Items.Clear()
                Dim selIndex As Integer = 0
                Dim arrAllItems() As String = Split(strItemList, ",")
                For C = 0 To arrAllItems.Length - 1
                    Dim arrItems() As String = Split(arrAllItems(C), ":")
                    If arrItems.Length = 2 Then
                        Dim objListItem As New ListItem
                        With objListItem
                            .Value = arrItems(0)
                            .Text = arrItems(1)
                        End With
                        objDropDownList.Items.Add(objListItem)
                    ElseIf arrItems.Length = 1 Then
                        objDropDownList.Items.Add(arrItems(0))
                    End If
                    ' selIndex is the position of the entry in the split string; the comparison is
                    ' trimmed and case-sensitive, the last matching entry wins, and with no match
                    ' index 0 is selected.
                    If String.Compare(arrItems(0).Trim(), defaultVal.Trim()) = 0 Then selIndex = C
                Next
                objDropDownList.SelectedIndex = selIndex
            Catch ex As Exception
                objDropDownList.Items.Clear()
                Dim objListItem As New ListItem
                With objListItem
                    .Value = ""
                    .Text = Global.ESWeb10.Resources.res.S00062
                End With
                objDropDownList.Items.Add(objListItem)
                errWindow.errDebug(objDropDownList.Page, -607, PubWeb.rmFunc(Global.ESWeb10.Resources.res.S00065, New String() {objDropDownList.ID.ToString(), ex.Message, strItemList}), True)
            End Try
        End Sub

        '设置DataGrid的头字段名称，主要是排序时，添加(A)和(D)
        Public Shared Sub setGridHeaderText(ByRef dbGrid As System.Web.UI.WebControls.DataGrid, ByVal strSortField As String)
            ' Marks the current sort column of a DataGrid by appending "(A)" or "(D)" to its
            ' header, after stripping such markers from the other headers. strSortField is a sort
            ' expression such as "name desc", whose field part is the text before the first space.
            ' Nothing happens for an empty expression, a grid without AllowSorting, or an
            ' expression without " asc" or " desc". Any exception is reported through errWindow
            ' with code -4001.
            Dim i As Integer, tmpText As String, sSortField As String, sAD As String, nCount As Integer
            Try
                ' Trimming first lets "name desc " still match the suffix checks below.
                strSortField = strSortField.Trim()
                If strSortField = "" Then Exit Sub
                If dbGrid.AllowSorting = False Then Exit Sub

                ' The checks go through ToLower, so case does not matter, and " desc" wins when
                ' both appear. Example: "Price DESC" gives field "Price" and marker "(D)".
                If strSortField.ToLower().IndexOf(" desc") <> -1 Or strSortField.ToLower().IndexOf(" asc") <> -1 Then
                    sSortField = strSortField.Substring(0, strSortField.IndexOf(" "))
                    If strSortField.ToLower().IndexOf(" desc") > -1 Then
                        sAD = "(D)"
                    ElseIf strSortField.ToLower().IndexOf(" asc") > -1 Then
                        sAD = "(A)"
                    Else
                        Exit Sub
                    End If

                    If dbGrid.AutoGenerateColumns = False Then
                        nCount = dbGrid.Columns.Count
                        For i = 0 To nCount - 1
                            tmpText = dbGrid.Columns(i).HeaderText.Trim()
                            If tmpText <> "" Then
                                ' A trailing "(A)" or "(D)" is removed only when the text is
                                ' longer than the marker itself, so a header that is exactly "(A)"
                                ' stays. Example: "Price(D)" becomes "Price" before the current
                                ' column gets its new marker.
                                If ((tmpText.LastIndexOf("(D)") = tmpText.Length - 3 Or tmpText.LastIndexOf("(A)") = tmpText.Length - 3) And tmpText.Length > 3) Then
                                    dbGrid.Columns(i).HeaderText = tmpText.Substring(0, tmpText.Length - 3)
                                End If
                                If String.Compare(dbGrid.Columns(i).SortExpression, sSortField, True) = 0 Then
                                    dbGrid.Columns(i).HeaderText &= sAD
                                End If
                            End If
                        Next
                        ' Header text set on declared columns only shows after a rebind. If
                        ' binding throws an HttpException whose ErrorCode matches, the page index
                        ' moves to the last page; the Finally block binds once more in either
                        ' case.
                        Try
                            dbGrid.DataBind()
                        Catch be As System.Web.HttpException
                            If be.ErrorCode = "-2147467259 " Then dbGrid.CurrentPageIndex = dbGrid.PageCount - 1
                        Finally
                            '2008-03-28
                            dbGrid.DataBind()
                        End Try
                        ' The declared-column path ends here; the rendered-row path below serves
                        ' grids that generate their columns.
                        Exit Sub
                    End If

                    Dim objRow As New TableRow
                    ' The code takes the header row as the grid table's first row, or its second
                    ' when paging is on.
                    If dbGrid.AllowPaging = False Then
                        objRow = CType(dbGrid.Controls(0).Controls(0), TableRow)
                    Else
                        objRow = CType(dbGrid.Controls(0).Controls(1), TableRow)
                    End If
                    Dim nCounts As Integer = objRow.Cells.Count
                    For i = 0 To nCounts - 1
                        If objRow.Cells(i).Controls.Count > 0 Then
                            ' Only cells whose first control is a LinkButton or DataGridLinkButton
                            ' are touched; the type-name comparison ignores case.
                            If String.Compare(objRow.Cells(i).Controls(0).GetType().Name, "linkbutton", True) = 0 Or String.Compare(objRow.Cells(i).Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                                tmpText = CType(objRow.Cells(i).Controls(0), LinkButton).Text.Trim()
                                If tmpText <> "" Then
                                    If ((tmpText.LastIndexOf("(D)") = tmpText.Length - 3 Or tmpText.LastIndexOf("(A)") = tmpText.Length - 3) And tmpText.Length > 3) Then
                                        CType(objRow.Cells(i).Controls(0), LinkButton).Text = tmpText.Substring(0, tmpText.Length - 3)
                                    End If
                                    If String.Compare(tmpText, sSortField, True) = 0 Then
                                        CType(objRow.Cells(i).Controls(0), LinkButton).Text = tmpText & sAD
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                errWindow.errDebug(dbGrid.Page, -4001, ex.Message, True)
            End Try
        End Sub

        '一个框或组合框不能编辑，只要其所在容器为PANEL时，可使用如下方法来设置无效属性。
        Public Shared Sub setPanelDisabled(ByRef pal As System.Web.UI.WebControls.Panel)
            ' Type names are compared in lower case between pipes, so a name must match a whole
            ' entry; matching controls get Enabled = False through late binding.
            Dim tmpStr As String = "|dropdownlist|textbox|radiobutton|htmlinputtext|datagrid|"
            Dim i As Object
            Dim ctlName As String
            For Each i In pal.Controls
                ctlName = i.GetType().Name.ToLower()
                If tmpStr.IndexOf("|" & ctlName & "|") <> -1 Then
                    i.enabled = False
                End If
                ' Only nested Panels are walked; controls inside any other container, such as a
                ' Table or PlaceHolder, keep their state.
                If ctlName = "panel" Then
                    setPanelDisabled(i)
                End If
            Next
        End Sub

        '将表单数据的日期类型的格式给xsl页面
        Public Shared Function setDateByValue(ByRef bookRoot As XmlElement) As Boolean
            ' Display half of the pair with setValueByDate: it selects the text nodes of cells
            ' whose fld child has baseType 3, converts a numeric value attribute with
            ' PubWeb.numToDate, and writes the date as the node text. It returns False when the
            ' sheet has no such cells. Cells without a value attribute, or whose conversion does
            ' not give a date, keep their text.
            Dim objNodeList As XmlNodeList
            objNodeList = bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & CStr(3) & "']")
            If objNodeList.Count = 0 Then Return False
            Dim i As XmlNode
            Dim tmpStr As String, tmpDate As String
            For Each i In objNodeList
                tmpDate = ""
                If Not i.Attributes("value") Is Nothing Then
                    tmpStr = i.Attributes("value").Value
                    If IsNumeric(tmpStr) Then tmpDate = PubWeb.numToDate(tmpStr)
                    If IsDate(tmpDate) Then
                        ' CDate followed by the implicit string conversion writes the date in the
                        ' server's current culture format.
                        i.InnerText = CDate(tmpDate)
                    End If
                End If
            Next
            Return True
        End Function


        '取xsl给表单
        Public Shared Function setValueByDate(ByRef bookRoot As XmlElement) As Boolean
            ' Reverse of setDateByValue: text that parses as a date is stored as a number from
            ' PubWeb.dateToNum in the value attribute, which is created if absent. Empty or
            ' non-date text leaves the cell unchanged, and the text itself is never rewritten.
            ' Returns False when there are no date cells.
            Dim objNodeList As XmlNodeList
            objNodeList = bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & CStr(3) & "']")
            If objNodeList.Count = 0 Then Return False
            Dim i As XmlElement
            Dim tmpStr As String, tmpValue As Double
            For Each i In objNodeList
                tmpStr = i.InnerText
                If tmpStr <> "" Then
                    If IsDate(tmpStr) Then
                        tmpValue = PubWeb.dateToNum(tmpStr)
                        If Not i.Attributes("value") Is Nothing Then
                            ' The Double is converted to a string implicitly, so its format
                            ' follows the current culture.
                            i.Attributes("value").Value = tmpValue
                        Else
                            i.SetAttribute("value", tmpValue)
                        End If
                    End If
                End If
            Next
            Return True
        End Function


        ''' <summary>
        ''' Formats numeric cells (fld baseType 1) for display: the value attribute is written into
        ''' the text with digit grouping and at most four decimals, e.g. 1234567.5 becomes
        ''' "1,234,567.5" under a culture that groups with commas. RemoveComma undoes this. Returns
        ''' False when there are no such cells.
        ''' </summary>
        Public Shared Function AddComma(ByRef bookRoot As XmlElement) As Boolean
            Dim objNodeList As XmlNodeList
            objNodeList = bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & CStr(1) & "']")
            If objNodeList.Count = 0 Then Return False

            For Each i As XmlNode In objNodeList
                ' Returns False at the first cell without a value attribute; cells handled before
                ' it stay formatted, and later ones are not touched.
                If i.Attributes("value") Is Nothing Then Return False
                Dim tmpStr As String = i.Attributes("value").Value
                If IsNumeric(tmpStr) Then
                    ' Decimals beyond four are rounded away in the text only; the value attribute
                    ' keeps the full number.
                    Dim s As String = Format(CDbl(tmpStr), "###,###,###,###,###.####")
                    i.InnerText = s
                End If
            Next
            Return True
        End Function


        ''' <summary>
        ''' Inverse of AddComma: numeric display text is parsed with CDbl, which accepts group
        ''' separators, and the plain number is written back to both the value attribute and the
        ''' text. Example: "1,234,567.5" becomes "1234567.5". Non-numeric text is left alone.
        ''' Returns False when there are no numeric cells.
        ''' </summary>
        Public Shared Function RemoveComma(ByRef bookRoot As XmlElement) As Boolean
            Dim objNodeList As XmlNodeList
            objNodeList = bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & CStr(1) & "']")
            If objNodeList.Count = 0 Then Return False
            Dim i As XmlElement
            Dim tmpStr As String, tmpValue As String
            For Each i In objNodeList
                tmpStr = i.InnerText
                If IsNumeric(tmpStr) Then
                    tmpValue = CDbl(tmpStr)
                    If Not i.Attributes("value") Is Nothing Then
                        i.Attributes("value").Value = tmpValue
                    Else
                        i.SetAttribute("value", tmpValue)
                    End If
                    i.InnerText = tmpValue
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Splits a sort expression such as "name desc" into the field before the first space and
        ''' an order code: 2 for " desc" and 1 for " asc", checked without regard to case and in
        ''' that order. An empty expression sets "" and 0; an expression with neither suffix leaves
        ''' both ByRef arguments as they were.
        ''' </summary>
        Public Shared Function getOrderInfo(ByVal sSort As String, ByRef sOrdByFLd As String, ByRef iOrdBy As Integer) As Boolean
            If sSort = "" Then
                sOrdByFLd = ""
                iOrdBy = 0
            Else
                If sSort.ToLower().IndexOf(" desc") <> -1 Or sSort.ToLower().IndexOf(" asc") <> -1 Then
                    sOrdByFLd = sSort.Substring(0, sSort.IndexOf(" "))
                    If sSort.ToLower().IndexOf(" desc") > -1 Then
                        iOrdBy = 2 ''es_ORD_DESC
                    ElseIf sSort.ToLower().IndexOf(" asc") > -1 Then
                        iOrdBy = 1 ''es_ORD_ASC
                    End If
                End If
            End If
        End Function

        Public Shared Function GetIp(ByVal sIps As String, ByRef hostName As String) As String
            If sIps = "127.0.0.1" OrElse sIps = "::1" Then
                sIps = ""
                ' DNS is queried by machine name, so the list depends on the server's resolver and
                ' can mix IPv4 and IPv6 entries.
                Dim ipEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Environment.MachineName)
                hostName = System.Environment.MachineName
                For i As Integer = 0 To ipEntry.AddressList.Length - 1
                    If Not ipEntry.AddressList(i).IsIPv6LinkLocal Then
                        sIps &= "|" & ipEntry.AddressList(i).ToString()
                    End If
                Next
                ' The loop puts "|" before every address, so Substring(1) drops the leading one;
                ' at least one address has to pass the filter.
                sIps = sIps.Substring(1)
            End If
            Return sIps
        End Function

        ''' <summary>
        ''' Normalises print-area properties in a print settings XML string and returns the new XML,
        ''' or "" for empty input. Each Prop with PropName "PrintArea" and a non-empty PropValue1
        ''' gets bounds r1, c1, r2, c2 from xlFunc.rngBound. When PropValue1 lists several
        ''' comma-separated areas, PropValue2 also gets a ";"-joined list with one "r1,c1,r2,c2"
        ''' entry per area. Props with an empty PropValue1 are removed.
        ''' </summary>
        Public Shared Function Print_getCasePrintProp(ByVal printRoot As String) As String
            If String.IsNullOrEmpty(printRoot) Then Return ""
            Dim objDOM As New XmlDocument
            objDOM.LoadXml(printRoot)
            ' "//Prop" finds PrintArea props at any depth of the document.
            Dim proplist As XmlNodeList = objDOM.SelectNodes("//Prop[@PropName='PrintArea']")
            If proplist Is Nothing Then Return ""
            Dim removeList As New List(Of XmlElement)
            For Each elm As XmlElement In proplist
                Dim propV As String = elm.GetAttribute("PropValue1")
                If propV <> "" Then
                    elm.SetAttribute("PropValue1", propV)
                    Dim arr As String() = propV.Split(",")
                    Dim _r1, _c1, _r2, _c2 As Integer
                    ' A single area gets bounds only when r1 is not already present, so stored
                    ' bounds are kept; if rngBound returns False, nothing is written.
                    If arr.Length = 1 Then
                        '单一区域
                        If Not elm.HasAttribute("r1") Then
                            If xlFunc.rngBound(propV, _r1, _c1, _r2, _c2) Then
                                elm.SetAttribute("r1", _r1)
                                elm.SetAttribute("c1", _c1)
                                elm.SetAttribute("r2", _r2)
                                elm.SetAttribute("c2", _c2)
                            End If
                        End If
                    Else
                        '多区域
                        Dim tar As String = ""
                        ' For several areas, the first area's bounds come from stored attributes
                        ' when present and from rngBound otherwise; the remaining areas are always
                        ' computed through rngBound and added in order.
                        If Not elm.HasAttribute("r1") Then
                            '得到第一个区域的边界值
                            xlFunc.rngBound(arr(0), _r1, _c1, _r2, _c2)
                            elm.SetAttribute("r1", _r1)
                            elm.SetAttribute("c1", _c1)
                            elm.SetAttribute("r2", _r2)
                            elm.SetAttribute("c2", _c2)
                        Else
                            _r1 = CInt(elm.GetAttribute("r1"))
                            _c1 = CInt(elm.GetAttribute("c1"))
                            _r2 = CInt(elm.GetAttribute("r2"))
                            _c2 = CInt(elm.GetAttribute("c2"))
                        End If
                        '初始生成第一个区域的点数组
                        Pubfunc.f_appItemToList(_r1 & "," & _c1 & "," & _r2 & "," & _c2, tar, ";", False)
                        '循环第二个至最后一个区域
                        '得到其边界赋到第一个区域，再生成点数组，并加入到第一个区域的点数组
                        For i As Integer = 1 To arr.Length - 1
                            ' The same _r1.._c2 variables are reused, so after the loop they hold
                            ' the last area's bounds, while r1..c2 on the element stay those of
                            ' the first area.
                            xlFunc.rngBound(arr(i), _r1, _c1, _r2, _c2)
                            Pubfunc.f_appItemToList(_r1 & "," & _c1 & "," & _r2 & "," & _c2, tar, ";", False)
                        Next
                        elm.SetAttribute("PropValue2", tar)
                    End If
                ElseIf Not elm Is Nothing Then
                    removeList.Add(elm)
                End If
            Next
            ' Removal runs after the loop so the node list being walked is not changed during the
            ' walk.
            For Each elm As XmlElement In removeList
                elm.ParentNode.RemoveChild(elm)
            Next
            Return objDOM.OuterXml()
        End Function

        ''' <summary>
        ''' Builds a client-side "printing" object from print settings XML and registers it as a
        ''' script block under the key "setPrint". Each child of the document element's first child
        ''' is one sheet, keyed by its "sh" attribute, with header, footer, portrait and four
        ''' margins. Empty input, or a document element without children, registers nothing.
        ''' </summary>
        Public Shared Sub setPrintProp(ByRef page As Page, ByVal s As String)
            Dim objDOM As New XmlDocument
            If s.Length = 0 Then Exit Sub
            objDOM.LoadXml(s)
            Dim margins() As String = {"leftMargin", "topMargin", "rightMargin", "bottomMargin"}
            If objDOM.DocumentElement.ChildNodes.Count = 0 Then Exit Sub
            Dim arrP As New Hashtable
            ' Each sheet element needs a distinct "sh" value, since Hashtable.Add throws on a
            ' duplicate key.
            For Each elm As XmlElement In objDOM.DocumentElement.FirstChild.ChildNodes
                Dim tmp As New Hashtable
                Dim tmpE As XmlElement
                tmpE = elm.SelectSingleNode("Prop[@PropName='WebPageHeader']")
                If Not tmpE Is Nothing Then
                    s = tmpE.GetAttribute("PropValue1")
                Else
                    s = ""
                End If
                tmp.Add("header", s)
                tmpE = elm.SelectSingleNode("Prop[@PropName='WebPageFooter']")
                If Not tmpE Is Nothing Then
                    s = tmpE.GetAttribute("PropValue1")
                Else
                    s = ""
                End If
                tmp.Add("footer", s)
                tmpE = elm.SelectSingleNode("Prop[@PropName='Orientation']")
                If Not tmpE Is Nothing Then
                    s = tmpE.GetAttribute("PropValue1")
                Else
                    s = ""
                End If
                ' Portrait is True only when Orientation's PropValue1 is exactly "1"; a missing
                ' Orientation prop gives False.
                tmp.Add("portrait", IIf(s = "1", True, False))
                tmpE = elm.SelectSingleNode("Prop[@PropName='Margin']")
                If Not tmpE Is Nothing Then
                    s = tmpE.GetAttribute("PropValue1")
                    ' The Margin value holds four "|"-separated point values in left, top, right,
                    ' bottom order, matching the margins array, and each becomes centimetres. A
                    ' sheet without a Margin prop gets no margin keys at all.
                    Dim arrTmp() As String = s.Split("|")
                    For j As Integer = 0 To 3
                        tmp.Add(margins(j), PointsToCentimeters(arrTmp(j)))
                    Next
                End If
                arrP.Add(elm.GetAttribute("sh").ToString(), tmp)
            Next
            Dim script As New System.Text.StringBuilder
            script.Append("<script type='text/javascript' language='javascript'>")
            script.Append("printing=eval(""(" & JsonTools.toJson(arrP, True) & ")"");")
            script.Append("</script>")

            ' The block is registered with the page's own type and the key "setPrint", the same
            ' key name setPrintSet1 checks before emitting its script.
            page.ClientScript.RegisterClientScriptBlock(page.GetType(), "setPrint", script.ToString())

        End Sub

        ''' <summary>
        ''' Converts printer points to centimetres rounded to one decimal, at 0.035 cm per point; 72
        ''' points gives 2.52, rounded to 2.5. The string margins from setPrintProp are converted to
        ''' Double at the call.
        ''' </summary>
        Private Shared Function PointsToCentimeters(ByVal v As Double) As Double
            If IsNumeric(v) Then Return Math.Round(v * 0.035, 1)
        End Function

        ''' <summary>
        ''' Emits a startup script that overwrites fields of the client "printing" object from
        ''' attributes of node: head and foot as quoted strings, way 0 for portrait, and l, r, t, b
        ''' margins inserted as raw script text. Nothing is emitted when node is Nothing, lacks
        ''' "set", or has set = 0.
        ''' </summary>
        Public Shared Sub setPrintSet1(ByRef page As Page, ByVal node As XmlElement)
            If node Is Nothing Then Exit Sub
            If node.Attributes.GetNamedItem("set") Is Nothing Then
                Exit Sub
            End If
            ' "set", and "way" below, are converted with CDbl, so they must hold numeric text; any
            ' non-zero way means landscape.
            If CDbl(node.GetAttribute("set")) = 0 Then Exit Sub
            Dim script As New System.Text.StringBuilder
            With script
                .Append("<script type='text/javascript' language='javascript'>" & vbNewLine)
                .Append("printing.header = """ & node.GetAttribute("head") & """;" & vbNewLine)
                .Append("printing.footer = """ & node.GetAttribute("foot") & """;" & vbNewLine)
                If CDbl(node.GetAttribute("way")) = 0 Then
                    .Append("printing.portrait = true;" & vbNewLine)
                Else
                    .Append("printing.portrait = false;" & vbNewLine)
                End If
                .Append("printing.leftMargin = " & node.GetAttribute("l") & ";" & vbNewLine)
                .Append("printing.rightMargin = " & node.GetAttribute("r") & ";" & vbNewLine)
                .Append("printing.topMargin = " & node.GetAttribute("t") & ";" & vbNewLine)
                .Append("printing.bottomMargin = " & node.GetAttribute("b") & ";" & vbNewLine)
                .Append(vbNewLine & "<")
                .Append("/script>" & vbNewLine)
            End With
            Dim script2 As String = script.ToString()
            ' The key-only overload of IsClientScriptBlockRegistered is used, and the script goes
            ' in as a startup script only when that check finds no "setPrint" block.
            If Not page.ClientScript.IsClientScriptBlockRegistered("setPrint") Then
                page.ClientScript.RegisterStartupScript(page.GetType(), "setPrint", script2)
            End If
        End Sub

        ''' <summary>
        ''' Builds the text of a version message: the title, the version read by
        ''' EsWebCore.GetReg("version"), a fixed product line and the licence count thisConn.un,
        ''' with blank lines between the parts.
        ''' </summary>
        Public Shared Function ShowVersionInfo(ByVal thisConn As connInfo, ByVal mRm As ResourceManager, ByVal title As String) As String
            '2008-4-7  ES2007-xj6 add
            Dim strMsg As String = String.Empty

            Dim strVersion As String

            strVersion = EsWebCore.GetReg("version")

            Dim strProductType As String = String.Empty
            strProductType = "ES2019'"
            strMsg = title & vbNewLine & vbNewLine
            strMsg &= "Version：" & strVersion & vbNewLine & vbNewLine
            strMsg &= strProductType & vbNewLine
            ' -1 is shown as "Unlimited"; any other value of thisConn.un is printed as it is.
            strMsg &= "License：" & IIf(thisConn.un = -1, "Unlimited", thisConn.un)

            Return strMsg

        End Function

        ''ES2007-xj21 [保存表单分组筛选信息]
        Public Shared Sub SaveGrpFilterToSession(ByVal myPage As Page, ByVal request As HttpRequest)
            ' A referrer whose path contains "left_begin" after index 0 empties
            ' Session("grpFilter"); a request without a referrer leaves it as it was.
            If Not request.UrlReferrer Is Nothing Then
                If Not request.UrlReferrer.LocalPath Is Nothing Then
                    If request.UrlReferrer.LocalPath.IndexOf("left_begin") > 0 Then
                        myPage.Session("grpFilter") = ""
                    End If
                End If
            End If
            ' A new filter is stored only when both fldId and fldV are present and non-empty;
            ' otherwise any earlier filter stays. Because the referrer reset runs first, a request
            ' from left_begin that carries both parameters ends with the new filter.
            If Not request.QueryString("fldId") Is Nothing Then
                Dim fldIds As String = request.QueryString("fldId")
                If Not fldIds Is Nothing AndAlso fldIds.Length > 0 Then
                    Dim fldVs As String = request.QueryString("fldV")
                    If Not fldVs Is Nothing AndAlso fldVs.Length > 0 Then
                        myPage.Session("grpFilter") = makeGrpFilter(fldIds, fldVs, False)
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Pairs field ids with values, both "_$"-separated, into "&lt;conds&gt;" holding one
        ''' "&lt;cond f op='=' v&gt;" per pair, and returns "" when either list is empty. Example:
        ''' "a_$b_$" with "1_$2_$" splits into three parts each, upper bound 2, and yields
        ''' conditions a=1 and b=2; the trailing "_$" supplies the extra empty part.
        ''' </summary>
        Private Shared Function makeGrpFilter(ByVal fldIds As String, ByVal fldVs As String, Optional ByVal isView As Boolean = False) As String
            If fldIds Is Nothing OrElse fldIds.Length = 0 Then Return ""
            If fldVs Is Nothing OrElse fldVs.Length = 0 Then Return ""

            Dim arrId, arrV As Object
            Dim xmlD As New XmlDocument
            Dim i As Integer, fldId, fldV As String
            Dim xe1 As XmlElement, xeConds As XmlElement

            arrId = Split(fldIds, "_$")
            arrV = Split(fldVs, "_$")
            i = UBound(arrId)
            ' i is the smaller of the two upper bounds, so ids or values beyond the shorter list
            ' are ignored; i = 0 returns "".
            If i > UBound(arrV) Then i = UBound(arrV)
            If i = 0 Then Return ""

            xeConds = xmlD.CreateElement("conds")
            For j As Integer = 0 To i - 1
                fldId = arrId(j) : fldV = arrV(j)
                xe1 = xmlD.CreateElement("cond") : xeConds.AppendChild(xe1)
                With xe1
                    .SetAttribute("f", fldId) : .SetAttribute("op", "=")
                    .SetAttribute("v", fldV)
                End With
            Next
            Return xeConds.OuterXml()
        End Function

        ''' <summary>
        ''' Loads the grid style through DataGridStyleRepo on the connection's m_stateForEsCore3 and
        ''' stores it in Session("GridStyleStructure") as an inc.styleInfo, replacing empty or zero
        ''' settings with defaults. On a repository error, the error is shown through errWindow and
        ''' the session keeps its old value. DataStyleSet and SetGridWrapOrNo take a structure of
        ''' this type.
        ''' </summary>
        Public Shared Sub ReturnStr(ByRef thisconn As connInfo, ByRef page As Page)
            Dim pageGridStyle As New inc.styleInfo
            Dim myStyle As New DataGridStyle
            Dim myStyleRepo As New DataGridStyleRepo

            myStyleRepo.Connect(thisconn.m_stateForEsCore3, "", "")
            myStyle = myStyleRepo.ReturnValue()

            If myStyleRepo.ErrNumber <> 0 Then
                errWindow.errDebug(page, myStyleRepo.ErrNumber, myStyleRepo.ErrDescription, True)
                Exit Sub
            End If
            With myStyle
                ' Defaults when unset: header background "#c9d7e4", black text, font from resource
                ' S00572, size 12, height 24; items white with black text, alternating "white" and
                ' "#E1E8EF", hover "#E1E8EF", 20 rows per page.
                pageGridStyle.thBgColor = IIf(.TitBackColor = "", "#c9d7e4", .TitBackColor)
                pageGridStyle.thbgFontColor = IIf(.TitFontColor = "", "#000000", .TitFontColor)
                pageGridStyle.thbgFontName = IIf(.TitFontName = Nothing, Global.ESWeb10.Resources.res.S00572, .TitFontName)
                pageGridStyle.thbgFontSize = IIf(.TitFontSize = 0, 12, .TitFontSize)

                pageGridStyle.theight = IIf(.TitHeight = 0, 24, .TitHeight)

                ' IIf yields 0 for False and the Boolean True otherwise; DataStyleSet tests these
                ' flags only against 0, so True acts as "on".
                pageGridStyle.setBold = IIf(.TitBold = False, 0, .TitBold)
                pageGridStyle.setItalic = IIf(.TitItalic = False, 0, .TitItalic)
                pageGridStyle.setOverline = IIf(.TitOverLine = False, 0, .TitOverLine)
                pageGridStyle.setUnderline = IIf(.TitUnderLine = False, 0, .TitUnderLine)
                pageGridStyle.setStrikeout = IIf(.TitStrikeout = False, 0, .TitStrikeout)

                pageGridStyle.setClrj = IIf(.TitClrj = 0, 0, .TitClrj)

                pageGridStyle.HbgColor = IIf(.CInBackColor = "", "#ffffff", .CInBackColor)
                pageGridStyle.HbgFontColor = IIf(.CInFontColor = "", "#000000", .CInFontColor)
                pageGridStyle.HbgFontName = IIf(.CInFontName = "", Global.ESWeb10.Resources.res.S00572, .CInFontName)
                pageGridStyle.HbgFontSize = IIf(.CInFontSize = 0, 12, .CInFontSize)

                pageGridStyle.Htheight = IIf(.CInHeight = 0, 24, .CInHeight)

                pageGridStyle.setHBold = IIf(.CInBold = False, 0, .CInBold)
                pageGridStyle.setHItalic = IIf(.CInItalic = False, 0, .CInItalic)
                pageGridStyle.setHOverline = IIf(.CInOverline = False, 0, .CInOverline)
                pageGridStyle.setHUnderline = IIf(.CInUnderline = False, 0, .CInUnderline)
                pageGridStyle.setHStrikeout = IIf(.CInStrikeout = False, 0, .CInStrikeout)
                pageGridStyle.setHClrj = IIf(.CInClrj = 0, 0, .CInClrj)
                pageGridStyle.setHWeight = IIf(.CInWidthFlag = 0, 0, .CInWidthFlag)
                pageGridStyle.thselBgColor = IIf(.CInSelect = "", "#c9d7e4", .CInSelect)
                pageGridStyle.thoverColor = IIf(.CInOver = "", "#E1E8EF", .CInOver)
                ' thoutColor takes CInBackColor like HbgColor, but when that is empty it falls
                ' back to "#FFF5D7" instead of "#ffffff".
                pageGridStyle.thoutColor = IIf(.CInBackColor = "", "#FFF5D7", .CInBackColor)
                pageGridStyle.turnColor1 = IIf(.CInTurnOne = "", "white", .CInTurnOne)     '#ffffff
                pageGridStyle.turnColor2 = IIf(.CInTurnTwo = "", "#E1E8EF", .CInTurnTwo)
                pageGridStyle.turnflag = IIf(.CInStyleFlag = 0, 0, .CInStyleFlag)
                ' pageSize gets the string "20" as its default and the numeric CInRowNum
                ' otherwise.
                pageGridStyle.pageSize = IIf(.CInRowNum = 0, "20", .CInRowNum)
            End With
            page.Session("GridStyleStructure") = pageGridStyle
        End Sub


        ''' <summary>
        ''' Validates a "|"-separated IP list, trimming each entry. Every invalid entry is appended
        ''' to errList after any text already there, joined by " , ", and the result is False if any
        ''' entry fails. Valid entries add nothing.
        ''' </summary>
        Public Shared Function checkIPList(ByVal ipList As String, ByRef errList As String) As Boolean
            Dim arrIps As String() = Split(ipList, "|")
            Dim isValid As Boolean = True
            Dim ipAddr As String
            For i As Integer = 0 To UBound(arrIps)
                ipAddr = arrIps(i).Trim()
                If Not checkIpPatternValid(ipAddr) Then
                    isValid = False
                    If errList = "" Then
                        errList = ipAddr
                    Else
                        errList &= " , " & ipAddr
                    End If
                End If
            Next
            Return isValid
        End Function

        ''' <summary>
        ''' An address needs exactly four dot-separated parts; only the last part may use the
        ''' wildcard or range forms, and the first bad part ends the check with False.
        ''' </summary>
        Private Shared Function checkIpPatternValid(ByVal ipAddr As String) As Boolean
            Dim arrParts As String() = Split(ipAddr, ".")
            Dim partM As Integer = UBound(arrParts), isValid As Boolean
            Dim partStr As String
            If partM <> 3 Then Return False
            isValid = True
            For i As Integer = 0 To partM
                partStr = arrParts(i)
                If Not checkIpPart(partStr, (i = partM)) Then Return False
            Next
            Return isValid
        End Function

        ''' <summary>
        ''' A part is valid when it is numeric, at most three characters after trimming, and between
        ''' 0 and 255. The last part may also be "*" or a range "low-high" with both ends in 0..255
        ''' and low strictly below high: "10-20" passes, "20-10" and "5-5" fail.
        ''' </summary>
        Private Shared Function checkIpPart(ByVal ipPart As String, Optional ByVal lastPart As Boolean = False) As Boolean
            Dim tempPart As String = ipPart.Trim()
            Dim isValid As Boolean = False
            If IsNumeric(tempPart) AndAlso Len(tempPart) <= 3 AndAlso (CInt(tempPart) >= 0 And CInt(tempPart) <= 255) Then isValid = True
            If Not lastPart Then Return isValid

            ' "*" is accepted only in the last part, so "a.b.c.*" is a valid pattern while a
            ' wildcard in an earlier part is rejected.
            If tempPart = "*" Then isValid = True : Return isValid
            Dim arrPart As String() = Split(tempPart, "-")
            If UBound(arrPart) <> 1 Then Return isValid
            Dim patr1 As String = arrPart(0), part2 As String = arrPart(1)
            If Not IsNumeric(patr1) Or Len(patr1) > 3 Or Not IsNumeric(part2) Or Len(part2) > 3 Then Return isValid
            Dim part1I As Integer = CInt(patr1), par2I As Integer = CInt(part2)
            If Not (part1I >= 0 And part1I <= 255 And par2I >= 0 And par2I <= 255 And part1I < par2I) Then Return isValid
            isValid = True
            Return isValid
        End Function

        ''' <summary>
        ''' Rebuilds an HTML fragment, emitting as markup only tags in arrMark with attributes that
        ''' pass isAllowedAttr; everything else appears as escaped text. The input must parse as XML
        ''' with a single root, and the root's own tag is dropped. Example:
        ''' "&lt;div&gt;&lt;b&gt;x&lt;/b&gt;&lt;script&gt;y&lt;/script&gt;&lt;/div&gt;" gives
        ''' "&lt;b&gt;x&lt;/b&gt;&amp;lt;script&amp;gt;y&amp;lt;/script&amp;gt;".
        ''' </summary>
        Public Shared Function checkHtmlContent(ByVal hContent As String) As Object
            Dim objDom As New XmlDocument()
            ' With no resolver, the parser does not load external DTDs or entities named in the
            ' input.
            objDom.XmlResolver = Nothing
            Try
                objDom.LoadXml(hContent)
                Dim root = objDom.DocumentElement
                Dim retStr As String = String.Empty
                getNodeStr(root, arrMark, retStr)
                Return retStr
            Catch ex As Exception
                ' Input that is not well-formed XML, such as text with an unclosed "<br>", is
                ' returned with every "<" and ">" turned into entities, so none of it remains
                ' markup.
                Return hContent.Replace("<", "&lt;").Replace(">", "&gt;")
            End Try
        End Function

        ''' <summary>
        ''' Walks the children depth-first, appending to retStr. Whitelisted elements are rewritten
        ''' with explicit open and close tags, so "&lt;br/&gt;" comes out as
        ''' "&lt;br&gt;&lt;/br&gt;"; other elements are written as their whole escaped markup,
        ''' children included. Text is HTML-encoded, and comments, CDATA and other node kinds are
        ''' dropped.
        ''' </summary>
        Private Shared Sub getNodeStr(ByVal node As System.Xml.XmlNode, ByVal arrMark As System.Collections.ArrayList, Optional ByRef retStr As String = "")
            For Each nd As XmlNode In node.ChildNodes
                If nd.NodeType = XmlNodeType.Element Then
                    Dim isSafe As Boolean = False
                    If arrMark.IndexOf(nd.Name) <> -1 Then isSafe = True
                    If isSafe Then
                        retStr &= "<" & nd.Name
                        '带属性
                        For Each attr As XmlAttribute In nd.Attributes
                            If isAllowedAttr(attr) Then
                                retStr &= " " & attr.Name & "=""" & System.Web.HttpUtility.HtmlAttributeEncode(attr.Value) & """"
                            End If
                        Next
                        retStr &= ">"
                        ' Children are written before the closing tag, which preserves the nesting
                        ' of kept elements.
                        If nd.HasChildNodes Then Call getNodeStr(nd, arrMark, retStr)
                        retStr &= "</" & nd.Name & ">"
                    Else
                        ' Only "<" and ">" are replaced here; text and attribute values inside
                        ' keep the escaping that OuterXml gave them.
                        retStr &= nd.OuterXml.Replace("<", "&lt;").Replace(">", "&gt;")
                    End If
                ElseIf nd.NodeType = XmlNodeType.Text Then
                    ' InnerText is the decoded text, so HtmlEncode restores entities: a node read
                    ' from "a&lt;b" holds "a<b" and is written back as "a&lt;b".
                    retStr &= System.Web.HttpUtility.HtmlEncode(nd.InnerText)
                End If

            Next
        End Sub

        ''' <summary>
        ''' Rejects any attribute whose name starts with "on", so "onclick" fails and so does a name
        ''' like "one". The value is checked after removing whitespace and control characters and
        ''' lowering case, so "Java Script:" is caught as "javascript:". For style, "expression(" is
        ''' also rejected; every other attribute passes.
        ''' </summary>
        Private Shared Function isAllowedAttr(ByVal attr As XmlAttribute) As Boolean
            Dim attrName As String = attr.Name.ToLowerInvariant()
            If attrName.StartsWith("on") Then Return False
            Dim sb As New System.Text.StringBuilder
            For Each ch As Char In attr.Value
                If Not Char.IsWhiteSpace(ch) AndAlso Not Char.IsControl(ch) Then sb.Append(Char.ToLowerInvariant(ch))
            Next
            Dim v As String = sb.ToString()
            If v.Contains("javascript:") OrElse v.Contains("vbscript:") Then Return False
            If attrName = "style" AndAlso v.Contains("expression(") Then Return False
            Return True
        End Function

        ''ES2007-xj25 Debug 2008-05-09 
        Public Shared Function getComFilter(ByRef thisconn As connInfo, ByRef page As Page) As String
            ' Returns the date range used for "wi.comDate" conditions as "from,to", "" for no date
            ' filter, or "no" when the user option ShowDoneWi is No. A non-empty
            ' Session("DoWiCond") overrides the option: "all" means no filter, and "from,to" gives
            ' explicit dates, with the upper one extended to 23:59:59.
            Dim arrDay As Object
            Dim dCom1 As String
            Dim dTmp As String
            Dim dCom2 As String
            Dim dateUnit As String = ""
            Dim userOption As CESType_UserOption = thisconn.m_oUserOption

            ' In VB a Nothing object compares equal to "", so a session without the key also takes
            ' this branch.
            If page.Session("DoWiCond") = "" Then
                If userOption.ShowDoneWi = CESEnum_ShowDoneWi.No Then
                    Return "no"
                ElseIf userOption.ShowDoneWi = CESEnum_ShowDoneWi.All Then
                    Return ""
                End If
                ' The unit maps to the DateAdd interval codes "yyyy", "m", "ww" and "d".
                Select Case userOption.WiDateUnit
                    Case CESEnum_TimeUnit.Year
                        dateUnit = "yyyy"
                    Case CESEnum_TimeUnit.Month
                        dateUnit = "m"
                    Case CESEnum_TimeUnit.Week
                        dateUnit = "ww"
                    Case CESEnum_TimeUnit.Day
                        dateUnit = "d"
                End Select
                dCom2 = CStr(Now)
                ' The start is today minus WiDateNum units plus one day, and the end is the
                ' current time. Example: unit Day and WiDateNum 7 give a start six days before
                ' today, covering today and the six days before it.
                dCom1 = DateAdd("d", 1, DateAdd(dateUnit, -1 * userOption.WiDateNum, Today))  ''得到完成期限
            Else
                ' "all" turns off the date filter even though the session value is not empty.
                If page.Session("DoWiCond") = "all" Then Return ""
                arrDay = Split(page.Session("DoWiCond"), ",")
                ' An empty part leaves that bound as Nothing, which concatenates as "", so ",to"
                ' or "from," is returned; getComFilterXml then skips the empty bound.
                If arrDay(0) <> "" Then
                    dCom1 = arrDay(0)
                End If
                If arrDay(1) <> "" Then
                    dCom2 = arrDay(1) & " 23:59:59"
                End If
            End If
            Return dCom1 & "," & dCom2
        End Function


        ''' <summary>
        ''' Merges the date range from getComFilter with the group filter in Session("grpFilter")
        ''' into one "&lt;conds&gt;" XML. With no date filter the group filter comes back unchanged,
        ''' and "no" is passed through. Otherwise "wi.comDate" conditions with "&gt;=" and "&lt;="
        ''' are appended to the existing conditions, or to a new root, and "" is returned if no
        ''' condition results.
        ''' </summary>
        Public Shared Function getComFilterXml(ByRef thisconn As connInfo, ByRef page As Page) As String
            Dim arrDay As Object
            Dim dCom1 As String
            Dim dCom2 As String
            Dim strCom As String
            Dim xmlDom As New XmlDocument
            Dim xeConds As XmlElement
            Dim xe1, xe2 As XmlElement


            strCom = getComFilter(thisconn, page)
            If strCom = "" Then
                ' The session object is returned as it is, which is Nothing if no group filter was
                ' ever stored.
                Return page.Session("grpFilter")
            ElseIf strCom = "no" Then
                Return "no"
            Else
                arrDay = Split(strCom, ",")
                dCom1 = arrDay(0)
                dCom2 = arrDay(1)
                ' Nothing also compares equal to "" here, so a missing group filter starts a new
                ' root.
                If page.Session("grpFilter") = "" Then
                    xeConds = xmlDom.CreateElement("conds")
                Else
                    ' A stored group filter is parsed as a whole document, such as the "<conds>"
                    ' makeGrpFilter produces, and the date conditions go under its root.
                    xmlDom.LoadXml(page.Session("grpFilter"))
                    xeConds = xmlDom.DocumentElement
                End If
                If dCom1 <> "" Then
                    xe1 = xmlDom.CreateElement("cond") : xeConds.AppendChild(xe1)
                    With xe1
                        .SetAttribute("f", "wi.comDate") : .SetAttribute("op", ">=")
                        .SetAttribute("v", dCom1)
                    End With
                End If
                If dCom2 <> "" Then
                    xe2 = xmlDom.CreateElement("cond") : xeConds.AppendChild(xe2)
                    With xe2
                        .SetAttribute("f", "wi.comDate") : .SetAttribute("op", "<=")
                        .SetAttribute("v", dCom2)
                    End With
                End If
                If xeConds.HasChildNodes Then
                    Return xeConds.OuterXml()
                Else
                    Return ""
                End If
            End If
        End Function
        ''' <summary>
        ''' True when the value is numeric and whole within Long range: "3" and "3.0" pass, "2.5"
        ''' fails because CLng rounds it to 2, and an overflow in CLng is caught and gives False.
        ''' </summary>
        Public Shared Function IsLong(ByVal Expression As Object) As Boolean
            Try
                If Not IsNumeric(Expression) Then Return False
                Return CDbl(Expression) = CLng(Expression)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' True only for plain digits-dot-digits text after trimming, per the shared pattern:
        ''' "12.50" passes, while "12", "1e3", "-1.5" and "1,234.5" fail even though IsNumeric
        ''' accepts them.
        ''' </summary>
        Public Shared Function IsDecimal(ByVal Expression As Object) As Boolean
            If Not IsNumeric(Expression) Then Return False
            Dim strValue As String = Trim(CStr(Expression))
            Return regex.IsMatch(strValue)
        End Function


        ''' <summary>
        ''' Calls a remote method and returns the response document as XML text. protocols is
        ''' matched to "post", "get" or "soap" without regard to case; any other value returns the
        ''' OuterXml of an empty document, "". params supplies name/value pairs sent as form fields,
        ''' a query string or SOAP elements.
        ''' </summary>
        Public Shared Function InvokeWebServices(ByVal url As String, ByVal methodName As String, ByVal protocols As String, ByVal params As Hashtable) As String
            Dim retStr As String = String.Empty
            Dim objXml As New XmlDocument
            If protocols.ToLower = "post" Then
                'post方式
                objXml = QueryPostWebService(url, methodName, params)
            ElseIf protocols.ToLower = "get" Then
                'get方式
                objXml = QueryGetWebService(url, methodName, params)
            ElseIf protocols.ToLower = "soap" Then
                'soap方式
                objXml = QuerySoapWebService(url, methodName, params)
            End If

            retStr = objXml.OuterXml

            Return retStr
        End Function

        'POST方式调用WebService
        Private Shared Function QueryPostWebService(ByVal URL As String, ByVal MethodName As String, ByVal Pars As Hashtable)

            ' POST form: the parameters become a UTF-8 "name=value&..." body, and ReadXmlResponse
            ' parses the reply.
            Dim objRequest As System.Net.HttpWebRequest
            Dim objResponse As System.Net.WebResponse
            Dim objReader As StreamReader
            Dim objXmlDoc As XmlDocument

            Dim buffer As Byte()

            ' The method name is appended as a path segment: url "svc.asmx" and method "Add"
            ' request "svc.asmx/Add".
            objRequest = System.Net.WebRequest.Create(URL & "/" & MethodName)
            'Post请求方式
            objRequest.Method = "POST"
            '内容类型
            objRequest.ContentType = "application/x-www-form-urlencoded"
            '设置请求
            SetWebRequest(objRequest)
            '将URL编码后的字符串转化为字节
            buffer = EncodePars(Pars)
            '写入请求
            WriteRequestData(objRequest, buffer)
            '获取响应内容
            Return ReadXmlResponse(objRequest.GetResponse())
        End Function

        'Get方式调用WebService
        Private Shared Function QueryGetWebService(ByVal URL As String, ByVal MethodName As String, ByVal Pars As Hashtable)

            ' GET form: the parameters go into the query string after "?", and no body is written.
            Dim objRequest As System.Net.HttpWebRequest
            Dim objResponse As System.Net.WebResponse
            Dim objReader As StreamReader
            Dim objXmlDoc As XmlDocument
            Dim buffer As Byte()
            '创建请求
            objRequest = System.Net.WebRequest.Create(URL & "/" & MethodName & "?" & ParsToString(Pars))
            'Get请求方式
            objRequest.Method = "GET"
            '内容类型
            objRequest.ContentType = "application/x-ww-form-urlencoded"
            '设置请求
            SetWebRequest(objRequest)
            '获取XML响应
            Return ReadXmlResponse(objRequest.GetResponse())

        End Function
        'SOAP方式调用WebService
        Private Shared Function QuerySoapWebService(ByVal URL As String, ByVal MethodName As String, ByVal Pars As Hashtable) As XmlDocument
            ' The namespace for this URL comes from the shared cache, or from the service's WSDL
            ' on the first call for that URL; the four-argument overload stores it.
            If _xmlNamespaces.ContainsKey(URL) Then
                Return QuerySoapWebService(URL, MethodName, Pars, _xmlNamespaces(URL).ToString())
            Else
                Return QuerySoapWebService(URL, MethodName, Pars, GetNamespace(URL))
            End If
        End Function
        Private Shared Function QuerySoapWebService(ByVal URL As String, ByVal MethodName As String, ByVal Pars As Hashtable, ByVal XmlNs As String) As XmlDocument
            ' The cache is keyed by the exact URL string, so a service reached through a
            ' differently spelled URL fetches its WSDL again.
            _xmlNamespaces(URL) = XmlNs

            Dim objXmlSend As XmlDocument
            Dim objXmlReceive As XmlDocument
            Dim objXmlNamespaceMgr As XmlNamespaceManager
            Dim objXmlNamespace As String

            Dim buffer As Byte()

            ' SOAP call: POST to the service URL itself with a text/xml body and a SOAPAction
            ' header of namespace plus method name, adding "/" between them only when the
            ' namespace does not end with one; namespace "ns" and method "Add" give "ns/Add".
            Dim objRequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create(URL)

            'Post请求方式
            objRequest.Method = "POST"
            '内容类型
            objRequest.ContentType = "text/xml;charset=utf-8"
            '添加soap头
            objRequest.Headers.Add("SOAPAction", """" & XmlNs & IIf(XmlNs.EndsWith("/"), "", "/") & MethodName & """")
            '设置请求
            SetWebRequest(objRequest)
            ' The request body is the full envelope built by EncodePrasToSoap, written through
            ' WriteRequestData.
            buffer = EncodePrasToSoap(Pars, XmlNs, MethodName)
            '写入请求
            WriteRequestData(objRequest, buffer)
            '读取响应

            '声明xmlReceive
            objXmlReceive = New XmlDocument

            objXmlSend = New XmlDocument
            ' A failure in GetResponse is caught here, and objXmlSend stays an empty document.
            Try
                Dim reslt As System.Net.WebResponse = objRequest.GetResponse()
                objXmlSend = ReadXmlResponse(reslt)
            Catch ex As Exception
                Dim str As Object = ex.Message
            End Try

            objXmlNamespaceMgr = New XmlNamespaceManager(objXmlSend.NameTable)
            objXmlNamespaceMgr.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
            ' The result is the text of the first grandchild of soap:Body, the first child of the
            ' response wrapper element, and that text is parsed as XML markup. Example: a result
            ' text "<a>1</a>" yields "<root><a>1</a></root>"; a plain result "5" yields
            ' "<root>5</root>".
            objXmlNamespace = objXmlSend.SelectSingleNode("//soap:Body/*/*", objXmlNamespaceMgr).InnerText

            ' Wrapping in <root> lets a result with several top-level elements, or plain text,
            ' load as one document; AddDelaration then puts an XML declaration in front.
            objXmlReceive.LoadXml("<root>" & objXmlNamespace & "</root>")
            AddDelaration(objXmlReceive)


            Return objXmlReceive
        End Function
        '设置HttpWebRequest的基本信息
        Private Shared Sub SetWebRequest(ByVal request As System.Net.HttpWebRequest)
            ' The POST, GET, SOAP and WSDL requests all pass through here, so each one runs under
            ' the process's default credentials with a 6000 ms timeout.
            request.Credentials = System.Net.CredentialCache.DefaultCredentials
            request.Timeout = 6000
        End Sub


        Private Shared Function EncodePars(ByVal Pars As Hashtable) As Byte()
            Return System.Text.Encoding.UTF8.GetBytes(ParsToString(Pars))
        End Function


        '将HastTable类型的参数列表转换为请求字符串
        Private Shared Function ParsToString(ByVal pars As Hashtable) As String
            ' Builds URL-encoded "key=value" pairs joined by "&". The order follows Hashtable
            ' enumeration, which is not guaranteed to match insertion order. Keys must be strings,
            ' and each value is sent as its ToString().
            Dim value As String
            Dim buffer As System.Text.StringBuilder = New System.Text.StringBuilder
            For Each value In pars.Keys
                If (buffer.Length > 0) Then
                    buffer.Append("&")
                End If
                buffer.Append((System.Web.HttpUtility.UrlEncode(value) & ("=" & System.Web.HttpUtility.UrlEncode(pars.Item(value).ToString))))
            Next
            Return buffer.ToString
        End Function

        '将POST请求数据写入请求
        Private Shared Sub WriteRequestData(ByVal request As System.Net.HttpWebRequest, ByVal data As Byte())

            '设置数据长度
            request.ContentLength = data.Length
            '获取数据写入流
            Dim writer As System.IO.Stream = request.GetRequestStream
            '写入
            writer.Write(data, 0, data.Length)
            '关闭
            writer.Close()
        End Sub

        '取xml返回的结果
        Private Shared Function ReadXmlResponse(ByVal response As System.Net.WebResponse)

            ' Reads the whole body as UTF-8 and parses it; with XmlResolver = Nothing the parser
            ' fetches no external DTDs or entities. A body that is not XML makes LoadXml throw.
            Dim objReader As StreamReader
            Dim objResponseStr As String
            Dim objXmlReceive As XmlDocument


            objReader = New StreamReader(response.GetResponseStream, System.Text.Encoding.UTF8)
            objResponseStr = objReader.ReadToEnd()
            objReader.Close()

            '声明xmlReceive
            objXmlReceive = New XmlDocument
            objXmlReceive.XmlResolver = Nothing

            objXmlReceive.LoadXml(objResponseStr)
            Return objXmlReceive

        End Function


        '获取命名空间
        Private Shared Function GetNamespace(ByVal URL As String) As String

            ' Requests "URL?WSDL" and returns the first targetNamespace attribute found, in
            ' document order, anywhere in the description.
            Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.Create((URL & "?WSDL"))
            SetWebRequest(request)
            Dim reader As StreamReader = New StreamReader(request.GetResponse.GetResponseStream, System.Text.Encoding.UTF8)

            Dim wsdl As XmlDocument = New XmlDocument
            wsdl.XmlResolver = Nothing
            wsdl.LoadXml(reader.ReadToEnd)

            reader.Close()

            Return wsdl.SelectSingleNode("//@targetNamespace").Value
        End Function


        '将参数列表转换为包含在SOAP中的参数列表
        Private Shared Function EncodePrasToSoap(ByVal Pars As Hashtable, ByVal XmlNs As String, ByVal MethodName As String)

            ' Builds the SOAP envelope: an XML declaration, soap:Envelope declaring the xsi, xsd
            ' and soap prefixes, a soap:Body, and one element named after the method that carries
            ' the service namespace as an xmlns attribute and has one child per parameter. Returns
            ' the envelope as UTF-8 bytes.
            Dim key As String
            Dim doc As XmlDocument = New XmlDocument
            doc.LoadXml("<soap:Envelope xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:xsd='http://www.w3.org/2001/XMLSchema' xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'></soap:Envelope>")
            AddDelaration(doc)
            Dim body As XmlElement = doc.CreateElement("soap", "Body", "http://schemas.xmlsoap.org/soap/envelope/")
            Dim method As XmlElement = doc.CreateElement(MethodName)
            method.SetAttribute("xmlns", XmlNs)
            Dim para As XmlElement
            For Each key In Pars.Keys
                para = doc.CreateElement(key)
                ' Each value is serialized by ObjectToSoapXml and inserted as inner markup, so a
                ' string "abc" becomes <key>abc</key> and an object with properties becomes nested
                ' elements.
                para.InnerXml = ObjectToSoapXml(Pars.Item(key))
                method.AppendChild(para)
            Next

            body.AppendChild(method)
            doc.DocumentElement.AppendChild(body)

            Return System.Text.Encoding.UTF8.GetBytes(doc.OuterXml)

        End Function

        '将对象obj序列化位SOAP中的Xml
        Private Shared Function ObjectToSoapXml(ByVal o As Object) As String

            ' Serializes the value with XmlSerializer for its runtime type and returns the root's
            ' inner markup, dropping the type wrapper: for the Integer 5 the serializer writes
            ' <int>5</int> and "5" is returned. The runtime type must be one XmlSerializer can
            ' handle.
            Dim xmlizer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(o.GetType)
            Dim ms As MemoryStream = New MemoryStream
            xmlizer.Serialize(ms, o)
            Dim doc As XmlDocument = New XmlDocument
            doc.LoadXml(System.Text.Encoding.UTF8.GetString(ms.ToArray))

            If Not doc.DocumentElement Is Nothing Then
                Return doc.DocumentElement.InnerXml
            Else
                Return o.ToString
            End If

        End Function

        '给XML加声明
        Private Shared Sub AddDelaration(ByVal doc As XmlDocument)
            ' The declaration is inserted before the root element, with version 1.0, encoding
            ' UTF-8 and no standalone attribute.
            Dim decl As XmlDeclaration = doc.CreateXmlDeclaration("1.0", "utf-8", String.Empty)
            doc.InsertBefore(decl, doc.DocumentElement)
        End Sub

        ''' <summary>
        ''' Applies a style structure such as ReturnStr stores to a DataGrid's header, item and
        ''' selected-item styles. Colours are names passed through Color.FromName. Every flag is
        ''' tested against 0, so any non-zero value turns its font effect on.
        ''' </summary>
        Public Shared Sub DataStyleSet(ByVal g As System.Web.UI.WebControls.DataGrid, ByVal thisstyle As inc.styleInfo)
            With g
                .SelectedItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.thselBgColor)
                .HeaderStyle.BackColor = System.Drawing.Color.FromName(thisstyle.thBgColor)
                .HeaderStyle.ForeColor = System.Drawing.Color.FromName(thisstyle.thbgFontColor)
                .HeaderStyle.Font.Name = thisstyle.thbgFontName
                If thisstyle.setBold = 0 Then
                    .HeaderStyle.Font.Bold = False
                Else
                    .HeaderStyle.Font.Bold = True
                End If
                If thisstyle.setItalic = 0 Then
                    .HeaderStyle.Font.Italic = False
                Else
                    .HeaderStyle.Font.Italic = True
                End If
                If thisstyle.setOverline = 0 Then
                    .HeaderStyle.Font.Overline = False
                Else
                    .HeaderStyle.Font.Overline = True
                End If
                ''ES2007-xj37 Modify 2008-05-20 
                If thisstyle.setUnderline <> 0 Then
                    .HeaderStyle.Font.Underline = True
                Else
                    ' With underline off, the header gets the CSS class "delUnderline" instead of
                    ' Underline = False, replacing any CssClass the header style had.
                    .HeaderStyle.CssClass = "delUnderline"
                End If
                If thisstyle.setStrikeout = 0 Then
                    .HeaderStyle.Font.Strikeout = False
                Else
                    .HeaderStyle.Font.Strikeout = True
                End If
                ' Unit.Parse reads the height as a unit string, so "24" becomes 24 pixels.
                .HeaderStyle.Height = Web.UI.WebControls.Unit.Parse(thisstyle.theight)

                ' The header is centred only when setClrj is exactly 1, while items are centred
                ' for any non-zero setHClrj.
                If thisstyle.setClrj = 1 Then
                    .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
                Else
                    .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
                End If

                .ItemStyle.BackColor = System.Drawing.Color.FromName(thisstyle.HbgColor)
                .ItemStyle.ForeColor = System.Drawing.Color.FromName(thisstyle.HbgFontColor)
                .ItemStyle.Font.Name = thisstyle.HbgFontName

                If thisstyle.setHBold = 0 Then
                    .ItemStyle.Font.Bold = False
                Else
                    .ItemStyle.Font.Bold = True
                End If
                If thisstyle.setHItalic = 0 Then
                    .ItemStyle.Font.Italic = False
                Else
                    .ItemStyle.Font.Italic = True
                End If
                If thisstyle.setHOverline = 0 Then
                    .ItemStyle.Font.Overline = False
                Else
                    .ItemStyle.Font.Overline = True
                End If
                If thisstyle.setHUnderline = 0 Then
                    .ItemStyle.Font.Underline = False
                Else
                    .ItemStyle.Font.Underline = True
                End If
                If thisstyle.setHStrikeout = 0 Then
                    .ItemStyle.Font.Strikeout = False
                Else
                    .ItemStyle.Font.Strikeout = True
                End If
                If thisstyle.setHClrj = 0 Then
                    .ItemStyle.HorizontalAlign = HorizontalAlign.Left
                Else
                    .ItemStyle.HorizontalAlign = HorizontalAlign.Center
                End If
                .ItemStyle.Height = Web.UI.WebControls.Unit.Parse(thisstyle.Htheight)

            End With
        End Sub

        ''ES2007-xj31 2008-05-26
        Public Shared Sub InitMaxCharCount(ByVal maxCharCount As Hashtable, ByVal id As String)
            ' Keys are stored in lower case, so IDs that differ only in case share one counter;
            ' the counter is set to 0 whether or not it existed.
            If maxCharCount.ContainsKey(id.ToLower) Then
                maxCharCount(id.ToLower) = 0
            Else
                maxCharCount.Add(id.ToLower, 0)
            End If
        End Sub
        ''' <summary>
        ''' Writes a "table-wrap" attribute on the grid's rendered table. It is "1", together with a
        ''' "wrap-font-size" attribute taken from the item font size, when setHWeight is "1", and
        ''' "0" otherwise.
        ''' </summary>
        Public Shared Sub SetGridWrapOrNo(ByVal g As System.Web.UI.WebControls.DataGrid, ByVal thisstyle As inc.styleInfo, ByVal maxCharCount As Integer)
            With g
                ' setHWeight comes from CInWidthFlag in ReturnStr and is compared here as the
                ' string "1".
                If thisstyle.setHWeight = "1" Then
                    '始终自动换行，将每行高度自适应（通过isWrap属性）处理
                    .Attributes.Add("table-wrap", "1")
                    .Attributes.Add("wrap-font-size", thisstyle.HbgFontSize)
                Else
                    .Attributes.Add("table-wrap", "0")
                End If
            End With
        End Sub

        ''' <summary>
        ''' Adds hover colouring only to Item, AlternatingItem and SelectedItem rows; header,
        ''' footer, pager, edit and separator rows get no handlers.
        ''' </summary>
        Public Shared Sub SetGridBgColorOnMouseover(ByVal r As System.Web.UI.WebControls.DataGridItem, ByVal selBgColor As String, ByVal mouseOverColor As String, ByVal mouseOutColor As String)
            If r.ItemType <> ListItemType.Item AndAlso r.ItemType <> ListItemType.AlternatingItem AndAlso r.ItemType <> ListItemType.SelectedItem Then Return
            ' When the selected colour differs from the hover colour, both handlers compare the
            ' row's current background with the selected colour in lower case and leave the
            ' selected row unchanged. This relies on a colorHex() method being available on string
            ' values in the page's script.
            If selBgColor.Trim().ToLower() <> mouseOverColor.Trim().ToLower() Then
                r.Attributes.Add("onmouseover", "if('" & selBgColor.Trim().ToLower() & "'!=this.style.backgroundColor.colorHex()){this.style.backgroundColor='" & mouseOverColor & "'}")
                r.Attributes.Add("onmouseout", "if('" & selBgColor.Trim().ToLower() & "'!=this.style.backgroundColor.colorHex()){this.style.backgroundColor='" & mouseOutColor & "'}")
            Else
                ' When the two colours are equal, a background test cannot tell the selected row
                ' apart, so the row index is used: every row gets the mouseover handler, but the
                ' grid's selected row gets no mouseout and keeps the hover colour. A negative
                ' SelectedIndex counts as 0.
                r.Attributes.Add("onmouseover", "this.style.backgroundColor='" & mouseOverColor & "'")
                ' The row's Parent.Parent is taken as the DataGrid; TryCast gives Nothing for any
                ' other container.
                Dim selIndex As Integer = TryCast(r.Parent.Parent, DataGrid).SelectedIndex
                If selIndex < 0 Then selIndex = 0
                If selIndex <> r.ItemIndex Then
                    r.Attributes.Add("onmouseout", "this.style.backgroundColor='" & mouseOutColor & "'")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Expands every ancestor of node up to the root and leaves node itself as it is; for a
        ''' root node (depth 0) nothing changes.
        ''' </summary>
        Public Shared Sub ExpandNodeParantAll(ByVal node As System.Web.UI.WebControls.TreeNode)
            If node.Depth < 1 Then Exit Sub
            Dim pNode As System.Web.UI.WebControls.TreeNode = node.Parent
            pNode.Expanded = True
            ExpandNodeParantAll(pNode)
        End Sub


        ''' <summary>
        ''' 定义新建工作件字段及按钮提示样式
        ''' </summary>
        ''' <param name="workSectionPromptStyle">提示样式，可以传入xml或者ole色数组，例如："1,0,0"，表示单线，据Excel的自动调色子，0表示不使用</param>
        ''' <returns>样式的key-value Hash数组</returns>
        ''' <remarks>该hash带首选前缀，如单元格“A1”的“字体加粗”属性，则key的写法为 a1_font-weight ，与style中的样式名称一一对应</remarks>
        Public Shared Function MarkWorkSectionPromptStyle(ByVal workSectionPromptStyle As String) As Hashtable
            ' Turns a prompt style into CSS values keyed "{target}_{property}". The input is
            ' either three numbers "lineStyle,color,fill", not all "0", which are first built into
            ' a <cellstyles> document with target "enabledit", or such XML itself. Empty input
            ' returns Nothing.
            If String.IsNullOrEmpty(workSectionPromptStyle) Then Return Nothing
            Dim xmlDom As New XmlDocument()
            Dim arr As String() = workSectionPromptStyle.Split(",")
            Dim rootNode As XmlElement = Nothing, _cellstyle As XmlElement = Nothing, _borders As XmlElement = Nothing, _border As XmlElement = Nothing, _fill As XmlElement = Nothing
            ' Only exactly three numeric parts count as the short form; "0,0,0" and any other text
            ' go to LoadXml as XML.
            If arr.Length = 3 AndAlso _
                IsNumeric(arr(0)) AndAlso _
                    IsNumeric(arr(1)) AndAlso _
                        IsNumeric(arr(2)) AndAlso _
                            Not (arr(0) = "0" AndAlso arr(1) = "0" AndAlso arr(2) = "0") Then

                rootNode = xmlDom.CreateElement("cellstyles")
                _cellstyle = xmlDom.CreateElement("cellstyle")
                _cellstyle.SetAttribute("target", "enabledit")
                rootNode.AppendChild(_cellstyle)
                ' A line style gives four borders, Top, Right, Bottom and Left, each with that
                ' linestyle and weight 4 for "-4119" or 2 for every other value.
                If arr(0) <> "0" Then
                    _borders = xmlDom.CreateElement("borders") : _cellstyle.AppendChild(_borders)
                    For i As Integer = 0 To 3
                        _border = xmlDom.CreateElement("border")
                        _border.SetAttribute("position", IIf(i = 0, "Top", IIf(i = 1, "Right", IIf(i = 2, "Bottom", "Left"))))
                        _border.SetAttribute("linestyle", arr(0))
                        If arr(0) = "1" OrElse arr(0) = "-4118" OrElse arr(0) = "-4115" Then
                            _border.SetAttribute("weight", CInt(2))
                        ElseIf arr(0) = "-4119" Then
                            _border.SetAttribute("weight", CInt(4))
                        Else
                            _border.SetAttribute("weight", CInt(2))
                        End If
                        _borders.AppendChild(_border)
                        _border = Nothing
                    Next
                End If

                ' A colour is added to the four existing borders or, when there is no line style,
                ' to four new borders that carry only the colour.
                If arr(1) <> "0" Then
                    If _borders Is Nothing Then
                        _borders = xmlDom.CreateElement("borders")
                        _cellstyle.AppendChild(_borders)
                        For i As Integer = 0 To 3
                            If CDbl(arr(1)) Then
                                _border = xmlDom.CreateElement("border")
                                _border.SetAttribute("color", arr(1))
                                _borders.AppendChild(_border)
                                _border = Nothing
                            End If

                        Next
                    Else
                        For i As Integer = 0 To 3
                            _border = CType(_borders.ChildNodes.Item(i), XmlElement)
                            _border.SetAttribute("color", arr(1))
                        Next
                    End If
                End If

                ' A non-zero fill adds a <fill color> element, which later becomes a
                ' background-color entry.
                If arr(2) <> "0" Then
                    _fill = xmlDom.CreateElement("fill")
                    _fill.SetAttribute("color", arr(2))
                    _cellstyle.AppendChild(_fill)
                End If

            Else
                xmlDom.LoadXml(workSectionPromptStyle)
                rootNode = xmlDom.DocumentElement()
            End If
            Dim htResult As New Hashtable
            '2009年1月16日：加入 _borders 设置
            Dim _style As String = "", _width As String = "", _target As String = "", _position As String = "", _color As String = "", _fillColor As String = ""
            ' Every child of the root is read as a cellstyle with a target, and its borders and
            ' fill become entries. Example: "1,255,0" yields, for each of the four sides, style
            ' "solid !important", width "1px !important" and colour "#0000FF!important", twelve
            ' entries in all. Hashtable.Add throws on a repeated key.
            For i As Integer = 0 To rootNode.ChildNodes.Count - 1
                _cellstyle = CType(rootNode.ChildNodes.Item(i), XmlElement)
                _target = _cellstyle.GetAttribute("target")


                '边设置的处理
                _borders = CType(_cellstyle.SelectSingleNode("borders"), XmlElement)

                If Not _borders Is Nothing Then
                    For x As Integer = 0 To _borders.ChildNodes.Count - 1
                        _border = CType(_borders.ChildNodes.Item(x), XmlElement)

                        _position = _border.GetAttribute("position") '边所在的位置               

                        'style
                        If _border.HasAttribute("linestyle") Then
                            Dim _linestyle As String = _border.GetAttribute("linestyle") '线条类型

                            ' Line-style codes map to CSS: "1" solid; "-4115", "4" and "5" dashed;
                            ' "-4118" dotted; "-4119" double. "-4142" and any other code give an
                            ' empty value, which is still added.
                            If _linestyle = "1" Then
                                _style = "solid !important"                     '单实线
                            ElseIf _linestyle = "-4115" OrElse _linestyle = "4" OrElse _linestyle = "5" Then
                                _style = "dashed !important"                    '虚线
                            ElseIf _linestyle = "-4118" Then
                                _style = "dotted !important"                    '点线
                            ElseIf _linestyle = "-4119" Then
                                _style = "double !important"                    '双实线
                            ElseIf _linestyle = "-4142" Then                    '无边线
                                _style = ""
                            Else
                                _style = ""                     ''默认内容为空，不产生边框的线条类型的则不进行输出。由于xl转换过来的线条类型不确定，因此，在其它的地方没有进行类型声明，所以请在此处增加所有的类型。
                            End If
                            htResult.Add(String.Format("{0}_border-{1}-style", _target, _position), _style)
                        End If

                        'width
                        If _border.HasAttribute("weight") Then
                            Dim _weight As String = _border.GetAttribute("weight") '线条宽度

                            ' Weight codes: "1" and "2" give 1px, "-4138" gives 2px and "4" gives
                            ' 4px; any other value gives an empty width entry.
                            If _weight = "1" Then
                                _width = "1px !important"                       '细线
                            ElseIf _weight = "-4138" Then                           '粗线
                                _width = "2px !important"
                            ElseIf _weight = "4" Then                           '特粗
                                _width = "4px !important"
                            ElseIf _weight = "2" Then                           '中等
                                _width = "1px !important"
                            Else
                                _width = ""                     ''默认内容为空，不产生宽度的默认类型的则不进行输出。由于xl转换过来的默认类型不确定，因此，在其它的地方没有进行类型声明，所以请在此处增加所有的类型。
                            End If
                            htResult.Add(String.Format("{0}_border-{1}-width", _target, _position), _width)
                        End If


                        'color
                        If _border.HasAttribute("color") Then
                            _color = _border.GetAttribute("color") '颜色

                            ' The colour is read as a packed integer through Color.FromArgb, so
                            ' its low byte is blue, the next green and the next red; RGB plus
                            ' getHTMLColor then give "#RRGGBB". Example: 255 gives "#0000FF".
                            Dim _blmColor As System.Drawing.Color = System.Drawing.Color.FromArgb(Integer.Parse(_color))
                            _color = getHTMLColor(RGB(_blmColor.R, _blmColor.G, _blmColor.B)) & "!important"
                            htResult.Add(String.Format("{0}_border-{1}-color", _target, _position), _color)
                        End If

                    Next
                End If
                ''填充设置的处理
                _fill = CType(_cellstyle.SelectSingleNode("fill"), XmlElement)
                If Not _fill Is Nothing Then
                    _fillColor = _fill.GetAttribute("color")

                    Dim _blmColor As System.Drawing.Color = System.Drawing.Color.FromArgb(Integer.Parse(_fillColor))
                    _fillColor = getHTMLColor(RGB(_blmColor.R, _blmColor.G, _blmColor.B)) & "!important"
                    ' The format string uses only {0}, so the key holds just the target, e.g.
                    ' "enabledit_background-color".
                    htResult.Add(String.Format("{0}_background-color", _target, _position), _fillColor)
                End If
            Next


            Return htResult
        End Function


        ''' <summary>
        ''' 获取html代码中的颜色值。
        ''' </summary>
        ''' <param name="lngColor">The long color.</param>
        ''' <returns>String.</returns>
        Public Shared Function getHTMLColor(ByVal lngColor As Integer) As String
            ' Formats a VB RGB value, whose low byte is red, as an HTML "#RRGGBB" string. Example:
            ' RGB(255, 0, 0) is 255, padded to "0000FF", which becomes "#FF0000".
            Dim strHexOut As String

            strHexOut = Hex(lngColor)

            ' Padding to six digits keeps the two-character slices aligned.
            If Len(strHexOut) < 6 Then
                strHexOut = New [String]("0"c, 6 - Len(strHexOut)) + strHexOut
            End If

            ' The hex text reads blue, green, red from the left, so taking Right 2, Mid 3-4 and
            ' Left 2 reorders it to red, green, blue.
            getHTMLColor = "#" + Right(strHexOut, 2) + Mid(strHexOut, 3, 2) + Left(strHexOut, 2)

        End Function

        ''' <summary>
        ''' Maps each field that has a DataFormat to that format, keyed by its alias, or by its name
        ''' when the alias is empty; fields without a format are skipped. Returns Nothing for a
        ''' Nothing table.
        ''' </summary>
        Public Shared Function GetFieldsDataFormat_new(ByVal tab As ESRtTable) As Hashtable
            If tab Is Nothing Then Exit Function

            Dim fldsDataFormat As New Hashtable
            Dim fld As ESRtField
            For i As Integer = 0 To tab.Fields.Count - 1
                fld = tab.Fields.Item(i)
                '将每个配置了数据格式的字段的标题和数据格式都存下
                If fld.DataFormat <> "" Then
                    If fld.Alias = "" Then
                        fldsDataFormat.Add(fld.Name, fld.DataFormat)
                    Else
                        fldsDataFormat.Add(fld.Alias, fld.DataFormat)
                    End If
                End If
            Next
            Return fldsDataFormat
        End Function

        Public Shared Sub CellFormat(ByVal dataFormat As Hashtable, ByVal g As System.Web.UI.WebControls.DataGrid, ByVal numCols As List(Of Integer))
            Dim cellnum As New Hashtable '单元格编号和使用的自定义格式
            Dim fold_nodeNum As String  '字体节点编号
            Dim fold_nodeStyle As String '字体节点编号对应的样式
            Dim align As Integer        '对齐方式
            Dim ffont As Integer        '字体样式
            Dim ffontcolor As Integer   '字体颜色
            Dim fillColor As Integer    '填充颜色

            For n As Integer = 0 To numCols.Count - 1
                For i As Integer = 0 To g.Items.Count - 1
                    ' Right alignment is set before the formats, so a field's own align setting
                    ' can override it later.
                    Dim tc As TableCell = g.Items(i).Cells(numCols(n) + g.Columns.Count)
                    tc.Style.Add("text-align", "right")
                Next
            Next

            '只有配置了数据格式才需要处理单元格
            If dataFormat.Count = 0 Then
                Exit Sub
            End If
            '循环在表单配置了数据格式的字段
            Dim objDOM As New XmlDocument
            Dim fldID As Integer
            Dim format As String
            ' Keys are read as Integer field indexes; an empty format string skips the field.
            For Each fldID In dataFormat.Keys
                format = dataFormat(fldID)
                If format = "" Then
                    Continue For
                End If
                '循环所有行
                For i As Integer = 0 To g.Items.Count - 1
                    Dim tc As TableCell = g.Items(i).Cells(fldID + g.Columns.Count)
                    '分析保存的数据格式
                    objDOM.LoadXml(format)
                    '分析单元格数据格式
                    Dim elementNum As XmlElement = CType(objDOM.SelectSingleNode("root/numeral"), XmlElement)
                    ' The numeral element names the format class and its options; the format XML
                    ' is parsed again for every row.
                    Dim SetDTYPE As CESEnum_FontClass = CType(elementNum.GetAttribute("class"), CESEnum_FontClass)          '格式类型
                    Dim lDigits As Integer = elementNum.GetAttribute("digits")                                      '数字小数点位数
                    Dim bUseThousend As Boolean = (CDbl(elementNum.GetAttribute("thousand")) = 1)                   '小数点千位符号的选择
                    Dim SetFUModel As CESEnum_FontNegative = CType(elementNum.GetAttribute("negative"), CESEnum_FontNegative)         '负数类型设置
                    Dim SetDate As CESEnum_FontDateTimeType = CType(elementNum.GetAttribute("dataType"), CESEnum_FontDateTimeType)       '日期格式设置
                    Dim SetTime As CESEnum_FontTimeType = CType(elementNum.GetAttribute("timeType"), CESEnum_FontTimeType)        '时间格式设置
                    Dim CusType As String = elementNum.GetAttribute("customType")

                    Select Case SetDTYPE
                        Case CESEnum_FontClass.Numerial  '数值型
                            CellFormatNumerial(tc, lDigits, bUseThousend, SetFUModel)
                        Case CESEnum_FontClass.DateTime
                            ' tc.Text is a property passed ByRef, so VB copies the reformatted
                            ' value back into the cell text after the call.
                            CellFormatDateTime(tc.Text, SetDate)
                        Case CESEnum_FontClass.Time      '时间
                            CellFormatTime(tc.Text, SetTime)
                        Case CESEnum_FontClass.Custom  '自定义
                            cellnum.Clear()
                            CellFormatCustom(tc.Text, CusType, cellnum)
                    End Select
                    Dim selT As XmlElement = CType(objDOM.SelectSingleNode("root/align"), XmlElement)
                    align = selT.GetAttribute("level")
                    '单元格横向对齐
                    Select Case align
                        Case CESEnum_FontAlign.MiddleLeft
                            tc.Style.Add("text-align", "left")
                        Case CESEnum_FontAlign.MiddleCenter
                            tc.Style.Add("text-align", "center")
                        Case CESEnum_FontAlign.MiddleRight
                            tc.Style.Add("text-align", "right")
                    End Select

                    Dim selF As XmlElement = CType(objDOM.SelectSingleNode("root/font"), XmlElement)
                    ffont = selF.GetAttribute("font")
                    ffontcolor = selF.GetAttribute("color")
                    Select Case ffont
                        Case CESEnum_FontTxtFont.Italic
                            tc.Style.Add("font-style", "italic")
                        Case CESEnum_FontTxtFont.Bold
                            tc.Style.Add("font-weight", "700")
                        Case CESEnum_FontTxtFont.BoldAndItalic
                            tc.Style.Add("font-style", "italic")
                            tc.Style.Add("font-weight", "700")
                    End Select
                    ' When a custom format reported a section under "used", its colour token under
                    ' "color" plus that number, such as "[red]" or "[红色]", picks a named colour;
                    ' any other token uses the font colour from the XML. The match is
                    ' case-sensitive, so "[Red]" falls to the XML colour.
                    If cellnum.ContainsKey("used") Then
                        fold_nodeNum = cellnum("used").ToString()
                        fold_nodeStyle = ""
                        If cellnum.ContainsKey(("color" + fold_nodeNum)) Then
                            fold_nodeStyle = cellnum("color" & fold_nodeNum).ToString()
                            Select Case fold_nodeStyle
                                Case "[黑色]", "[black]"
                                    tc.ForeColor = System.Drawing.Color.Black
                                Case "[白色]", "[White]"
                                    tc.ForeColor = System.Drawing.Color.White
                                Case "[红色]", "[red]"
                                    tc.ForeColor = System.Drawing.Color.Red
                                Case "[青色]", "[cyan]"
                                    tc.ForeColor = System.Drawing.Color.Cyan
                                Case "[蓝色]", "[blue]"
                                    tc.ForeColor = System.Drawing.Color.Blue
                                Case "[黄色]", "[yellow]"
                                    tc.ForeColor = System.Drawing.Color.Yellow
                                Case "[洋红]", "[fuchsia]"
                                    tc.ForeColor = System.Drawing.Color.Fuchsia
                                Case "[绿色]", "[green]"
                                    tc.ForeColor = System.Drawing.Color.Green
                                Case Else
                                    tc.ForeColor = System.Drawing.Color.FromArgb(ffontcolor)
                            End Select
                        End If
                    Else
                        ' Otherwise the XML font colour replaces the cell colour, unless the cell
                        ' is already red, as negative-number formatting can make it, so that red
                        ' stays.
                        If tc.ForeColor <> System.Drawing.Color.Red Then
                            tc.Style.Remove("color")
                            tc.ForeColor = System.Drawing.Color.FromArgb(ffontcolor)
                        End If
                    End If
                    Dim selP As XmlElement = CType(objDOM.SelectSingleNode("root/fill"), XmlElement)
                    ' A bgcolor of -1 means no fill and leaves the background unchanged; other
                    ' values are applied as packed ARGB integers.
                    fillColor = selP.GetAttribute("bgcolor")
                    If (fillColor <> -1) Then
                        tc.BackColor = System.Drawing.Color.FromArgb(fillColor)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Formats numeric cell text with a fixed number of decimals and optional grouping, then
        ''' applies the negative style. Example: "-1234.1" with 2 digits and grouping becomes
        ''' "-1,234.10"; Format2 makes it "(1,234.10)" in black, and Format4 makes it "1,234.10" in
        ''' red. Non-numeric text is left as it is.
        ''' </summary>
        Public Shared Sub CellFormatNumerial(ByRef cell As TableCell, ByVal digits As Integer, ByVal isThousand As Boolean, ByVal negative As CESEnum_FontNegative)
            Dim strDigits As String, formatStr As String
            Dim tStr As String = cell.Text
            If Not IsNumeric(tStr) Then Exit Sub
            '数值格式设置
            strDigits = ""
            ' Three digits give ".000", so the pattern is "###,##0.000" or "0.000"; zero digits
            ' give a whole-number pattern.
            If digits > 0 Then strDigits = "." & StrDup(digits, "0")
            If isThousand Then formatStr = "###,##0" & strDigits Else formatStr = "0" & strDigits
            ' ToString uses the current culture's group and decimal separators.
            tStr = CDbl(tStr).ToString(formatStr)
            '负值就要判断了
            If CDbl(tStr) < 0 Then
                ' The inline colour style is removed so that the ForeColor set below is the colour
                ' that renders.
                cell.Style.Remove("color")
                Select Case negative
                    Case CESEnum_FontNegative.Format1
                        cell.ForeColor = System.Drawing.Color.Black
                    Case CESEnum_FontNegative.Format2   '(1234.10)
                        ' Substring(1) drops the leading minus sign before the brackets are added.
                        tStr = "(" & tStr.Substring(1) & ")"
                        cell.ForeColor = System.Drawing.Color.Black
                    Case CESEnum_FontNegative.Format3
                        tStr = "(" & tStr.Substring(1) & ")"
                        cell.ForeColor = System.Drawing.Color.Red
                        cell.Style.Add("border-color", "black")
                    Case CESEnum_FontNegative.Format4
                        tStr = tStr.Substring(1)
                        cell.ForeColor = System.Drawing.Color.Red
                        cell.Style.Add("border-color", "black")
                    Case CESEnum_FontNegative.Format5   ''红色
                        cell.ForeColor = System.Drawing.Color.Red
                        cell.Style.Add("border-color", "black")
                End Select
            End If
            cell.Text = tStr
        End Sub

        '  #日期时间格式的转换
        Public Shared Sub CellFormatDateTime(ByRef v As Object, ByVal dateType As CESEnum_FontDateTimeType)
            ' Rewrites a date string in one of nine patterns; text that is not a date is left as
            ' is. Format5 uses English month abbreviations, so the fifth of January gives
            ' "05-Jan-" followed by the two-digit year.
            If Not IsDate(v) Then Exit Sub
            Dim dt As DateTime = CDate(v)
            Select Case dateType
                Case CESEnum_FontDateTimeType.Format1
                    v = Format(dt, "yyyy/M/dd")
                Case CESEnum_FontDateTimeType.Format2
                    v = Format(dt, "yy/M/dd")
                Case CESEnum_FontDateTimeType.Format3
                    v = Format(dt, "M/dd")
                Case CESEnum_FontDateTimeType.Format4
                    v = Format(dt, "M/dd/yy")
                Case CESEnum_FontDateTimeType.Format5
                    v = Format(dt, "dd") & "-" & GetEnShortMonth(dt.Month) & "-" & Format(dt, "yy")
                Case CESEnum_FontDateTimeType.Format6
                    v = Format(dt, "yyyy年M月dd日")
                Case CESEnum_FontDateTimeType.Format7
                    v = Format(dt, "yyyy/M/dd H:mm:ss")
                Case CESEnum_FontDateTimeType.Format8
                    v = Format(dt, "yyyy/M")
                Case CESEnum_FontDateTimeType.Format9
                    v = Format(dt, "yyyy年M月")
            End Select
        End Sub
        '  #时间格式的转换
        Public Shared Sub CellFormatTime(ByRef v As Object, ByVal timeType As CESEnum_FontTimeType)
            ' Rewrites a time string. Format2, Format4, Format7 and Format8 take the entry at a
            ' fixed position in GetDateTimeFormats for en-GB or zh-CN, so their output depends on
            ' the order of that list. Text that is not a date is left as is.
            If Not IsDate(v) Then Exit Sub
            Dim myinfo As New System.Globalization.CultureInfo("en-GB", True)
            Dim myinfo1 As New System.Globalization.CultureInfo("zh-CN", True)
            Dim tt As DateTime = CDate(v)
            Select Case timeType
                Case CESEnum_FontTimeType.Format1
                    v = Format(tt, "H:mm")
                Case CESEnum_FontTimeType.Format2
                    v = tt.GetDateTimeFormats(myinfo)(73)
                Case CESEnum_FontTimeType.Format3
                    v = Format(tt, "H:mm:ss")
                Case CESEnum_FontTimeType.Format4
                    v = tt.GetDateTimeFormats(myinfo)(77)
                Case CESEnum_FontTimeType.Format5
                    v = Format(tt, "H时mm分")
                Case CESEnum_FontTimeType.Format6
                    v = Format(tt, "H时mm分ss秒")
                Case CESEnum_FontTimeType.Format7
                    v = tt.GetDateTimeFormats(myinfo1)(135)
                Case CESEnum_FontTimeType.Format8
                    v = tt.GetDateTimeFormats(myinfo1)(139)
            End Select
        End Sub

        ''' <summary>
        ''' Returns the three-letter English month name for 1 to 12 and "" for any other number.
        ''' </summary>
        Public Shared Function GetEnShortMonth(ByVal month As Integer) As String
            Dim enMonth As String = ""
            Select Case month
                Case 1
                    enMonth = "Jan"
                Case 2
                    enMonth = "Feb"
                Case 3
                    enMonth = "Mar"
                Case 4
                    enMonth = "Apr"
                Case 5
                    enMonth = "May"
                Case 6
                    enMonth = "Jun"
                Case 7
                    enMonth = "Jul"
                Case 8
                    enMonth = "Aug"
                Case 9
                    enMonth = "Sep"
                Case 10
                    enMonth = "Oct"
                Case 11
                    enMonth = "Nov"
                Case 12
                    enMonth = "Dec"
            End Select
            Return enMonth
        End Function

        ''' <summary>
        ''' Delegates to CellCustomStyle.TransForm, which returns the new text; style is passed
        ''' through for it to fill, and CellFormat reads its "used" and "colorN" entries.
        ''' </summary>
        Public Shared Sub CellFormatCustom(ByRef v As Object, ByVal customType As String, ByRef style As Hashtable)
            Dim customStyle As New CellCustomStyle
            Dim unit As String = ""
            v = customStyle.TransForm(v.ToString(), customType, style, unit)
        End Sub

        ''' <summary>
        ''' Writes a record set to a one-sheet workbook named "sheet1": a header row of field names,
        ''' then one row per record. Fields named in the comma list sHiddenFldNames are skipped, and
        ''' the remaining columns close up. kXls builds an HSSF (.xls) workbook; every other file
        ''' type builds XSSF (.xlsx).
        ''' </summary>
        Public Shared Sub CreateExcelByRs(ByVal rs As CLDBCommon.IESRecordset, ByVal sHiddenFldNames As String, ByVal fileName As String, ByVal path As String, Optional ByVal fileType As ENUM_EXPORT_FILETYPE = ENUM_EXPORT_FILETYPE.kXls)
            Dim i As Integer
            Dim j As Integer
            Dim cntCol As Integer = rs.fieldCount
            Dim cntRow As Integer = rs.rowCount
            Dim colIndex As Integer = 0
            Dim rowIndex As Integer = 0
            Dim cell As ICell
            Dim wb As Object

            If fileType = ENUM_EXPORT_FILETYPE.kXls Then  'xls
                wb = New HSSFWorkbook()
            Else 'xlsx
                wb = New XSSFWorkbook()
            End If

            Dim sheet As ISheet = wb.CreateSheet("sheet1")
            Dim newRow As IRow = sheet.CreateRow(0)
            For i = 0 To cntCol - 1
                ' Hidden columns are matched by field name through pubfunc.f_itemExists.
                If Not pubfunc.f_itemExists(rs.fieldName(i), sHiddenFldNames, ",") Then
                    cell = newRow.CreateCell(colIndex)
                    cell.SetCellValue(rs.fieldName(i))
                    colIndex = colIndex + 1
                End If
            Next

            colIndex = 0
            ' rowCount records are read with MoveNext from the record set's current position,
            ' which the loop takes to be the first record.
            If cntRow > 0 Then
                For i = 0 To cntRow - 1
                    newRow = sheet.CreateRow(i + 1)
                    For j = 0 To cntCol - 1
                        If Not pubfunc.f_itemExists(rs.fieldName(j), sHiddenFldNames, ",") Then
                            cell = newRow.CreateCell(colIndex)
                            Dim o As Object = CType(rs.fields(j, ""), Object)
                            ' Every value is written as a string cell, so numbers and dates arrive
                            ' in the sheet as text.
                            cell.SetCellValue(o.ToString())
                            colIndex = colIndex + 1
                        End If
                    Next
                    colIndex = 0
                    rs.MoveNext()
                Next
            End If

            ' The file path is path & fileName with no separator added, so path must end with one;
            ' FileMode.Create overwrites an existing file.
            Dim fs As System.IO.FileStream = New FileStream(path & fileName, FileMode.Create)
            wb.Write(fs)
            fs.Close()

        End Sub

        ''' <summary>
        ''' Exports a main table and its child tables to a workbook, one sheet per table, named by
        ''' alias or else by name. dataCond holds "key|value" pairs separated by ";" that carry grid
        ''' state: iPageSize, CurrentPageIndex, sFilter, sGrpFilter, OrdByFld, OrdBy, sShowField and
        ''' likeStr; unknown keys are ignored. Example: "iPageSize|20;CurrentPageIndex|2" passes
        ''' page size 20 and page 2 to cGetData.GetData.
        ''' </summary>
        Public Shared Sub CreateExcelByTab(ByVal tabs As ESRtTables, ByVal exportAll As Boolean, ByVal userId As Integer, ByVal fileName As String, ByVal path As String, Optional ByVal dataCond As String = "", Optional ByVal fileType As ENUM_EXPORT_FILETYPE = ENUM_EXPORT_FILETYPE.kXls, Optional ByVal rcIds As String = "", Optional ByVal conn As CESTypeConnState = Nothing)
            Dim i As Integer
            Dim j As Integer
            Dim k As Integer
            Dim colIndex As Integer = 0
            Dim rowIndex As Integer = 0
            Dim cell As ICell
            Dim wb As Object
            Dim fs As System.IO.FileStream
            Dim cntCol As Integer
            Dim cntRow As Integer
            Dim cellValue As Object
            Dim rs As CLDBCommon.IESRecordset = Nothing
            Dim data As cGetData
            Dim tab As ESRtTable
            Dim sheet As ISheet
            Dim newRow As IRow
            Dim arrCond() As String = Nothing
            Dim arrItem() As String = Nothing
            Dim rcId As String = ""
            Dim hiddenCols As String = ""
            Dim drilFieldID As String = ""
            Dim lRsCount As Integer
            Dim lColCount As Integer
            Dim lFldId As Integer
            Dim strUsedBgColor As String
            Dim strUsedbgColorNode As String

            Dim iPageSize As Integer = 0    '每页行数
            Dim CurrentPageIndex As Integer = 0  '当前页序号
            Dim sFilter As String = ""          ' 查询条件
            Dim sGrpFilter As String = ""       '分组过滤条件
            Dim sOrdByFLd As String = ""        '排序字段显示名
            Dim OrdBy As CESEnum_OrdType      '下拉按钮序号（升降）
            Dim sShowField As String = ""       '显示字段id1,id2,id3
            Dim likeStr As String = ""          '模糊查询字段
            Dim orderFld As String = ""         '排序字段名

            Dim hiddenColList As ArrayList
            If fileType = ENUM_EXPORT_FILETYPE.kXls Then
                wb = New HSSFWorkbook()
            Else
                wb = New XSSFWorkbook()
            End If

            tab = tabs.Item(0)
            Dim sDrillFieldId As String = ""
            Dim iNodeId As Integer = 0
            Dim iPageNo As Integer = 1

            ' 得到主表表单的查询条件

            Dim tmpCustomSqlCond As String = ""
            Dim tmpfFilter As String = "" ' 查询条件
            Dim sqlCustomCritn As String = ""    ' 用户自定义部分

            Dim strUrlParam As String = ""
            Dim strFilterFldNames As String = ""
            ' 将EsParams解码用于查询
            If dataCond <> "" Then
                ' A pair without "|" is skipped, and a value is the text between the first and
                ' second "|", so neither ";" nor "|" can appear inside a value.
                arrCond = Split(dataCond, ";")
                For j = 0 To arrCond.Length - 1
                    arrItem = Split(arrCond(j), "|")
                    If UBound(arrItem) >= 1 Then
                        Select Case arrItem(0)
                            Case "iPageSize"
                                ' The numeric keys are converted with CLng or CInt and throw on
                                ' non-numeric text.
                                iPageSize = CLng(arrItem(1))
                            Case "CurrentPageIndex"
                                CurrentPageIndex = CLng(arrItem(1))
                            Case "sFilter"
                                sFilter = arrItem(1)
                            Case "sGrpFilter"
                                sGrpFilter = arrItem(1)
                            Case "OrdByFld"
                                sOrdByFLd = arrItem(1)
                            Case "OrdBy"
                                OrdBy = CInt(arrItem(1))
                            Case "sShowField"
                                sShowField = arrItem(1)
                            Case "likeStr"
                                likeStr = arrItem(1)
                        End Select
                    End If
                Next
            End If
            rs = Nothing
            ' exportAll replaces paging with page size 0 and page 1 and clears the record id list.
            If exportAll = True Then
                iPageSize = 0
                CurrentPageIndex = 1
                rcIds = ""
            End If

            ' 实例化对象，得到主表数据的记录集
            data = New cGetData()
            lRsCount = 0
            data.Connect(conn, "", "")
            rs = data.GetData(tab.RtId, tabs, tab.Name, lRsCount, strUrlParam, iPageSize, CurrentPageIndex, userId, sGrpFilter, sFilter, sShowField, likeStr, sOrdByFLd, OrdBy, "", rcIds)
            ' Hidden columns come back as a comma list of column indexes and are matched by index
            ' here, unlike CreateExcelByRs, which matches names.
            hiddenCols = ESVbPub.GetHiddenColsNew(rs, (New colIndex), strUrlParam, True, 0)
            '创建sheet
            sheet = wb.CreateSheet(IIf(tab.Alias <> "", tab.Alias, tab.Name))

            '处理行，创建行头
            newRow = sheet.CreateRow(0)
            cntCol = rs.fieldCount '得到列数
            For i = 0 To cntCol - 1
                If Not pubfunc.f_itemExists(i, hiddenCols, ",") Then
                    ' rowIndex works as the column counter here, closing up hidden columns in the
                    ' header.
                    cell = newRow.CreateCell(rowIndex)
                    cell.SetCellValue(rs.fieldName(i))
                    rowIndex = rowIndex + 1
                End If
            Next

            rowIndex = 0
            cntRow = rs.rowCount '得到行数
            If cntRow > 0 Then
                For i = 0 To cntRow - 1
                    newRow = sheet.CreateRow(i + 1)
                    For j = 0 To cntCol - 1
                        ''2009年03月08日：
                        '导出Excel时，得到关联关系数据所在行的实例编号，
                        'Excel 无法加超链接暂存数据，在此放弃方式
                        If rs.fieldName(j) = "_rcId" Then
                            ' The "_rcId" values of every exported main row are gathered into a
                            ' comma list, even when that column is hidden, and passed to the
                            ' GetData call for each child table.
                            rcId &= IIf(rcId = "", "", ",") & rs.fields(j, "")
                        End If

                        If Not pubfunc.f_itemExists(j, hiddenCols, ",") Then
                            cell = newRow.CreateCell(rowIndex)
                            cellValue = CType(rs.fields(j, ""), Object)
                            ' As in CreateExcelByRs, every value is written as a string cell.
                            cell.SetCellValue(CStr(cellValue))
                            rowIndex = rowIndex + 1
                        End If
                    Next
                    rowIndex = 0
                    rs.MoveNext()
                Next
            End If

            '处理子表信息
            Dim dfFmt As Hashtable
            '对每一个子表
            For i = 1 To tabs.Count - 1
                '得到子表数据
                rowIndex = 0
                ' Child tables are read through the same cGetData instance as the main table.
                tab = tabs.Item(i)
                rs = data.GetData(tab, lRsCount, strUrlParam, rcId)
                hiddenCols = ESVbPub.GetHiddenColsNew(rs, (New colIndex), strUrlParam, True, 0)

                '创建sheet
                sheet = wb.CreateSheet(IIf(tab.Alias <> "", tab.Alias, tab.Name))
                '处理行，创建行头
                newRow = sheet.CreateRow(0)
                cntCol = rs.fieldCount '得到列数
                For j = 0 To cntCol - 1
                    If Not pubfunc.f_itemExists(j, hiddenCols, ",") Then
                        cell = newRow.CreateCell(rowIndex)
                        cell.SetCellValue(rs.fieldName(j))
                        rowIndex = rowIndex + 1
                    End If
                Next

                rowIndex = 0
                cntRow = rs.rowCount '得到行数
                If cntRow > 0 Then
                    For j = 0 To cntRow - 1
                        newRow = sheet.CreateRow(j + 1)
                        For k = 0 To cntCol - 1
                            If Not pubfunc.f_itemExists(k, hiddenCols, ",") Then
                                cell = newRow.CreateCell(rowIndex)
                                cellValue = CType(rs.fields(k, ""), Object)
                                cell.SetCellValue(CStr(cellValue))
                                rowIndex = rowIndex + 1
                            End If
                        Next
                        rowIndex = 0
                        rs.MoveNext()
                    Next
                End If

            Next

            ' As in CreateExcelByRs, path must end with a separator, and an existing file is
            ' overwritten.
            fs = New FileStream(path & fileName, FileMode.Create)
            wb.Write(fs)
            fs.Close()

        End Sub

        ''2008-4-30   Modify
        Public Shared Function IndexOf(ByRef source As String, ByVal value As String) As Integer
            ' Ordinal search that ignores case; "ABC" and "bc" give 1.
            Return source.IndexOf(value, StringComparison.OrdinalIgnoreCase)
        End Function
        ''2008-4-30   Modify
        Public Shared Function Contains(ByRef source As String, ByVal value As String) As Boolean
            ' True when value occurs anywhere in source, ignoring case.
            Return IndexOf(source, value) > -1
        End Function
        ''2008-4-30   Modify
        ''' <summary>
        ''' 替换URL请求中的参数，如果参数已存在则替换，否则追加一个该参数
        ''' </summary>
        ''' <param name="urlparams">源URL请求，以&amp;开头</param>
        ''' <param name="keyvalues">参数对请求，格式如#key=val#的序列，可同时包含替换与追加</param>
        ''' <returns>返回已替换/追加后的URL请求</returns>
        ''' <remarks></remarks>
        Public Shared Function ReplaceParams(ByVal urlparams As String, ByVal ParamArray keyvalues() As String)
            ' Sets or adds query parameters. keyvalues alternates key and value, and each value is
            ' URL-encoded; an existing key has its value replaced, and a new key is appended. Text
            ' up to and including "?" is kept as a prefix. Example: "p.aspx?a=1&b=2" with ("b", "x
            ' y", "c", "3") gives "p.aspx?a=1&b=x+y&c=3".
            Dim leftChar As String = String.Empty
            If urlparams.Contains("?") Then
                leftChar = urlparams.Substring(0, urlparams.IndexOf("?") + 1)
                urlparams = urlparams.Substring(urlparams.IndexOf("?") + 1)
            End If
            For i As Integer = 0 To keyvalues.Length - 1 Step 2
                ' Matching only at the start or after "&" keeps a key such as "a" from matching
                ' inside "ba=".
                If System.Text.RegularExpressions.Regex.IsMatch(urlparams, "(^|&)" & keyvalues(i) & "=") Then
                    urlparams = System.Text.RegularExpressions.Regex.Replace(urlparams, "(^|&)" & keyvalues(i) & "=[^&]*", "$1" & keyvalues(i) & "=" & System.Web.HttpUtility.UrlEncode(keyvalues(i + 1)))
                Else
                    urlparams &= "&" & keyvalues(i) & "=" & System.Web.HttpUtility.UrlEncode(keyvalues(i + 1))
                End If
            Next
            ' Trim removes stray "&" at both ends, such as the one appended when urlparams started
            ' empty.
            Return leftChar & urlparams.Trim("&"c)
        End Function


        ''' <summary>
        ''' 单元格自定义样式：字体样式
        ''' </summary>
        ''' <remarks></remarks>
        Enum CESEnum_FontTxtFont
            ''' <summary>
            ''' Values of the "font" attribute in a format's root/font element; CellFormat adds CSS
            ''' for Italic, Bold and BoldAndItalic, and Normal adds nothing.
            ''' </summary>
            Normal = 1              ''常规
            Italic = 2          ''斜体
            Bold = 3              ''加粗
            BoldAndItalic = 4    ''加粗，倾斜
        End Enum
        ''' <summary>
        ''' 单元格自定义样式：对齐方式
        ''' </summary>
        ''' <remarks></remarks>
        Enum CESEnum_FontAlign
            ''' <summary>
            ''' Values of the "level" attribute in root/align; CellFormat turns each into text-align
            ''' left, center or right.
            ''' </summary>
            MiddleLeft = 1   ''靠左（默认）
            MiddleCenter = 2        ''居中
            MiddleRight = 3          ''靠右
        End Enum
        ''' <summary>
        ''' 单元格自定义样式：单元格格式
        ''' </summary>
        ''' <remarks></remarks>
        Enum CESEnum_FontClass
            ''' <summary>
            ''' Values of root/numeral "class"; CellFormat reformats Numerial, DateTime, Time and
            ''' Custom cells and leaves Normal text unchanged.
            ''' </summary>
            Normal = 1   ''常规
            Numerial = 2 ''数值 
            DateTime = 3 ''日期
            Time = 4 ''时间
            Custom = 5 ''自定义
        End Enum
        ''' <summary>
        ''' 单元格自定义样式：数值-负数类型
        ''' </summary>
        ''' <remarks></remarks>
        Enum CESEnum_FontNegative
            ''' <summary>
            ''' Negative-number styles applied by CellFormatNumerial; the sample beside each shows
            ''' -1234.1 with two decimals.
            ''' </summary>
            Format1 = 1  '-1234.10
            Format2 = 2  '(1234.10)
            Format3 = 3  '(1234.10) and color is red
            Format4 = 4  '1234.10 and color is red
            Format5 = 5 '-1234.10 and color is red
        End Enum
        ''' <summary>
        ''' 单元格自定义样式：日期-类型
        ''' </summary>
        ''' <remarks></remarks>
        Enum CESEnum_FontDateTimeType
            ''' <summary>
            ''' Date patterns for CellFormatDateTime, chosen by the root/numeral "dataType"
            ''' attribute.
            ''' </summary>
            Format1 = 1  'Format="yyyy/1/1", 
            Format2 = 2  'Format="yy/1/1" ,
            Format3 = 3  ' Format="1/1",
            Format4 = 4  'Format="1/1/yy",
            Format5 = 5  ' Format="1-Jan-14",
            Format6 = 6  ' Format="yyyy年1月1日",
            Format7 = 7  '' Format="2005/1/1 12:30:00",
            Format8 = 8  '' Format="2005/1",
            Format9 = 9  '' Format="2005年1月",
        End Enum
        ''' <summary>
        ''' 单元格自定义样式：时间-类型
        ''' </summary>
        ''' <remarks></remarks>
        Enum CESEnum_FontTimeType
            ''' <summary>
            ''' Time patterns for CellFormatTime, chosen by root/numeral "timeType"; Format7 and
            ''' Format8 take fixed positions from the zh-CN list of formats.
            ''' </summary>
            Format1 = 1    ''Format="1:30",
            Format2 = 2     'Format="1:30 AM",
            Format3 = 3     ''Format="1:30:00",
            Format4 = 4    ''Format="1:30:00 PM",
            Format5 = 5    ''Format="13时30分",
            Format6 = 6     '' Format="13时30分00秒",
            Format7 = 7
            Format8 = 8
        End Enum
        ''' <summary>
        ''' 导出Excel的输出数据类型
        ''' </summary>
        ''' <remarks></remarks>
        Enum ENUM_EXPORT_FILETYPE
            ''' <summary>
            ''' kXls is 0 and the default; CreateExcelByRs and CreateExcelByTab build an XSSF
            ''' workbook for any other value, kTxt included.
            ''' </summary>
            kXls
            kTxt
            kXlsx
        End Enum

        Public Enum SortType
            ''' <summary>
            ''' Sort direction for CreateDropList: Asc and Desc append " asc" or " desc" to the sort
            ''' column, and NoSort leaves the view in query order.
            ''' </summary>
            Asc
            Desc
            NoSort
        End Enum
    End Class

    'String.Compare 的返回值类型
    'String.Compare 返回值
    'StrA 和 StrB 指向同一个实例，或者都是 Nothing 0 
    'StrA 在排列顺序中位于 StrB 之前 小于 0 
    'StrA 在排列顺序中位于 StrB 之后 大于 0 
    'StrB 是 Nothing 大于 0 
    'StrA 是 Nothing 小于 0 
End Namespace
