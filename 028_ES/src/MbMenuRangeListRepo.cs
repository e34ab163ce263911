/*
 * Stores list ranges: a MbMenuRange row joined to an ES_MbMenuRangeList row keyed by the same
 * MRId. The sub table is read through ES_v_MbMenuRangeList, which also supplies Title, LinkId,
 * ShowType and LinkName beside the stored FuncId and RecNum. _GetBO fills a MbMenuRangeList from
 * both tables. _SetBO writes back the base fields and only the stored sub-table columns, and Save
 * inserts or updates both inside one transaction.
 */
using System;
using System.Web;
using CLDBCommon;

public class MbMenuRangeList : MbMenuRange
{
    private int _funcId;
    private int _recNum;
    private string _linkId;
    private int _showType;
    private string _linkName;

    public int FuncId
    {
        get { return _funcId; }
        set { _funcId = value; }
    }

    public int RecNum
    {
        get { return _recNum; }
        set { _recNum = value; }
    }

    public string LinkId
    {
        get { return _linkId; }
        set { _linkId = value; }
    }

    public int ShowType
    {
        get { return _showType; }
        set { _showType = value; }
    }

    public string LinkName
    {
        get { return _linkName; }
        set { _linkName = value; }
    }
}
public class MbMenuRangeListRepo : MbMenuRangeRepo
{
    #region 初始化数据表
    protected override void Init_()
    {
        base.Init_();
        this.AddSubTable("ES_MbMenuRangeList", "ES_v_MbMenuRangeList");
        this.AddFldInSub("ES_MbMenuRangeList", "MRId", ESDataTypes.Double, "", "", 0, true, CESEnum_SysId.none);
        this.AddFldInSub("ES_MbMenuRangeList", "FuncId", ESDataTypes.Double);
        this.AddFldInSub("ES_MbMenuRangeList", "RecNum", ESDataTypes.Double);
        // Title, LinkId, ShowType and LinkName carry the trailing flag. _SetBO never writes them,
        // so they only arrive on reads.
        this.AddFldInSub("ES_MbMenuRangeList", "Title", ESDataTypes.Text, "", "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInSub("ES_MbMenuRangeList", "LinkId", ESDataTypes.Text, "", "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInSub("ES_MbMenuRangeList", "ShowType", ESDataTypes.Double, "", "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInSub("ES_MbMenuRangeList", "LinkName", ESDataTypes.Text, "", "", 0, false, CESEnum_SysId.none, true);

    }
    public MbMenuRangeListRepo()
        : base()
    {
        Init_();
    }
    public MbMenuRangeListRepo(CESTypeConnState connState)
        : this()
    {
        this.Connect(connState);
    }
    #endregion

    #region 单条取值
    private MbMenuRangeList _GetBO(int recIdx = 0)
    {
        MbMenuRangeList menu = new MbMenuRangeList();
        MbMenuRange baseMenu = menu;
        base._GetBO(ref baseMenu, recIdx);

        BOTable subTable = this.SubTable("ES_MbMenuRangeList");
        menu.ExistsInDB = true;
        // Only MRId is copied back from baseMenu here; other base values reach menu only through
        // the shared reference.
        menu.MRId = baseMenu.MRId;
        menu.FuncId = subTable.GetFldValue<int>("FuncId", recIdx);
        menu.RecNum = subTable.GetFldValue<int>("RecNum", recIdx);
        menu.LinkId = subTable.GetFldValue<string>("LinkId", recIdx);
        menu.ShowType = subTable.GetFldValue<int>("ShowType", recIdx);
        menu.LinkName = subTable.GetFldValue<string>("LinkName", recIdx);
        return menu;
    }

    private void _SetBO(MbMenuRangeList menu, string recId = "", int recIdx = 0)
    {
        MbMenuRange baseMenu = menu;
        base._SetBO(ref baseMenu);
        BOTable subTable = this.SubTable("ES_MbMenuRangeList");
        // Only the key, FuncId and RecNum are written to the sub table. Values set on LinkId,
        // ShowType or LinkName are not saved.
        subTable.SetFldValue("MRId", menu.MRId, menu.bakMRId, recIdx);
        subTable.SetFldValue("FuncId", menu.FuncId, recIdx);
        subTable.SetFldValue("RecNum", menu.RecNum, recIdx);
    }
    #endregion

    #region GetOne 根据MRId取出一条
    public MbMenuRangeList GetOne(int mRId)
    {
        MbMenuRangeList menu = new MbMenuRangeList();
        //清除值和过滤
        this.ClearValuesAndFilter();
        BOTable subTable = SubTable("ES_MbMenuRangeList");
        subTable.SetFilter("MRId", mRId, "=");
        MainTable.SetFilter("MRId", mRId, "=");
        // Unlike the KPI repo, a failed load returns null without calling SetErr here.
        if (!GetOne())
        {
            return null;
        }
        menu = this._GetBO();
        return menu;
    }
    #endregion

    #region 保存
    /// <summary>
    /// Follows the same flow as the other range repos. Exceptions from Add or Upd become false with
    /// a message, and finally ends the transaction.
    /// </summary>
    public bool Save(MbMenuRangeList menu)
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
            this.SetErr("Error in MbMenuRangeListRepo.Save:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            //结束事务
            this.EndTrans(bl_trans);
        }
    }
    private void Add(MbMenuRangeList menu)
    {
        // The new MRId is taken before _SetBO so the main and sub-table rows are both written with
        // it.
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
    private void Upd(MbMenuRangeList menu)
    {
        _SetBO(menu, "", 0);
        if (!Update())
        {
            ThrowError(this.ErrInfo);
        }
    }
    #endregion
}
