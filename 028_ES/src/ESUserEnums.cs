// Codes of the user and login columns that the login and user repositories read and write
// (ES_User.AccState, ES_LoginLog.State, ES_UserRegInfo.RegState and the settings beside them).

/// <summary>ES_User.AccState as the login checks it (the numbers of CESEnum_UserState).</summary>
public enum CESEnum_UserAccState
{
    sLocked = 1,
    sNoUse = 2
}

/// <summary>ES_User.AccState as the user repository sets it; an account waiting for audit after registering.</summary>
public enum CESEnum_AccState
{
    normal = 0,
    disable = 2,
    waitAudit = 3
}

/// <summary>ES_LoginLog.State.</summary>
public enum CESEnum_LoginLogState
{
    sSucc = 0,
    sError = 1
}

/// <summary>A registration's audit state (the numbers of CESEnum_UserRegState).</summary>
public enum CESEnum_RegisterState
{
    audFaile = 3
}

/// <summary>Flag columns stored as 0/1.</summary>
public enum Enum_Logic
{
    yes = 1
}

/// <summary>CESType_LoginRule.PwdCycle: 0 keeps no password history.</summary>
public enum CESEnum_PwdCycle
{
    none = 0
}

/// <summary>cESSysSetting.SmsVerifyType: 0 sends no SMS code at login.</summary>
public enum CESEnum_SmsVerifyType
{
    none = 0
}

/// <summary>Error codes a login returns beside the message ids.</summary>
public enum CESEnum_ErrCode
{
    error = -1,
    SystemException = -2
}

/// <summary>Message ids of the user's restricting foreign keys (the delete they refuse names the records that
/// hold the user); apart from the ids that other code reads.</summary>
public static class ESEnum_BoNo
{
    public const int ES_User = 301;
    public const int ES_Session = 302;
}

/// <summary>The text template ESSmsSettingRepo.MakeSmsTxt builds: 0 is the verification-code message.</summary>
public enum CESEnum_SmTxtTempType
{
    smTypeIsVerify = 0
}
