/*
 * Stores a tree of CAX writer classes in ES_CaxWriterClass and reads them through
 * ES_v_CaxWriterClass, with operations to list, fetch, save, delete and reorder classes. ReadBO
 * and WriteBO copy values between row rowNo of MainTable and an ESCaxWriterClass. Each public
 * method first calls ClearValuesAndFilter, then sets filters and then fetches or writes. Save and
 * UpdateSubOrder run inside a transaction and call the stored procedure through AdjustClassPath
 * before committing. That procedure throws on failure, so their catch blocks return false before
 * CommitTrans is reached. Delete refuses a class that still has child classes.
 */
using CLDBCommon;

/// <summary>
/// Summary description for ESCaxWriterClassRepo
/// </summary>
public class ESCaxWriterClassRepo : BOSet, IErrInfo,
    IcBOClassRepo
{
	public ESCaxWriterClassRepo()
	{
        Init_();
	}

    protected override void Init_()
    {
        SetMainTable("ES_CaxWriterClass", "ES_v_CaxWriterClass", "", "", "", "");

        AddFldInMain("ClassId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ClassName", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ClassFullName", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // SuperId is the only field given "ClassId" in that argument slot. Delete and
        // UpdateSubOrder use SuperId as the id of a class's parent.
        AddFldInMain("SuperId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "ClassId", 0, false, true, "", false, false, false);
        AddFldInMain("OrdNum", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Path", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ClassType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // SuperFullName and Level use the short form of AddFldInMain with true in the eighth
        // place. WriteBO never writes them, and GetAll sorts by Level.
        AddFldInMain("SuperFullName", ESDataTypes.NVarChar, "", "", 0, false, CESEnum_SysId.none, true, "");
        AddFldInMain("Level", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "");
        // This alternate key lets a ClassName repeat only under different parents.
        MainTable.AddAk("SuperId,ClassName");

        // ES_CAXWriter rows refer to a class through their ClassId. The foreign key is registered
        // with Enum_DelAction.setdefault and Enum_DelAction.none.
        AddSubTable("ES_CAXWriter");
        AddFldInSub("ES_CAXWriter", "ClassId", ESDataTypes.Int);
        AddFk("ES_CAXWriter", "ClassId", "ClassId", Enum_DelAction.setdefault, Enum_DelAction.none);

    }

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

    #region Private Methods

    /// <summary>
    /// Builds an ESCaxWriterClass from row rowNo of the last fetch and marks it as already in the
    /// database. ClassId_0 keeps the loaded key so WriteBO can later pass it as the original value.
    /// ClassFullName and Level are not copied.
    /// </summary>
    private ESCaxWriterClass ReadBO(int rowNo = 0)
    {
        ESCaxWriterClass bo = new ESCaxWriterClass();
        bo.ExistsInDB = true;
        bo.ClassId = MainTable.GetFldValue<int>("ClassId", rowNo);
        bo.ClassId_0 = bo.ClassId;
        bo.ClassName = MainTable.GetFldValue<string>("ClassName", rowNo);
        bo.SuperId = MainTable.GetFldValue<int>("SuperId", rowNo);
        bo.SuperFullName = MainTable.GetFldValue<string>("SuperFullName", rowNo);
        bo.OrdNum = MainTable.GetFldValue<int>("OrdNum", rowNo);
        bo.Path = MainTable.GetFldValue<string>("Path", rowNo);
        bo.ClassType = (ESClassType)MainTable.GetFldValue<int>("ClassType", rowNo);
        return bo;
    }

    private void WriteBO(ESCaxWriterClass bo, int rowNo = 0)
    {
        // The original ClassId_0 is passed along with the current ClassId; UpdateSubOrder writes
        // the same pair.
        MainTable.SetFldValue("ClassId", bo.ClassId, bo.ClassId_0, rowNo);
        MainTable.SetFldValue("ClassName", bo.ClassName, rowNo);
        MainTable.SetFldValue("ClassFullName", bo.ClassFullName, rowNo);
        MainTable.SetFldValue("SuperId", bo.SuperId, rowNo);
        MainTable.SetFldValue("OrdNum", bo.OrdNum, rowNo);
        MainTable.SetFldValue("Path", bo.Path, rowNo);
        MainTable.SetFldValue("ClassType", (int)bo.ClassType, rowNo);
    }

    #endregion

    #region IcClassRepo members

    /// <summary>
    /// 获取某种分类法，如CFL3或eCode的所有分类
    /// </summary>
    /// <returns></returns>
    public cBOClasss GetAll(ESClassType classType)
    {
        try
        {
            // Filters and values set by an earlier call are cleared so they cannot narrow this
            // query.
            ClearValuesAndFilter();
            MainTable.SetFilter("ClassType", (int)classType, "=");
            // Rows are ordered by level and then OrdNum, with each name bracketed for DBMSType2,
            // so lower levels come first and siblings follow OrdNum. A failed query returns null
            // with the error set; no matching rows gives an empty collection.
            if (!MainTable.GetList(false, "", SqlHelper.AddSquareBrackets("level,OrdNum", ',', DBMSType2)))
            {
                SetErr(MainTable.ErrInfo);
                return null;
            }

            cBOClasss cls = new cBOClasss();
            cBOClass bo;
            for (int rowNo = 0; rowNo < MainTable.RecordNum; rowNo++)
            {
                bo = ReadBO(rowNo);
                cls.Add(bo);
            }
            return cls;
        }
        catch (System.Exception ex)
        {
            SetErr("ESCaxWriterClassRepo.GetAll: " + ex.Message);
            return null;
        }
    }

    /// <summary>
    /// 根据BoClassId，获取一个fl类的详细信息
    /// </summary>
    /// <param name="classId"></param>
    /// <returns></returns>
    public cBOClass GetOne(int classId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ClassId", classId);
        // A failed query sets the error and returns null. A class that does not exist also returns
        // null but sets no error.
        if (!MainTable.GetOne())
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        if (MainTable.RecordNum == 0)
            return null;
        return ReadBO();
    }

    /// <summary>
    /// 对cx类的添加和更新
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public bool Save(cBOClass x)
    {
        ClearValuesAndFilter();
        bool mustCommit = false;
        try
        {
            BeginTrans(ref mustCommit);

            #region 设置类的Id
            // A new class gets its id from the system id generator before WriteBO, so the row is
            // written with its final key.
            if (x.IsNew())
            {
                x.ClassId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdCaxWriterClassId);
            }
            #endregion

            #region 界面跨层传来的bo必须这样保护，否则业务逻辑层连接数据库后的OK跳转就TM失败了。。。
            // The as-cast gives null for any other cBOClass. WriteBO then throws on the null, and
            // the catch makes Save return false.
            ESCaxWriterClass cx = x as ESCaxWriterClass;
            WriteBO(cx);
            #endregion

            if (cx.IsNew())
            {
                if (!Add(commit: true))
                {
                    SetErr(ErrInfo);
                    return false;
                }
            }
            else if (!Update(commit: true))
            {
                SetErr(ErrInfo);
                return false;
            }

            #region 调用存储过程，根据fathId，调整自己所属的所有松散分类关系
            // The saved class's own id is passed as the procedure's id. This runs after Add or
            // Update and before CommitTrans; if it throws, the commit is never reached.
            AdjustClassPath(x.ClassId, x.ClassType);
            #endregion

            bool ret = CommitTrans(ref mustCommit);
            if (ret)
            {
                // The caller's object is refreshed only after the commit succeeds.
                x.RefreshByDB_();
            }
            return ret;
        }
        catch (System.Exception ex)
        {
            SetErr("ESCaxWriterClassRepo.Save:" + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(mustCommit);
        }
    }

    /// <summary>
    /// 调用存储过程，根据fathId，调整自己所属的所有松散分类关系
    /// </summary>
    /// <param name="fatherId"></param>
    /// <param name="cType"></param>
    private void AdjustClassPath(int fatherId, ESClassType cType)
    {
        // The default text uses exec with bare placeholders; PostgreSQL gets parentheses and
        // Oracle uses call. The three parameters bind in order: id, the comma split character and
        // the class type.
        string sql = "exec ES_p_AdjustCaxWriterClassPath ?,?,? ";
        if (m_oDba.DBMSType == DBMSTypes.PGSQL)
        {
            sql = "exec ES_p_AdjustCaxWriterClassPath (?,?,?) ";
        }
        else if (m_oDba.DBMSType == DBMSTypes.Oracle)
        {
            sql = "call ES_p_AdjustCaxWriterClassPath (?,?,?) ";
        }
        cESParams prms = new cESParams();
        DBHelper.SetCol(ref prms, "id", fatherId, CLDBCommon.ESDataTypes.Int);
        DBHelper.SetCol(ref prms, "splitChar", ",", CLDBCommon.ESDataTypes.NVarChar, false);
        DBHelper.SetCol(ref prms, "classType", (int)cType, CLDBCommon.ESDataTypes.Int);
        // Throwing instead of returning false lets Save and UpdateSubOrder handle the failure in
        // their own catch blocks.
        if (!m_oDba.ExecSql(ref sql, prms))
            throw new System.Exception("ESCaxWriterClassRepo.AdjustClassPath: ES_p_AdjustCaxWriterClassPath failed");
    }

    /// <summary>
    /// 删除classId类
    /// </summary>
    /// <param name="classId"></param>
    /// <returns></returns>
    public bool Delete(int classId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ClassId", classId);
        // Only ClassName is fetched, for messages. A class that is already gone counts as deleted,
        // and the method returns true.
        if (!MainTable.GetOne(getFlds: "ClassName"))
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }
        if (MainTable.RecordNum == 0)
            return true;
        string className = MainTable.GetFldText("ClassName", 0);


        ClearValuesAndFilter();
        // Any row whose SuperId is this class is a child. If any exist, the delete is refused with
        // ClassHasChild before a transaction starts.
        MainTable.SetFilter("SuperId", classId);
        if (!MainTable.GetList(false))
        {
            SetErr((int)Enum_ESErrNumber.ProcDataError_DbFailed, className);
            return false;
        }
        if (MainTable.RecordNum > 0)
        {
            SetErr((int)Enum_ESErrNumber.ClassHasChild);
            return false;
        }
        bool mustCommit = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref mustCommit);
            MainTable.SetFilter("ClassId", classId);
            if (!Delete(true, true, true))
                return false;
            bool ret = CommitTrans(ref mustCommit); //必须先提交，否则日志表owner等字段无法获得主表的值
            if (ret)
            {
                LogAction((int)Enum_ESErrNumber.Doc_CaxWriterClassDeleteSucc, GetErrMsg((int)Enum_ESErrNumber.Doc_CaxWriterClassDeleteSucc, className));
            }
            return ret;
        }
        catch (System.Exception ex)
        {
            SetErr("ESCaxWriterClassRepo.Delete:" + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(mustCommit);
        }
    }


    public bool UpdateSubOrder(int superId, cBOClasss lst)
    {
        ClearValuesAndFilter();
        bool mustCommit = false;
        try
        {
            BeginTrans(ref mustCommit);


            for (int i = 0; i < lst.Count; i++)
            {
                // Row i of MainTable receives list item i: its ClassId with its original
                // ClassId_0, and its new OrdNum.
                MainTable.SetFldValue("ClassId", lst[i].ClassId, lst[i].ClassId_0, i);
                MainTable.SetFldValue("OrdNum", lst[i].OrdNum, i);
            }
            // Failure is detected through ErrNumber after Update2DB, not through a return value.
            MainTable.Update2DB(-1, "ClassId", "OrdNum");
            if (MainTable.ErrNumber != 0)
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }

            // lst[0] supplies the class type, so the list must not be empty and its items should
            // share one ClassType. The procedure then runs for the parent superId.
            AdjustClassPath(superId, lst[0].ClassType);

            return CommitTrans(ref mustCommit);
        }
        catch (System.Exception ex)
        {
            SetErr("ESCaxWriterClassRepo:UpdateSubOrder:" + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(mustCommit);
        }
    }

    #endregion
}
