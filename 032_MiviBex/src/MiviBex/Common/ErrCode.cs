namespace MiviBex.Common
{
    /// <summary>
    /// Status codes of RetInfo and of the session checks. The callers spell one code in several
    /// ways; each spelling is an alias of the same value. Numbered names keep their number.
    /// </summary>
    public enum ErrCode
    {
        ok200 = 200,
        Success = ok200,
        SUCCESS = ok200,
        OK = ok200,
        ok = ok200,
        successCode = ok200,
        ERR_SUCCESS = ok200,
        成功 = ok200,

        ConnectServerFail = 101,
        err103 = 103,
        err107 = 107,
        unAuth107 = err107,
        TokenInvalid = err107,
        WebSessionErr = err107,
        invalidUser108 = 108,
        invalidData117 = 117,
        invalidData118 = 118,
        err121 = 121,
        invalidData121 = err121,
        invalidData122 = 122,

        errCodeInfo = 130,
        errCodeNoPermission = 131,
        err_not_admin = 132,
        err_cur_user_not_authoried = 133,
        RecordPowerLimit = 134,
        LoginProblem = 135,
        VersionError = 136,
        errCodeUpgradeSQLite = 137,
        errCodeFailToSaveDataSource = 138,
        errCodeFailToDelDataSource = 139,
        err_table_name_db_exist = 140,
        err_check_name_db_exist = 141,
        ERR_NAME_ALREADY_HAS = 142,
        err_sys_table_cannt_delete = 143,
        ERR_TYPE_INCORRECT = 144,
        ERR_UPLOAD_FILE_TYPE = 145,
        ThemeFileError = 146,
        ID_Data_Not_Exist = 147,
        ERROR_NOTFOUNDRES = 404,
        err_other = 500,
        ERR_UNKNOWN = err_other,
        失败 = err_other,
    }
}
