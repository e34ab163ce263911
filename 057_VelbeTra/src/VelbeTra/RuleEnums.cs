/*
 * Defines rule-handling enums: expression data types, function operation kinds, parameter sources,
 * rule kinds, field value states and template access codes. Every member carries an explicit
 * number, so values do not depend on declaration order.
 */
using System.Transactions;

namespace VelbeTra
{
	public enum Enum_ExpDataType
	{
		esDTypeNone = 0,
		esDTypeNum = 1,
		esDTypeString = 2,
		esDTypeDate = 3,
		esDTypeLogic = 4,
		esDTypeVar = 5,
		esDTypePic = 6,
		esDTypeLink = 7,
		esDTypeNText = 8,
		/// <summary>
		/// Declared before 9 and 10 but numbered 11, so ordering by value differs from declaration
		/// order.
		/// </summary>
		esDTypeFpTmp = 11,
		esDTypeComplex = 9,
		esDTypeComplex_Char = 10,
		esDTypeBoolean = 12
	}
	public enum Enum_FuncOpType
	{
		unknown = 0,
		fill = 1,    // 填回表單
		dataQuery = 2,
		stdQry = 3
	}
	public enum Enum_ParamType
	{
		esParamRcId = 1,
		esParamTaskName = 2,
		esParamToday = 3,
		esParamNow = 4,
		esParamUser = 5,
		esParamInputVar = 6,
		esParamRtfId = 7,
		esParamUserId = 8,
		esParamAppId = 9,
		esParamWebApiBody = 10,
		esParamProcParams = 11
	}
	public enum Enum_RuleType
	{
		eRuleQry = 0,            // 一般 Query/Update
		eRuleUpd = 1,
		eRuleNewCase = 2,        // 建立新申請案選項
		eRuleInsDetail = 3,      // 建立明細選項
		eRuleDelDetail = 4,      // 刪除明細選項
		eRuleSms = 5,            // 建立簡訊
		eRuleMail = 6,           // 建立 email
		eRuleDelCase = 7,        // 移除申請案之描述
		eRuleQrySimple = 8,
		eRuleCaxQry = 9,
		eRuleCaxWriter = 10,
		eRuleMessage = 11,
		eRuleNewWord = 12,
		eRuleWebApiReader = 13,
		eRuleWebApiWriter = 14,
		eRuleUser = 15,
		eRuleProcedureQry = 16,
		eRuleProcedureExec = 17,
		/// <summary>
		/// Numbering skips 18 and 19 here, and later jumps from 22 to 30.
		/// </summary>
		eRuleExecCon = 20,
		eWiFlowCon = 21,
		eWiFldAclAdv = 22,
		eLockExp = 30,
	}
	public enum Enum_FldValueState
	{ 
		normal = 0,
		isNull = 1,
		plainText = 2
	}
	public enum Enum_TmpAcl
	{
		/// <summary>
		/// Consecutive values from 3 rather than bit flags, so OR-ing collides: eAciC | eAciU gives
		/// 7, which is eAciPrt.
		/// </summary>
		eAciC = 0x0003,
		eAciU = 0x0004,
		eAciD = 0x0005,
		eAciR = 0x0006,
		eAciPrt = 0x0007,
		eAciSaveLocal = 0x0008,
		eAciExport = 0x0009,
		eAciW = 0x000a,
		eAciOper = 0x000B,
		eAciDgn = 0x000C,
		eAciUnlock = 0x000D
	}
}
