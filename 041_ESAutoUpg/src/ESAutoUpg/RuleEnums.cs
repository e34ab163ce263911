namespace ESAutoUpg
{
    using System.ServiceProcess;
    using CLDBCommon;

    /// <summary>
    /// 逻辑块的数据类型
    /// </summary>
    public enum Enum_ExpDataType
    {
        /// <summary>
        /// Values are explicit integers, so they can be stored or exchanged as numbers; renumbering
        /// or reusing a value changes the meaning of anything already saved.
        /// </summary>
        esDTypeNone = 0,
        esDTypeNum = 1,
        esDTypeString = 2,
        esDTypeDate = 3,
        esDTypeLogic = 4,
        esDTypeVar = 5,
        esDTypePic = 6,
        esDTypeLink = 7,
        esDTypeNText = 8,
        esDTypeComplex = 9,
        esDTypeComplex_Char = 10,
        esDTypeFpTmp = 11,
        esDTypeBoolean = 12
    }

    /// <summary>
    /// Zero is normal, so a field whose state was never set is stored and output as usual.
    /// </summary>
    public enum Enum_FldValueState
    {
        /// <summary>
        /// 存储和输出都正常
        /// </summary>
        normal = 0,

        /// <summary>
        /// 输出{null}
        /// </summary>
        isNull = 1,

        /// <summary>
        /// 不计算公式值，直接输入原始文字
        /// </summary>
        plainText = 2
    }

    /// <summary>
    /// 封装函数指令对象的操作类型.对应gn_FuncOpType
    /// </summary>
    public enum Enum_FuncOpType
    {
        /// <summary>
        /// Zero is the default for a new or unassigned value, so unknown is what an uninitialised
        /// operation type reads as.
        /// </summary>
        unknown = 0,

        /// <summary>
        /// 数据填充
        /// </summary>
        fill = 1,

        /// <summary>
        /// 数据抽取
        /// </summary>
        dataQuery = 2,

        /// <summary>
        /// 数据标准抽取
        /// </summary>
        stdQry = 3
    }

    /// <summary>
    /// Code that converts a stored number to this type can get a value outside 1 to 11, since a C#
    /// enum accepts any integer of its underlying type; check with Enum.IsDefined where that
    /// matters.
    /// </summary>
    public enum Enum_ParamType
    {
        /// <summary>
        /// 当前文档所在ID.
        /// </summary>
        esParamRcId = 1,

        /// <summary>
        /// 当前文档所命名的文档任务名.
        /// </summary>
        esParamTaskName = 2,

        /// <summary>
        /// 当前日期
        /// </summary>
        esParamToday = 3,

        /// <summary>
        /// 当前时间.
        /// </summary>
        esParamNow = 4,

        /// <summary>
        /// 当前操作用户
        /// </summary>
        esParamUser = 5,

        /// <summary>
        /// 来自文档编辑器侧边栏的变量.
        /// </summary>
        esParamInputVar = 6,

        /// <summary>
        /// 正在工作的文档ID，由文档编辑器管理器传入.
        /// </summary>
        esParamRtfId = 7,

        /// <summary>
        /// 用户Id
        /// </summary>
        esParamUserId = 8,

        /// <summary>
        /// 工作应用
        /// </summary>
        esParamAppId = 9,

        /// <summary>
        /// Web Api请求体
        /// </summary>
        esParamWebApiBody = 10,

        /// <summary>
        /// Numbers 1 to 11 are explicit and none is 0, so default(Enum_ParamType) is not a named
        /// member and must not be taken as a valid parameter type.
        /// </summary>
        esParamProcParams = 11
    }

    /// <summary>
    /// 业务逻辑规则类型
    /// </summary>
    public enum Enum_RuleType
    {
        /// <summary>
        /// 查询规则
        /// </summary>
        eRuleQry = 0,

        /// <summary>
        /// 修改规则
        /// </summary>
        eRuleUpd = 1,

        /// <summary>
        /// 新建案提交规则
        /// </summary>
        eRuleNewCase = 2,

        /// <summary>
        /// 新建细目规则
        /// </summary>
        eRuleInsDetail = 3,

        /// <summary>
        /// 删除细目规则
        /// </summary>
        eRuleDelDetail = 4,

        /// <summary>
        ///     发送短信
        /// </summary>
        eRuleSms = 5,

        /// <summary>
        ///     发送邮件
        /// </summary>
        eRuleMail = 6,

        /// <summary>
        ///     删除案件
        /// </summary>
        eRuleDelCase = 7,

        /// <summary>
        ///     简易查询规则
        /// </summary>
        eRuleQrySimple = 8,

        /// <summary>
        ///     Cax查询规则——通过cax文档任务进行pdf填充
        /// </summary>
        eRuleCaxQry = 9,

        /// <summary>
        /// CAX背景打印
        /// </summary>
        eRuleCaxWriter = 10,

        /// <summary>
        /// 消息
        /// </summary>
        eRuleMessage = 11,

        /// <summary>
        /// 新建文档规则
        /// </summary>
        eRuleNewWord = 12,

        /// <summary>
        /// Web Api读取规则
        /// </summary>
        eRuleWebApiReader = 13,

        /// <summary>
        /// Web Api写入规则
        /// </summary>
        eRuleWebApiWriter = 14,

        /// <summary>
        /// 用户管理
        /// </summary>
        eRuleUser = 15,

        /// <summary>
        /// 存储过程查询
        /// </summary>
        eRuleProcedureQry = 16,

        /// <summary>
        /// 存储过程执行
        /// </summary>
        eRuleProcedureExec = 17,

        /// <summary>
        /// 触发器规则
        /// </summary>
        eRuleExecCon = 20,

        /// <summary>
        /// 数据流事项呈现条件
        /// </summary>
        eWiFlowCon = 21,

        /// <summary>
        /// 属性控制器
        /// </summary>
        eWiFldAclAdv = 22,

        /// <summary>
        /// 全局控制器
        /// </summary>
        eLockExp = 30
    }

    /// <summary>
    /// 存储对象的类型
    /// </summary>
    public enum Enum_SqlObjectType
    {
        /// <summary>
        /// Procedure
        /// </summary>
        P,

        /// <summary>
        /// function
        /// </summary>
        FN,

        /// <summary>
        /// Table Valued Function
        /// </summary>
        TF,

        /// <summary>
        /// inline table function.
        /// </summary>
        IF
    }

    /// <summary>
    /// Members start at 3 and run to 13 without gaps; default(Enum_TmpAcl) is 0, which names no
    /// permission, so an unset value matches none of these.
    /// </summary>
    public enum Enum_TmpAcl
    {
        /// <summary>
        /// Values are fixed numbers rather than positions, so inserting a member between others
        /// does not shift the permissions that follow.
        /// </summary>
        eAciC = 3,

        eAciU = 4,

        eAciD = 5,

        eAciR = 6,

        eAciPrt = 7,

        eAciSaveLocal = 8,

        eAciExport = 9,

        eAciW = 10,

        eAciOper = 11,

        eAciDgn = 12,

        eAciUnlock = 13
    }
}
