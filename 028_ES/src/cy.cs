/// <summary>
/// A template field whose value is filled automatically (system variable or auto id), as
/// ESRtFieldRepo.GetAutoValueFlds reads it for the case code in cESM.
/// </summary>
internal class cy
{
    internal int clr;                       // RttId
    internal int cls;                       // RtfId
    internal CESEnum_StdType clt;           // StdType
    internal string clu;                    // StdName
    internal int clv;                       // StdBuiltInId
    internal int clw;                       // StdValRefresh
    internal int clx;                       // HeadMark
    internal int cly;                       // Style
    internal CESEnum_BaseType clz;          // BaseType
    internal int cma;                       // L
    internal int cmb;                       // D
}
