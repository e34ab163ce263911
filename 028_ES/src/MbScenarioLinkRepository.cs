/*
 * Stores and removes links between a scenario and task ids in the ES_MbScenarioLink table, working
 * through the BOSet base class. Save writes one link inside a transaction. SetLinks turns a
 * comma-separated id list into one Save call per id. Delete removes every link of a scenario by
 * filtering on ScenarioId. Each write clears the table's values and filter first, so state left by
 * an earlier call is not reused.
 */
using System;
using CLDBCommon;


public class MbScenarioLink
{
    private int _ScenarioId;
    private int _TId;

    /// <summary>
    /// 场景ID
    /// </summary>
    public int ScenarioId
    {
        get
        {
            return this._ScenarioId;
        }
        set
        {
            this._ScenarioId = value;
        }
    }

    /// <summary>
    /// 任务ID
    /// </summary>
    public int TId
    {
        get
        {
            return this._TId;
        }
        set
        {
            this._TId = value;
        }
    }
}

public class MbScenarioLinkRepository : BOSet
{
    #region 重载函数

    /// <summary>
    /// 初始化情形任务关联数据表
    /// </summary>
    protected override void Init_()
    {
        this.MainTable.SetTableName("ES_MbScenarioLink");

        // Both id columns are registered with the same extra arguments; UpdTime is declared as a
        // column, but _GetBO and _SetBO neither read nor write it.
        this.MainTable.AddField("ScenarioId", ESDataTypes.ESInt, "", "", 0, true);
        this.MainTable.AddField("TId", ESDataTypes.ESInt, "", "", 0, true);
        this.MainTable.AddField("UpdTime", ESDataTypes.ESDateTime);
    }
    #endregion

    #region 构造函数
    public MbScenarioLinkRepository() : base() { this.Init_(); }
    /// <summary>
    /// Runs the parameterless constructor first, so the table layout from Init_ is in place before
    /// the connection is opened.
    /// </summary>
    public MbScenarioLinkRepository(CESTypeConnState conn) : this()
    {
        this.Connect(conn, "", "");
    }
    #endregion

    #region 获取当前行记录至实体对象集
    /// <summary>
    /// d_no selects which loaded row the values are read from, with 0 as the first row.
    /// </summary>
    private MbScenarioLink _GetBO(int d_no = 0)
    {
        MbScenarioLink x = new MbScenarioLink();

        x.ScenarioId = this.MainTable.GetFldValue<int>("ScenarioId", d_no);
        x.TId = this.MainTable.GetFldValue<int>("TId", d_no);

        return x;
    }

    private void _SetBO(MbScenarioLink x)
    {
        this.MainTable.SetFldValue("ScenarioId", x.ScenarioId);
        this.MainTable.SetFldValue("TId", x.TId);
    }
    #endregion

    #region 保存对象
    public bool Save(MbScenarioLink x)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();             //清除表的过滤条件
            this._SetBO(x);

            // If the insert fails, the table's error text is copied to this object and false is
            // returned; the finally block still ends the transaction.
            if (!this.MainTable.Add2DB())
            {
                this.SetErr(this.MainTable.ErrInfo);
                return false;
            }

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in MbScenarioLinkRepository.Delete: " + ex.Message);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }

    public bool SetLinks(int scenarioId,string tIds)
    {
        // Empty pieces are dropped, so "3,,7," calls Save twice, for 3 and then 7. int.Parse
        // throws on a non-numeric piece, and that exception is not caught here. The loop stops at
        // the first failed Save, after the earlier ids have already gone through their own Save
        // calls.
        foreach (string t in tIds.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
        {
            var x = new MbScenarioLink();
            x.ScenarioId = scenarioId;
            x.TId = int.Parse(t);

            if(!this.Save(x))
            {
                return false;
            }
        }

        return true;
    }
    #endregion
    #region 删除指定记录
    public bool Delete(int scenarioId)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();             //清除表的过滤条件
            // The filter is only ScenarioId, so every TId linked to that scenario is deleted in
            // one call.
            this.MainTable.SetFilter("ScenarioId", scenarioId);
            if (!this.MainTable.Delete())
            {
                this.SetErr(this.MainTable.ErrInfo);
                return false;
            }

            return this.CommitTrans(ref bTrans);
        }

        catch (Exception ex)
        {
            SetErr("Error in MbScenarioLinkRepository.Delete: " + ex.Message);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }

    #endregion
}
