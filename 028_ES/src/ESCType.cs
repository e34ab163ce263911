/*
 * CESType_DataFilter is one stored data-filter row. DfId_0 and FilterName_0 hold the values last
 * loaded or saved, and UpdateSaveState syncs them to the current values. ESDataFilters keys its
 * entries by FilterName.
 */
#pragma warning disable CS0436

using System.Data.Common;
using System.Xml.Serialization;
using Newtonsoft.Json;

/// <summary>
/// 文件过滤器类
/// </summary>
public class CESType_DataFilter
{
    public int DfId = 0;
    internal int DfId_0 = 0;
    public int UserId = 0;
    public int TvType = 0;
    public int DataType = 0;
    public int TId = 0;
    public string RtId = "";
    public string DataFilter = "";
    public string FilterName = "";
    internal string FilterName_0 = "";
    public string FilterDesc = "";
    //扩展
    public string ItmType = "";
    internal void UpdateSaveState()
    {
        DfId_0 = DfId;
        FilterName_0 = FilterName;
    }
}

public class ESDataFilters : BOList<CESType_DataFilter>
{
    public void Add(CESType_DataFilter item)
    {
        this.Add(item.FilterName, item);
    }
}
#pragma warning restore CS0436
