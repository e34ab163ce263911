/*
 * Maps a user's agent (delegation) setting onto the main table ES_AgentSet and its agent rows onto
 * the sub table ES_AgentUser, both keyed by UserId. Every public method first clears values and
 * filters, then sets filters or field values on MainTable and runs a lookup or update, so these
 * calls must not interleave on one repository. GetSetFormDB and SetSetToDB convert between table
 * rows and ESAgentSet objects for GetCurrent and Save. The two Revoke methods set State to 1
 * inside a transaction, and GetClients and GetListRs query across agents, users and departments
 * with SQL.
 */
using System;
using System.Data;
using System.Linq;
using System.Web;
using System.Xml;
using System.IO;
using CLDBCommon;


using Newtonsoft.Json.Linq;

public class ESAgentSetRepo : BOSet
{
    /// <summary>
    /// Declares the main table's columns and the ES_AgentUser sub table, then links the sub table
    /// to the main table by UserId with a cascade action on the first side.
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("ES_AgentSet");
        this.AddFldInMain("UserId", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        this.AddFldInMain("RevokeStyle", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("BeginTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("DueTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("CreateTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("RevokeTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("State", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));


        AddSubTable("ES_AgentUser");
        this.AddFldInSub("ES_AgentUser", "AgentUserId", ESDataTypes.esInt, "", "", 0, true);
        this.AddFldInSub("ES_AgentUser", "UserId", ESDataTypes.esInt, "", "", 0, true);
        this.AddFldInSub("ES_AgentUser", "TmpScope", ESDataTypes.esInt, "", "", 0, false);
        this.AddFldInSub("ES_AgentUser", "TmpIds", ESDataTypes.esString, "", "", 2000, false);

        AddFk("ES_AgentUser", "UserId", "UserId", Enum_DelAction.cascade, Enum_DelAction.none);

    }

    /// <summary>
    /// Builds an ESAgentSet from main-table row iIndex plus every loaded sub-table row, so the sub
    /// rows must belong to the same user as that main row.
    /// </summary>
    private ESAgentSet GetSetFormDB(int iIndex = 0)
    {
        ESAgentSet x = new ESAgentSet();
        x.ClientID = MainTable.GetFldValue<int>("UserId", iIndex);
        // Keeps the loaded key, so later code can tell whether ClientID was changed after loading.
        x.OldClientID = x.ClientID;
        x.style = MainTable.GetFldValue<int>("RevokeStyle", iIndex);
        x.BeginTime = MainTable.GetFldValue<DateTime>("BeginTime", iIndex);
        x.DueTime = MainTable.GetFldValue<DateTime>("DueTime", iIndex);
        x.CreateTime = MainTable.GetFldValue<DateTime>("CreateTime", iIndex);
        x.RevokeTime = MainTable.GetFldValue<DateTime>("RevokeTime", iIndex);
        x.State = MainTable.GetFldValue<int>("State", iIndex);

        var tbl = SubTable("ES_AgentUser");
        for (int i = 0; i < tbl.RecordNum; i++)
        {
            x.addRange(tbl.GetFldValue<int>("AgentUserId", i), tbl.GetFldValue<int>("TmpScope", i), tbl.GetFldValue<string>("TmpIds", i));
        }
        return x;
    }

    /// <summary>
    /// Fills main row 0 and one sub row per child element of ruleArea, numbering the sub rows from
    /// 0 in element order; RevokeTime is not written here.
    /// </summary>
    private void SetSetToDB(ESAgentSet x)
    {
        int iIndex = 0;
        MainTable.SetFldValue("UserId", x.ClientID, x.ClientID, iIndex);
        MainTable.SetFldValue("RevokeStyle", x.style, iIndex);
        MainTable.SetFldValue("BeginTime", x.BeginTime, iIndex);
        MainTable.SetFldValue("DueTime", x.DueTime, iIndex);
        MainTable.SetFldValue("CreateTime", x.CreateTime, iIndex);
        MainTable.SetFldValue("State", x.State, iIndex);

        var tbl = SubTable("ES_AgentUser");
        int iRow = 0;
        foreach (XmlElement item in x.ruleArea.ChildNodes)
        {
            tbl.SetFldValue("UserId", x.ClientID, iRow);
            tbl.SetFldValue("AgentUserID", Pubfunc.getNodeAttr(item, "AgentUserID", "0"), iRow);
            tbl.SetFldValue("tmpScope", Pubfunc.getNodeAttr(item, "AgentSphere", 0), iRow);
            tbl.SetFldValue("TmpIDs", Pubfunc.getNodeAttr(item, "TmpIDs", ""), iRow);
            iRow++;
        }

    }

    public ESAgentSetRepo()
    {

        this.Init_();
    }

    /// <summary>
    /// Returns the user's setting, or null after setting an error code; by default only an active
    /// row (State 0) matches, and with getState1 the State filter is dropped so a row in any state
    /// matches.
    /// </summary>
    public ESAgentSet GetCurrent(int clientId, Boolean getState1 = false)
    {
        this.ClearValuesAndFilter();

        MainTable.SetFilter("UserId", clientId);
        if (!getState1)
        {
            MainTable.SetFilter("State", 0);
        }

        if (!GetOne())
        {
            return null;
        }
        // No matching row gives error 31702 when only active rows were wanted and 31703 otherwise.
        if (MainTable.RecordNum == 0)
        {
            if (!getState1)
            {
                SetErr(31702);
            }
            else
            {
                SetErr(31703);
            }
            return null;
        }
        else
        {
            ESAgentSet x = GetSetFormDB();
            // An active setting with no agent rows has nothing to delegate, so it is marked
            // revoked (State 1) and saved before returning null with 31714.
            if (x.ruleCount == 0)
            {
                MainTable.SetFldValue("State", 1, 0);
                Update(true);
                SetErr(31714);
                return null;
            }
            else
            {
                return x;
            }
        }
    }

    /// <summary>
    /// Rejects a setting with no client, a RevokeStyle 0 setting whose BeginTime is later than its
    /// DueTime, or a State 1 setting whose RevokeTime year is 1900 or earlier.
    /// </summary>
    private Boolean check(ESAgentSet x)
    {
        if (x.ClientID == 0)
        {
            SetErr(31705);
            return false;
        }
        if (x.style == 0 && x.BeginTime > x.DueTime)
        {
            SetErr(31706);
            return false;
        }
        if (x.State == 1)
        {
            if (x.RevokeTime == null || x.RevokeTime.Year <= 1900)
            {
                SetErr(31707);
                return false;
            }
        }

        return true;
    }


    /// <summary>
    /// 保存记录
    /// </summary>
    /// <param name="x">待保存的记录</param>
    /// <returns></returns>
    public bool Save(ref ESAgentSet x)
    {
        if (!check(x))
        {
            return false;
        }
        Boolean isNew = false;


        // Looks up an existing row for the client only to choose between Add and Update.
        ClearValuesAndFilter();
        MainTable.SetFilter("UserId", x.ClientID);
        MainTable.GetOne("UserId");

        isNew = (MainTable.RecordNum == 0);
        // Clears again so the lookup's loaded values do not mix with the values written by
        // SetSetToDB.
        ClearValuesAndFilter();
        SetSetToDB(x);
        Boolean go = false;
        if (isNew)
        {
            go = Add();
        }
        else
        {
            go = Update();
        }

        return go;
    }

    /// <summary>
    /// Revokes only the client's active row, writing State 1 and the current time; UpdateByFilter
    /// updates just those two columns.
    /// </summary>
    public bool Revoke(ref ESAgentSet x)
    {
        this.ClearValuesAndFilter();

        MainTable.SetFilter("UserId", x.ClientID);
        MainTable.SetFilter("State", 0);
        MainTable.SetFldValue("State", 1, 0);
        MainTable.SetFldValueCurrentTime("RevokeTime", 0);

       
        Boolean b = false;
        try
        {
            // b is passed to BeginTrans and CommitTrans by reference and then to EndTrans in
            // finally, so the transaction is ended whether the update succeeds, fails or throws.
            BeginTrans(ref b);

            if (!MainTable.UpdateByFilter("State,RevokeTime"))
            {
                ThrowError(MainTable.ErrInfo);
            }

            return CommitTrans(ref b);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in ESAgentSet.Revoke: " + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    /// <summary>
    /// Bulk revokes every active setting with RevokeStyle 0 whose DueTime is before the start of
    /// tomorrow; a DueTime at 23:00 today is earlier than tomorrow's midnight and is revoked, one
    /// at 00:00 tomorrow is not.
    /// </summary>
    public Boolean Revoke()
    {
        this.ClearValuesAndFilter();

        MainTable.SetFilter("State", 0);
        MainTable.SetFilter("RevokeStyle", 0);
        MainTable.SetFilter("DueTime", DateTime.Today.AddDays(1), "<");
        MainTable.SetFldValue("State", 1, 0);

        Boolean b = false;
        try
        {
            BeginTrans(ref b);

            if (!MainTable.UpdateByFilter("State"))
            {
                ThrowError(MainTable.ErrInfo);
            }

            return CommitTrans(ref b);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in ESAgentSet.Revoke: " + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    /// <summary>
    /// Lists the users who have made userId their agent in an active setting that has already
    /// begun, skipping users whose AccState is 2 or more.
    /// </summary>
    public Boolean GetClients(int userId, ref string clients)
    {
        string sqlQuery = "";
        sqlQuery ="select a.agentUserid,u.userId,u.userName,u.noAgent";
        sqlQuery += " from es_agentUser a,es_agentSet b,es_user u";
        sqlQuery += " Where a.agentUserId = ?";
        sqlQuery += " and a.userId=b.userId";
        sqlQuery += " and b.state=0 and b.beginTime<?";
        sqlQuery += " and a.userid=u.userid";
        sqlQuery += " and u.AccState < 2";

        // The two ? placeholders take userId and then the current time, in the order the
        // parameters are added.
        var cesParam = new CLDBCommon.cESParams();
        DBHelper.SetCol(ref cesParam, "UserId", userId);
        DBHelper.SetCol(ref cesParam, "beginTime", DateTime.Now);

        CLDBCommon.IESRecordset rs = null;

        String tmp = "";
        try
        {
            rs = this.m_oDba.ExecQuery(sqlQuery, cesParam);

            while (!rs.eof)
            {
              
                // Each client is appended as "userId|userName|noAgent", for example "12|Lee|0";
                // clients is assigned only after every row has been read.
                Pubfunc.f_appItemToList(string.Format("{0}|{1}|{2}", rs.get_fieldsInt("userId"), rs.get_fieldsText("userName"),
                    rs.get_fieldsInt("noAgent")), ref tmp);
                rs.MoveNext();
            }
            clients = tmp;
            return true;
        }
        catch (Exception ex)
        {
            this.SetErr("Error in ESAgentSet.GetClients: " + ex.Message);
            return false;
        }
        finally
        {
            if (rs != null)
                rs.Dispose();
            rs = null;
        }
    }

    /// <summary>
    /// Returns an open recordset of active settings with each agent row and the names and
    /// departments of both user and agent, or null after setting an error; the caller owns the
    /// recordset.
    /// </summary>
    public IESRecordset GetListRs(string deptIds = "")
    {
        string sql = @"select u.UserName, d.DeptName, b.TmpScope, b.TmpIds, u1.UserName as AgentName, d1.DeptName as AgentDept, a.BeginTime, a.RevokeStyle, a.DueTime  from es_agentSet a
 inner join es_agentUser b on a.UserId = b.UserId    
 inner join es_user u on u.UserId = a.UserId    
 inner join es_user u1 on u1.UserId = b.AgentUserId    
 inner join es_dept d on d.DeptId = u.DeptId    
 inner join es_dept d1 on d1.DeptId = u1.DeptId ";

        CLDBCommon.cESParams cesParam = null;

        // For deptIds "1,5" two parameters "%.1.%" and "%.5.%" are added, and the user must match
        // at least one of them through the joined ES_v_UserRs path.
        if (!string.IsNullOrEmpty(deptIds))
        {
            string[] ids = deptIds.Split(new[] {','}, StringSplitOptions.RemoveEmptyEntries);
            string linkString = string.Join(" or ", ids.Select(x => "v.Path like ?"));

            cesParam = new CLDBCommon.cESParams();
            for (int i = 0; i < ids.Length; i++)
            {
                DBHelper.SetCol(ref cesParam, "Path" + i, "%." + ids[i] + ".%", ESDataTypes.esString);
            }

            sql = string.Format(" {0} inner join ES_v_UserRs v on v.UserId = a.UserId and ({1})", sql, linkString);

        }

        sql += " where a.State = 0 order by u.UserName";


        CLDBCommon.IESRecordset rs = null;

        try
        {
            rs = this.m_oDba.ExecQuery(sql, cesParam);
            return rs;
        }
        catch (Exception ex)
        {
            this.SetErr("Error in ESAgentSet.GetList: " + ex.Message);
            return null;
        }
    }
}
