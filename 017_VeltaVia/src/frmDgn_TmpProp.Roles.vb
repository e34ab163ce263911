' Shows a template's authorization entries in GrdAuth and keeps the protection, save-print prompt
' and sequence-format controls in step with m_oProp. InitGrdRole must run first to lay out the
' columns. ShowAuth_ then empties the grid and calls SetAciToGrd_ once per entry in the cBOAcl, so
' entry i becomes row i. The radio and checkbox handlers write the chosen ProtectType and
' PromptPrint straight into m_oProp and enable or disable the controls that depend on them. Option
' Compare Text makes string comparisons here ignore case, such as the column-name test and the
' empty DeptNames check.
Option Compare Text

Imports System.Windows.Forms

Partial Public Class frmDgn_TmpProp
    Inherits BaseDialogForm

#Region "模版授权"
    ''' <summary>
    ''' Column order here must match the value order in SetAciToGrd_: 32 columns for 32 values, then the hidden print and automatic rights (CESEnum_GrdCol.PrtAuth …).
    ''' Zero-width columns still hold values the row needs.
    ''' </summary>
    Private Sub InitGrdRole()
        ' Rows and columns are both cleared first, so calling this again rebuilds the grid instead
        ' of appending a second set of columns.
        With Me.GrdAuth
            .Rows.Clear()
            .ClearCols()
            .AddCol(LoadResString(WAL_CLE_TMP_ITEM_ASN_SPC), 70)
            .AddCol(LoadResString(WAL_CLE_TMP_ITEM_ASN_OBJ), 110)
            ' Width 0 hides the column, but it still carries a value for each row. The first 32
            ' AddCol calls line up one-to-one, by position, with the 32 values SetAciToGrd_ passes
            ' to Rows.Add.
            .AddCol(WAC_DSPL_STT_BY_ROL_CH_NAME, 0)
            .AddCol(WAC_DSPL_STT_BY_ROL_NAME, 0)
            .AddCol(LoadResString(WAL_CLE_TMP_ITEM_DPT_ASN), 110, Ocx11.MyGrid.CESEnum_GridColEditStyle.ESGRID_COL_GVEEBTNCBO)
            .AddCol(LoadResString(WAL_CLE_TMP_ITEM_DPT_SCP), 50, Ocx11.MyGrid.CESEnum_GridColEditStyle.ESGRID_COL_GVEECBO)
            .AddCol(WAC_DSPL_STT_BY_DPT_CH_NAME, 0)
            .AddCol(WAC_DSPL_STT_BY_DPT_NAME, 0)
            .AddCol(WAL_CLE_TMP_ITEM_FRM_OPR_ALW, 0)
            .AddCol(LoadResString(WAL_CLE_TMP_ITEM_FML_CRT), 50, Ocx11.MyGrid.CESEnum_GridColEditStyle.ESGRID_COL_GVEECBO)
            .AddCol(LoadResString(WAL_CLE_TMP_ITEM_FML_UPD), 50, Ocx11.MyGrid.CESEnum_GridColEditStyle.ESGRID_COL_GVEECBO)
            .AddCol(LoadResString(WAL_CLE_TMP_ITEM_FML_DEL), 50, Ocx11.MyGrid.CESEnum_GridColEditStyle.ESGRID_COL_GVEECBO)
            .AddCol(LoadResString(WAC_DSPL_CLE_TMP_ITEM_FML_REA), 50, Ocx11.MyGrid.CESEnum_GridColEditStyle.ESGRID_COL_GVEECBO)
            .AddCol(WAL_CLE_TMP_ITEM_PRT_ALW, 0)
            .AddCol(WAL_CLE_TMP_ITEM_FRM_DSLCK_BY_PNT, 0)
            .AddCol(LoadResString(WAL_CLE_TMP_ITEM_FRM_FLD_UPD), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.ESGRID_COL_GVEECBO)
            .AddCol(LoadResString(WAL_CLE_TMP_ITEM_FRM_HID_FLD), 80, Ocx11.MyGrid.CESEnum_GridColEditStyle.ESGRID_COL_GVEECBO)
            .AddCol(WAL_CLE_TMP_ITEM_FRM_LCK_BY_PNT, 0)
            .AddCol(WAL_CLE_TMP_ITEM_FRM_SV_LCL, 0)
            .AddCol(WAL_CLE_TMP_ITEM_FRM_EXP, 0)
            .AddCol(WAL_CLE_TMP_ITEM_FRM_INI_DAT, 0)
            .AddCol(WAL_CLE_TMP_ITEM_FRM_DEL_DTL, 0)
            .AddCol(WAL_CLE_TMP_ITEM_FRM_PIC_IMP, 0)
            .AddCol(WAL_CLE_TMP_ITEM_FRM_CAN_WCH_WF, 0)
            .AddCol(WAC_DSPL_CLE_TMP_ITEM_DTA_SCP_AY_ABT_RED_GRP, 0)
            .AddCol(WAC_DSPL_CLE_TMP_ITEM_ASN_PII_SCP_AY_ABT_RED_GRM, 0)
            .AddCol(WAC_DSPL_CLE_TMP_ITEM_SCP_SBO_AY_ABT_RED_GRM, 0)
            .AddCol(WAC_DSPL_CLE_TMP_ITEM_SCP_SPE_AY_ABT_RED_GRM, 0)
            .AddCol(WAC_DSPL_CLE_TMP_ITEM_AUT_IDT, 0)
            .AddCol(WAC_DSPL_CLE_TMP_ITEM_ASN_PII_IDT, 0)
            .AddCol(WAL_CLE_TMP_ITEM_FRM_SEL_FLD, 0)
            .AddCol(WAC_DSPL_CLE_TMP_ITEM_ASN_PII_BY, 0)
            ' Nine hidden columns follow the 32, and SetAciToGrd_ supplies no values for them.
            ' Only IfAutoAuth and AutoRule get the checkbox edit style; the other seven are
            ' general.
            For Each col As String In {"PrtAuth", "PrtAuthShow", "IfAutoAuth", "AutoAuth", "AutoPrint", "AutoDelete", "AutoCopy", "AutoRule", "TransRule"}
                .AddCol(col, 0, If(col = "IfAutoAuth" OrElse col = "AutoRule", Ocx11.MyGrid.CESEnum_GridColEditStyle.eStyleCheckBox, Ocx11.MyGrid.CESEnum_GridColEditStyle.eStyleGeneral))
            Next
            ' Column 1 holds the role or user name and is frozen so it stays in view when the wide
            ' grid scrolls sideways.
            .Columns(1).Frozen = True
        End With
    End Sub

    Private Sub ShowAuth_(ByVal g As Ocx11.MyGrid, ByVal acl As cBOAcl)

        ' Rows must start empty because SetAciToGrd_ is given the loop index as the row the new
        ' entry lands in. An empty list leaves the grid with no rows.
        Me.GrdAuth.RowCount = 0

        Dim i As Integer
        Dim aci As cBOAci
        ' Entries are added in list order, so entry i of acl becomes row i.
        For i = 0 To acl.Count - 1
            aci = acl.Item(i)
            SetAciToGrd_(i, aci)
        Next

        Me.GrdAuth.AutoResizeColumns()
    End Sub

    Private Sub SetAciToGrd_(ByVal r As Integer, ByVal aci As cBOAci)
        ' IIf evaluates both branches, so role and user names and ids are read for every entry;
        ' the role value is chosen only when AuthBy is ESWABR, otherwise the user one. An empty
        ' DeptNames shows the top-level resource text instead. The sixth value is the Or of C, U
        ' and D: for example, C True with U and D False gives True. A failure shows its message
        ' and returns, and ShowAuth_ goes on with the next entry.
        Try
            '行 权限。
            Me.GrdAuth.Rows.Add(
            IIf(aci.AuthBy = CESEnum_WaAuthBy.ESWABR, Me.m_sByRole, Me.m_sByUser),
            IIf(aci.AuthBy = CESEnum_WaAuthBy.ESWABR, aci.RoleName, aci.UserName),
            aci.DeptScope,
            aci.DeptIds,
            IIf(aci.DeptNames = "", LoadResString(WAL_CLE_TMP_ITEM_ROL_TOP), aci.DeptNames),
            aci.C Or aci.U Or aci.D,
            aci.C,
            aci.U,
            aci.D,
            aci.R,
            aci.Prt,
            aci.CanLock,
            aci.CanUnlock,
            aci.SaveLocal,
            aci.Export,
            aci.InitData,
            aci.DeleteDetails,
            aci.InitPic,
            aci.CanWatchWfProc,
            CInt(aci.AdvRead.ReadScope),
            aci.AdvRead.PartInProc,
            aci.AdvRead.FillBySub,
            aci.AdvRead.FillBySuper,
            aci.AdvUpd.FillFlds,
            aci.AdvUpd.HiddenFlds,
            aci.AuthId,
            IIf(aci.AuthBy = CESEnum_WaAuthBy.ESWABR, aci.RoleId, aci.UserId),
            aci.AdvUpd.SelfUpd,
            aci.AdvRead.ByFlds,
            aci.AdvRead.ExpSpec,
            aci.AdvRead.ExpDesc,
            aci.AuthBy
            )

            ' Only user-based entries (ESWABU) take this branch. Column 4, which received the
            ' department text, is made read-only and blanked, overriding what Rows.Add wrote; role
            ' rows keep an editable department cell.
            If (aci.AuthBy = CESEnum_WaAuthBy.ESWABU) Then
                With Me.GrdAuth
                    .CellReadonly(r, 4) = True
                    .Text(r, 4) = ""
                End With
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnClass_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClass.Click
        Try
            ' Properties of m_oTmp are handed to the class picker. Only when it returns True is
            ' the template's ClassFullName, read after the call, shown in txtSort.
            With Me.m_oTmp
                If (CMControl.SelectTmpClass(.ClassId, .ClassFullName, .ClassName, True)) Then
                    Me.txtSort.Text = .ClassFullName
                End If
            End With

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub rboNoPro_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rboNoPro.CheckedChanged
        ' ProtectType is set only on the checking side of the event, since CheckedChanged also
        ' fires for the button being cleared.
        If (Me.rboNoPro.Checked) Then Me.m_oProp.ProtectType = CESEnum_ProtectType.ESPTND
        Me.chkProCode.Enabled = Not Me.rboNoPro.Checked
        Me.chkOnProSltCell.Enabled = Not Me.rboNoPro.Checked
        Me.chkOnProExcelFml.Enabled = Not Me.rboNoPro.Checked
        ' The calculation-formula boxes need protection on and Excel-formula protection checked.
        ' With rboNoPro cleared and chkOnProExcelFml checked, this gives Not (False Or False) =
        ' True.
        Me.chkOnProCalculationFml.Enabled = Not (Me.rboNoPro.Checked Or Not Me.chkOnProExcelFml.Checked)
        Me.chkOnProCalculationFmlUpd.Enabled = Not (Me.rboNoPro.Checked Or Not Me.chkOnProExcelFml.Checked)
        Me.chkOnProChnCell.Enabled = Not Me.rboNoPro.Checked
        ' All three protection handlers tie the protect button to rboProSome, so it is enabled
        ' only for partial protection.
        Me.btnProtect.Enabled = Me.rboProSome.Checked
        ' Clearing the code text when chkProCode is off matches chkProCode_CheckedChanged, so an
        ' unchecked code box never keeps an old code.
        If (Not Me.chkProCode.Checked) Then Me.txtProCode.Text = ""
        Me.txtProCode.Enabled = Me.chkProCode.Checked
    End Sub

    Private Sub rboProAll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rboProAll.CheckedChanged
        ' Same enable rules as rboProSome_CheckedChanged, keyed to this button.
        If (Me.rboProAll.Checked) Then Me.m_oProp.ProtectType = CESEnum_ProtectType.ESPTFL
        Me.chkProCode.Enabled = Me.rboProAll.Checked
        Me.chkOnProSltCell.Enabled = Me.rboProAll.Checked
        Me.chkOnProExcelFml.Enabled = Me.rboProAll.Checked
        Me.chkOnProCalculationFml.Enabled = Me.rboProAll.Checked And Me.chkOnProExcelFml.Checked
        Me.chkOnProCalculationFmlUpd.Enabled = Me.rboProAll.Checked And Me.chkOnProExcelFml.Checked
        Me.chkOnProChnCell.Enabled = Me.rboProAll.Checked
        Me.btnProtect.Enabled = Me.rboProSome.Checked
    End Sub

    Private Sub rboProSome_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rboProSome.CheckedChanged
        If (Me.rboProSome.Checked) Then Me.m_oProp.ProtectType = CESEnum_ProtectType.ESPTPT
        Me.chkProCode.Enabled = Me.rboProSome.Checked
        Me.chkOnProSltCell.Enabled = Me.rboProSome.Checked
        Me.chkOnProExcelFml.Enabled = Me.rboProSome.Checked
        Me.chkOnProCalculationFml.Enabled = Me.rboProSome.Checked And Me.chkOnProExcelFml.Checked
        Me.chkOnProCalculationFmlUpd.Enabled = Me.rboProSome.Checked And Me.chkOnProExcelFml.Checked
        Me.chkOnProChnCell.Enabled = Me.rboProSome.Checked
        Me.btnProtect.Enabled = Me.rboProSome.Checked
    End Sub

    Private Sub chkProCode_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkProCode.CheckedChanged
        ' The code text is emptied whenever the box is cleared, and the textbox is editable only
        ' while the box is checked.
        If (Not Me.chkProCode.Checked) Then Me.txtProCode.Text = ""
        Me.txtProCode.Enabled = Me.chkProCode.Checked

    End Sub
#End Region

#Region "成功保存提示"
    Private Sub chkSuccSvPntTip_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSuccSvPntTip.CheckedChanged
        ' Turning the tip off disables the item list, resets its ItemData to 0 and stores ESPPND
        ' in PromptPrint.
        If (Not Me.chkSuccSvPntTip.Checked) Then
            Me.cboPntItem.Enabled = False
            Me.cboPntItem.ItemData = 0

            Me.m_oProp.PromptPrint = CESEnum_PromptPrint.ESPPND
        Else
            ' With no item selected, PromptPrint keeps its current value, which is ESPPND if the
            ' tip was just switched off.
            If Me.cboPntItem.SelectedIndex >= 0 Then
                Me.m_oProp.PromptPrint = CType(Me.cboPntItem.ItemData, CESEnum_PromptPrint)
            End If
            Me.cboPntItem.Enabled = True
        End If
    End Sub

    Private Sub cboPntItem_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboPntItem.SelectedIndexChanged
        ' Every selection change copies the selected item's ItemData, cast to CESEnum_PromptPrint,
        ' into PromptPrint.
        Me.m_oProp.PromptPrint = CType(Me.cboPntItem.ItemData, CESEnum_PromptPrint)
    End Sub
#End Region

#Region "序列自定义格式"
    Private Sub rboDefault_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rboDefault.CheckedChanged
        ' Both format handlers leave txtFormat editable only while the custom-format button is
        ' checked.
        Me.txtFormat.Enabled = Not Me.rboDefault.Checked
    End Sub

    Private Sub rboCustomer_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rboCustomer.CheckedChanged
        Me.txtFormat.Enabled = Me.rboCustomer.Checked
    End Sub

#End Region

End Class
