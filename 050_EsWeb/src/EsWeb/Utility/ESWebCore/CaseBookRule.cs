/*
 * Declares three plain rule records, each with an empty public constructor. CaseBookRule carries
 * an operation string and filled column numbers, CaseBookRuleManul adds a description plus Hide
 * and Menu flags, and CaseBookRuleInterval carries a period in seconds with start and stop flags.
 */
using System;
using System.Collections.Generic;

namespace EsWeb.Utility.ESWebCore
{
	#region "CaseBookRule 办理状态中定义的规则"
	/// <summary>
	/// 办理状态中定义的规则, 仅客户端规则
	/// </summary>
	public class CaseBookRule
	{		
        /// <summary>
        /// OPC里操作，暂时这么做，1. 在Client端不需要，2. client端增删，不能影响历史数据。使用隐藏函数
        /// </summary>
        public string Id;
        public string Name;
        public Enum_RuleType Type;
        public string Op;//规则操作封装
        /// <summary>
        /// The empty constructor leaves FillFlds null, so callers must create the list before
        /// adding column numbers.
        /// </summary>
        public List<int> FillFlds;//填充的列号
        public CaseBookRule() { }
	}
	//办理状态中定义的用户动作
    public class CaseBookRuleManul
	{
		//規則ID，不能重複；在CaseBookRuleConsole.aspx造數據中，如果出現同名規則，則使用組合key，以後務必強制唯一性。
		public string Id;
		public string Name;
        public Enum_RuleType Type;
        
        public string Desc;//描述信息
		public bool Hide;
		public bool Menu;
        public CaseBookRuleManul() {		}
	}
    public class CaseBookRuleInterval {
        public string Id ;
        public string Name ;
        public int Sec;//执行周期，以秒为单位
        public bool HasStopCond; //是否有停止条件（区分具体函数规则）
        public bool CanStart ;
        public CaseBookRuleInterval() {        }
       
    }
    #endregion
}
