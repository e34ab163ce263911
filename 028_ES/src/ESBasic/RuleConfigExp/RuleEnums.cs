namespace ESBasic.RuleConfigExp
{
    /// <summary>
    /// Values follow position with esDTypeNone at 0, the default. Adding a member anywhere but the
    /// end renumbers every later one.
    /// </summary>
    public enum Enum_ExpDataType
    {
        esDTypeNone,
        esDTypeNum,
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
        // Other spellings of these members in the web site (EsWeb).
        Elt_None = enolink,
        LNK_NONE = enolink,
        NoLink = enolink,
        Null = enolink,
        cotNone = enolink,
        Template = eLinkToRt,
        rtLink = eLinkToRt,
        HyperLink = eLinkToURL,
        Url = eLinkToURL,
        lkLink = eLinkToURL,
        LNK_PIC = eLinkToURL,
        Option = eLinkOptionalRt,
        NDisk = eLinkToNetDisk,
    }

    public enum Enum_ListApplyTo
    {
        FormList,
        DetailList,
        StdList,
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
    }

    public enum Enum_MbFldUseType
    {
        Default,
        ListFilter,
        Total,
        ListFilterText,
        // Other spellings of these members in the web site (EsWeb).
        Show = Default,
        Title = Default,
        Hidden = Default,
        Hide = Default,
        NoFilter = Default,
        Equal = Default,
        RefBeTrigger = Default,
        _Filter = ListFilter,
        Query = ListFilter,
        Search = ListFilter,
        SingleSelect = ListFilter,
        FilterUniqueValue = ListFilter,
        _Total = Total,
        Count = Total,
        ReferStatistics = Total,
        _Filter2 = ListFilterText,
        QueryWithText = ListFilterText,
        Like = ListFilterText,
        filterLikeValue = ListFilterText,
    }

    public enum Enum_MbInventoryItemAdvShowType
    {
        isField,
        isSplitLine,
        isTextTile,
        isChart,
        isSysVar,
        // Other spellings of these members in the web site (EsWeb).
        Fld = isField,
        FldAndPart = isField,
        Item = isField,
        FromItem = isField,
        Normal = isField,
        Nomal = isField,
        _Base = isField,
        Advance_Normal = isField,
        Advance_File = isField,
        Advance_Image = isField,
        Distance = isSplitLine,
        label = isTextTile,
        EnToolItemAdvShow = isTextTile,
        Chart = isChart,
        chart = isChart,
        Sys = isSysVar,
        ESScan = isSysVar,
        GCScan = isSysVar,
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
        // Other spellings of these members in the web site (EsWeb).
        List = Normal,
        _DoublePart = Normal,
        SideList = Normal,
        MapMode = Map,
        _MapList = Map,
    }

    public enum Enum_MbLinkType
    {
        Rt,
        Qry,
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
        // Other spellings of these members in the web site (EsWeb).
        InGridAuto = sys,
        Top = top,
        TopBottom = top,
        Left = left,
        LeftRight = left,
        Hide = hide,
    }

    public enum Enum_RangeShowType
    {
        MainTabFldExpanded,
        MainTabFlds,
        DetailTabShowFlds,
        DetailTabExpanded,
        DetailTabShowList,
        // Other spellings of these members in the web site (EsWeb).
        Self = MainTabFlds,
        Full = MainTabFldExpanded,
        grid = DetailTabShowList,
        qry = DetailTabShowFlds,
    }

    public enum Enum_RuleFillOp
    {
        esFillOpSetVal,
        esFillOpSetOption,
        esFillOpSetFormula,
        esFillOpMatchWith,
        esFillOpEditOption,
        // Other spellings of these members in the web site (EsWeb).
        cnsOpFrmTotal = esFillOpSetFormula,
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
        // Other spellings of these members in the web site (EsWeb).
        QUERY = eRuleQry,
        GENDATAQUERY = eRuleQry,
        CASESEL = eRuleQry,
        CALCU = eRuleQry,
        Report = eRuleQry,
        RuleFillMenu = eRuleQry,
        ValidField = eRuleQry,
        VBA = eRuleQry,
        XyPrint = eRuleQry,
        RuleFormPrint = eRuleQry,
        UPDATE = eRuleUpd,
        RuleUpd = eRuleUpd,
        GENDATAMIX = eRuleUpd,
        DB = eRuleUpd,
        NEWCASE = eRuleNewCase,
        RuleNewCase = eRuleNewCase,
        CASEOPEN = eRuleNewCase,
        DETAILINS = eRuleInsDetail,
        RuleInsDetail = eRuleInsDetail,
        DETAILDEL = eRuleDelDetail,
        RuleDelDetail = eRuleDelDetail,
        RuleSendEmail = eRuleMail,
        DELCASE = eRuleDelCase,
        RuleDelCase = eRuleDelCase,
        RuleDelAllAtts = eRuleDelCase,
        RuleMoveAtts = eRuleDelCase,
        QRYCAREULE = eRuleQrySimple,
        CaxDocQuery = eRuleCaxQry,
        RuleSendMsg = eRuleMessage,
        CALLBIZEVENT = eRuleMessage,
        NEWWORD = eRuleNewWord,
        RuleInsWord = eRuleNewWord,
        WordWrite = eRuleNewWord,
        RuleDelWord = eRuleNewWord,
        WordToPdf = eRuleNewWord,
        RuleGenPdf = eRuleNewWord,
        WEBAPI_READER = eRuleWebApiReader,
        WebApiRead = eRuleWebApiReader,
        WEBAPI_WRITER = eRuleWebApiWriter,
        WebApiWrite = eRuleWebApiWriter,
        GENDATAUSER = eRuleUser,
        GENDATAPROC = eRuleProcedureQry,
        CALLDBPROC = eRuleProcedureExec,
    }

    public enum Enum_ScenarioLayout
    {
        inherit,
        leftright,
        updown,
        // Other spellings of these members in the web site (EsWeb).
        FollowSysSetting = inherit,
    }

    public enum Enum_ScenarioShowType
    {
        page,
        tab,
        normal,
        // Other spellings of these members in the web site (EsWeb).
        TopToBottom = page,
        CardLike = tab,
        List = normal,
        GridWithChart = normal,
        _Detail = normal,
    }

    public enum Enum_ScenarioType
    {
        Readonly,
        FillRc,
        WorkFlow,
        PrintStyle,
        Default,
        // Other spellings of these members in the web site (EsWeb).
        Read = Readonly,
        View = Readonly,
        qry = Readonly,
        list = Readonly,
        Fill = FillRc,
        Filling = FillRc,
        mbWfSet = WorkFlow,
        Print = PrintStyle,
        Printing = PrintStyle,
        PrtFmt = PrintStyle,
        PrtScenario = PrintStyle,
        SimplePrint = PrintStyle,
        _Print = PrintStyle,
        Personal = Default,
        Used = Default,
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
        // Other spellings of these members in the web site (EsWeb).
        TmpAcl_rc_create = eAciC,
        CaseFill = eAciC,
        U_ = eAciU,
        TmpAcl_rc_upd_acl = eAciU,
        Re_ = eAciR,
        Select = eAciR,
        TmpAcl_rc_read_acl = eAciR,
        app_Read = eAciR,
        linkFollow = eAciR,
        Design = eAciDgn,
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
        // Other spellings of these members in the web site (EsWeb).
        Form = eRecTmpOpen,
        cotRt = eRecTmpOpen,
        recentFunction = eRecTmpOpen,
        RFunc = eRecTmpOpen,
        UsedQry = eRecQryOpen,
        _Qry = eRecQryOpen,
    }

    public enum Enum_esExpUseFor
    {
        esExpUseForUnknow,
        esLockExp,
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
        // Other spellings of these members in the web site (EsWeb).
        name = FileName,
        ext = FileExt,
        size = FileLength,
        lastmodtime = UpdateTime,
        md5 = MD5,
        base64 = Base64,
        bdfReadRD = Base64,
        longitude = Longitude,
        latitude = Latitude,
        fileUrl = FileFromUrl,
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
        // Other spellings of these members in the web site (EsWeb).
        文本 = Txt,
        功能集 = Grp,
        指标 = KPI,
        待办列表 = Todo,
        最近使用 = Recent,
        视图列表 = DataList,
        报表 = DataList,
        普通图片 = Pics,
        地球仪 = DashBoard,
    }
}
