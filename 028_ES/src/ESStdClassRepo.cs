/*
 * Stores standard-library class entries in ES_StdClass as a tree: ClassId identifies an entry,
 * SuperId points to its parent, and StdType tells the library kinds apart. Init_ maps the columns
 * and the alternate key, and _GetBO and _SetBO copy between a main-table row and an
 * ESStdClassItem. Methods clear the shared main-table values and filters before they use them, so
 * nothing left from an earlier call leaks in. Adds, updates and reorders run in a transaction that
 * also calls a stored procedure to rebuild the path fields, and then log the action.
 * GetIdByFullName walks a comma-separated name path and creates any level that is missing.
 */
using CLDBCommon;
using System;

public class ESStdClassRepo : BOSet
{
    #region Init

    protected override void Init_()
    {
        this.SetMainTable("ES_StdClass", "ES_v_StdClass", "");
        this.AddFldInMain("ClassId", ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, true);
        // SuperId refers back to ClassId of the same table, which is what lets the entries form a
        // tree.
        this.AddFldInMain("SuperId", ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
            CESEnum_SysId.none, false, "", "ClassId", 59604);
        this.AddFldInMain("ClassName", ESDataTypes.String, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
        this.AddFldInMain("FullName", ESDataTypes.String, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false);
        this.AddFldInMain("OrdNum", ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id)); 
        this.AddFldInMain("OrdPath", ESDataTypes.String, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false);
        this.AddFldInMain("Path", ESDataTypes.String, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false);
        this.AddFldInMain("StdType", ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        // SuperFullName and Level are neither read by _GetBO nor written by _SetBO, although Level
        // is used for sorting in GetAll.
        this.AddFldInMain("SuperFullName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInMain("Level", ESDataTypes.Long, "", "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInMain("UpdTime", ESDataTypes.DateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        // Sibling names must be unique within one StdType. CheckUnique fills exactly these three
        // fields before it asks the main table to check.
        this.MainTable.AddAk("SuperId,ClassName,StdType", 0);

        // ES_FillStd rows are tied to an entry through ClassId, which links the sub table to the
        // main table.
        this.AddSubTable("ES_FillStd", "");
        this.AddFldInSub("ES_FillStd", "ClassId", ESDataTypes.Long, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        this.AddFk("ES_FillStd", "ClassId", "ClassId");
    }
    #endregion


    /// <summary>
    /// Copies row rowNo into a new item. IdOld, SuperId_0 and Name_0 start equal to the loaded
    /// values, and _SetBO later passes them as the previous values. OrdPath, SuperFullName, Level
    /// and UpdTime are not copied.
    /// </summary>
    ESStdClassItem _GetBO(int rowNo = 0)
    {
        ESStdClassItem bo = new ESStdClassItem();

        bo.Id = this.MainTable.GetFldValue<int>("ClassId", rowNo);
        bo.IdOld = bo.Id;
        bo.SuperId = this.MainTable.GetFldValue<int>("SuperId", rowNo);
        bo.SuperId_0 = bo.SuperId;
        bo.Name = this.MainTable.GetFldValue<string>("ClassName", rowNo);
        bo.Name_0 = bo.Name;
        bo.FullName = this.MainTable.GetFldValue<string>("FullName", rowNo);
        bo.OrdNum = this.MainTable.GetFldValue<int>("OrdNum", rowNo);
        bo.Path = this.MainTable.GetFldValue<string>("Path", rowNo);
        bo.StdType = (CESEnum_StdType)this.MainTable.GetFldValue<int>("StdType", rowNo);
       
        return bo;
    }

    /// <summary>
    /// Always writes row 0. The three key-related fields are written with both their current and
    /// previous value, and the rest with the current value only.
    /// </summary>
    void _SetBO(ESStdClassItem bo)
    {
        int rowNo = 0;

        this.MainTable.SetFldValue("ClassId", bo.Id, bo.IdOld, rowNo);
        this.MainTable.SetFldValue("SuperId", bo.SuperId, bo.SuperId_0, rowNo);
        this.MainTable.SetFldValue("ClassName", bo.Name, bo.Name_0, rowNo);
        this.MainTable.SetFldValue("FullName", bo.FullName, rowNo);
        this.MainTable.SetFldValue("OrdNum", bo.OrdNum, rowNo);
        this.MainTable.SetFldValue("Path", bo.Path, rowNo);
        this.MainTable.SetFldValue("StdType", (int)bo.StdType, rowNo);
    }

    public ESStdClassRepo()
    {
        Init_();
    }

    /// <summary>
    /// An Id of 0 marks an unsaved item. Both paths take the item by ref, so the caller sees the
    /// new Id and the refreshed old values.
    /// </summary>
    public bool Save(ref ESStdClassItem x)
    {
        bool ok = false;

        if (x.Id == 0)   //new
        {
            ok = AddStdClass(ref x);
        }
        else
        {
            ok = UpdateStdClass(ref x);
        }

        return ok;
    }

    bool AddStdClass(ref ESStdClassItem bo)
    {
        // The new Id is fetched before the row is written and before the transaction begins.
        bo.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdStdClass);

        this.ClearValuesAndFilter();
        _SetBO(bo);

        //保存
        bool beginTrans = false;
        try
        {
            this.BeginTrans(ref beginTrans);
            // Returning here still runs the finally block, so EndTrans is called on every exit.
            if (!this.Add(false))
            {
                return false;
            }

            //写路径信息
            DeployClassPath(bo.Id, bo.StdType);

            LogAction(59608, GetErrMsg(59608) + bo.Name);

            bool iok = CommitTrans(ref beginTrans);
            if (iok)
            {
                // Old values are refreshed only after a successful commit, so a failed save leaves
                // the item still looking unsaved or changed.
                bo.RefreshIdOld();
            }
            return iok;
        }
        catch (Exception e)
        {
            // The exception text is stored with SetErr, and the caller sees only false and must
            // read the error information.
            SetErr(59601, e.Message);
            return false;
        }
        finally
        {
            EndTrans(beginTrans);
        }
    }

    /// <summary>
    /// 调整标准库条目的路径字段：FullName OrdPath Path
    /// </summary>
    void DeployClassPath(int id = 0, CESEnum_StdType stdType = CESEnum_StdType.unknown)
    {
        // The call syntax depends on the DBMS: Oracle needs parentheses and GBase needs call. The
        // parameters bind by position as id, separator and StdType. The "," separator matches the
        // comma-joined FullName built in GetIdByFullName.
        string sql = "exec ES_p_AdjustStdClassPath ?,?,?";
        if (m_oDba.DBMSType == DBMSTypes.ORCL)
        {
            sql = "exec ES_p_AdjustStdClassPath (?,?,?)";
        }
        else if (m_oDba.DBMSType == DBMSTypes.GBase)
        {
            sql = "call ES_p_AdjustStdClassPath (?,?,?)";
        }
        // The three parameters are id, the separator "," and StdType as an int.
        cESParams cols = new cESParams();
        DBHelper.SetCol(ref cols, "id", id, ESDataTypes.Long);
        DBHelper.SetCol(ref cols, "splitChar", ",", ESDataTypes.String);
        DBHelper.SetCol(ref cols, "StdType", (int)stdType, ESDataTypes.Long);
        this.m_oDba.ExecSql(ref sql, cols);
    }

    /// <summary>
    /// Follows the same steps as AddStdClass, but updates instead of inserting and logs with a
    /// different message code.
    /// </summary>
    bool UpdateStdClass(ref ESStdClassItem bo)
    {
        this.ClearValuesAndFilter();
        _SetBO(bo);

        //保存
        bool beginTrans = false;
        try
        {
            this.BeginTrans(ref beginTrans);
            if (!this.Update(false))
            {
                return false;
            }

            //写路径信息
            DeployClassPath(bo.Id, bo.StdType);

            LogAction(59609, GetErrMsg(59609) + bo.Name);

            bool iok = CommitTrans(ref beginTrans );
            if (iok)
            {
                bo.RefreshIdOld();
            }
            return iok;
        }
        catch (Exception e)
        {
            SetErr(59602, e.Message);
            return false;
        }
        finally
        {
            EndTrans(beginTrans);
        }
    }

    public bool DeleteItem(int id)
    {
        // Only the ClassId filter is set, so only that entry is the target. No path rebuild or
        // logging happens here.
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("ClassId", id);

        if (!this.Delete(true, true, true))
        {
            return false;
        }

        return true;
    }

    public ESStdClass GetAll(CESEnum_StdType stdType = CESEnum_StdType.unknown)
    {
        try
        {
            // With stdType unknown no filter is set, and every entry of every kind is returned.
            this.ClearValuesAndFilter();

            if (stdType != CESEnum_StdType.unknown)
            {
                this.MainTable.SetFilter("StdType", (int)stdType);
            }

            // The sort columns are wrapped in the bracket form for the current DBMS and passed as
            // the order, level first and then OrdNum.
            if (!this.MainTable.GetList(false, "", SqlHelper.AddSquareBrackets("level,OrdNum", ',', this.DBMSType2)))
            {
                this.SetErr(this.MainTable.ErrInfo);
                return null;
            }

            ESStdClass bosOut = new ESStdClass();
            ESStdClassItem bo = null;
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                bo = _GetBO(i);
                bosOut.Add(bo);
            }
            return bosOut;
        }
        catch (Exception e)
        {
            // Any exception becomes error 59605 with a null result. A query failure also returns
            // null, but with the table's own error.
            SetErr(59605, e.Message);
            return null;
        }
    }

    //stdTypes 用逗号分隔的类型列表
    public ESStdClass GetAll(string stdTypes = "")
    {
        try
        {
            this.ClearValuesAndFilter();

            // A null or empty string means no filter at all.
            if (!string.IsNullOrEmpty(stdTypes))
            {
                // For "1,3" the filter becomes StdType in (1, 3): the first value opens the "in"
                // filter and each further value is added to it. A part that is not a number makes
                // int.Parse throw, which ends in error 59605 and null.
                var stds = stdTypes.Split(',');
                this.MainTable.SetFilter("StdType", int.Parse(stds[0]), "in");
                for (int i = 1; i < stds.Length; i++)
                {
                    this.MainTable.AddValue2Filter("StdType", int.Parse(stds[i]));
                }
            }
            if (!this.MainTable.GetList(false, "", SqlHelper.AddSquareBrackets("level,OrdNum", ',', this.DBMSType2)))
            {
                this.SetErr(this.MainTable.ErrInfo);
                return null;
            }

            ESStdClass bosOut = new ESStdClass();
            ESStdClassItem bo = null;
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                bo = _GetBO(i);
                bosOut.Add(bo);
            }
            return bosOut;
        }
        catch (Exception e)
        {
            SetErr(59605, e.Message);
            return null;
        }
    }


    public ESStdClassItem GetOne(int id)
    {
        // Both failure paths return null. A query error keeps the table's error, and a missing row
        // sets 59606, so callers tell them apart by the error.
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("ClassId", id);
        if (!this.MainTable.GetOne())
        {
            this.SetErr(this.MainTable.ErrInfo);
            return null;
        }

        if (this.MainTable.RecordNum == 0)
        {
            this.SetErr(59606);
            return null;
        }
        ESStdClassItem bo = _GetBO();

        return bo;
    }

    /// <summary>
    /// Update stdClass order
    /// </summary>
    /// <param name="subIds">A id list sperated by "," in sort order, which all are with same parent</param>
    /// <param name="stdType"></param>
    /// <returns></returns>
    public bool UpdateSubOrder(int id, string subIds, int stdType)
    {
        // For subIds "7,3,9", row 0 gets ClassId 7 with OrdNum 1, row 1 gets 3 with 2, and row 2
        // gets 9 with 3. The ClassId is passed as both its current and previous value.
        bool beginTrans = false;
        try
        {
            this.ClearValuesAndFilter();
            // Parsing happens before the transaction starts, so a bad id throws while beginTrans
            // is still false.
            string[] ids = subIds.Split(',');
            int idInt = 0;
            for (int i = 0; i < ids.Length; i++)
            {
                idInt = int.Parse(ids[i]);
                MainTable.SetFldValue("ClassId", idInt, idInt, i);
                MainTable.SetFldValue("OrdNum", i + 1, i);
            }


            this.BeginTrans(ref beginTrans);
            // Update2DB is given the ClassId column and the OrdNum column for the rows filled
            // above.
            if (!this.MainTable.Update2DB(-1, "ClassId", "OrdNum"))
            {
                this.SetErr(this.MainTable.ErrInfo);
                return false;
            }

            //写路径信息
            DeployClassPath(id, (CESEnum_StdType)stdType);

            LogAction(59612, GetErrMsg(59612, subIds));


            return CommitTrans(ref beginTrans);
        }
        catch (Exception e)
        {
            this.SetErr("Error in ESStdClass.UpdateSubOrder: " + e.Message, CESEnum_ErrType.Customed);
            // This path rolls back explicitly before EndTrans runs.
            this.RollbackTrans(ref beginTrans);
            return false;
        }
        finally
        {
            this.EndTrans(beginTrans);
        }
    }

    public bool CheckUnique(int superId, int stdType, string className)
    {
        // Only SuperId, StdType and Name are set. The Id keeps the value of a new item, and row 0
        // is then checked against the alternate key.
        ESStdClassItem bo = new ESStdClassItem();
        bo.SuperId = superId;
        bo.StdType = (CESEnum_StdType)stdType;
        bo.Name = className;


        this.ClearValuesAndFilter();
        _SetBO(bo);
        bool ok = this.MainTable.CheckUnique(0, false);
        if (!ok)
        {
            this.SetErr(this.MainTable.ErrInfo);
        }
        return ok;
    }

    //使用该类以纯Repo形式返回ID的方法很少，但唯此特别，因为目前不确定是否会加第二个这样的方法，
    //所以先不专门写entity类，直接在repo类中定义方法
    internal int GetIdByFullName(string path, CESEnum_StdType stdType)
    {
        // A null or empty path returns 0 without touching the database.
        if (string.IsNullOrEmpty(path)) return 0;

        string[] arr = path.Split(',');

        ESStdClassItem aStdClass = new ESStdClassItem(), lastStdClass = new ESStdClassItem();
        // For "A,B", A is looked up under the SuperId taken from a new item, and B is looked up
        // under A's Id. The method returns B's Id.
        for (int i = 0; i < arr.Length; i++)
        {
            aStdClass = new ESStdClassItem();
            aStdClass.Name = arr[i];
            aStdClass.SuperId = lastStdClass.Id;
            aStdClass.StdType = stdType;
            aStdClass = GetStdClassByParam(aStdClass.Name, aStdClass.SuperId, aStdClass.StdType);
            if (aStdClass != null)
            {
                lastStdClass = aStdClass;
            }
            else
            {
                // A missing level is created with FullName built from the parent's FullName plus
                // "," and its own name, for example "A,B". Each creation runs AddStdClass in its
                // own transaction.
                aStdClass = new ESStdClassItem();

                aStdClass.Name = arr[i];
                aStdClass.SuperId = lastStdClass.Id;
                aStdClass.StdType = stdType;
                if (!string.IsNullOrEmpty(lastStdClass.FullName))
                {
                    aStdClass.FullName = lastStdClass.FullName + "," + aStdClass.Name;
                }
                else
                {
                    aStdClass.FullName = aStdClass.Name;
                }
                // The result of AddStdClass is not checked, and the item's Id is already set from
                // GetSysId before the insert.
                AddStdClass(ref aStdClass);

                lastStdClass = aStdClass;
            }
        }

        return aStdClass.Id;
    }

    ESStdClassItem GetStdClassByParam(string stdClassName, int superId, CESEnum_StdType stdType)
    {
        this.ClearValuesAndFilter();

        this.MainTable.SetFilter("ClassName", stdClassName);
        this.MainTable.SetFilter("SuperId", superId);
        this.MainTable.SetFilter("StdType", stdType);

        // The return value of GetOne is not checked, so a failed query also ends with a null
        // result here.
        this.MainTable.GetOne();

        if (this.MainTable.RecordNum == 0)
        {
            return null;
        }
        ESStdClassItem bo = _GetBO();
        return bo;
    }
}
