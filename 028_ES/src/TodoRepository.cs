using System;
using System.Collections.Generic;
using CLDBCommon;

public class TodoRepository : BOSet
{
    protected override void Init_()
    {
        MainTable.SetTableName("ES_v_Todo", "", "", "", "");
        MainTable.AddField("RcId", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("WiId", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("PiId", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("TaskId", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("WiType", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("WiDesc", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("State", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("DlDate", ESDataTypes.eDateTime, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("UserId", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("RtId", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("CreDate", ESDataTypes.eDateTime, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("UserLogin", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("UserName", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("PrevWiId", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("RtName", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("TaskName", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("ifReadOnly", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
    }

    public TodoRepository() : base()
    {
        // Init_ runs in the parameterless constructor, and the connecting constructor chains to it
        // through this(), so the fields are always registered before Connect.
        Init_();
    }

    /// <summary>
    /// 创建待办事项对象
    /// </summary>
    /// <param name="pCESTypeConnState"></param>
    public TodoRepository(CESTypeConnState pCESTypeConnState)
        : this()
    {
        Connect(pCESTypeConnState);
    }

    private TodoItem GetItemFromRs(int index = 0)
    {
        TodoItem item = new TodoItem();
        item.RcId = MainTable.GetFldValue<string>("RcId", index);
        item.WiId = MainTable.GetFldValue<string>("WiId", index);
        item.PiId = MainTable.GetFldValue<string>("PiId", index);
        item.TaskId = MainTable.GetFldValue<int>("TaskId", index);
        item.WiDesc = MainTable.GetFldValue<string>("WiDesc", index);
        item.WiType = MainTable.GetFldValue<int>("WiType", index);
        item.State = MainTable.GetFldValue<int>("State", index);
        item.DlDate = MainTable.GetFldValue<DateTime>("DlDate", index);
        item.RtId = MainTable.GetFldValue<string>("RtId", index);
        item.AssignedToLogin = MainTable.GetFldValue<string>("UserLogin", index);
        item.AssignedToName = MainTable.GetFldValue<string>("UserName", index);
        item.PrevWiId = MainTable.GetFldValue<string>("PrevWiId", index);
        item.RtName = MainTable.GetFldValue<string>("RtName", index);
        item.TaskName = MainTable.GetFldValue<string>("TaskName", index);
        // ReadOnlyTask is true only when ifReadOnly is exactly 1; 0 and any other value give
        // false.
        item.ReadOnlyTask = MainTable.GetFldValue<int>("ifReadOnly", index) == 1;

        return item;
    }

    /// <summary>
    /// 获取用户待办事项列表
    /// </summary>
    /// <param name="userId"></param>
    /// <returns></returns>
    public List<TodoItem> GetAll(int taskId, int userId)
    {
        // Returns null when the list query fails, with MainTable's error copied in. It returns an
        // empty list when the query succeeds but no row matches. Callers must tell these two cases
        // apart.
        ErrInfo.Reset();
        List<TodoItem> list = new List<TodoItem>();

        // Filters are cleared first, so TaskId and UserId are the only conditions on this query.
        ClearValuesAndFilter();
        MainTable.SetFilter("TaskId", taskId);
        MainTable.SetFilter("UserId", userId);
        // The sort argument "CreDate desc" puts the newest items first in the returned list.
        if (!MainTable.GetList(false, "", "CreDate desc", false))
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }

        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            list.Add(GetItemFromRs(i));
        }

        return list;
    }

    /// <summary>
    /// 获取下步工作流的待办事项信息
    /// </summary>
    /// <param name="wiId">当前待办事项ID, 如果同时办理多个待办事项，wiId可以用逗号分割</param>
    /// <returns></returns>
    public List<TodoItem> GetNextStep(string wiId)
    {
        // Finds the work items linked through ES_v_WiLink to one or more previous items. WiDesc is
        // filled from remindText, not from the WiDesc column. No error is recorded by this method,
        // and an empty list means nothing matched.
        List<TodoItem> todoItems = new List<TodoItem>();

        ErrInfo.Reset();
        cESParams retParams = new cESParams();

        //SQL查询的字段名、表名、where条件字符串
        String sql = @"SELECT todo.RtId,todo.RtName,todo.TaskId,todo.TaskName,todo.WiId,todo.RcId,todo.PiId,todo.WiType,todo.State,todo.WiDesc,
        todo.DlDate,todo.UserId,todo.UserLogin,todo.UserName,wilink.PrevWiId,todo.CreDate,todo.IfReadOnly,todo.CanReturn,todo.IsFirst,todo.remindText,
        u.WxUserId,u.DingUserId,u.FsUserId 
        FROM ES_v_Todo todo, ES_v_WiLink wilink, ES_v_User u
        WHERE todo.WiId = wilink.WiId and todo.UserLogin = u.UserLogin
        AND wilink.PrevWiId in (";

        // Builds one placeholder per comma-separated ID. For "a,b", i=0 appends "? ," and i=1
        // appends "?)", giving "in (? ,?)". An input with no comma gives a single "?)". Each ID is
        // bound as a parameter, not pasted into the SQL.
        String[] prevWiIdArr = wiId.Split(',');
        int i = 0;
        for (i = 0; i < prevWiIdArr.Length; i++)
        {
            retParams.SetText(i, "PrevWiId", prevWiIdArr[i]);
            if (i != prevWiIdArr.Length - 1)
            {
                sql = sql + "? ,";
            }
            else
            {
                sql = sql + "?)";
            }
        }

        IESRecordset retRst = m_oDba.ExecQuery(sql, retParams);
        string tempWiId = "";
        string userWiId = "";
        // tempWiId holds the WiId of the item being filled, and the empty string means no item has
        // started yet.
        TodoItem todoItem = new TodoItem();
        while (!retRst.eof)
        {
            userWiId = retRst.get_fieldsText("WiId");
            // A row whose WiId differs from the previous row's starts a new item, and the item
            // already filled is added to the list first. A repeat of the same WiId only appends
            // another assignee. For rows W1/u1, W1/u2, W2/u3, the result is two items, the first
            // with AssignedToLogin "u1|u2". Merging happens only for consecutive rows.
            if (userWiId != tempWiId)
            {
                if (tempWiId != "")
                {
                    todoItems.Add(todoItem);
                    todoItem = new TodoItem();
                }
                todoItem.RcId = retRst.get_fieldsText("RcId");
                todoItem.WiId = retRst.get_fieldsText("WiId");
                todoItem.PiId = retRst.get_fieldsText("PiId");
                todoItem.TaskId = retRst.get_fieldsInt("TaskId");
                todoItem.WiDesc = retRst.get_fieldsText("remindText");
                todoItem.WiType = retRst.get_fieldsInt("WiType");
                todoItem.State = retRst.get_fieldsInt("State");
                todoItem.DlDate = retRst.get_fieldsDate("DlDate");
                todoItem.RtId = retRst.get_fieldsText("RtId");
                todoItem.AssignedToLogin = retRst.get_fieldsText("UserLogin");
                todoItem.AssignedToWxUserId = retRst.get_fieldsText("WxUserId");
                todoItem.AssignedToDingUserId = retRst.get_fieldsText("DingUserId");
                todoItem.AssignedToFsUserId = retRst.get_fieldsText("FsUserId");
                todoItem.AssignedToName = retRst.get_fieldsText("UserName");
                todoItem.PrevWiId = retRst.get_fieldsText("PrevWiId");
                todoItem.RtName = retRst.get_fieldsText("RtName");
                todoItem.TaskName = retRst.get_fieldsText("TaskName");
                todoItem.ReadOnlyTask = retRst.get_fieldsInt("ifReadOnly") == 1;
            }
            else
            {
                // The logins and the three messaging IDs are joined with "|", but display names
                // are joined with ",", so each list must be split on its own separator.
                todoItem.AssignedToLogin = todoItem.AssignedToLogin + "|" + retRst.get_fieldsText("UserLogin");
                todoItem.AssignedToWxUserId = todoItem.AssignedToWxUserId + "|" + retRst.get_fieldsText("WxUserId");
                todoItem.AssignedToDingUserId = todoItem.AssignedToDingUserId + "|" + retRst.get_fieldsText("DingUserId");
                todoItem.AssignedToFsUserId = todoItem.AssignedToFsUserId + "|" + retRst.get_fieldsText("FsUserId");
                todoItem.AssignedToName = todoItem.AssignedToName + "," + retRst.get_fieldsText("UserName");
            }
            tempWiId = userWiId;
            retRst.MoveNext();
        }
        // The last item is added only after the loop ends; without this step it would be lost. The
        // check keeps an empty result from adding a blank item.
        if (tempWiId != "")
        {
            todoItems.Add(todoItem);
        }

        return todoItems;
    }

    /// <summary>
    /// 获取用户的待办事项信息
    /// </summary>
    /// <param name="wiId"></param>
    /// <param name="userLogin"></param>
    /// <returns></returns>
    public TodoItem GetWiInfo(string wiId, string userLogin)
    {
        // Looks up a single work item for one user by login and WiId. It returns null when no row
        // matches. If several rows match, the item built from the last row read is returned.
        // PrevWiId is not filled here because this query does not join the link view.
        TodoItem todoItem = null;
        ErrInfo.Reset();
        cESParams retParams = new cESParams();

        //SQL查询的字段名、表名、where条件字符串
        String sql = @"SELECT todo.RtId,todo.RtName,todo.TaskId,todo.TaskName,todo.WiId,todo.RcId,todo.PiId,todo.WiType,todo.State,todo.WiDesc,
        todo.DlDate,todo.UserId,todo.UserLogin,todo.UserName,todo.CreDate,todo.IfReadOnly,todo.CanReturn,todo.IsFirst,todo.remindText,
        u.WxUserId,u.DingUserId,u.FsUserId 
        FROM ES_v_Todo todo, ES_v_User u
        WHERE todo.UserLogin = u.UserLogin
        and u.UserLogin = ? and todo.WiId = ?";
        retParams.SetText(0, "UserLogin", userLogin);
        retParams.SetText(1, "WiId", wiId);

        IESRecordset retRst = m_oDba.ExecQuery(sql, retParams);
        while (!retRst.eof)
        {
            todoItem = new TodoItem();
            todoItem.RcId = retRst.get_fieldsText("RcId");
            todoItem.WiId = retRst.get_fieldsText("WiId");
            todoItem.PiId = retRst.get_fieldsText("PiId");
            todoItem.TaskId = retRst.get_fieldsInt("TaskId");
            todoItem.WiDesc = retRst.get_fieldsText("remindText");
            todoItem.WiType = retRst.get_fieldsInt("WiType");
            todoItem.State = retRst.get_fieldsInt("State");
            todoItem.DlDate = retRst.get_fieldsDate("DlDate");
            todoItem.RtId = retRst.get_fieldsText("RtId");
            todoItem.AssignedToLogin = retRst.get_fieldsText("UserLogin");
            todoItem.AssignedToWxUserId = retRst.get_fieldsText("WxUserId");
            todoItem.AssignedToDingUserId = retRst.get_fieldsText("DingUserId");
            todoItem.AssignedToFsUserId = retRst.get_fieldsText("FsUserId");
            todoItem.AssignedToName = retRst.get_fieldsText("UserName");
            todoItem.RtName = retRst.get_fieldsText("RtName");
            todoItem.TaskName = retRst.get_fieldsText("TaskName");
            todoItem.ReadOnlyTask = retRst.get_fieldsInt("ifReadOnly") == 1;

            retRst.MoveNext();
        }
        return todoItem;
    }

    /// <summary>
    /// Loads one work item by WiId through the BOSet GetOne overload. It returns null in both
    /// failure cases, each with a custom error message. When the call succeeds with zero records,
    /// the message says the item may already have been handled by someone else. When the call
    /// itself fails, a separate message is set.
    /// </summary>
    public TodoItem GetOne(string wiId)
    {
        TodoItem todoItem = null;
        ClearValuesAndFilter();
        MainTable.SetFilter("WiId", wiId);
        if (GetOne(false, "", "", true, false))
        {
            if (MainTable.RecordNum == 0)
                SetErr(string.Format("待办事项 {0} 不存在，可能它已经被其他人办理过了。", wiId), CESEnum_ErrType.Customed);
            else
                todoItem = GetItemFromRs();
        }
        else
        {
            SetErr(string.Format("待办事项 {0} 不存在，可能它已经被办理过了。", wiId), CESEnum_ErrType.Customed);
        }

        return todoItem;
    }

	/// <summary>
	/// Both overrides throw NotSupportedException, so data from this class is reachable only
	/// through the query methods above.
	/// </summary>
	protected override void GetBO_()
	{
		throw new NotSupportedException();
	}

	protected override void SetBO_()
	{
		throw new NotSupportedException();
	}
}
