' Lists the outer links held by ESOuterLinkRepo in a paged, sortable DataGrid for administrators,
' and deletes the rows ticked on the client. ShowDGrid is the one path that loads every link,
' turns the links into an XML fragment, reads that into a DataSet and binds a DataView page of it.
' Page_Load, sorting, deleting and each paging handler update ViewState and then call it.
' ViewState carries CurrentPageIndex, PageCount, sDgridSortExp and the sort column and direction
' between postbacks, and ShowButton reads CurrentPageIndex and PageCount to set up navigation. The
' edit popup gets the current page and sort in its parameters, and Page_Load reads them back from
' the query string.
Imports System.Xml
Imports System.IO
Imports System.Data
Imports System.Web.UI.WebControls
Imports ESCal3
Imports ESBasic.Repositories
Imports ESCore3

Namespace ESWeb10.ESWeb10
    Partial Public Class DefinedUrlList
        Inherits ESBasePage

#Region "列名枚举"
        ''' <summary>
        ''' Column positions of dbGridDefinedUrl, in the same order as the header texts that
        ''' ShowDGrid sets by index 0 to 7. Changing the grid's column order means changing both.
        ''' </summary>
        Public Enum colHeaderText
            allChecked = 0
            linkEditRs = 1
            linkRtClass = 2
            linkName = 3
            linkPath = 4
            linkDesc = 5
            linkIfshow = 6
            linkIfopen = 7
        End Enum

#End Region

#Region "列名枚举"
        ''' <summary>
        ''' Positions of the checkbox, edit link and record ID columns.
        ''' </summary>
        Public Enum colEdit
            chkbox = 0
            EditRs = 1
            RsID = 2
        End Enum

#End Region
#Region "定义变量"
        ''' <summary>
        ''' Grid styling taken from Session on every load. ItemDataBound and ShowDGrid both read it,
        ''' so it must be set before any binding.
        ''' </summary>
        Public thisstyle As inc.styleInfo
        Private sOrdByFld As String = ""
        Private iOrdBy As Long = 0
        Private aepUrl As String
        Private miNoCopy As Integer = 0 '是否允许复制记录(0：允许,1：不允许)    
        Private mIMaxLen As Integer = 50
        Private mbStyleWrap As Boolean = False
        Private miMultiUpd As Integer = -1 '-1:不支持多主键 0: 不支持单记录多处修改  1:支持单记录多处修改
        Private miFixCol As Integer = 9 '按需要勾选的一行应该固定的列数。对于一般主界面，为1个（删除复选框），对于单主键子表维护，为2个（删除复选框和主记录ID）。如果为复选列之后为主键列，则根据主键字段数累积可能为前3,4，5个字段。具体情况具体分析。
        Private mbCanDownLoad As Boolean = False
        ''' <summary>
        ''' Used only as a factory for the elements ShowDGrid builds. oMenuRoot is created from it
        ''' but not appended to it, and oMenuRoot's OuterXml is what the DataSet reads.
        ''' </summary>
        Private oXml As New XmlDocument
        Private oMenuRoot As XmlElement
#End Region

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Me.thisstyle = CType(Session("GridStyleStructure"), inc.styleInfo)

            ' Without a connection the page reports an error and stops before the admin check
            ' below touches thisConn.
            If Session("conn") Is Nothing Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If

            ' Non-administrators get an empty response, because Response.End stops the request
            ' here.
            If Session("conn") Is Nothing OrElse (Not thisConn.m_stateForEsCore3.loginInfo.isAdmin) Then
                Response.End()
            End If

            ' A session flagged workByReplacer is refused the same way.
            If Session("conn") Is Nothing OrElse (Session("conn").workByReplacer) Then
                Response.End()
            End If

            If Not IsPostBack Then
                If Not mRm Is Nothing Then
                    Me.Page.DataBind()
                End If


                ' Client-side guard: the delete postback is cancelled unless IsSeledItem finds a
                ' ticked row in the grid.
                btnDel.Attributes.Add("onclick", "javascript:if(!IsSeledItem('dbGridDefinedUrl')) return false;")

                ' Page index and sort come back in the query string when the page is reopened from
                ' the edit popup. The literal "undefined" comes from an unset JavaScript value and
                ' is treated as absent.
                If Request("sSendDgridCurPage") <> "" And Request("sSendDgridCurPage") <> "undefined" Then
                    Me.ViewState("CurrentPageIndex") = Request("sSendDgridCurPage").Trim
                Else
                    Me.ViewState("CurrentPageIndex") = 0
                End If
                If Request("sSendDgridSortExp") <> "" And Request("sSendDgridSortExp") <> "undefined" Then
                    Me.ViewState("sDgridSortExp") = Request("sSendDgridSortExp").Trim
                Else
                    Me.ViewState("sDgridSortExp") = ""
                End If

                ShowDGrid(dbGridDefinedUrl, Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
                ' The delete button is hidden when the bound page has no rows.
                btnDel.Visible = dbGridDefinedUrl.Items.Count > 0

            End If
        End Sub

#Region "datagrid操作"

        ''' <summary>
        ''' Styles each row as it binds. Link controls in any cell get the Hbg size and colour. Data
        ''' rows get a client-side edit handler. Rows without a DataItem (header, footer, pager) get
        ''' the thbg size in px on every cell.
        ''' </summary>
        Private Sub dbGridDefinedUrl_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dbGridDefinedUrl.ItemDataBound
            Dim i As Integer
            Dim iColCnt As Integer = e.Item.Cells.Count
            For i = 0 To iColCnt - 1
                Dim tc As TableCell = e.Item.Cells.Item(i)
                If tc.Controls.Count > 0 Then
                    ' The type name is compared case-insensitively so that both LinkButton and the
                    ' DataGrid's own DataGridLinkButton are matched.
                    If String.Compare(tc.Controls(0).GetType().Name, "linkbutton", True) = 0 OrElse String.Compare(tc.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                        TryCast(tc.Controls(0), LinkButton).Style.Add("font-size", Me.thisstyle.HbgFontSize.ToString)
                        TryCast(tc.Controls(0), LinkButton).Style.Add("color", Me.thisstyle.HbgFontColor)
                    ElseIf String.Compare(tc.Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                        TryCast(tc.Controls(0), HyperLink).Style.Add("font-size", Me.thisstyle.HbgFontSize.ToString)
                        TryCast(tc.Controls(0), HyperLink).Style.Add("color", Me.thisstyle.HbgFontColor)
                    End If
                End If
            Next
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
                ' Cell 1 is the edit ButtonColumn. Its onclick opens the popup with the ID from
                ' the lbLinkId label plus page and sort, e.g.
                ' "12&sSendDgridCurPage=0&sSendDgridSortExp=name  desc". The trailing return false
                ' stops the button's own postback.
                If e.Item.Cells(1).Controls.Count > 0 Then
                    Dim lbLinkId As New Label
                    lbLinkId = CType(e.Item.FindControl("lbLinkId"), Label)
                    Dim iLinkId As String = lbLinkId.Text.Trim
                    Dim param As String = iLinkId & "&sSendDgridCurPage=" & Me.ViewState("CurrentPageIndex") & "&sSendDgridSortExp=" & Me.ViewState("sDgridSortExp")
                    CType(e.Item.Cells(1).Controls(0), LinkButton).Attributes.Add("onclick", "javascript:PopShowDUrl('EditRs','" + System.Web.HttpUtility.JavaScriptStringEncode(param) + "');return false;")
                End If
            End If

            ' Mouseover highlighting is used only when alternating row colours (turnflag "1",
            ' applied in ShowDGrid) are off.
            If thisstyle.turnflag <> "1" Then
                publicCls.SetGridBgColorOnMouseover(e.Item, thisstyle.thselBgColor, thisstyle.thoverColor, thisstyle.thoutColor)
            End If

            ' Header, footer and pager rows have no DataItem, and their styling ends the handler.
            If e.Item.DataItem Is Nothing Then
                iColCnt = e.Item.Cells.Count
                For i = 0 To iColCnt - 1
                    Dim tc As TableCell = e.Item.Cells.Item(i)
                    tc.Style.Add("font-size", Me.thisstyle.thbgFontSize.ToString + "px")
                    tc.Style.Add("color", Me.thisstyle.thbgFontColor)
                    If tc.Controls.Count > 0 Then
                        If String.Compare(tc.Controls(0).GetType().Name, "linkbutton", True) = 0 Or String.Compare(tc.Controls(0).GetType().Name, "datagridlinkbutton", True) = 0 Then
                            TryCast(tc.Controls(0), LinkButton).Style.Add("font-size", Me.thisstyle.thbgFontSize.ToString + "px")
                            TryCast(tc.Controls(0), LinkButton).Style.Add("color", Me.thisstyle.thbgFontColor)
                        ElseIf String.Compare(tc.Controls(0).GetType().Name, "HyperLink", True) = 0 Then
                            TryCast(tc.Controls(0), HyperLink).Style.Add("font-size", Me.thisstyle.thbgFontSize.ToString + "px")
                            TryCast(tc.Controls(0), HyperLink).Style.Add("color", Me.thisstyle.thbgFontColor)
                        End If
                    End If
                Next
                Exit Sub
            End If
        End Sub


        Private Sub btnDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDel.Click
            ' With nothing ticked, an error is reported and the grid is left as it is.
            If hidDelOuterLinkIds.Value = "" Then
                errWindow.errDebug(Me, 3859, mRm.GetString("S00062"), True)
                Exit Sub
            End If
            Dim otmpOuterLik As New ESOuterLinkRepo
            otmpOuterLik.Connect(thisConn.m_stateForEsCore3, "", "")
            ' The client fills the hidden field with IDs that each end in a comma, so the last
            ' character is dropped before splitting: "3,7," becomes IDs 3 and 7. Deletion stops at
            ' the first failure, and the earlier deletions stay done.
            Dim sContent As String = hidDelOuterLinkIds.Value.Trim
            sContent = Mid(sContent, 1, sContent.Length - 1)
            Dim aryContent() As String = Split(sContent, ",")
            Dim i As Integer
            For i = 0 To aryContent.Length() - 1
                If Not otmpOuterLik.Delete(CInt(aryContent(i))) Then
                    errWindow.errDebug(Me, otmpOuterLik.ErrNumber, otmpOuterLik.ErrDescription, True)
                    Exit Sub
                End If
            Next i

            ' After the alert the grid is rebound at the same page, and ShowDGrid lowers the index
            ' if the deletions removed the last page.
            Response.Write("<script type='text/javascript' language='javascript'>alert('" + mRm.GetString("S00401") + "');</script>")
            ShowDGrid(dbGridDefinedUrl, Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
            btnDel.Visible = dbGridDefinedUrl.Items.Count > 0
        End Sub

        ''' <summary>
        ''' Clicking the same column again flips the direction, while a new column always starts
        ''' descending. For example, clicking name twice gives "name  desc" and then "name  asc".
        ''' The result goes to sDgridSortExp, which ShowDGrid applies to its DataView and the edit
        ''' links pass to the popup.
        ''' </summary>
        Public Sub Sort_Grid(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
            'Sort the DataGrid by the chosen column
            If Me.ViewState("sSortExpType") <> "" And Me.ViewState("sSortExp") = e.SortExpression Then
                If Me.ViewState("sSortExpType") = "desc" Then
                    Me.ViewState("sSortExpType") = "asc"
                ElseIf Me.ViewState("sSortExpType") = "asc" Then
                    Me.ViewState("sSortExpType") = "desc"
                End If
            Else
                Me.ViewState("sSortExpType") = "desc"
            End If
            Me.ViewState("sSortExp") = e.SortExpression
            Dim sSort As String
            sSort = e.SortExpression & "  " & Me.ViewState("sSortExpType")
            Me.ViewState("sDgridSortExp") = sSort
            ShowDGrid(dbGridDefinedUrl, Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        End Sub

        ''' <summary>
        ''' Rebuilds the grid from scratch on every call. All links are fetched, and the DataGrid
        ''' pages the DataView itself using the page size from Application("pageSize").
        ''' </summary>
        Public Sub ShowDGrid(ByVal dbGrid As DataGrid, ByVal sCurPage As String, ByVal sSorExp As String)
            Dim i, j As Integer
            Dim iCnt As Integer
            Dim oOuterLink As New ESOuterLinks
            Dim bOutLinkRepo As New ESOuterLinkRepo
            Try
                bOutLinkRepo.Connect(thisConn.m_stateForEsCore3, "", "")
                oOuterLink = bOutLinkRepo.GetAll()
                If bOutLinkRepo.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, bOutLinkRepo.ErrNumber, bOutLinkRepo.ErrDescription, True)
                    Exit Sub
                End If

                iCnt = oOuterLink.Count
                ' With no links, the grid is bound empty and paging is reset to a single empty
                ' page before the method returns.
                If iCnt = 0 Then
                    oOuterLink = Nothing
                    dbGrid.DataBind()
                    lblRecordNum.Text = 0
                    Me.ViewState("PageCount") = 1
                    Me.ViewState("CurrentPageIndex") = 0
                    ShowButton()
                    Exit Sub
                End If
                Dim eOneRecord As XmlElement

                ' Each link becomes a link element with one attribute per property, under a links
                ' root.
                oMenuRoot = oXml.CreateElement("links")

                For i = 0 To oOuterLink.Count - 1
                    eOneRecord = oXml.CreateElement("link")
                    oMenuRoot.AppendChild(eOneRecord)

                    With oOuterLink(i)
                        eOneRecord.SetAttribute("id", .Id)
                        eOneRecord.SetAttribute("name", .Name)
                        eOneRecord.SetAttribute("class", .ClassName)
                        eOneRecord.SetAttribute("fullClass", .ClassFullName)
                        eOneRecord.SetAttribute("path", .Url)
                        eOneRecord.SetAttribute("LinkDesc", .Desc)
                        ' The flags are stored as display text, so the grid shows them, and sorts
                        ' them, as strings.
                        eOneRecord.SetAttribute("ifshow", IIf(.IfShow, "是", "否"))
                        eOneRecord.SetAttribute("ifOpen", IIf(.IfOpen, "是", "否"))
                        eOneRecord.SetAttribute("Parameters", .Paras)
                    End With
                Next i

                Dim dstmp As New System.Data.DataSet
                Dim tT As New System.Data.DataTable
                Dim stm As New StringReader(oMenuRoot.OuterXml)
                ' ReadXml in Auto mode infers one table from the repeated link elements, with a
                ' column per attribute, so Tables(0) holds one row per link. Sort expressions must
                ' use these attribute names.
                dstmp.ReadXml(stm, XmlReadMode.Auto)


                Dim dv As New DataView(dstmp.Tables(0))
                Dim iPgSize As Integer = CInt(Application("pageSize"))
                lblRecordNum.Text = iCnt
                ' The page count is at least 1. For example, 23 links with pageSize 10 give
                ' Ceiling(2.3) = 3, and a stored index of 5 is then clamped to 2.
                Me.ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / iPgSize))

                If Me.ViewState("CurrentPageIndex") >= Me.ViewState("PageCount") Then
                    Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1
                End If
                ' sCurPage is clamped separately because it, not the ViewState value, is what gets
                ' bound.
                If sCurPage >= Me.ViewState("PageCount") Then
                    sCurPage = Me.ViewState("PageCount") - 1
                End If

                With dbGrid
                    publicCls.DataStyleSet(dbGrid, Me.thisstyle)

                    ' Header texts come from the resource manager by column index, matching
                    ' colHeaderText.
                    .Columns(0).HeaderText = mRm.GetString("S00129")
                    ' Column 1 is a ButtonColumn, so its link text is set instead of a header.
                    CType(.Columns(1), ButtonColumn).Text = mRm.GetString("S00216")
                    .Columns(2).HeaderText = mRm.GetString("S00493")
                    .Columns(3).HeaderText = mRm.GetString("S00494")
                    .Columns(4).HeaderText = mRm.GetString("S00495")
                    .Columns(5).HeaderText = mRm.GetString("S00496")
                    .Columns(6).HeaderText = mRm.GetString("S00497")
                    .Columns(7).HeaderText = mRm.GetString("S00498")

                    .PageSize = iPgSize
                    .CurrentPageIndex = sCurPage
                    .DataSource = dv
                    ' The sort is set on the view before DataBind, so it takes effect only when
                    ' the grid allows sorting.
                    If .AllowSorting = True Then
                        dv.Sort = sSorExp
                    End If
                    .DataBind()

                    'datagrid样式
                    .Attributes.Add("style", "border:1px;margin-top: 20px;margin-left: 20px;margin-bottom: 10px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;width:96%;")
                    'datagrid样式
                End With

                ' Alternating colours are painted onto the rows of the current page only.
                If thisstyle.turnflag = "1" Then
                    iCnt = dbGrid.Items.Count
                    For j = 0 To iCnt - 1
                        If j Mod 2 = 0 Then
                            dbGrid.Items(j).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor1)
                        Else
                            dbGrid.Items(j).BackColor = System.Drawing.Color.FromName(thisstyle.turnColor2)
                        End If
                    Next
                End If

                ShowButton()
                ' Keeps a row selected: the first row when none is selected, and back to the first
                ' row when a shorter page leaves the old index out of range.
                If dbGrid.SelectedIndex = -1 And dbGrid.Items.Count > 0 Then
                    dbGrid.SelectedIndex = 0
                End If
                If dbGrid.SelectedIndex > dbGrid.Items.Count - 1 Then
                    dbGrid.SelectedIndex = 0
                End If

            Catch twe As System.Xml.XmlException
                ' The XML line number is passed as the error code. Either failure resets paging to
                ' a single empty page so that ShowButton stays consistent.
                errWindow.errDebug(Me, twe.LineNumber, twe.Message, True)
                lblRecordNum.Text = 0
                Me.ViewState("PageCount") = 1
                Me.ViewState("CurrentPageIndex") = 0
                ShowButton()
            Catch e As Exception
                errWindow.errDebug(Me, -3001, e.Message, True)
                lblRecordNum.Text = 0
                Me.ViewState("PageCount") = 1
                Me.ViewState("CurrentPageIndex") = 0
                ShowButton()
            End Try
        End Sub

        ''' <summary>
        ''' Turns a list like "a|1||b|2" into a query string for sPath. Pairs are split on "||" and
        ''' name from value on "|", giving "a=1&amp;b=2", and each pair must contain a "|". The
        ''' prefix is "?" when sPath has none, nothing when sPath ends with "?", and "&amp;" when it
        ''' already has a query.
        ''' </summary>
        Private Function GetParas(ByVal sPath As String, ByVal sPara As String) As String
            Dim aryPara() As String
            Dim aryTmp() As String
            Dim sPara_i As String
            Dim sResult As String
            If sPara = "" Then
                GetParas = ""
                Exit Function
            End If

            aryPara = Split(sPara, "||")
            Dim i As Integer
            Dim j As Integer
            j = UBound(aryPara)
            For i = 0 To j
                aryTmp = Split(aryPara(i), "|")
                ' A value equal to resource S00630 is replaced by the login name of the current
                ' user.
                If aryTmp(1) = mRm.GetString("S00630") Then aryTmp(1) = thisConn.UserLoginName
                sPara_i = aryTmp(0) & "=" & aryTmp(1)
                ' sResult starts as Nothing, which VB treats as equal to "", so the first pair
                ' gets no leading "&".
                sResult = IIf(sResult = "", sPara_i, sResult & "&" & sPara_i)
            Next i

            If InStr(1, sPath, "?") > 0 Then
                If sPath.IndexOf("?") = Len(sPath) - 1 Then
                    sResult = IIf(sResult = "", "", sResult)
                Else
                    sResult = IIf(sResult = "", "", "&" & sResult)
                End If
            Else
                sResult = IIf(sResult = "", "", "?" & sResult)
            End If

            GetParas = sResult
        End Function


        ''' <summary>
        ''' On page 1 first/previous show as plain labels instead of buttons, and on the last page
        ''' next/last do the same. With one page all four are labels. The label texts are compared
        ''' as numbers by late binding, so CurrentPageIndex and PageCount must be set before the
        ''' call.
        ''' </summary>
        Public Sub ShowButton()
            btnGo.Visible = True
            lblCurPage.Text = Me.ViewState("CurrentPageIndex") + 1
            lblPageNum.Text = Me.ViewState("PageCount")

            If lblCurPage.Text = 1 Then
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

        Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
            ' A missing PageCount means no grid has been built in this view state, so the input is
            ' cleared.
            If Me.ViewState("PageCount") Is Nothing Then
                txtCurPage.Text = ""
                Exit Sub
            End If
            ' Input is forced into 1..PageCount. For example, "abc" becomes 1, and 9 with 3 pages
            ' becomes 3, which is stored as the zero-based index 2.
            If IsNumeric(txtCurPage.Text) = False Then txtCurPage.Text = 1
            If CInt(txtCurPage.Text) > Me.ViewState("PageCount") Then
                txtCurPage.Text = Me.ViewState("PageCount")
            ElseIf txtCurPage.Text < 1 Then
                txtCurPage.Text = 1
            End If

            Me.ViewState("CurrentPageIndex") = txtCurPage.Text - 1
            ShowDGrid(dbGridDefinedUrl, Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        End Sub
#End Region


        ''' <summary>
        ''' The command arguments first, pre, next and last move lblCurPage, which is then turned
        ''' into the zero-based index. ShowDGrid clamps only an index that is too high, so staying
        ''' at 0 or above relies on ShowButton hiding first/previous on page 1.
        ''' </summary>
        Public Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
            Dim commandName As Object = e.CommandArgument
            If commandName = "first" Then
                lblCurPage.Text = 1
            ElseIf commandName = "pre" Then
                lblCurPage.Text = lblCurPage.Text - 1
            ElseIf commandName = "next" Then
                lblCurPage.Text = lblCurPage.Text + 1
            ElseIf commandName = "last" Then
                lblCurPage.Text = Me.ViewState("PageCount")
            End If

            Me.ViewState("CurrentPageIndex") = lblCurPage.Text - 1
            ShowDGrid(dbGridDefinedUrl, Me.ViewState("CurrentPageIndex"), Me.ViewState("sDgridSortExp"))
        End Sub

    End Class

End Namespace
