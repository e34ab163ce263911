/*
 * Maps NFS server records between the ES_NFSServer table and cNFSServer objects through the BOSet
 * base, and answers related questions about folders, applications and case-picture links. Init_
 * registers the main table, three sub tables and the folder foreign key once, at construction.
 * Each public method then resets values and filters, sets filters or field values on MainTable or
 * a sub table, and runs one read or write. Reads go through _mapToNFSServer and writes through
 * _setValue, which both use the column names declared in Init_. Failures are recorded with SetErr
 * and returned as null or false instead of being thrown.
 */
using System;
using System.Collections.Generic;

using Newtonsoft.Json;
using System.DirectoryServices.Protocols;
using System.DirectoryServices;
using CLDBCommon;

public class NFSServerRepo : BOSet
{
    /// <summary>
    /// The schema must be registered before any query, because every method finds fields and sub
    /// tables by the names Init_ adds.
    /// </summary>
    public NFSServerRepo()
    {
        Init_();
    }

    /// <summary>
    /// Only the connection state and otherDB are passed on; the base call receives an empty string
    /// for the local key argument.
    /// </summary>
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, "");
    }

    #region init

    protected override void Init_()
    {
        #region esdb

        SetMainTable("ES_NFSServer", "", "", "", "", "");
        AddFldInMain("ServerId", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInMain("ServerName", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("Ip", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        AddFldInMain("Port", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInMain("ServerDesc", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        AddFldInMain("CreTime", CLDBCommon.ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("WinUser", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("WinUserPwd", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        // ServerName becomes the alternate key here, which is the key CheckUnique tests.
        MainTable.AddAk("ServerName");
        #endregion

        #region NFSFolder

        // CanDelete reads FolderId, AppId and UseFor from this table.
        AddSubTable("ES_NFSFolder", "", "", "");
        AddFldInSub("ES_NFSFolder", "FolderId", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_NFSFolder", "AppId", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_NFSFolder", "IsHostDir", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_NFSFolder", "ServerId", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_NFSFolder", "FolderName", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInSub("ES_NFSFolder", "FolderDesc", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        AddFldInSub("ES_NFSFolder", "Path", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 420);
        AddFldInSub("ES_NFSFolder", "UseFor", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_NFSFolder", "DftAttSpace", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_NFSFolder", "HostDirId", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_NFSFolder", "UpdTime", CLDBCommon.ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        // Folder rows are tied to the main row by ServerId, with cascade as the first of the two
        // delete actions.
        AddFk("ES_NFSFolder", "ServerId", "ServerId", Enum_DelAction.cascade, Enum_DelAction.none);
        #endregion

        #region ES_Application

        // This repository only reads applications, in CanDelete and GetAllAppsServers, and treats
        // the Db column as the name of a database to use.
        AddSubTable("ES_Application", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "ESSystem");
        AddFldInSub("ES_Application", "AppId", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_Application", "AppName", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        AddFldInSub("ES_Application", "Alias", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256);
        AddFldInSub("ES_Application", "Db", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256);
        AddFldInSub("ES_Application", "DbPath", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256);
        AddFldInSub("ES_Application", "CreTime", CLDBCommon.ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInSub("ES_Application", "NFSEnable", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Application", "NFSMenuEnable", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Application", "saveFileInNFS", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Application", "multiPwd", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Application", "maxUn", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");

        #endregion

        #region ES_v_CaseLink_CasePic_RcAdd

        // This table is read only by CanDelete, which looks up rows carrying a given NfsFolderId.
        AddSubTable("ES_v_CaseLink_CasePic_RcAdd", "", "", "");
        AddFldInSub("ES_v_CaseLink_CasePic_RcAdd", "RcId", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
        AddFldInSub("ES_v_CaseLink_CasePic_RcAdd", "NfsFolderId", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        #endregion


    }

    #endregion

    /// <summary>
    /// Builds a cNFSServer from row i of MainTable after a read, with i defaulting to 0 for
    /// single-row reads. Copying ServerId into OriginalServerId and setting ExistsInDB makes a
    /// later Save take the update branch.
    /// </summary>
    private cNFSServer _mapToNFSServer(int i=0)
    {
        cNFSServer nfsServer = new cNFSServer();
        nfsServer.ExistsInDB = true;
        nfsServer.ServerId = MainTable.GetFldValue<int>("ServerId", i);
        nfsServer.OriginalServerId = nfsServer.ServerId;

        nfsServer.ServerName = MainTable.GetFldValue<string>("ServerName", i);
        nfsServer.Ip = MainTable.GetFldValue<string>("Ip", i);
        nfsServer.Port = MainTable.GetFldValue<int>("Port", i);
        nfsServer.ServerDesc = MainTable.GetFldValue<string>("ServerDesc", i);
        nfsServer.CreTime = MainTable.GetFldValue<DateTime>("CreTime", i);
        nfsServer.WinUser = MainTable.GetFldValue<string>("WinUser", i);
        nfsServer.WinUserPwd = MainTable.GetFldValue<string>("WinUserPwd", i);
        return nfsServer;
    }

    /// <summary>
    /// Writes an object into row i of MainTable. ServerId and ServerName are passed with both their
    /// current and original values, while the other columns get only the current value.
    /// </summary>
    private void _setValue(cNFSServer nfsServer,int i = 0)
    {
        MainTable.SetFldValue("ServerId", nfsServer.ServerId, nfsServer.OriginalServerId, i);
        MainTable.SetFldValue("ServerName", nfsServer.ServerName, nfsServer.OriginalServerName, i);
        MainTable.SetFldValue("Ip", nfsServer.Ip, i);
        MainTable.SetFldValue("Port", nfsServer.Port, i);
        MainTable.SetFldValue("ServerDesc", nfsServer.ServerDesc, i);

        // A stored server (OriginalServerId not 0) keeps the CreTime it carries. A new one is
        // stamped with the second value that GetSysDate returns through m_oDba.
        if (nfsServer.OriginalServerId != 0)       
            MainTable.SetFldValue("CreTime", nfsServer.CreTime, i);        
        else
        {
            DateTime dt = DateTime.MinValue;
            DateTime dt2 = DateTime.MinValue;
            DBHelper.GetSysDate(m_oDba, ref dt, ref dt2);
            MainTable.SetFldValue("CreTime", dt2, i);
        }

        MainTable.SetFldValue("WinUser", nfsServer.WinUser, i);
        MainTable.SetFldValue("WinUserPwd", nfsServer.WinUserPwd, i);
    }
    /// <summary>
    /// 获取一个服务信息
    /// </summary>
    /// <param name="serverId"></param>
    /// <returns></returns>
    public cNFSServer GetOne(int serverId)
    {

        // bro is the rollback flag shared by BeginTrans, CommitTrans and EndTrans. Because
        // EndTrans sits in finally, it runs on every exit, including the early null returns.
        bool bro = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref bro);
            MainTable.SetFilter("ServerId", serverId);
            bool ok = MainTable.GetOne();
            if (!ok)
            {
                SetErr(MainTable.ErrInfo);
                return null;
            }

            // A failed commit also yields null. In that case the row already read is not mapped.
            if (!CommitTrans(ref bro))
            {
                return null;
            }
            return _mapToNFSServer();
        }
        catch (Exception e)
        {
            SetErr("Error in NFSServerRepo.GetOne:" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
        finally
        {
            EndTrans(bro);
        }
    }

    /// <summary>
    /// Looks a server up by name without opening a transaction. It separates a failed read (null,
    /// error set) from no match (an empty cNFSServer whose ServerId is 0).
    /// </summary>
    public cNFSServer GetOne(string serverName)
    {

        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("ServerName", serverName);
            bool ok = MainTable.GetOne();
            if (!ok)
            {
                SetErr(MainTable.ErrInfo);
                return null;
            }

            // For example, a name with no stored row returns an object with ServerId 0 and
            // OriginalServerId 0, which Save would treat as new.
            if (MainTable.RecordNum <= 0)
                return new cNFSServer();

            return _mapToNFSServer();
        }
        catch (Exception e)
        {
            SetErr("Error in NFSServerRepo.GetOne:" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// 保存
    /// </summary>
    /// <param name="server"></param>
    /// <returns></returns>
    public bool Save(cNFSServer server)
    {
        // Chooses update or insert from the object's state: an object loaded from the database, or
        // any object with a nonzero OriginalServerId, is updated; anything else is inserted.
        bool bro = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref bro);
            if (server.ExistsInDB || server.OriginalServerId != 0)
            {
                _setValue(server);
                if (!MainTable.Update2DB())
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
            }
            else 
            {                
                // The new id is drawn from the SysIdNFSServerId counter, reserving one value, and
                // written back into server.ServerId so the caller sees the key. OriginalServerId
                // stays 0, so _setValue stamps CreTime; for example, a fresh object with both ids
                // 0 ends up here.
                int nfsServerId = DBHelper.GetSysId(st, CESEnum_SysId.SysIdNFSServerId, 1);
                server.ServerId = nfsServerId;
                _setValue(server);
                if (!MainTable.Add2DB())
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
            }
            // A failed write returns false before reaching CommitTrans. EndTrans in finally then
            // closes the transaction with bro as BeginTrans left it.
            return CommitTrans(ref bro);
        }
        catch (Exception e1)
        {
            SetErr(e1);
            return false;
        }
        finally
        {
            EndTrans(bro);
        }

    }

    /// <summary>
    /// Returns true when no folder of the server (other than those with UseFor 0) belongs to an
    /// application that has a Db and is also referenced in ES_v_CaseLink_CasePic_RcAdd. Otherwise
    /// it stops at the first referenced folder, setting error 42210.
    /// </summary>
    public bool CanDelete(int serverId)
    {
        try
        {
            ClearValuesAndFilter();
            BOTable subFolder = SubTable("ES_NFSFolder");
            subFolder.SetFilter("ServerId", serverId);
            // Folders with UseFor 0 are excluded, so they never block deletion; only FolderId and
            // AppId are fetched.
            subFolder.SetFilter("UseFor", 0, "<>");
            bool ok = subFolder.GetList(true, "FolderId,AppId");
            if (!ok)
            {
                SetErr(subFolder.ErrInfo);
                return false;
            }

            // No remaining folder means nothing can reference the server, so the application and
            // view lookups are skipped.
            if (subFolder.RecordNum == 0)
            {
                return true;
            }

            BOTable subApp = SubTable("ES_Application");
            BOTable subVCaseLinkCasePic = SubTable("ES_v_CaseLink_CasePic_RcAdd");
            // Each pass filters the application by the current folder's AppId and the view by its
            // FolderId. Any failed read ends the check with false.
            for (int i = 0; i < subFolder.RecordNum; i++)
            {
                subApp.SetFilter("AppId", subFolder.GetFldValue<int>("AppId", i));
                ok = subApp.GetOne("Db");
                if (!ok)
                {
                    SetErr(subApp.ErrInfo);
                    return false;
                }
                //只有选择了数据库的服务器才校验
                if (!string.IsNullOrEmpty(subApp.GetFldValue<string>("Db", 0)))
                {
                    subVCaseLinkCasePic.SetFilter("NfsFolderId", subFolder.GetFldValue<int>("FolderId", i));
                    ok = subVCaseLinkCasePic.GetOne("NfsFolderId");
                    if (!ok)
                    {
                        SetErr(subVCaseLinkCasePic.ErrInfo);
                        return false;
                    }
                    // For example, a folder with FolderId 7 and a view row with NfsFolderId 7 ends
                    // the loop here.
                    if (subVCaseLinkCasePic.RecordNum > 0)
                    {
                        SetErr(42210);
                        return false;
                    }
                }
            }
            
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in NFSServerRepo.CanDelete:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// Puts the id into MainTable's ServerId field and calls the base Delete(false). This method
    /// does not call CanDelete itself.
    /// </summary>
    public bool Delete(int id)
    {
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFldValue("ServerId", id);
            return Delete(false);
        }
        catch (Exception e)
        {
            SetErr("Error in NFSServerRepo.Delete:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// Checks ServerName against stored rows through the alternate key set in Init_, passing the
    /// original name alongside the new one. On a clash, the table's error is copied before false is
    /// returned.
    /// </summary>
    public bool CheckUnique(cNFSServer server)
    {
        try
        {
            MainTable.SetFldValue("ServerName", server.ServerName, server.OriginalServerName);
            bool ok = MainTable.CheckUnique();
            if (!ok)
            {
                SetErr(MainTable.ErrInfo);                
            }
            return ok;
        }
        catch (Exception e)
        {
            SetErr("Error in NFSServerRepo.CheckUnique:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }
    /// <summary>
    /// 获取所有可连接到服务的应用
    /// </summary>
    /// <returns></returns>
    public cNFSServers GetAllAppsServers()
    {
        // The current database name is saved because the loop points the connection at each
        // application's Db; finally restores it on every exit.
        string sDb = m_oConnState.db;
        try
        {
            Dictionary<string, string> dict = new Dictionary<string, string>();
            cNFSServers servers = new cNFSServers();
            BOTable subApp = SubTable("ES_Application");
            bool ok = subApp.GetList();
            if (!ok)
            {
                SetErr(subApp.ErrInfo);
                return null;
            }
            // For each application, lists every server in that application's database and keeps
            // the first server seen for each ServerName; the dictionary serves only as a set of
            // names. For example, if two databases each hold a server named A, only the one from
            // the earlier application is returned.
            for (int i = 0; i < subApp.RecordNum; i++)
            {
                m_oConnState.db = subApp.GetFldValue<string>("Db", i);
                MainTable.Connect(m_oConnState);
                ok = MainTable.GetList();
                // A failed read in any single database discards the whole result and returns null.
                if (!ok)
                {
                    SetErr(MainTable.ErrInfo);
                    return null;
                }
                for (int j = 0; j < MainTable.RecordNum; j++)
                {
                    cNFSServer server = _mapToNFSServer(j);

                    if (!dict.ContainsKey(server.ServerName))
                    {
                        dict.Add(server.ServerName, server.ServerName);
                        servers.Add(server);
                    }
                }
            }
            return servers;
        }
        catch (Exception e)
        {
            SetErr("Error in NFSServerRepo.GetAllAppsServers:" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
        finally
        {
            m_oConnState.db = sDb;
        }
    }

    /// <summary>
    /// Lists every server on the current connection in row order. It returns null on a failed read
    /// and an empty list when there are no rows.
    /// </summary>
    public cNFSServers GetAll()
    {

        try
        {
            bool ok = MainTable.GetList();
            if (!ok)
            {
                SetErr(MainTable.ErrInfo);
                return null;
            }
            cNFSServers servers = new cNFSServers();
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                servers.Add(_mapToNFSServer(i));
            }
            return servers;
        }
        catch (Exception e)
        {
            SetErr("Error in NFSServerRepo.GetAll:" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }

    }
    /// <summary>
    /// 更新网络服务器 主机服务器信息
    /// </summary>
    /// <param name="ip"></param>
    /// <param name="port"></param>
    /// <param name="winUser"></param>
    /// <param name="winUserPwd"></param>
    /// <returns></returns>
    public bool UpdateHostInfo(string ip, string port, string winUser,string winUserPwd)
    {
        // Applies one IP, port and Windows account to every server row in a single transaction.
        // Only ServerId is loaded, the four values are set on each row, and Update2DB writes just
        // those columns keyed by ServerId.
        bool bRollBack = false;

        try
        {
            BeginTrans(ref bRollBack);
            ClearValuesAndFilter();
            bool ok = MainTable.GetList(false, "ServerId");
            if (!ok)
            {
                // ThrowError sends control to the catch, which records a prefixed message and
                // returns false; EndTrans still runs in finally.
                ThrowError(MainTable.ErrInfo);
            }

            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                MainTable.SetFldValue("Ip", ip, i);
                MainTable.SetFldValue("Port", port, i);
                MainTable.SetFldValue("WinUser", winUser, i);
                MainTable.SetFldValue("WinUserPwd", winUserPwd, i);
            }
            ok = MainTable.Update2DB(-1, "ServerId", "Ip,Port,WinUser,WinUserPwd");
            if (!ok)
            {
                ThrowError(MainTable.ErrInfo);
            }

            return CommitTrans(ref bRollBack);
        }
        catch (Exception e)
        {
            SetErr("Error in NFSServerRepo.UpdateHostInfo:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bRollBack);
        }
    }

    /// <summary>
    /// 更新网络服务器 主机服务器密码
    /// </summary>
    /// <param name="winUserPwd"></param>
    /// <returns></returns>
    public bool UpdatePwd(string winUserPwd)
    {
        // Follows the same steps as UpdateHostInfo but changes only WinUserPwd on every row,
        // storing the value exactly as passed.
        bool bRollBack = false;

        try
        {
            BeginTrans(ref bRollBack);
            ClearValuesAndFilter();
            bool ok = MainTable.GetList(false, "ServerId");
            if (!ok)
            {
                ThrowError(MainTable.ErrInfo);
            }

            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                MainTable.SetFldValue("WinUserPwd", winUserPwd, i);
            }
            ok = MainTable.Update2DB(-1, "ServerId", "WinUserPwd");
            if (!ok)
            {
                ThrowError(MainTable.ErrInfo);
            }

            return CommitTrans(ref bRollBack);
        }
        catch (Exception e)
        {
            SetErr("Error in NFSServerRepo.UpdatePwd:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bRollBack);
        }
    }
}
