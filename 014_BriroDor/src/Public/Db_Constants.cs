namespace BriroDor.Public
{
    /// <summary>Names shared by the business-object tables.</summary>
    public static class Db_Constants
    {
        /// <summary>The key column of every table (the managers' "where Id=@Id").</summary>
        public const string ID_FIELD_NAME = "Id";
    }
}
