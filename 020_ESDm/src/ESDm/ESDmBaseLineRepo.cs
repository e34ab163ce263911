/*
 * Stores repository baselines. Each row in ES_DMBASELINE owns a snapshot of the repository's
 * folders, of its documents at their current revisions, and of copied link and dependency rows.
 * Connect or JoinTrans attaches the folder, document and log repositories to this set's
 * connection, so CreateBaseLine can read folders and documents and write the snapshot in one
 * transaction. CreateBaseLine fills the main and sub-table buffers and saves them with Add, then
 * copies link and dependency rows with two INSERT ... SELECT statements before committing. Delete
 * removes a baseline by key, and both operations log only after a successful commit.
 */
using System;
using System.Text;
using System.Data;
using System.Data.OleDb;

using ESBasic;
using CLDBCommon;

    /// <summary>
    /// 数据仓库基线存取。
    /// </summary>
    public class ESDmBaseLineRepo : BOSet
    {
        /// <summary>
        /// Opens this set's own connection and then shares it with the three helper repositories:
        /// the folder and document repositories join this set's transaction and the log repository
        /// connects with the same state. Call this or JoinTrans before any query, since the
        /// parameterless constructor leaves every repository unconnected.
        /// </summary>
        public void Connect(CESTypeConnState st)
        {
            base.Connect(st, "", "");

            this.m_foldRepo.JoinTrans(this);
            this.m_docRepo.JoinTransInner(this);
            this.m_logRepo.Connect(st);
        }

        /// <summary>
        /// Enlists this set in an outer operator's transaction and hands that same transaction to
        /// the folder and document repositories, with the log repository using the state the base
        /// holds after joining, so their reads and this set's writes run on one transaction.
        /// </summary>
        internal void JoinTrans(BaseDBOperator dba)
        {
            base.JoinTrans(dba);

            this.m_foldRepo.JoinTrans(this);
            this.m_docRepo.JoinTransInner(this);
            this.m_logRepo.Connect(base.st);
        }

        /// <summary>
        /// Helper repositories used to read the live folders and documents and to write log
        /// records; they start unconnected and are wired up only by Connect or JoinTrans.
        /// </summary>
        private ESDmFolderRepo m_foldRepo = new ESDmFolderRepo();
        private ESDmDocRepo m_docRepo = new ESDmDocRepo();
        private ESDmLogRepo m_logRepo = new ESDmLogRepo();

        public ESDmBaseLineRepo()
        {
            Init_();
        }

        /// <summary>
        /// The schema must be declared by Init_ before Connect, which is the order used here.
        /// </summary>
        public ESDmBaseLineRepo(CESTypeConnState c)
        {
            Init_();
            Connect(c);
        }

        /// <summary>
        /// Declares the schema the base set uses to build its SQL: the baseline header table, two
        /// one-to-many sub-tables linked by BASELINE_ID, and foreign keys toward the link and
        /// dependency snapshot tables.
        /// </summary>
        protected override void Init_()
        {
            base.SetMainTable("ES_DMBASELINE", "", "", "", "", "");

            base.AddFldInMain("BASELINE_ID", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true);
            base.AddFldInMain("REPOSITORY_ID", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
            base.AddFldInMain("BASELINE_NAME", ESDataTypes.Varchar, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true);
            base.AddFldInMain("CREATE_TIME", ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
            base.AddFldInMain("DESCRIPTION", ESDataTypes.Varchar, "", "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true);

            // BASELINE_NAME together with REPOSITORY_ID is declared as a key, so reusing a
            // baseline name inside one repository makes a duplicate key.
            base.MainTable.AddAk("BASELINE_NAME,REPOSITORY_ID");


            //文件夹
            //基线文件夹结构
            //基本和数据仓库文件夹结构一致
            base.AddSubTable("ES_DMBASELINE_FOLDER", "", "", "", false, Enum_SaveAction.add_upd, Enum_RelaType.One2Many, "", "");
            // Each folder snapshot row carries BASELINE_ID and FOLDER_ID, both flagged like the
            // main table's BASELINE_ID, plus the tree data (parent, id path, name path, level) as
            // it stood when the baseline was taken.
            base.AddFldInSub("ES_DMBASELINE_FOLDER", "BASELINE_ID", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.none, false, "", true);
            base.AddFldInSub("ES_DMBASELINE_FOLDER", "FOLDER_ID", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.none, false, "", true);
            base.AddFldInSub("ES_DMBASELINE_FOLDER", "FOLDER_NAME", ESDataTypes.Varchar, "", "", 256, false, CESEnum_SysId.none, false, "", true);
            base.AddFldInSub("ES_DMBASELINE_FOLDER", "PARENT_FOLDER_ID", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            base.AddFldInSub("ES_DMBASELINE_FOLDER", "PATH_ID", ESDataTypes.Varchar, "", "", 500, false, CESEnum_SysId.none, false, "", true);
            base.AddFldInSub("ES_DMBASELINE_FOLDER", "PATH_NAME", ESDataTypes.Varchar, "", "", 1000, false, CESEnum_SysId.none, false, "", true);
            base.AddFldInSub("ES_DMBASELINE_FOLDER", "FOLDER_LEVEL", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);

            base.AddFk("ES_DMBASELINE_FOLDER", "BASELINE_ID", "BASELINE_ID", Enum_DelAction.setnull, Enum_DelAction.cascade);

            //Doc
            base.AddSubTable("ES_DMBASELINE_DOCS", "", "", "", false, Enum_SaveAction.add_upd, Enum_RelaType.One2Many, "", "");
            // Document snapshot rows pair a DOC_ID with the REVISION the document had when the
            // baseline was created.
            base.AddFldInSub("ES_DMBASELINE_DOCS", "BASELINE_ID", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.none, false, "", true);
            base.AddFldInSub("ES_DMBASELINE_DOCS", "DOC_ID", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.none, false, "", true);
            base.AddFldInSub("ES_DMBASELINE_DOCS", "REVISION", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            base.AddFk("ES_DMBASELINE_DOCS", "BASELINE_ID", "BASELINE_ID", Enum_DelAction.setnull, Enum_DelAction.cascade);


            // The link and dependency tables get only foreign keys here, with no sub-table or
            // fields, because CreateBaseLine writes their rows with raw SQL instead of through
            // field buffers.
            base.AddFk("ES_DMBASELINE_DOC_LINK", "BASELINE_ID", "BASELINE_ID", Enum_DelAction.setnull, Enum_DelAction.cascade);
            base.AddFk("ES_DMBASELINE_DOC_DEPEND", "BASELINE_ID", "BASELINE_ID", Enum_DelAction.setnull, Enum_DelAction.cascade);
        }

        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }


        /// <summary>
        /// Copies a baseline into main-table buffer row index; BASELINE_ID gets both its current
        /// value and BaseLineId_0 as the original, and CREATE_TIME is stamped with the current time
        /// rather than taken from the object.
        /// </summary>
        private void SetMainFld(ESDmBaseLine s, int index = 0)
        {
            base.MainTable.SetFldValue("BASELINE_ID", s.BaseLineId, s.BaseLineId_0, index);
            base.MainTable.SetFldValue("REPOSITORY_ID", s.RepositoryId, index);
            base.MainTable.SetFldValue("BASELINE_NAME", s.BaseLineName, index);
            base.MainTable.SetFldValueCurrentTime("CREATE_TIME", index);
            base.MainTable.SetFldValue("DESCRIPTION", s.Description, index);
        }
        private void SetSubFldFolder(ESDmBaseLineFolder f, int index = 0)
        {
            var tb = base.SubTable("ES_DMBASELINE_FOLDER");

            tb.SetFldValue("BASELINE_ID", f.BaseLineId, index);
            tb.SetFldValue("FOLDER_ID", f.FolderId, index);
            tb.SetFldValue("FOLDER_NAME", f.FolderName, index);
            tb.SetFldValue("PARENT_FOLDER_ID", f.ParentFolderId, index);
            tb.SetFldValue("PATH_ID", f.PathId, index);
            tb.SetFldValue("PATH_NAME", f.PathName, index);
            tb.SetFldValue("FOLDER_LEVEL", f.FolderLevel, index);
        }
        private void SetSubFldDoc(ESDmBaseLineDoc d, int index = 0)
        {
            var tb = base.SubTable("ES_DMBASELINE_DOCS");

            tb.SetFldValue("BASELINE_ID", d.BaseLineId, index);
            tb.SetFldValue("DOC_ID", d.DocId, index);
            tb.SetFldValue("REVISION", d.Revision, index);
        }
        /// <summary>
        /// Builds a baseline from buffer row index after a query; BaseLineId_0 is set equal to the
        /// loaded id so the object starts with an unchanged key, and ExistsInDB marks it as loaded.
        /// </summary>
        private ESDmBaseLine CreateFromRecord(int index = 0)
        {
            ESDmBaseLine baseLine = new ESDmBaseLine();
            baseLine.ExistsInDB = true;

            baseLine.BaseLineId = base.MainTable.GetFldValue<Int32>("BASELINE_ID", index);
            baseLine.BaseLineId_0 = baseLine.BaseLineId;
            baseLine.RepositoryId = base.MainTable.GetFldValue<Int32>("REPOSITORY_ID", index);
            baseLine.BaseLineName = base.MainTable.GetFldValue<string>("BASELINE_NAME", index);
            baseLine.CreateTime = base.MainTable.GetFldValue<DateTime>("CREATE_TIME", index);
            baseLine.Description = base.MainTable.GetFldValue<string>("DESCRIPTION", index);

            return baseLine;
        }
        /// <summary>
        /// Returns null in two cases: when the query fails, with the error left in this set's error
        /// info, and when no row matches, which leaves the error cleared; callers can tell them
        /// apart by checking the error.
        /// </summary>
        public ESDmBaseLine GetOne(int baseLineId)
        {
            base.ClearErr();
            base.ClearValuesAndFilter();

            base.MainTable.SetFilter("BASELINE_ID", baseLineId, "=");

            bool rv = base.GetOne(false);
            if (!rv)
            {
                return null;
            }
            if (base.MainTable.RecordNum == 0)
            {
                return null;
            }
            ESDmBaseLine baseLine = CreateFromRecord();
            baseLine.InitializeState();

            return baseLine;
        }

        /// <summary>
        /// Lists every baseline of one repository; null means the query failed and an empty list
        /// means none exist. Unlike GetOne, the items are not passed through InitializeState.
        /// </summary>
        public ESDmBaseLines GetAll(int repositoryId)
        {
            base.ClearErr();
            base.ClearValuesAndFilter();

            base.MainTable.SetFilter("REPOSITORY_ID", repositoryId, "=");

            if (!base.GetList(true, false, "", false, "", "", false, false))
            {
                return null;
            }

            var rv = new ESDmBaseLines();
            if (base.MainTable.RecordNum == 0)
            {
                return rv;
            }

            for (int i = 0; i < base.MainTable.RecordNum; i++)
            {
                ESDmBaseLine baseLine = CreateFromRecord(i);
                rv.Add(baseLine);
            }

            return rv;
        }

        /// <summary>
        /// Snapshots a repository inside one transaction. It takes a new id from the system id
        /// counter, then fills the main row, one folder row per current folder and one document row
        /// per current document. It saves all buffers with Add, then copies links and dependencies
        /// with SQL keyed on the new id. On success it commits and logs; exceptions roll back, and
        /// every path ends the transaction in finally.
        /// </summary>
        public bool CreateBaseLine(ESDmBaseLine bl)
        {
            // Set by BeginTrans and passed to CommitTrans, RollbackTrans and EndTrans so all three
            // act on the transaction this call began or joined.
            bool isMainTrans = false;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref isMainTrans);

                // The id is written back into bl, so the caller's object carries the new
                // BASELINE_ID, and every folder and document row below uses it.
                bl.BaseLineId = DBHelper.GetSysId(this.dba, CESEnum_SysId.SysIdDmBaseLineId, 1);

                #region 基线表结构和数据仓库一样
                SetMainFld(bl);
                var folds = this.m_foldRepo.GetAll(bl.RepositoryId);
                // Row index into the sub-table buffer; it restarts at 0 for documents because they
                // go into a different sub-table. For example 3 folders fill folder rows 0 to 2 and
                // 5 documents fill document rows 0 to 4.
                int fldIndex = 0;
                foreach (ESDmFolder fold in folds)
                {
                    var flNew = new ESDmBaseLineFolder();

                    flNew.BaseLineId = bl.BaseLineId;
                    flNew.FolderId = fold.FolderId;
                    flNew.FolderName = fold.FolderName;
                    flNew.ParentFolderId = fold.ParentFolderId;
                    flNew.PathId = fold.PathId;
                    flNew.PathName = fold.PathName;
                    flNew.FolderLevel = fold.FolderLevel;

                    SetSubFldFolder(flNew, fldIndex);

                    fldIndex++;
                }

                // Reads the repository's documents; the Revision each one has now is the revision
                // frozen into the baseline.
                var docs = this.m_docRepo.GetAllBe_(CESENUM_DMDOCS_FILTER.kFilterRepositoryId, bl.RepositoryId, false);
                fldIndex = 0;
                foreach (ESDmDoc doc in docs)
                {
                    var docNew = new ESDmBaseLineDoc();

                    docNew.BaseLineId = bl.BaseLineId;
                    docNew.DocId = doc.DocId;
                    docNew.Revision = doc.Revision;

                    SetSubFldDoc(docNew, fldIndex);

                    fldIndex++;
                }
                #endregion


                // Writes the main row and both sub-tables in one call; the link and dependency
                // copies below run only after this succeeds.
                if (!base.Add(true, "", true))
                {
                    base.SetErr(base.MainTable.ErrInfo);
                    return false;
                }

                #region Link
                // OleDb parameters are positional: index 0 fills the first ? (BASELINE_ID in the
                // select list) and index 1 the second ? (the REPOSITORY_ID filter), and the same
                // two values serve both statements below.
                var p = new CLDBCommon.cESParams();
                p.SetInt(0, "BASELINE_ID", bl.BaseLineId);
                p.SetInt(1, "REPOSITORY_ID", bl.RepositoryId);

                // Copies every link whose source document is in the repository, joining the target
                // document as c to record the revision it has at this moment. For example,
                // document 7 linking to document 9 at revision 4 yields the row (new baseline id,
                // 7, 9, 4).
                string sql = "insert into ES_DMBASELINE_DOC_LINK";
                sql += "(BASELINE_ID,DOC_ID,LINKTO_DOC_ID,LINKTO_REVISION)";
                sql += " select ?,b.DOC_ID,b.LINKTO_DOC_ID,c.REVISION";
                sql += " from ES_DMDOC a,ES_DMDOC_LINK b,ES_DMDOC c";
                sql += " where a.REPOSITORY_ID=? and b.DOC_ID=a.DOC_ID";
                sql += " and c.DOC_ID=b.LINKTO_DOC_ID";
                if (!this.dba.ExecSql(ref sql, p))
                {
                    base.SetErr(this.dba.errDescription, this.dba.errNumber);
                    return false;
                }
                #endregion

                #region Depend
                // Same join as the link copy, restricted to link rows with DEPENDON=1 and stored
                // in the dependency snapshot table.
                sql = "insert into ES_DMBASELINE_DOC_DEPEND";
                sql += "(BASELINE_ID,DOC_ID,DEPENDON_DOC_ID,DEPENDON_REVISION)";
                sql += " select ?,b.DOC_ID,b.LINKTO_DOC_ID,c.REVISION";
                sql += " from ES_DMDOC a,ES_DMDOC_LINK b,ES_DMDOC c";
                sql += " where a.REPOSITORY_ID=? and b.DOC_ID=a.DOC_ID";
                sql += " and c.DOC_ID=b.LINKTO_DOC_ID and b.DEPENDON=1";
                if (!this.dba.ExecSql(ref sql, p))
                {
                    base.SetErr(this.dba.errDescription, this.dba.errNumber);
                    return false;
                }
                #endregion

                bool rv = base.CommitTrans(ref isMainTrans);
                if (!rv)
                {
                    return false;
                }

                // Logging runs only after a successful commit, so a rolled-back creation leaves no
                // log entry.
                SaveLog(bl, CESENUM_DMLOG_OPTYPE.kDmLogOpAdd);

                return true;
            }
            catch (Exception ee)
            {
                base.SetErr(ee);
                base.RollbackTrans(ref isMainTrans);
                return false;
            }
            finally
            {
                base.EndTrans(isMainTrans);
            }
        }
        /// <summary>
        /// The baseline is read before the transaction starts so its name and repository id are at
        /// hand for the log entry written after the commit.
        /// </summary>
        public bool Delete(int baseLineId)
        {
            bool isMainTrans = false;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();

                // GetOne clears values and filters, so the delete filter has to be set after this
                // call, not before it.
                var bl = GetOne(baseLineId);

                base.BeginTrans(ref isMainTrans);

                base.MainTable.SetFilter("BASELINE_ID", bl.BaseLineId, "=");
                if (!base.Delete(true, true, true))
                {
                    base.SetErr(base.MainTable.ErrInfo);
                    return false;
                }

                bool rv = base.CommitTrans(ref isMainTrans);
                if (!rv)
                {
                    return false;
                }

                SaveLog(bl, CESENUM_DMLOG_OPTYPE.kDmLogOpDelete);

                return true;
            }
            catch (Exception ee)
            {
                base.SetErr(ee);
                base.RollbackTrans(ref isMainTrans);
                return false;
            }
            finally
            {
                base.EndTrans(isMainTrans);
            }
        }

        /// <summary>
        /// Picks the function name and description format from resources: one pair for an add and
        /// the other pair for every other operation, which here means delete. The format is filled
        /// with the baseline name, and the entry is tied to the baseline id and its repository.
        /// </summary>
        private void SaveLog(ESDmBaseLine baseLine, CESENUM_DMLOG_OPTYPE op)
        {
            string funcName;
            string opSpec;
            if (op == CESENUM_DMLOG_OPTYPE.kDmLogOpAdd)
            {
                funcName = ResourceExternal.LoadResString("R1002", "");
                string specFormat = ResourceExternal.LoadResString("R1003", "");
                opSpec = ResourceExternal.ErrMsg(specFormat, new string[] { baseLine.BaseLineName });
            }
            else
            {
                funcName = ResourceExternal.LoadResString("R1004", "");
                string specFormat = ResourceExternal.LoadResString("R1005", "");
                opSpec = ResourceExternal.ErrMsg(specFormat, new string[] { baseLine.BaseLineName });
            }
            DmLogHelper.SaveNewLog(base.st, funcName, "", baseLine.BaseLineId
                , CESENUM_DMLOG_OBJTYPE.kObjIsBaseLine, op, opSpec, baseLine.RepositoryId, "", "", 0);
        }

        /// <summary>
        /// 下载基线文档。
        /// </summary>
        public bool DownLoad(string localFolder, int baseLineId)
        {
            // Lists the documents recorded for the baseline through the document repository; a
            // null list copies that repository's error and returns false, and an empty list
            // returns true with nothing written.
            base.ClearErr();

            var docs = this.m_docRepo.GetAll(baseLineId);
            if (docs == null)
            {
                base.SetErr(m_docRepo.ErrInfo);
                return false;
            }

            if (docs.Count == 0)
            {
                return true;
            }

            // Each document is downloaded into localFolder; the per-document results do not affect
            // the return value.
            foreach (var doc in docs)
            {
                this.m_docRepo.DownLoad(doc, localFolder, true, false);
            }

            return true;
        }

    }
