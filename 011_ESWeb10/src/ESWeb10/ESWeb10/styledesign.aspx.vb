' Builds a page for designing a DataGrid style and previews it on a grid filled with sample rows.
' On first load, Page_Load reads the stored style object from the session and uses Data_itemload
' to copy its values into the header, body and row-colour controls. On each postback, Page_Load
' re-applies the active tab from Session("tab") and calls grid_itemData, which rebuilds the
' preview from the current control values. During that binding, grid_itemDataBound adds
' mouse-hover scripts and collects byte counts, and grid_itemData then uses those counts to size
' the grid. The save button writes the control values through DataGridStyleRepo, and the restore
' button asks the same repository to resume.
#Region "Import Namespace"
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ESBaseWeb.FrmComon
Imports ESWeb10.ESWeb10.inc
#End Region

Namespace ESWeb10.ESWeb10
Public Class styledesign
    Inherits ESBasePage
#Region "page variants"
    Dim mbLocal As Boolean = True
    Private styleset As inc.styleInfo
    ''' <summary>
    ''' Collects one byte count per item bound to dbgrid1, written by grid_itemDataBound and read by
    ''' grid_itemData to size a fixed-width grid; it starts empty because each request gets a new
    ''' page instance.
    ''' </summary>
    Private varrayList As New List(Of String)
    Private v As Integer
    ''' <summary>
    ''' Style loaded from the session; it is reassigned at the start of every request because page
    ''' fields do not survive between requests.
    ''' </summary>
    Private thisstyle As inc.styleInfo
#End Region


    ''' <summary>
    ''' Every path first requires Session("conn"); if it is missing, an error window is raised and
    ''' nothing else runs. The first load fills the controls from the stored style, while postbacks
    ''' keep the posted control values and only redraw the tab and preview.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        thisstyle = Session.Item("GridStyleStructure")
        If Not IsPostBack Then
            ' Page-level binding expressions are evaluated only when the resource manager is
            ' available.
            If mRm IsNot Nothing Then
                Page.DataBind()
            End If
            If Not Session.Item("conn") Is Nothing Then
            Else
                Call errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If
            DBTitle()
            ' The preview panel stays hidden and empty until the preview button (btn_ll) shows it.
            panelMain.Visible = False
            If panelMain.Controls.Count > 0 Then
                panelMain.Controls.Clear()
            End If
            ' Runs only on the first load; on a postback it would overwrite the user's edits with
            ' the stored values.
            Call Data_itemload()
        Else
            If Not Session.Item("conn") Is Nothing Then
            Else
                Call errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If
            ' Session("tab") holds the key written by DBTitle, DBClumn or DBYuanshi. If no key
            ' matches (for example, none was ever set), none of them runs.
            If Session.Item("tab") = "tabs0" Then
                DBTitle()
            Else
                If Session.Item("tab") = "tabs1" Then
                    DBClumn()
                Else
                    If Session.Item("tab") = "tabs2" Then
                        DBYuanshi()
                    End If
                End If
            End If
            ' The preview is rebuilt from the current control values on every postback, so any
            ' style change shows after the next round trip.
            Call grid_itemData()
        End If
    End Sub

    ''' <summary>
    ''' Returns a DataView over eight columns whose header texts come from the resource manager,
    ''' filled with fixed sample values that serve only as preview content.
    ''' </summary>
    Public Function CreateDataSource() As ICollection
        Dim dr As DataRow
        Dim dt As New DataTable()
        Dim dv As DataView
        Dim i As Integer

        dt.Columns.Add(New DataColumn(mRm.GetString("S00543"), GetType(String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("S00544"), GetType(String)))
        ' The third column is typed DateTime, so the string sample value assigned to it below is
        ' converted when the row is filled.
        dt.Columns.Add(New DataColumn(mRm.GetString("S00545"), GetType(DateTime)))
        dt.Columns.Add(New DataColumn(mRm.GetString("S00546"), GetType(String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("S00547"), GetType(String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("S00548"), GetType(String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("S00549"), GetType(String)))
        dt.Columns.Add(New DataColumn(mRm.GetString("S00550"), GetType(String)))
        ' The bounds 0 To 10 are inclusive, which yields 11 identical rows.
        For i = 0 To 10
            dr = dt.NewRow()
            dr(0) = mRm.GetString("S00553")
            dr(1) = "080409001"
            dr(2) = "2008-4-9"
            dr(3) = "Admin"
            dr(4) = mRm.GetString("S00551")
            dr(5) = "KH001"
            dr(6) = mRm.GetString("S00552")
            dr(7) = "-"
            dt.Rows.Add(dr)
        Next
        dv = New DataView(dt)
        Return dv
    End Function


    ''' <summary>
    ''' Runs for every item that dbgrid1 binds, not only data rows. It adds client hover scripts
    ''' when alternating colours are off, and it always records the item's byte count in varrayList.
    ''' </summary>
    Private Sub grid_itemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Dim i, f As Integer
        Dim charSet As System.Text.Encoding
        Dim c As Integer
        ' When alternating row colours are on (rdo_yes), no hover script is added; only the byte
        ' count below is recorded.
        If rdo_yes.Checked = True Then
        Else
            ' Header and footer items fail this test, so only data rows get mouse scripts.
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
                ' The selection colour and hover colour are compared trimmed and
                ' case-insensitively, so "#FFF5D7" and "#fff5d7" count as equal.
                If Me.txt_sel1.Text.ToString.Trim.ToLower <> Me.txt_sel2.Text.ToString.Trim.ToLower Then
                    ' The script assigns the selection colour to a scratch div so that the browser
                    ' normalises it to the same form as the row's style. A row whose background
                    ' equals that colour is the selected row and is left alone; other rows take
                    ' the hover colour on mouseover and return to the body background colour on
                    ' mouseout.
                    e.Item.Attributes.Add("onmouseover", "var d=document.createElement('div');d.style.backgroundColor='" + System.Web.HttpUtility.JavaScriptStringEncode(Me.txt_sel1.Text.ToString.Trim.ToLower) + "';if(d.style.backgroundColor!=this.style.backgroundColor){this.style.backgroundColor='" + System.Web.HttpUtility.JavaScriptStringEncode(Me.txt_sel2.Text.ToString.Trim) + "'}")
                    e.Item.Attributes.Add("onmouseout", "var d=document.createElement('div');d.style.backgroundColor='" + System.Web.HttpUtility.JavaScriptStringEncode(Me.txt_sel1.Text.ToString.Trim.ToLower) + "';if(d.style.backgroundColor!=this.style.backgroundColor){this.style.backgroundColor='" + System.Web.HttpUtility.JavaScriptStringEncode(Me.txt_colbgcolor.Text.ToString.Trim) + "'}")
                Else
                    ' When the hover and selection colours are equal, a plain script is enough,
                    ' because hovering the selected row does not change its colour.
                    e.Item.Attributes.Add("onmouseover", "this.style.backgroundColor='" + System.Web.HttpUtility.JavaScriptStringEncode(Me.txt_sel2.Text.ToString.Trim) + "'")
                    ' The selected row gets no mouseout script, so it keeps the selection colour
                    ' instead of reverting to the body background.
                    If dbgrid1.SelectedIndex <> e.Item.ItemIndex Then
                        e.Item.Attributes.Add("onmouseout", "this.style.backgroundColor='" + System.Web.HttpUtility.JavaScriptStringEncode(Me.txt_colbgcolor.Text.ToString.Trim) + "'")
                    End If
                End If
            End If
        End If
        ' Sums the encoded byte length of every cell's text. For example, if the cells held only
        ' "Admin" and "KH001", the sum would be 5 + 5 = 10.
        c = 0
        For i = 0 To e.Item.Cells.Count - 1
            ' Encoding.Default is the system ANSI code page here, so on a double-byte code page
            ' each such character counts as two bytes, which widens the computed grid.
            charSet = System.Text.Encoding.Default
            c = c + charSet.GetByteCount(e.Item.Cells(i).Text)
        Next
        ' Stored as a string; grid_itemData compares it with an Integer, which forces a numeric
        ' comparison.
        varrayList.Add(CStr(c))
    End Sub
    ''' <summary>
    ''' Page_Load has already rebuilt the grid on this postback; this call shows the panel and
    ''' rebuilds the grid again.
    ''' </summary>
    Private Sub btn_ll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_ll.Click
        panelMain.Visible = True
        Call grid_itemData()
    End Sub

    ''' <summary>
    ''' Asks the repository to resume, then shows a success message, or a failure message followed
    ''' by the repository's error description, and makes the message visible in both cases.
    ''' </summary>
    Private Sub btn_huifu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_huifu.Click
        Dim con102010 As New DataGridStyleRepo
        con102010.Connect(thisConn.m_stateForEsCore3, "", "")
        If con102010.ToResume = False Then
            message.InnerHtml = mRm.GetString("S00557") + "," + con102010.ErrDescription
            message.Style("display") = ""
        Else
            message.InnerHtml = mRm.GetString("S00556")
            message.Style("display") = ""
        End If
    End Sub

    ''' <summary>
    ''' Applies the current control values to dbgrid1's header, body, selection, page-size and width
    ''' settings, binds the sample data, and then adjusts row colours and the selected index. The
    ''' header font-size combo must hold a bare number.
    ''' </summary>
    Private Sub grid_itemData()
        Dim i As Integer
        Dim flowcolumn As Integer
        Dim jffh As Integer
        Dim max As Integer
        Dim max1 As Integer
        Dim itemcount As Integer
        With Me.dbgrid1
            '添加数据源并绑定
            .DataSource = CreateDataSource()
            '设置边框填充
            .CellPadding = 3
            ' Each empty colour box below falls back to a fixed default, so blank input still
            ' gives a usable preview.
            .CellSpacing = 0
            If Me.txt_titbgcolor.Text = "" Then
                .HeaderStyle.BackColor = System.Drawing.Color.FromName("#c9d7e4")
            Else
                .HeaderStyle.BackColor = System.Drawing.Color.FromName(Me.txt_titbgcolor.Text.ToString.Trim)
            End If

            If Me.txt_titfontcolor.Text = "" Then
                .HeaderStyle.ForeColor = System.Drawing.Color.FromName("#000000")
            Else
                .HeaderStyle.ForeColor = System.Drawing.Color.FromName(Me.txt_titfontcolor.Text.ToString.Trim)
            End If
            .HeaderStyle.Font.Name = Me.cbo_fontname.SelectedValue.ToString.Trim
            ' The combo holds a bare number, and "px" is appended, so "12" becomes a 12-pixel
            ' font.
            .HeaderStyle.Font.Size = FontUnit.Parse(Me.cbo_fontsize.SelectedValue.ToString.Trim + "px")
            If Me.txt_height.Text = "" Then
                ' A number without a unit parses as pixels, so "24" means 24px.
                .HeaderStyle.Height = Unit.Parse("24")
            Else
                ' User text such as "30" or "30px" is accepted here; text that Unit.Parse cannot
                ' read makes the parse fail.
                .HeaderStyle.Height = Unit.Parse(Me.txt_height.Text.ToString.Trim)
            End If
            If Me.rdo_boldYes.Checked = True Then
                .HeaderStyle.Font.Bold = True
            Else
                .HeaderStyle.Font.Bold = False
            End If
            If Me.rdo_ItalicYes.Checked = True Then
                .HeaderStyle.Font.Italic = True
            Else
                .HeaderStyle.Font.Italic = False
            End If
            If Me.rdo_OverlineYes.Checked = True Then
                .HeaderStyle.Font.Overline = True
            Else
                .HeaderStyle.Font.Overline = False
            End If
            If Me.rdo_UnderlineYes.Checked = True Then
                .HeaderStyle.Font.Underline = True
            Else
                .HeaderStyle.Font.Underline = False
            End If
            If Me.rdo_StrikeoutYes.Checked = True Then
                .HeaderStyle.Font.Strikeout = True
            Else
                .HeaderStyle.Font.Strikeout = False
            End If
            ' Only two alignments are possible: Center when the Center option is checked, and Left
            ' otherwise.
            If Me.rdo_Center.Checked = True Then
                .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            Else
                .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            End If

            If Me.txt_colbgcolor.Text = "" Then
                .ItemStyle.BackColor = System.Drawing.Color.FromName("#ffffff")
            Else
                .ItemStyle.BackColor = System.Drawing.Color.FromName(Me.txt_colbgcolor.Text.ToString.Trim)
            End If
            If Me.txt_colfontcolor.Text = "" Then
                .ItemStyle.ForeColor = System.Drawing.Color.FromName("#000000")
            Else
                .ItemStyle.ForeColor = System.Drawing.Color.FromName(Me.txt_colfontcolor.Text.ToString.Trim)
            End If
            .ItemStyle.Font.Size = FontUnit.Parse(Me.cbo_hfontsize.SelectedValue.ToString.Trim + "px")
            .ItemStyle.Font.Name = Me.cbo_hfontname.SelectedValue.ToString.Trim

            If Me.txt_Hheight.Text = "" Then
                .ItemStyle.Height = Unit.Parse("24")
            Else
                .ItemStyle.Height = Unit.Parse(Me.txt_Hheight.Text.ToString.Trim)
            End If

            If Me.rdo_HBoldYes.Checked = True Then
                .ItemStyle.Font.Bold = True
            Else
                .ItemStyle.Font.Bold = False
            End If

            If Me.rdo_HItalicYes.Checked = True Then
                .ItemStyle.Font.Italic = True
            Else
                .ItemStyle.Font.Italic = False
            End If

            If Me.rdo_HOverlineYes.Checked = True Then
                .ItemStyle.Font.Overline = True
            Else
                .ItemStyle.Font.Overline = False
            End If

            If Me.rdo_HUnderlineYes.Checked = True Then
                .ItemStyle.Font.Underline = True
            Else
                .ItemStyle.Font.Underline = False
            End If

            If Me.rdo_HStrikeoutYes.Checked = True Then
                .ItemStyle.Font.Strikeout = True
            Else
                .ItemStyle.Font.Strikeout = False
            End If
            If Me.rdo_HCenter.Checked = True Then
                .ItemStyle.HorizontalAlign = HorizontalAlign.Center
            Else
                .ItemStyle.HorizontalAlign = HorizontalAlign.Left
            End If
            ' With alternating colours off, the selection and hover inputs are shown and the
            ' alternating-colour inputs are hidden, the reverse of the rdo_yes branch below.
            If Me.rdo_no.Checked = True Then
                Me.rdo_yes.Checked = False
                Me.pnl_sel.Style("display") = ""
                Me.pnl_sel2.Style("display") = ""
                Me.pnl_sel3.Style("display") = ""
                Me.pnl_sel4.Style("display") = ""
                Me.pnl_turn.Style("display") = "none"
                Me.pnl_turn2.Style("display") = "none"
                Me.pnl_turn3.Style("display") = "none"
                Me.pnl_turn4.Style("display") = "none"
                ' Lower-cased to match the colour that the hover script compares against, so the
                ' script recognises the selected row.
                .SelectedItemStyle.BackColor = System.Drawing.Color.FromName(Me.txt_sel1.Text.ToString.Trim.ToLower())
            End If
            ' An empty box, or a value below 1 (Val returns 0 for non-numeric text such as "abc"),
            ' falls back to 10. Otherwise Val's result is assigned, so "7.9" becomes 8 on
            ' conversion to Integer.
            If Me.txt_rowmax.Text = "" Then
                .PageSize = 10
            ElseIf Val(Me.txt_rowmax.Text.ToString.Trim) < 1 Then
                .PageSize = 10
            Else
                .PageSize = Val(Me.txt_rowmax.Text.ToString.Trim)
            End If

            ' The handler must be attached before DataBind so that hover scripts and byte counts
            ' are produced during binding; each call attaches another handler for the rest of the
            ' request.
            AddHandler .ItemDataBound, New System.Web.UI.WebControls.DataGridItemEventHandler(AddressOf grid_itemDataBound)
            '绑定数据
            .DataBind()
            ' rdo_tbzh selects a 100% width; otherwise the width is derived from the longest row.
            If Me.rdo_tbzh.Checked = True Then
                .Width = Unit.Parse("100%")
            Else
                max = 0
                For i = 0 To varrayList.Count - 1
                    ' varrayList holds strings, and comparing one with the Integer max converts it
                    ' to a number, so "60" > 9 holds numerically rather than as text.
                    If varrayList.Item(i) > max Then
                        max = varrayList.Item(i)
                    End If
                Next
                ' Width equals the largest byte count times (font size minus 1), taken for both
                ' header and body sizes, with the larger result used in pixels. For example, max
                ' 60, header size 12 and body size 14 give 660 and 780, so the width is 780px.
                jffh = max * (Val(cbo_fontsize.SelectedValue) - 1)
                max1 = max * (Val(cbo_hfontsize.SelectedValue) - 1)
                If jffh > max1 Then
                    .Width = Unit.Parse(jffh.ToString)
                Else
                    .Width = Unit.Parse(max1.ToString)
                End If
            End If
        End With
        ' Alternating colours are set on the bound items after DataBind, and each row's own
        ' BackColor overrides the body background from ItemStyle.
        If Me.rdo_yes.Checked = True Then
            Me.rdo_no.Checked = False
            Me.pnl_sel.Style("display") = "none"
            Me.pnl_sel2.Style("display") = "none"
            Me.pnl_sel3.Style("display") = "none"
            Me.pnl_sel4.Style("display") = "none"
            Me.pnl_turn.Style("display") = ""
            Me.pnl_turn2.Style("display") = ""
            Me.pnl_turn3.Style("display") = ""
            Me.pnl_turn4.Style("display") = ""
            itemcount = Me.dbgrid1.Items.Count
            For flowcolumn = 0 To itemcount - 1
                '判断按奇偶行来添加跳颜色
                If flowcolumn Mod 2 = 0 Then
                    ' Even indexes (0, 2, 4, ...) take the first colour, and odd indexes take the
                    ' second.
                    Me.dbgrid1.Items(flowcolumn).BackColor = System.Drawing.Color.FromName(Me.txt_jx1.Text.ToString.Trim())
                Else
                    Me.dbgrid1.Items(flowcolumn).BackColor = System.Drawing.Color.FromName(Me.txt_jx2.Text.ToString.Trim())
                End If
            Next
        End If


        ' With rows present and nothing selected, the first row is selected. grid_itemDataBound
        ' reads SelectedIndex while binding, so an index set here takes effect on the next bind.
        If Me.dbgrid1.SelectedIndex = -1 And Me.dbgrid1.Items.Count > 0 Then

            Me.dbgrid1.SelectedIndex = 0
        End If
        ' An index past the last row, for example after fewer rows are bound, is reset to the
        ' first row.
        If Me.dbgrid1.SelectedIndex > Me.dbgrid1.Items.Count - 1 Then
            Me.dbgrid1.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Fills both font-name lists and copies every field of the session style into the controls,
    ''' substituting a default whenever a field is empty or zero. It requires thisstyle to be set
    ''' and is called only on the first load.
    ''' </summary>
    Public Function Data_itemload()

        '绑定文本及背景颜色到下拉框
        If mRm.GetString("S00560") <> "" Then
            ' Each localized font name that is not empty goes into both the header and body lists
            ' in the same order, so both offer the same choices.
            Me.cbo_fontname.Items.Add(mRm.GetString("S00560"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00560"))
        End If
        If mRm.GetString("S00561") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00561"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00561"))
        End If
        If mRm.GetString("S00562") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00562"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00562"))
        End If
        If mRm.GetString("S00563") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00563"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00563"))
        End If
        If mRm.GetString("S00564") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00564"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00564"))
        End If
        If mRm.GetString("S00565") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00565"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00565"))
        End If
        If mRm.GetString("S00566") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00566"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00566"))
        End If
        If mRm.GetString("S00567") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00567"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00567"))
        End If
        If mRm.GetString("S00568") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00568"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00568"))
        End If
        If mRm.GetString("S00569") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00569"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00569"))
        End If
        If mRm.GetString("S00570") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00570"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00570"))
        End If
        If mRm.GetString("S00571") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00571"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00571"))
        End If
        If mRm.GetString("S00572") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00572"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00572"))
        End If
        If mRm.GetString("S00573") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00573"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00573"))
        End If
        If mRm.GetString("S00574") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00574"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00574"))
        End If
        If mRm.GetString("S00575") <> "" Then
            Me.cbo_fontname.Items.Add(mRm.GetString("S00575"))
            Me.cbo_hfontname.Items.Add(mRm.GetString("S00575"))
        End If

        ' An empty stored colour falls back to the same default that grid_itemData uses for an
        ' empty box.
        If Me.thisstyle.thBgColor = "" Then
            Me.txt_titbgcolor.Text = "#c9d7e4"
        Else
            Me.txt_titbgcolor.Text = Me.thisstyle.thBgColor
        End If

        If Me.thisstyle.thbgFontColor = "" Then
            Me.txt_titfontcolor.Text = "#000000"
        Else
            Me.txt_titfontcolor.Text = Me.thisstyle.thbgFontColor
        End If
        ' The stored name must match an entry of the list, or the list rejects the selection.
        If Me.thisstyle.thbgFontName.Trim = "" Then
            Me.cbo_fontname.SelectedValue = "Arial"
        Else
            Me.cbo_fontname.SelectedValue = Me.thisstyle.thbgFontName
        End If

        ' The font size is tested through its string form, and an empty value falls back to 12,
        ' which must also exist in the size list.
        If Me.thisstyle.thbgFontSize.ToString = "" Then
            Me.cbo_fontsize.SelectedValue = 12
        Else
            Me.cbo_fontsize.SelectedValue = Me.thisstyle.thbgFontSize
        End If
        ' Any nonzero stored flag counts as on, and each Yes/No pair is set explicitly so that
        ' exactly one option of the pair is checked.
        If Me.thisstyle.setBold <> 0 Then
            Me.rdo_boldYes.Checked = True
            Me.rdo_boldNo.Checked = False
        Else
            Me.rdo_boldNo.Checked = True
            Me.rdo_boldYes.Checked = False
        End If
        If Me.thisstyle.setItalic <> 0 Then
            Me.rdo_ItalicYes.Checked = True
            Me.rdo_ItalicNo.Checked = False
        Else
            Me.rdo_ItalicNo.Checked = True
            Me.rdo_ItalicYes.Checked = False
        End If
        If Me.thisstyle.setOverline <> 0 Then
            Me.rdo_OverlineYes.Checked = True
            Me.rdo_OverlineNo.Checked = False
        Else
            Me.rdo_OverlineNo.Checked = True
            Me.rdo_OverlineYes.Checked = False
        End If
        If Me.thisstyle.setUnderline <> 0 Then
            Me.rdo_UnderlineYes.Checked = True
            Me.rdo_UnderlineNo.Checked = False
        Else
            Me.rdo_UnderlineNo.Checked = True
            Me.rdo_UnderlineYes.Checked = False
        End If
        If Me.thisstyle.setStrikeout <> 0 Then
            Me.rdo_StrikeoutYes.Checked = True
            Me.rdo_StrikeoutNo.Checked = False
        Else
            Me.rdo_StrikeoutNo.Checked = True
            Me.rdo_StrikeoutYes.Checked = False
        End If
        ' A zero height means unset and shows as 24, matching the grid's fallback for an empty
        ' height.
        If Me.thisstyle.theight = 0 Then
            Me.txt_height.Text = 24
        Else
            Me.txt_height.Text = Me.thisstyle.theight
        End If

        ' Header centring is on only when the stored flag is exactly 1, whereas body centring
        ' below accepts any nonzero value; save writes 1 or 0 for both.
        If Me.thisstyle.setClrj = 1 Then
            Me.rdo_Center.Checked = True
            Me.rdo_Left.Checked = False
        Else
            Me.rdo_Left.Checked = True
            Me.rdo_Center.Checked = False
        End If

        If Me.thisstyle.HbgColor = "" Then
            Me.txt_colbgcolor.Text = "#ffffff"
        Else
            Me.txt_colbgcolor.Text = Me.thisstyle.HbgColor
        End If

        If Me.thisstyle.HbgFontColor = "" Then
            Me.txt_colfontcolor.Text = "#000000"
        Else
            Me.txt_colfontcolor.Text = Me.thisstyle.HbgFontColor
        End If
        If Me.thisstyle.HbgFontName = "" Then
            Me.cbo_hfontname.SelectedValue = "Arial"
        Else
            Me.cbo_hfontname.SelectedValue = Me.thisstyle.HbgFontName
        End If

        If Me.thisstyle.HbgFontSize = 0 Then
            Me.cbo_hfontsize.SelectedValue = 12
        Else
            Me.cbo_hfontsize.SelectedValue = Me.thisstyle.HbgFontSize
        End If
        If Me.thisstyle.setHBold <> 0 Then
            Me.rdo_HBoldYes.Checked = True
            Me.rdo_HBoldNo.Checked = False
        Else
            Me.rdo_HBoldNo.Checked = True
            Me.rdo_HBoldYes.Checked = False
        End If
        If Me.thisstyle.setHItalic <> 0 Then
            Me.rdo_HItalicYes.Checked = True
            Me.rdo_HItalicNo.Checked = False
        Else
            Me.rdo_HItalicNo.Checked = True
            Me.rdo_HItalicYes.Checked = False
        End If
        If Me.thisstyle.setHOverline <> 0 Then
            Me.rdo_HOverlineYes.Checked = True
            Me.rdo_HOverlineNo.Checked = False
        Else
            Me.rdo_HOverlineNo.Checked = True
            Me.rdo_HOverlineYes.Checked = False
        End If
        If Me.thisstyle.setHUnderline <> 0 Then
            Me.rdo_HUnderlineYes.Checked = True
            Me.rdo_HUnderlineNo.Checked = False
        Else
            Me.rdo_HUnderlineNo.Checked = True
            Me.rdo_HUnderlineYes.Checked = False
        End If
        If Me.thisstyle.setHStrikeout <> 0 Then
            Me.rdo_HStrikeoutYes.Checked = True
            Me.rdo_HStrikeoutNo.Checked = False
        Else
            Me.rdo_HStrikeoutNo.Checked = True
            Me.rdo_HStrikeoutYes.Checked = False
        End If
        If Me.thisstyle.setHClrj <> 0 Then
            Me.rdo_HCenter.Checked = True
            Me.rdo_HLeft.Checked = False
        Else
            Me.rdo_HLeft.Checked = True
            Me.rdo_HCenter.Checked = False
        End If

        ' A nonzero width flag selects the 100% width option, the flag that save writes from
        ' rdo_tbzh.
        If Me.thisstyle.setHWeight <> 0 Then
            Me.rdo_tbzh.Checked = True
            Me.rdo_tbgd.Checked = False
        Else
            Me.rdo_tbgd.Checked = True
            Me.rdo_tbzh.Checked = False
        End If

        ' A nonzero flag turns on alternating row colours, and the panel display settings mirror
        ' those that grid_itemData applies for rdo_yes and rdo_no.
        If Me.thisstyle.turnflag <> 0 Then
            Me.rdo_yes.Checked = True
            Me.rdo_no.Checked = False
            Me.pnl_sel.Style("display") = "none"
            Me.pnl_sel2.Style("display") = "none"
            Me.pnl_sel3.Style("display") = "none"
            Me.pnl_sel4.Style("display") = "none"
            Me.pnl_turn.Style("display") = ""
            Me.pnl_turn2.Style("display") = ""
            Me.pnl_turn3.Style("display") = ""
            Me.pnl_turn4.Style("display") = ""
        Else
            Me.rdo_no.Checked = True
            Me.rdo_yes.Checked = False
            Me.pnl_sel.Style("display") = ""
            Me.pnl_sel2.Style("display") = ""
            Me.pnl_sel3.Style("display") = ""
            Me.pnl_sel4.Style("display") = ""
            Me.pnl_turn.Style("display") = "none"
            Me.pnl_turn2.Style("display") = "none"
            Me.pnl_turn3.Style("display") = "none"
            Me.pnl_turn4.Style("display") = "none"
        End If


        ' The alternating-colour defaults are "white" for even rows and "#E1E8EF" for odd rows.
        If Me.thisstyle.turnColor1 = "" Then
            Me.txt_jx1.Text = "white"
        Else
            Me.txt_jx1.Text = Me.thisstyle.turnColor1
        End If

        If Me.thisstyle.turnColor2 = "" Then
            Me.txt_jx2.Text = "#E1E8EF"

        Else
            Me.txt_jx2.Text = Me.thisstyle.turnColor2
        End If

        ' The default selection colour is "#fff5d7", and the default hover colour below is
        ' "#E1E8EF".
        If Me.thisstyle.thselBgColor = "" Then
            Me.txt_sel1.Text = "#fff5d7"
        Else
            Me.txt_sel1.Text = Me.thisstyle.thselBgColor
        End If

        If Me.thisstyle.thoverColor = "" Then
            Me.txt_sel2.Text = "#E1E8EF"
        Else
            Me.txt_sel2.Text = Me.thisstyle.thoverColor
        End If

        If Me.thisstyle.Htheight = 0 Then
            Me.txt_Hheight.Text = 24
        Else
            Me.txt_Hheight.Text = Me.thisstyle.Htheight
        End If

        ' A zero page size shows as 15 here; grid_itemData's fallback of 10 applies only to an
        ' empty or sub-1 box.
        If Me.thisstyle.pageSize = 0 Then
            Me.txt_rowmax.Text = 15
        Else
            Me.txt_rowmax.Text = Me.thisstyle.pageSize
        End If

    End Function

    ''' <summary>
    ''' Each tab button only switches the visible tab; control values are unaffected.
    ''' </summary>
    Private Sub btn_title_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_title.Click
        Call DBTitle()
    End Sub

    Private Sub tbn_clumn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbn_clumn.Click
        Call DBClumn()
    End Sub

    Private Sub btn_yuanshi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_yuanshi.Click
        Call DBYuanshi()
    End Sub
    ''' <summary>
    ''' Shows the header-style tab and marks it active. Writing "tabs0" to Session("tab") lets
    ''' Page_Load restore this tab on later postbacks.
    ''' </summary>
    Private Sub DBTitle()
        Me.message.InnerHtml = ""
        Session.Item("tab") = "tabs0"
        Me.Tabs0.Style("display") = ""
        Me.Tabs1.Style("display") = "none"
        Me.Tabs2.Style("display") = "none"
        ' On the header and body tabs, the save and preview cells and the message are shown, and
        ' the restore cell is hidden.
        Me.td_save.Style("display") = ""
        Me.td_ll.Style("display") = ""
        Me.message.Style("display") = ""
        Me.td_huifu.Style("display") = "none"

        ' The active tab's button and cell both get the "titlemouseover" class; the other two get
        ' "tabtitle".
        Me.btn_title.CssClass = "titlemouseover"
        Me.tbn_clumn.CssClass = "tabtitle"
        Me.btn_yuanshi.CssClass = "tabtitle"

        Me.TabTitle0.Attributes("class") = "titlemouseover"
        Me.TabTitle1.Attributes("class") = "tabtitle"
        Me.TabTitle2.Attributes("class") = "tabtitle"
    End Sub
    ''' <summary>
    ''' Same as DBTitle, but for the body-style tab, with the session key "tabs1".
    ''' </summary>
    Private Sub DBClumn()
        Me.message.InnerHtml = ""
        Session.Item("tab") = "tabs1"
        Me.Tabs0.Style("display") = "none"
        Me.Tabs1.Style("display") = ""
        Me.Tabs2.Style("display") = "none"
        Me.td_save.Style("display") = ""
        Me.td_ll.Style("display") = ""
        Me.message.Style("display") = ""
        Me.td_huifu.Style("display") = "none"


        Me.btn_title.CssClass = "tabtitle"
        Me.tbn_clumn.CssClass = "titlemouseover"
        Me.btn_yuanshi.CssClass = "tabtitle"

        Me.TabTitle0.Attributes("class") = "tabtitle"
        Me.TabTitle1.Attributes("class") = "titlemouseover"
        Me.TabTitle2.Attributes("class") = "tabtitle"
    End Sub
    ''' <summary>
    ''' Shows the restore tab ("tabs2") and reverses the button visibility of the other tabs.
    ''' </summary>
    Private Sub DBYuanshi()
        Me.message.InnerHtml = ""
        Session.Item("tab") = "tabs2"
        Me.Tabs0.Style("display") = "none"
        Me.Tabs1.Style("display") = "none"
        Me.Tabs2.Style("display") = ""
        ' Save, preview and the message are hidden, and only the restore cell is shown, so saving
        ' and resuming are never offered on the same tab.
        Me.td_save.Style("display") = "none"
        Me.td_ll.Style("display") = "none"
        Me.message.Style("display") = "none"
        Me.td_huifu.Style("display") = ""
        Me.btn_title.CssClass = "tabtitle"
        Me.tbn_clumn.CssClass = "tabtitle"
        Me.btn_yuanshi.CssClass = "titlemouseover"

        Me.TabTitle0.Attributes("class") = "tabtitle"
        Me.TabTitle1.Attributes("class") = "tabtitle"
        Me.TabTitle2.Attributes("class") = "titlemouseover"
    End Sub
    ''' <summary>
    ''' Copies every control value into a new DataGridStyle and saves it through the repository.
    ''' Text values are only trimmed and are not validated before saving.
    ''' </summary>
    Private Sub btn_save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_save.Click
        Dim style As New DataGridStyle
        With style
            .TitBackColor = Me.txt_titbgcolor.Text.ToString.Trim

            .TitFontColor = Me.txt_titfontcolor.Text.ToString.Trim

            .TitFontName = Me.cbo_fontname.SelectedValue.ToString.Trim

            ' Font size and height are passed as trimmed text taken from the combo or box.
            .TitFontSize = Me.cbo_fontsize.SelectedValue.ToString.Trim

            .TitHeight = Me.txt_height.Text.ToString.Trim

            ' Each checked option is saved as 1 and each unchecked one as 0, which Data_itemload
            ' reads back as nonzero for on.
            If Me.rdo_boldYes.Checked = True Then
                .TitBold = 1
            Else
                .TitBold = 0
            End If
            If Me.rdo_ItalicYes.Checked = True Then
                .TitItalic = 1
            Else
                .TitItalic = 0
            End If
            If Me.rdo_OverlineYes.Checked = True Then
                .TitOverLine = 1
            Else
                .TitOverLine = 0
            End If

            If Me.rdo_UnderlineYes.Checked = True Then
                .TitUnderLine = 1
            Else
                .TitUnderLine = 0
            End If
            If Me.rdo_StrikeoutYes.Checked = True Then
                .TitStrikeout = 1
            Else
                .TitStrikeout = 0
            End If
            ' Centre alignment is saved as 1, which is the only value Data_itemload reads back as
            ' centred for the header.
            If Me.rdo_Center.Checked = True Then
                .TitClrj = 1
            Else
                .TitClrj = 0
            End If

            .CInBackColor = Me.txt_colbgcolor.Text.ToString.Trim

            .CInFontColor = Me.txt_colfontcolor.Text.ToString.Trim

            .CInFontName = Me.cbo_hfontname.SelectedValue.ToString.Trim
            .CInFontSize = Me.cbo_hfontsize.SelectedValue.ToString.Trim
            .CInHeight = Me.txt_Hheight.Text.ToString.Trim
            ' The row count is saved as typed. An empty value reloads as 15 only if the repository
            ' stores it as zero, which this code does not show.
            .CInRowNum = Me.txt_rowmax.Text.ToString.Trim


            .CInTurnOne = Me.txt_jx1.Text.ToString.Trim
            .CInTurnTwo = Me.txt_jx2.Text.ToString.Trim
            .CInSelect = Me.txt_sel1.Text.ToString.Trim
            .CInOver = Me.txt_sel2.Text.ToString.Trim

            If Me.rdo_HBoldYes.Checked = True Then
                .CInBold = 1
            Else
                .CInBold = 0
            End If

            If Me.rdo_HItalicYes.Checked = True Then
                .CInItalic = 1
            Else
                .CInItalic = 0
            End If
            If Me.rdo_HOverlineYes.Checked = True Then
                .CInOverline = 1
            Else
                .CInOverline = 0
            End If
            If Me.rdo_HUnderlineYes.Checked = True Then
                .CInUnderline = 1
            Else
                .CInUnderline = 0
            End If
            If Me.rdo_HStrikeoutYes.Checked = True Then
                .CInStrikeout = 1
            Else
                .CInStrikeout = 0
            End If

            If Me.rdo_HCenter.Checked = True Then
                .CInClrj = 1
            Else
                .CInClrj = 0
            End If

            ' Alternating colours (rdo_yes) and full width (rdo_tbzh) are saved as 1/0 flags,
            ' which Data_itemload maps back to turnflag and setHWeight.
            If Me.rdo_yes.Checked = True Then
                .CInStyleFlag = 1
            Else
                .CInStyleFlag = 0
            End If

            If Me.rdo_tbzh.Checked = True Then
                .CInWidthFlag = 1
            Else
                .CInWidthFlag = 0
            End If
        End With
        '保存格式
        Dim con102008 As New DataGridStyleRepo
        ' Connects with the current connection's state and two empty strings before saving, the
        ' same way the restore button does.
        con102008.Connect(thisConn.m_stateForEsCore3, "", "")

        If con102008.Save(style) Then
            Me.message.InnerHtml = mRm.GetString("S00554")
            ' The return step runs only after a successful save; a failed save stays on the page
            ' and shows the repository's error description.
            Call publicCls.ReturnStr(thisConn, Me)
        Else
            Me.message.InnerHtml = mRm.GetString("S00555") + "," + con102008.ErrDescription
        End If

    End Sub

End Class
End Namespace
