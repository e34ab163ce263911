/*
 * Loads, saves and deletes ESDBTable definitions through the main table and sub-tables inherited
 * from cPurDtRepo, and builds DDL and cleanup SQL for tables derived from them. Queries set
 * filters on MainTable and on sub-tables, call the base GetOne or GetList, and then turn each
 * loaded row into an ESDBTable through _GetBO. _GetBO also attaches the comma-joined Rt ids and
 * names that _GetRela groups from the ES_v_Rtts rows. Writes run between BeginTrans/CommitTrans
 * and EndTrans, keyed by a bStated flag, and field rows are written by an ESDBFieldRepo that joins
 * the same transaction. Filter and value state lives on the repository itself and m_oRtMap is
 * rebuilt per load, so each public query clears earlier filters before setting its own.
 */
using System;
using System.Xml;
using System.Xml.XPath;
using System.Collections.Generic;
using CLDBCommon;
using System.Linq;

public class ESDBTableRepo : cPurDtRepo
{
    public ESDBTableRepo()
    {
        // Init_ must run before any query, since every method below addresses sub-tables by the
        // names registered there.
        Init_();
    }

    /// <summary>
    /// base.Init_ runs first so the main table and the base sub-tables exist before these four view
    /// sub-tables are added. All four use save action none and a one-to-many relation, so this
    /// repository only reads them.
    /// </summary>
    protected override void Init_()
    {
        base.Init_();

        // Each ES_v_Rtts row links one DtId to one RtId and RtName; _GetRela groups these rows per
        // table, and GetAll filters on RtId here.
        AddSubTable("ES_v_Rtts", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_v_Rtts", "DtId", ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_Rtts", "RtId", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_Rtts", "RtName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // Joins the sub-table's DtId to the main table's DtId, with both delete actions set to
        // none.
        AddFk("ES_v_Rtts", "DtId", "DtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);

        // Each ES_v_DtOnSameRt row pairs two tables (DtId1/DtName1/State1 and
        // DtId2/DtName2/State2) under one RtId; GetRelaDtNames and AllTmpsNotHasWf query it by
        // DtName1 and State2.
        AddSubTable("ES_v_DtOnSameRt", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_v_DtOnSameRt", "RtId", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "DtId1", ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "DtName1", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "State1", ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "DtId2", ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "DtName2", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "State2", ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // The pair rows hang off the main table through DtId1, so the joined table is always the
        // first table of the pair.
        AddFk("ES_v_DtOnSameRt", "DtId", "DtId1", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);

        // ES_v_DtDesignAcl holds one row per user and table, with integer flags Qry, Rewrite, Map
        // and Dgn. The designer list methods filter on UserId and one of these flags. Every field
        // here reuses the same display name.
        AddSubTable("ES_v_DtDesignAcl", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_v_DtDesignAcl", "UserId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtDesignAcl", "DtId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtDesignAcl", "Qry", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtDesignAcl", "Rewrite", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtDesignAcl", "Map", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtDesignAcl", "Dgn", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFk("ES_v_DtDesignAcl", "DtId", "DtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);

        // ES_v_UserDBTableInfo carries row counts and KB/MB size figures per table;
        // GetUserDBTableInfo returns it whole as a recordset.
        AddSubTable("ES_v_UserDBTableInfo", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "DtName");
        AddFldInSub("ES_v_UserDBTableInfo", "DtId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDBTableInfo", "DtName", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_v_UserDBTableInfo_DtName), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDBTableInfo", "CreDate", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_v_UserDBTableInfo_CreDate), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDBTableInfo", "MapByRtNames", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_v_UserDBTableInfo_MapByRtNames), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDBTableInfo", "RowCount", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_v_UserDBTableInfo_RowCount), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDBTableInfo", "TotalKB", ESDataTypes.esFloat, GetDisplayName(Enum_DispName.ES_v_UserDBTableInfo_TotalKB), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDBTableInfo", "TotalMB", ESDataTypes.esFloat, GetDisplayName(Enum_DispName.ES_v_UserDBTableInfo_TotalMB), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDBTableInfo", "UsedKB", ESDataTypes.esFloat, GetDisplayName(Enum_DispName.ES_v_UserDBTableInfo_UsedKB), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDBTableInfo", "UsedMB", ESDataTypes.esFloat, GetDisplayName(Enum_DispName.ES_v_UserDBTableInfo_UsedMB), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDBTableInfo", "UnusedKB", ESDataTypes.esFloat, GetDisplayName(Enum_DispName.ES_v_UserDBTableInfo_UnusedKB), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_UserDBTableInfo", "UnusedMB", ESDataTypes.esFloat, GetDisplayName(Enum_DispName.ES_v_UserDBTableInfo_UnusedMB), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFk("ES_v_UserDBTableInfo", "DtId", "DtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
    }

    /// <summary>
    /// Builds an ESDBTable from main-table row iRow. ExistsInDB is set to true so a later Save
    /// takes the update path. Base columns are copied through the cPureDt view of the same object,
    /// and then _GetRela adds the Rt lists.
    /// </summary>
    private ESDBTable _GetBO(int iRow = 0)
    {
        ESDBTable oNewEleEtt = new ESDBTable();
        oNewEleEtt.ExistsInDB = true;

        cPureDt oPureDt = oNewEleEtt;
        this._GetBO0(ref oPureDt, iRow);
        this._GetRela(ref oNewEleEtt, iRow);

        return oNewEleEtt;
    }

    /// <summary>
    /// Maps a DtId to a two-element list: the joined RtIds and the joined RtNames. Each string
    /// carries a leading comma while it is being built. The map is rebuilt when row 0 is read and
    /// reused for the later rows of the same load.
    /// </summary>
    Dictionary<int, List<string>> m_oRtMap = null;
    /// <summary>
    /// Precondition: a call with iRow 0 must come before any other row, because m_oRtMap stays null
    /// until then. Loops over the result call _GetBO(0) first, which meets this.
    /// </summary>
    private void _GetRela(ref ESDBTable x, int iRow)
    {
        List<string> arr = null;
        if (iRow == 0)
        {
            BOTable oRts = SubTable("ES_v_Rtts");
            int iDtId = 0;
            m_oRtMap = new Dictionary<int, List<string>>();
            // Reads every loaded ES_v_Rtts row regardless of iRow, grouping all table-to-Rt links
            // in one pass.
            for (int i = 0; i < oRts.RecordNum; i++)
            {
                iDtId = oRts.GetFldValue<int>("DtId", i);
                if (m_oRtMap.ContainsKey(iDtId))
                {
                    arr = m_oRtMap[iDtId];
                    // Appends to an existing group. For rows (5,"A","X") and (5,"B","Y"), the
                    // entry for 5 becomes [",A,B", ",X,Y"].
                    arr[0] += "," + oRts.GetFldText("RtId", i);
                    arr[1] += "," + oRts.GetFldText("RtName", i);
                }
                else
                {
                    arr = new List<string>();
                    // A new group starts with a comma too, so appending stays uniform and a single
                    // Substring(1) later strips the lead.
                    arr.Add("," + oRts.GetFldText("RtId", i));
                    arr.Add("," + oRts.GetFldText("RtName", i));
                    m_oRtMap.Add(iDtId, arr);
                }
            }
        }

        // A table with no Rt rows keeps its MapByRtIds and MapByRtNames unchanged. Otherwise
        // ",A,B" becomes "A,B".
        if (m_oRtMap.ContainsKey(x.Id))
        {
            arr = m_oRtMap[x.Id];
            x.MapByRtIds = arr[0].Substring(1);
            x.MapByRtNames = arr[1].Substring(1);
        }
    }

    /// <summary>
    /// Clears every current value before _SetBO0 writes x into row iRow, so no values from an
    /// earlier load leak into the Add or Update that Save runs next.
    /// </summary>
    private void _SetBO(ESDBTable x, int iRow = 0)
    {
        this.ClearValues();
        this._SetBO0(x, iRow);
    }

    /// <summary>
    /// Clears earlier values and filters, then filters on DtId. The id is passed on as text only so
    /// that a not-found error can name it.
    /// </summary>
    public ESDBTable GetOne(int dtId, bool withFlds = true, bool withRts = false, bool withVirtual = false)
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("DtId", dtId);

        return _GetOne(withFlds, withRts, dtId.ToString(), withVirtual);
    }

    /// <summary>
    /// Same as the id overload, but matches on DtName; the name is also used in the not-found
    /// error.
    /// </summary>
    public ESDBTable GetOne(string name, bool withFlds = true, bool withRts = false, bool withVirtual = false)
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("DtName", name);

        return _GetOne(withFlds, withRts, name, withVirtual);
    }

    /// <summary>
    /// Builds the comma list of sub-tables to load. For example, withFlds and withRts both true
    /// give ",ES_DataField,ES_v_Rtts", which becomes "ES_DataField,ES_v_Rtts,ES_DtDesignAcl". With
    /// both false the list stays empty and ES_DtDesignAcl is not added.
    /// </summary>
    private ESDBTable _GetOne(bool withFlds = true, bool withRts = false, string name = "", bool withVirtual = false)
    {
        string sSubTable = "";

        if (withFlds)
        {
            sSubTable += ",ES_DataField";
        }
        if (withRts)
        {
            sSubTable += ",ES_v_Rtts";
        }

        // Virtual fields are filtered out before the load unless withVirtual is set; without
        // fields the filter is never set.
        if (withFlds && !withVirtual)
        {
            SubTable("ES_DataField").SetFilter("IsVirtual", 0);
        }

        if (!string.IsNullOrEmpty(sSubTable))
        {
            sSubTable = sSubTable.Substring(1);
            sSubTable += ",ES_DtDesignAcl";
        }
        // A failed base load has already recorded its error, so this only returns null.
        if (!this.GetOne(false, sSubTable))
        {
            return null;
        }
        // A successful load with no matching row sets error 24100 with the id or name that was
        // asked for.
        if (MainTable.RecordNum == 0)
        {
            SetErr(24100, name);
            return null;
        }

        // Row 0 is used, which also rebuilds m_oRtMap from the ES_v_Rtts rows loaded just above.
        ESDBTable x = this._GetBO();

        return x;
    }

    /// <summary>
    /// Reloads only the ES_DataField rows of x.Id, with "FldNo" passed to GetList, and copies them
    /// into x through _GetBO_Flds. A load failure copies the sub-table's error and returns false.
    /// </summary>
    public bool GetFlds_(ref ESDBTable x)
    {
        BOTable oFields = SubTable("ES_DataField");
        oFields.ClearValuesAndFilter();
        oFields.SetFilter("DtId", x.Id);
        if (!oFields.GetList(false, "", "FldNo", false, 0, false))
        {
            SetErr(oFields.ErrInfo);
            return false;
        }
        cPureDt oPureDt = x;
        this._GetBO_Flds(ref oPureDt);

        return true;
    }

    /// <summary>
    /// Steps run in order: give new fields ids, collect the ids of removed fields, save each field,
    /// delete the removed ones, then create the primary key. With commit false the caller owns the
    /// transaction, as when Save calls this.
    /// </summary>
    public bool UpdateFlds(ref ESDBTable x, bool newOnly = false, bool commit = true)
    {
        bool bStated = false;

        try
        {
            int iNeeded = 0;
            // Counts the fields with Id 0 so that one GetSysId call can reserve a block for all of
            // them.
            for (int i = 0; i < x.Fields.Count; i++)
            {
                if (x.Fields[i].Id == 0) iNeeded++;
            }
            int iSysId = 0;
            if (iNeeded > 0)
            {
                // The returned value is used as the first id of a consecutive block. For 3 new
                // fields and a return of 100, the ids become 100, 101 and 102, and each new field
                // also gets this table's DtId.
                iSysId = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdFldId, iNeeded);

                for (int i = 0; i < x.Fields.Count; i++)
                {
                    if (x.Fields[i].Id == 0)
                    {
                        x.Fields[i].Id = iSysId;
                        x.Fields[i].DtId = x.Id;
                        iSysId++;
                    }
                }
            }
            // Runs before any field is saved, so it compares the stored fields of this table with
            // the ids now in x.Fields. It throws on a load failure, and the catch below turns that
            // into false.
            string sDeleted = GetDeletedFldIds(x);

            ESDBFieldRepo oRepo = new ESDBFieldRepo();
            // The field repository joins this repository's transaction, so field writes commit or
            // roll back with the table's own changes.
            oRepo.JoinTrans(this);


            if (commit)
            {
                BeginTrans(ref bStated);
            }

            ESDBField fld;
            string sPks = "";
            DBMSTypes eDbmsType = m_oDba.DBMSType;
            // A table with a DsId saves its fields using the table's FdsDbmsType instead of the
            // connection's DBMS type.
            if (x.DsId != 0)
            {
                eDbmsType = x.FdsDbmsType;
            }

            for (int i = 0; i < x.Fields.Count; i++)
            {
                fld = x.Fields[i];
                // Primary-key names are gathered before the newOnly skip, so the key built below
                // covers every PK field, old and new.
                if (fld.IsPk)
                {
                    sPks += "," + fld.RealName;
                }

                if (newOnly && fld.ExistsInDB)
                {
                    continue;
                }

                // The third argument is true only for a created table with DsId 0. The first
                // failing field stops the loop and copies its error.
                if (!oRepo.Save(ref fld, eDbmsType, x.Created && x.DsId == 0, m_oDba))
                {
                    SetErr(oRepo.ErrInfo);
                    return false;
                }
            }
            if (!string.IsNullOrEmpty(sPks))
            {
                sPks = sPks.Substring(1);
            }

            if (!string.IsNullOrEmpty(sDeleted))
            {
                if (!oRepo.Delete(x.Id, sDeleted))
                {
                    // Error 10120 from the field repository is reported as 24103; any other error
                    // is copied unchanged.
                    if (oRepo.ErrNumber == 10120)
                    {
                        SetErr(24103);
                    }
                    else
                    {
                        SetErr(oRepo.ErrInfo);
                    }
                    return false;
                }
            }

            // A key named "pk_" plus the table id is created only for a created, non-view table
            // with DsId 0 and at least one PK field. Its columns are the RealNames, for example
            // "a,b".
            if (x.Created && !x.IsView && x.DsId == 0 && !string.IsNullOrEmpty(sPks))
            {
                DBHelper.CreatePk(m_oDba, x.Name, "pk_" + x.Id, sPks);
            }
            bool bOk = true;
            if (commit)
            {
                bOk = this.CommitTrans(ref bStated);
            }
            return bOk;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            // EndTrans runs on every exit, early returns included, and is given bStated as set by
            // BeginTrans.
            EndTrans(bStated);
        }
    }

    /// <summary>
    /// Returns the comma-joined FldIds stored for x.Id that are not in x.Fields, for example "7,9",
    /// or "" when there are none. The first id opens a "not in" filter and the others are added to
    /// it. If x.Fields is empty no FldId filter is set, so every stored field of the table is
    /// returned.
    /// </summary>
    private string GetDeletedFldIds(ESDBTable x)
    {
        BOTable fields = this.SubTable("ES_DataField");
        fields.ClearValuesAndFilter();
        fields.SetFilter("DtId", x.Id);
        if (x.Fields.Count > 0)
        {
            fields.SetFilter("FldId", x.Fields[0].Id, "not in");
            for (int i = 1; i < x.Fields.Count; i++)
            {
                fields.AddValue2Filter("FldId", x.Fields[i].Id);
            }
        }
        if (!fields.GetList(false, "FldId"))
        {
            throw new ESDBException(fields.ErrDescription);
        }
        if (fields.RecordNum == 0)
        {
            return "";
        }
        string fldIdsDeleted = fields.GetFldText("FldId", 0);
        for (int i = 1; i < fields.RecordNum; i++)
        {
            fldIdsDeleted += "," + fields.GetFldText("FldId", i);
        }
        return fldIdsDeleted;
    }

    /// <summary>
    /// Inserts or updates the table row inside one transaction. When dba is given, this repository
    /// first joins that accessor's transaction.
    /// </summary>
    public bool Save(ref ESDBTable x, bool withFlds = true, IDBAccessor dba = null)
    {
        bool bStated = false;
        try
        {
            if (dba != null)
            {
                JoinTrans(dba);
            }

            // A new row is assumed when the object is not marked as stored or has no id. An object
            // marked not stored but already holding an id keeps that id.
            bool bIsAdd = !x.ExistsInDB || x.Id == 0;
            if (bIsAdd && x.Id == 0)
            {
                // The id is reserved before _SetBO so that the row written carries it.
                x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdDtId, 1);
            }
            _SetBO(x);

            bool bOk = false;
            this.BeginTrans(ref bStated);
            if (bIsAdd)
            {
                // The add path inserts only the table row; withFlds has no effect here.
                bOk = this.Add(false);
            }
            else
            {
                bOk = this.Update(false);
                if (!bOk)
                {
                    return false;
                }

                if (withFlds)
                {
                    // Field changes run inside this transaction, with commit false so that
                    // UpdateFlds neither commits nor ends it.
                    bOk = UpdateFlds(ref x, false, false);
                }
            }

            if (!bOk)
            {
                return false;
            }

            bOk = this.CommitTrans(ref bStated);
            if (bOk)
            {
                // The object is refreshed only after a successful commit.
                x.RefreshByDB_();
            }
            return bOk;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBTable.Save: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bStated);
        }
    }

    /// <summary>
    /// Deletes the table's field rows through an ESDBFieldRepo that joins this accessor, then the
    /// table row itself, inside one transaction.
    /// </summary>
    public bool Delete(int id)
    {
        bool bStated = false;
        try
        {
            ESDBFieldRepo oRepo = new ESDBFieldRepo();
            oRepo.JoinTrans(this.m_oDba);

            BeginTrans(ref bStated);

            if (!oRepo.Delete(id, ""))
            {
                // Error 10120 from the field step is reported as 24103, as in UpdateFlds.
                if (oRepo.ErrNumber == 10120)
                {
                    SetErr(24103);
                }
                else
                {
                    SetErr(oRepo.ErrInfo);
                }
                return false;
            }


            // Earlier main-table filters are cleared so that the delete matches only this DtId.
            this.MainTable.ClearFilter();
            MainTable.SetFilter("DtId", id);
            if (!Delete(true, false, true))
            {
                if (this.ErrNumber == 10120)
                {
                    // For 10120, the text between the first "[" and the last "]" is split on
                    // commas. If element 1 is "9", the message is rebuilt from elements 5 and 3;
                    // for example "[a,9,c,F1,e,T1]" gives T1 then F1. Any other 10120 keeps its
                    // original text.
                    string sErrFlds = ErrDescription.Substring(ErrDescription.IndexOf("[") + 1);
                    sErrFlds = sErrFlds.Remove(sErrFlds.LastIndexOf("]"));
                    string[] arrErrFlds = sErrFlds.Split(',');
                    if (arrErrFlds[1] == "9")
                    {
                        this.SetErr(10120, string.Format("模板[{0}]表间公式[{1}]引用", arrErrFlds[5], arrErrFlds[3]));
                    }
                }

                return false;
            }

            return CommitTrans(ref bStated);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBTable.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bStated);
        }
    }

    /// <summary>
    /// Returns the comma-joined DtName2 values paired with dtName, limited to pairs whose State2 is
    /// 1 and to rtId when one is given. When no pair is found it returns dtName itself. On a load
    /// failure it returns "" with the error set.
    /// </summary>
    public string GetRelaDtNames(string rtId, string dtName)
    {
        try
        {
            BOTable related = SubTable("ES_v_DtOnSameRt");
            related.ClearValuesAndFilter();
            if (!string.IsNullOrEmpty(rtId))
            {
                related.SetFilter("RtId", rtId);
            }
            related.SetFilter("DtName1", dtName);
            related.SetFilter("State2", 1);
            if (!related.GetList(true, "DtName2"))
            {
                SetErr(related.ErrInfo);
                return "";
            }
            if (related.RecordNum == 0)
            {
                return dtName;
            }

            return related.LinkFldValue("DtName2", "", ",");
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBTable.GetRelaDtName: " + ex.Message, CESEnum_ErrType.Customed);
            return "";
        }
    }

    /// <summary>
    /// Returns true for an empty name. Otherwise it returns true only when pairs with State2 1
    /// exist for dtName and none of their RtIds has a workflow. No pairs, any workflow found, or an
    /// error all return false.
    /// </summary>
    public bool AllTmpsNotHasWf(string dtName)
    {
        if (string.IsNullOrEmpty(dtName))
        {
            return true;
        }

        try
        {
            BOTable related = SubTable("ES_v_DtOnSameRt");
            related.ClearValuesAndFilter();
            related.SetFilter("DtName1", dtName);
            related.SetFilter("State2", 1);
            if (!related.GetList(true, "RtId"))
            {
                SetErr(related.ErrInfo);
                return false;
            }
            if (related.RecordNum == 0)
            {
                return false;
            }

            cWorkflowRepo oRepo = new cWorkflowRepo();
            // The workflow repository uses this repository's connection state.
            oRepo.Connect(this.m_oConnState);
            for (int i = 0; i < related.RecordNum; i++)
            {
                if (oRepo.HasWorkflow(related.GetFldValue<string>("RtId", i)))
                {
                    return false;
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBTable.AllTmpsNotHasWf: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// Puts dtName into the main table's values and inverts CheckKeyUnique, so the result is true
    /// when that DtName is not unique.
    /// </summary>
    public bool CheckDtExist(string dtName)
    {
        this.MainTable.ClearValues();
        this.MainTable.SetFldValue("DtName", dtName);
        return !this.MainTable.CheckKeyUnique("DtName");
    }

    /// <summary>
    /// Translates each set member of the filter into a condition, loads the matching tables, and
    /// keys the result by name and id. It returns null on any failure.
    /// </summary>
    public ESDBTables GetAll(CESType_FilterTable filter, bool withFlds = true, bool withRts = false)
    {
        try
        {
            ESDBTables dts = new ESDBTables();
            ClearValuesAndFilter();

            string sSubTable = "";
            if (filter.simpleInfo)
            {
                // With simpleInfo, the string "DtId,DtName" is passed to GetList in place of the
                // empty default.
                sSubTable = "DtId,DtName";
            }
            if (filter.noView)
            {
                MainTable.SetFilter("IsView", 0);
            }
            if (filter.createdOnly)
            {
                MainTable.SetFilter("State", 1);
            }
            if (!string.IsNullOrEmpty(filter.fdsName))
            {
                MainTable.SetFilter("FDsName", filter.fdsName);
            }
            if (!string.IsNullOrEmpty(filter.rtId))
            {
                // The RtId condition goes on the ES_v_Rtts sub-table, not on the main table.
                BOTable oRts = SubTable("ES_v_Rtts");
                oRts.SetFilter("RtId", filter.rtId);
            }
            if (!string.IsNullOrEmpty(filter.dtNames))
            {
                // Splits the names into one "in" filter; for example "A,B,C" gives DtName in (A,
                // B, C). Entries are not trimmed, so spaces after commas stay part of the values.
                string[] arr = filter.dtNames.Split(',');

                MainTable.SetFilter("DtName", arr[0], "in");
                for (int i = 1; i < arr.Length; i++)
                {
                    MainTable.AddValue2Filter("DtName", arr[i]);
                }
            }
            if (!string.IsNullOrEmpty(filter.dtIds))
            {
                string[] arr = filter.dtIds.Split(',');

                MainTable.SetFilter("DtId", arr[0], "in");
                for (int i = 1; i < arr.Length; i++)
                {
                    MainTable.AddValue2Filter("DtId", arr[i]);
                }
            }

            if (filter.canMapOnly)
            {
                MainTable.SetFilter("IfCanMap", 1);
            }

            // usrTable requires BuiltIn 0 and DsId 0, sysTable requires BuiltIn 1, and fpTable
            // requires BuiltIn 0 with DsId other than 0. Any other value adds no condition.
            switch ((CESEnum_UserTableType)filter.tableType)
            {
                case CESEnum_UserTableType.usrTable:
                    MainTable.SetFilter("BuiltIn", 0);
                    MainTable.SetFilter("DsId", 0);
                    break;
                case CESEnum_UserTableType.sysTable:
                    MainTable.SetFilter("BuiltIn", 1);
                    break;
                case CESEnum_UserTableType.fpTable:
                    MainTable.SetFilter("BuiltIn", 0);
                    MainTable.SetFilter("DsId", 0, "<>");
                    break;
            }
            // A positive dsId adds an exact DsId condition after the table-type switch.
            if (filter.dsId > 0)
            {
                MainTable.SetFilter("DsId", filter.dsId);
            }

            string sSubList = "";
            if (withFlds)
            {
                sSubList += ",ES_DataField";
            }
            if (withRts)
            {
                sSubList += ",ES_v_Rtts";
            }
            if (!string.IsNullOrEmpty(sSubList))
            {
                sSubList = sSubList.Substring(1);
            }
            // The fourth argument is true only when no sub-table list was requested.
            if (!this.GetList(false, false, "DtName", string.IsNullOrEmpty(sSubList), sSubTable, sSubList, false, false))
            {
                return null;
            }

            ESDBTable x;
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                // Row 0 comes first, so m_oRtMap is built before the later rows read it.
                x = this._GetBO(i);
                dts.Add(x.Name, x, x.Id);
            }

            return dts;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBTable.GetAll: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// A userId of 0 matches every ACL row with a UserId above 0; any other value matches only that
    /// user. Either way the Qry flag must be 1.
    /// </summary>
    public ESDBTables GetAllForDesigner_Qry(int userId, bool withSysTable = true)
    {
        try
        {
            ESDBTables dts = new ESDBTables();
            ClearValuesAndFilter();

            //sys user can check all tables & cross-fp-tables
            //but just load all log-visitable tables included sys-tables
            BOTable acl = SubTable("ES_v_DtDesignAcl");
            if (userId == 0)
            {
                acl.SetFilter("UserId", 0, ">");
            }
            else
            {
                acl.SetFilter("UserId", userId);
            }
            acl.SetFilter("Qry", 1);
            if (!this.GetList(false, false, "", false, "", "ES_v_Rtts", false, true))
            {
                return null;
            }
            if (withSysTable)
            {
                // A second GetList, filtered to BuiltIn 1, brings in built-in tables when
                // withSysTable is set.
                MainTable.ClearFilter();
                MainTable.SetFilter("BuiltIn", 1);
                if (!this.GetList(true, true, "", true))
                {
                    return null;
                }
            }

            ESDBTable dt;
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                dt = this._GetBO(i);
                // A name seen on an earlier row is skipped, so each table name appears at most
                // once even when several ACL rows match it.
                if (!dts.ContainsKey(dt.Name))
                {
                    dts.Add(dt.Name, dt);
                }
            }

            return dts;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBTable.GetAllForDesigner: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Same pattern as the query list, but the ACL Rewrite flag must be 1. With withFds false,
    /// tables with a DsId are excluded.
    /// </summary>
    public ESDBTables GetAllForDesigner_Write(int userId, bool withFds = true)
    {
        try
        {
            ESDBTables dts = new ESDBTables();
            ClearValuesAndFilter();

            BOTable acl = SubTable("ES_v_DtDesignAcl");
            if (userId == 0)
            {
                acl.SetFilter("UserId", 0, ">");
            }
            else
            {
                acl.SetFilter("UserId", userId);
            }
            acl.SetFilter("Rewrite", 1);
            if (!withFds)
            {
                this.MainTable.SetFilter("DsId", 0);
            }
            if (!this.GetList(false, false, "", false, "", "ES_v_Rtts", false, true))
            {
                return null;
            }

            ESDBTable dt;
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                dt = this._GetBO(i);
                if (!dts.ContainsKey(dt.Name))
                {
                    dts.Add(dt.Name, dt);
                }
            }

            return dts;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBTable.GetAllForDesigner: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Same pattern again, keyed on the ACL Map flag, with the same DsId restriction when withFds
    /// is false.
    /// </summary>
    public ESDBTables GetAllForDesigner_Map(int userId, bool withFds = true)
    {
        try
        {
            ESDBTables dts = new ESDBTables();
            ClearValuesAndFilter();

            BOTable acl = SubTable("ES_v_DtDesignAcl");
            if (userId == 0)
            {
                acl.SetFilter("UserId", 0, ">");
            }
            else
            {
                acl.SetFilter("UserId", userId);
            }
            acl.SetFilter("Map", 1);
            if (!withFds)
            {
                this.MainTable.SetFilter("DsId", 0);
            }
            if (!this.GetList(false, false, "", false, "", "ES_v_Rtts", false, true))
            {
                return null;
            }

            ESDBTable dt;
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                dt = this._GetBO(i);
                if (!dts.ContainsKey(dt.Name))
                {
                    dts.Add(dt.Name, dt);
                }
            }

            return dts;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBTable.GetAllForDesigner: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Sets a BaseType of 11 filter on ES_DataField before loading. Unlike the designer lists,
    /// names are added with no duplicate check.
    /// </summary>
    public ESDBTables GetHaveFpTmpTables()
    {
        try
        {
            ESDBTables dts = new ESDBTables();
            ClearValuesAndFilter();

            BOTable oFlds = SubTable("ES_DataField");
            oFlds.SetFilter("BaseType", 11);
            if (!this.GetList(false, false, "", true))
            {
                return null;
            }

            ESDBTable dt;
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                dt = this._GetBO(i);
                dts.Add(dt.Name, dt);
            }

            return dts;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBTable.GetHaveFpTmpTables: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// True only for a non-empty set in which every table has InLinkServer, an Oracle FdsDbmsType,
    /// and the same DsId as the first table. For example, DsIds 3, 3, 4 fail at the third table.
    /// </summary>
    public bool CheckCanUseOpenquery(ESDBTables dts)
    {
        if (dts.Count == 0)
        {
            return false;
        }
        ESDBTable dt;
        int dsId = 0;
        for (int i = 0; i < dts.Count; i++)
        {
            dt = dts.Item(i);
            if (!dt.InLinkServer)
            {
                return false;
            }

            if (!DBHelper.IsOracle(dt.FdsDbmsType))
            {
                return false;
            }

            if (i == 0)
            {
                dsId = dt.DsId;
            }
            else
            {
                if (dt.DsId != dsId)
                {
                    return false;
                }
            }
        }

        return true;
    }

    /// <summary>
    /// Builds unsaved table and field objects from an XML definition instead of the database. Any
    /// parse or lookup error returns null with the message stored.
    /// </summary>
    public ESDBTables GetAllFromXml(string tablesXml, string tabNames = "", bool useRealNameAsKey = false)
    {
        try
        {
            ESDBTables dts = new ESDBTables();
            XmlDocument oXmlDoc = new XmlDocument();
            // With the resolver set to null, LoadXml resolves no external resources such as DTDs.
            oXmlDoc.XmlResolver = null;
            oXmlDoc.LoadXml(tablesXml);
            XmlNode oTabsNode = oXmlDoc.SelectSingleNode("//dd/tabs");
            string sXPath = "";
            if (string.IsNullOrEmpty(tabNames))
            {
                sXPath = "tab";
            }
            else
            {
                // For "A,B" the path becomes //tab[@name='A' or @name='B']. Because it starts with
                // //, it searches the whole document, not only the tabs node.
                string[] arr = tabNames.Split(',');
                for (int i = 0; i < arr.Length; i++)
                {
                    if (i > 0) sXPath += " or ";
                    sXPath += string.Format("@name='{0}'", arr[i]);
                }
                sXPath = "//tab[" + sXPath + "]";
            }
            XmlNodeList allTabs = oTabsNode.SelectNodes(sXPath);
            ESDBTable dt;
            XmlNodeList flds;
            ESDBField fld;
            foreach (XmlElement oTabNode in allTabs)
            {
                dt = new ESDBTable();
                // The name attribute becomes RealName and dispName becomes Name, for tables and
                // fields alike.
                dt.RealName = oTabNode.GetAttribute("name");
                dt.Name = oTabNode.GetAttribute("dispName");
                flds = oTabNode.SelectNodes("flds/fld");
                foreach (XmlElement oFldNode in flds)
                {
                    fld = new ESDBField();
                    fld.RealName = oFldNode.GetAttribute("name");
                    fld.Name = oFldNode.GetAttribute("dispName");
                    fld.DataType = oFldNode.GetAttribute("dt");
                    // The dt attribute is parsed as an integer; a non-numeric value throws and the
                    // whole call returns null.
                    fld.BaseType = GetBaseType(int.Parse(fld.DataType));
                    fld.IsPk = oFldNode.GetAttribute("isPK") == "1";
                    // Fields are keyed by display name, so two fields with the same dispName make
                    // Add fail like any other error.
                    dt.Fields.Add(fld.Name, fld);
                }

                // Tables are keyed by the name attribute or by dispName, depending on the flag.
                if (useRealNameAsKey)
                {
                    dts.Add(dt.RealName, dt);
                }
                else
                {
                    dts.Add(dt.Name, dt);
                }
            }

            return dts;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBTable.GetAllFromXml: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Maps codes 1, 2, 3, 6 and 8 to numeric and 4 to date; every other code, negative or unknown,
    /// becomes string.
    /// </summary>
    private CESEnum_BaseType GetBaseType(int intType)
    {
        switch (intType)
        {
            case 1:
            case 2:
            case 3:
            case 6:
            case 8:
                return CESEnum_BaseType.esBaseTypeNum;
            case 4:
                return CESEnum_BaseType.esBaseTypeDate;
            default:
                return CESEnum_BaseType.esBaseTypeString;
        }
    }

    /// <summary>
    /// Joins dba first, then loads the table with its fields and passes it on without dba, since
    /// the join has already happened. An unknown name returns false.
    /// </summary>
    internal bool CreateSpecialTable(string dtName, int eType, IDBAccessor dba = null)
    {
        if (dba != null)
        {
            JoinTrans(dba);
        }

        ESDBTable dt = this.GetOne(dtName, true);
        if (dt == null)
        {
            return false;
        }

        return CreateSpecialTable(dt, eType);
    }

    internal bool CreateSpecialTable(ESDBTable dt, int eType, IDBAccessor dba = null)
    {
        bool bStated = false;

        try
        {
            if (dba != null)
            {
                JoinTrans(dba);
            }

            BeginTrans(ref bStated);

            // The suffix rule must match GetCreateTableSql: 1 adds "_wi", 2 adds "_bak", and any
            // other value keeps the plain name.
            string sNewName = dt.Name;
            switch (eType)
            {
                case 1:
                    sNewName = sNewName + "_wi";
                    break;
                case 2:
                    sNewName = sNewName + "_bak";
                    break;
            }

            // An existing target table counts as success and is left unchanged, without a commit.
            if (DBHelper.TableExists(m_oDba, sNewName))
            {
                return true;
            }

            string sql = GetCreateTableSql(dt, eType);
            cESParams oPass = new cESParams();
            m_oDba.ExecSql(ref sql, oPass);
            // Two indexes follow the table: one on the sysRcId and sysWiId columns, and one on
            // sysWiId alone.
            string sCols = SqlHelper.SysFldName(CESEnum_SysFld.sysRcId) + "," + SqlHelper.SysFldName(CESEnum_SysFld.sysWiId);
            DBHelper.CreateIndex(m_oDba, sNewName, sNewName + "_idx1", sCols);
            DBHelper.CreateIndex(m_oDba, sNewName, sNewName + "_idx2", SqlHelper.SysFldName(CESEnum_SysFld.sysWiId));

            return CommitTrans(ref bStated);
        }
        catch (Exception ex)
        {
            // Any failure is reported as error 24112 with the exception text.
            SetErr(24112, CESEnum_ErrType.Customed, "Error in ESDBTable.CreateSpecialTable: " + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(bStated);
        }
    }

    /// <summary>
    /// Builds the CREATE TABLE text. Each column is added with a leading comma, virtual fields are
    /// skipped, and the system columns follow the user columns.
    /// </summary>
    private string GetCreateTableSql(ESDBTable dt, int eType = 0)
    {
        string sName = dt.Name;
        switch (eType)
        {
            case 1:
                sName = sName + "_wi";
                break;
            case 2:
                sName = sName + "_bak";
                break;
        }
        string sPart = "";

        ESDBField oFld = null;
        string sql = "";
        for (int i = 0; i < dt.Fields.Count; i++)
        {
            oFld = dt.Fields[i];
            if (oFld.IsVirtual)
            {
                continue;
            }
            sql += ",";
            if (eType == 0)
            {
                // Type 0 keeps each InnerType and makes PK and identity columns not null, all
                // others null.
                sql += string.Format("{0} {1} {2}",
                   SqlHelper.AddSquareBrackets(oFld.Name, this.DBMSType2),
                   oFld.InnerType,
                   (oFld.IsPk || oFld.IsIdentity) ? "not null" : "null");
            }
            else
            {
                //workitem_tmp_version & workitem_del
                //workspace sys-fld as workitem's sys-fld, keep data-type
                //but workitem.fld is null-able
                sPart = oFld.InnerType;
                // For the copies, identity columns become plain int, and so does any InnerType of
                // a table with a DsId that contains "identity" in any case. Every copy column
                // allows null.
                if (oFld.IsIdentity || (dt.DsId != 0 && oFld.InnerType.IndexOf("identity", StringComparison.OrdinalIgnoreCase) >= 0))
                {
                    sPart = "int";
                }
                sql += string.Format("{0} {1} null",
                   SqlHelper.AddSquareBrackets(oFld.Name, this.DBMSType2),
                   sPart);
            }
        }

        sql += "," + SqlHelper.SysFldName(CESEnum_SysFld.sysRcId) + " " + DBHelper.TypeSpec(CESEnum_BaseType.esBaseTypeString, 20);
        sql += "," + SqlHelper.SysFldName(CESEnum_SysFld.sysRn) + " " + DBHelper.TypeSpec(CESEnum_BaseType.esBaseTypeNum);
        sql += "," + SqlHelper.SysFldName(CESEnum_SysFld.sysCn) + " " + DBHelper.TypeSpec(CESEnum_BaseType.esBaseTypeNum);
        sql += "," + SqlHelper.SysFldName(CESEnum_SysFld.sysRc1) + " " + DBHelper.TypeSpec(CESEnum_BaseType.esBaseTypeString, 20);
        sql += "," + SqlHelper.SysFldName(CESEnum_SysFld.sysWiId) + " " + DBHelper.TypeSpec(CESEnum_BaseType.esBaseTypeString, 20);
        sql += "," + SqlHelper.SysFldName(CESEnum_SysFld.sysRtId) + " " + DBHelper.TypeSpec(CESEnum_BaseType.esBaseTypeString, 20);
        sql += "," + SqlHelper.SysFldName(CESEnum_SysFld.sysChanged) + " " + DBHelper.TypeSpec(CESEnum_BaseType.esBaseTypeNum);
        // Only type 2 gets a creation-time column, defaulting to now() on MySql and PgSql and
        // getdate() on the others.
        if (eType == 2)
        {
            sql += "," + SqlHelper.SysFldName(CESEnum_SysFld.sysCreTime) + " " + DBHelper.TypeSpec(CESEnum_BaseType.esBaseTypeDate);
            sql += " DEFAULT " + ((m_oDba.DBMSType == DBMSTypes.MySql || m_oDba.DBMSType == DBMSTypes.PgSql) ? "now()" : "getdate()");
        }
        sql += ")";

        // The closing parenthesis was already appended, so Trim(',') strips only the leading
        // comma. For example ",a int null,b int null)" becomes "create table T(a int null,b int
        // null)".
        sql = "create table " + SqlHelper.AddSquareBrackets(sName, this.DBMSType2) + "(" + sql.Trim(',');
        return sql;
    }

    /// <summary>
    /// Clears earlier errors, then returns the whole ES_v_UserDBTableInfo view as a recordset. On a
    /// null recordset, the sub-table's error is copied.
    /// </summary>
    public IESRecordset GetUserDBTableInfo(bool asAlias = true)
    {
        this.ClearErr();
        try
        {
            BOTable oDtInfo = SubTable("ES_v_UserDBTableInfo");
            oDtInfo.ClearValuesAndFilter();
            IESRecordset Rs = oDtInfo.GetRs(false, "", "", 0, asAlias);
            if (Rs == null)
            {
                SetErr(oDtInfo.ErrInfo);
            }

            return Rs;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBTable.GetUserDBTableInfo: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Deletes rows of the table's "_bak" copy that match every condition, joined with AND.
    /// </summary>
    public bool DelBakData(ESDBTable dt, Dictionary<string, string> conds)
    {
        bool bStated = false;
        try
        {
            this.BeginTrans(ref bStated);

            string sql = string.Format("delete from {0}", SqlHelper.AddSquareBrackets(dt.Name + "_bak", dba.DBMSType));
            cESParams oPass = new cESParams();
            List<string> Filters = new List<string>();

            var keys = conds.Keys.ToList();
            string[] fldLeads = new string[] { "_wiId", "_rcId" };
            // Moves _wiId and then _rcId to the front. For example, keys [A,_wiId,_rcId] become
            // [_wiId,A,_rcId] and then [_rcId,_wiId,A].
            foreach (var item in fldLeads)
            {
                if (keys.Contains(item))
                {
                    keys.Remove(item);
                    keys.Insert(0, item);
                }
            }

            ESDataTypes eType;
            string sFld;
            bool bIsNull;

            for (int i = 0; i < keys.Count; i++)
            {
                eType = ESDataTypes.esString;
                sFld = keys[i];
                // The underscore keys map to system columns with fixed types. Any other key must
                // name a field of dt, or it is skipped with no filter and no parameter.
                if (sFld == "_rcId")
                {
                    sFld = SqlHelper.SysFldName(CESEnum_SysFld.sysRcId);
                }
                else if (sFld == "_wiId")
                {
                    sFld = SqlHelper.SysFldName(CESEnum_SysFld.sysWiId);
                }
                else if (sFld == "_rn")
                {
                    sFld = SqlHelper.SysFldName(CESEnum_SysFld.sysRn);
                    eType = ESDataTypes.esInteger;
                }
                else if (sFld == "_cn")
                {
                    sFld = SqlHelper.SysFldName(CESEnum_SysFld.sysCn);
                    eType = ESDataTypes.esInteger;
                }
                else if (sFld == "_ct")
                {
                    // The creation time is cut to whole seconds on the SQL Server side (style 120)
                    // before the compare. DaMeng, MySql and PgSql each need their own
                    // formatting functions to do the same.
                    sFld = string.Format("CONVERT(datetime, CONVERT(varchar, {0}, 120))", SqlHelper.SysFldName(CESEnum_SysFld.sysCreTime));
                    if (dba.DBMSType == DBMSTypes.DaMeng)
                    {
                        sFld = string.Format("to_date(to_char({0}, 'yyyy-mm-dd hh24:mi:ss'))", SqlHelper.SysFldName(CESEnum_SysFld.sysCreTime));
                    }
                    else if (dba.DBMSType == DBMSTypes.MySql)
                    {
                        sFld = string.Format("STR_TO_DATE(DATE_FORMAT({0}, '%Y-%m-%d %H:%i:%s'), '%Y-%m-%d %H:%i:%s')", SqlHelper.SysFldName(CESEnum_SysFld.sysCreTime));
                    }
                    else if (dba.DBMSType == DBMSTypes.PgSql)
                    {
                        sFld = string.Format("TO_TIMESTAMP(to_char({0}, 'yyyy-mm-dd hh24:mi:ss'), 'yyyy/MM/dd hh24:mi:ss')", SqlHelper.SysFldName(CESEnum_SysFld.sysCreTime));
                    }
                    eType = ESDataTypes.esDateTime;
                }
                else
                {
                    if (!dt.Fields.ContainsKey(sFld))
                    {
                        continue;
                    }
                    eType = DBHelper.BaseType2DataType(dt.Fields.Item(sFld).BaseType);
                    sFld = SqlHelper.AddSquareBrackets(sFld, dba.DBMSType);
                }

                // An empty value also matches NULL through "(f=? or f is null)". Each condition
                // has exactly one placeholder, and SetCol adds its parameter in the same order.
                bIsNull = string.IsNullOrEmpty(conds[keys[i]]);
                if (bIsNull)
                {
                    Filters.Add(string.Format("({0}=? or {0} is null)", sFld));
                }
                else
                {
                    Filters.Add(sFld + "=?");
                }

                DBHelper.SetCol(ref oPass, keys[i], conds[keys[i]], eType, false, null, false);
            }

            sql += " where " + string.Join(" and ", Filters);

            m_oDba.ExecSql(ref sql, oPass);

            return CommitTrans(ref bStated);
        }
        catch (Exception ex)
        {
            SetErr(ex.Message, CESEnum_ErrType.Customed);
            // Rolls back explicitly before the finally block runs EndTrans.
            RollbackTrans(ref bStated);
            return false;
        }
        finally
        {
            EndTrans(bStated);
        }
    }

    /// <summary>
    /// Deletes the "_bak" rows whose creation time is strictly earlier than before, passed as a
    /// single date parameter.
    /// </summary>
    public bool DelBakData(ESDBTable dt, DateTime before)
    {
        bool bStated = false;
        try
        {
            this.BeginTrans(ref bStated);

            string sql = string.Format("delete from {0} where {1}", SqlHelper.AddSquareBrackets(dt.Name + "_bak", dba.DBMSType), SqlHelper.SysFldName(CESEnum_SysFld.sysCreTime) + "<?");
            cESParams oPass = new cESParams();
            oPass.SetDate(0, "", before);

            m_oDba.ExecSql(ref sql, oPass);

            return CommitTrans(ref bStated);
        }
        catch (Exception ex)
        {
            SetErr(ex.Message, CESEnum_ErrType.Customed);
            RollbackTrans(ref bStated);
            return false;
        }
        finally
        {
            EndTrans(bStated);
        }
    }

    /// <summary>
    /// Deletes every row of the table's "_bak" copy in one transaction.
    /// </summary>
    public bool DelBakData(ESDBTable dt)
    {
        bool bStated = false;
        try
        {
            this.BeginTrans(ref bStated);

            string sql = string.Format("delete from {0}", SqlHelper.AddSquareBrackets(dt.Name + "_bak", dba.DBMSType));
            m_oDba.ExecSql(ref sql);

            return CommitTrans(ref bStated);
        }
        catch (Exception ex)
        {
            SetErr(ex.Message, CESEnum_ErrType.Customed);
            RollbackTrans(ref bStated);
            return false;
        }
        finally
        {
            EndTrans(bStated);
        }
    }
}
