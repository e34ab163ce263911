Option Compare Text

Imports ES_CHAR

''' <summary>
''' Process-wide session state for the current user, home, operator and connection, shared by
''' all code in this namespace.
''' </summary>
Public Module gModule
    Public g_oEMnew As cESM                   ' 实体管理器
    Public goUser As ESUser
    Public g_oHome As ESHome
    Public g_oOperator As Object            '当前操作者对象
    Public g_sCmdLoginActionXml As String
    Public g_oUserOpt As CESType_UserOption

    Public g_newConnState As CESTypeConnState
    Public Const cstBuiltIn As Integer = 2 '内建功能（界面化操作）
    Public g_oAclRule As CESType_AclRule    '全局权限
    ''' <summary>Whether the host is WPS/ET (ModPubFunc opens spreadsheets in its program then; the add-in sets it).</summary>
    Public g_bIsWps As Boolean
    ''' <summary>The template opener's tree (frmDgn_TmpOpen): the current file's node key, a class node's image key.</summary>
    Public Const g_sClsIdxCurFile As String = "g_sClsIdxCurFile"
    Public Const g_sClsIdxNull As String = "g_sClsIdxNull"
    ''' <summary>Raised when the template properties dialog has saved a template's properties.</summary>
    Public Event TmpPropSaved(oTmp As cTmp)

    ''' <summary>Tells the listeners of TmpPropSaved (frmDgn_TmpProp calls it after a successful save).</summary>
    Public Sub TmpPropChanged(oTmp As cTmp)
        RaiseEvent TmpPropSaved(oTmp)
    End Sub

End Module
