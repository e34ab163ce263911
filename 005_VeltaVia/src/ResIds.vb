''' <summary>
''' Resource ids and keys that the dialogs name. An id is a key into this library's own resources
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

''' <summary>
''' Ids into VeltaVia's string table (not in the repository) that the dialogs and the facade pass to LoadResString:
''' each id is its own name, so an absent text gives the caller's default.
''' </summary>
Public Module TextIds
    Public Const CES_RESOURCE_FILE_TABLE_CAPTION As String = "CES_RESOURCE_FILE_TABLE_CAPTION"
    Public Const ConstAskCompleteThing As String = "ConstAskCompleteThing"
    Public Const ConstAskSure As String = "ConstAskSure"
    Public Const ConstMltem_CannotReselTbByWF As String = "ConstMltem_CannotReselTbByWF"
    Public Const ConstMltem_EpxCanNotHasTextObj As String = "ConstMltem_EpxCanNotHasTextObj"
    Public Const ConstMltem_MustReselTbByWF As String = "ConstMltem_MustReselTbByWF"
    Public Const ConstMltem_RuleDelCase As String = "ConstMltem_RuleDelCase"
    Public Const ConstMltem_RuleNewCase As String = "ConstMltem_RuleNewCase"
    Public Const ConstMltem_SaveAs As String = "ConstMltem_SaveAs"
    Public Const ConstSoftwareName As String = "ConstSoftwareName"
    Public Const DMCHK_NOT_ME As String = "DMCHK_NOT_ME"
    Public Const DMCHK_NOT_MINE As String = "DMCHK_NOT_MINE"
    Public Const DMCHK_VER_DIFF As String = "DMCHK_VER_DIFF"
    Public Const DM_CAX_TYPE_ALL As String = "DM_CAX_TYPE_ALL"
    Public Const DM_CAX_TYPE_MDB As String = "DM_CAX_TYPE_MDB"
    Public Const DM_CAX_TYPE_PEC As String = "DM_CAX_TYPE_PEC"
    Public Const DM_CAX_TYPE_SW As String = "DM_CAX_TYPE_SW"
    Public Const DM_SHOW_DOC_CHK As String = "DM_SHOW_DOC_CHK"
    Public Const DM_SHOW_DOC_IN As String = "DM_SHOW_DOC_IN"
    Public Const ERR_DES_KEEP_SCOPE As String = "ERR_DES_KEEP_SCOPE"
    Public Const ERR_NODEST_TABLE As String = "ERR_NODEST_TABLE"
    Public Const ERR_PRIVRULE_GET_NONE As String = "ERR_PRIVRULE_GET_NONE"
    Public Const ERR_PRIVRULE_NONAME As String = "ERR_PRIVRULE_NONAME"
    Public Const ERR_PRIVRULE_NO_OP As String = "ERR_PRIVRULE_NO_OP"
    Public Const ES_CREATEFORD As String = "ES_CREATEFORD"
    Public Const ES_CREATETABLE As String = "ES_CREATETABLE"
    Public Const ES_DELETE As String = "ES_DELETE"
    Public Const ES_FLDPROPERTY As String = "ES_FLDPROPERTY"
    Public Const ES_NOTFINISH As String = "ES_NOTFINISH"
    Public Const ES_NOTFOUND As String = "ES_NOTFOUND"
    Public Const ES_REFINFO As String = "ES_REFINFO"
    Public Const ES_TABBTNFLDS As String = "ES_TABBTNFLDS"
    Public Const ES_TABBTNGROUP As String = "ES_TABBTNGROUP"
    Public Const ES_TABBTNINFO As String = "ES_TABBTNINFO"
    Public Const ES_TABBTNORDER As String = "ES_TABBTNORDER"
    Public Const ES_TABLE_OverNumFields As String = "ES_TABLE_OverNumFields"
    Public Const ES_TBRSETLINK As String = "ES_TBRSETLINK"
    Public Const ES_TBRSETSTD As String = "ES_TBRSETSTD"
    Public Const ES_UNCREATEFORD As String = "ES_UNCREATEFORD"
    Public Const GRD_HEADER_DataFrmt_Warned As String = "GRD_HEADER_DataFrmt_Warned"
    Public Const G_RES_RC_START As String = "G_RES_RC_START"
    Public Const Gen_AllFields As String = "Gen_AllFields"
    Public Const MENU_FILL_DEL As String = "MENU_FILL_DEL"
    Public Const MENU_FILL_INS As String = "MENU_FILL_INS"
    Public Const MSG_NO_PERM As String = "MSG_NO_PERM"
    Public Const MSG_RULE_KEEPER_FILTER As String = "MSG_RULE_KEEPER_FILTER"
    Public Const MSG_RULE_SETMAN_CANTSAY As String = "MSG_RULE_SETMAN_CANTSAY"
    Public Const MSG_UNFORGETABLECHARS As String = "MSG_UNFORGETABLECHARS"
    Public Const PromptText_RuleProp_NameCapti As String = "PromptText_RuleProp_NameCapti"
    Public Const ResID_DefNum_Http As String = "ResID_DefNum_Http"
    Public Const ResID_GrpFld As String = "ResID_GrpFld"
    Public Const ResID_GrpOrder As String = "ResID_GrpOrder"
    Public Const SDC_L001007 As String = "SDC_L001007"
    Public Const SDC_S121 As String = "SDC_S121"
    Public Const SDC_S128 As String = "SDC_S128"
    Public Const SDC_S129 As String = "SDC_S129"
    Public Const SDC_S136 As String = "SDC_S136"
    Public Const SID_CANNOTDELFLD_CREATED_NOTPUBLISH As String = "SID_CANNOTDELFLD_CREATED_NOTPUBLISH"
    Public Const SID_CANNOTDELFLD_CREATED_NOTPUBLISH_38711 As String = "SID_CANNOTDELFLD_CREATED_NOTPUBLISH_38711"
    Public Const SID_MSG_CANNOTDELALLDLD As String = "SID_MSG_CANNOTDELALLDLD"
    Public Const SID_MSG_CANNOTDELALLDLD_38692 As String = "SID_MSG_CANNOTDELALLDLD_38692"
    Public Const SID_MSG_NOSELFLD As String = "SID_MSG_NOSELFLD"
    Public Const SID_MSG_NOSUCH_TABLE As String = "SID_MSG_NOSUCH_TABLE"
    Public Const SID_NAME_ADDFIELD As String = "SID_NAME_ADDFIELD"
    Public Const SID_NAME_ADDFIELD_CAL As String = "SID_NAME_ADDFIELD_CAL"
    Public Const SID_NAME_ADDGRPFLD As String = "SID_NAME_ADDGRPFLD"
    Public Const SID_NAME_ADDTABLE As String = "SID_NAME_ADDTABLE"
    Public Const SID_NAME_ADDTABLEBYTEMPLATE As String = "SID_NAME_ADDTABLEBYTEMPLATE"
    Public Const SID_NAME_CREATE As String = "SID_NAME_CREATE"
    Public Const SID_NAME_CREATERSTER As String = "SID_NAME_CREATERSTER"
    Public Const SID_NAME_DELALLFLDS As String = "SID_NAME_DELALLFLDS"
    Public Const SID_NAME_DELFIELD As String = "SID_NAME_DELFIELD"
    Public Const SID_NAME_DELGSTARTFLD As String = "SID_NAME_DELGSTARTFLD"
    Public Const SID_NAME_DELSTRC As String = "SID_NAME_DELSTRC"
    Public Const SID_NAME_DELTABLE As String = "SID_NAME_DELTABLE"
    Public Const SID_NAME_DOWN As String = "SID_NAME_DOWN"
    Public Const SID_NAME_RECALL As String = "SID_NAME_RECALL"
    Public Const SID_NAME_RECREATERSTER As String = "SID_NAME_RECREATERSTER"
    Public Const SID_NAME_SAVESTRC As String = "SID_NAME_SAVESTRC"
    Public Const SID_NAME_SELECTFLD As String = "SID_NAME_SELECTFLD"
    Public Const SID_NAME_UP As String = "SID_NAME_UP"
    Public Const SID_NO_FOCUS_TAB As String = "SID_NO_FOCUS_TAB"
    Public Const SID_POP_DELETE_FLD As String = "SID_POP_DELETE_FLD"
    Public Const SID_POP_DELETE_TBL As String = "SID_POP_DELETE_TBL"
    Public Const SID_POP_LOAD_FIDDS As String = "SID_POP_LOAD_FIDDS"
    Public Const SID_POP_LOAD_STRC As String = "SID_POP_LOAD_STRC"
    Public Const SID_POP_LOAD_TABLES As String = "SID_POP_LOAD_TABLES"
    Public Const SID_TOOLTIP_ADDFIELD As String = "SID_TOOLTIP_ADDFIELD"
    Public Const SID_TOOLTIP_ADDFIELD_CAL As String = "SID_TOOLTIP_ADDFIELD_CAL"
    Public Const SID_TOOLTIP_ADDGRPFLD As String = "SID_TOOLTIP_ADDGRPFLD"
    Public Const SID_TOOLTIP_ADDTABLE As String = "SID_TOOLTIP_ADDTABLE"
    Public Const SID_TOOLTIP_ADDTABLEBYTEMPLATE As String = "SID_TOOLTIP_ADDTABLEBYTEMPLATE"
    Public Const SID_TOOLTIP_CREATE As String = "SID_TOOLTIP_CREATE"
    Public Const SID_TOOLTIP_CREATERSTER As String = "SID_TOOLTIP_CREATERSTER"
    Public Const SID_TOOLTIP_DELALLFLDS As String = "SID_TOOLTIP_DELALLFLDS"
    Public Const SID_TOOLTIP_DELFIELD As String = "SID_TOOLTIP_DELFIELD"
    Public Const SID_TOOLTIP_DELGSTARTFLD As String = "SID_TOOLTIP_DELGSTARTFLD"
    Public Const SID_TOOLTIP_DELSTRC As String = "SID_TOOLTIP_DELSTRC"
    Public Const SID_TOOLTIP_DELTABLE As String = "SID_TOOLTIP_DELTABLE"
    Public Const SID_TOOLTIP_DOWN As String = "SID_TOOLTIP_DOWN"
    Public Const SID_TOOLTIP_RECALL As String = "SID_TOOLTIP_RECALL"
    Public Const SID_TOOLTIP_RECREATERSTER As String = "SID_TOOLTIP_RECREATERSTER"
    Public Const SID_TOOLTIP_SAVESTRC As String = "SID_TOOLTIP_SAVESTRC"
    Public Const SID_TOOLTIP_SELECTFLD As String = "SID_TOOLTIP_SELECTFLD"
    Public Const SID_TOOLTIP_UP As String = "SID_TOOLTIP_UP"
    Public Const SSTR_CHS_ARGNAME As String = "SSTR_CHS_ARGNAME"
    Public Const SSTR_CHS_ARGVALUE As String = "SSTR_CHS_ARGVALUE"
    Public Const STR_BaseTypeUserInput As String = "STR_BaseTypeUserInput"
    Public Const STR_BaseTypeWithoutStdCode As String = "STR_BaseTypeWithoutStdCode"
    Public Const STR_CannotSetOneself As String = "STR_CannotSetOneself"
    Public Const STR_CellDBFieldHidden As String = "STR_CellDBFieldHidden"
    Public Const STR_CellDBFieldMapped As String = "STR_CellDBFieldMapped"
    Public Const STR_ClearFldProptyError As String = "STR_ClearFldProptyError"
    Public Const STR_DataType As String = "STR_DataType"
    Public Const STR_DomainTopN As String = "STR_DomainTopN"
    Public Const STR_FieldComment As String = "STR_FieldComment"
    Public Const STR_FldClickPopup_Error As String = "STR_FldClickPopup_Error"
    Public Const STR_FldLinkClear_Warned As String = "STR_FldLinkClear_Warned"
    Public Const STR_FldStdCode_Warned As String = "STR_FldStdCode_Warned"
    Public Const STR_ForbitSetFldStds As String = "STR_ForbitSetFldStds"
    Public Const STR_GrdCell_LostFocus As String = "STR_GrdCell_LostFocus"
    Public Const STR_GrdFld_COL_BelongTo As String = "STR_GrdFld_COL_BelongTo"
    Public Const STR_GrdFld_COL_Dependency As String = "STR_GrdFld_COL_Dependency"
    Public Const STR_GrdTab_COL_Alias As String = "STR_GrdTab_COL_Alias"
    Public Const STR_GrdTab_COL_Extenable_txt As String = "STR_GrdTab_COL_Extenable_txt"
    Public Const STR_GrdTab_COL_Extendable_bat As String = "STR_GrdTab_COL_Extendable_bat"
    Public Const STR_GrdTab_COL_Hide As String = "STR_GrdTab_COL_Hide"
    Public Const STR_GrdTab_COL_IsSheet As String = "STR_GrdTab_COL_IsSheet"
    Public Const STR_GrdTab_COL_Required As String = "STR_GrdTab_COL_Required"
    Public Const STR_GrdTab_COL_Style As String = "STR_GrdTab_COL_Style"
    Public Const STR_Leftn As String = "STR_Leftn"
    Public Const STR_Msg_MsgTitle As String = "STR_Msg_MsgTitle"
    Public Const STR_Position As String = "STR_Position"
    Public Const STR_RtTable_Style_Prefix As String = "STR_RtTable_Style_Prefix"
    Public Const STR_SaveTabChanged As String = "STR_SaveTabChanged"
    Public Const STR_Source As String = "STR_Source"
    Public Const STR_SourceMapped As String = "STR_SourceMapped"
    Public Const STR_SrcHidden As String = "STR_SrcHidden"
    Public Const STR_TabGroupFldHeaderMarkSame2Merge As String = "STR_TabGroupFldHeaderMarkSame2Merge"
    Public Const STR_TabStyle_Normal As String = "STR_TabStyle_Normal"
    Public Const STR_TableMapped As String = "STR_TableMapped"
    Public Const STR_TopLeft As String = "STR_TopLeft"
    Public Const STR_UnknowPopupCol As String = "STR_UnknowPopupCol"
    Public Const STR_Uptopn As String = "STR_Uptopn"
    Public Const UI_DESC_CONTAIN_TASK As String = "UI_DESC_CONTAIN_TASK"
    Public Const UI_DESC_HV_TASK As String = "UI_DESC_HV_TASK"
    Public Const UI_MSG_ITEM_SAVEAS As String = "UI_MSG_ITEM_SAVEAS"
    Public Const UI_MSG_TITLE_SAVEAS As String = "UI_MSG_TITLE_SAVEAS"
    Public Const WAC_DSPL_CLE_TMP_ITEM_FML_REA As String = "WAC_DSPL_CLE_TMP_ITEM_FML_REA"
    Public Const WAL_CLE_TMP_ITEM_ASN_OBJ As String = "WAL_CLE_TMP_ITEM_ASN_OBJ"
    Public Const WAL_CLE_TMP_ITEM_ASN_SPC As String = "WAL_CLE_TMP_ITEM_ASN_SPC"
    Public Const WAL_CLE_TMP_ITEM_DPT_ASN As String = "WAL_CLE_TMP_ITEM_DPT_ASN"
    Public Const WAL_CLE_TMP_ITEM_DPT_SCP As String = "WAL_CLE_TMP_ITEM_DPT_SCP"
    Public Const WAL_CLE_TMP_ITEM_FML_CRT As String = "WAL_CLE_TMP_ITEM_FML_CRT"
    Public Const WAL_CLE_TMP_ITEM_FML_DEL As String = "WAL_CLE_TMP_ITEM_FML_DEL"
    Public Const WAL_CLE_TMP_ITEM_FML_UPD As String = "WAL_CLE_TMP_ITEM_FML_UPD"
    Public Const WAL_CLE_TMP_ITEM_FRM_FLD_UPD As String = "WAL_CLE_TMP_ITEM_FRM_FLD_UPD"
    Public Const WAL_CLE_TMP_ITEM_FRM_HID_FLD As String = "WAL_CLE_TMP_ITEM_FRM_HID_FLD"
    Public Const WAL_CLE_TMP_ITEM_ROL_TOP As String = "WAL_CLE_TMP_ITEM_ROL_TOP"
    Public Const WARNING01_ASK As String = "WARNING01_ASK"
    Public Const WARNING02_SETPROP As String = "WARNING02_SETPROP"
    Public Const WARNING24_SETFILTER As String = "WARNING24_SETFILTER"
    Public Const WT_TABLESET_1 As String = "WT_TABLESET_1"
    Public Const WT_TABLESET_10 As String = "WT_TABLESET_10"
    Public Const WT_TABLESET_11 As String = "WT_TABLESET_11"
    Public Const WT_TABLESET_12 As String = "WT_TABLESET_12"
    Public Const WT_TABLESET_13 As String = "WT_TABLESET_13"
    Public Const WT_TABLESET_14 As String = "WT_TABLESET_14"
    Public Const WT_TABLESET_15 As String = "WT_TABLESET_15"
    Public Const WT_TABLESET_16 As String = "WT_TABLESET_16"
    Public Const WT_TABLESET_17 As String = "WT_TABLESET_17"
    Public Const WT_TABLESET_18 As String = "WT_TABLESET_18"
    Public Const WT_TABLESET_19 As String = "WT_TABLESET_19"
    Public Const WT_TABLESET_2 As String = "WT_TABLESET_2"
    Public Const WT_TABLESET_20 As String = "WT_TABLESET_20"
    Public Const WT_TABLESET_21 As String = "WT_TABLESET_21"
    Public Const WT_TABLESET_3 As String = "WT_TABLESET_3"
    Public Const WT_TABLESET_4 As String = "WT_TABLESET_4"
    Public Const WT_TABLESET_5 As String = "WT_TABLESET_5"
    Public Const WT_TABLESET_6 As String = "WT_TABLESET_6"
    Public Const WT_TABLESET_7 As String = "WT_TABLESET_7"
    Public Const WT_TABLESET_8 As String = "WT_TABLESET_8"
    Public Const WT_TABLESET_9 As String = "WT_TABLESET_9"
    Public Const dBOuterCol_TaskTName As String = "dBOuterCol_TaskTName"
    Public Const dBOuterCol_TaskTNameExpl As String = "dBOuterCol_TaskTNameExpl"
    Public Const gcDMCheckOutIdText As String = "gcDMCheckOutIdText"
    Public Const gcDMDocIDText As String = "gcDMDocIDText"
    Public Const gcDMFolderIdText As String = "gcDMFolderIdText"
    Public Const gcDMPathIdText As String = "gcDMPathIdText"
    Public Const gcDMRepoIdText As String = "gcDMRepoIdText"
    Public Const gcDoc024Text As String = "gcDoc024Text"
    Public Const gcDocDependStru As String = "gcDocDependStru"
    Public Const gcDocStatesText_Cancel As String = "gcDocStatesText_Cancel"
    Public Const gcDocStatesText_ExternDisable As String = "gcDocStatesText_ExternDisable"
    Public Const gcDocStatesText_Loc As String = "gcDocStatesText_Loc"
    Public Const gcDocStatesText_Local As String = "gcDocStatesText_Local"
    Public Const gcMsgNoSelected As String = "gcMsgNoSelected"
    Public Const gcNodeDocText As String = "gcNodeDocText"
    Public Const gcRelaDoc_DelDoc As String = "gcRelaDoc_DelDoc"
    Public Const gcRelaRepCase_DelDoc As String = "gcRelaRepCase_DelDoc"
    Public Const gc_IDS_BOOK_NOT_PREVIEW_CHANGE As String = "gc_IDS_BOOK_NOT_PREVIEW_CHANGE"
    Public Const gc_IDS_BOOK_SELECT_NOT_SAVE As String = "gc_IDS_BOOK_SELECT_NOT_SAVE"
    Public Const gc_IDS_EXCEL_95_FILE_FILTER As String = "gc_IDS_EXCEL_95_FILE_FILTER"
    Public Const gc_IDS_EXCEL_97_95_FILE_FILTER As String = "gc_IDS_EXCEL_97_95_FILE_FILTER"
    Public Const gc_IDS_EXCEL_97_FILE_FILTER As String = "gc_IDS_EXCEL_97_FILE_FILTER"
    Public Const gc_IDS_EXCEL_FILE_FILTER As String = "gc_IDS_EXCEL_FILE_FILTER"
    Public Const gc_IDS_FILE_IS_NOT_SAVE As String = "gc_IDS_FILE_IS_NOT_SAVE"
    Public Const gc_IDS_QUESTION_SAVE_REVERT As String = "gc_IDS_QUESTION_SAVE_REVERT"
    Public Const gc_IDS_TMP_AUTH_FAIL_FAIL As String = "gc_IDS_TMP_AUTH_FAIL_FAIL"
    Public Const gc_IDS_XLS_MODEL_FILE_FILTER As String = "gc_IDS_XLS_MODEL_FILE_FILTER"
    Public Const gc_IDS_XLT_MODEL_FILE_FILTER As String = "gc_IDS_XLT_MODEL_FILE_FILTER"
    Public Const gc_iStartDateVar As String = "gc_iStartDateVar"
    Public Const gc_iStartIdPartType As String = "gc_iStartIdPartType"
    Public Const gc_iStartStdScene As String = "gc_iStartStdScene"
    Public Const gc_iStartSysVar As String = "gc_iStartSysVar"
    Public Const gsCustomObjSendMsg As String = "gsCustomObjSendMsg"
    Public Const gsGrdRowCanEditMode As String = "gsGrdRowCanEditMode"
    Public Const pub_ErrMsgBox_NoDataHad As String = "pub_ErrMsgBox_NoDataHad"
    Public Const pub_ErrMsgBox_Cpation As String = "pub_ErrMsgBox_Cpation"
    ' frmDgn_Table_1 joins the new fields' names by it (ItemExists, AppItemToList)
    Public Const pub_ErrMsgBox_TableNames As String = ","
    Public Const pub_I2ErrMsgBox_NoValue As String = "pub_I2ErrMsgBox_NoValue"
    Public Const rptForm_Caption As String = "rptForm_Caption"
    Public Const rptForm_CaptionExpl As String = "rptForm_CaptionExpl"
    ''' <summary>A text's own number as its id.</summary>
    Public Function SRid(id As Integer) As String
        Return CStr(id)
    End Function
    ''' <summary>The language or file a text is read in: the table is one, so these select nothing.</summary>
    Public Const CurrentLanguage As String = ""
    Public Const RmTxp As String = ""
    Public Const g_VeltaViaType As String = ""
    Public Const gc_bTRUE As String = ""
    Public Const gnLangOfCESCorePub As ResIdDmCommon = ResIdDmCommon.resDMC
    Public Const gnLangOfEditor As ResIdDmCommon = ResIdDmCommon.resDMC
    Public Const gnLangOfGPSrvVU As ResIdDmCommon = ResIdDmCommon.resDMC
    Public Const gnLangOfOptOp As ResIdDmCommon = ResIdDmCommon.resDMC
End Module

''' <summary>Ids into VeltaVia's string table (CESEnum_DbMsg).</summary>
Public NotInheritable Class CESEnum_DbMsg
    Public Const DBM_NoDataExport As String = "CESEnum_DbMsg.DBM_NoDataExport"
    Public Const DBM_NoDataSelected As String = "CESEnum_DbMsg.DBM_NoDataSelected"
End Class

''' <summary>Ids into VeltaVia's string table (CESEnum_GlobalResStr).</summary>
Public NotInheritable Class CESEnum_GlobalResStr
    Public Const GRS_ExportData As String = "CESEnum_GlobalResStr.GRS_ExportData"
End Class

''' <summary>Ids into VeltaVia's string table (CESEnum_MsgStr).</summary>
Public NotInheritable Class CESEnum_MsgStr
    Public Const MsgExExportData As String = "CESEnum_MsgStr.MsgExExportData"
    Public Const MsgExportDataEx As String = "CESEnum_MsgStr.MsgExportDataEx"
End Class

''' <summary>Ids into VeltaVia's string table (CESEnum_SysStr).</summary>
Public NotInheritable Class CESEnum_SysStr
    Public Const SsExportDataFilter As String = "CESEnum_SysStr.SsExportDataFilter"
End Class

''' <summary>Ids into VeltaVia's string table (CtrlCode).</summary>
Public NotInheritable Class CtrlCode
    Public Const PromptMsgHeader As String = "CtrlCode.PromptMsgHeader"
End Class

''' <summary>Ids into VeltaVia's string table (RcSC).</summary>
Public NotInheritable Class RcSC
    Public Const C_AtLeatOne As String = "RcSC.C_AtLeatOne"
    Public Const C_Col As String = "RcSC.C_Col"
    Public Const C_DeleteRowOrCol As String = "RcSC.C_DeleteRowOrCol"
    Public Const C_DeleteWfOk As String = "RcSC.C_DeleteWfOk"
    Public Const C_DeleteWfSCT As String = "RcSC.C_DeleteWfSCT"
    Public Const C_Information As String = "RcSC.C_Information"
    Public Const C_InputAddRc As String = "RcSC.C_InputAddRc"
    Public Const C_InsertRowOrCol As String = "RcSC.C_InsertRowOrCol"
    Public Const C_NoTmpCanBeReport As String = "RcSC.C_NoTmpCanBeReport"
    Public Const C_PleaseWait As String = "RcSC.C_PleaseWait"
    Public Const C_PositiveInteger As String = "RcSC.C_PositiveInteger"
    Public Const C_Row As String = "RcSC.C_Row"
    Public Const C_Warning As String = "RcSC.C_Warning"
End Class

''' <summary>Default texts from VeltaVia's string table (not in the repository: empty).</summary>
Public NotInheritable Class ResDefault
    Public Const Message687 As String = ""
End Class

''' <summary>Ids into VeltaVia's string table (SREnum_Common).</summary>
Public NotInheritable Class SREnum_Common
    Public Const msgOfferPrint As String = "SREnum_Common.msgOfferPrint"
    Public Const msgSaveSuccess As String = "SREnum_Common.msgSaveSuccess"
End Class

''' <summary>Ids into VeltaVia's string table (SREnum_FrmCommon).</summary>
Public NotInheritable Class SREnum_FrmCommon
    Public Const msgAutoSaveSuccess As String = "SREnum_FrmCommon.msgAutoSaveSuccess"
    Public Const msgNoActBookInfo As String = "SREnum_FrmCommon.msgNoActBookInfo"
    Public Const msgShowNextStep As String = "SREnum_FrmCommon.msgShowNextStep"
End Class

''' <summary>Ids into VeltaVia's string table (g_ResId).</summary>
Public NotInheritable Class g_ResId
    Public Const ESA_RunCaseSave As String = "g_ResId.ESA_RunCaseSave"
    Public Const ESA_RunCaseSave1 As String = "g_ResId.ESA_RunCaseSave1"
    Public Const ESA_Wdbl As String = "g_ResId.ESA_Wdbl"
    Public Const PUB_StepName As String = "g_ResId.PUB_StepName"
    Public Const g_MSG_Warning As String = "g_ResId.g_MSG_Warning"
End Class

''' <summary>Numbered texts read with a resource file (LoadResString(file, id)).</summary>
Public Enum ResLangId
    LI_ACTION_NOT_YET_DEFINED
    LI_ASSIGN_MODE_NOT_DEFINE
    LI_COPY
    LI_DEFINE_CONDITION
    LI_EXP_DEFINE_CONDITION
    LI_EXP_EDITOR
    LI_INVALID_RULE_NAME_ID
    LI_NEW_RULE_NAME
    LI_NO_DEST_REL_TABS
    LI_NO_TARGET_TABLE
    LI_NO_TGT_REL_TABLE
    LI_PLEASE_BUILD_EXPRESSION
    LI_RULE_NAME_CANNOTEMPTY
    LI_SAVE_AS_NEW_NAME
    LI_UPD_OPS_5
    LI_UPD_OPS_6
    LI_UPD_OPS_7
    LI_UPD_OPS_8
    LI_USER_NOT_HAVE_TABLE_AUTH
    TOP_TIP
End Enum

''' <summary>Ids into VeltaVia's string table (the case book's messages and its SQL templates).</summary>
Public NotInheritable Class ESMSG
    Public Const MSG_NotExistPicInTab As String = "ESMSG.MSG_NotExistPicInTab"
    Public Const MSG_TmpValidateFalse As String = "ESMSG.MSG_TmpValidateFalse"
    Public Const gc_DelExistPicSqlTemplate As String = "ESMSG.gc_DelExistPicSqlTemplate"
    Public Const gc_PreFixRTFlag As String = "ESMSG.gc_PreFixRTFlag"
    Public Const gc_PreFixTableTemp As String = "ESMSG.gc_PreFixTableTemp"
    Public Const gc_SelExistPicSqlTemplate As String = "ESMSG.gc_SelExistPicSqlTemplate"
End Class

''' <summary>Ids into VeltaVia's string table (the case book's prompts).</summary>
Public NotInheritable Class Pub
    Public Const CLI00564 As String = "Pub.CLI00564"
    Public Const CLI00565 As String = "Pub.CLI00565"
    Public Const CLI00566 As String = "Pub.CLI00566"
    Public Const CLI00570 As String = "Pub.CLI00570"
    Public Const CLI00572 As String = "Pub.CLI00572"
    Public Const CLI00573 As String = "Pub.CLI00573"
End Class

''' <summary>Ids into VeltaVia's string table (the facade's messages).</summary>
Public NotInheritable Class SREnum_VeltaVia
    Public Const CaseNotByCurOperator As String = "SREnum_VeltaVia.CaseNotByCurOperator"
    Public Const QueryIfShutdown As String = "SREnum_VeltaVia.QueryIfShutdown"
    Public Const errFailToSave As String = "SREnum_VeltaVia.errFailToSave"
    Public Const msgSavingCase As String = "SREnum_VeltaVia.msgSavingCase"
End Class

''' <summary>The facade's texts by their keys, from this library's resources.</summary>
Public NotInheritable Class ResString
    Public Shared Function GetResString(key As String) As String
        Return ResourceControl.LoadResString(key)
    End Function
End Class

Public Module ProcIds
    ''' <summary>Where an error happened, by the procedure's number.</summary>
    Public Function ErrMapProc(procId As Integer) As String
        Return CStr(procId)
    End Function
End Module

''' <summary>Resource ids of the list pop-up (frmRun_PopList): its tree's root, the expand-all option and its
''' description, the hidden key column's title.</summary>
Friend NotInheritable Class CLS
    Friend NotInheritable Class resStrID
        Public Const emRoot As String = "emRoot"
        Public Const emRoport_expendAll As String = "emRoport_expendAll"
        Public Const emRoport_expendAllDesc As String = "emRoport_expendAllDesc"
        Public Const emServiceRunStatusId As String = "emServiceRunStatusId"
    End Class
End Class

''' <summary>The template picker of the rule dialogs (frmDgn_Rule_SelTmp): ids of its texts, its tree's icons and class-node
''' key prefix, its hidden id column's title (each its own name), and the "/" that separates the levels of a class's full
''' name and of its id path ("/a/b/", trimmed to "a/b"; the same mark frmAdm_StdClass splits a class's full path by).</summary>
Friend NotInheritable Class ResKey_Rule_Edit
    Public Const SDC_L000016 As String = "SDC_L000016"
    Public Const SDC_L000017 As String = "SDC_L000017"
    Public Const SDC_L000021 As String = "SDC_L000021"
    Public Const SDC_L000022 As String = "SDC_L000022"
    Public Const SDC_L000023 As String = "/"
    Public Const SDC_L000024 As String = "/"
    Public Const SDC_L000025 As String = "SDC_L000025"
    Public Const SDC_L000026 As String = "SDC_L000026"
    Public Const SDC_L000027 As String = "SDC_L000027"
End Class

''' <summary>Ids into VeltaVia's string table (ErrorCode: the facade's no-right-to-create message).</summary>
Public NotInheritable Class ErrorCode
    Public Const CES_User_NoPermission As String = "ErrorCode.CES_User_NoPermission"
End Class
