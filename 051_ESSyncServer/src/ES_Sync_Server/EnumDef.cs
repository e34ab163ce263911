namespace ES_Sync_Server
{
	using System;

	/// <summary>
	/// Members count up from 1, so no parameter kind has the value 0 and a zeroed field matches
	/// none of them.
	/// </summary>
	public enum Enum_ParamType {
		esParamRcId = 1,
		esParamTaskName,
		esParamToday,
		esParamNow,
		esParamUser,   //暫時使用者
		esParamInputVar, //填單畫面上的變數
		esParamRtfId,
		esParamUserId, //保留不用的常數
		esParamAppId,  // Website ApplicationId 
		esParamWebApiBody,  //WebAPI HttpPost BODY
		esParamProcParams,  //Procedure Parameters: @Id1, @Id2, 目前使用於 Procedure 
	}
	public enum Enum_RuleType {
		eRuleQry = 0,
		eRuleUpd,
		eRuleNewCase,
		eRuleInsDetail,
		eRuleDelDetail,
		eRuleSms,
		eRuleMail,
		eRuleDelCase,
		eRuleQrySimple, //直接使用 SQL Select Left Join statement 做查詢動作 

		eRuleCaxQry,
		eRuleCaxWriter,
		eRuleMessage,
		eRuleNewWord,
		/// <summary>
		/// 使用某個 Web API 服務讀取 Table 資料，再存入附屬檔
		/// </summary>
		eRuleWebApiReader,
		eRuleWebApiWriter,
		eRuleUser,
		eRuleProcedureQry,  //for esENV_SQL_Server, Call Stored Procedure
		eRuleProcedureExec,  //for esENV_SQL_Server, Queyr and Exec Stored Procedure By Foreach
		/// <summary>
		/// Explicit 20 leaves 18 and 19 unused; the two members after it take 21 and 22.
		/// </summary>
		eRuleExecCon = 20, //執行一段 Esdoc 程式碼 _T("ESQryPlus")
		eWiFlowCon,
		eWiFldAclAdv, //W.I.F. Field lock and access
		/// <summary>
		/// Explicit 30 leaves a gap after 22, so values here are not contiguous.
		/// </summary>
		eLockExp = 30,
	}
	public enum Enum_FuncOpType {
		unknown,
		fill,
		dataQuery,
		/// <summary>
		/// Declared order gives this member the value 3.
		/// </summary>
		stdQry,    // = 3 according to Ver 3.5
	}

	//Ver. 4.0 新增
	public enum Enum_ExpDataType {
		esDTypeNone,
		esDTypeNum,
		esDTypeString,
		esDTypeDate,
		esDTypeLogic,
		esDTypeVar,
		esDTypePic,
		esDTypeLink,
		esDTypeNText,
		esDTypeComplex,
		esDTypeComplex_Char,
		esDTypeFpTmp,
		esDTypeBoolean
	}

	public enum Enum_TmpAcl {
		/// <summary>
		/// Rights start at 3 and count up to 13; values 0 to 2 match no member.
		/// </summary>
		eAciC = 3,
		eAciU,
		eAciD,
		eAciR,
		eAciPrt,
		eAciSaveLocal,
		eAciExport,
		eAciW,
		eAciOper,
		eAciDgn,
		eAciUnlock,
	}

	public enum Enum_SqlObjectType {
		P,
		FN,
		TF,
		IF
	}
}
