// Names of the tables, views and columns that the core's repositories read and write.

/// <summary>Table and column names of the rule tables.</summary>
public static class ESDBNames
{
    public const string Fld_AutoCommit = "AutoCommit";
    public const string Fld_BaseType = "BaseType";
    public const string Fld_DistinctFromSelf = "DistinctFromSelf";
    public const string Fld_DtName = "DtName";
    public const string Fld_Expr = "Expr";
    public const string Fld_FillerRtfId = "FillerRtfId";
    public const string Fld_FillerType = "FillerType";
    public const string Fld_FldName = "FldName";
    public const string Fld_IfIndex = "IfIndex";
    public const string Fld_IfQuickOpen = "IfQuickOpen";
    public const string Fld_IsDistinct = "IsDistinct";
    public const string Fld_Op = "Op";
    public const string Fld_RtId = "RtId";
    public const string Fld_RtIdDest = "RtIdDest";
    public const string Fld_RtNameDest = "RtNameDest";
    public const string Fld_RtfId = "RtfId";
    public const string Fld_RtfIdDest = "RtfIdDest";
    public const string Fld_RtfNo = "RtfNo";
    public const string Fld_RttId = "RttId";
    public const string Fld_RuleId = "RuleId";
    public const string Fld_RuleName = "RuleName";
    public const string Fld_RuleType = "RuleType";
    public const string Fld_Style = "Style";
    public const string Fld_UpdTime = "UpdTime";
    public const string Table_RuleNewCase = "ES_RuleNewCase";
    public const string Table_URuleFillRt = "ES_URuleFillRt";
}

/// <summary>Column names of the rule tables, and the rule-delete detail table.</summary>
public static class ESCst
{
    public const string cst_FldName_AppHide = "AppHide";
    public const string cst_FldName_AppMenu = "AppMenu";
    public const string cst_FldName_AppOrder = "AppOrder";
    public const string cst_FldName_AppVBA = "AppVBA";
    public const string cst_FldName_DBType = "DBType";
    public const string cst_FldName_ExecCond = "ExecCond";
    public const string cst_FldName_FilterCond = "FilterCond";
    public const string cst_FldName_Op = "Op";
    public const string cst_FldName_ReSave = "ReSave";
    public const string cst_FldName_RtId = "RtId";
    public const string cst_FldName_RuleId = "RuleId";
    public const string cst_FldName_RuleName = "RuleName";
    public const string cst_FldName_RuleRemark = "RuleRemark";
    public const string cst_FldName_RuleType = "RuleType";
    public const string cst_FldName_UpdTime = "UpdTime";
    public const string cst_FldName_UpdTmpCase = "UpdTmpCase";
    public const string cst_FldName_UpdWfHisData = "UpdWfHisData";
    public const string cst_FldName_UseIsNull = "UseIsNull";
    public const string cst_SysTab_RuleDelDetail = "ES_RuleDelDetail";
}

/// <summary>Names of system tables and views, and of the system database.</summary>
public static class CESDefine
{
    public const string ESSystem = "ESSystem";
    public const string ES_WiTodo = "ES_WiTodo";
    public const string ES_v_BoAclUser_0 = "ES_v_BoAclUser_0";
    public const string ES_v_UserMgr = "ES_v_UserMgr";
    public const string ES_v_UserRole = "ES_v_UserRole";
    public const string ES_v_UserRs = "ES_v_UserRs";
}

/// <summary>Sub tables of the template-field repository; ToString() gives the table name.</summary>
public enum Enum_BOTableNames
{
    ES_InfoCollectionPart,
    ES_OCRParts,
    ES_RTF_IDBIND,
    ES_RTF_STD,
    ES_RtfLink,
    ES_Rtf_PropBind,
    ES_SignFld,
    ES_v_RtfMatchOnSameFld,
}

/// <summary>Tables and views of the rule repositories (cRuleBaseRepo).</summary>
public static class ESRuleTableNames
{
    public const string sTABLE_v_AllUpdRules = "ES_v_AllUpdRules";
    public const string sTABLE_v_RuleUpd_AutoCommit = "ES_v_RuleUpd_AutoCommit";
    public const string sTABLE_v_RuleUpd_RtIdDest = "ES_v_RuleUpd_RtIdDest";
    public const string sTABLE_WftRules = "ES_WftRules";
    public const string sTABLE_v_WftRules = "ES_v_WftRules";
    public const string sTABLE_RuleRel_Dt = "ES_RuleRel_Dt";
    public const string sTABLE_RuleRel_DtFld = "ES_RuleRel_DtFld";
    public const string sTABLE_RuleRel_Rtts = "ES_RuleRel_Rtts";
    public const string sTABLE_RuleRel_Rtfs = "ES_RuleRel_Rtfs";
    public const string sTABLE_RuleQry = "ES_RuleQry";
    public const string sTABLE_RuleFill = "ES_RuleFill";
    public const string sTABLE_RuleUpd = "ES_RuleUpd";
    public const string sTABLE_URuleFill = "ES_URuleFill";
    public const string sTABLE_RuleDelCase = "ES_RuleDelCase";
    public const string sTABLE_RuleNewCase = "ES_RuleNewCase";
    public const string sTABLE_RuleDelDetail = "ES_RuleDelDetail";
    public const string sTABLE_RuleInsDetail = "ES_RuleInsDetail";
    public const string sTABLE_RuleInsDT = "ES_RuleInsDT";
    public const string sTABLE_URuleFillRt = "ES_URuleFillRt";
    public const string sTABLE_RuleNewWord = "ES_RuleNewWord";
    public const string sTABLE_RuleProcedure = "ES_RuleProcedure";
    public const string sTABLE_RuleProcedureParam = "ES_RuleProcedureParam";
    public const string sTABLE_v_RuleUpd_CalcState = "ES_v_RuleUpd_CalcState";
    public const string sTABLE_v_URuleFillDataEncrypt = "ES_v_URuleFillDataEncrypt";
}

/// <summary>Department scope of a user role, as stored in DeptScope.</summary>
public static class ESCliSet
{
    public const int DEPT_SCOPE_ALL = 0;
    public const int DEPT_SCOPE_CUSTOM = 1;
    public const int DEPT_SCOPE_SELF = 2;
}
