namespace EsWeb.Models
{
    /// <summary>How the mobile desk opens an item (SubItem.act): the form to fill, its web page, or a query.</summary>
    public enum Enum_ModuleItemLinkType
    {
        mlitRt = 1,
        mlitWeb = 2,
        mlitFuncQuery = 3
    }
}
