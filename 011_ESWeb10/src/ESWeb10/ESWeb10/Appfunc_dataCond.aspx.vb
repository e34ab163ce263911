' Builds a filter-condition entry form for either the tables of the report in Session("repref") or
' the single saved query in Session("viewId"), and turns the user's ticked conditions into an XML
' filter kept in Session("DataCond"). Page_Load rebuilds the dynamic table on every request,
' through setTConds or setVConds, then newTCond, newTCondRow and insertValidatorObj, so posted
' values and events bind to controls with the same IDs. On first load, setTCondValue pre-fills
' earlier conditions from the session. The query button runs newXML and redirects. Both readers
' find a row's controls by its position in tCond.Rows, so the row counter must match that
' position.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ESCore

Namespace ESWeb10.ESWeb10
Partial Public Class Appfunc_dataCond
    Inherits ESBasePage
    ''' <summary>
    ''' Suffix for every dynamic control ID. newTCond and newTCondRow add one to it for each row
    ''' added to tCond, including header rows, so it equals the row's index in tCond.Rows.
    ''' setTCondValue and newXML rely on that when they look up "chkAlias_" &amp; i and similar IDs.
    ''' </summary>
    Dim mRowIndex As Integer = 0
    Public msBrowserLang As String = ""

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The mode is decided only on the first request and kept in ViewState for postbacks. Any
        ' value other than 1, or a missing parameter, leaves the report-table mode.
        If Not Page.IsPostBack Then
            ViewState("isView") = False
            If Not Request.QueryString("isView") Is Nothing Then
                If Request.QueryString("isView") = 1 Then
                    ViewState("isView") = True
                End If
            End If
        End If
        ' Runs on postbacks too: the dynamic controls must exist again before btnQry_Click reads
        ' their posted values.
        If Not ViewState("isView") Then
            setTConds(Session("repref"))
        Else
            setVConds(Session("viewId"))
        End If
        If Not Page.IsPostBack Then
            ' Saved conditions are restored only on first load, so they never overwrite what the
            ' user has just posted.
            If Not Session("DataCond") Is Nothing AndAlso Session("DataCond") <> "" Then
                setTCondValue(Session("DataCond"))
            End If

            ' The return page is remembered across postbacks for the redirect in btnQry_Click.
            ViewState("aepUrl") = Request.QueryString("aepUrl")
            Me.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Clears the table, then adds one header row plus its condition rows for each runtime table of
    ''' the report. On a repository error it reports and stops, leaving the table empty. With no
    ''' tables, nothing is added.
    ''' </summary>
    Sub setTConds(ByVal repref As String)
        tCond.Controls.Clear()

        Dim tabsArry As ESRtTables
        tabsArry = New ESRtTables

        Dim ConNfs As ESRtTableRepo
        ConNfs = New ESRtTableRepo()
        ConNfs.Connect(thisConn.m_stateForEsCore3, "", "")
        tabsArry = ConNfs.GetAll(repref, True, False, False)

        If ConNfs.ErrNumber <> 0 Then
            ' The repository error number is passed offset by vbObjectError.
            errDebug(Me, ConNfs.ErrNumber - vbObjectError, ConNfs.ErrDescription, True)
            Exit Sub
        End If
        If tabsArry.Count = 0 Then Exit Sub

        '表数
        Dim i As Integer
        Dim tab As ESRtTable
        For i = 0 To tabsArry.Count - 1
            tab = tabsArry(i)
            newTCond(tab)
        Next
    End Sub
    ''' <summary>
    ''' Loads one query by its numeric id and builds a single header with its filter fields. CInt
    ''' fails on a non-numeric viewId.
    ''' </summary>
    Sub setVConds(ByVal viewId As String)
        Dim crep As cESQry
        crep = New cESQry

        Dim conn As ESQryRepo
        conn = New ESQryRepo
        conn.Connect(thisConn.m_stateForEsCore3, "", "")

        crep = conn.GetOne(CInt(viewId), True, 0, False)

        newTCond(crep)
    End Sub
    ''' <summary>
    ''' Tab is late-bound. viewFlag is true only when Tab is an ESRtTable (the setTConds path);
    ''' otherwise it is treated as a cESQry. The header is one cell spanning four columns, and its
    ''' text later serves as the table key in the XML.
    ''' </summary>
    Sub newTCond(ByVal Tab As Object)
        Dim viewFlag As Boolean
        viewFlag = (TypeName(Tab).ToLower = "esrttable")

        Dim tr As TableRow
        tr = New TableRow
        Dim td As TableCell
        td = New TableCell
        With td
            If viewFlag = True Then
                ' The table's Alias is preferred; an empty Alias falls back to Name.
                If Tab.Alias <> "" Then .Text = Tab.Alias Else .Text = Tab.Name
            Else
                .Text = Tab.Name
            End If
            .BackColor = Color.FromName(Application("thBgColor"))
            .ColumnSpan = 4
            .HorizontalAlign = HorizontalAlign.Center
            .Height = Unit.Pixel(20)
            ' newXML copies tId into each cond as rttId. The header stays hidden unless at least
            ' one condition row follows, but it still takes a row index.
            .Attributes("tId") = Tab.Id
            .Attributes("style") = "visibility:hidden"
        End With
        tr.Cells.Add(td)

        Me.tCond.Rows.Add(tr)
        mRowIndex = mRowIndex + 1

        Dim i As Integer
        Dim rtf As ESRtField
        If viewFlag = True Then
            For i = 0 To CInt(Tab.Fields.Count - 1)
                rtf = Tab.Fields.Item(i)
                ' Only fields flagged IsFindFld get a row; the others use no row index.
                If rtf.IsFindFld = True Then
                    td.Attributes("style") = "visibility:visible"

                    ' Only this path passes alias and standard-type data; the query path relies on
                    ' the defaults.
                    newTCondRow(Tab.name, rtf.Name, rtf.Id, rtf.BaseType, rtf.Alias, rtf.StdType, rtf.StdId)
                    mRowIndex = mRowIndex + 1
                End If
            Next
        Else
            Dim obj As cESQry
            Dim fld As cESQryFld
            Dim subTab As cESQrySubTab

            obj = Tab
            For i = 0 To CInt(Tab.FldCount - 1)
                fld = obj.Fld(i)
                ' For the query's main dataset, fields with IsFilter get a row, headed by the
                ' dataset name.
                If fld.IsFilter = True Then
                    td.Attributes("style") = "visibility:visible"
                    newTCondRow(obj.Ds.DtName, fld.FldName, fld.FldId, fld.BaseType)
                    mRowIndex = mRowIndex + 1
                End If
            Next

            Dim subTabfld As cESQryFld
            For Each subTab In Tab.SubTabs
                For Each subTabfld In subTab.Flds
                    If subTabfld.IsFilter = True Then
                        ' Hidden sub-table fields are skipped before any row is added, so
                        ' mRowIndex is not advanced for them.
                        If subTabfld.Hidden = True Then GoTo nextfld
                        td.Attributes("style") = "visibility:visible"
                        newTCondRow(subTab.DtName, subTabfld.FldName, subTabfld.FldId, subTabfld.BaseType)
                        mRowIndex = mRowIndex + 1
nextfld:
                    End If
                Next
            Next
        End If

        ' Reapplied on each newTCond call with the same style string.
        tCond.Attributes.Add("style", "margin-top: 20px;border:1px;border-top:1px #666 solid;border-right:1px #666 solid;border-left:1px #666 solid;")
    End Sub
    ''' <summary>
    ''' Builds a seven-cell condition row: checkbox, operator list, first value, second value, then
    ''' hidden field id, base type and field name. newXML names each cond attribute from a control's
    ''' ID, taking the text after its first three characters up to the first underscore. For row 5,
    ''' "chkAlias_5" gives Alias, "cboop1_5" op1, "txtv1_5" v1, "txtv2_5" v2, "lblrtfId_5" rtfId,
    ''' "lbldataType_5" dataType and "lblrtfName_5" rtfName.
    ''' </summary>
    Sub newTCondRow(ByVal TabName As String, ByVal fldName As String, ByVal fldId As Long, ByVal FldBaseType As Integer, Optional fldAlias As String = "", Optional stdType As CESEnum_StdType = Nothing, Optional stdId As Integer = Nothing)
        Dim tr As TableRow
        tr = New TableRow
        Dim td As TableCell
        td = New TableCell

        '1/
        Dim chk As CheckBox
        chk = New CheckBox
        With chk
            .ID = "chkAlias_" & mRowIndex
            Dim tAlias = fldAlias
            ' The checkbox shows the alias, or the field name when the alias is empty. newXML
            ' stores this caption as Alias.
            If tAlias = "" Then
                tAlias = fldName
            End If
            .Text = tAlias
        End With
        td.Controls.Add(chk)
        td.Wrap = False
        tr.Cells.Add(td)

        '2/
        td = New TableCell
        Dim tDropDown As DropDownList
        tDropDown = New DropDownList
        tDropDown.ID = "cboop1_" & mRowIndex
        tDropDown.Page = Me

        Dim itemStr As String, String1 As String
        ' The operators form a comma-separated list; the last four carry a localized caption after
        ' a colon. String fields default to "like", all others to "=".
        itemStr = "=,<>,>,>=,<,<=,between:" & mRm.GetString("S00287") & ",like:" & mRm.GetString("S00073") & _
                   ",is not null:" & mRm.GetString("S00285") & ",is null:" & mRm.GetString("S00286")
        String1 = CStr(IIf(FldBaseType = CESEnum_BaseType.esBaseTypeString, "like", "="))
        CreateDropListBydef(tDropDown, itemStr, String1)

        td.Controls.Add(tDropDown)
        tr.Cells.Add(td)

        '3/
        td = New TableCell
        Dim txt As TextBox
        txt = New TextBox
        Dim txtfldId As String
        txtfldId = "txtv1_" & mRowIndex
        With txt
            .ID = txtfldId
            .BorderStyle = BorderStyle.None
        End With

        ' An Integer optional set to Nothing is 0, so these attributes are added only for a
        ' non-zero stdId. The query path never passes one.
        If Not stdId = Nothing Then
            txt.Attributes.Add("stdType", CInt(stdType))
            txt.Attributes.Add("stdId", stdId)
        End If
        '如果有basetype校验，则使用比较校验器
        td.Controls.Add(txt)
        ' Only base types 1 and 3 get a validator; see insertValidatorObj.
        insertValidatorObj(td, 1, FldBaseType, TabName, fldName, txtfldId)
        '2.1
        If FldBaseType = CESEnum_BaseType.esBaseTypeDate Then 'datetime
            ' For dates, the visible box's onchange writes chkDateType's result into the hidden
            ' "_a" box, which the date validator checks. The hidden box starts at "1", so an
            ' untouched or empty field passes.
            txt.Attributes.Add("onchange", "javascript:document.getElementById(""" & txtfldId & "_a" & """).value=" & _
                               "chkDateType(document.getElementById(""" & txtfldId & """).value)")
            Dim tImg As HtmlImage
            tImg = New HtmlImage
            With tImg
                .ID = "calIcon1_" & mRowIndex
                .Src = "../images/date.ico"
                .Border = 0
                .Style.Add("cursor", "pointer")
                ' The calendar is set up on hover, with the text box and icon IDs.
                .Attributes.Add("onmouseover", "javascript:calendarInit(""" & txtfldId & """, ""calIcon1_" & mRowIndex & """)")
            End With
            td.Controls.Add(tImg)
            txt = New TextBox
            With txt
                .ID = txtfldId & "_a"
                .Style.Add("display", "none")
                .Text = CStr(1)
            End With
            td.Controls.Add(txt)
        End If
        tr.Cells.Add(td)

        '4/
        td = New TableCell
        txt = New TextBox
        txtfldId = "txtv2_" & mRowIndex
        With txt
            .ID = txtfldId
            .BorderStyle = BorderStyle.None
        End With
        td.Controls.Add(txt)
        ' Second value, built like the first with "txtv2_"/"calIcon2_" IDs. It matters for between
        ' and for date comparisons in newXML.
        insertValidatorObj(td, 2, FldBaseType, TabName, fldName, txtfldId)
        '4.1
        If FldBaseType = CESEnum_BaseType.esBaseTypeDate Then 'datetime
            txt.Attributes.Add("onchange", "javascript:document.getElementById(""" & txtfldId & "_a" & """).value=" & _
                               "chkDateType(document.getElementById(""" & txtfldId & """).value)")
            Dim tImg As HtmlImage
            tImg = New HtmlImage
            With tImg
                .ID = "calIcon2_" & mRowIndex
                .Src = "../images/date.ico"
                .Border = 0
                .Style.Add("cursor", "pointer")
                .Attributes.Add("onmouseover", "javascript:calendarInit(""" & txtfldId & """, ""calIcon2_" & mRowIndex & """)")
            End With
            td.Controls.Add(tImg)
            txt = New TextBox
            With txt
                .ID = txtfldId & "_a"
                .Style.Add("display", "none")
                .Text = CStr(1)
            End With
            td.Controls.Add(txt)
        End If

        tr.Cells.Add(td)

        '5/
        td = New TableCell
        Dim lb As Label
        lb = New Label
        txtfldId = "lblrtfId_" & mRowIndex
        With lb
            .ID = txtfldId
            .Text = fldId
        End With
        td.Controls.Add(lb)
        ' Hidden cells are not rendered but stay in Tr.Cells, so newXML still writes rtfId,
        ' dataType and rtfName from their labels.
        td.Visible = False

        tr.Cells.Add(td)
        '6/
        td = New TableCell
        lb = New Label
        txtfldId = "lbldataType_" & mRowIndex
        With lb
            .ID = txtfldId
            .Text = FldBaseType
        End With
        td.Controls.Add(lb)
        td.Visible = False

        tr.Cells.Add(td)
        '7/
        td = New TableCell
        lb = New Label
        txtfldId = "lblrtfName_" & mRowIndex
        With lb
            .ID = txtfldId
            .Text = fldName
        End With
        td.Controls.Add(lb)
        td.Visible = False

        tr.Cells.Add(td)

        Me.tCond.Rows.Add(tr)

    End Sub
    ''' <summary>
    ''' Type 1 gets a data-type check that the text parses as a Double. Type 3 checks the hidden
    ''' "_a" companion rather than the typed text. Other types get nothing. The ID combines the cell
    ''' (1 or 2) and the row, e.g. "cpv2_7", so each cell's validator is unique.
    ''' </summary>
    Sub insertValidatorObj(ByVal td As TableCell, ByVal cellIdx As Integer, ByVal baseType As Integer, ByVal tabName As String, ByVal fldName As String, ByVal strId As String)
        Select Case baseType
            Case 1 '数值
                Dim cps As CompareValidator
                cps = New CompareValidator
                With cps
                    .ID = "cpv" & cellIdx & "_" & mRowIndex
                    .Text = "*"
                    .Display = ValidatorDisplay.Dynamic
                    If cellIdx = 1 Then
                        .ErrorMessage = "[" & tabName & "] - [" & fldName & "] " & mRm.GetString("S00074")
                    Else
                        .ErrorMessage = "[" & tabName & "] - [" & fldName & "] " & mRm.GetString("S00076")
                    End If
                    .ControlToValidate = strId
                    .Operator = ValidationCompareOperator.DataTypeCheck
                    .Type = ValidationDataType.Double
                    .Enabled = True
                    .Visible = True
                End With
                td.Controls.Add(cps)
            Case 3 '日期
                Dim cpd As CompareValidator
                cpd = New CompareValidator
                With cpd
                    .ID = "cpv" & cellIdx & "_" & mRowIndex
                    .Text = "*"
                    .Display = ValidatorDisplay.Dynamic
                    If cellIdx = 1 Then
                        ' Today's short date, in the server culture, is passed with the localized
                        ' message to rmFunc.
                        .ErrorMessage = "[" & tabName & "] - [" & fldName & "] " & rmFunc(mRm.GetString("S00075"), Today.ToShortDateString)
                    Else
                        .ErrorMessage = "[" & tabName & "] - [" & fldName & "] " & rmFunc(mRm.GetString("S00077"), Today.ToShortDateString)
                    End If
                    ' Passes only while the hidden box equals 1, i.e. while the last client-side
                    ' date check returned 1.
                    .ControlToValidate = strId & "_a"
                    .Operator = ValidationCompareOperator.Equal
                    .Type = ValidationDataType.Double
                    .ValueToCompare = CStr(1)
                    .Enabled = True
                    .Visible = True
                End With
                td.Controls.Add(cpd)
        End Select
    End Sub
    ''' <summary>
    ''' Re-applies saved XML to the rebuilt rows. A one-cell row is a header and sets the current
    ''' table text. Each condition row is looked up by that text as rtTName and its hidden field
    ''' name as rtfName. XmlResolver is cleared so no external resources are fetched while parsing.
    ''' </summary>
    Sub setTCondValue(ByVal strXML As String)
        Dim xmlDOM As System.Xml.XmlDocument
        xmlDOM = New System.Xml.XmlDocument
        xmlDOM.XmlResolver = Nothing
        Dim tvalue As String
        tvalue = ""
        xmlDOM.LoadXml(strXML)

        Dim root As System.Xml.XmlElement
        root = xmlDOM.DocumentElement

        Dim i, j As Integer
        Dim Tr As TableRow
        Dim condNode As System.Xml.XmlNode

        For i = 0 To Me.tCond.Rows.Count - 1
            Tr = Me.tCond.Rows(i)
            If Tr.Cells.Count = 1 Then
                tvalue = Tr.Cells(0).Text
            Else
                ' newXML wrote rtTName from the same header text, so the match holds only while
                ' the alias or name and the row layout are unchanged.
                condNode = root.SelectSingleNode("cond[@rtTName='" & tvalue & "'][@rtfName='" & CType(Tr.FindControl("lblrtfName_" & i), Label).Text & "']")
                If Not condNode Is Nothing Then
                    ' Any matching cond means the row was ticked; only op1, v1 and v2 are
                    ' restored, and other attributes are ignored.
                    CType(Tr.FindControl("chkAlias_" & i), CheckBox).Checked = True
                    For j = 0 To CInt(condNode.Attributes.Count - 1)
                        Select Case condNode.Attributes.Item(j).Name.ToString.ToLower
                            Case "op1"
                                publicCls.SetDropListValue(CType(Tr.FindControl("cboop1_" & i), DropDownList), condNode.Attributes.Item(j).Value.ToString, "[noText]")

                            Case "v1"
                                CType(Tr.FindControl("txtv1_" & i), TextBox).Text = condNode.Attributes.Item(j).Value.ToString
                            Case "v2"
                                CType(Tr.FindControl("txtv2_" & i), TextBox).Text = condNode.Attributes.Item(j).Value.ToString
                        End Select
                    Next
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' newXML must run before the redirect, because the target page is told through ifHasCond=1
    ''' that Session("DataCond") is set.
    ''' </summary>
    Private Sub btnQry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQry.ServerClick
        newXML()
        Dim aepUrl As String = CStr(ViewState("aepUrl"))
        ' A URL pointing at another site is dropped, so the redirect becomes "?ifHasCond=1"
        ' relative to this page.
        If Not IsLocalUrl(aepUrl) Then
            aepUrl = ""
        End If
        Response.Redirect(aepUrl & "?ifHasCond=1")
    End Sub
    Private Function IsLocalUrl(ByVal url As String) As Boolean
        If String.IsNullOrEmpty(url) Then Return True
        Dim target As Uri = Nothing
        If Not Uri.TryCreate(Request.Url, url, target) Then Return False
        Return String.Equals(target.GetLeftPart(UriPartial.Authority), Request.Url.GetLeftPart(UriPartial.Authority), StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Produces &lt;filter op="and"&gt; with one cond element per ticked row, walking rows in the
    ''' same order as setTCondValue. Unticked rows add nothing, so with none ticked the session
    ''' holds an empty filter.
    ''' </summary>
    Sub newXML()
        Dim root, cond As System.Xml.XmlElement
        Dim xmlDOM As System.Xml.XmlDocument
        Dim chk As CheckBox
        Dim op1 As CESEnum_CompOp
        xmlDOM = New System.Xml.XmlDocument
        root = xmlDOM.CreateElement("filter")
        root.SetAttribute("op", "and")
        Dim tvalue As String
        tvalue = ""

        Dim i As Integer
        Dim Tr As TableRow
        Dim tc As TableCell
        Dim obj As Object
        Dim strValue As String
        Dim tvalueId As String = ""
        For i = 0 To Me.tCond.Rows.Count - 1
            Tr = Me.tCond.Rows(i)
            If Tr.Cells.Count = 1 Then
                tvalue = Tr.Cells(0).Text
                ' The header's table id, stamped on the following conds as rttId.
                tvalueId = CType(Tr.Cells(0), TableCell).Attributes("tId")
            Else
                chk = CType(Tr.FindControl("chkAlias_" & i), CheckBox)
                If chk.Checked = True Then
                    cond = xmlDOM.CreateElement("cond")
                    root.AppendChild(cond)
                    cond.SetAttribute("rtTName", tvalue)
                    cond.SetAttribute("rttId", tvalueId)
                    For Each tc In Tr.Cells
                        For Each obj In tc.Controls
                            Select Case obj.GetType.Name.ToLower
                                Case "checkbox"
                                    strValue = CType(obj, CheckBox).Text
                                Case "dropdownlist"
                                    strValue = CType(obj, DropDownList).SelectedItem.Value
                                Case "textbox"
                                    ' The "_a" companions would map to v1/v2 again and overwrite
                                    ' the typed values with the check flag, so they are excluded.
                                    If Right(CType(obj, TextBox).ID, 2) <> "_a" Then
                                        strValue = CType(obj, TextBox).Text.Trim
                                    Else
                                        strValue = Nothing
                                    End If
                                Case "label"
                                    strValue = CType(obj, Label).Text
                                Case Else
                                    ' Validators and calendar images fall here and write no
                                    ' attribute.
                                    strValue = Nothing
                            End Select
                            If Not strValue Is Nothing Then
                                cond.SetAttribute(obj.id.ToString.Substring(3, obj.id.ToString.IndexOf("_") - 3), strValue)
                            End If
                        Next
                    Next
                    obj = tc.FindControl("cboop1_" & i.ToString)
                    If Not obj Is Nothing Then
                        ' The numeric operator comes from the selected item's displayed text, not
                        ' its value.
                        op1 = ESVbPub.GetOp(CType(obj, DropDownList).SelectedItem.Text, mRm)
                    End If

                    strValue = cond.GetAttribute("op1")
                    ' Covers =, <>, >, >=, < and <=. For a date field (dataType 3), v2 is
                    ' overwritten with v1; between, like and null tests keep their own v2.
                    If strValue.StartsWith("=") OrElse strValue.StartsWith(">") OrElse strValue.StartsWith("<") Then
                        obj = tc.FindControl("lbldataType_" & i.ToString)
                        If Not obj Is Nothing AndAlso CType(obj, Label).Text = 3 Then
                            '如果是时间条件，则设置只有v2值
                            cond.SetAttribute("v2", cond.GetAttribute("v1"))
                        End If

                    End If

                    ' op holds the numeric operator beside the textual op1; type and itemData are
                    ' fixed for every cond.
                    cond.SetAttribute("op", CInt(op1))
                    cond.SetAttribute("type", CInt(CESEnum_CompType.Value))
                    cond.SetAttribute("itemData", "0")
                End If
            End If
        Next
        ' The same session key is read back by Page_Load on the next first load of this page.
        Session.Item("DataCond") = root.OuterXml
    End Sub
End Class
End Namespace
