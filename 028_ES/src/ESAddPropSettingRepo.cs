/*
 * Maps additional property definitions, which are rows of ES_DataField read through the view
 * ES_v_DataField, together with their user or department settings, to ESAddPropSetting objects.
 * Init_ declares the main table, two one-to-one setting sub tables linked by FldId, and a
 * read-only reference view. GetAll filters by the owning view and turns each loaded row into an
 * object through GetObj_ and GetAttrSubTable_. Save writes one object into row 0 through
 * SetMainTable_, then adds or updates it in a transaction, and changes the real column type when
 * InnerType has changed. Delete removes definitions and nulls their columns in ES_UserAddProp or
 * ES_DeptAddProp, and the isUser flag picks the user or department tables throughout.
 */
using System;
using System.Linq;
using CLDBCommon;

public class ESAddPropSettingRepo : BOSet
{
    /// <summary>
    /// Runs Init_ at construction, so the table layout exists before any GetAll, Save or Delete
    /// call reads or writes a field by name.
    /// </summary>
    public ESAddPropSettingRepo()
    {
        Init_();
    }

    protected override void Init_()
    {
        SetMainTable("ES_DataField", "ES_v_DataField");
        // FldId is the only main-table field with true as its sixth argument, the same flag the
        // FldId fields of both sub tables carry.
        AddFldInMain("FldId", ESDataTypes.sInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("DataType", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("DtId", ESDataTypes.sInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("FldName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("FldNo", ESDataTypes.sInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("BaseType", ESDataTypes.sInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("InnerType", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("IsIdentity", ESDataTypes.sInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("NotNull", ESDataTypes.sInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("RealName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("IfPk", ESDataTypes.sInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("IdxId", ESDataTypes.sInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("PicType", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 8, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("L", ESDataTypes.sInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("Expr", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        AddFldInMain("UpdTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);

        // DtName, D and TabRealName differ from the columns above in having an empty display name
        // and true as their eighth argument. GetObj_ reads DtName and D, GetAll filters on
        // TabRealName, and SetMainTable_ never writes any of the three.
        AddFldInMain("DtName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true);
        AddFldInMain("D", ESDataTypes.sInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true);
        AddFldInMain("TabRealName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true);

        // Declares DtId plus FldName as an alternate key, so the pair, rather than the name alone,
        // identifies a field.
        MainTable.AddAk("DtId,FldName");

        // The user settings sub table is one-to-one with the main row and is saved by add or
        // update. Its FldId is linked to the main FldId below with cascade as the first delete
        // action.
        AddSubTable("ES_UserAddPropSetting", "ES_v_UserAddPropSetting", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2One, "", "");
        AddFldInSub("ES_UserAddPropSetting", "FldId", ESDataTypes.sInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "");
        AddFldInSub("ES_UserAddPropSetting", "DefaultVal", ESDataTypes.String, "", "", 200, false, CESEnum_SysId.none, false, "", true, "");
        AddFldInSub("ES_UserAddPropSetting", "StdId", ESDataTypes.sInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        AddFldInSub("ES_UserAddPropSetting", "StdName", ESDataTypes.String, "", "", 100, false, CESEnum_SysId.none, true, "", true, "");
        AddFldInSub("ES_UserAddPropSetting", "PersonalCanUpd", ESDataTypes.sInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        AddFldInSub("ES_UserAddPropSetting", "ShowInList", ESDataTypes.sInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        AddFldInSub("ES_UserAddPropSetting", "UpdTime", ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "");
        AddFk("ES_UserAddPropSetting", "FldId", "FldId", Enum_DelAction.cascade, Enum_DelAction.none);

        // Mirrors the user sub table without PersonalCanUpd and ShowInList, which is why
        // GetAttrSubTable_ and SetMainTable_ skip those two fields when isUser is false.
        AddSubTable("ES_DeptAddPropSetting", "ES_v_DeptAddPropSetting", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2One, "", "");
        AddFldInSub("ES_DeptAddPropSetting", "FldId", ESDataTypes.sInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "");
        AddFldInSub("ES_DeptAddPropSetting", "DefaultVal", ESDataTypes.String, "", "", 200, false, CESEnum_SysId.none, false, "", true, "");
        AddFldInSub("ES_DeptAddPropSetting", "StdId", ESDataTypes.sInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        AddFldInSub("ES_DeptAddPropSetting", "StdName", ESDataTypes.String, "", "", 100, false, CESEnum_SysId.none, true, "", true, "");
        AddFldInSub("ES_DeptAddPropSetting", "UpdTime", ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "");
        AddFk("ES_DeptAddPropSetting", "FldId", "FldId", Enum_DelAction.cascade, Enum_DelAction.none);

        // Uses save action none and a one-to-many relation, so this view is only read, and one
        // field may have many reference rows.
        AddSubTable("ES_v_DataFieldRef", "", GetDisplayName(Enum_DispName.ES_DataRef),
            "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_v_DataFieldRef", "ObjId",
            ESDataTypes.sInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        AddFldInSub("ES_v_DataFieldRef", "RefType",
            ESDataTypes.sInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        AddFldInSub("ES_v_DataFieldRef", "RefId",
            ESDataTypes.sInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        AddFldInSub("ES_v_DataFieldRef", "RefName",
            ESDataTypes.sInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        AddFldInSub("ES_v_DataFieldRef", "RtId",
            ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "");
        AddFldInSub("ES_v_DataFieldRef", "RtName",
            ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "");

        // Ties the reference view's ObjId to the main FldId through a restricting foreign key.
        AddRestrictFk("ES_v_DataFieldRef", 10103, "FldId", "ObjId");
    }

    /// <summary>
    /// Builds an object from loaded main row idx. The bGetAttrGrp flag is passed on as the
    /// user/department choice for the sub table lookup, so true reads the user settings.
    /// </summary>
    private ESAddPropSetting GetObj_(int idx = 0, bool bGetAttrGrp = true)
    {
        ESAddPropSetting t = new ESAddPropSetting();
        // The object came from the database, so Save will update it rather than add it unless its
        // Id is 0.
        t.ExistsInDB = true;
        t.Id = MainTable.GetFldValue<int>("FldId", idx, false);
        // Id_0, Name_0 and InnerType_0 keep the loaded values. SetMainTable_ passes Id_0 and
        // Name_0 as the old values of FldId and FldName, and Save compares InnerType against
        // InnerType_0.
        t.Id_0 = t.Id;
        t.DataType = MainTable.GetFldValue<string>("DataType", idx, false);
        t.DtId = MainTable.GetFldValue<int>("DtId", idx, false);
        t.Name = MainTable.GetFldValue<string>("FldName", idx, false);
        t.Name_0 = t.Name;
        t.No = MainTable.GetFldValue<int>("FldNo", idx, false);
        t.BaseType = (CESEnum_BaseType)MainTable.GetFldValue<int>("BaseType", idx, false);
        t.InnerType = MainTable.GetFldValue<string>("InnerType", idx, false);
        t.InnerType_0 = t.InnerType;
        // IsIdentity, NotNull and IfPk are stored as ints, and only the value 1 reads as true.
        t.IsIdentity = MainTable.GetFldValue<int>("IsIdentity", idx, false) == 1;
        t.NotNull = MainTable.GetFldValue<int>("NotNull", idx, false) == 1;
        t.RealName = MainTable.GetFldValue<string>("RealName", idx, false);
        t.IsPk = MainTable.GetFldValue<int>("IfPk", idx, false) == 1;
        t.PicType = MainTable.GetFldValue<string>("PicType", idx, false);
        t.L = MainTable.GetFldValue<int>("L", idx, false);
        t.Expr = MainTable.GetFldValue<string>("Expr", idx, false);
        t.D = MainTable.GetFldValue<int>("D", idx, false);
        t.DtName = MainTable.GetFldValue<string>("DtName", idx, false);

        //get sub tables info
        GetAttrSubTable_(ref t, idx, bGetAttrGrp);
        return t;
    }

    /// <summary>
    /// Fills the setting fields from the sub table row that belongs to main row idx. If no row is
    /// found, DefaultVal, StdId and the rest keep the object's defaults.
    /// </summary>
    private void GetAttrSubTable_(ref ESAddPropSetting t, int idx, bool bIsUser = true)
    {
        string subTabName = bIsUser ? "ES_UserAddPropSetting" : "ES_DeptAddPropSetting";

        // Returns the matching sub table row indexes as comma-separated text, and an empty string
        // when there is none.
        string rows = LocateInSubTable(subTabName, idx);
        if (rows == "") //not found in sub table, maybe not bound with this type yet
        {
            return;
        }
        // Only the first index is used; for example "3,7" gives row 3.
        int row = int.Parse(rows.Split(',')[0]);
        BOTable bt = SubTable(subTabName);
        t.DefaultVal = bt.GetFldValue<string>("DefaultVal", row, false);
        t.StdId = bt.GetFldValue<int>("StdId", row, false);
        t.StdName = bt.GetFldValue<string>("StdName", row, false);
        // The department settings table has no PersonalCanUpd or ShowInList column, so reading
        // them there is skipped.
        if (bIsUser) //部门属性设置表中不包含字段 PersonalCanUpd 和 ShowInList
        {
            t.PersonalCanUpd = bt.GetFldValue<int>("PersonalCanUpd", row, false) == 1;
        }
        if (bIsUser)
        {
            t.ShowInList = bt.GetFldValue<int>("ShowInList", row, false) == 1;
        }
    }

    /// <summary>
    /// 把对象赋值到当前已选中的位置此方法已被copyFromBO取代
    /// </summary>
    protected override void GetBO_()
    {
    }

    /// <summary>
    /// Writes the object into row 0 of the main table and of one setting sub table, chosen by
    /// bIsUser. Save calls it before it adds or updates.
    /// </summary>
    private void SetMainTable_(ESAddPropSetting t, bool bIsUser = true)
    {
        //使用已加载的行设置值
        ClearValues();
        int row = 0;
        // FldId and FldName are set with their old values as well as their new ones, while the
        // other fields only take a new value.
        MainTable.SetFldValue("FldId", t.Id, t.Id_0, row);
        MainTable.SetFldValue("DataType", t.DataType, row, false);
        MainTable.SetFldValue("DtId", t.DtId, row, false);
        MainTable.SetFldValue("FldName", t.Name, t.Name_0, row);
        MainTable.SetFldValue("FldNo", t.No, row, false);
        MainTable.SetFldValue("BaseType", t.BaseType, row, false);
        MainTable.SetFldValue("InnerType", t.InnerType, row, false);
        MainTable.SetFldValue("IsIdentity", t.IsIdentity, row, false);
        MainTable.SetFldValue("NotNull", t.NotNull, row, false);
        MainTable.SetFldValue("RealName", t.RealName, row, false);
        MainTable.SetFldValue("IfPk", t.IsPk, row, false);
        MainTable.SetFldValue("PicType", t.PicType, row, false);
        MainTable.SetFldValue("L", t.L, row, false);
        MainTable.SetFldValue("Expr", t.Expr, row, false);

        BOTable bt;
        if (bIsUser)
        {
            bt  = SubTable("ES_UserAddPropSetting");
            bt.SetFldValue("PersonalCanUpd", t.PersonalCanUpd, row, false);
            bt.SetFldValue("ShowInList", t.ShowInList, row, false);
        }
        else
        {
            bt = SubTable("ES_DeptAddPropSetting");
        }
        // The sub row gets the same FldId as the main row, which is the link column declared by
        // AddFk in Init_. StdName is not written.
        bt.SetFldValue("FldId", t.Id, t.Id_0, row);
        bt.SetFldValue("DefaultVal", t.DefaultVal, row, false);
        bt.SetFldValue("StdId", t.StdId, row, false);
    }
    protected override void SetBO_()
    {
    }

    /// <summary>
    /// 
    /// </summary>
    /// <param name="fldIds"></param>
    /// <returns></returns>
    public bool Delete(string fldIds, string realNames, bool isUser = true)
    {
        // Deletes the definitions listed in fldIds. It then sets the columns named in realNames to
        // null in the user or department value table, all inside one transaction.
        bool bTransOn = false;
        try
        {
            BeginTrans(ref bTransOn);
            //1.删除主表
            MainTable.ClearFilter();
            if (!string.IsNullOrEmpty(fldIds))
            {
                string[] ids = fldIds.Split(',');
                // Builds an "in" filter from the id list: "5,8" becomes FldId in (5, 8). A
                // non-numeric id throws, which the catch turns into false with the error recorded.
                MainTable.SetFilter("FldId", int.Parse(ids[0]), "in", null, false);
                for (int i = 1; i < ids.Length; i++)
                {
                    MainTable.AddValue2Filter("FldId", int.Parse(ids[i]));
                }
                // An empty fldIds skips the main delete but still clears the columns in realNames.
                if (!Delete(true, true, true))
                {
                    return false;
                }
            }
            // 2.清空附加属性实际表中对应列的值
            if (!string.IsNullOrEmpty(realNames))
            {
                string tabName = isUser ? "ES_UserAddProp" : "ES_DeptAddProp";
                // A separate BOTable on the value table joins the current transaction, so the
                // column changes and the null updates roll back with the delete.
                BOTable bt = new BOTable();
                bt.Connect(m_oConnState);
                bt.SetTableName(tabName);
                bt.JoinTrans(m_oDba);

                string name = "";
                foreach (string realName in realNames.Split(','))
                {
                    name = realName;
                    // Strips the brackets from each real name before it is used as a column name.
                    name = SqlHelper.RemoveBrackets(name, dba.DBMSType);
                    // Changes each listed column to nvarchar(50) before it is filled with null.
                    DBHelper.ModifyFldType(m_oDba, tabName, name, name, "nvarchar(50)");
                    bt.AddField(name, ESDataTypes.String);
                    // Row 0 of the helper table gets each listed column flagged as null, and
                    // Update2DB then applies those nulls.
                    bt.SetFldValue(name, null, 0, false, null, Enum_FldValueState.isNull);
                }
                if (!bt.Update2DB(-1, "", realNames))
                {
                    return false;
                }
                if (!m_oDba.CommitTrans())
                {
                    return false;
                }
            }
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in ESAddPropSetting.Delete: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            // Runs on every path, including the early returns of false and the catch.
            EndTrans(bTransOn);
        }
    }

    /// <summary>
    /// 
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public bool Save(ref ESAddPropSetting x, IDBAccessor dba = null, bool isUser = true)
    {
        // Saves one definition and its setting row. When dba is given, the work joins that
        // caller's transaction.
        bool bTransOn = false;
        try
        {
            if (dba != null)
            {
                JoinTrans(dba);
            }
            // Adds when the object was not loaded from the database or has Id 0. For example, a
            // new object with Id 0 gets a system id and is added, one loaded with Id 7 is updated,
            // and one not loaded but with Id 12 is added as 12.
            bool isAdd = !x.ExistsInDB || x.Id == 0;
            if (isAdd && x.Id == 0)
            {
                x.Id = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdFldId);
            }
            // The values are placed before the transaction starts, and Add or Update then persist
            // row 0.
            SetMainTable_(x, isUser);
            BeginTrans(ref bTransOn);
            if (isAdd)
            {
                if (!Add())
                {
                    return false;
                }
            }
            else
            {
                if (!Update())
                {
                    return false;
                }
            }

            //内部类型变化时修改实际表的列类型
            if (x.InnerType != x.InnerType_0)
            {
                // Drops the first and last character of RealName, so "[Col5]" gives "Col5".
                // RealName must therefore be at least two characters long.
                string name = x.RealName.Substring(1, x.RealName.Length - 2);
                //必须使用当前事务
                DBHelper.ModifyFldType(m_oDba, isUser ? "ES_UserAddProp" : "ES_DeptAddProp", name, name, x.InnerType, x.NotNull);
            }

            if (!CommitTrans(ref bTransOn))
            {
                return false;
            }
            // Runs only after a successful commit, so a failed save leaves the object's stored old
            // values unchanged.
            x.RefreshByDB_(); //新增完成后为旧信息赋值
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in ESAddPropSetting.Save: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTransOn);
        }
    }

    /// <summary>
    /// 
    /// </summary>
    /// <param name="dtId"></param>
    /// <param name="isUser"></param>
    /// <returns></returns>
    public ESAddPropSettings GetAll(ref int dtId, bool isUser = true)
    {
        // Loads every definition whose TabRealName is the user or the department view, sorted by
        // FldNo. It returns null on failure, with the error recorded.
        try
        {
            ESAddPropSettings t = new ESAddPropSettings();
            // Clears values and filters left from earlier calls, so only this filter applies.
            ClearValuesAndFilter();
            MainTable.SetFilter("TabRealName", isUser ? "ES_v_User1" : "ES_v_dept");
            if (!GetList(true, false, "FldNo", false, "", "", false, false))
            {
                return null;
            }

            ESAddPropSetting tItem; // item from result set
            int i;
            for (i = 0; i < MainTable.RecordNum; i++)
            {
                // isUser also selects which setting sub table GetObj_ reads.
                tItem = GetObj_(i, isUser);
                tItem.BelongType = (int)(isUser ? CESEnum_BelongType.User : CESEnum_BelongType.Dept);
                // Each item is added under both its name and its Id.
                t.Add(tItem.Name, tItem, tItem.Id);
                // dtId ends as the DtId of the last row read. When no row matches, the caller's
                // value is left as it was.
                dtId = tItem.DtId;
            }
            return t;
        }
        catch (Exception e)
        {
            SetErr("Error in ESAddPropSettings.GetAll: " + e.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }
}
