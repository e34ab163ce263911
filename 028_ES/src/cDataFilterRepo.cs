/*
 * Stores user data filters (CESType_DataFilter) in the ES_UserDataFilter main table. Every public
 * query first calls ClearValuesAndFilter, because filters and values on MainTable carry over
 * between calls. It then sets filters and reads results back through ReadDataFilter. Saving writes
 * one filter into row 0 through the private SetDataFilter, then runs Add or Update. Init_ declares
 * the columns and two sub tables; in this class they are used only to narrow GetAll by banner or
 * by agent user.
 */
#pragma warning disable CS0436
using System;
using CLDBCommon;

/// <summary>
/// 数据过滤器类
/// </summary>
public class cDataFilterRepo : BOSet
{
    /// <summary>
    /// 初始化数据集合
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("ES_UserDataFilter", "ES_v_UserDataFilter");

        AddFldInMain("DfId", ESDataTypes.FTInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
                     0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("RtId", ESDataTypes.FTChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
                     20, false, CESEnum_SysId.none, false);
        AddFldInMain("UserId", ESDataTypes.FTInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
                     0, false, CESEnum_SysId.none, false);
        AddFldInMain("TvType", ESDataTypes.FTInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
                     0, false, CESEnum_SysId.none, false);
        AddFldInMain("DataFilter", ESDataTypes.FTChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
                     0, false, CESEnum_SysId.none, false);
        AddFldInMain("FilterDesc", ESDataTypes.FTChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
                     500, false, CESEnum_SysId.none, false);
        AddFldInMain("FilterName", ESDataTypes.FTChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
                     50, false, CESEnum_SysId.none, false);
        AddFldInMain("DataType", ESDataTypes.FTInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
                     0, false, CESEnum_SysId.none, false);
        AddFldInMain("TId", ESDataTypes.FTInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
                     0, false, CESEnum_SysId.none, false);
        //扩展
        AddFldInMain("ItmType", ESDataTypes.FTChar, "", "",
                          0, false, CESEnum_SysId.none, true);
        // ObjId, like ItmType above, is declared with a final true flag. CESType_DataFilter has no
        // ObjId member; the column is the join key to ES_BannerItem below.
        AddFldInMain("ObjId", ESDataTypes.FTInteger, "", "",
                         0, false, CESEnum_SysId.none, true);

        // FilterName is an alternate key; ExistsName lets callers check for a clash before saving.
        MainTable.AddAk("FilterName");

        AddSubTable("ES_BannerItem");
        AddFldInSub("ES_BannerItem", "ObjId", ESDataTypes.FTInteger);
        AddFldInSub("ES_BannerItem", "BannerId", ESDataTypes.FTInteger);
        // Banner items join to filters on ObjId, and GetAll narrows them by BannerId.
        AddFk("ES_BannerItem", "ObjId", "ObjId", Enum_DelAction.none);


        AddSubTable("ES_v_UserAgent");
        AddFldInSub("ES_v_UserAgent", "RtId", ESDataTypes.FTChar);
        AddFldInSub("ES_v_UserAgent", "UserId", ESDataTypes.FTInteger);
        AddFldInSub("ES_v_UserAgent", "AgentUserId", ESDataTypes.FTInteger);
        // The agent view joins on the pair UserId,RtId, and GetAll narrows it by AgentUserId.
        AddFk("ES_v_UserAgent", "UserId,RtId", "UserId,RtId", Enum_DelAction.none);
    }

    /// <summary>
    /// 读取数据过滤器
    /// </summary>
    /// <param name="index">记录索引</param>
    /// <returns></returns>
    private CESType_DataFilter ReadDataFilter(int index = 0)
    {
        CESType_DataFilter dataFilter = new CESType_DataFilter();
        dataFilter.DfId = MainTable.GetFldValue<int>("DfId", index);
        // The shadow copies start equal to the loaded values, so a later save passes the row's
        // original DfId and FilterName.
        dataFilter.DfId_0 = dataFilter.DfId;
        dataFilter.RtId = MainTable.GetFldValue<string>("RtId", index);
        dataFilter.UserId = MainTable.GetFldValue<int>("UserId", index);
        dataFilter.TvType = MainTable.GetFldValue<int>("TvType", index);
        dataFilter.DataFilter = MainTable.GetFldValue<string>("DataFilter", index);
        dataFilter.FilterDesc = MainTable.GetFldValue<string>("FilterDesc", index);
        dataFilter.FilterName = MainTable.GetFldValue<string>("FilterName", index);
        dataFilter.FilterName_0 = dataFilter.FilterName;
        dataFilter.DataType = MainTable.GetFldValue<int>("DataType", index);
        dataFilter.TId = MainTable.GetFldValue<int>("TId", index);
        dataFilter.ItmType = MainTable.GetFldValue<string>("ItmType", index);
        return dataFilter;
    }

    /// <summary>
    /// 设置数据过滤器
    /// </summary>
    /// <param name="df">数据过滤器</param>
    private void SetDataFilter(CESType_DataFilter df)
    {
        // A filter is always written into row 0, one record per save.
        int index = 0;
        // DfId and FilterName are passed with their original values as well as the new ones; the
        // other columns get only the new value. ItmType is read but never written here.
        MainTable.SetFldValue("DfId", df.DfId, df.DfId_0, index);
        MainTable.SetFldValue("RtId", df.RtId, index);
        MainTable.SetFldValue("UserId", df.UserId, index);
        MainTable.SetFldValue("TvType", df.TvType, index);
        MainTable.SetFldValue("DataFilter", df.DataFilter, index);
        MainTable.SetFldValue("FilterDesc", df.FilterDesc, index);
        MainTable.SetFldValue("FilterName", df.FilterName, df.FilterName_0, index);
        MainTable.SetFldValue("DataType", df.DataType, index);
        MainTable.SetFldValue("TId", df.TId, index);
    }

    /// <summary>
    /// 创建cDataFilterRepo对象
    /// </summary>
    public cDataFilterRepo()
    {
        Init_();
    }

    /// <summary>
    /// 获取数据过滤器集合
    /// </summary>
    /// <param name="userId">用户ID</param>
    /// <param name="rtId">数据应用</param>
    /// <param name="tvType">数据类型</param>
    /// <param name="agentId">代理人ID</param>
    /// <param name="tId">应用主数据ID</param>
    /// <param name="isTmp">是否是临时条件</param>
    /// <param name="bannerId">横幅ID</param>
    /// <returns>数据过滤器集合</returns>
    public ESDataFilters GetAll(int userId, string rtId = "", int tvType = 0, int agentId = 0, int tId = 0, bool isTmp = true, int bannerId = 0)
    {
        ClearValuesAndFilter();
        BOTable subTable = null;
        // isDel becomes false only when a sub-table filter is applied; it is passed on as the
        // second argument to __GetMtable.
        bool isDel = true;
        // A tvType of -1 means no exact tvType match is set.
        if (tvType != -1)
        {
            MainTable.SetFilter("tvType", tvType);
        }
        // Trace: tvType -1 with isTmp true keeps types 0 and 3. With isTmp false, types 1 and 2
        // are kept, whatever tvType is.
        if (isTmp)
        {
            if (tvType == -1)
            {
                MainTable.SetFilterIn("tvType", "0,3");
            }
        }
        else
        {
            MainTable.SetFilterIn("tvType", "1,2");
        }
        if (!string.IsNullOrEmpty(rtId))
        {
            // rtId is a list for an IN filter, such as "A,B". When it is given, bannerId and
            // agentId are ignored.
            MainTable.SetFilterIn("RtId", rtId);
        }
        else
        {
            if (bannerId != 0)
            {
                subTable = SubTable("ES_BannerItem");
                subTable.SetFilter("BannerId", bannerId);
                isDel = false;
            }
            // If both bannerId and agentId are non-zero, both sub tables get a filter; the
            // subTable variable only holds the last one.
            if (agentId != 0)
            {
                subTable = SubTable("ES_v_UserAgent");
                subTable.SetFilter("AgentUserId", agentId);
                isDel = false;
            }
        }
        // A userId of 0 leaves the owner unfiltered.
        if (userId != 0)
        {
            MainTable.SetFilter("UserId", userId);
        }
        // A failed read returns null, not an empty collection.
        if (!__GetMtable(false, isDel))
        {
            return null;
        }
        CESType_DataFilter cESType_DataFilter = null;
        ESDataFilters eSDataFilters = new ESDataFilters();
        for (int i = 0; i < MainTable.RecordNum;i++ )
        {
            cESType_DataFilter = ReadDataFilter(i);
            eSDataFilters.Add(cESType_DataFilter);
        }
        return eSDataFilters;
    }

    /// <summary>
    /// 保存数据过滤器
    /// </summary>
    /// <param name="list">数据过滤器集合</param>
    public bool Save(ref ESDataFilters list)
    {
        // An empty list counts as a successful save.
        if (list.Count == 0)
        {
            return true;
        }
        CESType_DataFilter cESType_DataFilter = null;
        // Saving stops at the first failing item; items before it stay saved and keep their new
        // ids.
        for (int i = 0; i < list.Count;i++ )
        {
            cESType_DataFilter = list.Item(i);
            if (!SetDataFilter(ref cESType_DataFilter))
            {
                return false;
            }
        }
        return true;
    }

    /// <summary>
    /// 保存数据过滤器
    /// </summary>
    /// <param name="x">数据过滤器</param>
    public bool SetDataFilter(ref CESType_DataFilter x)
    {
        // A DfId of 0 marks a filter not yet stored.
        bool isAdd = x.DfId == 0;
        try
        {
            if (isAdd)
            {
                // A new id is taken before the row is filled, so the insert carries it.
                x.DfId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdDFId);
            }
            SetDataFilter(x);
            bool result = false;
            if (isAdd)
            {
                result = Add();
            }
            else
            {
                result = Update();
            }
            // Only a successful write syncs the shadow copies; a failed insert resets DfId to 0,
            // so a retry is again treated as new.
            if (result)
            {
                x.UpdateSaveState();
            }
            else if (isAdd)
            {
                x.DfId = 0;
            }
            return result;
        }
        catch (Exception ex)
        {
            // An exception is recorded through SetErr, and the caller gets false instead of the
            // exception.
            SetErr(@"Error in cDataFilterRepo.SetDataFilter: " + ex.Message);
            if (isAdd)
            {
                x.DfId = 0;
            }
            return false;
        }
    }

    /// <summary>
    /// 获取过滤条件
    /// </summary>
    /// <param name="dfId">数据过滤器ID</param>
    /// <returns>过滤条件</returns>
    public string GetFilters(int dfId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("DfId", dfId);
        // Only the DataFilter column is read. An error returns "" with the error recorded; a
        // missing id also returns "" but records nothing.
        if (!MainTable.GetOne("DataFilter", false))
        {
            SetErr(MainTable.ErrInfo);
            return "";
        }
        if (MainTable.RecordNum == 0)
        {
            return "";
        }
        return MainTable.GetFldText("DataFilter", 0);
    }

    /// <summary>
    /// 获取数据过滤器
    /// </summary>
    /// <param name="dfId">数据过滤器ID</param>
    /// <returns>数据过滤器</returns>
    public CESType_DataFilter GetDataFilter(int dfId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("DfId", dfId);
        // GetDataFilter returns null both on error and when no row has this id; only the error
        // case calls SetErr.
        if (!MainTable.GetOne(""))
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        if (MainTable.RecordNum == 0)
        {
            return null;
        }
        return ReadDataFilter();
    }

    /// <summary>
    /// 是否存在同名的数据过滤器
    /// </summary>
    /// <param name="dfId">数据过滤器ID</param>
    /// <param name="name">名称</param>
    /// <returns>是否存在同名的数据过滤器</returns>
    public bool ExistsName(int dfId, string name)
    {
        ClearValuesAndFilter();
        // The filter's own id is excluded, so keeping its current name is not a clash. With dfId 5
        // and name "A", row 5 "A" is ignored and row 7 "A" counts. Pass 0 for a filter not yet
        // saved.
        MainTable.SetFilter("DfId", dfId, "<>");
        MainTable.SetFilter("FilterName", name);
        if (!MainTable.GetOne("DfId", false))
        {
            SetErr(MainTable.ErrInfo);
            // A read error returns false, the same as "no duplicate".
            return false;
        }
        return MainTable.RecordNum > 0;
    }

    /// <summary>
    /// 删除数据过滤器
    /// </summary>
    /// <param name="ids">数据过滤器ID列表</param>
    /// <returns>删除数据过滤器是否成功</returns>
    public bool DeleteFilters(string ids)
    {
        ClearValuesAndFilter();
        // ids is a comma-separated list for an IN filter, such as "3,8"; every matching row is
        // deleted.
        MainTable.SetFilterIn("DfId", ids);
        return Delete();
    }
}
#pragma warning restore CS0436
