/*
 * Keeps a tree of view classes in ES_ViewClass, where each row points to its parent through
 * SuperId and 0 stands for the top level. ESViewClassItem carries one row plus the Id, Name and
 * SuperId last loaded or committed, and ESViewClassRepo moves items in and out of row 0 of its
 * main table buffer with ReadItem and WriteItem. Adding, editing and reordering each run
 * ES_p_AdjustViewClassPath for the affected id before committing. GetOrCreateByFullName builds a
 * chain of classes from a comma-separated name list by combining FindByName and AddItem, and most
 * methods clear the shared buffer first so each call starts empty.
 */
using System;
using CLDBCommon;

public class ESViewClassItem
{

    private int id;
    public int Id
    {
        get { return id; }
        set { this.id = value; }
    }

    /// <summary>
    /// The Old fields hold the values last read or committed; WriteItem passes them to SetFldValue
    /// next to the current ClassId, SuperId and ClassName.
    /// </summary>
    internal int OldId;
    public string Name = "";
    internal string OldName = "";
    public int SuperId;
    internal int OldSuperId;
    public string FullName = "";
    public int OrdNum;
    public string SuperFullName = "";
    public string Path = "";

    /// <summary>
    /// Called only after a commit succeeds in AddItem and Update, so a failed save leaves the Old
    /// values at the last stored state.
    /// </summary>
    internal void AcceptChanges()
    {
        this.OldId = this.Id;
        this.OldName = this.Name;
        this.OldSuperId = this.SuperId;
    }
}
public class ESViewClass : BOList<ESViewClassItem>
{
    public void Add(ESViewClassItem item)
    {
        // Keys each item as "K" plus its Id; Id 12 becomes key K12.
        base.Add("K" + item.Id.ToString(), item, 0);
    }
}
public class ESViewClassRepo : BOSet
{
    protected override void Init_()
    {
        base.SetMainTable("ES_ViewClass", "ES_v_ViewClass", "", "", "", "");
        base.AddFldInMain("ClassId", ESDataTypes.eInt32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("ClassName", ESDataTypes.eString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("SuperId", ESDataTypes.eInt32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "ClassId", 59604, false, true, "", false, false, false);
        base.AddFldInMain("FullName", ESDataTypes.eString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("OrdNum", ESDataTypes.eInt32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("Path", ESDataTypes.eString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // SuperFullName and Level are registered with true in the eighth argument unlike the other
        // fields, and WriteItem writes neither; Level is used only in GetAll's ordering.
        base.AddFldInMain("SuperFullName", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("Level", ESDataTypes.eInt32, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("UpdTime", ESDataTypes.eDateTime, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // The alternate key pairs SuperId with ClassName, the same pair FindByName filters on and
        // CheckUnique fills in.
        base.MainTable.AddAk("SuperId,ClassName", 59616);
        // ES_ViewTable rows reference a class through ClassId; the foreign key below declares
        // setdefault as its delete action.
        base.AddSubTable("ES_ViewTable", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
        base.AddFldInSub("ES_ViewTable", "ClassId", ESDataTypes.eInt32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        base.AddFk("ES_ViewTable", "ClassId", "ClassId", BOSet.Enum_DelAction.setdefault, BOSet.Enum_DelAction.none);
    }
    /// <summary>
    /// Reads row b and sets each Old value equal to the loaded one, so the item starts out
    /// unchanged.
    /// </summary>
    private ESViewClassItem ReadItem(int b = 0)
    {
        ESViewClassItem expr_0E = new ESViewClassItem();
        expr_0E.Id = this.MainTable.GetFldValue<int>("ClassId", b, false);
        expr_0E.OldId = expr_0E.Id;
        expr_0E.SuperId = this.MainTable.GetFldValue<int>("SuperId", b, false);
        expr_0E.OldSuperId = expr_0E.SuperId;
        expr_0E.Name = this.MainTable.GetFldValue<string>("ClassName", b, false);
        expr_0E.OldName = expr_0E.Name;
        expr_0E.FullName = this.MainTable.GetFldValue<string>("FullName", b, false);
        expr_0E.OrdNum = this.MainTable.GetFldValue<int>("OrdNum", b, false);
        expr_0E.Path = this.MainTable.GetFldValue<string>("Path", b, false);
        expr_0E.SuperFullName = this.MainTable.GetFldValue<string>("SuperFullName", b, false);
        return expr_0E;
    }
    /// <summary>
    /// Always writes row 0; ClassId, SuperId and ClassName use the overload that also takes the Old
    /// value, while FullName, OrdNum and Path are written as plain values.
    /// </summary>
    private void WriteItem(ESViewClassItem b)
    {
        int expr_0B = 0;
        this.MainTable.SetFldValue("ClassId", b.Id, b.OldId, expr_0B, null, Enum_FldValueState.normal, true, false);
        this.MainTable.SetFldValue("SuperId", b.SuperId, b.OldSuperId, expr_0B, null, Enum_FldValueState.normal, true, false);
        this.MainTable.SetFldValue("ClassName", b.Name, b.OldName, expr_0B, null, Enum_FldValueState.normal, true, false);
        this.MainTable.SetFldValue("FullName", b.FullName, expr_0B, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("OrdNum", b.OrdNum, expr_0B, false, null, Enum_FldValueState.normal, true, false, true);
        this.MainTable.SetFldValue("Path", b.Path, expr_0B, false, null, Enum_FldValueState.normal, true, false, true);
    }

    public ESViewClassRepo()
    {
        this.Init_();
    }
    public bool AddItem(ref ESViewClassItem x)
    {
        bool flag = x.Id == 0;
        if (flag)
        {
            // Id 0 means no id yet: one new id is taken from the SysIdViewClass counter before the
            // transaction starts, and x keeps that id even if the insert later fails.
            x.Id = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdViewClass, 1);
        }
        base.ClearValuesAndFilter();
        this.WriteItem(x);
        bool flag2 = false;
        bool result;
        try
        {
            base.BeginTrans(ref flag2);
            flag = !base.Add(false, "", true);
            if (flag)
            {
                result = false;
            }
            else
            {
                // Runs the path procedure for the new id after the insert and before CommitTrans.
                this.AdjustPath(x.Id);
                bool flag3 = base.CommitTrans(ref flag2);
                if (flag3)
                {
                    x.AcceptChanges();
                }
                result = flag3;
            }
        }
        catch (Exception ex)
        {
            // Error 59614 carries the exception message; EndTrans in finally still runs with the
            // transaction flag.
            base.SetErr(59614, new string[]
            {
                ex.Message
            });
            result = false;
        }
        finally
        {
            base.EndTrans(flag2);
        }
        return result;
    }
    /// <summary>
    /// Calls ES_p_AdjustViewClassPath with id b and "," as split character. The statement form
    /// differs per DBMS: exec with bare placeholders by default, exec with parenthesised
    /// placeholders for PGSQL, and call for KingbaseES.
    /// </summary>
    private void AdjustPath(int b = 0)
    {
        string sql = "exec ES_p_AdjustViewClassPath ?,?";
        bool flag = this.m_oDba.DBMSType == DBMSTypes.PGSQL;
        if (flag)
        {
            sql = "exec ES_p_AdjustViewClassPath (?,?)";
        }
        else
        {
            bool flag2 = this.m_oDba.DBMSType == DBMSTypes.KingbaseES;
            if (flag2)
            {
                sql = "call ES_p_AdjustViewClassPath (?,?)";
            }
        }
        cESParams cESParams = new cESParams();
        DBHelper.SetCol(ref cESParams, "id", b, ESDataTypes.eInt32, false, null, false, -1);
        DBHelper.SetCol(ref cESParams, "splitChar", ",", ESDataTypes.eString, false, null, false, -1);
        this.m_oDba.ExecSql(ref sql, cESParams, null, false, null);
    }
    public bool Update(ref ESViewClassItem x)
    {
        base.ClearValuesAndFilter();
        this.WriteItem(x);
        bool flag = false;
        bool result;
        try
        {
            base.BeginTrans(ref flag);
            // A failed update returns false before AdjustPath or the commit run; the finally block
            // still ends the transaction.
            bool flag2 = !base.Update(false, "", false, "");
            if (flag2)
            {
                result = false;
            }
            else
            {
                this.AdjustPath(x.Id);
                bool flag3 = base.CommitTrans(ref flag);
                if (flag3)
                {
                    x.AcceptChanges();
                }
                result = flag3;
            }
        }
        catch (Exception ex)
        {
            base.SetErr(59602, new string[]
            {
                ex.Message
            });
            result = false;
        }
        finally
        {
            base.EndTrans(flag);
        }
        return result;
    }
    /// <summary>
    /// Deletes by ClassId without opening a transaction or running AdjustPath.
    /// </summary>
    public bool DeleteItem(int id)
    {
        base.ClearValuesAndFilter();
        base.MainTable.SetFilter("ClassId", id, "=", null, false);
        bool flag = !base.Delete(true, true, true);
        bool result;
        if (flag)
        {
            result = false;
        }
        else
        {
            result = true;
        }
        return result;
    }
    public ESViewClassItem GetOne(int id)
    {
        base.ClearValuesAndFilter();
        base.MainTable.SetFilter("ClassId", id, "=", null, false);
        // Two failure cases both return null: a query error copies MainTable.ErrInfo, and a query
        // that finds no row sets error 59606.
        bool flag = !base.MainTable.GetOne("", false);
        ESViewClassItem result;
        if (flag)
        {
            base.SetErr(base.MainTable.ErrInfo);
            result = null;
        }
        else
        {
            bool flag2 = base.MainTable.RecordNum == 0;
            if (flag2)
            {
                base.SetErr(59606, new string[0]);
                result = null;
            }
            else
            {
                ESViewClassItem eSViewClassItem = this.ReadItem(0);
                result = eSViewClassItem;
            }
        }
        return result;
    }
    public ESViewClass GetAll()
    {
        ESViewClass result;
        try
        {
            base.ClearValuesAndFilter();
            // Rows come back ordered by level and then OrdNum, the column names bracketed for the
            // current DBMS; an empty result gives an empty ESViewClass rather than null.
            bool flag = !base.MainTable.GetList(false, "", SqlHelper.AddSquareBrackets("level,OrdNum", ',', this.DBMSType2), false, 0, false);
            if (flag)
            {
                base.SetErr(base.MainTable.ErrInfo);
                result = null;
            }
            else
            {
                ESViewClass eSViewClass = new ESViewClass();
                ESViewClassItem item = null;
                for (int i = 0; i < base.MainTable.RecordNum; i++)
                {
                    item = this.ReadItem(i);
                    eSViewClass.Add(item);
                }
                result = eSViewClass;
            }
        }
        catch (Exception ex)
        {
            base.SetErr(59605, new string[]
            {
                ex.Message
            });
            result = null;
        }
        return result;
    }
    /// <summary>
    /// subIds lists ids in their new order. For "7,3,9" row 0 gets ClassId 7 and OrdNum 1, row 1
    /// ClassId 3 and OrdNum 2, row 2 ClassId 9 and OrdNum 3; Update2DB writes all rows and
    /// AdjustPath then runs for id.
    /// </summary>
    public bool UpdateSubOrder(int id, string subIds)
    {
        bool flag = false;
        bool result;
        try
        {
            base.ClearValuesAndFilter();
            string[] array = subIds.Split(new char[]
            {
                ','
            });
            int num = 0;
            for (int i = 0; i < array.Length; i++)
            {
                num = int.Parse(array[i]);
                // ClassId is written with num as both current and old value, while OrdNum gets the
                // 1-based position i + 1.
                base.MainTable.SetFldValue("ClassId", num, num, i, null, Enum_FldValueState.normal, true, false);
                base.MainTable.SetFldValue("OrdNum", i + 1, i, false, null, Enum_FldValueState.normal, true, false, true);
            }
            base.BeginTrans(ref flag);
            bool flag2 = !base.MainTable.Update2DB(-1, "ClassId", "OrdNum");
            if (flag2)
            {
                base.SetErr(base.MainTable.ErrInfo);
                result = false;
            }
            else
            {
                this.AdjustPath(id);
                bool flag3 = base.CommitTrans(ref flag);
                result = flag3;
            }
        }
        catch (Exception ex)
        {
            // A bad entry such as the empty one after the trailing comma in "7,3," makes int.Parse
            // throw and lands here; the catch rolls back explicitly before EndTrans.
            base.SetErr("Error in ESViewClass.UpdateSubOrder: " + ex.Message, CESEnum_ErrType.Customed, "");
            base.RollbackTrans(ref flag);
            result = false;
        }
        finally
        {
            base.EndTrans(flag);
        }
        return result;
    }
    /// <summary>
    /// Builds an item with only SuperId and Name set, so WriteItem puts Id 0 and empty FullName and
    /// Path into row 0 before MainTable.CheckUnique tests that row; false copies MainTable's error.
    /// </summary>
    public bool CheckUnique(int superId, string className)
    {
        ESViewClassItem eSViewClassItem = new ESViewClassItem();
        eSViewClassItem.SuperId = superId;
        eSViewClassItem.Name = className;
        base.ClearValuesAndFilter();
        this.WriteItem(eSViewClassItem);
        bool flag = this.MainTable.CheckUnique(0, false);
        bool result;
        if (flag)
        {
            result = true;
        }
        else
        {
            base.SetErr(this.MainTable.ErrInfo);
            result = false;
        }
        return result;
    }
    /// <summary>
    /// b is a comma-separated name chain from the root. Each name is looked up under the previous
    /// level's id, starting at 0, and created when missing. For example "A,B" finds or creates A
    /// under 0, then B under A. The method returns the last level's id, or 0 for null or empty
    /// input or when creating a level fails.
    /// </summary>
    internal int GetOrCreateByFullName(string b)
    {
        bool flag = string.IsNullOrEmpty(b);
        int result;
        if (flag)
        {
            result = 0;
        }
        else
        {
            string[] array = b.Split(new char[]
            {
                ','
            });
            ESViewClassItem o = new ESViewClassItem();
            ESViewClassItem o2 = new ESViewClassItem();
            for (int i = 0; i < array.Length; i++)
            {
                o = new ESViewClassItem();
                o.Name = array[i];
                o.SuperId = o2.Id;
                // FindByName clears the buffer before its lookup; a found row also supplies the
                // FullName that the next level builds on.
                o = this.FindByName(o.Name, o.SuperId);
                bool flag2 = o != null;
                if (flag2)
                {
                    o2 = o;
                }
                else
                {
                    o = new ESViewClassItem();
                    o.Name = array[i];
                    o.SuperId = o2.Id;
                    // A new level's FullName joins the parent's FullName and its own name with a
                    // comma: under a parent with FullName "A", name "B" gets "A,B"; at the top
                    // level it is the name alone.
                    bool flag3 = !string.IsNullOrEmpty(o2.FullName);
                    if (flag3)
                    {
                        o.FullName = o2.FullName + "," + o.Name;
                    }
                    else
                    {
                        o.FullName = o.Name;
                    }
                    bool flag4 = this.AddItem(ref o);
                    if (!flag4)
                    {
                        return 0;
                    }
                    o2 = o;
                }
            }
            // After the loop o is the deepest level, whether found or created.
            result = o.Id;
        }
        return result;
    }
    /// <summary>
    /// Filters on the ClassName and SuperId pair; the GetOne result is not checked, and only
    /// RecordNum decides between null and the read item.
    /// </summary>
    private ESViewClassItem FindByName(string b, int c)
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("ClassName", b, "=", null, false);
        this.MainTable.SetFilter("SuperId", c, "=", null, false);
        this.MainTable.GetOne("", false);
        ESViewClassItem result;
        if (this.MainTable.RecordNum == 0)
        {
            result = null;
        }
        else
        {
            result = this.ReadItem(0);
        }
        return result;
    }
}
