' Handles the notice and field settings of the workflow-task dialog. Six notice types each get a
' tree node, an enable check box and a panel of title and message boxes, all tied together by the
' trailing digit of their names. InitNotices must run first: it fills m_arrSysVars,
' m_arrSysVarNames and m_arrNotices, builds the tree and loads saved or default notice text.
' NoticeDesc2Spec and ShowNotice read those arrays to turn stored tokens into readable ones. The
' remaining handlers edit notice text through frmDgn_CustomNotice, set per-column edit flags in
' grdFlds, and turn "table<mark>field" names in txtFlds into field ids. Option Compare Text makes
' every = and Select Case string comparison here case-insensitive.
Option Compare Text

Imports System.Windows.Forms
Imports HR.Intranet.Server.Enums
Imports HR.Intranet.Server.Structure
Imports ESBase.Diagram.TaskFlow
Imports HR.Intranet.Server.BaseClass
Imports HR.Intranet.Server.Basic
Imports HR.Intranet.Server
Imports ESInterface
Imports ESBasic.Helper

Partial Friend Class frmDgn_wfTask
    Inherits BaseDialogForm

    ''' <summary>
    ''' Splits txtFlds.Text into entries on SPLIT_MARK2, then splits each entry on SPLIT_MARK into a
    ''' table name and a field name. It looks the pair up in m_oWftFlds and passes the matching
    ''' RtfId to AppItemToList with SPLIT_MARK1 to build the result. Empty text returns "" at once.
    ''' An entry with no match adds nothing, and an entry without SPLIT_MARK makes arrRtf(1) out of
    ''' range, which jumps to H.
    ''' </summary>
    Private Function RtfNamesToRtfIds() As String
        On Error GoTo H
        Dim arrDtRtf() As String
        Dim arrRtf() As String
        Dim sRtfId As String
        Dim i As Integer
        Dim j As Integer
        Dim sRet As String

100:    If txtFlds.Text = "" Then Return ""
102:    sRet = ""
104:    arrDtRtf = Split(txtFlds.Text, SPLIT_MARK2)
106:    For i = 0 To UBound(arrDtRtf)
108:        arrRtf = Split(arrDtRtf(i), SPLIT_MARK)
110:        For j = 0 To m_oWftFlds.Count - 1
112:            If arrRtf(0) = m_oWftFlds.Item(j).DtName Then
114:                If arrRtf(1) = m_oWftFlds.Item(j).RtfName Then
116:                    sRtfId = m_oWftFlds.Item(j).RtfId
118:                    AppItemToList(sRtfId, sRet, SPLIT_MARK1, False)
                        ' Only the first field matching both names is used for an entry; later
                        ' duplicates are skipped.
                        Exit For
                    End If
                End If
            Next
        Next
122:    Return sRet
' Any runtime error lands here and is reported through EchoError; the function then ends without
' assigning a value, so it returns Nothing rather than a partial list.
H:
124:    EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Function

    ''' <summary>
    ''' The trailing digit of the check box name ("chkIfMsg1" gives "1") is the key of the matching
    ''' tree node. The panel is enabled or disabled before the node check, so it follows the box
    ''' even when InitNotices added no node for this notice. When the node exists, its label becomes
    ''' the notice name plus g_strChecked while checked, or the bare name otherwise.
    ''' </summary>
    Private Sub chkIfMsg1_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkIfMsg1.CheckedChanged
        PanelTodo1.Enabled = chkIfMsg1.Checked
        Dim sNoticeType As String
        sNoticeType = Strings.Right(chkIfMsg1.Name, 1)
        If tv.Nodes(CStr(sNoticeType)) Is Nothing Then Exit Sub
        tv.Nodes(CStr(sNoticeType)).Text = m_arrNotices(sNoticeType) & IIf(chkIfMsg1.Checked, g_strChecked, "")
    End Sub

    ''' <summary>
    ''' Same as chkIfMsg1_CheckedChanged, for notice 2 and PanelTodo2.
    ''' </summary>
    Private Sub chkIfMsg2_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkIfMsg2.CheckedChanged
        PanelTodo2.Enabled = chkIfMsg2.Checked
        Dim sNoticeType As String
        sNoticeType = Strings.Right(chkIfMsg2.Name, 1)
        If tv.Nodes(CStr(sNoticeType)) Is Nothing Then Exit Sub
        tv.Nodes(CStr(sNoticeType)).Text = m_arrNotices(sNoticeType) & IIf(chkIfMsg2.Checked, g_strChecked, "")

    End Sub

    ''' <summary>
    ''' Same as chkIfMsg1_CheckedChanged, for notice 3 and PanelTodo3.
    ''' </summary>
    Private Sub chkIfMsg3_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkIfMsg3.CheckedChanged
        PanelTodo3.Enabled = chkIfMsg3.Checked
        Dim sNoticeType As String
        sNoticeType = Strings.Right(chkIfMsg3.Name, 1)
        If tv.Nodes(CStr(sNoticeType)) Is Nothing Then Exit Sub
        tv.Nodes(CStr(sNoticeType)).Text = m_arrNotices(sNoticeType) & IIf(chkIfMsg3.Checked, g_strChecked, "")

    End Sub

    ''' <summary>
    ''' Same as chkIfMsg1_CheckedChanged, for notice 4 and PanelTodo4.
    ''' </summary>
    Private Sub chkIfMsg4_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkIfMsg4.CheckedChanged
        PanelTodo4.Enabled = chkIfMsg4.Checked
        Dim sNoticeType As String
        sNoticeType = Strings.Right(chkIfMsg4.Name, 1)
        If tv.Nodes(CStr(sNoticeType)) Is Nothing Then Exit Sub
        tv.Nodes(CStr(sNoticeType)).Text = m_arrNotices(sNoticeType) & IIf(chkIfMsg4.Checked, g_strChecked, "")

    End Sub

    ''' <summary>
    ''' Same as chkIfMsg1_CheckedChanged, for notice 5 and PanelTodo5.
    ''' </summary>
    Private Sub chkIfMsg5_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkIfMsg5.CheckedChanged
        PanelTodo5.Enabled = chkIfMsg5.Checked
        Dim sNoticeType As String
        sNoticeType = Strings.Right(chkIfMsg5.Name, 1)
        If tv.Nodes(CStr(sNoticeType)) Is Nothing Then Exit Sub
        tv.Nodes(CStr(sNoticeType)).Text = m_arrNotices(sNoticeType) & IIf(chkIfMsg5.Checked, g_strChecked, "")

    End Sub

    ''' <summary>
    ''' Same as chkIfMsg1_CheckedChanged, for notice 6 and PanelTodo6.
    ''' </summary>
    Private Sub chkIfMsg6_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkIfMsg6.CheckedChanged
        PanelTodo6.Enabled = chkIfMsg6.Checked
        Dim sNoticeType As String
        sNoticeType = Strings.Right(chkIfMsg6.Name, 1)
        If tv.Nodes(CStr(sNoticeType)) Is Nothing Then Exit Sub
        tv.Nodes(CStr(sNoticeType)).Text = m_arrNotices(sNoticeType) & IIf(chkIfMsg6.Checked, g_strChecked, "")

    End Sub

    Private Sub cmdDefault_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDefault.Click
        '缺省提示信息
        Dim nd As TreeNode
        Dim sNoticeType As CESEnum_wftNoticeType
        nd = tv.CurrentNode
        ' Node names are the notice numbers "1" to "6", so the last character converts directly to
        ' the enum value.
        sNoticeType = Strings.Right(nd.Name, 1)  '获取当前节点的最后一位
        ShowDefaultNotice(sNoticeType)
    End Sub

    ''' <summary>
    ''' Asks m_oWfTask.Notices for the default title and text through the ByRef arguments, then
    ''' displays them. This replaces whatever the user typed in that notice's boxes.
    ''' </summary>
    Private Sub ShowDefaultNotice(ByVal noticeType As CESEnum_wftNoticeType)
        Dim sTitle As String
        Dim sSpec As String
        sTitle = ""
        sSpec = ""
        m_oWfTask.Notices.DefaultNotice(noticeType, sTitle, sSpec)
        ShowNotice(noticeType, sTitle, sSpec)
    End Sub

    ''' <summary>
    ''' Converts stored text to its readable form before display. Only notices 1 to 3 have a title
    ''' box, so the title argument is ignored for notices 4 to 6. Any value outside 1 to 6 changes
    ''' nothing.
    ''' </summary>
    Private Sub ShowNotice(ByVal noticeType As CESEnum_wftNoticeType, ByVal title As String, ByVal spec As String)
        '显示信息
        If noticeType = CESEnum_wftNoticeType.Notice1 Then
            txtTitle1.Text = NoticeDesc2Spec(title, False)
            txtMessage1.Text = NoticeDesc2Spec(spec, False)
        ElseIf noticeType = CESEnum_wftNoticeType.Notice2 Then
            txtTitle2.Text = NoticeDesc2Spec(title, False)
            txtMessage2.Text = NoticeDesc2Spec(spec, False)
        ElseIf noticeType = CESEnum_wftNoticeType.Notice3 Then
            txtTitle3.Text = NoticeDesc2Spec(title, False)
            txtMessage3.Text = NoticeDesc2Spec(spec, False)
        ElseIf noticeType = CESEnum_wftNoticeType.Notice4 Then
            txtMessage4.Text = NoticeDesc2Spec(spec, False)
        ElseIf noticeType = CESEnum_wftNoticeType.Notice5 Then
            txtMessage5.Text = NoticeDesc2Spec(spec, False)
        ElseIf noticeType = CESEnum_wftNoticeType.Notice6 Then
            txtMessage6.Text = NoticeDesc2Spec(spec, False)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites tokens in both directions. With desc2Spec False, stored "#var#" becomes
    ''' "#label&lt;mark&gt;name#", and stored "$&lt;RttId&lt;mark&gt;RtfId&gt;$" becomes
    ''' "$DtName&lt;mark&gt;RtfName&gt;$". With True, both replacements run the other way. For
    ''' example, a field with DtName "Staff", RtfName "Name", RttId "T1" and RtfId "F2" maps
    ''' "$&lt;T1&lt;mark&gt;F2&gt;$" to "$Staff&lt;mark&gt;Name&gt;$". Text with no matching token
    ''' comes back unchanged.
    ''' </summary>
    Private Function NoticeDesc2Spec(ByVal desc As String, ByVal desc2Spec As Boolean) As String
        Dim i As Integer

        Dim oWftFld As CESType_wftFld
        Dim sSearch As String
        Dim sReplace As String
        Dim sSysVar As String

        ' An empty input returns "" without touching the arrays.
        If Len(desc) = 0 Then
            NoticeDesc2Spec = ""
            Exit Function
        End If

        NoticeDesc2Spec = desc
        ' The label from resource 34954 prefixes every readable system-variable token, so both
        ' directions have to use this same value.
        sSysVar = LoadResString(CStr(34954))

        ' Starts at 1 because InitNotices leaves slot 0 of both arrays empty; an empty slot 0
        ' would otherwise produce a "##" search.
        For i = 1 To UBound(m_arrSysVars)
            If desc2Spec Then
                sSearch = sSysVar & SPLIT_MARK & m_arrSysVarNames(i)
                sReplace = m_arrSysVars(i)
            Else
                sSearch = m_arrSysVars(i)
                sReplace = sSysVar & SPLIT_MARK & m_arrSysVarNames(i)
            End If

            sSearch = "#" & sSearch & "#"
            sReplace = "#" & sReplace & "#"
            NoticeDesc2Spec = Replace(NoticeDesc2Spec, sSearch, sReplace)
        Next

        For i = 0 To m_oWftFlds.Count - 1
            oWftFld = m_oWftFlds.Item(i)
            ' Only fields whose style is TableStyleCol are translated; any other field token is
            ' left as written.
            If oWftFld.Style = CESEnum_TabStyle.TableStyleCol Then
                If desc2Spec Then
                    sSearch = oWftFld.DtName & SPLIT_MARK & oWftFld.RtfName
                    sReplace = "<" & oWftFld.RttId & SPLIT_MARK & oWftFld.RtfId
                Else
                    sSearch = "<" & oWftFld.RttId & SPLIT_MARK & oWftFld.RtfId
                    sReplace = oWftFld.DtName & SPLIT_MARK & oWftFld.RtfName
                End If

                ' The ">" comes before the closing "$" in both forms, so the readable form looks
                ' like "$Staff<mark>Name>$".
                sSearch = "$" & sSearch & ">$"
                sReplace = "$" & sReplace & ">$"
                NoticeDesc2Spec = Replace(NoticeDesc2Spec, sSearch, sReplace)
            End If
        Next

    End Function

    ''' <summary>
    ''' Opens a new frmDgn_CustomNotice with the form fields and system variable names, so the user
    ''' can insert tokens. desc goes in as the current text and comes back edited. The caller writes
    ''' desc back only when this returns True, which leaves the text box alone when the dialog
    ''' returns False.
    ''' </summary>
    Private Function ShowCustomNotice( _
     ByVal noticeType As CESEnum_wftNoticeType, _
     ByVal hasNewLine As Boolean, _
     ByVal descTitle As String, _
      ByRef desc As String) As Boolean
        Dim frm As New frmDgn_CustomNotice
        ShowCustomNotice = frm.ShowAndReturn(noticeType, hasNewLine, descTitle, m_oWftFlds, m_arrSysVarNames, desc)
        frm = Nothing
    End Function


    ''' <summary>
    ''' Title boxes exist only for notices 1 to 3; hasNewLine False is passed for titles.
    ''' </summary>
    Private Sub cmdTitle1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdTitle1.Click
        Dim sTitle As String
        sTitle = txtTitle1.Text
        If Not ShowCustomNotice(CESEnum_wftNoticeType.Notice1, False, LblTitle1.Text, sTitle) Then Exit Sub
        txtTitle1.Text = sTitle
    End Sub

    Private Sub cmdTitle2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdTitle2.Click
        Dim sTitle As String
        sTitle = txtTitle2.Text
        If Not ShowCustomNotice(CESEnum_wftNoticeType.Notice2, False, LblTitle2.Text, sTitle) Then Exit Sub
        txtTitle2.Text = sTitle
    End Sub

    Private Sub cmdTitle3_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdTitle3.Click
        Dim sTitle As String
        sTitle = txtTitle3.Text
        If Not ShowCustomNotice(CESEnum_wftNoticeType.Notice3, False, LblTitle3.Text, sTitle) Then Exit Sub
        txtTitle3.Text = sTitle
    End Sub


    ''' <summary>
    ''' Messages of notices 1 to 3 are edited with hasNewLine True.
    ''' </summary>
    Private Sub cmdMessage1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMessage1.Click
        Dim sDesc As String
        sDesc = txtMessage1.Text
        If Not ShowCustomNotice(CESEnum_wftNoticeType.Notice1, True, LblMessage1.Text, sDesc) Then Exit Sub
        txtMessage1.Text = sDesc
    End Sub

    Private Sub cmdMessage2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMessage2.Click
        Dim sDesc As String
        sDesc = txtMessage2.Text
        If Not ShowCustomNotice(CESEnum_wftNoticeType.Notice2, True, LblMessage2.Text, sDesc) Then Exit Sub
        txtMessage2.Text = sDesc
    End Sub

    Private Sub cmdMessage3_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMessage3.Click
        Dim sDesc As String
        sDesc = txtMessage3.Text
        If Not ShowCustomNotice(CESEnum_wftNoticeType.Notice3, True, LblMessage3.Text, sDesc) Then Exit Sub
        txtMessage3.Text = sDesc
    End Sub

    ''' <summary>
    ''' Messages of notices 4 to 6 are edited with hasNewLine False, unlike notices 1 to 3.
    ''' </summary>
    Private Sub cmdMessage4_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMessage4.Click
        Dim sDesc As String
        sDesc = txtMessage4.Text
        If Not ShowCustomNotice(CESEnum_wftNoticeType.Notice4, False, LblMessage4.Text, sDesc) Then Exit Sub
        txtMessage4.Text = sDesc
    End Sub

    Private Sub cmdMessage5_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMessage5.Click
        Dim sDesc As String
        sDesc = txtMessage5.Text
        If Not ShowCustomNotice(CESEnum_wftNoticeType.Notice5, False, LblMessage5.Text, sDesc) Then Exit Sub
        txtMessage5.Text = sDesc
    End Sub

    Private Sub cmdMessage6_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMessage6.Click
        Dim sDesc As String
        sDesc = txtMessage6.Text
        If Not ShowCustomNotice(CESEnum_wftNoticeType.Notice6, False, LblMessage6.Text, sDesc) Then Exit Sub
        txtMessage6.Text = sDesc
    End Sub


    ''' <summary>
    ''' Builds the system-variable tables, then sets up each of the six notices in turn: its tree
    ''' node, its check box and its text. Must run before any NoticeDesc2Spec call, since that reads
    ''' the tables filled here.
    ''' </summary>
    Private Sub InitNotices()
        Dim arrSysVar() As String
        Dim arrSysVarName() As String

        Dim i As Integer
        Dim iCount As Integer
        Dim oExpWrapper As cExpressionWrapper
        Dim isIFMsg As Boolean
        Dim sTitle As String
        Dim sDesc As String
        Dim sSysVariable As String
        Dim sSysVarName As String
        Dim oNotice As CESType_wftNotice
        sSysVariable = ""
        sSysVarName = ""

        oExpWrapper = New cExpressionWrapper
        oExpWrapper.GetSysVar(sSysVariable, sSysVarName)
        arrSysVar = Split(sSysVariable, SPLIT_MARK2)
        arrSysVarName = Split(sSysVarName, SPLIT_MARK2)

        ' The item count comes from the name list; the value list is assumed to have at least as
        ' many entries.
        iCount = UBound(arrSysVarName) + 1

        ' Nine extra slots follow the fetched variables, and slot 0 stays unused. For example, 3
        ' fetched variables give bounds of 12: slots 1 to 3 hold fetched values and slots 4 to 12
        ' hold the built-in ones.
        ReDim m_arrSysVars(iCount + 9)
        ReDim m_arrSysVarNames(iCount + 9)
        For i = 1 To iCount
            ' Only the part after the first SPLIT_MARK in each fetched entry is kept as the name.
            m_arrSysVarNames(i) = Split(arrSysVar(i - 1), SPLIT_MARK)(1)
            m_arrSysVars(i) = arrSysVarName(i - 1)
        Next

        For i = 1 To 9
            ' Names of the nine built-in variables come from resources 34941 to 34949, in the same
            ' order as the values set below.
            m_arrSysVarNames(iCount + i) = LoadResString(CStr(34940 + i))
        Next

        m_arrSysVars(iCount + 1) = "当前单位"
        m_arrSysVars(iCount + 2) = "当前日期"
        m_arrSysVars(iCount + 3) = "当前日期时间"
        m_arrSysVars(iCount + 4) = "当前时间"
        m_arrSysVars(iCount + 5) = "本年第一天"
        m_arrSysVars(iCount + 6) = "本月第一天"
        m_arrSysVars(iCount + 7) = "本月最后一天"
        m_arrSysVars(iCount + 8) = "本周第一天"
        m_arrSysVars(iCount + 9) = "本周最后一天"


        sTitle = ""
        sDesc = ""
        ' All panels start disabled; checking a box below enables its panel through the
        ' CheckedChanged handlers.
        PanelTodo1.Enabled = False
        PanelTodo2.Enabled = False
        PanelTodo3.Enabled = False
        PanelTodo4.Enabled = False
        PanelTodo5.Enabled = False
        PanelTodo6.Enabled = False

        isIFMsg = True
        For i = 1 To 6
            If i = 6 Then
                m_arrNotices(i) = LoadResString(gsCustomObjSendMsg, "自定义对象发送消息")
            Else
                m_arrNotices(i) = LoadResString(CStr(34965 + i))
            End If

            '添加树节点
            isIFMsg = True
            ' With Feature at 0 or below, only notice 5 gets a tree node. The other notices are
            ' still loaded and filled, but their check box handlers find no node to relabel.
            If Not (g_newConnState.loginInfo.Feature > 0) Then
                If i <> 5 Then
                    isIFMsg = False
                End If
            End If
            If isIFMsg Then
                ' The node is added before its check box is set below, so the CheckedChanged
                ' handler can find the node and mark it.
                tv.AddNode(CStr(i), m_arrNotices(i), "", "", "", False, False, False, Nothing)
            End If

            ' Defaults are fetched first, so a saved notice with an empty title or spec keeps the
            ' default for that part.
            m_oWfTask.Notices.DefaultNotice(i, sTitle, sDesc)

            If m_oWfTask.Notices.ContainsKey(CStr(i)) Then
                oNotice = m_oWfTask.Notices.Item(CStr(i))
                ' Setting Checked to True raises CheckedChanged, which enables the panel and
                ' relabels the node.
                Select Case oNotice.NoticeType
                    Case CESEnum_wftNoticeType.Notice1
                        chkIfMsg1.Checked = True
                    Case CESEnum_wftNoticeType.Notice2
                        chkIfMsg2.Checked = True
                    Case CESEnum_wftNoticeType.Notice3
                        chkIfMsg3.Checked = True
                    Case CESEnum_wftNoticeType.Notice4
                        chkIfMsg4.Checked = True
                    Case CESEnum_wftNoticeType.Notice5
                        chkIfMsg5.Checked = True
                    Case CESEnum_wftNoticeType.Notice6
                        chkIfMsg6.Checked = True
                End Select

                If Len(oNotice.NoticeSpec) > 0 Then
                    sDesc = oNotice.NoticeSpec
                End If

                If Len(oNotice.NoticeTitle) > 0 Then
                    sTitle = oNotice.NoticeTitle
                End If
            End If
            ' Every notice is displayed, whether or not it has a node in the tree.
            Call ShowNotice(i, sTitle, sDesc)
        Next

        ' A new task turns on notice 5, and also notice 6 when Feature is at least
        ' APPSwitch (the WeChat and DingTalk apps), overriding anything loaded above.
        If m_bNew Then
            chkIfMsg5.Checked = True
            If g_newConnState.loginInfo.Feature >= Enum_Feature.APPSwitch Then
                chkIfMsg6.Checked = True
            End If
        End If

        ' Selecting the first node raises AfterSelect, which shows its panel. Node 5 is always
        ' added, so index 0 exists; with Feature at 0 or below it is notice 5.
        tv.SelectedNode = tv.Nodes(0)

    End Sub


    ''' <summary>
    ''' Hides all six message panels, then shows the one whose number matches the last character of
    ''' the current node's name. At most one panel is ever visible.
    ''' </summary>
    Private Sub tv_AfterSelect(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
        Dim sNoticeType As CESEnum_wftNoticeType
        Dim nd As String
        nd = tv.CurrentNode.Name
        sNoticeType = Strings.Right(nd, 1)  '获取当前节点的最后一位

        panelMessage1.Visible = False
        panelMessage2.Visible = False
        panelMessage3.Visible = False
        panelMessage4.Visible = False
        panelMessage5.Visible = False
        panelMessage6.Visible = False

        Select Case sNoticeType
            Case CESEnum_wftNoticeType.Notice1
                panelMessage1.Visible = True
            Case CESEnum_wftNoticeType.Notice2
                panelMessage2.Visible = True
            Case CESEnum_wftNoticeType.Notice3
                panelMessage3.Visible = True
            Case CESEnum_wftNoticeType.Notice4
                panelMessage4.Visible = True
            Case CESEnum_wftNoticeType.Notice5
                panelMessage5.Visible = True
            Case CESEnum_wftNoticeType.Notice6

                panelMessage6.Visible = True
        End Select
    End Sub


    ''' <summary>
    ''' Clears chkAll whenever the table changes, so it never shows the state of an earlier table
    ''' selection.
    ''' </summary>
    Private Sub cboTab_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTab.SelectedIndexChanged
        chkAll.Checked = False
    End Sub

    ''' <summary>
    ''' Clears chkAll whenever the column choice changes, for the same reason as cboTab.
    ''' </summary>
    Private Sub cboCol_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboCol.SelectedIndexChanged
        chkAll.Checked = False
    End Sub

    ''' <summary>
    ''' Sets one flag column for every grid row whose TabName equals the table chosen in cboTab. The
    ''' column is CanEdit offset by cboCol.ItemData; for example, an ItemData of 2 writes to column
    ''' CanEdit + 2. CBool of CheckState gives False only for Unchecked; Checked and Indeterminate
    ''' both give True.
    ''' </summary>
    Private Sub chkAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkAll.Click
        Dim i As Integer
        For i = 0 To grdFlds.RowCount - 1
            If cboTab.Text = grdFlds.Text(i, CESEnum_GrdCol.TabName) Then
                grdFlds.Text(i, CObj(CESEnum_GrdCol.CanEdit) + cboCol.ItemData) = CBool(chkAll.CheckState)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column 6 and a fourth cboCol entry are shown only while the box is both enabled and checked;
    ''' otherwise the column gets width 0 and is hidden.
    ''' </summary>
    Private Sub chkSaveRetData_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSaveRetData.CheckedChanged
        grdFlds.Columns(6).Width = IIf(chkSaveRetData.Enabled AndAlso chkSaveRetData.Checked, 100, 0)    '公式(赋值内容)
        grdFlds.Columns(6).Visible = chkSaveRetData.Enabled AndAlso chkSaveRetData.Checked    '公式(赋值内容)
        If chkSaveRetData.Enabled AndAlso chkSaveRetData.Checked Then
            ' Adds the extra column choice at index 3, which the chkAll handler then uses through
            ' ItemData.
            cboCol.AddItem(3, LoadResString(gsGrdRowCanEditMode), True)
        Else
            ' The guard stops RemoveIndex from failing when the extra entry is not present.
            If cboCol.Items.Count > 3 Then
                cboCol.RemoveIndex(3)
            End If
            ' Resetting to the first entry keeps the selection from pointing at the removed entry.
            cboCol.SelectedIndex = 0
        End If
    End Sub

End Class
