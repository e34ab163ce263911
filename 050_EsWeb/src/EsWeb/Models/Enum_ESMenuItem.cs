namespace EsWeb.Models
{
    /// <summary>What a mobile function links to (MbFuncInfo.LinkType): a form or a query.</summary>
    public enum Enum_ESMenuItem
    {
        Rt = 0,
        Qry = 1
    }
}
