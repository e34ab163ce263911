/*
 * Enumerates four SQL object type codes, numbered 0 through 3 in order.
 */
namespace VelbeTra
{
    public enum Enum_SqlObjectType
    {
        P,
        FN,
        TF,
        IF
    }
}
