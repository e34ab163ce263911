namespace EsWeb.Models
{
    /// <summary>What a saved data filter applies to (CESType_DataFilter.TvType, an int): the values of the desktop's
    /// CesEnum_FilterType, with the query views (3) that the web saves and its free tables.</summary>
    public static class Enum_TVType
    {
        public const int Tmp = 0, Todo = 1, Done = 2, Qry = 3, PopList = 4, Filter = 5, FreeTable = 6;
    }
}
