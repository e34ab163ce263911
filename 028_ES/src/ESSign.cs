/*
 * Stores user signature images as blobs in the ES_Signature table, and loads them back as files
 * under the working directory. ESSignatureRepo declares the table's columns in Init_, and every
 * query and write goes through the inherited MainTable, whose values and filters are shared
 * between calls. The per-user reads stream each row's blob to a file named after SignatureName and
 * return the resulting path. Save first takes a new SignId from the system id generator and then
 * inserts. Delete and Update check that the row exists, then change it inside a transaction that
 * EndTrans closes on every exit.
 */
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.DirectoryServices.Protocols;
using System.Drawing;
using System.Web.Services.Protocols;
using System.Xml.Serialization;
using System.Net.Security;
using System.IO;
using System.IO.Compression;
using CLDBCommon;
using NPOI.HSSF.UserModel;
using NPOI.XSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.HSSF.Util;
using NPOI.DDF;
using NPOI.Util;
using NPOI.HSSF.Record;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;


/// <summary>
/// One stored signature; SignatureFilePath points to a local copy of the blob, not to database
/// content.
/// </summary>
public class ESSignature : BOItem
{
    /// <summary>
    /// 记录数据库存储ID
    /// </summary>
    public int SignId;
    public int UserId;
    public string SignDesc;
    public string SignatureName;
    public string SignatureFilePath;
    public System.Drawing.Image SignPic;

    public ESSignature()
    {
        SignId = 0;
        UserId = 0;
        SignDesc = "";
        SignatureName = "";
        SignatureFilePath = "";
        SignPic = null;
    }

    /// <summary>
    /// Rows are only materialised from queries, so a refresh just marks the item as persisted.
    /// </summary>
    internal override void RefreshByDB_()
    {
        ExistsInDB = true;
    }
}


public class ESSignatures : BOList<ESSignature>{ }

/// <summary>
/// ES_Signature 表对应仓库类
/// </summary>
public class ESSignatureRepo : BOSet
{
    /// <summary>
    /// Filled from row 0 of MainTable whenever the base class asks for the current item through
    /// GetBO_.
    /// </summary>
    private ESSignature _BO = new ESSignature();

    public ESSignatureRepo()
    {
        Init_();
    }

    protected override void GetBO_()
    {
        _BO = getER(0);
    }

    protected override void Init_()
    {
        this.SetMainTable("ES_Signature", "", "", "", "", "");

        this.AddFldInMain("SignId", ESDataTypes.ESInt, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("UserId", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("SignatureName", ESDataTypes.ESVarChar, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("SignDesc", ESDataTypes.ESVarChar, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("SignatureFile", ESDataTypes.ESBlob, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("UpdTime", ESDataTypes.ESDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
    }


    /// <summary>
    /// Returns every signature of one user, ordered by SignId, and writes each blob to a file in
    /// the working directory as a side effect.
    /// </summary>
    public ESSignatures GetUserSign(int userId)
    {
        ESSignatures retSet = new ESSignatures();

        MainTable.ClearValuesAndFilter();
        MainTable.SetFilter("userId", userId, "=", null);
        ESSignature tmpBo;
        // All blobs share this directory, so the file name comes only from SignatureName.
        string sDirName = DBHelper.GetKKWkDir(m_oConnState, "");

        bool bNull = false;

        IESRecordset oRs = MainTable.GetRs(false, "SignId,UserId,SignDesc,SignatureName,SignatureFile", "SignId", 0, false, false, false);
        if (oRs == null)
            throw new ESProgException(MainTable.ErrDescription);
        while (!oRs.eof)
        {
            tmpBo = new ESSignature();
            tmpBo.SignId = oRs.get_fieldsInt("SignId");
            tmpBo.UserId = oRs.get_fieldsInt("UserId");
            tmpBo.SignDesc = oRs.get_fieldsText("SignDesc");
            tmpBo.SignatureName = oRs.get_fieldsText("SignatureName");
            tmpBo.SignatureFilePath = sDirName + Path.DirectorySeparatorChar + tmpBo.SignatureName;
            oRs.ReadBlobToFile("SignatureFile", tmpBo.SignatureFilePath, ref bNull);
            // A null blob writes no usable file, so the path is blanked and callers can test for
            // an empty string.
            if (bNull) tmpBo.SignatureFilePath = "";
            retSet.Add(tmpBo);
            oRs.MoveNext();
        }

        // The filter is cleared on the normal path so the next call on the shared MainTable is not
        // restricted to this user.
        MainTable.ClearFilter();

        return retSet;
    }

    /// <summary>
    /// Takes a comma-separated id list and returns at most one signature per user, keyed by UserId.
    /// </summary>
    public Dictionary<int, ESSignature> GetUserSign(string userIds)
    {
        List<string> ids = new List<string>();
        foreach (string sId in (userIds ?? "").Split(','))
        {
            int nId;
            // Entries that are not integers are dropped and the rest are re-formatted, so only
            // digits reach the SQL. For example, " 3, x,7" becomes "3,7".
            if (Int32.TryParse(sId.Trim(), out nId))
                ids.Add(nId.ToString());
        }
        // With no valid ids, no query runs and an empty dictionary comes back.
        if (ids.Count == 0)
            return new Dictionary<int, ESSignature>();
        // The subquery keeps the lowest SignId for each user, so each listed user yields their
        // first saved signature.
        string sSql = string.Format("select SignId,UserId,SignatureName,SignatureFile from ES_Signature where SignId in (select min(SignId) from ES_Signature where UserId in ({0}) group by userId)", string.Join(",", ids));

        ESSignature tmpBo;

        IESRecordset oRs = m_oDba.ExecQuery(sSql, null);
        string sDirName = DBHelper.GetKKWkDir(m_oConnState, "");


        Dictionary<int, ESSignature> retSet = new Dictionary<int, ESSignature>();
        bool bNull = false;

        if (oRs == null)
            throw new ESProgException(MainTable.ErrDescription);
        while (!oRs.eof)
        {
            tmpBo = new ESSignature();
            tmpBo.SignId = oRs.get_fieldsInt("SignId");
            tmpBo.UserId = oRs.get_fieldsInt("UserId");
            tmpBo.SignatureName = oRs.get_fieldsText("SignatureName");
            tmpBo.SignatureFilePath = sDirName + Path.DirectorySeparatorChar + tmpBo.SignatureName;
            oRs.ReadBlobToFile("SignatureFile", tmpBo.SignatureFilePath, ref bNull);
            if (bNull) tmpBo.SignatureFilePath = "";
            // The guard keeps the first row for a UserId, so a repeated user cannot make Add
            // throw.
            if (!retSet.ContainsKey(tmpBo.UserId))
                retSet.Add(tmpBo.UserId, tmpBo);
            oRs.MoveNext();
        }

        return retSet;
    }

    /// <summary>
    /// Copies one row of MainTable into a new item; the blob and file path are not loaded here.
    /// </summary>
    private ESSignature getER(int row = 0)
    {
        ESSignature r = new ESSignature();
        r.ExistsInDB = true;

        r.SignId = MainTable.GetFldValue<int>("SignId", row);
        r.UserId = MainTable.GetFldValue<int>("UserId", row);
        r.SignDesc = MainTable.GetFldValue<string>("SignDesc", row);
        r.SignatureName = MainTable.GetFldValue<string>("SignatureName", row);

        return r;
    }

    /// <summary>
    /// The blob column is filled from the file at SignatureFilePath, so that file must exist before
    /// Save.
    /// </summary>
    private void SetProperty(ESSignature er)
    {
        ClearValues();

        MainTable.SetFldValue("SignId", er.SignId);
        MainTable.SetFldValue("UserId", er.UserId);
        MainTable.SetFldValue("SignDesc", er.SignDesc);
        MainTable.SetFldValue("SignatureName", er.SignatureName);
        
        MainTable.SetFldBlob("SignatureFile", er.SignatureFilePath);
    }

    /// <summary>
    /// The new id is written into x and also returned through id, so the caller can use it without
    /// re-reading.
    /// </summary>
    public bool Save(ESSignature x, ref int id)
    {
        x.SignId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdSignId, 1);
        id = x.SignId;

        // SetProperty clears the values again itself, so the call order here has no effect on the
        // result.
        ClearValues();
        SetProperty(x);
        return Add(true, "", true);
    }

    public bool Delete(int SignId)
    {
        bool bBeginTran = false;
        try
        {
            MainTable.SetFilter("SignId", SignId, "=", null);
            // A failed lookup returns false, while a missing row returns true, so deleting an
            // absent id counts as success.
            if (!MainTable.GetOne("", false))
                return false;
            if (MainTable.RecordNum == 0) return true;
            // The transaction starts only after the row is known to exist. The finally block calls
            // EndTrans with whatever flag BeginTrans set.
            BeginTrans(ref bBeginTran);
            if (!Delete(false, false, true)) return false;
            return CommitTrans(ref bBeginTran);
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            EndTrans(bBeginTran);
        }
    }

    private bool bRoleAdmin()
    {
        // True only for application numbers 2 and 3.
        bool bRetVal = (m_oConnState.loginInfo.appNo == 2 || m_oConnState.loginInfo.appNo == 3);
        return bRetVal;
    }

    /// <summary>
    /// Only the UserId column is written, so this moves a signature to another user and leaves
    /// every other column as stored.
    /// </summary>
    public bool Update(ESSignature x)
    {
        bool bBeginTran = false;
        try
        {
            ClearValues();
            MainTable.ClearValuesAndFilter();
            MainTable.SetFilter("SignId", x.SignId, "=", null);
            if (!MainTable.GetOne("", false))
                return false;
            if (MainTable.RecordNum == 0) return true;
            MainTable.SetFldValue("UserId", x.UserId);

            BeginTrans(ref bBeginTran);
            // The last argument limits the update to UserId. With no catch block, exceptions
            // propagate after EndTrans runs.
            if (!MainTable.Update2DB(-1, "", "UserId"))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            return CommitTrans(ref bBeginTran);
        }
        finally
        {
            EndTrans(bBeginTran);
        }
    }
}
