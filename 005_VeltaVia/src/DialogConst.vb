''' <summary>
''' Names the dictionary, view-class and system-variable dialogs use: ids into VeltaVia's string
''' table (not in the repository; LoadResString gives the caller's default text), and separators.
''' </summary>
Friend Module DialogConst
    ''' <summary>Character 47, "/": separates the levels of a class's full path (frmAdm_StdClass).</summary>
    Friend ReadOnly gsSCh47 As String = Chr(47)
    ''' <summary>Separates the names of the system-variable list (frmDgn_SelSysVar).</summary>
    Friend Const SPLITER As String = ","
    Friend Const Query_Rep_Failed As String = "Query_Rep_Failed"
    Friend Const gc_sLanguageEmpty As String = "gc_sLanguageEmpty"
    Friend Const gc_sLanguageBadName As String = "gc_sLanguageBadName"
    Friend Const FILE_DGNSYSVAR As String = "FILE_DGNSYSVAR"
    ''' <summary>The template opener's tree (frmDgn_TmpOpen): the mark that ends the ids in goUser.RecentDgnTmps ('ids|names',
    ''' as the core's ESUser.AddRecentTmp writes it), also the key of the node of templates with no class; the recent node's key.</summary>
    Friend Const ActViewClsNoSubClass As String = "|"
    Friend Const ActViewClsRecent As String = "ActViewClsRecent"
    ''' <summary>ErrorControl.ErrMsg under the bare name the dialogs call (the core's xlFunc.errMsg is imported too).</summary>
    Friend Function ErrMsg(number As Integer, ParamArray params() As Object) As String
        Return ErrorControl.ErrMsg(number, params)
    End Function
End Module

''' <summary>The ids of the page-setup dialog's column titles and of its list of print variables (frmDgn_PrintProp).</summary>
Friend NotInheritable Class regtasResStringConst
    Public Const RES_STR_DbAlias As String = "RES_STR_DbAlias"
    Public Const RES_STR_CHNDBNAME As String = "RES_STR_CHNDBNAME"
    Public Const RES_STR_ExpType As String = "RES_STR_ExpType"
    Public Const RES_STR_CHNEXPRESSION As String = "RES_STR_CHNEXPRESSION"
    Public Const RES_CboItem_Desc As String = "RES_CboItem_Desc"
End Class

Namespace Global.ESDm
    ''' <summary>A watermark's kind, as the core's WaterMarking.Type draws it (frmDgn_WaterMarkingSetting).</summary>
    Public Enum WaterMarkingType
        Word = 0
        Picture = 1
    End Enum

    ''' <summary>Where the core's WaterMarking puts the mark (its Position); LRightTop is the bottom-left corner.</summary>
    Public Enum WaterMarkingPosition
        Center = 0
        LeftTop = 1
        Top = 2
        TopRight = 3
        LRightTop = 4
        Bottom = 5
        RightBottom = 6
    End Enum
End Namespace

''' <summary>The unit picker's separators (FrmPub_SelectDept): between the ids (or names …) of the units picked, and
''' between its lists of ids, names, full names, codes and path ("ids" Chr(2) "names" …, as frmDgn_WfProp splits it).</summary>
Friend Module SelectDeptConst
    Friend Const SELECT_LIST_SPLIT_CHAR As String = ","
    Friend ReadOnly NOD_IDENTIFIER_0 As String = Chr(2)
End Module

''' <summary>
''' The application chooser's names (frmDm_SelectOpenApp): the attributes of an application in the file utility's list
''' (CoCESFileUtilsLib's FileOpenas: Items/Item, as DMCode reads it), the keys of the two headings the applications go
''' under, and the image keys of their icons.
''' </summary>
Friend NotInheritable Class Sy_App
    Public Const Title As String = "sAppName"
    Public Const BODY As String = "sAppName"
    Public Const TYPE As String = "iAppType"
    Public Const ICON As String = "sAppIcon"
    Public Const RULED As String = "iAppIsOpen"
    Public Const SimpleTypeNode As String = "Recommended"
    Public Const SetECase As String = SimpleTypeNode
    Public Const SimpleTypeNode1 As String = "Other"
    Public Const UnRuledApp As String = SimpleTypeNode1
    Public Const iconindex As String = "icon"
    ''' <summary>Separates an icon's file from its index ("shell32.dll,-3").</summary>
    Public Const iconlocation As String = ","
End Class

''' <summary>The table designer's keys (frmDgn_Tables): its toolbar buttons and commands, their icons, the tree's icons, and
''' the string-table ids of its texts (not in the repository; LoadResString gives the caller's default).</summary>
Friend Module TablesDesignerKeys
    Friend Const CMD_ADDFLD As String = "CMD_ADDFLD"
    Friend Const CMD_ADDFRMFLD As String = "CMD_ADDFRMFLD"
    Friend Const CMD_ADD_TBL As String = "CMD_ADD_TBL"
    Friend Const CMD_DEFINE As String = "CMD_DEFINE"
    Friend Const CMD_DELALLFLDS As String = "CMD_DELALLFLDS"
    Friend Const CMD_DELFLD As String = "CMD_DELFLD"
    Friend Const CMD_DELGSTARTFLD As String = "CMD_DELGSTARTFLD"
    Friend Const CMD_DOWN As String = "CMD_DOWN"
    Friend Const CMD_RECALL As String = "CMD_RECALL"
    Friend Const CMD_SELECTFLD As String = "CMD_SELECTFLD"
    Friend Const CMD_UP As String = "CMD_UP"
    Friend Const ICON_FLD As String = "ICON_FLD"
    Friend Const ICON_FLDS As String = "ICON_FLDS"
    Friend Const ICON_GRP As String = "ICON_GRP"
    Friend Const ICON_ORD As String = "ICON_ORD"
    Friend Const ICON_TABLE As String = "ICON_TABLE"
    Friend Const ICON_TABLES As String = "ICON_TABLES"
    Friend Const RES_ADDFIELD As String = "RES_ADDFIELD"
    Friend Const RES_ADDFIELD_CAL As String = "RES_ADDFIELD_CAL"
    Friend Const RES_ADDRSTER As String = "RES_ADDRSTER"
    Friend Const RES_ADDTABLE As String = "RES_ADDTABLE"
    Friend Const RES_CREATE As String = "RES_CREATE"
    Friend Const RES_CREATERSTER As String = "RES_CREATERSTER"
    Friend Const RES_DELFIELD As String = "RES_DELFIELD"
    Friend Const RES_DELFIELDS As String = "RES_DELFIELDS"
    Friend Const RES_DELSTRC As String = "RES_DELSTRC"
    Friend Const RES_DELTABLE As String = "RES_DELTABLE"
    Friend Const RES_DOWN As String = "RES_DOWN"
    Friend Const RES_GRPFLDADD As String = "RES_GRPFLDADD"
    Friend Const RES_GRPFLDDEL As String = "RES_GRPFLDDEL"
    Friend Const RES_RECALL As String = "RES_RECALL"
    Friend Const RES_RECREATERSTER As String = "RES_RECREATERSTER"
    Friend Const RES_SAVE As String = "RES_SAVE"
    Friend Const RES_SELECTFLD As String = "RES_SELECTFLD"
    Friend Const RES_UP As String = "RES_UP"
    Friend Const RID_ASC As String = "RID_ASC"
    Friend Const RID_DESC As String = "RID_DESC"
    Friend Const ResID_FldEmptyDataType As String = "ResID_FldEmptyDataType"
    Friend Const ResID_NoOrdFld As String = "ResID_NoOrdFld"
    Friend Const SID_TABLECREATED As String = "SID_TABLECREATED"
    Friend Const STR_BaseTypeFileForStdCode As String = "STR_BaseTypeFileForStdCode"
    Friend Const STR_BaseTypeUIOrFile As String = "STR_BaseTypeUIOrFile"
    Friend Const TB_ADDFIELD As String = "TB_ADDFIELD"
    Friend Const TB_CREATERSTER As String = "TB_CREATERSTER"
    Friend Const TB_DELALLFIELDS As String = "TB_DELALLFIELDS"
    Friend Const TB_DELFIELD As String = "TB_DELFIELD"
    Friend Const TB_DELSTRUCTURE As String = "TB_DELSTRUCTURE"
    Friend Const TB_DELTABLE As String = "TB_DELTABLE"
    Friend Const TB_LOADTABLE As String = "TB_LOADTABLE"
    Friend Const TB_RECREATERSTER As String = "TB_RECREATERSTER"
    Friend Const TB_SAVE_STRC As String = "TB_SAVE_STRC"
    ''' <summary>The tree's node keys (frmDgn_Tables.NodesAndDelete's NodeKey and SplitNodeKey_ take each as one character): the head
    ''' before the node type and the mark before the real key, as TvNodeKey.NodeKey writes them ("x3_A").</summary>
    Friend Const TVKEY_TP_HEAD As String = "x"
    Friend Const TVKEY_TP_REAL As String = "_"
    ''' <summary>A field looked up by its id (a merged field's MergeDependFld, the grid's field-id column 17): "F" and the
    ''' id, the key the core's ESRtFields.Item takes for a field by id.</summary>
    Friend Const CHR_TabGroupFldPrefix As String = "F"
    Friend Const MyGrid_FldKey As String = "F"
    ''' <summary>A field with no link (its LinkType), and a domain's file base type (the core names files, attachments and
    ''' links esBaseTypeLink).</summary>
    Friend Const cCEUnkownLinkFld As Enum_LinkType = Enum_LinkType.enolink
    Friend Const cCEFile As CESEnum_BaseType = CESEnum_BaseType.esBaseTypeLink
    ''' <summary>Joins an object's two ids in the reference query ("id:baseId", as the core's ESDataRef.getRefInfo_ splits them).</summary>
    Friend Const ES_TAB As String = ":"
    ''' <summary>The save button's name in the toolbar, as frmDgn_Tables.Toolbar finds it (tb.Items("save")).</summary>
    Friend Const tb_btn_Save As String = "save"
End Module

''' <summary>The table designer's toolbar specs (frmDgn_Tables.NodesAndDelete): items joined by "~", each "key,caption|icon,tooltip"
''' (m_arrToolbar, as its builder writes them), so an item's key ends at the first comma; names joined for a prompt.</summary>
Friend NotInheritable Class ESKey
    Public Const SPLIT_KEY_STRING As String = "~"
    Public Const SPLIT_KEY_BACKSLASH As String = ","
    Public Const SPLIT_KEY_COMMA As String = ","
    Public Const SEPARATOR_COMMA As String = ","
End Class

''' <summary>The run-time pickers' names (frmRun_PopTree, frmRun_PopList): the local table of a tree's nodes that the core's
''' ESStdTreeRepo.CreateLocalData makes ("Tree_" and the tree's id; key, text, parent key) and the child count the picker
''' reads beside them, the one-character prefix of a node's key, and the list's group tree (root, key prefix, the
''' separators of its group fields' indexes and of their names).</summary>
Friend Module PopConst
    Friend Const STD_TREE_TABLENAME_PREX As String = "Tree_"
    Friend Const K_COL As String = "k"
    Friend Const V_COL As String = "v"
    Friend Const Fk_COL As String = "fk"
    Friend Const Rs_C_COL As String = "c"
    Friend Const cNODEKEYPREFIX As String = "K"
    Friend Const RUN_SELECTTREE_ROOT As String = "Root"
    Friend Const RUN_SELECTTREE_KEYPREFIX As String = "K"
    Friend Const RUN_SELECTTREE_SPLITERINDEX As String = ","
    Friend Const RUN_SELECTTREE_SPLITERSTR As String = "|"
    Friend Const RUN_SELECTTREE_STARTSTR As String = RUN_SELECTTREE_SPLITERSTR
    Friend Const RUN_SELECTTREE_ENDSTR As String = RUN_SELECTTREE_SPLITERSTR
    ''' <summary>The list's lazily loaded tree (frmRun_PopList): its root's key, and the text of the stand-in child that
    ''' frmRun_PopList.Tree adds under a node whose children are not loaded yet ("True").</summary>
    Friend Const c_sListRoot As String = RUN_SELECTTREE_ROOT
    Friend Const c_sWaiting As String = "True"
    ''' <summary>Ends the key of that stand-in child (its parent's key and this mark, so no real node has it).</summary>
    Friend Const gc_KeySplitChar As String = RUN_SELECTTREE_SPLITERSTR
End Module

''' <summary>The list pop-up's filter pieces (frmRun_PopList): a condition item's operator (the core's
''' CESType_DataFilterCondItem.op, "=" by default) and the join of a filter's conditions (its root's op, "and", as the
''' core's ESStdListRepo reads it).</summary>
Friend NotInheritable Class BaseQry
    Public Const c_sEq As String = "="
    Public Const c_sAnd As String = "and"
End Class

''' <summary>A filter condition's comparison in the filter XML (frmRun_PopList), as the core's Std.GetXmlCondSql reads "op".</summary>
Friend Enum QryType
    Eq = CESEnum_CompOp.opEqual
End Enum

''' <summary>The view designer's ids (frmDgn_View): its texts are the string table's from 37000 on, the number of the
''' error each reports (Err.Raise(37033, , LoadResString(g_iBaseCtlResMin + 33 …))).</summary>
Friend Module ViewDesignerConst
    Friend Const g_iBaseCtlResMin As Integer = 37000
End Module

''' <summary>The date format the case-save dialog shows the day in (frmRun_CaseSave).</summary>
Friend Module DateFormatConst
    Friend Const g_ESDateTimeFormat_System As String = "yyyy-MM-dd"
End Module

''' <summary>The workflow task dialog's names (frmDgn_wfTask): the separators of its field lists ("table.field" entries,
''' comma-separated, and the fields' ids), the mark after a notice that is on, the relations of a task's actors to the
''' sender (its check boxes 0 to 3), and the units of a deadline as its list orders them (as the core's wftimeUnit).</summary>
Friend Module WfTaskConst
    Friend Const SPLIT_MARK As String = "."
    Friend Const SPLIT_MARK1 As String = ","
    Friend Const SPLIT_MARK2 As String = ","
    Friend Const g_strChecked As String = " √"

    Friend Enum egRelation
        SameDept = 0
        UpDept = 1
        DownDept = 2
        SameProc = 3
    End Enum

    Friend Enum wfDunUnit
        Minute = CESEnum_wftimeUnit.tuMinute
        Hour = CESEnum_wftimeUnit.tuHour
        Day = CESEnum_wftimeUnit.tuDay
        Week = CESEnum_wftimeUnit.tuWeek
        Month = CESEnum_wftimeUnit.tuMonth
    End Enum
End Module

''' <summary>The template properties' names (frmDgn_TmpProp): the titles of its rights grid's hidden columns (string-table ids,
''' not in the repository), the separator of the picked users' and roles' ids and names, and whom a right is given to
''' (0 a role, else a user, as GetAciFromGrd_ reads it).</summary>
Friend Module TmpPropConst
    Friend Const WAC_DSPL_CLE_TMP_ITEM_ASN_PII_BY As String = "WAC_DSPL_CLE_TMP_ITEM_ASN_PII_BY"
    Friend Const WAC_DSPL_CLE_TMP_ITEM_ASN_PII_IDT As String = "WAC_DSPL_CLE_TMP_ITEM_ASN_PII_IDT"
    Friend Const WAC_DSPL_CLE_TMP_ITEM_ASN_PII_SCP_AY_ABT_RED_GRM As String = "WAC_DSPL_CLE_TMP_ITEM_ASN_PII_SCP_AY_ABT_RED_GRM"
    Friend Const WAC_DSPL_CLE_TMP_ITEM_AUT_IDT As String = "WAC_DSPL_CLE_TMP_ITEM_AUT_IDT"
    Friend Const WAC_DSPL_CLE_TMP_ITEM_DTA_SCP_AY_ABT_RED_GRP As String = "WAC_DSPL_CLE_TMP_ITEM_DTA_SCP_AY_ABT_RED_GRP"
    Friend Const WAC_DSPL_CLE_TMP_ITEM_SCP_SBO_AY_ABT_RED_GRM As String = "WAC_DSPL_CLE_TMP_ITEM_SCP_SBO_AY_ABT_RED_GRM"
    Friend Const WAC_DSPL_CLE_TMP_ITEM_SCP_SPE_AY_ABT_RED_GRM As String = "WAC_DSPL_CLE_TMP_ITEM_SCP_SPE_AY_ABT_RED_GRM"
    Friend Const WAC_DSPL_STT_BY_DPT_CH_NAME As String = "WAC_DSPL_STT_BY_DPT_CH_NAME"
    Friend Const WAC_DSPL_STT_BY_DPT_NAME As String = "WAC_DSPL_STT_BY_DPT_NAME"
    Friend Const WAC_DSPL_STT_BY_ROL_CH_NAME As String = "WAC_DSPL_STT_BY_ROL_CH_NAME"
    Friend Const WAC_DSPL_STT_BY_ROL_NAME As String = "WAC_DSPL_STT_BY_ROL_NAME"
    Friend Const WAL_CLE_TMP_ITEM_FRM_CAN_WCH_WF As String = "WAL_CLE_TMP_ITEM_FRM_CAN_WCH_WF"
    Friend Const WAL_CLE_TMP_ITEM_FRM_DEL_DTL As String = "WAL_CLE_TMP_ITEM_FRM_DEL_DTL"
    Friend Const WAL_CLE_TMP_ITEM_FRM_DSLCK_BY_PNT As String = "WAL_CLE_TMP_ITEM_FRM_DSLCK_BY_PNT"
    Friend Const WAL_CLE_TMP_ITEM_FRM_EXP As String = "WAL_CLE_TMP_ITEM_FRM_EXP"
    Friend Const WAL_CLE_TMP_ITEM_FRM_INI_DAT As String = "WAL_CLE_TMP_ITEM_FRM_INI_DAT"
    Friend Const WAL_CLE_TMP_ITEM_FRM_LCK_BY_PNT As String = "WAL_CLE_TMP_ITEM_FRM_LCK_BY_PNT"
    Friend Const WAL_CLE_TMP_ITEM_FRM_OPR_ALW As String = "WAL_CLE_TMP_ITEM_FRM_OPR_ALW"
    Friend Const WAL_CLE_TMP_ITEM_FRM_PIC_IMP As String = "WAL_CLE_TMP_ITEM_FRM_PIC_IMP"
    Friend Const WAL_CLE_TMP_ITEM_FRM_SEL_FLD As String = "WAL_CLE_TMP_ITEM_FRM_SEL_FLD"
    Friend Const WAL_CLE_TMP_ITEM_FRM_SV_LCL As String = "WAL_CLE_TMP_ITEM_FRM_SV_LCL"
    Friend Const WAL_CLE_TMP_ITEM_PRT_ALW As String = "WAL_CLE_TMP_ITEM_PRT_ALW"
    Friend Const MSplitChar As String = ","

    Friend Enum CESEnum_WaAuthBy
        ESWABR = 0
        ESWABU = 1
    End Enum
End Module

''' <summary>The dictionary tree editor's names (frmAdm_StdTree): the sort orders, the base types a level field may have,
''' and the kind and use of the expression that filters the tree's rows.</summary>
Friend Module StdTreeConst
    Friend Const cstOrdTypeNone As Integer = CESEnum_OrdType.eOrderByNone
    Friend Const cstOrdTypeAsc As Integer = CESEnum_OrdType.eOrderByAsc
    Friend Const cstOrdTypeDesc As Integer = CESEnum_OrdType.eOrderByDesc
    Friend Const cstDbtString As Integer = CESEnum_BaseType.esBaseTypeString
    Friend Const cstDbtInteger As Integer = CESEnum_BaseType.esBaseTypeNum
    Friend Const cstDbtDouble As Integer = CESEnum_BaseType.esBaseTypeNum
    Friend Const cstExpTypeBool As Enum_ExpDataType = Enum_ExpDataType.esDTypeBoolean
    Friend Const cstExpUseForCond As Enum_esExpUseFor = Enum_esExpUseFor.esStdWhere
End Module

''' <summary>The update rule's table picker's names (frmDgn_RuleUpd_Table): the key prefixes of its tree's nodes (the
''' headings, menus, templates and system templates), its image keys, which tables a node lists, and a hidden column's
''' title.</summary>
Friend Module RuleUpdTableConst
    Friend Const m_csNodKeyPreEX As String = "EX"
    Friend Const m_csNodKeyPreMn As String = "MN"
    Friend Const m_csNodKeyPreTmp As String = "TMP"
    Friend Const m_csSysTmpl As String = "SYS"
    Friend Const m_csImgKeyFolderOpen As String = "FolderOpen"
    Friend Const m_csImgKeyPnLeaf As String = "PnLeaf"
    Friend Const m_csSTNodAll As String = "All"
    Friend Const m_csSTNodOut As String = "Out"
    Friend Const m_csSTNodSys As String = "Sys"
    Friend Const m_csSTNodInd As String = "Ind"
    Friend Const m_csSTByNode As String = "ByNode"
    Friend Const m_csSTByMnu As String = "ByMnu"
    Friend Const cksUserFriendlyName As String = "UserFriendlyName"
End Module

''' <summary>The separators of the template lists that save-as rewrites (frmDgn_TmpSaveAs), as the core reads them: the
''' rights' fields "fieldId:access" comma-separated (cACMgr's ByFlds), comma lists of fields (FillFlds, HiddenFlds), the
''' renamed tables "old,new" separated by ";", and a field's key in its table's fields ("F" and its id, ESRtFields).</summary>
Friend Module TmpSaveAsConst
    Friend Const ES_SET_SPLITER As String = ":"
    Friend Const ES_SET_COMMA As String = ","
    Friend Const ES_ESCAPE_COMMA As String = ","
    Friend Const ES_ESCAPE_LINE As String = ","
    Friend Const ES_ESCAPE_SEMICOLON As String = ";"
    Friend Const CESC_FIELD_SPLITERS As String = "F"
End Module

Namespace Global.ESCommonClass
    ''' <summary>Whom a template right is given to (frmDgn_TmpAuth): a role (0) or a user, as cBOAci.AuthBy holds it.</summary>
    Public Enum AuthBy
        ByRole = 0
        ByUser = 1
    End Enum
End Namespace

''' <summary>The names of the query rule field dialog's pages (frmDgn_RuleQry_Fld): its prompt page T3 and its sort page
''' T2, which it adds and removes by name; the print, selection and style pages of another version are none of its pages.</summary>
Friend Module RuleQryFldTabs
    Friend Const constErrTab As String = "T3"
    Friend Const constSortTab As String = "T2"
    Friend Const constPrintTab As String = "Print"
    Friend Const constNeedSelTab As String = "NeedSel"
    Friend Const constStyleTab As String = "Style"
End Module

''' <summary>What the document relations dialog lists relations of (frmDm_RelationDoc's type: "Rc" a case, "Doc" a
''' document), as the document view opens it.</summary>
Friend NotInheritable Class DMRefTypes
    Public Const Doc_Doc As String = "Doc"
End Class

Namespace Global.ESDm
    ''' <summary>Whether the document list shows a column (ESDm's DmColSetting.ShowCol).</summary>
    Public Enum CESEnum_DmColSetting_ShowCol
        ColHide = 0
        ColShow = 1
    End Enum
End Namespace

''' <summary>The workflow diagram's text ids (Uo_BaseGraphic): no route between two tasks, and its title; the common
''' resource file they are in.</summary>
Friend Module GraphicConst
    Friend Const RES_Route_NULL_W As String = "RES_Route_NULL_W"
    Friend Const RES_Route_NULL_W_C_W As String = "RES_Route_NULL_W_C_W"
    Friend Const Res_Common As String = ""
End Module

''' <summary>The attribute names of a template's export XML that the template import reads (frmDgn_TmpImport), as the core's
''' writers name them (cTmp.ToXml's TmpProp: rtNo, LockDts …; ESRtTable.ToXml's and ESDBView.ToXml's Name).</summary>
Friend NotInheritable Class CESEnum_xmlAttr
    Public Const IfLockByExp As String = "IfLockByExp"
    Public Const IfLockDeleteByExp As String = "IfLockDeleteByExp"
    Public Const LockByUser As String = "LockByUser"
    Public Const LockDeleteDts As String = "LockDeleteDts"
    Public Const LockDeleteExpText As String = "LockDeleteExpText"
    Public Const LockDeleteJoinCond As String = "LockDeleteJoinCond"
    Public Const LockDts As String = "LockDts"
    Public Const LockExpText As String = "LockExpText"
    Public Const LockJoinCond As String = "LockJoinCond"
    Public Const NO As String = "rtNo"
    Public Const Name As String = "Name"
    Public Const RtTableName As String = "Name"
    Public Const ViewName As String = "Name"
    Public Const id As String = "id"
End Class

''' <summary>The template import's XPath to a child element by its Name (frmDgn_TmpImport closes it with the name and "']"):
''' a table under Tables (the core's ESRtTable.ToXml writes Table Name=…), a domain under a table.</summary>
Friend Module TmpImportConst
    Friend Const System_Renamed As String = "*[@Name='"
End Module

''' <summary>The table designer's word lookup (frmDgn_Tables: its toolbar's and tree menu's keys "Edit", "Save As" …): the
''' word in the user's language from the string table, which is not in the repository, so the word itself.</summary>
Friend NotInheritable Class Lan
    Friend Shared Function Lookup(ByVal word As String) As String
        Return ResourceControl.LoadResString(word, word)
    End Function
End Class

''' <summary>The separators of the system variables' names and keys, as the core's cExpressionWrapper.GetSysVar joins them (frmDgn_TmpProp).</summary>
Friend NotInheritable Class PubConst
    Public Const sFlag3 As String = ","
    Public Const sFlag4 As String = ","
    ''' <summary>The extension of an ID card's photo, named by the time it was read (the facade's info collection).</summary>
    Public Const TimeNumAppend As String = ".jpg"
End Class

''' <summary>The delegates the dialogs hand to BeginInvoke (frmDgn_TmpSave), and the add-in's co-editing helper
''' (ESShareDocHelper: a case's id, an update's id and its stack).</summary>
Public NotInheritable Class PubDelegate
    Friend Delegate Sub dl_0()
    Public Delegate Sub dl_3(Of T1, T2, T3)(a1 As T1, a2 As T2, a3 As T3)
End Class

''' <summary>The rule input dialog's lists (frmRun_RuleInput), as the core's cRuleAgent writes and reads them: the inputs
''' a rule asks for, "desc:basetype,desc:basetype" (getInputVar), and the values given back, "desc:value,…" (InputVar).</summary>
Friend Module RuleInputMarks
    Friend Const SSTR_MARK_INPUTS As String = ","
    Friend Const SSTR_MARK_INPUTS_ITEMATTR As String = ":"
    Friend Const SSTR_MARK_INPUTSITEM As String = ":"
End Module

''' <summary>A list standard's fill spec (ESRtField.ListFill): "listCol->targetFldId" items, comma-joined, a list
''' column with an optional ":flag", as the core's ESTmpWordRepo and ESWeb10's list pop-up read it; the facade and the
''' list pop-up split it by these names.</summary>
Friend Module ListFillMarks
    Friend Const REC_SEPARATE As String = ","
    Friend Const FLDITM_SEPARATE As String = "->"
    Friend Const FLDVAL_SEPARATE As String = ":"
    Friend Const gc_sSubFldSplitFlag As String = REC_SEPARATE
    Friend Const gc_sIDSplitFlag As String = FLDITM_SEPARATE
    Friend Const gc_sFldSplitFlag As String = FLDITM_SEPARATE
End Module

Namespace Global.ESBasic
    ''' <summary>The separators the template properties' unit picker splits its record by (frmDgn_TmpProp.Load:
    ''' "id~name;id~name…", as its comment gives it).</summary>
    Friend NotInheritable Class Constants
        ''' <summary>The case book's mark before a drop-down list that holds date-like numbers.</summary>
        Friend Const cBlank As String = " "
        Friend NotInheritable Class SplitChar
            Friend Const ItemSplitChar As String = "~"
        End Class
    End Class
End Namespace

''' <summary>The table dialog's separator of a data domain's match words (frmDgn_Table_1), as the core's
''' ESDataDomainRepo splits MatchPattern.</summary>
Friend Module Table1Const
    Friend Const ESKeySpliter As String = ","
End Module
