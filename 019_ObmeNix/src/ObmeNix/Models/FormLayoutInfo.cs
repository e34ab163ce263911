/*
 * Gathers the layout data for one function id: its function record, the list used as its form, its
 * scenarios and, for workflow-linked functions, the workflow tasks. The constructor taking a
 * connection state builds the four repositories that Init relies on; Init then fills the
 * properties, which hold empty defaults until it runs.
 */
using System.Collections.Generic;
using System.Web;
using CLDBCommon;

namespace ObmeNix.Models
{
  public class FormLayoutInfo : ESBaseObj
  {
    MbFuncInfoRepository m_oMbFuncInfoRep;
    MbListRepository m_oMbListRep;
    MbScenarioRepository m_oMbScenarioRep;
    WfTaskRepository m_oWfTaskRep;

    int m_iFuncId;
    MbFuncInfo m_oMbFuncInfo;
    MbList m_oMbFormList;
    List<MbScenario> m_oScenarioList;
    List<WfTask> m_oWfTaskList;

    public FormLayoutInfo()
    {
      m_oMbFuncInfo = new MbFuncInfo();
      m_oScenarioList = new List<MbScenario>();
      m_oWfTaskList = new List<WfTask>();
    }

    public FormLayoutInfo(CESTypeConnState st, int funcId)
    {
      m_oMbFuncInfo = new MbFuncInfo();
      m_oScenarioList = new List<MbScenario>();
      m_oWfTaskList = new List<WfTask>();
      m_iFuncId = funcId;
      m_oMbFuncInfoRep = new CLDBCommon.MbFuncInfoRepository(st);
      m_oMbListRep = new CLDBCommon.MbListRepository(st);
      m_oMbScenarioRep = new CLDBCommon.MbScenarioRepository(st);
      m_oWfTaskRep = new CLDBCommon.WfTaskRepository(st);
    }

    public CLDBCommon.MbFuncInfo MbFuncInfo
    {
      get { return m_oMbFuncInfo; }
    }

    public CLDBCommon.MbList MbFormList
    {
      get { return m_oMbFormList; }
    }

    public List<CLDBCommon.MbScenario> ScenarioList
    {
      get { return m_oScenarioList; }
    }

    public List<CLDBCommon.WfTask> WfTaskList
    {
      get { return m_oWfTaskList; }
    }

    /// <summary>
    /// Loads in order: function record, form list when FormList is non-zero (otherwise MbFormList
    /// stays null), scenarios, then workflow tasks. Only the scenario load is checked for errors;
    /// on failure its description is copied into ErrInfo and false is returned before tasks are
    /// loaded.
    /// </summary>
    public bool Init()
    {
      m_oMbFuncInfo = m_oMbFuncInfoRep.GetOne(m_iFuncId);
      if( m_oMbFuncInfo.FormList != 0)
      {
        m_oMbFormList = m_oMbListRep.GetOne(m_oMbFuncInfo.FormList, 0);
      }
      m_oScenarioList = m_oMbScenarioRep.GetAll(m_iFuncId);
      if( m_oMbScenarioRep.ErrInfo.ErrNumber != 0)
      {
        ErrInfo.SetError(m_oMbScenarioRep.ErrInfo.ErrDescription);
        return false;
      }

      // LinkId is passed to the task repository only for WORKFLOW links; other link types keep the
      // empty WfTaskList from the constructor.
      if (m_oMbFuncInfo.LinkType == (int)CESEnum_FuncLinkType.WORKFLOW)
      {
        m_oWfTaskList = this.m_oWfTaskRep.GetAll(m_oMbFuncInfo.LinkId);
      }

      return true;
    }
  }
}
