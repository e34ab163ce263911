/*
 * Stores delete-data tasks with their ordered ES_DelStep rows through the auto-task base
 * repository, and runs them by deleting report cases and everything tied to those cases. Reads go
 * from GetOne or GetAll through ReadTask to ReadStep. Save first builds condition specs with
 * ParseStepCond, then calls WriteTask, then Add or Update, then registers data references through
 * dataRefRepo. Every connect and join method also hands the current accessor to dataRefRepo, so
 * both repositories share one connection and transaction. Execute loads a task and calls
 * ExecuteStep for each step inside a single transaction.
 */
using System;
using System.Collections.Generic;

public class ESDelTaskRepo : ESAutoTaskRepo
{
	/// <summary>
	/// Second repository for data-reference records; it must share m_oDba so that its writes commit
	/// or roll back together with this repository's transaction.
	/// </summary>
	private ESDataRef dataRefRepo = new ESDataRef();

	public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
	{
		base.Connect(st, otherDB, localDbKey);
		// The join comes after the base call because m_oDba is assigned there; joining earlier
		// would hand dataRefRepo the previous accessor.
		dataRefRepo.JoinTrans(m_oDba);
	}

	public void Connect(CLDBCommon.IDBAccessor dba)
	{
		base.Connect(dba);
		dataRefRepo.JoinTrans(m_oDba);
	}

	public void ConnectLocal(string key = "", string fileName = "")
	{
		base.ConnectLocal(key, fileName);
		dataRefRepo.JoinTrans(m_oDba);
	}

	public void JoinTrans(CLDBCommon.IDBAccessor dba)
	{
		base.JoinTrans(dba);
		dataRefRepo.JoinTrans(m_oDba);
	}

	public void JoinTrans(BaseDBOperator x)
	{
		base.JoinTrans(x);
		// Unlike the other overloads, this passes the operator x itself rather than m_oDba.
		dataRefRepo.JoinTrans(x);
	}

	protected override void Init_()
	{
		base.Init_();
		// Declares the one-to-many step table keyed by TaskId,StepNo; the foreign key declared
		// below links it to the task row on TaskId with a cascade action.
		AddSubTable("ES_DelStep", "", "", "", getIt: true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "TaskId,StepNo");
		AddFldInSub("ES_DelStep", "TaskId", CLDBCommon.ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
		AddFldInSub("ES_DelStep", "StepNo", CLDBCommon.ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
		AddFldInSub("ES_DelStep", "RtId", CLDBCommon.ESDataTypes.eString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
		AddFldInSub("ES_DelStep", "HasCond", CLDBCommon.ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
		AddFldInSub("ES_DelStep", "CondExp", CLDBCommon.ESDataTypes.eString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
		AddFldInSub("ES_DelStep", "CondSpec", CLDBCommon.ESDataTypes.eString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
		AddFk("ES_DelStep", "TaskId", "TaskId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
	}

	protected override void GetBO_()
	{
		base.GetBO_();
	}

	protected override void SetBO_()
	{
		base.SetBO_();
	}

	/// <summary>
	/// Fills the task header from main-table row index through _GetBO0, then attaches each loaded
	/// step row whose TaskId equals the task's Id. After a list load the sub-table can hold steps
	/// of several tasks, so the Id check keeps them apart; steps keep the sub-table's row order.
	/// </summary>
	private ESDelTask ReadTask(int index = 0)
	{
		ESDelTask eSDelTask = new ESDelTask();
		ESAutoTask autoTask = eSDelTask;
		// _GetBO0 takes a ref ESAutoTask, so the derived object is passed through a base-typed
		// variable.
		_GetBO0(ref autoTask, index);
		BOTable bOTable = SubTable("ES_DelStep");
		CESType_DelStep step = null;
		for (int i = 0; i < bOTable.RecordNum; i++)
		{
			if (eSDelTask.Id == bOTable.GetFldValue<int>("TaskId", i, oldValue: false))
			{
				step = ReadStep(i);
				eSDelTask.Steps.Add(step);
			}
		}
		return eSDelTask;
	}

	private CESType_DelStep ReadStep(int index)
	{
		BOTable bOTable = SubTable("ES_DelStep");
		// HasCond is stored as an int; any nonzero value reads as true.
		return new CESType_DelStep
		{
			TaskId = bOTable.GetFldValue<int>("TaskId", index, oldValue: false),
			StepNo = bOTable.GetFldValue<int>("StepNo", index, oldValue: false),
			RtId = bOTable.GetFldValue<string>("RtId", index, oldValue: false),
			HasCond = bOTable.GetFldValue<int>("HasCond", index, oldValue: false) != 0,
			CondExp = bOTable.GetFldValue<string>("CondExp", index, oldValue: false),
			CondSpec = bOTable.GetFldValue<string>("CondSpec", index, oldValue: false)
		};
	}

	/// <summary>
	/// Clears earlier values, writes the header, then writes one sub-table row per step at position
	/// i. StepNo is renumbered from list order, so three steps are stored as 1, 2, 3 whatever
	/// numbers they carried before. TaskId gets Id_0 as its old value so existing rows can be
	/// matched on update.
	/// </summary>
	private void WriteTask(ref ESDelTask task)
	{
		ClearValues();
		ESAutoTask autoTask = task;
		_SetBO0(ref autoTask);
		BOTable bOTable = SubTable("ES_DelStep");
		CESType_DelStep cESType_DelStep = null;
		for (int i = 0; i < task.Steps.Count; i++)
		{
			cESType_DelStep = task.Steps[i];
			bOTable.SetFldValue("TaskId", task.Id, task.Id_0, i);
			bOTable.SetFldValue("StepNo", i + 1, i, fromDB: false);
			bOTable.SetFldValue("RtId", cESType_DelStep.RtId, i, fromDB: false);
			bOTable.SetFldValue("HasCond", cESType_DelStep.HasCond ? 1 : 0, i, fromDB: false);
			bOTable.SetFldValue("CondExp", cESType_DelStep.CondExp, i, fromDB: false);
			bOTable.SetFldValue("CondSpec", cESType_DelStep.CondSpec, i, fromDB: false);
		}
	}

	public ESDelTask GetOne(int taskId)
	{
		// Resets earlier values and filters so a previous query cannot narrow this one; returns
		// null when the load fails or no row matches.
		ClearValuesAndFilter();
		MainTable.SetFilter("TaskId", taskId);
		if (!GetOne())
		{
			return null;
		}
		ESDelTask result = ReadTask();
		return result;
	}

	public ESDelTask GetOne(string taskname)
	{
		ClearValuesAndFilter();
		MainTable.SetFilter("TaskName", taskname);
		if (!GetOne())
		{
			return null;
		}
		ESDelTask result = ReadTask();
		return result;
	}

	/// <summary>
	/// Runs in its own transaction. It removes the queued schedule entry, deletes the task by id,
	/// and writes a data-reference entry for the id. It then logs the action and commits. An
	/// exception records error 41004 and returns false. EndTrans in finally receives the flag that
	/// BeginTrans set.
	/// </summary>
	public bool Delete(int id)
	{
		bool inTrans = false;
		try
		{
			ClearFilter();
			BeginTrans(ref inTrans);
			_RemoveQueue(id);
			MainTable.SetFilter("TaskId", id);
			if (!Delete(true, true, true))
			{
				return false;
			}
			// Rejoins so the data-reference write goes into the transaction just begun.
			dataRefRepo.JoinTrans(m_oDba);
			// Records a data-reference entry for this task id with every relation list empty,
			// after the task row is gone.
			dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInDelTask, "", "", "", "", "", id.ToString());
			LogAction(41002, GetErrMsg(41003, id.ToString()), CESEnum_AppNo.AdminConsole, CESEnum_LogType.UserOperation);
			return CommitTrans(ref inTrans);
		}
		catch (Exception ex)
		{
			SetErr(41004, CESEnum_ErrType.Standard, ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}

	/// <summary>
	/// Loads the type-4 tasks, with the sub-table filtered to steps on rtId. A task whose loaded
	/// step list has exactly one entry is deleted whole through Delete(int). The other tasks' ids
	/// are collected so that their rtId steps can be removed in one filtered sub-table delete. For
	/// example, task 5 with one step and task 8 with three steps: task 5 is deleted, and the steps
	/// with this RtId and TaskId 8 are deleted.
	/// </summary>
	internal bool RemoveTemplateSteps(string rtId)
	{
		ClearValuesAndFilter();
		MainTable.SetFilter("TaskType", 4);
		BOTable bOTable = SubTable("ES_DelStep");
		bOTable.SetFilter("RtId", rtId);
		// A failed load returns false; no matching task returns true without opening a
		// transaction.
		if (!GetList())
		{
			return false;
		}
		if (MainTable.RecordNum == 0)
		{
			return true;
		}
		ESDelTask eSDelTask = null;
		ESDelTasks eSDelTasks = new ESDelTasks();
		string tVal = "";
		for (int i = 0; i < MainTable.RecordNum; i++)
		{
			eSDelTask = ReadTask(i);
			eSDelTasks.Add(eSDelTask.Name, eSDelTask, eSDelTask.Id);
		}
		bool inTrans = false;
		try
		{
			BeginTrans(ref inTrans);
			for (int j = 0; j < eSDelTasks.Count; j++)
			{
				eSDelTask = eSDelTasks.Item(j);
				if (eSDelTask.Steps.Count == 1)
				{
					// A failed task delete returns false at once; finally still runs EndTrans for
					// this method's flag.
					if (!Delete(eSDelTask.Id))
					{
						return false;
					}
				}
				else
				{
					Pubfunc.f_appItemToList(eSDelTask.Id.ToString(), ref tVal);
				}
			}
			if (tVal != "")
			{
				bOTable.ClearFilter();
				bOTable.SetFilter("RtId", rtId);
				bOTable.SetFilterIn("TaskId", tVal);
				if (!bOTable.Delete(true))
				{
					// ThrowError leads to the ESCustomedException handler, which keeps the
					// sub-table's own error info.
					ThrowError(bOTable.ErrInfo);
				}
			}
			return CommitTrans(ref inTrans);
		}
		catch (ESCustomedException e)
		{
			SetErr(e);
			return false;
		}
		catch (Exception ex)
		{
			SetErr(41004, CESEnum_ErrType.Standard, ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}

	public bool Save(ref ESDelTask x)
	{
		bool inTrans = false;
		try
		{
			// Conditional steps are grouped by RtId into one shared relation object, so several
			// steps on the same template merge their tables, fields and references. Unconditional
			// steps get CondExp and CondSpec blanked before writing.
			ESType_RuleRelation value = null;
			Dictionary<string, ESType_RuleRelation> dictionary = new Dictionary<string, ESType_RuleRelation>();
			CESType_DelStep cESType_DelStep = null;
			for (int i = 0; i < x.Steps.Count; i++)
			{
				cESType_DelStep = x.Steps[i];
				if (cESType_DelStep.HasCond)
				{
					if (dictionary.ContainsKey(cESType_DelStep.RtId))
					{
						value = dictionary[cESType_DelStep.RtId];
					}
					else
					{
						value = new ESType_RuleRelation();
						dictionary.Add(cESType_DelStep.RtId, value);
					}
					// A spec that cannot be built throws here, before any transaction starts, and
					// the catch below returns false.
					ParseStepCond(ref cESType_DelStep, ref value);
				}
				else
				{
					cESType_DelStep.CondExp = "";
					cESType_DelStep.CondSpec = "";
				}
			}
			// Read before the write so the Add-or-Update choice and the log codes both reflect the
			// state at entry.
			bool flag = !x.ExistsInDB;
			WriteTask(ref x);
			bool flag2 = false;
			BeginTrans(ref inTrans);
			flag2 = ((!flag) ? Update(true, "", false, "") : Add(true, "", true));
			if (!flag2)
			{
				return false;
			}
			// The queue entry is initialised only after the row write succeeds, inside the same
			// transaction.
			_InitQueue(x);
			for (int j = 0; j < x.Steps.Count; j++)
			{
				cESType_DelStep = x.Steps[j];
				// Each conditional step registers its RtId's merged relation. Steps that share an
				// RtId pass the same merged value again.
				if (cESType_DelStep.HasCond && dictionary.ContainsKey(cESType_DelStep.RtId))
				{
					value = dictionary[cESType_DelStep.RtId];
					if (!dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInDelTask, cESType_DelStep.RtId, value.RelaRtts, value.RelaRtfs, value.RelaDataTables, value.RelaDataFields, x.Id.ToString()))
					{
						ThrowError(dataRefRepo.ErrInfo);
					}
				}
			}
			// A new task logs 41005 with message 41007; an existing task logs 41006 with message
			// 41008.
			LogAction(flag ? 41005 : 41006, GetErrMsg(flag ? 41007 : 41008, x.Name), (CESEnum_AppNo)st.loginInfo.appNo, CESEnum_LogType.UserOperation);
			return CommitTrans(ref inTrans);
		}
		catch (Exception ex)
		{
			SetErr(41009, CESEnum_ErrType.Standard, ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}

	/// <summary>
	/// Builds CondSpec from RtId and CondExp through GetSpecXml, passing oldName and newName. An
	/// empty result throws with the builder's error. When either name is given, CondExp has oldName
	/// replaced by newName afterwards. The builder's four relation sets are merged into rela, so
	/// repeated calls with the same rela accumulate.
	/// </summary>
	private void ParseStepCond(ref CESType_DelStep step, ref ESType_RuleRelation rela, string oldName = "", string newName = "")
	{
		if (!step.HasCond)
		{
			step.CondSpec = "";
			step.CondSpec = "";
			return;
		}
		cRuleSelectRcId cRuleSelectRcId = new cRuleSelectRcId();
		cRuleSelectRcId.RtId = step.RtId;
		cRuleSelectRcId.FilterCond = step.CondExp;
		string text = cRuleSelectRcId.GetSpecXml(m_oConnState, oldName, newName);
		if (string.IsNullOrEmpty(text))
		{
			ThrowError(cRuleSelectRcId.ErrInfo);
		}
		step.CondSpec = text;
		if (!string.IsNullOrEmpty(oldName) || !string.IsNullOrEmpty(newName))
		{
			step.CondExp = RulePubFunc.ReplaceNameInExpr(step.CondExp, oldName, newName);
		}
		Pubfunc.f_mergeSet(cRuleSelectRcId.Rela.RelaDataTables, ref rela.RelaDataTables);
		Pubfunc.f_mergeSet(cRuleSelectRcId.Rela.RelaDataFields, ref rela.RelaDataFields);
		Pubfunc.f_mergeSet(cRuleSelectRcId.Rela.RelaRtts, ref rela.RelaRtts);
		Pubfunc.f_mergeSet(cRuleSelectRcId.Rela.RelaRtfs, ref rela.RelaRtfs);
	}

	/// <summary>
	/// rtIds and taskIds are parallel comma lists: pair i uses the i-th entry of each. For example,
	/// "R1,R2" with "5,9" loads the conditional steps of (R1,5) and then (R2,9). A missing or
	/// non-numeric task id throws and is caught below.
	/// </summary>
	internal bool RefreshSpec(string rtIds, string taskIds, string oldName = "", string newName = "")
	{
		bool inTrans = false;
		try
		{
			BOTable bOTable = SubTable("ES_DelStep");
			bOTable.SetFilter("HasCond", 1);
			string[] array = rtIds.Split(',');
			string[] array2 = taskIds.Split(',');
			for (int i = 0; i < array.Length; i++)
			{
				bOTable.SetFilter("RtId", array[i]);
				bOTable.SetFilter("TaskId", int.Parse(array2[i]));
				GetSubTableByFilter(bOTable.TableName);
			}
			// Nothing loaded means nothing to refresh; returns true without a transaction.
			if (bOTable.RecordNum == 0)
			{
				return true;
			}
			BeginTrans(ref inTrans);
			CESType_DelStep cESType_DelStep = null;
			ESType_RuleRelation cESType_RuleRelation = null;
			for (int j = 0; j < bOTable.RecordNum; j++)
			{
				// Each step gets a fresh relation object because only CondExp and CondSpec are
				// written back.
				cESType_DelStep = ReadStep(j);
				cESType_RuleRelation = new ESType_RuleRelation();
				ParseStepCond(ref cESType_DelStep, ref cESType_RuleRelation, oldName, newName);
				bOTable.SetFldValue("CondExp", cESType_DelStep.CondExp, j, fromDB: false);
				bOTable.SetFldValue("CondSpec", cESType_DelStep.CondSpec, j, fromDB: false);
			}
			// Writes back only the CondExp and CondSpec columns.
			bOTable.Update2DB(-1, "", "CondExp,CondSpec");
			return CommitTrans(ref inTrans);
		}
		catch (Exception ex)
		{
			SetErr("Error in ESDelTask.RefreshSpec_: " + ex.Message, CESEnum_ErrType.Customed);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}

	public bool Execute(int id, ref ESDelTask delTask)
	{
		// delTask stays null when the task is missing, which returns false, and also when it has
		// no steps, which returns true without running anything.
		delTask = null;
		ESDelTask one = GetOne(id);
		if (one == null)
		{
			return false;
		}
		if (one.Steps.Count == 0)
		{
			return true;
		}
		delTask = one;
		bool inTrans = false;
		try
		{
			BeginTrans(ref inTrans);
			// Steps run in stored order inside one transaction; an exception in any step rolls
			// back every step's deletes.
			foreach (CESType_DelStep step in one.Steps)
			{
				// An unconditional step passes an empty spec, which makes ExecuteStep target every
				// case of the template.
				ExecuteStep(step.RtId, step.HasCond ? step.CondSpec : "", one.Name);
			}
			return CommitTrans(ref inTrans);
		}
		catch (Exception ex)
		{
			SetErr("Error in ESDelTask.Execute: " + ex.Message, CESEnum_ErrType.Customed);
			RollbackTrans(ref inTrans);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}

	public bool RefreshSche(ESDelTask plan)
	{
		try
		{
			// The old queue entry is removed before the new time is queued.
			_RemoveQueue(plan.Id);
			DateTime lastPTime = GetLastPTime(plan.Id);
			DateTime nextTime = plan.Schedule.GetNextTime(lastPTime);
			// If the next time computed from the last run is already past, it is recomputed from
			// now so the queued time lies ahead. For example, a daily run last done two days ago
			// gives a next time of yesterday, so it is recomputed from the current time.
			if (nextTime < DateTime.Now)
			{
				nextTime = plan.Schedule.GetNextTime(DateTime.Now);
			}
			return NewSche(plan.Id, nextTime);
		}
		catch (Exception e)
		{
			SetErr(e);
			return false;
		}
	}

	private void ExecuteStep(string rtId, string condSpec, string taskName)
	{
		bool flag = false;
		string pTablename = "";
		string pSql = "";
		// rtId is placed inside quoted SQL literals, so each single quote is doubled.
		string rtIdSql = (rtId ?? "").Replace("'", "''");
		try
		{
			cRuleAgent cRuleAgent = new cRuleAgent();
			cRuleAgent.Connect(m_oConnState);
			cRuleAgent.InitForApp(rtId, 0, "", "", "", null, null);
			CLDBCommon.cESParams ESParams = new CLDBCommon.cESParams();
			bool flag2 = false;
			// With a spec, the rule agent produces the SQL and MakeSql applies its parameters. An
			// empty spec or empty resulting SQL falls back to every case of the template.
			if (!string.IsNullOrEmpty(condSpec))
			{
				cRuleAgent.PrepareSql(condSpec, ref pSql, ref ESParams, false, false, true);
				pSql = SqlHelper.MakeSql(pSql, ESParams, m_oConnState.dbmsType, "");
			}
			string text = "";
			if (string.IsNullOrEmpty(pSql))
			{
				text = "select rcId from ES_RepCase where rtId='" + rtIdSql + "'";
			}
			else
			{
				flag2 = true;
				// The rtId restriction is attached to t_sysVar_Case when the generated query uses
				// it, and to ES_RepCase otherwise.
				if (pSql.Contains("t_sysVar_Case"))
				{
					pSql += " and t_sysVar_Case.rtId='" + rtIdSql + "'";
				}
				else
				{
					pSql += " and ES_RepCase.rtId='" + rtIdSql + "'";
				}
				// text is the case-id query that the later statements reuse as their source.
				text = $"select a.ExcelServerRcId as rcId from ({pSql}) a";
			}
			CLDBCommon.IESRecordset iESRecordset = null;
			iESRecordset = m_oDba.ExecQuery(text);
			// No matching case: nothing is logged or deleted.
			if (iESRecordset.eof)
			{
				return;
			}
			string text2 = "";
			string rcPrefix = "";
			string text3 = "";
			while (!iESRecordset.eof)
			{
				Pubfunc.f_appItemToList(iESRecordset.get_fieldsText("rcId"), ref text2);
				iESRecordset.MoveNext();
			}
			ESLogRepo eSLogRepo = new ESLogRepo();
			eSLogRepo.JoinTrans(m_oDba);
			// More than 50 rows logs the raw id list. Fewer looks up descriptions and logs
			// prefix_description items, where the prefix is the case id up to its first '_'. For
			// example, key "A12_7" with description "Order" gives "A12_Order". Both lists are cut
			// to 2000 characters.
			if (iESRecordset.rowCount > 50)
			{
				if (text2.Length > 2000)
				{
					text2 = text2.Substring(0, 2000);
				}
				ESLogItem item = new ESLogItem(ResourceExternal.LoadResString(53134) + "(" + ResourceExternal.ErrMsg2(41016, taskName) + ")", text2, CESEnum_AppNo.ExcelClient, CESEnum_LogType.AutoTask);
				eSLogRepo.Add(item);
			}
			else
			{
				cRepCaseRepo cRepCaseRepo = new cRepCaseRepo();
				((BOSet)cRepCaseRepo).JoinTrans(m_oDba);
				Dictionary<string, string> rcDesc = cRepCaseRepo.GetRcDesc(text2);
				foreach (KeyValuePair<string, string> item2 in rcDesc)
				{
					string key = item2.Key;
					char[] separator = new char[1]
					{
						'_'
					};
					rcPrefix = key.Split(separator)[0];
					Pubfunc.f_appItemToList(rcPrefix + "_" + item2.Value, ref text3);
				}
				if (text3.Length > 2000)
				{
					text3 = text3.Substring(0, 2000);
				}
				ESLogItem item3 = new ESLogItem(ResourceExternal.LoadResString(53134) + "(" + ResourceExternal.ErrMsg2(41016, taskName) + ")", text3, CESEnum_AppNo.ExcelClient, CESEnum_LogType.AutoTask);
				eSLogRepo.Add(item3);
			}
			pSql = "select count(1) from ES_WorkItem a,(" + text + ") _rep where _rep.rcId=a.rcId";
			iESRecordset = m_oDba.ExecQuery(pSql, ESParams);
			// flag3 is true when any work item refers to a matching case; it gates the workflow
			// deletes and the _wi tables.
			bool flag3 = !iESRecordset.eof && iESRecordset.get_fieldsInt((object)0) > 0;
			ESRtTableRepo eSRtTableRepo = new ESRtTableRepo();
			eSRtTableRepo.Connect(m_oDba);
			ESRtTables all = eSRtTableRepo.GetAll(rtId);
			if (all == null)
			{
				ThrowError(eSRtTableRepo.ErrInfo);
			}
			ESParams.Clear();
			string pAnd = "";
			// With a condition, the ids are copied into a temporary table. Other DBMS types create
			// a real table with a random suffix, which finally drops. SQL Server uses a #temp
			// table through select into. Without a condition, ES_RepCase itself is the source and
			// pAnd restricts it by rtId.
			if (flag2)
			{
				if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer)
				{
					flag = true;
					pTablename = $"t{rtId + Pubfunc.RandomNumber(6)}";
					pSql = $"create table {pTablename}(rcId nvarchar(50))";
					m_oDba.ExecSql(ref pSql, ESParams);
					pSql = "insert into {0} ({1}) select {1} from ({2}) b";
					pSql = string.Format(pSql, pTablename, "rcId", text);
					m_oDba.ExecSql(ref pSql, ESParams);
				}
				else
				{
					pTablename = $"[#t{rtId}]";
					pSql = "select * into {0} from ({1}) b";
					pSql = string.Format(pSql, pTablename, text);
					m_oDba.ExecSql(ref pSql, null);
				}
			}
			else
			{
				pTablename = "ES_RepCase";
				pAnd = " and _rep.rtId='" + rtIdSql + "'";
			}
			if (flag3)
			{
				pSql = "delete {2} from ES_VirtualWi a where exists(select 1 from ES_WorkItem wi,{0} _rep where _rep.rcId=wi.rcId and a.wiId=wi.wiId {1})";
				// SQL Server needs the alias in "delete a from ..."; other DBMS types get an empty
				// target. Tables found through ES_WorkItem joins are cleared before ES_WorkItem
				// itself, which lets their joins still find the work items.
				pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
				m_oDba.ExecSql(ref pSql, ESParams);
				pSql = "delete {2} from ES_VWiGroup a where exists(select 1 from ES_WorkItem wi,{0} _rep where _rep.rcId=wi.rcId and a.wiId=wi.wiId {1})";
				pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
				m_oDba.ExecSql(ref pSql, ESParams);
				pSql = "delete {2} from ES_WiTodo a where exists(select 1 from ES_WorkItem wi,{0} _rep where _rep.rcId=wi.rcId and a.wiId=wi.wiId {1})";
				pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
				m_oDba.ExecSql(ref pSql, ESParams);
				pSql = "delete {2} from ES_WiLink a where exists(select 1 from ES_WorkItem wi,{0} _rep where _rep.rcId=wi.rcId and a.wiId=wi.wiId {1})";
				pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
				m_oDba.ExecSql(ref pSql, ESParams);
				pSql = "delete {2} from ES_WiLink a where exists(select 1 from ES_WorkItem wi,{0} _rep where _rep.rcId=wi.rcId and a.prevWiId=wi.wiId {1})";
				pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
				m_oDba.ExecSql(ref pSql, ESParams);
				pSql = "delete {2} from ES_WfCase a where exists(select 1 from ES_WorkItem wi,{0} _rep where _rep.rcId=wi.rcId and wi.isFirst=2 and a.piId=wi.piId {1})";
				pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
				m_oDba.ExecSql(ref pSql, ESParams);
				pSql = "delete {2} from ES_WorkItem a where exists(select 1 from {0} _rep where _rep.rcId=a.rcId {1})";
				pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
				m_oDba.ExecSql(ref pSql, ESParams);
			}
			// Used auto ids of the deleted cases are moved into ES_IdDel. Matching rows already
			// there are removed first, then copied from ES_IdUsed, then deleted from ES_IdUsed.
			if (all.HasStdAutoIdFld())
			{
				pSql = "delete {2} from ES_IdDel del where exists(select 1 from ES_IdUsed a,{0} _rep where del.StdId=a.StdId and del.TheId=a.TheId and a.rcId = _rep.rcId {1})";
				pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "del");
				m_oDba.ExecSql(ref pSql, ESParams);
				pSql = "insert into ES_IdDel(stdId,theId,prefix_1,Ymd,Yy,Mm,Dd)";
				pSql += " select StdId,theId,prefix_1,ymd,yy,mm,dd from ES_IdUsed a,{0} _rep";
				pSql += " where a.rcId = _rep.rcId {1}";
				pSql = string.Format(pSql, pTablename, pAnd);
				m_oDba.ExecSql(ref pSql, ESParams);
				pSql = "delete from ES_IdUsed where exists (select 1 from {0} _rep where ES_IdUsed.rcId = _rep.rcId {1})";
				pSql = string.Format(pSql, pTablename, pAnd);
				m_oDba.ExecSql(ref pSql, ESParams);
			}
			string str = "";
			foreach (ESRtTable item4 in all)
			{
				str = item4.Name;
				// The main data table is touched only if it was created and exists; the _wi table
				// only when work items exist; the _bak table whenever it exists.
				if (item4.Created && DBHelper.CheckTableExists(m_oDba, str))
				{
					pSql = "delete from {0} where exists(select 1 from {1} _rep where {0}.ExcelServerRcId=_rep.rcId {2})";
					pSql = string.Format(pSql, SqlHelper.AddSquareBrackets(str, m_oDba.DBMSType), pTablename, pAnd);
					m_oDba.ExecSql(ref pSql, ESParams);
				}
				if (flag3)
				{
					str = item4.Name + "_wi";
					if (DBHelper.CheckTableExists(m_oDba, str))
					{
						pSql = "delete from {0} where exists(select 1 from {1} _rep where {0}.ExcelServerRcId=_rep.rcId {2})";
						pSql = string.Format(pSql, SqlHelper.AddSquareBrackets(str, m_oDba.DBMSType), pTablename, pAnd);
						m_oDba.ExecSql(ref pSql, ESParams);
					}
				}
				str = item4.Name + "_bak";
				if (DBHelper.CheckTableExists(m_oDba, str))
				{
					pSql = "delete from {0} where exists(select 1 from {1} _rep where {0}.ExcelServerRcId=_rep.rcId {2})";
					pSql = string.Format(pSql, SqlHelper.AddSquareBrackets(str, m_oDba.DBMSType), pTablename, pAnd);
					m_oDba.ExecSql(ref pSql, ESParams);
				}
			}
			// ES_RepCase is deleted after the data tables, which in the unconditional case use it
			// as their id source.
			if (flag2)
			{
				pSql = "delete {1} from ES_RepCase a where exists(select 1 from {0} _rep where _rep.rcId=a.rcId)";
				pSql = string.Format(pSql, pTablename, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
			}
			else
			{
				pSql = "delete from ES_RepCase where rtId = '" + rtIdSql + "'";
			}
			m_oDba.ExecSql(ref pSql, ESParams);
			pSql = "delete {2} from ES_CasePic a where exists (select 1 from {0} _rep where a.rcId = _rep.rcId {1})";
			pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
			m_oDba.ExecSql(ref pSql, ESParams);
			pSql = "delete {2} from ES_CaseLink a where exists (select 1 from {0} _rep where a.rcId = _rep.rcId {1})";
			pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
			m_oDba.ExecSql(ref pSql, ESParams);
			pSql = "delete {2} from ES_CaseFormat a where exists (select 1 from {0} _rep where a.rcId = _rep.rcId {1})";
			pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
			m_oDba.ExecSql(ref pSql, ESParams);
			// Notices are held in the ESSystem database and limited to the current appId through
			// the parameter; other DBMS types use a single-dot qualifier.
			pSql = "delete {2} from ESSystem..ES_Notice a where exists (select 1 from {0} _rep where a.rcId = _rep.rcId {1}) and a.appId=?";
			pSql = string.Format(pSql, pTablename, pAnd, (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer) ? "" : "a");
			if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer)
			{
				pSql = pSql.Replace("ESSystem..", "ESSystem.");
			}
			DBHelper.SetCol(ref ESParams, "appId", m_oConnState.loginInfo.appId, CLDBCommon.ESDataTypes.eInt, false, null, false);
			m_oDba.ExecSql(ref pSql, ESParams);
		}
		catch (Exception ex)
		{
			throw ex;
		}
		finally
		{
			try
			{
				// Drops only the table this call created; drop errors are swallowed so they cannot
				// replace the step's own result or exception.
				if (flag)
				{
					pSql = $"drop table if exists {pTablename}";
					m_oDba.ExecSql(ref pSql, null);
				}
			}
			catch
			{
			}
		}
	}

	public bool CheckUnique(ESDelTask x, ref string msg)
	{
		// Writes current and old id, name and type into the main row so MainTable can test
		// uniqueness; a failed check returns its description in msg.
		ClearValues();
		MainTable.SetFldValue("TaskId", x.Id, x.Id_0);
		MainTable.SetFldValue("TaskName", x.Name, x.Name_0);
		MainTable.SetFldValue("TaskType", (int)x.TaskType, (int)x.TaskType);
		bool flag = MainTable.CheckUnique(0, false);
		if (!flag)
		{
			msg = MainTable.ErrDescription;
		}
		return flag;
	}

	public ESDelTasks GetAll()
	{
		ClearValuesAndFilter();
		MainTable.SetFilter("TaskType", 4);
		// Returns null when the list load fails; each task is added under its name and id.
		if (!GetList(true))
		{
			return null;
		}
		ESDelTask eSDelTask = null;
		ESDelTasks eSDelTasks = new ESDelTasks();
		for (int i = 0; i < MainTable.RecordNum; i++)
		{
			eSDelTask = ReadTask(i);
			eSDelTasks.Add(eSDelTask.Name, eSDelTask, eSDelTask.Id);
		}
		return eSDelTasks;
	}

	public ESDelTask GetOneTmpDesign(string rtId)
	{
		try
		{
			ClearValuesAndFilter();
			// The name pattern is "tmp_dgn_deltask_" plus rtId, followed by "(" and anything. Only
			// the TaskId is read here, then the task is reloaded by id so its steps come with it.
			MainTable.SetFilter("TaskName", "tmp_dgn_deltask_" + rtId + "(%", "like");
			MainTable.SetFilter("TaskType", CESEnum_AutoTaskType.DelData);
			if (!MainTable.GetOne("TaskId"))
			{
				ThrowError(MainTable.ErrInfo);
			}
			int fldValue = MainTable.GetFldValue<int>("TaskId", 0, oldValue: false);
			ClearValuesAndFilter();
			MainTable.SetFilter("TaskId", fldValue);
			if (!GetOne())
			{
				ThrowError(ErrInfo);
			}
			ESDelTask result = ReadTask();
			return result;
		}
		catch (Exception e)
		{
			// Any failure, including no match, records the error and returns null.
			SetErr(e);
			return null;
		}
	}
}
