/*
 * Maps ES_MbScenario rows, read through the ES_v_MbScenario view, to MbScenario objects and keeps
 * their pages, ranges, charts and task links in step with them. Reading a scenario fills its pages
 * through MbPageRepository and, unless told not to, its ranges through MbRangeRepository. It then
 * shares those ranges out to the pages by PageId and loads each page's charts. Saving writes the
 * scenario row first, so a new scenario has its id before its pages, ranges and charts are stored.
 * Deleting removes the row, its pages, its ranges with their item charts, and its links inside one
 * transaction. The XML import and export turn field ids and workflow task ids into names and back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;
using System.Xml;

using System.Data;


/// <summary>
/// 功能入口场景存储类
/// </summary>
public class MbScenarioRepository : BOSet
{
    /// <summary>
    /// Created only by the connecting constructor. Reads, saves and deletes all go through these
    /// three repositories, so the parameterless constructor leaves the instance fit only for column
    /// setup.
    /// </summary>
    private MbPageRepository _pageRepository;
    private MbRangeRepository _rangeRepository;

    private MbScenarioLinkRepository _linkRepository;

    #region 重载函数
    protected override void Init_()
    {
        this.MainTable.SetTableName("ES_MbScenario", "ES_v_MbScenario");

        this.MainTable.AddField("ScenarioId", ESDataTypes.ESInt, "", "", 0, true, CESEnum_SysId.SysIdMbScenarioId);
        this.MainTable.AddField("FuncId", ESDataTypes.ESInt);
        this.MainTable.AddField("ScenarioType", ESDataTypes.ESInt);
        this.MainTable.AddField("ShowType", ESDataTypes.ESInt);
        this.MainTable.AddField("TId", ESDataTypes.ESInt, "", "", 0, true, CESEnum_SysId.none, true);
        this.MainTable.AddField("TName", ESDataTypes.ESString, "", "", 0, false, CESEnum_SysId.none, true);
        this.MainTable.AddField("State", ESDataTypes.ESInt);
        this.MainTable.AddField("FuncName", ESDataTypes.ESString, "", "", 0, false, CESEnum_SysId.none, true);
        this.MainTable.AddField("LinkId", ESDataTypes.ESString, "", "", 0, false, CESEnum_SysId.none, true);
        this.MainTable.AddField("LinkType", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, true);
        this.MainTable.AddField("Layout", ESDataTypes.ESInt);
        this.MainTable.AddField("UpdTime", ESDataTypes.ESDateTime);
        this.MainTable.AddField("ActionBar", ESDataTypes.ESString);
    }
    #endregion

    #region 构造函数


    public MbScenarioRepository() : base() { this.Init_(); }
    public MbScenarioRepository(CESTypeConnState conn) : this()
    {
        this.Connect(conn, "", "");

        this._pageRepository = new MbPageRepository(conn);
        this._rangeRepository = new MbRangeRepository(conn);

        this._linkRepository=new MbScenarioLinkRepository(conn);
    }

    /// <summary>
    /// Joins an outer transaction and reconnects the main table to it. The range and link
    /// repositories join the same transaction.
    /// </summary>
    public void JoinTrans(BaseDBOperator tx)
    {
        base.JoinTrans(tx);

        this._ConnectTablesToDba();//在类内部一定要加上
        this._rangeRepository.JoinTrans(tx);
        this._linkRepository.JoinTrans(tx);
    }
    #endregion

    #region 获取当前行记录至实体对象集
    /// <summary>
    /// Builds a scenario from record d_no of the last query, so GetOne or GetList must run first.
    /// Pages are always loaded. Ranges, and the ranges and charts of each page, are loaded only
    /// when getRange is true.
    /// </summary>
    private MbScenario _GetBO(int d_no = 0, bool getRange=true)
    {
        MbScenario x = new MbScenario();
             
        x.ScenarioId = this.MainTable.GetFldValue<int>("ScenarioId", d_no);
        x.FuncId = this.MainTable.GetFldValue<int>("FuncId", d_no);
        x.ScenarioType = (Enum_ScenarioType)this.MainTable.GetFldValue<int>("ScenarioType", d_no);
        x.ShowType = (Enum_ScenarioShowType)this.MainTable.GetFldValue<int>("ShowType", d_no);
        x.TId = this.MainTable.GetFldValue<int>("TId", d_no);
        x.TName = this.MainTable.GetFldValue<string>("TName", d_no);
        x.State = this.MainTable.GetFldValue<int>("State", d_no);
        x.FuncName = this.MainTable.GetFldValue<string>("FuncName", d_no);
        x.LinkId = this.MainTable.GetFldValue<string>("LinkId", d_no);
        x.LinkType = this.MainTable.GetFldValue<int>("LinkType", d_no);
        x.Layout = (Enum_ScenarioLayout)this.MainTable.GetFldValue<int>("Layout", d_no);
        x.ActionBar = this.MainTable.GetFldValue<string>("ActionBar", d_no);

        //读取页面
        List<MbPage> pages = this._pageRepository.GetAll(x.ScenarioId);
        x.PageList = pages;

        //读取片区
        if (getRange)
        {
            // A scenario with no saved id has no ranges to query, so it gets an empty list
            // instead.
            if(x.ScenarioId>0)
            { 
                x.RangeList = this._rangeRepository.GetAll(x.ScenarioId);
            }
            else
            { 
                x.RangeList = new List<MbRange>();
            } 
            // Each page holds its own ranges and charts (ObmeNix's form and query view models read them from the page).
            foreach (MbPage p in x.PageList)
            {
                // Each range is shared out to the page whose PageId it carries. Ranges whose
                // PageId matches no page stay only in RangeList.
                p.Ranges = x.RangeList.Where(r => r.PageId == p.PageId).ToList();
                // Charts are loaded with one query per page.
                p.Charts = new MbChartRepository(this.st).GetAll(p.PageId);
            }
        }

        return x;
    }

    /// <summary>
    /// Only these six columns are written. Columns from the view, such as TName, FuncName and
    /// LinkId, are read-only here.
    /// </summary>
    private void _SetBO(MbScenario x)
    {
        this.MainTable.SetFldValue("ScenarioId", x.ScenarioId, x.ScenarioId);
        this.MainTable.SetFldValue("FuncId", x.FuncId);
        this.MainTable.SetFldValue("ScenarioType", x.ScenarioType);
        this.MainTable.SetFldValue("ShowType", x.ShowType);
        this.MainTable.SetFldValue("Layout", x.Layout);
        this.MainTable.SetFldValue("ActionBar", x.ActionBar);
    }
    #endregion

    #region 获取指定类型列表记录
    /// <summary>
    /// 获取指定的功能的场景列表
    /// </summary>
    /// <param name="funcId"></param>
    /// <returns></returns>
    public List<MbScenario> GetAll(int funcId)
    {
        this.ClearErr();
        List<MbScenario> lst = new List<MbScenario>();

        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("FuncId", funcId);
        if (!this.MainTable.GetList())
        {
            this.SetErr(this.MainTable.ErrInfo);
            return null;
        }


        //开始组装数据
        var ids = new List<int>();
        // The first pass over the records only collects ids, so that all ranges can be fetched in
        // one query instead of one per scenario.
        for (int i = 0; i < this.MainTable.RecordNum; i++)
        {
            ids.Add(this.MainTable.GetFldValue<int>("ScenarioId", i));
        }

        // With no scenarios the method returns an empty list, not null.
        if (ids.Count > 0)
        {
            //将当前批量的片区全部取出
            var ranges = this._rangeRepository.GetAll(string.Join(",", ids));
            // A failed range query fails the whole call. An empty range result is valid and leaves
            // every scenario's RangeList empty.
            if (ranges == null)
            {
                this.SetErr(this._rangeRepository.ErrInfo);
                return null;
            }

            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                
                // getRange is false so _GetBO does not query ranges again; it still loads pages.
                // The batch loaded above is split by ScenarioId instead.
                var x = this._GetBO(i, false);
                x.RangeList = ranges.Where(r => r.ScenarioId == x.ScenarioId).ToList();

                lst.Add(x);
            }
        }

        return lst;
    }

   
    #endregion

    #region 获取指定记录
    public MbScenario GetOne(int scenarioId)
    {
        MbScenario x = new MbScenario();

        this.ClearValuesAndFilter();         //清除表的过滤条件 
        this.MainTable.SetFilter("ScenarioId", scenarioId);
        if (!this.MainTable.GetOne())
        {
            this.SetErr(this.MainTable.ErrInfo);
            return null;
        }

        x = this._GetBO();

        return x;
    }

    /// <summary>
    /// Workflow scenarios are looked up by task id alone, and linkId is ignored. All other types
    /// are matched on both LinkId and ScenarioType.
    /// </summary>
    public MbScenario GetOne(string linkId, Enum_ScenarioType scenarioType = Enum_ScenarioType.FillRc, int tId = 0)
    {
        MbScenario x = new MbScenario();

        this.ClearValuesAndFilter();         //清除表的过滤条件

        //处理工作流的场景，优先按任务HID查询
        if (scenarioType==Enum_ScenarioType.WorkFlow)
        {
            this.MainTable.SetFilter("TId", tId);
            if (!this.MainTable.GetOne())
            {
                this.SetErr(this.MainTable.ErrInfo);
                return null;
            }
        }
        else
        { 
            this.MainTable.SetFilter("LinkId", linkId);
            this.MainTable.SetFilter("ScenarioType", scenarioType);

            if (!this.MainTable.GetOne())
            {
                this.SetErr(this.MainTable.ErrInfo);
                return null;
            }
        }

        x = this._GetBO();

        return x;
    }

    #endregion

    #region 保存对象
    public bool Save(MbScenario x)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();             //清除表的过滤条件
            this._SetBO(x);

            // A ScenarioId of 0 means a new record. The generated id is read back and written into
            // x so the page save below can stamp it onto the pages.
            if (x.ScenarioId == 0)//新加记录
            {
                if (!this.MainTable.Add2DB())
                {
                    this.SetErr(this.MainTable.ErrInfo);
                    return false;
                }

                x.ScenarioId = this.MainTable.GetFldValue<int>("ScenarioId");
            }
            else//更新记录
            {
                // Updates are keyed on the ScenarioId column.
                if (!this.MainTable.Update2DB(-1, "ScenarioId", ""))
                {
                    this.SetErr(this.MainTable.ErrInfo);
                    return false;
                }
            }

            // The mobile layout designer (ObmeNix's ESFormDesigner) saves a scenario with its pages, each with its
            // ranges and charts, after deleting the old pages.
            if (x.PageList != null && !this._SavePages(x))
            {
                return false;
            }

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in MbScenarioRepository.Save: " + ex.Message);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Each page is given the scenario's id and saved. Its ranges and charts are then saved with
    /// the page's PageId as read after that save, so a new page's id must be set by the page save.
    /// Each page's Ranges and Charts must be non-null, because they are enumerated without a check.
    /// The first failure stops the loop with false.
    /// </summary>
    private bool _SavePages(MbScenario x)
    {
        MbChartRepository chartRepository = new MbChartRepository(this.m_oConnState);
        foreach (MbPage p in x.PageList)
        {
            p.ScenarioId = x.ScenarioId;
            if (!this._pageRepository.Save(p))
            {
                this.SetErr(this._pageRepository.ErrInfo);
                return false;
            }
            foreach (MbRange r in p.Ranges)
            {
                r.ScenarioId = x.ScenarioId;
                r.PageId = p.PageId;
                if (!this._rangeRepository.Save(r))
                {
                    this.SetErr(this._rangeRepository.ErrInfo);
                    return false;
                }
            }
            foreach (MbChart c in p.Charts)
            {
                c.PageId = p.PageId;
                if (!chartRepository.Save(c))
                {
                    this.SetErr(chartRepository.ErrInfo);
                    return false;
                }
            }
        }
        return true;
    }
    #endregion

    #region 删除指定记录
    public bool Delete(MbScenario x)
    {
        bool bTrans = false;
        try
        {
            this.BeginTrans(ref bTrans);

            this.ClearValuesAndFilter();             //清除表的过滤条件
            this.MainTable.SetFilter("ScenarioId", x.ScenarioId);
            // The scenario row is deleted first. The pages, ranges and links follow in the same
            // transaction, so a later failure returns before the commit and nothing is committed.
            if (!this.MainTable.Delete())
            {
                this.SetErr(this.MainTable.ErrInfo);
                return false;
            }

            //先删除所有的情形页面
           if(!this.DeletePages(x.ScenarioId))
            {
                return false;
            }

            // x.RangeList must be non-null, because DeleteRanges reads its Count. Scenarios loaded
            // through GetOne always have one.
            if(!this.DeleteRanges(x.RangeList))
            {
                return false;
            }


            if(!this._linkRepository.Delete(x.ScenarioId))
            {
                this.SetErr(this._linkRepository.ErrInfo);
                return false;
            }

            return this.CommitTrans(ref bTrans);
        }

        catch (Exception ex)
        {
            SetErr("Error in MbScenarioRepository.Delete: " + ex.Message);
            return false;
        }
        finally
        {
            this.EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Loads the full scenario first, ranges included, so that Delete(MbScenario) can remove the
    /// range charts.
    /// </summary>
    public bool Delete(int scenarioId)
    { 
        this.ClearFilter();
        MbScenario x = this.GetOne(scenarioId);
        
        if(x == null)
        {
            return true;//场景根本不存在，因此算成是删除成功
        }

        return this.Delete(x);
    }

    public bool DeletePages(int scenarioId)
    {
        if(!this._pageRepository.Clear(scenarioId))
        {
            // The page repository's error number and text are copied so that the caller sees why
            // the clear failed.
            this.ErrInfo.SetError(this._pageRepository.ErrInfo.ErrNumber, this._pageRepository.ErrInfo.ErrDescription);


            return false;
        }

        return true;
    }

    /// <summary>
    /// For each range, the charts referenced by its items are deleted first, then the range itself.
    /// An empty list succeeds without touching the database.
    /// </summary>
    public bool DeleteRanges(List<MbRange> ranges)
    {
        if(ranges.Count==0)
        {
            return true;//片区为空，直接返回
        }

        else
        {
            MbChartRepository chartRepository = new MbChartRepository(this.m_oConnState);
            // Joins the chart repository to this repository's transaction, so chart deletes commit
            // or roll back together with the scenario delete.
            chartRepository.JoinTrans(this);

            foreach(MbRange range in ranges)
            {
                #region 删除图表
                foreach (MbRangeItem item in range.Items)
                {
                    // Only positive chart ids are looked up. An id whose chart no longer exists is
                    // skipped, not treated as an error.
                    if (item.ChartId > 0)
                    {
                        MbChart chart = chartRepository.GetOne(item.ChartId);

                        if (chart != null)
                        {
                            if (!chartRepository.Delete(chart))
                            {
                                this.SetErr(chartRepository.ErrInfo);
                                return false;
                            }
                        }
                    }
                }
                #endregion

                //删除片区
                if (!this._rangeRepository.Delete(range))
                {
                    this.SetErr(this._rangeRepository.ErrInfo);
                    return false;
                }
            }

            return true;
        }
    }

    #endregion


    /// <summary>
    /// Creates a scenario with no pages or ranges and returns its new id, or -1 when the save
    /// fails. The ErrInfo then holds the reason.
    /// </summary>
    public int AddEmptyScenario(int funcId, Enum_ScenarioType scenarioType = Enum_ScenarioType.FillRc)
    {
        MbScenario x = new MbScenario();
        x.ScenarioId = 0;//新增
        x.FuncId = funcId;
        x.ScenarioType = scenarioType;
        x.ShowType = Enum_ScenarioShowType.page;
        x.State = 0;

        if (!this.Save(x))
        {
            return -1;
        }

        return x.ScenarioId;
    }

    #region 扩展
    /// <summary>
    /// 从方案XML文件中读取配置
    /// </summary>
    /// <param name="node"></param>
    /// <param name="funcId"></param>
    /// <param name="rtts"></param>
    /// <param name="rtId"></param>
    /// <returns></returns>
    public bool FromXml(XmlElement node,int funcId,ESRtTables rtts, string rtId)
    {
        // A null node counts as success with nothing imported. Otherwise each MbScenario child is
        // imported in turn and the first failure stops the loop. Scenarios already saved stay
        // saved, because each one runs its own Save.
        if (node == null)
            return true;

        foreach (XmlElement n in node.ChildNodes)
        {
            if (n.Name != "MbScenario")
            {
                continue;
            }
            else
            {
                if (!this._FromXml(n, funcId, rtts, rtId)) return false;
            }
        }

        return true;
    }
    /// <summary>
    /// Imports one scenario as a new record. ScenarioType, ShowType, State and Layout must be
    /// present integer attributes, since int.Parse rejects the empty string that GetAttribute
    /// returns for a missing attribute. The scenario row is saved before its links, pages and
    /// ranges, because they all need its new ScenarioId.
    /// </summary>
    public bool _FromXml(XmlElement node, int funcId, ESRtTables rtts, string rtId)
    {
        MbScenario x = new MbScenario();
        x.ScenarioId = 0;
        x.FuncId = funcId;
        x.ScenarioType = (Enum_ScenarioType)int.Parse(node.GetAttribute("ScenarioType"));
        x.ShowType = (Enum_ScenarioShowType)int.Parse(node.GetAttribute("ShowType"));
        x.State = int.Parse(node.GetAttribute("State"));

        //读取新增字段(OFFCE方案用)
        x.Layout = (Enum_ScenarioLayout)int.Parse(node.GetAttribute("Layout"));

        int tbid, fldid;
        string fullName;
        var tRepository = new WfTaskRepository(this.m_oConnState);
        // The workflow tasks of rtId are loaded once; they are used both to map the action bar's
        // task and to link the MbTasks entries.
        var wfts = tRepository.GetAll(rtId);

        //处理动作条
        if (node.HasAttribute("ActionBar"))
        {
            x.ActionBar = node.GetAttribute("ActionBar");

            if(!string.IsNullOrEmpty(x.ActionBar))
            { 
                ActionBars actBar = Newtonsoft.Json.JsonConvert.DeserializeObject<ActionBars>(x.ActionBar);

                foreach (var btn in actBar.btns)
                {
                    foreach (var tri in btn.triggers)
                    {
                        tbid = 0;
                        fldid = 0;
                        // Each trigger's fname, "Table.Field", is resolved to "tableId.fieldId" in
                        // fid. A trigger with no name, or a name that cannot be resolved, gets
                        // "0.0" because the ids are reset before each lookup.
                        fullName = tri.fname;
                        if (!string.IsNullOrEmpty(fullName))
                        {
                            rtts.FindRtfsByFullName(fullName.Split('.')[0], fullName.Split('.')[1], ref tbid, ref fldid);
                        }
                        tri.fid = tbid.ToString() + "." + fldid.ToString();
                    }
                }


                //处理任务
                if (wfts.Exists(w => w.TaskName == actBar.wftid))
                {
                    // wftid arrives as a task name and is replaced by the matching task's id. If
                    // no task has that name, the name is kept unchanged.
                    actBar.wftid = wfts.Find(w => w.TaskName == actBar.wftid).TaskId.ToString();
                }

                x.ActionBar = Newtonsoft.Json.JsonConvert.SerializeObject(actBar);
            }
        }

       
        // The scenario is saved before the links, pages and ranges so that x.ScenarioId holds the
        // new id they reference.
        if (!this.Save(x))
        {
            return false;
        }


        //读取任务
        var mbTasks = node.SelectSingleNode("MbTasks");
        if (mbTasks != null)
        {
            var scenarioLink = new MbScenarioLinkRepository(this.m_oConnState);
            foreach (XmlElement t in mbTasks.ChildNodes)
            {
                // Each MbTasks child holds a task name. Only names that match a task of rtId
                // produce a link; the others are skipped.
                if(wfts.Exists(w=>w.TaskName==t.InnerText))
                {
                    var m = new MbScenarioLink();
                    m.ScenarioId = x.ScenarioId;
                    m.TId = wfts.Find(w => w.TaskName == t.InnerText).TaskId;

                    if(!scenarioLink.Save(m))
                    {
                        this.SetErr(scenarioLink.ErrInfo);
                        return false;
                    }
                }
            }
        }

        //处理情形-》页面
        if (!node.HasAttribute("ActionBar"))
        {
            // Without an ActionBar attribute only pages are imported. With one, the scenario-level
            // ranges are imported first (page id 0), then the pages.
            XmlElement mbPageNode = (XmlElement)node.SelectSingleNode("MbPages");

            MbPageRepository pageRepository = new MbPageRepository(this.m_oConnState);
            if (!pageRepository.FromXml(mbPageNode, x.ScenarioId, rtts))
            {
                this.SetErr(pageRepository.ErrInfo);
                return false;
            }
        }
        else
        {
            //处理片区
            XmlElement mbRangeNode = (XmlElement)node.SelectSingleNode("MbRanges");

            MbRangeRepository rangeRepository = new MbRangeRepository(this.m_oConnState);
            if (!rangeRepository.FromXml(mbRangeNode, 0, rtts, x.ScenarioId))
            {
                this.SetErr(rangeRepository.ErrInfo);
                return false;
            }

            //处理情形-》页面
            XmlElement mbPageNode = (XmlElement)node.SelectSingleNode("MbPages");

            MbPageRepository pageRepository = new MbPageRepository(this.m_oConnState);
            if (!pageRepository.FromXml(mbPageNode, x.ScenarioId, rtts))
            {
                this.SetErr(pageRepository.ErrInfo);
                return false;
            }
        }


        return true;
    }

    /// <summary>
    /// 生成XML文件节点
    /// </summary>
    /// <param name="fs"></param>
    /// <param name="rtts"></param>
    /// <returns></returns>
    internal string ToXML(MbFuncInfo fs, ESRtTables rtts)
    {
        string tnh;

        try
        {
            var tRepository = new WfTaskRepository(this.m_oConnState);
            // Workflow tasks are looked up by the function's LinkId so that numeric task ids in
            // action bars can be exported as task names.
            var wfts = tRepository.GetAll(fs.LinkId);

            System.Xml.XmlDocument xml = new XmlDocument();
            XmlElement node = null;


            List<MbScenario> scenarios = this.GetAll(fs.FuncId);


            //情形列表
            //创建情形节点“FuncMbScenario”节点
            XmlElement funcMbScenario = xml.CreateElement("MbScenario");

            // As in the item export, each scenario's XML is loaded into the shared document and
            // its root is moved under MbScenarios. The returned InnerXml of the wrapper is the
            // MbScenarios element itself.
            XmlElement funcMbScenarios = xml.CreateElement("MbScenarios");
            foreach (MbScenario scenario in scenarios)
            {


                //3.1生成情形XML
                xml.LoadXml(this.ToXML_(scenario, rtts, wfts));
                node = xml.DocumentElement;


                funcMbScenarios.AppendChild(node);
            }

            funcMbScenario.AppendChild(funcMbScenarios);

            tnh = funcMbScenario.InnerXml;
          
        }
        catch (Exception ex)
        {
            throw ex;
        }

        return tnh;
    }

    /// <summary>
    /// 生成某方案的XML节点
    /// </summary>
    /// <param name="x"></param>
    /// <param name="rtts"></param>
    /// <param name="wfts"></param>
    /// <returns></returns>
    private string ToXML_(MbScenario x, ESRtTables rtts, List<WfTask> wfts)
    {
        // Reverse of the import mapping. Each trigger fid "tableId.fieldId" becomes a full name
        // using only the field id, and a numeric wftid becomes its task name when a task with that
        // id exists. x.ActionBar is changed in place.
        if (!string.IsNullOrEmpty(x.ActionBar))
        {
            int fId;
            ActionBars actBar = Newtonsoft.Json.JsonConvert.DeserializeObject<ActionBars>(x.ActionBar);

            foreach (var btn in actBar.btns)
            {
                foreach (var tri in btn.triggers)
                {
                    fId = int.Parse(tri.fid.Split('.')[1]);
                    tri.fname = rtts.FindFldFullName(fId);
                }
            }

            //处理任务
            if (Pubfunc.IsNumeric(actBar.wftid))
            {
                if (wfts.Exists(w => w.TaskId == int.Parse(actBar.wftid)))
                {
                    actBar.wftid = wfts.Find(w => w.TaskId == int.Parse(actBar.wftid)).TaskName;
                }
            }

            x.ActionBar = Newtonsoft.Json.JsonConvert.SerializeObject(actBar);
        }

        XmlDocument xmlDoc = new XmlDocument();

        XmlElement nodeScenario = xmlDoc.CreateElement("MbScenario");

        nodeScenario.SetAttribute("ScenarioType", ((int)x.ScenarioType).ToString());
        nodeScenario.SetAttribute("ShowType", ((int)x.ShowType).ToString());
        nodeScenario.SetAttribute("State", x.State.ToString());
        nodeScenario.SetAttribute("Layout", ((int)x.Layout).ToString());
        // ActionBar is written as an attribute whatever its value; _FromXml uses the presence of
        // this attribute to decide whether to also import scenario-level ranges.
        nodeScenario.SetAttribute("ActionBar", x.ActionBar);

        //处理任务
        if (!string.IsNullOrEmpty(x.TName))
        {
            // Only the single task named by TName is exported as a TaskName child of MbTasks. On
            // import it is matched against the task names again.
            var tasks = xmlDoc.CreateElement("MbTasks");
            var task = nodeScenario.AppendChild(tasks);

            task.AppendChild(xmlDoc.CreateElement("TaskName")).InnerText = x.TName;
        }

        //页面
        MbPageRepository pageRepository = new MbPageRepository(this.m_oConnState);
        string pString = pageRepository.ToXml(x, rtts);

        // Range XML is used only as a fallback: when the scenario has no page XML and its ShowType
        // is normal, its ranges are exported instead of pages.
        if(string.IsNullOrEmpty(pString) && x.ShowType==Enum_ScenarioShowType.normal)
        {
            //处理片区
            MbRangeRepository rangeRepository = new MbRangeRepository(this.m_oConnState);
            pString = rangeRepository._ToXml(x.ScenarioId, rtts);
        }

        // Child XML is appended as markup text, so the page or range nodes become children of the
        // MbScenario element.
        nodeScenario.InnerXml += pString;


        return nodeScenario.OuterXml;
    }

    #endregion
}
