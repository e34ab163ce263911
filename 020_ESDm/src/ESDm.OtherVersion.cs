/*
 * Holds one document repository record: its id, name, server login, physical path, creator,
 * history and file-handling settings and size totals, plus the ESDms list type. AcceptChanges
 * copies RepositoryId and Name into their _0 fields and marks the record as stored. The
 * constructor starts those _0 fields at an empty name and id 0.
 */
using CESSecurity;
using ESCore3.Public;
using System;

public class ESDm:ESDmBase
{
    public int RepositoryId;
    public int RepositoryId_0;
    public int FolderId;
    public string Name;
    public string Name_0;
    public string Server;
    public int Port;
    public string WinUser;
    public string WinUserPwd;
    public string Phypath;
    public string RepositoryDesc;
    public int CreatorId;
    public string CreatorName;
    public DateTime CreateTime;

    public int HistoryPart;
    public int HistoryRecords;
    public bool ClearTempFile;
    public bool SetFileReadonly;
        
    public long TotalSize;
    public int FileNum;
    public string FileSize;

    internal override void AcceptChanges()
    {
        RepositoryId_0 = RepositoryId;
        Name_0 = Name;

        this.ExistsInDB = true;
    }

    public ESDm()
    {
        Name_0 = "";
        RepositoryId_0 = 0;
    }

    /// <summary>
    /// Returns an empty string when no password is stored; otherwise passes the stored text to
    /// DBHelper.DecryptSM4 with a fixed key string.
    /// </summary>
    public string WinUserPwdDecrypted
    {
        get
        {
            if (string.IsNullOrEmpty(WinUserPwd))
            {
                return "";
            }
            return DBHelper.DecryptSM4(WinUserPwd, "<SM4_KEY_PLACEHOLDER>");
        }
    }

}

public class ESDms : ESCore3.BOList<ESDm>
{
    public ESDms()
    {
    }
}
