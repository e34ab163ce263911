/// <summary>
/// Writes one document-management log entry (ES_DMLOG with its one detail row, and the general log) on the caller's
/// connection, as the repositories call it after each operation.
/// </summary>
internal static class DmLogHelper
{
    internal static bool SaveNewLog(CESTypeConnState st, string funcName, string desc, int objId, CESENUM_DMLOG_OBJTYPE objType,
        CESENUM_DMLOG_OPTYPE opType, string opSpec, int repositoryId, string pathId, string content = "", int docRevision = 0)
    {
        return new ESDmLogRepo(st).Save(new ESDmLog(funcName, desc, objId, objType, opType, opSpec, repositoryId, pathId, content, docRevision));
    }
}
