/*
 * Data holders for baselines: a baseline within a repository, the folders it records and the
 * document revisions it pins, each paired with a BOList collection. Every class marks itself as
 * existing in the database when its state is initialised.
 */
using System;


    //机构或资料夹
    public class ESDmBaseLineFolder : ESDmBase
    {
        public int BaseLineId;
        public int FolderId;
        public string FolderName;
        public int ParentFolderId;
        public string PathId;
        public string PathName;
        public int FolderLevel;

        internal override void InitializeState()
        {
            this.ExistsInDB = true;
        }
    }

    //机构或资料夹列表
    public class ESDmBaseLineFolders : BOList<ESDmBaseLineFolder>
    {
    }

    //基线档案
    public class ESDmBaseLineDoc : ESDmBase
    {
        public int BaseLineId;
        public int DocId;
        /// <summary>
        /// The document revision that the baseline records for DocId.
        /// </summary>
        public int Revision;

        internal override void InitializeState()
        {
            this.ExistsInDB = true;
        }
    }

    //基线档案列表
    public class ESDmBaseLineDocs : BOList<ESDmBaseLineDoc>
    {
    }

    //基线文档夹
    public class ESDmBaseLine : ESDmBase
    {
        public int BaseLineId;
        /// <summary>
        /// Set to BaseLineId when the state is initialised, so it keeps the id the object was
        /// loaded with even if BaseLineId is changed later.
        /// </summary>
        public int BaseLineId_0;
        public int RepositoryId;
        public string BaseLineName;
        public DateTime CreateTime;
        public string Description;

        internal override void InitializeState()
        {
            this.ExistsInDB = true;
            this.BaseLineId_0 = this.BaseLineId;
        }
    }

    //列表
    public class ESDmBaseLines : BOList<ESDmBaseLine>
    {
    }
