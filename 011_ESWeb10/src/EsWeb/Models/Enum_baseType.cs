using System.Web;

namespace EsWeb.Models
{
    /// <summary>
    /// Members without a value count on by one, so esTypeNum is 1, esTypeLink is 7 and esTypeFp is
    /// 21.
    /// </summary>
    public enum Enum_baseType
    {
        esTypeNone = 0,
        esTypeNum,
        esTypeString,
        esTypeDate,
        esTypeLogic,
        esTypeVar,
        esTypePic,
        esTypeLink,
        esTypeUrl = 20,//超链
        esTypeFp,//引用字段
        esType2dBarcode = 22,//动态条码
        esTypeEncode = 23,//编码
        esTypeSign = 24//签字
    }
}
