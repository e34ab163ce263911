namespace CommonLib
{
    /// <summary>
    /// Members after dbfNone take implicit values 1 and 2, so inserting a member in the middle
    /// shifts every stored value after it.
    /// </summary>
    public enum CESEnum_dbFunc
    {
        dbfNone = 0,  // 不使用系统函数
        dbfSysDateTime,    // 取系统日期时间
        dbfSysDate   // 取系统日期
    };

    // 导出文件格式
    public enum CESEnum_fileFormat
    {
        xlsx = 0,
        xls = 1,
        xlsm = 2,
        xlsb = 3
    }

    // 导出文件格式
    public enum CESEnum_fileFormatWord
    {
        docx = 0,
        docm = 1
    }

    /// <summary>
    /// Numbering is not in order with the names: kTxt is 1 and kXlsx is 2, so a value cannot be
    /// derived from a position in a list.
    /// </summary>
    public enum ENUM_EXPORT_FILETYPE
    {
        kXls = 0,
        kTxt = 1,
        kXlsx = 2
    }

    public enum CESEnum_YmdStyle
    {
        none,
        yymm,
        yyyymm,
        yymmdd,
        yyyymmdd,
        yy,
        yyyy,
        mmdd
    }
    // 打开链接的方式
    public enum CESEnum_linkOpenType
    {
        Show = 0,// 查看，不锁定
        edit,    // 编辑
        create,   // 新建
        editOrCreate,
        showOrCreate,
        // EsFuncBook.OpenLink's spellings.
        Open = Show,
        DlgViewList = edit,
        TxzList = create,
        CreateOrOpen = showOrCreate,
        // the hyperlink dialog's fifth way (frmDgn_FldHpl's item 4, quick entry into the linked case)
        eEdCel_toNode = showOrCreate,
    }

    public enum ESClassType:int
    {
        CaxWirterUnknow=0,
        CaxWriterCAD,
        CaxWriterProe,
        CaxWriterSolidWorks,
        unknown = CaxWirterUnknow,
    }

    /// <summary>
    /// NoWf is -1, so the zero value of a field of this type reads as No, not NoWf.
    /// </summary>
    public enum CesEnum_WfEnable
    {
        NoWf = -1,
        No = 0,
        Yes = 1
    }

    /// <summary>
    /// There is no member with value 0, so an unset field of this type matches none of the named
    /// values.
    /// </summary>
    public enum Enum_DataIn
    {
        eDataInServerDB = 1,       // 服务器端数据库
        eDataInCommandList = 2,   // 命令列表临时数据文件
        eDataInLocalDB = 3,     // 本机数据库
        MainDb = eDataInServerDB,
        // VeltaVia's case book before a save: the values in the book's cells, not the server's (its rule variables)
        DBCtlsInBook_NoCurRowInGrids_NoSubTabs_NoSubResult = eDataInLocalDB,
        XlDialog = eDataInLocalDB, // the case book's name of the same
    }

    public enum Enum_DataRef_ObjType
    {
        eObjIsDT = 1,     // 数据模板对象
        eObjIsDF = 2,     // 数据文件对象
        eObjIsRT = 3,     // 报表模板对象
        eObjIsRF = 4     // 报表文件对象
    }

    // 数据引用类型
    public enum Enum_DataRef_RefType
    {
        eRefInNode = 0,     // 过程节点定义，@0
        eRefInLockExp = 1,     // 过程节点的锁定条件，@1
        eRefInStdFilter = 2,     // 数据集成条件，@2
        eRefInWfLinkExp = 3,     // 过程流转条件，@3
        eRefInNoticeExp = 4,     // 过程节点消息提醒条件),@4
        eRefInFillStd = 5,     // 业务记录值域表达式),@5
        eRefInView = 6,     // 视图引用，@6
        eRefInQry = 7,     // 查询界面，@7
        eRefInMultiFill = 8,     // 多记录计算， @8
        eRefInRuleExp = 9,     // 规则，@9
        eRefInCmdQry = 10,   // 命令查询，因为命令查询对应为一个临时文件，所以也要记录，@10
        eRefInCustomQry = 11,   // 定制查询，@11
        eRefInDelTask = 12,
        eRefInOpCond = 13,   // 权限过滤条件表达式，@13
        eRefInOpCondRtLink = 14,   // 权限过滤条件中的报表链接，@14
        eRefInMap = 15,   // 地图文件，@15
        eRefInLockDeleteExp = 16,
        eRefInSummary = 17,    // 成果表
        eRefInToDoEmailNotify = 18,
        eRefInDeadLineEmailNotify = 19,
        eRefInDoneEmailNotify = 20,
        eRefInToDoSmsNotify = 21,
        eRefInToDoNewsNotify = 22,
        eRefInToDoWxAndDingNotify = 23,
        eRefInRtLink = 24,
        eRefInMbList = 25,
        eRefInMbScenario = 26,
        eRefInNotNullCond = 27,
        eRefInHidExp = 28,
        eRefInMbKpi = 29,
        eRefInWfAuthByField = 30,
        eRefInResaveTask = 31,
        eRefInInitDataTask = 32,
        eRefInAttchFld = 33,       // 任务多附件字段，主要为了迁移附件的涉及字段的名称
        eRefInWfCommitByCondExp = 34 // 过程任务完成条件
    }

    // 用于数据处理后立即刷新已经打开的案卷数据的刷新的类型
    public enum DmOperationType
    {
        Export = 0,
        Import = 1,
        PhysicalRestore = 2,
        PhysicalBackup = 3
    };

    public enum DmResultKind
    {
        Unknown = 0,
        Success = 1,
        Warning = 2,
        Failed = 3
    };

#if DUPLICATE_COPY // CLDBCommon's copy is built
    public enum CesEnum_DBCompatibilityMode
    {
        NotGet = 0,
        Oracle = 1,
        MySql = 2
    };
#endif

    public enum ENum_RCNoticeState
    {
        none =0,
        createdAutomaticly = 1,
        createdManuauly = 2,
        closedAutomaticly = 3,
        closedManualy = 4
    }

    public enum CESEnum_mailState
    {
        mailWait = 0,
        mailSucc = 1,
        mailFail = 2,
        mailAll = 3
    }

    public enum CESEnum_mailType
    {
        emUnknow = 0,
        emWi = 1,
        emDm = 2,
        emRegReply = 3,
        emQryRmd = 4
    }

    #region web api

    /// <summary>
    /// Actions are grouped by tens (20 case, 30 Excel import, 40 to-do, 50 user, 60 query, 70
    /// account); a new action goes into the free numbers of its group.
    /// </summary>
    public enum CESEnum_WebApiAction
    {
        getToken = 0,
        getReportData = 1,
        // 案卷
        newCase = 20,
        deleteCase = 21,
        updateCase = 22,
        // 通过excel文件批量导入案卷
        newCaseByXl = 30,
        // 待办获取及审批
        getToDoList = 40,
        getToDoListByLoginName = 41,
        getCanNewCaseTmpListByLoginName = 42,
        // 用户
        addUser = 51,
        updateUser = 52,
        deleteUser = 53,
        disableUser = 54,
        enableUser = 55,
        getQryData = 60,
        // 验证账号
        accountVerify = 70
    };

    public enum CESEnum_WebApiTabType
    {
        Simple = 0,
        ObjectArr = 1,
        NonObjectArr=2
    }

    #endregion
}
