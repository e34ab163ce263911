/*
 * Writes document-management log entries and reads them back for display. Save stores one ES_DMLOG
 * row, numbered ES_DMLOG_DETAIL rows and one unified log item per detail, all between BeginTrans
 * and CommitTrans, after filling user and machine fields from the login info and session record.
 * GetAll builds a query joining main and detail rows, filters it by repository, folder subtree or
 * document, sorts by a checked column and returns one page. Connect must run before either, since
 * both use the connection state and database access it sets up.
 */
using System;
using System.Linq;
using CLDBCommon;

//----------------------------------------------------------------
//DMLog
//----------------------------------------------------------------
public class ESDmLogRepo : BOSet
{
    //----------------------------------------------------------------
    public void Connect(CESTypeConnState st)
    {
        base.Connect(st, "", "");
        _ssRep.Connect(st);
        // The unified log repository is not connected on its own here; it is handed this object
        // through JoinTrans, and Save_LogHistory_ uses it afterwards.
        _logRep.JoinTrans(this);
    }
    ESSessionRepo _ssRep = new ESSessionRepo();
    ESLogRepo _logRep = new ESLogRepo();
    /// <summary>
    /// The parameterless constructor only defines the tables, so Connect must still be called
    /// before Save or GetAll.
    /// </summary>
    public ESDmLogRepo() { Init_(); }
    public ESDmLogRepo(CESTypeConnState c) { Init_(); Connect(c); }
    protected override void Init_()
    {
        // The main table is keyed by LOG_ID alone, while the detail table below is keyed by LOG_ID
        // plus LOG_NO, so each detail row is identified by its position within one log.
        SetMainTable("ES_DMLOG", "", "", "", "", "");
        {
            //对应的字段 
            AddFldInMain("LOG_ID", ESDataTypes.String, "", "", 20, isPk: true);
            AddFldInMain("SES_ID", ESDataTypes.String, "", "", 20);
            AddFldInMain("LOG_DESC", ESDataTypes.String, "", "", 500);
            AddFldInMain("USER_ID", ESDataTypes.Int32, "", "", 0);
            AddFldInMain("USER_NAME", ESDataTypes.String, "", "", 50);
            AddFldInMain("USER_LOGIN", ESDataTypes.String, "", "", 50);
            AddFldInMain("OP_TIME", ESDataTypes.Date, "", "", 0);
            AddFldInMain("COMPUTER", ESDataTypes.String, "", "", 50);
            AddFldInMain("IP", ESDataTypes.String, "", "", 100);
            AddFldInMain("APP_NO", ESDataTypes.Int32, "", "", 0);
            AddFldInMain("FUNC_NAME", ESDataTypes.String, "", "", 50);
        }
        AddSubTable("ES_DMLOG_DETAIL");
        {
            //对应的字段 
            AddFldInSub("ES_DMLOG_DETAIL", "LOG_ID", ESDataTypes.String, "", "", 20, isPk: true);
            AddFldInSub("ES_DMLOG_DETAIL", "LOG_NO", ESDataTypes.Int32, "", "", 0, isPk: true);
            AddFldInSub("ES_DMLOG_DETAIL", "OBJECT_ID", ESDataTypes.Int32, "", "", 0);
            AddFldInSub("ES_DMLOG_DETAIL", "OBJECT_TYPE", ESDataTypes.Int32, "", "", 0);
            AddFldInSub("ES_DMLOG_DETAIL", "OP_TYPE", ESDataTypes.Int32, "", "", 0);
            AddFldInSub("ES_DMLOG_DETAIL", "OP_SPEC", ESDataTypes.String, "", "", 256);
            AddFldInSub("ES_DMLOG_DETAIL", "REPOSITORY_ID", ESDataTypes.Int32, "", "", 0);
            AddFldInSub("ES_DMLOG_DETAIL", "PATH_ID", ESDataTypes.String, "", "", 500);
            AddFldInSub("ES_DMLOG_DETAIL", "CONTENT", ESDataTypes.String, "", "", 3000);
            AddFldInSub("ES_DMLOG_DETAIL", "DOC_REVISION", ESDataTypes.Int32, "", "", 0);
        }
    }

    //----------------------------------------------------------------
    protected override void GetBO_()
    {
        // The generic load and save hooks are not supported for this class; logs are written
        // through Save and read through GetAll.
        throw new NotSupportedException();
    }

    //----------------------------------------------------------------
    protected override void SetBO_()
    {
        throw new NotSupportedException();
    }

    //----------------------------------------------------------------
    void SetBOValues_(ESDmLog x, int idx = 0)
    {
        MainTable.SetFldValue("LOG_ID", x.LogId, idx);
        MainTable.SetFldValue("SES_ID", x.SesId, idx);
        MainTable.SetFldValue("LOG_DESC", x.Desc, idx);
        MainTable.SetFldValue("USER_ID", x.UserId, idx);
        MainTable.SetFldValue("USER_NAME", x.UserName, idx);
        MainTable.SetFldValue("USER_LOGIN", x.UserLogin, idx);
        MainTable.SetFldValue("OP_TIME", x.OpTime, idx);
        MainTable.SetFldValue("COMPUTER", x.Computer, idx);
        MainTable.SetFldValue("IP", x.Ip, idx);
        MainTable.SetFldValue("APP_NO", x.AppNo, idx);
        MainTable.SetFldValue("FUNC_NAME", x.FuncName, idx);
    }

    //----------------------------------------------------------------
    ESDmLog GetBOValues_(int idx = 0)
    {
        // Rows read back are flagged as already stored, so a later Save keeps their LogId instead
        // of drawing a new one.
        ESDmLog x = new ESDmLog();
        x.ExistsInDB = true;
        x.LogId = MainTable.GetFldValue<string>("LOG_ID", idx);
        x.SesId = MainTable.GetFldValue<string>("SES_ID", idx);
        x.Desc = MainTable.GetFldValue<string>("LOG_DESC", idx);
        x.UserId = MainTable.GetFldValue<int>("USER_ID", idx);
        x.UserName = MainTable.GetFldValue<string>("USER_NAME", idx);
        x.UserLogin = MainTable.GetFldValue<string>("USER_LOGIN", idx);
        x.OpTime = MainTable.GetFldValue<DateTime>("OP_TIME", idx);
        x.Computer = MainTable.GetFldValue<string>("COMPUTER", idx);
        x.Ip = MainTable.GetFldValue<string>("IP", idx);
        x.AppNo = MainTable.GetFldValue<int>("APP_NO", idx);
        x.FuncName = MainTable.GetFldValue<string>("FUNC_NAME", idx);
        return x;
    }

    //----------------------------------------------------------------
    void SetBOValues_(ESDmLogDetail x, int idx = 0)
    {
        BOTable bt = this.SubTable("ES_DMLOG_DETAIL");
        bt.SetFldValue("LOG_ID", x.LogId, idx);
        bt.SetFldValue("LOG_NO", x.LogNo, idx);
        bt.SetFldValue("OBJECT_ID", x.ObjectId, idx);
        bt.SetFldValue("OBJECT_TYPE", x.ObjectType, idx);
        bt.SetFldValue("OP_TYPE", x.OpType, idx);
        bt.SetFldValue("OP_SPEC", x.OpSpec, idx);
        bt.SetFldValue("REPOSITORY_ID", x.RepositoryId, idx);
        bt.SetFldValue("PATH_ID", x.PathId, idx);
        bt.SetFldValue("CONTENT", x.Content, idx);
        bt.SetFldValue("DOC_REVISION", x.DocRevision, idx);
    }

    //----------------------------------------------------------------
    ESDmLogDetail GetDetailValues_(int idx = 0)
    {
        BOTable bt = this.SubTable("ES_DMLOG_DETAIL");
        ESDmLogDetail x = new ESDmLogDetail();
        x.ExistsInDB = true;
        x.LogId = bt.GetFldValue<string>("LOG_ID", idx);
        x.LogNo = bt.GetFldValue<int>("LOG_NO", idx);
        x.ObjectId = bt.GetFldValue<int>("OBJECT_ID", idx);
        // Stored integers are cast straight to the enum types, so a value with no matching member
        // comes through as that raw number.
        x.ObjectType = (CESENUM_DMLOG_OBJTYPE)bt.GetFldValue<int>("OBJECT_TYPE", idx);
        x.OpType = (CESENUM_DMLOG_OPTYPE)bt.GetFldValue<int>("OP_TYPE", idx);
        x.OpSpec = bt.GetFldValue<string>("OP_SPEC", idx);
        x.RepositoryId = bt.GetFldValue<int>("REPOSITORY_ID", idx);
        x.PathId = bt.GetFldValue<string>("PATH_ID", idx);
        x.Content = bt.GetFldValue<string>("CONTENT", idx);
        x.DocRevision = bt.GetFldValue<int>("DOC_REVISION", idx);
        return x;
    }

    //----------------------------------------------------------------
    internal bool AddLogHistory_(string sesId, string funcName, int objectId, CESENUM_DMLOG_OBJTYPE objectType,
        CESENUM_DMLOG_OPTYPE opType, string opSpec, int repositoryId, string pathId, string content, int docRevision)
    {
        ClearErr();
        ClearValuesAndFilter();

        //创建日志
        ESDmLog x = new ESDmLog(sesId, funcName, objectId, objectType, opType, opSpec, repositoryId, pathId, content, docRevision);
        if (!Save(x)) return false;

        return true;
    }
    //----------------------------------------------------------------
    // 保存日志
    //----------------------------------------------------------------
    public bool Save(ESDmLog x)
    {
        bool bOuterTrans = false;
      	try
		{
            ClearErr();
            ClearValuesAndFilter();
            // bOuterTrans records whether a transaction was already open, and the same flag goes
            // to CommitTrans, RollbackTrans and EndTrans.
            BeginTrans(ref bOuterTrans);

            //--------------------------------------------
            //新增或更新主表
            if (!Save_MainTable_(x)) return false;

            //新增或更新子表
            if (!Save_SubTable_(x.LogId,x.DetailList)) return false;

            //保存历史日志到统一日志
            if (!Save_LogHistory_(x)) return false;
            //--------------------------------------------

            bool isOwnTrans = CommitTrans(ref bOuterTrans);
            if (!isOwnTrans) return false;

            // This runs only after CommitTrans reports true, so a save that stops earlier does not
            // reach it.
            x.InitializeState();
            return true;
        }
        catch (Exception ex)
        {
            // Any exception is turned into an error message and a rollback, so Save reports
            // failure by returning false rather than throwing.
            SetErr("Error in ESDmLogRepo.Save: " + ex.Message);
            RollbackTrans(ref bOuterTrans);
            return false;
        }
        finally
        {
            EndTrans(bOuterTrans);
        }
    }

    //----------------------------------------------------------------
    // 保存日志主表
    //----------------------------------------------------------------
    bool Save_MainTable_(ESDmLog x)
    {
        // Session, user, app and time values from the caller are always replaced by the current
        // login info and the local clock.
        x.SesId = st.loginInfo.sesId;
        x.UserId = st.loginInfo.userId;
        x.UserName = st.loginInfo.userName;
        x.AppNo = st.loginInfo.appNo;
        x.OpTime = DateTime.Now;
        CESType_Session ss= GetSession_(x.SesId);
        // A session that cannot be found stops the save, with the session repository's error
        // already copied by GetSession_.
        if (ss == null) return false;
        x.UserLogin = ss.UserLogin;
        x.Computer = ss.Computer;
        x.Ip = ss.Ip;

        // A new id is drawn when the log is new or its id is empty; a stored log whose LogId is
        // null keeps null, since null does not equal "".
        if (x.ExistsInDB == false || x.LogId == "") x.LogId = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdLogId);

        SetBOValues_(x);
        // The row's error text is copied to this object so callers of Save see why it failed.
        if (!MainTable.Add2DB())
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }
        return true;
    }

    //----------------------------------------------------------------
    // 保存日志子表
    //----------------------------------------------------------------
    bool Save_SubTable_(string logId,ESDmLogDetails docHistorys)
    {
        // An empty detail list leaves the sub table untouched and counts as success.
        if (docHistorys.Count == 0) return true;

        int i = 0;
        foreach (ESDmLogDetail x in docHistorys)
        {
            x.LogId = logId;
            // Detail numbers start at 1 while row indexes start at 0: three details get LogNo 1,
            // 2, 3 in rows 0, 1, 2, each with the main log's id.
            x.LogNo = i + 1;
            
            SetBOValues_(x, i);
            i++;
        }

        BOTable bt = this.SubTable("ES_DMLOG_DETAIL");
        if (!bt.Add2DB())
        {
            SetErr(bt.ErrInfo);
            return false;
        }
        return true;
    }
    
    //----------------------------------------------------------------
    // 保存统一日志
    //----------------------------------------------------------------
    bool Save_LogHistory_(ESDmLog log)
    {
        if (log.DetailList.Count == 0) return true;

        // Each detail yields one unified log item from the log's FuncName and the detail's OpSpec,
        // with the app and log type fixed rather than taken from the log; the loop stops at the
        // first item that fails.
        foreach (ESDmLogDetail docHisItem in log.DetailList)
        {
            if (!_logRep.Add(new ESLogItem(log.FuncName, docHisItem.OpSpec, CESEnum_AppNo.ExcelClient,
                    CESEnum_LogType.UserOperation,"")))
            {
                SetErr(_logRep.ErrInfo);
                return false;
            }
        }
        return true;
    }

    //----------------------------------------------------------------
    // 取得session记录
    //----------------------------------------------------------------
    CESType_Session GetSession_(string sesId)
    {
        CESType_Session ss = _ssRep.GetOne(sesId);
        if (ss == null)
        {
            SetErr(_ssRep.ErrInfo);
            return null;
        }
        return ss;
    }

    //---------------------------------------------------------------
    // 取得文档日志
    //---------------------------------------------------------------
    public IESRecordset GetAll(int objectId, CESENUM_DMLOG_OBJTYPE objectType, ref int rowCount,
        int pageSize = 0, int pageIndex = 1, string orderBy = "", int sortMode = 0 )
    {
        try
        {
            ClearErr();
            string sSql = "select OBJECT_ID,OBJECT_TYPE,FUNC_NAME,OP_TYPE,LOG_DESC,OP_SPEC,DOC_REVISION,OP_TIME,USER_NAME";
            // VER_EXISTS is the matching revision from the history table, else from the current
            // document, else 0; a document detail with DOC_REVISION 3 found only in history gives
            // 3, and any folder or repository detail gives 0 because the join requires the
            // document object type.
            sSql += " ,ISNULL(c.REVISION,ISNULL(d.REVISION,0)) as VER_EXISTS";
            sSql += " from ES_DMLOG a,ES_DMLOG_DETAIL b";
            sSql += " left join ES_DMDOC_HISTORY c on c.DOC_ID = b.OBJECT_ID and c.REVISION=DOC_REVISION and b.OBJECT_TYPE=" + (int)CESENUM_DMLOG_OBJTYPE.kObjIsDoc;
            sSql += " left join ES_DMDOC d on d.DOC_ID = b.OBJECT_ID and d.REVISION=DOC_REVISION and b.OBJECT_TYPE=" + (int)CESENUM_DMLOG_OBJTYPE.kObjIsDoc;
            sSql += " where b.LOG_ID = a.LOG_ID";
            if (m_oDba.DBMSType == DBMSTypes.MSSql || m_oDba.DBMSType == DBMSTypes.Sybase)
                sSql = sSql.Replace("ISNULL", "COALESCE");

            cESParams oParams = new cESParams();
            switch (objectType)
            {
                case CESENUM_DMLOG_OBJTYPE.kObjIsRepository:
                    oParams.SetInt(0, "REPOSITORY_ID", objectId);
                    sSql += " and b.REPOSITORY_ID = ?";
                    break;
                case CESENUM_DMLOG_OBJTYPE.kObjIsFolder:
                    oParams.SetInt(0, "FOLDER_ID", objectId);
                    if (m_oDba.DBMSType == DBMSTypes.MSSql || m_oDba.DBMSType == DBMSTypes.Sybase)
                    {
                        // Matching by PATH_ID prefix includes logs for the folder and everything
                        // below it; the string join is written per database type.
                        sSql += " and exists (select 1 from ES_DMFOLDER c where c.FOLDER_ID = ? and b.PATH_ID like c.PATH_ID+'%')";
                    }
                    else
                    {
                        sSql += " and exists (select 1 from ES_DMFOLDER c where c.FOLDER_ID = ? and b.PATH_ID like CONCAT(c.PATH_ID,'%'))";
                    }
                    break;
                // Any objectType outside these three cases adds no filter, so all log details are
                // returned.
                case CESENUM_DMLOG_OBJTYPE.kObjIsDoc:
                    oParams.SetInt(0, "OBJECT_ID", objectId);
                    oParams.SetInt(1, "OBJECT_TYPE", (int)objectType);
                    sSql += " and b.OBJECT_ID = ? and b.OBJECT_TYPE = ?";
                    break;
            }
            string strSortCommand = "";
            if (!string.IsNullOrEmpty(orderBy) && IsSafeOrderBy_(orderBy))
            {
                // sortMode 1 sorts ascending and any other value descending, so orderBy "OP_TIME"
                // with sortMode 0 gives "OP_TIME Desc".
                strSortCommand = (sortMode == 1 ? orderBy + " Asc" : orderBy + " Desc");
            }
            else
            {
                // An empty orderBy or one that fails the character check falls back to newest
                // first.
                strSortCommand = "OP_TIME Desc";
            }
            if (!string.IsNullOrEmpty(strSortCommand))
            {
                sSql += " order by " + strSortCommand;
            }

            // rowCount is passed by reference to the paging helper along with the page size and
            // index.
            return SqlHelper.getPageData(dba, sSql, pageSize, pageIndex, ref rowCount, st.dbMajorVersion, false, false, oParams);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            // Failure is signalled by null with the error recorded, not by an exception.
            return null;
        }
    }

    //---------------------------------------------------------------
    // 排序字段只允许字母、数字、下划线和点
    //---------------------------------------------------------------
    static bool IsSafeOrderBy_(string orderBy)
    {
        // Only letters, digits, underscores and dots pass, so "b.OP_TIME" is accepted while
        // "OP_TIME DESC" is rejected because of its space; char.IsLetterOrDigit also accepts
        // non-Latin letters.
        return orderBy.All(ch => char.IsLetterOrDigit(ch) || ch == '_' || ch == '.');
    }
    //---------------------------------------------------------------
}
