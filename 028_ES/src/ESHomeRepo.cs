/*
 * Maps the single global configuration row of ES_HomeInfo, and its one-to-one ES_GlobalSafe row,
 * to and from an ESHome object through the BOSet base class. The constructor runs Init_, which
 * declares every column by name. Value2BO_ reads a loaded record into a new ESHome with a nested
 * ESUiOption, and SetValue2BOTable_ clears the table values and writes an ESHome back, always with
 * Id 1. GetOne filters on Id 1 and converts record 0. Save, SetBatchOption and SaveGlobal first
 * load the object into the tables, then write inside a BeginTrans/CommitTrans/EndTrans bracket,
 * optionally pushing the company name to ES_Dept and UI options to ES_UserOption and ES_User.
 * SyncGlobalToApp reconnects to another database, copies the company and accounting fields across,
 * saves, and reconnects to ESSystem.
 */
using System;
using Microsoft.VisualBasic;
using CLDBCommon;

/// <summary>
/// Derives from BOSet, which supplies MainTable, SubTable, SetFilter, Update and the transaction
/// calls used below. Every public method here works on record 0 and on the fixed key Id = 1, so the
/// table is handled as one configuration row.
/// </summary>
public class ESHomeRepo : BOSet
{
    #region Init
    /// <summary>
    /// Base for this class's message codes. The save paths log the text of code ErrCodeBase + 1,
    /// that is 55600 + 1 = 55601, as both the summary and the detail of the log entry.
    /// </summary>
    private const int ErrCodeBase = 55600;
    /// <summary>
    /// Declares the schema that the rest of the class relies on. The string names added here are
    /// the keys later passed to GetFldValue, GetFldSource and SetFldValue. A column renamed here
    /// must also be renamed in Value2BO_, SetValue2BOTable_ and the name lists in SetBatchOption.
    /// It runs once, from the constructor, so it runs before any Connect call on the instance.
    /// </summary>
    protected override void Init_()
    {
        // Registers ES_HomeInfo as the main table, with ES_v_HomeInfo as the second name argument
        // and the other four arguments left empty.
        SetMainTable("ES_HomeInfo", "ES_v_HomeInfo", "", "", "", "");
        // Id is the only main-table field whose sixth argument is true. It is the column GetOne
        // filters on, and SetValue2BOTable_ always sets it to 1.
        AddFldInMain("Id",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,true,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // Value2BO_ reads UpdTime as a DateTime, but SetValue2BOTable_ never copies it from the
        // object. It stamps the current time instead, so the stored value follows the last save.
        AddFldInMain("UpdTime",(CLDBCommon.ESDataTypes)4,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // CompanyName is also the value Save and SaveGlobal copy into the ES_Dept root rows, and
        // one of the fields SyncGlobalToApp carries between databases.
        AddFldInMain("CompanyName",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",100,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("Address",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",200,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("Zip",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",10,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("Tel",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",40,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("Fax",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",20,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("Email",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",50,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("WebUrl",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",100,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("BankName",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",100,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("BankAccount",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",50,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("TaxNo",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",50,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("JPerson",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",20,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // The column is AcctMonth_Type, with an underscore, while the ESHome property is
        // AcctMonthType. Both mapping methods use this column spelling, and the int is cast to
        // CESEnum_FiscalMonthInYear on read.
        AddFldInMain("AcctMonth_Type",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("AcctMonth",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("AcctDay",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("AcctTime",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("CaseDesc",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",500,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("DBName",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",500,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("DomainUser",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // RoleGrp is stored under this name but appears on ESHome as AllowRoleGrp. Likewise
        // FillSecurity maps to Security and UseNfs to NFSEnable, so trace a field by its column
        // name.
        AddFldInMain("RoleGrp",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("AllowOuter",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // The Ld-prefixed columns map to LD-prefixed ESHome properties with different casing, such
        // as LdBaseDn to LDBaseDN and LDUidFirst to LDUidFirst.
        AddFldInMain("LdEnable",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("LdHost",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",100,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("LdPort",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("LdBaseDn",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",255,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("LdBindDn",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",255,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("LdPasswd",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",255,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("LDUidFirst",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("LDLoginNameProp",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",200,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("LDFilter",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",500,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("AttLimit",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",20,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("MenuStyle",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("HideHead",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("HideGridline",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("HideEditbox",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("WorkSectionPromptStyle",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",4000,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("FillCaseOpenPrompt",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("ExecRulePrompt",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("FillSecurity",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("WfConExec",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("ShowAppTitle",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("AppTitle",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",200,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("AppWindowCaption",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",200,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("UseFingerPrint",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("UseNfs",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("SaveFileInNfs",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("NfsMenuEnable",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // Unlike its neighbours, this field uses the four-argument overload with the named type
        // edtNumber and empty display strings. Value2BO_ reads it as an int into
        // NFSFixedLeastFreeSpace, and SetValue2BOTable_ does not write it.
        AddFldInMain("NfsFixedLeastFreeSpace",CLDBCommon.ESDataTypes.edtNumber,"","");
        AddFldInMain("SmsVerify",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("SmsValidPeriod",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("EmailVerify",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("EmailValidPeriod",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // The UI columns from here on are stored in this main row but appear on ESHome.UiOption,
        // not on ESHome itself. Value2BO_ and SetValue2BOTable_ do the regrouping in both
        // directions.
        AddFldInMain("PrimaryTitle",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",100,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("PrimaryContentType",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("PrimaryContent",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("DisplayAssistant",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("AssistantTitle",(CLDBCommon.ESDataTypes)1,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",100,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("AssistantContentType",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("AssistantContent",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("CustomAppTitle",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // AppBackgroundImage and DirLogoImgData are the two fields with a non-empty fourteenth
        // argument. Both are read through GetFldSource rather than GetFldValue. Both are written
        // with an empty value and the path passed as SetFldValue's fifth argument.
        AddFldInMain("AppBackgroundImage",(CLDBCommon.ESDataTypes)5,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"","",0,false,true,"AppBackgroundImage",false,false,false);
        // DirectSql is declared on the main table with the eighth argument true, as are the
        // switches from UseSmtp to SyncRole below. Value2BO_ reads it from the main table, but
        // SetValue2BOTable_ writes it to the ES_GlobalSafe sub-table.
        AddFldInMain("DirectSql",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("TodoOrderBy",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("TodoOrd",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("MultiPage",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("PageSize",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("ShowDoneWi",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("WiDateUnit",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("WiDateNum",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("ShowRecentUse",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("RecentUseNum",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("ShowTodo",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("ShowDoing",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("ShowOffLineFillIn",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("MbFirstPage",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("UseDateObj",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("UseTreeObj",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("UsePicObj",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // GridStyle is copied into ES_UserOption only by Save, and only when gridStyle2AllUsers is
        // set; SetBatchOption does not copy it.
        AddFldInMain("GridStyle",(CLDBCommon.ESDataTypes)1,"","",500,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // Its source path is what Value2BO_ copies into UiOption.DirLogoPath. SetValue2BOTable_
        // writes it at record vrec rather than at the fixed record 0 used for every other field.
        AddFldInMain("DirLogoImgData",(CLDBCommon.ESDataTypes)5,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"DirLogoImgData.png",false,false,false);
        AddFldInMain("CloseBookAutoRefresh",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("DftBanner",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("DftRtId",(CLDBCommon.ESDataTypes)1,"","",20,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("EnableUserAutoTask",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("TmpFirst",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("TodoShowTmpClass",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("UseBI",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("BIUrl",(CLDBCommon.ESDataTypes)1,"","",1500,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // WebSetting is the column that GetOne and Save handle separately when byClient is true.
        AddFldInMain("WebSetting",(CLDBCommon.ESDataTypes)1,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("UseNotice",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("TencentCloudSecretId",(CLDBCommon.ESDataTypes)1,"","",100,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("TencentCloudSecretKey",(CLDBCommon.ESDataTypes)1,"","",100,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("WaterMarkingUseforWeb",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // SynLogin and ExitOnNewLogin belong to UiOption. SetBatchOption copies these two into
        // ES_User rather than ES_UserOption.
        AddFldInMain("SynLogin",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("ExitOnNewLogin",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        AddFldInMain("ESWebUrl",(CLDBCommon.ESDataTypes)1,"","",500,false,CESEnum_SysId.none,false,"","",0,false,true,"",false,false,false);
        // Value2BO_ reads the flags from UseSmtp to SyncRole, but SetValue2BOTable_ assigns none
        // of them, so this class's save methods take no value for them from the ESHome.
        AddFldInMain("UseSmtp",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("UseSms",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("UseOtpAuth",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("RegUserEnabled",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("ResetPwd",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("ConsolidatedAccount",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("MaintainUser",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("SmsLogin",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("AdminCantViewLog",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("AdminCantDelLog",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("MultiPwd",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("UseSync",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        AddFldInMain("SyncRole",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,true,"","",0,false,true,"",false,false,false);
        // Adds ES_GlobalSafe as a one-to-one sub-table with the add_upd save action. Only Id and
        // DirectSql are declared on it.
        AddSubTable("ES_GlobalSafe","","","",false,BOSet.Enum_SaveAction.add_upd,BOSet.Enum_RelaType.One2One,"","");
        // The sub-table's Id is marked as key, like the main table's Id, and the foreign key below
        // links the two. SetValue2BOTable_ sets both to 1, so the two rows share the same key.
        AddFldInSub("ES_GlobalSafe","Id",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,true,CESEnum_SysId.none,false,"",true,"",false,false,false,false);
        AddFldInSub("ES_GlobalSafe","DirectSql",(CLDBCommon.ESDataTypes)2,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"",true,"",false,false,false,false);
        // Links the sub-table's Id to the main table's Id, with restrict as the first delete
        // action and none as the second.
        AddFk("ES_GlobalSafe","Id","Id",BOSet.Enum_DelAction.restrict,BOSet.Enum_DelAction.none);
    }
    #endregion

    #region get/set value for BO and BOTable
    /// <summary>
    /// Builds a fresh ESHome from record nRec of the loaded main table and marks it ExistsInDB.
    /// Most integer switch columns become booleans by comparing with 1. LDUidFirst, UseBI, UseSync
    /// and WaterMarkingUseforWeb instead test for non-zero, so with a stored 2 HideHead reads false
    /// while UseBI reads true. Enum columns are cast from int with no range check, so an undefined
    /// stored number still yields that numeric enum value.
    /// </summary>
    private ESHome Value2BO_(int nRec = 0, bool checkFeature = true)
    {
        ESHome tmpBO = new ESHome();
        tmpBO.ExistsInDB = true;
        tmpBO.Id = MainTable.GetFldValue<int>("Id", nRec, false);
        tmpBO.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", nRec, false);
        tmpBO.CompanyName = MainTable.GetFldValue<string>("CompanyName", nRec, false);
        tmpBO.Address = MainTable.GetFldValue<string>("Address", nRec, false);
        tmpBO.Zip = MainTable.GetFldValue<string>("Zip", nRec, false);
        tmpBO.Tel = MainTable.GetFldValue<string>("Tel", nRec, false);
        tmpBO.Fax = MainTable.GetFldValue<string>("Fax", nRec, false);
        tmpBO.Email = MainTable.GetFldValue<string>("Email", nRec, false);
        tmpBO.WebUrl = MainTable.GetFldValue<string>("WebUrl", nRec, false);
        tmpBO.BankName = MainTable.GetFldValue<string>("BankName", nRec, false);
        tmpBO.BankAccount = MainTable.GetFldValue<string>("BankAccount", nRec, false);
        tmpBO.TaxNo = MainTable.GetFldValue<string>("TaxNo", nRec, false);
        tmpBO.JPerson = MainTable.GetFldValue<string>("JPerson", nRec, false);
        tmpBO.AcctMonthType = (CESEnum_FiscalMonthInYear)MainTable.GetFldValue<int>("AcctMonth_Type", nRec, false);
        tmpBO.AcctMonth = MainTable.GetFldValue<int>("AcctMonth", nRec, false);
        tmpBO.AcctDay = MainTable.GetFldValue<int>("AcctDay", nRec, false);
        tmpBO.AcctTime = MainTable.GetFldValue<int>("AcctTime", nRec, false);
        tmpBO.DBName = MainTable.GetFldValue<string>("DBName", nRec, false);
        tmpBO.DomainUser = MainTable.GetFldValue<int>("DomainUser", nRec, false) == 1;
        tmpBO.AllowRoleGrp = MainTable.GetFldValue<int>("RoleGrp", nRec, false) == 1;
        tmpBO.AllowOuter = MainTable.GetFldValue<int>("AllowOuter", nRec, false) == 1;
        tmpBO.LDEnable = MainTable.GetFldValue<int>("LdEnable", nRec, false) == 1;
        tmpBO.LDHost = MainTable.GetFldValue<string>("LdHost", nRec, false);
        tmpBO.LDPort = MainTable.GetFldValue<int>("LdPort", nRec, false);
        tmpBO.LDBaseDN = MainTable.GetFldValue<string>("LdBaseDn", nRec, false);
        tmpBO.LDBindDN = MainTable.GetFldValue<string>("LdBindDn", nRec, false);
        tmpBO.LDPasswd = MainTable.GetFldValue<string>("LdPasswd", nRec, false);
        // (v == 0) == false is the same as v != 0. Here any non-zero value, negatives included,
        // counts as true.
        tmpBO.LDUidFirst = (MainTable.GetFldValue<int>("LDUidFirst", nRec, false) == 0) == false;
        tmpBO.LDLoginNameProp = MainTable.GetFldValue<string>("LDLoginNameProp", nRec, false);
        tmpBO.LDFilter = MainTable.GetFldValue<string>("LDFilter", nRec, false);
        tmpBO.AttLimit = MainTable.GetFldValue<string>("AttLimit", nRec, false);
        tmpBO.MenuStyle = (CESEnum_MenuStyle)MainTable.GetFldValue<int>("MenuStyle", nRec, false);
        tmpBO.HideHead = MainTable.GetFldValue<int>("HideHead", nRec, false) == 1;
        tmpBO.HideGridline = MainTable.GetFldValue<int>("HideGridline", nRec, false) == 1;
        tmpBO.HideEditbox = MainTable.GetFldValue<int>("HideEditbox", nRec, false) == 1;
        tmpBO.WorkSectionPromptStyle = MainTable.GetFldValue<string>("WorkSectionPromptStyle", nRec, false);
        tmpBO.FillCaseOpenPrompt = MainTable.GetFldValue<int>("FillCaseOpenPrompt", nRec, false) == 1;
        tmpBO.ExecRulePrompt = MainTable.GetFldValue<int>("ExecRulePrompt", nRec, false) == 1;
        tmpBO.Security = MainTable.GetFldValue<int>("FillSecurity", nRec, false) == 1;
        tmpBO.WfConExec = MainTable.GetFldValue<int>("WfConExec", nRec, false) == 1;
        tmpBO.UseFingerPrint = MainTable.GetFldValue<int>("UseFingerPrint", nRec, false) == 1;
        tmpBO.NFSEnable = MainTable.GetFldValue<int>("UseNfs", nRec, false) == 1;
        tmpBO.SaveFileInNFS = MainTable.GetFldValue<int>("SaveFileInNfs", nRec, false) == 1;
        tmpBO.NFSMenuEnable = MainTable.GetFldValue<int>("NfsMenuEnable", nRec, false) == 1;
        tmpBO.NFSFixedLeastFreeSpace = MainTable.GetFldValue<int>("NfsFixedLeastFreeSpace", nRec, false);
        tmpBO.SmsVerify = MainTable.GetFldValue<int>("SmsVerify", nRec, false) == 1;
        tmpBO.SmsValidPeriod = MainTable.GetFldValue<int>("SmsValidPeriod", nRec, false);
        tmpBO.EmailVerify = MainTable.GetFldValue<int>("EmailVerify", nRec, false) == 1;
        tmpBO.EmailValidPeriod = MainTable.GetFldValue<int>("EmailValidPeriod", nRec, false);
        // The nested option object is attached to tmpBO before it is filled. Since it is the same
        // reference, every assignment below is visible through tmpBO.UiOption.
        ESUiOption AdminUiOption = new ESUiOption();
        tmpBO.UiOption = AdminUiOption;
        AdminUiOption.PrimaryTitle = MainTable.GetFldValue<string>("PrimaryTitle", nRec, false);
        AdminUiOption.PrimaryContentType = (CESEnum_UserContentType)MainTable.GetFldValue<int>("PrimaryContentType", nRec, false);
        AdminUiOption.PrimaryContent = MainTable.GetFldValue<int>("PrimaryContent", nRec, false);
        AdminUiOption.AdminDisplayAssistant = MainTable.GetFldValue<int>("DisplayAssistant", nRec, false) == 1;
        AdminUiOption.AssistantTitle = MainTable.GetFldValue<string>("AssistantTitle", nRec, false);
        AdminUiOption.AssistantContentType = (CESEnum_UserContentType)MainTable.GetFldValue<int>("AssistantContentType", nRec, false);
        AdminUiOption.AssistantContent = MainTable.GetFldValue<int>("AssistantContent", nRec, false);
        AdminUiOption.ShowRecentUse = MainTable.GetFldValue<int>("ShowRecentUse", nRec, false) == 1;
        AdminUiOption.RecentUseNum = MainTable.GetFldValue<int>("RecentUseNum", nRec, false);
        AdminUiOption.ShowTodo = MainTable.GetFldValue<int>("ShowTodo", nRec, false) == 1;
        AdminUiOption.ShowDoing = MainTable.GetFldValue<int>("ShowDoing", nRec, false) == 1;
        // ShowDoneWi, WiDateUnit and MbFirstPage are cast to enums here and back to int in
        // SetValue2BOTable_, so the stored numbers round-trip as long as both methods use the same
        // enums.
        AdminUiOption.ShowDoneWi = (CESEnum_ShowDoneWi)MainTable.GetFldValue<int>("ShowDoneWi", nRec, false);
        AdminUiOption.TodoOrderBy = MainTable.GetFldValue<int>("TodoOrderBy", nRec, false);
        AdminUiOption.TodoOrd = MainTable.GetFldValue<int>("TodoOrd", nRec, false);
        AdminUiOption.WiDateNum = MainTable.GetFldValue<int>("WiDateNum", nRec, false);
        AdminUiOption.WiDateUnit = (CESEnum_TimeUnit)MainTable.GetFldValue<int>("WiDateUnit", nRec, false);
        AdminUiOption.MultiPage = MainTable.GetFldValue<int>("MultiPage", nRec, false) == 1;
        AdminUiOption.PageSize = MainTable.GetFldValue<int>("PageSize", nRec, false);
        // ShowOffLineFillIn is kept as a plain int rather than reduced to a flag, and
        // SetValue2BOTable_ and both save paths to ES_UserOption write it back the same way.
        AdminUiOption.ShowOffLineFillIn = MainTable.GetFldValue<int>("ShowOffLineFillIn", nRec, false);
        AdminUiOption.MbFirstPage = (CESEnum_MbFirstPage)MainTable.GetFldValue<int>("MbFirstPage", nRec, false);
        AdminUiOption.UseDateObj = MainTable.GetFldValue<int>("UseDateObj", nRec, false) == 1;
        AdminUiOption.UseTreeObj = MainTable.GetFldValue<int>("UseTreeObj", nRec, false) == 1;
        AdminUiOption.UsePicObj = MainTable.GetFldValue<int>("UsePicObj", nRec, false) == 1;
        AdminUiOption.GridStyle = MainTable.GetFldValue<string>("GridStyle", nRec, false);
        // Dir Logo
        string fldShowSource = MainTable.GetFldSource("DirLogoImgData", nRec).ToString();
        // The logo path comes from the field's source, not its value, and is copied only when
        // non-empty. Otherwise DirLogoPath keeps whatever the new ESUiOption started with.
        // AppBackgroundImage, by contrast, gets its source string unconditionally.
        if(string.IsNullOrEmpty(fldShowSource) == false)
        {
            AdminUiOption.DirLogoPath = fldShowSource;
        }
        AdminUiOption.CloseBookAutoRefresh = MainTable.GetFldValue<int>("CloseBookAutoRefresh", nRec, false) == 1;
        AdminUiOption.DftBanner = MainTable.GetFldValue<int>("DftBanner", nRec, false);
        AdminUiOption.DftRtId = MainTable.GetFldValue<string>("DftRtId", nRec, false);

        // These two login options are stored in the home row but carried on UiOption, which is
        // where SetBatchOption reads them before writing to ES_User.
        AdminUiOption.SynLogin = MainTable.GetFldValue<int>("SynLogin", nRec, false) == 1;
        AdminUiOption.ExitOnNewLogin = MainTable.GetFldValue<int>("ExitOnNewLogin", nRec, false) == 1;

        // The CustomAppTitle column appears on ESHome as HasAppTitle, and SetValue2BOTable_ maps
        // it back to the same column.
        tmpBO.HasAppTitle = MainTable.GetFldValue<int>("CustomAppTitle", nRec, false) == 1;
        tmpBO.ShowAppTitle = MainTable.GetFldValue<int>("ShowAppTitle", nRec, false) == 1;
        tmpBO.AppTitle = MainTable.GetFldValue<string>("AppTitle", nRec, false);
        tmpBO.AppWindowCaption = MainTable.GetFldValue<string>("AppWindowCaption", nRec, false);
        tmpBO.AppBackgroundImage = MainTable.GetFldSource("AppBackgroundImage", nRec).ToString();

        // DirectSql is read from the main table here even though SetValue2BOTable_ writes it to
        // ES_GlobalSafe. Init_ declares it on both tables.
        tmpBO.DirectSql = MainTable.GetFldValue<int>("DirectSql", nRec, false) == 1;

        // UseSms and UseSmtp are two of the five flags that the licence check at the end of this
        // method can clear.
        tmpBO.UseSms = MainTable.GetFldValue<int>("UseSms", 0, false) == 1;
        tmpBO.UseSmtp = MainTable.GetFldValue<int>("UseSmtp", 0, false) == 1;
        tmpBO.UseOtpAuth = MainTable.GetFldValue<int>("UseOtpAuth", 0, false) == 1;
        tmpBO.MultiPwd = MainTable.GetFldValue<int>("MultiPwd", 0, false) == 1;
        tmpBO.RegUserEnabled = MainTable.GetFldValue<int>("RegUserEnabled", 0, false) == 1;
        tmpBO.ResetPwd = MainTable.GetFldValue<int>("ResetPwd", 0, false) == 1;
        tmpBO.ConsolidatedAccount = MainTable.GetFldValue<int>("ConsolidatedAccount", 0, false) == 1;
        tmpBO.MaintainUser = MainTable.GetFldValue<int>("MaintainUser", 0, false) == 1;
        tmpBO.AdminCantViewLog = MainTable.GetFldValue<int>("AdminCantViewLog", 0, false) == 1;
        tmpBO.AdminCantDelLog = MainTable.GetFldValue<int>("AdminCantDelLog", 0, false) == 1;
        tmpBO.EnableUserAutoTask = MainTable.GetFldValue<int>("EnableUserAutoTask", 0, false) == 1;
        tmpBO.TmpFirst = MainTable.GetFldValue<int>("TmpFirst", 0, false) == 1;
        tmpBO.TodoShowTmpClass = MainTable.GetFldValue<int>("TodoShowTmpClass", 0, false) == 1;
        // UseBI uses the non-zero test, so any stored value other than 0 enables it. It can still
        // be cleared by the licence check below.
        tmpBO.UseBI = (MainTable.GetFldValue<int>("UseBI", nRec, false) == 0) == false;
        tmpBO.BIUrl = MainTable.GetFldValue<string>("BIUrl", nRec, false);
        tmpBO.WebSetting = MainTable.GetFldValue<string>("WebSetting", nRec, false);
        tmpBO.UseNotice = MainTable.GetFldValue<int>("UseNotice", nRec, false) == 1;
        // The two cloud credential strings are copied exactly as stored. SetValue2BOTable_ writes
        // them back under the longer column names.
        tmpBO.TencentCloudId = MainTable.GetFldValue<string>("TencentCloudSecretId", nRec, false);
        tmpBO.TencentCloudKey = MainTable.GetFldValue<string>("TencentCloudSecretKey", nRec, false);
        tmpBO.UseSync = (MainTable.GetFldValue<int>("UseSync", nRec, false) == 0) == false;
        // SyncRole is cast straight from int to CESEnum_SyncRole, and this class never writes it
        // back.
        tmpBO.SyncRole = (CESEnum_SyncRole)MainTable.GetFldValue<int>("SyncRole", nRec, false);
        // web水印
        tmpBO.WaterMarkingUseforWeb = (MainTable.GetFldValue<int>("WaterMarkingUseforWeb", nRec, false) == 0) == false;
        //短信登录模式
        tmpBO.SmsLogin = MainTable.GetFldValue<int>("SmsLogin", 0, false) == 1;
        tmpBO.ESWebUrl = MainTable.GetFldValue<string>("ESWebUrl", nRec, false);

        // When the login's feature value is zero or below, the licence-dependent flags are forced
        // off. For example, feature 0, a stored UseBI of 1 and checkFeature true give UseBI false.
        // The same read with checkFeature false returns true.
        if (m_oConnState.loginInfo.feature <= 0)
        {
            // Passing checkFeature as false returns the stored values whatever the login's feature
            // value is.
            if (checkFeature)
            {
                // 应用服务器没有这些License时，要把它们都清掉
                tmpBO.UseFingerPrint = false;    // 手指打卡
                tmpBO.UseBI = false;
                tmpBO.UseSms = false;
                tmpBO.UseSmtp = false;
                tmpBO.NFSEnable = false;
            }
        }
        return tmpBO;
    }
    /// <summary>
    /// Fills m_oCurBO from record 0, with checkFeature left at its default of true.
    /// </summary>
    protected override void GetBO_()
    {
        m_oCurBO = Value2BO_(0);
    }
    // 要先设主表，不再继续调SetValueBO_所以叫不了SetBO_
    private void SetValue2BOTable_(ESHome tmpBO, int vrec = 0)
    {
        // ClearValues wipes whatever the tables held, such as a row loaded by GetOne, so no
        // earlier value survives. Every field is then written to record 0, with Id forced to 1,
        // the only key GetOne reads back.
        ClearValues();
        // Id takes 1 both as the value and as the third argument, the same pair pattern used for
        // DeptNo in Save and for the sub-table Id. The object's own Id is ignored.
        MainTable.SetFldValue("Id",1,1,0,null,Enum_FldValueState.normal,true,false);
        MainTable.SetFldValueCurrentTime("UpdTime",0);
        MainTable.SetFldValue("CompanyName",tmpBO.CompanyName,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("Address",tmpBO.Address,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("Zip",tmpBO.Zip,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("Tel",tmpBO.Tel,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("Fax",tmpBO.Fax,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("Email",tmpBO.Email,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("WebUrl",tmpBO.WebUrl,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("BankName",tmpBO.BankName,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("BankAccount",tmpBO.BankAccount,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("TaxNo",tmpBO.TaxNo,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("JPerson",tmpBO.JPerson,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("AcctMonth_Type",(int)tmpBO.AcctMonthType,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("AcctMonth",tmpBO.AcctMonth,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("AcctDay",tmpBO.AcctDay,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("AcctTime",tmpBO.AcctTime,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("DBName",tmpBO.DBName,0,false,null,Enum_FldValueState.normal,true,false,true);
        // Booleans are written as 1 or 0 so that the == 1 test in Value2BO_ reads a true back as
        // true.
        MainTable.SetFldValue("DomainUser",tmpBO.DomainUser == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("RoleGrp",tmpBO.AllowRoleGrp == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("AllowOuter",tmpBO.AllowOuter == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("LdEnable",tmpBO.LDEnable == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("LdHost",tmpBO.LDHost,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("LdPort",tmpBO.LDPort,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("LdBaseDn",tmpBO.LDBaseDN,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("LdBindDn",tmpBO.LDBindDN,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("LdPasswd",tmpBO.LDPasswd,0,false,null,Enum_FldValueState.normal,false,false,true);
        MainTable.SetFldValue("LDUidFirst",tmpBO.LDUidFirst == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("LDLoginNameProp",tmpBO.LDLoginNameProp,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("LDFilter",tmpBO.LDFilter,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("AttLimit",tmpBO.AttLimit,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("MenuStyle",tmpBO.MenuStyle,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("HideHead",tmpBO.HideHead == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("HideGridline",tmpBO.HideGridline == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("HideEditbox",tmpBO.HideEditbox == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("WorkSectionPromptStyle",tmpBO.WorkSectionPromptStyle,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("FillCaseOpenPrompt",tmpBO.FillCaseOpenPrompt == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("ExecRulePrompt",tmpBO.ExecRulePrompt == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("FillSecurity",tmpBO.Security == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("WfConExec",tmpBO.WfConExec == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("ShowAppTitle",tmpBO.ShowAppTitle == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("AppTitle",tmpBO.AppTitle,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("AppWindowCaption",tmpBO.AppWindowCaption,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("UseFingerPrint",tmpBO.UseFingerPrint == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("UseNfs",tmpBO.NFSEnable == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("SaveFileInNfs",tmpBO.SaveFileInNFS == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("NfsMenuEnable",tmpBO.NFSMenuEnable == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("SmsVerify",tmpBO.SmsVerify == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("SmsValidPeriod",tmpBO.SmsValidPeriod,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("EmailVerify",tmpBO.EmailVerify,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("EmailValidPeriod",tmpBO.EmailValidPeriod,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("WaterMarkingUseforWeb",tmpBO.WaterMarkingUseforWeb == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);

        // tmpBO.UiOption must be non-null. The next line dereferences it and would throw a
        // NullReferenceException. Value2BO_ always attaches one, so an object obtained from GetOne
        // meets this rule.
        ESUiOption adminUiOption = tmpBO.UiOption;
        MainTable.SetFldValue("PrimaryTitle",adminUiOption.PrimaryTitle,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("PrimaryContentType",adminUiOption.PrimaryContentType,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("PrimaryContent",adminUiOption.PrimaryContent,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("DisplayAssistant",adminUiOption.AdminDisplayAssistant == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("AssistantTitle",adminUiOption.AssistantTitle,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("AssistantContentType",adminUiOption.AssistantContentType,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("AssistantContent",adminUiOption.AssistantContent,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("CustomAppTitle",tmpBO.HasAppTitle == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        // Image fields are written with an empty value and the path in the fifth argument, the
        // counterpart of the GetFldSource read in Value2BO_.
        MainTable.SetFldValue("AppBackgroundImage","",0,false,tmpBO.AppBackgroundImage,Enum_FldValueState.normal,true,false,true);

        // 代办任务
        MainTable.SetFldValue("TodoOrderBy",adminUiOption.TodoOrderBy,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("TodoOrd",adminUiOption.TodoOrd,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("MultiPage",adminUiOption.MultiPage == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("PageSize",adminUiOption.PageSize,0,false,null,Enum_FldValueState.normal,true,false,true);
        // Enum options are cast to int here so they read back through GetFldValue<int>.
        MainTable.SetFldValue("ShowDoneWi",(int)adminUiOption.ShowDoneWi,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("WiDateUnit",(int)adminUiOption.WiDateUnit,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("WiDateNum",adminUiOption.WiDateNum,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("ShowRecentUse",adminUiOption.ShowRecentUse == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("RecentUseNum",adminUiOption.RecentUseNum,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("ShowTodo",adminUiOption.ShowTodo == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("ShowDoing",adminUiOption.ShowDoing == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("ShowOffLineFillIn",adminUiOption.ShowOffLineFillIn,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("MbFirstPage",(int)adminUiOption.MbFirstPage,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("UseDateObj",adminUiOption.UseDateObj == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("UseTreeObj",adminUiOption.UseTreeObj == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("UsePicObj",adminUiOption.UsePicObj == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("GridStyle",adminUiOption.GridStyle,0,false,null,Enum_FldValueState.normal,true,false,true);
        // Dir Logo
        MainTable.SetFldValue("DirLogoImgData","",vrec,false,adminUiOption.DirLogoPath,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("CloseBookAutoRefresh",adminUiOption.CloseBookAutoRefresh == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("DftBanner",adminUiOption.DftBanner,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("DftRtId",adminUiOption.DftRtId,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("SynLogin",adminUiOption.SynLogin == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("ExitOnNewLogin",adminUiOption.ExitOnNewLogin == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        // These three switches live on ESHome itself, not on UiOption, even though they sit among
        // the UI fields.
        MainTable.SetFldValue("EnableUserAutoTask",tmpBO.EnableUserAutoTask  == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("TmpFirst",tmpBO.TmpFirst  == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("TodoShowTmpClass",tmpBO.TodoShowTmpClass  == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        // UseBI is normalised to 1 or 0, so a stored non-zero value other than 1, such as 3,
        // becomes 1 after a save.
        MainTable.SetFldValue("UseBI",tmpBO.UseBI  == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("BIUrl",tmpBO.BIUrl,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("WebSetting",tmpBO.WebSetting,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("UseNotice",tmpBO.UseNotice,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("TencentCloudSecretId",tmpBO.TencentCloudId,0,false,null,Enum_FldValueState.normal,true,false,true);
        MainTable.SetFldValue("TencentCloudSecretKey",tmpBO.TencentCloudKey,0,false,null,Enum_FldValueState.normal,true,false,true);

        //  防止启动时读取不到造成应用不可用
        MainTable.SetFldValue("ESWebUrl",tmpBO.ESWebUrl,0,false,null,Enum_FldValueState.normal,true,false,true);


        // Sub-table values are set after the main table's. ES_GlobalSafe gets the same fixed Id 1
        // and the DirectSql flag as 1 or 0.
        BOTable st =  SubTable("ES_GlobalSafe");
        st.SetFldValue("Id",1,1,0,null,Enum_FldValueState.normal,true,false);
        st.SetFldValue("DirectSql",tmpBO.DirectSql == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
    }
    /// <summary>
    /// Writes m_oCurBO, not a parameter, so callers must assign m_oCurBO first. Every save method
    /// here does so in its first line.
    /// </summary>
    protected override void SetBO_()
    {
        SetValue2BOTable_(m_oCurBO);
    }
    #endregion
    
    #region CRUD
    // 保存要先把数据放进Value，然后SetBO_，再调用Update（会自动分为insert和update）
    // Update不会清除Value. 不要调ClearValue
    // update需要指定排除 更新字段
    private ESHome m_oCurBO = new ESHome();
    /// <summary>
    /// Only declares the schema through Init_. SyncGlobalToApp shows how an instance is pointed at
    /// a database with Connect.
    /// </summary>
    public ESHomeRepo()
    {
        Init_();
    }
    /// <summary>
    /// Loads the single configuration row with Id = 1 and converts it. Returns null when the other
    /// GetOne overload reports failure. Also returns null, with error 24609 and the argument AppId,
    /// when no row matches: an empty ES_HomeInfo gives RecordNum 0 and that error. byClient leaves
    /// WebSetting out of the selected columns, and checkFeature is passed on to Value2BO_.
    /// </summary>
    public ESHome GetOne(bool checkFeature = true, bool byClient = false)
    {
        // Resets the error state before the query; SetErr below records the no-row case.
        ClearErr();
        MainTable.SetFilter("Id",1,"=",null,false);
        // Builds the comma-separated column list from the declared fields. f_removeItemFromList
        // then edits it by name, with a comma as the separator.
        string sFldNames = MainTable.FldNames(EnumFldPrefix.none, false, false, false, false, "", false, false, false, false, false, true);
        if (byClient)
        {
            // 客户端GetOne，不获取WebSetting字段
            Pubfunc.f_removeItemFromList("WebSetting", ref sFldNames, ",");
        }
        // This five-argument call resolves to another GetOne overload, not back to this method,
        // and runs the query with the filter set above.
        bool bRet = GetOne(false, "", sFldNames, true, false);
        if (bRet == false)
        {
            return null;
        }
        // A successful query can still return no record. That case becomes error 24609, with AppId
        // as its message argument.
        if (MainTable.RecordNum == 0)
        {
            SetErr(24609, new string[] { "AppId" });
            return null;
        }
        ESHome tmpBO = new ESHome();
        tmpBO = Value2BO_(0, checkFeature);
        return tmpBO;
    }
    /// <summary>
    /// Writes the configuration in one transaction bracket. It updates the main row, then the
    /// ES_Dept row _root when CompanyName is non-empty, then, depending on the two flags, the
    /// home-page UI options and the grid style on ES_UserOption, and finally a log entry. A throw
    /// inside the bracket skips CommitTrans, and EndTrans still runs.
    /// </summary>
    public bool Save(ESHome x, bool applyUiOption2AllUsers = false, bool gridStyle2AllUsers = false, bool byClient = false)
    {
        m_oCurBO = x;
        // SetBO_ fills the tables from x before the transaction starts, so the values are in place
        // when Update runs.
        SetBO_();
        bool bBegun = false;
        try
        {
            // BeginTrans sets bBegun through the ref argument, and the finally block passes that
            // flag to EndTrans.
            BeginTrans(ref bBegun);
            // 修改全局配置
            string sExceptFlds = MainTable.FldNames(EnumFldPrefix.none, false, false, true, false, "", false, false, true, false, false, true);
            // byClient drops WebSetting from the field list before Update receives it. GetOne
            // likewise leaves WebSetting unselected for a client read.
            if (byClient)
            {
                // 客户端Save排除 WebSetting字段
                Pubfunc.f_removeItemFromList("WebSetting", ref sExceptFlds, ",");
            }
            // Update receives the list built above as its fourth argument.
            Update(false,"",false,sExceptFlds);
            // 不管有没有修改都 update Dept表中 deptNo='_root' 的记录
            BOTable dpTbl = new BOTable();
            // 修改ES_Dept
            if(string.IsNullOrEmpty(x.CompanyName) == false)
            {
                // A standalone BOTable is described with only the three columns it needs; none of
                // the schema from Init_ is involved.
                dpTbl.SetTableName("ES_Dept", "", "", "", "");
                // 定义字段，一定要放在SetFldValue前面
                dpTbl.AddField("DeptNo",(CLDBCommon.ESDataTypes)1,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
                dpTbl.AddField("DeptName",(CLDBCommon.ESDataTypes)1,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
                dpTbl.AddField("FullName",(CLDBCommon.ESDataTypes)1,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);

                // DeptNo gets _root both as value and as third argument, and Update2DB is given
                // DeptNo as its second argument. The company name is copied into both DeptName and
                // FullName.
                dpTbl.SetFldValue("DeptNo","_root","_root",0,null,Enum_FldValueState.normal,true,false);
                dpTbl.SetFldValue("DeptName",x.CompanyName,0,false,null,Enum_FldValueState.normal,true,false,true);
                dpTbl.SetFldValue("FullName",x.CompanyName,0,false,null,Enum_FldValueState.normal,true,false,true);
                // JoinTrans is called before Update2DB so that the ES_Dept write runs on m_oDba,
                // the same object the log call below uses.
                dpTbl.JoinTrans(m_oDba);
                dpTbl.Update2DB(-1, "DeptNo", "DeptName,FullName");
            }
            // 配置UiOption
            BOTable optionTbl = new BOTable();
            // UserOption表 
            optionTbl.SetTableName("ES_UserOption", "", "", "", "");
            // 首页UI全局设置
            if (applyUiOption2AllUsers)
            {
                // Eight home-page fields are declared here and filled from x.UiOption below, with
                // the two content types cast to int and DisplayAssistant stored as 1 or 0.
                optionTbl.AddField("PrimaryTitle",(CLDBCommon.ESDataTypes)1,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
                optionTbl.AddField("PrimaryContentType",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
                optionTbl.AddField("PrimaryContent",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
                optionTbl.AddField("DisplayAssistant",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
                optionTbl.AddField("AssistantTitle",(CLDBCommon.ESDataTypes)1,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
                optionTbl.AddField("AssistantContentType",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
                optionTbl.AddField("AssistantContent",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
                optionTbl.AddField("ShowOffLineFillIn",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);

                ESUiOption ui = x.UiOption;
                optionTbl.SetFldValue("PrimaryTitle",ui.PrimaryTitle,0,false,null,Enum_FldValueState.normal,true,false,true);
                optionTbl.SetFldValue("PrimaryContentType",((int)(ui.PrimaryContentType)),0,false,null,Enum_FldValueState.normal,true,false,true);
                optionTbl.SetFldValue("PrimaryContent",ui.PrimaryContent,0,false,null,Enum_FldValueState.normal,true,false,true);
                optionTbl.SetFldValue("DisplayAssistant",ui.AdminDisplayAssistant == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
                optionTbl.SetFldValue("AssistantTitle",ui.AssistantTitle,0,false,null,Enum_FldValueState.normal,true,false,true);
                optionTbl.SetFldValue("AssistantContentType",((int)(ui.AssistantContentType)),0,false,null,Enum_FldValueState.normal,true,false,true);
                optionTbl.SetFldValue("AssistantContent",ui.AssistantContent,0,false,null,Enum_FldValueState.normal,true,false,true);
                optionTbl.SetFldValue("ShowOffLineFillIn",ui.ShowOffLineFillIn,0,false,null,Enum_FldValueState.normal,true,false,true);

                optionTbl.JoinTrans(m_oDba);
                // Update2DB gets empty second and third arguments here, unlike the ES_Dept write
                // that names DeptNo, and no filter is set on optionTbl.
                optionTbl.Update2DB(-1, "", "");
            }
            // Reuses the same optionTbl instance. When both flags are set, it has already been
            // written once before GridStyle is declared on it.
            if (gridStyle2AllUsers)
            {
                optionTbl.SetTableName("ES_UserOption", "", "", "", "");
                optionTbl.AddField("GridStyle",(CLDBCommon.ESDataTypes)1,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
                optionTbl.SetFldValue("GridStyle",x.UiOption.GridStyle,0,false,null,Enum_FldValueState.normal,true,false,true);
                optionTbl.JoinTrans(m_oDba);
                optionTbl.Update2DB(-1, "", "");
            }

            // The log text for both summary and detail is message 55601 (ErrCodeBase + 1), tagged
            // with ExcelClient as the app and UserOperation as the type. It is written through
            // m_oDba before the commit.
            ESLogItem logitem = new ESLogItem(GetErrMsg(ErrCodeBase + 1, new string[0]), GetErrMsg(ErrCodeBase + 1, new string[0]), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            DBHelper.LogAction(logitem, m_oDba, m_oConnState);
            // The method's result is the value CommitTrans returns.
            return CommitTrans(ref bBegun);
        }
        finally
        {
            // Runs on both normal return and exception, with the bBegun flag that BeginTrans set.
            EndTrans(bBegun);
        }
    }
    // ESClientSetting
    public bool SetBatchOption(ESHome x)
    {
        // Writes the main row with the list named sExceptFlds, then copies the per-user display
        // options from x.UiOption into ES_UserOption and the two login options into ES_User, all
        // inside one BeginTrans/CommitTrans bracket.
        m_oCurBO = x;
        SetBO_();
        bool bBegun = false;
        try
        {
            BeginTrans(ref bBegun);
            // The 19 names here plus DftBanner and DftRtId make 21. Dropping SynLogin and
            // ExitOnNewLogin from the 19 and adding the two extras gives the 19 columns written to
            // ES_UserOption below; SynLogin and ExitOnNewLogin go to ES_User. A name added here
            // needs a matching AddField and SetFldValue pair below.
            string sExceptFlds = "TodoOrderBy,TodoOrd,MultiPage,PageSize,ShowDoneWi,WiDateUnit,WiDateNum,ShowRecentUse,ShowTodo,ShowDoing,ShowOffLineFillIn,MbFirstPage,UseDateObj,UseTreeObj,UsePicObj,RecentUseNum,CloseBookAutoRefresh,SynLogin,ExitOnNewLogin";
            sExceptFlds += ",DftBanner,DftRtId";
            // MainTable.Update2DB is called directly with Id as the second argument, rather than
            // through the Update call that Save uses.
            MainTable.Update2DB(-1, "Id", sExceptFlds);
            BOTable optionTbl = new BOTable();
            optionTbl.SetTableName("ES_UserOption", "", "", "", "");
            // Column definitions come before the SetFldValue calls, and the 19 fields declared
            // here line up one for one with the values set below.
            optionTbl.AddField("TodoOrderBy",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("TodoOrd",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("MultiPage",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("PageSize",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("ShowDoneWi",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("WiDateUnit",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("WiDateNum",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("ShowRecentUse",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("RecentUseNum",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("ShowTodo",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("ShowDoing",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("ShowOffLineFillIn",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("MbFirstPage",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("UseDateObj",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("UseTreeObj",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("UsePicObj",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("CloseBookAutoRefresh",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);

            optionTbl.AddField("DftBanner",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("DftRtId",(CLDBCommon.ESDataTypes)1,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);

            // x.UiOption must be non-null here. SetBO_ above dereferences it, so it would already
            // have thrown otherwise.
            ESUiOption ui = x.UiOption;
            optionTbl.SetFldValue("TodoOrderBy",ui.TodoOrderBy,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("TodoOrd",ui.TodoOrd,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("MultiPage",ui.MultiPage == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("PageSize",ui.PageSize,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("ShowDoneWi",((int)(ui.ShowDoneWi)),0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("WiDateUnit",((int)(ui.WiDateUnit)),0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("WiDateNum",ui.WiDateNum,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("ShowRecentUse",ui.ShowRecentUse == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("RecentUseNum",ui.RecentUseNum,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("ShowTodo",ui.ShowTodo == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("ShowDoing",ui.ShowDoing == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("ShowOffLineFillIn",ui.ShowOffLineFillIn,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("MbFirstPage",((int)(ui.MbFirstPage)),0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("UseDateObj",ui.UseDateObj == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("UseTreeObj",ui.UseTreeObj == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("UsePicObj",ui.UsePicObj == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("CloseBookAutoRefresh",ui.CloseBookAutoRefresh == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);

            optionTbl.SetFldValue("DftBanner",ui.DftBanner,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("DftRtId",ui.DftRtId,0,false,null,Enum_FldValueState.normal,true,false,true);

            // Update2DB is again called with empty second and third arguments and no filter on
            // optionTbl.
            optionTbl.JoinTrans(m_oDba);
            optionTbl.Update2DB(-1, "", "");

            // 用户保存相关字段
            optionTbl = new BOTable();
            // A fresh BOTable is used for ES_User, so none of the ES_UserOption field definitions
            // carry over. Only the two login options are declared and written.
            optionTbl.SetTableName("ES_User", "", "", "", "");
            optionTbl.AddField("SynLogin",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.AddField("ExitOnNewLogin",(CLDBCommon.ESDataTypes)2,"","",0,false,CESEnum_SysId.none,false,"","",0,false,true,"",0,"","",false,false,true,true,"",false,false,false);
            optionTbl.SetFldValue("SynLogin",ui.SynLogin == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.SetFldValue("ExitOnNewLogin",ui.ExitOnNewLogin == true ? 1:0,0,false,null,Enum_FldValueState.normal,true,false,true);
            optionTbl.JoinTrans(m_oDba);
            optionTbl.Update2DB(-1, "", "");

            return CommitTrans(ref bBegun);
        }
        finally
        {
            EndTrans(bBegun);
        }
    }

    /// <summary>
    /// Uses the same transaction bracket as Save, with these differences: Update2DB gets no key or
    /// field list, the department row touched is _groot rather than _root, no user options are
    /// pushed, and the log entry goes through a separate ESSysLogRepo tagged AdminConsole.
    /// </summary>
    public bool SaveGlobal(ESHome x)
    {
        m_oCurBO = x;
        SetBO_();
        bool bBegun = false;
        try
        {
            BeginTrans(ref bBegun);
            // 修改全局配置
            MainTable.Update2DB(-1, "", "");
            BOTable dpTbl = new BOTable();
            // 修改ES_Dept
            if (string.IsNullOrEmpty(x.CompanyName) == false)
            {
                dpTbl.SetTableName("ES_Dept", "", "", "", "");
                // 定义字段，一定要放在SetFldValue前面
                dpTbl.AddField("DeptNo", (CLDBCommon.ESDataTypes)1, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
                dpTbl.AddField("DeptName", (CLDBCommon.ESDataTypes)1, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
                dpTbl.AddField("FullName", (CLDBCommon.ESDataTypes)1, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

                // Same value-and-third-argument pattern as in Save, but for the row _groot, again
                // only when CompanyName is non-empty.
                dpTbl.SetFldValue("DeptNo", "_groot", "_groot", 0, null, Enum_FldValueState.normal, true, false);
                dpTbl.SetFldValue("DeptName", x.CompanyName, 0, false, null, Enum_FldValueState.normal, true, false, true);
                dpTbl.SetFldValue("FullName", x.CompanyName, 0, false, null, Enum_FldValueState.normal, true, false, true);
                dpTbl.JoinTrans(m_oDba);
                dpTbl.Update2DB(-1, "DeptNo", "DeptName,FullName");
            }
            // The log goes through its own repository, connected with Connect, instead of
            // DBHelper.LogAction on m_oDba as in Save. Its message is again code 55601.
            ESSysLogRepo logRepo = new ESSysLogRepo();
            logRepo.Connect(st, "", "");
            logRepo.Add(new ESLogItem(GetErrMsg(ErrCodeBase + 1, new string[0]), GetErrMsg(ErrCodeBase + 1, new string[0]), CESEnum_AppNo.AdminConsole, CESEnum_LogType.UserOperation, ""));
            return CommitTrans(ref bBegun);
        }
        finally
        {
            EndTrans(bBegun);
        }	 
    }

    /// <summary>
    /// 将全局配置中的公司信息和账期同步到指定数据库
    /// </summary>
    public bool SyncGlobalToApp(ESHome glbHome, string db)
    {
        Connect(st, db, "");
        // checkFeature is true, so with a login feature value of zero or less, the licence flags
        // on eh come back false before it is saved.
        ESHome eh = GetOne(true, false);
        if (eh == null)
        {
            // Restores the ESSystem connection before the early return, matching the finally block
            // below.
            Connect(st, "ESSystem", "");
            return false;
        }
        // Only company details and the four accounting-period fields are copied. Every other
        // setting, UI options included, keeps the value read from db.
        eh.AcctDay = glbHome.AcctDay;
        eh.AcctMonth = glbHome.AcctMonth;
        eh.AcctMonthType = glbHome.AcctMonthType;
        eh.AcctTime = glbHome.AcctTime;
        eh.Address = glbHome.Address;
        eh.CompanyName = glbHome.CompanyName;
        eh.BankAccount = glbHome.BankAccount;
        eh.BankName = glbHome.BankName;
        eh.Zip = glbHome.Zip;
        eh.Tel = glbHome.Tel;
        eh.Fax = glbHome.Fax;
        eh.Email = glbHome.Email;
        eh.WebUrl = glbHome.WebUrl;
        eh.BankName = glbHome.BankName;
        eh.TaxNo = glbHome.TaxNo;
        eh.JPerson = glbHome.JPerson;
        eh.WebUrl = glbHome.WebUrl;
        
        bool bSaved = false;
        try
        {
            // While connected to db, Save also updates the _root department row when CompanyName
            // is non-empty, and logs the change.
            bSaved = Save(eh, false, false, false);
        }
        finally
        {
            // The reconnect sits in finally so the repository is left on ESSystem even if Save
            // throws.
            Connect(st, "ESSystem", "");
        }
        return bSaved;
    }
    #endregion

    private enum Enum_HomeState : int
    {
        Undefined = -1,
    }
}
