/*
 * Reads and writes document-management folders in the ES_DMFOLDER table and ties in folder
 * permissions through an ESDmSecRepo and delete logging through an ESDmLogRepo. Connect and
 * JoinWith both attach secRepo to this repo and create logRepo on the same connection state, so
 * one of them must run before Delete. Save, SaveAuth and Delete each wrap their writes in
 * BeginTrans and CommitTrans, roll back on exceptions, and call EndTrans in finally. Every insert
 * or update is followed by a stored procedure that adjusts the folder's path columns. On SQL
 * Server PATH_ID is a hierarchyid queried with IsDescendantOf; other databases treat it as text
 * matched with LIKE.
 */
using System;
using System.Linq;
using System.Text;
using CESDataAccess;
using CESDataAccess.OleDB;
using CESDataAccess.SqlCli;
using CLDBCommon;
using ESCore3.Public;

public class ESDmFolderRepo : BOSet
{
    /// <summary>
    /// Created only by Connect or JoinWith; Delete saves its log through it.
    /// </summary>
    private ESDmLogRepo logRepo;

    /// <summary>
    /// Connects the base set with empty extra arguments, then joins secRepo to this repo and
    /// connects a new logRepo with the same connection state.
    /// </summary>
    public void Connect(CESTypeConnState st)
    {
        base.Connect(st, "", "");
        secRepo.JoinRepo(this);
        logRepo = new ESDmLogRepo(st.dbmsType);
        logRepo.Connect(st);
    }

    /// <summary>
    /// Enlists this repo in the transaction of operator c, then wires secRepo and logRepo as
    /// Connect does, using the connection state the base set holds after joining.
    /// </summary>
    internal void JoinWith(BaseDBOperator c)
    {
        this.JoinTrans(c);
        secRepo.JoinRepo(this);
        logRepo = new ESDmLogRepo(base.st.dbmsType);
        logRepo.Connect(base.st);
    }

    /// <summary>
    /// Created with the repo but linked to this repo's connection only by Connect or JoinWith.
    /// </summary>
    private ESDmSecRepo secRepo = new ESDmSecRepo();

    /// <summary>
    /// Declares the field layout only; Connect or JoinWith is still needed before any data access.
    /// </summary>
    public ESDmFolderRepo(CLDBCommon.DBMSTypes c)
    {
        InitFields(c);
    }

    /// <summary>
    /// Declares the field layout for the connection's database type and connects at once.
    /// </summary>
    public ESDmFolderRepo(CESTypeConnState c)
    {
        InitFields(c.dbmsType);
        this.Connect(c);
    }

    /// <summary>
    /// Declares the main table and its columns. The layout depends on the database type because on
    /// SQL Server PATH_ID and PARENT_PATH_ID are read through a PATH_ID.ToString() or
    /// PARENT_PATH_ID.ToString() expression, so both hierarchyid columns come back as text.
    /// </summary>
    private void InitFields(CLDBCommon.DBMSTypes c)
    {
        this.SetMainTable("ES_DMFOLDER", "ES_V_DMFOLDER", "", "", "", "");
        base.AddFldInMain("FOLDER_ID", CLDBCommon.ESDataTypes.esdtInt32, "", "", 0, true);
        base.AddFldInMain("FOLDER_NAME", CLDBCommon.ESDataTypes.esdtText, "", "", 256);
        base.AddFldInMain("PARENT_FOLDER_ID", CLDBCommon.ESDataTypes.esdtInt32, "");
        if (c == CLDBCommon.DBMSTypes.SqlServer)
        {
            base.AddFldInMain("PATH_ID", CLDBCommon.ESDataTypes.esdtText, "", "PATH_ID", 500, false, CESEnum_SysId.None, false, "PATH_ID.ToString()", "", 0, false, true, "", false, false, true);
        }
        else
        {
            base.AddFldInMain("PATH_ID", CLDBCommon.ESDataTypes.esdtText, "", "", 500);
        }
        base.AddFldInMain("PATH_NAME", CLDBCommon.ESDataTypes.esdtText, "", "", 1000);
        base.AddFldInMain("FOLDER_LEVEL", CLDBCommon.ESDataTypes.esdtInt32, "");
        base.AddFldInMain("INHERIT_SUPER", CLDBCommon.ESDataTypes.esdtInt32, "");
        // The parent and repository name columns are read by ReadFolder but never written by
        // SetValues.
        base.AddFldInMain("PARENT_FOLDER_NAME", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.None, true);
        if (c == CLDBCommon.DBMSTypes.SqlServer)
        {
            base.AddFldInMain("PARENT_PATH_ID", CLDBCommon.ESDataTypes.esdtText, "", "PARENT_PATH_ID", 0, false, CESEnum_SysId.None, true, "PARENT_PATH_ID.ToString()");
        }
        else
        {
            base.AddFldInMain("PARENT_PATH_ID", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.None, true);
        }
        base.AddFldInMain("PARENT_PATH_NAME", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.None, true);
        base.AddFldInMain("REPOSITORY_ID", CLDBCommon.ESDataTypes.esdtInt32, "");
        base.AddFldInMain("REPOSITORY_NAME", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.None, true);
        // Declares the pair FOLDER_NAME and PARENT_FOLDER_ID as a key. CheckNameIsUnique tests the
        // same pair before a save.
        base.MainTable.AddAk("FOLDER_NAME,PARENT_FOLDER_ID", 0);
    }

    /// <summary>
    /// Copies the writable fields of c into row d of the main table. An empty PathId is written as
    /// null rather than as an empty string.
    /// </summary>
    private void SetValues(ESDmFolder c, int d = 0)
    {
        base.MainTable.SetFldValue("FOLDER_ID", c.FolderId, d, false);
        base.MainTable.SetFldValue("FOLDER_NAME", c.FolderName, d, false);
        base.MainTable.SetFldValue("PARENT_FOLDER_ID", c.ParentFolderId, d, false);
        base.MainTable.SetFldValue("PATH_ID", string.IsNullOrEmpty(c.PathId) ? null : c.PathId, d, false);
        base.MainTable.SetFldValue("PATH_NAME", c.PathName, d, false);
        base.MainTable.SetFldValue("FOLDER_LEVEL", c.FolderLevel, d, false);
        base.MainTable.SetFldValue("INHERIT_SUPER", c.Inherit_Super, d, false);
        base.MainTable.SetFldValue("REPOSITORY_ID", c.RepositoryId, d, false);
    }
    /// <summary>
    /// Builds a folder from row c of the last query and marks it as existing in the database. It
    /// does not call AcceptChanges, so the callers do.
    /// </summary>
    private ESDmFolder ReadFolder(int c = 0)
    {
        ESDmFolder d = new ESDmFolder();
        d.ExistsInDB = true;
        d.FolderId = base.MainTable.GetFldValue<int>("FOLDER_ID", c, false);
        d.FolderName = base.MainTable.GetFldValue<string>("FOLDER_NAME", c, false);
        d.ParentFolderId = base.MainTable.GetFldValue<int>("PARENT_FOLDER_ID", c, false);
        d.PathId = base.MainTable.GetFldValue<string>("PATH_ID", c, false);
        d.PathName = base.MainTable.GetFldValue<string>("PATH_NAME", c, false);
        d.FolderLevel = base.MainTable.GetFldValue<int>("FOLDER_LEVEL", c, false);
        d.Inherit_Super = base.MainTable.GetFldValue<int>("INHERIT_SUPER", c, false);
        d.ParentFolderName = base.MainTable.GetFldValue<string>("PARENT_FOLDER_NAME", c, false);
        d.ParentPathId = base.MainTable.GetFldValue<string>("PARENT_PATH_ID", c, false);
        d.ParentPathName = base.MainTable.GetFldValue<string>("PARENT_PATH_NAME", c, false);
        d.RepositoryId = base.MainTable.GetFldValue<int>("REPOSITORY_ID", c, false);
        d.RepositoryName = base.MainTable.GetFldValue<string>("REPOSITORY_NAME", c, false);
        return d;
    }

    /// <summary>
    /// Loads one folder by id, requesting every declared column by name. Returns null when the
    /// query fails and also when no row matches; unlike GetOne(string), it sets no error of its own
    /// for a missing folder.
    /// </summary>
    public ESDmFolder GetOne(int folderId)
    {
        base.ClearErr();
        base.ClearValuesAndFilter();
        base.MainTable.SetFilter("FOLDER_ID", folderId, "=", null, false);
        string flds = base.MainTable.FldNames();
        bool b = this.GetOne(false, "", flds);
        if (!b)
        {
            return null;
        }
        if (base.MainTable.RecordNum == 0)
        {
            return null;
        }
        ESDmFolder c = ReadFolder();
        c.AcceptChanges();
        return c;
    }

    /// <summary>
    /// Looks up a folder by its full PATH_NAME. When nothing matches, it sets message R1034,
    /// formatted with the path, and error code 20011.
    /// </summary>
    public ESDmFolder GetOne(string pathName)
    {
        base.ClearErr();
        base.ClearValuesAndFilter();
        base.MainTable.SetFilter("PATH_NAME", pathName, "=", null, false);
        bool bSuccess = this.GetOne(false, "");
        if (!bSuccess)
        {
            return null;
        }
        if (base.MainTable.RecordNum == 0)
        {
            base.SetErr(string.Format(ESSys.GetMsgWithPrefix("R1034"), pathName), 20011);
            return null;
        }
        ESDmFolder o = ReadFolder();
        o.AcceptChanges();
        return o;
    }
    /// <summary>
    /// Lists folders ordered by FOLDER_LEVEL and then FOLDER_ID, so every level-1 folder comes
    /// before any deeper one. A repositoryId of 0 or less applies no repository filter. Returns
    /// null when the query fails and an empty list when nothing matches.
    /// </summary>
    public ESDmFolders GetAll(int repositoryId = 0)
    {
        base.ClearErr();
        base.ClearValuesAndFilter();

        ESCore3.Public.CesDebug.UnitTest_TimeStart();
        if ((repositoryId > 0))
        {
            base.MainTable.SetFilter("REPOSITORY_ID", repositoryId, "=", null, false);
        }
        bool b = base.MainTable.GetList(false, "", "FOLDER_LEVEL,FOLDER_ID");
        if (!b)
        {
            return null;
        }
        ESDmFolders c = new ESDmFolders();
        if (base.MainTable.RecordNum == 0)
        {
            return c;
        }
        for (int r = 0; (r < base.MainTable.RecordNum); r++)
        {
            ESDmFolder o = ReadFolder(r);
            c.Add(o);
        }
        ESCore3.Public.CesDebug.UnitTest_TimeEnd("after GetAll()");
        return c;
    }
    /// <summary>
    /// Counts folders by fetching every FOLDER_ID and reading RecordNum. A failed query returns 0,
    /// the same as an empty table.
    /// </summary>
    public int GetFolderCnt()
    {
        base.ClearErr();
        base.ClearValuesAndFilter();
        bool b = base.MainTable.GetList(false, "FOLDER_ID", "");
        if (!b)
        {
            return 0;
        }
        return base.MainTable.RecordNum;
    }

    /// <summary>
    /// Builds the permission list used when editing a folder. It loads the folder's own entries
    /// first and, when INHERIT_SUPER is 1, runs a second LoadAuths pass with its flag set to true.
    /// Returns null when the folder is missing or any secRepo step fails, copying secRepo's error
    /// in the second case.
    /// </summary>
    public ESDmAuths GetAuthOnDesign(int folderId)
    {
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();
            ESDmFolder o1 = this.GetOne(folderId);
            if (o1 == null)
            {
                return null;
            }
            ESDmAuths auths = secRepo.GetAuths(folderId);
            if (auths == null)
            {
                base.SetErr(secRepo.ErrInfo);
                return null;
            }
            // This flag decides whether the second LoadAuths pass below runs.
            auths.isInheritance = (o1.Inherit_Super == 1);
            if (!secRepo.LoadAuths(folderId, false, ref auths))
            {
                base.SetErr(secRepo.ErrInfo);
                return null;
            }
            if ((auths.isInheritance && !secRepo.LoadAuths(folderId, true, ref auths)))
            {
                base.SetErr(secRepo.ErrInfo);
                return null;
            }
            return auths;
        }
        catch (Exception ex)
        {
            base.SetErr(ex);
            return null;
        }
    }

    /// <summary>
    /// Fills useAuth for folderId through secRepo and copies secRepo's error on failure. Exceptions
    /// become this repo's error and a false result.
    /// </summary>
    public bool GetUseAuth(ref ESDmFolderUseAuth useAuth, int userId, int folderId)
    {
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();
            if (!secRepo.GetUseAuth(ref useAuth, folderId))
            {
                base.SetErr(secRepo.ErrInfo);
                return false;
            }
            return true;
        }
        catch (Exception ex)
        {
            base.SetErr(ex);
            return false;
        }
    }

    /// <summary>
    /// Follows the same pattern for a folder list: secRepo fills permissions for the folders, given
    /// pathId.
    /// </summary>
    public bool GetUseAuth(ref ESDmFolders folders, string pathId)
    {
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();
            if (!secRepo.GetUseAuth(ref folders, pathId))
            {
                base.SetErr(secRepo.ErrInfo);
                return false;
            }
            return true;
        }
        catch (Exception ex)
        {
            base.SetErr(ex);
            return false;
        }
    }

    /// <summary>
    /// Runs the stored procedure ES_p_GetDmFolderWithUserAuth for userId and returns its rows as
    /// folders with their use permissions, keyed by the folder id as text. The three leading
    /// arguments are written into the SQL as numbers, with each flag as 1 or 0, and only parentPath
    /// is bound to the ? parameter. A null parentPath is sent as an empty string. parentPathAll is
    /// left unchanged when the result is empty, and the method returns null on an exception.
    /// </summary>
    public ESDmFolders GetAllWithAuth(int userId, ref string parentPathAll, bool onlyGetCanCreate = false, bool onlyGetOneLevel = false, string parentPath = "")
    {
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();

            ESCore3.Public.CesDebug.UnitTest_TimeStart();
            ESDmFolders folders = new ESDmFolders();

            CLDBCommon.cESParams ps = new CLDBCommon.cESParams();
            ps.SetText(0, "parentPath", parentPath ?? "", false, false);
            // This is the default call syntax. SQL Server uses the ODBC {call ...} escape, and the
            // doubled braces keep string.Format from reading them. Oracle uses a plain call. For
            // example, userId 7 with onlyGetCanCreate true and onlyGetOneLevel false gives exec
            // ES_p_GetDmFolderWithUserAuth 7,1,0,?.
            string sql = string.Format("exec ES_p_GetDmFolderWithUserAuth {0},{1},{2},?", userId.ToString(), (onlyGetCanCreate ? "1" : "0"), (onlyGetOneLevel ? "1" : "0"));
            if (base.dba.DBMSType == CLDBCommon.DBMSTypes.SqlServer)
            {
                sql = string.Format("{{call ES_p_GetDmFolderWithUserAuth ({0},{1},{2},?)}}", userId.ToString(), (onlyGetCanCreate ? "1" : "0"), (onlyGetOneLevel ? "1" : "0"));
            }
            else if (base.dba.DBMSType == CLDBCommon.DBMSTypes.Oracle)
            {
                sql = string.Format("call ES_p_GetDmFolderWithUserAuth ({0},{1},{2},?)", userId.ToString(), (onlyGetCanCreate ? "1" : "0"), (onlyGetOneLevel ? "1" : "0"));
            }
            CLDBCommon.IESRecordset rs = base.dba.ExecQuery(sql, ps);
            ESCore3.Public.CesDebug.UnitTest_TimeEnd("GetAllWithAuth(), get rs");

            // The using block disposes the recordset on every return path, including the early
            // return for an empty result.
            using (rs)
            {
                if (rs.eof)
                {
                    return folders;
                }
                // Column positions are looked up once before the loop, so each row is read by
                // index.
                int iFID, iFN, iPFID, iPPID, iPPN, iFlevel, iInh, iPFName, iPPathID, iPPathName, iRID, iRname;
                int ir, ic, iu, id, im, isa, ior;
                iFID = rs.get_fieldIndex("FOLDER_ID");
                iFN = rs.get_fieldIndex("FOLDER_NAME");
                iPFID = rs.get_fieldIndex("PARENT_FOLDER_ID");
                iPPID = rs.get_fieldIndex("PATH_ID");
                iPPN = rs.get_fieldIndex("PATH_NAME");
                iFlevel = rs.get_fieldIndex("FOLDER_LEVEL");
                iInh = rs.get_fieldIndex("INHERIT_SUPER");
                iPFName = rs.get_fieldIndex("PARENT_FOLDER_NAME");
                iPPathID = rs.get_fieldIndex("PARENT_PATH_ID");
                iPPathName = rs.get_fieldIndex("PARENT_PATH_NAME");
                iRID = rs.get_fieldIndex("REPOSITORY_ID");
                iRname = rs.get_fieldIndex("REPOSITORY_NAME");

                // The r, c, u, d, m, SaveAs and OnlineR columns feed the UseAuth flags. Only a
                // value of exactly 1 sets a flag; any other number leaves it false.
                ir = rs.get_fieldIndex("r");
                ic = rs.get_fieldIndex("c");
                iu = rs.get_fieldIndex("u");
                id = rs.get_fieldIndex("d");
                im = rs.get_fieldIndex("m");
                isa = rs.get_fieldIndex("SaveAs");
                ior = rs.get_fieldIndex("OnlineR");

                // Collects each row's ParentPathId in row order with no separator. For example,
                // two rows with parent path ids "/1/" and "/1/2/" give "/1//1/2/".
                StringBuilder sbParentPathAll = new StringBuilder();
                while (!rs.eof)
                {
                    ESDmFolder folder = new ESDmFolder();
                    folder.FolderId = rs.get_fieldsInt(iFID);
                    folder.FolderName = rs.get_fieldsText(iFN);
                    folder.ParentFolderId = rs.get_fieldsInt(iPFID);
                    folder.PathId = rs.get_fieldsText(iPPID);
                    folder.PathName = rs.get_fieldsText(iPPN);
                    folder.FolderLevel = rs.get_fieldsInt(iFlevel);
                    folder.Inherit_Super = rs.get_fieldsInt(iInh);
                    folder.ParentFolderName = rs.get_fieldsText(iPFName);
                    folder.ParentPathId = rs.get_fieldsText(iPPathID);
                    folder.ParentPathName = rs.get_fieldsText(iPPathName);
                    folder.RepositoryId = rs.get_fieldsInt(iRID);
                    folder.RepositoryName = rs.get_fieldsText(iRname);

                    folder.UseAuth.r = rs.get_fieldsInt(ir) == 1;
                    folder.UseAuth.c = rs.get_fieldsInt(ic) == 1;
                    folder.UseAuth.u = rs.get_fieldsInt(iu) == 1;
                    folder.UseAuth.d = rs.get_fieldsInt(id) == 1;
                    folder.UseAuth.m = rs.get_fieldsInt(im) == 1;
                    folder.UseAuth.saveAs = rs.get_fieldsInt(isa) == 1;
                    folder.UseAuth.onlineR = rs.get_fieldsInt(ior) == 1;
                    // Each folder is added under its id as text together with the numeric id;
                    // folder 12, for example, goes in under key "12".
                    folders.Add(folder.FolderId.ToString(), folder, folder.FolderId);
                    sbParentPathAll.Append(folder.ParentPathId);
                    rs.MoveNext();
                }
                parentPathAll = sbParentPathAll.ToString();
                ESCore3.Public.CesDebug.UnitTest_TimeEnd("after while");
                return folders;
            }
        }
        catch (Exception ex)
        {
            base.SetErr(ex);
            return null;
        }
    }

    /// <summary>
    /// Inserts x when ExistsInDB is false and updates it otherwise, inside one transaction so the
    /// row write and the path adjustment commit together. AcceptChanges runs only after a
    /// successful commit. A false result from AddNew, Update or CommitTrans returns without calling
    /// RollbackTrans and leaves the transaction to EndTrans in finally.
    /// </summary>
    public bool Save(ESDmFolder x)
    {
        bool transDefined = false;
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();
            // BeginTrans fills transDefined, and every later transaction call receives it,
            // including EndTrans in finally.
            this.BeginTrans(ref transDefined);
            bool bNew = !x.ExistsInDB;
            if (bNew)
            {
                if (!AddNew(x))
                {
                    return false;
                }
            }
            else
            {
                if (!Update(x))
                {
                    return false;
                }
            }
            bool bSuccess = this.CommitTrans(ref transDefined);
            if (!bSuccess)
            {
                return false;
            }
            x.AcceptChanges();
            return true;
        }
        catch (Exception ex)
        {
            base.SetErr("Error in ESDmFolderRepo.Save: " + ex.Message);
            this.RollbackTrans(ref transDefined);
            return false;
        }
        finally
        {
            this.EndTrans(transDefined);
        }
    }

    /// <summary>
    /// Inserts a folder at level 1 in the given repository; it opens no transaction of its own.
    /// folderId receives the id AddNew assigned, whether the insert succeeded or not. An exception
    /// leaves folderId unchanged and returns false.
    /// </summary>
    internal bool AddRootFolder(string folderName, int repositoryId, ref int folderId)
    {
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();
            ESDmFolder o = new ESDmFolder();
            o.FolderName = folderName;
            o.FolderLevel = 1;
            o.RepositoryId = repositoryId;
            bool r = AddNew(o);
            folderId = o.FolderId;
            return r;
        }
        catch (Exception ex)
        {
            base.SetErr(ex);
            return false;
        }
    }

    /// <summary>
    /// Draws a new id from the ES_DmtFolder system id when FolderId is 0, so an id set by the
    /// caller is kept. The id is stored in c before the insert, so the caller sees it. After the
    /// row is added, AdjustPath runs for the same id, and its failure fails the whole add.
    /// </summary>
    private bool AddNew(ESDmFolder c)
    {
        if (c.FolderId == 0)
        {
            c.FolderId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.ES_DmtFolder);
        }
        this.SetValues(c, 0);
        if (!base.MainTable.Add2DB())
        {
            base.SetErr(base.MainTable.ErrInfo);
            return false;
        }
        if (!AdjustPath(c.FolderId))
        {
            return false;
        }
        return true;
    }

    /// <summary>
    /// Writes the columns that SetValues sets to the row whose FOLDER_ID matches, then re-runs
    /// AdjustPath as AddNew does.
    /// </summary>
    private bool Update(ESDmFolder c)
    {
        this.SetValues(c, 0);
        base.MainTable.SetFilter("FOLDER_ID", c.FolderId, "=", null, false);
        if (!base.MainTable.UpdateByFilter())
        {
            base.SetErr(base.MainTable.ErrInfo);
            return false;
        }
        if (!AdjustPath(c.FolderId))
        {
            return false;
        }
        return true;
    }

    /// <summary>
    /// Calls the stored procedure ES_p_AdjustDmFolderPath with the folder id and a backslash as its
    /// splitChar argument. SQL Server uses exec with bare parameters; every other database uses the
    /// call (?,?) form. Database errors are copied together with their number.
    /// </summary>
    private bool AdjustPath(int c)
    {
        // adjust path
        CLDBCommon.cESParams ps = new CLDBCommon.cESParams();
        ps.SetInt(0, "FOLDER_ID", c, false);
        // The C# literal "\\" is a single backslash character.
        ps.SetText(1, "splitChar", "\\", false, false);
        string sql = "exec ES_p_AdjustDmFolderPath ?,?";
        if (base.dba.DBMSType != CLDBCommon.DBMSTypes.SqlServer)
        {
            sql = "call ES_p_AdjustDmFolderPath (?,?)";
        }
        if (!base.dba.ExecSql(ref sql, ps))
        {
            base.SetErr(base.dba.errDescription, base.dba.errNumber);
            return false;
        }
        return true;
    }
    /// <summary>
    /// In one transaction, writes the folder's INHERIT_SUPER flag and then hands the permission
    /// list to secRepo. The flag is 1 only when the list is empty and isInheritance is set; two
    /// explicit entries with isInheritance true, for example, still store 0. A failed step returns
    /// false without calling RollbackTrans, while an exception rolls back.
    /// </summary>
    public bool SaveAuth(int folderId, ESDmAuths auths)
    {
        bool transDefined = false;
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();
            this.BeginTrans(ref transDefined);
            //更新inherit标记，并保存标记
            base.MainTable.SetFldValue("FOLDER_ID", folderId, folderId, 0);
            base.MainTable.SetFldValue("INHERIT_SUPER", (auths.Count == 0 && auths.isInheritance) ? 1 : 0, 0, false);
            // Only INHERIT_SUPER is listed for writing, so the folder's other columns are left as
            // they are.
            if (!base.MainTable.Update2DB(-1, "", "INHERIT_SUPER"))
            {
                base.SetErr(base.MainTable.ErrInfo);
                return false;
            }
            if (!secRepo.SaveAuths(folderId, auths))
            {
                base.SetErr(secRepo.ErrInfo);
                return false;
            }
            bool bSuccess = this.CommitTrans(ref transDefined);
            if (!bSuccess)
            {
                return false;
            }
            return true;
        }
        catch (Exception ex)
        {
            base.SetErr("Error in ESDmFolderRepo.SaveAuth: " + ex.Message);
            this.RollbackTrans(ref transDefined);
            return false;
        }
        finally
        {
            this.EndTrans(transDefined);
        }
    }

    /// <summary>
    /// Returns false with an error when another folder under the same parent already has this name.
    /// A ParentFolderId of 0 or less is matched as PARENT_FOLDER_ID IS NULL. A stored folder
    /// excludes its own id, so saving it with an unchanged name passes. The counter i numbers the
    /// parameters, so they must be added in the order of the ? marks.
    /// </summary>
    public bool CheckNameIsUnique(ESDmFolder x)
    {
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();
            int i = 0;
            CLDBCommon.cESParams ps = new CLDBCommon.cESParams();
            ps.SetText(i, "FOLDER_NAME", x.FolderName, false, false);
            i++;
            string s = "select 1 from ES_DMFOLDER where FOLDER_NAME=?";
            if (x.ParentFolderId > 0)
            {
                s += " and PARENT_FOLDER_ID=?";
                ps.SetInt(i, "PARENT_FOLDER_ID", x.ParentFolderId, false);
                i++;
            }
            else
            {
                s += " and PARENT_FOLDER_ID IS NULL";
            }
            CLDBCommon.IESRecordset rs;
            if (!x.ExistsInDB)
            {
                rs = m_oDba.ExecQuery(s, ps);
            }
            else
            {
                s += " and FOLDER_ID<>?";
                ps.SetInt(i, "FOLDER_ID", x.FolderId, false);
                i++;
                rs = m_oDba.ExecQuery(s, ps);
            }
            using (rs)
            {
                if (!rs.eof)
                {
                    if (x.ParentFolderId > 0)
                    {
                        base.SetErr(string.Format(ESSys.GetMsgWithPrefix("R1006"), x.FolderName));
                    }
                    else
                    {
                        // Root-level duplicates get a fixed message instead of R1006.
                        base.SetErr("根目录下已经存在名称为[" + x.FolderName + "]的文件夹，请重新输入");
                    }
                    return false;
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            base.SetErr(ex);
            return false;
        }
    }

    /// <summary>
    /// Deletes a folder, the folders below it and all their documents in one transaction. It first
    /// checks the d permission and that no document below the folder is checked out. Documents are
    /// deleted through an ESDmDocRepo that shares this repo's connection, then folder rows are
    /// deleted by path, then any ES_DMDOC rows left without a folder. Log details and document
    /// files are handled only after the commit. A passed-in log is only filled here; when no log is
    /// passed, a new log is built and saved through logRepo.
    /// </summary>
    public bool Delete(int folderId, ESDmLog log = null)
    {
        bool hasWriteLog = (log == null) ? false : true;

        bool transDefined = false;
        try
        {
            base.ClearErr();
            base.ClearValuesAndFilter();
            this.BeginTrans(ref transDefined);

            ESDmFolder folder = this.GetOne(folderId);

            if (!CheckDeleteAuth(folder.FolderId, folder.FolderName))
            {
                return false;
            }
            bool f = false;
            // HasCheckedOutDocs matches PATH_ID as a prefix, so checked-out documents in
            // subfolders also block the delete.
            if (!HasCheckedOutDocs(folder.PathId, ref f))
            {
                return false;
            }
            if (f)
            {
                base.SetErr(ESSys.GetMsgWithPrefix("R1032"));
                return false;
            }
            ESDmDocRepo repo = new ESDmDocRepo();
            repo.JoinRepo(this);
            // The documents are collected before any row is deleted, because the same list later
            // drives the log details and the file removal.
            ESDmDocs docs = repo.GetAllInFolderIncludeSubDir(folderId, false);
            if (docs == null)
            {
                base.SetErr(repo.ErrInfo);
                return false;
            }
            foreach (ESDmDoc x in docs)
            {
                if (!repo.DeleteDoc(x))
                {
                    base.SetErr(repo.ErrInfo);
                    return false;
                }
            }
            {
                CLDBCommon.cESParams ps = new CLDBCommon.cESParams();
                string s;
                // SQL Server parses the folder's path text into a hierarchyid and deletes every
                // row that IsDescendantOf reports. This includes the folder itself, since a node
                // counts as its own descendant.
                if (base.st.dbmsType == CLDBCommon.DBMSTypes.SqlServer)
                {
                    ps.SetText(0, "PATH_ID", folder.PathId, false, false);
                    s = "delete from ES_DMFOLDER where PATH_ID.IsDescendantOf(hierarchyid::Parse(?)) = 1";
                    if (!base.dba.ExecSql(ref s, ps))
                    {
                        base.SetErr(base.dba.errDescription, base.dba.errNumber);
                        return false;
                    }
                }
                else
                {
                    //oracle的版本似乎不支持路径类型函数，bug3692随意先写个方法
                    ps.SetText(0, "PATH_ID", folder.PathId + "%", false, false, " like ");
                    // DeleteTable removes every row matched by the PATH_ID LIKE prefix parameter
                    // built above.
                    if (!base.dba.DeleteTable("ES_DMFOLDER", ps))
                    {
                        base.SetErr(base.dba.errDescription, base.dba.errNumber);
                        return false;
                    }
                }
                // Removes documents whose folder row no longer exists. The delete a from alias
                // form is SQL Server syntax, so other databases get delete from ES_DMDOC a.
                s = "delete a from ES_DMDOC a where not exists (select * from ES_DMFOLDER b where a.FOLDER_ID=b.FOLDER_ID)";
                if (base.dba.DBMSType != CLDBCommon.DBMSTypes.SqlServer)
                {
                    s = "delete from ES_DMDOC a where not exists (select * from ES_DMFOLDER b where a.FOLDER_ID=b.FOLDER_ID)";
                }
                if (!base.dba.ExecSql(ref s))
                {
                    base.SetErr(base.dba.errDescription, base.dba.errNumber);
                    return false;
                }
                {
                    // The commit happens before the log is built and before any document file is
                    // removed.
                    bool transDone = this.CommitTrans(ref transDefined);
                    if (!transDone)
                    {
                        return false;
                    }
                    if (!hasWriteLog)
                    {
                        //记录文件夹删除的日志
                        //生成操作日志信息
                        log = new ESDmLog(ESCore3.Public.ESSys.GetMsgWithPrefix("R1041"), "", folder.FolderId, CESENUM_DMLOG_OBJTYPE.DMFOLDER, CESENUM_DMLOG_OPTYPE.DELETE, string.Format(ESCore3.Public.ESSys.GetMsgWithPrefix("R1042"), folder.FolderName, folder.PathName), folder.RepositoryId, folder.PathId, "");
                    }
                    // Each deleted document adds a log detail with its revision, and then its
                    // physical file is removed through DeleteDocFile.
                    foreach (ESDmDoc x in docs)
                    {
                        //记录文档删除的日志
                        //生成操作日志信息
                        log.DetailList.AddDetail(x.DocId, CESENUM_DMLOG_OBJTYPE.DMDOC, CESENUM_DMLOG_OPTYPE.DELETE, string.Format(ESCore3.Public.ESSys.GetMsgWithPrefix("R1031"), x.DocName, x.FilenameUser, x.Version, x.PathName), x.RepositoryId, x.PathId, "", x.Revision);

                        repo.DeleteDocFile(x.RepositoryId, x.RelativePhyPath);
                    }
                    if (!hasWriteLog)
                    {
                        logRepo.Save(log);
                    }
                    return true;
                }
            }
        }
        catch (Exception ex)
        {
            base.SetErr("Error in ESDmFolderRepo.Delete: " + ex.Message);
            this.RollbackTrans(ref transDefined);
            return false;
        }
        finally
        {
            this.EndTrans(transDefined);
        }
    }

    /// <summary>
    /// Refuses the delete with message R1035, naming the folder, when the d permission is not set.
    /// A secRepo failure passes its error through.
    /// </summary>
    private bool CheckDeleteAuth(int folderId, string folderName)
    {
        ESDmFolderUseAuth auth = new ESDmFolderUseAuth();
        if (!secRepo.GetUseAuth(ref auth, folderId))
        {
            base.SetErr(secRepo.ErrInfo);
            return false;
        }
        if (!auth.d)
        {
            base.SetErr(string.Format(ESSys.GetMsgWithPrefix("R1035"), folderName));
            return false;
        }
        return true;
    }

    /// <summary>
    /// Sets hasCheckOut to whether any ES_V_DMDOC row in the checked-out state has a PATH_ID
    /// starting with pathId. The method either returns true or throws, so its result only shows
    /// that the query ran.
    /// </summary>
    private bool HasCheckedOutDocs(string pathId, ref bool hasCheckOut)
    {
        hasCheckOut = true;
        CLDBCommon.cESParams ps = new CLDBCommon.cESParams();
        ps.SetInt(0, "STATE", (int)CESENUM_DMDOC_STATE.kDmDocStateCheckedout, false);
        ps.SetText(1, "PATH_ID", pathId + "%", false, false, "like");
        using (CLDBCommon.IESRecordset rs = base.dba.SelectTable("ES_V_DMDOC", "1", ps))
        {
            hasCheckOut = !rs.eof;
        }
        return true;
    }

    /// <summary>
    /// Returns true when the count of ES_DMDOC rows with STATE=1 in folders at or below folderId is
    /// non-zero. folderId is formatted into the SQL as an integer. On databases other than SQL
    /// Server, folderId 5, for example, matches every PATH_ID containing ".5.".
    /// </summary>
    public bool CheckHasCheckOut(int folderId)
    {
        // 因为入口处已经检查过下级文件夹没有checkout文档，所以此处只需要用pathid判断文件夹下是否存在checkout的文档即可
        string s = "";
        if (base.st.dbmsType == CLDBCommon.DBMSTypes.SqlServer)
        {
            // SQL Server paths look like /1/5/, so the folder's own node is read from its row by id.
            s = string.Format("select count(*) from ES_DMDOC where STATE=1 and FOLDER_ID in (select FOLDER_ID from ES_DMFOLDER where PATH_ID.IsDescendantOf((select f.PATH_ID from ES_DMFOLDER f where f.FOLDER_ID={0})) = 1)", folderId.ToString());
        }
        else
        {
            //oracle 的14.0版本语法不支持hierarchyid::Parse函数解析，随意先写个方法创建路径 bug3692
            s = string.Format("select count(*) from ES_DMDOC where STATE=1 and FOLDER_ID in (select FOLDER_ID from ES_DMFOLDER where PATH_ID like '%.{0}.%')", folderId.ToString());
        }
        using (CLDBCommon.IESRecordset rs = base.m_oDba.ExecQuery(s))
        {
            // count(*) always yields one row, so the first field is read without an eof check.
            if (rs.get_fieldsInt(0) == 0)
            {
                return false;
            }
        }
        return true;
    }
}
