/// <summary>
/// A template field whose value is filled automatically (system variable or auto id), as
/// ESRtFieldRepo.GetAutoValueFlds reads it for the case code in cESM.
/// </summary>
internal class AutoValueFld
{
    internal int RttId;
    internal int RtfId;
    internal CESEnum_StdType StdType;
    internal string StdName;
    internal int StdBuiltInId;
    internal int StdValRefresh;
    internal int HeadMark;
    internal int Style;
    internal CESEnum_BaseType BaseType;
    internal int L;
    internal int D;
}
