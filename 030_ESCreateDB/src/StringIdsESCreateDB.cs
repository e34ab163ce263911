/// <summary>
/// Ids of the tool's resource strings (ResourceControl.LoadResString looks them up as "R" + id); the
/// callers pass the default text beside each id.
/// </summary>
static class StringIdsESCreateDB
{
    public const int _39214 = 39214;
    public const int _39215 = 39215;
    public const int _39216 = 39216;
    public const int _39405 = 39405;
    public const int _39410 = 39410;
    public const int _39412 = 39412;
    public const int _39413 = 39413;
    public const int _39417 = 39417;
    public const int _39418 = 39418;
    public const int _39419 = 39419;
    public const int _39420 = 39420;
    public const int _39421 = 39421;
    public const int _39427 = 39427;
    public const int _39428 = 39428;
    public const int _41105 = 41105;
}
