namespace MiviBex.Common
{
    /// <summary>
    /// The ES system database, which holds the applications, users and sessions.
    /// </summary>
    public static class SystemCommon
    {
        public const string DbName = "ESSystem";
    }
}
