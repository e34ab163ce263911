namespace ClESRule
{
    /// <summary>
    /// Codes run contiguously from 0 to 10. Zero means no type, so a default-initialised field
    /// reads as None.
    /// </summary>
    public enum ESRuleDataType
    {
        kDataTypeNone = 0,
        kDataTypeNum = 1,
        kDataTypeString = 2,
        kDataTypeDate = 3,
        kDataTypeLogic = 4,
        kDataTypeVar = 5,
        kDataTypePic = 6,
        kDataTypeLink = 7,
        kDataTypeNText = 8,
        kDataTypeComplex = 9,
        kDataTypeComplex_Char = 10,
    }
}
