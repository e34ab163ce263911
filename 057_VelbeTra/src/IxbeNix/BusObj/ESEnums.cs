/*
 * Defines integer-backed enumerations for field prefixes, auto-commit kinds, data-encryption
 * trigger kinds, and the object and reference kinds of a data reference. Each member has an
 * explicit value.
 */
namespace IxbeNix.BusObj
{
    /// <summary>
    /// none is 0, which is also the value of an unset field of this type.
    /// </summary>
    public enum EnumFldPrefix
    {
        none = 0,
        tableName = 1,
        viewName = 2,
        tableAlias = 3,
    }

    /// <summary>
    /// None is -1, so default(Enum_AutoCommitType), which is zero, is DeadLine rather than None.
    /// </summary>
    public enum Enum_AutoCommitType
    {
        None = -1,
        DeadLine = 0,
        ByURule = 1,
        SenderIsSelf = 2,
        ByCond = 3,
    }

    public enum Enum_DataEncrypt_TriggerType
    {
        ByEncryptChange = 0,
        ByCaseSave = 1,
        ByEncrypt = 2,
        ByDecrypt = 3,
        ByUpdRule = 4,
    }

    /// <summary>
    /// Numbering starts at 1, so an uninitialized value of this type (0) matches no named member.
    /// </summary>
    public enum Enum_DataRef_ObjType
    {
        eObjIsDT = 1,
        eObjIsDF = 2,
        eObjIsRT = 3,
        eObjIsRF = 4,
    }

    /// <summary>
    /// Values run from 0 to 34 without gaps. Each value is set explicitly, so inserting a member
    /// anywhere leaves the existing numbers unchanged.
    /// </summary>
    public enum Enum_DataRef_RefType
    {
        eRefInNode = 0,
        eRefInLockExp = 1,
        eRefInStdFilter = 2,
        eRefInWfLinkExp = 3,
        eRefInNoticeExp = 4,
        eRefInFillStd = 5,
        eRefInView = 6,
        eRefInQry = 7,
        eRefInMultiFill = 8,
        eRefInRuleExp = 9,
        eRefInCmdQry = 10,
        eRefInCustomQry = 11,
        eRefInDelTask = 12,
        eRefInOpCond = 13,
        eRefInOpCondRtLink = 14,
        eRefInMap = 15,
        eRefInLockDeleteExp = 16,
        eRefInSummary = 17,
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
        eRefInAttchFld = 33,
        eRefInWfCommitByCondExp = 34,
    }
}
