using System.Collections.Generic;
using System.Linq;

namespace BribeNex
{
	/// <summary>
	/// Filter for one field: op applied to val1, with val2 as the second operand and vals for list
	/// operators.
	/// </summary>
	public class BOFilter
	{
		private List<object> mm_vals = new List<object>();
		private string m_Operator;
		private object m_val1;
		private object m_val2;
		private bool mm_plainText = false;

		public string op
		{
			get { return m_Operator; }
			set { m_Operator=value;}
		}

		public object val1
		{
			get { return m_val1; }
			set { m_val1=value; }
		}

		public object val2
		{
			get { return m_val2; }
			set { m_val2=value; }
		}
		/// <summary>
		/// insert  into test(placeorgid)  select placeorgid from org where oorgid in (:orgIds)
		/// ORA-01722: invalid number if orgIds is empty string.
		/// 原因是SqlHelper.ReplaceSqlPara直接Replace了参数部分，没有考虑list（mm_vals）大小的问题
		/// </summary>
		/// <returns></returns>
		public List<object> vals
		{
			get { return mm_vals; }
			set { mm_vals = value; }
		}

		public bool plainText
		{
			get { return mm_plainText; }
			set { mm_plainText = value; }
		}


	}
}
