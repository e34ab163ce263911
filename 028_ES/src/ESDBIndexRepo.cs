/*
 * Maps index definitions between ES_IdxTable rows (one per index) and ES_IdxFld rows (one per
 * indexed column), and creates or drops the matching physical indexes through DBHelper. Each index
 * is applied to its data table and, where one exists, the table named with a _wi suffix. Reads set
 * a filter, call GetList to fill the shared MainTable and SubTable buffers, then turn each main
 * row into an ESDBIndex through GetIdxs and GetIdx. Saves run the reverse path: SetIdx, then Add
 * or Update, then CreateIdx. Because the buffers and filters are shared across calls, each
 * operation clears the filters or values it relies on first.
 */
using System;
using System.Linq;
using CLDBCommon;

public class ESDBIndexRepo : BOSet
{
    public ESDBIndexRepo()
    {
        Init_();
    }

    protected override void Init_()
    {
        // Runs from the constructor and must precede any query, since GetIdx, SetIdx and the
        // filters refer to these tables and columns by name.
        SetMainTable("ES_IdxTable", "ES_v_IdxTable", "", "", "", "");
        AddFldInMain("IdxId", CLDBCommon.ESDataTypes.esDataInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInMain("DtId", CLDBCommon.ESDataTypes.esDataInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInMain("IdxName", CLDBCommon.ESDataTypes.esDataString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
        AddFldInMain("IsClustered", CLDBCommon.ESDataTypes.esDataInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInMain("IsUnique", CLDBCommon.ESDataTypes.esDataInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInMain("IsIndex", CLDBCommon.ESDataTypes.esDataInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.esDataDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInMain("DtName", CLDBCommon.ESDataTypes.esDataString, "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddAk("DtId,IdxName");
        AddSubTable("ES_IdxFld", "ES_v_IdxFld", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_IdxFld", "IdxId", CLDBCommon.ESDataTypes.esDataInt, "", "", 0, true);
        AddFldInSub("ES_IdxFld", "FldId", CLDBCommon.ESDataTypes.esDataInt, "", "", 0, true);
        AddFldInSub("ES_IdxFld", "OrderBy", CLDBCommon.ESDataTypes.esDataInt, "", "", 0, false);
        AddFldInSub("ES_IdxFld", "FldNo", CLDBCommon.ESDataTypes.esDataInt, "", "", 0, false);
        AddFldInSub("ES_IdxFld", "FldName", CLDBCommon.ESDataTypes.esDataString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_IdxFld", "UpdTime", CLDBCommon.ESDataTypes.esDataDateTime, "", "", 0, false);
        // ES_IdxFld rows join their index through IdxId, with cascade as the first delete action.
        AddFk("ES_IdxFld", "IdxId", "IdxId", Enum_DelAction.cascade, Enum_DelAction.none);
    }

    /// <summary>
    /// Builds the index held at main row r. The sub-table buffer holds column rows for every loaded
    /// index, so each call scans all of them and keeps the matches. With 10 indexes of 3 columns
    /// each, every call reads 30 rows and keeps 3. Flags are stored as ints, and only 1 reads as
    /// true.
    /// </summary>
    private ESDBIndex GetIdx(int r = 0)
    {
        ESDBIndex oIdx = new ESDBIndex();
        oIdx.ExistsInDB = true;
        oIdx.Id = MainTable.GetFldValue<int>("IdxId", r);
        // bId and Name_0 keep the loaded values so a later save can tell a new or renamed index
        // from an unchanged one.
        oIdx.bId = oIdx.Id;
        oIdx.DtId = MainTable.GetFldValue<int>("DtId", r);
        oIdx.Name = MainTable.GetFldValue<string>("IdxName", r);
        oIdx.Name_0 = oIdx.Name;
        oIdx.IsClustered = MainTable.GetFldValue<int>("IsClustered", r) == 1;
        oIdx.IsUnique = MainTable.GetFldValue<int>("IsUnique", r) == 1;
        oIdx.IsIndex = MainTable.GetFldValue<int>("IsIndex", r) == 1;
        oIdx.IsIndex_0 = oIdx.IsIndex;
        oIdx.DtName = MainTable.GetFldValue<string>("DtName", r);
        BOTable subt = null;
        subt = SubTable("ES_IdxFld");
        CESType_IdxFld fld = null;
        for (int r2 = 0; r2 < subt.RecordNum; r2++)
        {
            if (subt.GetFldValue<int>("IdxId", r2) == oIdx.Id)
            {
                fld = new CESType_IdxFld();
                fld.FldId = subt.GetFldValue<int>("FldId", r2);
                fld.OrderBy = (CESEnum_OrdType)subt.GetFldValue<int>("OrderBy", r2);
                fld.FldNo = subt.GetFldValue<int>("FldNo", r2);
                fld.FldName = subt.GetFldValue<string>("FldName", r2);
                oIdx.AddFld(fld);
            }
        }
        return oIdx;
    }

    /// <summary>
    /// For IdxId and IdxName, SetFldValue receives both the current value and the loaded one (bId,
    /// Name_0), while the flags receive only their current value.
    /// </summary>
    private void SetIdx(ESDBIndex x, int r = 0)
    {
        MainTable.SetFldValue("IdxId", x.Id, x.bId, r);
        MainTable.SetFldValue("DtId", x.DtId, x.DtId, r);
        MainTable.SetFldValue("IdxName", x.Name, x.Name_0, r);
        MainTable.SetFldValue("IsClustered", x.IsClustered, r, false);
        MainTable.SetFldValue("IsUnique", x.IsUnique, r, false);
        MainTable.SetFldValue("IsIndex", x.IsIndex, r, false);
        BOTable subt = SubTable("ES_IdxFld");
        CESType_IdxFld oIdxFld = null;
        // Column rows are written at positions 0 to FldCount-1 and all carry x.Id, so an Id just
        // allocated in Save reaches the child rows. FldName is not written.
        for (int r2 = 0; r2 < x.FldCount; r2++)
        {
            oIdxFld = x.IdxFlds.Item(r2);
            subt.SetFldValue("IdxId", x.Id, r2, false);
            subt.SetFldValue("FldId", oIdxFld.FldId, r2, false);
            subt.SetFldValue("OrderBy", (int)oIdxFld.OrderBy, r2, false);
            subt.SetFldValue("FldNo", oIdxFld.FldNo, r2, false);
        }
    }

    /// <summary>
    /// Sets DBMSType2 from the repository's accessor before GetValueStr builds the column list. A
    /// passed accessor is joined as the transaction. A deleted index creates nothing, and the
    /// method returns true whenever it does not throw.
    /// </summary>
    internal bool CreateIdx(ESDBIndex x, CLDBCommon.IDBAccessor oDba = null)
    {
        x.DBMSType2 = m_oDba.DBMSType;
        if (oDba != null)
        {
            JoinTrans(oDba);
        }
        if (!x.IsDelete)
        {
            string idxcol = x.GetValueStr();
            DBHelper.CreateIndex(m_oDba, x.DtName, x.Name, idxcol, x.IsUnique, x.IsClustered);
            // When the _wi table exists, it gets the same index under the same name, but never as
            // unique.
            if (DBHelper.TableExists(m_oDba, x.DtName + "_wi"))
            {
                DBHelper.CreateIndex(m_oDba, x.DtName + "_wi", x.Name, idxcol, false, x.IsClustered);
            }
        }
        return true;
    }

    internal void DropIdx(ESDBIndex x)
    {
        // Drops by the current Name and IsIndex, whereas Save drops by Name_0 and IsIndex_0.
        DBHelper.DropIndex(m_oDba, x.DtName, x.Name, x.IsIndex);
    }

    /// <summary>
    /// Loads every index of table dtId. A non-empty fldIds is passed to SetFilterIn on the column
    /// rows, and whether that filter is absent is passed as GetList's first argument. Returns null
    /// on failure with the message recorded through SetErr, and RemoveIdxFldInIndexes tests for
    /// that null.
    /// </summary>
    public ESDBIndexs GetAll(int dtId, string fldIds = "")
    {
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("DtId", dtId, "=");
            bool noFldFilter = string.IsNullOrEmpty(fldIds);
            if (!noFldFilter)
            {
                BOTable subt = SubTable("ES_IdxFld");
                subt.SetFilterIn("FldId", fldIds);
            }
            if (!GetList(noFldFilter, false, "", false, "", "", false))
            {
                return null;
            }
            return GetIdxs();
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBIndex.GetAll: " + ex.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }

    private ESDBIndexs GetIdxs()
    {
        ESDBIndexs idxs = new ESDBIndexs();
        ESDBIndex idx = null;
        for (int r = 0; r < MainTable.RecordNum; r++)
        {
            idx = GetIdx(r);
            idxs.Add(idx.Name, idx, idx.Id);
        }
        return idxs;
    }

    /// <summary>
    /// Saves a whole collection in one transaction. flag records whether this call opened it, and
    /// EndTrans in finally runs on every path, including the early false returns.
    /// </summary>
    public bool Save(ref ESDBIndexs idxs)
    {
        bool flag = false;
        try
        {
            BeginTrans(ref flag);
            if (idxs.IdxDeleted.Count > 0)
            {
                ClearFilter();
                // The filter starts as an in filter on the first deleted Id, and AddValue2Filter
                // appends the rest. For example, deleted Ids 7, 9 and 12 are all removed by one
                // Delete call.
                MainTable.SetFilter("IdxId", idxs.IdxDeleted[0].Id, "in");
                for (int i = 1; i < idxs.IdxDeleted.Count; i++)
                {
                    MainTable.AddValue2Filter("IdxId", idxs.IdxDeleted[i].Id);
                }
                bool flag2 = Delete(true, false, true);
                if (!flag2)
                {
                    return false;
                }
                foreach (ESDBIndex idx in idxs.IdxDeleted)
                {
                    // Once the rows are gone, each physical index is dropped from the data table
                    // and from its _wi table.
                    DBHelper.DropIndex(m_oDba, idx.DtName, idx.Name, idx.IsIndex);
                    DBHelper.DropIndex(m_oDba, idx.DtName + "_wi", idx.Name, idx.IsIndex);
                }
            }
            {
                for (int i = 0; i < idxs.Count; i++)
                {
                    ESDBIndex idx = idxs.Item(i);
                    // A bId of 0 marks an index never saved. Save assigns its Id, and AddId then
                    // records it in the collection.
                    bool flag2 = (idx.bId == 0);
                    // commit is false, so each index joins this transaction instead of committing
                    // on its own.
                    if (!Save(ref idx, false))
                    {
                        return false;
                    }
                    if (flag2)
                    {
                        idxs.AddId(idx.Id, idx.Name);
                    }
                }
            }
            bool r = CommitTrans(ref flag);
            if (r)
            {
                // Only a successful commit clears the pending deletions and resets each index's
                // loaded values. A failed commit leaves IdxDeleted and those values as they were.
                idxs.IdxDeleted.Clear();
                foreach (ESDBIndex x in idxs)
                {
                    x.RefreshByDB_();
                }
            }
            return r;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBIndex.Save: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    public bool Save(ref ESDBIndex x, bool commit = true)
    {
        // An index that is neither changed nor deleted returns true with no database work.
        if (!x.IsChange && !x.IsDelete)
        {
            return true;
        }
        bool flag = false;
        try
        {
            // An index with no columns is removed as if deleted. The physical drop uses Name_0 and
            // IsIndex_0, the values as loaded, so a renamed index is dropped under its old name,
            // and only when ExistsInDB shows it was stored.
            if (x.IsDelete || x.FldCount == 0)
            {
                MainTable.ClearFilter();
                MainTable.SetFilter("IdxId", x.Id, "=");
                if (!Delete(true, commit, true))
                {
                    return false;
                }
                if (x.ExistsInDB)
                {
                    DBHelper.DropIndex(m_oDba, x.DtName, x.Name_0, x.IsIndex_0);
                    DBHelper.DropIndex(m_oDba, x.DtName + "_wi", x.Name_0, x.IsIndex_0);
                }
                return true;
            }
            // Inserts when the index has no Id or was never stored. An Id of 0 is first replaced
            // by one allocated through GetSysId.
            bool flag2 = x.Id == 0 || !x.ExistsInDB;
            if (x.Id == 0)
            {
                x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdIdxId, 1);
            }
            ClearValues();
            SetIdx(x);
            bool r = false;
            // With commit false, the caller owns the transaction, and RefreshByDB_ is left to the
            // caller, as the collection Save does.
            if (commit)
            {
                BeginTrans(ref flag);
            }
            r = (flag2 ? Add(false, "", true) : Update());
            if (!r)
            {
                return false;
            }
            if (!CreateIdx(x))
            {
                return false;
            }
            r = (commit ? CommitTrans(ref flag) : true);
            if (r)
            {
                if (commit)
                {
                    x.RefreshByDB_();
                }
            }
            return r;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBIndex.Save: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Removes column fldId from every index that uses it. It first loads the indexes holding that
    /// column only to learn their table, then reloads all indexes of the first one's table. Each
    /// affected index loses the column and its uniqueness, has its physical index dropped by
    /// current name, and is saved without commit inside the caller's transaction; Save deletes any
    /// index left with no columns. Failures throw through ThrowError instead of returning false.
    /// </summary>
    internal void RemoveIdxFldInIndexes(int fldId)
    {
        ClearValuesAndFilter();
        BOTable subt = SubTable("ES_IdxFld");
        subt.SetFilter("FldId", fldId, "=");
        if (!GetList(false, false, "", false, "", "", false))
        {
            ThrowError(ErrInfo);
        }
        ESDBIndexs idxs = GetIdxs();
        if (idxs.Count == 0)
        {
            return;
        }
        ESDBIndexs allIdxs = GetAll(idxs.Item(0).DtId);
        if (allIdxs == null)
        {
            ThrowError(ErrInfo);
        }
        foreach (ESDBIndex idx in allIdxs)
        {
            if (!idx.IdxFlds.ContainsId(fldId))
            {
                continue;
            }
            idx.RemoveFldId(fldId);
            if (idx.IsUnique)
            {
                idx.IsUnique = false;
            }
            idx.IsChange = true;
            DropIdx(idx);
            ESDBIndex x = idx;
            if (!Save(ref x, false))
            {
                ThrowError(ErrInfo);
            }
        }
    }

    /// <summary>
    /// Deletes and commits every index row of table dtId. No DBHelper drop is made here. Exceptions
    /// are recorded through SetErr and returned as false.
    /// </summary>
    internal bool Delete(int dtId)
    {
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("DtId", dtId, "=");
            return Delete(true, true, true);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBIndex.Delete: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }
}
