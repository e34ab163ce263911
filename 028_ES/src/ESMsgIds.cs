// Ids of error and log messages that the core raises through ResourceExternal.ErrMsg; the texts
// live in the core's string table (Resources.res.resx), keyed by these ids. Each enum has its own
// block of ids, apart from the ids that other code reads, so that no id has two meanings.

/// <summary>Message ids of property and object errors.</summary>
public enum Proper
{
    proDropIdxErr = 101,
    proIncorrUsr = 102,
    proInvalidObjRef = 103
}

/// <summary>Message ids of session errors.</summary>
public enum SesLog
{
    sesIdNotFnd = 111,
    sesQryUsr = 112
}

/// <summary>Message ids of login and connection errors.</summary>
public enum CESEnum_ErrUserDefine
{
    ErrClientVerForceOnly = 201,
    ErrClientVerTooLow = 202,
    ErrDbConnFail = 203,
    ErrDbVerHigherThanClnVer = 204,
    ErrDbVerLowerThanClnVer = 205,
    ErrLdapLoginFail = 206,
    ErrLdapLoginNamePropBlank = 207,
    ErrLdapNotEnable = 208,
    ErrLdapUserPwdNoEnc = 209,
    ErrLoginAcctLocked = 210,
    ErrLoginAddtionalParam = 211,
    ErrLoginCanNotUse = 212,
    ErrLoginDbConnFail = 213,
    ErrLoginDbNotExist = 214,
    ErrLoginEmailSendCode = 215,
    ErrLoginEmailSendSubject = 216,
    ErrLoginIpNotValid = 217,
    ErrLoginMobilePhoneBlank = 218,
    ErrLoginNameNotSame = 219,
    ErrLoginNotBindFp = 220,
    ErrLoginPwdErr = 221,
    ErrLoginUserTypeNotKnown = 222,
    ErrLoginUsernameBlank = 223,
    ErrLoginVerifyFp = 224,
    ErrSesCntExceedLimited = 225,
    ErrSysSettingNotExists = 226,
    ErrUserCanNotUse = 227,
    ErrUserLoginedFromOtherIP = 228,
    ErrUserPwdExpired = 229,
    kLoginNeedEmailVerCode = 230,
    kLoginNeedVerCode = 231
}

/// <summary>Message ids of rule-repository errors.</summary>
public enum CESEnum_ErrId
{
    ce15r05 = 121,
    ce15r06 = 122,
    ce15r07 = 123,
    ce15r08 = 124,
    csx0033 = 125,
    el24 = 126,
    ua13_11r01 = 127,
    ua13_12r01 = 128,
    ua13_13r01 = 129,
    ua13_14r01 = 130,
    ua13_15r01 = 131,
    ua13_16r01 = 132,
    ua13_18r01 = 133,
    ua13_19r01 = 134,
    ua13_20 = 135
}

/// <summary>Message ids of logged user actions.</summary>
public enum CESEnum_LogAction
{
    ua_13_11_RuleQryDelete = 141,
    ua_13_12_RuleDelCaseDelete = 142,
    ua_13_13_RuleNewCaseDelete = 143,
    ua_13_14_RuleUpdDelete = 144,
    ua_13_15_RuleDelDetailDelete = 145,
    ua_13_16_RuleInsDetailDelete = 146,
    ua_13_18_RuleInsDTDelete = 147,
    ua_13_18_RuleNewWordDelete = 148,
    ua_13_20_SetRuleAppOrder = 149,
    ua_15_4_WebApiWriterDelete = 150,
    ua_15_5_WebApiReaderDelete = 151,
    ua_15_6_ProcedureQryDelete = 152,
    ua_15_7_ProcedureDelete = 153
}

/// <summary>Message ids of rule-definition log entries.</summary>
public enum Enum_LogDesc
{
    ELOG_AddRuleDef = 161,
    ELOG_AddRuleDef_2 = 162,
    ELOG_DelRuleDef = 163,
    ELOG_DelRuleDef_2 = 164,
    ELOG_UptRuleDef = 165,
    ELOG_UptRuleDef_2 = 166
}

/// <summary>Message ids of document and class errors.</summary>
public enum Enum_ESErrNumber
{
    ClassHasChild = 171,
    Doc_CaxWriterClassDeleteSucc = 172,
    ProcDataError_DbFailed = 173
}

/// <summary>Message ids of template-class errors.</summary>
public enum ES_basicerrorno
{
    No_privilege_to_delete_tmpclass = 181,
    No_privilege_to_update_tmpclass = 182,
    Tmpclass_HasChilds = 183,
    Tmpclass_NoExist = 184
}

/// <summary>Kinds of logged changes.</summary>
public enum ES_LogActionType
{
    AddInfo = 191,
    DelItem = 192,
    OrderItems = 193,
    UpdInfo = 194
}

/// <summary>Error codes of the ERP link; NoErr is success.</summary>
public enum CGERPErrs
{
    NoErr = 0
}
