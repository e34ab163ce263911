/*
 * Loads a template's header record and item ids, then builds its tables through ESMbTables20.
 * GetOne is the entry point: it reads the rich-text record for rtId, scenario and template id,
 * falls back to the template table when a WorkFlow lookup is empty, and stores RtId and Title
 * through Init. It then hands rtId, the possibly changed scenario and tId to a new ESMbTables20,
 * whose MbTables becomes Tables. Database access uses m_oDba and m_oConnState from BOSet, so a
 * connection must exist, for example via the constructor that takes a connection state, before
 * GetOne runs.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

public class ESMbTmp20 : BOSet
{
    //电子病历模板数据类
    private ESMbTables20 pMbTablesObj;
    private string rtId;
    private string title;
    private List<ESMbTable20> tables;

    /// <summary>
    /// Tables and MbTablesObj start out as empty objects, so they are non-null before any load.
    /// </summary>
    public ESMbTmp20()
    {
        this.pMbTablesObj = new ESMbTables20();
        this.tables = new List<ESMbTable20>();
    }
    /// <summary>
    /// Chains to the parameterless constructor first, so the collections exist before Connect sets
    /// up the connection.
    /// </summary>
    public ESMbTmp20(CESTypeConnState st) : this()
    {
        Connect(st);
    }
    /// <summary>
    /// 表名集合
    /// </summary>
    public List<ESMbTable20> Tables
    {
        get { return this.tables; }
    }

    public string RtId
    {
        get { return rtId; }
    }
    public string Title
    {
        get { return title; }
    }
    /// <summary>
    /// 模板表对象
    /// </summary>
    public ESMbTables20 MbTablesObj
    {
        get { return this.pMbTablesObj; }
    }

    /// <summary>
    /// 获取一个模板成员：rtId给定活动页面的rtId；scenarioType给定用户的查询类型
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="scenarioType"></param>
    /// <returns></returns>
    public bool GetOne(string rtId, Enum_ScenarioType scenarioType, int tId = 0)
    {
        // Returns true only when every lookup finds a row; any exception, including one thrown
        // while parsing item ids below, is recorded in ErrInfo and yields false.
        try
        {
            //1.先去查询电子病例模板基础数据
            cESParams ps = new cESParams();
            string ssProcName = "1603";
            ps.SetText(0, "@RTID", rtId);
            ps.SetInt(1, "@ScenarioType", (int)scenarioType);
            ps.SetInt(2, "@Templateid", tId);
            IESRecordset rsCase = this.m_oDba.SelectTable("dbo.ES_RichTexts", "*",ps);
            // A nonzero errNumber means the query itself failed, so false is returned without
            // setting a custom error.
            if (this.m_oDba.errNumber != 0)
            {
                return false;
            }
            // An empty result is retried only for WorkFlow: the scenario becomes FillRc and tId
            // becomes 0, and GetAll receives these changed values at the end.
            if (rsCase.eof)
            {
                //如果病历为空，而该窗口允许建立文书
                if (scenarioType == Enum_ScenarioType.WorkFlow)
                {
                    scenarioType = Enum_ScenarioType.FillRc;
                    tId = 0;
                    ps.Clear();
                    ps.SetText(0, "@RTID", rtId);
                    ps.SetInt(1, "@ScenarioType", (int)scenarioType);
                    ps.SetInt(2, "@Templateid", tId);

                    rsCase = this.m_oDba.SelectTable("dbo.ES_MBTemplates", "*",ps);
                    if (rsCase.eof)
                    {
                        // Both missing-row cases report the same code held in ssProcName.
                        m_err.SetError(ssProcName, CESEnum_ErrType.Customed);
                        return false;
                    }
                }
                else
                {
                    m_err.SetError(ssProcName, CESEnum_ErrType.Customed);
                    return false;
                }
            }
            // Init also replaces the table object, which is created again before GetAll.
            this.Init(rsCase);

            ps.Clear();
            // The item-set id comes from the header row; a missing value reads as 0.
            ps.SetInt(0, "@RtItemstId", rsCase.get_fieldsInt("RtItemstId", 0));
            IESRecordset rs =this.m_oDba.SelectTable("ES_RtItemts", "ScIds", ps);
            if (rs.eof)
            {
                m_err.SetError(ssProcName, CESEnum_ErrType.Customed);
                return false;
            }
            string sids = rs.get_fieldsText("ScIds");
            // For None only the item set's ids are kept, so GetAll receives no page or table item ids.
            if (scenarioType != Enum_ScenarioType.None)
            {
                //把ItemId集合strSid1和页面rtId挂在的集合strSid2合并；得到一个文书表单元素Itemid集合
                string sql = "Select AppValue1,AppValue2 From dbo.Es_Defcontrols where rtid=@RTID";
                ps.Clear();
                ps.SetText(0, "@RTID", rtId);
                // Only the first column, AppValue1, is read from each row.
                rs = this.m_oDba.ExecQuery(sql, ps);
                string sids2 = "";
                while (!rs.eof)
                {
                    sids2 = rs.get_fieldsText(0);
                    if (!string.IsNullOrEmpty(sids2))
                    {
                        string[] sidp=sids2.Split(',');
                        foreach(var p in sidp)
                        {
                            // Each comma-separated entry must contain "-ESITEM-", and the text
                            // after its first occurrence is the item id, e.g. "x-ESITEM-15" gives
                            // "15"; an entry without it throws, and the method returns false.
                            string ssid=p.Split(new string[] { "-ESITEM-" },StringSplitOptions.None)[1];
                            Pubfunc.f_appItemToList(ssid,ref sids,",");
                        }
                    }
                    rs.MoveNext();
                }
                sql = "Select sid From dbo.ES_RtXTableStu where HostType=4 and HostId=@RTID";
                // The query reuses ps, which still holds @RTID from the previous query.
                rs = this.m_oDba.ExecQuery(sql, ps);
                while (!rs.eof)
                {
                    string ssid = rs.get_fieldsInt(0,0).ToString();
                    Pubfunc.f_appItemToList(ssid, ref sids, ",");
                    rs.MoveNext();
                }
            }

            //2)根据CGA过程组合成拼接模式的模板
            this.pMbTablesObj = new ESMbTables20(m_oConnState);
            this.pMbTablesObj.GetAll(rtId, scenarioType, tId);
            this.tables = this.pMbTablesObj.MbTables;
        }
        catch (Exception exp)
        {
            ErrInfo.SetError(exp.Message, CESEnum_ErrType.Customed);
            return false;
        }
        return true;

    }
    private void Init(IESRecordset rs)
    {
        Init(rs.get_fieldsText("RtId"), rs.get_fieldsText("Title"));
    }

    public void Init(string rtId = "", string title = "")
    {
        this.rtId = rtId;
        this.title = title;
        this.pMbTablesObj =new ESMbTables20(m_oConnState);
    }

    protected override void Init_()
    {
    }

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }
}
