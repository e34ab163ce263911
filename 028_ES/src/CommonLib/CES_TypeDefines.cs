using System;
using System.Data;
using CommonLib;
using NPOI.SS.Util;
using NPOI.SS.Formula;

namespace CommonLib
{
    public struct CESType_ExpOptionExists
    {
        public bool hasDT_SysVar_Rep;         // 含有 TrunkTableName.SysVar.
        public bool hasSysVar_Rep;         // 含有 SysVar.Rep.
        public bool hasSysVar_User;       // 含义 SysVar.User.
        public bool hasInputVar;    // 含义 InputVar.
        public bool hasSysVar_CurrentForm;
        public bool hasSysVar_WebApi;    // 含义 SysVar.WebApi.
    };

    public struct CESType_PicOrLinkInfoByBase64
    {
        public string no;
        public string fileName;
        public string base64;
        public int rtfId;
        public string rtfName;
        public int sh;
        public int iType;
        public bool isMulti;
    }

    public struct CESType_PicOrLinkInfo
    {
        public string name;
        public string rcId;
        public string no;
        public string rtId;
        public string rtName;
        public int isNew;
        public string fileType;
        public string sourcePath;
        public int rtfId;
        public int sh;
        public int r;
        public int c;
        public string display;
        public string fileName;
        public int iType;
        public string tbName;
        public CESEnum_CasePicUseFor  useFor;
        public ESRtFields rtfs;
    }

    // 声明一个结构体用于传送外部的参数
    public struct CESType_FilterObj
    {
        public int OpType;
        public string ObjTypes;  // 对象类型，如",objFlow,objEO,"
        public int UserId;
        public int AgentId;
        public int rtClassId;
        public string ObjNames;   // 为优化访问速度,增加_oName条件语句
    }

    public enum CESEnum_opType  // 受权的操作类型
    {
        opUnknown=0,
        opOperator,
        opDisplay,
        ChgCol = opOperator,
    };
#if DUPLICATE_COPY // CLDBCommon's copy (from 030) is built
    public enum CESEnum_objType  // 对象类型
    {
        objUnknown=0,
        objRt,
        objQry,
        objSmsQry,
        objBanner,
        objMap,
        objWord,
        objDashBoard = 8,
        objMbMenu// 手机菜单模块
    };
#endif
    /// <summary>
    /// The odd comma placement does not change anything: ldapUser is 3.
    /// </summary>
    public enum CESEnum_UserType
    {
        General = 0,
        DomainUser = 1,
        autoReg = 2
        ,
        ldapUser = 3,
        Admin = General,
        eCESEnum_UTypeDomain = DomainUser, eCESEnum_UTypeLDUser = ldapUser,
        viewer = autoReg, // ObmeNix's spelling; no caller shows its value (its one use, _BaseController's needChangePwd, is read nowhere)
    }

    public struct CESType_SysVar
    {
        public DateTime CurrentDate;
        public DateTime CurrentTime;
        public string DeptNo;
        public string DeptName;
        public string DeptDispName;
        public string DeptFullName;
        public string OrgNo;
        public string OrgName;
        public string OrgDispName;
        public string OrgFullName;
        public int UserId;
        public string UserLogin;
        public string UserName;
        public string UserDispName;
    };

    public enum CESEnum_wfJointType
    {
        All = 0,
        Part,
        // the route dialog (frmDgn_wfLine): each user's task apart, or joined by a count
        wfSplt = All, wfMf = Part,
    }

    public enum CESEnum_wfJointNumType
    {
        Person = 0,
        Percent,
        wfEq = Person, // frmDgn_wfLine's default
    }

    public enum CESEnum_wfTaskReturnType      //待办退回方式
    {
        cantBackTo = 0,
        backToSender,
        backToStarter,
        // the workflow designer's names
        enuReturn_NA = cantBackTo, enuReturn_Sender = backToSender, enuReturn_Starter = backToStarter, FromLast = backToSender, FromFirst = backToStarter,
    }

    public enum CESEnum_UserState
    {
        normal = 0,
        locked = 1,
        stopped = 2
    }

    public enum CESEnum_UserRegState
    {
        none = 0,
        waiting = 1,
        passed = 2,
        rejected = 3,
        esUserRegPassed = passed,
        esUserRegRejected = rejected,
        esUserRegWaiting = waiting,
    }

    public enum CESEnum_UserFilterType
    {
        userName = 0,
        mobilePhone = 1,
        email = 2,
        userLogin = 3,
        openId = 4
    }

    public enum CESEnum_wfScopeType
    {
        job = 0,
        Actor = 1,
        byField = 2,
        User = 3,
        // the workflow designer's names (frmDgn_wfTask*)
        enuScope_Actor = Actor, enuScope_Field = byField, enuScope_Role = job, enuScope_User = User, AuthByFld = byField, AuthByPerson = User, AuthByRole = job, AuthByStep = Actor,
        // the workflow designer's names (frmDgn_wf)
        wfScopeType_Role = job, wfScopeType_Rtf = byField, wfScopeType_RoleType = Actor,
    }

    /// <summary>
    /// InAuthScopes is written last but is 0, while Assign is 1 and AssignInAuthScopes 2; the
    /// default value of a field is InAuthScopes.
    /// </summary>
    public enum CESEnum_wfAuthType
    {
        Assign = 1,
        AssignInAuthScopes,
        InAuthScopes = 0,
        /// <summary>No authorization type: a task whose auth was never set (none is stored).</summary>
        None = -1,
        // the workflow designer's names
        enuAuth_Manual = Assign,
        // the workflow designer's names of the type that takes no scopes (frmDgn_wf, frmDgn_wfTask*)
        wfAuthAll = Assign, ALL_FREE = Assign, EsRelation = Assign, AuthByCom = Assign,
    }

    //消息提示方式
    //0-不提示，1-待办提示，2-截止提示，3-完成提示，4-短信提示，5-新闻提示
    public enum CESEnum_wftNoticeType
    {
        none = 0,
        Todo,
        deadLine,
        done,
        sms,
        news,
        wxAndding,
        // the notice designer's numbered kinds (frmDgn_TmpNotice, frmDgn_CustomNotice)
        Notice1 = Todo, Notice2 = deadLine, Notice3 = done, Notice4 = sms, Notice5 = news, Notice6 = wxAndding,
        // the task dialog's six notices in the same order (frmDgn_wfTask), and the confirmation notice (frmDgn_CustomNotice)
        enuMsg_Create = Todo, enuMsg_Terminate = deadLine, enuMsg_Commit = done, enuMsg_Reminder = sms, enuMsg_Penalty = news, enuMsg_Remind = wxAndding, EW_NT_ModItem_Memo_Confirm = done,
    }

    public enum CESEnum_wiType
    {
        NormalWi = 0,
        MultiFillWi,
        ParallelWi,
        JointWi,
        TransWi,
        InWi,
        ParallelTransWi, // 新图层添加，主要通过collectionAdd方法自动跳转生成的任务
        MultiFillVWi,     // 新图层添加，主要通过collectionAdd方法自动跳转生成的任务
    }

    //0-无限制，1-指定部门，2-当前部门，3-当前部门及下级部门，4-下级部门，5-上级部门，6-创建者部门，7-同级部门
    public enum CESEnum_wfDeptScope  //对应数据库设定
    {
        NoLimitDept = 0,
        AssignedDept,
        sameDept,
        sameOrg,
        SubDept,
        SuperDept,
        sameDeptAsCreator,
        sameOrgAsCreator,
        equalOrg,
        equalOrgAsCreator,
        OrgByField
    }

    //0-部门全名，1-登录名，2-部门Id
    //3-deptFullName,4-roleName,5-orgId,6-orgFullName
    public enum CESEnum_wfMean //和数据库一致，数据库由数字代表不同的意思
    {
        DistinctName = 0,
        Login,
        deptId,
        DeptFullName,
        roleName,
        orgId,
        orgFullName
    }

    //wakeUpManner的值-->数据库中的数据
    //0-不唤醒，1-一次唤醒
    //2-轮询唤醒有一个周期
    public enum CESEnum_wfrmdManner
    {
        noRemind = 0,
        once,
        repeatedly,
        // the workflow designer's names
        IfRemindOnce = once, IfRemindMoreThanOnce = repeatedly,
        // the workflow designer's name (frmDgn_wf)
        wfRmd_None = noRemind,
    }

    //时间单位-->数据库中的数据
    public enum CESEnum_wftimeUnit
    {
        tuMinute = 0,
        tuHour,
        tuDay,
        tuWeek,
        tuMonth,
        // the workflow designer's names
        DAY = tuDay, Week = tuWeek, Weeks = tuWeek, Month = tuMonth,
    }

    //所有人/execActor类型1-all,0-select
    public enum CESEnum_wftActorType
    {
        sender = 0,
        initiator,
        AllActor,
        // the workflow designer's name (frmDgn_wf)
        wftActor_Person = sender,
    }

    //操作者用户关系0-自己；1-上级；2-直属下级；3-全部下级
    public enum CESEnum_wfUserRela
    {
        Self = 0,
        Super,
        subsDirectly,
        subsAll
    }

    //（定义过程结束时间：从无到有模式）
    public enum CESEnum_wfdlType
    {
        noDeadline = 0,
        Interval,
        timePoint,
        IvAndTp,
        fldtime,
        // the workflow designer's names
        NONE_DEAD_LINE = noDeadline, NoneLimit = noDeadline, DEAD_DURATION = Interval, EndByXxDay = IvAndTp, DEAD_DAY_TIME = timePoint, EndByXxTime = timePoint, EndByFld = fldtime,
        // the workflow designer's names (frmDgn_wf)
        wfDL_None = noDeadline, wfDL_Days = Interval, wfDL_Time = timePoint, wfDL_DayTime = IvAndTp, wfDL_byField = fldtime,
        // the task dialog's deadline choices (frmDgn_wfTask): after a time, and by period at a time point
        TimeUnit = Interval, DEAD_EVENTS = IvAndTp,
    }

    /// <summary>
    /// unknown is -1, so normalTask is 0, startTask 1, transTask 2, JointTask 3, InTask 4; 5 is
    /// skipped and TermTask is pinned to 6.
    /// </summary>
    public enum CESEnum_wfTaskType
    {
        unknown = -1,
        normalTask,     // 普通任务
        startTask,      // 启动任务
        transTask,      // 转移任务
        JointTask,      // 会签任务
        InTask,         // 内嵌任务
        TermTask = 6,     // 6 流转到终止节点的任务
        /// <summary>ModMain_new's name of the joint task.</summary>
        joint = JointTask,
        /// <summary>frmDgn_wfIn's name of the other task it edits beside the embedded one: the task to the end node.</summary>
        eWfNodeType = TermTask,
        // the task dialog's types (frmDgn_wfTask): 0 a person's task, 1 an automatic one, 2 a sub-process
        Physical = normalTask, AUTO_TASK = startTask, enuTaskType_PersonalVariable = startTask, PROC = transTask, enuTaskPayProc = transTask,
    }

    // 业务记录状态
    public enum CESEnum_wiState
    {
        wiState_OnStartProc = -1,   // 正在启动流程
        wiState_Wait,
        wiState_Open,
        wiState_Com,
        wiState_No,
        wiState_Any,                 // to-do (open) items of a user's work-item tree
        ALLWorkitem = wiState_Any,
        esWiStateDone = wiState_Com,
        esWiStateMy = wiState_Any,
        esWiStateTodo = wiState_Open,
        stateOpen = wiState_Open,
        wiDone = wiState_Com,
        wiHaveDone = wiState_Com,
        wiStatusAll = wiState_Any,
        wiStatusDoing = wiState_Open,
        wiTodo = wiState_Open,
        wimayDoing = wiState_Wait,
    }

    // 业务记录状态1
    public enum CESEnum_wiState1
    {
        wiState_Normal = 0,   // 当前任务已提交，或未锁定
        wiState_Save,         // 当前任务被保存过
        wiState_Back          // 当前任务被退回
    }

    // 任务会签方式
    public enum CESEnum_wftaskCoManner
    {
        unknown = -1,
        Exclusive,                  // 先回原则上胜出
        MultiFill,                  // 多记录填写，需汇总到主表
        parallel,
        CoMustRetCoHoldOn = parallel,
        step_not_leaveword = Exclusive,
        // VeltaVia's facade
        eWftcConcurrent = parallel,
        // the workflow designer's names: the task dialog's three options in order, a copied task (frmDgn_wf)
        AllAgree = Exclusive, MajAgree = MultiFill, AnyAgree = parallel, enuCommitCo = Exclusive, enuCommitAnyCo = MultiFill, enuSerialCo = parallel, wfCo_Copy = parallel,
        eImmediateComplete, // VeltaVia's facade: a task completed at once (its sheet is not saved first)
    }

    public enum CESEnum_DBCheckType
    {
        SysIdx = 0,
        SquareBrackets,   // 名字中含有中括号
        SysView,          // 系统视图
        CustomView       // 用户自定义视图
    }

    public enum CesEnum_DBCheckState
    {
        Succ = 0,     // 存在且正确
        Fail  // 不存在或不正确
    }

    public enum CesEnum_FillDirect
    {
        Default,          // 方向同系统配置
        CrossRight,       // 强制向右
        fdNone = Default, fdRight = CrossRight, // XlCaseBook's spellings
    }

    // 视图定义类型
    public enum CESEnum_ViewDefineType
    {
        Simple,   // 简单视图
        Union,     // 联合视图
        DirectSql
    }

    // 2维条码链接类型
    public enum CesEnum_2dBarcodeLinkType
    {
        None = 0,
        ScanFill,        // 扫描二维码后在页面扫描填报
        OuterLink      // 外部链接
    }

    public enum Enum_DataEncrypt_TriggerType
    {
        ByEncryptChange,
        ByCaseSave,
        ByEncrypt,
        ByDecrypt,
        ByUpdRule
    }

    public struct ESType_DbCol
    {
        public string Name;
        public object Value;
        public CLDBCommon.ESDataTypes type;
        public bool PlainText;
        public string Op;
        public bool NullValue;
    }

    public enum EnumFldPrefix
    {
        none = 0,
        tableName = 1,
        viewName = 2,
        tableAlias,
        fldPrefixNone = none,
        eFpShort = tableAlias, ecFP_NoPrefix = none, // ObmeNix's spellings
    }

    // 自动修复数据删除类型
    public enum CesEnum_RepairDataOp
    {
        Repair = 0,
        Del = 1
    }

    public enum CesEnum_DocMatch
    {
        EveryDocHasOneRc = 0,
        EveryRevisionHasOneRc = 1
    }

    // 排序字段的使用类型
    public enum CesEnum_SortFldUseType
    {
        Std = 0,
        Rule = 1,
        Tmp = 2
    }

    public enum CesEnum_AutoIdGen
    {
        fill = 0, // 填报时流水号有更新
        Save = 1, // 保存时流水号更新
        FldChg = 2, // 流水号涉及字段值变化后流水号更新
        OnSave = Save,
        // the field standard dialog's options 0 to 2 (frmDgn_FldStds)
        CESAIG_No = fill, CESAIG_FromBind = Save, CESAIG_FromNewId = FldChg,
        AutoIdGen_DBTrigger = fill, AutoIdGen_InitMAX = Save, AutoIdGen_BindInc = FldChg,
        // the table dialog's (frmDgn_Table_1): an auto id's number taken on save, as the core's field import sets it; unset
        RunSeq = Save, UnSet = fill,
    }

    /// <summary>
    /// None is -1, so an unset field reads as DeadLine (0), not None.
    /// </summary>
    public enum Enum_AutoCommitType
    {
        None = -1,
        DeadLine = 0,   // 截止时间到
        ByURule = 1,    // 条件满足
        SenderIsSelf = 2,
        ByCond = 3 // 满足条件即提交
    }

    public enum CesEnum_UseTypeOf2dBarcode
    {
        kUseTypeUnknow = 0,
        kUseTypeIsEncode = 1,
        kUseTypeIsDecode = 2,
        CalculateChar = kUseTypeIsEncode,
        DataEncry = kUseTypeIsEncode,
        UserSelect = kUseTypeUnknow,
        kUseTypeOf2dBarcode_Write = kUseTypeIsEncode,
        // the field standard dialog's barcode use (frmDgn_FldStds)
        CESU_2dBarcode = kUseTypeIsEncode,
        Idcard = kUseTypeIsDecode, None = kUseTypeUnknow, // ObmeNix's spellings (an ID card's barcode is read)
        // VeltaVia's facade: a barcode that collects (scans) data
        Collor = kUseTypeIsDecode,
        UseTypeOf2dBarcode_AutoNumber = kUseTypeIsEncode, // the case book's
    }

    /// <summary>
    /// Values are explicit and not in calendar order (CesTomorrow is 7 after CesYear 6); look
    /// members up by name, not by position.
    /// </summary>
    public enum CesEnum_FilterDateType
    {
        CesUserDefined = 0,
        CesToday = 1,
        CesYesterday = 2,
        CesWeek = 3,
        CesMonth = 4,
        CesQuarter = 5,
        CesYear = 6,
        CesTomorrow = 7,
        CesLastWeek = 8,
        CesWithin3days = 9,
        CesWithin2weeks = 10,
        CesWithin2months = 11,
        CesWithin6months = 12,
        NotDateValue = -1,
    }

}
