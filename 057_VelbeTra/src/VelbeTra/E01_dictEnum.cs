using System;

namespace VelbeTra
{
    /// <summary>
    /// SyncQueuesOp表的keyop
    /// </summary>
    public enum CESEnum_SyncQueueOp
    {
        /// <summary>
        /// 0添加
        /// </summary>
        Add = 0,

        /// <summary>
        /// 1更新
        /// </summary>
        Upd = 1,

        /// <summary>
        /// 2删除
        /// </summary>
        Del = 2,

        /// <summary>
        /// 3优先同步
        /// </summary>
        FstDo = 3,

        /// <summary>
        /// 4正在同步
        /// </summary>
        Do = 4,

        /// <summary>
        /// 6备份
        /// </summary>
        Bak = 6,

        /// <summary>
        /// 7同步失败，重新同步
        /// </summary>
        Undo = 7,

        /// <summary>
        /// 8删除处理中
        /// </summary>
        DelProc = 8,

        /// <summary>
        /// 9停止后续同步
        /// </summary>
        StopProc = 9,

        /// <summary>
        /// 10修复正在同步中的数据
        /// </summary>
        Repear = 10
    }

    /// <summary>
    /// 组织同步队列
    /// </summary>
    public enum CESEnum_SyncQueueType
    {
        /// <summary>
        /// 等待导入的队列
        /// </summary>
        WaitImport = 0,

        /// <summary>
        /// 等待导出的队列
        /// </summary>
        WaitExport = 1
    }

    /// <summary>
    /// 调度表的State
    /// </summary>
    public enum CESEnum_SyncScheState
    {
        /// <summary>
        /// 未导出
        /// </summary>
        Unexec = 0,

        /// <summary>
        /// 导出成功
        /// </summary>
        Succ = 1,

        /// <summary>
        /// 导出失败
        /// </summary>
        Fail = 2,

        /// <summary>
        /// 正在导出
        /// </summary>
        Doing = 3
    }

    public enum CESEnum_SyncRole
    {
        /// <summary>
        /// -1 here means all roles, while CESEnum_SyncDirection uses 0 for all. Do not carry the
        /// "all" value across from one enum to the other.
        /// </summary>
        All = -1,

        /// <summary>
        /// 发布端
        /// </summary>
        Publisher = 0,

        /// <summary>
        /// 订阅端
        /// </summary>
        Subscriber = 1
    }

    /// <summary>
    /// 数据镜像方向
    /// </summary>
    public enum CESEnum_SyncDirection
    {
        All = 0,

        /// <summary>
        /// 发布端到订阅端
        /// </summary>
        Main2Sub = 1,

        /// <summary>
        /// 订阅端到发布端
        /// </summary>
        Sub2Main = 2
    }

    /// <summary>
    /// 数据镜像操作类型
    /// </summary>
    public enum CESEnum_Syncop
    {
        /// <summary>
        /// 注册测试(验证签名和ip)
        /// </summary>
        esopRegist = 0,

        /// <summary>
        /// 修改地址
        /// </summary>
        esopChangeServerName = 1
    }

    /// <summary>
    /// 数据库系统字段
    /// </summary>
    public enum CESEnum_SysFld
    {
        /// <summary>
        /// 读取为int
        /// </summary>
        sysRcId = 0,

        /// <summary>
        /// 读取为string
        /// </summary>
        sysWiId = 1,

        /// <summary>
        /// 读取为string
        /// </summary>
        sysRn = 2,

        sysCn = 3,

        sysRc1 = 4,

        /// <summary>
        /// 读取为int
        /// </summary>
        sysChanged = 5,

        /// <summary>
        /// 读取为int
        /// </summary>
        sysRtId = 6,

        /// <summary>
        /// 读取为DateTime
        /// </summary>
        sysCreTime = 7
    }

    /// <summary>
    /// WebApi使用的系统字段
    /// </summary>
    public enum CESEnum_SysFld_WebApi
    {
        /// <summary>
        /// The WebApi numbering differs from CESEnum_SysFld, where sysRcId is 0 and here it is 1.
        /// Never cast a value between the two enums.
        /// </summary>
        sysUpdTime = 0,

        /// <summary>
        /// 唯一标识
        /// </summary>
        sysRcId = 1,

        /// <summary>
        /// 数据版本
        /// </summary>
        sysPRN = 2,

        /// <summary>
        /// 编辑状态(新建、删除、对象不变、属性变化)
        /// </summary>
        sysRn = 3
    }

    /// <summary>
    /// 数据库表中的标识字段
    /// </summary>
    public enum CESEnum_SysId
    {
        none = 0,

        SysIdDsId = 1,

        SysIdDeptId = 2,

        SysIdRoleId = 3,

        SysIdUserId = 4,

        SysIdTmpId = 5,

        SysIdDtId = 6,

        SysIdFldId = 7,

        SysIdRttId = 8,

        SysIdRtfId = 9,

        SysIdRuleId = 10,

        SysIdPid = 11,

        SysIdTId = 12,

        SysIdRouteId = 13,

        SysIdSesId = 14,

        SysIdLogId = 15,

        SysIdGroupId = 16,

        SysIdDataDomainId = 17,

        SysIdLinkId = 18,

        SysIdAgentSetId = 19,

        SysIdWebStyle = 20,

        SysIdNoticeTmpId = 21,

        SysIdAuthId = 22,

        SysIdStdId = 23,

        SysIdPiId = 24,

        SysIdWiId = 25,

        SysIdRcId = 26,

        SysIdAutoTaskId = 27,

        SysIdSmId = 28,

        SysIdSmCmdId = 29,

        SysIdEmailId = 30,

        SysIdDFId = 31,

        SysIdHandOverId = 32,

        SysIdPicNo = 33,

        SysIdLinkNo = 34,

        SysIdSchNo = 35,

        SysIdTmpClass = 36,

        SysIdNotice = 37,

        SysIdImId = 38,

        SysIdNFSServerId = 39,

        SysIdNFSFolderId = 40,

        SysIdNFSAuthId = 41,

        SysIdIdxId = 42,

        SysIdObjId = 43,

        SysIdDmRepoId = 44,

        SysIdDmDocId = 45,

        SysIdDmFileId = 46,

        SysIdDmBaseLineId = 47,

        SysIdDmFolderId = 48,

        SysIdMbFuncId = 49,

        SysIdStdClass = 50,

        SysIdViewClass = 51,

        SysIdRoleClassId = 52,

        SysIdWxApp = 53,

        SysIdMbListId = 54,

        SysIdMbListItemId = 55,

        SysIdMbScenarioId = 56,

        SysIdMbPageId = 57,

        SysIdMbRangeId = 58,

        SysIdMbRangeItemId = 59,

        SysIdDingApp = 60,

        SysIdWordParamId = 61,

        SysIdMbChartId = 62,

        SysIdMbChartItemId = 63,

        SysIdMbStyleId = 64,

        SysIdSignId = 65,

        SysIdMbThemeId = 66,

        SysIdCaxWriterClassId = 67,

        SysIdSyncId = 68,

        SysIdDistServerId = 69,

        SysIdSubServerId = 70,

        SysIdSsId = 71,

        SysIdQueueId = 72,

        SysIdFWNotify = 73,

        SysIdPrintLog = 74,

        SysIdTmpRmdId = 75,

        SysIdOpGroupId = 76,

        SysIdWebApi = 77,

        SysIdTmpHistoryId = 78,

        SysIdMenuId = 79,

        SysIdMenuRangeId = 80,

        SysIdResId = 81,

        SysIdMenuRangeGrpItemId = 82,

        SysIdMenuRangeKpiId = 83,

        SysIdMbKpi = 84,

        SysIdMbKpiItem = 85,

        SysIdMbInventoryId = 86,

        SysIdMbInventoryItemId = 87,

        SysIdMbInventoryItemAdvId = 88,

        SysIdUpdIdInTabShareDocUpdStack = 89,

        /// <summary>
        /// SysIdWxMp is 93 even though it is declared before 90–92. Values do not follow
        /// declaration order, so pick a new number by value, not by position.
        /// </summary>
        SysIdWxMp = 93,

        /// <summary>
        /// 微信自动回复规则
        /// </summary>
        SysIdWxReplyRule = 90,

        /// <summary>
        /// 微信自动回复规则回复填充
        /// </summary>
        SysIdWxReplyRuleFill = 91,

        /// <summary>
        /// 微信菜单模板管理
        /// </summary>
        SysIdWxMenu = 92,

        /// <summary>
        /// AI参数模板 
        /// </summary>
        SysIdAiModelParam = 94,

        /// <summary>
        /// Fs应用
        /// </summary>
        SysIdFsApp = 95,

        /// <summary>
        /// WebApiSetting
        /// </summary>
        SysIdWebApiSetting = 96
    }

    /// <summary>
    /// 标准类型
    /// </summary>
    public enum CESEnum_StdType
    {
        unknown = 0,

        stdSysvar = 1,

        stdAutoId = 2,

        stdDropdown = 3,

        stdTree = 4,

        stdList = 5,

        /// <summary>
        /// stdDynamic and stdQry share the value 6. A stored 6 cannot tell them apart, and ToString
        /// or a switch on 6 sees only one name.
        /// </summary>
        stdDynamic = 6,

        /// <summary>
        /// 指向一个subQuery
        /// </summary>
        stdQry = 6,

        /// <summary>
        /// 指向一个subQuery
        /// </summary>
        stdNotQry = 7,

        /// <summary>
        /// 用于处理二维条码扫描。二维条码类型的字段用来关联相应的标准,例如当二维条
        /// 码类型的字段的编号与某个标准的编号相同时,扫描完二维条码后,会把二维条码的
        /// 内容存储到标准把,而不是二维条码类型的字段中
        /// </summary>
        std2dBarcode = 8,

        /// <summary>
        /// 用于保存信息收集点的登记信息,例如某地安检人员使用我们的mobile
        /// OA系统查验二代身份证时,可以将登记结果保存到信息收集关联的标准中
        /// </summary>
        stdInfoCollection = 9,

        /// <summary>
        /// 用于处理从网上获取的签章数据
        /// </summary>
        stdSignature = 10,

        /// <summary>
        /// 用于处理OCR识别后的内容
        /// </summary>
        stdOCR = 11,

        ///<summary>
        /// 用于表单控件绑定
        /// </summary>
        stdFormControl = 12
    }

    /// <summary>
    /// 代引用、选择用、自引用标准关联的列的类型
    /// </summary>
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

        /// <summary>
        /// Value 9 is not used, so sfDropdownOrder is 10 rather than the next number in sequence.
        /// </summary>
        sfDropdownOrder = 10,

        /// <summary>
        /// 表单控件数据来源标准
        /// </summary>
        sfFormControl = 11,

        /// <summary>
        /// 表单控件数据来源标准编号
        /// </summary>
        sfFormControlOrder = 12
    }

    /// <summary>
    /// 列表型标准的条件匹配类型
    /// </summary>
    public enum CESEnum_StdListQryType
    {
        Like = 0,

        Equal = 1
    }

    /// <summary>
    /// 复选框、单选按钮等表单控件的类型
    /// </summary>
    public enum CESEnum_StdFormControlType
    {
        /// <summary>
        /// 复选框
        /// </summary>
        Checkbox = 0,

        /// <summary>
        /// 单选按钮
        /// </summary>
        Radiobox = 1
    }

    /// <summary>
    /// 用户登录信息
    /// </summary>
    public enum CESEnum_UserFilterType
    {
        /// <summary>
        /// 用户名登录
        /// </summary>
        userName = 0,

        /// <summary>
        /// 手机登录
        /// </summary>
        mobilePhone = 1,

        /// <summary>
        /// 邮箱登录
        /// </summary>
        email = 2,

        /// <summary>
        /// 用户登录名登录
        /// </summary>
        userLogin = 3,

        /// <summary>
        /// OpenId登录
        /// </summary>
        openId = 4
    }

    /// <summary>
    /// web端输出tab的样式
    /// </summary>
    public enum CESEnum_WebApiTabType
    {
        /// <summary>
        /// 简单
        /// </summary>
        Simple = 0,

        /// <summary>
        /// 对象数组
        /// </summary>
        ObjectArr = 1,

        /// <summary>
        /// 非对象数组
        /// </summary>
        NonObjectArr = 2
    }

    /// <summary>
    /// 用户类型
    /// </summary>
    public enum CESEnum_UserType
    {
        /// <summary>
        /// oa账号
        /// </summary>
        General = 0,

        /// <summary>
        /// 域账户
        /// </summary>
        DomainUser = 1,

        autoReg = 2,

        /// <summary>
        /// 单点登录时同步LDAP账户
        /// </summary>
        ldapUser = 3
    }

    /// <summary>
    /// 用户如遇到登录问题,错误类型
    /// </summary>
    public enum CESEnum_LoginErrResult
    {
        /// <summary>
        /// 无错误,登陆成功
        /// </summary>
        kLoginNoError = 0,

        /// <summary>
        /// 未知类型的错误
        /// </summary>
        kLoginError = 1,

        /// <summary>
        /// 版本低于允许的版本
        /// </summary>
        kLoginVersionLower = 2,

        /// <summary>
        /// 用户被锁定
        /// </summary>
        kLoginUserLocked = 3,

        /// <summary>
        /// 连接失败
        /// </summary>
        kLoginConn = 4,

        /// <summary>
        /// 需要指纹认证
        /// </summary>
        kLoginNeedFp = 5,

        /// <summary>
        /// 登陆名空白
        /// </summary>
        kLoginUsernameBlank = 6,

        /// <summary>
        /// 密码错误
        /// </summary>
        kLoginPwdError = 7,

        /// <summary>
        /// 密码过期
        /// </summary>
        kLoginPwdExpired = 8,

        /// <summary>
        /// 数据库版本错误
        /// </summary>
        kLoginDbVersionError = 9,

        /// <summary>
        /// 试用版授权程序充值未完成
        /// </summary>
        kLoginRdIsZero = 10,

        /// <summary>
        /// 用户不存在
        /// </summary>
        kLoginUserNotExists = 11,

        /// <summary>
        /// 用户已经在其它机器登陆中
        /// </summary>
        kLoginUserLoginedFromOtherIP = 12,

        /// <summary>
        /// ip不允许登录,是否该ip通过移动OA登录，如果是移动OA登录请检查相关配置是否配置权限 ,【注:会话连接或者门户连接时的ip不能通过限制】
        /// </summary>
        kLoginIpNotValid = 13,

        /// <summary>
        /// 账号不可用
        /// </summary>
        kLoginAcctCanNotUse = 14,

        /// <summary>
        /// 需要验证码
        /// </summary>
        kloginNeedVerCode = 15,

        /// <summary>
        /// 验证码错误
        /// </summary>
        kloginVerCodeErr = 16,

        /// <summary>
        /// 验证码过期
        /// </summary>
        kloginVerCodeExpireTime = 17,

        /// <summary>
        /// 用户连接强制指定需要使用TranId传递用户名和密码的加密后的数据(防止密码被HOOK和复制)
        /// </summary>
        kLoginNeedTransError = 18,

        kLoginLdapUserPwdNoEnc = 19,

        /// <summary>
        /// 密码类型不兼容SM3(MAC配置)
        /// </summary>
        kLoginPwdTypeIsNotSm3 = 20,

        /// <summary>
        /// MAC地址登陆校验错误
        /// </summary>
        kLoginMacNotValid = 21,

        /// <summary>
        /// 需要输入邮箱验证码
        /// </summary>
        kloginNeedEmailVerCode = 22,

        /// <summary>
        /// 邮箱验证码错误
        /// </summary>
        kloginEmailVerCodeErr = 23,

        /// <summary>
        /// 邮箱验证码过期
        /// </summary>
        kloginEmailVerCodeExpireTime = 24
    }

    /// <summary>
    /// 密码类型
    /// </summary>
    public enum CESEnum_PwdType
    {
        /// <summary>
        /// Stored password-type code. Changing a number would misread existing stored passwords.
        /// </summary>
        IsMd5 = 0,

        IsMd5SM4 = 1,

        IsSM3SM4 = 2,       // sm3,sm4,ns式加密

        IsSM3 = 3			// sm3式加密,使用新加密算法
    }

    /// <summary>
    /// ip通讯节点操作类型
    /// </summary>
    public enum CESEnum_NodeOpType
    {
        opNone = 0,           // no op, just display

        opRtCaseNew = 1,      // go to register a case

        opToBannerItem = 2,  // go to show a banner's item

        opToWeb = 3,         // go to a url

        opRunApp = 4,

        opToMap = 5
    }

    /// <summary>
    /// 手机菜单的类型（标准、极简）
    /// </summary>
    public enum CESEnum_MenuStyle
    {
        /// <summary>
        /// 标准
        /// </summary>
        standard = 0,

        /// <summary>
        /// 极简
        /// </summary>
        simplified = 1
    }

    /// <summary>
    /// 系统定时操作类型
    /// </summary>
    public enum CESEnum_SysOpInterval
    {
        eSysOpDelSession = 1,

        eSysOpSetLock = 2,

        eSysOpAutoSubmit = 3,

        eSysOpSendSms = 4,

        eSysOpSendMail = 5,

        eSysOpMakeNotice = 6,
    }

    /// <summary>
    /// 手机首页显示的内容
    /// </summary>
    public enum CESEnum_MbFirstPage
    {
        /// <summary>
        /// 显示工作list
        /// </summary>
        Work = 0,
        /// <summary>
        /// 显示代办list
        /// </summary>
        Todo = 1
    }

    /// <summary>
    /// 指纹匹配成功后返回的内容类型
    /// </summary>
    public enum CESEnum_RtnTypeOnFpMatched
    {
        kRtnUserName = 0,
        kRtnUserLogin = 1,
        kRtnConst = 2
    }

    /// <summary>
    /// DropDown标准,允许选择哪些用户的指纹
    /// </summary>
    public enum CESEnum_ScopeOfFpMatch
    {
        /// <summary>
        /// 仅当前的OA用户(认证成功后),即IndosourcePlot属性：QryString的第一列
        /// </summary>
        kUserOnThisSession = 0,
        /// <summary>
        /// 当前用户,以及能登录的用户,即IndosourcePlot属性:0(当前) + 有User登陆权限的(忽略有效期和授权类型(有Exclude))  合集
        /// </summary>
        kUsersCanLoginWithFp = 1,
        /// <summary>
        /// 当前用户,以及有访问(RW/Dgn)当前流程任务的用户, 即 IndosourcePlot属性:0(当前) + TodoUser  合集
        /// </summary>
        kUsersThisWiTodo = 2,
        /// <summary>
        /// 当前用户,以及能访问(RW/Dgn)当前工作流程的用户, 即 IndosourcePlot属性:0(当前) + 工作区(工作域指定) 合集
        /// </summary>
        kUsersInFldScope = 3
    }

    /// <summary>
    /// qry在后台运行时选择的条件
    /// </summary>
    public enum CESEnum_RuleQryStopCondJudgeAt
    {
        /// <summary>
        /// qry先执行,然后再运行StopCond
        /// </summary>
        AfterExec = 0,
        /// <summary>
        /// 先运行StopCond,为true的前提下,再执行
        /// </summary>
        BeforeExec = 1,
    }

    /// <summary>
    /// 标记消息的的来源
    /// </summary>
    public enum CESEnum_IMmsgType
    {
        /// <summary>
        /// 聊天消息
        /// </summary>
        msgGeneral = 0,

        /// <summary>
        /// OA系统推送消息
        /// </summary>
        msgEsop = 1
    }

    /// <summary>
    /// 特殊基础类型
    /// </summary>
    public enum CESEnum_SpecialBaseType
    {
        /// <summary>
        /// 整数
        /// </summary>
        num = 10,

        /// <summary>
        /// 自增编号
        /// </summary>
        autoId = 11,

        /// <summary>
        /// 字符串
        /// </summary>
        str = 20,

        /// <summary>
        /// 地址
        /// </summary>
        addr = 21,

        /// <summary>
        /// 位置
        /// </summary>
        location = 22,

        /// <summary>
        /// 一键办理的办件编号
        /// </summary>
        url = 23,

        /// <summary>
        /// 指纹
        /// </summary>
        fp = 24,

        /// <summary>
        /// 日期或时间
        /// </summary>
        dateortime = 30,

        /// <summary>
        /// 日期
        /// </summary>
        date = 31,

        /// <summary>
        /// 时间
        /// </summary>
        time = 32,

        /// <summary>
        /// 日期时间
        /// </summary>
        dateandtime = 33,

        /// <summary>
        /// 图片
        /// </summary>
        pic = 60,

        /// <summary>
        /// 二维码
        /// </summary>
        qrcode = 61,

        /// <summary>
        /// 签章
        /// </summary>
        signature = 65,

        /// <summary>
        /// OCR识别
        /// </summary>
        ocr = 66,

        /// <summary>
        /// 文件
        /// </summary>
        file = 70,

        /// <summary>
        /// Values are grouped by tens: 1x numeric, 2x text, 3x date and time, 6x image, 7x file.
        /// Add new members inside the matching group.
        /// </summary>
        files = 71
    }

    public enum CESEnum_IMesop
    {
        esopNone = 0,
        esopLogin = 1,
        esopLogout = 2,
        esopSubmitWi = 3,
        esopDelWi = 4,
        esopSchChange = 5,
        esopSesTerminate = 6,
        esopServiceStop = 7,
        esopSessionTimeout = 8,
        esopTerminateIP = 9,
        esopUntreadWi = 10,
        esopRuleMessageApply = 11,
        esopImMsg = 12,
        esopFw = 13
    }

    public enum CESEnum_IMmsgOp
    {
        todo = 1,
        autoCmd = 2
    }

    public enum CESEnum_IdPartType
    {
        FixText = 1,
        sysVar = 2,
        dateVar = 3,
        Num = 4,
        thisCaseVar = 5
    }

    public enum CESEnum_IdSysVar
    {
        DeptNo = 1,
        deptName = 2,
        DeptDispName = 3,
        DeptFullName = 4,
        OrgNo = 5,
        OrgName = 6,
        OrgDispName = 7,
        OrgFullName = 8,
        userName = 9,
        userLogin = 10
    }

    public enum CESEnum_ImQSendState
    {
        notSend = 0,
        succ = 1,
        err = 2
    }

    public enum CESEnum_ImQSourceType
    {
        none = -1,
        autoCmd = 0,
        ruleMessageApply = 1,
        wfBack = 2,
        wfTodo = 3,
        wfDeadLine = 4,
        afterImLogin = 5,
        afterImLogout = 6,
        onlineUsers = 7,
        imMsg = 8,
        /// <summary>
        /// Value 9 is skipped, so imAlreadyLogin is 10.
        /// </summary>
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
        caseFill = 20,
        regAudit = 21,
        smartRmd = 22,
        taskExecErr = 23
    }

    public enum CESEnum_ImQTarget
    {
        client = 0,
        app = 1,
        all = 2
    }

    public enum CESEnum_ImQTargetEnable
    {
        /// <summary>
        /// client, wx, ding and fs are distinct powers of two (1, 2, 4, 8), so OR-ing them gives
        /// distinct combinations, for example 3 = client + wx. all is 0 and none is -1.
        /// </summary>
        none = -1,
        all = 0,
        client = 1,
        wx = 2,
        ding = 4,
        fs = 8
    }

    public enum CESEnum_JoinType
    {
        autoJoin = 0,
        mergeJoin = 1,
        hashJoin = 2,
        loopJoin = 3
    }

    public enum CESEnum_KeyName
    {
        /// <summary>
        /// Several names share a value: esByNo, esbylogin and esByPattern are all 3, and esByAlias
        /// and esByRt are both 4. A switch over this enum cannot list both names of a pair, and
        /// parsing or printing a value yields only one name.
        /// </summary>
        esById = 1,
        esbyname = 2,
        esByNo = 3,
        esbylogin = 3,
        esByAlias = 4,
        esByRt = 4,
        esByPattern = 3,
        esByObjId = 5,
        esByDingUserId = 6,
        esByWxUserId = 7,
        esByWxMiniOpenId = 8,
        esByFsUserId = 9
    }

    public enum CESEnum_LineCap
    {
        None = 0,
        Rhombus = 1
    }

    public enum CESEnum_LocType
    {
        other = 0,
        address = 1,
        location = 2
    }

    public enum CESEnum_LogType
    {
        AutoTask = 0,
        UserOperation = 1,
        ErrorOccur = 2,
        Backup = 3
    }

    public enum CESEnum_ModemType
    {
        isGSM = 0,
        isCDMA = 1
    }

    public enum CESEnum_OrdType
    {
        eOrderByNone = 0,
        eOrderByAsc = 1,
        eOrderByDesc = 2
    }

    public enum CESEnum_PicOrLink
    {
        none = 0,
        ePic = 1,
        eLink = 2
    }

    public enum CESEnum_RmdNoticeType
    {
        none = 0,
        news = 1,
        email = 2,
        sms = 3
    }

    public enum CESEnum_ShowDoneWi
    {
        all = 0,
        none = 1,
        timescope = 2
    }

    public enum CESEnum_SmState
    {
        /// <summary>
        /// smAll is 0 and is used as a filter value, not as the state of a stored message.
        /// </summary>
        smAll = 0,
        smwait = 1,
        smSucc = 2,
        smFail = 3,
        smRecv = 4
    }

    public enum CESEnum_SmType
    {
        smWi = 1,
        smDm = 2,
        smQuery = 3,
        smQryRmd = 4,
        smVerify = 5
    }

    public enum CESEnum_SmsSenderType
    {
        isSmsModem = 0,
        isSmsHttpPlatform = 1
    }

    public enum CESEnum_StartType
    {
        stToRec = 0,
        stToMap = 1,
        stToModule = 2
    }

    public enum CESEnum_StatisticPos
    {
        BelowTable = 0,
        AboveTable = 1
    }

    public enum CESEnum_StatisticType
    {
        All = 0,
        Sum = 1,
        Average = 2
    }

    public enum CESEnum_TabStyle
    {
        unknown = 0,
        simple = 1,
        byRow = 2,
        byCol = 3,
        cross = 4
    }

    public enum CESEnum_TextAlign
    {
        alignLeft = 1,
        alignMiddle = 2,
        alignRight = 3
    }

    public enum CESEnum_TimeFmt
    {
        DateOrTime = 0,
        pureDate = 1,
        pureTime = 2,
        DateTime = 3
    }

    public enum CESEnum_TimeUnit
    {
        tuNone = 0,
        tuSecond = 1,
        tuMinute = 2,
        tuHour = 3,
        tuDay = 4,
        tuWeek = 5,
        tuMonth = 6,
        tuYear = 7,
        tuQuarter = 8,
        tuCustom = 9
    }

    public enum CESEnum_TmpWordNamingRule
    {
        none = -1,
        create = 0,
        reCreate = 1
    }

    public enum CESEnum_UserContentType
    {
        Default = 0,
        Map = 1,
        Todo = 2,
        qry = 3,
        Dashboard = 4
    }

    public enum CESEnum_UserRegState
    {
        none = 0,
        waiting = 1,
        passed = 2,
        rejected = 3
    }

    public enum CESEnum_ViewDefineType
    {
        Simple = 0,
        Union = 1,
        DirectSql = 2
    }

    public enum CESEnum_WaterMarkingUseFor
    {
        customPrint = 0,
        App = 1,
        Export = 2
    }

    public enum CESEnum_WaterMarkingUseType
    {
        noUse = 0,
        custom = 1,
        system = 2
    }

    public enum CESEnum_WorkSectionPromptUseType
    {
        noUse = 0,
        custom = 1,
        system = 2
    }

    public enum CESEnum_YmdStyle
    {
        none = 0,
        yymm = 1,
        yyyymm = 2,
        yymmdd = 3,
        yyyymmdd = 4,
        yy = 5,
        yyyy = 6,
        mmdd = 7
    }

    public enum CESEnum_dbFunc
    {
        dbfNone = 0,
        dbfSysDateTime = 1,
        dbfSysDate = 2
    }

    public enum CESEnum_fileFormatWord
    {
        docx = 0,
        docm = 1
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

    public enum CESEnum_objType
    {
        objUnknown = 0,
        objRt = 1,
        objQry = 2,
        objSmsQry = 3,
        objBanner = 4,
        objMap = 5,
        objWord = 6,
        /// <summary>
        /// Value 7 is not used, so objDashBoard is 8.
        /// </summary>
        objDashBoard = 8,
        objMbMenu = 9
    }

    public enum CESEnum_opType
    {
        opUnknown = 0,
        opOperator = 1,
        opDisplay = 2
    }

    public enum CESEnum_wftimeUnit
    {
        tuMinute = 0,
        tuHour = 1,
        tuDay = 2,
        tuWeek = 3,
        tuMonth = 4
    }

    public enum ENUM_EXPORT_FILETYPE
    {
        kXls = 0,
        kTxt = 1,
        kXlsx = 2
    }
}
