/*
 * Stores KPI ranges: a MbMenuRange row extended by one ES_MbMenuRangeKPI row that adds a KPId,
 * both keyed by MRId. Init_ adds the sub table to the fields the base repo defines. _GetBO and
 * _SetBO move the base fields through the base helpers and then handle the sub-table fields.
 * GetOne and Save filter or write both tables together, Save inside one transaction.
 */
using System;
using System.Web;
using CLDBCommon;

public class MbMenuRangeKpi : MbMenuRange
{
    private int _kpId;

    public int KPId
    {
        get { return _kpId; }
        set { _kpId = value; }
    }

}
public class MbMenuRangeKpiRepo : MbMenuRangeRepo
{
    #region 初始化数据表
    protected override void Init_()
    {
        base.Init_();
        // The sub table is registered under the same name for reading and writing. Its MRId is the
        // key but has no sequence of its own, since Add assigns it from SysIdMenuRangeId.
        this.AddSubTable("ES_MbMenuRangeKPI", "ES_MbMenuRangeKPI");
        this.AddFldInSub("ES_MbMenuRangeKPI", "MRId", ESDataTypes.Double, "", "", 0, true, CESEnum_SysId.none);
        this.AddFldInSub("ES_MbMenuRangeKPI", "KPId", ESDataTypes.Double);
    }
    public MbMenuRangeKpiRepo()
        : base()
    {
        Init_();
    }
    public MbMenuRangeKpiRepo(CESTypeConnState connState)
        : this()
    {
        this.Connect(connState);
    }
    #endregion

    #region 单条取值
    private MbMenuRangeKpi _GetBO(int recIdx = 0)
    {
        MbMenuRangeKpi menu = new MbMenuRangeKpi();
        MbMenuRange baseMenu = menu;
        // base._GetBO takes baseMenu by ref. Copying MRId and MenuId back afterwards keeps them on
        // menu even if that call assigned baseMenu another object.
        base._GetBO(ref baseMenu, recIdx);

        BOTable subTable = this.SubTable("ES_MbMenuRangeKPI");
        menu.ExistsInDB = true;
        menu.MRId = baseMenu.MRId;
        menu.MenuId = baseMenu.MenuId;
        menu.KPId = subTable.GetFldValue<int>("KPId", recIdx);
        return menu;
    }

    private void _SetBO(MbMenuRangeKpi menu, string recId = "", int recIdx = 0)
    {
        MbMenuRange baseMenu = menu;
        base._SetBO(ref baseMenu);
        BOTable subTable = this.SubTable("ES_MbMenuRangeKPI");
        // The sub-table key gets both the current MRId and bakMRId, so the stored row is matched
        // by its loaded key.
        subTable.SetFldValue("MRId", menu.MRId, menu.bakMRId, recIdx);
        subTable.SetFldValue("KPId", menu.KPId, recIdx);
    }
    #endregion

    #region GetOne 根据MRId取出一条
    public MbMenuRangeKpi GetOne(int mRId)
    {
        MbMenuRangeKpi menu = new MbMenuRangeKpi();
        //清除值和过滤
        this.ClearValuesAndFilter();
        BOTable subTable = SubTable("ES_MbMenuRangeKPI");
        subTable.SetFilter("MRId", mRId, "=");
        // Both tables are filtered on the same MRId so GetOne loads the matching base and KPI
        // record together. On failure the main table's error is stored and null is returned.
        MainTable.SetFilter("MRId", mRId, "=");
        if (!GetOne())
        {
            this.SetErr(MainTable.ErrInfo);
            return null;
        }
        menu = this._GetBO();
        return menu;
    }

    #endregion


    #region 保存
    public bool Save(MbMenuRangeKpi menu)
    {
        bool bl_trans = false;
        try
        {
            this.ClearValuesAndFilter();
            //开启事务
            this.BeginTrans(ref bl_trans);
            //添加新的
            if (!menu.ExistsInDB)
            {
                Add(menu);
            }
            else
            {
                Upd(menu);
            }
            //提交事务
            return this.CommitTrans(ref bl_trans);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in MbMenuRangeKPIRepo.Save:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            //结束事务
            this.EndTrans(bl_trans);
        }
    }
    private void Add(MbMenuRangeKpi menu)
    {
        // MRId is drawn from SysIdMenuRangeId, the same sequence the list and picture repos use
        // for their ranges, and it is set before _SetBO writes both rows.
        menu.MRId = DBHelper.GetSysId(this.m_oConnState, CESEnum_SysId.SysIdMenuRangeId);
        _SetBO(menu, "", 0);
        //添加数据源
        if (!this.Add(true, "", true))
        {
            ThrowError(this.ErrInfo);
        }
        //清除BO值
        menu.ExistsInDB = true;

    }
    private void Upd(MbMenuRangeKpi menu)
    {
        _SetBO(menu, "", 0);
        if (!Update())
        {
            ThrowError(this.ErrInfo);
        }
    }
    #endregion

}
