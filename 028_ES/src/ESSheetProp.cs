/*
 * Holds one named sheet property with two stored values and a display value, tied to a sheet and a
 * document.
 */
using System.Web;
using ESBasic;

public class ESSheetProp : BOItem
{
    #region 属性
    public int PropType;
    internal int _PropType;
    public int Sh;
    internal int _Sh;

    public string RtId = ""; //所属文档ID
    internal string _RtId = "";

    public string PropName = "";
    internal string _PropName = "";

    public string PropValue1 = "";	//属性值1

    public string PropValue2 = "";	//属性值2

    public string DisplayValue = "";	//属性展示值
    #endregion

    /// <summary>
    /// Sh and RtId are kept, so the property stays attached to its sheet and document.
    /// </summary>
    public void Reset()
    {
        this.PropType = 0;
        this.PropName = "";
        this.PropValue1 = "";
        this.PropValue2 = "";
        this.DisplayValue = "";
    }

    internal override void RefreshByDB_()
    {
    }
}
