/*
 * Loads and saves one SMS configuration record. The repository reads the ES_SMSModem row whose
 * ModemName is 1 into a cESSmsSetting and takes the SmsLogin flag from the ES_SysInfo row with Id
 * 1. On save it writes both tables inside one transaction and then adds a system log entry.
 * MakeSmsTxt reads the stored setting to choose a verification-message template. Boolean settings
 * are stored in integer columns. A setting object carries OldModemName and ExistsInDB, which Save
 * checks to choose between inserting and updating, and RefreshByDB_ sets both after a commit so a
 * later save of the same object updates the row.
 */
using System;
using System.Web;
using System.Xml;
using CLDBCommon;

/// <summary>
/// In-memory copy of one SMS settings row; it does no database work itself and is filled by
/// ReadSetting or by callers, then staged by WriteSetting.
/// </summary>
public class cESSmsSetting : BOItem
{
    private string modemName;
    /// <summary>
    /// Holds the ModemName as last read or saved; Save treats a non-empty value as a sign the row
    /// already exists and updates it instead of inserting.
    /// </summary>
    private string oldModemName;
    private int commPort;
    private string settings;
    private int handShaking;
    private string smsCCode;
    private int maxLen;
    /// <summary>
    /// Stored as integer 1 or 0 in both ES_SMSModem.IfUse and ES_SysInfo.UseSms, so this one flag
    /// keeps the two columns in step.
    /// </summary>
    private bool ifUse;
    private int interval;
    private string regionCode;
    private int keepTime;
    private int keepTimeUnit;
    private int timeSpace;
    private int maxNum;
    private CESEnum_ModemType modemType;
    private int smsSenderType;
    private string sendSmsToUrl;
    private string successFlag;
    private bool encodeUrl;
    private string platformInfo;
    /// <summary>
    /// Unlike the other fields, this comes from ES_SysInfo rather than ES_SMSModem, and it reads
    /// back as true only when the stored value is exactly 1.
    /// </summary>
    private bool smsLogin;

    public cESSmsSetting()
    {
        this.ModemName = "";
        this.OldModemName = "";
        this.CommPort = 0;
        this.Settings = "";
        this.HandShaking = 0;
        this.SmsCCode = "";
        this.MaxLen = 0;
        this.IfUse = false;
        this.Interval = 0;
        this.RegionCode = "";
        this.KeepTime = 0;
        this.KeepTimeUnit = 0;
        this.TimeSpace = 0;
        this.MaxNum = 0;
        // A new setting starts as a GSM modem; every other value is zero, false or empty, and
        // SmsLogin keeps the bool default false.
        this.ModemType = CESEnum_ModemType.isGSM;
        this.SmsSenderType = 0;
        this.SendSmsToUrl = "";
        this.SuccessFlag = "";
        this.EncodeUrl = false;
        this.PlatformInfo = "";
    }

    public string ModemName
    {
        get { return this.modemName; }
        set { this.modemName = value; }
    }


    /// <summary>
    /// Only code in this assembly can read or set it; it keeps the stored name while callers change
    /// ModemName.
    /// </summary>
    internal string OldModemName
    {
        get { return this.oldModemName; }
        set { this.oldModemName = value; }
    }

    public int CommPort
    {
        get { return this.commPort; }
        set { this.commPort = value; }
    }

    public string Settings
    {
        get { return this.settings; }
        set { this.settings = value; }
    }

    public int HandShaking
    {
        get { return this.handShaking; }
        set { this.handShaking = value; }
    }

    public string SmsCCode
    {
        get { return this.smsCCode; }
        set { this.smsCCode = value; }
    }

    public int MaxLen
    {
        get { return this.maxLen; }
        set { this.maxLen = value; }
    }

    public bool IfUse
    {
        get { return this.ifUse; }
        set { this.ifUse = value; }
    }

    public int Interval
    {
        get { return this.interval; }
        set { this.interval = value; }
    }

    public string RegionCode
    {
        get { return this.regionCode; }
        set { this.regionCode = value; }
    }

    public int KeepTime
    {
        get { return this.keepTime; }
        set { this.keepTime = value; }
    }

    public int KeepTimeUnit
    {
        get { return this.keepTimeUnit; }
        set { this.keepTimeUnit = value; }
    }

    public int TimeSpace
    {
        get { return this.timeSpace; }
        set { this.timeSpace = value; }
    }

    public int MaxNum
    {
        get { return this.maxNum; }
        set { this.maxNum = value; }
    }

    public CESEnum_ModemType ModemType
    {
        get { return this.modemType; }
        set { this.modemType = value; }
    }

    public int SmsSenderType
    {
        get { return this.smsSenderType; }
        set { this.smsSenderType = value; }
    }

    public string SendSmsToUrl
    {
        get { return this.sendSmsToUrl; }
        set { this.sendSmsToUrl = value; }
    }

    public string SuccessFlag
    {
        get { return this.successFlag; }
        set { this.successFlag = value; }
    }

    public bool EncodeUrl
    {
        get { return this.encodeUrl; }
        set { this.encodeUrl = value; }
    }

    public string PlatformInfo
    {
        get { return this.platformInfo; }
        set { this.platformInfo = value; }
    }

    public bool SmsLogin
    {
        get { return this.smsLogin; }
        set { this.smsLogin = value; }
    }


    /// <summary>
    /// Runs after a successful commit: copying ModemName into OldModemName and setting ExistsInDB
    /// makes the next Save of this object take the update path. Example: a new setting saved once
    /// ends with ModemName "1", OldModemName "1" and ExistsInDB true.
    /// </summary>
    internal override void RefreshByDB_()
    {
        this.OldModemName = this.ModemName;
        this.ExistsInDB = true;
    }
}

/// <summary>
/// Repository for the SMS settings: Init_ maps the ES_SMSModem columns and the ES_SysInfo sub
/// table, and the private sysLogRepo records each committed Save.
/// </summary>
public class ESSmsSettingRepo : BOSet
{
    private ESSysLogRepo sysLogRepo;

    public ESSmsSettingRepo()
    {
        // The log repository is created before Init_ runs, so it already exists when Connect later
        // connects it.
        this.sysLogRepo = new ESSysLogRepo();
        this.Init_();
    }

    protected override void Init_()
    {
        // Every main field reuses the same display name, and flag-like properties such as IfUse,
        // EncodeUrl and ModemType are declared as integers, so ReadSetting and WriteSetting
        // convert them.
        base.SetMainTable("ES_SMSModem", "", "", "", "", "");
        // ModemName is a 20-character column and the only main field passed true as the sixth
        // argument; GetOne and AddNew both use the value 1 for it.
        base.AddFldInMain("ModemName", ESDataTypes.adChar, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("CommPort", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("Settings", ESDataTypes.adChar, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("HandShaking", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("SmsCCode", ESDataTypes.adChar, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("MaxLen", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("IfUse", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("Interval", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("RegionCode", ESDataTypes.adChar, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("KeepTime", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("KeepTimeUnit", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("TimeSpace", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("MaxNum", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("ModemType", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("SmsSenderType", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("SendSmsToUrl", ESDataTypes.adChar, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("SuccessFlag", ESDataTypes.adChar, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("EncodeUrl", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("PlatformInfo", ESDataTypes.adChar, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // ES_SysInfo is attached as a one-to-many sub table with save action none; this repository
        // writes it explicitly through Update2DB in AddNew and Update.
        base.AddSubTable("ES_SysInfo", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
        base.AddFldInSub("ES_SysInfo", "Id", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        base.AddFldInSub("ES_SysInfo", "UseSms", ESDataTypes.adInteger, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        base.AddFldInSub("ES_SysInfo", "SmsLogin", ESDataTypes.adInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        base.AddFldInSub("ES_SysInfo", "UpdTime", ESDataTypes.adDate, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
    }

    /// <summary>
    /// Both this repository and the log repository connect to the ESSystem database with the same
    /// connection state, so Save's log entry goes to that same database.
    /// </summary>
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, "ESSystem", "");
        this.sysLogRepo.Connect(st, "ESSystem", "");
    }

    /// <summary>
    /// Builds a setting from the loaded main-table row and marks it as existing, with OldModemName
    /// equal to the read ModemName so a later Save updates rather than inserts. IfUse and EncodeUrl
    /// become true for any non-zero integer, so a stored 2 gives true.
    /// </summary>
    private cESSmsSetting ReadSetting(int row = 0)
    {
        cESSmsSetting setting = new cESSmsSetting();
        setting.ExistsInDB = true;
        setting.ModemName = this.MainTable.GetFldValue<string>("ModemName", row, false);
        setting.OldModemName = setting.ModemName;
        setting.CommPort = this.MainTable.GetFldValue<int>("CommPort", row, false);
        setting.Settings = this.MainTable.GetFldValue<string>("Settings", row, false);
        setting.HandShaking = this.MainTable.GetFldValue<int>("HandShaking", row, false);
        setting.SmsCCode = this.MainTable.GetFldValue<string>("SmsCCode", row, false);
        setting.MaxLen = this.MainTable.GetFldValue<int>("MaxLen", row, false);
        setting.IfUse = this.MainTable.GetFldValue<int>("IfUse", row, false) != 0;
        setting.Interval = this.MainTable.GetFldValue<int>("Interval", row, false);
        setting.RegionCode = this.MainTable.GetFldValue<string>("RegionCode", row, false);
        setting.KeepTime = this.MainTable.GetFldValue<int>("KeepTime", row, false);
        setting.KeepTimeUnit = this.MainTable.GetFldValue<int>("KeepTimeUnit", row, false);
        setting.TimeSpace = this.MainTable.GetFldValue<int>("TimeSpace", row, false);
        setting.MaxNum = this.MainTable.GetFldValue<int>("MaxNum", row, false);
        // The stored integer is cast to CESEnum_ModemType as is, so the numbers in the column must
        // match the enum's values.
        setting.ModemType = (CESEnum_ModemType)this.MainTable.GetFldValue<int>("ModemType", row, false);
        setting.SmsSenderType = this.MainTable.GetFldValue<int>("SmsSenderType", row, false);
        setting.SendSmsToUrl = this.MainTable.GetFldValue<string>("SendSmsToUrl", row, false);
        setting.SuccessFlag = this.MainTable.GetFldValue<string>("SuccessFlag", row, false);
        setting.EncodeUrl = this.MainTable.GetFldValue<int>("EncodeUrl", row, false) != 0;
        setting.PlatformInfo = this.MainTable.GetFldValue<string>("PlatformInfo", row, false);
        // SmsLogin lives in ES_SysInfo: the sub table is filtered to Id 1, only the SmsLogin
        // column is fetched, and the value is compared with 1, so a stored 2 reads as false.
        BOTable table = this.SubTable("ES_SysInfo");
        table.SetFilter("Id", 1, "=", null, false);
        table.GetOne("SmsLogin", false);
        setting.SmsLogin = table.GetFldValue<int>("SmsLogin", 0, false) == 1;
        return setting;
    }

    /// <summary>
    /// Copies every property into the given main-table row and into the ES_SysInfo row; it only
    /// stages values, and AddNew or Update then push them to the database.
    /// </summary>
    private void WriteSetting(cESSmsSetting setting, int row = 0)
    {
        // ModemName is set with OldModemName passed as well, unlike the other fields, which take
        // only the new value.
        this.MainTable.SetFldValue("ModemName", setting.ModemName, setting.OldModemName, row, null, Enum_FldValueState.normal, true, false);
        this.MainTable.SetFldValue("CommPort", setting.CommPort, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("Settings", setting.Settings, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("HandShaking", setting.HandShaking, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("SmsCCode", setting.SmsCCode, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("MaxLen", setting.MaxLen, row, false, null, Enum_FldValueState.normal, true, false, true);
        // Booleans are written as 1 or 0 to match how ReadSetting interprets them.
        this.MainTable.SetFldValue("IfUse", setting.IfUse ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("Interval", setting.Interval, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("RegionCode", setting.RegionCode, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("KeepTime", setting.KeepTime, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("KeepTimeUnit", setting.KeepTimeUnit, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("TimeSpace", setting.TimeSpace, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("MaxNum", setting.MaxNum, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("ModemType", setting.ModemType, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("SmsSenderType", setting.SmsSenderType, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("SendSmsToUrl", setting.SendSmsToUrl, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("SuccessFlag", setting.SuccessFlag, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("EncodeUrl", setting.EncodeUrl ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("PlatformInfo", setting.PlatformInfo, row, false, null, Enum_FldValueState.normal, true, false, true);
        BOTable table = this.SubTable("ES_SysInfo");
        // Fixes the sub-table row's Id at 1, the row ReadSetting filters on, and the next line
        // copies IfUse into UseSms so both tables carry the same flag.
        table.SetFldValue("Id", 1, 1, 0, null, Enum_FldValueState.normal, true, false);
        table.SetFldValue("UseSms", setting.IfUse ? 1 : 0, 0, false, null, Enum_FldValueState.normal, true, false, true);
        table.SetFldValue("SmsLogin", setting.SmsLogin ? 1 : 0, 0, false, null, Enum_FldValueState.normal, true, false, true);
    }

    /// <summary>
    /// Returns the single settings row keyed by ModemName 1. A query failure is thrown, caught,
    /// recorded through SetErr and returned as null; if no row matches, the result is a blank
    /// setting with an empty OldModemName.
    /// </summary>
    public cESSmsSetting GetOne()
    {
        try
        {
            // Clears earlier values and filters first so a previous load or save does not leak
            // into this query.
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("ModemName", 1, "=", null, false);
            if (!this.MainTable.GetOne("", false))
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            if (this.MainTable.RecordNum == 0)
            {
                return new cESSmsSetting();
            }
            return this.ReadSetting(0);
        }
        catch (Exception exception)
        {
            base.SetErr("Error in ESSmsSettingRepo.GetOne:" + exception.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }

    /// <summary>
    /// Builds the verification SMS text for the given type. Only type 0 is handled; any other type,
    /// a failed settings read or unparsable PlatformInfo XML ends in SetErr and an empty string.
    /// </summary>
    public string MakeSmsTxt(int type, string sign, string verCode, int validPeriod, string appName)
    {
        string errMsg = "";
        try
        {
            cESSmsSetting setting = this.GetOne();
            if (type == 0)
            {
                // Sender type 0 or an empty PlatformInfo uses the template filled with sign, code
                // and validity period; otherwise the platform described in PlatformInfo picks the
                // template.
                if ((setting.SmsSenderType == 0) || string.IsNullOrEmpty(setting.PlatformInfo))
                {
                    int languageId = 21213;
                    string[] param = new string[] { sign, verCode, validPeriod.ToString() };
                    errMsg = base.GetErrMsg2(languageId, param);
                }
                else
                {
                    XmlDocument document = new XmlDocument();
                    // With XmlResolver set to null, the document does not resolve external
                    // resources while parsing the stored XML.
                    document.XmlResolver = null;
                    document.LoadXml(setting.PlatformInfo);
                    XmlElement element = (XmlElement) document.SelectSingleNode("root");
                    // platformId is read from the root element, with 0 passed as the fallback
                    // argument. Example: PlatformInfo <root platformId="6"/> takes the branch
                    // filled with the code and appName; any other id gets the code and validity
                    // period.
                    int platformId = Pubfunc.getNodeAttr(element, "platformId", 0);
                    if (platformId == 6)
                    {
                        int languageId = 21233;
                        string[] param = new string[] { verCode, appName };
                        errMsg = base.GetErrMsg2(languageId, param);
                    }
                    else
                    {
                        int languageId = 21232;
                        string[] param = new string[] { verCode, validPeriod.ToString() };
                        errMsg = base.GetErrMsg2(languageId, param);
                    }
                }
            }
            else
            {
                throw new Exception("unknow type");
            }
        }
        catch (Exception exception)
        {
            base.SetErr("Error in MakeSmsTxt:" + exception.Message, CESEnum_ErrType.Customed, "");
            errMsg = "";
        }
        return errMsg;
    }

    /// <summary>
    /// Writes the setting inside a transaction: an object marked ExistsInDB or carrying an
    /// OldModemName is updated, and anything else is inserted. After a commit it refreshes the
    /// object and logs the operation; any exception is recorded through SetErr and gives false.
    /// </summary>
    public bool Save(cESSmsSetting smsSetting)
    {
        bool fgDoTrans = false;
        try
        {
            this.ClearValuesAndFilter();
            // BeginTrans and CommitTrans update fgDoTrans by reference, and finally passes its
            // last value to EndTrans whether the save succeeded, returned false or threw.
            base.BeginTrans(ref fgDoTrans);
            if (smsSetting.ExistsInDB || !string.IsNullOrEmpty(smsSetting.OldModemName))
            {
                this.Update(smsSetting);
            }
            else
            {
                this.AddNew(smsSetting);
            }
            if (!base.CommitTrans(ref fgDoTrans))
            {
                return false;
            }
            // Refreshing only after the commit keeps a failed save from marking the object as
            // stored, and the log entry below is likewise written only for committed saves.
            smsSetting.RefreshByDB_();
            ESLogItem item = new ESLogItem(ResourceExternal.Name(36607), ResourceExternal.Name(36607), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            this.sysLogRepo.Add(item);
            return true;
        }
        catch (Exception exception)
        {
            base.SetErr("Error in ESSmsSettingRepo.Save:" + exception.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            base.EndTrans(fgDoTrans);
        }
    }

    /// <summary>
    /// Inserts a new main row, forcing ModemName to 1 so GetOne's filter finds it. The ES_SysInfo
    /// row is written with Update2DB, as in Update, rather than with Add2DB.
    /// </summary>
    private void AddNew(cESSmsSetting setting)
    {
        setting.ModemName = "1";
        this.WriteSetting(setting, 0);
        // A failed insert throws through ThrowError, which Save catches; the sub-table write is
        // then skipped and CommitTrans is never reached.
        if (!this.MainTable.Add2DB(-1, "", true, -1, false, true))
        {
            this.ThrowError(this.MainTable.ErrInfo);
        }
        BOTable table = this.SubTable("ES_SysInfo");
        if (!table.Update2DB(-1, "Id", "UseSms,SmsLogin"))
        {
            this.ThrowError(table.ErrInfo);
        }
    }

    /// <summary>
    /// Stages all values, then updates the main row and the ES_SysInfo row; either failure throws,
    /// so Save does not reach CommitTrans.
    /// </summary>
    private void Update(cESSmsSetting setting)
    {
        this.WriteSetting(setting, 0);
        if (!this.MainTable.Update2DB(-1, "", ""))
        {
            this.ThrowError(this.MainTable.ErrInfo);
        }
        BOTable table = this.SubTable("ES_SysInfo");
        if (!table.Update2DB(-1, "Id", "UseSms,SmsLogin"))
        {
            this.ThrowError(table.ErrInfo);
        }
    }
}
