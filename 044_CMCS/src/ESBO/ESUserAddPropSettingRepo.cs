/*
 * Maps rows of the ESUserAddPropSetting table, with a one-to-one row in ESUserAddPropSettingStd,
 * to ESUserAddPropSetting objects and back. Init_ declares the schema that every other method
 * relies on. GetAll filters by DtId and builds one object per row through CreateBOInst, which also
 * reads the matching standard sub-table row. Save copies an object into the field buffers with
 * UpdateDBValues, then adds or updates inside a transaction and calls DBHelper.ModifyFldType when
 * InnerType has changed. Delete removes rows by a list of ids and, for the listed column names,
 * calls ModifyFldType and nulls those columns. Exceptions are recorded with SetErr and reported as
 * false or null.
 */
using System;
using System.Diagnostics;
using CLDBCommon;
using System.Data.SqlClient;
using ESBO;


namespace ESBO
{
    public class ESUserAddPropSettingRepo : BOSet
    {
	[System.Diagnostics.DebuggerStepThrough()]	public ESUserAddPropSettingRepo() : base()
        {
            // Init_ must run before any query or save, because the field and sub-table names used
            // below exist only after it has declared them.
            Init_();
        }
        protected override void Init_()
        {
            SetMainTable("ESUserAddPropSetting", "", "", "", "", "");
            // Id is the only main field passed true as the sixth argument; Save and Delete both
            // use it to identify rows.
            AddFldInMain("Id", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("DataType", ESDataTypes.eVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("DtId", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("Name", ESDataTypes.eVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("No", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("BaseType", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("InnerType", ESDataTypes.eVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("IsIdentity", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("NotNull", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("RealName", ESDataTypes.eVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("IsPk", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("PicType", ESDataTypes.eVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 8, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("L", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             AddFldInMain("Expr", ESDataTypes.eVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
             // Descr, Remark and DtName are passed true as the eighth argument and have no display
             // name. UpdateDBValues never writes them, so this repository only reads them.
             AddFldInMain("Descr", ESDataTypes.eVarChar, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false);
             AddFldInMain("Remark", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false);
             AddFldInMain("DtName", ESDataTypes.eVarChar, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false);
            // Name is declared as an alternate key, and GetAll uses Name as a key when it fills
            // the list.
            MainTable.AddAk("Name", 0);
            AddSubTable("ESUserAddPropSetting_0", "ESUserAddPropSettingStd", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2One, "", "");
            AddFldInSub("Id", "Id", ESDataTypes.eInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false);
             AddFldInSub("DefaultVal", "DefaultVal", ESDataTypes.eVarChar, "", "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false);
             AddFldInSub("StdId", "StdId", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
             AddFldInSub("StdName", "StdName", ESDataTypes.eVarChar, "", "", 100, false, CESEnum_SysId.none, true, "", true, "", false, false);
            AddFk("ESUserAddPropSetting_0_2_0", "Id", "Id", Enum_DelAction.cascade, Enum_DelAction.none);
            // Sub-table 1 is one-to-many and uses Enum_SaveAction.none, so no method here writes
            // to it. Its StdId field is mapped onto the Id column.
            AddSubTable("ESUserAddPropSetting_1", "", GetDisplayName(Enum_DispName.ES_DataRef), "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
            AddFldInSub("Id", "Id", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
             AddFldInSub("StdId", "Id", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
             AddFldInSub("BaseType", "BaseType", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
             AddFldInSub("L", "L", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
             AddFldInSub("InnerType", "InnerType", ESDataTypes.eVarChar, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
             AddFldInSub("RealName", "RealName", ESDataTypes.eVarChar, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
             AddRestrictFk("ESColStd_ESUserAddPropSettingStd_Ref0", 10103, "Id", "Id");
	}
	/// <summary>
	/// Builds one object from the given main-table row. ExistsInDB is set to true, so a later Save
	/// treats the object as an update. The Saved* copies keep the loaded values: Save compares
	/// InnerType with SavedInnerType, and UpdateDBValues passes SavedId and SavedName.
	/// </summary>
	[System.Diagnostics.DebuggerStepThrough()]	private ESUserAddPropSetting CreateBOInst(int row = 0)
        {
            var x = new ESUserAddPropSetting();
            x.ExistsInDB = true;
            x.Id = this.MainTable.GetFldValue<int>("Id", row);
            x.SavedId = x.Id;
            x.DataType = this.MainTable.GetFldValue<string>("DataType", row);
            x.DtId = this.MainTable.GetFldValue<int>("DtId", row);
            x.Name = this.MainTable.GetFldValue<string>("Name", row);
            x.SavedName = x.Name;
            x.No = this.MainTable.GetFldValue<int>("No", row);
            // BaseType is stored as an int and cast to the enum with no range check.
            x.BaseType = (CESEnum_BaseType)this.MainTable.GetFldValue<int>("BaseType", row);
            x.InnerType = this.MainTable.GetFldValue<string>("InnerType", row);
            x.SavedInnerType = x.InnerType;
            // Only a stored 1 becomes true; 0, 2 or any other value becomes false.
            x.IsIdentity = this.MainTable.GetFldValue<int>("IsIdentity", row) == 1;
            x.NotNull = this.MainTable.GetFldValue<int>("NotNull", row) == 1;
            x.RealName = this.MainTable.GetFldValue<string>("RealName", row);
            x.IsPk = this.MainTable.GetFldValue<int>("IsPk", row) == 1;
            x.PicType = this.MainTable.GetFldValue<string>("PicType", row);
            x.L = this.MainTable.GetFldValue<int>("L", row);
            x.Expr = this.MainTable.GetFldValue<string>("Expr", row);
            // The integer Remark column is loaded into the D property.
            x.D = this.MainTable.GetFldValue<int>("Remark", row);
            x.DtName = this.MainTable.GetFldValue<string>("DtName", row);
            // The main-table row index is passed along so that the detail lookup finds the
            // sub-table row that belongs to this row.
            RetrieveESUserAddPropSettingDetailFromDB(ref x, row);
            return x;
        }
        /// <summary>
        /// Copies DefaultVal, StdId and StdName from sub-table 0. When LocateInSubTable returns an
        /// empty string, there is no standard row, so these properties keep their defaults.
        /// </summary>
        private void RetrieveESUserAddPropSettingDetailFromDB(ref ESUserAddPropSetting ESUserAddPropSettingInfo, int row)
        {
            var subName = "ESUserAddPropSetting_0";
            var i = this.LocateInSubTable(subName, row);
            if (i == "")
            {
                return;
            }
            // LocateInSubTable returns a comma-separated list of indexes, and only the first is
            // used; for example, "3,7" gives row 3.
            var j = int.Parse(i.Split(',')[0]);
            var std = this.SubTable(subName);
            ESUserAddPropSettingInfo.DefaultVal = std.GetFldValue<string>("DefaultVal", j);
            ESUserAddPropSettingInfo.StdId = std.GetFldValue<int>("StdId", j);
            ESUserAddPropSettingInfo.StdName = std.GetFldValue<string>("StdName", j);
        }
        protected override void GetBO_()
        {
        }
	/// <summary>
	/// Clears all buffered values first, then fills row 0 only, so only one object can be saved per
	/// call. Id and Name are passed with their saved values next to the current ones.
	/// </summary>
	[System.Diagnostics.DebuggerStepThrough()]	private void UpdateDBValues(ESUserAddPropSetting xxx)
        {
            this.ClearValues();
            int row = 0;
            this.MainTable.SetFldValue("Id", xxx.Id, xxx.SavedId, row);
            this.MainTable.SetFldValue("DataType", xxx.DataType, row);
            this.MainTable.SetFldValue("DtId", xxx.DtId, row);
            this.MainTable.SetFldValue("Name", xxx.Name, xxx.SavedName, row);
            this.MainTable.SetFldValue("No", xxx.No, row);
            this.MainTable.SetFldValue("BaseType", xxx.BaseType, row);
            this.MainTable.SetFldValue("InnerType", xxx.InnerType, row);
            this.MainTable.SetFldValue("IsIdentity", xxx.IsIdentity, row);
            this.MainTable.SetFldValue("NotNull", xxx.NotNull, row);
            this.MainTable.SetFldValue("RealName", xxx.RealName, row);
            this.MainTable.SetFldValue("IsPk", xxx.IsPk, row);
            this.MainTable.SetFldValue("PicType", xxx.PicType, row);
            this.MainTable.SetFldValue("L", xxx.L, row);
            this.MainTable.SetFldValue("Expr", xxx.Expr, row);
            // The standard sub-table row receives the same Id and SavedId as the main row, which
            // keeps the one-to-one link. StdName is not written.
            var std = this.SubTable("ESUserAddPropSetting_0");
            std.SetFldValue("Id", xxx.Id, xxx.SavedId, row);
            std.SetFldValue("DefaultVal", xxx.DefaultVal, row);
            std.SetFldValue("StdId", xxx.StdId, row);
        }
	[System.Diagnostics.DebuggerStepThrough()]	protected override void SetBO_()
        {
        }
	/// <summary>
	/// fldIds is a comma-separated list of integer ids. realNames is a comma-separated list of
	/// column names, each optionally wrapped in square brackets. Either list may be null or empty,
	/// and that step is then skipped.
	/// </summary>
	[System.Diagnostics.DebuggerStepThrough()]	public bool Delete(string fldIds, string realNames)
        {
            var openTrans = false;
            try
            {
                BeginTrans(ref openTrans);
                // Clearing the filter first stops conditions from an earlier call from narrowing
                // this delete.
                this.MainTable.ClearFilter();
                if (!string.IsNullOrEmpty(fldIds))
                {
                    var ids = fldIds.Split(',');
                    // The first id sets the filter, and the rest are added to it. For "5,9", the
                    // filter is Id=5 and then 9 is added. A non-numeric entry throws, which the
                    // catch turns into false.
                    this.MainTable.SetFilter("Id", int.Parse(ids[0]), "");
                    for (var i = 1; i < ids.Length; i++)
                    {
                        MainTable.AddValue2Filter("Id", int.Parse(ids[i]));
                    }
                    if (!Delete(true, true, true))
                    {
                        return false;
                    }
                }
                if (!string.IsNullOrEmpty(realNames))
                {
                    // A separate BOTable on the same table is joined to the open transaction, so
                    // the column changes commit or roll back together with the row delete.
                    var t = new BOTable();
                    t.Connect(m_oConnState);
                    t.SetTableName("ESUserAddPropSetting", "", "", "", "");
                    t.JoinTrans(m_oDba);
                    var x = "";
                    foreach (var z in realNames.Split(','))
                    {
                        x = z;
                        // Only names that start with "[" are stripped of their first and last
                        // characters; for example, "[Col1]" becomes "Col1".
                        if (x.StartsWith("["))
                        {
                            x = x.Substring(1, x.Length - 2);
                        }
                        // Each listed column is passed to ModifyFldType as varchar(200), then
                        // added to the helper table and given a null value.
                        DBHelper.ModifyFldType(m_oDba,"ESUserAddPropSetting", x, x, "varchar(200)", false);
                        t.AddField(x, ESDataTypes.eVarChar, "", "", 0);
                        t.SetFldValue(x, null, 0, false, null, Enum_FldValueState.isNull);
                    }
                    // realNames is passed unchanged, brackets included, as the third argument of
                    // Update2DB.
                    if (!t.Update2DB(-1, "", realNames))
                    {
                        return false;
                    }
                    // In this branch the accessor is committed directly, after the update has
                    // succeeded.
                    if (!this.m_oDba.CommitTrans())
                    {
                        return false;
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                SetErr("ESUserAddPropSettingRepo.Delete >> " + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                // EndTrans runs on every exit path, including the early false returns and the
                // catch, and receives the flag that BeginTrans set.
                EndTrans(openTrans);
            }
        }
	/// <summary>
	/// When dba is given, the repository joins that caller's transaction before doing any work.
	/// </summary>
	[System.Diagnostics.DebuggerStepThrough()]	public bool Save(ref ESUserAddPropSetting x,  CLDBCommon.IDBAccessor dba = null)
        {
            var openTrans = false;
            try
            {
                if (dba != null)
                {
                    this.JoinTrans(dba);
                }
                // An object counts as new when it was not loaded from the database or its Id is 0.
                // A new id is fetched only when Id is 0, so a new object with a preset Id keeps
                // that Id.
                var isNew = !x.ExistsInDB || x.Id==0;
                if(isNew && x.Id == 0)
            {
                    x.Id = DBHelper.GetSysId(m_oConnState,CESEnum_SysId.SysIdFldId, 1);
            }
                // The values are buffered before the transaction begins, so an exception in
                // UpdateDBValues occurs before BeginTrans has set openTrans.
                this.UpdateDBValues(x);
                this.BeginTrans(ref openTrans);

                if (isNew)
                {
                    if (!this.Add(false, "", true))
                    {
                        return false;
                    }
                }
                else
                {
                    if (!this.Update(false, "", false))
                    {
                        return false;
                    }
                }
                // A changed InnerType is applied to the column named by RealName. The first and
                // last characters are always removed here, so RealName must be bracketed; for
                // example, "[Amount]" becomes "Amount".
                if (x.InnerType != x.SavedInnerType)
                {
                    var y = x.RealName.Substring(1,x.RealName.Length-2);
                    DBHelper.ModifyFldType(m_oDba,"ESUserAddPropSetting", y, y, x.InnerType, x.NotNull);
                }
                if (!this.CommitTrans(ref openTrans))
                {
                    return false;
                }
                // The object is refreshed only after a successful commit; on any earlier failure
                // it keeps the values the caller set.
                x.RefreshByDB_();
                return true;
            }
            catch (Exception e)
            {
                SetErr("ESUserAddPropSettingRepo.Save >> " + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(openTrans);
            }
        }
	/// <summary>
	/// Loads every setting whose DtId equals dtId. The result is null on failure and an empty list
	/// when there are no rows. dtId is overwritten with each row's DtId and stays unchanged when no
	/// rows match.
	/// </summary>
	[System.Diagnostics.DebuggerStepThrough()]	public ESUserAddPropSettings GetAll(ref int dtId)
        {
            try
            {

                var list = new ESUserAddPropSettings();
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("DtId", dtId);
                if (!GetList())
                {
                    return null;
                }
                for (var i = 0; i < this.MainTable.RecordNum; i++)
                {
                    var x = CreateBOInst(i);
                    // Each object is added to the list with its Name and its Id as keys.
                    list.Add(x.Name, x, x.Id);
                    dtId = x.DtId;
                }
            return list;
            }
            catch (Exception e)
            {
                SetErr("ESUserAddPropSettingRepo.GetAll >> " + e.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }
    }
}
