/*
 * Persists web API definitions, each made of a main record with request and response tabs and
 * their fields. For APIs flagged as data sources it also keeps a physical table per response tab,
 * with data-table, data-field and access metadata rows. ReadBO and WriteBO translate between
 * ESWebApi objects and the BOSet row buffers declared in Init_. Add, Update and Delete wrap those
 * buffers in transactions, reserve ids through AssignSysIds, and create, alter or drop physical
 * tables through _CreatePhysical, _UpdatePhysical and MakePhysicalTable. At run time _Call builds
 * request data from rule rows, invokes the API and writes a call log on its own connection; for
 * data sources it stores the JSON response through SaveResp2DB. All methods share the same buffers
 * and filters, so most public ones first reset them with ClearValues or ClearValuesAndFilter.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Data;
using System.Xml;

public class ESWebApiRepo : BOSet
{
    /// <summary>
    /// Equals the first value of LogResNo; the log and error resource numbers below count upward
    /// from it.
    /// </summary>
    private const int ResIdBase = 85800;

    /// <summary>
    /// 日志功能代码。当添加或修改记录时使用add_logFunc和upd_logFunc。当add_logFunc为0时表示不记录添加日志；当upd_logFunc为0时表示不记录修改日志。
    /// 当删除记录的时候，如果del_logFunc不等于0，记录日志；如果等于0则不记录日志。
    /// </summary>
    private enum LogResNo : int
    {
        /// <summary>
        /// Each code is cast to int and handed to LogAction, GetErrMsg or SetErr. The *_logDesc
        /// codes build the message text with the API name, and the *_error codes are used in the
        /// catch blocks of Add, Update and Delete.
        /// </summary>
        add_logFunc = 85800,
        add_logDesc = 85801,
        upd_logFunc = 85802,
        upd_logDesc = 85803,
        del_logFunc = 85804,
        del_logDesc = 85805,
        add_error = 85806,
        upd_error = 85807,
        del_error = 85808,
        Undefined = -1
    }

    #region 内部成员 及 基础方法

    /// <summary>
    /// 指定对象的系统字段名称
    /// </summary>
    /// <param name="enSysFld"></param>
    /// <returns></returns>
    private string SysFldName(CESEnum_SysFld_WebApi enSysFld)
    {
        // Resolves the physical column name of a system field through DBHelper for the current
        // accessor. MakePhysicalTable, CreateSysFlds, SaveResp2DB and DeleteData all take system
        // column names from here, which keeps them consistent.
        return DBHelper.WebApiSysFldName(enSysFld, this.dba);
    }

    /// <summary>
    /// 对象初始化
    /// </summary>
    protected override void Init_()
    {
        // ES_WebApi and ES_v_WebApi are the pair passed to SetMainTable. Every main field declared
        // below belongs to this pair and is addressed by its column name in ReadBO, WriteBO and
        // the filters.
        SetMainTable("ES_WebApi", "ES_v_WebApi");

        #region Main table fields.
        // WebApiId is the identifier that ReadBO, Delete and the filters use; Add reserves a new
        // one from SysIdWebApi when the object's Id is 0.
        this.AddFldInMain("WebApiId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_WebApi_WebApiId), "", 0, true);
        this.AddFldInMain("WebApiName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_WebApi_WebApiName), "", 100);
        // Most remaining main columns reuse the ES_HomeInfo_Id display name; only WebApiId,
        // WebApiName and ClassName get their own, and Path and ClassFullName have none.
        this.AddFldInMain("CreUId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("CreUName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        this.AddFldInMain("CreTime", CLDBCommon.ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("UpdUId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("UpdUName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        this.AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        // Stored as 0 or 1 and mapped to OtherCanDesign. GetAll filters on it to decide which APIs
        // a designer who is not a super user may see.
        this.AddFldInMain("OtherCanUpd", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("ClassId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("RequestData", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("ResponseData", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("ApiUrl", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        this.AddFldInMain("StruType", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("IsDataSource", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("Method", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        // Path, ClassName and ClassFullName carry an extra true flag; ReadBO reads them but
        // WriteBO never sets them. GetAll matches ClassId against Path.
        this.AddFldInMain("Path", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInMain("ClassName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_WebApi_ClassName), "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInMain("ClassFullName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);

        // WebApiName is the alternate key; CheckUnique relies on MainTable.CheckUnique to reject a
        // second API with the same name.
        this.MainTable.AddAk("WebApiName");
        #endregion

        #region Sub table fields

        // The tab and field tables are not saved by explicit calls in this class, unlike the
        // data-table sub tables declared further down with save action none. The rows WriteBO puts
        // into these two reach the database through the base Add and Update.
        this.AddSubTable("ES_WebApiFld", "ES_v_WebApiFld", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
        this.AddSubTable("ES_WebApiTab", "", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);

        this.AddFldInSub("ES_WebApiTab", "WebApiId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiTab", "ApiTId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiTab", "TabPath", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiTab", "TabName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiTab", "TabType", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiTab", "IsRequest", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiTab", "DtId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiTab", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);

        // Tabs hang off the main row by WebApiId. ReadBO still filters tab rows by WebApiId,
        // because after GetAll one buffer holds the tabs of several APIs.
        this.AddFk("ES_WebApiTab", "WebApiId", "WebApiId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        // Field rows carry ApiTId and ApiFId. FldId links a response field to its ES_DataField
        // metadata row when the API is a data source.
        this.AddFldInSub("ES_WebApiFld", "ApiTId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "ApiFId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "FldPath", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "FldName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "DefaultVal", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "IsShow", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "SuccCode", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "BaseType", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "InnerType", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "DataType", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "L", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "FldId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_WebApiFld", "IgnoreQuotation", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);

        // D carries the same extra true flag as Path and ClassName; ReadBO reads it but WriteBO
        // does not write it.
        this.AddFldInSub("ES_WebApiFld", "D", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", true);

        // Fields hang off their tab through ApiTId, which gives the chain main row, tab, field.
        this.AddFk("ES_WebApiTab", "ES_WebApiFld", "ApiTId", "ApiTId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        // ES_DataTable, ES_DataField and ES_DtDesignAcl use save action none. _CreatePhysical and
        // _UpdatePhysical write or delete their rows explicitly, one response tab at a time, after
        // ClearDataTableSubs empties them.
        this.AddSubTable("ES_DataTable", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One);
        this.AddFldInSub("ES_DataTable", "DtId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataTable", "DtName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataTable", "State", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataTable", "RealName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataTable", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);

        // A response tab points to its ES_DataTable row through DtId. AssignSysIds fills DtId from
        // the SysIdDtId sequence only when asked to with its bt flag.
        this.AddFk("ES_WebApiTab", "ES_DataTable", "DtId", "DtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        this.AddSubTable("ES_DataField", "ES_v_DataField", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
        this.AddFldInSub("ES_DataField", "FldId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataField", "DataType", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataField", "DtId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataField", "FldName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataField", "FldNo", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataField", "BaseType", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataField", "InnerType", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataField", "RealName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataField", "L", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DataField", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);

        // Data fields hang off their data table by DtId, as does the design ACL row below.
        this.AddFk("ES_DataTable", "ES_DataField", "DtId", "DtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        //dtacl
        this.AddSubTable("ES_DtDesignAcl", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One);
        // WriteDataTable fills one ACL row per created table for the logged-in user, with Qry set
        // to 1. The data-source removal path of _UpdatePhysical deletes it by UserId and DtId.
        this.AddFldInSub("ES_DtDesignAcl", "UserId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DtDesignAcl", "DtId", CLDBCommon.ESDataTypes.esInt, "", "", 0, true, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DtDesignAcl", "Qry", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DtDesignAcl", "ReWrite", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DtDesignAcl", "Map", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_DtDesignAcl", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFk("ES_DataTable", "ES_DtDesignAcl", "DtId", "DtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        //api引用
        this.AddSubTable("ES_v_WebApiRef", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
        // Reference view read by GetRefInfo; Delete refuses to remove an API while this view
        // returns any row for it.
        this.AddFldInSub("ES_v_WebApiRef", "WebApiId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFldInSub("ES_v_WebApiRef" ,"RtName" , CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_Tmp_RtName), "", 0, false, CESEnum_SysId.none, false, "", true);

        //日志
        this.AddSubTable("ES_WebApiLog", "ES_v_WebApiLog", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
        // AddLog inserts log rows with a raw SQL statement on a separate accessor. This sub table
        // is used only to page, read and delete them.
        this.AddFldInSub("ES_WebApiLog", "LogId", CLDBCommon.ESDataTypes.esString, "", "", 0, true);//日志Id
        this.AddFldInSub("ES_WebApiLog", "WebApiId", CLDBCommon.ESDataTypes.esString, "", "", 0, false);//APIId
        this.AddFldInSub("ES_WebApiLog", "State", CLDBCommon.ESDataTypes.esInt, "", "", 0, false);//调用状态
        this.AddFldInSub("ES_WebApiLog", "OpTime", CLDBCommon.ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_Log_OpTime));
        this.AddFldInSub("ES_WebApiLog", "UserId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false);
        this.AddFldInSub("ES_WebApiLog", "UserLogin", CLDBCommon.ESDataTypes.esString, "", "", 50, false);
        this.AddFldInSub("ES_WebApiLog", "UserName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_Log_UserName), "", 300, false);
        this.AddFldInSub("ES_WebApiLog", "Computer", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_Log_Computer), "", 50, false);
        this.AddFldInSub("ES_WebApiLog", "Ip", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_Log_Ip), "", 300, false);
        this.AddFldInSub("ES_WebApiLog", "OpDesc", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_Log_OpDesc));
        this.AddFldInSub("ES_WebApiLog", "AppNo", CLDBCommon.ESDataTypes.esInt, "", "", 0, false);
        this.AddFldInSub("ES_WebApiLog", "AgentId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false);
        this.AddFldInSub("ES_WebApiLog", "AgentLogin", CLDBCommon.ESDataTypes.esString, "", "", 50, false);
        this.AddFldInSub("ES_WebApiLog", "AgentName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_Log_AgentName), "", 300, false);
        this.AddFldInSub("ES_WebApiLog", "LoginType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false);
        // WebApiName, LoginTypeDesc, StateDesc and AppName carry the extra true flag and appear
        // only in GetLog's column list.
        this.AddFldInSub("ES_WebApiLog", "WebApiName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_WebApi_WebApiName), "", 300, false, CESEnum_SysId.none, true);
        this.AddFldInSub("ES_WebApiLog", "LoginTypeDesc", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_Log_LoginTypeDesc), "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInSub("ES_WebApiLog", "StateDesc", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_WebApiLog_StateDesc), "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInSub("ES_WebApiLog", "AppName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_Log_AppName), "", 0, false, CESEnum_SysId.none, true);
        this.AddFk("ES_WebApiLog", "WebApiId", "WebApiId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        //日志设置
        this.AddSubTable("ES_WebApiLogSetting", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
        // Settings live in the single row with Id 1: GetLogSetting filters on it and
        // WriteLogSetting always writes that id.
        this.AddFldInSub("ES_WebApiLogSetting", "Id", CLDBCommon.ESDataTypes.esInt, "", "", 0, false);
        this.AddFldInSub("ES_WebApiLogSetting", "KeepTimeDays", CLDBCommon.ESDataTypes.esInt, "", "", 0, false);
        this.AddFldInSub("ES_WebApiLogSetting", "SaveResponse", CLDBCommon.ESDataTypes.esInt, "", "", 0, false);
        this.AddFldInSub("ES_WebApiLogSetting", "UpdTime", CLDBCommon.ESDataTypes.esDateTime, "", "", 0, false);
        #endregion
    }

    /// <summary>
    /// 从数据表中获取记录，组装成一个对象
    /// </summary>
    private ESWebApi ReadBO(int i = 0)
    {
        // Builds one ESWebApi from main-table row i and from every tab and field row in the
        // sub-table buffers that belongs to it. The buffers must already be loaded, through GetOne
        // or GetList.
        ESWebApi ws = new ESWebApi();

        // Marks the object as coming from the database.
        ws.ExistsInDB = true;

        ws.Id = this.MainTable.GetFldValue<int>("WebApiId", i);
        // Each _0 copy keeps the value as loaded. WriteBO passes it alongside the current value,
        // _NotifyChanges compares names against it, and _UpdatePhysical uses TabName_0 and
        // FldName_0 to address the existing table and columns.
        ws.Id_0 = ws.Id;

        ws.Name = this.MainTable.GetFldValue<string>("WebApiName", i);
        ws.Name_0 = ws.Name;

        ws.CreUid = this.MainTable.GetFldValue<int>("CreUId", i);
        ws.CreUName = this.MainTable.GetFldValue<string>("CreUName", i);
        ws.CreTime = this.MainTable.GetFldValue<DateTime>("CreTime", i);
        ws.UpdUid = this.MainTable.GetFldValue<int>("UpdUId", i);
        ws.UpdUName = this.MainTable.GetFldValue<string>("UpdUName", i);
        ws.UpdTime = this.MainTable.GetFldValue<DateTime>("UpdTime", i);

        // Here any non-zero stored value counts as true, whereas IsDataSource below is true only
        // for exactly 1.
        ws.OtherCanDesign = this.MainTable.GetFldValue<int>("OtherCanUpd", i) == 0 ? false : true;
        ws.ClassId = this.MainTable.GetFldValue<int>("ClassId", i);
        ws.ClassName = this.MainTable.GetFldValue<string>("ClassName", i);
        ws.ClassFullName = this.MainTable.GetFldValue<string>("ClassFullName", i);
        ws.Path = this.MainTable.GetFldValue<string>("Path", i);
        ws.RequestData = this.MainTable.GetFldValue<string>("RequestData", i);
        ws.RequestData_0 = ws.RequestData;
        ws.ResponseData = this.MainTable.GetFldValue<string>("ResponseData", i);
        ws.ResponseData_0 = ws.ResponseData;
        ws.ApiUrl = this.MainTable.GetFldValue<string>("ApiUrl", i);
        ws.IsDataSource = this.MainTable.GetFldValue<Int32>("IsDataSource", i) == 1;
        ws.IsDataSource_0 = ws.IsDataSource;
        ws.Method = this.MainTable.GetFldValue<string>("Method", i);

        BOTable btTabs = this.SubTable("ES_WebApiTab");
        BOTable btFields = this.SubTable("ES_WebApiFld");
        ESWebApiTab tab = null;
        ESWebApiFld fld = null;
        // Tab rows are matched by WebApiId and field rows by ApiTId instead of being taken
        // wholesale, because the buffers may hold rows of other APIs. Each matching tab rescans
        // the whole field buffer.
        for (int j = 0; j < btTabs.RecordNum; j++)
        {
            if (btTabs.GetFldValue<Int32>("WebApiId", j) == ws.Id)
            {
                tab = new ESWebApiTab();
                tab.WebApiId = ws.Id;
                tab.ApiTId = btTabs.GetFldValue<Int32>("ApiTId", j);
                tab.ApiTId_0 = tab.ApiTId;
                tab.TabName = btTabs.GetFldValue<string>("TabName", j);
                tab.TabName_0 = tab.TabName;
                tab.TabPath = btTabs.GetFldValue<string>("TabPath", j);
                tab.UpdTime = btTabs.GetFldValue<DateTime>("UpdTime", j);
                tab.TabType =(CESEnum_WebApiTabType) btTabs.GetFldValue<Int32>("TabType",j);
                tab.IsRequest = btTabs.GetFldValue<Int32>("IsRequest", j) == 1;
                tab.DtId = btTabs.GetFldValue<Int32>("DtId", j);

                for (int u = 0; u < btFields.RecordNum; u++)
                {
                    if (btFields.GetFldValue<Int32>("ApiTId", u) == tab.ApiTId)
                    {
                        fld = new ESWebApiFld();
                        fld.ApiTId = tab.ApiTId;
                        fld.ApiFId = btFields.GetFldValue<Int32>("ApiFId", u);
                        fld.ApiFId_0 = fld.ApiFId;
                        fld.FldName = btFields.GetFldValue<string>("FldName", u);
                        fld.FldName_0 = fld.FldName;
                        fld.FldPath = btFields.GetFldValue<string>("FldPath", u);
                        fld.DefaultVal = btFields.GetFldValue<string>("DefaultVal", u);
                        fld.IsShow = btFields.GetFldValue<Int32>("IsShow", u) == 1;
                        fld.SuccCode = btFields.GetFldValue<string>("SuccCode", u);
                        fld.BaseType = (CESEnum_BaseType)btFields.GetFldValue<Int32>("BaseType", u);
                        fld.DataType = btFields.GetFldValue<string>("DataType", u);
                        fld.InnerType = btFields.GetFldValue<string>("InnerType", u);
                        fld.InnerType_0 = fld.InnerType;
                        fld.L = btFields.GetFldValue<Int32>("L", u);
                        fld.D = btFields.GetFldValue<Int32>("D", u);
                        fld.FldId = btFields.GetFldValue<Int32>("FldId", u);
                        fld.IgnoreQuotation = btFields.GetFldValue<Int32>("IgnoreQuotation", u) == 1;
                        // Fields are added to the tab's collection keyed by both name and ApiFId.
                        tab.Flds.Add(fld.FldName, fld, fld.ApiFId);
                    }
                }

                // Request tabs named headers, urlParam and pathParam become the dedicated
                // properties, and any other request tab goes to RequestTabs. Every non-request tab
                // goes to ResponseTabs whatever its name. ReadTabsFromXml uses the same three
                // names.
                if (tab.IsRequest)
                {
                    if (tab.TabName == "headers")
                    {
                        ws.RequestHeaders = tab;
                    }
                    else if (tab.TabName == "urlParam")
                    {
                        ws.RequestQueryParams = tab;
                    }
                    else if (tab.TabName == "pathParam")
                    {
                        ws.PathParams = tab;
                    }
                    else
                        ws.RequestTabs.Add(tab.TabName, tab, tab.ApiTId);
                }
                else
                {
                    ws.ResponseTabs.Add(tab.TabName, tab, tab.ApiTId);
                }

            }
        }

        return ws;
    }

    /// <summary>
    /// 根据对象组装记录
    /// </summary>
    /// <param name="ws"></param>
    private void WriteBO(ESWebApi ws)
    {
        // Resets every buffer, writes the object into row 0 of the main table and appends its tabs
        // and fields to the sub-table buffers. CheckUnique and both save paths depend on this
        // layout.
        this.ClearValues();

        int i = 0;

        // Id and Name go through the overload that also takes the loaded value (Id_0, Name_0);
        // most other columns pass only the current value.
        this.MainTable.SetFldValue("WebApiId", ws.Id, ws.Id_0, i);
        this.MainTable.SetFldValue("WebApiName", ws.Name, ws.Name_0, i);

        this.MainTable.SetFldValue("CreUId", ws.CreUid, i);
        this.MainTable.SetFldValue("CreUName", ws.CreUName, i);
        this.MainTable.SetFldValue("CreTime", ws.CreTime, i);
        this.MainTable.SetFldValue("UpdUId", ws.UpdUid, i);
        this.MainTable.SetFldValue("UpdUName", ws.UpdUName, i);
        this.MainTable.SetFldValue("UpdTime", ws.UpdTime, i);

        // Booleans are stored as 0 or 1, matching how ReadBO decodes them.
        this.MainTable.SetFldValue("OtherCanUpd", ws.OtherCanDesign ? 1 : 0, i);
        this.MainTable.SetFldValue("ClassId", ws.ClassId, i);
        this.MainTable.SetFldValue("RequestData", ws.RequestData, i);
        this.MainTable.SetFldValue("ResponseData", ws.ResponseData, i);
        this.MainTable.SetFldValue("ApiUrl", ws.ApiUrl, i);
        this.MainTable.SetFldValue("IsDataSource", ws.IsDataSource ? 1 : 0, i);
        this.MainTable.SetFldValue("Method", ws.Method, i);

        BOTable btTabs = null;
        btTabs = this.SubTable("ES_WebApiTab");
        BOTable btFields = this.SubTable("ES_WebApiFld");
        ESWebApiTab tab = null;
        ESWebApiFld fld = null;
        // The two counters run across all five groups below, so every tab and field gets its own
        // buffer row. Example: two request tabs of three fields each plus a headers tab of one
        // field fill tab rows 0 to 2 and field rows 0 to 6.
        int iTabRows = 0;
        int iFldRows = 0;

        // Groups are written in a fixed order: RequestTabs, then headers, urlParam, pathParam, and
        // finally ResponseTabs.
        for (int j = 0; j < ws.RequestTabs.Count; j++)
        {
            tab = ws.RequestTabs.Item(j);
            // WebApiId is passed as both the new and the old value, because the tab always belongs
            // to the API being written.
            btTabs.SetFldValue("WebApiId", ws.Id, ws.Id, iTabRows);
            btTabs.SetFldValue("ApiTId", tab.ApiTId, tab.ApiTId_0, iTabRows);
            btTabs.SetFldValue("TabName", tab.TabName, tab.TabName_0, iTabRows);
            btTabs.SetFldValue("TabPath", tab.TabPath, iTabRows);
            btTabs.SetFldValue("TabType", (int)tab.TabType, iTabRows);
            btTabs.SetFldValue("IsRequest", tab.IsRequest ? 1 : 0, iTabRows);

            for (int v = 0; v < tab.Flds.Count; v++)
            {
                fld = tab.Flds.Item(v);

                // The field's ApiTId column comes from the tab, not from fld.ApiTId. Fields
                // therefore point at the tab's current id even after AssignSysIds has just given
                // the tab a new one.
                btFields.SetFldValue("ApiTId", tab.ApiTId, iFldRows);

                btFields.SetFldValue("ApiFId", fld.ApiFId, iFldRows);

                btFields.SetFldValue("FldName", fld.FldName, iFldRows);

                btFields.SetFldValue("FldPath", fld.FldPath, iFldRows);
                
                btFields.SetFldValue("DefaultVal", fld.DefaultVal, iFldRows);

                btFields.SetFldValue("IsShow", fld.IsShow ? 1 : 0, iFldRows);

                btFields.SetFldValue("SuccCode", fld.SuccCode, iFldRows);
                btFields.SetFldValue("DataType", fld.DataType, iFldRows);
                btFields.SetFldValue("BaseType", fld.BaseType, iFldRows);
                btFields.SetFldValue("InnerType", fld.InnerType, iFldRows);
                btFields.SetFldValue("L", fld.L, iFldRows);
                btFields.SetFldValue("IgnoreQuotation", fld.IgnoreQuotation ? 1 : 0, iFldRows);

                iFldRows++;
            }


            iTabRows++;
        }

        // The three special request tabs are optional and are written only when present; each
        // block repeats the RequestTabs loop body.
        if (ws.RequestHeaders != null)
        {
            tab = ws.RequestHeaders;
            btTabs.SetFldValue("WebApiId", ws.Id, ws.Id, iTabRows);
            btTabs.SetFldValue("ApiTId", tab.ApiTId, tab.ApiTId_0, iTabRows);
            btTabs.SetFldValue("TabName", tab.TabName, tab.TabName_0, iTabRows);
            btTabs.SetFldValue("TabPath", tab.TabPath, iTabRows);
            btTabs.SetFldValue("TabType", (int)tab.TabType, iTabRows);
            btTabs.SetFldValue("IsRequest", tab.IsRequest ? 1 : 0, iTabRows);

            for (int v = 0; v < tab.Flds.Count; v++)
            {
                fld = tab.Flds.Item(v);

                btFields.SetFldValue("ApiTId", tab.ApiTId, iFldRows);

                btFields.SetFldValue("ApiFId", fld.ApiFId, iFldRows);

                btFields.SetFldValue("FldName", fld.FldName, iFldRows);

                btFields.SetFldValue("FldPath", fld.FldPath, iFldRows);

                btFields.SetFldValue("DefaultVal", fld.DefaultVal, iFldRows);

                btFields.SetFldValue("IsShow", fld.IsShow ? 1 : 0, iFldRows);

                btFields.SetFldValue("SuccCode", fld.SuccCode, iFldRows);
                btFields.SetFldValue("DataType", fld.DataType, iFldRows);
                btFields.SetFldValue("BaseType", fld.BaseType, iFldRows);
                btFields.SetFldValue("InnerType", fld.InnerType, iFldRows);
                btFields.SetFldValue("L", fld.L, iFldRows);
                btFields.SetFldValue("IgnoreQuotation", fld.IgnoreQuotation ? 1 : 0, iFldRows);

                iFldRows++;
            }


            iTabRows++;
        }

        if (ws.RequestQueryParams != null)
        {
            tab = ws.RequestQueryParams;
            btTabs.SetFldValue("WebApiId", ws.Id, ws.Id, iTabRows);
            btTabs.SetFldValue("ApiTId", tab.ApiTId, tab.ApiTId_0, iTabRows);
            btTabs.SetFldValue("TabName", tab.TabName, tab.TabName_0, iTabRows);
            btTabs.SetFldValue("TabPath", tab.TabPath, iTabRows);
            btTabs.SetFldValue("TabType", (int)tab.TabType, iTabRows);
            btTabs.SetFldValue("IsRequest", tab.IsRequest ? 1 : 0, iTabRows);

            for (int v = 0; v < tab.Flds.Count; v++)
            {
                fld = tab.Flds.Item(v);

                btFields.SetFldValue("ApiTId", tab.ApiTId, iFldRows);

                btFields.SetFldValue("ApiFId", fld.ApiFId, iFldRows);

                btFields.SetFldValue("FldName", fld.FldName, iFldRows);

                btFields.SetFldValue("FldPath", fld.FldPath, iFldRows);
                
                btFields.SetFldValue("DefaultVal", fld.DefaultVal, iFldRows);

                btFields.SetFldValue("IsShow", fld.IsShow ? 1 : 0, iFldRows);

                btFields.SetFldValue("SuccCode", fld.SuccCode, iFldRows);
                btFields.SetFldValue("DataType", fld.DataType, iFldRows);
                btFields.SetFldValue("BaseType", fld.BaseType, iFldRows);
                btFields.SetFldValue("InnerType", fld.InnerType, iFldRows);
                btFields.SetFldValue("L", fld.L, iFldRows);
                btFields.SetFldValue("IgnoreQuotation", fld.IgnoreQuotation ? 1 : 0, iFldRows);

                iFldRows++;
            }


            iTabRows++;
        }

        if (ws.PathParams != null)
        {
            tab = ws.PathParams;
            btTabs.SetFldValue("WebApiId", ws.Id, ws.Id, iTabRows);
            btTabs.SetFldValue("ApiTId", tab.ApiTId, tab.ApiTId_0, iTabRows);
            btTabs.SetFldValue("TabName", tab.TabName, tab.TabName_0, iTabRows);
            btTabs.SetFldValue("TabPath", tab.TabPath, iTabRows);
            btTabs.SetFldValue("TabType", (int)tab.TabType, iTabRows);
            btTabs.SetFldValue("IsRequest", tab.IsRequest ? 1 : 0, iTabRows);

            for (int v = 0; v < tab.Flds.Count; v++)
            {
                fld = tab.Flds.Item(v);

                btFields.SetFldValue("ApiTId", tab.ApiTId, iFldRows);

                btFields.SetFldValue("ApiFId", fld.ApiFId, iFldRows);

                btFields.SetFldValue("FldName", fld.FldName, iFldRows);

                btFields.SetFldValue("FldPath", fld.FldPath, iFldRows);
                
                btFields.SetFldValue("DefaultVal", fld.DefaultVal, iFldRows);

                btFields.SetFldValue("IsShow", fld.IsShow ? 1 : 0, iFldRows);

                btFields.SetFldValue("SuccCode", fld.SuccCode, iFldRows);
                btFields.SetFldValue("DataType", fld.DataType, iFldRows);
                btFields.SetFldValue("BaseType", fld.BaseType, iFldRows);
                btFields.SetFldValue("InnerType", fld.InnerType, iFldRows);
                btFields.SetFldValue("L", fld.L, iFldRows);
                btFields.SetFldValue("IgnoreQuotation", fld.IgnoreQuotation ? 1 : 0, iFldRows);

                iFldRows++;
            }


            iTabRows++;
        }

        // Only response tabs write DtId, and per field FldId, which link them to ES_DataTable and
        // ES_DataField; request tab rows leave those columns unset.
        for (int j = 0; j < ws.ResponseTabs.Count; j++)
        {
            tab = ws.ResponseTabs.Item(j);
            btTabs.SetFldValue("WebApiId", ws.Id, ws.Id, iTabRows);
            btTabs.SetFldValue("ApiTId", tab.ApiTId, tab.ApiTId_0, iTabRows);
            btTabs.SetFldValue("TabName", tab.TabName, tab.TabName_0, iTabRows);
            btTabs.SetFldValue("TabPath", tab.TabPath, iTabRows);
            btTabs.SetFldValue("TabType", (int)tab.TabType, iTabRows);
            btTabs.SetFldValue("IsRequest", tab.IsRequest ? 1 : 0, iTabRows);
            btTabs.SetFldValue("DtId", tab.DtId, iTabRows);



            for (int v = 0; v < tab.Flds.Count; v++)
            {
                fld = tab.Flds.Item(v);
                btFields.SetFldValue("ApiTId", tab.ApiTId, iFldRows);

                btFields.SetFldValue("ApiFId", fld.ApiFId, iFldRows);

                btFields.SetFldValue("FldName", fld.FldName, iFldRows);

                btFields.SetFldValue("FldPath", fld.FldPath, iFldRows);
                
                btFields.SetFldValue("DefaultVal", fld.DefaultVal, iFldRows);

                btFields.SetFldValue("IsShow", fld.IsShow ? 1 : 0, iFldRows);

                btFields.SetFldValue("SuccCode", fld.SuccCode, iFldRows);
                btFields.SetFldValue("DataType", fld.DataType, iFldRows);
                btFields.SetFldValue("BaseType", fld.BaseType, iFldRows);
                btFields.SetFldValue("InnerType", fld.InnerType, iFldRows);
                btFields.SetFldValue("L", fld.L, iFldRows);

                btFields.SetFldValue("FldId", fld.FldId, iFldRows);
                btFields.SetFldValue("IgnoreQuotation", fld.IgnoreQuotation ? 1 : 0, iFldRows);

                iFldRows++;
            }


            iTabRows++;
        }
    }

    /// <summary>
    /// 根据对象更新表
    /// </summary>
    /// <param name="tab"></param>
    /// <param name="i"></param>
    private void WriteDataTable(ESWebApiTab tab, int i = 0)
    {
        // Fills row i of ES_DataTable with the tab's DtId and name, then one ES_DataField row per
        // field, the system fields, and one ACL row for the current user. _CreatePhysical and
        // _UpdatePhysical then push these buffers to the database.
        BOTable btTable = this.SubTable("ES_DataTable");

        btTable.SetFldValue("DtId", tab.DtId, tab.DtId, i);
        btTable.SetFldValue("DtName", tab.TabName, i);
        btTable.SetFldValue("State", 1, i);
        btTable.SetFldValue("RealName", tab.TabName, i);

        BOTable btFld = this.SubTable("ES_DataField");

        int i2 = 0;

        // Field rows start at 0 and FldNo is 1-based; after the loop i2 equals the field count,
        // which WriteSysFlds uses as its first free row. Example: with three fields, FldNo runs 1
        // to 3, and the four system fields take rows 3 to 6 with FldNo 4 to 7.
        for (i2 = 0; i2 < tab.Flds.Count; i2++)
        {
            ESWebApiFld fld = tab.Flds.Item(i2);
            btFld.SetFldValue("FldId", fld.FldId, fld.FldId, i2);
            btFld.SetFldValue("DtId", tab.DtId, tab.DtId, i2);
            btFld.SetFldValue("FldName", fld.FldName, i2);
            btFld.SetFldValue("FldNo", i2 + 1, i2);
            // RealName is the field name bracketed for the current DBMS, the same quoting
            // MakePhysicalTable applies when bTable is true.
            btFld.SetFldValue("RealName", SqlHelper.AddSquareBrackets(fld.FldName, st.dbmsType), i2);
            btFld.SetFldValue("DataType", fld.DataType, i2);
            btFld.SetFldValue("BaseType", fld.BaseType, i2);
            btFld.SetFldValue("InnerType", fld.InnerType, i2);
            btFld.SetFldValue("L", fld.L, i2);
        }

        //设置系统字段
        WriteSysFlds(tab, i2);

        // The ACL row gives the logged-in user query rights (Qry 1) on the table; ReWrite and Map
        // are not set here.
        BOTable btAcl = this.SubTable("ES_DtDesignAcl");

        btAcl.SetFldValue("DtId", tab.DtId, tab.DtId, i);
        btAcl.SetFldValue("UserId", st.loginInfo.userId, i);
        btAcl.SetFldValue("Qry", 1, i);

    }

    /// <summary>
    /// 物理数据表中，补充相应表的系统字段，比如：更新时间、记录ID、排名等
    /// </summary>
    /// <param name="tab"></param>
    /// <param name="i"></param>
    private void WriteSysFlds(ESWebApiTab tab, int i)
    {
        // Appends tab.SysFlds after the user fields starting at row i, continuing FldNo from i +
        // 1. On the create path, _CreatePhysical fills tab.SysFlds through CreateSysFlds before
        // calling WriteDataTable.
        BOTable btFld = this.SubTable("ES_DataField");

        for (int i2 = 0; i2 < tab.SysFlds.Count; i2++)
        {
            ESWebApiFld fld = tab.SysFlds.Item(i2);
            btFld.SetFldValue("FldId", fld.FldId, fld.FldId, i + i2);
            btFld.SetFldValue("DtId", tab.DtId, tab.DtId, i + i2);
            btFld.SetFldValue("FldName", fld.FldName, i + i2);
            btFld.SetFldValue("FldNo", i + i2 + 1, i + i2);
            btFld.SetFldValue("RealName", SqlHelper.AddSquareBrackets(fld.FldName, st.dbmsType), i + i2);
            btFld.SetFldValue("DataType", fld.DataType, i + i2);
            btFld.SetFldValue("BaseType", fld.BaseType, i + i2);
            btFld.SetFldValue("InnerType", fld.InnerType, i + i2);
            btFld.SetFldValue("L", fld.L, i + i2);
        }
    }


    /// <summary>
    /// 把所有子表清空
    /// </summary>
    private void ClearDataTableSubs()
    {
        // Empties values and filters of the three data-table buffers, so each tab handled by
        // _CreatePhysical or _UpdatePhysical starts at row 0 and rows of a previous tab are not
        // carried into the next save.
        BOTable btTable = this.SubTable("ES_DataTable");
        btTable.ClearValuesAndFilter();

        BOTable btFld = this.SubTable("ES_DataField");
        btFld.ClearValuesAndFilter();

        BOTable btAcl = this.SubTable("ES_DtDesignAcl");
        btAcl.ClearValuesAndFilter();

    }
    #endregion

    /// <summary>
    /// Kept in the same transaction as this repository by the Connect and JoinTrans methods below,
    /// which hide the base ones.
    /// </summary>
    private ESDataRef _otherData = new ESDataRef();

    public ESWebApiRepo() : base()
    {
        // Init_ runs in the constructor, so every instance has the full table layout before it is
        // connected.
        this.Init_();
    }


    /// <summary>
    /// Declared with new rather than override, so it runs only when called through an ESWebApiRepo
    /// reference. A call through a BOSet reference connects the base alone and leaves _otherData
    /// out.
    /// </summary>
    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);

        // The data reference joins after the base has connected, since it joins this object.
        this._otherData.JoinTrans(this);
    }

    public new void JoinTrans(IDBAccessor dba)
    {
        base.JoinTrans(dba);

        // Passes this repository's accessor after the base has joined dba.
        this._otherData.JoinTrans(this.m_oDba);
    }

    public new void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);

        this._otherData.JoinTrans(x);
    }
    /// <summary>
    /// 对传入对象的子对象ID等，重新生成系统ID
    /// </summary>
    /// <param name="x"></param>
    /// <param name="bt"></param>
    private void AssignSysIds(ref ESWebApi x, bool bt)
    {
        // Works in two passes: the first counts every tab id and field id still 0, the second
        // hands out consecutive ids from one reserved block per sequence. Both passes must visit
        // the same items under the same conditions, or the ids run past the reserved block.
        // Example with bt true: one new request tab plus one new response tab give iTNum 3. From a
        // block starting at 100, the request tab gets ApiTId 100 and the response tab ApiTId 101
        // and DtId 102.
        int iTNum = 0;
        int iFNum = 0;
        foreach (ESWebApiTab tab in x.RequestTabs)
        {
            if (tab.ApiTId == 0) iTNum++;

            foreach (ESWebApiFld fld in tab.Flds)
            {
                if (fld.ApiFId == 0) iFNum++;
            }
        }

        if (x.RequestHeaders != null)
        {
            if (x.RequestHeaders.ApiTId == 0) iTNum++;

            foreach (ESWebApiFld fld in x.RequestHeaders.Flds)
            {
                if (fld.ApiFId == 0) iFNum++;
            }
        }

        if (x.RequestQueryParams != null)
        {
            if (x.RequestQueryParams.ApiTId == 0) iTNum++;

            foreach (ESWebApiFld fld in x.RequestQueryParams.Flds)
            {
                if (fld.ApiFId == 0) iFNum++;
            }
        }

        if (x.PathParams != null)
        {
            if (x.PathParams.ApiTId == 0) iTNum++;

            foreach (ESWebApiFld fld in x.PathParams.Flds)
            {
                if (fld.ApiFId == 0) iFNum++;
            }
        }

        foreach (ESWebApiTab tab in x.ResponseTabs)
        {
            if (tab.ApiTId == 0) iTNum++;
            // DtId and FldId are counted only when bt is true, and they come from the same
            // SysIdDtId and SysIdFldId sequences as ApiTId and ApiFId. A new response field with
            // bt true therefore takes two consecutive field ids: first its ApiFId, then its FldId.
            if (bt && tab.DtId == 0) iTNum++;

            foreach (ESWebApiFld fld in tab.Flds)
            {
                if (fld.ApiFId == 0) iFNum++;
                if (bt && fld.FldId == 0) iFNum++;
            }
        }

        // Nothing to assign, so nothing is reserved. A second call on an object whose ids are
        // already filled ends here, as when Update's rebuild path assigns ids and Add then calls
        // this again.
        if (iTNum == 0 && iFNum == 0) return;

        //获取系统ID
        int iDtId = 0;
        int iFldId = 0;

        // Each returned value is treated as the first id of a block of the requested size; the
        // loops below increment from it.
        iDtId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdDtId, iTNum);
        iFldId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdFldId, iFNum);

        foreach (ESWebApiTab tab in x.RequestTabs)
        {
            if (tab.ApiTId == 0)
            {
                tab.ApiTId = iDtId;
                // AddId registers the new id with the owning collection under the tab name. The
                // special tabs below skip this step because they are single properties, not
                // collection members.
                x.RequestTabs.AddId(iDtId, tab.TabName);
                iDtId++;
            }

            foreach (ESWebApiFld fld in tab.Flds)
            {
                if (fld.ApiFId == 0)
                {
                    fld.ApiFId = iFldId;
                    tab.Flds.AddId(iFldId, fld.FldName);
                    iFldId++;
                }
            }
        }

        if (x.RequestHeaders != null)
        {
            if (x.RequestHeaders.ApiTId == 0)
            {
                x.RequestHeaders.ApiTId = iDtId;
                iDtId++;
            }

            foreach (ESWebApiFld fld in x.RequestHeaders.Flds)
            {
                if (fld.ApiFId == 0)
                {
                    fld.ApiFId = iFldId;
                    x.RequestHeaders.Flds.AddId(iFldId, fld.FldName);
                    iFldId++;
                }
            }
        }

        if (x.RequestQueryParams != null)
        {
            if (x.RequestQueryParams.ApiTId == 0)
            {
                x.RequestQueryParams.ApiTId = iDtId;
                iDtId++;
            }

            foreach (ESWebApiFld fld in x.RequestQueryParams.Flds)
            {
                if (fld.ApiFId == 0)
                {
                    fld.ApiFId = iFldId;
                    x.RequestQueryParams.Flds.AddId(iFldId, fld.FldName);
                    iFldId++;
                }
            }
        }

        if (x.PathParams != null)
        {
            if (x.PathParams.ApiTId == 0)
            {
                x.PathParams.ApiTId = iDtId;
                iDtId++;
            }

            foreach (ESWebApiFld fld in x.PathParams.Flds)
            {
                if (fld.ApiFId == 0)
                {
                    fld.ApiFId = iFldId;
                    x.PathParams.Flds.AddId(iFldId, fld.FldName);
                    iFldId++;
                }
            }
        }

        foreach (ESWebApiTab tab in x.ResponseTabs)
        {
            if (tab.ApiTId == 0)
            {
                tab.ApiTId = iDtId;
                x.ResponseTabs.AddId(iDtId, tab.TabName);
                iDtId++;
            }

            if (bt && tab.DtId == 0)
            {
                tab.DtId = iDtId;
                iDtId++;
            }

            foreach (ESWebApiFld fld in tab.Flds)
            {
                if (fld.ApiFId == 0)
                {
                    fld.ApiFId = iFldId;
                    tab.Flds.AddId(iFldId, fld.FldName);
                    iFldId++;
                }
                if (bt && fld.FldId == 0)
                {
                    fld.FldId = iFldId;
                    iFldId++;
                }
            }
        }
    }

    /// <summary>
    /// 新增Api
    /// </summary>
    /// <param name="x"></param>
    /// <param name="reCreate">是否为重建</param>
    /// <returns></returns>
    public bool Add(ref ESWebApi x, bool reCreate = false)
    {
        // With reCreate true (Update's rebuild path) the API keeps its ids, the negated flag goes
        // to the base Add and to _CreatePhysical, and no add log is written.
        bool bResult = false;

        try
        {
            //取一个ID
            if (x.Id == 0)
            {
                // New APIs get their id from SysIdWebApi; an object with a non-zero Id, as in
                // Update's rebuild, keeps it.
                int iId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdWebApi, 1);
                x.Id = iId;
            }

            // Ids are assigned before WriteBO so that every tab and field row carries its final
            // id. With IsDataSource true, DtId and FldId are reserved as well.
            AssignSysIds(ref x, x.IsDataSource);
            x.RefreshDesigner_(m_oConnState);//根据业务对象，刷新一些其他所需的字段，比如细节表等，以便修改设计器高效和快捷

            WriteBO(x);

            // Ids are reserved before the transaction begins, and the records and tables are
            // written inside it. EndTrans in finally receives bResult whether the method returns
            // early, throws or commits.
            BeginTrans(ref bResult);
            if (!Add(false, "", !reCreate))
            {
                return false;
            }

            if (x.IsDataSource)
            {
                foreach (ESWebApiTab tab in x.ResponseTabs)
                {
                    // Each response tab of a data source gets its metadata rows and physical table
                    // after the API record, within the same begun transaction.
                    _CreatePhysical(tab, true, !reCreate);
                }
            }

            bool bResult2 = CommitTrans(ref bResult);

            if (bResult2)
            {
                // RefreshByDB_ runs only after a successful commit.
                x.RefreshByDB_();
            }

            if (bResult2 && !reCreate)
            {
                // Skipped on rebuild, so that an update that goes through delete and re-add is
                // logged once, by Update, as an update.
                LogAction((int)LogResNo.add_logFunc, GetErrMsg((int)LogResNo.add_logDesc, x.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            }

            return bResult2;
        }
        catch (Exception ex)
        {
            // Any exception, including those rethrown by _CreatePhysical, is reported under
            // add_error with the API name and turns into false; the transaction is closed in
            // finally.
            SetErr((int)LogResNo.add_error, CESEnum_ErrType.Customed, ex.Message, x.Name);
            return false;
        }
        finally
        {
            EndTrans(bResult);
        }
    }

    /// <summary>
    /// 修改
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public bool Update(ref ESWebApi x)
    {
        bool bResult = false;

        try
        {

            // Takes one of two paths. When IsDataChanged reports a change, the API is deleted and
            // re-added with its ids kept. Otherwise the stored rows are updated, and the physical
            // tables follow the transition from IsDataSource_0 to IsDataSource.
            x.RefreshDesigner_(m_oConnState);//根据业务对象，刷新一些其他所需的字段，比如细节表等，以便修改设计器高效和快捷

            BeginTrans(ref bResult);

            //如果数据也都删了，重建
            if (x.IsDataChanged())
            {
                // Called without logging and without the reference check, because Add with
                // reCreate true writes the same API back immediately. Delete drops the physical
                // tables and Add recreates them.
                if (!Delete(x.Id, false, false))
                {
                    return false;
                }
                AssignSysIds(ref x, x.IsDataSource);
                if (!Add(ref x, true)) { return false; }
            }
            else
            {
                // DtId and FldId are reserved here only when a non-data-source becomes a data
                // source.
                AssignSysIds(ref x, (x.IsDataSource && !x.IsDataSource_0));
                if (x.IsDataSource && !x.IsDataSource_0)
                {
                    //由非数据源改为数据源时，创建物理数据表
                    foreach (ESWebApiTab tab in x.ResponseTabs)
                    {
                        // bCreate is true, and the last true is forwarded to Add2DB, the same
                        // value Add passes outside a rebuild.
                        _CreatePhysical(tab, true, true);
                    }
                }
                else if (!x.IsDataSource && x.IsDataSource_0)
                {
                    //由数据源改为非数据源时，删除物理数据表
                    foreach (ESWebApiTab tab in x.ResponseTabs)
                    {
                        // Drops the physical table and its metadata, then zeroes DtId and FldId so
                        // that a later switch back to data source reserves fresh ids.
                        _UpdatePhysical(tab, true);
                        _ClearDtIdFldId(tab);
                    }
                }
                else if (x.IsDataSource && x.IsDataSource_0)
                {
                    //修改的数据源情况，物理数据表也要修改
                    foreach (ESWebApiTab tab in x.ResponseTabs)
                    {
                        // For an API that stays a data source, metadata rows are updated and
                        // changed columns are altered, or the table renamed, in place.
                        _UpdatePhysical(tab);
                    }
                }

                // WriteBO runs after the physical changes, so it writes the DtId and FldId values
                // that AssignSysIds assigned or _ClearDtIdFldId reset.
                WriteBO(x);
                if (!Update(false, "", false, ""))
                {
                    return false;
                }
            }
            //通知已经修改变更的响应Tab
            _NotifyChanges(x);

            // Rules are updated before the commit, inside the same transaction. An exception from
            // _NotifyChanges goes to the catch, and the update is reported as failed.
            var bResult2 = CommitTrans(ref bResult);

            if (bResult2)
            {
                x.RefreshByDB_();

                // The update is logged on both paths, including the rebuild, where Add suppressed
                // its own add log.
                LogAction((int)LogResNo.upd_logFunc, GetErrMsg((int)LogResNo.upd_logDesc, x.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            }

            return bResult2;
        }
        catch (Exception ex)
        {
            SetErr((int)LogResNo.upd_error, CESEnum_ErrType.Customed, ex.Message, x.Name);
            return false;
        }
        finally
        {
            EndTrans(bResult);
        }

    }

    /// <summary>
    /// Pushes renames into dependent rules. Writer and reader rules that reference the API get the
    /// new API name and the new names of renamed request fields. For a data source, every response
    /// tab with renamed fields or a new tab name is passed to cESM.RedefineRules. Failures are
    /// thrown, so the caller's transaction is not committed.
    /// </summary>
    private void _NotifyChanges(ESWebApi api)
    {
        //通知已经修改变更的响应Tab
        //1、通知已经变更的字段，更新写数据规则
        cRuleWebApiWriterRepo rtRet = new cRuleWebApiWriterRepo();
        // Joining this transaction lets the rule updates be committed or abandoned together with
        // the API update.
        rtRet.JoinTrans(this);

        var rets = rtRet.GetRefRules(api.Id);

        if (rets == null)
        {
            // A null list means the lookup failed; ThrowError turns the repository's error into an
            // exception for Update's catch.
            ThrowError(rtRet.ErrInfo);
        }

        bool bNeedUpdate = false;
        ESWebApiFld fld;



        foreach (cRuleWebApiWriter rt in rets)
        {
            bNeedUpdate = false;

            //通知改名
            if (api.Name != api.Name_0)
            {
                rt.WebApiNameDest = api.Name;
                bNeedUpdate = true;
            }

            foreach (CESType_RuleFillApi_Req wt in rt.FillManner)
            {
                // The request field is looked up by the ApiFId stored in the rule entry; when none
                // is found, the entry is left as it is.
                fld = api.FindRequestFld(wt.WebApiApiFIdDest);
                if (fld != null && fld.FldName != fld.FldName_0)
                {
                    wt.WebApiFldName = fld.FldName;
                    bNeedUpdate = true;
                }
            }

            if (bNeedUpdate)
            {
                cRuleWebApiWriter rtUpd = rt;
                // MakeDesc is called on the rule before it is saved.
                rtUpd.MakeDesc();

                if (!rtRet.Update(ref rtUpd, null, "", ""))
                {
                    ThrowError(rtRet.ErrInfo);
                }
            }
        }
        {
            //2、通知已经变更的字段，更新读数据规则
            cRuleWebApiReaderRepo rrRet = new cRuleWebApiReaderRepo();
            rrRet.JoinTrans(this);

            var rrs = rrRet.GetRefRules(api.Id);

            if (rrs == null)
            {
                ThrowError(rrRet.ErrInfo);
            }

            foreach (cRuleWebApiReader rr in rrs)
            {
                bNeedUpdate = false;

                //通知改名
                if (api.Name != api.Name_0)
                {
                    rr.WebApiNameDest = api.Name;
                    bNeedUpdate = true;
                }

                foreach (CESType_RuleFillApi_Req wt in rr.FillMannerReq)
                {
                    fld = api.FindRequestFld(wt.WebApiApiFIdDest);
                    if (fld != null && fld.FldName != fld.FldName_0)
                    {
                        wt.WebApiFldName = fld.FldName;
                        bNeedUpdate = true;
                    }
                }

                if (bNeedUpdate)
                {
                    cRuleWebApiReader rrUpd = rr;
                    rrUpd.MakeDesc();

                    if (!rrRet.Update(ref rrUpd, null, "", ""))
                    {
                        ThrowError(rrRet.ErrInfo);
                    }
                }
            }

            // Only data sources have physical response tables whose rules need redefining.
            if (api.IsDataSource && api.ResponseTabs.Count > 0)
            {
                string sFldNameche = "";
                string sFldIdcc = "";
                foreach (ESWebApiTab tab in api.ResponseTabs)
                {
                    sFldNameche = "";
                    sFldIdcc = "";

                    foreach (ESWebApiFld respFld in tab.Flds)
                    {
                        if (respFld.FldName != respFld.FldName_0)
                        {
                            // Collects old:new name pairs and the matching FldIds into parallel
                            // comma-separated lists. Example: renaming amt to amount on FldId 57
                            // gives amt:amount and 57.
                            Pubfunc.f_appItemToList(respFld.FldName_0 + ":" + respFld.FldName, ref sFldNameche,",",false);
                            Pubfunc.f_appItemToList(respFld.FldId.ToString(), ref sFldIdcc, ",", false);

                        }
                    }

                    // A tab is passed on when any field was renamed or the tab itself was renamed;
                    // the old and new tab names and the tab's DtId go along.
                    if (!String.IsNullOrEmpty(sFldNameche) || tab.TabName != tab.TabName_0)
                    {

                        cESM rrRet4 = new cESM();
                        rrRet4.JoinTrans(this);

                        // The cESM instance joins this transaction like the rule repositories
                        // above.
                        rrRet4.RedefineRules(tab.TabName, tab.TabName_0, sFldNameche, tab.DtId, sFldIdcc);
                    }
                }
            }


        }
    }

    /// <summary>
    /// 清空DtId和FldId
    /// </summary>
    /// <param name="tab"></param>
    private void _ClearDtIdFldId(ESWebApiTab tab)
    {
        // Only the in-memory tab changes; the zeros reach the database through the WriteBO and
        // base Update that follow in Update.
        tab.DtId = 0;

        foreach (ESWebApiFld fld in tab.Flds)
        {
            fld.FldId = 0;
        }
    }

    private ESWebApiFlds CreateSysFlds()
    {
        // Reserves four consecutive field ids and builds the system fields in the order update
        // time, record id, PRN, Rn; from a block starting at 500 they get FldIds 500 to 503.
        // MakePhysicalTable adds the same four physical columns, but with Rn before PRN.
        int iId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdFldId, 4);

        ESWebApiFlds ddi = new ESWebApiFlds();

        ESWebApiFld fld = new ESWebApiFld();
        fld.FldName = SysFldName(CESEnum_SysFld_WebApi.sysUpdTime);
        fld.FldId = iId;
        fld.BaseType = CESEnum_BaseType.esBaseTypeDate;
        ddi.Add(fld);
            
            
        fld = new ESWebApiFld();
        fld.FldName = SysFldName(CESEnum_SysFld_WebApi.sysRcId);
        fld.FldId = iId + 1;
        fld.BaseType = CESEnum_BaseType.esBaseTypeString;
        // Record id length 20 matches the sysRcId column MakePhysicalTable creates.
        fld.L = 20;
        ddi.Add(fld);
            
        fld = new ESWebApiFld(); 
        fld.FldName = SysFldName(CESEnum_SysFld_WebApi.sysPRN);
        fld.FldId = iId + 2;
        fld.BaseType = CESEnum_BaseType.esBaseTypeNum;
        ddi.Add(fld);
            
        fld = new ESWebApiFld(); 
        fld.FldName = SysFldName(CESEnum_SysFld_WebApi.sysRn);
        fld.FldId = iId + 3;
        fld.BaseType = CESEnum_BaseType.esBaseTypeNum;
        ddi.Add(fld);
            

        return ddi;
    }

    /// <summary>
    /// 创建物理数据表
    /// </summary>
    /// <param name="x"></param>
    /// <param name="bCreate"></param>
    /// <param name="bt"></param>
    private void _CreatePhysical(ESWebApiTab x, bool bCreate = false, bool bt = true)
    {
        // The order matters. First the metadata buffers are cleared and the system fields
        // generated, then the table, field and ACL metadata rows are inserted. Next the physical
        // table is created with plain names. Last, one row is inserted through a bracketed copy,
        // with sysUpdTime set to DateTime.MinValue, the same single row DeleteData leaves behind.
        try
        {
            ClearDataTableSubs();

            // New system fields and FldIds are created on every call, so each created table gets
            // its own system-field metadata rows.
            x.SysFlds = CreateSysFlds();

            WriteDataTable(x, 0);

            BOTable bt1 = this.SubTable("ES_DataTable");

            // The bt parameter is forwarded unchanged to each Add2DB; Add passes !reCreate for it.
            if (!bt1.Add2DB(-1, "", bt))
            {
                ThrowError(bt1.ErrInfo);
            }
            bt1 = this.SubTable("ES_DataField");

            if (!bt1.Add2DB(-1, "", bt))
            {
                ThrowError(bt1.ErrInfo);
            }

            bt1 = this.SubTable("ES_DtDesignAcl");
            if (!bt1.Add2DB(-1, "", bt))
            {
                ThrowError(bt1.ErrInfo);
            }

            //同时也要创建物理表
            BOTable bt2 = this.MakePhysicalTable(x, false);
            // The table joins this repository's accessor, so it runs inside the same begun
            // transaction as the metadata inserts.
            bt2.JoinTrans(this.m_oDba);
            // bCreate is forwarded to Create; both callers pass true.
            bool ret = bt2.Create(bCreate);
            if (!ret)
            {
                ThrowError(bt2.ErrInfo);
            }

            bt2 = this.MakePhysicalTable(x, true);
            bt2.JoinTrans(this.m_oDba);
            // Only sysUpdTime is set, and it is also the only column listed for the insert below.
            bt2.SetFldValue(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysUpdTime), this.m_oDba.DBMSType), DateTime.MinValue);


            if (!bt2.Add2DB(-1, SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysUpdTime), this.m_oDba.DBMSType), true))
            {
                ThrowError(bt2.ErrInfo);
            }


        }
        catch (Exception ex)
        {
            // Any failure, including those raised by ThrowError above, is rethrown with this
            // prefix for the caller's catch.
            ThrowError("Error in ESWebApi._CreatePhysical: " + ex.Message);
        }
    }


    /// <summary>
    /// 修改物理表
    /// </summary>
    /// <param name="x"></param>
    private void _UpdatePhysical(ESWebApiTab x)
    {
        // Rewrites the tab's metadata rows from the current object, then changes the physical
        // table: changed columns first, rename last.
        try
        {
            ClearDataTableSubs();

            WriteDataTable(x, 0);

            BOTable bt1 = this.SubTable("ES_DataTable");

            if (!bt1.Update2DB(-1, ""))
            {
                ThrowError(bt1.ErrInfo);
            }
            bt1 = this.SubTable("ES_DataField");

            if (!bt1.Update2DB(-1, ""))
            {
                ThrowError(bt1.ErrInfo);
            }

            // Only fields whose IsChanged flag is set have their physical column altered. The other
            // fields change metadata only.
            foreach (ESWebApiFld fld in x.Flds)
            {
                if (fld.IsChanged)
                {
                    // Columns are addressed by the old table name and old field name because the
                    // table is renamed only after this loop. Moving the rename above it would send
                    // these calls to a table name that no longer exists.
                    DBHelper.ModifyFldType(this.m_oDba, x.TabName_0, fld.FldName_0, fld.FldName, fld.InnerType, false);
                }
            }

            if (x.TabName_0 != x.TabName)
            {
                DBHelper.RenameTable(this.m_oDba, x.TabName_0, x.TabName);
            }



        }
        catch (Exception ex)
        {
            ThrowError("Error in ESWebApi._UpdatePhysical: " + ex.Message);
        }
    }

    /// <summary>
    /// 删除物理表，并可同时删除响应Tab对应的数据表记录、字段记录
    /// </summary>
    /// <param name="tab"></param>
    /// <param name="bRec">为真时同时删除元数据记录；为假时只删除物理数据表</param>
    private void _UpdatePhysical(ESWebApiTab tab, bool bRec)
    {
        // Update calls this with bRec true when a data source stops being one; Delete calls it
        // with bRec false. The table dropped is the one named by TabName_0.
        try
        {
            BOTable bt;

            if (bRec)
            {
                ClearDataTableSubs();

                bt = SubTable("ES_DataTable");
                bt.SetFilter("DtId", tab.DtId);
                if (!bt.Delete())
                {
                    ThrowError(bt.ErrInfo);
                }
                bt = SubTable("ES_DataField");
                bt.SetFilter("DtId", tab.DtId);
                if (!bt.Delete())
                {
                    ThrowError(bt.ErrInfo);
                }
                bt = SubTable("ES_DtDesignAcl");
                // The ACL delete is narrowed to the current user as well as the DtId, so ACL rows
                // of other users for that table stay.
                bt.SetFilter("UserId", st.loginInfo.userId);
                bt.SetFilter("DtId", tab.DtId);
                if (!bt.Delete())
                {
                    ThrowError(bt.ErrInfo);
                }
            }

            bt = new BOTable();
            // TabName_0 is used so that the existing table is found even when the tab has been
            // renamed in memory.
            bt.SetTableName(tab.TabName_0);
            bt.JoinTrans(this.m_oDba);
            if (!bt.Drop())
            {
                ThrowError(bt.ErrInfo);
            }
            
        }
        catch (Exception ex)
        {
            ThrowError("Error in ESWebApi._UpdatePhysical: " + ex.Message);
        }
    }

    /// <summary>
    /// 创建用以创建物理数据表的BOTable
    /// </summary>
    /// <param name="x"></param>
    /// <param name="bTable"></param>
    /// <returns></returns>
    private BOTable MakePhysicalTable(ESWebApiTab x, bool bTable = false)
    {
        // Builds an unsaved BOTable describing the tab's physical table: one column per field,
        // typed by BaseType2DataType from BaseType, L and D, followed by the four system columns.
        // bTable false gives plain names, used for Create. bTable true brackets every name for the
        // current DBMS and is used by the data paths: SaveResp2DB, DeleteData and the initial
        // insert.
        BOTable bt = new BOTable();

        bt.SetTableName(bTable ? SqlHelper.AddSquareBrackets(x.TabName, st.dbmsType) : x.TabName);

        CLDBCommon.ESDataTypes dt1 = CLDBCommon.ESDataTypes.esString;

        foreach (ESWebApiFld fld in x.Flds)
        {
            dt1 = DBHelper.BaseType2DataType(fld.BaseType, fld.L, fld.D);

            bt.AddField(bTable? SqlHelper.AddSquareBrackets(fld.FldName, st.dbmsType):fld.FldName, dt1, "", "", fld.L, false, CESEnum_SysId.none, false, "", "", 0, false, true, "",fld.D,fld.InnerType,"", false,false,true,true,"");
        }

        // System columns follow the user columns in the order update time, record id (string,
        // length 20), Rn and PRN; SaveResp2DB fills all four.
        bt.AddField(bTable ? SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysUpdTime), st.dbmsType) : SysFldName(CESEnum_SysFld_WebApi.sysUpdTime), CLDBCommon.ESDataTypes.esDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        bt.AddField(bTable ? SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysRcId), st.dbmsType) : SysFldName(CESEnum_SysFld_WebApi.sysRcId), CLDBCommon.ESDataTypes.esString, "", "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        bt.AddField(bTable ? SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysRn), st.dbmsType) : SysFldName(CESEnum_SysFld_WebApi.sysRn), CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        bt.AddField(bTable ? SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysPRN), st.dbmsType) : SysFldName(CESEnum_SysFld_WebApi.sysPRN), CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        return bt;
    }


    /// <summary>
    /// 删除
    /// </summary>
    /// <param name="id"></param>
    /// <param name="bLog"></param>
    /// <param name="checkRef"></param>
    /// <returns></returns>
    public bool Delete(int id, bool bLog = true, bool checkRef=true)
    {
        // checkRef false skips the reference check, which Update does on its rebuild path; bLog
        // false suppresses the delete log.
        bool bResult = false;

        try
        {
            this.ClearFilter();

            // Loaded with getFlds false, which reads only the tab sub table. That is enough here,
            // because dropping a physical table needs only each tab's loaded name.
            var api = this.GetOne(id, false);

            if (checkRef)
            {
                // The recordset is disposed by using; any row from the reference view blocks the
                // delete with the R85827 resource message.
                using (IESRecordset rs = this.GetRefInfo(api.Id))
                {
                    if (!rs.eof)
                    {
                        ThrowError(ResourceExternal.LoadResString("R85827", "此WebApi已被引用，不能删除。"));
                    }
                }
            }

            // Set after GetOne, which clears all filters; setting it earlier would lose it.
            MainTable.SetFilter("WebApiId", id);

            this.BeginTrans(ref bResult);

            // The base delete runs before the physical drops; for a data source, the table of
            // every response tab is dropped afterwards within the same begun transaction.
            if (!base.Delete(true, false, true))
            {
                return false;
            }

            //如果是数据源，删除物理数据表
            if (api.IsDataSource)
            {
                foreach (ESWebApiTab tab in api.ResponseTabs)
                {
                    this._UpdatePhysical(tab, false);
                }
            }

            bool r = this.CommitTrans(ref bResult);

            if (r)
            {
                if (bLog)
                {
                    LogAction((int)LogResNo.del_logFunc, GetErrMsg((int)LogResNo.del_logDesc, api.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                }
            }

            return r;
        }
        catch (Exception ex)
        {
            this.SetErr((int)LogResNo.del_error, CESEnum_ErrType.Customed, ex.Message);

            return false;
        }
        finally
        {
            this.EndTrans(bResult);
        }
    }


    public bool SaveAs(ref ESWebApi x)
    {
        // Copies the object as a new API: every id is zeroed so that Add and AssignSysIds reserve
        // fresh ones, and ordinary request tabs and all response tabs get a numeric suffix.
        // Request and response tabs are numbered separately, so response tabs orders and items
        // become orders_1 and items_2.
        x.Id = 0;

        int i = 1;
        
        foreach (ESWebApiTab tab in x.RequestTabs)
        {
            tab.ApiTId = 0;
            // The three special tabs keep their names, because ReadBO and ReadTabsFromXml
            // recognise them only by those exact names.
            if (tab.TabName != "headers" && tab.TabName != "urlParam" && tab.TabName != "pathParam")
            {
                tab.TabName = tab.TabName + "_" + i.ToString();
                i++;
            }

            foreach (ESWebApiFld fld in tab.Flds)
            {
                fld.ApiFId = 0;
                fld.ApiTId = 0;
            }
        }

        if (x.RequestHeaders != null)
        {
            x.RequestHeaders.ApiTId = 0;

            foreach (ESWebApiFld fld in x.RequestHeaders.Flds)
            {
                fld.ApiFId = 0;
                fld.ApiTId = 0;
            }
        }

        if (x.RequestQueryParams != null)
        {
            x.RequestQueryParams.ApiTId = 0;

            foreach (ESWebApiFld fld in x.RequestQueryParams.Flds)
            {
                fld.ApiFId = 0;
                fld.ApiTId = 0;
            }
        }

        if (x.PathParams != null)
        {
            x.PathParams.ApiTId = 0;

            foreach (ESWebApiFld fld in x.PathParams.Flds)
            {
                fld.ApiFId = 0;
                fld.ApiTId = 0;
            }
        }

        i = 1;
        foreach (ESWebApiTab tab in x.ResponseTabs)
        {
            tab.ApiTId = 0;
            // Clearing DtId and FldId makes Add reserve new ones when the copy is a data source.
            // The suffixed name gives its physical table a name different from the source's.
            tab.DtId = 0;

            tab.TabName = tab.TabName + "_" + i.ToString();
            i++;

            foreach (ESWebApiFld fld in tab.Flds)
            {
                fld.ApiFId = 0;
                fld.ApiTId = 0;
                fld.FldId = 0;
            }
        }



        return Add(ref x);

    }

    /// <summary>
    /// 根据ID得到某个Api对象
    /// </summary>
    /// <param name="id"></param>
    /// <returns></returns>
    public ESWebApi GetOne(int id, bool getFlds = true)
    {
        // Loads one API by id and returns null when the read fails or no row matches. getFlds true
        // loads the sub tables listed by SubTablesToGet_; false loads only ES_WebApiTab, so tabs
        // come back without fields.
        ClearErr();

        ESWebApi ret = null;

        this.ClearValuesAndFilter();

        //设置过滤
        MainTable.SetFilter("WebApiId", id);

        string ssTable;
        if (getFlds)
        {
            ssTable = this.SubTablesToGet_();
        }
        else
        {
            ssTable = "ES_WebApiTab";
        }

        if (!this.GetOne(false, ssTable))
        {
            return null;
        }

        if (MainTable.RecordNum == 0)
        {
            return null;
        }

        ret = ReadBO();

        // Of the loading methods, only this overload attaches WepApiSysFld.
        ret.WepApiSysFld = DBHelper.GetWepApiSysFld(this.dba);

        return ret;
    }

    /// <summary>
    /// 根据Name得到某个Api对象
    /// </summary>
    /// <param name="name"></param>
    /// <returns></returns>
    public ESWebApi GetOne(string name)
    {
        // Loads by WebApiName, passing an empty sub-table list to the base GetOne. FromXml uses it
        // to detect an existing API, and Execute uses it to find the API to call.
        ClearErr();

        ESWebApi ret = null;

        this.ClearValuesAndFilter();

        //设置过滤
        MainTable.SetFilter("WebApiName", name);


        if (!this.GetOne(false, ""))
        {
            return null;
        }

        if (MainTable.RecordNum == 0)
        {
            return null;
        }

        ret = ReadBO();


        return ret;
    }

    /// <summary>
    /// 唯一性检查
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public bool CheckUnique(ESWebApi x, ref string msg)
    {
        // Writes the object into the buffers and checks it without saving: first the WebApiName
        // alternate key, then each tab name other than the three special ones. The first failure
        // copies the table's ErrDescription into msg and returns false. The buffers keep the
        // written object afterwards.
        ClearErr();

        this.ClearValuesAndFilter();

        WriteBO(x);

        bool bCheck = MainTable.CheckUnique();

        if (!bCheck)
        {
            msg = MainTable.ErrDescription;

            return bCheck;
        }

        BOTable t = SubTable("ES_WebApiTab");

        for (int i = 0; i < t.RecordNum; i++)
        {
            // The special tab names occur in many APIs, so they are left out of the uniqueness
            // check.
            if (t.GetFldText("TabName", i) == "headers" || t.GetFldText("TabName", i) == "urlParam" || t.GetFldText("TabName", i) == "pathParam")
            {
                continue;
            }

            bCheck = t.CheckKeyUnique("TabName", i, false, 0);

            if (!bCheck)
            {
                msg = t.ErrDescription;

                return bCheck;
            }
        }

        return bCheck;
    }

    /// <summary>
    /// 得到所有Api对象的一个集合
    /// </summary>
    /// <param name="filter"></param>
    /// <returns></returns>
    public ESWebApis GetAll(CESType_FilterWebApi filter, bool withDetail = false)
    {
        // Filters combine. ClassId matches Path with a LIKE pattern, Ids and Names are comma lists
        // turned into IN filters, and IsDataSource is parsed as an integer. A parse error is
        // caught, and the method returns null with the error set.
        try
        {

            ESWebApis ret = new ESWebApis();

            ESWebApi ws = null;

            this.ClearValuesAndFilter();

            if (filter.ClassId != 0)
            {
                // ClassId 12 gives the pattern %.12.%, which matches any Path containing .12.
                this.MainTable.SetFilter("Path", "%."+ filter.ClassId + ".%","like");
            }
            if (!String.IsNullOrEmpty(filter.Ids))
            {
                string[] ids = filter.Ids.Split(',');
                // The first id opens the IN filter and the rest are added to it: 3,7 gives
                // WebApiId in 3 and 7.
                this.MainTable.SetFilter("WebApiId", int.Parse(ids[0]), "in");
                for (int i = 1; i < ids.Length; i++)
                {
                    this.MainTable.AddValue2Filter("WebApiId", int.Parse(ids[i]));
                }
            }

            if (!String.IsNullOrEmpty(filter.Names))
            {
                string[] names = filter.Names.Split(',');
                this.MainTable.SetFilter("WebApiName", names[0], "in");
                for (int i = 1; i < names.Length; i++)
                {
                    this.MainTable.AddValue2Filter("WebApiName", names[i]);
                }
            }

            if (!String.IsNullOrEmpty(filter.IsDataSource))
            {
                MainTable.SetFilter("IsDataSource", int.Parse(filter.IsDataSource));
            }
            


            //是超级用户
            if(String.IsNullOrEmpty(filter.DesignerId) || filter.DesignerId == "0")
            {
                // An empty or 0 DesignerId lists every matching API in one query; the negated
                // withDetail goes into the fourth GetList argument.
                if (!this.GetList(true, false, "", !withDetail))
                {
                    return null;
                }
            }
            else
            {
                //所有用户都可设计的
                this.MainTable.SetFilter("OtherCanUpd", 1);

                // Otherwise two queries run: first the APIs open to all designers (OtherCanUpd 1),
                // then the designer's own restricted ones (OtherCanUpd 0 and CreUId). The second
                // GetList gets true as its second argument, and the loop below reads every
                // main-table row after both.
                if (!this.GetList(true, false, "", !withDetail))
                {
                    return null;
                }

                //设计者单位下的
                this.MainTable.SetFilter("OtherCanUpd", 0);
                this.MainTable.SetFilter("CreUId", filter.DesignerId);

                if (!this.GetList(true, true, "", !withDetail))
                {
                    return null;
                }
            }

            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                // ReadBO matches sub-table rows by WebApiId, so each API gets only its own tabs
                // even though all were loaded together.
                ws = ReadBO(i);

                ret.Add(ws.Name, ws, ws.Id);
            }

            return ret;
        }
        catch (Exception ex)
        {
            this.SetErr("Error in ESWebApiRepo.GetAll: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// 返回IESRecordset
    /// </summary>
    /// <returns></returns>
    public IESRecordset GetRs()
    {
        this.ClearErr();

        this.ClearValuesAndFilter();


        IESRecordset rs = null;

        try
        {
            // Returns the id, name, path and class name columns of every API; the buffers were
            // just cleared, so no filter applies.
            rs = this.MainTable.GetRs(false, "WebApiId,WebApiName,Path,ClassName");
            return rs;
        }
        catch (Exception ex)
        {
            this.SetErr("Error in ESWebApi.GetRs: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }


    }

    /// <summary>
    /// 转化为Xml
    /// </summary>
    /// <returns></returns>
    public string ToXml(string rtId)
    {
        // Exports, as one WebApis element, every API used by the writer or reader rules whose RtId
        // equals rtId. A rule uses an API either directly through WebApiIdDest or, for data-source
        // APIs, through a response tab whose name appears in the rule's SDts. Returns an empty
        // string when nothing matches or on error.
        try
        {
            this.ClearErr();

            string ssRet = "";

            IESRecordset rs = null;
            string sql = "";
            sql = "SELECT api.WebApiId ";
            sql += "FROM ES_WebApi api, ES_RuleWebApiWriter rw, ES_Rules r, ES_Tmp rt ";
            sql += "WHERE api.WebApiId = rw.WebApiIdDest AND rw.RuleId = r.RuleId AND r.RtId = rt.RtId ";
            sql += "AND rt.RtId = ? ";
            sql += "UNION ";
            sql += "SELECT api.WebApiId ";
            sql += "FROM ES_WebApi api, ES_WebApiTab wt, ES_RuleWebApiWriter rw, ES_Rules r, ES_Tmp rt ";
            // The concatenation syntax differs by DBMS: N literals with + for SQL Server, fCONCAT
            // for MySQL, CONCAT otherwise. Each form wraps SDts in commas before the LIKE.
            if (this.m_oDba.DBMSType == DBMSTypes.SQLServer)
            {
                sql += "WHERE api.WebApiId = wt.WebApiId AND N',' + rw.SDts + N',' LIKE N'%' + wt.TabName + N'%' ESCAPE '\\' ";
            }
            else if (this.m_oDba.DBMSType == DBMSTypes.MySQL)
            {
                sql += "WHERE api.WebApiId = wt.WebApiId AND fCONCAT(',', rw.SDts, ',') LIKE fCONCAT('%', wt.TabName, '%') ESCAPE '\\' ";
            }
            else
            {
                sql += "WHERE api.WebApiId = wt.WebApiId AND CONCAT(',', rw.SDts, ',') LIKE CONCAT('%', wt.TabName, '%') ESCAPE '\\' ";
            }
            sql += "AND rw.RuleId = r.RuleId AND r.RtId = rt.RtId AND api.IsDataSource = 1 And wt.IsRequest = 0 ";
            sql += "AND rt.RtId = ? ";
            sql += "UNION ";
            sql += "SELECT api.WebApiId ";
            sql += "FROM ES_WebApi api, ES_RuleWebApiReader rw, ES_Rules r, ES_Tmp rt ";
            sql += "WHERE api.WebApiId = rw.WebApiIdDest AND rw.RuleId = r.RuleId AND r.RtId = rt.RtId ";
            sql += "AND rt.RtId = ? ";
            sql += "UNION ";
            sql += "SELECT api.WebApiId ";
            sql += "FROM ES_WebApi api, ES_WebApiTab wt, ES_RuleWebApiReader rw, ES_Rules r, ES_Tmp rt ";
            if (this.m_oDba.DBMSType == DBMSTypes.SQLServer)
            {
                sql += "WHERE api.WebApiId = wt.WebApiId AND N',' + rw.SDts + N',' LIKE N'%' + wt.TabName + N'%' ESCAPE '\\' ";
            }
            else if (this.m_oDba.DBMSType == DBMSTypes.MySQL)
            {
                sql += "WHERE api.WebApiId = wt.WebApiId AND fCONCAT(',', rw.SDts, ',') LIKE fCONCAT('%', wt.TabName, '%') ESCAPE '\\' ";
            }
            else
            {
                sql += "WHERE api.WebApiId = wt.WebApiId AND CONCAT(',', rw.SDts, ',') LIKE CONCAT('%', wt.TabName, '%') ESCAPE '\\' ";
            }
            sql += "AND rw.RuleId = r.RuleId AND r.RtId = rt.RtId AND api.IsDataSource = 1 And wt.IsRequest = 0 ";
            sql += "AND rt.RtId = ? ";
            // The statement has four placeholders, one per UNION branch, so rtId is bound four
            // times in order.
            CLDBCommon.cESParams pars = new CLDBCommon.cESParams();
            DBHelper.SetCol(ref pars, "rtId0", rtId, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "rtId1", rtId, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "rtId2", rtId, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "rtId3", rtId, CLDBCommon.ESDataTypes.esString);
            rs = this.m_oDba.ExecQuery(sql, pars);

            while (!rs.eof)
            {
                // Ids are gathered into a comma list, which GetAll turns back into an IN filter;
                // UNION already removes duplicate ids.
                Pubfunc.f_appItemToList(rs.get_fieldsInt("WebApiId", 0).ToString(), ref ssRet, ",", false);
                rs.MoveNext();
            }

            if (String.IsNullOrEmpty(ssRet))
            {
                return "";
            }


            CESType_FilterWebApi f = new CESType_FilterWebApi();
            f.Ids = ssRet;
            // withDetail true is passed, so the APIs are read with detail before ToXmlNode
            // serialises them.
            ESWebApis webapis = this.GetAll(f, true);

            if (webapis == null)
            {
                return "";
            }

            if (webapis.Count == 0)
            {
                return "";
            }

            XmlDocument xmlDoc = new XmlDocument();
            XmlElement eleWebApis = xmlDoc.CreateElement("WebApis");
            foreach (ESWebApi webapi in webapis)
            {
                eleWebApis.AppendChild(webapi.ToXmlNode(xmlDoc));
            }

            return (eleWebApis.OuterXml);



        }
        catch (Exception ex)
        {
            this.SetErr("Error in ESWebApiRepo.ToXml: " + ex.Message, CESEnum_ErrType.Customed);
            return "";
        }
    }

    /// <summary>
    /// 由Xml初始化Api。
    /// </summary>
    /// <param name="node"></param>
    /// <returns></returns>
    public bool FromXml(XmlElement node)
    {
        try
        {
            // Imports one API element. An API with the same Name already in the database is left
            // untouched and counts as success. Otherwise a new object is built with all ids 0, so
            // Add reserves them; Method defaults to POST and the numeric flags to 0.
            string name = Pubfunc.getNodeAttr(node, "Name", "");

            var api = this.GetOne(name);

            //如果存在，返回正确
            if (api != null)
            {
                return true;
            }

            api = new ESWebApi();

            api.Name = name;
            api.OtherCanDesign = Pubfunc.getNodeAttr(node, "OtherCanDesign",0) == 1;
            api.RequestData = Pubfunc.getNodeAttr(node, "RequestData","");
            api.ResponseData = Pubfunc.getNodeAttr(node, "ResponseData","");
            api.ApiUrl = Pubfunc.getNodeAttr(node, "ApiUrl","");
            api.IsDataSource = Pubfunc.getNodeAttr(node, "IsDataSource",0) == 1;
            api.Method = Pubfunc.getNodeAttr(node, "Method", "POST");
            api.ClassFullName = Pubfunc.getNodeAttr(node, "ClassFullName", "");

            // A non-empty ClassFullName is resolved through ESWebApiClassRepo, connected with this
            // repository's connection state; its BATH_Import_ returns the ClassId.
            if (!String.IsNullOrEmpty(api.ClassFullName))
            {
                ESWebApiClassRepo wapiclassRet = new ESWebApiClassRepo();
                wapiclassRet.Connect(this.m_oConnState);
                api.ClassId = wapiclassRet.BATH_Import_(api.ClassFullName);
            }

            // SelectSingleNode returns null when ReqTabs or ResTabs is missing; ReadTabsFromXml
            // then fails on the null element, and the catch below makes the import return false.
            ReadTabsFromXml((XmlElement)node.SelectSingleNode("ReqTabs"), ref api, true);
            ReadTabsFromXml((XmlElement)node.SelectSingleNode("ResTabs"), ref api, false);

            if (!this.Add(ref api))
            {
                this.ThrowError(this.ErrInfo);
            }

            return true;
        }
        catch (Exception ex)
        {
            this.SetErr(ex);

            return false;
        }
    }

    private void ReadTabsFromXml(XmlElement els, ref ESWebApi wapi, bool req)
    {
        // Each child element is a tab, and its children are the tab's fields. Only names, paths,
        // types and flags are read, so ids stay 0. req, not the tab's IsRequest attribute, decides
        // between request routing (which pulls out headers, urlParam and pathParam by name) and
        // ResponseTabs.
        foreach (XmlElement el in els.ChildNodes)
        {
            ESWebApiTab tab = new ESWebApiTab();
            tab.TabName = Pubfunc.getNodeAttr(el, "TabName","");
            tab.TabPath = Pubfunc.getNodeAttr(el, "TabPath","");
            tab.TabType = (CESEnum_WebApiTabType)Pubfunc.getNodeAttr(el, "TabType",0);
            tab.IsRequest = Pubfunc.getNodeAttr(el, "IsRequest",0) == 1;

            ESWebApiFld fld;
            foreach (XmlElement elf in el.ChildNodes)
            {
                fld = new ESWebApiFld();
                fld.FldName = Pubfunc.getNodeAttr(elf, "FldName","");
                fld.FldPath = Pubfunc.getNodeAttr(elf, "FldPath", "");
                fld.DefaultVal = Pubfunc.getNodeAttr(elf, "DefaultVal", "");
                fld.IsShow = Pubfunc.getNodeAttr(elf, "IsShow",0) == 1;
                fld.SuccCode = Pubfunc.getNodeAttr(elf, "SuccCode","");
                fld.DataType = Pubfunc.getNodeAttr(elf, "DataType","");
                fld.BaseType = (CESEnum_BaseType)Pubfunc.getNodeAttr(elf, "BaseType",0);
                fld.InnerType = Pubfunc.getNodeAttr(elf, "InnerType","");
                fld.L = Pubfunc.getNodeAttr(elf, "L",0);
                fld.D = Pubfunc.getNodeAttr(elf, "D",0);
                fld.IgnoreQuotation = Pubfunc.getNodeAttr(elf, "IgnoreQuotation", 0) == 1;

                tab.Flds.Add(fld);
            }
            if (req)
            {
                if (tab.TabName == "headers")
                {
                    wapi.RequestHeaders = tab;
                }
                else if (tab.TabName == "urlParam")
                {
                    wapi.RequestQueryParams = tab;
                }
                else if (tab.TabName == "pathParam")
                {
                    wapi.PathParams = tab;
                }
                else
                    wapi.RequestTabs.Add(tab);
            }
            else
            {
                wapi.ResponseTabs.Add(tab);
            }
        }
    }

    /// <summary>
    /// 获取指定WebApi的引用情况
    /// </summary>
    /// <param name="webApiId"></param>
    /// <returns></returns>
    public IESRecordset GetRefInfo(int webApiId)
    {
        // Returns the reference-view rows for the API, or null with the error set when the query
        // throws. The caller owns the recordset and must dispose of it, as Delete does with using.
        BOTable bt = SubTable("ES_v_WebApiRef");

        bt.ClearValuesAndFilter();

        bt.SetFilter("WebApiId", webApiId);

        IESRecordset rs = null;

        try
        {
            rs = bt.GetRs(false, "");
            return rs;
        }
        catch (Exception ex)
        {
            this.SetErr("Error in ESWebApiRepo.GetRefInfo: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// 执行某个Api
    /// </summary>
    /// <param name="apiName"></param>
    /// <returns></returns>
    public string Execute(string apiName)
    {
        try
        {
            // Calls the named API with its stored RequestData, no headers and an empty first
            // argument. It returns the request text x.Call reports through its last ref parameter,
            // not the response, and errors come back as a prefixed string instead of an exception.
            var api = GetOne(apiName);


            string respData = "";
            string reqDataTmp = "";
            api.Call("", api.RequestData, new Dictionary<string,string>(), ref respData, ref reqDataTmp);

            return reqDataTmp;
        }
        catch (Exception ex)
        {
            return "Error in ESWebApi.Execute: " + ex.Message;
        }
    }


    /// <summary>
    /// 把接口返回的结果存到数据库
    /// </summary>
    /// <param name="x"></param>
    /// <param name="resp"></param>
    /// <param name="rcId"></param>
    /// <returns></returns>
    public bool SaveResp2DB(ESWebApi x, string resp, string rcId)
    {
        // Maps the response JSON into rows of each response tab's physical table, deletes rows
        // already stored under the same rcId, and inserts the new rows, all in one transaction.
        // Tabs with the default TabType get exactly one row; other types get one row per value
        // found under the fields' paths.
        bool bResult = false;//批量事务是否成功

        try
        {
            BeginTrans(ref bResult);

            BOTable bt;
            string ssHistFldNames;
            foreach (ESWebApiTab tab in x.ResponseTabs)
            {

                bt = MakePhysicalTable(tab, true);
                bt.JoinTrans(this.m_oDba);
                ssHistFldNames = "";

                // Single-row case: each field takes the single token at its FldPath, and the
                // system columns get the current time, rcId, and 1 for both Rn and PRN.
                if (tab.TabType == default(CESEnum_WebApiTabType))
                {
                    foreach (ESWebApiFld fld in tab.Flds)
                    {
                        string val = ESJsonHelper.JsonSelectToken_1_String(resp, fld.FldPath);
                        bt.SetFldValue(SqlHelper.AddSquareBrackets(fld.FldName, st.dbmsType), val, 0);
                        // ssHistFldNames lists the columns to insert; the system columns are
                        // appended after the branch, so Add2DB inserts exactly the columns that
                        // were set.
                        Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(fld.FldName, st.dbmsType), ref ssHistFldNames);
                    }

                    bt.SetFldValueCurrentTime(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysUpdTime), st.dbmsType), 0);

                    bt.SetFldValue(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysRcId), st.dbmsType), rcId, 0);

                    bt.SetFldValue(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysRn), st.dbmsType), 1, 0);

                    bt.SetFldValue(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysPRN), st.dbmsType), 1, 0);
                }
                else
                {
                    List<int> parentRns = null;
                    int iRows = 0;
                    foreach (ESWebApiFld fld in tab.Flds)
                    {
                        // Multi-row case: each field's values fill rows 0 to n-1 of its column,
                        // and the row count is the longest list; columns of fields with fewer
                        // values stay unset in the remaining rows. If one field yields 3 values
                        // and another 5, 5 rows are written.
                        List<object> vals = ESJsonHelper.JsonSelectToken_n_String(resp, fld.FldPath, ref parentRns);
                        for (int r = 0; r < vals.Count; r++)
                        {
                            bt.SetFldValue(SqlHelper.AddSquareBrackets(fld.FldName, st.dbmsType), vals[r], r);
                        }
                        Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(fld.FldName, st.dbmsType), ref ssHistFldNames);

                        if (vals.Count > iRows)
                        {
                            iRows = vals.Count;
                        }
                    }

                    // Parent row numbers are re-read along the first field's path and used as PRN
                    // for every row, which requires the tab to have at least one field. Rn is the
                    // 1-based row number, so row 0 gets Rn 1.
                    parentRns = new List<int>();
                    ESJsonHelper.JsonSelectToken_n_String(resp, tab.Flds.Item(0).FldPath, ref parentRns);

                    for (int r = 0; r < iRows; r++)
                    {
                        bt.SetFldValueCurrentTime(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysUpdTime), st.dbmsType), r);
                        bt.SetFldValue(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysRcId), st.dbmsType), rcId, r);
                        bt.SetFldValue(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysRn), st.dbmsType), r + 1, r);
                        bt.SetFldValue(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysPRN), st.dbmsType), parentRns[r], r);
                    }
                }

                Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysUpdTime), st.dbmsType), ref ssHistFldNames);
                Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysRcId), st.dbmsType), ref ssHistFldNames);
                Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysRn), st.dbmsType), ref ssHistFldNames);
                Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysPRN), st.dbmsType), ref ssHistFldNames);

                // Deleting by rcId before inserting makes a repeated save under the same rcId
                // replace the earlier rows instead of adding to them.
                bt.SetFilter(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysRcId), st.dbmsType), rcId);
                if (!bt.Delete())
                {
                    ThrowError(bt.ErrInfo);
                }

                if (!bt.Add2DB(-1, ssHistFldNames, false))
                {
                    ThrowError(bt.ErrInfo);
                }

                SetBOTable(bt);

            }

            bool bSuccess = CommitTrans(ref bResult);

            return bSuccess;
        }
        catch (Exception ex)
        {
            SetErr(ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bResult);
        }
    }

    /// <summary>
    /// 根据规则取出请求数据，生成请求内容
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    internal bool _Call(string rule, ESWebApi x, IDBAccessor dba, ref string reqData, ref string respData, ref Dictionary<string, string> heads)
    {
        // Builds request data for a rule. Each request tab, including the three special tabs when
        // present, becomes a DataTable read for this rule, and GreateRequestData turns the DataSet
        // into reqData, respData and heads. An empty rule skips all of this and returns true with
        // the ref arguments unchanged.
        try
        {
            if (!String.IsNullOrEmpty(rule))
            {
                var ds = new DataSet();
                foreach (ESWebApiTab tab in x.RequestTabs)
                {
                    ds.Tables.Add(TabToTable(tab, dba, rule));
                }
                if (x.RequestHeaders != null)
                {
                    ds.Tables.Add(TabToTable(x.RequestHeaders, dba, rule));
                }
                if (x.RequestQueryParams != null)
                {
                    ds.Tables.Add(TabToTable(x.RequestQueryParams, dba, rule));
                }
                if (x.PathParams != null)
                {
                    ds.Tables.Add(TabToTable(x.PathParams, dba, rule));
                }
                // GreateRequestData reports failure through x.ErrInfo, which is rethrown and then
                // turned into false with the error set.
                if (!x.GreateRequestData(ds, ref reqData, ref respData, ref heads))
                {
                    ThrowError(x.ErrInfo);
                }
            }

            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }

    /// <summary>
    /// 调用Api并保存返回结果到数据库
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    internal bool _Call(string micro, string reqData, Dictionary<string, string> heads, ESWebApi x, string rcId)
    {
        // Invokes the API, logs the call and, for a data source, saves the response. The log row
        // is written before success is checked, so failed calls are logged too. Old logs are then
        // pruned when KeepTimeDays is positive, and a failure is raised with the request text and
        // the response hint.
        try
        {
            string reqDataTmp = "";

            string respData = "";
            bool bRet = x.Call(micro, reqData, heads, ref respData, ref reqDataTmp);

            ESWebApiLogSetting setting = GetLogSetting();

            // The response is appended to the log text only when SaveResponse is on; the error
            // message on failure always includes it.
            var respHints = ResourceExternal.LoadResString("R85830", "\r\n\r\n  调用结果：") + respData;

            var opDesc = reqDataTmp;

            if (setting.SaveResponse)
            {
                opDesc = opDesc + respHints;
            }

            // State is 1 for success and 0 for failure.
            AddLog(opDesc, x.Id, bRet?1:0);

            if (setting.KeepTimeDays > 0)
            {
                ClearLog(setting.KeepTimeDays);
            }
            
            if (!bRet)
            {
                ThrowError(reqDataTmp + respHints);
            }

            if (x.IsDataSource)
            {
                // The response is stored through a new accessor and a separate repository, so
                // SaveResp2DB commits in its own transaction. The cast below selects BOSet's
                // Connect, not the hiding Connect of this class.
                IDBAccessor dba1 = DBHelper.CreateDba(st, "");
                ESWebApiRepo wr = new ESWebApiRepo();
                ((BOSet)wr).Connect(dba1);

                if (!wr.SaveResp2DB(x, respData, rcId))
                {
                    ThrowError(wr.ErrInfo);
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }

    /// <summary>
    /// 把tab请求字段的数据通过规则取出来，变成一个table
    /// </summary>
    /// <param name="tab"></param>
    /// <param name="rule"></param>
    /// <returns></returns>
    private DataTable TabToTable(ESWebApiTab tab, IDBAccessor dba, string rule)
    {
        // Reads the rows of table apiT followed by the tab's ApiTId (apiT42 for ApiTId 42) whose
        // kk column equals the rule, into a DataTable named after the tab. Columns are created per
        // field from BaseType; values are then copied from recordset columns whose name starts
        // with f.
        var sql = "select * from apiT" + tab.ApiTId + " where kk=?";
        CLDBCommon.cESParams pars = new CLDBCommon.cESParams();
        DBHelper.SetCol(ref pars, "kk", rule, CLDBCommon.ESDataTypes.esString);
        var rs = dba.ExecQuery(sql, pars);

        var dt = new DataTable();
        dt.TableName = tab.TabName;

        foreach (ESWebApiFld fld in tab.Flds)
        {
            switch (fld.BaseType)
            {
                case CESEnum_BaseType.esBaseTypeNum:
                    // Numbers without decimals map by length: L up to 10 gives Int32, up to 19
                    // Int64, and anything else, including any D above 0, gives decimal. Example: L
                    // 8 D 0 is Int32, L 15 D 0 is Int64, L 10 D 2 is decimal.
                    if (fld.D == 0 && fld.L <= 10)
                    {
                        dt.Columns.Add(tab.GetFldJsonName(fld.ApiFId), typeof(Int32));
                    }
                    else if (fld.D == 0 && fld.L <= 19)
                    {
                        dt.Columns.Add(tab.GetFldJsonName(fld.ApiFId), typeof(Int64));
                    }
                    else
                    {
                        dt.Columns.Add(tab.GetFldJsonName(fld.ApiFId), typeof(decimal));
                    }
                    break;
                case CESEnum_BaseType.esBaseTypeDate:
                    dt.Columns.Add(tab.GetFldJsonName(fld.ApiFId), typeof(String));
                    break;
                case CESEnum_BaseType.esBaseTypeString:
                case CESEnum_BaseType.esBaseTypeNText:
                    // String and text fields flagged IgnoreQuotation get a bool column instead of
                    // a string one; dates are carried as strings.
                    if (fld.IgnoreQuotation)
                    {
                        dt.Columns.Add(tab.GetFldJsonName(fld.ApiFId), typeof(bool));
                    }
                    else
                    {
                        dt.Columns.Add(tab.GetFldJsonName(fld.ApiFId), typeof(String));
                    }
                    break;
                default:
                    dt.Columns.Add(tab.GetFldJsonName(fld.ApiFId), typeof(String));
                    break;
            }
        }

        DataRow dr;
        using (rs)
        {
            while (!rs.eof)
            {
                dr = dt.NewRow();
                for (int i = 0; i < rs.fieldCount - 1; i++)
                {
                    if (rs.get_fieldName(i).ToLower().StartsWith("f"))
                    {
                        var v = rs.get_fields(i);
                        // Nulls become an empty string for string, date and text columns and 0 for
                        // bool and int ones; other types stay null.
                        if (v == null)
                        {
                            switch (rs.get_fieldType(i))
                            {
                                case ESDataTypes.esString:
                                case ESDataTypes.esDateTime:
                                case ESDataTypes.esNText:
                                    v = "";
                                    break;
                                case ESDataTypes.esBool:
                                case ESDataTypes.esInt:
                                    v = 0;
                                    break;
                            }
                        }

                        // The target column is found through GetFldJsonName with the recordset
                        // column name, while the columns were created through GetFldJsonName with
                        // ApiFId. Both must yield the same name, or the DataRow indexer throws for
                        // an unknown column.
                        dr[tab.GetFldJsonName(rs.get_fieldName(i))] = v;
                    }
                }
                dt.Rows.Add(dr);
                rs.MoveNext();
            }
        }

        return dt;
    }

    /// <summary>
    /// 重建物理表
    /// </summary>
    /// <param name="webApi"></param>
    /// <param name="dba"></param>
    internal void gc_Rebuildata(ESWebApi webApi, IDBAccessor dba)
    {
        // Recreates the tables built by ToBOTable for every request tab, the special tabs
        // included; response tabs are not touched.
        foreach (ESWebApiTab tab in webApi.RequestTabs)
        {
            gc_Rebuildata(tab, dba);
        }
        if (webApi.RequestHeaders != null)
        {
            gc_Rebuildata(webApi.RequestHeaders, dba);
        }
        if (webApi.RequestQueryParams != null)
        {
            gc_Rebuildata(webApi.RequestQueryParams, dba);
        }
        if (webApi.PathParams != null)
        {
            gc_Rebuildata(webApi.PathParams, dba);
        }
    }

    /// <summary>
    /// 重建物理表
    /// </summary>
    /// <param name="tab"></param>
    /// <param name="dba"></param>
    private void gc_Rebuildata(ESWebApiTab tab, IDBAccessor dba)
    {
        var bt = new BOTable();
        // The empty BOTable above is replaced by the one ToBOTable returns; it is connected to the
        // given accessor and created with true.
        bt = tab.ToBOTable();
        bt.Connect(dba);
        if (!bt.Create(true))
        {
            ThrowError(bt.ErrInfo);
        }
    }

    /// <summary>
    /// 获取操作日志
    /// </summary>
    /// <param name="rowCount"></param>
    /// <param name="pageSize"></param>
    /// <param name="pageNo"></param>
    /// <returns></returns>
    public IESRecordset GetLog(ref int rowCount, int pageSize = 0, int pageNo = 0)
    {
        // Returns one page of log rows, newest OpTime first, with display columns chosen by
        // FldNames; pageNo is passed by ref, and rowCount receives the total. A null result sets
        // the error from the table.
        BOTable bt = SubTable("ES_WebApiLog");
        IESRecordset rs = new IESRecordset();
        string ss = "LogId,OpTime,UserName,AppName,WebApiName,StateDesc,AgentName,LoginTypeDesc,Computer,Ip";
        ss = bt.FldNames(EnumFldPrefix.none, true, false, false, false, ss, true, false, false, false, false, true);

        bt.ClearValuesAndFilter();
        // Sorting uses the bracketed display name of OpTime, looked up in Flds with the lowercase
        // key.
        string sort = SqlHelper.AddSquareBrackets(bt.Flds["OpTime".ToLower()].FldNameDisp, st.dbmsType) + " desc";
        int iPageCount = 0;
        rs = bt.GetRsOnePage(pageSize, ref pageNo, ref iPageCount, ref rowCount, ss,sort, false);

        if (rs == null)
        {
            SetErr(bt.ErrInfo);
        }
        return rs;
    }

    /// <summary>
    /// 获取指定Id的日志的而描述
    /// </summary>
    /// <param name="logId">日志Id</param>
    /// <returns></returns>
    public string GetOpDesc(string logId)
    {
        // Reads only OpDesc for the log row: an unknown id returns an empty string, and a read
        // failure throws.
        BOTable bt = SubTable("ES_WebApiLog");
        bt.ClearValuesAndFilter();

        bt.SetFilter("LogId", logId);

        if (!bt.GetOne("OpDesc", false))
        {
            ThrowError(bt.ErrInfo);
        }

        if (bt.RecordNum == 0) { return ""; }

        return bt.GetFldValue<string>("OpDesc");

    }

    private void AddLog(string opDesc, int webApiId, int state)
    {
        try
        {
            // The log goes through its own accessor and is committed there, so it is kept even
            // when the caller's work fails afterwards; any error is rethrown with the method
            // prefix.
            IDBAccessor dba1 = DBHelper.CreateDba(st, "");
            // Log ids are string ids taken one at a time from SysIdLogId.
            string logId = DBHelper.GetSysId_s(dba1, CESEnum_SysId.SysIdLogId, 1);

            // Fourteen placeholders, bound in the same order by the SetCol calls below; OpTime is
            // not in the column list.
            string sql = "insert into ES_WebApiLog(LogId,WebApiId,State,UserId,UserLogin,UserName,Computer,Ip,AgentId,AgentLogin,AgentName,AppNo,LoginType,OpDesc) values (?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
            CLDBCommon.cESParams pars = new CLDBCommon.cESParams();

            DBHelper.SetCol(ref pars, "LogId", logId, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "WebApiId", webApiId, CLDBCommon.ESDataTypes.esInt);
            DBHelper.SetCol(ref pars, "State", state, CLDBCommon.ESDataTypes.esInt);
            DBHelper.SetCol(ref pars, "UserId", st.loginInfo.userId, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "UserLogin", st.loginInfo.userLogin, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "UserName", st.loginInfo.userName, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "Computer", st.clientInfo.computerName, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "Ip", st.clientInfo.ip, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "AgentId", st.loginInfo.agentId, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "AgentLogin", st.loginInfo.agentLogin, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "AgentName", st.loginInfo.agentName, CLDBCommon.ESDataTypes.esString);
            DBHelper.SetCol(ref pars, "AppNo", st.loginInfo.appNo, CLDBCommon.ESDataTypes.esInt);
            DBHelper.SetCol(ref pars, "LoginType", (int)st.loginInfo.loginType, CLDBCommon.ESDataTypes.esInt);
            DBHelper.SetCol(ref pars, "OpDesc", opDesc, CLDBCommon.ESDataTypes.esString);
            dba1.ExecSql(ref sql, pars);

            dba1.CommitTrans();

        }
        catch (Exception ex)
        {
            throw new Exception("Error in ESWebApi.AddLog: " + ex.Message);
        }
    }


    /// <summary>
    /// 清空日志
    /// </summary>
    /// <param name="keepTimeDays">保留天数</param>
    /// <returns></returns>
    public bool ClearLog(int keepTimeDays = 0)
    {
        bool bResult = false;

        try
        {
            this.ClearFilter();
            BOTable bt = this.SubTable("ES_WebApiLog");
            // With keepTimeDays positive, only rows older than now minus that many days are
            // deleted, so 30 removes entries whose OpTime is more than 30 days old. With 0 or
            // less, no time limit applies. The delete runs in this instance's transaction.
            bt.SetFilter("LogId", "", "<>");
            if (keepTimeDays > 0)
            {
                DateTime now = DateTime.Now;
                var lastTime = now.AddDays(keepTimeDays * -1);
                bt.SetFilter("OpTime", lastTime, "<");
            }

            this.BeginTrans(ref bResult);
            if (!bt.Delete())
            {
                this.SetErr(bt.ErrInfo);
                return false;
            }

            bool r = this.CommitTrans(ref bResult);

            return r;
        }
        catch (Exception ex)
        {
            this.SetErr(ex.Message, CESEnum_ErrType.Customed);

            return false;
        }
        finally
        {
            this.EndTrans(bResult);
        }
    }

    /// <summary>
    /// 删除数据
    /// </summary>
    /// <param name="id"></param>
    /// <returns></returns>
    public bool DeleteData(int id)
    {
        this.ClearErr();
        bool b = false;
        try
        {
            this.BeginTrans(ref b);

            // Empties the physical table of every response tab of a data-source API, then puts
            // back the single row whose sysUpdTime is DateTime.MinValue, the state _CreatePhysical
            // leaves. A non-data-source API returns true without changes.
            ESWebApi webApi = this.GetOne(id);
            if (!webApi.IsDataSource)
            {
                return true;
            }

            BOTable bt;
            foreach (ESWebApiTab tab in webApi.ResponseTabs)
            {
                bt = MakePhysicalTable(tab, true);
                bt.JoinTrans(this.m_oDba);
                // No filter is set on this freshly built table before Delete.
                if (!bt.Delete())
                {
                    ThrowError(bt.ErrInfo);
                }

                bt.SetFldValue(SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysUpdTime), st.dbmsType), DateTime.MinValue);

                if (!bt.Add2DB(-1, SqlHelper.AddSquareBrackets(SysFldName(CESEnum_SysFld_WebApi.sysUpdTime), st.dbmsType), true))
                {
                    ThrowError(bt.ErrInfo);
                }
            }

            return this.CommitTrans(ref b);

        }
        catch (Exception ex)
        {
            this.SetErr(ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    /// <summary>
    /// 获取日志设置
    /// </summary>
    /// <returns></returns>
    public ESWebApiLogSetting GetLogSetting()
    {
        // Returns the settings row with Id 1, or null when it cannot be read or does not exist.
        // Every buffer, API rows included, is cleared before reading.
        ClearErr();

        ESWebApiLogSetting ret = null;

        this.ClearValuesAndFilter();

        BOTable bt = SubTable("ES_WebApiLogSetting");

        bt.SetFilter("Id", 1);

        if (!bt.GetOne(""))
        {
            return null;
        }

        if (bt.RecordNum == 0)
        {
            return null;
        }

        ret = ReadLogSetting();


        return ret;
    }

    /// <summary>
    /// 保存日志设置
    /// </summary>
    /// <param name="setting"></param>
    /// <returns></returns>
    public bool SaveLogSetting(ESWebApiLogSetting setting)
    {
        bool bResult = false;

        try
        {
            // Saves through Update2DB on the single row that WriteLogSetting prepares in the
            // cleared buffer.
            BeginTrans(ref bResult);

            BOTable bt = SubTable("ES_WebApiLogSetting");
            bt.ClearValuesAndFilter();
            WriteLogSetting(setting);

            if (!bt.Update2DB())
            {
                ThrowError(bt.ErrInfo);
            }

            if (!CommitTrans(ref bResult))
            {
                return false;
            }

            return true;

        }
        catch (Exception ex)
        {
            this.SetErr(ex);

            return false;
        }
        finally
        {
            EndTrans(bResult);
        }
    }

    private ESWebApiLogSetting ReadLogSetting(int i = 0)
    {
        // SaveResponse is true only for a stored 1.
        BOTable bt = this.SubTable("ES_WebApiLogSetting");

        ESWebApiLogSetting ret = new ESWebApiLogSetting();

        ret.KeepTimeDays = bt.GetFldValue<int>("KeepTimeDays", i);
        ret.SaveResponse = bt.GetFldValue<int>("SaveResponse", i) == 1;

        return ret;
    }

    private void WriteLogSetting(ESWebApiLogSetting x, int i = 0)
    {


        BOTable bt = this.SubTable("ES_WebApiLogSetting");

        // Id is written as both value and old value 1, which ties the save to the single settings
        // row.
        bt.SetFldValue("Id", 1, 1, i);
        bt.SetFldValue("KeepTimeDays", x.KeepTimeDays, i);
        bt.SetFldValue("SaveResponse", x.SaveResponse ? 1 : 0, i);

    }

}
