// The native CESDB structs that the four wrapper files point at. The native library can't be had:
// the pointers stay null and the managed classes beside them (DBAccessor.cs) do the work.
namespace CESDB
{
    public struct DBAgent { }
    public struct CDBAccessor { }
    public struct CDBIRecordset { }
    public struct ESParams { public struct ESItemDef { } }
}
