/*
 * Stores a per-user DeskSet string in ES_MbUserSet, keyed by UserId. MbUserSet holds the values,
 * with UserId_0 recording the id as last read or written. The repository reads with GetOne,
 * inserts or updates with Save depending on ExistsInDB, and deletes by UserId, with each write in
 * a transaction. AddItem and UpdateItem report failure through ThrowError, and Save turns any
 * exception into SetErr and false.
 */
using System;

using CLDBCommon;


public class  MbUserSet : BOItem
{
    private int _UserId;
    private int _UserId_0;
    private string _DeskSet;

    public int UserId
    {
        get { return _UserId; }
        set { _UserId = value; }
    }
    public int UserId_0
    {
        get { return _UserId_0; }
        set { _UserId_0 = value; }
    }
    public string DeskSet
    {
        get { return _DeskSet; }
        set { _DeskSet = value; }
    }

    
    /// <summary>
    /// Called after an insert so the next Save on the same object updates instead of inserting
    /// again.
    /// </summary>
    internal override void RefreshByDB_()
    {
        this.UserId_0 = this.UserId;
        this.ExistsInDB = true;
    }
}
public class MbUserSetRepository : BOSet
{
	protected override void Init_()
    {
        MainTable.SetTableName("ES_MbUserSet", "", "");
        MainTable.AddField("UserId", CLDBCommon.ESDataTypes.FInt, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("DeskSet", CLDBCommon.ESDataTypes.FString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
    }
    // constructor
    public MbUserSetRepository()
    {
        Init_();
    }

    public MbUserSetRepository(CESTypeConnState argCnnT)
        : this()
    {
        Connect(argCnnT, "", "");
    }

    #region private methods ================================================================================
    //从数据库表当前记录初始化MbUserSet
    private MbUserSet ReadItem(ref MbUserSet argResult)
    {
        // Always reads row 0, so GetOne takes the first matching record.
        argResult.UserId = MainTable.GetFldValue<int>("UserId",0, false);
        argResult.UserId_0 = argResult.UserId;
        argResult.ExistsInDB = true;
        argResult.DeskSet = MainTable.GetFldValue<string>("DeskSet", 0, false);
        return argResult;
    }

    //更新item到数据库表当前记录
    private void WriteItem(ref MbUserSet x)
    {
        MainTable.SetFldValue("UserId", x.UserId);
        MainTable.SetFldValue("DeskSet", x.DeskSet);
    }
    #endregion
    #region public methods =================================================================================
    public MbUserSet GetOne(int userId)
    {
        MbUserSet ret = new MbUserSet();
        ClearValuesAndFilter();
        MainTable.SetFilter("UserId", userId);
        // Failure is recorded with SetErr and null is returned, so callers cannot tell a missing
        // user from a read error by the return value alone.
        if (!MainTable.GetOne())
        {
            this.SetErr(MainTable.ErrInfo);
            return null;
        }
        // ReadItem fills the instance it is given and returns that same object.
        ret = ReadItem(ref ret);
        return ret;
    }

    private void AddItem(MbUserSet x)
    {        
        WriteItem(ref x);
        if (!base.Add(true, "", true))
        {
            ThrowError(base.ErrInfo);
        }
        // Marks the item as stored only after the insert succeeded.
        x.RefreshByDB_();
    }

    private void UpdateItem(MbUserSet x)
    {
        WriteItem(ref x);
        if (!Update(true))
        {
            ThrowError(base.ErrInfo);
        }
    }

    /// <summary>
    /// MbUserSet is a class, so both overloads change the caller's object in place. The ref form
    /// behaves the same as the plain one.
    /// </summary>
    public bool Save(ref MbUserSet x)
    {
        bool isBegined = false;
        try
        {
            this.BeginTrans(ref isBegined);
            if (!x.ExistsInDB)
            {
                AddItem(x);
            }
            else
            {
                UpdateItem(x);
            }
            return CommitTrans(ref isBegined);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in MbKpiRepository.Save: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(isBegined);
        }
    }
    public bool Save(MbUserSet x)
    {
        bool isBegined = false;
        try
        {
            this.BeginTrans(ref isBegined);
            if (!x.ExistsInDB)
            {
                AddItem(x);
            }
            else
            {
                UpdateItem(x);
            }
            return CommitTrans(ref isBegined);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in MbKpiRepository.Save: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(isBegined);
        }
    }

    public bool Delete(int userId)
    {
        bool isBegined = false;
        try
        {
            this.BeginTrans(ref isBegined);
            ClearValuesAndFilter();
            // Deletes every row whose UserId matches, inside its own transaction.
            MainTable.SetFilter("UserId", userId);
            if (!MainTable.Delete())
            {
                this.SetErr(MainTable.ErrInfo);
                return false;
            }
            return CommitTrans(ref isBegined);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in MbUserSetRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(isBegined);
        }
    }
    #endregion

}
