using ClESRule;
using Xunit;

namespace ES_Tests
{
    /// <summary>The rule expression engine (ClESRule.CESExpresstion) as the rules call it: renaming, checking and SQL.</summary>
    public class RuleExpressionTests
    {
        [Fact]
        public void RenamingChangesTableAndFieldNamesButNotTexts()
        {
            string expr = RulePubFunc.ReplaceNameInExpr("Orders.Qty * 2 & 'Orders.Qty' & [Orders].[Cust]", "Orders:Ord2", "Orders.Qty:Amount");
            Assert.Equal("Ord2.Amount * 2 & 'Orders.Qty' & [Ord2].[Cust]", expr);
        }

        [Fact]
        public void ConditionOverAGroupFunctionGoesToHaving()
        {
            CESExpresstion exp = new CESExpresstion();
            string spec = "", gui = "", where = "", having = "";
            Assert.True(exp.Verify(ESRuleDataType.kDataTypeLogic, "sum(2) > 1 and {vUserName} = 'a''b'", ref spec), exp.ErrDescription);
            Assert.True(exp.GetSpec(spec, (int)CLDBCommon.DBMSTypes.SqlServer, ref gui, ref where, ref having, true), exp.ErrDescription);
            Assert.Equal("({vUserName} = 'a''b')", where);
            Assert.Equal("(sum(2) > 1)", having);
        }

        [Fact]
        public void FormulaOfTheWrongTypeOrUnfinishedIsRefused()
        {
            CESExpresstion exp = new CESExpresstion();
            string spec = "";
            Assert.False(exp.Verify(ESRuleDataType.kDataTypeLogic, "1 + 2", ref spec));
            Assert.NotEqual(0, exp.ErrNumber);
            Assert.False(exp.Verify(ESRuleDataType.kDataTypeNum, "(1 +", ref spec));
            Assert.NotEqual("", exp.ErrDescription);
            Assert.False(exp.Verify(ESRuleDataType.kDataTypeNum, "Orders.Qty", ref spec));
        }
    }
}
