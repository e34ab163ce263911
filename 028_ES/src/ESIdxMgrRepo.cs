/// <summary>
/// The index manager that ESStdOCRRepo joins to its connection, so that its work commits or rolls
/// back with the OCR standard's save.
/// </summary>
public class ESIdxMgrRepo : BOSet
{
}
