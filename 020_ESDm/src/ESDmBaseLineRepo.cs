/*
 * Builds and deletes repository baselines, each a record that captures a repository's folders and
 * every document's current revision. CreateBaseLine runs inside one transaction: it takes a new
 * system id, fills the main row, adds one sub-table row per folder and per document, writes them
 * through base.Add, then copies document links and dependencies with raw SQL before it commits and
 * logs. Delete reads the baseline first so it can log it, then deletes by key and relies on the
 * cascading foreign keys declared in Init_. folderRepo and logRepo exist only after Connect or
 * SetTranDB, so one of them must run before CreateBaseLine, Delete or logging.
 */
using System;
using ESBasic;
using ESBasic.Helpers;
using ESBasic.ObjectManagement;
using CLDBCommon;
using ES.DocManagement;

/***************************************************************************
 * 
 * 功能:
 *      基线 维护
 * 
***************************************************************************/

public class ESDmBaseLineRepo : BOSet
{
    /// <summary>
    /// Stays null until Connect or SetTranDB creates it, and CreateBaseLine reads it.
    /// </summary>
    private ESDmFolderRepo folderRepo = null;
    /// <summary>
    /// Created and connected with the same connection state in both Connect and SetTranDB.
    /// </summary>
    private ESDmLogRepo logRepo = null;


    /// <summary>
    /// 从一个已经生成的连接串连接
    /// </summary>
    public void Connect(CESTypeConnState st)
    {
        // The helper repositories are built from st.dbmsType and joined to this set only after the
        // base connection is made.
        base.Connect(st, "", "");

        this.folderRepo = new ESDmFolderRepo(st.dbmsType);
        this.logRepo = new ESDmLogRepo(st.dbmsType);
        folderRepo.Join(this);
        docRepo.Join(this);

        logRepo.Connect(st);
    }

    //从外面传入一个事务
    internal void SetTranDB(BaseDBOperator dba)
    {
        // Joins a transaction the caller already opened instead of opening a connection, then
        // reads base.st, which it expects JoinTrans to have set.
        base.JoinTrans(dba);

        this.folderRepo = new ESDmFolderRepo(base.st.dbmsType);
        this.logRepo = new ESDmLogRepo(base.st.dbmsType);
        folderRepo.Join(this);
        docRepo.Join(this);

        logRepo.Connect(this.st);
    }

    /// <summary>
    /// Unlike folderRepo, this one is created with the object, but it is joined to this set only in
    /// Connect or SetTranDB.
    /// </summary>
    private ESDmDocRepo docRepo = new ESDmDocRepo();

    /// <summary>
    /// Defines the schema only; Connect or SetTranDB must follow before any query or write.
    /// </summary>
    public ESDmBaseLineRepo(CLDBCommon.DBMSTypes dbms)
    {
        this.Init_(dbms);
    }

    public ESDmBaseLineRepo(CESTypeConnState st)
    {
        this.Init_(st.dbmsType);
        this.Connect(st);
    }

    /// <summary>
    /// Left empty because building the schema needs the DBMS type, which only the private overload
    /// takes.
    /// </summary>
    protected override void Init_()
    {
    }

    private void Init_(CLDBCommon.DBMSTypes dbms)
    {


        base.SetMainTable("ES_DMBASELINE", "", "", "", "", "");

        // The key column; CreateBaseLine fills it from DBHelper.GetSysId rather than taking it
        // from the caller.
        base.AddFldInMain("BASELINE_ID", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.None, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("REPOSITORY_ID", ESDataTypes.Int32, "", "", 0, false);
        base.AddFldInMain("BASELINE_NAME", ESDataTypes.String, "", "", 50, false);
        base.AddFldInMain("CREATE_TIME", ESDataTypes.DateTime, "", "", 0, false);
        base.AddFldInMain("DESCRIPTION", ESDataTypes.String, "", "", 500, false);
        
        // Declares BASELINE_NAME together with REPOSITORY_ID as an alternate key, so a name is
        // meant to be unique within one repository.
        base.MainTable.AddAk("BASELINE_NAME,REPOSITORY_ID");

        // Folder snapshot table, one row per repository folder at the time the baseline is
        // created.
        base.AddSubTable("ES_DMBASELINE_FOLDER", "", "", "", false);

        base.AddFldInSub("ES_DMBASELINE_FOLDER", "BASELINE_ID", ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.None, false, "", true, "", false, false, false, false);
        base.AddFldInSub("ES_DMBASELINE_FOLDER", "FOLDER_ID", ESDataTypes.Int32, "", "", 0, true);
        base.AddFldInSub("ES_DMBASELINE_FOLDER", "FOLDER_NAME", ESDataTypes.String, "", "", 256, false);
        base.AddFldInSub("ES_DMBASELINE_FOLDER", "PARENT_FOLDER_ID", ESDataTypes.Int32, "", "", 0, false);
        // Only on MsSql is PATH_ID declared with the read expression "PATH_ID.ToString()" and the
        // extra trailing flags; every other DBMS gets a plain 500-character string.
        if (dbms == DBMSTypes.MsSql)
        {
            base.AddFldInSub("ES_DMBASELINE_FOLDER", "PATH_ID", ESDataTypes.String, "", "PATH_ID", 500, false, CESEnum_SysId.None, false, "PATH_ID.ToString()", true, "", false, false, false, true);//PathId在Javascript可能会丢失精度。//对于sqlServer需要使用这样的方式
        }
        else
        {
            base.AddFldInSub("ES_DMBASELINE_FOLDER", "PATH_ID", ESDataTypes.String, "", "", 500, false);//PathId在Javascript可能会丢失精度。
        }

        base.AddFldInSub("ES_DMBASELINE_FOLDER", "PATH_NAME", ESDataTypes.String, "", "", 1000, false);
        base.AddFldInSub("ES_DMBASELINE_FOLDER", "FOLDER_LEVEL", ESDataTypes.Int32, "", "", 0, false);


        // The delete action is Cascade, so deleting a baseline also removes its folder rows.
        base.AddFk("ES_DMBASELINE_FOLDER", "BASELINE_ID", "BASELINE_ID", Enum_DelAction.Restricted, Enum_DelAction.Cascade);

        base.AddSubTable("ES_DMBASELINE_DOCS", "", "", "", false);

        base.AddFldInSub("ES_DMBASELINE_DOCS", "BASELINE_ID", ESDataTypes.Int32, "", "", 0, true);
        base.AddFldInSub("ES_DMBASELINE_DOCS", "DOC_ID", ESDataTypes.Int32, "", "", 0, true);
        base.AddFldInSub("ES_DMBASELINE_DOCS", "REVISION", ESDataTypes.Int32, "", "", 0, false);
        
        base.AddFk("ES_DMBASELINE_DOCS", "BASELINE_ID", "BASELINE_ID", Enum_DelAction.Restricted, Enum_DelAction.Cascade);

        // The link and dependency tables are not sub tables here and are filled by SQL in
        // CreateBaseLine; they get foreign keys only so that a baseline delete cascades into them.
        base.AddFk("ES_DMBASELINE_DOC_LINK", "BASELINE_ID", "BASELINE_ID", Enum_DelAction.Restricted, Enum_DelAction.Cascade);
        base.AddFk("ES_DMBASELINE_DOC_DEPEND", "BASELINE_ID", "BASELINE_ID", Enum_DelAction.Restricted, Enum_DelAction.Cascade); 

    }

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

    /// <summary>
    /// Passes BaseLineId_0 as well as BaseLineId for the key. CREATE_TIME is always set to the
    /// current time, so any CreateTime on the object is ignored.
    /// </summary>
    private void SetValues(ESDmBaseLine bl, int row = 0)
    {
        

        base.MainTable.SetFldValue("BASELINE_ID", bl.BaseLineId, bl.BaseLineId_0, row);
        base.MainTable.SetFldValue("REPOSITORY_ID", bl.RepositoryId, row);
        base.MainTable.SetFldValue("BASELINE_NAME", bl.BaseLineName, row);
        base.MainTable.SetFldValueCurrentTime("CREATE_TIME", row);
        base.MainTable.SetFldValue("DESCRIPTION", bl.Description, row);


    }

    /// <summary>
    /// Writes one folder into the given row of the folder sub table; rows are numbered per sub
    /// table starting at 0.
    /// </summary>
    private void SetValues_folder(ESDmBaseLineFolder folder, int row = 0)
    {
        var tbl = base.SubTable("ES_DMBASELINE_FOLDER");

        tbl.SetFldValue("BASELINE_ID", folder.BaseLineId, row);
        tbl.SetFldValue("FOLDER_ID", folder.FolderId, row);
        tbl.SetFldValue("FOLDER_NAME", folder.FolderName, row);
        tbl.SetFldValue("PARENT_FOLDER_ID", folder.ParentFolderId, row);
        tbl.SetFldValue("PATH_ID", folder.PathId, row);
        tbl.SetFldValue("PATH_NAME", folder.PathName, row);
        tbl.SetFldValue("FOLDER_LEVEL", folder.FolderLevel, row);
    }

    /// <summary>
    /// Writes one document and its revision into the given row of the document sub table.
    /// </summary>
    private void SetValues_doc(ESDmBaseLineDoc doc, int row = 0)
    {
        var tbl = base.SubTable("ES_DMBASELINE_DOCS");

        tbl.SetFldValue("BASELINE_ID", doc.BaseLineId, row);
        tbl.SetFldValue("DOC_ID", doc.DocId, row);
        tbl.SetFldValue("REVISION", doc.Revision, row);
    }

    /// <summary>
    /// Maps one main-table row to an object. Setting BaseLineId_0 equal to the key marks the key as
    /// unchanged, and ExistsInDB is set because the data came from the database.
    /// </summary>
    private ESDmBaseLine GetLog_(int row = 0)
    {
        var bl = new ESDmBaseLine();
        bl.ExistsInDB = true;
        bl.BaseLineId = base.MainTable.GetFldValue<int>("BASELINE_ID", row);
        bl.BaseLineId_0 = bl.BaseLineId;
        bl.RepositoryId = base.MainTable.GetFldValue<int>("REPOSITORY_ID", row);
        bl.BaseLineName = base.MainTable.GetFldValue<string>("BASELINE_NAME", row);
        bl.CreateTime = base.MainTable.GetFldValue<DateTime>("CREATE_TIME", row);
        bl.Description = base.MainTable.GetFldValue<string>("DESCRIPTION", row);

        return bl;

    }

    /// <summary>
    /// Returns null both when the query fails and when no row matches, so callers must check
    /// ErrInfo to tell the two apart. Only row 0 is mapped.
    /// </summary>
    public ESDmBaseLine GetOne(int baseLineId)
    {
        base.ClearErr();
        base.ClearValuesAndFilter();

        base.MainTable.SetFilter("BASELINE_ID", baseLineId);

        if (!base.GetOne(false, "", "", true, false))
        {
            return null;
        }

        if (base.MainTable.RecordNum == 0)
        {
            return null;
        }

        var ret = this.GetLog_();
        ret.InitializeState();

        return ret;
    }

    /// <summary>
    /// Returns null only when the query fails; a repository with no baselines gives an empty list,
    /// never null.
    /// </summary>
    public ESDmBaseLines GetAll(int repositoryId)
    {
        base.ClearErr();
        base.ClearValuesAndFilter();

        base.MainTable.SetFilter("REPOSITORY_ID", repositoryId);

        if (!base.GetList(true, false, ""))
        {
            return null;
        }

        var rets = new ESDmBaseLines();
        if (base.MainTable.RecordNum == 0)
        {
            return rets;
        }

        for (int i = 0; i < base.MainTable.RecordNum; i++)
        {
            var ret = this.GetLog_(i);
            rets.Add(ret);
        }


        return rets;
    }

    /// <summary>
    /// Repository Id 是不允许改变的。
    /// </summary>
    public bool CreateBaseLine(ESDmBaseLine x)
    {
        // ret is passed by ref to BeginTrans, CommitTrans, RollbackTrans and EndTrans as their
        // shared transaction state; the method's return value comes from literals, not from ret.
        bool ret = false;

        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();

            base.BeginTrans(ref ret);

            // The id is drawn through the transaction's dba before any rows are filled, because
            // every folder and document row carries it.
            x.BaseLineId = DBHelper.GetSysId(base.dba,CESEnum_SysId._BASELINE);

            this.SetValues(x, 0);

            //添加 Folders
            var folders = this.folderRepo.GetAll(x.RepositoryId);
            // Row indexes start at 0 for each sub table. For example, 3 folders fill folder rows 0
            // to 2, and then i is reset so that 5 documents fill document rows 0 to 4.
            int i = 0;
            foreach (var folder in folders)
            {
                var tFolder = new ESDmBaseLineFolder();
                tFolder.BaseLineId = x.BaseLineId;
                tFolder.FolderId = folder.FolderId;
                tFolder.FolderName = folder.FolderName;
                tFolder.ParentFolderId = folder.ParentFolderId;
                tFolder.PathId = folder.PathId;
                tFolder.PathName = folder.PathName;
                tFolder.FolderLevel = folder.FolderLevel;

                this.SetValues_folder(tFolder, i);
                i++;
            }

            //添加文档

            var docs = this.docRepo.GetAll_errExit(CESENUM_DMDOCS_FILTER.RepositoryId, x.RepositoryId, false, "");
            // Reset because the document sub table has its own row numbering.
            i = 0;
            foreach (var doc in docs)
            {
                var tDoc = new ESDmBaseLineDoc();
                tDoc.BaseLineId = x.BaseLineId;
                tDoc.DocId = doc.DocId;
                // Stores the document's revision as read at this moment, which is what freezes the
                // baseline's view of the document.
                tDoc.Revision = doc.Revision;
                this.SetValues_doc(tDoc, i);
                i++;
            }

            // Writes the main row together with every filled sub-table row. The early returns
            // inside try still reach EndTrans in finally.
            if (!base.Add(true, "", true))
            {
                base.SetErr(base.MainTable.ErrInfo);
                return false;
            }

            //复制文档间的关系
            var ps = new cESParams();
            // Both SQL statements below reuse these parameters, bound to the ? marks in order:
            // index 0 is the selected baseline id and index 1 is the repository filter.
            ps.SetInt(0, "BASELINE_ID", x.BaseLineId);
            ps.SetInt(1, "REPOSITORY_ID", x.RepositoryId);

            // For each link whose source document is in the repository, stores the linked-to
            // document and its current revision from ES_DMDOC c. For example, if document 7 links
            // to document 9 at revision 4, the inserted row holds 7, 9 and 4.
            string sql = @"insert into ES_DMBASELINE_DOC_LINK";
            sql += @"(BASELINE_ID,DOC_ID,LINKTO_DOC_ID,LINKTO_REVISION)";
            sql += @" select ?,b.DOC_ID,b.LINKTO_DOC_ID,c.REVISION";
            sql += @" from ES_DMDOC a,ES_DMDOC_LINK b,ES_DMDOC c";
            sql += @" where a.REPOSITORY_ID=? and b.DOC_ID=a.DOC_ID";
            sql += @" and c.DOC_ID=b.LINKTO_DOC_ID";
            if (!base.dba.ExecSql(ref sql,ps))
            {
                base.SetErr(base.dba);
                return false;
            }

            // Uses the same join but keeps only links with DEPENDON=1 and writes them into the
            // dependency table.
            sql = @"insert into ES_DMBASELINE_DOC_DEPEND";
            sql += @"(BASELINE_ID,DOC_ID,DEPENDON_DOC_ID,DEPENDON_REVISION)";
            sql += @" select ?,b.DOC_ID,b.LINKTO_DOC_ID,c.REVISION";
            sql += @" from ES_DMDOC a,ES_DMDOC_LINK b,ES_DMDOC c";
            sql += @" where a.REPOSITORY_ID=? and b.DOC_ID=a.DOC_ID";
            sql += @" and c.DOC_ID=b.LINKTO_DOC_ID and b.DEPENDON=1";
            if (!base.dba.ExecSql(ref sql, ps))
            {
                base.SetErr(base.dba);
                return false;
            }

            // The log is written only after the commit succeeds, so a failed commit leaves no
            // creation log entry.
            if (!base.CommitTrans(ref ret))
            {
                return false;
            }

            this.SaveLog_(x,  CESENUM_DMLOG_OPTYPE.BLCreate);


            return true;
        }
        catch (Exception ee)
        {
            base.SetErr(ee);
            base.RollbackTrans(ref ret);
            return false;
        }
        finally
        {
            base.EndTrans(ret);
        }

    }

    /// <summary>
    /// Reads the baseline before deleting it because the log needs its name and repository id after
    /// the row is gone.
    /// </summary>
    public bool Delete(int baseLineId)
    {
        bool ret = false;
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();

            //不存在不报错
            var data = this.GetOne(baseLineId);
             
            base.BeginTrans(ref ret);

            // The delete works from this key filter; the Cascade foreign keys declared in Init_
            // take the related rows with it.
            base.MainTable.SetFilter("BASELINE_ID", data.BaseLineId);

            //还要删除 ES_DMBASELINE_DOC_LINK表和ES_DMBASELINE_DOC_DEPEND中的记录
            if (!base.Delete(true, true, true))
            {
                base.SetErr(base.MainTable.ErrInfo);
                return false;
            }

            // As in CreateBaseLine, the log entry is written only after a successful commit.
            if (!base.CommitTrans(ref ret))
            {
                return false;
            }

            this.SaveLog_(data, CESENUM_DMLOG_OPTYPE.BLDelete);

            return true;
        }
        catch (Exception ee)
        {
            base.SetErr(ee);
            base.RollbackTrans(ref ret);
            return false;
        }
        finally
        {
            base.EndTrans(ret);
        }

    }

    /// <summary>
    /// 添加日志
    /// </summary>
    private void SaveLog_(ESDmBaseLine x, CESENUM_DMLOG_OPTYPE opType)
    {
        //添加日志
        string objName,log;
        

        // Only BLCreate selects the creation texts; any other op type, including BLDelete, uses
        // the deletion texts. In both cases the baseline name fills the text's placeholder.
        if (opType == CESENUM_DMLOG_OPTYPE.BLCreate)
        {
            objName = LangHelper.GetText("R1002", "");
            log = LangHelper.Format(LangHelper.GetText("R1003", ""), new string[] { x.BaseLineName });
        }
        else
        {
            objName = LangHelper.GetText("R1004", "");
            log = LangHelper.Format(LangHelper.GetText("R1005", ""), new string[] { x.BaseLineName });
        }
        

        // The baseline id is logged as the object id, and the repository id is passed as well so
        // the entry can be tied to its repository.
        DmLogHelper.SaveNewLog(this.st, objName, "",x.BaseLineId, CESENUM_DMLOG_OBJTYPE.BASELINE,opType, log, x.RepositoryId);

    }

    /// <summary>
    /// A null list from docRepo.GetAll is reported with docRepo's error; an empty list returns true
    /// without touching localFolder. Once the loop finishes the method returns true, because the
    /// result of each docRepo.DownLoad call does not affect it.
    /// </summary>
    public bool DownLoad(string localFolder,int baseLineId)
    {
        base.ClearErr();

        var docs = this.docRepo.GetAll(baseLineId);
        if(docs == null)
        {
            base.SetErr(this.docRepo.ErrInfo);
            return false;
        }

        if(docs.Count == 0)
        {
            return true;
        }

        foreach (var doc in docs)
        {
            this.docRepo.DownLoad(doc, localFolder,true);
        }

        return true;
    }
}
