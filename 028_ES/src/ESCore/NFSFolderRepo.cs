/*
 * Keeps shared-folder records (server, path, linked application, host-folder and
 * default-attachment flags) and their permission rows, built on a BOSet whose main table is
 * ES_NFSFolder, read through ES_v_NFSFolder, with sub tables for applications, linked files,
 * permission rows and views, departments and servers. The constructor runs Init_ to declare that
 * schema. Public methods clear the shared table state, set filters, run one or more queries or
 * writes, and map rows to cNFSFolder, cNFSFolderAci or cNFSAci objects through the private
 * field-copy helpers. Multi-row writes run between BeginTrans and CommitTrans, with EndTrans in a
 * finally block. Errors go through SetErr with a null, false or empty return, so callers read
 * ErrNumber or ErrInfo to tell a failure from an empty result. MainTable and the sub tables are
 * one shared state per instance, and the Connect overload here also connects AppRepo, which
 * CheckNFSFolderPathCross needs.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;
using System.IO;
using CLDBCommon;
using System.Data.SqlClient;
using System.Data.OleDb;
namespace ESCore
{
  /// <summary>
  /// One instance holds one MainTable and a fixed set of sub tables, so filters and loaded rows
  /// from one call stay on them until the next clear; instances are not meant to run two of these
  /// methods at once.
  /// </summary>
  public  class NFSFolderRepo : BOSet
    {
        /// <summary>
        /// Separate repository for the application list, connected to the "ESSystem" database by
        /// Connect below and read only by CheckNFSFolderPathCross.
        /// </summary>
        ESApplicationRepo AppRepo = new ESApplicationRepo();
        public NFSFolderRepo()
        {
            this.Init_();
        }
        /// <summary>
        /// Declares every table and column this repository uses; the names given here must match
        /// the strings passed to GetFldValue, SetFldValue and SetFilter in the methods below.
        /// </summary>
        protected override void Init_()
        {
            // The main table writes to ES_NFSFolder and reads through ES_v_NFSFolder, so joined
            // columns such as ServerName and Ip can appear in query results.
            this.SetMainTable("ES_NFSFolder", "ES_v_NFSFolder", "", "", "", "");
            // FolderId is the only main-table field declared with true in the seventh argument,
            // the same flag the sub tables give their id columns (AppId, AuthId, DeptId,
            // ServerId).
            this.AddFldInMain("FolderId", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("AppId", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("IsHostDir", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("ServerId", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("FolderName", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("FolderDesc", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("Path", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 420, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("UseFor", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("DftAttSpace", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("HostDirId", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // ServerName, Ip, Port, WinUser and WinUserPwd differ from the stored columns by a
            // true eighth argument; GetOne_fld_internal reads them, but SetValue_FldInMain never
            // writes them.
            this.AddFldInMain("ServerName", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("Ip", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("Port", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("WinUser", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("WinUserPwd", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            // UpdTime is declared but no method in this class reads or writes it.
            this.AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.gDateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // The alternate key is the pair ServerId and Path. CheckUnique with checkName false
            // checks the same pair, and SetValue_FldInMain writes both columns with their
            // read-back Svr values.
            this.MainTable.AddAk("ServerId,Path", 0);
            // The application sub table names "ESSystem" in its eighth argument; CheckSystemFiles
            // reads its Db column to switch the connection to an application database.
            this.AddSubTable("ES_Application", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "ESSystem", "");
            this.AddFldInSub("ES_Application", "AppId", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_Application", "AppName", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_Application", "Alias", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_Application", "Db", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_Application", "DbPath", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_Application", "CreTime", CLDBCommon.ESDataTypes.gDateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_Application", "NFSEnable", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_Application", "NFSMenuEnable", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_Application", "SaveFileInNFS", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_Application", "MultiPwd", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_Application", "MaxUn", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // Linked-file view. CanDelete uses it to refuse deletion while records point at a
            // folder, and CheckSystemFiles uses it to list the folder's relative subfolders and
            // physical file names.
            this.AddSubTable("ES_v_CaseLink_CasePic_RcAdd", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
            this.AddFldInSub("ES_v_CaseLink_CasePic_RcAdd", "RcId", CLDBCommon.ESDataTypes.gChar, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_CaseLink_CasePic_RcAdd", "NFSFolderId", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_CaseLink_CasePic_RcAdd", "RelaFolder", CLDBCommon.ESDataTypes.gChar, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_CaseLink_CasePic_RcAdd", "PhyFileName", CLDBCommon.ESDataTypes.gChar, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // Stored permission rows, one per user, role or department entry for a folder. GetAcl
            // reads them when userId is 0, and SetAcl replaces them.
            this.AddSubTable("ES_NfsAuth", "ES_v_NfsAuth", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
            this.AddFldInSub("ES_NfsAuth", "AuthId", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "AuthType", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "UserId", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "RoleId", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "DeptScope", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "DeptIds", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "FolderId", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "CreDir", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "DelDir", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "RenameDir", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "CreFile", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "UpdFile", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "DeleteFile", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "DownloadFile", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "ListSub", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "RoleName", CLDBCommon.ESDataTypes.gChar, "", "", 50, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "UserName", CLDBCommon.ESDataTypes.gChar, "", "", 300, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NfsAuth", "UpdTime", CLDBCommon.ESDataTypes.gDateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // Foreign key from ES_NfsAuth.FolderId to the main FolderId, declared with
            // Enum_DelAction.cascade.
            this.AddFk("ES_NfsAuth", "FolderId", "FolderId", Enum_DelAction.cascade, Enum_DelAction.none);
            // Per-user permission view with Readable and Writeable columns, queried by
            // NFS_listRemoteDir and CheckAcl.
            this.AddSubTable("ES_v_NfsUserAuth", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
            this.AddFldInSub("ES_v_NfsUserAuth", "ServerId", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "FolderId", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "Path", CLDBCommon.ESDataTypes.gChar, "", "", 420, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "FolderName", CLDBCommon.ESDataTypes.gChar, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "Ip", CLDBCommon.ESDataTypes.gChar, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "Port", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "WinUser", CLDBCommon.ESDataTypes.gChar, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "WinUserPwd", CLDBCommon.ESDataTypes.gChar, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "UserId", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "CreDir", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "DelDir", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "RenameDir", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "CreFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "UpdFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "DeleteFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "ListSub", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "Readable", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "Writeable", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth", "DownLoadFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // Per-user permission view used by GetAcl when a userId is given; it carries user,
            // role and department columns like ES_NfsAuth.
            this.AddSubTable("ES_v_NfsUserAuth_Max", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "AuthId", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "FolderId", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "AuthType", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "UserId", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "UserName", CLDBCommon.ESDataTypes.gChar, "", "", 300, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "RoleId", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "RoleName", CLDBCommon.ESDataTypes.gChar, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "DeptScope", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "DeptIds", CLDBCommon.ESDataTypes.gChar, "", "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "CreDir", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "DelDir", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "RenameDir", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "CreFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "UpdFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "DeleteFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "DownLoadFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max", "ListSub", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // Per-user view with server address, path and login columns beside the flags;
            // GetUserFolderAci and GetUserFolder read it by UserId.
            this.AddSubTable("ES_v_NfsUserAuth_Max_0", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "FolderName", CLDBCommon.ESDataTypes.gChar, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "UserId", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "Ip", CLDBCommon.ESDataTypes.gChar, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "Port", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "Path", CLDBCommon.ESDataTypes.gChar, "", "", 420, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "WinUser", CLDBCommon.ESDataTypes.gChar, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "WinUserPwd", CLDBCommon.ESDataTypes.gChar, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "CreDir", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "DelDir", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "RenameDir", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "CreFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "UpdFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "DeleteFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "DownloadFile", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_NfsUserAuth_Max_0", "ListSub", CLDBCommon.ESDataTypes.gInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // Department names, read by GetAcl to turn a comma-separated DeptIds value into
            // readable names.
            this.AddSubTable("ES_Dept", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
            this.AddFldInSub("ES_Dept", "DeptId", CLDBCommon.ESDataTypes.gInteger, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_Dept", "DeptName", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.dept_name), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            // Server records, used only by DeleteNFSServerByLastFolder to drop a server once no
            // folder refers to it.
            this.AddSubTable("ES_NFSServer", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
            this.AddFldInSub("ES_NFSServer", "ServerId", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NFSServer", "ServerName", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NFSServer", "Ip", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NFSServer", "Port", CLDBCommon.ESDataTypes.gInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NFSServer", "ServerDesc", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NFSServer", "CreTime", CLDBCommon.ESDataTypes.gDateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NFSServer", "WinUser", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NFSServer", "WinUserPwd", CLDBCommon.ESDataTypes.gChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_NFSServer", "UpdTime", CLDBCommon.ESDataTypes.gDateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        }
        /// <summary>
        /// Left empty; rows are mapped to objects by GetOne_fld_internal and back by
        /// SetValue_FldInMain instead.
        /// </summary>
        protected override void GetBO_()
        {
        }
        /// <summary>
        /// Builds a cNFSFolder from row r of MainTable after a query. ExistsInDB is set to true and
        /// the Svr copies keep the read values of FolderId, ServerId and Path, so Save later takes
        /// the update branch and has the original key values.
        /// </summary>
        private cNFSFolder GetOne_fld_internal(int r = 0)
        {
            cNFSFolder otemp = new cNFSFolder();
            otemp.ExistsInDB = true;
            otemp.FolderId = MainTable.GetFldValue<int>("FolderId", r, false);
            otemp.SvrFolderId = otemp.FolderId;
            // IsHostDir and DftAttSpace are stored as integers; any nonzero value reads as true.
            otemp.IsHostDir = MainTable.GetFldValue<int>("IsHostDir", r, false) != 0;
            otemp.ServerId = MainTable.GetFldValue<int>("ServerId", r, false);
            otemp.SvrServerId = otemp.ServerId;
            otemp.FolderName = MainTable.GetFldValue<string>("FolderName", r, false);
            otemp.Path = MainTable.GetFldValue<string>("Path", r, false);
            otemp.SvrPath = otemp.Path;
            otemp.AppId = MainTable.GetFldValue<int>("AppId", r, false);
            otemp.UseFor = MainTable.GetFldValue<int>("UseFor", r, false);
            otemp.DftAttSpace = MainTable.GetFldValue<int>("DftAttSpace", r, false) != 0;
            otemp.Desc = MainTable.GetFldValue<string>("FolderDesc", r, false);
            otemp.ServerName = MainTable.GetFldValue<string>("ServerName", r, false);
            otemp.Ip = MainTable.GetFldValue<string>("Ip", r, false);
            otemp.Port = MainTable.GetFldValue<int>("Port", r, false);
            otemp.HostDirId = MainTable.GetFldValue<int>("HostDirId", r, false);
            otemp.WinUser = MainTable.GetFldValue<string>("WinUser", r, false);
            otemp.WinUserPwd = MainTable.GetFldValue<string>("WinUserPwd", r, false);
            return otemp;
        }
        /// <summary>
        /// Left empty, like GetBO_.
        /// </summary>
        protected override void SetBO_()
        {
        }
        /// <summary>
        /// Writes the editable folder fields into row r of MainTable for Add2DB or Update2DB. Only
        /// the key FolderId and the alternate-key columns ServerId and Path use the overload that
        /// takes both the new value and the Svr value read from the database.
        /// </summary>
        private void SetValue_FldInMain(cNFSFolder otemp, int r = 0)
        {
            MainTable.SetFldValue("FolderId", otemp.FolderId, otemp.SvrFolderId, r, null, Enum_FldValueState.normal, true, false);
            // Booleans go back as 1 or 0, the form GetOne_fld_internal reads.
            MainTable.SetFldValue("IsHostDir", otemp.IsHostDir ? 1 : 0, r, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("ServerId", otemp.ServerId, otemp.SvrServerId, r, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("FolderName", otemp.FolderName, r, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("FolderDesc", otemp.Desc, r, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("Path", otemp.Path, otemp.SvrPath, r, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("AppId", otemp.AppId, r, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("UseFor", otemp.UseFor, r, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("DftAttSpace", otemp.DftAttSpace ? 1 : 0, r, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("HostDirId", otemp.HostDirId, r, false, null, Enum_FldValueState.normal, true, false, true);
        }
        /// <summary>
        /// Writes one permission entry into row r of the ES_NfsAuth sub table. SetAcl calls it with
        /// r equal to the entry's index, so the rows follow the order of the Acl list. Each
        /// permission flag is stored as 1 or 0.
        /// </summary>
        private void SetValue_FldInSub(cNFSFolderAci otemp, int r)
        {
            BOTable subTable = this.SubTable("ES_NfsAuth");
            subTable.SetFldValue("AuthId", otemp.AuthId, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("AuthType", otemp.AuthType, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("DeptScope", otemp.DeptScope, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("DeptIds", otemp.DeptIds, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("FolderId", otemp.FolderId, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("UserId", otemp.UserId, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("RoleId", otemp.RoleId, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("CreDir", otemp.CreDir ? 1 : 0, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("DelDir", otemp.DelDir ? 1 : 0, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("RenameDir", otemp.RenameDir ? 1 : 0, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("CreFile", otemp.CreFile ? 1 : 0, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("UpdFile", otemp.UpdFile ? 1 : 0, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("DeleteFile", otemp.DelFile ? 1 : 0, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("DownLoadFile", otemp.DownLoadFile ? 1 : 0, r, false, null, Enum_FldValueState.normal, true, false, true);
            subTable.SetFldValue("ListSub", otemp.ListSub ? 1 : 0, r, false, null, Enum_FldValueState.normal, true, false, true);
        }
        /// <summary>
        /// Connects this set to the given database and connects AppRepo to "ESSystem".
        /// CheckNFSFolderPathCross depends on the second connection.
        /// </summary>
        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            base.Connect(st, otherDB, "");
            this.AppRepo.Connect(st, "ESSystem", "");
        }
        /// <summary>
        /// Returns the folders that match the filter. A null filter acts as an empty one, and each
        /// criterion that is zero, false or empty adds no condition. The result is null on error
        /// and an empty collection when no row matches.
        /// </summary>
        public cNFSFolders GetAll(CESType_FolderFilter filter)
        {
            try
            {
                if (filter == null)
                {
                    filter = new CESType_FolderFilter();
                }
                // Drops filters and rows left by an earlier call on the shared tables.
                this.ClearValuesAndFilter();
                if (!string.IsNullOrEmpty(filter.ServerName))
                {
                    this.MainTable.SetFilter("ServerName", filter.ServerName, "=", null, false);
                }
                if (filter.ServerId != 0)
                {
                    this.MainTable.SetFilter("ServerId", filter.ServerId, "=", null, false);
                }
                // NoUse restricts the result to folders with AppId 0. AppId is filtered again
                // below when filter.AppId is nonzero.
                if (filter.NoUse)
                {
                    this.MainTable.SetFilter("AppId", 0, "=", null, false);
                }
                // A condition is added only when IsHostDir is true; false does not exclude host
                // folders, so both kinds are returned.
                if (filter.IsHostDir)
                {
                    this.MainTable.SetFilter("IsHostDir", filter.IsHostDir, "=", null, false);
                }
                if (filter.AppId != 0)
                {
                    this.MainTable.SetFilter("AppId", filter.AppId, "=", null, false);
                }
                if (!string.IsNullOrEmpty(filter.ExceptNames))
                {
                    // ExceptNames is passed whole as the operand of a "not in" filter on
                    // FolderName.
                    this.MainTable.SetFilter("FolderName", filter.ExceptNames, "not in", null, false);
                }
                if (!this.MainTable.GetList(false, "", "", false, 0, false))
                {
                    base.SetErr(this.MainTable.ErrInfo);
                    return null;
                }
                cNFSFolders os = new cNFSFolders();
                // One cNFSFolder per returned row, in the order MainTable holds them.
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    cNFSFolder o = this.GetOne_fld_internal(i);
                    os.Add(o);
                }
                return os;
            }
            catch (Exception e)
            {
                base.SetErr("Error in NFSFolderRepo.GetAll:" + e.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }
        /// <summary>
        /// Finds one folder by any mix of id, server, path, name or the default flag. Arguments
        /// left at zero, empty or false add no filter, so a call with no arguments returns the
        /// first row of the unfiltered table. Null means either no match or an error, and callers
        /// tell them apart by ErrNumber, as GetAcl does.
        /// </summary>
        public cNFSFolder GetOne(int id = 0, int serverId = 0, string path = "", string folderName = "", bool dft = false)
        {
            try
            {
                this.ClearValuesAndFilter();
                if (id != 0)
                {
                    this.MainTable.SetFilter("FolderId", id, "=", null, false);
                }
                if (serverId != 0)
                {
                    this.MainTable.SetFilter("ServerId", serverId, "=", null, false);
                }
                if (!string.IsNullOrEmpty(path))
                {
                    this.MainTable.SetFilter("Path", path, "=", null, false);
                }
                if (!string.IsNullOrEmpty(folderName))
                {
                    this.MainTable.SetFilter("FolderName", folderName, "=", null, false);
                }
                if (dft)
                {
                    this.MainTable.SetFilter("DftAttSpace", 1, "=", null, false);
                }
                // The empty first argument requests no column list, unlike Delete, which asks only
                // for "ServerId".
                bool ret = this.MainTable.GetOne("", false);
                if (!ret)
                {
                    base.SetErr(this.MainTable.ErrInfo);
                    return null;
                }
                if (this.MainTable.RecordNum == 0)
                {
                    return null;
                }
                return this.GetOne_fld_internal(0);
            }
            catch (Exception e)
            {
                base.SetErr("Error in NFSFolderRepo.GetOne:" + e.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }
        /// <summary>
        /// Inserts or updates one folder inside a transaction. On insert, nfsFolder.FolderId and
        /// SvrFolderId receive the new id, which SetAcl relies on when it stamps permission rows
        /// right after calling Save.
        /// </summary>
        public bool Save(cNFSFolder nfsFolder)
        {
            bool blnT = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref blnT);
                // Before a folder is saved as the default attachment space, DftAttSpace is reset
                // to 0 on every row that has it, so after commit the flag stays only on this
                // folder.
                if (nfsFolder.DftAttSpace)
                {
                    this.MainTable.SetFilter("DftAttSpace", 1, "=", null, false);
                    this.MainTable.SetFldValue("DftAttSpace", 0, 0, false, null, Enum_FldValueState.normal, true, false, true);
                    bool ret = this.MainTable.UpdateByFilter("DftAttSpace", -1);
                    if (!ret)
                    {
                        base.SetErr(this.MainTable.ErrInfo);
                        return false;
                    }
                }
                // A folder counts as new when it has no stored id or was not loaded from the
                // database. Example: a cNFSFolder built by hand has ExistsInDB false and takes
                // this branch even if FolderId is set.
                if (nfsFolder.SvrFolderId == 0 || !nfsFolder.ExistsInDB)
                {
                    // A new id is drawn from the SysIdNFSFolderId sequence before the row is
                    // written; any FolderId the caller set is replaced.
                    nfsFolder.FolderId = DBHelper.GetSysId(this.st, CESEnum_SysId.SysIdNFSFolderId, 1, "");
                    nfsFolder.SvrFolderId = nfsFolder.FolderId;
                    this.SetValue_FldInMain(nfsFolder, 0);
                    bool ret = this.MainTable.Add2DB(-1, "", true, -1, false, true);
                    if (!ret)
                    {
                        base.SetErr(this.MainTable.ErrInfo);
                        return false;
                    }
                }
                else
                {
                    this.SetValue_FldInMain(nfsFolder, 0);
                    bool ret = this.MainTable.Update2DB(-1, "", "");
                    if (!ret)
                    {
                        base.SetErr(this.MainTable.ErrInfo);
                        return false;
                    }
                }
                // The returned value is the commit result. EndTrans in finally runs with blnT on
                // the early returns above as well as on exceptions.
                return this.CommitTrans(ref blnT);
            }
            catch (Exception e)
            {
                base.SetErr("Error in NFSFolderRepo.Save:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(blnT);
            }
        }
        /// <summary>
        /// Reports whether a folder has no linked file records. Id 0 is accepted at once. Any row
        /// in the linked-file view for the id sets error 42210 and returns false. Delete does not
        /// call this method, so callers that need the check run it first.
        /// </summary>
        public bool CanDelete(int id)
        {
            if (id == 0)
            {
                return true;
            }
            try
            {
                BOTable oTableTemp = this.SubTable("ES_v_CaseLink_CasePic_RcAdd");
                oTableTemp.SetFilter("NFSFolderId", id, "=", null, false);
                bool ret = oTableTemp.GetList(false, "", "", false, 0, false);
                if (!ret)
                {
                    base.SetErr(oTableTemp.ErrInfo);
                    return false;
                }
                if (oTableTemp.RecordNum > 0)
                {
                    base.SetErr(42210, new string[0]);
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                base.SetErr("Error in NFSFolderRepo.CanDelete:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }
        /// <summary>
        /// Deletes a folder and the folders whose HostDirId points to it, in one transaction. After
        /// commit it tries to remove the folder's server once no folder uses it.
        /// </summary>
        public bool Delete(int id)
        {
            bool blnT = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref blnT);
                this.MainTable.SetFilter("FolderId", id, "=", null, false);
                // Loads only ServerId for the row, because that value is needed after the row is
                // gone.
                bool ret = this.MainTable.GetOne("ServerId", false);
                if (!ret)
                {
                    base.SetErr(this.MainTable.ErrInfo);
                    return false;
                }
                int serverId = this.MainTable.GetFldValue<int>("ServerId", 0, false);
                ret = this.MainTable.Delete(true, 0, -1);
                if (!ret)
                {
                    base.SetErr(this.MainTable.ErrInfo);
                    return false;
                }
                // The first delete's filter must be cleared before deleting the child folders,
                // which are selected by HostDirId equal to the deleted id.
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("HostDirId", id, "=", null, false);
                ret = this.MainTable.Delete(true, 0, -1);
                if (!ret)
                {
                    base.SetErr(this.MainTable.ErrInfo);
                    return false;
                }
                ret = this.CommitTrans(ref blnT);
                // The server clean-up runs after the commit in its own transaction. Its failures
                // are recorded through SetErr but do not change the value returned here.
                this.DeleteNFSServerByLastFolder(serverId);
                return ret;
            }
            catch (Exception e)
            {
                base.SetErr("Error in NFSFolderRepo.Delete:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(blnT);
            }
        }
        /// <summary>
        /// Checks that a folder name, or with checkName false a ServerId and Path pair, is not
        /// already stored. A duplicate returns false and sets 42200 for names or 42209 for paths.
        /// Unlike the other queries, this method does not call ClearValuesAndFilter first.
        /// </summary>
        public bool CheckUnique(string name, int serverId, bool checkName = true)
        {
            if (checkName)
            {
                this.MainTable.SetFilter("FolderName", name, "=", null, false);
            }
            else
            {
                this.MainTable.SetFilter("Path", name, "=", null, false);
                this.MainTable.SetFilter("ServerId", serverId, "=", null, false);
            }
            // Only FolderId is requested; the check needs the row count, not the row contents.
            bool ret = this.MainTable.GetList(false, "FolderId", "", false, 0, false);
            if (!ret)
            {
                base.SetErr(this.MainTable.ErrInfo);
                return false;
            }
            if (this.MainTable.RecordNum > 0)
            {
                if (checkName)
                {
                    base.SetErr(42200, new string[0]);
                    return false;
                }
                base.SetErr(42209, new string[0]);
                return false;
            }
            return true;
        }
        /// <summary>
        /// Loads the folder found by server, path and name into nfsFolder and returns its
        /// permission list, which is also attached as nfsFolder.Acl. If the folder is missing or
        /// GetOne fails, the result is an empty list and nfsFolder is null. The result is null when
        /// a permission or department query fails.
        /// </summary>
        public cNFSFolderAcl GetAcl(string path, int serverId, string folderName, int userId, ref cNFSFolder nfsFolder)
        {
            this.ClearValuesAndFilter();
            cNFSFolderAcl o = new cNFSFolderAcl();
            BOTable oTableRole = this.SubTable("ES_Dept");
            // Any earlier error state is read right after this call; GetOne returns null both for
            // "not found" and for failure.
            nfsFolder = this.GetOne(0, serverId, path, folderName, false);
            if (((this.ErrNumber != 0) || (nfsFolder == null)))
            {
                return o;
            }
            nfsFolder.Acl = o;
            if (nfsFolder.FolderId != 0)
            {
                BOTable oTable;
                // With userId 0 the stored rows of every user and role for the folder come back.
                // With a userId, only that user's rows from the per-user view are read.
                if (userId == 0)
                {
                    oTable = this.SubTable("ES_NfsAuth");
                    oTable.SetFilter("FolderId", nfsFolder.FolderId, "=", null, false);
                }
                else
                {
                    oTable = this.SubTable("ES_v_NfsUserAuth_Max");
                    oTable.SetFilter("UserId", userId, "=", null, false);
                    oTable.SetFilter("FolderId", nfsFolder.FolderId, "=", null, false);
                }
                bool ret = oTable.GetList(false, "", "", false, 0, false);
                if (!ret)
                {
                    base.SetErr(oTable.ErrInfo);
                    return null;
                }
                if (oTable.RecordNum > 0)
                {
                    for (int i = 0; i < oTable.RecordNum; i++)
                    {
                        cNFSFolderAci aci = new cNFSFolderAci();
                        aci.AuthId = oTable.GetFldValue<int>("AuthId", i, false);
                        aci.FolderId = oTable.GetFldValue<int>("FolderId", i, false);
                        aci.AuthType = oTable.GetFldValue<int>("AuthType", i, false);
                        aci.UserId = oTable.GetFldValue<int>("UserId", i, false);
                        aci.UserName = oTable.GetFldValue<string>("UserName", i, false);
                        aci.RoleId = oTable.GetFldValue<int>("RoleId", i, false);
                        aci.RoleName = oTable.GetFldValue<string>("RoleName", i, false);
                        aci.DeptScope = oTable.GetFldValue<int>("DeptScope", i, false);
                        aci.DeptIds = oTable.GetFldValue<string>("DeptIds", i, false);
                        aci.CreDir = oTable.GetFldValue<int>("CreDir", i, false) != 0;
                        aci.CreFile = oTable.GetFldValue<int>("CreFile", i, false) != 0;
                        aci.DelDir = oTable.GetFldValue<int>("DelDir", i, false) != 0;
                        aci.DelFile = oTable.GetFldValue<int>("DeleteFile", i, false) != 0;
                        aci.DownLoadFile = oTable.GetFldValue<int>("DownloadFile", i, false) != 0;
                        aci.RenameDir = oTable.GetFldValue<int>("RenameDir", i, false) != 0;
                        aci.UpdFile = oTable.GetFldValue<int>("UpdFile", i, false) != 0;
                        aci.ListSub = oTable.GetFldValue<int>("ListSub", i, false) != 0;
                        // Entries scoped to departments get their names resolved. Example: DeptIds
                        // "3,7" filters ES_Dept to those two ids, and the names are joined through
                        // Pubfunc.f_appItemToList with "," as the separator argument.
                        if (aci.DeptScope != 0 && !string.IsNullOrEmpty(aci.DeptIds))
                        {
                            // The ES_Dept table is reused for each entry; SetFilterIn resets its
                            // DeptId filter to the current entry's list before the query.
                            oTableRole.SetFilterIn("DeptId", aci.DeptIds, false, ',');
                            ret = oTableRole.GetList(false, "DeptName", "", false, 0, false);
                            if (!ret)
                            {
                                base.SetErr(oTableRole.ErrInfo);
                                return null;
                            }
                            string roleNames = "";
                            for (int j = 0; j < oTableRole.RecordNum; j++)
                            {
                                Pubfunc.f_appItemToList(oTableRole.GetFldValue<string>("DeptName", j, false), ref roleNames, ",", false);
                            }
                            aci.DeptNames = roleNames;
                        }
                        o.Add(aci);
                    }
                }
            }
            return o;
        }
        /// <summary>
        /// Replaces a folder's permission rows in one transaction. A new folder is saved first to
        /// get its id. For an existing folder every ES_NfsAuth row with its FolderId is deleted,
        /// and then all entries in folder.Acl are inserted. An empty Acl leaves the folder with no
        /// permission rows.
        /// </summary>
        public bool SetAcl(cNFSFolder folder)
        {
            bool blnT = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref blnT);
                BOTable oTable = this.SubTable("ES_NfsAuth");
                if (folder.SvrFolderId == 0 || !folder.ExistsInDB)
                {
                    // Save opens its own BeginTrans and CommitTrans pair inside this transaction,
                    // and on success it fills folder.FolderId for the loop below.
                    if (!this.Save(folder))
                    {
                        return false;
                    }
                }
                else
                {
                    oTable.SetFilter("FolderId", folder.FolderId, "=", null, false);
                    bool ret = oTable.Delete(true, 0, -1);
                    if (!ret)
                    {
                        base.SetErr(oTable.ErrInfo);
                        return false;
                    }
                }
                for (int i = 0; i < folder.Acl.Count; i++)
                {
                    cNFSFolderAci aci = folder.Acl[i];
                    // Entries without an id get one from the SysIdNFSAuthId sequence. Entries read
                    // earlier through GetAcl keep their AuthId, which is free again because the
                    // old rows were deleted above.
                    if (aci.AuthId == 0)
                    {
                        aci.AuthId = DBHelper.GetSysId(this.st, CESEnum_SysId.SysIdNFSAuthId, 1, "");
                    }
                    // Every entry is stamped with the folder's id, so entries copied from another
                    // folder are moved to this one.
                    aci.FolderId = folder.FolderId;
                    this.SetValue_FldInSub(aci, i);
                }
                // A single Add2DB call writes the rows filled by the loop.
                bool ret1 = oTable.Add2DB(-1, "", false, -1, false, true);
                if (!ret1)
                {
                    base.SetErr(oTable.ErrInfo);
                    return false;
                }
                return this.CommitTrans(ref blnT);
            }
            catch (Exception e)
            {
                base.SetErr("Error in NFSFolderRepo.SetAcl:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(blnT);
            }
        }
        /// <summary>
        /// Merges one user's rights over folderName and every listed ancestor folder. Example with
        /// '\' as separator: rows for "docs" and "docs\img" both apply to "docs\img\a", and each
        /// flag is true if any matching row grants it; "docs2" does not match "docs". With no
        /// matching row every flag stays false. The result is null when the query fails.
        /// </summary>
        public cNFSAci GetUserFolderAci(int userId, string folderName)
        {
            Dictionary<string, cNFSAci> dicNFSFolderAci = new Dictionary<string, cNFSAci>();
            BOTable oTable = this.SubTable("ES_v_NfsUserAuth_Max_0");
            oTable.SetFilter("UserId", userId, "=", null, false);
            bool ret = oTable.GetList(false, "", "", false, 0, false);
            if (!ret)
            {
                base.SetErr(oTable.ErrInfo);
                return null;
            }
            // Rows are keyed by FolderName. Dictionary.Add throws ArgumentException on a second
            // row with the same name, and this method has no catch, so the exception reaches the
            // caller.
            for (int i = 0; i < oTable.RecordNum; i++)
            {
                cNFSAci aci = new cNFSAci();
                aci.CreDir = oTable.GetFldValue<int>("CreDir", i, false) != 0;
                aci.CreFile = oTable.GetFldValue<int>("CreFile", i, false) != 0;
                aci.DelDir = oTable.GetFldValue<int>("DelDir", i, false) != 0;
                aci.DelFile = oTable.GetFldValue<int>("DeleteFile", i, false) != 0;
                aci.DownLoadFile = oTable.GetFldValue<int>("DownloadFile", i, false) != 0;
                aci.RenameDir = oTable.GetFldValue<int>("RenameDir", i, false) != 0;
                aci.UpdFile = oTable.GetFldValue<int>("UpdFile", i, false) != 0;
                aci.ListSub = oTable.GetFldValue<int>("ListSub", i, false) != 0;
                string existingFolder = oTable.GetFldValue<string>("FolderName", i, false);
                dicNFSFolderAci.Add(existingFolder, aci);
            }
            cNFSAci o = new cNFSAci();
            foreach (string folder in dicNFSFolderAci.Keys)
            {
                // A folder applies when it equals the request or is a prefix ending at a
                // separator. The appended separator stops "docs" from matching "docs2". If
                // folderName is null and the names differ, StartsWith throws.
                if (folder == folderName || folderName.StartsWith(folder + Path.DirectorySeparatorChar))
                {
                    o.CreDir = o.CreDir || dicNFSFolderAci[folder].CreDir;
                    o.CreFile = o.CreFile || dicNFSFolderAci[folder].CreFile;
                    o.DelDir = o.DelDir || dicNFSFolderAci[folder].DelDir;
                    o.DelFile = o.DelFile || dicNFSFolderAci[folder].DelFile;
                    o.DownLoadFile = o.DownLoadFile || dicNFSFolderAci[folder].DownLoadFile;
                    o.RenameDir = o.RenameDir || dicNFSFolderAci[folder].RenameDir;
                    o.UpdFile = o.UpdFile || dicNFSFolderAci[folder].UpdFile;
                    o.ListSub = o.ListSub || dicNFSFolderAci[folder].ListSub;
                }
            }
            return o;
        }
        /// <summary>
        /// Serializes a user's folders with server, port, login and integer permission flags as an
        /// XML string, for example &lt;folders&gt;&lt;folder name=".." path=".." server=".."
        /// port=".." creDir="1" .../&gt;&lt;/folders&gt;. The result is "" when the user has no
        /// rows or a step fails.
        /// </summary>
        public string GetUserFolder(int userId)
        {
            XmlDocument oXmlDoc = new XmlDocument();
            try
            {
                BOTable oTable = this.SubTable("ES_v_NfsUserAuth_Max_0");
                oTable.SetFilter("UserId", userId, "=", null, false);
                bool ret = oTable.GetList(false, "", "", false, 0, false);
                if (!ret)
                {
                    base.SetErr(oTable.ErrInfo);
                    return "";
                }
                // The root element is never appended to oXmlDoc; the result is taken from the
                // element's own OuterXml.
                XmlElement oRoot = oXmlDoc.CreateElement("folders");
                XmlElement oFolder;
                for (int i = 0; i < oTable.RecordNum; i++)
                {
                    oFolder = oXmlDoc.CreateElement("folder");
                    oRoot.AppendChild(oFolder);
                    oFolder.SetAttribute("name", oTable.GetFldValue<string>("FolderName", i, false));
                    oFolder.SetAttribute("path", oTable.GetFldValue<string>("Path", i, false));
                    oFolder.SetAttribute("server", oTable.GetFldValue<string>("Ip", i, false));
                    oFolder.SetAttribute("port", oTable.GetFldValue<int>("Port", i, false).ToString());
                    oFolder.SetAttribute("winUser", oTable.GetFldValue<string>("WinUser", i, false));
                    oFolder.SetAttribute("winUserPwd", oTable.GetFldValue<string>("WinUserPwd", i, false));
                    // Flags are written as the integer strings read from the view, such as "1" or
                    // "0", not as true or false.
                    oFolder.SetAttribute("creDir", oTable.GetFldValue<int>("CreDir", i, false).ToString());
                    oFolder.SetAttribute("delDir", oTable.GetFldValue<int>("DelDir", i, false).ToString());
                    oFolder.SetAttribute("renameDir", oTable.GetFldValue<int>("RenameDir", i, false).ToString());
                    oFolder.SetAttribute("creFile", oTable.GetFldValue<int>("CreFile", i, false).ToString());
                    oFolder.SetAttribute("updFile", oTable.GetFldValue<int>("UpdFile", i, false).ToString());
                    oFolder.SetAttribute("deleteFile", oTable.GetFldValue<int>("DeleteFile", i, false).ToString());
                    oFolder.SetAttribute("downloadFile", oTable.GetFldValue<int>("DownloadFile", i, false).ToString());
                    oFolder.SetAttribute("listSub", oTable.GetFldValue<int>("ListSub", i, false).ToString());
                }
                if (oRoot.HasChildNodes)
                {
                    return oRoot.OuterXml;
                }
                return "";
            }
            catch (Exception e)
            {
                base.SetErr("Error in NFSFolderRepo.GetUserFolder:" + e.Message, CESEnum_ErrType.Customed, "");
                return "";
            }
        }
        /// <summary>
        /// Returns in folders a comma-separated list of the user's folder names selected by the
        /// Readable and Writeable columns. With both flags false it returns false and an empty list
        /// without querying.
        /// </summary>
        public bool NFS_listRemoteDir(int userId, bool readable, bool writeable, ref string folders)
        {
            try
            {
                folders = "";
                if (!readable && !writeable)
                {
                    return false;
                }
                this.ClearValuesAndFilter();
                bool ret;
                BOTable oTable = this.SubTable("ES_v_NfsUserAuth");
                oTable.SetFilter("UserId", userId, "=", null, false);
                // Readable alone asks for rows with Readable 1 and Writeable 0.
                if (readable)
                {
                    oTable.SetFilter("Readable", 1, "=", null, false);
                    oTable.SetFilter("Writeable", 0, "=", null, false);
                    ret = oTable.GetList(false, "", "", false, 0, false);
                    if (!ret)
                    {
                        base.SetErr(oTable.ErrInfo);
                        return false;
                    }
                }
                // Writeable asks for Readable 0 and Writeable 1. This query and the one below pass
                // true as the fourth GetList argument, where the first query passes false.
                if (writeable)
                {
                    oTable.SetFilter("Readable", 0, "=", null, false);
                    oTable.SetFilter("Writeable", 1, "=", null, false);
                    ret = oTable.GetList(false, "", "", true, 0, false);
                    if (!ret)
                    {
                        base.SetErr(oTable.ErrInfo);
                        return false;
                    }
                }
                // With both flags set, a third query asks for rows that have both columns set to
                // 1.
                if (readable)
                {
                    if (writeable)
                    {
                        oTable.SetFilter("Readable", 1, "=", null, false);
                        oTable.SetFilter("Writeable", 1, "=", null, false);
                        ret = oTable.GetList(false, "", "", true, 0, false);
                        if (!ret)
                        {
                            base.SetErr(oTable.ErrInfo);
                            return false;
                        }
                    }
                }
                folders = "";
                // The list is built from the rows the table holds after the last query that ran.
                for (int i = 0; i < oTable.RecordNum; i++)
                {
                    Pubfunc.f_appItemToList(oTable.GetFldValue<string>("FolderName", i, false), ref folders, ",", false);
                }
                return true;
            }
            catch (Exception e)
            {
                base.SetErr("Error in NFSFolderRepo.NFS_listRemoteDir:" + e.Message, CESEnum_ErrType.Customed, "");
                folders = "";
                return false;
            }
        }
        /// <summary>
        /// Walks remoteSpec from the deepest path upward and finds the nearest folder name the user
        /// holds with the rights that aclType needs. On a match, empty hostDir and path are set to
        /// that folder name and its Path. Callers must pass hostDir empty to receive them. The
        /// return is true whenever no step fails, whether or not a level matched.
        /// </summary>
        public bool CheckAcl(string remoteSpec, int userId, CESEnum_AclType aclType, ref string hostDir, ref string path)
        {
            string curFolder = "";
            string folder = "";
            bool ret;
            bool bCheck2 = false;
            int serverId = 0;
            string folderPath = "";
            // The path is normalized first: surrounding spaces are trimmed, doubled separators are
            // collapsed in one pass, so a run of three becomes two, and trailing separators are
            // removed.
            remoteSpec = remoteSpec.Trim();
            remoteSpec = remoteSpec.Replace(Path.DirectorySeparatorChar.ToString() + Path.DirectorySeparatorChar, Path.DirectorySeparatorChar+"");
            if (remoteSpec.EndsWith(Path.DirectorySeparatorChar + ""))
            {
                remoteSpec = remoteSpec.TrimEnd(Path.DirectorySeparatorChar);
            }
            try
            {
                BOTable oTable = this.SubTable("ES_v_NfsUserAuth");
                // Each aclType adds flag filters. Uploading a file needs create and update rights,
                // and uploading a folder also needs directory creation. Types not listed add no
                // flag filter.
                switch (aclType)
                {
                    case CESEnum_AclType.CreDir:
                        oTable.SetFilter("CreDir", 1, "=", null, false);
                        break;
                    case CESEnum_AclType.DownLoadFile:
                    case CESEnum_AclType.DownLoadFolder:
                        oTable.SetFilter("DownLoadFile", 1, "=", null, false);
                        break;
                    case CESEnum_AclType.UpLoadFile:
                        oTable.SetFilter("CreFile", 1, "=", null, false);
                        oTable.SetFilter("UpdFile", 1, "=", null, false);
                        break;
                    case CESEnum_AclType.UpLoadFolder:
                        oTable.SetFilter("CreDir", 1, "=", null, false);
                        oTable.SetFilter("CreFile", 1, "=", null, false);
                        oTable.SetFilter("UpdFile", 1, "=", null, false);
                        break;
                    default:
                        break;
                }
                oTable.SetFilter("UserId", userId, "=", null, false);
                string[] folders = remoteSpec.Split(Path.DirectorySeparatorChar);
                int j = folders.Length;
                // For a file download the last segment is the file name, so the walk starts at its
                // parent. Example: "A\B\f.txt" sets curFolder to "f.txt" and j to 2, and the first
                // folder tried is "A\B".
                if (aclType == CESEnum_AclType.DownLoadFile)
                {
                    curFolder = folders[folders.Length - 1];
                    j--;
                }
                folder = remoteSpec;
                // Each pass tries one shorter prefix. The first pass cuts the file name or tries
                // the full path, and later passes cut the segment stored in curFolder plus its
                // separator. Example for "A\B\C" with CreDir: first "A\B\C", then "A\B", then "A".
                for (int i = j - 1; i > -1; i--)
                {
                    if (!String.IsNullOrEmpty(curFolder))
                    {
                        folder = folder.Substring(0, (folder.Length - curFolder.Length) - 1);
                    }
                    oTable.SetFilter("FolderName", folder, "=", null, false);
                    ret = oTable.GetList(false, "Path,ServerId,FolderId", "", false, 0, false);
                    if (!ret)
                    {
                        base.SetErr(oTable.ErrInfo);
                        return false;
                    }
                    if (oTable.RecordNum == 0)
                    {
                        // For uploads, levels after the first checked one must also allow creating
                        // directories, so CreDir=1 is added once and stays for the rest of the
                        // walk.
                        if (!bCheck2 && (aclType == CESEnum_AclType.UpLoadFile))
                        {
                            bCheck2 = true;
                            oTable.SetFilter("CreDir", 1, "=", null, false);
                        }
                        curFolder = folders[i];
                        continue;
                    }
                    // Only the nearest matching level sets hostDir and path; later matches leave
                    // them unchanged.
                    if (String.IsNullOrEmpty(hostDir))
                    {
                        hostDir = folder;
                        path = oTable.GetFldValue<string>("Path", 0, false);
                    }
                    // The walk stops at the first matching row with a positive FolderId, and that
                    // row's server and path are kept for the permission lookup below.
                    if (oTable.GetFldValue<int>("FolderId", 0, false) > 0)
                    {
                        serverId = oTable.GetFldValue<int>("ServerId", 0, false);
                        folderPath = oTable.GetFldValue<string>("Path", 0, false);
                        break;
                    }
                    if (!bCheck2 && (aclType == CESEnum_AclType.UpLoadFile))
                    {
                        bCheck2 = true;
                        oTable.SetFilter("CreDir", 1, "=", null, false);
                    }
                    curFolder = folders[i];
                }
                if (serverId != 0)
                {
                    cNFSFolder nfsFolder = null;
                    // The permission list is loaded for its error state only. The returned list is
                    // not used, and a failure there turns the result into false.
                    this.GetAcl(folderPath, serverId, "", userId, ref nfsFolder);
                    if (ErrNumber != 0)
                    {
                        return false;
                    }
                    if (String.IsNullOrEmpty(hostDir))
                    {
                        hostDir = folder;
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                base.SetErr("Error in NFSFolderRepo.CheckAcl:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }
        /// <summary>
        /// Checks that the files recorded for folderId exist under newFolderPath on the given
        /// server before the folder is moved there. The server listing of each relative subfolder
        /// is gathered into one name set, and each recorded physical file name is then looked up in
        /// it. The return is false when a listing is empty or unreadable.
        /// </summary>
        public bool CheckSystemFiles(string newServerIp, int newServerPort, string winUser, string winUserPwd, string newFolderPath, int appId, int folderId)
        {
            try
            {
                XmlDocument oXmlDoc = new XmlDocument();
                XmlElement oRoot;
                int i, j;
                Dictionary<string, string> hashTable = new Dictionary<string, string>();
                // The shared NFSCmd instance is created lazily on first use.
                if (NFSCmd.g_oNFSCmd == null)
                {
                    NFSCmd.GetNFSCmd(this.st);
                }
                // With an application id, the connection state's database is switched to that
                // application's Db. The switch lasts for the rest of this instance's use, not just
                // this call.
                if (appId > 0)
                {
                    BOTable oTable = this.SubTable("ES_Application");
                    oTable.SetFilter("AppId", appId, "=", null, false);
                    bool ret1 = oTable.GetOne("Db", false);
                    if (!ret1)
                    {
                        base.SetErr(oTable.ErrInfo);
                        return false;
                    }
                    this.m_oConnState.db = oTable.GetFldValue<string>("Db", 0, false);
                }
                BOTable oTableFile = this.SubTable("ES_v_CaseLink_CasePic_RcAdd");
                oTableFile.SetFilter("NFSFolderId", folderId, "=", null, false);
                // Unlike the later query, this one passes true as its first argument and asks only
                // for RelaFolder, giving the subfolders to list on the server.
                bool ret2 = oTableFile.GetList(true, "RelaFolder", "", false, 0, false);
                if (!ret2)
                {
                    base.SetErr(oTableFile.ErrInfo);
                    return false;
                }
                // A folder with no linked files passes at once.
                if (oTableFile.RecordNum == 0)
                {
                    return true;
                }
                string folderName, existingFiles, fileName;
                for (i = 0; i < oTableFile.RecordNum; i++)
                {
                    existingFiles = "";
                    folderName = oTableFile.GetFldValue<string>("RelaFolder", i, false);
                    // Lists one subfolder on the target server. ListFile is expected to return XML
                    // whose root's children carry a "name" attribute. An empty answer, an XML
                    // parse error or a missing root ends the check with false and no SetErr.
                    existingFiles = NFSCmd.g_oNFSCmd.ListFile(newServerIp, newServerPort, winUser, winUserPwd, newFolderPath + Path.DirectorySeparatorChar + folderName);
                    if (string.IsNullOrEmpty(existingFiles))
                    {
                        return false;
                    }
                    try
                    {
                        oXmlDoc.LoadXml(existingFiles);
                    }
                    catch (Exception ex)
                    {
                        ex.Source = "";
                        return false;
                    }
                    oRoot = oXmlDoc.DocumentElement;
                    if (oRoot == null)
                    {
                        return false;
                    }
                    for (j = 0; j < oRoot.ChildNodes.Count; j++)
                    {
                        // Names from every listed subfolder share one set, so a file counts as
                        // present if any RelaFolder listing contains its name. The cast assumes
                        // each child node is an element.
                        fileName = ((XmlElement)oRoot.ChildNodes[j]).GetAttribute("name");
                        if (!hashTable.ContainsKey(fileName))
                        {
                            hashTable.Add(fileName, "");
                        }
                    }
                }
                // This call is named ClearValues, where the other methods call
                // ClearValuesAndFilter; the second query asks for PhyFileName and RelaFolder.
                oTableFile.ClearValues();
                ret2 = oTableFile.GetList(false, "PhyFileName,RelaFolder", "", false, 0, false);
                if (!ret2)
                {
                    base.SetErr(oTableFile.ErrInfo);
                    return false;
                }
                for (i = 0; i < oTableFile.RecordNum; i++)
                {
                    // Each missing file is passed to SetErr with code 42211 and its
                    // "RelaFolder\PhyFileName" path, and the loop goes on. The method still
                    // returns true, so callers see missing files through the error state.
                    if (!hashTable.ContainsKey(oTableFile.GetFldValue<string>("PhyFileName", i, false)))
                    {
                        base.SetErr(42211, "NFSFolder.CheckSysFiles", oTableFile.GetFldValue<string>("RelaFolder", i, false) + Path.DirectorySeparatorChar + oTableFile.GetFldValue<string>("PhyFileName", i, false));
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                base.SetErr("Error in NFSFolderRepo.CheckSystemFiles:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }
        /// <summary>
        /// Returns false when the new path overlaps any folder of any application on a shared IP,
        /// and true when nothing overlaps. Empty newIPs or newPath also return false. newIPs and
        /// stored Ip values may hold several comma-separated addresses.
        /// </summary>
        public bool CheckNFSFolderPathCross(string newIPs, string newPath, int folderId = 0, string ip = "", string path = "", int appId = 0)
        {
            try
            {
                this.ClearValuesAndFilter();
                if (string.IsNullOrEmpty(newIPs) || string.IsNullOrEmpty(newPath))
                {
                    return false;
                }
                // Needs the Connect overload above to have connected AppRepo. An application list
                // error goes to ThrowError.
                cESApplications apps = this.AppRepo.GetAll();
                if (this.AppRepo.ErrNumber != 0)
                {
                    this.ThrowError(this.AppRepo.ErrInfo);
                }
                string sDb = "";
                bool bRet = false;
                cNFSFolders oFolders = new cNFSFolders();
                // MainTable is reconnected to each application's database in turn and its folders
                // are collected. After the loop MainTable stays connected to the last
                // application's database.
                for (int i = 0; i < apps.Count; i++)
                {
                    this.MainTable.ClearValuesAndFilter();
                    sDb = apps[i].Db;
                    this.MainTable.Connect(this.st, sDb, "", "");
                    bRet = this.MainTable.GetList(false, "", "", false, 0, false);
                    if (!bRet)
                    {
                        this.ThrowError(this.MainTable.ErrInfo);
                    }
                    for (int j = 0; j < this.MainTable.RecordNum; j++)
                    {
                        cNFSFolder folder = new cNFSFolder();
                        folder.Ip = this.MainTable.GetFldValue<string>("Ip", j, false);
                        folder.Path = this.MainTable.GetFldValue<string>("Path", j, false);
                        folder.AppId = this.MainTable.GetFldValue<int>("AppId", j, false);
                        oFolders.Add(folder);
                    }
                }
                string newFolder = "";
                string existingFolder = "";
                string[] lstNewIP = newIPs.Split(',');
                for (int i = 0; i < oFolders.Count; i++)
                {
                    cNFSFolder folder = oFolders[i];
                    // When editing an existing folder (folderId nonzero), the row with the same
                    // ip, path and appId as before the edit is skipped, so a folder is not
                    // compared with itself.
                    if (folderId != 0 && folder.Ip == ip && folder.Path == path && folder.AppId == appId)
                    {
                        continue;
                    }
                    string[] lstExistingIp = folder.Ip.Split(',');
                    for (int j = 0; j < lstNewIP.Length; j++)
                    {
                        for (int k = 0; k < lstExistingIp.Length; k++)
                        {
                            // Paths are compared only when at least one address is shared.
                            // Addresses must match exactly, including spaces left by the split.
                            if (lstNewIP[j] == lstExistingIp[k])
                            {
                                // Both paths are lowercased and end with a separator, and overlap
                                // means either one occurs inside the other. Example: "D:\Data" and
                                // "d:\data\img" become "d:\data\" and "d:\data\img\", which
                                // overlap; "d:\data2\" does not contain "d:\data\".
                                newFolder = newPath.ToLower() + Path.DirectorySeparatorChar;
                                existingFolder = folder.Path.ToLower() + Path.DirectorySeparatorChar;

                                if (newFolder.IndexOf(existingFolder)>-1 || existingFolder.IndexOf(newFolder) > -1)
                                {
                                    return false;
                                }
                            }
                        }
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                base.SetErr("Error in NFSFolderRepo.CheckNFSFolderPathCross:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }
        /// <summary>
        /// Removes a server record once no folder refers to it, in its own transaction. Delete
        /// calls it after its own commit. Errors are recorded through SetErr and nothing is
        /// returned.
        /// </summary>
        private void DeleteNFSServerByLastFolder(int serverId)
        {
            this.ClearValuesAndFilter();
            bool blnT = false;
            try
            {
                this.BeginTrans(ref blnT);
                this.MainTable.SetFilter("ServerId", serverId, "=", null, false);
                bool ret = this.MainTable.GetList(false, "FolderId", "", false, 0, false);
                if (!ret)
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }
                // Returning here, when at least one folder still uses the server, leaves the
                // transaction uncommitted for EndTrans in finally to close.
                if (this.MainTable.RecordNum > 0)
                {
                    return;
                }
                BOTable oTable = this.SubTable("ES_NFSServer");
                oTable.SetFilter("ServerId", serverId, "=", null, false);
                ret = oTable.GetOne("ServerId", false);
                if (!ret)
                {
                    this.ThrowError(oTable.ErrInfo);
                }
                ret = oTable.Delete(true, 0, -1);
                if (!ret)
                {
                    this.ThrowError(oTable.ErrInfo);
                }
                this.CommitTrans(ref blnT);
            }
            catch (Exception ex)
            {
                base.SetErr("Error in NFSFolderRepo.DeleteNFSServerByLastFolder:" + ex.Message, CESEnum_ErrType.Customed, "");
            }
            finally
            {
                this.EndTrans(blnT);
            }
        }
        /// <summary>
        /// Rewrites Path for every folder with UseFor 1 as folderPath, then the server name, then
        /// the last segment of the old path. Example with '\': folderPath "E:\nfs", ServerName
        /// "srv1" and Path "D:\old\sys" give "E:\nfs\srv1\sys". A Path with no separator makes
        /// Substring(-1) throw, and the catch turns that into false.
        /// </summary>
        public bool UpdateSysNFSFolderPath(string folderPath)
        {
            bool blnT = false;
            try
            {
                this.BeginTrans(ref blnT);
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("UseFor", 1, "=", null, false);
                // Only the columns the rewrite needs are loaded: FolderId, ServerName and Path.
                bool ret = this.MainTable.GetList(false, "FolderId,ServerName,Path", "", false, 0, false);
                if (!ret)
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    string folder = this.MainTable.GetFldValue<string>("Path", i, false);
                    // Substring from LastIndexOf keeps the separator in front of the last segment,
                    // so no separator is added between the server name and that segment.
                    folder = folderPath + Path.DirectorySeparatorChar + this.MainTable.GetFldValue<string>("ServerName", i, false) + folder.Substring(folder.LastIndexOf(Path.DirectorySeparatorChar));
                    this.MainTable.SetFldValue("Path", folder, i, false, null, Enum_FldValueState.normal, true, false, true);
                }
                // All loaded rows are written back in one Update2DB call, which names FolderId and
                // Path as its column arguments.
                ret = this.MainTable.Update2DB(-1, "FolderId", "Path");
                if (!ret)
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }
                return this.CommitTrans(ref blnT);
            }
            catch (Exception ex)
            {
                base.SetErr("Error in NFSFolderRepo.UpdateRootPath:" + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(blnT);
            }
        }
    }
}
