/*
 * Repository for rules stored as a main rule row, one ES_RuleInsDT detail row and any number of
 * ES_URuleFill fill rows, all linked by RuleId. Reads reset values and filters, set filters on
 * MainTable and call the base GetOne or GetList. They then turn each main row into a cRuleInsDT
 * through _GetBO, which picks the subtable rows matching that RuleId. Add and Update run
 * PrepareSave_, look up the system user field and compile RuleSpec. They then fill the tables
 * through SetBO and save inside a transaction, which can join a caller's accessor, and they log,
 * commit and reload the object. ImportFromXml_ builds or reloads a rule from an XML node, resolves
 * the destination table and attachment field ids, and then adds or updates the rule.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Xml;

using System.Web.Services;


using CLDBCommon;



/// <summary>
/// cRuleInsDTRepository 的摘要说明
/// </summary>
public class cRuleInsDTRepo : cRuleBaseRepo
{
    public cRuleInsDTRepo()
    {        
    }

    protected override void Init_()
    {
        base.Init_();

        //子表定义
        AddSubTable("ES_RuleInsDT", "ES_v_RuleInsDt", "", "", true,
            BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One, "", "");
        // ES_RuleInsDT is declared One2One, so each rule has a single detail row, read through the
        // view ES_v_RuleInsDt. The numbers after the type are column lengths, such as 20 for
        // RuleId.
        AddFldInSub("ES_RuleInsDT", "RuleId", ESDataTypes.esString, "", "", 20, true);
        AddFldInSub("ES_RuleInsDT", "DtIdDest", ESDataTypes.esNumber, "", "", 0);
        AddFldInSub("ES_RuleInsDT", "SDts", ESDataTypes.esString, "", "", 500);
        AddFldInSub("ES_RuleInsDT", "JoinCond", ESDataTypes.esString, "", "", 1000);
        AddFldInSub("ES_RuleInsDT", "AttRtfIds", ESDataTypes.esString, "", "", 200);
        AddFldInSub("ES_RuleInsDT", "AttForm", ESDataTypes.esNumber, "", "", 0);
        AddFldInSub("ES_RuleInsDT", "AttPdf", ESDataTypes.esNumber, "", "", 0);
        AddFldInSub("ES_RuleInsDT", "AttShowRtfIds", ESDataTypes.esString, "", "", 2000);
        AddFldInSub("ES_RuleInsDT", "MsgTarget", ESDataTypes.esString, "", "", 20);
        AddFldInSub("ES_RuleInsDT", "UpdWhenExists", ESDataTypes.esNumber, "", "", 0);
        AddFldInSub("ES_RuleInsDT", "DistinctFromSelf", ESDataTypes.esNumber, "", "", 0);
        AddFldInSub("ES_RuleInsDT", "UpdTime", ESDataTypes.esTime, "", "", 0);

        // DtName is registered with extra flags and SetBO never writes it; it is read back from
        // ES_v_RuleInsDt.
        AddFldInSub("ES_RuleInsDT", "DtName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);

        // The key is declared with a cascade delete action, so deleting the main rule row also
        // removes its detail row.
        AddFk("ES_RuleInsDT", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);


        //子表定义
        AddSubTable("ES_URuleFill", "ES_v_URuleFill", "", "", true,
            BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");

        // ES_URuleFill is declared One2Many: one row for each destination field filled by the
        // rule, identified by RuleId plus FldIdDest.
        AddFldInSub("ES_URuleFill", "RuleId", ESDataTypes.esString, "", "", 20, true);
        AddFldInSub("ES_URuleFill", "FldIdDest", ESDataTypes.esNumber, "", "", 0, true);
        AddFldInSub("ES_URuleFill", "Expr", ESDataTypes.esString, "", "", 3000);
        AddFldInSub("ES_URuleFill", "IsUnique", ESDataTypes.esNumber, "", "", 0);
        AddFldInSub("ES_URuleFill", "Ord", ESDataTypes.esNumber, "", "", 0);

        // FldName and BaseType are read from ES_v_URuleFill only; SetBO never writes them.
        AddFldInSub("ES_URuleFill", "FldName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_URuleFill", "BaseType", ESDataTypes.esNumber, "", "", 0, false, CESEnum_SysId.none, true);

        AddFldInSub("ES_URuleFill", "UpdTime", ESDataTypes.esTime, "", "", 0);

        // The fill rows get the same cascading RuleId key as the detail row.
        AddFk("ES_URuleFill", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
    }

    protected override void GetBO_()
    {
        base.GetBO_();        
    }

    /// <summary>
    /// Builds the rule for main-table row i. _GetBO0 fills the base fields through a cRuleBase
    /// reference to the same object, so its changes (including RuleId) are visible on o. The detail
    /// fields and the fill list are loaded afterwards.
    /// </summary>
    private cRuleInsDT _GetBO(int i = 0)
    {
        cRuleInsDT o = new cRuleInsDT();
        o.ExistsInDB = true;

        cRuleBase u = o;
        _GetBO0(ref u, i, false);
        
        BOTable t = null;

        t = SubTable("ES_RuleInsDT");
        for (int j = 0; j < t.RecordNum; j++)
        {
            // Rows are matched by RuleId rather than by position i, because after GetList the
            // subtable holds the detail rows of every rule in the list.
            if (t.GetFldValue<string>("RuleId", j) != o.RuleId)
            {
                continue;
            }

            o.DtIdDest = t.GetFldValue<int>("DtIdDest", j);
            o.Dts = t.GetFldValue<string>("SDts", j);
            o.JoinCond = t.GetFldValue<string>("JoinCond", j);
            o.AttRtfIds = t.GetFldValue<string>("AttRtfIds", j);
            // Flags are stored as integers: 1 means true, and any other value means false.
            o.AttForm = t.GetFldValue<int>("AttForm", j) == 1;
            o.AttPdf = t.GetFldValue<int>("AttPdf", j) == 1;
            o.AttShowRtfIds = t.GetFldValue<string>("AttShowRtfIds", j);
            o.DistinctFromSelf = t.GetFldValue<int>("DistinctFromSelf", j) == 1;
            // User-table rules get a fixed resource text as the destination name instead of the
            // DtName column.
            if (o.RuleType == Enum_RuleType.eRuleUser)
            {
                o.DtNameDest = ResourceExternal.LoadResString("35870", "用户表");
            }
            else
            {
                o.DtNameDest = t.GetFldValue<string>("DtName", j);
            }

            o.MsgTarget = t.GetFldValue<string>("MsgTarget", j);
            o.UpdWhenExists = t.GetFldValue<int>("UpdWhenExists", j)==1;

            // Only the first matching detail row is used. If none matches, the detail fields keep
            // their defaults.
            break;
        }

        GetSetManner_(ref o);

        return o;
    }

    private void GetSetManner_(ref cRuleInsDT u)
    {
        ESDBTable t = null;
        // Only user-table rules build this table. It stays null otherwise and is read only in the
        // user branch below.
        if (u.RuleType == Enum_RuleType.eRuleUser)
        {
            t = u.MakeRuleUserTable();
        }
        
        BOTable t0 = null;
        
        t0 = SubTable("ES_URuleFill");
        CESType_URuleFill fi = null;

        // Cleared first so that reloading the same object does not append the fill rows twice.
        u.SetManner.Clear();
        for (int j = 0; j < t0.RecordNum; j++)
        {
            if (t0.GetFldValue<string>("RuleId", j) != u.RuleId)
            {
                continue;
            }

            fi = new CESType_URuleFill();
            fi.FldIdDest = t0.GetFldValue<int>("FldIdDest", j);
            fi.Expr = t0.GetFldValue<string>("Expr", j);
            fi.IsUnique = t0.GetFldValue<int>("IsUnique", j) == 1;
            // Ord is stored as an integer and cast back to CESEnum_OrdType.
            fi.Ord = (CESEnum_OrdType)t0.GetFldValue<int>("Ord", j);

            // For user-table rules, name and type come from the built user table by FldIdDest.
            // Other rules take them from the FldName and BaseType view columns.
            if (u.RuleType == Enum_RuleType.eRuleUser)
            {
                fi.FldName = t.Fields.ItemById(fi.FldIdDest).Name;
                fi.BaseType = t.Fields.ItemById(fi.FldIdDest).BaseType;
            }
            else
            {
                fi.BaseType = (CESEnum_BaseType)t0.GetFldValue<int>("BaseType", j);
                fi.FldName = t0.GetFldValue<string>("FldName", j);
            }

            // Each fill record is stored under its field name, with its destination id passed as
            // well.
            u.SetManner.Add(fi.FldName, fi, fi.FldIdDest);
        }
    }

    protected override void SetBO_()
    {
        base.SetBO_();
    }

    private void SetBO(cRuleInsDT u)
    {
        // Clearing first means the tables hold only this rule's values when the base Add or Update
        // runs.
        ClearValues();

        _SetBO0(u);

        // Row index 0 is always used, since the detail table has one row per rule.
        int j = 0;
        BOTable t = SubTable("ES_RuleInsDT");
        t.SetFldValue("RuleId", u.RuleId, u.OldId, j);
        t.SetFldValue("DtIdDest", u.DtIdDest, j);
        t.SetFldValue("SDts", u.Dts, j);
        t.SetFldValue("JoinCond", u.JoinCond, j);
        t.SetFldValue("AttRtfIds", u.AttRtfIds, j);
        t.SetFldValue("AttForm", u.AttForm?1:0, j);
        t.SetFldValue("AttPdf", u.AttPdf ? 1 : 0, j);
        t.SetFldValue("AttShowRtfIds", u.AttShowRtfIds, j);
        t.SetFldValue("MsgTarget", u.MsgTarget, j);
        t.SetFldValue("UpdWhenExists", u.UpdWhenExists ? 1 : 0, j);
        // DtName and UpdTime are not written here. DtName is only read back from the view.
        t.SetFldValue("DistinctFromSelf", u.DistinctFromSelf ? 1 : 0, j);

       

        CESType_URuleFill fi = null;
        // Writes one ES_URuleFill row per SetManner item, using the item's index as the row index.
        // FldName and BaseType are not written.
        for (int j0 = 0; j0 < u.SetManner.Count; j0++)
        {
            fi = u.SetManner.Item(j0);

            t = SubTable("ES_URuleFill");

            t.SetFldValue("RuleId", u.RuleId, u.OldId, j0);

            t.SetFldValue("FldIdDest", fi.FldIdDest, j0);
            t.SetFldValue("Expr", fi.Expr, j0);
            t.SetFldValue("IsUnique", fi.IsUnique ? 1 : 0, j0);
            t.SetFldValue("Ord", (int)fi.Ord, j0);
        }
    }


    public bool CheckUnique(cRuleInsDT x, ref string msg)
    {
        return base.CheckUnique(x, ref msg);
    }

    /// <summary>
    /// Inserts a new rule. A non-null dba makes the save join that accessor's transaction.
    /// IfFromOut is set by BeginTrans and handed to CommitTrans and to EndTrans in finally, which
    /// runs on every exit, including early false returns and exceptions.
    /// </summary>
    public bool Add(ref cRuleInsDT x, CLDBCommon.IDBAccessor dba = null)
    {
        bool IfFromOut = false;
        try
        {
            if (dba != null)
            {
                JoinTrans(dba);
            }

            // Reset so that only errors raised by this save are checked below.
            x.ErrInfo.Reset();
            cRuleBase TempVar_0 = x;
            PrepareSave_(ref TempVar_0);
            x.SysUserFld = GetSysUserFld();

            // PrepareSave_ and GetSpec_ report problems in x.ErrInfo. Any error stops the save
            // before the tables are filled or a transaction is begun.
            x.RuleSpec = x.GetSpec_(m_oConnState);

            if (x.ErrInfo.HasError())
            {
                SetErr(x.ErrInfo);
                return false;
            }

            SetBO(x);

            // SetBO runs before BeginTrans, so the row values are ready before the transaction
            // opens.
            BeginTrans(ref IfFromOut);

            // When the insert fails, false is returned without commit, and finally still calls
            // EndTrans.
            if (!Add(false))
            {
                return false;
            }

            // The action is logged only after a successful insert and before the commit.
            LogAction(35837, GetErrMsg(35838, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "");

            bool TempVar_1 = CommitTrans(ref IfFromOut);
            if (TempVar_1)
            {
                // The object is reloaded from the database only when the commit succeeded.
                x.RefreshByDB_();
            }

            return TempVar_1;
        }
        catch (Exception ex)
        {
            // Exceptions become a customed error message and a false result.
            SetErr("Error in RuleInsDetail.Add: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(IfFromOut);
        }
    }
    
    private string GetSysUserFld()
    {
        // Looks up the full name of the userName field of ES_v_User1. The field name is wrapped in
        // the bracket characters of the current DBMS, for example [userName] where square brackets
        // are used.
        string sql = "select FldFullName from ES_v_DataField where TabRealName='ES_v_User1' and FldRealName='{0}userName{1}'";
        sql = string.Format(sql, SqlHelper.LeftSquareBrackets(m_oDba.DBMSType), SqlHelper.RightSquareBrackets(m_oDba.DBMSType));

        IESRecordset rs = m_oDba.ExecQuery(sql);
        // No matching row gives an empty field name.
        if (rs.eof)
        {
            return "";
        }

        using (rs)
        {
            // Returns FldFullName of the first row. The using block disposes the recordset on this
            // path.
            return rs.get_fieldsText("FldFullName");
        }        

    }

    public cRuleInsDT GetOne(string id, bool getMoreInfo2Export=false)
    {
        // Clears earlier values and filters so that a previous query does not narrow this one.
        ClearValuesAndFilter();

        MainTable.SetFilter("RuleId", id);

        // Not found or failed: null is returned.
        if (!GetOne(false))
        {
            return null;
        }

        cRuleInsDT u = _GetBO(0);

        // Export mode turns the comma-separated id lists into comma-separated "DtName.Name" lists.
        // For example, ids "3,7" for fields A and B of table T give "T.A,T.B". ImportFromXml_
        // reverses this with GetRtfIdsByFullNames.
        if (getMoreInfo2Export)
        {
            //set AttNames and AttShowRtfNames, for exporting rule to file

            if(!string.IsNullOrEmpty(u.AttRtfIds) || !string.IsNullOrEmpty(u.AttShowRtfIds))
            {
                //get AttRtfNames via AttRtfIds
                ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
                // The field repository shares this repository's connection.
                rtfRepo.Connect(m_oDba);

                ESRtFields flds = null;
                if(!string.IsNullOrEmpty(u.AttRtfIds))
                {
                    flds = rtfRepo.GetFields(u.AttRtfIds);

                    foreach (var item in flds)
                    {
                        Pubfunc.f_appItemToList(string.Format("{0}.{1}", item.DtName, item.Name),
                            ref u.AttNames, ",", false);
                    }
                }


                if (!string.IsNullOrEmpty(u.AttShowRtfIds))
                {
                    //get AttShowRtfNames via AttShowRtfIds
                    flds = rtfRepo.GetFields(u.AttShowRtfIds);

                    foreach (var item in flds)
                    {
                        Pubfunc.f_appItemToList(string.Format("{0}.{1}", item.DtName, item.Name),
                            ref u.AttShowRtfNames, ",", false);
                    }
                }
            }
        }

        return u;
    }

    /// <summary>
    /// Finds a rule by its name within the given RtId. Only the first loaded row is returned.
    /// </summary>
    public cRuleInsDT GetOne(string name, string rtId)
    {
        ClearValuesAndFilter();

        MainTable.SetFilter("RuleName", name);
        MainTable.SetFilter("RtId", rtId);

        if (!GetOne(false))
        {
            return null;
        }

        return _GetBO(0);
    }

    public cRuleInsDTs GetList(string ids, bool containDisabled = false)
    {
        try
        {
            ClearValuesAndFilter();

            // ids is a comma-separated list, such as "R1,R2", turned into an IN filter on RuleId.
            MainTable.SetFilterIn("RuleId", ids, false, ',');

            // Op is a list of operation codes. Here disabled rules are excluded in the query with
            // a "not like" filter on the disabled code.
            if (!containDisabled)
            {
                //filter out rules with false status
                MainTable.SetFilter("Op", ((int)Enum_esRuleOp.eDisabled).ToString(), "not like");

            }

            // A failed load returns null, and so does an exception, after recording the error.
            if (!GetList(true, false, "", false, "", "", false, false))
            {
                return null;
            }

            // Every loaded main row becomes one rule, in the order loaded, added without a key.
            cRuleInsDTs rules = new cRuleInsDTs();
            for (int i0 = 0; i0 < MainTable.RecordNum; i0++)
            {
                rules.Add(_GetBO(i0));
            }

            return rules;
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleInsDTRepo.GetList:" + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    public cRuleInsDTs GetList(CESType_FilterRule filter)
    {
        ClearValues();

        // Starts as AND between filter groups. AssignFilter_ can change it through ref, and the
        // result decides how GetList combines the groups.
        bool ifAndBetweenGroup = true;
        AssignFilter_(filter, ref ifAndBetweenGroup);

        if (!GetList(ifAndBetweenGroup, false))
        {
            return null;
        }

        cRuleInsDTs RuleDTs = new cRuleInsDTs();

        cRuleInsDT rl = null;
        for (int i0 = 0; i0 < MainTable.RecordNum; i0++)
        {
            rl = _GetBO(i0);
            //filter out rules with false status
            if (!filter.ContainDisabled)
            {
                // Unlike the id-list overload, disabled rules are removed after loading, by
                // checking whether the disabled code is an item of the rule's Op list.
                if (Pubfunc.f_itemExists(((int)Enum_esRuleOp.eDisabled).ToString(), rl.Op))
                {
                    continue;
                }
            }
            // Rules are keyed by RuleId here.
            RuleDTs.Add(rl.RuleId, rl);
        }

        return RuleDTs;
    }

    /// <summary>
    /// Deletes the rule with this RuleId in a transaction. The detail and fill rows go with it
    /// through the cascading keys declared in Init_.
    /// </summary>
    public bool Delete(string ruleId)
    {
        bool IfFromOut = false;
        try
        {
            ClearValuesAndFilter();

            MainTable.SetFilter("RuleId", ruleId);

            BeginTrans(ref IfFromOut);

            if (!Delete(true, false))
            {
                return false;
            }

            LogAction(35839, GetErrMsg(35840, ruleId), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "");

            // The result of the commit is the result of the delete. finally calls EndTrans in
            // every case.
            return CommitTrans(ref IfFromOut);
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleQry.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(IfFromOut);
        }
    }

    /// <summary>
    /// Same flow as Add, but saves with the base Update. replaceDtName and replaceFldNames are
    /// handed to GetSpec_ so that the rule can be recompiled with renamed table or field names.
    /// </summary>
    public bool Update(ref cRuleInsDT x, CLDBCommon.IDBAccessor dba = null,
        string replaceDtName = "", string replaceFldNames = "")
    {
        bool IfFromOut = false;
        try
        {
            if (dba != null)
            {
                JoinTrans(dba);
            }

            x.ErrInfo.Reset();
            cRuleBase TempVar_0 = x;
            PrepareSave_(ref TempVar_0);
            x.SysUserFld = GetSysUserFld();

            x.RuleSpec = x.GetSpec_(m_oConnState, replaceDtName, replaceFldNames);

            if (x.ErrInfo.HasError())
            {
                SetErr(x.ErrInfo);
                return false;
            }

            SetBO(x);

            BeginTrans(ref IfFromOut);

            // When the update fails, false is returned without commit, and finally still calls
            // EndTrans.
            if (!Update(false))
            {
                return false;
            }

            LogAction(35841, GetErrMsg(35842, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "");

            bool TempVar_1 = CommitTrans(ref IfFromOut);
            if (TempVar_1)
            {
                x.RefreshByDB_();
            }

            return TempVar_1;
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleInsDetail.Update: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(IfFromOut);
        }
    }

    /// <summary>
    /// 对规则重新编译,用于规则引用的数据表或字段发生变化后(修改了字段名或类型，等)
    /// </summary>
    /// <param name="ruleIds"></param>
    /// <param name="replaceDtName"></param>
    /// <param name="replaceFldNames"></param>
    /// <returns></returns>
    internal bool RefreshSpec_(string ruleIds, string replaceDtName = "",
        string replaceFldNames = "")
    {
        // An empty id list has nothing to recompile and counts as success.
        if (string.IsNullOrEmpty(ruleIds))
        {
            return true;
        }

        try
        {
            ClearValuesAndFilter();
            string[] ids = ruleIds.Split(',');

            // The first id opens an "in" filter and the rest are appended, so "R1,R2,R3" filters
            // RuleId in R1, R2 and R3.
            MainTable.SetFilter("RuleId", ids[0], "in");

            for (int i0 = 1; i0 < ids.Length; i0++)
            {
                MainTable.AddValue2Filter("RuleId", ids[i0]);
            }
            // Only the SMS, mail, message and user rule types are recompiled.
            MainTable.SetFilter("RuleType", (int)Enum_RuleType.eRuleSms, "in");
            MainTable.AddValue2Filter("RuleType", (int)Enum_RuleType.eRuleMail);
            MainTable.AddValue2Filter("RuleType", (int)Enum_RuleType.eRuleMessage);
            MainTable.AddValue2Filter("RuleType", (int)Enum_RuleType.eRuleUser);

            if (!GetList(true, false, "", false))
            {
                return false;
            }

            cRuleInsDT x = null;
            List<cRuleInsDT> TempVar_0 = new List<cRuleInsDT>();
            // All rules are read before any update, because Update reloads the subtables through
            // SetBO and would overwrite MainTable.
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                x = _GetBO(i);
                TempVar_0.Add(x);
            }

            foreach (cRuleInsDT TempVar_1 in TempVar_0)
            {
                x = TempVar_1;
                // No accessor is passed, so each rule goes through its own Update call. The loop
                // stops at the first failure and returns false, and later rules are not updated.
                if (!Update(ref x, null, replaceDtName, replaceFldNames))
                {
                    return false;
                }
            }

            return true;

        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleUpd.RefreshSpec_: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    #region xml转换接口


    internal cRuleBase ImportFromXml_(XmlElement ruleNode, string rtId, string ruleId = "")
    {
        // RtId from the argument applies only to a new rule. When ruleId is given, x is replaced
        // by the stored rule, which keeps its own RtId, and a missing rule gives null.
        cRuleInsDT x = new cRuleInsDT();

        x.RtId = rtId;
        
        if (!string.IsNullOrEmpty(ruleId))
        {
            x = GetOne(ruleId);
            if (x == null)
            {
                return null;
            }
        }

        // XML attributes overwrite the rule's values. DistinctFromSelf is the only one read with 1
        // instead of 0 as the third argument.
        x.RuleName = Pubfunc.getNodeAttr(ruleNode, "RuleName");
        x.RuleType = (Enum_RuleType)Pubfunc.getNodeAttr(ruleNode, "RuleType", 0);
        x.FilterCond = Pubfunc.getNodeAttr(ruleNode, "FilterCond");
        x.Op = Pubfunc.getNodeAttr(ruleNode, "Op");
        x.AppOrder = Pubfunc.getNodeAttr(ruleNode, "AppOrder", 0);
        x.DbType = (DBMSTypes)Pubfunc.getNodeAttr(ruleNode, "DBType", 0);
        x.AppHide = (Pubfunc.getNodeAttr(ruleNode, "AppHide", 0) != 0);
        x.AppMenu = (Pubfunc.getNodeAttr(ruleNode, "AppMenu", 0) != 0);
        x.AppVBA = (Pubfunc.getNodeAttr(ruleNode, "AppVBA", 0) != 0);
        x.UseIsNull = (Pubfunc.getNodeAttr(ruleNode, "UseIsNull", 0) != 0);
        x.DistinctFromSelf = (Pubfunc.getNodeAttr(ruleNode, "DistinctFromSelf", 1) != 0);
        x.RuleRemark = Pubfunc.getNodeAttr(ruleNode, "RuleRemark");

        x.ExecCond = Pubfunc.getNodeAttr(ruleNode, "ExecCond");

        x.DtNameDest = Pubfunc.getNodeAttr(ruleNode, "DtNameDest");

        ESDBTableRepo dBTableRepo = new ESDBTableRepo();
        dBTableRepo.Connect(m_oDba);
        ESDBTable table = null;
        // User-table rules build their destination table. Other rules look the table up by the
        // DtNameDest name from the XML.
        if (x.RuleType == Enum_RuleType.eRuleUser)
        {
            table = x.MakeRuleUserTable();
        }
        else
        {
            table = dBTableRepo.GetOne(x.DtNameDest, true);
        }

        // A missing destination table stops the import with the table repository's error.
        if(table==null)
        {
            SetErr(dBTableRepo.ErrInfo);
            return null;
        }
        x.DtIdDest = table.Id;

        x.JoinCond = Pubfunc.getNodeAttr(ruleNode, "JoinCond");
        x.Dts = Pubfunc.getNodeAttr(ruleNode, "DTs");
        x.AttForm = (Pubfunc.getNodeAttr(ruleNode, "AttForm", 0) != 0);
        x.AttPdf = (Pubfunc.getNodeAttr(ruleNode, "AttPdf", 0) != 0);
        x.AttNames = Pubfunc.getNodeAttr(ruleNode, "AttRtfNames");
        x.AttShowRtfNames = Pubfunc.getNodeAttr(ruleNode, "AttShowRtfNames");
        x.MsgTarget = Pubfunc.getNodeAttr(ruleNode, "MsgTarget");
        x.UpdWhenExists = (Pubfunc.getNodeAttr(ruleNode, "UpdWhenExists", 0) != 0);

        ESRtFieldRepo ESRF = new ESRtFieldRepo();
        ESRF.Connect(m_oDba);
        // The attachment full names from the XML are turned back into field ids within this RtId,
        // filling AttRtfIds and AttShowRtfIds.
        ESRF.GetRtfIdsByFullNames(x.RtId, x.AttNames, ref x.AttRtfIds);
        ESRF.GetRtfIdsByFullNames(x.RtId, x.AttShowRtfNames, ref x.AttShowRtfIds);

        XmlElement mannerNode = (XmlElement)ruleNode.SelectSingleNode("Manners");
        // The Manners element is resolved against the destination table's fields, and the
        // description is rebuilt from the new fill list.
        x.SetManner.LoadFromConfigNode(mannerNode, table.Fields);
        x.MakeDesc();

        // ExistsInDB is set by _GetBO, so a rule loaded through ruleId is updated and a new one is
        // added. A failed save gives null.
        if (x.ExistsInDB)
        {
            if (!Update(ref x, null, "", ""))
            {
                return null;
            }
        }
        else
        {
            if (!Add(ref x, null))
            {
                return null;
            }
        }

        return x;
    }

    #endregion
}
