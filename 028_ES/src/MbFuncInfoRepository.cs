/*
 * Maps mobile function records between the ES_MbFunc table and MbFuncInfo objects, together with
 * each function's watermark rows in the ES_TmpWaterMarking sub-table. Init_ declares the columns
 * once, from the constructor. Most reads clear the filters, set one, query MainTable and copy each
 * row out through FillFrom, then optionally load watermark rows and attach them with FillWM.
 * Writes go the other way through FillTo and FillToSubTable_WaterMarking inside a transaction, and
 * deletes cascade to the function's list, scenarios and watermark rows. ToXml exports a function
 * with its list, scenarios, KPIs and template properties, and FromXml rebuilds them under a new
 * template id.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using CLDBCommon;
using ESBasic;

/// <summary>
/// Every public method reuses the same MainTable and sub-table buffers. Each call therefore clears
/// values and filters before setting its own, and rows must be copied out before another query runs
/// on the same instance.
/// </summary>
public class MbFuncInfoRepository : BOSet
{
    /// <summary>
    /// Declares the main table's columns and the watermark sub-table. FillFrom, FillTo and the
    /// update field list in Save must use these same column names.
    /// </summary>
    protected override void Init_()
    {
        MainTable.SetTableName("ES_MbFunc", "ES_v_MbFunc", "");
        // FuncId is the only field given a system id source (SysIdMbFuncId). Save relies on Add2DB
        // filling it in on insert and reads it back afterwards.
        MainTable.AddField("FuncId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.SysIdMbFuncId, false);
        MainTable.AddField("FuncNo", ESDataTypes.VarChar, this.GetDisplayName(Enum_DispName.ES_WebApi_WebApiId), "", 0);
        MainTable.AddField("FuncName", ESDataTypes.VarChar, this.GetDisplayName(Enum_DispName.ES_WebApi_WebApiName), "", 0);
        // Alternate key over FuncNo and FuncName. GetMbFuncNo generates FuncNo values for imported
        // functions.
        MainTable.AddAk("FuncNo,FuncName", 0);
        MainTable.AddField("LinkType", ESDataTypes.Int, "", "", 0);
        MainTable.AddField("LinkId", ESDataTypes.VarChar, "", "", 0);
        MainTable.AddField("OpType", ESDataTypes.Int, "", "", 0);
        MainTable.AddField("Version", ESDataTypes.Int, "", "", 0);
        MainTable.AddField("ListId", ESDataTypes.Int, "", "", 0);
        // LinkName, ClassId, ClassName, Path, LinkUserName and QryOnly are declared with the
        // trailing true flag, and FillTo never writes any of them; they are only read back through
        // FillFrom.
        MainTable.AddField("LinkName", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddField("ClassId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddField("ClassName", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddField("Path", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddField("MpId", ESDataTypes.Int, "", "", 0);
        // Icon is an image-file field whose source value FillFrom reads with GetFldSource. ToXml
        // treats that source as a file path and embeds the file as base64.
        MainTable.AddField("Icon", ESDataTypes.ImageFile, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, ".png");
        MainTable.AddField("UpdTime", ESDataTypes.DateTime, "", "", 0);
        MainTable.AddField("Enable", ESDataTypes.Int, "", "", 0);
        MainTable.AddField("DirectFill", ESDataTypes.Int, "", "", 0);
        MainTable.AddField("DirectFillName", ESDataTypes.VarChar, "", "", 0);
        MainTable.AddField("IsOuterLink", ESDataTypes.Int, "", "", 0);
        MainTable.AddField("LinkUserId", ESDataTypes.Int, "", "", 0);
        MainTable.AddField("LinkUserName", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddField("Visitor", ESDataTypes.Int, "", "", 0);
        MainTable.AddField("WaterMarkingUseType", ESDataTypes.Int, "", "", 0);
        MainTable.AddField("WaterMarkingUseRange", ESDataTypes.VarChar, "", "", 0);
        MainTable.AddField("IconProp", ESDataTypes.VarChar, "", "", 0);
        MainTable.AddField("QryOnly", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddField("PrtCfg", ESDataTypes.VarChar, "", "", 0);
        MainTable.AddField("ApplyConditionFormat", ESDataTypes.Int, "", "", 0);

        // One-to-many watermark sub-table. A function's rows are matched where RtId equals the
        // function's LinkId, and UseFor separates app rows from other uses. The row with an empty
        // RtId is the one GetOneDetail reads when the use type is system.
        this.AddSubTable("ES_TmpWaterMarking", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many);
        // RtId, SheetId and UseFor carry the trailing true flag. FillToSubTable_WaterMarking sets
        // exactly these three with a second value argument.
        this.AddFldInSub("ES_TmpWaterMarking", "RtId", ESDataTypes.VarChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
        this.AddFldInSub("ES_TmpWaterMarking", "SheetId", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        this.AddFldInSub("ES_TmpWaterMarking", "WaterMarkingStyle", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TmpWaterMarking", "WaterMarkingContent", ESDataTypes.VarChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        this.AddFldInSub("ES_TmpWaterMarking", "WaterMarkingFontName", ESDataTypes.VarChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        this.AddFldInSub("ES_TmpWaterMarking", "WaterMarkingFontSize", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TmpWaterMarking", "WaterMarkingFontColor", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TmpWaterMarking", "WaterMarkingAngle", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        // The image column holds base64 text. FillWM writes it out to a file, and
        // FillToSubTable_WaterMarking reads a file back into base64.
        this.AddFldInSub("ES_TmpWaterMarking", "WaterMarkingImage", ESDataTypes.ImageFile, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", false);
        this.AddFldInSub("ES_TmpWaterMarking", "WaterMarkingImageFormat", ESDataTypes.VarChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TmpWaterMarking", "WaterMarkingOpacity", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TmpWaterMarking", "WaterMarkingPosition", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TmpWaterMarking", "UseFor", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        this.AddFldInSub("ES_TmpWaterMarking", "UpdTime", ESDataTypes.DateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TmpWaterMarking", "ImgWidth", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TmpWaterMarking", "ImgHeight", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
    }

    /// <summary>
    /// Only builds the schema and makes no connection. Use the other constructor, or call Connect,
    /// before querying.
    /// </summary>
    public MbFuncInfoRepository():base()
    {
        this.Init_();
    }

    public MbFuncInfoRepository(CESTypeConnState dba):this()
    {
        this.Connect(dba);
    }

    /// <summary>
    /// Copies row j of MainTable into a new MbFuncInfo after a GetList or GetOne. Integer flags
    /// become true only when they equal 1, so a stored 2 or -1 reads as false. ListId lands in
    /// FormList and QryOnly in RtQryOnly.
    /// </summary>
    private MbFuncInfo FillFrom(int j = 0)
    {
        MbFuncInfo x = new MbFuncInfo();
        x.FuncId = MainTable.GetFldValue<int>("FuncId", j);
        x.FuncNo = MainTable.GetFldValue<String>("FuncNo", j);
        x.FuncName = MainTable.GetFldValue<String>("FuncName", j);
        x.LinkType = MainTable.GetFldValue<int>("LinkType", j);
        x.LinkId = MainTable.GetFldValue<String>("LinkId", j);
        x.OpType = MainTable.GetFldValue<int>("OpType", j);
        x.Version = MainTable.GetFldValue<int>("Version", j);
        x.FormList = MainTable.GetFldValue<int>("ListId", j);
        x.LinkName = MainTable.GetFldValue<String>("LinkName", j);
        x.ClassId = MainTable.GetFldValue<int>("ClassId", j);
        x.ClassName = MainTable.GetFldValue<String>("ClassName", j);
        x.Path = MainTable.GetFldValue<String>("Path", j);
        x.MpId = MainTable.GetFldValue<int>("MpId", j);
        x.Icon = MainTable.GetFldSource("Icon", j).ToString();
        x.Enable = MainTable.GetFldValue<int>("Enable", j) == 1;
        x.DirectFill = MainTable.GetFldValue<int>("DirectFill", j) == 1;
        x.DirectFillName = MainTable.GetFldValue<String>("DirectFillName", j);
        x.IsOuterLink = MainTable.GetFldValue<int>("IsOuterLink", j) == 1;
        x.LinkUserId = MainTable.GetFldValue<int>("LinkUserId", j);
        x.LinkUserName = MainTable.GetFldValue<String>("LinkUserName", j);
        x.Visitor = MainTable.GetFldValue<int>("Visitor", j) == 1;
        x.WaterMarkingUseType = (CESEnum_WaterMarkingUseType)MainTable.GetFldValue<int>("WaterMarkingUseType", j);
        // A use range is kept only while watermarking is in use. With noUse the range is forced to
        // an empty string, whatever the column holds.
        if (x.WaterMarkingUseType == CESEnum_WaterMarkingUseType.noUse)
        {
            x.WaterMarkingUseRange = "";
        }
        else
        {
            x.WaterMarkingUseRange = MainTable.GetFldValue<String>("WaterMarkingUseRange", j);
        }

        x.RtQryOnly = MainTable.GetFldValue<int>("QryOnly", j) == 1;
        x.IconProp = MainTable.GetFldValue<String>("IconProp", j);
        x.PrtCfg = MainTable.GetFldValue<String>("PrtCfg", j);

        x.ApplyConditionFormat = MainTable.GetFldValue<int>("ApplyConditionFormat", j) == 1;

        return x;
    }

    /// <summary>
    /// Builds a MbFuncInfo from row j of a GetRecent query on ES_v_WxFuncRecent. It fills the
    /// object fields (ObjType, Id, Name, RtId, QryId) rather than FuncId or LinkId, which are not
    /// set here. ClassId is forced to 0 and ClassName to empty.
    /// </summary>
    private MbFuncInfo FillFrom(DBQry x, int j = 0)
    {
        MbFuncInfo y = new MbFuncInfo();
        y.ObjType = x.GetFldValue<int>("ObjType", j);
        y.Id = x.GetFldValue<int>("ObjId", j);
        y.Name = x.GetFldValue<String>("ObjName", j);
        y.ClassId = 0;
        y.ClassName = "";
        y.RtId = x.GetFldValue<String>("RtId", j);
        y.QryId = x.GetFldValue<int>("QryId", j);
        y.RtQryOnly = x.GetFldValue<int>("QryOnly", j)==1;
        y.FuncNo = x.GetFldValue<String>("FuncNo", j);
        y.FuncName = x.GetFldValue<String>("FuncName", j);
        y.Icon = x.GetFldSource("Icon", j).ToString();
        y.DirectFill = x.GetFldValue<int>("DirectFill", j) == 1;
        y.DirectFillName = x.GetFldValue<String>("DirectFillName", j);
        y.IconProp = x.GetFldValue<String>("IconProp", j);
        // W becomes true for any positive value, unlike the ==1 tests used for the other flags.
        y.W = x.GetFldValue<int>("W", j) > 0;

        return y;
    }

    /// <summary>
    /// Attaches watermark rows already loaded into the sub-table to each function whose LinkId
    /// equals a row's RtId. Every matching row is applied in order, so when two rows match, the
    /// later one wins. Functions with no match are left untouched.
    /// </summary>
    private void FillWM(ref List<MbFuncInfo> objs)
    {
        BOTable tab = null;
        tab = this.SubTable("ES_TmpWaterMarking");
        // With no loaded rows there is nothing to attach, and every function keeps its existing
        // ESWaterMarking.
        if (tab.RecordNum == 0)
        {
            return;
        }

        foreach (var f in objs)
        {
            for (int i = 0; i < tab.RecordNum; i++)
            {
                if (f.LinkId != tab.GetFldValue<String>("RtId", i))
                {
                    continue;
                }

                this.FillWM(f, tab, i);
            }
        }
    }

    /// <summary>
    /// Attaches row i of the loaded sub-table to one function. When the last sub-table query
    /// returned no rows, it sets ESWaterMarking to null instead, which is how GetOneDetail shows
    /// that no watermark is stored.
    /// </summary>
    private void FillWM(ref MbFuncInfo obj, int i = 0)
    {
        BOTable tab = null;
        tab = this.SubTable("ES_TmpWaterMarking");
        if (tab.RecordNum == 0)
        {
            obj.ESWaterMarking = null;
            return;
        }

        this.FillWM(obj, tab, i);
    }

    /// <summary>
    /// Builds a new ESWaterMarking from row i and replaces obj's watermark with it. The font colour
    /// is stored as a packed ARGB integer. The image column is written out to a file because the
    /// object keeps only ImagePath.
    /// </summary>
    private void FillWM(MbFuncInfo obj, BOTable tab, int i = 0)
    {
        String s;
        ESWaterMarking item = new ESWaterMarking();
        item.RtId = tab.GetFldValue<String>("RtId", i);
        item.SheetId = tab.GetFldValue<int>("SheetId", i);
        item.UseFor = (CESEnum_WaterMarkingUseFor)tab.GetFldValue<int>("UseFor", i);
        item.WaterMarking.Type = tab.GetFldValue<int>("WaterMarkingStyle", i);
        item.WaterMarking.Word = tab.GetFldValue<String>("WaterMarkingContent", i);
        item.WaterMarking.FontName = tab.GetFldValue<String>("WaterMarkingFontName", i);
        item.WaterMarking.FontSize = tab.GetFldValue<int>("WaterMarkingFontSize", i);
        item.WaterMarking.Angle = tab.GetFldValue<int>("WaterMarkingAngle", i);
        item.WaterMarking.Opacity = tab.GetFldValue<int>("WaterMarkingOpacity", i);
        // Inverse of the ToArgb call in FillToSubTable_WaterMarking; for example, -16777216
        // (0xFF000000) gives opaque black.
        item.WaterMarking.FontColor = Color.FromArgb(tab.GetFldValue<int>("WaterMarkingFontColor", i));
        item.WaterMarking.ImageFormat = tab.GetFldValue<String>("WaterMarkingImageFormat", i);
        item.WaterMarking.Position = tab.GetFldValue<int>("WaterMarkingPosition", i);
        String imagePath = tab.GetFldSource("WaterMarkingImage", i);
        if (!String.IsNullOrEmpty(imagePath))
        {
            // Each load writes a new file under m_sSourceFilePath, named from a random number with
            // ImageFormat appended as is. A format of ".png" therefore gives a name ending in
            // .png, and repeated loads create new files rather than reusing one.
            s = this.m_sSourceFilePath + Pubfunc.RandomNo() + item.WaterMarking.ImageFormat;
            ESWaterMarking.SaveBase64Image(imagePath, s);
            item.WaterMarking.ImagePath = s;
        }
        item.WaterMarking.ImgWidth = tab.GetFldValue<int>("ImgWidth", i);
        item.WaterMarking.ImgHeight = tab.GetFldValue<int>("ImgHeight", i);

        obj.ESWaterMarking = item;
    }

    #region
    /// <summary>
    /// Loads all functions, or those with a given link name, into a list. With moreInfo, the
    /// app-use watermark rows of every function are loaded in one query and matched in memory by
    /// FillWM. Returns null on either query error, and an empty list when nothing matches.
    /// </summary>
    public List<MbFuncInfo> GetList(bool moreInfo = false, String linkName = "")
    {
        this.ClearErr();
        List<MbFuncInfo> list = new List<MbFuncInfo>();

        ClearValuesAndFilter();
        // An empty linkName means no filter, so the whole table is loaded.
        if (linkName != "")
        {
            MainTable.SetFilter("linkName", linkName);
        }
        if (!MainTable.GetList())
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }

        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            list.Add(FillFrom(i));
        }

        // Skipped for an empty result, so no watermark query runs.
        if (moreInfo && list.Count > 0)
        {
            BOTable tab = this.SubTable("ES_TmpWaterMarking");
            tab.ClearValuesAndFilter();
            // Unlike GetOneDetail, this has no RtId filter and no system branch. Only app rows
            // whose RtId equals some function's LinkId end up attached.
            tab.SetFilter("UseFor", CESEnum_WaterMarkingUseFor.App);
            if (!tab.GetList())
            {
                this.SetErr(tab.ErrInfo);
                return null;
            }
            this.FillWM(ref list);
        }

        return list;
    }


    /// <summary>The mobile functions of an official account (MpId). Returns null on a query error.</summary>
    public List<MbFuncInfo> GetList(int mpId)
    {
        this.ClearErr();
        ClearValuesAndFilter();
        MainTable.SetFilter("MpId", mpId);
        if (!MainTable.GetList())
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        List<MbFuncInfo> list = new List<MbFuncInfo>();
        for (int i = 0; i < MainTable.RecordNum; i++)
            list.Add(FillFrom(i));
        return list;
    }

    /// <summary>
    /// The mobile functions the user may use (ES_v_MbFuncUser: by his or his roles' rights on their templates), in
    /// ES_MbFunc's order. Returns null on a query error.
    /// </summary>
    public List<MbFuncInfo> GetUserFuncList(int userId)
    {
        this.ClearErr();
        // Collects the permitted FuncIds from the ES_v_MbFuncUser view into a comma list, then
        // loads those rows from the main table with one IN filter.
        cESParams pars = new cESParams();
        pars.SetInt(0, "UserId", userId);
        string funcIds = "";
        // The using block disposes the recordset even on the early error return.
        using (IESRecordset rows = this.m_oDba.SelectTable("ES_v_MbFuncUser", "FuncId", pars))
        {
            if (this.m_oDba.errNumber != 0)
            {
                this.m_err.SetError(this.m_oDba.errNumber, this.m_oDba.errDescription);
                return null;
            }
            for (; !rows.eof; rows.MoveNext())
                Pubfunc.f_appItemToList(rows.get_fieldsText("FuncId"), ref funcIds, ",");
        }
        List<MbFuncInfo> list = new List<MbFuncInfo>();
        // With no permitted functions, this returns an empty list, not null, and skips the IN
        // query.
        if (funcIds == "") return list;
        ClearValuesAndFilter();
        MainTable.SetFilterIn("FuncId", funcIds);
        if (!MainTable.GetList())
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        for (int i = 0; i < MainTable.RecordNum; i++)
            list.Add(FillFrom(i));
        return list;
    }

    /// <summary>
    /// Returns the FuncIds of the user's recent entries in ES_v_WxFuncRecent, ordered by OrdNum, as
    /// a comma-separated string such as "12,7,30". On an error it sets the error state and returns
    /// an empty string, the same as having no entries, so callers must check the error state to
    /// tell the two apart.
    /// </summary>
    public string GetRecentFuncIds(int userId, int num = 4)
    {

        // A separate DBQry is used, so MainTable's loaded rows stay untouched.
        DBQry qry = new DBQry();
        qry.Connect(this.m_oConnState);
        qry.SetTableName("ES_v_WxFuncRecent");
        qry.AddField("FuncId", "", ESDataTypes.Int);
        qry.AddField("OrdNum", "", ESDataTypes.Int);
        qry.AddField("UserId", "", ESDataTypes.Int);
        qry.SetFilter("UserId", userId);
        qry.SetOrderFld("OrdNum", true);
        if (!qry.GetList(0, false, num))
        {
            this.SetErr(qry.ErrInfo);
            return "";
        }
        string fids = "";
        for (int i = 0; i < qry.RecordNum; i++)
        {
            Pubfunc.f_appItemToList(qry.GetFldValue<int>("FuncId", i).ToString(), ref fids, ",");
        }

        return fids;
    }

    /// <summary>
    /// Returns the user's most recent objects, keeping only those the user still has a row for in
    /// ES_v_BoAclUser. Both queries use their own DBQry, so MainTable is not disturbed. Returns
    /// null on a query error, and an empty list when there are no recent rows or none pass the
    /// check.
    /// </summary>
    public List<MbFuncInfo> GetRecent(int userId, int num = 4)
    {

        DBQry qry = new DBQry();
        qry.Connect(this.m_oConnState);
        qry.SetTableName("ES_v_WxFuncRecent");
        qry.AddField("ObjType", "", ESDataTypes.Int);
        qry.AddField("ObjId", "", ESDataTypes.Int);
        qry.AddField("OrdNum", "", ESDataTypes.Int);
        qry.AddField("ObjName", "", ESDataTypes.VarChar);
        qry.AddField("RtId", "", ESDataTypes.VarChar);
        qry.AddField("UserId", "", ESDataTypes.Int);
        qry.AddField("QryOnly", "", ESDataTypes.Int);
        qry.AddField("QryId", "", ESDataTypes.Int);
        qry.AddField("FuncName", "", ESDataTypes.VarChar);
        qry.AddField("FuncNo", "", ESDataTypes.VarChar);
        qry.AddField("Icon", "", ESDataTypes.ImageFile);
        qry.AddField("IconProp", "", ESDataTypes.VarChar);
        qry.AddField("DirectFill", "", ESDataTypes.Int);
        qry.AddField("DirectFillName", "", ESDataTypes.VarChar);
        qry.AddField("W", "", ESDataTypes.Int);
        qry.AddField("OpType", "", ESDataTypes.Int);

        qry.SetFilter("UserId", userId);
        qry.SetOrderFld("OrdNum", true);
        // PageSize limits the first page to num rows, so the default of 4 returns at most four
        // entries.
        qry.PageSize = num;
        if (!qry.GetFirstPage())
        {
            this.SetErr(qry.ErrInfo);
            return null;
        }
        if (qry.RecordNum <= 0)
        {
            return new List<MbFuncInfo>();
        }
        // Gathers the recent rows' ObjIds into a list for the IN filter on the access view.
        string objIds = "";
        for (int i = 0; i < qry.RecordNum; i++)
        {
            int objType = qry.GetFldValue<int>("ObjId", i);
            Pubfunc.f_appItemToList(objType.ToString(), ref objIds);
        }

        DBQry qry2 = new DBQry();
        qry2.Connect(this.m_oConnState);
        qry2.SetTableName("ES_v_BoAclUser");
        qry2.AddField("ObjId", "", ESDataTypes.Int);
        qry2.AddField("UserId", "", ESDataTypes.Int);
        qry2.SetFilter("UserId", userId);
        qry2.SetFilterIn("ObjId", objIds);
        // Only the user's rows for those ObjIds come back, so fids holds just the permitted
        // subset.
        if (!qry2.GetList(0, false, 0))
        {
            this.SetErr(qry2.ErrInfo);
            return null;
        }
        if (qry2.RecordNum <= 0)
        {
            return new List<MbFuncInfo>();
        }
        string fids = "";
        for (int i = 0; i < qry2.RecordNum; i++)
        {
            int objType = qry2.GetFldValue<int>("ObjId", i);
            Pubfunc.f_appItemToList(objType.ToString(), ref fids);
        }


        // Walks the first query again so the result keeps its OrdNum order. For example, recent
        // ObjIds 5, 8, 9 with permitted 9 and 5 give entries for 5 then 9.
        List<MbFuncInfo> list = new List<MbFuncInfo>();
        for (int i = 0; i < qry.RecordNum; i++)
        {
            int objType = qry.GetFldValue<int>("ObjId", i);
            if (Pubfunc.f_itemExists(objType.ToString(), fids))
            {
                list.Add(FillFrom(qry, i));
            }
        }

        return list;
    }

    /// <summary>
    /// True when ES_v_WxFunc holds at least one row for this RtId and user. A query error sets the
    /// error state and returns false, the same as no access.
    /// </summary>
    public bool UserHasHunc(string rtId, int userId)
    {
        cESParams pars = new cESParams();
        pars.SetText(0, "RtId", rtId);
        pars.SetInt(1, "UserId", userId);
        IESRecordset rows = this.m_oDba.SelectTable("ES_v_WxFunc", "ObjId", pars);
        if (this.m_oDba.errNumber != 0)
        {
            this.m_err.SetError(this.m_oDba.errNumber, this.m_oDba.errDescription);
            return false;
        }
        if (rows.eof)
        {
            return false;
        }

        return rows.rowCount > 0;

    }

    /// <summary>
    /// Loads one function by FuncId, with id 0 as the default. Returns null whenever
    /// MainTable.GetOne fails, carrying its error.
    /// </summary>
    public MbFuncInfo GetOne(int id = 0, bool moreInfo = false)
    {
        this.ClearErr();
        ClearValuesAndFilter();
        MainTable.SetFilter("FuncId", id);
        return GetOneDetail(moreInfo);
    }

    /// <summary>
    /// Runs GetOne with whatever filter the caller set on MainTable. With moreInfo it also loads
    /// the stored watermark: system use reads the row with an empty RtId, and any other type except
    /// noUse reads the app row keyed by the function's LinkId. A failed watermark query makes the
    /// whole call return null, not a function without a watermark.
    /// </summary>
    private MbFuncInfo GetOneDetail(bool moreInfo = false)
    {
        MbFuncInfo x = new MbFuncInfo();
        if (!MainTable.GetOne())
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        x = FillFrom(0);
        if (moreInfo && x.WaterMarkingUseType != CESEnum_WaterMarkingUseType.noUse)
        {
            BOTable tab = this.SubTable("ES_TmpWaterMarking");
            tab.ClearValuesAndFilter();
            if (x.WaterMarkingUseType == CESEnum_WaterMarkingUseType.system)
            {
                tab.SetFilter("RtId", "");
            }
            else
            {
                tab.SetFilter("RtId", x.LinkId);
                tab.SetFilter("UseFor", CESEnum_WaterMarkingUseFor.App);
            }
            if (!tab.GetOne())
            {
                this.SetErr(tab.ErrInfo);
                return null;
            }
            // Index 0 because GetOne loads a single row. If it found none, FillWM sets
            // ESWaterMarking to null.
            this.FillWM(ref x, 0);
        }

        return x;
    }

    /// <summary>
    /// Looks a function up by the id of the object it links to. DeleteFlds and ToXml reach
    /// functions this way.
    /// </summary>
    public MbFuncInfo GetFuncInfoByLinkId(String linkId = "", bool moreInfo = false)
    {
        this.ClearErr();
        ClearValuesAndFilter();
        MainTable.SetFilter("LinkId", linkId);

        return GetOneDetail(moreInfo);
    }

    /// <summary>
    /// Writes x into row j of MainTable for Add2DB or Update2DB. Booleans become 1 or 0, matching
    /// FillFrom's ==1 reads. FuncId is passed with a second value and Icon only as its source.
    /// LinkName, ClassId, ClassName, Path, LinkUserName, QryOnly and UpdTime are not written.
    /// </summary>
    private void FillTo(MbFuncInfo x, int j = 0)
    {
        MainTable.SetFldValue("FuncId", x.FuncId, x.FuncId, j);
        MainTable.SetFldValue("FuncNo", x.FuncNo, j);
        MainTable.SetFldValue("FuncName", x.FuncName, j);
        MainTable.SetFldValue("LinkType", x.LinkType, j);
        MainTable.SetFldValue("LinkId", x.LinkId, j);
        MainTable.SetFldValue("OpType", x.OpType, j);
        MainTable.SetFldValue("Version", x.Version, j);
        MainTable.SetFldValue("ListId", x.FormList, j);
        MainTable.SetFldValue("MpId", x.MpId, j);
        // The icon goes in as the field's source with an empty value. On an update it is written
        // only when Save adds Icon to the field list.
        MainTable.SetFldValue("Icon", "", j, false, x.Icon, Enum_FldValueState.normal);
        MainTable.SetFldValue("Enable", x.Enable ? 1 : 0, j);
        MainTable.SetFldValue("DirectFill", x.DirectFill ? 1 : 0, j);
        MainTable.SetFldValue("DirectFillName", x.DirectFillName, j);
        MainTable.SetFldValue("IsOuterLink", x.IsOuterLink ? 1 : 0, j);
        MainTable.SetFldValue("LinkUserId", x.LinkUserId, j);
        MainTable.SetFldValue("Visitor", x.Visitor ? 1 : 0, j);

        // The enum goes in as is, and FillFrom casts the stored integer back to
        // CESEnum_WaterMarkingUseType.
        MainTable.SetFldValue("WaterMarkingUseType", x.WaterMarkingUseType, j);
        MainTable.SetFldValue("WaterMarkingUseRange", x.WaterMarkingUseRange, j);
        MainTable.SetFldValue("IconProp", x.IconProp, j);
        MainTable.SetFldValue("PrtCfg", x.PrtCfg, j);
        MainTable.SetFldValue("ApplyConditionFormat", x.ApplyConditionFormat ? 1 : 0, j);
    }

    /// <summary>
    /// Writes a watermark into row j of the sub-table. SheetId is always 0 and the colour is packed
    /// into an ARGB integer. The image file at ImagePath is loaded, encoded to base64 in
    /// ImageFormat and stored as a blob; with no path, or an empty encoding, null is stored.
    /// </summary>
    private void FillToSubTable_WaterMarking(ESWaterMarking item, int j = 0)
    {
        BOTable tab = this.SubTable("ES_TmpWaterMarking");
        tab.SetFldValue("RtId", item.RtId, item._RtId, j);
        tab.SetFldValue("SheetId", 0, 0, j);
        tab.SetFldValue("WaterMarkingStyle", item.WaterMarking.Type, j);
        tab.SetFldValue("WaterMarkingContent", item.WaterMarking.Word, j);
        tab.SetFldValue("WaterMarkingFontName", item.WaterMarking.FontName, j);
        tab.SetFldValue("WaterMarkingFontSize", item.WaterMarking.FontSize, j);
        tab.SetFldValue("WaterMarkingFontColor", item.WaterMarking.FontColor.ToArgb(), j);
        tab.SetFldValue("WaterMarkingAngle", item.WaterMarking.Angle, j);
        if (!String.IsNullOrEmpty(item.WaterMarking.ImagePath))
        {
            // The Bitmap is kept on item.WaterMarking.Image and disposed once encoded. A missing
            // file makes the Bitmap constructor throw, and AddWaterMarking catches that.
            item.WaterMarking.Image = new Bitmap(item.WaterMarking.ImagePath);
            String base64 = ESWaterMarking.BitmapToBase64(item.WaterMarking.Image, item.WaterMarking.ImageFormat);
            if (String.IsNullOrEmpty(base64))
            {
                tab.SetFldValue("WaterMarkingImage", null, j, false, null, Enum_FldValueState.isNull);
            }
            else
            {
                tab.SetFldBlob("WaterMarkingImage", base64, j);
            }
            item.WaterMarking.Image.Dispose();
        }
        else
        {
            tab.SetFldValue("WaterMarkingImage", null, j, false, null, Enum_FldValueState.isNull);
        }
        tab.SetFldValue("WaterMarkingImageFormat", item.WaterMarking.ImageFormat, j);
        tab.SetFldValue("WaterMarkingOpacity", item.WaterMarking.Opacity, j);
        tab.SetFldValue("WaterMarkingPosition", item.WaterMarking.Position, j);
        tab.SetFldValue("UseFor", (int)item.UseFor, (int)item.UseFor, j);
        tab.SetFldValue("ImgWidth", item.WaterMarking.ImgWidth);
        tab.SetFldValue("ImgHeight", item.WaterMarking.ImgHeight);
    }

    /// <summary>
    /// Inserts x when FuncId is 0 and writes the generated id back through ref; otherwise it
    /// updates the listed columns. withWaterMarking=false leaves watermark rows alone. All steps
    /// share one transaction, and CommitTrans runs only after every step has succeeded.
    /// </summary>
    public bool Save(ref MbFuncInfo x, bool withIcon = true, bool withWaterMarking = true)//withIcon=false时表示不修改Icon字段(用于设计时变更Icon后，需要把Icon存储到数据库中时)
    {
        bool IsTrans = false;
        try
        {
            // BeginTrans sets IsTrans and the finally passes it to EndTrans, so every early return
            // still reaches EndTrans without CommitTrans having run.
            BeginTrans(ref IsTrans);
            ClearValuesAndFilter();

            FillTo(x, 0);
            if (x.FuncId == 0)//insert
            {
                // On failure the error is not set here; the finally copies it from MainTable.
                if (!MainTable.Add2DB(-1, "", true))
                {
                    return false;
                }
                // Reads back the FuncId that Add2DB assigned, so the caller's object and the steps
                // that follow see the new id. FuncFromXml2, for example, attaches scenarios to it.
                x.FuncId = MainTable.GetFldValue<int>("FuncId", 0);
            }
            else//update
            {
                // Only these columns are updated, so columns not listed, such as UpdTime, keep
                // their stored values.
                String updFlds = "FuncNo,FuncName,LinkType,LinkId,OpType,Version,ListId,MpId,Enable,DirectFill,IsOuterLink,LinkUserId,WaterMarkingUseType,WaterMarkingUseRange,DirectFillName,IconProp,PrtCfg,ApplyConditionFormat";
                updFlds += ",Visitor";
                if (withIcon)
                {
                    updFlds += ",Icon";
                }
                if (!MainTable.Update2DB(-1, "", updFlds))
                {
                    this.SetErr(MainTable.ErrInfo);
                    return false;
                }
            }

            if (withWaterMarking)
            {
                // Old app rows for the LinkId are removed first. Switching away from custom
                // therefore leaves none behind, and a custom save replaces the row rather than
                // adding a second one.
                if (!DeleteWaterMarking(x.LinkId))
                {
                    return false;
                }
                // Only custom watermarks have their own row. The system type uses the row with an
                // empty RtId, which this method does not touch.
                if (x.WaterMarkingUseType == CESEnum_WaterMarkingUseType.custom)
                {
                    if (!AddWaterMarking(x.ESWaterMarking))
                    {
                        return false;
                    }
                }
            }

            bool re = CommitTrans(ref IsTrans);
            return re;
        }
        catch (Exception ep)
        {
            // An exception becomes a custom error and a false result, and the transaction still
            // ends in the finally.
            this.SetErr("Error in MbFuncInfoRepository.Save: " + ep.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(IsTrans);
            // Picks up MainTable errors from steps that returned without calling SetErr, such as a
            // failed Add2DB.
            if (MainTable.ErrNumber != 0)
            {
                this.SetErr(MainTable.ErrInfo);
            }
        }
    }

    /// <summary>
    /// Deletes every function linked to rtId, each with its list, scenarios and watermark rows,
    /// inside one transaction. The first failure stops the loop before CommitTrans is reached.
    /// </summary>
    public bool Delete(string rtId)
    {
        bool IsTrans = false;
        try
        {
            BeginTrans(ref IsTrans);
            ClearValuesAndFilter();
            MainTable.SetFilter("LinkId", rtId);
            MainTable.GetList();

            // Rows are copied into objects before deleting, because Delete(MbFuncInfo) clears and
            // refilters MainTable and would otherwise overwrite the rows being walked.
            List<MbFuncInfo> objs = new List<MbFuncInfo>();
            for (int r = 0; r < MainTable.RecordNum; r++)
            {
                objs.Add(FillFrom(r));
            }
            foreach (MbFuncInfo obj in objs)
            {
                if (!this.Delete(obj))
                {
                    return false;
                }
            }

            bool re = CommitTrans(ref IsTrans);
            return re;
        }
        catch (Exception ep)
        {
            this.SetErr("Error in MbFuncInfoRepository.Delete: " + ep.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(IsTrans);
            if (MainTable.ErrNumber != 0)
            {
                this.SetErr(MainTable.ErrInfo);
            }
        }
    }

    /// <summary>
    /// Deletes one function and what hangs off it: its list when FormList is set, each scenario,
    /// the main row by FuncId, then its app watermark rows. The child repositories join this
    /// repository's transaction, so all steps end together. A null obj, for example from a GetOne
    /// that found nothing, returns false.
    /// </summary>
    private bool Delete(MbFuncInfo obj)
    {

        bool IsTrans = false;
        try
        {
            BeginTrans(ref IsTrans);

            if (obj == null)
            {
                return false;
            }

            #region 删除一维
            if (obj.FormList > 0)
            {
                MbListRepository mb2 = new MbListRepository(this.st);
                mb2.JoinTrans(dba);
                if (!mb2.Delete(obj.FormList))
                {
                    // Throwing routes the child's message into the catch, which records it as a
                    // custom error.
                    throw new Exception(mb2.ErrDescription);
                }
            }
            #endregion

            #region 删除场景
            MbScenarioRepository mb = new MbScenarioRepository(this.st);
            mb.JoinTrans(dba);

            // A null scenario list means a query error; an empty list just skips the loop.
            List<MbScenario> scenarios = mb.GetAll(obj.FuncId);
            if (scenarios == null)
            {
                this.SetErr(mb.ErrInfo);
                return false;
            }
            if (scenarios != null)
            {
                foreach (var scenario in scenarios)
                {
                    if (!mb.Delete(scenario))
                    {
                        throw new Exception(mb.ErrDescription);
                    }
                }
            }
            #endregion

            ClearValuesAndFilter();
            MainTable.SetFilter("FuncId", obj.FuncId);
            if (!MainTable.Delete())
            {
                this.SetErr(mb.ErrInfo);
                return false;
            }

            // Watermarks are keyed by LinkId, not FuncId, so deleting one of several functions
            // that share a LinkId also removes their shared app watermark row.
            if (!DeleteWaterMarking(obj.LinkId))
            {
                return false;
            }

            bool re = CommitTrans(ref IsTrans);
            return re;
        }
        catch (Exception ep)
        {
            this.SetErr("Error in MbFuncInfoRepository.Delete: " + ep.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(IsTrans);
            if (MainTable.ErrNumber != 0)
            {
                this.SetErr(MainTable.ErrInfo);
            }
        }
    }

    /// <summary>
    /// Loads the function by id and deletes it through Delete(MbFuncInfo). An unknown id yields
    /// null from GetOne and so a false result.
    /// </summary>
    public bool Delete(Int32 funcId)
    {

        bool IsTrans = false;
        try
        {
            BeginTrans(ref IsTrans);

            MbFuncInfo obj = this.GetOne(funcId);
            if (!this.Delete(obj))
            {
                return false;
            }

            bool re = CommitTrans(ref IsTrans);
            return re;
        }
        catch (Exception ep)
        {
            this.SetErr("Error in MbFuncInfoRepository.Delete: " + ep.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(IsTrans);
            if (MainTable.ErrNumber != 0)
            {
                this.SetErr(MainTable.ErrInfo);
            }
        }
    }
    #endregion

    #region 配置水印
    /// <summary>
    /// Deletes the app-use watermark rows stored for rtId. Rows for other uses stay, and so does
    /// the empty-RtId row unless rtId itself is empty. Any exception is reported as a custom error
    /// and false.
    /// </summary>
    private bool DeleteWaterMarking(String rtId)
    {
        try
        {
            BOTable tab = this.SubTable("ES_TmpWaterMarking");
            tab.ClearValuesAndFilter();
            tab.SetFilter("RtId", rtId);
            tab.SetFilter("UseFor", CESEnum_WaterMarkingUseFor.App);
            if (!tab.Delete())
            {
                this.SetErr(tab.ErrInfo);
                return false;
            }
            return true;
        }
        catch (Exception ep)
        {
            this.SetErr("Error in MbFuncInfoRepository.DeleteWaterMarking: " + ep.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// Writes item into row 0 of the cleared sub-table buffer and inserts it. A null item throws
    /// inside FillToSubTable_WaterMarking, and the throw is caught here as an error.
    /// </summary>
    private bool AddWaterMarking(ESWaterMarking item)
    {
        try
        {
            BOTable tab = this.SubTable("ES_TmpWaterMarking");
            tab.ClearValuesAndFilter();
            FillToSubTable_WaterMarking(item, 0);
            return tab.Add2DB(-1, "", false);
        }
        catch (Exception ep)
        {
            this.SetErr("Error in MbFuncInfoRepository.AddWaterMarking: " + ep.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }
    #endregion

    #region 父类BOSet方法

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }
    #endregion

    #region 字段处理
    /// <summary>
    /// 获取应用(手机)中所有特殊输入类型为tel的部件
    /// </summary>
    /// <returns></returns>
    public HashSet<int> GetTelRtfIds(int funcId)
    {
        // Follows ES_MbScenario to ES_MbRange to ES_MbRangeItem for the function and collects the
        // distinct RtfIds of items with InputStyle tel or Phone set to 1. The ? placeholder takes
        // FuncId from pars. Returns null on an exception, and an empty set when nothing matches.
        try
        {
            CLDBCommon.cESParams pars = new CLDBCommon.cESParams();
            pars.SetInt(0, "FuncId", funcId);
            IESRecordset rs = m_oDba.ExecQuery("SELECT distinct(RtfId) FROM ES_MbRangeItem WHERE (InputStyle ='tel' OR Phone = 1) AND RangeId IN (SELECT RangeId FROM ES_MbRange WHERE ScenarioId IN (SELECT ScenarioId FROM ES_MbScenario WHERE FuncId=?))", pars);
            HashSet<int> rtfIds = new HashSet<int>();
            // Walks exactly rowCount rows, moving to the next row after each read.
            for (int i = 0; i < rs.rowCount; i++)
            {
                rtfIds.Add(rs.get_fieldsInt("RtfId"));
                rs.MoveNext();
            }
            return rtfIds;
        }
        catch (Exception ep)
        {
            this.SetErr(ep);
            return null;
        }
    }

    /// <summary>
    /// Clears references to the given field ids from the function linked to rtId. In its inventory
    /// list, matching title, location and icon field ids are reset to 0 and matching advanced items
    /// are removed, with a save only if something changed. In each scenario, range items on those
    /// fields are deleted and a matching list-title field is reset. A data reference is recorded
    /// for the list and for each scenario. Returns silently when no function links to rtId.
    /// </summary>
    public void DeleteFlds(String rtId, String fldIds)
    {
        // Parses the comma list and skips empty entries, so "12,,15" gives 12 and 15. A
        // non-numeric entry makes int.Parse throw out of this method.
        var c = fldIds.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(e => int.Parse(e)).ToList();
        MbFuncInfo fo = this.GetFuncInfoByLinkId(rtId);
        if (fo == null)
        {
            return;
        }
        ESDataRef ele = new ESDataRef();
        ele.Connect(this.st);

        MbInventoryListRepository listRepo = new MbInventoryListRepository(this.st, false);
        listRepo.JoinTrans(this.m_oDba);

        #region 删除一维列表
        bool listChg = false;
        if (fo.FormList > 0)
        {
            MbInventoryList l = listRepo.GetOne(fo.FormList);
            // For example, with fields 12 and 15 and a TitleFldId of 12, the title field is reset
            // to 0 and the list is marked changed.
            if (c.Contains(l.TitleFldId))
            {
                listChg = true;
                l.TitleFldId = 0;
            }
            if (c.Contains(l.LocFldId))
            {
                listChg = true;
                l.LocFldId = 0;
            }
            if (c.Contains(l.IconFldId))
            {
                listChg = true;
                l.IconFldId = 0;
            }
            // Iterates over a copy so items can be removed from ItemAdvs inside the loop.
            foreach (var j in l.ItemAdvs.ToArray())
            {
                if (c.Contains(j.FldId))
                {
                    listChg = true;
                    l.ItemAdvs.Remove(j);
                }
            }
            if (listChg)
            {
                listRepo.Save(l);
            }
            // The reference is recorded whether or not the list changed.
            ele.SetDataRef(Enum_DataRef_RefType.eRefInMbList, l.ListId.ToString(), "", "", "", "", "");
        }
        #endregion

        #region 配置场景
        if (fo.FuncId > 0)
        {
            MbScenarioRepository scenarioRepo = new MbScenarioRepository(this.st);
            scenarioRepo.JoinTrans(m_oDba);

            MbRangeRepository rangeRepo = new MbRangeRepository(this.st);
            rangeRepo.JoinTrans(m_oDba);

            MbRangeItemRepository rangeItemRepo = new MbRangeItemRepository(this.st);
            rangeItemRepo.JoinTrans(m_oDba);

            List<MbScenario> scenarios = scenarioRepo.GetAll(fo.FuncId);
            foreach (var s in scenarios)
            {
                ele.SetDataRef(Enum_DataRef_RefType.eRefInMbScenario, s.ScenarioId.ToString(), "", "", "", "", "");
                foreach (var r in s.RangeList)
                {
                    bool rgChg = false;
                    // Matching range items are deleted one by one straight away. rgChg tracks only
                    // the range's own ListTitleFldId, so a range whose only change was item
                    // removal is not updated.
                    foreach (var i in r.Items.Where(e => c.Contains(e.RtfId)))
                    {
                        rangeItemRepo.Delete(i);
                    }
                    if (c.Contains(r.ListTitleFldId))
                    {
                        rgChg = true;
                        r.ListTitleFldId = 0;
                    }
                    if (rgChg)
                    {
                        rangeRepo.Update(r);
                    }
                }
            }
        }
        #endregion

    }
    #endregion

    #region 获取所有子类型
    /// <summary>
    /// Lists functions with the ClassId of their business object. A function reaches it through a
    /// standard query whose StdId, as text, equals LinkId, or through a template whose RtId equals
    /// LinkId. A function that matches both appears twice because of union all. Returns null on an
    /// exception.
    /// </summary>
    public List<MbFuncClass> GetFuncClass(bool onlyEnable = true)
    {
        try
        {
            List<MbFuncClass> list = new List<MbFuncClass>();
            string sql = @"(select func.FuncId, func.FuncName, func.LinkType, func.LinkId, bo.ClassId from ES_MbFunc func inner join ES_StdQry qry on convert(nvarchar, qry.StdId) = func.LinkId inner join ES_BO bo on  qry.objId = bo.objId {0})
            union all (select func.FuncId, func.FuncName, func.LinkType, func.LinkId, bo.ClassId from ES_MbFunc func inner join ES_Tmp tmp on tmp.RtId= func.LinkId inner join ES_BO bo on  tmp.objId = bo.objId {0})";
            // GBase8s and DM8 get the same statement with cast instead of convert for turning
            // StdId into text.
            if (dba.DBMSType == CLDBCommon.DBMSTypes.GBase8s || dba.DBMSType == DBMSTypes.DM8)
            {
                sql = @"(select func.FuncId, func.FuncName, func.LinkType, func.LinkId, bo.ClassId from ES_MbFunc func inner join ES_StdQry qry on cast(qry.StdId as nvarchar) = func.LinkId inner join ES_BO bo on  qry.objId = bo.objId {0})
                union all (select func.FuncId, func.FuncName, func.LinkType, func.LinkId, bo.ClassId from ES_MbFunc func inner join ES_Tmp tmp on tmp.RtId= func.LinkId inner join ES_BO bo on  tmp.objId = bo.objId {0})";
            }
            // {0} appears in both halves, so the filter applies to each select; true puts "where
            // func.Enable = 1" into both.
            string sql2 = onlyEnable ? "where func.Enable = 1" : "";
            sql = string.Format(sql, sql2);

            using (IESRecordset rs = dba.ExecQuery(sql))
            {
                while (!rs.eof)
                {
                    list.Add(new MbFuncClass()
                    {
                        FuncId = rs.get_fieldsInt("FuncId"),
                        FuncName = rs.get_fieldsText("FuncName"),
                        LinkType = rs.get_fieldsInt("LinkType"),
                        LinkId = rs.get_fieldsText("LinkId"),
                        ClassId = rs.get_fieldsInt("ClassId")
                    });

                    rs.MoveNext();
                }
                rs.Close();
                rs.Dispose();
            }

            return list;
        }
        catch (Exception ep)
        {
            this.SetErr("Error in MbFuncInfoRepository.GetFuncClass: " + ep.Message, CESEnum_ErrType.Customed);
            return null;
        }

    }

    #endregion

    /// <summary>
    /// Swaps field tags between the id form &lt;T{tableId}.F{fieldId}&gt; and the name form
    /// &lt;table.field&gt;, using aliases when set, for simple-style tables only. fromDesc=true
    /// turns names into ids. For example, with table Order (id 3, no alias) and field alias Amt (id
    /// 7), "&lt;Order.Amt&gt;" becomes "&lt;T3.F7&gt;". Null or empty content returns an empty
    /// string.
    /// </summary>
    private String TranslateFldTags(String content, bool fromDesc, ESRtTables rtts)
    {
        if (string.IsNullOrEmpty(content))
        {
            return "";
        }
        String re = content;

        foreach (var rtt in rtts)
        {
            // Non-simple tables are skipped, so tags for their fields pass through unchanged.
            if (rtt.Style != CESEnum_TabStyle.simple)
            {
                continue;
            }

            foreach (var f in rtt.Fields)
            {
                String word1, word2;
                if (fromDesc)
                {
                    word1 = (String.IsNullOrEmpty(rtt.Alias) ? rtt.Name : rtt.Alias) + "." + (String.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias);
                    word2 = "T" + rtt.Id + ".F" + f.Id;
                }
                else
                {
                    word1 = "T" + rtt.Id + ".F" + f.Id;
                    word2 = (String.IsNullOrEmpty(rtt.Alias) ? rtt.Name : rtt.Alias) + "." + (String.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias);
                }
                word1 = "<" + word1 + ">";
                word2 = "<" + word2 + ">";
                re = re.Replace(word1, word2);
            }
        }
        return re;
    }
    #region To Xml

    /// <summary>
    /// Exports the function linked to linkId as an MbModule element. It holds MbFuncs2 with one
    /// MbFunc, whose attributes are the settings and whose children are the inventory list,
    /// scenarios, KPIs and a TmpProp element. Returns an empty string when the function cannot be
    /// loaded, has FuncId 0, or any step fails.
    /// </summary>
    public string ToXml(string linkId)
    {
        try
        {
            this.ClearErr();
            ClearValuesAndFilter();

            // moreInfo=true, so the settings of a custom watermark are loaded for export.
            MbFuncInfo f = this.GetFuncInfoByLinkId(linkId, true);
            if (f == null)
            {
                return "";
            }
            if (f.FuncId == 0)
            {
                return "";
            }

            ESRtTableRepo tableRepo = new ESRtTableRepo();
            tableRepo.Connect(this.st);
            // The template's tables are needed to turn field ids into names for the file, and
            // FuncFromXml2 resolves those names against the target template's tables.
            ESRtTables rtts = tableRepo.GetAll(f.LinkId, true, false, false, false);
            if (rtts == null)
            {
                this.SetErr(tableRepo.ErrInfo);
                return "";
            }



            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            System.Xml.XmlElement rootNode = doc.CreateElement("MbModule");//第1层：MbModule

            System.Xml.XmlElement funcsNode = doc.CreateElement("MbFuncs2");
            rootNode.AppendChild(funcsNode);//第2层：MbFuncs2
            {
                System.Xml.XmlElement funcNode = doc.CreateElement("MbFunc");
                funcsNode.AppendChild(funcNode);//第3层：MbFunc
                funcNode.SetAttribute("FuncName", f.FuncName);
                funcNode.SetAttribute("LinkType", f.LinkType.ToString());
                funcNode.SetAttribute("OpType", f.OpType.ToString());
                funcNode.SetAttribute("LinkName", f.LinkName);
                // MpName is always written empty.
                funcNode.SetAttribute("MpName", "");
                funcNode.SetAttribute("DirectFill", f.DirectFill ? "1" : "0");
                funcNode.SetAttribute("Enable", f.Enable ? "1" : "0");
                funcNode.SetAttribute("DirectFillName", f.DirectFillName);
                funcNode.SetAttribute("IsOuterLink", f.IsOuterLink ? "1" : "0");
                funcNode.SetAttribute("LinkUserName", f.LinkUserName);
                funcNode.SetAttribute("IconProp", f.IconProp);
                funcNode.SetAttribute("PrtCfg", f.PrtCfg);
                if (!string.IsNullOrEmpty(f.Icon))
                {
                    // The icon file at the path held in Icon is embedded as base64, and
                    // FuncFromXml2 writes it back to a new file.
                    funcNode.SetAttribute("Icon", Pubfunc.File2Base64(f.Icon));
                }
                funcNode.SetAttribute("WaterMarkingUseType", ((int)f.WaterMarkingUseType).ToString());
                funcNode.SetAttribute("WaterMarkingUseRange", f.WaterMarkingUseRange);
                if (f.WaterMarkingUseType == CESEnum_WaterMarkingUseType.custom)
                {
                    // Watermark details are exported only for custom use. Word keeps its id-form
                    // tags, and WaterMarkingContentDesc carries the name form that the import
                    // translates back against the target template.
                    funcNode.SetAttribute("WaterMarkingStyle", f.ESWaterMarking.WaterMarking.Type.ToString());
                    funcNode.SetAttribute("WaterMarkingContent", f.ESWaterMarking.WaterMarking.Word);
                    funcNode.SetAttribute("WaterMarkingContentDesc", this.TranslateFldTags(f.ESWaterMarking.WaterMarking.Word, false, rtts));
                    funcNode.SetAttribute("WaterMarkingFontName", f.ESWaterMarking.WaterMarking.FontName);
                    funcNode.SetAttribute("WaterMarkingFontSize", f.ESWaterMarking.WaterMarking.FontSize.ToString());
                    funcNode.SetAttribute("WaterMarkingFontColor", f.ESWaterMarking.WaterMarking.FontColor.ToArgb().ToString());
                    funcNode.SetAttribute("WaterMarkingAngle", f.ESWaterMarking.WaterMarking.Angle.ToString());
                    funcNode.SetAttribute("WaterMarkingImageFormat", f.ESWaterMarking.WaterMarking.ImageFormat);
                    funcNode.SetAttribute("WaterMarkingOpacity", f.ESWaterMarking.WaterMarking.Opacity.ToString());
                    funcNode.SetAttribute("UseFor", ((int)f.ESWaterMarking.UseFor).ToString());
                    // The image is embedded only for Type 1 with an image path, encoded in its own
                    // ImageFormat.
                    if (f.ESWaterMarking.WaterMarking.Type == 1 && !string.IsNullOrEmpty(f.ESWaterMarking.WaterMarking.ImagePath))
                    {
                        using (Bitmap image = new Bitmap(f.ESWaterMarking.WaterMarking.ImagePath))
                        {
                            funcNode.SetAttribute("WaterMarkingImage", ESWaterMarking.BitmapToBase64(image, f.ESWaterMarking.WaterMarking.ImageFormat));
                        }
                    }
                }


                #region 清单(一维表)
                {
                    MbInventoryListRepository listRepo = new MbInventoryListRepository(this.st, f.LinkType==1);
                    // A null list aborts the whole export with the list repository's error.
                    MbInventoryList om0 = listRepo.GetOne(f.FormList, rtts);
                    if (om0 == null)
                    {
                        this.SetErr(listRepo.ErrInfo);
                        return "";
                    }
                    string tmp = om0.ToXml(rtts);
                    // Setting InnerXml replaces the element's children but keeps the attributes
                    // set above. The later parts are appended with +=.
                    funcNode.InnerXml = tmp;
                }
                #endregion

                #region 场景
                {
                    MbScenarioRepository smRepo = new MbScenarioRepository(this.st);
                    // Each += reparses the whole child markup, so every appended piece must itself
                    // be well-formed XML.
                    funcNode.InnerXml += smRepo.ToXML(f, rtts);
                }
                #endregion

                #region KPIS
                {
                    MbKpiRepository kpiRepo = new MbKpiRepository(this.st);
                    funcNode.InnerXml += kpiRepo.GetString(f.LinkId);
                }
                #endregion

                #region TmpProp
                {
                    cTmpRepo tRepo = new cTmpRepo();
                    tRepo.Connect(this.st);
                    cTmp t = tRepo.GetOne(f.LinkId, CESEnum_KeyName.esById);

                    System.Xml.XmlElement tmpPropNode = doc.CreateElement("TmpProp");
                    tmpPropNode.SetAttribute("RtId", f.LinkId);

                    string names = "";
                    string autoFill = "";
                    // A positive AutoFillRtfId is exported as the field's full name from the table
                    // set.
                    if (t.Prop.AutoFillRtfId > 0)
                    {
                        autoFill = rtts.FindFldFullName(t.Prop.AutoFillRtfId);
                    }
                    if (!string.IsNullOrEmpty(t.Prop.AutoSaveFillRtfIds))
                    {
                        int rtfId;
                        // Each entry has the form tableId.fieldId and only the part after the dot
                        // is looked up, so "3.7" exports the name of field 7.
                        foreach (string s in t.Prop.AutoSaveFillRtfIds.Split(','))
                        {
                            rtfId = int.Parse(s.Split('.')[1]);
                            Pubfunc.f_appItemToList(rtts.FindFldFullName(rtfId), ref names);
                        }
                    }



                    tmpPropNode.SetAttribute("AutoSaveFillRtfNames", names);
                    tmpPropNode.SetAttribute("AutoFillRtfName", autoFill);


                    funcNode.InnerXml += tmpPropNode.OuterXml;
                }
                #endregion

            }

            // Only the root's markup is returned; rootNode is never appended to doc.
            return rootNode.OuterXml;
        }
        catch (Exception wwe)
        {
            this.SetErr(wwe.Message, CESEnum_ErrType.Customed);
            return "";
        }
    }
    #endregion

    #region From Xml
    /// <summary>
    /// Imports functions for template rtId. A file with an MbFuncs2 element goes to FromXml2.
    /// Otherwise the MbFuncs element is read: functions with the first entry's LinkName are
    /// deleted, each entry is saved anew with basic settings, and the MbTmp element is passed to
    /// MbTmpRepository. A null node counts as success.
    /// </summary>
    public bool FromXml(System.Xml.XmlElement node, String rtId, ESRtTables rtts)
    {
        try
        {
            if (node == null)
            {
                return true;
            }

            if (node.SelectSingleNode("MbFuncs2") != null)
            {
                return this.FromXml2(node, rtId, rtts);
            }

            System.Xml.XmlElement funcsNode = (System.Xml.XmlElement)node.SelectSingleNode("MbFuncs");
            // The first entry's LinkName selects which existing functions are replaced, for all
            // entries alike.
            System.Xml.XmlElement childNode = (System.Xml.XmlElement)funcsNode.ChildNodes[0];

            #region 准备Func，标识是更新还是新增

            //加载系统已存在的函数
            var funcList = this.GetList(false, childNode.GetAttribute("LinkName"));
            //先删除已经存在的,再重新赋值
            foreach (var f in funcList)
            {
                // Delete(MbFuncInfo) removes each old function with its list, scenarios and
                // watermark before the entries are recreated.
                if (!this.Delete(f))
                {
                    return false;
                }
            }
            #endregion

            foreach (System.Xml.XmlElement n in funcsNode.ChildNodes)
            {
                if (!this.FromXml(n, rtId))
                {
                    return false;
                }
            }

            // The MbTmp element is handled only after all functions are saved.
            if (!this._FromXml_Tmp((System.Xml.XmlElement)node.SelectSingleNode("MbTmp"), rtId, rtts))
            {
                return false;
            }
            return true;
        }
        catch (Exception ep)
        {
            this.SetErr(ep.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// Saves a new function from an MbFuncs entry with just its name, link type and op type, a
    /// generated FuncNo and version 1. Save skips both icon and watermark.
    /// </summary>
    private bool FromXml(System.Xml.XmlElement child, String rtId)
    {
        MbFuncInfo fn = new MbFuncInfo();
        fn.FuncId = 0;
        fn.FuncNo = this.GetMbFuncNo();
        fn.FuncName = child.GetAttribute("FuncName");
        fn.LinkType = int.Parse(child.GetAttribute("LinkType"));
        fn.OpType = int.Parse(child.GetAttribute("OpType"));
        fn.LinkId = rtId;
        fn.Version = 1;

        if (!this.Save(ref fn, false, false))
        {
            return false;
        }
        return true;
    }

    /// <summary>
    /// Hands the MbTmp element to MbTmpRepository under the same template id and table set.
    /// </summary>
    public bool _FromXml_Tmp(System.Xml.XmlElement node, String rtId,ESRtTables rtts)
    {
        MbTmpRepository repo = new MbTmpRepository(st);
        bool re = repo.FromXml(node, rtId, rtts);
        return re;
    }

    /// <summary>
    /// Replaces the functions that share the first MbFunc's LinkName with those in the MbFuncs2
    /// element, each rebuilt by FuncFromXml2 against rtId and its tables. It stops at the first
    /// failure and opens no transaction of its own.
    /// </summary>
    public bool FromXml2(System.Xml.XmlElement node, String rtId, ESRtTables rtts)
    {
        if (node == null)
        {
            return true;
        }
        System.Xml.XmlElement funcsNode = (System.Xml.XmlElement)node.SelectSingleNode("MbFuncs2");
        System.Xml.XmlElement childNode = (System.Xml.XmlElement)funcsNode.ChildNodes[0];
        #region 准备Func，标识是更新还是新增

        //加载系统已存在的函数
        var funcList = this.GetList(false, childNode.GetAttribute("LinkName"));
        //先删除已经存在的,再重新赋值
        foreach (var f in funcList)
        {
            if (!this.Delete(f))
            {
                return false;
            }
        }
        #endregion

        foreach (System.Xml.XmlElement n in funcsNode.ChildNodes)
        {
            if (!this.FuncFromXml2(n, rtId, rtts))
            {
                return false;
            }
        }
        return true;
    }

    /// <summary>
    /// Rebuilds one function from an MbFunc element. Without a PrtCfg attribute the older MbList
    /// layout is imported and its inventory tables are regenerated from the list items; with PrtCfg
    /// an MbInventoryList is imported directly. Then the settings, icon, custom watermark and
    /// outer-link user are read, the function is saved for its new FuncId, and scenarios, KPIs and
    /// TmpProp are imported against it.
    /// </summary>
    private bool FuncFromXml2(System.Xml.XmlElement child, String rtId, ESRtTables rtts)
    {
        if (child == null)
        {
            return true;
        }

        MbFuncInfo fn = new MbFuncInfo();

        int listId = 0;
        if (!child.HasAttribute("PrtCfg"))
        {
            System.Xml.XmlElement mbListNode = (System.Xml.XmlElement)child.SelectSingleNode("MbList");

            MbListRepository listRepo = new MbListRepository(this.st);
            if (!listRepo.FromXml(mbListNode, rtts, ref listId))
            {
                this.SetErr(listRepo.ErrInfo);
                return false;
            }

            // Recreates the inventory list for listId from ES_MbListItem. Existing rows are
            // deleted, a list row with fixed values is inserted, and items with an empty
            // CustomContentInnerSpec are copied into both item tables. Advanced items take
            // ShowType 0 when they have a field and 2 otherwise.
            string sql = "";
            sql += "delete from ES_MbInventoryList where ListId={0};";
            sql += "delete from ES_MbInventoryItem where ListId={0};";
            sql += "delete from ES_MbInventoryItemAdv where ListId={0};";
            sql += "insert into ES_MbInventoryList (ListId,ShowType,TitleFldId,IconFldId,LocFldId,FldTitlePos,ColNumEachRow) values ({0},0,0,0,0,1,1);";
            sql += "insert into ES_MbInventoryItem (ItemId,FldId,ListId,OrdNum) select ListItemId, FldId, ListId,FldIndex from ES_MbListItem where ListId={0} and CustomContentInnerSpec='';";
            sql += "insert into ES_MbInventoryItemAdv (ItemId,FldId,ListId,OrdNum,SysVar,Title,ShowType) select ListItemId, FldId, ListId,FldIndex,SysVar,PreviewContent, (case when FldId > 0 then 0 else 2 end) from ES_MbListItem where ListId={0} and CustomContentInnerSpec='';";


            sql = string.Format(sql, listId.ToString());
            m_oDba.ExecSql(ref sql);
            fn.FormList = listId;
        }
        else//目前自主布局手机端只支持一维表
        {
            // In this branch FormList stays unset when no MbInventoryList element is present.
            System.Xml.XmlElement mbListNode = (System.Xml.XmlElement)child.SelectSingleNode("MbInventoryList");
            if (mbListNode != null)
            {
                MbInventoryListRepository listRepo = new MbInventoryListRepository(this.st, false);
                if (!listRepo.FromXml(mbListNode, rtts, ref listId))
                {
                    this.SetErr(listRepo.ErrInfo);
                    return false;
                }
                fn.IconProp = child.GetAttribute("IconProp");
                fn.PrtCfg = child.GetAttribute("PrtCfg");
                fn.FormList = listId;
            }
        }

        // A FuncId of 0 makes Save insert, and a fresh FuncNo is generated rather than taken from
        // the file.
        fn.FuncId = 0;
        fn.FuncNo = this.GetMbFuncNo();
        fn.FuncName = child.GetAttribute("FuncName");
        fn.LinkType = int.Parse(child.GetAttribute("LinkType"));
        fn.OpType = int.Parse(child.GetAttribute("OpType"));
        fn.LinkId = rtId;
        fn.Version = 1;
        // Defaults for files without these attributes: not direct fill, and enabled.
        fn.DirectFill = false;
        fn.Enable = true;
        if (child.HasAttribute("DirectFill"))
        {
            fn.DirectFill = int.Parse(child.GetAttribute("DirectFill")) == 1;
        }
        if (child.HasAttribute("Enable"))
        {
            fn.Enable = int.Parse(child.GetAttribute("Enable")) == 1;
        }
        if (child.HasAttribute("DirectFillName"))
        {
            fn.DirectFillName = child.GetAttribute("DirectFillName");
        }
        if (child.HasAttribute("ICONPROP"))
        {
            fn.IconProp = child.GetAttribute("ICONPROP");
        }
        if (child.HasAttribute("PrtCfg"))
        {
            fn.PrtCfg = child.GetAttribute("PrtCfg");
        }

        if (child.HasAttribute("Icon"))
        {
            string base64 = child.GetAttribute("Icon");
            if (!string.IsNullOrEmpty(base64))
            {
                // The base64 icon is written to a new file in the extmp folder under the login
                // work directory. Save stores it because withIcon defaults to true.
                fn.Icon = string.Format(@"{0}\extmp\FuncIcon{1}.jpg", st.loginInfo.workDir, Pubfunc.RandomNumber(6));
                Pubfunc.Base642File(base64, fn.Icon);
            }
        }

        if (child.HasAttribute("WaterMarkingUseType"))
        {
            fn.WaterMarkingUseType = (CESEnum_WaterMarkingUseType)int.Parse(child.GetAttribute("WaterMarkingUseType"));
        }
        if (child.HasAttribute("WaterMarkingUseRange"))
        {
            fn.WaterMarkingUseRange = child.GetAttribute("WaterMarkingUseRange");
        }
        // A custom watermark is rebuilt from the attributes, and any missing attribute keeps
        // ESWaterMarking's default. RtId is the target template, so the row Save adds is keyed by
        // the new link id.
        if (fn.WaterMarkingUseType == CESEnum_WaterMarkingUseType.custom)
        {
            fn.ESWaterMarking = new ESWaterMarking();
            fn.ESWaterMarking.RtId = rtId;
            if (child.HasAttribute("WaterMarkingStyle"))
            {
                fn.ESWaterMarking.WaterMarking.Type = int.Parse(child.GetAttribute("WaterMarkingStyle"));
            }
            if (child.HasAttribute("WaterMarkingContent"))
            {
                fn.ESWaterMarking.WaterMarking.Word = child.GetAttribute("WaterMarkingContent");
            }
            if (child.HasAttribute("WaterMarkingContentDesc"))
            {
                fn.ESWaterMarking.WaterMarking.WordDesc = child.GetAttribute("WaterMarkingContentDesc");
            }
            if (child.HasAttribute("WaterMarkingFontName"))
            {
                fn.ESWaterMarking.WaterMarking.FontName = child.GetAttribute("WaterMarkingFontName");
            }
            if (child.HasAttribute("WaterMarkingFontSize"))
            {
                fn.ESWaterMarking.WaterMarking.FontSize = float.Parse(child.GetAttribute("WaterMarkingFontSize"));
            }
            if (child.HasAttribute("WaterMarkingFontColor"))
            {
                fn.ESWaterMarking.WaterMarking.FontColor = Color.FromArgb(int.Parse(child.GetAttribute("WaterMarkingFontColor")));
            }
            if (child.HasAttribute("WaterMarkingAngle"))
            {
                fn.ESWaterMarking.WaterMarking.Angle = int.Parse(child.GetAttribute("WaterMarkingAngle"));
            }
            if (child.HasAttribute("WaterMarkingImageFormat"))
            {
                fn.ESWaterMarking.WaterMarking.ImageFormat = child.GetAttribute("WaterMarkingImageFormat");
            }
            if (child.HasAttribute("WaterMarkingOpacity"))
            {
                fn.ESWaterMarking.WaterMarking.Opacity = int.Parse(child.GetAttribute("WaterMarkingOpacity"));
            }
            if (child.HasAttribute("UseFor"))
            {
                fn.ESWaterMarking.UseFor = (CESEnum_WaterMarkingUseFor)int.Parse(child.GetAttribute("UseFor"));
            }

            // The name-form description takes precedence. It is translated into id-form tags for
            // this template's tables and replaces the exported Word, whose ids belong to the
            // source template.
            if (!string.IsNullOrEmpty(fn.ESWaterMarking.WaterMarking.WordDesc))
            {
                fn.ESWaterMarking.WaterMarking.Word = this.TranslateFldTags(fn.ESWaterMarking.WaterMarking.WordDesc, true, rtts);
            }
            // The image is written to a file so FillToSubTable_WaterMarking can load it into the
            // blob during Save.
            if (fn.ESWaterMarking.WaterMarking.Type == 1 && child.HasAttribute("WaterMarkingImage"))
            {
                string s = child.GetAttribute("WaterMarkingImage");
                if (!string.IsNullOrEmpty(s))
                {
                    fn.ESWaterMarking.WaterMarking.ImagePath = string.Format(@"{0}\extmp\FuncWMImage{1}.jpg", st.loginInfo.workDir, Pubfunc.RandomNumber(6));
                    Pubfunc.Base642File(s, fn.ESWaterMarking.WaterMarking.ImagePath);
                }
            }

        }

        if (child.HasAttribute("IsOuterLink"))
        {
            fn.IsOuterLink = int.Parse(child.GetAttribute("IsOuterLink")) == 1;
        }
        if (child.HasAttribute("LinkUserName"))
        {
            fn.LinkUserName = child.GetAttribute("LinkUserName");
        }
        // An outer link needs a user id: the id of the user found by name, or 1 when no name is
        // given.
        if (fn.IsOuterLink)
        {
            if (string.IsNullOrEmpty(fn.LinkUserName))
            {
                fn.LinkUserId = 1;
            }
            else
            {
                //获得登录用户信息
                ESUserRepo userRepo = new ESUserRepo();
                userRepo.Connect(this.st);
                ESUser lginUser = userRepo.GetOne(fn.LinkUserName, CESEnum_KeyName.esbyname);
                if (lginUser == null)
                {
                    //外部链接在导入时，如果找不到指定的用户名字的用户，则把userId设置为1防止导入失败，后续用户再按照实际情况对用户进行修改设计
                    fn.LinkUserId = 1;
                }
                else
                {
                    fn.LinkUserId = lginUser.Id;
                }
            }
        }
        // Save with default flags writes the icon and, for custom use, the watermark row.
        if (!this.Save(ref fn))
        {
            return false;
        }

        System.Xml.XmlElement mbScenariosNode = (System.Xml.XmlElement)child.SelectSingleNode("MbScenarios");

        MbScenarioRepository scRepo = new MbScenarioRepository(this.st);
        // Scenarios are attached to the FuncId that Save just assigned.
        if (!scRepo.FromXml(mbScenariosNode, fn.FuncId, rtts, rtId))
        {
            this.SetErr(scRepo.ErrInfo);
            return false;
        }

        System.Xml.XmlElement mbKpisNode = (System.Xml.XmlElement)child.SelectSingleNode("MbKpis");

        MbKpiRepository kpiRepo = new MbKpiRepository(this.st);
        if (!kpiRepo.FromXml(mbKpisNode, rtts, rtId))
        {
            this.SetErr(kpiRepo.ErrInfo);
            return false;
        }

        System.Xml.XmlElement tmpPropNode = (System.Xml.XmlElement)child.SelectSingleNode("TmpProp");
        if (tmpPropNode != null)
        {
            int autoSrtfId = 0;
            int autoSrtId = 0;
            // Names of the form table.field are resolved to ids against the target tables. For
            // example, "Order.Amt" gives table 3 and field 7, and AutoFillRtfId becomes 7.
            string autoFill = tmpPropNode.GetAttribute("AutoFillRtfName");
            if (!string.IsNullOrEmpty(autoFill))
            {
                rtts.FindRtfsByFullName(autoFill.Split('.')[0], autoFill.Split('.')[1], ref autoSrtId, ref autoSrtfId);
            }
            int autoFillRtfId = autoSrtfId;

            String autoSaveNames = tmpPropNode.GetAttribute("AutoSaveFillRtfNames");
            string autoSaveIds = "";
            if (!string.IsNullOrEmpty(autoSaveNames))
            {
                foreach (string s in autoSaveNames.Split(','))
                {
                    // Ids are reset for each entry, so an empty name adds "0.0" instead of
                    // repeating the previous entry's ids.
                    autoSrtfId = 0;
                    autoSrtId = 0;
                    if (!string.IsNullOrEmpty(s))
                    {
                        rtts.FindRtfsByFullName(s.Split('.')[0], s.Split('.')[1], ref autoSrtId, ref autoSrtfId);
                    }
                    Pubfunc.f_appItemToList(autoSrtId.ToString() + "." + autoSrtfId.ToString(), ref autoSaveIds);
                }
            }


            cTmpRepo tRepo = new cTmpRepo();
            tRepo.Connect(this.st);
            // Both values are written to the template properties for rtId.
            if (!tRepo.UpdateMbTmpProp(rtId, autoFillRtfId, autoSaveIds))
            {
                this.SetErr(tRepo.ErrInfo);
                return false;
            }
        }

        return true;
    }

    /// <summary>
    /// Generates the FuncNo that follows the largest value starting with FN by incrementing its
    /// trailing digits while keeping their width. For example, FN099 gives FN100 and FN999 gives
    /// FN1000. With no such value, or no trailing digits, it returns FN001.
    /// </summary>
    private string GetMbFuncNo()
    {
        string no = "FN001";
        string sql = "select max(FuncNo) from ES_MbFunc where FuncNo like 'FN%'";
        IESRecordset rs = this.m_oDba.ExecQuery(sql);
        using (rs)
        {
            if (rs.eof)
            {
                return no;
            }
            string max = rs.get_fieldsText(0);
            if (string.IsNullOrEmpty(max))
            {
                return no;
            }
            int maxLen = max.Length;
            int j = maxLen - 1;
            // Scans back from the end to the last non-digit. j ends as that character's index, or
            // -1 if every character is a digit.
            for (; j >= 0; j--)
            {
                if (!Pubfunc.IsNumeric(max.Substring(j, 1)))
                {
                    break;
                }
            }
            // j at the last index means the value ends in a non-digit, so there is no number to
            // increment.
            if (j >= maxLen - 1)
            {
                return no;
            }
            string i = max.Substring(j + 1);
            // The width is the larger of the old digit count and the new number's length. For
            // example, "099" plus one gives 100 at width 3, and "009" gives "010".
            int len = Math.Max(i.Length, (int.Parse(i) + 1).ToString().Length);
            i = (int.Parse(i) + 1).ToString();
            i = i.PadLeft(len, '0');//使用0补齐,以便保证maxLen递增
            //进位 
            no = "";
            // Keeps the prefix up to and including the last non-digit. When j is -1 the number
            // stands alone.
            if (j >= 0)
            {
                no = max.Substring(0, j + 1);
            }
            no += i;
        }
        return no;
    }

    #endregion
}
