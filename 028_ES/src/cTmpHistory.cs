/*
 * Keeps history snapshots of a template, each row holding an id, the template's RtId and two blob
 * columns for the template file and its CSS. cTmpHistory is the in-memory row, and cTmpHistoryRepo
 * maps it to ES_TmpHistory. The repository reads rows by template or by id, and saves by inserting
 * or updating depending on ExistsInDB. New ids come from the system id sequence, and RefreshByDB_
 * marks an inserted object as stored so the next save updates it. GetFile extracts the stored file
 * blob into the working directory, and SaveFile writes both blobs.
 */
using System;
using System.Collections.Generic;

using System.Xml;
using System.IO;

using CLDBCommon;

public class cTmpHistory : BOItem
{
    #region public Attribute

    public int Id= 0;
    internal int m_iOldid = 0;
    /// <summary>
    /// Called after a successful insert. It keeps the current Id as the old id and sets ExistsInDB,
    /// which makes a later Save take the update path.
    /// </summary>
    internal override void RefreshByDB_()
    {
        m_iOldid = Id;
        ExistsInDB = true;
    }
    public string RtId = "";
    public string TmpFile = "";
    public string Css = "";
    #endregion
}
public class cTmpHistoryRepo:BOSet
{
    #region Attribute
    internal XmlDocument m_xmlDoc = new System.Xml.XmlDocument();
    #endregion
    #region Constructor
    public  cTmpHistoryRepo()
    {
        Init_();
    }
    #endregion
    public void Connect(
        CESTypeConnState st,
		string otherDB = "",
        string localDbKey = "")
   {
        base.Connect(st);
   }
    protected override void Init_()
    {
        SetMainTable("ES_TmpHistory", "ES_TmpHistory");
        AddFldInMain("Id", ESDataTypes.esInt, "", "", 0, true);
        AddFldInMain("RtId", ESDataTypes.esString, "", "", 0);
        AddFldInMain("TmpFile", ESDataTypes.esBlob, "", "", 0);
        AddFldInMain("Css", ESDataTypes.esBlob, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, false);
        AddFldInMain("CreUId", ESDataTypes.esInt, "", "", 0);
        AddFldInMain("CreUName", ESDataTypes.esString, "", "", 50);
        AddFldInMain("CreTime", ESDataTypes.esDateTime, "", "", 0);
    }
    protected override void GetBO_()
    {
        throw new NotImplementedException();
    }
    protected override void SetBO_()
    {
        throw new NotImplementedException();
    }
    #region Private Functions
    /// <summary>
    /// Reads record iDbRecordIdx of the loaded main table. The default 0 serves GetOne, which loads
    /// a single record.
    /// </summary>
    private cTmpHistory ConvertFromDb2BO( int iDbRecordIdx = 0)
    {
        cTmpHistory bo = new cTmpHistory();
        bo.Id = MainTable.GetFldValue <int>("Id", iDbRecordIdx);
        bo.RtId = MainTable.GetFldValue <string>("RtId", iDbRecordIdx);
        bo.TmpFile = MainTable.GetFldValue <string>("TmpFile", iDbRecordIdx);
        bo.Css = MainTable.GetFldValue <string>("Css", iDbRecordIdx);
        bo.CreUid = MainTable.GetFldValue <int>("CreUid", iDbRecordIdx);
        bo.CreUName = MainTable.GetFldValue <string>("CreUName", iDbRecordIdx);
        bo.CreTime = MainTable.GetFldValue <DateTime>("CreTime", iDbRecordIdx);

        return bo;
    }

    private void ConvertFromBO2Db(cTmpHistory bo, int iDbRecordIdx = 0)
    {
        MainTable.SetFldValue("Id", bo.Id, iDbRecordIdx );
        MainTable.SetFldValue("RtId", bo.RtId, iDbRecordIdx );
        MainTable.SetFldValue("TmpFile", bo.TmpFile, iDbRecordIdx );
        MainTable.SetFldValue("Css", bo.Css, iDbRecordIdx );
        MainTable.SetFldValue("CreUid", bo.CreUid, iDbRecordIdx );
        MainTable.SetFldValue("CreUName", bo.CreUName, iDbRecordIdx );
        MainTable.SetFldValue("CreTime", bo.CreTime, iDbRecordIdx );
    }
    #endregion

    public List<cTmpHistory> GetAll(string rtId)
    {
        try
        {
            // ClearValuesAndFilter drops values and filters left from an earlier call, so only the
            // RtId filter applies. A load failure is thrown and then recorded by the catch, giving
            // null. No matching rows give an empty list.
            ClearValuesAndFilter();
            MainTable.SetFilter("RtId", rtId);
            bool bRes = GetList();
            if (!bRes)
            {
                ThrowError(ErrInfo);
            }

            List<cTmpHistory> hs = new List<cTmpHistory>();
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                hs.Add(ConvertFromDb2BO(i));
            }
            return hs;
        }
        catch(Exception ex)
        {
            SetErr("Error in cTmpHistory.GetAll:" + ex.Message, 
                CESEnum_ErrType.Customed);
            return null;
        }
    }
    public cTmpHistory GetOne(int id)
    {
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("Id", id);
            bool bRes = GetOne();
            if (!bRes)
            {
                ThrowError(ErrInfo);
            }
            return ConvertFromDb2BO();
        }
        catch (Exception ex)
        {
            SetErr("Error in cTmpHistoryRepo.GetOne:" + ex.Message,
                CESEnum_ErrType.Customed);
            return null;
        }
    }
    public bool Save(ref cTmpHistory history)
    {
        bool isStartTrans = false;
        try
        {
            ClearValuesAndFilter();
            // BeginTrans reports through isStartTrans whether it opened a transaction here, and
            // finally hands that flag to EndTrans.
            BeginTrans(ref isStartTrans);
            if (!history.ExistsInDB)
            {
                newTmpHistory(history);
            }
            else
            {
                UpdTmpHistory(history);
            }
            return CommitTrans(ref isStartTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in cTmpHistoryRepo.Save:" + ex.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(isStartTrans);
        }
    }
    private void newTmpHistory(cTmpHistory history)
    {
        // The id is fetched and assigned before the row is written, so the caller's object carries
        // the new id. RefreshByDB_ runs only after Add succeeds.
        int iId = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdTmpHistoryId);
        history.Id = iId;
        
        ConvertFromBO2Db(history);

        if (!Add())
        {
            ThrowError(ErrInfo);
        }
        history.RefreshByDB_();
    }
    private void UpdTmpHistory(cTmpHistory history)
    {
        ConvertFromBO2Db(history);

        if (!Update())
        {
            ThrowError(history.ErrInfo);
        }
    }
    public bool Delete(int id)
    {
        bool isStartTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref isStartTrans);
            MainTable.SetFilter("Id", id);
            // Removes the rows matching the Id filter inside a transaction. A failed commit
            // returns false without raising an error here.
            bool bRes = Delete(true, false);
            if (!bRes)
            {
                ThrowError(ErrInfo);
            }
            bRes = CommitTrans(ref isStartTrans);
            if (!bRes)
            {
                return false;
            }
            return true;

        }
        catch (Exception ex)
        {
            SetErr("Error in cTmpHistoryRepo.Delete:" + ex.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(isStartTrans);
        }
    }
    public bool GetFile(cTmpHistory history,ref string fileName)
    {
        // Builds the target path as the working directory plus RtId.xlsx and creates that file's
        // directory if it is missing. The TmpFile blob is taken from the record MainTable
        // currently holds, so a record must be loaded first, for example by GetOne. Only
        // history.RtId is used from the parameter.
        string wkDir = DBHelper.GetKKWkDir(m_oConnState);
        string file = Pubfunc.FileSpec(wkDir, history.RtId + ".xlsx");
        string tmpDir = "";
        Pubfunc.GetPureFileName(file, ref tmpDir);
        if (!string.IsNullOrEmpty(tmpDir) && !Directory.Exists(tmpDir))
        {
            Directory.CreateDirectory(tmpDir);
        }
        MainTable.SourceFilePath = wkDir;
        //读取历史表单文件到工作目录下
        string file1 = MainTable.GetFldSource("TmpFile");
        if (string.IsNullOrEmpty(file1))
        {
            SetErr(52805, history.RtId);
            return false;
        }
        // When the extracted file has a different path, any existing file at the target is deleted
        // first, because File.Move fails if the destination exists. On success, fileName is always
        // the working-directory RtId.xlsx path.
        if (file1 != file)
        {
            if (File.Exists(file))
            {
                File.Delete(file);
            }
            File.Move(file1, file);
        }
        fileName = file;
        return true;
    }
    public bool SaveFile(cTmpHistory history, string fileName, string css)
    {
        // An empty fileName is treated as nothing to save and reports success without opening a
        // transaction.
        if(string.IsNullOrEmpty(fileName))
        {
            return true;
        }
        ClearValues();
        bool isStartTrans = false;
        try
        {
            BeginTrans(ref isStartTrans);
            if (!string.IsNullOrEmpty(fileName))
            {
                MainTable.ClearValues();
                // Id and RtId receive the same value as both new and key value, so the key itself
                // is not changed by this update.
                MainTable.SetFldValue("Id", history.Id, history.Id);
                MainTable.SetFldValue("RtId", history.RtId, history.RtId);
                MainTable.SetFldBlob("TmpFile", fileName);
                MainTable.SetFldBlob("Css", css);
                // Css is written before TmpFile. If the Css update fails, the method returns false
                // without committing. A TmpFile failure is raised and recorded by a catch below.
                if (!MainTable.Update2DB(-1, "", "Css"))
                {
                    return false;
                }
                if (!MainTable.Update2DB(-1, "", "TmpFile"))
                {
                    ThrowError(MainTable.ErrInfo);
                }
            }
            return CommitTrans(ref isStartTrans);
        }
        catch (ESCustomedException ex)
        {
            // ESCustomedException is caught first so its own error is stored unchanged. Other
            // exceptions get a message prefixed with the method name.
            SetErr(ex);
            return false;
        }
        catch (Exception ex)
        {
            SetErr("Error in cTmp.SaveFile: " + ex.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(isStartTrans);
        }
    }
}
