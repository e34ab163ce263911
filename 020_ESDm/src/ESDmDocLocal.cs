/*
 * Records, per document and user, where a copy was placed locally, with its revision, CRC and
 * checkout key, in a local database file. Connect2Local picks the file location, opens it through
 * the inherited ConnectLocal and then creates the ES_DMDOC_LOCAL table if missing, so it must run
 * before the other methods query the store. SaveLocalInfo replaces a document's row for a user,
 * GetLocalInfo reads it back, and GetDocIdByLocalPath finds a document from a file path. Failures
 * are recorded through SetErr and reported as a false return.
 */
using System;
using System.IO;
using CLDBCommon;

public class ESDmDocLocal : ESDmBaseRepo
{



    public ESDmDocLocal()
    {
    }

    /// <summary>
    /// Chooses the file location by host: under chart/static when DBHelper.ExecOnWeb reports a web
    /// host, otherwise directly in the application base directory.
    /// </summary>
    public void Connect2Local()
    {

        m_sLocalDbKey = "DM";
        if (DBHelper.ExecOnWeb() )
        {
            LocalFileName = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory + "chart", "static", "localDm.db");


            // 确保目录存在
            if (!System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(LocalFileName)))
            {
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(LocalFileName));
            }
        }
        else
        {
            // Path.Combine with a single argument returns that argument unchanged, so this is just
            // the base directory followed by the file name.
            LocalFileName = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory + "localDm.db");
        }
        // Init_ runs only after connecting because table creation executes SQL on this connection.
        this.ConnectLocal(m_sLocalDbKey, LocalFileName);

        this.Init_();
    }


    /// <summary>
    /// A table-creation failure becomes a thrown error carrying ErrInfo, so Connect2Local never
    /// returns with a store that lacks its table.
    /// </summary>
    protected override void Init_()
    {
        if (!CreateLocalTable())
        {
            ThrowError(ErrInfo);
        }
    }


    /// <summary>
    /// The create-if-missing statement means repeated connects leave an existing table and its rows
    /// untouched.
    /// </summary>
    private bool CreateLocalTable()
    {
        try
        {
            this.ClearErr();
            string sql;
            sql = "create table if not exists ES_DMDOC_LOCAL (";
            sql = sql + " DOC_ID " + GetColumnType(ESDataTypes.EInt);
            sql = sql + ",REVISION " + GetColumnType(ESDataTypes.EInt);
            sql = sql + ",USER_ID " + GetColumnType(ESDataTypes.EInt);
            sql = sql + ",FILENAME " + GetColumnType(ESDataTypes.EString);
            sql = sql + ",LOCAL_PATH " + GetColumnType(ESDataTypes.EString);
            sql = sql + ",DOWNLOAD_TIME " + GetColumnType(ESDataTypes.EString);
            sql = sql + ",CRC " + GetColumnType(ESDataTypes.EString);
            sql = sql + ",VERSION " + GetColumnType(ESDataTypes.EString);
            sql = sql + ",CHECKOUT_KK " + GetColumnType(ESDataTypes.EString);
            // The composite key allows one row per document and user, which SaveLocalInfo keeps by
            // deleting before inserting.
            sql = sql + ", PRIMARY KEY (DOC_ID,USER_ID)";
            sql = sql + ");";

            if (!m_oDba.ExecSql(ref sql))
            {
                SetErr(m_oDba.errDescription, m_oDba.errNumber);
                return false;
            }

            // The commit result becomes the return value; exceptions are caught and recorded as
            // errors.
            return m_oDba.CommitTrans();
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }


    }


    /// <summary>
    /// EInt and EDouble map to numeric, every other type, EString included, to text.
    /// </summary>
    private string GetColumnType(ESDataTypes dataType)
    {
        if (dataType == ESDataTypes.EDouble || dataType == ESDataTypes.EInt)
        {
            return "numeric";
        }

        return "text";
    }
    /// <summary>
    /// Returns the DOC_ID of a row whose LOCAL_PATH matches localPath, the highest one when several
    /// match; no matching row gives false without an error being set.
    /// </summary>
    internal bool GetDocIdByLocalPath(string localPath, ref int docId)
    {
        try
        {
            this.ClearErr();
            cESParams par = new cESParams();
            // The last four characters are taken as the extension; a path shorter than four
            // characters throws here and ends in the catch with false.
            string dp = localPath.Substring(localPath.Length - 4, 4);
            // For a listed extension a prefix LIKE match is used, so a.prt also finds rows whose
            // stored path continues after it.
            if (".prt|.asm|.drw|.frm|.lay|.sec|.dgm|.rep|.mrk|.igs|.des|.stl|.wrl|.set|.vda|.stp|.stl|.obj|.PRT|.ASM|.DRW|.FRM|.LAY|.SEC|.DGM|.REP|.MRK|.IGS|.DES|.STL|.WRL|.SET|.VDA|.STP|.STL|.OBJ".Contains(dp))
            {
                par.SetText(0, "LOCAL_PATH", localPath + "%", false, false, "like");
            }
            else
            {
                // A numeric last suffix, as in a.prt.3, counts as a numbered copy: when the part
                // before it ends in .prt, .asm or .sec the search becomes a prefix match on a.prt,
                // otherwise an exact match on the full path.
                if (Pubfunc.IsNumeric(localPath.Substring(localPath.LastIndexOf(".") + 1)))
                {
                    if (localPath.Substring(0, localPath.LastIndexOf(".")).ToLower().EndsWith(".prt") || localPath.Substring(0, localPath.LastIndexOf(".")).ToLower().EndsWith(".asm") || localPath.Substring(0, localPath.LastIndexOf(".")).ToLower().EndsWith(".sec"))
                    {
                        par.SetText(0, "LOCAL_PATH", localPath.Substring(0, localPath.LastIndexOf(".")) + "%", false, false, "like");
                    }
                    else
                    {
                        par.SetText(0, "LOCAL_PATH", localPath);
                    }
                }
                else
                {
                    par.SetText(0, "LOCAL_PATH", localPath);
                }
            }
            // Sorting by DOC_ID descending makes the first row read the largest id.
            IESRecordset rs =
                m_oDba.SelectTable("ES_DMDOC_LOCAL", "DOC_ID", par, "DOC_ID desc");
            if (rs == null)
            {
                SetErr(m_oDba.errDescription, m_oDba.errNumber);
                return false;
            }

            using (rs)
            {

                if (rs.eof)
                {
                    return false;
                }

                docId = rs.get_fieldsInt(0,0);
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
    /// Fills the ref outputs from the row for this document and user; when no row exists it still
    /// returns true and leaves them unchanged, so callers must preset defaults.
    /// </summary>
    internal bool GetLocalInfo(int docId, int revision, int userId,
        ref string localPath, ref string crc, ref string checkoutKk, ref int localRevision)
    {
        try
        {
            this.ClearErr();
            cESParams par = new cESParams();

            par.SetInt(0, "DOC_ID", docId);
            par.SetInt(1, "USER_ID", userId);
            // A revision of zero or below skips this filter and matches any stored revision.
            if (revision > 0)
            {
                par.SetInt(2, "REVISION", revision);
            }

            IESRecordset rs =
                m_oDba.SelectTable("ES_DMDOC_LOCAL", "LOCAL_PATH,CRC,CHECKOUT_KK,REVISION", par, "CHECKOUT_KK desc");
            if (rs == null)
            {
                SetErr(m_oDba.errDescription, m_oDba.errNumber);
                return false;
            }

            using (rs)
            {

                if (rs.eof)
                {
                    return true;
                }


                localPath = rs.get_fieldsText(0,"");
                crc = rs.get_fieldsText(1, "");
                checkoutKk = rs.get_fieldsText(2, "");
                // With a positive revision the filter already ensures equality, so that revision
                // is returned; without the filter, requesting 0 gives 0 even when revision 5 is
                // stored.
                localRevision = rs.get_fieldsInt(3, 0) == revision ? revision : 0;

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
    /// Deletes and reinserts the row inside one transaction so both steps commit together.
    /// </summary>
    internal bool SaveLocalInfo(int docId, int revision, int userId,
        string localPath, string crc, string checkoutKk)
    {

        bool trans = false;
        try
        {
            this.ClearErr();


            // trans records the transaction state from this call and is passed to CommitTrans,
            // RollbackTrans and EndTrans so they act on the same state.
            BeginTrans(ref trans);

            cESParams par = new cESParams();

            par.SetInt(0, "DOC_ID", docId);
            par.SetInt(1, "USER_ID", userId);

            if (!m_oDba.DeleteTable("ES_DMDOC_LOCAL", par))
            {
                SetErr(m_oDba.errDescription, m_oDba.errNumber);
                return false;
            }

            // VERSION is not among the inserted columns.
            cESParams par1 = new cESParams();

            par1.SetInt(0, "DOC_ID", docId);
            par1.SetInt(1, "REVISION", revision);
            par1.SetInt(2, "USER_ID", userId);

            par1.SetText(3, "LOCAL_PATH", localPath);
            // DOWNLOAD_TIME receives the current local time, although its column is text.
            par1.SetDate(4, "DOWNLOAD_TIME", DateTime.Now);
            par1.SetText(5, "CRC", crc);
            par1.SetText(6, "CHECKOUT_KK", checkoutKk);

            if (!m_oDba.InsertTable("ES_DMDOC_LOCAL", par1))
            {
                SetErr(m_oDba.errDescription, m_oDba.errNumber);
                return false;
            }

            // A failed commit returns false with no further SetErr in this method.
            bool bRes = CommitTrans(ref trans);
            if (!bRes)
            {

                return false;
            }


            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            // Exceptions record the error and roll back before returning false.
            RollbackTrans(ref trans);
            return false;
        }
        finally
        {
            // EndTrans runs on every exit, including the early false returns after a failed delete
            // or insert.
            EndTrans(trans);
        }
    }
}
