using System;
using Microsoft.Win32;
using System.Xml.Serialization;
using System.Windows.Forms;
using System.Web;
using System.Net.Sockets;
using System.Net.NetworkInformation;
using System.ServiceProcess;
using Newtonsoft.Json;

namespace CLDBCommon
{
    public enum CESEnum_AppNo
    {
        AdminConsole = 0,

        ExcelClient = 1,

        Web = 2,

        WebUpload = 3,

        SysConsole = 4,

        Service = 5,

        MiviBex = 6,
        AppNo_SaCon = SysConsole,
        ES = ExcelClient,
        ES_AppNo_Web = Web,
        EsGv = MiviBex,
        Report = Web,
        netBI = MiviBex, // MiviBex.Web's spelling

        ObmeNix = Web, // the mobile web site
        ESWEB_GUOMI = Web, // the web client in its national-crypto variant (ObmeNix's EsConnHelper)
        AA = Service, // ESSvr3's spelling (the ES server's scheduler)
    }

    public enum CESEnum_CompOp
    {
        /// <summary>
        /// The values start at 1, so default(CESEnum_CompOp), which is 0, matches no operator.
        /// </summary>
        opEqual = 1,
        opNotEqual = 2,
        opGT = 3,
        opGE = 4,
        opLT = 5,
        opLE = 6,
        opBetween = 7,
        opLike = 8,
        opNotNull = 9,
        opNull = 10,
        opRepeat = 11,
        opCount = 12,
        opIn = 13,
        eq = opEqual, // SimpleQry's spelling (CESEnum_BinaryCompare)
    }

    //消息类型
    public enum CESEnum_IMesop
    {
        esopNone = 0,

        esopLogin = 1, //用户登录
        esopLogout = 2,
        esopSubmitWi = 3, //提交工作
        esopDelWi = 4, //删除工作
        esopSchChange = 5, //提交工作计划
        esopSesTerminate = 6, //会话中止
        esopServiceStop = 7, //服务停止
        esopSessionTimeout = 8, //会话登录超时
        esopTerminateIP = 9,
        esopUntreadWi = 10, //工作流复原
        esopRuleMessageApply = 11, //工作流内控消息 
        esopImMsg = 12, //内部即时消息转发
        esopFw = 13, //防误触创建主文档消息通知申请者
        Login = esopLogin,
        Schedule_change = esopSchChange,

        // The IM client's spellings (PELLEVIA): its login and logout, a client-to-client message the server
        // forwards (chat, files, contacts), and the bare keep-alive.
        loginrequest = esopLogin,
        Logout = esopLogout,
        ESqLogout = esopLogout,
        ESopProxytoc = esopImMsg,
        S_Form = esopImMsg,
        imesopIm = esopImMsg,
        AddContact = esopImMsg,
        ESqDelContact = esopImMsg,
        ContactToServer = esopImMsg,
        SimpleData = esopNone,
        /// <summary>A template deleted (frmDgn_TmpOpen tells the other clients).</summary>
        IMsgDelTmp = 14,
        // VeltaVia's facade: a message sent back, a work item sent, a state change
        EMesBackMsg = esopImMsg, eMesopSend = esopSubmitWi, eStatusChange = esopSchChange,
    }

    //枚举即时访问结果消息类型
    public enum CESEnum_ImQSourceType
    {
        none = -1,
        autoCmd = 0, //自动发送命令消息  

        ruleMessageApply = 1, //提交工作工作流控

        wfBack = 2, //退回后处理

        wfTodo = 3, //待办

        // The IM agent's spellings of a work-flow to-do (048 DBAgent, cImq).
        Flow = wfTodo,
        FlowTask = wfTodo,

        wfDeadLine = 4, //截止时间

        afterImLogin = 5, //登陆成功后

        afterImLogout = 6, //退出登陆后

        onlineUsers = 7, //在线联系人

        imMsg = 8, //即时消息

        /// <summary>
        /// The value 9 has no member, so a 9 received here has no name.
        /// </summary>
        imAlreadyLogin = 10,

        imLoginSucc = 11,

        imAddContact = 12,

        imRemoveContact = 13,

        imFileWillSend = 14, //发送文件消息(发送方)

        imFileAcceptRec = 15, //接收文件(发送方)

        imFileRefuseRec = 16, //拒绝接收文件(发送方)

        imFileSend = 17, //发送文件消息(接收方)

        imFileCancel = 18, //取消文件接收(接收方)

        imDisconnect = 19, //直连断开消息

        caseFill = 20, //案件进度填报后的查询规则

        regAudit = 21, //断点续传文件审核查询规则

        smartRmd = 22, //AI智能推荐

        taskExecErr = 23, //定时任务计划执行异常
        AppfuncMsg = autoCmd,
        TSMsg = taskExecErr,
        WflowMsg = wfTodo,

        // The IM client's spellings (PELLEVIA, both of its versions). The login answer:
        loginsucc = imLoginSucc, imQstIsImValid = imLoginSucc, Department = imLoginSucc, im_cli_team_upinfo_zone = imLoginSucc,
        loginfail = imAlreadyLogin, imQstNotValid = imAlreadyLogin, DepartMsg = imAlreadyLogin, im_cli_team_upinfo = imAlreadyLogin,
        // contacts coming and going:
        ESqmgOnline = afterImLogin, NewOnlineImUsers = afterImLogin, ESqmgAlive = onlineUsers, OnlineImUsers = onlineUsers,
        users = onlineUsers, ESqmgOffline = afterImLogout, OfflineImUsers = afterImLogout,
        ESqmgAddContact = imAddContact, NewContact = imAddContact, AddContact = imAddContact,
        ESqmgDelContact = imRemoveContact, DelContactUser = imRemoveContact,
        // chat and file transfer between two clients:
        ESqmgChat = imMsg, EImQSourceTypeC2C_Message = imMsg, cCoLoginAuth = imMsg, S_Text = imMsg, HelloTalkMsg = imMsg,
        EImQSourceTypeC2C_FileTransffer_Request = imFileWillSend, ESqmgFileTrans = imFileWillSend, S_FileReq = imFileWillSend,
        NotifyRequestSendfile = imFileWillSend,
        EImQSourceTypeC2C_FileTransffer_Request_OK = imFileAcceptRec, ESqmgFileTransAgree = imFileAcceptRec,
        S_FileRec = imFileAcceptRec, NotifyAcceptSendfile = imFileAcceptRec,
        EImQSourceTypeC2C_FileTransffer_Request_NO = imFileRefuseRec, ESqmgSendFilesToListAgree = imFileRefuseRec,
        EImQSourceTypeC2C_FileTransffer = imFileSend, ESqmgSendFilesToList = imFileSend, S_File = imFileSend,
        NotifyReceiverReadyfile = imFileSend,
        EImQSourceTypeC2C_FileTransffer_Cancel = imFileCancel, S_FileCancel = imFileCancel, NotifyCancelSendfile = imFileCancel,
        S_FileCut = imDisconnect, NotifyUnknownReceiverfile = imDisconnect,
        // work items on the reminder:
        pddb = wfTodo, pddb_check = wfBack, pddb_delegate = wfDeadLine,
        // notices no other part sends:
        ESqmgAnnounce = 31, cAnounce = 32, ESqmgFileServerChangeAgreeNotifyFromServer = 33,
        ESqsFileServerChangeAgreeAgreeResultServerToClient = 34, ESqmqFileServerChangeNotifyAgreeServerToOther = 35,
        ESqmgRecallMsgFromServer = 36, ESqmgRecallMsgResultFromServer = 37, ESqmgUpdateContactGroupFromServer = 38,
        email = 39, email_reminder = 40, email_undo = 41, groups = 42,
    }

    //登陆校验的错误反馈消息
    public enum CESEnum_LoginErrResult
    {
        //0	客户端可以继续登录
        //大于0	登录错误，需要提示
        kLoginNoError = 0, //登陆成功
        kLoginError = 1, //不可预料的错误(未处理的登陆错误)
        /// <summary>
        /// From here on the values are implicit and count up from kLoginError = 1, so
        /// kLoginPwdError is 7 and kloginEmailVerCodeExpireTime is 24. Inserting a member in the
        /// middle renumbers every member after it, so new results go at the end.
        /// </summary>
        kLoginVersionLower, //人事管理的版本不匹配、过低 必须升级后才能继续登陆 
        kLoginUserLocked, //用户已锁定，不允许登陆
        kLoginConn, // 连接客户端到服务器出错
        kLoginNeedFp, // 需要输入密码来解锁
        kLoginUsernameBlank, //没有输入用户名，需要用户输入处理
        kLoginPwdError, //密码错误,
        kLoginPwdExpired, //密码过期，要求重新输入密码
        kLoginDbVersionError, //数据库版本和当前客户端不符
        kLoginRdIsZero, //数据库为空，需要导入数据
        kLoginUserNotExists, //用户不存在
        kLoginUserLoginedFromOtherIP, //用户已从其它IP登陆
        kLoginIpNotValid, //IP限制
        kLoginAcctCanNotUse,//账号已被停用
        kloginNeedVerCode, //需要验证码
        kloginVerCodeErr,//验证码错误 
        kloginVerCodeExpireTime,//验证码已过期
        kLoginNeedTransError, //非传输加密状态
        kLoginLdapUserPwdNoEnc, //ldap用户密码不能加密
        kLoginPwdTypeIsNotSm3, //密码类型不是SM3
        kLoginMacNotValid, //MAC限制
        kloginNeedEmailVerCode, //需要邮箱验证码
        kloginEmailVerCodeErr,//邮箱验证码错误 
        kloginEmailVerCodeExpireTime,//邮箱验证码已过期
        ELR_NeedCheckSmsCode = kloginNeedVerCode,
        ELR_NeedInputSmsCode = kloginNeedVerCode,
        ELR_NeedMatchFp = kLoginNeedFp,
        ELR_SmsCodeInvalid = kloginVerCodeErr,
        successLogin = kLoginNoError,
        verCodeErr = kloginVerCodeErr,
        verCodeOverdue = kloginVerCodeExpireTime,
        // The results MiviBex.Web tells apart, under its spellings.
        exceedLimit, exceedLimitWithPwdErr, notBindPhone, notInAllowTime, errPhoneMacthed, notSetEmail,
        errorIpAddr = kLoginIpNotValid, verCodeNotEqual = kloginVerCodeErr,
        // ObmeNix's spellings.
        LOGIN_OK = kLoginNoError, NoError = kLoginNoError, NeedPhoneVerify = kloginNeedVerCode, l_errExpired = kLoginPwdExpired,
    }

    //登陆方式
    public enum CESEnum_LoginType
    {
        /// <summary>
        /// logUnknow is -1, so the default value 0 of this enum is logPC.
        /// </summary>
        logUnknow = -1,

        logPC = 0, //PC端 rd：即时端
        logESWeb = 1, //ESWeb端 登录、任务明细：选取人员界面、微信

        logIESWeb = 2, //IESWeb端

        logWx = 3, //微信端登陆
        logIOS = 4, //ios登陆
        logAndroid = 5, //android登陆

        logWxMp = 6, //微信端公众号登陆,与微信端登陆要区分开

        logDing = 7, //钉钉端登陆

        logWxMini = 8, //微信端小程序登陆

        logESBI = 9, //ES报表
        logWpsJsCln = 10, //wps的JS客户端登录

        logFs = 11,
        ES_LoginType_LoginName = logESWeb,
        LT_LocalAcct = logPC,
        Local = logPC,
        Log = logESWeb,
        LoginType_WebSite = logESWeb,
        cAccess = logUnknow,
        cESOne = logUnknow,
        cESRemote = logUnknow,
        cMqFreeRefresh = logUnknow,
        cOneLevelAuth = logUnknow,
        cSQL = logUnknow,
        eLtBuyer = logUnknow,
        esLgnTpMobi = logIESWeb,
        esLgnTpMobiOnly = logIESWeb,
        esLgnTpWeixin = logWx,
        esWeb = logESWeb,
        ltGuest = logUnknow,
        rmbStringLogin = logESWeb,
        t_Doc = logUnknow,
        t_Form = logUnknow,
        t_FormTemplate = logUnknow,
        web = logESWeb,
        net = logESBI, // MiviBex.Web's spelling

        // ObmeNix's spellings: the mobile portal on any device, the web, WeChat and DingTalk.
        FOR_GENERAL = logIESWeb, FOR_PDA = logIESWeb, FOR_PAD = logIESWeb, FOR_PHONE = logIESWeb, mobile = logIESWeb,
        iPortalWeb = logIESWeb, iPortalWebAndriod = logAndroid, iPortalWebApple = logIOS, IESMonitor = logIESWeb,
        NORMAL_WEB = logESWeb, PlatformWeb = logESWeb, Wechat = logWx, WxMiniProgram = logWxMini,
        FOR_DINGMINI = logDing, DingTalk = logDing,
    }

    public enum CESEnum_SpecialBaseType : int
    {
        /// <summary>
        /// Each kind's values share a tens digit: 1x are numbers, 2x text, 3x date and time, 6x
        /// images and 7x files.
        /// </summary>
        num = 10,
        autoId = 11,
        str = 20,
        addr = 21,
        location = 22, //位置
        url = 23,
        fp = 24,
        dateortime = 30,
        date = 31,
        time = 32,
        dateandtime = 33,
        pic = 60,
        qrcode = 61, //二维码
        signature = 65, //手写签名
        ocr = 66, //OCR
        file = 70,
        files = 71,
        ESSBT_Link = url,
        ESSBT_None = num,
        ES_CASE_Link = url,
        address = addr, img = pic, twoDBarcode = qrcode, multifile = files, IdCard = ocr, // ObmeNix's spellings
        NotSpecial = ESSBT_None, // ObmeNix's spelling
        // Another version's special types (an ID card, a knife, a video, booleans and selections), which this version
        // stores for no field.
        ciknife = 101, BVideo = 102, cst_TrueFalse = 103, cst_YesNo = 104, cst_Select = 105, cst_MbNo = 106, cst_FreeSelect = 107, cst_FreeNo = 108,
        E_SBLOB = files, // the case book's several files in one field
    }

    //基表内部变量操作，表明该变量应该根据什么进行解释
    public enum CESEnum_StdFldOp
    {
        sfUnknown = 0,
        sfDropdown = 1,
        sfTreeGrade = 2,
        sfTreeId = 3,
        sfTreeK = 4,
        sfTreeFk = 5,
        sfTreeDisp = 6,
        sfTreeRtn = 7,
        sfList = 8,

        sfDropdownOrder = 10,
        sfFormControl = 11, //自定义表单
        sfFormControlOrder = 12, //自定义表单
    }

    public enum CESEnum_StdType
    {
        unknown = 0,
        None = unknown,
        stdSysvar = 1,
        stdAutoId = 2,
        stdDropdown = 3,
        stdTree = 4,
        stdList = 5,
        stdDynamic = 6,
        /// <summary>
        /// stdQry shares the value 6 with stdDynamic, so a stored 6 cannot tell them apart, and
        /// converting it back to a name may yield either one.
        /// </summary>
        stdQry = 6,
        stdNotQry = 7,

        std2dBarcode = 8, //二维码扫描

        stdInfoCollection = 9, //信息采集

        stdSignature = 10, //手写签名
        stdOCR = 11, //OCR
        stdFormControl = 12, //自定义表单
        Barcode = std2dBarcode,
        t2dBarcode = std2dBarcode,
        tInfoCollectionItem = stdInfoCollection,
        CodeNameStd = stdDropdown,
        Cs_StdFromField = stdDynamic,
        Cs_StdFromList = stdList,
        Dropdown = stdDropdown,
        DynamicStd = stdDynamic,
        Fill = stdList,
        General = unknown,
        Mul = stdList,
        Std = stdDropdown,
        Tree = stdTree,
        autoNo = stdAutoId,
        dynamicTree = stdTree,
        listFill = stdList,
        localTab = stdList,
        lookup = stdQry,
        t_Sign = stdSignature,
        // VeltaVia's facade: every type (no type filter), and the kinds of pop-up a field's standard opens.
        AllStdType = unknown,
        EnumTree = stdTree, EnumList = stdList, EnumInfo = stdInfoCollection, EnumSign = stdSignature, Sign = stdSignature,
        // VeltaVia's dictionary and field-standard dialogs' names
        StdType_List = stdList, StdType_Enum = stdDropdown, StdType_2DBarcode = std2dBarcode, StdType_InfoCollection = stdInfoCollection, StdType_Signature = stdSignature, StdType_SeriaNumber = stdAutoId, EsActSignatureStd = stdSignature, EsAutoIdStd = stdAutoId, EsIdStd = stdAutoId, EsCardRdrStd = stdInfoCollection, EsDropDownStd = stdDropdown, EsListStd = stdList, EsUseTypeStd = std2dBarcode, cesCodeStd = stdDropdown, cesTreeStd = stdTree, cesListStd = stdList, cesSignature = stdSignature, cesInfoCollection = stdInfoCollection, cesUnknown = unknown, cCEUnknown = unknown, Undefined = unknown, AutoId = stdAutoId, cstSTTree = stdTree, enumAutoIdGen = stdAutoId,
        // the dropdown standard's dialog (frmAdm_StdDropdown) picks a class of its own type
        Std_ValSet = stdDropdown,
        // ObmeNix's spellings (CESEnum_StdFldType, CESEnum_EsSpecFormFld).
        SystemVar = stdSysvar, dropdown = stdDropdown, tree = stdTree, list = stdList,
        // The field standard and table dialogs' names (frmDgn_FldStds, frmDgn_Table_1): the barcode page's standard, the
        // dropdown with its missing-item option, the dynamic (conditioned) standards' grid, the system variable's plain
        // text that may refresh, the card reader's bound fields, an auto id and a multi-select list.
        cesWebMapStd = std2dBarcode, cesMultiStd = stdDropdown, StdType_YesNo = stdDropdown, cesDataGridStd = stdDynamic,
        StdType_OpCond = stdDynamic, EsSelValWithCascade = stdDynamic, EsTextStd = stdSysvar, cesMemoStd = stdSysvar,
        enumStdDateTimeCollect = stdInfoCollection, CardSeq = stdAutoId, DelMultRows = stdList,
        /// <summary>The fields an auto id may bind to (frmDgn_FldStds' id-binding list): a list kind, no standard.</summary>
        enumIDBindFld = 13,
        // The case book's (XlCaseBook, CveltaVia) names: system variables (creator, reviser, check-in number, user-defined),
        // trees, lists, the dynamic member standards, signatures and seals, the form control; and a date standard.
        eCreator = stdSysvar, eReviser = stdSysvar, eCheckinNum = stdSysvar, stdUserDefine = stdSysvar, E_STD_updateTs = stdSysvar,
        E_STD_Tree = stdTree, E_STD_TreeView = stdTree, E_STD_TreeView2 = stdTree, E_STD_member = stdList,
        E_STD_member_AccordBm = stdDynamic, E_STD_filter_AccordBm = stdDynamic,
        E_STD_Signature = stdSignature, Stamp = stdSignature, stdChapter = stdSignature, ES_FormControl = stdFormControl,
        DateType = 14, E_STD_date = DateType,
        xdbSign = stdSignature, escasepictype_2ddecode = std2dBarcode,
        xdbExcel = 15, // a picture standard whose pictures are compressed before they are shown
    }

    //时间单位
    public enum CESEnum_TimeUnit
    {
        tuNone = 0,
        tuSecond = 1, //秒
        tuMinute = 2, //分
        tuHour = 3, //时
        tuDay = 4, //天
        tuWeek = 5, //周
        tuMonth = 6, //月
        tuYear = 7, //年
        /// <summary>
        /// The values do not follow unit size, because tuQuarter (8) comes after tuYear (7), so
        /// ordering by value does not order by length.
        /// </summary>
        tuQuarter = 8, //季度
        Minutes = tuMinute, // the case book's timed queries
        tuCustom = 9, //自定义
        Day = tuDay,
        ESSCHE_CYCLE4 = tuDay,
        ESSCHE_CYCLE5 = tuWeek,
        ESSCHE_CYCLE6 = tuMonth,
        Month = tuMonth,
        Week = tuWeek,
        Year = tuYear,
        min = tuMinute,
        minute = tuMinute,
        // VeltaVia's dialogs
        Hour = tuHour, TimeUnit_Hour = tuHour, TimeUnit_Min = tuMinute,
        // VeltaVia's case book: a timed save's or query's interval in minutes
        eut_Minute = tuMinute,
}

    public enum CESEnum_UserContentType
    {
        Default = 0,
        Map = 1,
        Todo = 2,
        qry = 3,
        Dashboard = 4,
    }

    public enum CESEnum_objType
    {
        objUnknown = 0,
        objRt = 1,
        objQry = 2,
        objSmsQry = 3,
        objBanner = 4,
        objMap = 5,
        objWord = 6,
        objDashBoard = 8,
        objMbMenu = 9,
        BIDashBoard = objDashBoard,
        esCustomReport = objQry,
        /// <summary>The rule dialogs' objects: a template's data table, a multi-row change, a drawing file, a setting.</summary>
        EES_DataTable = objRt,
        EES_MultiModify = 10,
        eCaxFile = 11,
        eConfig = 12,
    }

    public enum CESEnum_CustomErrStart
    {
        /// <summary>
        /// ErrDBUtility and ErrDept both start at 1000, and ErrBO at 200 sits below them, so the
        /// order of these bases does not follow declaration order.
        /// </summary>
        ErrDBUtility = 1000,
        ErrBO = 200,

        ErrBOTable = 10100, //BOTable
        ErrBoSet = 10200,
        ErrBOList = 10400,
        ErrDept = 1000, //Department管理异常
        ErrUser = 1100, //User管理异常
        ErrRole = 1200, //Role管理异常

        ErrHome = 55600, //CHome
        ErrRoleGroup = 55400, //CRoleGroup
        ErrRoleClass = 60100, //CRoleclass
        ErrGlobalSafe = 3000, //CGlobalSafe 
        ErrTmpSafe = 33300, //CTempSafe
        ErrSession = 55500, //CSession
        ErrDataDomain = 4400, //CDataDomainDef
        ErrAutoId = 1500, //AutoId
        ErrRule = 6300,
        ErrRuleAgent = 37200, //CAgentList

        ErrStdDropdown = 38700,
        ErrStdList = 36000,
        ErrStdTree = 37100,
        ErrRuleQryFillManner = 35600,

        ErrWebApi = 85800, //webapi接口
        ErrStdFormControl = 86100, //自定义表单

        ErrNothing = 0,
    }

    //发送登录信息到服务器过程中产生的数据
    [System.Serializable]
    public struct CESTypeConnState_ClientInfo
    {
        /// <summary>
        /// The struct is serializable and its fields are public, so renaming or retyping a field
        /// changes what the receiving side reads. Unset strings are null and unset numbers are 0.
        /// </summary>
        public string computerName;
        public string ip;
        public string caxAvailable;
        public int edition; //ESVersion.Edition
        public string version;
        public int regState; //注册状态
        public int rd; //即时访问申请ID
        public int wxAgentId; //微信端绑定的电脑客户端的代办id
        public long dingAgentId; //钉钉端绑定的电脑客户端的代办id
        public bool loginFromApp; //是否从微信/钉钉中登陆
        public string appServer; //应用中打开时的服务端地址
        public string wxMpAppId; //微信应用中打开时的微信公众号的appId

        //轻应用支持
        public string fsAppId;
    }

    //服务器与客户端交互数据时用于报告User信息
    [Serializable]
    public struct CESTypeConnState_LoginInfo
    {
        /// <summary>
        /// The struct is serializable and its fields are public, so renaming or retyping a field
        /// changes what the receiving side reads. A default instance has loginOk false and every
        /// flag false.
        /// </summary>
        public int appId;
        public int appNo;
        public string sesId;

        public int userId;
        public string userName;
        public string userLogin;

        public bool isAdmin;
        public bool isDeptAdmin;
        public bool isProcessAdmin;
        public bool isAuthAdmin;
        public bool isDesigner;
        public bool isNoticeAdmin; //通知公告权限
        public bool isLogAdmin;
        public bool isNfsAdmin; //管理员级别的轻应用管理员
        public bool isDeptNfsAdmin; //部门级别的轻应用管理员
        public bool isAIUser; //是否ai用户

        public string chargeDeptId;
        public string workDir;

        public int agentId; //代办人Id
        public string agentLogin; //代办人登陆名 空则是本人
        public string agentName; //代办人名称

        public bool workAsAgent; //是否代办身份工作
        public bool loginOk; //是否登陆成功

        public string appName; //登陆时用于上下线通知的应用名称
        public string openId; //登陆时用于上下线通知的用户openId
        /// <summary>
        /// In a default-constructed struct this field is 0, which is logPC, not logUnknow.
        /// </summary>
        public CLDBCommon.CESEnum_LoginType loginType; //登陆时用于上下线通知的登陆类型
        public int feature; //登陆单项功能
        public string featureName; //登陆单项功能名称
        public int RegState; //客户端注册状态
        public string authToken; //消息通信令牌
        /// <summary>
        /// Until it is set, this field is DateTime.MinValue.
        /// </summary>
        public DateTime authTokenExpire; //消息通信令牌失效时间

        public int userLinkId; //人事登陆关联

        /// <summary>The user's department and name as the file server's rights name them; the name of the department
        /// in charge (set by no login here).</summary>
        public string deptName;
        public string chargeUserName;
        public string chargeDeptName;
    }
}
