/*
 * Loads what a form needs from four repositories, in a fixed order: the function record by its id,
 * its list when FormList is nonzero, its scenarios (buttons), and, for LinkType 0, the workflow
 * tasks of LinkId. Init stops at the first failure and copies the repository's error description
 * into ErrInfo. Only the two-argument constructor creates the repositories, so Init needs it.
 * Until Init runs, the properties return the empty defaults and MbFormList is null.
 */
using CLDBCommon;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

public class FormLayoutInfo : ESBaseObj
{
    private MbFuncInfoRepository MbFuncInfoRepo;
    private MbListRepository MbListRepo;
    private MbScenarioRepository MbScenarioRepo;
    private WfTaskRepository WfTaskRepo;
    private int ObjID;
    private DBMSTypes _dbmsType2;
    public override DBMSTypes DBMSType2 { get { return _dbmsType2; } set { _dbmsType2 = value; } }
    //other
    private MbFuncInfo _MbFuncInfo = new MbFuncInfo();
    private MbList _MbList;
    private List<MbScenario> _Scenarios = new List<MbScenario>();
    private List<WfTask> _WfTasks = new List<WfTask>();

    public FormLayoutInfo() { }

    public FormLayoutInfo(CESTypeConnState connState, int funcInfoID)
    {
        ObjID = funcInfoID;
        MbFuncInfoRepo = new MbFuncInfoRepository(connState);
        MbListRepo = new MbListRepository(connState);
        MbScenarioRepo = new MbScenarioRepository(connState);
        WfTaskRepo = new WfTaskRepository(connState);
    }


    #region ============Property============

    public MbFuncInfo MbFuncInfo { get { return _MbFuncInfo; } }

    public MbList MbFormList { get { return _MbList; } }

    public List<MbScenario> ScenarioList { get { return _Scenarios; } }

    public List<WfTask> WfTaskList { get { return _WfTasks; } }

    #endregion

    #region ============Methods============

    /// <summary>
    /// 初始化
    /// </summary>
    public bool Init()
    {
        //获取界面信息
        _MbFuncInfo = MbFuncInfoRepo.GetOne(ObjID);
        // A null record is treated as a failure even when the repository reports no error.
        if (MbFuncInfoRepo.ErrInfo.ErrNumber != (int)CGERPErrs.NoErr || _MbFuncInfo == null)
        {
            // Fields loaded before a failure keep their new values; nothing is rolled back.
            this.ErrInfo.SetError(MbFuncInfoRepo.ErrInfo.ErrDescription, CESEnum_ErrType.Customed);
            return false;
        }
        // A FormList of 0 means no list, and MbFormList stays null.
        if (_MbFuncInfo.FormList != 0)
        {
            _MbList = MbListRepo.GetOne(_MbFuncInfo.FormList);
            if (MbListRepo.ErrInfo.ErrNumber != (int)CGERPErrs.NoErr)
            {
                this.ErrInfo.SetError(MbListRepo.ErrInfo.ErrDescription, CESEnum_ErrType.Customed);
                return false;
            }
        }
        //获取界面中的按钮
        _Scenarios = MbScenarioRepo.GetAll(ObjID);
        // Scenarios are read by the same id as the function record, not by LinkId.
        if (MbScenarioRepo.ErrInfo.ErrNumber != (int)CGERPErrs.NoErr)
        {
            this.ErrInfo.SetError(MbScenarioRepo.ErrInfo.ErrDescription, CESEnum_ErrType.Customed);
            return false;
        }

        //查流程类界面所属的工作流步骤
        if (_MbFuncInfo.LinkType == 0)
        {//功能界面的才查出来
            // Tasks are read only for function-type forms; otherwise WfTaskList keeps its previous
            // list, empty on a new object.
            _WfTasks = WfTaskRepo.GetAll(_MbFuncInfo.LinkId);
            if (WfTaskRepo.ErrInfo.ErrNumber != (int)CGERPErrs.NoErr)
            {
                this.ErrInfo.SetError(WfTaskRepo.ErrInfo.ErrDescription, CESEnum_ErrType.Customed);
                return false;
            }
        }


        return true;
    }

    #endregion
}
