/*
 * Restores ES databases and repairs the NFS server and folder records that go with them. The set's
 * main table reads SysFiles rows by Name and FileName, and its ES_NFSServer and ES_NFSFolder sub
 * tables are the ones rewritten after NFS files are restored. GetBO_ and SetBO_ throw, so every
 * method works through MainTable, SubTable, appRepo or separate NFS repositories. Connect must run
 * first so that appRepo and the base connection state exist. Every method except RestoreSystemDB
 * catches its exceptions, records them with SetErr and returns false or an empty string.
 */
using System;
using System.Xml;
using System.Security.Cryptography;
using System.Runtime.CompilerServices;
using System.Resources;
using System.IO;

namespace ns_ESCore
{
	/// <summary>
	/// 实现ES系统数据库还原类.
	/// </summary>
	
	public class cESRestore :BOSet
	{

		#region 成员变量
		/// <summary>
	/// 定义ES系统应用数据库（标准库）
	/// </summary>
		private ESApplicationRepo appRepo = new ESApplicationRepo();
		#endregion

		
		#region 构造函数.

		/// <summary>
		/// Init_ only declares the schema; nothing is read or connected until Connect is called.
		/// </summary>
		public cESRestore()
		{
			Init_();
		}
		#endregion
		/// <summary>
		/// Call this before any other method, because appRepo is otherwise unconnected and each
		/// restore and database-name lookup below goes through it.
		/// </summary>
		public void Connect(CESTypeConnState st, string otherDb = "", string localDbKey = "")
		{
			// This set always works against ESSystem, while appRepo connects with no database name.
			base.Connect(st,"ESSystem","");
			appRepo.Connect(st,"","");
		}
		#region 重载基类业务对象集相关属性或方法.

		/// <summary>
		/// Only the main table and the ES_NFSServer and ES_NFSFolder sub tables are touched by the
		/// methods of this class; the declared field names must match the columns they read and
		/// update.
		/// </summary>
		protected override void Init_()
		{
			//定义业务对象集.
			//**********设置主対象************
			SetMainTable("SysFiles","", "", "", "","");
			//添加主对象字段
			AddFldInMain("Name",CLDBCommon.ESDataTypes.String,"","",128);
			
			// FileName holds a full file path; GetESSystemDBPath takes its directory part.
			AddFldInMain("FileName",CLDBCommon.ESDataTypes.String,"","",260);
			
			//*********增加子对象-Application************
			AddSubTable("ES_Application","","","",false,BOSet.Enum_SaveAction.none,BOSet.Enum_RelaType.One2Many,"ESSystem","");		
			this.AddFldInSub("ES_Application","AppId",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,true);
			this.AddFldInSub("ES_Application","AppName",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",200);
			this.AddFldInSub("ES_Application","Alias",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",256);
			this.AddFldInSub("ES_Application","Db",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",256);
			this.AddFldInSub("ES_Application","DbPath",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",256);
			this.AddFldInSub("ES_Application","CreTime",CLDBCommon.ESDataTypes.DateTime,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"");
			this.AddFldInSub("ES_Application","NFSEnable",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"");
			this.AddFldInSub("ES_Application","NFSMenuEnable",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"");
			this.AddFldInSub("ES_Application","SaveFileInNFS",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"");
			this.AddFldInSub("ES_Application","MultiPwd",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"");
			this.AddFldInSub("ES_Application","MaxUn",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"");
	
			
			
			//*********增加Application有关NFS子对象

//  子对象1-NFSServer

			//定义子对象的字段
			this.AddSubTable("ES_NFSServer","","","",false,BOSet.Enum_SaveAction.none,BOSet.Enum_RelaType.One2Many);		
			//NFSServer的相关属性值
			this.AddFldInSub("ES_NFSServer","ServerId",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,true);
			this.AddFldInSub("ES_NFSServer","ServerName",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",50);
			this.AddFldInSub("ES_NFSServer","Ip",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",100);
			this.AddFldInSub("ES_NFSServer","Port",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false);
			this.AddFldInSub("ES_NFSServer","ServerDesc",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",500);
			this.AddFldInSub("ES_NFSServer","CreTime",CLDBCommon.ESDataTypes.DateTime,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false);
			this.AddFldInSub("ES_NFSServer","WinUser",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",50);
			this.AddFldInSub("ES_NFSServer","WinUserPwd",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",50);
			this.AddFldInSub("ES_NFSServer","UpdTime",CLDBCommon.ESDataTypes.DateTime,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false);	

			//增加子对象2-NFSFolder
			//定义子对象的字段
			this.AddSubTable("ES_NFSFolder","ES_v_NFSFolder","","",false,BOSet.Enum_SaveAction.none,BOSet.Enum_RelaType.One2Many);		
			//Folder的相关属性值
			this.AddFldInSub("ES_NFSFolder","FolderId",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,true);
			this.AddFldInSub("ES_NFSFolder","AppId",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false);
			this.AddFldInSub("ES_NFSFolder","IsHostDir",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false);
			this.AddFldInSub("ES_NFSFolder","ServerId",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false);
	
			this.AddFldInSub("ES_NFSFolder","FolderName",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",50,false);
			this.AddFldInSub("ES_NFSFolder","FolderDesc",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",500,false);
			this.AddFldInSub("ES_NFSFolder","Path",CLDBCommon.ESDataTypes.String,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",420,false);			
			this.AddFldInSub("ES_NFSFolder","UseFor",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false);
			this.AddFldInSub("ES_NFSFolder","DftAttSpace",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false);
			
			this.AddFldInSub("ES_NFSFolder","HostDirId",CLDBCommon.ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false);
			// These four fields take a trailing true flag, unlike the folder's own columns above;
			// keep it when adding fields of the same kind.
			this.AddFldInSub("ES_NFSFolder","ServerName",CLDBCommon.ESDataTypes.String,"","",0,false,CESEnum_SysId.none,true);
			this.AddFldInSub("ES_NFSFolder","Ip",CLDBCommon.ESDataTypes.String,"","",0,false,CESEnum_SysId.none,true);
			
			this.AddFldInSub("ES_NFSFolder","WinUser",CLDBCommon.ESDataTypes.String,"","",0,false,CESEnum_SysId.none,true);
			this.AddFldInSub("ES_NFSFolder","WinUserPwd",CLDBCommon.ESDataTypes.String,"","",0,false,CESEnum_SysId.none,true);

			this.AddFldInSub("ES_NFSFolder","UpdTime",CLDBCommon.ESDataTypes.DateTime,GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false);	
            
		}

		/// <summary>
		/// Loading the whole set is rejected, so callers must use the table-level reads in the
		/// methods below.
		/// </summary>
		protected override void GetBO_()
		{
            throw new NotSupportedException();
		}

		protected override void SetBO_()
		{
			throw new NotSupportedException();
		}

		#endregion

		#region CheckDBExists
		/// <summary>
		/// 检查备份文件中的数据库是否已经存在.
		/// </summary>
		/// <param name="db">备份文件中的数据库.</param>
		/// <returns>true-存在,false-不存在.</returns>
		public bool CheckDBExists(string db)
		{
			try
			{
                // Filters left by an earlier call would otherwise be combined with the new one.
                this.ClearValuesAndFilter();
                // The main table is pointed at the database being checked, so a later read of
                // ESSystem must reconnect.
                this.MainTable.Connect(this.st,db,"","");
				// The SysFiles row is named after the database plus "_data"; for db "App1" the
				// filter looks for "App1_data".
				this.MainTable.SetFilter("Name",db +"_data","=",null,false);
				
				// A false result means the query failed, not that no row matched; absence is shown
				// by RecordNum being 0.
				bool getOk = this.MainTable.GetOne("",false);
				if(!getOk)
					this.ThrowError(this.MainTable.ErrInfo);
				if(this.MainTable.RecordNum == 0)
					return false;
				else
					return true;				
			}
			catch(Exception e)
			{
                // An error also returns false, the same as "not found", so callers must check the
                // error state to tell the two apart.
                this.SetErr("Error in ESRestore.CheckDBExists:" +e.Message,CESEnum_ErrType.Customed,"");				
				return false;
			}
		}
		#endregion
		#region Restore
		/// <summary>
		/// 根据应用编号，还原ES系统中的一个应用数据库. 
		/// </summary>
		/// <param name="id"> 应用编号Id</param>
		/// <param name="path">备份文件路径</param>
		/// <returns>返回true表示成功，否则返回false. </returns>
		public bool RestoreDB(int id,string path)
		{
			try
			{
				bool ret = appRepo.Restore(id,path);
				// Any error reported by appRepo makes the result false, even when Restore itself
				// returned true.
				if(this.appRepo.ErrNumber != 0)
					this.ThrowError(this.appRepo.ErrInfo);
				// Reached only when appRepo reported no error number, so true here means a clean
				// restore.
				return ret;			
			}
			catch(Exception e)
			{
                // Errors from appRepo arrive here through ThrowError and are turned into a false
                // result with the message kept.
                this.SetErr("Error in ESRestore.Restore:" +e.Message,CESEnum_ErrType.Customed,"");
				return false;
			}
		}
		
		/// <summary>
		/// 恢复系统数据库
		/// </summary>
		/// <param name="path">备份文件路径</param>
		/// <returns>true---成功;false---失败</returns>
		public bool RestoreSystemDB(string path)
		{
			
				// There is no catch here, so errors from appRepo reach the caller as exceptions
				// instead of a false result.
				bool ret = this.appRepo.RestoreSystemDB(path);
				// A nonzero error number is rethrown even when RestoreSystemDB returned true.
				if(this.appRepo.ErrNumber != 0)
					this.ThrowError(this.appRepo.ErrInfo);
				return ret;				
		}

		#endregion
		#region CompareDBWithXML

		/// <summary>
		/// 比较应用数据库与XML文件内容，是否相同
		/// </summary>
		/// <param name="appId">应用编号</param>
		/// <param name="path">备份路径</param>
		/// <param name="diffInfo">不同信息</param>
		/// <returns>true-相同;false-不相同.</returns>
		public bool CompareDBwithXML(int appId,string path, ref string diffInfo)
		{

			try
			{
				XmlDocument xmlDoc = new XmlDocument();
				// With no resolver, Load does not fetch external DTDs or entities named in the
				// backup's XML.
				xmlDoc.XmlResolver = null;
				string appdb =this.appRepo.GetDBNameByAppId(appId);
				// An unknown application returns false without setting diffInfo or an error.
				if(System.String.IsNullOrEmpty(appdb))
					return false;
                NFSFolderRepo nfs = new NFSFolderRepo();
				nfs.Connect(this.st,appdb,"");
                CESType_FolderFilter filter1 = new CESType_FolderFilter();
				// An empty filter object is passed, so all folder rows of the application database
				// are read.
				cNFSFolders nfss = nfs.GetAll(filter1);
				if(nfs.ErrNumber != 0)
					this.ThrowError(nfs.ErrInfo);

				
				
				XmlElement root;
				

					try
					{
						// The backup folder must hold NFSInfo.xml; for path "D:\bak" on Windows
						// the file read is "D:\bak\NFSInfo.xml".
						xmlDoc.Load(path + System.IO.Path.DirectorySeparatorChar.ToString() + "NFSInfo.xml");
						root = xmlDoc.DocumentElement;
					}
					catch(Exception e)
					{
						e.Source = "";
						// A missing or malformed file gives message 43913 instead of the parser's
						// own text.
						this.SetErr(43913, new string[0]);
						return false;
					}
					
					for(int i=0;i<nfss.Count;i++)
					{
						// Only folders with UseFor equal to 1 are compared; every other folder is
						// ignored even if absent from the XML.
						if(nfss[i].UseFor == 1)//业务文件夹
						{
							//查以Ip地址为索引
							XmlNode node2 = root.SelectSingleNode(string.Format("/root/server[@ip='{0}']/folder[@name='{1}']",nfss[i].Ip,nfss[i].FolderName));
							// The check stops at the first folder not found under its server's ip;
							// for server "Srv1" and folder "Docs" diffInfo becomes "Srv1/Docs".
							if(node2 == null)
							{
								diffInfo = nfss[i].ServerName + "/" + nfss[i].FolderName;
								return false;
							}
						}
					}							
				

				// True also when the database has no folders with UseFor 1.
				return true;
			}
			catch(Exception e)
			{
                this.SetErr("Error in ESRestore.CompareDBwithXML:" +e.Message,CESEnum_ErrType.Customed,"");
				return false;
			}
		}
		#endregion
		#region ChangeDBAfterRestoreNFSFiles
		/// <summary>
		/// 恢复普通NFS共享文件夹之后，修改应用数据库.
		/// </summary>
		/// <param name="appId">应用编号</param>
		/// <param name="serverName">服务器名</param>
		/// <param name="serverIp">服务器Ip</param>
		/// <param name="winUser">用户名</param>
		/// <param name="winUserPwd">密码</param>
		/// <param name="folderName">文件夹名称</param>
		/// <param name="folderPath">文件夹绝对路径</param>
		public bool ChangeDBAfterRestoreNFSFiles(int appId, string serverName,string serverIp,string winUser,string winUserPwd,string folderName,string folderPath)
		{
			// m_oConnState is shared by the whole set, so its database name is saved here and put
			// back in finally.
			string oldDb = this.m_oConnState.db;
			bool beTransed = false;
			try
			{
				this.ClearValuesAndFilter();
				// beTransed is handed to EndTrans in finally, so the transaction is closed on
				// every exit, including the early returns below.
				this.BeginTrans(ref beTransed);
				
                string appdb =this.appRepo.GetDBNameByAppId(appId);
				if(System.String.IsNullOrEmpty(appdb))
					return false;

				// Switching the shared state's database makes the sub tables connect to the
				// application database rather than ESSystem.
				this.m_oConnState.db = appdb;
				BOTable boTable = this.SubTable("ES_NFSServer");
				boTable.Connect(this.m_oConnState,"","","");
				// ServerName is set with a key value as well, the column named as the key in the
				// update below.
				boTable.SetFldValue("ServerName",serverName,serverName);

				boTable.SetFldValue("Ip",serverIp);
				boTable.SetFldValue("WinUser",winUser);
				boTable.SetFldValue("WinUserPwd",winUserPwd);
				
				// By its arguments, the server row is found by ServerName and only Ip, WinUser and
				// WinUserPwd are written; a failed update leaves the commit unreached.
				bool updateOk = boTable.Update2DB(-1,"ServerName","Ip,WinUser,WinUserPwd");
				if(!updateOk)
				{
					this.SetErr(boTable.ErrInfo);
					return false;
				}

				
				
				boTable = this.SubTable("ES_NFSFolder");
				boTable.Connect(this.m_oConnState,"","","");
				boTable.SetFldValue("FolderName",folderName,folderName);
				
				
				boTable.SetFldValue("AppId",appId);
				
				boTable.SetFldValue("Path",folderPath);
				
				// Likewise the folder row is found by FolderName and only AppId and Path are
				// written.
				updateOk = boTable.Update2DB(-1,"FolderName","AppId,Path");
				if(!updateOk)
				{
					this.SetErr(boTable.ErrInfo);
					return false;
				}
				
				// A failed commit is returned as false; EndTrans still runs after it.
				return this.CommitTrans(ref beTransed);
				
			}
			catch(Exception e)
			{
                this.SetErr("Error in ESRestore.ChangeDBAfterRestoreNFSFiles:" +e.Message,CESEnum_ErrType.Customed,"");
				return false;
			}
			finally
			{
				// The database name is restored before EndTrans, so later calls on this set use
				// the original database again.
				this.m_oConnState.db = oldDb;
				this.EndTrans(beTransed);
			}
		}
		#endregion
		#region CheckFolders
		public bool CheckFolders(int appId,string ip,string port,string winUser,string winUserPwd,string folderName,string path,ref string errMsg)
		{
			XmlDocument xmlDoc = new XmlDocument();
			xmlDoc.XmlResolver = null;
			try
			{
					// This fills the shared NFSCmd.g_oNFSCmd used by every call below; if it stays
					// null the method returns false without an error message.
					NFSCmd.GetNFSCmd(this.st);
					if(NFSCmd.g_oNFSCmd == null)
						return false;

					if(ip.IndexOf("127.0.0.1") >-1)
					{
                        errMsg = ResourceExternal.Name(43914);
                        this.SetErr(ResourceExternal.Name(43914),CESEnum_ErrType.Customed,"");
                        return false;
                    }

					string diskSzInfo = "";
					// A port that is not a number makes Convert.ToInt32 throw, which ends in the
					// outer catch.
					diskSzInfo =NFSCmd.g_oNFSCmd.ListDisk(ip,System.Convert.ToInt32(port),winUser,winUserPwd);
					if(System.String.IsNullOrEmpty(diskSzInfo))
					{
                        errMsg = ResourceExternal.ErrMsg(43915,new string[] { ip }) + " " +NFSCmd.g_oNFSCmd.ErrDesc;
						this.SetErr(ResourceExternal.ErrMsg(43915,new string[] { ip }) + " " +NFSCmd.g_oNFSCmd.ErrDesc,CESEnum_ErrType.Customed,"");
						return false;
					}

					XmlElement root;
					try
					{
						// The disk listing is returned as XML text and parsed here.
						xmlDoc.LoadXml(diskSzInfo);
						root = xmlDoc.DocumentElement;					
					}
					catch(Exception e)
					{
						e.Source = "";
                        // The first two characters of path are taken as the drive; "E:\Files"
                        // gives "E:".
                        errMsg = ResourceExternal.ErrMsg(43916, new string[] { path.Substring(0,2) });
						this.SetErr(43916, new string[] { path.Substring(0,2) });
						return false;
					}


					// The target drive must appear in the server's disk list as a disk whose name
					// attribute equals that drive.
					XmlNode node = root.SelectSingleNode("/DiskInfoList/disk[@name='" + path.Substring(0,2)+"']");
					if(node == null)			
					{
						errMsg = ResourceExternal.Name(43917) + " " +NFSCmd.g_oNFSCmd.ErrDesc;
						this.SetErr(ResourceExternal.Name(43917)+" " +NFSCmd.g_oNFSCmd.ErrDesc,CESEnum_ErrType.Customed,"");
						return false;
					}
					
					//查看服务器端是否具备同名的文件夹
					
					if(!NFSCmd.g_oNFSCmd.Mk(ip,System.Convert.ToInt32(port),winUser,winUserPwd,path,false))
					{
						errMsg = ResourceExternal.Name(43917) + " " +NFSCmd.g_oNFSCmd.ErrDesc;
						this.SetErr(ResourceExternal.Name(43917)+" " +NFSCmd.g_oNFSCmd.ErrDesc,CESEnum_ErrType.Customed,"");
						return false;
					}
					else
					{
						// Only after the folder step succeeds is the application database looked
						// up; an unknown application returns false with errMsg unchanged.
						string db = this.appRepo.GetDBNameByAppId(appId);
						if(System.String.IsNullOrEmpty(db))
							return false;

                        NFSFolderRepo nfs = new NFSFolderRepo();
						nfs.Connect(this.st,db,"");
						// Only the error state of this read is checked; its result is not used
						// further.
						nfs.GetOne(0,0,"",folderName,false);
						if(nfs.ErrNumber != 0)
							this.ThrowError(nfs.ErrInfo);

						
						// A false result from the path-crossing check rejects the folder with
						// message 43918.
						if(!nfs.CheckNFSFolderPathCross(ip,path,0,"","",0))
						{
							errMsg = ResourceExternal.Name(43918);
							this.SetErr(43918, new string[0]);
							return false;
						}

						// errMsg is set on success too, so the caller always has text to show.
						errMsg = ResourceExternal.Name(43919);
						return true;						
					}
			}
			catch(Exception e)
			{
                this.SetErr("Error in ESRestore.CheckFolders:" +e.Message,CESEnum_ErrType.Customed,"");
				return false;
			}
		}
		#endregion
		#region GetESSystemDBPath
		/// <summary>
		/// 取标准ES系统的数据库路径.
		/// </summary>
		public string GetESSystemDBPath()
		{
			try
			{
                this.ClearValuesAndFilter();
				// This always reads ESSystem, since CheckDBExists may have left the table on
				// another database.
				this.MainTable.Connect(this.st,"ESSystem","","");
				// The system database's SysFiles row is named "ESSystem_data".
				this.MainTable.SetFilter("Name","ESSystem_data","=",null,false);
				
				bool getOk = this.MainTable.GetOne("",false);
				if(!getOk)
					this.ThrowError(this.MainTable.ErrInfo);
				// FileName holds the database file's full path, for example
				// "C:\Data\ESSystem.mdf".
				string path = this.MainTable.GetFldValue<string>("FileName",0,false);
				FileInfo fileInfo = new FileInfo(path);
				// Only the directory is returned; for the example above that is "C:\Data".
				return fileInfo.DirectoryName;
				
			}
			catch(Exception e)
			{
                this.SetErr("Error in ESRestore.GetESSystemDBPath:" +e.Message,CESEnum_ErrType.Customed,"");
				// An empty string marks failure; the message is in the error state.
				return "";
			}
		}
		#endregion
		#region ChangeDBAfterRestoreSystemNFS
		/// <summary>
		/// 恢复系统主机目录之前, 修改系统数据库信息.因为很多值存在系统服务器数据库系统中, 所以恢复系统主机目录之前, 要将原来数据库的值修改正确.
		/// </summary>
		public bool ChangeDBAfterRestoreSystemNFS(int appId, string serverIp,string serverPort,string winUser,string winUserPwd,string folderPath)
		{
			bool beTransed = false;
			try
			{
                // Here the transaction starts before the values are cleared, the reverse of
                // ChangeDBAfterRestoreNFSFiles.
                this.BeginTrans(ref beTransed);
				this.ClearValuesAndFilter();
				
				string appdb =this.appRepo.GetDBNameByAppId(appId);
				// The early return still passes through finally, so the transaction just begun is
				// ended.
				if(System.String.IsNullOrEmpty(appdb))
					return false;

                NFSServerRepo nfs = new NFSServerRepo();
				nfs.Connect(this.st,appdb,"");
				
				// Host address, port and account are written through a server repository connected
				// to the application database.
				bool ret2 = nfs.UpdateHostInfo(serverIp, serverPort, winUser, winUserPwd);
				if(!ret2)
					this.ThrowError(nfs.ErrInfo);
				
				NFSFolderRepo nfs2 = new NFSFolderRepo();
				nfs2.Connect(this.st,appdb,"");

				
				// The system NFS folder path is then set to folderPath in the same application
				// database.
				ret2 = nfs2.UpdateSysNFSFolderPath(folderPath);
				if(!ret2)
					this.ThrowError(nfs2.ErrInfo);

				
				// The method's result is the commit result once both updates succeed.
				return this.CommitTrans(ref beTransed);	
			}
			catch(Exception e)
			{
				this.SetErr("Error in ESRestore.ChangeDBAfterRestoreSystemNFS:" +e.Message,CESEnum_ErrType.Customed,"");
				return false;
			}
			finally
			{
				// Runs on success, on the early return and after an error alike.
				this.EndTrans(beTransed);
			}
		}
		#endregion
	}
}
