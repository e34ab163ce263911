/// <summary>The states of a document (ESDmDoc.State, an int): Free is not checked out, the core's
/// CESENUM_DMDOC_STATE.kDmDocStateReadonly.</summary>
public static class CesEnum_DocState
{
    public const int Free = (int)CESENUM_DMDOC_STATE.kDmDocStateReadonly;
}
