/*
 * Stores which user and session have a shared document open, and the updates that sessions post
 * against it, in ES_ShareDocState and ES_ShareDocUpdStack. CheckOut adds a state row. CheckIn and
 * CheckInBySesIds delete a session's rows and report who still holds each document. Save and
 * Update write update rows stamped with the current session, and GetUpdStack returns other
 * sessions' updates newer than a given time. Every method works through the inherited m_oDba.
 */
using CLDBCommon;
using ESBasic;
using System;
using System.Collections.Generic;

/// <summary>
/// One update row: SesId is the session that wrote it, and UpdTime is set by the database when Save
/// inserts it.
/// </summary>
public class ESShareDocUpdStack
{
    public int UpdId;

    public string RcId;

    public string SesId;

    public DateTime UpdTime;

    public string UpdStack;
}

/// <summary>
/// One state row; CheckOut writes every field, while CheckIn and CheckInBySesIds fill RcId, OpenBy,
/// OpenByName and SesId.
/// </summary>
public class ESShareDocState
{
    public string RcId;

    public int OpenBy;

    public string OpenByName;

    public string SesId;

    public DateTime OpenTime;
}

public class ESShareDocRepo : BaseDBOperator
{
	/// <summary>
	/// Any exception from the insert or commit is caught with no error set, so the call returns
	/// normally either way and the caller cannot tell whether the row was written.
	/// </summary>
	public void CheckOut(string rcId, int userId, string userName, DateTime openTime)
	{
        try
        {                   
            cESParams pars = new cESParams();
            DBHelper.SetCol(ref pars, "RcId", rcId, ESDataTypes.esdtString, false, null, false, -1);
            DBHelper.SetCol(ref pars, "OpenBy", userId, ESDataTypes.esdtInteger, false, null, false, -1);
            DBHelper.SetCol(ref pars, "OpenByName", userName, ESDataTypes.esdtString, false, null, false, -1);
            DBHelper.SetCol(ref pars, "SesId", m_oConnState.loginInfo.sesId, ESDataTypes.esdtString, false, null, false, -1);
            DBHelper.SetCol(ref pars, "OpenTime", openTime, ESDataTypes.esdtDateTime, false, null, false, -1);
            this.m_oDba.InsertTable("ES_ShareDocState", pars, null, null, null);
            this.m_oDba.CommitTrans();
        }
        catch
        {
        }
    }

	/// <summary>
	/// Deletes the row for this document and session, using the current login session when sesId is
	/// null or empty. It then returns the first remaining row for the document from another session
	/// that is not in the comma-separated excludeSesIds. With excludeSesIds "s2,s3" and remaining
	/// rows s2 and s4, s2 is skipped and s4 is returned. If nothing qualifies, the result has a
	/// null RcId and zero OpenBy.
	/// </summary>
	public ESShareDocState CheckIn(string rcId, string sesId = "", string excludeSesIds = "")
	{
		ESShareDocState eSShareDocState = new ESShareDocState();
		cESParams cESParams = new cESParams();
		string curSesId = string.IsNullOrEmpty(sesId) ? this.m_oConnState.loginInfo.sesId : sesId;
		DBHelper.SetCol(ref cESParams, "RcId", rcId, ESDataTypes.esdtString, false, null, false, -1);
		DBHelper.SetCol(ref cESParams, "SesId", curSesId, ESDataTypes.esdtString, false, null, false, -1);
		// Committing before the lookup means the row just removed is not counted among the
		// holders.
		this.m_oDba.DeleteTable("ES_ShareDocState", cESParams, null, null, null);
		this.m_oDba.CommitTrans();
		cESParams.Clear();
		DBHelper.SetCol(ref cESParams, "RcId", rcId, ESDataTypes.esdtString, false, null, false, -1);
		IESRecordset iESRecordset = this.m_oDba.SelectTable("ES_ShareDocState", "OpenBy,OpenByName,SesId,OpenTime", cESParams, null, null, null, null);
		while (!iESRecordset.eof)
		{
			if (iESRecordset.get_fieldsText((object)"SesId", "") != curSesId && !Pubfunc.f_itemExists(iESRecordset.get_fieldsText((object)"SesId", ""), excludeSesIds, ","))
			{
				eSShareDocState.RcId = rcId;
				eSShareDocState.OpenBy = iESRecordset.get_fieldsInt((object)"OpenBy", 0);
				eSShareDocState.OpenByName = iESRecordset.get_fieldsText((object)"OpenByName", "");
				eSShareDocState.SesId = iESRecordset.get_fieldsText((object)"SesId", "");
				return eSShareDocState;
			}
			iESRecordset.MoveNext();
		}
		return eSShareDocState;
	}

	public void ClearUpdStack()
	{
        // The default form uses SQL Server-style datediff and getdate, and PostgreSQL and MySQL
        // get their own dialect; each removes rows whose UpdTime is two or more days old.
        string sql = "delete from ES_ShareDocUpdStack where datediff(day,UpdTime,getdate())>=2";
        if (this.m_oConnState.dbmsType == DBMSTypes.dbmsPostgreSQL)
        {
            sql = "delete from ES_ShareDocUpdStack where fDateDiff('day',UpdTime,now())>=2";
        }
        else if (this.m_oConnState.dbmsType == DBMSTypes.dbmsMySQL)
        {
            sql = "delete from ES_ShareDocUpdStack where timestampdiff(day,UpdTime,now())>=2";
        }
        this.m_oDba.ExecSql(ref sql, null, null, false, null);
        this.m_oDba.CommitTrans();
    }

    /// <summary>
    /// Returns a comma-separated string of the RcId of every state row belonging to the given
    /// sessions. For each RcId not already keyed in oShareDocStates, it adds a state, then deletes
    /// all of those sessions' rows in one statement.
    /// </summary>
    public string CheckInBySesIds(string sesIds, ref Dictionary<string, ESShareDocState> oShareDocStates)
    {
        cESParams pars = new cESParams();
        // Several ids become an IN list with quotes doubled, e.g. "a,b" gives ('a','b'); a single
        // id is matched by equality.
        if (sesIds.Contains(","))
        {
            DBHelper.SetCol(ref pars, "SesId", "('" + sesIds.Replace("'", "''").Replace(",", "','") + "')", ESDataTypes.esdtString, false, " in ", true, -1);
        }
        else
        {
            DBHelper.SetCol(ref pars, "SesId", sesIds, ESDataTypes.esdtString, false, null, false, -1);
        }

        IESRecordset rs = this.m_oDba.SelectTable("ES_ShareDocState", "RcId", pars);
        string rcIds = "";
        string item;
        while (!rs.eof)
        {
            item = rs.get_fieldsText("RcId", "");
            Pubfunc.f_appItemToList(item, ref rcIds, ",", false);
            if (!oShareDocStates.ContainsKey(item))
            {
                cESParams pars2 = new cESParams();
                DBHelper.SetCol(ref pars2, "RcId", item, ESDataTypes.esdtString, false, null, false, -1);
                // The state recorded is the first row returned for that document before the delete
                // below runs, so it may belong to one of the sessions being released.
                IESRecordset rs1 = this.m_oDba.SelectTable("ES_ShareDocState", "OpenBy,OpenByName,SesId,OpenTime", pars2);
                if (!rs1.eof)
                {
                    ESShareDocState o = new ESShareDocState();
                    o.RcId = item;
                    o.OpenBy = rs1.get_fieldsInt("OpenBy", 0);
                    o.OpenByName = rs1.get_fieldsText("OpenByName", "");
                    o.SesId = rs1.get_fieldsText("SesId", "");
                    oShareDocStates.Add(item, o);  
                }
            }
            rs.MoveNext();
        }
        this.m_oDba.DeleteTable("ES_ShareDocState", pars);
        this.m_oDba.CommitTrans();

        return rcIds;
    }

    /// <summary>
    /// Database errors are recorded through SetErr and return null, so callers must tell null apart
    /// from an empty list. Rows written by the current session are left out, and only UpdId and
    /// UpdStack are filled.
    /// </summary>
    public List<ESShareDocUpdStack> GetUpdStack(string rcId, DateTime openTime)
    {
        List<ESShareDocUpdStack> newStacks = new List<ESShareDocUpdStack>();

        cESParams pars = new cESParams();
        DBHelper.SetCol(ref pars, "RcId", rcId, ESDataTypes.esdtString, false, null, false, -1);
        DBHelper.SetCol(ref pars, "UpdTime", openTime, ESDataTypes.esdtDateTime, false, ">", false, -1);
        IESRecordset rs = this.m_oDba.SelectTable("ES_ShareDocUpdStack", "*", pars, "UpdTime");
        if (this.m_oDba.errNumber != 0)
        {
            base.SetErr(this.m_oDba.errDescription, CESEnum_ErrType.Customed, "");
            return null;
        }

        while (!rs.eof)
        {
            if (rs.get_fieldsText("SesId", null) != this.m_oConnState.loginInfo.sesId)
            {
                newStacks.Add(new ESShareDocUpdStack()
                {
                    UpdId = rs.get_fieldsInt("UpdId", 0),
                    UpdStack = rs.get_fieldsText("UpdStack", null)
                });
            }
            rs.MoveNext();
        }

        return newStacks;
    }

    public bool Save(ESShareDocUpdStack obj)
	{
		bool result;
		bool has_trans = false;
		try
		{
			// has_trans carries what BeginTrans reported into CommitTrans and EndTrans; any
			// exception is recorded through SetErr and gives false.
			this.BeginTrans(ref has_trans);
			cESParams cESParams = new cESParams();
			DBHelper.SetCol(ref cESParams, "UpdId", obj.UpdId, ESDataTypes.esdtInteger, false, null, false, -1);
			DBHelper.SetCol(ref cESParams, "RcId", obj.RcId, ESDataTypes.esdtString, false, null, false, -1);
			// The stamp comes from the database's own clock, the same clock ClearUpdStack's age
			// test uses.
			DBHelper.SetCol(ref cESParams, "UpdTime", SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, base.dba.DBMSType), ESDataTypes.esdtDateTime, false, null, true, -1);
			DBHelper.SetCol(ref cESParams, "SesId", this.m_oConnState.loginInfo.sesId, ESDataTypes.esdtString, false, null, false, -1);
			DBHelper.SetCol(ref cESParams, "UpdStack", obj.UpdStack, ESDataTypes.esdtString, false, null, false, -1);
			this.m_oDba.InsertTable("ES_ShareDocUpdStack", cESParams, null, null, null);
			this.CommitTrans(ref has_trans);
			result = true;
		}
		catch (Exception e)
		{
			base.SetErr(e);
			result = false;
		}
		finally
		{
			this.EndTrans(has_trans);
		}
		return result;
	}

	/// <summary>
	/// Only the UpdStack text of the row with a matching UpdId changes; RcId, SesId and UpdTime
	/// stay as Save wrote them.
	/// </summary>
	public bool Update(ESShareDocUpdStack obj)
	{
		bool result;
		bool has_trans = false;
		try
		{
			this.BeginTrans(ref has_trans);
			cESParams cESParams = new cESParams();
			DBHelper.SetCol(ref cESParams, "UpdId", obj.UpdId, ESDataTypes.esdtInteger, false, null, false, -1);
			cESParams cESParams2 = new cESParams();
			DBHelper.SetCol(ref cESParams2, "UpdStack", obj.UpdStack, ESDataTypes.esdtString, false, null, false, -1);
			this.m_oDba.UpdateTable("ES_ShareDocUpdStack", cESParams2, cESParams, null, null, null);
			this.CommitTrans(ref has_trans);
			result = true;
		}
		catch (Exception e)
		{
			base.SetErr(e);
			result = false;
		}
		finally
		{
			this.EndTrans(has_trans);
		}
		return result;
	}
}
