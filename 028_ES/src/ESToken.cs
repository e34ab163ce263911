/*
 * Keeps device tokens in the ES_Token table and manages their lifecycle. ESTokenRepo maps the five
 * ES_Token columns onto ESToken objects through ReadToken and WriteToken, which both work on row 0
 * of the main table buffer that every method shares. Create inserts a new token for a device name,
 * GetOne loads one by its value, UpdState changes the user login and state of an existing token,
 * and Delete removes one. Save chooses insert or update from ExistsInDB inside a transaction, and
 * each successful insert is followed by Clear, which deletes every token whose CreateTime is more
 * than one hour old.
 */
using System;
using CLDBCommon;

/// <summary>
/// Stored as its int value in the State column; ReadToken casts the column back, so a stored number
/// outside 0 to 2 still yields an ESToken carrying an unnamed enum value.
/// </summary>
public enum ESEnum_TokenState
{
    unused=0,
    used=1,
    logout=2
}
public class ESToken:BOItem
{
    public string Token = "";
    public string DevName = "";
    public string UserLogin = "";
    public ESEnum_TokenState State;
    /// <summary>
    /// Filled from the database by ReadToken; on insert and update WriteToken sets the stored
    /// column to the database system time, not to this field's value.
    /// </summary>
    internal DateTime CreateTime;
    internal override void RefreshByDB_()
    {
    }
}
public class ESTokenRepo : BOSet
{
    public ESTokenRepo()
    {
        this.Init_();
    }
    /// <summary>
    /// The field names registered here must match the strings used by ReadToken, WriteToken and the
    /// filters in GetOne and Delete.
    /// </summary>
    protected override void Init_()
    {
        base.SetMainTable("ES_Token", "", "", "", "", "");
        base.AddFldInMain("Token", ESDataTypes.eString, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("DevName", ESDataTypes.eString, "", "", 200, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("UserLogin", ESDataTypes.eString, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("State", ESDataTypes.eInt32, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("CreateTime", ESDataTypes.eDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
    }
    /// <summary>
    /// Copies row b into a new ESToken and marks it ExistsInDB, so a later Save on that object
    /// takes the update branch instead of inserting.
    /// </summary>
    private ESToken ReadToken(int b = 0)
    {
        ESToken eSToken = new ESToken();
        eSToken.ExistsInDB = true;
        eSToken.Token = this.MainTable.GetFldValue<string>("Token", b, false);
        eSToken.DevName = this.MainTable.GetFldValue<string>("DevName", b, false);
        eSToken.UserLogin = this.MainTable.GetFldValue<string>("UserLogin", b, false);
        eSToken.State = (ESEnum_TokenState)this.MainTable.GetFldValue<int>("State", b, false);
        eSToken.CreateTime = this.MainTable.GetFldValue<DateTime>("CreateTime", b, false);
        return eSToken;
    }
    /// <summary>
    /// Writes every ESToken field into row c; CreateTime gets the DBMS-specific system date-time
    /// function, marked plainText unlike the other fields, instead of b.CreateTime.
    /// </summary>
    private void WriteToken(ESToken b, int c = 0)
    {
        this.MainTable.SetFldValue("Token", b.Token, c, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("DevName", b.DevName, c, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("UserLogin", b.UserLogin, c, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("State", (int)b.State, c, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("CreateTime", SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, this.m_oConnState.dbmsType), c, false, null, Enum_FldValueState.plainText, true, false, true);
    }
    public ESToken GetOne(string token)
    {
        ESToken result;
        try
        {
            // Clears values and filters left in the shared buffer by an earlier call before
            // setting the Token filter.
            base.ClearValuesAndFilter();
            base.MainTable.SetFilter("Token", token, "=", null, false);
            bool flag = base.GetOne(false, "", "", true, false);
            if (!flag)
            {
                // A failed query goes through ThrowError; the catch below records the message with
                // the method name prefixed and returns null, which UpdState treats as not found.
                base.ThrowError(base.ErrInfo);
            }
            ESToken eSToken = this.ReadToken(0);
            result = eSToken;
        }
        catch (Exception ex)
        {
            base.SetErr("Error in ESTokenRepo.GetOne:" + ex.Message, CESEnum_ErrType.Customed, "");
            result = null;
        }
        return result;
    }
    public bool UpdState(string token, string userLogin, ESEnum_TokenState state)
    {
        // A missing token or a failed load returns false without saving; otherwise only State and
        // UserLogin are changed on the loaded copy before Save writes it back.
        ESToken eSToken = this.GetOne(token);
        bool result;
        if (eSToken == null)
        {
            result = false;
        }
        else
        {
            eSToken.State = state;
            eSToken.UserLogin = userLogin;
            result = this.Save(eSToken);
        }
        return result;
    }
    public ESToken Create(string devName)
    {
        ESToken eSToken = new ESToken();
        eSToken.DevName = devName;
        // The new token's Token is empty, so when Save inserts it AddNew generates the value; on
        // success the caller gets this same object with that value filled in, on failure null.
        eSToken.CreateTime = DateTime.Now;
        ESToken eSToken2 = eSToken;
        bool flag = this.Save(eSToken2);
        ESToken result;
        if (flag)
        {
            result = eSToken2;
        }
        else
        {
            result = null;
        }
        return result;
    }
    private bool Save(ESToken b)
    {
        bool flag = false;
        bool result;
        try
        {
            // flag carries the transaction state by reference through BeginTrans and CommitTrans;
            // EndTrans in finally receives it on every path, including the early return after a
            // failed insert.
            base.BeginTrans(ref flag);
            if (!b.ExistsInDB)
            {
                bool flag2 = !this.AddNew(b, 0);
                if (flag2)
                {
                    result = false;
                    return result;
                }
            }
            else
            {
                this.WriteToken(b, 0);
                // Passes the column list UserLogin,State to the base Update, the same two fields
                // UpdState changes.
                bool flag3 = !base.Update(true, "", false, "UserLogin,State");
                if (flag3)
                {
                    base.ThrowError(base.ErrInfo);
                }
            }
            result = base.CommitTrans(ref flag);
        }
        catch (Exception ex)
        {
            base.SetErr("Error in ESTokenRepo.Save:" + ex.Message, CESEnum_ErrType.Customed, "");
            result = false;
        }
        finally
        {
            base.EndTrans(flag);
        }
        return result;
    }
    /// <summary>
    /// Inserts b through row 0, retrying with a fresh token while the row is not unique. c counts
    /// retries: the first call uses 0 and each clash adds one, so after the sixth clash c reaches
    /// 6, which is above 5, and the method returns false.
    /// </summary>
    private bool AddNew(ESToken b, int c = 0)
    {
        bool flag = string.IsNullOrEmpty(b.Token);
        if (flag)
        {
            b.Token = Pubfunc.RandomNumberStr(10);
        }
        this.WriteToken(b, 0);
        // Overwrites the CreateTime set by WriteToken with base.dbFuncSpec's form of the same
        // system date-time function.
        this.MainTable.SetFldValue("CreateTime", base.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), 0, false, null, Enum_FldValueState.plainText, true, false, true);
        bool flag2 = !this.MainTable.CheckUnique(0, false);
        bool result;
        if (flag2)
        {
            b.Token = Pubfunc.RandomNumberStr(10);
            c++;
            bool flag3 = c > 5;
            if (flag3)
            {
                result = false;
                return result;
            }
            result = this.AddNew(b, c);
            return result;
        }
        else
        {
            bool flag4 = !base.Add(true, "", true);
            if (flag4)
            {
                base.ThrowError(base.ErrInfo);
            }
            // After each successful insert Clear deletes tokens created more than one hour ago and
            // resets the buffer values and filter.
            this.Clear();
            result = true;
        }
        return result;
    }
    public bool Clear()
    {
        bool flag = false;
        bool result;
        try
        {
            base.ClearValuesAndFilter();
            base.BeginTrans(ref flag);
            // The default statement uses DATEADD and getdate; the branch below swaps in now()
            // minus a one-hour interval for PGSQL and KingbaseES, keeping the same cutoff.
            string sql = "delete from ES_Token where CreateTime < DATEADD(HOUR,-1, getdate())";
            bool flag2 = this.m_oDba.DBMSType == DBMSTypes.PGSQL || this.m_oDba.DBMSType == DBMSTypes.KingbaseES;
            if (flag2)
            {
                sql = "delete from ES_Token where CreateTime < now() - '1 hour'::INTERVAL";
            }
            bool op = this.m_oDba.ExecSql(ref sql, null, null, false, null);
            op = base.CommitTrans(ref flag);
            bool flag3 = !op;
            if (flag3)
            {
                result = false;
                return result;
            }
            result = true;
        }
        catch (Exception ex)
        {
            base.SetErr("Error in ESTokenRepo.Delete:" + ex.Message, CESEnum_ErrType.Customed, "");
            result = false;
        }
        finally
        {
            base.EndTrans(flag);
        }
        return result;
    }
    public bool Delete(string token)
    {
        bool flag = false;
        bool result;
        try
        {
            base.ClearValuesAndFilter();
            base.BeginTrans(ref flag);
            // Filters on the token value so only the matching row is deleted, inside the
            // transaction opened just above.
            base.MainTable.SetFilter("Token", token, "=", null, false);
            bool flag2 = !base.Delete(true, false, true);
            if (flag2)
            {
                base.ThrowError(base.ErrInfo);
            }
            flag2 = !base.CommitTrans(ref flag);
            if (flag2)
            {
                result = false;
                return result;
            }
            result = true;
        }
        catch (Exception ex)
        {
            base.SetErr("Error in ESTokenRepo.Delete:" + ex.Message, CESEnum_ErrType.Customed, "");
            result = false;
        }
        finally
        {
            base.EndTrans(flag);
        }
        return result;
    }
}
