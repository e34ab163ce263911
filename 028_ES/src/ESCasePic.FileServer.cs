using System;
using System.IO;
using CLDBCommon;

/// <summary>
/// Moving a case's pictures or links between the database and the file server (NFS). A row kept
/// on the file server has SaveInto 1 and its file at the folder NfsFolderId, under
/// RelaFolder\PhyFileName, as ESFormFileRepo reads it back.
/// </summary>
public partial class ESCasePic
{
    /// <summary>
    /// Moves the files of case rcId's pictures (isPic) or links that stand in the database to the
    /// default attachment folder of the file server, and empties their blobs.
    /// </summary>
    public bool MoveFilesToFileServer(string rtId, string rcId, bool isPic)
    {
        ClearErr();
        try
        {
            NFSFolderRepo folderRepo = new NFSFolderRepo();
            folderRepo.Connect(this.m_oConnState);
            cNFSFolder folder = folderRepo.GetOne(0, 0, "", "", true);
            if (folder == null) ThrowError("No default attachment folder on the file server. " + folderRepo.ErrInfo.ErrDescription);

            CESEnum_PicOrLink type = isPic ? CESEnum_PicOrLink.ePic : CESEnum_PicOrLink.eLink;
            string blob = isPic ? "Pic" : "FileData";
            cESParams ps = new cESParams();
            ps.SetText(0, "RcId", rcId);
            IESRecordset rs = m_oDba.ExecQuery("select No,Type," + blob + " from " + table(type) + " where RcId=? and coalesce(SaveInto,0)=0", ps);
            if (rs == null) ThrowError(m_oDba.errDescription);
            string dir = DBHelper.GetKKWkDir(this.m_oConnState, "");
            Directory.CreateDirectory(dir);
            string relaFolder = rtId + Path.DirectorySeparatorChar + rcId;
            NFSCmd.GetNFSCmd(this.m_oConnState);
            using (rs)
            {
                while (!rs.eof)
                {
                    string no = rs.get_fieldsText("No");
                    string phyFileName = no + "." + rs.get_fieldsText("Type");
                    string localFile = Path.Combine(dir, phyFileName);
                    bool isNull = false;
                    if (rs.ReadBlobToFile(blob, localFile, ref isNull) && !isNull)
                    {
                        int index = 0;
                        string remoteFile = folder.Path + Path.DirectorySeparatorChar + relaFolder + Path.DirectorySeparatorChar + phyFileName;
                        if (!NFSCmd.g_oNFSCmd.Upload(folder.Ip, folder.Port, folder.WinUser, folder.WinUserPwd, localFile, remoteFile, false, ref index))
                            ThrowError(NFSCmd.g_oNFSCmd.ErrDesc);
                        cESParams v = new cESParams();
                        v.SetInt(0, "NfsFolderId", folder.FolderId);
                        v.SetText(1, "RelaFolder", relaFolder);
                        v.SetText(2, "PhyFileName", phyFileName);
                        v.SetText(3, "No", no);
                        string sql = "update " + table(type) + " set SaveInto=1,NfsFolderId=?,RelaFolder=?,PhyFileName=?," + blob + "=null where No=?";
                        if (!m_oDba.ExecSql(ref sql, v)) ThrowError(m_oDba.errDescription);
                    }
                    rs.MoveNext();
                }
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
    /// Takes the files of case rcId's pictures (isPic) or links that stand on the file server back
    /// into the database.
    /// </summary>
    public bool TakeFilesFromFileServer(string rtId, string rcId, bool isPic)
    {
        ClearErr();
        try
        {
            CESEnum_PicOrLink type = isPic ? CESEnum_PicOrLink.ePic : CESEnum_PicOrLink.eLink;
            cESParams ps = new cESParams();
            ps.SetText(0, "RcId", rcId);
            IESRecordset rs = m_oDba.ExecQuery("select p.No,p.RelaFolder,p.PhyFileName,f.Path,s.Ip,s.Port,s.WinUser,s.WinUserPwd from " + table(type)
                + " p join ES_NFSFolder f on f.FolderId=p.NfsFolderId join ES_NFSServer s on s.ServerId=f.ServerId where p.RcId=? and p.SaveInto=1", ps);
            if (rs == null) ThrowError(m_oDba.errDescription);
            string dir = DBHelper.GetKKWkDir(this.m_oConnState, "");
            Directory.CreateDirectory(dir);
            NFSCmd.GetNFSCmd(this.m_oConnState);
            using (rs)
            {
                while (!rs.eof)
                {
                    string phyFileName = rs.get_fieldsText("PhyFileName");
                    string remoteFile = rs.get_fieldsText("Path") + Path.DirectorySeparatorChar + rs.get_fieldsText("RelaFolder") + Path.DirectorySeparatorChar + phyFileName;
                    int index = 0;
                    if (!NFSCmd.g_oNFSCmd.Download(rs.get_fieldsText("Ip"), rs.get_fieldsInt("Port"), rs.get_fieldsText("WinUser"), rs.get_fieldsText("WinUserPwd"), remoteFile, dir, phyFileName, false, ref index))
                        ThrowError(NFSCmd.g_oNFSCmd.ErrDesc);
                    cESParams v = new cESParams();
                    v.SetBlob(0, isPic ? "Pic" : "FileData", Path.Combine(dir, phyFileName));
                    v.SetText(1, "No", rs.get_fieldsText("No"));
                    string sql = "update " + table(type) + " set " + (isPic ? "Pic" : "FileData") + "=?,SaveInto=0,NfsFolderId=0,RelaFolder=null,PhyFileName=null where No=?";
                    if (!m_oDba.ExecSql(ref sql, v)) ThrowError(m_oDba.errDescription);
                    rs.MoveNext();
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }
}
