namespace EsWeb.Models
{
    /// <summary>Object types of the menu items and objects that the mobile desk reads (CESType_ESMenuItem.ObjType, cBO.ObjType).</summary>
    public enum Enum_ObjType
    {
        Menu = 9,
        ESAuthority = 10
    }
}
