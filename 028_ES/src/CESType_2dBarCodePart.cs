/// <summary>
/// Holds one 2D barcode part: its id, number, name and base type.
/// </summary>
public class CESType_2dBarCodePart
{
    public int         PartId = 0;
    public int         No = 0;
    public string      PartName = "";

    public CESEnum_BaseType  BaseType = CESEnum_BaseType.esBaseTypeString;

}
