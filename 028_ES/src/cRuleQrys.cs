
/*
 * Defines cRuleQrys as a BOList of cRuleQry items, with an empty constructor.
 */
using System.Data.OleDb;
using System.Data.Common;




public class cRuleQrys : BOList<cRuleQry> {
    public cRuleQrys() {
    }
}
