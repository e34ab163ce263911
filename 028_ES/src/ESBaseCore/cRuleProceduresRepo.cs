/*
 * Maps rule-procedure records between the ES_Rules main table, its one-to-one ES_RuleProcedure row
 * and several one-to-many child tables, and the cRuleProcedure object that callers work with.
 * Init_ declares the tables, the fields and the RuleId foreign keys. _GetBO and its three helpers
 * turn a loaded row into an object, and _SetBO writes an object back into the table buffers before
 * Add, Update or CheckUnique. Add and Update compile the rule's specs, raise its version, log the
 * action and commit between BeginTrans and EndTrans. The XML import and _ReplaceSpecs both end in
 * Add or Update, and GetSqlObjectInfo reads a database procedure's or function's metadata and
 * result columns into a rule.
 */
using System;
using System.Text;
using System.Xml;
using System.Linq;
using CLDBCommon;
using Newtonsoft.Json;


namespace ESBaseCore
{
    /// <summary>
    /// Every public read and write here uses the MainTable and SubTable buffers of cRuleBaseRepo.
    /// Each entry point therefore starts by clearing values or filters, and any method that reads
    /// rows by index must finish reading before another method clears them.
    /// </summary>
    public class cRuleProceduresRepo: cRuleBaseRepo
    {
        /// <summary>
        /// The table layout comes entirely from Init_, so a new repository is ready for queries as
        /// soon as it is constructed.
        /// </summary>
        public cRuleProceduresRepo()
        {
            Init_();
        }

        /// <summary>
        /// Order matters here. The main table must exist before fields, keys and sub-tables are
        /// attached to it, and each AddFk refers to the sub-table created just above it. The field
        /// names given here are the exact strings that _GetBO, _SetBO and the filters look up, so
        /// renaming one means changing every string use below.
        /// </summary>
        protected override void Init_()
        {
            // Binds the main table to ES_Rules and ES_v_RuleProcedure. "RtId,AppOrder" names the
            // same pair of columns that _GetMaxAppOrder filters and sorts on when it numbers a new
            // rule.
            SetMainTable("ES_Rules", "ES_v_RuleProcedure", "", "", "RtId,AppOrder", "");
            // In the first group of main-table fields, RuleId is the only one declared with the
            // trailing true argument. Every sub-table links back to it through a cascading RuleId
            // foreign key.
            AddFldInMain("RuleId", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            AddFldInMain("RtId", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);

            AddFldInMain("RuleName", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_Rules_RuleName), "", 100);

            AddFldInMain("RuleDesc", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            AddFldInMain("RuleType", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("RuleSpec", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("AppOrder", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("Op", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            AddFldInMain("FilterCond", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // _GetBO first reads this comma-separated list into WftIds, and _GetWftIds then
            // replaces that value with the list rebuilt from ES_WftRules rows.
            AddFldInMain("TIds", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
            AddFldInMain("CreTime", ESDataTypes.eDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("CreUId", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("CreUName", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            AddFldInMain("UpdTime", ESDataTypes.eDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("UpdUId", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("UpdUName", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            AddFldInMain("Ver", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("UseIsNull", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("RuleRemark", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
            AddFldInMain("UnFilterBeforeClear", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            // From here down to DistinctFromSelf every field uses the longer argument form, and
            // most of them are also columns of ES_RuleProcedure below. _GetBO reads all of them
            // through MainTable, but _SetBO writes the procedure-specific ones, such as
            // ProcedureName, RttIdDest and the fill flags, only into the ES_RuleProcedure
            // sub-table.
            AddFldInMain("ProcedureName", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true); //存储过程名称
            AddFldInMain("SqlObjectType", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true); //存储过程类型
            AddFldInMain("RecordsetCols", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("RttIdDest", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true); //目标表类型
            AddFldInMain("SDts", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true); //附加表集，数据表间附加条件
            AddFldInMain("JoinCond", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true); //表间附加条件
            // AppHide, AppMenu and AppVBA pass false where the neighbouring fields pass true.
            // Unlike those fields, _SetBO writes them straight into the main table as 1 or 0.
            AddFldInMain("AppHide", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, false);
            AddFldInMain("AppMenu", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, false);
            AddFldInMain("AppVBA", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, false);
            AddFldInMain("IfClearDataFld", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true); //操作0,不清空，1，清空
            AddFldInMain("IfDelRow", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true); //为清空，操作，0，保留数据行，1，删除数据行
            AddFldInMain("FillIfNotMatch", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true); //匹配失败时0，不更新，1，更新
            AddFldInMain("FillAtTop", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true); //0,下方新增，1，上方新增
            AddFldInMain("DtName", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("Style", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true); //目标表类型
            AddFldInMain("HInterval", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true); //Hour Interval
            AddFldInMain("IntervalUnit", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("StartCondText", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("StartCondSpec", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("StopCondText", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("StopCondSpec", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("StopCondJudgeAt", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true);
            // ExecCond is the only field in this group given an explicit size of 1500 and the full
            // argument list. _SetBO writes it to the main table next to RuleRemark.
            AddFldInMain("ExecCond", ESDataTypes.eText, "", "", 1500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DistinctFromSelf", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true);

            // Registers RtId plus RuleName as a combined key of the main table. GetOne(name, rtId)
            // looks rules up by this same pair.
            MainTable.AddAk("RtId,RuleName");

            // A one-to-one child keyed by RuleId. _SetBO always fills exactly row 0 of it and
            // passes x.OldId along with x.RuleId for the key column.
            AddSubTable("ES_RuleProcedure", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One);
            AddFldInSub("ES_RuleProcedure", "RuleId", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            AddFldInSub("ES_RuleProcedure", "RttIdDest", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_RuleProcedure", "SDts", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
            AddFldInSub("ES_RuleProcedure", "JoinCond", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000);

            AddFldInSub("ES_RuleProcedure", "HInterval", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_RuleProcedure", "IntervalUnit", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_RuleProcedure", "StartCondText", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            AddFldInSub("ES_RuleProcedure", "StartCondSpec", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            AddFldInSub("ES_RuleProcedure", "StopCondText", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            AddFldInSub("ES_RuleProcedure", "StopCondSpec", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            AddFldInSub("ES_RuleProcedure", "StopCondJudgeAt", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            // The declared sizes 500 and 4000 apply to the procedure name and to the
            // comma-separated RecordsetCols list that GetSqlObjectInfo builds from the names of
            // the result columns.
            AddFldInSub("ES_RuleProcedure", "ProcedureName", ESDataTypes.eText, "", "", 500); //存储过程名称
            AddFldInSub("ES_RuleProcedure", "SqlObjectType", ESDataTypes.eInteger, "", "", 0); //存储过程类型
            AddFldInSub("ES_RuleProcedure", "RecordsetCols", ESDataTypes.eText, "", "", 4000);

            AddFldInSub("ES_RuleProcedure", "IfClearDataFld", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id)); //操作0,不清空，1，清空
            AddFldInSub("ES_RuleProcedure", "IfDelRow", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id)); //为清空，操作，0，保留数据行，1，删除数据行
            AddFldInSub("ES_RuleProcedure", "FillIfNotMatch", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id)); //匹配失败时0，不更新，1，更新
            AddFldInSub("ES_RuleProcedure", "FillAtTop", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id)); //0,下方新增，1，上方新增
            AddFldInSub("ES_RuleProcedure", "DistinctFromSelf", ESDataTypes.eInteger);
            AddFldInSub("ES_RuleProcedure", "UpdTime", ESDataTypes.eDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // Declared with cascade, the same delete action that every child table below uses for
            // its RuleId link.
            AddFk("ES_RuleProcedure", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade);

            // A one-to-many child, with "Num" passed as the last argument. Num is the 1-based
            // position that GetSqlObjectInfo assigns in the order the catalog returns the
            // parameters.
            AddSubTable("ES_RuleProcedureParam", "ES_v_RuleProcedureParam", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "Num");
            AddFldInSub("ES_RuleProcedureParam", "RuleId", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            AddFldInSub("ES_RuleProcedureParam", "Name", ESDataTypes.eText, "", "", 100, true);
            AddFldInSub("ES_RuleProcedureParam", "DataType", ESDataTypes.eText, "", "", 100);
            AddFldInSub("ES_RuleProcedureParam", "L", ESDataTypes.eInteger);
            AddFldInSub("ES_RuleProcedureParam", "D", ESDataTypes.eInteger);
            AddFldInSub("ES_RuleProcedureParam", "IsOutput", ESDataTypes.eInteger);
            AddFldInSub("ES_RuleProcedureParam", "InputExpr", ESDataTypes.eText, "", "", 4000);
            AddFldInSub("ES_RuleProcedureParam", "Num", ESDataTypes.eInteger);
            AddFldInSub("ES_RuleProcedureParam", "RtfIdDest", ESDataTypes.eInteger);
            AddFldInSub("ES_RuleProcedureParam", "UpdTime", ESDataTypes.eDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // FldName and BaseType use the longer argument form and are only read, by
            // _GetProcedureParam into the parameter's FillItem. _SetBO writes RtfIdDest for each
            // parameter but not these two.
            AddFldInSub("ES_RuleProcedureParam", "FldName", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_RuleProcedureParam", "BaseType", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true);

            AddFk("ES_RuleProcedureParam", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade);

            // Each fill-item row pairs a destination field id (RtfIdDest) with an Expr and an Op.
            // Like the parameters, this child is one-to-many and passes "Num".
            AddSubTable("ES_RuleFill", "ES_v_RuleFill", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "Num");
            AddFldInSub("ES_RuleFill", "RuleId", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            AddFldInSub("ES_RuleFill", "RtfIdDest", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInSub("ES_RuleFill", "Expr", ESDataTypes.eText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 5000);
            AddFldInSub("ES_RuleFill", "Op", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_RuleFill", "Num", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_RuleFill", "Locked", ESDataTypes.eInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_RuleFill", "UpdTime", ESDataTypes.eDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            // These five columns use the longer argument form. _GetFillManner reads all of them,
            // while _SetBO writes only RuleId, RtfIdDest, Expr, Op, Num and a constant Locked of
            // 0.
            AddFldInSub("ES_RuleFill", "FldName", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_RuleFill", "BaseType", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_RuleFill", "HeadMark", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_RuleFill", "SheetId", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true); 
            AddFldInSub("ES_RuleFill", "SpecialBaseType", ESDataTypes.eInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFk("ES_RuleFill", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade);

            // Holds one row per id in the rule's comma-separated WftIds. TName is only read, and
            // _GetWftIds joins it into WftNames.
            AddSubTable("ES_WftRules", "ES_v_WftRules", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
            AddFldInSub("ES_WftRules", "RuleId", ESDataTypes.eText);
            AddFldInSub("ES_WftRules", "TId", ESDataTypes.eInteger);
            AddFldInSub("ES_WftRules", "TName", ESDataTypes.eText, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_WftRules", "UpdTime", ESDataTypes.eDateTime);
            AddFk("ES_WftRules", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade);

            // The four ES_RuleRel_* children are only written, by _SetBO from the comma-separated
            // lists in x.Rela; _GetBO does not read them back into the object.
            AddSubTable("ES_RuleRel_Dt", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
            AddFldInSub("ES_RuleRel_Dt", "RuleId", ESDataTypes.eText, "", "", 20);
            AddFldInSub("ES_RuleRel_Dt", "DtId", ESDataTypes.eInteger);
            AddFldInSub("ES_RuleRel_Dt", "UpdTime", ESDataTypes.eDateTime);
            AddFk("ES_RuleRel_Dt", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade);

            AddSubTable("ES_RuleRel_DtFld", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
            AddFldInSub("ES_RuleRel_DtFld", "RuleId", ESDataTypes.eText, "", "", 20);
            AddFldInSub("ES_RuleRel_DtFld", "FldId", ESDataTypes.eInteger);
            AddFldInSub("ES_RuleRel_DtFld", "UpdTime", ESDataTypes.eDateTime);
            AddFk("ES_RuleRel_DtFld", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade);

            AddSubTable("ES_RuleRel_Rtts", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
            AddFldInSub("ES_RuleRel_Rtts", "RuleId", ESDataTypes.eText, "", "", 20);
            AddFldInSub("ES_RuleRel_Rtts", "RttId", ESDataTypes.eInteger);
            AddFldInSub("ES_RuleRel_Rtts", "UpdTime", ESDataTypes.eDateTime);
            AddFk("ES_RuleRel_Rtts", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade);

            AddSubTable("ES_RuleRel_Rtfs", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
            AddFldInSub("ES_RuleRel_Rtfs", "RuleId", ESDataTypes.eText, "", "", 20);
            AddFldInSub("ES_RuleRel_Rtfs", "RtfId", ESDataTypes.eInteger);
            AddFldInSub("ES_RuleRel_Rtfs", "UpdTime", ESDataTypes.eDateTime);
            AddFk("ES_RuleRel_Rtfs", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade);
        }

        /// <summary>
        /// Builds one object from the main-table row at index and from the sub-table rows with the
        /// same RuleId, which lets GetList call it for every index after one load. ExistsInDB is
        /// set to true. OldId and RuleName_0 keep the loaded key and name, so that _SetBO can pass
        /// both the current and the loaded values when the rule is saved.
        /// </summary>
        protected cRuleProcedure _GetBO(int index = 0)
        {
            cRuleProcedure x = new cRuleProcedure();
            x.ExistsInDB = true;
            x.RuleId = MainTable.GetFldValue<string>("RuleId", index);
            x.OldId = x.RuleId;
            x.RtId = MainTable.GetFldValue<string>("RtId", index);
            x.RuleName = MainTable.GetFldValue<string>("RuleName", index);
            x.RuleName_0 = x.RuleName;
            x.RuleDesc = MainTable.GetFldValue<string>("RuleDesc", index);
            x.RuleType = (Enum_RuleType)MainTable.GetFldValue<int>("RuleType", index);
            x.RuleSpec = MainTable.GetFldValue<string>("RuleSpec", index);
            x.AppOrder = MainTable.GetFldValue<int>("AppOrder", index);
            x.Op = MainTable.GetFldValue<string>("Op", index);
            x.FilterCond = MainTable.GetFldValue<string>("FilterCond", index);
            x.WftIds = MainTable.GetFldValue<string>("TIds", index);
            x.CreTime = MainTable.GetFldValue<DateTime>("CreTime", index);
            x.CreUid = MainTable.GetFldValue<int>("CreUId", index);
            x.CreUName = MainTable.GetFldValue<string>("CreUName", index);
            x.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", index);
            x.UpdUid = MainTable.GetFldValue<int>("UpdUId", index);
            x.UpdUName = MainTable.GetFldValue<string>("UpdUName", index);
            x.Ver = MainTable.GetFldValue<int>("Ver", index);
            // Integer flags are converted in two ways. Here and in the FillManner flags any
            // non-zero value is true, while AppHide, AppVBA and AppMenu are true only for exactly
            // 1. A stored 2 therefore reads as true for UseIsNull but as false for AppHide.
            x.UseIsNull = ((MainTable.GetFldValue<int>("UseIsNull", index) == 0 ? false : true));
            x.DistinctFromSelf = ((MainTable.GetFldValue<int>("DistinctFromSelf", index) == 0 ? false : true));
            x.Dts = MainTable.GetFldValue<string>("SDts", index);
            x.JoinCond = MainTable.GetFldValue<string>("JoinCond", index);
            x.AppHide = (MainTable.GetFldValue<int>("AppHide", index) == 1);
            x.AppVBA = (MainTable.GetFldValue<int>("AppVBA", index) == 1);
            x.AppMenu = (MainTable.GetFldValue<int>("AppMenu", index) == 1);


            // The scheduling and condition fields, like RuleType above, are cast straight from
            // stored integers into their enums with no range check, so an unknown number becomes
            // an undefined enum value.
            x.HInterval = MainTable.GetFldValue<int>("HInterval", index);
            x.IntervalUnit = (CESEnum_TimeUnit)MainTable.GetFldValue<int>("IntervalUnit", index);
            x.StartCondText = MainTable.GetFldValue<string>("StartCondText", index);
            x.StartCondSpec = MainTable.GetFldValue<string>("StartCondSpec", index);
            x.StopCondText = MainTable.GetFldValue<string>("StopCondText", index);
            x.StopCondSpec = MainTable.GetFldValue<string>("StopCondSpec", index);
            x.StopCondJudgeAt = (CESEnum_RuleQryStopCondJudgeAt)MainTable.GetFldValue<int>("StopCondJudgeAt", index);
            

            x.RuleRemark = MainTable.GetFldValue<string>("RuleRemark", index);
            x.ExecCond = MainTable.GetFldValue<string>("ExecCond", index);

            x.SqlObjectInfo.Name = MainTable.GetFldValue<string>("ProcedureName", index);
            x.SqlObjectInfo.Type = (Enum_SqlObjectType)MainTable.GetFldValue<int>("SqlObjectType", index);
            x.SqlObjectInfo.RecordsetCols = MainTable.GetFldValue<string>("RecordsetCols", index);
            x.RttIdDest = MainTable.GetFldValue<int>("RttIdDest", index);
            x.DtNameDest = MainTable.GetFldValue<string>("DtName", index);
            x.DestTabStyle = (CESEnum_TabStyle)MainTable.GetFldValue<int>("Style", index);
            x.FillManner.IfClearDataFld = MainTable.GetFldValue<int>("IfClearDataFld", index) == 0 ? false : true;
            x.FillManner.IfDelRow = MainTable.GetFldValue<int>("IfDelRow", index) == 0 ? false : true;
            x.FillManner.FillIfNotMatch = MainTable.GetFldValue<int>("FillIfNotMatch", index) == 0 ? false : true;
            x.FillManner.FillAtTop = MainTable.GetFldValue<int>("FillAtTop", index) == 0 ? false : true;
            x.FillManner.UnFilterBeforeClear = MainTable.GetFldValue<int>("UnFilterBeforeClear", index) == 0 ? false : true;

            // The helpers run after the row fields because _GetWftIds overwrites the WftIds just
            // read from TIds, and _GetFillManner adds items to the FillManner whose flags were set
            // above.
            _GetWftIds(ref x);
            _GetFillManner(ref x);
            _GetProcedureParam(ref x);

            return x;
        }

        /// <summary>
        /// Joins the TId and TName values of this rule's ES_WftRules rows into two parallel
        /// comma-separated strings. Each value is added with a leading comma, and the first
        /// character is cut off at the end: TIds 4 and 9 build ",4,9", which becomes "4,9". With no
        /// matching rows both strings stay empty and WftIds becomes "".
        /// </summary>
        private void _GetWftIds(ref cRuleProcedure x)
        {
            string tIds = "";
            string tNames = "";
            BOTable dt = SubTable("ES_WftRules");
            for (int i = 0; i < dt.RecordNum; i++)
            {
                if (dt.GetFldText("RuleId", i) != x.RuleId) continue;
                tIds = tIds + "," + dt.GetFldText("TId", i);
                tNames = tNames + "," + dt.GetFldText("TName", i);
            }
            // Both strings grow once per matching row, so checking tIds alone is enough to know
            // that tNames also starts with a comma.
            if (!string.IsNullOrEmpty(tIds))
            {
                tIds = tIds.Substring(1);
                tNames = tNames.Substring(1);
            }
            x.WftIds = tIds;
            x.WftNames = tNames;
        }
        /// <summary>
        /// Rebuilds this rule's fill items from ES_RuleFill and skips rows that belong to other
        /// rules loaded in the same list. Add receives the Expr, the item and 0, and
        /// MakeDesc(false) runs once after all rows are in.
        /// </summary>
        private void _GetFillManner(ref cRuleProcedure x)
        {  
            BOTable dt = SubTable("ES_RuleFill");
            ESRuleQry_FillItem r;
            for (int i = 0; i < dt.RecordNum; i++)
            {
                if (dt.GetFldText("RuleId", i) != x.RuleId) continue;
                r = new ESRuleQry_FillItem();
                r.RtfIdDest = dt.GetFldValue<int>("RtfIdDest", i);
                r.Expr = dt.GetFldValue<string>("Expr", i);
                r.Op = (Enum_RuleFillOp)dt.GetFldValue<int>("Op", i);
                r.Num = dt.GetFldValue<int>("Num", i);
                r.FldName = dt.GetFldValue<string>("FldName", i);
                r.BaseType = (CESEnum_BaseType)dt.GetFldValue<int>("BaseType", i);
                r.HeadMark = dt.GetFldValue<int>("HeadMark", i);
                r.SheetId = dt.GetFldValue<int>("SheetId", i);
                r.SpecialBaseType = (CESEnum_SpecialBaseType)dt.GetFldValue<int>("SpecialBaseType", i);
                 
                x.FillManner.Add(r.Expr, r, 0);
            }
            x.FillManner.MakeDesc(false);
        }

        /// <summary>
        /// Rebuilds the rule's parameter set from the ES_RuleProcedureParam rows with the same
        /// RuleId. IsOutput is true only for a stored 1. The destination field id, name and base
        /// type go into the parameter's FillItem, not onto the parameter itself, and MakeDesc runs
        /// once after every parameter has been added.
        /// </summary>
        private void _GetProcedureParam(ref cRuleProcedure x)
        {
            BOTable dt = SubTable("ES_RuleProcedureParam");
            ESRuleProcedure_Param p;
            for (int i = 0; i < dt.RecordNum; i++)
            {
                if (dt.GetFldText("RuleId", i) != x.RuleId) continue;
                p = new ESRuleProcedure_Param();
                p.Name = dt.GetFldValue<string>("Name", i);
                p.DataType = dt.GetFldValue<string>("DataType", i);
                p.L = dt.GetFldValue<int>("L", i);
                p.D = dt.GetFldValue<int>("D", i);
                p.IsOutput = dt.GetFldValue<int>("IsOutput", i) == 1;
                p.InputExpr = dt.GetFldValue<string>("InputExpr", i);
                p.Num = dt.GetFldValue<int>("Num", i);
                p.FillItem.RtfIdDest = dt.GetFldValue<int>("RtfIdDest", i);
                p.FillItem.FldName = dt.GetFldValue<string>("FldName", i);
                p.FillItem.BaseType = (CESEnum_BaseType)dt.GetFldValue<int>("BaseType", i);
                x.ParamSet.Add(p);
            }
            x.ParamSet.MakeDesc();
        }

        /// <summary>
        /// /!!! 分setBO与SetBO
        /// </summary>
        protected void _SetBO(cRuleProcedure x)
        {
            // ClearValues empties the buffers first, so nothing a previous read left in MainTable
            // or the sub-tables is saved with this rule. Callers must therefore finish any
            // index-based reading before calling this method. All main-table and one-to-one values
            // go to row 0, and child rows are numbered from 0 in list order.
            ClearValues();
            int index = 0;
            // RuleId and RuleName are written with their loaded values (OldId, RuleName_0) as well
            // as their current ones, while RtId passes the same value for both.
            MainTable.SetFldValue("RuleId", x.RuleId, x.OldId, index, null);
            MainTable.SetFldValue("RtId", x.RtId, x.RtId, index, null);
            MainTable.SetFldValue("RuleName", x.RuleName, x.RuleName_0, index, null);
            MainTable.SetFldValue("RuleDesc", x.RuleDesc, index);
            MainTable.SetFldValue("RuleType", x.RuleType, index);
            MainTable.SetFldValue("RuleSpec", x.RuleSpec, index);
            MainTable.SetFldValue("AppOrder", x.AppOrder, index);
            MainTable.SetFldValue("Op", x.Op, index);
            MainTable.SetFldValue("FilterCond", x.FilterCond, index);
            MainTable.SetFldValue("TIds", x.WftIds, index);
            MainTable.SetFldValue("CreTime", x.CreTime, index);
            MainTable.SetFldValue("CreUId", x.CreUid, index);
            MainTable.SetFldValue("CreUName", x.CreUName, index);
            MainTable.SetFldValue("UpdTime", x.UpdTime, index);
            MainTable.SetFldValue("UpdUId", x.UpdUid, index);
            MainTable.SetFldValue("UpdUName", x.UpdUName, index);
            MainTable.SetFldValue("Ver", x.Ver, index);
            MainTable.SetFldValue("UseIsNull", x.UseIsNull ? 1 : 0, index);
            MainTable.SetFldValue("AppHide", x.AppHide ? 1 : 0, index);
            MainTable.SetFldValue("AppMenu", x.AppMenu ? 1 : 0, index);
            MainTable.SetFldValue("AppVBA", x.AppVBA ? 1 : 0, index);
            MainTable.SetFldValue("RuleRemark", x.RuleRemark, index);
            MainTable.SetFldValue("ExecCond", x.ExecCond, index);
            MainTable.SetFldValue("UnFilterBeforeClear", x.FillManner.UnFilterBeforeClear ? 1 : 0, index);

            BOTable dt = null;

            // WftIds must be digits separated by commas. "3,7" writes rows 0 and 1 with TId 3 and
            // 7, but an empty entry, as in "3,,7", makes int.Parse throw; Add, Update and
            // CheckUnique catch that and report it as an error.
            if (!string.IsNullOrEmpty(x.WftIds))
            {
                dt = SubTable("ES_WftRules");
                string[] a = x.WftIds.Split(',');
                for (int i = 0; i < a.Length; i++)
                {
                    dt.SetFldValue("TId", int.Parse(a[i]), i);
                    dt.SetFldValue("RuleId", x.RuleId, i);
                }
            }

            // The one-to-one procedure row receives the fields that _GetBO reads back through
            // MainTable. The four FillManner flags and the other booleans are written as 1 or 0,
            // and the enums are cast to int.
            dt = SubTable("ES_RuleProcedure");
            dt.SetFldValue("RuleId", x.RuleId, x.OldId, index);
            dt.SetFldValue("RttIdDest", x.RttIdDest, index);
            dt.SetFldValue("SDts", x.Dts, index);
            dt.SetFldValue("JoinCond", x.JoinCond, index);
            dt.SetFldValue("HInterval", x.HInterval, index);
            dt.SetFldValue("IntervalUnit", (int)x.IntervalUnit, index);
            dt.SetFldValue("StartCondText", x.StartCondText, index);
            dt.SetFldValue("StartCondSpec", x.StartCondSpec, index);
            dt.SetFldValue("StopCondText", x.StopCondText, index);
            dt.SetFldValue("StopCondSpec", x.StopCondSpec, index);
            dt.SetFldValue("StopCondJudgeAt", (int)x.StopCondJudgeAt, index);
            dt.SetFldValue("ProcedureName", x.SqlObjectInfo.Name, index); //存储过程名称
            dt.SetFldValue("SqlObjectType", (int)x.SqlObjectInfo.Type, index); //存储过程类型
            dt.SetFldValue("RecordsetCols", x.SqlObjectInfo.RecordsetCols, index);
            dt.SetFldValue("IfClearDataFld", x.FillManner.IfClearDataFld ? 1 : 0, index); //操作0,不清空，1，清空
            dt.SetFldValue("IfDelRow", x.FillManner.IfDelRow ? 1 : 0, index); //为清空，操作，0，保留数据行，1，删除数据行
            dt.SetFldValue("FillIfNotMatch", x.FillManner.FillIfNotMatch ? 1 : 0, index); //匹配失败时0，不更新，1，更新
            dt.SetFldValue("FillAtTop", x.FillManner.FillAtTop ? 1 : 0, index); //0,下方新增，1，上方新增
            dt.SetFldValue("DistinctFromSelf", x.DistinctFromSelf ? 1 : 0, index);

           


            // n starts at -1 and is raised before each use, so the first parameter lands in row 0.
            // The same counter is reset below for the fill items.
            int n = -1;
            dt = SubTable("ES_RuleProcedureParam");
            foreach (ESRuleProcedure_Param p in x.ParamSet)
            {
                n += 1;
                dt.SetFldValue("RuleId", x.RuleId, n);
                dt.SetFldValue("Name", p.Name, n);
                dt.SetFldValue("DataType", p.DataType, n);
                dt.SetFldValue("L", p.L, n);
                dt.SetFldValue("D", p.D, n);
                dt.SetFldValue("IsOutput", p.IsOutput, n);
                dt.SetFldValue("InputExpr", p.InputExpr, n);
                dt.SetFldValue("Num", p.Num, n);
                dt.SetFldValue("RtfIdDest", p.FillItem.RtfIdDest, n);
            }
            n = -1;
            dt = SubTable("ES_RuleFill");
            foreach (ESRuleQry_FillItem r in x.FillManner)
            {
                n += 1;
                dt.SetFldValue("RuleId", x.RuleId, n);
                dt.SetFldValue("RtfIdDest", r.RtfIdDest, n);
                dt.SetFldValue("Expr", r.Expr, n);
                dt.SetFldValue("Op", r.Op, n);
                dt.SetFldValue("Num", r.Num, n);
                // Locked is always saved as 0, and _GetFillManner does not read it back.
                dt.SetFldValue("Locked", 0, n);
            }

            //关联数据部分
            if (!string.IsNullOrEmpty(x.Rela.RelaRtts))
            {
                // Each non-empty list in x.Rela is split on commas and written as one row per id.
                // The same int.Parse rule as for WftIds applies, and an empty list leaves its
                // table with no rows for this rule.
                dt = SubTable("ES_RuleRel_Rtts");
                string[] a = x.Rela.RelaRtts.Split(',');
                for (int i = 0; i < a.Length; i++)
                {
                    dt.SetFldValue("RuleId", x.RuleId, i);
                    dt.SetFldValue("RttId", int.Parse(a[i]), i);
                }
            }
            if (!string.IsNullOrEmpty(x.Rela.RelaRtfs))
            {
                dt = SubTable("ES_RuleRel_Rtfs");
                string[] a = x.Rela.RelaRtfs.Split(',');
                for (int i = 0; i < a.Length; i++)
                {
                    dt.SetFldValue("RuleId", x.RuleId, i);
                    dt.SetFldValue("RtfId", int.Parse(a[i]), i);
                }
            }
            if (!string.IsNullOrEmpty(x.Rela.RelaDataTables))
            {
                dt = SubTable("ES_RuleRel_Dt");
                string[] a = x.Rela.RelaDataTables.Split(',');
                for (int i = 0; i < a.Length; i++)
                {
                    dt.SetFldValue("RuleId", x.RuleId, i);
                    dt.SetFldValue("DtId", int.Parse(a[i]), i);
                }
            }
            if (!string.IsNullOrEmpty(x.Rela.RelaDataFields))
            {
                dt = SubTable("ES_RuleRel_DtFld");
                string[] a = x.Rela.RelaDataFields.Split(',');
                for (int i = 0; i < a.Length; i++)
                {
                    dt.SetFldValue("RuleId", x.RuleId, i);
                    dt.SetFldValue("FldId", int.Parse(a[i]), i);
                }
            }
        }

        /// <summary>
        /// Looks the rule up by RuleId alone and maps row 0. A null return covers both "not found"
        /// and a failed read, because the bool from GetOne is the only thing checked.
        /// </summary>
        public cRuleProcedure GetOne(string id)
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("RuleId", id);
            if (!GetOne()) return null;
            return _GetBO(0);
        }

        /// <summary>
        /// Looks the rule up by the RtId plus RuleName pair registered as a key in Init_, and
        /// returns null when GetOne reports false.
        /// </summary>
        public cRuleProcedure GetOne(string name, string rtId)
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("RuleName", name);
            MainTable.SetFilter("RtId", rtId);
            if (!GetOne()) return null;
            return _GetBO(0);
        }
        /// <summary>
        /// ruleIds is a comma-separated list passed whole to SetFilterIn. Unless containDisabled is
        /// set, the query itself excludes rules whose Op is like "9", which the comment below marks
        /// as disabled. A failed load or an exception returns null, with an exception's message
        /// kept through SetErr. Items are added without a key, unlike in the filter overload below.
        /// </summary>
        public cRuleProcedures GetList(string ruleIds = "", bool containDisabled = false)
        {
            try
            {
                ClearValuesAndFilter();
                if (!string.IsNullOrEmpty(ruleIds)) MainTable.SetFilterIn("RuleId", ruleIds);
                if (!containDisabled)
                {
                    //过滤掉禁用的
                    MainTable.SetFilter("Op", "9", "not like");
                }
                if (!GetList(true)) return null;
                cRuleProcedures items = new cRuleProcedures();

                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    items.Add(_GetBO(i));
                }
                return items;
            }
            catch (Exception ex)
            {
                SetErr("Error in cRuleProcedure.GetList:" + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// AssignFilter_ builds the query filter and can change hasFilter through its ref argument
        /// before it reaches GetList. Disabled rules are dropped after loading, not in the query: a
        /// rule whose Op holds the item "9" according to Pubfunc.f_itemExists is skipped unless
        /// filter.ContainDisabled is set. Items are keyed by RuleId, and exceptions are not caught
        /// here.
        /// </summary>
        public cRuleProcedures GetList(CESType_FilterRule filter)
        {
            ClearValues();
            bool hasFilter = true;
            AssignFilter_(filter, ref hasFilter);

            if (!GetList(hasFilter)) return null;
            cRuleProcedures items = new cRuleProcedures();
            cRuleProcedure rule = null;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                rule = _GetBO(i);
                if (!filter.ContainDisabled)
                {
                    if (Pubfunc.f_itemExists("9", rule.Op)) continue;
                }
                items.Add(rule.RuleId, rule);
            }
            return items;
        }

        /// <summary>
        /// Saves a new rule in one transaction, joining dba's transaction when dba is given. The
        /// steps run in a fixed order: compile RuleSpec, build the condition specs, assign an id or
        /// raise Ver, pick the next AppOrder, copy into the buffers, insert, log, commit and
        /// refresh x from the database. Every error path returns false with its message kept
        /// through SetErr. EndTrans always runs with the cmtTrans flag that BeginTrans and
        /// CommitTrans maintain.
        /// </summary>
        public bool Add(ref cRuleProcedure x, CLDBCommon.IDBAccessor dba = null, string tabNames = "", string fldNames = "")
        {
            bool cmtTrans = false;
            try
            {
                ClearErr();
                if (dba != null) JoinTrans(dba);
                this.BeginTrans(ref cmtTrans);
                // Set from m_oDba before any spec is compiled, so that GetSpec_ and the condition
                // translations below all run with it in place.
                x.DBCompatibilityMode = DBHelper.GetDBCompMode(m_oDba);
                string spec = x.GetSpec_(m_oConnState, "", "", false);
                if (x.ErrInfo.HasError())
                {
                    SetErr(x.ErrInfo);
                    return false;
                }
                x.RuleSpec = spec;
                // Empty condition texts are skipped here, which leaves any StartCondSpec or
                // StopCondSpec already on x unchanged. Update, by contrast, translates both
                // conditions every time.
                if (!string.IsNullOrEmpty(x.StartCondText))
                {
                    x.StartCondSpec = x._TransStartCond2Spec(m_oConnState, tabNames, fldNames);
                    if (x.ErrInfo.HasError())
                    {
                        SetErr(x.ErrInfo);
                        return false;
                    }
                }
                if (!string.IsNullOrEmpty(x.StopCondText))
                {
                    x.StopCondSpec = x._TransStopCond2Spec(m_oConnState, tabNames, fldNames);
                    if (x.ErrInfo.HasError())
                    {
                        SetErr(x.ErrInfo);
                        return false;
                    }
                }
                // An empty RuleId marks a brand-new rule, which gets one id from
                // DBHelper.GetSysId_s. A caller-supplied id keeps its value and raises Ver by one
                // instead, so a rule passed in with id "R1" and Ver 3 is stored with Ver 4.
                if (string.IsNullOrEmpty(x.RuleId))
                {
                    x.RuleId = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdRuleId, 1);
                }
                else
                {
                    x.Ver += 1;
                }

                // Places the rule after all other rules of the same RtId: with existing AppOrder
                // values 2 and 5 it gets 6, and with none it gets 1. This must run before _SetBO,
                // because _GetMaxAppOrder clears and reloads MainTable and would wipe values
                // already copied there. Any AppOrder set on x is replaced.
                x.AppOrder = _GetMaxAppOrder(x.RtId) + 1;

                _SetBO(x);
                if (!Add())
                {
                    return false;
                }

                // Procedure-query rules and all other rule types log under different action and
                // message codes. The rule name is the only message argument, and RtId is passed
                // along with the entry.
                if (x.RuleType == Enum_RuleType.eRuleProcedureQry)
                {
                    LogAction(87000, GetErrMsg(87001, new string[] { x.RuleName }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, x.RtId);
                }
                else
                {
                    LogAction(87006, GetErrMsg(87007, new string[] { x.RuleName }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, x.RtId);
                }

                // x is refreshed only after a successful commit. If the commit fails, false is
                // returned and x keeps the id and Ver assigned above.
                bool result = CommitTrans(ref cmtTrans);
                if (result)
                {
                    x.RefreshByDB_();
                }
                return result;
            }
            catch (Exception ex)
            {
                SetErr("Error in cRuleProcedure.Add: " + ex.Message);
                return false;
            }
            finally
            {
                this.EndTrans(cmtTrans);  
            }
        }

        /// <summary>
        /// Returns the highest AppOrder among the rules of rtId, or 0 when there are none. It works
        /// on MainTable directly, clearing its values and filter, and asks for AppOrder ordered
        /// "AppOrder desc" so that row 0 holds the maximum. A failed read throws ESProgException
        /// instead of returning, and that exception reaches the catch block of Add.
        /// </summary>
        private int _GetMaxAppOrder(string rtId)
        {
            MainTable.ClearValuesAndFilter();
            MainTable.SetFilter("RtId", rtId);
            if (!MainTable.GetList(false, "AppOrder", "AppOrder desc", false, 1)) throw new ESProgException("Error in cRuleProcedure._GetMaxAppOrder: " + MainTable.ErrDescription);
            if (MainTable.RecordNum == 0) return 0;
            return MainTable.GetFldValue<int>("AppOrder", 0);
        }

        /// <summary>
        /// Saves changes to an existing rule in one transaction, with the same structure as Add but
        /// without assigning an id or an AppOrder. replaceDtName and replaceFldNames are passed on
        /// to GetSpec_ and to both condition translations, which is how _ReplaceSpecs swaps table
        /// and field names inside existing rules. Ver always rises by one before the write.
        /// </summary>
        public bool Update(ref cRuleProcedure x, CLDBCommon.IDBAccessor dba = null, string replaceDtName = "", string replaceFldNames = "")
        {
            bool cmtTrans = false;
            try
            {
                x.ErrInfo.Reset();
                if (dba != null) JoinTrans(dba);
                this.BeginTrans(ref cmtTrans);

                x.DBCompatibilityMode = DBHelper.GetDBCompMode(m_oDba);

                x.RuleSpec = x.GetSpec_(m_oConnState, replaceDtName, replaceFldNames, false);
                if (x.ErrInfo.HasError())
                {
                    // When a replacement is requested, the error is tagged with "(RtId,RuleName)",
                    // for example "(12,Daily)". _ReplaceSpecs updates many rules in a loop, and
                    // the message alone would not say which one failed.
                    if (replaceDtName != "" || replaceFldNames != "")
                        x.ErrInfo.AppendErrMsg("(" + x.RtId + "," + x.RuleName + ")"); //说明是多个表部分字段修改的更新循环时的其中一个记录的更新
                    SetErr(x.ErrInfo);
                    return false;
                }
                // Both condition specs are rebuilt on every update, even from empty texts, so a
                // name replacement reaches them as well as RuleSpec.
                x.StartCondSpec = x._TransStartCond2Spec(m_oConnState, replaceDtName, replaceFldNames);
                if (x.ErrInfo.HasError())
                {
                    SetErr(x.ErrInfo);
                    return false;
                }
                x.StopCondSpec = x._TransStopCond2Spec(m_oConnState, replaceDtName, replaceFldNames);
                if (x.ErrInfo.HasError())
                {
                    SetErr(x.ErrInfo);
                    return false;
                }
                x.Ver += 1;
                _SetBO(x);
                if (!Update()) return false;

                if (x.RuleType == Enum_RuleType.eRuleProcedureQry)
                {
                    LogAction(87004, GetErrMsg(87005, new string[] { x.RuleName }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, x.RtId);
                }
                else
                {
                    LogAction(87010, GetErrMsg(87011, new string[] { x.RuleName }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, x.RtId);
                }

                bool result = CommitTrans(ref cmtTrans);
                if (result)
                {
                    x.RefreshByDB_();
                }
                
                return result;
            }
            catch (Exception ex)
            {
                SetErr("Error in cRuleProcedure.Update: " + ex.Message);
                return false;
            }
            finally
            {
                this.EndTrans(cmtTrans);
            }
        }

        /// <summary>
        /// Deletes one rule; its child tables are declared with cascading RuleId links in Init_.
        /// The rule's name, RtId and type are read first because the row is gone afterwards and the
        /// log entry needs them. A failed lookup goes to ThrowError with MainTable's error, and the
        /// catch turns any exception into false. The log entry is written after CommitTrans, and
        /// the commit result is what the method returns.
        /// </summary>
        public bool Delete(string ruleId, CLDBCommon.IDBAccessor dba = null)
        {
            bool cmtTrans = false;
            try
            {
                ClearValuesAndFilter();
                MainTable.SetFilter("RuleId", ruleId);
                if (!MainTable.GetOne("RuleName,RtId,RuleType")) ThrowError(MainTable.ErrInfo);
                string ruleName = MainTable.GetFldValue<string>("RuleName", 0);
                string rtId = MainTable.GetFldValue<string>("RtId", 0);
                Enum_RuleType ruleType = (Enum_RuleType)MainTable.GetFldValue<int>("RuleType", 0);

                // Joining and beginning the transaction come after the lookup, so the lookup
                // itself runs outside the transaction.
                if (dba != null) JoinTrans(dba);
                this.BeginTrans(ref cmtTrans);

                if (!Delete(true, false, true))
                {
                    return false;
                }
                bool result = CommitTrans(ref cmtTrans);

                if (ruleType == Enum_RuleType.eRuleProcedureQry)
                {
                    LogAction(87002, GetErrMsg(87003, new string[] { ruleName }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, rtId);
                }
                else
                {
                    LogAction(87008, GetErrMsg(87009, new string[] { ruleName }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, rtId);
                }
                return result;
            }
            catch (Exception ex)
            {
                SetErr("Error in cRuleProcedure.Delete: " + ex.Message);
                return false;
            }
            finally
            {
                this.EndTrans(cmtTrans);
            }
        }

        /// <summary>
        /// Deletes every rule of one RtId through the same Delete call, relying on the main-table
        /// filter alone. Unlike Delete, it reads nothing first and writes no log entry.
        /// </summary>
        public bool DeleteOnRtId(string rtId, CLDBCommon.IDBAccessor dba = null) //删除表格配置时联级删除
        {
            bool cmtTrans = false;
            try
            {
                ClearValuesAndFilter();
                MainTable.SetFilter("RtId", rtId);
                if (dba != null) JoinTrans(dba);
                this.BeginTrans(ref cmtTrans);

                if (!Delete(true, false, true))
                {
                    return false;
                }
                bool result = CommitTrans(ref cmtTrans);                 
                return result;
            }
            catch (Exception ex)
            {
                SetErr("Error in cRuleProcedure.DeleteOnRtId: " + ex.Message);
                return false;
            }
            finally
            {
                this.EndTrans(cmtTrans);
            }
        }

        /// <summary>
        /// Copies x into the buffers with _SetBO and asks MainTable whether the values break
        /// uniqueness; on failure msg receives the error description. Because _SetBO clears the
        /// buffers, anything loaded before this call is lost.
        /// </summary>
        public bool CheckUnique(cRuleProcedure x, ref string msg)
        {
            try
            {
                _SetBO(x);
                bool rt = MainTable.CheckUnique();
                if (!rt)
                {
                    SetErr(MainTable.ErrInfo);
                    msg = MainTable.ErrDescription;
                }
                return rt;
            }
            catch (Exception ex)
            {
                SetErr("Error in cRuleProcedure.CheckUnique:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 从Excel的Name.xml文件中读取信息，新建cRule对象，然后增加这个取数规则
        /// </summary>
        /// <param name="excelNode">报表模式定义的xml根节点</param>
        /// <returns>读取成功返回规则，否则返回null</returns>
        internal cRuleBase _Create_cRuleProcedure_FromSXmlNode(XmlElement excelNode, string rtId, string ruleId = "")
        {
            // When ruleId is given, the stored rule replaces the fresh object, so the stored RtId,
            // ExistsInDB flag and child data are kept in place of the rtId assigned above. A
            // ruleId that is not found returns null before any attribute is read. The attributes
            // below then overwrite the object.
            cRuleProcedure r = new cRuleProcedure();
            r.RtId = rtId;
            if (!string.IsNullOrEmpty(ruleId))
            {
                r = this.GetOne(ruleId);
                if (r == null) return null; //小心，当要更新时，有可能导致唯一性出错（看似ID没问题但把名称更新了则会导致出错）
            }
            // Numeric attributes are read with a fallback argument of 0, except DistinctFromSelf,
            // which passes 1. HInterval is read from the attribute spelled "hInterval".
            r.RuleName = Pubfunc.getNodeAttr(excelNode, "RuleName");
            r.RuleType = (Enum_RuleType)Pubfunc.getNodeAttr(excelNode, "RuleType", 0);
            r.FilterCond = Pubfunc.getNodeAttr(excelNode, "FilterCond");
            r.Op = Pubfunc.getNodeAttr(excelNode, "Op");
            r.AppOrder = Pubfunc.getNodeAttr(excelNode, "AppOrder", 0);
            r.DbType = (DBMSTypes)Pubfunc.getNodeAttr(excelNode, "DBType", 0);
            r.JoinCond = Pubfunc.getNodeAttr(excelNode, "JoinCond");
            r.Dts = Pubfunc.getNodeAttr(excelNode, "DTs");
            r.AppHide = Pubfunc.getNodeAttr(excelNode, "AppHide", 0) == 0 ? false : true;
            r.AppMenu = Pubfunc.getNodeAttr(excelNode, "AppMenu", 0) == 0 ? false : true;
            r.AppVBA = Pubfunc.getNodeAttr(excelNode, "AppVBA", 0) == 0 ? false : true;
            r.UseIsNull = Pubfunc.getNodeAttr(excelNode, "UseIsNull", 0) == 0 ? false : true;
            r.DistinctFromSelf = Pubfunc.getNodeAttr(excelNode, "DistinctFromSelf", 1) == 0 ? false : true;

            r.HInterval = Pubfunc.getNodeAttr(excelNode, "hInterval", 0);
            r.IntervalUnit = (CESEnum_TimeUnit)Pubfunc.getNodeAttr(excelNode, "IntervalUnit", 0);
            r.StartCondText = Pubfunc.getNodeAttr(excelNode, "StartCondText");
            r.StopCondText = Pubfunc.getNodeAttr(excelNode, "StopCondText");
            r.StopCondJudgeAt = (CESEnum_RuleQryStopCondJudgeAt)Pubfunc.getNodeAttr(excelNode, "StopCondJudgeAt", 0);

            r.RuleRemark = Pubfunc.getNodeAttr(excelNode, "RuleRemark");

            r.SqlObjectInfo.Name = Pubfunc.getNodeAttr(excelNode, "ProcedureName");
            r.SqlObjectInfo.Type = (Enum_SqlObjectType)Pubfunc.getNodeAttr(excelNode, "SqlObjectType", 0);
            r.SqlObjectInfo.RecordsetCols = Pubfunc.getNodeAttr(excelNode, "RecordsetCols");
            r.DtNameDest = Pubfunc.getNodeAttr(excelNode, "DtNameDest");
            r.FillManner.IfClearDataFld = Pubfunc.getNodeAttr(excelNode, "IfClearDataFld", 0) == 0 ? false : true;
            r.FillManner.IfDelRow = Pubfunc.getNodeAttr(excelNode, "IfDelRow", 0) == 0 ? false : true;
            r.FillManner.FillIfNotMatch = Pubfunc.getNodeAttr(excelNode, "FillIfNotMatch", 0) == 0 ? false : true;
            r.FillManner.FillAtTop = Pubfunc.getNodeAttr(excelNode, "FillAtTop", 0) == 0 ? false : true;
            r.ExecCond = Pubfunc.getNodeAttr(excelNode, "ExecCond");
            r.FillManner.UnFilterBeforeClear = Pubfunc.getNodeAttr(excelNode, "UnFilterBeforeClear", 0) == 0 ? false : true;

            XmlElement nd;
            string name = "";
            ESRtField xf = null;
            ESRtTable xt = null;

            // Only procedure-query rules resolve a destination table, found by rtId and
            // DtNameDest; a missing table returns null with that repository's error. For other
            // rule types xt stays null, which is why every later use of xt sits inside the same
            // RuleType check.
            if (r.RuleType == Enum_RuleType.eRuleProcedureQry)
            {
                ESRtTableRepo xta = new ESRtTableRepo();
                xta.Connect(this.m_oDba);
                xt = xta.GetBO_onRtIdRttName(rtId, r.DtNameDest);
                if (xt == null)
                {
                    SetErr(xta.ErrInfo);
                    return null;
                }
                r.RttIdDest = xt.Id;
                r.DestTabStyle = xt.Style;
                // Existing fill items are discarded and rebuilt from the Manners children. A child
                // is skipped without an error when its FldName is not a field of the destination
                // table or its field has Id 0. The others get the field's id, name and base type
                // plus the child's expr, Op, num and HeadMark. MakeDesc(false) runs only when a
                // Manners element exists.
                r.FillManner.Clear();

                if (excelNode.SelectSingleNode("Manners") != null)
                {
                    nd = (XmlElement)excelNode.SelectSingleNode("Manners");
                    foreach (XmlElement node in nd.ChildNodes)
                    {
                        name = Pubfunc.getNodeAttr(node, "FldName");

                        if (xt.Fields.ContainsKey(name))
                        {
                            xf = xt.Fields.Item(name);
                            if (xf != null && xf.Id != 0)
                            {
                                r.FillManner.Add(xf.Id, xf.Name, Pubfunc.getNodeAttr(node, "expr"), (Enum_RuleFillOp)Pubfunc.getNodeAttr(node, "Op", 0), CESEnum_OrdType.eOrderByNone, Pubfunc.getNodeAttr(node, "num", 0), false, xf.BaseType, Pubfunc.getNodeAttr(node, "HeadMark", 0));
                            }
                        }
                    }
                    r.FillManner.MakeDesc(false);
                }
            }

            // Parameters are always rebuilt; with no Params child the rule ends with an empty set.
            // For procedure-query rules each parameter's FldName is matched to a destination
            // field. When no field matches, or for other rule types, the parameter gets an empty
            // fill item. IsOutput is true only for the attribute text "1".
            r.ParamSet.Clear();
            if (excelNode.SelectSingleNode("Params") != null)
            {
                nd = (XmlElement)excelNode.SelectSingleNode("Params");
                ESRuleQry_FillItem ri;
                foreach (XmlElement node in nd.ChildNodes)
                {
                    ri = new ESRuleQry_FillItem();
                    if (r.RuleType == Enum_RuleType.eRuleProcedureQry)
                    {
                        name = Pubfunc.getNodeAttr(node, "FldName");                        
                        if(xt.Fields.ContainsKey(name))
                        {
                            xf = xt.Fields.Item(name);
                            ri.RtfIdDest = xf.Id;
                            ri.FldName = xf.Name;
                            ri.BaseType = xf.BaseType;
                        }                        
                    }
                    r.ParamSet.Add(Pubfunc.getNodeAttr(node, "Name"),
                        Pubfunc.getNodeAttr(node, "DataType"),
                        Pubfunc.getNodeAttr(node, "L", 0),
                        Pubfunc.getNodeAttr(node, "D", 0),
                        Pubfunc.getNodeAttr(node, "IsOutput", "0") == "1",
                        Pubfunc.getNodeAttr(node, "InputExpr"),
                        Pubfunc.getNodeAttr(node, "Num", 0),
                        ri
                        );
                }
                r.ParamSet.MakeDesc();
            }


            // r.MakeDesc runs after both sets are complete. The save then chooses between Update
            // and Add by ExistsInDB, which _GetBO sets to true for a loaded rule.
            r.MakeDesc();

            bool b = false;
            if (r.ExistsInDB)
            {
                b = this.Update(ref r, null, "", "");
            }
            else
            {
                b = this.Add(ref r, null, "", "");
            }
            if (!b) return null;
            return r;
        }


        /// <summary>
        /// 将字段名替换为字段Spec
        /// </summary>
        /// <param name="ruleIds">要更新的规则编号，逗号分隔</param>
        /// <param name="dtName">将in SQL语句中用到的in代表的数据表替换为此参数值，若fldNames为空则认为无命令要执行，忽略此参数</param>
        /// <param name="fldNames">将in SQL语句中用到的in代表的数据表相关联的外部表的字段名替换为此参数值</param>
        /// <returns>是否执行成功</returns>
        internal bool _ReplaceSpecs(string ruleIds, string dtName = "", string fldNames = "")
        {
            // An empty list means there is nothing to do and counts as success. Otherwise the ids
            // become an "in" filter: for "A,B,C" the filter starts with A, and B and C are added
            // one by one. Every rule is mapped into rs before the first Update, because Update
            // calls _SetBO, which clears the buffers that _GetBO reads by index. The updates run
            // in order, and the loop stops at the first failure with that rule's error.
            if (string.IsNullOrEmpty(ruleIds)) return true;
            try
            {
                ClearValuesAndFilter();
                string[] ss = ruleIds.Split(',');
                MainTable.SetFilter("RuleId", ss[0], "in");
                for (int i = 1; i < ss.Length; i++)
                {
                    MainTable.AddValue2Filter("RuleId", ss[i]);
                }

                if (!GetList(true)) return false;
                
                cRuleProcedure r = null;
                cRuleProcedures rs = new cRuleProcedures();
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    r = _GetBO(i);
                    rs.Add(r.RuleId, r);
                }

                for (int i = 0; i < rs.Count ; i++)
                {
                    r = rs.Item(i);
                    if (!Update(ref r, null, dtName, fldNames)) return false;
                }
             
                return true;
            }
            catch (Exception ex)
            {
                SetErr("Error in cRuleProcedure.RefreshSpec_: " + ex.Message);
                return false;
            }
        }
      
        /// <summary>
        /// 根据给定的过程名称获取数据库中已定义的过程或函数的详细信息
        /// </summary>
        /// <param name="name">数据库过程或函数名称</param>
        /// <param name="r">其ParamSet与FillManner表达数据输出与输入的数据类型</param>
        /// <returns>是否执行成功</returns>
        public bool GetSqlObjectInfo(string name, ref cRuleProcedure r)
        {
            // Fills r from the database catalog in three steps: find the object and its kind, list
            // its parameters, and, for procedure-query rules only, run the object to learn its
            // result columns. Each step has its own SQL text for DM, for PostgreSQL or Kingbase,
            // and a sys.* catalog form for every other DBMS type. Earlier parameters and fill
            // items are matched by name, so their settings survive a refresh. Any failure returns
            // false with an error set.
            try
            {
                ClearErr();
                CLDBCommon.cESParams ps = new CLDBCommon.cESParams();
                // Single quotes in the name are doubled before the name is placed inside a quoted
                // SQL literal, and a null name becomes "" through the concatenation.
                string nameSql = ("" + name).Replace("'", "''");
                string sql = string.Format("select type from sys.all_objects where name=N'{0}'", nameSql);
                // DM looks the name up in sysobjects joined with user_procedures, restricted to
                // the current schema, and also reads the pipelined column that is passed on when
                // the object type is set.
                if (m_oDba.DBMSType == DBMSTypes.eDM)
                {
                    sql = @"select object_type,pipelined";
                    sql += " from sysobjects,user_procedures";
                    sql += " where sysobjects.id=user_procedures.object_id";
                    sql += " and sysobjects.schid=CURRENT_SCHID";
                    sql += " and object_name='{0}'";
                    sql = string.Format(sql, nameSql);
                }
                else if (m_oDba.DBMSType == DBMSTypes.eKingbase || m_oDba.DBMSType == DBMSTypes.ePostgreSQL)
                {
                    // Both PostgreSQL and Kingbase compare against the lowercased name, since
                    // unquoted identifiers are stored in lower case there. The routine must be in
                    // the current schema and is matched through a specific_name built as the
                    // function name, an underscore and its oid.
                    sql = "select proc.prokind,proc.proretset";
                    sql += " from pg_proc proc, information_schema.routines r";
                    sql += " where proc.proname = '{0}'";
                    sql += " and proc.proname=r.routine_name";
                    sql += " and r.specific_schema=CURRENT_SCHEMA";
                    sql += " and r.specific_name=CONCAT(proc.proname,CONCAT('_',CAST(proc.oid AS nvarchar)))";
                    sql = string.Format(sql, nameSql.ToLower());
                }

                CLDBCommon.IESRecordset rs = m_oDba.ExecQuery(sql, ps);
                using (rs)
                {
                    // No row means the object was not found in the catalog that was queried. The @
                    // in the R87016 message is replaced with the given name, and r is left
                    // unchanged.
                    if (rs.eof)
                    {
                        SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R87016", "存储过程/函数 @ 不存在"), name));

                        return false;
                    }
                    // The kind is stored through a different SqlObjectInfo setter for each DBMS.
                    // PostgreSQL and Kingbase also pass proretset, read with get_fieldsInt.
                    r.SqlObjectInfo.Name = name;
                    if (m_oDba.DBMSType == DBMSTypes.eDM)
                    {
                        r.SqlObjectInfo.SetTypeSub(rs.get_fieldsText("object_type"), rs.get_fieldsText("pipelined"));
                    }
                    else if (m_oDba.DBMSType == DBMSTypes.ePostgreSQL)
                    {
                        r.SqlObjectInfo.SetTypeSubPostgreSQL(rs.get_fieldsText("prokind"), rs.get_fieldsInt("proretset", 0));
                    }
                    else if (m_oDba.DBMSType == DBMSTypes.eKingbase)
                    {
                        r.SqlObjectInfo.SetTypeSubKingbase(rs.get_fieldsText("prokind"), rs.get_fieldsInt("proretset", 0));
                    }
                    else
                    {
                        r.SqlObjectInfo.SetTypeSub(rs.get_fieldsText("type"));
                    }
                }

                // Builds the parameter query. DM skips the argument named V_RET. For PostgreSQL
                // and Kingbase, AND binds tighter than OR, so the last condition keeps every
                // parameter of a function with proretset 0 but only the non-OUT ones when
                // proretset is 1. The sys.* form joins sys.types for the type name and drops
                // parameters with an empty name.
                StringBuilder sb = new StringBuilder();
                if (m_oDba.DBMSType == DBMSTypes.eDM)
                {
                    sb.Append("select object_name as name,object_id,argument_name as pname, ");
                    sb.Append("case in_out when 'out' then 1 else 0 end as is_output,data_type as dataType, ");
                    sb.Append("data_length as max_length,convert(int,case when data_precision is null then 0 else data_precision end) as precision ");
                    sb.Append("from user_arguments,sysobjects ");
                    sb.Append("where sysobjects.id=user_arguments.object_id and sysobjects.schid=CURRENT_SCHID ");
                    sb.Append("and argument_name <> 'V_RET' ");
                    sb.Append(string.Format("and object_name = '{0}' ", nameSql));
                }
                else if (m_oDba.DBMSType == DBMSTypes.ePostgreSQL || m_oDba.DBMSType == DBMSTypes.eKingbase)
                {
                    sb.Append("SELECT pro.proname AS name,pa.parameter_name AS pname,case pa.parameter_mode when 'OUT' then 1 else 0 end as is_output,pa.data_type AS dataType, 0 AS max_length,0 AS PRECISION ");
                    sb.Append("FROM pg_proc pro,information_schema.parameters pa ");
                    sb.Append(string.Format("WHERE pro.proname='{0}' ", nameSql.ToLower()));
                    sb.Append("AND pa.specific_schema=CURRENT_SCHEMA ");
                    sb.Append("AND pa.specific_name=CONCAT(pro.proname,CONCAT('_',CAST(pro.oid AS nvarchar))) ");
                    sb.Append("AND (pro.proretset=0 or pro.proretset=1 AND pa.parameter_mode <> 'OUT') ");
                }
                else
                {
                    sb.Append("select o.name,o.object_id,o.type ");
                    sb.Append(",p.name as pname,p.is_output,p.user_type_id,typ.name as dataType,p.max_length,p.precision ");
                    sb.Append("from sys.all_objects o,sys.all_parameters p,sys.types typ ");
                    sb.Append("where p.object_id = o.object_id ");
                    sb.Append("and p.user_type_id=typ.user_type_id ");
                    sb.Append("and p.name <> ''");
                    sb.Append(string.Format("and o.name = '{0}' ", nameSql));
                }
                rs = m_oDba.ExecQuery(sb.ToString(), ps);
                using (rs)
                {
                    // With no parameter rows the old set is simply cleared, which drops any
                    // earlier input expressions.
                    if (rs.eof)
                    {
                        r.ParamSet.Clear();
                    }
                    else
                    {
                        ESRuleProcedure_ParamSet psExist = new ESRuleProcedure_ParamSet(); //现在需要遍历，再清空，因为遍历一个集合要清除，这两句代码不能颠倒了。
                        foreach (ESRuleProcedure_Param p in r.ParamSet)
                        {
                            psExist.Add(p);
                        }
                        r.ParamSet.Clear();
                        // Parameters are renumbered from 1 in the order the catalog returns them.
                        // Each one keeps the InputExpr and FillItem of the earlier parameter that
                        // psExist.GetOutputPara returns for its name. For example, an old @a with
                        // InputExpr "X" and a catalog that returns @a and then @b give @a with "X"
                        // and Num 1, and @b with "" and Num 2.
                        int n = 1;
                        string pname = "";
                        ESRuleProcedure_Param pOld; //找出旧的原有的定义
                        while (!rs.eof)
                        {
                            pname = rs.get_fieldsText("pname");
                            pOld = psExist.GetOutputPara(pname);
                            r.ParamSet.Add(pname, //Name
                                rs.get_fieldsText("dataType"), //DataType
                                rs.get_fieldsInt("max_length", 0), //L
                                rs.get_fieldsInt("precision", 0), //D
                                rs.get_fieldsInt("is_output") == 0 ? false : true, //IsOutput
                               pOld == null ? "" : pOld.InputExpr, //InputExpr
                               n, //Num
                                pOld == null ? new ESRuleQry_FillItem() : pOld.FillItem
                                );
                            n++;
                            rs.MoveNext();
                        }
                    }

                }
                // Errors while building or running the probe query are reported under R87017 with
                // the exception message, separately from the outer generic error.
                try
                {
                    if (r.RuleType == Enum_RuleType.eRuleProcedureQry)
                    {
                        string s;
                        // s is the argument text from ParamSet.GetOutPutList. It is placed inside
                        // the parentheses of a function call or after the procedure name.
                        s = r.ParamSet.GetOutPutList();
                        if (r.SqlObjectInfo.IsFunctionTable)
                        {
                            // Table functions are wrapped in table(...) on every DBMS other than
                            // SQL Server and PostgreSQL, and called directly in the FROM clause on
                            // those two. On DM, a function F with the text "1,2" becomes "select *
                            // from table(F(1,2))".
                            if (m_oDba.DBMSType != DBMSTypes.eSqlServer && m_oDba.DBMSType != DBMSTypes.ePostgreSQL)
                            {
                                sql = string.Format("select * from table({0}({1}))", r.SqlObjectInfo.Name, s);
                            }
                            else
                            {
                                sql = string.Format("select * from {0}({1})", r.SqlObjectInfo.Name, s);
                            }
                        }
                        else if (r.SqlObjectInfo.IsFunctionScalar)
                        {
                            // Scalar functions are selected as a single column named col. SQL
                            // Server requires the dbo. prefix for a scalar user function, which
                            // gives "select dbo.F(1) as col".
                            if (m_oDba.DBMSType != DBMSTypes.eSqlServer)
                            {
                                sql = string.Format("select {0}({1}) as col", r.SqlObjectInfo.Name, s);
                            }
                            else
                            {
                                sql = string.Format("select dbo.{0}({1}) as col", r.SqlObjectInfo.Name, s);
                            }
                        }
                        else if (r.SqlObjectInfo.IsProcedure)
                        {
                            // A PostgreSQL or Kingbase procedure with any output parameter is not
                            // executed: its fill items and RecordsetCols are cleared and the
                            // method returns true at once. Otherwise those two DBMSs use the {call
                            // ...} escape syntax, and all others use "exec name args".
                            if (m_oDba.DBMSType == DBMSTypes.ePostgreSQL || m_oDba.DBMSType == DBMSTypes.eKingbase)
                            {
                                if (r.ParamSet.WhetherExistsOutput())
                                {
                                    r.FillManner.Clear();
                                    r.SqlObjectInfo.RecordsetCols = "";
                                    return true;
                                }
                                sql = string.Format("{{call {0}({1})}}", r.SqlObjectInfo.Name, s);
                            }
                            else
                            {
                                sql = string.Format("exec {0} {1}", r.SqlObjectInfo.Name, s);
                            }
                        }

                        // The object is actually executed here, with the argument text from
                        // ParamSet.GetOutPutList(), and only the result's field names are used. Only
                        // query-type rules reach this point; other rule types keep their
                        // FillManner unchanged.
                        rs = m_oDba.ExecQuery(sql, null);
                        using (rs)
                        {
                            // The old fill items are copied aside before clearing, so that a
                            // result column with the same name as an earlier item keeps that item
                            // together with its settings.
                            ESRuleQry_FillSet fsExist = new ESRuleQry_FillSet();
                            foreach (ESRuleQry_FillItem f in r.FillManner)
                            {
                                fsExist.Add(f);
                            }
                            r.FillManner.Clear();
                            r.SqlObjectInfo.RecordsetCols = "";
                            // Each result column is appended to RecordsetCols and gets a fill
                            // item. For columns A and B, with an old item under B, RecordsetCols
                            // becomes "A,B", A gets a new item whose Expr is "A", and B keeps its
                            // old item. A column with no name from an FN object is named col. A
                            // result with no columns leaves both RecordsetCols and FillManner
                            // empty.
                            if (rs.fieldCount > 0)
                            {
                                string fldName = "";
                                for (int i = 0; i < rs.fieldCount; i++)
                                {
                                    fldName = rs.get_fieldName(i);
                                    if (r.SqlObjectInfo.Type == Enum_SqlObjectType.FN && string.IsNullOrEmpty(fldName)) fldName = "col";
                                    Pubfunc.f_appItemToList(fldName, ref r.SqlObjectInfo.RecordsetCols, ",");
                                    if (fsExist.ContainsKey(fldName))
                                    {
                                        r.FillManner.Add(fsExist.Item(fldName));
                                    }
                                    else
                                    {
                                        r.FillManner.Add(new ESRuleQry_FillItem() { Expr = fldName });
                                    }
                                }
                            }
                        } 
                    }
                }
                catch (Exception ex2)
                {
                    SetErr(ResourceExternal.LoadResString("R87017", "获取存储过程/函数的返回记录集时出错：") + ex2.Message);
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                SetErr("Error in cRuleProcedure.GetSqlObjectInfo: " + ex.Message);
                return false;
            }
        }
    }
}
