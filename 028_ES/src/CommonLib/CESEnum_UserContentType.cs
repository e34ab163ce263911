using CommonLib;

namespace CommonLib
{
    /// <summary>
    /// Values are explicit; new content types go after Dashboard (4).
    /// </summary>
    public enum CESEnum_UserContentType
    {
        Default = 0,
        Map = 1,
        Todo = 2,
        qry = 3,
        Dashboard = 4
    }

}
