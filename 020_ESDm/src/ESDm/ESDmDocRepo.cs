/*
 * Stores documents of a document-management repository in three places: rows in ES_DMDOC with its
 * history, link and RC child tables; physical files on a repository server reached through
 * NfsWrapper; and per-user records of local copies kept by ESDmDocLocal. Add, CheckIn,
 * CancelCheckOut, Rename, ChgType, ChangeFolder and Delete each open a transaction through the
 * base class and run state checks (docCheck), file transfers and row updates inside it, with
 * logging after the commit; CheckOut relies on the transaction inside state(). Check-in, rename
 * and type change share CheckIn_, which raises the revision, and SaveBackUp or Delete copies the
 * current file into history first. Most list queries go through GetAllBe_ and getRet_ and take
 * their default order from the user's column settings. Connect must run before use, and the object
 * keeps one set of table values and filters that the methods clear before they start.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using CLDBCommon;
using ESCore3;
using ClESNfs;
using System.IO;

    /// <summary>
    /// Repo for ESDmDoc
    /// </summary>
    public class ESDmDocRepo : ESDmBaseRepo
    {
        /// <summary>
        /// connect to Dm
        /// </summary>
        /// <param name="st"></param>
        public void Connect(CESTypeConnState st)
        {
            // Connects this repository and then its three helpers with the same connection state:
            // the column-setting repository used for sort order, the local document store, and the
            // NFS client that moves physical files. The public operations below use all four
            // together, because database rows, local records and repository files are changed in
            // step; call this, or the constructor that takes a state, before any other member.
            base.Connect(st);
            m_oColSettingRepo.Connect(st);
            m_oDocLocalObj.Connect2Local();
            m_oDmNfsClient.Connect(st);
        }

        internal void JoinTransInner(BaseDBOperator c)
        {
            // Joins an existing database operator's transaction instead of opening a connection of
            // its own, then connects the same three helpers using st. Work done through this
            // object then commits or rolls back with the caller's operator.
            base.JoinTrans(c);
            m_oColSettingRepo.Connect(st);
            m_oDocLocalObj.Connect2Local();
            m_oDmNfsClient.Connect(st);
        }

        /// <summary>
        /// Per-user records of local copies: local path, local CRC, revision and the checkout
        /// serial. DownLoad and CheckIn_ write them; GetOne, CanCheckIn and getDocLocalInfo_ read
        /// them back into the LocalPath, LocalCRC, LocalCheckOut_kk and LocalRevision fields of a
        /// document.
        /// </summary>
        private ESDmDocLocal m_oDocLocalObj = new ESDmDocLocal(); //操作本地文档信息对象
        /// <summary>
        /// Supplies the current user's column settings; getColOrderStr turns their Sorting values
        /// into the default ORDER BY of the list queries.
        /// </summary>
        private ESDmColSettingRepo m_oColSettingRepo = new ESDmColSettingRepo(); //操作文档列表显示字段的对象
        /// <summary>
        /// Performs every physical file transfer against the repository server: upload, download,
        /// server-side copy into history or a renamed path, and delete. On failure its
        /// errDescription is copied into this object's error.
        /// </summary>
        private NfsWrapper m_oDmNfsClient = new NfsWrapper(); //Dm NFS操作类


        /// <summary>
        /// cons
        /// </summary>
        public ESDmDocRepo()
        {
            // Only defines the table layout; Connect must still be called before any database or
            // file operation.
            Init_();
        }

        /// <summary>
        /// cons
        /// </summary>
        /// <param name="c"></param>
        public ESDmDocRepo(CESTypeConnState c)
        {
            // The layout is defined before Connect, so the table definitions exist when the base
            // and the helpers are connected.
            Init_();

            Connect(c);
        }

        /// <summary>
        /// 初始化
        /// </summary>
        protected override void Init_()
        {
            // Maps the repository to table ES_DMDOC, read through view ES_v_DMDOC, then registers
            // the main-table columns, two alternate keys and three one-to-many child tables. The
            // numbers 256, 50, 20 and 1000 are the text lengths given to the field definitions;
            // numeric and date fields pass 0.
            this.SetMainTable("ES_DMDOC", "ES_v_DMDOC", "", "", "", "");
            //定义字段
            this.AddFldInMain("DOC_ID", ESDataTypes.CESDataInteger, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("REVISION", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("REPOSITORY_ID", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("FOLDER_ID", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("DOC_NAME", ESDataTypes.CESDataText, "", "", 256, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("FILENAME_USER", ESDataTypes.CESDataText, "", "", 256, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("PHYURL", ESDataTypes.CESDataText, "", "", 256, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("VERSION", ESDataTypes.CESDataText, "", "", 20, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("CAXDOCTYPE", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("OPERATOR_ID", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("OPERATOR_NAME", ESDataTypes.CESDataText, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("OPERATE_TIME", ESDataTypes.CESDataDate, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("SIZE_G", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("SIZE_M", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("SIZE_B", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("CRC", ESDataTypes.CESDataText, "", "", 256, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("STATE", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("EXT", ESDataTypes.CESDataText, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("CHECKOUT_BY_ID", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("CHECKOUT_BY_NAME", ESDataTypes.CESDataText, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("CHECKOUT_TIME", ESDataTypes.CESDataDate, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("CREATOR_ID", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("CREATOR_NAME", ESDataTypes.CESDataText, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("CREATE_TIME", ESDataTypes.CESDataDate, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("CHECKOUT_COMPUTER_NAME", ESDataTypes.CESDataText, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("CHECKOUT_COMPUTER_IP", ESDataTypes.CESDataText, "", "", 1000, false, CESEnum_SysId.none, false, "", "", 0);
            this.AddFldInMain("CHECKOUT_KK", ESDataTypes.CESDataText, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0);
            //因左关联增加的字段
            this.AddFldInMain("PATH_ID", ESDataTypes.CESDataText, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0);
            // PATH_ID above and the seven fields below are registered with the flag after
            // CESEnum_SysId.none set to true, unlike the table's own columns. dtoDm never writes
            // them; dtiDm reads them back, so a loaded document carries its path, folder,
            // repository and server data.
            this.AddFldInMain("PATH_NAME", ESDataTypes.CESDataText, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0);
            this.AddFldInMain("FOLDER_NAME", ESDataTypes.CESDataText, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0);
            this.AddFldInMain("REPOSITORY_NAME", ESDataTypes.CESDataText, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0);
            this.AddFldInMain("FILE_ID", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0);
            this.AddFldInMain("REPOSITORY_PHYPATH", ESDataTypes.CESDataText, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0);
            this.AddFldInMain("SERVER", ESDataTypes.CESDataText, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0);
            this.AddFldInMain("PORT", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0);

            //定义唯一性
            this.MainTable.AddAk("PHYURL");
            // PHYURL above and this FOLDER_ID,FILENAME_USER pair are registered as alternate keys.
            // setUploadPath puts the document id and revision into every physical path it builds,
            // so each revision gets its own PHYURL value, and CheckFileUserNameIsUnique queries
            // the same folder and file name pair before a file is added.
            this.MainTable.AddAk("FOLDER_ID,FILENAME_USER");

            // History rows, one per backed-up revision, keyed by FILE_ID, which dtoHis takes from
            // the SysIdDmFileId sequence. SaveBackUp and Delete add rows here;
            // deleteDocHisorySurplus removes surplus ones with plain SQL.
            this.AddSubTable("ES_DMDOC_HISTORY", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
            //主键
            this.AddFldInSub("ES_DMDOC_HISTORY", "FILE_ID", ESDataTypes.CESDataInteger, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "DOC_ID", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "REVISION", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "REPOSITORY_ID", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "FOLDER_ID", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "DOC_NAME", ESDataTypes.CESDataText, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "FILENAME_USER", ESDataTypes.CESDataText, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "PHYURL", ESDataTypes.CESDataText, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "VERSION", ESDataTypes.CESDataText, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "CAXDOCTYPE", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "COMMITBY_ID", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "COMMITBY_NAME", ESDataTypes.CESDataText, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "COMMIT_TIME", ESDataTypes.CESDataDate, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "SIZE_G", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "SIZE_M", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "SIZE_B", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "CRC", ESDataTypes.CESDataText, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false);
            //以上为数据库表原始字段
            //以下为SQLServer数据库视图(ES_v_DMHis_All_SqlServer)补充字段
            this.AddFldInSub("ES_DMDOC_HISTORY", "PATH_NAME", ESDataTypes.CESDataText, "", "", 1000, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "REPOSITORY_NAME", ESDataTypes.CESDataText, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "REPOSITORY_PHYPATH", ESDataTypes.CESDataText, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "SERVER", ESDataTypes.CESDataText, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "PORT", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "WinUser", ESDataTypes.CESDataText, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_HISTORY", "WinUserPwd", ESDataTypes.CESDataText, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false);

            //add Ak
            this.AddAk("ES_DMDOC_HISTORY", "DOC_ID,REVISION");

            // Link rows pair DOC_ID with LINKTO_DOC_ID, both key fields. DEPENDON 1 marks a
            // dependency, written by addDependRelationship, AddDependDoc, UpdateDepend and the
            // .SLDPRT/.SLDDRW linking methods; DEPENDON 0 rows are read only by the
            // kFilterDocIdGetLinkDocs query.
            this.AddSubTable("ES_DMDOC_LINK", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
            //主键
            this.AddFldInSub("ES_DMDOC_LINK", "DOC_ID", ESDataTypes.CESDataInteger, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_LINK", "LINKTO_DOC_ID", ESDataTypes.CESDataInteger, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_LINK", "DEPENDON", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);

            // Ties a document to an RC_ID under an RT_ID; AddDocRc writes CAXFORM 1 with a
            // REVISION of 0 or the document's revision, and kFilterRcIdBeLinked finds documents by
            // RC_ID.
            this.AddSubTable("ES_DMDOC_RC", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
            //主键
            this.AddFldInSub("ES_DMDOC_RC", "RC_ID", ESDataTypes.CESDataText, "", "", 20, true, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_RC", "DOC_ID", ESDataTypes.CESDataInteger, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_RC", "CAXFORM", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_RC", "REVISION", ESDataTypes.CESDataInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
            this.AddFldInSub("ES_DMDOC_RC", "RT_ID", ESDataTypes.CESDataText, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false);
        }

        protected override void GetBO_()
        {
            // Both overrides throw NotSupportedException, so base behaviour that calls them is not
            // available on this class; rows move between the tables and ESDmDoc objects only
            // through dtoDm, dtoHis, dtiDm and getRet_.
            throw new NotSupportedException();
        }

        protected override void SetBO_()
        {
            throw new NotSupportedException();
        }

        //对部分主表字段赋值
        private void dtoDm(ESDmDoc x, int row = 0)
        {
            // Copies every stored column of the document into main-table row 'row' (0 by default)
            // ahead of an Add2DB or UpdateByFilter. Joined view fields are not written. SIZE_B
            // receives SizeKB, and the checkout columns are written as the object holds them, so
            // state and CheckIn_ set those fields on x before calling this.
            base.MainTable.SetFldValue("DOC_ID", x.DocId, x.OriginalDocId, row);
            base.MainTable.SetFldValue("REVISION", x.Revision, row);
            base.MainTable.SetFldValue("REPOSITORY_ID", x.RepositoryId, row);
            base.MainTable.SetFldValue("FOLDER_ID", x.FolderId, row);
            base.MainTable.SetFldValue("DOC_NAME", x.DocName, row);
            base.MainTable.SetFldValue("FILENAME_USER", x.FilenameUser, row);
            base.MainTable.SetFldValue("PHYURL", x.RelativePhyPath, row);
            base.MainTable.SetFldValue("VERSION", x.Version, row);
            base.MainTable.SetFldValue("CAXDOCTYPE", x.CaxDocType, row);
            base.MainTable.SetFldValue("OPERATOR_ID", x.OperatorId, row);
            base.MainTable.SetFldValue("OPERATOR_NAME", x.OperatorName, row);
            base.MainTable.SetFldValue("OPERATE_TIME", x.OperateTime, row);
            base.MainTable.SetFldValue("SIZE_G", x.SizeG, row);
            base.MainTable.SetFldValue("SIZE_M", x.SizeM, row);
            base.MainTable.SetFldValue("SIZE_B", x.SizeKB, row);
            base.MainTable.SetFldValue("CRC", x.CRC, row);
            base.MainTable.SetFldValue("STATE", x.State, row);
            base.MainTable.SetFldValue("EXT", x.Ext, row);
            base.MainTable.SetFldValue("CHECKOUT_BY_ID", x.CheckoutById, row);
            base.MainTable.SetFldValue("CHECKOUT_BY_NAME", x.CheckoutByName, row);
            base.MainTable.SetFldValue("CHECKOUT_TIME", x.CheckoutTime, row);
            base.MainTable.SetFldValue("CREATOR_ID", x.CreatorId, row);
            base.MainTable.SetFldValue("CREATOR_NAME", x.CreatorName, row);
            base.MainTable.SetFldValue("CREATE_TIME", x.CreateTime, row);
            base.MainTable.SetFldValue("CHECKOUT_COMPUTER_NAME", x.CheckOutComputerName, row);
            base.MainTable.SetFldValue("CHECKOUT_COMPUTER_IP", x.CheckOutComputerIp, row);
            base.MainTable.SetFldValue("CHECKOUT_KK", x.CheckOut_kk, row);
        }

        //设置历史表中的值
        private void dtoHis(ESDmDoc x, string historyPath, int index = 0)
        {
            BOTable hisTable = base.SubTable("ES_DMDOC_HISTORY"); //历史表
            // Each call draws a new FILE_ID from the SysIdDmFileId sequence. The committer is the
            // logged-in user of m_oConnState and COMMIT_TIME comes from SetFldValueCurrentTime,
            // not from any field of the document.
            hisTable.SetFldValue("FILE_ID", DBHelper.GetSysId(base.dba, CESEnum_SysId.SysIdDmFileId, 1), index);
            hisTable.SetFldValue("DOC_ID", x.DocId, index);
            hisTable.SetFldValue("REVISION", x.Revision, index);
            hisTable.SetFldValue("REPOSITORY_ID", x.RepositoryId, index);
            hisTable.SetFldValue("FOLDER_ID", x.FolderId, index);
            hisTable.SetFldValue("DOC_NAME", x.DocName, index);
            hisTable.SetFldValue("FILENAME_USER", x.FilenameUser, index);
            // PHYURL here is the history copy's path produced by setUploadPath with hasHistory
            // true, not the trunk path still held in x.RelativePhyPath.
            hisTable.SetFldValue("PHYURL", historyPath, index);
            hisTable.SetFldValue("VERSION", x.Version, index);
            hisTable.SetFldValue("CAXDOCTYPE", x.CaxDocType, index);
            hisTable.SetFldValue("COMMITBY_ID", m_oConnState.loginInfo.userId, index);
            hisTable.SetFldValue("COMMITBY_NAME", m_oConnState.loginInfo.userName, index);
            hisTable.SetFldValueCurrentTime("COMMIT_TIME", index);
            hisTable.SetFldValue("SIZE_G", x.SizeG, index);
            hisTable.SetFldValue("SIZE_M", x.SizeM, index);
            hisTable.SetFldValue("SIZE_B", x.SizeKB, index);
            hisTable.SetFldValue("CRC", x.CRC, index);
            //以下为SQLServer数据库视图(ES_v_DMHis_All_SqlServer)补充字段
            hisTable.SetFldValue("PATH_NAME", x.PathName, index);
            hisTable.SetFldValue("REPOSITORY_NAME", x.RepositoryName, index);
            hisTable.SetFldValue("REPOSITORY_PHYPATH", x.RepositoryPhypath, index);
            hisTable.SetFldValue("SERVER", x.Server, index);
            hisTable.SetFldValue("PORT", x.Port, index);
        }

        /// <summary>
        /// set dependDoc table
        /// </summary>
        /// <param name="docId"></param>
        /// <param name="LinkToDocId"></param>
        /// <param name="dependOn"></param>
        /// <param name="index"></param>
        private void AddToLinkTable(int docId, int LinkToDocId, int dependOn, int index = 0)
        {
            BOTable linkTableOne = base.SubTable("ES_DMDOC_LINK"); //依赖表
            // Only fills row 'index' of the link sub table; nothing reaches the database until the
            // caller calls Add2DB on ES_DMDOC_LINK, so callers number the rows 0, 1, 2 and save
            // them all in one call.
            linkTableOne.SetFldValue("DOC_ID", docId, index);
            linkTableOne.SetFldValue("LINKTO_DOC_ID", LinkToDocId, index);
            linkTableOne.SetFldValue("DEPENDON", dependOn, index);
        }

        /// <summary>
        /// 得到一个文档
        /// </summary>
        /// <param name="row"></param>
        /// <returns></returns>
        private ESDmDoc dtiDm(int row = 0)
        {
            ESDmDoc x = new ESDmDoc();
            // Builds a document from main-table row 'row' after a GetOne; ExistsInDB is set
            // because the row came from the database. Unlike getRet_, this also reads SERVER, PORT
            // and REPOSITORY_PHYPATH.
            x.ExistsInDB = true;
            x.DocId = base.MainTable.GetFldValue<int>("DOC_ID", row, false);
            // OriginalDocId holds the id as loaded. dtoDm passes it with DocId when writing the key.
            x.OriginalDocId = x.DocId;
            x.Revision = base.MainTable.GetFldValue<int>("REVISION", row, false);
            x.RepositoryId = base.MainTable.GetFldValue<int>("REPOSITORY_ID", row, false);
            x.FolderId = base.MainTable.GetFldValue<int>("FOLDER_ID", row, false);
            x.DocName = base.MainTable.GetFldValue<string>("DOC_NAME", row, false);
            x.FilenameUser = base.MainTable.GetFldValue<string>("FILENAME_USER", row, false);
            x.RelativePhyPath = base.MainTable.GetFldValue<string>("PHYURL", row, false);
            x.Version = base.MainTable.GetFldValue<string>("VERSION", row, false);
            x.CaxDocType = base.MainTable.GetFldValue<int>("CAXDOCTYPE", row, false);
            x.OperatorId = base.MainTable.GetFldValue<int>("OPERATOR_ID", row, false);
            x.OperatorName = base.MainTable.GetFldValue<string>("OPERATOR_NAME", row, false);
            x.OperateTime = base.MainTable.GetFldValue<DateTime>("OPERATE_TIME", row, false);
            x.SizeG = base.MainTable.GetFldValue<int>("SIZE_G", row, false);
            x.SizeM = base.MainTable.GetFldValue<int>("SIZE_M", row, false);
            x.SizeKB = base.MainTable.GetFldValue<int>("SIZE_B", row, false);
            x.CRC = base.MainTable.GetFldValue<string>("CRC", row, false);
            x.State = base.MainTable.GetFldValue<int>("STATE", row, false);
            x.Ext = base.MainTable.GetFldValue<string>("EXT", row, false);
            x.CheckoutById = base.MainTable.GetFldValue<int>("CHECKOUT_BY_ID", row, false);
            x.CheckoutByName = base.MainTable.GetFldValue<string>("CHECKOUT_BY_NAME", row, false);
            x.CheckoutTime = base.MainTable.GetFldValue<DateTime>("CHECKOUT_TIME", row, false);
            x.CreatorId = base.MainTable.GetFldValue<int>("CREATOR_ID", row, false);
            x.CreatorName = base.MainTable.GetFldValue<string>("CREATOR_NAME", row, false);
            x.CreateTime = base.MainTable.GetFldValue<DateTime>("CREATE_TIME", row, false);
            //因左关联增加的字段
            x.PathId = base.MainTable.GetFldValue<string>("PATH_ID", row, false);
            x.PathName = base.MainTable.GetFldValue<string>("PATH_NAME", row, false);
            x.FolderName = base.MainTable.GetFldValue<string>("FOLDER_NAME", row, false);
            x.RepositoryName = base.MainTable.GetFldValue<string>("REPOSITORY_NAME", row, false);
            x.FileId = base.MainTable.GetFldValue<int>("FILE_ID", row, false);

            x.CheckOutComputerName = base.MainTable.GetFldValue<string>("CHECKOUT_COMPUTER_NAME", row, false);
            x.CheckOutComputerIp = base.MainTable.GetFldValue<string>("CHECKOUT_COMPUTER_IP", row, false);
            x.CheckOut_kk = base.MainTable.GetFldValue<string>("CHECKOUT_KK", row, false);
            x.Server = base.MainTable.GetFldValue<string>("SERVER", row, false);
            x.Port = base.MainTable.GetFldValue<int>("PORT", row, false);
            x.RepositoryPhypath = base.MainTable.GetFldValue<string>("REPOSITORY_PHYPATH", row, false);
            return x;
        }

        /// <summary>
        /// add a new doc
        /// </summary>
        /// <param name="x"></param>
        /// <param name="localPath"></param>
        /// <param name="keepCheckedOut"></param>
        /// <param name="checkOutPath"></param>
        /// <param name="dependOnDocs">依赖的文档ID</param>
        /// <param name="rcId"></param>
        /// <param name="rtId"></param>
        /// <param name="docMatch"></param>
        public bool Add(ESDmDoc x, string localPath, bool keepCheckedOut = false
          , string checkOutPath = "", string dependOnDocs = "", string rcId = ""
          , string rtId = "", CesEnum_DocMatch docMatch = CesEnum_DocMatch.EveryDocHasOneRc)
        {
            // Adds a new document in one transaction: assign the id and revision 1, upload the
            // local file to a trunk path, insert the main row, then the optional RC row and
            // dependency links. The log entry and the optional checkout run only after a
            // successful commit. An exception rolls the database work back, and EndTrans in
            // finally runs on every exit, including the early false returns that skip CommitTrans.
            bool alreadyTrans = false;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref alreadyTrans);

                // A caller may supply DocId; 0 means a new id is taken from the SysIdDmDocId
                // sequence. The id must be known before doupFile, because it becomes part of the
                // physical file name.
                if (x.DocId == 0)
                {
                    //得到下一个文档的自增的ID
                    x.DocId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdDmDocId, 1);
                }
                // A new document starts at revision 1 with Version "1"; CheckIn_ raises both
                // together later. Creator and operator are both the current login, stamped with
                // the local clock.
                x.Revision = 1;
                x.CreatorId = base.st.loginInfo.userId;
                x.CreatorName = base.st.loginInfo.userName;
                x.CreateTime = DateTime.Now;

                x.OperatorId = base.st.loginInfo.userId;
                x.OperatorName = base.st.loginInfo.userName;
                x.OperateTime = DateTime.Now;
                x.Version = x.Revision.ToString();

                // doupFile uploads localPath and fills RelativePhyPath and the size fields, which
                // dtoDm then writes, so it must come before dtoDm. When the upload fails, no row
                // has been inserted yet.
                if (!doupFile(ref x, localPath, 1))
                {
                    return false;
                }
                dtoDm(x);
                if (!base.MainTable.Add2DB())
                {
                    base.SetErr(MainTable.ErrInfo);
                    return false;
                }
                // The RC row is optional: an empty rcId skips it. AddDocRc is called while this
                // method's transaction is open and receives revision 1.
                if (!string.IsNullOrEmpty(rcId) && !AddDocRc(rcId, rtId, docMatch, x.DocId, x.Revision))
                {
                    return false;
                }
                // A non-empty dependOnDocs argument replaces x.DependOnDocs; otherwise the list
                // the object already carries is used. For "13,2,1" addDependRelationship writes
                // three link rows from DocId to 13, 2 and 1, all with DEPENDON 1; an empty list
                // adds none.
                if (!string.IsNullOrEmpty(dependOnDocs))
                {
                    x.DependOnDocs = dependOnDocs;
                }
                if (!addDependRelationship(x.DocId, x.DependOnDocs))
                {
                    return false;
                }
                bool ret = base.CommitTrans(ref alreadyTrans);
                if (!ret)
                {
                    return false;
                }

                //保存日志
                DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1020", ""), ""
                  , x.DocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpAdd
                  , ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1021", ""), new string[] { x.DocName, x.FilenameUser, x.PathName })
                  , x.RepositoryId, x.PathId, "", x.Revision);

                //开启检出模式
                if (keepCheckedOut)
                {
                    // CheckOut runs after the commit, so the document stays added whatever
                    // CheckOut returns and Add still returns true.
                    CheckOut(x, checkOutPath);
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
            }
        }

        /// <summary>
        /// check out a doc
        /// </summary>
        /// <param name="x"></param>
        /// <param name="localFolder"></param>
        /// <returns></returns>
        public bool CheckOut(ESDmDoc x, string localFolder)
        {
            // Checks the document out to the current user: it must not already be checked out, the
            // file is downloaded writable, the database state is switched by state(), and then
            // every document it depends on is downloaded as well. CheckOut opens no transaction
            // itself; state() commits its own update.
            try
            {
                base.ClearErr();
                // docCheck(x, false, false) fails when State is already checked out, whoever holds
                // the checkout.
                if (!docCheck(x, false, false))
                {
                    return false;
                }
                //本次检出的序列号（由本次时间产生）
                DateTime dt = DateTime.Now;
                // The checkout serial is the long date string followed by the current millisecond
                // count, for example the date text then "347". DownLoad stores it in the local
                // record and state() writes it to CHECKOUT_KK, so a later check-in can compare the
                // two through docCheck.
                x.CheckOut_kk = dt.ToLongDateString() + dt.Millisecond;
                x.CheckOutComputerName = st.clientInfo.computerName;
                x.CheckOutComputerIp = st.clientInfo.ip;
                // needCheckReadOnly is false, so the checked-out copy is never made read-only.
                // DownLoad also saves the local record with the new serial before the database
                // state changes.
                if (!DownLoad(x, localFolder, false))
                {
                    return false;
                }
                // state() updates the row only where STATE is not already checked out, and commits
                // on its own.
                if (!state(x, CESENUM_DMDOC_STATE.kDmDocStateCheckedout))
                {
                    return false;
                }

                // These repeat what state() already set on x, so the object passed in reflects the
                // new checkout when this method returns.
                x.CheckoutById = base.st.loginInfo.userId;
                x.CheckoutByName = base.st.loginInfo.userName;
                x.CheckoutTime = DateTime.Now;
                x.State = (int)CESENUM_DMDOC_STATE.kDmDocStateCheckedout;
                //保存日志
                DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1024", ""), ""
                  , x.DocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpCheckOut
                  , ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1025", ""), new string[] { x.DocName, x.FilenameUser, x.Version, x.PathName })
                  , x.RepositoryId, x.PathId, "", x.Revision);

                //得到依赖文档
                ESDmDocs docs = GetAllBeDepended(x.DocId, false);
                // GetAllBeDepended returns the documents x links to with DEPENDON 1, that is, the
                // ones x depends on; null means that query failed and its error is already set.
                // Each one is downloaded into the same localFolder under its own PathName with
                // needCheckReadOnly true, so repository settings may make those copies read-only.
                if (docs == null)
                {
                    return false;
                }
                foreach (ESDmDoc d in docs)
                {
                    if (!DownLoad(d, localFolder, true))
                    {
                        return false;
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        /// <summary>
        /// 改变文档的状态用于检出
        /// </summary>
        /// <param name="x"></param>
        /// <param name="state"></param>
        /// <returns></returns>
        private bool state(ESDmDoc x, CESENUM_DMDOC_STATE state)
        {
            // Sets the document's state and checkout columns in one transaction. For the
            // checked-out state it records the current user and time; for any other state it
            // clears the checkout user, time (DateTime.MinValue), serial, computer name and IP.
            // The whole object is then written back through dtoDm.
            bool alreadyTrans = false;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref alreadyTrans);
                x.State = (int)state;
                if (state == CESENUM_DMDOC_STATE.kDmDocStateCheckedout)
                {
                    x.CheckoutById = base.st.loginInfo.userId;
                    x.CheckoutByName = base.st.loginInfo.userName;
                    x.CheckoutTime = DateTime.Now;
                }
                else
                {
                    x.CheckoutById = 0;
                    x.CheckoutByName = "";
                    x.CheckoutTime = DateTime.MinValue;
                    x.CheckOut_kk = "";
                    x.CheckOutComputerName = "";
                    x.CheckOutComputerIp = "";
                }

                dtoDm(x);
                base.MainTable.SetFilter("DOC_ID", x.DocId);
                // With the STATE <> target filter, a row already in the target state is not
                // changed by this update; for example, a document another client checked out after
                // x was read keeps that client's checkout columns.
                base.MainTable.SetFilter("STATE", (int)state, "<>");
                if (!base.MainTable.UpdateByFilter())
                {
                    base.SetErr(MainTable.ErrInfo);
                    return false;
                }
                bool ret = base.CommitTrans(ref alreadyTrans);
                if (!ret)
                {
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
            }
        }
        /// <summary>
        /// check in 一个文档
        /// </summary>
        /// <param name="x"></param>
        /// <param name="localPath"></param>
        public bool CheckIn(ESDmDoc x, string localPath, bool keepCheckedOut, string desc = "", string rcId = ""
          , string rtId = "", CesEnum_DocMatch docMatch = CesEnum_DocMatch.EveryDocHasOneRc)
        {
            // Checks in a new revision from localPath in one transaction: the current trunk file
            // is backed up to history, the local file is uploaded as revision+1, CheckIn_ updates
            // the main row and an optional RC row is added. After the commit the superseded trunk
            // file is deleted from the repository and a log entry is written.
            bool alreadyTrans = false;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref alreadyTrans);

                // docCheck(x, false, true) requires State checked out, CheckoutById equal to the
                // current user and CheckOut_kk equal to LocalCheckOut_kk, so the local serial must
                // have been loaded into x first, for example by CanCheckIn or by GetOne with
                // getDocLocalInfo true.
                if (!docCheck(x, false, true))
                {
                    return false;
                }
                // SaveBackUp copies the file at the current RelativePhyPath into history under the
                // current revision before anything below replaces that path.
                if (!SaveBackUp(x))
                {
                    return false;
                }
                //保存文档之前的位置，以便会删除
                string relativeObj = x.RelativePhyPath;
                string newPathRelative = "";
                //重命名文档
                string TrunkFullPath = Path.GetDirectoryName(localPath);
                string newName = Pubfunc.RealFileName(x.CaxDocType, TrunkFullPath, x.FilenameUser);
                string newFullPath = Path.Combine(TrunkFullPath, newName);
                x.FilenameUser = newName;
                // Uploading as x.Revision + 1 puts the next revision into the physical name while
                // x.Revision still holds the old value; CheckIn_ then raises x.Revision to match.
                // For document 42 at revision 3 the new trunk file name starts with "42_4_".
                if (!doupFile(ref x, newFullPath, x.Revision + 1))
                {
                    return false;
                }
                newPathRelative = x.RelativePhyPath;
                //如果check in的时候没有保持检出的状态，则文件系统上的文件变为只读
                if (!keepCheckedOut)
                {
                    // The local file becomes read-only only when the checkout ends; with
                    // keepCheckedOut the user goes on editing it.
                    setReadOnly(newFullPath);
                }
                // CheckIn_ records the new path and raised revision and, when keepCheckedOut is
                // false, clears the checkout columns; with keepCheckedOut true it also refreshes
                // the local record.
                if (!CheckIn_(x, newPathRelative, keepCheckedOut))
                {
                    return false;
                }

                //添加关联
                if (!string.IsNullOrEmpty(rcId) && !AddDocRc(rcId, rtId, docMatch, x.DocId, x.Revision))
                {
                    return false;
                }

                bool ret = base.CommitTrans(ref alreadyTrans);
                if (!ret)
                {
                    return false;
                }
                // These assignments touch only the object; CheckIn_ already wrote the database
                // row. The old trunk file is deleted only after the commit, so a check-in that
                // fails earlier leaves it in place.
                if (!keepCheckedOut)
                {
                    x.CheckoutById = 0;
                    x.CheckoutByName = "";
                    x.CheckoutTime = DateTime.Now;
                    x.State = (int)CESENUM_DMDOC_STATE.kDmDocStateReadonly;
                }
                //删除文档的物理文件
                deleteFile(x.RepositoryId, relativeObj);
                //保存日志
                DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1026", ""), desc, x.DocId
                  , CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpCheckIn
                  , ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1027", ""), new string[] { x.DocName, x.FilenameUser, x.Version
                  , x.PathName }), x.RepositoryId, x.PathId, "", x.Revision);
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
            }
        }

        /// <summary>
        /// 下载文档的最新版,并记录本地文档信息
        /// </summary>
        public bool DownLoad(ESDmDoc x, string localFolder, bool needCheckReadOnly = true, bool saveAs = false)
        {
            // Downloads the current file of x, optionally makes it read-only, and records the
            // local copy in m_oDocLocalObj. Unless saveAs is true the target is localFolder joined
            // with the document's PathName, so the local tree mirrors the repository tree; with
            // saveAs the file lands directly in localFolder, which the caller must have created.
            try
            {
                this.ClearErr();
                //LocalFolder必须在调用前检查其是否存在
                //本地的文档树结构和仓库的文档树结构一致
                string toFoldepPath = localFolder;
                if (!(saveAs))
                {
                    toFoldepPath = toFoldepPath.PathCombine(x.PathName);
                }
                //本地路径包括文件名
                string filenameUser = Pubfunc.RealFileName(x.CaxDocType, toFoldepPath, x.FilenameUser);
                // LocalPath is the target folder, the platform separator and the file name chosen
                // by Pubfunc.RealFileName; it is set before the download so the local record below
                // stores the same path.
                x.LocalPath = toFoldepPath + Path.DirectorySeparatorChar + filenameUser;

                //下载文件
                if (!downFile_(x, toFoldepPath, filenameUser))
                {
                    return false;
                }
                // Read-only marking applies only when asked for and only when the current user
                // does not hold the checkout. The repository's SetFileReadonly setting decides;
                // when the repository cannot be read, the file is still made read-only and the
                // call fails with that error.
                if (needCheckReadOnly && x.CheckoutById != st.loginInfo.userId)
                {
                    ESDmRepository ir = new ESDmRepository(st);
                    ESDm di = ir.GetOne(x.RepositoryId, false);
                    if (di == null)
                    {
                        setReadOnly(x.LocalPath);
                        this.SetErr(ir.ErrInfo);
                        return false;
                    }
                    if (di.SetFileReadonly)
                    {
                        setReadOnly(x.LocalPath);
                    }
                }
                //保存本地文件信息(本地版本，本地CRC,检出KK)
                if (
                  !m_oDocLocalObj.SaveLocalDoc(x.DocId, x.Revision, m_oConnState.loginInfo.userId, x.LocalPath
                  , x.CRC, x.CheckOut_kk))
                {
                    this.SetErr(m_oDocLocalObj.ErrInfo);
                    return false;
                }
                // The local copy now matches the server's revision, so LocalCRC takes the stored
                // CRC without reading the file.
                x.LocalCRC = x.CRC;
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        /// <summary>
        /// 设置本地文件为只读
        /// </summary>
        /// <param name="filePath"></param>
        private void setReadOnly(string filePath)
        {
            // Best effort: a missing file is ignored and any exception from FileInfo is swallowed,
            // so no caller fails because of this step.
            try
            {
                FileInfo fi = new FileInfo(filePath);
                if (fi.Exists)
                {
                    fi.IsReadOnly = true;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// 从仓库下载文档的物理文件,并保存收发日志
        /// </summary>
        /// <param name="x"></param>
        /// <param name="toFolderPath"></param>
        /// <param name="filenameUser"></param>
        /// <returns></returns>
        private bool downFile_(ESDmDoc x, string toFolderPath, string filenameUser)
        {
            // Downloads by repository id and relative path, leaving server details to the NFS
            // client, then writes an operation log entry. For PathName "P", file "a.txt" and
            // Version "3" the log spec is "P\a.txt,3".
            if (!m_oDmNfsClient.DownFile(x.RepositoryId, toFolderPath, filenameUser, x.RelativePhyPath))
            {
                this.SetErr(m_oDmNfsClient.errDescription);
                return false;
            }
            saveOptileDmLog_(x.PathName + "\\" + x.FilenameUser + "," + x.Version);
            return true;
        }

        /// <summary>
        /// 从仓库中下载指定仓库 指定文档的指定版本
        /// </summary>
        /// <param name="docId"></param>
        /// <param name="revision"></param>
        /// <param name="localFolder"></param>
        /// <returns></returns>
        public bool DownloadFile(int docId
          , int revision, string localFolder)
        {
            try
            {
                // Downloads a given revision, which may be an older one kept in history, without a
                // loaded document object. The row comes from view ES_V_DMDOC_ALL filtered on
                // DOC_ID and REVISION; no row gives a user error naming the id. No local record is
                // saved and no read-only flag is set, and the file keeps its stored FILENAME_USER.
                base.ClearErr();
                cESParams ppr = new cESParams();
                ppr.SetInt(0, "DOC_ID", docId);
                ppr.SetInt(1, "REVISION", revision);
                using (IESRecordset rs = m_oDba.SelectTable("ES_V_DMDOC_ALL"
                  , "SERVER,PORT,WinUser,WinUserPWd,REPOSITORY_PHYPATH,FILENAME_USER,PHYURL,PATH_NAME", ppr))
                {
                    if (rs.eof)
                    {
                        this.SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1007", ""), new string[] { docId + "" }), CESEnum_ErrType.UserError);
                        return false;
                    }
                    //文档路径
                    string server = rs.get_fieldsText("SERVER");
                    // PORT is read as int and cast to short for the NFS call; the cast is
                    // unchecked by default, so 40000 would become -25536.
                    int iPort = rs.get_fieldsInt("PORT");
                    string filenameUser = rs.get_fieldsText("FILENAME_USER");
                    string winUser = rs.get_fieldsText("WinUser");
                    string winPass = rs.get_fieldsText("WinUserPWd");
                    // The server path is the repository root followed by PHYURL; PHYURL values
                    // built by setUploadPath start with "\trunk\" or "\history\", so the two parts
                    // join with one separator.
                    string repositoryPath = rs.get_fieldsText("REPOSITORY_PHYPATH") //仓库根路径
                      + rs.get_fieldsText("PHYURL");//相对路径
                    string pathName = rs.get_fieldsText("PATH_NAME");
                    //下载文件
                    if (
                      !m_oDmNfsClient.DownFile(server, (short)iPort, winUser, winPass, repositoryPath, localFolder, filenameUser))
                    {
                        this.SetErr(m_oDmNfsClient.errDescription);
                        return false;
                    }
                    //保存收发日志
                    saveOptileDmLog_(pathName + "\\"
                      + filenameUser + "," + revision);
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        private void saveOptileDmLog_(string spec)
        {
            // Writes one user-operation log line through a new ESLogRepo connected with st: the
            // operation name from resource R1068, a space, then the given spec. The result of Add
            // is not examined, so it has no effect on the caller's result.
            string optName = ResourceExternal.LoadResString("R1068", "下载文档");
            string logDesc = optName + " " + spec;
            ESLogRepo lr = new ESLogRepo();
            lr.Connect(st);
            lr.Add(new ESLogItem(optName, logDesc, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation)
              , null);
        }

        /// <summary>
        /// 文档关联到文档
        /// </summary>
        /// <param name="docId"></param>
        /// <param name="dependOnDocs">'13,2,1'形式</param>
        /// <returns></returns>
        private bool addDependRelationship(int docId, string dependOnDocs)
        {
            // Writes one DEPENDON 1 link row per comma-separated id, all from docId, then saves
            // them with a single Add2DB; it opens no transaction, so Add's transaction covers it.
            // Empty input writes nothing and succeeds. Items go through int.Parse, so "13, 2" is
            // accepted because surrounding spaces are allowed, but "13,,2" throws and the
            // exception reaches the caller's catch.
            if (String.IsNullOrEmpty(dependOnDocs))
            {
                return true;
            }
            string[] subitems = dependOnDocs.Split(',');
            BOTable linktable = SubTable("ES_DMDOC_LINK");
            for (int i = 0; i < subitems.Length; i++)
            {
                AddToLinkTable(docId, int.Parse(subitems[i]), 1, i);
            }

            if (!linktable.Add2DB())
            {
                this.SetErr(linktable.ErrInfo);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 添加Rc
        /// </summary>
        /// <param name="rcId"></param>
        /// <param name="rtId"></param>
        /// <param name="docMatch"></param>
        /// <returns></returns>
        private bool AddDocRc(string rcId, string rtId, CesEnum_DocMatch docMatch, int docId, int Revision)
        {
            // Adds one RC row for a document inside a transaction. In EveryDocHasOneRc mode the
            // document's existing rows with CAXFORM 1 and the same RT_ID are deleted first, so the
            // document keeps only the new RC_ID under that RT_ID; in the other mode rows are only
            // added.
            bool alreadyTrans = false;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref alreadyTrans);

                BOTable rcTable = SubTable("ES_DMDOC_RC");
                if (docMatch == CesEnum_DocMatch.EveryDocHasOneRc)
                {
                    rcTable.ClearValuesAndFilter();
                    rcTable.SetFilter("CAXFORM", 1);//文档代号
                    rcTable.SetFilter("DOC_ID", docId);
                    rcTable.SetFilter("RT_ID", rtId);
                    if (!rcTable.Delete(true))
                    {
                        this.SetErr(rcTable.ErrInfo);
                        return false;
                    }
                }

                // Clearing again drops the delete filters so they do not carry over into the
                // insert.
                rcTable.ClearValuesAndFilter();
                rcTable.SetFldValue("RC_ID", rcId);
                rcTable.SetFldValue("DOC_ID", docId);
                rcTable.SetFldValue("CAXFORM", 1);//文档代号
                rcTable.SetFldValue("RT_ID", rtId);
                // REVISION is 0 when matching by document code only. With code plus version it is
                // the document's revision: 1 for a new one, the new one after CheckIn_ raised it.
                int rv = 0;//文档代号：没有版本
                if (docMatch == CesEnum_DocMatch.EveryRevisionHasOneRc)//文档代号 + 版本
                {
                    rv = Revision;
                }
                rcTable.SetFldValue("REVISION", rv);
                if (!rcTable.Add2DB(-1, "", false))
                {
                    this.SetErr(rcTable.ErrInfo);
                    return false;
                }

                bool ret = base.CommitTrans(ref alreadyTrans);
                if (!ret)
                {
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
            }
        }

        /// <summary>
        /// 上传文件到仓库中,并设置文件的大小
        /// </summary>
        /// <param name="x"></param>
        /// <param name="localPath">本地文件</param>
        /// <param name="newRevision"></param>
        private bool doupFile(ref ESDmDoc x, string localPath, int newRevision)
        {
            // setUploadPath fills x.RelativePhyPath with a new trunk path built from the database
            // date, DocId, newRevision and the file name, and the local file is uploaded there.
            // The size parts come from Pubfunc.GetFileSpace and are cast from long to int; SizeKB
            // is what dtoDm later writes to SIZE_B.
            if (!setUploadPath(x.DocId, newRevision, x.FilenameUser, x.CaxDocType, ref x.RelativePhyPath, false))
            {
                return false;
            }

            //上传文件
            if (!m_oDmNfsClient.UploadFile(x.RepositoryId, localPath, x.RelativePhyPath))
            {
                this.SetErr(m_oDmNfsClient.errDescription);
                return false;
            }
            long size_G = 0;
            long size_M = 0;
            long size_K = 0;
            Pubfunc.GetFileSpace(localPath, ref size_G, ref size_M, ref size_K);
            x.SizeG = (int)size_G;
            x.SizeM = (int)size_M;
            x.SizeKB = (int)size_K;
            return true;
        }

        /// <summary>
        /// 获取一个文档
        /// </summary>
        /// <param name="docId"></param>
        /// <returns></returns>
        public ESDmDoc GetOne(int docId, bool getDocLocalInfo = false)
        {
            // Loads one document by id from the main table; a failed read, or zero rows, returns
            // null with the error set, the latter as a user error naming the id. With
            // getDocLocalInfo the current user's local record for that id and revision is also
            // loaded into the Local fields.
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.MainTable.SetFilter("DOC_ID", docId);
                if (!base.MainTable.GetOne())
                {
                    this.SetErr(MainTable.ErrInfo);
                    return null;
                }
                if (base.MainTable.RecordNum == 0)
                {
                    this.SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1007", ""), new string[] { docId + "" }), CESEnum_ErrType.UserError);
                    return null;
                }
                ESDmDoc x = dtiDm();
                if (getDocLocalInfo)
                {
                    if (!m_oDocLocalObj.TryGetLocalInfo(x.DocId, x.Revision, m_oConnState.loginInfo.userId, ref x.LocalPath, ref x.LocalCRC, ref x.LocalCheckOut_kk, ref x.LocalRevision))
                    {
                        this.SetErr(m_oDocLocalObj.ErrInfo);
                        return null;
                    }
                }
                return x;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// 得到一个文档的依赖文档（主要用于删除文档或查询使用）
        /// </summary>
        /// <param name="docId"></param>
        /// <param name="getDocLocalInfo"></param>
        /// <returns></returns>
        public ESDmDocs GetAllBeDependedAll(int docId, bool getDocLocalInfo = false)
        {
            // Runs stored procedure ES_p_GetDocDependOn for docId, collects the second column of
            // every row into a comma list and loads those documents through kFilterDocIds. When
            // the procedure returns no rows an empty collection is returned rather than null; null
            // means an error with ErrInfo set.
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();

                ESDmDocs ret = new ESDmDocs();

                // The call text depends on the database, shown for id 5: "ES_p_GetDocDependOn 5"
                // by default, "ES_p_GetDocDependOn (5)" for Oracle, "{call ES_p_GetDocDependOn
                // (5)}" for KINGBASE (doubled braces are format escapes) and "call
                // ES_p_GetDocDependOn (5)" for PostgreSql. The Oracle test is a separate if, and
                // its text survives because the KINGBASE/PostgreSql chain below does not match
                // Oracle.
                string sql = string.Format("ES_p_GetDocDependOn {0}", docId + "");
                if (m_oDba.DBMSType == DBMSTypes.Oracle)
                {
                    //oracle 存储过程语法
                    sql = string.Format("ES_p_GetDocDependOn ({0})", docId + "");
                }
                if (m_oDba.DBMSType == DBMSTypes.KINGBASE)
                {
                    //kingbase 存储过程语法
                    sql = string.Format("{{call ES_p_GetDocDependOn ({0})}}", docId + "");
                }
                else if (m_oDba.DBMSType == DBMSTypes.PostgreSql)
                {
                    //pgsql  存储过程语法
                    sql = string.Format("call ES_p_GetDocDependOn ({0})", docId + "");
                }
                IESRecordset rs = m_oDba.ExecQuery(sql);
                string docsFilter = "";
                using (rs)
                {
                    while (!rs.eof)
                    {
                        // Column 1 holds each row's target id; Pubfunc.f_appItemToList joins them
                        // with commas, so rows (5,8) and (8,9) give "8,9".
                        Pubfunc.f_appItemToList(rs.get_fieldsInt(1) + "", ref docsFilter, ",", false);
                        rs.MoveNext();
                    }
                }
                if (docsFilter == "")
                {
                    return ret;
                }
                ret = GetAllBe_(CESENUM_DMDOCS_FILTER.kFilterDocIds, docsFilter, getDocLocalInfo);
                return ret;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// get all docs that be depended for docId
        /// </summary>
        /// <param name="docId"></param>
        /// <param name="getDocLocalInfo"></param>
        /// <returns></returns>
        public ESDmDocs GetAllBeDepended(int docId, bool getDocLocalInfo = false, string pathId = "")
        {
            // Returns the documents docId points to through DEPENDON 1 link rows, that is, those
            // it depends on; pathId narrows them as GetAllBe_ describes. Null means an error with
            // ErrInfo set.
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                return GetAllBe_(CESENUM_DMDOCS_FILTER.kFilterDocIdGetDependDocs, docId, getDocLocalInfo, pathId);
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// 得到所有关联到RcId中的文档
        /// </summary>
        /// <param name="rcId"></param>
        /// <param name="getDocLocalInfo"></param>
        /// <returns></returns>
        public ESDmDocs GetAllLinkToRc(string rcId, bool getDocLocalInfo = false, string pathId = "")
        {
            // Documents that have an ES_DMDOC_RC row with this RC_ID, whatever its RT_ID or
            // REVISION.
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                return GetAllBe_(CESENUM_DMDOCS_FILTER.kFilterRcIdBeLinked, rcId, getDocLocalInfo, pathId);
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// 得到link到的文档
        /// </summary>
        /// <param name="docId"></param>
        /// <param name="getDocLocalInfo"></param>
        /// <returns></returns>
        public ESDmDocs GetAllBeLinked(int docId, bool getDocLocalInfo = false, string pathId = "")
        {
            // Plain links (DEPENDON 0) are matched from either end, so documents docId links to
            // and documents linking to docId are both returned.
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                return GetAllBe_(CESENUM_DMDOCS_FILTER.kFilterDocIdGetLinkDocs, docId, getDocLocalInfo, pathId);
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }
        /// <summary>
        /// 得到文件夹及其子文件夹中的所有文档
        /// </summary>
        /// <param name="folderId"></param>
        /// <param name="getDocLocalInfo"></param>
        /// <returns></returns>
        public ESDmDocs GetAllInFolderIncludeSubDir(int folderId, bool getDocLocalInfo = false)
        {
            // Matches documents whose PATH_ID contains the folder id between dots, covering the
            // folder and the folders below it; no permission is checked here, unlike the overload
            // that takes a user id.
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                return GetAllBe_(CESENUM_DMDOCS_FILTER.kFilterFolderIdIncludeSubDir, folderId, getDocLocalInfo);
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// 获得指定文件夹以下及本身有权限的文档
        /// </summary>
        /// <param name="folderId">文件夹ID</param>
        /// <param name="userId"></param>
        /// <param name="dataFilter"></param>
        /// <returns></returns>
        public ESDmDocs GetAllInFolderIncludeSubDir(int folderId, int userId, string dataFilter, ref int rowCount
          , int pageSize = 0, int pageIndex = 1, string orderBy = "", int sortMode = 0
          , bool getDocLocalInfo = true, bool includeSubDir = true, string keyword = "", bool withOnlineR = false)
        {
            // Lists the documents a user may read in a folder, with or without subfolders, sorted
            // and then paged by SqlHelper.getPageData, which also fills rowCount. With
            // includeSubDir the readable folder ids are first written into a temporary table that
            // the select joins; without it the single folder is joined to the user's authorisation
            // rows. Null means an error with ErrInfo set.
            string tmpTable = "";
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();

                cESParams ppr = new cESParams();
                string sql2;
                if (includeSubDir)
                {
                    if (m_oDba.DBMSType != DBMSTypes.MSSql)
                    {
                        //传入文件夹id到临时表
                        tmpTable = "##DmFolder" + Pubfunc.RandomNumber(6);
                        if (m_oDba.DBMSType == DBMSTypes.PostgreSql || m_oDba.DBMSType == DBMSTypes.KINGBASE)
                        {
                            // For PostgreSql and KINGBASE the name is double-quoted, which keeps
                            // the '#' characters inside one identifier.
                            tmpTable = "\"" + tmpTable + "\"";
                        }
                        string sql = string.Format("drop table if exists {0}", tmpTable);
                        m_oDba.ExecSql(ref sql);
                        sql = string.Format("create temporary table {0} (FOLDER_ID int) on commit preserve rows", tmpTable);
                        m_oDba.ExecSql(ref sql);
                    }
                    else
                    {
                        // MSSql uses a fixed local temporary table #DmFolder and drops it first
                        // when tempdb already holds one, so a second call on the same connection
                        // starts empty.
                        tmpTable = "#DmFolder";
                        string sql = string.Format("if exists (select * from  tempdb.dbo.sysobjects where id = object_id(N'tempdb..{0}') and type='U') begin drop table {0} end", tmpTable);
                        m_oDba.ExecSql(ref sql);
                        sql = string.Format("create table {0} (FOLDER_ID int)", tmpTable);
                        m_oDba.ExecSql(ref sql);
                    }

                    // USER_ID is the only positional parameter of the insert; folderId is an int
                    // and is written into the text directly.
                    ppr.SetInt(0, "USER_ID", userId);
                    if (this.m_oDba.DBMSType == DBMSTypes.MSSql)
                    {
                        // The prefix match on PATH_ID selects the folder and all folders below it,
                        // keeping only rows for this user with R > 0 (or, withOnlineR, ONLINER > 0).
                        sql2 = string.Format("insert into {0} select c.FOLDER_ID as C from ES_DMFOLDER b, ES_V_DMFOLDER_WITHAUTH c where c.PATH_ID like b.PATH_ID + '%'"
                          + " and b.FOLDER_ID = " + folderId + " and c.USER_ID = ? "
                          + " and  (c.R > 0" + (withOnlineR ? " or c.ONLINER > 0)" : ")"), tmpTable);
                    }
                    else
                    {
                        sql2 = string.Format("insert into {0} select c.FOLDER_ID as C from ES_DMFOLDER b, ES_V_DMFOLDER_WITHAUTH c where c.PATH_ID like CONCAT(b.PATH_ID, '%')"
                          + " and b.FOLDER_ID = " + folderId + " and c.USER_ID = ? "
                          + " and  (c.R > 0" + (withOnlineR ? " or c.ONLINER > 0)" : ")"), tmpTable);
                    }
                    m_oDba.ExecSql(ref sql2, ppr);
                    // The insert's parameters are cleared so the select that follows counts its
                    // placeholders from zero.
                    ppr.Clear();
                    sql2 = string.Format("select a.* from ES_V_DMDOC a,{0} c where a.FOLDER_ID = c.FOLDER_ID ", tmpTable);
                }
                else
                {
                    // Without subfolders the single folder is joined to ES_V_DMFOLDER_WITHAUTH for
                    // this user and no temporary table is used.
                    sql2 = "select a.* from ES_V_DMDOC a, ES_V_DMFOLDER_WITHAUTH b"
                      + " where a.FOLDER_ID = b.FOLDER_ID and a.FOLDER_ID = " + folderId
                      + " and b.USER_ID = ? ";
                    ppr.SetInt(0, "USER_ID", userId);
                }

                // The keyword is bound as given, twice, against DOC_NAME and FILENAME_USER; no %
                // is added, so "abc" matches only names equal to abc while "%abc%" matches any
                // name containing it. Indexes come from ppr.count, so they follow whatever
                // parameters the branch above left.
                if (!string.IsNullOrEmpty(keyword))
                {
                    sql2 += " and (a.DOC_NAME like ? ESCAPE '''' or a.FILENAME_USER like ? ESCAPE '''' )";
                    ppr.SetText(ppr.count, "DOC_NAME", keyword, false, false);
                    ppr.SetText(ppr.count, "FILENAME_USER", keyword, false, false);
                }
                string filterStr = "";
                // A caller's orderBy is used only when it matches isSafeOrderBy's pattern;
                // sortMode 1 means ascending and any other value descending, so "DOC_NAME" with
                // sortMode 0 gives "DOC_NAME Desc". Otherwise the user's saved column sorting
                // applies, and an empty result leaves the query unsorted.
                if (!string.IsNullOrEmpty(orderBy) && isSafeOrderBy(orderBy))
                {
                    filterStr = sortMode == 1 ? orderBy + " Asc" : orderBy + " Desc";
                }
                else
                {
                    filterStr = getColOrderStr();
                }
                if (!string.IsNullOrEmpty(filterStr))
                {
                    sql2 += " order by " + filterStr;
                }
                //实际SELECT
                ESDmDocs ret;
                using (IESRecordset rs = SqlHelper.getPageData(m_oDba, sql2, pageSize, pageIndex, ref rowCount, st.dbMajorVersion, false, false, ppr))
                {
                    ret = getRet_(rs);
                }

                //获取文档附加信息：本地信息
                if (getDocLocalInfo)
                {
                    // Local information is looked up document by document; one failed lookup
                    // discards the whole page and returns null.
                    if (!getDocLocalInfo_(ret))
                    {
                        return null;
                    }
                }
                return ret;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// 基本查询和搜索条件
        /// </summary>
        /// <param name="findCond"></param>
        /// <param name="rowCount"></param>
        /// <param name="pageSize"></param>
        /// <param name="pageIndex"></param>
        /// <param name="orderBy"></param>
        /// <param name="sortMode"></param>
        /// <param name="getDocLocalInfo"></param>
        public ESDmDocs FindAll(DmFindCond findCond, ref int rowCount
          , int pageSize = 0, int pageIndex = 1, string orderBy = "", int sortMode = 0
          , bool getDocLocalInfo = true)
        {
            // Builds a search over ES_V_DMDOC from DmFindCond: the user's folder permission within
            // the document's repository is always required, then each filled criterion adds an AND
            // clause with positional parameters. iCol counts those parameters, and clauses and
            // parameters are appended in the same order, which the ? placeholders depend on.
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();

                cESParams ppr = new cESParams();
                string sql0 = "";//
                string sql0_Empty = "";
                string sql20 = "";
                int iCol = 0; //列号
                //权限
                sql0_Empty = "a.FOLDER_ID in (select b.FOLDER_ID from ES_V_DMFOLDER_WITHAUTH b where b.User_Id = ?"
                  + " and b.REPOSITORY_ID = a.REPOSITORY_ID)";
                // Parameter 0 is the user id of the permission clause. A repository clause always
                // follows: DMId 0 becomes REPOSITORY_ID > 0, so the placeholder count is the same
                // either way.
                ppr.SetInt(iCol, "USER_ID", findCond.UserId);
                //仓库ID
                if (findCond.DMId != 0)
                {
                    iCol++;
                    sql0 += " and REPOSITORY_ID = ?";
                    ppr.SetInt(iCol, "REPOSITORY_ID", findCond.DMId);
                }
                else
                {
                    iCol++;
                    sql0 += " and REPOSITORY_ID > ?";
                    ppr.SetInt(iCol, "REPOSITORY_ID", 0);
                }
                //目录
                if (!string.IsNullOrEmpty(findCond.Folder))
                {
                    // Search text that neither starts nor ends with % is wrapped in %, so "abc"
                    // becomes "%abc%", while "abc%" is kept and acts as a prefix match. The same
                    // rule applies to document name, file name, operator name and check-in
                    // message. The LIKE escape character is a single quote.
                    sql0 += " and PATH_NAME like ? ESCAPE '''' ";
                    string folder = findCond.Folder;
                    if (!folder.StartsWith("%") && !folder.EndsWith("%"))
                    {
                        folder = "%" + folder + "%";
                    }
                    iCol++;
                    ppr.SetText(iCol, "PATH_NAME", folder, false, false);
                }
                //文档名
                if (!string.IsNullOrEmpty(findCond.DocName))
                {
                    sql0 += " and DOC_NAME like ? ESCAPE '''' ";
                    string f = findCond.DocName;
                    if (!f.StartsWith("%") && !f.EndsWith("%"))
                    {
                        f = "%" + f + "%";
                    }
                    iCol++;
                    ppr.SetText(iCol, "DOC_NAME", f, false, false);
                }
                //文件名
                if (!string.IsNullOrEmpty(findCond.FileName))
                {
                    sql0 += " and FILENAME_USER like ? ESCAPE '''' ";
                    string f = findCond.FileName;
                    if (!f.StartsWith("%") && !f.EndsWith("%"))
                    {
                        f = "%" + f + "%";
                    }
                    iCol++;
                    ppr.SetText(iCol, "FILENAME_USER", f, false, false);
                }
                //检入人
                if (!string.IsNullOrEmpty(findCond.CheckInName))
                {
                    sql0 += " and OPERATOR_NAME like ? ESCAPE '''' ";
                    string f = findCond.CheckInName;
                    if (!f.StartsWith("%") && !f.EndsWith("%"))
                    {
                        f = "%" + f + "%";
                    }
                    iCol++;
                    ppr.SetText(iCol, "OPERATOR_NAME", f, false, false);
                }
                //时间
                if (findCond.BeginTime != findCond.EndTime)//不相等说明输入了查询时间
                {
                    // Equal begin and end times, two default values included, mean no date range;
                    // otherwise OPERATE_TIME must lie between them, both ends included as SQL
                    // BETWEEN does.
                    sql0 += " and OPERATE_TIME between ? and ?";
                    iCol++;
                    ppr.SetDate(iCol, "OPERATE_TIME", findCond.BeginTime);
                    iCol++;
                    ppr.SetDate(iCol, "OPERATE_TIME1", findCond.EndTime);
                }
                //检入说明
                if (!string.IsNullOrEmpty(findCond.CheckInMes))
                {
                    // The check-in message is searched in ES_V_DMLOG rows whose OBJECT_ID is the
                    // document id. This clause goes into sql20, which is appended after sql0,
                    // matching its parameter being the last one set.
                    sql20 += " and exists(select 1 from ES_V_DMLOG where OBJECT_TYPE = 3 and LOG_DESC"
                      + " like  ? ESCAPE '''' and OBJECT_ID = DOC_ID)";
                    string f = findCond.CheckInMes;
                    if (!f.StartsWith("%") && !f.EndsWith("%"))
                    {
                        f = "%" + f + "%";
                    }
                    iCol++;
                    ppr.SetText(iCol, "OP_SPEC", f, false, false);
                }
                //组成查询文档SQL
                string sql = "select a.* from ES_V_DMDOC a where " + sql0_Empty + sql0 + sql20;

                //排序
                string filterStr = "";
                // Same ordering rule as the folder listing: a matching orderBy with sortMode,
                // otherwise the user's column settings.
                if (!string.IsNullOrEmpty(orderBy) && isSafeOrderBy(orderBy))
                {
                    filterStr = sortMode == 1 ? orderBy + " Asc" : orderBy + " Desc";
                }
                else
                {
                    filterStr = getColOrderStr();
                }
                if (!string.IsNullOrEmpty(filterStr))
                {
                    sql += " order by " + filterStr;
                }

                IESRecordset rs0 = SqlHelper.getPageData(m_oDba, sql, pageSize, pageIndex, ref rowCount
                  , st.dbMajorVersion, false, false, ppr);
                ESDmDocs ret;
                using (rs0)
                {
                    ret = getRet_(rs0);
                }
                if (getDocLocalInfo)
                {
                    if (!getDocLocalInfo_(ret))
                    {
                        return null;
                    }
                }

                return ret;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// 排序字段只允许列名、点、逗号和空白
        /// </summary>
        /// <param name="orderBy"></param>
        /// <returns></returns>
        private static bool isSafeOrderBy(string orderBy)
        {
            // The whole text must consist of ASCII letters, digits, underscore, dot, comma and
            // whitespace: "a.DOC_NAME, REVISION" passes, "DOC_NAME;" does not. An empty string
            // fails because + needs at least one character.
            return Regex.IsMatch(orderBy, @"^[A-Za-z0-9_.,\s]+$");
        }

        private ESDmDocs getRet_(IESRecordset ies)
        {
            // Reads every remaining row of the recordset into a collection keyed by the DocId
            // text. Unlike dtiDm it leaves ExistsInDB, OriginalDocId, Server, Port and
            // RepositoryPhypath unset; those are filled only through GetOne.
            ESDmDocs ret = new ESDmDocs();
            while (!ies.eof)
            {
                ESDmDoc x = new ESDmDoc();
                x.DocId = ies.get_fieldsInt("DOC_ID");
                x.Revision = ies.get_fieldsInt("REVISION");
                x.RepositoryId = ies.get_fieldsInt("REPOSITORY_ID");
                x.FolderId = ies.get_fieldsInt("FOLDER_ID");
                x.DocName = ies.get_fieldsText("DOC_NAME");
                x.FilenameUser = ies.get_fieldsText("FILENAME_USER");
                x.RelativePhyPath = ies.get_fieldsText("PHYURL");
                x.Version = ies.get_fieldsText("VERSION");
                x.CaxDocType = ies.get_fieldsInt("CAXDOCTYPE");
                x.OperatorId = ies.get_fieldsInt("OPERATOR_ID");
                x.OperatorName = ies.get_fieldsText("OPERATOR_NAME");
                x.OperateTime = ies.get_fieldsDate("OPERATE_TIME");
                x.SizeG = ies.get_fieldsInt("SIZE_G");
                x.SizeM = ies.get_fieldsInt("SIZE_M");
                x.SizeKB = ies.get_fieldsInt("SIZE_B");
                x.CRC = ies.get_fieldsText("CRC");
                x.State = ies.get_fieldsInt("STATE");
                x.Ext = ies.get_fieldsText("EXT");
                x.CheckoutById = ies.get_fieldsInt("CHECKOUT_BY_ID");
                x.CheckoutByName = ies.get_fieldsText("CHECKOUT_BY_NAME");
                x.CheckoutTime = ies.get_fieldsDate("CHECKOUT_TIME");
                x.CreatorId = ies.get_fieldsInt("CREATOR_ID");
                x.CreatorName = ies.get_fieldsText("CREATOR_NAME");
                x.CreateTime = ies.get_fieldsDate("CREATE_TIME");
                //因左关联增加的字段
                x.PathId = ies.get_fieldsText("PATH_ID");
                x.PathName = ies.get_fieldsText("PATH_NAME");
                x.FolderName = ies.get_fieldsText("FOLDER_NAME");
                x.RepositoryName = ies.get_fieldsText("REPOSITORY_NAME");
                x.FileId = ies.get_fieldsInt("FILE_ID");

                x.CheckOutComputerName = ies.get_fieldsText("CHECKOUT_COMPUTER_NAME");
                x.CheckOutComputerIp = ies.get_fieldsText("CHECKOUT_COMPUTER_IP");
                x.CheckOut_kk = ies.get_fieldsText("CHECKOUT_KK");
                ret.Add(x.DocId + "", x, x.DocId);
                ies.MoveNext();
            }
            return ret;
        }

        /// <summary>
        /// 得到一个文档的零件文档的依赖文档（主要用于删除文档或查询使用）
        /// </summary>
        /// <param name="docId"></param>
        /// <param name="getDocLocalInfo"></param>
        /// <returns></returns>
        public ESDmDocs GetAllDepend(int docId, bool getDocLocalInfo = false, string pathId = "")
        {
            // Returns the documents whose DEPENDON 1 links point at docId, that is, those that
            // depend on it: the reverse direction of GetAllBeDepended.
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                return GetAllBe_(CESENUM_DMDOCS_FILTER.kFilterDocIdGetBeDependDocs, docId, getDocLocalInfo, pathId);
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// The folders that hold the documents related to a case (sType "rc", id its RC_ID) or to a document (its
        /// links and dependencies), each folder once.
        /// </summary>
        public ESDmFolders GetRelaDocFolders(string sType, string id)
        {
            try
            {
                // For "rc" one query runs; for a document id three run: plain links, what it
                // depends on and what depends on it. In the latter case id must be an integer;
                // otherwise int.Parse throws and null is returned with the error set.
                var lists = new List<ESDmDocs>();
                if (sType == "rc")
                {
                    lists.Add(GetAllLinkToRc(id));
                }
                else
                {
                    int docId = int.Parse(id);
                    lists.Add(GetAllBeLinked(docId));
                    lists.Add(GetAllBeDepended(docId));
                    lists.Add(GetAllDepend(docId));
                }
                var folders = new ESDmFolders();
                foreach (var docs in lists)
                {
                    // A null list means that query failed with ErrInfo set, and the whole result
                    // becomes null instead of a partial folder set.
                    if (docs == null)
                        return null;
                    foreach (var doc in docs)
                    {
                        // Folders are keyed by FolderId, so a folder holding documents from
                        // several lists appears once, built from the first document met in it.
                        if (!folders.ContainsId(doc.FolderId))
                            folders.Add(doc.FolderId.ToString(), new ESDmFolder { FolderId = doc.FolderId, FolderName = doc.FolderName
                                , PathId = doc.PathId, PathName = doc.PathName, RepositoryId = doc.RepositoryId }, doc.FolderId);
                    }
                }
                return folders;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// 按条件取文档的方法
        /// </summary>
        /// <param name="ft"></param>
        /// <param name="obj"></param>
        /// <param name="getDocLocalInfo"></param>
        /// <returns></returns>
        internal ESDmDocs GetAllBe_(CESENUM_DMDOCS_FILTER ft, object obj, bool getDocLocalInfo = false, string pathId = "")
        {
            try
            {
                // Shared query for the list methods: the filter kind picks a WHERE clause and its
                // parameters, pathId may narrow it, the user's column sort is applied, rows are
                // mapped by getRet_ and local info is added on request. obj goes through ToString
                // and, where a number is needed, int.Parse; a null obj becomes 0 or an empty
                // string.
                base.ClearErr();
                base.ClearValuesAndFilter();
                cESParams ppr = new cESParams();

                string sqlFilter = "";
                switch (ft)
                {
                    // Repository and folder filters set only a named parameter and leave sqlFilter
                    // empty, so they go through SelectTable below and a pathId argument has no
                    // effect on them.
                    case CESENUM_DMDOCS_FILTER.kFilterRepositoryId:
                        ppr.SetInt(0, "REPOSITORY_ID", obj == null ? 0 : int.Parse(obj.ToString()));
                        break;
                    case CESENUM_DMDOCS_FILTER.kFilterFolderId:
                        ppr.SetInt(0, "FOLDER_ID", obj == null ? 0 : int.Parse(obj.ToString()));
                        break;
                    case CESENUM_DMDOCS_FILTER.kFilterFolderIdIncludeSubDir:
                        if (m_oDba.DBMSType == DBMSTypes.MSSql)
                        {
                            // The id is matched between dots: folder 7 gives the pattern %.7.%, so
                            // a PATH_ID containing ".7." matches while one containing only ".17."
                            // does not. MSSql concatenates with +, KINGBASE uses fCONCAT and the
                            // others CONCAT.
                            sqlFilter = "PATH_ID like '%.'+?+'.%'";
                        }
                        else if (m_oDba.DBMSType == DBMSTypes.KINGBASE)
                        {
                            sqlFilter = "PATH_ID like fCONCAT('%.',?,'.%')";
                        }
                        else
                        {
                            sqlFilter = "PATH_ID like CONCAT('%.',?,'.%')";
                        }
                        ppr.SetText(0, "PATH_ID", obj == null ? "" : obj.ToString(), false, false);
                        break;
                    case CESENUM_DMDOCS_FILTER.kFilterRcIdBeLinked:
                        sqlFilter = " exists (select * from ES_DMDOC_RC b "
                          + " where RC_ID=? and b.DOC_ID=a.DOC_ID)";
                        ppr.SetText(0, "RC_ID", obj == null ? "" : obj.ToString(), false, false);
                        break;
                    case CESENUM_DMDOCS_FILTER.kFilterDocIds:
                        if (m_oDba.DBMSType == DBMSTypes.MSSql)
                        {
                            // The id list is wrapped in commas and each DOC_ID is tested as a
                            // comma-bounded piece of it: "13,2,1" becomes ",13,2,1,", which
                            // contains ",2," but not ",3,", so document 2 matches and 3 does not.
                            // The whole list is one text parameter however many ids it holds.
                            sqlFilter = " ','+?+',' like '%,'+cast(DOC_ID as nvarchar(20))+',%'";
                        }
                        else if (m_oDba.DBMSType == DBMSTypes.KINGBASE)
                        {
                            sqlFilter = " fCONCAT(',',?,',') like fCONCAT('%,',cast(DOC_ID as nvarchar(20)),',%')";
                        }
                        else
                        {
                            sqlFilter = " CONCAT(',',?,',') like CONCAT('%,',cast(DOC_ID as nvarchar(20)),',%')";
                        }

                        ppr.SetText(0, "DOC_ID", obj == null ? "" : obj.ToString(), false, false);
                        break;
                    case CESENUM_DMDOCS_FILTER.kFilterDocIdGetLinkDocs:
                        // Plain links are found from either end: rows where docId is the source
                        // and the candidate the target, or the reverse. The same id fills both
                        // placeholders.
                        sqlFilter = " exists (select * from ES_DMDOC_LINK b "
                          + " where ((DOC_ID=? and b.LINKTO_DOC_ID=a.DOC_ID) or (LINKTO_DOC_ID=? and b.DOC_ID=a.DOC_ID)) " //两个方向进行搜索
                          + " and 0 = DEPENDON)";
                        ppr.SetInt(0, "DOC_ID", obj == null ? 0 : int.Parse(obj.ToString()));
                        ppr.SetInt(1, "LINKTO_DOC_ID", obj == null ? 0 : int.Parse(obj.ToString()));
                        break;
                    case CESENUM_DMDOCS_FILTER.kFilterDocIdGetDependDocs:
                        // Dependencies: rows where docId is DOC_ID, with the candidate on the
                        // LINKTO_DOC_ID side, which is what addDependRelationship writes for each
                        // id in DependOnDocs.
                        sqlFilter = " exists (select * from ES_DMDOC_LINK b "
                          + " where DOC_ID=? and b.LINKTO_DOC_ID=a.DOC_ID"
                          + " and 1 = DEPENDON )";

                        ppr.SetInt(0, "DOC_ID", obj == null ? 0 : int.Parse(obj.ToString()));
                        break;
                    case CESENUM_DMDOCS_FILTER.kFilterDocIdGetBeDependDocs:
                        // Reverse dependencies: rows where docId is on the LINKTO_DOC_ID side, so
                        // the candidates are documents that list it among their dependencies.
                        sqlFilter = " exists (select * from ES_DMDOC_LINK b "
                          + " where LINKTO_DOC_ID=? and b.DOC_ID=a.DOC_ID"
                          + " and 1 = DEPENDON)";
                        ppr.SetInt(0, "DOC_ID", obj == null ? 0 : int.Parse(obj.ToString()));
                        break;
                }
                // pathId keeps only the documents in that folder and the folders below it.
                if (!string.IsNullOrEmpty(pathId) && !string.IsNullOrEmpty(sqlFilter))
                {
                    // The earlier clause is bracketed before the AND so the OR inside the link
                    // filter stays together; the prefix parameter takes the next index, ppr.count.
                    // pathId "P" gives the pattern "P%".
                    sqlFilter = "(" + sqlFilter + ") and PATH_ID like ?";
                    ppr.SetText(ppr.count, "PATH_PREFIX", pathId + "%", false, false);
                }
                // Ordering here always comes from the user's column settings; an empty string
                // means no ORDER BY.
                string orderString = getColOrderStr();

                IESRecordset rs;
                // A filter value the switch does not handle also ends up here, reading ES_V_DMDOC
                // with no parameters.
                if (string.IsNullOrEmpty(sqlFilter))
                {
                    //没有特殊查询条件
                    rs = m_oDba.SelectTable("ES_V_DMDOC", "*", ppr, orderString, null, null);
                }
                else
                {
                    string sql2 = "select * from ES_V_DMDOC a where " + sqlFilter;
                    if (!string.IsNullOrEmpty(orderString))
                    {
                        sql2 += " order by " + orderString;
                    }
                    rs = m_oDba.ExecQuery(sql2, ppr);
                }

                ESDmDocs ret;
                using (rs)
                {
                    ret = getRet_(rs);
                }
                //获取文档附加信息：本地信息
                if (getDocLocalInfo)
                {
                    if (!getDocLocalInfo_(ret))
                    {
                        return null;
                    }
                }
                return ret;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// 得到基线中的所有文档
        /// </summary>
        /// <param name="baseLineId"></param>
        /// <returns></returns>
        public ESDmDocs GetAll(int baseLineId)
        {
            try
            {
                // Joins the baseline's DOC_ID and REVISION pairs to view ES_V_DMDOC_ALL, so each
                // document appears in the revision recorded in the baseline, not necessarily its
                // current one. No local information is loaded.
                base.ClearErr();
                base.ClearValuesAndFilter();

                cESParams ppr = new cESParams();
                ppr.SetInt(0, "BASELINE_ID", baseLineId);
                string sql = "select a.* from ES_V_DMDOC_ALL a,ES_DMBASELINE_DOCS b";
                sql += " where b.BASELINE_ID = ?";
                sql += " and a.DOC_ID = b.DOC_ID";
                sql += " and a.REVISION = b.REVISION";

                using (IESRecordset rs = m_oDba.ExecQuery(sql, ppr))
                {
                    return getRet_(rs);
                }
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// get docs by ids,根据多个docId获得文档对象集合
        /// </summary>
        /// <param name="ids"></param>
        /// <returns></returns>
        public ESDmDocs GetDocsByIds(string ids)
        {
            try
            {
                // ids is a comma-separated list such as "13,2,1", matched as the kFilterDocIds
                // case of GetAllBe_ shows; local information is not loaded.
                base.ClearErr();
                base.ClearValuesAndFilter();

                return GetAllBe_(CESENUM_DMDOCS_FILTER.kFilterDocIds, ids, false);
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// 读取文档依赖树结构
        /// </summary>
        /// <param name="docId">根据这个文档进行查询</param>
        /// <param name="docName">文档名</param>
        /// <param name="dependTree">依赖树</param>
        /// <param name="dependDBStr">关联字符串</param>
        /// <returns></returns>
        public bool ReadDependStru(int docId, string docName, ref DTreeNode dependTree, ref string dependDBStr)
        {

            try
            {
                // Builds the dependency tree under docId from the rows of ES_p_GetDocDependOn and
                // also returns every edge as a flat pair list. dependTree is created when null and
                // becomes the root with the given id and name. Errors give false with ErrInfo set.
                base.ClearErr();
                base.ClearValuesAndFilter();
                dependDBStr = "";
                if (dependTree == null)
                {
                    dependTree = new DTreeNode();
                }
                dependTree.id = docId;
                dependTree.name = docName;//树结构根

                //树节点字典
                Dictionary<int, DTreeNode> dicTree = new Dictionary<int, DTreeNode>();
                // dicTree holds one node per id, so a document reached from two parents is the
                // same node in both child lists, and rows may arrive in any order.
                dicTree.Add(dependTree.id, dependTree);
                string sql = string.Format("ES_p_GetDocDependOn {0}", docId + "");
                if (m_oDba.DBMSType == DBMSTypes.Oracle)
                {
                    //oracle 存储过程语法
                    sql = string.Format("ES_p_GetDocDependOn ({0})", docId + "");
                }
                if (m_oDba.DBMSType == DBMSTypes.KINGBASE)
                {
                    //kingbase 存储过程语法
                    sql = string.Format("{{call ES_p_GetDocDependOn ({0})}}", docId + "");
                }
                else if (m_oDba.DBMSType == DBMSTypes.PostgreSql)
                {
                    //pgsql  存储过程语法
                    sql = string.Format("call ES_p_GetDocDependOn ({0})", docId + "");
                }
                IESRecordset rs = m_oDba.ExecQuery(sql);
                using (rs)
                {
                    while (!rs.eof)
                    {
                        // Each row is an edge: column 0 the source id, column 1 the target id,
                        // column 2 a name text set on the target node. Rows (5,8,"b") and
                        // (8,9,"c") under root 5 give 5, then child 8 named b, then its child 9
                        // named c.
                        int iSourDoc = rs.get_fieldsInt(0);
                        int iTarDoc = rs.get_fieldsInt(1);
                        string sSourDoc = rs.get_fieldsText(2);
                        if (!dicTree.ContainsKey(iSourDoc))
                        {
                            DTreeNode n0 = new DTreeNode();
                            n0.id = iSourDoc;
                            dicTree.Add(iSourDoc, n0);
                        }
                        DTreeNode n = dicTree[iSourDoc];
                        if (dicTree.ContainsKey(iTarDoc))
                        {
                            dicTree[iTarDoc].name = sSourDoc;
                            n.Children.Add(dicTree[iTarDoc]);
                        }
                        else
                        {
                            DTreeNode n0 = new DTreeNode() { id = iTarDoc, name = sSourDoc };
                            n.Children.Add(n0);
                            dicTree.Add(iTarDoc, n0);
                        }
                        //记录所有链接结点
                        dependDBStr += rs.get_fieldsInt(0) + "," + rs.get_fieldsInt(1) + ",";
                        rs.MoveNext();
                    }
                    //去掉最后的符号
                    if (!string.IsNullOrEmpty(dependDBStr))
                    {
                        // Edges are stored as source,target pairs; the two rows above give
                        // "5,8,8,9," and cutting the last comma gives "5,8,8,9", the format
                        // UpdateDepend reads.
                        dependDBStr = dependDBStr.Substring(0, dependDBStr.Length - 1);
                    }
                }

                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        /// <summary>
        /// 更改依赖文档
        /// </summary>
        /// <param name="sdependStr">原关系字符串</param>
        /// <param name="tdependStr">新关系字符串</param>
        /// <returns></returns>
        public bool UpdateDepend(string sdependStr, string tdependStr)
        {
            // Replaces dependency links in one transaction: every pair in sdependStr is deleted
            // (rows with DEPENDON 1 only) and every pair in tdependStr inserted. Both are flat
            // source,target lists as ReadDependStru produces, read two items at a time. An odd
            // item count makes subitems[i + 1] throw, which rolls the whole change back; a pair
            // present in both strings is deleted and then inserted again.
            bool alreadyTrans = false;//开始新事务
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();

                base.BeginTrans(ref alreadyTrans);
                BOTable linktable = SubTable("ES_DMDOC_LINK");
                //删除原来的有效链接
                if (!string.IsNullOrEmpty(sdependStr))
                {
                    string[] subitems = sdependStr.Split(',');
                    for (int i = 0; i < subitems.Length; i += 2)
                    {
                        linktable.ClearValuesAndFilter();
                        linktable.SetFilter("DOC_ID", int.Parse(subitems[i]));
                        linktable.SetFilter("LINKTO_DOC_ID", int.Parse(subitems[i + 1]));
                        linktable.SetFilter("DEPENDON", 1);
                        if (!linktable.Delete(true))
                        {
                            this.SetErr(linktable.ErrInfo);
                            return false;
                        }
                    }
                }
                //增加有效的链接
                if (!string.IsNullOrEmpty(tdependStr))
                {
                    string[] subitems = tdependStr.Split(',');
                    for (int i = 0; i < subitems.Length; i += 2)
                    {
                        linktable.ClearValuesAndFilter();
                        linktable.SetFldValue("DOC_ID", int.Parse(subitems[i]));
                        linktable.SetFldValue("LINKTO_DOC_ID", int.Parse(subitems[i + 1]));
                        linktable.SetFldValue("DEPENDON", 1);
                        if (!linktable.Add2DB(-1, "", false))
                        {
                            this.SetErr(linktable.ErrInfo);
                            return false;
                        }
                    }
                }

                bool ret = base.CommitTrans(ref alreadyTrans);
                if (!ret)
                {
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
            }
        }

        /// <summary>
        /// 判断文档上传时与本目录下文档名是否重复
        /// </summary>
        /// <param name="x"></param>
        /// <param name="fileUserName">新增文件名</param>
        public bool CheckFileUserNameIsUnique(ref ESDmDoc x, string fileUserName, bool forAddDependDoc = false)
        {
            // Looks for another document in x.FolderId with the same FILENAME_USER, excluding x
            // itself when it already has an id; true means the name is free. A match returns false
            // either way: with forAddDependDoc the match's DOC_ID is copied into x and ExistsInDB
            // set, with no error; otherwise a user error names the file. A failed query also
            // returns false, with ErrInfo set.
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.MainTable.SetFilter("FILENAME_USER", fileUserName);
                base.MainTable.SetFilter("FOLDER_ID", x.FolderId);
                if (x.DocId != 0)
                {
                    base.MainTable.SetFilter("DOC_ID", x.DocId, "<>");
                }
                if (!base.MainTable.GetOne())
                {
                    this.SetErr(MainTable.ErrInfo);
                    return false;
                }
                if (base.MainTable.RecordNum == 0)
                {
                    //不存在
                    return true;
                }
                else
                {
                    //关联时加入关联，需要返回当前已有文档的信息
                    if (forAddDependDoc)
                    {
                        x.DocId = this.MainTable.GetFldValue<int>("DOC_ID", 0);
                        x.ExistsInDB = (x.DocId == 0) ? false : true;
                        return false;
                    }

                    this.SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1008", ""), new string[] { fileUserName }), CESEnum_ErrType.UserError);
                    return false;
                }
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        /// <summary>
        /// 重命名一个文档(无权判断)
        /// </summary>
        /// <param name="x"></param>
        /// <param name="newDocName"></param>
        /// <param name="newFileName"></param>
        /// <returns></returns>
        public bool Rename(ESDmDoc x, string newDocName, string newFileName)
        {
            // Renames a document that is not checked out and raises its revision. The current file
            // is backed up to history first; when the file name changes, the physical file is
            // copied to a new trunk path for revision+1 and CheckIn_ records that path, otherwise
            // CheckIn_ keeps the old one. After the commit a log entry is written.
            bool alreadyTrans = false;
            string oldFilePath = "";
            bool needUploadFile = true;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref alreadyTrans);
                if (string.IsNullOrEmpty(newDocName))
                {
                    this.SetErr(ResourceExternal.LoadResString("R1015", ""), CESEnum_ErrType.UserError);
                    return false;
                }
                if (string.IsNullOrEmpty(newFileName))
                {
                    this.SetErr(ResourceExternal.LoadResString("R1016", ""), CESEnum_ErrType.UserError);
                    return false;
                }
                //名字没有发生变化
                if ((newDocName == x.DocName) && (newFileName == x.FilenameUser))
                {
                    this.SetErr(ResourceExternal.LoadResString("R1017", ""), CESEnum_ErrType.UserError);
                    return false;
                }
                // docCheck fails when the document is checked out; its message is replaced with
                // one naming the user who holds the checkout.
                if (!docCheck(x, false, false))
                {
                    this.SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1018", ""), new string[] { x.CheckoutByName }), CESEnum_ErrType.UserError);
                    return false;
                }
                if (!SaveBackUp(x))
                {
                    return false;
                }
                string docOrginPath = x.RelativePhyPath;//文件原位置
                string oldDocName = x.DocName;
                string oldFileNameUser = x.FilenameUser;
                //是否改名物理文件
                if ((newFileName != x.FilenameUser))
                {
                    // uploadNewPhsicalFile returns the copy's path in oldFilePath; the finally
                    // block uses the same variable to remove that copy if the rename does not
                    // reach its commit.
                    if (!uploadNewPhsicalFile(x, newFileName, docOrginPath, ref oldFilePath))
                    {
                        return false;
                    }
                }
                // When the file name is unchanged oldFilePath is empty and CheckIn_ keeps
                // RelativePhyPath. keeyCheckOut true leaves the checkout columns as read and
                // refreshes the local record.
                if (!CheckIn_(x, oldFilePath, true, newDocName, newFileName))
                {
                    return false;
                }
                bool ret = base.CommitTrans(ref alreadyTrans);
                if (!ret)
                {
                    return false;
                }
                // Past the commit the copy belongs to the document, so the finally block must no
                // longer delete it.
                needUploadFile = false;
                if (newFileName != x.FilenameUser)
                {
                    deleteFile(x.RepositoryId, docOrginPath);
                }

                //save log
                DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1022", ""), "", x.DocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpUpdate
                  , ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1023", ""), new string[] { oldDocName, oldFileNameUser, newDocName, newFileName, x.Version
                  , x.PathName }), x.RepositoryId, x.PathId, "", x.Revision);

                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
                // needUploadFile is still true on every path that did not reach the commit,
                // validation failures included; oldFilePath stays empty unless a copy was made, so
                // only an actual copy is removed.
                if (needUploadFile)
                {
                    if (!string.IsNullOrEmpty(oldFilePath))
                    {
                        deleteFile(x.RepositoryId, oldFilePath);
                    }
                }
            }
        }

        /// <summary>
        /// 变更类型
        /// </summary>
        /// <param name="x"></param>
        /// <param name="caxDocType"></param>
        /// <returns></returns>
        public bool ChgType(ESDmDoc x, CESEnum_CaxDocType caxDocType)
        {
            // Changes only the document type of a document that is not checked out. CheckIn_ with
            // an empty path keeps the physical file and its path but raises revision and version
            // by one; no history backup is made.
            bool alreadyTrans = false;//开始新事务
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref alreadyTrans);

                if (!docCheck(x, false, false))
                {
                    this.SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1072", ""), new string[] { x.CheckoutByName }), CESEnum_ErrType.UserError);
                    return false;
                }
                x.CaxDocType = (int)caxDocType;
                if (!CheckIn_(x, "", true))
                {
                    return false;
                }
                bool ret = base.CommitTrans(ref alreadyTrans);
                if (!ret)
                {
                    return false;
                }

                //保存日志
                DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1073", ""), "", x.DocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpUpdate
                  , ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1074", ""), new string[] { x.DocName, x.FilenameUser, caxDocType + "", x.Version
                  , x.PathName }), x.RepositoryId, x.PathId, "", x.Revision);

                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
            }
        }

        /// <summary>
        /// 删除一个物理文件
        /// </summary>
        /// <param name="repositoryId"></param>
        /// <param name="relativeObj">物理文件</param>
        /// <returns></returns>
        internal bool deleteFile(int repositoryId, string relativeObj)
        {
            // Removes one physical file from the repository through the NFS client; a failure sets
            // the error and returns false, and CheckIn and Delete call it after their commit
            // without checking the result.
            if (!m_oDmNfsClient.DeleteFile(repositoryId, relativeObj))
            {
                this.SetErr(m_oDmNfsClient.errDescription);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 检入检出都调用同样的方法
        /// </summary>
        /// <param name="x"></param>
        /// <param name="posPath">文件位置</param>
        /// <param name="keeyCheckOut">是否保持检出</param>
        /// <param name="newDocName">新文档名</param>
        /// <param name="newFileName">新文件名</param>
        /// <returns></returns>
        private bool CheckIn_(ESDmDoc x, string posPath, bool keeyCheckOut = true
          , string newDocName = "", string newFileName = "")
        {
            // Shared row update for check-in, rename and type change. It stamps the operator and
            // time, raises Revision by one and sets Version to its text (revision 3 becomes 4 and
            // "4"), optionally replaces path, names and checkout columns, then writes the whole
            // row by DOC_ID. It opens no transaction, so the caller's transaction covers it.
            x.OperatorId = base.st.loginInfo.userId;
            x.OperatorName = base.st.loginInfo.userName;
            x.OperateTime = DateTime.Now;
            x.Revision++;
            x.Version = x.Revision.ToString();
            // An empty posPath keeps the current RelativePhyPath, which ChgType and a Rename
            // without a file-name change rely on.
            if (!string.IsNullOrEmpty(posPath))
            {
                x.RelativePhyPath = posPath;
            }
            if (!keeyCheckOut)
            {
                x.CheckoutById = 0;
                x.CheckoutByName = "";
                x.CheckoutTime = DateTime.MinValue;
                x.State = (int)CESENUM_DMDOC_STATE.kDmDocStateReadonly;
                x.CheckOut_kk = "";
                x.CheckOutComputerName = "";
                x.CheckOutComputerIp = "";
            }
            if (!string.IsNullOrEmpty(newDocName))
            {
                x.DocName = newDocName;
            }
            if (!string.IsNullOrEmpty(newFileName))
            {
                x.FilenameUser = newFileName;
            }
            dtoDm(x);
            base.MainTable.SetFilter("DOC_ID", x.DocId);
            if (!base.MainTable.UpdateByFilter())
            {
                this.SetErr(MainTable.ErrInfo);
                return false;
            }
            // With the checkout kept, the local record is saved under the raised revision so it
            // matches the updated database row.
            if (keeyCheckOut)
            {
                //设置本地文档信息
                if (
                  !m_oDocLocalObj.SaveLocalDoc(x.DocId, x.Revision, m_oConnState.loginInfo.userId
                  , x.LocalPath, x.CRC, x.CheckOut_kk))
                {
                    this.SetErr(m_oDocLocalObj.ErrInfo);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// 保存历史备份
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        internal bool SaveBackUp(ESDmDoc x)
        {
            // Trims old history, then copies the current trunk file into history and records a
            // history row. The repository's HistoryPart and HistoryRecords settings drive it: with
            // HistoryPart 0 nothing is trimmed and a backup is always attempted.
            ESDmRepository Rep = new ESDmRepository();
            Rep.Connect(st);
            ESDm di = Rep.GetOne(x.RepositoryId, false);
            if (di == null)
            {
                this.SetErr(Rep.ErrInfo);
                return false;
            }
            if (di.HistoryPart != 0)
            {
                // HistoryRecords - 1 rows are kept so that, with the backup added below, the count
                // reaches HistoryRecords: with HistoryRecords 3 the newest two non-baseline rows
                // stay and this backup makes three.
                deleteDocHisorySurplus(x.RepositoryId, x.DocId, di.HistoryRecords - 1);
                //允许0归档，且该文档版本不在基线中，则没有必要备份
                if (di.HistoryRecords == 0)
                {
                    // With no history allowed, a backup is made only when a baseline references
                    // this revision; otherwise the method succeeds without copying anything.
                    string sql1 = "select 1 from ES_DMBASELINE_DOCS where DOC_ID=? and REVISION=?";
                    cESParams ppr = new cESParams();
                    ppr.SetInt(0, "DOC_ID", x.DocId);
                    ppr.SetInt(1, "REVISION", x.Revision);
                    IESRecordset rsd0 = m_oDba.ExecQuery(sql1, ppr);
                    using (rsd0)
                    {
                        if (rsd0.eof)
                        {
                            return true;
                        }
                    }
                }
            }
            //备份路径位置
            string posPath = "";
            if (!doupHistoryFile(x, ref posPath) && ErrNumber != -1)//-1为文件丢失，后面会增加这条记录
            {
                return false;
            }
            // When the copy failed with ErrNumber -1, posPath already holds the path setUploadPath
            // computed, so the history row is still added with that path.
            if (!AddDmDocHistory(x, posPath))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// 历史文档处理
        /// </summary>
        /// <param name="x"></param>
        /// <param name="historyPath"></param>
        /// <param name="index"></param>
        /// <returns></returns>
        public bool AddDmDocHistory(ESDmDoc x, string historyPath, int index = 0)
        {
            // Fills history row 'index' from x and inserts the history sub table with Add2DB; it
            // opens no transaction, so SaveBackUp's caller and Delete run it inside theirs.
            dtoHis(x, historyPath, index);
            BOTable hisTable = SubTable("ES_DMDOC_HISTORY");
            if (!hisTable.Add2DB())
            {
                this.SetErr(hisTable.ErrInfo);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 复制出新物理文件，并返回新物理文件位置
        /// </summary>
        /// <param name="x"></param>
        /// <param name="newFileName">新文件名</param>
        /// <param name="docOrginPath">原物理文件位置</param>
        /// <param name="oldFilePath">新物理文件位置</param>
        /// <returns></returns>
        private bool uploadNewPhsicalFile(ESDmDoc x, string newFileName, string docOrginPath, ref string oldFilePath)
        {
            //上传新文件位置
            if (!setUploadPath(x.DocId, x.Revision + 1, newFileName, x.CaxDocType, ref oldFilePath, false))
            {
                return false;
            }
            //上传方式为copy
            if (!m_oDmNfsClient.CopyFileTo(x.RepositoryId, docOrginPath, oldFilePath))
            {
                this.SetErr(m_oDmNfsClient.errDescription);
                return false;
            }
            // Success leaves oldFilePath holding the trunk path for revision+1 under newFileName,
            // a server-side copy of docOrginPath made by CopyFileTo.
            return true;
        }

        /// <summary>
        /// 上传备份文件,并返回备份路径及备份文件名
        /// </summary>
        /// <param name="x"></param>
        /// <param name="peth">返回备份文件路径</param>
        /// <returns></returns>
        private bool doupHistoryFile(ESDmDoc x, ref string peth)
        {
            // Copies the current trunk file on the server into a history path named with the
            // current revision; peth is set before the copy, so it holds the path even when the
            // copy fails.
            if (!setUploadPath(x.DocId, x.Revision, x.FilenameUser, x.CaxDocType, ref peth, true))
            {
                return false;
            }
            //上传方式为copy
            if (!m_oDmNfsClient.CopyFileTo(x.RepositoryId, x.RelativePhyPath, peth))
            {
                this.SetErr(m_oDmNfsClient.errDescription);
                return false;
            }
            return true;
        }

        private bool setUploadPath(int docId, int revision, string filenameUser, int caxDocType, ref string path
          , bool hasHistory = false)
        {
            // Builds a repository-relative path: "\history\" or "\trunk\", then year, two-digit
            // month and two-digit day from dt1, a fixed "1" folder, and the name from
            // docId2FilenameSys_, e.g. "\trunk\<yyyy>\<MM>\<dd>\1\42_3_a.txt". dt1 starts as local
            // time and is passed by ref to DBHelper.GetSysDate. The method returns true on every
            // path.
            DateTime dt1 = DateTime.Now;
            DateTime dt2 = DateTime.Now;
            DBHelper.GetSysDate(m_oDba, ref dt1, ref dt2);
            if (hasHistory)
            {
                path = "\\history\\";
            }
            else
            {
                path = "\\trunk\\";
            }
            path += dt1.Year + "\\" + dt1.Month.ToString("00") + "\\" + dt1.Day.ToString("00")
              + "\\1\\"
              + docId2FilenameSys_(docId, revision, filenameUser, caxDocType);
            return true;
        }

        /// <summary>
        /// doc id to phisical file name
        /// </summary>
        private string docId2FilenameSys_(int docId, int revision, string filenameUser, int caxDocType)
        {
            // The physical name is docId, revision and the user file name joined by underscores,
            // e.g. 42_3_a.txt; for CaxTypeProe documents the user name first goes through
            // Pubfunc.ProFileNameNoVer.
            return docId.ToString() + "_" + revision.ToString()
              + "_" + (caxDocType == (int)CESEnum_CaxDocType.CaxTypeProe ? Pubfunc.ProFileNameNoVer(filenameUser) : filenameUser);
        }

        /// <summary>
        /// 删除超出历史库允许数目的历史文档(基线中的除外)
        /// </summary>
        /// <param name="repositoryId"></param>
        /// <param name="docId"></param>
        /// <param name="dBackupLenMax">允许备份的数目</param>
        private void deleteDocHisorySurplus(int repositoryId, int docId, int dBackupLenMax)
        {
            // Lists the document's history rows that no baseline references, newest revision
            // first, skips the first dBackupLenMax and deletes the rest, each database row and
            // then its physical file. Example: revisions 9, 8, 7, 6, 5 with dBackupLenMax 2 keep 9
            // and 8 and delete 7, 6 and 5.
            cESParams ppr = new cESParams();
            ppr.SetInt(0, "DOC_ID", docId);
            string sql = "SELECT";
            sql += " FILE_ID,DOC_ID,REVISION,PHYURL";
            sql += " FROM ES_DMDOC_HISTORY";
            sql += " WHERE DOC_ID=? AND NOT EXISTS (SELECT 1 FROM ";
            sql += " ES_DMBASELINE_DOCS WHERE DOC_ID=ES_DMDOC_HISTORY.DOC_ID";
            sql += " AND REVISION=ES_DMDOC_HISTORY.REVISION) ORDER BY REVISION DESC";
            IESRecordset rs = m_oDba.ExecQuery(sql, ppr);
            using (rs)
            {
                // With HistoryRecords 0 the limit is -1, so any listed row enters here, and the
                // skip loop, starting from -1, skips nothing: every non-baseline history row is
                // deleted.
                if (rs.rowCount > dBackupLenMax)
                {
                    //跳过允许保留的行数
                    for (int i = dBackupLenMax; i > 0; i--)
                    {
                        rs.MoveNext();
                    }
                    //从dBackupLenMax行开始到recordCount直接删除
                    int fileId = 0;
                    string posUrl = "";
                    while (!rs.eof)
                    {
                        fileId = rs.get_fieldsInt("FILE_ID");
                        posUrl = rs.get_fieldsText("PHYURL");
                        sql = "DELETE FROM ES_DMDOC_HISTORY WHERE FILE_ID=?";
                        ppr = new cESParams();
                        ppr.SetInt(0, "FILE_ID", fileId);
                        m_oDba.ExecSql(ref sql, ppr);
                        m_oDmNfsClient.DeleteFile(repositoryId, posUrl);
                        rs.MoveNext();
                    }
                }
            }
        }

        /// <summary>
        /// 取消检出
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        public bool CancelCheckOut(ESDmDoc x)
        {
            // Returns a checked-out document to read-only. docCheck(x, true, false) requires only
            // that it is checked out, not by whom; state() clears the checkout columns in the
            // database inside the transaction opened here, and the local copy at x.LocalPath is
            // made read-only.
            bool alreadyTrans = false;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref alreadyTrans);

                //文档须处于检出状态
                if (!docCheck(x, true, false))
                {
                    return false;
                }
                if (!state(x, CESENUM_DMDOC_STATE.kDmDocStateReadonly))
                {
                    return false;
                }
                //本地文档设为只读
                setReadOnly(x.LocalPath);

                //更新文档状态
                x.CheckoutById = 0;
                x.CheckoutByName = "";
                x.CheckoutTime = DateTime.Now;
                x.State = (int)CESENUM_DMDOC_STATE.kDmDocStateReadonly;
                bool ret1 = base.CommitTrans(ref alreadyTrans);
                if (!ret1)
                {
                    return false;
                }

                //保存日志
                DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1028", ""), "", x.DocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpCancelCheckOut
                  , ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1029", ""), new string[] { x.DocName, x.FilenameUser, x.Version, x.PathName }), x.RepositoryId, x.PathId, "", x.Revision);
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
            }
        }

        /// <summary>
        /// 判断文档状态
        /// </summary>
        /// <param name="x"></param>
        /// <param name="ljx">文档需处于检出状态</param>
        /// <param name="ljs">文档需由本人在本机检出</param>
        /// <returns></returns>
        internal bool docCheck(ESDmDoc x, bool ljx = false, bool ljs = false, string errInfo = "")
        {
            // Three modes: ljx true requires the document to be checked out; otherwise ljs true
            // requires it to be checked out by the current user with CheckOut_kk equal to
            // LocalCheckOut_kk; with both false it must not be checked out. A non-empty errInfo
            // replaces the default message. CancelCheckOut uses the first mode, CheckIn the
            // second, CheckOut, Rename, ChgType and Delete the third.
            if (ljx)
            {
                if (x.State != (int)CESENUM_DMDOC_STATE.kDmDocStateCheckedout)
                {
                    if (string.IsNullOrEmpty(errInfo))
                    {
                        errInfo = ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1009", ""), new string[] { x.DocName });
                    }
                    this.SetErr(errInfo, CESEnum_ErrType.UserError);
                    return false;
                }
            }
            else
            {
                if (ljs)
                {
                    if (x.State != (int)CESENUM_DMDOC_STATE.kDmDocStateCheckedout)
                    {
                        if (string.IsNullOrEmpty(errInfo))
                        {
                            errInfo = ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1010", ""), new string[] { x.DocName });
                        }
                        this.SetErr(errInfo, CESEnum_ErrType.UserError);
                        return false;
                    }
                    if (x.CheckoutById != m_oConnState.loginInfo.userId)
                    {
                        if (string.IsNullOrEmpty(errInfo))
                        {
                            errInfo = ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1011", ""), new string[] { x.CheckoutByName });
                        }
                        this.SetErr(errInfo, CESEnum_ErrType.UserError);
                        return false;
                    }
                    // The serial comparison ties the check-in to the local copy made by that same
                    // checkout: a local record left from an earlier checkout carries a different
                    // serial.
                    if (x.CheckOut_kk != x.LocalCheckOut_kk)
                    {
                        if (string.IsNullOrEmpty(errInfo))
                        {
                            errInfo = ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1065", ""), new string[] { x.DocName });
                        }
                        this.SetErr(errInfo, CESEnum_ErrType.UserError);
                        return false;
                    }
                }
                else
                {
                    if (x.State == (int)CESENUM_DMDOC_STATE.kDmDocStateCheckedout)
                    {
                        if (string.IsNullOrEmpty(errInfo))
                        {
                            errInfo = ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1012", ""), new string[] { x.CheckoutByName });
                        }
                        this.SetErr(errInfo, CESEnum_ErrType.UserError);
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// 检查检入操作涉及的文档(X)的状态
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        public bool CanCheckIn(ESDmDoc x)
        {
            // Pre-check for a check-in: checked out, by the current user, then the user's local
            // record is loaded into x and must give a local path. It does not compare serials;
            // CheckIn does that through docCheck using the LocalCheckOut_kk loaded here, so
            // calling this first also prepares x for CheckIn.
            this.ClearErr();
            //判断状态是否为检出中
            if (x.State != (int)CESENUM_DMDOC_STATE.kDmDocStateCheckedout)
            {
                this.SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1010", ""), new string[] { x.DocName }), CESEnum_ErrType.UserError);
                return false;
            }
            //判断检出用户是否为当前用户
            if (x.CheckoutById != m_oConnState.loginInfo.userId)
            {
                this.SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1011", ""), new string[] { x.CheckoutByName }), CESEnum_ErrType.UserError);
                return false;
            }
            //得到本地文档信息
            if (
              !m_oDocLocalObj.TryGetLocalInfo(x.DocId, x.Revision, m_oConnState.loginInfo.userId
              , ref x.LocalPath, ref x.LocalCRC, ref x.LocalCheckOut_kk, ref x.LocalRevision))
            {
                this.SetErr(m_oDocLocalObj.ErrInfo);
                return false;
            }

            //验证本地路径是否存在
            if (string.IsNullOrEmpty(x.LocalPath))
            {
                this.SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1013", ""), new string[] { x.DocName }), CESEnum_ErrType.UserError);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 根据本地文件路径获取文档ID
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="docId"></param>
        /// <returns></returns>
        public bool GetInfoLocal(string filePath, ref int docId)
        {
            // Reverse lookup in the local store: the document id recorded for a local file path.
            if (!m_oDocLocalObj.TryGetDocId(filePath, ref docId))
            {
                this.SetErr(m_oDocLocalObj.ErrInfo);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 得到文档本地相关信息(路径及CRC，如果未设置，则为空)
        /// </summary>
        /// <param name="xs"></param>
        /// <returns></returns>
        bool getDocLocalInfo_(ESDmDocs xs)
        {
            try
            {
                // Fills the Local fields of each document from the current user's local records
                // keyed by id and revision; an empty collection succeeds at once and the first
                // failed lookup stops the loop with false.
                base.ClearErr();
                if (xs.Count == 0)
                {
                    return true;
                }
                //设定本地路径
                int i;
                ESDmDoc x;
                for (i = 0; i < xs.Count; i++)
                {
                    x = xs[i];
                    if (!m_oDocLocalObj.TryGetLocalInfo(x.DocId, x.Revision, m_oConnState.loginInfo.userId
                      , ref x.LocalPath, ref x.LocalCRC, ref x.LocalCheckOut_kk, ref x.LocalRevision))
                    {
                        this.SetErr(m_oDocLocalObj.ErrInfo);
                        return false;
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        /// <summary>
        /// 得到列表排序字符串
        /// </summary>
        /// <returns></returns>
        private string getColOrderStr()
        {
            // Joins the user's sorted columns in settings order: Sorting 1 gives "KEY asc ", 2
            // gives "KEY desc ", any other value is left out, so two columns give "DOC_NAME asc
            // ,REVISION desc ". With no sorted column the result is empty and callers add no ORDER
            // BY.
            string ret = "";
            ESDmColSettings settings = m_oColSettingRepo.GetAll(st.loginInfo.userId);
            foreach (ESDmColSetting item in settings)
            {
                if (item.Sorting == 1)
                {
                    Pubfunc.f_appItemToList(item.ColKey + " asc ", ref ret, ",", false);
                }
                else if (item.Sorting == 2)
                {
                    Pubfunc.f_appItemToList(item.ColKey + " desc ", ref ret, ",", false);
                }
            }
            return ret;
        }

        /// <summary>
        /// 转移文档到新目录
        /// </summary>
        /// <param name="docId">文档</param>
        /// <param name="folderId">文件夹</param>
        /// <returns></returns>
        public bool ChangeFolder(int docId, int folderId)
        {
            // Moves a document to another folder by updating only the FOLDER_ID column of its row;
            // the physical file keeps its path and revision and history are unchanged.
            bool alreadyTrans = false;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref alreadyTrans);

                //直接更改目录
                base.MainTable.SetFilter("DOC_ID", docId);
                base.MainTable.SetFldValue("FOLDER_ID", folderId);
                if (!base.MainTable.UpdateByFilter("FOLDER_ID"))
                {
                    this.SetErr(MainTable.ErrInfo);
                    return false;
                }

                // After the commit the document is read again so the log can name the new folder
                // through the view's FOLDER_NAME.
                bool ret = base.CommitTrans(ref alreadyTrans);
                if (!ret)
                {
                    return false;
                }
                //重读文档
                ESDmDoc x = GetOne(docId);
                //保存日志
                DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1064", ""), "", x.DocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpTransfer
                  , ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R0", "转移文档 @ 到目录 @"), new string[] { x.DocName, x.FolderName }), x.RepositoryId, x.PathId, "", x.Revision);
                //转移无须修改物理文件
                return true;
            }

            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
            }
        }

        /// <summary>
        /// 逻辑与物理同时删除文档,删除前保存历史备份
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        public bool Delete(ESDmDoc x)
        {
            // Deletes a document that is not checked out: the current file is copied into history
            // with a history row, then the main row is removed, all in one transaction; after the
            // commit a log entry is written and the trunk file deleted. As in SaveBackUp, a copy
            // failure with ErrNumber -1 still lets the history row be added.
            bool alreadyTrans = false;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref alreadyTrans);

                if (!docCheck(x))
                {
                    this.SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1019", ""), new string[] { x.CheckoutByName }), CESEnum_ErrType.UserError);
                    return false;
                }

                //删除文档
                string posUrl = "";
                if (!doupHistoryFile(x, ref posUrl) && ErrNumber != -1)
                {
                    return false;
                }
                if (!AddDmDocHistory(x, posUrl))
                {
                    return false;
                }
                if (!deleteDocDB_(x.DocId))
                {
                    return false;
                }

                bool ret = base.CommitTrans(ref alreadyTrans);
                if (!ret)
                {
                    return false;
                }

                //保存日志
                DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1030", ""), "", x.DocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpDelete
                  , ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1031", "转移文档 @ 到目录 @"), new string[] { x.DocName, x.FilenameUser, x.Version, x.PathName }), x.RepositoryId, x.PathId, "", x.Revision);
                //到仓库服务器删除物理文件
                deleteFile(x.RepositoryId, x.RelativePhyPath);
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
            }
        }

        /// <summary>
        /// 删除数据库中的文档记录
        /// </summary>
        /// <param name="docId"></param>
        /// <returns></returns>
        private bool deleteDocDB_(int docId)
        {
            // Clears values and filters left by earlier steps so DOC_ID is the only filter on the
            // delete.
            base.ClearValuesAndFilter();
            base.MainTable.SetFilter("DOC_ID", docId);
            if (!base.MainTable.Delete(true))
            {
                this.SetErr(MainTable.ErrInfo);
                return false;
            }
            return true;
        }



        /// <summary>
        /// Adds DEPENDON 1 links from x to each id in dependOnDocs, or in x.DependOnDocs when that
        /// argument is empty. Nothing to add returns true before any transaction opens. It writes
        /// the same rows as addDependRelationship but opens its own transaction.
        /// </summary>
        public bool AddDependDoc(ESDmDoc x, string dependOnDocs)
        {
            //当依赖文档串为空时 ,无需添加
            if (!string.IsNullOrEmpty(dependOnDocs))
            {
                x.DependOnDocs = dependOnDocs;
            }
            if (string.IsNullOrEmpty(x.DependOnDocs))
            {
                return true;
            }
            bool alreadyTrans = false;//开始新事务

            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref alreadyTrans);

                string[] subitems = x.DependOnDocs.Split(',');
                for (int i = 0; i < subitems.Length; i++)
                {
                    AddToLinkTable(x.DocId, int.Parse(subitems[i]), 1, i);
                }
                BOTable tableDependLink = SubTable("ES_DMDOC_LINK");
                if (!tableDependLink.Add2DB())
                {
                    this.SetErr(tableDependLink.ErrInfo);
                    return false;
                }

                bool ret = base.CommitTrans(ref alreadyTrans);
                if (!ret)
                {
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
            }
        }

        /// <summary>
        /// prt和drw自动关联
        /// </summary>
        /// <param name="filsSldPrt">零件文件及文档ID</param>
        /// <param name="filsSldDrw">工程图文件及文档ID</param>
        /// <returns></returns>
        public bool AddLinkBetweenPrtAndDrw(Dictionary<String, Int32> filsSldPrt, Dictionary<String, Int32> filsSldDrw)
        {
            // Pairs part files with drawing files by full path: for each part key the text after
            // its last dot is replaced by SLDDRW and looked up in filsSldDrw. Each match adds two
            // dependency rows, one each way, so part dir\a.SLDPRT with id 10 and dir\a.SLDDRW with
            // id 20 give (10,20) and (20,10). No match returns true with nothing written.
            bool bAlreadyTrans = false;//此前是否已经建立了事务对象
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref bAlreadyTrans);

                //构造链接关系一对一
                List<int> depend0 = new List<int>();
                List<int> depend1 = new List<int>();

                IDictionaryEnumerator enu = filsSldPrt.GetEnumerator();
                while (enu.MoveNext())
                {
                    string itemName = enu.Key.ToString();//全路径
                    int currDocId = Int32.Parse(enu.Value.ToString());
                    // A key without a dot makes LastIndexOf return -1 and Substring throw, which
                    // rolls back and fails the whole call.
                    string drwFileName = itemName.Substring(0, itemName.LastIndexOf(".")) + ".SLDDRW";
                    int out0;
                    if (filsSldDrw.TryGetValue(drwFileName, out out0))
                    {
                        depend0.Add(currDocId);
                        depend1.Add(out0);
                        depend0.Add(out0);
                        depend1.Add(currDocId);
                    }
                }
                if (depend0.Count == 0)//没有匹配的文件
                {
                    return true;
                }
                //添加关联
                for (int i = 0; i < depend0.Count; i++)
                {
                    AddToLinkTable(depend0[i], depend1[i], 1, i);
                }

                BOTable m_tableDependLink = SubTable("ES_DMDOC_LINK");
                if (!m_tableDependLink.Add2DB())
                {
                    this.SetErr(m_tableDependLink.ErrInfo);
                    return false;
                }
                //只有当开始新事务时才提交事务
                bool ret = base.CommitTrans(ref bAlreadyTrans);
                if (!ret)
                {
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref bAlreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(bAlreadyTrans);
            }
        }

        /// <summary>
        /// 自动关联PRT文件到DRW文件
        /// </summary>
        public bool AddLinkWithPrtFile(ESDmDoc x)
        {
            // For a drawing, looks in the same folder for a part whose user file name has .SLDDRW
            // swapped for .SLDPRT by a case-sensitive replace, and adds one dependency row from
            // the part to the drawing. No matching part returns true with nothing written; only
            // the first row returned is used.
            bool alreadyTrans = false;//此前是否已经建立了事务对象
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref alreadyTrans);

                //drw文件的prt自动关联
                string prtFileName = x.FilenameUser.Replace(".SLDDRW", ".SLDPRT");
                //查找匹配的零件,如找到则添加到关联表中
                cESParams ppr = new cESParams();
                ppr.SetInt(0, "FOLDER_ID", x.FolderId);
                ppr.SetText(1, "FILENAME_USER", prtFileName);
                using (IESRecordset rs = m_oDba.SelectTable("ES_DMDOC", "DOC_ID", ppr))
                {
                    if (rs.eof)
                    {
                        return true;
                    }
                    int docId = rs.get_fieldsInt(0);
                    AddToLinkTable(docId, x.DocId, 1);
                }

                BOTable tableDependLink = SubTable("ES_DMDOC_LINK");
                if (!tableDependLink.Add2DB())
                {
                    this.SetErr(tableDependLink.ErrInfo);
                    return false;
                }
                bool ret = base.CommitTrans(ref alreadyTrans);
                if (!ret)
                {
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                base.RollbackTrans(ref alreadyTrans);
                return false;
            }
            finally
            {
                base.EndTrans(alreadyTrans);
            }
        }
    }
