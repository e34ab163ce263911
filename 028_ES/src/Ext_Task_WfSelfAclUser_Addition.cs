/*
 * Answers whether a self-approval ACL row exists for a given piId and user. WfSelfAclUser carries
 * the piId, UserId and PId of one row. WxWfSelfAclUserRepository registers those columns on
 * MainTable, and IsShowSelf filters on piId and UserId to check for a match.
 */
using System;
using CLDBCommon;

/// <summary>
/// 工作流自治审批表及其扩展
/// </summary>
public class WfSelfAclUser
{
    string _piId;
    int _userId;
    int _pId;

    public string PiId
    {
        get
        {
            return _piId;
        }
        set
        {
            _piId = value;
        }
    }

    public int UserId
    {
        get
        {
            return _userId;
        }
        set
        {
            _userId = value;
        }
    }

    public int PId
    {
        get
        {
            return _pId;
        }
        set
        {
            _pId = value;
        }
    }
}


public class WxWfSelfAclUserRepository : BOSet
{
    public WxWfSelfAclUserRepository()
    {
        Init_();
    }

    public WxWfSelfAclUserRepository(CESTypeConnState fromType) : this()
    {
        Connect(fromType);
    }

    protected override void Init_()
    {
        MainTable.SetTableName("ES_WfSelfAcl", "ES_v_WxWfSelfAclUser", "");
        MainTable.AddField("piId", ESDataTypes.String);
        MainTable.AddField("UserId", ESDataTypes.Int);
        MainTable.AddField("PId", ESDataTypes.Int);
        MainTable.AddField("UpdTime", ESDataTypes.DateTime);
        
    }

    /// <summary>
    /// Copies row index (default 0, the row GetOne loads) into a new WfSelfAclUser; UpdTime is
    /// registered in Init_ but not copied.
    /// </summary>
    private WfSelfAclUser GetBo(Int32 index = 0)
    {

        WfSelfAclUser wfSel = new WfSelfAclUser();

        wfSel.PiId = MainTable.GetFldValue<string>("piId", index);
        wfSel.UserId = MainTable.GetFldValue<Int32>("UserId", index);
        wfSel.PId = MainTable.GetFldValue<Int32>("PId", index);

        return wfSel;
    }

    /// <summary>
    /// Returns true only when GetOne succeeds and RecordNum is above zero. A failed query records
    /// MainTable.ErrInfo through SetErr and also returns false, so callers must check the error to
    /// tell a failure from no match.
    /// </summary>
    public bool IsShowSelf(string piId, int userId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("piId", piId);
        MainTable.SetFilter("UserId", userId);

        if (MainTable.GetOne())
        {
            if(MainTable.RecordNum > 0)
                return true;
        }
        else
        {
            SetErr(MainTable.ErrInfo);
        }
        return false;
    }
}
