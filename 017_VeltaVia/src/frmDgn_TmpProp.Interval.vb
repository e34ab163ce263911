Partial Public Class frmDgn_TmpProp
    Inherits BaseDialogForm

    ''' <summary>
    ''' Column numbers start at 1 and each member counts up from the one before, so inserting or
    ''' reordering members shifts every later column index.
    ''' </summary>
    ''' <summary>The text of a ticked right in the rights grid (the check cell's value as text).</summary>
    Private Const m_NoteChecked As String = "True"

    Private Enum CESEnum_GrdCol
        AuthTypeDesc = 1        '1
        RoleName
        DeptScope
        DeptIds
        DeptNames
        Fill                    '6
        C
        U
        D
        Read
        Prt
        CanLock                 '12
        CanUnlock
        SaveLocal
        Export
        InitData
        DeleteDetails
        initPic                 '18
        CanWatchWfProc
        ReadScope
        PartInProc
        FillBySub
        FillBySuper
        FldsEditable            '24
        FldsHidden
        AuthId
        RoleId
        SelfUpd
        ByFlds
        ExpSpec
        ExpDesc
        AuthType                '32
        ' The print rights (the departments a right may print for, and their names) and the automatic rights that
        ' frmDgn_TmpProp.Load's handlers keep; hidden columns after the 32 of SetAciToGrd_.
        PrtAuth
        PrtAuthShow
        IfAutoAuth
        AutoAuth
        AutoPrint
        AutoDelete
        AutoCopy
        AutoRule
        TransRule
    End Enum

    ''' <summary>
    ''' Members take 0, 1, 2… in declared order and stand for tab page positions, so this order must
    ''' follow the tab pages.
    ''' </summary>
    Private Enum CESEnum_TabPageIndex
        General
        CAXProp
        Auth
        Fill
        Web
        LockExp
        Digest
        Old         '过渡，后继将删除
        Advanced
    End Enum

    Public Enum CESEnum_FillCycle
        CycleNo         '不选择循环
        CycleYear       '年
        CycleSemiYear   '半年
        CycleQuarter    '季
        CycleMonth      '月
        CycleSemiMonth  '半月
        CycleTenDay     '旬
        CycleWeek       '周
        CycleDay        '日
        CycleWorkShift  '按当班
    End Enum

#Region "Events"

    ''' <summary>
    ''' Writes straight into m_oProp, which must be assigned before the combo raises events. The
    ''' selected item's ItemData is read as a CESEnum_TimeUnit value.
    ''' </summary>
    Private Sub cboInterval_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboInterval.SelectedIndexChanged
        m_oProp.TimingSaveIntervalUnit = CType(CInt(cboInterval.ItemData), CESEnum_TimeUnit)
    End Sub

    ''' <summary>
    ''' Also depends on m_oProp being assigned before the check box fires.
    ''' </summary>
    Private Sub chkPromptNextSilent_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkPromptNextSilent.CheckedChanged
        m_oProp.PromptNextSilent = chkPromptNextSilent.Checked
    End Sub

#End Region

End Class
