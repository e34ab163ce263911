/*
 * Numbers the kinds of symbols a rule expression holds: operands such as constants and fields,
 * operators, and function or subselect nodes, with -1 for unknown. The aliases below reuse those
 * numbers, and the last group adds the values 29 to 37 of its own.
 */
namespace ClESRule
{
    public enum ESRuleSymbolType
    {
        kUnknownSymbol = -1,
        kConstantSymbol = 0,
        kDataFieldSymbol = 4,
        kSmsSymbol = 7,
        kInputSymbol = 8,
        kSysvarSymbol = 10,
        kSysvarUserSymbol = 11,
        kSysvarCaseSymbol = 12,
        kFormFieldSymbol = 13,
        kTempFieldSymbol = 15,
        /// <summary>
        /// This member is declared out of order, and its 9 falls between kInputSymbol and
        /// kSysvarSymbol. The values 1 to 3, 5 and 6 have no name, so Enum.IsDefined returns false
        /// for them.
        /// </summary>
        kCAXFieldSymbol = 9,
        kConstKeywordSymbol = 14,
        kSumOperator = 16,
        kMulticationOperator = 17,
        kComposeStrOperator = 18,
        kComparisonOperator = 19,
        kConditionOperator = 20,
        kNotOperator = 21,
        kJoinOperator = 22,
        kInOperator = 23,
        kSplitSymbol = 24,
        kMinusOperator = 25,
        kIsNullOperator = 26,
        kFuncSymbol = 27,
        kSubSelect = 28,
        // Other spellings the callers use for the same symbols.
        esDataField = kDataFieldSymbol,
        esInputVariable = kInputSymbol,
        esUIInputVariable = kInputSymbol,
        esSysVariable = kSysvarSymbol,
        esUserVariable = kSysvarUserSymbol,
        esThisFormVariable = kFormFieldSymbol,
        esRealTempTable = kTempFieldSymbol,
        PlusMinus = kSumOperator,
        MultDiv = kMulticationOperator,
        Concat = kComposeStrOperator,
        Comparision = kComparisonOperator,
        ParentheseComma = kSplitSymbol,
        Function = kFuncSymbol,
        // Function classes and node kinds that only the callers name.
        DateDiff = 29,
        YrMthDiff = 30,
        BackupType = 31,
        StringBeginWith = 32,
        DateCurVer = 33,
        Expr = 34,
        esGroupFunc = 35,
        esTextVariable = 36,
        esSysOperator = 37
    }
}
