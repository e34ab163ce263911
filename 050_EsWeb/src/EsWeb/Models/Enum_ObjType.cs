namespace EsWeb.Models
{
    /// <summary>Object types the mobile desk reads: a plain entry of the user's menu (ES_v_UserMenu.objType 4, kept for an agent too), and the mobile menus a user is granted (cBO objMbMenu).</summary>
    public enum Enum_ObjType
    {
        Menu = 4,
        ESAuthority = 9
    }
}
