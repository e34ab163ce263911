/*
 * Defines baseline data objects: a baseline with its repository, name, creation time and
 * description, the folders and document revisions tied to a baseline id, and a list type for each
 * of the three.
 */
using System;
using ESBasic;
using ESDevComm;
using ESBasic.Security;
using CLDBCommon;
using ESNas.NasSystemData;

namespace ESDmAdm
{
    /// <summary>
    /// 版本基线目录
    /// </summary>
	public class ESDmBaseLineFolder : ESDmBase
	{
		public int BaseLineId;
		public int FolderId;
		public string FolderName;
		public int ParentFolderId;
		public string PathId;
		public string PathName;
		public int FolderLevel;

		internal override void InitObjState()
		{
			this.ExistsInDB = true;
		}
	}

    public class ESDmBaseLineFolders : BOList<ESDmBaseLineFolder>
    {

    }

    /// <summary>
    /// 版本记录
    /// </summary>
	public class ESDmBaseLineDoc : ESDmBase
	{
		public int BaseLineId;
		public int DocId;
		public int Revision;

		internal override void InitObjState()
		{
			this.ExistsInDB = true;
		}
	}

    public class ESDmBaseLineDocs : BOList<ESDmBaseLineDoc>
    {

    }

    /// <summary>
    /// 版本基线
    /// </summary>
    public class ESDmBaseLine : ESDmBase
    {
        public int BaseLineId;
        public int BaseLineId_0;

        public int RepositoryId;
        public string BaseLineName;
        public DateTime CreateTime;
        public string Description;

        internal override void InitObjState()
        {
            this.ExistsInDB = true;
            // When object state is initialized, BaseLineId is copied into BaseLineId_0, keeping
            // the id seen at that point next to the field that can change later.
            BaseLineId_0 = this.BaseLineId;
        }
    }

    public class ESDmBaseLines : BOList<ESDmBaseLine>
    {

    }
}
