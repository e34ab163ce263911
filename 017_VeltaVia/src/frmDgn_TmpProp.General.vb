' Drives a modal dialog for viewing and editing a template's properties. Init loads the template
' from the repository into m_oTmp and fills every tab, and ShowAndReturn prunes tabs before
' showing the dialog. On OK, ValidInput checks the input. btnOK_Click then copies control values
' back into m_oTmp (partly through SetTmpAcl and SetAdvanced), saves it with UpdateProp and
' notifies gModule. The tree helpers fill m_hTvChecked, which maps each checked index-tree key to
' its display text, and GetIndexSpec later uses that map to turn the typed format into the stored
' specification.
Option Compare Text
Option Strict Off
Option Explicit On

Partial Public Class frmDgn_TmpProp
	Inherits BaseDialogForm
	''' <summary>
	''' Loaded from m_oProp.PromptNextSilent in Init.
	''' </summary>
	Private WithEvents chkPromptNextSilent As System.Windows.Forms.CheckBox
	''' <summary>
	''' Loaded from m_oTmp.Prop.UseWfPrintRead in Init.
	''' </summary>
	Private WithEvents chkUseWfPrintRead As System.Windows.Forms.CheckBox
	
	''' <summary>
	''' Returns the dialog result, and rtName receives the saved template name only when the user
	''' confirms with OK. The id stored here in m_sRtId is what Init uses to load the template.
	''' </summary>
	Public Function ShowAndReturn(ByVal tabIndex As Integer, ByVal rtId As String, _
		ByRef rtName As String) As DialogResult
        m_sRtId = rtId
        m_sRtName = rtName

        ' A positive tabIndex keeps only that page. Removal runs from index 8 down to 0 so that
        ' pages still to be visited keep their indexes; with tabIndex 3, pages 8 to 4 and then 2
        ' to 0 go, leaving the old page 3 alone.
        If tabIndex > 0 Then
            Dim i As Integer
            '删除除定制tab页外的所有其他tab页
            For i = 8 To 0 Step -1
                If i <> tabIndex Then
                    TabControl.TabPages.RemoveAt(i)
                End If
            Next
        End If
        Me.TabControl.TabPages.Remove(Me.tpgOld)

        ' The advanced page is shown only when g_iFeature is above 3.
        If DMConst.g_iFeature <= 3 Then
            Me.TabControl.TabPages.Remove(Me.tpgAdvanced)
        End If

        If tabIndex = 2 Then
            btnDsnAuth.Visible = False
        End If

        Me.TabControl.SelectedIndex = CESEnum_TabPageIndex.General
        ' Blocks until the dialog closes, after which DialogResult holds OK or Cancel as set by
        ' the button handlers.
        MyBase.ShowAndReturn()

        ShowAndReturn = DialogResult
        If DialogResult = DialogResult.OK Then
            rtName = m_sRtName
        End If
    End Function

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Dim oTmp As cTmp

        ' A failed check leaves the dialog open; ValidInput has already shown the message and
        ' usually switched to the relevant tab.
        If Not ValidInput() Then
            Exit Sub
        End If

        m_oProp.ProtectPwd = txtProCode.Text()

        '内存中修改
        oTmp = m_oTmp

        ' For query-only templates, a checked lock box clears the stored lock or lock-delete
        ' expression and its related fields.
        If oTmp.QryOnly Then
            If Me.chkLockExp.Checked Then
                oTmp.IfLockByExp = False
                oTmp.LockDts = ""
                oTmp.LockJoinCond = ""
                oTmp.LockExpText = ""
            End If

            If Me.ChkLockDeleteExp.Checked Then
                oTmp.IfLockDeleteByExp = False
                oTmp.LockDeleteDts = ""
                oTmp.LockDeleteJoinCond = ""
                oTmp.LockDeleteExpText = ""
            End If
        End If
        oTmp.RtNo = txtNum.Text()
        oTmp.RtName = txtName.Text()
        ' An empty category box detaches the template from any class: id 0 and empty names.
        If Len(txtSort.Text) = 0 Then
            oTmp.ClassFullName = ""
            oTmp.ClassName = ""
            oTmp.ClassId = 0
        End If
        ' The default radio stores index type 0 and the custom radio stores 1, matching the
        ' mapping Init reads back.
        oTmp.IndexType = IIf(rboDefault.Checked, 0, 1)
        oTmp.IndexDesc = txtFormat.Text()
        oTmp.IndexSpec = GetIndexSpec()

        ' Drops only the local alias; the edits stay on m_oTmp.
        oTmp = Nothing
        SetTmpAcl()

        ' Both in-memory setters must run before the save below, or their changes would not reach
        ' the database.
        SetAdvanced()

        '更新到数据库
        If Not m_oRepo.UpdateProp(m_oTmp, True, False) Then
            ErrorControl.EchoError(m_oRepo.ErrNumber, m_oRepo.ErrDescription, "", True, 0)
            Exit Sub
        End If
        ' Kept so ShowAndReturn can hand the saved name back through rtName.
        m_sRtName = m_oTmp.RtName

        Me.DialogResult = DialogResult.OK

        gModule.TmpPropChanged(m_oTmp)

        Me.Close()
    End Sub

    ''' <summary>
    ''' Maps the stored export type onto the two check boxes. Any other value leaves both boxes as
    ''' designed. For storage, InheritNFS takes precedence over SaveFileInNFS, and the database
    ''' radio is the fallback.
    ''' </summary>
    Private Sub InitAdvanced()
        Select Case m_oTmp.Prop.ExportFileType
            Case CESEnum_ExportFileType.ExportPDFAndExcel
                chkExcel.Checked = True
                chkPdf.Checked = True
            Case CESEnum_ExportFileType.ExportExcel
                chkExcel.Checked = True
                chkPdf.Checked = False
            Case CESEnum_ExportFileType.ExportPDF
                chkPdf.Checked = True
                chkExcel.Checked = False
        End Select

        If m_oTmp.Prop.InheritNFS Then
            rdoInheritNFS.Checked = True
        ElseIf m_oTmp.Prop.SaveFileInNFS Then
            rdoNFS.Checked = True
        Else
            rdoDB.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Reverse of InitAdvanced. When neither export box is checked, ExportFileType keeps its
    ''' previous value. The database radio results in both storage flags being False.
    ''' </summary>
    Private Sub SetAdvanced()
        If chkExcel.Checked AndAlso chkPdf.Checked Then
            m_oTmp.Prop.ExportFileType = CESEnum_ExportFileType.ExportPDFAndExcel
        ElseIf chkExcel.Checked Then
            m_oTmp.Prop.ExportFileType = CESEnum_ExportFileType.ExportExcel
        ElseIf chkPdf.Checked Then
            m_oTmp.Prop.ExportFileType = CESEnum_ExportFileType.ExportPDF
        End If

        m_oTmp.Prop.InheritNFS = rdoInheritNFS.Checked
        m_oTmp.Prop.SaveFileInNFS = rdoNFS.Checked
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order, and the first failure shows a message and returns False. Number
    ''' and name are cleaned with ClearSpecChar and written back to their boxes, so later steps and
    ''' btnOK_Click use the cleaned text.
    ''' </summary>
    Private Function ValidInput() As Boolean
        Dim sAcl As String
        Dim sRoleIds As String
        Dim i, j As Integer

        ValidInput = False

        ' Choosing partial protection is refused unless the template is already stored with
        ' ProtectSome.
        If rboProSome.Checked() And (m_oTmp.Prop.ProtectType <> CESEnum_ProtectType.ProtectSome) Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(ESMappingType.GetString(112438), ESMappingType.GetString(112454)), True)
            Exit Function
        End If

        txtNum.Text = PubFunc.ClearSpecChar(txtNum.Text)
        txtName.Text = PubFunc.ClearSpecChar(txtName.Text)
        If txtNum.Text = "" Or txtName.Text = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(52900), True)
            TabControl.SelectedTab = TabControl.TabPages(CESEnum_TabPageIndex.General)
            Exit Function
        End If

        ' Number and name must be at most 49 characters; the message is built with 50.
        If txtNum.Text.Length > 49 Then
            ErrorControl.EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(ESMappingType.GetString(112480), ESMappingType.GetString(112496)), 50))
            Exit Function
        End If

        If txtName.Text.Length > 49 Then
            ErrorControl.EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(ESMappingType.GetString(112536), ESMappingType.GetString(112552)), 50))
            Exit Function
        End If

        If Me.chkSuccSvPntTip.Checked And Trim(cboPntItem.Text) = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(52988), True)
            TabControl.SelectedTab = tpgPushAuth
            Exit Function
        End If


        Dim sErrMsg As String = ""
        ' Uniqueness of name and number is decided by the repository, which also supplies the
        ' message text.
        If Not m_oRepo.IsUnique(m_oTmp, Me.txtName.Text(), Me.txtNum.Text(), sErrMsg) Then

            ErrorControl.EchoMsg(sErrMsg, True)
            Exit Function

        End If

        '检查是否选择了角色
        If GrdAuth.Rows.Count = 0 Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(52970), True)
            TabControl.SelectedTab = tpgTMPAuth
            btnAddRole.Focus()
            Exit Function
        End If

        '检查模板密码
        If ((chkProCode.Checked = True) And (txtProCode.Text = "")) Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(52901), True)
            Exit Function
        End If

        '检查锁定设置时间和导入时间
        If chkLockExp.Checked() And (m_oTmp.LockExpText = "") Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(52902), True)
            TabControl.SelectedTab = tpglock
            Exit Function
        End If

        '检查锁定删除设置时间和导入时间
        If ChkLockDeleteExp.Checked AndAlso m_oTmp.LockDeleteExpText = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(52902), True)
            TabControl.SelectedTab = tpglock
            Exit Function
        End If

        ' sRoleIds and sAcl collect column 2 and column 5 of earlier rows as parallel ";"-joined
        ' lists, so position j in both lists refers to the same row.
        sRoleIds = ""
        sAcl = ""
        '检查用户
        For i = 0 To GrdAuth.Rows.Count - 1
            If sRoleIds <> "" Then
                Dim toCheckTmps() As String
                Dim toCheckTmp1s() As String
                toCheckTmps = Split(sRoleIds, ";")
                toCheckTmp1s = Split(sAcl, ";")
                For j = 0 To UBound(toCheckTmps)
                    ' A repeated role id is rejected when IsSame reports that the two department
                    ' lists share nothing. For example, role R1 with "A粀B" followed by R1 with "C"
                    ' fails, while R1 with "A粀B" followed by R1 with "B" passes.
                    If toCheckTmps(j) = GrdAuth.Text(i, 2) And Not IsSame(toCheckTmp1s(j), GrdAuth.Text(i, 5)) Then
                        ErrorControl.EchoMsg(ResourceControl.LoadResString(52993), True)
                        btnAddRole.Focus()
                        Exit Function
                    End If
                Next j
                sRoleIds = sRoleIds & ";" & GrdAuth.Text(i, 2)
                sAcl = sAcl & ";" & GrdAuth.Text(i, 5)
            Else
                sRoleIds = GrdAuth.Text(i, 2)
                sAcl = GrdAuth.Text(i, 5)
            End If
        Next

        If CheckFileType() = False Then
            TabControl.SelectedTab = tpgAdvanced
            Exit Function
        End If

        ValidInput = True
    End Function

    ''' <summary>
    ''' Returns False when both lists are equal or when any entry split on "粀" appears in both; it
    ''' returns True only for disjoint lists. Resource string 52977 counts as an empty list, so two
    ''' such values compare equal and give False.
    ''' </summary>
    Private Function IsSame(ByVal sDept1 As String, ByVal sDept2 As String) As Boolean
        If sDept1 = ResourceControl.LoadResString(52977) Then sDept1 = ""
        If sDept2 = ResourceControl.LoadResString(52977) Then sDept2 = ""
        If sDept1 = sDept2 Then
            IsSame = False
            Exit Function
        End If

        Dim toCheck1s() As String
        Dim toCheck2s() As String
        toCheck1s = Split(sDept1, "粀")
        toCheck2s = Split(sDept2, "粀")

        Dim i, j As Integer
        For i = 0 To UBound(toCheck1s)
            For j = 0 To UBound(toCheck2s)
                If toCheck1s(i) = toCheck2s(j) Then
                    IsSame = False
                    Exit Function
                End If
            Next
        Next

        IsSame = True
    End Function

    ''' <summary>
    ''' Replaces, for each checked tree key, the wrapped display text in the format with the wrapped
    ''' key. For example, a checked entry "r3t7" mapped to "Tbl.Fld" turns every wrapped "Tbl.Fld"
    ''' into wrapped "r3t7". An empty format or an empty map returns the format unchanged.
    ''' </summary>
    Private Function GetIndexSpec() As String
        Dim sIndexSpec As String
        Dim sKey As String
        sIndexSpec = txtFormat.Text
        If Len(sIndexSpec) > 0 And m_hTvChecked.Count > 0 Then
            For Each sKey In m_hTvChecked.Keys
                sIndexSpec = Replace(sIndexSpec, ESMappingType.GetString(112628) & m_hTvChecked(sKey) & ESMappingType.GetString(112634), ESMappingType.GetString(112640) & sKey & ESMappingType.GetString(112646))
            Next
        End If

        GetIndexSpec = sIndexSpec
    End Function

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Must run after m_sRtId is set. The repository connects before GetOne; if the template cannot
    ''' be loaded, the error is shown and the controls stay unfilled.
    ''' </summary>
    Public Sub Init()
        '工作组隐藏网页填报选项
        If g_newConnState.loginInfo.feature <= 0 Then
            TabControl.TabPages.Remove(tpgWeb)

            chkDisableExlEventWhenGetFinger.Visible = False
        End If

        m_oRepo.Connect(g_newConnState, "", "")

        m_oTmp = m_oRepo.GetOne(m_sRtId, CESEnum_KeyName.Id, False)

        If IsNothing(m_oTmp) Then
            ErrorControl.EchoError(m_oRepo)
            Exit Sub
        End If

        m_oProp = m_oTmp.Prop

        txtNum.Text = m_oTmp.RtNo
        txtName.Text = m_oTmp.RtName
        txtSort.Text = m_oTmp.ClassFullName
        lblLstUptTime.Text = m_oTmp.UpdTime.ToString
        lblLstUpt.Text = m_oTmp.UpdUName
        lblCreator.Text = m_oTmp.CreUName
        lblCrtTime.Text = m_oTmp.CreTime.ToString

        '信息展现:数据收集
        rboQryOnly.Checked = m_oTmp.QryOnly
        rboSaveToLocal.Checked = m_oProp.QrySaveLocal
        rboSaveToLocal.Visible = rboQryOnly.Checked()

        rboIsCAX.Checked = False
        grpCaxTypes.Enabled = False

        grpFormDocMatch.Enabled = False

        ' When more than one page remains, the page at index 1 is removed unconditionally.
        If Me.TabControl.TabCount > 1 Then
            TabControl.TabPages.RemoveAt(1)

        End If

        '模板权限
        InitGrdRole()
        '部门
        ShowAuth_(GrdAuth, m_oTmp.Acl)

        '文档保护
        Select Case m_oTmp.Prop.ProtectType
            Case CESEnum_ProtectType.NoProtect
                rboNoPro.Checked = True
            Case CESEnum_ProtectType.ProtectAll
                rboProAll.Checked = True
            Case CESEnum_ProtectType.ProtectSome
                rboProSome.Checked = True
        End Select
        ' An empty stored password means no password: the box is unchecked and the text field
        ' disabled.
        If (m_oTmp.Prop.ProtectPwd = "") Then
            chkProCode.Checked = False
            txtProCode.Enabled = False
        Else
            chkProCode.Checked = True
            txtProCode.Text = m_oTmp.Prop.ProtectPwd
        End If
        chkOnProSltCell.Checked = m_oTmp.Prop.SelLockedCell
        chkOnProExcelFml.Checked = m_oTmp.Prop.LockFormula
        chkOnProCalculationFml.Checked = m_oTmp.Prop.CalculationFormula
        chkOnProCalculationFmlUpd.Checked = m_oTmp.Prop.CalculationFormulaUpd
        chkOnProChnCell.Checked = m_oTmp.Prop.SetFormat
        chkProOnOpen.Checked = m_oTmp.Prop.ProtectOnOpen
        chkFlActFbnPst.Checked = m_oTmp.Prop.NoPaste
        chkFlActpstCtt.Checked = m_oTmp.Prop.PasteVOnly
        Me.ChkMakeThumbnail.Checked = m_oTmp.Prop.MakeThumbnail
        chkDisableExlEventWhenGetFinger.Checked = m_oTmp.Prop.DisableExlEventWhenGetFinger
        chkIgnoreFile.Checked = m_oProp.IgnoreFile

        '信息控制:填报
        '保存检查
        chkPreSvChkDttp.Checked = m_oTmp.Prop.CheckDataType
        chkPreSvChkCell.Checked = m_oTmp.Prop.CheckValid
        chkPreSvSvxls.Checked = m_oTmp.Prop.SaveFile

        '保存后
        chkOnSvPopWin.Checked = m_oTmp.Prop.PopWinOnSave
        chkPromptNext.Checked = m_oProp.PromptNext
        chkPromptNextSilent.Checked = m_oProp.PromptNextSilent
        chkAftSvAutoClose.Checked = m_oProp.CloseAfterSave

        '定时保存
        With cboInterval
            .AddItem(CESEnum_TimeUnit.Minute, ResourceControl.LoadResString(ESMappingType.GetString(112652), ESMappingType.GetString(112668)), True)
            .AddItem(CESEnum_TimeUnit.Hour, ResourceControl.LoadResString(ESMappingType.GetString(112674), ESMappingType.GetString(112690)), True)
        End With
        chkTimingSave.Checked = m_oTmp.Prop.TimingSave
        txtInterval.Text = CStr(m_oTmp.Prop.TimingSaveInterval)
        cboInterval.ItemData = m_oTmp.Prop.TimingSaveIntervalUnit

        'pub打印
        With cboPntItem
            .AddItem(CESEnum_PromptPrint.None, ESMappingType.GetString(112698), True)
            .AddItem(CESEnum_PromptPrint.PrintOneIfPointed, ResourceControl.LoadResString(ESMappingType.GetString(112704)), True)
            If g_newConnState.loginInfo.feature > 0 Then
                .AddItem(CESEnum_PromptPrint.PrintJBIfPointed, ResourceControl.LoadResString(ESMappingType.GetString(112718)), True)
            End If
        End With

        If m_oTmp.Prop.PromptPrint = CESEnum_PromptPrint.None Then
            chkSuccSvPntTip.Checked = False
            cboPntItem.Enabled = False
        Else
            chkSuccSvPntTip.Checked = True
            Dim iToGet As Integer = 0
            ' The stored value is used directly as a list position. The bound check skips
            ' selection when the value has no item, for example a stored PrintJB when feature is 0
            ' and only two items exist.
            Integer.TryParse(CStr(CInt(m_oTmp.Prop.PromptPrint)), iToGet)
            If iToGet <= CInt(cboPntItem.Items.Count - 1) Then
                cboPntItem.SelectedIndex = m_oTmp.Prop.PromptPrint
            End If
        End If
        chkFbnPntBfSv.Checked = m_oTmp.Prop.NoSaveNoPrint
        chkSvCpy.Checked = m_oTmp.Prop.LocalUnprotect
        Me.chkNoPrompSave.Checked = m_oProp.NoPromptAfterSave

        Me.chkUseWfPrintRead.Checked = m_oTmp.Prop.UseWfPrintRead

        '控制文档内容
        Me.chkWebFillable.Checked() = m_oTmp.Prop.WebFillable
        Me.chkCanDownload.Checked = m_oTmp.Prop.CanDownload

        '锁定时间和过期时间
        If m_oTmp.LockExpText = "" Then
            Me.chkLockExp.Checked = False
            Me.btnExp.Enabled = False
            Me.txtLockExp.Enabled = False

        Else
            Me.chkLockExp.Checked = True
            Me.btnExp.Enabled = True
            Me.txtLockExp.Enabled = True
        End If
        If m_oTmp.LockDeleteExpText = "" Then
            Me.ChkLockDeleteExp.Checked = False
            Me.cmdLockDeleteExp.Enabled = False
            Me.txtLockDeleteExp.Enabled = False

        Else
            Me.ChkLockDeleteExp.Checked = True
            Me.cmdLockDeleteExp.Enabled = True
            Me.txtLockDeleteExp.Enabled = True
        End If
        ShowLockDesc(-1)

        '模板索引号
        If m_oTmp.IndexType = 0 Then
            rboDefault.Checked = True
        Else
            rboCustomer.Checked = True
        End If
        txtFormat.Text = m_oTmp.IndexDesc
        ' The format box can be edited only for the custom index type 1.
        txtFormat.Enabled = (m_oTmp.IndexType = 1)

        ' Both trees add their checked keys to m_hTvChecked, which GetIndexSpec relies on when OK
        ' is pressed.
        InitTv_sysVar()
        InitIndexTv()

        Me.InitRepCycle()

        '报表分类
        Select Case m_oTmp.Prop.RepType
            Case 1
                Me.rboForm.Checked = True
            Case 2
                Me.rboAccount.Checked = True
            Case 3
                Me.rboStaticReport.Checked = True
        End Select

        '周期类型
        Select Case m_oTmp.Prop.CycleType
            Case 0    '自然周期
                Me.rboNaturlyMonth.Checked = True
            Case 1 '倒排制
                Me.rboAccountMonth.Checked = True
        End Select

        InitAdvanced()

    End Sub

    ''' <summary>
    ''' Builds a "Digest" root and one child per system variable. Names are split on sFlag3 and
    ''' fields on sFlag4, and entry i of each list forms one pair, so the field list must have at
    ''' least as many entries as the name list.
    ''' </summary>
    Private Sub InitTv_sysVar()
        Dim tmps() As String
        Dim tmp1s() As String
        Dim cExpressionWrapperTemp As New cExpressionWrapper
        Dim sNames As String
        Dim sFileds As String
        Dim sFiled As String
        Dim sName As String

        sNames = ""
        sFileds = ""
        sFiled = ""
        sName = ""

        cExpressionWrapperTemp.GetSysVar(sNames, sFileds)
        tmps = Split(sNames, PubConst.sFlag3)
        tmp1s = Split(sFileds, PubConst.sFlag4)


        Dim ib As Boolean
        Dim i As Integer
        Dim sIndexSpec As String
        Dim iUBound As Integer
        Dim vItemName As String

        tvDigestitem.AddNode("Digest", ResourceControl.LoadResString(ESMappingType.GetString(112760)), "", "", "", False, False, False, Nothing)
        sIndexSpec = m_oTmp.IndexSpec

        iUBound = UBound(tmps)
        vItemName = ""
        For i = 0 To iUBound
            sFiled = tmp1s(i)
            sName = tmps(i)
            ' Whether a variable is checked depends on PubFunc.ItemExists being given the
            ' comma-wrapped field, the stored spec and ";".
            ib = PubFunc.ItemExists("," & sFiled & ",", sIndexSpec, ";")
            ' The node text is the part of the name after its first "t"; a name without "t" would
            ' have no such part.
            tvDigestitem.AddNode(sFiled, Split(sName, "t")(1), "Digest", "", "", False, False, ib, Nothing)
            If ib Then
                ' ContainsKey prevents a duplicate-key error when the map is already filled, for
                ' example on a second Init.
                If Not m_hTvChecked.ContainsKey(sFiled) Then
                    m_hTvChecked.Add(sFiled, sName)
                End If
                vItemName = vItemName & ESMappingType.GetString(112814) & sName & ESMappingType.GetString(112822)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Adds one parent node per created simple-style table of this template and one child per
    ''' field. Tables without fields are skipped, and an empty result adds nothing.
    ''' </summary>
    Private Sub InitIndexTv()
        Dim i, j As Integer
        Dim oRtt As ESRtTable
        Dim oRtts As New ESRtTables
        Dim oFilter As CESType_FilterRtTable
        Dim bChecked As Boolean
        oFilter = New CESType_FilterRtTable
        With oFilter
            .RtId = m_oTmp.RtId
            .Style = CESEnum_TabStyle.simple
            .CreatedOnly = True
        End With

        oRtts = SimpleQry.GetRtts(oFilter)
        If oRtts.Count = 0 Then
            oRtts = Nothing
            Exit Sub
        End If

        Dim sIndexSpec As String
        Dim sFieldId As String
        Dim sFieldName As String
        Dim sNodeName As String

        sIndexSpec = m_oTmp.IndexSpec
        For i = 0 To oRtts.Count - 1
            oRtt = oRtts(i)
            With oRtt
                If .Fields.Count > 0 Then
                    sNodeName = "r" & CStr(.Id)
                    sFieldName = .Name
                    tvDigestitem.AddNode(sNodeName, sFieldName, "", "", "True", False, False, False, Nothing)
                    For j = 0 To oRtt.Fields.Count - 1
                        ' Child keys follow the form "r<table id>t<field id>", for example "r3t7"
                        ' for field 7 of table 3.
                        sFieldId = sNodeName & "t" & CStr(.Fields(j).Id)
                        If Len(sIndexSpec) > 0 Then
                            ' A field is checked only when the spec contains the key enclosed in
                            ' semicolons, such as ";r3t7;". With an empty spec, bChecked keeps its
                            ' initial False.
                            bChecked = InStr(1, sIndexSpec, ";" & sFieldId & ";") <> 0
                        End If
                        tvDigestitem.AddNode(sFieldId, .Fields(j).Name, sNodeName, "", "", False, False, bChecked, Nothing)
                        If bChecked AndAlso Not m_hTvChecked.ContainsKey(sFieldId) Then
                            ' The display text stored here is "TableName.FieldName", which is the
                            ' text GetIndexSpec searches for in the format.
                            m_hTvChecked.Add(sFieldId, sFieldName & "." & .Fields(j).Name)
                        End If
                    Next
                End If
            End With
        Next
        oRtts = Nothing
    End Sub

End Class
