/*
 * Field-only carriers with no methods: a struct of system variables for the current date, time,
 * department, organisation and user, a data-dictionary column description, and one filter
 * condition item built from table, field, operator, values, brackets and a logic connector.
 */
using System;
using CLDBCommon;

namespace VelbeTra
{
    /// <summary>
    /// 系统变量
    /// </summary>
    public struct CESType_SysVar
    {
        /// <summary>
        /// Being a struct, every assignment of CESType_SysVar copies all fourteen fields.
        /// </summary>
        public DateTime CurrentDate;
        public DateTime CurrentTime;
        public string DeptNo;
        public string DeptName;
        public string DeptDispName;
        public string DeptFullName;
        public string OrgNo;
        public string OrgName;
        public string OrgDispName;
        public string OrgFullName;
        public int UserId;
        public string UserLogin;
        public string UserName;
        public string UserDispName;
    }

    /// <summary>
    /// 数据字典列
    /// </summary>
    public class CESType_DDColumn
    {
        public string columnName;
        public int typeNumber;
        public string typeName;
        public int Length;
        public int scale;
        public bool nullable;
        public string mapType;
        public CESEnum_BaseType baseType;
    }

    /// <summary>
    /// 数据筛选条件项
    /// </summary>
    public class CESType_DataFilterCondItem
    {
        public string TName;
        public string FName;
        public CESEnum_BaseType BaseType;
        public string op;
        public string v;
        public string v1;
        public CesEnum_FilterDateType DateValueType;
        public int type;
        public string TRealName;
        /// <summary>
        /// LeftBracket, RightBracket and Logic are raw strings, so grouping and joining words are
        /// whatever text the caller stores.
        /// </summary>
        public string LeftBracket;
        public string RightBracket;
        public string Logic;
    }
}
