' Builds a batch form for a set of workflow work items and submits the field values the user
' ticks. On the first request, Page_Load copies the query-string parameters into ViewState. On
' every request it calls InitData, which reads the editable workflow fields, keeps those on
' visible horizontal-style tables, and adds one row per field to tbbatch, plus client scripts.
' btnOk_Click reads those rebuilt rows back, enforces the required fields InitData gathered, packs
' the ticked values into an XML string and passes it to BatchBackWorkItem or DealWis. Failure,
' cancel and disposal all end in the same CheckIn call on srcIds and swiIds.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ESCore3

Namespace ESWeb10.ESWeb10
Partial Public Class Main_todoBatch
    Inherits ESBasePage
    ''' <summary>
    ''' Shared by checkin, btnCancel_Click, Page_Disposed and the fill branch of InitData; each of
    ''' these paths calls Connect before its first use.
    ''' </summary>
    Private oEm As New cESM
    Private oNode As XmlElement
    ''' <summary>
    ''' Owner document for a_Root and for every Data element that btnOk_Click creates in this
    ''' request.
    ''' </summary>
    Private a_Xml As XmlDocument = New XmlDocument
    Private oNod As XmlElement
    ''' <summary>
    ''' Page_Load recreates it on every load, so it holds only the Data nodes added by the current
    ''' postback's click.
    ''' </summary>
    Private a_Root As XmlElement
    Public msBrowserLang As String = ""
    ''' <summary>
    ''' Ids of required fields, joined with commas. InitData rebuilds it on each request because
    ''' page fields are not kept between requests. btnOk_Click treats an empty value as "no required
    ''' fields".
    ''' </summary>
    Public fldNotNull As String = ""
    ''' <summary>
    ''' Maps a required field's Alias, or its Name when Alias is empty, to its prompt text.
    ''' Dictionary.Add throws if two required fields produce the same key.
    ''' </summary>
    Private m_oPrompts As New Dictionary(Of String, String)

    '初始化界面数据
    Private Sub InitData()
        ' Each kept field gets one table row whose editor depends on the field's standard type:
        ' lookup, fill, listFill or Tree. Otherwise it depends on the base type: a date, or plain
        ' text.
        Dim oCbox As System.Web.UI.HtmlControls.HtmlInputCheckBox
        Dim oTd As New TableCell
        Dim strJS As String
        Dim strTemp As String
        Dim strTemp1 As String
        Dim oRow As New TableRow
        Dim oId As HiddenField
        Dim txtContent As System.Web.UI.HtmlControls.HtmlInputText
        Dim imgtree As System.Web.UI.HtmlControls.HtmlImage
        Dim l_Wftflds As New cWftFlds
        Dim l_Wftfld As CESType_wftFld
        Dim dic As New Dictionary(Of String, Object)
        Dim i As Long
        Dim l_stdDropdown As New ESStdDropdown
        Dim oRecSet As CLDBCommon.IESRecordset
        Dim j As Long
        Dim l_sqlstr As String
        Dim lab As Label
        Dim IndexOf As Integer
        Dim l_Rtfield As ESRtField
        Dim l_WfRepo As New cWorkflowRepo
        Dim l_rtTable As ESRtTable
        Dim l_rtTableRepo As New ESRtTableRepo
        Dim l_rtTables As New ESRtTables
        Dim l_Fill As New ESFillStds
        Dim l_fillrepo As New ESFillStdRepo
        Dim l_FilterDropdown As New CESType_FilterDropdown
        Dim l_stdDropdownRepo As New ESStdDropdownRepo
        Dim uiData As String
        Dim l_ListFill As String

        ' Both repositories use the page's shared connection state. The workflow repo supplies the
        ' field list, and the table repo supplies the table definitions that each field is checked
        ' against.
        l_stdDropdownRepo.Connect(thisConn.m_stateForEsCore3)
        l_WfRepo.Connect(thisConn.m_stateForEsCore3)

        ' tid and rtid were stored in ViewState by Page_Load on the first request; on postbacks
        ' they are available only through ViewState.
        l_Wftflds = l_WfRepo.GetAllOfWft(ViewState("tid"), ViewState("rtid"))
        If (l_WfRepo.ErrNumber <> 0) Then
            ' Subtracting vbObjectError turns a COM-style code back into the library's own number,
            ' so vbObjectError + 513 becomes 513. checkin() then releases the work items and
            ' returns normally.
            errWindow.errDebug(Me, l_WfRepo.ErrNumber - vbObjectError, l_WfRepo.ErrDescription)
            checkin()
        End If


        l_rtTableRepo.Connect(thisConn.m_stateForEsCore3)
        l_rtTables = l_rtTableRepo.GetAll(ViewState("rtid"))

        If (l_rtTableRepo.ErrNumber <> 0) Then
            errWindow.errDebug(Me, l_rtTableRepo.ErrNumber - vbObjectError, l_rtTableRepo.ErrDescription)
            checkin()
        End If


        ' Filters in this order: editable flag, table present and not Nothing, table visible with
        ' horizontal style, field not an identity. A required field is recorded before the autoNo
        ' skip, so an autoNo field can still appear in fldNotNull.
        For i = 0 To l_Wftflds.Count - 1
            If l_Wftflds(i).Editable Then
                uiData = ""
                l_ListFill = ""


                Dim l_Value As Integer = 0

                If Not l_rtTables.ContainsKey(l_Wftflds(i).DtName) Then
                    Continue For
                End If
                l_rtTable = l_rtTables.Item(l_Wftflds(i).DtName)
                If l_rtTable Is Nothing Then
                    Continue For
                End If
                If l_rtTable.Hidden Or l_rtTable.Style <> CESEnum_TabStyle.Tab_Horiz Then
                    Continue For
                End If

                '判断属性是在表单

                l_Rtfield = l_rtTable.Fields.Item(l_Wftflds(i).RtfName)

                If l_Rtfield.IsIdentity Then
                    Continue For
                End If
                If l_Rtfield.NotNull Then
                    ' Adds the field Id to fldNotNull with a comma separator; btnOk_Click later
                    ' checks row Ids against this list with f_itemExists.
                    f_appItemToList(l_Rtfield.Id, fldNotNull, ",", True)
                    If l_Rtfield.Prompt <> "" Then
                        m_oPrompts.Add(IIf(l_Rtfield.Alias <> "", l_Rtfield.Alias, l_Rtfield.Name), l_Rtfield.Prompt)
                    End If
                End If
                If l_Rtfield.StdType = CESEnum_StdType.autoNo Then
                    Continue For
                End If
                ' A lookup field gets a read-only box whose choices come from running the named
                ' standard dropdown. StdMia is passed to the client as the literal true or false.
                If l_Rtfield.StdType = CESEnum_StdType.lookup Then
                    '是查询类型,设置它的下拉列表
                    l_sqlstr = "["
                    l_stdDropdown = l_stdDropdownRepo.GetOne(l_Rtfield.StdName)
                    If (l_stdDropdownRepo.ErrNumber <> 0) Then
                        errWindow.errDebug(Me, l_stdDropdownRepo.ErrNumber - vbObjectError, l_stdDropdownRepo.ErrDescription)
                        checkin()
                    End If
                    Dim strMia As String
                    If (l_Rtfield.StdMia) Then
                        strMia = "true"
                    Else
                        strMia = "false"
                    End If

                    oRecSet = l_stdDropdownRepo.Execute(l_stdDropdown)
                    If (l_stdDropdownRepo.ErrNumber <> 0) Then
                        errWindow.errDebug(Me, l_stdDropdownRepo.ErrNumber - vbObjectError, l_stdDropdownRepo.ErrDescription)
                        checkin()
                    End If
                    l_sqlstr = "["
                    ' Builds a JavaScript array of one-element arrays from the first column. Rows
                    ' A and B give [['A'],['B']]; no rows leave "[" followed by "]", which is [].
                    ' Values are inserted as they are, between single quotes.
                    For j = 1 To oRecSet.rowCount
                        If j = oRecSet.rowCount Then
                            l_sqlstr = l_sqlstr + "['" + oRecSet.fields(0) + "']"
                        Else
                            l_sqlstr = l_sqlstr + "['" + oRecSet.fields(0) + "'],"
                        End If
                        oRecSet.MoveNext()
                    Next
                    l_sqlstr = l_sqlstr & "]"


                    ' Every branch builds the same layout, which btnOk_Click reads by position.
                    ' Cell 0 holds the hidden field with the field Id. Cell 1 holds the checkbox
                    ' followed by the label. Cell 2 holds the input as its first control.
                    oRow = New TableRow
                    oId = New HiddenField
                    oId.Value = l_Rtfield.Id
                    oTd = New TableCell
                    oTd.Controls.Add(oId)
                    oRow.Cells.Add(oTd)

                    oCbox = New System.Web.UI.HtmlControls.HtmlInputCheckBox
                    ' IDs derived from the field Id keep each control's identity stable when the
                    ' table is rebuilt on postback, so posted text and checkbox states rebind to
                    ' the right row.
                    oCbox.ID = "chk" & l_Rtfield.Id.ToString
                    oTd = New TableCell
                    oTd.Controls.Add(oCbox)

                    lab = New Label
                    lab.Text = l_Rtfield.Name + "："
                    oTd.Controls.Add(lab)
                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom;nowarp"
                    oRow.Cells.Add(oTd)
                    oRow.Attributes("style") = "height:30px;vertical-align:bottom;"


                    txtContent = New System.Web.UI.HtmlControls.HtmlInputText
                    txtContent.ID = "dlContent" + l_Rtfield.Id.ToString()
                    txtContent.Attributes.Add("readonly", "readonly")
                    txtContent.Attributes("style") = "width:170px;border-top-style: groove; border-right-style: groove; border-left-style: groove; border-bottom-style: groove"
                    ' newDl fills the box on the client. Leaving the box calls inputChange with
                    ' this row's checkbox ID.
                    txtContent.Attributes("onblur") = "inputChange('chk" + l_Rtfield.Id.ToString() + "')"
                    oTd = New TableCell
                    oTd.Controls.Add(txtContent)
                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom;nowarp"
                    oRow.Cells.Add(oTd)
                    oRow.Height = 20

                    ' strTemp starts as Nothing, which VB compares equal to "", so the first newDl
                    ' call has no leading semicolon. Later calls are joined with ";", for example
                    ' newDl('dlContent12',[['A']],true);newDl('dlContent15',[],false).
                    If strTemp = "" Then
                        strTemp = "newDl('" + txtContent.ID + "'," + l_sqlstr + "," + strMia + ")"
                    Else
                        strTemp = strTemp + ";" + "newDl('" + txtContent.ID + "'," + l_sqlstr + "," + strMia + ")"
                    End If

                    tbbatch.Rows.Add(oRow)

                ElseIf l_Rtfield.StdType = CESEnum_StdType.fill Then
                    ' The fill standards and the current user's info are each loaded once per
                    ' InitData call, on the first fill field, and reused for later fill fields.
                    If l_Fill.Count = 0 Then
                        l_fillrepo.Connect(thisConn.m_stateForEsCore3)

                        l_FilterDropdown.stdType = CESEnum_StdType.fill
                        l_Fill = l_fillrepo.getAll(l_FilterDropdown)
                        If (l_fillrepo.ErrNumber <> 0) Then
                            errWindow.errDebug(Me, l_fillrepo.ErrNumber - vbObjectError, l_fillrepo.ErrDescription)
                            checkin()
                        End If
                    End If

                    If dic.Count = 0 Then
                        oEm.Connect(thisConn.m_stateForEsCore3)
                        oEm.getUserInfo(dic, thisConn.m_stateForEsCore3.loginInfo.userId)

                    End If
                    ' The fill standard's BuiltInId is turned into a key into the user-info
                    ' dictionary. The matching value is shown read-only as the field's content.
                    strTemp1 = oEm.getUserInfoKey(l_Fill.ItemById(l_Rtfield.StdId).BuiltInId)

                    If Not dic.ContainsKey(strTemp1) Then
                        checkin()
                    End If

                    uiData = dic(strTemp1)


                    oRow = New TableRow
                    oId = New HiddenField
                    oId.Value = l_Rtfield.Id
                    oTd = New TableCell
                    oTd.Controls.Add(oId)
                    oRow.Cells.Add(oTd)

                    oCbox = New System.Web.UI.HtmlControls.HtmlInputCheckBox
                    ' This checkbox starts ticked and has no explicit ID, so the user-derived
                    ' value is submitted unless the user clears the box.
                    oCbox.Checked = True
                    oTd = New TableCell
                    oTd.Controls.Add(oCbox)

                    lab = New Label
                    lab.Text = l_Rtfield.Name + "："
                    oTd.Controls.Add(lab)

                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom; nowarp"
                    oRow.Cells.Add(oTd)

                    txtContent = New System.Web.UI.HtmlControls.HtmlInputText
                    txtContent.Attributes.Add("readonly", "readonly")
                    txtContent.Attributes("style") = "border-top-style: groove; border-right-style: groove; border-left-style: groove; border-bottom-style: groove"
                    txtContent.Value = uiData
                    oTd = New TableCell
                    oTd.Controls.Add(txtContent)
                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom;nowarp"
                    oRow.Cells.Add(oTd)
                    oRow.Attributes("style") = "height:30px;vertical-align:bottom;"

                    tbbatch.Rows.Add(oRow)
                ElseIf l_Rtfield.StdType = CESEnum_StdType.listFill Then
                    l_ListFill = l_Rtfield.ListFill
                    oRow = New TableRow
                    oTd = New TableCell
                    oId = New HiddenField
                    oId.Value = l_Rtfield.Id
                    oTd.Controls.Add(oId)
                    oRow.Cells.Add(oTd)

                    oCbox = New System.Web.UI.HtmlControls.HtmlInputCheckBox
                    oCbox.ID = "chk" & l_Rtfield.Id.ToString
                    oTd = New TableCell
                    oTd.Controls.Add(oCbox)

                    lab = New Label
                    lab.Text = l_Rtfield.Name + "："
                    oTd.Controls.Add(lab)

                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom;nowarp"
                    oRow.Cells.Add(oTd)

                    txtContent = New System.Web.UI.HtmlControls.HtmlInputText
                    txtContent.Attributes.Add("readonly", "readonly")
                    txtContent.Attributes("style") = "border-top-style: groove; border-right-style: groove; border-left-style: groove; border-bottom-style: groove"
                    oTd = New TableCell
                    oTd.Controls.Add(txtContent)
                    imgtree = New System.Web.UI.HtmlControls.HtmlImage
                    imgtree.Src = "../Images/amplifier.gif"
                    imgtree.Attributes.Add("class", "calendarIcon")
                    ' showList receives the standard name, the field Id, the box's value when the
                    ' row was built, and rtid.
                    imgtree.Attributes.Add("onclick", "showList( '" + l_Rtfield.StdName + "','" + l_Rtfield.Id.ToString() + "','" + txtContent.Value + "','" + ViewState("rtid").ToString + "')")
                    imgtree.Attributes.Add("style", "cursor:pointer;")
                    oTd.Controls.Add(imgtree)
                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom;nowarp"
                    oRow.Cells.Add(oTd)
                    oRow.Attributes("style") = "height:30px;vertical-align:bottom;"

                    tbbatch.Rows.Add(oRow)
                ElseIf l_Rtfield.StdType = CESEnum_StdType.Tree Then
                    oRow = New TableRow
                    oTd = New TableCell
                    oId = New HiddenField
                    oId.Value = l_Rtfield.Id
                    oTd.Controls.Add(oId)
                    oRow.Cells.Add(oTd)

                    oCbox = New System.Web.UI.HtmlControls.HtmlInputCheckBox
                    oCbox.ID = "chk" & l_Rtfield.Id.ToString
                    oTd = New TableCell
                    oTd.Controls.Add(oCbox)

                    lab = New Label
                    lab.Text = l_Rtfield.Name + "："
                    oTd.Controls.Add(lab)

                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom;nowarp"
                    oRow.Cells.Add(oTd)

                    txtContent = New System.Web.UI.HtmlControls.HtmlInputText
                    ' The treetxt ID is also passed to showTree, so the node picked in the tree
                    ' can be written back into this box.
                    txtContent.ID = "treetxt" + (l_Rtfield.Id).ToString
                    txtContent.Attributes.Add("readonly", "readonly")
                    txtContent.Attributes("style") = "border-top-style: groove; border-right-style: groove; border-left-style: groove; border-bottom-style: groove"
                    oTd = New TableCell
                    oTd.Controls.Add(txtContent)
                    imgtree = New System.Web.UI.HtmlControls.HtmlImage
                    imgtree.Src = "../Images/tree1.gif"
                    imgtree.Attributes.Add("onclick", "showTree( '" & l_Rtfield.StdName + "','" + l_Rtfield.Id.ToString() + "','" + txtContent.Value + "','" + txtContent.ID + "','" + ViewState("rtid").ToString + "')")
                    imgtree.Attributes.Add("style", "cursor:pointer;")
                    imgtree.Attributes.Add("class", "calendarIcon")
                    oTd.Controls.Add(imgtree)
                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom;nowarp"
                    oRow.Cells.Add(oTd)
                    oRow.Attributes("style") = "height:30px;vertical-align:bottom;"

                    tbbatch.Rows.Add(oRow)
                ElseIf l_Rtfield.BaseType = CESEnum_BaseType.ESDate Then

                    oRow = New TableRow
                    oTd = New TableCell
                    oId = New HiddenField
                    oId.Value = l_Rtfield.Id
                    oTd.Controls.Add(oId)
                    oRow.Cells.Add(oTd)

                    oCbox = New System.Web.UI.HtmlControls.HtmlInputCheckBox
                    oCbox.ID = "chk" & l_Rtfield.Id.ToString
                    oTd = New TableCell
                    oTd.Controls.Add(oCbox)

                    lab = New Label
                    lab.Text = l_Rtfield.Name + "："
                    oTd.Controls.Add(lab)

                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom;nowarp"
                    oRow.Cells.Add(oTd)

                    txtContent = New System.Web.UI.HtmlControls.HtmlInputText
                    ' A date box stays editable. On blur, valueValid receives the box ID and the
                    ' base type's enum name.
                    txtContent.ID = "imgtxt" + (l_Rtfield.Id).ToString
                    txtContent.Attributes("style") = "border-top-style: groove; border-right-style: groove; border-left-style: groove; border-bottom-style: groove"
                    txtContent.Attributes("onblur") = "valueValid('" + txtContent.ID + "','" + l_Rtfield.BaseType.ToString + "')"

                    oTd = New TableCell
                    oTd.Controls.Add(txtContent)
                    imgtree = New System.Web.UI.HtmlControls.HtmlImage
                    ' The icon's ID uses the loop index i, not the field Id. On mouseover,
                    ' calendarInit binds the calendar to the text box through these two IDs.
                    imgtree.ID = "img" + (i).ToString
                    imgtree.Src = "../Images/calendar1.gif"
                    imgtree.Attributes.Add("class", "calendarIcon")

                    imgtree.Attributes.Add("onmouseover", "javascript:calendarInit(""" & txtContent.ID & """, """ & imgtree.ID & """)")

                    oTd.Controls.Add(imgtree)
                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom;nowarp"
                    oRow.Cells.Add(oTd)
                    oRow.Attributes("style") = "height:30px;vertical-align:bottom;"

                    tbbatch.Rows.Add(oRow)

                Else

                    oRow = New TableRow
                    oTd = New TableCell
                    oId = New HiddenField
                    oId.Value = l_Rtfield.Id
                    oTd.Controls.Add(oId)
                    oRow.Cells.Add(oTd)

                    oCbox = New System.Web.UI.HtmlControls.HtmlInputCheckBox
                    oCbox.ID = "chk" & l_Rtfield.Id.ToString
                    oTd = New TableCell
                    oTd.Controls.Add(oCbox)

                    lab = New Label
                    lab.Text = l_Rtfield.Name + "："
                    oTd.Controls.Add(lab)

                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom;nowarp"
                    oRow.Cells.Add(oTd)

                    txtContent = New System.Web.UI.HtmlControls.HtmlInputText
                    ' Plain fields are editable text boxes. On blur, valueValid checks the input
                    ' against the base type name, such as the enum member's name as text.
                    txtContent.ID = "hltxt" + (l_Rtfield.Id).ToString
                    txtContent.Attributes("style") = "border-top-style: groove; border-right-style: groove; border-left-style: groove; border-bottom-style: groove"
                    txtContent.Attributes("onblur") = "valueValid('" + txtContent.ID + "','" + l_Rtfield.BaseType.ToString + "')"

                    ' Changing the text passes this row's checkbox ID to inputChange.
                    txtContent.Attributes("onchange") = "inputChange('chk" + l_Rtfield.Id.ToString() + "')"
                    oTd = New TableCell
                    oTd.Controls.Add(txtContent)
                    oTd.Attributes("style") = "text-align:left; vertical-align:bottom;nowarp"
                    oRow.Cells.Add(oTd)
                    oRow.Attributes("style") = "height:30px;vertical-align:bottom;"

                    tbbatch.Rows.Add(oRow)
                End If
            End If
        Next
        ' All lookup initialisers are sent as a single script, and only when at least one lookup
        ' row was built.
        If strTemp <> "" Then
            errWindow.innerScript(Me, strTemp, , "showMsgClientScript")
        End If
    End Sub
    ''' <summary>
    ''' CheckIn掉送审记录
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub Page_Disposed(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Releases the same work items that btnCancel_Click and checkin() release, then tells the
        ' parent frame ReturnDeptsSet(false).
        oEm.Connect(thisConn.m_stateForEsCore3)

        If oEm.CheckIn(ViewState("srcIds"), ViewState("swiIds")) = False Then
            errWindow.errDebug(Me, oEm.ErrNumber - vbObjectError, oEm.ErrDescription)
        End If

        errWindow.innerScript(Me, " window.parent.ReturnDeptsSet(false);", , False, , ESScriptPriority.Low)
    End Sub
    ''' <summary>
    ''' 页面加载方法
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Binds the page's data expressions before the table is built.
        Page.DataBind()
        ' The query string is copied only on the first request; postbacks rely on the ViewState
        ' copies.
        If Not IsPostBack Then


            ViewState("tid") = Request.QueryString("tid")
            ViewState("rtid") = Request.QueryString("rtid")
            ViewState("swiIds") = Request.QueryString("swiIds")
            ViewState("srcIds") = Request.QueryString("srcIds")
            ViewState("isBack") = Request.QueryString("isBack")
            ViewState("batchBack") = Request.QueryString("batchBack")
            a_Root = a_Xml.CreateElement("Datas")

            InitData()

        Else

            ' The rows are rebuilt on postback too, because ASP.NET does not keep dynamically
            ' added controls. Load runs before click handlers, so btnOk_Click finds the rows,
            ' fldNotNull and m_oPrompts already in place.
            a_Root = a_Xml.CreateElement("Datas")

            InitData()
        End If
    End Sub

    ''' <summary>
    ''' 提交操作
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim c_em As New cESM
        Dim oId, l_content As String
        Dim lngCount As Integer
        Dim sMsg As String
        Dim i As Integer
        Dim oCbox As HtmlControls.HtmlInputCheckBox
        Dim ayyNotNull() As String
        Dim AllMsg As String = ""
        Dim AllMsg1 As String
        Dim rtfldName As String = ""
        Dim lab As Label
        Dim strError1 As String = ""
        Dim strError2 As String = ""
        Dim txtContent As HtmlControls.HtmlInputText
        Dim l_WfExecId As String
        ' A required field fails when its text is blank or its checkbox is unticked. Any failure
        ' shows an alert and stops before anything is saved.
        If fldNotNull <> "" Then '有非空属性
            For i = 0 To tbbatch.Rows.Count - 1
                ' These casts assume the row layout built by InitData; a row with a different cell
                ' order would fail here.
                Dim oId_I As HiddenField = tbbatch.Rows(i).Cells(0).Controls(0)
                Dim oCbox_I As HtmlControls.HtmlInputCheckBox = tbbatch.Rows(i).Cells(1).Controls(0)
                Dim lab_I As Label = tbbatch.Rows(i).Cells(1).Controls(1)
                Dim txtContent_I As HtmlControls.HtmlInputText = tbbatch.Rows(i).Cells(2).Controls(0)
                '被选中的打回，获取未选中的非空字段的时候，要排除已经被选中的非空属性；  
                If f_itemExists(oId_I.Value, fldNotNull, ",") And (txtContent_I.Value.Trim = "" Or (oCbox_I.Checked = False)) Then
                    ' Collects label texts with the trailing "：" removed. For example, failing
                    ' fields Amount and Date give ",Amount,Date".
                    AllMsg = AllMsg & "," & lab_I.Text.Replace("：", "")
                End If
            Next
            If AllMsg <> "" Then ' 将非空字段进行处理
                ' Substring(1) drops the leading comma, so ",Amount,Date" becomes "Amount,Date"
                ' before it is split.
                Dim AllStr As String = AllMsg.Substring(1)
                ayyNotNull = AllStr.Split(",")

                ' Names are matched against m_oPrompts keys. A match adds its prompt plus a space
                ' to strError1; otherwise the name is appended to strError2.
                For Each rtfldName In ayyNotNull '将不为空字段拼接起来
                    If m_oPrompts.ContainsKey(rtfldName) Then  '如果有提示信息的话
                        strError1 = strError1 & m_oPrompts(rtfldName) & " "
                    Else '没有提示信息的话 
                        strError2 = strError2 & rtfldName
                    End If
                Next
            End If


            If AllMsg <> "" Then
                If strError2 <> "" Then
                    ' When some fields have no prompt, rmFunc formats resource S01009 with their
                    ' names and adds it after the prompts.
                    errWindow.innerScript(Me, "alert('" & strError1 & ", " & rmFunc(mRm.GetString("S01009"), strError2) & "');", , "showMsgClientScript", , ESScriptPriority.Low)
                    Exit Sub

                Else
                    errWindow.innerScript(Me, "alert('" & strError1 & "');", , "showMsgClientScript", , ESScriptPriority.Low)
                    Exit Sub

                End If
            End If
        End If


        ' Only ticked rows are sent. Each becomes a Data element with trimmed Id and v attributes
        ' under the Datas root, in table order.
        lngCount = tbbatch.Rows.Count
        Try
            For i = 0 To lngCount - 1
                oCbox = tbbatch.Rows(i).Cells(1).Controls(0)
                If oCbox.Checked = True Then
                    oId = CType(tbbatch.Rows(i).Cells(0).Controls(0), HiddenField).Value.Trim
                    l_content = CType(tbbatch.Rows(i).Cells(2).Controls(0), HtmlControls.HtmlInputText).Value.Trim
                    oNode = a_Xml.CreateElement("Data")
                    oNode.SetAttribute("Id", oId)
                    oNode.SetAttribute("v", l_content)
                    a_Root.AppendChild(oNode)

                End If
            Next i
        Catch ex As Exception

            ' Any exception while reading the rows releases the work items; the method then
            ' continues with whatever nodes were already added.
            checkin()
        End Try

        If a_Root Is Nothing Then
            checkin()
        End If

        Dim strDatas As String
        If (a_Root.HasChildNodes = True) Then
            strDatas = a_Root.OuterXml
        Else
            strDatas = "" '如果节点下面没有属性，则传空，不赋空标签，否则vbs分离的时候有问题
        End If
        ' This call also passes the connection's localDBKey, unlike the other Connect calls in
        ' this page.
        c_em.Connect(thisConn.m_stateForEsCore3, , thisConn.localDBKey)


        ' The query value "1" selects the send-back path; an absent value compares as zero and
        ' takes the DealWis path.
        If (ViewState("isBack") = 1) Then
            l_WfExecId = ""
            If c_em.BatchBackWorkItem(Session("repref"), ViewState("swiIds"), strDatas, ViewState("srcIds"), l_WfExecId) Then
                ' With batchBack = 1, the parent's ReturnDeptsSet(true) reloads the to-do list;
                ' otherwise the parent's document list is refreshed.
                If ViewState("batchBack") = 1 Then '是批量打回的话，刷新待办事宜页面
                    errWindow.innerScript(Me, "putOffShelter();window.parent.ReturnDeptsSet(true);", , False, , ESScriptPriority.Low)
                Else '不是批量打回的话 仍然刷新文档列表
                    errWindow.innerScript(Me, "putOffShelter();window.parent.Refresh();", , False, , ESScriptPriority.Low)
                End If
            Else
                ' On failure the page removes the shelter, reports the error and releases the work
                ' items. No refresh is requested.
                errWindow.innerScript(Me, "putOffShelter()", , False, , ESScriptPriority.Low)
                errWindow.errDebug(Me, c_em.ErrNumber - vbObjectError, c_em.ErrDescription)
                checkin()
            End If
        Else
            ' The normal path submits the same XML, work item Ids and source Ids through DealWis.
            ' On success it signals the parent with ReturnDeptsSet(true).
            If (c_em.DealWis(Session("repref"), ViewState("swiIds"), strDatas, ViewState("srcIds"))) Then
                errWindow.innerScript(Me, "putOffShelter();window.parent.ReturnDeptsSet(true);", , False, , ESScriptPriority.Low)
            Else
                errWindow.innerScript(Me, "putOffShelter()", , False, , ESScriptPriority.Low)
                errWindow.errDebug(Me, c_em.ErrNumber - vbObjectError, c_em.ErrDescription)
                checkin()
            End If
        End If
    End Sub


    ''' <summary>
    ''' 取消退出操作
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Cancelling sends nothing. It releases the work items and signals the parent with
        ' ReturnDeptsSet(false).
        oEm.Connect(thisConn.m_stateForEsCore3)

        If oEm.CheckIn(ViewState("srcIds"), ViewState("swiIds")) = False Then
            errWindow.errDebug(Me, oEm.ErrNumber - vbObjectError, oEm.ErrDescription)
        End If

        errWindow.innerScript(Me, " window.parent.ReturnDeptsSet(false);", , False, , ESScriptPriority.Low)
    End Sub
    ''' <summary>
    ''' Error path shared by InitData and btnOk_Click. It releases the records named in srcIds and
    ''' swiIds, reports a CheckIn failure through errDebug, and returns normally to its caller.
    ''' </summary>
    Public Sub checkin()
        oEm.Connect(thisConn.m_stateForEsCore3)

        If oEm.CheckIn(ViewState("srcIds"), ViewState("swiIds")) = False Then
            errWindow.errDebug(Me, oEm.ErrNumber - vbObjectError, oEm.ErrDescription)
            Exit Sub
        End If

    End Sub
End Class
End Namespace
