/*
 * Wraps one collection of filter condition items, which the constructor creates and CondList
 * exposes without a setter. Two properties return views of that collection filtered through the
 * IsNotWithCount and IsOnlyCount predicates. Each predicate is cached in a static field on first
 * access and is then shared by all instances. Clear empties that same collection, so both views
 * come back empty afterwards.
 */
using System;
using System.Collections.Generic;
using Cn.Com.Easy.Server.Basic.DataBean;
using CoES;
using Cn.Com.Easy.Server.Basic.Errors;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

namespace Cn.Com.Easy.Server.VelbeTra
{
    /// <summary>
    /// 数据表属性对象
    /// </summary>
    public partial class CESType_DataFilterCond
    {

        #region 构造函数

        /// <summary>
        /// 构造函数
        /// </summary>
        public CESType_DataFilterCond()
        {
            // Created here so CondList is non-null from construction and the views can call
            // FindAll without a null check.
            this._condList = new CESType_DataFilterCondItemList();
        }

        #endregion

        #region 属性


        private CESType_DataFilterCondItemList _condList;

        /// <summary>
        /// 条件项集合
        /// 
        /// 注意：统计为负值的(CTCOUNT)记录都排除在外。
        /// </summary>
        public CESType_DataFilterCondItemList CondList { get { return this._condList; } }



        private static Predicate<CESType_DataFilterCondItem> _notWithCountMatch;

        public List<CESType_DataFilterCondItem> CondList_NotWithCount
        {
            get
            {
                // The method group is turned into a delegate on first use and reused on later
                // calls.
                if (_notWithCountMatch == null)
                    _notWithCountMatch = IsNotWithCount;
                return this.CondList.FindAll(_notWithCountMatch);
            }
        }




        private static Predicate<CESType_DataFilterCondItem> _onlyCountMatch;

        /// <summary>
        /// 统计为负值的(CTCOUNT)记录都排除在外。
        /// </summary>
        public List<CESType_DataFilterCondItem> CondList_OnlyCount
        {
            get
            {
                if (_onlyCountMatch == null)
                    _onlyCountMatch = IsOnlyCount;
                return this.CondList.FindAll(_onlyCountMatch);
            }
        }
        #endregion

        #region 方法

        /// <summary>
        /// 将条件集合初始化为空集
        /// </summary>
        /// <returns></returns>
        public void Clear()
        {
            this.CondList.Clear();
        }


  
        #endregion
    }
}
