namespace EsWeb.Utility.Enum
{
    /// <summary>
    /// The kind of a template cell (its "bt" attribute, the numbers ESBasePrint's FieldType reads): free text, a
    /// date, a picture or link (drawn as a shape when printed) and a table drawn in a shape.
    /// </summary>
    public enum edBaseDataTp
    {
        eFreeText = 0,
        eDate = (int)CESEnum_BaseType.esBaseTypeDate,
        eEqu = (int)CESEnum_BaseType.esBaseTypePic,
        eLink = (int)CESEnum_BaseType.esBaseTypeLink,
        eShape_Table = 9,
    }
}
