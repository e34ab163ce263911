using CLDBCommon;
using ESCore3;
using System;
using System.IO;
using System.Linq;

/// <summary>
/// Abstract base for the local store; LocalFileName holds the path of the local database file once
/// a connection has been made.
/// </summary>
public abstract class ESDmBaseRepo : BOSet
{
	public string LocalFileName;
}

public class ESDmDocLocal : ESDmBaseRepo
{
	/// <summary>
	/// Picks the local database file, connects to it, then creates the table. Init_ must run after
	/// ConnectLocal because CreateTableLocal executes SQL on that connection.
	/// </summary>
	public void Connect2Local()
	{
		this.m_sLocalDbKey = "DM";
		if (DBHelper.ExecOnWeb())
		{
			// BaseDirectory is joined to "chart\\static" by plain concatenation, so this relies on
			// BaseDirectory ending in a separator.
			this.LocalFileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory + "chart\\static", "localDm.db");
			// On the web the file sits in a subfolder that may not exist yet. The folder is
			// created first so the database file can be made inside it.
			if (!Directory.Exists(Path.GetDirectoryName(this.LocalFileName)))
			{
				Directory.CreateDirectory(Path.GetDirectoryName(this.LocalFileName));
			}
		}
		else
		{
			ESDmDocLocal eSDmDocLocal = this;
			string[] paths = new string[]
			{
				AppDomain.CurrentDomain.BaseDirectory + "localDm.db"
			};
			eSDmDocLocal.LocalFileName = Path.Combine(paths);
		}
		base.ConnectLocal(this.m_sLocalDbKey, this.LocalFileName);
		this.Init_();
	}

	protected override void GetBO_()
	{
		throw new NotImplementedException();
	}

	protected override void SetBO_()
	{
		throw new NotImplementedException();
	}

	protected override void Init_()
	{
		// A failed table creation is raised as an error, so a connected instance always has the
		// table.
		if (!this.CreateTableLocal())
		{
			base.ThrowError(this.ErrInfo);
		}
	}

	/// <summary>
	/// Creates ES_DMDOC_LOCAL unless it already exists, so repeated connects leave existing rows in
	/// place. The primary key (DOC_ID, USER_ID) allows only one row per document per user. Returns
	/// false with the error recorded on any failure.
	/// </summary>
	private bool CreateTableLocal()
	{
		bool result;
		try
		{
			base.ClearErr();
			string text = "create table if not exists ES_DMDOC_LOCAL (";
			text = text + " DOC_ID " + this.GetTypeMapLocal(ESDataTypes.ESD_INT32);
			text = text + ",REVISION " + this.GetTypeMapLocal(ESDataTypes.ESD_INT32);
			text = text + ",USER_ID " + this.GetTypeMapLocal(ESDataTypes.ESD_INT32);
			text = text + ",FILENAME " + this.GetTypeMapLocal(ESDataTypes.ESD_STRING);
			text = text + ",LOCAL_PATH " + this.GetTypeMapLocal(ESDataTypes.ESD_STRING);
			text = text + ",DOWNLOAD_TIME " + this.GetTypeMapLocal(ESDataTypes.ESD_STRING);
			text = text + ",CRC " + this.GetTypeMapLocal(ESDataTypes.ESD_STRING);
			text = text + ",VERSION " + this.GetTypeMapLocal(ESDataTypes.ESD_STRING);
			text = text + ",CHECKOUT_KK " + this.GetTypeMapLocal(ESDataTypes.ESD_STRING);
			text += ", PRIMARY KEY (DOC_ID,USER_ID)";
			text += ");";
			if (!this.m_oDba.ExecSql(ref text, null, null, false, null))
			{
				base.SetErr(this.m_oDba.errDescription, this.m_oDba.errNumber, CESEnum_ErrType.ProgramErr);
				result = false;
			}
			else
			{
				result = this.m_oDba.CommitTrans();
			}
		}
		catch (Exception ex)
		{
			base.SetErr(ex);
			result = false;
		}
		return result;
	}

	/// <summary>
	/// Only the two integer types map to numeric; every other type, including the download time, is
	/// stored as text.
	/// </summary>
	private string GetTypeMapLocal(ESDataTypes dt)
	{
		string result;
		if (dt == ESDataTypes.ESD_INT32 || dt == ESDataTypes.ESD_INT64)
		{
			result = "numeric";
		}
		else
		{
			result = "text";
		}
		return result;
	}

	/// <summary>
	/// Finds the document whose stored local path matches sPath. Returns false both when nothing
	/// matches and on error; the error is only recorded in the second case. A path shorter than 4
	/// characters makes Substring throw, which ends up as an error result.
	/// </summary>
	internal bool TryGetDocId(string sPath, ref int iDocId)
	{
		bool result;
		try
		{
			base.ClearErr();
			cESParams cESParams = new cESParams();
			string[] array = new string[]
			{
				".prt",
				".asm",
				".drw",
				".frm",
				".lay",
				".sec",
				".dgm",
				".rep",
				".mrk",
				".igs",
				".des",
				".stl",
				".wrl",
				".set",
				".vda",
				".stp",
				".stl",
				".obj",
				".PRT",
				".ASM",
				".DRW",
				".FRM",
				".LAY",
				".SEC",
				".DGM",
				".REP",
				".MRK",
				".IGS",
				".DES",
				".STL",
				".WRL",
				".SET",
				".VDA",
				".STP",
				".STL",
				".OBJ"
			};
			// The extension check is case-sensitive, so only all-lower or all-upper forms count; a
			// mixed-case form such as ".Prt" falls through to exact matching. A known extension
			// becomes a prefix match, so "a.prt" also finds "a.prt.3".
			if (array.Contains(sPath.Substring(sPath.Length - 4, 4)))
			{
				cESParams.SetText(0, "LOCAL_PATH", sPath + "%", false, false, "like");
			}
			else
			{
				// A numeric last suffix after .prt, .asm or .sec is dropped before prefix
				// matching. For example, "part.prt.12" searches LIKE "part.prt%".
				if (Pubfunc.IsNumeric(sPath.Substring(sPath.LastIndexOf(".") + 1)) && (sPath.Substring(0, sPath.LastIndexOf(".")).ToLower().EndsWith(".prt") || sPath.Substring(0, sPath.LastIndexOf(".")).ToLower().EndsWith(".asm") || sPath.Substring(0, sPath.LastIndexOf(".")).ToLower().EndsWith(".sec")))
				{
					cESParams.SetText(0, "LOCAL_PATH", sPath.Substring(0, sPath.LastIndexOf(".")) + "%", false, false, "like");
				}
				else
				{
					cESParams.SetText(0, "LOCAL_PATH", sPath, false, false, null);
				}
			}
			// When several paths match the prefix, the highest DOC_ID is returned.
			IESRecordset iesrecordset = this.m_oDba.SelectTable("ES_DMDOC_LOCAL", "DOC_ID", cESParams, "DOC_ID desc", null, null, null);
			if (iesrecordset == null)
			{
				base.SetErr(this.m_oDba.errDescription, this.m_oDba.errNumber, CESEnum_ErrType.ProgramErr);
				result = false;
			}
			else
			{
				try
				{
					if (iesrecordset.eof)
					{
						result = false;
					}
					else
					{
						iDocId = iesrecordset.get_fieldsInt(0, 0);
						result = true;
					}
				}
				finally
				{
					if (iesrecordset != null)
					{
						iesrecordset.Dispose();
					}
				}
			}
		}
		catch (Exception e)
		{
			base.SetErr(e);
			result = false;
		}
		return result;
	}

	/// <summary>
	/// Reads the stored local copy for a document and user. Returns true even when no row exists,
	/// leaving the ref values unchanged; false means an error. An iRevision of 0 or less matches
	/// any stored revision.
	/// </summary>
	internal bool TryGetLocalInfo(int iDocId, int iRevision, int iUserId, ref string sLocalPath, ref string sLocalCRC, ref string sLocalCheckOut_kk, ref int iLocalRevision)
	{
		bool result;
		try
		{
			base.ClearErr();
			cESParams cESParams = new cESParams();
			cESParams.SetInt(0, "DOC_ID", iDocId, false, null);
			cESParams.SetInt(1, "USER_ID", iUserId, false, null);
			if (iRevision > 0)
			{
				cESParams.SetInt(2, "REVISION", iRevision, false, null);
			}
			IESRecordset iesrecordset = this.m_oDba.SelectTable("ES_DMDOC_LOCAL", "LOCAL_PATH,CRC,CHECKOUT_KK,REVISION", cESParams, "CHECKOUT_KK desc", null, null, null);
			if (iesrecordset == null)
			{
				base.SetErr(this.m_oDba.errDescription, this.m_oDba.errNumber, CESEnum_ErrType.ProgramErr);
				result = false;
			}
			else
			{
				try
				{
					if (iesrecordset.eof)
					{
						result = true;
					}
					else
					{
						sLocalPath = iesrecordset.get_fieldsText(0, "");
						sLocalCRC = iesrecordset.get_fieldsText(1, "");
						sLocalCheckOut_kk = iesrecordset.get_fieldsText(2, "");
						// iLocalRevision is set to iRevision only if the stored revision equals
						// it, otherwise to 0. For example, requesting 5 when 4 is stored gives 0.
						iLocalRevision = ((iesrecordset.get_fieldsInt(3, 0) == iRevision) ? iRevision : 0);
						result = true;
					}
				}
				finally
				{
					if (iesrecordset != null)
					{
						iesrecordset.Dispose();
					}
				}
			}
		}
		catch (Exception e)
		{
			base.SetErr(e);
			result = false;
		}
		return result;
	}

	/// <summary>
	/// Replaces the row for (DOC_ID, USER_ID). The delete comes first because the primary key
	/// rejects a second row. Both steps share one transaction. FILENAME and VERSION are not
	/// written.
	/// </summary>
	internal bool SaveLocalDoc(int iDocId, int iRevision, int iUserId, string sLocalPath, string sLocalCRC, string sLocalCheckOut_kk)
	{
		bool flag = false;
		bool result;
		try
		{
			base.ClearErr();
			base.BeginTrans(ref flag);
			cESParams cESParams = new cESParams();
			cESParams.SetInt(0, "DOC_ID", iDocId, false, null);
			cESParams.SetInt(1, "USER_ID", iUserId, false, null);
			if (!this.m_oDba.DeleteTable("ES_DMDOC_LOCAL", cESParams, null, null, null))
			{
				base.SetErr(this.m_oDba.errDescription, this.m_oDba.errNumber, CESEnum_ErrType.ProgramErr);
				result = false;
			}
			else
			{
				cESParams cESParams2 = new cESParams();
				cESParams2.SetInt(0, "DOC_ID", iDocId, false, null);
				cESParams2.SetInt(1, "REVISION", iRevision, false, null);
				cESParams2.SetInt(2, "USER_ID", iUserId, false, null);
				cESParams2.SetText(3, "LOCAL_PATH", sLocalPath, false, false, null);
				cESParams2.SetDate(4, "DOWNLOAD_TIME", DateTime.Now, false, null);
				cESParams2.SetText(5, "CRC", sLocalCRC, false, false, null);
				cESParams2.SetText(6, "CHECKOUT_KK", sLocalCheckOut_kk, false, false, null);
				if (!this.m_oDba.InsertTable("ES_DMDOC_LOCAL", cESParams2, null, null, null))
				{
					base.SetErr(this.m_oDba.errDescription, this.m_oDba.errNumber, CESEnum_ErrType.ProgramErr);
					result = false;
				}
				else
				{
					bool flag3 = base.CommitTrans(ref flag);
					if (!flag3)
					{
						result = false;
					}
					else
					{
						result = true;
					}
				}
			}
		}
		catch (Exception e)
		{
			base.SetErr(e);
			base.RollbackTrans(ref flag);
			result = false;
		}
		finally
		{
			// Runs on every path, including both early false returns and the exception path.
			base.EndTrans(flag);
		}
		return result;
	}
}
public abstract class ESDmBase : ESBaseObj
{
	private bool existsInDB;

	private DBMSTypes dbmsType2;

	internal abstract void InitializeState();

	public override DBMSTypes DBMSType2
	{
		get
		{
			return this.dbmsType2;
		}
		set
		{
			this.dbmsType2 = value;
		}
	}

	public bool ExistsInDB
	{
		get
		{
			return this.existsInDB;
		}
		set
		{
			this.existsInDB = value;
		}
	}
}

public class ESDmDocLink : ESDmBase
{
	public int DocId;

	public int LinktoDocId;

	public int Dependon;

	internal override void InitializeState()
	{
		this.ExistsInDB = true;
	}
}

public class ESDmDoc : ESDmBase
{
	public int DocId;

	public int OriginalDocId;

	public int Revision;

	public int RepositoryId;

	public int FolderId;

	public string DocName;

	public string FilenameUser;

	public string RelativePhyPath;

	public string Version;

	public int CaxDocType;

	public int OperatorId;

	public string OperatorName;

	public DateTime OperateTime;

	public int SizeG;

	public int SizeM;

	public int SizeKB;

	public string CRC;

	public int State;

	public string Ext;

	public int CheckoutById;

	public string CheckoutByName;

	public DateTime CheckoutTime;

	public int CreatorId;

	public string CreatorName;

	public DateTime CreateTime;

	public string PathId;

	public string PathName;

	public string FolderName;

	public string RepositoryName;

	public int FileId;

	public string CheckOutComputerName;

	public string CheckOutComputerIp;

	public string CheckOut_kk;

	public string LocalCRC;

	public string LocalCheckOut_kk;

	public int LocalRevision;

	public string LocalPath;

	public string Server;

	public int Port;

	public string RepositoryPhypath;

	public int CommitById;

	public string CommitByName;

	public string DependOnDocs;

	public string FileSizeSpec
	{
		get
		{
			return Pubfunc.GetFileSizeSpec(this.SizeG, this.SizeM, this.SizeKB);
		}
	}

	internal override void InitializeState()
	{
		// Remembers the DocId as loaded, so a later change to DocId can be compared against it.
		this.OriginalDocId = this.DocId;
		this.ExistsInDB = true;
	}
}

public class ESDmDocs : BOList<ESDmDoc>
{
}
