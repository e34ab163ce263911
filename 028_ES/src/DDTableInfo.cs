/// <summary>
/// data dictionary table base information
/// </summary>
public class CESType_DDTable
{
    public string Name = "";

    public string type = "";

    public string schem = "";

    public string catalog = "";
}

public class DDTables : BOList<CESType_DDTable>
{
    /// <summary>
    /// Wraps name, object type, schema and catalog into one entry and appends it. Schema and
    /// catalog default to empty.
    /// </summary>
    public void Add(string name, string objType,string schem="",string catalog="")
    {
        CESType_DDTable infoInstance = new CESType_DDTable();

        infoInstance.Name = name;

        infoInstance.type = objType;

        infoInstance.schem = schem;

        infoInstance.catalog = catalog;

        base.Add(infoInstance);
    }
}
