/*
 * Reads a stored form file, linked file or picture for a record keyed by RcId and writes it to a
 * local working directory. Init_ declares the schema: a main table for the record plus two
 * one-to-many sub views, ES_v_CaseLink and ES_v_CasePic, each with content and storage-location
 * columns. Connect must run before the Get methods, since it connects the base set and sets
 * tempFilesDir, which GetLinkFile and GetPicFile write into. Each Get method swaps the
 * connection's database name for the call, filters by RcId (and No for the sub views), then
 * branches on SaveInto. A value of 0 reads a blob column to disk; any other value downloads from a
 * remote folder through the shared NFSCmd.g_oNFSCmd, which NfsCmd_Init creates once per server,
 * port and session.
 */
using System;
using CLDBCommon;
using System.Data.SqlClient;
using System.IO;

/// <summary>
/// GetBO_ and SetBO_ are empty, so this set only reads files through its own methods.
/// </summary>
public class ESFormFileRepo :BOSet
{

    /// <summary>
    /// Empty until Connect runs. Directory.Exists on an empty string returns false and
    /// Directory.CreateDirectory then throws ArgumentException, so GetLinkFile and GetPicFile
    /// called before Connect end in their catch and return false.
    /// </summary>
    string tempFilesDir = "";

    /// <summary>
    /// Init_ runs in the constructor so every table and field is declared before Connect or any Get
    /// method.
    /// </summary>
    public ESFormFileRepo() { Init_(); }



    protected override void Init_()
    {
        // Names the stored table and the view it is read through.
        SetMainTable("ES_RcAdd", "ES_v_RcAdd", "", "", "", "");
        AddFldInMain("RcId", ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // Holds the content when SaveInto is 0; GetFormFile reads it under the name "xlsFile".
        AddFldInMain("XlsFile", ESDataTypes.Blob, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("FileType", ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // Storage switch read by GetFormFile: 0 means XlsFile holds the content, any other value
        // sends it to the remote download.
        AddFldInMain("SaveInto", ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("NfsFolderId", ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("NfsFolder", ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("RelaFolder", ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("PhyFileName", ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        //extend field
        AddFldInMain("FolderPath", ESDataTypes.Text, "", "", 420, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        // Unlike the fields above, these have empty display names and true as the eighth argument.
        // GetFormFile joins FolderPath, RelaFolder and PhyFileName into the remote path and passes
        // Ip, Port, WinUser and WinUserPwd to the download.
        AddFldInMain("Ip", ESDataTypes.Text, "", "", 100, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Port", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("WinUser", ESDataTypes.Text, "", "", 50, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("WinUserPwd", ESDataTypes.Text, "", "", 50, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);


        // Sub view GetLinkFile reads, one row per RcId and No pair, with SaveAction none.
        AddSubTable("ES_v_CaseLink", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_v_CaseLink", "No", ESDataTypes.Text, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "RcId", ESDataTypes.Text, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        // Link content used when the row's SaveInto is 0.
        AddFldInSub("ES_v_CaseLink", "Img", ESDataTypes.Blob, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "FileType", ESDataTypes.Text, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "RtfId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "R", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "C", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        // Display becomes the local file name in GetLinkFile, with FileType appended when it is
        // not already its ending.
        AddFldInSub("ES_v_CaseLink", "Display", ESDataTypes.Text, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "FileName", ESDataTypes.Text, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "SaveInto", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "NfsFolderId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "NfsFolder", ESDataTypes.Text, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "RelaFolder", ESDataTypes.Text, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "PhyFileName", ESDataTypes.Text, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "Sh", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "Rng", ESDataTypes.Text, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "Style", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "HeadMark", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        // Same remote-location columns as the main table, read per link row.
        AddFldInSub("ES_v_CaseLink", "FolderPath", ESDataTypes.Text, "", "", 420, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "Ip", ESDataTypes.Text, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "Port", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "WinUser", ESDataTypes.Text, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CaseLink", "WinUserPwd", ESDataTypes.Text, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        // Sub view GetPicFile reads; its columns match ES_v_CaseLink apart from lacking Display
        // and FileName and adding the thumbnail columns below.
        AddSubTable("ES_v_CasePic", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_v_CasePic", "No", ESDataTypes.Text, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "RcId", ESDataTypes.Text, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_v_CasePic", "Img", ESDataTypes.Blob, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "FileType", ESDataTypes.Text, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "RtfId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "R", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "C", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_v_CasePic", "SaveInto", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "NfsFolderId", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "NfsFolder", ESDataTypes.Text, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "RelaFolder", ESDataTypes.Text, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "PhyFileName", ESDataTypes.Text, "", "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "Sh", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "Rng", ESDataTypes.Text, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "Style", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "HeadMark", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_v_CasePic", "FolderPath", ESDataTypes.Text, "", "", 420, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "Ip", ESDataTypes.Text, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "Port", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "WinUser", ESDataTypes.Text, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "WinUserPwd", ESDataTypes.Text, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        
        AddFldInSub("ES_v_CasePic", "HaveThumbnail", ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "ThumbnailName", ESDataTypes.Text, "", "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_CasePic", "Thumbnail", ESDataTypes.Blob, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

    }

    /// <summary>
    /// Nothing is copied between record and object, so both overrides are empty.
    /// </summary>
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }


    /// <summary>
    /// Connects the base set with st, then asks DBHelper for the working directory that GetLinkFile
    /// and GetPicFile use.
    /// </summary>
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "" )
    {
        base.Connect(st);
        tempFilesDir = DBHelper.GetKKWkDir(st);
    }



    /// <summary>
    /// Signature of the last NFS setup, built as server_port_sesId; for server "db1", port 1433 and
    /// session "s9" it is "db1_1433_s9".
    /// </summary>
    string cnnSig = "";
    /// <summary>
    /// Reuses the global NFSCmd instance when it exists and the signature is unchanged; otherwise
    /// it stores the new signature and calls NFSCmd.GetNFSCmd(st). It must run before
    /// g_oNFSCmd.Download is called.
    /// </summary>
    private void NfsCmd_Init()
    {
        string s1 = st.server + "_" + st.port + "_" + st.loginInfo.sesId;
        if (NFSCmd.g_oNFSCmd != null  && s1 == cnnSig) return;
        cnnSig = s1;
        NFSCmd.GetNFSCmd(st);
    }


    /// <summary>
    /// On entry fileName is a bare file name; on success it holds the full path inside the working
    /// directory that DBHelper.GetKKWkDir resolves from kk. It returns false when the query fails,
    /// no row matches, the blob read flags a problem, the download fails or an exception occurs.
    /// </summary>
    public bool GetFormFile(string rcId, ref string fileName, string kk, string dbName = "")
    {
        string tempDB = m_oConnState.db;
        string picFileName = "";
        try
        {
            bool b = false;
            // The connection's database is swapped only for this call; finally puts tempDB back on
            // every return path and on exceptions.
            m_oConnState.db = dbName;
            // The filter is set before Connect and GetRs, so the recordset holds only rows with
            // this RcId.
            MainTable.SetFilter("RcId", rcId, "=");
            MainTable.Connect(m_oConnState);
            CLDBCommon.IESRecordset rs = MainTable.GetRs();
            if (MainTable.ErrNumber != 0)
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            if (rs.rowCount == 0)
            {
                return false;
            }
            // The bare name is kept because the download takes the target directory and file name
            // as separate arguments.
            picFileName = fileName;
            string tempDir = DBHelper.GetKKWkDir(m_oConnState, kk);

            // For tempDir "C:\wk" and fileName "a.xls" on Windows, this gives "C:\wk\a.xls".
            fileName = tempDir + Path.DirectorySeparatorChar + fileName;
            int saveInto = rs.get_fieldsInt("SaveInto");
            if (saveInto==0)
            {
                // ReadBlobToFile reports through b, and a true value makes this method return
                // false.
                rs.ReadBlobToFile("xlsFile", fileName, ref b);
                if (b)
                {
                    return false;
                }
            }
            else
            {
                NfsCmd_Init();
                // For FolderPath "\\srv\share", RelaFolder "forms" and PhyFileName "f1.xls" on
                // Windows this gives "\\srv\share\forms\f1.xls".
                string sfolder = rs.get_fieldsText("FolderPath") + Path.DirectorySeparatorChar + rs.get_fieldsText("RelaFolder") + Path.DirectorySeparatorChar + rs.get_fieldsText("PhyFileName");
                int tryCnt = 0;
                // Passes host, port, credentials, remote path, local directory and local name,
                // with tryCnt starting at 0 and passed by reference. The file lands at tempDir
                // plus picFileName, which matches the path already placed in fileName.
                if (!NFSCmd.g_oNFSCmd.Download(rs.get_fieldsText("Ip"), rs.get_fieldsInt("Port"), rs.get_fieldsText("WinUser"), rs.get_fieldsText("WinUserPwd"), sfolder, tempDir, picFileName, false, ref tryCnt))
                {
                    SetErr(55105, "GetPicFile", NFSCmd.g_oNFSCmd.ErrDesc);
                    return false;
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            // Exceptions become error text on the set and a false return instead of propagating.
            SetErr("Error in ESFormFileRepo.GetFormFile:" + ex.Message);
            return false;
        }
        finally {
            m_oConnState.db = tempDB;
        }
    }



    /// <summary>
    /// Empty rcId or linkNo returns false before the connection is touched. A query with no
    /// matching row returns true while fileName keeps its input value, so true alone does not prove
    /// a file was written.
    /// </summary>
    public bool GetLinkFile(string rcId, string linkNo, ref string fileName, string dbName="")
    {
        bool done = false;
        string tempDB = m_oConnState.db;
        string picDisplay = "";
        string picFileType = "";
        if (string.IsNullOrEmpty(rcId) || string.IsNullOrEmpty(linkNo))
        {
            return false;
        }
        try
        {
            m_oConnState.db = dbName;
            BOTable t1 = SubTable("ES_v_CaseLink");
            t1.Connect(m_oConnState);
            t1.SetFilter("RcId", rcId, "=");
            t1.SetFilter("No", linkNo, "=");
            // Rows come back ordered by sh, rtfId, r, c and fields are read from the recordset's
            // current row. Here a null recordset, not ErrNumber, marks a failed query.
            CLDBCommon.IESRecordset rs = t1.GetRs(false, "", "sh,rtfId,r,c");
            if (rs == null)
            {
                SetErr(t1.ErrInfo);
                return false;
            }

            if (rs.rowCount == 0)
            {
                return true;
            }
            // The working directory is created on demand before anything is written into it.
            if (!Directory.Exists(tempFilesDir))
            {
                Directory.CreateDirectory(tempFilesDir);
            }
            picDisplay = rs.get_fieldsText("Display");
            fileName = tempFilesDir + Path.DirectorySeparatorChar + picDisplay;
            picFileType = rs.get_fieldsText("FileType");
            // The comparison ignores case: Display "report" with FileType ".pdf" becomes
            // "report.pdf", while Display "report.PDF" is left unchanged. picDisplay is extended
            // too, because the download uses it as the local file name.
            if (!fileName.ToLower().EndsWith(picFileType.ToLower()))
            {
                fileName = fileName + picFileType;
                picDisplay = picDisplay + picFileType;
            }
            if (rs.get_fieldsInt("SaveInto") == 0)
            {
                rs.ReadBlobToFile("Img", fileName, ref done);
            }
            else
            {
                int tryCnt = 0;
                NfsCmd_Init();
                string sfolder = rs.get_fieldsText("folderPath") + Path.DirectorySeparatorChar + rs.get_fieldsText("RelaFolder") + Path.DirectorySeparatorChar + rs.get_fieldsText("PhyFileName");
                // Downloads into tempFilesDir under picDisplay, so the written file ends up at the
                // path already placed in fileName.
                if (!NFSCmd.g_oNFSCmd.Download(rs.get_fieldsText("Ip"), rs.get_fieldsInt("Port"), rs.get_fieldsText("WinUser", ""), rs.get_fieldsText("winUserPwd", ""), sfolder, tempFilesDir, picDisplay, false, ref tryCnt))
                {
                    // Download failures are reported with code 55105 and the NFS error
                    // description.
                    SetErr(55105, NFSCmd.g_oNFSCmd.ErrDesc);
                    return false;
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESFormFileRepo.GetLinkFile:" + ex.Message);
            return false;
        }
        finally
        {
            m_oConnState.db = tempDB;
        }
    }


    /// <summary>
    /// The local file is named from picNo and FileType rather than from any stored name. Empty
    /// arguments and a missing row behave as in GetLinkFile: false before any query, and true with
    /// fileName unchanged.
    /// </summary>
    public bool GetPicFile(string rcId, string picNo, ref string fileName, string dbName="")
    {
        string picDisplay = "";
        string tempDB = m_oConnState.db;
        bool done = false;
        if (string.IsNullOrEmpty(rcId) || string.IsNullOrEmpty(picNo))
        {
            return false;
        }
        try
        {
            m_oConnState.db = dbName;
            BOTable t1 = SubTable("ES_v_CasePic");
            t1.Connect(m_oConnState);
            t1.SetFilter("RcId", rcId, "=");
            t1.SetFilter("No", picNo, "=");
            // Here query failure is detected through t1.ErrNumber, as in GetFormFile.
            CLDBCommon.IESRecordset rs = t1.GetRs();
            if (t1.ErrNumber != 0)
            {
                SetErr(t1.ErrInfo);
                return false;
            }
            if (rs.rowCount == 0)
            {
                return true;
            }
            if (!Directory.Exists(tempFilesDir))
            {
                Directory.CreateDirectory(tempFilesDir);
            }
            // For picNo "3" and FileType ".jpg" this gives "3.jpg" inside tempFilesDir.
            picDisplay = picNo + rs.get_fieldsText("FileType");
            fileName = tempFilesDir + Path.DirectorySeparatorChar + picDisplay;
            int saveInto = rs.get_fieldsInt("SaveInto");
            if (saveInto == 0)
            {
                rs.ReadBlobToFile("Img", fileName, ref done);
            }
            else
            {
                NfsCmd_Init();
                int tryCnt = 0;
                // Builds the remote path from the row's folder columns in the same way GetFormFile
                // does.
                string sfolder = rs.get_fieldsText("folderPath") + Path.DirectorySeparatorChar + rs.get_fieldsText("RelaFolder") + Path.DirectorySeparatorChar + rs.get_fieldsText("PhyFileName");
                if (!NFSCmd.g_oNFSCmd.Download(rs.get_fieldsText("Ip"), rs.get_fieldsInt("Port"), rs.get_fieldsText("WinUser",""), rs.get_fieldsText("WinUserPwd",""), sfolder, tempFilesDir, picDisplay, false, ref tryCnt))
                {
                    SetErr(55105, NFSCmd.g_oNFSCmd.ErrDesc);
                    return false;
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            // Exceptions, including a failing directory creation, become error text and a false
            // return.
            SetErr("Error in ESFormFileRepo.GetPicFile:" + ex.Message);
            return false;
        }
        finally
        {
            m_oConnState.db = tempDB;
        }

    }


}
