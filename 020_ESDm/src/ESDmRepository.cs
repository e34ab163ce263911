/*
 * Manages document repositories. Each repository is a row in ES_DMREPOSITORY, a matching folder
 * record, a set of manager users in ES_DMMANAGE, and a directory tree on a file server reached
 * through NfsWrapper. Connect must run before any database call: it links the folder and authority
 * repositories into this object's transaction, while the log repository gets its own connection.
 * Save, Delete and SaveTransfer clear errors and filters, change rows inside a transaction and
 * write a log entry; failures are recorded with SetErr and reported as false or null. Backup and
 * copy operations first compare the repository's recorded file sizes with the free disk space the
 * file server reports.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using ClESNfs;
using System.Xml;

public class ESDmRepository : BOSet
{
	/// <summary>
	/// Talks to the file server for folder creation, space queries, renames and backup or copy
	/// jobs.
	/// </summary>
	private NfsWrapper m_oNfs = new NfsWrapper();
	private ESDmFolderRepo m_oFolderRepo = new ESDmFolderRepo();
	/// <summary>
	/// Joined to this object's transaction in Connect, so manager changes commit or roll back with
	/// the repository row.
	/// </summary>
	private ESDmAuthRepo m_oAuthorityRepo = new ESDmAuthRepo();
	/// <summary>
	/// Connected separately rather than joined, so its saves do not take part in this object's
	/// transaction.
	/// </summary>
	private ESDmLogRepo m_oDmLogRepo = new ESDmLogRepo();

	public int dataPort()
	{
		return m_oNfs.dataPort;
	}

	/// <summary>
	/// The base connection must be set before the folder and authority repositories join its
	/// transaction.
	/// </summary>
	public void Connect(CESTypeConnState st)
	{
		base.Connect(st);
		m_oNfs.Connect(st);
		m_oFolderRepo.JoinTrans(this);
		m_oAuthorityRepo.JoinTransWith(this);
		m_oDmLogRepo.Connect(st);
	}

	/// <summary>
	/// An object built this way has no connection, so Connect must be called before any query or
	/// save.
	/// </summary>
	public ESDmRepository()
	{
		this.Init_();
	}

	public ESDmRepository(CESTypeConnState c)
	{
		this.Init_();
		this.Connect(c);
	}

	/// <summary>
	/// Declares the table layout that every query, insert and update in this class relies on.
	/// FOLDER_ID and NAME are registered as alternate keys. ES_DMMANAGE is a one-to-many sub-table
	/// of user ids per repository, tied by REPOSITORY_ID with a cascade delete action.
	/// </summary>
	protected override void Init_()
	{
		this.SetMainTable("ES_DMREPOSITORY", "", "", "", "", "");
		this.AddFldInMain("REPOSITORY_ID", ESDataTypes.ESInt, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("FOLDER_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("NAME", ESDataTypes.ESString, "", "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("SERVER", ESDataTypes.ESString, "", "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("PORT", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("WinUser", ESDataTypes.ESString, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("WinUserPwd", ESDataTypes.ESString, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("PHYPATH", ESDataTypes.ESString, "", "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("REPOSITORY_DESC", ESDataTypes.ESString, "", "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("CREATOR_ID", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("CREATOR_NAME", ESDataTypes.ESString, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("CREATE_TIME", ESDataTypes.ESDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("HistoryPart", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("HistoryRecords", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("ClearTempFile", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.AddFldInMain("SetFileReadOnly", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false);
		this.MainTable.AddAk("FOLDER_ID", 0);
		this.MainTable.AddAk("NAME", 0);
		this.AddSubTable("ES_DMMANAGE", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
		this.AddFldInSub("ES_DMMANAGE", "REPOSITORY_ID", ESDataTypes.ESInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false);
		this.AddFldInSub("ES_DMMANAGE", "USER_ID", ESDataTypes.ESInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false);
		this.AddFk("ES_DMMANAGE", "REPOSITORY_ID", "REPOSITORY_ID", Enum_DelAction.cascade, Enum_DelAction.none);
	}

	/// <summary>
	/// Copies an ESDm into the given row of MainTable before Add2DB or Update2DB. RepositoryId_0 is
	/// passed alongside the current id as the row's previous key value.
	/// </summary>
	private void senFld_(ESDm x, int curRow = 0)
	{
		this.MainTable.SetFldValue("REPOSITORY_ID", x.RepositoryId, x.RepositoryId_0, curRow, null, Enum_FldValueState.normal, true, false);
		this.MainTable.SetFldValue("FOLDER_ID", x.FolderId, curRow);
		this.MainTable.SetFldValue("NAME", x.Name, curRow);
		this.MainTable.SetFldValue("SERVER", x.Server, curRow);
		this.MainTable.SetFldValue("PORT", x.Port, curRow);
		this.MainTable.SetFldValue("WinUser", x.WinUser, curRow);
		this.MainTable.SetFldValue("WinUserPwd", x.WinUserPwd, curRow);
		this.MainTable.SetFldValue("PHYPATH", x.Phypath, curRow);
		this.MainTable.SetFldValue("REPOSITORY_DESC", x.RepositoryDesc, curRow);
		// A new repository gets the current time as CREATE_TIME; an existing one keeps the time it
		// was loaded with.
		if (x.ExistsInDB == false)
		{
			this.MainTable.SetFldValueCurrentTime("CREATE_TIME", curRow);
		}
		else
		{
			this.MainTable.SetFldValue("CREATE_TIME", x.CreateTime, curRow);
		}
		this.MainTable.SetFldValue("CREATOR_ID", x.CreatorId, curRow);
		this.MainTable.SetFldValue("CREATOR_NAME", x.CreatorName, curRow);
		this.MainTable.SetFldValue("HistoryPart", x.HistoryPart, curRow);
		this.MainTable.SetFldValue("HistoryRecords", x.HistoryRecords, curRow);
		// Booleans are stored as 1 or 0; getFromRdoCurRow_ turns only 1 back into true.
		this.MainTable.SetFldValue("ClearTempFile", x.ClearTempFile ? 1 : 0, curRow);
		this.MainTable.SetFldValue("SetFileReadOnly", x.SetFileReadonly ? 1 : 0, curRow);
	}

	/// <summary>
	/// Builds an ESDm from one loaded row and marks it as existing. RepositoryId_0 and Name_0
	/// record the loaded values, which save_NotNew_ and the update log use to detect a rename.
	/// </summary>
	private ESDm getFromRdoCurRow_(int curRow = 0)
	{
		ESDm x = new ESDm();
		x.ExistsInDB = true;
		x.RepositoryId = this.MainTable.GetFldValue<int>("REPOSITORY_ID", curRow, false);
		x.RepositoryId_0 = x.RepositoryId;
		x.FolderId = this.MainTable.GetFldValue<int>("FOLDER_ID", curRow, false);
		x.Name = this.MainTable.GetFldValue<string>("NAME", curRow, false);
		x.Name_0 = x.Name;
		x.Server = this.MainTable.GetFldValue<string>("SERVER", curRow, false);
		x.Port = this.MainTable.GetFldValue<int>("PORT", curRow, false);
		x.WinUser = this.MainTable.GetFldValue<string>("WinUser", curRow, false);
		x.WinUserPwd = this.MainTable.GetFldValue<string>("WinUserPwd", curRow, false);
		x.Phypath = this.MainTable.GetFldValue<string>("PHYPATH", curRow, false);
		x.RepositoryDesc = this.MainTable.GetFldValue<string>("REPOSITORY_DESC", curRow, false);
		x.CreateTime = this.MainTable.GetFldValue<DateTime>("CREATE_TIME", curRow, false);
		x.CreatorId = this.MainTable.GetFldValue<int>("CREATOR_ID", curRow, false);
		x.CreatorName = this.MainTable.GetFldValue<string>("CREATOR_NAME", curRow, false);
		x.HistoryPart = this.MainTable.GetFldValue<int>("HistoryPart", curRow, false);
		x.HistoryRecords = this.MainTable.GetFldValue<int>("HistoryRecords", curRow, false);
		x.ClearTempFile = this.MainTable.GetFldValue<int>("ClearTempFile", curRow, false) == 1;
		x.SetFileReadonly = this.MainTable.GetFldValue<int>("SetFileReadOnly", curRow, false) == 1;
		return x;
	}

	/// <summary>
	/// Returns null in three cases: the query fails, no row matches, or file statistics were
	/// requested and could not be read. Callers can tell these apart only through the error state.
	/// </summary>
	public ESDm GetOne(int repositoryId, bool getFilesInfo = false)
	{
		ClearErr();
		ClearValuesAndFilter();
		MainTable.SetFilter("REPOSITORY_ID", repositoryId);
		if (!MainTable.GetOne("", false))
		{
			return null;
		}
		if (MainTable.RecordNum == 0)
		{
			return null;
		}
		// Only row 0 is read, because the filter is on a single repository id.
		ESDm o = getFromRdoCurRow_();
		o.InitializeState();
		if (getFilesInfo)
		{
			long totalSize = 0;
			int fileNum = 0;
			string fileSize = "";
			if (!GetFilesInfo(repositoryId, ref totalSize, ref fileNum, ref fileSize))
			{
				return null;
			}
			o.TotalSize = totalSize;
			o.FileNum = fileNum;
			o.FileSize = fileSize;
		}

		return o;
	}

	/// <summary>
	/// Filters the ES_DMMANAGE sub-table on the user, so the list holds only repositories where
	/// that user is a manager, ordered by REPOSITORY_ID. Returns an empty list when there are none
	/// and null on error.
	/// </summary>
	public ESDms GetAllCanManage(int userId)
	{
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			BOTable tManage = SubTable("ES_DMMANAGE");
			tManage.SetFilter("USER_ID", userId);
			if (!GetList(false, false, "REPOSITORY_ID", true))
			{
				return null;
			}
			ESDms os = new ESDms();
			if (MainTable.RecordNum == 0)
			{
				return os;
			}
			ESDm o;
			for (int i = 0; i < MainTable.RecordNum; i++)
			{
				o = getFromRdoCurRow_(i);
				os.Add(o);
			}
			return os;
		}
		catch (Exception ex)
		{
			SetErr(ex);
			return null;
		}
	}

	/// <summary>
	/// New repositories are created through save_new_. Existing ones must first pass a file server
	/// connection test with their stored credentials, then are updated. The log entry is written
	/// only after a successful commit, so a rolled-back save leaves no log.
	/// </summary>
	public bool Save(ESDm x)
	{
		bool isAutoBeginTrans = false;
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			BeginTrans(ref isAutoBeginTrans);
			bool isNew = !x.ExistsInDB;
			if (isNew)
			{
				if (!save_new_(x))
				{
					return false;
				}
			}
			else
			{
				if (!save_notNew_testConn_(x))
				{
					return false;
				}
				if (!save_NotNew_(x))
				{
					return false;
				}
			}

			if (!CommitTrans(ref isAutoBeginTrans))
			{
				return false;
			}

			// Runs before InitializeState, because the update log compares Name_0 with Name to
			// build its text.
			save_afterOk_log_(x, isNew);
			x.InitializeState();
			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESDmRepository.Save: " + ex.Message);
			RollbackTrans(ref isAutoBeginTrans);
			return false;
		}
		finally
		{
			EndTrans(isAutoBeginTrans);
		}
	}

	/// <summary>
	/// The order matters. The path is validated and the server folders are created before any id is
	/// drawn or any row is written. The folder record is created next so its id can be stored in
	/// FOLDER_ID, then the row is inserted, and finally the creating user is made the repository's
	/// manager.
	/// </summary>
	private bool save_new_(ESDm x)
	{
		if (!CheckPhypathIsValid(x))
		{
			return false;
		}
		if (!createPhysicalFolders_(x))
		{
			return false;
		}
		if (x.RepositoryId == 0)
		{
			// A caller-supplied non-zero id is kept; otherwise the next id is drawn from the
			// system id sequence.
			x.RepositoryId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdDmRepoId, 1);
		}
		int folderId = 0;
		if (!m_oFolderRepo.CreateFolder_(x.Name, ref folderId))
		{
			SetErr(m_oFolderRepo.ErrInfo);
			return false; ;
		}
		x.FolderId = folderId;
		x.CreatorId = st.loginInfo.userId;
		x.CreatorName = st.loginInfo.userName;
		senFld_(x, 0);
		if (!MainTable.Add2DB(-1, "", true, -1, false, true))
		{
			SetErr(MainTable.ErrInfo);
			return false;
		}
		if (!m_oAuthorityRepo.IDMZ_EditManage(x.RepositoryId, st.loginInfo.userId.ToString()))
		{
			SetErr(m_oAuthorityRepo.ErrInfo);
			return false;
		}
		return true;
	}

	/// <summary>
	/// Updates the row, then renames the linked folder record only when the name changed, keeping
	/// the folder name equal to the repository name.
	/// </summary>
	private bool save_NotNew_(ESDm x)
	{
		senFld_(x, 0);
		if (!MainTable.Update2DB(-1, "", ""))
		{
			SetErr(MainTable.ErrInfo);
			return false;
		}
		if (x.Name != x.Name_0)
		{
			var f = m_oFolderRepo.GetOne(x.FolderId);
			if (f == null)
			{
				SetErr(m_oFolderRepo.ErrInfo);
				return false;
			}
			f.FolderName = x.Name;
			if (!m_oFolderRepo.Save(f))
			{
				SetErr(m_oFolderRepo.ErrInfo);
				return false;
			}
		}
		return true;
	}


	/// <summary>
	/// Deletes the row and its folder record in one transaction, commits, and then writes the log.
	/// It then renames the server directory to a unique "_history_" name and points the history
	/// rows at the new path.
	/// </summary>
	public bool Delete(int repositoryId)
	{
		bool isAutoBeginTrans = false;
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			BeginTrans(ref isAutoBeginTrans);
			// Read first because Name, FolderId and Phypath are needed after the row is gone. The
			// filter is set afterwards because GetOne clears values and filters.
			var pre = GetOne(repositoryId);
			MainTable.SetFilter("REPOSITORY_ID", repositoryId);
			if (!MainTable.Delete(true))
			{
				SetErr(MainTable.ErrInfo);
				return false;
			}
			// The log object is handed to the folder delete as well as saved after commit, so both
			// operations share one record.
			ESDmLog dmLog = new ESDmLog(ResourceExternal.LoadResString("R1050", ""), "", repositoryId, CESENUM_DMLOG_OBJTYPE.kObjIsRepository
				, CESENUM_DMLOG_OPTYPE.kDmLogOpDelete, ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1051", ""), pre.Name), repositoryId,
			 "." + pre.FolderId + ".");
			if (!m_oFolderRepo.Delete(pre.FolderId, dmLog))
			{
				SetErr(m_oFolderRepo.ErrInfo);
				return false;
			}
			if (!CommitTrans(ref isAutoBeginTrans))
			{
				return false;
			}
			m_oDmLogRepo.Save(dmLog);
			// Ticks plus a random suffix give a name that will not match an earlier deleted copy
			// of the same path.
			string newPhypath = pre.Phypath + "_history_" + DateTime.Now.Ticks.ToString() + "_" + Pubfunc.RandomNumber(2);
			if (!m_oNfs.RenameFolder(repositoryId, "", newPhypath))
			{
				// The database delete is already committed at this point, so a failed rename still
				// reports success and the directory keeps its old path.
				return true;
			}
			pre.Phypath = newPhypath;
			cESParams prms = new cESParams();
			prms.SetText(0, "REPOSITORY_PHYPATH", newPhypath);
			cESParams prmsWhere = new cESParams();
			prmsWhere.SetInt(0, "REPOSITORY_ID", repositoryId);
			// Points ES_DMDOC_HISTORY rows at the renamed directory so they still resolve after
			// the move.
			if (!m_oDba.UpdateTable("ES_DMDOC_HISTORY", prms, prmsWhere, null, null, null))
			{
				SetErr(m_oDba.errDescription, m_oDba.errNumber);
				return false;
			}
			if (!CommitTrans(ref isAutoBeginTrans))
			{
				return false;
			}

			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESDmRepository.Delete: " + ex.Message);
			RollbackTrans(ref isAutoBeginTrans);
			return false;
		}
		finally
		{
			EndTrans(isAutoBeginTrans);
		}
	}

	/// <summary>
	/// Asks the server for its space report only to prove the stored server, port and credentials
	/// work; the report itself is discarded.
	/// </summary>
	private bool save_notNew_testConn_(ESDm x)
	{
		string space = "";
		if (!m_oNfs.getSpace(x.Server, (short)x.Port, x.WinUser, x.WinUserPwd, ref space))
		{
			SetErr(m_oNfs.errDescription);
			return false;
		}
		return true;
	}

	/// <summary>
	/// Rejects a path that equals, contains or lies inside another repository's path on the same
	/// server. Example: an existing D:\dm\a blocks D:\dm\a\b, because "D:\dm\a\b\" is like
	/// "D:\dm\a\%". The same existing path allows D:\dm\ab, because the trailing backslash stops a
	/// match on a sibling name. REPOSITORY_ID&lt;&gt;? excludes the repository being checked.
	/// </summary>
	public bool CheckPhypathIsValid(ESDm x)
	{
		var prms = new cESParams();
		prms.SetText(0, "SERVER", x.Server);
		// Parameter order must follow the order of the ? markers in the SQL: server, pattern for
		// paths below, this path with a trailing backslash, id.
		prms.SetText(1, "PHYPATH", x.Phypath + "\\%");
		prms.SetText(2, "PHYPATH", x.Phypath + "\\");
		prms.SetInt(3, "REPOSITORY_ID", x.RepositoryId);

		string sql = "select 1 from ES_DMREPOSITORY";
		sql += " where (SERVER=? and (PHYPATH +'\\' like ? ESCAPE '''' or ? like PHYPATH +'\\%' ESCAPE ''''))";
		sql += " and REPOSITORY_ID<>?";
		// Databases other than SQL Server get the same query, using CONCAT instead of + for string
		// joining.
		if (m_oDba.DBMSType != DBMSTypes.DBMSType_SQL)
		{
			sql = "select 1 from ES_DMREPOSITORY";
			sql += " where (SERVER=? and (CONCAT(PHYPATH,'\\') like ? ESCAPE '''' or ? like CONCAT(PHYPATH,'\\%') ESCAPE ''''))";
			sql += " and REPOSITORY_ID<>?";
		}

		var rds = m_oDba.ExecQuery(sql, prms);
		using (rds)
		{
			if (rds.eof)
			{
				return true;
			}
			SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1044", ""), x.Phypath));
			return false;
		}
	}

	/// <summary>
	/// Creates the repository root and then its trunk, history and baseline subfolders, stopping at
	/// the first failure.
	/// </summary>
	private bool createPhysicalFolders_(ESDm x)
	{
		if (!m_oNfs.Mk(x.Server, x.Port, x.WinUser, x.WinUserPwd, x.Phypath, ""))
		{
			SetErr(m_oNfs.errDescription);
			return false;
		}
		if (!m_oNfs.Mk(x.Server, x.Port, x.WinUser, x.WinUserPwd, x.Phypath, "trunk"))
		{
			SetErr(m_oNfs.errDescription);
			return false;
		}
		if (!m_oNfs.Mk(x.Server, x.Port, x.WinUser, x.WinUserPwd, x.Phypath, "history"))
		{
			SetErr(m_oNfs.errDescription);
			return false;
		}
		if (!m_oNfs.Mk(x.Server, x.Port, x.WinUser, x.WinUserPwd, x.Phypath, "baseline"))
		{
			SetErr(m_oNfs.errDescription);
			return false;
		}
		return true;
	}

	/// <summary>
	/// New repositories get an add entry. Updates get an update entry whose text appends an extra
	/// part only on rename, then is formatted with the old and new names. The path argument wraps
	/// the folder id in dots, for example ".12." for folder 12.
	/// </summary>
	private void save_afterOk_log_(ESDm x, bool isNew)
	{
		if (isNew)
		{
			DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1045", "")
			, "", x.RepositoryId,
			CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpAdd,
			ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1046", ""), x.Name), x.RepositoryId,
			 "." + x.FolderId + ".");
			return;
		}
		string desc = ResourceExternal.LoadResString("R1047", "");
		if (x.Name != x.Name_0)
		{
			desc += ResourceExternal.LoadResString("R1048", "");
		}
		desc = ResourceExternal.ErrMsg(desc, x.Name_0, x.Name);
		DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1049", ""), "", x.RepositoryId,
			 CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpUpdate,
			desc, x.RepositoryId, "." + x.FolderId + ".");
	}

	/// <summary>
	/// Counts the documents and sums their SIZE_G, SIZE_M and SIZE_B columns. totalSize is
	/// G*1024*1024 + M*1024 + B; for G=1, M=2, B=3 that is 1048576 + 2048 + 3 = 1050627. On an
	/// empty result the ref arguments keep their incoming values.
	/// </summary>
	public bool GetFilesInfo(int repositoryId, ref long totalSize, ref int fileNum, ref string fileSize)
	{
		try
		{
			cESParams prms = new cESParams();
			prms.SetInt(0, "REPOSITORY_ID", repositoryId);
			var sql = "select count(*),sum(SIZE_G) as SIZE_G,sum(SIZE_M) as SIZE_M,sum(SIZE_B) as SIZE_B from ES_DMDOC where REPOSITORY_ID=?";
			var rds = m_oDba.ExecQuery(sql, prms);
			using (rds)
			{
				if (rds.eof)
				{
					return true;
				}
				fileNum = rds.get_fieldsInt(0);
				fileSize = Pubfunc.GetFileSizeSpec(rds.get_fieldsInt(1), rds.get_fieldsInt(2), rds.get_fieldsInt(3));
				// The multiplication runs in long.
				totalSize = ((long)(rds.get_fieldsInt(1)) * 1024 * 1024) + ((long)(rds.get_fieldsInt(2)) * 1024) + rds.get_fieldsInt(3);

			}
			return true;
		}
		catch (Exception ex)
		{
			SetErr(ex);
			return false;
		}
	}

	/// <summary>
	/// Same size formula as GetFilesInfo, applied to the history table so backups that include
	/// history count those files too.
	/// </summary>
	private bool getFilesInfo_History(int repositoryId, ref long totalSize)
	{
		try
		{
			cESParams prms = new cESParams();
			prms.SetInt(0, "REPOSITORY_ID", repositoryId);
			var sql = "select sum(SIZE_G) as SIZE_G,sum(SIZE_M) as SIZE_M,sum(SIZE_B) as SIZE_B from ES_DMDOC_HISTORY where REPOSITORY_ID=?";
			var rds = m_oDba.ExecQuery(sql, prms);
			using (rds)
			{
				if (rds.eof)
				{
					return true;
				}

				totalSize = ((long)rds.get_fieldsInt(0) * 1024 * 1024) + ((long)rds.get_fieldsInt(1) * 1024) + rds.get_fieldsInt(2);

			}
			return true;
		}
		catch (Exception ex)
		{
			SetErr(ex);
			return false;
		}
	}

	public string EncrpytWinUserPwd(string s)
	{
		return DBHelper.EncryptSM4(s, "<SM4_KEY_PLACEHOLDER>");
	}

	/// <summary>
	/// Checks space on the target, runs the backup on the file server, then logs the repository
	/// name and target directory.
	/// </summary>
	public bool BackUp(int repositoryId, string server, int port, string winUser, string winUserPwd, string dir, bool withHis = false)
	{
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			if (!backUp_checkSpaceEnough_(repositoryId, server, port, winUser, winUserPwd, dir, withHis))
			{
				return false;
			}
			if (!m_oNfs.backRepository(repositoryId, dir, withHis))
			{
				SetErr(m_oNfs.errDescription);
				return false;
			}
			ESDm pre = GetOne(repositoryId);
			DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1061", ""), ""
			, repositoryId,
			CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpBackUp,
			ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1062", ""), pre.Name, dir), repositoryId,
			 "." + pre.FolderId + ".");

			return true;
		}
		catch (Exception ex)
		{
			SetErr(ex);
			return false;
		}

	}

	/// <summary>
	/// Compares totalSize, plus history sizes when withHis is set, with the target disk's freeSpace
	/// divided by 1024. The disk is taken from the XML space report, whose disk elements carry name
	/// and freeSpace attributes.
	/// </summary>
	private bool backUp_checkSpaceEnough_(int repositoryId, string server, int port, string winUser, string winUserPwd, string dir, bool withHis = false)
	{
		long totalSize = 0;
		int fileNum = 0;
		string fileSize = "";
		if (!GetFilesInfo(repositoryId, ref totalSize, ref fileNum, ref fileSize))
		{
			return false;
		}
		if (withHis)
		{
			long size = 0;
			if (!getFilesInfo_History(repositoryId, ref size))
			{
				return false;
			}
			totalSize += size;
		}
		string state = "";
		if (!m_oNfs.getSpace(server, (short)port, winUser, winUserPwd, ref state))
		{
			SetErr(m_oNfs.errDescription);
			return false;
		}
		XmlDocument returnDoc = new XmlDocument();
		returnDoc.LoadXml(state);
		long freeSpace = 0;
		// For paths starting with "/", disks are keyed by name, with the first entry winning on
		// duplicates. The directory is then replaced by its ParentPath() until a disk name matches
		// or no '/' remains. With no match freeSpace stays 0, so the check fails unless totalSize
		// is 0.
		if (dir.StartsWith("/"))
		{
			Dictionary<string, long> ds = new Dictionary<string, long>();
			foreach (XmlElement elemDisk in returnDoc.SelectNodes("//disk"))
			{
				if (!ds.ContainsKey(elemDisk.GetAttribute("name")))
				{
					ds.Add(elemDisk.GetAttribute("name"), long.Parse(elemDisk.GetAttribute("freeSpace")));
				}
			}
			var selDir = dir;
			while (selDir.Contains("/"))
			{
				if (ds.ContainsKey(selDir))
				{
					freeSpace = ds[selDir];
					break;
				}
				selDir = selDir.ParentPath();
				Console.WriteLine(selDir);
			}
		}
		else
		{
			// For other paths the disk is named by the first two characters, such as "D:" for
			// "D:\backup". If no disk matches, elem is null and the resulting exception is caught
			// by the calling method's handler.
			XmlElement elem = (XmlElement)returnDoc.SelectSingleNode("//disk[@name = '" + dir.Substring(0, 2) + "']");
			freeSpace = long.Parse(elem.GetAttribute("freeSpace"));
		}
		// The check uses integer division. For example, freeSpace 1050000 gives 1025, so the
		// target is refused when totalSize is above 1025.
		if (freeSpace / 1024 < totalSize)
		{
			SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1060", ""), dir));
			return false;
		}
		return true;
	}

	/// <summary>
	/// Same space check as BackUp, then a copy on the file server; unlike BackUp it writes no log
	/// entry.
	/// </summary>
	public bool CopyOnRemote(int repositoryId, string server, int port, string winUser, string winUserPwd, string dir, bool withHis = false)
	{
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			if (!backUp_checkSpaceEnough_(repositoryId, server, port, winUser, winUserPwd, dir, withHis))
			{
				return false;
			}
			if (!m_oNfs.copyOnRepository(repositoryId, dir, withHis))
			{
				SetErr(m_oNfs.errDescription);
				return false;
			}
			return true;
		}
		catch (Exception ex)
		{
			SetErr(ex);
			return false;
		}
	}

	public bool CopyLocal(int repositoryId, string server, int port, string dir, bool withHis = false)//server,port,通过从C#那里到LocalHost，7778
	{
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			if (!backUp_checkSpaceEnough_(repositoryId, "LocalHost", 7778, "_TODO",
			"_TODO", dir, withHis))
			{
				return false;
			}
			if (!m_oNfs.copyToRepository(repositoryId, dir, withHis))
			{
				SetErr(m_oNfs.errDescription);
				return false;
			}
			return true;
		}
		catch (Exception ex)
		{
			SetErr(ex);
			return false;
		}
	}

	/// <summary>
	/// Same space check, then passes the server and credentials on to the upload so the file server
	/// can reach the source.
	/// </summary>
	public bool UploadFromLocal(int repositoryId, string server, int port, string winUser, string winUserPwd, string dir, bool withHis = false)
	{
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			if (!backUp_checkSpaceEnough_(repositoryId, server, port, winUser, winUserPwd, dir, withHis))
			{
				return false;
			}
			if (!m_oNfs.UploadRepository(repositoryId, server, (short)port, winUser, winUserPwd, dir, withHis))
			{
				SetErr(m_oNfs.errDescription);
				return false;
			}
			return true;
		}
		catch (Exception ex)
		{
			SetErr(ex);
			return false;
		}
	}

	/// <summary>
	/// Updates the row with the new location and keeps the folder name in step on rename, as
	/// save_NotNew_ does, but without the connection test. Its log entry is written before the
	/// commit.
	/// </summary>
	public bool SaveTransfer(ESDm x)
	{
		bool isAutoBeginTrans = false;
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			BeginTrans(ref isAutoBeginTrans);
			senFld_(x, 0);
			if (!MainTable.Update2DB(-1, "", ""))
			{
				SetErr(MainTable.ErrInfo);
				return false;
			}
			if (x.Name != x.Name_0)
			{
				var f = m_oFolderRepo.GetOne(x.FolderId);
				if (f == null)
				{
					SetErr(m_oFolderRepo.ErrInfo);
					return false;
				}
				f.FolderName = x.Name;
				if (!m_oFolderRepo.Save(f))
				{
					SetErr(m_oFolderRepo.ErrInfo);
					return false;
				}
			}
			DmLogHelper.SaveNewLog(st, ResourceExternal.LoadResString("R1069", "文档库-转移")
			, "", x.RepositoryId,
			CESENUM_DMLOG_OBJTYPE.kObjIsRepository, CESENUM_DMLOG_OPTYPE.kDmLogOpTransfer,
			ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R1070", ""), x.Name, x.Server, x.Phypath), x.RepositoryId,
			 "." + x.FolderId + ".");
			return CommitTrans(ref isAutoBeginTrans);
		}
		catch (Exception ex)
		{
			SetErr(ex);
			RollbackTrans(ref isAutoBeginTrans);
			return false;
		}
		finally
		{
			EndTrans(isAutoBeginTrans);
		}
	}

	/// <summary>
	/// Reads the manager list through the authority repository and fills both ref strings; on
	/// failure they are left as that call leaves them.
	/// </summary>
	public bool GetManager(int repositoryId, ref string userIds, ref string userNames)
	{
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			if (!m_oAuthorityRepo.IDMZ_GetManage(repositoryId, ref userIds, ref userNames))
			{
				SetErr(m_oAuthorityRepo.ErrInfo);
				return false;
			}
			return true;
		}
		catch (Exception ex)
		{
			SetErr(ex);
			return false;
		}
	}

	/// <summary>
	/// Replaces the repository's managers in one transaction, using the same call that save_new_
	/// uses to set the creator as manager.
	/// </summary>
	public bool SaveManager(int repositoryId, string userIds)
	{
		bool isAutoBeginTrans = false;
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			BeginTrans(ref isAutoBeginTrans);
			if (!m_oAuthorityRepo.IDMZ_EditManage(repositoryId, userIds))
			{
				SetErr(m_oAuthorityRepo.ErrInfo);
				RollbackTrans(ref isAutoBeginTrans);
				return false;
			}
			return CommitTrans(ref isAutoBeginTrans);
		}
		catch (Exception ex)
		{
			SetErr(ex);
			RollbackTrans(ref isAutoBeginTrans);
			return false;
		}
		finally
		{
			EndTrans(isAutoBeginTrans);
		}
	}

	/// <summary>
	/// Writes the same password value into every repository row with an id greater than 0, in one
	/// filtered update.
	/// </summary>
	public bool UpdatePwd(string winUserPwd)
	{
		bool isAutoBeginTrans = false;
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			BeginTrans(ref isAutoBeginTrans);
			MainTable.SetFilter("REPOSITORY_ID", 0, ">");
			MainTable.SetFldValue("WinUserPWd", winUserPwd);
			if (!MainTable.UpdateByFilter("WinUserPWd"))
			{
				SetErr(MainTable.ErrInfo);
				return false;
			}
			return CommitTrans(ref isAutoBeginTrans);
		}
		catch (Exception ex)
		{
			SetErr(ex);
			RollbackTrans(ref isAutoBeginTrans);
			return false;
		}
		finally
		{
			EndTrans(isAutoBeginTrans);
		}
	}

	/// <summary>
	/// Returns false both when no repository exists and on error; ErrInfo tells the two apart.
	/// </summary>
	public bool HasRepository()
	{
		try
		{
			ClearErr();
			ClearValuesAndFilter();
			MainTable.SetFilter("REPOSITORY_ID", 0, ">");
			if (!MainTable.GetOne(""))
			{
				SetErr(MainTable.ErrInfo);
				return false;
			}
			return MainTable.RecordNum > 0;
		}
		catch (Exception ex)
		{
			SetErr(ex);
			return false;
		}
	}
}
