/*
 * Maps rows of the ES_MbMenuRangeFuncItem table, read through its view, to MbMenuRangeFuncItem
 * objects and back. Init_ declares the columns. _GetBO and _SetBO copy one record between
 * MainTable and an object. Each public method clears values and filters before it queries or
 * writes: GetAll and GetOne filter and load, Save wraps an add or an update in a transaction, and
 * Delete removes every item of one MRId. Failures are stored with SetErr and reach the caller as
 * null or false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using CLDBCommon;

/// <summary>
/// MbMenuRangeFuncRepo 的摘要说明
/// 【输出】选择操作分组的item入参以及取出BO的方法
/// </summary>
public class MbMenuRangeFuncItemRepo : BOSet
{
    #region 初始化数据表
    protected override void Init_()
    {
        MainTable.SetTableName("ES_MbMenuRangeFuncItem", "ES_v_MbMenuRangeFuncItem");
        // ItemId is the key field. Its new values come from the SysIdMenuRangeGrpItemId sequence,
        // the same one AddFunc asks DBHelper for.
        MainTable.AddField("ItemId", ESDataTypes.Double, "", "", 0, true, CESEnum_SysId.SysIdMenuRangeGrpItemId);
        MainTable.AddField("MRId", ESDataTypes.Double);
        MainTable.AddField("RtId", ESDataTypes.Text);
        MainTable.AddField("Name", ESDataTypes.Text);
        MainTable.AddField("Act", ESDataTypes.Double);
        MainTable.AddField("Link", ESDataTypes.Text);
        MainTable.AddField("Style", ESDataTypes.Text);
        MainTable.AddField("IconProp", ESDataTypes.Text);
        // RangeTitle is declared with the extra trailing flag, and neither _GetBO nor _SetBO
        // touches it.
        MainTable.AddField("RangeTitle", ESDataTypes.Text, "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddField("OrdNum", ESDataTypes.Double);
        // Icon is a blob with a ".png" extension argument. _GetBO reads its source with
        // GetFldSource and _SetBO writes it with SetFldBlob.
        MainTable.AddField("Icon", ESDataTypes.Blob, "", ".png", 0);
    }
    public MbMenuRangeFuncItemRepo()
        : base()
    {
        Init_();
    }
    public MbMenuRangeFuncItemRepo(CESTypeConnState connState)
        : this()
    {
        this.Connect(connState);
    }
    #endregion

    #region 单条取值
    private MbMenuRangeFuncItem _GetBO(int recIdx = 0)
    {
        MbMenuRangeFuncItem func = new MbMenuRangeFuncItem();

        func.ItemId = MainTable.GetFldValue<int>("ItemId", recIdx);
        // Keeping the loaded key in bakItemId lets _SetBO pass SetFldValue both the current and
        // the loaded ItemId.
        func.bakItemId = func.ItemId;
        func.MRId = MainTable.GetFldValue<int>("MRId", recIdx);
        func.RtId = MainTable.GetFldValue<string>("RtId", recIdx);
        func.OrdNum = MainTable.GetFldValue<int>("OrdNum", recIdx);
        func.Name = MainTable.GetFldValue<string>("Name", recIdx);
        func.IconProp = MainTable.GetFldValue<string>("IconProp", recIdx);
        func.Icon = MainTable.GetFldSource("Icon", recIdx).ToString();
        func.Style = MainTable.GetFldValue<string>("Style", recIdx);
        func.Act = MainTable.GetFldValue<int>("Act", recIdx);
        func.Link = MainTable.GetFldValue<string>("Link", recIdx);

        return func;
    }

    private void _SetBO(MbMenuRangeFuncItem func, int recIdx = 0)
    {
        MainTable.SetFldValue("ItemId", func.ItemId, func.bakItemId, recIdx);
        MainTable.SetFldValue("MRId", func.MRId, recIdx);
        MainTable.SetFldValue("RtId", func.RtId, recIdx);
        MainTable.SetFldValue("OrdNum", func.OrdNum, recIdx);
        MainTable.SetFldValue("Name", func.Name, recIdx);
        MainTable.SetFldValue("Act", func.Act, recIdx);
        MainTable.SetFldValue("Link", func.Link, recIdx);
        MainTable.SetFldValue("Style", func.Style, recIdx);
        MainTable.SetFldBlob("Icon", func.Icon, recIdx);
        MainTable.SetFldValue("IconProp", func.IconProp, recIdx);
    }
    #endregion

    #region GetAll 根据MRId
    /// <summary>
    /// An mrId of 0 or less skips the filter and returns items of every group. A failed read
    /// returns null, and no rows return an empty list. OrderBy is stable, so items with equal
    /// OrdNum keep the order the table returned; for example, OrdNum 2,1,2 comes back as 1,2,2.
    /// </summary>
    public List<MbMenuRangeFuncItem> GetAll(int mrId = 0)
    {
        List<MbMenuRangeFuncItem> funcs = new List<MbMenuRangeFuncItem>();

        this.ClearValuesAndFilter();
        if (mrId > 0)
        {
            MainTable.SetFilter("MRId", mrId, "=");
        }
        if (!MainTable.GetList(false))
        {
            this.SetErr(MainTable.ErrInfo);
            return null;
        }

        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            funcs.Add(this._GetBO(i));
        }
        return funcs.OrderBy(f => f.OrdNum).ToList();
    }
    #endregion

    #region GetOne 根据ItemId取出一条
    /// <summary>
    /// Returns null, with the error set, when MainTable.GetOne fails; otherwise returns the first
    /// loaded record.
    /// </summary>
    public MbMenuRangeFuncItem GetOne(int itemId)
    {
        MbMenuRangeFuncItem func = new MbMenuRangeFuncItem();

        this.ClearValuesAndFilter();
        MainTable.SetFilter("ItemId", itemId, "=");
        if (!MainTable.GetOne())
        {
            this.SetErr(MainTable.ErrInfo);
            return null;
        }
        func = this._GetBO();
        return func;
    }

    #endregion

    #region 保存
    /// <summary>
    /// ExistsInDB picks the path: false inserts under a new ItemId, and true updates the row
    /// matched through bakItemId. Any exception is caught and turned into false, including those
    /// raised by ThrowError in AddFunc or UpdFunc. The finally block always ends the transaction
    /// using the flag BeginTrans set.
    /// </summary>
    public bool Save(MbMenuRangeFuncItem func)
    {
        bool trans = false;
        try
        {
            this.ClearValuesAndFilter();
            //开启事务
            this.BeginTrans(ref trans);
            //添加新的
            if (!func.ExistsInDB)
            {
                AddFunc(func);
            }
            else
            {
                UpdFunc(func);
            }
            //提交事务
            return this.CommitTrans(ref trans);
        }
        catch (Exception ex)
        {

            this.SetErr("Error in MbMenuRangeFuncGrpRepo.Save:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            //结束事务
            this.EndTrans(trans);
        }
    }
    private void AddFunc(MbMenuRangeFuncItem func)
    {
        // The new ItemId replaces whatever the caller set, and _SetBO runs afterwards so the
        // record is written with it.
        func.ItemId = DBHelper.GetSysId(this.m_oConnState, CESEnum_SysId.SysIdMenuRangeGrpItemId);
        _SetBO(func);
        //添加数据源
        if (!this.Add(true, "", true))
        {
            ThrowError(this.ErrInfo);
        }

        //清除BO值
        func.ExistsInDB = true;
    }
    private void UpdFunc(MbMenuRangeFuncItem func)
    {
        _SetBO(func);
        if (!Update())
        {
            ThrowError(this.ErrInfo);
        }
    }
    #endregion

    #region 删除
    /// <summary>
    /// Removes all items whose MRId matches, not a single item. A failure in MainTable.Delete
    /// stores that error, while a false from the following Delete() returns false without setting
    /// one here. Both early returns still pass through finally.
    /// </summary>
    public bool Delete(int mRId)
    {
        bool bl_trans = false;
        try
        {
            this.BeginTrans(ref bl_trans);
            this.ClearValuesAndFilter();
            MainTable.SetFilter("MRId", mRId, "=");
            if (!MainTable.Delete(true))
            {
                this.SetErr(MainTable.ErrInfo);

                return false;
            }
            if (!Delete())
            {
                return false;
            }


            //提交事务
            return this.CommitTrans(ref bl_trans);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in MbMenuRangeFuncGrpRepo.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            //结束事务
            this.EndTrans(bl_trans);
        }
    }
    #endregion

    #region BO属性
    protected override void GetBO_()
    {
        throw new NotImplementedException();
    }
    protected override void SetBO_()
    {
        throw new NotImplementedException();
    }
    #endregion
}
