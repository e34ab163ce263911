/*
 * Reads and writes ESWebApiSetting records in the ES_WebApiSetting table through the BOSet base.
 * Init_ maps each column, SetMainTable copies an object into row 0 of the main table, and GetModel
 * copies a row back out. Each public method first clears the main table's values and filter,
 * because the repository reuses one main table across calls. Writes run between BeginTrans and
 * CommitTrans, with EndTrans in finally.
 */
using System;
using CLDBCommon;

public class ESWebApiSettingRepo : BOSet
{
    /// <summary>
    /// Lengths are column sizes: 100 for keys, secret and token, and 4000 for the comma-separated
    /// lists. Enable is an integer column, converted to and from bool.
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("ES_WebApiSetting", "", "", "", "", "");
        AddFldInMain("Id", ESDataTypes.iint, "", "", 0, true, CESEnum_SysId.none);
        AddFldInMain("KeyName", ESDataTypes.tstr, "", "", 100);
        AddFldInMain("Enable", ESDataTypes.iint, "", "", 0);
        AddFldInMain("AppKey", ESDataTypes.tstr, "", "", 100);
        AddFldInMain("AppSecret", ESDataTypes.tstr, "", "", 100);
        AddFldInMain("AllowObjIds", ESDataTypes.tstr, "", "", 4000);
        AddFldInMain("Token", ESDataTypes.tstr, "", "", 100);
        AddFldInMain("TokenExpDate", ESDataTypes.idatetime);
        AddFldInMain("Names", ESDataTypes.tstr, "", "", 4000);
    }

    private ESWebApiSetting GetModel(int index = 0)
    {
        ESWebApiSetting x = new ESWebApiSetting();
        x.ExistsInDB = true;
        x.Id = this.MainTable.GetFldValue<int>("Id", index);
        x.Id_0 = x.Id;
        x.KeyName = this.MainTable.GetFldValue<string>("KeyName", index);
        // Only the value 1 reads as enabled; 0 or any other number gives false.
        x.Enable = this.MainTable.GetFldValue<int>("Enable", index) == 1;
        x.AppKey = this.MainTable.GetFldValue<string>("AppKey", index);
        x.AppSecret = this.MainTable.GetFldValue<string>("AppSecret", index);
        x.AllowObjIds = this.MainTable.GetFldValue<string>("AllowObjIds", index);
        x.Token = this.MainTable.GetFldValue<string>("Token", index);
        x.TokenExpDate = this.MainTable.GetFldValue<DateTime>("TokenExpDate", index);
        x.Names = this.MainTable.GetFldValue<string>("Names", index);
        return x;
    }

    private void SetMainTable(ESWebApiSetting ps)
    {
        this.ClearValues();
        int index = 0;
        this.MainTable.SetFldValue("Id", ps.Id, ps.Id_0, index);
        this.MainTable.SetFldValue("KeyName", ps.KeyName, index);
        this.MainTable.SetFldValue("Enable", ps.Enable ? 1 : 0, index);
        this.MainTable.SetFldValue("AppKey", ps.AppKey, index);
        this.MainTable.SetFldValue("AppSecret", ps.AppSecret, index);
        this.MainTable.SetFldValue("AllowObjIds", ps.AllowObjIds, index);
        this.MainTable.SetFldValue("Token", ps.Token, index);
        this.MainTable.SetFldValue("TokenExpDate", ps.TokenExpDate, index);
        this.MainTable.SetFldValue("Names", ps.Names, index);
    }

    /// <summary>
    /// Init_ runs here so the column mapping exists before any query.
    /// </summary>
    public ESWebApiSettingRepo()
    {
        Init_();
    }

    public bool Save(ESWebApiSetting x)
    {
        bool isDebug = false;
        try
        {
            this.BeginTrans(ref isDebug);

            // A new object (Id 0) gets its Id from the system sequence inside the transaction,
            // before the row is filled.
            if (x.Id == 0)
            {
                x.Id = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdWebApiSetting);//新BO分配Id
            }

            SetMainTable(x);

            // ExistsInDB, not Id, chooses insert or update, so an object that has just been given
            // an Id is still inserted.
            if (!x.ExistsInDB)
            {
                if (!Add(true))
                    return false;
            }
            else
            {
                if (!Update(true))
                    return false;
            }

            bool ok = this.CommitTrans(ref isDebug);
            if (ok)
            {
                // The object is marked as stored only after a successful commit, so after a failed
                // save the next Save inserts again.
                x.RefreshByDB_();
            }
            return ok;
        }
        catch(Exception ex)
        {
            this.SetErr("Error in ESWebApiSettingRepo.Save:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(isDebug);
        }
    }

    public bool Delete(int id)
    {
        bool isDebug = false;
        try
        {
            this.ClearValuesAndFilter();
            this.BeginTrans(ref isDebug);

            MainTable.SetFilter("Id", id);

            // Calls the base class's two-flag overload; this method takes one int, so the call is
            // not recursive.
            if (!this.Delete(true, true))
                return false;
            return this.CommitTrans(ref isDebug);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in ESWebApiSettingRepo.Delete:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(isDebug);
        }
    }

    public ESWebApiSetting GetOne(int id)
    {
        this.ClearErr();
        ESWebApiSetting x = null;

        this.ClearValuesAndFilter();
        MainTable.SetFilter("Id", id);

        // Null comes back both when the query fails and when no row has this Id.
        if (!this.GetOne(false))
            return null;
        if (MainTable.RecordNum == 0)
            return null;

        x = GetModel();
        return x;
    }



    public ESWebApiSetting GetOne(string appKey)
    {
        this.ClearErr();
        ESWebApiSetting x = null;

        this.ClearValuesAndFilter();
        MainTable.SetFilter("AppKey", appKey);

        // If several rows share the app key, only the first loaded is mapped, since GetModel reads
        // index 0.
        if (!this.GetOne(false))
            return null;
        if (MainTable.RecordNum == 0)
            return null;

        x = GetModel();
        return x;
    }

    public ESWebApiSettings GetList(bool onlyEnable = false)
    {
        // Values and the filter are both cleared, as in GetOne and Delete.
        this.ClearValuesAndFilter();
        try
        {
            ESWebApiSettings r = new ESWebApiSettings();

            // Without onlyEnable no filter is set, so every row is listed.
            if (onlyEnable)
                this.MainTable.SetFilter("Enable", 1);

            // A failed query yields an empty list, while an exception yields null plus an error
            // through SetErr.
            if (!base.GetList(true))
                return r;

            int i;
            for (i = 0; i < MainTable.RecordNum; i++)
            {
                r.Add(GetModel(i));
            }

            return r;
        }
        catch (Exception ex)
        {
            this.SetErr("Error in ESWebApiSettingRepo.GetList: " + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    public bool UpdateToken(string appKey, string token, DateTime expDate)
    {
        this.ClearErr();
        // Clearing first leaves only Token and TokenExpDate set, and the filter limits the update
        // to rows with this app key.
        this.ClearValuesAndFilter();
        MainTable.SetFilter("AppKey", appKey);
        MainTable.SetFldValue("Token", token);
        MainTable.SetFldValue("TokenExpDate", expDate);

        bool isDebug = false;
        // With no catch, an exception reaches the caller after EndTrans runs, unlike in Save and
        // Delete.
        try
        {
            this.BeginTrans(ref isDebug);
            // The column list restricts the write to these two fields; other columns of matching
            // rows keep their values.
            this.MainTable.UpdateByFilter("Token,TokenExpDate");
            return this.CommitTrans(ref isDebug);
        }
        finally { this.EndTrans(isDebug); }
    }
}
