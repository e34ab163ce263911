/*
 * Holds ESObj records (id, name, number, type, class and operation type), the ESBOs list of them,
 * and ESBORepo, which maps them to the ES_BO table. ESBORepo copies rows into objects with getObj_
 * and objects into row 0 with setObj_. Save chooses between insert and update from ExistsInDB and
 * ObjId. Save may, and Delete always does, join a transaction passed in as dba, leaving the commit
 * to the caller. ObjId_0 holds the id last read from or saved to the database and is written
 * alongside ObjId.
 */
using System;
using CLDBCommon;




public class ESObj : BOItem
{
    public CESEnum_objType ObjType;
    public int ClassId;
    public CESEnum_opType OpType;
    private int _ObjId;
    /// <summary>
    /// _oldsId backs ObjId_0, the key as last loaded or saved.
    /// </summary>
    private int _oldsId;
    public int ObjId
    {
        get
        {
            return _ObjId;
        }
        internal set
        {
            _ObjId = value;
        }
    }
    public int ObjId_0
    {
        get
        {
            return _oldsId;
        }
        internal set
        {
            _oldsId = value;
        }
    }
    /// <summary>
    /// After a successful save, the current ObjId becomes the stored key and the object counts as
    /// existing, so the next Save updates instead of inserting.
    /// </summary>
    internal override void RefreshByDB_()
    {
        ObjId_0 = ObjId;
        ExistsInDB = true;
    }
    public string ObjName = "";
    public string ObjNo = "";
    public int QryOnly = 0;

    public ESObj()
    {

    }

}


public class ESBOs : BOList<ESObj>
{
    public ESBOs()
    {

    }
}

public class ESBORepo : BOSet
{
    public ESBORepo()
    {
        Init_();
    }
    protected override void Init_()
    {
        SetMainTable("ES_BO", "", "");
        AddFldInMain("ObjId", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInMain("ObjName", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("ObjType", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("ClassId", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("OpType", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("ObjNo", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("QryOnly", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("CreUId", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("CreUName", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("CreTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("UpdUId", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("UpdUName", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("UpdTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
    }

    /// <summary>
    /// Builds an object from row recordIndex, marked as existing with ObjId_0 equal to ObjId, so a
    /// later Save updates that key.
    /// </summary>
    private ESObj getObj_(int recordIndex = 0)
    {
        ESObj obj = new ESObj();
        obj.ExistsInDB = true;
        obj.ObjId = (MainTable.GetFldValue<int>("ObjId", recordIndex, false));
        obj.ObjName = MainTable.GetFldValue<string>("ObjName", recordIndex, false);
        obj.ObjType = (CESEnum_objType)MainTable.GetFldValue<int>("ObjType", recordIndex, false);
        obj.ClassId = (MainTable.GetFldValue<int>("ClassId", recordIndex, false));
        obj.OpType = (CESEnum_opType)(MainTable.GetFldValue<int>("OpType", recordIndex, false));
        obj.ObjNo = MainTable.GetFldValue<string>("ObjNo", recordIndex, false);
        obj.QryOnly = MainTable.GetFldValue<int>("QryOnly", recordIndex, false);
        obj.CreTime = MainTable.GetFldValue<DateTime>("CreTime", recordIndex, false);
        obj.CreUid = MainTable.GetFldValue<int>("CreUId", recordIndex, false);
        obj.CreUName = MainTable.GetFldValue<string>("CreUName", recordIndex, false);
        obj.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", recordIndex, false);
        obj.UpdUid = MainTable.GetFldValue<int>("UpdUId", recordIndex, false);
        obj.UpdUName = MainTable.GetFldValue<string>("UpdUName", recordIndex, false);
        obj.ObjId_0 = obj.ObjId;

        return obj;
    }

    /// <summary>
    /// Clears earlier values and writes every field of obj into row 0. ObjId is written together
    /// with ObjId_0, and the audit fields are copied exactly as they stand on obj.
    /// </summary>
    private void setObj_(ESObj obj)
    {
        MainTable.ClearValues();
        int recordIndex = 0;
        MainTable.SetFldValue("ObjId", obj.ObjId, obj.ObjId_0, recordIndex, null);
        MainTable.SetFldValue("ObjName", obj.ObjName, recordIndex, false);
        MainTable.SetFldValue("ObjType", obj.ObjType, recordIndex, false);
        MainTable.SetFldValue("ClassId", obj.ClassId, recordIndex, false);
        MainTable.SetFldValue("OpType", obj.OpType, recordIndex, false);
        MainTable.SetFldValue("ObjNo", obj.ObjNo, recordIndex, false);
        MainTable.SetFldValue("QryOnly", obj.QryOnly, recordIndex, false);
        MainTable.SetFldValue("CreUId", obj.CreUid, recordIndex, false);
        MainTable.SetFldValue("CreUName", obj.CreUName, recordIndex, false);
        MainTable.SetFldValue("CreTime", obj.CreTime, recordIndex, false);
        MainTable.SetFldValue("UpdUId", obj.UpdUid, 0, false);
        MainTable.SetFldValue("UpdUName", obj.UpdUName, recordIndex, false);
        MainTable.SetFldValue("UpdTime", obj.UpdTime, recordIndex, false);
    }

    /// <summary>
    /// Returns null both when the query fails and when no row has this objId.
    /// </summary>
    public ESObj GetOne(string objId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjId", objId);
        bool b = GetOne();
        if (!b) { return null; }

        if (MainTable.RecordNum == 0)
        {
            return null;
        }
        ESObj obj = getObj_(0);
        return obj;
    }

    /// <summary>
    /// x is inserted when it is not in the database or has ObjId 0; otherwise it is updated. A zero
    /// ObjId is first replaced by a fresh system id. For example, a new object with ObjId 0 gets an
    /// id and is added, while one loaded with ObjId 57 is updated against ObjId_0 57. Exceptions
    /// record a customised error and return false.
    /// </summary>
    public bool Save(ref ESObj x, IDBAccessor dba = null)
    {
        Boolean trans = false;
        try
        {
            if (dba!= null)
            {
                JoinTrans(dba);
            }
            bool exists = !x.ExistsInDB || x.ObjId == 0;
            if (exists && x.ObjId == 0)
            {
                x.ObjId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdObjId, 1);
            }
            // RefreshDesigner_ runs before setObj_, so whatever it changes on x is copied into the
            // row.
            x.RefreshDesigner_(m_oConnState);
            setObj_(x);
            Nullable<bool> b=null;
           
                BeginTrans(ref trans);
                if (exists)
                {
                    
                    b=Add(false, "", true);                    
                }
                else
                {
                    b=Update(false, "", false, "");   
                    if(!b.Value) { return false; }
                }
            
            if (!b.Value) { return false; }
            // In a joined transaction, b keeps the Add or Update result and nothing is committed
            // here, which leaves the commit to whoever owns dba.
            if (dba == null)
            {
                b = CommitTrans(ref trans);
            }
            if (b.Value)
            {
                x.RefreshByDB_();
            }

            return b.Value;
        }
        catch (Exception x_) {
            SetErr("Error in ESBO.Save: " + x_.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally { EndTrans(trans); }
    }

    /// <summary>
    /// Deletes the row with objId inside the caller's transaction without committing, so the caller
    /// must commit or roll back dba. Returns false with the table's error on failure.
    /// </summary>
    public bool Delete(int objId, CLDBCommon.IDBAccessor dba)
    {
        JoinTrans(dba);
        MainTable.ClearFilter();
        MainTable.SetFilter("ObjId", objId);
        if (!MainTable.Delete(true))
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }
        return true ;
    }
}
