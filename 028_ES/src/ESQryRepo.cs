/*
 * Maps a stored query definition between a cESQry object and a set of related tables, loads and
 * saves it, runs it to fetch paged, filtered data, exports results, and sends scheduled reminders.
 * Init_ declares the sub-tables, fields and keys, the GetBO_* helpers turn loaded table buffers
 * into the object, and SetBO_Qry writes the object back before Add or Update. Save works in one
 * transaction that the task repository and the data-reference repository join through every
 * Connect and JoinTrans overload. GetData builds a where clause from group filter, data filter,
 * keywords and record ids and passes it with the stored spec to a rule agent. QrySchedule loads a
 * query by its task id and pushes mail, SMS and IM messages into queues on a separate database.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CLDBCommon;
using System.Xml;

/// <summary>
/// Repository for query definitions. The main table holds the common object rows and the sub-tables
/// declared in Init_ hold the query columns. The two helper repositories below share its
/// transaction, so their writes in Save and Delete commit or roll back with the query rows.
/// </summary>
public class ESQryRepo : cBORepo
{
    /// <summary>
    /// After the base opens the connection, the task repository joins this operator and the
    /// data-reference repository joins its accessor, so writes made through any of the three land
    /// in the same transaction.
    /// </summary>
    public void Connect(CESTypeConnState st,
	                    string otherDB="",string localDbKey="")
    {
        base.Connect(st,otherDB,localDbKey);
        // The cast selects the BaseDBOperator overload of JoinTrans rather than the IDBAccessor
        // one.
        autoTaskRepo.JoinTrans((BaseDBOperator)this);
        dataRefRepo.JoinTrans(m_oDba);
    }

    /// <summary>
    /// Uses an accessor the caller already holds. The task repository is given that accessor
    /// through Connect here, while the other overloads make it join through JoinTrans.
    /// </summary>
    public void Connect(IDBAccessor dba)
    {
        base.Connect(dba);
        autoTaskRepo.Connect(m_oDba);
        dataRefRepo.JoinTrans(m_oDba);
    }

    /// <summary>
    /// Local connection variant. The helper repositories are enlisted in the same order as in the
    /// first Connect overload.
    /// </summary>
    public void ConnectLocal(string key="",string fileName="")
    {
        base.ConnectLocal(key,fileName);
        autoTaskRepo.JoinTrans((BaseDBOperator)this);
        dataRefRepo.JoinTrans(m_oDba);
    }

    /// <summary>
    /// Joins a transaction that an accessor already holds. The base call runs first so that m_oDba
    /// is set before it is handed to the data-reference repository.
    /// </summary>
    public void JoinTrans(IDBAccessor dba)
    {
        base.JoinTrans(dba);
        autoTaskRepo.JoinTrans((BaseDBOperator)this);
        dataRefRepo.JoinTrans(m_oDba);
    }

    /// <summary>
    /// All three repositories join the given operator directly, so a caller's transaction spans
    /// query rows, task rows and data references.
    /// </summary>
    public void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        autoTaskRepo.JoinTrans(x);
        dataRefRepo.JoinTrans(x);
    }

    #region Fields
    /// <summary>
    /// 基础操作类
    /// </summary>
    private cBO baseBo = new cBO();
    /// <summary>
    /// Task repository that holds the schedule of a query with AutoRmd set. Save, Delete,
    /// LoadSchedule and RefreshSch call it.
    /// </summary>
    private ESAutoTaskRepo autoTaskRepo = new ESAutoTaskRepo();
    /// <summary>
    /// Records which tables and fields a query and its field links refer to. Save writes these
    /// references inside the shared transaction.
    /// </summary>
    private ESDataRef dataRefRepo = new ESDataRef();
    #endregion

    #region Constructor
    public ESQryRepo()
    {
    }
    #endregion

    #region Protected Methods
    /// <summary>
    /// Declares the schema that GetBO_* reads and SetBO_Qry writes. Each block adds a sub-table
    /// with its save action and relation type, its fields, and a foreign key to ES_StdQry on StdId.
    /// ES_StdQry itself links to the main row by ObjId. The names given here are the same strings
    /// that the rest of the class passes to SubTable and GetFldValue.
    /// </summary>
    protected override void Init_()
    {
        // The base schema is set up before any sub-table is attached to it.
        base.Init_();
            
        #region ES_StdQry
        // One2One with add_upd, so each query has exactly one ES_StdQry row, which is inserted or
        // updated along with the main row.
        this.AddSubTable("ES_StdQry", "ES_v_Qry", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One, "", "");
            
        // Fields in this block use the long argument list. StdId is the only one with the seventh
        // argument true. GetBO_Qry finds the row by ObjId and takes StdId from it as the query Id.
        this.AddFldInSub("ES_StdQry", "StdId",              ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true,  CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "ObjId",              ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "ClassId",            ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "HasGrp",             ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "QryNo",              ESDataTypes.eStr,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "AutoRmd",            ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "TaskId",             ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "RmdByIm",            ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "RmdByEmail",         ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "RmdBySm",            ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // RmdCon is read and written as a plain int. The three RmdBy* flags before it are stored
        // as 0 or 1.
        this.AddFldInSub("ES_StdQry", "RmdCon",             ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "IsDistinct",         ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "ImSpec",             ESDataTypes.eStr,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "EmailTitle",         ESDataTypes.eStr,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "EmailBody",          ESDataTypes.eStr,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "SmSpec",             ESDataTypes.eStr,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_StdQry", "UpdTime",            ESDataTypes.eDate, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ShowByFilter is stored as 0 or 1, like the other flags.
        this.AddFldInSub("ES_StdQry", "ShowByFilter",       ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            
        // Fields from here to DtName pass true as the ninth argument. GetBO_Qry reads DsType,
        // DtId, Filter, Expr and the others from this table, but SetBO_Qry writes those values
        // into ES_FillStd, not here.
        this.AddFldInSub("ES_StdQry", "StdId",            ESDataTypes.eInt, "", "", 0, false,  CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdQry", "StdName",          ESDataTypes.eStr, "", "", 0, false,  CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdQry", "DsType",            ESDataTypes.eInt, "", "", 0, false,  CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdQry", "DtId",             ESDataTypes.eInt, "", "", 0, false,  CESEnum_SysId.none, true, "");
        // Alias is 200 long, the same length ES_FillStd gives the Alias it is written to.
        this.AddFldInSub("ES_StdQry", "Alias",           ESDataTypes.eStr, "", "", 200, false,  CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdQry", "Filter",           ESDataTypes.eStr, "", "",  0, false,  CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdQry", "Expr",             ESDataTypes.eStr, "", "",  0, false,  CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdQry", "GrpExpr",          ESDataTypes.eStr, "", "",  0, false,  CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdQry", "UseIsNull",        ESDataTypes.eInt, "", "",  0, false,  CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdQry", "MbEnable",        ESDataTypes.eInt, "", "",  0, false,  CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdQry", "DtName",          ESDataTypes.eStr, "", "", 0, false,   CESEnum_SysId.none, true, "");
       
        // Links ES_StdQry to the main object row through ObjId, with cascade as the first delete
        // action. Delete filters the main table by ObjId.
        this.AddFk("ES_StdQry", "ObjId", "ObjId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
        // Declares QryNo as an alternate key of ES_StdQry.
        this.AddAk("ES_StdQry", "QryNo");
        #endregion

        #region ES_FillStd
        // ES_FillStd is One2One and takes the query's data-source columns. SetBO_Qry writes them
        // at row 0, and RefreshSpec later rewrites only Filter, Expr and GrpExpr.
        this.AddSubTable("ES_FillStd", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One, "", "");
            
        // StdId is the key. SetBO_Qry and RefreshSpec set it with both a current and an original
        // value so the row can be found on update.
        this.AddFldInSub("ES_FillStd", "StdId",      ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",   0, true,  CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "StdName",    ESDataTypes.eStr,GetDisplayName(Enum_DispName.ES_FillStd_StdName), "",100, false, CESEnum_SysId.none, false, "", true, "");
        // SetBO_Qry always writes the same fixed StdType value, as both the current and the
        // original value.
        this.AddFldInSub("ES_FillStd", "StdType",    ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "DsType",      ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "DtId",      ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "Alias",    ESDataTypes.eStr,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true, "");
        // Filter is declared 1500 long. Expr, GrpExpr and the spec texts have length 0.
        this.AddFldInSub("ES_FillStd", "Filter",     ESDataTypes.eStr, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",1500, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "Expr",     ESDataTypes.eStr, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "CreUId",     ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "CreUName",   ESDataTypes.eStr, GetDisplayName(Enum_DispName.ES_FillStd_CreUName), "", 50, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "CreTime",   ESDataTypes.eDate, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "UpdUId",     ESDataTypes.eInt,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "UpdUName",  ESDataTypes.eStr, GetDisplayName(Enum_DispName.ES_FillStd_UpdUName), "", 50, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "UpdTime",   ESDataTypes.eDate, GetDisplayName(Enum_DispName.ES_FillStd_UpdTime), "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "GrpExpr",   ESDataTypes.eStr,  GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_FillStd", "UseIsNull",    ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            
        // Ties ES_FillStd to ES_StdQry by StdId with cascade as the first delete action.
        this.AddFk("ES_StdQry", "ES_FillStd", "StdId", "StdId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
        #endregion

        #region ES_StdQrySubTab
        // One2Many: one row per sub-table of the query. Num is named as the last argument.
        // SetBO_Qry fills it with each row's 1-based position.
        this.AddSubTable("ES_StdQrySubTab", "ES_v_StdQrySubTab", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "Num");
            
        // StdId and DtId are both key fields. RefreshSpec updates rows matched on "StdId,DtId".
        this.AddFldInSub("ES_StdQrySubTab", "StdId"     ,ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdQrySubTab", "DtId"      ,ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdQrySubTab", "Alias"     ,ESDataTypes.eStr, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true, "");
        // SetBO_Qry stores a LabelColor of 0 as -1. GetBO_SubTabs reads the stored value back
        // unchanged.
        this.AddFldInSub("ES_StdQrySubTab", "LabelColor"     ,ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdQrySubTab", "Expr"      ,ESDataTypes.eStr, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        // JoinCond holds an XML join spec, which getSql_ParseJoin_ turns into "left op right"
        // terms joined with " and ".
        this.AddFldInSub("ES_StdQrySubTab", "JoinCond"  ,ESDataTypes.eStr, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdQrySubTab", "Num"       ,ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdQrySubTab", "IsDistinct", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdQrySubTab", "UpdTime"   , ESDataTypes.eDate, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        // DtName is a ninth-argument-true field. GetBO_SubTabs reads it, and SetBO_Qry never
        // writes it.
        this.AddFldInSub("ES_StdQrySubTab", "DtName",ESDataTypes.eStr,"","",0,   false, CESEnum_SysId.none, true, "");
        
        this.AddFk("ES_StdQry", "ES_StdQrySubTab", "StdId", "StdId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
        #endregion

        #region ES_StdFld
        // One2Many: this table holds the fields of the main table and of every sub-table.
        // GetBO_Flds uses each row's DtId to decide where the field goes.
        this.AddSubTable("ES_StdFld", "ES_v_StdFld", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "Num");
            
        // FldId and StdId are the key fields. UpdateLinkSpec filters on FldId alone.
        this.AddFldInSub("ES_StdFld", "FldId"      ,ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdFld", "StdId"     ,ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdFld", "OrdType"     ,ESDataTypes.eInt,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdFld", "GrpInList"   ,ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdFld", "HiddenInList",ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdFld", "Num"         ,ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_StdFld", "IsFilter"    ,ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        // DataFormat is stored as free text and copied through unchanged in both directions.
        this.AddFldInSub("ES_StdFld", "DataFormat"  ,ESDataTypes.eStr,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");        
        this.AddFldInSub("ES_StdFld", "Alias" ,ESDataTypes.eStr, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",50,false,CESEnum_SysId.none,false,"",true,"");
        this.AddFldInSub("ES_StdFld", "UpdTime",ESDataTypes.eDate, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
        // DispTotal is stored as 0 or 1.
        this.AddFldInSub("ES_StdFld", "DispTotal", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            
        // FldName, BaseType, RealName, DtId and SpecialBaseType are read into cESQryFld, but
        // SetBO_Qry does not write them. The keyword search uses RealName to build column
        // references.
        this.AddFldInSub("ES_StdFld", "FldName",    ESDataTypes.eStr, "", "",  0, false,   CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdFld", "BaseType",ESDataTypes.eInt, "", "",  0, false,   CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdFld", "RealName",   ESDataTypes.eStr, "", "",  0, false,   CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdFld", "DtId",      ESDataTypes.eInt, "", "",  0, false,   CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_StdFld", "SpecialBaseType",ESDataTypes.eInt, "", "",  0, false,   CESEnum_SysId.none, true, "");
        // LinkType and LinkOpSpec pass false as the ninth argument, so SetBO_Qry writes them.
        // UpdateLinkSpec filters on a fixed LinkType value and rewrites LinkOpSpec.
        this.AddFldInSub("ES_StdFld", "LinkType" ,ESDataTypes.eInt, "", "", 0, false,   CESEnum_SysId.none, false, "");
        this.AddFldInSub("ES_StdFld", "LinkOpSpec",ESDataTypes.eStr, "", "",  0, false,   CESEnum_SysId.none, false, "");
        
        this.AddFk("ES_StdQry", "ES_StdFld", "StdId", "StdId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
        #endregion

        #region ES_v_QryAclUser
        // The save action is none: this per-user rights table is only read. GetOne filters it by
        // UserId, and the export and print flags are derived from its Export and Prt columns.
        this.AddSubTable("ES_v_QryAclUser", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
        this.AddFldInSub("ES_v_QryAclUser", "StdId",      ESDataTypes.eInt,  "",  "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_QryAclUser", "RoleId",      ESDataTypes.eInt,  "",  "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_QryAclUser", "UserId",      ESDataTypes.eInt,  "",  "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_QryAclUser", "R",      ESDataTypes.eInt,  "",  "",  0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_QryAclUser", "Export",      ESDataTypes.eInt,  "",  "",   0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_QryAclUser", "Prt",      ESDataTypes.eInt,  "",  "",   0, false, CESEnum_SysId.none, false, "", true, "");
        
        // Both delete actions are none, so this link plays no part when rows are deleted.
        this.AddFk("ES_StdQry", "ES_v_QryAclUser", "StdId", "StdId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
        #endregion

        // Declared with a single field, QryId, and save action none. Its key maps ES_StdQry.StdId
        // to QryId with cascade as the first delete action.
        this.AddSubTable("ES_MbQry", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
        this.AddFldInSub("ES_MbQry", "QryId", ESDataTypes.eInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "");
        this.AddFk("ES_StdQry", "ES_MbQry", "StdId", "QryId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        #region ES_QryFldLink
        // One row per link of a field. _AddFldLink matches a row to its field by StdId and FldId.
        this.AddSubTable("ES_QryFldLink", "ES_v_QryFldLink", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many,
        "", "");
        this.AddFldInSub("ES_QryFldLink", "FldId", ESDataTypes.eInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_QryFldLink", "StdId", ESDataTypes.eInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "");
        // No is the key together with FldId and StdId. SetBO_Qry numbers it 1-based across all
        // links of the query.
        this.AddFldInSub("ES_QryFldLink", "No", ESDataTypes.eInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "");
        // RtId (length 20) becomes the key under which _AddFldLink adds the link to the field's
        // FldLinks.
        this.AddFldInSub("ES_QryFldLink", "RtId", ESDataTypes.eStr, "", "", 20, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_QryFldLink", "Url", ESDataTypes.eStr, "", "", 200, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_QryFldLink", "Para", ESDataTypes.eStr, "", "",1000, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_QryFldLink", "EditMode", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_QryFldLink", "LinkIgnoreFill", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_QryFldLink", "OpCond", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_QryFldLink", "CheckAuth", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        // RtName passes true as the ninth argument: it is read into LinkRtName but never written.
        this.AddFldInSub("ES_QryFldLink", "RtName",      ESDataTypes.eStr,"",  "",   0, false, CESEnum_SysId.none, true, "");
        this.AddFldInSub("ES_QryFldLink", "UpdTime", ESDataTypes.eDate, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        
        // Links field-link rows to ES_StdQry by StdId with cascade as the first delete action.
        this.AddFk("ES_StdQry", "ES_QryFldLink", "StdId", "StdId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
        #endregion
    }
    #endregion

    /// <summary>
    /// ES_StdQry, Designer
    /// </summary>
    /// <param name="index"></param>
    /// <param name="withFld"></param>
    /// <returns></returns>
    private cESQry GetBO_Qry(int index = 0, bool withFld=true)
    {
        // Builds a cESQry from main-table row index. _GetBO0 fills the common object values, the
        // ES_StdQry row with the same ObjId fills the query values, and then sub-tabs, fields
        // (when withFld is true), and export and print rights follow. If no ES_StdQry row matches,
        // Id keeps the value cESQry starts with, and the later loaders match rows against that Id.
        cESQry aclQry = new cESQry();
            
        #region ES_AclQry
        // _GetBO0 takes a ref cBO, so the new query is passed through a variable of the base type.
        cBO bo = aclQry;
        _GetBO0(ref bo, index);
        BOTable oSubTable = SubTable("ES_StdQry");
        // GetAll loads many queries into the same buffers, so the row is chosen by ObjId rather
        // than by position. If several rows match, the last one wins.
        for (int i=0;i< oSubTable.RecordNum; i++)
        {
            if (oSubTable.GetFldValue<int>("ObjId", i) == aclQry.ObjId)
            {
                aclQry.Id = oSubTable.GetFldValue<int>("StdId", i);
                // Id_0 and TaskId_0 keep the loaded values. SetBO_Qry later passes them as the
                // original values of StdId and TaskId, and Save passes TaskId_0 to the task as
                // Id_0.
                aclQry.Id_0 = aclQry.Id;
                aclQry.Ds.DsType = oSubTable.GetFldValue<int>("DsType", i);
                aclQry.Ds.DtId = oSubTable.GetFldValue<int>("DtId", i);
                aclQry.Ds.DtFilter = oSubTable.GetFldValue<string>("Filter", i);
                aclQry.Ds.DtName = oSubTable.GetFldValue<string>("DtName", i);
                // Int flags become bools by comparing with 0, so any nonzero value, for example 2,
                // reads as true.
                aclQry.Ds.UseIsNull = (oSubTable.GetFldValue<int>("UseIsNull", i)!=0);
                aclQry.Ds.Alias = oSubTable.GetFldValue<string>("Alias", i);
                aclQry.Spec = oSubTable.GetFldValue<string>("Expr", i);
                aclQry.GrpSpec = oSubTable.GetFldValue<string>("GrpExpr", i);
                aclQry.HasGrp = (oSubTable.GetFldValue<int>("HasGrp", i) != 0);
                aclQry.AutoRmd = (oSubTable.GetFldValue<int>("AutoRmd", i) != 0);
                // TaskId 0 means the query has no schedule task. LoadSchedule and Save both branch
                // on this.
                aclQry.TaskId = oSubTable.GetFldValue<int>("TaskId", i);
                aclQry.TaskId_0 = aclQry.TaskId;
                aclQry.RmdByIm = (oSubTable.GetFldValue<int>("RmdByIm", i) != 0);
                aclQry.RmdByMail =(oSubTable.GetFldValue<int>("RmdByEmail", i) != 0);
                aclQry.RmdBySm = (oSubTable.GetFldValue<int>("RmdBySm", i) != 0);
                aclQry.RmdCon = oSubTable.GetFldValue<int>("RmdCon", i);
                aclQry.Ds.IsDistinct = (oSubTable.GetFldValue<int>("isDistinct", i) != 0);
                aclQry.ImSpec = oSubTable.GetFldValue<string>("ImSpec", i);
                aclQry.EmailTitle = oSubTable.GetFldValue<string>("EmailTitle", i);
                aclQry.EmailBody = oSubTable.GetFldValue<string>("EmailBody", i);
                aclQry.SmSpec = oSubTable.GetFldValue<string>("SmSpec", i);
                aclQry.ShowByFilter = (oSubTable.GetFldValue<int>("ShowByFilter", i) != 0);
                aclQry.MbEnable = (oSubTable.GetFldValue<int>("MbEnable", i) != 0);
            }
        }
        #endregion
        // Sub-tabs are added before GetBO_Flds calls AddSubTabFld with each sub-table field's
        // DtId.
        GetBO_SubTabs(ref aclQry);
        // Callers add ES_StdFld to the tables they fetch only when they want fields, so withFld
        // and the fetched set should agree.
        if (withFld) { GetBO_Flds(ref aclQry); }
        // Both rights are computed from whatever ES_v_QryAclUser rows are loaded.
        GetBO_ExportRight(ref aclQry);
        GetBO_PrintRight(ref aclQry);
        return aclQry;
    }

    /// <summary>
    /// ES_AclQry中的字段,Designer
    /// </summary>
    /// <param name="theQry"></param>
    /// <returns></returns>
    private void GetBO_Flds(ref cESQry theQry)
    {
        // Turns every ES_StdFld row whose StdId equals the query Id into a cESQryFld, attaches its
        // links, and adds it to the main field list or to the sub-tab with the field's DtId.
        BOTable subTable = null;
        subTable = SubTable("ES_StdFld");
        BOTable subQryFldLink = SubTable("ES_QryFldLink");
        cESQryFld aclFld = null;
        for (int i=0;i< subTable.RecordNum; i++)
        {
            if (subTable.GetFldValue<int>("StdId",i,false) == theQry.Id)
            {
                aclFld = new cESQryFld();
                aclFld.FldId = subTable.GetFldValue<int>("FldId", i,false);
                // Stored ints are cast straight to the enum types, with no range check.
                aclFld.OrdType = (CESEnum_OrdType)subTable.GetFldValue<int>("OrdType", i, false); 
                aclFld.IsGrp = (subTable.GetFldValue<int>("GrpInList", i, false) !=0);
                aclFld.Hidden = (subTable.GetFldValue<int>("HiddenInList", i, false) != 0);
                aclFld.IsFilter = (subTable.GetFldValue<int>("IsFilter", i, false) != 0);
                aclFld.Num = subTable.GetFldValue<int>("Num", i, false);
                aclFld.FldName = subTable.GetFldValue<string>("FldName", i, false);
                aclFld.BaseType = (CESEnum_BaseType)subTable.GetFldValue<int>("BaseType", i, false);
                aclFld.RealName = subTable.GetFldValue<string>("RealName", i, false);
                aclFld.DtId = subTable.GetFldValue<int>("DtId", i, false);
                aclFld.DataFormat = subTable.GetFldValue<string>("DataFormat", i, false);
                aclFld.Alias = subTable.GetFldValue<string>("Alias", i, false);
                // StdId must be set before the link loop, because _AddFldLink compares each link
                // row with the field's StdId and FldId.
                aclFld.StdId = subTable.GetFldValue<int>("StdId", i, false);
                aclFld.OpCondSpecLinkRt = subTable.GetFldValue<string>("LinkOpSpec", i, false);
                // Every loaded link row is offered to _AddFldLink, which keeps only rows for this
                // field. The cost is fields × link rows.
                for (int j=0;j< subQryFldLink.RecordNum; j++)
                {
                    _AddFldLink(ref aclFld,j);
                }
                aclFld.SpecialBaseType = (CESEnum_SpecialBaseType)subTable.GetFldValue<int>("SpecialBaseType", i, false);
                aclFld.LinkType = (Enum_LinkType)subTable.GetFldValue<int>("LinkType", i, false);
                aclFld.DispTotal = (subTable.GetFldValue<int>("DispTotal", i, false)!=0);
                // Example: with Ds.DtId 10, a field with DtId 10 goes into the main list, and one
                // with DtId 12 goes to AddSubTabFld(12, field).
                if (aclFld.DtId == theQry.Ds.DtId)
                {
                    theQry.AddFld(aclFld);
                }
                else
                {
                    theQry.AddSubTabFld(aclFld.DtId,  aclFld);
                }

            }
        }
    }

    /// <summary>
    /// 读subtabs
    /// </summary>
    /// <param name="theQry"></param>
    private void GetBO_SubTabs(ref cESQry theQry)
    {
        // Adds one cESQrySubTab for each ES_StdQrySubTab row whose StdId equals the query Id, in
        // the order the rows were loaded.
        BOTable bo = null;
        bo = SubTable("ES_StdQrySubTab");
        cESQrySubTab subTab = null;
        for (int i = 0; i < bo.RecordNum; i++)
        {
            if (bo.GetFldValue<int>("StdId", i, false) == theQry.Id)
            {
                subTab = new cESQrySubTab();
                subTab.StdId = bo.GetFldValue<int>("StdId", i, false);
                subTab.DtId = bo.GetFldValue<int>("DtId", i, false);
                subTab.Alias = bo.GetFldValue<string>("Alias", i, false);
                subTab.LabelColor = bo.GetFldValue<int>("LabelColor", i, false);
                subTab.Expr = bo.GetFldValue<string>("Expr", i, false);
                subTab.JoinCond = bo.GetFldValue<string>("JoinCond", i, false);
                subTab.Num = bo.GetFldValue<int>("Num", i, false);
                subTab.DtName = bo.GetFldValue<string>("DtName", i, false);
                // IsDistinct is stored as an int, so any nonzero value reads as true.
                subTab.IsDistinct = (bo.GetFldValue<int>("IsDistinct", i, false)!=0);
                theQry.AddSubTab(subTab);
            }
        }
    }

    /// <summary>
    /// Resets bExport, then sets it true on the first loaded rights row that has this StdId and a
    /// nonzero Export. GetOne loads these rows only for a nonzero userId that is not a group
    /// request, and then only for that user.
    /// </summary>
    private void GetBO_ExportRight(ref cESQry theQry)
    {
        theQry.bExport = false;
        BOTable bo = SubTable("ES_v_QryAclUser");
        for (int i = 0; i < bo.RecordNum; i++)
        {
            if (bo.GetFldValue<int>("StdId", i, false) == theQry.Id && 
                bo.GetFldValue<int>("Export", i, false) != 0)
            {
                theQry.bExport = true;
                break;
            }
        }
    }

    /// <summary>
    /// Same scan as GetBO_ExportRight, using the Prt column to set bPrint.
    /// </summary>
    private void GetBO_PrintRight(ref cESQry theQry)
    {
        theQry.bPrint = false;
        BOTable bo = SubTable("ES_v_QryAclUser");
        for (int i = 0; i < bo.RecordNum; i++)
        {
            if (bo.GetFldValue<int>("StdId", i, false) == theQry.Id && 
                bo.GetFldValue<int>("Prt", i, false) != 0)
            {
                theQry.bPrint = true;
                break;
            }
        }
    }

    /// <summary>
    /// Checks one ES_QryFldLink row, at index theindex, and adds it to the field's FldLinks under
    /// its RtId only when both its StdId and its FldId match the field. The caller must set StdId
    /// and FldId on the field first.
    /// </summary>
    private void _AddFldLink(ref cESQryFld aclFld,int theindex = 0)
    {
        BOTable subTable = SubTable("ES_QryFldLink");
        if (subTable.GetFldValue<int>("StdId", theindex, false) == aclFld.StdId &&
            subTable.GetFldValue<int>("FldId", theindex, false)== aclFld.FldId)
        {
            cQryFldLink fldLink = new cQryFldLink();
            fldLink.CheckAuth = (subTable.GetFldValue<int>("CheckAuth", theindex, false) != 0);
            fldLink.OpCond = subTable.GetFldValue<string>("OpCond", theindex, false);
            fldLink.LinkIgnoreFill= (subTable.GetFldValue<int>("LinkIgnoreFill", theindex, false) != 0);
            fldLink.LinkEditMode = (CESEnum_linkOpenType)subTable.GetFldValue<int>("EditMode", theindex, false);
            fldLink.LinkPara = subTable.GetFldValue<string>("Para", theindex, false);
            fldLink.LinkToUrl = subTable.GetFldValue<string>("Url", theindex, false);
            fldLink.LinkRtId= subTable.GetFldValue<string>("RtId", theindex, false);
            fldLink.LinkRtName = subTable.GetFldValue<string>("RtName", theindex, false);
            // The link's RtId is the key in FldLinks.
            aclFld.FldLinks.Add(fldLink.LinkRtId,fldLink);
        }
    }

    /// <summary>
    /// Copies the query into the table buffers: one ES_FillStd row and one ES_StdQry row at index
    /// 0, then the field, link and sub-tab rows. Id_0 and TaskId_0 hold Id and TaskId as GetBO_Qry loaded
    /// them.
    /// </summary>
    private void SetBO_Qry(cESQry x)
    {
        //BO -> BOTables
        cBO bo = (cBO)x;
        // Designer ids and names are pushed into the ACL data before _SetBO0 copies the common
        // object values into the main table.
        bo.initDgnAcl(bo.DesignerIds, bo.DesignerNames, false, false, false);
        _SetBO0(ref bo);

        // The One2One tables, ES_FillStd and ES_StdQry, are written at row 0. Both callers call
        // ClearValues first.
        int rowId = 0;
        BOTable subTable = SubTable("ES_FillStd");
        // The two-value form passes the current and the original value. Here Id_0 is the StdId as
        // it was loaded.
        subTable.SetFldValue("StdId", x.Id, x.Id_0, rowId);
        subTable.SetFldValue("StdName", x.Name, x.Name_0, rowId);
        // StdType is written with the same fixed value as both the current and the original value.
        subTable.SetFldValue("StdType", 6, 6, rowId);
        subTable.SetFldValue("DsType", x.Ds.DsType, rowId);
        subTable.SetFldValue("DtId", x.Ds.DtId, rowId);
        subTable.SetFldValue("Alias", x.Ds.Alias, rowId);
        subTable.SetFldValue("Filter", x.Ds.DtFilter, rowId);
        // Bools are stored as 1 or 0. The readers treat any nonzero value as true.
        subTable.SetFldValue("UseIsNull", x.Ds.UseIsNull ? 1 : 0, rowId);
        subTable.SetFldValue("Expr", x.Spec, rowId);
        subTable.SetFldValue("GrpExpr", x.GrpSpec, rowId);

        subTable = SubTable("ES_StdQry");
        subTable.SetFldValue("StdId", x.Id, x.Id_0, rowId);
        subTable.SetFldValue("ObjId", x.ObjId, rowId);

        subTable.SetFldValue("HasGrp", x.HasGrp ? 1 : 0, rowId);
        subTable.SetFldValue("QryNo", x.No, rowId);
        subTable.SetFldValue("AutoRmd", x.AutoRmd ? 1 : 0, rowId);
        // By now Save may have set TaskId to a newly created task or to 0. TaskId_0 is still the
        // value loaded with the query.
        subTable.SetFldValue("TaskId", x.TaskId, x.TaskId_0, rowId);
        subTable.SetFldValue("RmdByIm", x.RmdByIm ? 1 : 0, rowId);
        subTable.SetFldValue("RmdByEmail", x.RmdByMail ? 1 : 0, rowId);
        subTable.SetFldValue("RmdBySm", x.RmdBySm ? 1 : 0, rowId);
        subTable.SetFldValue("RmdCon", x.RmdCon, rowId);
        // The ES_StdQry IsDistinct column takes its value from the data source's IsDistinct.
        subTable.SetFldValue("IsDistinct", x.Ds.IsDistinct ? 1 : 0, rowId);
        subTable.SetFldValue("ImSpec", x.ImSpec, rowId);
        subTable.SetFldValue("EmailTitle", x.EmailTitle, rowId);
        subTable.SetFldValue("EmailBody", x.EmailBody, rowId);
        subTable.SetFldValue("SmSpec", x.SmSpec, rowId);
        subTable.SetFldValue("ShowByFilter", x.ShowByFilter ? 1 : 0, rowId);

        // Fields and links are appended starting at the tables' current RecordNum. The same two
        // counters then continue through the sub-tab fields below.
        subTable = SubTable("ES_StdFld");
        BOTable subQryFldLink = SubTable("ES_QryFldLink");
        int stdFldPos = subTable.RecordNum;
        int qryFldLinkPos = subQryFldLink.RecordNum;
        foreach (cESQryFld aclFld in x.Flds)
        {
            subTable.SetFldValue("FldId", aclFld.FldId, stdFldPos);
            subTable.SetFldValue("StdId", x.Id, stdFldPos);
            subTable.SetFldValue("OrdType", (int)aclFld.OrdType, stdFldPos);
            subTable.SetFldValue("GrpInList", aclFld.IsGrp ? 1 : 0, stdFldPos);
            subTable.SetFldValue("HiddenInList", aclFld.Hidden ? 1 : 0, stdFldPos);
            subTable.SetFldValue("IsFilter", aclFld.IsFilter ? 1 : 0, stdFldPos);
            // Num is the 1-based row position. Example: with empty buffers, three main fields get
            // Num 1 to 3, and the first sub-tab field gets 4.
            subTable.SetFldValue("Num", stdFldPos + 1, stdFldPos);
            subTable.SetFldValue("DataFormat", aclFld.DataFormat, stdFldPos);
            subTable.SetFldValue("Alias", aclFld.Alias, stdFldPos);
            subTable.SetFldValue("LinkType",aclFld.LinkType, stdFldPos);
            subTable.SetFldValue("LinkOpSpec", aclFld.OpCondSpecLinkRt, stdFldPos);
            subTable.SetFldValue("DispTotal", aclFld.DispTotal ? 1 : 0, stdFldPos);
            
            stdFldPos++;
            // Enumerating FldLinks yields cQryFldLink values. Each gets a row keyed to its field's
            // FldId and the query Id.
            foreach (cQryFldLink fldLink in aclFld.FldLinks)
            {
                subQryFldLink.SetFldValue("FldId", aclFld.FldId, qryFldLinkPos);
                subQryFldLink.SetFldValue("StdId", x.Id, qryFldLinkPos);
                // No counts links across the whole query, not per field. Example: two links on the
                // first field get 1 and 2, and the next field's first link gets 3.
                subQryFldLink.SetFldValue("No", qryFldLinkPos + 1, qryFldLinkPos);
                subQryFldLink.SetFldValue("RtId",fldLink.LinkRtId, qryFldLinkPos);
                subQryFldLink.SetFldValue("Url", fldLink.LinkToUrl, qryFldLinkPos);
                subQryFldLink.SetFldValue("Para", fldLink.LinkPara, qryFldLinkPos);
                subQryFldLink.SetFldValue("EditMode", fldLink.LinkEditMode, qryFldLinkPos);
                subQryFldLink.SetFldValue("LinkIgnoreFill", fldLink.LinkIgnoreFill, qryFldLinkPos);
                subQryFldLink.SetFldValue("OpCond", fldLink.OpCond, qryFldLinkPos);
                subQryFldLink.SetFldValue("CheckAuth", fldLink.CheckAuth ? 1 : 0, qryFldLinkPos);

                qryFldLinkPos++;
            }
        }

        {
            // Sub-tab rows are appended from the table's current RecordNum. Their fields reuse
            // stdFldPos and qryFldLinkPos, so they follow the main fields in ES_StdFld and
            // ES_QryFldLink.
            BOTable subTab = SubTable("ES_StdQrySubTab");
            {
                int subIndex = subTab.RecordNum;
                foreach (cESQrySubTab x1 in x.SubTabs)
                {
                    subTab.SetFldValue("StdId", x.Id, subIndex);
                    subTab.SetFldValue("DtId", x1.DtId, subIndex);
                    subTab.SetFldValue("Alias", x1.Alias, subIndex);
                    // 0 is stored as -1, and any other color is stored as is.
                    subTab.SetFldValue("LabelColor", x1.LabelColor == 0 ? -1 : x1.LabelColor, subIndex);
                    subTab.SetFldValue("Expr", x1.Expr, subIndex);
                    subTab.SetFldValue("JoinCond", x1.JoinCond, subIndex);
                    // Num is the sub-tab row's 1-based position.
                    subTab.SetFldValue("Num", subIndex + 1, subIndex);
                    subTab.SetFldValue("IsDistinct", x1.IsDistinct ? 1 : 0, subIndex);
                    subIndex++;

                    // The field and link rows repeat the main-field layout above, with StdId
                    // always the query Id.
                    foreach (cESQryFld aclFld in x1.Flds)
                    {
                        subTable.SetFldValue("FldId", aclFld.FldId, stdFldPos);
                        subTable.SetFldValue("StdId", x.Id, stdFldPos);
                        subTable.SetFldValue("OrdType", (int)aclFld.OrdType, stdFldPos);
                        subTable.SetFldValue("GrpInList", aclFld.IsGrp ? 1 : 0, stdFldPos);
                        subTable.SetFldValue("HiddenInList", aclFld.Hidden ? 1 : 0, stdFldPos);
                        subTable.SetFldValue("IsFilter", aclFld.IsFilter ? 1 : 0, stdFldPos);
                        subTable.SetFldValue("Num", stdFldPos + 1, stdFldPos);
                        subTable.SetFldValue("DataFormat", aclFld.DataFormat, stdFldPos);
                        subTable.SetFldValue("Alias", aclFld.Alias, stdFldPos);
                        subTable.SetFldValue("LinkType", aclFld.LinkType, stdFldPos);
                        subTable.SetFldValue("LinkOpSpec", aclFld.OpCondSpecLinkRt, stdFldPos);
                        subTable.SetFldValue("DispTotal", aclFld.DispTotal ? 1 : 0, stdFldPos);

                        stdFldPos++;
                        foreach (cQryFldLink fldLink in aclFld.FldLinks)
                        {
                            subQryFldLink.SetFldValue("FldId", aclFld.FldId, qryFldLinkPos);
                            subQryFldLink.SetFldValue("StdId", x.Id, qryFldLinkPos);
                            subQryFldLink.SetFldValue("No", qryFldLinkPos + 1, qryFldLinkPos);
                            subQryFldLink.SetFldValue("RtId", fldLink.LinkRtId, qryFldLinkPos);
                            subQryFldLink.SetFldValue("Url", fldLink.LinkToUrl, qryFldLinkPos);
                            subQryFldLink.SetFldValue("Para", fldLink.LinkPara, qryFldLinkPos);
                            subQryFldLink.SetFldValue("EditMode", fldLink.LinkEditMode, qryFldLinkPos);
                            subQryFldLink.SetFldValue("LinkIgnoreFill", fldLink.LinkIgnoreFill, qryFldLinkPos);
                            subQryFldLink.SetFldValue("OpCond", fldLink.OpCond, qryFldLinkPos);
                            subQryFldLink.SetFldValue("CheckAuth", fldLink.CheckAuth ? 1 : 0, qryFldLinkPos);

                            qryFldLinkPos++;
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Loads one query by StdId. With a nonzero userId and isGrp false, the rights view is loaded
    /// for that user only, so the export and print flags reflect that user. Returns null when
    /// nothing is found or on any error. After loading, LoadSchedule attaches the schedule.
    /// </summary>
    public cESQry GetOne(int id, bool withFld = true, int userId = 0, bool isGrp = false)
    {
        try
        {
            cESQry aclQry = new cESQry();
            // The buffers and filters are shared by every call on this repository, so both are
            // cleared first.
            ClearValuesAndFilter();
            BOTable subTable = SubTable("ES_StdQry");
            subTable.SetFilter("StdId", id);

            // ES_StdFld is added to the fetched tables only when withFld is true.
            string subTabs = SubTablesToGet_() + (withFld ? ",ES_StdFld" : "");
            if (userId!=0 && !isGrp)
            {
                subTabs += ",ES_v_QryAclUser";
                subTable = SubTable("ES_v_QryAclUser");
                subTable.SetFilter("UserId", userId);
            }

            // A false result, whether no row or a failure, makes the method return null.
            // Exceptions are reported through SetErr.
            if (!GetOne(false, subTabs, "", false, false))
                return null;

            // Index 0 is the single main row that GetOne loaded.
            aclQry = GetBO_Qry(0, true);
            LoadSchedule(ref aclQry);
            return aclQry;
        }
        catch (Exception e)
        {
            SetErr("Error in cESQry.GetOne: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Loads by the main table's ObjId. Unlike the other loaders it does not call LoadSchedule, so
    /// Schedule is left unset and TaskId is not checked against the task table.
    /// </summary>
    public cESQry GetOneByObjId(int objId, bool withFld = true)
    {
        try
        {
            cESQry aclQry = new cESQry();
            ClearValuesAndFilter();

            MainTable.SetFilter("ObjId", objId);

            string subTabs =  SubTablesToGet_() + (withFld ? ",ES_StdFld" : "");
    
            if (!GetOne(false, subTabs, "", false, false))
                return null;

            aclQry = GetBO_Qry(0, true);
            return aclQry;
        }
        catch (Exception e)
        {
            SetErr("Error in cESQry.GetOne: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// Loads the query that owns schedule task taskId. QrySchedule uses this entry point.
    /// </summary>
    public cESQry GetOneByTaskId(int taskId, bool withFld = true)
    {
        try
        {
            cESQry aclQry = new cESQry();
            ClearValuesAndFilter();
            BOTable subTable = SubTable("ES_StdQry");
            // The filter is on ES_StdQry.TaskId.
            subTable.SetFilter("TaskId", taskId);
            string subTabs = SubTablesToGet_() + (withFld ? ",ES_StdFld" : "");

            if (!GetOne(false, subTabs, "", false, false))
                return null;

            aclQry = GetBO_Qry(0, true);
            LoadSchedule(ref aclQry);
            return aclQry;
        }
        catch (Exception e)
        {
            SetErr("Error in cESQry.GetOneByTaskId: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// Same as GetOne by id, but the filter is on StdName, one of the read-only ES_StdQry fields.
    /// </summary>
    public cESQry GetOne(string name, bool withFld = true, int userId = 0, bool isGrp = false)
    {
        try
        {
            cESQry aclQry = new cESQry();
            ClearValuesAndFilter();

            BOTable subTable = SubTable("ES_StdQry");
            subTable.SetFilter("StdName", name);

            string subTabs = SubTablesToGet_() + (withFld ? ",ES_StdFld" : "");
            if (userId != 0 && !isGrp)
            {
                subTabs += ",ES_v_QryAclUser";
                subTable = SubTable("ES_v_QryAclUser");
                subTable.SetFilter("UserId", userId);
            }

            if (!GetOne(false, subTabs, "", false, false))
                return null;

            aclQry = GetBO_Qry(0, true);
            LoadSchedule(ref aclQry);
            return aclQry;
        }
        catch (Exception e)
        {
            SetErr("Error in cESQry.GetOne: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    private void LoadSchedule(ref cESQry aclQry)
    {
        // A null schedule throws with the task repository's error. A schedule no longer in the
        // database clears TaskId and TaskId_0, so the next Save creates a new task instead of updating
        // a missing one.
        if (aclQry.TaskId!=0)
        {
            ESSchedule sche = autoTaskRepo.GetSche(aclQry.TaskId);
            if (sche == null)
                ThrowError(autoTaskRepo.ErrInfo);
            if (!sche.ExistsInDB)
            {
                aclQry.TaskId = 0;
                aclQry.TaskId_0 = 0;
            }
            // The schedule is attached even when it is no longer in the database. With TaskId
            // cleared, Save then builds a task with ExistsInDB false that carries this schedule.
            aclQry.Schedule = sche;
        }


    }
    public void RefreshSch()
    {
    }
    /// <summary>
    /// Removes the queued run of the query's task, finds its last run time, and queues a new run.
    /// If the time computed from the last run is already past, it is recomputed from now, so no run
    /// is queued in the past.
    /// </summary>
    public void RefreshSch(cESQry qry)
    {
        try
        {
            autoTaskRepo._RemoveQueue(qry.TaskId);
            DateTime last = autoTaskRepo.GetLastPTime(qry.TaskId);
            DateTime next = qry.Schedule.GetNextTime(last);
            if (next < DateTime.Now)
                next = qry.Schedule.GetNextTime(DateTime.Now);
            autoTaskRepo.NewSche(qry.TaskId,next);
            // Commits directly on the accessor. Any exception is recorded with SetErr and nothing
            // is thrown.
            m_oDba.CommitTrans();
        }
        catch(Exception e)
        {
            SetErr(e);
        }
    }

    #region 数据存取
    
    /// <summary>
    /// Saves the query in one transaction. It syncs the schedule task, rebuilds each field's link
    /// spec and references, adds or updates the query rows, records the query's references, and
    /// keeps the Mb function entry in step. After commit it reloads state, logs, and re-saves
    /// linked KPIs. Returns false with an error set on failure.
    /// </summary>
    public bool Save(ref cESQry x)
    {
        bool b=false;
        try
        {
            // The designer data is refreshed from the connection state before anything is written.
            x.RefreshDesigner_(m_oConnState);

            // b is handed to EndTrans in the finally block, so every return path, including the
            // early false returns, ends what began here.
            BeginTrans(ref b);

            // With AutoRmd set, the task is created when TaskId is 0 and updated otherwise,
            // because ExistsInDB is derived from the Id.
            if (x.AutoRmd)
            {
                ESAutoTask aTask = new ESAutoTask();
                aTask.TaskType = CESEnum_AutoTaskType.Qry;
                aTask.Id = x.TaskId;
                aTask.Id_0 = x.TaskId_0;
                aTask.Name = x.Name;
                aTask.Name_0 = x.Name_0;
                // Task Id 0 means no task exists yet. TaskId_0 carries the task id as it was loaded
                // with the query.
                aTask.ExistsInDB = (aTask.Id != 0);
                aTask.Schedule = x.Schedule;
                // ThrowError lands in the catch below, which records the error as "Error in
                // ESQry.Save: …".
                if (!autoTaskRepo.Save(ref aTask))
                    ThrowError(autoTaskRepo.ErrInfo);
                // A newly created task's id is copied back only when the query had none, and
                // SetBO_Qry then writes it to TaskId.
                if (x.TaskId==0)
                {
                    x.TaskId = aTask.Id;
                }
            }
            else
            {
                // With reminders off, an existing task is deleted and TaskId cleared. TaskId_0
                // still holds the old id for the original value in SetBO_Qry.
                if (x.TaskId!=0)//清掉
                {
                    if (!autoTaskRepo.Delete(x.TaskId))
                        ThrowError(autoTaskRepo.ErrInfo);
                    x.TaskId = 0;
                }
            }

            // The same ruleRela is passed by ref to every GetLinkRtSpec call, and its lists go to
            // SetDataRef for that field.
            ESType_RuleRelation ruleRela = new ESType_RuleRelation();

            //取出OpCond， OpCondSpec, Link
            cESQryFld qryFld;
            // Fields with no links are marked enolink. The rest get OpCondSpecLinkRt rebuilt and
            // their references stored under the field's FldId.
            for (int i = 0; i < x.FldCount(); i++)
            {
                qryFld = x.Fld(i);
                if (qryFld.FldLinks.Count == 0)
                {
                    qryFld.LinkType = Enum_LinkType.enolink;
                }
                else
                {
                    qryFld.OpCondSpecLinkRt = qryFld.FldLinks.GetLinkRtSpec(st, qryFld, ref ruleRela);
                    if (!dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInOpCondRtLink,
                        qryFld.FldId.ToString(),
                        ruleRela.RelaRtts,
                        ruleRela.RelaRtfs,
                        ruleRela.RelaDataTables,
                        ruleRela.RelaDataFields,
                        ""))
                    {
                        SetErr(ErrInfo);
                        return false;
                    }
                }
            }

            cESQrySubTab subTab;
            // Sub-tab fields go through the same link handling as the main fields.
            for (int j = 0; j < x.SubTabCount(); j++)
            {
                subTab = x.SubTabs[j];
                for (int i = 0; i < subTab.Flds.Count; i++)
                {
                    qryFld = subTab.Fld(i);
                    if (qryFld.FldLinks.Count == 0)
                    {
                        qryFld.LinkType = Enum_LinkType.enolink;
                    }
                    else
                    {
                        qryFld.OpCondSpecLinkRt = qryFld.FldLinks.GetLinkRtSpec(st, qryFld, ref ruleRela);
                        if (!dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInOpCondRtLink,
                            qryFld.FldId.ToString(),
                            ruleRela.RelaRtts,
                            ruleRela.RelaRtfs,
                            ruleRela.RelaDataTables,
                            ruleRela.RelaDataFields,
                            ""))
                        {
                            SetErr(ErrInfo);
                            return false;
                        }
                    }
                }
            }

            bool r=false;
            // Both paths rebuild the spec and rewrite every sub-table row. Only the final Add or
            // Update call differs.
            if (x.ExistsInDB)
            {
                r = UpdateQry(ref x);
            }
            else
            {
                r = AddQry(ref x);
            }

            if (!r)
                return false;

            // Query-level references are stored under the query Id, from the lists in x.hlb.
            if (!dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInQry,x.Id.ToString(),x.hlb.RelaRtts,
                x.hlb.RelaRtfs,x.hlb.RelaDataTables,x.hlb.RelaDataFields,""))
            {
                SetErr(ErrInfo);
                return false;
            }
            #region 处理移动标记
            MbFuncInfoRepository mbFuncInfoR = new MbFuncInfoRepository();
            mbFuncInfoR.JoinTrans(m_oDba);
            // A FuncId of 0 on the returned entry is taken to mean that no entry exists for this
            // query yet.
            MbFuncInfo mbFuncInfo = mbFuncInfoR.GetFuncInfoByLinkId(x.Id.ToString(), false);
            // An entry is created only when none exists and MbEnable is set. A new MbInventoryList
            // is saved first so that its ListId can be stored as FormList.
            if (mbFuncInfo.FuncId==0 && x.MbEnable)
            {
                //工作清单
                mbFuncInfo.LinkId = x.Id.ToString();
                mbFuncInfo.FuncName = x.Name;
                mbFuncInfo.FuncNo = x.No;
                mbFuncInfo.LinkType = 1;
                MbInventoryListRepository mbListR = new MbInventoryListRepository(st,true);
                mbListR.JoinTrans(m_oDba);
                MbInventoryList mbList = new MbInventoryList();
                mbListR.Save(mbList);
                mbFuncInfo.FormList = mbList.ListId;
            }
            bool mbChgFlag = false;
            // The entry is saved only when something changed: the enable flag or the name.
            if (mbFuncInfo.Enable!=x.MbEnable) mbChgFlag = true;
            mbFuncInfo.Enable = x.MbEnable;
            // Example: renaming "A" to "B" renames an entry still called "A" to "B". An entry
            // given another name by hand keeps it.
            if (x.Name_0!=x.Name && mbFuncInfo.FuncName == x.Name_0 && mbFuncInfo.FuncId!=0)
            {
                mbFuncInfo.FuncName = x.Name;
                mbChgFlag = true;
            }
            if (mbChgFlag)
            {
                if (!mbFuncInfoR.Save(ref mbFuncInfo))
                {
                    SetErr(mbFuncInfoR.ErrInfo);
                    return false;
                }
            }
            #endregion
            // r now holds the commit result, and the steps below run only when the commit
            // succeeded.
            r=CommitTrans(ref b);
            if (r)
            {
                x.RefreshByDB_();
                LogAction(54013, x.Name, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", true, "");

                // For a saved query, every KPI linked to its Id gets its item ids zeroed and is
                // saved again. A failure here returns false even though the query rows are already
                // committed.
                if (x.ExistsInDB)
                {
                    MbKpiRepository mbKpiR = new MbKpiRepository(st);
                    List<MbKpi> mbKpis = mbKpiR.GetAll(x.Id.ToString());
                    MbKpi mbKpi = null;
                    bool bKpiSave = false;
                    for (int i = 0; i < mbKpis.Count; i++)
                    {
                        mbKpi = mbKpis[i];
                        for (int j = 0; j < mbKpi.Items.Count; j++)
                        {
                            mbKpi.Items[j].ItemId = 0;
                        }
                        bKpiSave = mbKpiR.Save(ref mbKpi, false);
                        if (!bKpiSave)
                        {
                            SetErr(mbKpiR.ErrInfo);
                            return false;
                        }
                    }


                }
            }
            return r;
        }
        catch (Exception e)
        {
            SetErr("Error in ESQry.Save: " + e.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }
    /// <summary>
    /// BuildSpec regenerates the spec, and x.Spec must not be empty afterwards or the save aborts with
    /// x.ErrInfo. A query without an Id takes the next SysIdStdId value.
    /// </summary>
    private bool AddQry(ref cESQry x)
    {
        // The returned Id becomes StdId in every sub-table row that SetBO_Qry writes.
        x.BuildSpec(m_oConnState);
      
        if (string.IsNullOrEmpty(x.Spec))
        {
            ThrowError(x.ErrInfo);
        }

        // Only an Id of 0 draws a new value from the system id counter. An Id set by the caller is
        // kept.
        if (x.Id == 0)
        {
            x.Id =DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdStdId, 1);
        }
        x.ObjType = CESEnum_objType.objQry;
        // The buffers are cleared before SetBO_Qry fills them, so no rows are left over from an
        // earlier load.
        ClearValues();
        SetBO_Qry(x);

        return Add(true, "", true);
    }
    /// <summary>
    /// Same steps as AddQry, ending in Update. A query with Id 0 still draws a new system id here.
    /// </summary>
    private bool UpdateQry(ref cESQry x)
    {
        x.BuildSpec(m_oConnState);
        if (string.IsNullOrEmpty(x.Spec))
        {
            ThrowError(x.ErrInfo);
        }
        if (x.Id == 0)
        {
            x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdStdId, 1);
        }
        x.ObjType = CESEnum_objType.objQry;
        ClearValues();
        SetBO_Qry(x);
        return Update(true, "", false, "");
    }
  
    /// <summary>
    /// Writes only the ACL part through UpdAcl and logs the action on success. Errors come back as
    /// false with the message recorded.
    /// </summary>
    public bool UpdateAcl(ref cESQry x)
    {
        try
        {
            cBO bo = (cBO)x;
            bool b = UpdAcl(ref bo);
            if (b)
            {
                LogAction(54013, x.Name, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", true, "");
            }
            return b;
        }
        catch (Exception e)
        {
            SetErr("Error in ESQry.UpdateAcl: " + e.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
    }
    /// <summary>
    /// Puts the name, the number and a fixed type into main row 0, with Name_0 and checkoutRowNoSn
    /// as the original values, and asks MainTable.CheckUnique. On a clash, msg receives the table's
    /// error text. This clears the buffers first.
    /// </summary>
    public bool CheckUnique(cESQry x,ref string msg)
    {
        ClearValues();
        MainTable.SetFldValue("ObjName", x.Name, x.Name_0, 0);
        MainTable.SetFldValue("ObjNo", x.No, x.checkoutRowNoSn, 0);
        MainTable.SetFldValue("ObjType", 2, 2, 0);
        if(!MainTable.CheckUnique(0))
        {
            msg = MainTable.ErrDescription;
            return false;
        }
        return true;
    }
    /// <summary>
    /// Variant for a name and number not yet in an object. No original values are given.
    /// </summary>
    public bool CheckUnique(string name, string no, ref string msg)
    {
        ClearValues();
        MainTable.SetFldValue("ObjName", name, 0);
        MainTable.SetFldValue("ObjNo", no, 0);
        MainTable.SetFldValue("ObjType", 2, 2, 0);
        if (!MainTable.CheckUnique(0))
        {
            msg = MainTable.ErrDescription;
            return false;
        }
        return true;
    }
    /// <summary>
    /// Deletes, in order, the schedule task, the object rows selected by ObjId, and the Mb function
    /// entry keyed by the query Id, then logs and commits. A failure at any step ends the
    /// transaction through EndTrans.
    /// </summary>
    public bool Delete(cESQry x)
    {
        bool b = false;
        try
        {
            // Only the filter is cleared. The main table is then restricted to this query's ObjId.
            ClearFilter();
            MainTable.SetFilter("ObjId", x.ObjId);
            BeginTrans(ref b);

            //删除调度任务
            if (x.TaskId!=0 && !autoTaskRepo.Delete(x.TaskId))
            {
                ThrowError(autoTaskRepo.ErrInfo);
            }

            // The three true arguments are passed straight to the base Delete. A false result
            // returns without committing.
            if (!Delete(true, true, true))
                return false;

            // The function repository joins this operator's transaction, so its delete commits
            // together with the query rows.
            MbFuncInfoRepository mbFuncR = new MbFuncInfoRepository();
            mbFuncR.JoinTrans((BaseDBOperator)this);
            if(!mbFuncR.Delete(x.Id.ToString()))
            {
                ThrowError(mbFuncR.ErrInfo);
            }

            LogAction(54014, x.Name, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, "");
            return CommitTrans(ref b);
        }
        catch (Exception e)
        {
            SetErr("Error in ESQry.Delete: " + e.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }
    /// <summary>The query's data, for callers that do not read the hidden columns.</summary>
    public CLDBCommon.IESRecordset GetData(cESQry x, ref int totalRowCount)
    {
        // The hidden column list is collected and then dropped.
        string hiddenCols = "";
        return GetData(x, ref totalRowCount, ref hiddenCols);
    }

    /// <summary>
    /// rstx, hiddenFldNames
    /// </summary>
    /// <returns></returns>

    public CLDBCommon.IESRecordset GetData(cESQry x,
        ref int totalRowCount, ref string hiddenCols,
                                   int pageSize = 0, int pageNo = 1,
                                   string dataFilter = "", string grpCond = "", bool isGrp = false,
                                   string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone,
                                   string keyword = "", int userId=0,int dtId=0,
                                   string likeFlds = "",
                                   string rcId = "", List<int> mbFlds=null,bool mbTotal=false)
    {
        CESType_DataFilterCond grpCondStru = new CESType_DataFilterCond();
        CESType_DataFilterCond dataFilterStru = new CESType_DataFilterCond();
        // Both filter texts are parsed by the query's own methods before GetData_ turns them into
        // SQL.
        grpCondStru = x._GrpFilterStr2Object(grpCond);
        dataFilterStru = x._DataFilterStr2Object(dataFilter);
        return GetData_(x, ref totalRowCount,ref hiddenCols, pageSize, pageNo,grpCondStru,
            dataFilterStru, isGrp, sortName, sortType, keyword,userId,dtId,likeFlds,rcId,
            mbFlds,mbTotal);
    }

    /// <summary>
    /// Builds the where text in this order: group filter, data filter, keyword clause, record-id
    /// scope, each joined with " and ". It then collects hidden column names, picks the spec text,
    /// optionally rewrites it into column totals, and runs it through a rule agent with paging and
    /// sort. Returns null and records the error when the agent fails.
    /// </summary>
    private CLDBCommon.IESRecordset GetData_(
        cESQry x, ref int totalRowCount,ref string hiddenCols,
                               int pageSize = 0, int pageNo = 1,
                               CESType_DataFilterCond grpCond = null, CESType_DataFilterCond dataFilter = null, 
                               bool isGrp = false,
                               string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone, 
                               string keyword = "", int userId =0,int dtId=0,
                               string likeFlds = "",
                               string rcId = "", List<int> mbFlds=null,bool mbTotal=false)
    {

        cRuleAgent r = new cRuleAgent();
        CESTypeConnState stt = m_oConnState;
        // A nonzero userId is written into stt's login info before the agents connect.
        // QrySchedule_ uses this to run the query once per recipient.
        if (userId!=0)
        {
            stt.loginInfo.userId = userId;
        }
        r.Connect(stt, "", m_sLocalDbKey);
        string filterCond = "";
        // The group filter is converted by RulePubFunc. The data filter goes through
        // _filter2WhereClause.
        if (grpCond != null)
            filterCond = RulePubFunc.Filter2WhereClause(m_oDba, grpCond);

        string filterCond1;
        if (dataFilter != null)
        {
            // Example: group text "a=1" and data text "b=2" give "a=1 and b=2". An empty piece
            // adds nothing.
            filterCond1 = _filter2WhereClause(x, dataFilter);
            if (!string.IsNullOrEmpty(filterCond1))
            {
                if (!String.IsNullOrEmpty(filterCond))
                {
                    filterCond += " and ";
                }
                filterCond += filterCond1;
            }

        }
        if (!string.IsNullOrEmpty(keyword))
        {
            // Several words: each becomes its own clause, the clauses are joined with " or ", and
            // the group is wrapped in parentheses before it is and-ed on.
            if (keyword.Contains(" "))
            {
                if (keyword.Contains("\""))
                {
                    // When quotes are present, every space is removed as well, so "\"red car\""
                    // becomes the single word redcar.
                    keyword = keyword.Replace(" ", "").Replace("\"", "");
                }
                //多关键词，并且查询
                string sqlKeyword = "";
                // % signs are dropped before splitting, so the caller cannot pass its own
                // wildcards here.
                string kw = keyword.Replace("%", "");
                foreach (string k in kw.Split(' '))
                {
                    // Empty pieces from repeated spaces are skipped.
                    if (k.Trim() != "")
                    {
                        filterCond1 = _keyword2Clause(x, k, likeFlds, dtId);
                        if (!string.IsNullOrEmpty(filterCond1))
                        {
                            if (!string.IsNullOrEmpty(sqlKeyword))
                            {
                                sqlKeyword += " or ";
                            }
                            sqlKeyword += filterCond1;
                        }
                    }
                }
                if (!string.IsNullOrEmpty(sqlKeyword))
                {
                    if (!string.IsNullOrEmpty(filterCond))
                    {
                        filterCond += " and ";
                    }
                    // Example: red car gives "(clauseRed or clauseCar)", and-ed onto any earlier
                    // filter.
                    filterCond = filterCond + "(" + sqlKeyword + ")";
                }
            }
            else
            {
                // A single word goes to _keyword2Clause unchanged, which handles a leading "=" and
                // surrounding quotes itself.
                filterCond1 = _keyword2Clause(x, keyword, likeFlds, dtId);
                if (!string.IsNullOrEmpty(filterCond1))
                {
                    if (!string.IsNullOrEmpty(filterCond))
                    {
                        filterCond += " and ";
                    }
                    filterCond += filterCond1;
                }
            }
        }
        //特殊处理scope，从子表过来查询
        if (dtId != 0 && !string.IsNullOrEmpty(rcId))
        {
            if (!string.IsNullOrEmpty(filterCond))
            {
                filterCond += " and ";
            }
            // Limits rows to the given record ids of the main data table. A single id gives one
            // equality. Several comma-separated ids give a parenthesised or-list. Single quotes in
            // each id are doubled.
            string[] rcIds = rcId.Split(',');
            if (rcIds.Length == 1)
            {
                filterCond = filterCond + SqlHelper.AddSquareBrackets(x.Ds.DtName, stt.dbmsType) + "." + SqlHelper.SysFldName(CESEnum_SysFld.sysRcId) + "= '" + rcId.Replace("'", "''") + "'";
            }
            else
            {
                string tmpSql = SqlHelper.AddSquareBrackets(x.Ds.DtName, stt.dbmsType) + "." + SqlHelper.SysFldName(CESEnum_SysFld.sysRcId);
                string likeSql = "";
                for (int i = 0; i < rcIds.Length; i++)
                {
                    Pubfunc.f_appItemToList(tmpSql + "= '" + rcIds[i].Replace("'", "''") + "'", ref likeSql, " or ", false);
                }
                filterCond = filterCond + "(" + likeSql + ")";
            }
        }
        //找hiddenFlds
        //主表的
        if (dtId != 0)
        {
            // Hidden columns come from the sub-tab with that DtId when dtId is set, and from the
            // main fields otherwise. The alias is used when present, otherwise the field name, and
            // each is appended to whatever hiddenCols already holds.
            cESQrySubTab subTab = x.GetSubTabByDtId(dtId);
            foreach(cESQryFld f in subTab.Flds)
            {
                if (f.Hidden)
                    Pubfunc.f_appItemToList(string.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias, ref hiddenCols, ",");
            }
        }
        else
        {
            foreach(cESQryFld f in x.Flds)
            {
                if (f.Hidden)
                    Pubfunc.f_appItemToList(string.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias, ref hiddenCols, ",");
            }
        }
        string s1 = "";
        // The sort column is bracketed for the DBMS. Only eOrderByDesc adds " desc "; every other
        // sort type uses the default order.
        if (!String.IsNullOrEmpty(sortName))
        {
            //要加[]

            s1 = SqlHelper.AddSquareBrackets(sortName, stt.dbmsType);

            if (sortType == CESEnum_OrdType.eOrderByDesc)
            {
                s1 += " desc ";
            }
        }

        CLDBCommon.IESRecordset rs = null;
            cRuleAgent r1 = new cRuleAgent();
        r1.Connect(stt, "", m_sLocalDbKey);
        // The plain spec is the default. isGrp switches to GrpSpec, and a nonzero dtId switches to
        // that sub-tab's Expr, which wins over both.
        string sql = x.Spec;
        
        if (isGrp)
        {
            sql = x.GrpSpec;
        }
        if (dtId!=0)
        {
            sql = x.GetSubTabByDtId(dtId).Expr;
        }

        // The spec is XML whose root has a "sql" attribute. Any text from " order by " onward is
        // cut, and the select list is replaced by one SUM per requested field id found among the
        // main fields. Example: field 7 with RealName Amt on table T gives "select SUM([T].[Amt])
        // as F7 from …". Ids that are not found are skipped.
        if (mbTotal)
        {
            List<string> cols = new List<string>();
            cESQryFld mbFld;
            string tabName;
            string fldName;
            foreach(int fldId in mbFlds)
            {
                mbFld = x.Flds.ItemById(fldId);
                if (mbFld!=null)
                {
                    tabName = SqlHelper.AddSquareBrackets(x.Ds.DtName, stt.dbmsType);
                    fldName = SqlHelper.AddSquareBrackets(mbFld.RealName, stt.dbmsType);
                    cols.Add(string.Format("SUM({0}.{1}) as F{2}", tabName, fldName, mbFld.FldId));
                }
            }
            {
                System.Xml.XmlDocument xDoc = new System.Xml.XmlDocument();
                // With a null XmlResolver, no external resources are resolved while the spec is
                // parsed.
                xDoc.XmlResolver = null;
                xDoc.LoadXml(sql);
                string sql1 = xDoc.DocumentElement.GetAttribute("sql");
                //去后面可能有排序
                if (sql1.IndexOf(" order by ",StringComparison.CurrentCultureIgnoreCase) > -1)
                {
                    sql1 = sql1.Substring(0, sql1.IndexOf(" order by ", StringComparison.CurrentCultureIgnoreCase));
                }
                // Everything from the first " from " is kept, so the new select list is joined to
                // the original from and where parts.
                sql1 = "select " + string.Join(",", cols)
                + sql1.Substring(sql1.IndexOf(" from ", StringComparison.CurrentCultureIgnoreCase));
                xDoc.DocumentElement.SetAttribute("sql", sql1);
                sql = xDoc.OuterXml;
            }
        }

        // The agent gets the spec, the paging values, the combined filter and the sort text. A
        // null recordset is turned into a recorded error and a null result.
        rs = r1.ApplySimple(sql, ref totalRowCount,pageSize,pageNo,
            filterCond, s1, "","");
        if (rs == null)
        {
            SetErr(r1.ErrInfo);
            return null;
        }

        return rs;

    }

    /// <summary>
    /// 把关键字转成where子句，空格分隔的多个关键字逐个转换
    /// </summary>
    /// <param name="x">查询对象</param>
    /// <param name="keyword">关键字</param>
    /// <param name="likeFlds">逗号分割的字段名列表，不为空时只做这些字段的like操作</param>
    /// <returns></returns>
    private string _keyword2Clause(cESQry x, string keyword, string likeFlds = "", int dtId = 0)
    {
        // An empty keyword gives an empty clause, which callers skip.
        if (String.IsNullOrEmpty(keyword))
            return "";

        string whereClause = "";
        string newKeyword = keyword;
        bool useLike = true;
        //等于开头不需要like
        if (newKeyword.StartsWith("="))
        {
            useLike = false;
            newKeyword = newKeyword.Substring(1);
        }
        // In like mode, % signs at both ends are trimmed before being added back around each word.
        if (useLike)
            newKeyword = newKeyword.Trim('%');

        //双引号括起来的作为一个整体
        bool isPhrase = false;
        if (newKeyword.StartsWith("\"") && newKeyword.EndsWith("\""))
        {
            // A quoted keyword is searched as one phrase, spaces included.
            isPhrase = true;
            newKeyword = newKeyword.Trim('"');
        }
        // A keyword that is empty after trimming, for example "=" or "\"\"", gives no clause.
        newKeyword = newKeyword.Trim();
        if (string.IsNullOrEmpty(newKeyword))
            return "";

        // Splits on single spaces. A phrase or a single word gives one clause, and several words
        // give one clause each.
        string[] words = newKeyword.Split(' ');
        if (isPhrase || words.Length == 1)
        {
            // The "=" prefix is put back so that __keyword2LikeWhereClause sees exact mode again.
            newKeyword = useLike ? "%" + newKeyword + "%" : "=" + newKeyword;
            whereClause = __keyword2LikeWhereClause(x, newKeyword, likeFlds, dtId);
        }
        else
        {
            string word;
            for (int i = 0; i < words.Length; i++)
            {
                word = words[i].Trim();
                if (string.IsNullOrEmpty(word))
                    continue;
                word = useLike ? "%" + word + "%" : "=" + word;
                // Example: "red car" in like mode gives "(c1 and c2)", while "=red car" gives "(c1
                // or c2)", where each c is a word's clause.
                Pubfunc.f_appItemToList(__keyword2LikeWhereClause(x, word, likeFlds, dtId), ref whereClause, useLike ? " and " : " or ", false);
            }
            if (!string.IsNullOrEmpty(whereClause))
                whereClause = "(" + whereClause + ")";
        }
        return whereClause;
    }

    /// <summary>
    /// 把单个关键字转成where sql
    /// </summary>
    /// <param name="x">查询对象</param>
    /// <param name="keyword">关键字</param>
    /// <param name="likeFlds">逗号分割的字段名列表，不为空时只做这些字段的like操作</param>
    /// <returns></returns>
    protected string __keyword2LikeWhereClause(cESQry x, string keyword,string likeFlds="",int dtId=0)
    {
        // Builds an or-list over every searchable field for one keyword, uses numbered
        // placeholders for the values, and lets MakeSql turn it into SQL for the DBMS. The result
        // is parenthesised, or empty when no field qualifies.
        if (String.IsNullOrEmpty(keyword))
            return "";
        
        //要做like
        bool useLike = true;
        //等于开头不需要like
        if (keyword.StartsWith("="))
        {
            // Exact mode compares with "=" instead of like.
            useLike = false;
            keyword = keyword.Substring(1);
        }

        //如果以\\或\=开头，是转义
        if (keyword.StartsWith("\\=")||keyword.StartsWith("\\\\"))
        {
            // A leading backslash escapes the character after it. "\=5" runs in like mode and
            // searches for the text "=5".
            keyword = keyword.Substring(1);
        }

        //去除两头的%
        string newKeyword = keyword;
        // newKeyword drops the % signs for the date and number tests and for typed values. Text
        // fields get keyword, % signs included. Example: "%12%" compares numbers with 12 and text
        // with like '%12%'.
        if (useLike)
            newKeyword = newKeyword.Trim('%');
        bool isDate = Pubfunc.IsDate(newKeyword);
        bool isNum = Pubfunc.IsNumeric(newKeyword);
        
        
        CLDBCommon.cESParams cols = new cESParams();
        // Main-table column references are prefixed with the bracketed main table name.
        string tabNamez = SqlHelper.AddSquareBrackets(x.Ds.DtName, st.dbmsType);

        string whereClause = "";
        cESQryFld fld = null;
        CESEnum_BaseType baseType;

        string fldName1 = "";
        string paraName="";
        
        //所有可查字段
        int paraIndex = 0;

        // Main fields are searched only when no sub-table is chosen or when the main table itself
        // is.
        if (dtId == 0 || dtId == x.Ds.DtId)
        {
            for (int i = 0; i < x.Flds.Count; i++)
            {
                fld = x.Fld(i);
                baseType = fld.BaseType;
                // Hidden fields, fields not marked as filters, and link and picture fields are
                // never searched.
                if (fld.Hidden || !(fld.IsFilter) || baseType == CESEnum_BaseType.esBaseTypeLink 
                    || baseType == CESEnum_BaseType.esBaseTypePic)
                    continue;
                // With likeFlds given, a field is searched only when likeFlds contains
                // "Table.Name", where Name is the alias or the field name. This is a substring
                // test.
                if (!string.IsNullOrEmpty(likeFlds))
                {
                    string fName = string.IsNullOrEmpty(fld.Alias) ? fld.FldName : fld.Alias;
                    if (!likeFlds.Contains(x.Ds.DtName + "." + fName))
                        continue;
                }

                // Date fields are searched only when the keyword parses as a date, and number
                // fields only when it is numeric. Text fields are always searched.
                if (baseType == CESEnum_BaseType.esBaseTypeDate && !isDate)
                    continue;

                if (baseType == CESEnum_BaseType.esBaseTypeNum && !isNum)
                    continue;
                // paraIndex runs across main and sub-table fields, so every placeholder, such as
                // <@COND_3>, is unique within the clause.
                paraIndex++;
                paraName = string.Format("<@COND_{0}>", paraIndex);
                fldName1 = tabNamez + "." + SqlHelper.AddSquareBrackets(fld.RealName,st.dbmsType);
                if(!String.IsNullOrEmpty(whereClause))
                {
                    whereClause += " or ";
                }
                // Dates and numbers use "=" with a typed value. Text uses like or "=".
                if (fld.BaseType == CESEnum_BaseType.esBaseTypeDate)
                {
                    whereClause += string.Format("{0} = {1}", fldName1, paraName);
                    DBHelper.SetCol(ref cols, paraName, newKeyword, ESDataTypes.eDate);
                }
                else if (fld.BaseType == CESEnum_BaseType.esBaseTypeNum)
                {
                    whereClause += string.Format("{0} = {1}", fldName1, paraName);
                    DBHelper.SetCol(ref cols, paraName, newKeyword, ESDataTypes.eNum);
                }
                else
                {
                    whereClause += string.Format("{0} {1} {2}", fldName1, useLike ? "like" : "=", paraName);
                    DBHelper.SetCol(ref cols, paraName, keyword, ESDataTypes.eStr);
                }

            }
        }
        //子表的
        foreach (cESQrySubTab subTab in x.SubTabs)
        {
            // With a sub-table chosen, only that sub-table is searched.
            if (dtId != 0 && dtId != subTab.DtId)
            {
                continue;
            }

            string tableKwClause = "";
            // The join condition comes from the JoinCond XML. When that is empty, older specs fall
            // back to the text after the last " where " in Expr, cut at its last double quote.
            string joinCond = getSql_ParseJoin_(subTab.JoinCond);
            //兼容以前查询定义
            if (string.IsNullOrEmpty(joinCond) && subTab.Expr.Contains(" where "))
            {
                joinCond = subTab.Expr.Substring(subTab.Expr.LastIndexOf(" where ") + 6);
                joinCond =  joinCond.Substring(0, joinCond.LastIndexOf("\""));
            }
            foreach (cESQryFld f in subTab.Flds)
            {
                baseType = f.BaseType;
                // Unlike the main fields, sub-table date and number fields are not skipped for a
                // non-matching keyword. They fall through to the text comparison below.
                if (f.Hidden || !(f.IsFilter) || baseType == CESEnum_BaseType.esBaseTypeLink 
                    || baseType == CESEnum_BaseType.esBaseTypePic)
                    continue;
                if (!string.IsNullOrEmpty(likeFlds))
                {
                    // Here the likeFlds test uses FldName, never the alias.
                    if (!likeFlds.Contains(subTab.DtName + "." + f.FldName))
                        continue;
                }
                paraIndex++;
                paraName = string.Format("<@COND_{0}>", paraIndex);
                if (!String.IsNullOrEmpty(tableKwClause))
                {
                    tableKwClause += " or ";
                }
                //joinCond的字段也要加入tableKwClause,以兼容原来的查询定义
                tabNamez = SqlHelper.AddSquareBrackets(subTab.DtName, st.dbmsType);
                fldName1 = tabNamez + "." + SqlHelper.AddSquareBrackets(f.RealName, st.dbmsType);

                // Example: a date field with a numeric keyword gets a like or "=" text condition
                // instead of a date comparison.
                if (f.BaseType == CESEnum_BaseType.esBaseTypeDate && isDate)
                {
                    tableKwClause += string.Format("{0} = {1}", fldName1, paraName);
                    DBHelper.SetCol(ref cols, paraName, newKeyword, ESDataTypes.eDate);
                }
                else if (f.BaseType == CESEnum_BaseType.esBaseTypeNum && isNum)
                {
                    tableKwClause += string.Format("{0} = {1}", fldName1, paraName);
                    DBHelper.SetCol(ref cols, paraName, newKeyword, ESDataTypes.eNum);
                }
                else
                {
                    tableKwClause += string.Format("{0} {1} {2}", fldName1, useLike ? "like" : "=", paraName);
                    DBHelper.SetCol(ref cols, paraName, keyword, ESDataTypes.eStr);
                }
            }

            // The sub-table's conditions are or-ed inside parentheses, and the join condition is
            // and-ed in front.
            if (!string.IsNullOrEmpty(tableKwClause))
            {
                tableKwClause = "(" + tableKwClause + ")";

                if (!string.IsNullOrEmpty(joinCond))
                {
                    tableKwClause = joinCond + " and " + tableKwClause;
                }
                if (!string.IsNullOrEmpty(whereClause))
                {
                    whereClause += " or ";
                }
                // With a sub-table chosen, the query already runs on that table, so the clause is
                // added as is. Otherwise it becomes exists(select 1 from Sub where …).
                if (dtId != 0)
                {
                    whereClause += tableKwClause;
                }
                else {
                whereClause += "exists(select 1 from "+tabNamez+" where "+ tableKwClause + ")";
                }
            }
        }
        
        //最后把keyword转成param
        if (!string.IsNullOrEmpty(whereClause))
        {
            // MakeSql puts the collected values in place of the placeholders for the connection's
            // DBMS.
            whereClause = "(" + SqlHelper.MakeSql(whereClause, cols, m_oConnState.dbmsType,"",false,false) + ")";
        }
            return whereClause;
    }

    /// <summary>
    /// join供
    /// 获得join语句的on子句，（表1.字段_1 =| <> 表2.字段_2）and(join条件1) and (join条件2)
    /// joinSpec必须是正确的xml格式
    /// </summary>
    /// <param name="joinSpec"></param>
    /// <returns></returns>
    protected string getSql_ParseJoin_(string joinSpec)
    {
        try
        {
            // Each child element of the root yields left + op + right, and the pieces are joined
            // with " and ". Example: a child with left "A.x", op "=" and right "B.y" gives
            // "A.x=B.y". Any XML error, or a child that is not an element, is raised again as
            // ESProgException.
            if (string.IsNullOrEmpty(joinSpec))
                return "";

            string whereClause = "";
            string oneRziWhereClause = "";
            //加载xml
            System.Xml.XmlDocument aclDoc = new System.Xml.XmlDocument();
            aclDoc.XmlResolver = null;
            aclDoc.LoadXml(joinSpec);
            foreach (System.Xml.XmlElement aclElem in aclDoc.DocumentElement.ChildNodes)
            {
                oneRziWhereClause = _getAttribute_(aclElem, "left", "");
                oneRziWhereClause = oneRziWhereClause + aclElem.GetAttribute("op");
                oneRziWhereClause = oneRziWhereClause + _getAttribute_(aclElem, "right", "");

                if (!String.IsNullOrEmpty(whereClause))
                    whereClause += " and ";

                whereClause += oneRziWhereClause;
            }
            return whereClause;
        }
        catch (Exception e)
        {
            throw new ESProgException("Error in ESQry.getSql_ParseJoin_: " + e.Message);
        }
    }
    /// <summary>
    /// Returns defaultValue when the attribute is absent. GetAttribute alone returns "" for a
    /// missing attribute, so the two differ only for a non-empty default.
    /// </summary>
    private string _getAttribute_(System.Xml.XmlElement elem, string attrName, string defaultValue)
    {
        string tmpS = defaultValue;
        if (elem.Attributes.GetNamedItem(attrName) != null)
            tmpS = elem.GetAttribute(attrName);
        return tmpS;
    }
    /// <summary>
    /// 根据过滤条件语法获得过滤条件串
    /// </summary>
    /// <param name="x"></param>
    /// <param name="filter"></param>
    /// <returns></returns>
    protected string _filter2WhereClause(cESQry x, CESType_DataFilterCond filter)
    {


        // The database's date and time replace the local values, and the date is passed to
        // Cond2WhereExpr for conditions relative to today.
        DateTime now = DateTime.Today;
        DateTime now1 = DateTime.Now;
        DBHelper.GetSysDate(m_oDba, ref now, ref now1);
        string s = "";
        int i = 0;
        int j = filter.CondList.Count;
        CLDBCommon.cESParams paras = new cESParams();
        string condClause = "";
        string tmpClause = "";
        cESQrySubTab subTab;
        string jc;
        Dictionary<string, string> dict = new Dictionary<string, string>();
        string tabNames ="";
        foreach (CESType_DataFilterCondItem c1 in filter.CondList)
        {

            // A condition on any table other than the main data table is treated as a sub-table
            // condition. Its join is parsed once per table name.
            if (c1.TName != x.Ds.DtName)
            {
                //子表
                subTab = x.GetSubTabByDtName(c1.TName);
                if (!dict.ContainsKey(c1.TName))
                {
                    jc = getSql_ParseJoin_(subTab.JoinCond);
                    if (!string.IsNullOrEmpty(jc))
                    {
                        dict.Add(c1.TName, jc);
                    }
                }
                // Every sub-table name ends up in the from list of the exists clause below.
                Pubfunc.f_appItemToList(c1.TName, ref tabNames, ",", false);
                
            }
            s = " or ";
            // Each condition is converted with its brackets. The link word after it is its Logic,
            // or "and" when Logic is empty.
            tmpClause = SqlHelper.Cond2WhereExpr(c1, ref paras, s, now, st.dbmsType);
            condClause += c1.LeftBracket;
            condClause += tmpClause;
            condClause += c1.RightBracket;
            // The last condition's Logic is never used, because nothing follows it.
            if (i != j - 1)
                condClause = condClause + " " + ((c1.Logic == "") ? "and" : c1.Logic) + " ";
            i++;
        }

        // When any sub-table is involved, the whole condition, main-table parts included, moves
        // inside one exists. Example: "exists (select 1 from B where ((cond) and join(B)))".
        if (!string.IsNullOrEmpty(tabNames))
        {
            condClause = "(" + condClause + ")";
            foreach(string tn in dict.Keys)
            {
                condClause = string.Format("{0} and {1}", condClause, dict[tn]);
            }
            condClause = string.Format("exists (select 1 from {0} where {1})", tabNames, condClause);
        }
        // An empty condition list gives an empty clause, which GetData_ skips.
        if (string.IsNullOrEmpty(condClause))
            return "";
        // MakeSql puts the collected parameter values into the text for the accessor's DBMS.
        condClause = "(" + SqlHelper.MakeSql(condClause, paras,dba.DBMSType,"",false,false) + ")";
        return condClause;
    }
    #endregion
     
    /// <summary>
    /// Turns x into a new, unsaved copy and saves it. Ids, the task and the original name are
    /// cleared, so Save adds new rows and, with AutoRmd set, creates a new task. ACL entries get
    /// AuthId 0 so they are stored as new entries.
    /// </summary>
    public bool CopyNew(ref cESQry x, string newName, string newNo = "")
    {
        try
        {
            x.Id = 0;
            x.Id_0 = 0;
            x.ObjId = 0;
            x.ObjId_0 = 0;
            x.TaskId = 0;
            x.TaskId_0 = 0;
            x.Name = newName;
            x.Name_0 = "";
            if (!string.IsNullOrEmpty(newNo))
            {
                // The number is kept unless a new one is given. No uniqueness check runs here.
                x.No = newNo;
            }

            cBOAci a = null;
            for (int i = 0; i < x.Acl.Count; i++)
            {
                a = x.Acl.Item(i);
                a.AuthId = 0;
            }

            x.ExistsInDB = false;
            return Save(ref x);
        }
        catch (Exception e)
        {
            SetErr("Error in ESQry.CopyNew: " + e.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
    }
    public bool RefreshSpec(ref cESQry x, string replaceDtName = "",
        string replaceFldNames = "")
    {
        bool b = false;
        try
        {
            // BuildSpec regenerates the specs, optionally replacing a table name and field names. Only
            // the filter and spec columns of ES_FillStd, and Expr and JoinCond of each sub-tab
            // matched by StdId and DtId, are written back, in one transaction.
            x.BuildSpec(m_oConnState, replaceDtName, replaceFldNames);

            BOTable subTable = SubTable("ES_FillStd");
            subTable.ClearValues();
            // StdId is passed as both the current and the original value so the existing row is
            // targeted. Only the three listed columns are written.
            subTable.SetFldValue("StdId", x.Id, x.Id, 0);
            subTable.SetFldValue("Filter", x.Ds.DtFilter, 0);
            subTable.SetFldValue("Expr", x.Spec, 0);
            subTable.SetFldValue("GrpExpr", x.GrpSpec, 0);
            BeginTrans(ref b);
            if (!subTable.Update2DB(-1, "", "Filter,Expr,GrpExpr"))
            {
                ThrowError(MainTable.ErrInfo);
            }
            subTable = SubTable("ES_StdQrySubTab");
            subTable.ClearValues();
            int r = 0;
            foreach (cESQrySubTab subTab in x.SubTabs)
            {
                // Each sub-tab row is keyed by StdId and DtId, given as current and original
                // values, and only Expr and JoinCond are written.
                subTable.SetFldValue("StdId", x.Id, x.Id, r);
                subTable.SetFldValue("DtId", subTab.DtId, subTab.DtId, r);
                subTable.SetFldValue("Expr", subTab.Expr, r);
                subTable.SetFldValue("JoinCond", subTab.JoinCond, r);
                r++;
            }
            if (!subTable.Update2DB(-1,"StdId,DtId", "Expr,JoinCond"))
            {
                ThrowError(MainTable.ErrInfo);
            }
            return CommitTrans(ref b);
        }
        catch (Exception e)
        {
            SetErr("Error in cESQry.RefreshSpec: " + e.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }
    /// <summary>
    /// Lists queries: the main table is filtered to the fixed query object type, optionally to a
    /// StdId list and to rows with AutoRmd set. b, the first GetList argument, is true only when
    /// neither extra filter is given. Each main row goes through GetBO_Qry. Schedules are loaded
    /// only for onlyAutoRmd. Returns null with the error recorded on failure.
    /// </summary>
    public cESQrys GetAll(bool withDetail = false, string stdIds = "", bool onlyAutoRmd=false)
    {
        try
        {
            cESQrys res= new cESQrys();
            ClearValuesAndFilter();
            MainTable.SetFilter("ObjType", 2);
            BOTable subTable = SubTable("ES_StdQry");
            bool b = string.IsNullOrEmpty(stdIds) && !onlyAutoRmd;
            if (!string.IsNullOrEmpty(stdIds))
            {
                subTable.SetFilterIn("StdId", stdIds);
            }
            if (onlyAutoRmd)
            {
                subTable.SetFilter("AutoRmd", 1);
            }

            string subTabs = SubTablesToGet_() + (withDetail ? ",ES_StdFld" : "");
            if (!GetList(b, false, "", false, "",subTabs))
                return null;
            cESQry qry = null;
            
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                qry = GetBO_Qry(i, withDetail);
                if (onlyAutoRmd)
                {
                    LoadSchedule(ref qry);
                }
                // Results are keyed by the query's name and its Id.
                res.Add(qry.Name, qry, qry.Id);
            }
            return res;
        }
        catch (Exception e)
        {
            SetErr(54007, default(CESEnum_ErrType), e.Message);
            return null;
        }
    }
    /// <summary>
    /// 导出查询结果到文件，返回结果集及隐藏字段名
    /// </summary>
    /// <returns></returns>
    public bool GetTxtFile(
        string par,
        string folder,
        bool exportAll, int fileType, ref string fileName, 
        ref CLDBCommon.IESRecordset rs, ref string hiddenFldNames,bool exportFile=true)
    {
        // Runs a stored query for export. par holds ";"-separated "key|value" pairs. For xls and
        // xlsx only the recordset and the picture and link downloads are produced. Other types
        // write a tab-separated text file into folder. Returns false with the error recorded on
        // any failure.
        System.IO.FileStream fs = null;
        System.IO.StreamWriter sw = null;
        try
        {
            //创建文件
            int viewId = 0, iPageSize = 0, CurrentPageIndex = 0;
            string sFilter = "", sGrpFilter = "", OrdByFld = "", keyword = "";
            CESEnum_OrdType ordBy = CESEnum_OrdType.eOrderByNone;
            // Example: "viewId|12;iPageSize|50;keyword|abc". Entries without "|" are skipped, and
            // only the part after the first "|" is used as the value.
            string[] tmpArr, items = par.Split(';');
            foreach (string item in items)
            {
                tmpArr = item.Split('|');
                if (tmpArr.Length < 2) continue;
                switch (tmpArr[0])
                {
                    case "viewId":
                        // A non-numeric number value throws, which the catch turns into false.
                        viewId = int.Parse(tmpArr[1]);
                        break;
                    case "iPageSize":
                        iPageSize = int.Parse(tmpArr[1]);
                        break;
                    case "CurrentPageIndex":
                        CurrentPageIndex =int.Parse(tmpArr[1]);
                        break;
                    case "sFilter":
                        sFilter = tmpArr[1];
                        break;
                    case "sGrpFilter":
                        sGrpFilter = tmpArr[1];
                        break;
                    case "OrdByFld":
                        OrdByFld = tmpArr[1];
                        break;
                    case "ordBy":
                        ordBy = (CESEnum_OrdType)int.Parse(tmpArr[1]);
                        break;
                    case "keyword":
                        keyword = tmpArr[1];
                        break;
                    default:
                        break;
                }
            }
            // Exporting everything resets paging to a page size of 0 and page 1.
            if (exportAll)
            {
                iPageSize = 0;
                CurrentPageIndex = 1;
            }
            // Loaded with the default arguments: fields included and no user filter.
            cESQry qry = GetOne(viewId);
            int totalRowCount = 0;
            string hiddenNames = "";
            // The list is pre-filled with hidden field names. GetData then appends alias-or-name,
            // so a hidden field with an alias can appear under both.
            foreach(cESQryFld f in qry.Flds)
            {
                if (f.Hidden)
                    Pubfunc.f_appItemToList(f.FldName, ref hiddenNames, ",");
            }
            rs = GetData(qry, ref totalRowCount, ref hiddenNames, iPageSize, CurrentPageIndex, sFilter, sGrpFilter, false,
                OrdByFld, ordBy, keyword);
            hiddenFldNames = hiddenNames;
            string ext = "";

            bool useXls = false;
            switch ((ENUM_EXPORT_FILETYPE)fileType)
            {
                case ENUM_EXPORT_FILETYPE.kXls:
                    useXls = true;
                    ext = ".xls";
                    break;
                case ENUM_EXPORT_FILETYPE.kXlsx:
                    useXls = true;
                    ext = ".xlsx";
                    break;
                default:
                    ext = ".txt";
                    break;
            }
            // The extension is appended to the caller's fileName, which goes back by ref.
            fileName = fileName + ext;

            if (useXls)
            {
                // Every row is scanned, and picture and link field values are collected into comma
                // lists.
                if (exportFile)
                {
                    //导出图片和link
                    string cls = "";
                    string lnks = "";
                    while (!rs.eof)
                    {
                        for (int i = 0; i < rs.fieldCount; i++)
                        {
                            string fn = rs.get_fieldName(i);
                            // The recordset column name is matched against the query's fields by
                            // name. Columns that match no field are ignored.
                            cESQryFld fld = qry.Flds.Item(fn);
                            if (fld != null)
                            {
                                if (fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                                {
                                    Pubfunc.f_appItemToList(rs.get_fieldsText(fn), ref cls, ",");
                                }
                                else if (fld.BaseType == CESEnum_BaseType.esBaseTypeLink)
                                {
                                    Pubfunc.f_appItemToList(rs.get_fieldsText(fn), ref lnks, ",");
                                }
                            }
                        }
                        rs.MoveNext();
                    }
                    // The recordset is rewound so the caller receives it at the first row.
                    rs.MoveFirst();
                    string tempFolder = folder + "file";
                    // A new folder is always created: "out/file", then "out/file_1",
                    // "out/file_1_1", and so on, until the name is free.
                    while (System.IO.Directory.Exists(tempFolder))
                    {
                        tempFolder += "_1";
                    }
                    System.IO.Directory.CreateDirectory(tempFolder);
                    ESCasePic pic = new ESCasePic();
                    pic.Connect(st);
                    if (!string.IsNullOrEmpty(cls))
                    {
                        pic.GetPicsToLocal(cls, tempFolder);
                    }
                    if (!string.IsNullOrEmpty(lnks))
                    {
                        pic.GetLinksToLocal(lnks, tempFolder);
                    }
                }
                return true;
            }
            string fp = folder + fileName;
            // The combined path must resolve inside folder. A fileName such as "../x" throws
            // ArgumentException, which the catch turns into false.
            if (!_isInFolder(folder, fp))
            {
                throw new ArgumentException("Invalid file name: " + fileName);
            }
            // CreateNew fails when the file already exists, and that also ends in the catch.
            fs = System.IO.File.Open(fp, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write, System.IO.FileShare.Write);
            sw = new System.IO.StreamWriter(fs);
            if (!useXls)
            {
                sw.WriteLine(qry.Name);
                sw.WriteLine("---------------------------------");
            }

            string hiddenCols = "";
            string hiddenLine = "";
            // Hidden columns are left out of both the header and the rows. Their indexes are
            // collected as text in hiddenCols.
            for (int i = 0; i < rs.fieldCount; i++)
            {
                string fd = rs.get_fieldName(i);
                if (Pubfunc.f_itemExists(fd, hiddenFldNames, ","))
                {
                    Pubfunc.f_appItemToList(i.ToString(),ref hiddenCols,",");
                    continue;
                }
                hiddenLine += fd;
                if (i < rs.fieldCount)
                {
                    hiddenLine += "\t";
                }
            }
            sw.WriteLine(hiddenLine);
            string lineStr = "";
            string fldValue = "";
            // Writes rowCount lines, one value per visible column, each followed by a tab.
            for (int i= 0; i < rs.rowCount; i++)
            {
                lineStr = "";
                for (int j = 0; j < rs.fieldCount; j++)
                {
                    if (Pubfunc.f_itemExists(j.ToString(), hiddenCols, ","))
                    {
                        continue;
                    }
                    fldValue = rs.get_fields(j)== null?"": rs.get_fields(j).ToString();
                    if (rs.get_fieldType(j) == ESDataTypes.eDate)
                    {
                        // The fixed base-date prefix and the midnight suffix are stripped, so a
                        // pure time keeps only its time and a pure date only its date.
                        fldValue = fldValue.Replace("1899/12/30 ", "").Replace(" 0:00:00","");
                    }
                    if (Pubfunc.IsNumeric(fldValue))
                    {
                        //excel怕EXPO方式，前面是微小小数.0009=0E-04
                        if (rs.get_fieldType(j)== ESDataTypes.eNum && fldValue.Substring(0,1)==".")
                        fldValue = "0" + fldValue;
                    }
                    lineStr += fldValue;
                    if (j < rs.fieldCount)
                    {
                        lineStr += "\t";
                    }
                }
                sw.WriteLine(lineStr);
                rs.MoveNext();
            }
            sw.Flush();
            return true;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            // The writer and the stream are closed even after a failure. Both are null on the xls
            // path.
            if (sw != null)
            {
                sw.Close();
            }
            if (fs != null)
            { 
                fs.Close();
            }
        }
    }
    /// <summary>
    /// Resolves both paths and requires the target to start with the folder's full path, ignoring
    /// case. An empty folder stands for the current directory.
    /// </summary>
    private static bool _isInFolder(string folder, string path)
    {
        string baseFull = System.IO.Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." + System.IO.Path.DirectorySeparatorChar : folder);
        string full = System.IO.Path.GetFullPath(path);
        return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
    }
    #region 检查
    /// <summary>
    /// Runs the reminder for a schedule task. The query is loaded by task id. A spec with the
    /// per-user parameter goes to QrySchedule_, and otherwise the data is fetched once and the same
    /// notices are queued for every recipient. hasAutoRmd becomes 1 once an IM is queued. Returns
    /// false when the query is missing or on error.
    /// </summary>
    public bool QrySchedule(int taskId,ref int hasAutoRmd,ref cESQry qry)
    {
        try
        {
            ClearErr();
            hasAutoRmd = 0;
            qry = null;
            cESQry one = GetOneByTaskId(taskId);
            if (one==null)
            {
                return false;
            }
            qry = one;
         
            // Queries whose result depends on who runs them must be run once per recipient.
            if (hasPara(one.Spec))
            {
                return QrySchedule_(ref hasAutoRmd, one);
            }

            // mailQ is connected with the current state and then with db set to "ESSystem". Its
            // accessor is shared by the SMS and IM queues so all pushes commit together below.
            ESMailQ mailQ = new ESMailQ();
            mailQ.Connect(m_oConnState);
            CESTypeConnState cc = m_oConnState;
            cc.db = "ESSystem";
            mailQ.Connect(cc);
            IDBAccessor mailDBA = mailQ.dba;
            mailQ.JoinTrans(mailDBA);
            ESSmsQ smsQ = new ESSmsQ();
            smsQ.Connect(cc);
            smsQ.JoinTrans(mailDBA);
            ESImQ imQ = new ESImQ();
            imQ.Connect(cc);
            imQ.JoinTrans(mailDBA);
            
            string tmpVar = "";
            int totalRowCount = 0;
            // Runs without a user id, so the result is the same for every recipient.
            CLDBCommon.IESRecordset oRs = GetData(one, ref totalRowCount, ref tmpVar);
            if (m_err.HasError())
            {
               return false;
            }

            string sql, mobi, email;
            int userId;
            string usName,loginName;
            DateTime now = DateTime.Now;
            string imNotice, emailTitle, emailBody, smNotice;
            // With no rows, nothing is queued, but the queue transaction is still committed and
            // true returned.
            if (oRs.rowCount > 0)
            {
                imNotice = "";
                emailTitle = "";
                emailBody = "";
                smNotice = "";
                CreateNotice(qry, oRs, ref imNotice, ref emailTitle, ref emailBody, ref smNotice);

                CLDBCommon.cESParams col = new cESParams();
                col.SetInt(0, "stdId", one.Id);
                // Recipients are the distinct users linked to this query in ES_v_QryAclUser whose
                // AccState is below 2. The query Id is bound as a parameter.
                sql = "select distinct a.userId,a.userName,a.MobilePhone,a.Email, a.UserLogin from ES_User a,ES_v_QryAclUser b where b.stdId = ? and a.userId = b.userId and a.AccState<2";
                oRs = m_oDba.ExecQuery(sql, col);
                while (!(oRs.eof))
                {
                    mobi = oRs.get_fieldsText("MobilePhone");
                    email = oRs.get_fieldsText("Email");
                    userId = oRs.get_fieldsInt("UserId");
                    usName = oRs.get_fieldsText("UserName");
                    loginName = oRs.get_fieldsText("UserLogin");
                    // Email needs the flag and an address, and SMS needs the flag and a phone
                    // number. IM is queued whenever the flag is set.
                    if (one.RmdByMail && email != "")
                    {
                        CESType_mail mailSend = new CESType_mail();
                        mailSend.AppId = m_oConnState.loginInfo.appId;
                        mailSend.Body = emailBody;
                        mailSend.EmType=CESEnum_mailType.emQryRmd;
                        mailSend.MailTo=email;
                        mailSend.Subject = emailTitle;
                        mailSend.State = CESEnum_mailState.mailWait;
                        mailSend.CreTime = System.DateTime.Now;
                        mailQ.Push(mailSend, mailDBA);
                    }
                    if (one.RmdBySm && mobi != "")
                    {
                        CESType_SmSend smS = new CESType_SmSend();
                        smS.AppId = m_oConnState.loginInfo.appId;
                        smS.MobilePhone = mobi;
                        smS.UserId = userId;
                        smS.SmText = smNotice;
                        smS.SmType = CESEnum_SmType.smQryRmd;
                        smS.State = CESEnum_SmState.smwait;
                        smS.RelaId = one.Id.ToString();
                        smS.Pri = 1;
                        //无论取不取到员工信息都要发送个消息
                        smS.UserName = usName;
                        smS.CreTime = System.DateTime.Now;
                        smsQ.Push(smS);
                    }
                    if (one.RmdByIm)
                    {
                       
                        CESType_Im s = new CESType_Im();
                        s.AppId = m_oConnState.loginInfo.appId;
                        s.ImBody = imNotice;
                        s.TaskId = one.TaskId;
                        s.UserId = userId;
                        s.UserName = usName;
                        s.UserLogin = loginName;
                        s.CreTime = now;
                        s.SendTime = now;
                        s.SourceType = CESEnum_ImQSourceType.autoCmd;
                        s.Target = CESEnum_ImQTarget.client;
                        s.FromDisp = "system";
                        imQ.Push(s, true, false);
                        hasAutoRmd = 1;
                    }
                    oRs.MoveNext();
                }
            }
            // One commit covers every mail, SMS and IM pushed on the shared accessor.
            mailDBA.CommitTrans();
            return true;
        }
        catch (Exception e)
        {
            // Any exception resets hasAutoRmd and records the error, and the method then returns
            // false.
            hasAutoRmd = 0;
            SetErr(e);
        }
        return false;
    }
    /// <summary>
    /// Per-user variant. Recipients are read first, then for each one GetData runs with that user's
    /// id, and notices are rebuilt from that user's rows. Users whose run fails or returns no rows
    /// get nothing.
    /// </summary>
    private bool QrySchedule_(ref int hasAutoRmd, cESQry one)
    {
        try
        {
            hasAutoRmd = 0;
            CLDBCommon.cESParams col = new cESParams();
            col.SetInt(0, "StdId", one.Id);
            ESMailQ mailQ = new ESMailQ();
            mailQ.Connect(m_oConnState);
            CESTypeConnState cc = m_oConnState;
            cc.db = "ESSystem";
            mailQ.Connect(cc);
            IDBAccessor mailDBA = mailQ.dba;
            mailQ.JoinTrans(mailDBA);
            ESSmsQ smsQ = new ESSmsQ();
            smsQ.Connect(cc);
            smsQ.JoinTrans(mailDBA);
            ESImQ imQ = new ESImQ();
            imQ.Connect(cc);
            imQ.JoinTrans(mailDBA);
            // Same recipient rule as in QrySchedule: users linked to the query whose AccState is
            // below 2.
            string sql = "select distinct a.UserId,a.UserName,a.MobilePhone,a.Email";
            sql += ",a.UserLogin";
            sql += " from ES_User a,ES_v_QryAclUser b";
            sql += " where b.StdId = ? and a.UserId = b.UserId ";
            sql += " and a.AccState<2";
            CLDBCommon.IESRecordset oUsers = m_oDba.ExecQuery(sql, col);
           
            string tmpVar = "";
            int userId, totalRowCount = 0;
            string us, mobi, email,loginName;
            CLDBCommon.IESRecordset rs; 
            
            DateTime now = DateTime.Now;
            string imNotice = "";
            string emailTitle = "";
            string emailBody = "";
            string smNotice = "";
            while (!oUsers.eof)
            {
                userId = oUsers.get_fieldsInt("userId");
                us = oUsers.get_fieldsText("userName");
                mobi = oUsers.get_fieldsText("MobilePhone");
                email = oUsers.get_fieldsText("Email");
                loginName = oUsers.get_fieldsText("UserLogin");
                // The error is cleared before each user so that one user's failure does not skip
                // the users after them.
                ClearErr();
                rs = GetData(one, ref totalRowCount, ref tmpVar, 0, 1, "", "", false, "", CESEnum_OrdType.eOrderByNone, "", userId);
                // Notices are reset and rebuilt per user, because each user's rows differ.
                if (!m_err.HasError()&&!rs.eof)
                {
                    imNotice = "";
                    emailTitle = "";
                    emailBody = "";
                    smNotice = "";
                    CreateNotice(one, rs, ref imNotice, ref emailTitle, ref emailBody, ref smNotice);
                    if (one.RmdByMail && email != "")
                    {
                        GetErrMsg(54011, one.Name);
                        CESType_mail mailSend = new CESType_mail();
                        mailSend.AppId = m_oConnState.loginInfo.appId;
                        mailSend.Body = emailBody;
                        mailSend.EmType = CESEnum_mailType.emQryRmd;
                        mailSend.MailTo = email;
                        mailSend.Subject = emailTitle;
                        mailSend.State = CESEnum_mailState.mailWait;
                        mailQ.Push(mailSend, mailDBA);
                    }
                    if (one.RmdBySm && mobi != "")
                    {
                        CESType_SmSend smS = new CESType_SmSend();
                        smS.AppId = m_oConnState.loginInfo.appId;
                        smS.MobilePhone = mobi;
                        smS.UserId = userId;
                        smS.SmText = smNotice;
                        smS.SmType = CESEnum_SmType.smQryRmd;
                        smS.State = CESEnum_SmState.smwait;
                        smS.RelaId = one.Id.ToString();
                        smS.Pri = 1;
                        //无论取不取到员工信息都要发送个消息
                        smS.UserName = us;
                        smS.CreTime = System.DateTime.Now;
                        smsQ.Push(smS);
                    }
                    if (one.RmdByIm)
                    {
                       
                        CESType_Im s = new CESType_Im();
                        s.AppId = m_oConnState.loginInfo.appId;
                        s.ImBody = imNotice;
                        s.TaskId = one.TaskId;
                        s.UserId = userId;
                        s.UserName = us;
                        s.UserLogin = loginName;
                        s.CreTime = now;
                        s.SendTime = now;
                        s.SourceType = CESEnum_ImQSourceType.autoCmd;
                        s.Target = CESEnum_ImQTarget.client;
                        s.FromDisp = "system";
                        imQ.Push(s, true, false);
                        hasAutoRmd = 1;
                    }
                }
                oUsers.MoveNext();
            }
            // All queued messages commit together at the end. An exception before this returns
            // false with the error set on m_err.
            mailDBA.CommitTrans();
            return true;
        }
        catch (Exception e)
        {
            m_err.SetError(e);
            return false;
        }
    }
    /// <summary>
    /// 判断表达式中是否有%_....,有时需要用本人信息，部门信息等给所有用户发消息，
    /// </summary>
    /// <param name="qryStru"></param>
    /// <returns></returns>
    internal static bool hasPara(string qryStru)
    {
        // Looks anywhere under the spec's root for a param element whose paramsymbol is '5'. An
        // empty or malformed spec gives false.
        try
        {
            System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
            // With a null XmlResolver, no external resources are resolved while the spec is
            // parsed.
            xmlDoc.XmlResolver = null;
            xmlDoc.LoadXml(qryStru);
            System.Xml.XmlElement xmlElem = xmlDoc.DocumentElement;
            System.Xml.XmlNode node = xmlElem.SelectSingleNode(".//param[@paramsymbol='" + 5 + "']");
            return node != null;
        }
        catch (Exception) { }
        return false;
    }

    /// <summary>
    /// Fills a notice only for the enabled channels. With no rows or with AutoRmd off, the outputs
    /// stay as the caller passed them.
    /// </summary>
    protected void CreateNotice(cESQry qry, CLDBCommon.IESRecordset oRs, 
        ref string imNotice, ref string emailTitle,
        ref string emailBody, ref string smNotice)
    {
        if (oRs.eof)
            return;
        if (!qry.AutoRmd)
            return;
        if (qry.RmdByIm)
        {
            CreateImNotice(qry, oRs, ref imNotice);
        }
        if (qry.RmdByMail)
        {
            CreateEmailNotice(qry, oRs, ref emailTitle, ref emailBody);
        }
        if (qry.RmdBySm)
        {
            CreateSmNotice(qry, oRs, ref smNotice);
        }
        
    }

    /// <summary>
    /// Uses ImSpec, or the default news text when it is empty, then fills in the name, the row
    /// count, per-field values and the detail table, and rewinds the recordset.
    /// </summary>
    private void CreateImNotice(cESQry qry, CLDBCommon.IESRecordset oRs,
        ref string notice)
    {
        string type = "";
        notice = qry.ImSpec;
        if (string.IsNullOrEmpty(notice))
        {
            qry.DefaultNotice(CESEnum_RmdNoticeType.news, ref type, ref notice);
        }
        _Replace_qryName_rowCount_(qry.Name, (int)oRs.rowCount, ref notice);
        _Replace_3_digOfFlds_(qry.Flds, oRs, ref notice);
        _replace_qryDataDetail__(qry.Flds, oRs, ref notice);
        oRs.MoveFirst();

    }
    /// <summary>
    /// If either the title or the body is empty, both are replaced by the defaults. The detail
    /// table is filled into the body only.
    /// </summary>
    private void CreateEmailNotice(cESQry qry, CLDBCommon.IESRecordset oRs,
        
        ref string title,ref string body)
    {
        title = qry.EmailTitle;
        body = qry.EmailBody;
        if (string.IsNullOrEmpty(title)||string.IsNullOrEmpty(body))
        {
            qry.DefaultNotice(CESEnum_RmdNoticeType.email, ref title,ref body);
        }
        _Replace_qryName_rowCount_(qry.Name, (int)oRs.rowCount, ref title);
        _Replace_3_digOfFlds_(qry.Flds, oRs, ref title);
        _Replace_qryName_rowCount_(qry.Name, (int)oRs.rowCount, ref body);
        _Replace_3_digOfFlds_(qry.Flds, oRs, ref body);
        _replace_qryDataDetail__(qry.Flds, oRs, ref body);
        oRs.MoveFirst();
    }
    /// <summary>
    /// Same as the IM notice, but without the detail table.
    /// </summary>
    private void CreateSmNotice(cESQry qry, CLDBCommon.IESRecordset oRs,
        ref string notice)
    {
        string type = "";
        notice = qry.SmSpec;
        if (string.IsNullOrEmpty(notice))
        {
            qry.DefaultNotice(CESEnum_RmdNoticeType.sms, ref type, ref notice);
        }
        _Replace_qryName_rowCount_(qry.Name, (int)oRs.rowCount, ref notice);
        _Replace_3_digOfFlds_(qry.Flds, oRs, ref notice);
        oRs.MoveFirst();

    }

    /// <summary>
    /// Replaces every occurrence of the name and row-count variables, written in angle brackets.
    /// </summary>
    private void _Replace_qryName_rowCount_(string qryName,int rowCount, ref string notice)
    {
        notice = notice.Replace("<" + RulePubFunc.cst_SysVar_tmpName + ">", qryName);
        notice = notice.Replace("<" + RulePubFunc.cst_SysVar_QryRowCnt + ">", rowCount.ToString());
    }
    /// <summary>
    /// Fills tokens like &lt;Q.F12&gt;. Every "&lt;…&gt;" with a dot is collected, the field id is
    /// read from the second part after its first character (12 here), and the values of all rows
    /// are joined with commas. Example: rows "A" and "B" give "A,B". Tokens for hidden fields stay
    /// in the text.
    /// </summary>
    private void _Replace_3_digOfFlds_(cESQryFlds flds, CLDBCommon.IESRecordset oRs, ref string notice)
    {
        List<string> parsedStr = new List<string>();
        int tmp1;
        string tmpStr = notice, tmpStr1;
        int pos;
        // Each scan continues after the last ">", so tokens are collected left to right.
        int rPos = tmpStr.IndexOf('<');
        while (rPos >= 0)
        {
            pos = tmpStr.IndexOf('>', rPos + 1);
            if (pos < 0)
                break;
            tmpStr1 = tmpStr.Substring(rPos + 1, pos - rPos - 1);
            tmp1 = tmpStr1.IndexOf('.');
            if (tmp1 > -1)
            {
                parsedStr.Add(tmpStr1);
            }
            tmpStr = tmpStr.Substring(pos + 1);
            rPos = tmpStr.IndexOf('<');
        }
        // A notice without dotted tokens is returned untouched, and the recordset is not read.
        if (parsedStr.Count == 0)
        {
            return;
        }
        Dictionary<string, string> dict = new Dictionary<string, string>();
        int fldSeq;
        cESQryFld fld;
        CESEnum_SpecialBaseType specBaseType;
        while (!oRs.eof)
        {
            for (int i=0;i< parsedStr.Count; i++)
            {
                
                string str = parsedStr[i];
                // A token whose second part is not a letter followed by digits makes int.Parse
                // throw.
                fldSeq = int.Parse(str.Split('.')[1].Substring(1));
                fld = flds.ItemById(fldSeq);
                if (!fld.Hidden)
                {
                    // The value is read by alias when set, otherwise by field name, with null as
                    // the fallback.
                    object value = oRs.get_fields(
                        string.IsNullOrEmpty(fld.Alias) ? fld.FldName : fld.Alias, null);
                    if (fld.BaseType == CESEnum_BaseType.esBaseTypeDate && value != null)
                    {
                        string ss = value.ToString();
                        specBaseType = fld.SpecialBaseType;
                        DateTime tempDat;
                        //为兼容老数据，特殊处理
                        if (specBaseType == CESEnum_SpecialBaseType.dateortime)
                        {
                            // For values that can be a date or a time: a value on the fixed base
                            // date is a time, and a value at exactly midnight is a date.
                            if (DateTime.TryParse(ss, out tempDat))
                            {
                                if (tempDat.Date == new DateTime(1900, 1, 1).Date)
                                    specBaseType = CESEnum_SpecialBaseType.time;
                                else if (tempDat.Hour == 0 && tempDat.Minute == 0 && tempDat.Second == 0)
                                    specBaseType = CESEnum_SpecialBaseType.date;
                            }
                        }
                        // A date keeps the text before the first space, and a time keeps the text
                        // after it.
                        if (specBaseType == CESEnum_SpecialBaseType.date)
                        {
                            value = ss.Substring(0, ss.IndexOf(" "));
                        }
                        else if (specBaseType == CESEnum_SpecialBaseType.time)
                        {
                            value = ss.Substring(ss.IndexOf(" ") + 1);
                        }
                    }
                    if (value == null)
                        value = "";
                    // The first row's value starts the entry, and later rows are appended with
                    // ",".
                    if (!dict.ContainsKey(parsedStr[i]))
                        dict.Add(parsedStr[i], value.ToString());
                    else
                        dict[parsedStr[i]] = dict[parsedStr[i]] + "," + value.ToString();
                }
            }
            oRs.MoveNext();
        }
        foreach (string str in dict.Keys)
            notice = notice.Replace("<" + str + ">", dict[str]);
        oRs.MoveFirst();
    }
    /// <summary>
    /// Builds a plain-text table of all rows when the notice holds the detail variable. Hidden
    /// field columns and the "_rcid" column are left out.
    /// </summary>
    private void _replace_qryDataDetail__(cESQryFlds flds, CLDBCommon.IESRecordset oRs, ref string notice)
    {
        if (!notice.Contains(RulePubFunc.cst_SysVar_QryDataDetail))
            return;
        String fldsToNotice = "";
        foreach (cESQryFld fld in flds)
        {
            if (fld.Hidden)
            {
                Pubfunc.f_appItemToList(fld.FldName, ref fldsToNotice, ",");
            }
        }
        // Column widths are counted in UTF-16 bytes, two per character. The first pass takes the
        // header and every value and keeps the largest.
        int[] tabsL = new int[oRs.fieldCount];
        // i = -1 stands for the header line, so that pass reads names without moving the
        // recordset.
        for (int i = -1; i < oRs.rowCount; i++)
        {
            for (int j = 0; j < oRs.fieldCount; j++)
            {
                if (oRs.get_fieldName(j).ToLower() == "_rcid" ||
                    Pubfunc.f_itemExists(oRs.get_fieldName(j), fldsToNotice, ","))
                {
                    continue;
                }

                if (i == -1)
                {
                    tabsL[j] = System.Text.Encoding.Unicode.GetByteCount(oRs.get_fieldName(j));
                }
                else if (System.Text.Encoding.Unicode.GetByteCount(oRs.get_fields(j, "").ToString()) > tabsL[j])
                {
                    tabsL[j] = System.Text.Encoding.Unicode.GetByteCount(oRs.get_fields(j, "").ToString());
                }
            }
            if (i > -1)
                oRs.MoveNext();
        }
        oRs.MoveFirst();
        string detail = "";
        string tmpStr;
        for (int i = -1; i < oRs.rowCount; i++)
        {
            for (int j = 0; j < oRs.fieldCount; j++)
            {
                tmpStr = oRs.get_fieldName(j);
                if (tmpStr.ToLower() == "_rcid" ||
                    Pubfunc.f_itemExists(tmpStr, fldsToNotice, ","))
                {
                    continue;
                }
                // PadRight counts characters, so a column whose widest text is 5 characters is
                // padded to 10 characters.
                tmpStr = (i == -1 ? tmpStr : oRs.get_fields(j, "").ToString()).PadRight(tabsL[j]);
                //用制表页对齐
                detail = detail + tmpStr + "\t";
            }
            detail = detail + "\n";
            if (i > -1)
                oRs.MoveNext();
        }
        // The recordset is rewound so the next notice builder starts at the first row.
        notice = notice.Replace("<" + RulePubFunc.cst_SysVar_QryDataDetail + ">", detail);
        oRs.MoveFirst();
    }
    /// <summary>
    /// For the comma-separated field ids, reloads the fields with the fixed LinkType value and
    /// their link rows, rebuilds each LinkOpSpec and its references, and writes LinkOpSpec and
    /// OpCond in one transaction. With from and to names set, each OpCond gets the query name
    /// replaced. There is no catch, so errors reach the caller after EndTrans.
    /// </summary>
    internal void UpdateLinkSpec(string fldIds, string fromQryName = "", string toQryName = "")
    {
        bool b = false;
        try
        {
            // Passing either name counts as a copy.
            bool isCopy = !string.IsNullOrEmpty(fromQryName) || !string.IsNullOrEmpty(toQryName);
            ClearValuesAndFilter();
            BOTable subTable = SubTable("ES_StdFld");
            subTable.SetFilter("LinkType", 3);
            string[] fldIdsz = fldIds.Split(',');
            // Example: "4,9" gives FldId in (4, 9). A non-numeric id makes int.Parse throw.
            subTable.SetFilter("FldId", int.Parse(fldIdsz[0]), "in");
            for (int i = 1; i < fldIdsz.Length; i++)
            {
                subTable.AddValue2Filter("FldId", int.Parse(fldIdsz[i]));
            }
            if (!subTable.GetList(false, "FldId,FldName,StdId,DtId"))
            {
                ThrowError(ErrInfo);
            }
            // Returns before any transaction begins when no field matches.
            if (subTable.RecordNum == 0)
            {
                return;
            }
            // A separate data-reference repository joins this accessor, so its writes are part of
            // the transaction.
            ESDataRef r = new ESDataRef();
            r.JoinTrans(m_oDba);
            int fldId=0, stdId=0, dtId=0;
            BOTable subQryFldLink = SubTable("ES_QryFldLink");
            subQryFldLink.SetFilter("FldId", int.Parse(fldIdsz[0]), "in");
            for (int i = 1; i < fldIdsz.Length; i++)
            {
                subQryFldLink.AddValue2Filter("FldId", int.Parse(fldIdsz[i]));
            }
            if (!subQryFldLink.GetList(false))
            {
                ThrowError(subTable.ErrInfo);
            }
            cESQryFld qryFld = null;
            cQryFldLinks qryFldLinksNew = null;
            string oldQryFldName="", qryFldLinkSpec="";
            string opCond = "";
            ESType_RuleRelation rr = new ESType_RuleRelation();
            BeginTrans(ref b);
            for (int i = 0; i < subTable.RecordNum; i++)
            {
                fldId = subTable.GetFldValue<int>("FldId", i);
                stdId = subTable.GetFldValue<int>("StdId", i);
                oldQryFldName = subTable.GetFldValue<string>("FldName", i);
                dtId = subTable.GetFldValue<int>("DtId", i);
                
                qryFld = new cESQryFld();
                qryFld.FldId = fldId;
                qryFld.FldName = oldQryFldName;
                qryFld.StdId = stdId;
                qryFld.DtId = dtId;
                // Every field gets a fresh link collection, filled only from its own link rows.
                // StdId is set before _AddFldLink compares it.
                qryFldLinksNew = new cQryFldLinks();
                qryFld.FldLinks = qryFldLinksNew;
                for (int j=0;j< subQryFldLink.RecordNum; j++)
                {
                    if(subQryFldLink.GetFldValue<int>("FldId", j)==fldId)
                    {
                        opCond = subQryFldLink.GetFldText("OpCond",j);
                        _AddFldLink(ref qryFld,j);
                        if (isCopy)
                        {
                            opCond = RulePubFunc.ReplaceNameInExpr(opCond,fromQryName,toQryName);
                            // The rewritten OpCond is stored back in buffer row j and written by
                            // the second Update2DB.
                            subQryFldLink.SetFldValue("OpCond", opCond,j);
                        }
                    }
                   
                }
                // The link spec is rebuilt with the same from and to names, and rr receives the
                // references for SetDataRef.
                qryFldLinkSpec= qryFldLinksNew.GetLinkRtSpec(m_oConnState,  qryFld, ref rr,fromQryName,toQryName);
               
                if (!r.SetDataRef(Enum_DataRef_RefType.eRefInOpCond,
                fldId.ToString(),
                rr.RelaRtts,
                rr.RelaRtfs,
                rr.RelaDataTables,
                rr.RelaDataFields, ""))
                {
                    ThrowError(r.ErrInfo);
                }
                subTable.SetFldValue("LinkOpSpec", qryFldLinkSpec, i);
            }
            if(!subTable.Update2DB(-1,"","LinkOpSpec"))
            {
                ThrowError(subTable.ErrInfo);
            }
            if (!subQryFldLink.Update2DB(-1, "", "OpCond"))
            {
                ThrowError(subQryFldLink.ErrInfo);
            }
            CommitTrans(ref b);
            
        }

        
        finally
        {
            EndTrans(b);

        }
    }
    //将qry的权限复制到theQry.Acl中
    public bool GetAcl(ref cESQry x, string fromQryName)
    {
        // Finds the source query's main row by type and name and loads its ACL tables. When no row
        // is found, x.Acl is left as it was and true is returned.
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", 2);
        MainTable.SetFilter("ObjName", fromQryName);
        if (!GetOne(true, "ES_Acl,ES_AclDept", "", true, false))
            return false;
        if (MainTable.RecordNum == 0)
        {
            return true;
        }
        int objId = MainTable.GetFldValue<int>("ObjId", 0);
        // The target's entries are cleared before the source's ACL is loaded into it.
        x.Acl.Clear();
        cBO bo = (cBO)x;
        _GetBO_Acl(ref bo, objId);
        return true;
    }
    /// <summary>
    /// Copies another query's ACL into theQry in memory only. Nothing is saved here.
    /// </summary>
    public bool CopyAuth(string fromQryName, ref cESQry theQry)
    {
        // Copying a query onto itself changes nothing.
        if (fromQryName == theQry.Name)
            return true;
        if (!GetAcl(ref theQry, fromQryName))
        {
            return false;
        }

        //高级权限部分，复制不合适，先清空
        cBOAci a = null;
        // Each entry gets AuthId 0 so it is stored as a new entry. A byData read scope is widened
        // to All, because the data-based settings are cleared with it.
        for (int i = 0; i < theQry.Acl.Count; i++)
        {
            a = theQry.Acl.Item(i);
            a.AuthId = 0;
            a.AdvUpd.FillFlds = "";
            a.AdvUpd.HiddenFlds = "";
            a.AdvRead.ByFlds = "";
            a.AdvRead.ExpDesc = "";
            a.AdvRead.ExpSpec = "";
            a.AdvRead.ExpDts = "";
            a.AdvRead.ExpJoinCond = "";
            if (a.AdvRead.ReadScope == CESEnum_TmpReadScope.byData)
            {
                a.AdvRead.ReadScope = CESEnum_TmpReadScope.All;
            }
        }
        return true;
    }
    /// <summary>
    /// Copies theQry's ACL to every query named in the comma-separated toQryNames. Each target's
    /// ACL rows are filled into the buffers first, then both ACL tables are written in one
    /// transaction. Names that match no query are skipped.
    /// </summary>
    public bool CopyAuth(ref cESQry theQry, string toQryNames)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", 2);
        // The names are matched as a comma-separated IN list on ObjName, restricted to the query
        // object type.
        MainTable.SetFilterIn("ObjName", toQryNames,false,',');
        if (!MainTable.GetList(false,"ObjId"))
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }

        int toId = 0;
        // _SetBO_CopyAcl is called once per target, filling the ES_Acl and ES_AclDept buffers for
        // that target's ObjId.
        for (int p=0;p< MainTable.RecordNum; p++)
        {
            toId = MainTable.GetFldValue<int>("ObjId", p);
            _SetBO_CopyAcl(theQry.Acl, toId);
        }
        bool b = false;
        try
        {
            // Both ACL tables are written inside one transaction, and a false from either ends it
            // through EndTrans.
            BeginTrans(ref b);
            if (!UpdateSubTable("ES_Acl"))
                return false;
            if (!UpdateSubTable("ES_AclDept"))
                return false;
            return CommitTrans(ref b);
        }
        catch (Exception e)
        {
            SetErr("Error in ESQry.CopyAuth: " + e.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    /// <summary>
    /// Looks up the query's ObjId by StdId, then writes ClassId to both the ES_StdQry row and the
    /// main row in one transaction. Returns false when the lookup or an update fails.
    /// </summary>
    public bool UpdateClassId(int id, int classId)
    {
        ClearValuesAndFilter();
        BOTable subTable = SubTable("ES_StdQry");
        subTable.SetFilter("StdId", id);
        if (!subTable.GetOne("ObjId"))
        {
            SetErr(subTable.ErrInfo);
            return false;
        }
        // The ObjId read here is needed to target the main row, which is keyed by ObjId.
        int objId = subTable.GetFldValue<int>("ObjId", 0);
        subTable.ClearValuesAndFilter();
        // Each key is given as both the current and the original value, and only ClassId is listed
        // for update.
        subTable.SetFldValue("StdId", id, id, 0);
        subTable.SetFldValue("ClassId", classId, 0);
        MainTable.SetFldValue("ObjId", objId,objId, 0);
        MainTable.SetFldValue("ClassId", classId, 0);
        bool b = false;
        try
        {
            BeginTrans(ref b);
            if (!subTable.Update2DB(-1, "", "ClassId"))
                return false;
            if (!MainTable.Update2DB(-1, "", "ClassId"))
                return false;
            return CommitTrans(ref b);
        }
        catch (Exception e)
        {
            SetErr("Error in ESQry.UpdateClassId: " + e.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    #endregion
}
