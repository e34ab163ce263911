/// <summary>Kind of data table a table filter asks for (CESType_FilterDbTable.tableType).</summary>
public enum CESEnum_UserTableType
{
    /// <summary>Built by a user (BuiltIn 0, DsId 0).</summary>
    usrTable = 1,
    /// <summary>Built in (BuiltIn 1).</summary>
    sysTable = 2,
    /// <summary>Imported from an outside data source (BuiltIn 0, DsId not 0).</summary>
    fpTable = 3
}
