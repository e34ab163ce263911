/*
 * Holds the functions a user may use and the user's recently used ones, both loaded from
 * MbFuncInfoRepository through the stored connection state.
 */
using System.Collections.Generic;
using CLDBCommon;

public class MbFuncs : ESBaseObj
{
    public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
    private Dictionary<int, MbFuncInfo> pFuncInfo;
    private List<MbFuncInfo> funcInfo;
    private List<MbFuncInfo> recentUseInfo;
    private CESTypeConnState cnnState;

    public List<MbFuncInfo> FuncList
    {
        get { return funcInfo; }
    }
    public List<MbFuncInfo> RecentUse
    {
        get { return recentUseInfo; }
    }

    public MbFuncs(CESTypeConnState st)
    {
        pFuncInfo = new Dictionary<int, MbFuncInfo>();
        this.funcInfo = new List<MbFuncInfo>();
        this.recentUseInfo = new List<MbFuncInfo>();
        this.cnnState = new CESTypeConnState();
        // Only the passed connection state is kept; the object created on the previous line is
        // discarded.
        this.cnnState = st;
    }
    /// <summary>
    /// 根据userId获取用户可操作的功能列表
    /// </summary>
    /// <param name="userId"></param>
    /// <param name="recentNum">常用功能的数量</param>
    /// <returns></returns>
    public bool GetAll(int userId, int recentNum=4)
    {
        // A null list from the repository signals failure, so its error info is copied and false
        // returned; if only the recent list fails, FuncList already holds the new list.
        MbFuncInfoRepository m_MbfuncRepo = new MbFuncInfoRepository(this.cnnState);
        this.funcInfo = m_MbfuncRepo.GetUserFuncList(userId);
        if (this.funcInfo == null)
        {
            this.SetErr(m_MbfuncRepo.ErrInfo);
            return false;
        }
        this.recentUseInfo = m_MbfuncRepo.GetRecent(userId, recentNum);
        if (this.recentUseInfo == null)
        {
            this.SetErr(m_MbfuncRepo.ErrInfo);
            return false;
        }
        return true;
    }
}
