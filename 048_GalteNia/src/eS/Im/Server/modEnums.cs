/*
 * Groups the enumerations the IM server keys on, from document-management filters and log codes to
 * login results and message source types. modWebService.SendMsg2Wx switches on
 * CESEnum_ImQSourceType to choose which open-interface method receives a message. A member with no
 * explicit value takes the previous member's value plus one, and the first member defaults to 0.
 * Inserting or reordering members therefore renumbers every implicit member after them.
 */
using System;
using System.ServiceProcess;
using System.IO;


using CLIm;
using ImLib;

namespace eS.Im.Server
{
    /// <summary>
    /// No values are given, so the filters number 0 to 7 in declaration order, and
    /// default(CESENUM_DMDOCS_FILTER) is kFilterRepositoryId.
    /// </summary>
    public enum CESENUM_DMDOCS_FILTER
    {
        kFilterRepositoryId, kFilterFolderId, kFilterFolderIdIncludeSubDir, kFilterRcIdBeLinked,
        kFilterDocIds, kFilterDocIdGetLinkDocs, kFilterDocIdGetDependDocs, kFilterDocIdGetBeDependDocs
    }
    public enum CESENUM_DMDOC_STATE
    {
        kDmDocStateReadonly, kDmDocStateCheckedout
    }

    /// <summary>
    /// The first member is 0, so an unset CESENUM_DMLOG_OBJTYPE field reads as kObjUnknow.
    /// </summary>
    public enum CESENUM_DMLOG_OBJTYPE
    {
        kObjUnknow, kObjIsRepository, kObjIsFolder, kObjIsDoc, kObjIsBaseLine
    }
    /// <summary>
    /// kDmLogOpUnknow is 0 and the default value; kDmLogOpOnlineOpen ends the sequence at 10.
    /// </summary>
    public enum CESENUM_DMLOG_OPTYPE
    {
        kDmLogOpUnknow, kDmLogOpAdd, kDmLogOpUpdate, kDmLogOpDelete, kDmLogOpCheckOut, kDmLogOpCancelCheckOut, kDmLogOpCheckIn, kDmLogOpBackUp,
        kDmLogOpTransfer, kDmLogOpChangeFolder, kDmLogOpOnlineOpen
    }


    /// <summary>
    /// No member equals 0, so default(CESEnum_AclType) matches no named member.
    /// </summary>
    public enum CESEnum_AclType
    {
        CreDir = 1, DownLoadFile = 2, DownLoadFolder = 3, UpLoadFile = 4, UpLoadFolder = 5
    }

    public enum CESEnum_AppNo
    {
        AdminConsole, ExcelClient, Web, WebUpload, SysConsole, Service, MiviBex
    }
    public enum CESEnum_AttchFldType
    {
        None, ComputeFld, JoinFld
    }

    /// <summary>
    /// The values are explicit and not contiguous (4, 5, 9 and 10 are unnamed), so a cast from a
    /// stored number can give an unnamed value.
    /// </summary>
    public enum CESEnum_BaseType
    {
        esBaseTypeNum = 1,
        esBaseTypeString = 2,
        esBaseTypeDate = 3,
        esBaseTypePic = 6,
        esBaseTypeLink = 7,
        esBaseTypeNText = 8,
        esBaseTypeFpTmp = 11
    }

    public enum CESEnum_CasePicUseFor
    {
        caseForm = 0, // 案例需要访问的图片
        addProp = 1
    }
    /// <summary>
    /// Numbering starts at 1 and counts up, so opNotEqual is 2 and opIn is 13; 0 matches no
    /// operator.
    /// </summary>
    public enum CESEnum_CompOp
    {
        opEqual = 1,
        opNotEqual,
        opGT,
        opGE,
        opLT,
        opLE,
        opBetween,
        opLike,
        opNotNull,
        opNull,
        opRepeat,
        opCount,
        opIn
    }

    public enum CESEnum_CrossTabShowType
    {
        ByDataCount = 0,
        ByRowCol = 1
    }
    /// <summary>
    /// Data, Row and Col are pinned to 0, 1 and 2.
    /// </summary>
    public enum CESEnum_CrossTabMark //交叉表代号
    {
        Data = 0,
        Row = 1,
        Col = 2
    }
    public enum CESEnum_BannerBuiltInId
    {
        Custom = 0,//导航菜单/常规菜单
        Navigation = 1,
        System = 2,
        Design = 3,
        RepCaseData = 4,
        NFS = 5,
        DocManage = 6,
        BI = 7
    }
    /// <summary>
    /// Tile is 1 and the rest follow, so Fill is 5 and 0 is unnamed.
    /// </summary>
    public enum CESEnum_BGImgLayout
    {
        Tile=1,
        Center,
        Stretch,
        Zoom,
        Fill
    }
    public enum CESEnum_DataFormat_UseRange
    {
        OnlyData = 0,
        OnlyTitle = 1,
        All = 2
    }
    public enum CESEnum_DataFormat_Usefor
    {
        Tmp = 0,
        Word = 1,
        Qry = 2,
        Shape = 3,
        AttchFld = 4,
        View = 5
    }

    public enum CESEnum_DBTransType
    {
        NotUseTrans = 0, LocalTrans = 1, DistributedTrans = 2
    }

    /// <summary>
    /// Each code is explicit; the NFS wrapper codes run 20201 to 20210, and
    /// kCesErrDmFolderNotExists sits apart at 20011.
    /// </summary>
    public enum CESEnum_DM_Err
    {
        kCesErrBoConnNotExists = 10000,
        kCesErrNfsWrapperFnConnect = 20201,
        kCesErrNfsWrapperFnMk = 20202,
        kCesErrNfsWrapperFnUploadFile = 20203,
        kCesErrNfsWrapperFnRenameFile = 20204,
        kCesErrNfsWrapperFnDownFile = 20205,
        kCesErrNfsWrapperFnCopyFileTo = 20206,
        kCesErrNfsWrapperFnDeleteFile = 20207,
        kCesErrNfsWrapperFnRenameFolder = 20208,
        kCesErrNfsWrapperServerPort = 20209,
        kCesErrNfsWrapperDownLoad = 20210,
        kCesErrDmFolderNotExists = 20011
    }

    /// <summary>
    /// The values run from Image = 1 to DMTvType = 21 in declaration order, so a new member added
    /// mid-list shifts the numbers of all the columns after it.
    /// </summary>
    public enum CESEnum_DOCCOLS_DM
    {
        Image = 1,
        Id,
        CheckOutById,
        FolderId,
        DMId,
        PathId,
        DocName,
        Path,
        FileName,
        DocType,
        State,
        VersionDM,
        OperateTime,
        CopyLoc,
        CheckoutByName,
        CreatorName,
        CreateTime,
        OperatorName,
        Size,
        Flag,
        DMTvType
    }

    public enum CESEnum_DsType
    {
        AppDb = 0, ForeignDB = 1, Apphisdb = 2
    }

    public enum CESEnum_DynamicLayout
    {
        Flat = 0, Compant = 1
    }

    /// <summary>
    /// Each scope is a distinct power of two, so several scopes can be added into one number, e.g.
    /// OptLog with ImLog gives 5, and each one can be tested with a bitwise AND.
    /// </summary>
    public enum CESEnum_BKLogScope
    {
        OptLog = 1, LoginLog = 2, ImLog = 4, MailLog = 8, SmsLog = 16
    }
    public enum CESEnum_LineCap
    {
        None = 0, Rhombus = 1
    }
    public enum CESEnum_LocType
    {
        other, address, location
    }

    public enum CESEnum_LogType//枚举类型
    {
        AutoTask = 0, UserOperation = 1, ErrorOccur = 2, Backup = 3
    }
    public enum CESEnum_FontClass
    {
        Normal = 1, Numerial, DateTime, Time, Custom
    }
    public enum CESEnum_FontDateTimeType
    {
        Format1 = 1, Format2, Format3, Format4, Format5, Format6, Format7, Format8, Format9
    }
    public enum CESEnum_FontTimeType
    {
        Format1 = 1, Format2, Format3, Format4, Format5, Format6, Format7, Format8
    }
    public enum CESEnum_ExportFileType
    {
        WordOrExcelOnly = 0,
        PdfOnly = 1,
        All = 2
    }
    /// <summary>
    /// All is -1, outside the real states 0 to 2, so it can stand for "any state" without colliding
    /// with one.
    /// </summary>
    public enum CESEnum_FWSendState
    {
        All = -1,
        Wait = 0,
        Succ = 1,
        Fail = 2
    }
    public enum CESEnum_FldMeanForFpMatch
    {
        kMatchUserName, kMatchUserLogin, kMatchDeptNo, kMatchDeptFullName, kMatchRoleName
    }
    public enum CESEnum_IdPartType
    {
        FixText = 1,
        sysVar,
        dateVar,
        Num,
        thisCaseVar
    }
    //此枚举值 与StdCasePropRt控件选择的类型相关
    public enum CESEnum_IdSysVar
    {
        DeptNo = 1,
        deptName,
        DeptDispName,
        DeptFullName,
        OrgNo,
        OrgName,
        OrgDispName,
        OrgFullName,
        userName,
        userLogin
    }
    /// <summary>
    /// notSend is 0 and the default, so a queue entry with no state set counts as not sent.
    /// </summary>
    public enum CESEnum_ImQSendState
    {
        notSend, succ, err
    }
    /// <summary>
    /// 9 is skipped and none is -1. SendMsg2Wx sends autoCmd, ruleMessageApply and caseFill to
    /// taskExecErr as reminders, and wfBack, wfTodo and wfDeadLine as work items. Every other value
    /// is refused.
    /// </summary>
    public enum CESEnum_ImQSourceType
    {
        autoCmd = 0,
        ruleMessageApply = 1,
        wfBack = 2,
        wfTodo = 3,
        wfDeadLine = 4,
        afterImLogin = 5,
        afterImLogout = 6,
        onlineUsers = 7,

        imMsg = 8,
        imAlreadyLogin = 10,
        imLoginSucc = 11,
        imAddContact = 12,
        imRemoveContact = 13,
        imFileWillSend = 14,
        imFileAcceptRec = 15,
        imFileRefuseRec = 16,
        imFileSend = 17,
        imFileCancel = 18,
        imDisconnect = 19,
        caseFill = 20,//生产案例表单填写
         regAudit = 21,//注册审批
             smartRmd = 22,//智能提醒
        taskExecErr = 23,//任务计划执行失败，目前用于智能提醒
        none=-1
    }
    public enum CESEnum_ImQTarget
    {
        client, app, all
    }
    /// <summary>
    /// client, wx, ding and fs are 1, 2, 4 and 8, so targets can be combined, e.g. wx with ding
    /// gives 6; all is 0 and none is -1.
    /// </summary>
    public enum CESEnum_ImQTargetEnable
    {
        none=-1,
        all=0,
        client=1,
        wx=2,
        ding=4,
        fs=8
    }
    public enum CESEnum_JoinType
    {
        autoJoin = 0,mergeJoin,hashJoin,loopJoin
    }
    /// <summary>
    /// Several names share a number: esByNo, esbylogin and esByPattern are all 3, and esByAlias and
    /// esByRt are both 4. Converting 3 back to a name yields only one of them.
    /// </summary>
    public enum CESEnum_KeyName
    {
        esById = 1,
        esbyname,
        esByNo,
        esbylogin = 3,
        esByAlias,
        esByRt = 4,
        esByPattern = 3,
        esByObjId = 5,
        esByDingUserId = 6,
        esByWxUserId = 7,
        esByWxMiniOpenId = 8,
        esByFsUserId = 9,
    }

    /// <summary>
    /// Only kLoginNoError (0) means success. Implicit numbering after kLoginError = 1 ends with
    /// kloginEmailVerCodeExpireTime at 24, so new results belong at the end.
    /// </summary>
    public enum CESEnum_LoginErrResult //这个变量定义了登录的结果值
    {
        kLoginNoError = 0,
        kLoginError = 1,
        kLoginVersionLower,
        kLoginUserLocked,
        kLoginConn,
        kLoginNeedFp,
        kLoginUsernameBlank,
        kLoginPwdError,
        kLoginPwdExpired,
        kLoginDbVersionError,
        kLoginRdIsZero,
        kLoginUserNotExists,
        kLoginUserLoginedFromOtherIP,
        kLoginIpNotValid,
        kLoginAcctCanNotUse,
        kloginNeedVerCode,
        kloginVerCodeErr,
        kloginVerCodeExpireTime,
        kLoginNeedTransError,
        kLoginLdapUserPwdNoEnc,
        kLoginPwdTypeIsNotSm3,
        kLoginMacNotValid, //Mac地址不合法
        kloginNeedEmailVerCode,
        kloginEmailVerCodeErr,
        kloginEmailVerCodeExpireTime,
    }
    /// <summary>
    /// logUnknow is -1, so 0 (logPC) is a real login type and not an "unset" marker.
    /// </summary>
    public enum CESEnum_LoginType
    {
        logUnknow = -1,//未知类型
        logPC = 0,
        logESWeb = 1,
        logIESWeb = 2,
        logWx = 3, logIOS = 4, logAndroid = 5, logWxMp = 6, logDing = 7, logWxMini = 8, logESBI = 9, logWpsJsCln = 10, logFs = 11
    }
    public enum CESEnum_NodeOpType
    {
        opNone = 0,//表示只显示，但是不进行任何操作
        opRtCaseNew = 1,
        opToBannerItem =2,
        opToWeb = 3,
        opRunApp = 4,
        opToMap = 5
    }

    public enum CESEnum_OrdType
    {
        eOrderByNone=0,eOrderByAsc,eOrderByDesc
    }

    public enum CESEnum_PicOrLink
    {
        none = 0, ePic = 1, eLink = 2
    }

    /// <summary>
    /// IsMd5 is 0 and the rest follow to IsSM3 = 3.
    /// </summary>
    public enum CESEnum_PwdType
    {
        IsMd5 = 0, IsMd5SM4, IsSM3SM4, IsSM3
    }    //5.3.6之前的版本md5+md5，5.3.6md5+SM4,20200105之后为SM3+SM4

    public enum CESEnum_ModemType
    {
        isGSM = 0, isCDMA
    }

    public enum CESEnum_RmdNoticeType
    {
        none = 0, news = 1, email = 2, sms = 3
    }
    public enum CESEnum_RtnTypeOnFpMatched
    {
        kRtnUserName = 0, kRtnUserLogin, kRtnConst
    }
    public enum CESEnum_RuleQryStopCondJudgeAt { AfterExec = 0, BeforeExec }


    public enum CESEnum_IMesop//消息操作 对应消息体的Esop
    {
        esopNone,
        esopLogin,
        esopLogout,
        esopSubmitWi,
        esopDelWi,
        esopSchChange,
        esopSesTerminate,
        esopServiceStop,
        esopSessionTimeout,
        esopTerminateIP,
        esopUntreadWi,
        esopRuleMessageApply,
        esopImMsg,
        esopFw
    }

    public enum CESEnum_IMmsgOp
    {
        todo = 1, autoCmd
    }
    public enum CESEnum_IMmsgType
    {
        msgGeneral = 0, msgEsop
    }

    public enum CESEnum_MbFirstPage { Work = 0, Todo }

    /// <summary>
    /// The starts are explicit and unordered, and ErrDBUtility and ErrDept share 1000. A name
    /// looked up from 1000 gives only one of them.
    /// </summary>
    public enum CESEnum_CustomErrStart
    {
        ErrDBUtility = 1000,
        ErrBO = 200,
        ErrBOTable = 10100,
        ErrBoSet = 10200,
        ErrBOList = 10400,
        ErrDept = 1000,//用户部门
        ErrUser = 1100,
        ErrRole = 1200,
        ErrHome = 55600,
        ErrRoleGroup = 55400,
        ErrRoleClass = 60100,

        ErrGlobalSafe = 3000,//权限设置
        ErrTmpSafe = 33300,
        ErrSession = 55500,
        ErrDataDomain = 4400,
        ErrAutoId = 1500,

        ErrRule = 6300,

        ErrRuleAgent = 37200,

        ErrStdDropdown = 38700,
        ErrStdList = 36000,
        ErrStdTree = 37100,
        ErrRuleQryFillManner = 35600,

        ErrWebApi = 85800,
        ErrStdFormControl = 86100,
        ErrNothing = 0,
    }
}
