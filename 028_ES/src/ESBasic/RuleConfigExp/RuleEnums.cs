namespace ESBasic.RuleConfigExp
{
    /// <summary>
    /// Values follow position with esDTypeNone at 0, the default. Adding a member anywhere but the
    /// end renumbers every later one.
    /// </summary>
    public enum Enum_ExpDataType
    {
        esDTypeNone,
        None = esDTypeNone,
        /// <summary>No type required (the expression dialog's default).</summary>
        Any = esDTypeNone,
        esDTypeNum = 1,
        esDTypeString,
        esDTypeDate,
        esDTypeLogic,
        esDTypeVar,
        esDTypePic,
        esDTypeLink,
        esDTypeNText,
        esDTypeComplex,
        esDTypeComplex_Char,
        esDTypeFpTmp,
        esDTypeBoolean,
        /// <summary>A person (user id): the expression catalogue lists the person's attributes under it.</summary>
        eDataType_ManID,
        /// <summary>ModUIFunc.InputExp's names of a number and a logical value.</summary>
        实到数 = esDTypeNum,
        逻值 = esDTypeLogic,
        // the rule, view and notice dialogs' names for an expression's type
        ExpBoolean = esDTypeBoolean, EES_Boolean = esDTypeBoolean, ES_TypeBool = esDTypeBoolean, enumBoolean = esDTypeBoolean, ACNT是否 = esDTypeBoolean, esLogical = esDTypeLogic, eBhLexp = esDTypeLogic, esDT_STRING = esDTypeString, esTypeString = esDTypeString, eExp_String = esDTypeString, esETxt = esDTypeString, ES_TypeInt = esDTypeNum, ExpReturnInteger = esDTypeNum, esExpUnknow = esDTypeNone, eBhExp = esDTypeVar,
        // the detail, SMS/mail and update rules' filter and run conditions (frmDgn_RuleDet, frmDgn_RuleInsSysDT, frmDgn_RuleUpd)
        EXP_D_TABLE = esDTypeLogic, ExpDt_NoIns = esDTypeLogic, esExpDtSys_Cls_Str_Num = esDTypeLogic,
    }

    /// <summary>
    /// normal is 0, so a default or unset value reads as normal, not isNull.
    /// </summary>
    public enum Enum_FldValueState
    {
        normal,
        isNull,
        plainText,
        // Other spellings of isNull that callers use.
        nodata = isNull,
        isnull = isNull,
        DbNull = isNull,
        valNull = isNull,
    }

    public enum Enum_FuncOpType
    {
        unknown,
        fill,
        dataQuery,
        stdQry,
    }

    public enum Enum_LinkType
    {
        enolink,
        eLinkToRt,
        eLinkToURL,
        eLinkOptionalRt,
        eLinkToNetDisk,
        LinkOneSvsRights = eLinkToRt,
        LinkSpecSvsRtTable = eLinkOptionalRt,
        None = enolink,
        NotLink = enolink,
        // EsFuncBook.OpenLink's spellings.
        HaveAutoIdJoinRtIdToRt_AutoId = eLinkToURL,
        HaveRowAndColToWb = eLinkOptionalRt,
        // the hyperlink dialogs' names (frmDgn_FldHpl, frmDgn_Tables): a URL, a template by column, one of several by row and column, the file store
        eEdCel_ToUrl = eLinkToURL, eEdCel_ToTmp_Column = eLinkToRt, eEdCel_ToTmp_RowCol = eLinkOptionalRt, eEdCel_ToDisc_ForceFillCol = eLinkToNetDisk, TRANS_LINKTYPE_URL = eLinkToURL, TRANS_LINKTYPE_RT = eLinkToRt, TRANS_LINKTYPE_IMGRT = eLinkOptionalRt, TRANS_LINKTYPE_IMGNET = eLinkToNetDisk, NoLink = enolink, RtLink = eLinkToRt, MultyLink = eLinkOptionalRt, OuterLink = eLinkToURL, OuterWebLink = eLinkToURL,
        eXlLinkIsUrl = eLinkToURL,
        FileObj = eLinkToNetDisk, // ObmeNix's spelling: a file object
        // The case book's and facade's names: a link to a template, to one of several, to the disk; no link.
        LinkToSys = eLinkToRt, eXlLinkIsMax = eLinkOptionalRt, LinkIsShopDOPUS = eLinkToNetDisk, eHori = enolink,
        // A fixed (formula) link, set again when a case opens (XlCaseBook's three names).
        fix = 5, cell_frm = fix, AdoAutoIncrement = fix, E_LT_cellset = fix,
    }

    public enum Enum_ListApplyTo
    {
        FormList,
        DetailList,
        StdList,
        // The mobile layout designer's spellings (ObmeNix's FormLayoutController, ESFormDesigner, ESListDesigner).
        atModel = FormList, MainTable = FormList, Range = DetailList, DetailTable = DetailList, RangeItem = StdList,
    }

    public enum Enum_ListItemType
    {
        general,
        pic,
        Phone,
        Description,
        Features,
        Price,
        OldPrice,
        AmountChange,
        Ttitle,
        NewForm,
        Grid,
        // CustomHelpers' spellings: plain text is the general item; a QR code, an HTML tag and a red warning are another
        // version's items, which this version stores for no list.
        PlainText = general, QRCode = 101, HtmlTag = 102, 红色警告 = 103,
    }

    public enum Enum_MbFldUseType
    {
        Default,
        ListFilter,
        Total,
        ListFilterText,
    }

    public enum Enum_MbInventoryItemAdvShowType
    {
        isField,
        isSplitLine,
        isTextTile,
        isChart,
        isSysVar,
    }

    public enum Enum_MbInventoryMultiFldArrange
    {
        titleDesc,
        singleRow,
        multiLine,
    }

    public enum Enum_MbInventoryShowType
    {
        Normal,
        Grid,
        Map,
        Adv,
    }

    public enum Enum_MbLinkType
    {
        Rt,
        Qry,
        // The mobile layout designer's spellings (ObmeNix's FormLayoutController, ESFormDesigner, ESListDesigner).
        cltForm = Rt, Table = Rt, QryList = Qry,
    }

    public enum Enum_MbListItemMode
    {
        BindTableFld,
        BindSysVar,
        Const,
        Custom,
    }

    public enum Enum_MbListShowType
    {
        Normal,
        Map,
        LoopPic,
    }

    /// <summary>
    /// Numbering starts at 1, so default(Enum_ParamType) matches no member. esParamProcParams is
    /// 11.
    /// </summary>
    public enum Enum_ParamType
    {
        esParamRcId = 1,
        esParamTaskName,
        esParamToday,
        esParamNow,
        esParamUser,
        esParamInputVar,
        esParamRtfId,
        esParamUserId,
        esParamAppId,
        esParamWebApiBody,
        esParamProcParams,
    }

    public enum Enum_RangeFldTitlePos
    {
        sys,
        top,
        left,
        hide,
    }

    public enum Enum_RangeShowType
    {
        MainTabFldExpanded,
        MainTabFlds,
        DetailTabShowFlds,
        DetailTabExpanded,
        DetailTabShowList,
        // ObmeNix's spellings (the form's and the query's view models).
        list = MainTabFldExpanded, simple = MainTabFlds, dtsingle = DetailTabShowFlds, dtsingle2 = DetailTabExpanded, dtgrid = DetailTabShowList,
        集合 = MainTabFldExpanded, 集合2 = MainTabFlds, 明细列表1 = DetailTabShowFlds, 明细列表3 = DetailTabExpanded, 明细行列 = DetailTabShowList,
        // The mobile layout designer's spellings (ObmeNix's FormLayoutController, ESFormDesigner, ESListDesigner).
        List = MainTabFldExpanded, Grid = DetailTabShowList,
    }

    public enum Enum_RuleFillOp
    {
        esFillOpSetVal,
        esFillOpSetOption,
        esFillOpSetFormula,
        esFillOpMatchWith,
        esFillOpEditOption,
        // 021's BaseBook.ClearAndBind's spelling: no fill operation given, the first.
        None = esFillOpSetVal,
        ClearFields = esFillOpSetVal,
        DeleteValue = esFillOpSetVal,
        MatchDisplayValue = esFillOpMatchWith,
        clearAll = esFillOpSetVal,
        matchOrAppendDisplayValue = esFillOpMatchWith,
        replace_replaceAll = esFillOpSetOption,
        replace_replaceSame = esFillOpSetOption,
        eFopNull = esFillOpSetVal, // the query rule's fields (frmDgn_RuleQry_Fld)
        // The case book's fill operations: delete, no change, modify, fill data only, by column, clear, line scan.
        DeleteX = 5, NoChg = 6, modify = 7, onlyFillData = 8, rulefill_byColumn = 9, rulefill_Clear = 10, rulefill_LineScan = 11,
        roInitData = rulefill_Clear, // the case book's initial data clears the table
    }

    /// <summary>
    /// The first eighteen members run 0 to 17 by position, so reordering them changes their
    /// numbers.
    /// </summary>
    public enum Enum_RuleType
    {
        eRuleQry,
        eRuleUpd,
        eRuleNewCase,
        eRuleInsDetail,
        eRuleDelDetail,
        eRuleSms,
        eRuleMail,
        eRuleDelCase,
        eRuleQrySimple,
        eRuleCaxQry,
        eRuleCaxWriter,
        eRuleMessage,
        eRuleNewWord,
        eRuleWebApiReader,
        eRuleWebApiWriter,
        eRuleUser,
        eRuleProcedureQry,
        eRuleProcedureExec,
        /// <summary>
        /// The explicit 20 leaves 18 and 19 unnamed. eWiFlowCon is 21 and eWiFldAclAdv is 22.
        /// </summary>
        eRuleExecCon = 20,
        eWiFlowCon,
        eWiFldAclAdv,
        /// <summary>
        /// This jumps to 30, so 23 to 29 name no member.
        /// </summary>
        eLockExp = 30,
        /// <summary>The rule types under the names VeltaVia's rule dialogs, case book and facade use.</summary>
        qry = eRuleQry,
        upd = eRuleUpd, esRuleUpdate = eRuleUpd,
        newcase = eRuleNewCase, esRuleType_NewCase = eRuleNewCase, T_RULE_NEWCASE = eRuleNewCase,
        ins = eRuleInsDetail, g_iRtInsDet = eRuleInsDetail,
        // frmDgn_Rules: a query type with no node of its own (its count map needs it apart from ins; its batch is the query's)
        insdetail = eRuleQrySimple,
        delDetail = eRuleDelDetail, g_iRtDelDet = eRuleDelDetail,
        ntySms = eRuleSms,
        ntyEmail = eRuleMail,
        delcase = eRuleDelCase, esRuleType_DeleteCase = eRuleDelCase, T_RULE_DELCASE = eRuleDelCase,
        newWord = eRuleNewWord, esNewWord = eRuleNewWord, newWordTemplate = eRuleNewWord,
        // The template save-as dialog's names (frmDgn_TmpSaveAs): a new case in another template, a record's update;
        // and another version's rule kinds, which this version saves no rule of.
        RT_CreateOtherRecord = eRuleNewCase, RT_ModifyRecord = eRuleUpd,
        RT_ConField = 31, RT_ToAct = 32, RT_OpenLinkForm = 33, RT_OpenWill = 34, RT_Br = 35, RT_SetConfig = 36, RT_ConfigRecord = 37,
        // the rule dialogs of VeltaVia: the SMS, mail and user-defined rules (frmDgn_Rules, frmDgn_RuleInsSysDT, its batch
        // dialog), the detail rules' batch and table dialogs, the template picker, the workflow task's read grid
        insSysDT = eRuleUser, ntyMobile = eRuleMessage, para_Down = eRuleSms, para_Up = eRuleMail, Table_Ru = eRuleUser,
        Enum_RuleType_BaseFillIn = eRuleSms, Enum_RuleType_BaseValid = eRuleMail, Enum_RuleType_BaseListFilter = eRuleUser,
        ueSql_Del = eRuleDelDetail, ueSql_Ins = eRuleInsDetail, RT_UpD_TabOnTmp_Cond = eRuleInsDetail, RT_CalcCol_Exp = eRuleDelDetail,
        Rt_Expr_Tmp = eRuleNewCase, Rt_Expr_TmpWord = eRuleNewWord, enmRtRead = eRuleQry, enmRtCreateable = eRuleQrySimple,
        /// <summary>The template picker's choice of a folder (frmDgn_Rule_SelTmp's title); no rule of this version has it.</summary>
        Rt_Expr_Dir = 38,
        TiggerInsDt = eRuleInsDetail, ProcedureRun = eRuleProcedureExec, // the case book's
    }

    public enum Enum_ScenarioLayout
    {
        inherit,
        leftright,
        updown,
        // The mobile layout designer's spellings (ObmeNix's FormLayoutController, ESFormDesigner, ESListDesigner).
        cslVertical = updown, H = leftright,
    }

    public enum Enum_ScenarioShowType
    {
        page,
        tab,
        normal,
        // The mobile layout designer's spellings (ObmeNix's FormLayoutController, ESFormDesigner, ESListDesigner).
        FromTop = normal, cstsShow = page,
    }

    public enum Enum_ScenarioType
    {
        Readonly,
        FillRc,
        WorkFlow,
        PrintStyle,
        Default,
        // ESMbTmp20's page with no form items.
        None,
        // EsFuncBook.Open's spellings.
        预览 = Readonly,
        单表单新建 = FillRc,
        独立表查询 = Default,
        // ObmeNix's spellings: a new case, a work item, a query.
        Case = FillRc, Task = WorkFlow, Query = Default, MbQry = Default,
        // The mobile layout designer's spellings (ObmeNix's FormLayoutController, ESFormDesigner, ESListDesigner).
        cstInput = FillRc, cstWfTask = WorkFlow,
        // The layout designer's mark of a scenario copied in memory (ESFormDesigner.CopyFromDesigner); it is not saved.
        Copy = None + 1,
    }

    /// <summary>
    /// The member names are SQL Server object type codes, so ToString() yields the code itself, for
    /// example "FN".
    /// </summary>
    public enum Enum_SqlObjectType
    {
        P,
        FN,
        TF,
        IF,
    }

    /// <summary>
    /// Numbering starts at 3, so eAciC to eAciUnlock run 3 to 13 and 0 to 2 name no member.
    /// </summary>
    public enum Enum_TmpAcl
    {
        eAciC = 3,
        eAciU,
        eAciD,
        eAciR,
        eAciPrt,
        eAciSaveLocal,
        eAciExport,
        eAciW,
        eAciOper,
        eAciDgn,
        eAciUnlock,
        caseEditor = eAciU,
        designer = eAciDgn,
        esCanApply = eAciC,
        esCanRead = eAciR,
        viewer = eAciR,
        // EsFuncBook.OpenLink's spellings.
        QryOnly = eAciR,
        ReadRuleOp = eAciC,
        CanHaveReadOp = eAciU,
        // VeltaVia's facade: the rights it asks of a linked template for its row's update and create marks (linkRtAciU, linkRtAciC)
        accessSel = eAciU, accessIns = eAciC,
    }

    public enum Enum_TransType
    {
        noTrans,
        DirectReplace,
        Trans,
        /// <summary>
        /// This is set to 4, so 3 names no member.
        /// </summary>
        TransOnDBMS = 4,
    }

    public enum Enum_URecType
    {
        /// <summary>
        /// Numbering starts at 1, so eRecAppDesign is 6 and 0 names no member.
        /// </summary>
        eRecTmpOpen = 1,
        eRecTmpCopyAuthFm,
        eRecTmpNewCase,
        eRecTmpLink,
        eRecQryOpen,
        eRecAppDesign,
        // EsFuncBook.NewCase's spelling.
        Car = eRecTmpOpen,
        Qry = eRecQryOpen, // ObmeNix's spelling
        // VeltaVia's facade: a template opened in design (TmpOpen_)
        URecType_Tmp = eRecTmpOpen,
        // VeltaVia's facade: a template a case was filled from (SaveURecent_case checks RecentFillTmps, which this kind writes)
        RecT_ot = eRecTmpNewCase,
        // VeltaVia's dialogs: a template opened, imported or saved in design; copying rights from; a linked template
        emUdType_dgntmps = eRecTmpOpen, URecTmp = eRecTmpOpen, URT_DTREAL = eRecTmpOpen, uTmp = eRecTmpCopyAuthFm, eObjectSelectRecently = eRecTmpLink,
    }

    public enum Enum_esExpUseFor
    {
        esExpUseForUnknow,
        /// <summary>Not limited to one use (the expression dialog's default).</summary>
        All = esExpUseForUnknow,
        esLockExp = 1,
        esNoticeWhere,
        esRuleWhere,
        esRuleFill,
        esURuleWhere,
        esURuleFill,
        esStdWhere,
        esExecCon,
        esWfCon,
        esFilterOnCase,
        esViewFill,
        esViewWhere,
        esWiFldAcl,
        esQryWhere,
        eslockDeleteExp,
        esSync,
        esHidExp,
        esWebApiFill,
        esRuleProcParams,
        esExpInAttchFld,
        /// <summary>ModUIFunc.InputExp's name of the default use (not limited to one).</summary>
        基础过滤 = esExpUseForUnknow,
        // the rule, view, workflow and notice dialogs' names for what an expression is for
        RuleWordFill = esRuleFill, esExpUseTeRuleOfRtFillNewTabVal = esRuleFill, enumBackFill = esRuleFill, ESELT_ExpFilter = esRuleWhere, EXP_DT = esRuleWhere, esUseForRule = esRuleWhere, 审核规则 = esRuleWhere, EXP_UF_CONDITION = esURuleWhere, ue_wfRntDef = esWfCon, esExp_ViewFld = esViewFill, devView = esViewWhere, DynaSury = esNoticeWhere, ESELT_ExecCondExp = esExecCon, esExpUseFor_Filter = esFilterOnCase, ExpIsFilter = esFilterOnCase,
        // the template properties' lock expression (frmDgn_TmpProp)
        esOnlyUse4Esp = esLockExp,
        // the hyperlink dialog's default value (not limited to one use) and the rights dialog's reading condition (frmDgn_FldHpl, frmDgn_TmpAuth)
        eUseFor_SetDefault = esExpUseForUnknow, ES_EXPAUTH = esFilterOnCase,
        // the query rule's field defaults and CAX reader spec (frmDgn_RuleQry_Fld, frmDgn_RuleQuery_Fld_Simple)
        eCaxFile = esRuleFill, eSrcLookup = esRuleFill,
    }

    public enum Enum_esRuleOp
    {
        eFill_Manual,
        eFill_Auto,
        eFill_New,
        eFill_Upd,
        eFill_ReadOnly,
        eFill_PreSave_new,
        eFill_Upd_tempSaveed,
        eFill_PreSave_upd,
        eFill_Interval,
        /// <summary>
        /// This restarts at 0, so eSave_FstSave to eReturnWi reuse 0 to 8. eSave equals eFill_Auto
        /// and eReturnWi equals eFill_Interval. Only eDisabled, 9, is unique, and ToString() on a
        /// shared number may return either name.
        /// </summary>
        eSave_FstSave = 0,
        eSave,
        eDel,
        eSave_preUpd,
        eUpd_Manual,
        eUpd_Auto,
        eExport,
        ePrint,
        eReturnWi,
        eDisabled,
        NewBook = eFill_New,
        ReadOnlyBook = eFill_ReadOnly,
        esEq = eFill_New,
        esGt = eFill_Upd,
        esPrint = ePrint,
        esRuleReadonly = eFill_ReadOnly,
        esRuleUsePreSave = eFill_PreSave_upd,
        nonNewBook = eFill_Upd,
        tmpSaveBook = eFill_Upd_tempSaveed,
        // EsFuncBook's spellings.
        新建 = eFill_New,
        修改 = eFill_Upd,
        // VeltaVia's case book: the query rules of a new, a read-only and a modified case
        esro_Add = eFill_New, esro_Modify = eFill_Upd, qryOnNew = eFill_New, qryOnReadOnly = eFill_ReadOnly, qryOnModify = eFill_Upd,
        // The case book's (Enum_RuleOpFlag) ops of a rule that another application controls, and of one run when it returns.
        roControlapp = 10, roAppReturn = 11,
    }

    /// <summary>
    /// The query rule types that fill a form field: plain, simple, cax and web API reader queries.
    /// </summary>
    public enum enum_frm_qry_ruleType
    {
        val = Enum_RuleType.eRuleQry,
        valexp = Enum_RuleType.eRuleQrySimple,
        valchk = Enum_RuleType.eRuleCaxQry,
        webApiReader = Enum_RuleType.eRuleWebApiReader,
    }

    /// <summary>
    /// refID: a fill rule that runs when a field its start condition refers to is updated.
    /// </summary>
    public enum enum_Rule_RuleOp
    {
        refID = Enum_esRuleOp.eFill_Upd,
    }

    public enum Enum_esSysStd
    {
        esCurrentDate = 1,
        esCurrentDateTime,
        esUserDeptId,
        esUserDept,
        esuserOrg,
        esuserName,
        esCboDept,
        esCboRole,
        esCboUser,
        esUserLogin,
        esDeptFullName,
        esUserOrgFullName,
        esUserDisp,
        esUserMobilePhone,
        esUserAgentName,
        esUserWorkDept,
        /// <summary>
        /// This jumps from esUserWorkDept, 16, to 21, leaving 17 to 20 unnamed.
        /// </summary>
        esUserNameOrAgentName = 21,
    }

    public enum Enum_expOptFlag
    {
        esRttsInThisRpt,
        esDataTable,
        esInput,
        esOther,
    }

    public enum FldPropType
    {
        FileName,
        FileExt,
        FileLength,
        UpdateTime,
        MD5,
        Base64,
        Longitude,
        Latitude,
        FileFromUrl,
        // The case book's names
        Extension = FileExt, Size = FileLength, Time = UpdateTime, base64Desc = Base64, FIELDPROP_MD5 = MD5, FIELDPROP_SIZE = FileLength, FIELDPROP_CONTENT = Base64,
    }

    public enum MbMenuType
    {
        Page,
        Outerlink,
        Res,
    }

    public enum MbRangeType
    {
        Txt,
        Grp,
        /// <summary>
        /// KPI is 3, so 2 is unnamed and Pics ends at 11.
        /// </summary>
        KPI = 3,
        Todo,
        Recent,
        DataList,
        LoopPlay,
        Video,
        Audio,
        DashBoard,
        Pics,
    }
}
