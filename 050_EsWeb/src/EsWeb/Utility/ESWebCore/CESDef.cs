using ESBasic.RuleConfigExp;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// The constant tables the web book's field triggers read as CESDef.Table.Member(.value): each stands for the
    /// core's number of the same meaning (rule ops and types, standard types, auto-id and barcode modes, login kinds).
    /// </summary>
    public static class CESDef
    {
        public sealed class Item
        {
            public readonly int value;
            internal Item(int v) { value = v; }
        }

        public static class cESRule_Op
        {
            public static readonly Item ACTION_NORMAL_CALCULATE = new Item((int)Enum_esRuleOp.eFill_Auto);
            public static readonly Item ACTION_VALCHG_USERCONFIRM = new Item((int)Enum_esRuleOp.eFill_Manual);
            public static readonly Item ACTION_CHILD_REFRESH = new Item((int)Enum_esRuleOp.eUpd_Auto);
            public static readonly Item ACTION_AFTER_SAVEUPD = new Item((int)Enum_esRuleOp.eDisabled);
        }

        public static class cESRule_Type
        {
            public static readonly Item cellCal = new Item((int)Enum_RuleType.eRuleQry);
            public static readonly Item hCellCal = new Item((int)Enum_RuleType.eRuleQrySimple);
            public static readonly Item subTabAddandDel = new Item((int)Enum_RuleType.eRuleInsDetail);
        }

        public static class CESEnum_STDTYPE
        {
            public static readonly Item AutoId = new Item((int)CLDBCommon.CESEnum_StdType.stdAutoId);
            public static readonly Item BarCode = new Item((int)CLDBCommon.CESEnum_StdType.std2dBarcode);
        }

        public static class CESEnum_AutoIdGen
        {
            public static readonly Item Bind = new Item((int)CommonLib.CesEnum_AutoIdGen.FldChg);
        }

        public static class CESEnum_UseTypeOf2dBarcode
        {
            public static readonly Item Encode = new Item((int)CommonLib.CesEnum_UseTypeOf2dBarcode.kUseTypeIsEncode);
        }

        /// <summary>ES_Rtfs.StdValRefresh: 0 the value is made once, 1 it is made again.</summary>
        public enum CESEnum_AutoIdVal { AutoGenOnce = 0 }

        /// <summary>ES_Rtfs.LocType: 0 the field has no location type.</summary>
        public enum CESEnum_FldLocType { None = (int)global::CESEnum_LocType.other }

        /// <summary>The calculation, statistics and query logins, which no login of this site has (below logUnknow).</summary>
        public static class CESEnum_LoginType
        {
            public const CLDBCommon.CESEnum_LoginType qryComm = (CLDBCommon.CESEnum_LoginType)(-2);
            public const CLDBCommon.CESEnum_LoginType DBCal = (CLDBCommon.CESEnum_LoginType)(-3);
            public const CLDBCommon.CESEnum_LoginType KeyJumpflg = (CLDBCommon.CESEnum_LoginType)(-4);
            public const CLDBCommon.CESEnum_LoginType KeyOutflg = (CLDBCommon.CESEnum_LoginType)(-5);
            public const CLDBCommon.CESEnum_LoginType KeyStat = (CLDBCommon.CESEnum_LoginType)(-6);
            public const CLDBCommon.CESEnum_LoginType KeyStatByItem = (CLDBCommon.CESEnum_LoginType)(-7);
            public const CLDBCommon.CESEnum_LoginType KeyStatByCol = (CLDBCommon.CESEnum_LoginType)(-8);
            public const CLDBCommon.CESEnum_LoginType KeyStatByRec = (CLDBCommon.CESEnum_LoginType)(-9);
        }
    }
}
