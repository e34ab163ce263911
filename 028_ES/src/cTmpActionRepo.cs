/*
 * Stores the actions of one template in ES_TmpAction and converts them to and from XML. GetList
 * loads the rows of a template, optionally only the enabled ones, and turns each into a TmpAction.
 * Save replaces the whole stored set in one transaction. ToXml swaps stored ids for readable
 * names: field full names, form names, rule names and group names. FromXml reverses that mapping
 * by looking the names up again, drops any item it cannot resolve, and hands the result to Save.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

using CLDBCommon;
using System.Xml;

public class cTmpActionRepo : BOSet
{
    #region Constructor
    public cTmpActionRepo()
    {
        Init_();
    }
    #endregion
    protected override void GetBO_()
    {
        throw new NotImplementedException();
    }
    protected override void SetBO_()
    {
        throw new NotImplementedException();
    }
    protected override void Init_()
    {
        // Binds the repository to ES_TmpAction. Each column added here is read or written by name
        // in the two converters below, so a rename must be made in all three places. RtId groups
        // the actions of one template and is the value GetList filters on and Save deletes by.
        SetMainTable("ES_TmpAction");
        AddFldInMain("RtId", ESDataTypes.esString, "", "", 20);
        AddFldInMain("SheetName", ESDataTypes.esString, "", "", 256);
        AddFldInMain("ObjId", ESDataTypes.esInt, "", "", 0);
        AddFldInMain("ObjType", ESDataTypes.esInt, "", "", 0);
        AddFldInMain("Type", ESDataTypes.esInt, "", "", 0);
        AddFldInMain("Target", ESDataTypes.esString, "", "", 500);
        AddFldInMain("JumpType", ESDataTypes.esInt, "", "", 0);
        AddFldInMain("TriggerLink", ESDataTypes.esInt, "", "", 0);
        AddFldInMain("Enable", ESDataTypes.esInt, "", "", 0);
        AddFldInMain("UpdTime", ESDataTypes.esDateTime, "", "", 0);
    }
    private List<TmpAction> ConvertFromDb2ActionList()
    {
        List<TmpAction> actions = new List<TmpAction>();
        TmpAction action = null;
        // Builds one TmpAction per loaded record, in record order. RtId and UpdTime are not copied
        // into the objects. Integer flags become booleans by comparing with 1, so a stored 2 reads
        // as false. Enum columns are cast directly from their stored integers.
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            action = new TmpAction();
            action.SheetName = MainTable.GetFldValue<string>("SheetName", i);
            action.ObjId = MainTable.GetFldValue<int>("ObjId", i);
            action.ObjType = (CESEnum_TmpActObjType)MainTable.GetFldValue<int>("ObjType", i);
            action.Type = (CESEnum_TmpActType)MainTable.GetFldValue<int>("Type", i);
            action.Target = MainTable.GetFldValue<string>("Target", i);
            action.JumpType = (CESEnum_TmpActJumpType)MainTable.GetFldValue<int>("JumpType", i);
            action.TriggerLink = MainTable.GetFldValue<int>("TriggerLink", i) == 1;
            action.Enable = MainTable.GetFldValue<int>("Enable", i) == 1;
            actions.Add(action);
        }
        return actions;
    }
    private void ConvertFromActionList2Db(string rtId, List<TmpAction> acts)
    {
        TmpAction act = null;
        // Writes action i into record slot i and stamps every slot with the same rtId, so the
        // table holds acts.Count records for Add to insert. UpdTime is not set here.
        for (int i = 0; i < acts.Count; i++)
        {
            act = acts[i];
            MainTable.SetFldValue("RtId", rtId, i);
            MainTable.SetFldValue("SheetName", act.SheetName, i);
            MainTable.SetFldValue("ObjId", act.ObjId, i);
            MainTable.SetFldValue("ObjType", (int)act.ObjType, i);
            MainTable.SetFldValue("Type", (int)act.Type, i);
            MainTable.SetFldValue("Target", act.Target, i);
            MainTable.SetFldValue("JumpType", (int)act.JumpType, i);
            MainTable.SetFldValue("TriggerLink", act.TriggerLink ? 1 : 0, i);
            MainTable.SetFldValue("Enable", act.Enable ? 1 : 0, i);
        }
    }
    public List<TmpAction> GetList(string rtId,bool onlyEnable = false)
    {
        // Clears values left in this instance by an earlier call, so they are not mixed into this
        // query.
        ClearValues();
        try
        {
            MainTable.SetFilter("RtId", rtId);
            if (onlyEnable)
            {
                // With onlyEnable, the Enable=1 filter is added on top of the RtId filter, so only
                // the enabled actions of that template are returned.
                MainTable.SetFilter("Enable", 1);
            }
            // A failed load returns null. A successful load with no matching rows yields an empty
            // list, because the converter loop then runs zero times.
            if (!GetList())
            {
                return null;
            }
            List<TmpAction> list = ConvertFromDb2ActionList();
            return list;

        }
        catch (Exception ex)
        {
            // Any exception is recorded through SetErr and turned into a null result, so callers
            // must test for null rather than catch.
            SetErr("Error in cTmpActionRepo.GetActions: " + ex.Message,
                CESEnum_ErrType.Customed);
            return null;
        }
    }
    public bool Save(string rtId,List <TmpAction> acts)
    {
        ClearValues();
        bool isStartTrans = false;
        try
        {
            // Delete and re-insert run in one transaction, so the template's action set is
            // replaced as a whole. The rows matching rtId are removed first, then every action in
            // acts is written as a new row.
            BeginTrans(ref isStartTrans);
            MainTable.SetFilter("RtId", rtId);
            Delete();
            ConvertFromActionList2Db(rtId, acts);
            if (!Add())
            {
                // ThrowError turns the table's error into an exception. The catch below records
                // it, and EndTrans still runs in finally.
                ThrowError(MainTable.ErrInfo);
            }
            return CommitTrans(ref isStartTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in cTmpActionRepo.SaveAction: " + ex.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(isStartTrans);
        }
    }
    public string ToXml(string rtId)
    {
        // Loads every action of the template, enabled or not. When there are none, or the load
        // fails, no XML is produced and null is returned.
        List<TmpAction> acts = GetList(rtId);
        if (acts == null || acts.Count == 0)
        {
            return null;
        }
        XmlDocument doc = new XmlDocument();
        XmlElement root = doc.CreateElement("TmpAction");
        // These lookups are loaded lazily and kept for the rest of the loop. Each source (fields,
        // forms, rules, operation groups) is therefore read from the database at most once per
        // call.
        List<ESRtField> flds = null;
        
        cTmpRepo tmp = null;
        cRules rules = null;
        List<cTmpOpGroup> opGrps = null;
        foreach (TmpAction act in acts)
        {
            XmlElement node = doc.CreateElement("Item");
            node.SetAttribute("ObjType",((int)act.ObjType).ToString());
            node.SetAttribute("Type", ((int)act.Type).ToString());
            node.SetAttribute("Trigger", ((int)act.Trigger).ToString());
            node.SetAttribute("TriggerLink", act.TriggerLink ? "1" : "0");
            node.SetAttribute("JumpType", ((int)act.JumpType).ToString());
            node.SetAttribute("SheetName", act.SheetName);
            // Field objects are exported by FullName in ObjName rather than by id, and FromXml
            // turns the name back into an id. An action whose field id is not among the template's
            // fields is left out of the XML entirely.
            if (act.ObjType == CESEnum_TmpActObjType.Fld)
            {
                if (flds == null)
                {
                    ESRtTableRepo repo = new ESRtTableRepo();
                    repo.Connect(st);
                    // Collects the fields of every table of the template into one flat list, so a
                    // field id is searched across all tables.
                    ESRtTables tables = repo.GetRtTablesOnRt(rtId, true);
                    flds = new List<ESRtField>();
                    foreach (ESRtTable tb in tables)
                    {
                        flds.AddRange(tb.Fields.ToList<ESRtField>());
                    }
                }
                ESRtField fld = flds.Find((b) => b.Id == act.ObjId);
                if (fld == null)
                {
                    continue;
                }
                node.SetAttribute("ObjName", fld.FullName);
            }
            else
            {
                node.SetAttribute("ObjId", act.ObjId.ToString());
            }
            node.SetAttribute("SheetName", act.SheetName);
            // From here, Target holds an id and is replaced with a readable name according to the
            // action type. The change is made on the loaded TmpAction object. Any action whose
            // target cannot be resolved is skipped.
            if (act.Type == CESEnum_TmpActType.NewCase)
            {
                if (tmp == null)
                {
                    tmp = new cTmpRepo();
                    tmp.Connect(st);
                }
                 
                cTmp tmp1 = tmp.GetOne(act.Target, CESEnum_KeyName.esById);
                if (tmp1 == null)
                {
                    //未找到表单
                    continue;
                }
                act.Target = tmp1.RtName; //维护表单名称
            }
            else if (act.Type == CESEnum_TmpActType.Rule)
            {
                if (rules == null)
                {
                    cRuleBaseRepo jrepo = new cRuleBaseRepo();
                    jrepo.Connect(st);
                    rules = jrepo.GetAll(new CESType_FilterRule { rtIds = rtId });
                }
                // rules is looked up by rule id, so ContainsKey checks that Target is a rule of
                // this template before its RuleName replaces it.
                if (!rules.ContainsKey(act.Target))
                {
                    continue;
                }
                act.Target = rules.Item(act.Target).RuleName; //维护规则名称
            }
            else if (act.Type == CESEnum_TmpActType.OpGrp)
            {
                if (opGrps == null)
                {
                    cTmpOpGroupRepo grepo = new cTmpOpGroupRepo();
                    grepo.Connect(st);
                    opGrps = grepo.GetAll(rtId);
                }
                // The group id is compared as text. For example, Target "15" matches the group
                // whose OpGroupId is 15.
                cTmpOpGroup grp = opGrps.Find(b => b.OpGroupId.ToString() == act.Target); //根据组Id查找
                if (grp == null)
                {
                    //未找到op组
                    continue;
                }
                act.Target = grp.OpGroupName;
            }
            else if (act.Type == CESEnum_TmpActType.Jump
                && act.JumpType == CESEnum_TmpActJumpType.ToField)
            {
                if (flds == null)
                {
                    ESRtTableRepo repo = new ESRtTableRepo();
                    repo.Connect(st);
                    ESRtTables tables = repo.GetRtTablesOnRt(rtId, true);
                    flds = new List<ESRtField>();
                    foreach (ESRtTable tb in tables)
                    {
                        flds.AddRange(tb.Fields.ToList<ESRtField>());
                    }
                }
                // Target holds the field id as text here. int.Parse throws on non-numeric text,
                // and ToXml has no catch, so that exception reaches the caller. The id stays in
                // Target, and the field's FullName is added as TargetFieldName.
                ESRtField fld = flds.Find(b => b.Id == int.Parse(act.Target));
                if (fld == null)
                {
                    continue;
                }
                node.SetAttribute("TargetFieldName", fld.FullName);
            }
            // Target is written after resolution, so for NewCase, Rule and OpGrp it holds a name
            // rather than an id.
            node.SetAttribute("Target", act.Target);
            node.SetAttribute("Enable", act.Enable ? "1" : "0");
            root.AppendChild(node);
        }

        return root.OuterXml;
    }
    public bool FromXml(XmlElement node, string rtId)
    {
        // Rebuilds the action list from XML and reverses each name mapping made by ToXml. Unlike
        // GetList and Save, this method has no catch, so parse errors propagate.
        List<TmpAction> acts = new List<TmpAction>();
        List<ESRtField> flds = null;
        
        cTmpRepo tmp = null;
        cRules rules = null;
        List<cTmpOpGroup> opGrps = null;
        foreach (XmlElement item in node.SelectNodes("./Item"))
        {
            TmpAction act = new TmpAction();
            // ObjType, Type and Trigger must be present as integers. A missing attribute gives an
            // empty string, which int.Parse rejects. TriggerLink and JumpType are optional and
            // keep the TmpAction defaults when absent.
            act.ObjType = (CESEnum_TmpActObjType)int.Parse(item.GetAttribute("ObjType"));
            act.Type = (CESEnum_TmpActType)int.Parse(item.GetAttribute("Type"));
            act.Trigger= (CESEnum_TmpActTrigger)int.Parse(item.GetAttribute("Trigger"));
            if (item.HasAttribute("TriggerLink"))
            {
                act.TriggerLink = item.GetAttribute("TriggerLink") == "1";
            }
            if (item.HasAttribute("JumpType"))
            {
                act.JumpType = (CESEnum_TmpActJumpType)int.Parse(item.GetAttribute("JumpType"));
            }
            act.SheetName = item.GetAttribute("SheetName");
            if (act.ObjType == CESEnum_TmpActObjType.Fld)
            {
                if (flds == null)
                {
                    ESRtTableRepo repo = new ESRtTableRepo();
                    repo.Connect(st);
                    ESRtTables tables = repo.GetRtTablesOnRt(rtId, true);
                    flds = new List<ESRtField>();
                    foreach (ESRtTable tb in tables)
                    {
                        flds.AddRange(tb.Fields.ToList<ESRtField>());
                    }
                }
                // The field is looked up by the full name in ObjName. Items naming a field that is
                // not in the template are dropped, like every other unresolved item below.
                ESRtField fld = flds.Find(b=>b.FullName == item.GetAttribute("ObjName")); //根据全名找字段
                if (fld == null)
                {
                    continue;
                }
                act.ObjId = fld.Id;
            }
            else
            {
                act.ObjId = int.Parse(item.GetAttribute("ObjId"));
            }
            act.Target = item.GetAttribute("Target");
            if (act.Type == CESEnum_TmpActType.NewCase)
            {
                if (tmp == null)
                {
                    tmp = new cTmpRepo();
                    tmp.Connect(st);
                }

                // The form is found by the name ToXml wrote, and Target is set back to that form's
                // RtId.
                cTmp tmp1 = tmp.GetOneByName(act.Target);
                if (tmp1 == null)
                {
                    //未找到表单
                    continue;
                }
                act.Target = tmp1.RtId;
            }
            else if (act.Type == CESEnum_TmpActType.Rule)
            {
                if (rules == null)
                {
                    cRuleBaseRepo jrepo = new cRuleBaseRepo();
                    jrepo.Connect(st);
                    rules = jrepo.GetAll(new CESType_FilterRule { rtIds = rtId });
                }
                // Rules are matched by RuleName, and Target becomes the matching rule's RuleId.
                cRuleBase rule = rules.Find(b => b.RuleName == act.Target);
                if (rule == null)
                {
                    continue;
                }
                act.Target = rule.RuleId;
            }
            else if (act.Type == CESEnum_TmpActType.OpGrp)
            {
                if (opGrps == null)
                {
                    cTmpOpGroupRepo grepo = new cTmpOpGroupRepo();
                    grepo.Connect(st);
                    opGrps = grepo.GetAll(rtId);
                }
                cTmpOpGroup grp = opGrps.Find(b => b.OpGroupName == act.Target); //根据组名查找
                if (grp == null)
                {
                    //未找到op组
                    continue;
                }
                act.Target = grp.OpGroupId.ToString();
            }
            else if (act.Type == CESEnum_TmpActType.Jump
                && act.JumpType == CESEnum_TmpActJumpType.ToField)
            {
                if (flds == null)
                {
                    ESRtTableRepo repo = new ESRtTableRepo();
                    repo.Connect(st);
                    ESRtTables tables = repo.GetRtTablesOnRt(rtId, true);
                    flds = new List<ESRtField>();
                    foreach (ESRtTable tb in tables)
                    {
                        flds.AddRange(tb.Fields.ToList<ESRtField>());
                    }
                }
                // The field id comes from TargetFieldName, not from Target, and is stored back in
                // Target as text.
                ESRtField fld = flds.Find(b => b.FullName == item.GetAttribute("TargetFieldName"));//根据全名找字段
                if (fld == null)
                {
                    continue;
                }
                act.Target = fld.Id.ToString();
            }

            // An item without Enable is imported as enabled. Otherwise only the value 1 enables
            // it, and a non-numeric value makes int.Parse throw.
            if (!item.HasAttribute("Enable"))
            {
                act.Enable = true;
            }
            else
            {
                act.Enable = int.Parse(item.GetAttribute("Enable")) == 1;
            }
            acts.Add(act);
        }
        // Items skipped above are not saved. Because Save deletes by rtId first, stored actions
        // that are missing from the XML are removed.
        return Save(rtId, acts);
    }
}
