/*
 * Maps banners (cESBanner with its cESBannerItem children) to the ES_Banner and ES_BannerItem
 * tables through the cBORepo base, and builds dynamic menus from dropdown, list and tree
 * definitions. Init_ registers both sub-tables; ReadBanner/ReadBannerItem copy buffered rows into
 * objects, and WriteBanner/WriteBannerItem copy objects back before the base Add or Update
 * persists them. Public queries clear the buffers, set filters or run SQL, load rows, then call
 * ReadBanner per row. GetDynamicMenu picks a source by standard type, collects values into a
 * DyanmicMenuTmp tree, and BuildMenus turns that tree into DynamicMenu entries, either flat or
 * under one root keyed "".
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ESCore;
using System.Data;
using Microsoft.Win32;
using System.Globalization;
using System.Xml.Serialization;
using System.Collections;
using Newtonsoft.Json;
using System.Text;
using System.Web;

/// <summary>
/// Repository whose sub-table buffers are shared by every method below, so each public method
/// starts by clearing or refilling them before it reads or writes.
/// </summary>
public class cESBannerRepo : cBORepo
{
    /// <summary>
    /// Base initialisation runs first, then ES_Banner is declared one-to-one with the base object
    /// and ES_BannerItem one-to-many. The trailing true flags BannerId, and BannerId with No for
    /// items, the same fields for which the write methods also pass original values.
    /// </summary>
    protected override void Init_()
    {
        base.Init_();
        //生成主子表。
        AddSubTable("ES_Banner", "", "", "", true, BOSet.Enum_SaveAction.add_upd,
            BOSet.Enum_RelaType.One2One);
        AddFldInSub("ES_Banner", "BannerId", CLDBCommon.ESDataTypes.ESint, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_Banner", "BannerName", CLDBCommon.ESDataTypes.ESstring, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInSub("ES_Banner", "BannerNo", CLDBCommon.ESDataTypes.ESstring, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInSub("ES_Banner", "MapId", CLDBCommon.ESDataTypes.ESint, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Banner", "StartPoint", CLDBCommon.ESDataTypes.ESint, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Banner", "BuiltIn", CLDBCommon.ESDataTypes.ESint, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Banner", "BuiltInId", CLDBCommon.ESDataTypes.ESint, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Banner", "OrdNo", CLDBCommon.ESDataTypes.ESint, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Banner", "ShowLeftTree", CLDBCommon.ESDataTypes.ESint, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Banner", "AutoExpand", CLDBCommon.ESDataTypes.ESint, "", "");
        AddFldInSub("ES_Banner", "HideFolder", CLDBCommon.ESDataTypes.ESint, "", "");
        AddFldInSub("ES_Banner", "IsDynamic", CLDBCommon.ESDataTypes.ESint, "", "");
        AddFldInSub("ES_Banner", "StdId", CLDBCommon.ESDataTypes.ESint, "", "");
        AddFldInSub("ES_Banner", "Layout", CLDBCommon.ESDataTypes.ESint, "", "");
        AddFldInSub("ES_Banner", "UpdTime", CLDBCommon.ESDataTypes.EStimestamp, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");

        // Ties the base object's ObjId to ES_Banner.BannerId with cascade as the delete action,
        // which is why Delete only filters the base table.
        AddFk("ES_Banner", "ObjId", "BannerId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
        AddSubTable("ES_BannerItem", "ES_v_BannerItem", "", "", true, BOSet.Enum_SaveAction.add_upd,
            BOSet.Enum_RelaType.One2Many);
        AddFldInSub("ES_BannerItem", "BannerId", CLDBCommon.ESDataTypes.ESint, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_BannerItem", "No", CLDBCommon.ESDataTypes.ESint, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_BannerItem", "ObjId", CLDBCommon.ESDataTypes.ESint, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_BannerItem", "ObjName", CLDBCommon.ESDataTypes.ESstring, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInSub("ES_BannerItem", "IsStart", CLDBCommon.ESDataTypes.ESint, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");

        AddFldInSub("ES_BannerItem", "FilterFldId", CLDBCommon.ESDataTypes.ESint, "", "");
        // ReadBannerItem reads FilterFldName, ClassId, ClassName and FullName, but WriteBannerItem
        // never sets them.
        AddFldInSub("ES_BannerItem", "FilterFldName", CLDBCommon.ESDataTypes.ESstring, "", "", 50, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_BannerItem", "ClassId", CLDBCommon.ESDataTypes.ESint, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_BannerItem", "ClassName", CLDBCommon.ESDataTypes.ESstring, "", "", 50, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_BannerItem", "FullName", CLDBCommon.ESDataTypes.ESstring, "", "", 1500, false, CESEnum_SysId.none, true);

        AddFldInSub("ES_BannerItem", "UpdTime", CLDBCommon.ESDataTypes.EStimestamp, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // Items hang off BannerId with cascade as the delete action, so a banner's items go with
        // the banner.
        AddFk("ES_Banner", "ES_BannerItem", "BannerId", "BannerId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
    }

    /// <summary>
    /// Builds one banner from row nRow of both the base-object buffer and ES_Banner, so callers
    /// must have loaded matching rows at the same index in both. BannerId_0 keeps the loaded key so
    /// WriteBanner can pass it as the original value.
    /// </summary>
    private cESBanner ReadBanner(int nRow = 0)
    {
        cESBanner uInst = new cESBanner();
        uInst.ExistsInDB = true;
        _GetBO0(ref uInst.BaseObj, nRow, true, true);


        BOTable MainTable = SubTable("ES_Banner");
        uInst.BannerId = MainTable.GetFldValue<int>("BannerId", nRow);
        uInst.BannerId_0 = uInst.BannerId;
        uInst.BannerName = MainTable.GetFldValue<string>("BannerName", nRow);
        uInst.BannerNo = MainTable.GetFldValue<string>("BannerNo", nRow);
        uInst.StartPoint = (CESEnum_StartType)MainTable.GetFldValue<int>("StartPoint", nRow);
        uInst.MapId = MainTable.GetFldValue<int>("MapId", nRow);
        // Flags are stored as integers; any nonzero value reads as true, matching the 1/0 that
        // WriteBanner stores.
        uInst.BuiltIn = MainTable.GetFldValue<int>("BuiltIn", nRow) != 0 ? true : false;
        uInst.BuiltInId = MainTable.GetFldValue<int>("BuiltInId", nRow);
        uInst.AutoExpand = MainTable.GetFldValue<int>("AutoExpand", nRow) != 0 ? true : false;
        uInst.HideFolder = MainTable.GetFldValue<int>("HideFolder", nRow) != 0 ? true : false;
        uInst.IsDynamic = MainTable.GetFldValue<int>("IsDynamic", nRow) != 0 ? true : false;
        uInst.StdId = MainTable.GetFldValue<int>("StdId", nRow);
        uInst.Layout = (CESEnum_DynamicLayout)MainTable.GetFldValue<int>("Layout", nRow);
        
        // For built-in banners with BuiltInId up to 6, the stored name is compared with resource R
        // plus (22400 + BuiltInId) in three cultures. Example: BuiltInId 3 gives key R22403. A
        // match sets blnChangeBannerName to false, and that false is what triggers the replacement
        // below.
        bool blnChangeBannerName = true;
        if (uInst.BuiltIn && uInst.BuiltInId <= 6)
        {
            {
                foreach (string cul in new string[] {"en-us", "zh-cn", "zh-tw" })
                {
                  
                    string nameInResource = ResourceExternal.LoadResString($@"R{22400 + uInst.BuiltInId}", CultureInfo.GetCultureInfo(cul));
                    if (nameInResource == uInst.BannerName)
                    {
                        blnChangeBannerName = false;
                    }
                }
            }
        }

        // A stored name that matches none of the three cultures is kept unchanged; only names
        // still equal to a resource text are reloaded.
        if (uInst.BuiltIn && uInst.BuiltInId <= 6 && !blnChangeBannerName)
        {
            // Reloads the name through the integer overload that takes no culture argument.
            uInst.BannerName = ResourceExternal.LoadResString(22400 + uInst.BuiltInId);
        }
        uInst.OrdNo = MainTable.GetFldValue<int>("OrdNo", nRow);
        uInst.ShowLeftTree = MainTable.GetFldValue<int>("ShowLeftTree", nRow) != 0 ? true : false;
        int i;
        cESBannerItem sofa;
        //items
        var _with1 = SubTable("ES_BannerItem");
        // Walks every buffered item row. A row is read and added only when the No check is
        // nonzero. Each item is keyed "O_" plus its ObjId.
        for (i = 0; i < _with1.RecordNum; i++)
        {
            sofa = new cESBannerItem();
            if (SubTable("ES_BannerItem").GetFldValue<int>("No") != 0)
            {
                sofa = ReadBannerItem(i);
                uInst.Items.Add("O_" + sofa.ObjId, sofa);
            }
        }
        return uInst;
    }

    /// <summary>
    /// Copies one item row. No_0 and BannerId__0 hold the loaded key values, and No and BannerId__1
    /// start equal to them, so WriteBannerItem can send both the current and the original key.
    /// </summary>
    private cESBannerItem ReadBannerItem(int nRow = 0)
    {
        cESBannerItem uInst = new cESBannerItem();
        BOTable oTable = SubTable("ES_BannerItem");
        uInst.ObjId = oTable.GetFldValue<int>("ObjId", nRow);
        uInst.ObjName = oTable.GetFldValue<string>("ObjName", nRow);
        uInst.ClassId = oTable.GetFldValue<int>("ClassId", nRow);
        uInst.ClassName = oTable.GetFldValue<string>("ClassName", nRow);
        uInst.ClassFullName = oTable.GetFldValue<string>("FullName", nRow);
        uInst.IsStart = oTable.GetFldValue<int>("IsStart", nRow) != 0 ? true : false;
        uInst.FilterFldId = oTable.GetFldValue<int>("FilterFldId", nRow);
        uInst.FilterFldName = oTable.GetFldValue<string>("FilterFldName", nRow);
        uInst.No_0 = oTable.GetFldValue<int>("No", nRow);
        uInst.No = uInst.No_0;
        uInst.BannerId__0 = oTable.GetFldValue<int>("BannerId", nRow);
        uInst.BannerId__1 = uInst.BannerId__0;

        return uInst;
    }

  
    /// <summary>
    /// Only fills buffers; nothing is saved until the base Add or Update runs. _SetBO0 writes the
    /// base object first. The banner row then takes BaseObj.ObjId as its BannerId, with BannerId_0
    /// as the original value, so the banner key always follows the base object's id.
    /// </summary>
    private void WriteBanner(cESBanner banner, int nRow = 0)
    {
        int i;
        var _with17 = banner;
        _SetBO0(ref banner.BaseObj, true, true );
        var _with18 = SubTable("ES_Banner");
        _with18.SetFldValue("BannerId", _with17.BaseObj.ObjId, _with17.BannerId_0, nRow);

        _with18.SetFldValue("BannerName", _with17.BannerName, nRow);
        _with18.SetFldValue("StartPoint", _with17.StartPoint, nRow);
        _with18.SetFldValue("MapId", _with17.MapId, nRow);
        _with18.SetFldValue("BuiltIn", _with17.BuiltIn, nRow);
        _with18.SetFldValue("BuiltInId", _with17.BuiltInId, nRow);
        _with18.SetFldValue("BannerNo", _with17.BannerNo, nRow);
        _with18.SetFldValue("OrdNo", _with17.OrdNo, nRow);
        _with18.SetFldValue("ShowLeftTree", _with17.ShowLeftTree, nRow);
        // Booleans are converted to 1/0 so the int columns round-trip through the != 0 tests in
        // ReadBanner.
        _with18.SetFldValue("AutoExpand", _with17.AutoExpand ? 1 : 0, nRow);
        _with18.SetFldValue("HideFolder", _with17.HideFolder ? 1 : 0, nRow);
        _with18.SetFldValue("IsDynamic", _with17.IsDynamic ? 1 : 0, nRow);
        _with18.SetFldValue("StdId", _with17.StdId, nRow);
        _with18.SetFldValue("Layout", (int)_with17.Layout, nRow);

        //items
        for (i = 0; i < _with17.Items.Count; i++)
        {
            WriteBannerItem(_with17.BaseObj.ObjId, _with17.Items[i], i);
        }
    }

    /// <summary>
    /// Writes one item row; Bid replaces the item's BannerId while BannerId__0 identifies the row
    /// being updated.
    /// </summary>
    private void WriteBannerItem(int Bid, cESBannerItem sofa,
        int nRow = 0)
    {
        var _with19 = SubTable("ES_BannerItem");
        // The three-argument form also supplies the original key values, BannerId__0 and No_0. The
        // update uses these to match the stored row.
        _with19.SetFldValue("BannerId", Bid, sofa.BannerId__0, nRow);

        _with19.SetFldValue("No", sofa.No, sofa.No_0, nRow);
        _with19.SetFldValue("ObjName", sofa.ObjName, nRow);
        _with19.SetFldValue("ObjId", sofa.ObjId, nRow);
        _with19.SetFldValue("IsStart", sofa.IsStart ? 1 : 0, nRow);
        _with19.SetFldValue("No", sofa.No, nRow);
        _with19.SetFldValue("FilterFldId", sofa.FilterFldId, nRow);
    }

    /// <summary>
    /// Lists runtime banners joined to ES_BO for LogoImgData. Conditions are joined with " and ":
    /// BuiltIn at most the argument, an ACL check when userId is nonzero, and feature-level
    /// exclusions. Example: feature 3 hides Workbench only; feature 0 hides Workbench, RpaPub and
    /// RpaTask.
    /// </summary>
    public cESBanners GetAll(int BuiltIn, int userId = 0)
    {
        string strSql;
        string columns = "";
        string tables = "";
        string conditions = "";
        string order = "";
        columns = @"a.*,c.LogoImgData";
        tables = @" ES_Banner a,ES_BO c ";
        Pubfunc.f_appItemToList(" a.BannerId = c.ObjId ", ref conditions, " and "); 
        Pubfunc.f_appItemToList($" a.BuiltIn <= {BuiltIn} ", ref conditions, " and ");
        if (userId != 0)
        {
            // Restricts the list to banners that have a row for this user in ES_v_BOAclUser;
            // userId 0 skips the check.
            Pubfunc.f_appItemToList($" exists ( select 1 from ES_v_BOAclUser b Where b.UserId ={userId} and a.BannerId =b.ObjId ) ", ref conditions, " and ");
        }
        if (m_oConnState.loginInfo.feature <= 5) {
            Pubfunc.f_appItemToList($" a.BuiltInId <> {(Int32)Enum_BannerBuiltIn.Workbench} ", ref conditions, " and ");
        }
        if (m_oConnState.loginInfo.feature<=0) {
            Pubfunc.f_appItemToList($" a.BuiltInId <> {(Int32)Enum_BannerBuiltIn.RpaPub} ", ref conditions, " and ");
            Pubfunc.f_appItemToList($" a.BuiltInId <> {(Int32)Enum_BannerBuiltIn.RpaTask} ", ref conditions, " and ");
        }

        order = " ordNo asc ";
        strSql = SqlHelper.MakeSql(columns, tables, conditions, order, false, false, 0, 0, st.dbmsType);

        CLDBCommon.cESParams eParams = new CLDBCommon.cESParams();
        CLDBCommon.IESRecordset rsnew;
        // The same recordset fills two buffers. It loads the base-object table first, then
        // MoveFirst rewinds it so ES_Banner receives the same rows in the same order, which
        // ReadBanner's shared row index depends on.
        rsnew = m_oDba.ExecQuery(strSql, eParams);
        // Clears earlier rows and filters so the buffers hold only this query's results.
        this.ClearValuesAndFilter();
        if (!this.MainTable.GetListFromRs(rsnew))
        {
            base.SetErr(this.MainTable.ErrInfo);
            return null;
        }
        rsnew.MoveFirst();
        var oTable = SubTable("ES_Banner");
        if (!oTable.GetListFromRs(rsnew))
        {
            base.SetErr(oTable. ErrInfo);
            return null;
        }
        //构建返回BANNERS
        cESBanners uInst;
        cESBanner banner;
        uInst = new cESBanners();
        // Banners are inserted at their query position (ordNo ascending) under the key "B_" plus
        // BannerId.
        for (int i =0; i < oTable.RecordNum;i++) {
            banner = ReadBanner(i);
            uInst.Insert(i, banner, "B_" + banner.BannerId);
        }
        
        return uInst;
    }

    /// <summary>
    /// Lists banners for design use. It reads ES_Banner alone without the ES_BO join, and when
    /// userId is nonzero it requires an ES_DesignAcl row with Dgn = 1. It fails with a custom error
    /// message and appends results with Add rather than keyed Insert.
    /// </summary>
    public cESBanners GetDgnAll(int BuiltIn, int userId = 0)
    {
        string strSql;
        string columns = "";
        string tables = "";
        string conditions = "";
        string order = "";
        columns = @"a.*";
        tables = @" ES_Banner a ";
        Pubfunc.f_appItemToList($" a.BuiltIn <= {BuiltIn} ", ref conditions, " and ");
        if (userId != 0)
        {
            Pubfunc.f_appItemToList($" exists ( select 1 from ES_DesignAcl b where b.UserId = {userId} and a.BannerId = b.ObjId and Dgn = 1 ) ", ref conditions, " and ");
        }

        order = " OrdNo asc ";
        strSql = SqlHelper.MakeSql(columns, tables, conditions, order, false, false, 0, 0, this.m_oConnState.dbmsType);

        CLDBCommon.cESParams eParams = new CLDBCommon.cESParams();
        CLDBCommon.IESRecordset rsnew;
        rsnew = m_oDba.ExecQuery(strSql, eParams);
        ClearValuesAndFilter();
        var oTable = SubTable("ES_Banner");
        if (!oTable.GetListFromRs(rsnew))
        {
            SetErr("Error in cESBannerRepo.GetDgnAll:" + oTable.ErrDescription, CESEnum_ErrType.Customed, "");
            return null;
        }
        //构建返回BANNERS
        cESBanners uInst = new cESBanners();
        cESBanner banner;
        for (int i = 0; i < oTable.RecordNum; i++)
        {
            banner = ReadBanner(i);
            uInst.Add(banner);
        }

        return uInst;

    }

    /// <summary>
    /// Places the new banner after all others: OrdNo becomes the highest stored OrdNo plus one.
    /// Items are numbered on from the highest stored item No. Example: highest No 40 and three
    /// items give 41, 42, 43. After the base Add succeeds, the banner refreshes itself from the
    /// database.
    /// </summary>
    public bool Add(ref cESBanner banner)
    {
        banner.BaseObj.Name = banner.BannerName;
        banner.BaseObj.ObjType = CLDBCommon.CESEnum_objType.objBanner;
        banner.BaseObj.OpType = CESEnum_opType.opDisplay;
        banner.OrdNo = this.MaxOrd() + 1;
        // MaxOrd and MaxItemOrd run before WriteBanner, since they read through the same sub-table
        // objects that WriteBanner then fills.
        int ii = this.MaxItemOrd();
        foreach (cESBannerItem  item in banner. Items)
        {
            ii++;
            item.No = ii;
        }

        WriteBanner(banner);
        if (!this.Add(true,"", true))
        {
            return false;
        }
        banner.RefreshByDB_();
        return true;
    }
    /// <summary>
    /// Fetches a single ES_BannerItem row ordered by No descending and returns its No; a query
    /// failure is raised through ThrowError rather than returned.
    /// </summary>
    private int MaxItemOrd()
    {
        BOTable oTable = SubTable("ES_BannerItem");
        if (!oTable.GetList(false, "No", " No desc ", false, 1)) ThrowError(oTable.ErrDescription);
        return oTable.GetFldValue<int>("No");
    }

    /// <summary>
    /// Same top-one query on ES_Banner.OrdNo; Add uses it to append new banners at the end of the
    /// order.
    /// </summary>
    private int MaxOrd()
    {
        BOTable oTable = SubTable("ES_Banner");
        if (!oTable.GetList(false, "OrdNo", " OrdNo desc ", false, 1)) ThrowError(oTable.ErrDescription);
        return oTable.GetFldValue<int>("OrdNo");
    }

    /// <summary>
    /// Re-points the base object at BannerId, then numbers only new items (No 0) after the highest
    /// stored No. Example: Nos 5, 0, 7 with a stored maximum of 40 become 5, 41, 7. Name uniqueness
    /// per object type is checked only when the name differs from the loaded Name_0.
    /// </summary>
    public bool Update(ref cESBanner banner)
    {
        ClearErr();
        ClearValuesAndFilter();
        banner.BaseObj.ObjId = banner.BannerId;
        banner.BaseObj.Name = banner.BannerName;
        banner.BaseObj.ObjType = CLDBCommon.CESEnum_objType.objBanner;
        banner.BaseObj.OpType = CESEnum_opType.opDisplay;
        {
            int ii = this.MaxItemOrd();
            for (int i = 0;i <banner.Items.Count;i++) {
                if (banner.Items[i].No == 0) {
                    ii++;
                    banner.Items[i].No = ii;
                }
            }
        }
        WriteBanner(banner);
        if (banner.BaseObj.Name != banner.BaseObj.Name_0)
        {
            if (!MainTable.CheckKeyUnique("ObjType,ObjName", 0)) { SetErr(MainTable.ErrInfo); return false;}
        }
        if (!Update(true,"", false,""))
        {
            return false;
        }
        return true;
    }
    /// <summary>
    /// Id 0 is refused outright. Otherwise the base table is filtered by ObjId and the base Delete
    /// runs; the cascade keys declared in Init_ cover the banner row and its items.
    /// </summary>
    public bool Delete(int bannerId)
    {
        if (bannerId == 0) return false;
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjId", bannerId);
        if (!Delete(true,true, true))
        {
            return false;
        }
        return true;
    }

    /// <summary>
    /// ids is a comma-separated list of banner ids in the wanted order. The call loads those
    /// banners ordered by current OrdNo and hands the existing OrdNo values out in list order.
    /// Example: 10(1), 20(2), 30(3) with "30,10,20" gives 30→1, 10→2, 20→3. It returns false when
    /// nothing matches or the counts differ.
    /// </summary>
    public bool SetOrder(string  ids)
    {
        bool blnInTrans = false;
        try
        {
            ClearValuesAndFilter();
            // BeginTrans records in blnInTrans whether a transaction was opened, and the finally
            // block passes that flag to EndTrans on every exit path, including the early false
            // returns.
            BeginTrans(ref blnInTrans);

            BOTable oTable = this.SubTable("ES_Banner");
            oTable.SetFilterIn("BannerId",ids );

            if (!oTable.GetList(false, "BannerId,OrdNo", "ordNo" ))
            {
                ThrowError(oTable.ErrDescription);
            }
            if (oTable.RecordNum == 0)
            {
                return false;
            }
            var arrStr = ids.Split(',');
            // A repeated or unknown id makes the loaded row count differ from the list length, so
            // no order is written.
            if (oTable.RecordNum != arrStr.Length)
            {
                return false;
            }
           
            for (int i = 0; i < oTable.RecordNum;i++) {
                // Both the current and the original BannerId become ids[i], so row i keeps its
                // OrdNo but is saved against the banner listed at position i.
                oTable.SetFldValue("BannerId", int.Parse(arrStr[i]), int.Parse(arrStr[i]),i);

            }
            
            if (!oTable.Update2DB( -1,"BannerId", "OrdNo"))
            {
                ThrowError(oTable.ErrDescription);
            }
            return CommitTrans(ref blnInTrans);
        }
        catch (Exception ex)
        {
            // Parse errors from int.Parse and failures raised through ThrowError both end here as
            // a custom error and a false result.
            SetErr("Error in cESBannerRepo.SetOrder:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(blnInTrans);
        }
    }

    /// <summary>
    /// Loads one banner through the base GetOne using the ObjId filter, then reads row 0; returns
    /// null when the base load fails.
    /// </summary>
    public cESBanner GetOne(int bannerId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjId", bannerId);
        if (!GetOne()) return null;
        //构建返回BANNERS
        cESBanner banner = ReadBanner();
        return banner;
    }

    /// <summary>The names, in lower case, of banner bannerId's designers, whose objects the banner may offer to userId; null on an error.</summary>
    public List<string> GetDsUnameEnableAuths(int userId, int bannerId)
    {
        cESBanner banner = GetOne(bannerId);
        if (banner == null) return null;
        // The designer names come from the base object's DesignAcl list, lower-cased.
        return banner.BaseObj.DesignAcl.Select(a => a.DesignerName.ToLower()).ToList();
    }


    #region 动态Banner的菜单
    /// <summary>
    /// Intermediate menu node. val is the display text and key the tree key. A null subMenus, or a
    /// null value stored under a key, marks a leaf named by that key; an empty subMenus dictionary
    /// marks a branch with nothing under it, and BuildMenus drops it.
    /// </summary>
    private class DyanmicMenuTmp
    {
        public string val;
        public string key;
        public Dictionary<string, DyanmicMenuTmp> subMenus;
    }

    /// <summary>
    /// Flat mode gives one leaf per string keyed by the string, so callers pass distinct values.
    /// Otherwise a single entry "" holds all leaves in order. Example: ["A","B"] gives {A, B} flat,
    /// or {"": [A, B]}.
    /// </summary>
    private Dictionary<string, DynamicMenu> BuildMenus(List<string> strs, bool flat)
    {
        var returnVal = new Dictionary<string, DynamicMenu>();
        DynamicMenu root = new DynamicMenu() { SubMenus = new List<DynamicMenu>() };
        if (!flat)
        {
            returnVal.Add("", root);
        }
        foreach(string str in strs)
        {
            if (flat)
            {
                returnVal.Add(str, new DynamicMenu() { Name = str });
            }
            else
            {
                root.SubMenus.Add(new DynamicMenu() { Name = str });
            }
        }
        return returnVal;
    }

    /// <summary>
    /// convert turns a temporary node into a DynamicMenu recursively. A null subMenus gives a leaf;
    /// an empty dictionary gives null; a branch whose children all convert to null also gives null,
    /// so empty folders disappear at every depth. Example: X{a,b} and Y{} yield only X with a and
    /// b.
    /// </summary>
    private Dictionary<string, DynamicMenu> BuildMenus(Dictionary<string, DyanmicMenuTmp> nodeDict, bool flat)
    {
        var returnVal = new Dictionary<string, DynamicMenu>();
        DynamicMenu root = new DynamicMenu() { SubMenus = new List<DynamicMenu>() };
        DynamicMenu node;
        DyanmicMenuTmp tmpNode;
        Func<DyanmicMenuTmp, DynamicMenu> convert = null;
        convert = delegate (DyanmicMenuTmp menuNode)
        {
            if (menuNode.subMenus != null && menuNode.subMenus.Count == 0) return null;  // empty node
            DynamicMenu menu = new DynamicMenu() { Name = menuNode.val, SubMenus = new List<DynamicMenu>() };
            DynamicMenu child;
            if (menuNode.subMenus == null) return menu;
            foreach (var key in menuNode.subMenus.Keys)
            {
                var tn = menuNode.subMenus[key];
                // A null child entry is a leaf whose display text is its dictionary key.
                if (tn == null) tn = new DyanmicMenuTmp { val = key, subMenus = null };
                child = convert(tn);
                if (child != null)
                {
                    menu.SubMenus.Add(child);
                }
            }
            if (menu.SubMenus.Count == 0) return null;  //空菜单
            return menu;
        };
        foreach (var key in nodeDict.Keys)
        {
            tmpNode = nodeDict[key];
            if (tmpNode == null)
            {
                tmpNode = new DyanmicMenuTmp { val = key, subMenus = null };
            }
            node = convert(nodeDict[key]);
            if (node != null)
            {
                // In flat mode each surviving top-level node is stored under its dictionary key; a
                // folder keeps its converted children under a node named by tmpNode.val, and a
                // leaf becomes a name-only entry.
                if (flat)       
                {
                    if (node.SubMenus.Count != 0)       // 扁平化菜单，如果是目录
                    {
                        var children = new List<DynamicMenu>();
                        foreach (var n in node.SubMenus)
                        {
                            children.Add(n);
                        }
                        node = new DynamicMenu { Name = tmpNode.val, SubMenus = new List<DynamicMenu>() }; 
                        node.SubMenus.AddRange(children.ToArray());  
                        returnVal.Add(key, node);
                    }
                    else
                    {
                        returnVal.Add(key, new DynamicMenu { Name = tmpNode.val });
                    }
                }
                else
                {
                    root.SubMenus.Add(node);
                }
            }
        }
        // The tree root is added after the loop, so in non-flat mode the result holds the single
        // "" entry.
        if (!flat)
        {
            returnVal.Add("", root);
        }
        return returnVal;
    }

    /// <summary>
    /// Loads the dropdown standard through its own repository on the same connection state and runs
    /// it. Values from the first column are kept in recordset order, skipping blanks and repeats.
    /// Errors are copied from the dropdown repository and give null.
    /// </summary>
    private Dictionary<string, DynamicMenu> GetDropdownMenu(int stdId, bool flat)
    {
        ESStdDropdownRepo dropdownRepo = new ESStdDropdownRepo();
        dropdownRepo.Connect(st);
        ESStdDropdown dropdown = dropdownRepo.GetOne(stdId);
        if (dropdownRepo.ErrNumber != 0)
        {
            SetErr(dropdownRepo.ErrInfo);
            return null;
        }
        IESRecordset rs = dropdownRepo.Execute(dropdown);
        if (rs == null)
        {
            SetErr(dropdownRepo.ErrInfo);
            return null;
        }
        List<string> strs = new List<string>();
        while (!rs.eof)
        {
            string data = rs.get_fields(0, Missing.Value).ToString();
            if (!string.IsNullOrWhiteSpace(data) && !strs.Contains(data))
            {
                strs.Add(data);
            }
            rs.MoveNext();
        }
        return BuildMenus(strs, flat);
    }

    /// <summary>
    /// Runs the list standard, then reads its field definitions. The return column is the last
    /// field flagged IsReturnText, or the first field when none is. Grouping columns are IsGrp
    /// fields other than the return column, in field order. The last field with a nonzero TreeId
    /// supplies the tree id, the tree column name and TreeFldId.
    /// </summary>
    private Dictionary<string, DynamicMenu> GetListMenu(int stdId, bool flat)
    {
        ESStdListRepo listRepo = new ESStdListRepo();
        listRepo.Connect(st);
        ESStdList listDef = listRepo.GetOne(stdId);
        if (listDef == null)
        {
            SetErr(listRepo.ErrInfo);
            return null;
        }
        int hits = 0;
        IESRecordset rs = listRepo.Execute(listDef, ref hits, 0, 1, null, null, "", "", CESEnum_OrdType.eOrderByNone, "", "", "");
        if (rs == null)
        {
            SetErr(listRepo.ErrInfo);
            return null;
        }
        string returnText = listDef.Flds.Item(0).DispName;   // 没有返回列，取第一列
        var straightKey = 0;
        var treeName = "";
        var straightName = 0;
        List<string> groups = new List<string>();
        foreach(CESType_ListFld fld in listDef.Flds)
        {
            if (fld.IsReturnText)
            {
                returnText = fld.DispName;
            }
            if (fld.IsGrp && !fld.IsReturnText)                // 分组列
            {
                groups.Add(fld.DispName);
            }
            if (fld.TreeId != 0)
            {
                straightKey = fld.TreeId;
                treeName = fld.DispName;
                straightName = fld.TreeFldId;
            }
        }
        // Self grouping without any grouping columns falls back to a plain value list.
        if (listDef.GrpType == CESEnum_ListGrpType.GrpSelf && groups.Count == 0)
        {
            listDef.GrpType = CESEnum_ListGrpType.GrpNone;
        }

        if (listDef.GrpType == CESEnum_ListGrpType.GrpNone)
        {
            List<string> valStrs = new List<string>();
            while (!rs.eof)
            {
                string data = rs.get_fields(returnText, Missing.Value).ToString();
                if(!string.IsNullOrWhiteSpace(data) && !valStrs.Contains(data))
                {
                    valStrs.Add(data);
                }
                rs.MoveNext();
            }
            return BuildMenus(valStrs, flat);
        }
        else if (listDef.GrpType == CESEnum_ListGrpType.GrpSelf)
        {
            // Builds a nested path of group values per row, with the return value as a leaf at the
            // end. Example: groups Region, City and rows (East,A,x), (East,A,y), (West,B,x) give
            // East→A→{x,y} and West→B→{x}.
            Dictionary<string, DyanmicMenuTmp> valSnap = new Dictionary<string, DyanmicMenuTmp>();
            while (!rs.eof)
            {
                var cur = valSnap;
                string data;
                DyanmicMenuTmp tmpNode;
                foreach(string group in groups)
                {
                    data = rs.get_fields(group, Missing.Value).ToString();
                    if (cur.ContainsKey(data))
                    {
                        cur = cur[data].subMenus;
                    }
                    else
                    {
                        tmpNode = new DyanmicMenuTmp { val = data, subMenus = new Dictionary<string, DyanmicMenuTmp>() };
                        cur.Add(data, tmpNode);
                        cur = tmpNode.subMenus;
                    }
                }
                data = rs.get_fields(returnText, Missing.Value).ToString();
                // A blank return value still leaves its group path behind as an empty dictionary,
                // which BuildMenus later drops.
                if(!string.IsNullOrWhiteSpace(data) && !cur.ContainsKey(data))
                {
                    cur.Add(data, null);
                }
                rs.MoveNext();
            }
            return BuildMenus(valSnap, flat);
        }
        else if (listDef.GrpType == CESEnum_ListGrpType.GrpOther)
        {
            // Hangs list rows under nodes of another tree. Every tree node is indexed by its val
            // when TreeFldId is 0, otherwise by its key. Each row's return value becomes a leaf
            // under every node matching the row's tree column. Tree branches that receive no rows
            // stay empty and are pruned.
            var valSnap = GetTreeNodes(straightKey);
            var keyValParInfo = new Dictionary<string, List<DyanmicMenuTmp>>();
            bool byVal = straightName == 0;
            Action<DyanmicMenuTmp> pickupKeyValPar = null;
            pickupKeyValPar = delegate (DyanmicMenuTmp node)
            {
                var tmpVal = byVal ? node.val : node.key;
                if (!keyValParInfo.ContainsKey(tmpVal))
                {
                    keyValParInfo.Add(tmpVal, new List<DyanmicMenuTmp>());
                }
                keyValParInfo[tmpVal].Add(node);
                if (node.subMenus == null || node.subMenus.Count == 0)
                {
                    return;
                }
                foreach(var key in node.subMenus.Keys)
                {
                    pickupKeyValPar(node.subMenus[key]);
                }
            };
            foreach(var key in valSnap.Keys)
            {
                pickupKeyValPar(valSnap[key]);
            }

            var emptyKeys = new List<string>();
            while (!rs.eof)
            {
                var tmpTreeKey = rs.get_fields(treeName, Missing.Value).ToString();
                var tmpKey = rs.get_fields(returnText, Missing.Value).ToString();
                if (keyValParInfo.ContainsKey(tmpTreeKey))
                {
                    foreach(var parent in keyValParInfo[tmpTreeKey])
                    {
                        if (parent.subMenus != null && !parent.subMenus.ContainsKey(tmpKey)) parent.subMenus.Add(tmpKey, null);
                    }
                }
                else
                {
                    // Rows whose tree value matches no node are gathered once each and placed
                    // under a synthetic node stored under key "".
                    if (!emptyKeys.Contains(tmpKey))
                    {
                        emptyKeys.Add(tmpKey);
                    }
                }

                rs.MoveNext();
            }
            if(emptyKeys.Count > 0)
            {
                var root = new DyanmicMenuTmp { val = "",
                    subMenus = new Dictionary<string, DyanmicMenuTmp>() };
                foreach(var key in emptyKeys)
                {
                    root.subMenus.Add(key, null);
                }
                valSnap.Add("", root);
            }
            return BuildMenus(valSnap, flat);
        }
        // Any other grouping type yields null with no error set.
        return null;
    }

    /// <summary>
    /// Materialises the tree standard into the local database named by m_sLocalDbKey. It then reads
    /// table "Tree_" plus the tree id, with its k, v and fk columns, into items for BuildTreeNodes.
    /// Errors give null.
    /// </summary>
    private Dictionary<string, DyanmicMenuTmp> GetTreeNodes(int stdTreeId)
    {
        ESStdTreeRepo treeRepo = new ESStdTreeRepo();
        treeRepo.Connect(st);
        ESStdTree tree = treeRepo.GetOne(stdTreeId);
        if(tree == null)
        {
            SetErr(treeRepo.ErrInfo);
            return null;
        }
        var hits = 0;
        if(!treeRepo.CreateLocalData(m_sLocalDbKey, tree, ref hits))
        {
            SetErr(treeRepo.ErrInfo);
            return null;
        }
        var localDba = DBHelper.CreateDba2Local(m_sLocalDbKey);
        var rs = localDba.SelectTable("Tree_" +  tree.Id, "k,v,fk");
        List<CESType_StdValItem> data = new List<CESType_StdValItem>();
        while (!rs.eof)
        {
            data.Add(new CESType_StdValItem
            {
                Key = rs.get_fields("k", Missing.Value).ToString(),
                Val = rs.get_fields("v", Missing.Value).ToString(),
                Fkey = rs.get_fields("fk", Missing.Value).ToString()
            });
            rs.MoveNext();
        }
        return BuildTreeNodes(data);
    }

    /// <summary>
    /// Nodes with no children become leaves (subMenus null) before conversion. Every tree node
    /// therefore survives BuildMenus, unlike the list-over-tree case, where childless nodes are
    /// dropped.
    /// </summary>
    private Dictionary<string, DynamicMenu> GetTreeMenu(int stdTreeId, bool flat)
    {
        var data = GetTreeNodes(stdTreeId);
        var leaves = new List<DyanmicMenuTmp>();
        Action<DyanmicMenuTmp> pickLeaf = null;
        pickLeaf = delegate(DyanmicMenuTmp node)
        {
            if (node.subMenus == null || node.subMenus.Count == 0)
            {
                leaves.Add(node);
                return;
            }
            foreach(var key in node.subMenus.Keys)
            {
                pickLeaf(node.subMenus[key]);
            }
        };
        foreach(var key in data.Keys)
        {
            pickLeaf(data[key]);
        }
        foreach(var item in leaves)
        {
            item.subMenus = null;
        }
        return BuildMenus(data, flat);
    }

    /// <summary>
    /// Turns key/value/parent rows into a forest keyed by root key. The Fkey of each passed item is
    /// rewritten: a self-reference or a parent key that no item has becomes "", making that item a
    /// root.
    /// </summary>
    private Dictionary<string, DyanmicMenuTmp> BuildTreeNodes(List<CESType_StdValItem> data)
    {
        var treeNodes = new Dictionary<string, DyanmicMenuTmp>();    // key -> treeNodes
        var entityMap = new Dictionary<string, List<CESType_StdValItem>>();  // fk-> entity
        var entitySet = new HashSet<string>();   //key set

        foreach (var entity in data)
        {
            if (!entitySet.Contains(entity.Key))
                entitySet.Add(entity.Key);
        }
        foreach(var entity in data)
        {
            if (entity.Key == entity.Fkey)
                entity.Fkey = "";                   // 防止自回环
            if(!entitySet.Contains(entity.Fkey))    // 当作根节点
                entity.Fkey = "";

            // Groups items by parent key so each parent's children can be attached in one step.
            if (!entityMap.ContainsKey(entity.Fkey))
            {
                entityMap.Add(entity.Fkey, new List<CESType_StdValItem>());
            }
            entityMap[entity.Fkey].Add(entity);
        }
        var buffer = new Stack<DyanmicMenuTmp>();
        var keysForRoot = new List<string>();
        // Roots exist only when some item has parent ""; each root is keyed by its own Key in the
        // result and pushed for expansion.
        if (entityMap.ContainsKey(""))
        {
            keysForRoot.Add("");
        }
        foreach(var key in keysForRoot)
        {
            if (keysForRoot.Count == 1 && string.IsNullOrEmpty(key))
            {
                foreach (var item in entityMap[key])
                {
                    var curEntity = new DyanmicMenuTmp { val = item.Val, key = item.Key, subMenus = new Dictionary<string, DyanmicMenuTmp>() };
                    buffer.Push(curEntity);
                    treeNodes.Add(curEntity.key, curEntity);
                }
                continue;
            }
            var node = new DyanmicMenuTmp { val = key, key = key, subMenus = new Dictionary<string, DyanmicMenuTmp>() };
            buffer.Push(node);
            treeNodes.Add(key, node);
        }
        DyanmicMenuTmp curNode;
        // Depth-first expansion with an explicit stack. Removing each parent's group after
        // attaching it expands every parent key only once. Items in a cycle that no root reaches,
        // such as A→B and B→A, never appear.
        while (buffer.Count > 0)
        {
            curNode = buffer.Pop();
            if (entityMap.ContainsKey(curNode.key))
            {
                foreach (var item in entityMap[curNode.key])
                {
                    var child = new DyanmicMenuTmp { val = item.Val, key = item.Key, subMenus = new Dictionary<string, DyanmicMenuTmp>() };
                    curNode.subMenus.Add(child.key, child);
                    buffer.Push(child);
                }
                entityMap.Remove(curNode.key);
            }
        }
        return treeNodes;
    }

    /// <summary>
    /// Looks up the fill standard by id. Exactly one match is dispatched by type to the dropdown,
    /// list or tree builder. Anything else returns an empty dictionary, while the builders return
    /// null on error, so callers can tell "no menu" from a failure.
    /// </summary>
    public Dictionary<string, DynamicMenu> GetDynamicMenu(int stdId, bool flat)
    {
        Dictionary<string, DynamicMenu> menus = new Dictionary<string, DynamicMenu>();
        var fillStdRepo = new ESFillStdRepo();
        fillStdRepo.Connect(st);
        var fillStds = fillStdRepo.GetAll(new CESType_FilterDropdown
        {
            Id = stdId.ToString()
        });
        if (fillStds.Count == 1)
        {
            var std = fillStds[0];
            if (std.StdType == CESEnum_StdType.stdDropdown)
            {
                return GetDropdownMenu(stdId, flat);
            }
            else if (std.StdType == CESEnum_StdType.stdList)
            {
                return GetListMenu(stdId, flat);
            }
            else if (std.StdType == CESEnum_StdType.stdTree)
            {
                return GetTreeMenu(stdId, flat);
            }
        }
        return menus;
    }

    #endregion 
}

/// <summary>Built-in banners beyond CESEnum_BannerBuiltInId that the feature level hides.</summary>
public enum Enum_BannerBuiltIn
{
    /// <summary>
    /// Compared with BuiltInId in GetAll. These ids are above 6, so ReadBanner never reloads the
    /// names of these banners from resources.
    /// </summary>
    Workbench = 8,
    RpaPub = 9,
    RpaTask = 10
}
