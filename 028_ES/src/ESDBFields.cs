/*
 * Keyed list of ESDBField: both Add overloads register a field under its Name together with its
 * Id, the second first building the field from its parts.
 */
using CLDBCommon;

public class ESDBFields : BOList<ESDBField>
{
    public void Add(ESDBField f)
    {
        Add(f.Name, f, f.Id);
    }

    public void Add(int id, string name, string realName, CESEnum_BaseType baseType, bool notNull, bool isUnique)
    {
        ESDBField f = new ESDBField();
        f.Id = id;
        f.Name = name;
        f.RealName = realName;
        f.BaseType = baseType;
        f.NotNull = notNull;
        f.IsUnique = isUnique;
        Add(f.Name, f, f.Id);
    }
}
