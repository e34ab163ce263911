/*
 * Processes a batch of work items for one template. DealWis loads the template from the first work
 * item and parses the submitted field values. It writes them into local case tables, generates
 * automatic ids where NewIdNeedsToAdd says so, runs query rules, and then hands each item to
 * DealWItem in its own transaction. SaveTableDatas and GenerateNewItem follow the same pattern:
 * each submitted value is written into a local table named T plus a table id and keyed by kk, and
 * search settings are then built for the remaining query sets. curRtTables is shared state that
 * must be loaded before NewIdNeedsToAdd, SaveTableDatas or GenerateNewItem read it; DealWis does
 * this itself.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using ESCore3.Public;

public partial class cESM : BaseDBOperator
{
	/// <summary>
	/// wiIds and rcIds are comma lists read in parallel, the i-th rcIds entry going with the i-th
	/// wiIds entry, so rcIds needs at least as many entries as wiIds or indexing throws. Inside the
	/// try block an exception is logged, rolled back and reported as false.
	/// </summary>
	public bool DealWis(string rtId, string wiIds, string datas, string rcIds)
	{
		ClearErr();
		GetDPs();
		CheckAd();
		CheckAutonumBindSave();
		cTmpRepo tmpRepo = new cTmpRepo();
		tmpRepo.Connect(m_oConnState, "");
		tmpRepo.DelTmpAndCheckAutonumRunningWithBaseId(localDB, rtId);
		string text = wiIds;
		char[] separator = new char[1] { ',' };
		string[] array = text.Split(separator);
		string text2 = rcIds;
		char[] separator2 = new char[1] { ',' };
		string[] array2 = text2.Split(separator2);
		cWorkItemRepo cWorkItemRepo = new cWorkItemRepo();
		cWorkItemRepo.Connect(m_oDba);
		// Only the first work item is loaded; its template id and name are used for every item in
		// the batch, so the permission check and the rules assume all items share that template.
		cWorkItem cWorkItem = cWorkItemRepo.GetOne(array[0]);
		if (cWorkItem == null)
		{
			ThrowError(cWorkItemRepo.ErrInfo);
		}
		int tId = cWorkItem.TId;
		string text3 = cWorkItem.TName;
		CheckWfTemplateActionPerm(rtId, curOperator.UserId, tId);
		// Required-field checking applies when the first item is in the saved state or is marked
		// First; the flag is passed on to SaveTableDatas.
		bool toCheckRequired = cWorkItem.State1 == CESEnum_wiState1.wiState_Save || cWorkItem.First == 1;
		localDB.ClearCaseTables();
		// curRtTables is loaded here and read later by NewIdNeedsToAdd, SaveTableDatas and the
		// finally block, so it must be set before any of them run.
		curRtTables = GetRtTablesAndRtfs(rtId);
		List<AutoValueFld> querySets = GetQuerySetForSearch(rtId, lockAndHiddenInf.QuerySetSearch, true);
		Dictionary<int, string> dictionary = new Dictionary<int, string>();
		// datas is XML whose child elements carry Id (a field id) and v (its value); an element
		// with Id 12 and v "abc" maps 12 to "abc". Only the first element for each Id is kept.
		if (!string.IsNullOrEmpty(datas))
		{
			XmlDocument xmlDocument = new XmlDocument();
			xmlDocument.LoadXml(datas);
			XmlElement documentElement = xmlDocument.DocumentElement;
			int num = 0;
			string value = "";
			foreach (XmlElement childNode in documentElement.ChildNodes)
			{
				num = Pubfunc.getNodeAttr(childNode, "Id", 0);
				if (dictionary.ContainsKey(num))
				{
					continue;
				}
				value = Pubfunc.getNodeAttr(childNode, "v", "");
				dictionary.Add(num, value);
				// A field given an explicit value needs no search default, so the last query set
				// entry with that RtfId is removed, scanning from the end; earlier entries with
				// the same RtfId stay.
				for (int num2 = querySets.Count - 1; num2 >= 0; num2--)
				{
					if (querySets[num2].RtfId == num)
					{
						querySets.RemoveAt(num2);
						break;
					}
				}
			}
		}
		// Auto ids are marked used later only if some remaining query set has type stdAutoId.
		bool toBindAutonum = false;
		for (int i = 0; i < querySets.Count; i++)
		{
			if (querySets[i].StdType == CESEnum_StdType.stdAutoId)
			{
				toBindAutonum = true;
				break;
			}
		}
		cRuleQrys rules = GetRuleQuerys(rtId, tId);
		string passing_stdIds = "";
		string name = "";
		string passing_stdName = "";
		CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
		string newIdText = "";
		// Submitted values are written and committed here in their own transaction on localDba. They
		// stay written even if a later item fails and the per-item work rolls back.
		SaveTableDatas(array2, array, rtId, curOperator.UserId, dictionary, querySets, toCheckRequired);
		// Before any per-item transaction starts, each item gets new ids for the query sets
		// NewIdNeedsToAdd accepts, and then the query rules run for that item.
		for (int i = 0; i < array.Length; i++)
		{
			passing_stdName = array[i];
			passing_stdIds = passing_stdName;
			name = array2[i];
			foreach (AutoValueFld cs in querySets)
			{
				ESRtTable rtTable = curRtTables.ItemById(cs.RttId);
				ESRtField rtField = rtTable.Fields.ItemById(cs.RtfId);
				if (NewIdNeedsToAdd(passing_stdIds, name, passing_stdName, cs))
				{
					GenerateNewId(passing_stdIds, rtId, name, passing_stdName, rtTable, rtField, curRtTables, ref newIdText, false, 0, null);
				}
			}
			RunQryRule(rules, rtId, name, cWorkItem.TName, curOperator.UserId, passing_stdIds, sharedRuleAgent);
		}
		bool flag = false;
		bool flag2 = true;
		string text4 = "";
		try
		{
			cSaveResult result = new cSaveResult();
			string text5;
			for (int i = 0; i < array.Length; i++)
			{
				text5 = array[i];
				passing_stdIds = text5;
				name = array2[i];
				// Each item runs in its own transaction, so items already committed stay committed
				// if a later one fails.
				BeginTrans(ref flag);
				if (!DealWItem(passing_stdIds, rtId, name, ref result, false, text5, tId, text3, false, curOperator.UserId))
				{
					// Returning here skips the catch block; the finally block still ends the
					// transaction and drops the temp tables.
					return false;
				}
				Pubfunc.f_appItemToList(text5, ref text4, ",", false);
				Pubfunc.f_appItemToList(result.newNormalWiIds, ref text4);
				if (toBindAutonum)
				{
					// The auto id repository joins this object's transaction, so marking the id
					// used commits or rolls back together with the item.
					ESStdAutoIdRepo eSStdAutoIdRepo = new ESStdAutoIdRepo();
					eSStdAutoIdRepo.JoinTrans(this);
					if (!eSStdAutoIdRepo.MarkUsed(name, text5))
					{
						ThrowError(eSStdAutoIdRepo.ErrInfo);
					}
				}
				flag2 = CommitTrans(ref flag);
			}
			BeginTrans(ref flag);
			SaveDict2Att(rulesCache);
			CommitTrans(ref flag);
			// flag2 is reassigned here, so the method's result reflects this final call and not
			// the per-item commits; wiIds is passed by ref and the value after this call is what
			// SaveAttDictFiles2Att receives.
			flag2 = CommitDataWriterWorkItems(ref wiIds, false);
			if (msgOp != 0)
			{
				cIMA.SendMsgNotify(st, msgOp);
			}
			if (NeedSaveAttDictFiles2Att())
			{
				SaveAttDictFiles2Att(text4, wiIds);
			}
			return flag2;
		}
		catch (Exception ex)
		{
			SetErr("Error in cESM.DealWis: " + ex.Message, CESEnum_ErrType.Customed, "");
			CesDebug.UnitTest_DEBUG("Error in cESM.DealWis: " + ex.ToString() + "\r\n" + ex.StackTrace, "ces_cax_log.txt", true, "");
			RollbackTrans(ref flag);
			return false;
		}
		finally
		{
			EndTrans(flag);
			// Temp tables named T plus each table id are dropped from localDba even after a
			// failure; errors while dropping are swallowed so they cannot replace the method's
			// result.
			try
			{
				cESParams.Clear();
				foreach (ESRtTable rt in curRtTables)
				{
					localDba.DeleteTable("T" + rt.Id, cESParams);
				}
			}
			catch
			{
			}
		}
	}

	/// <summary>
	/// Returns true only when the field's standard has AutoIdGen set to FldChg, has bound fields of
	/// PartType 5, and at least one bound field in the local temp row differs from the stored
	/// record. It returns false when there are no bound fields, when NoBindNoId is set and any
	/// bound value is empty, or when NewIdBindChg is set and the field already holds a stored
	/// value.
	/// </summary>
	private bool NewIdNeedsToAdd(string stdName, string val, string saveFromName, AutoValueFld cs)
	{
		BOTable bOTable = new BOTable();
		bOTable.Connect(m_oDba);
		bOTable.SetTableName("ES_FillStd");
		bOTable.AddField("StdName", CLDBCommon.ESDataTypes.ftText);
		bOTable.AddField("StdType", CLDBCommon.ESDataTypes.ftLong);
		bOTable.AddField("StdId", CLDBCommon.ESDataTypes.ftLong);
		bOTable.SetFilter("StdName", cs.StdName);
		bOTable.SetFilter("StdType", cs.StdType);
		if (!bOTable.GetOne("StdId", false))
		{
			ThrowError(bOTable.ErrInfo);
		}
		int num = bOTable.GetFldValue<int>("StdId", 0, false);
		bOTable.Flds.Clear();
		bOTable.ClearFilter();
		bOTable.ClearValues();
		// StdId read from ES_FillStd keys this ES_RTF_STD lookup and the binding lookup below.
		bOTable.SetTableName("ES_RTF_STD");
		bOTable.AddField("StdId", CLDBCommon.ESDataTypes.ftLong);
		bOTable.AddField("RtfId", CLDBCommon.ESDataTypes.ftLong);
		bOTable.AddField("AutoIdGen", CLDBCommon.ESDataTypes.ftLong);
		bOTable.AddField("NoBindNoId", CLDBCommon.ESDataTypes.ftLong);
		bOTable.AddField("NewIdBindChg", CLDBCommon.ESDataTypes.ftLong);
		bOTable.SetFilter("StdId", num);
		bOTable.SetFilter("RtfId", cs.RtfId);
		if (!bOTable.GetOne(""))
		{
			ThrowError(bOTable.ErrInfo);
		}
		CesEnum_AutoIdGen cesEnum_AutoIdGen = (CesEnum_AutoIdGen)bOTable.GetFldValue<int>("AutoIdGen", 0, false);
		bool noBindNoId = bOTable.GetFldValue<int>("NoBindNoId", 0, false) == 1;
		bool newIdBindChg = bOTable.GetFldValue<int>("NewIdBindChg", 0, false) == 1;
		if (cesEnum_AutoIdGen != CesEnum_AutoIdGen.FldChg)
		{
			return false;
		}
		bOTable.Flds.Clear();
		bOTable.ClearValues();
		bOTable.ClearFilter();
		bOTable.SetTableName("ES_V_RTFIDBIND");
		bOTable.AddField("RtfId", CLDBCommon.ESDataTypes.ftLong);
		bOTable.AddField("StdId", CLDBCommon.ESDataTypes.ftLong);
		bOTable.AddField("BindRtfId", CLDBCommon.ESDataTypes.ftLong);
		bOTable.AddField("PartType", CLDBCommon.ESDataTypes.ftLong);
		bOTable.SetFilter("StdId", num);
		bOTable.SetFilter("RtfId", cs.RtfId);
		bOTable.SetFilter("PartType", 5);
		if (!bOTable.GetList(false, ""))
		{
			ThrowError(bOTable.ErrInfo);
		}
		if (bOTable.RecordNum == 0)
		{
			return false;
		}
		List<int> list = new List<int>();
		for (int i = 0; i < bOTable.RecordNum; i++)
		{
			list.Add(bOTable.GetFldValue<int>("BindRtfId", i, false));
		}
		BOTable bOTable2 = new BOTable();
		ESRtField fld;
		ESRtField fld2;
		ESRtTable rtById = curRtTables.ItemById(cs.RttId);
		bOTable2.Connect(localDba);
		string text = "T" + cs.RttId;
		// When Style is 4 the temp table carries a suffix, e.g. RttId 3 and HeadMark 7 give "T3_7" instead
		// of "T3".
		if (cs.Style == 4)
		{
			text = text + "_" + cs.HeadMark;
		}
		bOTable2.SetTableName(text);
		// The local row is read by its key column kk, together with the auto id field and each
		// bound field, each named F plus the field id.
		bOTable2.AddField("kk", CLDBCommon.ESDataTypes.ftText);
		bOTable2.AddField("F" + cs.RtfId, DBHelper.BaseType2DataType(cs.BaseType, cs.L, cs.D));
		for (int j = 0; j < list.Count; j++)
		{
			fld2 = rtById.Fields.ItemById(list[j]);
			bOTable2.AddField("F" + fld2.Id, DBHelper.BaseType2DataType(fld2.BaseType, 0, 0));
		}
		bOTable2.SetFilter("kk", stdName);
		if (!bOTable2.GetOne(""))
		{
			ThrowError(bOTable2.ErrInfo);
		}
		if (noBindNoId)
		{
			for (int k = 0; k < list.Count; k++)
			{
				fld2 = rtById.Fields.ItemById(list[k]);
				if (string.IsNullOrEmpty(bOTable2.GetFldValue<string>("F" + fld2.Id, 0, false)))
				{
					return false;
				}
			}
		}
		int pageNum = 0;
		string stateDateOption = "";
		fld = rtById.Fields.ItemById(cs.RtfId);
		cGetData cGetData = new cGetData();
		cGetData.Connect(m_oDba);
		// The stored record is fetched from the main database by val and saveFromName, so the
		// local values can be compared against it.
		CLDBCommon.IESRecordset iESRecordset = cGetData.GetData(rtById, ref pageNum, ref stateDateOption, val, saveFromName, 0, 0, "");
		if (newIdBindChg && !string.IsNullOrEmpty(iESRecordset.get_fieldsText(fld.Name)))
		{
			return false;
		}
		bool result = false;
		// Example: bound fields 10 and 11 hold "A" and "B" locally but "A" and "C" in the stored
		// record, so field 11 differs and the result is true; if every field matches, the result
		// is false.
		for (int l = 0; l < list.Count; l++)
		{
			fld2 = rtById.Fields.ItemById(list[l]);
			string text2 = bOTable2.GetFldValue<string>("F" + fld2.Id, 0, false);
			string text3 = iESRecordset.get_fieldsText(fld2.Name);
			result = text2 != text3;
			if (result)
			{
				break;
			}
		}
		return result;
	}

	/// <summary>
	/// Merges the field ids used by the template's workflow and by its rules into one set string,
	/// then passes it with the work items to CheckFormData.
	/// </summary>
	private void CheckDbOps(string rtId, string wiIds, string deliverToRtfIds, ref bool toCheckSql, ref bool toRuleSql, ref bool toForm)
	{
		string text = "";
		CLDBCommon.IESRecordset iESRecordset = null;
		string text2 = "";
		CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
		DBHelper.SetCol(ref cESParams, "rtId", rtId, CLDBCommon.ESDataTypes.ftText);
		text2 = "select rtfs from ES_v_WftRtfId where rtId=?";
		iESRecordset = m_oDba.ExecQuery(text2, cESParams);
		if (iESRecordset == null)
		{
			ThrowError(m_oDba.errDescription);
		}
		for (; !iESRecordset.eof; iESRecordset.MoveNext())
		{
			Pubfunc.f_mergeSet(iESRecordset.get_fieldsText("rtfs"), ref text);
		}
		// The same parameter list holding rtId is reused for this second query.
		text2 = "select a.rtfId from ES_RuleRel_Rtfs a,ES_Rules b where b.rtId= ? and a.ruleId = b.ruleId";
		iESRecordset = m_oDba.ExecQuery(text2, cESParams);
		if (iESRecordset == null)
		{
			ThrowError(m_oDba.errDescription);
		}
		for (; !iESRecordset.eof; iESRecordset.MoveNext())
		{
			Pubfunc.f_mergeSet(iESRecordset.get_fieldsInt("rtfId").ToString(), ref text);
		}
		ESRtTables oTbls = GetRtTablesAndRtfs(rtId);
		CheckFormData(oTbls, text, wiIds, deliverToRtfIds, ref toRuleSql, ref toCheckSql, toForm);
	}

	/// <summary>
	/// passingXml must be well-formed XML; LoadXml throws otherwise, including on an empty string.
	/// </summary>
	private void CheckFormData(ESRtTables oTbls, string rtfIds, string wiIds, string passingXml, ref bool toCheckSql, ref bool toRuleSql, bool toChkReq = true)
	{
		string text = "b.wiId in ('{0}')";
		text = string.Format(text, wiIds.Replace(",", "','"));
		XmlDocument xmlDocument = new XmlDocument();
		xmlDocument.LoadXml(passingXml);
		XmlElement documentElement = xmlDocument.DocumentElement;
		foreach (ESRtTable oTbl in oTbls)
		{
			foreach (ESRtField field in oTbl.Fields)
			{
				_ = (XmlElement)documentElement.SelectSingleNode($"Data[@Id={field.Id}]");
			}
		}
	}

	/// <summary>
	/// Works in two separate localDba transactions. The first clears pictures, copies pictures and
	/// links into local storage, and writes each submitted value for every item. The second builds
	/// search settings, and it runs only when lockAndHiddenInf.QuerySetSearch is non-empty.
	/// </summary>
	private void SaveTableDatas(string[] passing_wiIds, string[] passing_stdIds, string rtIds, int saveUserId, Dictionary<int, string> passingDictEsence = null, List<AutoValueFld> toSearchClsLn = null, bool toCheckRequired = false)
	{
		localDba.BeginTrans();
		for (int i = 0; i < passing_stdIds.Length; i++)
		{
			string iD = passing_wiIds[i];
			string stdId = passing_stdIds[i];
			string text = stdId;
			// When required fields are checked, the item's passing_stdIds entry is passed to
			// ClearPic; otherwise an empty string is passed.
			ClearPic(text, rtIds, iD, (toCheckRequired ? passing_stdIds[i] : ""));
			casePicRepo.Db2Local_(CESEnum_PicOrLink.ePic, text, iD);
			casePicRepo.Db2Local_(CESEnum_PicOrLink.eLink, text, iD);
			if (passingDictEsence == null || passingDictEsence.Count == 0)
			{
				continue;
			}
			ESRtField eSRtField = null;
			string sink_SqlStr = "";
			CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
			string value = "";
			foreach (int key in passingDictEsence.Keys)
			{
				value = passingDictEsence[key];
				// A submitted field id that is not found in curRtTables is reported as an error
				// naming both the field id and the template.
				eSRtField = curRtTables.FindFld(key);
				if (eSRtField == null)
				{
					ThrowError($"There is no field with rtfId of {key} on template {rtIds}");
				}
				// Example: field 12 on table 3 gives "update T3 set F12=? where kk=?", with the
				// value typed from the field's base type, length and decimals.
				sink_SqlStr = string.Format("update T{0} set F{1}=? where kk=?", eSRtField.RttId.ToString(), eSRtField.Id.ToString());
				cESParams.Clear();
				DBHelper.SetCol(ref cESParams, "v", value, DBHelper.BaseType2DataType(eSRtField.BaseType, eSRtField.L, eSRtField.D));
				DBHelper.SetCol(ref cESParams, "kk", text);
				localDba.ExecSql(ref sink_SqlStr, cESParams);
			}
		}
		localDba.CommitTrans();
		if (toSearchClsLn == null)
		{
			toSearchClsLn = GetQuerySetForSearch(rtIds, lockAndHiddenInf.QuerySetSearch, false);
		}
		if (passingDictEsence != null)
		{
			// Each submitted field id drops its first matching query set entry, so search settings
			// are generated only for fields without an explicit value.
			foreach (int key2 in passingDictEsence.Keys)
			{
				for (int j = 0; j < toSearchClsLn.Count; j++)
				{
					if (toSearchClsLn[j].RtfId == key2)
					{
						toSearchClsLn.RemoveAt(j);
						break;
					}
				}
			}
		}
		string text2 = "";
		if (!string.IsNullOrEmpty(lockAndHiddenInf.QuerySetSearch))
		{
			localDba.BeginTrans();
			for (int i = 0; i < passing_stdIds.Length; i++)
			{
				string text3 = passing_wiIds[i];
				string text4 = passing_stdIds[i];
				string stdId = text4;
				// text2 is passed by ref across all items, so each call sees what earlier calls
				// left in it.
				GenerateDataSearchSetting(rtIds, stdId, saveUserId, lockAndHiddenInf.QuerySetSearch, m_oConnState.loginInfo.sesId, text3, ref text2, text4, toSearchClsLn);
			}
			localDba.CommitTrans();
		}
	}

	/// <summary>
	/// Single-item form of SaveTableDatas that opens no transaction of its own. It writes the
	/// submitted values, builds search settings, and copies pictures and links last, skipping that
	/// copy for ids starting with "rc".
	/// </summary>
	private void GenerateNewItem(string stdId, string rtId, string wiId, string wiIds, int saveUserId, Dictionary<int, string> passingDictEsence = null, List<AutoValueFld> toSearchClsLn = null, bool toCheckRequired = false)
	{
		if (toSearchClsLn == null)
		{
			toSearchClsLn = GetQuerySetForSearch(rtId, lockAndHiddenInf.QuerySetSearch, false);
		}
		ClearPic(stdId, rtId, wiId, (toCheckRequired ? wiIds : ""));
		if (passingDictEsence != null && passingDictEsence.Count > 0)
		{
			ESRtField eSRtField = null;
			string sink_SqlStr = "";
			CLDBCommon.cESParams cESParams = new CLDBCommon.cESParams();
			string value = "";
			foreach (int key in passingDictEsence.Keys)
			{
				value = passingDictEsence[key];
				eSRtField = curRtTables.FindFld(key);
				if (eSRtField == null)
				{
					ThrowError($"There is no field with rtfId of {key} on template {rtId}");
				}
				sink_SqlStr = string.Format("update T{0} set F{1}=? where kk=?", eSRtField.RttId.ToString(), eSRtField.Id.ToString());
				cESParams.Clear();
				DBHelper.SetCol(ref cESParams, "v", value, DBHelper.BaseType2DataType(eSRtField.BaseType, eSRtField.L, eSRtField.D));
				DBHelper.SetCol(ref cESParams, "kk", stdId);
				localDba.ExecSql(ref sink_SqlStr, cESParams);
				// Unlike the scan in DealWis, this search runs from the front, so the first entry
				// with that field id is removed.
				for (int i = 0; i < toSearchClsLn.Count; i++)
				{
					if (toSearchClsLn[i].RtfId == key)
					{
						toSearchClsLn.RemoveAt(i);
						break;
					}
				}
			}
		}
		string text = "";
		if (!string.IsNullOrEmpty(lockAndHiddenInf.QuerySetSearch))
		{
			GenerateDataSearchSetting(rtId, stdId, saveUserId, lockAndHiddenInf.QuerySetSearch, m_oConnState.loginInfo.sesId, wiId, ref text, wiIds, toSearchClsLn);
		}
		if (!stdId.StartsWith("rc"))
		{
			casePicRepo.Db2Local_(CESEnum_PicOrLink.ePic, stdId, wiId);
			casePicRepo.Db2Local_(CESEnum_PicOrLink.eLink, stdId, wiId);
		}
	}

	/// <summary>
	/// Parses passingXml the same way DealWis parses datas, with the first element for each Id
	/// winning, but leaves the query sets for GenerateNewItem to prune.
	/// </summary>
	private void GenerateTemplate(string stdId, string rtId, string wiId, string wiIds, int saveUserId, string passingXml = "", List<AutoValueFld> toSearchClsLn = null)
	{
		Dictionary<int, string> dictionary = new Dictionary<int, string>();
		if (!string.IsNullOrEmpty(passingXml))
		{
			XmlDocument xmlDocument = new XmlDocument();
			xmlDocument.LoadXml(passingXml);
			XmlElement documentElement = xmlDocument.DocumentElement;
			int num = 0;
			string value = "";
			foreach (XmlElement childNode in documentElement.ChildNodes)
			{
				num = Pubfunc.getNodeAttr(childNode, "Id", 0);
				if (!dictionary.ContainsKey(num))
				{
					value = Pubfunc.getNodeAttr(childNode, "v", "");
					dictionary.Add(num, value);
				}
			}
		}
		bool toCheckRequired = false;
		if (!string.IsNullOrEmpty(wiIds))
		{
			cWorkItemRepo cWorkItemRepo = new cWorkItemRepo();
			cWorkItemRepo.Connect(m_oDba);
			// wiIds is loaded here as a single work item id, so it must name one item for the
			// required-field check.
			cWorkItem cWorkItem = cWorkItemRepo.GetOne(wiIds);
			toCheckRequired = cWorkItem.State1 == CESEnum_wiState1.wiState_Save || cWorkItem.First == 1;
		}
		GenerateNewItem(stdId, rtId, wiId, wiIds, saveUserId, dictionary, toSearchClsLn, toCheckRequired);
	}

	private void JoinWorkItemRepo(ref string wiIds, int wfId, bool toCommit, bool option1 = false, bool option2 = false, bool option3 = false, string extra = "")
	{
		cWorkItemRepo cWorkItemRepo = new cWorkItemRepo();
		cWorkItemRepo.JoinTrans(this);
	}
}
