''' <summary>
''' Resource ids and keys that the dialogs name and no file declares. An id is a key into this library's own resources
''' (ResourceControl.LoadResString); an id that is not there gives the caller's default text.
''' </summary>
Public Module ResIds
    ' frmDgn_ShowInitAutoId's columns
    Public Const FILE_STD_ID As String = "FILE_STD_ID"
    Public Const FILE_MAX_ID As String = "FILE_MAX_ID"
    Public Const FILE_NEXT_ID As String = "FILE_NEXT_ID"
    ' modValid
    Public Const errMsg_ItemCanntPrefix As String = "errMsg_ItemCanntPrefix"
    Public Const PromptText_txtCannotBlank As String = "PromptText_txtCannotBlank"
    Public Const PromptText_txtCannotBlankExpl As String = "PromptText_txtCannotBlankExpl"
    ' frmPub_SelectTree's field types
    Public Const ConstTreeDisp As String = "ConstTreeDisp"
    Public Const ConstTreeId As String = "ConstTreeId"
    ' frmDgn_SelFlds: the first letter of a node's name tells a table from a field; the picked lists are comma-joined
    Public Const conNodeMark_Rt As String = "T"
    Public Const conNodeMark_RtFielded As String = "F"
    Public Const conToken_Comma As String = ","
End Module

''' <summary>Resource ids of frmDgn_TmpDesigner (the template's designers and their rights).</summary>
Public Class EscmIDS
    Public Const ID_MsgDenote13 As String = "ID_MsgDenote13"
    Public Const ID_Nname As String = "ID_Nname"
    Public Const ID_Dgn As String = "ID_Dgn"
    Public Const ID_QryDgn As String = "ID_QryDgn"
    Public Const IDS_String1580 As String = "IDS_String1580"
    Public Const ID_MapDgn As String = "ID_MapDgn"
End Class

''' <summary>Resource ids of the template lists (frmDgn_TmpSelect).</summary>
Public Class Res
    Public Const C_TmpNo As String = "C_TmpNo"
    Public Const C_TmpName As String = "C_TmpName"
    Public Const C_AllTmp As String = "C_AllTmp"
    Public Const C_NirvanaTmp As String = "C_NirvanaTmp"
    Public Const C_RecentTmp As String = "C_RecentTmp"
End Class

''' <summary>The keys of frmDgn_TmpSelect's fixed nodes: all, deleted ("nirvana") and recent templates.</summary>
Public Class CESEXPRESSION
    Public Const TMP_MODE_ALL As String = "TMP_MODE_ALL"
    Public Const TMP_MODE_NIRVANA As String = "TMP_MODE_NIRVANA"
    Public Const TMP_MODE_RECENT As String = "TMP_MODE_RECENT"
End Class
