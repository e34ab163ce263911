/*
 * Numbers the data types an expression value can have, from 0 for none up to 10. The names after
 * that add no new values: each one equals one of those eleven members.
 */
namespace ClESRule
{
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
        // Other spellings the callers use for the same types.
        eDataType_Null = kDataTypeNone,
        /// <summary>
        /// Because these share numbers, Boolean == kDataTypeLogic is true and one switch cannot
        /// list both as cases. ToString on the value 4 may return any of its names.
        /// </summary>
        esRTString = kDataTypeString,
        Logic = kDataTypeLogic,
        Logic_ = kDataTypeLogic,
        Boolean = kDataTypeLogic,
        esBoolExpr = kDataTypeLogic,
        esCondition = kDataTypeLogic,
        esRTBool = kDataTypeLogic,
        esDataTypeBool = kDataTypeLogic,
        esRuleDataTypeBool = kDataTypeLogic,
        eDataType_Logical = kDataTypeLogic,
        esRuleConditionExpDataType = kDataTypeLogic,
        eValueExpr = kDataTypeVar,
        eCompExpr = kDataTypeComplex,
        esRdtSqlExpr = kDataTypeComplex,
        esrdt_Filter = kDataTypeLogic, esrdt_CustomFld = kDataTypeVar, // ObmeNix's: a filter, a custom field's value
    }
}
