/*
 * Maps the settings record with Id 1 in ES_SysSetting, and its one-to-many ES_SysOpInteval rows,
 * to and from several settings models through the BOSet field machinery. Init_ declares the
 * columns once at construction. Each reader loads that row into MainTable and converts it with a
 * BOTableTo… helper. Each writer fills MainTable or the subtable with a …ToTable helper and calls
 * Update2DB(-1) between BeginTrans and CommitTrans, with EndTrans in finally. Failures are not
 * thrown to callers: they are recorded with SetErr and signalled by null, false or -1. Connect
 * binds both this repository and m_Log, which the Set methods use for log entries.
 */
using System;
using System.Runtime.CompilerServices;
using System.Collections.Generic;
using CLDBCommon;
using System.Data.Common;

/// <summary>
/// Repository for system settings. Every public method except GetSysOpInteval starts with
/// ClearValuesAndFilter, because all of them share the same MainTable and subtable state and would
/// otherwise see values or filters left by the previous call.
/// </summary>
public class ESSysSettingRepo: BOSet
{
    #region 属性
    /// <summary>
    /// Exact number of ES_SysOpInteval rows GetSysOpInteval requires. Any other count, for example
    /// 5 or 7, makes it record an error and return null.
    /// </summary>
    const int TAB_FLDCNT = 6; //主表列个数
    /// <summary>
    /// Log repository created in the constructor and connected in Connect. SetSmtp, SetIm and
    /// SetPwd add their log entry through it after the update succeeds and before CommitTrans.
    /// </summary>
    ESSysLogRepo m_Log;
    #endregion 属性
    
    #region 构造和析构函数

    /// <summary>
    /// 构造函数
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESSysSettingRepo():base()
    {
        DBM.Log_SqlExprMonitor();
        m_Log = new ESSysLogRepo();
        // Init_ runs after base() has finished and after m_Log exists, so the field list is
        // defined once per instance, before any Connect or query.
        Init_();
    }
    #endregion 构造和析构函数

    #region 重写父类函数
    /// <summary>
    /// 连接
    /// </summary>
	/// <param name="st">类型</param>
	/// <param name="otherDB">外部数据库名称</param>
	/// <param name="localDbKey">本地库标志名称</param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        // Binds this repository to the fixed ES_SysSetting table with the given state. m_Log
        // receives the same state so the Set methods can log right after their update.
        base.Connect(st, "ES_SysSetting");
        m_Log.Connect(st);
    }

    /// <summary>
    /// 定义所有字段
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    protected override void Init_()
    {
        // The last argument is a query that returns max(Id)+1, or 1 when the table is empty; with
        // Ids 1 and 3 present it yields 4. NOCOUNT wraps it so row-count messages do not accompany
        // the single uid result.
        SetMainTable( "ES_SysSetting", "", "", "", "", "SET NOCOUNT ON;SELECT CASE WHEN max(Id) IS NULL THEN 1 ELSE max(Id)+1 END AS uid FROM ES_SysSetting;SET NOCOUNT OFF;");
        // Id is the only main-table field flagged true in the final argument, as OPInteval is in
        // the subtable; every reader filters on Id 1 and every writer sets Id to 1.
        AddFldInMain( "Id",						    ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, true );
        AddFldInMain( "CreateUser",					ESDataTypes.ES_DateTime,   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "Reserve1",					ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 20, false );
        AddFldInMain( "UseSmtp",					ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "IsConnectOtherDBReplicate",  ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),	    "", 50, false );
        AddFldInMain( "IsConnectOther",				ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "IsConnectOtherNewsLink",		ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false);
        AddFldInMain( "IsConnectOtherNewsMain",		ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "IsConnectOtherSql",			ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "IsConnectOtherCADataSource",	ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),		"", 50, false );
        AddFldInMain( "WebSavePwdAuthority",	    ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),		"", 50, false );
        AddFldInMain( "Reserve2",					ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 200, false );
        AddFldInMain( "UseSms",						ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "UseIm",						ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "IsConnectOtherNewsDownlink",	ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "LoginHint",					ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 500, false );
        AddFldInMain( "IsConnectOtherNewsDownmain",	ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "UseIM",						ESDataTypes.ES_Int,		   "", 										"", 0, false );
        AddFldInMain( "Spec",						ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 2000, false );
        AddFldInMain( "SysPwd",						ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 500, false );
        AddFldInMain( "TimeOut",					ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "SmtpServer",				ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 50, false );
        AddFldInMain( "SmtpPort",					ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "SmtpAuth",					ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "SmtpUseSSL",				ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "SmtpMaxNum",				ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "EmailSender",				ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 50, false );
        AddFldInMain( "EmailAddress",				ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 50, false );
        AddFldInMain( "EmailPassword",				ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 200, false );
        AddFldInMain( "NickName",					ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 50, false );
        AddFldInMain( "ImListenPort",				ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "ImConnIpPort",				ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 500, false );
        // Image columns use the extended overload. Their content is read with GetFldSource and
        // written through the fifth SetFldValue argument, not as a plain value.
        AddFldInMain( "LoginImage",					ESDataTypes.ES_Image,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false, CESEnum_SysId.none, false, "", "", 0, false , true, "", false);
        AddFldInMain( "LoginNewsUrl",				ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 200, false );
        AddFldInMain( "LoginTitle",				    ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 200, false );
        AddFldInMain( "CustomIcon",					ESDataTypes.ES_Image,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false, CESEnum_SysId.none, false, "", "", 0, false , true, "", false);
        AddFldInMain( "UseOTPAuth",					ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "OTPConfName",				ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 256, false );
        AddFldInMain( "OTPConf",				    ESDataTypes.ES_Image,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false, CESEnum_SysId.none, false, "", "", 0, false , true, "", false);
        AddFldInMain( "SavePwdAllowed",				ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ), 		"", 0, false );
        AddFldInMain( "UseNFS",				        ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),	    "", 0, false );
        AddFldInMain( "LoginHeaderImage",	        ESDataTypes.ES_Image,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),	    "", 0, false, CESEnum_SysId.none, false, "", "", 0, false , true, "", false);
        AddFldInMain( "LoginWindowCaption",         ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),	    "", 200, false );
        AddFldInMain( "RegUserEnabled",	            ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),	    "", 0, false );
        AddFldInMain( "ResetPwd",	                ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),	    "", 0, false );
        AddFldInMain( "HasLoginTitle",	            ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),	    "", 0, false );
        AddFldInMain( "ShowAutoLogin",	            ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),	    "", 0, false );
        AddFldInMain( "ConsolidatedAccount",	    ESDataTypes.ES_Int,		   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),	    "", 0, false );
        // CoreVersion is only read, by GetMbOption, where it becomes the UI Version; no writer
        // here sets it.
        AddFldInMain( "CoreVersion",	            ESDataTypes.ES_Varchar,	   GetDisplayName( Enum_DispName.ES_HomeInfo_Id ),	    "", 0, false );

        // Subtable holding one row per operation interval, related one-to-many to the main table
        // through Id. It is written separately through SubTable("ES_SysOpInteval").Update2DB.
        AddSubTable("ES_SysOpInteval", "", "", "", false, Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "Id", "");
        // OPInteval holds the interval kind, which is cast to CESEnum_SysOpInterval when read;
        // Hour holds its length.
        AddFldInSub("OPInteval", "Id", ESDataTypes.ES_Int, "", "", 0, true);
        AddFldInSub("Hour", "有效时长（小时）", ESDataTypes.ES_Int, "", "", 0, false);
    }

    #endregion 重写父类函数

    #region 内部函数

    #region 数据处理

    /// <summary>
    /// BOTable->BO
    /// </summary>
    /// <param name="row"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private cESSysSetting BOTableToModel(int row = 0)
    {
        // Builds the full login and UI model from one row already loaded into MainTable; row
        // defaults to 0, the slot GetOne fills.
        cESSysSetting esHome = new cESSysSetting();
		// The model is marked as stored because it is only ever built from a loaded row.
		esHome.ExistsInDB = true;

        esHome.Id = MainTable.GetFldValue<int>("Id", row, false);
        // InitSysOpInteval receives the Id read just above, so Id must be assigned before this
        // call.
        esHome.InitSysOpInteval(esHome.Id);
		// Integer flags become bool by a nonzero test: 0 gives false, while 1 or 2 give true. The
		// same rule applies to every flag in these converters.
		esHome.UseSms = MainTable.GetFldValue<int>("UseSms", row, false)==0?false:true;
		esHome.UseIm = MainTable.GetFldValue<int>("UseIm", row, false)==0?false:true;
		esHome.UseSmtp = MainTable.GetFldValue<int>("UseSmtp", row, false)==0?false:true;
		esHome.Spec = MainTable.GetFldValue<string>("Spec", row, false);
		esHome.SysPwd = MainTable.GetFldValue<string>("SysPwd", row, false);
		esHome.TimeOut = MainTable.GetFldValue<int>("TimeOut", row, false);
		// Image columns are read as their source through GetFldSource(...).ToString(). This is the
		// counterpart of the fifth argument ModelToTable passes for them.
		esHome.LoginImage = MainTable.GetFldSource("LoginImage", row).ToString();
		esHome.LoginNewsUrl = MainTable.GetFldValue<string>("LoginNewsUrl", row, false);
		esHome.LoginTitle = MainTable.GetFldValue<string>("LoginTitle", row, false);
		esHome.CustomIcon = MainTable.GetFldSource("CustomIcon", row).ToString();
		esHome.UseOtpAuth = MainTable.GetFldValue<int>("UseOTPAuth", row, false)==0?false:true;
		esHome.OtpConfName = MainTable.GetFldValue<string>("OTPConfName", row, false);
		esHome.OtpConf = MainTable.GetFldSource("OTPConf", row).ToString();
		esHome.SavePwdAllowed = MainTable.GetFldValue<int>("SavePwdAllowed", row, false)==0?false:true;
		esHome.UseNfs = MainTable.GetFldValue<int>("UseNFS", row, false)==0?false:true;
		esHome.LoginHeaderImage = MainTable.GetFldSource("LoginHeaderImage", row).ToString();
		esHome.LoginWindowCaption = MainTable.GetFldValue<string>("LoginWindowCaption", row, false);
		esHome.RegUserEnabled = MainTable.GetFldValue<int>("RegUserEnabled", row, false)==0?false:true;
		esHome.ResetPwd = MainTable.GetFldValue<int>("ResetPwd", row, false)==0?false:true;
		esHome.HasLoginTitle = MainTable.GetFldValue<int>("HasLoginTitle", row, false)==0?false:true;
		esHome.ShowAutoLogin = MainTable.GetFldValue<int>("ShowAutoLogin", row, false)==0?false:true;
		esHome.ConsolidatedAccount = MainTable.GetFldValue<int>("ConsolidatedAccount", row, false)==0?false:true;

		return esHome;
    }

    /// <summary>
    /// BOTable->SmtpModel
    /// </summary>
    /// <param name="row"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private ESSmtpSetting BOTableToSmtpModel(int row = 0)
    {
        // Builds the SMTP view of the same row. It reads only SMTP and e-mail columns, so
        // MainTable must already hold the row loaded by GetSmtp.
        ESSmtpSetting esHome = new ESSmtpSetting();

		esHome.UseSmtp = MainTable.GetFldValue<int>("UseSmtp", row, false)==0?false:true;
		esHome.SmtpServer = MainTable.GetFldValue<string>("SmtpServer", row, false);
		esHome.SmtpPort = MainTable.GetFldValue<int>("SmtpPort", row, false);
		// SmtpAuth stays an int here, while the UseSSL column value is reduced to a bool.
		esHome.SmtpAuth = MainTable.GetFldValue<int>("SmtpAuth", row, false);
		esHome.UseSSL = MainTable.GetFldValue<int>("SmtpUseSSL", row, false)==0?false:true;
		// The EmailSender column feeds EmailAccount, and SmtpToTable writes EmailAccount back into
		// EmailSender.
		esHome.EmailAccount = MainTable.GetFldValue<string>("EmailSender", row, false);
		esHome.EmailAddress = MainTable.GetFldValue<string>("EmailAddress", row, false);
		esHome.EmailPassword = MainTable.GetFldValue<string>("EmailPassword", row, false);
		esHome.SmtpMaxNum = MainTable.GetFldValue<int>("SmtpMaxNum", row, false);
		esHome.NickName = MainTable.GetFldValue<string>("NickName", row, false);
        return esHome;
    }

    /// <summary>
    /// BOTable->ESImSetting
    /// </summary>
    /// <param name="row"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private ESImSetting BOTableToImModel(int row = 0)
    {
        // Builds the IM view of the loaded row, reading only IM-related columns.
        ESImSetting esHome = new ESImSetting();
		esHome.UseIm = MainTable.GetFldValue<int>("UseIM", row, false) == 0 ? false : true;
		esHome.ImListenPort = MainTable.GetFldValue<int>("ImListenPort", row, false);
		esHome.ImConnIpPort = MainTable.GetFldValue<string>("ImConnIpPort", row, false);
		// EnableETalk and ImFileSend are stored in the IsConnectOtherSql and
		// IsConnectOtherNewsLink columns. ModelToImTable writes them back to the same columns, so
		// this pairing must change in both places together.
		esHome.EnableETalk = MainTable.GetFldValue<int>("IsConnectOtherSql", row, false) == 0 ? false : true;
		esHome.ImFileSend = MainTable.GetFldValue<int>("IsConnectOtherNewsLink", row, false) == 0 ? false : true;

        return esHome;
    }

    /// <summary>
    /// ESImSetting->Table
    /// </summary>
    /// <param name="esHome"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private void ModelToImTable(ESImSetting esHome)
    {
		// Every writer targets record 1. The Id value is passed twice, then row 0, while ordinary
		// fields pass their value, the row and false.
		MainTable.SetFldValue("Id", 1 , 1, 0, null, Enum_FldValueState.normal);
		// Each bool is stored as 1 or 0, matching the nonzero test BOTableToImModel applies when
		// reading.
		MainTable.SetFldValue("UseIM", esHome.UseIm ? 1 : 0, 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("ImListenPort", esHome.ImListenPort, 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("ImConnIpPort", esHome.ImConnIpPort, 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("IsConnectOtherSql", esHome.EnableETalk ? 1 : 0, 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("IsConnectOtherNewsLink", esHome.ImFileSend ? 1 : 0, 0, false, null, Enum_FldValueState.normal);
    }

    /// <summary>
    ///  cESSysSetting->Table
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private void ModelToTable(cESSysSetting setting, int row = 0)
    {
		// Id is forced to 1 whatever row is passed in, so the model always maps onto the single
		// settings record.
		MainTable.SetFldValue("Id", 1 , 1, row, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("UseSms", setting.UseSms ? 1 : 0, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("UseIM", setting.UseIm? 1 : 0, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("Spec", setting.Spec, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("SysPwd", setting.SysPwd, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("TimeOut", setting.TimeOut, row, false, null, Enum_FldValueState.normal);
		// Image fields pass an empty value and hand the model's string as the fifth argument.
		// BOTableToModel later reads that string back with GetFldSource.
		MainTable.SetFldValue("LoginImage", "" , row, false, setting.LoginImage,Enum_FldValueState.normal);
		MainTable.SetFldValue("LoginNewsUrl", setting.LoginNewsUrl, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("LoginTitle", setting.LoginTitle , row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("CustomIcon", "" , row, false, setting.CustomIcon, Enum_FldValueState.normal);
		MainTable.SetFldValue("UseOTPAuth", setting.UseOtpAuth ? 1 : 0, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("OTPConfName", setting.OtpConfName , row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("OTPConf", "", row, false, setting.OtpConf, Enum_FldValueState.normal);
		MainTable.SetFldValue("SavePwdAllowed", setting.SavePwdAllowed ? 1 : 0, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("UseNFS", setting.UseNfs ? 1 : 0, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("LoginHeaderImage", "", row, false, setting.LoginHeaderImage, Enum_FldValueState.normal);
		MainTable.SetFldValue("LoginWindowCaption", setting.LoginWindowCaption , row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("RegUserEnabled", setting.RegUserEnabled ? 1 : 0, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("ResetPwd", setting.ResetPwd ? 1 : 0, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("HasLoginTitle", setting.HasLoginTitle ? 1 : 0, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("ShowAutoLogin", setting.ShowAutoLogin ? 1 : 0, row, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("ConsolidatedAccount", setting.ConsolidatedAccount ? 1 : 0, row, false, null, Enum_FldValueState.normal);
	}

    /// <summary>
    /// SmtpSetting->SMTP
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private void SmtpToTable(ESSmtpSetting smtpSetting)
    {
		// Only the key and the SMTP and e-mail columns get values; after ClearValuesAndFilter the
		// other MainTable fields are left unset.
		MainTable.SetFldValue("Id", 1 , 1, 0, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("UseSmtp", smtpSetting.UseSmtp ? 1 : 0, 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("SmtpServer", smtpSetting.SmtpServer , 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("SmtpPort", smtpSetting.SmtpPort , 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("SmtpAuth", smtpSetting.SmtpAuth , 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("SmtpUseSSL", smtpSetting.UseSSL ? 1 : 0, 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("EmailSender", smtpSetting.EmailAccount , 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("EmailAddress", smtpSetting.EmailAddress , 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("EmailPassword", smtpSetting.EmailPassword , 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("SmtpMaxNum", smtpSetting.SmtpMaxNum , 0, false, null, Enum_FldValueState.normal);
		MainTable.SetFldValue("NickName", smtpSetting.NickName , 0, false, null, Enum_FldValueState.normal);
	}

    /// <summary>
    /// 保存系统操作的时间间隔
    /// </summary>
    /// <param name="sysOpInteval"></param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private void sysOpIntevalToTable(Dictionary<int, int> sysOpInteval)
    {
        // Writes rows 0, 1, 2 and so on in the dictionary's enumeration order. For example, {1:24,
        // 2:48} becomes row 0 with OPInteval 1 and Hour 24, then row 1 with OPInteval 2 and Hour
        // 48. An empty dictionary sets no rows.
        BOTable sysOpTab = SubTable("ES_SysOpInteval");
        int row = 0;
        foreach (KeyValuePair<int, int> kv in sysOpInteval)
        {
            // OPInteval follows the pattern used for key fields: the key is passed twice, then the
            // row index.
            sysOpTab.SetFldValue("OPInteval", kv.Key, kv.Key, row, null, Enum_FldValueState.normal);
            sysOpTab.SetFldValue("Hour", kv.Value, row, false, null, Enum_FldValueState.normal);
            row++;
        }
    }

    #endregion 数据处理

    #endregion 内部函数

    #region public函数

    #region 业务功能
    /// <summary>
    /// 获取系统操作时间间隔
    /// </summary>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public Dictionary<CESEnum_SysOpInterval, int> GetSysOpInteval()
    {
        // Returns a map from interval kind to hours, or null after SetErr when loading fails, the
        // row count is wrong or an exception occurs.
        try
        {
            BOTable sysOp = SubTable("ES_SysOpInteval");
            // GetList(false) loads the subtable rows; a false result carries the subtable's
            // ErrInfo into the catch below.
            if (!sysOp.GetList(false))
            {
                ThrowError(sysOp.ErrInfo);
            }
            // The table must hold exactly TAB_FLDCNT (6) rows. With 5 or 7 rows the method records
            // a custom error and returns null without an exception.
            if (sysOp.RecordNum != TAB_FLDCNT)
            {
                SetErr("获取系统操作时间间隔时间项时失败!", -1, CESEnum_ErrType.Customed);
                return null;
            }
            Dictionary<CESEnum_SysOpInterval, int> sysOpIntevl = new Dictionary<CESEnum_SysOpInterval, int>();
            for (int i = 0; i < sysOp.RecordNum; i++)
            {
                // Each OPInteval integer is cast to the enum. A duplicate OPInteval makes
                // Dictionary.Add throw ArgumentException, which the catch turns into a null
                // result.
                sysOpIntevl.Add((CESEnum_SysOpInterval)sysOp.GetFldValue<int>("OPInteval", i), sysOp.GetFldValue<int>("Hour", i));
            }
            return sysOpIntevl;
        }
        catch (Exception e)
        {
            SetErr("设置Smtp失败!" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// 保存系统操作时间间隔
    /// </summary>
    /// <param></param>
    /// <returns></returns> 
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool SaveSysOpInteval(Dictionary<int,int> sysOpInteVal)
    {
        // trans is updated by BeginTrans and CommitTrans through ref. EndTrans in finally receives
        // it on every path, including the return from the catch.
        bool trans = false;
        try
        {
            BeginTrans(ref trans);
            ClearValuesAndFilter();
            BOTable sysOpTab = SubTable("ES_SysOpInteval");
            // The subtable rows are filled from the dictionary before the subtable is written with
            // Update2DB(-1).
            sysOpIntevalToTable(sysOpInteVal);
            sysOpTab.Update2DB(-1);
            // 日志
            ESSysLogRepo log = new ESSysLogRepo();
            log.Connect(st);
            // Both text arguments of the log item come from ResourceExternal.Name with the same
            // resource id.
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(36619), ResourceExternal.Name(36619), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            log.Add(logItem);
            return CommitTrans(ref trans);
        }
        catch (Exception e)
        {
            SetErr("设置Smtp失败!" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }


    /// <summary>
    /// 获取Smtp设置参数
    /// </summary>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESSmtpSetting GetSmtp()
    {
        try
        {
            // Clearing first removes values and filters left in MainTable by an earlier call, so
            // the Id 1 filter is the only one applied.
            ClearValuesAndFilter();
            MainTable.SetFilter("Id", 1, "", null);
            // GetOne loads the matching row into row 0, which BOTableToSmtpModel then reads.
            bool bOk = MainTable.GetOne();
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            return BOTableToSmtpModel(0);
        }
        catch (Exception e)
        {
            SetErr("获取Smtp设置参数失败!" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// 设置Smtp设置参数
    /// </summary>
    /// <param name="smtpSetting"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool SetSmtp(ESSmtpSetting smtpSetting)
    {
        bool trans = false;
        try
        {
            BeginTrans(ref trans);
            ClearValuesAndFilter();
            SmtpToTable(smtpSetting);
            // Update2DB(-1) writes the values set by SmtpToTable. A false result is passed to
            // ThrowError, and the catch records it, so CommitTrans is not reached.
            bool bOk = MainTable.Update2DB(-1);
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // 日志
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(36606), ResourceExternal.Name(36606), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            // The log entry is added only after the update succeeded, and it is part of the same
            // try before CommitTrans.
            m_Log.Add(logItem);
            return CommitTrans(ref trans);
        }
        catch (Exception e)
        {
            SetErr("设置Smtp失败!" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// 获取超时时间
    /// </summary>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public int GetTimeOut()
    {
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("Id", 1, "", null);
            bool bOk = MainTable.GetOne();
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // Returns the stored TimeOut of record 1; the catch returns -1 to signal failure.
            return MainTable.GetFldValue<int>("TimeOut", 0);
        }
        catch (Exception e)
        {
            SetErr("获取自动注销的超时时间失败!" + e.Message, CESEnum_ErrType.Customed);
            return -1;
        }
    }

    /// <summary>
    /// 获取IM设置参数
    /// </summary>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESImSetting GetIm()
    {
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("Id", 1, "", null);
            bool bOk = MainTable.GetOne();
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // MainTable row 0 now holds record 1, which BOTableToImModel converts.
            return BOTableToImModel(0);
        }
        catch (Exception e)
        {
            SetErr("获取Im设置参数失败!" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// 设置Im参数
    /// </summary>
    /// <param name="im"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool SetIm(ESImSetting im)
    {
        bool trans = false;
        try
        {
            BeginTrans(ref trans);
            ClearValuesAndFilter();
            // Fills only the key and the IM-related columns before the update.
            ModelToImTable(im);
            bool bOk = MainTable.Update2DB(-1);
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // 日志
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(36608), ResourceExternal.Name(36608), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            // Log entry for the IM change, added before the commit.
            m_Log.Add(logItem);
            return CommitTrans(ref trans);
        }
        catch (Exception e)
        {
            SetErr("设置IM失败!" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// 根据当前点检查 现在配置文件密码是否正确
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool CheckPwd(string pwd)
    {
        try
        {
            ClearValuesAndFilter();
            // Id 1 is given as a field value before GetOne loads the row whose SysPwd is checked.
            MainTable.SetFldValue("Id", 1 , 1, 0, null, Enum_FldValueState.normal);
            bool bOk = MainTable.GetOne();
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // SysPwd holds the value produced by Pubfunc.MD5_Str when SetPwd saved it.
            string oldPwd = MainTable.GetFldValue<string>("SysPwd", 0);
            // The comparison runs unless both the stored and the given password are empty. Stored
            // "" with pwd "" returns true without calling MD5_Str. Stored "" with pwd "abc"
            // compares MD5_Str("abc") with "".
            if (!string.IsNullOrEmpty(oldPwd) || !string.IsNullOrEmpty(pwd))
            {
                if (Pubfunc.MD5_Str(pwd) != oldPwd)
                {
                    // On a mismatch, error code 30034 is recorded and false returned; the row
                    // stays loaded in MainTable.
                    SetErr(30034);
                    return false;
                }
            }
            return true;
        }
        catch (Exception e)
        {
            SetErr("保存登录参数失败!" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// 设置密码
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool SetPwd(string oldPwd, string newPwd)
    {
        bool trans = false;
        try
        {
            // The old password is checked before the transaction starts. CheckPwd loads the row
            // into MainTable, which is why the values are cleared again below. On failure, the
            // error set by CheckPwd is replaced by code 36605.
            if (!CheckPwd(oldPwd))
            {
                SetErr(36605);
                return false;
            }
            BeginTrans(ref trans);
            ClearValuesAndFilter();
            MainTable.SetFldValue("Id", 1 , 1, 0, null, Enum_FldValueState.normal);
            // Only the MD5_Str result of the new password is stored, the form CheckPwd compares
            // against.
            MainTable.SetFldValue("SysPwd", Pubfunc.MD5_Str(newPwd), 0, false, null, Enum_FldValueState.normal);
            bool bOk = MainTable.Update2DB(-1);
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // 日志
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(36609), ResourceExternal.Name(36609), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            // Log entry for the password change, added before the commit.
            m_Log.Add(logItem);
            return CommitTrans(ref trans);
        }
        catch (Exception e)
        {
            SetErr("保存登录参数失败!" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// 获取用户登录窗口的选项参数
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool GetMbOption()
    {
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("Id", 1, "", null);
            bool bOk = MainTable.GetOne();
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // ImgPath is the source stored in LoginImage, combined below with the
            // ES_DATA\LoginNewsTempDir folder under the application base directory.
            string ImgPath = MainTable.GetFldSource("LoginImage", 0).ToString();
            //先删除原有的自定义
            System.IO.File.Delete(AppDomain.CurrentDomain.BaseDirectory + "JSCommon\\img\\CustomLoginNewsImg.jpg");
            // When no image source is stored, nothing is copied and the destination stays deleted.
            if (!string.IsNullOrEmpty(ImgPath))
                System.IO.File.Copy(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory + "ES_DATA\\LoginNewsTempDir\\", ImgPath),
                    AppDomain.CurrentDomain.BaseDirectory + "JSCommon\\img\\CustomLoginNewsImg.jpg");
            // Collects the login-window values from row 0; integer flags use the same
            // nonzero-to-true rule as the converters.
            cTpCustomSetting setting = new cTpCustomSetting()
            {
                NewsUrl = MainTable.GetFldValue<string>("LoginNewsUrl", 0),
                WindowCaption = MainTable.GetFldValue<string>("LoginWindowCaption", 0),
                CustomNewsImg = string.IsNullOrEmpty(ImgPath) ? true : false,
                Title = MainTable.GetFldValue<string>("LoginTitle", 0), //标头文字
                ShowSavePwd = MainTable.GetFldValue<int>("SavePwdAllowed", 0)==0?false:true,
                Version = MainTable.GetFldValue<string>("CoreVersion", 0)
            };
            // Hands the values to CustomSetting.SetMbUiSetting. True is returned only after the
            // file step and this call both finish without an exception.
            CustomSetting.SetMbUiSetting(setting);
            return true;
        }
        catch (Exception e)
        {
            SetErr("获取用户登录界面选项参数失败!" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// 获取登录窗口的选项参数
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public cESSysSetting GetOption(bool saveToFile = false)
    {
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("Id", 1, "", null);
            bool bOk = MainTable.GetOne();
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // Converts row 0 into the full model; the optional file step below works only from
            // this model.
            cESSysSetting setting = BOTableToModel();
            // Only with saveToFile are the values pushed to CustomSetting.SetUiSetting; otherwise
            // the call just reads.
            if (saveToFile)
            {
                // The three image flags are true when the matching source string is non-empty,
                // such as any stored LoginImage source.
                cTpCustomSetting uiSetting = new cTpCustomSetting()
                {
                    NewsUrl = setting.LoginNewsUrl,
                    WindowCaption = setting.LoginWindowCaption,
                    HasLoginTitle = setting.HasLoginTitle,
                    Title = setting.LoginTitle,
                    CustomIcon = !string.IsNullOrEmpty(setting.CustomIcon),
                    CustomNewsImg = !string.IsNullOrEmpty(setting.LoginImage),
                    CustomHeaderImg = !string.IsNullOrEmpty(setting.LoginHeaderImage),
                    ShowSavePwd = setting.SavePwdAllowed,
                    RegUseEnabled = setting.RegUserEnabled,
                    ResetPwd = setting.ResetPwd,
                    ShowAutoLogin = setting.ShowAutoLogin,
                    ConsolidatedAccount = setting.ConsolidatedAccount
                };
                CustomSetting.SetUiSetting(uiSetting);
            }
            return setting;
        }
        catch (Exception e)
        {
            SetErr("获取登录选项参数失败!" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// 设置系统登录的选项参数
    /// </summary>
    /// <param name="setting"></param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool SetOption(cESSysSetting setting)
    {
        bool trans = false;
        try
        {
            BeginTrans(ref trans);
            ClearValuesAndFilter();
            // ModelToTable sets Id 1, the login and UI columns and the flags; the SMTP columns and
            // the IM port columns get no values here.
            ModelToTable(setting);
            // A failed write goes to ThrowError, and the catch returns false, so CommitTrans is
            // skipped.
            bool bOk = MainTable.Update2DB(-1);
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            return CommitTrans(ref trans);
           
        }
        catch (Exception e)
        {
            SetErr("保存系统登录的选项参数失败!" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }
    /// <summary>
    /// 设置密码是否可重置
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool ResetPwd(bool resetValue)
    {
        bool trans = false;
        try
        {
            BeginTrans(ref trans);
            ClearValuesAndFilter();
            //这里只改是否可重置的值
            MainTable.SetFldValue("Id", 1 , 1, 0, null, Enum_FldValueState.normal);
            MainTable.SetFldValue("ResetPwd", resetValue ? 1 : 0, 0, false, null, Enum_FldValueState.normal);
            // Writes only the values set above for record 1, inside its own transaction.
            bool bOk = MainTable.Update2DB(-1);
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            return CommitTrans(ref trans);

        }
        catch (Exception e)
        {
            SetErr("保存系统登录的选项参数失败!" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// Same read as GetOption without the UI step. ClearErr runs first, so an error seen after a
    /// null result comes only from this call.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public cESSysSetting GetOne()
    {
        try
        {
            ClearErr();
            ClearValuesAndFilter();
            MainTable.SetFilter("Id", 1, "", null);
            bool bOk = MainTable.GetOne();
            if (!bOk)
            {
                ThrowError(MainTable.ErrInfo);
            }
            cESSysSetting setting = BOTableToModel();
            return setting;
        }
        catch (Exception e)
        {
            SetErr("获取系统设置项失败!" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    #endregion 业务功能

    #endregion public函数

}
