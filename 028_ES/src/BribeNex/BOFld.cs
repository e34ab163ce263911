/*
 * Holds one column's metadata (table, names, data type, length, decimals, key and blob flags)
 * together with that field's values, one per row index. Four parallel lists keep, per row, the
 * current value, a baseline value, a source object and a state of normal, null or plain text; each
 * add, insert, remove and clear touches all four lists, so they stay the same length. SetValue
 * grows the lists on demand and checks numeric and date values, Refresh and Rollback copy between
 * current and baseline, and a BOFilter holds one filter condition for the field.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

namespace BribeNex
{
	public class BOFld
	{
		private  string m_sTableName;
		private  string m_sFldName;
		private  string m_sFldNameDisp;
		private  string m_sFldAlias;
		private  string m_sFldExpr;

		private  ESDataTypes m_dataType;
		

		private  List<object> m_listValue = new List<object>();
		//规定，插入记录时如果遇到值为空的情况，中间的初始化层会默认将其转换为当前类型的默认值，引入这个属性，为了能够针对空值做一些特殊处理

		public bool UseDefaultWhenNull = true;
		
		/// <summary>
		/// Baseline per row: the value itself when it was loaded from the database, otherwise null;
		/// Refresh copies the current value here and Rollback copies it back.
		/// </summary>
		private  List<object> m_listOldValue = new List<object>();
		/// <summary>
		/// Per-row source object; for binary fields AddValues puts the value here and leaves the
		/// value and baseline slots null.
		/// </summary>
		private List<object> mm_sourceStr = new List<object>();
		/// <summary>
		/// Per-row state read by IsNull and IsPlainText; its indexes must line up with the value
		/// lists.
		/// </summary>
		private  List<Enum_FldValueState> m_listValueState = new List<Enum_FldValueState>();
		private  bool m_bBlobIsFile = false;
		private  string m_sDftBlobFileName;
		private  string m_sBlobFileExt;
		private  int m_iLen = 0;
		public string Collate = "";
		private BOFilter mm_filter = new BOFilter();
		public bool NoRead = false;
		public bool IsIdentity = false;
		public bool Asterisk = false; //加密
		public bool Encrypted=false;
		public bool IsHierarchyid=false;

		private Boolean m_bReadOnly = false;			//缺省字段是否只读,暂不支持和Asterisk一起使用
		private CESEnum_SysId mm_sysId = CESEnum_SysId.none;
		private bool mm_bIsPk = false;
		private short mm_akId = 0;
		private  bool m_bIsAbstractFld = false;
		private int m_iDec = 0;
		
		//扩充属性，用于记录假数据类型，如果有假数据类型，则m_sInnerType中必然没有值
		private string m_sInnerType;
		private int m_iColIndexInRs;//记录，在某个数据集中是第几列，用于填充值的快速定位
		
		/// <summary>
		/// Filled once in the static constructor, so the DateTime default is formatted with the
		/// culture that is current at that moment.
		/// </summary>
		private static Dictionary<ESDataTypes, string> m_dataTypeAndDefaultData;

		static BOFld()
		{
			Dictionary<ESDataTypes, string> dic = new Dictionary<ESDataTypes, string>();
			dic.Add(ESDataTypes.dtpString, "");
			dic.Add(ESDataTypes.dtpBinary, "");
			dic.Add(ESDataTypes.dtpInt, 0.ToString());
			dic.Add(ESDataTypes.dtpDecimal, new decimal(0).ToString());
			dic.Add(ESDataTypes.dtpDateTime, default(DateTime).ToString());
			m_dataTypeAndDefaultData = dic;
		}

		/// <summary>
		/// 字段所在的表
		/// </summary>
		public string TableName
		{
			get	{return m_sTableName;}
			set {m_sTableName = value;}
		}

		/// <summary>
		/// 字段原本的名称，没有加过任何处理
		/// </summary>
		public string FldName
		{
			get {return m_sFldName;}
			set {m_sFldName = value;}
		}

		/// <summary>
		/// 在界面或者其它地方带表进行文本展示时使用的名称
		/// </summary>
		public string FldNameDisp
		{
			get {return m_sFldNameDisp;}
			set {m_sFldNameDisp = value;}
		}

		/// <summary>
		/// 在SQL语句中作为字段带表同时带字段别名进行展现时使用的名称
		/// </summary>
		public string FldAlias
		{
			get {return m_sFldAlias;}
			set {m_sFldAlias = value;}
		}

		/// <summary>
		/// 字段的计算表达式，如果有的话
		/// </summary>
		public string FldExpr
		{
			get {return m_sFldExpr;}
			set {m_sFldExpr = value;}
		}
		public ESDataTypes DataType
		{
			get {return m_dataType;}
			set { m_dataType = value;}
		}

		public bool BlobIsFile
		{
			get {return m_bBlobIsFile;}
			set {m_bBlobIsFile = value;}
		}

		public string DftBlobFileName
		{
			get{return m_sDftBlobFileName;}
			set{m_sDftBlobFileName = value;}
		}

		public string BlobFileExt
		{
			get{return m_sBlobFileExt;}
			set{m_sBlobFileExt = value;}
		}

		public int Len
		{
			get {return m_iLen;}
			set {m_iLen = value ;}
		}

		public Boolean ReadOnly
		{
			get { return m_bReadOnly; }
			set { m_bReadOnly = value; }
		}

		public CESEnum_SysId SysIdName
		{
			get { return mm_sysId; }
			set { mm_sysId = value; }
		}

		public bool IsPk
		{
			get {return mm_bIsPk;}
			set {mm_bIsPk = value;}
		}

		public short AkId
		{
			get {return mm_akId;}
			set {mm_akId = value;}
		}

		public bool IsAbstractFld
		{
			get {return m_bIsAbstractFld;}
			set {m_bIsAbstractFld = value;}
		}

		public int Dec
		{
			get {return m_iDec;}
			set {m_iDec = value;}
		}

		public string InnerType
		{
			get {return m_sInnerType;}
			set {m_sInnerType = value;}
		}
		public int ColIndexInRs
		{
			get {return m_iColIndexInRs;}
			set {m_iColIndexInRs = value;}
		}
		#region 与数据集过滤相关的方法

		/// <summary>
		/// 设置val1 为一个过滤值，查询值的方式为"="，使用缺省的ANSI sql写法
		/// 若要定制，则需要设置val2，然后设置一个不同的op值
		/// 对于null查询，即属性为null查询，需要设置op == "is"
		/// </summary>
		/// <param name="v"></param>
		public void SetFilter(object v, string op="=", object v1 = null, bool plainText = false)
		{
			mm_filter.op = op;
			mm_filter.val1 = v;
			mm_filter.val2 = v1;
			// Clearing vals drops list values added earlier through AddValue2Filter, so list
			// values must be added after SetFilter, not before.
			mm_filter.vals.Clear();
			mm_filter.plainText = plainText;
		}

		public void AddValue2Filter(object v)
		{
			mm_filter.vals.Add(v);
		}

		/// <summary>
		/// 清除过滤器
		/// </summary>
		/// <returns></returns>
		public void ClearFilter()
		{
			// Only the operator is emptied; val1, val2, vals and plainText keep their contents
			// until the next SetFilter.
			mm_filter.op = "";
		}
		
		public BOFilter Filter
		{
			get {return mm_filter;}
		}
		#endregion

		#region 管理属性值对象集
		private string Type2DefaultValue()
		{
			string rtn;
			
            // Types missing from the table, such as any type other than the five listed, fall back
            // to an empty string.
            if(!m_dataTypeAndDefaultData.TryGetValue(m_dataType, out rtn))
            {
            	rtn = "";
            }
            return rtn;
		}

		public object DftValue(bool withQuotes=false)
		{
			object v = Type2Value();
			// Int and decimal defaults come back unquoted; any other type, with withQuotes set,
			// becomes its default's text inside single quotes.
			if(m_dataType != ESDataTypes.dtpInt && m_dataType != ESDataTypes.dtpDecimal)
			{
				if(withQuotes)
				{
					v = "'" + v.ToString() + "'";
				}
			}
			return v;
		}

		#region Value, Text, Source
        /// <summary>
        /// 取指定下标的文本值，若下标越界，则返回类型的默认值
        /// </summary>
        /// <param name="i"></param> 下标
        /// <returns></returns> 值
		public string Text(int i=0)
		{
			// An index past the end gives the string default from the static table, for example
			// "0" for an int field, while a stored null gives an empty string, not the default.
			string value = Type2DefaultValue();
			if(i < m_listValue.Count)
			{
				value = m_listValue[i] == null ? String.Empty : m_listValue[i].ToString();
			}
			return value;
		}

		public object Value(int i, bool oldValue=false)
		{
			// An index past the end, including any index on an empty field, returns DBHelper's
			// default for the type; a negative index reaches the list and throws there.
			if(i > m_listValue.Count-1)
			{
				return Type2Value();
			}
			if(oldValue)
			{
				// The baseline is null for values that did not come from the database.
				return m_listOldValue[i];
			}
			else
			{
				return m_listValue[i];
			}
		}
		public Object Source(int i)
		{
			if(i > mm_sourceStr.Count - 1)
			{
				return null;
			}
			return mm_sourceStr[i];
		}
		private object Type2Value()
		{
			return DBHelper.DftValue(this.DataType);
		}
		public bool IsNull(int i)
		{
			// There is no bounds check here, unlike Value and Text, so an index past the end
			// throws from the list.
			return m_listValueState[i] == Enum_FldValueState.isNull;
		}
		public bool IsPlainText(int i)
		{
			return m_listValueState[i] == Enum_FldValueState.plainText;
		}
		#region 批量的添加值
		/// <summary>
		/// 批量添加默认值
		/// 通常不必执行AddValues，在其它操作执行的时候默认会自动添加
		/// </summary>
		public void AddValues(object v=null, bool fromDB=false, int num=1)
		{		
			object val = null;
			// With UseDefaultWhenNull false, a null stays null and its row is marked isNull;
			// otherwise it becomes the type default and the row is marked normal.
			if(v == null && UseDefaultWhenNull) //默认为 true
			{
				val = Type2Value();
			}
			else
			{
				val = v;
			}
        	for(int i=0;i<num;i++)
            {
                if(m_dataType != ESDataTypes.dtpBinary)
                {
                	m_listValue.Add(val);
                	// Rows not loaded from the database keep a null baseline.
                	m_listOldValue.Add(fromDB ? val : null);
                	mm_sourceStr.Add(null);
                }
                else
                {
                	m_listValue.Add(null);
                	m_listOldValue.Add(null);
                	mm_sourceStr.Add(val);
                }
                m_listValueState.Add(val == null ? Enum_FldValueState.isNull : Enum_FldValueState.normal);
            }			
		}

		/// <summary>
		/// 在指定的下标位置插入一个属性值
		/// </summary>
		/// <param name="at"></param> 下标
		/// <param name="before"></param> 插入在前或者后
		/// <param name="val"></param> 属性值
		public void InsertValues(int at, object v=null, bool before=true, int num = 1)
		{			
			object val;
			// This ignores UseDefaultWhenNull and always turns null into the type default, and
			// inserted rows are always marked normal.
			if(v == null)
			{
				val =  Type2Value();
			}
			else
			{
				val = v;
			}
			
			// Example: at 2 with before false targets index 3; if that is at or past the end, the
			// call becomes an append through AddValues with the original v, so UseDefaultWhenNull
			// and the binary handling apply there.
			int at1 = before ? at : at + 1;

			if(at1 >= this.m_listValue.Count)
			{
				this.AddValues(v, false, num);
				return;
			}
			
        	for(int i=0;i<num;i++)
            {
				// Inserting num times at the same index pushes earlier copies right, giving num
				// identical rows starting at at1.
				m_listValue.Insert(at1, val);
				m_listOldValue.Insert(at1, null);
				mm_sourceStr.Insert(at1, null);
		        m_listValueState.Insert(at1, Enum_FldValueState.normal);
            }
        }

		/// <summary>
		///  删除指定下标位置的属性值
		/// </summary>
		/// <param name="at"></param>
		public void RemoveValues(int at, int num = 1)
		{
            int iCount = m_listValue.Count;
			// Example: with 5 rows, at 3 and num 2 removes indexes 3 and 4; at 4 and num 2 would
			// run past the end, so the call does nothing.
			if(at < 0 || at + num > iCount)
			{
				//越界
				return;
			}
			// Removing from the highest index down keeps the lower indexes still to be removed
			// from shifting.
			for(int i=num-1;i>=0;i--)
			{
				m_listValue.RemoveAt(at + i);
				m_listOldValue.RemoveAt(at + i);
				mm_sourceStr.RemoveAt(at + i);
				m_listValueState.RemoveAt(at + i);				
			}
		}

		/// <summary>
		/// 清除所有属性值
		/// </summary>
		public void ClearValues()
		{
			m_listValue.Clear();
			m_listOldValue.Clear();
			m_listValueState.Clear();
			mm_sourceStr.Clear();
		}
		#endregion
		#endregion

		#region 设置选定的值

		public void SetValue(object v, 
								int index = 0, 
								bool fromDB = false, 
								object source=null, 
								Enum_FldValueState valueState = Enum_FldValueState.normal)
		{
			// A value read from the database becomes its own baseline; otherwise the baseline is
			// null.
			object old = fromDB ? v : null;
			SetValue(v, old, index, source, valueState, true);
		}
		private void CheckValueType(object b)
		{
			if(b == null)
			{
				return;
			}
			// Empty text is returned before parsing, so "" is accepted even for a numeric or date
			// field.
			if(string.IsNullOrEmpty(b.ToString()))
			{
				return;
			}

			// The conversions only test that the value parses under the current culture; their
			// results are discarded and the stored value stays as passed.
			try
			{
				switch (DataType)
				{
					case (ESDataTypes.dtpInt):
						Convert.ToInt32(b);
						break;
					case(ESDataTypes.dtpDecimal):	
						// Convert.ToDecimal on a string does not accept an exponent, so text such
						// as "1.5E3" is parsed with NumberStyles.Float instead, giving 1500.
						if(b.ToString().Contains("E") || b.ToString().Contains("e"))
						{
							decimal.Parse(b.ToString(), System.Globalization.NumberStyles.Float);
						}
						else
						{
							Convert.ToDecimal(b);
						}
						break;
					case(ESDataTypes.dtpDateTime):
						Convert.ToDateTime(b);					
						break;
	
					default:
						break;
				}			
				
			}
			catch
			{
				// Any conversion failure, whatever its exception type, becomes an ESProgException
				// naming the display name and the rejected value.
				throw new ESProgException(
						string.Format("字段 [{0}] 不能被赋值为 [{1}]", 
									m_sFldNameDisp, 
									b.ToString()
							)   
					);			
			}
		}
		/// <summary>
		/// 设置index指定位置处的值
		/// 若 指定的下标index
		/// (a)大于当前的元素个数，则中间补缺省值；
		/// (b)等于当前的元素个数，则添加新的，
		/// (c)小于当前的元素个数，则修改实际值；
		/// 
		/// 没有在此处判断plainText
		/// </summary>
		/// <param name="v"></param> 想要设置的新值
		/// <param name="oldV"></param> 原始值
		/// <param name="index"></param> 指定的下表
		public void SetValue(object v, 
							object oldV, // from DB
							int index = 0, 
							object source=null, 
							Enum_FldValueState valueState = Enum_FldValueState.normal,
							bool checkValueType=true
							)
		{
			//必须强类型的，抛出异常
			//只有在normal的情况下才检查值的类型
			if(valueState == Enum_FldValueState.normal)
			{
				// Checks run only for normal state and only on int, decimal and date fields, on
				// both the new and the baseline value, before anything is stored, so a rejected
				// value leaves the lists unchanged.
				if(checkValueType)
				{
					if(DataType == ESDataTypes.dtpInt
						|| DataType == ESDataTypes.dtpDecimal
						|| DataType == ESDataTypes.dtpDateTime
						)
					{
						CheckValueType(v);
						CheckValueType(oldV);
					}
				}
			}
			if(m_listValue.Count < (index + 1))
			{
				// Example: with 2 rows and index 4, this adds 4 - (2 - 1) = 3 rows, making 5, so
				// index 4 exists; the gap rows get values through AddValues.
				AddValues(null, false, index - (m_listValue.Count - 1));
			}
			m_listValue[index] = v;
			m_listOldValue[index] = oldV;
			// Without a source the previous source is kept, except that a null state sets it to an
			// empty string.
			if(source != null)
			{
				mm_sourceStr[index] = source;
			}
			else if(valueState == Enum_FldValueState.isNull)
			{
				mm_sourceStr[index] = "";
			}
			// The state is stored as passed, so plainText is recorded here without any check on
			// the value.
			m_listValueState[index] = valueState;
		}
		
		/// <summary>
		/// Puts every row back to its baseline value, the reverse of Refresh.
		/// </summary>
		internal void Rollback()
		{
			// The loop stops at the shorter list; a row whose baseline is null gets null as its
			// current value.
			for (int i = 0; i < m_listValue.Count && i < m_listOldValue.Count; i++)
			{
				m_listValue[i] = m_listOldValue[i];
			}
		}
		/// <summary>
		/// 将当前的值 制定为基准值，从而可以判断该值是否是新添加的值
		/// 通常是在批量写入操作之后操作
		/// 内部客户基本代码需要直接针对当前对象是否是新值进行判断的可以调用该方法，否则不必关心
		/// </summary>
		public void Refresh(int index = 0)
		{
			// Only the row at index gets a new baseline, and an index past either list does
			// nothing.
			if(m_listValue.Count > index && m_listOldValue.Count > index)
			{
				m_listOldValue[index] = m_listValue[index];
			}
		}

		#endregion
		#endregion

		//检查给定输入值的长度
		public void CheckLen()
		{
			//都是dtpString类型的会用到，其他类型暂不检查
			if(this.DataType != ESDataTypes.dtpString)
			{
				return;
			}
			if(this.Len == 0)
			{
				// A Len of 0 switches the check off.
				return;
			}
			
			int count = m_listValue.Count;
			int i;
			for(i=0;i<count;i++)
			{
				// Length is counted in chars of the value's ToString, and nulls are skipped; the
				// first overlong row stops the check with an ESProgException whose message comes
				// from ResourceExternal with the table, display name, limit and value.
				if(m_listValue[i] != null && m_listValue[i].ToString().Length > this.Len)
				{	
					int errCode = 53145;
					string errMsg = ResourceExternal.ErrMsg(errCode, TableName, FldNameDisp, Len.ToString(), m_listValue[i].ToString());
					throw new ESProgException(errMsg);
				}
			}
		}
	}
}
