/*
 * Reads and writes the single system-settings row (Id = 1) of the ES_SysInfo table in the ESSystem
 * database, plus the ES_SysOpInterval child rows. Init_ declares the columns, and private Fill
 * helpers map them to and from setting objects, turning stored 0/1 integers into booleans. Most
 * getters clear the table state, filter on Id = 1 and fetch a named column list with GetOne before
 * a read-side Fill helper builds the result. Setters open a transaction, fill the table through a
 * write-side helper, update only the listed columns, often add a log entry, and then commit.
 * Failures are caught, recorded with SetErr and returned as null, false or -1.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using ESBasic;
using System.Linq;
using System.IO;
using Newtonsoft.Json;

/// <summary>
/// Repository over the settings row. It depends on the BOSet base for table state, transactions and
/// error recording, so one instance holds one set of field values at a time, and each public method
/// resets that state before it starts.
/// </summary>
public class ESSysSettingRepo : BOSet
{
    /// <summary>
    /// Exact number of rows GetSysOpInteval expects in ES_SysOpInterval. Both fewer and more rows
    /// make it fail.
    /// </summary>
    const int SYS_OP_NUM = 6;
    /// <summary>
    /// Log repository used by most setters. It is connected in Connect with the same state as this
    /// repository, so it is only usable after Connect has run.
    /// </summary>
    private ESSysLogRepo m_LogRepo = new ESSysLogRepo();

    /// <summary>
    /// Init_ runs here, so the table and field layout exists before Connect or any query is called.
    /// </summary>
    public ESSysSettingRepo()
        : base()
    {
        this.Init_();
    }

    /// <summary>
    /// Hides the base Connect rather than overriding it. The otherDB and localDbKey arguments are
    /// ignored, because the database is always "ESSystem". A call made through a BOSet reference
    /// reaches the base method instead and leaves m_LogRepo unconnected.
    /// </summary>
    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, "ESSystem");
        // The log repository shares the connection state, so log entries added inside a setter use
        // the same server as the settings update.
        m_LogRepo.Connect(st);
    }

    /// <summary>
    /// Declares the schema. The column names given here are the exact strings that the GetOne and
    /// Update2DB lists and the Fill helpers must use. The numeric argument after the empty string
    /// is a length, for example 20 for Version or 2000 for Spec, and 0 is used for integers and for
    /// some strings.
    /// </summary>
    protected override void Init_()
    {
        // The main table lives in the ESSystem database, which is the same name Connect passes to
        // the base.
        this.SetMainTable("ES_SysInfo", "", "", "", "", "ESSystem");
        // Id is the only main-table field declared with the sixth argument true. Every read
        // filters on it and every write passes it as the key column, always with the value 1.
        this.AddFldInMain("Id", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false);
        // Most fields reuse the same display-name lookup, and some pass an empty string instead.
        // No method in this class reads the display name.
        this.AddFldInMain("UpdTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("Version", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false);       
        this.AddFldInMain("UseSmtp", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("SmtpServer", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("SmtpPort", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("SmtpAuth", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("SmtpUseSSL", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("SmtpMaxNum", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("EmailSender", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("EmailAddress", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("EmailPassword", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false);
        this.AddFldInMain("UseSMS", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("UseIM", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ImListenPort", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ImConnIpPort", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ImFileSend", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ImScreenShot", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        // EnableETalk has no display name, but FillImSetting reads it and the IM setters write it
        // like the other IM fields.
        this.AddFldInMain("EnableETalk", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("Spec", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000, false, CESEnum_SysId.none, false);
        this.AddFldInMain("SysPwd", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false);       
        this.AddFldInMain("TimeOut", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("TimeOutExceptionUsers", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000, false, CESEnum_SysId.none, false);
        // BinaryFile fields take extra arguments that end in a file name such as "LoginImage".
        // Their content is reached through GetFldSource when read and through the source argument
        // of SetFldValue when written, never as a plain value.
        this.AddFldInMain("LoginImage", ESDataTypes.BinaryFile, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "LoginImage");
        this.AddFldInMain("LoginNewsUrl", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false);
        this.AddFldInMain("LoginTitle", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false);
        // The custom icon is the second binary field. GetOption treats a non-empty source string
        // as meaning a custom icon is present.
        this.AddFldInMain("CustomIcon", ESDataTypes.BinaryFile, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "formIcon.ico");
        this.AddFldInMain("UseOtpAuth", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("OtpConfName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false);
        // OTP configuration is stored as a binary field, and OtpConfName above holds its name
        // separately.
        this.AddFldInMain("OtpConf", ESDataTypes.BinaryFile, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "otpConf");
        this.AddFldInMain("SavePwd", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);        
        this.AddFldInMain("UseNFS", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        // Header image for the login window. GetOption fetches it only when not running on the
        // web.
        this.AddFldInMain("LoginHeaderImage", ESDataTypes.BinaryFile, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "loginHeaderImage");
        this.AddFldInMain("LoginWindowCaption", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false);
        this.AddFldInMain("RegUserEnabled", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("RegEmailRequired", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("RegEmailNotify", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ResetPwd", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("HasLoginTitle", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ShowAutoLogin", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ConsolidatedAccount", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        // NickName is declared here but belongs to the SMTP group: FillSmtpSetting reads it and
        // SetSmtp writes it.
        this.AddFldInMain("NickName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("DomainName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("AllowUrlRequest", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("SmsVerifyType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("SmsVerifyLength", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("SmsVerifyIgnoreCase", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("LoginFp", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("IpList", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("FWSyscode", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("FWUrl", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false);
        // MaintainUser is fetched by GetOption and read by FillSetting, but the write-side
        // FillSetting does not set it.
        this.AddFldInMain("MaintainUser", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("Ads", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false);
        // TaskErrRemind holds text of up to 2000 characters and is read and written through the
        // general option set.
        this.AddFldInMain("TaskErrRemind", ESDataTypes.String, "", "", 2000, false, CESEnum_SysId.none, false);
        this.AddFldInMain("UseShareDoc", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ShareDocSvrListenPort", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ShareDocSvrIpPort", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ShareDocUseSSL", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ShareDocSvrSSLPort", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ShareDocSvrSSLIpPort", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ShareDocSvrSSLCertFile", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false);
        this.AddFldInMain("ShareDocSvrSSLKeyFile", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false);
        this.AddFldInMain("SmsLogin", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("AdminCantViewLog", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("AdminCantDelLog", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("DBManageTool", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false);
        // The AI group, from UseAi to McpSvrUrl, is handled only by GetAiSetting and SetAiSetting.
        this.AddFldInMain("UseAi", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("AiUrl", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false);
        this.AddFldInMain("AimPort", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("AimPortSSL", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("McpSvrUrl", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCDefaultCulture", ESDataTypes.String, "", "", 10, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCLinkURLEncode", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCHost", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCPort", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCDefalutApp", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCDefaultUser", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCUseGlobalLoginUI", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCRequestMainURL", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCExternalVerify", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCPortalSource", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCPortalSecretKey", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCWebSocketType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCWebSocketPort", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCLoginStatusVerify", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCVerifyCodeAtLogin", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCVerifyCodeCharCount", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCVerifyCodeType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCVerifyCodeUpLow", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCShowNews", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCProxyServer", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCProxyPort", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCProxyUser", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCProxyPwd", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCProxyDomain", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCMbWebUrl", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCMbIP", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCTxMapAppName", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("WCTxMapKey", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false);
        this.AddFldInMain("HideESHelper", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);

        // Child table that holds one row per operation id, in a one-to-many relation to the main
        // row and in the same database.
        this.AddSubTable("ES_SysOpInterval", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "ESSystem");
        // OpId is the key of the child rows. FillSubSysOpInteval passes the key twice, the same
        // pattern the main row uses for Id.
        this.AddFldInSub("ES_SysOpInterval", "OpId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.none, false);
        this.AddFldInSub("ES_SysOpInterval", "Interval", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false);
        // UpdTime is declared, but FillSubSysOpInteval does not set it.
        this.AddFldInSub("ES_SysOpInterval", "UpdTime", ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false);
    }

    /// <summary>
    /// Left empty. The conversion between table rows and setting objects is done by the Fill
    /// helpers instead.
    /// </summary>
    protected override void SetBO_()
    {
    }

    protected override void GetBO_()
    {
    }

    #region Help

    /// <summary>
    /// Builds a cESSysSetting from row rowNum of MainTable. A preceding GetOne must have fetched
    /// the columns the caller relies on. The object is marked ExistsInDB, and hnk is copied from
    /// Id.
    /// </summary>
    private cESSysSetting FillSetting(int rowNum = 0)
    {
        cESSysSetting oSetting = new cESSysSetting();
        oSetting.ExistsInDB = true;
        oSetting.Id = this.MainTable.GetFldValue<int>("Id", rowNum, false);
        oSetting.hnk = oSetting.Id;
        // Flags converted with "== 0 ? false : true" count any non-zero value as true. For
        // example, a stored 2 in UseSMS yields UseSms = true.
        oSetting.UseSms = this.MainTable.GetFldValue<int>("UseSMS", rowNum, false) == 0 ? false : true;
        oSetting.UseIm = this.MainTable.GetFldValue<int>("UseIM", rowNum, false) == 0 ? false : true;
        oSetting.UseSmtp = this.MainTable.GetFldValue<int>("UseSmtp", rowNum, false) == 0 ? false : true;
        oSetting.Spec = this.MainTable.GetFldValue<string>("Spec", rowNum, false);
        oSetting.SysPwd = this.MainTable.GetFldValue<string>("SysPwd", rowNum, false);
        oSetting.TimeOut = this.MainTable.GetFldValue<int>("TimeOut", rowNum, false);
        oSetting.TimeOutExceptionUsers = this.MainTable.GetFldValue<string>("TimeOutExceptionUsers", rowNum, false);        
        // The binary source is converted to a string, so an empty string means no file. GetOption
        // and GetMbOption rely on that to set their Custom*Img and CustomIcon flags.
        oSetting.LoginImage = this.MainTable.GetFldSource("LoginImage", rowNum).ToString();
        oSetting.LoginNewsUrl = this.MainTable.GetFldValue<string>("LoginNewsUrl", rowNum, false);
        oSetting.LoginTitle = this.MainTable.GetFldValue<string>("LoginTitle", rowNum, false);
        oSetting.CustomIcon = this.MainTable.GetFldSource("CustomIcon", rowNum).ToString();
        oSetting.UseOtpAuth = this.MainTable.GetFldValue<int>("UseOtpAuth", rowNum, false) == 0 ? false : true;
        oSetting.OtpConfName = this.MainTable.GetFldValue<string>("OtpConfName", rowNum, false);
        oSetting.OtpConf = this.MainTable.GetFldSource("OtpConf", rowNum).ToString();
        oSetting.SavePwdAllowed = this.MainTable.GetFldValue<int>("SavePwd", rowNum, false) == 0 ? false : true;        
        oSetting.UseNfs = this.MainTable.GetFldValue<int>("UseNFS", rowNum, false) == 0 ? false : true;
        oSetting.LoginHeaderImage = this.MainTable.GetFldSource("LoginHeaderImage", rowNum).ToString();
        oSetting.LoginWindowCaption = this.MainTable.GetFldValue<string>("LoginWindowCaption", rowNum, false);
        oSetting.RegUserEnabled = this.MainTable.GetFldValue<int>("RegUserEnabled", rowNum, false) == 0 ? false : true;
        oSetting.RegEmailRequired = this.MainTable.GetFldValue<int>("RegEmailRequired", rowNum, false) == 0 ? false : true;
        oSetting.RegEmailNotify = this.MainTable.GetFldValue<int>("RegEmailNotify", rowNum, false) == 0 ? false : true;
        oSetting.ResetPwd = this.MainTable.GetFldValue<int>("ResetPwd", rowNum, false) == 0 ? false : true;
        oSetting.HasLoginTitle = this.MainTable.GetFldValue<int>("HasLoginTitle", rowNum, false) == 0 ? false : true;
        oSetting.ShowAutoLogin = this.MainTable.GetFldValue<int>("ShowAutoLogin", rowNum, false) == 0 ? false : true;
        oSetting.ConsolidatedAccount = this.MainTable.GetFldValue<int>("ConsolidatedAccount", rowNum, false) == 0 ? false : true;        
        oSetting.DomainName = this.MainTable.GetFldValue<string>("DomainName", rowNum, false);
        oSetting.AllowUrlRequest = this.MainTable.GetFldValue<string>("AllowUrlRequest", rowNum, false);
        oSetting.SmsVerifyType = this.MainTable.GetFldValue<int>("SmsVerifyType", rowNum, false);
        oSetting.SmsVerifyLength = this.MainTable.GetFldValue<int>("SmsVerifyLength", rowNum, false);
        // The flags from here on use "== 1 ? true : false", so only exactly 1 counts as true. A
        // stored 2 in SmsVerifyIgnoreCase gives false, while the same 2 in UseSMS above gives
        // true.
        oSetting.SmsVerifyIgnoreCase = this.MainTable.GetFldValue<int>("SmsVerifyIgnoreCase", rowNum, false) == 1 ? true : false;
        oSetting.LoginFp = this.MainTable.GetFldValue<int>("LoginFp", rowNum, false) == 1 ? true : false;
        oSetting.IpList = this.MainTable.GetFldValue<string>("IpList", rowNum, false);
        oSetting.MaintainUser = this.MainTable.GetFldValue<int>("MaintainUser", rowNum, false) == 1 ? true : false;
        oSetting.Ads = this.MainTable.GetFldValue<string>("Ads", rowNum, false);
        oSetting.TaskErrRemind = this.MainTable.GetFldValue<string>("TaskErrRemind", rowNum, false);
        oSetting.SmsLogin = this.MainTable.GetFldValue<int>("SmsLogin", rowNum, false) == 1 ? true : false;
        oSetting.AdminCantViewLog = this.MainTable.GetFldValue<int>("AdminCantViewLog", rowNum, false) == 1 ? true : false;
        oSetting.AdminCantDelLog = this.MainTable.GetFldValue<int>("AdminCantDelLog", rowNum, false) == 1 ? true : false;
        oSetting.DBManageTool = this.MainTable.GetFldValue<string>("DBManageTool", rowNum, false);
        // Version is only ever read. No write-side helper in this class sets it.
        oSetting.Version = this.MainTable.GetFldValue<string>("Version", rowNum, false);
        oSetting.HideESHelper = this.MainTable.GetFldValue<int>("HideESHelper", rowNum, false) == 1 ? true : false;

        return oSetting;
    }
    /// <summary>
    /// Builds the SMTP settings from row rowNum. GetSmtp fetches exactly the ten columns read here.
    /// </summary>
    private ESSmtpSetting FillSmtpSetting(int rowNum = 0)
    {
        ESSmtpSetting oSetting = new ESSmtpSetting();
        oSetting.UseSmtp = this.MainTable.GetFldValue<int>("UseSmtp", rowNum, false) == 0 ? false : true;
        oSetting.SmtpServer = this.MainTable.GetFldValue<string>("SmtpServer", rowNum, false);
        oSetting.SmtpPort = this.MainTable.GetFldValue<int>("SmtpPort", rowNum, false);
        oSetting.SmtpAuth = this.MainTable.GetFldValue<int>("SmtpAuth", rowNum, false);
        oSetting.UseSSL = this.MainTable.GetFldValue<int>("SmtpUseSSL", rowNum, false) == 0 ? false : true;
        // The column EmailSender maps to the property EmailAccount, and SetSmtp maps it back the
        // same way.
        oSetting.EmailAccount = this.MainTable.GetFldValue<string>("EmailSender", rowNum, false);
        oSetting.EmailAddress = this.MainTable.GetFldValue<string>("EmailAddress", rowNum, false);
        oSetting.EmailPassword = this.MainTable.GetFldValue<string>("EmailPassword", rowNum, false);
        oSetting.SmtpMaxNum = this.MainTable.GetFldValue<int>("SmtpMaxNum", rowNum, false);
        oSetting.NickName = this.MainTable.GetFldValue<string>("NickName", rowNum, false);
        return oSetting;
    }
    /// <summary>
    /// Returns a fresh cESSysSetting that carries only FWSyscode and FWUrl. Its other properties
    /// keep their defaults, and ExistsInDB is not set, so the result is not a full settings object.
    /// </summary>
    private cESSysSetting FillFW(int rowNum = 0)
    {
        cESSysSetting oSetting = new cESSysSetting();        
        oSetting.FWSyscode = this.MainTable.GetFldValue<string>("FWSyscode", rowNum, false);
        oSetting.FWUrl = this.MainTable.GetFldValue<string>("FWUrl", rowNum, false);
        return oSetting;
    }
    /// <summary>
    /// Builds the IM settings from the six columns that GetIm fetches. Every flag here treats any
    /// non-zero value as true.
    /// </summary>
    private ESImSetting FillImSetting(int rowNum = 0)
    {
        ESImSetting oSetting = new ESImSetting();
        oSetting.UseIm = this.MainTable.GetFldValue<int>("UseIm", rowNum, false) == 0 ? false : true;
        oSetting.ImListenPort = this.MainTable.GetFldValue<int>("ImListenPort", rowNum, false);
        oSetting.ImConnIpPort = this.MainTable.GetFldValue<string>("ImConnIpPort", rowNum, false);
        oSetting.EnableETalk = this.MainTable.GetFldValue<int>("EnableETalk", rowNum, false) == 0 ? false : true;
        oSetting.ImFileSend = this.MainTable.GetFldValue<int>("ImFileSend", rowNum, false) == 0 ? false : true;
        oSetting.ImScreenShot = this.MainTable.GetFldValue<int>("ImScreenShot", rowNum, false) == 0 ? false : true;
        return oSetting;
    }
    /// <summary>
    /// Builds the share-document settings from the eight columns that GetShareDocSetting fetches,
    /// covering the plain and SSL endpoints and the certificate and key file names.
    /// </summary>
    private ESShareDocSetting FillShareDocSetting(int rowNum = 0)
    {
        ESShareDocSetting oSetting = new ESShareDocSetting();        
        oSetting.UseShareDoc = this.MainTable.GetFldValue<int>("UseShareDoc", rowNum, false) == 0 ? false : true;
        oSetting.ShareDocSvrListenPort = this.MainTable.GetFldValue<int>("ShareDocSvrListenPort", rowNum, false);
        oSetting.ShareDocSvrIpPort = this.MainTable.GetFldValue<string>("ShareDocSvrIpPort", rowNum, false);
        oSetting.ShareDocUseSSL = this.MainTable.GetFldValue<int>("ShareDocUseSSL", rowNum, false) == 0 ? false : true; ;
        oSetting.ShareDocSvrSSLPort = this.MainTable.GetFldValue<int>("ShareDocSvrSSLPort", rowNum, false);
        oSetting.ShareDocSvrSSLIpPort = this.MainTable.GetFldValue<string>("ShareDocSvrSSLIpPort", rowNum, false);
        oSetting.ShareDocSvrSSLCertFile = this.MainTable.GetFldValue<string>("ShareDocSvrSSLCertFile", rowNum, false);
        oSetting.ShareDocSvrSSLKeyFile = this.MainTable.GetFldValue<string>("ShareDocSvrSSLKeyFile", rowNum, false);
        return oSetting;
    }
    /// <summary>
    /// Write-side overload: copies the IM settings into MainTable so that SetIm can update them.
    /// Booleans are stored as 1 or 0, and no row number is passed, unlike the rowNum form of
    /// FillSetting.
    /// </summary>
    private void FillImSetting(ESImSetting oSetting)
    {
        // The key is set with the value given twice. The object cast selects the overload whose
        // third parameter is object, and the same form appears in every single-group writer.
        this.MainTable.SetFldValue("Id", 1, (object)1);
        this.MainTable.SetFldValue("UseIm", oSetting.UseIm ? 1 : 0);
        this.MainTable.SetFldValue("ImListenPort", oSetting.ImListenPort);
        this.MainTable.SetFldValue("ImConnIpPort", oSetting.ImConnIpPort);
        this.MainTable.SetFldValue("EnableETalk", oSetting.EnableETalk ? 1 : 0);
        this.MainTable.SetFldValue("ImFileSend", oSetting.ImFileSend ? 1 : 0);
        this.MainTable.SetFldValue("ImScreenShot", oSetting.ImScreenShot ? 1 : 0);
    }
    /// <summary>
    /// Copies the share-document settings into MainTable for SetShareDoc. It follows the same Id =
    /// 1 key form and 1/0 boolean encoding as the IM writer.
    /// </summary>
    private void FillShareDocSetting(ESShareDocSetting oSetting)
    {
        this.MainTable.SetFldValue("Id", 1, (object)1);
        this.MainTable.SetFldValue("UseShareDoc", oSetting.UseShareDoc ? 1 : 0);
        this.MainTable.SetFldValue("ShareDocSvrListenPort", oSetting.ShareDocSvrListenPort);
        this.MainTable.SetFldValue("ShareDocSvrIpPort", oSetting.ShareDocSvrIpPort);
        this.MainTable.SetFldValue("ShareDocUseSSL", oSetting.ShareDocUseSSL ? 1 : 0);
        this.MainTable.SetFldValue("ShareDocSvrSSLPort", oSetting.ShareDocSvrSSLPort);
        this.MainTable.SetFldValue("ShareDocSvrSSLIpPort", oSetting.ShareDocSvrSSLIpPort);
        this.MainTable.SetFldValue("ShareDocSvrSSLCertFile", oSetting.ShareDocSvrSSLCertFile);
        this.MainTable.SetFldValue("ShareDocSvrSSLKeyFile", oSetting.ShareDocSvrSSLKeyFile);
    }
    /// <summary>
    /// Write-side overload for the general options, targeting row rowNum. It sets more columns than
    /// SetOption's update list names, and only listed columns reach the database.
    /// </summary>
    private void FillSetting(cESSysSetting oSetting, int rowNum = 0)
    {
        // Here the key is set with rowNum, so it targets the same row as the fields below.
        this.MainTable.SetFldValue("Id", 1, 1, rowNum);
        this.MainTable.SetFldValue("UseSMS", oSetting.UseSms ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("UseIM", oSetting.UseIm ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("Spec", oSetting.Spec, rowNum);
        // SysPwd is copied unchanged. Unlike SetPwd, nothing is hashed or encrypted here, so the
        // caller must already hold the stored form.
        this.MainTable.SetFldValue("SysPwd", oSetting.SysPwd, rowNum);
        this.MainTable.SetFldValue("TimeOut", oSetting.TimeOut, rowNum);
        this.MainTable.SetFldValue("TimeOutExceptionUsers", oSetting.TimeOutExceptionUsers, rowNum);        
        // Binary fields get an empty value. The path or source string held in the setting object
        // goes in the fifth argument, which mirrors the GetFldSource read in FillSetting.
        this.MainTable.SetFldValue("LoginImage", "", rowNum, false, oSetting.LoginImage);
        this.MainTable.SetFldValue("LoginNewsUrl", oSetting.LoginNewsUrl, rowNum);
        this.MainTable.SetFldValue("LoginTitle", oSetting.LoginTitle, rowNum);
        this.MainTable.SetFldValue("CustomIcon", "", rowNum, false, oSetting.CustomIcon);
        this.MainTable.SetFldValue("UseOtpAuth", oSetting.UseOtpAuth ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("OtpConfName", oSetting.OtpConfName, rowNum);
        this.MainTable.SetFldValue("OtpConf", "", rowNum, false, oSetting.OtpConf);
        this.MainTable.SetFldValue("SavePwd", oSetting.SavePwdAllowed ? 1 : 0, rowNum);        
        this.MainTable.SetFldValue("UseNFS", oSetting.UseNfs ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("LoginHeaderImage", "", rowNum, false, oSetting.LoginHeaderImage);
        this.MainTable.SetFldValue("LoginWindowCaption", oSetting.LoginWindowCaption, rowNum);
        this.MainTable.SetFldValue("RegUserEnabled", oSetting.RegUserEnabled ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("RegEmailRequired", oSetting.RegEmailRequired ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("RegEmailNotify", oSetting.RegEmailNotify ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("ResetPwd", oSetting.ResetPwd ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("HasLoginTitle", oSetting.HasLoginTitle ? 1 : 0, rowNum);        
        this.MainTable.SetFldValue("ShowAutoLogin", oSetting.ShowAutoLogin ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("ConsolidatedAccount", oSetting.ConsolidatedAccount ? 1 : 0, rowNum);        
        this.MainTable.SetFldValue("DomainName", oSetting.DomainName, rowNum);
        this.MainTable.SetFldValue("AllowUrlRequest", oSetting.AllowUrlRequest, rowNum);
        this.MainTable.SetFldValue("SmsVerifyType", oSetting.SmsVerifyType, rowNum);
        this.MainTable.SetFldValue("SmsVerifyLength", oSetting.SmsVerifyLength, rowNum);
        this.MainTable.SetFldValue("SmsVerifyIgnoreCase", oSetting.SmsVerifyIgnoreCase ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("LoginFp", oSetting.LoginFp ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("IpList", oSetting.IpList, rowNum);
        
        // MaintainUser is not written between IpList and Ads. The read side fetches it, but this
        // helper leaves it unchanged.
        this.MainTable.SetFldValue("Ads", oSetting.Ads, rowNum);
        this.MainTable.SetFldValue("TaskErrRemind", oSetting.TaskErrRemind, rowNum);
        this.MainTable.SetFldValue("SmsLogin", oSetting.SmsLogin ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("AdminCantViewLog", oSetting.AdminCantViewLog ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("AdminCantDelLog", oSetting.AdminCantDelLog ? 1 : 0, rowNum);
        this.MainTable.SetFldValue("DBManageTool", oSetting.DBManageTool, rowNum);
        // DBManageTool and SmsLogin are set here, yet SetOption's update list omits both.
        // DBManageTool is saved through SetManageTool instead.
        this.MainTable.SetFldValue("HideESHelper", oSetting.HideESHelper ? 1 : 0, rowNum);
    }
    /// <summary>
    /// Copies the SMTP settings into MainTable for SetSmtp, mapping EmailAccount back to the
    /// EmailSender column.
    /// </summary>
    private void FillSmtpSetting(ESSmtpSetting setting)
    {
        this.MainTable.SetFldValue("Id", 1, (object)1);
        this.MainTable.SetFldValue("UseSmtp", setting.UseSmtp ? 1 : 0);
        this.MainTable.SetFldValue("SmtpServer", setting.SmtpServer);
        this.MainTable.SetFldValue("SmtpPort", setting.SmtpPort);
        this.MainTable.SetFldValue("SmtpAuth", setting.SmtpAuth);
        this.MainTable.SetFldValue("SmtpUseSSL", setting.UseSSL ? 1 : 0);
        this.MainTable.SetFldValue("EmailSender", setting.EmailAccount);
        this.MainTable.SetFldValue("EmailAddress", setting.EmailAddress);
        // EmailPassword alone uses the long overload, with row 0, a null source, normal state and
        // a final false. Every other field here uses the short form.
        this.MainTable.SetFldValue("EmailPassword", setting.EmailPassword, 0, false, null, Enum_FldValueState.normal, false);
        this.MainTable.SetFldValue("SmtpMaxNum", setting.SmtpMaxNum);
        this.MainTable.SetFldValue("NickName", setting.NickName);
    }
    /// <summary>
    /// Writes each dictionary entry into consecutive child rows from 0 upward, in enumeration
    /// order. For example, {1: 30, 2: 60} gives row 0 OpId 1 Interval 30 and row 1 OpId 2 Interval
    /// 60. An empty dictionary writes no rows.
    /// </summary>
    private void FillSubSysOpInteval(Dictionary<int, int> sysOpInteVal)
    {
        BOTable subTbl = this.SubTable("ES_SysOpInterval");
        int count = 0;
        foreach (var item in sysOpInteVal)
        {
            subTbl.SetFldValue("OpId", item.Key, item.Key, count);
            subTbl.SetFldValue("Interval", item.Value, count);
            count++;
        }
    }
    #endregion

    #region 事件接口

    
    /// <summary>
    /// Loads every child row and maps OpId to Interval. The result is returned only when there are
    /// exactly SYS_OP_NUM rows; otherwise it is null and an error is recorded.
    /// </summary>
    public Dictionary<CESEnum_SysOpInterval, int> GetSysOpInteval()
    {
        try
        {
            BOTable subTbl = this.SubTable("ES_SysOpInterval");
            // A failed load is turned into an exception, so it ends in the catch below and returns
            // null.
            if (!subTbl.GetList())
            {
                ThrowError(subTbl.ErrInfo);
            }
            // With 5 or 7 rows the method sets a custom error and returns null, and no dictionary
            // is built.
            if (subTbl.RecordNum != SYS_OP_NUM)
            {
                this.SetErr("选项数量不足 @。", -1, CESEnum_ErrType.Customed);
                return null;
            }

            Dictionary<CESEnum_SysOpInterval, int> op = new Dictionary<CESEnum_SysOpInterval, int>();
            for (int i = 0; i < subTbl.RecordNum; i++)
            {
                // OpId is cast straight to CESEnum_SysOpInterval without a range check. A
                // duplicated OpId makes Dictionary.Add throw, and the catch turns that into null.
                op.Add((CESEnum_SysOpInterval)(subTbl.GetFldValue<int>("OpId", i)), subTbl.GetFldValue<int>("Interval", i));
            }
            return op;
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.GetSysOpInteval:" + ec.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// Saves the intervals inside a transaction and then adds a log entry. bTrans is passed by
    /// reference, so BeginTrans and CommitTrans can change it, and EndTrans in finally receives its
    /// last value on every exit, including the catch.
    /// </summary>
    public bool SaveSysOpInteval(Dictionary<int, int> sysOpInteVal)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            // Clearing first discards values left by an earlier call, so only the entries filled
            // below are present when Update2DB runs.
            this.ClearValuesAndFilter();
            BOTable subTbl = this.SubTable("ES_SysOpInterval");
            this.FillSubSysOpInteval(sysOpInteVal);           

            // The child table is updated directly, not through MainTable.
            subTbl.Update2DB();

            //添加日志
            ESSysLogRepo logRepo = new ESSysLogRepo();
            // This method connects a new ESSysLogRepo with the current state instead of using
            // m_LogRepo. It therefore works even when m_LogRepo was never connected.
            logRepo.Connect(this.st);
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(36619),
                ResourceExternal.Name(36619), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            logRepo.Add(logItem);


            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.SaveSysOpInteval:" + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }
    /// <summary>
    /// Fetches the SMTP columns of the settings row and converts them. On any failure it returns
    /// null, with the reason recorded through SetErr.
    /// </summary>
    public ESSmtpSetting GetSmtp()
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", 1);
            // This list must include every column FillSmtpSetting reads. When adding an SMTP
            // field, extend this list, the reader and the column list in SetSmtp together.
            bool b = this.MainTable.GetOne("UseSmtp,SmtpServer,SmtpPort,SmtpAuth,SmtpUseSSL,SmtpMaxNum,EmailSender,EmailAddress,EmailPassword,NickName");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            return this.FillSmtpSetting();
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.GetSmtp: " + ec.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// Writes the SMTP settings to the row with Id = 1 and logs the change. It returns false on
    /// failure, and EndTrans in finally closes the transaction either way.
    /// </summary>
    public bool SetSmtp(ESSmtpSetting smtpSetting)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();           
            this.FillSmtpSetting(smtpSetting);
            // The -1 argument and the "Id" key come before the columns to write. Only the ten
            // names in this list are updated, and all other columns of the row stay as stored.
            bool b = this.MainTable.Update2DB(-1, "Id", "UseSmtp,SmtpServer,SmtpPort,SmtpAuth,SmtpUseSSL,EmailSender,EmailAddress,EmailPassword,SmtpMaxNum,NickName");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            //添加日志
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(36606),
                ResourceExternal.Name(36606), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            // The log entry is added after the update but before CommitTrans. If adding it throws,
            // the method reports false through the catch.
            m_LogRepo.Add(logItem);

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.SetSmtp:" + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }
    /// <summary>
    /// Returns the stored TimeOut value. -1 signals a failure, so a stored -1 cannot be told apart
    /// from an error without checking the recorded error.
    /// </summary>
    public int GetTimeOut()
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", 1);
            bool b = this.MainTable.GetOne("TimeOut");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            return this.MainTable.GetFldValue<int>("TimeOut", 0, false);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRpo.GetTimeOut:" + ec.Message, CESEnum_ErrType.Customed);           
            return -1;
        }
    }   
    /// <summary>
    /// Fetches the six IM columns and converts them through FillImSetting. It returns null on any
    /// failure.
    /// </summary>
    public ESImSetting GetIm()
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", 1);
            bool b = this.MainTable.GetOne("UseIm,ImListenPort,ImConnIpPort,ImFileSend,EnableETalk,ImScreenShot");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            return this.FillImSetting();
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.GetIm: " + ec.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// Fetches the eight share-document columns and converts them through FillShareDocSetting. It
    /// returns null on any failure.
    /// </summary>
    public ESShareDocSetting GetShareDocSetting()
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", 1);
            bool b = this.MainTable.GetOne("UseShareDoc,ShareDocSvrListenPort,ShareDocSvrIpPort,ShareDocUseSSL,ShareDocSvrSSLPort,ShareDocSvrSSLIpPort,ShareDocSvrSSLCertFile,ShareDocSvrSSLKeyFile");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            return this.FillShareDocSetting();
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.GetShareDocSetting: " + ec.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// Writes the IM settings and logs the change, following the same transaction pattern as
    /// SetSmtp. The update list matches the six columns FillImSetting sets.
    /// </summary>
    public bool SetIm(ESImSetting im)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();
            this.FillImSetting(im);
            bool b = this.MainTable.Update2DB(-1, "Id", "UseIm,ImListenPort,ImConnIpPort,ImFileSend,EnableETalk,ImScreenShot");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            //添加日志
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(36608),
                ResourceExternal.Name(36608), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            m_LogRepo.Add(logItem);

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.SetIm:" + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }
    /// <summary>
    /// Writes the share-document settings and logs the change. Unlike the other setters, the log
    /// text comes from LoadResString, which is given a literal fallback text.
    /// </summary>
    public bool SetShareDoc(ESShareDocSetting x)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();
            this.FillShareDocSetting(x);
            // All eight share-document columns are listed, matching what FillShareDocSetting sets.
            bool b = this.MainTable.Update2DB(-1, "Id", "UseShareDoc,ShareDocSvrListenPort,ShareDocSvrIpPort,ShareDocUseSSL,ShareDocSvrSSLPort,ShareDocSvrSSLIpPort,ShareDocSvrSSLCertFile,ShareDocSvrSSLKeyFile");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            //添加日志
            ESLogItem logItem = new ESLogItem(ResourceExternal.LoadResString(36623, "设置共享文档"),
                ResourceExternal.LoadResString(36623,"设置共享文档"), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            m_LogRepo.Add(logItem);

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.SetIm:" + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }   

    /// <summary>
    /// Compares a password with the stored SysPwd. When md5 is true, pwd is taken as an already
    /// hashed string and only uppercased. Otherwise it is passed through DBHelper.SM3_Str. Either
    /// result must equal the decrypted stored value.
    /// </summary>
    public bool CheckPwd(string pwd,bool md5 = false)
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFldValue("Id", 1, 1);

            bool b = this.MainTable.GetOne("SysPwd");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            // The stored value is read from row 0, the row GetOne just filled.
            string pwdInDb = this.MainTable.GetFldValue<string>("SysPwd", 0, false);           

            //没有密码要求
            if (string.IsNullOrEmpty(pwdInDb) && string.IsNullOrEmpty(pwd)) return true;

            //解密的
            pwdInDb = DBHelper.DecryptSM4(pwdInDb, "");

            // Decryption runs before this comparison, because the stored form is the encrypted
            // hash that SetPwd writes. A mismatch records error 30034 and returns false.
            if ((md5 ? pwd.ToUpper() : DBHelper.SM3_Str(pwd)) != pwdInDb)
            {
                this.SetErr(30034);                
                return false;
            }

            return true;
        }
        catch (Exception ec)
        {
            this.SetErr("Error In ES_SysInfoRepo.CheckPwd: " + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }
    /// <summary>
    /// Changes the system password only after CheckPwd accepts oldPwd, using the non-md5 path. The
    /// check runs before the transaction opens, so a wrong old password never opens a transaction.
    /// </summary>
    public bool SetPwd(string oldPwd, string newPwd)
    {
        bool bTrans = false;
        try
        {
            if (!this.CheckPwd(oldPwd))
            {
                // This replaces whatever error CheckPwd recorded with error 36605.
                this.SetErr(36605);                
                return false;
            }

            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();
            this.MainTable.SetFldValue("Id", 1, (object)1);
            // The new password is stored as EncryptSM4 applied to SM3_Str(newPwd). That is the
            // form CheckPwd decrypts and compares against, so both methods must change together.
            this.MainTable.SetFldValue("SysPwd", DBHelper.EncryptSM4(DBHelper.SM3_Str(newPwd), ""));
            bool b = this.MainTable.Update2DB(-1, "Id", "SysPwd");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            //添加日志
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(36609),
                ResourceExternal.Name(36609), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            m_LogRepo.Add(logItem);

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSetting.SetPwd: " + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }
    /// <summary>
    /// Resets the system password without the old one. The caller must instead supply the database
    /// password, which is checked by opening a test connection, and then the same hashed form as in
    /// SetPwd is written and logged.
    /// </summary>
    public bool ForgotPwd(string dbPwd, string newPwd)
    {
        bool bTrans = false;
        try
        {    
            //校验数据库连接密码        
            ServerIni serverIni = new ServerIni();
            // server.ini is read from the application base directory, and its DBMS type, server,
            // port, user, driver and entry database are used for the test connection.
            serverIni.Read((AppDomain.CurrentDomain.BaseDirectory + "server.ini"));
            // The supplied password is passed through DBHelper.EncryptInner before CanConnect
            // receives it, so CanConnect takes the password in that form.
            string pwd = DBHelper.EncryptInner(dbPwd);            
            CLDBCommon.DBAgent agent = new CLDBCommon.DBAgent();
            // The test targets the ESSystem database. If it fails, the agent's error text is
            // recorded and the method returns before any transaction opens.
            bool connected = agent.CanConnect(serverIni.dbmsType, serverIni.dbServer, serverIni.dbPort, "ESSystem", serverIni.dbUid, pwd,true, serverIni.driverType, DBHelper.GetDBDriver(serverIni.dbmsType), "", "", serverIni.entryDb);
            if (!connected)
            {
                this.SetErr(agent.ErrDesc, CESEnum_ErrType.Customed);
                return false;
            }

            //更改系统密码
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();
            this.MainTable.SetFldValue("Id", 1, (object)1);
            this.MainTable.SetFldValue("SysPwd", DBHelper.EncryptSM4(DBHelper.SM3_Str(newPwd), ""));
            bool b = this.MainTable.Update2DB(-1, "Id", "SysPwd");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            //添加日志
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(36609),
                ResourceExternal.Name(36609), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            m_LogRepo.Add(logItem);

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSetting.ForgotPwd: " + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }
    /// <summary>
    /// Copies the login image into the IESWeb folder and passes the login screen options to
    /// CustomSetting.SetMbUiSetting. It returns true only when the fetch, the file copy and the
    /// settings call all succeed.
    /// </summary>
    public bool GetMbOption()
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", 1);
            bool b = this.MainTable.GetOne("LoginNewsUrl,LoginTitle,LoginWindowCaption,SavePwd,LoginImage,Version");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            //移到webExe目录
            string loginImage = this.MainTable.GetFldSource("LoginImage", 0).ToString();

            // The old copy is deleted first because File.Copy without an overwrite flag throws
            // when the destination exists. File.Delete does not throw when the file itself is
            // missing.
            File.Delete(AppDomain.CurrentDomain.BaseDirectory + Path.DirectorySeparatorChar + "IESWeb" + Path.DirectorySeparatorChar + "loginImage");
            string loginImagePath = AppDomain.CurrentDomain.BaseDirectory + Path.DirectorySeparatorChar + "loginImage";
            // If the source loginImage file is missing in the base directory, File.Copy throws and
            // the method returns false through the catch. The copy is attempted whatever value the
            // loginImage field holds.
            File.Copy(loginImagePath, AppDomain.CurrentDomain.BaseDirectory + "IESWeb" + Path.DirectorySeparatorChar + "loginImage");

            cTpCustomSetting tpSetting = new cTpCustomSetting
            {
                NewsUrl = this.MainTable.GetFldValue<string>("LoginNewsUrl", 0, false),
                WindowCaption = this.MainTable.GetFldValue<string>("LoginWindowCaption", 0, false),
                CustomNewsImg = !string.IsNullOrEmpty(loginImage),
                Title = this.MainTable.GetFldValue<string>("LoginTitle", 0, false),
                ShowSavePwd = this.MainTable.GetFldValue<int>("SavePwd", 0, false) == 0 ? false : true,
                Version = this.MainTable.GetFldValue<string>("Version", 0, false),
            };
            // CustomNewsImg above is true only when the binary field's source string is non-empty.
            CustomSetting.SetMbUiSetting(tpSetting);
            return true;
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSetting.GetMbOption: " + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }
    /// <summary>
    /// Loads the general options. When saveToFile is true, it also builds the login UI settings and
    /// passes them to CustomSetting.SetUiSetting for the current server. It returns null on any
    /// failure, including a failure in that save step.
    /// </summary>
    public cESSysSetting GetOption(bool saveToFile = false)
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", 1);
            bool b = false;
            // On the web the column list leaves out LoginImage and LoginHeaderImage. Apart from
            // that, both lists are identical and must be kept in step when a column is added.
            if (DBHelper.ExecOnWeb())
            {
                b = this.MainTable.GetOne("UseSMS,UseIM,UseSmtp,Spec,SysPwd,TimeOut,LoginNewsUrl,LoginTitle,CustomIcon,UseOtpAuth,OtpConfName,OtpConf,SavePwd,UseNFS,LoginWindowCaption,RegUserEnabled,ResetPwd,HasLoginTitle,ShowAutoLogin,ConsolidatedAccount,DomainName,AllowUrlRequest,SmsVerifyType,SmsVerifyLength,SmsVerifyIgnoreCase,LoginFp,TimeOutExceptionUsers,IpList,MaintainUser,Ads,TaskErrRemind,RegEmailRequired,RegEmailNotify,SmsLogin,AdminCantViewLog,AdminCantDelLog,Version,HideESHelper");
            }
            else
            {
                b = this.MainTable.GetOne("UseSMS,UseIM,UseSmtp,Spec,SysPwd,TimeOut,LoginImage,LoginNewsUrl,LoginTitle,CustomIcon,UseOtpAuth,OtpConfName,OtpConf,SavePwd,UseNFS,LoginHeaderImage,LoginWindowCaption,RegUserEnabled,ResetPwd,HasLoginTitle,ShowAutoLogin,ConsolidatedAccount,DomainName,AllowUrlRequest,SmsVerifyType,SmsVerifyLength,SmsVerifyIgnoreCase,LoginFp,TimeOutExceptionUsers,IpList,MaintainUser,Ads,TaskErrRemind,RegEmailRequired,RegEmailNotify,SmsLogin,AdminCantViewLog,AdminCantDelLog,Version,HideESHelper");
            }
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            // FillSetting reads the same columns on both paths. The columns left out on the web
            // are therefore read from a row that did not fetch them.
            cESSysSetting oSetting = this.FillSetting();

            if (saveToFile)
            {
                //写入到文件  网站创建的快捷方式要读取这个文件
                cTpCustomSetting tpSetting = new cTpCustomSetting
                {
                    NewsUrl = oSetting.LoginNewsUrl,
                    WindowCaption = oSetting.LoginWindowCaption,
                    HasLoginTitle = oSetting.HasLoginTitle,
                    Title = oSetting.LoginTitle,
                    CustomIcon = !string.IsNullOrEmpty(oSetting.CustomIcon),
                    CustomNewsImg = !String.IsNullOrEmpty(oSetting.LoginImage),
                    CustomHeaderImg = !string.IsNullOrEmpty(oSetting.LoginHeaderImage),
                    ShowSavePwd = oSetting.SavePwdAllowed,
                    RegUseEnabled = oSetting.RegUserEnabled,
                    ResetPwd = oSetting.ResetPwd,
                    ShowAutoLogin = oSetting.ShowAutoLogin,
                    ConsolidatedAccount = oSetting.ConsolidatedAccount,
                    RegEmailRequired = oSetting.RegEmailRequired,                    
                    LoginTypes = this.GetLoginTypes(oSetting),
                    AdminCantViewLog = oSetting.AdminCantViewLog,
                    AdminCantDelLog = oSetting.AdminCantDelLog,

                    HideESHelper = oSetting.HideESHelper,
                };

                //过滤广告
                if (!string.IsNullOrEmpty(oSetting.Ads))
                {
                    // Ads holds a JSON array of Ad objects. Malformed JSON throws, which makes the
                    // whole GetOption call return null.
                    List<Ad> lstAds = JsonConvert.DeserializeObject<List<Ad>>(oSetting.Ads);
                    // Only ads with View == 0 are kept. For example, three ads with View values 0,
                    // 1 and 0 leave two, and if none remain, tpSetting.Ads is left unset.
                    lstAds = lstAds.Where((i) => { return i.View == 0; }).ToList();
                    if (lstAds.Count > 0)
                        tpSetting.Ads = JsonConvert.SerializeObject(lstAds); 
                }

                CustomSetting.SetUiSetting(tpSetting, this.st.server);
            }

            return oSetting;
        }
        catch (Exception ec)
        {
            this.SetErr("Error In ESSysSetting.GetOption: " + ec.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// Returns a one-element list that describes the login methods available on the current server.
    /// Types is a comma-prefixed string built from the SMS option and the two app repositories, for
    /// example ",sms,ding", or "" when none apply.
    /// </summary>
    public List<LoginType> GetLoginTypes(cESSysSetting oSetting)
    {
        List<LoginType> lstLoginType = new List<LoginType>();
        string types = "";
        // SMS login needs both UseSms and SmsLogin, so the SMS switch alone is not enough.
        if (oSetting.UseSms && oSetting.SmsLogin)
        {
            types += ",sms";
        }
        //微信
        WxAppRepository wxAppRepo = new WxAppRepository();
        wxAppRepo.Connect(this.st);
        // The lookup uses the app id of the current login, so st.loginInfo must be set. A null
        // result, or an app with Id 0, counts as no app.
        WxApp_ wxApp = wxAppRepo.GetOneByAppId(this.st.loginInfo.appId);
        if (wxApp != null && wxApp.Id != 0 && wxApp.ScanLogin)
        {
            types += ",wx";
        }
        //钉钉
        DingAppRepository dingAppRepo = new DingAppRepository();
        dingAppRepo.Connect(this.st);
        // The same rules as the previous lookup apply: scan login is offered only for an existing
        // app whose ScanLogin is set.
        DingApp_ dingApp = dingAppRepo.GetOneByAppId(this.st.loginInfo.appId);
        if (dingApp != null && dingApp.Id != 0 && dingApp.ScanLogin)
        {
            types += ",ding";
        }

        // Server, port and app name come from the connection state, not from the settings row.
        lstLoginType.Add(new LoginType
        {
            Server = this.st.server,
            Port = this.st.port,
            AppName = this.st.loginInfo.appName,
            Types = types,
        });
        return lstLoginType;
    }
    /// <summary>
    /// Writes the general options in one transaction and adds no log entry. FillSetting copies
    /// SysPwd as given, so passing a plain password here stores it without the hashing that SetPwd
    /// applies.
    /// </summary>
    public bool SetOption(cESSysSetting setting)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();           
            this.FillSetting(setting);            
            // Only these columns are written. ResetPwd, SmsLogin, DBManageTool, UseSmtp,
            // MaintainUser and Version are not in the list, so this call leaves them unchanged.
            // ResetPwd and DBManageTool have their own setters below.
            bool b = this.MainTable.Update2DB(-1, "Id", "UseSMS,UseIM,Spec,SysPwd,TimeOut,LoginImage,LoginNewsUrl,LoginTitle,CustomIcon,UseOtpAuth,OtpConfName,OtpConf,SavePwd,UseNFS,LoginHeaderImage,LoginWindowCaption,RegUserEnabled,HasLoginTitle,ShowAutoLogin,ConsolidatedAccount,DomainName,AllowUrlRequest,SmsVerifyType,SmsVerifyLength,SmsVerifyIgnoreCase,LoginFp,TimeOutExceptionUsers,IpList,Ads,TaskErrRemind,RegEmailRequired,RegEmailNotify,AdminCantViewLog,AdminCantDelLog,HideESHelper");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo :" + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }
    /// <summary>
    /// Stores the given text unchanged in TimeOutExceptionUsers, which is declared with length
    /// 4000. It is the only column this call updates.
    /// </summary>
    public bool SaveTimeOutExceptionUsers(string xml)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();
            this.MainTable.SetFldValue("Id", 1, (object)1);           
            this.MainTable.SetFldValue("TimeOutExceptionUsers", xml);
            bool b = this.MainTable.Update2DB(-1, "Id", @"TimeOutExceptionUsers");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo :" + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }
    /// <summary>
    /// Sets only the ResetPwd flag, as 1 or 0. SetOption never updates this column, so this method
    /// is the only writer of it in this class.
    /// </summary>
    public bool ResetPwd(bool resetValue)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();
            this.MainTable.SetFldValue("Id", 1, (object)1);
            this.MainTable.SetFldValue("ResetPwd", resetValue ? 1 : 0);
            bool b = this.MainTable.Update2DB(-1, "Id", @"ResetPwd");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo :" + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Stores the given path in DBManageTool, declared with length 500. GetDBManageTool reads it
    /// back.
    /// </summary>
    public bool SetManageTool(string path)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();
            this.MainTable.SetFldValue("Id", 1, (object)1);
            this.MainTable.SetFldValue("DBManageTool", path);
            bool b = this.MainTable.Update2DB(-1, "Id", @"DBManageTool");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.SetManageTool:" + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Loads a shorter option set than GetOption and clears any earlier error first. Its list
    /// leaves out DomainName, IpList, Ads, the SMS verification fields and MaintainUser, so callers
    /// that need those should use GetOption.
    /// </summary>
    public cESSysSetting GetOne()
    {
        try
        {
            this.ClearErr();
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", 1);
            bool b = this.MainTable.GetOne("UseSMS,UseIM,UseSmtp,Spec,SysPwd,TimeOut,LoginImage,LoginNewsUrl,LoginTitle,CustomIcon,UseOtpAuth,OtpConfName,OtpConf,SavePwd,UseNFS,LoginHeaderImage,LoginWindowCaption,RegUserEnabled,ResetPwd,HasLoginTitle,ShowAutoLogin,ConsolidatedAccount,TaskErrRemind,RegEmailRequired,RegEmailNotify,AdminCantViewLog,AdminCantDelLog,Version,HideESHelper");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            cESSysSetting oSetting = this.FillSetting();
            return oSetting;
        }
        catch (Exception ec)
        {
            this.SetErr("Error In ESSysSetting.GetOne: " + ec.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// Fetches only FWSyscode and FWUrl. The result carries nothing else, as FillFW builds it.
    /// </summary>
    public cESSysSetting GetFW()
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", 1);
            bool b = this.MainTable.GetOne("FWSyscode,FWUrl");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            return this.FillFW();
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.GetFW: " + ec.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// Returns the stored tool path, or null on failure. Callers cannot tell a null stored value
    /// from an error without checking the recorded error.
    /// </summary>
    public string GetDBManageTool()
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", 1);
            bool b = this.MainTable.GetOne("DBManageTool");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            return this.MainTable.GetFldValue<string>("DBManageTool", 0, false);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.GetDBManageTool: " + ec.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Builds the AI settings through the two-argument GetFldValue overload, unlike the other
    /// readers, which pass false as a third argument.
    /// </summary>
    private ESAiSetting FillAiSetting(int rowNum = 0)
    {
        ESAiSetting oSetting = new ESAiSetting();
        oSetting.UseAi = this.MainTable.GetFldValue<int>("UseAi", rowNum) == 0 ? false : true;
        oSetting.AiUrl = this.MainTable.GetFldValue<string>("AiUrl", rowNum);
        oSetting.AimPort = this.MainTable.GetFldValue<int>("AimPort", rowNum);
        oSetting.AimPortSSL = this.MainTable.GetFldValue<int>("AimPortSSL", rowNum);
        oSetting.McpSvrUrl = this.MainTable.GetFldValue<string>("McpSvrUrl", rowNum);
        return oSetting;
    }
    /// <summary>
    /// Copies the AI settings into MainTable for SetAiSetting, with the same Id = 1 key form and
    /// 1/0 flag encoding as the other single-group writers.
    /// </summary>
    private void FillAiSetting(ESAiSetting oSetting)
    {
        this.MainTable.SetFldValue("Id", 1, (object)1);
        this.MainTable.SetFldValue("UseAi", oSetting.UseAi ? 1 : 0);
        this.MainTable.SetFldValue("AiUrl", oSetting.AiUrl);
        this.MainTable.SetFldValue("AimPort", oSetting.AimPort);
        this.MainTable.SetFldValue("AimPortSSL", oSetting.AimPortSSL);
        this.MainTable.SetFldValue("McpSvrUrl", oSetting.McpSvrUrl);
    }
    /// <summary>
    /// Fetches the five AI columns and converts them. It returns null on any failure.
    /// </summary>
    public ESAiSetting GetAiSetting()
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", 1);
            bool b = this.MainTable.GetOne("UseAi,AiUrl,AimPort,AimPortSSL,McpSvrUrl");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            return this.FillAiSetting();
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.GetAiSetting: " + ec.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// Writes the five AI columns in a transaction. Unlike SetSmtp, SetIm and SetShareDoc, it adds
    /// no log entry.
    /// </summary>
    public bool SetAiSetting(ESAiSetting aiSetting)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();
            this.FillAiSetting(aiSetting);
            bool b = this.MainTable.Update2DB(-1, "Id", "UseAi,AiUrl,AimPort,AimPortSSL,McpSvrUrl");
            if (!b)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ec)
        {
            this.SetErr("Error in ESSysSettingRepo.SetAiSetting:" + ec.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }
    #endregion
}
