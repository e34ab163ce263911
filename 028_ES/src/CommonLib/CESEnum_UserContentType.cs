using CommonLib;

namespace CommonLib
{
#if DUPLICATE_COPY // CLDBCommon's copy (from 030) is built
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
#endif

}
