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

''' <summary>Resource ids of the template save-as wizard, the reference list and the document relations (frmDgn_TmpSaveAs, frmDgn_refInfo, frmDm_RelationDoc, frmDm_SetWorkDir).</summary>
Public Class StringTable
    Public Const Bitem_Cap_RuleName As String = "Bitem_Cap_RuleName"
    Public Const Bitem_Cap_RuleType As String = "Bitem_Cap_RuleType"
    Public Const Cap_Rule_Use As String = "Cap_Rule_Use"
    Public Const CliERR_IDS_NOTEMPLATENO As String = "CliERR_IDS_NOTEMPLATENO"
    Public Const CliERR_IDS_TABNAME_DLU As String = "CliERR_IDS_TABNAME_DLU"
    Public Const CliERR_IDS_TABNAME_EXISTS As String = "CliERR_IDS_TABNAME_EXISTS"
    Public Const CliERR_IDS_TABNAME_F As String = "CliERR_IDS_TABNAME_F"
    Public Const CliERR_IDS_TEMPNAME_LEN As String = "CliERR_IDS_TEMPNAME_LEN"
    Public Const CliERR_IDS_TEMPNO_LEN As String = "CliERR_IDS_TEMPNO_LEN"
    Public Const CliMSG_IDANIL_CONFIRM As String = "CliMSG_IDANIL_CONFIRM"
    Public Const CliMSG_Sure_Continue As String = "CliMSG_Sure_Continue"
    Public Const FLD_CREATEDATE As String = "FLD_CREATEDATE"
    Public Const FLD_DSNAME As String = "FLD_DSNAME"
    Public Const FLD_RPCODE As String = "FLD_RPCODE"
    Public Const FLD_RPFILE As String = "FLD_RPFILE"
    Public Const FLD_RPNAME As String = "FLD_RPNAME"
    Public Const IDS_CREATE_DATE As String = "IDS_CREATE_DATE"
    Public Const IDS_NeedWorkDir As String = "IDS_NeedWorkDir"
    Public Const IDS_REFINFO As String = "IDS_REFINFO"
    Public Const IDS_REPORT_CODE As String = "IDS_REPORT_CODE"
    Public Const IDS_REPORT_FILE As String = "IDS_REPORT_FILE"
    Public Const IDS_REPORT_NAME As String = "IDS_REPORT_NAME"
    Public Const IDS_SelectedInvalidFile As String = "IDS_SelectedInvalidFile"
    Public Const IDS_传统电子数据系统 As String = "IDS_传统电子数据系统"
    Public Const IDS_借出中 As String = "IDS_借出中"
    Public Const IDS_借阅中 As String = "IDS_借阅中"
    Public Const IDS_已经存在 As String = "IDS_已经存在"
    Public Const IDS_提示 As String = "IDS_提示"
    Public Const IDS_操作时间 As String = "IDS_操作时间"
    Public Const IDS_操作状态 As String = "IDS_操作状态"
    Public Const IDS_操作者 As String = "IDS_操作者"
    Public Const IDS_文件名称 As String = "IDS_文件名称"
    Public Const IDS_是否删除此关联 As String = "IDS_是否删除此关联"
    Public Const IDS_是否取消此 As String = "IDS_是否取消此"
    Public Const IDS_来源 As String = "IDS_来源"
    Public Const IDS_档案法律法规 As String = "IDS_档案法律法规"
    Public Const IDS_此关联文档 As String = "IDS_此关联文档"
    Public Const IDS_版本 As String = "IDS_版本"
    Public Const IDS_禁止修改文档依赖关系 As String = "IDS_禁止修改文档依赖关系"
    Public Const IDS_窗体标题文件 As String = "IDS_窗体标题文件"
    Public Const IDS_窗体标题文档 As String = "IDS_窗体标题文档"
    Public Const IDS_被依赖 As String = "IDS_被依赖"
    Public Const IDS_解决依赖关系中的循环依赖 As String = "IDS_解决依赖关系中的循环依赖"
    Public Const IDS_路径名称 As String = "IDS_路径名称"
    Public Const MSG_Do_Not_Save_Process As String = "MSG_Do_Not_Save_Process"
    Public Const MSG_Dot_Space As String = "MSG_Dot_Space"
    Public Const MSG_Error_In_Process As String = "MSG_Error_In_Process"
    Public Const MSG_OO_Cancel As String = "MSG_OO_Cancel"
    Public Const MSG_OO_OK As String = "MSG_OO_OK"
    Public Const MSG_TF_FINISHING As String = "MSG_TF_FINISHING"
    Public Const MSG_TF_RUN_SUCCESS As String = "MSG_TF_RUN_SUCCESS"
    Public Const MSG_XX_OF_XX_STEPS As String = "MSG_XX_OF_XX_STEPS"
    Public Const OptionOkCancelCommand As String = "OptionOkCancelCommand"
    ''' <summary>A rule type's name has the id of the first type plus the type's number.</summary>
    Public Const Rule_RuleType_Begin As Integer = 36000
    Public Const ServerName_cEform As String = "ServerName_cEform"
    Public Const Tmp_IsNew As String = "Tmp_IsNew"
    Public Const Tmp_NewTabName As String = "Tmp_NewTabName"
    Public Const Tmp_OldTabName As String = "Tmp_OldTabName"
End Class

''' <summary>Resource ids of the facade's messages and the template's fill cycles and rights (CveltaVia, frmDgn_TmpProp).</summary>
Public Class StringId
    Public Const ST0000904_dbItemNoExists As String = "ST0000904_dbItemNoExists"
    Public Const strAlertChooseOneType As String = "strAlertChooseOneType"
    Public Const strAllPrionter As String = "strAllPrionter"
    Public Const strAuthChange As String = "strAuthChange"
    Public Const strAuthChangePrompt As String = "strAuthChangePrompt"
    Public Const strByRole As String = "strByRole"
    Public Const strByUser As String = "strByUser"
    Public Const strCPSucc As String = "strCPSucc"
    Public Const strCycleDay As String = "strCycleDay"
    Public Const strCycleMonth As String = "strCycleMonth"
    Public Const strCycleNo As String = "strCycleNo"
    Public Const strCycleQuarter As String = "strCycleQuarter"
    Public Const strCycleSemiMonth As String = "strCycleSemiMonth"
    Public Const strCycleSemiYear As String = "strCycleSemiYear"
    Public Const strCycleTenDay As String = "strCycleTenDay"
    Public Const strCycleWeek As String = "strCycleWeek"
    Public Const strCycleWorkShift As String = "strCycleWorkShift"
    Public Const strCycleYear As String = "strCycleYear"
    Public Const strExecTimeQry As String = "strExecTimeQry"
    Public Const strIDCardNotLoad As String = "strIDCardNotLoad"
    Public Const strSheetChange As String = "strSheetChange"
    Public Const strSheetFollowHyperlink As String = "strSheetFollowHyperlink"
End Class

''' <summary>Resource ids of the workflow designer (frmDgn_wf).</summary>
Public Class ConstRes
    Public Const Caption_Rt_ProcessPhase As String = "Caption_Rt_ProcessPhase"
    Public Const Caption_Save_Workflow As String = "Caption_Save_Workflow"
    Public Const Caption_TaskName_default As String = "Caption_TaskName_default"
    Public Const Error_CopyTasksFrom As String = "Error_CopyTasksFrom"
    Public Const Error_NodeRunningOrDone As String = "Error_NodeRunningOrDone"
    Public Const Error_Previous_Delete_Linerelated As String = "Error_Previous_Delete_Linerelated"
    Public Const Info_Save_Workflow As String = "Info_Save_Workflow"
    Public Const Info_deleteCurrentWorkFlow As String = "Info_deleteCurrentWorkFlow"
    Public Const Info_deleteCurrentWorkFlowTitle As String = "Info_deleteCurrentWorkFlowTitle"
    Public Const Question_DeleteRouteShape As String = "Question_DeleteRouteShape"
    Public Const Question_DeleteRouteShape_Title As String = "Question_DeleteRouteShape_Title"
    Public Const Question_DeleteTaskShape As String = "Question_DeleteTaskShape"
    Public Const Question_Save_Workflow As String = "Question_Save_Workflow"
    Public Const Title_LN_Delete As String = "Title_LN_Delete"
    Public Const Title_TN_Delete As String = "Title_TN_Delete"
    Public Const Title_TN_Modify As String = "Title_TN_Modify"
    Public Const Title_T_Delete As String = "Title_T_Delete"
End Class

''' <summary>Resource ids of the document dependency diagram (frmDm_DependStru).</summary>
Public Class ConstMsg
    Public Const CONST_MSG_COMMON_SUREDELETE As String = "CONST_MSG_COMMON_SUREDELETE"
    Public Const CONST_MSG_DOC_CANTDELETEROOT As String = "CONST_MSG_DOC_CANTDELETEROOT"
    Public Const CONST_MSG_DOC_DEONDREFLECT As String = "CONST_MSG_DOC_DEONDREFLECT"
    Public Const CONST_MSG_DOC_DEPENDCIRCLE As String = "CONST_MSG_DOC_DEPENDCIRCLE"
    Public Const CONST_MSG_DOC_EXESTDOCSRELATION As String = "CONST_MSG_DOC_EXESTDOCSRELATION"
    Public Const CONST_MSG_DOC_EXESTTINGDOCNODE As String = "CONST_MSG_DOC_EXESTTINGDOCNODE"
    Public Const CONST_MSG_DOC_NODELINEALSO As String = "CONST_MSG_DOC_NODELINEALSO"
    Public Const CONST_MSG_ITEM_DOCINFORMATION As String = "CONST_MSG_ITEM_DOCINFORMATION"
    Public Const CONST_MSG_ITEM_DOCNODE As String = "CONST_MSG_ITEM_DOCNODE"
    Public Const CONST_MSG_ITEM_LINE As String = "CONST_MSG_ITEM_LINE"
    Public Const CONST_MSG_TITLE_INFOR As String = "CONST_MSG_TITLE_INFOR"
    Public Const CONST_MSG_TITLE_QUESTION As String = "CONST_MSG_TITLE_QUESTION"
    Public Const CONST_MSG_TITLE_WARNING As String = "CONST_MSG_TITLE_WARNING"
End Class

''' <summary>Resource ids of the common function results.</summary>
Public Class ConstMsgCommon
    Public Const CONST_FUNCRET_MOD_CODE_346 As String = "CONST_FUNCRET_MOD_CODE_346"
    Public Const CONST_FUNCRET_MOD_CODE_348 As String = "CONST_FUNCRET_MOD_CODE_348"
    Public Const CONST_FUNCRET_MOD_CODE_349 As String = "CONST_FUNCRET_MOD_CODE_349"
End Class
''' <summary>Resource ids of the rule descriptions and menus (ModUIFunc): the description's XML attributes are named by them.</summary>
Public Module RuleDescIds
    Public Const rptRuleProp_KeyWord As String = "rptRuleProp_KeyWord"
    Public Const rptRuleProp_RTFDesc As String = "rptRuleProp_RTFDesc"
    Public Const rptRuleProp_TxtDesc As String = "rptRuleProp_TxtDesc"
    Public Const rptRuleProp_SFont As String = "rptRuleProp_SFont"
    Public Const rptRuleProp_SRed As String = "rptRuleProp_SRed"
    Public Const rptRuleProp_SGre As String = "rptRuleProp_SGre"
    Public Const rptRuleProp_SBlu As String = "rptRuleProp_SBlu"
    Public Const rptRuleProp_hint4Name As String = "rptRuleProp_hint4Name"
    Public Const rptRuleProp_hint4NameExpl As String = "rptRuleProp_hint4NameExpl"
    Public Const rptRuleProp_saveAsName As String = "rptRuleProp_saveAsName"
    Public Const errMsg_SystemCtl As String = "errMsg_SystemCtl"
    Public Const errMsg_FormHelpMenu As String = "errMsg_FormHelpMenu"
    Public Const errMsg_PleaseSelectTask As String = "errMsg_PleaseSelectTask"
    ''' <summary>Separates the column numbers of a list.</summary>
    Public Const errMsg_ElementSplit As String = ","
End Module
