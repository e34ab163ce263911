/// <summary>
/// How a new-case rule fills the new case's filler: from the value the user chose last time, or
/// from a field of the source form (FillerRtfId).
/// </summary>
public enum Enum_FillerType
{
    es_FillByPreValue = 0,
    es_FillByRtf = 1
}
