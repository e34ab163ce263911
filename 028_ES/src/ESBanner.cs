/*
 * Holds banner data for storage: cESBannerItem is one entry of a banner, naming an object, a class
 * and a filter field. cESBanner wraps a base object and a list of such entries. Fields ending in
 * "_0" or "__1" keep key values as of the last load or save. After a save, cESBanner.RefreshByDB_
 * takes the banner id from the base object and writes it into every entry.
 * cESBannerItem.RefreshByDB_ leaves its fields unchanged.
 */
#pragma warning disable CS0436
using System.Data.Common;
using Newtonsoft.Json;

public class cESBannerItem : BOItem {
    //扩展
    public int ObjId = 0;
    public string ObjName = "";
    public int ClassId = 0;
    public string ClassName = "";
    public string ClassFullName = "";
    public bool IsStart = false;
    public int FilterFldId = 0;
    internal int FilterFldId_0 = 0;
    public string FilterFldName = "";

    public int No = 0;
    internal int No_0 = 0;

    internal int ClassId_0 = 0;
    internal int BannerId__0 = 0;
    internal int BannerId__1 = 0;

    internal override void RefreshByDB_() {
    }
}

public class cESBannerItems : BOList<cESBannerItem> {}

public class cESBanner : BOItem {
    public CESEnum_StartType StartPoint = CESEnum_StartType.stToMap;
    public cBO BaseObj = new cBO();
    public bool BuiltIn = false;
    public int MapId = 0; //关联的图形
    public int BuiltInId = 0;
    public int BannerId = 0;
    public int BannerId_0 = 0;
    public string BannerName = "";
    public string BannerNo = "";
    public int OrdNo = 0;
    public int Ord { get { return OrdNo; } set { OrdNo = value; } }
    /// <summary>The banner's picture (its object's logo file).</summary>
    public string Url { get { return BaseObj.LogoPath; } }
    public bool ShowLeftTree = false;
    public bool AutoExpand = false;
    public bool HideFolder = false;
    public bool IsDynamic = false;

    public cESBannerItems Items = new cESBannerItems();
    public int StdId = 0; //选中的样本库（不保存）
    public CESEnum_DynamicLayout Layout;
    internal override void RefreshByDB_() {
        // The banner id comes from BaseObj.ObjId, so the base object must already carry its saved
        // id when this runs. For example, ObjId 42 sets BannerId and BannerId_0 to 42.
        BannerId = BaseObj.ObjId;
        BannerId_0 = BannerId;
        // Each entry gets the same id in both of its banner-id copies; with ObjId 42, every item
        // ends up with BannerId__0 = BannerId__1 = 42.
        foreach (cESBannerItem item in Items) {
            item.BannerId__0 = BannerId;
            item.BannerId__1 = BannerId;
        }
    }
}

public class cESBanners : BOList<cESBanner> {}
#pragma warning restore CS0436
