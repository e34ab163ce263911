/*
 * Manages numbering rules and issues serial numbers from them. A rule is a main row in ES_FillStd
 * with one ES_IdRule row and ordered ES_IdPart rows, and is read through ES_v_AutoId. To issue
 * numbers, the class first resolves the system variables, either from the in-memory dictionary or
 * from the database. When the rule allows reuse, it then reserves recycled numbers from the free
 * table ES_IdDel. It gets the rest from the stored procedure ES_p_AutoIdNum and records every
 * issued number in ES_IdUsed within one transaction. Issued numbers then move between state 1
 * (reserved), 2 (used), 3 (taken out) and the free table through MarkUsed, FreeOrdered, FreeUsed_
 * and ReSetIdState. Sub-table objects, their filters and the cached rule in _StdAutoIdInfo are
 * instance state that carries over between calls, so calls reset values or filters before reusing
 * a table.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using CLDBCommon;
using System.Linq;

/// <summary>
/// ESStdAutoIdRepo 编号生成规则管理
/// </summary>
public class ESStdAutoIdRepo : BOSet
{
    private const int getIdMax = 1500;
    /// <summary>
    /// When not null, NewId copies these values into _SysVar instead of querying the database. It
    /// must hold every key that sysVarDict2XmlNode reads, with the types that method casts to.
    /// </summary>
    private Dictionary<string, object> _SysVarDict;
    /// <summary>
    /// Loaded on first use by getSubStribedId. If the lookup returns null the field stays null, and
    /// the next call tries again.
    /// </summary>
    private ESSyncSetting m_tmESSyncSetting;

    /// <summary>
    /// 内存中的系统变量，设置后生成流水号时不再从数据库读取
    /// </summary>
    public Dictionary<string, object> SysUserInfoByName
    {
        get { return _SysVarDict; }
        set { _SysVarDict = value; }
    }

    /// <summary>
    /// Declares the schema this repository reads and writes. ES_IdRule and ES_IdPart use
    /// Enum_SaveAction.add_upd, so they are saved together with the main row. ES_IdRec, ES_IdDel
    /// and ES_IdUsed use Enum_SaveAction.none and are written by the explicit statements in this
    /// class. Each sub-table is tied to the main row by StdId with cascade delete.
    /// </summary>
    protected override void Init_()
    {
        // The view named here supplies the rule columns Pattern, Sample, ReUse and GenAtSave.
        // These are declared on the main table further down, and getBO_ reads them from it.
        SetMainTable("ES_FillStd", "ES_v_AutoId", "", "", "", "");
        AddFldInMain("StdId", ESDataTypes.otInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInMain("StdName", ESDataTypes.otString, GetDisplayName(Enum_DispName.ES_FillStd_StdName), "", 100);
        AddFldInMain("StdType", ESDataTypes.otInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("CreUId", ESDataTypes.otInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("CreUName", ESDataTypes.otString, GetDisplayName(Enum_DispName.ES_FillStd_CreUName), "", 50);
        AddFldInMain("CreTime", ESDataTypes.otDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("UpdUId", ESDataTypes.otInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("UpdUName", ESDataTypes.otString, GetDisplayName(Enum_DispName.ES_FillStd_UpdUName), "", 50);
        AddFldInMain("UpdTime", ESDataTypes.otDateTime, GetDisplayName(Enum_DispName.ES_FillStd_UpdTime), "", 0);
        AddFldInMain("OtherCanUpd", ESDataTypes.otInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("ClassId", ESDataTypes.otInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("Path", ESDataTypes.otString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("ClassFullName", ESDataTypes.otString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("Pattern", ESDataTypes.otString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("Sample", ESDataTypes.otString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("ReUse", ESDataTypes.otInt, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("GenAtSave", ESDataTypes.otInt, "", "", 0, false, CESEnum_SysId.none, true);
        // StdName and StdType together form the alternate key, so a name can be used only once per
        // rule type. CheckUnique tests this key on row 0.
        MainTable.AddAk("StdName,StdType");

        // One rule row per StdId, holding the pattern text, sample, reuse mode and GenAtSave flag.
        this.AddSubTable("ES_IdRule", "", "", "", false, Enum_SaveAction.add_upd, Enum_RelaType.One2One);
        this.AddFldInSub("ES_IdRule", "StdId", ESDataTypes.otInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        this.AddFldInSub("ES_IdRule", "Pattern", ESDataTypes.otString, this.GetDisplayName(Enum_DispName.ES_IdRule_Pattern), "", 200);
        this.AddFldInSub("ES_IdRule", "Sample", ESDataTypes.otString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        this.AddFldInSub("ES_IdRule", "ReUse", ESDataTypes.otInt, this.GetDisplayName(Enum_DispName.ES_IdRule_ReUse));
        this.AddFldInSub("ES_IdRule", "GenAtSave", ESDataTypes.otInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInSub("ES_IdRule", "UpdTime", ESDataTypes.otDateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFk("ES_IdRule", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);

        // One row per part of the number. setBO_ fills No with the part's position in the rule's
        // part list.
        this.AddSubTable("ES_IdPart", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many, "", "No");
        this.AddFldInSub("ES_IdPart", "PartId", ESDataTypes.otInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        this.AddFldInSub("ES_IdPart", "StdId", ESDataTypes.otInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        this.AddFldInSub("ES_IdPart", "No", ESDataTypes.otInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInSub("ES_IdPart", "PartType", ESDataTypes.otInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInSub("ES_IdPart", "SysVar", ESDataTypes.otInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInSub("ES_IdPart", "YmdStyle", ESDataTypes.otInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInSub("ES_IdPart", "FixText", ESDataTypes.otString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        this.AddFldInSub("ES_IdPart", "NumLen", ESDataTypes.otInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInSub("ES_IdPart", "UpdTime", ESDataTypes.otDateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFk("ES_IdPart", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);

        // Counter table: one row per StdId and Prefix, with MaxNum holding the highest counter
        // issued for that prefix.
        this.AddSubTable("ES_IdRec", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many);
        this.AddFldInSub("ES_IdRec", "StdId", ESDataTypes.otInt, "", "", 0, true);
        this.AddFldInSub("ES_IdRec", "Prefix", ESDataTypes.otString, "", "", 200, true);
        this.AddFldInSub("ES_IdRec", "MaxNum", ESDataTypes.otInt);
        this.AddFldInSub("ES_IdRec", "GenDate", ESDataTypes.otDateTime);
        this.AddFk("ES_IdRec", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);

        // Free pool of recycled numbers. An empty RcId marks a free number, and a non-empty RcId
        // marks one reserved for that record while NewId is running.
        this.AddSubTable("ES_IdDel", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many);
        this.AddFldInSub("ES_IdDel", "StdId", ESDataTypes.otInt, "", "", 0, true);
        this.AddFldInSub("ES_IdDel", "TheId", ESDataTypes.otString, "", "", 200, true);
        this.AddFldInSub("ES_IdDel", "Prefix", ESDataTypes.otString, "", "", 200);
        this.AddFldInSub("ES_IdDel", "Prefix_1", ESDataTypes.otString, "", "", 200);
        this.AddFldInSub("ES_IdDel", "Ymd", ESDataTypes.otDateTime);
        this.AddFldInSub("ES_IdDel", "Yy", ESDataTypes.otInt);
        this.AddFldInSub("ES_IdDel", "Mm", ESDataTypes.otInt);
        this.AddFldInSub("ES_IdDel", "Dd", ESDataTypes.otInt);
        this.AddFldInSub("ES_IdDel", "RcId", ESDataTypes.otString, "", "", 20);
        this.AddFk("ES_IdDel", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);

        // Numbers that have been issued. State is 1 when reserved by NewId, 2 when marked used,
        // and 3 after ReSetIdState has taken it out.
        this.AddSubTable("ES_IdUsed", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many);
        this.AddFldInSub("ES_IdUsed", "TheId", ESDataTypes.otString, "", "", 200, true);
        this.AddFldInSub("ES_IdUsed", "StdId", ESDataTypes.otInt, "", "", 0, true);
        this.AddFldInSub("ES_IdUsed", "SesId", ESDataTypes.otString, "", "", 20);
        this.AddFldInSub("ES_IdUsed", "RcId", ESDataTypes.otString, "", "", 20);
        this.AddFldInSub("ES_IdUsed", "WiId", ESDataTypes.otString, "", "", 20);
        this.AddFldInSub("ES_IdUsed", "State", ESDataTypes.otInt, "", "", 0);
        this.AddFldInSub("ES_IdUsed", "Prefix", ESDataTypes.otString, "", "", 200);
        this.AddFldInSub("ES_IdUsed", "Prefix_1", ESDataTypes.otString, "", "", 200);
        this.AddFldInSub("ES_IdUsed", "Ymd", ESDataTypes.otDateTime);
        this.AddFldInSub("ES_IdUsed", "Yy", ESDataTypes.otInt);
        this.AddFldInSub("ES_IdUsed", "Mm", ESDataTypes.otInt);
        this.AddFldInSub("ES_IdUsed", "Dd", ESDataTypes.otInt);
        this.AddFk("ES_IdUsed", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);

        // These cascades remove the rule's rows in ES_RTF_STD and ES_RTF_IDBIND when the rule is
        // deleted.
        this.AddFk("ES_RTF_STD", "StdId", "StdId", Enum_DelAction.cascade);
        this.AddFk("ES_RTF_IDBIND", "StdId", "StdId", Enum_DelAction.cascade);
    }

    /// <summary>
    /// Left empty: reads go through the private getBO_, which takes a row index and returns a typed
    /// rule.
    /// </summary>
    protected override void GetBO_()
    {
    }

    /// <summary>
    /// Builds a rule object from main-table row `row`; with refOnly set it returns before reading
    /// the parts. When the main table holds exactly one record, every loaded ES_IdPart row belongs
    /// to it and all are read in order. Otherwise LocateInSubTable returns the part rows of `row`
    /// as a comma-separated list of indexes, for example "3,4" for rows 3 and 4. An empty result
    /// leaves the rule with no parts.
    /// </summary>
    private ESStdAutoId getBO_(int row = 0, bool refOnly = false)
    {
        ESStdAutoId o = new ESStdAutoId();
        o.ExistsInDB = true;
        o.Id = MainTable.GetFldValue<int>("StdId", row);
        // Id_0 and Name_0 keep the loaded values as originals; setBO_ passes them alongside the
        // current values when writing the key fields.
        o.Id_0 = o.Id;
        o.Name = MainTable.GetFldValue<string>("StdName", row);
        o.Name_0 = o.Name;
        o.CreUid = MainTable.GetFldValue<int>("CreUId", row);
        o.CreUName = MainTable.GetFldValue<string>("CreUName", row);
        o.CreTime = MainTable.GetFldValue<DateTime>("CreTime", row);
        o.UpdUid = MainTable.GetFldValue<int>("UpdUId", row);
        o.UpdUName = MainTable.GetFldValue<string>("UpdUName", row);
        o.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", row);
        // OtherCanUpd is stored as an int; only the value 1 means true.
        o.OtherCanUpd = MainTable.GetFldValue<int>("OtherCanUpd", row) == 1;
        o.ClassId = MainTable.GetFldValue<int>("ClassId", row);
        o.ClassFullName = MainTable.GetFldValue<string>("ClassFullName", row);
        o.Pattern = MainTable.GetFldValue<string>("Pattern", row);
        o.Sample = MainTable.GetFldValue<string>("Sample", row);
        o.Reuse = (CESEnum_IdReuse)MainTable.GetFldValue<int>("ReUse", row);
        o.GenAtSave = MainTable.GetFldValue<int>("GenAtSave", row) == 1;
        
        if (refOnly)  
        {
            return o;
        }

        BOTable tbl = SubTable("ES_IdPart");
        CESType_IdPart part;
        if (MainTable.RecordNum == 1)
        {
            for (int i = 0; i < tbl.RecordNum; i++)
            {
                //流水号规则组成部分
                part = new CESType_IdPart();
                part.PartId = tbl.GetFldValue<int>("PartId", i);
                part.PartType = (CESEnum_IdPartType)tbl.GetFldValue<int>("PartType", i);
                part.SysVar = (CESEnum_IdSysVar)tbl.GetFldValue<int>("SysVar", i);
                part.YmdStyle = (CESEnum_YmdStyle)tbl.GetFldValue<int>("YmdStyle", i);
                part.FixText = tbl.GetFldValue<string>("FixText", i);
                part.NumLen = tbl.GetFldValue<int>("NumLen", i);
                o.AddPart(part);
            }
        }
        else
        {
            // Taken when several rules are loaded at once, as in GetList and GetAll, so only the
            // rows linked to `row` are read.
            string rec = LocateInSubTable("ES_IdPart", row);
            if (rec != "")
            {
                string[] recs = rec.Split(',');
                int i = 0;
                for (int j = 0; j < recs.Length; j++)
                {
                    i = int.Parse(recs[j]);
                    //流水号规则组成部分
                    part = new CESType_IdPart();
                    part.PartId = tbl.GetFldValue<int>("PartId", i);
                    part.PartType = (CESEnum_IdPartType)tbl.GetFldValue<int>("PartType", i);
                    part.SysVar = (CESEnum_IdSysVar)tbl.GetFldValue<int>("SysVar", i);
                    part.YmdStyle = (CESEnum_YmdStyle)tbl.GetFldValue<int>("YmdStyle", i);
                    part.FixText = tbl.GetFldValue<string>("FixText", i);
                    part.NumLen = tbl.GetFldValue<int>("NumLen", i);
                    o.AddPart(part);
                }
            }
        }
        return o;
    }

    /// <summary>
    /// The argument is used as a row index into the loaded ES_IdRec table, not as a rule id;
    /// ImportData calls this once per loaded row.
    /// </summary>
    private CESType_IdRec getIdRec(int idStd)
    {
        BOTable tbl = this.SubTable("ES_IdRec");
        CESType_IdRec rec = new CESType_IdRec();
        rec.StdId = tbl.GetFldValue<int>("StdId", idStd);
        rec.Prefix = tbl.GetFldValue<string>("Prefix", idStd);
        rec.MaxNum = tbl.GetFldValue<int>("MaxNum", idStd);
        rec.GenDate = tbl.GetFldValue<DateTime>("GenDate", idStd);
        return rec;
    }
    /// <summary>
    /// Keeps only rows whose StdId equals x.Id, because GetAll loads counter rows for several rules
    /// into one table. x.IdRecs is replaced, never appended to.
    /// </summary>
    private void getIdRecs(ref ESStdAutoId x)
    {
        BOTable tbl = this.SubTable("ES_IdRec");
        x.IdRecs = new List<CESType_IdRec>();
        for (int i = 0; i < tbl.RecordNum; i++)
        {
            if (tbl.GetFldValue<int>("StdId", i) == x.Id)
            {
                CESType_IdRec rec = new CESType_IdRec();
                rec.StdId = tbl.GetFldValue<int>("StdId", i);
                rec.Prefix = tbl.GetFldValue<string>("Prefix", i);
                rec.MaxNum = tbl.GetFldValue<int>("MaxNum", i);
                rec.GenDate = tbl.GetFldValue<DateTime>("GenDate", i);
                x.IdRecs.Add(rec);
            }
        }
    }
       
    /// <summary>
    /// Works like getIdRecs, but for ES_IdUsed rows, and replaces x.UsedIds.
    /// </summary>
    private void getIdUseds(ref ESStdAutoId x)
    {
        BOTable tbl = this.SubTable("ES_IdUsed");
        x.UsedIds = new List<CESType_IdUsed>();
        for (int i = 0; i < tbl.RecordNum; i++)
        {
            if (tbl.GetFldValue<int>("StdId", i) == x.Id)
            {
                CESType_IdUsed rec = new CESType_IdUsed();
                rec.TheId = tbl.GetFldValue<string>("TheId", i);
                rec.StdId = tbl.GetFldValue<int>("StdId", i);
                rec.SesId = tbl.GetFldValue<string>("SesId", i);
                rec.RcId = tbl.GetFldValue<string>("RcId", i);
                rec.WiId = tbl.GetFldValue<string>("WiId", i);
                rec.State = tbl.GetFldValue<int>("State", i);
                rec.Prefix_1 = tbl.GetFldValue<string>("Prefix_1", i);
                rec.Ymd = tbl.GetFldValue<DateTime>("Ymd", i);
                rec.Yy = tbl.GetFldValue<int>("Yy", i);
                rec.Mm = tbl.GetFldValue<int>("Mm", i);
                rec.Dd = tbl.GetFldValue<int>("Dd", i);
                rec.Prefix = tbl.GetFldValue<string>("Prefix", i);
                x.UsedIds.Add(rec);
            }
        }
    }

    protected override void SetBO_() 
    {
    }

    /// <summary>
    /// Writes x into the main table, ES_IdRule and ES_IdPart. ClearValues runs first so that rows
    /// left by an earlier call cannot be saved with this rule. The key fields StdId and StdName
    /// receive both the current and the original values; other fields receive only the new value.
    /// </summary>
    private void setBO_(ESStdAutoId x)
    {
        ClearValues();
        Int32 row = 0;
        MainTable.SetFldValue("StdId", x.Id, x.Id_0, row);
        MainTable.SetFldValue("StdName", x.Name, x.Name_0, row);
        // StdType is always written as stdAutoId, whatever x holds, so every rule saved here
        // belongs to the auto-number type in the alternate key.
        MainTable.SetFldValue("StdType", (Int32)CESEnum_StdType.stdAutoId, (Int32)CESEnum_StdType.stdAutoId, row);
        // UpdTime is written as the text of the database's own date-time function, marked
        // plainText, so the timestamp comes from the database server rather than this process.
        MainTable.SetFldValue("UpdTime", dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), row, false, null, Enum_FldValueState.plainText);
        MainTable.SetFldValue("OtherCanUpd", x.OtherCanUpd ? 1 : 0, row, false);
        MainTable.SetFldValue("ClassId", x.ClassId, row, false);
        MainTable.SetFldValue("CreUId", x.CreUid, row, false);
        MainTable.SetFldValue("CreUName", x.CreUName, row, false);
        MainTable.SetFldValue("UpdUId", x.UpdUid, row, false);
        MainTable.SetFldValue("UpdUName", x.UpdUName, row, false);

        BOTable tbl = this.SubTable("ES_IdRule");
        tbl.SetFldValue("StdId", x.Id, x.Id_0, row);
        tbl.SetFldValue("Pattern", x.Pattern, row, false);
        tbl.SetFldValue("Sample", x.Sample, row, false);
        tbl.SetFldValue("ReUse", x.Reuse, row, false);
        tbl.SetFldValue("GenAtSave", x.GenAtSave ? 1 : 0, row, false);
        tbl = this.SubTable("ES_IdPart");

        CESType_IdPart idPart;
        // Parts are renumbered from their list position: for three parts, PartId becomes 1, 2, 3
        // and No becomes 0, 1, 2. Reordering parts therefore changes their stored PartIds.
        for (int i = 0; i < x.PartNum; i++)
        {
            idPart = x.GetPart(i);
            tbl.SetFldValue("PartId", i + 1, i, false);
            tbl.SetFldValue("StdId", x.Id, x.Id_0, i);
            tbl.SetFldValue("No", i, i, false);
            tbl.SetFldValue("PartType", idPart.PartType, i, false);
            tbl.SetFldValue("SysVar", idPart.SysVar, i, false);
            tbl.SetFldValue("YmdStyle", idPart.YmdStyle, i, false);
            tbl.SetFldValue("FixText", idPart.FixText, i, false);
            tbl.SetFldValue("NumLen", idPart.NumLen, i, false);
        }


    }
    /// <summary>
    /// Replaces the loaded ES_IdRec values with x.IdRecs, one row per entry in list order. InitMax
    /// uses it to write the counters.
    /// </summary>
    private void setBO_Rec(ESStdAutoId x)
    {
        BOTable tbl = this.SubTable("ES_IdRec");
        tbl.ClearValues();
        CESType_IdRec rec;
        for (int i = 0; i < x.IdRecs.Count; i++)
        {
            rec = x.IdRecs[i];
            tbl.SetFldValue("StdId", rec.StdId, i, false);
            tbl.SetFldValue("Prefix", rec.Prefix, i, false);
            tbl.SetFldValue("MaxNum", rec.MaxNum, i, false);
            tbl.SetFldValue("GenDate", rec.GenDate, i, false);
        }
    }
    /// <summary>
    /// Replaces the loaded ES_IdUsed values with x.UsedIds, one row per entry. InitMax writes them
    /// only when the rule reuses numbers.
    /// </summary>
    private void setBO_Used(ESStdAutoId x)
    {
        BOTable tbl = this.SubTable("ES_IdUsed");
        tbl.ClearValues();
        CESType_IdUsed rec;
        for (int i = 0; i < x.UsedIds.Count; i++)
        {
            rec = x.UsedIds[i];
            tbl.SetFldValue("TheId", rec.TheId, i, false);
            tbl.SetFldValue("StdId", rec.StdId, i, false);
            tbl.SetFldValue("SesId", rec.SesId, i, false);
            tbl.SetFldValue("RcId", rec.RcId, i, false);
            tbl.SetFldValue("WiId", rec.WiId, i, false);
            tbl.SetFldValue("State", rec.State, i, false);
            tbl.SetFldValue("Prefix", rec.Prefix, i, false);
            tbl.SetFldValue("Prefix_1", rec.Prefix_1, i, false);
            tbl.SetFldValue("Ymd", rec.Ymd, i, false);
            tbl.SetFldValue("Yy", rec.Yy, i, false);
            tbl.SetFldValue("Mm", rec.Mm, i, false);
            tbl.SetFldValue("Dd", rec.Dd, i, false);
        }
    }
    /// <summary>
    /// Writes a single counter into the given row without clearing the table, so the caller picks
    /// distinct rows. ImportData passes 0, 1, 2 and so on.
    /// </summary>
    private void setBO_Rec(CESType_IdRec x, int row = 0)
    {
        BOTable tbl = this.SubTable("ES_IdRec");
        tbl.SetFldValue("StdId", x.StdId, row, false);
        tbl.SetFldValue("Prefix", x.Prefix, row, false);
        tbl.SetFldValue("MaxNum", x.MaxNum, row, false);
        tbl.SetFldValue("GenDate", x.GenDate, row, false);
    }
    #region 公共方法
    public ESStdAutoIdRepo():base()
    {
        // Init_ must run before any other call, because every method relies on the tables and
        // fields it declares.
        Init_();
    }

    /// <summary>
    /// System variables for the current NewId call. NewId fills it, and GetIds_ and the private
    /// GetFreeIds read it to build prefixes and date filters.
    /// </summary>
    private CESType_SysVar _SysVar = new CESType_SysVar();
    /// <summary>
    /// The rule used by the private NewId. NewId(idName) reloads it only when the name differs, so
    /// later changes to a cached rule are not seen here. setAutoIdStyle edits its parts in memory.
    /// </summary>
    private ESStdAutoId _StdAutoIdInfo = new ESStdAutoId();
    /// <summary>
    /// 获得 按照编号生成规则生成的示例编号，用当前登录用户等系统变量进行替换
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public string GetSample(ref ESStdAutoId x)
    {
        // The database is queried only when the rule contains at least one system-variable part.
        // Otherwise an empty CESType_SysVar is used, which is enough to render fixed text, date
        // and number parts. Any exception is recorded with SetErr and "" is returned.
        try
        {
            CESType_SysVar sysVar = new CESType_SysVar();
            if (x.SysVarNum > 0)
            {
                DBHelper.GetSysVar(ref sysVar, m_oDba, m_oConnState, m_oConnState.loginInfo.sesId, 0);
            }
            string s = x.GetIdVal(sysVar, 1);
            return s;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return "";
        }
    }

    /// <summary>
    /// 新增编号生成规则
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public bool Add(ref ESStdAutoId x)
    {
        try
        {
            // The new Id is drawn from the system id sequence before setBO_ runs, so the main,
            // ES_IdRule and ES_IdPart rows all receive the same StdId.
            x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdStdId);
            x.RefreshDesigner_(m_oConnState);

            setBO_(x);
            bool bRt = Add(true, "", true);
            // The rule object is refreshed from the database only after a successful save; on
            // failure x keeps its new Id but is not refreshed.
            if (bRt)
            {
                x.RefreshByDB_();
            }
            return bRt;
        }
        catch (Exception ex)
        {
            SetErr("Error in StdAutoId.Add: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }
    /// <summary>
    /// 更新编号生成规则
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public bool Update(ref ESStdAutoId x)
    {
        try
        {
            // Same steps as Add, except that the existing Id and Id_0 are kept and identify the
            // row to update.
            x.RefreshDesigner_(m_oConnState);
            setBO_(x);
            bool bRt = Update(true, "", false, "");
            if (bRt)
            {
                x.RefreshByDB_();
            }
            return bRt;
        }
        catch (Exception ex)
        {
            SetErr("Error in StdAutoId.Update: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }
    /// <summary>
    /// 删除编号生成规则
    /// </summary>
    /// <param name="id">规则Id</param>
    /// <param name="dba"></param>
    /// <returns></returns>
    public bool Delete(int id, IDBAccessor dba = null)
    {
        // When the caller passes an accessor, the delete joins that transaction. Only StdId is
        // set, and the cascades declared in Init_ remove the sub-table rows and the ES_RTF_STD and
        // ES_RTF_IDBIND rows. Exceptions are turned into a custom error and false.
        try
        {
            if (dba != null)
            {
                JoinTrans(dba);
            }
            ClearValues();
            MainTable.SetFldValue("StdId", id, id);
            return Delete(false, true, true);
        }
        catch (Exception ex)
        {
            SetErr("Error in StdAutoId.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// 按Id获得编号生成规则
    /// </summary>
    /// <param name="id"></param>
    /// <returns></returns>
    public ESStdAutoId GetOne(int id)
    {
        // Returns null in two cases: when GetOne fails (the error is already recorded), or when no
        // row matches, in which case error 1505 is set. Otherwise the first row is converted with
        // its parts.
        ClearValuesAndFilter();
        MainTable.SetFilter("StdId", id);
        bool bRt = GetOne(false);
        if (!bRt) { return null; }
        if (MainTable.RecordNum == 0) { SetErr(1505); return null; }
        return getBO_(0);
    }
    /// <summary>
    /// 按名称获得编号生成规则
    /// </summary>
    /// <param name="name"></param>
    /// <returns></returns>
    public ESStdAutoId GetOne(string name)
    {
        // The filter is on name only, so if several rows match, getBO_(0) takes the first one.
        ClearValuesAndFilter();
        MainTable.SetFilter("StdName", name);
        bool bRt = GetOne(false);
        if (!bRt) { return null; }
        if (MainTable.RecordNum == 0) { SetErr(1505); return null; }
        return getBO_(0);
    }
    /// <summary>
    /// Returns the subscribed server number only when sync is switched on and this server's role is
    /// Subscriber; otherwise "". GetIds_ puts the returned value in front of every new number.
    /// </summary>
    private string getSubStribedId()
    {
        if (m_tmESSyncSetting == null)
        {
            ESSyncSettingRepo repo = new ESSyncSettingRepo();
            repo.Connect(this.st, "ESSystem", "");
            m_tmESSyncSetting = repo.GetOne(this.dba.db);
        }
        if (m_tmESSyncSetting == null)
        {
            return "";
        }
        if (m_tmESSyncSetting.UseSync && m_tmESSyncSetting.SyncRole == CESEnum_SyncRole.Subscriber)
        {
            return m_tmESSyncSetting.SubServerNo;
        }
        return "";
    }

    /// <summary>
    /// 返回空闲的Id，自动回收的流水号，以逗号分开
    /// </summary>
    /// <param name="x">编号生成规则</param>
    /// <returns></returns>
    public string GetFreeIds(ref ESStdAutoId x)
    {
        // Lists all free numbers of the rule that are not reserved (RcId empty), joined with
        // commas, for example "A001,A005". Returns "" both when there are none and when the query
        // fails; in the failure case the error is recorded.
        string v = "";
        BOTable tblDel = SubTable("ES_IdDel");
        tblDel.ClearValuesAndFilter();
        tblDel.SetFilter("StdId", x.Id);
        //未被记录预定的
        tblDel.SetFilter("RcId", "");
        if (!tblDel.GetList(false, "TheId", "theId"))
        {
            SetErr(tblDel.ErrInfo);
            return "";
        }
        if (tblDel.RecordNum == 0)
        {
            return "";
        }
        v = tblDel.GetFldText("TheId", 0);
        for (int i = 1; i < tblDel.RecordNum; i++)
        {
            v += "," + tblDel.GetFldText("TheId", i);
        }
        return v;
    }

    /// <summary>
    /// 流水号生成
    /// </summary>
    /// <param name="idName">流水号名</param>
    /// <param name="sesId">当前的sesId</param>
    /// <param name="rcId">记录Id：保留的Id可以使用指定的记录 记录的RcId</param>
    /// <param name="wiId">工作项Id保留的Id可以使用指定的工作项WiId</param>
    /// <param name="n">生成数量</param>
    /// <param name="userId">用户Id</param>
    /// <returns></returns>
    public string NewId(string idName, string sesId, string rcId, string wiId = "", int n = 1, int userId = 0)
    {
        // Uses the cached rule when the name matches. Otherwise it loads the rule by name, and a
        // failed load throws error 1512 before any number is issued.
        if (this._StdAutoIdInfo == null || this._StdAutoIdInfo.Name != idName)
        {
            _StdAutoIdInfo = GetOne(idName);
        }
        if (_StdAutoIdInfo == null)
        {
            ThrowError(1512);
        }
        return NewId(sesId, rcId, wiId, n, userId);
    }
    /// <summary>
    /// 流水号生成
    /// </summary>
    /// <param name="x">编号规则</param>
    /// <param name="sesId">当前的sesId</param>
    /// <param name="rcId">记录Id：保留的Id可以使用指定的记录 记录的RcId</param>
    /// <param name="wiId">工作项Id保留的Id可以使用指定的工作项WiId</param>
    /// <param name="n"></param>
    /// <param name="userId">用户Id</param>
    /// <returns></returns>
    public string NewId(ESStdAutoId x, string sesId, string rcId, string wiId, int n = 1, int userId = 0)
    {
        // Replaces the cached rule with x, so a later NewId(idName) with the same name reuses x
        // without reloading it.
        this._StdAutoIdInfo = x;
        return NewId(sesId, rcId, wiId, n, userId);
    }

    /// <summary>
    /// The dictionary values are read with direct casts. A missing key throws KeyNotFoundException
    /// and a value of another type throws InvalidCastException. CurrentDate goes through
    /// Convert.ToDateTime and so accepts convertible text, while CurrentTime must already be a
    /// DateTime. The two display names are left as "".
    /// </summary>
    private void sysVarDict2XmlNode(Dictionary<string, object> dicSysVar, ref CESType_SysVar xm)
    {
        
        xm.UserId = (int)dicSysVar[RulePubFunc.cst_SysVar_userId];
        xm.UserLogin = (string)dicSysVar[RulePubFunc.cst_SysVar_userLogin];
        xm.UserName = (string)dicSysVar[RulePubFunc.cst_SysVar_userName];
        xm.UserDispName = (string)dicSysVar[RulePubFunc.cst_SysVar_userDisp];
        xm.DeptNo = (string)dicSysVar[RulePubFunc.cst_SysVar_userDeptId];
        xm.DeptName = (string)dicSysVar[RulePubFunc.cst_SysVar_userDept];
        xm.DeptDispName = "";
        xm.DeptFullName = (string)dicSysVar[RulePubFunc.cst_SysVar_userDeptFullName];
        xm.CurrentDate = Convert.ToDateTime(dicSysVar[RulePubFunc.cst_SysVar_currentDate]);
        xm.CurrentTime = (DateTime)dicSysVar[RulePubFunc.cst_SysVar_currentDateTime];
        xm.OrgNo = (string)dicSysVar[RulePubFunc.cst_SysVar_userOrgNo];
        xm.OrgName = (string)dicSysVar[RulePubFunc.cst_SysVar_userOrg];
        xm.OrgDispName = "";
        xm.OrgFullName = (string)dicSysVar[RulePubFunc.cst_SysVar_userOrgFullName];
    }
    /// <summary>
    /// Issues n numbers for the cached rule and returns them tab-separated, or "" when a custom
    /// error occurs. The reuse step must come before the stored-procedure step, because n is
    /// reduced by the count of recycled numbers already obtained. Example: n = 5 with 2 free
    /// numbers found gives theIdsGetted = 2, so 3 new counters are requested.
    /// </summary>
    private string NewId(string sesId, string rcId, string wiId = "", int n = 1, int userId = 0)
    {
        //使用内存中的系统变量
        if (_SysVarDict != null)
        {
            this.sysVarDict2XmlNode(_SysVarDict, ref this._SysVar);
        }
        else if (!DBHelper.GetSysVar(ref this._SysVar, m_oDba, m_oConnState, sesId, userId))
        {
            // Throws error 1511 when the system variables cannot be loaded; nothing has been
            // reserved or issued at this point.
            ThrowError(1511);
        }
        
        string theIds = "";
        int theIdsGetted = 0;
        // Recycling applies only when the rule's Reuse mode is not none. The free numbers found
        // are reserved under rcId before the transaction below begins.
        if (_StdAutoIdInfo.Reuse != CESEnum_IdReuse.none)
        {
            theIdsGetted = 0;
            if (n > 0)
            {
                theIds = this.GetFreeIds(rcId, n, ref theIdsGetted, userId);
            }
            n -= theIdsGetted;//已经抓取的流水号个数减掉
        }

        string[] ids = null;

        //新的流水号
        string newIds = "";
        if (n > 0)
        {

            // Skipped when recycling already covered the full count, so the stored procedure is
            // not called for zero numbers.
            newIds = GetIds_(_StdAutoIdInfo, n);
        }
        string data = newIds;
        // data becomes the tab-separated combination of the recycled and the new numbers. This is
        // both the value returned and the list written to ES_IdUsed.
        Pubfunc.f_mergeSet(theIds, ref data, '\t');

        bool bTrans = false;
        try
        {
            // The transaction covers three steps: removing the recycled numbers from the free
            // pool, releasing leftover reservations, and inserting the ES_IdUsed rows. The
            // counters raised by the stored procedure were already changed before it began.
            BeginTrans(ref bTrans);
            BOTable tblTmp;
            if (!string.IsNullOrEmpty(theIds))
            {
                // Recycled numbers are deleted from ES_IdDel because they are now issued; the
                // table's ES_IdDel filter is rebuilt for this rule and these TheIds.
                tblTmp = SubTable("ES_IdDel");
                tblTmp.ClearFilter();
                tblTmp.SetFilter("StdId", this._StdAutoIdInfo.Id);
                tblTmp.SetFilterIn("TheId", theIds, false, '\t');
                if (!tblTmp.Delete(true)) { ThrowError(tblTmp.ErrInfo); }
                //取消rcId的预定
                tblTmp.ClearFilter();
                tblTmp.SetFilter("StdId", this._StdAutoIdInfo.Id);
                tblTmp.SetFilter("RcId", rcId);
                tblTmp.SetFldValue("RcId", "", 0, false);
                if (!tblTmp.UpdateByFilter("RcId"))
                {
                    ThrowError(tblTmp.ErrInfo);
                }
            }
            if (!string.IsNullOrEmpty(data))
            {
                tblTmp = SubTable("ES_IdUsed");
                tblTmp.ClearValues();
                ids = data.Split('\t');
                // The prefix, and the variant GetIdPrefix returns when called with true, are
                // stored on every row. When a number is freed, they are copied into ES_IdDel,
                // where the Prefix filter in GetFreeIds matches against them.
                string prefix = _StdAutoIdInfo.GetIdPrefix(_SysVar);
                string prefixOne = _StdAutoIdInfo.GetIdPrefix(_SysVar, true);
                for (int i = 0; i < ids.Length; i++)
                {
                    tblTmp.SetFldValue("StdId", this._StdAutoIdInfo.Id, i, false);
                    tblTmp.SetFldValue("TheId", ids[i], i, false);
                    tblTmp.SetFldValue("Prefix", prefix, i, false);
                    tblTmp.SetFldValue("Prefix_1", prefixOne, i, false);
                    // State 1 marks the number as reserved for this session, record and work item
                    // until MarkUsed sets it to 2 or FreeOrdered returns it to the free pool.
                    tblTmp.SetFldValue("State", 1, i, false);
                    tblTmp.SetFldValue("SesId", sesId, i, false);
                    tblTmp.SetFldValue("RcId", rcId, i, false);
                    tblTmp.SetFldValue("WiId", wiId, i, false);
                    // The date and its year, month and day parts come from the session's system
                    // variables. When the number is freed they are copied to ES_IdDel, where the
                    // daily, monthly and yearly reuse filters compare against them.
                    tblTmp.SetFldValue("Ymd", _SysVar.CurrentDate, i, false);
                    tblTmp.SetFldValue("Yy", _SysVar.CurrentDate.Year, i, false);
                    tblTmp.SetFldValue("Mm", _SysVar.CurrentDate.Month, i, false);
                    tblTmp.SetFldValue("Dd", _SysVar.CurrentDate.Day, i, false);
                }
                if (!tblTmp.Add2DB(-1, "", false)) { ThrowError(tblTmp.ErrInfo); }
            }

            // A failed commit returns "" even though numbers were generated; the error state is
            // left to CommitTrans.
            if (!CommitTrans(ref bTrans))
            {
                return "";
            }
            return data;
        }
        catch (ESCustomedException ex)
        {
            // Only ESCustomedException is caught here. Other exceptions propagate to the caller
            // after the finally block ends the transaction.
            SetErr(ex);
            return "";
        }
        finally
        {
            EndTrans(bTrans);
        }
    }
    /// <summary>
    /// Builds n new numbers for rule x. The stored procedure ES_p_AutoIdNum receives the rule id,
    /// the current prefix and n. The first column of its result is taken as the base counter, and
    /// counters base+1 through base+n are formatted. Example: a base of 41 with n = 2 gives
    /// counters 42 and 43. Each number is built as server number + prefix + IntToStr(counter) +
    /// GetIdYmd(), and numbers are separated by tabs.
    /// </summary>
    private string GetIds_( ESStdAutoId x,int n)
    {
        string prefix = x.GetIdPrefix(_SysVar);
        string sp = "ES_p_AutoIdNum ?,?,?";
        // Only the call syntax differs by DBMS: DB2 needs parentheses, MySQL the ODBC {call}
        // escape, and Oracle the CALL keyword. Any other DBMS uses the plain "name ?,?,?" form.
        if (dba.DBMSType == DBMSTypes.DB2)
        {
            sp = "ES_p_AutoIdNum (?,?,?)";
        }
        else if (dba.DBMSType == DBMSTypes.MySql)
        {
            sp = "{call ES_p_AutoIdNum (?,?,?)}";
        }
        else if (dba.DBMSType == DBMSTypes.Oracle)
        {
            sp = "call ES_p_AutoIdNum (?,?,?)";
        }
        cESParams pms = new cESParams();
        DBHelper.SetCol(ref pms, "stdId", x.Id, ESDataTypes.otInt);
        DBHelper.SetCol(ref pms, "prefix", prefix, ESDataTypes.otString);
        DBHelper.SetCol(ref pms, "n", n, ESDataTypes.otInt);
        IESRecordset rstTmp = m_oDba.ExecQuery(sp, pms);
        // An empty result set throws error 1563 with the rule name, before any number is built.
        if (rstTmp.eof)
        {
            ThrowError(1563, x.Name);
        }
        int max = rstTmp.get_fieldsInt(0);
        string ids = "";

        string suffix = x.GetIdYmd();
        int chkNum = x.MaxNum;
        string serverNo="";
        if(DBHelper.IsUseSync(this.dba)){
            serverNo=this.getSubStribedId();
        }
        
        for (int i = 1; i <= n; i++)
        {
            // Each counter is checked against the rule's MaxNum. With MaxNum 999 and base 998,
            // counter 999 passes and counter 1000 throws error 1565 with the rule's NumLen, so no
            // list is returned.
            if ((max + i) > chkNum)
            {
                ThrowError(1565, x.Name, x.NumLen.ToString());
            }
            if (i > 1) { ids += "\t"; }
            ids += serverNo+prefix + x.IntToStr(max + i) + suffix;
        }
        return ids;
    }
    
    /// <summary>
    /// Reserves free numbers for rcId and returns up to n of them, tab-separated, reporting the
    /// count through theIdsGetted. Rows must belong to this rule, carry the current prefix and be
    /// unreserved. Example: in monthly mode with a current date in month 3, only free numbers of
    /// the same year and month 3 qualify.
    /// </summary>
    private string GetFreeIds(string rcId, int n, ref int theIdsGetted, int userId)
    {//只能从空闲当中抓
        string prefix = _StdAutoIdInfo.GetIdPrefix(_SysVar);

        BOTable tblDel = SubTable("ES_IdDel");
        //这里使用独立的Dba
        IDBAccessor dba2 = DBHelper.CreateDba(this.m_oConnState,"");
        
        // ES_IdDel is switched to a separately created accessor for the reservation update and
        // read below. The JoinTrans at the end puts it back on m_oDba for the statements NewId
        // runs afterwards.
        tblDel.Connect(dba2);
        tblDel.SetFilter("StdId", _StdAutoIdInfo.Id);
        tblDel.SetFilter("Prefix", prefix);
        tblDel.SetFilter("RcId", "");
        // Reuse mode none adds no date filter. The daily, monthly and yearly modes narrow the free
        // numbers to the current day, month or year, taken from _SysVar.
        switch (_StdAutoIdInfo.Reuse)
        {
            case CESEnum_IdReuse.daily:
                tblDel.SetFilter("Yy", _SysVar.CurrentDate.Year);
                tblDel.SetFilter("Mm", _SysVar.CurrentDate.Month);
                tblDel.SetFilter("Dd", _SysVar.CurrentDate.Day);
                break;
            case CESEnum_IdReuse.monthly:
                tblDel.SetFilter("Yy", _SysVar.CurrentDate.Year);
                tblDel.SetFilter("Mm", _SysVar.CurrentDate.Month);
                break;
            case CESEnum_IdReuse.yearly:
                tblDel.SetFilter("Yy", _SysVar.CurrentDate.Year);
                break;
        }
        //预定使用流水号
        tblDel.SetFldValue("RcId", rcId, 0, false);
        if (!tblDel.UpdateByFilter("RcId"))
        {
            ThrowError(tblDel.ErrInfo);
        }
        tblDel.SetFilter("RcId", rcId);
        // n is passed to GetList to bound the read. When the read fails, ThrowError raises the
        // error, so nothing is returned.
        if (!tblDel.GetList(false, "TheId", "", false, n, true))
        {
            ThrowError(tblDel.ErrInfo);
            return "";
        }
        else
        {
            theIdsGetted = tblDel.RecordNum;
            string theIds = "";
            if (theIdsGetted > 0)
            {
                // The numbers are joined with tabs, the separator NewId uses when it deletes them
                // from ES_IdDel and splits the combined list.
                theIds = tblDel.LinkFldValue("TheId", "", "\t");
            }
            tblDel.JoinTrans(this.m_oDba);
            return theIds;
        }
    }

    /// <summary>
    /// 从空闲流水号中删除指定的流水号
    /// </summary>
    /// <param name="theId"></param>
    /// <param name="stdId"></param>
    /// <param name="splitChar"></param>
    /// <returns></returns>
    public bool DelFreeId(string theId, int stdId, char splitChar = ',')
    {
        // An empty or null theId is a no-op that returns true. Otherwise the values are split on
        // splitChar and each becomes a quoted theId='...' test with single quotes doubled, joined
        // with or. Example: "A1,A2" for rule 7 gives "stdId=7 and (theId='A1' or theId='A2')". The
        // deletion is logged as action 1536, using message 1537 cut to at most 2000 characters.
        // Any exception sets error 1550 and returns false.
        if (string.IsNullOrEmpty(theId))
        {
            return true;
        }
        bool bTrans = false;
        try
        {
            BeginTrans(ref bTrans);
            string where = "";
            string[] theIds = theId.Split(splitChar);
            for (int i = 0; i < theIds.Length; i++)
            {
                Pubfunc.f_appItemToList("theId='" + theIds[i].Replace("'", "''") + "'", ref where, " or ", false);
            }
            string sqlValue = "";
            sqlValue = string.Format("stdId={0} and ({1})", stdId, where);
            string strSql = "delete from ES_IdDel where " + sqlValue;
            dba.ExecSql(ref strSql);
            string errMsg = GetErrMsg(1537, theId);
            if (errMsg.Length > 2000)
            {
                errMsg = errMsg.Substring(0, 2000);
            }

            this.LogAction(1536, errMsg, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);

            return CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr(1550, ex.Message);
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }
    /// <summary>
    /// 释放已预定的流水号
    /// </summary>
    /// <param name="rcId"></param>
    /// <param name="wiIds"></param>
    /// <param name="sesIds"></param>
    /// <param name="dba"></param>
    /// <returns></returns>
    public bool FreeOrdered(string rcId = "", string wiIds = "", string sesIds = "", IDBAccessor dba = null)
    {
        // Only the first non-empty argument is used, checked in the order wiIds, rcId, sesIds.
        // When all three are empty the method returns false without doing anything.
        bool bRt = false;
        if (wiIds != "")
        {
            bRt = freeByFldValue("WiId", wiIds);
            return bRt;
        }
        if (rcId != "")
        {
            bRt = freeByRcId(rcId);
            return bRt;
        }
        if (sesIds != "")
        {
            bRt = freeByFldValue("SesId", sesIds);
            return bRt;
        }
        return bRt;
    }
    /// <summary>
    /// Returns the reserved (State 1) numbers that match any of the comma-separated values to the
    /// free pool. Values are sent in IN-filter batches of 2001, each flushed through freeAll2Del.
    /// Example: 4500 values give batches of 2001, 2001 and 498. Because Split always yields at
    /// least one element, the final flush always runs.
    /// </summary>
    private bool freeByFldValue(string fldName, string fldValues)
    {
        BOTable tblUsed = this.SubTable("ES_IdUsed");
        string[] arrXh = fldValues.Split(',');
        int countTmp = -1;
        bool bRt = true;
        for (int i = 0; i < arrXh.Length; i++)
        {
            countTmp++;
            if (countTmp > 2000)
            {
                countTmp = 0;
            }
            // countTmp wraps to 0 after 2000 extra values, which both flushes the previous batch
            // (when i > 0) and starts a new filter with the current value.
            if (countTmp == 0)
            {
                //分批处理，避免条件过长
                if (i > 0)
                {
                    if (!freeAll2Del())
                    {
                        SetErr(tblUsed.ErrInfo);
                        return false;
                    }
                }
                tblUsed.ClearFilter();
                tblUsed.SetFilter("State", 1);
                tblUsed.SetFilter(fldName, arrXh[i], "in");
            }
            else
            {
                tblUsed.AddValue2Filter(fldName, arrXh[i]);
            }
        }

        if (countTmp > -1)
        {
            bRt = freeAll2Del();
        }
        return bRt;
    }
    /// <summary>
    /// Returns to the free pool every number that is still reserved (State 1) under this record id.
    /// </summary>
    private bool freeByRcId(string rcId)
    {
        BOTable tblUsed = this.SubTable("ES_IdUsed");
        tblUsed.ClearFilter();
        tblUsed.SetFilter("State", 1);
        tblUsed.SetFilter("RcId", rcId);
        return freeAll2Del();
    }

    /// <summary>
    /// 追加到空闲表，
    /// 删除相关记录
    /// 修改状态
    /// </summary>
    /// <returns></returns>
    private bool freeAll2Del()
    {
        // Runs three statements, in this order, on the rows selected by the current ES_IdUsed
        // filter, rendered as SQL with parameters. First the rows are copied into ES_IdDel. Then
        // they are deleted from ES_IdUsed. Finally rows in state 3 that also match the filter are
        // set to state 2. There is no catch block, so exceptions reach the caller after EndTrans.
        cESParams pms = new cESParams();
        BOTable tblUsed = this.SubTable("ES_IdUsed");
        string wherePart = tblUsed.GetWherePartByFilter(ref pms);
        // A number is copied into the free pool only when that rule does not already list it
        // there, so ES_IdDel never gets a second row for the same TheId and StdId from this
        // statement.
        string filterSesId = "not exists (select 1 from ES_IdDel where ES_IdDel.TheId = ES_IdUsed.TheId and ES_IdDel.StdId = ES_IdUsed.StdId)";
        string sqlValue = "";
        bool bTrans = false;
        try
        {
            BeginTrans(ref bTrans);
            //追加到空闲表，表中记录不存在时
            sqlValue = "insert into ES_IdDel(StdId,TheId,Prefix,Prefix_1,Ymd,Yy,Mm,Dd) ";
            sqlValue += " select StdId,TheId,Prefix,Prefix_1,Ymd,Yy,Mm,Dd from ES_IdUsed";
            sqlValue += " where " + wherePart + " and " + filterSesId;
            m_oDba.ExecSql(ref sqlValue, pms);
            //删除记录
            sqlValue = "delete from ES_IdUsed where " + wherePart;
            m_oDba.ExecSql(ref sqlValue, pms);
            //修改状态
            sqlValue = "update ES_IdUsed set state=2 where state=3 and " + wherePart;
            m_oDba.ExecSql(ref sqlValue, pms);

            return CommitTrans(ref bTrans);
        }
        finally
        {
            EndTrans(bTrans);
        }
    }
        
    /// <summary>
    /// 根据外部传递进来的记录ID和工作项WiId，释放已使用的流水号
    /// </summary>
    /// <param name="dba">传进来的数据库连接</param>
    /// <param name="rcId">记录Id</param>
    /// <param name="wiIds">工作项Id集合</param>
    /// <returns>返回值bool是成功还是失败</returns>
    public bool FreeUsed_(IDBAccessor dba, string rcId = "", string wiIds = "")
    {
        // Returns used (State 2) numbers of a record or of work items to the free pool, working
        // through the caller's accessor and whatever transaction it holds. At least one of rcId
        // and wiIds is required; otherwise error 1515 is raised, caught below, and turned into
        // error 1553 and false.
        try
        {
            if (string.IsNullOrEmpty(rcId)
                && string.IsNullOrEmpty(wiIds))
            {
                ThrowError(1515);
            }
            string strSql = "";
            cESParams pms = new cESParams();
            string pName = "";
            strSql = string.Format("State={0}", 2);
            if (!string.IsNullOrEmpty(rcId))
            {
                DBHelper.SetCol(ref pms, "<rcId>", rcId, ESDataTypes.otString);
                strSql += " and RcId=<rcId>";
            }
            // Each work item id gets its own named parameter. Example: "w1,w2" adds " and WiId in
            // (<wiId0>,<wiId1>)".
            if (!string.IsNullOrEmpty(wiIds))
            {
                string temp = "";
                string[] wiIdsTmp = wiIds.Split(',');
                for (int i = 0; i < wiIdsTmp.Length; i++)
                {
                    pName = string.Format("<wiId{0}>", i);
                    Pubfunc.f_appItemToList(pName, ref temp, ",", false);
                    DBHelper.SetCol(ref pms, pName, wiIdsTmp[i], ESDataTypes.otString);
                }
                strSql += string.Format(" and WiId in ({0})", temp);
            }
            // SqlHelper.MakeSql renders the condition with its placeholders for the caller's DBMS;
            // the same parameters are still passed to both statements.
            strSql = SqlHelper.MakeSql(strSql, pms, dba.DBMSType);
            string sqlValue = "";
            {
                sqlValue = "insert into ES_IdDel(stdId,theId,prefix,prefix_1,Ymd,Yy,Mm,Dd) " +
                     "select StdId,theId,prefix,prefix_1,ymd,yy,mm,dd from ES_IdUsed where " +
                     strSql + " and not exists (select 1 from ES_IdDel where ES_IdDel.theId = ES_IdUsed.theId and ES_IdDel.StdId = ES_IdUsed.StdId)";
                dba.ExecSql(ref sqlValue, pms);
            }
            // The delete runs after the insert, so the numbers are already in the free pool when
            // they leave ES_IdUsed.
            sqlValue = "delete from ES_IdUsed where " + strSql;
            dba.ExecSql(ref sqlValue, pms);
            return true;
        }
        catch (Exception ex)
        {
            SetErr(1553, ex.Message);
            return false;
        }
    }
    /// <summary>
    /// 把记录和工作项对应的流水号都标识为“已使用”
    /// 成功返回true，失败返回false
    /// </summary>
    /// <param name="rcIds">记录Id集合</param>
    /// <param name="wiIds">工作项Id集合</param>
    /// <returns>返回值bool是成功还是失败</returns>
    public bool MarkUsed(string rcIds, string wiIds)
    {
        // Sets reserved (state 1) numbers to used (state 2) for the given records and/or work
        // items; at least one of the two is required. A single value becomes an equality test, and
        // a comma list becomes an IN list with each value quoted and single quotes doubled.
        // Example: "r1,r2" gives "RcId in ('r1','r2')".
        bool bTrans = false;
        try
        {
            if (string.IsNullOrEmpty(rcIds)
                && string.IsNullOrEmpty(wiIds))
            {
                ThrowError(1515);
            }
            BeginTrans(ref bTrans);
            string strSql = "update ES_IdUsed set state=2 where state=1";
            if (!string.IsNullOrEmpty(rcIds))
            {
                if (!rcIds.Contains(","))
                {
                    strSql += " and RcId = {0}";
                    strSql = string.Format(strSql, "'" + rcIds.Replace("'", "''") + "'");
                }
                else
                {
                    strSql += " and RcId in ({0})";
                    strSql = string.Format(strSql, "'" + rcIds.Replace("'", "''").Replace(",", "','") + "'");
                }
            }
            if (!string.IsNullOrEmpty(wiIds))
            {
                if (!wiIds.Contains(","))
                {
                    strSql += " and WiId = {0}";
                    strSql = string.Format(strSql, "'" + wiIds.Replace("'", "''") + "'");
                }
                else
                {
                    strSql += " and WiId in ({0})";
                    strSql = string.Format(strSql, "'" + wiIds.Replace("'", "''").Replace(",", "','") + "'");
                }
            }
            cESParams pms = new cESParams();
            m_oDba.ExecSql(ref strSql, pms);
            CommitTrans(ref bTrans);
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in StdAutoId.MarkUsed: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// 重设指定前缀的起始流水号，并删除大于起始号的空闲流水号
    /// </summary>
    /// <param name="x"></param>
    /// <param name="preFixList"></param>
    /// <param name="startNo"></param>
    /// <returns></returns>
    public bool ResetStartNo(ESStdAutoId x, string preFixList, int startNo)
    {
        // startNo must be positive; otherwise error 1519 is set and nothing changes. Each
        // comma-separated prefix gets MaxNum = startNo - 1, so the next counter issued for it is
        // startNo.
        if (startNo <= 0)
        {
            SetErr(1519);
            return false;
        }
        string[] preFix = preFixList.Split(',');
        string prefix = "";
        //更新 ES_IdRec表
        bool bTrans = false;
        try
        {

            BeginTrans(ref bTrans);

            BOTable tblTmp = SubTable("ES_IdRec");
            tblTmp.ClearValues();
            for (int j = 0; j < preFix.Length; j++)
            {
                prefix = preFix[j];
                // StdId and Prefix are passed as both current and original values because they
                // identify the existing ES_IdRec row; Update2DB then writes only MaxNum.
                tblTmp.SetFldValue("StdId", x.Id, x.Id, j);
                tblTmp.SetFldValue("Prefix", prefix, prefix, j);
                tblTmp.SetFldValue("MaxNum", startNo - 1, j, false);
            }

            if (!tblTmp.Update2DB(-1, "", "MaxNum"))
            {
                SetErr(tblTmp.ErrInfo);
                RollbackTrans();
                return false;
            }
            tblTmp = this.SubTable("ES_IdDel");
            tblTmp.ClearFilter();
            tblTmp.SetFilter("StdId", x.Id);
            // Free numbers above the restart point are deleted. The comparison is a text ">"
            // against prefix + IntToStr(startNo - 1) + date suffix. Example: startNo 100 removes
            // free numbers that sort after the text built from counter 99.
            string prefixOne = x.IntToStr(startNo - 1);
            string ymd = x.GetIdYmd();
            for (int j = 0; j < preFix.Length; j++)
            {
                prefix = preFix[j];
                tblTmp.SetFilter("Prefix", prefix);
                tblTmp.SetFilter("TheId", prefix + prefixOne + ymd, ">");
                if (!tblTmp.Delete(true))
                {
                    SetErr(tblTmp.ErrInfo);
                    RollbackTrans();
                    return false;
                }
            }
            return CommitTrans(ref bTrans);
        }
        finally
        {
            EndTrans(bTrans);
        }
    }
    /// <summary>
    /// 返回指定编号规则各前缀的最大流水号（xml格式）
    /// </summary>
    /// <param name="x">编号规则</param>
    /// <returns></returns>
    public string GetMaxNumbers(ref ESStdAutoId x)
    {
        // Returns the counters as XML, one element per prefix, in the form <maxIds><maxId
        // prefix="A" maxNum="12" /></maxIds>. With no counters it returns the empty <maxIds />
        // element, and on a query error it returns "".
        BOTable tbl = SubTable("ES_IdRec");
        tbl.ClearValuesAndFilter();
        tbl.SetFilter("StdId", x.Id);
        if (!tbl.GetList(false, "Prefix,MaxNum", "Prefix"))
        {
            this.SetErr(tbl.ErrInfo);
            return "";
        }
        else
        {
            XmlDocument doc = new XmlDocument();
            XmlElement retRoot = doc.CreateElement("maxIds");
            XmlElement newNode;
            for (int i = 0; i < tbl.RecordNum; i++)
            {
                newNode = doc.CreateElement("maxId");
                newNode.SetAttribute("prefix", tbl.GetFldText("Prefix", i));
                newNode.SetAttribute("maxNum", tbl.GetFldText("MaxNum", i));
                retRoot.AppendChild(newNode);
            }
            return retRoot.OuterXml;
        }
    }
    
    /// <summary>
    /// 检查正在编辑的编号规则是否违反了唯一性
    /// </summary>
    /// <param name="x"></param>
    /// <param name="msg"></param>
    /// <returns></returns>
    public bool CheckUnique(ESStdAutoId x, ref string msg)
    {
        // setBO_ replaces whatever the main table held with x before the StdName and StdType key
        // is tested on row 0; msg receives the key-check error description.
        setBO_(x);
        msg = "";
        if (! MainTable.CheckUnique(0))
        {
            msg = MainTable.ErrInfo.ErrDescription;
            return false;
        }
        return true;
    }
    /// <summary>
    /// Reports whether the rule has any counter row, which means numbers have been generated for
    /// it. Query errors throw ESProgException instead of being recorded with SetErr.
    /// </summary>
    public bool CheckBeenUsed(int stdId)
    {
        BOTable tbl = this.SubTable("ES_IdRec");
        tbl.ClearFilter();
        tbl.SetFilter("StdId", stdId);
        if (!tbl.GetOne(""))
        {
            throw new ESProgException(tbl.ErrDescription);
        }
        return tbl.RecordNum > 0;
    }
    /// <summary>
    /// 用前端打包发送的max 值，来更新数据库中的最大值
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public bool InitMax(ref ESStdAutoId x)
    {
        // Writes counters and issued-number records supplied by the client, such as those built by
        // GetMaxNumFromFldValue. Only StdId is set on the main row, so the sub-table updates are
        // tied to this rule. ES_IdUsed is written only when the rule reuses numbers. An early
        // return false leaves EndTrans in finally to end the open transaction.
        bool bTrans = false;
        try
        {
            MainTable.ClearValues();
            MainTable.SetFldValue("StdId", x.Id, x.Id_0, 0);
            setBO_Rec(x);
            setBO_Used(x);
            BeginTrans(ref bTrans);
            string tblName = "ES_IdRec";
            if (!this.UpdateSubTable(tblName, false)) { return false; }
            if (x.Reuse != CESEnum_IdReuse.none)
            {
                tblName = "ES_IdUsed";
                if (!this.UpdateSubTable(tblName, false)) { return false; }
            }
            return CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }
    /// <summary>
    /// 使用表中已有的字段值计算各前缀的最大流水号，
    /// 并把结果补充到编号规则的流水号记录和已使用记录中
    /// </summary>
    /// <param name="x"></param>
    /// <param name="rtfId"></param>
    /// <param name="stdId"></param>
    /// <returns></returns>
    public bool GetMaxNumFromFldValue(ref ESStdAutoId x, Int32 rtfId,int stdId)
    {
        // Scans the existing values of the data field rtfId and works out the highest counter per
        // prefix, changing x in memory only; InitMax writes these same lists. Each value is read
        // as prefix + NumLen digits + a date suffix as long as GetIdYmd(). Example: NumLen 4 with
        // an empty suffix splits "AB0012" into prefix "AB" and counter 12. Values that are too
        // short or not numeric in that slot are skipped.
        try
        {
            ESRtTableRepo tblRepo = new ESRtTableRepo();
            tblRepo.Connect(m_oConnState, "", "");

            //获得字段所在的表
            BOTable rst = tblRepo.MakeTabTable(0, rtfId);
            if (rst == null)
            {
                this.SetErr(tblRepo.ErrInfo);
                return false;
            }
            string fldNames = rst.FldNames();
            if (!rst.GetList(false, "", fldNames))
            {
                this.SetErr(rst.ErrInfo);
                return false;
            }
            string v = "";

            int len = x.GetIdYmd().Length;
            string prefix = "";
            string num = "";
            int numMax = 0;

            CESType_IdRec rcOn = null;
            CESType_IdUsed usedOn = null;
            // Highest counter seen per prefix, keyed by the prefix text that precedes the number.
            Dictionary<string, int> dicOn = new Dictionary<string, int>();
            for (int i = 0; i < rst.RecordNum; i++)
            {
                v = rst.GetFldText(fldNames, i);
                if (v.Length < x.NumLen + len)
                {
                    continue;
                }
                prefix = v.Substring(0, v.Length - x.NumLen - len);
                num = v.Substring(prefix.Length, x.NumLen);
                if (!int.TryParse(num, out numMax))
                {
                    continue;
                }
                if (dicOn.ContainsKey(prefix))
                {
                    if (numMax > dicOn[prefix])
                    {
                        dicOn[prefix] = numMax;
                    }
                }
                else
                {
                    dicOn.Add(prefix, numMax);
                }

                //确保记录中纳入ES_IdUsed的记录
                usedOn = x.UsedIds.Find(b => b.StdId == stdId
                   && b.TheId == v);
                // A value not already listed in x.UsedIds under stdId is added with State 2 under
                // x.Id, so existing data counts as used. Its date parts are set to the current
                // local date.
                if (usedOn == null)
                {
                    //新增临时的记录
                    usedOn = new CESType_IdUsed();
                    usedOn.StdId = x.Id;
                    usedOn.TheId =v;
                    usedOn.State = 2;
                    usedOn.Prefix = prefix;
                    //粗放的等于当前日期
                    usedOn.Ymd = System.DateTime.Now;
                    usedOn.Yy = usedOn.Ymd.Year;
                    usedOn.Mm = usedOn.Ymd.Month;
                    usedOn.Dd = usedOn.Ymd.Day;
                    x.UsedIds.Add(usedOn);

                }
            }

            foreach (string key in dicOn.Keys)
            {
                // Counters are only raised, never lowered: a missing prefix gets a new record, and
                // an existing one is updated only when the scanned maximum is larger. MaxNumTxt
                // and NextNumTxt are reformatted from the new value.
                rcOn = x.IdRecs.FirstOrDefault(b => b.StdId == stdId
                 && b.Prefix == key);
                if (rcOn == null)
                {
                    rcOn = new CESType_IdRec();
                    rcOn.StdId = x.Id;
                    rcOn.Prefix = key;
                    rcOn.MaxNum = dicOn[key];
                    rcOn.MaxNumTxt = x.IntToStr(rcOn.MaxNum);
                    rcOn.NextNumTxt = x.IntToStr(rcOn.MaxNum + 1);
                    //粗放的等于当前日期
                    rcOn.GenDate = System.DateTime.Now;
                    x.IdRecs.Add(rcOn);
                }
                else if (rcOn.MaxNum < dicOn[key])
                {
                    rcOn.MaxNum = dicOn[key];
                    rcOn.MaxNumTxt = x.IntToStr(rcOn.MaxNum);
                    rcOn.NextNumTxt = x.IntToStr(rcOn.MaxNum + 1);
                    //粗放的等于当前日期
                    rcOn.GenDate = System.DateTime.Now;
                   
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in AutoId.GetMaxNumFromFldValue: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// 获得编号生产规则的列表
    /// </summary>
    /// <param name="designerId">设计者Id：如果大于0，则只返回所有人可编辑的和该设计者创建的编号生成规则</param>
    /// <param name="classId">如果不为0，则按分类过滤</param>
    /// <returns></returns>
    public ESStdAutoIds GetList(Int32 designerId = 0,Int32 classId=0)
    {
        // A non-zero classId filters on Path with like. With designerId 0 every rule is returned.
        // Otherwise two reads are combined: rules anyone may edit (OtherCanUpd 1), then the
        // designer's own rules (OtherCanUpd 0 and CreUId designerId). The second read passes true
        // as its last argument, which the summary above says returns both groups.
        ESStdAutoIds retXm = new ESStdAutoIds();
        ClearValuesAndFilter();
        if (classId!= 0)
        {
            MainTable.SetFilter("Path", classId,"like");
        }
        
        if (designerId==0)
        {
            if (!MainTable.GetList(false))
            {
                this.SetErr(MainTable.ErrInfo);
                return null;
            }
        }
        else
        {
            //所有用户都可管理的
            MainTable.SetFilter("OtherCanUpd", 1);
            if (!MainTable.GetList(false))
            {
                this.SetErr(MainTable.ErrInfo);
                return null;
            }
            //设计者自己创建的
            MainTable.SetFilter("OtherCanUpd", 0);
            MainTable.SetFilter("CreUId", designerId);
            if (!MainTable.GetList(false, "", "", true))
            {
                this.SetErr(MainTable.ErrInfo);
                return null;
            }
        }

        ESStdAutoId x = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            x = getBO_(i);
            // Rules are keyed by name, and every one is added with 0 as the third argument; GetAll
            // passes the rule id in that position.
            retXm.Add(x.Name, x,0);
        }
        return retXm;
    }
    /// <summary>
    /// 编号规则，可同时包含流水号记录和使用状态
    /// </summary>
    /// <param name="stdIds"></param>
    /// <param name="withrec"></param>
    /// <returns></returns>
    public ESStdAutoIds GetAll(string stdIds, bool withrec = false)
    {
        // Returns null for an empty id list. When withrec is set, ES_IdRec and ES_IdUsed are
        // loaded together with the tables named by SubTablesToGet_.
        if (string.IsNullOrEmpty(stdIds))
        {
            return null;
        }
        ClearValuesAndFilter();
        MainTable.SetFilterIn("StdId", stdIds, false,',');
        string addTbls = "";
        if (withrec)
        {
            addTbls = "ES_IdRec,ES_IdUsed";
            Pubfunc.f_appItemToList(this.SubTablesToGet_(), ref addTbls, ",", false);
        }
        if (!GetList(true, false, "", false, "", addTbls))
        {
            return null;
        }
        ESStdAutoIds retXm = new ESStdAutoIds();
        ESStdAutoId x = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            x = getBO_(i);
            if (withrec)
            {
                // The counter and used-number tables hold rows for every requested rule, so these
                // helpers pick out the rows whose StdId matches this rule.
                getIdRecs(ref x);
                getIdUseds(ref x);
            }
            retXm.Add(x.Name, x,x.Id);
        }
        return retXm;
    }
    #endregion
    /// <summary>
    /// 检查给定的流水号对应的记录Id是否使用过
    /// </summary>
    /// <param name="rcId"></param>
    /// <param name="stdId"></param>
    /// <param name="theId"></param>
    /// <returns></returns>
    internal bool checkUsedIn(string rcId, int stdId, string theId)
    {
        // True when theId of this rule was issued to record rcId and has been marked used (State
        // 2). A query error is thrown.
        BOTable tbl = SubTable("ES_IdUsed");
        tbl.ClearValuesAndFilter();
        tbl.SetFilter("TheId", theId);
        tbl.SetFilter("StdId", stdId);
        tbl.SetFilter("RcId", rcId);
        tbl.SetFilter("State", 2);
        if (!tbl.GetList(false))
        {
            ThrowError(tbl.ErrInfo);
        }
        return tbl.RecordNum > 0;
    }

    /// <summary>
    /// 更新一个规则中指定组成部分的固定文本
    /// </summary>
    /// <param name="id">规则ID</param>
    /// <param name="style">固定文本</param>
    /// <param name="partId">部分Id</param>
    internal void setAutoIdStyle(int id, string style, int partId)
    {
        // Loads rule id into the cache when a different rule is cached; a failed load throws error
        // 1512. Only the part whose PartId matches gets the new FixText, and nothing is saved. The
        // change affects later NewId calls that use the cached rule.
        if (this._StdAutoIdInfo.Id != id)
        {
            this._StdAutoIdInfo = this.GetOne(id);
        }
        if (this._StdAutoIdInfo == null)
        {
            ThrowError(1512);
        }
        foreach (CESType_IdPart part in this._StdAutoIdInfo.Parts)
        {
            if (part.PartId == partId)
            {
                part.FixText = style;
                break;
            }
        }
    }
    /// <summary>
    /// 重设流水号使用状态
    /// 
    /// state=1 的流水号移到空闲表
    /// state=2 的流水号改为 state=3（已抓出）
    /// </summary>
    /// <param name="stdId"></param>
    /// <param name="theIds">以Tab分隔的流水号</param>
    internal bool ReSetIdState(int stdId, string theIds)
    {
        // Takes tab-separated numbers. Reserved ones (State 1) go to the free pool and are deleted
        // from ES_IdUsed; used ones (State 2) move to state 3 under the current session id. Each
        // number gets a named parameter, and MakeSql renders the IN list for this DBMS. Example:
        // "A1\tA2" gives "TheId in (<theId0>,<theId1>)". The parameter set is then cleared, so the
        // statements run with only the rendered text.
        if (string.IsNullOrEmpty(theIds))
        {
            return true;
        }
        string[] theId = theIds.Split('\t');
        cESParams pms = new cESParams();
        string pName = "";
        string rtn = "";
        for (int i = 0; i < theId.Length; i++)
        {
            pName = string.Format("<theId{0}>", i);
            Pubfunc.f_appItemToList(pName, ref rtn, ",", false);
            DBHelper.SetCol(ref pms, pName, theId[i], ESDataTypes.otString);
        }
        rtn = string.Format("TheId in ({0})", rtn);
        rtn = SqlHelper.MakeSql(rtn, pms, m_oDba.DBMSType);
        pms.Clear();
        string sqlValue = "";
        bool bTrans = false;
        try
        {
            BeginTrans(ref bTrans);
            //先追加到空闲表，然后删除
            sqlValue = "insert into ES_IdDel(StdId,TheId,Prefix,Prefix_1,Ymd,Yy,Mm,Dd) select StdId,TheId,Prefix,Prefix_1,Ymd,Yy,Mm,Dd from ES_IdUsed where {0} and State=1 and not exists(select 1 from ES_IdDel where TheId=ES_IdUsed.TheId and StdId=ES_IdUsed.StdId)";
            sqlValue = string.Format(sqlValue, rtn);
            m_oDba.ExecSql(ref sqlValue, pms);
            //删除掉了state=1
            sqlValue = "delete from ES_IdUsed where {0} and State=1";
            sqlValue = string.Format(sqlValue, rtn);
            m_oDba.ExecSql(ref sqlValue, pms);
            //修改了state=2
            sqlValue = "update ES_IdUsed set state=3,sesId='{0}' where {1} and state=2";
            // The session id is quoted into the SQL text with single quotes doubled; a null
            // session id is written as ''.
            sqlValue = string.Format(sqlValue, (m_oConnState.loginInfo.sesId ?? "").Replace("'", "''"), rtn);
            m_oDba.ExecSql(ref sqlValue, pms);

            return CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESStdAutoIdRepo.FreeIds_: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// 从配置节点导入编号规则，并确保存在，返回编码规则的Id
    /// </summary>
    /// <param name="idXn"></param>
    /// <param name="idName"></param>
    /// <param name="bToAdd"></param>
    /// <returns></returns>
    internal int ImportOneIdNode(XmlElement idXn, string idName,ref Boolean bToAdd)
    {
        // An existing rule with this name wins: its Id is returned and bToAdd is left unchanged.
        // Otherwise the rule is built from the element's attributes, resolving ClassId from
        // classFullName, and saved with Add; a failed save throws the recorded error. Only a newly
        // created rule sets bToAdd from its GenAtSave flag.
        ESStdAutoId retXm = GetOne(idName);
        if (retXm != null)
        {
            return retXm.Id;
        }
        retXm = new ESStdAutoId();
        CESType_IdPart part = null;
        retXm.Name = Pubfunc.getNodeAttr(idXn, "Name", "");
        retXm.OtherCanUpd = Pubfunc.getNodeAttr(idXn, "otherCanDesign", 0) == 1;
        retXm.Pattern = Pubfunc.getNodeAttr(idXn, "Pattern", "");
        retXm.Reuse = (CESEnum_IdReuse)Pubfunc.getNodeAttr(idXn, "Reuse", 0);
        retXm.Sample = Pubfunc.getNodeAttr(idXn, "Sample", "");
        retXm.GenAtSave = Pubfunc.getNodeAttr(idXn, "GenAtSave", 0) == 1;
            
        retXm.ClassFullName = Pubfunc.getNodeAttr(idXn, "classFullName", "");
        if (!string.IsNullOrEmpty(retXm.ClassFullName))
        {
            ESStdClassRepo classRepo = new ESStdClassRepo();
            classRepo.Connect(this.m_oConnState, "", "");
            retXm.ClassId = classRepo.GetIdByFullName(retXm.ClassFullName, CESEnum_StdType.stdAutoId);
        }
        XmlElement valXn = (XmlElement)idXn.SelectSingleNode("StdVals");
        // Each child of StdVals becomes one part, and its Val attribute is read according to
        // partType: text for FixText, and an enum or int for sysVar, dateVar and Num. Other part
        // types keep only their partType and partId.
        foreach (XmlElement valXn2 in valXn.ChildNodes)
        {
            part = new CESType_IdPart();
            part.PartType = (CESEnum_IdPartType)Pubfunc.getNodeAttr(valXn2, "partType", 0);
            part.PartId = Pubfunc.getNodeAttr(valXn2, "partId", 0);
            switch (part.PartType)
            {
                case CESEnum_IdPartType.FixText:
                    part.FixText = Pubfunc.getNodeAttr(valXn2, "Val", "");
                    break;
                case CESEnum_IdPartType.sysVar:
                    part.SysVar = (CESEnum_IdSysVar)Pubfunc.getNodeAttr(valXn2, "Val", 0);
                    break;
                case CESEnum_IdPartType.dateVar:
                    part.YmdStyle = (CESEnum_YmdStyle)Pubfunc.getNodeAttr(valXn2, "Val", 0);
                    break;
                case CESEnum_IdPartType.Num:
                    part.NumLen = Pubfunc.getNodeAttr(valXn2, "Val", 0);
                    break;
            }
            retXm.Parts.Add(part);
        }
        if (!Add(ref retXm))
        {
            ThrowError(this.ErrInfo);
        }
        bToAdd=retXm.GenAtSave;
        return retXm.Id;
    }

    /// <summary>
    /// 重置指定规则的所有流水号记录
    /// </summary>
    /// <param name="ids"></param>
    /// <returns></returns>
    public bool ResetAutoId(string ids)
    {
        // Deletes the counters, the free pool and the issued-number records of the comma-separated
        // rule ids in one transaction. The rule definitions themselves stay. A failed delete
        // returns false, and EndTrans in finally ends the transaction.
        bool bTrans = false;
        try
        {
            BeginTrans(ref bTrans);

            BOTable tbl = this.SubTable("ES_IdRec");
            tbl.ClearFilter();
            tbl.SetFilterIn("StdId", ids,false,',');
            if (!tbl.Delete(true))
            {
                this.SetErr(tbl.ErrInfo);
                return false;
            }
           
            tbl = this.SubTable("ES_IdDel");
            tbl.ClearFilter();
            tbl.SetFilterIn("StdId", ids,false,',');
            if (!tbl.Delete(true))
            {
                this.SetErr(tbl.ErrInfo);
                return false;
            }
           
            tbl = this.SubTable("ES_IdUsed");
            tbl.ClearFilter();
            tbl.SetFilterIn("StdId", ids,false,',');
            if (!tbl.Delete(true))
            {
                this.SetErr(tbl.ErrInfo);
                return false;
            }

            return CommitTrans(ref bTrans);
        }
        finally
        {
            EndTrans(bTrans);
        }
    }
    #region 导入相关方法
    /// <summary>
    /// 获得所有流水号记录
    /// </summary>
    /// <param name="stdIds"></param>
    /// <returns></returns>
    public IESRecordset GetIdRecRecords(string stdIds)
    {
        // Returns the counter rows of the given rules joined with each rule's StdName, for export.
        // An empty list becomes "0". Each id is quoted after doubling single quotes, so "3,5"
        // becomes '3','5'. A database error is thrown, caught, recorded, and null is returned.
        try
        {
            if(string.IsNullOrEmpty(stdIds))
            {
                stdIds = "0";
            }
            string[] stdIdss = stdIds.Replace("'", "''").Split(',');
            stdIds = string.Join("','", stdIdss);
            stdIds = "'" + stdIds + "'";
            BOTable tbl = this.SubTable("ES_IdRec");
            string flds = tbl.FldNames(EnumFldPrefix.tableName);
            flds += ",ES_FillStd.StdName";
            string sql = string.Format(" select {0} from ES_IdRec join ES_FillStd on ES_IdRec.StdId = ES_FillStd.StdId where ES_FillStd.StdId in ({1}) ", flds, stdIds);
            cESParams pms = new cESParams();
            IESRecordset rst = this.dba.ExecQuery(sql, pms);
            if (dba.errNumber != 0)
            {
                ThrowError(dba.errDescription);
            }
            return rst;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return null;
        }
    }

    /// <summary>
    /// Maps rule names to ids, keeping the first id when a name appears more than once. Filters
    /// already set on the main table also apply; ImportData clears them before calling.
    /// </summary>
    Dictionary<string, int> getStdInfoByName(string names)
    {
        this.MainTable.SetFilterIn("StdName",names, false,',');
        this.MainTable.GetList(true, "StdId,StdName", "");
        Dictionary<string, int> dt = new Dictionary<string, int>();
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            if (!dt.ContainsKey(this.MainTable.GetFldValue<string>("StdName", i)))
            { dt.Add(this.MainTable.GetFldValue<string>("StdName", i), this.MainTable.GetFldValue<int>("StdId", i)); }
        }
        return dt;
    }
    /// <summary>
    /// 导入数据
    /// 1--按编号规则名取得规则Id
    /// 2--表中已存在的前缀，更新较大的最大编号到数据库
    /// 3--新增不存在的前缀和最大编号到数据库中
    /// </summary>
    /// <param name="shNames"></param>
    /// <param name="datas"></param>
    /// <param name="stdNames"></param>
    /// <returns></returns>
    public bool ImportData(string[] shNames, object[] datas, string stdNames)
    {
        // Imports counters from the sheets named ES_IdRec. In each sheet, row index 1 holds field
        // names, data starts at row index 2, and columns start at index 1. A StdName missing from
        // the name lookup throws KeyNotFoundException, which is caught and returns false. Existing
        // counters are raised only when the imported MaxNum is larger, and new StdId and Prefix
        // pairs are inserted. Example: existing (7,"A",50) with imported (7,"A",40) stays at 50,
        // while an imported (7,"B",3) is added.
        bool bTrans = false;
        try 
        {
            BeginTrans(ref bTrans);
            this.ClearValuesAndFilter();
            object[,] data = null;
            int column = -1;
            BOTable tbl = null;
            string stdIds = "";
            Dictionary<string, int> dict = this.getStdInfoByName(stdNames);
            foreach (KeyValuePair<string,int> s in dict )
            {
                Pubfunc.f_appItemToList(s.Value.ToString(), ref stdIds, ",", false);
            }
            List<CESType_IdRec> recs = new List<CESType_IdRec>();
            string fldName = "";
            for (int j = 0; j < shNames.Length; j++)
            {
                if (shNames[j] == "ES_IdRec")
                {
                    data = (object[,])datas[j];
                    int row = data.GetLength(0);
                    column = data.GetLength(1);
                    for (int r = 2; r < row; r++)
                    {
                        CESType_IdRec rec = new CESType_IdRec();
                        for (int c = 1; c < column; c++)
                        {
                            fldName = data[1, c].ToString();
                            if (fldName.ToLower() == "stdname")
                            {
                                rec.StdId = dict[data[r, c].ToString()];
                            }
                            else if (fldName.ToLower() == "prefix")
                            {
                                rec.Prefix = data[r, c].ToString();
                            }
                            else if (fldName.ToLower() == "maxnum")
                            {
                                rec.MaxNum = int.Parse(data[r, c].ToString());
                            }
                            else if (fldName.ToLower() == "gendate")
                            {
                                rec.GenDate = (DateTime)data[r, c];
                            }
                        }
                        recs.Add(rec);
                    }
                }
            }
            tbl = this.SubTable("ES_IdRec");
            tbl.SetFilterIn("StdId", stdIds,false,',');
            if (!tbl.GetList(false, "")) 
            {
                ThrowError(tbl.ErrInfo);
            }
            for (int j = 0; j < tbl.RecordNum; j++)
            {
                CESType_IdRec rec = getIdRec(j);
                // Matched import rows are removed from recs, walking backwards so RemoveAt does
                // not shift unvisited items. What remains in recs afterwards are the new pairs to
                // insert.
                for (int k = recs.Count - 1; k >= 0; k--)
                {
                    if (rec.StdId == recs[k].StdId && rec.Prefix == recs[k].Prefix)
                    {
                        if (rec.MaxNum < recs[k].MaxNum)
                        {
                            tbl.SetFldValue("MaxNum", recs[k].MaxNum, j,false);
                        }
                        recs.RemoveAt(k);
                    }
                }
            }
            // Existing rows are matched on StdId and Prefix, and only MaxNum is written.
            if (!tbl.Update2DB(-1, "StdId,Prefix","MaxNum")) 
            {
                return false;
            }
            // The table is cleared so that only the remaining new counters, placed in rows 0
            // onward, are inserted by Add2DB.
            tbl.ClearValuesAndFilter();
            for (int j = 0; j < recs.Count; j++)
            {
                setBO_Rec(recs[j], j);
            }

            if (!tbl.Add2DB(-1, "", true)) 
            {
                ThrowError(tbl.ErrInfo);
            }
            return CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally 
        {
            EndTrans(bTrans);
        }
    }
    #endregion

    #region 内部模块方法
    /// <summary>
    /// 释放记录中已不再使用的流水号
    /// </summary>
    /// <param name="flds"></param>
    /// <param name="rcId"></param>
    /// <param name="IsWi"></param>
    public void FreeUsed_(List<ESRtField> flds, string rcId, bool IsWi)
    {
        // For each field bound to a rule, returns the numbers issued to record rcId whose value no
        // longer appears in the field's data table to the free pool. The check matches the field
        // column to TheId and ExcelServerRcId to RcId; when IsWi is set, the table with the _wi
        // suffix is checked instead. Rows are copied into ES_IdDel and then deleted from
        // ES_IdUsed, whatever their state, all in one transaction on m_oDba. The transaction is
        // rolled back and the exception rethrown on failure.
        string sqlValue = "";
        cESParams pSqlValue = new cESParams();
        string rcIdSql = (rcId ?? "").Replace("'", "''");
        m_oDba.BeginTrans();
        try
        {
        string dtName = "";
        for(int i=0;i<flds.Count;i++)
        {
            // A non-empty DtRefName is used as the table name as it stands; otherwise DtName is
            // wrapped in the DBMS's identifier brackets. Only the non-IsWi branch uses this value.
            dtName =flds[i].DtRefName ==""? SqlHelper.AddSquareBrackets(flds[i].DtName,this.dba.DBMSType) :flds[i].DtRefName;
            if (IsWi)
            {
                sqlValue = @" insert into ES_IdDel(StdId,TheId,Prefix,Prefix_1,Ymd,Yy,Mm,Dd)
                     select StdId,TheId,Prefix,Prefix_1,Ymd,Yy,Mm,Dd from ES_IdUsed where ES_IdUsed.StdId = {3} and ES_IdUsed.RcId = '{0}' and not exists(
                        select 1 from {1} where {1}.{2} = ES_IdUsed.TheId and {1}.ExcelServerRcId = ES_IdUsed.RcId) ";
                // The record id goes into the SQL text quoted, with single quotes doubled. The
                // rule id, table name and column name come from the field definition.
                sqlValue = string.Format(sqlValue, rcIdSql, SqlHelper.AddSquareBrackets(flds[i].DtName+"_wi",this.dba.DBMSType),flds[i].RealName,flds[i].StdId);
                m_oDba.ExecSql(ref sqlValue, pSqlValue);
                sqlValue = @"delete from ES_IdUsed where ES_IdUsed.StdId = {3} and ES_IdUsed.RcId = '{0}' and not exists(select 1 from {1} where {1}.{2} 
                            = ES_IdUsed.TheId and {1}.ExcelServerRcId = ES_IdUsed.RcId)";
                sqlValue = string.Format(sqlValue, rcIdSql, SqlHelper.AddSquareBrackets(flds[i].DtName + "_wi", this.dba.DBMSType), flds[i].RealName, flds[i].StdId);
                m_oDba.ExecSql(ref sqlValue, pSqlValue);
            }
            else
            {
                sqlValue = @" insert into ES_IdDel(StdId,TheId,Prefix,Prefix_1,Ymd,Yy,Mm,Dd)
                     select StdId,TheId,Prefix,Prefix_1,Ymd,Yy,Mm,Dd from ES_IdUsed where ES_IdUsed.StdId = {3} and ES_IdUsed.RcId = '{0}' and not exists(
                        select 1 from {1} where {1}.{2} = ES_IdUsed.TheId and {1}.ExcelServerRcId = ES_IdUsed.RcId) ";
                sqlValue = string.Format(sqlValue, rcIdSql, dtName, flds[i].RealName, flds[i].StdId);
                m_oDba.ExecSql(ref sqlValue, pSqlValue);
                sqlValue = @"delete from ES_IdUsed where ES_IdUsed.StdId = {3} and ES_IdUsed.RcId = '{0}' and not exists(select 1 from {1} where {1}.{2}
                            = ES_IdUsed.TheId and {1}.ExcelServerRcId = ES_IdUsed.RcId)";
                sqlValue = string.Format(sqlValue, rcIdSql, dtName, flds[i].RealName, flds[i].StdId);
                m_oDba.ExecSql(ref sqlValue, pSqlValue);
            }
        }
        m_oDba.CommitTrans();
        }
        catch
        {
            m_oDba.RollbackTrans();
            throw;
        }
    }
    #endregion

}
