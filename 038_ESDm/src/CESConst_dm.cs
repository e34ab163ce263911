/// <summary>
/// String constants shared by the document-management code: a backslash path separator, three
/// folder names and one key string.
/// </summary>
internal static class CESConst_dm
{
    /// <summary>
    /// 目录分隔符
    /// </summary>
    public const string kFolderPathNameSplitChar = "\\";

    public const string kDirTrunk = "trunk";

    public const string kDirHistory = "history";

    public const string kDirBaseline = "baseline";

    public const string cstWinUserPwdKey = "YOUR_WIN_USER_PWD_KEY";
}
