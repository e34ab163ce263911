/*
 * Loads, saves and deletes document-management folders, writing them to ES_DMFOLDER and reading
 * them through ES_V_DMFOLDER, with each record mapped to an ESDmFolder. Most public methods first
 * clear the error state and any values and filters left in the main table, so each call builds its
 * own query from scratch. Connect or JoinTrans must run before any query, and both tie the m_auth
 * helper to this set's transaction. Save, SaveAuth and Delete run between BeginTrans and
 * CommitTrans, with EndTrans always called in finally. Every insert or update is followed by a
 * stored procedure that recomputes the tree path data, and Delete and the emptiness check find a
 * folder's whole subtree by its PATH_ID prefix.
 */
using System;

using CLDBCommon;
using ESCore;

public class ESDmFolderRepo: BOSet
{ // BEGIN of class ESDmFolderRepo
	/** 连接到数据库	  *<P>
	  * 要使用EPS数据集，必须先连接到数据库。 <BR>
	  * <B>调用格式</B>: <BR>
	  * void ESDmFolderRepo.Connect( st ) <BR>
	  * <DT>参数:<BR> <DL>
	  * <DD> {@link CESTypeConnState}  st：ESDmFolderRepo数据集的状态	  * </DL>
	  */
	/// <summary>
	/// 连接到数据库
	/// </summary>
	/// <param name="st">ESDmFolderRepo数据集的状态</param>
	public void Connect( CESTypeConnState st )
	{ // BEGIN of Connect()
		base.Connect( st, "", "" );
		// m_auth is joined to this set's transaction, so the rights SaveAuth writes commit or roll
		// back together with the INHERIT_SUPER update.
		m_auth.JoinTransWith( this );
		m_log.Connect( st );

	} // END of Connect()


	/// <summary>
	/// Used when another set owns the transaction: this set takes over dba's transaction and passes
	/// it on to m_auth, the same wiring Connect does for a fresh connection.
	/// </summary>
	internal void JoinTrans(BaseDBOperator dba)
	{ // BEGIN of JoinTrans
		base.JoinTrans( dba );
		this.m_auth.JoinTransWith( this );
		this.m_log.Connect(st);

	} // END of JoinTrans

/** ESDmFolderRepo的构造函数。  */
	/// <summary>
	/// ESDmFolderRepo的构造函数。
	/// 	创建一个ESDmFolderRepo对象。
	/// </summary>
	private ESDmAuthRepo m_auth = new ESDmAuthRepo();
	/// <summary>
	/// m_auth reads and saves folder rights, and m_log stores the log that Delete writes; both are
	/// created with the set and wired up in Connect or JoinTrans.
	/// </summary>
	private ESDmLogRepo m_log = new ESDmLogRepo();
	/// <summary>
	/// Leaves the set unconnected; Connect or JoinTrans must follow before any query, since every
	/// method goes through the main table or dba.
	/// </summary>
	public ESDmFolderRepo() : base()
	{ // BEGIN of Constructor ESDmFolderRepo
		Init_();

	} // END of Constructor ESDmFolderRepo



	/// <summary>
	/// Same as the default constructor, then connects with c at once, so the set can be queried
	/// straight away.
	/// </summary>
	public ESDmFolderRepo( CESTypeConnState c ) : base()
	{ // BEGIN of Constructor ESDmFolderRepo + ESDmFolderRepo( c )
		Init_();
		this.Connect( c );

	} // END of Constructor ESDmFolderRepo + ESDmFolderRepo( c )

/** 初始化EPS数据集类。  */
	/// <summary>
	/// 初始化EPS数据集类。
	/// </summary>
	protected override void Init_()
	{ // BEGIN of Init_()

		this.SetMainTable( "ES_DMFOLDER", "ES_V_DMFOLDER", "", "", "", "" );

		// The first seven fields are the stored columns that SetBOObj_ writes; FOLDER_ID alone is
		// passed true in the sixth argument.
		AddFldInMain("FOLDER_ID", ESDataTypes.ESFInteger, "", "", 0, true, CESEnum_SysId.none, 
			false, "", "", 0, false, true, "", false, false );
		AddFldInMain("FOLDER_NAME", ESDataTypes.ESFChars, "", "", 256, false, CESEnum_SysId.none, 
			false, "", "", 0, false, true, "", false, false );
		AddFldInMain("PARENT_FOLDER_ID", ESDataTypes.ESFInteger, "", "", 0, false, CESEnum_SysId.none, 
			false, "", "", 0, false, true, "", false, false );
		AddFldInMain("PATH_ID", ESDataTypes.ESFChars, "", "", 500, false, CESEnum_SysId.none, 
			false, "", "", 0, false, true, "", false, false );
		AddFldInMain("PATH_NAME", ESDataTypes.ESFChars, "", "", 1000, false, CESEnum_SysId.none, 
			false, "", "", 0, false, true, "", false, false );
		AddFldInMain("FOLDER_LEVEL", ESDataTypes.ESFInteger, "", "", 0, false, CESEnum_SysId.none, 
			false, "", "", 0, false, true, "", false, false );
		AddFldInMain("INHERIT_SUPER", ESDataTypes.ESFInteger, "", "", 0, false, CESEnum_SysId.none, 
			false, "", "", 0, false, true, "", false, false );


		// These five differ from the fields above in passing true as the eighth argument;
		// SetBOObj_ never writes them, while GetBOObj_ and GetAllWithAuth read them, so they carry
		// parent and repository details only on loaded folders.
		AddFldInMain("PARENT_FOLDER_NAME", ESDataTypes.ESFChars, "", "", 0, false, CESEnum_SysId.none, 
			true, "", "", 0, false, true, "", false, false );
		AddFldInMain("PARENT_PATH_ID", ESDataTypes.ESFChars, "", "", 0, false, CESEnum_SysId.none, 
			true, "", "", 0, false, true, "", false, false );
		AddFldInMain("PARENT_PATH_NAME", ESDataTypes.ESFChars, "", "", 0, false, CESEnum_SysId.none, 
			true, "", "", 0, false, true, "", false, false );
		AddFldInMain("REPOSITORY_ID", ESDataTypes.ESFInteger, "", "", 0, false, CESEnum_SysId.none, 
			true, "", "", 0, false, true, "", false, false );
		AddFldInMain("REPOSITORY_NAME", ESDataTypes.ESFChars, "", "", 0, false, CESEnum_SysId.none, 
			true, "", "", 0, false, true, "", false, false );

		// Registers the pair FOLDER_NAME and PARENT_FOLDER_ID through AddAk, the same pair that
		// CheckNameIsUnique queries for a clash among siblings.
		this.MainTable.AddAk( "FOLDER_NAME,PARENT_FOLDER_ID", 0);

	} // END of Init_()


	/// <summary>
	/// Copies the seven stored fields of c into record nRecordNo of the main table; the parent and
	/// repository fields are left as they are, so changing them on c does not reach a save.
	/// </summary>
	private void SetBOObj_( ESDmFolder c, int nRecordNo = 0 )
	{ // BEGIN of SetBOObj_()

		this.MainTable.SetFldValue( "FOLDER_ID", c.FolderId, nRecordNo );
		this.MainTable.SetFldValue( "FOLDER_NAME", c.FolderName, nRecordNo );
		this.MainTable.SetFldValue( "PARENT_FOLDER_ID", c.ParentFolderId, nRecordNo );
		this.MainTable.SetFldValue( "PATH_ID", c.PathId, nRecordNo );
		this.MainTable.SetFldValue( "PATH_NAME", c.PathName, nRecordNo );
		this.MainTable.SetFldValue( "FOLDER_LEVEL", c.FolderLevel, nRecordNo );
		this.MainTable.SetFldValue( "INHERIT_SUPER", c.Inherit_Super, nRecordNo );

	} // END of SetBOObj_()


	/// <summary>
	/// Builds a fresh ESDmFolder from record nRecordNo, including the five view fields, and marks
	/// it ExistsInDB so that Save later takes the update branch for it.
	/// </summary>
	private ESDmFolder GetBOObj_(int nRecordNo = 0)
	{ // BEGIN of GetBOObj_()

		ESDmFolder repo;
		repo = new ESDmFolder();
		repo.ExistsInDB = true;

		repo.FolderId = this.MainTable.GetFldValue<int>( "FOLDER_ID", nRecordNo );
		repo.FolderName = this.MainTable.GetFldValue<string>( "FOLDER_NAME", nRecordNo );
		repo.ParentFolderId = this.MainTable.GetFldValue<int>( "PARENT_FOLDER_ID", nRecordNo );
		repo.PathId = this.MainTable.GetFldValue<string>( "PATH_ID", nRecordNo );
		repo.PathName = this.MainTable.GetFldValue<string>( "PATH_NAME", nRecordNo );
		repo.FolderLevel = this.MainTable.GetFldValue<int>( "FOLDER_LEVEL", nRecordNo );
		repo.Inherit_Super = this.MainTable.GetFldValue<int>( "INHERIT_SUPER", nRecordNo );
		repo.ParentFolderName = this.MainTable.GetFldValue<string>("PARENT_FOLDER_NAME", nRecordNo);
		repo.ParentPathId = this.MainTable.GetFldValue<string>("PARENT_PATH_ID", nRecordNo);
		repo.ParentPathName = this.MainTable.GetFldValue<string>("PARENT_PATH_NAME", nRecordNo);
		repo.RepositoryId = this.MainTable.GetFldValue<int>("REPOSITORY_ID", nRecordNo);
		repo.RepositoryName = this.MainTable.GetFldValue<string>("REPOSITORY_NAME", nRecordNo);

		return repo;

	} // END of GetBOObj_()


	/// <summary>
	/// 根据文件夹ID获取一个文件夹对象
	/// </summary>
	/// <param name="folderId">文件夹ID</param>
	/// <returns>ESDmFolder</returns>
	public ESDmFolder GetOne( int folderId )
	{ // BEGIN of GetOne()

		// A missing folder returns null without setting an error, unlike the path-name overload,
		// which sets error 20011 for the same case.
		this.ClearErr();
		this.ClearValuesAndFilter();

		this.MainTable.SetFilter("FOLDER_ID", folderId, "=");
		bool isSuccess = base.GetOne(false);
		if (!isSuccess)
		{
			return null;
		}
		if (this.MainTable.RecordNum == 0)
		{
			return null;
		}
		ESDmFolder c = this.GetBOObj_(0);
		// Only the single-folder loads call InitializeState; GetAll returns its objects without
		// it.
		c.InitializeState();
		return c;

	} // END of GetOne()

	


	/// <summary>
	/// 根据文件夹名称获取一个文件夹对象
	/// </summary>
	/// <param name="pathName">文件夹路径名称</param>
	/// <returns>ESDmFolder</returns>
	public ESDmFolder GetOne( string pathName)
	{ // BEGIN of GetOne

		this.ClearErr();
		this.ClearValuesAndFilter();

		// The match is on the full PATH_NAME, not on FOLDER_NAME, so the caller must pass the
		// folder's whole path.
		this.MainTable.SetFilter("PATH_NAME", pathName, "=");
		bool isSuccess = base.GetOne(false);
		if (!isSuccess)
		{
			return null;
		}
		if (this.MainTable.RecordNum == 0)
		{
			this.SetErr(string.Format(ResourceExternal.LoadResString("R1034", "文件夹{0}不存在"), new string[] { pathName }), 20011);
			return null;
		}
		ESDmFolder c = this.GetBOObj_(0);
		c.InitializeState();
		return c;

	} // END of GetOne()


	/// <summary>
	/// 获取全部文件夹列表
	/// </summary>
	/// <param name="repositoryId">默认为0</param>
	/// <returns>文件夹列表</returns>
	public ESDmFolders GetAll(int repositoryId =0)
	{ // BEGIN of GetAll()

		this.ClearErr();
		this.ClearValuesAndFilter();

		// A repositoryId of 0 or less, the default, sets no filter and so lists the folders of
		// every repository.
		if (repositoryId > 0)
		{
			this.MainTable.SetFilter("REPOSITORY_ID",repositoryId, "=");
		}
		// Ordering by FOLDER_LEVEL then FOLDER_ID lists all level-1 folders by id, then all
		// level-2 folders, and so on, so parents come before the levels below them.
		bool isSuccess = this.MainTable.GetList(false,"","FOLDER_LEVEL,FOLDER_ID",false);
		// A failed query gives null, while a query with no rows gives an empty ESDmFolders, so
		// callers can tell the two apart.
		if (!isSuccess)
		{
			return null;
		}
		ESDmFolders bos = new ESDmFolders();
		if (this.MainTable.RecordNum == 0)
		{
			return bos;
		}
		ESDmFolder c;
		for (int n = 0; n < this.MainTable.RecordNum; n++)
		{
			c = GetBOObj_(n);
			bos.Add(c);
		}
		return bos;

	} // END of GetAll()

	/// <summary>The number of folders.</summary>
	public int GetFolderCnt()
	{
		this.ClearErr();
		this.ClearValuesAndFilter();
		// Lists only the FOLDER_ID column with no filter and counts the rows; a failed query also
		// returns 0, the same as having no folders.
		if (!this.MainTable.GetList(false, "FOLDER_ID", ""))
		{
			return 0;
		}
		return this.MainTable.RecordNum;
	}


	/// <summary>
	/// 获取文件夹具有继承权限的权限表
	/// </summary>
	/// <param name="folderId">文件夹ID</param>
	/// <returns>文件夹权限表</returns>
	public ESDmAuths GetAuthOnDesign(int folderId )
	{ // BEGIN of GetAuthOnDesign

		try
		{
			this.ClearErr();
			this.ClearValuesAndFilter();

			// 检查目录是否存在
			ESDmFolder f = this.GetOne(folderId);
			// GetOne resets the filter and searches by id; for a missing folder it returns null
			// with no error set, so this method returns null the same way.
			if (f == null)
			{
				return null;
			}

			// 得到基础的权限数据
			ESDmAuths oAuths = m_auth.GetRole( folderId);
			if (oAuths == null)
			{
				this.SetErr(m_auth.ErrInfo);
				return null;
			}
			// Only an INHERIT_SUPER value of 1 turns on inheritance, which decides whether the
			// parent rights are merged in below.
			oAuths.isInheritance = f.Inherit_Super == 1;
			// 补充自身权限数据
			if ( !m_auth.GetRole( folderId, false, ref oAuths ) )
			{
				this.SetErr(m_auth.ErrInfo);
				return null;
			}
			// 补充上级数据
			if (oAuths.isInheritance)
			{
				// The ref overload of GetRole fills oAuths in place: false adds the folder's own
				// rights, true adds the rights coming from above; any failure discards the whole
				// table and returns null.
				if (!m_auth.GetRole(folderId, true, ref oAuths))
				{
					this.SetErr(m_auth.ErrInfo);
					return null;
				}
			}
			return oAuths;
		}
		catch (Exception ex)
		{
			this.SetErr(ex);
			return null;
		}

	} // END of GetAuthOnDesign

	/// <summary>
	/// 获取使用权限
	/// </summary>
	/// <param name="useAuth">[OUT]使用权限</param>
	/// <param name="userId">[IN]用户ID</param>
	/// <param name="folderId">[IN]文件夹ID</param>
	/// <returns>true/false</returns>
	public bool GetUseAuth(ref ESDmFolderUseAuth useAuth, int userId, int folderId)
	{ // BEGIN of GetUseAuth
		try
		{
			this.ClearErr();
			this.ClearValuesAndFilter();
			
			// Delegates to m_auth.GetFolderAuth with folderId and copies m_auth's error on
			// failure; an exception becomes this set's error and false.
			if (!m_auth.GetFolderAuth(ref useAuth, folderId))
			{
				this.SetErr(m_auth.ErrInfo);
				return false;
			}
			
			return true;
		}
		catch (Exception ex)
		{
			this.SetErr(ex);
			return false;
		}
	} // END of GetUseAuth

	/// <summary>The login user's rights on every folder, or on the folder whose PATH_ID is pathId and those below it.</summary>
	public bool GetUseAuth(ref ESDmFolders folders, string pathId)
	{
		this.ClearErr();
		// Only the error is cleared here, not the main table's values and filter, since the whole
		// lookup is done by m_auth.
		if (!m_auth.GetFolderAuth(ref folders, pathId))
		{
			this.SetErr(m_auth.ErrInfo);
			return false;
		}
		return true;
	}

	/// <summary>
	/// 获取具有权限的文件夹列表
	/// </summary>
	/// <param name="userId">文件夹要分配权限的用户ID</param>
	/// <param name="onlyGetCanCreate">默认为false</param>
	/// <param name="onlyGetOneLevel">默认为false</param>
	/// <param name="parentPath">上级路径</param>
	/// <returns>文件夹列表</returns>
	public ESDmFolders GetAllWithAuth(int userId, bool onlyGetCanCreate = false, bool onlyGetOneLevel = false, string parentPath = "")
	{
		string parentPathAll = "";
		// Passes a throwaway parentPathAll, so only the folder list reaches the caller.
		return GetAllWithAuth(userId, ref parentPathAll, onlyGetCanCreate, onlyGetOneLevel, parentPath);
	}

	/// <summary>As above; parentPathAll is every folder's parent PATH_ID, one after the other.</summary>
	public ESDmFolders GetAllWithAuth(int userId, ref string parentPathAll, bool onlyGetCanCreate = false, bool onlyGetOneLevel = false, string parentPath = "")
	{ // BEGIN of GetAllWithAuth
		try
		{
			this.ClearErr();
			this.ClearValuesAndFilter();

			ESDmFolders bos = new ESDmFolders();
			// Reset before the loop because the ref string is appended to once for each row.
			parentPathAll = "";

			string sql;

			cESParams sqlParams = new cESParams();
			// The four parameters go by position, in the order of the placeholders in the call;
			// the two flags are sent as 1 or 0 and a null parentPath as an empty string.
			sqlParams.SetInt(0, "USER_ID", userId, false);
			sqlParams.SetInt(1, "ONLY_CAN_CREATE", onlyGetCanCreate ? 1 : 0, false);
			sqlParams.SetInt(2, "ONLY_ONE_LEVEL", onlyGetOneLevel ? 1 : 0, false);
			sqlParams.SetText(3, "PARENT_PATH", parentPath ?? "", false);

			sql = "exec ES_p_GetDmFolderWithUserAuth ?,?,?,?";
			// The call syntax depends on the database: exec by default, the ODBC {call ...} escape
			// for OracleODP and a plain call for Mysql.
			if (this.dba.DBMSType == DBMSTypes.OracleODP)
			{
				sql = "{call ES_p_GetDmFolderWithUserAuth (?,?,?,?)}";
			}
			else if (this.dba.DBMSType == DBMSTypes.Mysql)
			{
				sql = "call ES_p_GetDmFolderWithUserAuth (?,?,?,?)";
			}

			using (IESRecordset rds = this.dba.ExecQuery(sql, sqlParams))
			{
				if (rds.eof)
				{
					return bos;
				}

				ESDmFolder item;
				while (!rds.eof)
				{
					item = new ESDmFolder();
					item.FolderId = rds.get_fieldsInt("FOLDER_ID", 0);
					item.FolderName = rds.get_fieldsText("FOLDER_NAME", "");
					item.ParentFolderId = rds.get_fieldsInt("PARENT_FOLDER_ID", 0);
					item.PathId = rds.get_fieldsText("PATH_ID", "");
					item.PathName = rds.get_fieldsText("PATH_NAME", "");
					item.FolderLevel = rds.get_fieldsInt("FOLDER_LEVEL", 0);
					item.Inherit_Super = rds.get_fieldsInt("INHERIT_SUPER", 0);
					item.ParentFolderName = rds.get_fieldsText("PARENT_FOLDER_NAME", "");
					item.ParentPathId = rds.get_fieldsText("PARENT_PATH_ID", "");
					item.ParentPathName = rds.get_fieldsText("PARENT_PATH_NAME", "");
					item.RepositoryId = rds.get_fieldsInt("REPOSITORY_ID", 0);
					item.RepositoryName = rds.get_fieldsText("REPOSITORY_NAME", "");

					// Each right arrives as an integer column; only the value 1 counts as true, so
					// 0, any other number or a missing value read as the default 0 gives false.
					item.UseAuth.r = rds.get_fieldsInt("r", 0) == 1;
					item.UseAuth.c = rds.get_fieldsInt("c", 0) == 1;
					item.UseAuth.u = rds.get_fieldsInt("u", 0) == 1;
					item.UseAuth.d = rds.get_fieldsInt("d", 0) == 1;
					item.UseAuth.m = rds.get_fieldsInt("m", 0) == 1;
					item.UseAuth.saveAs = rds.get_fieldsInt("SaveAs", 0) == 1;
					item.UseAuth.onlineR = rds.get_fieldsInt("OnlineR", 0) == 1;
					// Parent PATH_IDs are appended with no separator, e.g. rows whose parents are
					// A and B give AB.
					parentPathAll += item.ParentPathId;

					// Each folder is keyed by its id as text, and the id is also passed as the
					// third argument.
					bos.Add(item.FolderId.ToString(), item, item.FolderId);

					rds.MoveNext();
				}
			}

			return bos;
		}
		catch (Exception ex)
		{
			this.SetErr(ex);
			return null;
		}

	} // END of GetAllWithAuth


	/// <summary>
	/// 保存一个文件夹对象。
	/// </summary>
	/// <param name="x">ESDmFolder</param>
	/// <returns>true/false</returns>
	public bool Save(ESDmFolder x)
	{ // BEGIN of Save
		// bCallLocal is filled by BeginTrans and passed to CommitTrans, RollbackTrans and
		// EndTrans, so all three act on the transaction state this call set up.
		bool bCallLocal = false;
		try
		{
			this.ClearErr();
			this.ClearValuesAndFilter();

			this.BeginTrans(ref bCallLocal);

			// ExistsInDB picks the branch: folders built by hand take the insert path, and folders
			// loaded by GetOne or GetAll take the update path.
			bool bIsNew = !x.ExistsInDB;

			// 直接使用存储过程保存，解决不好处理递归设置路径问题
			if (bIsNew)
			{
				if (!this.SaveBeforeAdd_(x))
				{
					// On these early returns nothing is committed; finally still calls EndTrans
					// with bCallLocal.
					return false;
				}
			}
			else
			{
				if (!this.SaveBeforeUpdate_(x))
				{
					return false;
				}
			}

			bool isSuccess = this.CommitTrans(ref bCallLocal);
			if (!isSuccess)
			{
				return false;
			}
			// Called only after a successful commit, so a failed save leaves x's tracked state as
			// it was.
			x.InitializeState();

			return true;
		}
		catch (Exception ex)
		{
			this.SetErr("Error in ESDmFolderRepo.Save: " + ex.Message);
			this.RollbackTrans(ref bCallLocal);
			return false;
		}
		finally
		{
			this.EndTrans(bCallLocal);
		}


	} // END of Save

	/// <summary>
	/// Creates a level-1 folder named pathName through SaveBeforeAdd_ and opens no transaction of
	/// its own; newFolderId is set from x whether or not the save succeeded, but not when an
	/// exception is thrown.
	/// </summary>
	internal bool CreateFolder_(string pathName,ref int newFolderId)
	{ // BEGIN of CreateFolder_
		try
		{
			this.ClearErr();
			this.ClearValuesAndFilter();

			ESDmFolder x = new ESDmFolder();
			x.FolderName = pathName;
			x.FolderLevel = 1;
			bool isSuccess = this.SaveBeforeAdd_(x);
			newFolderId = x.FolderId;
			return isSuccess;
		}
		catch (Exception ex)
		{
			this.SetErr(ex);
			return false;
		}

	} // END of CreateFolder_

	private bool SaveBeforeAdd_(ESDmFolder x)
	{ // BEGIN of SaveBeforeAdd_

		// A FolderId of 0 means no id has been assigned yet, so one is taken from
		// DBHelper.GetSysId for SysIdDmFolderId; a nonzero id given by the caller is kept.
		if (x.FolderId == 0)
		{
			x.FolderId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdDmFolderId);
		}
		this.SetBOObj_(x);
		// The path procedure is called only after the row is added, and it gets nothing but the
		// folder id.
		if (!this.MainTable.Add2DB(-1))
		{
			this.SetErr(this.MainTable.ErrInfo);
			return false;
		}
		if (!this.CallToAdjustTreeData_(x.FolderId))
		{
			return false;
		}
		return true;

	} // END of SaveBeforeAdd_

	private bool SaveBeforeUpdate_(ESDmFolder x)
	{ // BEGIN of SaveBeforeUpdate_

		this.SetBOObj_( x );
		// Only the row with x's FOLDER_ID is updated, using the seven stored fields that SetBOObj_
		// just wrote as the values.
		this.MainTable.SetFilter("FOLDER_ID", x.FolderId, "=");
		if (!this.MainTable.UpdateByFilter())
		{
			this.SetErr(this.MainTable.ErrInfo);
			return false;
		}
		if (!this.CallToAdjustTreeData_(x.FolderId))
		{
			return false;
		}
		return true;

	} // END of SaveBeforeUpdate_

	/// <summary>
	/// Runs ES_p_AdjustDmFolderPath for one folder with a backslash as the split character; OLEDB
	/// uses exec syntax and every other DBMS type uses call. On failure dba's error text and number
	/// are copied into this set and false makes the caller's save fail before commit.
	/// </summary>
	private bool CallToAdjustTreeData_(int folderId)
	{ // BEGIN of CallToAdjustTreeData_
		cESParams parameters = new cESParams();
		parameters.SetInt(0, "FOLDER_ID", folderId, false);
		parameters.SetText(1, "splitChar", @"\", false, false);
		string sql = "exec ES_p_AdjustDmFolderPath ?,?";
		if (dba.DBMSType != DBMSTypes.OLEDB)
		{
			sql = "call ES_p_AdjustDmFolderPath (?,?)";
		}
		if (!this.dba.ExecSql(ref sql
				, parameters))
		{
			this.SetErr(this.dba.errDescription, this.dba.errNumber);
			return false;
		}

		return true;
	} // END of CallToAdjustTreeData_

	/// <summary>
	/// 保存文件夹权限表
	/// </summary>
	/// <param name="folderId">文件夹ID</param>
	/// <param name="auths">权限列表</param>
	/// <returns>true/false</returns>
	public bool SaveAuth(int folderId, ESDmAuths auths)
	{ // BEGIN of SaveAuth
		bool bCallLocal = false;
		try
		{
			this.ClearErr();
			this.ClearValuesAndFilter();

			this.BeginTrans(ref bCallLocal);

			this.MainTable.SetFldValue("FOLDER_ID", folderId, folderId, 0);
			// Inheritance is stored as 1 only when the list has no rights of its own and
			// inheritance was asked for, e.g. Count 0 with isInheritance true gives 1, while Count
			// 2 gives 0 whatever isInheritance is.
			this.MainTable.SetFldValue("INHERIT_SUPER", (auths.Count == 0 && auths.isInheritance) ? 1 : 0);
			// Only INHERIT_SUPER is named for Update2DB, so it is the only column changed on the
			// folder's row.
			if (!this.MainTable.Update2DB(-1,"","INHERIT_SUPER"))
			{
				this.SetErr(this.MainTable.ErrInfo);
				return false;
			}

			// The rights are saved through m_auth, joined to this set's transaction, after the
			// flag update; a failure here returns before commit, leaving both changes uncommitted.
			if (!this.m_auth.Save(folderId, auths))
			{
				this.SetErr(this.m_auth.ErrInfo);
				return false;
			}

			bool isSuccess = this.CommitTrans(ref bCallLocal);
			if (!isSuccess)
			{
				return false;
			}

			return true;
		}
		catch (Exception ex)
		{
			this.SetErr("Error in ESDmFolderRepo.SaveAuth: " + ex.Message);
			this.RollbackTrans(ref bCallLocal);
			return false;
		}
		finally
		{
			this.EndTrans(bCallLocal);
		}
	} // END of SaveAuth

	/// <summary>
	/// 检查同级别文件夹下面是否有出现重名的情况
	/// </summary>
	/// <param name="x">ESDmFolder</param>
	/// <returns>true/false</returns>
	public bool CheckNameIsUnique(ESDmFolder x)
	{ //BEGIN of CheckNameIsUnique
		try
		{
			this.ClearErr();
			this.ClearValuesAndFilter();

			// n numbers the parameters as they are added, so they line up with the placeholders in
			// the SQL whichever branches run.
			int n = 0;
			cESParams oParams = new cESParams();
			oParams.SetText(n, "FOLDER_NAME", x.FolderName, false);
			n++;
			string sql = "select 1 from ES_DMFOLDER where FOLDER_NAME=?";

			// A ParentFolderId of 0 or less counts as a top-level folder and matches rows whose
			// PARENT_FOLDER_ID is null, which a plain '=' test would not match.
			if (x.ParentFolderId > 0)
			{
				sql += " and PARENT_FOLDER_ID=?";
				oParams.SetInt(n, "PARENT_FOLDER_ID", x.ParentFolderId, false);
				n++;
			}
			else
			{
				sql += " and PARENT_FOLDER_ID IS NULL";
			}

			IESRecordset rds;
			// A folder already in the database leaves its own row out, so keeping its current name
			// does not count as a clash.
			if (!x.ExistsInDB)
			{
				rds = this.m_oDba.ExecQuery( sql, oParams );
			}
			else
			{
				sql += " and FOLDER_ID<>?";
				oParams.SetInt( n, "FOLDER_ID", x.FolderId, false );
				n++;
				rds = this.m_oDba.ExecQuery( sql, oParams );
			}
			using(rds)
			{
				// Any row found means a sibling already has this name, so the result is false with
				// the error message set.
				if (!rds.eof)
				{
					this.SetErr(string.Format(ResourceExternal.LoadResString("R1006", "文件夹{0}已经存在"), new string[] { x.FolderName }));
					return false;
				}
			}
			return true;
		}
		catch (Exception ex)
		{
			this.SetErr(ex);
			return false;
		}
	} // END of CheckNameIsUnique



	/// <summary>
	/// 删除文件夹以及里面所有的电子文件
	/// </summary>
	/// <param name="folderId">文件夹ID</param>
	/// <param name="log">上级日志，为null时自行记录日志</param>
	/// <returns>true/false</returns>
	public bool Delete(int folderId, ESDmLog log = null)
	{ // BEGIN of Delete
		// When the caller passes a log, it collects the entries and saves them; otherwise Delete
		// builds and saves its own log after commit.
		bool isParentLog = log != null;
		bool bCallLocal = false;
		try
		{
			this.ClearErr();
			this.ClearValuesAndFilter();

			this.BeginTrans(ref bCallLocal);
			// 检查文件夹是否存在
			ESDmFolder f = this.GetOne(folderId);

			// 检查是否有权限删除
			if (!this.CheckIsDeleteableFolder_(f.FolderId, f.FolderName))
			{
				return false;
			}

			// 如果下面挂载有文档，则不允许删除文件夹
			bool isEmpty = true;
			// CheckIsEmptyFolder_ searches the folder and every folder under it by PATH_ID prefix;
			// isEmpty comes back false when it finds a document in the checked-out state there.
			if (!this.CheckIsEmptyFolder_(f.PathId, ref isEmpty))
			{
				return false;
			}
			if (isEmpty == false)
			{
				this.SetErr(ResourceExternal.LoadResString("R1032", "文件夹内存在文档，不能删除文件夹。"));
				return false;
			}
				  
			// 先得到目录下面所有的文档，避免以下删除的时候因为没有权限而造成的逻辑数据错误
			ESDmDocRepo docRep = new ESDmDocRepo();
			// The doc set joins this transaction, so the documents are read and checked before any
			// row is deleted.
			docRep.JoinTransInner(this);
			ESDmDocs delDocs = docRep.GetAllInFolderIncludeSubDir(folderId, false );
			if (delDocs == null)
			{
				this.SetErr(docRep.ErrInfo);
				return false;
			}

			//  检查必须都可以删除
			foreach(ESDmDoc d in delDocs)
			{
				if (!docRep.docCheck(d))
				{
					this.SetErr(docRep.ErrInfo);
					return false;
				}
			}

			//删除目录数据
			cESParams sqlParams = new cESParams();
			// A PATH_ID LIKE prefix% filter removes the folder and every folder whose PATH_ID
			// starts with its own in one statement.
			sqlParams.SetText(0, "PATH_ID", f.PathId + "%", false, false, " like ");

			// 首先删除目录数据
			if (!this.dba.DeleteTable("ES_DMFOLDER", sqlParams, null, null))
			{
				this.SetErr(this.dba.errDescription, this.dba.errNumber);
				return false;
			}
		
			// 删除Doc数据
			{
				// Once the folders are gone, the documents whose FOLDER_ID matches no remaining
				// folder are deleted; OLEDB takes the 'delete a from' form and other types the
				// 'delete from ... a' form.
				string sql = "delete a from ES_DMDOC a where not exists (select * from ES_DMFOLDER b where a.FOLDER_ID=b.FOLDER_ID)";
				if (dba.DBMSType != DBMSTypes.OLEDB)
				{
					sql = "delete from ES_DMDOC a where not exists (select * from ES_DMFOLDER b where a.FOLDER_ID=b.FOLDER_ID)";
				}
				if (!this.dba.ExecSql(ref sql))
				{
					this.SetErr(this.dba.errDescription, this.dba.errNumber);
					return false;
				}
			}

			// Logging and file removal run only after a successful commit, so a rollback never
			// removes files for rows that still exist.
			bool isSuccess = CommitTrans(ref bCallLocal);
			if (!isSuccess)
			{
				return false;
			}

			if (!isParentLog)
			{
				log = new ESDmLog(ResourceExternal.LoadResString("R1041", "删除文件夹"), "", f.FolderId, CESENUM_DMLOG_OBJTYPE.kObjIsFolder, CESENUM_DMLOG_OPTYPE.kDmLogOpDelete,
					string.Format(ResourceExternal.LoadResString("R1042", "删除文件夹{0}({1})"), new string[] { f.FolderName, f.PathName }), f.RepositoryId, f.PathId, "", 0);
			}

			// Each document gathered before the delete gets a detail entry in the log and has its
			// physical file removed; delDocs is the only record of them once the rows are gone.
			foreach (ESDmDoc d in delDocs)
			{
				log.DetailList.Add(d.DocId, CESENUM_DMLOG_OBJTYPE.kObjIsDoc, CESENUM_DMLOG_OPTYPE.kDmLogOpDelete,
					string.Format(ResourceExternal.LoadResString("R1031", "删除文档:{0}({1})/{2}/{3}"), new string[] { d.DocName, d.FilenameUser, d.Version, d.PathName }), d.RepositoryId, d.PathId, "", d.Revision);

				//删除物理文件
				docRep.deleteFile(d.RepositoryId, d.RelativePhyPath);
			}

			// With a parent log the entries are only added to it, and saving is left to the
			// caller.
			if (!isParentLog)
			{
				this.m_log.Save(log);
			}

			return true;

		}
		catch (Exception ex)
		{
			this.SetErr("Error in ESDmFolderRepo.Delete: " + ex.Message);
			this.RollbackTrans(ref bCallLocal);
			return false;
		}
		finally
		{
			this.EndTrans(bCallLocal);
		}
	} // END of Delete


	/// <summary>
	/// Reads the folder's use rights through m_auth and allows the deletion only when auth.d is
	/// true; otherwise the error message is formatted with folderName.
	/// </summary>
	private bool CheckIsDeleteableFolder_(int folderId, string folderName)
	{ // BEGIN of CheckIsDeleteableFolder_
		// 检查是否有权限删除
		ESDmFolderUseAuth auth = new ESDmFolderUseAuth();
		if (!m_auth.GetFolderAuth(ref auth, folderId))
		{
			this.SetErr(m_auth.ErrInfo);
			return false;
		}
		if (!auth.d)
		{
			this.SetErr(string.Format(ResourceExternal.LoadResString("R1035","您没有权限删除该文件夹"), new string[] { folderName }));
			return false;
		}
		return true;

	} // END of CheckIsDeleteableFolder_

	/// <summary>
	/// Returns true unless an exception is thrown; the answer is in isEmpty, which is false when
	/// ES_V_DMDOC has at least one checked-out row whose PATH_ID starts with pathId.
	/// </summary>
	private bool CheckIsEmptyFolder_(string pathId, ref bool isEmpty )
	{ // BEGIN of CheckIsEmptyFolder_

		isEmpty = true;
		cESParams sqlParams = new cESParams();
		sqlParams.SetInt(0, "STATE", (int)CESENUM_DMDOC_STATE.kDmDocStateCheckedout);
		sqlParams.SetText(1, "PATH_ID", pathId + "%", false, false, "like");
		IESRecordset rds = this.dba.SelectTable("ES_V_DMDOC", "1", sqlParams);
		using (rds)
		{
			isEmpty = rds.eof ? true : false;
		}
		return true;

	} // END of CheckIsEmptyFolder_

	/// <summary>
	/// 检查该文件夹下是否存在已经Checkout的文档
	/// </summary>
	/// <param name="folderId">文件夹ID</param>
	/// <returns>true有/false没有</returns>
	public bool CheckHasCheckOut(int folderId)
	{ // BEGIN of CheckHasCheckOut
		// Counts ES_DMDOC rows with STATE=1 in any folder whose PATH_ID holds the id between dots,
		// e.g. folderId 12 gives the pattern '%.12.%'. A count of 0 returns false and any other
		// count returns true.
		string sql = string.Format("select count(*) from ES_DMDOC where STATE=1 and FOLDER_ID in (select FOLDER_ID from ES_DMFOLDER where PATH_ID like '%.{0}.%')", folderId.ToString());
		using (IESRecordset rds = m_oDba.ExecQuery(sql))
		{
			if (rds.get_fieldsInt(0, 0) == 0)
			{
				return false;
			}
		}
		return true;
	}  // END of CheckHasCheckOut

} // END of class ESDmFolderRepo
