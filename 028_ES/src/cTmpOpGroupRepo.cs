/*
 * Persists the operation groups of a template. Each group is a main row in ES_Tmp_OpGroup, with
 * its rule rows in ES_Tmp_OpGroupRules, linked by OpGroupId. GetBoMain and GetBoTmpOpGroupRules
 * turn loaded records into a cTmpOpGroup with its Rules, and SetBoMain with SetBoTmpOpGroupRules
 * writes one back. Save chooses insert or update from ExistsInDB, and new ids come from the system
 * id sequence before the rows are written. FromXml and ToXml exchange groups as XML in which
 * groups and rules are identified by name, and import merges into existing groups of the same
 * name.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Xml;

public class cTmpOpGroupRepo : BOSet 
{
    public cTmpOpGroupRepo() 
    {
        this.Init_();
    }

    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, "", "");
    }

    /// <summary>
    /// Every field gets the same display name. The sub-table is declared one-to-many, and its
    /// foreign key on OpGroupId uses the cascade delete action.
    /// </summary>
    protected override void Init_() 
	{
        
        this.SetMainTable("ES_Tmp_OpGroup", "ES_Tmp_OpGroup", "", "", "", "");
		this.AddFldInMain("OpGroupId", ESDataTypes.esdtNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
		this.AddFldInMain("OpGroupName", ESDataTypes.esdtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
		this.AddFldInMain("RunType", ESDataTypes.esdtNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
		this.AddFldInMain("FormOp", ESDataTypes.esdtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 15, false);
		this.AddFldInMain("RtId", ESDataTypes.esdtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false);
		this.AddFldInMain("Hide", ESDataTypes.esdtNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
		this.AddFldInMain("CreTime", ESDataTypes.esdtDateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
		this.AddFldInMain("CreUId", ESDataTypes.esdtNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
		this.AddFldInMain("CreUName", ESDataTypes.esdtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
		this.AddFldInMain("UpdTime", ESDataTypes.esdtDateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
		this.AddFldInMain("UpdUId", ESDataTypes.esdtNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
		this.AddFldInMain("UpdUName", ESDataTypes.esdtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
		this.AddSubTable("ES_Tmp_OpGroupRules", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many, "", "OrdNo");
		this.AddFldInSub("ES_Tmp_OpGroupRules", "OpGroupId", ESDataTypes.esdtNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
		this.AddFldInSub("ES_Tmp_OpGroupRules", "RuleId", ESDataTypes.esdtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
		this.AddFldInSub("ES_Tmp_OpGroupRules", "RuleType", ESDataTypes.esdtNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
		this.AddFldInSub("ES_Tmp_OpGroupRules", "OrdNo", ESDataTypes.esdtNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
		this.AddFldInSub("ES_Tmp_OpGroupRules", "UpdTime", ESDataTypes.esdtDateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
		this.AddFk("ES_Tmp_OpGroupRules", "OpGroupId", "OpGroupId", Enum_DelAction.cascade);
    }
	
	private cTmpOpGroup GetBoMain(int i=0)
	{
       // The old id and old name are kept alongside the loaded values. SetBoMain passes the old id
       // as the key value for updates, and CheckUnique compares the current name with the old one.
       // A stored Hide of 1 becomes true, and any other value becomes false.
       cTmpOpGroup boMain = new cTmpOpGroup();
       boMain.OpGroupId = MainTable.GetFldValue<int>("OpGroupId", i);
       boMain.m_iOldOpGroupId = boMain.OpGroupId;
	   boMain.ExistsInDB = true;
       boMain.OpGroupName = MainTable.GetFldValue<string>("OpGroupName", i);
       boMain.m_sOldOpGroupName = boMain.OpGroupName;
       boMain.RunType = MainTable.GetFldValue<int>("RunType", i);
       boMain.FormOp = MainTable.GetFldValue<string>("FormOp", i);
       boMain.RtId = MainTable.GetFldValue<string>("RtId", i);
       boMain.Hide = MainTable.GetFldValue<int>("Hide", i)==1 ? true : false;
       boMain.CreTime = MainTable.GetFldValue<DateTime>("CreTime", i);
       boMain.CreUid = MainTable.GetFldValue<int>("CreUId", i);
       boMain.CreUName = MainTable.GetFldValue<string>("CreUName", i);
       boMain.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", i);
       boMain.UpdUid = MainTable.GetFldValue<int>("UpdUId", i);
       boMain.UpdUName = MainTable.GetFldValue<string>("UpdUName", i);
	   GetBoTmpOpGroupRules(ref boMain);
       return boMain;
	}

    private void GetBoTmpOpGroupRules(ref cTmpOpGroup boMain)
	{	
       // Scans every row of the loaded sub-table and keeps only those whose OpGroupId equals this
       // group's, so the rules of several loaded groups are split correctly. The key is the group
       // id followed by the rule id, for example group 7 with rule R3 gives "7R3".
       BOTable boSub = this.SubTable("ES_Tmp_OpGroupRules");
       for (int i = 0; i < boSub.RecordNum; i++)
       {
           if (boSub.GetFldValue<int>("OpGroupId", i) == boMain.OpGroupId)
           {
               cTmpOpGroupRule boTmpOpGroupRules = new cTmpOpGroupRule();
               boTmpOpGroupRules.OpGroupId = boSub.GetFldValue<int>("OpGroupId", i);
               boTmpOpGroupRules.RuleId = boSub.GetFldValue<string>("RuleId", i);
               boTmpOpGroupRules.RuleType = boSub.GetFldValue<int>("RuleType", i);
               boTmpOpGroupRules.OrdNo = boSub.GetFldValue<int>("OrdNo", i);
               boTmpOpGroupRules.UpdTime = boSub.GetFldValue<DateTime>("UpdTime", i);
               boMain.Rules.Add(boTmpOpGroupRules.OpGroupId.ToString() + boTmpOpGroupRules.RuleId, boTmpOpGroupRules);
           }
       }
    }
	
	private void SetBoMain(cTmpOpGroup boMain, int i=0)
	{
       // The old id is passed with the new one, so an existing row is matched by the id it was
       // loaded with.
       this.MainTable.SetFldValue("OpGroupId", boMain.OpGroupId, boMain.m_iOldOpGroupId, i);
       this.MainTable.SetFldValue("OpGroupName", boMain.OpGroupName, i);
       this.MainTable.SetFldValue("RunType", boMain.RunType, i);
       this.MainTable.SetFldValue("FormOp", boMain.FormOp, i);
       this.MainTable.SetFldValue("RtId", boMain.RtId, i);
       this.MainTable.SetFldValue("Hide", boMain.Hide ? 1 : 0, i);
       this.MainTable.SetFldValue("CreTime", boMain.CreTime, i);
       this.MainTable.SetFldValue("CreUId", boMain.CreUid, i);
       this.MainTable.SetFldValue("CreUName", boMain.CreUName, i);
       this.MainTable.SetFldValue("UpdTime", boMain.UpdTime, i);
       this.MainTable.SetFldValue("UpdUId", boMain.UpdUid, i);
       this.MainTable.SetFldValue("UpdUName", boMain.UpdUName, i);
	   // Each rule is stamped with the group's current id before writing, so after SaveAdd assigns
	   // a new id the rule rows point to it. Rule j goes to sub-table slot j, in the order the
	   // Rules collection holds them.
	   for (int j=0; j<boMain.Rules.Count; j++)
	   {
		  boMain.Rules[j].OpGroupId = boMain.OpGroupId;
	      SetBoTmpOpGroupRules(boMain.Rules[j],j);
	   }
	}

    private void SetBoTmpOpGroupRules(cTmpOpGroupRule boSub, int i=0)
	{
        BOTable boTable = this.SubTable("ES_Tmp_OpGroupRules");
        boTable.SetFldValue("OpGroupId", boSub.OpGroupId, i);
        boTable.SetFldValue("RuleId", boSub.RuleId, i);
        boTable.SetFldValue("RuleType", boSub.RuleType, i);
        boTable.SetFldValue("OrdNo", boSub.OrdNo, i);
        boTable.SetFldValue("UpdTime", boSub.UpdTime, i);
	}
	
	public List<cTmpOpGroup> GetAll(string rtId, int wftId=0)
	{
		try
		{
			this.ClearValuesAndFilter();
			this.MainTable.SetFilter("RtId", rtId);
			// The sub-table rows that GetBoMain reads for each group come from this load.
			bool isOk = this.GetList(true);
			if (!isOk)  this.ThrowError(this.ErrInfo);
			
			List<cTmpOpGroup> BOMains = new List<cTmpOpGroup>();
			for (int i=0; i<this.MainTable.RecordNum; i++)
			{
			    BOMains.Add(this.GetBoMain(i));
			}

            // With a workflow id, a group is kept only if every one of its rules is among the
            // template's rules for that workflow. For example, a group with rules A and B is
            // dropped when the filtered set holds only A, while a group with no rules is kept. The
            // list is walked backwards so RemoveAt does not shift groups not yet checked, and
            // break leaves the rule loop once the group is gone.
            if (wftId != 0)
            {
                cRuleBaseRepo ruleBaseRepo = new cRuleBaseRepo();
                ruleBaseRepo.Connect(this.m_oConnState);
                cRules rules = ruleBaseRepo.GetAll(new CESType_FilterRule() { rtIds = rtId, wftId = wftId });
                for (int i = BOMains.Count - 1; i >= 0; i--)
                {
                    foreach (cTmpOpGroupRule rule in BOMains[i].Rules)
                    {
                        if (!rules.Exists(b => b.RuleId == rule.RuleId))
                        {
                            BOMains.RemoveAt(i);
                            break;
                        }
                    }
                }
            }
			return BOMains;
		}
		catch(Exception ex)
		{
			this.SetErr("Error in cTmpOpGroup.GetAll:" + ex.Message, CESEnum_ErrType.Customed);
			return null;
		}
	}
	
	public cTmpOpGroup GetOne(int opGroupId)
	{
		try
		{
			this.ClearValuesAndFilter();
			this.MainTable.SetFilter("OpGroupId", opGroupId);
			// Only the first loaded record is converted. A failed load is recorded and gives null.
			bool isOk = this.GetOne(false);
			if (!isOk) this.ThrowError(this.ErrInfo);

			cTmpOpGroup BOMain = this.GetBoMain();
			
			return BOMain;
		}
		catch(Exception ex)
		{
			this.SetErr("Error in cTmpOpGroup.GetOne:" + ex.Message, CESEnum_ErrType.Customed);
			return null;
		}
	}
	
	public bool Save(ref cTmpOpGroup tmpOpGroup)
	{
		bool localTrans = false;
		try
		{
            this.ClearValuesAndFilter();
			// BeginTrans sets localTrans when it opens a transaction here, and finally passes that
			// flag to EndTrans.
			this.BeginTrans(ref localTrans);
	
		    if (!tmpOpGroup.ExistsInDB)
		    {
		       this.SaveAdd(tmpOpGroup);
		    }
		    else
		    {
		       this.SaveUpdate(tmpOpGroup);
		    }

		    bool ret1 = this.CommitTrans(ref localTrans);
		    return ret1;
		}
		catch (Exception ex)
		{
			this.SetErr("Error in cTmpOpGroup.Save:" + ex.Message, CESEnum_ErrType.Customed);
			return false;
		}
		finally
		{
			this.EndTrans(localTrans);
		}
	}

    private void SaveAdd(cTmpOpGroup tmpOpGroup)
    {
        // The new id is fetched and set on the object before SetBoMain, because SetBoMain copies
        // it into the main row and into every rule row. RefreshDesigner_ runs only after the rows
        // were added.
        int OpGroupId = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdOpGroupId, 1);
        tmpOpGroup.OpGroupId = OpGroupId;
        this.SetBoMain(tmpOpGroup);
        bool isOk = this.Add(true);
        if (!isOk) this.ThrowError(this.ErrInfo);
        tmpOpGroup.RefreshDesigner_(m_oConnState);
    }

    private void SaveUpdate(cTmpOpGroup tmpOpGroup)
    {
        this.SetBoMain(tmpOpGroup);
        bool ret1 = this.Update(true);
        if (!ret1) this.ThrowError(tmpOpGroup.ErrInfo);
    }

    public bool CheckUnique(cTmpOpGroup tmpOpGroup)
    {
        try
        {
            // The database is queried only when the name differs from the loaded one, so an
            // unchanged group is never reported as clashing with itself. A clash is any row with
            // the same name in the same template. It is raised as an exception and recorded,
            // giving false.
            if (tmpOpGroup.OpGroupName != tmpOpGroup.m_sOldOpGroupName)
            {
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("OpGroupName", tmpOpGroup.OpGroupName);
                this.MainTable.SetFilter("RtId", tmpOpGroup.RtId);
                bool isOk = this.MainTable.GetOne("", false);
                if (!isOk) this.ThrowError(this.MainTable.ErrInfo);
                if (this.MainTable.RecordNum != 0) this.ThrowError("OpGroupName exist");
            }
            return true;
        }
        catch (Exception ex)
        {
            this.SetErr("Error in cTmpOpGroup.CheckUnique:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }
	
	public bool Delete(int opGroupId)
	{
        bool localTrans = false;
        try
        {
            this.ClearValuesAndFilter();
            this.BeginTrans(ref localTrans);
			this.MainTable.SetFilter("OpGroupId", opGroupId);
			// Deletes the main row matching the id inside a transaction. The rule rows are tied to
			// it by the cascade foreign key declared in Init_.
			bool ret = this.Delete(true, false, true);
			if (!ret)  this.ThrowError(this.ErrInfo);

            ret = this.CommitTrans(ref localTrans);
			if (!ret) return false;
			return true;
		}
		catch (Exception ex)
		{
			this.SetErr("Error in cTmpOpGroup.Delete:" + ex.Message, CESEnum_ErrType.Customed);
			return false;
		}
		finally
		{
			this.EndTrans(localTrans);
		}
	}

    public bool FromXml(XmlElement opGroupsNode, string rtId)
    {
        // An empty rtId returns false before anything is read. The template's rules are loaded
        // once to turn rule names from the XML into ids. If they cannot be loaded, the import
        // stops with false.
        if (string.IsNullOrEmpty(rtId)) return false;
        cRuleBaseRepo ruleBaseRepo = new cRuleBaseRepo();
        ruleBaseRepo.Connect(m_oConnState);
        cRules rules = ruleBaseRepo.GetAll(new CESType_FilterRule(){ rtIds = rtId });
        if (rules == null) return false;
        List<cTmpOpGroup> opGroups = this.GetAll(rtId);
       // foreach casts every child of opGroupsNode, and every child of each group node, to
       // XmlElement, so only elements may appear there. A group whose name matches an existing one
       // is updated in place; otherwise a new group is created.
       foreach (XmlElement opGroupNode in opGroupsNode.ChildNodes) {
            string opGroupName = Pubfunc.getNodeAttr(opGroupNode, "OpGroupName", "");
            cTmpOpGroup opGroup = opGroups.Find(b => b.OpGroupName == opGroupName);
            if (opGroup == null) opGroup = new cTmpOpGroup();
            opGroup.OpGroupName = opGroupName;
            opGroup.RunType = Pubfunc.getNodeAttr(opGroupNode, "RunType", 0);
            opGroup.FormOp = Pubfunc.getNodeAttr(opGroupNode, "FormOp", "");
            opGroup.RtId = rtId;
            opGroup.Hide = Pubfunc.getNodeAttr(opGroupNode, "Hide", 0) == 1;
            opGroup.RefreshDesigner_(m_oConnState);
            // Rules are cleared and rebuilt from the XML, so the group ends with exactly the rules
            // that resolve by name. Names not found among the template's rules are dropped without
            // error, and UpdTime is set to the current time.
            opGroup.Rules.Clear();
            foreach (XmlElement ruleNode in opGroupNode.ChildNodes)	
            {
                string ruleName = Pubfunc.getNodeAttr(ruleNode, "RuleName", "");
                cRuleBase rule = rules.Find(b => b.RuleName == ruleName);
                if (rule != null)
                {
                    cTmpOpGroupRule opGroupRule = new cTmpOpGroupRule();
                    opGroupRule.RuleId = rule.RuleId;
                    opGroupRule.RuleType = Pubfunc.getNodeAttr(ruleNode, "RuleType", 0);
                    opGroupRule.OrdNo = Pubfunc.getNodeAttr(ruleNode, "OrdNo", 0);
                    opGroupRule.UpdTime = DateTime.Now;
                    opGroup.Rules.Add(opGroupRule);
                }
            }
            // Each group is saved on its own. The first failure stops the import with false, after
            // earlier groups have already gone through Save.
            if (!this.Save(ref opGroup)) return false;
        }
        return true;
    }

    public string ToXml(cRules rules, string rtId)
    {
        // A template with no groups gives an empty string. rules must contain every RuleId the
        // groups use, since each one is looked up to export its RuleName instead of its id, and
        // FromXml resolves that name back.
        List<cTmpOpGroup> opGroups = this.GetAll(rtId);
        if (opGroups.Count == 0) return "";
        XmlElement opGroupNode = null;
        XmlElement opGroupRuleNode = null;
        XmlDocument xmlDocument = new XmlDocument();
        XmlElement opGroupsNode = xmlDocument.CreateElement("OpGroups");
        foreach (cTmpOpGroup opGroup in opGroups)
        {
            opGroupNode = xmlDocument.CreateElement("OpGroup");
            opGroupsNode.AppendChild(opGroupNode);
            opGroupNode.SetAttribute("OpGroupName", opGroup.OpGroupName);
            opGroupNode.SetAttribute("RunType", opGroup.RunType.ToString());
            opGroupNode.SetAttribute("FormOp", opGroup.FormOp);
            opGroupNode.SetAttribute("Hide", (opGroup.Hide ? "1" : "0"));
            foreach (cTmpOpGroupRule opGroupRule in opGroup.Rules)	
            {
                cRuleBase rule = rules.Item(opGroupRule.RuleId);
                opGroupRuleNode = xmlDocument.CreateElement("Rule");
                opGroupNode.AppendChild(opGroupRuleNode);
                opGroupRuleNode.SetAttribute("RuleName", rule.RuleName);
                opGroupRuleNode.SetAttribute("RuleType", opGroupRule.RuleType.ToString());
                opGroupRuleNode.SetAttribute("OrdNo", opGroupRule.OrdNo.ToString());
            }
        }
        return opGroupsNode.OuterXml;
    }
}
