using System;
using ESCore;

/** 资料库	 

一个库表示一个仓库的所有属性。
一个库对应于一个或多个由索引文件定义的资料夹中的所有文档。
如果使用了索引，则每个库都有一个库ID，类型，名称，服务器名，端口号，
Windows用户，Windows密码，物理路径，附加内容等等。

 */
public class ESDm: ESDmBase
{ // BEGIN of class ESDm
/**  资料库标识符，主键，int型，用于标志每个资料库  */
	/// <summary>
	/// 资料库标识符，主键，int型，用于标志每个资料库
	/// </summary>
	public int RepositoryId;
	/// <summary>
	/// Holds the value from the last InitializeState, so changes to the ID can be detected.
	/// </summary>
	public int RepositoryId_0;
/** 根目录id，可以通过案卷建立根目录id关系  */
	/// <summary>
	/// 根目录id，可以通过案卷建立根目录id关系
	/// </summary>
	public int FolderId;
/**  资料库名称  */
	/// <summary>
	/// 资料库名称
	/// </summary>
	public string Name;
	public string Name_0;
/**  服务器名  */
	/// <summary>
	/// 服务器名
	/// </summary>
	public string Server;
/**  端口号  */
	/// <summary>
	/// 端口号
	/// </summary>
	public int Port;
/**  Windows用户  */
	/// <summary>
	/// Windows用户
	/// </summary>
	public string WinUser;
/**  Windows密码  */
	/// <summary>
	/// Windows密码
	/// </summary>
	public string WinUserPwd;
/**  物理路径  */
	/// <summary>
	/// 物理路径
	/// </summary>
	public string Phypath;
/**  附加内容  */
	/// <summary>
	/// 附加内容
	/// </summary>
	public string RepositoryDesc;
/**  创建者标识, 主外键,遵循主外键约定
 * <br><b>取值必须在系统人员表中存在. </b>  */
	/// <summary>
	/// 创建者标识, 主外键,遵循主外键约定
	/// <br><b>取值必须在系统人员表中存在. </b>
	/// </summary>
	public int CreatorId;
/**  创建者姓名 只读字段, 来源ES_SYSPERSON.NAME
 * <br><b><I>外来字段，系统自动维护，只有along型才有此标识.</I></b>  */
	public string CreatorName;
/**  创建时间  */
	/// <summary>
	/// 创建时间
	/// </summary>
	public DateTime CreateTime;
/**  自动历史化文件版本数  */
	/// <summary>
	/// 自动历史化文件版本数
	/// </summary>
	public int HistoryPart;
/**  文件保留版本数  */
	/// <summary>
	/// 文件保留版本数
	/// </summary>
	public int HistoryRecords;
/**  归档完成后是否立即删除本地所有电子文档  */
	/// <summary>
	/// 归档完成后是否立即删除本地所有电子文档
	/// </summary>
	public bool ClearTempFile;
/**  归档完成后，同时将电子文件设置为只读模式  */
	/// <summary>
	/// 归档完成后，同时将电子文件设置为只读模式
	/// </summary>
	public bool SetFileReadonly;
/**  文件大小  */
	/// <summary>
	/// 文件大小
	/// </summary>
	public long TotalSize;
/**  文件数量  */
	/// <summary>
	/// 文件数量
	/// </summary>
	public int FileNum;
/**  文件大小  */
	/// <summary>
	/// 文件大小
	/// </summary>
	public string FileSize;

	/// <summary>
	/// Takes a snapshot of the ID and name as stored and marks the object as saved.
	/// </summary>
	internal override void InitializeState()
	{

	    RepositoryId_0 = RepositoryId;
		Name_0 = Name;
		ExistsInDB = true;
	}
	

	public ESDm()
	{
		Name_0 = "";
		RepositoryId_0 = 0;
	}

	/// <summary>
	/// Returns an empty string when no password is stored; otherwise the stored value is decrypted
	/// with SM4.
	/// </summary>
	public string WinUserPwdDecrypted
	{
		get
		{
			if (string.IsNullOrEmpty(WinUserPwd))
			{
				return "";
			}
			return DBHelper.DecryptSM4(WinUserPwd, "YOUR_SM4_KEY");
		}
	}

} // END of class ESDm
