/// <summary>
/// Eight filter kinds with explicit int values 0 to 7, so reordering the members would not change
/// any member's number.
/// </summary>
public enum CESENUM_DMDOCS_FILTER : int
{
    kFilterRepositoryId = 0,
    kFilterFolderId = 1,
    kFilterFolderIdIncludeSubDir = 2,
    kFilterRcIdBeLinked = 3,
    kFilterDocIds = 4,
    kFilterDocIdGetLinkDocs = 5,
    kFilterDocIdGetDependDocs = 6,
    kFilterDocIdGetBeDependDocs = 7,
}
