/*
 * Keeps a queue of pending sync work in ES_SyncQueue and moves each handled entry into
 * ES_SyncQueue_bak. ExportDataTab reads the WaitExport entries and groups them by SubServerId. For
 * each group it writes one XML file of case, work-item, picture and link rows, plus a folder of
 * fetched files, and uploads both to the distribution server through m_nfsCmd. On the other side,
 * ReadSyncDataFile downloads the matching files and writes their rows straight into local tables
 * inside one transaction per file, queuing a WaitImport entry per record. ImportDataTab then
 * replays those entries through cESM calls and backs up the ones it reached. _xmlDoc/_xmlRoot are
 * shared by export and import, so only one of these runs may use an instance at a time, and
 * Connect must come first so the helper repositories share this object's transaction.
 */
#region
using System;
using System.Collections.Generic;
using System.Data.Common;
using CLDBCommon;
using ClESNfs;
#endregion

#region
using System.Xml;
#endregion

namespace SyncServiceCls
{
    /// <summary>
    /// Maps ES_SyncQueue rows to ESSyncQueue objects through the MainTable field list set up in
    /// Init_. Where that field-list API is not enough (copying to the backup table, exporting whole
    /// tables, importing rows), it uses the inherited dba for raw SQL.
    /// </summary>
    public class ESSyncQueueRepo:BOSet
    {
        /// <summary>
        /// Stays null until checkNfs runs, so every method that uploads, downloads or lists files
        /// calls checkNfs before it touches this field.
        /// </summary>
        NFS_Cmd m_nfsCmd;
        /// <summary>
        /// Asks NFSCmd to prepare its command object for this connection state, then copies the
        /// static g_oNFSCmd into the field. Every instance that calls this ends up pointing at
        /// whatever object that static holds after the call.
        /// </summary>
        private void checkNfs()
        {
            NFSCmd.GetNFSCmd(this.m_oConnState);
            m_nfsCmd = NFSCmd.g_oNFSCmd;
        }

        #region set xml
        /// <summary>
        /// One document serves three jobs in turn: building export files, parsing the remote
        /// directory listing, and loading downloaded import files. Each job replaces the contents
        /// left by the one before.
        /// </summary>
        private XmlDocument _xmlDoc = new XmlDocument();
        /// <summary>
        /// Points at the "Root" element of whatever _xmlDoc currently holds. newNode calls from
        /// recordExportCol append under it, and ReadSyncDataFile re-points it after each Load.
        /// </summary>
        private XmlElement _xmlRoot;
        

        #endregion
        #region others clses
        /// <summary>
        /// Lets recordExportUpd and deleteExistedWorkItem look up the data tables that belong to a
        /// report template id; its results are cached in the dictionary below.
        /// </summary>
        ESRtTableRepo m_oESRtTableRepo = new ESRtTableRepo();
        /// <summary>
        /// Cache of table lists keyed by RtId, filled by getRtTables. Nothing in this class removes
        /// entries, so a list loaded once is reused for the life of the instance.
        /// </summary>
        Dictionary<string, ESRtTables> m_dctRtUsedInQueue = new Dictionary<string, ESRtTables>();
        /// <summary>
        /// Fetches picture and link files to a local folder on export, and stores downloaded files
        /// back against a case on import.
        /// </summary>
        ESCasePic m_oESCasePic = new ESCasePic();
        cRepCaseRepo m_oRcRepo = new cRepCaseRepo();
        /// <summary>
        /// Reset to false for each sub-server group in ExportDataTab. The first recordExportUpd
        /// call then wipes the local PicLink folder once, and later records of the same group add
        /// their files beside the earlier ones.
        /// </summary>
        private bool m_picLinkCleared;
        #endregion
        #region 初始化

        /// <summary>
        /// Init_ must run first so the field lists exist before any row access. The Root element
        /// created here is not attached to _xmlDoc; export calls newXmlDoc, which creates and
        /// appends a fresh one.
        /// </summary>
        public ESSyncQueueRepo()
        {
            Init_();
            _xmlRoot = _xmlDoc.CreateElement("Root");
        }

        /// <summary>
        /// Connects the base first so a connection exists, then makes the three helper repositories
        /// join this object's transaction. Their reads and writes then run on the same work as the
        /// queue table.
        /// </summary>
        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey ="")
        {
            base.Connect(st, otherDB, localDbKey);
            this.m_oESRtTableRepo.JoinTrans(this);
            this.m_oESCasePic.JoinTrans(this);
            this.m_oRcRepo.JoinTrans(this);
            
        }

        /// <summary>
        /// The helpers join this object rather than x, so they follow whatever transaction this
        /// object has just joined.
        /// </summary>
        public void JoinTrans(BaseDBOperator x)
        {
            base.JoinTrans(x);
            this.m_oESRtTableRepo.JoinTrans(this);
            this.m_oESCasePic.JoinTrans(this);
            this.m_oRcRepo.JoinTrans(this);
        }

        /// <summary>
        /// Declares the main table and an identical backup sub-table. The column names and their
        /// order must stay in step with the INSERT ... SELECT column lists in toBakById and ToBak,
        /// and with getInstFromMain and setInstToMain. QueueId is the only field added with the
        /// last argument true in both tables.
        /// </summary>
        protected override void Init_()
        {
            this.SetMainTable("ES_SyncQueue", "", "", "", "");
            AddFldInMain("QueueId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInMain("SubServerId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInMain("Type", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInMain("Op", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInMain("DB", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
            AddFldInMain("RtId", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
            AddFldInMain("RcId", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
            AddFldInMain("WiId", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
            AddFldInMain("WftId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInMain("BackData", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000, false);
            AddFldInMain("NextWfts", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false);
            AddFldInMain("UndoNext", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInMain("CreateBySubServerNo", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);

            // The backup table is only written by the raw INSERT ... SELECT statements further
            // down, not through the field-list API.
            this.AddSubTable("ES_SyncQueue_bak", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many);
            AddFldInSub("ES_SyncQueue_bak", "QueueId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInSub("ES_SyncQueue_bak", "SubServerId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInSub("ES_SyncQueue_bak", "Type", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInSub("ES_SyncQueue_bak", "Op", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInSub("ES_SyncQueue_bak", "DB", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
            AddFldInSub("ES_SyncQueue_bak", "RtId", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
            AddFldInSub("ES_SyncQueue_bak", "RcId", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
            AddFldInSub("ES_SyncQueue_bak", "WiId", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
            AddFldInSub("ES_SyncQueue_bak", "WftId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInSub("ES_SyncQueue_bak", "BackData", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000, false);
            AddFldInSub("ES_SyncQueue_bak", "NextWfts", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false);
            AddFldInSub("ES_SyncQueue_bak", "UndoNext", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInSub("ES_SyncQueue_bak", "CreateBySubServerNo", CLDBCommon.ESDataTypes.adVarWChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
        }
        /// <summary>
        /// Left empty: rows are mapped by the explicit getInstFromMain and setInstToMain helpers
        /// instead.
        /// </summary>
        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }


        /// <summary>
        /// Copies row r of the MainTable into o, casting the stored integers back to the queue
        /// enums. UndoNext is stored as an integer and only the value 1 becomes true; for example,
        /// 0 and 2 both read as false.
        /// </summary>
        private void getInstFromMain(ref ESSyncQueue o, int r = 0)
        {
            o.QueueId = MainTable.GetFldValue<int>("QueueId", r);
            o.SubServerId = MainTable.GetFldValue<int>("SubServerId", r);
            o.Type = MainTable.GetFldValue<CESEnum_SyncQueueType>("Type", r);
            o.Op = MainTable.GetFldValue<CESEnum_SyncQueueOp>("Op", r);
            o.DB = MainTable.GetFldValue<string>("DB", r);
            o.RtId = MainTable.GetFldValue<string>("RtId", r);
            o.RcId = MainTable.GetFldValue<string>("RcId", r);
            o.WiId = MainTable.GetFldValue<string>("WiId", r);
            o.WftId = MainTable.GetFldValue<int>("WftId", r);
            o.BackData = MainTable.GetFldValue<string>("BackData", r);
            o.NextWfts = MainTable.GetFldValue<string>("NextWfts", r);
            o.UndoNext = MainTable.GetFldValue<int>("UndoNext", r) == 1;
            o.CreateBySubServerNo = MainTable.GetFldValue<string>("CreateBySubServerNo", r);
        }
        /// <summary>
        /// Writes o into row r. Enums are stored as their integer values and UndoNext as 1 or 0,
        /// the inverse of getInstFromMain. QueueId goes through a different SetFldValue overload
        /// that takes the value twice.
        /// </summary>
        private void setInstToMain(ESSyncQueue o, int r = 0)
        {
            this.MainTable.SetFldValue("QueueId", o.QueueId, o.QueueId, r);
            this.MainTable.SetFldValue("SubServerId", o.SubServerId, r);
            this.MainTable.SetFldValue("Type", (int)o.Type, r);
            this.MainTable.SetFldValue("Op", (int)o.Op, r);
            this.MainTable.SetFldValue("DB", o.DB, r);
            this.MainTable.SetFldValue("RtId", o.RtId, r);
            this.MainTable.SetFldValue("RcId", o.RcId, r);
            this.MainTable.SetFldValue("WiId", o.WiId, r);
            this.MainTable.SetFldValue("WftId", o.WftId, r);
            this.MainTable.SetFldValue("BackData", o.BackData, r);
            this.MainTable.SetFldValue("NextWfts", o.NextWfts, r);
            this.MainTable.SetFldValue("UndoNext", o.UndoNext?1:0, r);
            this.MainTable.SetFldValue("CreateBySubServerNo", o.CreateBySubServerNo, r);
        }

        /// <summary>
        /// 插入到备份表
        /// 并删除已记录
        /// 传入参数ids 为以,分隔的queueId字符串。
        /// 传入参数ids 为空时返回成功
        /// </summary>
        /// <param name="ids"></param>
        /// <returns>true: 已删除成功 false: 操作失败</returns>
        private bool toBakById(string ids)
        {
            // No SQL runs and nothing is committed on this path, so a caller with no handled
            // records leaves the transaction untouched.
            if (string.IsNullOrEmpty(ids))
            {
                return true;
            }

            string sql;
            string cond = "";
            try
            {
                sql = "insert into ES_SyncQueue_bak";
                sql += "(QueueId,SubServerId,Type,Op,DB,RtId,RcId,WiId,WftId,BackData,NextWfts,UndoNext,CreateBySubServerNo)";
                sql += " select";
                sql += " QueueId,SubServerId,Type,Op,DB,RtId,RcId,WiId,WftId,BackData,NextWfts,UndoNext,CreateBySubServerNo";
                sql += " From ES_SyncQueue";
                sql += " where {0}";
                cond = "";
                // Each id is appended to cond with " or " as the separator. For example, ids "5,9"
                // give a condition matching QueueId=5 or QueueId=9, and the ids go into the SQL
                // text as given.
                foreach (string id in ids.Split(','))
                {
                    Pubfunc.f_appItemToList("QueueId=" + id, ref cond, " or ");
                }
                // The same cond is used by the insert here and by the delete below, so exactly the
                // rows that were copied are the ones removed.
                sql = string.Format(sql,cond);

                // The copy runs before the delete. If the copy fails, the method returns before
                // anything is deleted, so no queue row is lost without a backup.
                if (!dba.ExecSql(ref sql))
                {
                    SetErr(dba.errDescription, dba.errNumber);
                    return false;
                }
                sql = "delete from ES_SyncQueue where {0}";
                sql = string.Format(sql, cond);
                if (!dba.ExecSql(ref sql))
                {
                    SetErr(dba.errDescription, dba.errNumber);
                    return false;
                }
                // Commits the work pending on dba, which includes anything done earlier on the
                // same transaction, not only these two statements.
                bool ok = dba.CommitTrans();
                if (!ok)
                {
                    SetErr(dba.errDescription, dba.errNumber);
                }

                return ok;
            }
            catch (Exception err)
            {
                SetErr(err);
                return false;
            }

        }
        /// <summary>
        /// 插入到备份表
        /// 并删除已记录
        /// </summary>
        /// <param name="db"></param>
        /// <param name="type"></param>
        /// <returns>true: 已删除成功 false: 操作失败</returns>
        public bool ToBak(string db,CESEnum_SyncQueueType type)
        {
            // Moves every queue row with the given DB and Type into the backup table, then deletes
            // those rows and commits.
            try
            {
                string strSql = "insert into ES_SyncQueue_bak";
                strSql += "(QueueId,SubServerId,Type,Op,DB,RtId,RcId,WiId,WftId,BackData,NextWfts,UndoNext,CreateBySubServerNo)";
                strSql += " select";
                strSql += " QueueId,SubServerId,Type,Op,DB,RtId,RcId,WiId,WftId,BackData,NextWfts,UndoNext,CreateBySubServerNo";
                strSql += " From ES_SyncQueue";
                strSql += " where DB=? and Type=?";
                // Both statements use placeholders in the order DB, then Type, so the same
                // parameter set serves the insert and the delete.
                cESParams prms = new cESParams();
                prms.SetText(0, "DB", db);
                prms.SetInt(1, "Type", (int)type);
                if (!dba.ExecSql(ref strSql, prms))
                {
                    SetErr(dba.errDescription, dba.errNumber);
                    return false;
                }
                // Runs only after the copy succeeded, for the same reason as in toBakById.
                strSql = "delete from ES_SyncQueue where DB=? and Type=?";
                if (!dba.ExecSql(ref strSql, prms))
                {
                    SetErr(dba.errDescription, dba.errNumber);
                    return false;
                }
                bool ok = dba.CommitTrans();
                if (!ok)
                {
                    SetErr(dba.errDescription, dba.errNumber);
                }
                return ok;
            }
            catch (Exception err)
            {
                SetErr(err);
                return false;
            }
        }

        /// <summary>
        /// Deletes all queue rows of one Type through the base field-list API inside a transaction.
        /// It returns false and records the error instead of throwing.
        /// </summary>
        public bool Delete( CESEnum_SyncQueueType type)
        {
            // Passed by ref to BeginTrans, CommitTrans and EndTrans so the three calls share one
            // transaction marker. EndTrans runs in finally on every path, including the early
            // returns.
            bool transPop = false;
            try
            {
                this.ClearFilter();
                MainTable.SetFilter("Type", (int)type);
                BeginTrans(ref transPop);
                // Called after the Type filter is set, so it works on the filtered rows of the
                // main table.
                if (!Delete(true))
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
                if (!CommitTrans(ref transPop))
                {
                    return false;
                }
                return true;
            }
            catch (Exception err)
            {
                SetErr("Error in ESSyncQueueRepo.Delete:" + err.Message, CESEnum_ErrType.Customed );
                return false;
            }
            finally
            {
                EndTrans(transPop);
            }
        }

        /// <summary>
        /// 获取队列项
        /// </summary>
        public ESSyncQueues GetList( CESEnum_SyncQueueType type)
        {
            try
            {
                // Clears values and filters left by earlier calls on this instance, so only the
                // Type filter applies.
                this.ClearValuesAndFilter();
                MainTable.SetFilter("Type", (int)type);
                // Sorting by SubServerId and then QueueId keeps each sub server's entries together
                // and in creation order. ExportDataTab writes records into its files in this
                // order.
                if (!MainTable.GetList(true, "", "SubServerId,QueueId"))
                {
                    SetErr(MainTable.ErrInfo);
                    return null;
                }

                ESSyncQueues lst = new ESSyncQueues();
                ESSyncQueue o;
                for (int r = 0; r < MainTable.RecordNum; r++)
                {
                    o = new ESSyncQueue();
                    this.getInstFromMain(ref o, r);
                    // Keyed by the QueueId text, so each entry is found by its id.
                    lst.Add(o.QueueId.ToString(), o, o.QueueId);
                }
                return lst;
            }
            catch (Exception err)
            {
                SetErr("Error in ESSyncQueueRepo.GetList:" + err.Message, CESEnum_ErrType.Customed );
                return null;
            }
        }

        
        /// <summary>
        /// Reserves idsCount consecutive ids with one GetSysId call and numbers the items from the
        /// returned start. For example, three items with a start of 100 get 100, 101 and 102 in
        /// rows 0, 1 and 2. Any QueueId already set on an item is overwritten. An empty list skips
        /// the reservation but still calls Add. A failure throws rather than returning false.
        /// </summary>
        public void Add(ESSyncQueues l)
        {
            int r = 0;
            int idsCount = l.Count;
            int qid = 0;
            if (idsCount > 0)
            {
                qid = DBHelper.GetSysId(this.m_oConnState, CESEnum_SysId.SysIdQueueId, idsCount);
                foreach (ESSyncQueue o in l)
                {
                    o.QueueId = qid;
                    setInstToMain(o, r);
                    qid += 1;
                    r += 1;
                }
            }
            if (!Add(true, "", true))
            {
                this.ThrowError(MainTable.ErrInfo);
            }
        }
        /// <summary>
        /// Keeps a QueueId that is already non-zero and reserves one new id only when it is 0,
        /// which is always the case for records built by recordImport. The row is always written at
        /// index 0.
        /// </summary>
        private void add(ESSyncQueue o)
        {
            if (o.QueueId == 0)
            {
                o.QueueId = DBHelper.GetSysId(this.m_oConnState, CESEnum_SysId.SysIdQueueId, 1);
            }
            setInstToMain(o);
            if (!Add(true, "", true))
            {
                this.ThrowError(MainTable.ErrInfo);
            }
        }
        #endregion

        #region export/import
        #region xml operators
        /// <summary>
        /// RemoveAll drops everything the document held, including a loaded import file or
        /// directory listing. Each sub server's export therefore starts with an empty document and
        /// a fresh Root.
        /// </summary>
        private void newXmlDoc()
        {
            this._xmlDoc.RemoveAll();
            this._xmlRoot = this._xmlDoc.CreateElement("Root");
            this._xmlDoc.AppendChild(this._xmlRoot);
        }

        /// <summary>
        /// Returns true with nothing uploaded when no WaitExport rows exist, and false when the
        /// list cannot be read. Any exception from a helper or ThrowError is caught below and
        /// turned into false, so the queue rows are only backed up after every group has been
        /// processed.
        /// </summary>
        public bool ExportDataTab(ESSyncSetting s)
        {
            try
            {
                ESSyncQueues lst = this.GetList(CESEnum_SyncQueueType.WaitExport);
                if (lst == null)
                {
                    return false;
                }
                if (lst.Count == 0)
                {
                    return true;
                }

                // lst 按子机构分类
                int lastSubServerId = 0;
                // Both branches end up adding o to the entry for o.SubServerId, because the first
                // branch only runs when lastSubServerId equals it. For example, rows with
                // SubServerId 0, 0, 2 give the keys 0 and 2, holding two entries and one entry.
                Dictionary<int, ESSyncQueues> lstBySub = new Dictionary<int, ESSyncQueues>();
                foreach (ESSyncQueue o in lst)
                {
                    if (lastSubServerId == o.SubServerId)
                    {
                        if (!lstBySub.ContainsKey(lastSubServerId))
                        {
                            lstBySub.Add(lastSubServerId, new ESSyncQueues());
                        }
                        lstBySub[lastSubServerId].Add(o.QueueId.ToString(), o, o.QueueId);
                    }
                    else
                    {
                        if (!lstBySub.ContainsKey(o.SubServerId))
                        {
                            lstBySub.Add(o.SubServerId, new ESSyncQueues());
                        }
                        lstBySub[o.SubServerId].Add(o.QueueId.ToString(), o, o.QueueId);
                    }
                    lastSubServerId = o.SubServerId;
                }

                // Prepared once before the loop, since every group uploads through the same
                // object.
                checkNfs();
                foreach (int subServer in lstBySub.Keys)
                {
                    // Each group gets its own document and its own PicLink clearing, so files and
                    // records from different sub servers are never mixed.
                    newXmlDoc();
                    m_picLinkCleared = false;
                    lst = lstBySub[subServer];
                    XmlElement recNode;
                    foreach (ESSyncQueue o in lst)
                    {
                        recNode = recordExportCol(o.QueueId, o.SubServerId, o.Op, o.DB, o.CreateBySubServerNo);
                        // Add, Upd, FstDo, Do and Bak carry full record data. Del carries only its
                        // template and case ids. Undo and Repear carry the work item and UndoNext.
                        // DelProc and StopProc carry the case id. Any other op gets only the
                        // common attributes written by recordExportCol.
                        switch (o.Op)
                        {
                            case CESEnum_SyncQueueOp.Add:
                            case CESEnum_SyncQueueOp.Upd:
                            case CESEnum_SyncQueueOp.FstDo:
                            case CESEnum_SyncQueueOp.Do:
                            case CESEnum_SyncQueueOp.Bak:
                                recordExportUpd(recNode, o);
                                break;
                            case CESEnum_SyncQueueOp.Del:
                                recordExportDel(recNode, o.RtId, o.RcId);
                                break;
                            case CESEnum_SyncQueueOp.Undo:
                            case CESEnum_SyncQueueOp.Repear:
                                recordExportUndo(recNode, o.WiId, o.UndoNext);
                                break;
                            case CESEnum_SyncQueueOp.DelProc:
                            case CESEnum_SyncQueueOp.StopProc:
                                recordExportDelProc(recNode, o.RcId);
                                break;
                        }
                    }
                    string subId = "";
                    // For a publisher, the file is addressed to the sub server's number. A group
                    // whose id is not in s.SubServers is skipped, and no file is written or
                    // uploaded for it.
                    if (s.SyncRole == CESEnum_SyncRole.Publisher)
                    {
                        if (!s.SubServers.ContainsId(subServer))
                        {
                            continue;
                        }
                        subId = s.SubServers.ItemById(subServer).SubServerNo;
                    }
                    else
                    {
                        // For a subscriber, every group is labelled with its own SubServerNo.
                        subId = s.SubServerNo;
                    }
                    // Produces names such as publisher_<SubServerNo>_<timestamp>, or
                    // subscriber_... for a subscriber. ReadSyncDataFile selects files on the
                    // "publisher" text and the SubServerNo, so this format must stay in step with
                    // that filter.
                    string fileNameNoExt = (s.SyncRole == CESEnum_SyncRole.Publisher ? "publisher" : "subscriber") + "_" + subId+"_" + Pubfunc.GetTimeStamp();
                    string fileName = fileNameNoExt + ".xml";
                    string localFile = Pubfunc.FileSpec(AppDomain.CurrentDomain.BaseDirectory, fileName);
                    // Removes any leftover file of the same name so Save writes a fresh file.
                    if (System.IO.File.Exists(localFile))
                    {
                        System.IO.File.Delete(localFile);
                    }

                    this._xmlDoc.Save(localFile);

                    // The remote file goes to RootPath/AppData/<DB>/<fileName>, joined with the
                    // local platform's separator. ReadSyncDataFile lists and downloads from the
                    // same folder.
                    string remoteFile = s.DistServer.RootPath+System.IO.Path.DirectorySeparatorChar+"AppData" + System.IO.Path.DirectorySeparatorChar + s.DB + System.IO.Path.DirectorySeparatorChar + fileName;
                    int transferred = 0;
                    // If the upload fails, the local copy is removed and ThrowError is called. The
                    // outer catch turns this into false, so ToBak is not reached and the rows stay
                    // queued for the next run.
                    if (!m_nfsCmd.Upload(s.DistServer.DistServerIp, s.DistServer.DistServerPort, s.DistServer.WinLogin, s.DistServer.WinPwd, localFile, remoteFile, false, ref transferred))
                    {
                        if (System.IO.File.Exists(localFile))
                        {
                            System.IO.File.Delete(localFile);
                        }

                        ThrowError(GetErrMsg(43700) + ": " + m_nfsCmd.ErrDesc);
                    }
                    // delete origin file
                    if (System.IO.File.Exists(localFile))
                    {
                        System.IO.File.Delete(localFile);
                    }

                    // 复制备图连接
                    string localPicLinkPath = Pubfunc.FileSpec(AppDomain.CurrentDomain.BaseDirectory, "PicLink");
                    // The PicLink folder exists only when recordExportUpd fetched pictures or
                    // links for this group.
                    if (System.IO.Directory.Exists(localPicLinkPath))
                    {
                        // Renames PicLink to the XML file's base name. The reader later downloads
                        // the folder at the XML's remote path without ".xml", so the two names
                        // must match.
                        System.IO.Directory.Move(localPicLinkPath, Pubfunc.FileSpec(AppDomain.CurrentDomain.BaseDirectory,  fileNameNoExt));
                        localPicLinkPath = Pubfunc.FileSpec(AppDomain.CurrentDomain.BaseDirectory, fileNameNoExt);
                        string remotePicLink = s.DistServer.RootPath +System.IO.Path.DirectorySeparatorChar+ "AppData"+System.IO.Path.DirectorySeparatorChar + s.DB;
                        // Uploads into the DB folder that holds the XML. A failure removes the
                        // local folder and raises the same error as a failed file upload.
                        if (!m_nfsCmd.UploadFolder(s.DistServer.DistServerIp, s.DistServer.DistServerPort, s.DistServer.WinLogin, s.DistServer.WinPwd, localPicLinkPath, remotePicLink, false, 0, ref transferred))
                        {
                            if (System.IO.Directory.Exists(localPicLinkPath))
                            {
                                System.IO.Directory.Delete(localPicLinkPath, true);
                            }

                            ThrowError(GetErrMsg(43700) + ": " + m_nfsCmd.ErrDesc);
                        }
                        // The local copy is removed after a successful upload, so the next group
                        // starts without a PicLink folder.
                        if (System.IO.Directory.Exists(localPicLinkPath))
                        {
                            System.IO.Directory.Delete(localPicLinkPath, true);
                        }
                    }
                }

                // 记录到备份表
                if (!this.ToBak(s.DB, CESEnum_SyncQueueType.WaitExport))
                {
                    // ToBak moves every WaitExport row whose DB equals s.DB and commits. The
                    // grouping above did not filter on DB.
                    return false;
                }

                return true;

            }
            catch (Exception err)
            {
                SetErr(err);
                return false;
            }
           
        }

        /// <summary>
        /// Loads the table list of a template id once through GetRtTablesOnRt and serves later
        /// calls from m_dctRtUsedInQueue. A null result is reported through ThrowError with the
        /// helper's error.
        /// </summary>
        private ESRtTables getRtTables(string rtId)
        {
            ESRtTables rts;

            if (!m_dctRtUsedInQueue.ContainsKey(rtId))
            {
                rts = m_oESRtTableRepo.GetRtTablesOnRt(rtId, false);
                if (rts == null)
                {
                    ThrowError( m_oESRtTableRepo.ErrInfo);
                }
                this.m_dctRtUsedInQueue.Add(rtId, rts);
            }
            else
            {
                rts = m_dctRtUsedInQueue[rtId];
            }
            return rts;
        }
        /// <summary>
        /// Appends a new Rec element under the current root with the attributes every op carries.
        /// Op is written as its integer value, which recordImport casts back.
        /// </summary>
        private XmlElement recordExportCol(int queueId, int subServerId, CESEnum_SyncQueueOp op,string db,string createBySubServerNo)
        {
            XmlElement recNode = newNode(this._xmlRoot, "Rec");
            recNode.SetAttribute("QueueId", queueId.ToString());
            recNode.SetAttribute("SubServerId", subServerId.ToString());
            recNode.SetAttribute("Op", ((int)op).ToString());
            recNode.SetAttribute("DB", db);
            recNode.SetAttribute("CreateBySubServerNo", createBySubServerNo);
            return recNode;
        }
        /// <summary>
        /// Writes the record attributes and then, unless the op is Bak, a DataTables element. It
        /// holds one child per data table plus the case, work-item, picture and link tables, each
        /// row as a Data element. getRtTables runs first even for Bak, so an unknown RtId fails the
        /// export in every case.
        /// </summary>
        private void recordExportUpd(XmlElement recNode, ESSyncQueue o)
        {
            ESRtTables rts = getRtTables(o.RtId);

            recNode.SetAttribute("RtId", o.RtId);
            recNode.SetAttribute("RcId", o.RcId);
            recNode.SetAttribute("WiId", o.WiId);
            recNode.SetAttribute("WftId", o.WftId.ToString());
            recNode.SetAttribute("BackData", o.BackData);
            recNode.SetAttribute("NextWfts", o.NextWfts);
            recNode.SetAttribute("UndoNext", o.UndoNext?"1":"0");
            // A Bak record needs only the attributes above; recordImport handles no data for it
            // and ImportDataTab acts on the ids alone.
            if (o.Op == CESEnum_SyncQueueOp.Bak)
            {
                return;
            }
            XmlElement datTabsNode = newNode(recNode, "DataTables");
            XmlElement oneTableNode, oneRecNode;
            
            string oneSql;
            cESParams oneParams;
            string fldName;
            CLDBCommon.IESRecordset rst;
            object fldVal;
            string picNoList = "";
            string linkNoList = "";
            CESEnum_BaseType fldBaseType;
            CLDBCommon.ESDataTypes fldDataType;
            // A record that has a WiId exports the work-item copies of the data tables (name plus
            // "_wi") and filters them by both case and work item. Without a WiId it reads the base
            // tables by case only.
            bool underWi = !string.IsNullOrEmpty(o.WiId);
            int k;
            // exec every table
            foreach (ESRtTable rt1 in rts)
            {
                string oneTableName = rt1.Name;
                if (underWi)
                {
                    oneTableName += "_wi";
                }
                Dictionary<string, string> props = new Dictionary<string, string>();
                // The table's Style is stored as an integer attribute on the table element.
                props.Add("style", ((int)rt1.Style).ToString());
                
                oneTableNode = newNode(datTabsNode, oneTableName, props);
                oneParams = new cESParams();
               
                // The table name is taken from the template definition and put into the SQL text,
                // while the ids go in as parameters.
                oneSql = "select * from " + oneTableName + " where ExcelServerRcId=?";
                oneParams.SetText(0, "ExcelServerRcId", o.RcId);
                if (underWi)
                {
                    oneSql +=  " and ExcelServerWiId=?";
                    oneParams.SetText(1, "ExcelServerWiId", o.WiId);
                }
                rst = dba.ExecQuery(oneSql, oneParams);
                using (rst)
                {

                    while (!rst.eof)
                    {
                        oneRecNode = newNode(oneTableNode, "Data");
                        for (k = 0; k < rst.fieldCount; k++)
                        {
                            fldName = rst.get_fieldName(k);
                            fldDataType = rst.get_fieldType(k);
                            fldVal = rst.get_fields(k);
                            // Null values become empty strings so ToString can be called, which
                            // means an exported null and an exported empty string look the same on
                            // import.
                            if (fldVal == null)
                            {
                                fldVal = "";
                            }
                            // Columns defined in the template take their base type from the
                            // definition, and other columns derive it from the database type.
                            // Non-empty picture values are added to picNoList and link values to
                            // linkNoList as comma-separated lists. For example, two picture cells
                            // "P1" and "P2" give "P1,P2".
                            if (rt1.Fields.ContainsKey(fldName))
                            {
                                fldBaseType = rt1.Fields.Item(fldName).BaseType;
                                if (rt1.Fields.ContainsKey(fldName)
                                    && !string.IsNullOrEmpty(fldVal.ToString()))
                                {
                                    if (rt1.Fields.Item(fldName).BaseType == CESEnum_BaseType.esBaseTypePic)
                                    {
                                        Pubfunc.f_appItemToList(fldVal.ToString(), ref picNoList, ",");
                                    }
                                    else if (rt1.Fields.Item(fldName).BaseType == CESEnum_BaseType.esBaseTypeLink)
                                    {
                                        Pubfunc.f_appItemToList(fldVal.ToString(), ref linkNoList, ",");
                                    }
                                }

                            }
                            else
                            {
                                fldBaseType = DBHelper.DataType2BaseType(fldDataType);

                            }


                            // Each column becomes an element named after the column, with val,
                            // baseType and dataTypes attributes, which recordImport reads back.
                            // XmlDocument.CreateElement throws if a column name is not a valid XML
                            // name.
                            newNode(oneRecNode, fldName, 
                                new Dictionary<string, string>() { 
                                    {"val",fldVal.ToString() },
                                    {"baseType",((int)fldBaseType).ToString()},
                                    {"dataTypes",((int)fldDataType).ToString()}
                                }
                                );
                        }

                        rst.MoveNext();
                    }
                }

            }


            // case repCase table
            oneTableNode = newNode(datTabsNode, "ES_RepCase");
            // The case header rows are exported by RcId and typed from their database types only.
            oneParams = new cESParams();
            oneSql = "select * from ES_RepCase where RcId=?";
            oneParams.SetText(0, "RcId", o.RcId);
            rst = dba.ExecQuery(oneSql, oneParams);
            using (rst)
            {

                while (!rst.eof)
                {
                    oneRecNode = newNode(oneTableNode, "Data");
                    for (k = 0; k < rst.fieldCount; k++)
                    {
                        fldVal = rst.get_fields(k);
                        if (fldVal == null)
                        {
                            fldVal = "";
                        }
                        fldName = rst.get_fieldName(k);
                        fldDataType = rst.get_fieldType(k);
                        fldBaseType = DBHelper.DataType2BaseType(fldDataType);
                        newNode(oneRecNode, fldName,
                            new Dictionary<string, string>() { 
                                {"val",fldVal.ToString() },
                                {"baseType",((int)fldBaseType).ToString()},
                                {"dataTypes",((int)fldDataType).ToString()}
                            }
                            );
                    }
                    rst.MoveNext();
                }
            }

            // workItem table
            if (underWi)
            {
                // Work-item rows are exported only when the record has a WiId, keyed by that WiId.
                oneTableNode = newNode(datTabsNode, "ES_WorkItem");
                oneParams = new cESParams();
                oneSql = "select * from ES_WorkItem where WiId=?";
                oneParams.SetText(0, "WiId", o.WiId);
                rst = dba.ExecQuery(oneSql, oneParams);
                using (rst)
                {
                    while (!rst.eof)
                    {
                        oneRecNode = newNode(oneTableNode, "Data");
                        for (k = 0; k < rst.fieldCount; k++)
                        {
                            fldVal = rst.get_fields(k);
                            if (fldVal == null)
                            {
                                fldVal = "";
                            }
                            fldName = rst.get_fieldName(k);
                            fldDataType = rst.get_fieldType(k);
                            fldBaseType = DBHelper.DataType2BaseType(fldDataType);
                            newNode(oneRecNode, fldName,
                                new Dictionary<string, string>() { 
                                    {"val",fldVal.ToString() },
                                    {"baseType",((int)fldBaseType).ToString()},
                                    {"dataTypes",((int)fldDataType).ToString()}
                                }
                                );
                        }
                        rst.MoveNext();
                    }

                }


                // done
                oneTableNode = newNode(datTabsNode, "ES_WiTodo_Done");
                // The done rows of the same work item follow. recordImport appends these on import
                // and does not delete existing ones first.
                oneParams = new cESParams();
                oneSql = "select * from ES_WiTodo_Done where WiId=?";
                oneParams.SetText(0, "WiId", o.WiId);
                rst = dba.ExecQuery(oneSql, oneParams);
                using (rst)
                {
                    while (!rst.eof)
                    {
                        oneRecNode = newNode(oneTableNode, "Data");
                        for (k = 0; k < rst.fieldCount; k++)
                        {
                            fldVal = rst.get_fields(k);
                            if (fldVal == null)
                            {
                                fldVal = "";
                            }
                            fldName = rst.get_fieldName(k);
                            fldDataType = rst.get_fieldType(k);
                            fldBaseType = DBHelper.DataType2BaseType(fldDataType);
                            newNode(oneRecNode, fldName,
                                new Dictionary<string, string>() { 
                                    {"val",fldVal.ToString() },
                                    {"baseType",((int)fldBaseType).ToString()},
                                    {"dataTypes",((int)fldDataType).ToString()}
                                }
                                );
                        }
                        rst.MoveNext();
                    }
                }
            }

            // case pics
            oneTableNode = newNode(datTabsNode, "ES_CasePic"); 
            // Picture rows of the case are exported by RcId. recordImport uses their SaveInto and
            // PicNo values to place the downloaded files.
            oneParams = new cESParams();
            oneSql = "select * from ES_CasePic where RcId=?";
            oneParams.SetText(0, "RcId", o.RcId);
            rst = dba.ExecQuery(oneSql, oneParams);
            using (rst)
            {
                while (!rst.eof)
                {
                    oneRecNode = newNode(oneTableNode, "Data");
                    for (k = 0; k < rst.fieldCount; k++)
                    {
                        fldVal = rst.get_fields(k);
                        if (fldVal == null)
                        {
                            fldVal = "";
                        }
                        fldName = rst.get_fieldName(k);
                        fldDataType = rst.get_fieldType(k);
                        fldBaseType = DBHelper.DataType2BaseType(fldDataType);
                        newNode(oneRecNode, fldName,
                            new Dictionary<string, string>() { 
                                {"val",fldVal.ToString() },
                                {"baseType",((int)fldBaseType).ToString()},
                                {"dataTypes",((int)fldDataType).ToString()}
                            }
                            );
                    }
                    rst.MoveNext();
                }
            }



            // case links
            oneTableNode = newNode(datTabsNode, "ES_CaseLink");
            // Link rows of the case are exported by RcId, matched on import through their LinkNo
            // value.
            oneParams = new cESParams();
            oneSql = "select * from ES_CaseLink where RcId=?";
            oneParams.SetText(0, "RcId", o.RcId);
            rst = dba.ExecQuery(oneSql, oneParams);
            using (rst)
            {
                while (!rst.eof)
                {
                    oneRecNode = newNode(oneTableNode, "Data");
                    for (k = 0; k < rst.fieldCount; k++)
                    {
                        fldVal = rst.get_fields(k);
                        if (fldVal == null)
                        {
                            fldVal = "";
                        }
                        fldName = rst.get_fieldName(k);
                        fldDataType = rst.get_fieldType(k);
                        fldBaseType = DBHelper.DataType2BaseType(fldDataType);
                        newNode(oneRecNode, fldName,
                            new Dictionary<string, string>() { 
                                {"val",fldVal.ToString() },
                                {"baseType",((int)fldBaseType).ToString()},
                                {"dataTypes",((int)fldDataType).ToString()}
                            }
                            );
                    }
                    rst.MoveNext();
                }

                // pics and links

                string tempPath = Pubfunc.FileSpec(AppDomain.CurrentDomain.BaseDirectory, "PicLink") + System.IO.Path.DirectorySeparatorChar;
                // The folder is wiped only before the first record of a sub-server group. The flag
                // is then set, so later records add to the same folder, which ExportDataTab
                // renames and uploads.
                if (!m_picLinkCleared && System.IO.Directory.Exists(tempPath))
                {
                    System.IO.Directory.Delete(tempPath, true);
                }
                m_picLinkCleared = true;
                Dictionary<string, string> pics = new Dictionary<string, string>();
                Dictionary<string, string> links = new Dictionary<string, string>();
                if (!string.IsNullOrEmpty(picNoList))
                {
                    // The returned dictionaries are read as number-to-local-path maps. Their keys
                    // become the File no attribute and their values give the file name.
                    pics = m_oESCasePic.GetPicsToLocal(picNoList, tempPath);
                }

                if (!string.IsNullOrEmpty(linkNoList))
                {
                    links = m_oESCasePic.GetLinksToLocal(linkNoList, tempPath);
                }
                string guid;
                // A Files element is written only if at least one picture or link was fetched.
                // recordImport finds each file by looking up Files/File with a matching no
                // attribute.
                if (pics.Count > 0 || links.Count > 0)
                {
                    guid = "";
                    XmlElement filesNode = newNode(recNode, "Files");
                    foreach (string oneNo in pics.Keys)
                    {
                        newNode(filesNode, "File",
                            new Dictionary<string, string>() { 
                                { "no",oneNo},
                                { "picOrLink",((int)CESEnum_PicOrLink.ePic).ToString()},
                                { "fileName",Pubfunc.GetPureFileName(pics[oneNo],ref guid)}
                            });
                    }
                    foreach (string oneNo in links.Keys)
                    {
                        newNode(filesNode, "File", 
                            new Dictionary<string, string>() { 
                                { "no",oneNo},
                                { "picOrLink",((int)CESEnum_PicOrLink.eLink).ToString()},
                                { "fileName",Pubfunc.GetPureFileName(links[oneNo],ref guid)}
                            });
                    }

                }
            }
        }
        /// <summary>
        /// A delete record needs only the template and case ids.
        /// </summary>
        private void recordExportDel(XmlElement recNode, string rtId, string rcId)
        {
            recNode.SetAttribute("RtId", rtId);
            recNode.SetAttribute("RcId", rcId);
        }
        /// <summary>
        /// Undo and Repear records carry the work item id and UndoNext as 1 or 0.
        /// </summary>
        private void recordExportUndo(XmlElement recNode, string wiId,bool undoNext)
        {
            recNode.SetAttribute("WiId", wiId);
            recNode.SetAttribute("UndoNext", (undoNext?1:0).ToString());
        }
        /// <summary>
        /// Delete-process and stop-process records carry only the case id.
        /// </summary>
        private void recordExportDelProc(XmlElement recNode, string rcId)
        {
           
            recNode.SetAttribute("RcId", rcId);
        }

        /// <summary>
        /// Creates the element in _xmlDoc, since elements must belong to the document they are
        /// appended into. It then attaches the element to parent and copies any attributes onto it.
        /// </summary>
        private XmlElement newNode(XmlElement parent,string nodeName, Dictionary<string, string> props = null)
        {
            XmlElement node = this._xmlDoc.CreateElement(nodeName);
            parent.AppendChild(node);
            if (props != null)
            {
                setNodeProps(node, props);
            }
            return node;
        }
        /// <summary>
        /// Sets one attribute per dictionary entry. An existing attribute of the same name is
        /// replaced.
        /// </summary>
        private XmlElement setNodeProps(XmlElement node, Dictionary<string, string> props)
        {
            foreach(string nm in props.Keys)
            {
                node.SetAttribute(nm, props[nm]);
            }
            return node;
        }
        #endregion

        /// <summary>
        /// Lists the remote DB folder, then processes matching files one at a time. Each file is
        /// downloaded, its records are imported in their own transaction, and the remote copies are
        /// deleted only after a successful commit. The first failure sets the error and returns
        /// false, leaving later files for the next run, while files committed earlier stay
        /// imported.
        /// </summary>
        public bool ReadSyncDataFile(ESSyncSetting s)
        {
            try
            {
                bool trancPop = false;
                int transferred = 0;
                string remoteFile="";
                string fileName = "";
                string path = AppDomain.CurrentDomain.BaseDirectory;
                // One random local file name is reused for every file in the listing, and it is
                // deleted after each file in the finally block.
                string localFileTemp = s.DB + Pubfunc.RandomNo() + ".xml";
                string localFileTempFull = Pubfunc.FileSpec(path, localFileTemp);
                string path1;

                checkNfs();
                path1 = s.DistServer.RootPath + System.IO.Path.DirectorySeparatorChar + "AppData" + System.IO.Path.DirectorySeparatorChar + s.DB;
                string fileList = this.m_nfsCmd.ListFile(s.DistServer.DistServerIp, s.DistServer.DistServerPort, s.DistServer.WinLogin, s.DistServer.WinPwd, path1);

                // An empty listing counts as failure only when an error number is set and the
                // description does not contain "No such". A missing remote folder therefore just
                // means there is nothing to import.
                if (string.IsNullOrEmpty(fileList))
                {
                    if (this.m_nfsCmd.ErrNumber != 0 && this.m_nfsCmd.ErrDesc.IndexOf("No such") == -1)
                    {
                        SetErr("Error in ReadSyncDataFile:" + this.m_nfsCmd.ErrDesc, CESEnum_ErrType.Customed);
                        return false;
                    }
                    return true;
                }

                // The listing is parsed as XML into the shared document, replacing any export
                // content. It is expected to hold a directory_list element with file children
                // carrying a name attribute.
                this._xmlDoc.LoadXml(fileList);
                XmlNode lstNode =  this._xmlDoc.SelectSingleNode("directory_list");
                if (lstNode == null)
                {
                    return true;
                }
                XmlNodeList fileNodes = lstNode.SelectNodes("file");
                if(fileNodes ==null)
                {
                    return true;
                }
                if (fileNodes.Count == 0)
                {
                    return true;
                }
                
                bool imported = false;
                string tempFolder = "";
                foreach (XmlNode fileNode in fileNodes)
                {
                    try
                    {
                        fileName = (fileNode as XmlElement).GetAttribute("name");
                        // A publisher skips files with "publisher" in the name, its own uploads. A
                        // subscriber takes only files with "publisher" and its SubServerNo in the
                        // name; for example, SubServerNo S01 accepts publisher_S01_<timestamp>.xml
                        // and skips any subscriber_ file.
                        if (fileName.IndexOf("publisher") > -1 && s.SyncRole == CESEnum_SyncRole.Publisher)
                        {
                            continue;
                        }
                        if (s.SyncRole == CESEnum_SyncRole.Subscriber
                            && (fileName.IndexOf("publisher") == -1 || fileName.IndexOf(s.SubServerNo) == -1))
                        {
                            continue;
                        }

                        // The local folder for the file's pictures and links is named after the
                        // file without ".xml", which matches how ExportDataTab names the uploaded
                        // folder.
                        tempFolder = Pubfunc.FileSpec(path, fileName.Replace(".xml", ""));
                        // A file name that would resolve outside the application folder, for
                        // example one containing "..", is skipped. tempFolder is blanked so
                        // finally does not delete that path.
                        if (!isInFolder(path, tempFolder))
                        {
                            tempFolder = "";
                            continue;
                        }
                        checkNfs();
                        string hdsIp=s.DistServer.DistServerIp;
                        int hdsPort=s.DistServer.DistServerPort;
                        string hdsUserId=s.DistServer.WinLogin;
                        string hdsUserPwd=s.DistServer.WinPwd;

                        remoteFile = s.DistServer.RootPath + System.IO.Path.DirectorySeparatorChar + "AppData" + System.IO.Path.DirectorySeparatorChar + s.DB + System.IO.Path.DirectorySeparatorChar + fileName;
                        // The file is downloaded under the shared temporary name, not its remote
                        // name, and any failure throws into the per-file catch.
                        if (!this.m_nfsCmd.Download(hdsIp, hdsPort, hdsUserId, hdsUserPwd, remoteFile, path, localFileTemp, false, ref transferred))
                        {
                            throw new ESProgException(43702, new string[1] { "(" + this.m_nfsCmd.ErrNumber + ")" + this.m_nfsCmd.ErrDesc });
                        }

                        // download folder of files
                        if (!this.m_nfsCmd.DownloadFolder(hdsIp, hdsPort, hdsUserId, hdsUserPwd, remoteFile.Replace(".xml", ""), path, false, 0, ref transferred)
                            && this.m_nfsCmd.ErrNumber != 0 && this.m_nfsCmd.ErrDesc.IndexOf("No such") == -1)
                        {
                            // A failed folder download is tolerated when no error number is set or
                            // the folder does not exist, which covers records that had no pictures
                            // or links.
                            throw new ESProgException(43702, new string[1] { "(" + this.m_nfsCmd.ErrNumber + ")" + this.m_nfsCmd.ErrDesc });
                        }

                        // Every Rec of the file is imported inside one transaction, and
                        // recordImport's own queue inserts join it. A failure in any record rolls
                        // back the whole file in the finally block's EndTrans.
                        this.BeginTrans(ref trancPop);
                        this._xmlDoc.Load(localFileTempFull);
                        this._xmlRoot = (XmlElement)this._xmlDoc.SelectSingleNode("Root");
                        XmlNodeList recs = this._xmlRoot.SelectNodes("Rec");
                        foreach (XmlElement rec in recs)
                        {
                            this.recordImport(rec,tempFolder, s);
                        }
                        // Only after a successful commit are the remote file and folder deleted. A
                        // missing remote folder is accepted, so a file without pictures still
                        // counts as done.
                        imported = this.CommitTrans(ref trancPop);
                        if (imported)
                        {
                            // delete original file
                            if (!this.m_nfsCmd.DelFile(hdsIp, hdsPort, hdsUserId, hdsUserPwd, remoteFile))
                            {
                                throw new Exception("(" + this.m_nfsCmd.ErrNumber + ")" + this.m_nfsCmd.ErrDesc);
                            }

                            if ( !this.m_nfsCmd.Rm(hdsIp, hdsPort, hdsUserId, hdsUserPwd, remoteFile.Replace(".xml", ""))
                                    &&  m_nfsCmd.ErrDesc.IndexOf("No such") ==-1)
                            {
                              throw new Exception("("+this.m_nfsCmd.ErrNumber+")"+this.m_nfsCmd.ErrDesc );
                            }
                        }
                        else
                        {
                            // A failed commit stops the whole loop with the accessor's error
                            // message.
                            SetErr( dba.errDescription,CESEnum_ErrType.Customed);
                            return false;
                        }
                    }
                    catch (Exception err)
                    {
                        // The finally block below still runs, removing local temporaries and
                        // ending the transaction before the false result leaves the method.
                        SetErr( err);
                        return false;
                    }
                    finally
                    {
                        // The temporary XML and the downloaded folder are removed whether the file
                        // succeeded or not. A blank tempFolder fails the Exists check and is left
                        // alone.
                        if (System.IO.File.Exists(localFileTempFull))
                        {
                            System.IO.File.Delete(localFileTempFull);
                        }
                        if (System.IO.Directory.Exists(tempFolder))
                        {
                            System.IO.Directory.Delete(tempFolder, true);
                        }
                        EndTrans(trancPop);
                    }
                }
                return true;
            }
            catch (Exception err)
            {
                SetErr(err);
                return false;
            }

        }

        /// <summary>
        /// Reads one Rec, writes its rows into the local tables for the data-carrying ops, and
        /// always ends by queuing a WaitImport entry, unless the record came from this same
        /// subscriber. Missing attributes fall back to empty strings or 0.
        /// </summary>
        private void recordImport(XmlElement rec,string folderName, ESSyncSetting s)
        {
            string rtId = Pubfunc.getNodeAttr(rec, "RtId", "");
            string rcId = Pubfunc.getNodeAttr(rec, "RcId", "");
            string wiId = Pubfunc.getNodeAttr(rec, "WiId", "");
            int wftId = Pubfunc.getNodeAttr(rec, "WftId", 0);
            string db = Pubfunc.getNodeAttr(rec, "DB", "");
            CESEnum_SyncQueueOp op =(CESEnum_SyncQueueOp) Pubfunc.getNodeAttr(rec, "Op", 0);
            string backData = Pubfunc.getNodeAttr(rec, "BackData", "");
            string nextWfs = Pubfunc.getNodeAttr(rec, "NextWfts", "");
            bool undoNext = Pubfunc.getNodeAttr(rec, "UndoNext", 0)==1;
            string createBySubServerNo = Pubfunc.getNodeAttr(rec, "CreateBySubServerNo", "");

            // if the data is created under the same subserver,ignored
            if (s.SyncRole == CESEnum_SyncRole.Subscriber
                && s.SubServerNo == createBySubServerNo)
            {
                // A subscriber drops records whose creator number equals its own, so changes it
                // sent out do not come back and get replayed on it.
                return;
            }


            string dataTables;
            XmlElement dataNode;
            CLDBCommon.ESDataTypes dataTypes;
            // Two parameter styles are needed: ES_ tables filter by RcId or WiId, while template
            // data tables filter by ExcelServerRcId or ExcelServerWiId.
            CLDBCommon.cESParams paramsDel = new cESParams();
            paramsDel.SetText(0, "RcId", rcId);
            CLDBCommon.cESParams paramsDel1 = new cESParams();
            paramsDel1.SetText(0, "ExcelServerRcId", rcId);
            bool tryToFindSameWiUnderWft = false;
            // judge if the workitem has been removed by some one:double send back occurs
            // and the wft id is still the same as the data that the sub server used for send back

            // 这里有一种情况下会重复：就是被加签的那个用户又送回
            // 那么修改一下，把是继续处理的才判断wft相同的情况
           
            if(wftId>0
                && op != CESEnum_SyncQueueOp.FstDo)
            {
                // For any op except FstDo with a positive WftId, this checks whether a waiting
                // work item already exists for the case under that task. If one does,
                // tryToFindSameWiUnderWft makes the row loop below skip inserting ES_WorkItem
                // rows, so no second waiting item is created.
                cWorkItemRepo wiRepo = new cWorkItemRepo();
                wiRepo.Connect(this.st);
                string wiIdExisted = this.findSameWiUnderWft( wiRepo, wftId, rcId, CESEnum_wiState.wiState_Wait);
                tryToFindSameWiUnderWft = !string.IsNullOrEmpty(wiIdExisted);
            }
            cESParams paramsDelWi2 = new cESParams();
            paramsDelWi2.SetText(0, "WiId", wiId);
            cESParams paramsDelWi3 = new cESParams();
            paramsDelWi3.SetText(0, "ExcelServerWiId", wiId);

            // Only Add, Upd, FstDo and Do write rows here. Every other op falls through to the
            // queue entry at the end without touching local data.
            switch (op)
            {
                #region Add Upd Do FstDo =》 (delete original rec and insert)

                case CESEnum_SyncQueueOp.Add:
                case CESEnum_SyncQueueOp.Upd:
                case CESEnum_SyncQueueOp.FstDo:
                case CESEnum_SyncQueueOp.Do:
                    dataNode = rec.SelectSingleNode("DataTables") as XmlElement;
                    // Each child of DataTables is a table element whose name is the target table,
                    // written by recordExportUpd.
                    foreach (XmlElement oneFullTableNode in dataNode.ChildNodes)
                    {
                        dataTables = oneFullTableNode.Name;
                        // Existing rows are deleted before the exported ones are inserted, except
                        // for es_witodo_done, whose rows are only added. ES_ tables are cleared by
                        // RcId, and es_workitem by WiId. A data table is cleared by
                        // ExcelServerWiId when the record has a work item, otherwise by
                        // ExcelServerRcId; for example, a "_wi" table with WiId W1 loses its rows
                        // for W1.
                        if (dataTables.ToLower() != "es_witodo_done")
                        {
                            if (dataTables.ToLower().StartsWith("es_"))
                            {
                                if (dataTables.ToLower() == "es_workitem")
                                {
                                    this.dba.DeleteTable(dataTables, paramsDelWi2);
                                }
                                else
                                {
                                    this.dba.DeleteTable(dataTables, paramsDel);
                                }
                            }
                            else
                            {

                                if (string.IsNullOrEmpty(wiId))
                                {
                                    this.dba.DeleteTable(dataTables, paramsDel1);
                                }
                                else
                                {
                                    this.dba.DeleteTable(dataTables, paramsDelWi3);
                                }
                            }
                        }

                        // Each Data element becomes one insert. Its child elements supply column
                        // name, text value and database type to DBHelper.SetCol. Boolean columns
                        // are left out of the parameter set.
                        foreach (XmlElement oneRec in oneFullTableNode.ChildNodes)
                        {
                            cESParams oneParams = new cESParams();
                            foreach (XmlElement oneField in oneRec.ChildNodes)
                            {
                                int baseType = Pubfunc.getNodeAttr(oneField, "baseType", 0);
                                dataTypes = (CLDBCommon.ESDataTypes)Pubfunc.getNodeAttr(oneField, "dataTypes", 0);
                                if (dataTypes != CLDBCommon.ESDataTypes.adBoolean)
                                {
                                    DBHelper.SetCol(ref oneParams, oneField.Name,  Pubfunc.getNodeAttr(oneField, "val", ""), dataTypes);
                                }
                            }
                            // Inserts every row except ES_WorkItem rows when a waiting work item
                            // was found above. The delete of that table still ran earlier in the
                            // loop.
                            if (!(dataTables.ToLower() == "es_workitem" && tryToFindSameWiUnderWft))
                            {
                                this.dba.InsertTable(dataTables, oneParams);
                            }

                            // For a picture or link row, the matching downloaded file is found
                            // through the record's Files list. It is stored against the case only
                            // if its path stays inside the downloaded folder, so a crafted
                            // fileName such as "..\x" is ignored.
                            if (dataTables.ToLower() == "es_casepic" || dataTables.ToLower() == "es_caselink")
                            {
                                bool pic = dataTables.ToLower() == "es_casepic";
                                int pictureSaveInto = Pubfunc.getNodeAttr(oneRec.SelectSingleNode("SaveInto"), "val", 0);
                                string picOrLinkNo;
                                if (pic)
                                {
                                    picOrLinkNo = Pubfunc.getNodeAttr(oneRec.SelectSingleNode("PicNo"), "val", "");
                                }
                                else
                                {
                                    picOrLinkNo = Pubfunc.getNodeAttr(oneRec.SelectSingleNode("LinkNo"), "val", "");
                                }
                                if (!string.IsNullOrEmpty(picOrLinkNo))
                                {
                                    XmlElement fileNode = (XmlElement)(rec.SelectSingleNode("Files/File[@no='" + picOrLinkNo + "']"));
                                    if (fileNode != null)
                                    {
                                        string fileName = Pubfunc.getNodeAttr(fileNode, "fileName", "");
                                        string filePath = folderName + System.IO.Path.DirectorySeparatorChar + fileName;
                                        if (isInFolder(folderName, filePath))
                                        {
                                            this.m_oESCasePic.UpdateFile(rcId, picOrLinkNo, pictureSaveInto, pic, filePath);
                                        }
                                    }
                                }
                            }
                        }
                    }

                    //  exec 打开流程的相关代码
                  
                    string sql = "update es_repCase set state=-2,openState=1,openBy=1,openByName='Admin',openBySesId='' where RcId=?";
                    // After the rows are written, the case state fields are set to the fixed
                    // values in the SQL text above. When the record has a WiId, the work item's
                    // state is set to 0 and its completion fields are cleared. Neither statement's
                    // result is checked.
                    this.dba.ExecSql(ref sql, paramsDel);
                    if (!string.IsNullOrEmpty(wiId))
                    {
                        sql = "update es_workItem set state=0,comBy='0',comByName='',ComBy_A='0',ComByName_A='',ComDate=null where wiId=?";
                        this.dba.ExecSql(ref sql, paramsDelWi2);

                    }

                    break;
                #endregion
            }

            // Queues the record as WaitImport with SubServerId 0 and QueueId 0, so add reserves a
            // new id. ImportDataTab later replays it through cESM.
            ESSyncQueue o = new ESSyncQueue();
            o.SubServerId = 0;
            o.Type = CESEnum_SyncQueueType.WaitImport;
            o.Op = op;
            o.DB = db;
            o.RtId = rtId;
            o.RcId = rcId;
            o.WiId = wiId;
            o.WftId = wftId;
            o.BackData = backData;
            o.NextWfts = nextWfs;
            o.UndoNext = undoNext;
            o.CreateBySubServerNo = createBySubServerNo;
            this.add(o);
        }

        /// <summary>
        /// Replays each WaitImport entry through a cESM instance, collecting the ids of the entries
        /// it reached into queueRecords. Entries skipped by continue are not collected and stay
        /// queued for a later run. The finally block backs up the collected entries even if an
        /// exception ends the loop early.
        /// </summary>
        public bool ImportDataTab(ESSyncSetting s)
        {
            string queueRecords = "";
            try
            {
                ESSyncQueues lst = this.GetList(CESEnum_SyncQueueType.WaitImport);
                if (lst == null)
                {
                    return false;
                }
                if (lst.Count == 0)
                {
                    return true;
                }
                cESM m = new cESM();
                m.Connect(this.st);

                cWorkItemRepo wiRepo = new cWorkItemRepo();
                wiRepo.Connect(this.st);

                // These properties are set once on m before the loop. NeedInsertSyncQueue is true
                // only for a publisher.
                m.NeedInsertSyncQueue = s.SyncRole== CESEnum_SyncRole.Publisher;
                m.SyncQueueImport = true;

                cSaveResult oRtn = new cSaveResult();
                string wfName;
                // Caches task names by WftId, so each task is loaded through GetOneTask at most
                // once per call. An entry with WftId 0 gets an empty name.
                Dictionary<int, string> dictNames = new Dictionary<int, string>();
                cWorkflowRepo oWfRepo = new cWorkflowRepo();
                oWfRepo.Connect(this.st);
                string wiId = "";
                string oRcId2 = "";
                string nextWfs = "";

                foreach (ESSyncQueue o in lst)
                {
                    // Set on every pass, so each replayed entry carries its own creator's number.
                    m.CreateBySubServerNo = o.CreateBySubServerNo;

                    wfName = "";
                    if (o.WftId != 0)
                    {
                        if (dictNames.ContainsKey(o.WftId))
                        {
                            wfName = dictNames[o.WftId];
                        }
                        else
                        {
                            cWfTask oTask = oWfRepo.GetOneTask(o.WftId);
                            wfName = oTask.TName;
                            dictNames.Add(o.WftId, wfName);
                        }
                    }
                    switch (o.Op)
                    {
                       
                        #region add , edit, first do, do
                        case CESEnum_SyncQueueOp.Add:
                        case CESEnum_SyncQueueOp.Upd:
                        case CESEnum_SyncQueueOp.FstDo:
                        case CESEnum_SyncQueueOp.Do:
                            wiId = "";
                            // An entry with a WiId needs a waiting work item for the same case
                            // under the same task. If none is found, the entry is skipped and
                            // stays queued, since continue bypasses the id collection at the end
                            // of the loop.
                            if (!string.IsNullOrEmpty(o.WiId))
                            {
                                wiId = this.findSameWiUnderWft(wiRepo, o.WftId, o.RcId, CESEnum_wiState.wiState_Wait);
                                if (string.IsNullOrEmpty(wiId))
                                {
                                    continue;
                                }
                                // if o.wiId not equals existed wi id,this wi is also a existed one
                                // but passed by other sub server
                                // so need to delete the passed wi when import existed data
                                // otherwise import and delete will both take place
                                // e.g. data in upd queue incldudes data added by other subServer
                                //      thus the wi has the same wftId is passed by
                                if (o.WiId != wiId)
                                {
                                    // Moves the data rows of the imported work item onto the
                                    // existing one and deletes the imported work item. This runs
                                    // on its own committed accessor.
                                    this.deleteExistedWorkItem(o.RtId, o.WiId, wiId);

                                }
                               
                            }

                            // The fourth argument is true only for Add and FstDo. wiId is the
                            // local work item found above, or empty when the entry has none.
                            m.SaveQueueData(o.RtId, o.RcId, wiId, o.Op == CESEnum_SyncQueueOp.Add || o.Op == CESEnum_SyncQueueOp.FstDo, o.BackData, o.NextWfts, o.WftId, wfName);
                            break;
                        #endregion
                        #region delete
                        case CESEnum_SyncQueueOp.Del:
                            // Del entries are passed on with their case and template ids, using
                            // the fixed flag values shown.
                            m.CaseDelete(o.RcId, o.RtId, ref oRtn, false, "", false, true);
                            break;
                        #endregion
                        #region fallback2None

                        case CESEnum_SyncQueueOp.Undo:
                            // Undo needs a completed work item for the case under the task. If
                            // none is found, the entry is skipped and stays queued.
                            wiId = findSameWiUnderWft(wiRepo, o.WftId, o.RcId, CESEnum_wiState.wiState_Com);
                            if (string.IsNullOrEmpty(wiId))
                            {
                                continue;
                            }
                            m.Undo(wiId, ref oRcId2, ref nextWfs, ref oRtn, o.UndoNext, null);
                            break;
                        #endregion
                        #region repear
                        case CESEnum_SyncQueueOp.Repear:
                            // Repear uses the work item id from the entry as given, with no
                            // lookup.
                            m.RepearWorkItem(o.WiId, ref oRcId2, ref oRtn, true);
                            break;
                        #endregion
                        #region delete process
                        case CESEnum_SyncQueueOp.DelProc:
                            m.DeleteProc(o.RcId , ref oRcId2, ref oRtn, false, "");
                            break;
                        #endregion
                        #region stop process
                        case CESEnum_SyncQueueOp.StopProc:
                            m.StopProc(o.RcId);
                            break;
                        #endregion
                        #region back case on stock
                        case CESEnum_SyncQueueOp.Bak:
                            // Bak needs a waiting work item under the task. Its BackData is passed
                            // along with the found work item id.
                            wiId = findSameWiUnderWft(wiRepo, o.WftId, o.RcId, CESEnum_wiState.wiState_Wait);
                            if (string.IsNullOrEmpty(wiId))
                            {
                                continue;
                            }
                            m.BatchBackWorkItem(o.RtId, wiId, o.BackData, o.RcId, ref oRcId2, ref oRtn, 1);
                            break;
                        #endregion
                    }
                    //imported
                    Pubfunc.f_appItemToList(o.QueueId.ToString(), ref queueRecords, ",");
                }
                // Reaching this line means every entry was processed or deliberately skipped. The
                // backup of the collected ids still happens in finally.
                return true;
            }
            catch (Exception err)
            {
                SetErr(err);
                return false;
            }
            finally
            {
                // Runs on success and on failure, so entries already replayed are moved to the
                // backup table and not replayed again. For example, if the loop collected "12,15"
                // before throwing, those two rows are backed up. The boolean result of toBakById
                // is not checked.
                this.toBakById(queueRecords);
            }
        }
        /// <summary>
        /// 查找该流程结点下是否存在相同的工作项
        /// 如果存在，则rcId应该是一致的.返回相同的工作项的Id
        /// 为了以后应付工作流变化，所以比较的是wftId
        /// </summary>
        /// <param name="wiRepo"></param>
        /// <param name="wftId"></param>
        /// <param name="rcId"></param>
        /// <param name="state"></param>
        /// <returns></returns>
        private string findSameWiUnderWft(cWorkItemRepo wiRepo, int wftId, string rcId, CESEnum_wiState state = CESEnum_wiState.wiState_Wait)
        {
            string wiId="";
            if (!wiRepo.GetWiId(rcId, wftId, state, ref wiId))
            {
                ThrowError(wiRepo.ErrInfo);
            }
            return wiId;
        }
        /// <summary>
        /// Normalises both paths to full paths and gives the base exactly one trailing separator
        /// before a case-insensitive prefix check. For example, base C:\app accepts C:\app\a.xml.
        /// It rejects C:\app2\a.xml, and C:\app\..\a.xml, which resolves to C:\a.xml.
        /// </summary>
        private static bool isInFolder(string folder, string filePath)
        {
            string baseFull = System.IO.Path.GetFullPath(folder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
            string full = System.IO.Path.GetFullPath(filePath);
            return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Uses a separate accessor from DBHelper.CreateDba and commits it itself, so these changes
        /// take effect independently of the caller's transaction.
        /// </summary>
        private void deleteExistedWorkItem(string rtId, string wiId, string newWiId)
        {
            CLDBCommon.IDBAccessor dbAcc = DBHelper.CreateDba(st);
            ESRtTables rts = this.getRtTables(rtId);
            string sql;
            CLDBCommon.cESParams prms;
            foreach (ESRtTable rt in rts )
            {
                // Only templates whose tables exist get their "_wi" rows moved. Each one repoints
                // ExcelServerWiId from the old work item to newWiId.
                if (rt.Created)
                {
                    // The table name is wrapped by SqlHelper.AddSquareBrackets for the accessor's
                    // database type, while both ids go in as parameters.
                    sql = string.Format("update {0} set ExcelServerWiId = ? where ExcelServerWiId = ?", SqlHelper.AddSquareBrackets(rt.Name + "_wi", dbAcc.DBMSType));
                    prms = new cESParams();
                    prms.SetText(0, "ExcelServerWiId", newWiId);
                    prms.SetText(1, "ExcelServerWiId1", wiId);
                    dbAcc.ExecSql(ref sql, prms);
                }
            }
            // With its data rows moved, the old work item itself is removed before the commit
            // below.
            sql = "delete ES_WorkItem where wiId = ?";
            prms = new cESParams();
            prms.SetText(0, "WiId", wiId);
            dbAcc.ExecSql(ref sql, prms);
            dbAcc.CommitTrans();

        }

        #endregion
    }
}
