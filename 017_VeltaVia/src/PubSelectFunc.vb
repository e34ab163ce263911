' Wraps the application's selection and input dialogs so that callers get back a single Boolean or
' string. Each function creates a fresh form, passes its arguments to that form's ShowAndReturn,
' and treats DialogResult.OK as success. Values travel in and out through ByRef parameters, so a
' caller seeds them with current selections and reads the chosen ones back after a True result. No
' state is kept between calls. Option Compare Text makes string comparisons in the module ignore
' case, including the Select Case in GetColName.
Option Compare Text

Imports VeltaVia.DefaultValue
Imports VeltaVia.DefaultLoadXml

Module PubSelectFunc
    '高级检索 用到的 字段 结构(内部类型）
    Structure CESType_TreeNode
        Dim key As String  '+节点ID   FileType
        Dim Fkey As String '父节点    parentID 
        Dim value As String '  结点名称  Name
    End Structure

    ''' <summary>
    ''' Every parameter is optional. The five ByRef strings carry the selected users' ids, names,
    ''' logins and departments back to the caller, while the ByVal ones are only passed in. Any
    ''' dialog result other than OK returns False.
    ''' </summary>
    Public Function SelectUsers(Optional ByRef ids As String = "",
         Optional ByRef names As String = "",
         Optional ByRef logins As String = "",
         Optional ByRef deptIds As String = "",
         Optional ByRef deptNames As String = "",
         Optional ByVal rootDeptId As String = "",
         Optional ByVal sameRoleUid As Integer = 0,
         Optional ByVal exceptUsers As String = "",
         Optional ByVal multiSelect As Boolean = True) As Boolean
        Dim dlg As New FrmPub_SelectUser
        Return dlg.ShowAndReturn(ids, names, logins, deptIds, deptNames, rootDeptId, sameRoleUid, exceptUsers, multiSelect) = DialogResult.OK
    End Function

    Public Function SelectRole(ByRef ids As String, ByRef roles As String, Optional ByVal cantSelIds As String = "") As Boolean
        Dim dlg As New frmPub_SelectRole
        Return dlg.ShowAndReturn(ids, roles, cantSelIds) = DialogResult.OK
    End Function

    Public Function SelectDept(ByRef ids As String,
          ByRef depts As String,
          Optional ByVal multi As Boolean = True,
          Optional ByVal rootId As String = "",
          Optional ByVal allDepts As Boolean = False,
          Optional ByRef isOuter As Boolean = False,
          Optional ByVal relaSub As Boolean = False) As Boolean

        Dim dlg As New FrmPub_SelectDept
        Return dlg.ShowAndReturn(ids, depts, multi, rootId, allDepts, isOuter, relaSub) = DialogResult.OK
    End Function

    Public Function SelectTree(ByRef treeId As Integer, ByRef treeFldId As Integer, ByRef treeName As String, ByRef treeFldName As String) As Boolean
        Dim dlg As New frmPub_SelectTree
        ' Only OK returns True; any other result falls through to the end of the function, which
        ' returns the Boolean default False.
        If dlg.ShowAndReturn(treeId, treeFldId, treeName, treeFldName) = DialogResult.OK Then
            Return True
        End If
    End Function

    Public Function InputText(ByVal prompt As String,
            Optional ByVal title As String = "",
            Optional ByVal content As String = "",
            Optional ByVal exists As String = "",
            Optional ByVal isPwd As Boolean = False,
            Optional ByVal noCancel As Boolean = False,
            Optional ByRef isOk As Boolean = False
            ) As String
        Dim dlg As New FrmPubInput
        ' isOk lets a caller tell a cancelled dialog from an accepted empty entry, since both can
        ' return an empty string.
        If dlg.ShowAndReturn(prompt, title, content, exists, isPwd, noCancel) = DialogResult.OK Then
            InputText = content
            isOk = True
        Else
            InputText = ""
            isOk = False
        End If
    End Function

    Public Function SelectUser(ByRef userIds As String,
            Optional ByVal exceptCom As Boolean = False, Optional ByVal allUsers As Boolean = True,
            Optional ByVal assignedInOther As Boolean = False, Optional ByVal assignedUsers As String = "",
            Optional ByVal sRoles As String = "", Optional ByVal sDepts As String = "", Optional ByVal rtId As String = "") As Boolean
        ' userIds is the only ByRef parameter, so it is the only value the caller can get back. As
        ' in SelectTree, a result other than OK yields False.
        Dim dlg As New frmRun_SelectNextUser
        If dlg.ShowAndReturn(userIds, exceptCom, allUsers, assignedInOther, assignedUsers, sRoles, sDepts,
        rtId) = DialogResult.OK Then
            Return True
        End If
    End Function

    Public Function DataFilter(ByVal rtId As String, ByRef filter As String,
         ByVal tp As CESEnum_DataTvType,
         ByVal tabs As Object) As Boolean
        Dim dlg As New frmDat_DataFilter
        ' The dialog takes filter as its last argument, after tp and tabs, which is a different
        ' order from this function's own parameters.
        Return dlg.ShowAndReturn(rtId, tp, tabs, filter) = DialogResult.OK
    End Function

    Public Function GetColName(ByVal col As String) As String
        ' Matching is on the upper-cased name, so "fieldName" becomes "FIELDNAME" and yields the
        ' WT_TABLESET_4 resource text. A name that is not listed returns an empty string rather
        ' than raising.
        Select Case UCase(col)
            Case "TBNAME" : Return ResourceControl.LoadResString(WT_TABLESET_1)
            Case "SETTYPE" : Return ResourceControl.LoadResString(WT_TABLESET_2)
            Case "TITLE" : Return ResourceControl.LoadResString(WT_TABLESET_3)
            Case "FIELDNAME" : Return ResourceControl.LoadResString(WT_TABLESET_4)
            Case "DEFALTVALUE" : Return ResourceControl.LoadResString(WT_TABLESET_5)
            Case "CTRLFLAG" : Return ResourceControl.LoadResString(WT_TABLESET_6)
            Case "CHKFLAG" : Return ResourceControl.LoadResString(WT_TABLESET_7)
            Case "ISPUT" : Return ResourceControl.LoadResString(WT_TABLESET_8)
            Case "ISUPDATE" : Return ResourceControl.LoadResString(WT_TABLESET_9)
            Case "ISOUTPUT" : Return ResourceControl.LoadResString(WT_TABLESET_10)
            Case "ISEDIT" : Return ResourceControl.LoadResString(WT_TABLESET_11)
            Case "ISSHOW" : Return ResourceControl.LoadResString(WT_TABLESET_12)
            Case "HTMLWIDTH" : Return ResourceControl.LoadResString(WT_TABLESET_13)
            Case "INITROW" : Return ResourceControl.LoadResString(WT_TABLESET_14)
            Case "ALTERFLAG" : Return ResourceControl.LoadResString(WT_TABLESET_15)
            Case "CTRLSET" : Return ResourceControl.LoadResString(WT_TABLESET_16)
            Case "ORDERNO" : Return ResourceControl.LoadResString(WT_TABLESET_17)
            Case "ISNULL" : Return ResourceControl.LoadResString(WT_TABLESET_18)
            Case "MULTIROW" : Return ResourceControl.LoadResString(WT_TABLESET_19)
            Case "REMARK" : Return ResourceControl.LoadResString(WT_TABLESET_20)
            Case "FLDTYPE" : Return ResourceControl.LoadResString(WT_TABLESET_21, "")
            Case Else : Return ""
        End Select
    End Function

#Region "导出模板"
    Public Sub ExportTmps(ByVal rtId As String, ByRef path As String)

        Dim dlg As New frmDgn_TmpExport
        ' path is handed to the dialog by reference from the caller; the dialog result itself does
        ' not change anything this sub does.
        If dlg.ShowAndReturn(rtId, path) = DialogResult.OK Then

        End If
    End Sub
#End Region

#Region "导入模板"
    Public Function ImportTmps() As Boolean

        Dim dlg As New frmDgn_TmpImport
        Dim rtTmpCode As String = ""
        Dim rtTmpVer As String = ""
        Dim isImportRt As Boolean = False
        Dim isAllOverwrite As Boolean = False
        Dim rtUser As String = ""
        Dim isFocus As Boolean = False

        ' The six locals only feed the dialog and are discarded afterwards; the function reports
        ' OK as True and otherwise ends returning False.
        If dlg.ShowAndReturn(rtTmpCode, rtTmpVer, isImportRt, isAllOverwrite, rtUser, isFocus) = DialogResult.OK Then
            Return True
        End If
    End Function
#End Region
End Module
