// Ids of error and log messages that the core raises through ResourceExternal.ErrMsg; the texts
// live in the message resources, keyed by these ids.

/// <summary>Message ids of property and object errors.</summary>
public enum Proper
{
    proDropIdxErr = 1,
    proIncorrUsr = 2,
    proInvalidObjRef = 3
}

/// <summary>Message ids of session errors.</summary>
public enum SesLog
{
    sesIdNotFnd = 1,
    sesQryUsr = 2
}

/// <summary>Message ids of login and connection errors.</summary>
public enum CESEnum_ErrUserDefine
{
    ErrClientVerForceOnly = 1,
    ErrClientVerTooLow = 2,
    ErrDbConnFail = 3,
    ErrDbVerHigherThanClnVer = 4,
    ErrDbVerLowerThanClnVer = 5,
    ErrLdapLoginFail = 6,
    ErrLdapLoginNamePropBlank = 7,
    ErrLdapNotEnable = 8,
    ErrLdapUserPwdNoEnc = 9,
    ErrLoginAcctLocked = 10,
    ErrLoginAddtionalParam = 11,
    ErrLoginCanNotUse = 12,
    ErrLoginDbConnFail = 13,
    ErrLoginDbNotExist = 14,
    ErrLoginEmailSendCode = 15,
    ErrLoginEmailSendSubject = 16,
    ErrLoginIpNotValid = 17,
    ErrLoginMobilePhoneBlank = 18,
    ErrLoginNameNotSame = 19,
    ErrLoginNotBindFp = 20,
    ErrLoginPwdErr = 21,
    ErrLoginUserTypeNotKnown = 22,
    ErrLoginUsernameBlank = 23,
    ErrLoginVerifyFp = 24,
    ErrSesCntExceedLimited = 25,
    ErrSysSettingNotExists = 26,
    ErrUserCanNotUse = 27,
    ErrUserLoginedFromOtherIP = 28,
    ErrUserPwdExpired = 29,
    kLoginNeedEmailVerCode = 30,
    kLoginNeedVerCode = 31
}

/// <summary>Message ids of rule-repository errors.</summary>
public enum CESEnum_ErrId
{
    ce15r05 = 1,
    ce15r06 = 2,
    ce15r07 = 3,
    ce15r08 = 4,
    csx0033 = 5,
    el24 = 6,
    ua13_11r01 = 7,
    ua13_12r01 = 8,
    ua13_13r01 = 9,
    ua13_14r01 = 10,
    ua13_15r01 = 11,
    ua13_16r01 = 12,
    ua13_18r01 = 13,
    ua13_19r01 = 14,
    ua13_20 = 15
}

/// <summary>Message ids of logged user actions.</summary>
public enum CESEnum_LogAction
{
    ua_13_11_RuleQryDelete = 1,
    ua_13_12_RuleDelCaseDelete = 2,
    ua_13_13_RuleNewCaseDelete = 3,
    ua_13_14_RuleUpdDelete = 4,
    ua_13_15_RuleDelDetailDelete = 5,
    ua_13_16_RuleInsDetailDelete = 6,
    ua_13_18_RuleInsDTDelete = 7,
    ua_13_18_RuleNewWordDelete = 8,
    ua_13_20_SetRuleAppOrder = 9,
    ua_15_4_WebApiWriterDelete = 10,
    ua_15_5_WebApiReaderDelete = 11,
    ua_15_6_ProcedureQryDelete = 12,
    ua_15_7_ProcedureDelete = 13
}

/// <summary>Message ids of rule-definition log entries.</summary>
public enum Enum_LogDesc
{
    ELOG_AddRuleDef = 1,
    ELOG_AddRuleDef_2 = 2,
    ELOG_DelRuleDef = 3,
    ELOG_DelRuleDef_2 = 4,
    ELOG_UptRuleDef = 5,
    ELOG_UptRuleDef_2 = 6
}

/// <summary>Message ids of document and class errors.</summary>
public enum Enum_ESErrNumber
{
    ClassHasChild = 1,
    Doc_CaxWriterClassDeleteSucc = 2,
    ProcDataError_DbFailed = 3
}

/// <summary>Message ids of template-class errors.</summary>
public enum ES_basicerrorno
{
    No_privilege_to_delete_tmpclass = 1,
    No_privilege_to_update_tmpclass = 2,
    Tmpclass_HasChilds = 3,
    Tmpclass_NoExist = 4
}

/// <summary>Kinds of logged changes.</summary>
public enum ES_LogActionType
{
    AddInfo = 1,
    DelItem = 2,
    OrderItems = 3,
    UpdInfo = 4
}

/// <summary>Error codes of the ERP link; NoErr is success.</summary>
public enum CGERPErrs
{
    NoErr = 0
}
