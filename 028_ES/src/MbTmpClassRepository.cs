/*
 * Maps MbTmpClass objects to rows of ES_MbTmpClass through BOSet's MainTable. Init_ declares the
 * columns, ReadItem and WriteItem copy values between a row and an object, and GetAll, GetOne and
 * Save each clear values and filters before touching the table. Save runs inside a transaction and
 * chooses insert or update from ExistsInDB. The Icon column is a blob filled from a file path that
 * WriteItem resolves.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.IO;

public class MbTmpClassRepository : BOSet
{
    protected override void Init_()
    {
        MainTable.SetTableName("ES_MbTmpClass", "", "");
        MainTable.AddField("ClassId", ESDataTypes.FInt, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("FolderName", ESDataTypes.FString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("IconProp", ESDataTypes.FString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        MainTable.AddField("Icon", ESDataTypes.FBlob, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, ".png", false, false, false);
        MainTable.AddField("UpdTime", ESDataTypes.FTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
    }
    // constructor
    public MbTmpClassRepository()
    {
        Init_();
    }

    public MbTmpClassRepository(CESTypeConnState argCnnT)
        : this()
    {
        Connect(argCnnT, "", "");
    }

    #region private methods ================================================================================
    /// <summary>
    /// iRec selects the row of the current result. GetOne relies on the default of 0.
    /// </summary>
    private MbTmpClass ReadItem(int iRec = 0)
    {
        var oThis = new MbTmpClass();
        oThis.ClassId = MainTable.GetFldValue<int>("ClassId", iRec, false);
        oThis.ClassId_0 = oThis.ClassId;
        // Existence is inferred from the key, so a row read with ClassId 0 or below is treated as
        // new by Save.
        oThis.ExistsInDB = oThis.ClassId > 0;
        oThis.FolderName = MainTable.GetFldValue<string>("FolderName", iRec, false);
        // Icon takes the field's source via GetFldSource rather than its value.
        oThis.Icon = MainTable.GetFldSource("Icon", iRec).ToString();
        oThis.IconProp = MainTable.GetFldValue<string>("IconProp", iRec, false);
        return oThis;
    }

    private void WriteItem(MbTmpClass x, string strIconPath = "")
    {
        MainTable.SetFldValue("ClassId", x.ClassId);
        MainTable.SetFldValue("FolderName", x.FolderName);
        // A path is derived only when the caller gives none and the item has an Icon.
        if (string.IsNullOrWhiteSpace(strIconPath) && !string.IsNullOrWhiteSpace(x.Icon))
        {
            if (x.Icon.StartsWith("chart/"))
            {
                // The work directory is cut at its first "/chart/" segment and the icon path is
                // appended. With workDir "/srv/app/chart/tmp" and Icon "chart/a.png", this yields
                // "/srv/app/chart/a.png". If the segment is missing, IndexOf returns -1 and
                // Substring throws, which Save's catch turns into an error.
                strIconPath = st.loginInfo.workDir.Substring(0, st.loginInfo.workDir.IndexOf(Path.DirectorySeparatorChar + "chart" + Path.DirectorySeparatorChar))
                  + Path.DirectorySeparatorChar + x.Icon.Replace('/', Path.DirectorySeparatorChar);
            }
            else
            {
                // Any other icon path is used as given, with forward slashes converted to the
                // platform separator.
                strIconPath = x.Icon.Replace('/', Path.DirectorySeparatorChar);
            }
        }
        MainTable.SetFldBlob("Icon", strIconPath);
        MainTable.SetFldValue("IconProp", x.IconProp);
    }
    #endregion
    #region public methods =================================================================================
    public List<MbTmpClass> GetAll()
    {
        var ret = new List<MbTmpClass>();
        ClearValuesAndFilter();
        // On failure the error is copied and an empty list is returned, so callers must check the
        // error to tell a failure from no rows.
        if (!MainTable.GetList(false, "", ""))
        {
            this.SetErr(MainTable.ErrInfo);
            return ret;
        }
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            ret.Add(this.ReadItem(i));
        }
        return ret;
    }

    public MbTmpClass GetOne(int classId)
    {
        MbTmpClass ret = new MbTmpClass();
        ClearValuesAndFilter();
        MainTable.SetFilter("ClassId", classId);
        // Returns null without recording an error here, whether the row is missing or the read
        // failed.
        if (!MainTable.GetOne())
        {
            return null;
        }
        ret = this.ReadItem();
        return ret;
    }

    public bool Save(MbTmpClass x)
    {
        bool isBegined = false;
        try
        {
            this.BeginTrans(ref isBegined);
            this.ClearValuesAndFilter();
            this.WriteItem(x);
            if (!x.ExistsInDB)
            {
                if (!this.MainTable.Add2DB())
                {
                    this.SetErr(MainTable.ErrInfo);
                    // Returning here skips CommitTrans. The finally block still calls EndTrans
                    // with isBegined.
                    return false;
                }
            }
            else
            {
                this.MainTable.SetFldValue("ClassId", x.ClassId, x.ClassId);
                if (!this.MainTable.Update2DB())
                {
                    this.SetErr(this.MainTable.ErrInfo);
                    return false;
                }
            }
            if (!CommitTrans(ref isBegined))
            {
                return false;
            }
            // Set only after a successful commit, so a failed save leaves the item marked new and
            // a retry inserts again.
            x.ExistsInDB = true;
            return true;
        }
        catch (Exception ex)
        {
            this.SetErr("Error in MbTmpClass.Save: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(isBegined);
        }
    }
    #endregion

}
