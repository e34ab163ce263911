/*
 * Holds one user account record as a BOItem, with plain get/set properties over private fields for
 * identity, names, login, contact, state flags and authentication settings. The password is kept
 * twice: the Pwd setter stores the plain text, stores the string Pubfunc.MD5_Str returns for it,
 * and raises a changed flag. After a record is filled from storage, MarkLoaded must be called so
 * that ExistsInDB is set and the Orig* values capture the loaded Id, Name and Login. VerifyPwd
 * checks a candidate password against the stored hash, ignoring letter case.
 */
using System;
using System.Runtime.CompilerServices;
using CLDBCommon;

public class ESUser1 : BOItem
{
	/// <summary>
	/// Plain-text password as last given to the Pwd setter; it stays empty when only SetPwdHash is
	/// used.
	/// </summary>
	private string _Pwd;
	private string _PwdHash;
	/// <summary>
	/// Set to true only by the Pwd setter; nothing in this class clears it.
	/// </summary>
	internal bool _PwdChanged;
	/// <summary>
	/// Only initialized here, to DateTime.MinValue by the constructor.
	/// </summary>
	internal DateTime _PwdTime;

	private int Fld_Id;
	/// <summary>
	/// OrigId, OrigName and OrigLogin hold the values captured by MarkLoaded, so current and loaded
	/// identity can differ after edits.
	/// </summary>
	private int Fld_OrigId;
	private CESEnum_UserType Fld_UType;
	private bool Fld_BuiltIn;
	private string Fld_FirstName;
	private string Fld_LastName;
	private string Fld_Name;
	private string Fld_OrigName;
	private string Fld_DispName;
	private string Fld_Login;
	private string Fld_OrigLogin;
	private string Fld_MobilePhone;
	private int Fld_AccState;
	private int Fld_RegState;
	private string Fld_Domain;
	private string Fld_LdDn;
	private bool Fld_ExitOnNewLogin;
	private string Fld_IpList;
	private bool Fld_SynLogin;
	private bool Fld_SmsVerify;
	private bool Fld_UseOtpAuth;
	private string Fld_OtpTokenId;
	private int Fld_SleepMn;
	public int Id
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_Id;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_Id = value;
		}
	}
	internal int OrigId
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_OrigId;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_OrigId = value;
		}
	}
	public CESEnum_UserType UType
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_UType;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_UType = value;
		}
	}
	public bool BuiltIn
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_BuiltIn;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		internal set
		{
			Fld_BuiltIn = value;
		}
	}
	public string FirstName
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_FirstName;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_FirstName = value;
		}
	}
	public string LastName
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_LastName;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_LastName = value;
		}
	}
	public string Name
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_Name;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_Name = value;
		}
	}
	internal string OrigName
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_OrigName;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_OrigName = value;
		}
	}
	public string DispName
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_DispName;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_DispName = value;
		}
	}
	public string Login
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_Login;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_Login = value;
		}
	}
	internal string OrigLogin
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_OrigLogin;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_OrigLogin = value;
		}
	}
	/// <summary>
	/// The getter is internal and returns the hash, not the text given to the setter; reading Pwd
	/// after setting "x" yields Pubfunc.MD5_Str("x").
	/// </summary>
	public string Pwd
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		internal get
		{
			return _PwdHash;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			_Pwd = value;
			_PwdHash = Pubfunc.MD5_Str(_Pwd);
			_PwdChanged = true;
		}
	}
	[MethodImpl(MethodImplOptions.NoInlining)]
	internal string GetPwdHash()
	{
		return _PwdHash;
	}
	[MethodImpl(MethodImplOptions.NoInlining)]
	internal void SetPwdHash(string value)
	{
		_PwdHash = value;
	}
	[MethodImpl(MethodImplOptions.NoInlining)]
	internal string GetPwd()
	{
		return _Pwd;
	}
	public string MobilePhone
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_MobilePhone;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_MobilePhone = value;
		}
	}
	public int AccState
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_AccState;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_AccState = value;
		}
	}
	public int RegState
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_RegState;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_RegState = value;
		}
	}
	public string Domain
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_Domain;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_Domain = value;
		}
	}
	public string LdDn
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_LdDn;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_LdDn = value;
		}
	}
	public bool ExitOnNewLogin
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_ExitOnNewLogin;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_ExitOnNewLogin = value;
		}
	}
	public string IpList
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_IpList;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_IpList = value;
		}
	}
	public bool SynLogin
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_SynLogin;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_SynLogin = value;
		}
	}
	public bool SmsVerify
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_SmsVerify;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_SmsVerify = value;
		}
	}
	public bool UseOtpAuth
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_UseOtpAuth;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_UseOtpAuth = value;
		}
	}
	public string OtpTokenId
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_OtpTokenId;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_OtpTokenId = value;
		}
	}
	public int SleepMn
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		get
		{
			return Fld_SleepMn;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		set
		{
			Fld_SleepMn = value;
		}
	}
	[MethodImpl(MethodImplOptions.NoInlining)]
	public ESUser1()
	{
		_Pwd = "";
		_PwdHash = "";
		_PwdTime = default(DateTime);
		Id = 0;
		OrigId = 0;
		UType = CESEnum_UserType.General;
		BuiltIn = false;
		FirstName = "";
		LastName = "";
		Name = "";
		OrigName = "";
		DispName = "";
		Login = "";
		OrigLogin = "";
		MobilePhone = "";
		AccState = 0;
		Domain = "";
		LdDn = "";
		IpList = "";
		// SynLogin is the only flag that defaults to true; ExitOnNewLogin, SmsVerify, UseOtpAuth
		// and BuiltIn start false.
		SynLogin = true;
		ExitOnNewLogin = false;
		SmsVerify = false;
		UseOtpAuth = false;
		OtpTokenId = "";
	}
	[MethodImpl(MethodImplOptions.NoInlining)]
	internal override void MarkLoaded()
	{
		// Call after the fields are populated from storage, since the Orig* snapshot copies
		// whatever Id, Name and Login hold at that moment.
		ExistsInDB = true;
		OrigId = Id;
		OrigName = Name;
		OrigLogin = Login;
	}
	[MethodImpl(MethodImplOptions.NoInlining)]
	public bool VerifyPwd(string pwd)
	{
		return ComparePwdHash(pwd, _PwdHash);
	}
	[MethodImpl(MethodImplOptions.NoInlining)]
	private bool ComparePwdHash(string pwd, string hash)
	{
		// An empty candidate matches an empty stored hash without hashing. Otherwise both sides
		// are upper-cased, so a stored "ab12" matches a computed "AB12". The hash must be
		// non-null, because ToUpper is called on it.
		return pwd == "" && hash == "" || Pubfunc.MD5_Str(pwd).ToUpper() == hash.ToUpper();
	}
}
