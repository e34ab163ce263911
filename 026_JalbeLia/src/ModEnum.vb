''' <summary>
''' Translates a CESEnum_SysFld value into its system field name by checking seven members in turn.
''' Most names are literal uppercase strings, while SysWiId takes its text from ESConst.SysWiID; any
''' value not matched returns an empty string.
''' </summary>
Module ModEnum

    Function SysFldName(ByVal fldName As CESEnum_SysFld) As String

        Dim strReturn As String

        If fldName = CESEnum_SysFld.SysRcId Then
            strReturn = "SYSRCID"
        ElseIf fldName = CESEnum_SysFld.SysWiId Then
            strReturn = ESConst.SysWiID
        ElseIf fldName = CESEnum_SysFld.SysRn Then
            strReturn = "SYSRN"
        ElseIf fldName = CESEnum_SysFld.SysCn Then
            strReturn = "SYSCN"
        ElseIf fldName = CESEnum_SysFld.SysRc1 Then
            strReturn = "SYSRC1"
        ElseIf fldName = CESEnum_SysFld.SysChanged Then
            strReturn = "SYSCHANGED"
        ElseIf fldName = CESEnum_SysFld.SysRtId Then
            strReturn = "SYSRTID"
        Else
            strReturn = ""
        End If

        Return strReturn

    End Function

End Module
