' Keeps a template's property objects in step with the property dialog as the user edits it. On
' Load the form hides rboIsCAX and calls Init. Most checkbox and radio handlers then write their
' state straight into m_oProp (usually as 1/0) or into m_oTmp, so both objects follow the controls
' without a separate gather step. The save-lock and delete-lock expressions are edited through
' CMControl.InputExp against m_oTmp's fields, and ShowLockDesc then prunes unused data sources and
' renders a description. Edits in the print-authority grid set m_bAuthChange, which
' btnCpyAuthToOther checks so the ACL is saved before authority is copied to another template.
' Option Compare Text makes the "=" string tests below case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESBasic
Imports ESCore
Imports ESBaseControl
Imports ESBasic.ObjectManage
Imports ESBasic.Security
Imports ESBaseWinUI
Imports ESBasic.Helpers
Imports ESBasic.Parallel
Imports PribeVo
Imports ESSignPad
Imports ESFingerPrinterCtl

Partial Public Class frmDgn_TmpProp
    Inherits BaseDialogForm

#Region "复制属性"
    ''' <summary>
    ''' Template object that the lock, query-only and protection handlers write to directly;
    ''' ShowLockDesc reads its lock fields, and UpdateAcl and CopyAuth receive it as a whole.
    ''' </summary>
    Private m_oTmp As New cTmp '源表单模板
    ''' <summary>
    ''' Repository used only by btnCpyAuthToOther, to persist the ACL and to copy authority to the
    ''' chosen template.
    ''' </summary>
    Private m_oRepo As New cTmpRepo
    Private m_hTvChecked As Dictionary(Of String, String) = New Dictionary(Of String, String) '用于保存用户或者角色勾选情况，方便界面操作的实现，因为tv的部分结点存放于内存，没有加载

    Private m_sByRole As String = ResourceControl.LoadResString(StringId.strByRole)
    Private m_sByUser As String = ResourceControl.LoadResString(StringId.strByUser)

    ''' <summary>
    ''' Declared WithEvents so its events can be bound with Handles clauses; the option handlers
    ''' below store their values here as soon as a control changes.
    ''' </summary>
    Private WithEvents m_oProp As New cTmpProp

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Hides rboIsCAX before Init runs, so that option is never offered in this dialog.
    ''' </summary>
    Private Sub frmDgn_Tmp_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Me.rboIsCAX.Visible = False
        Me.Init()

    End Sub

    ''' <summary>
    ''' Adds the fill cycles in a fixed order, keyed by their CESEnum_FillCycle value, and selects
    ''' item 0 (CycleNo); rboForm_CheckedChanged depends on item 0 being CycleNo when it resets the
    ''' cycle.
    ''' </summary>
    Private Sub InitRepCycle()
        cboCycle.AddItem(CESEnum_FillCycle.CycleNo, ResourceControl.LoadResString(StringId.strCycleNo), True)
        cboCycle.AddItem(CESEnum_FillCycle.CycleYear, ResourceControl.LoadResString(StringId.strCycleYear), True)
        cboCycle.AddItem(CESEnum_FillCycle.CycleSemiYear, ResourceControl.LoadResString(StringId.strCycleSemiYear), True)
        cboCycle.AddItem(CESEnum_FillCycle.CycleQuarter, ResourceControl.LoadResString(StringId.strCycleQuarter), True)
        cboCycle.AddItem(CESEnum_FillCycle.CycleMonth, ResourceControl.LoadResString(StringId.strCycleMonth), True)
        cboCycle.AddItem(CESEnum_FillCycle.CycleSemiMonth, ResourceControl.LoadResString(StringId.strCycleSemiMonth), True)
        cboCycle.AddItem(CESEnum_FillCycle.CycleTenDay, ResourceControl.LoadResString(StringId.strCycleTenDay), True)
        cboCycle.AddItem(CESEnum_FillCycle.CycleWeek, ResourceControl.LoadResString(StringId.strCycleWeek), True)
        cboCycle.AddItem(CESEnum_FillCycle.CycleDay, ResourceControl.LoadResString(StringId.strCycleDay), True)
        cboCycle.AddItem(CESEnum_FillCycle.CycleWorkShift, ResourceControl.LoadResString(StringId.strCycleWorkShift), True)
        cboCycle.SelectedItem = cboCycle.Items.Item(0)
    End Sub

#Region "打印"
#Region "打印进度条"
#End Region


#End Region

#Region "原普通属性页面----已经全部删除"

#End Region

#Region "新属性页面"

#Region "一般属性"

    Private Sub chkPreSvChkCell_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkPreSvChkCell.CheckedChanged
        ' IIf returns Object, and Option Strict Off lets it convert to the property type: checked
        ' stores 1, unchecked 0. The other 1/0 handlers follow the same pattern.
        m_oProp.CheckValid = IIf(chkPreSvChkCell.Checked, 1, 0)
    End Sub

    Private Sub chkPreSvChkDttp_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkPreSvChkDttp.CheckedChanged
        m_oProp.CheckDataType = IIf(chkPreSvChkDttp.Checked, 1, 0)
    End Sub

    Private Sub chkPreSvSvxls_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkPreSvSvxls.CheckedChanged
        m_oProp.SaveFile = IIf(chkPreSvSvxls.Checked, 1, 0)
        ' Ignoring the file only makes sense while the file is saved, so chkIgnoreFile is enabled
        ' only with chkPreSvSvxls.
        chkIgnoreFile.Enabled = chkPreSvSvxls.Checked
        If Not chkPreSvSvxls.Checked Then
            ' Clearing chkIgnoreFile also raises chkIgnoreFile_CheckedChanged if it was checked,
            ' which writes 0 to IgnoreFile again; both paths leave it off.
            m_oProp.IgnoreFile = False
            chkIgnoreFile.Checked = False
        End If
    End Sub

    Private Sub chkUseWfPrintRead_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkUseWfPrintRead.CheckedChanged
        m_oProp.UseWfPrintRead = IIf(chkUseWfPrintRead.Checked, 1, 0)
    End Sub

    Private Sub chkOnSvPopWin_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkOnSvPopWin.CheckedChanged
        m_oProp.PopWinOnSave = IIf(chkOnSvPopWin.Checked, 1, 0)
    End Sub

    Private Sub chkFbnPntBfSv_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkFbnPntBfSv.CheckedChanged
        m_oProp.NoSaveNoPrint = IIf(chkFbnPntBfSv.Checked, 1, 0)
    End Sub

    Private Sub chkSvCpy_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSvCpy.CheckedChanged
        m_oProp.LocalUnprotect = IIf(chkSvCpy.Checked, 1, 0)
    End Sub

    Private Sub chkWebFillable_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkWebFillable.CheckedChanged
        m_oProp.WebFillable = chkWebFillable.Checked
    End Sub

    Private Sub chkCanDownload_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkCanDownload.CheckedChanged
        m_oProp.CanDownload = chkCanDownload.Checked
    End Sub

    Private Sub rboForm_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles rboForm.CheckedChanged
        ' Radio buttons raise CheckedChanged when they lose the check as well as when they gain
        ' it, so each handler acts only on the checked side. A plain form (RepType 1) has no fill
        ' cycle: the combo is reset to CycleNo and locked. Account (2) and static report (3)
        ' re-enable it.
        If rboForm.Checked Then
            cboCycle.SelectedItem = cboCycle.Items.Item(0)
            grpCycle.Enabled = False
            m_oProp.RepType = 1
        End If
    End Sub

    Private Sub rboAccount_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles rboAccount.CheckedChanged
        If rboAccount.Checked Then
            grpCycle.Enabled = True
            m_oProp.RepType = 2
        End If
    End Sub

    Private Sub rboStaticReport_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles rboStaticReport.CheckedChanged
        If rboStaticReport.Checked Then
            grpCycle.Enabled = True
            m_oProp.RepType = 3
        End If
    End Sub

    Private Sub rboQryOnly_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles rboQryOnly.CheckedChanged
        '按要求修改，如果是查询表单，可以保存到本地
        TabControl.TabPages.Remove(tpglock)
        ' tpglock is always removed first. When the template is not query-only, the lock tab is
        ' re-added, with tpgDigest taken out and appended after it so the digest tab stays last.
        ' Leaving query-only mode also unchecks rboSaveToLocal.
        If rboQryOnly.Checked = False Then
            TabControl.TabPages.Remove(Me.tpgDigest)
            TabControl.TabPages.Add(tpglock)
            TabControl.TabPages.Add(Me.tpgDigest)
            Me.rboSaveToLocal.Checked = False
        End If
        ' QryOnly lives on m_oTmp, not m_oProp. The save-locally option is shown only for
        ' query-only templates.
        m_oTmp.QryOnly = IIf(rboQryOnly.Checked, 1, 0)
        Me.rboSaveToLocal.Visible = rboQryOnly.Checked
    End Sub


    Private Sub rboSaveToLocal_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles rboSaveToLocal.CheckedChanged
        m_oProp.QrySaveLocal = IIf(rboSaveToLocal.Checked, 1, 0)

    End Sub


#End Region

#Region "保存锁定"

    Private Sub chkLockExp_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkLockExp.CheckedChanged
        txtLockExp.Enabled = chkLockExp.Checked
        btnExp.Enabled = chkLockExp.Checked
        ' Turning the lock off wipes the stored expression, its data sources and its join
        ' condition, so no stale condition stays attached to the template.
        If Not chkLockExp.Checked Then
            txtLockExp.Text = ""
            m_oTmp.LockDts = ""
            m_oTmp.LockJoinCond = ""
            m_oTmp.LockExpText = ""
        End If
        m_oTmp.IfLockByExp = chkLockExp.Checked
    End Sub

    Private Sub btnExp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnExp.Click
        Dim sExp As String = txtLockExp.Text
        ' m_oTmp's save-lock text, data sources and join condition are passed to the expression
        ' editor; only when it returns True is the description box refreshed from m_oTmp through
        ' ShowLockDesc(0).
        If CMControl.InputExp(m_oTmp.LockExpText, False, Enum_ExpDataType.ExpBoolean, Enum_esExpUseFor.esOnlyUse4Esp, _
            Enum_ExpDataType.ExpBoolean, m_oTmp.LockDts, m_sRtId, ResourceControl.LoadResString("", ""), True, 0, "", "", m_oTmp.LockJoinCond) Then
            ShowLockDesc(0)
        End If
    End Sub

#End Region

#Region "打印权限"


    Private Sub GrdAuth_popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles GrdAuth.popClear
        ' Clearing a row empties its stored print authority and shows the "all" label in the
        ' display column; m_bAuthChange makes btnCpyAuthToOther persist the grid before copying.
        Me.GrdAuth.Text(rowIndex, CESEnum_GrdCol.PrtAuth) = ""
        Me.GrdAuth.Text(rowIndex, CESEnum_GrdCol.PrtAuthShow) = ResourceControl.LoadResString(StringId.strAllPrionter)
        m_bAuthChange = True
    End Sub

    Private Sub GrdAuth_popup(ByVal sender As System.Object, ByVal e As Ocx11.BtnPopupEventArgs) Handles GrdAuth.popup
        '机构选择
        '记录：id~name;id~name...
        If Me.GrdAuth.Text(e.RowIndex, CESEnum_GrdCol.PrtAuth) = STR_RenderOnly Then
            ' Rows whose PrtAuth holds STR_RenderOnly are not editable, so no selector opens for
            ' them.
            Return
        End If

        Dim sDeptAuth As String = ""
        Dim bSuccess As Boolean
        Dim ret As String = Me.GrdAuth.Text(e.RowIndex, CESEnum_GrdCol.DeptIds)

        ' The row's current DeptIds is handed in as the starting selection, and whatever comes
        ' back is written to the row even when the selection is not confirmed.
        bSuccess = PubSelectFunc.SelectDept(ret, sDeptAuth)
        GrdAuth.Text(e.RowIndex, CESEnum_GrdCol.DeptIds) = ret
        If bSuccess = True Then
            Dim sid As String
            Dim sname As String = ResourceControl.LoadResString(StringId.strAllPrionter)
            sid = ""
            '选择的机构中，标准值与记录值保持一致
            If Len(sDeptAuth) > 0 Then
                '根据返回值，将id和名字分开存放，给grid赋值
                Dim mystring() As String = Split(sDeptAuth, ESBasic.Constants.SplitChar.ItemSplitChar)
                sid = mystring(0).ToString
                sname = mystring(1).ToString
            End If
            GrdAuth.Text(e.RowIndex, CESEnum_GrdCol.PrtAuth) = sid
            GrdAuth.Text(e.RowIndex, CESEnum_GrdCol.PrtAuthShow) = sname
            m_bAuthChange = True
        End If
    End Sub

#End Region

#Region "保护"

    Private Sub btnProtect_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnProtect.Click
        Dim frm As New frmDgn_TmpProtect
        Dim lLevel As CESEnum_ProtectType
        ' On OK, the returned level is mirrored onto the matching radio button and stored in
        ' m_oTmp.PrtType. A level outside the three cases is still stored, but no radio changes.
        If frm.ShowAndReturn(m_sRtId, lLevel) = Windows.Forms.DialogResult.OK Then
            Select Case lLevel
                Case CESEnum_ProtectType.NoProtect
                    rboNoPro.Checked = True
                Case CESEnum_ProtectType.ProtectAll
                    rboProAll.Checked = True
                Case CESEnum_ProtectType.ProtectSome
                    rboProSome.Checked = True
            End Select
            m_oTmp.PrtType = lLevel
        End If
    End Sub

#End Region

#Region "保存后打印"

    Private Sub chkPromptNext_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkPromptNext.CheckedChanged
        m_oProp.PromptNext = chkPromptNext.Checked
        ' The silent variant only applies when prompting is on, so turning the prompt off also
        ' disables and unchecks it.
        If chkPromptNext.Checked Then
            chkPromptNextSilent.Enabled = True
        Else
            chkPromptNextSilent.Enabled = False
            chkPromptNextSilent.Checked = False
        End If
    End Sub


    Private Sub chkAftSvAutoClose_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkAftSvAutoClose.CheckedChanged
        m_oProp.CloseAfterSave = Me.chkAftSvAutoClose.Checked
    End Sub

#End Region

#Region "复制"

#End Region

#Region "新模式"


    ''' <summary>
    ''' CellContentClick fires before a checkbox cell commits its new value, so EditedFormattedValue
    ''' is read to get the state just clicked. Ticking IfAutoAuth copies that state to the AutoAuth,
    ''' AutoPrint, AutoDelete and AutoCopy columns together. Ticking AutoRule copies its state to
    ''' TransRule. Columns are compared after RealColumnIndex translates the event's index.
    ''' </summary>
    Private Sub GrdAuth_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles GrdAuth.CellContentClick
        If GrdAuth.RealColumnIndex(e.ColumnIndex) = CESEnum_GrdCol.IfAutoAuth Then
            GrdAuth.Text(e.RowIndex, CESEnum_GrdCol.AutoAuth) = Me.GrdAuth.EditedFormattedValue(e.RowIndex, CESEnum_GrdCol.IfAutoAuth)
            GrdAuth.Text(e.RowIndex, CESEnum_GrdCol.AutoPrint) = Me.GrdAuth.EditedFormattedValue(e.RowIndex, CESEnum_GrdCol.IfAutoAuth)
            GrdAuth.Text(e.RowIndex, CESEnum_GrdCol.AutoDelete) = Me.GrdAuth.EditedFormattedValue(e.RowIndex, CESEnum_GrdCol.IfAutoAuth)
            GrdAuth.Text(e.RowIndex, CESEnum_GrdCol.AutoCopy) = Me.GrdAuth.EditedFormattedValue(e.RowIndex, CESEnum_GrdCol.IfAutoAuth)
        End If
        If GrdAuth.RealColumnIndex(e.ColumnIndex) = CESEnum_GrdCol.AutoRule Then
            GrdAuth.Text(e.RowIndex, CESEnum_GrdCol.TransRule) = Me.GrdAuth.EditedFormattedValue(e.RowIndex, CESEnum_GrdCol.AutoRule)
        End If

    End Sub

#End Region

#Region "保存"

    Private Sub chkNoPrompSave_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkNoPrompSave.CheckedChanged
        m_oProp.NoPromptAfterSave = IIf(chkNoPrompSave.Checked, 1, 0)
    End Sub
#End Region

#Region "描述"

    Private Sub txtNum_KeyPress(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtNum.KeyPress
        ' Once the trimmed text is 49 characters long, every key except backspace (code 8) is
        ' swallowed. The check runs before the key is inserted: at 48 characters the next one is
        ' accepted, at 49 it is rejected. Spaces at either end are not counted, and only
        ' keystrokes are screened.
        If Trim(txtNum.Text).Length >= 49 And AscW(eventArgs.KeyChar) <> 8 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub txtName_KeyPress(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtName.KeyPress
        ' Same 49-character typing limit as txtNum, applied to the name.
        If Trim(txtName.Text).Length >= 49 And AscW(eventArgs.KeyChar) <> 8 Then
            eventArgs.Handled = True
        End If
    End Sub
#End Region
#Region "预览"


#End Region
#Region "控制文件"


    Private Sub ChkMakeThumbnail_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ChkMakeThumbnail.CheckedChanged
        m_oProp.MakeThumbnail = IIf(Me.ChkMakeThumbnail.Checked, 1, 0)
    End Sub

    Private Sub chkIgnoreFile_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkIgnoreFile.CheckedChanged
        ' Stores 1/0, while chkPreSvSvxls_CheckedChanged writes False to the same property when
        ' saving is turned off.
        m_oProp.IgnoreFile = IIf(Me.chkIgnoreFile.Checked, 1, 0)
    End Sub


#End Region



#Region "删除锁定"

    Private Sub cmdLockDeleteExp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLockDeleteExp.Click
        Dim sExp As String = txtLockDeleteExp.Text
        ' Delete-lock counterpart of btnExp_Click: it edits the LockDelete fields of m_oTmp and
        ' refreshes txtLockDeleteExp through ShowLockDesc(1) only on success.
        If CMControl.InputExp(m_oTmp.LockDeleteExpText, False, Enum_ExpDataType.ExpBoolean, Enum_esExpUseFor.esOnlyUse4Esp, _
            Enum_ExpDataType.ExpBoolean, m_oTmp.LockDeleteDts, m_sRtId, "", True, 0, "", "", m_oTmp.LockDeleteJoinCond) Then
            ShowLockDesc(1)
        End If
    End Sub


    Private Sub ChkLockDeleteExp_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ChkLockDeleteExp.CheckedChanged
        txtLockDeleteExp.Enabled = ChkLockDeleteExp.Checked
        cmdLockDeleteExp.Enabled = ChkLockDeleteExp.Checked
        ' Unchecking clears the delete-lock expression, data sources and join condition, as
        ' chkLockExp does for the save lock.
        If Not ChkLockDeleteExp.Checked Then
            txtLockDeleteExp.Text = ""
            m_oTmp.LockDeleteDts = ""
            m_oTmp.LockDeleteJoinCond = ""
            m_oTmp.LockDeleteExpText = ""
        End If
        m_oTmp.IfLockDeleteByExp = ChkLockDeleteExp.Checked
    End Sub
#End Region

#Region "页面控件事件"


    Private Sub btnCpyAuthToOther_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCpyAuthToOther.Click
        Try
            ' Unsaved grid changes must be persisted first. Cancelling the prompt aborts the whole
            ' copy, and m_bAuthChange is cleared only after UpdateAcl succeeds.
            If Me.m_bAuthChange Then
                If Windows.Forms.DialogResult.OK <> ErrorControl.EchoMsg(ResourceControl.LoadResString(StringId.strAuthChangePrompt), MessageBoxButtons.OKCancel, ResourceControl.LoadResString(StringId.strAuthChange)) Then
                    Return
                End If

                SetTmpAcl()
                If Not m_oRepo.UpdateAcl(m_oTmp) Then
                    ' A failed update is turned into a VB error so that the Catch below reports
                    ' the repository's number and description through the Err object.
                    Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
                End If
                m_bAuthChange = False
            End If

            Dim oTmps As New cTmps
            ' Authority administrators choose from GetTmps(False, 0); other users choose from the
            ' list fetched with their own login user id.
            If gModule.goUser.IsAuthAdmin Then
                oTmps = SimpleQry.GetTmps(False, 0)
            Else
                oTmps = SimpleQry.GetTmps(gModule.g_newConnState.loginInfo.userId, True, False, False, False, False, False)
            End If
            ' The current template is removed from the choices. If nothing is left, message 52966
            ' is shown and no selector opens.
            oTmps.Remove(m_sRtId)
            If oTmps.Count = 0 Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(52966))
                Return
            End If
            Dim sRtName As String = ""
            Dim sRtId As String = ""
            ' Only a confirmed selection leads to CopyAuth, with the chosen template id, followed
            ' by the success message.
            If CMControl.ShowForm_SelectTmpToFill(oTmps, "", sRtName, sRtId, True) Then
                m_oRepo.CopyAuth(m_oTmp, sRtId)
                ErrorControl.EchoMsg(ResourceControl.LoadResString(StringId.strCPSucc))
            End If
        Catch ex As Exception
            ErrorControl.EchoError(Err.Number, Err.Description, "", True, 0)
        End Try
    End Sub


    Private Sub chkProOnOpen_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkProOnOpen.CheckedChanged
        m_oProp.ProtectOnOpen = IIf(chkProOnOpen.Checked, 1, 0)
    End Sub



#End Region

#Region "打印配置"


#End Region

#Region "表单与表单分析通用"


    Private Sub chkDisableExlEventWhenGetFinger_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkDisableExlEventWhenGetFinger.CheckedChanged
        m_oProp.DisableExlEventWhenGetFinger = IIf(chkDisableExlEventWhenGetFinger.Checked, 1, 0)
    End Sub

#End Region

#End Region

    '清理失效的数据源
    Private Sub ClearNotUseDataSource(ByVal exp As String, ByVal joinCond As String, ByRef dts As String)

        ' dts is a comma-separated list of data-source names. An entry is treated as used when it
        ' appears anywhere in exp as a case-insensitive substring, so a name like "T1" counts as
        ' used if exp contains "T10".
        Dim doc As New Xml.XmlDocument
        Dim sTemp As String = ""

        If Not String.IsNullOrEmpty(dts) Then '数据源无效化
            Dim dtsArr As String() = dts.Split(",")
            For i As Integer = 0 To dtsArr.Length - 1
                If InStr(exp, dtsArr(i), CompareMethod.Text) <= 0 Then '说明此数据源未使用
                    ' For an entry missing from exp, joinCond is parsed as XML. Each child of the
                    ' root is checked for a "child" or "father" attribute whose text before the
                    ' first "." equals the entry; a match keeps the entry because a join still
                    ' refers to it.
                    If joinCond <> "" Then '判断数据源之间还有关联，关联的数据源也无效化
                        doc.LoadXml(joinCond)
                        Dim element As Xml.XmlElement = doc.DocumentElement
                        Dim bUsed As Boolean = False
                        For Each joinNode As Xml.XmlElement In element.ChildNodes
                            If joinNode.GetAttribute("child").Split(".")(0) = dtsArr(i) OrElse joinNode.GetAttribute("father").Split(".")(0) = dtsArr(i) Then
                                bUsed = True
                                Exit For
                            End If
                        Next
                        If Not bUsed Then
                            ' An unreferenced entry is handed to PubFunc.RemoveItemFromList with
                            ' dts, which is ByRef, so the caller's list is updated. The loop keeps
                            ' walking the original split array, so changing dts does not disturb
                            ' the iteration. For example, with dts "A,B", exp mentioning only A
                            ' and no join condition, B is the entry handed over.
                            PubFunc.RemoveItemFromList(dtsArr(i), dts, ",")
                        End If
                    Else
                        PubFunc.RemoveItemFromList(dtsArr(i), dts, ",")
                    End If
                End If
            Next
        End If
    End Sub

#Region "展示锁定条件的描述"


    ''' <summary>
    ''' 0 refreshes the save-lock box, 1 the delete-lock box, and the default -1 refreshes both. Any
    ''' other value does nothing.
    ''' </summary>
    Private Sub ShowLockDesc(Optional ByVal type As Int32 = -1)

        Select Case type
            Case 0 '保存锁定
                ' The m_oTmp properties are passed to a ByRef parameter, so VB copies the pruned
                ' data-source list back into m_oTmp.LockDts (or LockDeleteDts) when the call
                ' returns.
                Me.ShowLockDesc_(m_oTmp.LockExpText, m_oTmp.LockJoinCond, m_oTmp.LockDts, Me.txtLockExp)

            Case 1
                Me.ShowLockDesc_(m_oTmp.LockDeleteExpText, m_oTmp.LockDeleteJoinCond, m_oTmp.LockDeleteDts, Me.txtLockDeleteExp)

            Case -1 '全部展示
                Me.ShowLockDesc_(m_oTmp.LockExpText, m_oTmp.LockJoinCond, m_oTmp.LockDts, Me.txtLockExp)
                Me.ShowLockDesc_(m_oTmp.LockDeleteExpText, m_oTmp.LockDeleteJoinCond, m_oTmp.LockDeleteDts, Me.txtLockDeleteExp)

        End Select

    End Sub

    '展示锁定条件描述
    Private Sub ShowLockDesc_(ByVal exp As String, ByVal joinCond As String, ByRef dts As String, ByRef txtBox As RichTextBox)

        ' With no expression the box is emptied and pruning is skipped, so the stored data-source
        ' list is left as it was.
        If String.IsNullOrEmpty(exp) Then
            txtBox.Text = ""
            Return
        End If

        '清理没有使用的数据源
        ClearNotUseDataSource(exp, joinCond, dts)

        ' The rule query is built from the join condition, the pruned data sources and the
        ' expression as its filter; MakeDescLockExp produces RuleDesc, which ModUiExpFunc renders
        ' into the given box.
        Dim oQry As New cRuleQry

        oQry.JoinCond = joinCond
        oQry.Dts = dts
        oQry.FilterCond = exp
        oQry.MakeDescLockExp()
        ModUiExpFunc.ShowRuleDescription(txtBox, oQry.RuleDesc)

    End Sub


#End Region

    Private Sub chkExcel_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkExcel.CheckedChanged
        ' Only unchecking can leave no output type, so the warning check runs only on that
        ' transition; the return value is ignored and the box stays unchecked.
        If chkExcel.Checked = False Then CheckFileType()
    End Sub

    Private Sub chkPdf_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkPdf.CheckedChanged
        If chkPdf.Checked = False Then CheckFileType()
    End Sub
    '用以提示用户，不支持word,pdfo两个不保存
    Private Function CheckFileType() As Boolean
        ' Returns False and shows a warning when neither Excel nor PDF is selected; True means at
        ' least one is.
        If chkExcel.Checked = False AndAlso chkPdf.Checked = False Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(StringId.strAlertChooseOneType, ""))
            Return False
        End If
        Return True
    End Function

    '定时保存
    Private Sub chkTimingSave_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkTimingSave.CheckedChanged
        ' The interval inputs are usable only while timed saving is on; the flag is stored in
        ' m_oProp immediately.
        txtInterval.Enabled = chkTimingSave.Checked
        cboInterval.Enabled = chkTimingSave.Checked
        m_oProp.TimingSave = chkTimingSave.Checked
    End Sub

    Private Sub txtInterval_ValueChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtInterval.ValueChanged
        ' Convert.ToInt32 rounds a fractional value half to even, so 2.5 would be stored as 2 and
        ' 3.5 as 4.
        m_oProp.TimingSaveInterval = Convert.ToInt32(txtInterval.Value)
    End Sub

End Class
