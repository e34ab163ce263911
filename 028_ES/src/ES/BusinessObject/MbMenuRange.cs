/*
 * Maps menu ranges, rows of the ES_MbMenuRange table, between MbMenuRange objects and the
 * MainTable of MbMenuRangeRepo. Reads set a filter, load rows with GetList or GetOne, and copy row
 * i into a new object through _GetBO. Writes go through Save, which uses ExistsInDB to choose _Add
 * or _Update, and both fill row 0 with _SetBO. Save, Delete, ResetOrdNum and Clear each wrap their
 * work in BeginTrans and CommitTrans, with EndTrans in a finally block. ResetOrdNum and Clear act
 * on all ranges of one menu through raw SQL.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Common;
using CLDBCommon;

namespace ES.BusinessObject
{
    public class MbMenuRange : BOItem
    {
        /// <summary>
        /// Holds the id as last loaded or stored. RefreshByDB_ and _GetBO keep it equal to MRId,
        /// and _SetBO passes it next to MRId.
        /// </summary>
        internal int bakMRId;
        public int MRId { get; set; }
        public int MenuId { get; set; }
        public MbRangeType RangeType { get; set; }
        public int OrdNum { get; set; }
        public string Title { get; set; }
        public string Prop { get; set; }

        /// <summary>
        /// Runs after a successful insert. It marks the object as stored, so a later Save on the
        /// same object takes the update path.
        /// </summary>
        internal override void RefreshByDB_()
        {
            bakMRId = MRId;
            ExistsInDB = true;
        }
    }

    public class MbMenuRangeRepo : BOSet
    {
        #region ==========构造函数==========
        public MbMenuRangeRepo()
            : base()
        {
            this.Init_();
        }

        /// <summary>
        /// Chaining to this() runs Init_ first, so the table layout exists before Connect.
        /// </summary>
        public MbMenuRangeRepo(CESTypeConnState connState)
            : this()
        {
            this.Connect(connState);
        }
        #endregion

        #region =========覆盖==========
        protected override void Init_()
        {
            this.MainTable.SetTableName("ES_MbMenuRange");
            // MRId is the key. Its sysIdName is the same SysIdMenuRangeId counter that _Add draws
            // new ids from.
            this.MainTable.AddField("MRId", ESDataTypes.eInteger, isPk: true, sysIdName: CESEnum_SysId.SysIdMenuRangeId);
            this.MainTable.AddField("MenuId", ESDataTypes.eInteger);
            this.MainTable.AddField("RangeType", ESDataTypes.eInteger);
            this.MainTable.AddField("OrdNum", ESDataTypes.eInteger);
            this.MainTable.AddField("Title", ESDataTypes.eString);
            this.MainTable.AddField("Prop", ESDataTypes.eString);
        }
        #endregion
        #region ==========工具方法===========
        /// <summary>
        /// Fills the object passed by ref from row i and returns that same object. ExistsInDB and
        /// bakMRId are set here, so saving the object updates it rather than inserting it.
        /// </summary>
        protected MbMenuRange _GetBO(ref MbMenuRange x, int i = 0)
        {
            x.MRId = this.MainTable.GetFldValue<int>("MRId", i);
            x.bakMRId = x.MRId;
            x.ExistsInDB = true;
            x.MenuId = this.MainTable.GetFldValue<int>("MenuId", i);
            x.RangeType = (MbRangeType)this.MainTable.GetFldValue<int>("RangeType", i);
            x.OrdNum = this.MainTable.GetFldValue<int>("OrdNum", i);
            x.Title = this.MainTable.GetFldValue<string>("Title", i);
            x.Prop = this.MainTable.GetFldValue<string>("Prop", i);
            return x;
        }

        /// <summary>
        /// Writes x into row index. The key goes with bakMRId as a second value, and RangeType goes
        /// as its integer.
        /// </summary>
        protected void _SetBO(ref MbMenuRange x, int index = 0)
        {
            this.MainTable.SetFldValue("MRId", x.MRId, x.bakMRId, index);
            this.MainTable.SetFldValue("MenuId", x.MenuId, index);
            this.MainTable.SetFldValue("RangeType", (int)x.RangeType, index);
            this.MainTable.SetFldValue("OrdNum", x.OrdNum, index);
            this.MainTable.SetFldValue("Title", x.Title, index);
            this.MainTable.SetFldValue("Prop", x.Prop, index);
        }
        #endregion
        #region ========增删改查==============
        /// <summary>
        /// A menuId of 0 or below sets no filter, so ranges of all menus come back. The method
        /// returns null if the read fails. The sort is stable, so OrdNum 3, 1, 1 comes back as 1,
        /// 1, 3, with the two 1s kept in read order.
        /// </summary>
        public virtual List<MbMenuRange> GetAll(int menuId = 0)
        {
            List<MbMenuRange> lis = new List<MbMenuRange>();
            this.ClearValuesAndFilter();
            if (menuId > 0)
            {
                MainTable.SetFilter("MenuId", menuId);
            }
            if (!this.MainTable.GetList())
            {
                this.SetErr(this.MainTable.ErrInfo);
                return null;
            }
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                MbMenuRange menu = new MbMenuRange();
                lis.Add(this._GetBO(ref menu, i));
            }
            return lis.OrderBy(x => x.OrdNum).ToList();
        }

        /// <summary>
        /// Returns null when nothing is read for the id. Otherwise row 0 is mapped.
        /// </summary>
        public MbMenuRange GetOne(int mRId)
        {
            MbMenuRange ret = new MbMenuRange();
            this.ClearValuesAndFilter();
            MainTable.SetFilter("MRId", mRId);
            if (!this.MainTable.GetOne())
            {
                this.SetErr(this.MainTable.ErrInfo);
                return null;
            }
            ret = this._GetBO(ref ret);
            return ret;
        }

        #region ----------保护和删除-------
        public bool Save(MbMenuRange menu)
        {
            // The flag goes by ref into BeginTrans and CommitTrans. Because EndTrans runs in
            // finally, every exit reaches it, including an exception.
            bool bLocalTrans = false;
            try
            {          
                this.ClearValuesAndFilter();
                this.BeginTrans(ref bLocalTrans);

                if (!menu.ExistsInDB)//不存在，加入
                {
                    this._Add(menu);
                }
                else//存在，更新
                {
                    this._Update(menu);
                }

                return this.CommitTrans(ref bLocalTrans);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in MbMenuPageRangeRepo.Save:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bLocalTrans);
            }
        }

        /// <summary>
        /// Every new range gets a fresh MRId from GetSysId, which replaces any id already on x. A
        /// failed Add goes to ThrowError, and any exception is caught by Save.
        /// </summary>
        void _Add(MbMenuRange x)
        {
            x.MRId = DBHelper.GetSysId(this.m_oConnState, CESEnum_SysId.SysIdMenuRangeId);
            this._SetBO(ref x);
            if (!this.Add(true))
            {
                this.ThrowError(this.ErrInfo);
            }
            x.RefreshByDB_();
        }

        void _Update(MbMenuRange x)
        {
            this._SetBO(ref x);
            if (!this.Update(true, "", false))
            {
                this.ThrowError(this.ErrInfo);
            }
        }

        /// <summary>
        /// Only x.MRId is used as the filter. If the delete fails, the method returns before
        /// CommitTrans.
        /// </summary>
        public bool Delete(MbMenuRange x)
        {
            bool bLocalTrans = false;
            try
            {
                this.BeginTrans(ref bLocalTrans);
                this.ClearValuesAndFilter();
                MainTable.SetFilter("MRId", x.MRId);
                if (!this.MainTable.Delete())
                {
                    this.SetErr(this.MainTable.ErrInfo);
                    return false;
                }
                return this.CommitTrans(ref bLocalTrans);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in MbMenuPageRangeRepo.Delete: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bLocalTrans);
            }
        }

        /// <summary>
        /// 将菜单下各区域的OrdNum重置为0
        /// </summary>
        /// <param name="menuId"></param>
        public bool ResetOrdNum(int menuId)
        {
            // Sets OrdNum to 0 on every range of the menu in one statement. Clear later removes
            // every range whose OrdNum is still 0.
            bool bLocalTrans = false;
            try
            {
                this.BeginTrans(ref bLocalTrans);
                cESParams dbPara = new cESParams();
                dbPara.SetInt(0, "MenuId", menuId);
                string sql = "update ES_MbMenuRange set OrdNum=0 where MenuId=?";
                this.m_oDba.ExecSql(ref sql, dbPara);
                return CommitTrans(ref bLocalTrans);
            }
            catch(Exception ex)
            {
                this.SetErr(ex);
                return false;
            }
            finally
            {
                this.EndTrans(bLocalTrans);
            }
        }

        /// <summary>
        /// 清除前置信息
        /// </summary>
        /// <param name="menuId"></param>
        /// <returns></returns>
        public bool Clear(int menuId)
        {
            bool bLocalTrans = false;
            try
            {
                this.BeginTrans(ref bLocalTrans);
                // This one MenuId parameter serves all five statements, and each statement has a
                // single placeholder.
                cESParams dbPara = new cESParams();
                dbPara.SetInt(0, "MenuId", menuId);
                string sql = "";

                // The KPI, List, Pic and FuncItem rows are removed first because their subqueries
                // select MRId from ES_MbMenuRange. If the ranges went first, those subqueries
                // would find nothing and the child rows would stay.
                sql = "delete from ES_MbMenuRangeKPI where MRId in (Select MRId FROM ES_MbMenuRange WHERE MenuId=? and OrdNum=0)";
                this.m_oDba.ExecSql(ref sql, dbPara);
                sql = "delete from ES_MbMenuRangeList where MRId in (Select MRId FROM ES_MbMenuRange WHERE MenuId=? and OrdNum=0)";
                this.m_oDba.ExecSql(ref sql, dbPara);
                sql = "delete from ES_MbMenuRangePic where MRId in (Select MRId FROM ES_MbMenuRange WHERE MenuId=? and OrdNum=0)";
                this.m_oDba.ExecSql(ref sql, dbPara);
                sql = "delete from ES_MbMenuRangeFuncItem where MRId in (Select MRId FROM ES_MbMenuRange WHERE MenuId=? and OrdNum=0)";
                this.m_oDba.ExecSql(ref sql, dbPara);
                sql = "delete from ES_MbMenuRange where MenuId=? and OrdNum=0";
                this.m_oDba.ExecSql(ref sql, dbPara);

                return CommitTrans(ref bLocalTrans);
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                return false;
            }
            finally
            {
                this.EndTrans(bLocalTrans);
            }
        }
        #endregion

        #endregion

        /// <summary>
        /// Empty: row mapping in this repository is done by _GetBO and _SetBO.
        /// </summary>
        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }
    }
}
